Imports System.IO
Imports SolnoFen.Global

''' <summary>
''' Anti-rollback counters of the sealed state files, keyed by file name. They live apart from the
''' state files (LocalApplicationData), so copying an old State folder back does not rewind them.
''' </summary>
Friend Module M_StateCounter

    Friend Function f_get(fileName As String) As ULong
        Dim value As ULong = 0UL
        Using vl As New C_VaultLock()
            ULong.TryParse(f_read(f_counterFile(fileName)), value)
        End Using
        Return value
    End Function

    ' Keeps the higher value, so a counter never goes back.
    Friend Sub s_advance(fileName As String, value As ULong)
        Using vl As New C_VaultLock()
            If value > f_get(fileName) Then f_write(f_counterFile(fileName), value.ToString())
        End Using
    End Sub

    Friend Sub s_purge(fileName As String)
        Using vl As New C_VaultLock()
            Dim p As String = f_counterFile(fileName)
            If File.Exists(p) Then File.Delete(p)
        End Using
    End Sub

    Private Function f_counterFile(fileName As String) As String
        Return Path.Combine(Environment.GetFolderPath(Environment.SpecialFolder.LocalApplicationData), "JalmeRel", "Lorlato", "Counters", Path.GetFileName(fileName) & ".ctr")
    End Function

End Module
