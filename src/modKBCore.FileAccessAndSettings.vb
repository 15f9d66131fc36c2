' Checks whether the current session may open a file attached to a temporary nugget, and builds
' the nested storage paths, folder names and query strings used by the upload, rich-text, editor
' and thumbnail controls. Most settings come from single-value queries against tblKBLookup, each
' with a 240 timeout and a fallback default when no value comes back. ReinitModuleVariables runs
' those getters and stores the results in module-level fields, so those fields only change when it
' is called again. SQL and query strings are built by concatenating the caller's values directly.
Partial Module modKBCore
    ''' <summary>
    ''' Pads an ID to ten digits for GenDirNesting, e.g. 12345 becomes "0000012345".
    ''' </summary>
    Private Const InfoIDDirFmt As String = "0000000000"

    Friend Function CanAccessFile(ByVal FileID As Integer, Optional ByRef FileName As String = "", Optional ByRef FilePath As String = "", Optional ByRef FileInfo As String = "", Optional ByRef ErrMsg As String = "") As Boolean
        ' Forwards to the longer overload, passing -1, an empty string and zero for the extra
        ' arguments.
        Return CanAccessFile(FileID, -1, "", CType(0, Short), FileName, FilePath, FileInfo, ErrMsg)
    End Function
    Friend Function CanAccessTempFile(ByVal FileID As Integer, ByVal TempID As Integer, Optional ByRef FileName As String = "", Optional ByRef FilePath As String = "", Optional ByRef FileInfo As String = "", Optional ByRef ErrMsg As String = "") As Boolean
        Dim Acc As Boolean = False

        'Recipient string
        Dim RecpString As String
        ' The session's recipient string is inserted verbatim as a join condition below, so an
        ' empty value denies access before any query runs.
        RecpString = CStr(System.Web.HttpContext.Current.Session("RecipientString"))
        If Len(RecpString) < 1 Then Return False

        ' Both joins are outer joins, so the file row still comes back with a null Target when
        ' there is no temp link or no matching permission. Sorting Target descending puts nulls
        ' last in SQL Server, so row 0 holds a granted Target whenever one exists.
        Dim sql As String = "SELECT TOP 1 tkbuf.FileName, tkbuf.FilePath, tkbuf.FileInfo, tkbns.Target" & _
                            " FROM tblKBUploadFiles tkbuf" & _
                            " LEFT OUTER JOIN tblKBTempNuggetFiles tkbnf" & _
                            " ON tkbuf.FileID = tkbnf.FileID AND tkbnf.TempID=" & TempID & _
                            " LEFT OUTER JOIN tblKBTempNuggetSecurity tkbns" & _
                            " ON tkbns.TempID = tkbnf.TempID" & _
                            " AND (tkbns.Permission IN (" & KBAPI.SecPermission.Edit & "," & KBAPI.SecPermission.View & "," & KBAPI.SecPermission.Upload & "))" & _
                            " AND " & RecpString & _
                            " WHERE tkbuf.FileID=" & FileID & _
                            " ORDER BY tkbns.Target DESC"
        Dim dt As DataTable = Nothing

        ' A count of zero means no file with this FileID exists at all, which is a different
        ' message from "no access".
        If ExecSQLDR(sql, dt, 240, False, "") > 0 Then
            ' A non-null Target means a security row matched the recipient with Edit, View or
            ' Upload permission.
            If dt.Rows(0)("Target") IsNot System.DBNull.Value Then
                'Only need view access for File stream
                Acc = True
            Else
                ' Without a matching permission row, only a nugget admin is let through.
                If IsNuggetAdmin() Then
                    Acc = True
                End If
            End If

            If Acc Then
                'If can access then load File Information
                FileName = NZStr(dt.Rows(0)("FileName"), "")
                FilePath = NZStr(dt.Rows(0)("FilePath"), "")
                FileInfo = NZStr(dt.Rows(0)("FileInfo"), "")
            Else
                ' Messages are appended as "<LI>" items so callers can collect several into one
                ' HTML list. The ByRef file fields are left unchanged on failure.
                ErrMsg &= "<LI>I'm sorry, you do not have access to the file"
            End If
        Else
            ErrMsg &= "<LI>No such file available"
        End If

        Return Acc
    End Function
    Friend Function InfoNuggetHTMLKeywordParse(ByVal HTML As String, ByVal InfoID As Integer, ByVal Version As String) As String
        Dim RetHTML As String, Desc As String
        Dim _html As String = ""
        Desc = ""
        RetHTML = HTML
        ' The text is only transformed when the nugget can be loaded; otherwise the input HTML is
        ' returned unchanged.
        If GetNugget(InfoID, _html, "", Desc, "", CType(0, Short), "", "") Then
            ' The keyword-parse SQL from the lookup table is put in front of the HTML before
            ' TransmorgifyText runs. Because HTML is ByVal, the caller's string is not altered.
            HTML = GetNuggetKeywordParseSQL() & HTML
            RetHTML = BizCubeMain.PrintMain.TransmorgifyText(HTML, ConnStr, CStr(InfoID), Version, "", True, False, True, "", False, "")
        End If

        Return RetHTML
    End Function
    Friend Function GetNuggetKeywordParseSQL() As String
        ' Returns an empty string when the lookup row is missing, so the prefix in
        ' InfoNuggetHTMLKeywordParse adds nothing.
        Return NZStr(ExecSQLScalar("SELECT Description FROM tblKBLookup WHERE LookupKey = 'KeywordParseSQL' AND LookupCat = 'KeywordParseSQL'", 240, False, ""), "")
    End Function
    Friend Function GetNuggetKeywordParseList() As DataTable
        Dim dt As DataTable = Nothing

        ExecSQLDR("SELECT Description, LookupKey FROM tblKBLookup WHERE LookupCat = 'KeywordParseOption' ORDER BY SortOrder", dt, 240, False, "")

        Return dt
    End Function

    ''' <summary>
    ''' Splits the padded ID into five two-digit folder levels. Each insert lengthens the string by
    ''' one, so the positions are 3i-1 (2, 5, 8, 11) rather than 2i. For 12345: "0000012345" becomes
    ''' "00\00\01\23\45".
    ''' </summary>
    Friend Function GenDirNesting(ByVal FileID As Integer) As String
        Dim DirName As String = Format(FileID, InfoIDDirFmt)

        For i As Short = 1 To 4
            DirName = DirName.Insert(i * 2 + i - 1, "\")
        Next

        Return DirName
    End Function
    Friend Function GenTemplateDirNesting(ByVal TemplateID As String) As String
        ' The sanitised ID and a six-digit yyMMdd date are joined with no separator, so a new
        ' folder name is produced each day.
        Return "TemplateFiles\" & MakeWinFileFmtSafe(TemplateID) & Format(Today, "yyMMdd")
    End Function

    Friend Function GenViewTemplateDirNesting(ByVal ViewTemplateID As String) As String
        Return "ViewTemplateFiles\" & MakeWinFileFmtSafe(ViewTemplateID) & Format(Today, "yyMMdd")
    End Function
    ''' <summary>
    ''' Strips the slash and the characters Windows forbids in file names. Every other character,
    ''' including spaces and dots, passes through unchanged.
    ''' </summary>
    Friend Function MakeWinFileFmtSafe(ByVal Str As String) As String
        Dim NSt As String

        'Linux compatibility issue
        NSt = Replace(Str, "/", "")

        'Windows crucial reserved keywords
        NSt = Replace(NSt, "\", "")
        NSt = Replace(NSt, ":", "")
        NSt = Replace(NSt, "*", "")
        NSt = Replace(NSt, "?", "")
        NSt = Replace(NSt, """", "")
        NSt = Replace(NSt, "<", "")
        NSt = Replace(NSt, ">", "")
        NSt = Replace(NSt, "|", "")

        Return NSt
    End Function

    Friend Function GetQuickAddFieldsData(ByVal InfoID As Integer, ByRef dt As DataTable, Optional ByVal ReturnOnlyLiveVer As Boolean = False, Optional ByRef ErrMsg As String = "") As Short
        ' Needs View or Edit permission. Returns -1 when denied, 0 when the nugget's template has
        ' no quick-add fields, and otherwise the number of fields.
        If Not CanAccess(InfoID, KBAPI.SecPermission.View, KBAPI.SecPermission.Edit) Then
            ErrMsg &= "<LI>I'm sorry, you do not have the necessary permissions to attach files to Info ID " & InfoID & ". Please check with your administrator for support."
            Return -1
        End If

        Dim sql As String

        ' The field list is the lookup row whose key equals the nugget's TemplateID under category
        ' FileQuickAddFlds.
        sql = "SELECT TOP 1 [Description]" & _
                " FROM tblKBLookup tkbl" & _
                " INNER JOIN tblKBNuggets tkbn" & _
                " ON tkbn.TemplateID = tkbl.LookupKey" & _
                      " AND tkbl.LookupCat='FileQuickAddFlds'" & _
                " WHERE tkbn.InfoID=" & InfoID

        Dim QuickAddFlds As String = NZStr(ExecSQLScalar(sql, 240, False, ""), "")
        Dim SQLFlds As String = ""
        If Len(QuickAddFlds) < 1 Then Return 0

        ' Column names are separated by pipes. For example, "Title|Author" builds ",Title,Author",
        ' and Mid(...,2) drops the leading comma to give "Title,Author".
        Dim lstFlds() As String = Split(QuickAddFlds, "|")
        For i As Short = 0 To CShort(lstFlds.Length - 1)
            SQLFlds &= "," & lstFlds(i)
        Next

        sql = "SELECT " & Mid(SQLFlds, 2) & " FROM tblKBNuggets WHERE InfoID = " & InfoID

        ExecSQLDR(sql, dt, 240, False, "")

        ' The count is the number of pipe-separated entries, not the number of rows loaded into
        ' dt.
        Return CShort(lstFlds.Length)
    End Function

    Friend Function GenQuickAddQS(ByVal TemplateID As String, ByVal InfoID As Integer, ByVal QuickFileAttachControlID As String, ByVal AutoPostBack As KBAPI.PostBack, ByVal ShowFileList As Boolean, ByVal ReplaceKBFileID As Integer, ByVal ForceSaveAsFileName As String, ByVal ActionAfterUpload As KBAPI.PostUploadAction) As String

        ' In this string, "fid" carries the control ID. The optional parts are only appended when
        ' set: the replace ID when it is positive and the file name when it is non-empty. Only the
        ' file name is URL-encoded.
        Dim QS As String = "tid=" & TemplateID & _
                        "&iid=" & InfoID & _
                        "&fid=" & QuickFileAttachControlID & _
                        "&PB=" & CInt(AutoPostBack) & _
                        IIf(ShowFileList, "&FL=1", "") & _
                        "&PUA=" & ActionAfterUpload & _
                        IIf(ReplaceKBFileID > 0, "&rplc=" & ReplaceKBFileID, "") & _
                        IIf(Len(ForceSaveAsFileName) > 0, "&fsfn=" & System.Web.HttpUtility.UrlEncode(ForceSaveAsFileName), "")

        Return QS
    End Function
    Friend Function GenRichTextAttachQS(ByVal TemplateID As String, ByVal InfoID As Integer, ByVal RichTextAttachControlID As String, ByVal FileID As Integer, ByVal AutoPostBack As KBAPI.PostBack, ByVal DefaultFileName As String, Optional ByVal CopyFromInfoID As Integer = -1) As String
        ' Here "cid" is the control and "fid" the file, the reverse of GenQuickAddQS. "cfid" is
        ' always sent, as -1 when there is no copy source.
        Dim QS As String = "tid=" & TemplateID & _
                        "&iid=" & InfoID & _
                        "&cid=" & RichTextAttachControlID & _
                        "&PB=" & CInt(AutoPostBack) & _
                        IIf(FileID > 0, "&fid=" & FileID, "") & _
                        "&dfn=" & System.Web.HttpContext.Current.Server.UrlEncode(DefaultFileName) & _
                        "&cfid=" & CopyFromInfoID

        Return QS
    End Function

    Friend Function GenRichTextEditCtrlQS(ByVal FileID As Integer, ByVal ControlID As String, ByVal AutoPostBack As KBAPI.RichTextEditCtrlPostBack, ByVal SaveFileOpt As KBAPI.RichTextEditCtrlSaveFileTo, ByVal InfoID As Integer, ByVal TemplateID As String) As String
        ' The nugget and template IDs are only added when saving to an info nugget.
        Dim QS As String = "cid=" & ControlID & _
                            "&PB=" & CInt(AutoPostBack) & _
                            IIf(FileID > 0, "&fid=" & FileID, "") & _
                            "&SFT=" & SaveFileOpt & _
                            IIf(SaveFileOpt = KBAPI.RichTextEditCtrlSaveFileTo.InfoNugget, _
                                "&iid=" & InfoID & "&tid=" & TemplateID, "")
        Return QS
    End Function

    Friend Function GenThumbnailCtrlQS(ByVal InfoID As Integer, ByVal CurView As KBAPI.ThumbnailCtrlView, ByVal LinkInfoID As Integer, ByVal LinkCatID As Integer, ByVal ControlID As String) As String
        ' All five parameters are always present, even when a link ID is zero or negative.
        Return "cid=" & ControlID & _
            "&iid=" & InfoID & _
            "&cv=" & CurView & _
            "&lid=" & LinkInfoID & _
            "&lcid=" & LinkCatID
    End Function

    ''' <summary>
    ''' Reloads every cached setting. Each assignment stands alone. LogPath comes from the
    ''' application config rather than the lookup table.
    ''' </summary>
    Friend Sub ReinitModuleVariables()
        UnCategorisedCatID = CShort(GetUncategorisedCatID())
        TemplateNuggetCatID = CShort(GetTemplateNuggetCatID())
        DMPlus = InDocMgmtPlusMode()
        TempFileDir = GetTempFileDir()
        modLogging.LogDir = System.Configuration.ConfigurationManager.AppSettings("LogPath")
        FileRootDir = GetFileRootDir()
        SearchResultsMaxThumbnailImgSize = GetSearchResultsMaxThumbnailImgSize()
        SearchResultsMaxThumbnailCount = GetSearchResultsMaxThumbnailCount()
        GenerateImageThumbnailsOnUpload = GetGenerateImageThumbnailsOnUpload()
        GenerateImageThumbnailsWidth = GetGenerateImageThumbnailsWidth()
        GenerateImageThumbnailsHeight = GetGenerateImageThumbnailsHeight()

        dtfi = GetDTFI()
    End Sub

    Private Function GetUncategorisedCatID() As Integer
        ' Falls back to category 1 when the lookup yields no value. The same default applies to
        ' the template-nugget and named-category lookups below.
        Return NZInt(ExecSQLScalar("SELECT Description FROM tblKBLookup WHERE LookupCat = 'NuggetCatSetting' AND LookupKey = 'Uncategorised'", 240, False, ""), 1)
    End Function
    Private Function GetTemplateNuggetCatID() As Integer
        Return NZInt(ExecSQLScalar("SELECT Description FROM tblKBLookup WHERE LookupCat = 'NuggetCatSetting' AND LookupKey = 'TemplateNugget'", 240, False, ""), 1)
    End Function
    Friend Function GetTemplateCatID(ByVal CategoryName As String) As Integer
        ' The category name is quoted as a Unicode string literal through SQLQuotes.
        Return NZInt(ExecSQLScalar("SELECT Description FROM tblKBLookup WHERE LookupCat = 'NuggetCatSetting' AND LookupKey = " & SQLQuotes(CategoryName, DBType.DBStringN), 240, False, ""), 1)
    End Function
    Private Function InDocMgmtPlusMode() As Boolean
        ' Only a stored value of 2 turns the mode on. A missing row defaults to 1, which means
        ' off.
        Return (NZInt(ExecSQLScalar("SELECT Description FROM tblKBLookup WHERE LookupCat = 'MainSetting' AND LookupKey = 'DMMode'", 240, False, ""), 1) = 2)
    End Function
    Private Function GetSearchResultsMaxThumbnailImgSize() As Integer
        Dim sql As String = "SELECT TOP 1 [Description] FROM tblKBLookup WHERE LookupCat = 'SearchResults' AND LookupKey = 'MaxThumbnailImgSize'"
        ' The defaults are 50000 for the image size and 5 for the thumbnail count.
        Return NZInt(ExecSQLScalar(sql, 240, False, ""), 50000)
    End Function
    Private Function GetSearchResultsMaxThumbnailCount() As Integer
        Dim sql As String = "SELECT TOP 1 [Description] FROM tblKBLookup WHERE LookupCat = 'SearchResults' AND LookupKey = 'MaxThumbnailCount'"
        Return NZInt(ExecSQLScalar(sql, 240, False, ""), 5)
    End Function
    Friend Function GetGenerateImageThumbnailsOnUpload() As Boolean
        Dim sql As String = "SELECT TOP 1 [Description] FROM tblKBLookup WHERE LookupCat = 'ThumbnailSettings' AND LookupKey = 'ThumbnailsOnUpload'"
        ' A missing row defaults to 1, so thumbnail generation is on unless it is explicitly set
        ' to something else.
        Return (NZInt(ExecSQLScalar(sql, 240, False, ""), 1) = 1)
    End Function

    Private Function GetGenerateImageThumbnailsWidth() As Integer
        ' The raw string is also exposed separately. An empty or missing setting becomes 0 here,
        ' and the same applies to height.
        Dim Wid As String = GetGenerateImageThumbnailsWidthStr()
        Return NZInt(Wid, 0)
    End Function
    Friend Function GetGenerateImageThumbnailsWidthStr() As String
        Dim sql As String = "SELECT TOP 1 [Description] FROM tblKBLookup WHERE LookupCat = 'ThumbnailSettings' AND LookupKey = 'ThumbnailsWidth'"
        Return NZStr(ExecSQLScalar(sql, 240, False, ""), "")
    End Function
    Private Function GetGenerateImageThumbnailsHeight() As Integer
        Dim Hei As String = GetGenerateImageThumbnailsHeightStr()
        Return NZInt(Hei, 0)
    End Function
    Friend Function GetGenerateImageThumbnailsHeightStr() As String
        Dim sql As String = "SELECT TOP 1 [Description] FROM tblKBLookup WHERE LookupCat = 'ThumbnailSettings' AND LookupKey = 'ThumbnailsHeight'"
        Return NZStr(ExecSQLScalar(sql, 240, False, ""), "")
    End Function

    ''' <summary>
    ''' Defaulted is only ever set to True, so callers must start it at False. The configured folder
    ''' is used only if it exists on disk.
    ''' </summary>
    Friend Function GetTempFileDir(Optional ByRef Defaulted As Boolean = False) As String
        Dim sql As String = "SELECT TOP 1 [Description] FROM tblKBLookup WHERE LookupCat = 'Directories' AND LookupKey = 'KB_FileTempDir'"
        Dim fDir As String = ""

        Dim DefaultDir As String = String.Empty
        DefaultDir = "C:\Log"

        fDir = NZStr(ExecSQLScalar(sql, 240, False, ""), "")

        If Len(fDir) > 0 Then
            If System.IO.Directory.Exists(fDir) Then
                Return fDir
            Else
                'Default
                Defaulted = True
                Return DefaultDir
            End If
        Else
            Defaulted = True
            Return DefaultDir
        End If
    End Function
    ''' <summary>
    ''' Unlike the temp folder, the configured path is not checked for existence. The local variable
    ''' hides the module field of the same name.
    ''' </summary>
    Friend Function GetFileRootDir(Optional ByRef Defaulted As Boolean = False) As String
        Dim sql As String = "SELECT TOP 1 [Description] FROM tblKBLookup WHERE LookupCat = 'Directories' AND LookupKey = 'KB_FileRootDir'"
        Dim FileRootDir As String

        FileRootDir = NZStr(ExecSQLScalar(sql, 240, False, ""), "")

        If Len(FileRootDir) < 1 Then
            'Default
            Defaulted = True
            FileRootDir = "D:\FileStore"
        End If

        Return FileRootDir
    End Function

    Friend Function GetDebugLevel(Optional ByRef Defaulted As Boolean = False) As String
        Dim sql As String

        sql = ""
        sql = "SELECT TOP 1 Description FROM tblKBLookup" & _
            " WHERE LookupCat = 'AppSettings' AND LookupKey = 'DebugLvl'"
        ' The integer setting, defaulting to 0, is returned converted to String.
        GetDebugLevel = NZInt(ExecSQLScalar(sql, 240, False, ""), 0)

    End Function

    Private Function GetDTFI() As Globalization.DateTimeFormatInfo
        ' Short dates use spaces as separators with day, month and year in that order. The month
        ' is two digits and the day has no leading zero.
        GetDTFI = New Globalization.DateTimeFormatInfo()
        GetDTFI.DateSeparator = " "
        GetDTFI.ShortDatePattern = "d MM yyyy"
    End Function

    Friend Sub CloseWindow(ByVal pg As Web.UI.Page)
        ' Registered under the key "closeme", so repeated calls on one page emit the script once.
        pg.RegisterClientScriptBlock("closeme", "<script>self.close();</script>")
    End Sub
    ''' <summary>
    ''' Joins a LIKE test per column with OR, e.g. columns A and B give "(A LIKE … OR B LIKE …)".
    ''' Right drops the leading " OR ". An empty array makes the length negative, and Right then
    ''' throws, so at least one column is required.
    ''' </summary>
    Friend Function GetStrWhere(ByVal strArr() As String, ByVal strMatch As String) As String
        Dim WhereStr As String = ""
        For i As Integer = 0 To strArr.Length - 1
            WhereStr += " OR " & strArr(i) & " LIKE " & SQLQuotes("%" & strMatch & "%", DBType.DBStringN)
        Next
        Return "(" & Right(WhereStr, Len(WhereStr) - 4) & ")"
    End Function

    Friend Function ParseTextToHTML(ByVal Str As String) As String
        ' Replace is case-sensitive, so ParseHTMLToText only reverses the exact uppercase "<BR>"
        ' written here.
        Return Replace(Str, vbNewLine, "<BR>")
    End Function

    Friend Function ParseHTMLToText(ByVal Str As String) As String
        Return Replace(Str, "<BR>", vbNewLine)
    End Function
    Friend Sub HighlightRowOnHover(ByVal dg As System.Web.UI.WebControls.DataGrid, Optional ByVal ApplyDGRowAttrib As Boolean = False)
        ' Only rows already in dg.Items get the handlers, so this must run after data binding.
        If ApplyDGRowAttrib Then
            For i As Integer = 0 To dg.Items.Count - 1
                dg.Items(i).Attributes.Add("onMouseOver", "highlight(this, 1)")
                dg.Items(i).Attributes.Add("onMouseOut", "highlight(this, 0)")
            Next
        End If
        ' The script is registered once per page and toggles the " hgh" class by appending it or
        ' removing it.
        If Not dg.Page.IsClientScriptBlockRegistered("hiLiteDgRow") Then
            dg.Page.RegisterClientScriptBlock("hiLiteDgRow", "<script>function highlight(elrw, flag) { elrw.className = (flag == 1) ? elrw.className + ' hgh' : elrw.className.replace(' hgh','') } <" & "/script>")
        End If
    End Sub


End Module
