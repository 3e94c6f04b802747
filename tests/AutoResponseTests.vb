Imports System.Text

<Assembly: CollectionBehavior(DisableTestParallelization:=True)>

Public Class AutoResponseTests
    <Fact>
    Public Sub FindQuestionIgnoresAccentsAndFollowsTheKeyItHandsBack()
        Dim file As String = Path.GetTempFileName()
        IO.File.WriteAllText(file, "Xin chao:::Chào bạn" & vbCrLf &
                             "Giá bao nhiêu:::Bạn hỏi giá món nào?" & vbCrLf &
                             vbTab & "áo sơ mi:::Áo 100k" & vbCrLf &
                             vbTab & vbTab & "màu trắng:::Còn hàng" & vbCrLf &
                             vbTab & "quần:::Quần 200k" & vbCrLf &
                             "Cam on" & vbCrLf &
                             "Hen gap lai:::Hẹn gặp lại" & vbCrLf, Encoding.UTF8)
        Dim responder As New AutoResponse
        responder.LoadTreeViewFromFile(file)

        Assert.Equal("Chào bạn", responder.FindQuestion("XIN CHÀO anh", ""))
        Dim key As String = ""
        Assert.Equal("Bạn hỏi giá món nào?", responder.FindQuestion("gia bao nhieu vay", "", key))
        Assert.Equal("2", key)
        Assert.Equal("Quần 200k", responder.FindQuestion("cái QUAN", key))
        Dim shirtKey As String = ""
        Assert.Equal("Áo 100k", responder.FindQuestion("ao so mi", key, shirtKey))
        Assert.Equal("Còn hàng", responder.FindQuestion("mau trang", shirtKey))
        ' with no follow-up matching, a top-level question's key ends the search, a deeper one
        ' falls back to the top-level questions
        Assert.Equal("", responder.FindQuestion("xin chao", key))
        Assert.Equal("Chào bạn", responder.FindQuestion("xin chao", shirtKey))
        Assert.Equal("", responder.FindQuestion("tạm biệt", shirtKey))
        ' a line with no ":::" is a question with an empty answer, and loading goes on after it
        Assert.Equal("Hẹn gặp lại", responder.FindQuestion("hen gap lai", ""))
    End Sub
End Class
