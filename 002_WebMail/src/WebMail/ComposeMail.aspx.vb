' Builds the compose form for a new mail, a reply, a reply-all or a forward. Page_Load reads the
' fields of the mail last stored in session and assembles a Mails XML document as one string, with
' elements that depend on the option query value. It hands that string to the XMLTransformCompose
' control, whose XSLT renders the form. A flag=clean request first blanks those session fields so
' a fresh compose starts empty, and the Forward and Clean session entries record the mode the page
' was last opened in.
Namespace WebMail
Public Class ComposeMail
    Inherits System.Web.UI.Page

#Region " Web Form Designer Generated Code "

    'This call is required by the Web Form Designer.
    <System.Diagnostics.DebuggerStepThrough()> Private Sub InitializeComponent()

    End Sub
    ''' <summary>
    ''' Shows the XML built in Page_Load; DocumentContent, and TransformSource when a language is
    ''' set, are assigned at the end of each load.
    ''' </summary>
    Protected WithEvents XMLTransformCompose As System.Web.UI.WebControls.Xml

    Private designerPlaceholderDeclaration As System.Object

    Private Sub Page_Init(ByVal sender As Object, ByVal e As System.EventArgs) Handles MyBase.Init
        'CODEGEN: This method call is required by the Web Form Designer
        'Do not modify it using the code editor.
        InitializeComponent()
    End Sub

