' Decides, for the host add-in, which modules run and where licensing data comes from at startup.
' ToggleModuleEnabled is the single path that launches or retires a module. It runs under a lock
' and compares the target state with LaunchedModules. It loads modules from disk on demand and
' defers launching when a conflicting legacy add-in is present. ReconcileEnabledFromSettings
' queues toggles through that path whenever persisted settings and the applied state differ.
' RunStartup tries sources in order: an offline passport certificate, a cached offline fast path,
' a live sync, then cache, vault, or an inactive placeholder response.
Imports System.IO
Imports System.Threading
Imports System.Windows.Forms
Imports SolnoFen.Engine
Imports SolnoFen.[Global]

Namespace Host
Partial Public Class C_Host
    Implements Inventor.ApplicationAddInServer

    ''' <summary>
    ''' Passport store that TryLoadPassport reads the offline certificate from, using f_load.
    ''' </summary>
    Private _passport As C_Passport
    ''' <summary>
    ''' Set to True only in TryLoadPassport after a certificate is accepted; nothing in this file
    ''' sets it back to False.
    ''' </summary>
    Private _offlineCertLoaded As Boolean
    ''' <summary>
    ''' Id of the accepted offline certificate, copied from the certificate in TryLoadPassport.
    ''' </summary>
    Private _certId As String
    ''' <summary>
    ''' One-shot flag set in NudgeBridge. Once it is True, both CheckPlanExpiry and NudgeBridge
    ''' return early, so the Bridge gets at most one open attempt per instance.
    ''' </summary>
    Private _bridgeNudged As Boolean
    ' Applied enabled state per module: what has actually been launched or retired.
    ' Serializes toggle requests.
    Private ReadOnly _syncLock2 As Object
    ''' <summary>
    ''' Used only to work out whether the caller is on the UI thread (InvokeRequired is False); that
    ''' result is logged and changes no behaviour.
    ''' </summary>
    Private _uiControl As Control

    ''' <summary>
    ''' Core of the toggle lifecycle. Finds the running module instance by name and
    ''' either live-retires it (disable) or relaunches it, loading it on demand from
    ''' disk if needed (enable). The body runs under a lock on <see cref="_syncLock2"/>.
    ''' </summary>
    Friend Sub ToggleModuleEnabled(ByVal stg_name As String,
                                   ByVal enabled As Boolean,
                                   ByVal bypassGuard As Boolean,
                                   ByVal allowModal As Boolean)
        ' The lock covers the whole body, so the applied-state check and the later LaunchedModules
        ' write happen as one step. Two overlapping requests for the same module therefore cannot
        ' both pass the check and both launch or retire it.
        SyncLock _syncLock2
        Try

            ' A blank name, or a missing module list or broker, returns silently without logging.
            If Logger.IsBlank(stg_name) OrElse Modules Is Nothing OrElse ServiceBroker Is Nothing Then Return

            ' LaunchedModules records what is actually applied. If it already matches
            ' the target, the toggle is stale and must not fire anything.
            Dim appliedKnown As Boolean = False
            ' A module that has never been launched has no entry, so appliedKnown stays False. A
            ' disable request for such a module is then treated as already applied and returns at
            ' the check below.
            LaunchedModules.TryGetValue(stg_name, appliedKnown)
            Dim uiThread As Boolean = (_uiControl IsNot Nothing AndAlso Not _uiControl.InvokeRequired)
            Logger.Write(E_Level.Debug, $"C_Host.s_toggleModuleEnabled[{stg_name}]: target={enabled} applied={appliedKnown} " +
                                 $"onUIThread={uiThread} threadId={Thread.CurrentThread.ManagedThreadId}" +
                                 If(bypassGuard, " (bypassGuard)", ""))
            ' Example: LaunchedModules("X")=True and the request is enable → return with no side
            ' effects. If the entry is missing and the request is enable, execution continues.
            If appliedKnown = enabled Then Return

            ' Unless the caller bypasses the guard, skip a target that contradicts
            ' the persisted settings.
            If Not bypassGuard Then
                ' Example: settings say Enabled=True, the request is False, bypassGuard is False →
                ' the request is logged and dropped. If the settings read throws, the error is
                ' swallowed and the toggle proceeds.
                Try
                    Dim mv As C_Settings = M_Settings.f_get(stg_name)
                    If mv IsNot Nothing AndAlso mv.Enabled <> enabled Then
                        Logger.Write(E_Level.Debug, $"C_Host.s_toggleModuleEnabled[{stg_name}]: skipping stale target — " +
                                             $"requested={enabled} but settings.Enabled={mv.Enabled}")
                        Return
                    End If
                Catch
                End Try
            End If

            ' Find the running instance by name.
            Dim mnt As ModuleInfo = Modules.FirstOrDefault(Function(ma) ma.m_IsNamed(stg_name))

            ' The enable path has two routes. With no usable instance it loads from disk; with a
            ' loaded instance it only relaunches.
            If enabled Then

                ' ENABLE branch: if no running instance exists, load it on demand from disk.
                If mnt Is Nothing OrElse Not mnt.IsLoaded() OrElse mnt.GetModule() Is Nothing Then

                    ' The on-demand load route applies when there is no ModuleInfo, it is not
                    ' loaded, or it has no module object.
                    Try
                        ' The module folder is ModulesPath joined with the module name exactly as
                        ' passed. If the folder is missing, the method returns and LaunchedModules
                        ' is left untouched.
                        Dim fin As String = Path.Combine(Logger.ModulesPath(), stg_name)
                        If Not Directory.Exists(fin) Then
                            Logger.Write(E_Level.Warning, $"C_Host[{stg_name}]: enable failed — Modules\{stg_name}\ does not exist on disk")
                            Return
                        End If

                        ' Pre-load legacy check: when a legacy add-in is still loaded,
                        ' do not load the module; defer and prompt instead.
                        Try
                            ' A non-blank client id means a legacy add-in for this module is
                            ' loaded. This check runs before any of the module's own code is
                            ' loaded.
                            Dim selStateId As String = FindLoadedLegacyClientId(stg_name)
                            If Not Logger.IsBlank(selStateId) Then
                                ' If migration was already accepted this session, the method
                                ' returns without loading or prompting, so the module stays
                                ' unlaunched.
                                If M_LegacySession.f_isAccepted(stg_name) Then
                                    Logger.Write(E_Level.Debug, $"C_Host[{stg_name}]: pre-load — legacy still loaded but migration already accepted — skipping prompt")
                                    Return
                                End If
                                Try
                                    ' Writes Enabled=False with DeferredByLegacy to settings.
                                    ' After this, later unguarded enable requests are dropped by
                                    ' the settings check, and reconciliation sees settings and
                                    ' applied state agree, until the settings change.
                                    Dim orphanMv As C_Settings = M_Settings.f_get(stg_name)
                                    If orphanMv IsNot Nothing Then
                                        orphanMv.Enabled = False
                                        orphanMv.DeferredByLegacy = True
                                        M_Settings.s_write(stg_name, orphanMv)
                                    End If
                                Catch
                                End Try
                                ' A user-initiated toggle (allowModal) queues a modal reload.
                                ' Otherwise the module is added to the batched legacy-migration
                                ' prompt.
                                If allowModal Then
                                    Logger.Write(E_Level.Debug, $"C_Host[{stg_name}]: pre-load — legacy clientId={selStateId} detected, deferring load + prompting (user-initiated)")
                                    QueueModalWork(Sub() s_reload(stg_name))
                                Else
                                    Logger.Write(E_Level.Debug, $"C_Host[{stg_name}]: pre-load — legacy clientId={selStateId} detected, deferring load + queuing batched prompt")
                                    QueueLegacyMigration(stg_name)
                                End If
                                Return
                            End If
                        Catch legEx As Exception
                            ' If the legacy check itself throws, loading goes ahead as if no
                            ' legacy add-in were present.
                            Logger.Write(E_Level.Warning, $"C_Host[{stg_name}]: pre-load legacy check — {legEx.Message}")
                        End Try

                        ' On-demand resolution: load from the module's folder.
                        Dim lod As ModuleInfo = ModuleLoader.TryLoad(fin)
                        ' The load counts as failed unless a loaded module object came back. The
                        ' logged reason is the status of the returned ModuleInfo, or "unknown"
                        ' when TryLoad returned Nothing.
                        If lod Is Nothing OrElse Not lod.IsLoaded() OrElse lod.GetModule() Is Nothing Then
                            Dim loadErr As String = If(lod?.GetStatus(), "unknown")
                            Logger.Write(E_Level.Warning, $"C_Host[{stg_name}]: on-demand load failed — {loadErr}")
                            ' Reuse the existing slot, otherwise add, so the load error
                            ' stays visible.
                            Try
                                ' The failed ModuleInfo replaces the old entry in place, or is
                                ' appended, so its error status stays visible in Modules. A
                                ' Nothing result records nothing.
                                If lod IsNot Nothing Then
                                    If mnt IsNot Nothing Then
                                        Dim q0 As Integer = Modules.IndexOf(mnt)
                                        If q0 >= 0 Then
                                            Modules(q0) = lod
                                        Else
                                            Modules.Add(lod)
                                        End If
                                    Else
                                        Modules.Add(lod)
                                    End If
                                End If
                            Catch
                            End Try
                            Return
                        End If
                        ' The same in-place replacement applies on success, so Modules keeps one
                        ' entry per slot; mnt then refers to the freshly loaded instance.
                        If mnt IsNot Nothing Then
                            Dim qFill As Integer = Modules.IndexOf(mnt)
                            If qFill >= 0 Then
                                Modules(qFill) = lod
                            Else
                                Modules.Add(lod)
                            End If
                        Else
                            Modules.Add(lod)
                        End If
                        mnt = lod

                        ' A conflicting legacy add-in is loaded: do not launch, defer the prompt.
                        If HasConflictingLegacyAddin(mnt.GetModule()) Then
                            ' This second legacy check asks the loaded module itself, through
                            ' HasConflictingLegacyAddin, rather than looking up a client id.
                            If M_LegacySession.f_isAccepted(stg_name) Then
                                Logger.Write(E_Level.Debug, $"C_Host[{stg_name}]: legacy still loaded but migration already accepted — skipping prompt")
                                Return
                            End If
                            ' Same deferral as the pre-load check: settings are marked disabled
                            ' and deferred, and the module is neither launched nor recorded as
                            ' applied.
                            Try
                                Dim orphanMv As C_Settings = M_Settings.f_get(stg_name)
                                If orphanMv IsNot Nothing Then
                                    orphanMv.Enabled = False
                                    orphanMv.DeferredByLegacy = True
                                    M_Settings.s_write(stg_name, orphanMv)
                                End If
                            Catch
                            End Try
                            If allowModal Then
                                ' On this route the user-initiated case prompts for a module
                                ' update instead of queuing a reload.
                                QueueModalWork(Sub() s_promptModuleUpdate(stg_name))
                            Else
                                QueueLegacyMigration(stg_name)
                            End If
                            Return
                        End If

                        ' Deferred legacy state migration check for on-demand path.
                        Try
                            ' A pending legacy config source is migrated once. It is cleared and
                            ' saved even when the module lacks I_LegacyMigrator or the migration
                            ' throws, so it is never retried.
                            Dim mv As C_Settings = M_Settings.f_get(stg_name)
                            If mv IsNot Nothing AndAlso Not Logger.IsBlank(mv.PendingLegacyConfigSource) Then
                                Dim mig As I_LegacyMigrator = TryCast(mnt.GetModule(), I_LegacyMigrator)
                                If mig IsNot Nothing Then
                                    Try
                                        Logger.Write(E_Level.Debug, $"C_Host[{stg_name}]: deferred MigrateLegacyState({mv.PendingLegacyConfigSource}) [on-demand]")
                                        mig.MigrateLegacyState(mv.PendingLegacyConfigSource)
                                    Catch migEx2 As Exception
                                        Logger.Write(E_Level.Warning, $"C_Host[{stg_name}]: deferred MigrateLegacyState [on-demand] — {migEx2.Message}")
                                    End Try
                                End If
                                mv.PendingLegacyConfigSource = String.Empty
                                M_Settings.s_write(stg_name, mv)
                            End If
                        Catch migCkEx2 As Exception
                            Logger.Write(E_Level.Warning, $"C_Host[{stg_name}]: deferred-migration check [on-demand] — {migCkEx2.Message}")
                        End Try

                        ' Launch with full access, then apply the access from settings.
                        Dim acq As C_Access = f_access(stg_name, _relayResponse)
                        ' The broker receives the access computed by f_access from the current
                        ' relay response before the module is launched.
                        ServiceBroker.SetAccess(stg_name, acq)
                        ' Launch receives a fully Granted access, and ApplyAccess then hands the
                        ' module the computed access. If ApplyAccess fails, the error is ignored
                        ' and the module is still recorded as applied.
                        Dim lod_A As New C_Access() With {
                            .ModuleId = stg_name,
                            .State = E_Access.Granted
                        }
                        mnt.GetModule().Launch(lod_A)
                        Try
                            mnt.GetModule().ApplyAccess(acq)
                        Catch
                        End Try
                        ' Record the applied state.
                        LaunchedModules(stg_name) = enabled
                        ' Only this route and the relaunch route below write True into
                        ' LaunchedModules; every deferral or failure above leaves it unchanged.
                        Logger.Write(E_Level.Debug, $"C_Host[{stg_name}]: on-demand loaded + launched (broker={acq.State})")
                    Catch lodEx As Exception
                        ' Catches any failure in the on-demand route; the applied state is only
                        ' written if the launch got that far.
                        Logger.Write(E_Level.Error, $"C_Host.s_toggleModuleEnabled[{stg_name}] on-demand load: {lodEx.Message}")
                    End Try

                Else

                    ' The relaunch route is for an instance that is already loaded: Attach to the
                    ' broker first, then check for a legacy conflict. Unlike on-demand loading,
                    ' Launch gets the computed access directly.
                    Try

                        ' Start the instance
                        mnt.GetModule().Attach(ServiceBroker)

                        ' A conflicting legacy add-in is loaded: do not launch, defer the prompt.
                        If HasConflictingLegacyAddin(mnt.GetModule()) Then
                            ' Already-accepted migration: return without launching and without
                            ' prompting.
                            If M_LegacySession.f_isAccepted(stg_name) Then
                                Logger.Write(E_Level.Debug, $"C_Host[{stg_name}]: legacy still loaded but migration already accepted — skipping prompt")
                                Return
                            End If
                            Try
                                ' Deferral mirrors the on-demand route: settings become disabled
                                ' and deferred, and nothing is recorded as launched.
                                Dim orphanMv As C_Settings = M_Settings.f_get(stg_name)
                                If orphanMv IsNot Nothing Then
                                    orphanMv.Enabled = False
                                    orphanMv.DeferredByLegacy = True
                                    M_Settings.s_write(stg_name, orphanMv)
                                End If
                            Catch
                            End Try
                            If allowModal Then
                                ' User-initiated requests queue a modal reload; others join the
                                ' batched legacy prompt.
                                QueueModalWork(Sub() s_reload(stg_name))
                            Else
                                QueueLegacyMigration(stg_name)
                            End If
                            Return
                        End If

                        Dim adq As C_Access = f_access(stg_name, _relayResponse)
                        ServiceBroker.SetAccess(stg_name, adq)
                        mnt.GetModule().Launch(adq)
                        Try
                            mnt.GetModule().ApplyAccess(adq)
                        Catch
                        End Try
                        ' Recorded only after Launch returns; if Launch throws, the applied state
                        ' stays False and reconciliation can try again.
                        LaunchedModules(stg_name) = enabled
                        Logger.Write(E_Level.Debug, $"C_Host[{stg_name}]: live-relaunched (Enabled=true)")

                    Catch relEx As Exception
                        Logger.Write(E_Level.Error, $"C_Host.s_toggleModuleEnabled[{stg_name}] relaunch: {relEx.Message}")
                    End Try

                End If

            Else

                ' DISABLE branch: retire the running instance.
                If mnt Is Nothing OrElse Not mnt.IsLoaded() OrElse mnt.GetModule() Is Nothing Then
                    ' With no loaded instance there is nothing to retire; the applied state keeps
                    ' whatever value it had.
                    Logger.Write(E_Level.Debug, $"C_Host[{stg_name}]: toggle ignored — module not loaded and disable requested")
                    Return
                End If

                Try
                    ' If Retire throws, LaunchedModules keeps True. Reconciliation then still sees
                    ' settings=False against applied=True and queues the disable again.
                    mnt.GetModule().Retire()
                    LaunchedModules(stg_name) = enabled
                    Logger.Write(E_Level.Debug, $"C_Host[{stg_name}]: live-retired (Enabled=false)")
                Catch retEx As Exception
                    Logger.Write(E_Level.Error, $"C_Host.s_toggleModuleEnabled[{stg_name}] retire: {retEx.Message}")
                End Try

            End If

            Return
        Catch x As Exception
            ' Outer catch, so no exception escapes the lock or reaches the caller.
            Logger.Write(E_Level.Error, $"C_Host.s_toggleModuleEnabled: {x.Message}")
            Return
        End Try
        End SyncLock
    End Sub

    ''' <summary>
    ''' Settings-vs-applied reconciliation. Walks every persisted module, reads its
    ''' Enabled setting and compares it to <see cref="LaunchedModules"/>. Any mismatch
    ''' queues the canonical toggle path so settings and runtime state converge.
    ''' </summary>
    Private Sub ReconcileEnabledFromSettings()
        Try
            ' Without a module list or broker, nothing could be toggled, so the method returns.
            If Me.Modules Is Nothing OrElse Me.ServiceBroker Is Nothing Then Return
            ' Walks every module id held in persisted settings, not only the modules currently in
            ' Modules.
            Dim names As List(Of String) = M_Settings.f_moduleIds()
            If names Is Nothing Then Return
            For Each nm As String In names
                ' These are fresh locals for each pass of the loop; the lambda queued below
                ' captures them, so each queued toggle keeps its own name and target.
                Dim syncNm As String
                Dim syncEnabled As Boolean
                ' Blank ids and the id "SolnoFen.Bridge" (compared case-insensitively) are never
                ' reconciled.
                If Logger.IsBlank(nm) OrElse String.Equals(nm, "SolnoFen.Bridge", StringComparison.OrdinalIgnoreCase) Then Continue For
                Dim mv As C_Settings = M_Settings.f_get(nm)
                If mv Is Nothing Then Continue For
                Dim desired As Boolean = mv.Enabled
                Dim ap As Boolean = False
                ' A missing entry counts as not applied, so a module enabled in settings but never
                ' launched is a mismatch.
                Me.LaunchedModules.TryGetValue(nm, ap)
                If desired <> ap Then
                    ' An enable cannot succeed when the module's folder is missing; skip it.
                    If desired Then
                        ' An enable with no module folder would only fail with a warning in
                        ' ToggleModuleEnabled, so it is not queued.
                        If Not Directory.Exists(Path.Combine(Logger.ModulesPath(), nm)) Then
                            Continue For
                        End If
                    End If
                    Logger.Write(E_Level.Debug, $"C_Host.s_reconcileEnabledFromSettings[{nm}]: settings={desired} applied={ap} — toggling")
                    syncNm = nm
                    syncEnabled = desired
                    ' Example: settings Enabled=True and no LaunchedModules entry → an enable is
                    ' queued. It passes bypassGuard=True because the target already comes from
                    ' settings, and allowModal=True so legacy conflicts use the modal route.
                    QueueModalWork(Sub() Me.ToggleModuleEnabled(syncNm, syncEnabled, True, True))
                End If
            Next
        Catch recEx As Exception
            Logger.Write(E_Level.Warning, $"C_Host.s_reconcileEnabledFromSettings: {recEx.Message}")
        End Try
    End Sub

    ''' <summary>
    ''' Logs once per session when the machine has been offline for 3 or more days.
    ''' </summary>
    Private Sub NotifyIfMachineOffline()
        Try
            If ServiceBroker Is Nothing Then Return
            Dim connState As C_ConnectivityState = C_Connectivity.f_read()
            ' If the connectivity state or its day count is missing, the method returns without
            ' logging.
            Dim daysOffline As Integer? = connState?.DaysSinceOnline
            If Not daysOffline.HasValue Then Return
            If daysOffline.Value < 3 Then Return
            ' A Static local keeps its value across calls on this instance. Example: 2 days
            ' offline → nothing happens; 3 days → one log line, and later calls return here.
            Static _offlineNotified As Boolean = False
            If _offlineNotified Then Return
            _offlineNotified = True
            Logger.Write(E_Level.Debug, $"C_Host: machine offline {daysOffline.Value}d — license sync paused (no Bridge auto-open per policy)")
        Catch
        End Try
    End Sub

    ''' <summary>
    ''' Nudges the Bridge once when any plan expires within the next 1 to 6 days.
    ''' </summary>
    Private Sub CheckPlanExpiry()
        Try
            ' Once the Bridge has been nudged, or without a broker, the scan is skipped.
            If _bridgeNudged OrElse ServiceBroker Is Nothing Then Return
            Dim accessMap As Dictionary(Of String, C_Access) = f_accessMap()
            If accessMap Is Nothing Then Return
            For Each kv As KeyValuePair(Of String, C_Access) In accessMap
                Dim acc As C_Access = kv.Value
                If acc IsNot Nothing AndAlso acc.Plan IsNot Nothing Then
                    Dim planUntil As Date? = acc.Plan.Until
                    If planUntil.HasValue Then
                        planUntil = acc.Plan.Until
                        ' Example: Until is 2.5 days ahead → TotalDays is 2.5 → floor gives 2 →
                        ' nudge. 0.5 days → 0 and 7.2 days → 7 are both outside the range and give
                        ' no nudge; a plan already past gives a negative count.
                        Dim remaining As TimeSpan = planUntil.Value.ToUniversalTime() - DateTime.UtcNow
                        Dim daysLeft As Integer = CInt(Math.Floor(remaining.TotalDays))
                        If daysLeft > 0 AndAlso daysLeft <= 6 Then
                            ' Only the first matching plan in dictionary order triggers the nudge;
                            ' the method returns after it.
                            NudgeBridge($"expiry {daysLeft}d — {kv.Key}")
                            Return
                        End If
                    End If
                End If
            Next
        Catch
        End Try
    End Sub

    Private Sub NudgeBridge(ByVal krn As String)
        Try
            If _bridgeNudged OrElse Me.ServiceBroker Is Nothing Then Return
            ' The Bridge opener is an Action the broker resolves by the key "Action:OpenBridge".
            ' If it is not registered, the flag stays False so a later call can still nudge.
            Dim openBridge As Action = TryCast(Me.ServiceBroker.Resolve("Action:OpenBridge"), Action)
            If openBridge Is Nothing Then Return
            ' The flag is set before Invoke, so even an open attempt that throws counts as the
            ' single nudge.
            _bridgeNudged = True
            Logger.Write(E_Level.Debug, $"C_Host: nudging Bridge ({krn})")
            openBridge.Invoke()
        Catch nex As Exception
            Logger.Write(E_Level.Error, $"C_Host.s_triggerNudge: {nex.Message}")
        End Try
    End Sub

    ''' <summary>
    ''' Builds a minimal "Inactive" relay response so the ribbon renders in a
    ''' neutral state. Does not call any server endpoint.
    ''' </summary>
    Private Shared Function CreateInactiveRelayResponse() As C_RelayResponse
        ' The module map compares ids case-insensitively, and it starts empty, so no module has
        ' relay data in this placeholder.
        Return New C_RelayResponse With {
            .ServerMoment = DateTime.UtcNow,
            .Cache_Hours = 24,
            .Pulse_Minutes = 120,
            .AutoLink = False,
            .Grace_Days = 6,
            .Modules = New Dictionary(Of String, C_ModRelay)(StringComparer.OrdinalIgnoreCase),
            .Notices = New List(Of String)(),
            .RevokedCerts = New List(Of String)()
        }
    End Function

    Private Shared Function ParseAccessState(ByVal tie As String) As E_Access
        ' A Nothing input becomes an empty string and maps to Locked. Matching ignores case, e.g.
        ' "Trial" → Preview. "offline", the state BuildOfflineResponse writes, maps to
        ' ActiveElsewhere, and any unrecognised value maps to Locked.
        Select Case (If(tie, String.Empty)).ToLowerInvariant()
            Case "active" : Return E_Access.Granted
            Case "trial", "preview" : Return E_Access.Preview
            Case "lapsed", "expired" : Return E_Access.Expired
            Case "active_elsewhere" : Return E_Access.ActiveElsewhere
            Case "offline" : Return E_Access.ActiveElsewhere
            Case Else : Return E_Access.Locked
        End Select
    End Function

    ''' <summary>
    ''' Required by the Inventor add-in interface; no command ids are handled.
    ''' </summary>
    Public Sub ExecuteCommand(ByVal commandID As Integer) Implements Inventor.ApplicationAddInServer.ExecuteCommand
    End Sub

    ''' <summary>
    ''' Returns Nothing, so the add-in exposes no automation object.
    ''' </summary>
    Public ReadOnly Property Automation() As Object Implements Inventor.ApplicationAddInServer.Automation
        Get
            Return Nothing
        End Get
    End Property

    Private Sub RunStartup()
        Try

            ' A blank device id stops the host immediately; no cache, vault or passport is
            ' consulted.
            Dim lod_dvc As String = Device.f_id()

            If Logger.IsBlank(lod_dvc) Then

                Logger.Write(E_Level.Error, "C_Host: no device id — locked")
                IsStopping = True

            ElseIf TryLoadPassport(lod_dvc) Then

                ' Active offline via valid PassportCert — bypass vault entirely.
                Task.Run(Sub() orchestrateSync(lod_dvc, 0))
                ' On the passport route the sync runs in the background and startup returns
                ' without waiting for it.
                Return

            Else
                ' Connectivity fast-path: after 2+ consecutive offline calls with the
                ' last online moment less than 7 days ago, serve the cache and skip
                ' the synchronous relay call.
                Try
                    ' Example: ConsecutiveOffline=2 and the last online moment was 3 days ago →
                    ' the cache is used if present. Six days still qualifies; 7 does not, and
                    ' neither does ConsecutiveOffline=1.
                    Dim connState As C_ConnectivityState = C_Connectivity.f_read()
                    If connState IsNot Nothing AndAlso connState.ConsecutiveOffline >= 2 Then
                        Dim daysSinceOnline As Integer? = connState.DaysSinceOnline
                        If daysSinceOnline IsNot Nothing AndAlso daysSinceOnline.Value < 7 Then
                            Dim toc_hint As C_RelayResponse = CacheStore.f_recall()
                            If toc_hint IsNot Nothing Then
                                Me._relayResponse = toc_hint
                                Me._autoLink = toc_hint.AutoLink
                                Me._vaultRecord = Me._vault.f_retrieve()
                                ' Records one more offline check; a failure while recording is
                                ' ignored.
                                Try : C_Connectivity.f_recordCheck(False) : Catch : End Try
                                Logger.Write(E_Level.Debug, $"C_Host: offline fast-path — consecutiveOffline={connState.ConsecutiveOffline}, lastOnline={daysSinceOnline.Value}d ago, served from cache (skipped sync)")
                                Return
                            End If
                        End If
                    End If
                Catch connEx As Exception
                    Logger.Write(E_Level.Warning, $"C_Host.s_startup: connectivity fast-path check failed — {connEx.Message}")
                End Try

                ' 1. Try to sync with Bridge
                If Me.orchestrateSync(lod_dvc, 0) Then

                    ' Relay succeeded - we have fresh data
                    Return

                Else

                    ' Relay failed - fall back to cache/vault
                    Logger.Write(E_Level.Warning, "C_Host: relay failed — trying cache")
                    ' When the sync fails, the cached relay response is tried before the vault.
                    Me._relayResponse = Me.CacheStore.f_recall()
                    If Me._relayResponse IsNot Nothing Then

                        ' Use cached relay
                        Me._autoLink = Me._relayResponse.AutoLink
                        Me._vaultRecord = Me._vault.f_retrieve()

                    Else

                        Logger.Write(E_Level.Warning, "C_Host: no cache — trying vault")
                        ' With no cache, the vault record alone decides between carrying on and
                        ' locking.
                        Me._vaultRecord = Me._vault.f_retrieve()

                        If Me._vaultRecord Is Nothing Then

                            Logger.Write(E_Level.Warning, "C_Host: no relay, no cache, no vault — proceeding Inactive (use Bridge to activate)")
                            ' With no relay data at all, the host continues with a placeholder
                            ' inactive response instead of stopping.
                            Me._relayResponse = CreateInactiveRelayResponse()
                            Return

                        Else

                            ' An expired vault stops the host. An unexpired one lets startup
                            ' continue with _relayResponse still Nothing and only the vault record
                            ' loaded.
                            If Logger.UtcNow() > Me._vaultRecord.ValidUntil.ToUniversalTime() Then

                                Logger.Write(E_Level.Error, "C_Host: vault expired — locked")
                                Me.IsStopping = True

                            End If

                        End If

                    End If

                End If

            End If

        Catch x As Exception

            ' Any unexpected startup failure stops the host instead of leaving it half
            ' initialised.
            Logger.Write(E_Level.Error, $"C_Host.s_startup: {x.Message}")
            Me.IsStopping = True

        End Try
    End Sub

    ''' <summary>
    ''' Offline activation: try the passport store for an unexpired certificate.
    ''' Returns True when a valid certificate is loaded; returns False to let the
    ''' caller fall through to the online path.
    ''' </summary>
    Private Function TryLoadPassport(ByVal deviceId As String) As Boolean
        Try
            ' Without a stored passport, returns False at once so the caller takes the online
            ' path.
            If Not C_Passport.f_exists() Then
                Return False
            End If
            Dim revoked As List(Of String) = Nothing
            Dim result As C_PassportResult
            Try
                ' The revoked-certificate list comes from the cached relay response. With no
                ' cache, or if recall throws, Nothing is passed to f_load.
                Dim cached As C_RelayResponse = CacheStore.f_recall()
                If cached IsNot Nothing Then
                    revoked = cached.RevokedCerts
                End If
            Catch
            End Try
            result = _passport.f_load(revoked)
            If Not result.Ok OrElse result.Cert Is Nothing Then
                ' The reason "not_present" is not logged as a warning; every other rejection is.
                If result.Reason <> "not_present" Then
                    Logger.Write(E_Level.Warning, $"C_Host: passport rejected — {result.Reason}; falling through to online")
                End If
                Return False
            End If
            ' The accepted certificate becomes a synthetic relay response, and auto-link is turned
            ' off for the offline session.
            _relayResponse = BuildOfflineResponse(result.Cert)
            _offlineCertLoaded = True
            _certId = result.Cert.CertId
            _autoLink = False
            _vaultRecord = _vault.f_retrieve()
            Logger.Write(E_Level.Debug, $"C_Host: offline certificate loaded — cert={result.Cert.CertId} " + $"expires={result.Cert.ExpiresAt:o}")
            ' Sets ServerMomentReady to 1 atomically before reporting success.
            Interlocked.Exchange(ServerMomentReady, 1)
            Return True
        Catch ex As Exception
            Logger.Write(E_Level.Error, $"C_Host.s_tryPassport: {ex.Message}")
            Return False
        End Try
    End Function

    Private Function BuildOfflineResponse(ByVal cert As C_PassportCert) As C_RelayResponse
        ' Tokens, markers and revision fields are empty strings. Its module map uses the default
        ' comparer, so lookups are case-sensitive, unlike the inactive response.
        Dim resp As New C_RelayResponse() With {
            .ServerMoment = Logger.UtcNow(),
            .Cache_Hours = 24,
            .Pulse_Minutes = 0,
            .AutoLink = False,
            .Grace_Days = 6,
            .Grace_MaxLoads = 30,
            .SwitchesLeft = 0,
            .SwitchReset = Logger.UtcNow(),
            .Modules = New Dictionary(Of String, C_ModRelay)(),
            .Notices = New List(Of String)(),
            .ListRev = "",
            .RevokedCerts = New List(Of String)(),
            .MarkerA = "",
            .MarkerB = "",
            .RelayCheck = "",
            .RelayToken = ""
        }
        Try
            If cert.Modules IsNot Nothing Then
                For Each pm As C_PassportModule In cert.Modules
                    If pm IsNot Nothing AndAlso Not Logger.IsBlank(pm.ModuleId) Then
                        ' Each certificate module gets state "offline", with good-until and
                        ' support-until both set to the certificate expiry. A repeated id
                        ' overwrites the earlier entry, and null capabilities become an empty
                        ' list.
                        resp.Modules(pm.ModuleId) = New C_ModRelay() With {
                            .State = "offline",
                            .PlanLabel = "Offline",
                            .GoodUntil = cert.ExpiresAt,
                            .SupportUntil = cert.ExpiresAt,
                            .TrialDays = 0,
                            .LatestRev = "",
                            .MinRev = "",
                            .HasUpdate = False,
                            .FetchToken = "",
                            .Capabilities = If(pm.Capabilities, New List(Of String)()),
                            .Notice = Nothing
                        }
                    End If
                Next
            End If
        Catch ex As Exception
            ' If an error occurs partway through, modules added before it are kept and the partial
            ' response is still returned.
            Logger.Write(E_Level.Error, $"C_Host.f_buildOfflineResponse: {ex.Message}")
        End Try
        Return resp
    End Function

End Class
End Namespace
