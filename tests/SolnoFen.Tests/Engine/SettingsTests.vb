Imports System.IO
Imports SolnoFen.Engine
Imports Xunit

Public Class SettingsTests

    <Fact>
    Public Sub ModuleSettingsAreWrittenAndReadBack()
        EngineHome.s_fresh()
        Assert.True(M_Settings.f_get("modA").Enabled)
        M_Settings.s_write("modA", New C_Settings With {.LicenseKey = "K-1", .AutoUpdate = False, .TrialOverride = True})

        Dim back As C_Settings = M_Settings.f_get("modA")
        Assert.Equal("K-1", back.LicenseKey)
        Assert.False(back.AutoUpdate)
        Assert.True(back.TrialOverride)
        Assert.DoesNotContain("TrialOverride", File.ReadAllText(Path.Combine(SolnoFen.Global.LorlatoLib.f_settingsPath("modA"), "settings.json")))
        Assert.Equal({"modA"}, M_Settings.f_moduleIds())
    End Sub

    ' A data folder that cannot be made (here the config folder is a file) fails the job, and the process lives on.
    <Fact>
    Public Sub AnUncreatableDataFolderFailsTheJobWithoutEndingTheProcess()
        EngineHome.s_fresh()
        Dim config As String = Environment.GetEnvironmentVariable("XDG_CONFIG_HOME")
        Directory.CreateDirectory(Path.GetDirectoryName(config))
        File.WriteAllText(config, "")
        Assert.Empty(M_Settings.f_moduleIds())
        Assert.ThrowsAny(Of IOException)(Function() M_Settings.f_get("modA"))
    End Sub

    <Fact>
    Public Sub LoadedSeatAndKeyRecordsKeepCaseInsensitiveKeys()
        Dim seat = SolnoFen.Global.LorlatoLib.f_parse(Of C_SeatRecord)("{""modules"":{""ModA"":true},""trialOverride"":{""ModA"":true}}")
        Assert.True(seat.Modules("moda") AndAlso seat.TrialOverride("MODA"))
        Dim keys = SolnoFen.Global.LorlatoLib.f_parse(Of C_KeyStore)("{""keys"":{""K-A"":{""autoSignIn"":true}}}")
        Assert.True(keys.Keys("k-a").AutoSignIn)
    End Sub

End Class
