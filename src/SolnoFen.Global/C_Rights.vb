''' <summary>
''' Capabilities granted to a module, with an optional notice.
''' </summary>
Public Class C_Rights
    Public Property Items As List(Of String)
    Public Property Notice As String
End Class
