''' <summary>
''' Loads the auto-response file named by the first argument and answers each further argument
''' in turn, following the key that a question with follow-ups hands back.
''' </summary>
Module Program
    Sub Main(ByVal args() As String)
        Dim responder As New VListView.AutoResponse
        responder.LoadTreeViewFromFile(args(0))
        Dim key As String = ""
        For i As Integer = 1 To args.Length - 1
            Dim nextKey As String = ""
            Console.WriteLine(args(i) & " -> " & responder.FindQuestion(args(i), key, nextKey))
            key = nextKey
        Next
    End Sub
End Module
