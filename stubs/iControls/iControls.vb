' Stand-ins for the iControls web controls: plain WebControls that render working HTML and post back.
Imports CMSDLL.DatabaseLayer

Namespace iControls

    ''' <summary>A drop-down list that fills itself with the rows of SQLString through ConnectionString on Populate:
    ''' text and value from DataTextField and DataValueField (else the second and first columns), after an optional blank item.</summary>
    Public Class iDropDownList
        Inherits DropDownList

        Public Property SQLString As String
        Public Property ConnectionString As String

        Public Sub Populate(Optional ByVal AddBlank As Boolean = False, Optional ByVal BlankText As String = "", Optional ByVal BlankValue As String = "")
            Dim dt As DataTable = Nothing
            Items.Clear()
            If AddBlank Then Items.Add(New ListItem(BlankText, BlankValue))
            If SQLFillTable(ConnectionString, SQLString, dt, 120) <= 0 Then Exit Sub
            Dim txtCol As String = If(String.IsNullOrEmpty(DataTextField), dt.Columns(If(dt.Columns.Count > 1, 1, 0)).ColumnName, DataTextField)
            Dim valCol As String = If(String.IsNullOrEmpty(DataValueField), dt.Columns(0).ColumnName, DataValueField)
            For Each rw As DataRow In dt.Rows
                Items.Add(New ListItem(CStr(rw(txtCol)), CStr(rw(valCol))))
            Next
        End Sub
    End Class

    ''' <summary>A link button that asks for confirmation on the client before it posts back.</summary>
    Public Class ConfirmationLinkButton
        Inherits LinkButton

        Public Property ConfirmationMessage As String

        Protected Overrides Sub OnPreRender(ByVal e As EventArgs)
            MyBase.OnPreRender(e)
            If Not String.IsNullOrEmpty(ConfirmationMessage) Then OnClientClick = "if (!confirm('" & HttpUtility.JavaScriptStringEncode(ConfirmationMessage) & "')) return false;"
        End Sub
    End Class

    ''' <summary>A button that asks ConfirmationMessage on the client first when ShowMessage is set.</summary>
    Public Class SingleClickConfirmationButton
        Inherits Button

        Public Property ShowMessage As Boolean
        Public Property ConfirmationMessage As String = "Are you sure?"

        Protected Overrides Sub OnPreRender(ByVal e As EventArgs)
            MyBase.OnPreRender(e)
            If ShowMessage Then OnClientClick = "if (!confirm('" & HttpUtility.JavaScriptStringEncode(ConfirmationMessage) & "')) return false;"
        End Sub
    End Class

    ''' <summary>Keeps the page's scroll position across postbacks: a hidden field that scrolling writes and the next load reads back.</summary>
    Public Class ScrollMem
        Inherits WebControl

        Protected Overrides Sub Render(ByVal writer As HtmlTextWriter)
            writer.Write("<input type=""hidden"" id=""" & ClientID & """ name=""" & UniqueID & """ value=""" & HttpUtility.HtmlAttributeEncode(Page.Request.Form(UniqueID)) & """ />")
            writer.Write("<script type=""text/javascript"">(function(){var f=document.getElementById('" & ClientID & "');" &
                         "window.addEventListener('load',function(){var y=parseInt(f.value,10);if(y>0)window.scrollTo(0,y);});" &
                         "window.addEventListener('scroll',function(){f.value=window.pageYOffset;});})();</script>")
        End Sub
    End Class

End Namespace
