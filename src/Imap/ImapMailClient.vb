' Speaks a small part of the IMAP protocol over a TCP connection, optionally wrapped in SSL.
' Connect opens the socket, reads the greeting and logs in, after which the folder, fetch, flag,
' expunge, UID and logout methods can run; each of them first checks for the Connected state
' through EnsureState. Every command goes through executeCommand, which writes one line tagged
' "tag1", reads the reply as raw text and hands it back; the caller then parses the last line into
' an ImapCommandResult and checks its status. When auto-reconnect is on, an aborted socket during
' a command leads to Connect, a new SELECT of the last selected folder and a resend of the
' command. The Warning and Trace events report problems and connection progress to the caller.
Imports System.Net.Sockets
Imports System.Net
Imports System.IO
Imports System.Text.RegularExpressions

Namespace Imap
Public Class ImapMailClient
    'http://tools.ietf.org/html/rfc3501#section-3.2
    Public Event Warning As WarningHandler
    ''' <summary>
    ''' The text is formatted with its parameters first, so the Warning handler and the trace get
    ''' the same finished message; the handler also receives the raw server reply, which may be
    ''' empty.
    ''' </summary>
    Protected Sub CallWarning(ByVal methodName As String, ByVal response As String, ByVal warningText As String, ByVal ParamArray warningParameters As Object())
        warningText = String.Format(warningText, warningParameters)
        RaiseEvent Warning(methodName & ": " & warningText, response)
        CallTrace("!! {0}", warningText)
    End Sub

#Region "Trace"
    Public Event Trace As TraceHandler
    ''' <summary>
    ''' Each trace line starts with the local time in 12-hour hh:mm:ss form, then the server name,
    ''' then the formatted text.
    ''' </summary>
    Protected Sub CallTrace(ByVal text As String, ByVal ParamArray parameters As Object())
        RaiseEvent Trace(DateTime.Now.ToString("hh:mm:ss ") & m_imapServer & " " & String.Format(text, parameters))
    End Sub
    ''' <summary>
    ''' Used to trace location from each function. This also can be used to set breakpoint.
    ''' </summary>
    Protected Sub TraceFrom(ByVal text As String, ByVal ParamArray parameters As Object())
    End Sub
#End Region

