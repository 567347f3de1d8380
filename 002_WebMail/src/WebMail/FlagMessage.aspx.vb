' Flags or unflags messages on an IMAP server through the ADVIMAP4Lib component, then sends the
' browser back to the message list. Page_Load builds one IMAP4 client from session credentials and
' app settings. It reads each target message's flags with a UID header fetch and sends a UID store
' that adds or removes \Flagged only when the message differs from the requested markAs value. In
' search mode each UID's mailbox is looked up in the session's Array2D; otherwise all UIDs use the
' session's current mailbox. The return URL is built from the session values FileName, NextCount
' and BackCount, with MarkAs added when a store was sent.
Imports ADVIMAP4Lib
Namespace WebMail
Public Class FlagMessage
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

    Private Sub Page_Load(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles MyBase.Load
        ' Everything is declared as Object, so the IMAP4 members and the Message.Flags property
        ' are resolved by late binding at run time.
        Dim MailboxName, Ctrls, CtrlArray, Count, Array2DLimit, Messages, Array2D, Message As Object
        Dim objIMAP4 As New IMAP4()
        objIMAP4.ServerName = Session("IMAP4ServerName")
        ' AppSettings returns strings, and these are converted implicitly to whatever types Port
        ' and Timeout take.
        objIMAP4.Port = System.Configuration.ConfigurationSettings.AppSettings("IMAP4Port")
        objIMAP4.Timeout = System.Configuration.ConfigurationSettings.AppSettings("IMAP4Timeout")
        objIMAP4.UserName = Session("User_Name")
        objIMAP4.Password = Session("Password")
        Dim CntVariable, ArrayLenVar
        CntVariable = 0
        ' Search results can span several mailboxes, so each UID needs its mailbox found before it
        ' can be fetched or stored.
        If Request.QueryString("search") = "yes" Then
            If Request.QueryString("ctrlArray") <> "" Then
                CtrlArray = Split(Request.QueryString("ctrlArray"), ",")
                ArrayLenVar = UBound(CtrlArray)
                Array2D = Session("Array2D")
                ' Array2D keeps the mailbox name in row 0 and the UID in row 1, with one column
                ' per hit; this is the last column index.
                Array2DLimit = UBound(Array2D, 2)
                For Count = 0 To Array2DLimit
                    ' CntVariable moves forward only on a match, so ctrlArray must list UIDs in
                    ' Array2D's column order. With columns 5, 9, 12, the value "9,12" matches at
                    ' columns 1 and 2. The value "12,9" matches 12 at column 2, the loop then
                    ' ends, and 9 is never handled.
                    If CntVariable <= ArrayLenVar Then
                        If Array2D(1, Count) = CtrlArray(CntVariable) Then
                            MailboxName = Array2D(0, Count)
                            objIMAP4.MessageNumberOrUid = CtrlArray(CntVariable)
                            objIMAP4.MailBoxName = MailboxName
                            objIMAP4.DataItems = "GetHeader"
                            ' The fetch brings back header data for this one UID, so the flag test
                            ' below sees only that message.
                            Messages = objIMAP4.UIDFetch
                            ' On a server error the reason text ends the response; no redirect
                            ' follows unless a store for an earlier hit has set it.
                            If objIMAP4.IsError = 1 Then
                                Response.Write(objIMAP4.ErrorReason)
                                Response.End()
                            End If
                            For Each Message In Messages
                                ' InStr returns the match position, and any nonzero value counts
                                ' as True; UCase makes the test ignore case.
                                If InStr(UCase(Message.Flags), "\FLAGGED") Then
                                    If Request.QueryString("markAs") = "unflagged" Then
                                        objIMAP4.DataItems = "-flags"
                                        If Request.QueryString("ctrlArray") <> "" Then
                                            objIMAP4.MailBoxName = MailboxName
                                            objIMAP4.MessageNumberOrUid = CtrlArray(CntVariable)
                                            objIMAP4.DataItemValues = "\Flagged"
                                            objIMAP4.UIDStore()
                                        Else
                                            objIMAP4.MessageNumberOrUid = Session("MessageUID")
                                            objIMAP4.DataItemValues = "\Flagged"
                                            objIMAP4.UIDStore()
                                        End If
                                        If Session("ShowAllMails") = "yes" Then
                                            ' Passing False lets the loop go on to later UIDs.
                                            ' Each later redirect replaces the location, so the
                                            ' last store's URL is the one sent.
                                            Response.Redirect(Session("FileName") & "&NextCount=" & Session("NextCount") & "&BackCount=" & Session("BackCount") & "&MarkAs=unflagged&showAllMails=yes", False)
                                        Else
                                            Response.Redirect(Session("FileName") & "&NextCount=" & Session("NextCount") & "&BackCount=" & Session("BackCount") & "&MarkAs=unflagged", False)
                                        End If
                                    End If
                                Else
                                    If Request.QueryString("markAs") = "flagged" Then
                                        objIMAP4.DataItems = "+flags"
                                        If Request.QueryString("ctrlArray") <> "" Then
                                            objIMAP4.MessageNumberOrUid = CtrlArray(CntVariable)
                                            objIMAP4.DataItemValues = "\Flagged"
                                            objIMAP4.UIDStore()
                                        Else
                                            objIMAP4.MessageNumberOrUid = Session("MessageUID")
                                            objIMAP4.DataItemValues = "\Flagged"
                                            objIMAP4.UIDStore()
                                        End If
                                        If Session("ShowAllMails") = "yes" Then
                                            Response.Redirect(Session("FileName") & "&NextCount=" & Session("NextCount") & "&BackCount=" & Session("BackCount") & "&MarkAs=flagged&showAllMails=yes", False)
                                        Else
                                            Response.Redirect(Session("FileName") & "&NextCount=" & Session("NextCount") & "&BackCount=" & Session("BackCount") & "&MarkAs=flagged", False)
                                        End If
                                    End If
                                End If
                            Next
                            CntVariable = CntVariable + 1
                        End If
                    End If
                Next
            End If
        Else

            ' In this mode every UID lives in the session's current mailbox, so one fetch and one
            ' store can cover the whole comma-separated ctrlArray as a UID set.
            objIMAP4.MailBoxName = Session("MailboxName")
            objIMAP4.DataItems = "GetHeader"
            If Request.QueryString("ctrlArray") <> "" Then
                Ctrls = Request.QueryString("ctrlArray")
                objIMAP4.MessageNumberOrUid = Ctrls
                Messages = objIMAP4.UIDFetch
            Else
                objIMAP4.MessageNumberOrUid = Session("MessageUID")
                Messages = objIMAP4.UIDFetch
            End If
            If objIMAP4.IsError = 1 Then
                Response.Write(objIMAP4.ErrorReason)
                Response.End()
            End If
            For Each Message In Messages
                If InStr(UCase(Message.Flags), "\FLAGGED") Then
                    If Request.QueryString("markAs") = "unflagged" Then
                        objIMAP4.DataItems = "-flags"
                        If Request.QueryString("ctrlArray") <> "" Then
                            ' The store is sent for the whole set of UIDs. The first fetched
                            ' message whose state differs from markAs therefore changes every
                            ' listed message, and the redirect then ends the request.
                            objIMAP4.MessageNumberOrUid = Ctrls
                            objIMAP4.DataItemValues = "\Flagged"
                            objIMAP4.UIDStore()
                        Else
                            objIMAP4.MessageNumberOrUid = Session("MessageUID")
                            objIMAP4.DataItemValues = "\Flagged"
                            objIMAP4.UIDStore()
                        End If
                        If Session("ShowAllMails") = "yes" Then
                            ' Without the False argument, Redirect ends the response at once, so
                            ' no later message is looked at and the code after the loop does not
                            ' run.
                            Response.Redirect(Session("FileName") & "&NextCount=" & Session("NextCount") & "&BackCount=" & Session("BackCount") & "&MarkAs=unflagged&showAllMails=yes")
                        Else
                            Response.Redirect(Session("FileName") & "&NextCount=" & Session("NextCount") & "&BackCount=" & Session("BackCount") & "&MarkAs=unflagged")
                        End If
                    End If
                Else
                    If Request.QueryString("markAs") = "flagged" Then
                        objIMAP4.DataItems = "+flags"
                        If Request.QueryString("ctrlArray") <> "" Then
                            objIMAP4.MessageNumberOrUid = Ctrls
                            objIMAP4.DataItemValues = "\Flagged"
                            objIMAP4.UIDStore()
                        Else
                            objIMAP4.MessageNumberOrUid = Session("MessageUID")
                            objIMAP4.DataItemValues = "\Flagged"
                            objIMAP4.UIDStore()
                        End If
                        If Session("ShowAllMails") = "yes" Then
                            Response.Redirect(Session("FileName") & "&NextCount=" & Session("NextCount") & "&BackCount=" & Session("BackCount") & "&MarkAs=flagged&showAllMails=yes")
                        Else
                            Response.Redirect(Session("FileName") & "&NextCount=" & Session("NextCount") & "&BackCount=" & Session("BackCount") & "&MarkAs=flagged")
                        End If
                    End If
                End If
            Next
        End If
        ' This redirects when no store was sent, for example when every message already had the
        ' requested state. The list is then shown without a MarkAs parameter.
        If Response.RedirectLocation Is Nothing And Session("ShowAllMails") = "yes" Then
            ' RedirectLocation is set only by the search-branch redirects, which pass False, so
            ' this check tells whether a store already chose a URL.
            Response.Redirect(Session("FileName") & "&NextCount=" & Session("NextCount") & "&BackCount=" & Session("BackCount") & "&showAllMails=yes")
        ElseIf Response.RedirectLocation Is Nothing Then
            Response.Redirect(Session("FileName") & "&NextCount=" & Session("NextCount") & "&BackCount=" & Session("BackCount"))
        End If
        ' Execution gets here only after a search-branch redirect, because the redirects just
        ' above end the response.
        objIMAP4 = Nothing
        ' Forces a full garbage collection so the released IMAP4 object can be reclaimed now
        ' rather than at a later collection.
        GC.Collect()
    End Sub

End Class
End Namespace
