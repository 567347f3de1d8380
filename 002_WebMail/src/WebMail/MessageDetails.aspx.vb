' Shows one mail message chosen by UID. On the first request it signs in to the IMAP server with
' credentials held in session, flags the message as seen, fetches it with its attachments, and
' builds an XML string holding display settings, headers, attachments, the body and the other
' mailbox names. A per-language XSLT turns that XML into markup, which is parsed into controls
' inside the container placeholder. Along the way it fills many session keys, such as subject,
' body, sender, attachment arrays, UID, message number and mailbox, for later requests. On every
' request it also records which listing page to return to.
Imports System.Text
Imports System.Web.UI
Imports System.Web.UI.WebControls
Imports System.Xml
Imports System.Xml.Xsl
Imports System.Xml.XPath
Imports System.IO
Imports System.Security
Imports System.Security.Policy
Imports System.ComponentModel
Namespace WebMail
''' <summary>
''' Code-behind for the message view; all of its work happens in Page_Load, and the designer region
''' only wires up initialization.
''' </summary>
Public Class MessageDetails
    Inherits System.Web.UI.Page

#Region " Web Form Designer Generated Code "

    'This call is required by the Web Form Designer.
    <System.Diagnostics.DebuggerStepThrough()> Private Sub InitializeComponent()

    End Sub

    Protected WithEvents XmlMessageDetails As System.Web.UI.WebControls.Xml
    ''' <summary>
    ''' Receives the controls parsed from the XSLT output at the end of Page_Load; it stays empty
    ''' when no language is set in session.
    ''' </summary>
    Protected WithEvents XmlContainer As System.Web.UI.WebControls.PlaceHolder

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
    ''' Builds the message XML in strMessage by string concatenation, so any value placed outside a
    ''' CDATA section must be XML-escaped or LoadXml will throw. The IMAP work runs only on the
    ''' first request, while the return-page bookkeeping at the end runs on postbacks too.
    ''' </summary>
    Private Sub Page_Load(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles MyBase.Load

        'Put user code to initialize the page here
        Dim strMessage As String
        Dim objImapMail As ADVIMAP4Lib.IMAP4
        Dim objMessages As Object
        Dim objHeaderFields As Object
        Dim objHeaderField As Object
        Dim objElement As Object
        Dim objMailboxName As Object
        Dim ServerPath As Object
        Dim strSentRest As String
        Dim strSavedRest As String
        Dim lngSentTab As Integer
        Dim lngSavedTab As Integer
        Dim strAttachmentSent As Object
        Dim strAttachmentsaved As Object
        Dim arrAttachmentSent() As Object
        Dim arrAttachmentSaved() As Object
        Dim lngAttachmentCounter As Integer
        Dim strXmlFilePath As Object
        Dim strhtml As String
        Dim utf8Encoding As System.Text.Encoding
        Dim win1252Encoding As System.Text.Encoding
        Dim strstring As Object
        Dim win1252Bytes() As Byte
        If Page.IsPostBack = False Then

            ' The server name, user name and password come from session, and the port and timeout
            ' come from appSettings; the CType calls throw if the port or timeout setting is
            ' missing or not numeric.
            objImapMail = New ADVIMAP4Lib.IMAP4
            objImapMail.ServerName = Session("IMAP4ServerName") 'Send Server name
            objImapMail.Port = CType(Configuration.ConfigurationSettings.AppSettings("IMAP4Port"), Integer)   'Send Port number
            objImapMail.Timeout = CType(Configuration.ConfigurationSettings.AppSettings("IMAP4Timeout"), Integer) 'Send time out
            objImapMail.UserName = Session("User_Name")         'Send username
            objImapMail.Password = Session("Password")             'Send username's password
            ' A mailbox given in the query string wins over the one stored in session; it is
            ' written back to session further down, after the message has been fetched.
            If Request.QueryString("MailboxName") <> "" Then
                objImapMail.MailBoxName = Request.QueryString("MailboxName")
            Else
                objImapMail.MailBoxName = Session("MailboxName")
            End If
            ' Storing "+flags" with \SEEN against a UID is the IMAP way to add the Seen flag, so
            ' opening the message marks it read before it is fetched.
            objImapMail.DataItems = "+flags"
            objImapMail.MessageNumberOrUid = Request.QueryString("UID")
            objImapMail.DataItemValues = "\SEEN"
            objImapMail.UIDStore()
            ' A failed flag update writes the error text and ends the response, so nothing is
            ' fetched or rendered.
            If objImapMail.IsError = 1 Then Response.Write(objImapMail.ErrorReason) : Response.End()
            ' The UID is set again before the fetch; "GetAll" asks for the whole message, and
            ' attachment files go to the application's Attachments folder.
            objImapMail.MessageNumberOrUid = Request.QueryString("UID")
            objImapMail.DataItems = "GetAll"
            objImapMail.AttachmentPath = Server.MapPath("Attachments")      'Server Path for Attachments
            ServerPath = Request.ServerVariables("Server_Name") & ":" & Request.ServerVariables("Server_Port") & Request.ServerVariables("Script_Name")
            ServerPath = Left(ServerPath, InStrRev(ServerPath, "/"))
            objImapMail.AttachmentPathHTTP = "http://" & ServerPath & "Attachments/"        'HTTP path for Attachments
            objMessages = objImapMail.UIDFetch()
            strMessage = "<Mail>" & vbCrLf
            ' A fetch error is reported inside the XML rather than ending the response, so the
            ' page still renders the mailbox list through the stylesheet.
            If objImapMail.IsError Then
                strMessage = strMessage & "<ErrorMSG>" & objImapMail.ErrorReason & "</ErrorMSG>" & vbCrLf
            Else

                ' Display settings are copied from appSettings into the XML so the stylesheet can
                ' apply colours and fonts; CDATA means characters such as quotes or ampersands
                ' need no escaping.
                strMessage = strMessage & "<MessageDetailsBorderColor><![CDATA[" & Configuration.ConfigurationSettings.AppSettings("MessageDetailsBorderColor") & "]]></MessageDetailsBorderColor>" & vbCrLf
                strMessage = strMessage & "<MessageDetailsTopRowColor><![CDATA[" & Configuration.ConfigurationSettings.AppSettings("MessageDetailsTopRowColor") & "]]></MessageDetailsTopRowColor>" & vbCrLf
                strMessage = strMessage & "<MessageDetailsAreaColor><![CDATA[" & Configuration.ConfigurationSettings.AppSettings("MessageDetailsAreaColor") & "]]></MessageDetailsAreaColor>" & vbCrLf
                strMessage = strMessage & "<MessageDetailsStaticLinksColor><![CDATA[" & Configuration.ConfigurationSettings.AppSettings("MessageDetailsStaticLinksColor") & "]]></MessageDetailsStaticLinksColor>" & vbCrLf
                strMessage = strMessage & "<MessageDetailsStaticLinksFontName><![CDATA[" & Configuration.ConfigurationSettings.AppSettings("MessageDetailsStaticLinksFontName") & "]]></MessageDetailsStaticLinksFontName>" & vbCrLf
                strMessage = strMessage & "<MessageDetailsStaticLinksFontSize><![CDATA[" & Configuration.ConfigurationSettings.AppSettings("MessageDetailsStaticLinksFontSize") & "]]></MessageDetailsStaticLinksFontSize>" & vbCrLf
                strMessage = strMessage & "<MessageDetailsDynamicTextColor><![CDATA[" & Configuration.ConfigurationSettings.AppSettings("MessageDetailsDynamicTextColor") & "]]></MessageDetailsDynamicTextColor>" & vbCrLf
                strMessage = strMessage & "<MessageDetailsDynamicTextFontName><![CDATA[" & Configuration.ConfigurationSettings.AppSettings("MessageDetailsDynamicTextFontName") & "]]></MessageDetailsDynamicTextFontName>" & vbCrLf
                strMessage = strMessage & "<MessageDetailsDynamicTextFontSize><![CDATA[" & Configuration.ConfigurationSettings.AppSettings("MessageDetailsDynamicTextFontSize") & "]]></MessageDetailsDynamicTextFontSize>" & vbCrLf
                strMessage = strMessage & "<MessageDetailsStaticTextColor><![CDATA[" & Configuration.ConfigurationSettings.AppSettings("MessageDetailsStaticTextColor") & "]]></MessageDetailsStaticTextColor>" & vbCrLf
                strMessage = strMessage & "<MessageDetailsStaticTextFontName><![CDATA[" & Configuration.ConfigurationSettings.AppSettings("MessageDetailsStaticTextFontName") & "]]></MessageDetailsStaticTextFontName>" & vbCrLf
                strMessage = strMessage & "<MessageDetailsStaticTextFontSize><![CDATA[" & Configuration.ConfigurationSettings.AppSettings("MessageDetailsStaticTextFontSize") & "]]></MessageDetailsStaticTextFontSize>" & vbCrLf
                strMessage = strMessage & "<MessageDetailsDynamicLinksColor><![CDATA[" & Configuration.ConfigurationSettings.AppSettings("MessageDetailsDynamicLinksColor") & "]]></MessageDetailsDynamicLinksColor>" & vbCrLf
                strMessage = strMessage & "<MessageDetailsDynamicLinksFontName><![CDATA[" & Configuration.ConfigurationSettings.AppSettings("MessageDetailsDynamicLinksFontName") & "]]></MessageDetailsDynamicLinksFontName>" & vbCrLf
                strMessage = strMessage & "<MessageDetailsDynamicLinksFontSize><![CDATA[" & Configuration.ConfigurationSettings.AppSettings("MessageDetailsDynamicLinksFontSize") & "]]></MessageDetailsDynamicLinksFontSize>" & vbCrLf
                strMessage = strMessage & "<MessageDetailsShowHideFontName><![CDATA[" & Configuration.ConfigurationSettings.AppSettings("MessageDetailsShowHideFontName") & "]]></MessageDetailsShowHideFontName>" & vbCrLf
                strMessage = strMessage & "<MessageDetailsShowHideFontSize><![CDATA[" & Configuration.ConfigurationSettings.AppSettings("MessageDetailsShowHideFontSize") & "]]></MessageDetailsShowHideFontSize>" & vbCrLf
                strMessage = strMessage & "<MessageDetailsShowHideColor><![CDATA[" & Configuration.ConfigurationSettings.AppSettings("MessageDetailsShowHideColor") & "]]></MessageDetailsShowHideColor>" & vbCrLf

                For Each objElement In objMessages     'Here assuming only single message will return, i.e. the email selected by user should be unique

                    strAttachmentsaved = objElement.AttachmentSaved
                    strAttachmentSent = objElement.AttachmentSent
                    ' The flags string is upper-cased before the search, so \Flagged in any letter
                    ' case sets Flagged to yes.
                    If InStr(UCase(objElement.Flags), "\FLAGGED") <> 0 Then
                        strMessage = strMessage & "<Flagged>yes</Flagged>" & vbCrLf
                    Else
                        strMessage = strMessage & "<Flagged>no</Flagged>" & vbCrLf
                    End If
                    strMessage = strMessage & "<From><![CDATA[" & CDataText(objElement.From) & "]]></From>" & vbCrLf
                    strMessage = strMessage & "<To><![CDATA[" & CDataText(objElement.To) & "]]></To>" & vbCrLf
                    strMessage = strMessage & "<Cc><![CDATA[" & CDataText(objElement.Cc) & "]]></Cc>" & vbCrLf
                    ' Re-encoding repairs text whose UTF-8 bytes were read as windows-1252. For
                    ' example, "é" arrives as "Ã©", GetBytes turns that back into bytes C3 A9, and
                    ' decoding those bytes as UTF-8 yields "é".
                    utf8Encoding = System.Text.Encoding.GetEncoding("UTF-8")
                    win1252Encoding = System.Text.Encoding.GetEncoding("windows-1252")
                    win1252Bytes = win1252Encoding.GetBytes(objElement.Subject)
                    strstring = utf8Encoding.GetString(win1252Bytes)
                    Session("MailSubject") = strstring
                    strMessage = strMessage & "<Subject><![CDATA[" & CDataText(strstring) & "]]></Subject>" & vbCrLf

                    ' The two attachment strings are parallel tab-separated lists, one with each
                    ' name as sent and one with each file name as saved, matched by position.
                    strSentRest = strAttachmentSent
                    strSavedRest = strAttachmentsaved
                    lngAttachmentCounter = 0
                    ReDim arrAttachmentSent(UBound(Split(strSentRest, vbTab)))
                    ReDim arrAttachmentSaved(UBound(Split(strSentRest, vbTab)))
                    strMessage = strMessage & "<Attachments>" & vbCrLf
                    ' "!" acts as an end marker: the last item, which has no tab after it, sets it
                    ' and stops the loop. For "a.txt" & vbTab & "b.pdf", IndexOf gives 5, so Left
                    ' takes "a.txt" and Mid from 7 leaves "b.pdf". The 7 is the zero-based index
                    ' plus one, plus one more to skip the tab. The next pass finds no tab, emits
                    ' "b.pdf" and ends with a counter of 2. An empty list still makes one pass and
                    ' emits one empty Attach element.
                    While strSentRest <> "!"
                        ' Holds the zero-based index of the current pass, so after the loop it is
                        ' one less than the count stored under AttachmentCount.
                        Session("AttachmentsCount") = lngAttachmentCounter
                        strMessage = strMessage & "<Attach>" & vbCrLf
                        lngSentTab = strSentRest.IndexOf(vbTab)
                        lngSavedTab = strSavedRest.IndexOf(vbTab)
                        If lngSentTab > -1 Then
                            strMessage = strMessage & "<AttachmentSent><![CDATA[" & Left(strSentRest, lngSentTab) & "]]></AttachmentSent>" & vbCrLf
                            strMessage = strMessage & "<AttachmentSaved><![CDATA[" & Left(strSavedRest, lngSavedTab) & "]]></AttachmentSaved>" & vbCrLf
                            arrAttachmentSent(lngAttachmentCounter) = Left(strSentRest, lngSentTab)
                            arrAttachmentSaved(lngAttachmentCounter) = Left(strSavedRest, lngSavedTab)
                            strSentRest = Mid(strSentRest, lngSentTab + 2)
                            strSavedRest = Mid(strSavedRest, lngSavedTab + 2)
                        Else
                            strMessage = strMessage & "<AttachmentSent><![CDATA[" & strSentRest & "]]></AttachmentSent>" & vbCrLf
                            strMessage = strMessage & "<AttachmentSaved><![CDATA[" & strSavedRest & "]]></AttachmentSaved>" & vbCrLf
                            arrAttachmentSent(lngAttachmentCounter) = strSentRest
                            arrAttachmentSaved(lngAttachmentCounter) = strSavedRest
                            strSentRest = "!"
                        End If
                        strMessage = strMessage & "</Attach>" & vbCrLf
                        lngAttachmentCounter = lngAttachmentCounter + 1
                    End While
                    ' The sent and saved arrays are stored side by side with the count, so a later
                    ' request can match each original name to its saved file by index.
                    Session("AttachmentSent") = arrAttachmentSent
                    Session("AttachmentSaved") = arrAttachmentSaved
                    Session("AttachmentCount") = lngAttachmentCounter
                    strMessage = strMessage & "</Attachments>" & vbCrLf
                    ' MessageNo and UID are also kept in session, so later requests can refer to
                    ' this message without fetching it again.
                    strMessage = strMessage & "<MessageID><![CDATA[" & objElement.MessageID & "]]></MessageID>" & vbCrLf
                    strMessage = strMessage & "<MessageNo><![CDATA[" & objElement.MessageNo & "]]></MessageNo>" & vbCrLf
                    Session("MessageNo") = objElement.MessageNo
                    strMessage = strMessage & "<ReplyTo><![CDATA[" & CDataText(objElement.ReplyTo) & "]]></ReplyTo>" & vbCrLf
                    strMessage = strMessage & "<UID><![CDATA[" & objElement.UID & "]]></UID>" & vbCrLf
                    Session("MessageUID") = objElement.UID
                    strMessage = strMessage & "<InternalDate><![CDATA[" & objElement.InternalDate & "]]></InternalDate>" & vbCrLf
                    strMessage = strMessage & "<InternalDate><![CDATA[" & objElement.InternalDate & "]]></InternalDate>" & vbCrLf
                    strMessage = strMessage & "<Priority><![CDATA[" & objElement.Priority & "]]></Priority>" & vbCrLf
                    strMessage = strMessage & "<MIMEVersion><![CDATA[" & objElement.MIMEVersion & "]]></MIMEVersion>" & vbCrLf
                    strMessage = strMessage & "<ContentType><![CDATA[" & objElement.ContentType & "]]></ContentType>" & vbCrLf
                    strMessage = strMessage & "<Flags><![CDATA[" & objElement.Flags & "]]></Flags>" & vbCrLf
                    strMessage = strMessage & "<Status><![CDATA[" & objElement.Status & "]]></Status>" & vbCrLf
                    strMessage = strMessage & "<XMailer><![CDATA[" & objElement.XMailer & "]]></XMailer>" & vbCrLf
                    strMessage = strMessage & "<Size><![CDATA[" & objElement.Size & "]]></Size>" & vbCrLf
                    strMessage = strMessage & "<XF><![CDATA[" & objElement.XF & "]]></XF>" & vbCrLf
                    ' Each extra header becomes its own ExtraHeaders element holding a Name and a
                    ' Value.
                    objHeaderFields = objElement.ExtraHeaders
                    For Each objHeaderField In objHeaderFields
                        strMessage = strMessage & "<ExtraHeaders>" & vbCrLf
                        strMessage = strMessage & "<Name><![CDATA[" & objHeaderField.Name & "]]></Name>" & vbCrLf
                        strMessage = strMessage & "<Value><![CDATA[" & CDataText(objHeaderField.Value) & "]]></Value>" & vbCrLf
                        strMessage = strMessage & "</ExtraHeaders>" & vbCrLf
                    Next
                    ' Plain text is HTML-encoded and its CRLF breaks become <br> tags so the
                    ' stylesheet can output it as markup, while an HTML body passes through as it
                    ' is. Session keeps whichever form was shown and clears the other to an empty
                    ' string.
                    If objElement.HTMLText = "" Then
                        utf8Encoding = System.Text.Encoding.GetEncoding("UTF-8")
                        win1252Encoding = System.Text.Encoding.GetEncoding("windows-1252")
                        win1252Bytes = win1252Encoding.GetBytes(objElement.Text)
                        strstring = utf8Encoding.GetString(win1252Bytes)
                        strMessage = strMessage & "<MessageBody><![CDATA[" & Replace(Server.HtmlEncode(strstring), vbCrLf, "<br>") & "]]></MessageBody>" & vbCrLf
                        'Sets values to be used while forwarding mail
                        Session("MailText") = strstring
                        Session("MailHTMLText") = ""
                    Else

                        utf8Encoding = System.Text.Encoding.GetEncoding("UTF-8")
                        win1252Encoding = System.Text.Encoding.GetEncoding("windows-1252")
                        win1252Bytes = win1252Encoding.GetBytes(objElement.HTMLText)
                        strstring = utf8Encoding.GetString(win1252Bytes)
                        strMessage = strMessage & "<MessageBody><![CDATA[" & CDataText(strstring) & "]]></MessageBody>" & vbCrLf
                        'Sets values to be used while forwarding mail
                        Session("MailHTMLText") = strstring
                        Session("MailText") = ""
                    End If
                    ' If more than one element is fetched, these session values and the ones above
                    ' are overwritten on each pass, so the last element wins.
                    Session("MailFrom") = objElement.From
                    Session("MailTo") = Session("User_Name")
                    Session("MailDate") = objElement.Date
                    Session("MailCc") = objElement.Cc
                Next
            End If

            ' In an IMAP LIST, "%" matches names on one level of the hierarchy, so only top-level
            ' mailboxes are returned.
            objImapMail.WildCard = "%"
            objMessages = objImapMail.List
            ' Only now is a query-string mailbox saved to session. This must happen before the
            ' loop below, which compares each listed name with the session value to leave the
            ' current mailbox out.
            If Request.QueryString("MailboxName") <> "" Then
                strMessage = strMessage & "<CurrentMailboxName>" & SecurityElement.Escape(Request.QueryString("MailboxName")) & "</CurrentMailboxName>" & vbCrLf
                Session("MailboxName") = Request.QueryString("MailboxName")

            Else
                strMessage = strMessage & "<CurrentMailboxName>" & SecurityElement.Escape(CStr(Session("MailboxName"))) & "</CurrentMailboxName>" & vbCrLf
            End If
            ' At this point IsError reflects the List call only.
            If objImapMail.IsError Then
                strMessage = strMessage & "<ErrorMSG>" & objImapMail.ErrorReason & "</ErrorMSG>" & vbCrLf
            Else
                For Each objElement In objMessages
                    If Not objElement.Name = Session("MailboxName") Then
                        strMessage = strMessage & "<MailboxNames>" & vbCrLf
                        ' INBOX is listed in lower case. Because the comparison above uses the
                        ' session value, INBOX is left out only when the session holds exactly
                        ' "INBOX".
                        If objElement.name = "INBOX" Then
                            objMailboxName = LCase(objElement.name)
                            strMessage = strMessage & "<MailboxName>" & SecurityElement.Escape(CStr(objMailboxName)) & "</MailboxName>" & vbCrLf
                        Else
                            strMessage = strMessage & "<MailboxName>" & SecurityElement.Escape(CStr(objElement.Name)) & "</MailboxName>" & vbCrLf
                        End If
                        strMessage = strMessage & "</MailboxNames>" & vbCrLf
                    End If
                Next
            End If
            strMessage = strMessage & "</Mail>"

            ' Without a language in session no stylesheet is applied, and the placeholder stays
            ' empty.
            If Session("Language") <> "" Then
                Dim xmlDoc As New XmlDocument
                xmlDoc.LoadXml(strMessage)
                ' The stylesheet path is Languages/<language>/MessageDetails.xslt under the
                ' application root, so each language folder holds its own copy.
                strXmlFilePath = Server.MapPath("Languages") & "/" + Session("Language") + "/MessageDetails.xslt"
                Dim objXsl As New XmlDocument
                ' With no resolver set, loading the stylesheet does not fetch any external
                ' entities or DTDs it refers to.
                objXsl.XmlResolver = Nothing
                objXsl.Load(strXmlFilePath)
                Dim xsl As XslTransform = New XslTransform
                xsl.Load(objXsl, Nothing, Nothing)
                Dim sw As StringWriter = New StringWriter
                xsl.Transform(xmlDoc, Nothing, sw, Nothing)
                strhtml = sw.ToString
                ' ParseControl turns the transformed markup into a control tree, so any server
                ' control tags in the stylesheet output become live controls in the placeholder.
                XmlContainer.Controls.Add(Me.Page.ParseControl(strhtml))
            End If
            objImapMail = Nothing
        End If
        ' A return target pointing to either search-results page is kept as it is. Any other
        ' value, including none, is replaced by the listing of the current mailbox, so the stored
        ' return page points to search results only when the user came from a search.
        If Session("FileName") = "SearchResults.aspx?search=yes" Then
            Session("FileName") = "SearchResults.aspx?search=yes"
        ElseIf Session("FileName") = "SearchResults.aspx?search=yes&advancedsearch=yes" Then
            Session("FileName") = "SearchResults.aspx?search=yes&advancedsearch=yes"
        Else
            Session("FileName") = "ShowMails.aspx?MailboxName=" & Session("MailboxName")
        End If
        ' Runs a full garbage collection on every request, including postbacks, after the IMAP
        ' object reference has been cleared above.
        GC.Collect()
    End Sub

End Class
End Namespace
