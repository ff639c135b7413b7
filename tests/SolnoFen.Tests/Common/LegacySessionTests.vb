Imports SolnoFen.Common
Imports Xunit

Public Class LegacySessionTests

    <Fact>
    Public Sub AcceptedModulesAreKnownInAnyCaseAndPendingOnesAreDrainedOnce()
        M_LegacySession.s_markAccepted("LegacyMod")
        Assert.True(M_LegacySession.f_isAccepted("legacymod"))
        Assert.False(M_LegacySession.f_isAccepted("OtherMod"))

        M_LegacySession.s_markPending("PendingMod")
        M_LegacySession.s_markPending("pendingmod")
        Assert.Equal({"PendingMod"}, M_LegacySession.f_drainPending())
        Assert.Empty(M_LegacySession.f_drainPending())
    End Sub

End Class
