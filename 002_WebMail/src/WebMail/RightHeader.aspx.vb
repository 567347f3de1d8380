' Renders the right-hand header frame of the mail pages and builds an XML document for the
' XmlRightHeader control on every request. On postback it first records a simple or advanced
' search in the session and writes scripts that point another frame at SearchResults.aspx. The XML
' holds the escaped user name, styling values from application settings and the top-level mailbox
' names fetched over IMAP. When Session("Language") is set, an XSLT for that language renders the
' XML.
Namespace WebMail
Partial Public Class RightHeader
    Inherits System.Web.UI.Page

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

    ''' <summary>
    ''' Search handling runs before the XML is built, so a search postback both opens the results
    ''' frame and renders this header again.
    ''' </summary>
    Private Sub Page_Load(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles MyBase.Load
        Dim LoopVariable, Mailboxes, XmlOutput, Fname As Object
        Dim objIMAP4 As ADVIMAP4Lib.IMAP4

        If Page.IsPostBack Then

            ' The advanced search takes priority: when the hidden field is filled, the simple
            ' search box is ignored.
            If Request.Form("txtHiddenAdvancedSearch") <> "" Then
                ' Each advanced criterion goes under an Adv-prefixed session key. The results
                ' frame only receives search=yes&advancedsearch=yes, so the criteria travel
                ' through the session, not the URL.
                Session("AdvSelFrom") = Request.Form("SelFrom")
                Session("AdvTxtFrom") = Request.Form("txtFrom")
                Session("AdvSelTo") = Request.Form("SelTo")
                Session("AdvTxtTo") = Request.Form("txtTo")
                Session("AdvSelSubject") = Request.Form("SelSubject")
                Session("AdvTxtSubject") = Request.Form("txtSubject")
                Session("AdvTxtBody") = Request.Form("txtBody")
                Session("AdvSelSearchIn") = Request.Form("SelSearchIn")
                Session("AdvSelSentDate") = Request.Form("SelSentDate")
                Session("AdvTxtSentDate") = Request.Form("txtSentDate")
                Session("AdvSelMessageType") = Request.Form("SelMessageType")

                ' These scripts run in the browser. Frame index 2 loads the results, the
                ' innerFrame columns become '150,*,0,0,0,0' so the last four columns get zero
                ' width, and the SearchResults element is made visible.
                Response.Write("<script language=javascript>" & "top.frames[2].location = 'SearchResults.aspx?search=yes&advancedsearch=yes'" & "</script>")
                Response.Write("<script language=javascript>top.window.document.getElementById('innerFrame').cols = '150,*,0,0,0,0';</script>")
                Response.Write("<script language=javascript>top.window.document.getElementById('SearchResults').style.display = '';</script>")
            ElseIf Request.Form("txtSearch") <> "" Then
                Fname = Request.Form("txtSearch")
                ' A query with a space is wrapped in double quotes, so hello world is stored as
                ' "hello world". A single word is stored as typed.
                If InStr(Fname, " ") <> 0 Then
                    Fname = """" + Fname + """"
                End If
                Session("SearchQuery") = Fname
                Response.Write("<script language=javascript>" & "top.frames[2].location = 'SearchResults.aspx?search=yes'" & "</script>")
                Response.Write("<script language=javascript>top.window.document.getElementById('innerFrame').cols = '150,*,0,0,0,0';</script>")
                Response.Write("<script language=javascript>top.window.document.getElementById('SearchResults').style.display = '';</script>")
            End If

        End If
        ' Fname is reused here for the signed-in user name, which is XML-escaped because it goes
        ' into element text.
        Fname = Session("User_Name")
        XmlOutput = "<RightHeader>" & vbCrLf
        XmlOutput = XmlOutput & "<EmailAddress>" & System.Security.SecurityElement.Escape(CStr(Fname)) & "</EmailAddress>" & vbCrLf

        'colorommand
        XmlOutput = XmlOutput & "<RightHeaderTopRowColor>" & System.Configuration.ConfigurationSettings.AppSettings("RightHeaderTopRowColor") & "</RightHeaderTopRowColor>" & vbCrLf
        ' The styling values are inserted exactly as read from application settings, without
        ' escaping, so each must be text with no XML markup characters.
        XmlOutput = XmlOutput & "<RightHeaderAreaColor>" & System.Configuration.ConfigurationSettings.AppSettings("RightHeaderAreaColor") & "</RightHeaderAreaColor>" & vbCrLf
        XmlOutput = XmlOutput & "<RightHeaderStaticLinksColor>" & System.Configuration.ConfigurationSettings.AppSettings("RightHeaderStaticLinksColor") & "</RightHeaderStaticLinksColor>" & vbCrLf

        XmlOutput = XmlOutput & "<RightHeaderStaticLinksFontName>" & System.Configuration.ConfigurationSettings.AppSettings("RightHeaderStaticLinksFontName") & "</RightHeaderStaticLinksFontName>" & vbCrLf
        XmlOutput = XmlOutput & "<RightHeaderStaticLinksFontSize>" & System.Configuration.ConfigurationSettings.AppSettings("RightHeaderStaticLinksFontSize") & "</RightHeaderStaticLinksFontSize>" & vbCrLf
        XmlOutput = XmlOutput & "<RightHeaderStaticTextFontName>" & System.Configuration.ConfigurationSettings.AppSettings("RightHeaderStaticTextFontName") & "</RightHeaderStaticTextFontName>" & vbCrLf
        XmlOutput = XmlOutput & "<RightHeaderStaticTextFontSize>" & System.Configuration.ConfigurationSettings.AppSettings("RightHeaderStaticTextFontSize") & "</RightHeaderStaticTextFontSize>" & vbCrLf

        XmlOutput = XmlOutput & "<RightHeaderStaticTextColor>" & System.Configuration.ConfigurationSettings.AppSettings("RightHeaderStaticTextColor") & "</RightHeaderStaticTextColor>" & vbCrLf
        XmlOutput = XmlOutput & "<MailboxesFolderColor>" & System.Configuration.ConfigurationSettings.AppSettings("MailboxesFolderColor") & "</MailboxesFolderColor>" & vbCrLf
        XmlOutput = XmlOutput & "<MailboxesFolderFontName>" & System.Configuration.ConfigurationSettings.AppSettings("MailboxesFolderFontName") & "</MailboxesFolderFontName>" & vbCrLf
        XmlOutput = XmlOutput & "<MailboxesFolderFontSize>" & System.Configuration.ConfigurationSettings.AppSettings("MailboxesFolderFontSize") & "</MailboxesFolderFontSize>" & vbCrLf

        XmlOutput = XmlOutput & "<RightHeaderMainHeadingColor>" & System.Configuration.ConfigurationSettings.AppSettings("RightHeaderMainHeadingColor") & "</RightHeaderMainHeadingColor>" & vbCrLf
        XmlOutput = XmlOutput & "<RightHeaderMainHeadingFontName>" & System.Configuration.ConfigurationSettings.AppSettings("RightHeaderMainHeadingFontName") & "</RightHeaderMainHeadingFontName>" & vbCrLf
        XmlOutput = XmlOutput & "<RightHeaderMainHeadingFontSize>" & System.Configuration.ConfigurationSettings.AppSettings("RightHeaderMainHeadingFontSize") & "</RightHeaderMainHeadingFontSize>" & vbCrLf

        XmlOutput = XmlOutput & "<RightHeaderSignOutColor>" & System.Configuration.ConfigurationSettings.AppSettings("RightHeaderSignOutColor") & "</RightHeaderSignOutColor>" & vbCrLf
        XmlOutput = XmlOutput & "<RightHeaderSignOutFontName>" & System.Configuration.ConfigurationSettings.AppSettings("RightHeaderSignOutFontName") & "</RightHeaderSignOutFontName>" & vbCrLf
        XmlOutput = XmlOutput & "<RightHeaderSignOutFontSize>" & System.Configuration.ConfigurationSettings.AppSettings("RightHeaderSignOutFontSize") & "</RightHeaderSignOutFontSize>" & vbCrLf

        ' The IMAP object is set up from the same session and application settings as in MoveTo,
        ' but here it only lists mailboxes.
        objIMAP4 = New ADVIMAP4Lib.IMAP4
        objIMAP4.ServerName = Session("IMAP4ServerName")
        objIMAP4.Port = System.Configuration.ConfigurationSettings.AppSettings("IMAP4Port")
        objIMAP4.Timeout = System.Configuration.ConfigurationSettings.AppSettings("IMAP4Timeout")
        objIMAP4.UserName = Session("User_Name")
        objIMAP4.Password = Session("Password")
        ' In IMAP LIST the % wildcard matches names at one hierarchy level only, so mailboxes
        ' below a top-level one are not listed.
        objIMAP4.WildCard = "%"

        Mailboxes = objIMAP4.List

        ' On a listing error the top window is sent back to Default.aspx and the Mailboxes element
        ' is left out. The closing RightHeader tag is still written, so the XML stays well formed.
        If objIMAP4.IsError Then
            Response.Write("<script language=javascript>top.location = 'Default.aspx';</script>")
        Else
            XmlOutput = XmlOutput & "<Mailboxes>" & vbCrLf

            For Each LoopVariable In Mailboxes
                ' A mailbox named exactly INBOX is written lower-cased as inbox; other names keep
                ' their case. Both are XML-escaped.
                If LoopVariable.name = "INBOX" Then
                    XmlOutput = XmlOutput & "<MailboxName>" & System.Security.SecurityElement.Escape(CStr(LCase(LoopVariable.name))) & "</MailboxName>" & vbCrLf
                Else
                    XmlOutput = XmlOutput & "<MailboxName>" & System.Security.SecurityElement.Escape(CStr(LoopVariable.Name)) & "</MailboxName>" & vbCrLf
                End If
            Next
            XmlOutput = XmlOutput & "</Mailboxes>" & vbCrLf
        End If
        XmlOutput = XmlOutput & "</RightHeader>" & vbCrLf
        ' The finished XML string becomes the content that the XmlRightHeader control renders.
        XmlRightHeader.DocumentContent = XmlOutput
        ' Only when a language is set does the transform switch to
        ' Languages/<language>/RightHeader.xslt; otherwise TransformSource is left unchanged.
        If Session("Language") <> "" Then XmlRightHeader.TransformSource = "Languages/" + Session("Language") + "/RightHeader.xslt"
        objIMAP4 = Nothing
        GC.Collect()
    End Sub

End Class
End Namespace
