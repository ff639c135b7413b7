Imports System.Text.Json.Serialization
Imports SolnoFen.Global

''' <summary>
''' Whether the relay answered: consecutive failed checks and the last moment it answered, kept in
''' State\connectivity.json.
''' </summary>
Friend NotInheritable Class C_Connectivity

    Private Shared Function f_file() As String
        Return IO.Path.Combine(f_statePath(), "connectivity.json")
    End Function

    ''' <summary>The state kept; before the first check has written the file (the first start), a new one.</summary>
    Friend Shared Function f_read() As C_ConnectivityState
        Dim text As String = LorlatoLib.f_read(f_file())
        Return If(If(text Is Nothing, Nothing, f_parse(Of C_ConnectivityState)(text)), New C_ConnectivityState())
    End Function

    Friend Shared Sub f_recordCheck(online As Boolean)
        Using vl As New C_VaultLock()
            Dim state As C_ConnectivityState = f_read()
            If online Then
                state.ConsecutiveOffline = 0
                state.LastOnline = f_now()
            Else
                state.ConsecutiveOffline += 1
            End If
            f_write(f_file(), f_json(state))
        End Using
    End Sub

End Class

Friend Class C_ConnectivityState
    Public Property ConsecutiveOffline As Integer
    Public Property LastOnline As Date?
    ''' <summary>
    ''' Whole days since the relay last answered; Nothing when it never did.
    ''' </summary>
    <JsonIgnore> Public ReadOnly Property DaysSinceOnline As Integer?
        Get
            If LastOnline Is Nothing Then Return Nothing
            Return CInt(Math.Floor((f_now() - LastOnline.Value.ToUniversalTime()).TotalDays))
        End Get
    End Property
End Class
