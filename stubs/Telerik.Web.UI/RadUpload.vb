' Stand-in for Telerik's RadUpload: a plain file input whose posted files the page reads through UploadedFiles.
Namespace Telerik.Web.UI

    ''' <summary>
    ''' Telerik's UploadedFile also gives the file's size, content type and stream; this one offers
    ''' only FileName and SaveAs.
    ''' </summary>
    Public Class UploadedFile
        Private ReadOnly mFile As HttpPostedFile

        Public Sub New(ByVal postedFile As HttpPostedFile)
            mFile = postedFile
        End Sub

        Public ReadOnly Property FileName As String
            Get
                Return mFile.FileName
            End Get
        End Property

        Public Sub SaveAs(ByVal fileName As String)
            mFile.SaveAs(fileName)
        End Sub
    End Class

    Public Class RadUpload
        Inherits WebControl

        ''' <summary>The files posted through this control's input, empty ones left out.</summary>
        Public ReadOnly Property UploadedFiles As List(Of UploadedFile)
            Get
                Dim result As New List(Of UploadedFile)
                Dim files As HttpFileCollection = HttpContext.Current.Request.Files
                For i As Integer = 0 To files.Count - 1
                    If files.AllKeys(i) = UniqueID AndAlso files(i).FileName <> "" Then result.Add(New UploadedFile(files(i)))
                Next
                Return result
            End Get
        End Property

        Protected Overrides Sub OnPreRender(ByVal e As EventArgs)
            MyBase.OnPreRender(e)
            If Page IsNot Nothing AndAlso Page.Form IsNot Nothing Then Page.Form.Enctype = "multipart/form-data"
        End Sub

        Protected Overrides Sub Render(ByVal writer As HtmlTextWriter)
            writer.Write("<input type=""file"" name=""" & UniqueID & """ id=""" & ClientID & """ />")
        End Sub
    End Class

End Namespace
