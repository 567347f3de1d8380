Namespace WebMail
''' <summary>
''' Log-in page of the web mail: the password is checked against the IMAP server, then the session
''' values every page reads are set and the main window (Main.aspx) opens.
''' </summary>
Public Class _Default
    Inherits System.Web.UI.Page
    Protected WithEvents lblError As System.Web.UI.WebControls.Label

    Private Sub Page_Load(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles MyBase.Load
        If Request.Form("txtUserName") = "" Then Exit Sub
        Dim objIMAP4 As New ADVIMAP4Lib.IMAP4
        objIMAP4.ServerName = System.Configuration.ConfigurationSettings.AppSettings("IMAP4ServerName")
        objIMAP4.Port = System.Configuration.ConfigurationSettings.AppSettings("IMAP4Port")
        objIMAP4.Timeout = System.Configuration.ConfigurationSettings.AppSettings("IMAP4Timeout")
        objIMAP4.UserName = Request.Form("txtUserName")
        objIMAP4.Password = Request.Form("txtPassword")
        objIMAP4.MailBoxName = "INBOX"
        objIMAP4.Examine()
        If objIMAP4.IsError Then
            lblError.Text = "Log-in failed: " & objIMAP4.ErrorReason
        Else
            Session("User_Name") = Request.Form("txtUserName")
            Session("Password") = Request.Form("txtPassword")
            Session("IMAP4ServerName") = objIMAP4.ServerName
            Session("Language") = System.Configuration.ConfigurationSettings.AppSettings("Language")
            Session("MailboxName") = "INBOX"
            Response.Redirect("Main.aspx")
        End If
    End Sub

End Class
End Namespace
