' Hosts an Inventor add-in that manages module folders, their stored settings and license state,
' and starts everything in a set order. RunStartupChecks cleans up, verifies the license,
' evaluates the guard and refreshes access. It then starts a session, a one-minute timer and file
' watchers, and runs consent, catalog and update work on a background task. A watched-file change,
' debounced to 500 ms, starts module-state sync and module launch on separate tasks. A
' process-wide AssemblyResolve handler finds missing assemblies beside the requester, beside the
' host, in an indexed shared packages folder, or in a module's newest version folder.
Imports System.Windows.Forms
Imports SolnoFen.[Global]
Imports SolnoFen.Engine
Imports Inventor

Namespace Host
Partial Public Class C_Host
    Implements ApplicationAddInServer

    Private _pack As C_Pack
    Private _guard As C_Guard
    Private _relayResponse As C_RelayResponse
    Private _vaultRecord As C_VaultRecord
    Private _isBlocked As Boolean
    ''' <summary>
    ''' Read atomically with Interlocked; only the value 1 lets RunStartupChecks pass the relay's
    ''' server moment to the guard.
    ''' </summary>
    Private _activationState As Integer
    ''' <summary>
    ''' Time of the last watcher event accepted by OnWatchedFileChanged; read and written only under
    ''' SyncLock Me, for the debounce window.
    ''' </summary>
    Private _lastChangeUtc As Date
    Private ReadOnly _activationState2 As ActivationState
    ''' <summary>
    ''' Created once by StartPeriodicCheck; a non-Nothing value means the timer is already running,
    ''' so later calls do nothing.
    ''' </summary>
    Private _idleTimer As Threading.Timer
    ''' <summary>
    ''' When its handle exists, the consent dialog is marshalled onto this control's thread through
    ''' Invoke.
    ''' </summary>
    Private _uiControl As Control

    ''' <summary>
    ''' Maps a simple assembly name, case-insensitively, to every (path, version) pair found under
    ''' the shared folder. It is built lazily and rebuilt on a miss, always under _indexLock.
    ''' </summary>
    Private Shared _assemblyIndex As Dictionary(Of String, List(Of Tuple(Of String, Version)))
    Private Shared ReadOnly _indexLock As Object
    ''' <summary>
    ''' Formatted into two path patterns by FilterCandidateAssemblies; candidate paths matching
    ''' these patterns are preferred.
    ''' </summary>
    Private Shared ReadOnly _buildKind As String
    ''' <summary>
    ''' Paths matching the patterns built from this value are dropped before any version is chosen.
    ''' </summary>
    Private Shared ReadOnly _altBuildKind As String

    ''' <summary>
    ''' Watchers can raise several events for one save. Any event within 500 ms of the last accepted
    ''' one is dropped: events at 0, 300 and 650 ms run the work twice, at 0 and 650.
    ''' </summary>
    Private Sub OnWatchedFileChanged(sender As Object, e As IO.FileSystemEventArgs)
        Try
            Dim now = Date.UtcNow
            ' The lock makes the compare and update of _lastChangeUtc atomic when callbacks arrive
            ' on several threads at once.
            SyncLock Me
                If (now - _lastChangeUtc).TotalMilliseconds < 500 Then
                    Return
                End If
                _lastChangeUtc = now
            End SyncLock
            Logger.Log(E_Level.Info, String.Format(StringTable.GetString(-1473277954), e.ChangeType, IO.Path.GetFileName(e.Name)))
            ' Sync and launch go to two independent tasks with no ordering between them; each logs
            ' its own failure.
            Threading.Tasks.Task.Run(
                Sub()
                    Try
                        SyncModuleStates()
                    Catch ex As Exception
                        Logger.Log(E_Level.Warning, String.Format(StringTable.GetString(-1473308310), ex.Message))
                    End Try
                End Sub)
            Threading.Tasks.Task.Run(
                Sub()
                    Try
                        LaunchEnabledModules()
                    Catch ex As Exception
                        Logger.Log(E_Level.Warning, String.Format(StringTable.GetString(-1473308385), ex.Message))
                    End Try
                End Sub)
        Catch ex As Exception
            Logger.Log(E_Level.Warning, String.Format(StringTable.GetString(-1473278093), ex.Message))
        End Try
    End Sub

    ''' <summary>
    ''' Deletes each listed file from the state folder. Each delete has its own empty Catch, so a
    ''' locked file is skipped silently and never stops the loop.
    ''' </summary>
    Private Shared Sub DeleteObsoleteFiles()
        Try
            For Each fileName In {StringTable.GetString(-1473278178)}
                Dim fullPath = IO.Path.Combine(Logger.GetStatePath(), fileName)
                If IO.File.Exists(fullPath) Then
                    Try
                        IO.File.Delete(fullPath)
                        Logger.Log(E_Level.Info, String.Format(StringTable.GetString(-1473278160), fileName))
                    Catch
                    End Try
                End If
            Next
        Catch
        End Try
    End Sub

    ''' <summary>
    ''' Finishes uninstalls marked in settings by deleting the module's folder recursively under the
    ''' modules root, then clearing the mark.
    ''' </summary>
    Private Shared Sub PurgePendingUninstalls()
        Try
            Dim moduleIds = M_Settings.f_moduleIds()
            If moduleIds Is Nothing Then
                Return
            End If
            For Each moduleId In moduleIds
                If Logger.IsEmpty(moduleId) Then
                    Continue For
                End If
                Dim settings = M_Settings.f_get(moduleId)
                If settings Is Nothing OrElse Not settings.PendingUninstall Then
                    Continue For
                End If
                Try
                    Dim moduleDir = IO.Path.Combine(Logger.GetModulesRoot(), moduleId)
                    If IO.Directory.Exists(moduleDir) Then
                        IO.Directory.Delete(moduleDir, True)
                        Logger.Log(E_Level.Info, String.Format(StringTable.GetString(-1473269532), moduleDir))
                    End If
                    ' The mark is cleared even when the folder was already gone. If the delete
                    ' throws, the mark stays set and is retried on the next call.
                    settings.PendingUninstall = False
                    M_Settings.s_write(moduleId, settings)
                Catch ex As Exception
                    Logger.Log(E_Level.Warning, String.Format(StringTable.GetString(-1473269691), moduleId, ex.Message))
                End Try
            Next
        Catch ex As Exception
            Logger.Log(E_Level.Error, String.Format(StringTable.GetString(-1473269641), ex.Message))
        End Try
    End Sub

    ''' <summary>
    ''' Installs each bundled module listed by M_FirstRun with the shared pack. Each success clears
    ''' its sentinel and starts a background reveal; each failure is logged with a reason.
    ''' </summary>
    Private Sub InstallPendingBundles()
        Try
            Dim pending = M_FirstRun.f_pending()
            If pending Is Nothing OrElse pending.Count = 0 Then
                Return
            End If

            ' Consent is armed once, before any install runs, and only when at least one module is
            ' pending.
            M_FirstRun.s_armConsent()

            Logger.Log(E_Level.Info, String.Format(StringTable.GetString(-1473269724), pending.Count))
            For Each moduleId In pending
                If Logger.IsEmpty(moduleId) Then
                    Continue For
                End If
                Dim result = M_FirstRun.f_installBundled(moduleId, _pack)
                If result IsNot Nothing AndAlso result.Success Then
                    Logger.Log(E_Level.Info, String.Format(StringTable.GetString(-1473269439), moduleId, result.Version))
                    ' Per-iteration locals that the background task captures, so the reveal gets
                    ' this module's id and installed version.
                    Dim appName = moduleId
                    M_FirstRun.s_clearSentinel(moduleId)
                    Dim releaseChannel = result.Version
                    Threading.Tasks.Task.Run(
                        Sub()
                            Try
                                f_revealInstalled(appName, releaseChannel)
                            Catch ex As Exception
                            End Try
                        End Sub)
                Else
                    ' A Nothing result has no Reason, so a fixed fallback text is logged.
                    Dim reason = If(result IsNot Nothing, result.Reason, StringTable.GetString(-1473269497))
                    Logger.Log(E_Level.Warning, String.Format(StringTable.GetString(-1473269481), moduleId, reason))
                End If
            Next
        Catch ex As Exception
            Logger.Log(E_Level.Error, String.Format(StringTable.GetString(-1473269184), ex.Message))
        End Try
    End Sub

    ''' <summary>
    ''' Runs only when M_FirstRun reports consent owed and C_NetStatus reports online, with 700
    ''' passed as its argument. One Yes/No answer is then applied to every module's auto-update
    ''' setting.
    ''' </summary>
    Private Sub PromptForConsent()
        Try
            If Not M_FirstRun.f_consentOwed() Then
                Return
            End If

            If Not C_NetStatus.f_isOnlineNow(700) Then
                Logger.Log(E_Level.Info, StringTable.GetString(-1473269140))
                Return
            End If

            Dim askUser As Func(Of Boolean) =
                Function() MessageBox.Show(StringTable.GetString(-1473274970),
                                          StringTable.GetString(-1473274711),
                                          MessageBoxButtons.YesNo,
                                          MessageBoxIcon.Question) = DialogResult.Yes

            Dim accepted As Boolean
            Try
                ' RunStartupChecks calls this from a pool thread, so the dialog is invoked on the
                ' UI control when it has a handle. Otherwise it is shown on the calling thread.
                If _uiControl IsNot Nothing AndAlso _uiControl.IsHandleCreated Then
                    accepted = _uiControl.Invoke(askUser)
                Else
                    accepted = askUser()
                End If
            Catch ex As Exception
                Logger.Log(E_Level.Warning, String.Format(StringTable.GetString(-1473268743), ex.Message))
                ' If the dialog fails, the method returns before applying or clearing consent, so
                ' both stay as they were.
                Return
            End Try

            ApplyConsentToAll(accepted)
            M_FirstRun.s_clearConsent()
            Logger.Log(E_Level.Info, String.Format(StringTable.GetString(-1473268914), If(accepted, StringTable.GetString(-1473268970), StringTable.GetString(-1473268877))))
        Catch ex As Exception
            Logger.Log(E_Level.Error, String.Format(StringTable.GetString(-1473268951), ex.Message))
        End Try
    End Sub

    ''' <summary>
    ''' Module ids are the folder names directly under the modules root. The fixed id at the end is
    ''' set even when listing fails, because folder errors are swallowed separately.
    ''' </summary>
    Private Sub ApplyConsentToAll(accepted As Boolean)
        Try
            Dim moduleIds As New List(Of String)
            Try
                Dim modulesRoot = Logger.GetModulesRoot()
                If IO.Directory.Exists(modulesRoot) Then
                    For Each moduleDir In IO.Directory.GetDirectories(modulesRoot)
                        Dim folderName = IO.Path.GetFileName(moduleDir)
                        If Not Logger.IsEmpty(folderName) Then
                            moduleIds.Add(folderName)
                        End If
                    Next
                End If
            Catch
            End Try
            For Each moduleId In moduleIds
                SetAutoUpdateFor(moduleId, accepted)
            Next
            ' One fixed id that is not a module folder receives the same auto-update value.
            SetAutoUpdateFor(StringTable.GetString(-1473268515), accepted)
        Catch ex As Exception
            Logger.Log(E_Level.Warning, String.Format(StringTable.GetString(-1473268490), ex.Message))
        End Try
    End Sub

    ''' <summary>
    ''' Creates fresh settings when none are stored, so a module without settings still gets the
    ''' flag written. Empty ids are ignored.
    ''' </summary>
    Private Shared Sub SetAutoUpdateFor(moduleId As String, enabled As Boolean)
        Try
            If Logger.IsEmpty(moduleId) Then
                Return
            End If
            Dim settings = M_Settings.f_get(moduleId)
            If settings Is Nothing Then
                settings = New C_Settings()
            End If
            settings.AutoUpdate = enabled
            M_Settings.s_write(moduleId, settings)
        Catch ex As Exception
            Logger.Log(E_Level.Warning, String.Format(StringTable.GetString(-1473268579), moduleId, ex.Message))
        End Try
    End Sub

    Private Shared Sub HookAssemblyResolver()
        Try
            ' The static flag is set only after AddHandler succeeds, so later calls skip re-adding
            ' and a failed attempt can be tried again.
            Static _assemblyResolverHooked As Boolean = False
            If _assemblyResolverHooked Then Exit Sub
            AddHandler AppDomain.CurrentDomain.AssemblyResolve, AddressOf ResolveAssemblyFromDisk
            _assemblyResolverHooked = True
            Logger.Log(E_Level.Info, StringTable.GetString(-1473268668))
        Catch ex As Exception
            Logger.Log(E_Level.Warning, String.Format(StringTable.GetString(-1473268619), ex.Message))
        End Try
    End Sub

    ''' <summary>
    ''' Sorts candidates by path pattern. Example: A matches a preferred pattern, B matches none, C
    ''' matches an excluded one; this returns [A]. With only B and C it returns [B], and with only C
    ''' it returns Nothing.
    ''' </summary>
    Private Shared Function FilterCandidateAssemblies(candidates As List(Of Tuple(Of String, Version))) As List(Of Tuple(Of String, Version))
        If candidates Is Nothing OrElse candidates.Count = 0 Then Return Nothing

        Dim preferredA = String.Format(StringTable.GetString(-1473268707), _buildKind)
        Dim preferredB = String.Format(StringTable.GetString(-1473268703), _buildKind)

        Dim excludedA = String.Format(StringTable.GetString(-1473268707), _altBuildKind)
        Dim excludedB = String.Format(StringTable.GetString(-1473268703), _altBuildKind)

        Dim priority As New List(Of Tuple(Of String, Version))
        Dim fallback As New List(Of Tuple(Of String, Version))

        For Each candidate In candidates
            If candidate Is Nothing Then Continue For
            Dim path = candidate.Item1
            If Logger.IsEmpty(path) Then Continue For

            ' Exclusion is checked before preference, so a path matching both kinds is dropped.
            If path.IndexOf(excludedA, StringComparison.OrdinalIgnoreCase) >= 0 OrElse
               path.IndexOf(excludedB, StringComparison.OrdinalIgnoreCase) >= 0 Then
                Continue For
            End If

            If path.IndexOf(preferredA, StringComparison.OrdinalIgnoreCase) >= 0 OrElse
               path.IndexOf(preferredB, StringComparison.OrdinalIgnoreCase) >= 0 Then
                priority.Add(candidate)
            Else
                fallback.Add(candidate)
            End If
        Next

        Return If(priority.Count > 0, priority, If(fallback.Count > 0, fallback, Nothing))
    End Function

    ''' <summary>
    ''' Looks the requested name up in the shared index and loads the best file. On a miss, or when
    ''' the chosen file no longer exists, it rebuilds the index once from disk and tries again.
    ''' </summary>
    Private Shared Function LoadIndexedAssembly(folder As String, assemblyName As String) As Reflection.Assembly
        Try
            Dim dllName As String = Nothing
            Dim reqVer As Version = Nothing

            Try
                Dim nameObj As Reflection.AssemblyName = New Reflection.AssemblyName(assemblyName)
                dllName = nameObj.Name
                reqVer = nameObj.Version
            Catch
                ' If the display name cannot be parsed, the raw string is used as the simple name
                ' and no version is requested.
                dllName = assemblyName
            End Try

            If Logger.IsEmpty(dllName) Then Return Nothing

            Dim pool As List(Of Tuple(Of String, Version)) = Nothing
            SyncLock _indexLock
                If _assemblyIndex Is Nothing Then
                    _assemblyIndex = IndexAssemblyFolder(folder)
                End If
                ' TryGetValue leaves pool as Nothing for an unknown name, and the picker then
                ' returns Nothing.
                _assemblyIndex.TryGetValue(dllName, pool)
            End SyncLock

            Dim resolved As String = PickBestVersionPath(FilterCandidateAssemblies(pool), reqVer)
            ' Retrying on the unfiltered pool lets a file of the excluded build kind load when
            ' nothing else has that name.
            If Logger.IsEmpty(resolved) Then resolved = PickBestVersionPath(pool, reqVer)

            If Not Logger.IsEmpty(resolved) AndAlso IO.File.Exists(resolved) Then
                Return Reflection.Assembly.LoadFrom(resolved)
            End If

            SyncLock _indexLock
                ' The rebuild picks up files added since the index was built. It replaces the
                ' shared index for every later lookup.
                _assemblyIndex = IndexAssemblyFolder(folder)
                _assemblyIndex.TryGetValue(dllName, pool)
            End SyncLock

            resolved = PickBestVersionPath(FilterCandidateAssemblies(pool), reqVer)
            If Logger.IsEmpty(resolved) Then resolved = PickBestVersionPath(pool, reqVer)

            If Not Logger.IsEmpty(resolved) AndAlso IO.File.Exists(resolved) Then
                Return Reflection.Assembly.LoadFrom(resolved)
            End If

            Return Nothing
        Catch ex As Exception
            Logger.Log(E_Level.Warning, String.Format(StringTable.GetString(-1473268683), assemblyName, ex.Message))
            Return Nothing
        End Try
    End Function

    ''' <summary>
    ''' A missing or all-zero requested version takes the highest version. Otherwise the order is
    ''' exact match, then smallest newer, then largest older. Example: with 1.0, 2.0 and 3.0, a
    ''' request for 2.5 gives 3.0, a request for 4.0 gives 3.0, and a request for 2.0 gives 2.0.
    ''' </summary>
    Private Shared Function PickBestVersionPath(candidates As List(Of Tuple(Of String, Version)), requested As Version) As String
        If candidates Is Nothing OrElse candidates.Count = 0 Then Return Nothing
        ' Build and Revision are -1 when unset, so the <= 0 checks count 1.0-style zeros and unset
        ' parts alike.
        If requested Is Nothing OrElse (requested.Major = 0 AndAlso requested.Minor = 0 AndAlso requested.Build <= 0 AndAlso requested.Revision <= 0) Then
            Return candidates.OrderByDescending(Function(c) c.Item2).First().Item1
        End If

        Dim exact = candidates.FirstOrDefault(Function(c) c.Item2 = requested)
        If exact IsNot Nothing Then Return exact.Item1

        Dim newer = candidates.Where(Function(c) c.Item2 > requested).OrderBy(Function(c) c.Item2).FirstOrDefault()
        If newer IsNot Nothing Then Return newer.Item1

        Dim olderCandidates = candidates.Where(Function(c) c.Item2 < requested)
        Dim older = olderCandidates.OrderByDescending(Function(c) c.Item2).FirstOrDefault()
        If older IsNot Nothing Then Return older.Item1

        Return Nothing
    End Function

    ''' <summary>
    ''' Scans the folder and all subfolders and groups files by assembly simple name, so copies in
    ''' several folders become several entries.
    ''' </summary>
    Private Shared Function IndexAssemblyFolder(folder As String) As Dictionary(Of String, List(Of Tuple(Of String, Version)))
        Dim index As New Dictionary(Of String, List(Of Tuple(Of String, Version)))(StringComparer.OrdinalIgnoreCase)
        Try
            If Not IO.Directory.Exists(folder) Then Return index
            For Each filePath In IO.Directory.EnumerateFiles(folder, StringTable.GetString(-1473277697), IO.SearchOption.AllDirectories)
                Dim simpleName As String = Nothing
                Dim fileVersion As Version = Nothing
                Try
                    ' GetAssemblyName throws for files that are not managed assemblies; those
                    ' files are skipped.
                    Dim nameInfo = System.Reflection.AssemblyName.GetAssemblyName(filePath)
                    simpleName = nameInfo.Name
                    fileVersion = nameInfo.Version
                Catch
                End Try
                If Logger.IsEmpty(simpleName) Then Continue For
                ' A file with no version is indexed as 0.0, so it still counts but ranks lowest.
                If fileVersion Is Nothing Then fileVersion = New Version(0, 0)
                Dim entries As List(Of Tuple(Of String, Version)) = Nothing
                If Not index.TryGetValue(simpleName, entries) Then
                    entries = New List(Of Tuple(Of String, Version))()
                    index(simpleName) = entries
                End If
                entries.Add(Tuple.Create(filePath, fileVersion))
            Next
        Catch ex As Exception
            ' A failure partway through returns whatever was indexed so far, not an empty index.
            Logger.Log(E_Level.Warning, String.Format(StringTable.GetString(-1473268262), ex.Message))
        End Try
        Return index
    End Function

    ''' <summary>
    ''' Tries locations in a fixed order and returns the first load. Returning Nothing lets the
    ''' runtime report its normal load failure.
    ''' </summary>
    Private Shared Function ResolveAssemblyFromDisk(sender As Object, args As ResolveEventArgs) As Reflection.Assembly
        Try
            Dim requested = New Reflection.AssemblyName(args.Name)
            Dim simpleName = requested.Name

            If Logger.IsEmpty(simpleName) Then
                Return Nothing
            End If

            ' For this one name, an assembly already loaded in the domain is returned, so no
            ' second copy is loaded from disk.
            If simpleName.Equals(StringTable.GetString(-1473268348), StringComparison.OrdinalIgnoreCase) Then
                For Each loaded In AppDomain.CurrentDomain.GetAssemblies()
                    If loaded Is Nothing Then Continue For
                    If String.Equals(loaded.GetName().Name, StringTable.GetString(-1473268348), StringComparison.OrdinalIgnoreCase) Then
                        Return loaded
                    End If
                Next
            End If

            Try
                ' RequestingAssembly can be Nothing, and Location can throw for dynamic
                ' assemblies; the inner Catch moves on to the host folder.
                Dim requesterPath = args.RequestingAssembly?.Location
                If Not Logger.IsEmpty(requesterPath) Then
                    Dim requesterDir = IO.Path.GetDirectoryName(requesterPath)
                    If Not Logger.IsEmpty(requesterDir) Then
                        Dim requesterCandidate = IO.Path.Combine(requesterDir, simpleName & StringTable.GetString(-1473268316))
                        If IO.File.Exists(requesterCandidate) Then
                            Return Reflection.Assembly.LoadFrom(requesterCandidate)
                        End If
                    End If
                End If
            Catch
            End Try

            Dim hostPath = GetType(C_Host).Assembly.Location
            Dim hostDir = If(Logger.IsEmpty(hostPath), String.Empty, IO.Path.GetDirectoryName(hostPath))
            If Not Logger.IsEmpty(hostDir) Then
                Dim localCandidate = IO.Path.Combine(hostDir, simpleName & StringTable.GetString(-1473268316))
                If IO.File.Exists(localCandidate) Then
                    Return Reflection.Assembly.LoadFrom(localCandidate)
                End If

                ' Goes two levels above the host's folder and takes the packages root from there.
                ' Only this location uses the versioned index.
                Dim parentDir = IO.Path.GetDirectoryName(hostDir)
                If Not Logger.IsEmpty(parentDir) Then
                    Dim grandParentDir = IO.Path.GetDirectoryName(parentDir)
                    If Not Logger.IsEmpty(grandParentDir) Then
                        Dim sharedDir = Logger.GetPackagesRoot(grandParentDir)
                        If IO.Directory.Exists(sharedDir) Then
                            Dim indexed = LoadIndexedAssembly(sharedDir, args.Name)
                            If indexed IsNot Nothing Then
                                Return indexed
                            End If
                        End If
                    End If
                End If
            End If

            ' Each module folder is checked for one of two version-folder names. Only the newest
            ' version folder is searched, and the first module holding the file wins, in directory
            ' enumeration order.
            Dim modulesRoot = Logger.GetModulesRoot()
            If IO.Directory.Exists(modulesRoot) Then
                For Each moduleDir As String In IO.Directory.GetDirectories(modulesRoot)
                    Dim versionsDir = IO.Path.Combine(moduleDir, StringTable.GetString(-1473277821))
                    If Not IO.Directory.Exists(versionsDir) Then
                        versionsDir = IO.Path.Combine(moduleDir, StringTable.GetString(-1473277804))
                        If Not IO.Directory.Exists(versionsDir) Then Continue For
                    End If

                    Dim versionDirs = IO.Directory.GetDirectories(versionsDir).ToList()
                    If versionDirs.Count = 0 Then Continue For

                    Dim chosenDir = Logger.NewestVersionFolder(versionDirs)
                    If Logger.IsEmpty(chosenDir) Then Continue For

                    Dim moduleCandidate = IO.Path.Combine(chosenDir, simpleName & StringTable.GetString(-1473268316))
                    If Not IO.File.Exists(moduleCandidate) Then Continue For

                    Return Reflection.Assembly.LoadFrom(moduleCandidate)
                Next
            End If
        Catch ex As Exception
            Logger.Log(E_Level.Warning, String.Format(StringTable.GetString(-1473268305), args?.Name, ex.Message))
        End Try
        Return Nothing
    End Function

    ''' <summary>
    ''' Startup order matters. Cleanup and the plugin update check run first, each in its own Try so
    ''' one failure does not stop the rest. License verification comes next, and a block ends
    ''' startup before the guard, timer or watchers run.
    ''' </summary>
    Private Sub RunStartupChecks()
        Try
            Logger.Log(E_Level.Info, StringTable.GetString(-1473268400))
            Try
                DeleteObsoleteFiles()
            Catch ex As Exception
                Logger.Log(E_Level.Warning, String.Format(StringTable.GetString(-1473268479), ex.Message))
            End Try

            Try
                C_Install.s_sweepPending()
            Catch ex As Exception
                Logger.Log(E_Level.Warning, String.Format(StringTable.GetString(-1473268437), ex.Message))
            End Try

            Try
                CheckForPluginUpdate()
            Catch ex As Exception
                Logger.Log(E_Level.Warning, String.Format(StringTable.GetString(-1473280437), ex.Message))
            End Try


            VerifyLicenseOnStart()

            If _isBlocked Then
                Exit Sub
            End If

            Dim serverMoment As Date? = Nothing
            ' CompareExchange with the same value on both sides reads the field atomically without
            ' changing it.
            If _relayResponse IsNot Nothing AndAlso Threading.Interlocked.CompareExchange(_activationState, 0, 0) = 1 Then
                serverMoment = _relayResponse.ServerMoment
            End If

            Dim guardResult = _guard.f_evaluate(_vaultRecord, serverMoment)
            ' Guard issues are only counted in a debug log; they do not stop startup.
            If Not guardResult.Clean Then
                Logger.Log(E_Level.Debug, String.Format(StringTable.GetString(-1473268012), guardResult.Issues.Count))
            End If

            ' A missing or expired relay response forces a full refresh (True); otherwise a
            ' lighter refresh (False) is done.
            If _relayResponse Is Nothing OrElse IsRelayExpired() Then
                Logger.Log(E_Level.Info, StringTable.GetString(-1473267971))
                RefreshAccess(True)
            Else
                RefreshAccess(False)
            End If

            Dim isActive = _activationState2.TryActivate()
            If isActive Then
                StartSession()
            Else
                Logger.Log(E_Level.Info, StringTable.GetString(-1473268194))
            End If

            ' The timer and watchers start whether or not activation succeeded; only the session
            ' and the background work depend on it.
            StartPeriodicCheck()

            StartWatchers()
            Logger.Log(E_Level.Info, StringTable.GetString(-1473267805))

            If isActive Then
                ' Consent, catalog refresh and module updates run one after another on one pool
                ' thread. One exception stops the rest of that sequence and is logged once.
                Threading.Tasks.Task.Run(
                    Sub()
                        Try
                            PromptForConsent()
                            RefreshModuleCatalog()
                            UpdateModules(Nothing)
                        Catch ex As Exception
                            Logger.Log(E_Level.Error, String.Format(StringTable.GetString(-1473307966), ex.Message))
                        End Try
                    End Sub)
            End If

        Catch ex As Exception
            Logger.Log(E_Level.Error, String.Format(StringTable.GetString(-1473267868), ex.Message))
        End Try
    End Sub

    ''' <summary>
    ''' The timer fires on a pool thread after 60 s and every 60 s after that, calling
    ''' StopPollTimer. It is created once per instance.
    ''' </summary>
    Private Sub StartPeriodicCheck()
        Try
            If _idleTimer IsNot Nothing Then Exit Sub

            _idleTimer = New Threading.Timer(
                Sub(state) StopPollTimer(),
                Nothing,
                60000,
                60000)
        Catch ex As Exception
            Logger.Log(E_Level.Warning, String.Format(StringTable.GetString(-1473267846), ex.Message))
        End Try
    End Sub

End Class
End Namespace
