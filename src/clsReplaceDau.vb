''' <summary>
''' Maps accented Vietnamese letters to their unaccented base letters and keeps their case. The
''' constructor expands each group string into one dictionary entry per character.
''' ReplaceTiengVietKhongDau then swaps characters one at a time through that table.
''' </summary>
Friend Class clsReplaceDau
    Friend dict As New Dictionary(Of Char, Char)
    Public Sub New()
        Dim dictGroup As New Dictionary(Of String, String)
        dictGroup.Add("ảáàãạẳăắằẵặẩâấầẫậ", "a")
        dictGroup.Add("ẢÁÀÃẠẲĂẮẰẴẶẨÂẤẦẪẬ", "A")
        dictGroup.Add("ẻéèẽẹểêếềễệ", "e")
        dictGroup.Add("ẺÉÈẼẸỂÊẾỀỄỆ", "E")
        dictGroup.Add("ỉíìĩị", "i")
        dictGroup.Add("ỈÍÌĨỊ", "I")
        dictGroup.Add("ỷýỳỹỵ", "y")
        dictGroup.Add("ỶÝỲỸỴ", "Y")
        dictGroup.Add("ỏóòõọởơớờỡợổôốồỗộ", "o")
        dictGroup.Add("ỎÓÒÕỌỞƠỚỜỠỢỔÔỐỒỖỘ", "O")
        dictGroup.Add("ủúùũụửưứừữự", "u")
        dictGroup.Add("ỦÚÙŨỤỬƯỨỪỮỰ", "U")
        dictGroup.Add("đ", "d")
        dictGroup.Add("Đ", "D")
        ' Each one-letter String value is converted to Char when added. A character listed in two
        ' groups would make Add throw ArgumentException.
        For Each kvp As Object In dictGroup
            For Each chVND As Char In kvp.Key
                dict.Add(chVND, kvp.Value)
            Next
        Next
    End Sub

    Public Function ReplaceTiengVietKhongDau(strInput As String) As String
        If strInput.Length = 0 Then
            Return ""
        End If

        Dim result As New System.Text.StringBuilder
        ' For example, "Đường" gives "Duong". Characters not in the table, including separate
        ' combining marks, are copied unchanged.
        For i As Integer = 0 To strInput.Length - 1
            Dim ch = strInput(i)
            If dict.ContainsKey(ch) = True Then
                result.Append(dict.Item(ch))
            Else
                result.Append(ch)
            End If
        Next
        Return result.ToString
    End Function
End Class
