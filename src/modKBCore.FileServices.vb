Imports ICSharpCode.SharpZipLib
Imports ICSharpCode.SharpZipLib.Zip

Imports System.Web
Imports System.IO
Imports System.Data.SqlClient
Imports System.Text
Imports Telerik.Web.UI
Imports IGWebAppSecure
Imports KBAPI 'API calls


Partial Module modKBCore

#Region "File Services"


    ''' <summary>
    ''' This checks if a template file exists and if this is not shared
    ''' </summary>
    ''' <param name="FileID"></param>
    ''' <param name="InfoID"></param>
    ''' <param name="Version"></param>
    ''' <returns></returns>
    ''' <remarks></remarks>
    Friend Function IsSharedFile(ByVal FileID As Integer, ByVal InfoID As Integer, ByVal Version As String) As Boolean
        ' Looks for any other nugget link to the same FileID. A row counts when either its InfoID
        ' or its Version differs from the pair passed in, so only the caller's own link is
        ' excluded. Example: FileID 7 is linked to (InfoID 5, "1.0") and (5, "2.0"); asking with
        ' (5, "1.0") finds the "2.0" row, so the file is shared.
        Dim SQL As String = "SELECT TOP 1 InfoID FROM tblKBNuggetFiles WHERE (NOT InfoID = " & InfoID & " OR NOT version = " & SQLQuotes(Version, DBType.DBStringN) & _
                ") AND FileID = " & FileID

        ' When no row matches, the scalar is null and NZInt turns it into 0, so the result is
        ' False. A found row returns its InfoID, and the file counts as shared only when that
        ' InfoID is above zero.
        Return NZInt(ExecSQLScalar(SQL, 240, False, ""), 0) > 0
    End Function

