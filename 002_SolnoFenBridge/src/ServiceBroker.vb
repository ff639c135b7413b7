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
            Dim sBase As String = Path.Combine(FileAndHashHelpers.GetAppDataRoot(), StringResolver.Resolve(-2098214112))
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

    ''' <summary>Builds this seat's engine objects, recalls its last trusted relay response and publishes the relay's catalogue under the control centre's key.</summary>
    Friend Sub os()
        _pack = New SolnoFen.Engine.C_Pack()
        _device = New SolnoFen.Engine.C_Device()
        _courier = New SolnoFen.Engine.C_Courier(_pack)
        _store = New SolnoFen.Engine.C_Store(_pack, _device)
        _passport = New SolnoFen.Engine.C_Passport(_pack, _device)
        _relayResponse = _store.f_recall()
        _catalogClient = New SolnoFen.Engine.C_CatalogClient(_courier)
        Publish(StringTable.Lookup(1110161526), New Func(Of List(Of SolnoFen.[Global].C_CatalogItem))(AddressOf _catalogClient.f_list), Nothing)
    End Sub

    ''' <summary>True while this seat holds no trusted relay response, so the first-run welcome is due.</summary>
    Friend Function ot() As Boolean
        Return _relayResponse Is Nothing
    End Function

    ''' <summary>
    ''' Headless licence check, in the host's order: a valid offline passport, else the relay's answer to a
    ''' sync, else the last trusted one; valid when that answer grants a module (active or trial).
    ''' </summary>
    Friend Function zh() As Boolean
        os()
        If FileAndHashHelpers.IsBlank(_device.f_id()) Then Return False
        If SolnoFen.Engine.C_Passport.f_exists() AndAlso _passport.f_load(_relayResponse?.RevokedCerts).Ok Then Return True
        Dim response As SolnoFen.Engine.C_RelayResponse = If(_courier.f_sync(_device, _store), _relayResponse)
        Return response IsNot Nothing AndAlso response.Modules IsNot Nothing AndAlso
            response.Modules.Values.Any(Function(m) m IsNot Nothing AndAlso (m.State = "active" OrElse m.State = "trial"))
    End Function

    ''' <summary>The Bridge itself is never listed as a module.</summary>
    Private Function IsExcludedModule(moduleId As String) As Boolean
        Return String.Equals(moduleId, GetType(ServiceBroker).Assembly.GetName().Name, StringComparison.OrdinalIgnoreCase)
    End Function

End Class
