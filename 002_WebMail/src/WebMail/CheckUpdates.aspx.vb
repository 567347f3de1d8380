Namespace WebMail
Public Class CheckUpdates
    Inherits System.Web.UI.Page

#Region " Web Form Designer Generated Code "

    'This call is required by the Web Form Designer.
    <System.Diagnostics.DebuggerStepThrough()> Private Sub InitializeComponent()

    End Sub

    Private designerPlaceholderDeclaration As System.Object

    Private Sub Page_Init(ByVal sender As Object, ByVal e As System.EventArgs) Handles MyBase.Init
        'CODEGEN: This method call is required by the Web Form Designer
        'Do not modify it using the code editor.
        InitializeComponent()
    End Sub

#End Region

    Private Sub Page_Load(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles MyBase.Load
        'Put user code to initialize the page here
        Dim ADVIMAP4Lib_IMAP4 As ADVIMAP4Lib.IMAP4 = New ADVIMAP4Lib.IMAP4

        ADVIMAP4Lib_IMAP4.ServerName = Session("IMAP4ServerName")
        ADVIMAP4Lib_IMAP4.Port = CInt(System.Configuration.ConfigurationSettings.AppSettings("IMAP4Port"))
        ADVIMAP4Lib_IMAP4.Timeout = CInt(System.Configuration.ConfigurationSettings.AppSettings("IMAP4Timeout"))
        ADVIMAP4Lib_IMAP4.UserName = Session("User_Name")
        ADVIMAP4Lib_IMAP4.Password = Session("Password")
        ADVIMAP4Lib_IMAP4.MailBoxName = System.Configuration.ConfigurationSettings.AppSettings("INBOX")

        ADVIMAP4Lib_IMAP4.DataItems = "Messages"

        Dim returnValue
        returnValue = ADVIMAP4Lib_IMAP4.Status()

        If ADVIMAP4Lib_IMAP4.IsError Then
            Response.Write(ADVIMAP4Lib_IMAP4.ErrorReason)
            Response.End()
        End If

        If (returnValue.Messages > Session("INBOXMailsCount")) Or (returnValue.Messages < Session("INBOXMailsCount")) Then
            Response.Write("<script language='javascript'>top.frames['Mailboxes'].location = 'Mailboxes.aspx';</script>")
            Session("INBOXMailsCount") = returnValue.Messages
        End If
        ADVIMAP4Lib_IMAP4 = Nothing
        GC.Collect()
    End Sub

End Class
End Namespace
