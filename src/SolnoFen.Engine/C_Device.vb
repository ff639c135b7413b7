Imports SolnoFen.Global

''' <summary>
''' This machine's stable id: SHA-256 hex of the system's machine id (/etc/machine-id, or the
''' MachineGuid in the registry), else of the machine name.
''' </summary>
Friend Class C_Device

    Friend Function f_id() As String
        Dim raw As String = Nothing
        Try
            If IO.File.Exists("/etc/machine-id") Then raw = IO.File.ReadAllText("/etc/machine-id").Trim()
            If f_empty(raw) Then raw = TryCast(Microsoft.Win32.Registry.GetValue("HKEY_LOCAL_MACHINE\SOFTWARE\Microsoft\Cryptography", "MachineGuid", Nothing), String)
        Catch ex As Exception
            s_log(E_Level.Debug, $"Device: machine id unreadable {ex.Message}")
        End Try
        If f_empty(raw) Then raw = Environment.MachineName
        Return f_hash(raw)
    End Function

End Class
