' Stores uploaded knowledge-base files on disk, keeps a matching row for each in tblKBUploadFiles,
' and makes image thumbnails. In the normal upload path, AddKBFile inserts the row to obtain an
' ID, moves the file to a nested folder built from that ID by GenDirNesting, optionally makes a
' thumbnail, and then writes the final path back. Chunked uploads follow a separate order:
' DirectInsertFileID creates the row and an empty file, AppendBytesToFile adds each chunk, and
' CloseDirectInsertFileID records the final size. The FileInfo column holds "size" or
' "size;width;height", written by GenFileInfo and read by ParseFileInfo. Most file helpers catch
' exceptions, log them through modKBCore.ModuleLog and return False, 0 or an empty string instead
' of throwing.
Option Explicit On
Imports System.Data
Imports System.Data.SqlClient

Module modFileMgmt

  Public Enum FileTypeGroups
    ''' <summary>
    ''' Any extension that GetFileGroup does not list maps to Unknown, so callers only test for
    ''' WebSafeImages.
    ''' </summary>
    Unknown = -1
    WebSafeImages = 0
  End Enum
  Public Enum FileNfoType 'note: 0-based indexing matches order of storage in DB field
    ''' <summary>
    ''' ParseFileInfo uses these values directly as array indexes into the semicolon-split FileInfo
    ''' string, so the order must match what GenFileInfo writes.
    ''' </summary>
    FileSize = 0
    ImgWidth = 1
    ImgHeight = 2
  End Enum

