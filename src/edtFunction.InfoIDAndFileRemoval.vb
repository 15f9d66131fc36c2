Imports System.IO
Imports System.Web

''' <summary>
''' Helpers that create, update and read the file records and on-disk HTML behind the rich-text
''' editor controls.
''' </summary>
Partial Module edtFunction

#Region "Nugget Load/Save RichEditor"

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
            If GetLatestLiveVersion(iInfoID) = "" Then iInfoID = 0
            If iInfoID <= 0 Then
                iInfoID = 0
            End If
        End If

        ValidateInfoID = iInfoID
    End Function


#End Region


    ' Population Functions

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
        Dim dt As DataTable = Nothing
        fileData = If(GetKBFileRecord(FileID, dt), dt.Rows(0), dt.NewRow())

        If NZStr(fileData("Filename")) = "" Then
            ErrMsg = ErrMsg & "File does not exist, it may have been deleted or moved."
        Else
            'Generate our file repository folder if not already

            infoID = NZStr(fileData("InfoID"), "1")
            tempPath = GetFileRootDir()
            If IO.Directory.Exists(IO.Path.Combine(tempPath, infoID)) Then
                RemoveFileFromSystemByFileID = True
            End If

        End If
    End Function
    Public Function RemoveFileOnSystemByFileID(ByVal FileID As Integer, ByRef ErrMsg As String) As Boolean


    End Function

End Module
