Public Class C_TrialResult
    Public Property ModuleId As String
    Public Property Ok As Boolean
    Public Property DaysLeft As Integer
    Public Property Reason As String
End Class
