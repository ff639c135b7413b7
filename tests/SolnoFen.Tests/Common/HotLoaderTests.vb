Imports System.IO
Imports SolnoFen.Common
Imports SolnoFen.Global
Imports Xunit

Public Class HotLoaderTests

    ''' <summary>What the host hands the loader: services published under a key.</summary>
    Private Class C_Broker
        Implements I_Broker
        Private ReadOnly m_services As New Dictionary(Of String, Object)()
        Public Sub Publish(key As String, value As Object, source As Reflection.Assembly) Implements I_Broker.Publish
            m_services(key) = value
        End Sub
        Public Function Resolve(key As String) As Object Implements I_Broker.Resolve
            Dim value As Object = Nothing
            m_services.TryGetValue(key, value)
            Return value
        End Function
        Public Function CanDo(key As String, action As String) As Boolean Implements I_Broker.CanDo
            Return m_services.ContainsKey(key)
        End Function
    End Class

    <Fact>
    Public Sub AModuleFromAFolderIsLoadedLaunchedAndUnloadedWithItsCommandsOnlyWhenTheGateAdmitsIt()
        Dim folder As String = Path.Combine(Path.GetTempPath(), "solnofen-tests", Guid.NewGuid().ToString("N"))
        Directory.CreateDirectory(folder)
        Dim dll As String = Path.Combine(folder, "HotModule.dll")
        File.Copy(Path.Combine(AppDomain.CurrentDomain.BaseDirectory, "HotModule.dll"), dll)
        Dim broker As New C_Broker()
        M_HotLoader.s_init(broker)
        Try
            Dim reason As String = Nothing

            broker.Publish(StringDecoder.GetString(-509941432), New Func(Of String, String, String)(Function(dir, file) "refused"), Nothing)
            Assert.Null(M_HotLoader.f_load(dll, True, reason))
            Assert.NotEmpty(reason)
            Assert.Null(AppDomain.CurrentDomain.GetData("HotModule"))

            broker.Publish(StringDecoder.GetString(-509941432), New Func(Of String, String, String)(Function(dir, file) String.Empty), Nothing)
            Dim session As C_HotSession = M_HotLoader.f_load(dll, True, reason)
            Assert.Equal("Attach Launch " & E_Access.Full.ToString(), AppDomain.CurrentDomain.GetData("HotModule"))
            Assert.Equal({session}, M_HotLoader.f_sessions())

            ' The module's button, placed on a ribbon panel under the session's client id.
            QuaneRia.g_inventorApplication = New Inventor.Application()
            Dim definitions As Inventor.ControlDefinitions = QuaneRia.g_inventorApplication.CommandManager.ControlDefinitions
            Dim button As Inventor.ButtonDefinition = definitions.AddButtonDefinition("Run", "HotModule:Run", Nothing, session.ClientId)
            Dim ribbon As Inventor.Ribbon = QuaneRia.g_inventorApplication.UserInterfaceManager.Ribbons.Store(New Inventor.Ribbon())
            ribbon.RibbonTabs.Add("Hot", "HotTab").RibbonPanels.Add("Hot", "HotPanel").CommandControls.AddButton(button)

            Dim shadow As String = Nothing
            Assert.True(M_HotLoader.f_unload(session, reason, shadow))
            Assert.EndsWith(" Retire", CStr(AppDomain.CurrentDomain.GetData("HotModule")))
            Assert.Empty(M_HotLoader.f_sessions())
            Assert.Equal(0, definitions.Count)
            Assert.True(M_HotLoader.f_probeRelease(shadow))
            Assert.False(File.Exists(shadow))
        Finally
            HotLoaderTests.s_forgetBroker()
        End Try
    End Sub

    ''' <summary>The loader keeps the first broker it is given for the process: a test's, or a test host's, must not outlive the test.</summary>
    Friend Shared Sub s_forgetBroker()
        GetType(M_HotLoader).GetField("m_broker", Reflection.BindingFlags.NonPublic Or Reflection.BindingFlags.Static).SetValue(Nothing, Nothing)
    End Sub

End Class
