Imports System.Windows.Forms
Imports SolnoFen.Engine
Imports SolnoFen.Global

Namespace Host

    ''' <summary>
    ''' Start and end of the host (Activate, Deactivate) and the members its other pieces call.
    ''' </summary>
    Partial Public Class C_Host
        Implements Inventor.ApplicationAddInServer

        Private _bootTask As Task

        Shared Sub New()
            _indexLock = New Object()
            _legacyClientMap = New Dictionary(Of String, String())(StringComparer.OrdinalIgnoreCase)
        End Sub

        Public Sub New()
            _syncLock = New Object()
            _pendingLock = New Object()
            _timerLock = New Object()
            SerializedAccess = New Dictionary(Of String, String)(StringComparer.OrdinalIgnoreCase)
            LaunchedModules = New Dictionary(Of String, Boolean)(StringComparer.OrdinalIgnoreCase)
            _activationState2 = New ActivationState()
        End Sub

        ''' <summary>
        ''' Runs on the CAD program's UI thread: builds the engine objects, loads and launches the
        ''' modules, then starts the boot checks in the background.
        ''' </summary>
        Public Sub Activate(site As Inventor.ApplicationAddInSite, firstTime As Boolean) Implements Inventor.ApplicationAddInServer.Activate
            Try
                Logger.Log(E_Level.Info, $"[C_Host] Activate, first time = {firstTime}")
                _inventorApplication = site.Application
                QuaneRia.g_inventorApplication = _inventorApplication
                Try
                    _uiControl = New Control()
                    _uiControl.CreateControl()
                Catch ex As Exception
                    ' Without a window system the UI work runs on the calling thread.
                    _uiControl = Nothing
                    Logger.Log(E_Level.Warning, $"[C_Host] No UI thread control: {ex.Message}")
                End Try
                ' The runtime folder of every module version, as in the modules' install layout.
                Channel = "Framework"
                _device = New C_Device()
                _pack = New C_Pack()
                Courier = New C_Courier(_pack)
                _store = New C_Store(_pack, _device)
                _vault = New C_Vault(_pack, _device)
                _guard = New C_Guard()
                _passport = New C_Passport(_pack, _device)
                HookAssemblyResolver()
                PurgePendingUninstalls()
                InstallPendingBundles()
                ' A module held back by a legacy add-in is queued for the migration prompt (ScheduleDeferredLoad).
                LoadModules()
                _bootTask = Task.Run(AddressOf RunStartupChecks)
            Catch ex As Exception
                Logger.Log(E_Level.Error, $"[C_Host] Activate failed: {ex.Message}")
            End Try
        End Sub

        ''' <summary>
        ''' Lets the boot checks end, stops the timers and the watcher and retires every module.
        ''' </summary>
        Public Sub Deactivate() Implements Inventor.ApplicationAddInServer.Deactivate
            Try
                ' The boot may wait for this (UI) thread, so messages are pumped meanwhile.
                While _bootTask IsNot Nothing AndAlso Not _bootTask.Wait(50)
                    If _uiControl IsNot Nothing Then Application.DoEvents()
                End While
                _idleTimer?.Dispose()
                _deferredTimer?.Dispose()
                Heartbeat?.Stop()
                _appWatcher?.Dispose()
                If _modules IsNot Nothing Then
                    For Each entry In _modules.Where(Function(e) e.IsValid() AndAlso LaunchedModules.ContainsKey(e.GetModuleId()) AndAlso LaunchedModules(e.GetModuleId()))
                        Try
                            entry.GetModule().Retire()
                            LaunchedModules(entry.GetModuleId()) = False
                            Logger.Log(E_Level.Info, $"[C_Host] Retired [{entry.GetModuleId()}].")
                        Catch ex As Exception
                            Logger.Log(E_Level.Warning, $"[C_Host] Retiring [{entry.GetModuleId()}] failed: {ex.Message}")
                        End Try
                    Next
                End If
                _activationState2.Dispose()
                _uiControl?.Dispose()
                _inventorApplication = Nothing
                Logger.Log(E_Level.Info, "[C_Host] Deactivated.")
            Catch ex As Exception
                Logger.Log(E_Level.Error, $"[C_Host] Deactivate failed: {ex.Message}")
            End Try
        End Sub

        ''' <summary>Runs the work on the UI thread and returns when it is done.</summary>
        Private Sub RunOnUiThread(work As Action)
            If _uiControl IsNot Nothing AndAlso _uiControl.IsHandleCreated AndAlso _uiControl.InvokeRequired Then
                _uiControl.Invoke(work)
            Else
                work()
            End If
        End Sub

        ''' <summary>Asks the relay for this seat's licence state; a verified answer becomes the host's response.</summary>
        Private Function SyncWithRelay(deviceId As String, attempt As Integer) As Boolean
            Dim response As C_RelayResponse = Courier.f_sync(_device, _store)
            If response Is Nothing Then Return False
            _relayResponse = response
            _autoLink = response.AutoLink
            _vaultRecord = _vault.f_retrieve()
            Threading.Interlocked.Exchange(_activationState, 1)
            Return True
        End Function

        ''' <summary>The response is past its cache hours.</summary>
        Private Function IsRelayExpired() As Boolean
            Return LorlatoLib.f_expired(_relayResponse.ServerMoment, _relayResponse.Cache_Hours)
        End Function

        ''' <summary>Syncs with the relay again and hands every module its new access.</summary>
        Friend Sub RefreshModules()
            SyncWithRelay(_device.f_id(), 0)
            RefreshAccess(_relayResponse Is Nothing)
        End Sub

        Private Sub EnsureFreshAccess()
            If _relayResponse Is Nothing OrElse IsRelayExpired() Then RefreshModules()
        End Sub

        Private Sub TryReactivate()
            RefreshModules()
        End Sub

        ''' <summary>Timer tick: a host that was not the session owner takes over once it can.</summary>
        Private Sub StopPollTimer()
            If Not _activationState2.TryActivate() Then Return
            SyncLock _timerLock
                _idleTimer?.Dispose()
            End SyncLock
            If Heartbeat Is Nothing Then StartSession()
        End Sub

        Private Sub OnPulseTick()
            If SyncWithRelay(_device.f_id(), 0) Then RefreshAccess(False)
        End Sub

        Private Sub OnPulseIdleWork()
            UpdateModules(Nothing)
        End Sub

        ''' <summary>Watches the settings, so a change made in another process reaches the modules.</summary>
        Private Sub StartWatchers()
            Dim folder = IO.Path.Combine(LorlatoLib.f_appData(), "Settings")
            LorlatoLib.f_folder(folder)
            _appWatcher = New IO.FileSystemWatcher(folder) With {.IncludeSubdirectories = True}
            AddHandler _appWatcher.Changed, AddressOf OnWatchedFileChanged
            AddHandler _appWatcher.Created, AddressOf OnWatchedFileChanged
            AddHandler _appWatcher.Deleted, AddressOf OnWatchedFileChanged
            _appWatcher.EnableRaisingEvents = True
        End Sub

        ''' <summary>The prompt for the legacy add-ins queued by ScheduleDeferredLoad.</summary>
        Private Sub ScheduleRefresh()
            RunOnUiThread(AddressOf ProcessPendingSessions)
        End Sub

        Private Sub NotifyAccessChanged(moduleId As String)
            Logger.Log(E_Level.Info, $"[C_Host] Access of [{moduleId}] changed.")
        End Sub

        Private Function HasLegacyAddIns(spark As I_Module) As Boolean
            Return CollectLegacyAddIns(spark).Count > 0
        End Function

        ''' <summary>The ClientId of a legacy add-in still loaded for the module, or empty.</summary>
        Private Function FindLegacyClientId(moduleId As String) As String
            Dim clientIds As String() = Nothing
            If Not _legacyClientMap.TryGetValue(moduleId, clientIds) Then Return String.Empty
            Return If(CollectAddInsByClientIds(moduleId, clientIds).Select(Function(b) b.ClientId).FirstOrDefault(), String.Empty)
        End Function

        ''' <summary>The CAD program's add-ins outside this install whose ClientId is one of the given ones.</summary>
        Private Function CollectAddInsByClientIds(moduleName As String, clientIds As String()) As List(Of ButtonDescriptor)
            Dim hits As New List(Of ButtonDescriptor)
            If _inventorApplication Is Nothing OrElse clientIds Is Nothing Then Return hits
            Dim wanted As New HashSet(Of String)(clientIds.Select(AddressOf NormalizeHexDigits), StringComparer.OrdinalIgnoreCase)
            Dim root = GetAddInRootFolder()
            For Each addIn As Inventor.ApplicationAddIn In _inventorApplication.ApplicationAddIns
                Dim location As String = addIn.Location
                If Not wanted.Contains(NormalizeHexDigits(addIn.ClientId)) OrElse Logger.IsEmpty(location) OrElse
                   (Not Logger.IsEmpty(root) AndAlso location.StartsWith(root, StringComparison.OrdinalIgnoreCase)) Then Continue For
                Dim files = FindFilesContainingHash(location, addIn.ClientId)
                If files.Count > 0 Then hits.Add(New ButtonDescriptor With {.ModuleName = moduleName, .ClientId = addIn.ClientId, .Location = location, .MatchingFiles = files, .DisplayName = addIn.DisplayName})
            Next
            Return hits
        End Function

        ''' <summary>Deletes the ribbon tabs that are hidden, so the reloaded modules build them anew.</summary>
        Private Function RemoveHiddenRibbonTabs() As Boolean
            For Each ribbon As Inventor.Ribbon In _inventorApplication.UserInterfaceManager.Ribbons
                For Each tab As Inventor.RibbonTab In ribbon.RibbonTabs.Cast(Of Inventor.RibbonTab).Where(Function(t) Not t.Visible).ToList()
                    tab.Delete()
                Next
            Next
            Return True
        End Function

        ''' <summary>The module ids whose settings are enabled but which are not launched yet get launched, on the UI thread.</summary>
        Private Sub LaunchEnabledModules()
            For Each moduleId In M_Settings.f_moduleIds()
                Dim launched As Boolean = False
                If M_Settings.f_get(moduleId).Enabled AndAlso Not (LaunchedModules.TryGetValue(moduleId, launched) AndAlso launched) Then
                    RunOnUiThread(Sub() ApplyModuleToggle(moduleId, True, False, False))
                End If
            Next
        End Sub

        Private Function IsAutoUpdateEnabled(moduleId As String) As Boolean
            Return M_Settings.f_get(moduleId).AutoUpdate
        End Function

        Private Function FetchPackage(moduleId As String, runtime As String, version As String) As C_FetchResponse
            Return New C_CatalogClient(Courier).f_fetch(moduleId, runtime, version)
        End Function

        Private Function GetCatalog() As List(Of C_CatalogItem)
            Return New C_CatalogClient(Courier).f_list()
        End Function

        Private Function InstallCatalogItem(item As C_CatalogItem) As String
            Return New C_CatalogClient(Courier).f_install(item, New C_Install(_pack))
        End Function

        ''' <summary>Installs the revision the licence covers (the relay's latest for the module).</summary>
        Private Function BestFitDowngrade(moduleId As String) As String
            Dim relay As C_ModRelay = Nothing
            If _relayResponse?.Modules Is Nothing OrElse Not _relayResponse.Modules.TryGetValue(moduleId, relay) Then Return "module not licensed"
            Return InstallCatalogItem(New C_CatalogItem With {.ModuleId = moduleId, .Runtime = Channel, .SelectedVersion = relay.LatestRev})
        End Function

        ''' <summary>"moduleId@version": pins the module to that version and installs it.</summary>
        Private Function InstallPinVersion(spec As String) As String
            Dim parts = If(spec, String.Empty).Split("@"c)
            If parts.Length <> 2 Then Return "expected moduleId@version"
            Dim settings = M_Settings.f_get(parts(0))
            settings.PinnedVersion = parts(1)
            M_Settings.s_write(parts(0), settings)
            Return InstallCatalogItem(New C_CatalogItem With {.ModuleId = parts(0), .Runtime = Channel, .SelectedVersion = parts(1)})
        End Function

        Private Function InstallFromFile(filePath As String) As String
            Dim result = New C_Install(_pack).f_installFromFile(filePath)
            Return If(result.Success, String.Empty, result.Reason)
        End Function

        Private Function StartTrial(moduleId As String, email As String) As C_TrialResult
            Return M_TrialFlow.f_start(_device.f_id(), moduleId, email, _pack, Courier, "C_Host")
        End Function

        ''' <summary>Records the installed version; the module shows it on its button.</summary>
        Private Sub f_revealInstalled(moduleId As String, version As String)
            Dim settings = M_Settings.f_get(moduleId)
            settings.InstalledButtonMark = version
            M_Settings.s_write(moduleId, settings)
        End Sub

        Private Sub FinalizeInstall(installer As C_Install, moduleId As String, version As String, supportEnd As Date?)
            f_revealInstalled(moduleId, version)
        End Sub

        ''' <summary>Keeps one entry per module, the last installed.</summary>
        Private Shared Sub FilterPackageEntries(entries As List(Of KeyValuePair(Of String, String)))
            Dim last = entries.GroupBy(Function(e) e.Key, StringComparer.OrdinalIgnoreCase).Select(Function(g) g.Last()).ToList()
            entries.Clear()
            entries.AddRange(last)
        End Sub

        Private Function GetFingerprintPart1() As String
            Return Environment.MachineName
        End Function

        Private Function GetFingerprintPart2() As String
            Return Environment.UserName
        End Function

        Private Function GetFingerprintPart3() As String
            Return _device.f_id()
        End Function

        ''' <summary>The shim's own update check; the relay offers no host update yet.</summary>
        Private Sub CheckForPluginUpdate()
        End Sub

        ''' <summary>Reads the catalogue once after boot, so its modules are known to the log.</summary>
        Private Sub RefreshModuleCatalog()
            Logger.Log(E_Level.Info, $"[C_Host] Catalogue: {GetCatalog().Count} module(s).")
        End Sub

        ' No desk here: IsDeskAvailable answers False, so the bridge's offline hand-off to it (OpenDesk) is not taken and
        ' the control centre opens in the CAD program; CreateDeviceModule makes no device module, PublishUiServices adds no service.
        Private Sub PublishUiServices(hostAssembly As Reflection.Assembly)
        End Sub

        Private Function CreateDeviceModule() As ModuleEntry
            Return Nothing
        End Function

        Private Sub OpenDesk()
        End Sub

        Private Function IsDeskAvailable() As Boolean
            Return False
        End Function

        Private Function TrySignInBlocking(licenseKey As String) As E_SignInResult
            Dim result = Courier.f_signIn(_device, _store, licenseKey)
            If result = E_SignInResult.Ok Then RefreshModules()
            Return result
        End Function

        Private Class ProductDeactivator
            Friend _host As C_Host
            Friend _productId As String
            Friend _forceFlag As Boolean

            Friend Sub DeactivateProduct()
                _host.ApplyModuleToggle(_productId, _forceFlag, True, True)
            End Sub
        End Class

        Private Class LicenseCheckContext
            Friend _host As C_Host
            Friend _productId As String

            ''' <summary>The background sync after the offline licence was taken.</summary>
            Friend Sub UnloadProduct()
                _host.SyncWithRelay(_productId, 0)
            End Sub
        End Class

    End Class

End Namespace
