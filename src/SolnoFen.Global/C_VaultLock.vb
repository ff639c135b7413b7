Imports System.IO
Imports System.Threading

''' <summary>
''' Exclusive hold over the State and Settings files, across threads and processes. The same
''' thread may take it again while it holds it. Taken in New, released in Dispose.
''' </summary>
Public NotInheritable Class C_VaultLock
    Implements IDisposable

    Private Shared ReadOnly m_gate As New Object()
    Private Shared m_depth As Integer = 0
    Private Shared m_file As FileStream = Nothing
    Private m_held As Boolean = False

    Public Sub New()
        Monitor.Enter(m_gate)
        m_held = True
        Try
            If m_depth = 0 Then m_file = f_lockFile()
            m_depth += 1
        Catch
            m_held = False
            Monitor.Exit(m_gate)
            Throw
        End Try
    End Sub

    ' Another process holds the file lock while Lock throws; give up after 30 seconds.
    Private Shared Function f_lockFile() As FileStream
        Dim lockPath As String = Path.Combine(LorlatoLib.f_appData(), "vault.lock")
        Dim fs As New FileStream(lockPath, FileMode.OpenOrCreate, FileAccess.ReadWrite, FileShare.ReadWrite)
        Dim deadline As Date = Date.UtcNow.AddSeconds(30)
        Do
            Try
                fs.Lock(0, 1)
                Return fs
            Catch ex As IOException When Date.UtcNow < deadline
                Thread.Sleep(25)
            Catch
                fs.Dispose()
                Throw
            End Try
        Loop
    End Function

    Public Sub Dispose() Implements IDisposable.Dispose
        If Not m_held Then Return
        m_held = False
        Try
            m_depth -= 1
            If m_depth = 0 AndAlso m_file IsNot Nothing Then
                Try
                    m_file.Unlock(0, 1)
                Finally
                    m_file.Dispose()
                    m_file = Nothing
                End Try
            End If
        Finally
            Monitor.Exit(m_gate)
        End Try
    End Sub

End Class
