Imports System.IO

<Assembly: Xunit.CollectionBehavior(DisableTestParallelization:=True)>

''' <summary>
''' Points the engine's data folders at a fresh temp folder, with no key trusted.
''' </summary>
Friend Module EngineHome

    Friend Sub s_fresh()
        Dim root As String = Path.Combine(Path.GetTempPath(), "solnofen-tests", Guid.NewGuid().ToString("N"))
        Environment.SetEnvironmentVariable("XDG_CONFIG_HOME", Path.Combine(root, "config"))
        Environment.SetEnvironmentVariable("XDG_DATA_HOME", Path.Combine(root, "data"))
        Environment.SetEnvironmentVariable(SolnoFen.Engine.C_Pack.Trust_Setting, Nothing)
    End Sub

End Module