#Region "Uploading Files"

    ''' <summary>
    ''' FileUploading Subroutine to upload the files
    ''' </summary>
    ''' <param name="FilePath">Gets the current file path</param>
    ''' <param name="TemplateID">Gets the current template id</param>
    Friend Function UploadTemplateFile(ByVal FilePath As String, ByVal TemplateID As String, ByVal Details As String, Optional ByVal PageOrder As Integer = -1, Optional ByVal PageName As String = Nothing, Optional ByVal FileType As Integer = -1, Optional ByRef ErrMsgs As String = "") As Integer

        ' Returned unchanged when FilePath is empty; otherwise the result is whatever
        ' AddTemplateFile returns.
        Dim FileID As Integer = -1 'default to error

        If Len(FilePath) > 0 Then

            ' Only the base name is kept as the stored file name; the full FilePath is still
            ' passed on as the source to copy from.
            Dim FileName As String = Path.GetFileName(FilePath) 'gets the file name

            ' ErrMsgs is passed ByRef, so messages from AddTemplateFile reach the caller.
            FileID = AddTemplateFile(TemplateID, FileName, FilePath, Details, PageOrder, PageName, FileType, ErrMsgs)

        End If

        Return FileID

    End Function

    ''' <summary>
    ''' FileUploading Subroutine to upload the files
    ''' </summary>
    ''' <param name="fileUploaderCtrl">Gets the current files</param>
    ''' <param name="TemplateID">Gets the current template ID</param>
    Friend Function UploadTemplateFile(ByVal fileUploaderCtrl As RadUpload, ByVal TemplateID As String, ByVal Details As String, Optional ByVal PageOrder As Integer = -1, Optional ByVal PageName As String = Nothing, Optional ByVal FileType As Integer = -1, Optional ByRef ErrMsgs As String = "") As Integer
        ' Stays -1 when there are no uploads, when every upload has an empty name, or when an
        ' exception is thrown before the first add completes.
        Dim FileID As Integer = -1 'default to error
        Dim FilePath As String = String.Empty
        Dim FileName As String = String.Empty

        If fileUploaderCtrl.UploadedFiles.Count > 0 Then
            Try
                Dim u As Integer
                For u = 0 To fileUploaderCtrl.UploadedFiles.Count - 1
                    ' Slots with an empty FileName, such as file inputs left blank, are skipped.
                    If fileUploaderCtrl.UploadedFiles(u).FileName <> "" Then

                        ' Path.GetFileName strips any client-side directory part the browser
                        ' sends, so only the bare name goes into the temp path.
                        FileName = Path.GetFileName(fileUploaderCtrl.UploadedFiles(u).FileName) 'gets the file name
                        ' Each upload is staged in TempFileDir under its own name, so two uploads
                        ' with the same name overwrite each other there.
                        FilePath = TempFileDir & "\" & FileName 'gets path name
                        fileUploaderCtrl.UploadedFiles(u).SaveAs(FilePath) 'saves the file
                        ' Each upload is added as its own template file. With several uploads,
                        ' FileID ends up holding the ID of the last one added.
                        FileID = AddTemplateFile(TemplateID, FileName, FilePath, Details, PageOrder, PageName, FileType, ErrMsgs)

                    End If
                Next u
            Catch ex As Exception
                ' An exception ends the loop, so later uploads are not processed and FileID keeps
                ' the value from the last completed add.
                ModuleLog("modKBCore » UploadTemplateFile » ex.Message » " & ex.Message, SeverityLvl.ErrorNotify, False, False)
            End Try
        Else
            ModuleLog("modKBCore » UploadTemplateFile » fileUploaderCtrl.UploadedFiles.Count <= 0", SeverityLvl.ErrorNotify, False, False)
        End If

        Return FileID


    End Function

    ''' <summary>
    ''' Function to upload the template file.
    ''' </summary>
    ''' <param name="fileUploaderCtrl"></param>
    ''' <param name="FileID"></param>
    ''' <param name="TemplateID"></param>
    ''' <param name="ErrMsg"></param>
    ''' <returns></returns>
    ''' <remarks></remarks>
    Friend Function ReplaceTemplateFile(ByVal fileUploaderCtrl As RadUpload, ByVal FileID As Integer, ByVal TemplateID As String, Optional ByRef ErrMsg As String = "") As Boolean

        Dim ReplaceSuccess As Boolean = False
        Dim FilePath As String = String.Empty
        Dim FileName As String = String.Empty

        ' Access is checked before any upload is saved, so a caller who is not a nugget admin
        ' leaves no temp file behind.
        If Not IsNuggetAdmin() Then
            ErrMsg &= modKBErrs.GetTemplateErrMsg(modKBErrs.TemplateErrs.NoAccess, Nothing, True)
            Return False
        End If

        If fileUploaderCtrl.UploadedFiles.Count > 0 Then
            Try
                Dim u As Integer
                For u = 0 To fileUploaderCtrl.UploadedFiles.Count - 1
                    If fileUploaderCtrl.UploadedFiles(u).FileName <> "" Then
                        FileName = Path.GetFileName(fileUploaderCtrl.UploadedFiles(u).FileName) 'gets the file name
                        ' Same staging rule as UploadTemplateFile: the upload is saved into
                        ' TempFileDir under its base name before it is swapped in.
                        FilePath = TempFileDir & "\" & FileName 'gets path name
                        fileUploaderCtrl.UploadedFiles(u).SaveAs(FilePath) 'saves the file

                        ' Every upload replaces the same FileID in the template's nested folder
                        ' under FileRootDir. With several uploads the last one wins, and
                        ' ReplaceSuccess reflects only that last call.
                        ReplaceSuccess = ReplaceKBFile(FilePath, FileID, FileRootDir & "\" & GenTemplateDirNesting(TemplateID), ErrMsg)
                    End If
                Next u
            Catch ex As Exception
                ModuleLog("modKBCore » ReplaceTemplateFile » ex.Message » " & ex.Message, SeverityLvl.ErrorNotify, False, False)
            End Try
        Else
            ModuleLog("modKBCore » ReplaceTemplateFile » fileUploaderCtrl.UploadedFiles.Count <= 0", SeverityLvl.ErrorNotify, False, False)
        End If

        Return ReplaceSuccess
    End Function

    Friend Function ReplaceTemplateFile(ByVal FilePath As String, ByVal FileID As Integer, ByVal TemplateID As String, Optional ByRef ErrMsg As String = "") As Boolean

        Dim ReplaceSuccess As Boolean = False

        ' An empty path returns False without an access check or any message.
        If Len(FilePath) > 0 Then

            Dim FileName As String = Path.GetFileName(FilePath) 'gets the file name

            'get info
            If Not IsNuggetAdmin() Then
                ErrMsg &= modKBErrs.GetTemplateErrMsg(modKBErrs.TemplateErrs.NoAccess, Nothing, True)
                Return False
            End If

            ' The target folder is built the same way as in the upload overload, so both overloads
            ' place the file in the same nested template directory.
            ReplaceSuccess = ReplaceKBFile(FilePath, FileID, FileRootDir & "\" & GenTemplateDirNesting(TemplateID), ErrMsg)

        End If

        Return ReplaceSuccess
    End Function

    ''' <summary>
    ''' Function to upload the view template file
    ''' </summary>
    ''' <param name="fileUploaderCtrl"></param>
    ''' <param name="ViewTemplateID"></param>
    ''' <param name="ErrMsg"></param>
    ''' <returns></returns>
    ''' <remarks></remarks>
    Friend Function ReplaceViewTemplateFile(ByVal fileUploaderCtrl As RadUpload, ByVal ViewTemplateID As String, Optional ByRef ErrMsg As String = "") As Boolean

        Dim ReplaceSuccess As Boolean = False
        Dim FilePath As String = String.Empty
        Dim FileName As String = String.Empty
        Dim SubFolder As String = Nothing
        Dim FileID As Integer

        'get info
        Dim tblViewTemplate As DataTable
        tblViewTemplate = Nothing
        ' A failed lookup exits with the default False; GetViewTemplate receives ErrMsg and can
        ' add its own text.
        If Not GetViewTemplate(ViewTemplateID, tblViewTemplate, ErrMsg) Then
            Exit Function
        End If

        If fileUploaderCtrl.UploadedFiles.Count > 0 Then
            Try
                Dim u As Integer
                For u = 0 To fileUploaderCtrl.UploadedFiles.Count - 1
                    If fileUploaderCtrl.UploadedFiles(u).FileName <> "" Then
                        FileName = Path.GetFileName(fileUploaderCtrl.UploadedFiles(u).FileName) 'gets the file name
                        FilePath = TempFileDir & "\" & FileName 'gets path name
                        fileUploaderCtrl.UploadedFiles(u).SaveAs(FilePath) 'saves the file

                        SubFolder = FileRootDir & "\" & GenViewTemplateDirNesting(ViewTemplateID)

                        ' The existing file link is read from the first row of the view template.
                        ' A null value becomes 0 and is treated as no file yet.
                        FileID = NZInt(tblViewTemplate.Rows(0).Item("FileID"), 0)
                        'check for no file and add it
                        If FileID < 1 Then
                            ' With no file attached yet, the upload is registered as a new KB file
                            ' rather than replacing an existing one.
                            FileID = AddKBFile(FilePath, FileName, ErrMsg)
                            If FileID <= 0 Then
                                ErrMsg &= "<li>I'm sorry, an unexpected error in the upload process occurred. Please check with your administrator for support."
                                ' Exit Try leaves the loop at once, so later uploads are not
                                ' processed and ReplaceSuccess keeps its previous value.
                                Exit Try
                            Else
                                ReplaceSuccess = True
                            End If
                        Else
                            ' An existing file is replaced under its current FileID, inside the
                            ' view template's nested folder.
                            ReplaceSuccess = ReplaceKBFile(FilePath, FileID, FileRootDir & "\" & GenViewTemplateDirNesting(ViewTemplateID), ErrMsg)
                        End If
                    End If
                Next u
            Catch ex As Exception
                ModuleLog("modKBCore » ReplaceViewTemplateFile » ex.Message » " & ex.Message, SeverityLvl.ErrorNotify, False, False)
            End Try
        Else
            ModuleLog("modKBCore » ReplaceViewTemplateFile » fileUploaderCtrl.UploadedFiles.Count <= 0", SeverityLvl.ErrorNotify, False, False)
        End If

        Return ReplaceSuccess
    End Function

    ''' <summary>
    ''' Function to replace view template file
    ''' </summary>
    ''' <param name="FilePath"></param>
    ''' <param name="ViewTemplateID"></param>
    ''' <param name="ErrMsg"></param>
    ''' <returns></returns>
    ''' <remarks></remarks>
    Friend Function ReplaceViewTemplateFile(ByVal FilePath As String, ByVal ViewTemplateID As String, Optional ByRef ErrMsg As String = "") As Boolean

        Dim ReplaceSuccess As Boolean = False
        Dim FileID As Integer

        'get info
        Dim tblViewTemplate As DataTable
        tblViewTemplate = Nothing
        If Not GetViewTemplate(ViewTemplateID, tblViewTemplate, ErrMsg) Then
            Exit Function
        End If

        If Len(FilePath) > 0 Then

            Dim FileName As String = Path.GetFileName(FilePath) 'gets the file name

            ' Same decision as the upload overload: a FileID below 1 means the view template has
            ' no file, so one is added; otherwise the existing file is replaced.
            FileID = NZInt(tblViewTemplate.Rows(0).Item("FileID"), 0)
            'check for no file and add it
            If FileID < 1 Then
                FileID = AddKBFile(FilePath, FileName, ErrMsg)
                If FileID <= 0 Then
                    ErrMsg &= "<LI>I'm sorry, an unexpected error in the upload process occurred. Please check with your administrator for support."
                Else
                    ReplaceSuccess = True
                End If
            Else
                ' Nothing is passed as the target folder here, so where the replacement goes is
                ' left to ReplaceKBFile.
                ReplaceSuccess = ReplaceKBFile(FilePath, FileID, Nothing, ErrMsg)
            End If
        End If

        Return ReplaceSuccess
    End Function

#End Region

#Region "Downloading of Files"

    ''' <summary>
    ''' Downloads the file.
    ''' </summary>
    ''' <param name="FileID">Gets the file id</param>
    ''' <param name="mbView">Gets the boolean mbView</param>
    ''' <param name="ErrMsg">The string of error message</param>
    ''' <returns></returns>
    ''' <remarks></remarks>
    Friend Function DownloadFile(ByVal FileID As Integer, Optional ByVal mbView As Boolean = False, Optional ByRef ErrMsg As String = "") As Boolean

        Dim bResult As Boolean = False
        Dim FileName As String = ""
        Dim FilePath As String = ""
        Dim FileInfo As String = ""

        ' This overload checks access by FileID alone, without a nugget or version, and fills
        ' FileName and FilePath for the download.
        If CanAccessFile(FileID, FileName, FilePath, FileInfo, ErrMsg) Then

            'log file download stats
            LogUsage(GetCurrentLoginID(), FileID, 0, CStr(0))

            ' The private overload needs only the path and name, so its FileID, InfoID and Version
            ' parameters are passed as -1, -1 and "".
            bResult = DownloadFile(FilePath, FileName, mbView, ErrMsg, -1, -1, "")
        End If


        Return bResult
    End Function

    ''' <summary>
    ''' Downloads the file.
    ''' </summary>
    ''' <param name="FileID">Gets the file ID</param>
    ''' <param name="InfoID">Gets the info ID</param>
    ''' <param name="mbView">Gets the boolean mbView</param>
    ''' <param name="ErrMsg">The string of error message</param>
    ''' <param name="CompleteImgSrcDescription">Shall we descript the image tags?</param>
    ''' <param name="CompleteImgSrcMode">Tells us the mode of parsing that should be used when parsing the HTML stream to add descriptors to the images in the stream</param>
    ''' <returns></returns>
    ''' <remarks></remarks>
    Friend Function DownloadFile(ByVal FileID As Integer, ByVal InfoID As Integer, ByVal Version As String, Optional ByVal mbView As Boolean = False, Optional ByRef ErrMsg As String = "", _
                                 Optional ByVal CompleteImgSrcDescription As Boolean = False, Optional ByVal CompleteImgSrcMode As CompleteImgSrcDescriptorMode = CompleteImgSrcDescriptorMode.None) As Boolean

        Dim bResult As Boolean = False
        Dim FileName As String = ""
        Dim FilePath As String = ""
        Dim Status As Short = 0
        Dim FileInfo As String = ""

        ' Access is checked against the given nugget and version. FileStatus comes back from the
        ' file record and decides how the file is served.
        If CanAccessFile(FileID, InfoID, Version, Status, FileName, FilePath, FileInfo, ErrMsg) Then

            'log file download stats
            LogUsage(GetCurrentLoginID(), FileID, InfoID, Version)

            ' A FileStatus of 1, or any CompleteImgSrcMode whose underlying value is nonzero,
            ' sends the file through DownloadParsedHTMLFile instead of streaming it raw. That
            ' branch writes the page itself and does not set bResult.
            If Status = 1 Or CompleteImgSrcMode Then
                ' ParseHTML is True only when Status is 1, so a request made only because of the
                ' mode completes image tags without keyword parsing.
                DownloadParsedHTMLFile(FileID, InfoID, Version, Status = 1, CompleteImgSrcDescription, CompleteImgSrcMode)
            Else
                bResult = DownloadFile(FilePath, FileName, mbView, ErrMsg, -1, -1, "")
            End If

        End If

        Return bResult
    End Function

    ''' <summary>
    ''' Downloads the file.
    ''' </summary>
    ''' <param name="FileID">Gets the file ID</param>
    ''' <param name="InfoID">Gets the info ID</param>
    ''' <param name="mbView">Gets the boolean mbView</param>
    ''' <param name="ErrMsg">The string of error message</param>
    ''' <returns></returns>
    ''' <remarks></remarks>
    Friend Function DownloadThumbnail(ByVal FileID As Integer, ByVal InfoID As Integer, ByVal Version As String, Optional ByVal mbView As Boolean = False, Optional ByRef ErrMsg As String = "") As Boolean

        Dim bResult As Boolean = False
        Dim FileName As String = ""
        Dim FilePath As String = ""
        Dim Status As Short = 0
        Dim FileInfo As String = ""

        If CanAccessFile(FileID, InfoID, Version, Status, FileName, FilePath, FileInfo, ErrMsg) Then

            ' The thumbnail path is derived from the stored file path, while the original FileName
            ' is kept for the download header.
            bResult = DownloadFile(GenThumbnailPath(FilePath), FileName, mbView, ErrMsg, -1, -1, "")

            ' Usage is logged only after the thumbnail has been sent, whereas DownloadFile logs
            ' before sending.
            If bResult Then
                'log file download stats
                LogUsage(GetCurrentLoginID(), FileID, InfoID, Version)
            End If
        End If

        Return bResult
    End Function

    Friend Function DownloadTempFile(ByVal FileID As Integer, ByVal TempID As Integer, Optional ByVal mbView As Boolean = False, Optional ByRef ErrMsg As String = "") As Boolean

        Dim bResult As Boolean = False
        Dim FileName As String = ""
        Dim FilePath As String = ""
        Dim FileInfo As String = ""

        ' Temp files are checked through CanAccessTempFile against TempID instead of nugget
        ' rights, and no usage is logged for them.
        If CanAccessTempFile(FileID, TempID, FileName, FilePath, FileInfo, ErrMsg) Then

            bResult = DownloadFile(FilePath, FileName, mbView, ErrMsg, -1, -1, "")
        End If


        Return bResult
    End Function

    Friend Function DownloadTempThumbnail(ByVal FileID As Integer, ByVal TempID As Integer, Optional ByVal mbView As Boolean = False, Optional ByRef ErrMsg As String = "") As Boolean

        Dim bResult As Boolean = False
        Dim FileName As String = ""
        Dim FilePath As String = ""
        Dim FileInfo As String = ""

        If CanAccessTempFile(FileID, TempID, FileName, FilePath, FileInfo, ErrMsg) Then

            ' Works like DownloadThumbnail, but the thumbnail path comes from the temp file's
            ' path.
            bResult = DownloadFile(GenThumbnailPath(FilePath), FileName, mbView, ErrMsg, -1, -1, "")
        End If


        Return bResult
    End Function

    ''' <summary>
    ''' FileDownloading Function to download the files
    ''' </summary>
    ''' <param name="FilePath"></param>
    ''' <param name="FileName"></param>
    ''' <param name="mbView">Defaults to false</param>
    ''' <param name="ErrMsg"></param>
    ''' <returns></returns>
    ''' <remarks></remarks>
    Private Function DownloadFile(ByVal FilePath As String, ByVal FileName As String, Optional ByVal mbView As Boolean = False, Optional ByRef ErrMsg As String = "",
                                  Optional ByVal FileID As Integer = -1, Optional ByVal InfoID As Integer = -1, Optional ByVal Version As String = "") As Boolean

        Dim Result As Boolean = False
        Dim bUseWrite As Boolean = True
        Dim ContentType As String

        Try
            ' Clearing first drops any page output already buffered, so the response holds only
            ' the file bytes.
            HttpContext.Current.Response.ClearContent()

            ' With buffering off, output is sent to the client as it is written instead of being
            ' held until the request ends.
            HttpContext.Current.Response.BufferOutput = False

            ' Finds where the extension starts: the position of the last dot plus one, capped at
            ' the name length. Example: "report.pdf" has its last dot at 7, giving 8, and Mid
            ' returns "pdf". With no dot, InStrRev is 0, giving 1 and the whole name, which falls
            ' to Case Else. For "a.", Min(3, 2) is 2 and Mid returns ".", which also falls to Case
            ' Else.
            Dim ExtType As Short = Math.Min(InStrRev(FileName, ".") + 1, Len(FileName))
            ' UCase makes the match case-insensitive. Any extension not listed is sent as a
            ' generic binary stream.
            Select Case UCase(Mid(FileName, ExtType))
                Case "ZIP" : ContentType = "application/x-zip-compressed"
                Case "PDF" : ContentType = "application/pdf"
                Case "GIF" : ContentType = "image/gif"
                Case "JPG" : ContentType = "image/jpeg"
                Case "HTM", "HTML" : ContentType = "text/html"
                Case "DOC" : ContentType = "application/msword"
                Case "TXT" : ContentType = "text/plain"
                Case Else : ContentType = "application/octet-stream"
            End Select

            HttpContext.Current.Response.ContentType = ContentType
            ' mbView chooses between inline display in the browser and a save-as attachment. Both
            ' send the name percent-encoded as UTF-8 in the filename* form, so non-ASCII names
            ' survive.
            If mbView Then 'view file
                'The following is for IE and other browsers
                HttpContext.Current.Response.AddHeader("Content-Disposition", "inline; filename*=UTF-8''" & System.Web.HttpUtility.UrlEncode(FileName, System.Text.Encoding.UTF8))
            Else 'download as attachment
                'The following is for IE and other browsers
                HttpContext.Current.Response.AddHeader("Content-Disposition", "attachment; filename*=UTF-8''" & System.Web.HttpUtility.UrlEncode(FileName, System.Text.Encoding.UTF8))
            End If
            ' Content-Length is taken from the file on disk through GenFileSize, so it has to
            ' match the bytes that WriteFile sends.
            HttpContext.Current.Response.AddHeader("Content-Length", GenFileSize(FilePath))

            If bUseWrite Then
                ' Only HTML responses get an explicit UTF-8 charset; other types are left at the
                ' default.
                If ContentType = "text/html" Then
                    HttpContext.Current.Response.Charset = "utf-8"
                End If
                HttpContext.Current.Response.WriteFile(FilePath)
                ' Result is set before Response.End because End aborts the thread, so nothing
                ' after it runs.
                Result = True

                ' Response.End raises ThreadAbortException, which the first Catch below swallows
                ' so it is not logged as a failure.
                HttpContext.Current.Response.End()
            Else
                Result = BitTransmit(FilePath, ErrMsg)
            End If

        Catch ex As System.Threading.ThreadAbortException
            ' Catch the Abort exception raised by the Response.End method.
        Catch ex As Exception
            ' Any other failure, such as a missing file, adds a user message to ErrMsg and logs
            ' the exception text; Result stays False.
            ErrMsg &= "<LI>Unable to download file. Please try again and contact your system administrator if this problem persists."
            ModuleLog("Exception in WriteFile DL file: " & ex.Message, SeverityLvl.ErrorNotify, False, False)
        End Try

        Return Result
    End Function

    ''' <summary>
    ''' Function to download the file.
    ''' </summary>
    ''' <param name="FileID"></param>
    ''' <param name="InfoID"></param>
    ''' <param name="Version"></param>
    ''' <param name="ParseHTML"></param>
    ''' <param name="CompleteImgSrcDescription"></param>
    ''' <remarks></remarks>
    Private Sub DownloadParsedHTMLFile(ByVal FileID As Integer, ByVal InfoID As Integer, ByVal Version As String, ByVal ParseHTML As Boolean, ByVal CompleteImgSrcDescription As Boolean, ByVal CompleteImgSrcMode As CompleteImgSrcDescriptorMode)
        Dim HTML As String = ""

        ' Errors from GetFileHTML are discarded. If it fails, HTML stays empty and an empty body
        ' is still written.
        GetFileHTML(FileID, HTML, Nothing)

        If InfoID < 1 Then 'try and infer the InfoID and Version
            ' The nugget and version found here are what keyword parsing and image completion
            ' below work with.
            GetNuggetForFileID(FileID, InfoID, Version)
        End If

        If ParseHTML Then 'parse for keywords
            ' Keyword parsing runs before image completion, so the image pass sees the output of
            ' keyword parsing.
            HTML = InfoNuggetHTMLKeywordParse(HTML, InfoID, Version)
        End If

        If CompleteImgSrcDescription Then 'parse bad image tags
            HTML = edtFunction.CompleteImgSrcDescriptor(HTML, InfoID, Version, CompleteImgSrcMode)
        End If

        HttpContext.Current.Response.ClearContent()
        ' The HTML is wrapped in a zero-margin body and written directly over the cleared output,
        ' and Response.End then stops the request.
        HttpContext.Current.Response.Write("<body style='margin:0px'>" & HTML & "</body>")
        HttpContext.Current.Response.End()

    End Sub

    Friend Function GetNuggetDefaultViewHTML(ByVal InfoID As Integer, Optional ByVal ParseHTML As Boolean = True, Optional ByRef ErrMsg As String = "") As String
        Dim HTML As String = ""
        ' The default view always uses the latest live version, not a version chosen by the
        ' caller.
        Dim Version As String = GetLatestLiveVersion(InfoID)

        'get file
        Dim tblFile As DataTable
        tblFile = Nothing
        ' If the nugget has no default page, "" is returned and nothing is added to ErrMsg.
        If GetNuggetDefaultPage(InfoID, Version, tblFile) Then
            ' The default page's file goes through GetFileHTML, which also checks the current
            ' user's access; on failure HTML stays "".
            GetFileHTML(NZInt(tblFile.Rows(0).Item("FileID"), 0), HTML, ErrMsg)

            'parse for keywords
            If ParseHTML Then
                HTML = InfoNuggetHTMLKeywordParse(HTML, InfoID, Version)
            End If

            ' Image tags are always completed here with mode None, whatever ParseHTML is.
            HTML = edtFunction.CompleteImgSrcDescriptor(HTML, InfoID, Version, CompleteImgSrcDescriptorMode.None)
        End If

        Return HTML
    End Function
    ''' <summary>
    ''' Function to bit transmit the file.
    ''' </summary>
    ''' <param name="FilePath"></param>
    ''' <param name="ErrMsg"></param>
    ''' <returns></returns>
    ''' <remarks></remarks>
    Friend Function BitTransmit(ByVal FilePath As String, Optional ByRef ErrMsg As String = "") As Boolean

        Dim Result As Boolean = False

        Dim objFile As System.IO.FileInfo = Nothing
        Dim objStream As System.IO.FileStream = Nothing
        Dim objReader As System.IO.BinaryReader = Nothing

        Try
            objFile = New System.IO.FileInfo(FilePath)
            ' The file is opened read-only with FileMode.Open, so a missing file raises an
            ' exception that is reported below.
            objStream = New System.IO.FileStream(objFile.FullName, IO.FileMode.Open, IO.FileAccess.Read)

            ' Data is sent in chunks of up to 1024 bytes. LoopCount tracks the bytes sent so far,
            ' and MaxLoops holds the file length.
            Dim BlockSize As Long = 1024
            Dim LoopCount As Long = 0
            Dim MaxLoops As Long

            LoopCount = 0
            MaxLoops = objStream.Length
            objReader = (New System.IO.BinaryReader(objStream))

            While LoopCount < MaxLoops
                ' The last chunk is trimmed to what remains. Example: a 2500-byte file sends 1024,
                ' 1024, then 452 bytes, ending with LoopCount at 2500. A zero-length file skips
                ' the loop and still counts as success.
                If MaxLoops < LoopCount + BlockSize Then BlockSize = MaxLoops - LoopCount

                ' BlockSize never exceeds 1024 here, so the CInt conversion stays in range.
                System.Web.HttpContext.Current.Response.BinaryWrite(objReader.ReadBytes(CInt(BlockSize)))
                LoopCount = LoopCount + BlockSize
            End While

            ' The stream is closed before Response.End because End aborts the thread. The Finally
            ' block still closes the reader on every exit.
            objStream.Close()
            objStream = Nothing
            Result = True

            System.Web.HttpContext.Current.Response.End()

        Catch ex As System.Threading.ThreadAbortException
            ' Catch the Abort exception raised by the Response.End method.
        Catch ex As Exception
            ErrMsg &= "<LI>Unable to download file. Please try again and contact your system administrator if this problem persists."
            ModuleLog("Exception in BitTransmit DL file: " & ex.Message, SeverityLvl.ErrorNotify, False, False)
        Finally

            ' This runs on every exit, including the abort from Response.End and the error path,
            ' so the file handle is released.
            If objReader IsNot Nothing Then
                objReader.Close()
                objReader = Nothing
            End If

            If objStream IsNot Nothing Then
                objStream.Close()
                objStream = Nothing
            End If

            If objFile IsNot Nothing Then
                objFile = Nothing
            End If
        End Try

        Return Result
    End Function

    ''' <summary>
    ''' Function to get the HTML file.
    ''' </summary>
    ''' <param name="FileID"></param>
    ''' <param name="HTML"></param>
    ''' <param name="strError"></param>
    ''' <returns></returns>
    ''' <remarks></remarks>
    Friend Function GetFileHTML(ByVal FileID As Integer, ByRef HTML As String, Optional ByRef strError As String = Nothing) As Boolean

        Dim bResult As Boolean = False
        Dim FileName As String = ""
        Dim FilePath As String = ""
        Dim FileInfo As String = ""

        ' Access is checked by FileID alone, and the out parameters give the stored name and path
        ' of the file.
        bResult = CanAccessFile(FileID, FileName, FilePath, FileInfo, strError)

        If bResult Then
            Dim thisFile As New System.IO.FileInfo(FilePath)
            ' The extension from FileInfo includes the dot, so Mid from 2 drops it: ".HTML" gives
            ' "HTML". A file with no extension gives "" and is rejected as not text/html.
            Select Case UCase(Mid(thisFile.Extension, 2))
                Case "TXT", "HTML", "HTM"
                    Dim myFile As IO.TextReader
                    ' The error handler is armed only in this branch. A failure opening or reading
                    ' the file becomes a message and False instead of an exception.
                    On Error GoTo ErrorHandler

                    myFile = IO.File.OpenText(FilePath)
                    ' File.OpenText reads as UTF-8, and the whole file is loaded into HTML at
                    ' once.
                    HTML = myFile.ReadToEnd()
                    myFile.Close()
                    thisFile = Nothing
                Case Else
                    strError &= "<LI>" & FileName & " is not text/html type"
                    Return False
            End Select
        End If

        Return bResult

        Exit Function

