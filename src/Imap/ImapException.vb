' Exception raised by the IMAP client for failed connections, logins and commands.
Namespace Imap
Public Class ImapException
    Inherits ApplicationException
    Public Sub New()
        MyBase.new()
    End Sub
    Public Sub New(ByVal ErrorMessage As String)
        MyBase.new(ErrorMessage)
    End Sub
End Class
End Namespace
