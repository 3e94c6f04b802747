' Helpers for formatting elapsed time, turning arrays into lists or dictionaries, picking apart
' raw mail messages and escaping text for a form post. The functions share no state and none calls
' another. The mail helpers read a raw message as text: ExtractBody splits at the first blank
' line, ExtractEmail takes the first address-like match, and IsBounceMessage tests the Subject and
' From headers and a body text against caller-supplied regular expressions.
Imports System
Imports System.Runtime.InteropServices
Imports Microsoft.VisualBasic
Module mInet

    ''' <summary>
    ''' Language1 to Language4 are templates for days, hours, minutes and seconds; %1 gets the
    ''' largest nonzero unit and %2 the remainder in the next smaller one. The String result is
    ''' returned as Object.
    ''' </summary>
    Public Function GetTimeDistance(ByVal Time As Date, ByVal Language1 As String, ByVal Language2 As String, ByVal Language3 As String, ByVal Language4 As String) As Object
        Dim strMsg As String
        Dim iDays As Long
        Dim iHours As Long
        Dim iMinutes As Long
        Dim iSeconds As Long

        strMsg = ""

        ' When Time is later than Now the difference is negative, every quotient is zero or
        ' negative, and Language4 receives the negative second count.
        iSeconds = DateDiff(DateInterval.Second, Time, Now)
        iMinutes = iSeconds \ 60
        iHours = iSeconds \ 3600
        iDays = iSeconds \ 86400

        ' 90061 seconds gives iDays=1, iHours=25, so Language1 gets %1=1 day and %2=25 Mod 24=1 hour.
        If iDays > 0 Then
            strMsg = Language1.Replace("%1", iDays).Replace("%2", iHours Mod 24)
        ElseIf iHours > 0 Then
            strMsg = Language2.Replace("%1", iHours).Replace("%2", iMinutes Mod 60)
        ElseIf iMinutes > 0 Then
            strMsg = Language3.Replace("%1", iMinutes).Replace("%2", iSeconds Mod 60)
        Else
            strMsg = Language4.Replace("%1", iSeconds)
        End If

        GetTimeDistance = strMsg

    End Function

    Public Function ObjectToList(ByVal obj As Object) As List(Of Object)

        Dim arr As Array = DirectCast(obj, Array)
        Dim result As List(Of Object) = arr.Cast(Of Object)().ToList()

        Return result

    End Function

    Public Function ObjectToDictionary(ByVal obj As Object) As Dictionary(Of Integer, Integer)

        Dim arr As Array = DirectCast(obj, Array)
        ' Each element becomes both key and value, so a repeated element makes ToDictionary throw,
        ' as does an element that cannot convert to Integer.
        Dim result As Dictionary(Of Integer, Integer) = arr.Cast(Of Object)().ToDictionary(Function(x) CType(x, Integer), Function(x) CType(x, Integer))

        Return result

    End Function

    Public Function CopyFromList(ByVal lstSource As List(Of Object), ByVal index As Integer, ByVal count As Integer) As List(Of Object)

        ' Sizing the array to count means a count of 0 yields an empty list; an index and count
        ' running past the end of the source make CopyTo throw.
        Dim arr(count - 1) As Object

        lstSource.CopyTo(index, arr, 0, count)

        Dim result As List(Of Object) = arr.Cast(Of Object)().ToList()

        Return result

    End Function

    Public Function ExtractBody(ByVal RawMessage As String) As String
        Dim iPos As Integer

        ' InStr is 1-based and returns 0 when there is no blank line, making iPos -1, so Right is
        ' asked for more than the whole length and returns the entire message. For "A: b" & CRLF &
        ' CRLF & "Hi" (length 10), InStr gives 5, iPos is 4 and Right keeps 6 characters, so the
        ' result starts with the two line breaks.
        iPos = InStr(RawMessage, vbCrLf & vbCrLf) - 1

        ExtractBody = Right(RawMessage, Len(RawMessage) - iPos)

    End Function

    Public Function ExtractEmail(ByVal RawMessage As String) As String
        Dim p As System.Text.RegularExpressions.Regex
        Dim mc As System.Text.RegularExpressions.MatchCollection

        ' Searches the whole raw message, headers included, and returns the first hit or an empty
        ' string; the last dotted part must be 2 to 4 letters.
        p = New System.Text.RegularExpressions.Regex("(\b[A-Z0-9._%-]+@[A-Z0-9.-]+\.[A-Z]{2,4}\b)", System.Text.RegularExpressions.RegexOptions.IgnoreCase)
        mc = p.Matches(RawMessage)
        If mc.Count > 0 Then
            ExtractEmail = mc(0).Value
            Exit Function
        End If

        ExtractEmail = ""

    End Function

    Public Enum EnumOperator
        OPERATOR_AND = 0
        OPERATOR_OR = 1
    End Enum

    ''' <summary>
    ''' The patterns are regular expressions matched case-sensitively. The Subject result is
    ''' governed by FromMatchOperator and the From result by BodyMatchOperator: with OPERATOR_OR a
    ''' match returns True at once, with OPERATOR_AND a miss returns False at once, and otherwise
    ''' the next test runs. A missing header or empty pattern skips that test. With
    ''' FromMatchOperator OR and SubjectMatch "Undeliverable", the header "Subject: Undeliverable:
    ''' x" returns True without checking From or the body.
    ''' </summary>
    Public Function IsBounceMessage(ByVal RawMessage As String, ByVal RawBody As String, ByVal SubjectMatch As String, ByVal BodyMatch As String, ByVal FromMatch As String, ByVal FromMatchOperator As EnumOperator, ByVal BodyMatchOperator As EnumOperator) As Boolean
        Dim p As System.Text.RegularExpressions.Regex
        Dim mc As System.Text.RegularExpressions.MatchCollection

        ' Only the first Subject line is tested, and its match text includes the label and may
        ' begin with the line break before it.
        p = New System.Text.RegularExpressions.Regex("(^|\n|\r)Subject:( |" & vbTab & ")[^\r\n]*", System.Text.RegularExpressions.RegexOptions.IgnoreCase)
        mc = p.Matches(RawMessage)
        If mc.Count <> 0 AndAlso Len(SubjectMatch) <> 0 Then
            If System.Text.RegularExpressions.Regex.IsMatch(mc(0).Value, SubjectMatch) Then
                If FromMatchOperator = EnumOperator.OPERATOR_OR Then
                    IsBounceMessage = True
                    Exit Function
                End If
            Else
                If FromMatchOperator = EnumOperator.OPERATOR_AND Then
                    IsBounceMessage = False
                    Exit Function
                End If
            End If
        End If

        p = New System.Text.RegularExpressions.Regex("(^|\n|\r)From:( |" & vbTab & ")[^\r\n]*", System.Text.RegularExpressions.RegexOptions.IgnoreCase)
        mc = p.Matches(RawMessage)
        If mc.Count <> 0 AndAlso Len(FromMatch) <> 0 Then
            If System.Text.RegularExpressions.Regex.IsMatch(mc(0).Value, FromMatch) Then
                If BodyMatchOperator = EnumOperator.OPERATOR_OR Then
                    IsBounceMessage = True
                    Exit Function
                End If
            Else
                If BodyMatchOperator = EnumOperator.OPERATOR_AND Then
                    IsBounceMessage = False
                    Exit Function
                End If
            End If
        End If

        If Len(RawBody) = 0 OrElse Len(BodyMatch) = 0 Then
            IsBounceMessage = False
            Exit Function
        End If

        If System.Text.RegularExpressions.Regex.IsMatch(RawBody, BodyMatch) Then
            IsBounceMessage = True
        Else
            IsBounceMessage = False
        End If

    End Function

    ''' <summary>
    ''' ForumType is upper-cased, so any casing of "VBB" turns line breaks into an escaped br tag;
    ''' other types get an escaped CR LF. The result is returned as Object.
    ''' </summary>
    Public Function PostEncode(ByVal PostData2 As String, Optional ByVal ForumType As String = "VBB", Optional ByVal isUTF8 As Boolean = True)

        Dim PostData As Object
        Dim Length As Integer
        Dim SumStr1 As String
        Dim I As Integer

        Dim j As Boolean
        Dim PostBuffer As Object
        Dim BufferS As Object

        PostData = PostData2
        ForumType = UCase(ForumType)

        If PostData = "" Then
            PostEncode = ""
            Exit Function
        End If

        ' A percent sign is escaped first, before the escapes below bring in their own.
        PostData = Replace(PostData, "%", "%25")

        ' replace vbcrlf with <br> for VBB
        If ForumType = "VBB" Then
            PostData = Replace(PostData, vbCrLf, "%3Cbr%3E")
        Else
            PostData = Replace(PostData, vbCrLf, "%0D%0A")
        End If

        ' replace &quot; with %22
        PostData = Replace(PostData, "&quot;", "%22")

        SumStr1 = ""
        j = False
        PostBuffer = PostData
        Length = Len(PostBuffer)
        Do While I <= Length
            I = I + 1

            ' take one character
            BufferS = Mid(PostBuffer, I, 1)
            If BufferS = "" Then GoTo SumStr2

            If j = False Then

                If BufferS <> "" Then
                    ' replace return, new lines
                    Select Case AscW(BufferS)
                        Case 13
                            If ForumType = "VBB" Then
                                BufferS = "%3Cbr%3E"
                            Else
                                BufferS = "%0D%0A"
                            End If
                        Case 10
                            If ForumType = "VBB" Then
                                BufferS = "%3Cbr%3E"
                            Else
                                BufferS = "%0D%0A"
                            End If
                    End Select


                End If

                ' replace special url symbols
                Select Case BufferS
                    Case "&"
                        BufferS = "%26"
                    Case "#"
                        BufferS = "%23"
                    Case " "
                        BufferS = "+"
                    Case ";"
                        BufferS = "%3B"
                    Case "+"
                        BufferS = "%2B"
                    Case "="
                        BufferS = "%3D"

                    Case Else

                        If isUTF8 = False Then
                            ' replace special characters
                            If AscW(BufferS) > 126 And AscW(BufferS) < 256 Then
                                BufferS = "%" & Hex(Asc(BufferS))
                            End If
                        End If

                End Select

            End If

SumStr2:
            SumStr1 = SumStr1 + BufferS

        Loop

        ' return the string
        PostEncode = SumStr1

    End Function


End Module
