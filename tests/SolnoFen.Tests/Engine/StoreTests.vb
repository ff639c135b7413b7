Imports SolnoFen.Engine
Imports Xunit

Public Class StoreTests

    ' A recalled answer within its grace days is the relay stand-in's own (RelayTests.SignInIsRefused).
    <Fact>
    Public Sub AnswerPastItsGraceDaysIsNotRecalled()
        EngineHome.s_fresh()
        Dim stale As New C_RelayResponse With {.ServerMoment = Date.UtcNow.AddDays(-3), .Grace_Days = 2, .RelayToken = "old"}
        Assert.True(New C_Store(New C_Pack(), New C_Device(), "probe.state").f_save(stale))
        Assert.Null(New C_Store(New C_Pack(), New C_Device(), "probe.state").f_recall())
    End Sub

End Class
