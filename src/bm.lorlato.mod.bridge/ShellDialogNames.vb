Imports System.Runtime.InteropServices

' The import's folder picker is 002's ShellDialogHelper, compiled into this module (App.vbproj);
' these are the names it calls, under 002's spelling.

' 002's hidden-string resolver: each id resolves to its own decimal text.
Friend Module StringResolver
    Friend Function Resolve(id As Integer) As String
        Return StringTable.GetString(id)
    End Function
End Module

Friend Module SettingsHelpers
    Friend Function IsBlank(value As String) As Boolean
        Return FileAndHashHelpers.IsBlank(value)
    End Function

    Friend Sub Report(level As SolnoFen.Global.E_Level, message As String)
        FileAndHashHelpers.WriteLogEntry(level, message)
    End Sub
End Module

' The Windows file dialog options the picker sets.
<Flags>
Friend Enum FileDialSO As UInteger
    FOS_PICKFOLDERS = &H20UI
    FOS_FORCEFILESYSTEM = &H40UI
    FOS_ALLOWMULTISELECT = &H200UI
    FOS_DONTADDTORECENT = &H2000000UI
End Enum

' The Windows FileOpenDialog coclass.
<ComImport, Guid("DC1C5A9C-E88A-4dde-A5A1-60F82A20AEF7")>
Friend Class FileOpenDialogRCW
End Class
