' Starts the desktop host either interactively or headless, around a license gate and a shared
' registry of running hosts. s_run checks for a running instance, starts one ServiceBroker, wires
' logging and culture, may show the welcome dialog, registers the host, runs MainForm until it
' closes, then deregisters and may tell the server this host is closing. s_runValidate registers,
' logs the broker's validity answer and deregisters, without any UI. Both entry points first hook
' m_ResolveAssembly into AssemblyResolve. That handler special-cases the engine assembly and
' otherwise loads from a file index of a shared folder, built once under a lock.
Option Strict On
Option Explicit On
Option Infer Off
Imports SolnoFen.Common
Imports SolnoFen.Engine
Imports SolnoFen.[Global]

''' <summary>Desktop launch helpers.</summary>
Public Module M_DeskLauncher

    ''' <summary>
    ''' Maps a file name without extension to the first full path found under the shared folder,
    ''' ignoring case. Built on the first resolve request and never rebuilt, so files added later
    ''' are not seen; Nothing means not built yet.
    ''' </summary>
    Private s_asmDirLookup As Dictionary(Of String, String) = Nothing
    ''' <summary>
    ''' Guards the one-time build of s_asmDirLookup, because AssemblyResolve can be raised on
    ''' several threads at once.
    ''' </summary>
    Private ReadOnly s_asmDirLookupLock As New Object()

    ' Path: SolnoFen.Bridge/M_DeskLauncher.s_run
    ''' <summary>Runs foreground licensing, shows welcome on first run, then opens control center.</summary>
    Public Sub s_run(Optional firstRun As Boolean = False)
        ' Wire shared assembly resolution into this AppDomain.
        AddHandler AppDomain.CurrentDomain.AssemblyResolve, AddressOf m_ResolveAssembly
        ' The outer Catch turns any startup failure below into an error message box instead of an
        ' unhandled exception.
        Try
            ' Both calls must run before the first window is created;
            ' SetCompatibleTextRenderingDefault throws once any window exists.
            Application.EnableVisualStyles()
            Application.SetCompatibleTextRenderingDefault(False)

            ' Synchronous license gate before any UI.
            If Not MainForm.TryAcquireInstance() Then
                ' When the gate fails, the information box appears only if ActivateRunningInstance() is False.
                ' Either way the launcher returns here, so no host registration, control
                ' center or server notice follows.
                If Not MainForm.ActivateRunningInstance() Then
                    MessageBox.Show(
                        StringResolver.Resolve(-2098235413),
                        StringResolver.Resolve(-2098237302),
                        MessageBoxButtons.OK,
                        MessageBoxIcon.Information)
                End If
                Return
            End If

            ' This one instance is shared by the welcome dialog and the control center. Start()
            ' runs before either of them sees it.
            Dim broker As New ServiceBroker()
            broker.Start()

            Try
                ' Routes Localizer's log output into the file log at Info level; a failure here
                ' only loses that logging.
                Dim bmLogHook As Action(Of String) =
                    Sub(s As String) FileAndHashHelpers.WriteLogEntry(E_Level.Info, s)
                Localizer.g_logHook = bmLogHook
            Catch
            End Try

            Try
                ' Each settings step has its own Try so a failure in one does not skip the next.
                ' Both run before the welcome dialog and MainForm are built.
                AppSettings2.SubscribeGlobal()
            Catch
            End Try

            Try
                AppSettings2.ApplySavedCulture()
            Catch
            End Try

            ' The welcome dialog needs both a first run and IsWelcomeDue() True. The Yes/No answer is
            ' passed to the dialog as wantDocs.
            If firstRun AndAlso broker.IsWelcomeDue() Then
                ' wantDocs is True only when the user answers Yes; No or closing the box gives
                ' False.
                Dim wantDocs As Boolean =
                    MessageBox.Show(
                        StringResolver.Resolve(-2098237290) & Environment.NewLine & Environment.NewLine & StringResolver.Resolve(-2098237090),
                        StringResolver.Resolve(-2098237022),
                        MessageBoxButtons.YesNo,
                        MessageBoxIcon.Question) = DialogResult.Yes
                ' Using disposes the welcome dialog as soon as it closes, before the control
                ' center starts.
                Using welcome As New Bd_WelcomeDialog(broker, wantDocs)
                    welcome.ShowDialog()
                End Using
            End If

            Try
                ' Registration happens just before the message loop, and the matching s_deregister
                ' sits in the Finally below, so it runs even if MainForm throws.
                M_HostRegistry.s_register(StringResolver.Resolve(-2098236841))
            Catch
            End Try
            Try
                ' Application.Run blocks until the main form closes; the Finally block runs only
                ' after that.
                Application.Run(New MainForm(broker))
            Finally
                Try
                    ' Deregistration comes first, then the closing notice, which counts the other
                    ' hosts still alive.
                    M_HostRegistry.s_deregister()
                Catch
                End Try
                ' Tell the server that this host is closing. Best-effort.
                Try
                    m_NotifyServerClosing()
                Catch
                End Try
            End Try
        Catch ex As Exception
            ' Show actual error so startup failures are visible without a debugger
            MessageBox.Show(
                String.Format(
                    StringResolver.Resolve(-2098236820),
                    Environment.NewLine,
                    Environment.NewLine,
                    ex),
                StringResolver.Resolve(-2098237302),
                MessageBoxButtons.OK,
                MessageBoxIcon.Error)
        End Try
    End Sub

    ' Path: SolnoFen.Bridge/M_DeskLauncher.s_runValidate
    ''' <summary>Headless license validation (no UI). Logs the status.</summary>
    Public Sub s_runValidate()
        ' Added before the Try, so assembly resolution is in place for every type this method
        ' touches.
        AddHandler AppDomain.CurrentDomain.AssemblyResolve, AddressOf m_ResolveAssembly
        Try
            ' When IsInstanceRunning() is True, only a log line is written. Nothing is registered or
            ' validated.
            If MainForm.IsInstanceRunning() Then
                FileAndHashHelpers.WriteLogEntry(E_Level.Info, StringResolver.Resolve(-2098236898))
                Return
            End If

            Try
                ' Registered outside the inner Try, but the Finally below still deregisters if
                ' constructing the broker or validating throws.
                M_HostRegistry.s_register(StringResolver.Resolve(-2098236841))
            Catch
            End Try
            Try
                ' Unlike s_run, this broker is never started; only the zh() result is used.
                Dim broker As New ServiceBroker()

                ' The Boolean selects which of the two resolved texts fills the logged status
                ' message.
                Dim isValid As Boolean = broker.zh()
                FileAndHashHelpers.WriteLogEntry(
                    E_Level.Info,
                    String.Format(StringResolver.Resolve(-2098236741),
                                  If(isValid, StringResolver.Resolve(-2098236663), StringResolver.Resolve(-2098236568))))
            Finally
                Try
                    M_HostRegistry.s_deregister()
                Catch
                End Try
            End Try
        Catch ex As Exception
            ' Only the exception message is logged, at Error level, and nothing is shown to the
            ' user.
            FileAndHashHelpers.WriteLogEntry(E_Level.Error, String.Format(StringResolver.Resolve(-2098236647), ex.Message))
        End Try
    End Sub

    ''' <summary>
    ''' Sends a best-effort closing notice only when this is the last live host. The device id must
    ''' not be blank, and the stored relay setting must not turn automatic linking off; each outcome
    ''' is logged.
    ''' </summary>
    Private Sub m_NotifyServerClosing()
        Try
            ' A count above zero means another host remains, so this one sends nothing; for
            ' example, 2 logs the count and returns.
            Dim otherCount As Integer = M_HostRegistry.f_othersAlive(Nothing)
            If otherCount > 0 Then
                FileAndHashHelpers.WriteLogEntry(E_Level.Info, String.Format(StringResolver.Resolve(-2098236623), otherCount))
                Return
            End If

            Dim packLc As New C_Pack()
            Dim devLc As New C_Device()
            Dim idLc As String = devLc.f_id()
            ' Without a device id there is nothing to identify this host, so the method returns
            ' silently.
            If FileAndHashHelpers.IsBlank(idLc) Then Return

            Dim stoLc As New C_Store(packLc, devLc)
            Dim relLc As C_RelayResponse = stoLc.f_recall()
            ' Only a recalled response with AutoLink False stops the notice; no stored response,
            ' or AutoLink True, lets it go ahead.
            If relLc IsNot Nothing AndAlso Not relLc.AutoLink Then
                FileAndHashHelpers.WriteLogEntry(E_Level.Info, StringResolver.Resolve(-2098234302))
                Return
            End If

            Dim courierLc As New C_Courier(packLc)
            ' The request body carries a fixed value (the same text used as the send target), the
            ' device id and the current UTC time in ISO form.
            Dim bodyLc As New Dictionary(Of String, String) From {
                {StringResolver.Resolve(-2098210425), StringResolver.Resolve(-2098235434)},
                {StringResolver.Resolve(-2098210415), idLc},
                {StringResolver.Resolve(-2098210279), FileAndHashHelpers.FormatUtcIso(FileAndHashHelpers.GetUtcNowSafe())}
            }
            Dim pingOk As Boolean = False

            ' The send runs on a pool thread and the caller waits at most 2000 ms, so shutdown
            ' never blocks longer than that. A task that times out keeps running in the
            ' background.
            Dim doneLc As Boolean = System.Threading.Tasks.Task.Run(
                Sub()
                    Try
                        ' pingOk becomes True only when f_send returns a non-Nothing reply; an
                        ' exception leaves it False.
                        pingOk = courierLc.f_send(StringResolver.Resolve(-2098235434), bodyLc) IsNot Nothing
                    Catch
                    End Try
                End Sub).Wait(2000)
            ' Three outcomes are logged: done with a reply, done without one (no reply or a
            ' swallowed exception), or timed out.
            If doneLc AndAlso pingOk Then
                FileAndHashHelpers.WriteLogEntry(E_Level.Info, StringResolver.Resolve(-2098234155))
            ElseIf doneLc Then
                FileAndHashHelpers.WriteLogEntry(E_Level.Info, StringResolver.Resolve(-2098234016))
            Else
                FileAndHashHelpers.WriteLogEntry(E_Level.Info, StringResolver.Resolve(-2098233963))
            End If
        Catch ex As Exception
            FileAndHashHelpers.WriteLogEntry(E_Level.Error, String.Format(StringResolver.Resolve(-2098233806), ex.Message))
        End Try
    End Sub

    ''' <summary>
    ''' AssemblyResolve handler. It returns the assembly to use, or Nothing so the runtime reports
    ''' its normal load failure. Any exception is swallowed and also yields Nothing.
    ''' </summary>
    Private Function m_ResolveAssembly(ByVal sender As Object, ByVal args As ResolveEventArgs) As System.Reflection.Assembly
        Try
            ' Extract the assembly name only (version-agnostic for heuristic search)
            Dim reqName As String = New System.Reflection.AssemblyName(args.Name).Name
            If String.IsNullOrEmpty(reqName) Then Return Nothing

            ' Engine assembly may already be loaded by the host
            If reqName.Equals(StringResolver.Resolve(-2098233629), StringComparison.OrdinalIgnoreCase) Then
                ' The engine assembly is never taken from the shared folder; it has its own
                ' lookup.
                Return m_ResolveEngineAlreadyLoaded()
            End If

            ' Resolve the shared folder relative to THIS assembly's location
            Dim directory As String = IO.Path.GetDirectoryName(System.Reflection.Assembly.GetExecutingAssembly().Location)
            If String.IsNullOrEmpty(directory) Then Return Nothing

            Dim envDir As String = IO.Path.GetDirectoryName(directory)
            If String.IsNullOrEmpty(envDir) Then Return Nothing

            Dim bridgeDir As String = IO.Path.GetDirectoryName(envDir)
            If String.IsNullOrEmpty(bridgeDir) Then Return Nothing

            Dim sharedDir As String = System.IO.Path.Combine(bridgeDir, StringResolver.Resolve(-2098233725))
            If Not QuaneRia.oGF.f_Directory_exists(sharedDir) Then Return Nothing

            ' Search for the requested assembly across all subdirectories
            Dim assemblyPath As String = Nothing
            Dim useCache As Boolean = False

            ' The index is built inside the lock, so concurrent first requests scan the folder
            ' once. If the scan fails partway, the partial map is kept and reused.
            SyncLock s_asmDirLookupLock
                If s_asmDirLookup Is Nothing Then
                    s_asmDirLookup = New Dictionary(Of String, String)(StringComparer.OrdinalIgnoreCase)
                    Try
                        For Each filePath As String In IO.Directory.EnumerateFiles(sharedDir, StringResolver.Resolve(-2098233708), IO.SearchOption.AllDirectories)
                            Dim baseAsm As String = QuaneRia.oGF.f_FileNameWithoutExtension(filePath)
                            ' When several files share a base name, the first one enumerated wins
                            ' and later ones are ignored.
                            If Not String.IsNullOrEmpty(baseAsm) AndAlso Not s_asmDirLookup.ContainsKey(baseAsm) Then s_asmDirLookup(baseAsm) = filePath
                        Next
                    Catch
                    End Try
                End If
                useCache = s_asmDirLookup.TryGetValue(reqName, assemblyPath)
            End SyncLock

            ' The file is checked again at load time, since the cached index can be stale; loading
            ' happens outside the lock.
            If useCache AndAlso Not String.IsNullOrEmpty(assemblyPath) AndAlso QuaneRia.oGF.f_File_exists(assemblyPath) Then
                Return System.Reflection.Assembly.LoadFrom(assemblyPath)
            End If
        Catch
        End Try
        Return Nothing
    End Function

    ''' <summary>
    ''' Finds the engine assembly without loading a second copy. It first returns one already in the
    ''' AppDomain, otherwise it loads the last matching install path.
    ''' </summary>
    Private Function m_ResolveEngineAlreadyLoaded() As System.Reflection.Assembly
        Try
            ' 1. Check if it's already in the AppDomain
            For Each loadedAsm As System.Reflection.Assembly In AppDomain.CurrentDomain.GetAssemblies()
                If loadedAsm IsNot Nothing AndAlso String.Equals(loadedAsm.GetName().Name, StringResolver.Resolve(-2098233629), StringComparison.OrdinalIgnoreCase) Then
                    Return loadedAsm
                End If
            Next

            ' 2. Search standard installation directories
            Dim allPaths As New List(Of String)
            ' Both Program Files roots are searched; a root that comes back empty is skipped
            ' below.
            Dim roots() As String = {System.Environment.GetFolderPath(System.Environment.SpecialFolder.ProgramFiles), System.Environment.GetFolderPath(System.Environment.SpecialFolder.ProgramFilesX86)}

            For Each root As String In roots
                If Not String.IsNullOrEmpty(root) Then
                    Dim adskDir As String = System.IO.Path.Combine(root, StringResolver.Resolve(-2098233688))
                    If System.IO.Directory.Exists(adskDir) Then
                        ' An unreadable install folder is skipped, and the search carries on with
                        ' the next root.
                        Try
                            For Each subDir As String In System.IO.Directory.EnumerateDirectories(adskDir, StringResolver.Resolve(-2098233671))
                                Dim enginePath As String = System.IO.Path.Combine(subDir, StringResolver.Resolve(-2098233527), StringResolver.Resolve(-2098233505), StringResolver.Resolve(-2098233497))
                                If System.IO.File.Exists(enginePath) Then allPaths.Add(enginePath)
                            Next
                        Catch
                        End Try
                    End If
                End If
            Next

            If allPaths.Count > 0 Then
                ' After an ordinal, case-insensitive sort the last path is the lexically greatest,
                ' so between …\B1\… and …\B2\… the B2 path is loaded.
                allPaths.Sort(StringComparer.OrdinalIgnoreCase)
                Return System.Reflection.Assembly.LoadFrom(allPaths(allPaths.Count - 1))
            End If
        Catch
        End Try
        Return Nothing
    End Function

End Module
