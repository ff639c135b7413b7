' Boots and maintains the add-in's modules. LoadModules publishes host services as delegates on a
' new AccessBroker. It then loads module entries through an AddInContext and launches each valid
' module with a computed C_Access, unless a loaded legacy add-in defers it. StartSession builds a
' HeartbeatScheduler from the shared fields as they stand when it runs (_broker, _modules,
' _vaultRecord and the relay token), so it relies on LoadModules having filled them. UpdateModules
' compares each loaded module's revision with the relay response, fetches and installs newer
' packages, and sends one notification for the batch. Many published actions hand their work to
' background tasks, so those callers get control back before the work finishes.
Imports System.IO
Imports System.Reflection
Imports Inventor

Imports SolnoFen.Engine
Imports SolnoFen.Global

Namespace Host
Partial Public Class C_Host
    Implements Inventor.ApplicationAddInServer

#Region "Members"

    'Core objects
    Private Courier As C_Courier

    'Pulse — periodic heartbeat manager
    Private Heartbeat As HeartbeatScheduler

    Private Shared ReadOnly RetryInterval As TimeSpan

#End Region

#Region "Pulse"

    ''' <summary>Create the heartbeat scheduler and start the recurring heartbeat.
    '''   Interval: <c>Pulse_Minutes</c> from Nexus (2 hours default).</summary>
    Private Sub StartSession()
        ' Each guard returns before a scheduler is created, so when a guard fails, Heartbeat keeps
        ' whatever value it had before.
        Try
            If Not _autoLink Then
                Logger.Write(E_Level.Info, "C_Host: AutoLink=false — heartbeat skipped")
                Return
            End If

            ' The null check on _relayResponse comes first, so RelayToken is only read when a
            ' response exists.
            If _relayResponse Is Nothing OrElse Logger.IsBlank(_relayResponse.RelayToken) Then
                Logger.Write(E_Level.Warning, "C_Host: no RelayToken — heartbeat skipped")
                Return
            End If

            'Default to 2 hours if Nexus didn't send Pulse_Minutes
            Dim mMin As Integer = If(_relayResponse.Pulse_Minutes > 0, _relayResponse.Pulse_Minutes, 120)

            'Hot callback — runs directly on the tick
            Dim mHot As Action = Sub() OnPulseTick()

            'Cold callback — runs on a background Task
            Dim mCold As Action = Sub() Threading.Tasks.Task.Run(Sub() OnPulseIdleWork())

            ' The interval falls back to 120 minutes whenever Pulse_Minutes is zero or negative; a
            ' response carrying 0 gives a two-hour heartbeat. The hot callback runs OnPulseTick
            ' directly on the tick, while the cold one only queues OnPulseIdleWork on the thread
            ' pool and returns at once, so idle work never delays the tick.
            Heartbeat = New HeartbeatScheduler(Courier, _pack, _device, _vault, _guard, _broker, _modules, _vaultRecord, _relayResponse.RelayToken, mMin, mHot, mCold)
            Heartbeat.Start()
        Catch ex As Exception
            ' Any failure while building or starting the scheduler is only logged, so the session
            ' continues without a heartbeat.
            Logger.Write(E_Level.Error, $"C_Host.s_startPulse: {ex.Message}")
        End Try
    End Sub

#End Region

