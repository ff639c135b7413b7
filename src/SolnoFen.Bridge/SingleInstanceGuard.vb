' Tries to take a named, machine-wide mutex, waiting up to two seconds, and releases it on Dispose
' only if this instance acquired it. The mutex object is shared per process.
Imports System.Threading
Imports SolnoFen.Global

Friend NotInheritable Class SingleInstanceGuard
    Implements IDisposable

    Private _ownsMutex As Boolean = False
    Private Shared ReadOnly _mutex As New Mutex(False, StringResolver.Resolve(-2098264665))

    Friend Sub New()
        Try
            _ownsMutex = _mutex.WaitOne(2000)
            If Not _ownsMutex Then
                SettingsHelpers.Log(E_Level.Info, StringResolver.Resolve(-2098264501))
            End If
        Catch ex As AbandonedMutexException
            ' An abandoned mutex still passes ownership to this thread, so it counts as acquired.
            _ownsMutex = True
        Catch ex As Exception
            SettingsHelpers.Log(E_Level.Warning, String.Format(StringResolver.Resolve(-2098264536), ex.Message))
        End Try
    End Sub

    Public Sub Dispose() Implements IDisposable.Dispose
        If _ownsMutex Then
            Try
                _mutex.ReleaseMutex()
            Catch
            End Try
            ' Clearing the flag makes a second Dispose do nothing.
            _ownsMutex = False
        End If
    End Sub

End Class
