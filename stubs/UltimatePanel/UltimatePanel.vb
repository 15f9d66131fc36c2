' Stand-in for Karamasoft's UltimatePanel: shows a panel XML's groups and items as nested lists; an item with a
' PostBackValue is a postback link (running its ClientCall first) that raises Click with that value.
Imports System.Xml

Namespace Karamasoft.WebControls
    Public Class PanelClickEventArgs
        Inherits EventArgs
        Public Property PostBackValue As String
    End Class

    Public Class UltimatePanel
        Inherits WebControl
        Implements IPostBackEventHandler

        Public Event Click(ByVal sender As Object, ByVal e As EventArgs)

        ''' <summary>The panel XML: Panel > Group > Item (ID, Caption, PostBackValue, ClientCall) > Group ...</summary>
        Public Property PanelSourceXml As String
            Get
                Return CStr(ViewState("PanelSourceXml"))
            End Get
            Set(ByVal value As String)
                ViewState("PanelSourceXml") = value
            End Set
        End Property

        ''' <summary>The ID of the item shown as selected.</summary>
        Public Property SelectedItemID As String
            Get
                Return CStr(ViewState("SelectedItemID"))
            End Get
            Set(ByVal value As String)
                ViewState("SelectedItemID") = value
            End Set
        End Property

        Public Sub RaisePostBackEvent(ByVal eventArgument As String) Implements IPostBackEventHandler.RaisePostBackEvent
            RaiseEvent Click(Me, New PanelClickEventArgs With {.PostBackValue = eventArgument})
        End Sub

        Protected Overrides Sub RenderContents(ByVal writer As HtmlTextWriter)
            If String.IsNullOrEmpty(PanelSourceXml) Then Exit Sub
            Dim doc As New XmlDocument
            doc.LoadXml(PanelSourceXml)
            For Each grp As XmlElement In doc.DocumentElement.SelectNodes("Group")
                RenderGroup(writer, grp)
            Next
        End Sub

        Private Sub RenderGroup(ByVal writer As HtmlTextWriter, ByVal grp As XmlElement)
            writer.Write("<ul class=""Grp"">")
            For Each itm As XmlElement In grp.SelectNodes("Item")
                writer.Write("<li id=""" & ClientID & "_" & itm.GetAttribute("ID") & """ class=""" & If(itm.GetAttribute("ID") = SelectedItemID, "ItemSelect", "Item") & """>")
                If itm.HasAttribute("PostBackValue") Then
                    Page.ClientScript.RegisterForEventValidation(UniqueID, itm.GetAttribute("PostBackValue"))
                    writer.Write("<a href=""" & HttpUtility.HtmlAttributeEncode(Page.ClientScript.GetPostBackClientHyperlink(Me, itm.GetAttribute("PostBackValue"))) & """")
                    If itm.HasAttribute("ClientCall") Then writer.Write(" onclick=""" & HttpUtility.HtmlAttributeEncode(itm.GetAttribute("ClientCall")) & ";""")
                    writer.Write(">" & itm.GetAttribute("Caption") & "</a>")
                Else
                    writer.Write("<span class=""GrpHeader"">" & itm.GetAttribute("Caption") & "</span>")
                End If
                For Each child As XmlElement In itm.SelectNodes("Group")
                    RenderGroup(writer, child)
                Next
                writer.Write("</li>")
            Next
            writer.Write("</ul>")
        End Sub
    End Class
End Namespace
