' Stand-in for BizCubeMain's print and report rendering: computes its HTML from its inputs.
Namespace BizCubeMain

    Public Class PrintMain

        ''' <summary>
        ''' Keyword parsing of a folio's HTML: {InfoID} and {Version} become the folio's values.
        ''' </summary>
        Public Shared Function TransmorgifyText(ByVal HTML As String, ByVal ConnStr As String, ByVal InfoID As String, ByVal Version As String, ByVal Opt1 As String,
                                                ByVal Opt2 As Boolean, ByVal Opt3 As Boolean, ByVal Opt4 As Boolean, ByVal Opt5 As String, ByVal Opt6 As Boolean, ByVal Opt7 As String) As String
            Return HTML.Replace("{InfoID}", InfoID).Replace("{Version}", Version)
        End Function

    End Class

End Namespace
