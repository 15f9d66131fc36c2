Imports System.IO
Imports System.Web

''' <summary>
''' Helpers that create, update and read the file records and on-disk HTML behind the rich-text
''' editor controls.
''' </summary>
Module edtFunction

#Region "Nugget Load/Save RichEditor"

    ''' <summary>
    ''' Saves a file ot the file table and assigns the next ID to the InfoID file HTML property
    ''' </summary>
    ''' <param name="HTML">The HTML to save</param>
    ''' <param name="InfoID">The Nugget Information Item the file is attached to</param>
    ''' <param name="fileversion">The file version - can be null if a new file</param>
    ''' <param name="LongDesc">A long description of the file</param>
    ''' <param name="FileName">The Filename to save as </param>
    ''' <param name="FileType">What is the file type? Indexing types:
    ''' 1 = fulltext indexed       ; 2 = not fulltext indexed</param>
    ''' <param name="Tag">Metadata tags in XML format</param>
    ''' <param name="SortOrder">Sort Order, if the file needs to be in the file list</param>
    ''' <param name="ErrMsg">Any errors on failure</param>
    ''' <returns>FileID of new file (important!), -1 otherwise</returns>
    ''' <remarks>If a new file cannot be saved, the HTML will remain the same</remarks>
    Public Function SaveNuggetEditorHTML(ByVal HTML As String, _
                                        ByVal InfoID As Integer, _
                                        ByVal fileversion As String, _
                                      ByVal LongDesc As String, _
                                  ByVal FileName As String, _
                                ByVal FileType As Integer, _
                                ByVal Tag As String, _
                                ByVal SortOrder As Integer, _
                                ByRef ErrMsg As String) As Integer
        Dim FileID As Integer
        Dim mFileName As String
        FileID = -1
        mFileName = FileName
        'set the infoID property to the next file ID
        FileID = CreateKBFileRecord(InfoID, fileversion, mFileName, LongDesc, FileType, Tag, ERR_SOURCE, SortOrder)


        ' The record is created before any HTML is written, so a failed insert leaves nothing on
        ' disk. Any result below 1 counts as failure and is returned unchanged.
        If FileID < 1 Then
            ' ErrMsg is appended to, not replaced, so a caller can collect several list-item
            ' messages across calls.
            ErrMsg = ErrMsg & "<LI>Sorry the file could not be saved"
        Else

            ' The HTML is stored under the record's InfoID, version and the newly issued FileID.
            WriteHTMLFile(HTML, InfoID, fileversion, FileID)
        End If

        Return FileID
    End Function
    ''' <summary>
    ''' Updates the existing record for FileID, then rewrites its HTML. Returns the same FileID on
    ''' success. Returns -1 when the record update fails, and the file on disk is then left as it
    ''' was.
    ''' </summary>
    Public Function SaveOverNuggetEditorHTML(ByVal HTML As String, _
                                        ByVal InfoID As Integer, _
                                        ByVal fileversion As String, _
                                             ByVal FileID As Integer, _
                                         ByVal LongDesc As String, _
                                         ByVal FileName As String, _
                                       ByVal FileType As Integer, _
                                       ByVal Tag As String, _
                                       ByVal SortOrder As Integer, _
                                       ByRef ErrMsg As String) As Integer

        ' The skipped positional arguments take the defaults of UpdateKBFileRecord.
        If UpdateKBFileRecord(FileID, InfoID, fileversion, FileName, LongDesc, FileType, , , , , , , , Tag, , ERR_SOURCE, , , SortOrder) Then
            WriteHTMLFile(HTML, InfoID, fileversion, FileID)
        Else
            ErrMsg = ErrMsg & "<LI>Sorry the file could not be saved"
            FileID = -1
        End If

        Return FileID
    End Function
    ''' <summary>
    ''' The function attempts to get the InfoID specified from the http request path. If it cannot be parsed, zero 0 is returned.
    ''' </summary>
    ''' <param name="strInfoID">The string that contains the folio information ID</param>
    ''' <returns>integer infoID, 0 means invalid</returns>
    ''' <remarks></remarks>
    Public Function ValidateInfoID(ByVal strInfoID As String) As Integer
        Dim iInfoID As Integer

        ' The fallback of -1 makes unparseable text take the same branch as zero or negative ids.
        iInfoID = NZInt(strInfoID, -1)
        If iInfoID <= 0 Then
            iInfoID = 0
        Else
            ' A non-positive live id is also reported as 0, so callers only ever test for 0.
            iInfoID = GetLiveInfoID(iInfoID)
            If iInfoID <= 0 Then
                iInfoID = 0
            End If
        End If

        ValidateInfoID = iInfoID
    End Function


