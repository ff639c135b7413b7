Imports System.IO
Imports SolnoFen.Global

''' <summary>
''' First run: the modules bundled with the install wait as FirstRun\{moduleId}.pending files that
''' hold their package path, and the auto-update question waits as FirstRun\consent.
''' </summary>
Friend Module M_FirstRun

    Private Function f_folder() As String
        Return Path.Combine(LorlatoLib.f_appData(), "FirstRun")
    End Function

    Friend Function f_pending() As List(Of String)
        If Not Directory.Exists(f_folder()) Then Return New List(Of String)
        Return Directory.GetFiles(f_folder(), "*.pending").Select(Function(f) Path.GetFileNameWithoutExtension(f)).ToList()
    End Function

    Friend Function f_installBundled(moduleId As String, pack As C_Pack) As C_InstallResult
        Dim packagePath As String = LorlatoLib.f_read(Path.Combine(f_folder(), moduleId & ".pending"))
        Return New C_Install(pack).f_installFromFile(If(packagePath, String.Empty).Trim())
    End Function

    Friend Sub s_clearSentinel(moduleId As String)
        File.Delete(Path.Combine(f_folder(), moduleId & ".pending"))
    End Sub

    Friend Sub s_armConsent()
        LorlatoLib.f_write(Path.Combine(f_folder(), "consent"), LorlatoLib.f_iso(LorlatoLib.f_now()))
    End Sub

    Friend Function f_consentOwed() As Boolean
        Return File.Exists(Path.Combine(f_folder(), "consent"))
    End Function

    Friend Sub s_clearConsent()
        File.Delete(Path.Combine(f_folder(), "consent"))
    End Sub

End Module
