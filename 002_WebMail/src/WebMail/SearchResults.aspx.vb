' Serves the mail search results page. It first streams a wait indicator to the browser. Then,
' depending on the query string, it runs a free-text search across every listed folder, or an
' advanced field-by-field search over one folder or all of them. For each match it fetches the
' headers and appends a <Mail> element to a hand-built XML string, which also carries display
' settings from AppSettings and status flags from the query string. Session values supply the
' server, the credentials and the search fields, and the page writes back Session("Array2D")
' (mailbox/UID pairs), the result-mode flags and Session("FileName"). When a language is set, that
' language's ShowMails.xslt transforms the XML and the resulting markup is parsed into the
' XmlContainer placeholder.
Namespace WebMail
''' <summary>
''' Code-behind page class. All the work happens in Page_Load, and nothing persists between requests
''' except what is written to Session.
''' </summary>
Public Class SearchResults
    Inherits System.Web.UI.Page
    ''' <summary>
    ''' Receives the controls parsed from the XSLT output. It is the only place the rendered results
    ''' are added, so it stays empty when no language is set.
    ''' </summary>
    Protected WithEvents XmlContainer As System.Web.UI.WebControls.PlaceHolder

#Region " Web Form Designer Generated Code "

    'This call is required by the Web Form Designer.
    <System.Diagnostics.DebuggerStepThrough()> Private Sub InitializeComponent()

    End Sub

    'NOTE: The following placeholder declaration is required by the Web Form Designer.
    'Do not delete or move it.
    Private designerPlaceholderDeclaration As System.Object

    ''' <summary>
    ''' Runs before Load and only calls InitializeComponent, which is empty, so no controls are
    ''' created here.
    ''' </summary>
    Private Sub Page_Init(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles MyBase.Init
        'CODEGEN: This method call is required by the Web Form Designer
        'Do not modify it using the code editor.
        InitializeComponent()
    End Sub

#End Region

    ''' <summary>
    ''' Handles each request in one pass: it writes and flushes a wait indicator, pauses, and then,
    ''' only when search=yes, runs either the advanced or the simple search and renders the result.
    ''' Each successful branch leaves Session("Array2D") with one column per hit, in the same order
    ''' as the &lt;Mail&gt; elements, so a position in the list maps to its folder and UID.
    ''' </summary>
    Private Sub Page_Load(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles MyBase.Load
        Dim LoadingColor As Object
        ' Read as Object and concatenated straight into the style attribute, so the setting has to
        ' be a valid CSS colour value.
        LoadingColor = System.Configuration.ConfigurationSettings.AppSettings("LoadingColor")
        ' The div is given a placeholder character so it has content before the script below
        ' clears it and starts rewriting it.
        Response.Write("<div align='right' id='mydiv' style='FONT-WEIGHT: bold;COLOR: " & LoadingColor & "' >")
        Response.Write("_")
        Response.Write("</div>")
        Response.Write("<script>mydiv.innerText = '';</script>")
        ' The script defines a 1000 ms timer that writes the waiting message into the div.
        ' StartShowWait is called at the end of the same block, so the message appears as soon as
        ' the browser runs the script.
        Response.Write("<script language=javascript>;")
        Response.Write("var dots = 0;var dotmax = 10;function ShowWait()")
        Response.Write("{var output; output = 'Searching, please wait...';dots++;if(dots>=dotmax)dots=1;")
        Response.Write("mydiv.innerText = output;}")
        Response.Write("function StartShowWait(){mydiv.style.visibility = 'visible'; window.setInterval('ShowWait()',1000);}")
        Response.Write("function HideWait(){mydiv.style.display = 'none';window.clearInterval();}")
        Response.Write("StartShowWait();</script>")
        ' Flush sends the indicator now, before the blocking IMAP work. Without it the message
        ' would only arrive together with the finished page.
        Response.Flush()
        ' Pauses the request thread for LoadingTime milliseconds. The AppSettings string is
        ' converted to Integer by late binding, so a non-numeric value throws here, and an absent
        ' setting converts to 0 and gives no pause.
        System.Threading.Thread.Sleep(System.Configuration.ConfigurationSettings.AppSettings("LoadingTime"))
        ' Without search=yes, nothing beyond the wait indicator is produced, and only the final
        ' garbage collection runs.
        If Request.QueryString("search") = "yes" Then
            ' Advanced mode takes its criteria from the Adv* session values and covers either
            ' every folder or the single folder named in AdvSelSearchIn.
            If Request.QueryString("advancedsearch") = "yes" Then
                ' Declared As Object because the IMAP4 component returns late-bound objects whose
                ' members (name, UID, Flags, subject) are resolved at run time.
                Dim Mailboxes, objFol1, CurrentMailBoxName, Restult As Object
                Dim Array2D(,), X, Index, Index2 As Object
                Dim TempString, TotalLoopCount, RecordFound As Object
                Dim MessageNumber, UpperLimit, LowerLimit As Object
                Dim Encoding As System.Text.Encoding, Subject As Object, Length As Object
                Dim CoonverToString As Object, ShortSubject As Object
                Dim EncodingWIN1252 As System.Text.Encoding
                Dim bytes As Byte(), MailDate As Object

                ' The XML is built by plain string concatenation. The <Mails> opened here is the
                ' document root, and it is closed after all per-folder blocks at the end of this
                ' branch.
                TempString = "<Mails>" & vbCrLf
                TempString = TempString & "<AdvancedSearchResults>" & "yes" _
                    & "</AdvancedSearchResults>" & vbCrLf
                ' These two session flags record which kind of search produced the current
                ' results. The simple branch sets them the opposite way.
                Session("AdvancedSearchResults") = "yes"
                Session("SearchResults") = "no"

                ' Settings placed outside CDATA must contain no markup characters such as < or &,
                ' or LoadXml below rejects the whole document.
                TempString = TempString & "<ShowMailsSearchResultsColor>" & _
                                                               System.Configuration.ConfigurationSettings.AppSettings("ShowMailsSearchResultsColor") & "</ShowMailsSearchResultsColor>" & vbCrLf
                TempString = TempString & "<ShowMailsSearchResultsFontName>" & _
                                                               System.Configuration.ConfigurationSettings.AppSettings("ShowMailsSearchResultsFontName") & "</ShowMailsSearchResultsFontName>" & vbCrLf
                TempString = TempString & "<ShowMailsSearchResultsFontSize>" & _
                                                               System.Configuration.ConfigurationSettings.AppSettings("ShowMailsSearchResultsFontSize") & "</ShowMailsSearchResultsFontSize>" & vbCrLf
                ' The query text is wrapped in CDATA so markup characters typed by the user do not
                ' break parsing of the document.
                TempString = TempString & "<SearchedQuery><![CDATA[" & _
                                                               Session("SearchQuery") & "]]></SearchedQuery>" & vbCrLf
                TempString = TempString & "<ShowMailsTopBottomRowColor>" & _
                                                               System.Configuration.ConfigurationSettings.AppSettings("ShowMailsTopBottomRowColor") & "</ShowMailsTopBottomRowColor>" & vbCrLf
                TempString = TempString & "<ShowMailsBorderColor>" & _
                                                               System.Configuration.ConfigurationSettings.AppSettings("ShowMailsBorderColor") & "</ShowMailsBorderColor>" & vbCrLf

                ' These elements only echo the outcome of an earlier action passed back on the
                ' query string, next to the ConfirmMSG settings below. Nothing is moved, marked or
                ' deleted by this page.
                If Request.QueryString("MoveTo") = "yes" Then
                    TempString = TempString & "<MoveTo>" & "yes" _
                                    & "</MoveTo>" & vbCrLf
                End If
                ' Each MarkAs value is tested separately. Because the key yields one string, at
                ' most one <MarkAs> element is added; repeated keys arrive comma-joined and match
                ' none of the tests.
                If Request.QueryString("MarkAs") = "read" Then
                    TempString = TempString & "<MarkAs>" & "read" _
                                    & "</MarkAs>" & vbCrLf
                End If
                If Request.QueryString("MarkAs") = "unread" Then
                    TempString = TempString & "<MarkAs>" & "unread" _
                                    & "</MarkAs>" & vbCrLf
                End If
                If Request.QueryString("MarkAs") = "flagged" Then
                    TempString = TempString & "<MarkAs>" & "flagged" _
                                    & "</MarkAs>" & vbCrLf
                End If
                If Request.QueryString("MarkAs") = "unflagged" Then
                    TempString = TempString & "<MarkAs>" & "unflagged" _
                                    & "</MarkAs>" & vbCrLf
                End If
                If Request.QueryString("deleted") = "yes" Then
                    TempString = TempString & "<Deleted>" & "yes" _
                                    & "</Deleted>" & vbCrLf
                End If
                If Request.QueryString("mailsent") = "yes" Then
                    TempString = TempString & "<MailSent>" & "yes" _
                                    & "</MailSent>" & vbCrLf
                End If
                ' <Mailbox> wraps the colour and font settings, the folder-name list and every
                ' per-folder <Mails> block, and it is closed only after the search loop.
                TempString = TempString & "<Mailbox>" & vbCrLf
                TempString = TempString & "<ShowMailsAreaColor><![CDATA[" _
                & System.Configuration.ConfigurationSettings.AppSettings("ShowMailsAreaColor") & "]]></ShowMailsAreaColor>" _
                & vbCrLf
                TempString = TempString & "<ShowMailsHighlightColor><![CDATA[" _
                & System.Configuration.ConfigurationSettings.AppSettings("ShowMailsHighlightColor") & "]]></ShowMailsHighlightColor>" _
                & vbCrLf
                TempString = TempString & "<ShowMailsSelectColor><![CDATA[" _
                & System.Configuration.ConfigurationSettings.AppSettings("ShowMailsSelectColor") & "]]></ShowMailsSelectColor>" _
                & vbCrLf
                TempString = TempString & "<ShowMailsFromColor><![CDATA[" _
                & System.Configuration.ConfigurationSettings.AppSettings("ShowMailsFromColor") & "]]></ShowMailsFromColor>" _
                & vbCrLf
                TempString = TempString & "<ShowMailsFromFontName><![CDATA[" _
                & System.Configuration.ConfigurationSettings.AppSettings("ShowMailsFromFontName") & "]]></ShowMailsFromFontName>" _
                & vbCrLf
                TempString = TempString & "<ShowMailsFromFontSize><![CDATA[" _
                & System.Configuration.ConfigurationSettings.AppSettings("ShowMailsFromFontSize") & "]]></ShowMailsFromFontSize>" _
                & vbCrLf
                TempString = TempString & "<ShowMailsStaticTextColor><![CDATA[" _
                & System.Configuration.ConfigurationSettings.AppSettings("ShowMailsStaticTextColor") & "]]></ShowMailsStaticTextColor>" _
                & vbCrLf
                TempString = TempString & "<ShowMailsSubjectDateColor><![CDATA[" _
                & System.Configuration.ConfigurationSettings.AppSettings("ShowMailsSubjectDateColor") & "]]></ShowMailsSubjectDateColor>" _
                & vbCrLf
                TempString = TempString & "<ShowMailsSubjectDateFontName><![CDATA[" _
                & System.Configuration.ConfigurationSettings.AppSettings("ShowMailsSubjectDateFontName") & "]]></ShowMailsSubjectDateFontName>" _
                & vbCrLf
                TempString = TempString & "<ShowMailsSubjectDateFontSize><![CDATA[" _
                & System.Configuration.ConfigurationSettings.AppSettings("ShowMailsSubjectDateFontSize") & "]]></ShowMailsSubjectDateFontSize>" _
                & vbCrLf
                TempString = TempString & "<ShowMailsStaticLinksColor><![CDATA[" _
                & System.Configuration.ConfigurationSettings.AppSettings("ShowMailsStaticLinksColor") & "]]></ShowMailsStaticLinksColor>" _
                & vbCrLf
                TempString = TempString & "<ShowMailsStaticTextFontName><![CDATA[" _
                & System.Configuration.ConfigurationSettings.AppSettings("ShowMailsStaticTextFontName") & "]]></ShowMailsStaticTextFontName>" _
                & vbCrLf
                TempString = TempString & "<ShowMailsStaticTextFontSize><![CDATA[" _
                & System.Configuration.ConfigurationSettings.AppSettings("ShowMailsStaticTextFontSize") & "]]></ShowMailsStaticTextFontSize>" _
                & vbCrLf
                TempString = TempString & "<ShowMailsStaticLinksFontName><![CDATA[" _
                & System.Configuration.ConfigurationSettings.AppSettings("ShowMailsStaticLinksFontName") & "]]></ShowMailsStaticLinksFontName>" _
                & vbCrLf
                TempString = TempString & "<ShowMailsStaticLinksFontSize><![CDATA[" _
                & System.Configuration.ConfigurationSettings.AppSettings("ShowMailsStaticLinksFontSize") & "]]></ShowMailsStaticLinksFontSize>" _
                & vbCrLf

                TempString = TempString & "<ConfirmMSGBackColor>" & _
                        System.Configuration.ConfigurationSettings.AppSettings("ConfirmMSGBackColor") & "</ConfirmMSGBackColor>" & vbCrLf
                TempString = TempString & "<ConfirmMSGTextColor>" & _
                        System.Configuration.ConfigurationSettings.AppSettings("ConfirmMSGTextColor") & "</ConfirmMSGTextColor>" & vbCrLf
                TempString = TempString & "<ConfirmMSGFontSize>" & _
                        System.Configuration.ConfigurationSettings.AppSettings("ConfirmMSGFontSize") & "</ConfirmMSGFontSize>" & vbCrLf
                TempString = TempString & "<ConfirmMSGFontName>" & _
                        System.Configuration.ConfigurationSettings.AppSettings("ConfirmMSGFontName") & "</ConfirmMSGFontName>" & vbCrLf

                ' Two component instances are used. oIMAP4 lists folders and runs the searches,
                ' and oIMAP4List fetches headers for the UIDs found, so each keeps its own
                ' settings for its role.
                Dim oIMAP4 As New ADVIMAP4Lib.IMAP4
                Dim oIMAP4List As New ADVIMAP4Lib.IMAP4

                ' The listing and searching object takes its server name from the session, while
                ' the fetch object below takes it from AppSettings. Both must reach the same
                ' server for the searched UIDs to be valid in the fetch.
                oIMAP4.ServerName = Session("IMAP4ServerName")
                oIMAP4.Port = System.Configuration.ConfigurationSettings.AppSettings("IMAP4Port")
                oIMAP4.Timeout = System.Configuration.ConfigurationSettings.AppSettings("IMAP4Timeout")
                oIMAP4.UserName = Session("User_Name")
                oIMAP4.Password = Session("Password")
                ' In an IMAP LIST pattern, % matches within a single hierarchy level, so only
                ' top-level folders are returned.
                oIMAP4.WildCard = "%"
                ' The returned collection is enumerated twice in this branch: once for the
                ' folder-name list and once for the All search below.
                Mailboxes = oIMAP4.List()

                ' Errors are signalled through IsError rather than exceptions, and 0 means the
                ' last call succeeded.
                If oIMAP4.IsError = 0 Then
                    For Each objFol1 In Mailboxes
                        TempString = TempString & "<MailboxNames>" & vbCrLf
                        ' INBOX is shown in lower case. Other names are XML-escaped because,
                        ' unlike the mail fields, they are not wrapped in CDATA.
                        If objFol1.name = "INBOX" Then
                            CurrentMailBoxName = LCase(objFol1.name)
                            TempString = TempString & "<MailboxName>" & CurrentMailBoxName & "</MailboxName>" & vbCrLf
                        Else
                            TempString = TempString & "<MailboxName>" & _
                                                                                    System.Security.SecurityElement.Escape(CStr(objFol1.Name)) & "</MailboxName>" & vbCrLf
                        End If
                        TempString = TempString & "</MailboxNames>" & vbCrLf
                    Next
                Else
                    ' The script sends the top-level window to the start page, but server
                    ' processing continues and still builds the rest of the page.
                    Response.Write("<script language=javascript>top.location = 'Default.aspx';</script>")
                End If
                ' All: each listed folder is searched in turn, and hits from every folder are
                ' collected into one result set.
                If Session("AdvSelSearchIn") = "All" Then
                    ' UpperLimit counts the hits so far and is the next column to fill. LowerLimit
                    ' stays 0 and addresses the folder row, with row 1 holding the UID.
                    UpperLimit = 0
                    LowerLimit = 0
                    RecordFound = "No"
                    ' Starts as a 2x2 array so Session("Array2D") is two-dimensional even when
                    ' nothing matches. The first hit's ReDim Preserve shrinks it to a single
                    ' column.
                    ReDim Array2D(1, 1)
                    For Each objFol1 In Mailboxes
                        ' The folder is selected by its lower-cased name for INBOX, while the
                        ' fetch below uses the name as listed. IMAP treats INBOX
                        ' case-insensitively, so both refer to the same folder.
                        If objFol1.name = "INBOX" Then
                            CurrentMailBoxName = LCase(objFol1.name)
                            oIMAP4.MailBoxName = CurrentMailBoxName
                        Else
                            oIMAP4.MailBoxName = objFol1.name
                        End If

                        ' Search Query
                        Dim SearchQuery As Object
                        ' The criteria are rebuilt for every folder, although they depend only on
                        ' session values. Each non-empty text field adds its selected keyword plus
                        ' the quoted text. For example, AdvSelFrom FROM with AdvTxtFrom alice, and
                        ' AdvSelSubject SUBJECT with AdvTxtSubject report, give FROM "alice"
                        ' SUBJECT "report" after RTrim, and IMAP requires all listed criteria to
                        ' match.
                        SearchQuery = ""
                        If Session("AdvTxtFrom") <> "" Then
                            ' This first clause assigns rather than appends, which works only
                            ' because SearchQuery was just reset to an empty string.
                            SearchQuery = Session("AdvSelFrom") & " " & """" + Session("AdvTxtFrom") + """" & " "
                        End If
                        If Session("AdvTxtTo") <> "" Then
                            SearchQuery = SearchQuery & Session("AdvSelTo") & " " & """" + Session("AdvTxtTo") + """" & " "
                        End If
                        If Session("AdvTxtSubject") <> "" Then
                            SearchQuery = SearchQuery & Session("AdvSelSubject") & " " & """" + Session("AdvTxtSubject") + """" & " "
                        End If
                        If Session("AdvTxtBody") <> "" Then
                            ' Body has no selector field, so its keyword is fixed here instead of
                            ' coming from the session.
                            SearchQuery = SearchQuery & "Body  " & """" + Session("AdvTxtBody") + """" & " "
                        End If
                        If Session("AdvTxtSentDate") <> "" Then
                            SearchQuery = SearchQuery & Session("AdvSelSentDate") & " " & """" + Session("AdvTxtSentDate") + """" & " "
                        End If
                        ' Message type is added as a bare keyword with no quoted argument.
                        If Session("AdvSelMessageType") <> "" Then
                            SearchQuery = SearchQuery & Session("AdvSelMessageType") & " "
                        End If
                        ' RTrim removes the trailing space left by the last clause appended.
                        SearchQuery = RTrim(SearchQuery)
                        ' With every field blank, the folder is skipped without any server call,
                        ' so an empty advanced search over all folders ends in RecordNotFound.
                        If SearchQuery <> "" Then
                            oIMAP4.DataItems = SearchQuery
                            ' UID SEARCH returns UIDs rather than sequence numbers, so the values
                            ' can be passed straight to UIDFetch below.
                            Restult = oIMAP4.UIDSearch()
                            If oIMAP4.IsError = 0 Then
                                ' return the msg no of the search result
                                MessageNumber = Replace(Restult.MessageNumber, vbTab, ",")
                                ' An empty set means no match in this folder: no <Mails> block is
                                ' written and RecordFound keeps its previous value.
                                If MessageNumber <> "" Then
                                    oIMAP4List.ServerName = System.Configuration.ConfigurationSettings.AppSettings("IMAP4ServerName")
                                    oIMAP4List.Port = System.Configuration.ConfigurationSettings.AppSettings("IMAP4Port")
                                    oIMAP4List.Timeout = System.Configuration.ConfigurationSettings.AppSettings("IMAP4Timeout")
                                    oIMAP4List.UserName = Session("User_Name")
                                    oIMAP4List.Password = Session("Password")
                                    ' GetHeader requests headers only. The fetched messages come
                                    ' back in the order set by SortFirst and OrderBy, and both the
                                    ' XML and Array2D follow that order.
                                    oIMAP4List.DataItems = "GetHeader"
                                    oIMAP4List.MailBoxName = objFol1.name
                                    oIMAP4List.SortFirst = -1
                                    oIMAP4List.OrderBy = "Date_DESC"
                                    oIMAP4List.MessageNumberOrUid = MessageNumber
                                    ' Assigning the fetch result to Mailboxes does not change the
                                    ' outer loop, because For Each took its enumerator from the
                                    ' folder list before the loop began. From here on, Mailboxes
                                    ' holds messages rather than folders.
                                    Mailboxes = oIMAP4List.UIDFetch()
                                    ' Each folder with hits gets its own nested <Mails> block
                                    ' inside <Mailbox>.
                                    TempString = TempString & "<Mails>" & vbCrLf
                                    If oIMAP4List.IsError = 0 Then
                                        For Each X In Mailboxes
                                            TempString = TempString & "<Mail>" & vbCrLf
                                            ' TotalLoopCount is reset to 0 after each folder, so
                                            ' <MailboxNam> appears only on that folder's first
                                            ' mail, while <MailboxNa> repeats the folder on every
                                            ' mail. Before the first folder it is an unassigned
                                            ' Object, which compares equal to 0.
                                            If TotalLoopCount = 0 Then
                                                TempString = TempString & "<MailboxNam><![CDATA[" & objFol1.Name & "]]></MailboxNam>" & vbCrLf
                                            End If
                                            TempString = TempString & "<MailboxNa><![CDATA[" & objFol1.Name & "]]></MailboxNa>" & vbCrLf
                                            ' ReDim Preserve may only resize the last dimension,
                                            ' which is why hits grow along columns. After three
                                            ' hits the bounds are (1, 2), with columns 0 to 2.
                                            ReDim Preserve Array2D(1, UpperLimit)
                                            Array2D(LowerLimit, UpperLimit) = objFol1.Name
                                            ' Row 0 holds the folder and row 1 the UID, matching
                                            ' the checkbox value written below for the same mail.
                                            Array2D(LowerLimit + 1, UpperLimit) = X.UID
                                            TempString = TempString & "<Search>Yes</Search>" & vbCrLf
                                            ' InStr returns a 1-based position or 0, so any match
                                            ' counts as true. The flags are upper-cased first so
                                            ' the match ignores case.
                                            If InStr(UCase(X.Flags), "\FLAGGED") Then
                                                TempString = TempString & "<Flagged>yes</Flagged>" & vbCrLf
                                            End If
                                            TempString = TempString & "<Priority><![CDATA[" & X.Priority & "]]></Priority>" & vbCrLf
                                            ' Every checkbox shares the name myCheck and carries
                                            ' the UID as its value, so a posted form delivers the
                                            ' checked UIDs as one comma-joined field.
                                            TempString = TempString & "<CheckBox><![CDATA[<input type='checkbox' id='myCheck' name='myCheck' value=" & X.UID & " />]]></CheckBox>" & vbCrLf
                                            TempString = TempString & "<From><![CDATA[" & CDataText(X.From) & "]]></From>" & vbCrLf
                                            ' The subject is turned back into bytes with
                                            ' windows-1252 and those bytes are read as UTF-8. This
                                            ' recovers a UTF-8 subject that was decoded one byte
                                            ' per character: for example, the two characters Ã©
                                            ' (bytes C3 A9) become é. Plain ASCII passes through
                                            ' unchanged.
                                            Encoding = System.Text.Encoding.GetEncoding("UTF-8")
                                            EncodingWIN1252 = System.Text.Encoding.GetEncoding("windows-1252")
                                            bytes = EncodingWIN1252.GetBytes(X.subject)
                                            CoonverToString = Encoding.GetString(bytes)
                                            ShortSubject = CoonverToString
                                            ' SubjectLength is a string setting. The late-bound
                                            ' comparison with Len converts it to a number, and
                                            ' Left uses it as a character count. For example, with
                                            ' 40 and a 55-character subject, the first 40
                                            ' characters plus " ..." are kept.
                                            Length = System.Configuration.ConfigurationSettings.AppSettings("SubjectLength")
                                            If Len(CoonverToString) > Length Then
                                                ShortSubject = Left(CoonverToString, Length) & " ..."
                                            End If
                                            MailDate = X.Date
                                            ' The date is cut by total length alone: a string of
                                            ' exactly 31 characters keeps its first 16 characters,
                                            ' and any other length keeps 15.
                                            If Len(MailDate) = 31 Then
                                                MailDate = Left(MailDate, 16)
                                            Else
                                                MailDate = Left(MailDate, 15)
                                            End If
                                            TempString = TempString & "<Date><![CDATA[" & MailDate & "]]></Date>" & vbCrLf
                                            ' CDataText is applied to From and Subject before they
                                            ' enter CDATA. Priority, ContentType and the folder
                                            ' name are inserted without it.
                                            TempString = TempString & "<Subject><![CDATA[" & CDataText(ShortSubject) & "]]></Subject>" & vbCrLf
                                            TempString = TempString & "<ContentType><![CDATA[" & X.ContentType & "]]></ContentType>" & vbCrLf
                                            TempString = TempString & "<UID><![CDATA[" & X.UID & "]]></UID>" & vbCrLf
                                            ' Status is U when no \SEEN flag is present and R when
                                            ' it is.
                                            If InStr(UCase(X.Flags), "\SEEN") = 0 Then
                                                TempString = TempString & "<Status>U</Status>" & vbCrLf
                                            Else
                                                TempString = TempString & "<Status>R</Status>" & vbCrLf
                                            End If
                                            TempString = TempString & "</Mail>" & vbCrLf
                                            ' Advances the per-folder and overall counters for the
                                            ' next hit. LowerLimit is set back to the same 0 each
                                            ' time.
                                            TotalLoopCount = TotalLoopCount + 1
                                            UpperLimit = UpperLimit + 1
                                            LowerLimit = 0
                                        Next
                                    Else
                                        ' A failed header fetch writes its reason, and
                                        ' Response.End stops the request. No XML is transformed,
                                        ' the final garbage collection is skipped, and
                                        ' Session("Array2D") keeps whatever an earlier request
                                        ' stored.
                                        Response.Write("2: " & oIMAP4List.ErrorReason & "<br>")
                                        Response.End()
                                    End If
                                    ' Resets per-folder state. RecordFound becomes Yes whenever a
                                    ' non-empty UID set was fetched without error, even if the
                                    ' fetch returned no messages.
                                    MessageNumber = ""
                                    TotalLoopCount = 0
                                    RecordFound = "Yes"
                                    ' Closes this folder's block. The tag is appended without a
                                    ' line break, which the XML parser ignores.
                                    TempString = TempString & "</Mails>"
                                End If
                            Else
                                ' A failed search in one folder writes its reason to the page and
                                ' the loop moves on to the next folder.
                                Response.Write("1" & oIMAP4.ErrorReason & "<br>")
                            End If
                        End If
                    Next
                    If RecordFound = "No" Then
                        TempString = TempString & "<RecordNotFound>yes</RecordNotFound>" & vbCrLf
                    End If
                    TempString = TempString & "</Mailbox>" & vbCrLf
                    ' Stored after the loop. When nothing matched, this is still the initial 2x2
                    ' array with empty elements.
                    Session("Array2D") = Array2D
                Else
                    ' Single folder: Index fills the role of UpperLimit and Index2 that of
                    ' LowerLimit, with the same two-row column layout.
                    Index = 0
                    Index2 = 0
                    ReDim Array2D(1, 1)
                    RecordFound = "No"
                    ' Unlike the All path, the folder name is passed exactly as stored in the
                    ' session, including INBOX in whatever case it has there.
                    oIMAP4.MailBoxName = Session("AdvSelSearchIn")
                    Dim SearchQuery As Object
                    SearchQuery = ""
                    If Session("AdvTxtFrom") <> "" Then
                        SearchQuery = Session("AdvSelFrom") & " " & """" + Session("AdvTxtFrom") + """" & " "
                    End If
                    If Session("AdvTxtTo") <> "" Then
                        SearchQuery = SearchQuery & Session("AdvSelTo") & " " & """" + Session("AdvTxtTo") + """" & " "
                    End If
                    If Session("AdvTxtSubject") <> "" Then
                        SearchQuery = SearchQuery & Session("AdvSelSubject") & " " & """" + Session("AdvTxtSubject") + """" & " "
                    End If
                    If Session("AdvTxtBody") <> "" Then
                        SearchQuery = SearchQuery & "Body  " & """" + Session("AdvTxtBody") + """" & " "
                    End If
                    If Session("AdvTxtSentDate") <> "" Then
                        SearchQuery = SearchQuery & Session("AdvSelSentDate") & " " & """" + Session("AdvTxtSentDate") + """" & " "
                    End If
                    If Session("AdvSelMessageType") <> "" Then
                        SearchQuery = SearchQuery & Session("AdvSelMessageType") & " "
                    End If
                    ' Here the search runs even when every field is blank, so an empty criteria
                    ' string is sent and the server's reply decides the outcome.
                    SearchQuery = RTrim(SearchQuery)
                    oIMAP4.DataItems = SearchQuery
                    Restult = oIMAP4.UIDSearch()
                    If oIMAP4.IsError = 0 Then
                        ' return the msg no of the search result
                        MessageNumber = Replace(Restult.MessageNumber, vbTab, ",")
                        If MessageNumber <> "" Then
                            oIMAP4List.ServerName = System.Configuration.ConfigurationSettings.AppSettings("IMAP4ServerName")
                            oIMAP4List.Port = System.Configuration.ConfigurationSettings.AppSettings("IMAP4Port")
                            oIMAP4List.Timeout = System.Configuration.ConfigurationSettings.AppSettings("IMAP4Timeout")
                            oIMAP4List.UserName = Session("User_Name")
                            oIMAP4List.Password = Session("Password")
                            oIMAP4List.DataItems = "GetHeader"
                            ' The same session folder is used for the fetch, so the UIDs found
                            ' above are looked up in the folder they came from.
                            oIMAP4List.MailBoxName = Session("AdvSelSearchIn")
                            oIMAP4List.MessageNumberOrUid = MessageNumber
                            oIMAP4List.SortFirst = -1
                            oIMAP4List.OrderBy = "Date_DESC"
                            Mailboxes = oIMAP4List.UIDFetch()
                            TempString = TempString & "<Mails>" & vbCrLf
                            If oIMAP4List.IsError = 0 Then
                                For Each X In Mailboxes
                                    TempString = TempString & "<Mail>" & vbCrLf
                                    ' No <MailboxNam> element is written here, since every hit
                                    ' comes from the one folder.
                                    TempString = TempString & "<MailboxNa><![CDATA[" & Session("AdvSelSearchIn") & "]]></MailboxNa>" & vbCrLf
                                    ReDim Preserve Array2D(1, Index)
                                    Array2D(Index2, Index) = Session("AdvSelSearchIn")
                                    Array2D(Index2 + 1, Index) = X.UID
                                    TempString = TempString & "<Search>Yes</Search>" & vbCrLf
                                    If InStr(UCase(X.Flags), "\FLAGGED") Then
                                        TempString = TempString & "<Flagged>yes</Flagged>" & vbCrLf
                                    End If
                                    TempString = TempString & "<Priority><![CDATA[" & X.Priority & "]]></Priority>" & vbCrLf
                                    TempString = TempString & "<CheckBox><![CDATA[<input type='checkbox' id='myCheck' name='myCheck' value=" & X.UID & " />]]></CheckBox>" & vbCrLf
                                    TempString = TempString & "<From><![CDATA[" & CDataText(X.From) & "]]></From>" & vbCrLf
                                    Encoding = System.Text.Encoding.GetEncoding("UTF-8")
                                    EncodingWIN1252 = System.Text.Encoding.GetEncoding("windows-1252")
                                    bytes = EncodingWIN1252.GetBytes(X.subject)
                                    CoonverToString = Encoding.GetString(bytes)
                                    Subject = CoonverToString
                                    Length = System.Configuration.ConfigurationSettings.AppSettings("SubjectLength")
                                    If Len(CoonverToString) > Length Then
                                        Subject = Left(CoonverToString, Length) & " ..."
                                    End If
                                    MailDate = X.Date
                                    If Len(MailDate) = 31 Then
                                        MailDate = Left(MailDate, 16)
                                    Else
                                        MailDate = Left(MailDate, 15)
                                    End If
                                    TempString = TempString & "<Date><![CDATA[" & MailDate & "]]></Date>" & vbCrLf
                                    TempString = TempString & "<Subject><![CDATA[" & CDataText(Subject) & "]]></Subject>" & vbCrLf
                                    TempString = TempString & "<ContentType><![CDATA[" & X.ContentType & "]]></ContentType>" & vbCrLf
                                    TempString = TempString & "<UID><![CDATA[" & X.UID & "]]></UID>" & vbCrLf
                                    If InStr(UCase(X.Flags), "\SEEN") = 0 Then
                                        TempString = TempString & "<Status>U</Status>" & vbCrLf
                                    Else
                                        TempString = TempString & "<Status>R</Status>" & vbCrLf
                                    End If
                                    TempString = TempString & "</Mail>" & vbCrLf
                                    Index = Index + 1
                                    Index2 = 0
                                    ' RecordFound is set per returned message, so it becomes Yes
                                    ' only when at least one mail was actually listed.
                                    RecordFound = "Yes"
                                Next
                            Else
                                Response.Write("2: " & oIMAP4List.ErrorReason & "<br>")
                                Response.End()
                            End If
                            MessageNumber = ""
                            TempString = TempString & "</Mails>"
                        End If
                    Else
                        ' The error text is written, but processing continues to RecordNotFound
                        ' and the transform.
                        Response.Write("1" & oIMAP4.ErrorReason & "<br>")
                    End If
                    If RecordFound = "No" Then
                        TempString = TempString & "<RecordNotFound>yes</RecordNotFound>" & vbCrLf
                    End If
                    TempString = TempString & "</Mailbox>" & vbCrLf
                    ' Stored after the single fetch. With no hits it is the initial 2x2 array.
                    Session("Array2D") = Array2D
                End If
                ' Closes the root element opened at the start of this branch.
                TempString = TempString & "</Mails>" & vbCrLf

                ' Saved in the session as the URL that reproduces this advanced-results view. The
                ' simple branch saves its own URL without advancedsearch.
                Session("FileName") = "SearchResults.aspx?search=yes&advancedsearch=yes"
                ' Without a language, nothing is transformed or added to the placeholder, so the
                ' response holds only the wait indicator and any error text.
                If Session("Language") <> "" Then
                    Dim doc As New System.Xml.XmlDocument
                    ' LoadXml parses the concatenated string and throws on any malformed markup,
                    ' such as an unescaped character outside CDATA.
                    doc.LoadXml(TempString)
                    Dim xslPath As Object
                    Dim xslt As System.Xml.Xsl.XslTransform
                    Dim resolver As System.Xml.XmlUrlResolver
                    Dim xmlString As System.IO.StringWriter
                    Dim htmlData As String
                    ' The session language is used as a path segment under Languages, so it must
                    ' name a folder that contains ShowMails.xslt.
                    xslPath = Server.MapPath("Languages") & "/" + Session("Language") + "/ShowMails.xslt"
                    ' Create Your XSL File
                    Dim xslDoc As New System.Xml.XmlDocument
                    xslDoc.Load(xslPath)
                    ' Initialize The Xsl Transform Object
                    xslt = New System.Xml.Xsl.XslTransform
                    ' The two Nothing arguments give the stylesheet load no resolver and no
                    ' evidence, so the stylesheet itself is loaded without resolving external
                    ' references.
                    xslt.Load(xslDoc, Nothing, Nothing)
                    ' Initialize Url Resolver
                    resolver = New System.Xml.XmlUrlResolver
                    ' This resolver is used during the transform for any documents the stylesheet
                    ' loads, and it carries the process's default credentials.
                    resolver.Credentials = System.Net.CredentialCache.DefaultCredentials
                    ' Perform The Transformation And Output  
                    xmlString = New System.IO.StringWriter
                    ' No argument list is passed, so the stylesheet gets no parameters and takes
                    ' all its input from the XML document.
                    xslt.Transform(doc, Nothing, xmlString, resolver)
                    htmlData = xmlString.ToString()
                    ' ParseControl turns the HTML into controls, so the XSLT output must be markup
                    ' the ASP.NET page parser accepts. The result is added under the placeholder.
                    XmlContainer.Controls.Add(Page.ParseControl(htmlData))
                End If
            Else
                ' Simple search: the SearchQuery session value is matched with the IMAP TEXT
                ' criterion in every listed folder.
                Dim RecordFound As Object
                RecordFound = "No"
                ' Search Box Search
                Dim oIMAP4 As New ADVIMAP4Lib.IMAP4
                Dim oIMAP4List As New ADVIMAP4Lib.IMAP4
                Dim Mailboxes, objFol1, Restult, Messages As Object
                Dim Array2D(,), X As Object
                Dim TempString, TotalLoopCount, SearchQuery As Object
                Dim MessageNumber, UpperLimit, LowerLimit As Object
                Dim Encoding As System.Text.Encoding, Length As Object
                Dim ShortSubject As Object
                Dim EncodingWIN1252 As System.Text.Encoding
                Dim bytes As Byte(), CoonverToString As Object
                Dim MailDate As Object

                ' These are the same session-held server and credentials as in the advanced
                ' branch. The folder list is fetched before searching and requested again
                ' afterwards to build the folder-name list.
                oIMAP4.ServerName = Session("IMAP4ServerName")
                oIMAP4.Port = System.Configuration.ConfigurationSettings.AppSettings("IMAP4Port")
                oIMAP4.Timeout = System.Configuration.ConfigurationSettings.AppSettings("IMAP4Timeout")
                oIMAP4.UserName = Session("User_Name")
                oIMAP4.Password = Session("Password")
                oIMAP4.WildCard = "%"
                ' Initialized here, unlike in the advanced branch, so the first-mail test below
                ' starts from a real 0.
                TotalLoopCount = 0
                SearchQuery = Session("SearchQuery")
                ' If the list call fails, the search loop below still runs over whatever this
                ' returns, and the error only surfaces at the second list call.
                Mailboxes = oIMAP4.List()
                TempString = "<Mails>" & vbCrLf
                TempString = TempString & "<SearchResults>" & "yes" _
                    & "</SearchResults>" & vbCrLf
                Session("SearchResults") = "yes"
                Session("AdvancedSearchResults") = "no"
                TempString = TempString & "<ShowMailsSearchResultsColor>" & _
                                                               System.Configuration.ConfigurationSettings.AppSettings("ShowMailsSearchResultsColor") & "</ShowMailsSearchResultsColor>" & vbCrLf
                TempString = TempString & "<ShowMailsSearchResultsFontName>" & _
                                                               System.Configuration.ConfigurationSettings.AppSettings("ShowMailsSearchResultsFontName") & "</ShowMailsSearchResultsFontName>" & vbCrLf
                TempString = TempString & "<ShowMailsSearchResultsFontSize>" & _
                                                               System.Configuration.ConfigurationSettings.AppSettings("ShowMailsSearchResultsFontSize") & "</ShowMailsSearchResultsFontSize>" & vbCrLf
                TempString = TempString & "<SearchedQuery><![CDATA[" & _
                                                               Session("SearchQuery") & "]]></SearchedQuery>" & vbCrLf
                TempString = TempString & "<ShowMailsTopBottomRowColor>" & _
                                                               System.Configuration.ConfigurationSettings.AppSettings("ShowMailsTopBottomRowColor") & "</ShowMailsTopBottomRowColor>" & vbCrLf
                TempString = TempString & "<ShowMailsBorderColor>" & _
                                                               System.Configuration.ConfigurationSettings.AppSettings("ShowMailsBorderColor") & "</ShowMailsBorderColor>" & vbCrLf
                If Request.QueryString("MoveTo") = "yes" Then
                    TempString = TempString & "<MoveTo>" & "yes" _
                                    & "</MoveTo>" & vbCrLf
                End If
                If Request.QueryString("MarkAs") = "read" Then
                    TempString = TempString & "<MarkAs>" & "read" _
                                    & "</MarkAs>" & vbCrLf
                End If
                If Request.QueryString("MarkAs") = "unread" Then
                    TempString = TempString & "<MarkAs>" & "unread" _
                                    & "</MarkAs>" & vbCrLf
                End If
                If Request.QueryString("MarkAs") = "flagged" Then
                    TempString = TempString & "<MarkAs>" & "flagged" _
                                    & "</MarkAs>" & vbCrLf
                End If
                If Request.QueryString("MarkAs") = "unflagged" Then
                    TempString = TempString & "<MarkAs>" & "unflagged" _
                                    & "</MarkAs>" & vbCrLf
                End If
                If Request.QueryString("deleted") = "yes" Then
                    TempString = TempString & "<Deleted>" & "yes" _
                                    & "</Deleted>" & vbCrLf
                End If
                If Request.QueryString("mailsent") = "yes" Then
                    TempString = TempString & "<MailSent>" & "yes" _
                                    & "</MailSent>" & vbCrLf
                End If
                TempString = TempString & "<Mailbox>" & vbCrLf
                TempString = TempString & "<ShowMailsAreaColor><![CDATA[" _
                & System.Configuration.ConfigurationSettings.AppSettings("ShowMailsAreaColor") & "]]></ShowMailsAreaColor>" _
                & vbCrLf
                TempString = TempString & "<ShowMailsHighlightColor><![CDATA[" _
                & System.Configuration.ConfigurationSettings.AppSettings("ShowMailsHighlightColor") & "]]></ShowMailsHighlightColor>" _
                & vbCrLf
                TempString = TempString & "<ShowMailsSelectColor><![CDATA[" _
                & System.Configuration.ConfigurationSettings.AppSettings("ShowMailsSelectColor") & "]]></ShowMailsSelectColor>" _
                & vbCrLf
                TempString = TempString & "<ShowMailsFromColor><![CDATA[" _
                & System.Configuration.ConfigurationSettings.AppSettings("ShowMailsFromColor") & "]]></ShowMailsFromColor>" _
                & vbCrLf
                TempString = TempString & "<ShowMailsFromFontName><![CDATA[" _
                & System.Configuration.ConfigurationSettings.AppSettings("ShowMailsFromFontName") & "]]></ShowMailsFromFontName>" _
                & vbCrLf
                TempString = TempString & "<ShowMailsFromFontSize><![CDATA[" _
                & System.Configuration.ConfigurationSettings.AppSettings("ShowMailsFromFontSize") & "]]></ShowMailsFromFontSize>" _
                & vbCrLf
                TempString = TempString & "<ShowMailsStaticTextColor><![CDATA[" _
                & System.Configuration.ConfigurationSettings.AppSettings("ShowMailsStaticTextColor") & "]]></ShowMailsStaticTextColor>" _
                & vbCrLf
                TempString = TempString & "<ShowMailsSubjectDateColor><![CDATA[" _
                & System.Configuration.ConfigurationSettings.AppSettings("ShowMailsSubjectDateColor") & "]]></ShowMailsSubjectDateColor>" _
                & vbCrLf
                TempString = TempString & "<ShowMailsSubjectDateFontName><![CDATA[" _
                & System.Configuration.ConfigurationSettings.AppSettings("ShowMailsSubjectDateFontName") & "]]></ShowMailsSubjectDateFontName>" _
                & vbCrLf
                TempString = TempString & "<ShowMailsSubjectDateFontSize><![CDATA[" _
                & System.Configuration.ConfigurationSettings.AppSettings("ShowMailsSubjectDateFontSize") & "]]></ShowMailsSubjectDateFontSize>" _
                & vbCrLf
                TempString = TempString & "<ShowMailsStaticLinksColor><![CDATA[" _
                & System.Configuration.ConfigurationSettings.AppSettings("ShowMailsStaticLinksColor") & "]]></ShowMailsStaticLinksColor>" _
                & vbCrLf
                TempString = TempString & "<ShowMailsStaticTextFontName><![CDATA[" _
                & System.Configuration.ConfigurationSettings.AppSettings("ShowMailsStaticTextFontName") & "]]></ShowMailsStaticTextFontName>" _
                & vbCrLf
                TempString = TempString & "<ShowMailsStaticTextFontSize><![CDATA[" _
                & System.Configuration.ConfigurationSettings.AppSettings("ShowMailsStaticTextFontSize") & "]]></ShowMailsStaticTextFontSize>" _
                & vbCrLf
                TempString = TempString & "<ShowMailsStaticLinksFontName><![CDATA[" _
                & System.Configuration.ConfigurationSettings.AppSettings("ShowMailsStaticLinksFontName") & "]]></ShowMailsStaticLinksFontName>" _
                & vbCrLf
                TempString = TempString & "<ShowMailsStaticLinksFontSize><![CDATA[" _
                & System.Configuration.ConfigurationSettings.AppSettings("ShowMailsStaticLinksFontSize") & "]]></ShowMailsStaticLinksFontSize>" _
                & vbCrLf

                TempString = TempString & "<ConfirmMSGBackColor>" & _
                        System.Configuration.ConfigurationSettings.AppSettings("ConfirmMSGBackColor") & "</ConfirmMSGBackColor>" & vbCrLf
                TempString = TempString & "<ConfirmMSGTextColor>" & _
                        System.Configuration.ConfigurationSettings.AppSettings("ConfirmMSGTextColor") & "</ConfirmMSGTextColor>" & vbCrLf
                TempString = TempString & "<ConfirmMSGFontSize>" & _
                        System.Configuration.ConfigurationSettings.AppSettings("ConfirmMSGFontSize") & "</ConfirmMSGFontSize>" & vbCrLf
                TempString = TempString & "<ConfirmMSGFontName>" & _
                        System.Configuration.ConfigurationSettings.AppSettings("ConfirmMSGFontName") & "</ConfirmMSGFontName>" & vbCrLf
                ' Same layout as in the advanced All path: the array starts at 2x2, and each hit
                ' adds a column with the folder in row 0 and the UID in row 1.
                ReDim Array2D(1, 1)
                UpperLimit = 0
                LowerLimit = 0
                For Each objFol1 In Mailboxes
                    ' TEXT matches the string anywhere in a message's header or body. The query is
                    ' appended as given, with no quotes added.
                    oIMAP4.DataItems = "Text " & SearchQuery
                    ' Here the folder name is used exactly as listed, including INBOX in its
                    ' original case.
                    oIMAP4.MailBoxName = objFol1.name
                    Restult = oIMAP4.UIDSearch()
                    If oIMAP4.IsError = 0 Then
                        MessageNumber = Replace(Restult.MessageNumber, vbTab, ",")
                        If MessageNumber <> "" Then
                            oIMAP4List.ServerName = System.Configuration.ConfigurationSettings.AppSettings("IMAP4ServerName")
                            oIMAP4List.Port = System.Configuration.ConfigurationSettings.AppSettings("IMAP4Port")
                            oIMAP4List.Timeout = System.Configuration.ConfigurationSettings.AppSettings("IMAP4Timeout")
                            oIMAP4List.UserName = Session("User_Name")
                            oIMAP4List.Password = Session("Password")
                            oIMAP4List.DataItems = "GetHeader"
                            oIMAP4List.MailBoxName = objFol1.name
                            oIMAP4List.SortFirst = -1
                            oIMAP4List.OrderBy = "Date_DESC"
                            oIMAP4List.MessageNumberOrUid = MessageNumber
                            ' The fetch result goes into Messages, so Mailboxes keeps the folder
                            ' list during the loop.
                            Messages = oIMAP4List.UIDFetch()
                            TempString = TempString & "<Mails>" & vbCrLf
                            If oIMAP4List.IsError = 0 Then
                                For Each X In Messages
                                    TempString = TempString & "<Mail>" & vbCrLf
                                    ' As in the advanced path, <MailboxNam> marks only the first
                                    ' mail of each folder because TotalLoopCount is reset after
                                    ' every folder.
                                    If TotalLoopCount = 0 Then
                                        TempString = TempString & "<MailboxNam><![CDATA[" & objFol1.Name & "]]></MailboxNam>" & vbCrLf
                                    End If
                                    TempString = TempString & "<MailboxNa><![CDATA[" & objFol1.Name & "]]></MailboxNa>" & vbCrLf
                                    ' Grows the last dimension only, so the folder/UID rows stay
                                    ' fixed while columns are added one per hit.
                                    ReDim Preserve Array2D(1, UpperLimit)
                                    Array2D(LowerLimit, UpperLimit) = objFol1.Name
                                    Array2D(LowerLimit + 1, UpperLimit) = X.UID
                                    TempString = TempString & "<Search>Yes</Search>" & vbCrLf
                                    If InStr(UCase(X.Flags), "\FLAGGED") Then
                                        TempString = TempString & "<Flagged>yes</Flagged>" & vbCrLf
                                    End If
                                    TempString = TempString & "<Priority><![CDATA[" & X.Priority & "]]></Priority>" & vbCrLf
                                    ' The checkbox value is the UID, and Array2D's column at the
                                    ' same position supplies the folder for that UID.
                                    TempString = TempString & "<CheckBox><![CDATA[<input type='checkbox' id='myCheck' name='myCheck' value=" & X.UID & " />]]></CheckBox>" & vbCrLf
                                    TempString = TempString & "<From><![CDATA[" & CDataText(X.From) & "]]></From>" & vbCrLf
                                    ' Same byte-level re-encoding as in the advanced branch:
                                    ' windows-1252 bytes are read back as UTF-8.
                                    Encoding = System.Text.Encoding.GetEncoding("UTF-8")
                                    EncodingWIN1252 = System.Text.Encoding.GetEncoding("windows-1252")
                                    bytes = EncodingWIN1252.GetBytes(X.subject)
                                    CoonverToString = Encoding.GetString(bytes)
                                    ShortSubject = CoonverToString
                                    Length = System.Configuration.ConfigurationSettings.AppSettings("SubjectLength")
                                    If Len(CoonverToString) > Length Then
                                        ShortSubject = Left(CoonverToString, Length) & " ..."
                                    End If
                                    ' Same length rule: exactly 31 characters keeps 16, and
                                    ' anything else keeps 15.
                                    MailDate = X.Date
                                    If Len(MailDate) = 31 Then
                                        MailDate = Left(MailDate, 16)
                                    Else
                                        MailDate = Left(MailDate, 15)
                                    End If
                                    TempString = TempString & "<Date><![CDATA[" & MailDate & "]]></Date>" & vbCrLf
                                    TempString = TempString & "<Subject><![CDATA[" & CDataText(ShortSubject) & "]]></Subject>" & vbCrLf
                                    TempString = TempString & "<ContentType><![CDATA[" & X.ContentType & "]]></ContentType>" & vbCrLf
                                    TempString = TempString & "<UID><![CDATA[" & X.UID & "]]></UID>" & vbCrLf
                                    If InStr(UCase(X.Flags), "\SEEN") = 0 Then
                                        TempString = TempString & "<Status>U</Status>" & vbCrLf
                                    Else
                                        TempString = TempString & "<Status>R</Status>" & vbCrLf
                                    End If
                                    TempString = TempString & "</Mail>" & vbCrLf
                                    TotalLoopCount = TotalLoopCount + 1
                                    UpperLimit = UpperLimit + 1
                                    LowerLimit = 0
                                    ' RecordFound is set per returned message, so any single hit
                                    ' in any folder suppresses the not-found element.
                                    RecordFound = "Yes"


                                Next
                            Else
                                ' A fetch failure ends the request here, before Array2D or
                                ' FileName are stored and before any transform.
                                Response.Write("2: " & oIMAP4List.ErrorReason & "<br>")
                                Response.End()
                            End If
                            MessageNumber = ""
                            TotalLoopCount = 0
                            TempString = TempString & "</Mails>" & vbCrLf
                        End If
                    Else
                        ' Search errors carry a "1: " prefix, and the loop continues with the next
                        ' folder.
                        Response.Write("1: " & oIMAP4.ErrorReason & "<br>")
                    End If
                Next
                ' The element's text here is No, while the advanced branch writes yes.
                If RecordFound = "No" Then
                    TempString = TempString & "<RecordNotFound>No</RecordNotFound>" & vbCrLf
                End If
                TempString = TempString & "</Mailbox>" & vbCrLf

                ' The folder list is requested a second time and placed after </Mailbox>, whereas
                ' the advanced branch writes it inside <Mailbox>.
                oIMAP4.WildCard = "%"
                Messages = oIMAP4.List()

                If oIMAP4.IsError = 0 Then
                    For Each objFol1 In Messages
                        TempString = TempString & "<MailboxNames>" & vbCrLf
                        ' INBOX is shown in lower case, and every other name is escaped because it
                        ' sits outside CDATA.
                        If objFol1.name = "INBOX" Then
                            Dim Inbox As Object
                            Inbox = LCase(objFol1.name)
                            TempString = TempString & "<MailboxName>" & Inbox & "</MailboxName>" & vbCrLf
                        Else
                            TempString = TempString & "<MailboxName>" & _
                                                System.Security.SecurityElement.Escape(CStr(objFol1.Name)) & "</MailboxName>" & vbCrLf
                        End If
                        TempString = TempString & "</MailboxNames>" & vbCrLf
                    Next
                Else
                    ' Same redirect script as in the advanced branch. Server code continues and
                    ' still saves the array and runs the transform.
                    Response.Write("<script language=javascript>top.location = 'Default.aspx';</script>")
                End If
                ' Stored only after both searching and listing, so a fetch failure that ended the
                ' response leaves the previous search's array in the session.
                Session("Array2D") = Array2D
                TempString = TempString & "</Mails>" & vbCrLf
                ' Saved URL for this view. Unlike the advanced one, it has no advancedsearch key.
                Session("FileName") = "SearchResults.aspx?search=yes"

                If Session("Language") <> "" Then

                    Dim doc As New System.Xml.XmlDocument
                    ' The same parse-and-transform steps as in the advanced branch follow; LoadXml
                    ' throws if any concatenated value broke the markup.
                    doc.LoadXml(TempString)
                    Dim xslPath As Object
                    Dim xslt As System.Xml.Xsl.XslTransform
                    Dim resolver As System.Xml.XmlUrlResolver
                    Dim xmlString As System.IO.StringWriter
                    Dim htmlData As String
                    ' Uses the same per-language stylesheet as the advanced branch, so one
                    ' stylesheet renders both result layouts.
                    xslPath = Server.MapPath("Languages") & "/" + Session("Language") + "/ShowMails.xslt"
                    ' Create Your XSL File
                    Dim xslDoc As New System.Xml.XmlDocument
                    xslDoc.Load(xslPath)
                    ' Initialize The Xsl Transform Object
                    xslt = New System.Xml.Xsl.XslTransform
                    xslt.Load(xslDoc, Nothing, Nothing)
                    ' Initialize Url Resolver
                    resolver = New System.Xml.XmlUrlResolver
                    resolver.Credentials = System.Net.CredentialCache.DefaultCredentials
                    ' Perform The Transformation And Output  
                    xmlString = New System.IO.StringWriter
                    ' The transform writes HTML into a StringWriter, which becomes the text handed
                    ' to ParseControl.
                    xslt.Transform(doc, Nothing, xmlString, resolver)
                    htmlData = xmlString.ToString()
                    ' The parsed controls are the only search output that reaches the placeholder.
                    XmlContainer.Controls.Add(Page.ParseControl(htmlData))
                End If
            End If
        End If
        ' Forces a full garbage collection at the end of every request that gets here, including
        ' requests without a search. Requests stopped by Response.End skip it.
        System.GC.Collect()
    End Sub

End Class
End Namespace
