Friend Module SettingsHelpers

    Private ReadOnly _callerPattern As New System.Text.RegularExpressions.Regex("^\s*at\s+(?:async\s+)?(?<caller>[\w\.]+(?:<\w+>)?(?:\s*\(.*?\))?)", System.Text.RegularExpressions.RegexOptions.Compiled)
    Private _folderChecked As Boolean = False
    Private ReadOnly _syncRoot As New Object
    Private _valueCache As Dictionary(Of String, String) = Nothing

End Module
