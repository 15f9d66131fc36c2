Imports System.ComponentModel
Imports System.Data.OleDb
Imports Telerik
''' <summary>
''' Web control that keeps the nugget id, link ids and view in hidden inputs so they survive
''' postback. It injects script binding the editor commands AttachKBImage and AttachKBFile to
''' popups. The popup query strings are built from those values and from the special mode.
''' </summary>
<ToolboxData("<{0}:ThumbnailCtrl runat=server></{0}:ThumbnailCtrl>")> _
Public Class ThumbnailCtrl
    Inherits System.Web.UI.WebControls.WebControl
    Implements System.Web.UI.INamingContainer

#Region "Properties"

    ''' <summary>
    ''' Property storage. Each input gets a short id and is added as a child in CreateChildControls,
    ''' which lets posted values restore the properties.
    ''' </summary>
    Protected hfldInfoID As New HtmlControls.HtmlInputHidden
    Protected hfldCurView As New HtmlControls.HtmlInputHidden
    Protected hfldLinkInfoID As New HtmlControls.HtmlInputHidden
    Protected hfldLinkCatID As New HtmlControls.HtmlInputHidden
    Protected litThumbnailHTML As New System.Web.UI.WebControls.Literal

    ''' <summary>
    ''' On read, an empty hidden value is replaced with -1, so an unset control reports -1 rather
    ''' than 0.
    ''' </summary>
    <Category("View"), Bindable(True)> _
    Public Property LinkInfoID() As Integer
        Get
            If Len(hfldLinkInfoID.Value) < 1 Then hfldLinkInfoID.Value = -1
            LinkInfoID = NZInt(hfldLinkInfoID.Value, 0)
        End Get
        Set(ByVal Value As Integer)
            hfldLinkInfoID.Value = Value
        End Set
    End Property

    <Category("View"), Bindable(True)> _
    Public Property LinkCatID() As Integer
        Get
            If Len(hfldLinkCatID.Value) < 1 Then hfldLinkCatID.Value = -1
            LinkCatID = NZInt(hfldLinkCatID.Value, 0)
        End Get
        Set(ByVal Value As Integer)
            hfldLinkCatID.Value = Value
        End Set
    End Property

    <Category("View"), Bindable(True)> _
    Property InfoID() As Integer
        Get
            If Len(hfldInfoID.Value) < 1 Then hfldInfoID.Value = -1
            InfoID = NZInt(hfldInfoID.Value, 0)
        End Get
        Set(ByVal Value As Integer)
            hfldInfoID.Value = Value
        End Set
    End Property


    ''' <summary>
    ''' Stored in the hidden input as the enum's integer and read back through NZInt.
    ''' </summary>
    <Category("View"), Bindable(True)> _
    Property CurView() As KBAPI.ThumbnailCtrlView
        Get
            If [Enum].Parse(GetType(KBAPI.ThumbnailCtrlView), NZInt(hfldCurView.Value, 0)) Is Nothing Then hfldCurView.Value = KBAPI.ThumbnailCtrlView.MainSelection
            CurView = NZInt(hfldCurView.Value, 0)
        End Get
        Set(ByVal Value As KBAPI.ThumbnailCtrlView)
            If [Enum].Parse(GetType(KBAPI.ThumbnailCtrlView), NZInt(Value, 0)) Is Nothing Then Value = KBAPI.ThumbnailCtrlView.MainSelection
            hfldCurView.Value = Value
        End Set
    End Property

    ''' <summary>
    ''' Kept in the control's Attributes collection, so it renders as an attribute on the control's
    ''' outer tag. The "edtRT" default is applied only when the property is set, not when it is
    ''' read.
    ''' </summary>
    <Category("View"), Bindable(True)> _
    Property RichTextEditorClientID() As String
        Get
            Return Attributes("EditorClientID")
        End Get
        Set(ByVal Value As String)
            If Len(Value) < 1 Then Value = "edtRT"
            Attributes("EditorClientID") = Value
        End Set
    End Property
    ''' <summary>
    ''' Read as False until the property is set, because a missing ViewState entry is first stored
    ''' as "False".
    ''' </summary>
    <Description("Sets whether the iframe has a border"), Category("Appearance"), Bindable(False)> _
    Property FrameBorder() As Boolean
        Get
            If Len(ViewState("FrmBdr")) < 1 Then ViewState("FrmBdr") = "False"
            FrameBorder = (ViewState("FrmBdr") = "True")
        End Get
        Set(ByVal Value As Boolean)
            ViewState("FrmBdr") = Value
        End Set
    End Property

#End Region

#Region "Rendering"

    ''' <summary>
    ''' On Error Resume Next lets rendering continue even if registering the postback reference or
    ''' creating the children fails.
    ''' </summary>
    Protected Overrides Sub Render(ByVal writer As System.Web.UI.HtmlTextWriter)
        On Error Resume Next
        Call Page.GetPostBackEventReference(Me)
        Call EnsureChildControls()

        MyBase.Render(writer)
    End Sub

#End Region

    '// NOTE: need to override this method with nothing, else in the Design (IDE), invoking DebugInfo.EnsureChildControls
    '//       will instantiate a new instance of this class and that happens to invoke Page_Load, causing Page_Load to
    '//       call form (ie parent) information, which cannot be located, causing error
    Protected Overrides Sub OnInit(ByVal e As System.EventArgs)
        ' Creating the children at Init puts the hidden inputs in the tree before postback data
        ' loads, so their values restore.
        EnsureChildControls()
    End Sub

    ''' <summary>
    ''' The fixed ids give stable unique ids inside this naming container, and posted values map
    ''' back to them. The literal has no id because it only carries generated script.
    ''' </summary>
    Protected Overrides Sub CreateChildControls()
        hfldInfoID.ID = "hfldi"
        Me.Controls.Add(hfldInfoID)

        hfldCurView.ID = "hfldv"
        Me.Controls.Add(hfldCurView)

        hfldLinkInfoID.ID = "hfldl"
        Me.Controls.Add(hfldLinkInfoID)

        hfldLinkCatID.ID = "hfldc"
        Me.Controls.Add(hfldLinkCatID)

        Me.Controls.Add(litThumbnailHTML)
    End Sub

    ''' <summary>
    ''' Builds a full-size iframe to the selector page. frameborder='no' is added only when
    ''' FrameBorder is False.
    ''' </summary>
    Private Function GenerateIFrameThumbnails() As String
        Dim sHTML = "<" & "iframe src='" & GetAbsPath(True, True) & "/iKB/InfoNugget/ExtFunc/ThumbnailSelector.aspx?" & GenThumbnailCtrlQS(InfoID, CurView, LinkInfoID, LinkCatID, ParseCtrlID) & GenSpecialModeQS() & "' style='height:100%; width:100%' " & IIf(FrameBorder, "", "frameborder='no'") & "></" & "iframe>"

        Return sHTML
    End Function


    ''' <summary>
    ''' The script is placed in litThumbnailHTML and reaches the page when that child renders. The
    ''' empty string is returned. Both commands open their selector in the AttachedFiles view,
    ''' whatever CurView holds.
    ''' </summary>
    Private Function GenerateThumbnailsURL() As String
        Dim sHTML = ""
        litThumbnailHTML.Text = "<script type='text/javascript'>" & _
            "Telerik.Web.UI.Editor.CommandList['AttachKBImage'] = function(commandName, editor, args) {" & _
                IGWebAppSecure.Main.JSPopupWindowCall(GetAbsPath(True, True) & "/iKB/InfoNugget/ExtFunc/ThumbnailSelector.aspx?" & GenThumbnailCtrlQS(InfoID, KBAPI.ThumbnailCtrlView.AttachedFiles, LinkInfoID, LinkCatID, ParseCtrlID) & GenSpecialModeQS, "Thumbnails", 220, 500, True, True, True, True) & _
                "return false;" & _
            "};" & _
            "Telerik.Web.UI.Editor.CommandList['AttachKBFile'] = function(commandName, editor, args) {" & _
                IGWebAppSecure.Main.JSPopupWindowCall(GetAbsPath(True, True) & "/iKB/InfoNugget/ExtFunc/FileSelector.aspx?" & GenThumbnailCtrlQS(InfoID, KBAPI.ThumbnailCtrlView.AttachedFiles, LinkInfoID, LinkCatID, ParseCtrlID) & GenSpecialModeQS, "Files", 220, 500, True, True, True, True) & _
                "return false;" & _
            "};" & _
           "</script>"

        Return sHTML
    End Function

    ''' <summary>
    ''' Takes the text between the first two single quotes of the postback reference, for example
    ''' "__doPostBack('ctl00$t','')" gives "ctl00$t". It relies on the reference containing a quoted
    ''' id.
    ''' </summary>
    Private Function ParseCtrlID() As String
        Dim sReturn = Page.GetPostBackEventReference(Me)
        sReturn = Mid(sReturn, InStr(sReturn, "'") + 1)
        sReturn = Left(sReturn, InStr(sReturn, "'") - 1)
        Return sReturn
    End Function

#Region "Special Modes"

    Enum ThumbnailSpecialMode
        None
        ViewTemplate
        Edit
        NuggetWVersion
    End Enum

    ''' <summary>
    ''' Saved in ViewState, so the mode persists across postbacks. It must be set before PreRender
    ''' to affect the generated script.
    ''' </summary>
    Friend Sub EnableSpecialMode(ByVal Mode As ThumbnailSpecialMode, Optional ByVal Param As String = "")
        ViewState("SpecialMode") = Mode
        ViewState("SpecialModeParam") = Param
    End Sub

    ''' <summary>
    ''' Turns the stored mode into a query fragment: NuggetWVersion with "3" gives "&amp;vn=3", and
    ''' Edit gives "&amp;tm=" plus the parameter. None or an unknown value gives "".
    ''' </summary>
    Private Function GenSpecialModeQS() As String
        Dim sGenSpecialModeQS As String = ""

        Select Case NZInt(ViewState("SpecialMode"), 0)
            Case ThumbnailSpecialMode.NuggetWVersion
                sGenSpecialModeQS = "&vn=" & ViewState("SpecialModeParam")
            Case ThumbnailSpecialMode.Edit
                sGenSpecialModeQS = "&tm=" & ViewState("SpecialModeParam")
            Case ThumbnailSpecialMode.ViewTemplate
                sGenSpecialModeQS = "&lk=1"
        End Select

        Return sGenSpecialModeQS
    End Function

#End Region

    ''' <summary>
    ''' GenerateThumbnailsURL is called here, before Render, so the literal is filled in time. The
    ''' block registered under "ThumbnailDlg" holds only its empty return value.
    ''' </summary>
    Protected Overrides Sub OnPreRender(ByVal e As System.EventArgs)
        Page.RegisterClientScriptBlock("ThumbnailDlg", GenerateThumbnailsURL)
    End Sub

End Class
