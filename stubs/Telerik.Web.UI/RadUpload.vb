' Stand-in for Telerik's RadUpload: a plain file input whose posted files the page reads through UploadedFiles.
Namespace Telerik.Web.UI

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

        Public ReadOnly Property ContentLength As Integer
            Get
                Return mFile.ContentLength
            End Get
        End Property

        Public ReadOnly Property ContentType As String
            Get
                Return mFile.ContentType
            End Get
        End Property

        Public ReadOnly Property InputStream As IO.Stream
            Get
                Return mFile.InputStream
            End Get
        End Property

        Public Function GetName() As String
            Return IO.Path.GetFileName(mFile.FileName)
        End Function

        Public Function GetExtension() As String
            Return IO.Path.GetExtension(mFile.FileName)
        End Function

        Public Sub SaveAs(ByVal fileName As String)
            mFile.SaveAs(fileName)
        End Sub
    End Class

    Public Class RadUpload
        Inherits WebControl

        Public Property InitialFileInputsCount As Integer = 1
        Public Property MaxFileInputsCount As Integer
        Public Property ControlObjectsVisibility As Object
        Public Property AllowedFileExtensions As String()
        Public Property MaxFileSize As Integer

        ''' <summary>The files posted through this control's inputs, empty ones left out.</summary>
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
            For i As Integer = 1 To Math.Max(InitialFileInputsCount, 1)
                writer.Write("<input type=""file"" name=""" & UniqueID & """ id=""" & ClientID & "_" & i & """ /><br/>")
            Next
        End Sub
    End Class

End Namespace
