Imports System.Text.RegularExpressions

Namespace Imap
Public Delegate Sub WarningHandler(ByVal warningText As String, ByVal response As String)
Public Delegate Sub TraceHandler(ByVal text As String)

Public Enum ImapConnectionStateEnum
    Disconnected
    Authorization
    Connected
    Closed
End Enum

Public Enum ImapCommandResultStatus
    Ok
    No
    Bad
End Enum

''' <summary>
''' The status of a tagged reply line such as "tag1 OK LOGIN completed". A line that is not the
''' given tag's status line counts as Bad.
''' </summary>
Public Class ImapCommandResult
    Public Status As ImapCommandResultStatus = ImapCommandResultStatus.Bad
    Public Sub New(ByVal tag As String, ByVal line As String)
        Dim StatusMatch As Match = Regex.Match(line, "^" & Regex.Escape(tag) & " (OK|NO|BAD)\b", RegexOptions.IgnoreCase)
        If StatusMatch.Success Then
            Status = CType([Enum].Parse(GetType(ImapCommandResultStatus), StatusMatch.Groups(1).Value, True), ImapCommandResultStatus)
        End If
    End Sub
End Class

''' <summary>
''' A message's sequence number in the selected folder and its UID.
''' </summary>
Public Class EmailUid
    Public EmailId As Integer
    Public Uid As Integer
End Class
End Namespace
