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