ErrorHandler:
        ' Clears the active handler, so an error raised while building the message is not caught
        ' by this handler again.
        On Error GoTo 0
        strError &= "<LI>Error opening " & FilePath
        Return False
    End Function


    ''' <summary>
    ''' Function to get the file records.
    ''' </summary>
    ''' <param name="Filename"></param>
    ''' <param name="InfoID"></param>
    ''' <param name="Version"></param>
    ''' <param name="HTML"></param>
    ''' <param name="strError"></param>
    ''' <returns></returns>
    ''' <remarks></remarks>
    Friend Function GetFileHTML(ByVal Filename As String, ByVal InfoID As Integer, ByVal Version As String, ByRef HTML As String, Optional ByRef strError As String = Nothing) As Boolean

        Dim bResult As Boolean = False

        Dim tblFile As DataTable
        tblFile = Nothing
        Dim FilePath As String = ""
        ' The file is looked up by name within the given nugget and version. Its FileID is then
        ' checked for access against the same nugget and version.
        If GetKBFileRecord(InfoID, Version, Filename, tblFile) Then

            Dim FoundFileName As String = ""
            Dim FileInfo As String = ""
            Dim Status As Short = 0

            ' Only FilePath from this check is used below to read the file.
            bResult = CanAccessFile(NZInt(tblFile.Rows(0).Item("FileID"), 0), InfoID, Version, Status, FoundFileName, FilePath, FileInfo, strError)
        End If


        If bResult Then
            Dim thisFile As New System.IO.FileInfo(FilePath)
            Select Case UCase(Mid(thisFile.Extension, 2))
                Case "TXT", "HTML", "HTM"
                    Dim myFile As IO.TextReader
                    On Error GoTo ErrorHandler

                    myFile = IO.File.OpenText(FilePath)
                    HTML = myFile.ReadToEnd()
                    myFile.Close()
                    thisFile = Nothing
                Case Else
                    ' The error names the requested Filename, not the stored one.
                    strError &= "<LI>" & Filename & " is not text/html type"
                    Return False
            End Select
        End If

        Return bResult

