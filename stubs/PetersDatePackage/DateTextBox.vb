' Stand-in for Peter Blum's date package: a text box holding a date as yyyy-MM-dd, read and set through xDate.
Namespace PeterBlum.PetersDatePackage
    Public Class DateTextBox
        Inherits TextBox

        ''' <summary>The date typed, or Nothing (Date.MinValue) when blank or not a date.</summary>
        Public Property xDate As Date
            Get
                Dim d As Date
                If Date.TryParse(Text, Globalization.CultureInfo.InvariantCulture, Globalization.DateTimeStyles.None, d) Then Return d
                Return Nothing
            End Get
            Set(ByVal value As Date)
                Text = If(value = Date.MinValue, "", value.ToString("yyyy-MM-dd"))
            End Set
        End Property
    End Class
End Namespace
