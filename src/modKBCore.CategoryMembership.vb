' Manages which categories folios and templates belong to, and also stores view templates and
' uploaded files. Each membership change runs the same steps in order: validate the IDs, check
' permission, log the change through IGWebAppSecure.Main.LogChanges, then run SQL built by string
' concatenation through ExecSQLNonQuery, ExecSQLDR or ExecSQLScalar. Folios are gated by CanAccess
' on the folio, while templates and view-template reads are gated by IsNuggetAdmin. Failures
' return False or -1 and append "<LI>" items to the ByRef ErrMsg, so a caller can collect several
' messages into one list. Adding or removing a folio membership ends with
' EnsureNuggetIsCategorised, which keeps the UnCategorisedCatID row present exactly when the folio
' has no other category.
Imports System.Web
Imports Telerik.Web.UI
Partial Module modKBCore
#Region "Global KBCore variables"
#End Region

#Region "Folio Categories"

#Region "Permissions"
    ''' -----------------------------------------------------------------------------
    ''' <summary>
    ''' This function updates the permissions of sub categories to that of the parent category
    ''' after an inheritted category change or initial toggle - even is replication already existing.
    ''' </summary>
    ''' -----------------------------------------------------------------------------
    Friend Function UpdSubCategoriesPermissions(ByVal ParentCategoryID As Integer) As Boolean
        ' Any runtime error, in the query or anywhere deeper in the recursion, jumps to Do_Exit
        ' and yields False rather than raising. Subcategories processed before the error keep
        ' their overwritten permissions.
        On Error GoTo Do_Exit
        Dim dt As DataTable = Nothing
        ' Only direct children are selected here; grandchildren and deeper levels are reached
        ' through the recursive call in the loop.
        Dim sSQL As String = "SELECT CategoryID FROM tblKBCategories WHERE ParentCategoryID = " & ParentCategoryID
        ' A result of zero (no children) skips the loop and returns True, which is how each branch
        ' of the recursion ends.
        If ExecSQLDR(sSQL, dt, 240, False, "") > 0 Then
            For Each dr As DataRow In dt.Rows
                ''When parent permission is updated, this function is called that in turn updates subcategories permission should this be a cascade
                OverWritePermissionFromParent(NZInt(dr.Item("CategoryID"), 0))
                ' Depth first: a child is updated before its own children are visited, and the
                ' whole subtree finishes before the next sibling. Example: parent 5 with children
                ' 8 and 9, where 8 has child 12, gives the order 8, 12, 9.
                UpdSubCategoriesPermissions(NZInt(dr.Item("CategoryID"), 0))
            Next dr
        End If
        ' Reached only when no error was raised anywhere in this level or below.
        Return True

Do_Exit:
        Return False
    End Function
#End Region

    Friend Function GetDefaultInfoID() As Integer
        Dim DefaultInfoID As Integer = 0
        ' Takes the Description column of the DefaultNugget lookup row and converts it to an
        ' integer. The 1 passed to NZInt is the fallback for when the lookup yields nothing
        ' usable.
        DefaultInfoID = NZInt(ExecSQLScalar("SELECT Description FROM tblKBLookup WHERE LookupCat = 'DefaultNugget' AND LookupKey = 'DefaultNugget'", 240, False, ""), 1)
        Return DefaultInfoID
    End Function

