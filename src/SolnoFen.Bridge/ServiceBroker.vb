Imports System.IO

Partial Friend NotInheritable Class ServiceBroker
    Implements SolnoFen.[Global].I_Broker

    Private ReadOnly _services As New Dictionary(Of String, Object)(StringComparer.OrdinalIgnoreCase)
    Private _accessByModule As New Dictionary(Of String, SolnoFen.[Global].C_Access)(StringComparer.OrdinalIgnoreCase)
    Private _relayResponse As SolnoFen.Engine.C_RelayResponse
    Private _refreshCallback As Action
    Private ReadOnly _syncRoot As New Object()
    Private _device As SolnoFen.Engine.C_Device
    Private _pack As SolnoFen.Engine.C_Pack
    Private _courier As SolnoFen.Engine.C_Courier
    Private _store As SolnoFen.Engine.C_Store
    Private _passport As SolnoFen.Engine.C_Passport
    Private _catalogClient As SolnoFen.Engine.C_CatalogClient
    Private _trialClient As SolnoFen.Engine.C_TrialClient
    Private _install As SolnoFen.Engine.C_Install
    Private _watcher As FileSystemWatcher
    Private _lastChange As DateTime = DateTime.MinValue
    Private ReadOnly _watcherLock As New Object

    Friend Sub Publish(ByVal key As String, ByVal value As Object, ByVal source As System.Reflection.Assembly) Implements SolnoFen.[Global].I_Broker.Publish
        If String.IsNullOrEmpty(key) Then Return
        _services(key) = value
    End Sub

    Friend Function Resolve(ByVal key As String) As Object Implements SolnoFen.[Global].I_Broker.Resolve
        If String.IsNullOrEmpty(key) Then Return Nothing
        Dim value As Object = Nothing
        _services.TryGetValue(key, value)
        Return value
    End Function

    Friend Function CanDo(ByVal key As String, ByVal action As String) As Boolean Implements SolnoFen.[Global].I_Broker.CanDo
        Return True
    End Function

    Private Iterator Function GetModuleNames() As IEnumerable(Of String)
        Dim oResult As HashSet(Of String) = New HashSet(Of String)(StringComparer.OrdinalIgnoreCase)
        Try
            Dim sBase As String = SolnoFen.[Global].LorlatoLib.f_modulesRoot()
            If QuaneRia.oGF.f_Directory_exists(sBase) Then
                Dim dirs() As String = Directory.GetDirectories(sBase)
                For Each dir As String In dirs
                    Dim sId As String = QuaneRia.oGF.f_FileNameWithExtension(dir)
                    If Not String.IsNullOrEmpty(sId) AndAlso (Not IsExcludedModule(sId)) Then oResult.Add(sId)
                Next
            End If
            For Each sDllModule As String In SolnoFen.Engine.M_Settings.f_moduleIds()
                If Not IsExcludedModule(sDllModule) Then oResult.Add(sDllModule)
            Next
        Catch
        End Try
        For Each result As String In oResult
            Yield result
        Next
    End Function

    ''' <summary>
    ''' Builds this seat's engine objects, recalls its last trusted relay response and publishes, under the keys the control
    ''' centre and the catalogue read, what the desktop serves without the CAD program: the catalogue and its install, trial
    ''' start, sign-in, the modules' access, its refresh and the refresh subscription. A change in the settings refreshes too.
    ''' </summary>
    Friend Sub Start()
        _pack = New SolnoFen.Engine.C_Pack()
        _device = New SolnoFen.Engine.C_Device()
        _courier = New SolnoFen.Engine.C_Courier(_pack)
        _store = New SolnoFen.Engine.C_Store(_pack, _device)
        _passport = New SolnoFen.Engine.C_Passport(_pack, _device)
        _relayResponse = _store.f_recall()
        _catalogClient = New SolnoFen.Engine.C_CatalogClient(_courier)
        _install = New SolnoFen.Engine.C_Install(_pack)
        BuildAllAccess()
        Dim catalog As New Func(Of List(Of SolnoFen.[Global].C_CatalogItem))(AddressOf _catalogClient.f_list)
        Publish(StringTable.Lookup(1110161526), catalog, Nothing)
        Publish("bridge_ia_dispo_git", catalog, Nothing)
        Publish("install_GitHub_module", New Func(Of SolnoFen.[Global].C_CatalogItem, String)(Function(item) _catalogClient.f_install(item, _install)), Nothing)
        Publish("Action:StartTrial", New Func(Of String, String, SolnoFen.[Global].C_TrialResult)(Function(moduleId, contact) SolnoFen.Engine.M_TrialFlow.f_start(_device.f_id(), moduleId, contact, _pack, _courier, NameOf(ServiceBroker))), Nothing)
        Publish("Action:TrySignInBlocking", New Func(Of String, SolnoFen.[Global].E_SignInResult)(AddressOf TrySignInBlocking), Nothing)
        Dim snapshot As New Func(Of Dictionary(Of String, SolnoFen.[Global].C_Access))(Function() _accessByModule)
        Publish("Access:Snapshot", snapshot, Nothing)
        Publish(StringTable.GetString(1110174622), snapshot, Nothing)
        Publish(StringTable.Lookup(1110176800), New Action(Sub() Task.Run(AddressOf RefreshAccess)), Nothing)
        Publish(StringTable.Lookup(1110154887), New Action(Of Action)(Sub(callback)
                                                                          SyncLock _syncRoot
                                                                              _refreshCallback = callback
                                                                          End SyncLock
                                                                      End Sub), Nothing)
        Dim settingsFolder As String = Path.Combine(SolnoFen.[Global].LorlatoLib.f_appData(), "Settings")
        SolnoFen.[Global].LorlatoLib.f_folder(settingsFolder)
        _watcher = New FileSystemWatcher(settingsFolder) With {.IncludeSubdirectories = True}
        AddHandler _watcher.Changed, AddressOf OnSettingsChanged
        AddHandler _watcher.Created, AddressOf OnSettingsChanged
        AddHandler _watcher.Deleted, AddressOf OnSettingsChanged
        _watcher.EnableRaisingEvents = True
    End Sub

    ''' <summary>Syncs with the relay; a verified answer becomes this seat's, the access is built anew and the subscriber told.</summary>
    Private Sub RefreshAccess()
        Dim response As SolnoFen.Engine.C_RelayResponse = _courier.f_sync(_device, _store)
        Dim callback As Action
        SyncLock _syncRoot
            If response IsNot Nothing Then _relayResponse = response
            BuildAllAccess()
            callback = _refreshCallback
        End SyncLock
        callback?.Invoke()
    End Sub

    ''' <summary>
    ''' The access of every module listed here, from the relay's answer by the engine's rule (a module the relay marks
    ''' active or trial is granted): any other module, or one the answer does not list, is locked.
    ''' </summary>
    Private Sub BuildAllAccess()
        Dim accessById As New Dictionary(Of String, SolnoFen.[Global].C_Access)(StringComparer.OrdinalIgnoreCase)
        For Each moduleId As String In GetModuleNames()
            Dim relay As SolnoFen.Engine.C_ModRelay = Nothing
            If _relayResponse?.Modules Is Nothing OrElse Not _relayResponse.Modules.TryGetValue(moduleId, relay) OrElse relay Is Nothing Then relay = New SolnoFen.Engine.C_ModRelay()
            accessById(moduleId) = New SolnoFen.[Global].C_Access With {.ModuleId = moduleId, .Reason = relay.Reason, .KeyReason = relay.KeyReason, .Candidates = relay.Candidates,
                .State = If(relay.State = "active", SolnoFen.[Global].E_Access.Active, If(relay.State = "trial", SolnoFen.[Global].E_Access.Trial, SolnoFen.[Global].E_Access.Locked)),
                .Plan = New SolnoFen.[Global].C_Plan With {.Label = relay.PlanLabel, .Until = relay.GoodUntil, .Support = relay.SupportUntil},
                .Trial = New SolnoFen.[Global].C_Trial With {.Active = relay.TrialDays > 0, .DaysLeft = relay.TrialDays},
                .Rights = New SolnoFen.[Global].C_Rights With {.Items = If(relay.Capabilities, New List(Of String)), .Notice = relay.Notice}}
        Next
        _accessByModule = accessById
    End Sub

    ''' <summary>Signs in with the key; when the relay grants a module, the access is refreshed.</summary>
    Private Function TrySignInBlocking(licenseKey As String) As SolnoFen.[Global].E_SignInResult
        Dim result As SolnoFen.[Global].E_SignInResult = _courier.f_signIn(_device, _store, licenseKey)
        If result = SolnoFen.[Global].E_SignInResult.Ok Then RefreshAccess()
        Return result
    End Function

    ''' <summary>A settings change (here or in the CAD program) refreshes the access; a burst within 500 ms counts once.</summary>
    Private Sub OnSettingsChanged(sender As Object, e As FileSystemEventArgs)
        SyncLock _watcherLock
            If (DateTime.UtcNow - _lastChange).TotalMilliseconds < 500 Then Return
            _lastChange = DateTime.UtcNow
        End SyncLock
        Task.Run(AddressOf RefreshAccess)
    End Sub

    ''' <summary>True while this seat holds no trusted relay response, so the first-run welcome is due.</summary>
    Friend Function IsWelcomeDue() As Boolean
        Return _relayResponse Is Nothing
    End Function

    ''' <summary>
    ''' Headless licence check, in the host's order: a valid offline passport, else the relay's answer to a
    ''' sync, else the last trusted one; valid when that answer grants a module (active or trial).
    ''' </summary>
    Friend Function zh() As Boolean
        Start()
        If FileAndHashHelpers.IsBlank(_device.f_id()) Then Return False
        If SolnoFen.Engine.C_Passport.f_exists() AndAlso _passport.f_load(_relayResponse?.RevokedCerts).Ok Then Return True
        Return SolnoFen.Engine.C_Courier.f_grants(If(_courier.f_sync(_device, _store), _relayResponse))
    End Function

    ''' <summary>The Bridge itself is never listed as a module.</summary>
    Private Function IsExcludedModule(moduleId As String) As Boolean
        Return String.Equals(moduleId, GetType(ServiceBroker).Assembly.GetName().Name, StringComparison.OrdinalIgnoreCase)
    End Function

End Class
