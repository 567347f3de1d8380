' Lists the signed-in user's IMAP folders with their message counts and renders them through an
' XSLT-transformed Xml control. Page_Load sets up the IMAP4 client from session credentials and
' appSettings values, lists the folders, then examines each one to read its count. Each folder
' becomes a Mailbox element that also repeats the configured colors and fonts. Folders matching
' the configured INBOX name are tagged specially, and that folder's count is saved in the session.
' The selected mailbox name from the session goes after the folder elements, and the session
' language picks the stylesheet.
Imports System.Configuration
Imports ADVIMAP4Lib

Namespace WebMail
    Public Class Mailboxes
        Inherits System.Web.UI.Page
        Protected WithEvents XmlTransformMailboxes As System.Web.UI.WebControls.Xml

#Region " Web Form Designer Generated Code "

        'This call is required by the Web Form Designer.
        <System.Diagnostics.DebuggerStepThrough()> Private Sub InitializeComponent()

        End Sub

        'NOTE: The following placeholder declaration is required by the Web Form Designer.
        'Do not delete or move it.
        Private designerPlaceholderDeclaration As System.Object

        Private Sub Page_Init(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles MyBase.Init
            'CODEGEN: This method call is required by the Web Form Designer
            'Do not modify it using the code editor.
            InitializeComponent()
        End Sub

#End Region

        Sub Page_Load(ByVal sender As Object, ByVal e As System.EventArgs) Handles MyBase.Load
            Dim MyIMAP4Client As New IMAP4
            Dim Mailbox As Object
            Dim ImapFoldersList As Object
            Dim LowerCaseName As Object
            Dim Folder As Object
            Dim XmlMailboxList As String

            ' Server, user name and password come from the session and port and timeout from
            ' appSettings, so all of them must be set before List is called.
            MyIMAP4Client.ServerName = Session("IMAP4ServerName")
            MyIMAP4Client.Port = ConfigurationSettings.AppSettings("IMAP4Port")
            MyIMAP4Client.Timeout = ConfigurationSettings.AppSettings("IMAP4Timeout")
            MyIMAP4Client.UserName = Session("User_Name")
            MyIMAP4Client.Password = Session("Password")
            MyIMAP4Client.WildCard = "%"

            ImapFoldersList = MyIMAP4Client.List()
            ' If listing fails, script sends the whole frameset back to Default.aspx instead of
            ' showing a list.
            If MyIMAP4Client.IsError Then
                Response.Write("<script language=javascript>top.location = 'Default.aspx';</script>")
            Else

                XmlMailboxList = "<MailboxList>" & vbCrLf

                For Each Folder In ImapFoldersList

                    XmlMailboxList = XmlMailboxList & "<Mailbox>" & vbCrLf
                    MyIMAP4Client.MailBoxName = Folder.Name
                    ' Examine selects the folder so that the returned object's Exists gives its
                    ' message count for the MailsCount element.
                    Mailbox = MyIMAP4Client.Examine()

                    'FOLDER
                    XmlMailboxList = XmlMailboxList & "<MailboxesRowColor>" & ConfigurationSettings.AppSettings("MailboxesRowColor") & "</MailboxesRowColor>" & vbCrLf
                    XmlMailboxList = XmlMailboxList & "<MailboxesComposeRowColor>" & ConfigurationSettings.AppSettings("MailboxesComposeRowColor") & "</MailboxesComposeRowColor>" & vbCrLf
                    XmlMailboxList = XmlMailboxList & "<MailboxesAreaColor>" & ConfigurationSettings.AppSettings("MailboxesAreaColor") & "</MailboxesAreaColor>" & vbCrLf
                    XmlMailboxList = XmlMailboxList & "<MailboxesFolderColor>" & ConfigurationSettings.AppSettings("MailboxesFolderColor") & "</MailboxesFolderColor>" & vbCrLf
                    XmlMailboxList = XmlMailboxList & "<MailboxesFolderFontName>" & ConfigurationSettings.AppSettings("MailboxesFolderFontName") & "</MailboxesFolderFontName>" & vbCrLf
                    XmlMailboxList = XmlMailboxList & "<MailboxesFolderFontSize>" & ConfigurationSettings.AppSettings("MailboxesFolderFontSize") & "</MailboxesFolderFontSize>" & vbCrLf

                    XmlMailboxList = XmlMailboxList & "<MailboxesStaticLinksColor>" & ConfigurationSettings.AppSettings("MailboxesStaticLinksColor") & "</MailboxesStaticLinksColor>" & vbCrLf
                    XmlMailboxList = XmlMailboxList & "<MailboxesStaticLinksFontName>" & ConfigurationSettings.AppSettings("MailboxesStaticLinksFontName") & "</MailboxesStaticLinksFontName>" & vbCrLf
                    XmlMailboxList = XmlMailboxList & "<MailboxesStaticLinksFontSize>" & ConfigurationSettings.AppSettings("MailboxesStaticLinksFontSize") & "</MailboxesStaticLinksFontSize>" & vbCrLf


                    ' The lowercased folder name is compared with the INBOX setting, so that
                    ' setting must be lowercase to match. For example, a server folder "INBOX"
                    ' becomes "inbox" and matches only when the setting is "inbox".
                    LowerCaseName = LCase(Folder.Name)

                    If LowerCaseName = ConfigurationSettings.AppSettings("INBOX") Then
                        ' The inbox row carries INBOX, INBOXFolder and FolderName elements rather
                        ' than MailboxName, so the stylesheet can tell it apart from other
                        ' folders.
                        XmlMailboxList = XmlMailboxList & "<INBOX>" & LowerCaseName & "</INBOX>" & vbCrLf
                        XmlMailboxList = XmlMailboxList & "<INBOXFolder>" & ConfigurationSettings.AppSettings("INBOX") & "</INBOXFolder>" & vbCrLf
                        XmlMailboxList = XmlMailboxList & "<FolderName>" & ConfigurationSettings.AppSettings("INBOX") & "</FolderName>" & vbCrLf
                        XmlMailboxList = XmlMailboxList & "<MailsCount>" & Mailbox.Exists & "</MailsCount>" & vbCrLf
                        ' Keeps the inbox count in the session so that other pages can read it
                        ' without contacting the server.
                        Session("INBOXMailsCount") = Mailbox.Exists
                    Else
                        ' Escaping keeps characters such as & or < in folder names from breaking
                        ' the XML string.
                        XmlMailboxList = XmlMailboxList & "<MailboxName>" & System.Security.SecurityElement.Escape(CStr(Folder.Name)) & "</MailboxName>" & vbCrLf
                        XmlMailboxList = XmlMailboxList & "<MailsCount>" & Mailbox.Exists & "</MailsCount>" & vbCrLf
                    End If

                    XmlMailboxList = XmlMailboxList & "</Mailbox>" & vbCrLf
                Next
                ' The selected mailbox is written once, directly under MailboxList and after every
                ' Mailbox element, not inside any folder row.
                XmlMailboxList = XmlMailboxList & "<MailboxName>" & System.Security.SecurityElement.Escape(CStr(Session("MailboxName"))) & "</MailboxName>" & vbCrLf
                XmlMailboxList = XmlMailboxList & "</MailboxList>"
            End If

            XmlTransformMailboxes.DocumentContent = XmlMailboxList
            ' The stylesheet path is built only when a language is set in the session, as
            ' Languages/<language>/Mailboxes.xslt.
            If Session("Language") <> "" Then XmlTransformMailboxes.TransformSource = "Languages/" & Session("Language") & "/Mailboxes.xslt"
            MyIMAP4Client = Nothing
            GC.Collect()
        End Sub

    End Class
End Namespace
