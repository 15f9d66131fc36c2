' Stand-in for Telerik's RadEditor: a textarea whose HTML content posts back, a button for each tool of its
' ToolsFile that runs the client command list (Telerik.Web.UI.Editor.CommandList), and getRadEditorObject/pasteHtml.
Imports System.Text.RegularExpressions
Namespace Telerik.Web.UI

    Public Class RadEditor
        Inherits WebControl
        Implements IPostBackDataHandler

        Public Property Content As String
            Get
                Return CStr(If(ViewState("Content"), ""))
            End Get
            Set(ByVal value As String)
                ViewState("Content") = value
            End Set
        End Property

        Public Property Html As String
            Get
                Return Content
            End Get
            Set(ByVal value As String)
                Content = value
            End Set
        End Property

        ''' <summary>Path of the tools XML file; each &lt;tool name="..."/&gt; in it becomes a toolbar button.</summary>
        Public Property ToolsFile As String

        ''' <summary>Name of a client function(editor, args) run before a command; args.set_cancel(true) stops it.</summary>
        Public Property OnClientCommandExecuting As String

        Private Const EditorScript As String = "<script type=""text/javascript"">" &
            "var Telerik = window.Telerik || {}; Telerik.Web = Telerik.Web || {}; Telerik.Web.UI = Telerik.Web.UI || {};" &
            "Telerik.Web.UI.Editor = Telerik.Web.UI.Editor || { CommandList: {} };" &
            "function getRadEditorObject(id) { var t = document.getElementById(id); if (!t) return null; return {" &
            " get_html: function () { return t.value; }, set_html: function (h) { t.value = h; }," &
            " pasteHtml: function (h) { var s = t.selectionStart || 0, e = t.selectionEnd || s; t.value = t.value.substring(0, s) + h + t.value.substring(e); } }; }" &
            "function radEditorCommand(id, name, handler) { var ed = getRadEditorObject(id), args = { cancel: false," &
            " get_commandName: function () { return name; }, set_cancel: function (c) { this.cancel = c; } };" &
            " if (handler && window[handler]) window[handler](ed, args);" &
            " if (!args.cancel && Telerik.Web.UI.Editor.CommandList[name]) Telerik.Web.UI.Editor.CommandList[name](name, ed, args); }" &
            "</script>"

        ''' <summary>The content as plain text, tags removed.</summary>
        Public ReadOnly Property Text As String
            Get
                Return HttpUtility.HtmlDecode(Regex.Replace(Content, "<[^>]*>", ""))
            End Get
        End Property

        Public Function LoadPostData(ByVal postDataKey As String, ByVal postCollection As NameValueCollection) As Boolean Implements IPostBackDataHandler.LoadPostData
            If postCollection(postDataKey) Is Nothing Then Return False
            Content = postCollection(postDataKey)
            Return False
        End Function

        Public Sub RaisePostDataChangedEvent() Implements IPostBackDataHandler.RaisePostDataChangedEvent
        End Sub

        Protected Overrides Sub OnPreRender(ByVal e As EventArgs)
            MyBase.OnPreRender(e)
            Page.RegisterRequiresPostBack(Me)
            Page.ClientScript.RegisterClientScriptBlock(GetType(RadEditor), "RadEditor", EditorScript)
        End Sub

        ''' <summary>
        ''' Telerik's RadEditor renders a rich-text editing area whose built-in tools format the
        ''' content. This stub writes a plain textarea instead, and its tool buttons do nothing
        ''' unless Telerik.Web.UI.Editor.CommandList holds a function of the tool's name.
        ''' </summary>
        Protected Overrides Sub Render(ByVal writer As HtmlTextWriter)
            If Len(ToolsFile) > 0 Then
                Dim tools As New System.Xml.XmlDocument
                tools.Load(Page.MapPath(ToolsFile))
                For Each tool As System.Xml.XmlElement In tools.SelectNodes("//tool[@name]")
                    writer.Write("<button type=""button"" onclick=""radEditorCommand('" & ClientID & "','" & tool.GetAttribute("name") & "','" & OnClientCommandExecuting & "')"">" & HttpUtility.HtmlEncode(tool.GetAttribute("name")) & "</button> ")
                Next
                writer.Write("<br/>")
            End If
            writer.Write("<textarea name=""" & UniqueID & """ id=""" & ClientID & """" & If(Enabled, "", " disabled=""disabled""") & " rows=""20"" cols=""80"">")
            writer.Write(HttpUtility.HtmlEncode(Content))
            writer.Write("</textarea>")
        End Sub
    End Class

End Namespace
