Imports SolnoFen.Global

''' <summary>
''' Last credible relay response sealed to the seat, with an in-memory copy.
''' Provides the bounded local trust window for transient failure.
''' </summary>
Friend Class C_Store

    Private ReadOnly m_pack As C_Pack
    Private ReadOnly m_device As C_Device
    ''' <summary>
    ''' Last response saved or recalled by this store.
    ''' </summary>
    Private m_cached As C_RelayResponse = Nothing
    Private ReadOnly m_stateFileName As String

    ''' <summary>
    ''' An empty or missing stateFileName falls back to "relay.state".
    ''' </summary>
    Friend Sub New(pack As C_Pack, device As C_Device,
                    Optional stateFileName As String = "relay.state")
        m_pack = pack
        m_device = device
        m_stateFileName = If(LorlatoLib.f_empty(stateFileName), "relay.state", stateFileName)
    End Sub

    ''' <summary>
    ''' Persist a freshly granted response, sealed under this seat's key and
    ''' bound to its identity, and keep it in memory.
    ''' </summary>
    Friend Function f_save(response As C_RelayResponse) As Boolean
        ' Any missing piece returns False without touching the in-memory copy.
        Try
            If response Is Nothing Then Return False
            Dim deviceId As String = m_device.f_id()
            If LorlatoLib.f_empty(deviceId) Then Return False
            Dim serial As String = LorlatoLib.f_json(response)
            If LorlatoLib.f_empty(serial) Then Return False
            If Not M_StateEnvelope.f_packAndWrite(serial, f_path(), deviceId, m_pack) Then Return False
            ' The memory copy changes only after the sealed write succeeds, so a failed write
            ' leaves the previous response in place.
            m_cached = response
            Return True

        Catch ex As Exception
            LorlatoLib.s_log(E_Level.Warn, $"Relay Store - failed to save {ex.Message}")
            Return False
        End Try
    End Function

    ''' <summary>
    ''' Recall the last valid relay response, from memory or the sealed state
    ''' file. Returns Nothing when none exists or the existing one has drifted
    ''' past the trust window. A rolled-back seal is purged.
    ''' </summary>
    Friend Function f_recall() As C_RelayResponse
        Try
            ' Expiry is rechecked on every call; an expired memory copy falls through to reading
            ' the sealed file.
            If m_cached IsNot Nothing AndAlso Not f_expired(m_cached) Then Return m_cached
            Dim deviceId As String = m_device.f_id()
            If LorlatoLib.f_empty(deviceId) Then Return Nothing
            Dim result = M_StateEnvelope.f_readVerified(Function() LorlatoLib.f_read_b(f_path()), IO.Path.GetFileName(f_path()), deviceId, m_pack)
            If result Is Nothing Then Return Nothing
            Select Case result.Status
                Case M_StateEnvelope.E_Unpack.Missing
                    ' No seal exists for this seat.
                    Return Nothing

                Case M_StateEnvelope.E_Unpack.Rollback
                    ' An older seal was presented: revoke it.
                    LorlatoLib.s_log(E_Level.Error, "Relay Store - rolled-back state revoked")
                    ' The rolled-back file is purged so it is not offered again on the next
                    ' recall.
                    M_StateEnvelope.s_purge(f_path())
                    Return Nothing

                Case M_StateEnvelope.E_Unpack.Ok
                    Dim plain As String = result.Plain
                    If LorlatoLib.f_empty(plain) Then Return Nothing
                    Dim response As C_RelayResponse = LorlatoLib.f_parse(Of C_RelayResponse)(plain)
                    If response Is Nothing Then Return Nothing
                    ' The server moment is the trust anchor. A state that
                    ' drifted past the window is not trusted.
                    If f_expired(response) Then
                        LorlatoLib.s_log(E_Level.Trace, "Relay Store - state expired past grace window")
                        Return Nothing
                    End If
                    ' Only a parsed, unexpired response is cached.
                    m_cached = response
                    Return response

                Case Else
                    Return Nothing
            End Select

        Catch ex As Security.Cryptography.CryptographicException
            ' Undecryptable: remove the state file so the next run can start over.
            Try
                ' The delete runs under C_VaultLock, as in f_discard; any failure is swallowed and
                ' recall still returns Nothing.
                Using vault As New C_VaultLock
                    If IO.File.Exists(f_path()) Then IO.File.Delete(f_path())
                End Using
                LorlatoLib.s_log(E_Level.Debug, "Relay Store - undecryptable state revoked")
            Catch
            End Try
            Return Nothing

        Catch ex As Exception
            LorlatoLib.s_log(E_Level.Error, $"Relay Store - failed to recall {ex.Message}")
            Return Nothing
        End Try
    End Function

    ''' <summary>
    ''' Drop the in-memory response; the sealed state file is kept.
    ''' </summary>
    Friend Sub f_invalidate()
        m_cached = Nothing
    End Sub

    ''' <summary>
    ''' Revoke the cached response outright: delete the sealed state file and
    ''' drop the in-memory copy.
    ''' </summary>
    Friend Sub f_discard()
        Try
            Dim path As String = f_path()
            ' The delete runs under the same C_VaultLock as the recall path.
            Using vault As New C_VaultLock
                If IO.File.Exists(path) Then IO.File.Delete(path)
            End Using
            ' If the delete throws, the in-memory response is kept.
            m_cached = Nothing
        Catch ex As Exception
            LorlatoLib.s_log(E_Level.Warn, $"Relay Store - could not delete state {ex.Message}")
        End Try
    End Sub

    ''' <summary>
    ''' Project a single named value out of the current relay response.
    ''' Returns Nothing for an unknown key or when no trusted response exists.
    ''' </summary>
    Friend Function f_setting(key As String) As String
        Try
            ' Every call goes through f_recall, so once the window passes every key yields
            ' Nothing.
            Dim response As C_RelayResponse = f_recall()
            If response Is Nothing OrElse LorlatoLib.f_empty(key) Then Return Nothing

            ' Only these names are exposed. Modules, Notices, RevokedCerts, MarkerA, MarkerB,
            ' RelayCheck and Framework return Nothing.
            Select Case key
                Case NameOf(C_RelayResponse.Cache_Hours) : Return response.Cache_Hours.ToString
                Case NameOf(C_RelayResponse.Pulse_Minutes) : Return response.Pulse_Minutes.ToString
                Case NameOf(C_RelayResponse.AutoLink) : Return response.AutoLink.ToString()
                Case NameOf(C_RelayResponse.Grace_Days) : Return response.Grace_Days.ToString()
                Case NameOf(C_RelayResponse.Grace_MaxLoads) : Return response.Grace_MaxLoads.ToString()
                Case NameOf(C_RelayResponse.SwitchesLeft) : Return response.SwitchesLeft.ToString()
                Case NameOf(C_RelayResponse.SwitchReset) : Return LorlatoLib.f_iso(response.SwitchReset)
                Case NameOf(C_RelayResponse.ListRev) : Return response.ListRev
                Case NameOf(C_RelayResponse.RelayToken) : Return response.RelayToken
                Case Else : Return Nothing
            End Select

        Catch ex As Exception
            LorlatoLib.s_log(E_Level.Warn, $"Relay Store - could not read setting {ex.Message}")
            Return Nothing
        End Try
    End Function

    ''' <summary>
    ''' Where this store writes.
    ''' </summary>
    Private Function f_path() As String
        Return IO.Path.Combine(LorlatoLib.f_statePath(), m_stateFileName)
    End Function

    ''' <summary>
    ''' Grace window is the configured Grace_Days, or the 6-day default when
    ''' the wire omitted it (or sent zero/negative). Trust extends only from
    ''' the relay-signed moment.
    ''' </summary>
    Private Shared Function f_expired(value As C_RelayResponse) As Boolean
        ' Example: Grace_Days 0 gives 6 days (144 hours), and Grace_Days 3 gives 72 hours.
        Dim grace As Integer = If(value.Grace_Days > 0, value.Grace_Days, 6)
        If grace <= 0 Then grace = 6
        ' The window is passed in hours, so the day count is multiplied by 24.
        Return LorlatoLib.f_expired(value.ServerMoment.ToUniversalTime(), grace * 24)
    End Function

End Class
