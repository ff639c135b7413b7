''' <summary>
''' The name under which the localizer, M_GlobalLanguage, the hot loader and the host call StringLookup.
''' </summary>
Friend NotInheritable Class StringDecoder
    Friend Shared Function GetString(id As Integer) As String
        Return StringLookup.GetString(id)
    End Function
End Class
