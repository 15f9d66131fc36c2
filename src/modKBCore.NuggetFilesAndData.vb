' Reads and changes the links between nuggets (InfoID plus Version) and uploaded files in
' tblKBNuggetFiles, and the named field values in tblKBNuggetData, by building SQL text and
' running it through ExecSQLDR, ExecSQLScalar or ExecSQLNonQuery. Results come back as a DataTable
' filled through a ByRef argument, as a scalar FileID or Version, or as a Boolean with ByRef
' outputs. Most file lookups call CanAccess first, and on refusal append an HTML list item to the
' ByRef ErrMsg and return -1. The three nugget data writers call CanEditNuggetVer first, and after
' a row changes they call ResetNuggetApprovals and then LogChanges. GenFileExtnSQL builds the
' extension filter used by the file queries.
Partial Module modKBCore
    ''' <summary>
    ''' Builds the query from three derived tables joined on FileID: the linked files for the
    ''' requested version (Result), download counts from tblKBUsageLogs (TD), and the latest
    ''' download date with that user's display name (LD). The outer joins keep files that have no
    ''' log rows, giving TotalDLs 0 and a null LastDate and DName.
    ''' </summary>
    Friend Function GetNuggetFilesDT2(ByVal InfoID As Integer, ByVal Version As String, ByRef dt As DataTable, Optional ByVal IncludeSupportingFiles As Boolean = False, Optional ByVal FilterByExtensions As String = "", Optional ByRef ErrMsg As String = "") As Integer
        'fetches all file details for a nugget, returns number of records 
        Dim SQL As String
        Dim TotalSQL As String, LastSQL As String, JoinedSQL As String

        ' Returns -1 before the permission check and leaves ErrMsg untouched, so -1 can mean a bad
        ' id or a refused access, while 0 means no matching rows.
        If InfoID <= 0 Then Return -1

        'must have view access to get access a list of files for an info folio
        If CanAccess(InfoID, KBAPI.SecPermission.Edit, KBAPI.SecPermission.SecurityAll, KBAPI.SecPermission.View) = False Then
            ' ErrMsg is appended to with &=, not replaced, so messages from several calls pile up
            ' as list items.
            ErrMsg &= "<LI>I'm sorry, you do not have the necessary permissions to view files for this folio. Please check with your administrator for support."
            Return -1
        End If

        ' The requested Version is echoed back as a literal column so each row carries it. Unless
        ' IncludeSupportingFiles is True, only FileType 1 links are returned. The extension clause
        ' is empty when FilterByExtensions is empty. For "pdf,doc" it adds " AND (tkbuf.FileName
        ' LIKE '%.pdf' OR tkbuf.FileName LIKE '%.doc')".
        SQL = "SELECT " & InfoID & " AS InfoID, " &
                    SQLQuotes(Version, DBType.DBStringN) & " AS Version, tkbuf.FileID, tkbuf.FileName, tkbuf.FilePath, tkbuf.FileStatus, tkbnf.Details, tkbnf.PageOrder, tkbnf.PageName, tkbuf.FileInfo, tkbnf.FileType, tkbuf.UploadedBy, tkbuf.ULDate, ISNULL(vkbsl.DispName,'') AS DispName " &
                    "FROM tblKBNuggetFiles tkbnf INNER JOIN tblKBUploadFiles tkbuf ON tkbnf.FileID = tkbuf.FileID " &
                            "LEFT OUTER JOIN vwKBSecLogins vkbsl ON tkbuf.UploadedBy  = vkbsl.LoginID " &
                    "WHERE tkbnf.InfoId = " & InfoID & " AND tkbnf.Version = " & SQLQuotes(Version, DBType.DBStringN) & CStr(IIf(IncludeSupportingFiles = True, "", " AND tkbnf.FileType = 1")) &
                        GenFileExtnSQL("tkbuf.FileName", FilterByExtensions, ",", "AND")

        ' The RIGHT OUTER JOIN keeps every link row of this InfoID even with no logs. For those
        ' rows the usage-log FileID is null, so the group never matches Result.FileID and ISNULL
        ' later supplies 0. Counts are grouped by InfoID and FileID, not by version.
        TotalSQL = "SELECT tblKBNuggetFiles.InfoID, tblKBUsageLogs.FileID, COUNT(tblKBUsageLogs.FileID) AS TotalDLs " &
                    "FROM tblKBUsageLogs RIGHT OUTER JOIN tblKBNuggetFiles ON tblKBUsageLogs.FileID = tblKBNuggetFiles.FileID " &
                    "GROUP BY tblKBNuggetFiles.InfoID, tblKBUsageLogs.FileID HAVING (tblKBNuggetFiles.InfoID = " & InfoID & ")"

        ' For each linked FileID, the inner subqueries find the newest LogDate and a LoginID
        ' logged at that date. The INNER JOIN to tblSecLogins drops files that were never
        ' downloaded, and the outer join then leaves their LastDate and DName null.
        LastSQL = "SELECT LastLoginDetails.FileID, LastLoginDetails.LastLoginID, LastLoginDetails.LastDate, tblSecLogins.DispName AS DName " &
                    "FROM " &
                    " (SELECT  FileID, " &
                    "(SELECT TOP 1 LoginID " &
                    "FROM  tblKBUsageLogs " &
                    "WHERE (FileID = KBNF.FileID) AND (LogDate = " &
                    "(SELECT TOP 1 LogDate " &
                    "FROM tblKBUsageLogs AS tblKBUsageLogs_2 " &
                    "WHERE  (FileID = KBNF.FileID) ORDER BY LogDate DESC))) AS LastLoginID, " &
                    "(SELECT TOP 1 LogDate " &
                    "FROM  tblKBUsageLogs AS tblKBUsageLogs_1 " &
                    "WHERE  (FileID = KBNF.FileID) ORDER BY LogDate DESC) AS LastDate " &
                    "FROM tblKBNuggetFiles AS KBNF WHERE (InfoID = " & InfoID & ")) AS LastLoginDetails  " &
                    "INNER JOIN tblSecLogins ON LastLoginDetails.LastLoginID = tblSecLogins.LoginID"

        ' Only the named Result columns plus TotalDLs, LastDate and DName reach the caller, sorted
        ' by PageOrder and then FileName.
        JoinedSQL = "SELECT Result.InfoID, Result.Version,Result.FileID, Result.FileName, Result.FilePath, Result.FileStatus, Result.Details, Result.PageOrder, Result.PageName, Result.FileInfo, Result.FileType, Result.UploadedBy, Result.ULDate, Result.DispName, ISNULL(TD.TotalDLs, 0) AS TotalDLs, LD.LastDate, LD.DName FROM (" &
                    SQL & ") Result LEFT OUTER JOIN (" &
                    TotalSQL & ") TD ON Result.FileID=TD.FileID " &
                    "LEFT OUTER JOIN (" &
                    LastSQL & ") LD ON Result.FileID=LD.FileID ORDER BY Result.PageOrder, Result.FileName"

        Return ExecSQLDR(JoinedSQL, dt, 240, False, "")
    End Function

    ''' <summary>
    ''' Returns the FileID of a file in the nugget's latest version, found through GetLatestVersion,
    ''' whose name starts with FilterByFilenamePattern. It returns -1 both when nothing matches and
    ''' when access is refused. There is no ORDER BY, so when several files match, the database
    ''' picks which FileID comes back.
    ''' </summary>
    Friend Function SearchForFileInNugget(ByVal InfoID As Integer, ByVal FilterByFilenamePattern As String, Optional ByVal FilterByExtensions As String = "", Optional ByVal Delimiter As String = ",", Optional ByRef ErrMsg As String = "") As Integer
        Dim SQL As String
        Dim FileID As Integer

        'must have view access to get access a list of files for an info folio
        If CanAccess(InfoID, KBAPI.SecPermission.Edit, KBAPI.SecPermission.SecurityAll, KBAPI.SecPermission.View) = False Then
            ErrMsg &= "<LI>I'm sorry, you do not have the necessary permissions to view files for this folio. Please check with your administrator for support."
            Return -1
        End If

        ' "%" is appended to the pattern, so "Report" matches "Report.pdf" and "Report_v2.doc".
        ' Any wildcards the caller puts in the pattern still act. The extension filter splits on
        ' the caller's Delimiter.
        SQL = "SELECT TOP 1 tnf.FileID " &
                "FROM tblKBUploadFiles tuf " &
                    "INNER JOIN tblKBNuggetFiles tnf ON tnf.FileID = tuf.FileID " &
                "WHERE tnf.InfoID = " & InfoID &
                    " AND tnf.Version = " & SQLQuotes(GetLatestVersion(InfoID), DBType.DBStringN) &
                    " AND tuf.Filename LIKE " & SQLQuotes(FilterByFilenamePattern & "%", DBType.DBStringN) &
                    IIf(Len(FilterByExtensions) > 0, GenFileExtnSQL("tuf.Filename", FilterByExtensions, Delimiter, "AND"), "")

        'see if the file exists 
        FileID = NZInt(ExecSQLScalar(SQL, 240, False, ""), -1)

        ' NZInt turns the null of an empty result into -1.
        Return FileID
    End Function

    ''' <summary>
    ''' Same lookup as SearchForFileInNugget, but it uses an exact filename comparison and no
    ''' extension filter.
    ''' </summary>
    Friend Function SearchForSpecificFilenameInNugget(ByVal InfoID As Integer, ByVal LookForFilename As String, Optional ByRef ErrMsg As String = "") As Integer
        Dim SQL As String
        Dim FileID As Integer

        'must have view access to get access a list of files for an info folio
        If CanAccess(InfoID, KBAPI.SecPermission.Edit, KBAPI.SecPermission.SecurityAll, KBAPI.SecPermission.View) = False Then
            ErrMsg &= "<LI>I'm sorry, you do not have the necessary permissions to view files for this folio. Please check with your administrator for support."
            Return -1
        End If

        SQL = "SELECT TOP 1 tnf.FileID " &
                "FROM tblKBUploadFiles tuf " &
                    "INNER JOIN tblKBNuggetFiles tnf ON tnf.FileID = tuf.FileID " &
                "WHERE tnf.InfoID = " & InfoID &
                    " AND tnf.Version = " & SQLQuotes(GetLatestVersion(InfoID), DBType.DBStringN) &
                    " AND tuf.Filename = " & SQLQuotes(LookForFilename, DBType.DBStringN)

        'see if the file exists 
        FileID = NZInt(ExecSQLScalar(SQL, 240, False, ""), -1)

        Return FileID
    End Function


    ''' <summary>
    ''' Fetches the single link row for FilterForSingleFileID in the given version. It returns 1
    ''' when found, 0 when not found, and -1 for a bad id or refused access. Each failure adds a
    ''' message to ErrMsg.
    ''' </summary>
    Friend Function GetNuggetFileDT(ByVal InfoID As Integer, ByVal Version As String, ByVal FilterForSingleFileID As Integer, ByRef dt As DataTable, Optional ByRef ErrMsg As String = "") As Integer
        'fetches all files for a nugget
        Dim SQL As String
        Dim NumRecs As Integer = 0

        ' Unlike GetNuggetFilesDT2, an invalid InfoID here also adds a message to ErrMsg.
        If InfoID <= 0 Then
            ErrMsg &= "<LI>The Info ID is invalid. Please check with your administrator for support."
            Return -1
        End If

        'must have view access to get access a list of files for an info folio
        If CanAccess(InfoID, KBAPI.SecPermission.Edit, KBAPI.SecPermission.SecurityAll, KBAPI.SecPermission.View) = False Then
            ErrMsg &= "<LI>I'm sorry, you do not have the necessary permissions to view files for this folio. Please check with your administrator for support."
            Return -1
        End If

        'output a table with each row corresponding to a tuple that matches the search. 
        SQL = "SELECT TOP 1 " & InfoID & " AS InfoID, tkbuf.FileID, tkbuf.FileName, tkbuf.FilePath, tkbuf.FileStatus, tkbnf.Details, tkbnf.PageOrder, tkbnf.PageName, tkbuf.FileInfo, tkbnf.FileType, tkbuf.UploadedBy, tkbuf.ULDate, ISNULL(vkbsl.DispName,'') AS DispName " &
                    "FROM tblKBNuggetFiles tkbnf INNER JOIN tblKBUploadFiles tkbuf ON tkbnf.FileID = tkbuf.FileID " &
                    "LEFT OUTER JOIN vwKBSecLogins vkbsl ON vkbsl.LoginID = tkbuf.UploadedBy " &
                    "WHERE tkbnf.InfoId = " & InfoID & " AND tkbnf.Version = " & SQLQuotes(Version, DBType.DBStringN) & " AND tkbuf.FileID = " & FilterForSingleFileID

        ' TOP 1 caps the rows at one, so anything but 1 is treated as not found. The SQL is
        ' written to the module log and a user message is appended, while NumRecs stays 0.
        If ExecSQLDR(SQL, dt, 240, False, "") = 1 Then NumRecs = 1 Else ModuleLog("GetNuggetFileDT unable to find file err, SQL:" & SQL, SeverityLvl.ErrorNotify, False, False) : ErrMsg &= "<LI>Unable to find file. The file may not be attached or no longer exists. If this persists, please check with your administrator for support."

        Return NumRecs
    End Function

    ''' <summary>
    ''' The pattern goes to LIKE exactly as given, with no "%" added, so the caller supplies
    ''' wildcards, e.g. "%manual%". This query has no extension filter.
    ''' </summary>
    Friend Function GetNuggetFilesWithFilenamePatternDT(ByVal InfoID As Integer, ByVal Version As String, ByRef dt As DataTable, ByVal FilterByFilenamePattern As String, Optional ByVal IncludeSupportingFiles As Boolean = False, Optional ByRef ErrMsg As String = "") As Integer
        'fetches all file details for a nugget matching a filename pattern, returns number of records 
        Dim SQL As String

        If InfoID <= 0 Then Return -1

        'must have view access to get access a list of files for an info folio
        If CanAccess(InfoID, KBAPI.SecPermission.Edit, KBAPI.SecPermission.SecurityAll, KBAPI.SecPermission.View) = False Then
            ErrMsg &= "<LI>I'm sorry, you do not have the necessary permissions to view files for this folio. Please check with your administrator for support."
            Return -1
        End If

        SQL = "SELECT " & InfoID & " AS InfoID, " &
                    SQLQuotes(Version, DBType.DBStringN) & " AS Version, tkbuf.FileID, tkbuf.FileName, tkbuf.FilePath, tkbuf.FileStatus, tkbnf.Details, tkbnf.PageOrder, tkbnf.PageName, tkbuf.FileInfo, tkbnf.FileType, tkbuf.UploadedBy, tkbuf.ULDate, ISNULL(vkbsl.DispName,'') AS DispName " &
                    "FROM tblKBNuggetFiles tkbnf INNER JOIN tblKBUploadFiles tkbuf ON tkbnf.FileID = tkbuf.FileID " &
                            "LEFT OUTER JOIN vwKBSecLogins vkbsl ON tkbuf.UploadedBy = vkbsl.LoginID " &
                    "WHERE tkbnf.InfoId = " & InfoID & " AND tkbnf.Version = " & SQLQuotes(Version, DBType.DBStringN) & CStr(IIf(IncludeSupportingFiles = True, "", " AND tkbnf.FileType = 1")) &
                        " AND tkbuf.FileName LIKE " & SQLQuotes(FilterByFilenamePattern, DBType.DBStringN) &
                        " ORDER BY tkbnf.PageOrder, tkbuf.FileName"

        Return ExecSQLDR(SQL, dt, 240, False, "")
    End Function

    ''' <summary>
    ''' Inserts one link row in tblKBNuggetFiles. It does not check whether the same InfoID, Version
    ''' and FileID link already exists. It returns True when at least one row was inserted.
    ''' </summary>
    Private Function AssignFileToNugget(ByVal InfoID As Integer, ByVal Version As String, ByVal FileID As Integer, ByVal Details As String, Optional ByVal PageOrder As Short = -1, Optional ByVal PageName As String = Nothing, Optional ByVal FileType As Short = -1, Optional ByVal Tag As String = Nothing) As Boolean
        'e.g. AssignFileToNugget(1,"1.2.1.3",3,"new text here")
        Dim SQLInsFlds As String = "InfoID, Version, FileID, Details"
        Dim SQLInsVals As String = InfoID & ", " & SQLQuotes(Version, DBType.DBStringN) & ", " & FileID & ", " & SQLQuotes(Details, DBType.DBStringN)

        ' -1 leaves PageOrder out of the insert so the column default applies. FileType
        ' works the same way.
        If PageOrder <> -1 Then AddInsertField(SQLInsFlds, SQLInsVals, PageOrder, "PageOrder", DBType.DBNumeric)
        ' PageName and Tag are passed to AddInsertField unconditionally, unlike the -1 checks
        ' above. How Nothing is handled is up to AddInsertField.
        AddInsertField(SQLInsFlds, SQLInsVals, PageName, "PageName", DBType.DBStringN)
        If FileType <> -1 Then AddInsertField(SQLInsFlds, SQLInsVals, FileType, "FileType", DBType.DBNumeric)
        AddInsertField(SQLInsFlds, SQLInsVals, Tag, "Tag", DBType.DBStringN)

        Dim SQL As String = "INSERT INTO tblKBNuggetFiles (" & SQLInsFlds & ") VALUES (" & SQLInsVals & ")"

        Dim RowsAffected As Integer = ExecSQLNonQuery(SQL, 240, False, "")
        If RowsAffected > 0 Then Return True

        Return False
    End Function

    ''' <summary>
    ''' Removes only the link row matching all three keys. Links of the same file in other versions
    ''' or nuggets stay. It returns False when no row matched.
    ''' </summary>
    Private Function DeassignFileFromNugget(ByVal InfoID As Integer, ByVal Version As String, ByVal FileID As Integer) As Boolean
        'e.g. DeassignFileFromNugget(1,"1.2.1.3",3) will delete a file from the folio without deleting the file from hard drive.

        Dim SQL As String = "DELETE FROM tblKBNuggetFiles WHERE InfoID = " & InfoID & " AND Version = " & SQLQuotes(Version, DBType.DBStringN) & " AND FileID = " & FileID
        Dim RowsDeleted As Integer = ExecSQLNonQuery(SQL, 240, False, "")
        If RowsDeleted > 0 Then Return True

        Return False
    End Function

    ''' <summary>
    ''' Finds the highest Version of this InfoID that links FileID, through ORDER BY Version DESC.
    ''' If Version is a text column, that ordering compares character by character, so "1.9" ranks
    ''' above "1.10".
    ''' </summary>
    Friend Function GetLatestVersionWithFile(ByVal InfoID As Integer, ByVal FileID As Integer, ByRef Version As String, Optional ByRef ErrMsg As String = "") As Boolean
        Dim Success As Boolean = False

        If InfoID <= 0 Then
            ErrMsg &= "<LI>The Info ID is invalid. Please check with your administrator for support."
            Return False
        End If

        'get latest version from the nugget files table which matches the file id 
        Dim SQL As String = "SELECT TOP 1 Version FROM tblKBNuggetFiles WHERE InfoID = " & InfoID & " AND FileID = " & FileID & " ORDER BY Version DESC"
        ' NZStr maps the no-row null to "", and an empty Version then means not found. The ByRef
        ' Version is overwritten even on failure.
        Version = NZStr(ExecSQLScalar(SQL, 240, False, ""), "")
        If Len(Version) > 0 Then Success = True Else ErrMsg &= "<LI>The file does not exist in this folio"

        Return Success
    End Function

    ''' <summary>
    ''' Turns a delimited extension list into one bracketed OR group of LIKE tests on FieldName, led
    ''' by PrefixOperator. Single quotes in an extension are doubled before being placed in the
    ''' literal.
    ''' </summary>
    Private Function GenFileExtnSQL(ByVal FieldName As String, ByVal FilterByExtensions As String, Optional ByVal Delimiter As String = ",", Optional ByVal PrefixOperator As String = "") As String
        Dim extns() As String
        Dim ExtnSQL As String = "", i As Integer

        ' Returns "" for an empty list so callers can append the result without checking it.
        If Len(FilterByExtensions) < 1 Then Return ""

        ' Entries are not trimmed: "jpg, png" yields LIKE '%. png', and a trailing delimiter
        ' yields LIKE '%.'.
        extns = Split(FilterByExtensions, Delimiter)
        For i = 0 To extns.Length - 1
            ExtnSQL &= FieldName & " LIKE '%." & Replace(extns(i), "'", "''") & "' OR "
        Next

        ' Left(..., Len - 4) cuts the final " OR ". With "jpg,png" and prefix "AND" this gives "
        ' AND (f LIKE '%.jpg' OR f LIKE '%.png')".
        ExtnSQL = " " & PrefixOperator & " (" & Left(ExtnSQL, Len(ExtnSQL) - 4) & ")"

        Return ExtnSQL
    End Function

    ''' <summary>
    ''' The default page is the FileType 0 link with PageOrder 1 in that version. It returns True
    ''' when such a row exists.
    ''' </summary>
    Friend Function GetNuggetDefaultPage(ByVal InfoID As Integer, ByVal Version As String, ByRef dt As DataTable) As Boolean
        'gets the default page for the version of the folio
        Dim SQL As String = "SELECT TOP 1 tnf.FileID, tnf.PageName, tuf.Filename FROM tblKBNuggetFiles tnf INNER JOIN tblKBUploadFiles tuf ON tuf.FileID = tnf.FileID WHERE tnf.FileType = 0 AND tnf.PageOrder = 1 AND tnf.InfoID = " & InfoID & " AND tnf.Version = " & SQLQuotes(Version, DBType.DBStringN)
        Return ExecSQLDR(SQL, dt, 240, False, "") > 0
    End Function

    ''' <summary>
    ''' An empty Version matches the link in any version. The selected InfoID must be greater than 0
    ''' to count, so a call with InfoID &lt;= 0 always returns False.
    ''' </summary>
    Friend Function HasFile(ByVal InfoID As Integer, ByVal FileID As Integer, Optional ByVal Version As String = "") As Boolean
        Dim SQL As String, Result As Integer

        SQL = "SELECT TOP 1 InfoID FROM tblKBNuggetFiles WHERE InfoID = " & InfoID & " AND FileID = " & FileID & CStr(IIf(Len(Version) < 1, "", " AND Version = " & SQLQuotes(Version, DBType.DBStringN)))

        Result = NZInt(ExecSQLScalar(SQL, 240, False, ""), 0)

        If Result > 0 Then Return True

        Return False
    End Function

    ''' <summary>
    ''' When a file is linked to several nuggets or versions, the ordering picks the highest InfoID,
    ''' then the highest Version within it. InfoID and Version are left unchanged when no row is
    ''' found.
    ''' </summary>
    Friend Function GetNuggetForFileID(ByVal FileID As Integer, ByRef InfoID As Integer, ByRef Version As String) As Boolean
        Dim dt As DataTable = Nothing

        ' dt starts as Nothing and is read only when ExecSQLDR reported rows.
        Dim RowsFound As Boolean = ExecSQLDR("SELECT TOP 1 tkbnf.InfoID, tkbnf.Version FROM tblKBNuggetFiles tkbnf WHERE tkbnf.FileID = " & FileID & " ORDER BY tkbnf.InfoID DESC, tkbnf.Version DESC", dt, 240, False, "") > 0
        If RowsFound Then
            InfoID = NZInt(dt.Rows(0)("InfoID"), 0)
            Version = NZStr(dt.Rows(0)("Version"), "")
        End If

        Return RowsFound
    End Function

    ''' <summary>
    ''' Returns True when the version has at least one FileType 1 link to a .jpg, .jpeg or .gif path
    ''' under the size limit. The matching FileIDs are filled into dt in page order.
    ''' </summary>
    Friend Function GetImageListForNugget(ByVal InfoID As Integer, ByVal Version As String, ByRef dt As DataTable, ByVal TopX As Integer, ByVal MaxImgSize As Integer) As Boolean
        Dim SQL As String

        ' The size is the FileInfo text before the first ';'. For "2048;…" CHARINDEX gives 5,
        ' SUBSTRING from 0 with length 5 gives "2048", and 2048 is compared with MaxImgSize. The
        ' extension test uses FilePath, not FileName.
        SQL = "SELECT tnf.FileID FROM tblKBNuggetFiles tnf INNER JOIN tblKBUploadFiles tuf ON tnf.FileID = tuf.FileID WHERE CONVERT(int,SubString(FileInfo, 0, CHARINDEX(';',FileInfo))) < " & MaxImgSize &
        " AND (FilePath LIKE '%.jpg' OR FilePath LIKE '%.jpeg' OR FilePath LIKE '%.gif') AND tnf.FileType = 1 AND tnf.InfoID = " & InfoID & " AND tnf.Version = " & SQLQuotes(Version, DBType.DBStringN) &
        " ORDER BY tnf.PageOrder, tuf.FileName"

        Return ExecSQLDR(SQL, dt, 240, False, "") > 0
    End Function

    ''' <summary>
    ''' Inserts one field value for a nugget version. When a row is written it resets approvals and
    ''' logs the change under the key "InfoID|Version|FieldName", e.g. "12|1.0|Title".
    ''' </summary>
    Friend Function AddNuggetData(ByVal InfoID As Integer, ByVal Version As String, ByVal FieldName As String, ByVal FieldData As String, Optional ByRef ErrMsg As String = "") As Boolean
        Dim Success As Boolean = False

        ' Exit Function leaves Success at its default, so a refused edit returns False.
        ' CanEditNuggetVer may add to ErrMsg.
        If CanEditNuggetVer(InfoID, Version, ErrMsg) = False Then Exit Function

        ' InfoID is converted to text and starts the value list, and AddInsertField then appends
        ' the remaining columns in step with SQLInsFlds.
        Dim SQLInsFlds As String = "InfoID", SQLInsVals As String = InfoID
        AddInsertField(SQLInsFlds, SQLInsVals, Version, "Version", DBType.DBStringN)
        AddInsertField(SQLInsFlds, SQLInsVals, FieldName, "FieldName", DBType.DBStringN)
        AddInsertField(SQLInsFlds, SQLInsVals, FieldData, "FieldData", DBType.DBStringN)
        Dim SQL As String = "INSERT INTO tblKBNuggetData (" & SQLInsFlds & ") VALUES (" & SQLInsVals & ")"

        Dim RowsAffected As Integer = ExecSQLNonQuery(SQL, 240, False, "")
        If RowsAffected > 0 Then
            ' Approvals are reset only after the insert succeeded, so a failed write leaves
            ' existing approvals in place.
            ResetNuggetApprovals(InfoID, Version, ErrMsg)
            Success = True
            'log the add
            IGWebAppSecure.Main.LogChanges("tblKBNuggetData", InfoID & "|" & Version & "|" & FieldName, "Insert", "")
        End If

        Return Success
    End Function

    ''' <summary>
    ''' Changes only FieldData of the row keyed by InfoID, Version and FieldName. If no such row
    ''' exists, nothing is inserted and the result is False, so new fields go through AddNuggetData.
    ''' </summary>
    Friend Function UpdNuggetData(ByVal InfoID As Integer, ByVal Version As String, ByVal FieldName As String, ByVal FieldData As String, Optional ByRef ErrMsg As String = "") As Boolean
        Dim SQLUpdFields As String, SQL As String
        Dim Success As Boolean = False

        If CanEditNuggetVer(InfoID, Version, ErrMsg) = False Then Exit Function

        SQLUpdFields = String.Empty
        AddUpdField(SQLUpdFields, FieldData, "FieldData", DBType.DBStringN, True)

        SQL = "UPDATE tblKBNuggetData SET " & SQLUpdFields &
               " WHERE InfoID=" & InfoID & " AND Version=" & SQLQuotes(Version, DBType.DBStringN) & " AND FieldName=" & SQLQuotes(FieldName, DBType.DBStringN)

        Dim RowsAffected As Integer = ExecSQLNonQuery(SQL, 240, False, "")
        If RowsAffected > 0 Then
            ' As in AddNuggetData, the approval reset and the log entry follow only a write that
            ' changed at least one row.
            ResetNuggetApprovals(InfoID, Version, ErrMsg)
            Success = True
            'log the change
            IGWebAppSecure.Main.LogChanges("tblKBNuggetData", InfoID & "|" & Version & "|" & FieldName, "Update", "")
        End If

        Return Success
    End Function

    ''' <summary>
    ''' Deletes the field row for that version. It returns False, with no reset or log, when the row
    ''' did not exist or editing was refused.
    ''' </summary>
    Friend Function DelNuggetData(ByVal InfoID As Integer, ByVal Version As String, ByVal FieldName As String, Optional ByRef ErrMsg As String = "") As Boolean
        Dim SQL As String
        Dim Success As Boolean = False

        If CanEditNuggetVer(InfoID, Version, ErrMsg) = False Then Exit Function

        SQL = "DELETE FROM tblKBNuggetData WHERE InfoID=" & InfoID & " AND Version=" & SQLQuotes(Version, DBType.DBStringN) & " AND FieldName=" & SQLQuotes(FieldName, DBType.DBStringN)

        Dim RowsAffected As Integer = ExecSQLNonQuery(SQL, 240, False, "")
        If RowsAffected > 0 Then
            ResetNuggetApprovals(InfoID, Version, ErrMsg)
            Success = True

            IGWebAppSecure.Main.LogChanges("tblKBNuggetData", InfoID & "|" & Version & "|" & FieldName, "Delete", "")
        End If

        Return Success
    End Function

    ''' <summary>
    ''' The INNER JOIN with tblKBFieldNames means a stored field whose name is missing there is not
    ''' found. FieldData and FieldType are set only on success.
    ''' </summary>
    Friend Function GetNuggetDataField(ByVal InfoID As Integer, ByVal Version As String, ByVal FieldName As String, ByRef FieldData As String, ByRef FieldType As Integer, ByRef ErrMsg As String) As Boolean
        Dim dt As DataTable, SQL As String
        Dim Success As Boolean = False

        If InfoID <= 0 Then Exit Function
        'priv check
        If CanAccess(InfoID, KBAPI.SecPermission.View, KBAPI.SecPermission.Edit) = False Then
            ErrMsg &= "<LI>I'm sorry, you do not have the necessary permissions to view this folio. Please check with your administrator for support."
            Exit Function
        End If

        'output a table with each row corresponding to a tuple that matches the search. 
        dt = Nothing
        SQL = "SELECT tkbnd.FieldName, tkbnd.FieldData, tkbfn.FieldType FROM tblKBNuggetData tkbnd INNER JOIN tblKBFieldNames tkbfn ON tkbnd.FieldName = tkbfn.FieldName WHERE tkbnd.InfoID = " & InfoID & " AND tkbnd.Version = " & SQLQuotes(Version, DBType.DBStringN) & " AND tkbnd.FieldName = " & SQLQuotes(FieldName, DBType.DBStringN) & " ORDER BY tkbnd.FieldName"
        If ExecSQLDR(SQL, dt, 240, False, "") > 0 Then
            FieldData = NZStr(dt.Rows(0)("FieldData"), "")
            FieldType = NZInt(dt.Rows(0)("FieldType"), 0)
            Success = True
        End If

        Return Success
    End Function

    ''' <summary>
    ''' Returns -1 for a bad id or refused access, otherwise the ExecSQLDR result for every field of
    ''' the version that has a matching tblKBFieldNames row.
    ''' </summary>
    Friend Function GetNuggetDataDT(ByVal InfoID As Integer, ByVal Version As String, ByRef dt As DataTable, Optional ByRef ErrMsg As String = "") As Integer
        'fetches the data from the database and returns as data table

        If InfoID <= 0 Then Return -1
        'priv check
        If CanAccess(InfoID, KBAPI.SecPermission.View, KBAPI.SecPermission.Edit) = False Then
            ErrMsg &= "<LI>I'm sorry, you do not have the necessary permissions to view this folio. Please check with your administrator for support."
            Return -1
        End If

        Dim SQL As String = "SELECT tkbnd.FieldName, tkbnd.FieldData, tkbfn.FieldType FROM tblKBNuggetData tkbnd INNER JOIN tblKBFieldNames tkbfn ON tkbnd.FieldName = tkbfn.FieldName WHERE InfoID = " & InfoID & " AND Version = " & SQLQuotes(Version, DBType.DBStringN) & " ORDER BY tkbnd.FieldName"
        Return ExecSQLDR(SQL, dt, 240, False, "")
    End Function

End Module
