''' <summary>
''' One module of the catalogue, and the version chosen for install.
''' </summary>
Public Class C_CatalogItem
    Public Property ModuleId As String
    Public Property Title As String
    Public Property Description As String
    Public Property Runtime As String
    Public Property LatestRev As String
    Public Property BuiltAt As String
    Public Property SelectedVersion As String
    Public Property IconUrl As String
    Public Property AvailableVersions As List(Of String)
End Class
