' Stand-ins for the sign-in service's picker controls: plain text boxes that post back what the code reads.
Namespace IGWebAppSecure

    ''' <summary>The security targets as text, e.g. {Everyone};{alice}.</summary>
    Public Class TargetPickerTextBox
        Inherits TextBox
    End Class

    ''' <summary>A person picked by login ID, typed as a number (-1 when none).</summary>
    Public Class PersonPickerTextBox
        Inherits TextBox

        Public Property LoginID As Integer
            Get
                Dim id As Integer
                If Not Integer.TryParse(Text, id) Then id = -1
                Return id
            End Get
            Set(ByVal value As Integer)
                Text = If(value > 0, CStr(value), "")
            End Set
        End Property
    End Class

End Namespace
