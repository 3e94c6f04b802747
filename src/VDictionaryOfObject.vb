''' <summary>
''' Wraps an integer-keyed dictionary of objects for COM clients, with reads, upserts, adds and key
''' checks all working on one public Dictionary.
''' </summary>
<ComClass(VDictionaryOfObject.ClassId, VDictionaryOfObject.InterfaceId, VDictionaryOfObject.EventsId)> _
Public Class VDictionaryOfObject

    '
    'VDictionary object class members
    '
    Public Const ClassId As String = "9A490341-6DBE-4ACA-9D3E-0CD3A2365ADB"
    Public Const InterfaceId As String = "35F6D3C2-213D-461E-851E-0FF2D266BD36"
    Public Const EventsId As String = "C80E602D-39C6-43D7-AABB-7197D31B8FC8"

    Public myDictionary As New Dictionary(Of Integer, Object)

    'Property ItemValue(key As Integer) 
    Public ReadOnly Property ItemValue(ByVal Key As Integer) As Object
        Get
            ' Throws KeyNotFoundException for an absent key, so check ContainKey first.
            Return myDictionary.Item(Key)
        End Get
    End Property

    Public Sub SetItemValue(key As Integer, value As Object)
        ' Adds a new key or overwrites an existing one.
        myDictionary(key) = value
    End Sub

    'Add
    Public Sub AddItem(ByVal Key As Integer, ByVal Value As Object)
        ' A duplicate key makes Add throw; the empty Catch discards it, keeping the original
        ' value.
        Try
            myDictionary.Add(Key, Value)
        Catch ex As Exception

        End Try
        
    End Sub

    ''' <summary>
    ''' With no declared return type, the Boolean returns as Object.
    ''' </summary>
    Public Function ContainKey(ByVal Key As Integer)
        Return myDictionary.ContainsKey(Key)
    End Function

End Class
