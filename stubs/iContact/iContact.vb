' Stand-in for the iContact mail and reminder library: a reminder to a login is a mail sent with System.Net.Mail
' to the address that vwKBSecLogins holds for it; web.config's mailSettings put it in the pickup folder.
Imports System.Net.Mail
Imports CMSDLL.DatabaseLayer

Namespace iContact

    Public Class iContact

        ''' <summary>The host (and port) the application answers on.</summary>
        Public Shared ReadOnly Property AppIP As String
            Get
                Return HttpContext.Current.Request.Url.Authority
            End Get
        End Property

        Public Shared ReadOnly Property EmailAppIP As String
            Get
                Return AppIP
            End Get
        End Property

        ''' <summary>The application's virtual path, e.g. /kb.</summary>
        Public Shared ReadOnly Property AppName As String
            Get
                Return HttpContext.Current.Request.ApplicationPath.TrimEnd("/"c)
            End Get
        End Property

        ''' <summary>Prepares a mailing: EncodedBy becomes the sender, the current login's address.</summary>
        Public Shared Sub SendMailInit2(ByVal MailType As String, ByRef Type As String, ByRef Template As String, ByRef ReviewBy As Integer, ByRef EncodedBy As String, ByRef Subject As String, ByVal IsHTML As Boolean, ByVal Attachments As String, ByVal Priority As Integer)
            EncodedBy = LoginEmail(IGWebAppSecure.Main.GetCurrentLoginID())
        End Sub

        ''' <summary>Mails Subject and Body to the login; returns 1 when sent, 0 when the login has no address.</summary>
        Public Shared Function CreateReminderToLoginID(ByVal LoginID As Object, ByVal Type As iContactPickerTextBox.PickerType, ByVal Subject As String, ByVal Body As String, ByVal Medium As String,
                                                       Optional ByVal RemindOn As Object = Nothing, Optional ByVal RemindText As String = "", Optional ByVal EncodedBy As String = "",
                                                       Optional ByVal Opt1 As Object = Nothing, Optional ByVal Opt2 As Object = Nothing, Optional ByVal Opt3 As Object = Nothing, Optional ByVal Opt4 As Object = Nothing,
                                                       Optional ByVal Template As String = "", Optional ByVal Extra As String = "") As Integer
            Dim strTo As String = LoginEmail(CInt(Val(LoginID)))
            If strTo = "" Then Return 0
            Dim msg As New MailMessage()
            If EncodedBy <> "" Then msg.From = New MailAddress(EncodedBy)
            msg.To.Add(strTo)
            msg.Subject = Subject
            msg.Body = Body
            msg.IsBodyHtml = True
            Dim client As New SmtpClient()
            ' Mono's SmtpClient takes only the host and sender from mailSettings: the delivery method and folder are set here.
            Dim cfg As System.Net.Configuration.SmtpSection = ConfigurationManager.GetSection("system.net/mailSettings/smtp")
            client.DeliveryMethod = cfg.DeliveryMethod
            client.PickupDirectoryLocation = cfg.SpecifiedPickupDirectory.PickupDirectoryLocation
            If client.PickupDirectoryLocation IsNot Nothing AndAlso client.PickupDirectoryLocation.StartsWith("~") Then
                client.PickupDirectoryLocation = Web.Hosting.HostingEnvironment.MapPath(client.PickupDirectoryLocation)
                IO.Directory.CreateDirectory(client.PickupDirectoryLocation)
            End If
            client.Send(msg)
            Return 1
        End Function

        Private Shared Function LoginEmail(ByVal LoginID As Integer) As String
            Dim dt As New DataTable
            SQLFillTable(ConfigurationManager.AppSettings("ConnStr"), "SELECT Email FROM vwKBSecLogins WHERE LoginID = " & LoginID, dt, 60)
            If dt.Rows.Count = 0 OrElse IsDBNull(dt.Rows(0)(0)) Then Return ""
            Return CStr(dt.Rows(0)(0))
        End Function
    End Class

    ''' <summary>A contact picked by role ID, typed as a number (0 when none).</summary>
    Public Class iContactPickerTextBox
        Inherits TextBox

        Public Property RoleID As Integer
            Get
                Dim id As Integer
                Integer.TryParse(Text, id)
                Return id
            End Get
            Set(ByVal value As Integer)
                Text = If(value > 0, CStr(value), "")
            End Set
        End Property

        Public Enum PickerType
            Email = 1
            PersonSearch = 2
        End Enum
    End Class

End Namespace
