Imports System.IO
Imports System.IO.Compression
Imports System.Windows.Forms
Imports SolnoFen.Engine
Imports SolnoFen.Global
Imports SolnoFen.Host
Imports Xunit

''' <summary>
''' The host's jobs while it runs: the test thread is the CAD program's UI thread, pumped while the
''' host works in the background; a modal prompt meanwhile is answered as the user would.
''' </summary>
Public Class HostRunTimeTests
    Implements IDisposable

    Private ReadOnly m_base As New HostTests()
    Private m_relay As Relay.C_RelayStandIn
    Private ReadOnly m_answer As New Timer With {.Interval = 100}
    Private m_reply As DialogResult = DialogResult.Yes

    Public Sub New()
        AddHandler m_answer.Tick, Sub() Application.OpenForms.Cast(Of Form)().Where(Function(f) f.Modal).ToList().ForEach(Sub(f) f.DialogResult = m_reply)
        m_answer.Start()
    End Sub

    Private Shared Function mNotes() As String
        Return CStr(AppDomain.CurrentDomain.GetData("HostModule"))
    End Function

    Private Shared Function mActivate(Optional app As Inventor.Application = Nothing) As C_Host
        Dim host As New C_Host()
        host.Activate(New Inventor.ApplicationAddInSite With {.Application = If(app, New Inventor.Application())}, True)
        Return host
    End Function

    ' Pumps the UI thread until the condition holds or the seconds pass.
    Private Shared Function f_until(condition As Func(Of Boolean), Optional seconds As Integer = 15) As Boolean
        Dim deadline As Date = Date.UtcNow.AddSeconds(seconds)
        While Not condition() AndAlso Date.UtcNow < deadline
            Application.DoEvents()
            Threading.Thread.Sleep(20)
        End While
        Return condition()
    End Function

    Private Shared Function f_service(Of T)(key As String) As T
        Return CType(CType(AppDomain.CurrentDomain.GetData("HostBroker"), I_Broker).Resolve(key), T)
    End Function

    ' A package of the test module as the relay stand-in serves it.
    Private Function f_package(moduleId As String, version As String) As String
        Dim folder As String = Directory.CreateDirectory(Path.Combine(Path.GetTempPath(), Path.GetRandomFileName())).FullName
        Using zip As ZipArchive = ZipFile.Open(Path.Combine(folder, $"{moduleId}-{version}.zip"), ZipArchiveMode.Create)
            zip.CreateEntryFromFile(Path.Combine(AppDomain.CurrentDomain.BaseDirectory, "HostModule.dll"), moduleId & ".dll")
            Using w As New StreamWriter(zip.CreateEntry("_manifest.id").Open())
                w.Write($"{{""ModuleId"":""{moduleId}"",""Runtime"":""Framework"",""Version"":""{version}""}}")
            End Using
        End Using
        m_relay = HostTests.f_relay(folder)
        Return m_relay.BaseUrl & $"files/{moduleId}-{version}.zip"
    End Function

    <Fact>
    Public Sub DisablingAModuleInItsSettingsFileRetiresItLive()
        HostTests.mInstall("Alpha")
        Dim host As C_Host = mActivate()
        ' The watcher starts at the end of the boot checks: the file is written until it is seen.
        Assert.True(f_until(Function()
                                M_Settings.s_write("Alpha", New C_Settings With {.Enabled = False})
                                Return f_until(Function() mNotes().Contains("Retire"), 1)
                            End Function))
        host.Deactivate()
    End Sub

    <Fact>
    Public Sub TheHostsServiceRetiresAndRelaunchesAModule()
        HostTests.mInstall("Alpha")
        Dim host As C_Host = mActivate()
        Dim setEnabled = f_service(Of Action(Of String, Boolean))("Action:SetModuleEnabled")
        setEnabled("Alpha", False)
        setEnabled("Alpha", True)
        Assert.Contains($"Retire Attach Launch {CInt(E_Access.Locked)} ApplyAccess {CInt(E_Access.Locked)} ", mNotes())
        host.Deactivate()
    End Sub

    <Fact>
    Public Sub AHotReloadSwapsTheModuleForItsNewestVersionFolderOnceTheTrustCheckPassesIt()
        Dim v1 As String = HostTests.mInstall("HostModule")
        Dim host As C_Host = mActivate()
        Dim v2 As String = v1.Replace("v1.0.0_test", "v2.0.0_test")
        Dim v3 As String = v1.Replace("v1.0.0_test", "v3.0.0_test")
        ' The file name the host looks for: the module's name and its hidden suffix (the id's text).
        For Each v In {v2, v3}
            Directory.CreateDirectory(v)
            File.Copy(Path.Combine(v1, "HostModule.dll"), Path.Combine(v, "HostModule-1473268316"))
        Next
        File.WriteAllText(Path.Combine(v3, "FRUECHTE_Manifest.txt"), "{""fileName"":""HostModule-1473268316""}")
        File.WriteAllText(Path.Combine(v3, "FRUECHTE_Token.txt"), "not-a-signature")
        ' Load, unload and reload under the host's hidden keys (their ids' text).
        Dim load = f_service(Of Func(Of String, String))("-1473256844")
        Dim unload = f_service(Of Func(Of String, String))("-1473256945")
        Dim reload = f_service(Of Func(Of String, String))("-1473256916")

        Assert.NotEmpty(reload("HostModule"))
        Assert.Empty(SolnoFen.Common.M_HotLoader.f_sessions())
        Directory.Delete(v3, True)
        Assert.Empty(load("HostModule"))
        Assert.StartsWith(v2, SolnoFen.Common.M_HotLoader.f_sessions().Single().DllPath)
        Assert.Contains("Retire Attach Launch", mNotes())
        Assert.Empty(unload("HostModule"))
        Assert.Empty(SolnoFen.Common.M_HotLoader.f_sessions())
        host.Deactivate()
    End Sub

    <Fact>
    Public Sub AHotLoadTakesTheVersionFolderOfTheHighestNumber()
        Dim v1 As String = HostTests.mInstall("HostModule")
        Dim host As C_Host = mActivate()
        For Each v In {v1.Replace("v1.0.0_test", "v9.0.0_test"), v1.Replace("v1.0.0_test", "v10.0.0_test")}
            Directory.CreateDirectory(v)
            File.Copy(Path.Combine(v1, "HostModule.dll"), Path.Combine(v, "HostModule-1473268316"))
        Next
        Assert.Empty(f_service(Of Func(Of String, String))("-1473256916")("HostModule"))
        Assert.StartsWith(v1.Replace("v1.0.0_test", "v10.0.0_test"), SolnoFen.Common.M_HotLoader.f_sessions().Single().DllPath)
        Assert.Empty(f_service(Of Func(Of String, String))("-1473256945")("HostModule"))
        host.Deactivate()
    End Sub

    <Fact>
    Public Sub OneHostRunsTheSessionAndAnotherTakesItOverOnItsPeriodicCheck()
        HostTests.mInstall("Alpha")
        Dim free As Func(Of Boolean) = Function()
                                           Using probe As New ActivationState()
                                               Return probe.TryActivate()
                                           End Using
                                       End Function
        ' A boot is done once its periodic check is set; the follower's 60-second check then comes at once.
        Dim timer As Reflection.FieldInfo = GetType(C_Host).GetField("_idleTimer", Reflection.BindingFlags.NonPublic Or Reflection.BindingFlags.Instance)
        Dim leader As C_Host = mActivate()
        Assert.True(f_until(Function() timer.GetValue(leader) IsNot Nothing))
        Dim follower As C_Host = mActivate()
        Assert.True(f_until(Function() timer.GetValue(follower) IsNot Nothing))
        Assert.False(free())
        leader.Deactivate()
        Assert.True(free())
        CType(timer.GetValue(follower), Threading.Timer).Change(0, Threading.Timeout.Infinite)
        Assert.True(f_until(Function() Not free()))
        follower.Deactivate()
        Assert.True(free())
    End Sub

    <Fact>
    Public Sub ANewerVersionInTheCatalogueIsInstalledWhereTheHostLoadsIt()
        Dim v1 As String = HostTests.mInstall("Alpha")
        f_package("Alpha", "2.0.0")
        Dim host As C_Host = mActivate()
        Assert.True(f_until(Function() Directory.GetFiles(Path.GetDirectoryName(v1), "Alpha.dll", SearchOption.AllDirectories).Any(Function(f) f.Contains("v2.0.0_"))))
        host.Deactivate()
    End Sub

    <Fact>
    Public Sub ABundledModuleIsInstalledAtFirstRunAndTheConsentAnswerSetsAutoUpdate()
        HostTests.mInstall("Alpha")
        Dim package As String = Path.GetTempFileName()
        Using web As New Net.WebClient()
            web.DownloadFile(f_package("Delta", "1.0.0"), package)
        End Using
        LorlatoLib.f_write(Path.Combine(LorlatoLib.f_appData(), "FirstRun", "Delta.pending"), package)
        m_reply = DialogResult.No
        Dim host As C_Host = mActivate()
        Assert.True(f_until(Function() Not M_Settings.f_get("Delta").AutoUpdate))
        Assert.Equal("1.0.0", C_Install.f_installedHighest("Delta", "Framework"))
        Assert.False(M_FirstRun.f_consentOwed())
        host.Deactivate()
    End Sub

    <Fact>
    Public Sub ALegacyAddInInTheAddInListIsMigratedOnceTheUserAgrees()
        HostTests.mInstall("HostModule")
        ' Deep enough that the host's search of the add-in's folder and its three parents stays in the temp folder.
        Dim legacy As String = Directory.CreateDirectory(Path.Combine(Path.GetTempPath(), "solnofen-tests", Path.GetRandomFileName(), "Addins", "Legacy")).FullName
        Dim clientId As String = "{6A1F2E3D-5B4C-4A39-8E27-1D0C9B8A7F60}"
        ' The add-in's manifest, under the file name the host looks for (its hidden pattern's id).
        File.WriteAllText(Path.Combine(legacy, "-1473308275"), $"<ClientId>{clientId}</ClientId>")
        Dim app As New Inventor.Application()
        app.ApplicationAddIns.Store(New Inventor.ApplicationAddIn With {.ClientId = clientId, .DisplayName = "Legacy", .Location = Path.Combine(legacy, "Legacy.dll")})
        Dim host As C_Host = mActivate(app)
        Assert.True(f_until(Function() File.Exists(Path.Combine(legacy, "-1473308275.disabled"))))
        Assert.Contains("Migrate", mNotes())
        host.Deactivate()
        ' At the next start the module, held back until then, is launched.
        AppDomain.CurrentDomain.SetData("HostModule", Nothing)
        mActivate(app).Deactivate()
        Assert.StartsWith("Attach Launch", mNotes())
    End Sub

    <Fact>
    Public Sub PendingUninstallsAndObsoleteFilesAreRemovedAtStart()
        HostTests.mInstall("Alpha")
        Dim gamma As String = Directory.CreateDirectory(Path.Combine(LorlatoLib.f_modulesRoot(), "Gamma")).FullName
        M_Settings.s_write("Gamma", New C_Settings With {.PendingUninstall = True})
        Dim obsolete As String = Path.Combine(LorlatoLib.f_statePath(), "-1473278178")
        LorlatoLib.f_write(obsolete, "old")
        mActivate().Deactivate()
        Assert.False(Directory.Exists(gamma))
        Assert.False(M_Settings.f_get("Gamma").PendingUninstall)
        Assert.False(File.Exists(obsolete))
    End Sub

    <Fact>
    Public Sub RemovingALicenceKeySignsOutEveryModuleThatSharesIt()
        HostTests.mInstall("Alpha")
        M_Settings.s_write("Kappa", New C_Settings With {.LicenseKey = "K-1"})
        M_Settings.s_write("Lambda", New C_Settings With {.LicenseKey = "K-1"})
        Dim host As C_Host = mActivate()
        Assert.Equal(2, f_service(Of Func(Of String, Integer))("Action:RemoveLicenseKey")("K-1"))
        Assert.True({"Kappa", "Lambda"}.All(Function(id) M_Settings.f_get(id).SignedOut AndAlso M_Settings.f_get(id).LicenseKey = ""))
        host.Deactivate()
    End Sub

    Public Sub Dispose() Implements IDisposable.Dispose
        m_answer.Dispose()
        m_relay?.Dispose()
        m_base.Dispose()
        AppDomain.CurrentDomain.SetData("HostBroker", Nothing)
    End Sub

End Class