#Region "Load Modules"

    ''' <summary>Publish the host services on the Broker, load the modules and
    '''   launch every loaded module with its access.</summary>
    Private Sub LoadModules()
        ' The order matters: services are published first, then modules are loaded, then legacy
        ' deferrals are queued, the cache is warmed, and finally each module is launched. The
        ' outer Try ensures that one unexpected failure ends loading with a single error log
        ' instead of an exception reaching the caller.
        Try
            'Create Broker
            _broker = New AccessBroker()

            'Scope = the Host's own Assembly
            Try
                ' Every service below is published with the host's own assembly as its scope.
                Dim vlHost As Assembly = Me.GetType().Assembly
                _broker.Publish("INVENTOR_APP", _inventorApplication, vlHost)

                'CheckUpdates action — runs on a background thread to avoid
                'freezing the Inventor UI.
                Dim mCheckUpdates As Action = Sub() Threading.Tasks.Task.Run(Sub() UpdateModules(Nothing))
                ' Passing Nothing for keys means no module is named explicitly, so UpdateModules
                ' skips modules whose auto-update is off.
                _broker.Publish("Action:CheckUpdates", mCheckUpdates, vlHost)

                'CheckUpdatesEx — same, for a list of keys.
                Dim mCheckUpdatesEx As Action(Of IList(Of String)) =
                    Sub(keys)
                        ' Keys named by the caller make UpdateModules install updates for those
                        ' modules even when their auto-update is off.
                        Threading.Tasks.Task.Run(Sub() UpdateModules(keys))
                    End Sub
                _broker.Publish("Action:CheckUpdatesEx", mCheckUpdatesEx, vlHost)

                'RefreshAccess — runs in the background; callers fire-and-forget.
                Dim mRefreshAccess As Action =
                    Sub()
                        ' The asynchronous variant returns as soon as the task is queued. Callers
                        ' that must see the refreshed access afterwards should use
                        ' RefreshAccessSync instead.
                        Threading.Tasks.Task.Run(Sub() RefreshModules())
                    End Sub
                _broker.Publish("Action:RefreshAccess", mRefreshAccess, vlHost)

                'RefreshAccessSync — same work, on the caller's thread.
                Dim mRefreshAccessSync As Action =
                    Sub()
                        RefreshModules()
                    End Sub
                _broker.Publish("Action:RefreshAccessSync", mRefreshAccessSync, vlHost)

                'Access snapshot — Key = ModuleId, Value = last known C_Access.
                Dim mAccessStore As Func(Of Dictionary(Of String, C_Access)) =
                    Function() BuildAllAccess()
                ' BuildAllAccess runs on each call, so every caller gets a dictionary built at
                ' call time rather than one captured at publish time.
                _broker.Publish("Access:Snapshot", mAccessStore, vlHost)

                Dim mLastBundleSiblings As Func(Of String, List(Of String)) =
                    Function(moduleId As String) GetKeyAlsoUnlocks(moduleId)
                _broker.Publish("Action:LastBundleSiblings", mLastBundleSiblings, vlHost)

                Dim mAdoptBundleKey As Func(Of String, Integer) =
                    Function(oldModuleID As String) ApplyLicenseToModules(oldModuleID)
                _broker.Publish("Action:AdoptBundleKey", mAdoptBundleKey, vlHost)

                Dim mRemoveLicenseKey As Func(Of String, Integer) =
                    Function(oldModuleID As String) RevokeLicenseKey(oldModuleID)
                _broker.Publish("Action:RemoveLicenseKey", mRemoveLicenseKey, vlHost)

                'Engine read-only accessors
                Dim mConnSnapshot As Func(Of C_ConnectivityState) =
                    Function() C_Connectivity.f_read()
                _broker.Publish("Connectivity:Snapshot", mConnSnapshot, vlHost)

                Dim mIsOnline As Func(Of Boolean) =
                    Function() C_NetStatus.f_isOnlineNow(700)
                _broker.Publish("Net:IsOnline", mIsOnline, vlHost)

                Dim mProbe As Action =
                    Sub() C_NetStatus.s_probeAsync(2000)
                _broker.Publish("Net:Probe", mProbe, vlHost)

                Dim mSubscribe As Action(Of Action) =
                    Sub(callback As Action)
                        ' Only one pending callback is held. A second subscription replaces the
                        ' first, and the lock guards the field against concurrent writers.
                        SyncLock _syncLock
                            _pendingAction = callback
                        End SyncLock
                    End Sub
                _broker.Publish("AccessRefresh:Subscribe", mSubscribe, vlHost)

                Dim mEnsureFreshAccess As Action =
                    Sub() EnsureFreshAccess()
                _broker.Publish("Action:EnsureFreshAccess", mEnsureFreshAccess, vlHost)

                Dim mOpenDesk As Action =
                    Sub() OpenDesk()
                _broker.Publish("Action:OpenDesk", mOpenDesk, vlHost)

                Dim mDeskAvailable As Func(Of Boolean) =
                    Function() IsDeskAvailable()
                _broker.Publish("Net:DeskAvailable", mDeskAvailable, vlHost)

                ' TryReactivate runs on a background task, so the caller gets no result or error
                ' from it.
                Dim mTryReactivate As Action =
                    Sub() Threading.Tasks.Task.Run(Sub() TryReactivate())
                _broker.Publish("Action:TryReactivate", mTryReactivate, vlHost)

                Dim mStartTrial As Func(Of String, String, C_TrialResult) =
                    Function(moduleId As String, email As String) StartTrial(moduleId, email)
                _broker.Publish("Action:StartTrial", mStartTrial, vlHost)

                Dim mGetCatalog As Func(Of List(Of C_CatalogItem)) =
                    Function() GetCatalog()
                _broker.Publish("bridge_ia_dispo_git", mGetCatalog, vlHost)

                Dim mInstallCatalogItem As Func(Of C_CatalogItem, String) =
                    Function(item As C_CatalogItem) InstallCatalogItem(item)
                _broker.Publish("install_GitHub_module", mInstallCatalogItem, vlHost)

                Dim mBestFitDowngrade As Func(Of String, String) =
                    Function(moduleId As String) BestFitDowngrade(moduleId)
                _broker.Publish("Action:BestFitDowngrade", mBestFitDowngrade, vlHost)

                Dim mInstallPinVersion As Func(Of String, String) =
                    Function(spec As String) InstallPinVersion(spec)
                _broker.Publish("Action:InstallPinVersion", mInstallPinVersion, vlHost)

                Dim mInstallFromFile As Func(Of String, String) =
                    Function(filePath As String) InstallFromFile(filePath)
                _broker.Publish("Action:InstallFromFile", mInstallFromFile, vlHost)

                Dim mNudgeIfOffline As Action =
                    Sub() WarnIfOffline()
                _broker.Publish("Action:NudgeIfOffline", mNudgeIfOffline, vlHost)

                Dim mNudgeIfExpiring As Action =
                    Sub() CheckExpiryWarning()
                _broker.Publish("Action:NudgeIfExpiring", mNudgeIfExpiring, vlHost)

                Dim mInfoSnapshot As Func(Of Dictionary(Of String, C_ModuleInfo)) =
                    Function() GetModuleInfos()
                _broker.Publish("Modules:InfoSnapshot", mInfoSnapshot, vlHost)

                Dim mLoadState As Func(Of Dictionary(Of String, String)) =
                    Function() GetModuleStatuses()
                _broker.Publish("Modules:LoadState", mLoadState, vlHost)

                Dim mSetModuleEnabled As Action(Of String, Boolean) =
                    Sub(moduleId As String, enabled As Boolean)
                        ' Disabling only applies the toggle. Enabling also relaunches, on a
                        ' background task, whichever modules are enabled by then.
                        ApplyModuleToggle(moduleId, enabled, True, True)
                        If enabled Then
                            Threading.Tasks.Task.Run(Sub() LaunchEnabledModules())
                        End If
                    End Sub
                _broker.Publish("Action:SetModuleEnabled", mSetModuleEnabled, vlHost)

                Dim mInvokeOnUi As Action(Of Action) =
                    Sub(work As Action) RunOnUiThread(work)
                _broker.Publish("Action:InvokeOnUI", mInvokeOnUi, vlHost)

                Dim mTrySignIn As Func(Of String, E_SignInResult) =
                    Function(user As String) TrySignInBlocking(user)
                _broker.Publish("Action:TrySignInBlocking", mTrySignIn, vlHost)

                ' The control centre (003) reads these services under hidden ids; both sides' resolvers give the id's text.
                _broker.Publish(StringTable.GetString(1110161204), mInfoSnapshot, vlHost)
                ' These calls register the same delegate instances already published above under a
                ' second set of ids taken from StringTable, so both ids reach the same closure.
                _broker.Publish(StringTable.GetString(1110161526), mGetCatalog, vlHost)
                _broker.Publish(StringTable.GetString(1110154887), mSubscribe, vlHost)
                _broker.Publish(StringTable.GetString(1110174622), mAccessStore, vlHost)
                _broker.Publish(StringTable.GetString(1110173313), mSetModuleEnabled, vlHost)
                _broker.Publish(StringTable.GetString(1110176800), mRefreshAccess, vlHost)
                _broker.Publish(StringTable.GetString(1110150170), mRemoveLicenseKey, vlHost)
                _broker.Publish(StringTable.GetString(1110150005), mAdoptBundleKey, vlHost)

                ' These calls sit inside the same Try as the publishes above, so an exception from
                ' any earlier publish also skips them.
                PublishUiServices(vlHost)
                PublishHandlers(vlHost)
            Catch ex As Exception
                ' A publishing failure is logged but does not stop module loading, and the broker
                ' may then hold only some of the services.
                Logger.Write(E_Level.Warning, $"C_Host: could not publish broker services: {ex.Message}")
            End Try

            ' On a cold start _relayResponse can still be Nothing here, because the cache recall
            ' further down happens after the catalog is created.
            Catalog = New AddInContext(_broker, Channel, _relayResponse, Nothing)

            'Skip modules whose legacy add-in is still loaded
            Catalog.SetFilter(
                Function(name As String) As Boolean
                    ' The predicate returns True when FindLegacyClientId yields a non-blank id for
                    ' the module name.
                    Return Not Logger.IsBlank(FindLegacyClientId(name))
                End Function)

            'Keep the Inventor UI pumping while modules load
            Catalog.SetProgress(Sub() QuaneRia.oGF.S_App_UserInterfaceManager_DoEvents())

            _modules = Catalog.LoadModules()

            Dim vlDeviceModule As ModuleEntry = CreateDeviceModule()
            If vlDeviceModule IsNot Nothing Then
                ' The device module is inserted at index 0, so it is the first entry every later
                ' loop over _modules sees.
                _modules.Insert(0, vlDeviceModule)
            End If

            'Modules deferred before load because a legacy predecessor is
            'still loaded go into the batched migration prompt.
            For Each vlPreMod As ModuleEntry In _modules.Where(Function(m) Not m.IsValid() AndAlso String.Equals(m.GetSelectionReason(), "deferred — legacy predecessor still loaded", StringComparison.Ordinal))
                ' Matching uses the exact ordinal reason text, so any change to that text in the
                ' module entry would stop these modules from being queued.
                Try
                    Logger.Write(E_Level.Info, $"C_Host[{vlPreMod.GetModuleId()}]: pre-load-deferred by legacy — queuing batched migration prompt")
                    ScheduleDeferredLoad(vlPreMod.GetModuleId())
                Catch exPreDefer As Exception
                    Logger.Write(E_Level.Warning, $"C_Host[{vlPreMod.GetModuleId()}]: queue pre-load legacy defer — {exPreDefer.Message}")
                End Try
            Next

            'Cache-first cold start — populate the response from the prior
            'session's persisted response before modules launch, so buttons
            'paint real icons before the first sync.
            If _relayResponse Is Nothing Then
                ' The cache is consulted only when no response exists yet, so a live response is
                ' never overwritten by the stored one.
                Try
                    Dim resRecall As C_RelayResponse = _store.f_recall()
                    If resRecall IsNot Nothing Then
                        _relayResponse = resRecall
                        ' _autoLink is taken from the cached response, and it is what StartSession
                        ' later checks before starting the heartbeat.
                        _autoLink = resRecall.AutoLink
                        If _vaultRecord Is Nothing Then
                            ' An existing vault record is kept; the vault is read only when none
                            ' is loaded.
                            _vaultRecord = _vault.f_retrieve()
                        End If
                        Logger.Write(E_Level.Info, "C_Host.s_loadModules: warmed access from cache — buttons paint real icons pre-sync")
                    End If
                Catch exRecall As Exception
                    Logger.Write(E_Level.Warning, $"C_Host.s_loadModules: cache warm failed ({exRecall.Message}) — placeholder icons, sync corrects")
                End Try
            End If

            ' Only valid modules are launched. Invalid entries, including the pre-load-deferred
            ' ones queued above, are never launched here.
            For Each vlDeferModule As ModuleEntry In _modules.Where(Function(m) m.IsValid())
                Try
                    ' When a matching legacy add-in is loaded, the module is disabled, flagged and
                    ' queued, and the rest of the iteration is skipped.
                    If HasLegacyAddIns(vlDeferModule.GetModule()) Then
                        Logger.Write(E_Level.Info, $"C_Host[{vlDeferModule.GetModuleId()}]: legacy add-in with matching ClientId is loaded — " &
                            "deferring Launch. The migration sweep will offer to disable it; after Inventor restart the Lorlato module will load normally.")
                        Try
                            Dim vlDefSettings As C_Settings = M_Settings.f_get(vlDeferModule.GetModuleId())
                            If vlDefSettings IsNot Nothing Then
                                ' Settings are written only when they would change. For example,
                                ' if a module is already disabled with DeferredByLegacy set, there
                                ' is no write on each start.
                                If vlDefSettings.Enabled OrElse Not vlDefSettings.DeferredByLegacy Then
                                    vlDefSettings.Enabled = False
                                    vlDefSettings.DeferredByLegacy = True
                                    M_Settings.s_write(vlDeferModule.GetModuleId(), vlDefSettings)
                                End If
                            End If
                        Catch exPersist As Exception
                            Logger.Write(E_Level.Warning, $"C_Host[{vlDeferModule.GetModuleId()}]: marking deferred — {exPersist.Message}")
                        End Try
                        'Queue the module for the batched migration prompt.
                        ScheduleDeferredLoad(vlDeferModule.GetModuleId())
                        ' Continue For skips access building and Launch, so a deferred module
                        ' never gets an entry in LaunchedModules.
                        Continue For
                    Else
                        Try
                            Dim vlClearSettings As C_Settings = M_Settings.f_get(vlDeferModule.GetModuleId())
                            ' This path undoes the deferral: once the legacy add-in is gone, the
                            ' flag is cleared and the module is re-enabled. Only modules that
                            ' carry the flag are changed.
                            If vlClearSettings IsNot Nothing AndAlso vlClearSettings.DeferredByLegacy Then
                                vlClearSettings.DeferredByLegacy = False
                                If Not vlClearSettings.Enabled Then vlClearSettings.Enabled = True
                                M_Settings.s_write(vlDeferModule.GetModuleId(), vlClearSettings)
                                Logger.Write(E_Level.Info, $"C_Host[{vlDeferModule.GetModuleId()}]: legacy gone — cleared DeferredByLegacy + restored Enabled")
                            End If
                        Catch exClear As Exception
                            Logger.Write(E_Level.Warning, $"C_Host[{vlDeferModule.GetModuleId()}]: clearing deferred — {exClear.Message}")
                        End Try
                        Try
                            ' Settings are read again here, so this check sees anything just
                            ' written by the clearing step above.
                            Dim vlPendingSettings As C_Settings = M_Settings.f_get(vlDeferModule.GetModuleId())
                            If vlPendingSettings IsNot Nothing AndAlso Not Logger.IsBlank(vlPendingSettings.PendingLegacyConfigSource) Then
                                Dim vlLegacyMig As I_LegacyMigrator = TryCast(vlDeferModule.GetModule(), I_LegacyMigrator)
                                If vlLegacyMig IsNot Nothing Then
                                    Try
                                        Logger.Write(E_Level.Info, $"C_Host[{vlDeferModule.GetModuleId()}]: deferred MigrateLegacyState({vlPendingSettings.PendingLegacyConfigSource})")
                                        vlLegacyMig.MigrateLegacyState(vlPendingSettings.PendingLegacyConfigSource)
                                    Catch exMig As Exception
                                        Logger.Write(E_Level.Warning, $"C_Host[{vlDeferModule.GetModuleId()}]: deferred MigrateLegacyState — {exMig.Message}")
                                    End Try
                                End If
                                ' The pending source is cleared whether or not a migrator exists
                                ' or the migration threw, so each pending source is attempted at
                                ' most once.
                                vlPendingSettings.PendingLegacyConfigSource = String.Empty
                                M_Settings.s_write(vlDeferModule.GetModuleId(), vlPendingSettings)
                            End If
                        Catch exPendingChk As Exception
                            Logger.Write(E_Level.Warning, $"C_Host[{vlDeferModule.GetModuleId()}]: deferred-migration check — {exPendingChk.Message}")
                        End Try
                    End If
                    'Compute module-specific C_Access
                    Dim vlAccess As C_Access = BuildModuleAccess(vlDeferModule.GetModuleId(), _relayResponse)

                    'Publish the module's access on the Broker
                    _broker.SetAccess(vlDeferModule.GetModuleId(), vlAccess)

                    'Launch — without a response the module gets a placeholder access
                    Dim vlLaunchAccess As C_Access = If(_relayResponse IsNot Nothing,
                                                        vlAccess,
                                                        New C_Access() With {
                                                            .ModuleId = vlDeferModule.GetModuleId(),
                                                            .State = E_Access.NothingRecalled})
                    ' Without a relay response, the module gets a placeholder access in the
                    ' NothingRecalled state. The broker still holds the access computed from the
                    ' Nothing response.
                    vlDeferModule.GetModule().Launch(vlLaunchAccess)
                    ' LaunchedModules is set only after Launch returns; if Launch throws, the
                    ' module is not marked.
                    LaunchedModules(vlDeferModule.GetModuleId()) = True

                    'Remember what we handed this module at boot
                    If _relayResponse IsNot Nothing Then
                        Try
                            ' Default serializer options are used. The shared SerializedAccess
                            ' dictionary is written under its own lock, and any failure is
                            ' swallowed, so a module only goes without a stored snapshot.
                            Dim vpJsonSer As String = System.Text.Json.JsonSerializer.Serialize(Of C_Access)(vlLaunchAccess, CType(Nothing, System.Text.Json.JsonSerializerOptions))
                            SyncLock SerializedAccess
                                SerializedAccess(vlDeferModule.GetModuleId()) = vpJsonSer
                            End SyncLock
                        Catch
                        End Try
                    End If

                    ' The icon and broker states differ only when no response was available and
                    ' the placeholder was used.
                    Logger.Write(E_Level.Info, $"C_Host[{vlDeferModule.GetModuleId()}]: launched (icon={vlLaunchAccess.State}, broker={vlAccess.State})")

                Catch ex As Exception
                    ' A failure while launching one module is logged, and the loop continues with
                    ' the next.
                    Logger.Write(E_Level.Warning, $"C_Host[{vlDeferModule.GetModuleId()}] launch failed: {ex.Message}")
                End Try
            Next

        Catch ex As Exception
            Logger.Write(E_Level.Error, $"C_Host.s_loadModules: {ex.Message}")
        End Try
    End Sub

