Imports SolnoFen.Global

''' <summary>
''' One module's entry in the relay response. The wire names equal the property names.
''' </summary>
Friend Class C_ModRelay
    Public Property State As String
    Public Property PlanLabel As String
    Public Property GoodUntil As Date?
    Public Property SupportUntil As Date?
    Public Property TrialDays As Integer
    Public Property IsFree As Boolean
    Public Property Reason As String
    Public Property KeyReason As String
    Public Property Capabilities As List(Of String)
    Public Property Notice As String
    Public Property Candidates As List(Of C_LicenseCandidate)
    Public Property LatestRev As String
    Public Property MinRev As String
    Public Property HasUpdate As Boolean
    Public Property FetchToken As String
    Public Property KeyAlsoUnlocks As List(Of String)
    Public Property KeyBelongsTo As List(Of String)
End Class
