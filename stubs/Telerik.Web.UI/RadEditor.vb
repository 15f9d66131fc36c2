' Stand-in for Telerik's RadEditor: a textarea whose HTML content posts back.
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
        End Sub

        Protected Overrides Sub Render(ByVal writer As HtmlTextWriter)
            writer.Write("<textarea name=""" & UniqueID & """ id=""" & ClientID & """ rows=""20"" cols=""80"">")
            writer.Write(HttpUtility.HtmlEncode(Content))
            writer.Write("</textarea>")
        End Sub
    End Class

End Namespace
