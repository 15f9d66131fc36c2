' Renders a pair of popup links for attaching a rich-text file to a folio and for choosing a
' template, and reports back through postbacks what the popup changed. The current folio and file
' IDs live in two hidden fields, while template and naming settings sit in ViewState. At render
' time the links are built into javascript popup URLs carrying those values and this control's
' postback target. When the popup posts back an "infoID|fileID" argument, RaisePostBackEvent
' compares it with the hidden fields and raises the matching events.
Imports System.ComponentModel
Imports System.Web.UI
Imports System.Web.UI.WebControls
Imports IGWebAppSecure.Main

<DefaultProperty("Text"), ToolboxData("<{0}:RichTextAttachFile runat=server></{0}:RichTextAttachFile>")> Public Class RichTextAttachFile
    Inherits System.Web.UI.WebControls.WebControl
    Implements INamingContainer
    Implements IPostBackEventHandler

    ''' <summary>
    ''' Holds InfoID as text; every value of zero or below is stored as "-1".
    ''' </summary>
    Private WithEvents hfldInfoID As New System.Web.UI.HtmlControls.HtmlInputHidden
    ''' <summary>
    ''' Holds FileID as text, with "-1" standing for no file, in the same way as hfldInfoID.
    ''' </summary>
    Protected hfldFileID As New System.Web.UI.HtmlControls.HtmlInputHidden

    ' Child controls
    Private hlnk As New System.Web.UI.WebControls.HyperLink
    Private hTSlnk As New System.Web.UI.WebControls.HyperLink
    Private lblfiller1 As New Label
    Private lblfiller2 As New Label
    Private lblfiller3 As New Label

    'Events
    '''<comment>A change to the infoID indicates that the editor now has a different (new) infoID</comment>
    Public Event OnInfoIDChange As EventHandler
    Public Event OnFileSaved As EventHandler    'if FileSavemode is saved, this event is raised when the file is saved
    ''' <summary>
    ''' Raised from RaisePostBackEvent when the posted file ID differs from the hidden file field.
    ''' </summary>
    Public Event OnNewFileSaved As EventHandler

    ' properties
    <Bindable(True), Category("Data")> Public Property InfoID() As Integer
        Get
            ' If the hidden value cannot be converted, the error resumes on the next line, so the
            ' second Return yields -1.
            On Error Resume Next
            EnsureChildControls()
            Return CInt(hfldInfoID.Value)
            Return -1
        End Get
        Set(ByVal value As Integer)
            ' Setting 0 or a negative value stores "-1", so the getter then returns -1 rather than
            ' the value given.
            On Error Resume Next
            EnsureChildControls()
            If value > 0 Then
                hfldInfoID.Value = CStr(value)
            Else
                hfldInfoID.Value = CStr(-1)
            End If
        End Set
    End Property

    <Bindable(True), Category("Data")> Public Property FileID() As Integer
        Get
            On Error Resume Next
            EnsureChildControls()
            Return CInt(hfldFileID.Value)
            Return -1
        End Get
        Set(ByVal value As Integer)
            On Error Resume Next
            EnsureChildControls()
            If value > 0 Then
                hfldFileID.Value = CStr(value)
            Else
                hfldFileID.Value = CStr(-1)
            End If
        End Set
    End Property
    <Bindable(True), Category("Data")> Public Property TemplateID() As String
        Get
            ' Reading with nothing set writes "QuickAdd" into ViewState, so the default is
            ' persisted from then on.
            If Len(ViewState("TemplateID")) < 1 Then ViewState("TemplateID") = "QuickAdd"
            Return CStr(ViewState("TemplateID"))
        End Get
        Set(ByVal value As String)
            ViewState("TemplateID") = value
        End Set
    End Property
    ''' <summary>
    ''' Empty unless set, which keeps the template selector link hidden at render.
    ''' </summary>
    <Bindable(True), Category("Data")> Public Property TemplateCategory() As String
        Get

            Return CStr(ViewState("TemplateCategory"))
        End Get
        Set(ByVal value As String)
            ViewState("TemplateCategory") = value
        End Set
    End Property
    <Bindable(True), Category("Data")> Public Property DefaultFileName() As String
        Get
            ' Like TemplateID, an empty value is replaced by "Untitled" and saved on first read.
            If Len(ViewState("DefaultFileName")) < 1 Then ViewState("DefaultFileName") = "Untitled"
            Return CStr(ViewState("DefaultFileName"))
        End Get
        Set(ByVal value As String)
            ViewState("DefaultFileName") = value
        End Set
    End Property

    'Appearance

    <Bindable(True), Category("Appearance")> Overloads Property Text() As String
        Get
            Return hlnk.Text
        End Get
        Set(ByVal value As String)
            hlnk.Text = value
        End Set
    End Property
    <Bindable(True), Category("Appearance")> Overloads Property TemplateSelectorText() As String
        Get
            Return hTSlnk.Text
        End Get
        Set(ByVal value As String)
            hTSlnk.Text = value
        End Set
    End Property
    <Bindable(False), Category("Appearance")> Overloads Property ImageCssClass() As String
        Get
            ' Kept in the Attributes collection rather than ViewState, so WebControl also writes
            ' it onto the outer tag.
            Return MyBase.Attributes.Item("ImageCssClass")
        End Get
        Set(ByVal value As String)
            MyBase.Attributes.Item("ImageCssClass") = value
        End Set
    End Property
    <Bindable(False), Category("Appearance"), DefaultValue(True)> Overloads Property ShowImage() As Boolean
        Get
            ' Attributes hold strings, so True is stored as text and converted back on return.
            If Len(MyBase.Attributes("ShowImage")) < 1 Then MyBase.Attributes("ShowImage") = True
            Return MyBase.Attributes("ShowImage")
        End Get
        Set(ByVal value As Boolean)
            MyBase.Attributes("ShowImage") = value
        End Set
    End Property

    <Bindable(True), Category("Appearance")> Overloads Property ImageUrl() As String
        Get
            Return hlnk.ImageUrl
        End Get
        Set(ByVal value As String)
            hlnk.ImageUrl = value
        End Set
    End Property
    <Bindable(True), Category("Appearance")> Overloads Property TemplateSelectorImageUrl() As String
        Get
            Return hTSlnk.ImageUrl
        End Get
        Set(ByVal value As String)
            hTSlnk.ImageUrl = value
        End Set
    End Property
    <Bindable(False), Category("Behavior"), _
    Description("Sets the situations under which the control causes a postback")> Property AutoPostBack() As RichTextPostBack
        Get
            ' Defaults to OnInfoFileIDChange; this value is cast to PostBack and passed to both
            ' popups.
            If Len(ViewState("APB")) < 1 Then ViewState("APB") = RichTextPostBack.OnInfoFileIDChange
            Return ViewState("APB")
        End Get
        Set(ByVal value As RichTextPostBack)
            ViewState("APB") = value
        End Set
    End Property

    ' rendering
    Protected Overrides Sub Render(ByVal writer As System.Web.UI.HtmlTextWriter)
        On Error Resume Next
        Page.GetPostBackEventReference(hfldInfoID) 'get postback to register control
        EnsureChildControls()
        ' Popup URLs are recomputed on each render, so they always carry the current InfoID,
        ' FileID and settings.
        If Enabled And Visible Then
            hlnk.NavigateUrl = PopUpCode()
            ' The attach link needs an existing folio; with InfoID -1 it is hidden, while the "("
            ' and ")" fillers stay visible.
            hlnk.Visible = (InfoID > 0)
            ' see if selector is to be visible
            hTSlnk.NavigateUrl = SelectorPopUpCode()
            hTSlnk.Visible = Len(TemplateCategory) > 0
            ' The ") (" separator appears only when both links show, giving "(attach) (selector)".
            lblfiller2.Visible = hTSlnk.Visible And hlnk.Visible

        Else
            hlnk.Visible = False
            hTSlnk.Visible = False
            lblfiller1.Visible = False
            lblfiller2.Visible = False
            lblfiller3.Visible = False
        End If
        MyBase.Render(writer)

    End Sub
    ''' <summary>
    ''' Building the children at init gives the hidden fields their IDs before posted form values
    ''' are loaded into them.
    ''' </summary>
    Protected Overrides Sub OnInit(ByVal e As System.EventArgs)
        EnsureChildControls()
    End Sub


    Protected Overrides Sub CreateChildControls()
        ' Fixed child IDs keep the hidden fields' names stable across requests, so posted values
        ' map back to them.
        hfldInfoID.ID = "hfldi"
        hfldFileID.ID = "hfldf"

        hlnk.NavigateUrl = "#"
        hTSlnk.NavigateUrl = "#"
        lblfiller1.Text = "("
        lblfiller2.Text = ") ("
        lblfiller3.Text = ")"
        ' Without set text the link shows the client ID in brackets, such as "[ctl00_rta]".
        If Len(hlnk.Text) < 1 Then hlnk.Text = "[" & ClientID & "]"
        If Len(hTSlnk.Text) < 1 Then hTSlnk.Text = "[TS" & ClientID & "]"


        ' The order added here is the rendered order: "(", attach link, ") (", selector link, ")",
        ' then the hidden fields.
        Me.Controls.Add(lblfiller1)
        Me.Controls.Add(hlnk)

        Me.Controls.Add(lblfiller2)
        Me.Controls.Add(hTSlnk)
        Me.Controls.Add(lblfiller3)
        Me.Controls.Add(hfldInfoID)
        Me.Controls.Add(hfldFileID)


    End Sub


    Private Function PopUpCode() As String
        ' Opens RichTextAttach.aspx in a 750x550 window named "fileattach", passing TemplateID,
        ' InfoID, this control's postback target, FileID, the postback mode, DefaultFileName and
        ' -1.
        PopUpCode = "javascript:" & JSPopupWindowCall(GetAbsPath(True, True) & "/iKB/InfoNugget/ExtFunc/RichTextAttach.aspx?" & _
                            GenRichTextAttachQS(TemplateID, InfoID, ParseCtrlID(), FileID, CType(AutoPostBack, PostBack), DefaultFileName, -1), _
                            "fileattach", 750, 550, True, True, True, True)

    End Function
    Private Function SelectorPopUpCode() As String
        ' Same query string as PopUpCode, except that TemplateCategory replaces TemplateID; the
        ' page opens in a 650x325 window.
        SelectorPopUpCode = "javascript:" & JSPopupWindowCall(GetAbsPath(True, True) & "/iKB/InfoNugget/ExtFunc/RichTextTemplateSelector.aspx?" & _
                                        GenRichTextAttachQS(TemplateCategory, InfoID, ParseCtrlID(), FileID, CType(AutoPostBack, PostBack), DefaultFileName, -1), _
                                        "templateselector", 650, 325, True, True, True, True)

    End Function

    Public Sub RaisePostBackEvent(ByVal eventArgument As String) Implements IPostBackEventHandler.RaisePostBackEvent

        ' Expects exactly "infoID|fileID"; any other count is logged and no event is raised.
        Dim value() As String = Split(eventArgument, "|")
        If value.Length <> 2 Then
            ' we have an error
            ModuleLog("PB err for RichTextAttachFile: " & ClientID & " - return param count <> 2", SeverityLvl.ErrorNotify, False, False)

        Else
            ' Each value is compared as text with its hidden field: "42|7" against "42" and "-1"
            ' raises only OnNewFileSaved.
            If value(0) <> hfldInfoID.Value Then
                RaiseEvent OnInfoIDChange(Me, EventArgs.Empty)
            End If
            If value(1) <> hfldFileID.Value Then
                RaiseEvent OnNewFileSaved(Me, EventArgs.Empty)
            End If
            ' With Always, OnFileSaved fires on every well-formed postback, even if neither ID
            ' changed.
            If AutoPostBack = RichTextPostBack.Always Then RaiseEvent OnFileSaved(Me, EventArgs.Empty)
        End If


    End Sub
    ' find which id was postbacked upon

    Private Function ParseCtrlID() As String

        ' Takes the text between the first two single quotes of the postback reference, so
        ' "__doPostBack('ctl00$rta','')" yields "ctl00$rta"; this relies on the reference holding
        ' a quoted target.
        Dim sPostBackRef, sAfterQuote, sCtrlID As String

        sPostBackRef = Page.GetPostBackEventReference(Me)
        sAfterQuote = Mid(sPostBackRef, InStr(sPostBackRef, "'") + 1)
        sCtrlID = Left(sAfterQuote, InStr(sAfterQuote, "'") - 1)
        Return sCtrlID

    End Function


End Class
