' Server control that renders a link which opens a popup window for attaching or viewing files
' tied to an InfoID, along with two hidden fields. CreateChildControls builds the link and the
' hidden fields. OnInit runs it early so posted hidden values land in those fields. Render sets
' the link's target from PopUpCode at the last moment, and PopUpCode chooses between a view-only
' file list and the quick-attach page, passing this control's postback ID and settings in the
' query string. On postback, RaisePostBackEvent copies the saved file ID into ViewState and then
' raises the change and upload events.
Imports System.Web.UI
Imports System.Web.UI.WebControls
Imports System.ComponentModel
<ToolboxData("<{0}:QuickAttachFile runat=server></{0}:QuickAttachFile>"), DefaultProperty("Text")> Public Class QuickAttachFile
    Inherits WebControls.WebControl
    Implements INamingContainer
    Implements IPostBackEventHandler
    ''' <summary>
    ''' Raised from RaisePostBackEvent when the postback argument differs from the InfoID text held
    ''' in hfld.
    ''' </summary>
    Public Event OnInfoIDChange As EventHandler
    ''' <summary>
    ''' Raised on a postback to this control only when AutoPostBack is Always.
    ''' </summary>
    Public Event OnFileUploaded As EventHandler
    ''' <summary>
    ''' Hidden field holding the current InfoID as text; InfoID reads and writes it, and
    ''' RaisePostBackEvent compares it with the postback argument.
    ''' </summary>
    Private WithEvents hfld As New System.Web.UI.HtmlControls.HtmlInputHidden
    ''' <summary>
    ''' Hidden field whose posted value becomes SavedFileID on postback, with -1 passed to NZInt as
    ''' the fallback.
    ''' </summary>
    Private WithEvents hFileFld As New System.Web.UI.HtmlControls.HtmlInputHidden
    Private hlnk As New HyperLink
    Private _AttachmentAccess As Short
    <Bindable(True), Category("Data")> Property InfoID() As Integer
        Get
            ' If the hidden value is empty or not numeric, CInt throws, the error is skipped, and
            ' execution falls through to Return -1; otherwise the first Return is used.
            On Error Resume Next
            EnsureChildControls()
            Return CInt(hfld.Value)
            Return -1
        End Get
        Set(ByVal value As Integer)
            On Error Resume Next
            EnsureChildControls()
            ' Zero and negative values are stored as -1, so setting 0 reads back as -1.
            If value > 0 Then hfld.Value = CStr(value) Else hfld.Value = CStr(-1)
        End Set
    End Property
    <Bindable(True), Category("Data")> Property ForceSaveAsFileName() As String
        Get
            Return CStr(ViewState("ForceSaveAsFileName"))
        End Get
        Set(ByVal value As String)
            ViewState("ForceSaveAsFileName") = value
        End Set
    End Property
    <Bindable(True), Category("Data")> ReadOnly Property SavedFileID() As Integer
        Get
            ' Len of a missing ViewState entry is 0, so the first read stores and returns -1 until
            ' a postback records a file.
            If Len(ViewState("SavedFileID")) < 1 Then ViewState("SavedFileID") = -1
            Return CInt(ViewState("SavedFileID"))
        End Get
    End Property
    <Bindable(True), Category("Data")> Property AttachmentReplacesFileID() As Integer
        Get
            If Len(ViewState("ReplFileID")) < 1 Then ViewState("ReplFileID") = -1
            Return CInt(ViewState("ReplFileID"))
        End Get
        Set(ByVal value As Integer)
            ViewState("ReplFileID") = value
        End Set
    End Property
    <Bindable(True), Category("Data")> Property TemplateID() As String
        Get
            ' An empty or unset value falls back to QuickAdd and is written back to ViewState.
            If Len(ViewState("TemplateID")) < 1 Then ViewState("TemplateID") = "QuickAdd"
            Return CStr(ViewState("TemplateID"))
        End Get
        Set(ByVal value As String)
            ViewState("TemplateID") = value
        End Set
    End Property
    <Category("Appearance"), Bindable(True)> Property Text() As String
        Get
            Return hlnk.Text
        End Get
        Set(ByVal value As String)
            hlnk.Text = value
        End Set
    End Property
    <Bindable(False), Category("Appearance")> Property ImageCssClass() As String
        Get
            Return Attributes("ImageCssClass")
        End Get
        Set(ByVal Value As String)
            Attributes("ImageCssClass") = Value
        End Set
    End Property
    <Bindable(False), Category("Appearance"), DefaultValue(True)> Property ShowImage() As Boolean
        Get
            ' Stored in Attributes rather than ViewState, as text from CStr and read back with
            ' CBool; unset reads as True.
            If Len(Attributes("ShowImage")) < 1 Then Attributes("ShowImage") = CStr(True)
            Return CBool(Attributes("ShowImage"))
        End Get
        Set(ByVal Value As Boolean)
            Attributes("ShowImage") = CStr(Value)
        End Set
    End Property
    <Bindable(False), Category("Behavior"), DefaultValue(AttAccess.EditElseView), Description("Sets the popup window scope based on current login's access. [EditElseView] - Degrades to View if no Edit access. [EditOnly] - Only popup Add/Edit window. [ViewOnly] - Only popup View window. [Disabled] - No popup")> Property AttachmentAccess() As AttAccess
        Get
            ' An unset value defaults to EditElseView, which PopUpCode resolves against the
            ' login's rights.
            If Len(ViewState("AttAcc")) < 1 Then ViewState("AttAcc") = AttAccess.EditElseView
            Return CInt(ViewState("AttAcc"))
        End Get
        Set(ByVal value As AttAccess)
            ViewState("AttAcc") = value
        End Set
    End Property
    <Category("Appearance"), Bindable(True)> Property ImageUrl() As String
        Get
            Return hlnk.ImageUrl
        End Get
        Set(ByVal value As String)
            hlnk.ImageUrl = value
        End Set
    End Property

    <Category("Behavior"), Bindable(False), Description("Sets the situations under which the control causes a postback")> Property AutoPostBack() As KBAPI.PostBack
        Get
            If Len(ViewState("APB")) < 1 Then ViewState("APB") = KBAPI.PostBack.OnInfoIDChange
            Return CInt(ViewState("APB"))
        End Get
        Set(ByVal value As KBAPI.PostBack)
            ViewState("APB") = value
        End Set
    End Property
    <Bindable(False), Category("Behavior"), Description("Sets the behaviour of the popup after an upload ")> Property PopupActionAfterUpload() As KBAPI.PostUploadAction
        Get
            If Len(ViewState("PUA")) < 1 Then ViewState("PUA") = KBAPI.PostUploadAction.PromptUser
            Return CInt(ViewState("PUA"))
        End Get
        Set(ByVal value As KBAPI.PostUploadAction)
            ViewState("PUA") = value
        End Set
    End Property
    <Bindable(False), Category("Behavior"), DefaultValue(False), Description("Sets whether the file list is shown in the popup. The list shows the files for the current InfoID's latest version (Attach new file mode) or the details of a file (Replace file)")> Property ShowFileListInPopup() As Boolean
        Get
            ' An unset value reads as False; PopUpCode uses this for the popup height and passes
            ' it to the quick-attach page.
            If Len(Attributes("ShowDG")) < 1 Then Attributes("ShowDG") = CStr(False)
            Return CBool(Attributes("ShowDG"))
        End Get
        Set(ByVal Value As Boolean)
            Attributes("ShowDG") = CStr(Value)
        End Set
    End Property



    Enum AttAccess
        EditElseView = 0
        EditOnly = 1
        ViewOnly = 2
        Disabled = 3
    End Enum
    Protected Overrides Sub Render(ByVal writer As System.Web.UI.HtmlTextWriter)
        On Error Resume Next
        ' Called only for its side effect of making the page emit its postback script; the
        ' returned string is not used.
        Page.GetPostBackEventReference(hfld)
        EnsureChildControls()
        ' The target is built here, not in CreateChildControls, so it reflects property values as
        ' they stand at render time.
        hlnk.NavigateUrl = PopUpCode()
        MyBase.Render(writer)
    End Sub
    Protected Overrides Sub CreateChildControls()
        hfld.ID = "hfld"
        hFileFld.ID = "hfilefld"
        hlnk.ID = "hlnk"
        ' Placeholder target; Render replaces it.
        hlnk.NavigateUrl = "a"
        ' With no text set, the link shows the client ID in brackets, e.g. [QA1], so it is never
        ' blank.
        If Len(hlnk.Text) < 1 Then hlnk.Text = "[" & ClientID & "]"
        Controls.Add(hlnk)
        Controls.Add(hfld)
        Controls.Add(hFileFld)
    End Sub
    Protected Overrides Sub OnInit(ByVal e As System.EventArgs)
        ' Children are created during Init so the hidden fields exist to receive their posted
        ' values.
        EnsureChildControls()
    End Sub
    Private Function PopUpCode() As String
        Dim strPop As String = ""
        Dim shtH, shtAccess As Short
        ' The popup is taller (400 instead of 230) when it also shows the file list.
        shtH = IIf(ShowFileListInPopup, 400, 230)
        shtAccess = CShort(AttachmentAccess)
        ' EditElseView is resolved against Edit permission only for an InfoID above -1; with
        ' InfoID -1 it stays EditElseView and takes the quick-attach branch below.
        If (AttachmentAccess = AttAccess.EditElseView) And (InfoID > -1) Then
            If CanAccess(InfoID, KBAPI.SecPermission.Edit, KBAPI.SecPermission.SecurityAll) Then
                shtAccess = AttAccess.EditOnly
            Else
                shtAccess = AttAccess.ViewOnly
            End If
        End If
        ' Disabled yields an empty string, so the link has no popup.
        If shtAccess = AttAccess.ViewOnly Then
            'View
            strPop = "javascript:" & IGWebAppSecure.Main.JSPopupWindowCall(GetAbsPath(True, True) & "/iKB/InfoNugget/ExtFunc/FileList.aspx?iid=" & InfoID, "fileattach", 500, 400, True, True, True, True)
        ElseIf shtAccess <> AttAccess.Disabled Then
            ' ParseCtrlID gives the popup this control's postback target; the height follows shtH,
            ' while the view popup is fixed at 500x400.
            strPop = "javascript:" & IGWebAppSecure.Main.JSPopupWindowCall(GetAbsPath(True, True) & "/iKB/InfoNugget/ExtFunc/QuickAttach.aspx?" & GenQuickAddQS(TemplateID, InfoID, ParseCtrlID, AutoPostBack, ShowFileListInPopup, AttachmentReplacesFileID, ForceSaveAsFileName, PopupActionAfterUpload), "fileattach", 500, shtH, True, True, True, True)
        End If
        Return strPop
    End Function
    Public Sub RaisePostBackEvent(ByVal eventArgument As String) Implements IPostBackEventHandler.RaisePostBackEvent
        ' Stored before the events fire so handlers read the new SavedFileID.
        ViewState("SavedFileID") = NZInt(hFileFld.Value, -1)
        ' Any mismatch between the argument and the hidden InfoID counts as a change, including
        ' one that differs only in its text form.
        If eventArgument <> hfld.Value Then RaiseEvent OnInfoIDChange(Me, System.EventArgs.Empty)
        If Me.AutoPostBack = KBAPI.PostBack.Always Then RaiseEvent OnFileUploaded(Me, System.EventArgs.Empty)

    End Sub
    ''' <summary>
    ''' Takes the text between the first two single quotes of the generated postback script; e.g.
    ''' __doPostBack('ctl00$QA1','') gives ctl00$QA1.
    ''' </summary>
    Private Function ParseCtrlID() As String
        Dim strP As String
        strP = Page.GetPostBackEventReference(Me)
        strP = Mid(strP, InStr(strP, "'") + 1)
        strP = Left(strP, InStr(strP, "'") - 1)
        Return strP
    End Function
    
End Class
