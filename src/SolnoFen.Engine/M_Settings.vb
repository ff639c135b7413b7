Imports System.IO
Imports SolnoFen.Global

''' <summary>
''' Per-module settings, one JSON file each under f_settingsPath(moduleId). Every read goes to the
''' file, so a write from another process is seen. SignedOut and TrialOverride are never written:
''' they live in memory for the process, per module.
''' </summary>
Friend Module M_Settings

    Private Const C_FILE As String = "settings.json"
    Private ReadOnly m_runtime As New Dictionary(Of String, Boolean())(StringComparer.OrdinalIgnoreCase)

    ''' <summary>
    ''' The module's settings, or defaults when it has none; never Nothing.
    ''' </summary>
    Friend Function f_get(moduleId As String) As C_Settings
        Dim s As C_Settings = Nothing
        If Not f_empty(moduleId) Then
            Using vl As New C_VaultLock()
                Dim text As String = f_read(Path.Combine(f_settingsPath(moduleId), C_FILE))
                If Not f_empty(text) Then s = f_parse(Of C_Settings)(text)
            End Using
        End If
        If s Is Nothing Then s = New C_Settings()
        SyncLock m_runtime
            Dim flags As Boolean() = Nothing
            If Not f_empty(moduleId) AndAlso m_runtime.TryGetValue(moduleId, flags) Then
                s.SignedOut = flags(0)
                s.TrialOverride = flags(1)
            End If
        End SyncLock
        Return s
    End Function

    Friend Sub s_write(moduleId As String, settings As C_Settings)
        If f_empty(moduleId) OrElse settings Is Nothing Then Return
        SyncLock m_runtime
            m_runtime(moduleId) = {settings.SignedOut, settings.TrialOverride}
        End SyncLock
        Using vl As New C_VaultLock()
            f_write(Path.Combine(f_settingsPath(moduleId), C_FILE), f_json(settings))
        End Using
    End Sub

    ''' <summary>
    ''' The ids of the modules that have a settings folder.
    ''' </summary>
    Friend Function f_moduleIds() As List(Of String)
        Dim root As String = Path.Combine(f_appData(), "Settings")
        If Not Directory.Exists(root) Then Return New List(Of String)
        Return Directory.GetDirectories(root).Select(Function(d) Path.GetFileName(d)).ToList()
    End Function

End Module
