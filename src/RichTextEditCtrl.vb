Imports System.ComponentModel
Imports System.Web.UI
Imports System.Web.UI.WebControls

''' <summary>
''' Wraps a RadEditor and a thumbnail control. InfoID, Version, Filename and FileID are kept in
''' ViewState. LoadNugget or NewNugget must set InfoID before files can be loaded or saved.
''' </summary>
<DefaultProperty("Text"), ToolboxData("<{0}:RichTextEditCtrl runat=server></{0}:RichTextEditCtrl>")> Public Class RichTextEditCtrl
    Inherits System.Web.UI.WebControls.WebControl
    Implements INamingContainer

    'Editor Child Controls
    Protected litRichTextEdit As New Literal

    Protected rte As New Telerik.Web.UI.RadEditor
    Protected tbc As New ThumbnailCtrl


    'Editor Properties

    <Bindable(True), Category("Appearance"), Description("RichText Editor ToolsFile")> Overloads Property ToolsFile() As String
        Get
            Return rte.ToolsFile
        End Get
        Set(ByVal value As String)
            rte.ToolsFile = value
        End Set
    End Property
    <Bindable(True), Category("File Saving"), Description("The folio ID context")> Overloads ReadOnly Property InfoID() As Integer
        Get
            ' An unset InfoID is stored as -1, which keeps the editor disabled until a folio is
            ' loaded or created.
            If Len(ViewState("InfoID")) < 1 Then ViewState("InfoID") = -1
            Return NZInt(ViewState("InfoID"), 0)
        End Get
    End Property
    <Bindable(True), Category("File Saving"), Description("Sets the Template used to create a new folio")> Overloads Property TemplateID() As String
        Get
            Return CStr(ViewState("TemplateID"))
        End Get
        Set(ByVal value As String)
            ViewState("TemplateID") = value
        End Set
    End Property
    <Bindable(True), Category("File Saving"), Description("The name of the file currently being edited")> Overloads ReadOnly Property EditedFilename() As String
        Get
            Return CStr(ViewState("Filename"))
        End Get
    End Property


    ' Editor Rendering
    ' =================
    Protected Overrides Sub Render(ByVal writer As System.Web.UI.HtmlTextWriter)
        On Error Resume Next
        EnsureChildControls()

        MyBase.Render(writer)
    End Sub

    Protected Overrides Sub OnInit(ByVal e As System.EventArgs)
        MyBase.OnInit(e)
        EnsureChildControls()
    End Sub

    Protected Overrides Sub CreateChildControls()
        'Build the editor

        rte.OnClientCommandExecuting = "OnClientCommandExecuting"
        ' Size is copied once when the children are built during OnInit, so later changes to
        ' Height or Width do not reach the editor.
        rte.Height = Height
        rte.Width = Width
        rte.ID = "rte"
        Me.Controls.Add(rte)
        tbc.ID = "tbc"
        Me.Controls.Add(tbc)
    End Sub

    Protected Overrides Sub OnPreRender(ByVal e As System.EventArgs)
        MyBase.OnPreRender(e)
        ' Set in PreRender so it reflects LoadNugget or NewNugget calls made during page events.
        rte.Enabled = InfoID > 0
        tbc.InfoID = InfoID
        ' The editor's ClientID is final by PreRender, once it sits in the control tree.
        tbc.RichTextEditorClientID = rte.ClientID
    End Sub


    ' Editor Functions
    ' =================


    ''' <summary>
    ''' Loads the file requested. LoadNugget must be called first!!
    ''' Auto-populates HTML to editor after loading the file.
    ''' </summary>
    ''' <param name="Filename">The Filename relative to InfoID's folder directory</param>
    ''' <param name="ErrMsg">Returns the function specific error message</param>
    ''' <param name="ClearHTMLIfNotFound">If true, then set the RTE HTML content to blank if not found</param>
    ''' <returns>Boolean - true on success otherwise false</returns>
    ''' <remarks></remarks>
    Public Function LoadFile(ByVal Filename As String, _
                             Optional ByRef ErrMsg As String = "", _
                             Optional ByVal ClearHTMLIfNotFound As Boolean = False) As Boolean
        Dim bSuccess As Boolean
        Dim dtFile As DataTable

        bSuccess = False
        dtFile = Nothing
        ' Uses the version stored by LoadNugget or NewNugget. Without one, CStr(Nothing) passes
        ' "".
        If GetKBFileRecord(InfoID, CStr(ViewState("Version")), Filename, dtFile) Then

            ' Filename and FileID change only on success. After a failure, SaveFileOverwrite still
            ' targets the previously loaded file.
            If SetEditorHTML(NZInt(dtFile.Rows(0).Item("FileID"), 0), rte, ErrMsg) Then

                ViewState("Filename") = Filename
                ViewState("FileID") = NZInt(dtFile.Rows(0).Item("FileID"), 0)
                bSuccess = True
            End If
        Else
            ' Clearing applies only when no record is found. When a record is found but loading
            ' fails, SetEditorHTML has already emptied the editor.
            If ClearHTMLIfNotFound Then rte.Content = ""
            ErrMsg = ErrMsg & "<LI>Unable to load file " & Filename & " as it may not exist"
        End If
        Return bSuccess
    End Function

    Public Overloads Function LoadNugget(ByVal InfoID As Integer, Optional ByRef ErrMsg As String = "") As Boolean


        LoadNugget = False
        If InfoID > 0 Then
            ' On denial or a bad id, the previous InfoID stays in ViewState.
            If CanAccess(InfoID, SecPermission.Edit, SecPermission.SecurityAll) Then
                ViewState("InfoID") = InfoID
                ' The version is fixed here, and every later load, list and save uses it.
                ViewState("Version") = GetRelevantVer(InfoID, True)
                LoadNugget = True
            Else
                ErrMsg = ErrMsg & "<LI>I'm sorry you do not have permissions to attach / edit files for this folio. Please check with your administrator."
            End If
        Else
            ErrMsg = ErrMsg & "<LI>I'm sorry the folio you requested has either been removed or is invalid"
        End If
    End Function

    ''' <summary>
    ''' Creates a new folio based on the template specified by <value>TemplateID</value>
    ''' </summary>
    ''' <param name="ErrMsg">Returns the function specific error message</param>
    ''' <returns>Integer - the InfoID of the newly create folio if success, otherwise <value>0</value></returns>
    ''' <remarks></remarks>
    Public Function NewNugget(Optional ByRef ErrMsg As String = "") As Integer
        Dim NewID, ShellID As Integer
        Dim NewVer As String

        NewID = 0
        ShellID = GetNuggetTemplateInfoID(TemplateID)
        NewVer = ""
        ' A template id that maps to no folio yields an InfoID below 1.
        If ShellID < 1 Then
            ErrMsg = ErrMsg & "<LI>Unable to load template. If this persists, please contact your system administrator."
        Else
            If CloneNugget(ShellID, NewID, NewVer, ErrMsg) Then

                ' The cloned folio becomes the current context, exactly as after LoadNugget.
                ViewState("InfoID") = NewID
                ViewState("Version") = NewVer

            Else
                ErrMsg = ErrMsg & "<LI>Unable to create a new Folio from the specified template '" & TemplateID & "'. If this persists, please contact your system administrator"
            End If
        End If

        ' Returns 0 whenever the template is missing or the clone fails.
        Return NewID


    End Function

    ''' <summary>
    ''' Fills returnFilesTable with the attached files to the InfoID. If the table is null then function creates the table and returns it via the ByRef variable which then needs to be attached to a data view
    ''' </summary>
    ''' <param name="ErrMsg">Returns the function specific error message</param>
    ''' <param name="FilterByExtension">CSV list of file extensions to solely filter by (e.g. "html,htm,jpg.gif,png")</param>
    ''' <returns>A datatable of the nugget file list</returns>
    ''' <remarks></remarks>
    Public Function GetAttachedFiles(Optional ByRef ErrMsg As String = "", Optional ByVal FilterByExtension As String = "html,htm") As DataTable
        Dim dtFiles As DataTable = Nothing
        ' The default filter "html,htm" lists only the pages the editor can open.
        GetNuggetFilesDT(InfoID, CStr(ViewState("Version")), dtFiles, True, FilterByExtension, ErrMsg)
        Return dtFiles

    End Function
    ''' <summary>
    ''' Saves the Editor HTML to the nugget information item specified by InfoID. Upon saving the file (being new), EditedFilename is set to the fllename, and the ViewState("FileID") is populated if a success
    ''' </summary>
    ''' <param name="Filename">The name of the file to save as</param>
    ''' <param name="ErrMsg">Returns the function specific error message</param>
    ''' <returns>Boolean - true if success, false otherwise</returns>
    ''' <remarks></remarks>
    Public Function SaveFileAsNew(ByVal Filename As String, Optional ByRef ErrMsg As String = "") As Boolean
        Dim iFileID As Integer
        ' An empty name is saved as "Untitled".
        If Len(Filename) < 1 Then Filename = "Untitled"

        ' File type 2 is the not-fulltext-indexed type. Sort order is 0 and there is no long
        ' description.
        iFileID = SaveNuggetEditorHTML(rte.Content, InfoID, CStr(ViewState("Version")), "", Filename, 0, Nothing, 2, ErrMsg)
        If iFileID > 0 Then ' Then set the KBFile record info
            ViewState("Filename") = Filename
            ViewState("FileID") = iFileID

        End If
        Return iFileID > 0
    End Function
    Public Function SaveFileOverwrite(Optional ByVal Filename As String = Nothing, _
                                        Optional ByRef ErrMsg As String = "") As Boolean
        Dim iFileID As Integer
        Dim bSuccess As Boolean
        bSuccess = False
        ' Without a name, the file is saved under the current EditedFilename.
        If Len(Filename) < 1 Then Filename = EditedFilename
        iFileID = NZInt(ViewState("FileID"), 0)
        ' Requires an earlier LoadFile or SaveFileAsNew. Otherwise it returns False and leaves
        ' ErrMsg untouched.
        If iFileID > 0 Then
            iFileID = SaveOverNuggetEditorHTML(rte.Content, InfoID, CStr(ViewState("Version")), iFileID, Nothing, Filename, 0, Nothing, 2, ErrMsg)

            If iFileID > 0 Then ' Then set the KBFile record info
                ViewState("Filename") = Filename
                ViewState("FileID") = iFileID
                bSuccess = True
            End If
        End If

        Return bSuccess

    End Function

End Class
