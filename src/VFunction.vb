''' <summary>
''' Hands the library's helper modules on to its callers.
''' </summary>
<ComClass(VFunction.ClassId, VFunction.InterfaceId, VFunction.EventsId)> _
Public Class VFunction
    ''' <summary>
    ''' The three GUIDs handed to ComClass identify the class, its interface and its events
    ''' interface to COM; changing any of them makes COM see a different type, so clients registered
    ''' against the old ones no longer find it.
    ''' </summary>
    Public Const ClassId As String = "004B9CC0-0ADA-412A-B4AE-1B92B62E96D8"
    Public Const InterfaceId As String = "D41A52AA-7F3E-40D3-B542-D9D1CFF67DB6"
    Public Const EventsId As String = "C69E9BC8-2618-4AAA-A826-C9985AFE5517"

    ''' <summary>
    ''' ActionEncrypt is 0 and ActionDecrypt is 1 by declaration order, so reordering the members
    ''' changes what a caller passing plain numbers gets.
    ''' </summary>
    Public Enum CryptoAction
        ActionEncrypt
        ActionDecrypt
    End Enum

    ''' <summary>
    ''' The result is whatever mEncrypt returns: True after a finished pass, and False when the
    ''' input file is missing or cannot be decrypted.
    ''' </summary>
    Public Function EncryptOrDecryptFile(ByVal strInputFile As String, ByVal strOutputFile As String, ByVal Key As String, ByVal Direction As CryptoAction) As Boolean
        Return mEncrypt.EncryptOrDecryptFile(strInputFile, strOutputFile, Key, Direction)
    End Function

    Public Function GetTimeDistance(ByVal Time As Date, ByVal Language1 As String, ByVal Language2 As String, ByVal Language3 As String, ByVal Language4 As String) As Object
        Return mInet.GetTimeDistance(Time, Language1, Language2, Language3, Language4)
    End Function

    Public Function ObjectToList(ByVal obj As Object) As List(Of Object)
        Return mInet.ObjectToList(obj)
    End Function

    Public Function ObjectToDictionary(ByVal obj As Object) As Dictionary(Of Integer, Integer)
        Return mInet.ObjectToDictionary(obj)
    End Function

    Public Function CopyFromList(ByVal lstSource As List(Of Object), ByVal index As Integer, ByVal count As Integer) As List(Of Object)
        Return mInet.CopyFromList(lstSource, index, count)
    End Function

    Public Function ExtractBody(ByVal RawMessage As String) As String
        Return mInet.ExtractBody(RawMessage)
    End Function

    Public Function ExtractEmail(ByVal RawMessage As String) As String
        Return mInet.ExtractEmail(RawMessage)
    End Function

    ''' <summary>
    ''' The operators are 0 for AND and 1 for OR, as in mInet.EnumOperator.
    ''' </summary>
    Public Function IsBounceMessage(ByVal RawMessage As String, ByVal RawBody As String, ByVal SubjectMatch As String, ByVal BodyMatch As String, ByVal FromMatch As String, ByVal FromMatchOperator As Integer, ByVal BodyMatchOperator As Integer) As Boolean
        ' Both integers become mInet.EnumOperator by a plain CType with no range check, so a
        ' caller must pass the numeric values of that enum; plain integers let COM callers use
        ' this method without naming the enum.
        Return mInet.IsBounceMessage(RawMessage, RawBody, SubjectMatch, BodyMatch, FromMatch, CType(FromMatchOperator, mInet.EnumOperator), CType(BodyMatchOperator, mInet.EnumOperator))
    End Function

    ''' <summary>
    ''' A caller that leaves out the optional arguments gets forum type "VBB" and UTF-8 on; "phpbb"
    ''' changes how line breaks are encoded.
    ''' </summary>
    Public Function PostEncode(ByVal PostData2 As String, Optional ByVal ForumType As String = "VBB", Optional ByVal isUTF8 As Boolean = True) As Object
        Return mInet.PostEncode(PostData2, ForumType, isUTF8)
    End Function

    Public Function ReadRegistry(ByVal Key As String, ByVal ValueName As String, ByVal DefaultValue As Object) As Object
        Return mFunctions.ReadRegistry(Key, ValueName, DefaultValue)
    End Function

    Public Sub AddLog(ByVal strLog As String)
        mLogging.AddLog(strLog)
    End Sub

    ''' <summary>
    ''' The number is passed on to mWait.Wait unchanged; an argument of 300 is expected to return
    ''' after 300 to 3000 ms.
    ''' </summary>
    Public Sub Wait(ByVal lNumberOfSeconds As Long)
        mWait.Wait(lNumberOfSeconds)
    End Sub

    ''' <summary>
    ''' Unlike the other members, this one calls MailMessageExtension.Save as a shared method, with
    ''' the message as the first argument.
    ''' </summary>
    Public Sub SaveMailMessage(ByVal Message As System.Net.Mail.MailMessage, ByVal FileName As String)
        MailMessageExtension.Save(Message, FileName)
    End Sub
End Class
