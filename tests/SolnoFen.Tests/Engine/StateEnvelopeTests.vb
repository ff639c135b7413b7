Imports System.IO
Imports SolnoFen.Engine
Imports Xunit

Public Class StateEnvelopeTests

    <Fact>
    Public Sub SealedStateIsRecalledAndAnOlderCopyIsRefused()
        EngineHome.s_fresh()
        Dim pack As New C_Pack()
        Dim deviceId As String = New C_Device().f_id()
        Dim file As String = Path.Combine(SolnoFen.Global.LorlatoLib.f_statePath(), "probe.state")

        Assert.True(M_StateEnvelope.f_packAndWrite("first", file, deviceId, pack))
        Dim older As Byte() = IO.File.ReadAllBytes(file)
        Assert.True(M_StateEnvelope.f_packAndWrite("second", file, deviceId, pack))
        Dim recalled = M_StateEnvelope.f_readVerified(Function() IO.File.ReadAllBytes(file), "probe.state", deviceId, pack)
        Assert.Equal(M_StateEnvelope.E_Unpack.Ok, recalled.Status)
        Assert.Equal("second", recalled.Plain)
        Assert.DoesNotContain("second", Text.Encoding.UTF8.GetString(IO.File.ReadAllBytes(file)))

        IO.File.WriteAllBytes(file, older)
        Dim rolledBack = M_StateEnvelope.f_readVerified(Function() IO.File.ReadAllBytes(file), "probe.state", deviceId, pack)
        Assert.Equal(M_StateEnvelope.E_Unpack.Rollback, rolledBack.Status)
    End Sub

End Class
