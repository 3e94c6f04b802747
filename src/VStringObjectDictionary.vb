' Wraps a Dictionary(Of String, Object) for COM callers, and every member works on the shared
' myDictionary.
Imports System.Runtime.InteropServices

<Microsoft.VisualBasic.ComClass("B48AC6F0-ADBA-44de-9CEC-298F187E8762", "5BE65DCD-F6A2-4d51-A218-B80F9EDF6617", "94B138F4-0A38-40b4-8F95-DCC92D9273CA")> _
Public Class VStringObjectDictionary
    Public Const ClassId As String = "B48AC6F0-ADBA-44de-9CEC-298F187E8762"
    Public Const InterfaceId As String = "5BE65DCD-F6A2-4d51-A218-B80F9EDF6617"
    Public Const EventsId As String = "94B138F4-0A38-40b4-8F95-DCC92D9273CA"

    Public myDictionary As Dictionary(Of String, Object)
    Public Sub New()
        myDictionary = New Dictionary(Of String, Object)
    End Sub


    Public Property ItemValue(ByVal Key As String) As Object
        Get
            ' Reading a key that isn't present throws KeyNotFoundException, while setting one adds
            ' it or replaces its value.
            Return myDictionary.Item(Key)
        End Get
        Set(ByVal value As Object)
            myDictionary.Item(Key) = value
        End Set
    End Property


    Public Sub AddItem(ByVal Key As String, ByVal Value As Object)
        ' Unlike the ItemValue setter, this throws ArgumentException when the key already exists.
        myDictionary.Add(Key, Value)
    End Sub

    Public Function RemoveItem(ByVal Key As String) As Boolean
        Return myDictionary.Remove(Key)
    End Function

    Public Function ContainKey(ByVal Key As String) As Boolean
        Return (myDictionary.ContainsKey(Key))
    End Function

    Public Sub Clear()
        myDictionary.Clear()
    End Sub

    Public Function Count()
        Return myDictionary.Count
    End Function
End Class
