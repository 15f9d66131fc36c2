Imports System.Drawing

Partial Public Class KBSetupCategories
    Inherits System.Web.UI.Page

#Region " Web Form Designer Generated Code "

    'This call is required by the Web Form Designer.
    <System.Diagnostics.DebuggerStepThrough()> Private Sub InitializeComponent()

    End Sub

    Private designerPlaceholderDeclaration As System.Object

#End Region

    Dim iColFiles As Short = 2

    Private Sub Page_Init(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles MyBase.Init
        'Put user code to initialize the page here
        InitializeComponent()
    End Sub

    Private Sub Page_Load(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles MyBase.Load
        If Not IsPostBack Then
            ' The list offers 10 to 200 in steps of 10. It is filled only on first load because
            ' view state keeps the items on postback.
            For i As Short = 1 To 20
                ddlShowAmt.Items.Add(CStr(i * 10))
            Next

            'LoadDefaultCategories and Load Categories
            LoadDefaultCategories()
            ' This must run after the list is filled because it reads the selected amount. On
            ' first load that is the first item, 10.
            LoadCategoryList()
        End If
    End Sub

    Private Sub LoadDefaultCategories()
        Dim sSQL As String
        Dim dr As DataTable

        'Note: Careful updating the lookupname. Currently updates to the lookup name would require a small
        'piece of code change: KBAddEdit.vb/LoadCategories (3/31/07) which uses it in showing to the end user. 
        'So you must update that code if you wish to used an updated version of the lookupname.
        sSQL = "SELECT * FROM tblKBLookup tl LEFT OUTER JOIN tblKBCategories tc ON tl.Description = CONVERT(nvarchar,tc.CategoryID) " &
               "WHERE LookupCat = 'NuggetCatSetting'"
        dr = Nothing
        ExecSQLDR(sSQL, dr, 240, False, "")
        If Not dr Is Nothing Then
            dgDefCats.DataSource = dr
            ' btnUpdate_Click reads DataKeys(iRow) to pick which lookup row to update, so the key
            ' must stay LookupKey.
            dgDefCats.DataKeyField = "LookupKey"
            dgDefCats.DataBind()
        End If
    End Sub

    Private Sub LoadCategoryList()
        Dim dr As DataTable = Nothing
        ' Val gives 0 for an empty or non-numeric value, which yields TOP 0 and an empty list.
        Dim sSQL As String = "SELECT TOP " & CInt(Val(ddlShowAmt.SelectedValue)).ToString() & " CategoryID, Name, Target, Flag FROM tblKBCategories"
        ExecSQLDR(sSQL, dr, 240, False, "")
        'Display in datagrid
        If Not dr Is Nothing Then
            dgCats.DataSource = dr
            dgCats.DataKeyField = "CategoryID"
            dgCats.DataBind()
        End If
    End Sub

    Private Sub btnAdd_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles btnAdd.Click
        Dim sSQL As String
        sSQL = "INSERT INTO tblKBLookup (Lookupcat, LookupKey, Description) VALUES ('NuggetCatSetting'," &
               SQLQuotes(txtNewDefCatName.Text, DBType.DBStringN) & ", " & SQLQuotes(txtNewCatID.Text, DBType.DBStringN) & ")"
        ' The grid is reloaded only when a row was inserted.
        If ExecSQLNonQuery(sSQL, 240, False, "") > 0 Then
            LoadDefaultCategories()
        End If
    End Sub

    Private Sub btnUpdate_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles btnUpdate.Click
        ' DataKeys and Items come from the same bind, so the same index refers to the same row.
        For iRow As Short = 0 To dgDefCats.Items.Count - 1
            ' Extract fields
            Dim txtInfoId As TextBox = dgDefCats.Items(iRow).FindControl("txtInfoID")
            ' Blank or non-numeric boxes leave Description unchanged. Description is joined to
            ' CategoryID when the grid is loaded.
            If (Len(txtInfoId.Text) > 0) And (IsNumeric(txtInfoId.Text)) Then
                ExecSQLNonQuery("UPDATE tblKBLookup SET Description = " & SQLQuotes(txtInfoId.Text, DBType.DBStringN) &
                                " WHERE LookupKey = " & SQLQuotes(dgDefCats.DataKeys(iRow), DBType.DBStringN) &
                                " AND LookupCat = 'NuggetCatSetting'", 240, False, "")
            End If
        Next

        LoadDefaultCategories()
    End Sub

    Private Sub ddlShowAmt_SelectedIndexChanged(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles ddlShowAmt.SelectedIndexChanged
        LoadCategoryList()
    End Sub
End Class
