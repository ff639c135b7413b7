''' <summary>The hidden-string resolver: it returns the id's own decimal text, never the hidden text.</summary>
Friend Module StringResolver

    Friend Function Resolve(id As Integer) As String
        Return id.ToString(Globalization.CultureInfo.InvariantCulture)
    End Function

End Module