#Region "Init, Connect, Close"
    ''' <summary>
    ''' Used as the TCP host, as the SSL target host and in every trace line.
    ''' </summary>
    Protected m_imapServer As String
    Public ReadOnly Property ImapServer() As String
        Get
            Return m_imapServer
        End Get
    End Property

    Protected m_port As Integer
    Public ReadOnly Property Port() As Integer
        Get
            Return m_port
        End Get
    End Property

    Private m_useSSL As Boolean
    Public ReadOnly Property UseSSL() As Boolean
        Get
            Return m_useSSL
        End Get
    End Property

    ''' <summary>
    ''' When True, a command that fails on an aborted socket reconnects, logs in again and is resent
    ''' instead of throwing.
    ''' </summary>
    Private m_isAutoReconnect As Boolean = False

    Public Property IsAutoReconnect() As Boolean
        Get
            Return m_isAutoReconnect
        End Get
        Set(ByVal Value As Boolean)
            m_isAutoReconnect = Value
        End Set
    End Property

    ''' <summary>
    ''' Set only while executeReconnect runs Connect, so that Connect skips its already-connected
    ''' guard and keeps the selected folder.
    ''' </summary>
    Private isTimeoutReconnect As Boolean = False
    ''' <summary>
    ''' Milliseconds; -1 is the stream value for no timeout. Connect copies it onto each new stream.
    ''' </summary>
    Protected m_readTimeout As Integer = -1
    Public Property ReadTimeout() As Integer
        Get
            Return m_readTimeout
        End Get
        Set(ByVal Value As Integer)
            m_readTimeout = Value
            ' On a live connection the new value also goes to the current stream, but only when
            ' that stream supports timeouts; otherwise it takes effect at the next Connect.
            If ImapStream IsNot Nothing Then
                If ImapStream.CanTimeout = True Then
                    ImapStream.ReadTimeout = m_readTimeout
                End If
            End If
        End Set
    End Property

    Protected m_username As String
    Public ReadOnly Property Username() As String
        Get
            Return m_username
        End Get
    End Property

    Protected m_password As String
    Public ReadOnly Property Password() As String
        Get
            Return m_password
        End Get
    End Property

    ''' <summary>
    ''' Starts Disconnected; Connect moves it to Authorization after the greeting and to Connected
    ''' after a successful LOGIN, and ExecuteLogout moves it to Closed.
    ''' </summary>
    Protected m_ImapConnectionState As ImapConnectionStateEnum = ImapConnectionStateEnum.Disconnected
    Public ReadOnly Property ImapConnectionState() As ImapConnectionStateEnum
        Get
            Return m_ImapConnectionState
        End Get
    End Property
    ''' <summary>
    ''' Each state change goes through here so that it shows up in the trace.
    ''' </summary>
    Protected Sub setImapConnectionState(ByVal State As ImapConnectionStateEnum)
        m_ImapConnectionState = State
        CallTrace("   ImapMailClient Connection State {0} reached", State)
    End Sub
    ''' <summary>
    ''' Each command method calls this first, so calling one before login has finished, or after
    ''' logout, throws instead of writing to a missing or closed stream.
    ''' </summary>
    Protected Sub EnsureState(ByVal requiredState As ImapConnectionStateEnum)
        If m_ImapConnectionState <> requiredState Then
            Throw New ImapException("GetMailboxStats only accepted during connection state: " & requiredState.ToString() & vbLf & " The connection to server " & m_imapServer & " is in state " & m_ImapConnectionState.ToString)
        End If
    End Sub
    ''' <summary>
    ''' Only stores the settings; nothing is opened until Connect.
    ''' </summary>
    Public Sub New(ByVal ImapServer As String, ByVal Port As Integer, ByVal useSSL As Boolean, ByVal Username As String, ByVal Password As String)
        m_imapServer = ImapServer
        m_port = Port
        m_useSSL = useSSL
        m_username = Username
        m_password = Password
    End Sub

    Private serverTcpConnection As TcpClient
    Private ImapStream As System.IO.Stream 'Used both for SSL and non SSL
    ''' <summary>
    ''' ASCII reader over ImapStream; every reply is read through it line by line.
    ''' </summary>
    Protected ImapStreamReader As StreamReader
    ''' <summary>
    ''' Appended to every command that executeCommand sends.
    ''' </summary>
    Protected CRLF As String = vbCrLf

    ''' <summary>
    ''' Opens the TCP connection, wraps it in SSL when asked, reads the greeting and logs in; each
    ''' failing step throws an ImapException carrying the underlying error text. executeReconnect
    ''' also calls it with isTimeoutReconnect set, which lets it run while the state is still
    ''' Connected.
    ''' </summary>
    Public Sub Connect()
        'to prevent reconnecting, while connected state is Connected'
        If m_ImapConnectionState <> ImapConnectionStateEnum.Disconnected _
        AndAlso m_ImapConnectionState <> ImapConnectionStateEnum.Closed _
        AndAlso isTimeoutReconnect = False Then
            ' Warns and returns without error, leaving the existing session as it is.
            CallWarning("connect", "", "Connect command received, but connection state is: " & m_ImapConnectionState.ToString())
            Exit Sub
        End If
        ' A new session has no folder selected; a reconnect selects the last one again.
        If isTimeoutReconnect = False Then m_selectedFolder = Nothing

        Try
            CallTrace("   Connect at port {0}", m_port)
            ' The TcpClient constructor resolves the host and connects synchronously; any failure
            ' becomes an ImapException.
            serverTcpConnection = New TcpClient(m_imapServer, m_port)
        Catch Ex As Exception
            Throw New ImapException("Connection to server " & m_imapServer & ", port " & m_port & " failed." & vbLf & "Runtime Error: " & Ex.ToString)
        End Try

        If m_useSSL Then
            Try
                CallTrace("   Get SSL connection")
                ' With leaveInnerStreamOpen False, closing this SslStream in ExecuteLogout also
                ' closes the network stream under it.
                ImapStream = New System.Net.Security.SslStream(serverTcpConnection.GetStream, False)
                ImapStream.ReadTimeout = m_readTimeout
            Catch Ex As Exception
                Throw New ImapException("Server " & m_imapServer & " found, but cannot get SSL data stream." & vbLf & "Runtime Error: " & Ex.ToString)
            End Try
            Try
                CallTrace("   Get SSL authentication")
                ' The server name doubles as the target host, so the certificate has to match the
                ' name given to the constructor.
                DirectCast(ImapStream, System.Net.Security.SslStream).AuthenticateAsClient(m_imapServer)
            Catch Ex As Exception
                Throw New ImapException("Server " & m_imapServer & " found, but problem with SSL Authentication." & vbLf & "Runtime Error: " & Ex.ToString)
            End Try

        Else
            Try
                CallTrace("   Get connection without SSL")
                ImapStream = serverTcpConnection.GetStream
                ImapStream.ReadTimeout = m_readTimeout
            Catch Ex As Exception
                Throw New ImapException("Server " & m_imapServer & " found, but cannot get data stream (without SSL)." & vbLf & "Runtime Error: " & Ex.ToString)
            End Try
        End If

        Try
            ' The ASCII decoder turns any byte above 127 in a reply into '?'.
            ImapStreamReader = New StreamReader(ImapStream, System.Text.ASCIIEncoding.ASCII)
        Catch Ex As Exception
            If m_useSSL Then
                Throw New ImapException("Server " & m_imapServer & " found, but cannot read from SSL stream." & vbLf & "Runtime Error: " & Ex.ToString)
            Else
                Throw New ImapException("Server " & m_imapServer & " found, but cannot read from stream (without SSL)." & vbLf & "Runtime Error: " & Ex.ToString)
            End If
        End Try
        'Read Server Intro'
        Dim ServerMessage As String = Nothing
        ' The greeting passes only when its last line starts with "*", as in "* OK ready".
        If Not readSingleLine(ServerMessage) Then
            Throw New ImapException("Server " & m_imapServer & " not ready to start AUTHORIZATION." & vbLf & "Message: " & ServerMessage)
        End If
        setImapConnectionState(ImapConnectionStateEnum.Authorization)
        'Login Command'
        If Not executeCommand("tag1 LOGIN " & m_username & " " & m_password, ServerMessage) Then
            Throw New ImapException("Cannot login to " & m_imapServer & "." & vbLf & "Message: " & ServerMessage)
        End If
        ' executeCommand only reports that some text came back, so the status of the tagged last
        ' line decides whether LOGIN succeeded.
        Dim resp As New ImapCommandResult("tag1", GetLastLine(ServerMessage))
        If resp.Status <> ImapCommandResultStatus.Ok Then
            Throw New ImapException("Cannot login to " & m_imapServer & "." & vbLf & "Message: " & ServerMessage)
        End If
        'After login, Server read stat every-time '
        setImapConnectionState(ImapConnectionStateEnum.Connected)
    End Sub


    ''' <summary>
    ''' Returns the text after the final CRLF, which after executeCommand is the tagged status line.
    ''' For "* 1 EXISTS" &amp; vbCrLf &amp; "tag1 OK done" (length 24, CRLF found at 11) it takes
    ''' the rightmost 24 - 11 - 1 = 12 characters, "tag1 OK done"; input without a CRLF comes back
    ''' whole.
    ''' </summary>
    Public Function GetLastLine(ByVal strInput As String) As String
        Dim LastLineStartPos As Integer = InStrRev(strInput, vbCrLf)
        If LastLineStartPos > 0 Then
            Return Microsoft.VisualBasic.Right(strInput, Len(strInput) - LastLineStartPos - 1)
        Else
            Return strInput
        End If
    End Function

    ''' <summary>
    ''' Reads the size from "RFC822.SIZE nnn" in the FETCH reply. For "* 3 FETCH (RFC822.SIZE 1520)"
    ''' that gives 1520; if parsing fails it returns 0 and raises a Warning.
    ''' </summary>
    Public Function GetEmailSize(ByVal msg_number As Integer) As Integer
        ' The FETCH uses a sequence number, not a UID, so it refers to the message at that
        ' position in the selected folder.
        EnsureState(ImapConnectionStateEnum.Connected)
        'this function is for one mail size only.
        Dim Respons As String = Nothing
        ' The boolean result is ignored; a failed or unexpected reply just yields no regex match
        ' and the size stays 0.
        executeCommand("tag1 FETCH " & msg_number.ToString & " RFC822.SIZE", Respons)
        Dim MailSize As Integer = 0
        Dim SizeMatch As Match = Regex.Match(Respons, "RFC822\.SIZE ([0-9]+)", RegexOptions.IgnoreCase)
        If Not SizeMatch.Success OrElse Not Integer.TryParse(SizeMatch.Groups(1).Value, MailSize) Then
            CallWarning("GetEmailSize", Respons, "'* int FETCH (RFC822.SIZE int)' format expected (EmailId, EmailSize)")
        End If
        Return MailSize
    End Function

    ''' <summary>
    ''' Sends LIST with an empty reference and "*" to get every mailbox, then pulls names out of the
    ''' untagged lines. Returns False with a Warning when no reply text came back, throws when the
    ''' tagged status is not Ok and returns True otherwise; lstFolder is replaced by a new list
    ''' before the command is sent.
    ''' </summary>
    Public Function GetAllFolders(ByRef lstFolder As ArrayList) As Boolean
        EnsureState(ImapConnectionStateEnum.Connected)
        'http://tools.ietf.org/html/rfc3501#page-21 -> page 47
        lstFolder = New ArrayList 'Initialize return folder list
        Dim Respons As String = Nothing
        If executeCommand("tag1 LIST """" ""*""", Respons) = False Then
            CallWarning("Get list of folder", Respons, "negative response for folder list request")
            Return False
        Else
            Dim resp As New ImapCommandResult("tag1", GetLastLine(Respons))
            If resp.Status <> ImapCommandResultStatus.Ok Then
                Throw New ImapException("Cannot get list of folder " & vbLf & "Message: " & Respons)
            End If
            'There are two type of folder line, we check only \"\" type

            'many IMAP servers store folders within your INBOX, so a typical output from LIST may look like the following:

            '    * LIST (\HasNoChildren) "/" "INBOX"
            '    * LIST (\HasChildren) "/" "INBOX/Work"
            '    * LIST (\HasNoChildren) "/" "INBOX/Personal"
            '    tag1 OK LIST completed

            Dim RegExpression As Regex = New Regex("[*] LIST [^\x0D\x0A]+(\x22| )([^\x22\x0A\x0D]+)\x22?\x0D", RegexOptions.IgnoreCase)
            ' The pattern needs a CR after each name, which the CRLF joins in executeCommand
            ' supply. Group 2 holds only the text after the last quote or space, so a quoted name
            ' such as "My Folder" would give only Folder; that is why the quoted form is tried
            ' first and group 2 is only the fallback.
            Dim LineMatches As System.Text.RegularExpressions.MatchCollection = RegExpression.Matches(Respons)
            For index As Integer = 0 To LineMatches.Count - 1
                ' InStr with CompareMethod.Text finds \Noselect in any letter case; such mailboxes
                ' cannot be selected, so they are left out.
                If InStr(LineMatches(index).Value, "\Noselect", CompareMethod.Text) = 0 Then
                    Dim FolderName As String = GetFolderNameFromTagLineWithQuote(LineMatches(index).Value)
                    ' Example: for * LIST () "/" INBOX the quoted form finds nothing and the
                    ' fallback gives INBOX.
                    If Len(FolderName) = 0 Then FolderName = LineMatches(index).Groups(2).Value
                    lstFolder.Add(FolderName)
                End If
            Next
            Return True

        End If
    End Function

    ''' <summary>
    ''' Takes the quoted name that follows the attribute list and the quoted delimiter, e.g.
    ''' INBOX/Work from * LIST (\HasNoChildren) "/" "INBOX/Work"; returns an empty string when the
    ''' name is not quoted or the line has another shape.
    ''' </summary>
    Public Function GetFolderNameFromTagLineWithQuote(ByVal FolderLine As String) As String
        Dim RegExpression As Regex = New Regex("LIST [^)]+[)] ""[^""]+[""] ""([^""]+)[""]", RegexOptions.IgnoreCase)
        Dim FolderMatches As System.Text.RegularExpressions.MatchCollection = RegExpression.Matches(FolderLine)
        If FolderMatches.Count > 0 Then
            Return FolderMatches(0).Groups(1).Value
        End If
        Return ""
    End Function

    ''' <summary>
    ''' Stored only after a successful SELECT and cleared by a fresh Connect, so executeReconnect
    ''' can select it again after a reconnect.
    ''' </summary>
    Private m_selectedFolder As String
    ''' <summary>
    ''' Returns False with a Warning when no reply text arrives and throws when the tagged status is
    ''' not Ok.
    ''' </summary>
    Public Function SelectFolder(ByVal FolderName As String) As Boolean
        EnsureState(ImapConnectionStateEnum.Connected)
        Dim Respons As String = Nothing
        If executeCommand("tag1 SELECT """ & FolderName & """", Respons) = False Then
            CallWarning("Select Folder", Respons, "negative response")
            Return False
        Else
            Dim resp As New ImapCommandResult("tag1", GetLastLine(Respons))
            If resp.Status <> ImapCommandResultStatus.Ok Then
                Throw New ImapException("Cannot Select this folder" & vbLf & "Message: " & Respons)
            End If
            m_selectedFolder = FolderName
            Return True
        End If
    End Function

    ''' <summary>
    ''' BODY.PEEK fetches only the Subject and From header fields without setting \Seen; the raw
    ''' reply, untagged FETCH data plus the tagged status line, is returned unparsed.
    ''' </summary>
    Public Function GetMessageHeader(ByVal mailIndex As Integer) As String
        EnsureState(ImapConnectionStateEnum.Connected)
        Dim Respons As String = Nothing
        executeCommand("tag1 FETCH " & mailIndex & " (BODY.PEEK[HEADER.FIELDS (SUBJECT FROM)])", Respons)
        Dim resp As New ImapCommandResult("tag1", GetLastLine(Respons))
        If resp.Status <> ImapCommandResultStatus.Ok Then
            Throw New ImapException("Cannot Select this folder" & vbLf & "Message: " & Respons)
        End If
        Return Respons
    End Function
    ''' <summary>
    ''' Returns the raw reply, including the untagged FETCH line with its literal size and the
    ''' tagged status line, so a caller has to strip these to get the message text.
    ''' </summary>
    Public Function GetMessage(ByVal mailIndex As Integer) As String
        EnsureState(ImapConnectionStateEnum.Connected)
        Dim Respons As String = Nothing
        ' PEEK leaves \Seen unset; the whole message comes back inside the raw reply.
        executeCommand("tag1 FETCH " & mailIndex & " (BODY.PEEK[])", Respons)
        Dim resp As New ImapCommandResult("tag1", GetLastLine(Respons))
        If resp.Status <> ImapCommandResultStatus.Ok Then
            Throw New ImapException("Cannot Select this folder" & vbLf & "Message: " & Respons)
        End If
        Return Respons
    End Function
    ''' <summary>
    ''' The state becomes Closed before the streams are closed, and errors while closing are
    ''' swallowed, so a later Connect is accepted from Closed.
    ''' </summary>
    Public Function ExecuteLogout() As Boolean
        'Disconnect'
        EnsureState(ImapConnectionStateEnum.Connected)
        Dim Respons As String = Nothing
        executeCommand("tag1 Logout", Respons)
        Dim resp As New ImapCommandResult("tag1", GetLastLine(Respons))
        If resp.Status <> ImapCommandResultStatus.Ok Then
            Throw New ImapException("Cannot logout : " & Respons)
        End If
        Try
            setImapConnectionState(ImapConnectionStateEnum.Closed)

            If ImapStream IsNot Nothing Then ImapStream.Close()

            ImapStreamReader.Close()
        Catch
        End Try
        Return True
    End Function

    ''' <summary>
    ''' Permanently removes the messages flagged \Deleted in the selected folder; afterwards the
    ''' sequence numbers of the remaining messages shift down, so indexes read earlier no longer
    ''' match.
    ''' </summary>
    Public Function ExecuteExpunge() As Boolean
        EnsureState(ImapConnectionStateEnum.Connected)
        Dim Respons As String = Nothing
        executeCommand("tag1 EXPUNGE", Respons)
        Dim resp As New ImapCommandResult("tag1", GetLastLine(Respons))
        If resp.Status <> ImapCommandResultStatus.Ok Then
            Throw New ImapException("Cannot Delete Email" & vbLf & "Message: " & Respons)
        End If
        Return True
    End Function

    ''' <summary>
    ''' Only adds the \Deleted flag to the message at this sequence number; nothing is removed until
    ''' ExecuteExpunge runs. The untagged FETCH that STORE sends back is not used.
    ''' </summary>
    Public Function DeleteEmail(ByVal mailIndex As Integer) As Boolean
        EnsureState(ImapConnectionStateEnum.Connected)
        Dim Respons As String = Nothing
        executeCommand("tag1 STORE " & mailIndex & " +FLAGS (\Deleted)", Respons)
        Dim resp As New ImapCommandResult("tag1", GetLastLine(Respons))
        If resp.Status <> ImapCommandResultStatus.Ok Then
            Throw New ImapException("Cannot Delete Email" & vbLf & "Message: " & Respons)
        End If
        Return True
    End Function


    ''' <summary>
    ''' Lists the sequence number and UID of each message whose UID is at least LastUID, sorted by
    ''' ascending UID. Under the IMAP range rules, when LastUID is above the highest UID the server
    ''' still returns the last message, so the list can hold a UID below LastUID.
    ''' </summary>
    Public Function ExecuteUID(ByVal LastUID As Integer, ByRef lstUID As List(Of EmailUid)) As Boolean

        EnsureState(ImapConnectionStateEnum.Connected)
        'IMAP UID

        lstUID = New List(Of EmailUid) 'Initialize return UID list
        Dim Respons As String = Nothing
        ' 0 is treated as 1, so passing 0 lists the whole folder.
        If LastUID = 0 Then LastUID = 1

        If executeCommand("tag1 UID FETCH " & LastUID & ":* FLAGS", Respons) = False Then
            CallWarning("Get list of folder", Respons, "negative response for folder list request")
            Return False
        Else
            Dim resp As New ImapCommandResult("tag1", GetLastLine(Respons))
            If resp.Status <> ImapCommandResultStatus.Ok Then
                Throw New ImapException("Cannot get list of folder " & vbLf & "Message: " & Respons)
            End If

            ' Example: "* 4 FETCH (FLAGS (\Seen) UID 120)" gives EmailId 4 and Uid 120; untagged
            ' lines without a UID item are skipped.
            Dim RegExpression As Regex = New Regex("[*] ([0-9]+) FETCH[^\x0D]+UID ([0-9]+)", RegexOptions.IgnoreCase)
            Dim LineMatches As System.Text.RegularExpressions.MatchCollection = RegExpression.Matches(Respons)
            For index As Integer = 0 To LineMatches.Count - 1
                Dim OneUid As New EmailUid
                OneUid.EmailId = CInt(LineMatches(index).Groups(1).Value)
                OneUid.Uid = CInt(LineMatches(index).Groups(2).Value)
                lstUID.Add(OneUid)
            Next
            ' Sorted ascending by UID, so the last element holds the highest UID returned.
            lstUID.Sort(Function(x As EmailUid, y As EmailUid) x.Uid.CompareTo(y.Uid))
            Return True
        End If
    End Function

    ''' <summary>
    ''' When set, the next executeCommand throws a simulated aborted-connection IOException after
    ''' writing and clears the flag, which runs the reconnect path once.
    ''' </summary>
    Public isDebug As Boolean = False
    Protected isTraceRawEmail As Boolean = False
    ''' <summary>
    ''' Returns True when any reply text arrived, whatever its status, so callers still check the
    ''' tagged last line; returns False for an empty first line and throws an ImapException when the
    ''' stream ended before any line was read.
    ''' </summary>
    Private Function executeCommand(ByVal command As String, ByRef response As String) As Boolean
        'This function do the job to send a command to imap server and return the respone (position item)
        ' return true if successful
        'if false (error), the respone param (by reference will contain error Message)
        Dim commandBytes As Byte() = System.Text.ASCIIEncoding.ASCII.GetBytes(command & CRLF)
        Dim isException As Boolean = False
        Try
            ' On an aborted socket with auto-reconnect on, executeReconnect resends the bytes
            ' itself, so the write is not repeated here; in any other case the IOException is
            ' rethrown.
            ImapStream.Write(commandBytes, 0, commandBytes.Length)

            'Throw exception to DEBUG RECONNECT
            If isDebug Then
                isDebug = False
                Throw New IOException("Test", New SocketException(System.Net.Sockets.SocketError.ConnectionAborted))
            End If
        Catch ex As IOException
            isException = executeReconnect(ex, command, commandBytes)
            If isException = False Then Throw
        End Try
        ImapStream.Flush()
        'Read Server Respone'
