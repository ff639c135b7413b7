Imports System.Net.Http
Imports System.Text
Imports SolnoFen.Global

''' <summary>
''' Transport to the relay. Its base address is a setting: the environment variable
''' SOLNOFEN_RELAY_URL (for example http://127.0.0.1:5080). Unset, the relay is unreachable.
''' </summary>
Friend Class C_Courier

    Friend Const Relay_Setting As String = "SOLNOFEN_RELAY_URL"

    Private ReadOnly m_pack As C_Pack

    Friend Sub New(pack As C_Pack)
        m_pack = pack
    End Sub

    ''' <summary>
    ''' Posts the body as JSON to base + path and returns the answer's bytes; Nothing when the
    ''' relay cannot be reached within ProductInfo.D_Timeout.
    ''' </summary>
    Friend Function f_send(path As String, body As Dictionary(Of String, String)) As Byte()
        Try
            Dim baseUrl As String = Environment.GetEnvironmentVariable(Relay_Setting)
            If f_empty(baseUrl) OrElse f_empty(path) Then Return Nothing
            Dim url As String = baseUrl.TrimEnd("/"c) & "/" & path.TrimStart("/"c)
            Using client As New HttpClient() With {.Timeout = TimeSpan.FromMilliseconds(ProductInfo.D_Timeout)},
                  content As New StringContent(f_json(If(body, New Dictionary(Of String, String))), Encoding.UTF8, "application/json"),
                  resp As HttpResponseMessage = client.PostAsync(url, content).GetAwaiter().GetResult()
                Return resp.Content.ReadAsByteArrayAsync().GetAwaiter().GetResult()
            End Using
        Catch ex As Exception
            s_log(E_Level.Warn, $"Courier: relay unreachable {ex.Message}")
            Return Nothing
        End Try
    End Function

End Class