#Region " private DB link methods "

  ''' <summary>
  ''' Nine-digit zero-padded format used by GenDirNesting. FileID \ 1000 is at most 2147483 for an
  ''' Int32, so it always fits.
  ''' </summary>
  Private Const InfoIDDirFmt As String = "000000000"

  ''' <summary>
  ''' Returns True both when the file was deleted and when it did not exist. It returns False only
  ''' when an exception was caught and logged.
  ''' </summary>
  Private Function DelFile(ByVal FullPath As String) As Boolean
    Dim blnSuccess As Boolean = False
    Try
      Dim riInfo As New System.IO.FileInfo(FullPath)
      If riInfo.Exists Then riInfo.Delete()
      blnSuccess = True

      riInfo = Nothing
    Catch ex As Exception
      modKBCore.ModuleLog("Error " & Err.Number & " occurred in Function modFileMgmt.DelFile():" & vbNewLine & _
                                     Err.Description & " " & FullPath, modLogging.SeverityLvl.ErrorNotify)
    End Try
    Return blnSuccess
  End Function
  ''' <summary>
  ''' Creates the target folder if needed before copying. It returns True without copying when
  ''' TargetPath is empty, and False when the source is missing or the copy throws.
  ''' </summary>
  Private Function CopyFile(ByVal SourcePath As String, _
                            ByVal TargetPath As String, _
                            Optional ByVal OverwriteExisting As Boolean = False, Optional ByRef ErrMsg As String = "") As Boolean
    Dim blnSuccess As Boolean = False
    Try
      Dim riInfo As New System.IO.FileInfo(SourcePath)
      If riInfo.Exists Then
        If Len(TargetPath) > 0 Then
          If Not System.IO.Directory.Exists(System.IO.Path.GetDirectoryName(TargetPath)) Then System.IO.Directory.CreateDirectory(System.IO.Path.GetDirectoryName(TargetPath))
          riInfo.CopyTo(TargetPath, OverwriteExisting)
        End If
        blnSuccess = True
      End If

      riInfo = Nothing
    Catch ex As Exception
      Call modKBCore.ModuleLog("Error " & Err.Number & " occurred in Function modFileMgmt.CopyFile():" & vbNewLine & _
                                     Err.Description, modLogging.SeverityLvl.ErrorNotify)
    End Try
    Return blnSuccess
  End Function
  ''' <summary>
  ''' FileInfo.MoveTo will not replace an existing file, so when OverwriteExisting is set the target
  ''' is deleted first. Like CopyFile, it reports success without moving when TargetPath is empty,
  ''' and it creates the target folder on demand.
  ''' </summary>
  Private Function MoveFile(ByVal SourcePath As String, _
                            ByVal TargetPath As String, Optional ByVal OverwriteExisting As Boolean = False) As Boolean
    Dim blnSuccess As Boolean = False
    Try
      Dim riInfo As New System.IO.FileInfo(SourcePath)
      If riInfo.Exists Then
        If Len(TargetPath) > 0 Then
          If Not System.IO.Directory.Exists(System.IO.Path.GetDirectoryName(TargetPath)) Then _
                  System.IO.Directory.CreateDirectory(System.IO.Path.GetDirectoryName(TargetPath))
          If OverwriteExisting And System.IO.File.Exists(TargetPath) Then DelFile(TargetPath)
          riInfo.MoveTo(TargetPath)
        End If
        blnSuccess = True
      End If

      riInfo = Nothing
    Catch ex As Exception
      Call modKBCore.ModuleLog("Error " & Err.Number & " occurred in Function modFileMgmt.MoveFile():" & vbNewLine & _
                                     Err.Description & vbNewLine & "modFileMgmt.MoveFile.TargetPath: " & TargetPath & vbNewLine & vbNewLine, modLogging.SeverityLvl.ErrorNotify)
    End Try
    Return blnSuccess
  End Function
  ''' <summary>
  ''' Keeps the file in its current folder and changes only the name part. NewFileName must be a
  ''' bare name because it is appended after a backslash.
  ''' </summary>
  Private Function RenameFile(ByVal SourcePath As String, _
                              ByVal NewFileName As String, Optional ByVal OverwriteExisting As Boolean = False) As Boolean
    Dim blnSuccess As Boolean = False
    Try
      Dim riInfo As New System.IO.FileInfo(SourcePath)
      If riInfo.Exists Then
        If Len(NewFileName) > 0 Then
          Dim dirPath As String = System.IO.Path.GetDirectoryName(SourcePath)
          Dim NewPath As String = dirPath & "\" & NewFileName
          If OverwriteExisting And System.IO.File.Exists(NewPath) Then DelFile(NewPath)
          riInfo.MoveTo(NewPath)
        End If
        blnSuccess = True
      End If

      riInfo = Nothing
    Catch ex As Exception
      Call modKBCore.ModuleLog("Error " & Err.Number & " occurred in Function modFileMgmt.RenameFile():" & vbNewLine & _
                                     Err.Description, modLogging.SeverityLvl.ErrorNotify)
    End Try
    Return blnSuccess
  End Function
  ''' <summary>
  ''' A path that makes the FileInfo constructor throw is logged and treated as not existing.
  ''' </summary>
  Private Function ChkFileExists(ByVal FullPath As String) As Boolean
    Dim blnSuccess As Boolean = False
    Try
      Dim riInfo As New System.IO.FileInfo(FullPath)
      blnSuccess = riInfo.Exists

      riInfo = Nothing
    Catch ex As Exception
      Call modKBCore.ModuleLog("Error " & Err.Number & " occurred in Function modFileMgmt.ChkFileExists():" & vbNewLine & _
                                     Err.Description, modLogging.SeverityLvl.ErrorNotify)
    End Try
    Return blnSuccess
  End Function

  ''' <summary>
  ''' Runs the INSERT and SELECT SCOPE_IDENTITY() as one batch, so the scalar result is the new
  ''' FileID. FileInfo is read from the file at FullPath, which must exist at that moment.
  ''' LogChanges runs only when a positive ID came back.
  ''' </summary>
  Private Function CreateKBFileRecord(ByVal FullPath As String, ByVal Filename As String) As Integer
    Dim sSql As String = "INSERT INTO tblKBUploadFiles (FileName, FilePath, UploadedBy, FileInfo) VALUES (" & _
      SQLQuotes(Filename, modData.DBType.DBStringN) & ", " & _
      SQLQuotes(FullPath, modData.DBType.DBStringN) & ", " & _
      IGWebAppSecure.Main.GetCurrentLoginID & ", " & _
      SQLQuotes(GenFileInfo(FullPath), modData.DBType.DBStringN) & "); SELECT SCOPE_IDENTITY()"
    Dim result As Integer = CInt(modData.ExecSQLScalar(sSql))
    If result > 0 Then IGWebAppSecure.Main.LogChanges("tblKBUploadFiles", CStr(result), "Insert")
    Return result
  End Function
  ''' <summary>
  ''' Same insert as the other overload, but the caller supplies the FileInfo text instead of it
  ''' being read from disk.
  ''' </summary>
  Private Function CreateKBFileRecord(ByVal FullPath As String, _
                                      ByVal Filename As String, _
                                      ByVal FileInfo As String) As Integer
    Dim sSql As String = "INSERT INTO tblKBUploadFiles (FileName, FilePath, UploadedBy, FileInfo) VALUES (" & _
      SQLQuotes(Filename, modData.DBType.DBStringN) & ", " & _
      SQLQuotes(FullPath, modData.DBType.DBStringN) & ", " & _
      IGWebAppSecure.Main.GetCurrentLoginID & ", " & _
      SQLQuotes(FileInfo, modData.DBType.DBStringN) & "); SELECT SCOPE_IDENTITY()"
    Dim result As Integer = CInt(modData.ExecSQLScalar(sSql))
    If result > 0 Then IGWebAppSecure.Main.LogChanges("tblKBUploadFiles", CStr(result), "Insert")
    Return result
  End Function
  ''' <summary>
  ''' Rewrites the path, the name and a freshly computed FileInfo. It also stamps the current login
  ''' and GetDate() as the new uploader and upload time, so a replaced file looks newly uploaded.
  ''' </summary>
  Private Function UpdKBFileRecord(ByVal FileID As Integer, _
                                   ByVal FilePath As String, _
                                   ByVal Filename As String) As Boolean
    Dim sSql As String = "UPDATE tblKBUploadFiles SET FilePath = " & SQLQuotes(FilePath, modData.DBType.DBStringN) & ", " & _
      "FileInfo = " & SQLQuotes(GenFileInfo(FilePath), modData.DBType.DBStringN) & ", " & _
      "FileName = " & SQLQuotes(Filename, modData.DBType.DBStringN) & ", " & _
      "UploadedBy = " & IGWebAppSecure.Main.GetCurrentLoginID & ", " & _
      "ULDate = GetDate() WHERE FileID = " & FileID
    Dim result As Boolean = (modData.ExecSQLNonQuery(sSql) > 0)
    If result Then IGWebAppSecure.Main.LogChanges("tblKBUploadFiles", CStr(FileID), "Update")
    Return result
  End Function


  ''' <summary>
  ''' Changes only the stored display name and upload stamp. The file on disk keeps its ID-based
  ''' name.
  ''' </summary>
  Friend Function UpdKBFileName(ByVal FileID As Integer, _
                             ByVal Filename As String) As Boolean
    Dim sSql As String = "UPDATE tblKBUploadFiles SET FileName = " & SQLQuotes(Filename, modData.DBType.DBStringN) & ", " & _
      "UploadedBy = " & IGWebAppSecure.Main.GetCurrentLoginID & ", " & _
      "ULDate = GetDate() WHERE FileID = " & FileID
    Dim result As Boolean = (modData.ExecSQLNonQuery(sSql) > 0)
    If result Then IGWebAppSecure.Main.LogChanges("tblKBUploadFiles", CStr(FileID), "Update")
    Return result
  End Function

  Private Function UpdKBFileInfo(ByVal FileID As Integer, _
                                 ByVal FileInfo As String) As Boolean
    ' Used by the chunked upload path, where FileInfo is known only after the last chunk.
    Dim sSql As String = "UPDATE tblKBUploadFiles SET FileInfo = " & SQLQuotes(FileInfo, modData.DBType.DBStringN) & " WHERE FileID = " & FileID
    Dim result As Boolean = (modData.ExecSQLNonQuery(sSql) > 0)
    If result Then IGWebAppSecure.Main.LogChanges("tblKBUploadFiles", CStr(FileID), "Update FileInfo")
    Return result
  End Function
  Private Function UpdKBFileRecordPath(ByVal FileID As Integer, _
                                       ByVal FilePath As String) As Boolean
    ' Called after the file reaches its ID-based location, because that path cannot be known until
    ' the insert has produced the ID.
    Dim sSql As String = "UPDATE tblKBUploadFiles SET FilePath = " & SQLQuotes(FilePath, modData.DBType.DBStringN) & " WHERE FileID = " & FileID
    Dim result As Boolean = (modData.ExecSQLNonQuery(sSql) > 0)
    If result Then IGWebAppSecure.Main.LogChanges("tblKBUploadFiles", CStr(FileID), "UpdatePath")
    Return result
  End Function
  Private Function DelKBFileRecord(ByVal FileID As Integer) As Boolean
    Dim sSql As String = "DELETE FROM tblKBUploadFiles WHERE FileID = " & FileID
    Dim result As Boolean = (modData.ExecSQLNonQuery(sSql) > 0)
    Return result
  End Function
  ''' <summary>
  ''' True only when the FileID matched a row; dt receives the row.
  ''' </summary>
  Friend Function GetKBFileRecord(ByVal FileID As Integer, ByRef dt As DataTable) As Boolean
    Dim sSql As String = "SELECT FileID, FileName, FilePath, FileStatus, ULDate, UploadedBy, FileInfo " & _
      "FROM tblKBUploadFiles " & _
      "WHERE FileID = " & FileID
    Dim result As Boolean = (modData.ExecSQLDR(sSql, dt) > 0)
    Return result
  End Function
  ''' <summary>
  ''' Finds a file by its display name within one version of an info item through tblKBNuggetFiles.
  ''' The SQL is logged when no row matches.
  ''' </summary>
  Friend Function GetKBFileRecord(ByVal InfoID As Integer, ByVal Version As String, ByVal Filename As String, ByRef dt As DataTable) As Boolean
    Dim bResult As Boolean = False
    Dim sSql As String = "SELECT tuf.FileID, tuf.FileName, tuf.FilePath, tuf.FileStatus, tuf.ULDate, tuf.UploadedBy, tuf.FileInfo " & _
      "FROM tblKBUploadFiles tuf " & _
        "INNER JOIN tblKBNuggetFiles tnf ON tnf.FileID = tuf.FileID " & _
        "WHERE tnf.InfoID = " & InfoID & " AND tnf.Version = " & SQLQuotes(Version, modData.DBType.DBStringN) & _
        " AND tuf.Filename=" & SQLQuotes(Filename, modData.DBType.DBStringN)
    bResult = (modData.ExecSQLDR(sSql, dt) > 0)
    If Not bResult Then modKBCore.ModuleLog("Err in GetKBFileRecord SQL:" & sSql, modLogging.SeverityLvl.ErrorNotify)
    Return bResult
  End Function
  Friend Function GetKBTempFileRecord(ByVal TempID As Integer, ByVal Filename As String, ByRef dt As DataTable) As Boolean
    ' The bitwise test skips link rows whose Flag has the IsDeleted bit set, so deleted temp
    ' attachments are never returned.
    Dim sSql As String = "SELECT tuf.FileID, tuf.FileName, tuf.FilePath, tuf.FileStatus, tuf.ULDate, tuf.UploadedBy, tuf.FileInfo " & _
      "FROM tblKBUploadFiles tuf " & _
      "INNER JOIN tblKBTempNuggetFiles tnf ON tnf.FileID = tuf.FileID " & _
      "WHERE tnf.Flag & " & KBAPI.NuggetFileFlag.IsDeleted & " = 0 AND tnf.TempID = " & TempID & _
      " AND tuf.Filename=" & SQLQuotes(Filename, modData.DBType.DBStringN)
    Dim result As Boolean = (modData.ExecSQLDR(sSql, dt) > 0)
    Return result
  End Function
  ''' <summary>
  ''' Callers treat an empty result as "no such file" and check Len before using the path.
  ''' </summary>
  Friend Function GetKBFilePath(ByVal FileID As Integer) As String
    Dim sSql As String = "SELECT FilePath FROM tblKBUploadFiles WHERE FileID = " & FileID
    Dim result As String = modData.NZStr(modData.ExecSQLScalar(sSql))
    Return result
  End Function
  Friend Function SetHTMLKeywordParseFlag(ByVal FileID As Integer, ByVal Flag As Boolean) As Boolean
    ' Stores 1 or 0 in FileStatus.
    Dim sSql As String = "UPDATE tblKBUploadFiles SET FileStatus = " & IIf(Flag, 1, 0) & " WHERE FileID = " & FileID
    Dim result As Boolean = (modData.ExecSQLNonQuery(sSql) > 0)
    Return result
  End Function

  ''' <summary>
  ''' On success FileExtension holds the extension with its leading dot, for example ".pdf". It is
  ''' left unchanged when the file is missing.
  ''' </summary>
  Private Function CheckLinkExt(ByVal FullPath As String, ByRef FileExtension As String) As Boolean
    Dim blnSuccess As Boolean = False
    Try
      Dim riInfo As New System.IO.FileInfo(FullPath)
      If riInfo.Exists Then
        FileExtension = riInfo.Extension
        blnSuccess = True
      End If

      riInfo = Nothing
    Catch ex As Exception
      Call modKBCore.ModuleLog("Error " & Err.Number & " occurred in Function modKBCore.CheckLinkExt():" & vbNewLine & _
                                     Err.Description, modLogging.SeverityLvl.ErrorNotify)
    End Try
    Return blnSuccess
  End Function
  ''' <summary>
  ''' Builds the FileInfo text in FileNfoType order, for example "48213;640;480" for a 640x480 image
  ''' or just "48213" for any other file. A missing file throws at Length and yields "". An image
  ''' that fails to load leaves only the size.
  ''' </summary>
  Private Function GenFileInfo(ByVal FilePath As String) As String
    Dim strResult As String = ""
    Try
      Dim riInfo As New System.IO.FileInfo(FilePath)
      strResult = riInfo.Length.ToString
      riInfo = Nothing

      Dim sExt As String = System.IO.Path.GetExtension(FilePath)
      Select Case GetFileGroup(sExt)
        Case FileTypeGroups.WebSafeImages
          ' Image.FromFile keeps the file locked until Dispose, so the image is disposed as soon
          ' as its dimensions are read.
          Dim img As System.Drawing.Image = System.Drawing.Image.FromFile(Replace(FilePath, "\", IO.Path.DirectorySeparatorChar))
          strResult = strResult & ";" & img.Width & ";" & img.Height
          img.Dispose()
        Case Else

      End Select

    Catch ex As Exception
      Call modKBCore.ModuleLog("Error " & Err.Number & " occurred in Function modKBCore.GenFileInfo():" & vbNewLine & _
                               Err.Description, modLogging.SeverityLvl.ErrorNotify)
    End Try
    Return strResult
  End Function
  ''' <summary>
  ''' Lengths of 2 GB or more overflow CInt. That exception is caught and logged, and 0 is returned.
  ''' </summary>
  Friend Function GenFileSize(ByVal FilePath As String) As Integer
    Dim intResult As Integer = 0
    Try
      Dim riInfo As New System.IO.FileInfo(FilePath)
      intResult = CInt(riInfo.Length)
      riInfo = Nothing
    Catch ex As Exception
      Call modKBCore.ModuleLog("Error " & Err.Number & " occurred in Function modKBCore.GenFileSize():" & vbNewLine & _
                               Err.Description, modLogging.SeverityLvl.ErrorNotify)
    End Try
    Return intResult
  End Function
  Private Function GetFileGroup(ByVal Extension As String) As FileTypeGroups
    Dim intResult As FileTypeGroups
    ' The match ignores case and expects the leading dot. Only these four extensions count as
    ' images, so for example ".jpeg" is Unknown.
    Select Case LCase(Extension)
      Case ".jpg", ".gif", ".png", ".bmp"
        intResult = FileTypeGroups.WebSafeImages
      Case Else
        intResult = FileTypeGroups.Unknown
    End Select
    Return intResult
  End Function
  ''' <summary>
  ''' Moves the file into TargetDir under TargetFilename. CreateDirectory does nothing when the
  ''' folder already exists. If either target part is empty it reports success without moving.
  ''' </summary>
  Private Function CheckLink(ByVal FullPath As String, ByVal TargetDir As String, ByVal TargetFilename As String, Optional ByVal OverwriteExisting As Boolean = False) As Boolean
    Dim blnSuccess As Boolean = False
    Try
      Dim riInfo As New System.IO.FileInfo(FullPath)
      If riInfo.Exists Then
        If OverwriteExisting Then DelFile(TargetDir & "\" & TargetFilename)
        If Len(TargetDir) > 0 And Len(TargetFilename) > 0 Then
          Call System.IO.Directory.CreateDirectory(TargetDir)
          riInfo.MoveTo(TargetDir & "\" & TargetFilename)
        End If
        blnSuccess = True
      End If

      riInfo = Nothing
    Catch ex As Exception
      Call modKBCore.ModuleLog("Error " & Err.Number & " occurred in Function modKBCore.CheckLink():" & vbNewLine & _
                                     Err.Description, modLogging.SeverityLvl.ErrorNotify)
    End Try
    Return blnSuccess
  End Function
  Friend Function ParseFileInfo(ByVal FileInfoData As String, ByVal NfoType As FileNfoType, Optional ByVal AutoFormat As Boolean = False) As String
    Dim strResult As String = ""
    ' The index guard makes a missing field return "". For example, ImgWidth of "2048" (a
    ' non-image) has only one element, so the result is "".
    Dim ary() As String = Split(FileInfoData, ";")
    If ary.Length > NfoType Then strResult = ary(NfoType)
    If Not AutoFormat Then
      Return strResult
    Else
      Select Case NfoType
        Case modFileMgmt.FileNfoType.FileSize
          If IsNumeric(strResult) Then
            ' The unit is chosen by digit count. For example, "2048576" has 7 digits, so 2048576 /
            ' 1000000 is formatted as "2.05 MB". Ten or more digits use CDbl because such values
            ' can exceed the Integer range that CInt accepts.
            Select Case Len(strResult)
              Case Is >= 10 '1,000,000,000+ bytes = 1+ gigabytes
                strResult = Format(CDbl(strResult) / 1000000000, "0.00 GB")
              Case Is >= 7 '1,000,000+ bytes = 1+ megabytes
                strResult = Format(CInt(strResult) / 1000000, "0.00 MB")
              Case Is >= 4 '1,000+ bytes = 1+ kilobytes
                strResult = Format(CInt(strResult) / 1000, "0.00 KB")
              Case Else 'bytes (0 - 999)
                strResult = strResult & " B"
            End Select
          End If
      End Select
    End If
    Return strResult
  End Function
  ''' <summary>
  ''' URL-encoding goes through HttpContext.Current, so bUrlEncode requires a live web request.
  ''' </summary>
  Friend Function GetFileName(ByVal Path As String, Optional ByVal bUrlEncode As Boolean = False) As String
    Dim strResult As String = System.IO.Path.GetFileName(Path)
    If bUrlEncode Then strResult = System.Web.HttpContext.Current.Server.UrlEncode(strResult)
    Return strResult
  End Function
#End Region

#Region " KB-specific file handling "

  ''' <summary>
  ''' Returns the new FileID, or 0 on any failure. In that case a user-facing "&lt;LI&gt;" message
  ''' is appended to ErrMsg, so several messages can build into one HTML list.
  ''' </summary>
  Friend Function AddKBFile(ByVal SourcePath As String, Optional ByVal FileName As String = Nothing, Optional ByRef ErrMsg As String = "") As Integer
    Dim intResult As Integer = 0
    If FileName Is Nothing Then FileName = System.IO.Path.GetFileName(SourcePath)

    If Not ChkFileExists(SourcePath) Then
      ErrMsg = ErrMsg & "<LI>I'm sorry, the uploaded file was not found. Please check with your administrator for support."
      modKBCore.ModuleLog("Err in AddKBFile(" & SourcePath & ", " & FileName & "):" & vbNewLine & _
                          " - file not found!" & vbNewLine & vbNewLine, _
                          modLogging.SeverityLvl.ErrorNotify)
      Return intResult 'short circuit
    End If

    Dim newID As Integer = CreateKBFileRecord(SourcePath, FileName)
    If Not newID > 0 Then
      ErrMsg = ErrMsg & "<LI>I'm sorry, an unexpected error in the upload process occurred. Please check with your administrator for support."
      modKBCore.ModuleLog("Err in CreateKBFileRecord(" & SourcePath & ", " & FileName & ")" & vbNewLine & vbNewLine, _
                          modLogging.SeverityLvl.ErrorNotify)
      Return intResult 'short circuit
    End If
    '1) create file record first to get ID
    '2) move file based on ID (implicit dir creation if needed), overwriting default value of zero file created if applicable
    '3) update database record with final path

    Dim FileExt As String = System.IO.Path.GetExtension(SourcePath)
    ' GenDirNesting ends with a backslash, so for ID 1234567 and ".jpg" the target is
    ' FileRootDir\000\001\234\1234567.jpg.
    Dim sTargetPath As String = GenDirNesting(newID) & newID & FileExt
    ' No overwrite is requested because a freshly issued ID should have no file yet.
    If Not MoveFile(SourcePath, sTargetPath, False) Then
      ErrMsg = ErrMsg & "<LI>I'm sorry, the uploaded file could not be moved. Please check with your administrator for support."
      modKBCore.ModuleLog("The uploaded file could not be moved:" & vbNewLine & "modFileMgmt.AddKBFile.SourcePath: " & SourcePath & "|TargetPath: " & sTargetPath & vbNewLine & vbNewLine, _
                          modLogging.SeverityLvl.ErrorNotify)
      Return intResult 'short circuit
    End If

    ' The thumbnail sits next to the stored file with "t" before the extension, which is where
    ' DelKBFile later looks for it.
    If modKBCore.GenerateImageThumbnailsOnUpload And _
        GetFileGroup(FileExt) = FileTypeGroups.WebSafeImages Then _
      GenThumbnail(sTargetPath, GenThumbnailPath(sTargetPath), modKBCore.GenerateImageThumbnailsWidth, modKBCore.GenerateImageThumbnailsHeight)

    UpdKBFileRecordPath(newID, sTargetPath)

    intResult = newID
    Return intResult
  End Function
  ''' <summary>
  ''' Keeps the existing FileID and its folder, and moves the new upload over the old file with
  ''' overwrite enabled. The row then receives the new path, name, FileInfo and upload stamp through
  ''' UpdKBFileRecord.
  ''' </summary>
  Friend Function ReplaceKBFile(ByVal SourcePath As String, ByVal FileID As Integer, Optional ByVal FileName As String = Nothing, Optional ByRef ErrMsg As String = "") As Boolean
    Dim blnSuccess As Boolean = False
    If FileName Is Nothing Then FileName = System.IO.Path.GetFileName(SourcePath)

    If Not ChkFileExists(SourcePath) Then
      ErrMsg = ErrMsg & "<LI>I'm sorry, the uploaded file was not found. Please check with your administrator for support."
      Return blnSuccess 'short circuit
    End If

    'FileExists at target already handled by MoveFile (ignore case on calling func)
    Dim FileExt As String = System.IO.Path.GetExtension(SourcePath)
    ' The extension comes from the new upload, so the stored file takes on the new file's
    ' extension.
    Dim sTargetPath As String = GenDirNesting(FileID) & FileID & FileExt
    If Not MoveFile(SourcePath, sTargetPath, True) Then
      ErrMsg = ErrMsg & "<LI>I'm sorry, the uploaded file could not be moved. Please check with your administrator for support."
      Return blnSuccess 'short circuit
    End If

    If modKBCore.GenerateImageThumbnailsOnUpload And _
        GetFileGroup(FileExt) = FileTypeGroups.WebSafeImages Then _
      GenThumbnail(sTargetPath, GenThumbnailPath(sTargetPath), modKBCore.GenerateImageThumbnailsWidth, modKBCore.GenerateImageThumbnailsHeight)

    blnSuccess = UpdKBFileRecord(FileID, sTargetPath, FileName)
    Return blnSuccess
  End Function
  ''' <summary>
  ''' The path is read before the row is deleted because the row is the only record of it. Files are
  ''' removed only after the row delete succeeds. The result reflects the main file; the thumbnail
  ''' delete result is ignored.
  ''' </summary>
  Friend Function DelKBFile(ByVal FileID As Integer) As Boolean
    Dim blnSuccess As Boolean = False
    Dim FilePath As String = GetKBFilePath(FileID)
    If DelKBFileRecord(FileID) Then
      blnSuccess = DelFile(FilePath)
      If GetFileGroup(System.IO.Path.GetExtension(FilePath)) = FileTypeGroups.WebSafeImages Then _
        DelFile(GenThumbnailPath(FilePath))
    End If
    Return blnSuccess
  End Function

  ''' <summary>
  ''' First step of a chunked upload. It inserts a row with an empty FilePath to get an ID, creates
  ''' a zero-length file at the ID-based path, records that path, and links the file to the temp
  ''' nugget. Returns the new FileID, or 0 if the insert produced none.
  ''' </summary>
  Friend Function DirectInsertFileID(ByVal Filename As String, ByVal TempNuggetID As Integer) As Integer
    Dim intResult As Integer
    Dim sSql As String = "INSERT INTO tblKBUploadFiles (FileName, FilePath, UploadedBy) VALUES (" & _
      SQLQuotes(Filename, modData.DBType.DBStringN) & ", " & _
      "'', " & _
      IGWebAppSecure.Main.GetCurrentLoginID & "); SELECT SCOPE_IDENTITY()"
    intResult = modData.NZInt(modData.ExecSQLScalar(sSql))
    If intResult > 0 Then
      Dim FileExt As String = System.IO.Path.GetExtension(Filename)
      Dim sTargetPath As String = GenDirNesting(intResult) & intResult & FileExt
      ' Clears any leftover file at this ID's path so the chunks that follow start from an empty
      ' file.
      If System.IO.File.Exists(sTargetPath) Then _
        System.IO.File.Delete(sTargetPath)
      ' File.Create does not create folders, so the nested directory is made first, as in MoveFile.
      If Not System.IO.Directory.Exists(System.IO.Path.GetDirectoryName(sTargetPath)) Then _
              System.IO.Directory.CreateDirectory(System.IO.Path.GetDirectoryName(sTargetPath))
      ' The stream is closed at once so AppendBytesToFile can open the file later.
      Dim strm As System.IO.FileStream = System.IO.File.Create(sTargetPath)
      strm.Close()
      UpdKBFileRecordPath(intResult, sTargetPath)

      'situation 1
      'received first chunk before temp nuggetID was know (dyn cre push from client)
      Dim sSql2 As String = "INSERT INTO tblKBTempNuggetFiles (TempID, FileID, FileType, Flag) VALUES (" & _
                           TempNuggetID & "," & _
                           intResult & "," & _
                           1 & "," & _
                           KBAPI.TempFileFlag.NewFile & ")"
      ' The link row marks the file as new for the temp nugget, with FileType 1.
      modData.ExecSQLNonQuery(sSql2)

    End If
    Return intResult
  End Function
  ''' <summary>
  ''' Chunks must arrive in order after DirectInsertFileID has set the stored path. Each call opens
  ''' the file in Append mode, writes the whole array to the end and closes it. Returns False only
  ''' when no path is stored for the FileID.
  ''' </summary>
  Friend Function AppendBytesToFile(ByVal FileID As Integer, ByVal Bytes() As Byte) As Boolean
    Dim blnSuccess As Boolean = False
    Dim sTargetPath As String = GetKBFilePath(FileID)
    If Len(sTargetPath) > 0 Then
      Dim strm As System.IO.FileStream = System.IO.File.Open(sTargetPath, IO.FileMode.Append)
      strm.Write(Bytes, 0, Bytes.Length)
      strm.Close()
      blnSuccess = True
    End If
    Return blnSuccess
  End Function
  ''' <summary>
  ''' Last step of a chunked upload. It sets FileInfo to the final byte count only, with no image
  ''' dimensions, so ParseFileInfo returns "" for width and height.
  ''' </summary>
  Friend Function CloseDirectInsertFileID(ByVal FileID As Integer, ByVal Hash As String) As Boolean
    Dim blnSuccess As Boolean = False
    Dim FilePath As String = GetKBFilePath(FileID)
    If Len(FilePath) > 0 Then
      blnSuccess = UpdKBFileInfo(FileID, CStr(GenFileSize(FilePath)))
    End If
    Return blnSuccess
  End Function

#End Region

#Region " File hashing ALGs "
  ''' <summary>
  ''' Computes the MD5 of the UTF-8 bytes of InputData followed by the lowercased salt, giving a
  ''' 16-byte array. Salts that differ only in case therefore give the same hash.
  ''' </summary>
  Friend Function GetStrHash(ByVal InputData As String, ByVal salt As String) As Byte()
    Dim MD5Provider As New System.Security.Cryptography.MD5CryptoServiceProvider
    Dim ByteConv As New System.Text.UTF8Encoding
    Dim Result() As Byte = MD5Provider.ComputeHash(ByteConv.GetBytes(InputData & LCase(salt)))
    ByteConv = Nothing
    MD5Provider = Nothing
    Return Result
  End Function
#End Region

#Region " File DirNesting ALGs "
  ''' <summary>
  ''' Splits the thousands part of the ID into three-digit folder levels, so each leaf folder holds
  ''' up to 1000 IDs. For example, 1234567 \ 1000 = 1234, which formats to "000001234". Inserts at
  ''' 3, 7 and 11 give "000\001\234\", and the last slash is appended at the end because the string
  ''' is then 11 long. The result ends with a separator so callers can append the file name
  ''' directly.
  ''' </summary>
  Friend Function GenDirNesting(ByVal FileID As Integer, Optional ByVal WithFileRootDir As Boolean = True) As String
    Dim sStartDir As String = Format(FileID \ 1000, InfoIDDirFmt)
    For intPass As Int16 = 1 To 3
      'begin inserting– start after [predicate letter] + [delimiting slashes]
      'then increase based on [desicendant-forming letter] + [delimiting slashe]
      'until finished concat'ing highest-level KB ID identifier
      sStartDir = sStartDir.Insert(intPass * 3 + intPass - 1, "\")
    Next
    If WithFileRootDir Then sStartDir = FileRootDir & "\" & sStartDir
    Return sStartDir
  End Function
  Friend Function MakeWinFileFmtSafe(ByVal Str As String) As String
    ' Strips the nine characters Windows forbids in file names without replacing them, so "a/b:c"
    ' becomes "abc".
    Dim sOutput As String = Replace(Str, "/", "")
    sOutput = Replace(sOutput, "\", "")
    sOutput = Replace(sOutput, ":", "")
    sOutput = Replace(sOutput, "*", "")
    sOutput = Replace(sOutput, "?", "")
    sOutput = Replace(sOutput, Chr(34), "") 'quote "
    sOutput = Replace(sOutput, "<", "")
    sOutput = Replace(sOutput, ">", "")
    sOutput = Replace(sOutput, "|", "")
    Return sOutput
  End Function
#End Region

#Region " Thumbnail passthru to Image Processing Module "

  ''' <summary>
  ''' Writes a thumbnail that keeps the source's aspect ratio and fits within ResizeWidth x
  ''' ResizeHeight. Returns True only after the save succeeds; errors are logged and return False.
  ''' </summary>
  Friend Function GenThumbnail(ByVal SourcePath As String, _
                               ByVal DestinationPath As String, _
                               Optional ByVal ResizeWidth As Int32 = 0, Optional ByVal ResizeHeight As Int32 = 0) As Boolean
    Dim safeResult As Boolean = False
    Dim Image As System.Drawing.Image = Nothing
    Dim new_thumbnail As System.Drawing.Image = Nothing

    Try
      Image = System.Drawing.Image.FromFile(Replace(SourcePath, "\", IO.Path.DirectorySeparatorChar))
      'FYI: If aspect ratio changes are necessary for other image manips (ie: technical posters coming soon!),
      '     right here at this beginning step we feed the user entered dimensions into a temporary proportional
      '     image width and height values that will then be passed to the GetThumbnailImage method.
      'Just as a friendly reminder, we want to treat both dimensions as proportional since we intend to
      '    PRESERVE the original image's aspect ration as we do not wish to distort the appearance of dest img
      If Not Image Is Nothing Then
        Dim ratio_x As Double
        Dim ratio_y As Double
        Dim thumb_width As Int32 = Image.Width
        Dim thumb_height As Int32 = Image.Height
        ' With no size given, a 50x50 box is used.
        If ResizeHeight = 0 And ResizeWidth = 0 Then
          ResizeHeight = 50
          ResizeWidth = 50
        End If
        ' A dimension left at 0 keeps its ratio at 0, so the other dimension decides. For example,
        ' width 100 alone on an 800-pixel-wide image gives ratio_x 8, and the height is scaled by
        ' the same 8.
        If ResizeWidth > 0 Then ratio_x = thumb_width / ResizeWidth
        If ResizeHeight > 0 Then ratio_y = thumb_height / ResizeHeight

        'The second piece of code will figure which method to use: width or height, when generating the image.
        'We generally want to use the method that would return the smaller value because we want to be sure
        'that the generated image is not bigger than the max height or width that we had set for the image.
        'The one with the bigger ratio increase will be resized to conform with the value and the other will
        'be resized proportionately.
        If ratio_x > ratio_y Then
          thumb_height = CInt(Image.Height / ratio_x)
          thumb_width = CInt(Image.Width / ratio_x)
        Else
          thumb_height = CInt(Image.Height / ratio_y)
          thumb_width = CInt(Image.Width / ratio_y)
        End If

        'Generates thumbnail with thumb_width and thumb_height.
        Dim imgcallback As System.Drawing.Image.GetThumbnailImageAbort = _
          New System.Drawing.Image.GetThumbnailImageAbort(AddressOf ThumbnailCallback)
        new_thumbnail = Image.GetThumbnailImage(thumb_width, thumb_height, imgcallback, System.IntPtr.Zero)
        ' Saving with the source's RawFormat keeps the thumbnail in the same format as its
        ' extension.
        new_thumbnail.Save(Replace(DestinationPath, "\", IO.Path.DirectorySeparatorChar), Image.RawFormat)
        safeResult = True

      End If
    Catch ex As Exception
      Call modKBCore.ModuleLog("Err generating thumbnails: " & ex.Message, modLogging.SeverityLvl.ErrorNotify)
    Finally
      'dispose of GDI resources as necessary
      If Not Image Is Nothing Then Image.Dispose()
      Image = Nothing
      If Not new_thumbnail Is Nothing Then
        new_thumbnail.Dispose()
        new_thumbnail = Nothing
      End If
    End Try
    Return safeResult
  End Function

  'This function is to comply with an input requirement of the GetThumbnailImage method that is not used, but required.
  Private Function ThumbnailCallback() As Boolean
    ' Returning False tells GetThumbnailImage never to abort.
    Return False
  End Function

  ''' <summary>
  ''' Inserts "t" before the extension, so "…\1234567.jpg" becomes "…\1234567t.jpg". Both
  ''' AddKBFile/ReplaceKBFile and DelKBFile rely on this same rule.
  ''' </summary>
  Friend Function GenThumbnailPath(ByVal OriginalImagePath As String) As String
    Dim sExt As String = System.IO.Path.GetExtension(OriginalImagePath)
    Dim updPath As String = Replace(OriginalImagePath, sExt, "t" & sExt)
    Return updPath
  End Function

#End Region

#Region " Public Enums "
  Public Enum DropDownListToggleProp
    Display = 0
    Visibility = 1
  End Enum

  Public Enum DropDownListToggleBy
    Value = 0
    Index = 1
  End Enum

  Public Enum ElementCheck
    ExecOnlyIfAllExist = 0
    EnsureIndividual = 1
    NoCheck = 2
  End Enum
#End Region

End Module
