Namespace WebMail
''' <summary>
''' The page the compose form posts to: sends the message through the SMTP server of the settings, from
''' the user logged in, with the forwarded attachments saved under Attachments/, then shows a fresh
''' compose form with the sent confirmation.
''' </summary>
Public Class SendMail
    Inherits System.Web.UI.Page

    Private Sub Page_Load(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles MyBase.Load
        Dim builder As New MimeKit.BodyBuilder
        builder.TextBody = Request.Form("txtBody")
        Dim link
        For Each link In If(Request.Form.GetValues("Attachment"), New String() {})
            ' A saved attachment's link ends in <folder>/<file name> under Attachments/.
            Dim parts() As String = Split(Uri.UnescapeDataString(link), "/")
            builder.Attachments.Add(System.IO.Path.Combine(Server.MapPath("Attachments"), System.IO.Path.GetFileName(parts(UBound(parts) - 1)), System.IO.Path.GetFileName(parts(UBound(parts)))))
        Next
        Dim message As New MimeKit.MimeMessage
        message.From.Add(New MimeKit.MailboxAddress("", CStr(Session("User_Name"))))
        message.To.AddRange(MimeKit.InternetAddressList.Parse(Request.Form("txtTo")))
        If Trim(Request.Form("txtCc")) <> "" Then message.Cc.AddRange(MimeKit.InternetAddressList.Parse(Request.Form("txtCc")))
        message.Subject = Request.Form("txtSubject")
        message.Body = builder.ToMessageBody()
        Using client As New MailKit.Net.Smtp.SmtpClient
            client.Connect(System.Configuration.ConfigurationSettings.AppSettings("SMTPServerName"), CInt(System.Configuration.ConfigurationSettings.AppSettings("SMTPPort")), MailKit.Security.SecureSocketOptions.None)
            client.Send(message)
            client.Disconnect(True)
        End Using
        Response.Redirect("ComposeMail.aspx?flag=clean&mailsent=yes")
    End Sub

End Class
End Namespace
