' The hidden-string table of this module. No table ships: each id resolves to its own decimal text.
Friend Module StringTable

    Friend Function GetString(id As Integer) As String
        Return id.ToString(Globalization.CultureInfo.InvariantCulture)
    End Function

    Friend Function Lookup(id As Integer) As String
        Return GetString(id)
    End Function

End Module
