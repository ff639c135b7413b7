Imports SolnoFen.Engine
Imports SolnoFen.Global

Namespace Host

    ''' <summary>
    ''' The service registry the host hands to every module, with the access last set per module.
    ''' </summary>
    Friend NotInheritable Class AccessBroker
        Implements I_Broker

        Private ReadOnly _services As New Concurrent.ConcurrentDictionary(Of String, Object)(StringComparer.OrdinalIgnoreCase)
        Private ReadOnly _access As New Concurrent.ConcurrentDictionary(Of String, C_Access)(StringComparer.OrdinalIgnoreCase)

        Public Sub Publish(key As String, value As Object, source As Reflection.Assembly) Implements I_Broker.Publish
            If Not String.IsNullOrEmpty(key) Then _services(key) = value
        End Sub

        Public Function Resolve(key As String) As Object Implements I_Broker.Resolve
            Dim value As Object = Nothing
            If Not String.IsNullOrEmpty(key) Then _services.TryGetValue(key, value)
            Return value
        End Function

        ''' <summary>True when the module's current access grants the capability.</summary>
        Public Function CanDo(key As String, action As String) As Boolean Implements I_Broker.CanDo
            Dim access As C_Access = Nothing
            Return _access.TryGetValue(key, access) AndAlso access.Rights?.Items IsNot Nothing AndAlso access.Rights.Items.Contains(action, StringComparer.OrdinalIgnoreCase)
        End Function

        Friend Sub SetAccess(moduleId As String, access As C_Access)
            If Not String.IsNullOrEmpty(moduleId) Then _access(moduleId) = access
        End Sub

    End Class

    ''' <summary>One module folder: the module it loaded, or why it has none.</summary>
    Friend NotInheritable Class ModuleEntry

        Private ReadOnly _moduleId As String
        Private ReadOnly _module As I_Module
        Private ReadOnly _reason As String

        Friend Sub New(moduleId As String, loaded As I_Module, reason As String)
            _moduleId = moduleId
            _module = loaded
            _reason = reason
        End Sub

        Friend Function GetModuleId() As String
            Return _moduleId
        End Function

        Friend Function GetModule() As I_Module
            Return _module
        End Function

        Friend Function IsValid() As Boolean
            Return _module IsNot Nothing
        End Function

        Friend Function GetSelectionReason() As String
            Return _reason
        End Function

    End Class

    ''' <summary>
    ''' Loads the modules: Modules\{id}\{channel}\v{version}_…\{id}.dll, the newest version, once the
    ''' broker's trust check has passed it; the module's I_Module class is created and attached.
    ''' A module disabled only while a legacy add-in held it back is loaded too (the host relaunches it once that is gone).
    ''' </summary>
    Friend NotInheritable Class AddInContext

        Private ReadOnly _broker As AccessBroker
        Private ReadOnly _channel As String
        Private _filter As Func(Of String, Boolean)
        Private _progress As Action

        Friend Sub New(broker As AccessBroker, channel As String, relay As C_RelayResponse, options As Object)
            _broker = broker
            _channel = channel
        End Sub

        ''' <summary>A module whose name the filter answers True for is not loaded.</summary>
        Friend Sub SetFilter(filter As Func(Of String, Boolean))
            _filter = filter
        End Sub

        Friend Sub SetProgress(progress As Action)
            _progress = progress
        End Sub

        ''' <summary>A file without a manifest may load unless the shim's trust rules require one.</summary>
        Friend Shared Function AllowsUnverified(filePath As String) As Boolean
            Return Not C_Trust.k_requireManifest
        End Function

        Friend Function LoadModules() As List(Of ModuleEntry)
            Dim entries As New List(Of ModuleEntry)
            Dim root = Logger.GetModulesRoot()
            If Not IO.Directory.Exists(root) Then Return entries
            For Each folder In IO.Directory.GetDirectories(root)
                Dim moduleId = IO.Path.GetFileName(folder)
                If _filter IsNot Nothing AndAlso _filter(moduleId) Then
                    entries.Add(New ModuleEntry(moduleId, Nothing, "deferred — legacy predecessor still loaded"))
                ElseIf Not M_Settings.f_get(moduleId).Enabled AndAlso Not M_Settings.f_get(moduleId).DeferredByLegacy Then
                    entries.Add(New ModuleEntry(moduleId, Nothing, "disabled"))
                Else
                    entries.Add(LoadFromFolder(folder))
                End If
                _progress?.Invoke()
            Next
            Return entries
        End Function

        Friend Function LoadFromFolder(folder As String) As ModuleEntry
            Dim moduleId = IO.Path.GetFileName(folder)
            Try
                Dim versions = IO.Path.Combine(folder, _channel)
                Dim versionFolder = If(IO.Directory.Exists(versions), Logger.NewestVersionFolder(IO.Directory.GetDirectories(versions).ToList()), Nothing)
                If versionFolder Is Nothing Then Return New ModuleEntry(moduleId, Nothing, "no version folder")
                Dim dll = IO.Path.Combine(versionFolder, moduleId & ".dll")
                Dim gate = TryCast(_broker.Resolve(StringDecoder.GetString(-509941432)), Func(Of String, String, String))
                Dim refusal = If(gate Is Nothing, "no trust check", gate(versionFolder, dll))
                If Not Logger.IsEmpty(refusal) Then
                    Logger.Log(E_Level.Warning, $"[AddInContext] [{moduleId}] not loaded ({refusal})")
                    Return New ModuleEntry(moduleId, Nothing, refusal)
                End If
                Dim moduleType = Reflection.Assembly.LoadFrom(dll).GetTypes().FirstOrDefault(Function(t) GetType(I_Module).IsAssignableFrom(t) AndAlso Not t.IsAbstract AndAlso Not t.IsInterface)
                If moduleType Is Nothing Then Return New ModuleEntry(moduleId, Nothing, "no I_Module in " & dll)
                Dim loaded = DirectCast(Activator.CreateInstance(moduleType), I_Module)
                loaded.Attach(_broker)
                Logger.Log(E_Level.Info, $"[AddInContext] Loaded [{moduleId}] {loaded.ModuleRev} from {versionFolder}")
                Return New ModuleEntry(moduleId, loaded, "Success")
            Catch ex As Exception
                Logger.Log(E_Level.Warning, $"[AddInContext] [{moduleId}] failed to load: {ex.Message}")
                Return New ModuleEntry(moduleId, Nothing, ex.Message)
            End Try
        End Function

    End Class

    ''' <summary>
    ''' One live host per machine runs the session (heartbeat and updates): the one holding the lock file.
    ''' </summary>
    Friend NotInheritable Class ActivationState
        Implements IDisposable

        Private _lock As IO.FileStream

        Friend Function TryActivate() As Boolean
            If _lock Is Nothing Then
                Try
                    LorlatoLib.f_folder(LorlatoLib.f_statePath())
                    _lock = New IO.FileStream(IO.Path.Combine(LorlatoLib.f_statePath(), "host.lock"), IO.FileMode.OpenOrCreate, IO.FileAccess.ReadWrite, IO.FileShare.None)
                    ' Mono keeps the share mode within the process; the byte lock holds between processes.
                    _lock.Lock(0, 1)
                Catch
                    Dispose()
                End Try
            End If
            Return _lock IsNot Nothing
        End Function

        Public Sub Dispose() Implements IDisposable.Dispose
            _lock?.Dispose()
            _lock = Nothing
        End Sub

    End Class

    ''' <summary>The relay heartbeat: every few minutes the hot callback, then the cold one.</summary>
    Friend NotInheritable Class HeartbeatScheduler

        Private ReadOnly _period As TimeSpan
        Private ReadOnly _hot As Action
        Private ReadOnly _cold As Action
        Private _timer As Threading.Timer

        Friend Sub New(courier As C_Courier, pack As C_Pack, device As C_Device, vault As C_Vault, guard As C_Guard, broker As AccessBroker, modules As List(Of ModuleEntry),
                       record As C_VaultRecord, relayToken As String, minutes As Integer, hot As Action, cold As Action)
            _period = TimeSpan.FromMinutes(minutes)
            _hot = hot
            _cold = cold
        End Sub

        Friend Sub Start()
            _timer = New Threading.Timer(Sub(state)
                                             _hot()
                                             _cold()
                                         End Sub, Nothing, _period, _period)
        End Sub

        Friend Sub [Stop]()
            _timer?.Dispose()
        End Sub

    End Class

    ''' <summary>Announces the module versions installed in one update pass.</summary>
    Friend NotInheritable Class InstallNotifier

        Friend Shared Sub s_fire_BMA_Installed(installed As List(Of KeyValuePair(Of String, String)))
            For Each entry In installed
                Logger.Log(E_Level.Info, $"[C_Host] [{entry.Key}] {entry.Value} installed; it loads on the next start.")
            Next
        End Sub

    End Class

End Namespace
