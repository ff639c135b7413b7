Imports System.IO
Imports System.IO.Compression
Imports System.Net
Imports System.Net.Sockets
Imports SolnoFen.Engine
Imports SolnoFen.Global
Imports Xunit

''' <summary>
''' One relay stand-in on a free loopback port, serving a folder of two module packages; ModB's carries
''' its icon, red inside a white edge.
''' </summary>
Public Class RelayFixture
    Implements IDisposable

    Friend ReadOnly Root As String = Path.Combine(Path.GetTempPath(), Path.GetRandomFileName())
    Friend ReadOnly Relay As Relay.C_RelayStandIn

    Public Sub New()
        Directory.CreateDirectory(Root)
        mPackage(Path.Combine(Root, "ModA-1.2.0.zip"), "ModA", "1.2.0")
        mPackage(Path.Combine(Root, "ModB-2.0.1.zip"), "ModB", "2.0.1", "icon.png")
        Relay = New Relay.C_RelayStandIn(f_freePort(), Root)
    End Sub

    Private Shared Sub mPackage(zipPath As String, moduleId As String, version As String, Optional icon As String = Nothing)
        Using zip = ZipFile.Open(zipPath, ZipArchiveMode.Create)
            Using w As New StreamWriter(zip.CreateEntry("_manifest.id").Open())
                w.Write($"{{""ModuleId"":""{moduleId}"",""Runtime"":""net48"",""Version"":""{version}"",""Description"":""{moduleId} tools""{If(icon Is Nothing, "", $",""Icon"":""{icon}""")}}}")
            End Using
            If icon IsNot Nothing Then
                Using bmp As New Drawing.Bitmap(16, 16), g = Drawing.Graphics.FromImage(bmp), ms As New MemoryStream(), s = zip.CreateEntry(icon).Open()
                    g.Clear(Drawing.Color.White)
                    g.FillRectangle(Drawing.Brushes.Red, 4, 4, 8, 8)
                    bmp.Save(ms, Drawing.Imaging.ImageFormat.Png)
                    ms.WriteTo(s)
                End Using
            End If
            Using w As New StreamWriter(zip.CreateEntry(moduleId & ".txt").Open())
                w.Write(moduleId)
            End Using
        End Using
    End Sub

    Friend Shared Function f_freePort() As Integer
        Dim l As New TcpListener(IPAddress.Loopback, 0)
        l.Start()
        Dim port As Integer = CType(l.LocalEndpoint, IPEndPoint).Port
        l.Stop()
        Return port
    End Function

    Public Sub Dispose() Implements IDisposable.Dispose
        Relay.Dispose()
        Directory.Delete(Root, True)
    End Sub
End Class

''' <summary>
''' The engine's network jobs through the relay stand-in, each in a fresh data folder.
''' </summary>
Public Class RelayTests
    Implements IClassFixture(Of RelayFixture), IDisposable

    Private ReadOnly m_pack As New C_Pack()
    Private ReadOnly m_device As New C_Device()

    Public Sub New(fixture As RelayFixture)
        EngineHome.s_fresh()
        Environment.SetEnvironmentVariable(C_Courier.Relay_Setting, fixture.Relay.BaseUrl)
        Environment.SetEnvironmentVariable(C_Pack.Trust_Setting, fixture.Relay.PublicKey)
    End Sub

    <Fact>
    Public Sub SignInIsRefused()
        Dim store As New C_Store(m_pack, m_device)
        Assert.Equal(E_SignInResult.Refused, New C_Courier(m_pack).f_signIn(m_device, store, "KEY-1234"))
        Assert.Equal("locked", store.f_recall().Modules("ModA").State)
    End Sub

    <Fact>
    Public Sub TrialIsRefusedWithTheRelaysReason()
        Dim result = M_TrialFlow.f_start(m_device.f_id(), "ModA", "", m_pack, New C_Courier(m_pack), "test")
        Assert.False(result.Ok)
        Assert.Equal("trial_refused", result.Reason)
    End Sub

    <Fact>
    Public Sub CatalogueListsBothPackagesWithTheirVersions()
        Dim items = New C_CatalogClient(New C_Courier(m_pack)).f_list()
        Assert.Equal({"ModA 1.2.0", "ModB 2.0.1"}, items.Select(Function(i) $"{i.ModuleId} {i.LatestRev}").OrderBy(Function(s) s))
    End Sub

    <Fact>
    Public Sub UpdateIsDownloadedAndInstalled()
        Dim client As New C_CatalogClient(New C_Courier(m_pack))
        Assert.Equal("", client.f_install(client.f_list().First(Function(i) i.ModuleId = "ModB"), New C_Install(m_pack)))
        Assert.Equal("2.0.1", C_Install.f_installedHighest("ModB", "net48"))
        Assert.Single(Directory.GetFiles(Environment.GetEnvironmentVariable("XDG_CONFIG_HOME"), "ModB.txt", SearchOption.AllDirectories))
    End Sub

    <Fact>
    Public Sub DownloadWithAnotherHashIsRefused()
        Dim fetch = New C_CatalogClient(New C_Courier(m_pack)).f_fetch("ModA", "net48", "1.2.0")
        Dim result = New C_Install(m_pack).f_update("ModA", "net48", fetch.Version, fetch.Url, New String("0"c, 64))
        Assert.Equal("SHA-256 mismatch.", result.Reason)
    End Sub

    <Fact>
    Public Sub UnreachableRelayTakesTheOfflinePath()
        Environment.SetEnvironmentVariable(C_Courier.Relay_Setting, $"http://127.0.0.1:{RelayFixture.f_freePort()}/")
        Assert.False(C_NetStatus.f_isOnlineNow(700))
        Assert.Equal(E_SignInResult.Offline, New C_Courier(m_pack).f_signIn(m_device, New C_Store(m_pack, m_device), "KEY-1234"))
        Assert.Equal(1, C_Connectivity.f_read().ConsecutiveOffline)
        Assert.Empty(New C_CatalogClient(New C_Courier(m_pack)).f_list())
    End Sub

    ' Before the first check has written connectivity.json (the first start): a new state, and nothing logged.
    <Fact>
    Public Sub TheFirstStartsConnectivityIsNewAndLogsNoError()
        Assert.Null(C_Connectivity.f_read().LastOnline)
        Assert.False(File.Exists(Path.Combine(LorlatoLib.f_tracePath(), "Trace.log")))
    End Sub

    Public Sub Dispose() Implements IDisposable.Dispose
        Environment.SetEnvironmentVariable(C_Courier.Relay_Setting, Nothing)
    End Sub
End Class
