Imports Telerik
Imports Telerik.Web.UI
Imports Telerik.Web.UI.RadUpload
Imports System.Math
Imports System.Web.UI.Page
Imports System.IO
Imports System.Collections.Generic
Imports System
Imports System.Web.UI.WebControls

Imports iKnowledgeBase.modData
Imports iKnowledgeBase.modKBCore
Imports iKnowledgeBase.modFileMgmt
Imports iKnowledgeBase.modWebApp


Imports IGWebAppSecure.Main 'Sets up some basic utility methods


''' <summary>
''' A user control for picking an info nugget from a category and then managing that nugget's files.
''' Image files are shown as scaled thumbnails, and clicking one passes an img tag to the
''' client-side InsertImg function. Selecting a nugget stores its ID and version in ViewState under
''' "iid" and "VerNo". Later handlers read these back, falling back to the query string.
''' ToggleBetweenInfoNuggetANDFileView switches between the nugget list and the file grid, and every
''' call also resets the file panel through ToggleFilesListUI. That method swaps the grid for the
''' add/update form, and dgFiles.SelectedIndex decides whether the form uploads or updates.
''' </summary>
Public Class ThumbnailViewer
    Inherits System.Web.UI.UserControl


#Region "Variables"
    ''' <summary>
    ''' Cell indexes into dgFiles rows: 1 holds the dimensions text and 2 is the commands column,
    ''' whose visibility follows AllowEdit.
    ''' </summary>
    Dim iColFName As Int16 = 0 'This makes sure it is the first thing you see when you click on the file name
    Dim iColFDims As Int16 = 1
    Dim iColFCmds As Int16 = 2

    Dim iShowImagesIndx As Int16 = 2
    ''' <summary>
    ''' Bounding box in pixels that thumbnails are scaled to fit.
    ''' </summary>
    Dim MaxW As Int16 = 50
    Dim MaxH As Int16 = 50
#End Region


#Region "Files"


#End Region


