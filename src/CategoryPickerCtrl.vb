''' <summary>
''' Picks a category from the category tree; CategoryID is -1 when none is picked.
''' </summary>
Public Class CategoryPickerCtrl
    Inherits WebControl

    Public Event OnCategoryIDChange(ByVal sender As Object, ByVal e As EventArgs)

    Public Property CategoryID As Integer
        Get
            Return CInt(If(ViewState("CategoryID"), -1))
        End Get
        Set(ByVal value As Integer)
            ViewState("CategoryID") = value
        End Set
    End Property

End Class
