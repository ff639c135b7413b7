''' <summary>
''' A package's signed _manifest.id: what it installs, and each file with its SHA-256 hex and
''' optional destination folder. The wire names equal the property names.
''' </summary>
Friend Class C_Manifest
    Public Property ModuleId As String
    Public Property Runtime As String
    Public Property Version As String
    Public Property BuiltAt As String
    Public Property Files As List(Of C_ManifestFile)
End Class

Friend Class C_ManifestFile
    Public Property Path As String
    Public Property Sha256 As String
    Public Property Dest As String
End Class
