''' <summary>
''' A licence key the relay offers for a module; the wire names equal the property names.
''' </summary>
Public Class C_LicenseCandidate
    Public Property Key As String
    Public Property PlanLabel As String
    Public Property State As String
    Public Property GoodUntil As Date?
End Class
