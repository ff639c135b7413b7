Imports System.IO
Imports System.IO.Compression
Imports System.Security.Cryptography
Imports System.Text
Imports SolnoFen.Engine
Imports Xunit

Public Class InstallTests

    ' The publisher's key of the test packages: it signs their manifests and nothing else.
    Private Shared ReadOnly Publisher As RSA = RSA.Create(2048)

    ' A package of two files; tamper alters one file after the manifest was made.
    Private Shared Function f_package(Optional tamper As Boolean = False, Optional signer As RSA = Nothing) As String
        Dim files As New Dictionary(Of String, Byte()) From {{"modA.dll", {1, 2, 3}}, {"modA.json", Encoding.UTF8.GetBytes("{}")}}
        Dim entries = files.Select(Function(f) $"{{""Path"":""{f.Key}"",""Sha256"":""{SolnoFen.Global.LorlatoLib.f_hash(f.Value)}"",""Dest"":""""}}")
        Dim manifest As Byte() = Encoding.UTF8.GetBytes($"{{""ModuleId"":""modA"",""Runtime"":""net48"",""Version"":""1.2.3"",""BuiltAt"":""2026-01-01T00:00:00Z"",""Files"":[{String.Join(",", entries)}]}}")
        If tamper Then files("modA.dll") = {9, 9, 9}
        Dim pkg As String = Path.Combine(Path.GetTempPath(), Guid.NewGuid().ToString("N") & ".zip")
        Using zip As ZipArchive = ZipFile.Open(pkg, ZipArchiveMode.Create)
            files("_manifest.id") = manifest
            files("_manifest.sig") = Encoding.UTF8.GetBytes(Convert.ToBase64String(If(signer, Publisher).SignData(manifest, HashAlgorithmName.SHA256, RSASignaturePadding.Pkcs1)))
            For Each f In files
                Using s As Stream = zip.CreateEntry(f.Key).Open()
                    s.Write(f.Value, 0, f.Value.Length)
                End Using
            Next
        End Using
        Return pkg
    End Function

    <Fact>
    Public Sub SignedPackageInstallsAndAlteredOrForgedOneIsRefused()
        EngineHome.s_fresh()
        Environment.SetEnvironmentVariable(C_Pack.Trust_Setting, Convert.ToBase64String(Publisher.ExportParameters(False).Modulus).TrimEnd("="c).Replace("+"c, "-"c).Replace("/"c, "_"c))
        Dim install As New C_Install(New C_Pack())
        Dim ok = install.f_installFromFile(f_package())
        Assert.True(ok.Success, ok.Reason)
        Assert.Equal({1, 2, 3}, File.ReadAllBytes(Path.Combine(ok.DestDir, "modA.dll")).Select(Function(b) CInt(b)))
        Assert.True(File.Exists(Path.Combine(ok.DestDir, "modA.json")))
        Assert.Equal("1.2.3", C_Install.f_installedHighest("modA", "net48"))

        Assert.StartsWith("SHA-256 mismatch", install.f_installFromFile(f_package(tamper:=True)).Reason)
        Using forger As RSA = RSA.Create(2048)
            Assert.False(install.f_installFromFile(f_package(signer:=forger)).Success)
        End Using
    End Sub

End Class
