Imports System.Xml

''' <summary>
''' Picks a category from the category tree; CategoryID is -1 when none is picked.
''' A drop-down of the categories in the tree that KBPanelU gives the user (under its virtual root, so every
''' category is an item); picking one posts back and raises OnCategoryIDChange.
''' </summary>
Public Class CategoryPickerCtrl
    Inherits DropDownList

    Public Event OnCategoryIDChange(ByVal sender As Object, ByVal e As EventArgs)

    Public Property CategoryID As Integer
        Get
            Return CInt(If(ViewState("CategoryID"), -1))
        End Get
        Set(ByVal value As Integer)
            ViewState("CategoryID") = value
        End Set
    End Property

    Protected Overrides Sub OnInit(ByVal e As EventArgs)
        MyBase.OnInit(e)
        AutoPostBack = True
        Items.Add(New ListItem("-- Select a category --", "-1"))
        Dim doc As New XmlDocument
        doc.LoadXml(GenKBPanelU(True))
        AddItems(doc.DocumentElement, -1)
    End Sub

    Private Sub AddItems(ByVal node As XmlNode, ByVal depth As Integer)
        For Each itm As XmlElement In node.SelectNodes("Group/Item")
            If itm.HasAttribute("PostBackValue") Then Items.Add(New ListItem(New String(ChrW(160), depth * 3) & HttpUtility.HtmlDecode(Regex.Replace(itm.GetAttribute("Caption"), "<[^>]*>", "")).Trim(), itm.GetAttribute("PostBackValue")))
            AddItems(itm, depth + 1)
        Next
    End Sub

    Protected Overrides Sub OnSelectedIndexChanged(ByVal e As EventArgs)
        MyBase.OnSelectedIndexChanged(e)
        Dim id As Integer = NZInt(SelectedValue, -1)
        If id = CategoryID Then Exit Sub
        CategoryID = id
        RaiseEvent OnCategoryIDChange(Me, e)
    End Sub

    Protected Overrides Sub OnPreRender(ByVal e As EventArgs)
        MyBase.OnPreRender(e)
        ClearSelection()
        Dim li As ListItem = Items.FindByValue(CStr(CategoryID))
        If li IsNot Nothing Then li.Selected = True
    End Sub

End Class