#Region "Nugget Categories"
    ''' <summary>
    ''' The insert is attempted directly. Only when it affects no rows does the code work out why,
    ''' so a duplicate membership can be reported differently from other failures.
    ''' </summary>
    Friend Function AddNuggetToCategory(ByVal InfoID As Integer, ByVal CategoryID As Integer, Optional ByRef ErrMsg As String = "") As Boolean
        AddNuggetToCategory = False

        'CHECKPARAMETERS 
        If Not (InfoID > 0 And CategoryID > 0) Then Exit Function

        ' Edit permission is checked on the folio, not on the target category.
        If Not CanAccess(InfoID, KBAPI.SecPermission.Edit) Then
            ErrMsg = ErrMsg & "<LI>I'm sorry, you do not have the necessary permissions to categorize this folio. Please check with your administrator for support."
            Exit Function
        End If

        'LOG CHANGES
        IGWebAppSecure.Main.LogChanges("tblKBNuggetCategory", InfoID & "|" & CategoryID, "Insert", "")

        'INSERT RECORD
        Dim CategoryName As String
        If ExecSQLNonQuery("INSERT INTO tblKBNuggetCategory (InfoID, CategoryID) VALUES (" & InfoID & ", " & CategoryID & ")", 240, False, "") > 0 Then
            ' Now that the folio has a real category, this removes its placeholder
            ' UnCategorisedCatID row if one exists.
            EnsureNuggetIsCategorised(InfoID, ErrMsg)
            AddNuggetToCategory = True
        Else
            ' IsNuggetInCategory repeats the permission check and may append its own message
            ' before this branch adds one.
            If IsNuggetInCategory(InfoID, CategoryID, ErrMsg) Then
                'FOLIO ALREADY IN CATEGORY
                CategoryName = String.Empty
                ' Only CategoryName is read back afterwards; it is filled ByRef so the message can
                ' name the category.
                Call GetCategory2(CategoryID, CategoryName, "", 0, 0, 0, 0, "")
                ErrMsg = ErrMsg & "<LI>This folio is already in the category '" & CategoryName & "'."
            Else
                'COULDN'T DO IT
                ErrMsg = ErrMsg & "<LI>Unable to add folio into this category. Please check with you administrator for support."
            End If
        End If
    End Function

    ''' <summary>
    ''' Rewrites the CategoryID of one existing membership row in place. The folio's number of
    ''' category rows stays the same, so no categorisation pass follows.
    ''' </summary>
    Friend Function MoveNuggetCategory(ByVal InfoID As Integer, ByVal OldCategoryID As Integer, ByVal NewCategoryID As Integer, Optional ByRef ErrMsg As String = "") As Boolean
        MoveNuggetCategory = False

        'CHECKPARAMETERS 
        If Not (InfoID > 0 And OldCategoryID > 0 And NewCategoryID > 0 And OldCategoryID <> NewCategoryID) Then Exit Function

        If Not CanAccess(InfoID, KBAPI.SecPermission.Edit) Then
            ErrMsg = ErrMsg & "<LI>I'm sorry, you do not have the necessary permissions to categorize this folio. Please check with your administrator for support."
            Exit Function
        End If

        'LOG CHANGES
        IGWebAppSecure.Main.LogChanges("tblKBNuggetCategory", InfoID & "|" & OldCategoryID, "Update", NewCategoryID)

        ' Only the row matching both InfoID and OldCategoryID changes. If the folio is not in
        ' OldCategoryID, no row matches and the function returns False without a message.
        Dim tempSQL As String = "UPDATE tblKBNuggetCategory SET CategoryID=" & NewCategoryID & " WHERE InfoID=" & InfoID & " AND CategoryID=" & OldCategoryID
        If ExecSQLNonQuery(tempSQL, 240, False, "") > 0 Then
            MoveNuggetCategory = True
        End If
    End Function

    ''' <summary>
    ''' Removes one membership row. If that was the folio's last category, the follow-up call gives
    ''' it the uncategorised row.
    ''' </summary>
    Friend Function DelNuggetFromCategory(ByVal InfoID As Integer, ByVal CategoryID As Integer, Optional ByRef ErrMsg As String = "") As Boolean
        DelNuggetFromCategory = False

        'CHECKPARAMETERS 
        If Not (InfoID > 0 And CategoryID > 0) Then Exit Function

        If Not CanAccess(InfoID, KBAPI.SecPermission.Edit) Then
            ErrMsg = ErrMsg & "<LI>I'm sorry, you do not have the necessary permissions to categorize this folio. Please check with your administrator for support."
            Exit Function
        End If

        'LOG CHANGES
        IGWebAppSecure.Main.LogChanges("tblKBNuggetCategory", InfoID & "|" & CategoryID, "Delete", "")

        Dim tempSQL As String = "DELETE FROM tblKBNuggetCategory WHERE InfoID=" & InfoID & " AND CategoryID=" & CategoryID
        If ExecSQLNonQuery(tempSQL, 240, False, "") > 0 Then
            ' Example: folio 42 is only in category 7. Deleting that row leaves it with none, so
            ' the uncategorised row is inserted.
            EnsureNuggetIsCategorised(InfoID, ErrMsg)
            DelNuggetFromCategory = True
        End If
    End Function

    Friend Function GetNuggetCategories(ByVal InfoID As Integer, ByRef dt As DataTable, Optional ByRef ErrMsg As String = "") As Integer
        ' -1 is kept for invalid input or refused access, so callers can tell these apart from a
        ' query that returns zero rows.
        GetNuggetCategories = -1

        'CHECKPARAMETERS 
        If Not InfoID > 0 Then
            ErrMsg = ErrMsg & "<LI>Unable to find folio."
            Exit Function
        End If

        'CHECK SECURITY (VIEW/EDIT)
        If Not CanAccess(InfoID, KBAPI.SecPermission.View, KBAPI.SecPermission.Edit) Then
            ErrMsg = ErrMsg & "<LI>I'm sorry, you do not have the necessary permissions to view this folio. Please check with your administrator for support."
            Exit Function
        End If

        'GET CATEGORIES
        GetNuggetCategories = ExecSQLDR("SELECT tkbc.CategoryID, tkbc.Name, tkbc.Target, tkbc.OrderNo FROM tblKBNuggetCategory tkbnc INNER JOIN tblKBCategories tkbc ON tkbc.CategoryID = tkbnc.CategoryID WHERE tkbnc.InfoID = " & InfoID & " ORDER BY tkbc.Name", dt, 240, False, "")
    End Function

    Friend Function IsNuggetInCategory(ByVal InfoID As Integer, ByVal CategoryID As Integer, Optional ByRef ErrMsg As String = "") As Boolean
        IsNuggetInCategory = False

        'CHECKPARAMETERS 
        If Not InfoID > 0 Then
            ErrMsg = ErrMsg & "<LI>Unable to find folio."
            Exit Function
        End If

        'CHECK SECURITY (VIEW/EDIT)
        If Not CanAccess(InfoID, KBAPI.SecPermission.View, KBAPI.SecPermission.Edit) Then
            ErrMsg = ErrMsg & "<LI>I'm sorry, you do not have the necessary permissions to view this folio. Please check with your administrator for support."
            Exit Function
        End If

        'GET CATEGORIES
        IsNuggetInCategory = (NZInt(ExecSQLScalar("SELECT CategoryID FROM tblKBNuggetCategory WHERE InfoID = " & InfoID & " AND CategoryID = " & CategoryID, 240, False, ""), 0) > 0)
    End Function

    ''' <summary>
    ''' Sends one T-SQL batch with two branches. If the folio has no membership rows, it inserts the
    ''' UnCategorisedCatID row; otherwise, if the folio has the uncategorised row plus any other
    ''' row, it deletes the uncategorised row. Example: rows {} gives an insert and returns 1, rows
    ''' {UC, 7} gives a delete and returns 1, and rows {7} does nothing and returns 0.
    ''' </summary>
    Friend Function EnsureNuggetIsCategorised(ByVal InfoID As Integer, Optional ByRef ErrMsg As String = "") As Short
        Dim sSQL As String = "IF NOT EXISTS(SELECT TOP 1 NULL FROM tblKBNuggetCategory WHERE InfoID=" & InfoID & ") INSERT INTO tblKBNuggetCategory (CategoryID, InfoID) VALUES (" & UnCategorisedCatID & ", " & InfoID & ") " &
                            "ELSE IF EXISTS(SELECT TOP 1 NULL FROM tblKBNuggetCategory tkbnc1 INNER JOIN tblKBNuggetCategory tkbncUC ON tkbnc1.InfoID = tkbncUC.InfoID AND tkbncUC.CategoryID = " & UnCategorisedCatID & " AND tkbnc1.CategoryID <> " & UnCategorisedCatID & " WHERE tkbnc1.InfoID = " & InfoID & ") DELETE FROM tblKBNuggetCategory WHERE CategoryID = " & UnCategorisedCatID & " AND InfoID = " & InfoID
        ' The affected-row count is narrowed to Short; each branch touches at most the one
        ' uncategorised row per folio.
        Return CShort(ExecSQLNonQuery(sSQL, 240, False, ""))
    End Function

    Friend Function EnsureNuggetsAreCategorised(Optional ByRef ErrMsg As String = "") As Integer
        ' The LEFT OUTER JOIN leaves CategoryID NULL only for folios with no membership row at
        ' all, so each of those gets the uncategorised row. Surplus uncategorised rows on folios
        ' that have other categories are left in place. Returns the number inserted.
        Dim sSQL As String = "INSERT INTO tblKBNuggetCategory (CategoryID, InfoID) SELECT " & UnCategorisedCatID & ", tkbn.InfoID FROM tblKBNuggets tkbn LEFT OUTER JOIN tblKBNuggetCategory tkbc ON tkbn.InfoID = tkbc.InfoID WHERE tkbc.CategoryID IS NULL"
        Return ExecSQLNonQuery(sSQL, 240, False, "")
    End Function

    ''' -----------------------------------------------------------------------------
    ''' <param name="CategoryID">What folios should be returned</param>
    ''' -----------------------------------------------------------------------------
    Friend Function GetNuggetsInCategory(ByVal CategoryID As Integer, ByRef dt As DataTable, Optional ByRef ErrMsg As String = "") As Integer
        ' Administrators see every folio in the category. For others, the session's
        ' RecipientString is inserted as a WHERE condition on tblKBNuggetSecurity, keeping only
        ' folios with a matching security row.
        Return ExecSQLDR("SELECT tkbn.InfoID, tkbn.Title FROM tblKBNuggetCategory tkbnc INNER JOIN tblKBNuggets tkbn ON tkbn.InfoID = tkbnc.InfoID WHERE tkbnc.CategoryID = " & CategoryID & IIf(IsNuggetAdmin, "", " AND tkbn.InfoID IN (SELECT InfoID FROM tblKBNuggetSecurity WHERE " & HttpContext.Current.Session("RecipientString") & ")"), dt, 240, False, "")
    End Function

    ''' -----------------------------------------------------------------------------
    ''' <param name="SearchID">A unique identifier to identify this search.</param>
    ''' <param name="CategoryID">What folios should be returned</param>
    ''' -----------------------------------------------------------------------------
    Friend Function PopulateNuggetsInCategoryInto(ByVal SearchID As Integer, ByVal CategoryID As Integer, ByVal PopulateTableName As String) As Integer
        ' Inserts (SearchID, InfoID) pairs into the table named by the caller, whose columns must
        ' accept that order. The security filter applies even for administrators. Because the join
        ' is on tblKBNuggetSecurity, a folio with several matching security rows is inserted once
        ' per match.
        Return ExecSQLNonQuery("INSERT INTO " & PopulateTableName & " SELECT " & SearchID & ", tkbn.InfoID FROM tblKBNuggets tkbn INNER JOIN tblKBNuggetSecurity tkbns ON tkbn.InfoID = tkbns.InfoID INNER JOIN tblKBNuggetCategory tkbnc ON tkbnc.InfoID = tkbn.InfoID WHERE tkbnc.CategoryID = " & CategoryID & " AND " & HttpContext.Current.Session("RecipientString"), 240, False, "")
    End Function

    ''' -----------------------------------------------------------------------------
    ''' <param name="SearchID">A unique identifier to identify this search</param>
    ''' <param name="SearchFor">What should this category represent : "Title", "Keywords"</param>
    ''' -----------------------------------------------------------------------------
    Friend Function PopulateNuggetsFoundInto(ByVal SearchID As Integer, ByVal SearchFor As String, ByVal PopulateTableName As String) As Integer
        Return 0
    End Function
#End Region

#Region "Template Categories"
    ''' <summary>
    ''' Mirrors the folio version, but the TemplateID is a string quoted with SQLQuotes as DBStringN
    ''' and messages come from modKBErrs.GetTemplateErrMsg. No categorisation pass follows for
    ''' templates.
    ''' </summary>
    Friend Function AddTemplateToCategory(ByVal TemplateID As String, ByVal CategoryID As Integer, Optional ByRef ErrMsg As String = "") As Boolean
        AddTemplateToCategory = False

        'CHECKPARAMETERS 
        If Not (Len(TemplateID) > 0 And CategoryID > 0) Then
            ErrMsg = ErrMsg & modKBErrs.GetTemplateErrMsg(modKBErrs.TemplateErrs.DoesNotExist, Nothing, True)
            Exit Function
        End If

        ' Template category changes are limited to administrators; no per-template permission is
        ' consulted.
        If Not IsNuggetAdmin() Then
            ErrMsg = ErrMsg & modKBErrs.GetTemplateErrMsg(modKBErrs.TemplateErrs.NoAccess, Nothing, True)
            Exit Function
        End If

        'LOG CHANGES
        IGWebAppSecure.Main.LogChanges("tblKBTemplateCategory", TemplateID & "|" & CategoryID, "Insert", "")

        'INSERT RECORD
        Dim CategoryName As String
        ' Same pattern as for folios: try the insert, and only on zero affected rows check whether
        ' the template was already in the category.
        If ExecSQLNonQuery("INSERT INTO tblKBTemplateCategory (TemplateID, CategoryID) VALUES (" & SQLQuotes(TemplateID, DBType.DBStringN) & ", " & CategoryID & ")", 240, False, "") > 0 Then
            AddTemplateToCategory = True
        Else
            If IsTemplateInCategory(TemplateID, CategoryID, ErrMsg) Then
                CategoryName = String.Empty
                Call GetCategory2(CategoryID, CategoryName, "", 0, 0, 0, 0, "")
                ' The category name is passed in an array as the argument used to build the
                ' CategoryAlreadyExists message.
                ErrMsg = ErrMsg & modKBErrs.GetTemplateErrMsg(modKBErrs.TemplateErrs.CategoryAlreadyExists, {CategoryName}, True)
            Else
                'COULDN'T DO IT
                ErrMsg = ErrMsg & modKBErrs.GetTemplateErrMsg(modKBErrs.TemplateErrs.CategoryAddFail, Nothing, True)
            End If
        End If
    End Function

    Friend Function MoveTemplateCategory(ByVal TemplateID As String, ByVal OldCategoryID As Integer, ByVal NewCategoryID As Integer, Optional ByRef ErrMsg As String = "") As Boolean
        MoveTemplateCategory = False

        'CHECKPARAMETERS 
        If Not (Len(TemplateID) > 0 And OldCategoryID > 0 And NewCategoryID > 0 And OldCategoryID <> NewCategoryID) Then
            ErrMsg = ErrMsg & modKBErrs.GetTemplateErrMsg(modKBErrs.TemplateErrs.DoesNotExist, Nothing, True)
            Exit Function
        End If

        If Not IsNuggetAdmin() Then
            ErrMsg = ErrMsg & modKBErrs.GetTemplateErrMsg(modKBErrs.TemplateErrs.NoAccess, Nothing, True)
            Exit Function
        End If

        'LOG CHANGES
        IGWebAppSecure.Main.LogChanges("tblKBTemplateCategory", TemplateID & "|" & OldCategoryID, "Update", NewCategoryID)

        ' Only the row with both this TemplateID and OldCategoryID is moved; if there is none, the
        ' function returns False without a message.
        Dim tempSQL As String = "UPDATE tblKBTemplateCategory SET CategoryID=" & NewCategoryID & " WHERE TemplateID=" & SQLQuotes(TemplateID, DBType.DBStringN) & " AND CategoryID=" & OldCategoryID
        If ExecSQLNonQuery(tempSQL, 240, False, "") > 0 Then
            MoveTemplateCategory = True
        End If
    End Function

    Friend Function DelTemplateFromCategory(ByVal TemplateID As String, ByVal CategoryID As Integer, Optional ByRef ErrMsg As String = "") As Boolean
        DelTemplateFromCategory = False

        'CHECKPARAMETERS 
        If Not (Len(TemplateID) > 0 And CategoryID > 0) Then
            ErrMsg = ErrMsg & modKBErrs.GetTemplateErrMsg(modKBErrs.TemplateErrs.DoesNotExist, Nothing, True)
            Exit Function
        End If

        If Not IsNuggetAdmin() Then
            ErrMsg = ErrMsg & modKBErrs.GetTemplateErrMsg(modKBErrs.TemplateErrs.NoAccess, Nothing, True)
            Exit Function
        End If

        'LOG CHANGES
        IGWebAppSecure.Main.LogChanges("tblKBTemplateCategory", TemplateID & "|" & CategoryID, "Delete", "")

        ' A zero affected-row count, for example when the template was not in the category,
        ' returns False without a message.
        Dim tempSQL As String = "DELETE FROM tblKBTemplateCategory WHERE TemplateID=" & SQLQuotes(TemplateID, DBType.DBStringN) & " AND CategoryID=" & CategoryID
        If ExecSQLNonQuery(tempSQL, 240, False, "") > 0 Then
            DelTemplateFromCategory = True
        End If
    End Function

    Friend Function GetTemplateCategories(ByVal TemplateID As String, ByRef dt As DataTable, Optional ByRef ErrMsg As String = "") As Integer
        ' -1 marks invalid input or a non-administrator, as in GetNuggetCategories.
        GetTemplateCategories = -1

        'CHECKPARAMETERS 
        If Not Len(TemplateID) > 0 Then
            ErrMsg = ErrMsg & modKBErrs.GetTemplateErrMsg(modKBErrs.TemplateErrs.DoesNotExist, Nothing, True)
            Exit Function
        End If

        If Not IsNuggetAdmin() Then
            ErrMsg = ErrMsg & modKBErrs.GetTemplateErrMsg(modKBErrs.TemplateErrs.NoAccess, Nothing, True)
            Exit Function
        End If

        'GET CATEGORIES
        GetTemplateCategories = ExecSQLDR("SELECT tkbc.CategoryID, tkbc.Name, tkbc.Target, tkbc.OrderNo FROM tblKBTemplateCategory tkbtc INNER JOIN tblKBCategories tkbc ON tkbc.CategoryID = tkbtc.CategoryID WHERE tkbtc.TemplateID = " & modData.SQLQuotes(TemplateID, DBType.DBStringN) & " ORDER BY tkbc.Name", dt, 240, False, "")
    End Function

    Friend Function IsTemplateInCategory(ByVal TemplateID As String, ByVal CategoryID As Integer, Optional ByRef ErrMsg As String = "") As Boolean
        IsTemplateInCategory = False

        'CHECKPARAMETERS 
        If Not Len(TemplateID) > 0 Then
            ErrMsg = ErrMsg & modKBErrs.GetTemplateErrMsg(modKBErrs.TemplateErrs.DoesNotExist, Nothing, True)
            Exit Function
        End If

        If Not IsNuggetAdmin() Then
            ErrMsg = ErrMsg & modKBErrs.GetTemplateErrMsg(modKBErrs.TemplateErrs.NoAccess, Nothing, True)
            Exit Function
        End If

        'GET CATEGORIES
        IsTemplateInCategory = (NZInt(ExecSQLScalar("SELECT CategoryID FROM tblKBTemplateCategory WHERE TemplateID = " & modData.SQLQuotes(TemplateID, DBType.DBStringN) & " AND CategoryID = " & CategoryID, 240, False, ""), 0) > 0)
    End Function
