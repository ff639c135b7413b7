' Starts a module's trial through a C_TrialClient built from the given pack and courier, and logs
' the outcome. When the trial was established, or is already active with days left, it also
' updates that module's stored settings so SignedOut is False and TrialOverride is True. Bad input
' and unexpected exceptions come back as a failed C_TrialResult with a short reason code instead
' of being thrown.
Imports SolnoFen.[Global]

Friend Module M_TrialFlow

    ' Starts the trial through the trial client, then clears the sign-out flag
    ' and sets the trial override when the trial is established or already active.
    Friend Function f_start(ByVal deviceId As String, ByVal moduleId As String,
                            ByVal contact As String, ByVal pack As C_Pack,
                            ByVal courier As C_Courier, ByVal callerTag As String) As C_TrialResult
        Try
            ' An empty device id gets its own reason code, "empty_device_id", apart from the other
            ' missing inputs; contact is not checked at all.
            If LorlatoLib.f_empty(deviceId) Then
                Return New C_TrialResult With {
                    .ModuleId = moduleId, .Ok = False, .DaysLeft = 0, .Reason = "empty_device_id"}
            End If
            If LorlatoLib.f_empty(moduleId) OrElse pack Is Nothing OrElse courier Is Nothing Then
                Return New C_TrialResult With {
                    .ModuleId = moduleId, .Ok = False, .DaysLeft = 0, .Reason = "missing_dependency"}
            End If
            ' ct prefixes every log line and defaults to "Security" when the caller passes no tag.
            Dim ct As String = If(LorlatoLib.f_empty(callerTag), "Security", callerTag)
            Dim trialClient As New C_TrialClient(pack, courier)
            Dim outcome As C_TrialResult = trialClient.f_start(deviceId, moduleId, contact)
            LorlatoLib.s_log(E_Level.Info,
                           String.Format("{0}: trial outcome module={1} ok={2} daysLeft={3} reason={4}",
                                         ct,
                                         moduleId,
                                         outcome.Ok,
                                         outcome.DaysLeft,
                                         outcome.Reason))

            ' Update the flags only for paths where the trial state was
            ' successfully established or is already active.
            If outcome Is Nothing Then Return outcome
            ' Continues only on Ok, or on reason "already_active" with DaysLeft above zero; for
            ' example "already_active" with DaysLeft 0 returns the outcome with settings
            ' untouched.
            If Not (outcome.Ok OrElse
                    (String.Equals(outcome.Reason, "already_active", StringComparison.Ordinal) AndAlso
                     outcome.DaysLeft > 0)) Then
                Return outcome
            End If

            ' Settings errors are caught here so they are only logged and the trial outcome is
            ' still returned to the caller.
            Try
                Dim s As C_Settings = M_Settings.f_get(moduleId)
                If s Is Nothing Then Return outcome
                ' chg records whether either flag changed, so settings are written and logged only
                ' then; if both are already set, nothing is written.
                Dim chg As Boolean = False
                ' Sign-out gate must drop whenever a trial is established
                ' or the user already holds an active trial.
                If s.SignedOut Then
                    s.SignedOut = False
                    chg = True
                End If
                ' Set the trial override latch.
                If Not s.TrialOverride Then
                    s.TrialOverride = True
                    chg = True
                End If
                If chg Then
                    M_Settings.s_write(moduleId, s)
                    LorlatoLib.s_log(E_Level.Info,
                                   String.Format("{0}: cleared activation flag module={1}", ct, moduleId))
                End If
            Catch ex As Exception
                LorlatoLib.s_log(E_Level.Warn,
                               String.Format("{0}: activation flag clear failed module={1} detail={2}",
                                             ct, moduleId, ex.Message))
            End Try

            Return outcome
        Catch ex As Exception
            ' ct is computed again because the one declared inside the Try block is out of scope
            ' here.
            Dim ct As String = If(LorlatoLib.f_empty(callerTag), "Security", callerTag)
            LorlatoLib.s_log(E_Level.Error,
                           String.Format("{0}: trial start failed module={1} detail={2}", ct, moduleId, ex.Message))
            ' Any unexpected exception becomes a failed result with reason "engine_exception".
            Return New C_TrialResult With {
                .ModuleId = moduleId, .Ok = False, .DaysLeft = 0, .Reason = "engine_exception"}
        End Try
    End Function

End Module
