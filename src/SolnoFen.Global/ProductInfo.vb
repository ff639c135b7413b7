' Holds fixed product identity strings, folder names and default numeric settings as constants,
' and computes a few shared read-only values once, when the type is first used. Rev and Stamp come
' from the executing assembly's version metadata, and each falls back to a fixed placeholder if
' that read fails. Summary joins them with the name constants into one dash-separated string.
Imports SolnoFen.Common
Imports System.IO
Imports System.Reflection

Namespace Global.SolnoFen.Global
Friend NotInheritable Class ProductInfo
    Friend Const Label As String = "SolnoFen"
    Friend Const Maker As String = "DormeDex Engineering"
    Friend Const Company As String = Maker
    Friend Const RelayHost As String = "dormedex.example"
    ''' <summary>
    ''' Resolved through StringLookup with an integer key during shared initialization, so the
    ''' lookup runs once and every later read returns the same string.
    ''' </summary>
    Friend Shared ReadOnly RelayPath As String = RelayLocation()
    Friend Const Codename As String = "Genesis"
    Friend Const Era As String = "2025"
    Friend Const AutodeskFolder As String = "Autodesk"
    Friend Const ApplicationPluginsFolder As String = "ApplicationPlugins"
    Friend Const LibsFolder As String = "Libs"
    Friend Const PackagesFolder As String = "Packages"
    Friend Const ModulesFolder As String = "Modules"
    Friend Const SettingsFolder As String = "Settings"
    Friend Const StateFolder As String = "State"
    Friend Const TraceFolder As String = "Trace"
    Friend Const D_CacheTTL As Integer = 24
    Friend Const D_PulseMin As Integer = 120
    Friend Const D_GraceDays As Integer = 6
    Friend Const D_OfflineNudge As Integer = 3
    Friend Const D_ExpiryNudge As Integer = 6
    Friend Const D_DeskValidateAfter As Integer = 2
    Friend Const D_DeskValidateHrs As Integer = 6
    Friend Const D_MaxLoads As Integer = 30
    Friend Const D_AccessDays As Integer = 15
    Friend Const D_Switches As Integer = 2
    Friend Const D_Timeout As Integer = 8000
    Friend Shared ReadOnly Rev As String = VersionRevision()
    Friend Shared ReadOnly Stamp As String = BuildStamp()

    Private Shared Function RelayLocation() As String
        Return StringLookup.GetString(-703971541)
    End Function

    Private Shared Function VersionRevision() As String
        Try
            Dim ver = Assembly.GetExecutingAssembly().GetName().Version
            If ver IsNot Nothing Then
                Return $"R{ver.Major}.{ver.Minor}+{ver.Build}"
            End If
        Catch
        End Try
        ' Reached when the version is missing or reflection throws.
        Return "R0.0"
    End Function

    Private Shared Function BuildStamp() As String
        Try
            Dim a = Assembly.GetExecutingAssembly()
            Dim attr = a.GetCustomAttributes(GetType(AssemblyInformationalVersionAttribute), False)
            If attr IsNot Nothing AndAlso attr.Length > 0 Then
                Dim info = CType(attr(0), AssemblyInformationalVersionAttribute).InformationalVersion
                If Not String.IsNullOrEmpty(info) Then
                    ' The stamp is the text after the first plus sign, so "1.0.0+abc123" yields
                    ' "abc123". With no plus, or a plus as the last character, control falls
                    ' through to the file time.
                    Dim p = info.IndexOf("+"c)
                    If p > -1 AndAlso p < info.Length - 1 Then Return info.Substring(p + 1)
                End If
            End If
            Try
                ' Fallback uses the assembly file's last write time as two-digit year, month and
                ' day, a dot, then hour and minute.
                Return IO.File.GetLastWriteTime(a.Location).ToString("yyMMdd.HHmm")
            Catch
            End Try
        Catch
        End Try
        ' Returned when the attribute gives nothing usable and the file time also throws.
        Return "000000.0000"
    End Function

    Friend Shared ReadOnly Property Summary As String
        Get
            ' Index 3 comes before index 2, so the codename and era, joined with no separator,
            ' precede Rev. The result is "SolnoFen-DormeDex
            ' Engineering-Genesis2025-R1.2+3-{Stamp}".
            Return String.Format("{0}-{1}-{3}-{2}-{4}", Label, Maker, Rev, Codename & Era, Stamp)
        End Get
    End Property
End Class
End Namespace