#End Region

#Region "Check Updates"

    ''' <summary>Compares every loaded module's revision against the
    '''   <c>LatestRev</c> offered by Nexus. When a newer version is offered,
    '''   fetches and installs it; the update applies on the next Inventor
    '''   restart.</summary>
    Private Sub UpdateModules(ByVal keys As IList(Of String))
        ' The per-module Try lets one module's failure be logged while the remaining modules are
        ' still checked.
        Try
            ' When there is no response or no module map, nothing is compared and no notification
            ' is sent.
            If _relayResponse Is Nothing OrElse _relayResponse.Modules Is Nothing Then Return
            If _modules Is Nothing Then Return

            Dim vlInstaller As New C_Install(_pack)

            'Per-call collection of freshly-installed (moduleId, newVersion)
            'pairs, handled in one block after the module loop.
            Dim vlInstalled As New List(Of KeyValuePair(Of String, String))()

            ' Only valid entries that have a module object are checked, so ModuleRev can be read
            ' below.
            For Each vlMod As ModuleEntry In _modules.Where(Function(m) m.IsValid() AndAlso m.GetModule() IsNot Nothing)
                Try
                    'Look up the Nexus module info for this key
                    Dim vlNexusMod As C_ModRelay = Nothing
                    ' Modules missing from the response's map, or marked without an update, or
                    ' with a blank LatestRev, are skipped silently.
                    If Not _relayResponse.Modules.TryGetValue(vlMod.GetModuleId(), vlNexusMod) Then Continue For
                    If vlNexusMod Is Nothing OrElse Not vlNexusMod.HasUpdate Then Continue For
                    If Logger.IsBlank(vlNexusMod.LatestRev) Then Continue For

                    'Skip updates for modules with auto-update off, unless requested.
                    If Not IsAutoUpdateEnabled(vlMod.GetModuleId()) Then
                        ' Keys are compared with case-sensitive Equals. For example, keys {"A"}
                        ' lets module "A" update with auto-update off, but "a" would not match it.
                        If keys Is Nothing OrElse Not keys.Any(Function(x) x.Equals(vlMod.GetModuleId())) Then
                            Logger.Write(E_Level.Info, $"C_Host[{vlMod.GetModuleId()}]: auto-update off — skipping")
                            Continue For
                        End If
                    End If

                    ' A blank current revision always proceeds. Otherwise the update proceeds only
                    ' when IsOlder reports the current revision as older than LatestRev. For
                    ' example, current "1.2" with latest "1.3" continues, while "1.3" against
                    ' "1.3" is skipped.
                    Dim vlCurrentRev As String = vlMod.GetModule().ModuleRev

                    'Skip if already at or beyond the latest version
                    'If currentRev is empty (not yet installed) or older, proceed
                    If Not Logger.IsBlank(vlCurrentRev) AndAlso Not Logger.IsOlder(vlCurrentRev, vlNexusMod.LatestRev) Then
                        Continue For
                    End If

                    'Skip the download if this version is already staged.
                    Try
                        ' The staging folder is the modules root, then the module id, then the
                        ' channel. For LatestRev "2.1.0", any subfolder whose name starts with
                        ' "v2.1.0_" counts as already staged.
                        Dim vlModFolder As String = IO.Path.Combine(Logger.GetModulesRoot(), vlMod.GetModuleId(), Channel)
                        If Directory.Exists(vlModFolder) Then
                            Dim vlStagedVersion As String = Directory.EnumerateDirectories(vlModFolder, $"v{vlNexusMod.LatestRev}_*").FirstOrDefault()
                            If vlStagedVersion IsNot Nothing Then
                                Logger.Write(E_Level.Info, $"C_Host[{vlMod.GetModuleId()}]: v{vlNexusMod.LatestRev} already staged ({IO.Path.GetFileName(vlStagedVersion)}) — skip download")
                                Continue For
                            End If
                        End If
                    Catch exStaged As Exception
                        ' A failed staging check is only logged, and the update goes on to
                        ' download as if nothing were staged.
                        Logger.Write(E_Level.Warning, $"C_Host[{vlMod.GetModuleId()}] staged-version check: {exStaged.Message}")
                    End Try

                    Logger.Write(E_Level.Info, $"C_Host[{vlMod.GetModuleId()}]: update available {vlCurrentRev} → {vlNexusMod.LatestRev}")

                    Logger.Write(E_Level.Info, $"C_Host[{vlMod.GetModuleId()}]: fetching {vlNexusMod.LatestRev} ({Channel})…")

                    Dim vlFetchResult As C_FetchResponse = FetchPackage(
                        vlMod.GetModuleId(),
                        Channel,
                        vlNexusMod.LatestRev)

                    ' A missing response and a response with Ok false are both treated as a failed
                    ' fetch, and the module is skipped.
                    If vlFetchResult Is Nothing OrElse Not vlFetchResult.Ok Then
                        Dim vlErrMsg As String = If(vlFetchResult IsNot Nothing, vlFetchResult.Reason, "no response")
                        Logger.Write(E_Level.Warning, $"C_Host[{vlMod.GetModuleId()}]: fetch failed — {vlErrMsg}")
                        Continue For
                    End If

                    Dim vlShaText As String = If(vlFetchResult.Sha256, "?")
                    ' A null Sha256 is shown as "?". Math.Min keeps Substring within range for
                    ' hashes shorter than 12 characters.
                    Logger.Write(E_Level.Info, $"C_Host[{vlMod.GetModuleId()}]: fetch ok — sha256={vlShaText.Substring(0, Math.Min(12, vlShaText.Length))}…")

                    'Support date from the module's plan, when there is one.
                    Dim mModDate As Date? = Nothing
                    Try
                        ' The support date is best effort: any failure while building access
                        ' leaves it Nothing, and the install goes ahead without it.
                        Dim mAccess As C_Access = BuildModuleAccess(vlMod.GetModuleId(), _relayResponse)
                        If mAccess IsNot Nothing AndAlso mAccess.Plan IsNot Nothing Then
                            mModDate = mAccess.Plan.Support
                        End If
                    Catch
                    End Try

                    Logger.Write(E_Level.Info, $"C_Host[{vlMod.GetModuleId()}]: installing {vlNexusMod.LatestRev}…")
                    ' The install uses the version, URL and hash from the fetch result, while the
                    ' log lines and the notification list use LatestRev from the relay response.
                    Dim vlUpdateResult As C_InstallResult = vlInstaller.f_update(
                        vlMod.GetModuleId(),
                        Channel,
                        vlFetchResult.Version,
                        vlFetchResult.Url,
                        vlFetchResult.Sha256,
                        mModDate,
                        Nothing)

                    If vlUpdateResult.Success Then
                        Logger.Write(E_Level.Info,
                            $"C_Host[{vlMod.GetModuleId()}]: {vlNexusMod.LatestRev} ready — applies on next restart")
                        vlInstalled.Add(New KeyValuePair(Of String, String)(
                            vlMod.GetModuleId(), vlNexusMod.LatestRev))
                        ' FinalizeInstall runs only after a successful install, with the same
                        ' installer and support date.
                        FinalizeInstall(vlInstaller, vlMod.GetModuleId(), vlFetchResult.Version, mModDate)
                    Else
                        Logger.Write(E_Level.Warning,
                            $"C_Host[{vlMod.GetModuleId()}]: install failed — {vlUpdateResult.Reason}")
                    End If

                Catch ex As Exception
                    Logger.Write(E_Level.Error, $"C_Host[{vlMod.GetModuleId()}] update: {ex.Message}")
                End Try
            Next

            ' FilterPackageEntries runs once after the loop on the whole batch, even when the
            ' batch is empty.
            FilterPackageEntries(vlInstalled)

            'Notify once for all modules installed this cycle; empty batches stay silent.
            If vlInstalled.Count > 0 Then
                ' A copy of the list is handed to the background task, so the task does not share
                ' the list built in this call.
                Dim capturedList As List(Of KeyValuePair(Of String, String)) =
                    vlInstalled.ToList()
                ' The notification is queued on a background task, so UpdateModules returns
                ' without waiting for it.
                Threading.Tasks.Task.Run(
                    Sub()
                        InstallNotifier.s_fire_BMA_Installed(capturedList)
                    End Sub)
            End If

        Catch ex As Exception
            Logger.Write(E_Level.Error, $"C_Host.s_checkUpdates: {ex.Message}")
        End Try
    End Sub

#End Region

End Class
End Namespace
