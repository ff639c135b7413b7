Imports System.Net.Sockets
Imports SolnoFen.Global

''' <summary>
''' Whether the relay (the setting C_Courier.Relay_Setting) takes a connection right now.
''' </summary>
Friend NotInheritable Class C_NetStatus

    Friend Shared Function f_isOnlineNow(timeoutMs As Integer) As Boolean
        Try
            Dim baseUrl As String = Environment.GetEnvironmentVariable(C_Courier.Relay_Setting)
            If f_empty(baseUrl) Then Return False
            Dim relay As New Uri(baseUrl)
            Using client As New TcpClient()
                Return client.ConnectAsync(relay.Host, relay.Port).Wait(timeoutMs) AndAlso client.Connected
            End Using
        Catch ex As Exception
            Return False
        End Try
    End Function

    ''' <summary>
    ''' Probes in the background and records the outcome in C_Connectivity.
    ''' </summary>
    Friend Shared Sub s_probeAsync(timeoutMs As Integer)
        Task.Run(Sub() C_Connectivity.f_recordCheck(f_isOnlineNow(timeoutMs)))
    End Sub

End Class
