Imports SolnoFen.Engine
Imports Xunit

Public Class StoreTests

    <Fact>
    Public Sub CachedResponseIsRecalledUntilItsGraceDaysPass()
        EngineHome.s_fresh()
        Dim fresh As New C_RelayResponse With {.ServerMoment = Date.UtcNow, .Grace_Days = 2, .RelayToken = "tok"}
        Assert.True(New C_Store(New C_Pack(), New C_Device(), "probe.state").f_save(fresh))
        Assert.Equal("tok", New C_Store(New C_Pack(), New C_Device(), "probe.state").f_recall()?.RelayToken)

        Dim stale As New C_RelayResponse With {.ServerMoment = Date.UtcNow.AddDays(-3), .Grace_Days = 2, .RelayToken = "old"}
        Assert.True(New C_Store(New C_Pack(), New C_Device(), "probe.state").f_save(stale))
        Assert.Null(New C_Store(New C_Pack(), New C_Device(), "probe.state").f_recall())
    End Sub

End Class
