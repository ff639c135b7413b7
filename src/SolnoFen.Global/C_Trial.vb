Public Class C_Trial
    Public Property Active As Boolean
    Public Property DaysLeft As Integer
End Class
