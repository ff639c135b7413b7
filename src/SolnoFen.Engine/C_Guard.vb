Imports SolnoFen.Global

''' <summary>
''' Integrity check at boot: the local clock against the relay's moment, and the vault record's
''' validity. The host only logs what it finds.
''' </summary>
Friend Class C_Guard

    Friend Function f_evaluate(record As C_VaultRecord, serverMoment As Date?) As C_GuardResult
        Dim result As New C_GuardResult
        ' A clock set back more than an hour behind the relay's last moment is a rollback.
        If serverMoment.HasValue AndAlso LorlatoLib.f_now() < serverMoment.Value.ToUniversalTime().AddHours(-1) Then result.Issues.Add("clock_rollback")
        If record IsNot Nothing AndAlso LorlatoLib.f_now() > record.ValidUntil.ToUniversalTime() Then result.Issues.Add("vault_expired")
        Return result
    End Function

End Class

Friend Class C_GuardResult
    Public ReadOnly Property Issues As New List(Of String)
    Public ReadOnly Property Clean As Boolean
        Get
            Return Issues.Count = 0
        End Get
    End Property
End Class
