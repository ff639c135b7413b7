Imports System.IO
Imports System.Net
Imports System.Net.Sockets
Imports SolnoFen.Engine
Imports SolnoFen.Global
Imports SolnoFen.Host
Imports Xunit

''' <summary>
''' The host as the CAD program starts it: the test module installed in a fresh modules folder, the
''' relay stand-in refusing every licence, Activate, then Deactivate (which lets the boot checks end).
''' </summary>
Public Class HostTests
    Implements IDisposable

    Private ReadOnly m_relay As Relay.C_RelayStandIn

    Public Sub New()
        EngineHome.s_fresh()
        AppDomain.CurrentDomain.SetData("HostModule", Nothing)
        m_relay = f_relay(Directory.CreateDirectory(Path.Combine(Path.GetTempPath(), Path.GetRandomFileName())).FullName)
    End Sub

    ' The relay stand-in on a free port serving the packages of the folder, the engine pointed at it.
    Friend Shared Function f_relay(packages As String) As Relay.C_RelayStandIn
        Dim l As New TcpListener(IPAddress.Loopback, 0)
        l.Start()
        Dim port As Integer = CType(l.LocalEndpoint, IPEndPoint).Port
        l.Stop()
        Dim relay As New Relay.C_RelayStandIn(port, packages)
        Environment.SetEnvironmentVariable(C_Courier.Relay_Setting, relay.BaseUrl)
        Environment.SetEnvironmentVariable(C_Pack.Trust_Setting, relay.PublicKey)
        Return relay
    End Function

    ' Modules\{id}\Framework\v1.0.0_test\{id}.dll, the layout the host loads.
    Friend Shared Function mInstall(moduleId As String) As String
        Dim version As String = Path.Combine(LorlatoLib.f_appData(), "Modules", moduleId, "Framework", "v1.0.0_test")
        Directory.CreateDirectory(version)
        File.Copy(Path.Combine(AppDomain.CurrentDomain.BaseDirectory, "HostModule.dll"), Path.Combine(version, moduleId & ".dll"))
        Return version
    End Function

    Private Shared Function mRun() As String
        Dim host As New C_Host()
        host.Activate(New Inventor.ApplicationAddInSite With {.Application = New Inventor.Application()}, True)
        host.Deactivate()
        Return CStr(AppDomain.CurrentDomain.GetData("HostModule"))
    End Function

    <Fact>
    Public Sub ActivationLaunchesTheModuleAndLocksItWithoutLicence()
        mInstall("Alpha")
        Assert.StartsWith($"Attach Launch {CInt(E_Access.NothingRecalled)} ApplyAccess {CInt(E_Access.Locked)} ", mRun())
    End Sub

    <Fact>
    Public Sub ModuleVersionFolderFailingTheTrustCheckIsNotLoaded()
        mInstall("Alpha")
        Dim signed As String = mInstall("Beta")
        File.WriteAllText(Path.Combine(signed, "FRUECHTE_Manifest.txt"), "{""fileName"":""Beta.dll""}")
        File.WriteAllText(Path.Combine(signed, "FRUECHTE_Token.txt"), "not-a-signature")
        Assert.Equal(1, mRun().Split(" "c).Count(Function(w) w = "Attach"))
    End Sub

    <Fact>
    Public Sub DeactivateRetiresEveryModule()
        mInstall("Alpha")
        mInstall("Beta")
        Assert.Equal(2, mRun().Split(" "c).Count(Function(w) w = "Retire"))
    End Sub

    Public Sub Dispose() Implements IDisposable.Dispose
        m_relay.Dispose()
        HotLoaderTests.s_forgetBroker()
        Environment.SetEnvironmentVariable(C_Courier.Relay_Setting, Nothing)
    End Sub

End Class
