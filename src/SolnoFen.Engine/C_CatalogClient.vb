Imports System.Text
Imports SolnoFen.Global

''' <summary>
''' The relay's module catalogue, and where each package of it is downloaded.
''' </summary>
Friend Class C_CatalogClient

    Private ReadOnly m_courier As C_Courier

    Friend Sub New(courier As C_Courier)
        m_courier = courier
    End Sub

    ''' <summary>
    ''' Every module the relay offers; empty when the relay can't be reached.
    ''' </summary>
    Friend Function f_list() As List(Of C_CatalogItem)
        Dim raw As Byte() = m_courier.f_send("/catalog", New Dictionary(Of String, String))
        Dim items = If(raw Is Nothing, Nothing, f_parse(Of List(Of C_CatalogItem))(Encoding.UTF8.GetString(raw)))
        Return If(items, New List(Of C_CatalogItem))
    End Function

    ''' <summary>
    ''' URL, SHA-256 and version of a module's package (the latest when version is blank), for
    ''' C_Install.f_update.
    ''' </summary>
    Friend Function f_fetch(moduleId As String, runtime As String, version As String) As C_FetchResponse
        Dim raw As Byte() = m_courier.f_send("/fetch", New Dictionary(Of String, String) From {
            {"moduleId", moduleId}, {"runtime", runtime}, {"version", version}})
        Dim fetch = If(raw Is Nothing, Nothing, f_parse(Of C_FetchResponse)(Encoding.UTF8.GetString(raw)))
        Return If(fetch, New C_FetchResponse With {.Ok = False, .Reason = "Could not reach the relay."})
    End Function

    ''' <summary>
    ''' Downloads and installs the chosen version of a catalogue item (its latest when none is chosen):
    ''' blank when installed, else why not.
    ''' </summary>
    Friend Function f_install(item As C_CatalogItem, install As C_Install) As String
        Dim fetch As C_FetchResponse = f_fetch(item.ModuleId, item.Runtime, If(item.SelectedVersion, item.LatestRev))
        If Not fetch.Ok Then Return fetch.Reason
        Dim result As C_InstallResult = install.f_update(item.ModuleId, item.Runtime, fetch.Version, fetch.Url, fetch.Sha256)
        Return If(result.Success, String.Empty, result.Reason)
    End Function

End Class

''' <summary>
''' Where a package is downloaded. The wire names equal the property names.
''' </summary>
Friend Class C_FetchResponse
    Public Property Ok As Boolean
    Public Property Reason As String
    Public Property Sha256 As String
    Public Property Url As String
    Public Property Version As String
End Class
