' Manages folio versions and the files attached to each version, using tblKBNuggetVersions for
' version rows and tblKBNuggetFiles to link a version to stored files in tblKBUploadFiles. The add
' and replace paths share one order of steps: CanEditNuggetVer checks the edit right, AddKBFile
' stores the upload, AssignFileToNugget links it, ResetNuggetApprovals runs, and LogChanges
' records the change. Deleting removes the link first and then removes the stored file only when
' IsSharedFile reports no other use. The transfer helpers copy files from another version or a
' template through XferFileToNugget. Failures add "<LI>" items to a ByRef ErrMsg and return 0, -1
' or False.
Imports System.IO
Imports IGWebAppSecure.Main
Imports GlobalSearch.BLL
Imports iContactAPI

Partial Module modKBCore

#Region "Folio Versioning"

#Region "Get"
  ''' <summary>
  ''' Reads the version row for InfoID and Version and fills the ByRef outputs, with NZ defaults for
  ''' null columns. It returns True only when a row exists. When none does, the outputs keep
  ''' whatever the caller passed in and a message is appended. No permission check is made here.
  ''' </summary>
  Private Function _GetNuggetVersion(ByVal InfoID As Integer, ByVal Version As String, _
                                        Optional ByRef Status As String = "", Optional ByRef CreatedBy As Integer = 0, _
                                        Optional ByRef CreatedOn As Date = Nothing, Optional ByRef PostedBy As Integer = 0, _
                                        Optional ByRef PostedOn As Date = Nothing, _
                                        Optional ByRef EffectiveDateFrom As Date = Nothing, Optional ByRef EffectiveDateTo As Date = Nothing, _
                                        Optional ByRef ErrMsg As String = "") As Boolean
    Dim strSQL As String
    Dim dt As DataTable = Nothing
    Dim blnResult As Boolean = False

    strSQL = "SELECT Status, CreatedBy, CreatedOn, PostedBy, PostedOn, EffectDateFrom, EffectDateTo FROM tblKBNuggetVersions WHERE InfoID = " & InfoID & _
              " AND Version = " & modData.SQLQuotes(Version, DBType.DBStringN)
    ExecSQLDR(strSQL, dt)

    If dt.Rows.Count > 0 Then
      ' Only the first row is read, so a duplicate (InfoID, Version) pair would go unnoticed.
      Status = NZStr(dt.Rows(0)("Status"), "")
      CreatedBy = NZInt(dt.Rows(0)("CreatedBy"), 0)
      CreatedOn = NZDate(dt.Rows(0)("CreatedOn"), Nothing)
      PostedBy = NZInt(dt.Rows(0)("PostedBy"), 0)
      PostedOn = NZDate(dt.Rows(0)("PostedOn"), Nothing)
      EffectiveDateFrom = NZDate(dt.Rows(0)("EffectDateFrom"), Nothing)
      EffectiveDateTo = NZDate(dt.Rows(0)("EffectDateTo"), Nothing)

      blnResult = True
    Else
      ErrMsg &= "<LI>No such folio found"
    End If

    Return blnResult
  End Function

#End Region

#Region "Add/Del Methods"
  ''' <summary>
  ''' Deletes only the version row and needs the Edit permission on the folio. It returns True when
  ''' at least one row was removed, and False when no row matched.
  ''' </summary>
  Friend Function DelNuggetVersion(ByVal InfoID As Integer, _
                                   ByVal Version As String, _
                                   Optional ByRef ErrMsg As String = "") As Boolean
    Dim blnResult As Boolean = False
    Dim strSQL As String

    ' An InfoID of zero or less returns False without adding any message.
    If InfoID > 0 Then
      ' Check for permissions
      If Not CanAccess(InfoID, KBAPI.SecPermission.Edit) Then
        ErrMsg &= "<LI>I'm sorry, you do not have the necessary permissions to view this folio. " & _
          "Please check with your administrator for support."
      Else
        strSQL = "DELETE FROM tblKBNuggetVersions WHERE InfoID = " & InfoID & _
                 " AND Version = " & modData.SQLQuotes(Version, DBType.DBStringN)
        ' A missing version deletes no rows, so the result is False even though nothing went
        ' wrong.
        blnResult = (ExecSQLNonQuery(strSQL) > 0)
      End If
    End If
    Return blnResult
  End Function
#End Region
#End Region

#Region "Nugget Files"
  ''' <summary>
  ''' Returns -1 for an InfoID that is not positive, so callers can tell a bad ID apart from a folio
  ''' with 0 versions.
  ''' </summary>
  Friend Function CountVersions(ByVal InfoID As Integer) As Integer
    If InfoID <= 0 Then Return -1
    Dim strSQL As String
    Dim intCount As Integer

    strSQL = "SELECT COUNT(Version) FROM tblKBNuggetVersions WHERE InfoID = " & InfoID
    intCount = NZInt(ExecSQLScalar(strSQL))
    Return intCount
  End Function

  Friend Function HasVersion(ByVal InfoID As Integer, ByVal Version As String) As Boolean
    If InfoID <= 0 Then Return False

    Dim strSQL As String
    Dim blnHasVersion As Boolean

    strSQL = "SELECT InfoID FROM tblKBNuggetVersions WHERE InfoID = " & InfoID & _
             " AND Version = " & modData.SQLQuotes(Version, DBType.DBStringN)
    ' The guard above makes every matching InfoID positive, so a value above 0 means the version
    ' row exists.
    blnHasVersion = (NZInt(ExecSQLScalar(strSQL)) > 0)
    Return blnHasVersion
  End Function

  Friend Function GetLatestVersion(ByVal InfoID As Integer) As String
    Dim Result As String
    Dim strSQL As String

    ' TOP 1 with a descending sort takes the highest Version under the column's own ordering. No
    ' row gives whatever NZStr makes of an empty scalar.
    strSQL = "SELECT TOP 1 Version FROM tblKBNuggetVersions WHERE InfoID=" & InfoID & _
             " ORDER BY Version DESC"
    Result = NZStr(ExecSQLScalar(strSQL))
    Return Result
  End Function

  Friend Function GetVersionCreator(ByVal InfoID As Integer, _
                                    ByVal Version As String) As Integer
    Dim Result As Integer
    Dim strSQL As String

    ' Looks up the creator of one specific version, whereas GetEditedVersionCreator below reads
    ' from the temporary-edit table by TempID.
    strSQL = "SELECT TOP 1 CreatedBy FROM tblKBNuggetVersions WHERE InfoID=" & InfoID & _
             " AND Version=" & SQLQuotes(Version, DBType.DBStringN)
    Result = NZInt(ExecSQLScalar(strSQL))
    Return Result
  End Function

  Friend Function GetEditedVersionCreator(ByVal TempID As Integer) As Integer
    Dim Result As Integer
    Dim strSQL As String

    strSQL = "SELECT TOP 1 CreatedBy FROM tblKBTempNuggets WHERE TempID=" & TempID
    Result = NZInt(ExecSQLScalar(strSQL))
    Return Result
  End Function

  ''' <summary>
  ''' Adds an uploaded file to a folio version and returns the new FileID, or 0 on any failure. The
  ''' upload is refused when the version already has a file with the same name. Approvals are reset
  ''' and the insert is logged with InfoID|Version|FileID|login only after the link succeeds.
  ''' </summary>
  Friend Function AddNuggetFile(ByVal InfoID As Integer, ByVal Version As String, _
                                ByVal Filename As String, ByVal TempPath As String, _
                                Optional ByVal Details As String = Nothing, _
                                Optional ByVal PageOrder As Int16 = -1, _
                                Optional ByVal PageName As String = Nothing, _
                                Optional ByVal FileType As Int16 = -1, _
                                Optional ByRef ErrMsg As String = "") As Integer
    Dim FileID As Integer = 0

    ' The empty Then is intentional: when the edit check fails, FileID stays 0 and
    ' CanEditNuggetVer receives ErrMsg.
    If Not CanEditNuggetVer(InfoID, Version, ErrMsg) Then
    ElseIf ChkNuggetHasFilename(InfoID, Version, Filename) Then
      ErrMsg &= "<LI>Unable to add this file as the filename '" & _
        Filename & "' is already being used in this folio version."
    Else
      Dim newFileID As Integer = AddKBFile(TempPath, Filename, ErrMsg)
      ' AddKBFile returns an ID of 1 or more on success, so any lower value skips linking
      ' entirely.
      If newFileID >= 1 Then
        If AssignFileToNugget(InfoID, Version, newFileID, Details, PageOrder, PageName, FileType, Nothing) Then

          ' 2016.07.26: Approvals Workflow
          ResetNuggetApprovals(InfoID, Version, ErrMsg)

          FileID = newFileID
          LogChanges("tblKBNuggetFiles", InfoID & "|" & Version & "|" & newFileID & "|" & _
                                                  GetCurrentLoginID, "Insert", "")
        End If
      End If
    End If
    Return FileID
  End Function

  ''' <summary>
  ''' Follows the same path as AddNuggetFile but skips ChkNuggetHasFilename. Two links in one
  ''' version can therefore carry the same filename.
  ''' </summary>
  Friend Function AddNuggetFileNoDuplicateCheck(ByVal InfoID As Integer, ByVal Version As String, _
                                ByVal Filename As String, ByVal TempPath As String, _
                                Optional ByVal Details As String = Nothing, _
                                Optional ByVal PageOrder As Int16 = -1, _
                                Optional ByVal PageName As String = Nothing, _
                                Optional ByVal FileType As Int16 = -1, _
                                Optional ByRef ErrMsg As String = "") As Integer
    Dim FileID As Integer = 0

    If Not CanEditNuggetVer(InfoID, Version, ErrMsg) Then
    Else
      Dim newFileID As Integer = AddKBFile(TempPath, Filename, ErrMsg)
      If newFileID >= 1 Then
        If AssignFileToNugget(InfoID, Version, newFileID, Details, PageOrder, PageName, FileType, Nothing) Then

          ' 2016.07.26: Approvals Workflow
          ResetNuggetApprovals(InfoID, Version, ErrMsg)

          FileID = newFileID
          LogChanges("tblKBNuggetFiles", InfoID & "|" & Version & "|" & newFileID & "|" & _
                                                  GetCurrentLoginID, "Insert", "")
        End If
      End If
    End If
    Return FileID
  End Function


  ''' <summary>
  ''' Replaces the content of FileID within a version and returns the FileID now in use. When
  ''' IsSharedFile is true, a new stored file is created and linked, and the old link is dropped. In
  ''' that case a shared file 42 might come back as a new ID such as 57. Otherwise the stored file
  ''' is overwritten in place and 42 itself is returned.
  ''' </summary>
  Friend Function ReplaceNuggetFile(ByVal InfoID As Integer, ByVal Version As String, _
                                    ByVal FileID As Integer, ByVal Filename As String, _
                                    ByVal TempPath As String, _
                                    Optional ByVal Details As String = Nothing, _
                                    Optional ByVal PageOrder As Int16 = -1, _
                                    Optional ByVal PageName As String = Nothing, _
                                    Optional ByVal FileType As Int16 = -1, _
                                    Optional ByRef ErrMsg As String = "") As Integer

    Dim FileIDUsed As Integer = 0

    ' Check for permissions
    If Not CanEditNuggetVer(InfoID, Version, ErrMsg) Then
    ElseIf ChkNuggetHasFilename(InfoID, Version, Filename, FileID) Then
      ErrMsg &= "<LI>Unable to add this file as the filename '" & _
        Filename & "' is already being used in this folio version."
    ElseIf IsSharedFile(FileID, InfoID, Version) Then
      ' Check if file is shared; if so, delete and add new file assoc.
      Dim newFileID As Integer = AddKBFile(TempPath, Filename, ErrMsg)
      If newFileID >= 1 Then
        ' The new link is made before the old one is removed, so a failed assignment leaves the
        ' version still pointing at its original file.
        If AssignFileToNugget(InfoID, Version, newFileID, Details, PageOrder, PageName, FileType, Nothing) Then
          FileIDUsed = newFileID
          ' DelNuggetFile takes care of the approval reset, the logging and the sharing check for
          ' the old file.
          DelNuggetFile(InfoID, Version, FileID, ErrMsg)
        End If
      End If
    Else
      ' Only this path edits the stored file itself. Approvals are reset inside
      ' UpdNuggetFileDetails, and only if its UPDATE touches a row.
      If modFileMgmt.ReplaceKBFile(TempPath, FileID, Filename, ErrMsg) Then
        FileIDUsed = FileID
        UpdNuggetFileDetails(InfoID, Version, FileID, Details, PageOrder, PageName, FileType, ErrMsg)
      End If
    End If
    Return FileIDUsed
  End Function

  ''' <summary>
  ''' Same three-way flow as ReplaceNuggetFile without the duplicate-filename check.
  ''' </summary>
  Friend Function ReplaceNuggetFileNoDuplicateCheck(ByVal InfoID As Integer, ByVal Version As String, _
                                    ByVal FileID As Integer, ByVal Filename As String, _
                                    ByVal TempPath As String, _
                                    Optional ByVal Details As String = Nothing, _
                                    Optional ByVal PageOrder As Int16 = -1, _
                                    Optional ByVal PageName As String = Nothing, _
                                    Optional ByVal FileType As Int16 = -1, _
                                    Optional ByRef ErrMsg As String = "") As Integer

    Dim FileIDUsed As Integer = 0

    ' Check for permissions
    If Not CanEditNuggetVer(InfoID, Version, ErrMsg) Then
    ElseIf IsSharedFile(FileID, InfoID, Version) Then
      ' Check if file is shared; if so, delete and add new file assoc.
      Dim newFileID As Integer = AddKBFile(TempPath, Filename, ErrMsg)
      If newFileID >= 1 Then
        If AssignFileToNugget(InfoID, Version, newFileID, Details, PageOrder, PageName, FileType, Nothing) Then
          FileIDUsed = newFileID
          DelNuggetFile(InfoID, Version, FileID, ErrMsg)
        End If
      End If
    Else
      If modFileMgmt.ReplaceKBFile(TempPath, FileID, Filename, ErrMsg) Then
        FileIDUsed = FileID
        UpdNuggetFileDetails(InfoID, Version, FileID, Details, PageOrder, PageName, FileType, ErrMsg)
      End If
    End If
    Return FileIDUsed
  End Function

  ''' <summary>
  ''' Removes one file link from a version and returns True once the link is gone. Whether the
  ''' stored file is also deleted does not affect the result.
  ''' </summary>
  Friend Function DelNuggetFile(ByVal InfoID As Integer, ByVal Version As String, _
                                ByVal FileID As Integer, Optional ByRef ErrMsg As String = "") As Boolean
    Dim blnResult As Boolean = False

    ' Check for permissions
    If Not CanEditNuggetVer(InfoID, Version, ErrMsg) Then
    ElseIf DeassignFileFromNugget(InfoID, Version, FileID) Then
      ' 2016.07.26: Approvals Workflow
      ResetNuggetApprovals(InfoID, Version, ErrMsg)

      blnResult = True
      ' The log key here has no login part, unlike the insert entries.
      LogChanges("tblKBNuggetFiles", InfoID & "|" & Version & "|" & FileID, "Delete", "")

      ' Check if file is shared; if not, delete the file also from the central location
      If Not IsSharedFile(FileID, InfoID, Version) Then
        modFileMgmt.DelKBFile(FileID)
        LogChanges("tblKBUploadFiles", FileID, "Delete", "")
      End If
    End If
    Return blnResult
  End Function

  Private Function ChkNuggetHasFilename(ByVal InfoID As Integer, ByVal Version As String, _
                                        ByVal Filename As String, Optional ByVal ExcludeFileID As Integer = -1) As Boolean
    Dim strSQL As String
    Dim FileID As Integer
    Dim result As Boolean

    ' The version and filename conditions sit in the join, so the query returns a FileID only for
    ' a file linked to this exact version. The default ExcludeFileID of -1 excludes nothing,
    ' because stored file IDs accepted in this module are 1 or more.
    strSQL = "SELECT tuf.FileID FROM tblKBUploadFiles tuf INNER JOIN tblKBNuggetFiles tnf ON tnf.FileID = tuf.FileID AND tnf.InfoID = " & _
        InfoID & " AND tnf.Version = " & SQLQuotes(Version, DBType.DBStringN) & _
        " AND tuf.Filename = " & SQLQuotes(Filename, DBType.DBStringN) & _
        " AND tuf.FileID <> " & ExcludeFileID
    FileID = NZInt(ExecSQLScalar(strSQL))
    ' A null scalar from no match becomes 0 through NZInt and reads as "name not in use".
    result = (FileID > 0)
    Return result
  End Function

  ''' <summary>
  ''' Copies an already stored file into a version as a new upload and returns the new FileID, or 0.
  ''' Approvals are reset and the insert is logged just as in AddNuggetFile. There is no
  ''' duplicate-filename check on this path.
  ''' </summary>
  Private Function XferFileToNugget(ByVal InfoID As Integer, ByVal Version As String, _
                                ByVal Filename As String, ByVal FilePath As String, _
                                ByVal Details As String, ByVal PageOrder As Int16, _
                                ByVal PageName As String, ByVal FileType As Int16, _
                                ByVal FileInfo As String, _
                                Optional ByRef ErrMsg As String = "") As Integer
    Dim FileID As Integer

    Dim result As Integer = 0
    If Not CanEditNuggetVer(InfoID, Version, ErrMsg) Then
    Else
      ' The stored file is copied first, since AddKBFile moves its source into the store.
      Dim TempPath As String = TempFileDir & "\" & Filename
      ' Overwrite is True, so a leftover file of the same name in TempFileDir does not block the
      ' copy.
      File.Copy(FilePath, TempPath, True)
      FileID = AddKBFile(TempPath, Filename, ErrMsg)
      If FileID >= 1 AndAlso AssignFileToNugget(InfoID, Version, FileID, Details, PageOrder, PageName, FileType, Nothing) Then

        ' 2016.07.26: Approvals Workflow
        ResetNuggetApprovals(InfoID, Version, ErrMsg)

        result = FileID
        LogChanges("tblKBNuggetFiles", InfoID & "|" & Version & "|" & FileID & "|" & _
                                                GetCurrentLoginID, "Insert", "")
      End If
    End If
    Return result
  End Function

  ''' <summary>
  ''' Copies the files of one version into another and returns how many transfers succeeded.
  ''' Supporting files are included, and the extension filter is passed through to GetNuggetFilesDT.
  ''' A PageOrder or FileType of -1 acts as a wildcard. For example, PageOrder=2 with FileType=-1
  ''' copies only page-2 files of every type.
  ''' </summary>
  Private Function XferNuggetFilesToNugget(ByVal FromInfoID As Integer, ByVal FromVersion As String, _
                                           ByVal ToInfoID As Integer, ByVal ToVersion As String, _
                                           Optional ByVal PageOrder As Int16 = -1, _
                                           Optional ByVal FileType As Int16 = -1, _
                                           Optional ByVal FilterByExtensions As String = "", _
                                           Optional ByRef ErrMsg As String = "") As Integer
    Dim i, intResult As Integer
    ' dt starts as an empty table, so when GetNuggetFilesDT refuses access and returns -1 without
    ' filling it, the loop runs zero times and 0 is returned.
    Dim dt As New DataTable
    intResult = 0
    GetNuggetFilesDT(FromInfoID, FromVersion, dt, True, FilterByExtensions, ErrMsg)
    For i = 0 To dt.Rows.Count - 1
      ' Null PageOrder or FileType values count as 0 for the match, so they are selected only by a
      ' filter of 0 or -1.
      If (NZInt(dt.Rows(i)("PageOrder"), 0) = PageOrder Or PageOrder = -1) And _
        (NZInt(dt.Rows(i)("FileType"), 0) = FileType Or FileType = -1) Then
        If XferFileToNugget(ToInfoID, ToVersion, _
                       NZStr(dt.Rows(i)("FileName"), ""), NZStr(dt.Rows(i)("FilePath"), ""), _
                       NZStr(dt.Rows(i)("Details"), ""), NZInt(dt.Rows(i)("PageOrder"), 0), _
                       NZStr(dt.Rows(i)("PageName"), ""), NZInt(dt.Rows(i)("FileType"), 0), _
                       NZStr(dt.Rows(i)("FileInfo"), ""), _
                       ErrMsg) > 0 Then intResult += 1
      End If
    Next
    Return intResult
  End Function

  ''' <summary>
  ''' Copies every file linked to TemplateID into the version through XferFileToNugget. Each
  ''' transfer's result is discarded, so failures show up only in ErrMsg.
  ''' </summary>
  Private Function XferFilesFromTemplateToNugget(ByVal TemplateID As String, _
                                                 ByVal InfoID As Integer, ByVal Version As String, _
                                                 ByRef ErrMsg As String) As Boolean
    Dim strSQL As String
    Dim i As Integer
    Dim dt As DataTable = Nothing
    Dim blnResult As Boolean = False

    strSQL = "SELECT tkbuf.FileName, tkbuf.FilePath, tkbtf.Details, tkbtf.PageOrder, tkbtf.PageName, tkbuf.FileInfo, tkbtf.FileType " & _
      "FROM tblKBTemplateFiles tkbtf INNER JOIN tblKBUploadFiles tkbuf ON tkbtf.FileID = tkbuf.FileID WHERE tkbtf.TemplateID = " & _
      modData.SQLQuotes(TemplateID, modData.DBType.DBStringN)
    modData.ExecSQLDR(strSQL, dt)

    For i = 0 To dt.Rows.Count - 1
      XferFileToNugget(InfoID, Version, _
                       NZStr(dt.Rows(i)("FileName"), ""), NZStr(dt.Rows(i)("FilePath"), ""), _
                       NZStr(dt.Rows(i)("Details"), ""), NZInt(dt.Rows(i)("PageOrder"), 0), _
                       NZStr(dt.Rows(i)("PageName"), ""), NZInt(dt.Rows(i)("FileType"), 0), _
                       NZStr(dt.Rows(i)("FileInfo"), ""), _
                       ErrMsg)
    Next
    Return blnResult
  End Function

  ''' <summary>
  ''' A PageOrder or FileType of -1 leaves that column unchanged. Approvals are reset and the change
  ''' logged only when the UPDATE matches a row, so a FileID not linked to this version returns
  ''' False when there is a field to set.
  ''' </summary>
  Friend Function UpdNuggetFileDetails(ByVal InfoID As Integer, ByVal Version As String, _
                                       ByVal FileID As Integer,
                                       Optional ByVal Details As String = Nothing, _
                                       Optional ByVal PageOrder As Int16 = -1, _
                                       Optional ByVal PageName As String = Nothing, _
                                       Optional ByVal FileType As Int16 = -1, _
                                       Optional ByRef ErrMsg As String = "") As Boolean
    Dim strFields As String
    Dim strSQL As String
    Dim blnResult As Boolean = False

    ' Check for permissions
    If Not CanEditNuggetVer(InfoID, Version, ErrMsg) Then
    Else
      strFields = String.Empty
      ' Only PageOrder and FileType are screened for -1 here. Details and PageName are always
      ' handed to AddUpdField as given.
      AddUpdField(strFields, Details, "Details", DBType.DBStringN, False)
      If PageOrder <> -1 Then AddUpdField(strFields, PageOrder, "PageOrder", DBType.DBNumeric, False)
      AddUpdField(strFields, PageName, "PageName", DBType.DBStringN, False)
      If FileType <> -1 Then AddUpdField(strFields, FileType, "FileType", DBType.DBNumeric, False)
      ' With nothing to change, this reports success without touching the database.
      If Len(strFields) = 0 Then Return True
      ' For example, with only PageOrder=3 supplied, the statement becomes "UPDATE
      ' tblKBNuggetFiles SET" plus the PageOrder field, restricted to this InfoID, Version and
      ' FileID.
      strSQL = "UPDATE tblKBNuggetFiles SET " & strFields & _
        " WHERE InfoID=" & InfoID & " AND Version=" & SQLQuotes(Version, DBType.DBStringN) & _
          " AND FileID=" & FileID
      If ExecSQLNonQuery(strSQL) > 0 Then
        ResetNuggetApprovals(InfoID, Version, ErrMsg)

        blnResult = True
        LogChanges("tblKBNuggetFiles", InfoID & "|" & Version & "|" & FileID, "Update", "")
      End If
    End If
    Return blnResult
  End Function

  ''' <summary>
  ''' Unlinks every file of a version through DelNuggetFile, so each file gets its own approval
  ''' reset, log entry and sharing check. It stops at the first failure and returns False, and files
  ''' already removed stay removed. A version with no files returns True.
  ''' </summary>
  Friend Function DelAllVerFiles(ByVal InfoID As Integer, ByVal Version As String, _
                                 Optional ByRef ErrMsg As String = "") As Boolean
    Dim blnResult As Boolean = False
    Dim dr As DataRow
    Dim dt As DataTable = Nothing
    Dim strSQL As String

    ' The FileID list is read in full before any deletion starts, so removing links does not
    ' disturb the loop.
    strSQL = "SELECT FileID FROM tblKBNuggetFiles WHERE InfoID=" & InfoID & _
             " AND Version=" & SQLQuotes(Version, DBType.DBStringN)
    If ExecSQLDR(strSQL, dt) > 0 Then
      For Each dr In dt.Rows
        If Not DelNuggetFile(InfoID, Version, CInt(dr("FileID")), ErrMsg) Then
          ' Jumping to CleanUp skips the line that sets the success flag, so a partial run returns
          ' False.
          GoTo CleanUp
        End If
      Next
    End If
    blnResult = True

