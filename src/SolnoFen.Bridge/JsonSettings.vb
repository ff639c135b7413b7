' Holds shared serializer options that write indented, human-readable JSON.
Imports System.Text.Json

Friend Module JsonSettings

    Private ReadOnly _indentedOptions As New JsonSerializerOptions() With {.WriteIndented = True}

End Module
