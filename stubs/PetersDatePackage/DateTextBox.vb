' Stand-in for Peter Blum's date package: a text box holding a date, read and set through xDate; written in the
' short date pattern of xDateTimeFormatInfo when one is given (else yyyy-MM-dd), read in that pattern or any plain form.
Namespace PeterBlum.PetersDatePackage

    Public Enum AllowMonthNames
        No = 0
        Parse = 1
        ParseAndFormat = 2
    End Enum

    ''' <summary>The popup calendar's settings (the stand-in shows no calendar).</summary>
    Public Class PopupCalendar
        Public Property xAutoSharedCalendarB As Boolean
    End Class

    Public Class DateTextBox
        Inherits TextBox

        Public Property xDateTimeFormatInfo As Globalization.DateTimeFormatInfo
        Public Property xAllowMonthNames As AllowMonthNames
        Public ReadOnly Property xPopupCalendar As New PopupCalendar

        ''' <summary>The date typed, or Nothing (Date.MinValue) when blank or not a date.</summary>
        Public Property xDate As Date
            Get
                Dim d As Date
                If xDateTimeFormatInfo IsNot Nothing AndAlso Date.TryParseExact(Text, xDateTimeFormatInfo.ShortDatePattern, xDateTimeFormatInfo, Globalization.DateTimeStyles.AllowWhiteSpaces, d) Then Return d
                If Date.TryParse(Text, Globalization.CultureInfo.InvariantCulture, Globalization.DateTimeStyles.None, d) Then Return d
                Return Nothing
            End Get
            Set(ByVal value As Date)
                Text = If(value = Date.MinValue, "", If(xDateTimeFormatInfo Is Nothing, value.ToString("yyyy-MM-dd"), value.ToString(xDateTimeFormatInfo.ShortDatePattern, xDateTimeFormatInfo)))
            End Set
        End Property
    End Class
End Namespace