#End Region


    ' Population Functions
    ''' <summary>
    '''  Finds the HTML using the given FileID, and then populates the EditorHTML property with the loaded file data
    ''' </summary>
    ''' <param name="FileID">The FileID of the InfoID had better be found on the system database</param>
    ''' <param name="rte">the RadEditor Control</param>
    ''' <param name="ErrMsg">any associated errors found</param>
    ''' <returns>Boolean true if success, false otherwise</returns>
    ''' <remarks>async via ajax</remarks>
    Public Function SetEditorHTML(ByVal FileID As Integer, ByRef rte As Telerik.Web.UI.RadEditor, ByRef ErrMsg As String) As Boolean
        Dim fileData As Object
        Dim tempPath As String
        Dim infoID As String

        ' clear existing HTML, if any
        rte.Content = ""

        ' load and get file record
        fileData = GetKBFileRecord(FileID)

        ' The editor was cleared above, so a missing record leaves it empty rather than showing
        ' the previous file.
        If NZStr(fileData("Filename")) = "" Then
            ErrMsg = ErrMsg & "File does not exist, it may have been deleted or moved."
        Else
            'Generate our file repository folder if not already

            infoID = NZStr(fileData("InfoID"), "1")
            ' A record without an InfoID is looked up under folder "1".
            tempPath = GetFileRepository()
            ' If the InfoID folder is absent, the editor stays empty, yet the function still
            ' returns True when ErrMsg was empty on entry.
            If FileExists(tempPath, infoID, False) Then

                'Locate the file on the file system
                Dim relPath As String = BuildFolderPath(tempPath, infoID)
                Dim strPath As String = RemoveEndBackSlash(relPath)
                rte.Content = GetFileContents(strPath, CStr(fileData("Filename")), ErrMsg)

            End If


            ' Success is judged on the whole ErrMsg, including text passed in by the caller. A
            ' non-empty ErrMsg on entry makes this return False even after a good load.
            If ErrMsg = "" Then
                Return True
            End If
        End If

        Return False
    End Function

    ''' <summary>
    ''' Locates and deletes the file on the system and the database, base upon the given FileID
    ''' </summary>
    ''' <param name="FileID">the FileID to delete, if found</param>
    ''' <param name="ErrMsg">any error message</param>
    ''' <returns>Boolean - true if successful, false otherwise</returns>
    ''' <remarks>Asynchronous function via ajax</remarks>
    Public Function RemoveFileFromSystemByFileID(ByVal FileID As Integer, ByRef ErrMsg As String) As Boolean
        Dim fileData As Object
        Dim tempPath As String
        Dim infoID As String

        ' load and get file record
        fileData = GetKBFileRecord(FileID)

        If NZStr(fileData("Filename")) = "" Then
            ErrMsg = ErrMsg & "File does not exist, it may have been deleted or moved."
        Else
            'Generate our file repository folder if not already

            infoID = NZStr(fileData("InfoID"), "1")
            tempPath = GetFileRepository()
            If FileExists(tempPath, infoID) Then
                RemoveFileFromSystemByFileID = True
            End If

        End If
    End Function
    Public Function RemoveFileOnSystemByFileID(ByVal FileID As Integer, ByRef ErrMsg As String) As Boolean


    End Function

End Module
