Imports VListView.Imap

''' <summary>
''' Runs against the dovecot server that tests/run.sh starts, whose folder IMAP_DIR holds the mail.
''' </summary>
Public Class ImapTests
    ''' <summary>
    ''' The test user's maildir. IMAP_DIR must be set, or Path.Combine throws on Nothing.
    ''' </summary>
    Private Shared ReadOnly Mail As String = Path.Combine(Environment.GetEnvironmentVariable("IMAP_DIR"), "mail", "alice")
    ''' <summary>
    ''' First is all ASCII with CRLF line endings, so its Length in characters equals its size in
    ''' bytes, and GetEmailSize is compared with that exact length.
    ''' </summary>
    Private Shared ReadOnly First As String = "From: Bob <bob@example.com>" & vbCrLf & "Subject: First message" & vbCrLf & vbCrLf &
        String.Join(vbCrLf, Enumerable.Range(1, 40).Select(Function(i) "line " & i)) & vbCrLf

    ''' <summary>
    ''' Ports 10143 and 10993 are the plain and SSL listeners that the server started by run.sh is
    ''' expected to offer.
    ''' </summary>
    Private Shared Function Client(Optional ByVal ssl As Boolean = False, Optional ByVal password As String = "secret") As ImapMailClient
        Return New ImapMailClient("localhost", If(ssl, 10993, 10143), ssl, "alice", password)
    End Function

    ''' <summary>
    ''' Writes alice's mailbox afresh: the messages in INBOX, a folder whose name has a space, and
    ''' Parent.Child, which leaves Parent a \Noselect folder.
    ''' </summary>
    Private Shared Sub WriteMailbox(ByVal ParamArray messages() As String)
        ' The old mailbox is deleted so that no message from an earlier test remains; each folder
        ' gets the cur, new and tmp subfolders that maildir requires.
        If Directory.Exists(Mail) Then Directory.Delete(Mail, True)
        For Each folder As String In {"", ".My Folder", ".Parent.Child"}
            For Each part As String In {"cur", "new", "tmp"}
                Directory.CreateDirectory(Path.Combine(Mail, folder, part))
            Next
        Next
        For i As Integer = 0 To messages.Length - 1
            ' Files dropped into new are picked up by the server as unseen mail; for two messages,
            ' the tests expect UIDs 1 and 2.
            File.WriteAllText(Path.Combine(Mail, "new", (i + 1) & ".eml"), messages(i))
        Next
        ' The files belong to the test process, so ownership is handed to the server's user before
        ' the server reads them.
        Diagnostics.Process.Start("chown", "-R dovecot:dovecot " & Mail).WaitForExit()
    End Sub

    <Fact>
    Public Sub ConnectsAndLogsInPlainAndOverSsl()
        WriteMailbox()
        For Each ssl As Boolean In {False, True}
            Dim imap As ImapMailClient = Client(ssl)
            imap.Connect()
            Assert.Equal(ImapConnectionStateEnum.Connected, imap.ImapConnectionState)
            Assert.True(imap.ExecuteLogout())
            Assert.Equal(ImapConnectionStateEnum.Closed, imap.ImapConnectionState)
        Next
        ' A wrong password makes Connect throw ImapException.
        Assert.Throws(Of ImapException)(Sub() Client(password:="wrong").Connect())

        Dim again As ImapMailClient = Client()
        ' A command before Connect throws. A second Connect on a live client raises a single
        ' Warning and leaves the state Connected.
        Assert.Throws(Of ImapException)(Function() again.SelectFolder("INBOX"))
        Dim warnings As New List(Of String)
        AddHandler again.Warning, Sub(text, response) warnings.Add(text)
        again.Connect()
        again.Connect()
        Assert.Single(warnings)
        Assert.Equal(ImapConnectionStateEnum.Connected, again.ImapConnectionState)
        again.ExecuteLogout()
    End Sub

    <Fact>
    Public Sub ListsFoldersAndReconnectsAfterAnAbortedConnection()
        WriteMailbox()
        Dim imap As ImapMailClient = Client()
        Dim traces As New List(Of String)
        AddHandler imap.Trace, Sub(text) traces.Add(text)
        ' Turning isDebug on after Connect makes the next command meet a dropped connection. With
        ' IsAutoReconnect True, that command still succeeds, and Trace reports the reconnect.
        imap.IsAutoReconnect = True
        imap.Connect()
        imap.isDebug = True
        Dim folders As ArrayList = Nothing
        Assert.True(imap.GetAllFolders(folders))
        Assert.Contains(traces, Function(text) text.Contains("reconnect successful"))
        Assert.Contains("INBOX", folders.Cast(Of String))
        Assert.Contains("My Folder", folders.Cast(Of String))
        ' Parent exists only as the \Noselect container of Parent.Child, so it is expected to be
        ' left out of the list.
        Assert.DoesNotContain("Parent", folders.Cast(Of String))

        imap.IsAutoReconnect = False
        imap.isDebug = True
        ' Without auto reconnect, the same forced drop reaches the caller as an IOException.
        Assert.Throws(Of IOException)(Function() imap.GetAllFolders(folders))
    End Sub

    <Fact>
    Public Sub ReadsAndDeletesTheMessagesOfTheSelectedFolder()
        WriteMailbox(First, "From: ann@example.org" & vbCrLf & "Subject: Second" & vbCrLf & vbCrLf & "Hi" & vbCrLf)
        Dim imap As ImapMailClient = Client()
        imap.Connect()
        Assert.True(imap.SelectFolder("INBOX"))
        ' an auto reconnect selects the folder again before the command is resent
        imap.IsAutoReconnect = True
        imap.isDebug = True
        ' This fetch is the one that meets the drop; it still returns the header because the
        ' reconnect reselected INBOX first.
        Dim header As String = imap.GetMessageHeader(1)
        Assert.Contains("Subject: First message", header)
        Assert.Contains("From: Bob <bob@example.com>", header)
        Assert.Contains(First, imap.GetMessage(1))
        Assert.Equal(First.Length, imap.GetEmailSize(1))
        Dim uids As List(Of EmailUid) = Nothing
        ' ExecuteUID(0, uids) fills uids with one EmailUid per message in the folder.
        Assert.True(imap.ExecuteUID(0, uids))
        Assert.Equal({1, 2}, uids.Select(Function(uid) uid.Uid))

        Assert.True(imap.DeleteEmail(1))
        ' Flagging a message for deletion does not remove it; only after the expunge does the list
        ' shrink to UID 2, and UIDs are not renumbered.
        Assert.True(imap.ExecuteExpunge())
        imap.ExecuteUID(0, uids)
        Assert.Equal({2}, uids.Select(Function(uid) uid.Uid))

        ' the server closes the connection: the reply so far is no OK
        Diagnostics.Process.Start("doveadm", "-c " & Path.Combine(Environment.GetEnvironmentVariable("IMAP_DIR"), "dovecot.conf") & " kick alice").WaitForExit()
        ' The pause gives the server time to close the socket before the next command is sent.
        Threading.Thread.Sleep(200)
        Assert.Throws(Of ImapException)(Function() imap.GetMessageHeader(1))
    End Sub
End Class
