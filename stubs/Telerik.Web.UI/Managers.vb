' Stand-ins for Telerik's script, style sheet and progress managers: they only add client scripts and styles, so they render nothing.
Namespace Telerik.Web.UI
    Public Class RadScriptManager
        Inherits WebControl
        Protected Overrides Sub Render(ByVal writer As HtmlTextWriter)
        End Sub
    End Class

    Public Class RadStyleSheetManager
        Inherits WebControl
        Protected Overrides Sub Render(ByVal writer As HtmlTextWriter)
        End Sub
    End Class

    Public Class RadProgressManager
        Inherits WebControl
        Protected Overrides Sub Render(ByVal writer As HtmlTextWriter)
        End Sub
    End Class

    Public Class RadProgressArea
        Inherits WebControl
        Protected Overrides Sub Render(ByVal writer As HtmlTextWriter)
        End Sub
    End Class
End Namespace
