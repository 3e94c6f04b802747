' Wraps a List(Of String) for COM callers with add, insert, indexed access, removal and file save
' and load, all working on the one shared myList.
Option Explicit On
Option Infer Off

<Microsoft.VisualBasic.ComClass("D0D4DEA1-532C-45E0-A470-4E78DCA3C59E", "9E78AECB-D8E3-489F-978F-05258ED1A93F", "774DCD53-0DC2-4B4C-8BAB-1EF54162F96B")> Public Class VListString
    Public Const ClassId As String = "D0D4DEA1-532C-45E0-A470-4E78DCA3C59E"
    Public Const InterfaceId As String = "9E78AECB-D8E3-489F-978F-05258ED1A93F"
    Public Const EventsId As String = "774DCD53-0DC2-4B4C-8BAB-1EF54162F96B"

    Public myList As List(Of String)
    Public Sub New()
        myList = New List(Of String)
    End Sub
    ''' <summary>
    ''' This has no As clause, so it returns the Boolean as Object, and so does Count.
    ''' </summary>
    Public Function ContainsItem(ByVal item As String)
        Return myList.Contains(item)
    End Function
    Public Sub SaveListToFile(ByVal strPath As String)
        Dim content As New Text.StringBuilder()
        For Each item As String In myList
            content.AppendLine(item)
        Next
        ' Each item is written followed by a line break and the file is overwritten. An item that
        ' itself holds a line break comes back as several items after LoadListFromFile.
        IO.File.WriteAllText(strPath, content.ToString)
    End Sub
    Public Sub LoadListFromFile(ByVal strPath As String)
        ' A missing file leaves the current list untouched instead of clearing it.
        If IO.File.Exists(strPath) = True Then
            myList.Clear()
            Dim kqData = IO.File.ReadAllLines(strPath)
            For Each item As String In kqData
                myList.Add(item)
            Next
        End If
    End Sub

    Public Property ItemValue(ByVal Index As Integer) As String
        Get
            Return myList(Index)
        End Get
        Set(ByVal value As String)
            myList(Index) = value
        End Set
    End Property

    Public Sub InsertItem(ByVal index As Integer, ByVal Text As String)
        myList.Insert(index, Text)
    End Sub
    Public Sub AddItem(ByVal Text As String)
        myList.Add(Text)
    End Sub

    ''' <summary>
    ''' Removes only the first equal item and returns False if none matches, whereas RemoveItem
    ''' throws on an index out of range.
    ''' </summary>
    Public Function Remove(ByVal strText As String) As Boolean
        Return myList.Remove(strText)
    End Function

    Public Sub RemoveItem(ByVal Index As Integer)
        myList.RemoveAt(Index)
    End Sub

    Public Sub Clear()
        myList.Clear()
    End Sub

    Public Function Count()
        Return myList.Count
    End Function
End Class
