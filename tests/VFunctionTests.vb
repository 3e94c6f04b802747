''' <summary>
''' Drives each VFunction member through one shared instance and checks the results against fixed
''' inputs. The checks cover a file encryption round trip, time spans written in the largest unit
''' that fits, header and address extraction, bounce detection under AND and OR, form-post encoding,
''' array conversions, a registry read with a fallback, a timed wait and a log line. Several tests
''' touch real machine state: temporary files, the current user's registry hive, and a log file
''' under the application data folder.
''' </summary>
Public Class VFunctionTests
    Private ReadOnly functions As New VFunction

    <Fact>
    Public Sub EncryptOrDecryptFileGivesTheBytesBackWithThePasswordOnly()
        Dim input As String = Path.GetTempFileName()
        ' Dim data(10000) gives 10001 bytes, an odd count and so no multiple of a cipher block.
        ' Seed 1 makes the bytes the same on every run.
        Dim data(10000) As Byte
        Call New Random(1).NextBytes(data)
        File.WriteAllBytes(input, data)
        Dim encrypted As String = input & ".enc", decrypted As String = input & ".dec", wrong As String = input & ".wrong"

        Assert.True(functions.EncryptOrDecryptFile(input, encrypted, "pass word", VFunction.CryptoAction.ActionEncrypt))
        Assert.False(File.ReadAllBytes(encrypted).SequenceEqual(data))
        Assert.True(functions.EncryptOrDecryptFile(encrypted, decrypted, "pass word", VFunction.CryptoAction.ActionDecrypt))
        Assert.Equal(data, File.ReadAllBytes(decrypted))
        Dim wrongOk As Boolean = functions.EncryptOrDecryptFile(encrypted, wrong, "other", VFunction.CryptoAction.ActionDecrypt)
        ' A wrong password may either fail or succeed with other bytes; the only thing ruled out
        ' is getting the original bytes back.
        Assert.False(wrongOk AndAlso File.ReadAllBytes(wrong).SequenceEqual(data))
        Assert.False(functions.EncryptOrDecryptFile(input & ".missing", wrong, "pass word", VFunction.CryptoAction.ActionEncrypt))
        ' a failed decryption (the input is no whole number of blocks) leaves no file open
        Assert.False(functions.EncryptOrDecryptFile(input, wrong, "pass word", VFunction.CryptoAction.ActionDecrypt))
        File.Delete(input)
        ' Deleting the input and then writing the output file both throw if the failed decryption
        ' still holds a handle on either file, so reaching the end of the test is the check.
        File.WriteAllText(wrong, "")
    End Sub

    <Fact>
    Public Sub GetTimeDistancePicksTheLargestUnit()
        ' The four formats are tried from days down to seconds, with %1 the larger unit and %2 the
        ' next one. For example, 2 days, 3 hours and 50 seconds gives "2d 3h", and the 50 seconds
        ' are dropped.
        Dim ago = Function(seconds As Double) functions.GetTimeDistance(Now.AddSeconds(-seconds - 0.2), "%1d %2h", "%1h %2m", "%1m %2s", "%1s")
        Assert.Equal("2d 3h", ago(2 * 86400 + 3 * 3600 + 50))
        Assert.Equal("5h 7m", ago(5 * 3600 + 7 * 60 + 30))
        ' 260 seconds is under an hour and equals 4 minutes 20 seconds, so the minutes format is
        ' used.
        Assert.Equal("4m 20s", ago(260))
        Assert.Equal("9s", ago(9))
    End Sub

    <Fact>
    Public Sub ExtractBodyAndExtractEmailReadARawMessage()
        ' The body starts at the first CRLF CRLF and keeps that separator; with no blank line, the
        ' whole input comes back unchanged.
        Assert.Equal(vbCrLf & vbCrLf & "Hi", functions.ExtractBody("A: b" & vbCrLf & vbCrLf & "Hi"))
        Assert.Equal("A: b" & vbCrLf & "Hi", functions.ExtractBody("A: b" & vbCrLf & "Hi"))
        ' Only the first address in angle brackets is returned; a From line with no address gives
        ' an empty string.
        Assert.Equal("bob@example.com", functions.ExtractEmail("From: Bob <bob@example.com>, ann@example.org"))
        Assert.Equal("", functions.ExtractEmail("From: nobody"))
    End Sub

    <Fact>
    Public Sub IsBounceMessageCombinesTheSubjectFromAndBodySteps()
        Dim raw As String = "From: MAILER-DAEMON@example.com" & vbCrLf & "Subject: Undelivered Mail" & vbCrLf & vbCrLf
        Dim body As String = "delivery failed"
        ' subject step, combined with FromMatchOperator: OR decides on a match, AND on a miss
        Assert.True(functions.IsBounceMessage(raw, body, "Undelivered", "nothing", "", 1, 0))
        Assert.False(functions.IsBounceMessage(raw, body, "Holiday", "failed", "", 0, 0))
        ' from step, combined with BodyMatchOperator
        Assert.True(functions.IsBounceMessage(raw, body, "", "nothing", "MAILER-DAEMON", 0, 1))
        Assert.False(functions.IsBounceMessage(raw, body, "", "failed", "postmaster", 0, 0))
        ' matches under AND leave the body pattern to decide
        Assert.True(functions.IsBounceMessage(raw, body, "Undelivered", "failed", "MAILER", 0, 0))
        ' Body matching is case-sensitive here: "Failed" does not match "delivery failed".
        Assert.False(functions.IsBounceMessage(raw, body, "Undelivered", "Failed", "MAILER", 0, 0))
    End Sub

    <Fact>
    Public Sub PostEncodeEncodesTextForAFormPost()
        ' As in form encoding, a space becomes + and & becomes %26. With the default VBB, a line
        ' break becomes an encoded <br>; with phpbb, it stays %0D%0A.
        Assert.Equal("a+b%26c", functions.PostEncode("a b&c"))
        Assert.Equal("x%3Cbr%3Ey%3Cbr%3Ez", functions.PostEncode("x" & vbCrLf & "y" & vbLf & "z"))
        Assert.Equal("x%0D%0Ay%23", functions.PostEncode("x" & vbCrLf & "y#", "phpbb"))
        ' With isUTF8 False, é is written as the single byte %E9; with UTF-8 on, it is left as it
        ' is.
        Assert.Equal("caf%E9", functions.PostEncode("café", "VBB", False))
        Assert.Equal("café", functions.PostEncode("café"))
        Assert.Equal("", functions.PostEncode(""))
        ' +, = and % are escaped so they survive decoding, so "1+1=2 50%" becomes 1%2B1%3D2+50%25.
        Assert.Equal("1%2B1%3D2+50%25", functions.PostEncode("1+1=2 50%"))
    End Sub

    <Fact>
    Public Sub ArraysBecomeListsAndDictionaries()
        Dim list As List(Of Object) = functions.ObjectToList(New Integer() {1, 2, 3})
        Assert.Equal(New Object() {1, 2, 3}, list)
        ' CopyFromList(list, 1, 2) takes two items starting at index 1, which are 2 and 3.
        Assert.Equal(New Object() {2, 3}, functions.CopyFromList(list, 1, 2))
        Dim dict As Dictionary(Of Integer, Integer) = functions.ObjectToDictionary(New Object() {4, 5})
        ' Each array element becomes both a key and its own value.
        Assert.Equal(New Integer() {4, 5}, dict.Keys)
        Assert.Equal(New Integer() {4, 5}, dict.Values)
    End Sub

    <Fact>
    Public Sub ReadRegistryGivesTheValueOrTheDefault()
        ' The value is written into the current user's hive first, so the read has a known value;
        ' a missing value name returns the default.
        Microsoft.Win32.Registry.SetValue("HKEY_CURRENT_USER\Software\VListViewTests", "Name", "value")
        Assert.Equal("value", functions.ReadRegistry("HKEY_CURRENT_USER\Software\VListViewTests", "Name", "default"))
        Assert.Equal("default", functions.ReadRegistry("HKEY_CURRENT_USER\Software\VListViewTests", "Missing", "default"))
    End Sub

    <Fact>
    Public Sub WaitReturnsAfterTheGivenMilliseconds()
        Dim watch As Diagnostics.Stopwatch = Diagnostics.Stopwatch.StartNew()
        ' An argument of 300 is expected to return after 300 to 3000 ms.
        functions.Wait(300)
        Assert.InRange(watch.ElapsedMilliseconds, 300, 3000)
    End Sub

    <Fact>
    Public Sub AddLogAppendsATimeStampedLine()
        Dim text As String = "log test " & Guid.NewGuid().ToString()
        functions.AddLog(text)
        ' The log is read from a fixed folder under the roaming application data folder. The GUID
        ' makes the text unique, so the last line can only come from this call.
        Dim log As String = Path.Combine(Environment.GetFolderPath(Environment.SpecialFolder.ApplicationData), "UltraMailer", "UM_Desktop_log.txt")
        ' Each line is a date, a time with four fractional digits, " - " and then the logged text.
        Assert.Matches("^\d\d/\d\d/\d{4} \d\d:\d\d:\d\d\.\d{4} - " & text & "$", File.ReadAllLines(log).Last())
    End Sub
End Class
