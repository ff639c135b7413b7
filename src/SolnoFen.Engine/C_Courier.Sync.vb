Imports System.Text
Imports SolnoFen.Global

Partial Friend Class C_Courier

    ''' <summary>
    ''' Syncs this seat with the relay, signing in with licenseKey when one is given (else with the
    ''' keys the module settings hold). The relay's answer, once its signature is verified and it is
    ''' unsealed, is saved to the store and returned; Nothing when the relay can't be reached or the
    ''' answer isn't authentic. Every try is recorded in C_Connectivity.
    ''' </summary>
    Friend Function f_sync(device As C_Device, store As C_Store, Optional licenseKey As String = Nothing) As C_RelayResponse
        Try
            Dim deviceId As String = device.f_id()
            Dim keys As String = If(licenseKey, String.Join(",", M_Settings.f_moduleIds().Select(Function(id) M_Settings.f_get(id).LicenseKey).Where(Function(k) Not f_empty(k)).Distinct()))
            Dim body As New Dictionary(Of String, String) From {
                {"licenseKey", keys}, {"deviceId", deviceId}, {"ts", f_iso(f_now())}}
            Dim raw As Byte() = f_send(If(licenseKey Is Nothing, "/sync", "/signin"), body)
            C_Connectivity.f_recordCheck(raw IsNot Nothing)
            If raw Is Nothing Then Return Nothing
            Dim env = f_parse(Of Dictionary(Of String, String))(Encoding.UTF8.GetString(raw))
            If env Is Nothing OrElse Not env.ContainsKey("d") OrElse Not env.ContainsKey("s") OrElse
               Not m_pack.f_authentic(Encoding.UTF8.GetBytes(env("d")), env("s")) Then
                s_log(E_Level.Error, "Courier: relay answer not authentic")
                Return Nothing
            End If
            Dim response = f_parse(Of C_RelayResponse)(m_pack.f_open(Convert.FromBase64String(env("d")), deviceId))
            If response IsNot Nothing Then store.f_save(response)
            Return response
        Catch ex As Exception
            s_log(E_Level.Warn, $"Courier: sync failed {ex.Message}")
            Return Nothing
        End Try
    End Function

    ''' <summary>
    ''' Signs in with a licence key: Ok when the relay grants a module (active or trial).
    ''' </summary>
    Friend Function f_signIn(device As C_Device, store As C_Store, licenseKey As String) As E_SignInResult
        Dim response As C_RelayResponse = f_sync(device, store, If(licenseKey, String.Empty))
        If response Is Nothing Then
            Return If(C_Connectivity.f_read().ConsecutiveOffline > 0, E_SignInResult.Offline, E_SignInResult.Refused)
        End If
        Return If(f_grants(response), E_SignInResult.Ok, E_SignInResult.Refused)
    End Function

    ''' <summary>True when the relay's answer grants a module (active or trial).</summary>
    Friend Shared Function f_grants(response As C_RelayResponse) As Boolean
        Return response IsNot Nothing AndAlso response.Modules IsNot Nothing AndAlso
            response.Modules.Values.Any(Function(m) m IsNot Nothing AndAlso (m.State = "active" OrElse m.State = "trial"))
    End Function

End Class
