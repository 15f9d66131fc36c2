Imports System.Web.UI.WebControls

''' <summary>
''' Manages the tblKBLookup rows whose category is 'NuggetTemplate', each pairing a template name
''' (LookupKey) with an InfoID held in Description, and shows a list of nuggets with their linked
''' files beside them. On the first request it fills the page-size dropdown and then binds both
''' grids. Later, the add, update and dropdown events rebind only the grid they change. Binding the
''' nugget grid runs one extra file query per row to build that row's file column.
''' </summary>
Public Class KBSetupExtModTemplates
    Inherits System.Web.UI.Page

#Region " Web Form Designer Generated Code "

    'This call is required by the Web Form Designer.
    <System.Diagnostics.DebuggerStepThrough()> Private Sub InitializeComponent()

    End Sub

    'NOTE: The following placeholder declaration is required by the Web Form Designer.
    'Do not delete or move it.
    Private designerPlaceholderDeclaration As System.Object

    Private Sub Page_Init(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles MyBase.Init
        'CODEGEN: This method call is required by the Web Form Designer
        'Do not modify it using the code editor.
        InitializeComponent()
    End Sub

#End Region

    ''' <summary>
    ''' Zero-based cell index, so 2 is the third column of dgNuggets, where the linked-file list is
    ''' appended.
    ''' </summary>
    Dim iColFiles As Int16 = 2
    '   (0-based col to display file list in)

    Private Sub Page_Load(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles MyBase.Load
        Dim i As Int16

        'Put user code to initialize the page here
        If Not IsPostBack Then
            '   Setup Show Col
            For i = 1 To 20
                ' Adds the values 10, 20 … 200; because no other item is selected, the first item
                ' "10" is the selection LoadNuggetList reads on the first load.
                ddlShowAmt.Items.Add(i * 10)
            Next

            Call LoadTemplateSettings()
            ' Must run after the dropdown is filled, or SelectedValue would be empty and the TOP
            ' clause would have no number.
            Call LoadNuggetList()
        End If
    End Sub

    Private Sub LoadTemplateSettings()
        Dim sSQL As String
        Dim dsDataList As DataTable = Nothing

        sSQL = "SELECT * FROM tblKBLookup " & _
                " WHERE lookupCat = 'NuggetTemplate'"
        Call ExecSQLDR(sSQL, dsDataList, 240, False, "")

        ' The grid is bound only when a table came back; otherwise it keeps whatever it showed
        ' before.
        If Not dsDataList Is Nothing Then
            dgExtModTemplate.DataSource = dsDataList
            ' Keys each row by template name, which btnUpdate_Click reads through DataKeys(i).
            dgExtModTemplate.DataKeyField = "LookupKey"
            dgExtModTemplate.DataBind()
        End If
    End Sub

    Private Sub LoadNuggetList()
        '   Get List Of Existing Nuggets
        Dim sSQL As String
        Dim dsDataList As DataTable = Nothing

        ' The row limit comes from the dropdown, e.g. choosing 50 builds "SELECT TOP 50 InfoID,
        ' Title FROM tblKBNuggets".
        sSQL = "SELECT TOP " & ddlShowAmt.SelectedValue & " InfoID, Title FROM tblKBNuggets"
        Call ExecSQLDR(sSQL, dsDataList, 240, False, "")

        If Not dsDataList Is Nothing Then
            dgNuggets.DataSource = dsDataList
            dgNuggets.DataKeyField = "InfoID"
            dgNuggets.DataBind()
        End If
    End Sub

    Private Sub dgNuggets_ItemDataBound(sender As Object, e As DataGridItemEventArgs) Handles dgNuggets.ItemDataBound
        '   Handle Linked Files Display
        Dim dsFilesList As DataTable
        Dim sSQL As String
        Dim iRow As Int16

        ' Header, footer and pager rows have no DataItem, so only data rows get the file lookup.
        If e.Item.ItemType = ListItemType.AlternatingItem Or _
                        e.Item.ItemType = ListItemType.Item Then
            '   Its an item row

            '   Get DS of files
            sSQL = "SELECT tuf.Filename, tuf.FilePath, tuf.FileStatus, tuf.FileInfo" &
                    " FROM tblKBNuggetFiles tnf" &
                    " INNER JOIN tblKBUploadFiles tuf ON tnf.FileID = tuf.FileID" &
                    " WHERE InfoID=" & NZInt(e.Item.DataItem("InfoID"), 0)
            Call ExecSQLDR(sSQL, dsFilesList, 240, False, "")

            For iRow = 0 To dsFilesList.Rows.Count - 1
                '   Display Files
                With e.Item.Cells(iColFiles)
                    ' Appends one list entry per linked file to the cell, e.g. "<LI>a.pdf -> docs
                    ' -> 1 -> info"; a nugget with no files leaves the cell unchanged.
                    .Text = .Text &
                        "<LI>" & System.Web.HttpUtility.HtmlEncode(NZStr(dsFilesList.Rows(iRow)("Filename"), "")) & " -> " &
                        System.Web.HttpUtility.HtmlEncode(NZStr(dsFilesList.Rows(iRow)("FilePath"), "")) & " -> " &
                        NZStr(dsFilesList.Rows(iRow)("FileStatus"), "") & " -> " &
                        System.Web.HttpUtility.HtmlEncode(NZStr(dsFilesList.Rows(iRow)("FileInfo"), ""))
                End With
            Next
        End If
    End Sub

    Private Sub btnAdd_Click(sender As Object, e As EventArgs) Handles btnAdd.Click
        '   Process New Template Info
        Dim sSQL As String

        sSQL = "INSERT INTO tblKBLookup (Lookupcat, LookupKey, Description)" & _
            " VALUES ('NuggetTemplate'," & _
                SQLQuotes(txtNewTemplateName.Text, DBType.DBStringN) & ", " & _
                SQLQuotes(txtNewInfoID.Text, DBType.DBStringN) & ")"
        ' The grid is reloaded only when at least one row was inserted.
        If ExecSQLNonQuery(sSQL, 240, False, "") > 0 Then
            Call LoadTemplateSettings()
        End If
    End Sub

    Private Sub btnUpdate_Click(sender As Object, e As EventArgs) Handles btnUpdate.Click
        '   Go through and save
        Dim i As Int16
        Dim txtInfoID As TextBox
        Dim sSQL As String

        ' Row index i matches the DataKeys index, so each text box is paired with its own template
        ' name.
        For i = 0 To dgExtModTemplate.Items.Count - 1
            txtInfoID = CType(dgExtModTemplate.Items(i).FindControl("txtInfoID"), TextBox)

            ' Only non-blank numeric input is saved, so "12" updates the row while "" or "abc"
            ' leaves the stored value as it was.
            If Len(txtInfoID.Text) > 0 And IsNumeric(txtInfoID.Text) Then
                '   Update entry
                sSQL = "UPDATE tblKBLookup SET Description = " & SQLQuotes(txtInfoID.Text, DBType.DBStringN) & _
                    " WHERE LookupKey = " & SQLQuotes(dgExtModTemplate.DataKeys(i), DBType.DBStringN) & _
                    " AND LookupCat = 'NuggetTemplate'"
                Call ExecSQLNonQuery(sSQL, 240, False, "")
            End If
        Next

        ' Rebinds after all updates so the grid shows what is now stored.
        Call LoadTemplateSettings()
    End Sub

    Private Sub ddlShowAmt_SelectedIndexChanged(sender As Object, e As EventArgs) Handles ddlShowAmt.SelectedIndexChanged
        ' Reloads with the newly chosen row limit.
        Call LoadNuggetList()
    End Sub
End Class
