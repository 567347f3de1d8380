' Stand-in for the COM component ADVIMAP4Lib, which can't be had: its IMAP4 class with the members the
' Visual Basic web mail pages call, talking real IMAP through MailKit. Every operation connects, logs in,
' does its work and disconnects. Nothing throws: a failure sets IsError = 1 and ErrorReason.
Public Class IMAP4
    Public Property ServerName As String
    Public Property Port As Integer
    Public Property Timeout As Integer
    Public Property UserName As String
    Public Property Password As String
    Public Property MailBoxName As String
    Public Property NewMailBoxName As String
    Public Property WildCard As String
    Public Property DataItems As String
    Public Property DataItemValues As String
    Public Property MessageNumberOrUid As String
    Public Property SortFirst As Integer
    Public Property OrderBy As String
    Public Property AttachmentPath As String
    Public Property AttachmentPathHTTP As String
    Public Property IsError As Integer
    Public Property ErrorReason As String = ""

    ' LIST "" WildCard: "%" gives the top-level folders, anything else all of them.
    Public Function List() As Object
        Return Run(Function(c)
                       Dim root = c.GetFolder(c.PersonalNamespaces(0))
                       Dim folders As IEnumerable(Of IMailFolder) = If(WildCard = "%", root.GetSubfolders(False), c.GetFolders(c.PersonalNamespaces(0)))
                       Dim names As New ArrayList
                       For Each f In folders
                           If (f.Attributes And (FolderAttributes.NoSelect Or FolderAttributes.NonExistent)) = 0 Then names.Add(New Mailbox With {.Name = f.FullName})
                       Next
                       Return names
                   End Function, New ArrayList)
    End Function

    Public Function Examine() As Object
        Return Run(Function(c)
                       Dim f = Folder(c, MailBoxName)
                       f.Open(FolderAccess.ReadOnly)
                       Return New MailboxStatus With {.Exists = f.Count, .Messages = f.Count}
                   End Function, New MailboxStatus)
    End Function

    Public Function Status() As Object
        Return Run(Function(c)
                       Dim f = Folder(c, MailBoxName)
                       f.Status(StatusItems.Count)
                       Return New MailboxStatus With {.Exists = f.Count, .Messages = f.Count}
                   End Function, New MailboxStatus)
    End Function

    ' MailKit takes the server's ALREADYEXISTS for success: a folder that is there is an error here.
    Public Sub Create()
        Run(Function(c)
                Try
                    Folder(c, MailBoxName)
                Catch ex As FolderNotFoundException
                    Return c.GetFolder(c.PersonalNamespaces(0)).Create(MailBoxName, True)
                End Try
                Throw New InvalidOperationException("Mailbox already exists.")
            End Function, Nothing)
    End Sub

    Public Sub Rename()
        Run(Function(c)
                Dim f = Folder(c, MailBoxName)
                f.Rename(f.ParentFolder, NewMailBoxName)
                Return Nothing
            End Function, Nothing)
    End Sub

    Public Sub Delete()
        Run(Function(c)
                Folder(c, MailBoxName).Delete()
                Return Nothing
            End Function, Nothing)
    End Sub

    ' MessageNumberOrUid holds positions "a:b" of the folder, in the order of OrderBy when SortFirst is set.
    ' The range is cut to the messages there are, so "1:0" gives none.
    Public Function Fetch() As Object
        Return Run(Function(c)
                       Dim f = Open(c, FolderAccess.ReadOnly)
                       Dim all = Sorted(f, SearchQuery.All)
                       Dim range = Split(MessageNumberOrUid, ":")
                       Dim picked As New List(Of UniqueId)
                       For i = Math.Max(CInt(range(0)), 1) To Math.Min(CInt(range(UBound(range))), all.Count)
                           picked.Add(all(i - 1))
                       Next
                       Return Messages(f, picked)
                   End Function, New ArrayList)
    End Function

    Public Function UIDFetch() As Object
        Return Run(Function(c)
                       Dim f = Open(c, FolderAccess.ReadOnly)
                       Return Messages(f, Sorted(f, SearchQuery.Uids(Uids())))
                   End Function, New ArrayList)
    End Function

    ' DataItems "+flags" adds, "-flags" removes, anything else replaces the flags in DataItemValues.
    Public Function UIDStore() As Object
        Return Run(Function(c)
                       Dim f = Open(c, FolderAccess.ReadWrite)
                       Dim flags = MessageFlags.None
                       For Each name In Split(Trim(DataItemValues), " ")
                           If name <> "" Then flags = flags Or CType([Enum].Parse(GetType(MessageFlags), name.TrimStart("\"c), True), MessageFlags)
                       Next
                       Select Case LCase(DataItems)
                           Case "+flags" : f.AddFlags(Uids(), flags, True)
                           Case "-flags" : f.RemoveFlags(Uids(), flags, True)
                           Case Else : f.SetFlags(Uids(), flags, True)
                       End Select
                       Return Nothing
                   End Function, Nothing)
    End Function

    Public Function UIDCopy() As Object
        Return Run(Function(c)
                       Open(c, FolderAccess.ReadOnly).CopyTo(Uids(), Folder(c, NewMailBoxName))
                       Return Nothing
                   End Function, Nothing)
    End Function

    ' Only the given messages are expunged (UID EXPUNGE), never other mail marked \Deleted.
    Public Function UIDDeleteMessages() As Object
        Return Run(Function(c)
                       Dim f = Open(c, FolderAccess.ReadWrite)
                       f.AddFlags(Uids(), MessageFlags.Deleted, True)
                       f.Expunge(Uids())
                       Return Nothing
                   End Function, Nothing)
    End Function

    ' DataItems is a raw IMAP SEARCH criteria string; the matching UIDs come back joined by tabs.
    Public Function UIDSearch() As Object
        Return Run(Function(c)
                       Dim found = DirectCast(Open(c, FolderAccess.ReadOnly), ImapFolder).Search(If(Trim(DataItems) = "", "ALL", DataItems))
                       Dim list As New List(Of String)
                       For Each uid In found.UniqueIds
                           list.Add(uid.Id.ToString())
                       Next
                       Return New SearchResult With {.MessageNumber = String.Join(vbTab, list)}
                   End Function, New SearchResult)
    End Function

    Private Function Run(ByVal work As Func(Of ImapClient, Object), ByVal failed As Object) As Object
        IsError = 0
        ErrorReason = ""
        Using client As New ImapClient()
            Try
                If Timeout > 0 Then client.Timeout = Timeout * 1000
                client.Connect(ServerName, If(Port = 0, 143, Port), SecureSocketOptions.None)
                client.Authenticate(UserName, Password)
                Dim result = work(client)
                client.Disconnect(True)
                Return result
            Catch ex As Exception
                IsError = 1
                ErrorReason = System.Security.SecurityElement.Escape(ex.Message)
                Return failed
            End Try
        End Using
    End Function

    Private Shared Function Folder(ByVal c As ImapClient, ByVal name As String) As IMailFolder
        If LCase(name) = "inbox" Then Return c.Inbox
        Return c.GetFolder(name)
    End Function

    Private Function Open(ByVal c As ImapClient, ByVal access As FolderAccess) As IMailFolder
        Dim f = Folder(c, MailBoxName)
        f.Open(access)
        Return f
    End Function

    Private Function Uids() As IList(Of UniqueId)
        Dim s As UniqueIdSet = Nothing
        If Not UniqueIdSet.TryParse(MessageNumberOrUid, s) Then Throw New FormatException("Not a UID list: " & MessageNumberOrUid)
        Return s
    End Function

    Private Function Sorted(ByVal f As IMailFolder, ByVal query As SearchQuery) As IList(Of UniqueId)
        If SortFirst <> 0 And OrderBy = "Date_DESC" Then Return f.Sort(query, {MailKit.Search.OrderBy.ReverseDate})
        Return f.Search(query)
    End Function

    Private Function Messages(ByVal f As IMailFolder, ByVal uids As IList(Of UniqueId)) As ArrayList
        Dim result As New ArrayList
        If uids.Count = 0 Then Return result
        Dim summaries As New Dictionary(Of UniqueId, IMessageSummary)
        For Each s In f.Fetch(uids, MessageSummaryItems.UniqueId Or MessageSummaryItems.Flags Or MessageSummaryItems.Envelope Or MessageSummaryItems.InternalDate Or MessageSummaryItems.Size Or MessageSummaryItems.Headers)
            summaries(s.UniqueId) = s
        Next
        For Each uid In uids
            If summaries.ContainsKey(uid) Then result.Add(New Message(summaries(uid)))
        Next
        If LCase(DataItems) = "getall" Then
            For Each m As Message In result
                m.Load(f, AttachmentPath, AttachmentPathHTTP, UserName)
            Next
        End If
        Return result
    End Function
End Class

Public Class Mailbox
    Public Name As String
End Class

Public Class MailboxStatus
    Public Exists As Integer
    Public Messages As Integer
End Class

Public Class SearchResult
    Public MessageNumber As String = ""
End Class

Public Class HeaderField
    Public Name As String
    Public Value As String
End Class

' One fetched message. Subject and bodies are given as their UTF-8 bytes read as windows-1252, because
' the pages decode them back that way; dates in the form "ddd, dd MMM yyyy HH:mm:ss +hhmm".
Public Class Message
    Public UID, MessageNo, Flags, From, [To], Cc, ReplyTo, Subject, [Date], InternalDate, Priority As String
    Public ContentType, MIMEVersion, Status, XMailer, Size, XF, MessageID As String
    Public Text, HTMLText, AttachmentSent, AttachmentSaved As String
    Public ExtraHeaders As New ArrayList

    Friend ReadOnly Summary As IMessageSummary

    Friend Sub New(ByVal s As IMessageSummary)
        Summary = s
        UID = s.UniqueId.Id.ToString()
        MessageNo = CStr(s.Index + 1)
        Flags = ""
        For Each flag In {MessageFlags.Seen, MessageFlags.Answered, MessageFlags.Flagged, MessageFlags.Deleted, MessageFlags.Draft, MessageFlags.Recent}
            If (s.Flags.GetValueOrDefault() And flag) <> 0 Then Flags = Trim(Flags & " \" & flag.ToString())
        Next
        From = s.Envelope.From.ToString()
        [To] = s.Envelope.To.ToString()
        Cc = s.Envelope.Cc.ToString()
        ReplyTo = s.Envelope.ReplyTo.ToString()
        Subject = Raw(s.Envelope.Subject)
        [Date] = Rfc(If(s.Envelope.Date, s.InternalDate.GetValueOrDefault()))
        InternalDate = Rfc(s.InternalDate.GetValueOrDefault())
        Priority = If(s.Headers("X-Priority"), "")
        ContentType = Trim(Split(If(s.Headers("Content-Type"), "text/plain"), ";")(0))
        MIMEVersion = If(s.Headers("MIME-Version"), "")
        XMailer = If(s.Headers("X-Mailer"), "")
        Size = CStr(s.Size.GetValueOrDefault())
        MessageID = If(s.Envelope.MessageId, "")
        Status = ""
        XF = ""
        Text = ""
        HTMLText = ""
        AttachmentSent = ""
        AttachmentSaved = ""
        For Each h In s.Headers
            ExtraHeaders.Add(New HeaderField With {.Name = h.Field, .Value = h.Value})
        Next
    End Sub

    ' Bodies, and the attachments saved under path\<folder of this message>\<file name>.
    Friend Sub Load(ByVal f As IMailFolder, ByVal path As String, ByVal pathHTTP As String, ByVal user As String)
        Dim m = f.GetMessage(Summary.UniqueId)
        Text = Raw(Replace(Replace(m.TextBody, vbCrLf, vbLf), vbLf, vbCrLf))   ' the pages expect CRLF line ends
        HTMLText = Raw(m.HtmlBody)
        Dim hash = System.Security.Cryptography.MD5.Create().ComputeHash(System.Text.Encoding.UTF8.GetBytes(user & "/" & f.FullName & "/" & f.UidValidity & "/" & UID))
        Dim dir = BitConverter.ToString(hash).Replace("-", "")
        Dim sent As New List(Of String), saved As New List(Of String)
        For Each a In m.Attachments
            Dim name = System.IO.Path.GetFileName(If(a.ContentDisposition?.FileName, If(a.ContentType.Name, "attachment")))
            System.IO.Directory.CreateDirectory(System.IO.Path.Combine(path, dir))
            Using out = System.IO.File.Create(System.IO.Path.Combine(path, dir, name))
                If TypeOf a Is MessagePart Then DirectCast(a, MessagePart).Message.WriteTo(out) Else DirectCast(a, MimePart).Content.DecodeTo(out)
            End Using
            sent.Add(name)
            saved.Add(pathHTTP & dir & "/" & Uri.EscapeDataString(name))
        Next
        AttachmentSent = String.Join(vbTab, sent)
        AttachmentSaved = String.Join(vbTab, saved)
    End Sub

    Private Shared Function Raw(ByVal s As String) As String
        Return System.Text.Encoding.GetEncoding(1252).GetString(System.Text.Encoding.UTF8.GetBytes(If(s, "")))
    End Function

    Private Shared Function Rfc(ByVal d As DateTimeOffset) As String
        Dim c = System.Globalization.CultureInfo.InvariantCulture
        Return d.ToString("ddd, dd MMM yyyy HH:mm:ss ", c) & d.ToString("zzz", c).Replace(":", "")
    End Function
End Class
