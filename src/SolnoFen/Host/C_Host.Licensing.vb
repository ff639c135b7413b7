' Establishes the add-in's license state at startup and keeps per-module license settings in step
' with keys that are shared between modules. VerifyLicenseOnStart tries a local certificate first
' through TryLoadPassport and BuildRelayFromCert. Failing that, it uses a cached relay response
' while the machine is repeatedly offline, then a live SyncWithRelay, then the cache, the vault
' record or built-in defaults. The outcome lands in the shared fields _relayResponse, _autoLink,
' _vaultRecord and _isBlocked, which other members read. The key helpers copy, move or strip
' license keys across module settings through M_Settings, and some then call RefreshModules so the
' new keys take effect.
Imports SolnoFen.[Global]
Imports SolnoFen.Engine

Namespace Host
Partial Public Class C_Host
    Implements Inventor.ApplicationAddInServer
    ''' <summary>
    ''' Supplies the id that VerifyLicenseOnStart checks; an empty id blocks the add-in outright.
    ''' </summary>
    Private _device As C_Device
    ''' <summary>
    ''' Cache of the last relay response, read both as a fallback response and as the source of the
    ''' certificate revocation list.
    ''' </summary>
    Private _store As C_Store
    ''' <summary>
    ''' Its record is fetched on every path that adopts a response, and its ValidUntil decides
    ''' blocking when no cached response exists.
    ''' </summary>
    Private _vault As C_Vault
    ''' <summary>
    ''' Copied from whichever relay response is adopted; the certificate path always forces it to
    ''' False.
    ''' </summary>
    Private _autoLink As Boolean
    ''' <summary>
    ''' Loads the local certificate, given the revocation list taken from the cached response.
    ''' </summary>
    Private _passport As C_Passport
    ''' <summary>
    ''' Set only by TryLoadPassport after a certificate loads successfully, together with
    ''' _certificateId.
    ''' </summary>
    Private _hasCertificate As Boolean
    Private _certificateId As String
    ''' <summary>
    ''' One-shot guard shared by CheckExpiryWarning and ShowNotice; it becomes True only once a
    ''' notice action has actually been resolved.
    ''' </summary>
    Private _expiryNoticeShown As Boolean
    ''' <summary>
    ''' RevokeLicenseKey pauses this watcher's events while it rewrites module settings.
    ''' </summary>
    Private _appWatcher As System.IO.FileSystemWatcher
    ''' <summary>
    ''' IsFingerprintValid compares against this value; while it is null or empty, no fingerprint
    ''' validates.
    ''' </summary>
    Private _lastRootPath As String
    ''' <summary>
    ''' Schedules a launch or shutdown for each module whose Enabled setting no longer matches
    ''' whether it was launched; one exception anywhere ends the whole pass.
    ''' </summary>
    Private Sub SyncModuleStates()
        Try
            If Not _modules Is Nothing AndAlso Not _broker Is Nothing Then
                '---------------------------------------------------------
                'ITERATE: All of our module identities
                Dim moduleIds = M_Settings.f_moduleIds()
                If Not moduleIds Is Nothing Then
                    For Each moduleId In moduleIds
                        ' A fresh object per module gives each scheduled UI call its own id and
                        ' flag, so a call that runs later cannot pick up values set by a later
                        ' iteration.
                        Dim deactivator As New ProductDeactivator With {._host = Me}
                        ' Empty ids and one reserved id are skipped, compared case-insensitively.
                        If Not Logger.IsEmpty(moduleId) AndAlso Not String.Equals(moduleId, StringTable.Get(-1473279869), StringComparison.OrdinalIgnoreCase) Then
                            Dim settings = M_Settings.f_get(moduleId)
                            If Not settings Is Nothing Then
                                Dim isEnabled = settings.Enabled
                                Dim wasLaunched As Boolean = False
                                ' A module missing from LaunchedModules counts as not launched;
                                ' for example, Enabled True with no entry counts as a change and
                                ' leads to a launch.
                                LaunchedModules.TryGetValue(moduleId, wasLaunched)
                                If isEnabled <> wasLaunched Then
                                    ' Disabling always proceeds, but enabling also needs the
                                    ' module's folder under the modules root, so an enabled module
                                    ' that is not installed is left alone.
                                    If Not isEnabled OrElse System.IO.Directory.Exists(IO.Path.Combine(Logger.GetModulesRoot(), moduleId)) Then
                                        Call Logger.Write(E_Level.Info, String.Format(StringTable.Get(-1473263446), moduleId, isEnabled, wasLaunched))
                                        '------------------------------------------------------
                                        'CALL: Apply the change at our main thread
                                        deactivator._productId = moduleId
                                        ' Carries the target state: True when the module should
                                        ' now run, False when it should stop.
                                        deactivator._forceFlag = isEnabled
                                        Call RunOnUiThread(AddressOf deactivator.DeactivateProduct)
                                    End If
                                End If
                            End If
                        End If
                    Next
                End If
            End If
        Catch ex As Exception
            ' The Try covers the whole loop, so modules after the failing one are not examined in
            ' this pass.
            Call Logger.Write(E_Level.Warning, String.Format(StringTable.Get(-1473263145), ex.Message))
        End Try
    End Sub
    ''' <summary>
    ''' Logs once if the days since the last successful online check reach the ProductInfo threshold
    ''' (the threshold itself counts); any error is ignored.
    ''' </summary>
    Private Sub WarnIfOffline()
        Try
            If Not _broker Is Nothing Then
                Dim state = C_Connectivity.f_read()
                ' A null connectivity state yields a null day count, which skips the warning.
                Dim daysOffline = state?.DaysSinceOnline
                If daysOffline.HasValue Then
                    If daysOffline.Value >= ProductInfo.D_OfflineNudge Then
                        ' In an instance method a VB Static local is kept per host instance, so
                        ' repeat calls on the same host never log a second time.
                        Static connectivityWarned As Boolean = False
                        If Not connectivityWarned Then
                            connectivityWarned = True
                            Call Logger.Write(E_Level.Info, String.Format(StringTable.Get(-1473263232), daysOffline.Value))
                        End If
                    End If
                End If
            End If
        Catch
        End Try
    End Sub
    ''' <summary>
    ''' Looks through the access map for the first plan ending one to six whole days from now and
    ''' hands that to ShowNotice.
    ''' </summary>
    Private Sub CheckExpiryWarning()
        Try
            If Not _expiryNoticeShown AndAlso Not _broker Is Nothing Then
                Dim accessMap = BuildAllAccess()
                If Not accessMap Is Nothing Then
                    For Each entry In accessMap
                        Dim access = entry.Value
                        If Not access Is Nothing AndAlso Not access.Plan Is Nothing Then
                            If access.Plan.Until.HasValue Then
                                ' The expiry is converted to UTC before subtracting, so local
                                ' time-zone offsets do not shift the count.
                                Dim remaining = access.Plan.Until.Value.ToUniversalTime() - Date.UtcNow
                                ' Floor counts only whole days: 5.9 days left gives 5 and is
                                ' shown, 6.99 gives 6 and is shown, 7.2 gives 7 and is skipped,
                                ' and 0.5 or any past date gives 0 or less and is skipped.
                                Dim daysLeft = CInt(Math.Floor(remaining.TotalDays))
                                If daysLeft > 0 AndAlso daysLeft <= 6 Then
                                    Call ShowNotice(String.Format(StringTable.Get(-1473263307), daysLeft, entry.Key))
                                    ' The loop stops after the first match even if ShowNotice
                                    ' could not resolve its action, so later entries wait for the
                                    ' next call.
                                    Exit For
                                End If
                            End If
                        End If
                    Next
                End If
            End If
        Catch
        End Try
    End Sub
    ''' <summary>
    ''' Shows the expiry notice by invoking an Action that the broker resolves by name; the message
    ''' argument is only logged.
    ''' </summary>
    Private Sub ShowNotice(ByVal e As String)
        Try
            If Not _expiryNoticeShown AndAlso Not _broker Is Nothing Then
                Dim showAction = TryCast(_broker.Resolve(StringTable.Get(-1473262882)), Action)
                If Not showAction Is Nothing Then
                    ' The flag is set before Invoke, so an action that throws still counts as
                    ' shown and is not retried; when no action resolves, the flag stays False and
                    ' a later call can try again.
                    _expiryNoticeShown = True
                    Call Logger.Write(E_Level.Info, String.Format(StringTable.Get(-1473262858), e))
                    '---------------------------------------------------------
                    'CALL: Show it
                    showAction.Invoke()
                End If
            End If
        Catch ex As Exception
            Call Logger.Write(E_Level.Error, String.Format(StringTable.Get(-1473262959), ex.Message))
        End Try
    End Sub
    ''' <summary>
    ''' Fallback response used when there is no cache, no sync and no vault record; its module map
    ''' compares ids case-insensitively.
    ''' </summary>
    Private Shared Function CreateDefaultRelay() As C_RelayResponse
        Return New C_RelayResponse With {
            .ServerMoment = Date.UtcNow,
            .Cache_Hours = 24,
            .Pulse_Minutes = 120,
            .AutoLink = False,
            .Grace_Days = 6,
            .Modules = New Dictionary(Of String, C_ModRelay)(StringComparer.OrdinalIgnoreCase),
            .Notices = New List(Of String)(),
            .RevokedCerts = New List(Of String)()
        }
    End Function
    ''' <summary>
    ''' Maps a state string to E_Access after a null-safe invariant lower-casing, so matching
    ''' ignores the input's case; any unmatched or empty value gives Unknown.
    ''' </summary>
    Private Shared Function ParseAccess(ByVal e As String) As E_Access
        Dim value = If(e, String.Empty).ToLowerInvariant()
        Select Case value
            Case StringTable.Get(-1473260561)
                Return E_Access.Blocked
            Case StringTable.Get(-1473258233), StringTable.Get(-1473258219)
                Return E_Access.Expired
            Case StringTable.Get(-1473262926), StringTable.Get(-1473263033)
                Return E_Access.Trial
            Case StringTable.Get(-1473263019), StringTable.Get(-1473258215)
                Return E_Access.Licensed
            Case Else
                Return E_Access.Unknown
        End Select
    End Function
    Public Sub ExecuteCommand(commandID As Integer) Implements Inventor.ApplicationAddInServer.ExecuteCommand
    End Sub
    ''' <summary>
    ''' The add-in exposes no automation object.
    ''' </summary>
    Public ReadOnly Property Automation As Object Implements Inventor.ApplicationAddInServer.Automation
        Get
            Return Nothing
        End Get
    End Property
    ''' <summary>
    ''' Runs the startup check in a fixed order: a local certificate, then a cached response while
    ''' offline, then a live sync, then the cache, the vault or defaults. Any unexpected exception
    ''' blocks the add-in.
    ''' </summary>
    Private Sub VerifyLicenseOnStart()
        '-------------------------------------------------------------------------
        'SEQUENCE: Resolve our cloud identity
        Try
            Dim context As New LicenseCheckContext With {
                ._host = Me,
                ._productId = _device.f_id()
            }
            ' Without a device id nothing else is attempted and the add-in is blocked.
            If Logger.IsEmpty(context._productId) Then
                Call Logger.Write(E_Level.Error, StringTable.Get(-1473262996))
                _isBlocked = True
            ElseIf TryLoadPassport(context._productId) Then
                '---------------------------------------------------------
                'SEQUENCE: Run it
                Call Task.Run(AddressOf context.UnloadProduct)
            Else
                '---------------------------------------------------------
                'SEQUENCE: If we failed to reach the server several times in a row
                'but were online within the last week, use the cached response.
                Try
                    Dim state = C_Connectivity.f_read()
                    ' The shortcut needs at least two failed checks in a row and an online check
                    ' less than seven days ago. For example, three failures with the last online
                    ' check four days ago uses the cache, while one failure, or seven days
                    ' offline, goes on to the live sync.
                    If Not state Is Nothing AndAlso state.ConsecutiveOffline >= 2 Then
                        Dim daysOffline = state.DaysSinceOnline
                        If daysOffline.HasValue AndAlso daysOffline.Value < 7 Then
                            Dim cached = _store.f_recall()
                            If Not cached Is Nothing Then
                                _relayResponse = cached
                                _autoLink = cached.AutoLink
                                _vaultRecord = _vault.f_retrieve()
                                Try
                                    ' Records this check as not online; its own Try keeps a
                                    ' recording failure from stopping use of the cache.
                                    Call C_Connectivity.f_recordCheck(False)
                                Catch
                                End Try
                                Call Logger.Write(E_Level.Info, String.Format(StringTable.Get(-1473263059), state.ConsecutiveOffline, daysOffline.Value))
                                ' Returning here skips SyncWithRelay entirely.
                                Exit Sub
                            End If
                        End If
                    End If
                Catch ex As Exception
                    Call Logger.Write(E_Level.Warning, String.Format(StringTable.Get(-1473262842), ex.Message))
                End Try
                '------------------------------------------------------------------------
                'SEQUENCE: Last ditch
                If SyncWithRelay(context._productId, 0) Then Exit Sub
                Call Logger.Write(E_Level.Warning, StringTable.Get(-1473262341))
                _relayResponse = _store.f_recall()
                If Not _relayResponse Is Nothing Then
                    _autoLink = _relayResponse.AutoLink
                    _vaultRecord = _vault.f_retrieve()
                Else
                    Call Logger.Write(E_Level.Warning, StringTable.Get(-1473262520))
                    _vaultRecord = _vault.f_retrieve()
                    ' With no cache and no vault record the defaults are adopted and the add-in
                    ' stays unblocked.
                    If _vaultRecord Is Nothing Then
                        Call Logger.Write(E_Level.Warning, StringTable.Get(-1473262571))
                        '--------------------------------------------------------
                        'SEQUENCE: Nothing doing
                        _relayResponse = CreateDefaultRelay()
                    ElseIf Logger.UtcNow() > _vaultRecord.ValidUntil.ToUniversalTime() Then
                        ' A vault record past its ValidUntil blocks the add-in; a record still in
                        ' date sets nothing further here.
                        Call Logger.Write(E_Level.Error, StringTable.Get(-1473262150))
                        _isBlocked = True
                    End If
                End If
            End If
        Catch ex As Exception
            Call Logger.Write(E_Level.Error, String.Format(StringTable.Get(-1473262331), ex.Message))
            _isBlocked = True
        End Try
    End Sub
    ''' <summary>
    ''' Returns True only when a local certificate loads and is adopted; False in every other case,
    ''' including exceptions, sends the caller on to the connectivity and sync path.
    ''' </summary>
    Private Function TryLoadPassport(ByVal e As String) As Boolean
        Try
            If Not C_Passport.f_exists() Then Return False
            '------------------------------------------------------------------------
            'LOGIC: Pick up any revocations we have
            Dim revokedCerts As List(Of String) = Nothing
            ' A failure to read the cache is ignored, and the certificate is then loaded with no
            ' revocation list.
            Try
                Dim cached = _store.f_recall()
                If Not cached Is Nothing Then revokedCerts = cached.RevokedCerts
            Catch
            End Try
            Dim passportResult = _passport.f_load(revokedCerts)
            If Not passportResult.Ok OrElse passportResult.Cert Is Nothing Then
                ' One particular failure reason is not logged; every other reason is logged as a
                ' warning.
                If passportResult.Reason <> StringTable.Get(-1473253311) Then
                    Call Logger.Write(E_Level.Warning, String.Format(StringTable.Get(-1473253293), passportResult.Reason))
                End If
                Return False
            End If
            '---------------------------------------------------------
            'COMPLY: What we have discovered. Create the proper
            'response and move on. No need to try for another sync.
            _relayResponse = BuildRelayFromCert(passportResult.Cert)
            _hasCertificate = True
            _certificateId = passportResult.Cert.CertId
            _autoLink = False
            ' The vault record is still fetched even though the response comes from the
            ' certificate.
            _vaultRecord = _vault.f_retrieve()
            ' The license key is only ever logged as a fixed mask, or as empty when the
            ' certificate has none.
            Call Logger.Write(E_Level.Info, String.Format(StringTable.Get(-1473252906), passportResult.Cert.CertId) &
                                            String.Format(StringTable.Get(-1473252943), If(Logger.IsEmpty(passportResult.Cert.LicenseKey), String.Empty, "****"), passportResult.Cert.ExpiresAt))
            ' The activation state is set to 1 atomically, so a reader on another thread sees
            ' either the old value or 1.
            Threading.Interlocked.Exchange(_activationState, 1)
            Return True
        Catch ex As Exception
            Call Logger.Write(E_Level.Error, String.Format(StringTable.Get(-1473253039), ex.Message))
            Return False
        End Try
    End Function
    ''' <summary>
    ''' Turns a certificate into a relay response with a zero pulse, zero switches and empty tokens.
    ''' Each listed module is given a licensed state that lasts until the certificate expires.
    ''' </summary>
    Private Function BuildRelayFromCert(ByVal e As C_PassportCert) As C_RelayResponse
        Dim relay As New C_RelayResponse With {
            .ServerMoment = Logger.UtcNow(),
            .Cache_Hours = 24,
            .Pulse_Minutes = 0,
            .AutoLink = False,
            .Grace_Days = 6,
            .Grace_MaxLoads = 30,
            .SwitchesLeft = 0,
            .SwitchReset = Logger.UtcNow(),
            .Modules = New Dictionary(Of String, C_ModRelay),
            .Notices = New List(Of String)(),
            .ListRev = String.Empty,
            .RevokedCerts = New List(Of String)(),
            .MarkerA = String.Empty,
            .MarkerB = String.Empty,
            .RelayCheck = String.Empty,
            .RelayToken = String.Empty
        }
        '-------------------------------------------------------------
        'SEQUENCE: Populate the modules now
        Try
            If Not e.Modules Is Nothing Then
                For Each passportModule In e.Modules
                    If Not passportModule Is Nothing AndAlso Not Logger.IsEmpty(passportModule.ModuleId) Then
                        ' Null entries and entries without an id are skipped, and a repeated id
                        ' overwrites the earlier entry through the indexer.
                        relay.Modules(passportModule.ModuleId) = New C_ModRelay() With {
                            .State = StringTable.Get(-1473258215),
                            .PlanLabel = StringTable.Get(-1473252677),
                            .GoodUntil = e.ExpiresAt,
                            .SupportUntil = e.ExpiresAt,
                            .TrialDays = 0,
                            .LatestRev = String.Empty,
                            .MinRev = String.Empty,
                            .HasUpdate = False,
                            .FetchToken = String.Empty,
                            .Capabilities = If(passportModule.Capabilities, New List(Of String)()),
                            .Notice = Nothing
                        }
                    End If
                Next
            End If
        Catch ex As Exception
            ' A failure part-way through the loop is logged, and the response is returned with the
            ' modules added so far.
            Call Logger.Write(E_Level.Error, String.Format(StringTable.Get(-1473252791), ex.Message))
        End Try
        Return relay
    End Function
    ''' <summary>
    ''' Moves a module's license key to the modules its relay entry says the key belongs to, then
    ''' clears it from the source. Returns True if any key moved.
    ''' </summary>
    Private Shared Function PropagateLicenseKeys(ByVal e As C_RelayResponse) As Boolean
        If e Is Nothing OrElse e.Modules Is Nothing Then Return False
        Dim changed As Boolean = False
        '------------------------------------------------------------------
        'ITERATE: Auth Modules
        For Each pair In e.Modules.ToList()
            Dim moduleId = pair.Key
            Dim relay = pair.Value
            If relay Is Nothing Then Continue For
            Dim belongsTo = relay.KeyBelongsTo
            If belongsTo Is Nothing OrElse belongsTo.Count = 0 Then Continue For
            Dim settings = M_Settings.f_get(moduleId)
            Dim licenseKey = If(settings.LicenseKey, String.Empty).Trim()
            If Logger.IsEmpty(licenseKey) Then Continue For
            ' If the key's owner list already names this module, the key is where it belongs and
            ' is left alone.
            If belongsTo.Contains(moduleId, StringComparer.OrdinalIgnoreCase) Then Continue For
            '------------------------------------------------------------------
            'ITERATE: We can have many Products connected
            Dim moved As New List(Of String)()
            For Each targetId In belongsTo
                ' Empty target ids and the source module itself are skipped.
                If Logger.IsEmpty(targetId) OrElse String.Equals(targetId, moduleId, StringComparison.OrdinalIgnoreCase) Then Continue For
                Try
                    '----------------------------------------------------------
                    'SEQUENCE: Sequence our slave, condition the data we need
                    Dim targetSettings = M_Settings.f_get(targetId)
                    If Not Logger.IsEmpty(If(targetSettings.LicenseKey, String.Empty).Trim()) Then
                        Dim targetRelay As C_ModRelay = Nothing
                        Call e.Modules.TryGetValue(targetId, targetRelay)
                        ' A target that already holds a key is spared only when its relay state is
                        ' the string that ParseAccess maps to Blocked; any other keyed target has
                        ' its key overwritten.
                        If Not targetRelay Is Nothing AndAlso String.Equals(targetRelay.State, StringTable.Get(-1473260561), StringComparison.OrdinalIgnoreCase) Then
                            Call Logger.Write(E_Level.Info, String.Format(StringTable.Get(-1473252750), targetId))
                            Continue For
                        End If
                    End If
                    '-----------------------------------------------------------
                    'SEQUENCE: Activate
                    targetSettings.LicenseKey = licenseKey
                    If targetSettings.SignedOut Then targetSettings.SignedOut = False
                    If targetSettings.TrialOverride Then targetSettings.TrialOverride = False
                    Call M_Settings.s_write(targetId, targetSettings)
                    Call moved.Add(targetId)
                Catch ex As Exception
                    Call Logger.Write(E_Level.Warning, String.Format(StringTable.Get(-1473252443), targetId, ex.Message))
                End Try
            Next
            ' The source key is cleared only after at least one target was written, so a fully
            ' failed move leaves the key where it was.
            If moved.Count > 0 Then
                changed = True
                Try
                    settings.LicenseKey = String.Empty
                    Call M_Settings.s_write(moduleId, settings)
                Catch ex As Exception
                    Call Logger.Write(E_Level.Warning, String.Format(StringTable.Get(-1473252524), moduleId, ex.Message))
                End Try
                Call Logger.Write(E_Level.Info, String.Format(StringTable.Get(-1473252607), moduleId, String.Join(StringTable.Get(-1473270001), moved)))
            End If
        Next
        Return changed
    End Function
    ''' <summary>
    ''' Copies module e's license key onto every module that GetKeyAlsoUnlocks lists for it, then
    ''' refreshes if anything changed. Returns the number of modules written, or 0 for an empty id,
    ''' key or list.
    ''' </summary>
    Friend Function ApplyLicenseToModules(ByVal e As String) As Integer
        Dim linkedCount = 0
        Try
            If Logger.IsEmpty(e) Then Return 0
            Dim licenseKey = If(M_Settings.f_get(e).LicenseKey, String.Empty).Trim()
            If Logger.IsEmpty(licenseKey) Then Return 0
            '--------------------------------------------------------------------------
            'ITERATE: Every module that the same key also unlocks
            Dim unlocks = GetKeyAlsoUnlocks(e)
            If unlocks Is Nothing OrElse unlocks.Count = 0 Then Return 0
            For Each targetId In unlocks
                If Logger.IsEmpty(targetId) OrElse String.Equals(targetId, e, StringComparison.OrdinalIgnoreCase) Then Continue For
                Try
                    '------------------------------------------------------------------------
                    'COMPLY: Enable Slave modules unless they already carry this key
                    Dim targetSettings = M_Settings.f_get(targetId)
                    ' A target is skipped only when it already carries the same key (ignoring case
                    ' and surrounding spaces), is not signed out, has no trial override and has no
                    ' pin to a different key. For example, the same key with SignedOut True is
                    ' rewritten and counted.
                    If String.Equals(If(targetSettings.LicenseKey, String.Empty).Trim(), licenseKey, StringComparison.OrdinalIgnoreCase) AndAlso Not targetSettings.SignedOut AndAlso Not targetSettings.TrialOverride Then
                        If Logger.IsEmpty(targetSettings.PinnedLicenseKey) OrElse String.Equals(targetSettings.PinnedLicenseKey, licenseKey, StringComparison.OrdinalIgnoreCase) Then Continue For
                    End If
                    targetSettings.LicenseKey = licenseKey
                    targetSettings.SignedOut = False
                    targetSettings.TrialOverride = False
                    ' A pin to a different key is cleared, so the target follows the new key from
                    ' now on.
                    If Not Logger.IsEmpty(targetSettings.PinnedLicenseKey) AndAlso Not String.Equals(targetSettings.PinnedLicenseKey, licenseKey, StringComparison.OrdinalIgnoreCase) Then
                        targetSettings.PinnedLicenseKey = String.Empty
                    End If
                    Call M_Settings.s_write(targetId, targetSettings)
                    linkedCount += 1
                Catch ex As Exception
                    Call Logger.Write(E_Level.Warning, String.Format(StringTable.Get(-1473252106), targetId, ex.Message))
                End Try
            Next
            '--------------------------------------------------------------------------
            'SEQUENCE: Did we add? Then reveal, which may or may not have any effect
            If linkedCount > 0 Then
                Call Logger.Write(E_Level.Info, String.Format(StringTable.Get(-1473252194), e, linkedCount))
                ' Refresh failures are ignored, and the count is still returned.
                Try
                    '-----------------------------------------------------------------
                    'SEQUENCE: We just linked modules to this key.
                    'Refresh to see if we can now run.
                    Call RefreshModules()
                Catch
                End Try
            End If
        Catch ex As Exception
            Call Logger.Write(E_Level.Error, String.Format(StringTable.Get(-1473252106), e, ex.Message))
        End Try
        Return linkedCount
    End Function
    ''' <summary>
    ''' Removes a key from every module holding it and marks those modules signed out. Because of
    ''' that flag LinkKeyedModules will not give them the key back, though ApplyLicenseToModules
    ''' clears it.
    ''' </summary>
    Friend Function RevokeLicenseKey(ByVal e As String) As Integer
        If Logger.IsEmpty(e) Then Return 0
        '-----------------------------------------------------------------------
        'MUTE: Suppress the signout from our watcher so that there is no infinite
        'recursion.
        Dim revokedCount = 0
        Dim licenseKey = e.Trim()
        ' A local copy ensures that the same watcher that was paused is resumed, even if the field
        ' changes in the meantime.
        Dim watcher = _appWatcher
        Dim wasRaising = Not watcher Is Nothing AndAlso watcher.EnableRaisingEvents
        Try
            If wasRaising Then watcher.EnableRaisingEvents = False
            For Each moduleId In M_Settings.f_moduleIds()
                Try
                    Dim settings = M_Settings.f_get(moduleId)
                    ' Matching trims the key and ignores case; the pin and trial override are
                    ' cleared too, so nothing holds the old key.
                    If String.Equals(If(settings.LicenseKey, String.Empty).Trim(), licenseKey, StringComparison.OrdinalIgnoreCase) Then
                        settings.LicenseKey = String.Empty
                        settings.PinnedLicenseKey = String.Empty
                        settings.SignedOut = True
                        settings.TrialOverride = False
                        Call M_Settings.s_write(moduleId, settings)
                        revokedCount += 1
                    End If
                Catch ex As Exception
                    Call Logger.Write(E_Level.Warning, String.Format(StringTable.Get(-1473251895), moduleId, ex.Message))
                End Try
            Next
        Catch ex As Exception
            Call Logger.Write(E_Level.Error, String.Format(StringTable.Get(-1473251853), ex.Message))
        Finally
            ' Events resume only if they were on before, and this happens before RefreshModules
            ' runs below.
            If wasRaising AndAlso Not watcher Is Nothing Then
                Try
                    watcher.EnableRaisingEvents = True
                Catch
                End Try
            End If
        End Try
        ' The count includes modules written before any failure that ended the loop.
        If revokedCount > 0 Then
            Call Logger.Write(E_Level.Info, String.Format(StringTable.Get(-1473251944), revokedCount))
            '----------------------------------------------------------------
            'SEQUENCE: Now lets try to wire up everything again
            Try
                Call RefreshModules()
            Catch
            End Try
        End If
        Return revokedCount
    End Function
    ''' <summary>
    ''' Fills the key of a module into each module it also unlocks, but only into targets that are
    ''' not signed out and have no key of their own. Unlike PropagateLicenseKeys, the source keeps
    ''' its key.
    ''' </summary>
    Private Shared Sub LinkKeyedModules(ByVal e As C_RelayResponse)
        If e Is Nothing OrElse e.Modules Is Nothing Then Return
        '---------------------------------------------------------------------------
        'ITERATE: We can have many Products connected as they use the same key
        For Each pair In e.Modules.ToList()
            Dim moduleId = pair.Key
            Dim relay = pair.Value
            If relay Is Nothing Then Continue For
            Dim unlocks = relay.KeyAlsoUnlocks
            If unlocks Is Nothing OrElse unlocks.Count = 0 Then Continue For
            Dim licenseKey = If(M_Settings.f_get(moduleId).LicenseKey, String.Empty).Trim()
            If Logger.IsEmpty(licenseKey) Then Continue For
            Dim linked As New List(Of String)()
            For Each targetId In unlocks
                If Logger.IsEmpty(targetId) OrElse String.Equals(targetId, moduleId, StringComparison.OrdinalIgnoreCase) Then Continue For
                Try
                    '----------------------------------------------------------
                    'SEQUENCE: Sequence our slave, condition the data we need
                    Dim targetSettings = M_Settings.f_get(targetId)
                    ' Signed-out targets, such as those from RevokeLicenseKey, and targets that
                    ' already have any key are left untouched.
                    If targetSettings.SignedOut Then Continue For
                    If Not Logger.IsEmpty(If(targetSettings.LicenseKey, String.Empty).Trim()) Then Continue For
                    '-----------------------------------------------------------
                    'SEQUENCE: Activate
                    targetSettings.LicenseKey = licenseKey
                    If targetSettings.SignedOut Then targetSettings.SignedOut = False
                    If targetSettings.TrialOverride Then targetSettings.TrialOverride = False
                    Call M_Settings.s_write(targetId, targetSettings)
                    Call linked.Add(targetId)
                Catch ex As Exception
                    Call Logger.Write(E_Level.Warning, String.Format(StringTable.Get(-1473251627), targetId, ex.Message))
                End Try
            Next
            If linked.Count > 0 Then
                Call Logger.Write(E_Level.Info, String.Format(StringTable.Get(-1473251585), moduleId, String.Join(StringTable.Get(-1473270001), linked)))
            End If
        Next
    End Sub
    ''' <summary>
    ''' Joins three named entries with a separator, using empty text for any that are missing; with
    ''' only the first two present, the result ends with the separator.
    ''' </summary>
    Private Shared Function JoinFingerprintParts(ByVal e As Dictionary(Of String, String)) As String
        If e Is Nothing Then Return String.Empty
        '--------------------------------------------------------------------------
        'NOTE: Extract the only relevant bits
        Dim part1 = If(e.ContainsKey(StringTable.Get(-1473262292)), e(StringTable.Get(-1473262292)), String.Empty)
        Dim part2 = If(e.ContainsKey(StringTable.Get(-1473262288)), e(StringTable.Get(-1473262288)), String.Empty)
        Dim part3 = If(e.ContainsKey(StringTable.Get(-1473262277)), e(StringTable.Get(-1473262277)), String.Empty)
        Return part1 & StringTable.Get(-1473277095) & part2 & StringTable.Get(-1473277095) & part3
    End Function
    ''' <summary>
    ''' Builds the live fingerprint in the same three-part form and compares it exactly, case
    ''' included, with _lastRootPath; any exception counts as not valid.
    ''' </summary>
    Private Function IsFingerprintValid(ByVal e As String) As Boolean
        Try
            If String.IsNullOrEmpty(_lastRootPath) Then Return False
            Return String.Equals(GetFingerprintPart1() & StringTable.Get(-1473277095) & GetFingerprintPart2() & StringTable.Get(-1473277095) & GetFingerprintPart3(), _lastRootPath, StringComparison.Ordinal)
        Catch
            Return False
        End Try
    End Function
End Class
End Namespace
