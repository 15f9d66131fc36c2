' Data-access helpers for a draft folio identified by TempID: its default page and attached files,
' its extra named detail fields, its category links, its approver list and its subscription
' entries. Each helper builds a SQL statement by concatenation and runs it through ExecSQLDR,
' ExecSQLScalar or ExecSQLNonQuery, treating a positive row count as success. Most write helpers
' first call CanAccessTemp with the permission they need and, when it is refused, append an HTML
' list item to the ByRef ErrMsg, so a caller can gather several messages into one list. Most
' inserts, updates and deletes of detail, category and approval rows are recorded through
' Main.LogChanges under a "TempID|key" string. Adding or removing a category ends with
' EnsureTempNuggetIsCategorised, which keeps the draft linked to the uncategorised category
' exactly when it has no other category.
Imports System.Configuration
Imports Telerik.Web.UI
Imports System.Web.UI.WebControls
Imports System.Web.UI
Imports System.Web
Imports ClosedXML.Excel
Imports System.Data.SqlClient
Imports IGWebAppSecure
Imports iContact
Imports PetersDatePackage
Imports ICSharpCode.SharpZipLib.Zip
Imports Telerik.Web.UI.GridExcelBuilder

Partial Module modKBCore

	'#################################################################################################################################
	'Nugget Temp related functions
	'#################################################################################################################################

	Friend Function GetTempNuggetDefaultPage(ByVal TempID As Integer, ByRef dt As DataTable) As Boolean
		' The default page is the first row with FileType 0 and PageOrder 1, returned in dt with
		' its FileID and PageName; the result is True only when such a row was read. No permission
		' check is made here.
		Return ExecSQLDR("SELECT TOP 1 FileID, PageName FROM tblKBTempNuggetFiles WHERE FileType = 0 AND PageOrder = 1 AND TempID = " & TempID, dt) > 0
	End Function

	''' <summary>
	''' Needs Edit permission on the draft; without it the method returns False and adds a message.
	''' </summary>
	Friend Function SetTempNuggetDefaultPage(ByVal TempID As Integer, ByVal FileID As Integer, Optional ByRef ErrMsg As String = "") As Boolean
		Dim ret As Boolean = False

		If Not CanAccessTemp(TempID, KBAPI.SecPermission.Edit) Then
			ErrMsg &= "<LI>I'm sorry, you do not have the necessary permissions to edit this folio. Please check with your administrator for support."
		Else
			' Other pages of this draft holding PageOrder 1 are moved to 2, and the chosen page
			' takes 1. GetTempNuggetDefaultPage takes the TOP 1 row with PageOrder 1, so a leftover
			' row would compete with the chosen page.
			ExecSQLNonQuery("UPDATE tblKBTempNuggetFiles SET PageOrder = 2 WHERE TempID = " & TempID & " AND PageOrder = 1 AND FileID <> " & FileID)
			' The blank argument leaves that setting of UpdTempNuggetFile at its default, and the
			' 1 gives the chosen file the default-page order.
			UpdTempNuggetFile(TempID, FileID, , 1)
			' The returned value comes only from flagging the new default page for HTML keyword
			' parsing.
			ret = SetHTMLKeywordParseFlag(FileID, True)
		End If
		Return ret
	End Function

	''' <summary>
	''' Looks for a file name already used by a non-deleted file of this draft. With AnyExtension a
	''' "%" is appended to the LIKE pattern, so "report" matches "report.pdf" or any other name
	''' starting with "report". ExcludeFileID lets a rename skip the file's own row; the default of
	''' -1 leaves every row in play.
	''' </summary>
	Friend Function ChkTempNuggetHasFilename(ByVal TempID As Integer, ByVal Filename As String, Optional ByVal ExcludeFileID As Integer = -1, Optional ByVal AnyExtension As Boolean = False) As Boolean
		Return (NZInt(ExecSQLScalar("SELECT tuf.FileID FROM tblKBUploadFiles tuf INNER JOIN tblKBTempNuggetFiles ttnf ON ttnf.FileID = tuf.FileID AND ttnf.TempID = " & TempID & " AND tuf.Filename LIKE " & SQLQuotes(Filename & IIf(AnyExtension, "%", ""), DBType.DBStringN) & " AND tuf.FileID <> " & ExcludeFileID & " AND ttnf.Flag & " & KBAPI.NuggetFileFlag.IsDeleted & " = 0"), 0) > 0)
	End Function

	''' <summary>
	''' Returns a FileID for a new file in the draft, reusing a row whose Flag equals IsSpare
	''' exactly before asking for a new one. A spare is overwritten through ReplaceKBFile, and a
	''' failed replace gives 0; otherwise the value from AddKBFile is passed back.
	''' </summary>
	Private Function AllocateFileID(ByVal TempID As Integer, ByVal TempPath As String, ByVal Filename As String, ByRef ErrMsg As String) As Integer
		Dim ID As Integer = NZInt(ExecSQLScalar("SELECT TOP 1 FileID FROM tblKBTempNuggetFiles WHERE TempID = " & TempID & " AND Flag = " & KBAPI.NuggetFileFlag.IsSpare), 0)
		If ID = 0 Then
			ID = AddKBFile(TempPath, Filename, ErrMsg)
		ElseIf Not ReplaceKBFile(TempPath, ID, Filename, ErrMsg) Then
			ID = 0
		End If
		Return ID
	End Function

	''' <summary>
	''' Deletes the stored files of this draft that are flagged IsDeleted and have no row in
	''' tblKBNuggetFiles, so files still used by a published folio are kept. The result is True when
	''' there is nothing to delete.
	''' </summary>
	Friend Function CleanUpUnreferencedFiles(ByVal TempID As Integer) As Boolean
		CleanUpUnreferencedFiles = True
		Dim dt As DataTable = Nothing
		If ExecSQLDR("SELECT ttnf.FileID FROM tblKBTempNuggetFiles ttnf LEFT OUTER JOIN tblKBNuggetFiles tnf ON ttnf.FileID = tnf.FileID WHERE tnf.FileID IS NULL AND ttnf.Flag & " & KBAPI.NuggetFileFlag.IsDeleted & " > 0 AND ttnf.TempID = " & TempID, dt) > 0 Then
			For i As Integer = 0 To dt.Rows.Count - 1
				' And does not short-circuit, so DelKBFile runs for every row even after an
				' earlier failure, and a single failure makes the overall result False.
				CleanUpUnreferencedFiles = CleanUpUnreferencedFiles And DelKBFile(NZInt(dt.Rows(i)("FileID"), 0))
			Next
		End If
	End Function

	'***************************************************************
	'Temp Nugget additional detail related functions
	'***************************************************************

	Friend Function AddTempNuggetData(ByVal TempID As Integer, ByVal FieldName As String, ByVal FieldData As String, Optional ByRef ErrMsg As String = "") As Boolean
		' Needs Edit permission; the detail is inserted as a new row and never overwrites one that
		' already exists.
		AddTempNuggetData = False

		If Not CanAccessTemp(TempID, KBAPI.SecPermission.Edit) Then
			ErrMsg &= "<LI>I'm sorry, you do not have the necessary permissions to edit this folio. Please check with your administrator for support."
			Return False
		End If

		' The column and value lists start with TempID, and AddInsertField appends the name and
		' data as quoted Unicode strings.
		Dim strFieldDef As String = "TempID"
		Dim strFieldValues As String = TempID

		AddInsertField(strFieldDef, strFieldValues, FieldName, "FieldName", DBType.DBStringN)
		AddInsertField(strFieldDef, strFieldValues, FieldData, "FieldData", DBType.DBStringN)

		If ExecSQLNonQuery("INSERT INTO tblKBTempNuggetData (" & strFieldDef & ") VALUES (" & strFieldValues & ")") > 0 Then
			AddTempNuggetData = True
			Main.LogChanges("tblKBTempNuggetData", TempID & "|" & FieldName, "Insert")
		Else
			' When the insert changes no rows, a lookup of the same field decides whether to
			' report a duplicate or a general failure.
			Dim FD As String = String.Empty
			Dim Ft As Integer = 0
			If GetTempNuggetDataField(TempID, FieldName, FD, Ft, "") Then
				ErrMsg &= "<LI>Unable to insert additional detail as it already exists"
			Else
				ErrMsg &= "<LI>Unable to insert additional detail. If this persists please contact your system administrator"
			End If
		End If
	End Function

	''' <summary>
	''' Replaces only FieldData of an existing row; it returns False without any message when no row
	''' matches TempID and FieldName.
	''' </summary>
	Friend Function UpdTempNuggetData(ByVal TempID As Integer, ByVal FieldName As String, ByVal FieldData As String, Optional ByRef ErrMsg As String = "") As Boolean
		Dim sSQL As String
		UpdTempNuggetData = False
		If TempID <= 0 Then Return False

		If Not CanAccessTemp(TempID, KBAPI.SecPermission.Edit) Then
			ErrMsg &= "<LI>I'm sorry, you do not have the necessary permissions to edit this folio. Please check with your administrator for support."
			Return False
		End If

		sSQL = String.Empty

		AddUpdField(sSQL, FieldData, "FieldData", DBType.DBStringN)

		If ExecSQLNonQuery("UPDATE tblKBTempNuggetData SET " & sSQL & " WHERE TempID=" & TempID & " AND FieldName=" & SQLQuotes(FieldName, DBType.DBStringN)) > 0 Then
			UpdTempNuggetData = True
			Main.LogChanges("tblKBTempNuggetData", TempID & "|" & FieldName, "Update")
		End If
	End Function

	''' <summary>
	''' Removes one named detail; it returns False with no message when nothing matched.
	''' </summary>
	Friend Function DelTempNuggetData(ByVal TempID As Integer, ByVal FieldName As String, Optional ByRef ErrMsg As String = "") As Boolean
		DelTempNuggetData = False
		If TempID <= 0 Then Return False
		If Not CanAccessTemp(TempID, KBAPI.SecPermission.Edit) Then
			ErrMsg &= "<LI>I'm sorry, you do not have the necessary permissions to edit this folio. Please check with your administrator for support."
			Return False
		End If

		If ExecSQLNonQuery("DELETE FROM tblKBTempNuggetData WHERE TempID=" & TempID & " AND FieldName=" & SQLQuotes(FieldName, DBType.DBStringN)) > 0 Then
			DelTempNuggetData = True
			Main.LogChanges("tblKBTempNuggetData", TempID & "|" & FieldName, "Delete")
		End If
	End Function

	''' <summary>
	''' Reads one named detail into FieldData and FieldType. The inner join to tblKBFieldNames means
	''' only names defined there are found, and FieldType is taken from that definition rather than
	''' from the data row.
	''' </summary>
	Friend Function GetTempNuggetDataField(ByVal TempID As Integer, ByVal FieldName As String, ByRef FieldData As String, ByRef FieldType As Integer, ByRef ErrMsg As String) As Boolean
		GetTempNuggetDataField = False
		If TempID <= 0 Then Return False
		If Not CanAccessTemp(TempID, KBAPI.SecPermission.Edit) Then
			ErrMsg = ErrMsg & "<li>I'm sorry, you do not have the necessary permissions to edit this folio. Please check with your administrator for support."
			Return False
		End If

		Dim dt As DataTable = Nothing
		'Figure out the order when extracting the data to make sure that the one we want is consistently picked
		If ExecSQLDR("SELECT tkbnd.FieldName, tkbnd.FieldData, tkbfn.FieldType, tkbfn.Flag FROM tblKBTempNuggetData tkbnd INNER JOIN tblKBFieldNames tkbfn ON tkbnd.FieldName = tkbfn.FieldName WHERE tkbnd.TempID = " & TempID & " AND tkbnd.FieldName = " & SQLQuotes(FieldName, DBType.DBStringN) & " ORDER BY tkbnd.FieldName", dt) > 0 Then
			' Only the first row is used; a null FieldData is returned as an empty string and a
			' null FieldType as 0.
			FieldData = NZStr(dt.Rows(0)("FieldData"), "")
			FieldType = NZInt(dt.Rows(0)("FieldType"), 0)
			Return True
		End If
	End Function

	''' <summary>
	''' Returns -1 for a TempID of zero or less, 0 when View permission is refused, and otherwise
	''' the row count from ExecSQLDR. Rows are sorted by FieldName, and only names defined in
	''' tblKBFieldNames are included.
	''' </summary>
	Friend Function GetTempNuggetDataDT(ByVal TempID As Integer, ByRef dt As DataTable, Optional ByRef ErrMsg As String = "") As Integer
		GetTempNuggetDataDT = 0
		If TempID <= 0 Then Return -1
		If Not CanAccessTemp(TempID, KBAPI.SecPermission.View) Then
			ErrMsg &= "<LI>I'm sorry, you do not have the necessary permissions to edit this folio. Please check with your administrator for support."
		Else
			Return ExecSQLDR("SELECT tkbnd.FieldName, tkbnd.FieldData, tkbfn.FieldType, tkbfn.Flag FROM tblKBTempNuggetData tkbnd INNER JOIN tblKBFieldNames tkbfn ON tkbnd.FieldName = tkbfn.FieldName WHERE TempID = " & TempID & " ORDER BY tkbnd.FieldName", dt)
		End If
	End Function

	'***************************************************************
	'Temp Nugget category related functions
	'***************************************************************
	Friend Function AddTempNuggetToCategory(ByVal TempID As Integer, ByVal CategoryID As Integer, Optional ByRef ErrMsg As String = "") As Boolean
		' On success the draft is linked to the category and the uncategorised placeholder is
		' adjusted.
		AddTempNuggetToCategory = False
		If TempID <= 0 Or CategoryID <= 0 Then
			'Just fail silently (usually caused by the client sending multiple requests)
		ElseIf Not CanAccessTemp(TempID, KBAPI.SecPermission.Edit) Then
			ErrMsg &= "<LI>I'm sorry, you do not have the necessary permissions to categorize this folio. Please check with your administrator for support."
		Else
			' INSERT ... SELECT copies from tblKBCategories, so an unknown CategoryID inserts
			' nothing. The link Flag is 1 when the category's Flag has the NonTransferable bit
			' set; a NULL category Flag becomes 0, so 0 & bit ≠ bit and the link Flag is 0.
			If ExecSQLNonQuery("INSERT INTO tblKBTempNuggetCategory (TempID, CategoryID, Flag) SELECT " & TempID & ", CategoryID, CASE WHEN ISNULL(Flag,0) & " & KBAPI.CatFlag.NonTransferable & " = " & KBAPI.CatFlag.NonTransferable & " THEN 1 ELSE 0 END FROM tblKBCategories WHERE CategoryID = " & CategoryID) > 0 Then
				Main.LogChanges("tblKBTempNuggetCategory", TempID & "|" & CategoryID, "Insert")
				EnsureTempNuggetIsCategorised(TempID, ErrMsg)

				AddTempNuggetToCategory = True
			Else
				' A failed insert is explained by checking whether the link already exists, and
				' the category name is then fetched for the message.
				If IsTempNuggetInCategory(TempID, CategoryID, ErrMsg) Then
					Dim CategoryName As String = String.Empty
					GetCategory2(CategoryID, CategoryName, "", 0, 0, 0, 0, "")
					ErrMsg &= "<LI>This folio is already in the category '" & CategoryName & "'."
				Else
					ErrMsg &= "<LI>Unable to add folio into this category. Please check with you administrator for support."
				End If
			End If
		End If
	End Function

	''' <summary>
	''' Overwrites the whole Flag of one draft-category link with the given value; no change is
	''' logged here.
	''' </summary>
	Friend Function UpdTempNuggetCategory(ByVal TempID As Integer, ByVal CategoryID As Integer, ByVal Flag As KBAPI.NuggetCatFlag, Optional ByRef ErrMsg As String = "") As Boolean
		UpdTempNuggetCategory = False

		If Not CanAccessTemp(TempID, KBAPI.SecPermission.Edit) Then
			ErrMsg &= "<LI>I'm sorry, you do not have the necessary permissions to categorize this folio. Please check with your administrator for support."
		Else
			UpdTempNuggetCategory = ExecSQLNonQuery("UPDATE tblKBTempNuggetCategory SET Flag = " & Flag & " WHERE TempID = " & TempID & " AND CategoryID = " & CategoryID) > 0
		End If
	End Function

	''' <summary>
	''' Removal is followed by EnsureTempNuggetIsCategorised, so deleting the last real category
	''' brings back the uncategorised link.
	''' </summary>
	Friend Function DelTempNuggetFromCategory(ByVal TempID As Integer, ByVal CategoryID As Integer, Optional ByRef ErrMsg As String = "") As Boolean
		DelTempNuggetFromCategory = False

		If TempID <= 0 Or CategoryID <= 0 Then
			'Just fail silently (usually caused by the client sending multiple requests)
		ElseIf Not CanAccessTemp(TempID, KBAPI.SecPermission.Edit) Then
			ErrMsg &= "<LI>I'm sorry, you do not have the necessary permissions to categorize this folio. Please check with your administrator for support."
		Else
			Main.LogChanges("tblKBTempNuggetCategory", TempID & "|" & CategoryID, "Delete")
			If ExecSQLNonQuery("DELETE FROM tblKBTempNuggetCategory WHERE TempID=" & TempID & " AND CategoryID=" & CategoryID) > 0 Then
				EnsureTempNuggetIsCategorised(TempID, ErrMsg)
				Return True
			End If
		End If
	End Function

	''' <summary>
	''' Returns -1 with a message for a TempID of zero or less, or when CanAccessTemp refuses View
	''' and Edit; otherwise it returns the row count. Each row carries the link's own Flag and the
	''' category's Flag as CatFlag, sorted by category name.
	''' </summary>
	Friend Function GetTempNuggetCategories(ByVal TempID As Integer, ByRef dt As DataTable, Optional ByRef ErrMsg As String = "") As Integer
		GetTempNuggetCategories = -1

		If TempID <= 0 Then
			ErrMsg &= "<LI>Unable to find folio."
		ElseIf Not CanAccessTemp(TempID, KBAPI.SecPermission.View, KBAPI.SecPermission.Edit) Then
			ErrMsg &= "<LI>I'm sorry, you do not have the necessary permissions to view this folio. Please check with your administrator for support."
		Else
			GetTempNuggetCategories = ExecSQLDR("SELECT tkbc.CategoryID, tkbc.Name, tkbc.Target, tkbc.OrderNo, tkbnc.Flag, tkbc.Flag AS CatFlag FROM tblKBTempNuggetCategory tkbnc INNER JOIN tblKBCategories tkbc ON tkbc.CategoryID = tkbnc.CategoryID WHERE tkbnc.TempID = " & TempID & " ORDER BY tkbc.Name", dt)
		End If
	End Function

	''' <summary>
	''' Returns False with a message for an invalid TempID or a refused permission, so False does
	''' not always mean the link is absent.
	''' </summary>
	Friend Function IsTempNuggetInCategory(ByVal TempID As Integer, ByVal CategoryID As Integer, Optional ByRef ErrMsg As String = "") As Boolean
		IsTempNuggetInCategory = False

		If TempID <= 0 Then
			ErrMsg &= "<LI>Unable to find folio."
		ElseIf Not CanAccessTemp(TempID, KBAPI.SecPermission.View, KBAPI.SecPermission.Edit) Then
			ErrMsg &= "<LI>I'm sorry, you do not have the necessary permissions to view this folio. Please check with your administrator for support."
		Else
			Return NZInt(ExecSQLScalar("SELECT CategoryID FROM tblKBTempNuggetCategory WHERE TempID = " & TempID & " AND CategoryID = " & CategoryID), 0) > 0
		End If
	End Function

	''' <summary>
	''' A draft with no category rows gets the UnCategorisedCatID row. A draft holding that row
	''' plus, say, category 5 loses the placeholder. A draft holding only the placeholder is left
	''' unchanged. The value returned is whatever ExecSQLNonQuery reports for the batch.
	''' </summary>
	Friend Function EnsureTempNuggetIsCategorised(ByVal TempID As Integer, Optional ByRef ErrMsg As String = "") As Short
		Dim sSQL As String = "IF NOT EXISTS(SELECT TOP 1 NULL FROM tblKBTempNuggetCategory WHERE TempID=" & TempID & ") INSERT INTO tblKBTempNuggetCategory (CategoryID, TempID) VALUES (" & UnCategorisedCatID & ", " & TempID & ") ELSE IF EXISTS(SELECT TOP 1 NULL FROM tblKBTempNuggetCategory tkbnc1 INNER JOIN tblKBTempNuggetCategory tkbncUC ON tkbnc1.TempID = tkbncUC.TempID AND tkbncUC.CategoryID = " & UnCategorisedCatID & " AND tkbnc1.CategoryID <> " & UnCategorisedCatID & " WHERE tkbnc1.TempID = " & TempID & ") DELETE FROM tblKBTempNuggetCategory WHERE CategoryID = " & UnCategorisedCatID & " AND TempID = " & TempID

		Return ExecSQLNonQuery(sSQL)
	End Function

	'***************************************************************
	'Temp Nugget Approvals related functions
	'***************************************************************
	Friend Function AddTempNuggetApprovalBy(ByVal TempID As Integer, ByVal ApprovalBy As Integer, ByVal Mandatory As Integer, Optional ByRef ErrMsg As String = "") As Boolean
		' Needs EditApproval permission; a person already in the approver list is reported, and no
		' second row is inserted.
		AddTempNuggetApprovalBy = False

		If Not CanAccessTemp(TempID, KBAPI.SecPermission.EditApproval) Then
			ErrMsg &= "<LI>I'm sorry, you do not have the necessary permissions to edit the approval setting of this folio. Please check with your administrator for support."
		ElseIf ChkTempNuggetApprovalBy(TempID, ApprovalBy) Then
			ErrMsg &= "<LI>This person is already in the approving persons list for this folio."
		Else
			If ExecSQLNonQuery("INSERT INTO tblKBTempNuggetApproval (TempID, ApprovalBy, Mandatory) VALUES (" & TempID & ", " & ApprovalBy & ", " & Mandatory & ")") > 0 Then
				AddTempNuggetApprovalBy = True
				Main.LogChanges("tblKBTempNuggetApproval", TempID & "|" & ApprovalBy, "Insert")
			End If
		End If
	End Function

	''' <summary>
	''' True only when a matching row holds an ApprovalBy above 0; a TempID below 1 returns False
	''' without querying. No permission check is made here.
	''' </summary>
	Friend Function ChkTempNuggetApprovalBy(ByVal TempID As Integer, ByVal ApprovalBy As Integer) As Boolean
		ChkTempNuggetApprovalBy = False
		If TempID < 1 Then Return False
		If NZInt(ExecSQLScalar("SELECT TOP 1 ApprovalBy FROM tblKBTempNuggetApproval WHERE TempID = " & TempID & " AND ApprovalBy = " & ApprovalBy), 0) > 0 Then
			Return True
		End If
	End Function

	''' <summary>
	''' Changes only the Mandatory value of an existing approver; it returns False with no message
	''' when that approver is not listed.
	''' </summary>
	Friend Function UpdTempNuggetApprovalBy(ByVal TempID As Integer, ByVal ApprovalBy As Integer, ByVal Mandatory As Integer, Optional ByRef ErrMsg As String = "") As Boolean
		Dim sSQL As String
		UpdTempNuggetApprovalBy = False

		If Not CanAccessTemp(TempID, KBAPI.SecPermission.EditApproval) Then
			ErrMsg &= "<LI>I'm sorry, you do not have the necessary permissions to edit the approval setting of this folio. Please check with your administrator for support."
			Return False
		End If

		sSQL = "UPDATE tblKBTempNuggetApproval SET Mandatory=" & Mandatory & " WHERE TempID=" & TempID & " AND ApprovalBy=" & ApprovalBy

		If ExecSQLNonQuery(sSQL) > 0 Then
			UpdTempNuggetApprovalBy = True
			Main.LogChanges("tblKBTempNuggetApproval", TempID & "|" & ApprovalBy, "Update")
		End If
	End Function

	''' <summary>
	''' Removes one approver row. The result is False, with no message, when the approver was not
	''' listed.
	''' </summary>
	Friend Function DelTempNuggetApprovalBy(ByVal TempID As Integer, ByVal ApprovalBy As Integer, Optional ByRef ErrMsg As String = "") As Boolean
		Dim sSQL As String
		DelTempNuggetApprovalBy = False

		If Not CanAccessTemp(TempID, KBAPI.SecPermission.EditApproval) Then
			ErrMsg &= "<LI>I'm sorry, you do not have the necessary permissions to edit the approval setting of this folio. Please check with your administrator for support."
			Return False
		End If

		sSQL = "DELETE FROM tblKBTempNuggetApproval WHERE TempID=" & TempID & " AND ApprovalBy=" & ApprovalBy

		If ExecSQLNonQuery(sSQL) > 0 Then
			DelTempNuggetApprovalBy = True
			Main.LogChanges("tblKBTempNuggetApproval", TempID & "|" & ApprovalBy, "Delete")
		End If
	End Function

	''' <summary>
	''' Returns 0 when permission is refused, otherwise the row count. The left join keeps approvers
	''' missing from vwKBSecLogins, with DispName ''. ApprovedDesc maps NULL to "-", 1 to "Yes" and
	''' any other value, such as 0, to "No".
	''' </summary>
	Friend Function GetTempNuggetApprovalDT(ByVal TempID As Integer, ByRef dt As DataTable, Optional ByRef ErrMsg As String = "") As Integer
		GetTempNuggetApprovalDT = 0
		If Not CanAccessTemp(TempID, KBAPI.SecPermission.Edit, KBAPI.SecPermission.View) Then
			ErrMsg &= "<LI>I'm sorry, you do not have the necessary permissions to view this folio. Please check with your administrator for support."
		Else
			Return ExecSQLDR("SELECT tkbna.ApprovalBy, tkbna.DecisionOn, tkbna.Remarks, tkbna.Approved, CASE WHEN tkbna.Approved IS NULL THEN '-' WHEN tkbna.Approved = 1 THEN 'Yes' ELSE 'No' END AS ApprovedDesc, tkbna.Mandatory, ISNULL(vsl.DispName,'') AS DispName FROM tblKBTempNuggetApproval tkbna LEFT OUTER JOIN vwKBSecLogins vsl ON tkbna.ApprovalBy = vsl.LoginID WHERE tkbna.TempID = " & TempID & " ORDER BY vsl.DispName", dt)
		End If
	End Function

	''' <summary>
	''' Counts every approver row of the draft, whatever its Mandatory value or decision, and the
	''' count is narrowed to a Short.
	''' </summary>
	Friend Function TempApprovalCount(ByVal TempID As Integer) As Short
		Return NZInt(ExecSQLScalar("SELECT COUNT(ApprovalBy) AS Cnt FROM tblKBTempNuggetApproval WHERE TempID = " & TempID), 0)
	End Function

	'***************************************************************
	'Temp Nugget Subscriptions up related functions
	'***************************************************************
	Private Function AddTempSubscriptionEntry(ByVal TempID As Integer, ByVal ScopeID As String, ByVal ScopeType As String, ByVal PersonID As Integer, ByVal Medium As String, Optional ByVal Flag As KBAPI.SubscriptionFlag = KBAPI.SubscriptionFlag.Include, Optional ByRef ErrMsg As String = "") As Boolean
		' A failed insert is explained with HasTempSubscriptionEntry. ScopeType "G" is worded as a
		' group, and any other type as a person. No permission check or change log is made here.
		AddTempSubscriptionEntry = ExecSQLNonQuery("INSERT INTO tblKBTempSubscriptions (TempID, ScopeID, ScopeType, PersonID, Medium, Flag) VALUES (" & TempID & ", " & SQLQuotes(ScopeID, DBType.DBStringN) & ", " & SQLQuotes(ScopeType, DBType.DBStringN) & ", " & PersonID & ", " & SQLQuotes(Medium, DBType.DBStringN) & ", " & Flag & ")") > 0
		If Not AddTempSubscriptionEntry Then
			If HasTempSubscriptionEntry(TempID, ScopeID, ScopeType) Then
				ErrMsg &= "<LI>The " & CType(IIf(ScopeType = "G", "group", "person"), String) & " is already subscribed"
			Else
				ErrMsg &= "<LI>Unable to add the subscription"
			End If
		End If
	End Function

End Module
'<-- Temp nugget related functions