CleanUp:
    dt = Nothing
    dr = Nothing
    Return blnResult
  End Function

  ''' <summary>
  ''' Fills dt with the files of one version, ordered by PageOrder and then FileName, and returns
  ''' ExecSQLDR's result. DelAllVerFiles treats a value above 0 from ExecSQLDR as rows found. It
  ''' returns -1, leaving dt untouched, when InfoID is not positive or CanAccess refuses the Edit,
  ''' SecurityAll and View permissions passed to it.
  ''' </summary>
  Friend Function GetNuggetFilesDT(ByVal InfoID As Integer, ByVal Version As String, _
                                   ByRef dt As DataTable, _
                                   Optional ByVal IncludeSupportingFiles As Boolean = False, _
                                   Optional ByVal FilterByExtensions As String = "", _
                                   Optional ByRef ErrMsg As String = "") As Integer
    Dim strSQL As String

    If InfoID <= 0 Then Return -1
    If Not CanAccess(InfoID, KBAPI.SecPermission.Edit, _
                     KBAPI.SecPermission.SecurityAll, _
                     KBAPI.SecPermission.View) Then
      ErrMsg &= "<LI>I'm sorry, you do not have the necessary permissions to view " & _
        "files for this folio. Please check with your administrator for support."
      Return -1
    End If

    ' InfoID and Version are selected as constants so that every row carries them. The LEFT JOIN
    ' keeps files whose uploader has no login row, and those rows get an empty DispName.
    strSQL = "SELECT " & InfoID & " AS InfoID, " & _
    SQLQuotes(Version, DBType.DBStringN) & " AS Version, " & _
    "tkbuf.FileID, tkbuf.FileName, tkbuf.FilePath, tkbuf.FileStatus, " & _
    "tkbnf.Details, tkbnf.PageOrder, tkbnf.PageName, tkbuf.FileInfo, tkbnf.FileType, " & _
    "tkbuf.UploadedBy, tkbuf.ULDate, ISNULL(vkbsl.DispName,'') AS DispName" & _
    " FROM tblKBNuggetFiles tkbnf INNER JOIN tblKBUploadFiles tkbuf ON tkbnf.FileID = tkbuf.FileID" & _
    " LEFT OUTER JOIN vwKBSecLogins vkbsl ON tkbuf.UploadedBy  = vkbsl.LoginID" & _
    " WHERE tkbnf.InfoId = " & InfoID & " AND tkbnf.Version = " & SQLQuotes(Version, DBType.DBStringN) & _
      IIf(IncludeSupportingFiles, "", " AND tkbnf.FileType = 1") & _
      GenFileExtnSQL("tkbuf.FileName", FilterByExtensions, ",", "AND") & _
    " ORDER BY tkbnf.PageOrder, tkbuf.FileName"
    Return ExecSQLDR(strSQL, dt)
  End Function

#End Region

End Module
