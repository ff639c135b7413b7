''' <summary>
''' Resolver of the hidden strings that this assembly compiles: it answers the id's own decimal
''' text.
''' </summary>
Friend Module StringLookup
    Friend Function GetString(id As Integer) As String
        Return id.ToString(Globalization.CultureInfo.InvariantCulture)
    End Function
End Module
