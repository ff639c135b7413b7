Imports System.Text
Imports SolnoFen.Global

''' <summary>
''' Transport for the relay's per-module trial: "/t/s" starts a trial and
''' answers the remaining days in a signed, device-sealed ticket the client
''' verifies before believing.
''' </summary>
Friend Class C_TrialClient

    Private ReadOnly m_pack As C_Pack
    Private ReadOnly m_courier As C_Courier
    ' The signed envelope's fields, as in the offline licence wire.
    Private Const Body_Field As String = "d"
    Private Const Sig_Field As String = "s"

    Friend Sub New(pack As C_Pack, courier As C_Courier)
        m_pack = pack
        m_courier = courier
    End Sub

    ''' <summary>
    ''' Start or query the trial for one module on this seat. Fails closed:
    ''' anything short of a verified grant answers not-ok.
    ''' </summary>
    Friend Function f_start(deviceId As String, moduleId As String, contact As String) As C_TrialResult
        ' The result starts as a denial, so every early return and the catch report not-ok.
        Dim result As New C_TrialResult With {.ModuleId = moduleId, .Ok = False, .DaysLeft = 0, .Reason = "Trial denied."}
        Try
            If LorlatoLib.f_empty(deviceId) OrElse LorlatoLib.f_empty(moduleId) Then
                result.Reason = "Missing device or module identity."
                Return result
            End If

            Dim body As New Dictionary(Of String, String) From {
                {"licenseKey", M_Settings.f_get(moduleId).LicenseKey},
                {"deviceId", deviceId},
                {"moduleId", moduleId},
                {"ts", LorlatoLib.f_iso(LorlatoLib.f_now())} ' ISO string of the current time.
            }
            If Not LorlatoLib.f_empty(contact) Then body("contact") = contact.Trim()

            Dim raw As Byte() = m_courier.f_send("/t/s", body)
            If raw Is Nothing Then
                result.Reason = "Could not reach the validation relay."
                Return result
            End If

            ' Verify the signed envelope before opening it.
            Dim env = LorlatoLib.f_parse(Of Dictionary(Of String, String))(Encoding.UTF8.GetString(raw))
            ' The body and signature fields must both be present; otherwise the envelope is
            ' refused before any signature check.
            If env Is Nothing OrElse Not env.ContainsKey(Body_Field) OrElse Not env.ContainsKey(Sig_Field) Then
                result.Reason = "Relay trial envelope invalid."
                Return result
            End If
            ' The signature is checked over the body's Base64 text as UTF-8 bytes, before any
            ' decoding or unsealing.
            If Not m_pack.f_authentic(Encoding.UTF8.GetBytes(env(Body_Field)), env(Sig_Field)) Then
                LorlatoLib.s_log(E_Level.Error, $"Trial relay envelope signature mismatch for {moduleId}")
                result.Reason = "Relay trial not authentic."
                Return result
            End If

            ' Malformed Base64 throws here, and the catch turns that into a denial.
            Dim pack As Byte() = Convert.FromBase64String(env(Body_Field))
            Dim json As String = m_pack.f_open(pack, deviceId)
            ' An empty result from unsealing with this deviceId is treated as a denial.
            If LorlatoLib.f_empty(json) Then
                result.Reason = "Relay trial response could not be unsealed."
                Return result
            End If

            Dim reply = LorlatoLib.f_parse(Of C_TrialReply)(json)
            If reply Is Nothing Then
                result.Reason = "Relay trial response malformed."
                Return result
            End If

            ' Ok and DaysLeft are taken only from a reply that passed the signature check and
            ' unsealing.
            result.Ok = reply.Ok
            result.DaysLeft = reply.Days
            ' Example: an empty Reason with Ok True reports "Trial active." and with Ok False
            ' reports "Trial expired."
            result.Reason = If(LorlatoLib.f_empty(reply.Reason), If(reply.Ok, "Trial active.", "Trial expired."), reply.Reason)
            Return result

        Catch ex As Exception
            LorlatoLib.s_log(E_Level.Warn, $"Trial start failed for {moduleId} {ex.Message}")
            result.Reason = "Trial request failed."
            Return result
        End Try
    End Function

    Private NotInheritable Class C_TrialReply
        Public Property Ok As Boolean
        Public Property Days As Integer
        Public Property Reason As String
    End Class

End Class
