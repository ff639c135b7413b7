''' <summary>
''' The name under which the localizer and M_GlobalLanguage call StringLookup.
''' </summary>
Friend NotInheritable Class StringDecoder
    Friend Shared Function eh(id As Integer) As String
        Return StringLookup.eh(id)
    End Function
End Class
