' Moves messages to the mailbox named by the MailboxName query value, then redirects the browser
' back to the listing page. Each message is moved by copying it by UID and then deleting the
' source copy. Connection settings come from the session and from application settings. The
' messages come from the query string or the session, depending on whether the request is flagged
' as a search. On an error the error text is written and the response ends, so messages already
' moved stay moved.
Namespace WebMail
Partial Public Class MoveTo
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
    ''' The delete runs only if the copy reported no error, because a failed copy ends the response
    ''' first.
    ''' </summary>
    Private Sub Page_Load(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles MyBase.Load
        Dim objIMAP4 As ADVIMAP4Lib.IMAP4
        Dim CtrlArray, Array2DLimit, MailboxName As Object
        Dim Array2D, Counter, ArrayUpperBound As Object
        Dim LoopVariable As Object

        objIMAP4 = New ADVIMAP4Lib.IMAP4
        objIMAP4.ServerName = Session("IMAP4ServerName")
        objIMAP4.Port = System.Configuration.ConfigurationSettings.AppSettings("IMAP4Port")
        objIMAP4.Timeout = System.Configuration.ConfigurationSettings.AppSettings("IMAP4Timeout")
        objIMAP4.UserName = Session("User_Name")
        objIMAP4.Password = Session("Password")

        ' Counter indexes the next UID in CtrlArray that is still waiting to be matched.
        Counter = 0
        If Request.QueryString("search") = "yes" Then
            If Request.QueryString("ctrlArray") <> "" Then
                ' In search mode ctrlArray is a comma-separated list of UIDs. Session("Array2D")
                ' holds columns of (mailbox name, UID), so the hits can come from different
                ' mailboxes.
                CtrlArray = Split(Request.QueryString("ctrlArray"), ",")
                ArrayUpperBound = UBound(CtrlArray)
                Array2D = Session("Array2D")
                Array2DLimit = UBound(Array2D, 2)
                ' Counter advances only on a match, so UIDs must be in the same order as the
                ' Array2D columns. For example, "5,9" against the columns
                ' (INBOX,5),(Sent,7),(INBOX,9) moves 5 and 9 from INBOX, while "9,5" moves only 9.
                For LoopVariable = 0 To Array2DLimit
                    If Counter <= ArrayUpperBound Then
                        If Array2D(1, LoopVariable) = CtrlArray(Counter) Then
                            MailboxName = Array2D(0, LoopVariable)
                            objIMAP4.MailBoxName = MailboxName
                            objIMAP4.MessageNumberOrUid = CtrlArray(Counter)
                            objIMAP4.NewMailBoxName = Request.QueryString("MailboxName")
                            objIMAP4.UIDCopy()
                            If objIMAP4.IsError = 1 Then
                                Response.Write("HH")
                                Response.Write(objIMAP4.ErrorReason)
                                Response.End()
                            End If

                            ' The mailbox is set again before the delete, so the delete targets
                            ' the mailbox where the matched UID was found.
                            objIMAP4.MailBoxName = MailboxName
                            objIMAP4.MessageNumberOrUid = CtrlArray(Counter)
                            objIMAP4.UIDDeleteMessages()
                            If objIMAP4.IsError Then
                                Response.Write(objIMAP4.ErrorReason)
                                Response.End()
                            End If
                            Counter = Counter + 1
                        End If
                    End If
                Next
            End If
        Else
            ' Outside search mode every message is in the mailbox currently held in the session.
            objIMAP4.MailBoxName = Session("MailboxName")
            If Request.QueryString("ctrlArray") <> "" Then
                ' The whole ctrlArray value is passed unsplit as MessageNumberOrUid to one copy
                ' and one delete.
                CtrlArray = Request.QueryString("ctrlArray")
                objIMAP4.MessageNumberOrUid = CtrlArray
                objIMAP4.NewMailBoxName = Request.QueryString("MailboxName")
                objIMAP4.UIDCopy()
                If objIMAP4.IsError = 1 Then
                    Response.Write(objIMAP4.ErrorReason)
                    Response.End()
                End If

                objIMAP4.MailBoxName = Session("MailboxName")
                objIMAP4.MessageNumberOrUid = CtrlArray
                objIMAP4.UIDDeleteMessages()
                If objIMAP4.IsError Then
                    Response.Write(objIMAP4.ErrorReason)
                    Response.End()
                End If
            Else

                ' With no ctrlArray, only the single message in Session("MessageUID") is moved.
                objIMAP4.MessageNumberOrUid = Session("MessageUID")
                objIMAP4.NewMailBoxName = Request.QueryString("MailboxName")
                objIMAP4.UIDCopy()
                If objIMAP4.IsError Then
                    Response.Write(objIMAP4.ErrorReason)
                    Response.End()
                End If

                objIMAP4.MailBoxName = Session("MailboxName")
                objIMAP4.MessageNumberOrUid = Session("MessageUID")
                objIMAP4.UIDDeleteMessages()
                If objIMAP4.IsError Then
                    Response.Write(objIMAP4.ErrorReason)
                    Response.End()
                End If

            End If
        End If
        ' Session("FileName") must already contain a query string, because the paging values are
        ' appended with "&". MoveTo=yes, and showAllMails=yes when set, are passed back to the
        ' listing.
        If Session("ShowAllMails") = "yes" Then
            Response.Redirect(Session("FileName") & "&NextCount=" & Session("NextCount") & "&BackCount=" & Session("BackCount") & "&MoveTo=yes&showAllMails=yes")
        Else
            Response.Redirect(Session("FileName") & "&NextCount=" & Session("NextCount") & "&BackCount=" & Session("BackCount") & "&MoveTo=yes")
        End If
        objIMAP4 = Nothing
        GC.Collect()
    End Sub

End Class
End Namespace
