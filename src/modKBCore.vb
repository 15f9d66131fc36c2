' Copies a knowledge-base item's rows into temporary slot tables keyed by TempID, lets callers
' read and edit that slot, and writes the slot back over the live tables. Each FillTempSlot
' function copies one child table from live rows for an InfoID into the slot. Each CheckIn
' function does the reverse: it deletes the live rows found by joining through tblKBTempNuggets,
' then reinserts them from the temp table. File edits check CanAccessTemp for Edit permission
' before changing tblKBTempNuggetFiles, and deleted files are only flagged until check-in leaves
' them out. Every statement is built by string concatenation and run with a 240 timeout, and
' Boolean results mean at least one row was affected.
Imports System.IO
Imports System.Web
Imports Telerik.Web.UI.Editor.DialogControls
Imports BCPeters
Imports Peters = BCPeters
Imports iKnowledgeBase.modData
Imports iKnowledgeBase.KBAPI
Imports Telerik.Web
Imports BCPeters.bcPeters
Imports IGWebAppSecure
Partial Module modKBCore

	' Temp Nuggets Basic (General) Functions
	Private Function FillTempSlotNuggetData(ByVal TempID As Integer, ByVal InfoID As Integer, ByVal Version As String) As Boolean
		' Copies only the named version's field rows; an item with no data fields makes this
		' return False even though nothing failed.
		Return ExecSQLNonQuery("INSERT INTO tblKBTempNuggetData (TempID, FieldName, FieldData) SELECT " & TempID & ", FieldName, FieldData FROM tblKBNuggetData WHERE InfoID = " & InfoID & " AND Version = " & SQLQuotes(Version, DBType.DBStringN), 240, False, "") > 0
	End Function
	Private Function FillTempSlotNuggetCategory(ByVal TempID As Integer, ByVal InfoID As Integer, Optional ByVal IgnoreNonTransferrable As Boolean = True) As Boolean
		' The SQL tests the NonTransferrable bit with a bitwise AND, so with the default True any
		' category row carrying that bit stays behind; with False every category of the item is
		' copied.
		Return ExecSQLNonQuery("INSERT INTO tblKBTempNuggetCategory (TempID, CategoryID, Flag) SELECT " & TempID & ", CategoryID, Flag FROM tblKBNuggetCategory WHERE InfoID = " & InfoID & IIf(IgnoreNonTransferrable, " AND Flag & " & NuggetCatFlag.NonTransferrable & " = 0", ""), 240, False, "") > 0
	End Function
	Private Function FillTempSlotNuggetApproval(ByVal TempID As Integer, ByVal InfoID As Integer, ByVal Version As String, ByVal CopyApprovals As Boolean) As Boolean
		' ApprovalBy and Mandatory are always carried over; when CopyApprovals is False the
		' decision date, outcome and remarks are written as NULL, so the listed approvers start
		' with no decision recorded.
		Return ExecSQLNonQuery("INSERT INTO tblKBTempNuggetApproval (TempID, ApprovalBy, DecisionOn, Approved, Remarks, Mandatory) SELECT " & TempID & ", ApprovalBy, " & IIf(CopyApprovals, "DecisionOn, Approved, Remarks", "NULL, NULL, NULL") & ", Mandatory FROM tblKBNuggetApproval WHERE InfoID = " & InfoID & " AND Version = " & SQLQuotes(Version, DBType.DBStringN), 240, False, "") > 0
	End Function
	Private Function FillTempSlotNuggetSubscription(ByVal TempID As Integer, ByVal InfoID As Integer) As Boolean
		' Subscriptions are keyed by InfoID alone, so all of them are copied whatever version is
		' being worked on.
		Return ExecSQLNonQuery("INSERT INTO tblKBTempSubscriptions (TempID, ScopeType, ScopeID, PersonID, Medium, Flag) SELECT " & TempID & ", ScopeType, ScopeID, PersonID, Medium, Flag FROM tblKBSubscriptions WHERE InfoID = " & InfoID, 240, False, "") > 0
	End Function
	Private Function FillTempSlotNuggetSecurity(ByVal TempID As Integer, ByVal InfoID As Integer) As Boolean
		' When the slot is in the template category, Target is copied as stored; otherwise it is
		' wrapped in the expression from GenCreatorParserSQL. The category test reads from TempID,
		' so its answer depends on what the slot holds when this runs.
		Return ExecSQLNonQuery("INSERT INTO tblKBTempNuggetSecurity (TempID, Permission, Target) SELECT " & TempID & ", Permission, " & If(IsTempNuggetInCategory(TempID, TemplateNuggetCatID, ""), "Target", GenCreatorParserSQL("Target")) & " FROM tblKBNuggetSecurity WHERE InfoID = " & InfoID, 240, False, "") > 0
	End Function

	' Temp Data Check-in Functions
	Private Function CheckInNuggetMain(ByVal TempID As Integer) As Boolean
		' bReturn is overwritten by the second statement, so the result reflects only the version
		' update; the item-level update's row count is not kept.
		Dim bReturn As Boolean

		' T-SQL UPDATE ... FROM join: item-level fields are matched on InfoID only, taking the
		' values from the slot row.
		bReturn = ExecSQLNonQuery("UPDATE tblKBNuggets SET Title = ttn.Title, Keywords = ttn.Keywords, Summary = ttn.Summary, ReqdApprovalCnt = ttn.ReqdApprovalCnt FROM tblKBNuggets tn INNER JOIN tblKBTempNuggets ttn ON tn.InfoID = ttn.InfoID AND ttn.TempID = " & TempID, 240, False, "") > 0
		' Version-level fields are matched on both InfoID and Version, so only the version the
		' slot was opened for changes.
		bReturn = ExecSQLNonQuery("UPDATE tblKBNuggetVersions SET CreatedBy = ttn.CreatedBy, CreatedOn = ttn.CreatedOn, PostedBy = ttn.PostedBy, PostedOn = ttn.PostedOn, EffectDateFrom = ttn.EffectDateFrom, EffectDateTo = ttn.EffectDateTo FROM tblKBNuggetVersions tnv INNER JOIN tblKBTempNuggets ttn ON tnv.InfoID = ttn.InfoID AND tnv.Version = ttn.Version AND ttn.TempID = " & TempID, 240, False, "") > 0
		Return bReturn
	End Function
	Private Function CheckInNuggetFiles(ByVal TempID As Integer) As Boolean
		Dim bReturn As Boolean

		' Delete and insert run as one batch for the slot's InfoID and Version. Rows with the
		' IsDeleted bit set are excluded from the insert, which is where soft deletes made by
		' DelTempNuggetFile finally take effect.
		bReturn = ExecSQLNonQuery("DELETE tblKBNuggetFiles FROM tblKBNuggetFiles tnf INNER JOIN tblKBTempNuggets ttn ON tnf.InfoID = ttn.InfoID AND tnf.Version = ttn.Version WHERE ttn.TempID = " & TempID & ";INSERT INTO tblKBNuggetFiles (FileID, InfoID, Version, Details, Tag, PageOrder, PageName, FileType) SELECT ttnf.FileID, ttn.InfoID, ttn.Version, ttnf.Details, ttnf.Tag, ttnf.PageOrder, ttnf.PageName, ttnf.FileType FROM tblKBTempNuggetFiles ttnf INNER JOIN tblKBTempNuggets ttn ON ttn.TempID = ttnf.TempID WHERE ttnf.Flag & " & NuggetFileFlag.IsDeleted & " = 0 AND ttn.TempID = " & TempID, 240, False, "") > 0
		Return bReturn
	End Function
	Private Function CheckInNuggetData(ByVal TempID As Integer) As Boolean
		' Replaces all field data of the slot's version with the slot's rows; other versions are
		' untouched.
		Return ExecSQLNonQuery("DELETE tblKBNuggetData FROM tblKBNuggetData tnd INNER JOIN tblKBTempNuggets ttn ON tnd.InfoID = ttn.InfoID AND tnd.Version = ttn.Version WHERE ttn.TempID = " & TempID & ";INSERT INTO tblKBNuggetData (FieldName, InfoID, Version, FieldData) SELECT ttnd.FieldName, ttn.InfoID, ttn.Version, ttnd.FieldData FROM tblKBTempNuggetData ttnd INNER JOIN tblKBTempNuggets ttn ON ttn.TempID = ttnd.TempID WHERE ttn.TempID = " & TempID, 240, False, "") > 0
	End Function
	Private Function CheckInNuggetCategory(ByVal TempID As Integer) As Boolean
		' Categories are not versioned, so every category of the item is replaced by the slot's
		' set.
		Return ExecSQLNonQuery("DELETE tblKBNuggetCategory FROM tblKBNuggetCategory tnc INNER JOIN tblKBTempNuggets ttn ON tnc.InfoID = ttn.InfoID WHERE ttn.TempID = " & TempID & ";INSERT INTO tblKBNuggetCategory (CategoryID, InfoID, Flag) SELECT ttnc.CategoryID, ttn.InfoID, ttnc.Flag FROM tblKBTempNuggetCategory ttnc INNER JOIN tblKBTempNuggets ttn ON ttn.TempID = ttnc.TempID WHERE ttn.TempID = " & TempID, 240, False, "") > 0
	End Function
	Private Function CheckInNuggetApproval(ByVal TempID As Integer) As Boolean
		' Approvals are replaced for the slot's version only.
		Return ExecSQLNonQuery("DELETE tblKBNuggetApproval FROM tblKBNuggetApproval tna INNER JOIN tblKBTempNuggets ttn ON tna.InfoID = ttn.InfoID AND tna.Version = ttn.Version WHERE ttn.TempID = " & TempID & ";INSERT INTO tblKBNuggetApproval (ApprovalBy, InfoID, Version, DecisionOn, Approved, Remarks, Mandatory) SELECT ttna.ApprovalBy, ttn.InfoID, ttn.Version, ttna.DecisionOn, ttna.Approved, ttna.Remarks, ttna.Mandatory FROM tblKBTempNuggetApproval ttna INNER JOIN tblKBTempNuggets ttn ON ttn.TempID = ttna.TempID WHERE ttn.TempID = " & TempID, 240, False, "") > 0
	End Function
	Private Function CheckInNuggetSubscription(ByVal TempID As Integer) As Boolean
		' Subscriptions are replaced for the whole item, matching how
		' FillTempSlotNuggetSubscription copied them.
		Return ExecSQLNonQuery("DELETE tblKBSubscriptions FROM tblKBSubscriptions ts INNER JOIN tblKBTempNuggets ttn ON ts.InfoID = ttn.InfoID WHERE ttn.TempID = " & TempID & ";INSERT INTO tblKBSubscriptions (InfoID, ScopeType, ScopeID, PersonID, Medium, Flag) SELECT ttn.InfoID, tts.ScopeType, tts.ScopeID, tts.PersonID, tts.Medium, tts.Flag FROM tblKBTempSubscriptions tts INNER JOIN tblKBTempNuggets ttn ON ttn.TempID = tts.TempID WHERE ttn.TempID = " & TempID, 240, False, "") > 0
	End Function
	Private Function CheckInNuggetSecurity(ByVal TempID As Integer) As Boolean
		' Uses the same template-category branch as FillTempSlotNuggetSecurity: template slots
		' copy Target as stored, others pass it through the GenCreatorParserSQL expression again
		' on the way back.
		Return ExecSQLNonQuery("DELETE tblKBNuggetSecurity FROM tblKBNuggetSecurity tns INNER JOIN tblKBTempNuggets ttn ON tns.InfoID = ttn.InfoID WHERE ttn.TempID = " & TempID & ";" & If(IsTempNuggetInCategory(TempID, TemplateNuggetCatID, ""), "INSERT INTO tblKBNuggetSecurity (Permission, InfoID, Target) SELECT ttns.Permission, ttn.InfoID, ttns.Target FROM tblKBTempNuggetSecurity ttns INNER JOIN tblKBTempNuggets ttn ON ttn.TempID = ttns.TempID WHERE ttn.TempID = " & TempID, "INSERT INTO tblKBNuggetSecurity (Permission, InfoID, Target) SELECT ttns.Permission, ttn.InfoID, " & GenCreatorParserSQL("ttns.Target") & " FROM tblKBTempNuggetSecurity ttns INNER JOIN tblKBTempNuggets ttn ON ttn.TempID = ttns.TempID WHERE ttn.TempID = " & TempID), 240, False, "") > 0
	End Function

	' Temp Data Management Functions
	Friend Function GetTempNuggetMainInfo(ByVal TempID As Integer, ByRef dt As DataTable, Optional ByRef ErrMsg As String = "") As Boolean
		' ErrMsg is appended with &= and not replaced, so messages from several calls build up as
		' HTML list items.
		GetTempNuggetMainInfo = False
		If TempID < 1 Then
			ErrMsg &= "<LI>Invalid Temp Slot ID. Unable to load main details"
		Else
			' Returns True only when the slot row exists; dt receives the columns listed here.
			GetTempNuggetMainInfo = ExecSQLDR("SELECT Title, Keywords, Summary, ReqdApprovalCnt, Status, CreatedBy, CreatedOn, PostedBy, PostedOn, EffectDateFrom, EffectDateTo, CheckedOutBy FROM tblKBTempNuggets WHERE TempID = " & TempID, dt, 240, False, "") > 0
		End If
	End Function
	''' <summary>
	''' Sentinels mark fields to leave alone: Nothing for strings, -1 for ReqdApprovalCnt and
	''' midnight of the default date for the two dates.
	''' </summary>
	Friend Function UpdTempNuggetMainInfo(ByVal TempID As Integer, Optional ByVal Title As String = Nothing, Optional ByVal Keywords As String = Nothing, Optional ByVal Summary As String = Nothing, Optional ByVal ReqdApprovalCnt As Integer = -1, Optional ByVal Status As String = Nothing, Optional ByVal EffectDateFrom As Date = #12:00:00 AM#, Optional ByVal EffectDateTo As Date = #12:00:00 AM#, Optional ByRef ErrMsg As String = "") As Boolean
		Dim sUpdate, sUpdateField As String

		UpdTempNuggetMainInfo = False
		sUpdateField = String.Empty
		AddUpdField(sUpdateField, Title, "Title", DBType.DBStringN, False)
		AddUpdField(sUpdateField, Keywords, "Keywords", DBType.DBStringN, False)
		AddUpdField(sUpdateField, Summary, "Summary", DBType.DBStringN, False)
		' Only the -1 sentinel is tested here; the other values go to AddUpdField, which decides
		' whether each adds a SET clause.
		If Not ReqdApprovalCnt = -1 Then AddUpdField(sUpdateField, ReqdApprovalCnt, "ReqdApprovalCnt", DBType.DBNumeric, False)
		AddUpdField(sUpdateField, Status, "Status", DBType.DBStringN, False)
		AddUpdField(sUpdateField, EffectDateFrom, "EffectDateFrom", DBType.DBDate, False)
		AddUpdField(sUpdateField, EffectDateTo, "EffectDateTo", DBType.DBDate, False)
		' With no clause built, the method reports success without running any SQL.
		If Len(sUpdateField) = 0 Then
			UpdTempNuggetMainInfo = True
		Else
			sUpdate = "UPDATE tblKBTempNuggets SET " & sUpdateField & " WHERE TempID=" & TempID
			If ExecSQLNonQuery(sUpdate, 240, False, "") > 0 Then
				UpdTempNuggetMainInfo = True
				' The change-log key joins TempID and login ID with "e", so slot 42 edited by
				' login 7 logs "42e7".
				Main.LogChanges("tblKBTempNuggets", CStr(TempID) & "e" & CStr(Main.GetCurrentLoginID()), "Update", "")
			End If
		End If
	End Function

	' Nugget Temporary Slot Files Functions
	Friend Function GetTempNuggetFilesInfo(ByVal TempID As Integer, ByRef dt As DataTable, Optional ByVal IncludeSupportingFiles As Boolean = False, Optional ByVal FilterByExtensions As String = "", Optional ByVal FilterByFlag As TempFileFlag = TempFileFlag.NewFile, Optional ByRef ErrMsg As String = "") As Integer
		' A TempID of zero or less returns -1, which callers can tell apart from 0 rows found.
		If TempID <= 0 Then Return -1
		' Without IncludeSupportingFiles only FileType 1 rows are returned. The test Flag | F = F
		' passes when every bit of Flag is also in F: with F = 3, Flag 1 passes, Flag 4 fails and
		' Flag 0 always passes. The TempID is echoed as a column and rows sort by PageOrder, then
		' FileName.
		Return ExecSQLDR("SELECT " & TempID & " AS TempID, tkbuf.FileID, tkbuf.FileName, tkbuf.FilePath, tkbuf.FileStatus, tkbtnf.Details, tkbtnf.PageOrder, tkbtnf.PageName, tkbuf.FileInfo, tkbtnf.FileType, tkbuf.UploadedBy, tkbuf.ULDate, ISNULL(vkbsl.DispName,'') AS DispName FROM tblKBTempNuggetFiles tkbtnf INNER JOIN tblKBUploadFiles tkbuf ON tkbtnf.FileID = tkbuf.FileID LEFT OUTER JOIN vwKBSecLogins vkbsl ON tkbuf.UploadedBy = vkbsl.LoginID WHERE tkbtnf.TempID = " & TempID & IIf(IncludeSupportingFiles, "", " AND tkbtnf.FileType = 1") & GenFileExtnSQL("tkbuf.FileName", FilterByExtensions, ",", "AND") & " AND tkbtnf.Flag | " & FilterByFlag & " = " & FilterByFlag & " ORDER BY tkbtnf.PageOrder, tkbuf.FileName", dt, 240, False, "")
	End Function
	Friend Function GetTempNuggetFileInfo(ByVal TempID As Integer, ByRef dt As DataTable, ByVal FileName As String, Optional ByVal FilterByExtensions As String = "", Optional ByVal FilterByFlag As TempFileFlag = TempFileFlag.NewFile, Optional ByRef ErrMsg As String = "") As Integer
		If TempID <= 0 Then Return -1
		' The LIKE pattern appends %, so this is a prefix match: "report" finds both "report.pdf"
		' and "report2.doc". Unlike the list query, it has no FileType restriction.
		Return ExecSQLDR("SELECT tkbuf.FileID, tkbuf.FileName, tkbuf.FilePath, tkbuf.FileStatus, tkbtnf.Details, tkbtnf.PageOrder, tkbtnf.PageName, tkbuf.FileInfo, tkbtnf.FileType, tkbuf.UploadedBy, tkbuf.ULDate, ISNULL(vkbsl.DispName,'') AS DispName FROM tblKBTempNuggetFiles tkbtnf INNER JOIN tblKBUploadFiles tkbuf ON tkbtnf.FileID = tkbuf.FileID LEFT OUTER JOIN vwKBSecLogins vkbsl ON tkbuf.UploadedBy = vkbsl.LoginID  WHERE tkbtnf.TempID = " & TempID & GenFileExtnSQL("tkbuf.FileName", FilterByExtensions, ",", "AND") & " AND tkbuf.FileName LIKE " & SQLQuotes(FileName & "%", DBType.DBStringN) & " AND tkbtnf.Flag | " & FilterByFlag & " = " & FilterByFlag & " ORDER BY tkbtnf.PageOrder, tkbuf.FileName", dt, 240, False, "")
	End Function
	Friend Function AddTempNuggetFile(ByVal TempID As Integer, ByVal Filename As String, ByVal TempPath As String, Optional ByVal Details As String = Nothing, Optional ByVal PageOrder As Short = -1, Optional ByVal PageName As String = Nothing, Optional ByVal FileType As Short = -1, Optional ByRef ErrMsg As String = "") As Integer
		Dim FileID As Integer

		' Returns the new FileID, or 0 when permission, name clash, allocation or the insert
		' fails; reasons are appended to ErrMsg.
		AddTempNuggetFile = 0
		If Not CanAccessTemp(TempID, SecPermission.Edit) Then
			ErrMsg &= "<LI>I'm sorry, you do not have the necessary permissions to edit this folio. Please check with your administrator for support."
		ElseIf ChkTempNuggetHasFilename(TempID, Filename, -1, False) Then
			ErrMsg &= "<LI>Unable to add this file as the filename '" & Filename & "' is already being used in this folio."
		Else
			FileID = AllocateFileID(TempID, TempPath, Filename, ErrMsg)
			' AndAlso skips the SQL when AllocateFileID returned less than 1. The delete before
			' the insert clears any slot row already holding that FileID, so the pair stays single
			' and the new row starts with only the NewFile flag.
			If FileID >= 1 AndAlso ExecSQLNonQuery("DELETE FROM tblKBTempNuggetFiles WHERE TempID = " & TempID & " AND FileID = " & FileID & ";INSERT INTO tblKBTempNuggetFiles (TempID, FileID, Details, PageOrder, PageName, FileType, Flag) VALUES (" & TempID & ", " & FileID & "," & SQLQuotes(Details, DBType.DBStringN) & "," & PageOrder & "," & SQLQuotes(PageName, DBType.DBStringN) & "," & FileType & "," & TempFileFlag.NewFile & ")", 240, False, "") > 0 Then
				AddTempNuggetFile = FileID
				' The log key is TempID, FileID and login ID separated by pipes.
				Main.LogChanges("tblKBTempNuggetFiles", CStr(TempID) & "|" & CStr(FileID) & "|" & CStr(Main.GetCurrentLoginID()), "Insert", "")
			End If
		End If
	End Function
	Friend Function DelTempNuggetFile(ByVal TempID As Integer, ByVal FileID As Integer, Optional ByRef ErrMsg As String = "") As Boolean
		DelTempNuggetFile = False
		If Not CanAccessTemp(TempID, SecPermission.Edit) Then
			ErrMsg &= "<LI>I'm sorry, you do not have the necessary permissions to edit this folio. Please check with your administrator for support."
		Else
			' Soft delete: the IsDeleted bit is OR-ed into Flag and the row remains until check-in
			' skips it. False means no row matched the TempID and FileID pair.
			DelTempNuggetFile = ExecSQLNonQuery("UPDATE tblKBTempNuggetFiles SET Flag = Flag | " & NuggetFileFlag.IsDeleted & " WHERE TempID = " & TempID & " AND FileID = " & FileID, 240, False, "") > 0
		End If
	End Function
	Friend Function ReplaceTempNuggetFile(ByVal TempID As Integer, ByVal FileID As Integer, ByVal Filename As String, ByVal TempPath As String, Optional ByVal Details As String = Nothing, Optional ByVal PageOrder As Short = -1, Optional ByVal PageName As String = Nothing, Optional ByVal FileType As Short = -1, Optional ByVal AddIfNotExist As Boolean = False, Optional ByRef ErrMsg As String = "") As Integer
		ReplaceTempNuggetFile = 0
		If Not CanAccessTemp(TempID, SecPermission.Edit) Then
			ErrMsg &= "<LI>I'm sorry, you do not have the necessary permissions to edit this folio. Please check with your administrator for support."
		ElseIf ChkTempNuggetHasFilename(TempID, Filename, FileID, False) Then
			ErrMsg &= "<LI>Unable to add this file as the filename '" & Filename & "' is already being used in this folio."
		Else
			' Or evaluates both sides, so the old file is always marked deleted first. When no row
			' was marked and AddIfNotExist is False, nothing is added and 0 is returned; otherwise
			' the new file gets a fresh FileID from AddTempNuggetFile.
			If DelTempNuggetFile(TempID, FileID, "") Or AddIfNotExist Then ReplaceTempNuggetFile = AddTempNuggetFile(TempID, Filename, TempPath, Details, PageOrder, PageName, FileType, ErrMsg)
		End If
	End Function
	Friend Function UpdTempNuggetFile(ByVal TempID As Integer, ByVal FileID As Integer, Optional ByVal Details As String = Nothing, Optional ByVal PageOrder As Short = -1, Optional ByVal PageName As String = Nothing, Optional ByVal FileType As Short = -1, Optional ByRef ErrMsg As String = "") As Boolean
		Dim sUpdate, sUpdateField As String

		UpdTempNuggetFile = False
		If Not CanAccessTemp(TempID, SecPermission.Edit) Then
			ErrMsg &= "<LI>I'm sorry, you do not have the necessary permissions to edit this folio. Please check with your administrator for support."
		Else
			sUpdateField = String.Empty
			AddUpdField(sUpdateField, Details, "Details", DBType.DBStringN, False)
			' -1 for PageOrder or FileType means keep the stored value, as in
			' UpdTempNuggetMainInfo.
			If Not PageOrder = -1 Then AddUpdField(sUpdateField, PageOrder, "PageOrder", DBType.DBNumeric, False)
			AddUpdField(sUpdateField, PageName, "PageName", DBType.DBStringN, False)
			If Not FileType = -1 Then AddUpdField(sUpdateField, FileType, "FileType", DBType.DBNumeric, False)
			' With nothing to change, this reports success without touching the database.
			If Len(sUpdateField) = 0 Then Return True
			' Only the named file's row in this slot is updated; a False result can mean the pair
			' does not exist.
			sUpdate = "UPDATE tblKBTempNuggetFiles SET " & sUpdateField & " WHERE TempID=" & TempID & " AND FileID=" & FileID
			If ExecSQLNonQuery(sUpdate, 240, False, "") > 0 Then
				UpdTempNuggetFile = True
				' Unlike the insert log, this key carries TempID and FileID but no login ID.
				Main.LogChanges("tblKBTempNuggetFiles", CStr(TempID) & "|" & CStr(FileID), "Update", "")
			End If
		End If
	End Function
End Module
