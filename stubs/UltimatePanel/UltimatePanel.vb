' Stand-in for Karamasoft's UltimatePanel: shows a panel XML's groups and items as postback links (skeleton: owner fills in).
Namespace Karamasoft.WebControls
    Public Class PanelClickEventArgs
        Inherits EventArgs
        Public Property PostBackValue As String
    End Class

    Public Class UltimatePanel
        Inherits WebControl

        Public Event Click(ByVal sender As Object, ByVal e As EventArgs)
    End Class
End Namespace
