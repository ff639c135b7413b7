' Computes each module's licensing access from the latest relay response, stores it in the access
' broker, and pushes it to the module on the UI thread only when its JSON form has changed.
' BuildModuleAccess is the one place that turns a relay entry into a C_Access; RefreshAccess,
' BuildAllAccess and both launch paths of ApplyModuleToggle all call it. ApplyModuleToggle loads,
' launches or retires a module while holding _pendingLock, hands modules with legacy add-ins to
' deferral or a prompt, and records launched state in LaunchedModules so that a repeated toggle
' does nothing. The pieces share _modules, the SerializedAccess cache, which is locked on itself,
' and _pendingAction, which is read under _syncLock.
Imports System.Text.Json
Imports SolnoFen.Engine
Imports SolnoFen.Global

Namespace Host

    Partial Public Class C_Host
        Implements Inventor.ApplicationAddInServer

        ''' <summary>
        ''' Target of SetAccess for every computed access. RefreshAccess and ApplyModuleToggle
        ''' return early while it is Nothing.
        ''' </summary>
        Private _broker As AccessBroker
        ''' <summary>
        ''' Used only to load a module entry from its folder when an enable request finds no usable
        ''' loaded entry.
        ''' </summary>
        Private Catalog As AddInContext
        ''' <summary>
        ''' Entries here may be Nothing, invalid or without a module, so callers filter before use.
        ''' ApplyModuleToggle replaces or appends entries after it loads a module.
        ''' </summary>
        Private _modules As List(Of ModuleEntry)
        ''' <summary>
        ''' Read under _syncLock and invoked at the end of each RefreshAccess pass. It is not
        ''' cleared there, so it runs on every refresh while it is set.
        ''' </summary>
        Private _pendingAction As Action
        Private ReadOnly _syncLock As Object
        ''' <summary>
        ''' Last JSON form of each module's access, keyed by module id. RefreshAccess uses it to
        ''' skip ApplyAccess and the change notification when the access is identical.
        ''' </summary>
        Private ReadOnly SerializedAccess As Dictionary(Of String, String)
        ''' <summary>
        ''' Module id to the enabled value of the last toggle that took effect. A missing key reads
        ''' as False, so disabling a module that was never launched returns early.
        ''' </summary>
        Private ReadOnly LaunchedModules As Dictionary(Of String, Boolean)
        ''' <summary>
        ''' Held for the whole of ApplyModuleToggle, so toggles for any module run one at a time.
        ''' </summary>
        Private ReadOnly _pendingLock As Object

        ''' <summary>
        ''' With lockAll True, every loaded module gets a plain Locked access and the relay is
        ''' ignored. With lockAll False, access comes from _relayResponse through BuildModuleAccess.
        ''' </summary>
        Private Sub RefreshAccess(ByVal lockAll As Boolean)
            Try
                If _modules Is Nothing OrElse _broker Is Nothing Then
                    Return
                End If
                ' With no relay data, BuildModuleAccess would return Locked for every module.
                ' Returning here instead keeps whatever access was last applied.
                If Not lockAll AndAlso _relayResponse Is Nothing Then
                    Return
                End If

                ' Each module has its own Try, so a failure for one module is logged and the loop
                ' goes on to the next.
                For Each entry As ModuleEntry In _modules.Where(Function(candidate) candidate.IsValid() AndAlso candidate.GetModule() IsNot Nothing)
                    Try
                        Dim access As C_Access
                        If lockAll Then
                            ' Matches the default that BuildModuleAccess starts from: Locked, an
                            ' empty plan and trial, and no rights.
                            access = New C_Access With {.ModuleId = entry.GetModuleId(), .State = E_Access.Locked, .Plan = New C_Plan(), .Trial = New C_Trial(), .Rights = New C_Rights With {.Items = New List(Of String)}}
                        Else
                            access = BuildModuleAccess(entry.GetModuleId(), _relayResponse)
                        End If

                        Try
                            ' The trial override is cleared only once the module is Active.
                            ' Settings are written only when the flag is actually set, so an
                            ' unchanged refresh does not rewrite them.
                            If access IsNot Nothing AndAlso access.State = E_Access.Active Then
                                Dim settings As C_Settings = M_Settings.f_get(entry.GetModuleId())
                                If settings IsNot Nothing AndAlso settings.TrialOverride Then
                                    settings.TrialOverride = False
                                    M_Settings.s_write(entry.GetModuleId(), settings)
                                    Logger.Log(E_Level.Info, $"[C_Host] Cleared trial override for [{entry.GetModuleId()}]; module is licensed.")
                                End If
                            End If
                        Catch ex As Exception
                            Logger.Log(E_Level.Warning, $"[C_Host] Trial override check failed for [{entry.GetModuleId()}]: {ex.Message}")
                        End Try

                        ' The broker is updated on every pass, even when the access is unchanged.
                        ' Only the push to the module is deduplicated.
                        _broker.SetAccess(entry.GetModuleId(), access)

                        Dim serialized As String = String.Empty
                        Try
                            ' If serialization fails, serialized stays empty and unchanged stays
                            ' False, so the module still receives ApplyAccess and the change
                            ' notification.
                            serialized = JsonSerializer.Serialize(access)
                        Catch
                            serialized = String.Empty
                        End Try

                        Dim unchanged As Boolean = False
                        If Not String.IsNullOrEmpty(serialized) Then
                            Dim previous As String = Nothing
                            SyncLock SerializedAccess
                                SerializedAccess.TryGetValue(entry.GetModuleId(), previous)
                            End SyncLock
                            ' Ordinal comparison of the JSON. On the first pass previous is
                            ' Nothing, so the access is stored and applied. A second identical
                            ' pass matches and is skipped.
                            If String.Equals(previous, serialized, StringComparison.Ordinal) Then
                                unchanged = True
                            Else
                                SyncLock SerializedAccess
                                    SerializedAccess(entry.GetModuleId()) = serialized
                                End SyncLock
                            End If
                        End If

                        If Not unchanged Then
                            ' These locals are captured by the lambda, so the queued UI call uses
                            ' this iteration's entry and access.
                            Dim appliedAccess As C_Access = access
                            Dim appliedEntry As ModuleEntry = entry
                            RunOnUiThread(Sub() appliedEntry.GetModule().ApplyAccess(appliedAccess))
                            NotifyAccessChanged(entry.GetModuleId())
                        End If

                        ' This block only builds a diagnostic log line. Any failure in it falls
                        ' back to a shorter line with just the state.
                        Try
                            Dim currentSettings As C_Settings = M_Settings.f_get(entry.GetModuleId())
                            Dim isSignedOut As Boolean = currentSettings IsNot Nothing AndAlso currentSettings.SignedOut
                            Dim inRelay As Boolean = False
                            Dim relayState As String = "-"
                            Dim relayPlan As String = "-"
                            Dim relayAge As String
                            If Not lockAll AndAlso _relayResponse IsNot Nothing AndAlso _relayResponse.Modules IsNot Nothing Then
                                Dim relay As C_ModRelay = Nothing
                                If _relayResponse.Modules.TryGetValue(entry.GetModuleId(), relay) AndAlso relay IsNot Nothing Then
                                    inRelay = True
                                    relayState = If(relay.State, "?")
                                    relayPlan = If(relay.PlanLabel, "?")
                                End If
                            End If
                            ' Hours since the relay's server time. For example, a ServerMoment
                            ' three hours before Logger.UtcNow logs "3.0h old".
                            relayAge = If(_relayResponse Is Nothing, "no relay", $"{(Logger.UtcNow() - _relayResponse.ServerMoment.ToUniversalTime()).TotalHours:F1}h old")
                            Logger.Log(E_Level.Info, $"[C_Host] Access for [{entry.GetModuleId()}]: {access.State}" & $" signedOut={isSignedOut} inRelay={inRelay}" & $" relayState={relayState} plan={relayPlan} relay={relayAge} lockAll={lockAll}")
                        Catch ex As Exception
                            Logger.Log(E_Level.Info, $"[C_Host] Access for [{entry.GetModuleId()}]: {access.State}")
                        End Try
                    Catch ex As Exception
                        Logger.Log(E_Level.Warning, $"[C_Host] RefreshAccess failed for [{entry.GetModuleId()}]: {ex.Message}")
                    End Try
                Next

                ' Runs once after all modules are processed. It is invoked after _syncLock is
                ' released, so the action itself can take that lock.
                Try
                    Dim pending As Action
                    SyncLock _syncLock
                        pending = _pendingAction
                    End SyncLock
                    If pending IsNot Nothing Then
                        pending.Invoke()
                    End If
                Catch ex As Exception
                    Logger.Log(E_Level.Warning, $"[C_Host] Pending action failed: {ex.Message}")
                End Try
            Catch ex As Exception
                Logger.Log(E_Level.Error, $"[C_Host] RefreshAccess error: {ex.Message}")
            End Try
        End Sub

        ''' <summary>
        ''' Starts from a Locked access with an empty plan, trial and rights. A missing relay entry
        ''' leaves it locked, and an exception is logged and returns whatever was built so far.
        ''' </summary>
        Private Function BuildModuleAccess(ByVal moduleId As String, ByVal response As C_RelayResponse) As C_Access
            Dim access As New C_Access With {.ModuleId = moduleId, .State = E_Access.Locked, .Plan = New C_Plan(), .Trial = New C_Trial(), .Rights = New C_Rights With {.Items = New List(Of String)}}
            Try
                Dim relay As C_ModRelay = Nothing
                ' True only when the response, its Modules map and the entry for this id are all
                ' present.
                Dim found As Boolean = response IsNot Nothing AndAlso response.Modules IsNot Nothing AndAlso response.Modules.TryGetValue(moduleId, relay) AndAlso relay IsNot Nothing
                Dim isFree As Boolean = found AndAlso relay IsNot Nothing AndAlso relay.IsFree
                ' A module counts as in trial when TrialDays is above zero or the state is "trial"
                ' or "trialing", compared case-insensitively.
                Dim isTrial As Boolean = found AndAlso relay IsNot Nothing AndAlso (relay.TrialDays > 0 OrElse String.Equals(relay.State, "trial", StringComparison.OrdinalIgnoreCase) OrElse String.Equals(relay.State, "trialing", StringComparison.OrdinalIgnoreCase))
                ' A signed-out user keeps the locked default unless the module is free or in
                ' trial. For example, SignedOut with IsFree False, TrialDays 0 and state "active"
                ' returns Locked.
                If M_Settings.f_get(moduleId).SignedOut AndAlso Not isFree AndAlso Not isTrial Then
                    Return access
                End If

                If found Then
                    ' ParseAccess decides the state from the relay string. Plan.Offline is set
                    ' separately when that string is "offline".
                    access.State = ParseAccess(relay.State)
                    access.Reason = If(relay.Reason, String.Empty)
                    access.KeyReason = If(relay.KeyReason, String.Empty)
                    access.Plan = New C_Plan With {.Label = relay.PlanLabel, .Until = relay.GoodUntil, .Support = relay.SupportUntil, .Offline = String.Equals(relay.State, "offline", StringComparison.OrdinalIgnoreCase)}
                    ' Trial.Active depends only on TrialDays. A "trial" state with 0 days gives an
                    ' inactive trial here, but it still passed the signed-out check above.
                    access.Trial = New C_Trial With {.Active = relay.TrialDays > 0, .DaysLeft = relay.TrialDays}
                    access.Rights = New C_Rights With {.Items = If(relay.Capabilities, New List(Of String)), .Notice = relay.Notice}
                    ' Null capability and candidate lists from the relay become empty lists.
                    access.Candidates = If(relay.Candidates, New List(Of C_LicenseCandidate))
                End If

                ' The revision check applies only to an Active grant that is not free, not in
                ' trial and has no GoodUntil date.
                If access.State = E_Access.Active AndAlso relay IsNot Nothing AndAlso Not relay.IsFree AndAlso relay.TrialDays <= 0 Then
                    If Not relay.GoodUntil.HasValue Then
                        Dim latestRev As String = If(relay.LatestRev, String.Empty).Trim()
                        Dim moduleRev As String = FindModuleRevision(moduleId)
                        ' Both revisions blank leaves the module Active. An empty latest revision
                        ' with installed "3.2" locks it. Latest "2.1" with installed "2.0" locks
                        ' it when IsRevisionMismatch reports a mismatch.
                        Dim missingLatest As Boolean = Logger.IsBlank(latestRev) AndAlso Not Logger.IsBlank(moduleRev)
                        Dim revMismatch As Boolean = Not Logger.IsBlank(latestRev) AndAlso Not Logger.IsBlank(moduleRev) AndAlso Logger.IsRevisionMismatch(latestRev, moduleRev)
                        If missingLatest OrElse revMismatch Then
                            access.State = E_Access.Locked
                            access.Reason = "Installed revision is not covered by the license."
                            ' Rights are emptied so the locked module exposes no capabilities.
                            ' Plan and Trial keep the relay values.
                            access.Rights = New C_Rights With {.Items = New List(Of String)}
                            Logger.Log(E_Level.Info, If(missingLatest, $"[C_Host] No latest revision in relay for [{moduleId}]; installed revision [{moduleRev}] locked.", $"[C_Host] [{moduleId}] latest revision [{latestRev}] differs from installed [{moduleRev}]; locked until [{latestRev}] is installed."))
                        End If
                    End If
                End If
            Catch ex As Exception
                Logger.Log(E_Level.Error, $"[C_Host] BuildModuleAccess error: {ex.Message}")
            End Try
            Return access
        End Function

        ''' <summary>
        ''' Matches the module id case-insensitively. Any exception, or no match, returns an empty
        ''' string, which BuildModuleAccess treats as an unknown installed revision and does not
        ''' lock on.
        ''' </summary>
        Private Function FindModuleRevision(ByVal moduleId As String) As String
            Try
                If _modules Is Nothing OrElse Logger.IsBlank(moduleId) Then
                    Return String.Empty
                End If
                Dim entry As ModuleEntry = _modules.FirstOrDefault(Function(candidate) candidate IsNot Nothing AndAlso String.Equals(candidate.GetModuleId(), moduleId, StringComparison.OrdinalIgnoreCase))
                If entry IsNot Nothing Then
                    Return If(entry.GetModule().ModuleRev, String.Empty)
                End If
            Catch
            End Try
            Return String.Empty
        End Function

        ''' <summary>
        ''' Includes only valid entries with a loaded module, keyed case-insensitively by the
        ''' module's own ModuleId. If two entries share an id, the later one wins.
        ''' </summary>
        Private Function GetModuleInfos() As Dictionary(Of String, C_ModuleInfo)
            Dim modInfoById As New Dictionary(Of String, C_ModuleInfo)(StringComparer.OrdinalIgnoreCase)
            Try
                If _modules Is Nothing Then
                    Return modInfoById
                End If

                For Each entry As ModuleEntry In _modules.Where(Function(candidate) candidate.IsValid() AndAlso candidate.GetModule() IsNot Nothing)
                    Dim spark As I_Module = entry.GetModule()
                    modInfoById(spark.ModuleId) = New C_ModuleInfo With {.ModuleId = spark.ModuleId, .Description = If(spark.Description, String.Empty), .Website = If(spark.Website, String.Empty)}
                Next
            Catch ex As Exception
                Logger.Log(E_Level.Error, $"[C_Host] module info error: {ex.Message}")
            End Try

            Return modInfoById
        End Function

        ''' <summary>
        ''' Unlike GetModuleInfos, this includes invalid entries. A valid entry maps to "Success";
        ''' an invalid one maps to its selection reason, or "Unknown" when that is Nothing.
        ''' </summary>
        Private Function GetModuleStatuses() As Dictionary(Of String, String)
            Dim moduleRevById As New Dictionary(Of String, String)(StringComparer.OrdinalIgnoreCase)
            Try
                If _modules Is Nothing Then
                    Return moduleRevById
                End If

                For Each prospect As ModuleEntry In _modules
                    If prospect IsNot Nothing AndAlso Not Logger.IsBlank(prospect.GetModuleId()) Then
                        moduleRevById(prospect.GetModuleId()) = If(Not prospect.IsValid(), If(prospect.GetSelectionReason(), "Unknown"), "Success")
                    End If
                Next

            Catch ex As Exception
                Logger.Log(E_Level.Error, $"G_Shield_AI: moduleRevById error: {ex.Message}")
            End Try

            Return moduleRevById
        End Function

        ''' <summary>
        ''' Keyed by the relay's module list rather than by loaded modules, so uninstalled modules
        ''' appear too. Their revision lookup returns empty, so they are never revision-locked.
        ''' Blank keys are skipped, and the result is empty when there is no relay.
        ''' </summary>
        Private Function BuildAllAccess() As Dictionary(Of String, C_Access)
            Dim accessById As New Dictionary(Of String, C_Access)(StringComparer.OrdinalIgnoreCase)

            Try
                If _relayResponse Is Nothing OrElse _relayResponse.Modules Is Nothing Then
                    Return accessById
                End If

                For Each entry In _relayResponse.Modules
                    If Logger.IsBlank(entry.Key) Then
                        Continue For
                    End If
                    accessById(entry.Key) = BuildModuleAccess(entry.Key, _relayResponse)
                Next

            Catch ex As Exception
                Logger.Log(E_Level.Error, $"[C_Host] access state error: {ex.Message}")
            End Try

            Return accessById
        End Function

        ''' <summary>
        ''' Returns a new list with the non-blank ids from the relay entry, so callers cannot change
        ''' the relay data. It is empty, never Nothing, when any input is missing.
        ''' </summary>
        Private Function GetKeyAlsoUnlocks(ByVal moduleId As String) As List(Of String)
            Dim accepted As New List(Of String)
            Try
                If Logger.IsBlank(moduleId) OrElse _relayResponse Is Nothing OrElse _relayResponse.Modules Is Nothing Then
                    Return accepted
                End If

                Dim spark As C_ModRelay = Nothing
                If Not _relayResponse.Modules.TryGetValue(moduleId, spark) OrElse spark Is Nothing OrElse spark.KeyAlsoUnlocks Is Nothing Then
                    Return accepted
                End If

                For Each entry As String In spark.KeyAlsoUnlocks
                    If Not Logger.IsBlank(entry) Then
                        accepted.Add(entry)
                    End If
                Next

            Catch ex As Exception
                Logger.Log(E_Level.Warning, $"[C_Host] KeyAlsoUnlocks snapshot error for '{moduleId}': {ex.Message}")
            End Try

            Return accepted
        End Function

        ''' <summary>
        ''' Request path with neither the legacy latch nor deferred self-heal, so it must agree with
        ''' the persisted Enabled setting.
        ''' </summary>
        Friend Sub ToggleModule(ByVal moduleId As String, ByVal enabled As Boolean)
            ApplyModuleToggle(moduleId, enabled, False, False)
        End Sub

        ''' <summary>
        ''' fromLegacyLatch skips the settings agreement check. fromDeferredSelfHeal makes the
        ''' legacy add-in cases prompt the user instead of scheduling a deferred load.
        ''' </summary>
        Friend Sub ApplyModuleToggle(ByVal moduleId As String, ByVal enabled As Boolean, ByVal fromLegacyLatch As Boolean, ByVal fromDeferredSelfHeal As Boolean)
            SyncLock _pendingLock
                Try
                    Dim selectedEntry As ModuleEntry
                    If Logger.IsBlank(moduleId) OrElse _modules Is Nothing OrElse _broker Is Nothing Then
                        Return
                    End If

                    Dim alreadyEnabled As Boolean = False
                    LaunchedModules.TryGetValue(moduleId, alreadyEnabled)
                    Dim onUiThread As Boolean = _uiControl IsNot Nothing AndAlso Not _uiControl.InvokeRequired
                    Logger.Log(E_Level.Info, $"[C_Host] Toggle [{moduleId}] enabled={enabled} tracked={alreadyEnabled}" & $" uiThread={onUiThread} thread={System.Threading.Thread.CurrentThread.ManagedThreadId}" & If(fromLegacyLatch, " (legacy latch)", String.Empty))
                    ' A request that matches the tracked state does nothing, so enabling twice
                    ' launches the module only once.
                    If alreadyEnabled = enabled Then
                        Return
                    End If

                    ' A request that contradicts the saved Enabled setting is treated as stale and
                    ' dropped. If reading the settings throws, the toggle goes ahead.
                    If Not fromLegacyLatch Then
                        Try
                            Dim settings As C_Settings = M_Settings.f_get(moduleId)
                            If settings IsNot Nothing AndAlso settings.Enabled <> enabled Then
                                Logger.Log(E_Level.Info, $"[C_Host] Toggle [{moduleId}] skipped:" & $" requested {enabled} but settings say {settings.Enabled}.")
                                Return
                            End If
                        Catch
                        End Try
                    End If

                    selectedEntry = _modules.FirstOrDefault(Function(candidate) candidate IsNot Nothing AndAlso String.Equals(candidate.GetModuleId(), moduleId, StringComparison.OrdinalIgnoreCase))

                    If enabled Then
                        ' The enable path loads the module when no valid loaded entry exists. An
                        ' already loaded module falls through to the Attach-and-launch branch
                        ' below.
                        If selectedEntry Is Nothing OrElse Not selectedEntry.IsValid() OrElse selectedEntry.GetModule() Is Nothing Then
                            Try
                                Dim moduleFolder As String = System.IO.Path.Combine(Logger.ModulesFolder(), moduleId)
                                ' The module must have a folder named by its id under
                                ' Logger.ModulesFolder(), or enabling stops here.
                                If Not System.IO.Directory.Exists(moduleFolder) Then
                                    Logger.Log(E_Level.Warning, $"[C_Host] Module folder for [{moduleId}] not found; cannot enable [{moduleId}].")
                                    Return
                                End If

                                Try
                                    ' A legacy client id found before loading stops the load. The
                                    ' settings are saved as disabled and deferred, and
                                    ' LaunchedModules is left unchanged, so a later toggle runs
                                    ' these checks again.
                                    Dim legacyClientId As String = FindLegacyClientId(moduleId)
                                    If Not Logger.IsBlank(legacyClientId) Then
                                        If M_LegacySession.f_isAccepted(moduleId) Then
                                            Logger.Log(E_Level.Info, $"[C_Host] Legacy session for [{moduleId}] already accepted; not loading.")
                                            Return
                                        End If
                                        Try
                                            Dim deferredSettings As C_Settings = M_Settings.f_get(moduleId)
                                            If deferredSettings IsNot Nothing Then
                                                deferredSettings.Enabled = False
                                                deferredSettings.DeferredByLegacy = True
                                                M_Settings.s_write(moduleId, deferredSettings)
                                            End If
                                        Catch
                                        End Try
                                        ' In self-heal mode the user is prompted on the UI thread
                                        ' with no module instance, because nothing was loaded.
                                        ' Otherwise the load is scheduled for later.
                                        If fromDeferredSelfHeal Then
                                            Logger.Log(E_Level.Info, $"[C_Host] [{moduleId}] has legacy add-in [{legacyClientId}]; prompting.")
                                            RunOnUiThread(Sub() PromptLegacyAddIn(moduleId, Nothing))
                                        Else
                                            Logger.Log(E_Level.Info, $"[C_Host] [{moduleId}] has legacy add-in [{legacyClientId}]; deferring load.")
                                            ScheduleDeferredLoad(moduleId)
                                        End If
                                        Return
                                    End If
                                Catch ex As Exception
                                    Logger.Log(E_Level.Warning, $"[C_Host] Legacy check failed for [{moduleId}]: {ex.Message}")
                                End Try

                                Dim loaded As ModuleEntry = Catalog.LoadFromFolder(moduleFolder)
                                If loaded Is Nothing OrElse Not loaded.IsValid() OrElse loaded.GetModule() Is Nothing Then
                                    Dim reason As String = If(loaded?.GetSelectionReason(), "unknown")
                                    Logger.Log(E_Level.Warning, $"[C_Host] Module [{moduleId}] failed to load: {reason}")
                                    Try
                                        ' A failed but non-null entry is still stored, so
                                        ' GetModuleStatuses can report its selection reason.
                                        If loaded IsNot Nothing Then
                                            If selectedEntry IsNot Nothing Then
                                                Dim index As Integer = _modules.IndexOf(selectedEntry)
                                                If index >= 0 Then
                                                    _modules(index) = loaded
                                                Else
                                                    _modules.Add(loaded)
                                                End If
                                            Else
                                                _modules.Add(loaded)
                                            End If
                                        End If
                                    Catch
                                    End Try
                                    Return
                                End If

                                ' Replacing the entry in place keeps its position in _modules. If
                                ' the old entry is gone, the new one is appended.
                                If selectedEntry IsNot Nothing Then
                                    Dim position As Integer = _modules.IndexOf(selectedEntry)
                                    If position >= 0 Then
                                        _modules(position) = loaded
                                    Else
                                        _modules.Add(loaded)
                                    End If
                                Else
                                    _modules.Add(loaded)
                                End If
                                selectedEntry = loaded

                                ' A second legacy check, now against the loaded module. It
                                ' persists the same deferral and passes the instance to the
                                ' prompt.
                                If HasLegacyAddIns(selectedEntry.GetModule()) Then
                                    If M_LegacySession.f_isAccepted(moduleId) Then
                                        Logger.Log(E_Level.Info, $"[C_Host] Legacy session for [{moduleId}] already accepted; not launching.")
                                        Return
                                    End If
                                    Try
                                        Dim legacySettings As C_Settings = M_Settings.f_get(moduleId)
                                        If legacySettings IsNot Nothing Then
                                            legacySettings.Enabled = False
                                            legacySettings.DeferredByLegacy = True
                                            M_Settings.s_write(moduleId, legacySettings)
                                        End If
                                    Catch
                                    End Try
                                    If fromDeferredSelfHeal Then
                                        RunOnUiThread(Sub() PromptLegacyAddIn(moduleId, selectedEntry.GetModule()))
                                    Else
                                        ScheduleDeferredLoad(moduleId)
                                    End If
                                    Return
                                End If

                                Try
                                    Dim pendingSettings As C_Settings = M_Settings.f_get(moduleId)
                                    ' One-shot migration. The source is cleared and saved even if
                                    ' migration throws or the module has no migrator, so it is
                                    ' never retried.
                                    If pendingSettings IsNot Nothing AndAlso Not Logger.IsBlank(pendingSettings.PendingLegacyConfigSource) Then
                                        Dim migrator As I_LegacyMigrator = TryCast(selectedEntry.GetModule(), I_LegacyMigrator)
                                        If migrator IsNot Nothing Then
                                            Try
                                                Logger.Log(E_Level.Info, $"[C_Host] Migrating legacy config for [{moduleId}] from [{pendingSettings.PendingLegacyConfigSource}].")
                                                migrator.MigrateLegacyState(pendingSettings.PendingLegacyConfigSource)
                                            Catch ex As Exception
                                                Logger.Log(E_Level.Warning, $"[C_Host] Legacy migration failed for [{moduleId}]: {ex.Message}")
                                            End Try
                                        End If
                                        pendingSettings.PendingLegacyConfigSource = String.Empty
                                        M_Settings.s_write(moduleId, pendingSettings)
                                    End If
                                Catch ex As Exception
                                    Logger.Log(E_Level.Warning, $"[C_Host] Pending legacy config check failed for [{moduleId}]: {ex.Message}")
                                End Try

                                ' The broker gets the computed access. Launch receives a minimal
                                ' Active access, and ApplyAccess then delivers the real one;
                                ' failures of ApplyAccess are ignored.
                                Dim moduleAccess As C_Access = BuildModuleAccess(moduleId, _relayResponse)
                                _broker.SetAccess(moduleId, moduleAccess)
                                Dim launchAccess As New C_Access With {.ModuleId = moduleId, .State = E_Access.Active}
                                selectedEntry.GetModule().Launch(launchAccess)
                                Try
                                    selectedEntry.GetModule().ApplyAccess(moduleAccess)
                                Catch
                                End Try
                                ' The module is marked as tracked only after Launch returns
                                ' without throwing.
                                LaunchedModules(moduleId) = enabled
                                Logger.Log(E_Level.Info, $"[C_Host] Loaded and launched [{moduleId}] with access {moduleAccess.State}.")
                                Return
                            Catch ex As Exception
                                Logger.Log(E_Level.Error, $"[C_Host] Enabling [{moduleId}] failed: {ex.Message}")
                                Return
                            End Try
                        End If
                    End If

                    ' Reached when disabling, or when enabling a module that was already loaded.
                    If selectedEntry Is Nothing OrElse Not selectedEntry.IsValid() OrElse selectedEntry.GetModule() Is Nothing Then
                        Logger.Log(E_Level.Info, $"[C_Host] Toggle [{moduleId}] ignored; module is not loaded.")
                        Return
                    End If

                    If Not enabled Then
                        Try
                            ' The tracked state changes only if Retire does not throw, so a failed
                            ' retire can be requested again.
                            selectedEntry.GetModule().Retire()
                            LaunchedModules(moduleId) = enabled
                            Logger.Log(E_Level.Info, $"[C_Host] Retired [{moduleId}].")
                        Catch ex As Exception
                            Logger.Log(E_Level.Error, $"[C_Host] Retiring [{moduleId}] failed: {ex.Message}")
                        End Try
                    Else
                        Try
                            ' The broker is attached before the legacy check. Unlike the load
                            ' path, this branch skips pending legacy migration and launches with
                            ' the computed access directly.
                            selectedEntry.GetModule().Attach(_broker)
                            If HasLegacyAddIns(selectedEntry.GetModule()) Then
                                If M_LegacySession.f_isAccepted(moduleId) Then
                                    Logger.Log(E_Level.Info, $"[C_Host] Legacy session for [{moduleId}] already accepted; not launching.")
                                    Return
                                End If
                                Try
                                    Dim legacySettings As C_Settings = M_Settings.f_get(moduleId)
                                    If legacySettings IsNot Nothing Then
                                        legacySettings.Enabled = False
                                        legacySettings.DeferredByLegacy = True
                                        M_Settings.s_write(moduleId, legacySettings)
                                    End If
                                Catch
                                End Try
                                If fromDeferredSelfHeal Then
                                    RunOnUiThread(Sub() PromptLegacyAddIn(moduleId, selectedEntry.GetModule()))
                                Else
                                    ScheduleDeferredLoad(moduleId)
                                End If
                                Return
                            End If

                            ' The same access goes to the broker, to Launch and to ApplyAccess.
                            ' LaunchedModules is updated only after Launch succeeds.
                            Dim grantedAccess As C_Access = BuildModuleAccess(moduleId, _relayResponse)
                            _broker.SetAccess(moduleId, grantedAccess)
                            selectedEntry.GetModule().Launch(grantedAccess)
                            Try
                                selectedEntry.GetModule().ApplyAccess(grantedAccess)
                            Catch
                            End Try
                            LaunchedModules(moduleId) = enabled
                            Logger.Log(E_Level.Info, $"[C_Host] Launched [{moduleId}].")
                        Catch ex As Exception
                            Logger.Log(E_Level.Error, $"[C_Host] Launching [{moduleId}] failed: {ex.Message}")
                        End Try
                    End If
                Catch ex As Exception
                    Logger.Log(E_Level.Error, $"[C_Host] ApplyModuleToggle error: {ex.Message}")
                End Try
            End SyncLock
        End Sub

    End Class

End Namespace