#End Region

#Region "View Templates"
    ''' <summary>
    ''' The file is registered first through AddKBFile so that its FileID can be stored in the new
    ''' row. The Security column starts as '{Everyone}'.
    ''' </summary>
    Friend Function AddViewTemplate(ByVal ViewTemplateID As String, ByVal TempPath As String, ByVal Filename As String, ByRef ErrMsg As String) As Boolean
        Dim FileID As Integer
        AddViewTemplate = False

        FileID = modFileMgmt.AddKBFile(TempPath, Filename, ErrMsg)

        ' Fewer than one affected row is treated as failure, and the message is appended to
        ' ErrMsg.
        If ExecSQLNonQuery("INSERT INTO tblKBViewTemplates (ViewTemplateID, FileID, Security) VALUES (" & modData.SQLQuotes(ViewTemplateID, DBType.DBStringN) & "," & FileID & ", '{Everyone}')", 240, False, "") < 1 Then
            ErrMsg = ErrMsg & "<LI>I'm sorry, the layout template file was unable to be saved. Please check with your administrator for support."
        Else
            AddViewTemplate = True
        End If
    End Function

    Friend Function GetViewTemplate(ByVal ViewTemplateID As String, ByRef dt As DataTable, ByRef ErrMsg As String) As Boolean
        GetViewTemplate = False
        If Not IsNuggetAdmin() Then
            ErrMsg = ErrMsg & modKBErrs.GetViewTemplateErrMsg(modKBErrs.ViewTemplateErrs.NoAccess, True)
            Exit Function
        End If

        ' TOP 1 caps the result, so True means exactly one matching view template was read into
        ' dt.
        GetViewTemplate = ExecSQLDR("SELECT TOP 1 ViewTemplateID, FileID, Security FROM tblKBViewTemplates WHERE ViewTemplateID = " & modData.SQLQuotes(ViewTemplateID, DBType.DBStringN), dt, 240, False, "") = 1
    End Function

    Friend Function GetViewTemplates(ByRef dt As DataTable, ByRef ErrMsg As String) As Boolean
        ' True when at least one view template row is returned, ordered by ViewTemplateID; ErrMsg
        ' is not written.
        GetViewTemplates = ExecSQLDR("SELECT ViewTemplateID, FileID FROM tblKBViewTemplates ORDER BY ViewTemplateID", dt, 240, False, "") > 0
    End Function

    Friend Function ChkViewTemplateExists(ByVal ViewTemplateID As String) As Boolean
        ' A template counts as existing when its FileID converts to a positive integer; no row
        ' falls back to 0 and gives False.
        ChkViewTemplateExists = (NZInt(ExecSQLScalar("SELECT FileID FROM tblKBViewTemplates WHERE ViewTemplateID = " & modData.SQLQuotes(ViewTemplateID, DBType.DBStringN), 240, False, ""), 0) > 0)
    End Function
