''' <summary>
''' The name under which M_HotLoader calls StringLookup.
''' </summary>
Friend Module ae
    Friend Function ed(id As Integer) As String
        Return StringLookup.eh(id)
    End Function
End Module
