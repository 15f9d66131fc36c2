''' <summary>
''' Pages a DataGrid over a SELECT built from its parts, and fills the paging panel.
''' </summary>
Public Class DGPaging2

    Public Enum Paging
        RegenPagingAndGrid
        RegenGridOnly
        GotoFirstPage
        GotoPrevPage
        GotoNextPage
        GotoLastPage
    End Enum

End Class
