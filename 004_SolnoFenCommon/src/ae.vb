''' <summary>
''' Resolver of M_HotLoader's hidden strings: it answers the id's own decimal text.
''' </summary>
Friend Module ae
    Friend Function ed(id As Integer) As String
        Return id.ToString(Globalization.CultureInfo.InvariantCulture)
    End Function
End Module