ErrorHandler:
        ' Reached through On Error from the open or read in the text branch. The Return above
        ' keeps normal flow from falling into it.
        strError &= "<LI>Error opening " & FilePath
        Return False
    End Function

    ''' <summary>
    ''' Function to check if file is accessible
    ''' </summary>
    ''' <param name="FileID"></param>
    ''' <param name="FileStatus"></param>
    ''' <param name="FileName"></param>
    ''' <param name="FilePath"></param>
    ''' <param name="FileInfo"></param>
    ''' <param name="ErrMsg"></param>
    ''' <returns></returns>
    ''' <remarks></remarks>
    Friend Function CanAccessFile(ByVal FileID As Integer, ByVal InfoID As Integer, ByVal Version As String, ByRef FileStatus As Short, Optional ByRef FileName As String = "", Optional ByRef FilePath As String = "", Optional ByRef FileInfo As String = "", Optional ByRef ErrMsg As String = "") As Boolean

        Dim Result As Boolean = False

        Dim tblFile As DataTable

        'first check that the user has rights to this nugget.

        Dim TargetStr As String = GenerateRecipientQueryStringForLoginID(GetCurrentLoginID(), "tkbns.Target")

        ' A second recipient filter is built for view template security, so access can also come
        ' through a view template that uses this file.
        Dim ViewTargetStr As String = GenerateRecipientQueryStringForLoginID(GetCurrentLoginID(), "tvt.Security")

        ' Only the nugget filter is required. When it is empty, the function returns False without
        ' adding any message to ErrMsg.
        If Len(TargetStr) < 1 Then
            Return False
        End If

        ' The outer joins always keep the FileID row; the link, security and view template columns
        ' are null where nothing matches. InfoID above 0 and a Version narrow the nugget link. In
        ' VB, Version = Nothing is also true for "", so an empty version drops that filter. Only
        ' View, Edit and SecurityAll permissions count. SQL Server sorts nulls last in descending
        ' order, so TOP 1 takes a row with a matching target when one exists.
        Dim SQL As String = "SELECT TOP 1 tkbuf.FileName, tkbuf.FilePath, tkbuf.FileInfo, tkbns.Target, tkbuf.FileStatus, tvt.Security AS ViewTarget FROM tblKBUploadFiles tkbuf" & _
                            " LEFT OUTER JOIN tblKBNuggetFiles tkbnf ON tkbuf.FileID = tkbnf.FileID " & _
                            IIf(InfoID > 0, " AND tkbnf.InfoID=" & InfoID, "") & _
                            If(Version = Nothing, "", " AND tkbnf.Version=" & SQLQuotes(Version, DBType.DBStringN)) & _
                            " LEFT OUTER JOIN tblKBNuggetSecurity tkbns ON tkbns.InfoID = tkbnf.InfoID" & _
                            " AND (tkbns.Permission IN (" & KBAPI.SecPermission.View & "," & KBAPI.SecPermission.Edit & "," & KBAPI.SecPermission.SecurityAll & "))" & _
                            " AND " & TargetStr & _
                            " LEFT OUTER JOIN tblKBViewTemplates tvt ON tvt.FileID = tkbuf.FileID AND " & ViewTargetStr & _
                            " WHERE tkbuf.FileID=" & FileID & " ORDER BY tkbns.Target DESC"

        tblFile = Nothing

        ' ExecSQLDR's return is treated as a row count, so zero means no upload record exists for
        ' this FileID.
        If ExecSQLDR(SQL, tblFile, 240, False, "") > 0 Then

            ' Rights are tried in order: a direct nugget security match, then view template
            ' security, then nugget admin.
            If tblFile.Rows(0).Item("Target") IsNot DBNull.Value Then 'do they have rights directly to the nugget
                Result = True
            ElseIf tblFile.Rows(0).Item("ViewTarget") IsNot DBNull.Value Then 'do they have rights through the view template?
                Result = True
            ElseIf IsNuggetAdmin() Then
                Result = True
            End If

            If Result Then

                FileName = NZStr(tblFile.Rows(0).Item("FileName"), "")
                FilePath = NZStr(tblFile.Rows(0).Item("FilePath"), "")
                FileInfo = NZStr(tblFile.Rows(0).Item("FileInfo"), "")
                ' FileStatus is filled only when access is granted. The nugget-aware DownloadFile
                ' treats a status of 1 as a file to serve as parsed HTML.
                FileStatus = NZInt(tblFile.Rows(0).Item("FileStatus"), 0)

            Else
                ErrMsg &= "<LI>I'm sorry, you do not have access to the file"
            End If
        Else
            ErrMsg &= "<LI>No such file available"
        End If

        Return Result

    End Function

#End Region

#End Region

End Module