readResponse:
        ' Cleared before each read so that jumping back here after a reconnect drops the partial
        ' reply from the lost connection.
        response = Nothing
        Try
            Dim oneLine As String = ImapStreamReader.ReadLine()
            response = oneLine
            ' Keeps reading while the reader reports pending data or the last line is not tagged,
            ' until the server closes the connection. Lines are joined with CRLF so that
            ' GetLastLine can find the status line.
            Do While oneLine IsNot Nothing AndAlso ((ImapStreamReader.Peek()) >= 0 Or oneLine.StartsWith("tag1", System.StringComparison.CurrentCultureIgnoreCase) = False)
                oneLine = ImapStreamReader.ReadLine()
                response &= vbCrLf & oneLine

            Loop
        Catch ex As IOException
            isException = executeReconnect(ex, command, commandBytes)
            If isException Then
                ' After a reconnect and resend, the whole reply is read afresh.
                GoTo readResponse
            Else
                Throw
            End If
        End Try


        ' ReadLine returns Nothing at end of stream, so a server that closed the connection
        ' without replying ends up here.
        If response Is Nothing Then
            Throw New ImapException("Server " & m_imapServer & " has not responded, timeout has occured.")
        ElseIf response.Length > 0 Then
            Return True
        Else
            Return False
        End If
    End Function

    ''' <summary>
    ''' Returns True only when the IOException wraps a SocketException with ConnectionAborted and
    ''' auto-reconnect is on; by then the command has been resent and the caller just reads the
    ''' reply. Every other case returns False and the caller rethrows the original exception.
    ''' </summary>
    Private Function executeReconnect(ByVal ex As IOException, ByVal command As String, ByVal commandBytes() As Byte) As Boolean
        If ex.InnerException IsNot Nothing Then
            If (TypeOf ex.InnerException Is SocketException) Then
                Dim socketException As SocketException = CType(ex.InnerException, SocketException)
                If socketException.ErrorCode = SocketError.ConnectionAborted Then
                    'Reconnect here
                    CallWarning("ExecuteCommand", "", "probably timeout occured")
                    ' With auto-reconnect off, only the Warning is raised and False is returned.
                    If m_isAutoReconnect = True Then
                        Try
                            isTimeoutReconnect = True
                            CallTrace("   try to auto reconnect")
                            ' Connect logs in again and the selected folder is selected again
                            ' before the command is resent. Their exceptions propagate to the caller.
                            Me.Connect()
                            If m_selectedFolder IsNot Nothing Then SelectFolder(m_selectedFolder)
                            CallTrace("   reconnect successful, try to resend command")
                            ' The LOGIN password is masked in the trace; any other command is
                            ' traced as sent.
                            CallTrace("Tx '{0}'", If(command.StartsWith("tag1 LOGIN", StringComparison.OrdinalIgnoreCase), "tag1 LOGIN ***", command))
                            ImapStream.Write(commandBytes, 0, commandBytes.Length)
                            ImapStream.Flush()
                            Return True
                        Finally
                            ' Reset even when Connect or SELECT throws, so a later explicit
                            ' Connect goes through the normal guard again.
                            isTimeoutReconnect = False
                        End Try

                    End If
                End If
            End If
        End If
        Return False
    End Function

    ''' <summary>
    ''' Reads every line currently available and keeps only the last; any read error is swallowed
    ''' and leaves response as Nothing, which then throws the timeout ImapException. Success means
    ''' that last line starts with "*".
    ''' </summary>
    Protected Function readSingleLine(ByRef response As String) As Boolean
        'This only applies for server respone (not include client request)
        'This is applied only when the server have only one line respone (ex: intro message after connect), and expect no more respone
        'The functions check if the server respond "*" at start to identify if it is success.
        'Otherwise, it is error 
        'PLEASE NOTE HERE THAT: the server respone is only one line here !'
        'The functions expects no more respone after readline
        response = Nothing
        Try
            response = ImapStreamReader.ReadLine()
            Do While (ImapStreamReader.Peek()) >= 0
                response = ImapStreamReader.ReadLine()
            Loop
        Catch ex As Exception
        End Try
        If response Is Nothing Then
            Throw New ImapException("Server " & m_imapServer & " has not responded, timeout has occured.")
        End If
        CallTrace("Rx '{0}'", response)
        If response.Length > 0 AndAlso response.Chars(0) = "*" Then
            Return True
        Else
            Return False
        End If
    End Function
#End Region
End Class
End Namespace
