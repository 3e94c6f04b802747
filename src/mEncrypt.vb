Imports System.IO
Imports System.Security.Cryptography

Module mEncrypt

    Public Function CreateKey(ByVal strPassword As String) As Byte()
        Dim chars As Char() = strPassword.ToCharArray()
        Dim bytes(chars.GetUpperBound(0)) As Byte
        For i As Integer = 0 To chars.GetUpperBound(0)
            bytes(i) = Asc(chars(i))
        Next
        'Now get a 512bit byte array
        Dim sha As SHA512Managed = New SHA512Managed()
        Dim key() As Byte = sha.ComputeHash(bytes)
        'Resize to a 256 bit byte array and return
        Dim smallerKey(31) As Byte
        For i As Integer = 0 To 31
            smallerKey(i) = key(i)
        Next

        CreateKey = smallerKey
    End Function


    Public Function CreateIV(ByVal strPassword As String) As Byte()
        Dim chars As Char() = strPassword.ToCharArray()
        Dim bytes(chars.GetUpperBound(0)) As Byte
        For i As Integer = 0 To chars.GetUpperBound(0)
            bytes(i) = Asc(chars(i))
        Next
        'Now get a 512bit byte array
        Dim sha As SHA512Managed = New SHA512Managed()
        Dim key() As Byte = sha.ComputeHash(bytes)
        'Take the next 128 bits, bits 256 through 383, and return
        Dim smallerIV(15) As Byte
        For i As Integer = 32 To 47
            smallerIV(i - 32) = key(i)
        Next

        CreateIV = smallerIV
    End Function

    'function to handle Encrypting and Decrypting
    Public Function EncryptOrDecryptFile(ByVal strInputFile As String, ByVal strOutputFile As String, ByVal Key As String, ByVal Direction As VFunction.CryptoAction) As Boolean
        'Define Necessary Objects
        Dim Input As FileStream = Nothing
        Dim Output As FileStream = Nothing
        Try


            Dim crKey As Byte() = CreateKey(Key)
            Dim crIV As Byte() = CreateIV(Key)

            'The Input and Out put Files
            Input = New FileStream(strInputFile, FileMode.Open, FileAccess.Read)
            Output = New FileStream(strOutputFile, FileMode.OpenOrCreate, FileAccess.Write)
            Output.SetLength(0)
            'Keep track of  the amount read for a loop
            Dim timesRead As Integer
            Dim toRead(4096) As Byte
            Dim totalRead As Long = 0
            Dim total As Long = Input.Length
            Dim myStream As CryptoStream = Nothing
            Dim myRM As New RijndaelManaged()
            'Loop through Read file, encrypting as we go
            Select Case Direction
                Case VFunction.CryptoAction.ActionEncrypt
                    'Read the infile and encrypt it
                    myStream = New CryptoStream(Output, myRM.CreateEncryptor(crKey, crIV), CryptoStreamMode.Write)
                Case VFunction.CryptoAction.ActionDecrypt
                    'Read the Encrypted File and decrypt it
                    myStream = New CryptoStream(Output, myRM.CreateDecryptor(crKey, crIV), CryptoStreamMode.Write)
            End Select
            While (totalRead < total)
                timesRead = Input.Read(toRead, 0, 4096)
                myStream.Write(toRead, 0, timesRead)
                totalRead += timesRead
            End While
            'Close the Streams
            myStream.Close()
            Input.Close()
            Output.Close()
            'Return Success
            EncryptOrDecryptFile = True
        Catch ex As Exception
            'Release the files, then return Failure
            If Input IsNot Nothing Then Input.Close()
            If Output IsNot Nothing Then Output.Close()
            EncryptOrDecryptFile = False
        End Try

    End Function

End Module
