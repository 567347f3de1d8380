' The site root served by xsp4 on a free port for the tests, with the mail of the test users carol and
' dave cleared first; a browser with its own session; mail sent and read through Postfix and Dovecot.
Public Class Site
    Implements IDisposable
    Public ReadOnly Root As String
    Public ReadOnly Url As String
    Private ReadOnly xsp As Diagnostics.Process

    Public Sub New()
        For Each user In {"carol", "dave"}
            Using c = Imap(user)
                For Each f In c.GetFolders(c.PersonalNamespaces(0))
                    If InStr(",INBOX,Trash,Sent,Drafts,", "," & f.FullName & ",") = 0 Then
                        f.Delete()
                    Else
                        f.Open(FolderAccess.ReadWrite)
                        Dim all = f.Search(SearchQuery.All)
                        If all.Count > 0 Then f.AddFlags(all, MessageFlags.Deleted, True) : f.Expunge()
                    End If
                Next
            End Using
        Next
        Root = IO.Path.GetFullPath(IO.Path.GetDirectoryName(New Uri(GetType(Site).Assembly.CodeBase).LocalPath) & "/../../../../../002_WebMail/src/WebMail")
        Dim listener As New Net.Sockets.TcpListener(Net.IPAddress.Loopback, 0)
        listener.Start()
        Dim port = CType(listener.LocalEndpoint, Net.IPEndPoint).Port
        listener.Stop()
        Url = "http://127.0.0.1:" & port & "/"
        xsp = Diagnostics.Process.Start(New Diagnostics.ProcessStartInfo("/bin/sh", "-c ""exec xsp4 --address 127.0.0.1 --port " & port & " --root . --nonstop > /dev/null 2>&1""") With {.WorkingDirectory = Root, .UseShellExecute = False})
        For i = 1 To 300
            Try
                Using client As New Net.WebClient
                    client.DownloadString(Url & "Default.aspx")
                End Using
                Exit For
            Catch ex As Net.WebException
                Threading.Thread.Sleep(100)
            End Try
        Next
    End Sub

    Public Sub Dispose() Implements IDisposable.Dispose
        xsp.Kill()
        xsp.WaitForExit()
    End Sub
End Class

Public Class Browser
    Private ReadOnly http As Net.Http.HttpClient

    Public Sub New(ByVal url As String)
        http = New Net.Http.HttpClient(New Net.Http.HttpClientHandler With {.CookieContainer = New Net.CookieContainer}) With {.BaseAddress = New Uri(url)}
    End Sub

    Public Function [Get](ByVal path As String) As String
        Return http.GetStringAsync(path).Result
    End Function

    ' Posts the name, value pairs as a form and gives the page it ends on.
    Public Function Post(ByVal path As String, ByVal ParamArray fields() As String) As String
        Dim form As New List(Of KeyValuePair(Of String, String))
        For i = 0 To UBound(fields) Step 2
            form.Add(New KeyValuePair(Of String, String)(fields(i), fields(i + 1)))
        Next
        Dim response = http.PostAsync(path, New Net.Http.FormUrlEncodedContent(form)).Result
        response.EnsureSuccessStatusCode()
        Return response.Content.ReadAsStringAsync().Result
    End Function

    ' Posts the fields back to the server form of the page, as its buttons do.
    Public Function PostBack(ByVal path As String, ByVal ParamArray fields() As String) As String
        Dim state = Regex.Match([Get](path), "id=""__VIEWSTATE"" value=""([^""]*)""").Groups(1).Value
        Dim all As New List(Of String) From {"__VIEWSTATE", state}
        all.AddRange(fields)
        Return Post(path, all.ToArray())
    End Function
End Class

Public Module Mail
    Public Function Imap(ByVal user As String) As ImapClient
        Dim c As New ImapClient
        c.Connect("127.0.0.1", 143, MailKit.Security.SecureSocketOptions.None)
        c.Authenticate(user, user)
        Return c
    End Function

    Public Function NewMessage(ByVal from As String, ByVal [to] As String, ByVal subject As String, Optional ByVal attachment As String = Nothing) As MimeMessage
        Dim body As New BodyBuilder With {.TextBody = "Body of " & subject}
        If attachment IsNot Nothing Then body.Attachments.Add("notes.txt", Text.Encoding.UTF8.GetBytes(attachment))
        Dim m As New MimeMessage
        m.From.Add(MailboxAddress.Parse(from & "@localhost"))
        m.To.Add(MailboxAddress.Parse([to] & "@localhost"))
        m.Subject = subject
        m.Body = body.ToMessageBody()
        Return m
    End Function

    Public Sub Send(ByVal from As String, ByVal [to] As String, ByVal subject As String, Optional ByVal attachment As String = Nothing)
        Using smtp As New MailKit.Net.Smtp.SmtpClient
            smtp.Connect("127.0.0.1", 25, MailKit.Security.SecureSocketOptions.None)
            smtp.Send(NewMessage(from, [to], subject, attachment))
            smtp.Disconnect(True)
        End Using
    End Sub

    ' Waits for the message with this subject in the user's INBOX.
    Public Function Arrived(ByVal user As String, ByVal subject As String) As MimeMessage
        For i = 1 To 100
            Using c = Imap(user)
                c.Inbox.Open(FolderAccess.ReadOnly)
                Dim found = c.Inbox.Search(SearchQuery.SubjectContains(subject))
                If found.Count > 0 Then Return c.Inbox.GetMessage(found(0))
            End Using
            Threading.Thread.Sleep(100)
        Next
        Throw New TimeoutException(subject & " did not arrive for " & user)
    End Function

    ' A new folder of the user holding count messages "<folder> <n>", dated a day apart; gives their UIDs.
    Public Function Fill(ByVal user As String, ByVal folder As String, ByVal count As Integer) As List(Of String)
        Dim uids As New List(Of String)
        Using c = Imap(user)
            Dim f = c.GetFolder(c.PersonalNamespaces(0)).Create(folder, True)
            For i = 1 To count
                Dim m = NewMessage("dave", user, folder & " " & i)
                m.Date = New DateTimeOffset(2024, 1, i, 12, 0, 0, TimeSpan.Zero)
                uids.Add(f.Append(m).Value.Id.ToString())
            Next
        End Using
        Return uids
    End Function

    Public Function Folders(ByVal user As String) As List(Of String)
        Dim names As New List(Of String)
        Using c = Imap(user)
            For Each f In c.GetFolders(c.PersonalNamespaces(0))
                names.Add(f.FullName)
            Next
        End Using
        Return names
    End Function
End Module
