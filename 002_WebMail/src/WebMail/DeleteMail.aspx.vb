' Deletes mail over IMAP by copying each message into the mailbox named by the Deleted appSetting
' and then deleting it from where it was. Page_Load configures one IMAP4 component from session
' and appSettings and then takes one of three paths. The first handles UIDs picked from search
' results, each resolved to its own mailbox through the session Array2D. The second handles a
' comma-separated UID list for the current mailbox, and the third handles the single message held
' in MessageUID. A component error writes its reason and ends the response; otherwise the browser
' is redirected to the stored listing address with its paging counts and deleted=yes.
Namespace WebMail
Public Class DeleteMail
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

        ' Server, credentials and the current mailbox come from session; port and timeout come
        ' from appSettings.
        ADVIMAP4Lib_IMAP4.ServerName = Session("IMAP4ServerName")
        ADVIMAP4Lib_IMAP4.Port = CInt(System.Configuration.ConfigurationSettings.AppSettings("IMAP4Port"))
        ADVIMAP4Lib_IMAP4.Timeout = CInt(System.Configuration.ConfigurationSettings.AppSettings("IMAP4Timeout"))
        ADVIMAP4Lib_IMAP4.UserName = Session("User_Name")
        ADVIMAP4Lib_IMAP4.Password = Session("Password")
        ADVIMAP4Lib_IMAP4.MailBoxName = Session("MailboxName")

        Dim ctrlArray, mailboxName, dataItem
        dataItem = 0

        ' Search results can span mailboxes, so each selected UID is deleted from the mailbox it
        ' was found in rather than from the current one.
        If Request.QueryString("search") = "yes" Then

            If Request.QueryString("ctrlArray") <> "" Then
                'Splits value returns a 1 Dimensional Array
                ctrlArray = Split(Request.QueryString("ctrlArray"), ",")
                Dim ctrlArrayLimit
                'Gets the upper bound of 1 Dimensional Array
                ctrlArrayLimit = UBound(ctrlArray)
                Response.Write("CTRLArray:" & ctrlArrayLimit & "<br>")

                '2 Dimensional Array which consists of MailBoxName and Mail Uid's of the search result
                Dim Array2DSearchResult
                Array2DSearchResult = Session("Array2D")

                Dim Array2DLimit
                'Gets the upper bound of 2 Dimensional Array
                Array2DLimit = UBound(Array2DSearchResult, 2)
                Dim i

                ' dataItem advances only on a match, so the selected UIDs must appear in the same
                ' order as in Array2D. With hits 5, 9 and 12 and a selection of 9,12, column 1
                ' matches 9 and column 2 matches 12, but a selection of 12,9 matches only 12.
                For i = 0 To Array2DLimit
                    If dataItem <= ctrlArrayLimit Then
                        'Compare the Uid in the Array2D with Uid of the delete ctrlArray
                        If Array2DSearchResult(1, i) = ctrlArray(dataItem) Then
                            'Store the MailBoxName of the Uid in mailboxName variable
                            mailboxName = Array2DSearchResult(0, i)
                            ' The copy into the Deleted mailbox comes first and the original is
                            ' removed after it; ending the response on a copy error stops the
                            ' delete from running.
                            ADVIMAP4Lib_IMAP4.MailBoxName = mailboxName
                            ADVIMAP4Lib_IMAP4.MessageNumberOrUid = ctrlArray(dataItem)
                            ADVIMAP4Lib_IMAP4.NewMailBoxName = System.Configuration.ConfigurationSettings.AppSettings("Deleted")
                            Response.Write(Server.HtmlEncode(Request.QueryString("MailboxName")))
                            ADVIMAP4Lib_IMAP4.UIDCopy()
                            If ADVIMAP4Lib_IMAP4.IsError = 1 Then
                                Response.Write(ADVIMAP4Lib_IMAP4.ErrorReason)
                                Response.End()
                            End If

                            ADVIMAP4Lib_IMAP4.MailBoxName = mailboxName
                            ADVIMAP4Lib_IMAP4.MessageNumberOrUid = ctrlArray(dataItem)
                            ADVIMAP4Lib_IMAP4.UIDDeleteMessages()

                            If ADVIMAP4Lib_IMAP4.IsError Then
                                Response.Write(ADVIMAP4Lib_IMAP4.ErrorReason)
                                Response.End()
                            End If
                            dataItem = dataItem + 1

                        End If
                    End If
                Next
            End If

        Else
            ADVIMAP4Lib_IMAP4.MailBoxName = Session("MailboxName")
            ' The whole comma-separated list is passed at once, so one copy and one delete cover
            ' every selected message.
            If Request.QueryString("ctrlArray") <> "" Then
                ctrlArray = Request.QueryString("ctrlArray")
                ADVIMAP4Lib_IMAP4.MessageNumberOrUid = ctrlArray
                ADVIMAP4Lib_IMAP4.NewMailBoxName = System.Configuration.ConfigurationSettings.AppSettings("Deleted")
                ' Mail already in the Deleted mailbox is not copied again, so deleting there
                ' removes it outright.
                If (Session("MailboxName") <> System.Configuration.ConfigurationSettings.AppSettings("Deleted")) Then
                    ADVIMAP4Lib_IMAP4.UIDCopy()
                    If ADVIMAP4Lib_IMAP4.IsError = 1 Then
                        Response.Write(ADVIMAP4Lib_IMAP4.ErrorReason)
                        Response.End()
                    End If
                End If

                ADVIMAP4Lib_IMAP4.MailBoxName = Session("MailboxName")
                'Passes a list of UID's appended with a comma to UidDeleteMessages method
                ADVIMAP4Lib_IMAP4.MessageNumberOrUid = ctrlArray

                ADVIMAP4Lib_IMAP4.UidDeleteMessages()

                If ADVIMAP4Lib_IMAP4.IsError Then
                    Response.Write(ADVIMAP4Lib_IMAP4.ErrorReason)
                    Response.End()
                End If

            Else
                ' Without a selection list, the message currently open, stored in MessageUID, is
                ' deleted the same way.
                ADVIMAP4Lib_IMAP4.MessageNumberOrUid = Session("MessageUID")
                ADVIMAP4Lib_IMAP4.NewMailBoxName = System.Configuration.ConfigurationSettings.AppSettings("Deleted")
                If (Session("MailboxName") <> System.Configuration.ConfigurationSettings.AppSettings("Deleted")) Then

                    ADVIMAP4Lib_IMAP4.UIDCopy()
                    If ADVIMAP4Lib_IMAP4.IsError Then
                        Response.Write(ADVIMAP4Lib_IMAP4.ErrorReason)
                        Response.End()
                    End If
                End If

                ADVIMAP4Lib_IMAP4.MailBoxName = Session("MailboxName")
                ADVIMAP4Lib_IMAP4.MessageNumberOrUid = Session("MessageUID")
                ADVIMAP4Lib_IMAP4.UIDDeleteMessages()
                If ADVIMAP4Lib_IMAP4.IsError Then
                    Response.Write(ADVIMAP4Lib_IMAP4.ErrorReason)
                    Response.End()
                End If
            End If

        End If

        ' Session FileName is extended with &, so it must already carry a query string;
        ' ShowAllMails=yes is passed on only when it is set in session.
        If Session("ShowAllMails") = "yes" Then
            Response.Redirect(Session("FileName") & "&NextCount=" & Session("NextCount") & "&BackCount=" & Session("BackCount") & "&deleted=yes&ShowAllMails=yes")
        Else

            Response.Redirect(Session("FileName") & "&NextCount=" & Session("NextCount") & "&BackCount=" & Session("BackCount") & "&deleted=yes")
        End If
        ADVIMAP4Lib_IMAP4 = Nothing
        GC.Collect()
    End Sub

End Class
End Namespace
