''' <summary>
''' Looks up strings by a key built at run time.
''' </summary>
Public Module ResourceHelper

    Public Function GetString(key As String) As String
        Return Resources.ResourceManager.GetString(key)
    End Function

End Module
