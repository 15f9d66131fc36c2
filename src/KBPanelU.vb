' Builds the XML description of a collapsible knowledge-base category tree for a client-side panel
' script and returns it as a string. GenKBPanelU sets script, style and icon attributes on a root
' Panel element. It then fills the element either directly from the category hierarchy or beneath
' one synthetic root item. GenKBItems recurses through tblKBCategories by ParentCategoryID, adding
' a Group element per level and an Item per category. For non-admins, visibility is limited by the
' session's RecipientString condition.
Imports System.Web
Imports System.Xml

Module KBPanelU

    ''' <summary>
    ''' Depth starts at 1 and only grows, so every element that receives a Group is marked as
    ''' initially open.
    ''' </summary>
    Const GroupInitOpen As Integer = -1

    'Gen Panel for regular Knowledge Base
    Friend Function GenKBPanelU(Optional UseVirtualRoot As Boolean = False, Optional ClientCallFuncName As String = "", Optional GroupHeaderWidth As Short = 164, Optional ByRef Empty As Boolean = False,
                           Optional GenFromCategoryID As Integer = 0, Optional VirtualRootCaption As String = "Knowledge Base") As String
        Dim XMLdoc As New XmlDocument
        Dim XMLGroup As XmlElement

        XMLGroup = XMLdoc.CreateElement("Panel")
        ' Paths are built from the application root so they resolve wherever the site is mounted.
        XMLGroup.SetAttribute("ScriptPath", HttpContext.Current.Request.ApplicationPath & "/iKB/Panel/PanelScripts")
        XMLGroup.SetAttribute("CssFile", HttpContext.Current.Request.ApplicationPath & "/iKB/Panel/TreeView.css")
        XMLGroup.SetAttribute("ImagePath", HttpContext.Current.Request.ApplicationPath & "/Styles/Default/images")
        XMLGroup.SetAttribute("DefaultLeftIcon", "Dot.gif")
        XMLGroup.SetAttribute("DefaultLeftIconOver", "Dot.gif")
        XMLGroup.SetAttribute("DefaultLeftIconSelect", "Dot.gif")
        XMLGroup.SetAttribute("DefaultLeftIconClosed", "Plus.gif")
        XMLGroup.SetAttribute("DefaultLeftIconOpen", "Minus.gif")
        XMLGroup.SetAttribute("DefaultLeftIconWidth", "15")
        XMLGroup.SetAttribute("DefaultItemHeight", "18")

        ' The Short width is stored as its string form.
        XMLGroup.SetAttribute("GroupHeaderWidth", GroupHeaderWidth)
        XMLGroup.SetAttribute("DefaultGroupCssClass", "Grp")
        XMLGroup.SetAttribute("GroupHeaderCssClass", "GrpHeader")
        XMLGroup.SetAttribute("GroupHeaderOpenCssClass", "GrpHeaderOpen")
        XMLGroup.SetAttribute("DisabledGroupHeaderCssClass", "DisabledGrpHeader")
        XMLGroup.SetAttribute("GroupHeaderSelectCssClass", "GrpHeaderSelect")
        XMLGroup.SetAttribute("DefaultDisabledItemCssClass", "DisabledItem")
        XMLGroup.SetAttribute("DefaultItemCssClass", "Item")
        XMLGroup.SetAttribute("DefaultItemOverCssClass", "ItemOver")
        XMLGroup.SetAttribute("DefaultItemSelectCssClass", "ItemSelect")
        XMLGroup.SetAttribute("DefaultItemApplyCaptionOnly", "True")

        XMLGroup.SetAttribute("GroupHeaderRightIcon", "GrpHdrSilC.jpg")
        XMLGroup.SetAttribute("GroupHeaderRightIconOpen", "GrpHdrSilO.jpg")

        XMLdoc.AppendChild(XMLGroup)

        If UseVirtualRoot Then
            ' Empty becomes true only when the builder found no rows at all; items skipped within
            ' a level do not set it.
            Empty = Not GenKBItemsFromVirtualRoot(GenFromCategoryID, XMLdoc.ChildNodes(0), XMLdoc, 1, IsNuggetAdmin(), ClientCallFuncName, VirtualRootCaption)

        Else
            Empty = Not GenKBItems(GenFromCategoryID, XMLdoc.ChildNodes(0), XMLdoc, 1, IsNuggetAdmin(), ClientCallFuncName)
        End If

        Return XMLdoc.OuterXml
    End Function

    ''' <summary>
    ''' Returns true when ParentID has at least one visible child row, and only then does the
    ''' caller's element receive a Group child.
    ''' </summary>
    Private Function GenKBItems(ParentID As Integer, ByRef Itm As XmlElement, ByRef doc As XmlDocument, Depth As Integer, Optional IsAdmin As Boolean = False, Optional ClientCallFuncName As String = ""
                            ) As Boolean
        Dim sql, fltr As String
        Dim rs As DataTable = Nothing
        Dim rw As DataRow
        Dim rstFolderHasItems As Boolean
        Dim rstFolderItm, NewItem As XmlElement
        ' Admins see every category. For other users the session's RecipientString is added
        ' verbatim as an SQL condition, so it must be a complete boolean expression. Categories
        ' whose Flag has the CatFlag.Hidden bit set are skipped.
        fltr = IIf(IsAdmin, "", " AND ISNULL(Flag, 0) & " & CatFlag.Hidden & " <> " & CatFlag.Hidden & " AND " & HttpContext.Current.Session("RecipientString"))
        sql = "SELECT CategoryID, Name FROM tblKBCategories WHERE ParentCategoryID=" & ParentID & fltr & " ORDER BY OrderNo, Name"
        If modData.ExecSQLDR(sql, rs, 240, False, "") > 0 Then
            rstFolderItm = doc.CreateElement("Group")
            Itm.AppendChild(rstFolderItm)
            If Depth > GroupInitOpen Then Itm.SetAttribute("Display", "InitallyOpen")
            rstFolderHasItems = True
            For Each rw In rs.Rows
                If Depth = 1 Then
                    ' At the first level a category is shown only if it has at least one visible
                    ' subcategory, which hides empty top-level headers. Deeper levels leave the
                    ' flag true and show every row.
                    rstFolderHasItems = (NZInt(ExecSQLScalar("SELECT TOP 1 CategoryID FROM tblKBCategories WHERE ParentCategoryID=" & rw("CategoryID") & fltr, 240, False, ""), 0) > 0)
                End If
                If rstFolderHasItems Then
                    NewItem = doc.CreateElement("Item")
                    NewItem.SetAttribute("ID", "ID" & rw("CategoryID"))
                    ' First-level items act as headers with no PostBackValue or ClientCall; only
                    ' deeper items carry the category ID for selection.
                    If Depth = 1 Then
                        NewItem.SetAttribute("Caption", "&nbsp;" & rw("Name"))
                    Else
                        ' Categories directly under the root (ParentID 0) are shown in bold when
                        ' they appear below the first level, as happens under a virtual root.
                        If ParentID = 0 Then
                            NewItem.SetAttribute("Caption", "<B>" & rw("Name") & "</B>")
                        Else
                            NewItem.SetAttribute("Caption", rw("Name"))
                        End If
                        NewItem.SetAttribute("PostBackValue", rw("CategoryID").ToString())
                        If Len(ClientCallFuncName) > 0 Then NewItem.SetAttribute("ClientCall", ClientCallFuncName)
                    End If
                    NewItem = rstFolderItm.AppendChild(NewItem)
                    ' Skipping a category that is its own parent stops endless recursion on a
                    ' self-referencing row.
                    If ParentID <> rw("CategoryID") Then

                        Call GenKBItems(rw("CategoryID"), NewItem, doc, Depth + 1, IsAdmin, ClientCallFuncName)
                    End If
                End If
            Next
            GenKBItems = True
        Else
            GenKBItems = False
        End If

        rs = Nothing
        rw = Nothing
    End Function

    ''' <summary>
    ''' Wraps the tree in one extra item with ID "IDX", so the real categories start at Depth 2 and
    ''' all of them become selectable items.
    ''' </summary>
    Private Function GenKBItemsFromVirtualRoot(ParentID As Integer, ByRef Itm As XmlElement, ByRef doc As XmlDocument, Depth As Integer, Optional IsAdmin As Boolean = False,
                                      Optional ClientCallFuncName As String = "", Optional RootCaption As String = "") As Boolean
        Dim rw As DataRow
        ' The existence check applies only the session's RecipientString condition; an admin
        ' checks for any category at all.
        Dim ws As String = IIf(IsAdmin, "", "WHERE " & HttpContext.Current.Session("RecipientString"))
        Dim sql As String = "SELECT TOP 1 CategoryID FROM tblKBCategories " & ws
        Dim rs As DataTable
        Dim FolderItems, NewItem As XmlElement
        ' When no row is found, or the first CategoryID is 0, there is nothing to show: the
        ' function returns false and leaves Itm untouched.
        If NZInt(ExecSQLScalar(sql, 240, False, ""), 0) > 0 Then
            FolderItems = doc.CreateElement("Group")
            Itm.AppendChild(FolderItems)
            If Depth > GroupInitOpen Then Itm.SetAttribute("Display", "InitallyOpen")
            NewItem = doc.CreateElement("Item")
            NewItem.SetAttribute("ID", "IDX")
            ' The caption falls back to the starting category's name only when the caller passes
            ' an empty caption; GenKBPanelU defaults it to "Knowledge Base".
            If (ParentID > 0) And (Len(RootCaption) = 0) Then RootCaption = NZStr(ExecSQLScalar("SELECT TOP 1 Name FROM tblKBCategories WHERE CategoryID=" & ParentID, 240, False, ""), "")
            NewItem.SetAttribute("Caption", "&nbsp;" & RootCaption)

            NewItem = FolderItems.AppendChild(NewItem)
            ' The result reflects only whether the starting category has visible children, even
            ' though the root item has already been added.
            GenKBItemsFromVirtualRoot = GenKBItems(ParentID, NewItem, doc, Depth + 1, IsAdmin, ClientCallFuncName)
        Else
            GenKBItemsFromVirtualRoot = False
        End If

        rs = Nothing
        rw = Nothing
    End Function

#Region "NuggetAddEdit"
    ''' <summary>
    ''' Each member is a distinct bit, so several sections can be combined with Or and tested with
    ''' And.
    ''' </summary>
    Public Enum NugDetailShow
        MainInfo = 1 << 0
        Categorisation = 1 << 1
        RelatedFiles = 1 << 2
        AddDetails = 1 << 3
        ApprovalSttg = 1 << 4
        Security = 1 << 5
    End Enum

#End Region

End Module
