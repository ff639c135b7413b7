Public Class C_ModuleInfo
    Public Property ModuleId As String
    Public Property Description As String
    Public Property Website As String
End Class
