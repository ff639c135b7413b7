''' <summary>
''' One module's licence view, handed from the host to the module.
''' </summary>
Public Class C_Access
    Public Property ModuleId As String
    Public Property State As E_Access
    Public Property Plan As C_Plan
    Public Property Trial As C_Trial
    Public Property Rights As C_Rights
    Public Property Reason As String
    Public Property KeyReason As String
    Public Property Candidates As List(Of C_LicenseCandidate)
End Class
