''' <summary>
''' Exercises three collection wrappers through their public members. VListString is checked for
''' insertion and editing by index, removal by value and by index, case-sensitive lookup, and a save
''' and reload through a temporary file. VStringObjectDictionary overwrites through ItemValue but
''' throws on a repeated AddItem. VDictionaryOfObject keeps the first value on a repeated AddItem,
''' while SetItemValue overwrites or adds.
''' </summary>
Public Class CollectionsTests
    <Fact>
    Public Sub VListStringEditsItemsAndSavesThemToAFile()
        Dim list As New VListString
        list.AddItem("b")
        list.AddItem("d")
        list.InsertItem(0, "a")
        list.InsertItem(2, "c")
        ' After the two inserts the list is a, b, c, d, so index 3 holds d, which becomes e.
        list.ItemValue(3) = "e"
        list.AddItem("x")
        Assert.True(list.Remove("x"))
        Assert.False(list.Remove("x"))
        list.AddItem("y")
        list.RemoveItem(4)
        Assert.Equal(4, list.Count())
        Assert.True(list.ContainsItem("c"))
        Assert.False(list.ContainsItem("C"))

        Dim file As String = Path.GetTempFileName()
        list.SaveListToFile(file)
        Dim loaded As New VListString
        loaded.AddItem("old")
        ' Loading replaces the earlier "old" item rather than appending to it, so only the four
        ' saved items remain.
        loaded.LoadListFromFile(file)
        Assert.Equal(New String() {"a", "b", "c", "e"}, loaded.myList)
        ' A missing file leaves the list as it was and raises no exception.
        loaded.LoadListFromFile(file & ".missing")
        Assert.Equal(4, loaded.Count())
        loaded.Clear()
        Assert.Equal(0, loaded.Count())
    End Sub

    <Fact>
    Public Sub VStringObjectDictionaryAddsOverwritesAndRemoves()
        Dim dict As New VStringObjectDictionary
        dict.AddItem("a", 1)
        dict.ItemValue("a") = "one"
        dict.ItemValue("b") = 2
        Assert.Equal("one", dict.ItemValue("a"))
        Assert.Throws(Of ArgumentException)(Sub() dict.AddItem("a", 3))
        Assert.True(dict.ContainKey("b"))
        Assert.True(dict.RemoveItem("b"))
        Assert.False(dict.RemoveItem("b"))
        Assert.False(dict.ContainKey("b"))
        Assert.Equal(1, dict.Count())
        dict.Clear()
        Assert.Equal(0, dict.Count())
    End Sub

    <Fact>
    Public Sub VDictionaryOfObjectKeepsTheFirstValueOfARepeatedKey()
        Dim dict As New VDictionaryOfObject
        dict.AddItem(1, "first")
        dict.AddItem(1, "second")
        Assert.Equal("first", dict.ItemValue(1))
        dict.SetItemValue(1, "set")
        dict.SetItemValue(2, "new")
        Assert.Equal("set", dict.ItemValue(1))
        Assert.True(dict.ContainKey(2))
        Assert.False(dict.ContainKey(3))
    End Sub
End Class
