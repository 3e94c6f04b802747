' Loads a tab-indented text file of "question:::answer" lines into a tree under treeNodes and
' answers messages by matching them against the stored question patterns. LoadTreeViewFromFile
' must run first: it fills treeNodes, and FindQuestion only reads it. FindQuestion searches the
' children of the node whose key the caller passes. If the match has children, it hands back that
' node's key so the caller can pass it in on the next message and follow a conversation down the
' tree.
Option Explicit On
Option Infer Off

Imports System.Runtime.InteropServices
Imports System.Text.RegularExpressions

<Microsoft.VisualBasic.ComClass("621BB7D3-38AF-4DED-9EA4-84E9D4621ACB", "76323DBC-3B06-41C6-A6CD-47BFECAFD7D0", "603FE7B0-83AA-42CB-BC25-AAC39288EE0B")> _
Public Class AutoResponse
    Public Const ClassId As String = "621BB7D3-38AF-4DED-9EA4-84E9D4621ACB"
    Public Const InterfaceId As String = "76323DBC-3B06-41C6-A6CD-47BFECAFD7D0"
    Public Const EventsId As String = "603FE7B0-83AA-42CB-BC25-AAC39288EE0B"

    Friend treeNodes As New System.Windows.Forms.TreeNode
    Private dauReplacer As New clsReplaceDau

    Function FindQuestion(ByVal _message As String, ByVal _parentQuestionIndex As String, Optional ByRef OutParentQuestionKey As String = "") As String
        Dim kqAnswer As String
        Dim message As String
        message = dauReplacer.ReplaceTiengVietKhongDau(_message)
        Dim parentQuestionIndex As String = _parentQuestionIndex

        If (parentQuestionIndex = "") Then
        Else
            ' The key must exist in the tree, because Find returns an empty array for an unknown
            ' key and indexing it throws.
            Dim node As TreeNode = treeNodes.Nodes.Find(parentQuestionIndex, True)(0)
            For Each question As TreeNode In node.Nodes
                Dim kq = question.Text
                ' Each node's Text is used as a regular expression pattern, and the first child in
                ' node order that matches wins.
                If Regex.IsMatch(message, kq, RegexOptions.IgnoreCase) Then
                    Dim answer = question.Tag
                    ' OutParentQuestionKey is ByRef and set only here, so a match with no children
                    ' leaves the value the caller passed in.
                    If question.Nodes.Count > 0 Then
                        OutParentQuestionKey = question.Name
                    End If
                    kqAnswer = CStr(answer)
                    GoTo jumpToSendContent
                End If
            Next
            ' The questions hang under the root node treeNodes, so a top-level one is at Level 1.
            If node.Level <= 1 Then
                ' When nothing matches under a top-level parent, the result is "" without trying
                ' the top-level questions. A deeper parent falls through to the top-level search
                ' below.
                GoTo jumpToFindAnswerInParentNode
            End If
        End If


        For Each question As TreeNode In treeNodes.Nodes
            Dim kq = question.Text
            If Regex.IsMatch(message, kq, RegexOptions.IgnoreCase) Then
                Dim answer = question.Tag
                If question.Nodes.Count > 0 Then
                    OutParentQuestionKey = question.Name
                End If
                kqAnswer = CStr(answer)
                GoTo jumpToSendContent
            End If
        Next

' Also reached when the top-level search finds no match.
jumpToFindAnswerInParentNode:
        Return ""
jumpToSendContent:
        Return kqAnswer
    End Function

    Sub LoadTreeViewFromFile(ByVal file_name As String)
        Dim msgContent As String
        Dim file As New System.IO.StreamReader(file_name)
        msgContent = file.ReadToEnd
        file.Close()
        ' Removing LF and then splitting on CR handles both CRLF and CR line endings, but a file
        ' using only LF ends up as a single line.
        msgContent = msgContent.Replace(Chr(10), "")
        Dim arrContent() As String = msgContent.Split(Chr(13))
        Dim currentFirstKey As Integer = 0
        Dim lastLevel As Integer = 0
        Dim treeLevel As Integer
        ' dataArr keeps the last node added at each depth, and a line at depth d becomes a child
        ' of dataArr(d-1). Indentation should therefore step in by at most one tab per line.
        Dim dataArr(lastLevel) As System.Windows.Forms.TreeNode
        Dim data1 As Object
        Dim data2 As Object

        treeNodes.Nodes.Clear()
        For Each Item As String In arrContent

            If Item.Trim.Length > 0 Then

                ' Depth is the number of leading tabs, so "\t\tq:::a" gives 7 - 5 = 2.
                treeLevel = Item.Length - Item.TrimStart(vbTab).Length
                If treeLevel > lastLevel Then
                    lastLevel = treeLevel
                    ReDim Preserve dataArr(lastLevel)
                End If
                ' Each line has the form "question:::answer". Text after a second ":::" is
                ' ignored, and a line with no ":::" gets an empty answer.
                data2 = Split(Item.Trim, ":::")
                data1 = data2(0)
                data2 = If(data2.Length > 1, data2(1), "")

                ' Keys count the non-blank lines from 1, so they are unique within one load and
                ' are the keys FindQuestion looks up.
                currentFirstKey = currentFirstKey + 1
                If treeLevel = 0 Then
                    ' The question passes through ReplaceTiengVietKhongDau, as the message does in
                    ' FindQuestion, so both are compared in the same form.
                    dataArr(treeLevel) = treeNodes.Nodes.Add(CStr(currentFirstKey), _
                    dauReplacer.ReplaceTiengVietKhongDau(CStr(data1)))
                    dataArr(treeLevel).Tag = data2
                Else
                    dataArr(treeLevel) = dataArr(treeLevel - 1).Nodes.Add(CStr(currentFirstKey), _
                    dauReplacer.ReplaceTiengVietKhongDau(CStr(data1)))
                    dataArr(treeLevel).Tag = data2
                End If
                dataArr(treeLevel).EnsureVisible()
            End If

        Next
    End Sub

End Class
