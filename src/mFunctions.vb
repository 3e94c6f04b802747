''' <summary>
''' Reads one registry value, returning the caller's default whenever nothing is found.
''' </summary>
Module mFunctions

    Public Function ReadRegistry(ByVal Key As String, ByVal ValueName As String, ByVal DefaultValue As Object) As Object
        Dim Setting As Object = My.Computer.Registry.GetValue(Key, ValueName, DefaultValue)

        ' GetValue yields Nothing, not the default, when the key itself does not exist.
        If Setting Is Nothing Then
            Return DefaultValue
        End If

        Return Setting
    End Function

End Module
