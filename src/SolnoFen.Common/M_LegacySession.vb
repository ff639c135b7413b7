Option Explicit On
Option Strict On


''' <summary>Modul-szintu acceptance tabla, amely a teljes session-ben ervenyes.</summary>
Friend Module M_LegacySession

    ''' <summary>
    ''' Ids compare case-insensitively, so "Mod" and "mod" are one entry.
    ''' </summary>
    Private ReadOnly sm_acceptanceSync As New HashSet(Of String)(StringComparer.OrdinalIgnoreCase)
    Private ReadOnly sm_pendingDeferred As New HashSet(Of String)(StringComparer.OrdinalIgnoreCase)
    ''' <summary>
    ''' One lock guards both sets.
    ''' </summary>
    Private ReadOnly sm_lock As New Object()

    ''' <summary>Modul elfogadasa a teljes sessionre. Idempotens.</summary>
    Friend Sub s_markAccepted(ByVal moduleId As String)
        ' Null or empty ids are ignored.
        If String.IsNullOrEmpty(moduleId) Then Exit Sub
        SyncLock sm_lock
            sm_acceptanceSync.Add(moduleId)
        End SyncLock
    End Sub

    ''' <summary>Igazat ad vissza, ha a modul mar acceptalt volt ebben a sessionben.</summary>
    Friend Function f_isAccepted(ByVal moduleId As String) As Boolean
        If String.IsNullOrEmpty(moduleId) Then Return False
        SyncLock sm_lock
            Return sm_acceptanceSync.Contains(moduleId)
        End SyncLock
    End Function

    ''' <summary>Kihagyott acceptance registralasa.</summary>
    Friend Sub s_markPending(ByVal moduleId As String)
        If String.IsNullOrEmpty(moduleId) Then Exit Sub
        SyncLock sm_lock
            sm_pendingDeferred.Add(moduleId)
        End SyncLock
    End Sub

    ''' <summary>Tarolt kihagyott acceptance-ek drain-elese.</summary>
    Friend Function f_drainPending() As List(Of String)
        SyncLock sm_lock
            ' Copy and clear happen under one lock, so each pending id is returned once and none
            ' added meanwhile is lost.
            Dim r As List(Of String) = sm_pendingDeferred.ToList()
            sm_pendingDeferred.Clear()
            Return r
        End SyncLock
    End Function

End Module