#Region "Files"


    ''' <summary>
    ''' The width and height parsed from the row's FileInfo decide the rendering: the row counts as
    ''' an image only when both are positive.
    ''' </summary>
    Private Sub dgFiles_ItemDataBound(ByVal sender As Object, ByVal e As System.Web.UI.WebControls.DataGridItemEventArgs) Handles dgFiles.ItemDataBound
        If e.Item.ItemType = ListItemType.AlternatingItem Or e.Item.ItemType = ListItemType.Item Then
            Dim oRow As Object = e.Item.DataItem
            Dim ID As Integer = NZInt(oRow("FileID"), 0)

            Dim FileInfo As String = NZStr(oRow("FileInfo"), "")

            Dim ImgWidth As Int16 = NZInt(ParseFileInfo(FileInfo, FileNfoType.ImgWidth, False), 0)
            Dim ImgHeight As Int16 = NZInt(ParseFileInfo(FileInfo, FileNfoType.ImgHeight, False), 0)

            'determine if the file is an image
            If ImgWidth > 0 And ImgHeight > 0 Then
                ' Scale is the smaller of the two fit ratios, capped at 1, so images shrink but
                ' never grow. For 200x100: min(50/200, 50/100) = 0.25, giving 50x25. For 40x30:
                ' min(1.25, 1.67) = 1.25, capped to 1, so it stays 40x30.
                Dim Scale As Double = Min(Min(MaxW / ImgWidth, MaxH / ImgHeight), 1)
                ' Both the thumbnail src and the onclick point to FileAccess.aspx with this file
                ' ID. The onclick hands InsertImg a quoted img tag whose inner quotes are
                ' backslash-escaped for the JavaScript string.
                e.Item.Cells(iColFName).Text = "<img class='clickimg' title='" & System.Web.HttpUtility.HtmlEncode(NZStr(oRow("Filename"), "")) & " (" & ImgWidth & " x " & ImgHeight & ")' src='" & GetAbsPath(True, True) & "/iKB/InfoNugget/ExtFunc/FileAccess.aspx?fileid=" & ID & "' style='width:" & ImgWidth * Scale & "px;height:" & ImgHeight * Scale & "px' unselectable='on' onclick='InsertImg(" & Chr(34) & "<img src=\" & Chr(34) & GetAbsPath(True, True) & "/iKB/InfoNugget/ExtFunc/FileAccess.aspx?fileID=" & ID & "\" & Chr(34) & "/>" & Chr(34) & ")'/>"
                e.Item.Cells(iColFDims).Text = " (" & ImgWidth & " x " & ImgHeight & ")"
            Else
                ' Files without positive dimensions become a popup link to FileAccess.aspx,
                ' labelled with the HTML-encoded filename.
                e.Item.Cells(iColFName).Text = JSPopupWindowHTML(GetAbsPath(True, True) & "/iKB/InfoNugget/ExtFunc/FileAccess.aspx?fileid=" & ID, "FileID", System.Web.HttpUtility.HtmlEncode(NZStr(oRow("Filename"), "")), 100, 100, True, True, True, True, "")
            End If
            ' The item template must contain a ConfirmationLinkButton named lbtnDelFile, or the
            ' next line fails.
            Dim lbtn As iControls.ConfirmationLinkButton = e.Item.FindControl("lbtnDelFile")
            lbtn.ConfirmationMessage = "Do you want to remove the file " & oRow("FileName") & " from the list?"
        End If
    End Sub


    ''' <summary>
    ''' "Del" deletes the file keyed by the clicked row and rebinds the grid. "Upd" selects the row
    ''' and opens the form in update mode.
    ''' </summary>
    Private Sub dgFiles_ItemCommand(ByVal source As System.Object, ByVal e As System.Web.UI.WebControls.DataGridCommandEventArgs) Handles dgFiles.ItemCommand
        If e.CommandName = "Del" Then
            Dim ErrMsgs As String = ""
            Dim DoneOK As Boolean = True

            ' InfoID comes from ViewState first, then the "iid" query string, and is 0 if neither
            ' gives a number.
            Dim InfoID As Integer = NZInt(ViewState("iid"), NZInt(Request.QueryString("iid"), 0))
            Dim FileID As Integer = NZInt(dgFiles.DataKeys(e.Item.ItemIndex), 0)
            Dim Version As String = GetVerNo(InfoID)

            ' The grid is reloaded only when the delete succeeded. Any failure appends the
            ' collected error text to lblErrMsgs.
            If DelNuggetFile(InfoID, Version, FileID, ErrMsgs) Then
                DoneOK = LoadNuggetFiles(InfoID, Version, ErrMsgs)
            Else
                DoneOK = False
            End If

            If Not DoneOK Then
                lblErrMsgs.Text &= ErrMsgs
            End If
        ElseIf e.CommandName = "Upd" Then
            ' SelectedIndex must be set before the toggle, because ToggleFilesListUI reads it to
            ' choose update mode.
            dgFiles.SelectedIndex = e.Item.ItemIndex
            ToggleFilesListUI(True)
        End If
    End Sub


    Private Sub lbtnUpl_Click(ByVal sender As Object, ByVal e As System.EventArgs) Handles lbtnUpl.Click
        ToggleFilesListUI(True)
    End Sub


    Private Sub lbtnCancelFileAdd_Click(ByVal sender As Object, ByVal e As System.EventArgs) Handles lbtnCancelFileAdd.Click
        ToggleFilesListUI(False)
    End Sub


    ''' <summary>
    ''' One button serves both modes. If an upload returns a positive FileID, the new file is kept
    ''' and any selected row's old file is deleted, so the new one replaces it. With no upload but a
    ''' selected row, only the details are updated. With neither, the form stays open. A blank or
    ''' non-numeric page order becomes 255.
    ''' </summary>
    Private Sub lbtnAddFile_Click(ByVal sender As Object, ByVal e As System.EventArgs) Handles lbtnAddFile.Click
        Page.Validate()
        If Not Page.IsValid Then Exit Sub
        Dim InfoID As Integer = NZInt(ViewState("iid"), NZInt(Request.QueryString("iid"), 0))

        'upload the file
        Dim FileID As Integer = UploadNuggetFile(RadUploadKB, InfoID, GetVerNo(InfoID), txtFileDetails.Text, NZInt(txtFilePageOrder.Text, 255), txtFilePageName.Text, IIf(chkFileSupporting.Checked, 1, 0), lblErrMsgs.Text)
        If FileID > 0 Then
            'Delete the object currently selected
            If dgFiles.SelectedIndex <> -1 Then
                ' The result of deleting the replaced file is not checked, and its errors are
                ' discarded.
                DelNuggetFile(InfoID, GetVerNo(InfoID), NZInt(dgFiles.DataKeys(dgFiles.SelectedIndex), 0), "")
            End If
            'refresh the list of files
            ToggleFilesListUI(False)
            ' Closing the form clears the selection before the grid is rebound.
            LoadNuggetFiles(InfoID, GetVerNo(InfoID), lblErrMsgs.Text)
        ElseIf dgFiles.SelectedIndex <> -1 Then
            'update file description etc.
            UpdNuggetFileDetails(InfoID, GetVerNo(InfoID), NZInt(dgFiles.DataKeys(dgFiles.SelectedIndex), 0), txtFileDetails.Text, NZInt(txtFilePageOrder.Text, 255), txtFilePageName.Text, IIf(chkFileSupporting.Checked, 1, 0), lblErrMsgs.Text)
            ToggleFilesListUI(False)
            LoadNuggetFiles(InfoID, GetVerNo(InfoID), lblErrMsgs.Text)
        End If
    End Sub


    ''' <summary>
    ''' Returns True only when GetNuggetFilesDT does not return -1, and it passes the image
    ''' extension list. The footer appears only when the grid has no rows. The commands column is
    ''' hidden unless AllowEdit.
    ''' </summary>
    Private Function LoadNuggetFiles(ByVal InfoID As Integer, ByVal Version As String, ByRef ErrMsg As String) As Boolean
        LoadNuggetFiles = False
        'get the list of current files
        Dim dtCurFiles As System.Data.DataTable = Nothing
        If GetNuggetFilesDT(InfoID, Version, dtCurFiles, True, "jpg,gif,png,jpeg,bmp", ErrMsg) <> -1 Then
            dgFiles.DataSource = dtCurFiles
            dgFiles.DataKeyField = "FileID"
            dgFiles.DataBind()
            dgFiles.ShowFooter = (dgFiles.Items.Count = 0)
            LoadNuggetFiles = True
            dgFiles.Columns(iColFCmds).Visible = AllowEdit()
        End If
    End Function


    Private Sub ToggleFilesListUI(ByVal AddUI As Boolean)
        'toggle between the form for adding a file or showing the grid with
        'a list of all the files
        divAddNewFile.Visible = AddUI
        divFilesList.Visible = Not AddUI
        lbtnUpl.Visible = Not AddUI And AllowEdit()

        If AddUI Then

            ' Clears any earlier onclick and then sets ShowProgress(), so the client shows
            ' progress while the form posts.
            lbtnAddFile.Attributes.Remove("onclick")
            lbtnAddFile.Attributes.Add("onclick", "ShowProgress()")


            ' With no row selected the form is blank for a new upload, with page order 255 and
            ' supporting checked by default.
            If dgFiles.SelectedIndex = -1 Then
                txtFileDetails.Text = ""
                txtFilePageName.Text = ""
                txtFilePageOrder.Text = "255"
                chkFileSupporting.Checked = True

                lbtnAddFile.Text = "Upload"
                litFileFunc.Text = "Upload a File"
            Else
                Dim dgItm As DataGridItem = dgFiles.Items(dgFiles.SelectedIndex)
                ' The update heading reuses the selected row's rendered name cell with &nbsp;
                ' removed. For an image row this is the thumbnail markup itself.
                litFileFunc.Text = "Update File:<BR><SPAN class='dlgCtrl'>" & Replace(dgItm.Cells(iColFName).Text, "&nbsp;", "") & "</SPAN>"
                dgItm = Nothing
                lbtnAddFile.Text = "Update"
            End If
        Else
            ' Leaving the form clears the selection, so the next open starts in upload mode.
            dgFiles.SelectedIndex = -1
        End If
    End Sub
#End Region


#Region "Nugget list display"


    ''' <summary>
    ''' Returns True whatever GetNuggetsInCategory reports; errors only reach lblErrMsgs. The header
    ''' shows only when there are rows and the footer only when there are none.
    ''' </summary>
    Private Function LoadInfoNuggetList() As Boolean
        'Load the list of nuggets in the selected category
        LoadInfoNuggetList = False
        Dim dt As DataTable = Nothing
        GetNuggetsInCategory(cpNuggetCat.CategoryID, dt, lblErrMsgs.Text)

        dgInfoNuggetList.DataSource = dt
        dgInfoNuggetList.DataKeyField = "InfoID"
        dgInfoNuggetList.DataBind()
        dgInfoNuggetList.ShowFooter = (dgInfoNuggetList.Items.Count = 0)
        dgInfoNuggetList.ShowHeader = (dgInfoNuggetList.Items.Count > 0)

        LoadInfoNuggetList = True
    End Function


    Private Sub dgInfoNuggetList_ItemDataBound(ByVal sender As Object, ByVal e As DataGridItemEventArgs) Handles dgInfoNuggetList.ItemDataBound
        If e.Item.ItemType = ListItemType.AlternatingItem Or e.Item.ItemType = ListItemType.Item Then
            Dim oRow As Object = e.Item.DataItem
            Dim sLbl As String = NZStr(oRow("Title"), "")
            Dim ctrl As LinkButton = e.Item.FindControl("lbtnSelectInfoNugget")
            ' Empty titles show as [No Title]. Other titles are HTML-encoded because LinkButton
            ' text renders as markup.
            ctrl.Text = IIf(Len(sLbl) < 1, "[No Title]", System.Web.HttpUtility.HtmlEncode(sLbl))
        End If
    End Sub


    ''' <summary>
    ''' Only a positive ID is used, and always with the nugget's latest version. The ID, version and
    ''' link caption are stored, and the view switches, only if the files load successfully.
    ''' </summary>
    Private Sub dgInfoNuggetList_ItemCommand(ByVal source As System.Object, ByVal e As System.Web.UI.WebControls.DataGridCommandEventArgs) Handles dgInfoNuggetList.ItemCommand
        If e.CommandName = "Sel" Then
            Dim ID As Integer = NZInt(dgInfoNuggetList.DataKeys(e.Item.ItemIndex), 0)
            If ID > 0 Then
                'display the current list of files
                Dim Version As String = GetLatestVersion(ID)
                If LoadNuggetFiles(ID, Version, lblErrMsgs.Text) Then
                    lbtnPickInfoNugget.Text = DirectCast(e.CommandSource, LinkButton).Text
                    ViewState("iid") = ID
                    ViewState("VerNo") = Version
                    ToggleBetweenInfoNuggetANDFileView(True, False)
                End If
            End If
        End If
    End Sub

    ''' <summary>
    ''' Once "VerNo" is in ViewState it is returned as is and the InfoID argument is ignored.
    ''' Otherwise the "vn" query string is tried first, then the latest version for InfoID.
    ''' </summary>
    Private Function GetVerNo(ByVal InfoID As Integer) As String
        If Len(ViewState("VerNo")) < 1 Then
            If Len(Request.QueryString("vn")) > 0 Then
                ViewState("VerNo") = Request.QueryString("vn")
            Else
                ViewState("VerNo") = GetLatestVersion(InfoID)
            End If
        End If
        GetVerNo = ViewState("VerNo")
    End Function

    Private Sub ToggleBetweenInfoNuggetANDFileView(ByVal FileView As Boolean, ByVal SelectNuggetView As Boolean)
        'either show the upload UI or the info nugget selection UI
        dgFiles.Visible = FileView
        ' The nugget list shows only outside file view and when selection view is requested.
        dgInfoNuggetList.Visible = (Not FileView) And SelectNuggetView
        lbtnPickInfoNugget.Visible = Not SelectNuggetView
        ' Depends on dgFiles already being bound, since it checks the row count.
        lblFileInstruct.Visible = FileView And (dgFiles.Items.Count > 0)
        ToggleFilesListUI(False)
    End Sub

    Private Sub cpNuggetCat_OnCategoryIDChange(ByVal sender As Object, ByVal e As System.EventArgs) Handles cpNuggetCat.OnCategoryIDChange
        'Load list of nuggets in the selected category
        ToggleBetweenInfoNuggetANDFileView(False, True)
        lbtnPickInfoNugget.Visible = False
        LoadInfoNuggetList()
    End Sub


    ''' <summary>
    ''' False when the ViewState entry is absent or holds anything other than the string "True".
    ''' </summary>
    Private Function AllowEdit() As Boolean
        'Check if the current user has access to edit the Information form
        AllowEdit = (ViewState("AllowEdit") = "True")
    End Function


    ''' <summary>
    ''' Returns to the nugget list so a different nugget can be chosen.
    ''' </summary>
    Private Sub lbtnPickInfoNugget_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles lbtnPickInfoNugget.Click
        ToggleBetweenInfoNuggetANDFileView(False, True)
    End Sub
#End Region


#Region " Web Form Designer Generated Code "

    <System.Diagnostics.DebuggerStepThrough()> Private Sub InitializeComponent()

    End Sub

    Private designerPlaceholderDeclaration As System.Object

#End Region


    Private Sub Page_Init(ByVal sender As Object, ByVal e As System.EventArgs) Handles MyBase.Init
        'CODEGEN: This method call is required by the Web Form Designer
        'Do not modify it using the code editor.
        InitializeComponent()
    End Sub

    ''' <summary>
    ''' The first load opens the nugget selection view. Postbacks rely on ViewState and the
    ''' controls' own state.
    ''' </summary>
    Private Sub Page_Load(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles MyBase.Load
        If Not IsPostBack Then
            ToggleBetweenInfoNuggetANDFileView(False, True)
        End If
    End Sub


End Class
