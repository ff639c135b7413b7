Imports System.IO
Imports System.IO.Compression
Imports System.Net
Imports System.Net.Sockets
Imports System.Windows.Forms
Imports SolnoFen.Bridge
Imports SolnoFen.Engine
Imports SolnoFen.Global
Imports Xunit

''' <summary>The desktop program's jobs, in a fresh data folder: the headless licence check, a second start and the services the desktop broker publishes.</summary>
Public Class DeskTests

    Private ReadOnly m_root As String = Path.Combine(Path.GetTempPath(), "solnofen-tests", Guid.NewGuid().ToString("N"))

    Public Sub New()
        Directory.CreateDirectory(m_root)
        Environment.SetEnvironmentVariable("XDG_CONFIG_HOME", Path.Combine(m_root, "config"))
        Environment.SetEnvironmentVariable("XDG_DATA_HOME", Path.Combine(m_root, "data"))
    End Sub

    <Fact>
    Public Sub HeadlessCheckAnswersInvalidWhileTheRelayRefuses()
        Dim l As New TcpListener(IPAddress.Loopback, 0)
        l.Start()
        Dim port As Integer = CType(l.LocalEndpoint, IPEndPoint).Port
        l.Stop()
        Using zip = ZipFile.Open(Path.Combine(m_root, "ModA.zip"), ZipArchiveMode.Create), w As New StreamWriter(zip.CreateEntry("_manifest.id").Open())
            w.Write("{""ModuleId"":""ModA"",""Runtime"":""net48"",""Version"":""1.0.0""}")
        End Using
        Using relay As New Relay.C_RelayStandIn(port, m_root)
            Environment.SetEnvironmentVariable(C_Courier.Relay_Setting, relay.BaseUrl)
            Environment.SetEnvironmentVariable(C_Pack.Trust_Setting, relay.PublicKey)
            M_DeskLauncher.s_runValidate()
            ' The check asked the relay, which refused ModA; that refusal is its answer.
            Assert.Equal("locked", New C_Store(New C_Pack(), New C_Device()).f_recall().Modules("ModA").State)
            Assert.False(New ServiceBroker().zh())
        End Using
    End Sub

    <Fact>
    Public Sub ASecondStartInTheSameProcessOpensNoSecondWindow()
        ' The first start holds the instance; the second gets the information box (closed here) and returns.
        ' The instance is let go at the end, as the first start's window does when it closes.
        Assert.True(MainForm.TryAcquireInstance())
        Dim seen As New List(Of String)
        Dim closer As New Timer With {.Interval = 300}
        AddHandler closer.Tick, Sub()
                                    For Each f As Form In Application.OpenForms.Cast(Of Form)().ToList()
                                        seen.Add(f.GetType().Name)
                                        f.Close()
                                    Next
                                End Sub
        closer.Start()
        Try
            M_DeskLauncher.s_run()
        Finally
            closer.Stop()
            GetType(MainForm).GetMethod("ReleaseInstance", Reflection.BindingFlags.NonPublic Or Reflection.BindingFlags.Static).Invoke(Nothing, Nothing)
        End Try
        Assert.Equal({"MessageBoxForm"}, seen.Distinct().ToArray())
    End Sub

    <Fact>
    Public Sub TheDesktopBrokerServesTheCatalogueAndItsInstallTheRelaysRefusalsAndTheAccessRefreshedOnRequestAndOnASettingsChange()
        Using fixture As New RelayFixture()
            Environment.SetEnvironmentVariable(C_Courier.Relay_Setting, fixture.Relay.BaseUrl)
            Environment.SetEnvironmentVariable(C_Pack.Trust_Setting, fixture.Relay.PublicKey)
            M_Settings.s_write("ModA", New C_Settings())
            Dim broker As New ServiceBroker()
            broker.Start()
            ' Resolved and cast as the catalogue window and the control centre do.
            Dim catalog As List(Of C_CatalogItem) = TryCast(broker.Resolve("bridge_ia_dispo_git"), Func(Of List(Of C_CatalogItem)))()
            Assert.Equal({"ModA", "ModB"}, catalog.Select(Function(i) i.ModuleId).OrderBy(Function(id) id))
            Assert.Equal("", TryCast(broker.Resolve("install_GitHub_module"), Func(Of C_CatalogItem, String))(catalog.Single(Function(i) i.ModuleId = "ModB")))
            Assert.Equal(E_SignInResult.Refused, TryCast(broker.Resolve("Action:TrySignInBlocking"), Func(Of String, E_SignInResult))("KEY-A"))
            Dim trial As C_TrialResult = TryCast(broker.Resolve("Action:StartTrial"), Func(Of String, String, C_TrialResult))("ModA", "user@example.org")
            Assert.Equal("False trial_refused", $"{trial.Ok} {trial.Reason}")
            Dim refreshed As New Threading.AutoResetEvent(False)
            TryCast(broker.Resolve(Global.StringTable.Lookup(1110154887)), Action(Of Action))(Sub() refreshed.Set())
            TryCast(broker.Resolve(Global.StringTable.Lookup(1110176800)), Action)()
            Assert.True(refreshed.WaitOne(15000))
            Dim snapshot = TryCast(broker.Resolve("Access:Snapshot"), Func(Of Dictionary(Of String, C_Access)))
            Assert.Equal({CObj(E_Access.Locked), "refused"}, {CObj(snapshot()("ModA").State), snapshot()("ModA").Reason})
            Threading.Thread.Sleep(600)
            refreshed.Reset()
            M_Settings.s_write("ModC", New C_Settings())
            Assert.True(refreshed.WaitOne(15000))
            Assert.Equal(E_Access.Locked, snapshot()("ModC").State)
        End Using
    End Sub

    ' The headless check saves the stand-in's refusal, which leaves AutoLink off: closing then sends the relay no notice.
    <Fact>
    Public Sub ClosingAfterTheRelaysSavedAnswerSendsNoNotice()
        Using relay As Relay.C_RelayStandIn = HostTests.f_relay(m_root)
            M_DeskLauncher.s_runValidate()
        End Using
        Dim closing As New TcpListener(IPAddress.Loopback, 0)
        closing.Start()
        Environment.SetEnvironmentVariable(C_Courier.Relay_Setting, "http://127.0.0.1:" & CType(closing.LocalEndpoint, IPEndPoint).Port)
        GetType(M_DeskLauncher).GetMethod("m_NotifyServerClosing", Reflection.BindingFlags.NonPublic Or Reflection.BindingFlags.Static).Invoke(Nothing, Nothing)
        Assert.False(closing.Pending())
        closing.Stop()
    End Sub

    ' A module folder that has no settings file yet, in the folder the host loads from: its row is locked, as the relay's answer is missing.
    <Fact>
    Public Sub AModuleFolderWithoutSettingsIsLockedInTheDesktopControlCentre()
        BridgeUi.s_run(Sub()
                           Directory.CreateDirectory(Path.Combine(LorlatoLib.f_modulesRoot(), "ModA", "Framework", "v1.2.0_20250101"))
                           Dim broker As New ServiceBroker()
                           broker.Start()
                           Dim frm As MainForm = BridgeUi.f_open(broker)
                           Assert.Equal({CObj(E_Access.Locked), Global.StringTable.Lookup(1110176762)}, {CObj(BridgeUi.f_row(frm, "ModA").State), frm.retryLabel.Text})
                       End Sub)
    End Sub

    ' The data folder cannot be made, as a file stands in its place: the check still ends.
    <Fact>
    Public Sub TheHeadlessCheckEndsWhenItsDataFolderCannotBeMade()
        File.WriteAllText(Path.Combine(m_root, "config"), String.Empty)
        M_DeskLauncher.s_runValidate()
    End Sub

End Class
