Imports SolnoFen.Global

''' <summary>
''' The host's names for the Engine's LorlatoLib helpers: each one hands on to LorlatoLib.
''' </summary>
Friend Module Logger

    Friend Sub Log(level As E_Level, msg As String)
        LorlatoLib.s_log(level, msg)
    End Sub

    Friend Sub Write(level As E_Level, msg As String)
        LorlatoLib.s_log(level, msg)
    End Sub

    Friend Sub s_writeLog(level As E_Level, msg As String)
        LorlatoLib.s_log(level, msg)
    End Sub

    Friend Function IsBlank(s As String) As Boolean
        Return LorlatoLib.f_empty(s)
    End Function

    Friend Function IsEmpty(s As String) As Boolean
        Return LorlatoLib.f_empty(s)
    End Function

    Friend Function f_isDefault(s As String) As Boolean
        Return LorlatoLib.f_empty(s)
    End Function

    Friend Function UtcNow() As Date
        Return LorlatoLib.f_now()
    End Function

    Friend Function GetModulesRoot() As String
        Return LorlatoLib.f_modulesRoot()
    End Function

    Friend Function ModulesFolder() As String
        Return LorlatoLib.f_modulesRoot()
    End Function

    ''' <summary>The newest v{version}_… folder of a list.</summary>
    Friend Function NewestVersionFolder(folders As List(Of String)) As String
        Return LorlatoLib.f_latest(folders)
    End Function

    ''' <summary>The shared-library folder beside the version folders of an install root.</summary>
    Friend Function GetPackagesRoot(installRoot As String) As String
        Return LorlatoLib.f_packagesRoot(installRoot)
    End Function

    Friend Function GetStatePath() As String
        Return LorlatoLib.f_statePath()
    End Function

    Friend Function GetDataFolder() As String
        Return LorlatoLib.f_appData()
    End Function

    Friend Sub EnsureFolder(path As String)
        LorlatoLib.f_folder(path)
    End Sub

    Friend Function IsOlder(current As String, latest As String) As Boolean
        Return LorlatoLib.f_below(current, latest)
    End Function

    ''' <summary>True when the licensed revision is another than the installed one.</summary>
    Friend Function IsRevisionMismatch(latest As String, installed As String) As Boolean
        Return Not String.Equals(latest.Trim(), installed.Trim(), StringComparison.OrdinalIgnoreCase)
    End Function

End Module
