' One test a job of the Visual Basic web mail, through its pages as a browser uses them.
Public Class WebMailTests
    Implements IClassFixture(Of Site)
    Private ReadOnly site As Site

    Public Sub New(ByVal site As Site)
        Me.site = site
    End Sub

    Private Function LogIn(ByVal user As String) As Browser
        Dim b As New Browser(site.Url)
        Assert.Contains("Mailboxes.aspx", b.Post("Default.aspx", "txtUserName", user & "@localhost", "txtPassword", user))
        Return b
    End Function

    Private Shared Function Unique(ByVal word As String) As String
        Return word & Guid.NewGuid().ToString("N").Substring(0, 8)
    End Function

    ' The UID in the checkbox of the listed message with this subject.
    Private Shared Function UidOf(ByVal page As String, ByVal subject As String) As String
        Return Regex.Match(page, "value=(\d+) />((?!myCheck).)*" & subject).Groups(1).Value
    End Function

    Private Shared Function Field(ByVal page As String, ByVal name As String) As String
        Return Net.WebUtility.HtmlDecode(Regex.Match(page, "name=""" & name & """[^>]* value=""([^""]*)""").Groups(1).Value)
    End Function

    ' A message put straight into carol's INBOX with this body; gives its UID.
    Private Shared Function Put(ByVal subject As String, ByVal body As MimeEntity) As String
        Dim m = NewMessage("dave", "carol", subject)
        m.Body = body
        Using c = Imap("carol")
            Return c.Inbox.Append(m).Value.Id.ToString()
        End Using
    End Function

    <Fact>
    Public Sub LogInRefusesAWrongPasswordAndOpensTheMainWindow()
        Dim b As New Browser(site.Url)
        Assert.Contains("Log-in failed", b.Post("Default.aspx", "txtUserName", "carol@localhost", "txtPassword", "dave"))
        Assert.Contains("top.location = 'Default.aspx'", b.Get("Mailboxes.aspx"))
        Dim main = b.Post("Default.aspx", "txtUserName", "carol@localhost", "txtPassword", "carol")
        For Each frame In {"RightHeader", "Mailboxes", "ShowMails", "MailManager", "CheckUpdates"}
            Assert.Contains("src=""" & frame & ".aspx""", main)
        Next
    End Sub

    <Fact>
    Public Sub FolderListShowsTheCountsAndNewMailIsNoticed()
        Dim b = LogIn("carol")
        Dim count As Integer
        Using c = Imap("carol")
            c.Inbox.Open(FolderAccess.ReadOnly)
            count = c.Inbox.Count
        End Using
        Dim list = b.Get("Mailboxes.aspx")
        Assert.Matches("MailboxName=INBOX""[^>]*>Inbox</a>\s*</td>\s*<td>" & count & "</td>", list)
        Assert.Contains("MailboxName=Trash", list)
        Assert.DoesNotContain("Mailboxes.aspx", b.Get("CheckUpdates.aspx"))
        Dim subject = Unique("News")
        Send("dave", "carol", subject)
        Arrived("carol", subject)
        Assert.Contains("top.frames['Mailboxes'].location = 'Mailboxes.aspx'", b.Get("CheckUpdates.aspx"))
    End Sub

    <Fact>
    Public Sub MessagesArePagedNewestFirst()
        Dim folder = Unique("Paging")
        Fill("carol", folder, 21)
        Dim b = LogIn("carol")
        Dim first = b.Get("ShowMails.aspx?MailboxName=" & folder)
        Assert.Equal(20, Regex.Matches(first, "name='myCheck'").Count)
        Assert.Contains(folder & " 21<", first)
        Assert.Contains("ShowMails.aspx?NextCount=21", first)
        Dim second = b.Get("ShowMails.aspx?NextCount=21")
        Assert.Equal(1, Regex.Matches(second, "name='myCheck'").Count)
        Assert.Contains(folder & " 1<", second)
    End Sub

    <Fact>
    Public Sub AMessageFromDaveOpensWithItsBodyAndItsAttachmentDownloads()
        Dim subject = Unique("Report")
        Send("dave", "carol", subject, "attached notes")
        Arrived("carol", subject)
        Dim b = LogIn("carol")
        Dim page = b.Get("MessageDetails.aspx?UID=" & UidOf(b.Get("ShowMails.aspx"), subject) & "&MailboxName=INBOX")
        Assert.Contains("Body of " & subject, page)
        Assert.Equal("attached notes", b.Get(Regex.Match(page, "href=""(http://[^""]*/Attachments/[^""]*)""").Groups(1).Value))
        Using c = Imap("carol")
            c.Inbox.Open(FolderAccess.ReadOnly)
            Assert.Equal(1, c.Inbox.Search(SearchQuery.SubjectContains(subject).And(SearchQuery.Seen)).Count)
        End Using
    End Sub

    <Fact>
    Public Sub APlainMessageShowsItsLineBreaks()
        Dim uid = Put(Unique("Lines"), New TextPart("plain") With {.Text = "First line" & vbLf & "Second line"})
        Assert.Contains("First line<br>Second line", LogIn("carol").Get("MessageDetails.aspx?UID=" & uid & "&MailboxName=INBOX"))
    End Sub

    <Fact>
    Public Sub AMessageWithTwelveAttachmentsListsThemAll()
        Dim body As New BodyBuilder With {.TextBody = "Twelve files"}
        For i = 1 To 12
            body.Attachments.Add("file" & i & ".txt", Text.Encoding.UTF8.GetBytes("file " & i))
        Next
        Dim uid = Put(Unique("Files"), body.ToMessageBody())
        Assert.Contains(">file12.txt<", LogIn("carol").Get("MessageDetails.aspx?UID=" & uid & "&MailboxName=INBOX"))
    End Sub

    ' "]]>" ends the CDATA sections the pages build; the plain text is shown as text.
    <Fact>
    Public Sub TextHoldingTheCdataEndIsShownQuotedAndFound()
        Dim word = Unique("Brackets")
        Dim uid = Put(word & " ]]> end", New TextPart("plain") With {.Text = "a ]]> b <c@d>"})
        Dim b = LogIn("carol")
        Assert.Contains("a ]]&gt; b &lt;c@d&gt;", b.Get("MessageDetails.aspx?UID=" & uid & "&MailboxName=INBOX"))
        Assert.Equal("Re: " & word & " ]]> end", Field(b.Get("ComposeMail.aspx?option=reply"), "txtSubject"))
        b.PostBack("RightHeader.aspx", "txtSearch", word)
        Assert.Contains(word & " ]]&gt; end", b.Get("SearchResults.aspx?search=yes"))
    End Sub

    <Fact>
    Public Sub AReplyQuotesTheMessageShownNotTheOneReadBefore()
        Dim plain = Unique("Plain"), html = Unique("Html")
        Dim plainUid = Put(plain, New TextPart("plain") With {.Text = "Body of " & plain})
        Dim htmlUid = Put(html, New TextPart("html") With {.Text = "<p>Body of " & html & "</p>"})
        Dim b = LogIn("carol")
        b.Get("MessageDetails.aspx?UID=" & plainUid & "&MailboxName=INBOX")
        b.Get("MessageDetails.aspx?UID=" & htmlUid & "&MailboxName=INBOX")
        Dim reply = b.Get("ComposeMail.aspx?option=reply")
        Assert.Contains(html, Field(reply, "txtSubject"))
        Assert.DoesNotContain("Body of " & plain, reply)
    End Sub

    <Fact>
    Public Sub ReplyAndForwardSendMailThatArrives()
        Dim subject = Unique("Question")
        Send("dave", "carol", subject, "attached notes")
        Arrived("carol", subject)
        Dim b = LogIn("carol")
        Dim message = "MessageDetails.aspx?UID=" & UidOf(b.Get("ShowMails.aspx"), subject) & "&MailboxName=INBOX"
        b.Get(message)
        Dim reply = b.Get("ComposeMail.aspx?option=reply")
        Assert.Contains("The message was sent", b.Post("SendMail.aspx", "txtTo", Field(reply, "txtTo"), "txtCc", "", "txtSubject", Field(reply, "txtSubject"), "txtBody", "Yes."))
        Assert.Contains("Yes.", Arrived("dave", "Re: " & subject).TextBody)
        b.Get(message)
        Dim forward = b.Get("ComposeMail.aspx?option=forward")
        b.Post("SendMail.aspx", "txtTo", "dave@localhost", "txtCc", "", "txtSubject", Field(forward, "txtSubject"), "txtBody", "See it.", "Attachment", Field(forward, "Attachment"))
        Dim names As New List(Of String)
        For Each attachment As MimePart In Arrived("dave", "Fwd: " & subject).Attachments
            names.Add(attachment.FileName)
        Next
        Assert.Equal({"notes.txt"}, names)
    End Sub

    <Fact>
    Public Sub DeleteMoveAndFlagActOnTheChosenMessagesOnly()
        Dim folder = Unique("Work"), target = Unique("Kept")
        Dim uids = Fill("carol", folder, 5)
        Fill("carol", target, 0)
        Dim b = LogIn("carol")
        b.Get("ShowMails.aspx?MailboxName=" & folder)
        Assert.Contains("The messages were deleted", b.Get("DeleteMail.aspx?ctrlArray=" & uids(0) & "," & uids(1)))
        Assert.Contains("The messages were marked flagged", b.Get("FlagMessage.aspx?markAs=flagged&ctrlArray=" & uids(2) & "," & uids(4)))
        Assert.Contains("The messages were moved", b.Get("MoveTo.aspx?MailboxName=" & target & "&ctrlArray=" & uids(3) & "," & uids(4)))
        Using c = Imap("carol")
            Dim source = c.GetFolder(folder), moved = c.GetFolder(target), trash = c.GetFolder("Trash")
            source.Open(FolderAccess.ReadOnly)
            Assert.Equal(1, source.Search(SearchQuery.SubjectContains(folder & " 3").And(SearchQuery.Flagged)).Count)
            Assert.Equal(1, source.Count)
            moved.Open(FolderAccess.ReadOnly)
            Assert.Equal(1, moved.Search(SearchQuery.SubjectContains(folder & " 5").And(SearchQuery.Flagged)).Count)
            Assert.Equal(1, moved.Search(SearchQuery.SubjectContains(folder & " 4").And(SearchQuery.NotFlagged)).Count)
            trash.Open(FolderAccess.ReadOnly)
            Assert.Equal(2, trash.Search(SearchQuery.SubjectContains(folder)).Count)
        End Using
    End Sub

    <Fact>
    Public Sub FlagInSearchResultsFlagsEveryChosenMessage()
        Dim folder = Unique("Found")
        Dim uids = Fill("carol", folder, 2)
        Dim b = LogIn("carol")
        b.PostBack("RightHeader.aspx", "txtSearch", folder)
        b.Get("SearchResults.aspx?search=yes")
        Assert.Contains("The messages were marked flagged", b.Get("FlagMessage.aspx?markAs=flagged&search=yes&ctrlArray=" & uids(1) & "," & uids(0)))
        Using c = Imap("carol")
            Dim f = c.GetFolder(folder)
            f.Open(FolderAccess.ReadOnly)
            Assert.Equal(2, f.Search(SearchQuery.Flagged).Count)
        End Using
    End Sub

    <Fact>
    Public Sub QuickAndAdvancedSearchFindAMessageByAWordOfItsSubject()
        Dim word = Unique("Budget")
        Send("dave", "carol", "About the " & word & " plan")
        Arrived("carol", word)
        Dim b = LogIn("carol")
        b.PostBack("RightHeader.aspx", "txtSearch", word)
        Assert.Contains("About the " & word, b.Get("SearchResults.aspx?search=yes"))
        b.PostBack("RightHeader.aspx", "txtHiddenAdvancedSearch", "yes", "SelSubject", "SUBJECT", "txtSubject", word, "SelSearchIn", "inbox")
        Assert.Contains("About the " & word, b.Get("SearchResults.aspx?search=yes&advancedsearch=yes"))
    End Sub

    <Fact>
    Public Sub AFolderIsCreatedRenamedAndDeleted()
        Dim name = Unique("Projects"), renamed = Unique("Archive")
        Dim b = LogIn("carol")
        Assert.Contains("The folder was created", b.PostBack("MailManager.aspx", "txtFolderName", name))
        Assert.Contains(name, Folders("carol"))
        Assert.Contains("The folder was renamed", b.PostBack("MailManager.aspx", "txtHiddenFolderName", name, "txtHiddenNewFolderName", renamed))
        Assert.DoesNotContain(name, Folders("carol"))
        Assert.Contains(renamed, Folders("carol"))
        Assert.Contains("The folder was deleted", b.PostBack("MailManager.aspx", "txtHiddenDeleteFolderName", renamed))
        Assert.DoesNotContain(renamed, Folders("carol"))
    End Sub

    <Fact>
    Public Sub AFolderWithAnAmpersandInItsNameIsListedAndSearched()
        Dim name = Unique("R&D")
        Fill("carol", name, 1)
        Dim b = LogIn("carol")
        Assert.Contains(name.Replace("&", "&amp;"), b.Get("MailManager.aspx"))
        b.PostBack("RightHeader.aspx", "txtSearch", name)
        Assert.Contains(name.Replace("&", "&amp;") & " 1<", b.Get("SearchResults.aspx?search=yes"))
    End Sub

    <Fact>
    Public Sub CreatingAFolderThatIsThereSaysWhy()
        Dim name = Unique("Twice")
        Dim b = LogIn("carol")
        Assert.Contains("The folder was created", b.PostBack("MailManager.aspx", "txtFolderName", name))
        Dim again = b.PostBack("MailManager.aspx", "txtFolderName", name)
        Assert.DoesNotContain("The folder was created", again)
        Assert.Contains("already exists", again)
    End Sub

    <Fact>
    Public Sub AContactIsAddedShownAndRemoved()
        Dim email = Unique("ann") & "@example.test"
        Dim b = LogIn("carol")
        Assert.Contains("The contact was added", b.PostBack("MailManager.aspx", "txtFirstName", "Ann", "txtLastName", "Lee", "txtPrimaryEmail", email, "txtCompany", "Acme Phone and Fax"))
        Assert.Contains(email, IO.File.ReadAllText(site.Root & "/AddressBook/carol@localhost.xml"))
        Assert.Matches("Company</td>\s*<td>Acme Phone and Fax</td>", b.Get("MailManager.aspx?email=" & email))
        Assert.Contains("The contact was removed", b.Get("MailManager.aspx?option=remove&email=" & email))
        Assert.DoesNotContain(email, b.Get("MailManager.aspx"))
    End Sub

    <Fact>
    Public Sub SignOutEndsTheSession()
        Dim b = LogIn("carol")
        Assert.Contains("txtPassword", b.Get("SignOut.aspx"))
        Assert.Contains("top.location = 'Default.aspx'", b.Get("Mailboxes.aspx"))
    End Sub
End Class
