Public Class C_Plan
    Public Property Label As String
    Public Property Until As Date?
    Public Property Support As Date?
    Public Property Offline As Boolean
End Class
