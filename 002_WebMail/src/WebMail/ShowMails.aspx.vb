' Renders one page of a mailbox's message list. Page_Load first streams a loading indicator and
' pauses, then connects to IMAP with the session's server and credentials, reads the message
' count, works out from the paging query parameters which sequence range to fetch, and fetches
' those headers. Everything the view needs (configured colors and fonts, paging and confirmation
' flags, each message, the other mailbox names) goes into one XML string, which an XSLT chosen by
' the session language turns into markup placed in a placeholder. Session keys MailboxName,
' NextCount, BackCount, ShowAllMails and FileName are written here, and MailboxName is read back
' when the query omits it.
Imports System.Text
Imports System.Xml
Imports System.Xml.Xsl
Imports System.Xml.XPath
Imports System.Configuration
Imports System.Threading


Namespace WebMail
''' <summary>
''' Code-behind page whose whole output comes from Page_Load: early Response.Write script plus the
''' XSLT result injected into XmlContainer.
''' </summary>
Public Class ShowMails
    Inherits System.Web.UI.Page

#Region " Web Form Designer Generated Code "

    'This call is required by the Web Form Designer.
    <System.Diagnostics.DebuggerStepThrough()> Private Sub InitializeComponent()

    End Sub

    Protected WithEvents XmlTransformMails As System.Web.UI.WebControls.Xml
    Protected WithEvents Table1 As System.Web.UI.HtmlControls.HtmlTable
    ''' <summary>
    ''' Receives the controls parsed from the transformed XML; nothing is rendered into it when no
    ''' language is set in session.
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
    ''' Builds the list in a fixed order. Status must run before paging, because paging needs
    ''' MailsCount. Fetch must run after MessageNumberOrUid and the sort settings are set. The XML
    ''' must be closed before it is loaded for the transform.
    ''' </summary>
    Private Sub Page_Load(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles MyBase.Load
        'Put user code to initialize the page here
        Dim LoadingColor, Folder
        LoadingColor = ConfigurationSettings.AppSettings.Get("LoadingColor")

        ' Written straight to the response before the page's own markup, so it appears above the
        ' transformed list. The color comes unescaped from configuration.
        Response.Write("<div align='right' id='mydiv' style='FONT-WEIGHT: bold;COLOR: " & LoadingColor & "' >")
        Response.Write("_")
        Response.Write("</div>")

        Response.Write("<script>mydiv.innerText = '';</script>")

        Response.Write("<script language=javascript>;")
        Response.Write("var dots = 0;var dotmax = 10;function ShowWait()")
        Response.Write("{var output; output = 'Loading, please wait ...';dots++;if(dots>=dotmax)dots=1;")
        Response.Write("mydiv.innerText = output;}")
        ' StartShowWait makes the div visible and calls ShowWait once a second, which rewrites the
        ' div text each time.
        Response.Write("function StartShowWait(){mydiv.style.visibility = 'visible'; window.setInterval('ShowWait()',1000);}")
        Response.Write("function HideWait(){mydiv.style.display = 'none';window.clearInterval();}")
        Response.Write("StartShowWait();</script>")

        ' Flushing sends the indicator to the browser before the slow IMAP work. The sleep then
        ' holds the request for LoadingTime milliseconds.
        Response.Flush()
        System.Threading.Thread.Sleep(CInt(ConfigurationSettings.AppSettings.Get("LoadingTime")))

        ' One IMAP object serves every server call in this request: Status, Fetch and List. It
        ' takes server and credentials from session and port and timeout from configuration.
        Dim objIMAP4 As ADVIMAP4Lib.IMAP4 = New ADVIMAP4Lib.IMAP4()
        With objIMAP4
            .ServerName = CStr(Session.Item("IMAP4ServerName"))
            .Port = CInt(ConfigurationSettings.AppSettings.Get("IMAP4Port"))
            .Timeout = CInt(ConfigurationSettings.AppSettings.Get("IMAP4Timeout"))
            .UserName = CStr(Session.Item("User_Name"))
            .Password = CStr(Session.Item("Password"))
        End With



        Dim Mails, Mail, MailsAll, MailboxNames, MailboxName
        Dim MailsCount, BackCount, StartCount, EndCount As Integer
        Dim mystrXML As String
        Dim NoOfMailsToDisplay As Integer
        Dim NextCount As Integer
        Dim SubjectLen As Integer

        mystrXML = ""
        mystrXML = mystrXML & "<Mails>" + vbNewLine

        mystrXML = mystrXML & "<ShowMailsTopBottomRowColor>" & ConfigurationSettings.AppSettings.Get("ShowMailsTopBottomRowColor") & "</ShowMailsTopBottomRowColor>" + vbNewLine

        mystrXML = mystrXML & "<ShowMailsBorderColor>" & ConfigurationSettings.AppSettings.Get("ShowMailsBorderColor") & "</ShowMailsBorderColor>" + vbNewLine

        ' An explicit MailboxName parameter switches mailboxes: it is stored in session only if
        ' its status call succeeds. Otherwise the session mailbox, or INBOX, is used.
        If Not (Request.QueryString("MailboxName") = "") Then
            MailboxName = Request.QueryString("MailboxName")
            objIMAP4.MailboxName = CStr(MailboxName)
            mystrXML = mystrXML & "<MailboxName>" & EscapeXmlText(MailboxName) & "</MailboxName>" + vbNewLine

            objIMAP4.DataItems = "Messages"
            ' With DataItems set to "Messages", Status returns an object whose Messages property
            ' holds the mailbox's message count.
            Mails = objIMAP4.Status

            If objIMAP4.IsError Then
                mystrXML = mystrXML & "<ErrorMSG>" & EscapeXmlText(objIMAP4.ErrorReason) & "</ErrorMSG>" + vbNewLine
            Else
                MailsCount = CInt(Mails.Messages)
                mystrXML = mystrXML & "<MailsCount><![CDATA[" + CStr(MailsCount) + "]]></MailsCount>" + vbNewLine
                Session.Item("MailboxName") = MailboxName
            End If

        Else
            objIMAP4.DataItems = "Messages"

            ' An unset session value compares equal to the empty string here, so a first visit
            ' falls to INBOX.
            If Session.Item("MailboxName") <> "" Then
                objIMAP4.MailboxName = CStr(Session.Item("MailboxName"))
            Else
                objIMAP4.MailboxName = "INBOX"
            End If

            Mails = objIMAP4.Status

            If objIMAP4.IsError Then
                mystrXML = mystrXML & "<ErrorMSG>" & EscapeXmlText(objIMAP4.ErrorReason) & "</ErrorMSG>" + vbNewLine
            Else
                MailsCount = CInt(Mails.Messages)

                If Session.Item("MailboxName") = "" Then
                    mystrXML = mystrXML & "<MailboxName><![CDATA[INBOX]]></MailboxName>" + vbNewLine
                    Session.Item("MailboxName") = "INBOX"
                Else
                    mystrXML = mystrXML & "<MailboxName>" & EscapeXmlText(Session.Item("MailboxName")) & "</MailboxName>" + vbNewLine
                End If

                mystrXML = mystrXML & "<MailsCount><![CDATA[" + CStr(MailsCount) + "]]></MailsCount>" + vbNewLine
            End If

        End If

        ' Switching DataItems after the Status calls prepares the later Fetch. The sort settings
        ' are library options whose exact meaning belongs to ADVIMAP4Lib.
        objIMAP4.DataItems = "GetHeader"
        objIMAP4.SortFirst = -1
        objIMAP4.OrderBy = "Date_DESC"

        'CONSTANTS
        NoOfMailsToDisplay = CInt(ConfigurationSettings.AppSettings.Get("NoOfMailsToDisplay"))

        StartCount = 1

        ' If the status call failed, MailsCount is still 0 and this takes the else branch.
        If MailsCount >= NoOfMailsToDisplay Then

            'ckeck For nexts
            NextCount = CInt(Request.QueryString("NextCount"))
            BackCount = CInt(Request.QueryString("BackCount"))

            ' The raw counters from the query are kept in session whether or not they lead to a
            ' valid range.
            Session.Item("NextCount") = NextCount
            Session.Item("BackCount") = BackCount

            'if next then
            If NextCount <> 0 Then

                ' Forward paging from NextCount. With NoOfMailsToDisplay 10 and MailsCount 35,
                ' NextCount 11 gives 21 < 35, so the range is "11:20" with both Next and Back.
                ' NextCount 31 gives 41, which is not below 35, so the range is "31:35" with Back
                ' only.
                If NextCount + NoOfMailsToDisplay < MailsCount Then
                    objIMAP4.MessageNumberOrUid = CStr(NextCount) & ":" & CStr(NextCount + NoOfMailsToDisplay - 1)
                    EndCount = NextCount + NoOfMailsToDisplay - 1
                    StartCount = NextCount
                    mystrXML = mystrXML & "<Next>yes</Next>" + vbNewLine
                    mystrXML = mystrXML & "<Back>yes</Back>" + vbNewLine
                Else
                    EndCount = MailsCount
                    StartCount = NextCount
                    objIMAP4.MessageNumberOrUid = CStr(StartCount) & ":" & CStr(MailsCount)
                    mystrXML = mystrXML & "<Back>yes</Back>" + vbNewLine
                End If

                If NextCount = 0 Then
                    objIMAP4.MessageNumberOrUid = CStr(StartCount) & ":" & CStr(NoOfMailsToDisplay)
                    EndCount = NoOfMailsToDisplay
                    mystrXML = mystrXML & "<Next>yes</Next>" + vbNewLine
                End If

            ElseIf (BackCount <> 0) Then

                ' Backward paging, where BackCount is the first number of the page being left.
                ' With a page size of 10, BackCount 21 gives 21-1-10 = 10 > 0, so the range is
                ' "11:20" with Next and Back. BackCount 11 gives 0, so StartCount is 1, EndCount
                ' is 10, the range is "1:10" and only Next is shown.
                If (BackCount - 1 - NoOfMailsToDisplay) > 0 Then
                    objIMAP4.MessageNumberOrUid = CStr(BackCount - NoOfMailsToDisplay) & ":" & CStr(BackCount - 1)
                    EndCount = BackCount - 1
                    StartCount = BackCount - NoOfMailsToDisplay
                    mystrXML = mystrXML & "<Next>yes</Next>" + vbNewLine
                    mystrXML = mystrXML & "<Back>yes</Back>" + vbNewLine
                Else
                    EndCount = BackCount - 1
                    StartCount = BackCount - NoOfMailsToDisplay
                    objIMAP4.MessageNumberOrUid = CStr(StartCount) & ":" & CStr(NoOfMailsToDisplay)
                    mystrXML = mystrXML & "<Next>yes</Next>" + vbNewLine
                End If

                If BackCount = 0 Then
                    objIMAP4.MessageNumberOrUid = CStr(StartCount) & ":" & CStr(NoOfMailsToDisplay)
                    EndCount = NoOfMailsToDisplay
                    mystrXML = mystrXML & "<Next>yes</Next>" + vbNewLine
                End If

            Else
                ' No paging parameter: the first page, from 1 to NoOfMailsToDisplay, with a Next
                ' link.
                objIMAP4.MessageNumberOrUid = CStr(StartCount) & ":" & CStr(NoOfMailsToDisplay)
                EndCount = NoOfMailsToDisplay
                mystrXML = mystrXML & "<Next>yes</Next>" + vbNewLine

            End If

            mystrXML = mystrXML & "<ShowAllMails>yes</ShowAllMails>" + vbNewLine

        Else

            ' A mailbox smaller than one page is fetched whole, and no paging links are offered.
            objIMAP4.MessageNumberOrUid = CStr(StartCount) & ":" & CStr(MailsCount)
            mystrXML = mystrXML & "<Next>no</Next>" + vbNewLine
            mystrXML = mystrXML & "<ShowAllMails>no</ShowAllMails>" + vbNewLine
            EndCount = MailsCount

        End If

        Session.Item("ShowAllMails") = "no"

        ' The double negative means the parameter equals "yes". This overrides any range chosen
        ' above with 1 to MailsCount. EndCount becomes -1 for the stylesheet. These elements are
        ' appended after any Next/Back/ShowAllMails already written, so the document can then hold
        ' two of each.
        If Not (Request.QueryString("showAllMails") <> "yes") Then
            objIMAP4.MessageNumberOrUid = CStr(1) & ":" & CStr(MailsCount)
            EndCount = -1
            mystrXML = mystrXML & "<Next>no</Next>" + vbNewLine
            mystrXML = mystrXML & "<Back>no</Back>" + vbNewLine
            mystrXML = mystrXML & "<ShowAllMails>no</ShowAllMails>" + vbNewLine
            Session.Item("ShowAllMails") = "yes"
        End If

        ' After a move or delete (below), scripts reload the Mailboxes and MailManager frames so
        ' their counts reflect the change. Each confirmation case adds its own ConfirmMSGBackColor
        ' element.
        If Request.QueryString("MoveTo") = "yes" Then

            mystrXML = mystrXML & "<MoveTo>yes</MoveTo>" + vbNewLine
            Response.Write("<script language='javascript'>top.frames['Mailboxes'].location = 'Mailboxes.aspx';</script>")
            Response.Write("<script language='javascript'>top.frames['MailManager'].location = 'MailManager.aspx';</script>")

            mystrXML = mystrXML & "<ConfirmMSGBackColor>" & ConfigurationSettings.AppSettings.Get("ConfirmMSGBackColor") & "</ConfirmMSGBackColor>" + vbNewLine

        End If

        If Request.QueryString("MarkAs") = "read" Then
            mystrXML = mystrXML & "<MarkAs>read</MarkAs>" + vbNewLine

            mystrXML = mystrXML & "<ConfirmMSGBackColor>" & ConfigurationSettings.AppSettings.Get("ConfirmMSGBackColor") & "</ConfirmMSGBackColor>" + vbNewLine
        End If

        If Request.QueryString("MarkAs") = "unread" Then
            mystrXML = mystrXML & "<MarkAs>unread</MarkAs>" + vbNewLine

            mystrXML = mystrXML & "<ConfirmMSGBackColor>" & ConfigurationSettings.AppSettings.Get("ConfirmMSGBackColor") & "</ConfirmMSGBackColor>" + vbNewLine
        End If

        If Request.QueryString("MarkAs") = "flagged" Then
            mystrXML = mystrXML & "<MarkAs>flagged</MarkAs>" + vbNewLine

            mystrXML = mystrXML & "<ConfirmMSGBackColor>" & ConfigurationSettings.AppSettings.Get("ConfirmMSGBackColor") & "</ConfirmMSGBackColor>" + vbNewLine
        End If

        If Request.QueryString("MarkAs") = "unflagged" Then
            mystrXML = mystrXML & "<MarkAs>unflagged</MarkAs>" + vbNewLine

            mystrXML = mystrXML & "<ConfirmMSGBackColor>" & ConfigurationSettings.AppSettings.Get("ConfirmMSGBackColor") & "</ConfirmMSGBackColor>" + vbNewLine
        End If

        If Request.QueryString("deleted") = "yes" Then
            mystrXML = mystrXML & "<Deleted>yes</Deleted>" + vbNewLine
            Response.Write("<script language='javascript'>top.frames['Mailboxes'].location = 'Mailboxes.aspx';</script>")
            Response.Write("<script language='javascript'>top.frames['MailManager'].location = 'MailManager.aspx';</script>")

            mystrXML = mystrXML & "<ConfirmMSGBackColor>" & ConfigurationSettings.AppSettings.Get("ConfirmMSGBackColor") & "</ConfirmMSGBackColor>" + vbNewLine
        End If

        If Request.QueryString("mailsent") = "yes" Then
            mystrXML = mystrXML & "<MailSent>yes</MailSent>" + vbNewLine

            mystrXML = mystrXML & "<ConfirmMSGBackColor>" & ConfigurationSettings.AppSettings.Get("ConfirmMSGBackColor") & "</ConfirmMSGBackColor>" + vbNewLine
        End If

        ' Confirmation text styling is written on every request, whether or not a confirmation
        ' element was added.
        mystrXML = mystrXML & "<ConfirmMSGTextColor>" & ConfigurationSettings.AppSettings.Get("ConfirmMSGTextColor") & "</ConfirmMSGTextColor>" + vbNewLine
        mystrXML = mystrXML & "<ConfirmMSGFontSize>" & ConfigurationSettings.AppSettings.Get("ConfirmMSGFontSize") & "</ConfirmMSGFontSize>" + vbNewLine
        mystrXML = mystrXML & "<ConfirmMSGFontName>" & ConfigurationSettings.AppSettings.Get("ConfirmMSGFontName") & "</ConfirmMSGFontName>" + vbNewLine

        ' StartCount and EndCount tell the stylesheet which numbers the page covers. They are
        ' computed values, so no escaping is needed.
        mystrXML = mystrXML & "<StartCount>" & CStr(StartCount) & "</StartCount>" + vbNewLine

        mystrXML = mystrXML & "<EndCount>" & CStr(EndCount) & "</EndCount>" + vbNewLine

        ' Fetches headers for the range held in MessageNumberOrUid. The result is enumerated as
        ' message objects below.
        MailsAll = objIMAP4.Fetch

        ' On failure, the browser is sent back to Default.aspx by script, but the server code
        ' continues: the Mailbox block and Unread count are left out, and the mailbox listing
        ' still runs.
        If objIMAP4.IsError Then
            Response.Write("<script language=javascript>top.location = 'Default.aspx';</script>")
        Else

            mystrXML = mystrXML & "<Mailbox>" + vbNewLine

            ' These configuration values sit in CDATA, so characters like & do not break the XML,
            ' unlike the unescaped colors written earlier.
            mystrXML = mystrXML & "<ShowMailsAreaColor><![CDATA[" & ConfigurationSettings.AppSettings.Get("ShowMailsAreaColor") & "]]></ShowMailsAreaColor>" + vbNewLine
            mystrXML = mystrXML & "<ShowMailsHighlightColor><![CDATA[" & ConfigurationSettings.AppSettings.Get("ShowMailsHighlightColor") & "]]></ShowMailsHighlightColor>" + vbNewLine
            mystrXML = mystrXML & "<ShowMailsSelectColor><![CDATA[" & ConfigurationSettings.AppSettings.Get("ShowMailsSelectColor") & "]]></ShowMailsSelectColor>" + vbNewLine
            mystrXML = mystrXML & "<ShowMailsFromColor><![CDATA[" & ConfigurationSettings.AppSettings.Get("ShowMailsFromColor") & "]]></ShowMailsFromColor>" + vbNewLine
            mystrXML = mystrXML & "<ShowMailsFromFontName><![CDATA[" & ConfigurationSettings.AppSettings.Get("ShowMailsFromFontName") & "]]></ShowMailsFromFontName>" + vbNewLine
            mystrXML = mystrXML & "<ShowMailsFromFontSize><![CDATA[" & ConfigurationSettings.AppSettings.Get("ShowMailsFromFontSize") & "]]></ShowMailsFromFontSize>" + vbNewLine

            mystrXML = mystrXML & "<ShowMailsStaticTextColor><![CDATA[" & ConfigurationSettings.AppSettings.Get("ShowMailsStaticTextColor") & "]]></ShowMailsStaticTextColor>" + vbNewLine
            mystrXML = mystrXML & "<ShowMailsSubjectDateColor><![CDATA[" & ConfigurationSettings.AppSettings.Get("ShowMailsSubjectDateColor") & "]]></ShowMailsSubjectDateColor>" + vbNewLine
            mystrXML = mystrXML & "<ShowMailsSubjectDateFontName><![CDATA[" & ConfigurationSettings.AppSettings.Get("ShowMailsSubjectDateFontName") & "]]></ShowMailsSubjectDateFontName>" + vbNewLine
            mystrXML = mystrXML & "<ShowMailsSubjectDateFontSize><![CDATA[" & ConfigurationSettings.AppSettings.Get("ShowMailsSubjectDateFontSize") & "]]></ShowMailsSubjectDateFontSize>" + vbNewLine
            mystrXML = mystrXML & "<ShowMailsStaticLinksColor><![CDATA[" & ConfigurationSettings.AppSettings.Get("ShowMailsStaticLinksColor") & "]]></ShowMailsStaticLinksColor>" + vbNewLine
            mystrXML = mystrXML & "<ShowMailsStaticTextFontName><![CDATA[" & ConfigurationSettings.AppSettings.Get("ShowMailsStaticTextFontName") & "]]></ShowMailsStaticTextFontName>" + vbNewLine
            mystrXML = mystrXML & "<ShowMailsStaticTextFontSize><![CDATA[" & ConfigurationSettings.AppSettings.Get("ShowMailsStaticTextFontSize") & "]]></ShowMailsStaticTextFontSize>" + vbNewLine
            mystrXML = mystrXML & "<ShowMailsStaticLinksFontName><![CDATA[" & ConfigurationSettings.AppSettings.Get("ShowMailsStaticLinksFontName") & "]]></ShowMailsStaticLinksFontName>" + vbNewLine
            mystrXML = mystrXML & "<ShowMailsStaticLinksFontSize><![CDATA[" & ConfigurationSettings.AppSettings.Get("ShowMailsStaticLinksFontSize") & "]]></ShowMailsStaticLinksFontSize>" + vbNewLine

            'Find Number of Unread Mails
            MailsCount = 0

            ' This inner Mails element nests inside the outer root of the same name. From here,
            ' MailsCount no longer holds the mailbox total; it counts unread messages in the
            ' fetched range.
            mystrXML = mystrXML & "<Mails>" + vbNewLine

            With objIMAP4
                .DataItems = "GetAll"
                For Each Mail In MailsAll

                    mystrXML = mystrXML & "<Mail>" + vbNewLine

                    ' Flags are matched case-insensitively as a substring; a nonzero InStr
                    ' position counts as True.
                    If InStr(UCase(Mail.Flags), "\FLAGGED") Then
                        mystrXML = mystrXML & "<Flagged>yes</Flagged>" + vbNewLine
                    End If

                    Dim textToHeaderDecode As String

                    mystrXML = mystrXML & "<Priority>" & EscapeXmlText(Mail.Priority) & "</Priority>" + vbNewLine
                    ' The UID goes into a ready-made checkbox inside CDATA, so each selected row
                    ' submits its UID under the name myCheck.
                    mystrXML = mystrXML & "<CheckBox><![CDATA[" & "<input type='checkbox' id='myCheck' name='myCheck' value=" & Mail.UID & " />" & "]]></CheckBox>" + vbNewLine

                    mystrXML = mystrXML & "<From>" & EscapeXmlText(Mail.From) & "</From>" + vbNewLine

                    textToHeaderDecode = Mail.Subject

                    ' The limit is read from configuration for every message. Example: with
                    ' SubjectLength 30, a 45-character subject becomes its first 30 characters
                    ' plus " ...", 34 characters in all.
                    SubjectLen = ConfigurationSettings.AppSettings.Get("SubjectLength")
                    If Len(Mail.Subject) > SubjectLen Then
                        textToHeaderDecode = Left(Mail.Subject, SubjectLen) & " ..."
                    End If

                    Dim enc As Encoding = Encoding.GetEncoding("UTF-8")
                    Dim isoEncoding As Encoding = Encoding.GetEncoding("windows-1252")
                    ' Encoding the text as windows-1252 and decoding those bytes as UTF-8 recovers
                    ' UTF-8 text that was read one byte per character; for example, "Ã©" becomes
                    ' "é". Truncation happens first, so a cut inside a multibyte sequence decodes
                    ' to a replacement character.
                    Dim mainTextBytes As Byte() = isoEncoding.GetBytes(textToHeaderDecode)
                    Dim decodedText = enc.GetString(mainTextBytes)

                    mystrXML = mystrXML & "<Subject>" & EscapeXmlText(decodedText) & "</Subject>" + vbNewLine

                    Dim datestring As String = Mail.Date
                    If datestring.Length() <> 0 Then
                        ' Keeps only the text before the time: for a value shaped "<day> <month>
                        ' <year> h:mm:ss <zone>" it ends at the space before the hour. A value with
                        ' no time is kept whole.
                        If datestring.IndexOf(":") > 0 Then datestring = datestring.Substring(0, datestring.LastIndexOf(" ", datestring.IndexOf(":")))
                        ' Parsed with the current culture. A string it cannot read throws here and
                        ' ends the page. The result is shown as a two-digit day, abbreviated month
                        ' name and four-digit year.
                        Dim myDateTime As DateTime = Convert.ToDateTime(datestring)
                        datestring = myDateTime.ToString("dd MMM, yyyy")
                    End If
                    mystrXML = mystrXML & "<Date><![CDATA[" & (datestring) & "]]></Date>" + vbNewLine

                    mystrXML = mystrXML & "<ContentType>" & EscapeXmlText(Mail.ContentType) & "</ContentType>" + vbNewLine
                    mystrXML = mystrXML & "<UID><![CDATA[" & Mail.UID & "]]></UID>" + vbNewLine

                    ' No \SEEN flag marks the mail unread (U) and adds to the unread count;
                    ' otherwise it is read (R).
                    If InStr(UCase(Mail.Flags), "\SEEN") = 0 Then
                        mystrXML = mystrXML & "<Status>U</Status>" + vbNewLine
                        MailsCount = MailsCount + 1
                    Else
                        mystrXML = mystrXML & "<Status>R</Status>" + vbNewLine
                    End If

                    mystrXML = mystrXML & "</Mail>" + vbNewLine

                Next
            End With

            mystrXML = mystrXML & "</Mails>" + vbNewLine

            mystrXML = mystrXML & "</Mailbox>" + vbNewLine

            ' Unread counts only the messages fetched for this page, not the whole mailbox.
            mystrXML = mystrXML & "<Unread>" & MailsCount & "</Unread>" + vbNewLine

        End If

        With objIMAP4

            ' In IMAP LIST, "%" matches names at one hierarchy level without descending into
            ' children.
            .WildCard = "%"

            MailboxNames = .List()
            If objIMAP4.IsError() Then
                Response.Write("<script language=javascript>top.location = 'Default.aspx';</script>")
            Else
                For Each Folder In MailboxNames
                    ' The mailbox being shown is left out, so the list holds only the other
                    ' mailboxes.
                    If Not (Folder.Name = Session.Item("MailboxName")) Then
                        mystrXML = mystrXML & "<MailboxNames>" + vbNewLine
                        ' INBOX is written lowercase and without escaping; every other name is
                        ' escaped.
                        If Folder.name = "INBOX" Then
                            mystrXML = mystrXML & "<MailboxName>" & LCase(Folder.name) & "</MailboxName>" + vbNewLine
                        Else
                            mystrXML = mystrXML & "<MailboxName>" & EscapeXmlText(Folder.Name) & "</MailboxName>" + vbNewLine
                        End If
                        mystrXML = mystrXML & "</MailboxNames>" + vbNewLine
                    End If
                Next
            End If
        End With

        mystrXML = mystrXML & "</Mails>"

        'Build Tables
        Session.Item("FileName") = "ShowMails.aspx?"
        ' Without a session language no stylesheet can be chosen, so nothing is transformed or
        ' rendered into the placeholder.
        If Session.Item("Language") <> "" Then

            Dim xmlDoc As XmlDocument = New XmlDocument()
            ' LoadXml throws if the string is not well formed. Configuration values written
            ' outside CDATA must therefore be valid XML text.
            xmlDoc.LoadXml(mystrXML)

            Dim XslFile

            XslFile = (Server.MapPath("Languages") & "/" & Session.Item("Language") & "/ShowMails.xslt")

            Dim transform As XslTransform = New XslTransform()

            Dim resolver As XmlUrlResolver = New XmlUrlResolver()

            ' These credentials apply when the resolver passed to Transform fetches external
            ' resources, such as document() calls, during the transform.
            resolver.Credentials = System.Net.CredentialCache.DefaultCredentials

            Dim writer As System.IO.StringWriter = New System.IO.StringWriter()

            Dim xslDoc As XmlDocument = New XmlDocument()

            xslDoc.Load(XslFile)

            transform.Load(xslDoc, Nothing, Nothing)

            transform.Transform(xmlDoc, Nothing, writer, resolver)

            Dim strTableCode As String = writer.ToString()

            ' The transform output is parsed as ASP.NET markup, so any server-control tags in it
            ' become real controls in the placeholder.
            XmlContainer.Controls.Add(Page.ParseControl(strTableCode))
        End If

        objIMAP4 = Nothing

        ' Clearing the reference and forcing a full collection makes the IMAP object reclaimable
        ' now rather than at some later collection.
        GC.Collect()

    End Sub

    ''' <summary>
    ''' Escapes text for XML element content. Nothing becomes an empty string.
    ''' SecurityElement.Escape replaces &lt;, &gt;, &amp;, " and ' with entities, so a From value of
    ''' a&lt;b is written as a&amp;lt;b.
    ''' </summary>
    Private Function EscapeXmlText(ByVal value As Object) As String
        If value Is Nothing Then
            Return ""
        End If
        Return System.Security.SecurityElement.Escape(CStr(value))
    End Function

End Class


End Namespace
