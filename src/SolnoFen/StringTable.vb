Imports System.Globalization

''' <summary>
''' The host's hidden-string resolver. The table itself is not part of the sources, so each id
''' resolves to its own decimal text.
''' </summary>
Friend Module StringTable

    Friend Function GetString(id As Integer) As String
        Return id.ToString(CultureInfo.InvariantCulture)
    End Function

    Friend Function [Get](id As Integer) As String
        Return GetString(id)
    End Function

End Module
