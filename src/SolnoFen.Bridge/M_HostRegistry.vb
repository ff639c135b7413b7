Imports System.IO

''' <summary>
''' Registry of the live hosts on this machine: one file a process, named by its id and holding its
''' role, in one folder under the data root. Entries of ended processes are dropped when counted.
''' </summary>
Friend Module M_HostRegistry

    Private Function f_folder() As String
        Return Path.Combine(FileAndHashHelpers.GetAppDataRoot(), "hosts")
    End Function

    Private Function f_self() As String
        Return Path.Combine(f_folder(), Process.GetCurrentProcess().Id.ToString())
    End Function

    Friend Sub s_register(role As String)
        Directory.CreateDirectory(f_folder())
        File.WriteAllText(f_self(), role)
    End Sub

    Friend Sub s_deregister()
        File.Delete(f_self())
    End Sub

    ''' <summary>Counts the other live hosts in the given role, or in any role when it is Nothing.</summary>
    Friend Function f_othersAlive(role As String) As Integer
        Dim count As Integer = 0
        If Not Directory.Exists(f_folder()) Then Return 0
        For Each entry As String In Directory.GetFiles(f_folder())
            If entry = f_self() Then Continue For
            If Not f_alive(Path.GetFileName(entry)) Then
                File.Delete(entry)
            ElseIf role Is Nothing OrElse File.ReadAllText(entry) = role Then
                count += 1
            End If
        Next
        Return count
    End Function

    Private Function f_alive(pid As String) As Boolean
        Try
            Process.GetProcessById(CInt(pid)).Dispose()
            Return True
        Catch
            Return False
        End Try
    End Function

End Module