#End Region

#Region "File Upload"
    ''' <summary>
    ''' Saves every uploaded file with a non-empty name into TempFileDir under its bare file name.
    ''' The return value and the ByRef FileName reflect the last file saved, e.g. uploads a.doc then
    ''' b.pdf return TempFileDir\b.pdf.
    ''' </summary>
    Friend Function UploadFile(ByVal fileUploaderCtrl As RadUpload, Optional ByRef FileName As String = "") As String
        Dim nFile As Integer
        UploadFile = ""
        If fileUploaderCtrl.UploadedFiles.Count > 0 Then
            Try
                For nFile = 0 To fileUploaderCtrl.UploadedFiles.Count - 1
                    If Not fileUploaderCtrl.UploadedFiles.Item(nFile).FileName = "" Then
                        ' GetFileName strips any directory part the client sent, so only the file
                        ' name is joined to TempFileDir.
                        FileName = System.IO.Path.GetFileName(fileUploaderCtrl.UploadedFiles.Item(nFile).FileName)
                        UploadFile = TempFileDir & "\" & FileName
                        fileUploaderCtrl.UploadedFiles.Item(nFile).SaveAs(UploadFile)
                    End If
                Next
            Catch ex As Exception
                ' The first failed save ends the loop, the remaining files are skipped and "" is
                ' returned.
                UploadFile = ""
                ModuleLog("modKBCore » UploadFile » ex.Message » " & ex.Message, modLogging.SeverityLvl.ErrorNotify, False, False)
            End Try
        Else
            ' An empty control is logged and "" is returned.
            ModuleLog("modKBCore » UploadFile » fileUploaderCtrl.UploadedFiles.Count <= 0", modLogging.SeverityLvl.ErrorNotify, False, False)
        End If
    End Function

    ''' <summary>
    ''' For each non-empty upload, saves it to TempFileDir and passes the saved path to
    ''' AddNuggetFile. Only the last call's result is returned, and -1 if no file was processed.
    ''' With no Try block here, a failed save propagates to the caller.
    ''' </summary>
    Friend Function UploadNuggetFile(ByVal fileUploaderCtrl As RadUpload, ByVal InfoID As Integer, ByVal Version As String, ByVal Details As String, Optional ByVal PageOrder As Integer = -1, Optional ByVal PageName As String = Nothing, Optional ByVal FileType As Integer = -1, Optional ByRef ErrMsgs As String = "") As Integer
        UploadNuggetFile = -1

        If fileUploaderCtrl.UploadedFiles.Count > 0 Then
            For i As Integer = 0 To fileUploaderCtrl.UploadedFiles.Count - 1
                If Not fileUploaderCtrl.UploadedFiles.Item(i).FileName = "" Then
                    Dim TempPath As String = String.Empty
                    Dim Filename As String = String.Empty
                    Filename = System.IO.Path.GetFileName(fileUploaderCtrl.UploadedFiles(i).FileName)
                    TempPath = TempFileDir & "\" & Filename
                    fileUploaderCtrl.UploadedFiles.Item(i).SaveAs(TempPath)

                    UploadNuggetFile = AddNuggetFile(InfoID, Version, Filename, TempPath, Details, PageOrder, PageName, FileType, ErrMsgs)
                End If
            Next
        End If
    End Function

    ''' <summary>
    ''' Same loop as UploadNuggetFile, but each file goes to AddNuggetFileNoDuplicateCheck instead
    ''' of AddNuggetFile.
    ''' </summary>
    Friend Function UploadNuggetFileNoDuplicateCheck(ByVal fileUploaderCtrl As RadUpload, ByVal InfoID As Integer, ByVal Version As String, ByVal Details As String, Optional ByVal PageOrder As Integer = -1, Optional ByVal PageName As String = Nothing, Optional ByVal FileType As Integer = -1, Optional ByRef ErrMsgs As String = "") As Integer
        UploadNuggetFileNoDuplicateCheck = -1

        If fileUploaderCtrl.UploadedFiles.Count > 0 Then
            For i As Integer = 0 To fileUploaderCtrl.UploadedFiles.Count - 1
                If Not fileUploaderCtrl.UploadedFiles.Item(i).FileName = "" Then
                    Dim TempPath As String = String.Empty
                    Dim Filename As String = String.Empty
                    Filename = System.IO.Path.GetFileName(fileUploaderCtrl.UploadedFiles(i).FileName)
                    TempPath = TempFileDir & "\" & Filename
                    fileUploaderCtrl.UploadedFiles.Item(i).SaveAs(TempPath)

                    UploadNuggetFileNoDuplicateCheck = AddNuggetFileNoDuplicateCheck(InfoID, Version, Filename, TempPath, Details, PageOrder, PageName, FileType, ErrMsgs)
                End If
            Next
        End If
    End Function

    ''' <summary>
    ''' Overload for a file already on disk. Nothing is copied to TempFileDir; the given path goes
    ''' straight to AddNuggetFile, and the file name is taken from it. An empty path returns -1.
    ''' </summary>
    Friend Function UploadNuggetFile(ByVal FilePath As String, ByVal InfoID As Integer, ByVal Version As String, ByVal Details As String, Optional ByVal PageOrder As Integer = -1, Optional ByVal PageName As String = Nothing, Optional ByVal FileType As Integer = -1, Optional ByRef ErrMsgs As String = "") As Integer
        UploadNuggetFile = -1
        If Len(FilePath) > 0 Then
            Dim Filename As String = String.Empty
            Filename = System.IO.Path.GetFileName(FilePath)
            UploadNuggetFile = AddNuggetFile(InfoID, Version, Filename, FilePath, Details, PageOrder, PageName, FileType, ErrMsgs)
        End If
    End Function
#End Region
#End Region
End Module
