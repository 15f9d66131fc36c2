Imports System.Data.SqlClient
Imports System.Web
Imports UP = UltimatePanel
Imports IGWebAppSecure


Partial Module modKBCore

#Region "Template Management"
    Friend Function DelTemplateFile(ByVal TemplateID As String, ByVal FileID As Integer, Optional ByRef ErrMsg As String = "") As Boolean
        Dim SQL As String
        Dim UpFileName As String
        Dim RetVal As Boolean = False

        If Not IsNuggetAdmin() Then
            ErrMsg &= modKBErrs.GetTemplateErrMsg(modKBErrs.TemplateErrs.NoAccess)

        Else
            SQL = "DELETE FROM tblKBTemplateFiles WHERE TemplateID=" & SQLQuotes(TemplateID, DBType.DBStringN) & " AND FileID=" & FileID
            If ExecSQLNonQuery(SQL) > 0 Then
                RetVal = True
                IGWebAppSecure.Main.LogChanges("tblKBTemplateFiles", TemplateID & "|" & FileID, "Delete")

                ' If this file is no longer linked to any template, remove its upload record as well
                '-----------------------------------------------------------------------------------
                SQL = "SELECT Count(FileID) AS FileCnt FROM tblKBTemplateFiles WHERE FileID=" & FileID
                ' The link row is deleted first, so a count of zero means no template uses the
                ' file any more. Only then is the upload record removed. The return value reflects
                ' only the link delete.
                If NZInt(ExecSQLScalar(SQL)) = 0 Then
                    SQL = "SELECT FilePath FROM tblKBUploadFiles WHERE FileID=" & FileID
                    UpFileName = NZStr(ExecSQLScalar(SQL))

                    SQL = "DELETE FROM tblKBUploadFiles WHERE FileID=" & FileID
                    ExecSQLNonQuery(SQL)
                    IGWebAppSecure.Main.LogChanges("tblKBUploadFiles", FileID, "Delete")

                End If
            End If
        End If

        Return RetVal

    End Function

    ' Fills a DataTable with the files of a template
    ' -----------------------------------------------
    Friend Function GetTemplateFilesDT(ByVal TemplateID As String, ByRef dt As DataTable, Optional ByVal IncludeSupportingFiles As Boolean = False, Optional ByVal FilterByExtensions As String = "", Optional ByRef ErrMsg As String = "") As Integer
        Dim SQL As String
        Dim RowCnt As Integer = -1

        ' Returns -1 for an empty TemplateID and for a caller without access, so -1 is distinct
        ' from an empty result.
        If Len(TemplateID) < 1 Then Return RowCnt

        If Not IsNuggetAdmin() Then
            ErrMsg &= modKBErrs.GetTemplateErrMsg(modKBErrs.TemplateErrs.NoAccess)
            Return RowCnt
        End If

        ' The TemplateID is returned as a literal column so every row carries it. Supporting files
        ' are excluded unless asked for, and rows are ordered by page order, then file name.
        SQL = "SELECT " & SQLQuotes(TemplateID, DBType.DBStringN) & " AS TemplateID, tkbuf.FileID, tkbuf.FileName, tkbuf.FilePath, tkbuf.FileStatus, tkbtf.Details," & _
            " tkbtf.PageOrder, tkbtf.PageName, tkbuf.FileInfo, tkbtf.FileType, tkbuf.UploadedBy, tkbuf.ULDate, ISNULL(vkbsl.DispName,'') AS DispName" & _
            " FROM tblKBTemplateFiles tkbtf INNER JOIN tblKBUploadFiles tkbuf ON tkbtf.FileID = tkbuf.FileID LEFT OUTER JOIN vwKBSecLogins vkbsl ON vkbsl.LoginID = tkbuf.UploadedBy" & _
            " WHERE tkbtf.TemplateID = " & SQLQuotes(TemplateID, DBType.DBStringN) & _
            IIf(IncludeSupportingFiles, "", " AND tkbtf.FileType = 1") & _
            GenFileExtnSQL("tkbuf.FileName", FilterByExtensions) & _
            " ORDER BY tkbtf.PageOrder, tkbuf.FileName"

        RowCnt = ExecSQLDR(SQL, dt)

        Return RowCnt

    End Function
    Friend Function GetTemplateFileDT(ByVal TemplateID As String, ByVal Version As String, ByVal FilterForSingleFileID As Integer, ByRef dt As DataTable, Optional ByRef ErrMsg As String = "") As Integer
        Dim SQL As String
        Dim RowCnt As Integer = 0

        ' Both an empty TemplateID and a caller without access return 0.
        If Len(TemplateID) < 1 Then Return RowCnt

        If Not IsNuggetAdmin() Then
            ErrMsg &= modKBErrs.GetTemplateErrMsg(modKBErrs.TemplateErrs.NoAccess)
            Exit Function
        End If

        SQL = "SELECT TOP 1 " & SQLQuotes(TemplateID, DBType.DBStringN) & " AS TemplateID, tkbuf.FileID, tkbuf.FileName, tkbuf.FilePath, tkbuf.FileStatus, tkbtf.Details," & _
            " tkbtf.PageOrder, tkbtf.PageName, tkbuf.FileInfo, tkbtf.FileType, tkbuf.UploadedBy, tkbuf.ULDate, ISNULL(vkbsl.DispName,'') AS DispName" & _
            " FROM tblKBTemplateFiles tkbtf INNER JOIN tblKBUploadFiles tkbuf ON tkbtf.FileID = tkbuf.FileID LEFT OUTER JOIN vwKBSecLogins vkbsl ON vkbsl.LoginID = tkbuf.UploadedBy" & _
            " WHERE tkbtf.TemplateID = " & SQLQuotes(TemplateID, DBType.DBStringN) & _
            " AND tkbuf.FileID = " & FilterForSingleFileID

        ' TOP 1 caps the result at one row, so any match returns 1. No match is logged with its
        ' SQL and reported through ErrMsg.
        If ExecSQLDR(SQL, dt) = 1 Then
            RowCnt = 1
        Else
            ModuleLog("GetTemplateFileDT unable to find file err, SQL:" & SQL, SeverityLvl.ErrorNotify)
            ErrMsg &= "<LI>Unable to find file. The file may not be attached or no longer exists. If this persists, please check with your administrator for support."
        End If

        Return RowCnt

    End Function

    Friend Function GetTemplateDefaultPage(ByVal TemplateID As String, ByRef dt As DataTable) As Boolean
        Dim SQL As String

        ' The default page is the FileType 0 file with PageOrder 1.
        SQL = "SELECT TOP 1 FileID, PageName FROM tblKBTemplateFiles WHERE FileType = 0 AND PageOrder = 1 AND TemplateID = " & SQLQuotes(TemplateID, DBType.DBStringN)

        Return ExecSQLDR(SQL, dt) > 0

    End Function

    ''' <summary>
    ''' Add field name
    ''' </summary>
    Friend Function AddFieldName(ByVal FieldName As String, ByVal FieldType As Short, Optional ByRef ErrMsg As String = "") As Boolean
        Dim SQL As String
        Dim RowsAffect As Integer
        Dim RetVal As Boolean = False

        FieldName = Trim(FieldName)
        If Len(FieldName) < 1 Then
            ErrMsg &= "<LI>FieldName too short"

        ElseIf Not ChkFieldNameExists(FieldName) Then
            ' The name is trimmed before both the empty check and the duplicate check. A name that
            ' differs only by surrounding spaces is therefore treated as a duplicate.
            SQL = "INSERT INTO tblKBFieldNames (FieldName, FieldType)" & _
                            " VALUES (" & _
                            SQLQuotes(FieldName, DBType.DBStringN) & ", " & _
                            SQLQuotes(FieldType, DBType.DBStringN) & ")"
            RowsAffect = ExecSQLNonQuery(SQL)

            RetVal = RowsAffect > 0
        Else
            ErrMsg &= "<LI>There is already an existing field with the same name. Please select the field from the list of existing fields."
        End If

        Return RetVal

    End Function

    ''' <summary>
    ''' Check if FieldName exists
    ''' </summary>
    Friend Function ChkFieldNameExists(ByVal FieldName As String) As Boolean
        Dim RetVal As Boolean = False

        Dim SQL As String

        ' COUNT always returns exactly one row, so the scalar is the number of matches, and any
        ' value above 0 means the name exists.
        SQL = "SELECT TOP 1 COUNT(FieldName) as TempCnt FROM tblKBFieldNames" & _
                " WHERE FieldName = " & SQLQuotes(FieldName, DBType.DBStringN)

        If ExecSQLScalar(SQL) > 0 Then
            RetVal = True
        End If

        Return RetVal

    End Function

    ''' <summary>
    ''' Return the description (name) of the particular type
    ''' </summary>
    Friend Function GetFileTypeDesc(ByVal FileType As Short) As String
        Dim SQL As String

        SQL = "SELECT [Description] FROM tblKBLookup WHERE LookupKey = " & SQLQuotes(FileType, DBType.DBStringN) & " AND LookupCat = 'FieldDataType'"

        Return ExecSQLScalar(SQL)

    End Function

#End Region

#Region "Category Functions"
    Friend Function AddCategory2(ByVal Name As String, ByVal Target As String, ByVal OrderNo As Integer, Optional ByVal ParentCategoryID As Integer = 0, Optional ByVal Flag As Integer = 0, Optional ByRef ErrMsg As String = "") As Integer
        Dim SQL As String
        Dim RowsAffect As Integer = 0
        Dim ParentCategoryDepth As Integer = 0

        If ParentCategoryID > 0 Then
            SQL = "SELECT CategoryDepth FROM tblKBCategories WHERE CategoryID=" & ParentCategoryID
            ' A missing parent reads as -1 and aborts with 0. Top-level categories (parent 0) are
            ' stored at depth 0, and children at the parent's depth plus 1.
            ParentCategoryDepth = NZInt(ExecSQLScalar(SQL), -1)
            If ParentCategoryDepth < 0 Then
                ErrMsg &= "<LI>Could not create Category as specified Parent Category does not exist. Please check with your administrator for support."
                Exit Function
            Else
                ParentCategoryDepth += 1
            End If
        End If

        ' Returns the value from ExecSQLNonQuery. Callers get 0 when the parent is missing and a
        ' value of 0 or less when nothing was inserted.
        SQL = "INSERT INTO tblKBCategories (Name, Target, OrderNo, ParentCategoryID, CategoryDepth, Flag)" &
                        " VALUES (" &
                        SQLQuotes(Name, DBType.DBStringN) & ", " &
                        SQLQuotes(Target, DBType.DBStringN) & ", " &
                        OrderNo & ", " &
                        ParentCategoryID & ", " &
                        ParentCategoryDepth & ", " &
                        Flag & _
                        "); SELECT SCOPE_IDENTITY() AS CategoryID"
        RowsAffect = ExecSQLNonQuery(SQL)
        If RowsAffect <= 0 Then
            ErrMsg &= "<LI>I'm sorry, an unexpected error occurred during Category creation. If this occurs again, please feedback to your administrator for support."
        Else
            IGWebAppSecure.Main.LogChanges("tblKBCategories", RowsAffect & "|" & Name, "Insert")
        End If

        Return RowsAffect

    End Function

    Friend Function UpdCategory2(ByVal CategoryID As Integer, ByVal Name As String, ByVal Target As String, ByVal OrderNo As Integer, Optional ByVal Flag As Integer = -1, Optional ByRef ErrMsg As String = "") As Boolean
        ' Update the main properties of a category
        '-----------------------------------------
        Dim SQL, SQLUpd As String
        Dim RowsAffect As Integer
        Dim RetVal As Boolean = False

        SQLUpd = String.Empty
        ' An ID of 0 or less returns False without running anything.
        If CategoryID > 0 Then
            ' The Uncategorised category keeps its name, but its target, order and flag can still
            ' change.
            If CategoryID <> UnCategorisedCatID Then    ' Can't update Uncategorised name
                AddUpdField(SQLUpd, Name, "Name", DBType.DBStringN)
            End If
            AddUpdField(SQLUpd, Target, "Target", DBType.DBStringN)
            AddUpdField(SQLUpd, OrderNo, "OrderNo", DBType.DBNumeric)
            AddUpdField(SQLUpd, Flag, "Flag", DBType.DBNumeric)

            SQL = "UPDATE tblKBCategories SET " & SQLUpd & " WHERE CategoryID=" & CategoryID
            RowsAffect = ExecSQLNonQuery(SQL)

            If RowsAffect > 0 Then
                RetVal = True
                IGWebAppSecure.Main.LogChanges("tblKBCategories", CategoryID, "Update")
            End If
        End If

        Return RetVal

    End Function

    Friend Function DelCategory(ByVal CategoryID As Integer, Optional ByVal CascadeDel As Boolean = False, Optional ByRef ErrMsg As String = "") As Boolean
        Dim SQL As String
        Dim RowsAffect As Integer
        Dim RetVal As Boolean = False

        Dim drSub As DataRow
        Dim dt As DataTable = Nothing
        If CategoryID > 0 Then
            If CategoryID = UnCategorisedCatID Then ' Cant delete the uncategorised ID
                ErrMsg &= "<LI>The 'Uncategorised' category cannot be deleted."
                Exit Function
            End If

            If CascadeDel Then
                ' First get any subfolders and recursively call this function
                '-------------------------------------------------------------
                SQL = "SELECT CategoryID FROM tblKBCategories WHERE ParentCategoryID=" & CategoryID
                RowsAffect = ExecSQLDR(SQL, dt)
                If RowsAffect > 0 Then
                    For Each drSub In dt.Rows
                        ' Children are deleted depth-first before this category. If any child
                        ' fails, the loop stops and returns False, leaving this category and its
                        ' remaining children in place. Each recursive call repeats the
                        ' Uncategorised check, so a subtree containing it stops with that error.
                        If Not DelCategory(drSub("CategoryID"), True, ErrMsg) Then Exit Function
                    Next
                End If


                ' Nugget links are removed only on a cascade delete, and before the category row.
                ' A plain delete leaves child categories and nugget links untouched.
                SQL = "DELETE FROM tblKBNuggetCategory WHERE CategoryID=" & CategoryID
                RowsAffect = ExecSQLNonQuery(SQL)
                If RowsAffect > 0 Then
                    IGWebAppSecure.Main.LogChanges("tblKBNuggetCategory", CategoryID, "Deletes")
                End If

            End If

            ' EnsureNuggetsAreCategorised runs after every delete attempt, even when no row was
            ' removed. On a cascade it runs once per category in the subtree.
            SQL = "DELETE FROM tblKBCategories WHERE CategoryID=" & CategoryID
            RowsAffect = ExecSQLNonQuery(SQL)
            If RowsAffect > 0 Then
                RetVal = True
                IGWebAppSecure.Main.LogChanges("tblKBCategories", CategoryID, "Delete")
            End If

            'Finally, calling the EnsureNuggetsAreCategorised sub is to ensure that every nugget in the system is assigned to a category - either the 
            'one it currently is or if that category no longer exists to the uncategorised category. 
            EnsureNuggetsAreCategorised(ErrMsg)

            dt = Nothing
            drSub = Nothing
        End If

        Return RetVal

    End Function

    ' Returns name, target and depth... as well as the basic properties
    '------------------------------------------------------------------
    Friend Function GetCategory2(ByVal CategoryID As Integer, ByRef Name As String, ByRef Target As String, ByRef OrderNo As Integer, Optional ByRef ParentCategoryID As Integer = 0, Optional ByRef CategoryDepth As Integer = 0, Optional ByRef Flag As Integer = 0, Optional ByRef ErrMsg As String = "") As Boolean
        Dim SQL As String
        Dim dt As DataTable
        Dim RowsAffect As Integer
        Dim RetVal As Boolean = False

        SQL = "SELECT Name, Target, OrderNo, ParentCategoryID, CategoryDepth, Flag FROM tblKBCategories WHERE CategoryID = " & CategoryID
        dt = Nothing
        RowsAffect = ExecSQLDR(SQL, dt)
        ' The ByRef outputs are set only when the row is found. Otherwise they keep the caller's
        ' values.
        If RowsAffect > 0 Then
            Name = NZStr(dt.Rows(0)("Name"))
            Target = NZStr(dt.Rows(0)("Target"))
            OrderNo = NZInt(dt.Rows(0)("OrderNo"))
            ParentCategoryID = NZInt(dt.Rows(0)("ParentCategoryID"))
            CategoryDepth = NZInt(dt.Rows(0)("CategoryDepth"))
            Flag = NZInt(dt.Rows(0)("Flag"))
            RetVal = True

        Else
            ErrMsg &= "<LI>I'm sorry, an unexpected error occurred during Category creation. If this occurs again, please feedback to your administrator for support."
            IGWebAppSecure.Main.LogChanges("tblKBCategories", SQL, "SELECT")
        End If

        Return RetVal

    End Function

    ' Returns TRUE/FALSE
    ' Moves the category under the new parent
    ' New parent ID should be 0 for none.
    '-------------------------------------------------------------------------------------------------------------
    Friend Function MoveCategory(ByVal CategoryID As Integer, ByVal NewParentCategoryID As Integer, Optional ByRef ErrMsg As String = "") As Boolean
        Dim SQL As String
        Dim dt As DataTable
        Dim RowsAffect As Integer
        Dim OrigCategoryDepth, NewCategoryDepth As Integer
        Dim RetVal As Boolean = False

        ' Any other ID combination returns False without adding to ErrMsg.
        If CategoryID > 0 And NewParentCategoryID >= 0 Then
            ' Cannot move into itself
            '------------------------
            If CategoryID = NewParentCategoryID Then
                ErrMsg &= "<LI>Could not move Category as the specified Parent Category is itself."
                Exit Function
            End If

            'Check to see if new parent category isn't a subcategory of the category being moved.
            Dim DOS As Integer

            ' Blocks moving a category under one of its own descendants, which would cut that
            ' branch off from the root. A parent ID of 0 has depth -1 and so never counts as a
            ' subcategory.
            If IsSubCategory(CategoryID, NewParentCategoryID, DOS) Then
                ErrMsg &= "<LI>Could not move Category as the specified Parent Category is one of its subcategories."
                Exit Function
            End If

            ' Figure out the depth of the old and new category (the new could be = to the old)
            '----------------------------------------------------------------------------------
            SQL = "SELECT CategoryDepth FROM tblKBCategories WHERE CategoryID=" & CategoryID
            OrigCategoryDepth = NZInt(ExecSQLScalar(SQL), -1)

            SQL = "SELECT CategoryDepth FROM tblKBCategories WHERE CategoryID=" & NewParentCategoryID
            NewCategoryDepth = NZInt(ExecSQLScalar(SQL), -1)

            ' Cannot move into a category that doesn't exist. And the original category has to exist.
            '-----------------------------------------------------------------------------------------
            If OrigCategoryDepth < 0 Then
                ErrMsg &= "<LI>Could not move Category as it does not exist. Please check with your administrator for support."
                Exit Function
            ElseIf NewCategoryDepth < 0 And NewParentCategoryID <> 0 Then
                ErrMsg &= "<LI>Could not move Category as specified Parent Category does not exist. Please check with your administrator for support."
                Exit Function
            End If
            ' Moving to the top level gives depth 0. Otherwise the depth is one more than the new
            ' parent's. Example: a new parent at depth 2 puts the category at 3, its children at 4
            ' and grandchildren at 5.
            If NewParentCategoryID = 0 Then
                NewCategoryDepth = 0
            Else
                NewCategoryDepth += 1
            End If

            SQL = "UPDATE tblKBCategories SET ParentCategoryID=" & NewParentCategoryID & ", CategoryDepth=" & NewCategoryDepth & " WHERE CategoryID=" & CategoryID
            RowsAffect = ExecSQLNonQuery(SQL)
            If RowsAffect > 0 Then
                RetVal = True

                ' Update the category flag to be consistent with the parent.
                '-----------------------------------------------------------
                OverWriteFlagFromParent(CategoryID)
                IGWebAppSecure.Main.LogChanges("tblKBCategories", CategoryID, "Update", "Move Category")

                'Update all subcategory's depth (if there is a depth level change). This is just the subcategories. The
                'target update will actually have to be implemented by the business logic that implemented it.
                If NewCategoryDepth <> OrigCategoryDepth Then
                    ' The subtree is re-depthed, and its flags re-synced, only when the depth
                    ' changed. If the depth is the same, only the moved category's flag is copied
                    ' from its new parent.
                    UpdSubCategoryDepths(CategoryID, NewCategoryDepth + 1, ErrMsg)
                End If

            End If

        End If

        Return RetVal

    End Function


    ''' <summary>
    ''' This function syncronises the category's Flag value with its parent's value. To be used in conjunction with security reset
    ''' </summary>
    ''' <param name="CategoryID">The CategoryID whose Flag will be updated from its parent.</param>
    ''' <returns>The record count affected.</returns>
    Private Function OverWriteFlagFromParent(ByVal CategoryID As Integer) As Integer
        Dim Sql As String
        Dim RecordCount As Integer

        ' Copies the parent's Flag onto this one category only. The inner join means a category
        ' whose parent row does not exist is left alone, and so is a category with CategoryDepth
        ' 0. Any ID listed in a 'NuggetCatSetting' lookup Description is also left alone. Every
        ' Description in that lookup category must convert to an integer, or SQL Server raises a
        ' conversion error and the whole statement fails. Returns 0 when the row is skipped.
        Sql = "UPDATE tblKBCategories SET Flag = P.Flag" & _
        " FROM tblKBCategories INNER JOIN tblKBCategories P ON tblKBCategories.ParentCategoryID = P.CategoryID WHERE tblKBCategories.CategoryID = " & CategoryID & " AND tblKBCategories.CategoryDepth > 0" & _
        " AND tblKBCategories.CategoryID NOT IN (SELECT CAST(Description AS INTEGER) FROM tblKBLookUp WHERE LookupCat = 'NuggetCatSetting')"
        RecordCount = ExecSQLNonQuery(Sql)

        Return RecordCount

    End Function


    ''' <summary>
    ''' This function syncronises the category's Target value with its parent's value. To be used in conjunction with security reset
    ''' </summary>
    ''' <param name="CategoryID">The CategoryID whose Target will be updated from its parent.</param>
    ''' <returns>The record count affected.</returns>
    Private Function OverWritePermissionFromParent(ByVal CategoryID As Integer) As Integer
        Dim Sql As String
        Dim RecordCount As Integer

        Sql = "UPDATE tblKBCategories SET Target = P.Target" & _
        " FROM tblKBCategories INNER JOIN tblKBCategories P ON tblKBCategories.ParentCategoryID = P.CategoryID WHERE tblKBCategories.CategoryID = " & CategoryID & " AND tblKBCategories.CategoryDepth > 0" & _
        " AND tblKBCategories.CategoryID NOT IN (SELECT CAST(Description AS INTEGER) FROM tblKBLookUp WHERE LookupCat = 'NuggetCatSetting')"
        RecordCount = ExecSQLNonQuery(Sql)

        Return RecordCount

    End Function


    ' Updates all the subcategory depths after a change at the parent level (it recursively updates all subcategories)
    '------------------------------------------------------------------------------------------------
    Private Function UpdSubCategoryDepths(ByVal CategoryID As Integer, ByVal NewSubDepth As Integer, Optional ByRef ErrMsg As String = "") As Boolean
        Dim SQL As String
        Dim dt As DataTable
        Dim drSubCategory As DataRow
        Dim RowsAffect As Integer
        Dim RetVal As Boolean = False

        dt = Nothing

        ' Update the direct subcategories
        '--------------------------------
        SQL = "UPDATE tblKBCategories SET CategoryDepth=" & NewSubDepth & " WHERE ParentCategoryID=" & CategoryID
        ' Sets all direct children at once. When this affects no rows there are no children, so
        ' the recursion ends and still returns True.
        RowsAffect = ExecSQLNonQuery(SQL)
        If RowsAffect > 0 Then
            ' Each child copies its flag before its own children are processed. Flags therefore
            ' cascade top-down from the already-updated level.
            NewSubDepth += 1

            ' Update all subcategories and recursively update their subcategories as well
            '----------------------------------------------------------------------------
            SQL = "SELECT CategoryID FROM tblKBCategories WHERE ParentCategoryID=" & CategoryID
            RowsAffect = ExecSQLDR(SQL, dt)
            If RowsAffect > 0 Then
                For Each drSubCategory In dt.Rows
                    ' Currently it implements across its flag setting (in case a whole category is moved across from a non-flagged environment).
                    '---------------------------------------------------------------------------------------------------------------------------------
                    OverWriteFlagFromParent(drSubCategory("CategoryID"))
                    If Not UpdSubCategoryDepths(drSubCategory("CategoryID"), NewSubDepth, ErrMsg) Then Exit Function
                Next

            End If
        End If

        RetVal = True

        dt = Nothing
        drSubCategory = Nothing

        Return RetVal

    End Function

    ' Returns the parent category ID, or -1 if not found
    '----------------------------------------------------
    Friend Function GetParentCategoryID(ByVal CategoryID As Integer) As Integer
        Dim SQL As String
        Dim ParentCategoryID As Integer

        SQL = "SELECT ParentCategoryID FROM tblKBCategories WHERE CategoryID=" & CategoryID
        ' Returns -1 when the category does not exist, and 0 for a top-level category.
        ParentCategoryID = NZInt(ExecSQLScalar(SQL), -1)

        Return ParentCategoryID

    End Function

    Friend Function GetCategoryDepth(ByVal CategoryID As Integer) As Integer
        Dim SQL As String
        Dim Depth As Integer

        SQL = "SELECT CategoryDepth FROM tblKBCategories WHERE CategoryID=" & CategoryID
        ' Returns -1 when the category does not exist, which callers use as the not-found test.
        Depth = NZInt(ExecSQLScalar(SQL), -1)

        Return Depth

    End Function

    Friend Function GetCategorySecurity(ByVal CategoryID As Integer) As String
        Dim SQL As String
        Dim Target As String

        SQL = "SELECT Target FROM tblKBCategories WHERE CategoryID=" & CategoryID
        Target = NZStr(ExecSQLScalar(SQL), -1)

        Return Target

    End Function

    ' Returns whether the SearchForCategoryID is a subfolder (at any level) of CategoryID
    '------------------------------------------------------------------------------------
    Friend Function IsSubCategory(ByVal CategoryID As Integer, ByVal SearchForCategoryID As Integer, Optional ByRef DegreeOfSeperation As Integer = 0) As Boolean
        Dim loop_CategoryID As Integer
        Dim RetVal As Boolean = False
        ' A descendant must be strictly deeper than its ancestor, so a shallower or equal depth
        ' rules it out without walking the tree. A missing SearchForCategoryID has depth -1 and
        ' also returns False.
        Dim BaseCatDepth As Integer = GetCategoryDepth(CategoryID)

        ' First check that the depth of the new subcategory is greater than the depth of the category
        '--------------------------------------------------------------------------------------------
        If GetCategoryDepth(SearchForCategoryID) <= BaseCatDepth Then Exit Function

        ' Now loop back up through the tree structure until it either hits -1, or gets to a depth equal to 
        ' that of the CategoryID depth parameter.
        '-----------------------------------------------------------------------------------------------------
        loop_CategoryID = SearchForCategoryID
        ' Walks up one parent per pass. It stops with True on reaching CategoryID. It stops with
        ' False when the ancestor is no deeper than CategoryID or is missing. Example: base depth
        ' 1, search depth 3 reaches depth 2, then depth 1, which must be CategoryID itself.
        While loop_CategoryID <> -1
            ' DegreeOfSeperation is ByRef and never reset, so callers must pass 0. A grandchild
            ' yields 2. On a False result it keeps the partial count.
            DegreeOfSeperation += 1
            loop_CategoryID = GetParentCategoryID(loop_CategoryID)
            If loop_CategoryID = CategoryID Then Return True
            If GetCategoryDepth(loop_CategoryID) <= BaseCatDepth Then Exit Function
        End While

        Return RetVal

    End Function

    ' Adds the category, and all the parent categories assoicated with the category into 
    ' the DataTable
    ' Returns whether there were records retrieved or not.
    '------------------------------------------------
    Friend Function GetCategoryPath(ByRef dt As DataTable, ByVal StartingCatID As Integer, Optional ByVal DepthUpwards As Short = -1, Optional ByVal StopAtCatID As Integer = -1, Optional ByRef ErrMsg As String = "") As Boolean
        Dim SQL As String
        Dim ParentCategoryID As Integer
        Dim CategoryID As Integer
        Dim RowsAffect As Integer
        Dim RetVal As Boolean = False

        CategoryID = StartingCatID
        ' DepthUpwards is only decremented, so the default -1 never reaches 0. In that case the
        ' walk ends only at a top-level category, the stop category or a missing row. A positive N
        ' limits the walk to N categories, and 0 reads nothing and returns False.
        Do Until DepthUpwards = 0
            SQL = "SELECT CategoryID, Name, Target, OrderNo, ParentCategoryID" & _
                            " FROM tblKBCategories WHERE CategoryID = " & CategoryID
            RowsAffect = ExecSQLDR(SQL, dt)
            If RowsAffect > 0 Then
                If Not dt Is Nothing Then
                    RetVal = True

                    ' The stop category is read into the table before the walk ends.
                    If CategoryID = StopAtCatID Then
                        Exit Do
                    End If

                    ParentCategoryID = NZInt(dt.Rows(dt.Rows.Count - 1)("ParentCategoryID"))
                    ' A ParentCategoryID below 1 marks a top-level category, which ends the path.
                    If ParentCategoryID < 1 Then Exit Do

                    CategoryID = ParentCategoryID
                    DepthUpwards -= 1
                End If

            Else
                ' Only a missing starting category sets ErrMsg, and it replaces rather than
                ' appends. A missing ancestor ends the walk quietly and still returns True.
                If StartingCatID = CategoryID Then
                    ' No category found in database. Give warning.
                    '---------------------------------------------
                    ErrMsg = "<LI>Unable to find category id " & StartingCatID & ". It may have been deleted or doesn't exist."
                End If
                Exit Do

            End If

        Loop

        Return RetVal

    End Function

    Friend Function UpdSubCategoriesFlags(ByVal ParentCategoryID As Integer) As Boolean
        ' Updates all the subcategory flags from top to bottom (recursively). Usually called after the top level
        ' flag has been updated.
        '------------------------------------------------------------------------------------------------------------
        On Error GoTo erh
        Dim SQL As String
        Dim dt As DataTable = Nothing
        Dim dr As DataRow
        Dim RowCnt As Integer
        Dim RetVal As Boolean
        Const thisSub As String = "UpdSubCategoriesFlags"

        SQL = "SELECT CategoryID FROM tblKBCategories WHERE ParentCategoryID = " & ParentCategoryID
        RowCnt = ExecSQLDR(SQL, dt)
        If RowCnt > 0 Then
            For Each dr In dt.Rows
                ' Flags are copied parent-first, so a change at the top reaches every level below.
                ' A category excluded by the lookup keeps its own flag, but its children still
                ' copy from it.
                OverWriteFlagFromParent(NZInt(dr("CategoryID")))
                UpdSubCategoriesFlags(NZInt(dr("CategoryID")))
            Next
        End If
        Return True
        Exit Function

erh:
        ' On error the result comes from AppErr, not True.
        RetVal = AppErr(Err, thisSub, ErrorReportMode.None)

    End Function

#End Region

End Module
