Imports SolnoFen.Global

''' <summary>
''' The seat's last-resort licence record, sealed to the device in State\vault.state; the host
''' falls back to it when neither the relay nor the cached response answers.
''' </summary>
Friend Class C_Vault

    Private ReadOnly m_pack As C_Pack
    Private ReadOnly m_device As C_Device

    Friend Sub New(pack As C_Pack, device As C_Device)
        m_pack = pack
        m_device = device
    End Sub

    ''' <summary>
    ''' The sealed record, or Nothing when there is none or it does not verify.
    ''' </summary>
    Friend Function f_retrieve() As C_VaultRecord
        Try
            Dim path As String = IO.Path.Combine(LorlatoLib.f_statePath(), "vault.state")
            Dim result = M_StateEnvelope.f_readVerified(Function() LorlatoLib.f_read_b(path), "vault.state", m_device.f_id(), m_pack)
            If result Is Nothing OrElse result.Status <> M_StateEnvelope.E_Unpack.Ok Then Return Nothing
            Return LorlatoLib.f_parse(Of C_VaultRecord)(result.Plain)
        Catch ex As Exception
            LorlatoLib.s_log(E_Level.Warn, $"Vault - failed to retrieve {ex.Message}")
            Return Nothing
        End Try
    End Function

End Class

Friend Class C_VaultRecord
    Public Property ValidUntil As Date
End Class
