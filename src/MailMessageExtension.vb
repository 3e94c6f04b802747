Imports System.Net.Mail
Imports System.Reflection
Imports System.IO

Module MailMessageExtension
    ''' <summary>
    ''' Writes the message to a file as MIME through non-public MailWriter and MailMessage members
    ''' found by reflection. If those members are not found, the calls below throw
    ''' NullReferenceException.
    ''' </summary>
    <System.Runtime.CompilerServices.Extension()>
    Public Sub Save(Message As MailMessage, FileName As String)
        Dim _assembly As [Assembly] = GetType(SmtpClient).Assembly
        Dim _mailWriterType As Type = _assembly.GetType("System.Net.Mail.MailWriter")
        ' FileMode.Create overwrites an existing file.
        Dim _fileStream As New FileStream(FileName, FileMode.Create)
        Try
            Dim _mailWriterContructor As ConstructorInfo = _mailWriterType.GetConstructor(BindingFlags.NonPublic Or BindingFlags.Instance, Nothing, New Type() {GetType(Stream)}, Nothing)
            Dim _mailWriter As Object = _mailWriterContructor.Invoke(New Object() {_fileStream})
            Dim _sendMethod As MethodInfo = GetType(MailMessage).GetMethod("Send", BindingFlags.NonPublic Or BindingFlags.Instance)
            _sendMethod.Invoke(Message, BindingFlags.NonPublic Or BindingFlags.Instance, Nothing, New Object() {_mailWriter, True, True}, Nothing)
            ' On success the FileStream is not closed separately; the output ends through the writer's Close.
            Dim _closeMethod As MethodInfo = _mailWriter.[GetType]().GetMethod("Close", BindingFlags.NonPublic Or BindingFlags.Instance)
            _closeMethod.Invoke(_mailWriter, BindingFlags.NonPublic Or BindingFlags.Instance, Nothing, New Object() {}, Nothing)
        Catch
            ' A failed lookup or call releases the file before the error goes on to the caller.
            _fileStream.Close()
            Throw
        End Try
    End Sub
End Module
