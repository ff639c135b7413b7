Imports System.IO
Imports SolnoFen.Host
Imports Xunit

''' <summary>
''' The shim as the CAD program loads it: the host in the newest version folder below its own folder.
''' </summary>
Public Class ShimTests
    Implements IDisposable

    Private ReadOnly m_hostRoot As String = Path.Combine(Path.GetDirectoryName(GetType(C_Shim).Assembly.Location), "SolnoFen.Host")

    Public Sub New()
        EngineHome.s_fresh()
        AppDomain.CurrentDomain.SetData("HostModule", Nothing)
        Dim version As String = Path.Combine(SolnoFen.Global.LorlatoLib.f_appData(), "Modules", "Alpha", "Framework", "v1.0.0_test")
        Directory.CreateDirectory(version)
        File.Copy(Path.Combine(AppDomain.CurrentDomain.BaseDirectory, "HostModule.dll"), Path.Combine(version, "Alpha.dll"))
    End Sub

    Private Function mRun(signed As Boolean) As String
        Dim version As String = Path.Combine(m_hostRoot, "_Inventor Libraries", "v1.0.0_test")
        Directory.CreateDirectory(version)
        File.Copy(Path.Combine(AppDomain.CurrentDomain.BaseDirectory, "SolnoFen.dll"), Path.Combine(version, "SolnoFen.dll"), True)
        If signed Then
            File.WriteAllText(Path.Combine(version, "FRUECHTE_Manifest.txt"), "{""fileName"":""SolnoFen.dll""}")
            File.WriteAllText(Path.Combine(version, "FRUECHTE_Token.txt"), "not-a-signature")
        End If
        Dim shim As New C_Shim()
        shim.Activate(New Inventor.ApplicationAddInSite With {.Application = New Inventor.Application()}, True)
        shim.Deactivate()
        Return CStr(AppDomain.CurrentDomain.GetData("HostModule"))
    End Function

    <Fact>
    Public Sub HostInAVersionFolderFailingTheTrustCheckIsNotLoaded()
        Assert.Contains("Launch", mRun(False))
        AppDomain.CurrentDomain.SetData("HostModule", Nothing)
        Assert.Null(mRun(True))
    End Sub

    Public Sub Dispose() Implements IDisposable.Dispose
        Directory.Delete(m_hostRoot, True)
        HotLoaderTests.s_forgetBroker()
    End Sub

End Class