#End Region

    Private Sub Page_Load(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles MyBase.Load
        'Put user code to initialize the page here
        If Request.QueryString("flag") = "clean" Then
            Session("MailFrom") = ""
            Session("MailTo") = ""
            Session("MailDate") = ""
            Session("MailCc") = ""
            Session("MailSubject") = ""
            Session("MailText") = ""
            Session("MailHTMLText") = ""
            Session("AttachmentSaved") = ""
            Session("AttachmentSent") = ""
            Session("Forward") = ""
            Session("Clean") = "Clean"
        End If
        ' The sender, cc, subject and both bodies go through CDataText before being placed inside
        ' CDATA sections, while the recipient list and date are used as stored.
        Dim from, dt, toStr, cc, contentStr, contentHTML, subjectStr As String

        from = CDataText(Session("MailFrom"))
        toStr = Session("MailTo")
        dt = Session("MailDate")
        cc = CDataText(Session("MailCc"))
        subjectStr = CDataText(Session("MailSubject"))
        contentStr = CDataText(Session("MailText"))
        contentHTML = CDataText(Session("MailHTMLText"))
        Dim MailsString As String
        MailsString = "<Mails>" & vbCrLf

        ' mailsent=yes adds the confirmation message flag together with its configured colours.
        If Request.QueryString("mailsent") = "yes" Then
            MailsString = MailsString & "<MailSentMSG>yes</MailSentMSG>" & vbCrLf
            MailsString = MailsString & "<ConfirmMSGBackColor>" & System.Configuration.ConfigurationSettings.AppSettings("ConfirmMSGBackColor") & "</ConfirmMSGBackColor>" & vbCrLf
            MailsString = MailsString & "<ConfirmMSGTextColor>" & System.Configuration.ConfigurationSettings.AppSettings("ConfirmMSGTextColor") & "</ConfirmMSGTextColor>" & vbCrLf
        End If

        ' Forward copies the original attachments into the document and sets Forward in session;
        ' the Fwd prefix is added only when the original has a subject.
        If Request.QueryString("option") = "forward" Then
            If subjectStr <> "" Then
                MailsString = MailsString & "<Fwd><![CDATA[" & "Fwd: " & "]]></Fwd>" & vbCrLf
            End If

            ' Both arrays are sized from AttachmentCount, and they are replaced by the arrays held
            ' in session when both session entries pass the non-empty check.
            Dim attachmentArraySent(CInt(Session("AttachmentCount"))), attachmentArraySaved(CInt(Session("AttachmentCount")))

            If Not Session("AttachmentSent") Is "" And Not Session("AttachmentSaved") Is "" Then
                attachmentArraySent = Session("AttachmentSent")
                attachmentArraySaved = Session("AttachmentSaved")
            End If

            Dim attachmentNum
            attachmentNum = 0

            ' With a count of 0, attachmentNum stays 0, so the loop below runs from 0 to -1, emits
            ' no Attach elements, and the count element reads 0.
            If Session("AttachmentCount") <> 0 Then
                attachmentNum = Session("AttachmentCount")
            End If

            Dim nLoop
            MailsString = MailsString & "<Attachments>" & vbCrLf

            ' Each Attach pairs the sent and saved names at the same index; with a count of 2,
            ' indexes 0 and 1 are written.
            For nLoop = 0 To attachmentNum - 1
                MailsString = MailsString & "<Attach>" & vbCrLf
                MailsString = MailsString & "<AttachmentSent><![CDATA[" & attachmentArraySent(nLoop) & "]]></AttachmentSent>" & vbCrLf
                MailsString = MailsString & "<AttachmentSaved><![CDATA[" & attachmentArraySaved(nLoop) & "]]></AttachmentSaved>" & vbCrLf
                MailsString = MailsString & "</Attach>" & vbCrLf
            Next

            MailsString = MailsString & "<AttachmentCount><![CDATA[" & attachmentNum & "]]></AttachmentCount>" & vbCrLf
            MailsString = MailsString & "</Attachments>" & vbCrLf
            ' The original sender becomes the To value and the original recipient list becomes the
            ' From value, the same mapping both reply branches use.
            MailsString = MailsString & "<To><![CDATA[" & from & "]]></To>" & vbCrLf
            MailsString = MailsString & "<From><![CDATA[" & toStr & "]]></From>" & vbCrLf
            MailsString = MailsString & "<Date><![CDATA[" & dt & "]]></Date>" & vbCrLf
            MailsString = MailsString & "<TextAreaFocus>yes</TextAreaFocus>" & vbCrLf
            MailsString = MailsString & "<Append>yes</Append>" & vbCrLf
            Session("Forward") = "Forward"
            Session("Clean") = ""

        ElseIf Request.QueryString("option") = "replyall" Then
            Session("Clean") = ""
            MailsString = MailsString & "<To><![CDATA[" & from & "]]></To>" & vbCrLf
            MailsString = MailsString & "<From><![CDATA[" & toStr & "]]></From>" & vbCrLf
            MailsString = MailsString & "<Cc><![CDATA[" & cc & "]]></Cc>" & vbCrLf
            MailsString = MailsString & "<Date><![CDATA[" & dt & "]]></Date>" & vbCrLf

            If subjectStr <> "" Then
                MailsString = MailsString & "<Re><![CDATA[" & "Re: " & "]]></Re>" & vbCrLf
            End If
            MailsString = MailsString & "<Append>yes</Append>" & vbCrLf
            MailsString = MailsString & "<TextAreaFocus>yes</TextAreaFocus>" & vbCrLf

        ElseIf Request.QueryString("option") = "reply" Then
            Session("Clean") = ""
            MailsString = MailsString & "<To><![CDATA[" & from & "]]></To>" & vbCrLf
            MailsString = MailsString & "<From><![CDATA[" & toStr & "]]></From>" & vbCrLf
            MailsString = MailsString & "<Date><![CDATA[" & dt & "]]></Date>" & vbCrLf
            MailsString = MailsString & "<TextAreaFocus>yes</TextAreaFocus>" & vbCrLf

            If subjectStr <> "" Then
                MailsString = MailsString & "<Re><![CDATA[" & "Re: " & "]]></Re>" & vbCrLf
            End If
            MailsString = MailsString & "<Append>yes</Append>" & vbCrLf

        End If

        ' Subject and bodies are written for every option, so a plain compose still shows whatever
        ' is left in session unless the clean flag emptied it.
        MailsString = MailsString & "<Subject><![CDATA[" & subjectStr & "]]></Subject>" & vbCrLf

        ' Line breaks in the plain text become <br> tags, so Hi, CRLF, Bob is written as Hi<br>Bob
        ' for the HTML form.
        MailsString = MailsString & "<Text><![CDATA[" & Replace(contentStr, vbCrLf, "<br>") & "]]></Text>" & vbCrLf

        MailsString = MailsString & "<HTMLText><![CDATA[" & contentHTML & "]]></HTMLText>" & vbCrLf

        MailsString = MailsString & "<ComposeMailTopBottomRowColor>" & System.Configuration.ConfigurationSettings.AppSettings("ComposeMailTopBottomRowColor") & "</ComposeMailTopBottomRowColor>" & vbCrLf
        MailsString = MailsString & "<ComposeMailBorderColor>" & System.Configuration.ConfigurationSettings.AppSettings("ComposeMailBorderColor") & "</ComposeMailBorderColor>" & vbCrLf
        MailsString = MailsString & "<ComposeMailAreaColor>" & System.Configuration.ConfigurationSettings.AppSettings("ComposeMailAreaColor") & "</ComposeMailAreaColor>" & vbCrLf
        MailsString = MailsString & "<ComposeMailStaticTextColor>" & System.Configuration.ConfigurationSettings.AppSettings("ComposeMailStaticTextColor") & "</ComposeMailStaticTextColor>" & vbCrLf
        MailsString = MailsString & "<ComposeMailStaticTextFontName>" & System.Configuration.ConfigurationSettings.AppSettings("ComposeMailStaticTextFontName") & "</ComposeMailStaticTextFontName>" & vbCrLf
        MailsString = MailsString & "<ComposeMailStaticTextFontSize>" & System.Configuration.ConfigurationSettings.AppSettings("ComposeMailStaticTextFontSize") & "</ComposeMailStaticTextFontSize>" & vbCrLf
        MailsString = MailsString & "<ComposeMailStaticLinksColor>" & System.Configuration.ConfigurationSettings.AppSettings("ComposeMailStaticLinksColor") & "</ComposeMailStaticLinksColor>" & vbCrLf
        MailsString = MailsString & "<ComposeMailStaticLinksFontName>" & System.Configuration.ConfigurationSettings.AppSettings("ComposeMailStaticLinksFontName") & "</ComposeMailStaticLinksFontName>" & vbCrLf
        MailsString = MailsString & "<ComposeMailStaticLinksFontSize>" & System.Configuration.ConfigurationSettings.AppSettings("ComposeMailStaticLinksFontSize") & "</ComposeMailStaticLinksFontSize>" & vbCrLf
        MailsString = MailsString & "<MailboxName>" & Session("MailboxName") & "</MailboxName>" & vbCrLf

        MailsString = MailsString & "</Mails>"
        XMLTransformCompose.DocumentContent = MailsString

        ' When a language is stored, the transform switches to that language's stylesheet, for
        ' example a value of de gives Languages/de/Compose.xslt; otherwise TransformSource is left
        ' as it was.
        If (Session("Language") <> "") Then
            XMLTransformCompose.TransformSource = "Languages/" + Session("Language") + "/Compose.xslt"
        End If

        GC.Collect()
    End Sub
End Class
End Namespace
