' Loads, unloads and reloads add-in modules for the Inventor host, and migrates legacy Inventor
' add-ins onto those modules. A module file is found on disk under the modules root, the module
' name, the Channel folder and the highest-sorting version folder. It is then loaded as a hot
' session through M_HotLoader, or retired from the _modules list. The load, unload and reload
' operations are published on _broker as delegates alongside a trust check, and each returns an
' empty string for success and a message otherwise. Legacy migration and pending legacy sessions
' both stop once a marker file exists in the data folder.
Imports System.Collections.Generic
Imports System.Linq
Imports System.Runtime.InteropServices
Imports System.Threading
Imports SolnoFen.Common
Imports SolnoFen.Engine
Imports SolnoFen.[Global]
Imports SolnoFen.Shield
Imports Inventor

Namespace Host

    Partial Public Class C_Host
        Implements ApplicationAddInServer

#Region " 0/3 FIELDS - TYPES - ENUMS 0/3 "

        ''' <summary>
        ''' When this is Nothing, ProcessPendingModules, MigrateLegacyAddIns and
        ''' ProcessPendingSessions return without doing any work.
        ''' </summary>
        Private _inventorApplication As Inventor.Application
        ''' <summary>
        ''' Subfolder name between a module's folder and its version folders in FindModulePath, so
        ''' only modules published under this channel are found.
        ''' </summary>
        Private Channel As String
        ''' <summary>
        ''' Used by ProcessPendingModules as a 0/1 busy flag through Interlocked, not as a count: it
        ''' is 1 while a pass runs and is reset to 0 in that pass's Finally.
        ''' </summary>
        Private _errorCount As Integer
        ''' <summary>
        ''' Single-shot timer reused across ScheduleDeferredLoad calls; it is created lazily and
        ''' only touched under _timerLock.
        ''' </summary>
        Private _deferredTimer As Threading.Timer
        Private ReadOnly _timerLock As Object

        ''' <summary>
        ''' Fallback for ProcessPendingSessions that maps a module name to legacy client ids,
        ''' consulted only when FindModule returns no loaded module for that name.
        ''' </summary>
        Private Shared ReadOnly _legacyClientMap As Dictionary(Of String, String())

#End Region  '> 0/3 FIELDS - TYPES - ENUMS 0/3

#Region " 1/3 METHODS - PRIVATE - PRIMARY 1/3 "

        ''' <summary>
        ''' Reloads every module flagged True in LaunchedModules, but only after
        ''' RemoveHiddenRibbonTabs reports success through the lambda passed to RunOnUiThread. If
        ''' tabsRemoved is still False when RunOnUiThread returns, nothing is loaded. A failure on
        ''' one module is logged and does not stop the loop.
        ''' </summary>
        Friend Sub ProcessPendingModules()
            ' Non-reentrant guard: the first caller swaps 0 to 1 and runs, while a concurrent
            ' caller sees 1 and returns at once without queuing. The Finally runs on every Return
            ' inside the Try, so the flag is put back to 0 on each path.
            If Interlocked.CompareExchange(_errorCount, 1, 0) = 0 Then
                Try
                    Dim tabsRemoved As Boolean
                    If _inventorApplication Is Nothing Then
                        Return
                    End If
                    tabsRemoved = False
                    RunOnUiThread(Sub() tabsRemoved = RemoveHiddenRibbonTabs())
                    If Not tabsRemoved Then
                        Return
                    End If
                    Try
                        ' Short pause between removing the tabs and loading modules; an interrupt
                        ' during the sleep is ignored, so loading still goes ahead.
                        Thread.Sleep(200)
                    Catch
                    End Try
                    Dim names As List(Of String)
                    ' The flagged names are copied with ToList under _pendingLock, so
                    ' VerifyAndLoadModule runs outside the lock and later changes to
                    ' LaunchedModules cannot disturb the loop.
                    SyncLock _pendingLock
                        names = LaunchedModules.Where(Function(e) e.Value).Select(Function(e) e.Key).ToList()
                    End SyncLock
                    For Each name As String In names
                        Try
                            VerifyAndLoadModule(name)
                        Catch ex As Exception
                            Logger.Log(E_Level.Warning, String.Format(StringTable.GetString(-1473257054), name, ex.Message))
                        End Try
                    Next
                    ' The logged count is the number of names attempted, including those whose
                    ' reload failed.
                    Logger.Log(E_Level.Info, String.Format(StringTable.GetString(-1473257207), names.Count))
                    Return
                Catch ex As Exception
                    Logger.Log(E_Level.Warning, String.Format(StringTable.GetString(-1473256755), ex.Message))
                    Return
                Finally
                    Interlocked.Exchange(_errorCount, 0)
                End Try
            End If
        End Sub

        ''' <summary>
        ''' Initializes M_HotLoader with _broker, then publishes four delegates on it, each keyed by
        ''' a looked-up name and tagged with callerAssembly. A failing s_init is logged and
        ''' publishing continues. A failing Publish jumps to the outer catch, so the handlers after
        ''' it are not published.
        ''' </summary>
        Friend Sub PublishHandlers(callerAssembly As Reflection.Assembly)
            Try
                Dim trustCheck As Func(Of String, String, String)
                Dim loadHandler, unloadHandler, reloadHandler As Func(Of String, String)
                Try
                    M_HotLoader.s_init(_broker)
                Catch ex As Exception
                    Logger.Log(E_Level.Warning, String.Format(StringTable.GetString(-1473256719), ex.Message))
                End Try
                ' Takes a folder and a file path and returns an empty string when the file may
                ' load, otherwise a reason (see CheckTrustLevel).
                trustCheck = Function(folder As String, filePath As String) CheckTrustLevel(folder, filePath)
                _broker.Publish(StringDecoder.GetString(-509941432), trustCheck, callerAssembly)
                loadHandler = Function(moduleName As String) LoadModuleByName(moduleName)
                _broker.Publish(StringTable.GetString(-1473256844), loadHandler, callerAssembly)
                unloadHandler = Function(moduleName As String) UnloadModuleByName(moduleName)
                _broker.Publish(StringTable.GetString(-1473256945), unloadHandler, callerAssembly)
                ' Reload is published as VerifyAndLoadModule, which skips the work when the
                ' installed revision already matches.
                reloadHandler = Function(moduleName As String) VerifyAndLoadModule(moduleName)
                _broker.Publish(StringTable.GetString(-1473256916), reloadHandler, callerAssembly)
            Catch ex As Exception
                Logger.Log(E_Level.Warning, String.Format(StringTable.GetString(-1473256511), ex.Message))
            End Try
        End Sub

        ''' <summary>
        ''' Loads a module as a new hot session. It refuses when the name is empty, when a _modules
        ''' entry or an existing hot session already has that name (compared ignoring case), or when
        ''' no module file is found.
        ''' </summary>
        Private Function LoadModuleByName(moduleName As String) As String
            Try
                If Logger.IsEmpty(moduleName) Then
                    Return StringTable.GetString(-1473256458)
                End If
                Dim modulePath, loadError As String
                ' A failure while scanning _modules is swallowed, so the duplicate check is
                ' skipped rather than blocking the load.
                Try
                    If _modules IsNot Nothing Then
                        For Each entry As ModuleEntry In _modules
                            If entry IsNot Nothing AndAlso String.Equals(entry.GetModuleId(), moduleName, StringComparison.OrdinalIgnoreCase) Then
                                Return StringTable.GetString(-1473256563)
                            End If
                        Next
                    End If
                Catch
                End Try
                For Each session As C_HotSession In M_HotLoader.f_sessions()
                    If session IsNot Nothing AndAlso String.Equals(session.ModuleName, moduleName, StringComparison.OrdinalIgnoreCase) Then
                        Return StringTable.GetString(-1473256532)
                    End If
                Next
                modulePath = FindModulePath(moduleName)
                If Logger.IsEmpty(modulePath) Then
                    Return StringTable.GetString(-1473256635)
                End If
                loadError = String.Empty
                ' A Nothing result means the load failed; loadError is returned when it holds
                ' text, otherwise a fixed message.
                If M_HotLoader.f_load(modulePath, True, loadError) Is Nothing Then
                    Logger.Log(E_Level.Warning, String.Format(StringTable.GetString(-1473256610), moduleName, loadError))
                    Return If(Logger.IsEmpty(loadError), StringTable.GetString(-1473256577), loadError)
                End If
                Logger.Log(E_Level.Info, String.Format(StringTable.GetString(-1473256695), moduleName, modulePath))
                Return String.Empty
            Catch ex As Exception
                Logger.Log(E_Level.Error, String.Format(StringTable.GetString(-1473256610), moduleName, ex.Message))
                Return String.Format(StringTable.GetString(-1473256649), ex.Message)
            End Try
        End Function

        ''' <summary>
        ''' Unloads by name in two independent steps: first a matching hot session through
        ''' M_HotLoader, then a matching entry in _modules, which is retired and removed. Either
        ''' step counts as an unload. If neither step matches, the not-found message is returned.
        ''' </summary>
        Private Function UnloadModuleByName(moduleName As String) As String
            If Logger.IsEmpty(moduleName) Then
                Return StringTable.GetString(-1473256458)
            End If
            Dim target As ModuleEntry
            Dim unloaded As Boolean = False
            Dim found As C_HotSession
            Dim unloadError As String
            Try
                found = Nothing
                For Each session As C_HotSession In M_HotLoader.f_sessions()
                    If session IsNot Nothing AndAlso String.Equals(session.ModuleName, moduleName, StringComparison.OrdinalIgnoreCase) Then
                        found = session
                        Exit For
                    End If
                Next
                If found IsNot Nothing Then
                    unloadError = String.Empty
                    ' If the hot session fails to unload, the method returns here and leaves any
                    ' matching _modules entry untouched.
                    If Not M_HotLoader.f_unload(found, unloadError, Nothing) Then
                        Logger.Log(E_Level.Warning, String.Format(StringTable.GetString(-1473256248), moduleName, unloadError))
                        Return If(Logger.IsEmpty(unloadError), StringTable.GetString(-1473256287), unloadError)
                    End If
                    Logger.Log(E_Level.Info, String.Format(StringTable.GetString(-1473256259), moduleName))
                    unloaded = True
                End If
                ' Errors in this step are swallowed, so an already successful hot-session unload
                ' still reports success.
                Try
                    If _modules IsNot Nothing Then
                        target = Nothing
                        For Each entry As ModuleEntry In _modules
                            If entry IsNot Nothing AndAlso String.Equals(entry.GetModuleId(), moduleName, StringComparison.OrdinalIgnoreCase) Then
                                target = entry
                                Exit For
                            End If
                        Next
                        ' The entry is removed only after the search loop has exited, so _modules
                        ' is not changed while it is being enumerated. If Retire throws, the
                        ' failure is logged and the entry is still removed.
                        If target IsNot Nothing Then
                            Try
                                target.GetModule()?.Retire()
                            Catch ex As Exception
                                Logger.Log(E_Level.Warning, String.Format(StringTable.GetString(-1473256356), moduleName, ex.Message))
                            End Try
                            _modules.Remove(target)
                            Logger.Log(E_Level.Info, String.Format(StringTable.GetString(-1473256399), moduleName))
                            unloaded = True
                        End If
                    End If
                Catch
                End Try
                If Not unloaded Then
                    ' VerifyAndLoadModule compares against this same looked-up message. Both sites
                    ' must use the same key, or a missing module would read as an unload failure.
                    Return StringTable.GetString(-1473255949)
                End If
                Return String.Empty
            Catch ex As Exception
                Logger.Log(E_Level.Error, String.Format(StringTable.GetString(-1473256052), moduleName, ex.Message))
                Return String.Format(StringTable.GetString(-1473256017), ex.Message)
            End Try
        End Function

        ''' <summary>
        ''' Reloads a module by unloading it and then loading it. The reload is skipped when
        ''' FindModuleRevision returns a revision equal, ignoring case, to the id parsed from the
        ''' installed module's folder name. Any error in that check falls through to a full reload.
        ''' </summary>
        Private Function VerifyAndLoadModule(moduleName As String) As String
            If Logger.IsEmpty(moduleName) Then
                Return StringTable.GetString(-1473256458)
            End If
            Try
                Dim revision As String = FindModuleRevision(moduleName)
                If Not Logger.IsEmpty(revision) Then
                    Dim installed As String = GetClientIdFromPath(moduleName)
                    If Not Logger.IsEmpty(installed) AndAlso String.Equals(revision, installed, StringComparison.OrdinalIgnoreCase) Then
                        Logger.Log(E_Level.Info, String.Format(StringTable.GetString(-1473256126), moduleName, revision))
                        Return String.Empty
                    End If
                End If
            Catch
            End Try
            Try
                Dim unloadResult As String = UnloadModuleByName(moduleName)
                ' Any unload message other than not-found aborts the reload with a wrapped error.
                ' Success or not-found goes on to LoadModuleByName, so this also loads a module
                ' that was never loaded.
                If Not Logger.IsEmpty(unloadResult) AndAlso Not String.Equals(unloadResult, StringTable.GetString(-1473255949), StringComparison.OrdinalIgnoreCase) Then
                    Return String.Format(StringTable.GetString(-1473255759), unloadResult)
                End If
                Return LoadModuleByName(moduleName)
            Catch ex As Exception
                Logger.Log(E_Level.Error, String.Format(StringTable.GetString(-1473255849), moduleName, ex.Message))
                Return String.Format(StringTable.GetString(-1473255822), ex.Message)
            End Try
        End Function

        ''' <summary>
        ''' Derives an id from the name of the version folder holding the module file. The folder
        ''' name must start with a looked-up prefix; its first character is dropped and the text up
        ''' to the first underscore is kept.
        ''' </summary>
        Private Function GetClientIdFromPath(moduleName As String) As String
            Try
                Dim modulePath As String = FindModulePath(moduleName)
                If Logger.IsEmpty(modulePath) Then
                    Return String.Empty
                End If
                Dim folderName As String = IO.Path.GetFileName(IO.Path.GetDirectoryName(modulePath))
                If Logger.IsEmpty(folderName) OrElse Not folderName.StartsWith(StringTable.GetString(-1473276977), StringComparison.Ordinal) Then
                    Return String.Empty
                End If
                Dim separator As Integer = folderName.IndexOf("_"c)
                ' For a folder named P12_7 that passes the prefix check, the underscore is at
                ' index 3 and the result is 12. With no underscore (index -1), or an underscore at
                ' index 1, everything after the first character is returned.
                Return If(separator > 1, folderName.Substring(1, separator - 1), folderName.Substring(1))
            Catch
                Return String.Empty
            End Try
        End Function

        ''' <summary>
        ''' Returns the path of the module file in the highest-sorting version folder that contains
        ''' it, or an empty string when the channel folder, its subfolders or the file are missing,
        ''' or when any step throws.
        ''' </summary>
        Private Function FindModulePath(moduleName As String) As String
            Try
                If Logger.IsEmpty(moduleName) Then
                    Return String.Empty
                End If
                Dim versionFolders As String()
                Dim channelFolder As String = IO.Path.Combine(Logger.GetModulesRoot(), moduleName, Channel)
                If Not IO.Directory.Exists(channelFolder) Then
                    Return String.Empty
                End If
                versionFolders = Nothing
                Try
                    versionFolders = IO.Directory.GetDirectories(channelFolder)
                Catch
                    Return String.Empty
                End Try
                If versionFolders Is Nothing OrElse versionFolders.Length = 0 Then
                    Return String.Empty
                End If
                ' Folder names are sorted in descending order, so the first folder that holds the
                ' module file wins. Runs of digits compare by number: "1.10" sorts ahead of "1.9".
                Array.Sort(versionFolders, Function(left As String, right As String) CompareVersionNames(IO.Path.GetFileName(right), IO.Path.GetFileName(left)))
                For Each versionFolder As String In versionFolders
                    ' A version folder without the module file is skipped, so an incomplete newest
                    ' version falls back to the next lower one.
                    Dim candidate As String = IO.Path.Combine(versionFolder, moduleName & StringTable.GetString(-1473268316))
                    If IO.File.Exists(candidate) Then
                        Return candidate
                    End If
                Next
                Return String.Empty
            Catch ex As Exception
                Logger.Log(E_Level.Warning, String.Format(StringTable.GetString(-1473255915), moduleName, ex.Message))
                Return String.Empty
            End Try
        End Function

        ''' <summary>
        ''' Natural-order comparison of folder names. Where both sides have a digit, whole digit
        ''' runs are compared as numbers: leading zeros are dropped, the longer run is larger, and
        ''' runs of equal length compare ordinally, so no run is ever too long to compare. Other
        ''' characters compare by char code, so case matters.
        ''' </summary>
        Private Shared Function CompareVersionNames(left As String, right As String) As Integer
            Dim i As Integer = 0
            Dim j As Integer = 0
            While i < left.Length AndAlso j < right.Length
                If left(i) >= "0"c AndAlso left(i) <= "9"c AndAlso right(j) >= "0"c AndAlso right(j) <= "9"c Then
                    Dim startLeft As Integer = i
                    Dim startRight As Integer = j
                    While i < left.Length AndAlso left(i) >= "0"c AndAlso left(i) <= "9"c
                        i += 1
                    End While
                    While j < right.Length AndAlso right(j) >= "0"c AndAlso right(j) <= "9"c
                        j += 1
                    End While
                    Dim leftRun As String = left.Substring(startLeft, i - startLeft).TrimStart("0"c)
                    Dim rightRun As String = right.Substring(startRight, j - startRight).TrimStart("0"c)
                    ' For 1.10 against 1.9, the runs 1 and 1 tie and the dots tie. Then run 10
                    ' (length 2) beats run 9 (length 1), so the result is positive. Runs 007 and 7
                    ' both trim to 7 and tie.
                    Dim runResult As Integer = leftRun.Length.CompareTo(rightRun.Length)
                    If runResult = 0 Then
                        runResult = String.CompareOrdinal(leftRun, rightRun)
                    End If
                    If runResult <> 0 Then
                        Return runResult
                    End If
                Else
                    If left(i) <> right(j) Then
                        Return left(i).CompareTo(right(j))
                    End If
                    i += 1
                    j += 1
                End If
            End While
            ' When one side runs out, the side with more characters left sorts higher. For 1.2
            ' against 1.2.1, 0 characters are left against 2, so 1.2 is smaller. Names that differ
            ' only in leading zeros compare equal.
            Return (left.Length - i).CompareTo(right.Length - j)
        End Function

        ''' <summary>
        ''' An empty result allows the file. Verified allows it, and Failed returns the checker's
        ''' reason or a fixed message. Any other result is allowed only when
        ''' AddInContext.AllowsUnverified accepts the path, and then with a logged warning. An
        ''' exception returns a rejection message rather than allowing the file.
        ''' </summary>
        Private Function CheckTrustLevel(folder As String, filePath As String) As String
            Try
                If Logger.IsEmpty(filePath) Then
                    Return StringTable.GetString(-1473255876)
                End If
                If Logger.IsEmpty(folder) Then
                    ' Without a folder, the file's own directory is used for the check.
                    folder = IO.Path.GetDirectoryName(filePath)
                End If
                Dim trustError As String = Nothing
                Select Case C_Trust.f_check(folder, filePath, trustError)
                    Case E_TrustResult.Verified
                        Return String.Empty
                    Case E_TrustResult.Failed
                        Return If(Logger.IsEmpty(trustError), StringTable.GetString(-1473255474), trustError)
                    Case Else
                        If Not AddInContext.AllowsUnverified(filePath) Then
                            Return StringTable.GetString(-1473255449)
                        End If
                        Logger.Log(E_Level.Warning, String.Format(StringTable.GetString(-1473255534), IO.Path.GetFileName(filePath)))
                        Return String.Empty
                End Select
            Catch ex As Exception
                Logger.Log(E_Level.Warning, String.Format(StringTable.GetString(-1473255219), IO.Path.GetFileName(If(filePath, String.Empty)), ex.Message))
                Return StringTable.GetString(-1473255189)
            End Try
        End Function

        ''' <summary>
        ''' Marks the name as pending and debounces ScheduleRefresh. The timer fires once (period
        ''' -1), 4000 ms after the latest call, because each call made while it waits pushes the due
        ''' time back. The lock stops two threads from each creating a timer.
        ''' </summary>
        Private Sub ScheduleDeferredLoad(moduleName As String)
            Try
                M_LegacySession.s_markPending(moduleName)
                SyncLock _timerLock
                    If _deferredTimer Is Nothing Then
                        _deferredTimer = New Threading.Timer(Sub(state As Object) ScheduleRefresh(), Nothing, 4000, -1)
                    Else
                        _deferredTimer.Change(4000, -1)
                    End If
                End SyncLock
            Catch ex As Exception
                Logger.Log(E_Level.Warning, String.Format(StringTable.GetString(-1473255294), moduleName, ex.Message))
            End Try
        End Sub

        ''' <summary>
        ''' Path of the marker file in the data folder; while that file exists, MigrateLegacyAddIns
        ''' and ProcessPendingSessions do nothing.
        ''' </summary>
        Private Shared Function GetStateFilePath() As String
            Return IO.Path.Combine(Logger.GetDataFolder(), StringTable.GetString(-1473255245))
        End Function

        Private Shared Function StateFileExists() As Boolean
            Try
                Return IO.File.Exists(GetStateFilePath())
            Catch
                Return False
            End Try
        End Function

        ''' <summary>
        ''' Records the UTC time and a reason. A write failure is only logged, so the marker stays
        ''' absent and migration runs again on the next call.
        ''' </summary>
        Private Shared Sub WriteStateFile(reason As String)
            Try
                Dim stateFile As String = GetStateFilePath()
                Logger.EnsureFolder(IO.Path.GetDirectoryName(stateFile))
                IO.File.WriteAllText(stateFile, String.Format(StringTable.GetString(-1473255357), DateTime.UtcNow, reason), System.Text.Encoding.UTF8)
            Catch ex As Exception
                Logger.Log(E_Level.Warning, String.Format(StringTable.GetString(-1473255328), ex.Message))
            End Try
        End Sub

        ''' <summary>
        ''' Finds Inventor add-ins whose client ids are claimed by loaded modules implementing
        ''' I_LegacyMigrator and hands them to LoadButtons on the UI thread. The marker is written
        ''' only when no module claims any id or no add-in qualifies. A missing add-in root returns
        ''' without writing it, so the pass repeats later.
        ''' </summary>
        Friend Sub MigrateLegacyAddIns()
            Try
                Dim buttons As List(Of ButtonDescriptor)
                If StateFileExists() Then
                    Return
                End If
                If _inventorApplication Is Nothing OrElse _modules Is Nothing Then
                    Return
                End If
                Dim clientMap As New Dictionary(Of String, String)(StringComparer.OrdinalIgnoreCase)
                Dim matchingFiles As List(Of String)
                Dim addInRoot As String
                For Each entry As ModuleEntry In _modules.Where(Function(e) e.IsValid() AndAlso e.GetModule() IsNot Nothing)
                    Try
                        Dim migrator As I_LegacyMigrator = TryCast(entry.GetModule(), I_LegacyMigrator)
                        If migrator Is Nothing Then
                            Continue For
                        End If
                        Dim clientIds As IList(Of String) = migrator.LegacyClientIds
                        If clientIds Is Nothing Then
                            Continue For
                        End If
                        ' Ids are normalized before use as keys and the map ignores case. When two
                        ' modules claim the same id, the module later in _modules wins.
                        For Each clientId As String In clientIds
                            Dim normalized As String = NormalizeHexDigits(clientId)
                            If Not Logger.IsEmpty(normalized) Then
                                clientMap(normalized) = entry.GetModuleId()
                            End If
                        Next
                    Catch
                    End Try
                Next
                If clientMap.Count = 0 Then
                    WriteStateFile(StringTable.GetString(-1473255413))
                    Return
                End If
                addInRoot = GetAddInRootFolder()
                If Logger.IsEmpty(addInRoot) Then
                    Return
                End If
                buttons = New List(Of ButtonDescriptor)()
                For Each addIn As ApplicationAddIn In _inventorApplication.ApplicationAddIns
                    Try
                        Dim normalizedId As String = NormalizeHexDigits(addIn.ClientId)
                        If Logger.IsEmpty(normalizedId) Then
                            Continue For
                        End If
                        Dim moduleName As String = Nothing
                        If Not clientMap.TryGetValue(normalizedId, moduleName) Then
                            Continue For
                        End If
                        Dim location As String = String.Empty
                        Try
                            location = addIn.Location
                        Catch
                        End Try
                        If Logger.IsEmpty(location) Then
                            Continue For
                        End If
                        ' Add-ins located under the folder from GetAddInRootFolder are skipped.
                        If location.StartsWith(addInRoot, StringComparison.OrdinalIgnoreCase) Then
                            Continue For
                        End If
                        ' The raw ClientId, not the normalized one, is searched for under the
                        ' add-in location. An add-in with no matching file is logged and skipped.
                        matchingFiles = FindFilesContainingHash(location, addIn.ClientId)
                        If matchingFiles Is Nothing OrElse matchingFiles.Count = 0 Then
                            Logger.Log(E_Level.Warning, String.Format(StringTable.GetString(-1473255040), moduleName, location))
                            Continue For
                        End If
                        Dim displayName As String = String.Empty
                        Try
                            displayName = addIn.DisplayName
                        Catch
                        End Try
                        buttons.Add(New ButtonDescriptor() With {
                            .ModuleName = moduleName,
                            .ClientId = addIn.ClientId,
                            .Location = location,
                            .MatchingFiles = matchingFiles,
                            .DisplayName = displayName})
                    Catch ex As Exception
                        Logger.Log(E_Level.Warning, String.Format(StringTable.GetString(-1473255131), ex.Message))
                    End Try
                Next
                If buttons.Count = 0 Then
                    WriteStateFile(StringTable.GetString(-1473254696))
                    Logger.Log(E_Level.Info, StringTable.GetString(-1473254778))
                    Return
                End If
                ' This path writes no marker itself.
                RunOnUiThread(Sub() LoadButtons(buttons))
            Catch ex As Exception
                Logger.Log(E_Level.Error, String.Format(StringTable.GetString(-1473254873), ex.Message))
            End Try
        End Sub

        ''' <summary>
        ''' Drains the names queued in M_LegacySession and gathers legacy add-in buttons for each
        ''' one. Buttons come from CollectLegacyAddIns when a module by that name is loaded,
        ''' otherwise from the client ids in _legacyClientMap. A name with neither source, or one
        ''' that throws, contributes nothing.
        ''' </summary>
        Friend Sub ProcessPendingSessions()
            Dim pending As List(Of String)
            Dim buttons, found As List(Of ButtonDescriptor)
            Dim owner As I_Module
            Dim clientIds As String()
            Try
                pending = M_LegacySession.f_drainPending()
                If pending Is Nothing OrElse pending.Count = 0 Then
                    Return
                End If
                ' The names are drained before this check, so when the marker exists, or the
                ' application is missing, they are discarded rather than kept for a later pass.
                If StateFileExists() Then
                    Logger.Log(E_Level.Info, String.Format(StringTable.GetString(-1473254453), pending.Count))
                    Return
                End If
                If _inventorApplication Is Nothing Then
                    Return
                End If
                buttons = New List(Of ButtonDescriptor)()
                For Each moduleName As String In pending
                    Try
                        found = Nothing
                        owner = FindModule(moduleName)
                        If owner IsNot Nothing Then
                            found = CollectLegacyAddIns(owner)
                        Else
                            clientIds = Nothing
                            If _legacyClientMap.TryGetValue(moduleName, clientIds) Then
                                found = CollectAddInsByClientIds(moduleName, clientIds)
                            End If
                        End If
                        If found IsNot Nothing Then
                            buttons.AddRange(found)
                        End If
                    Catch
                    End Try
                Next
                If buttons.Count = 0 Then
                    Return
                End If
                Logger.Log(E_Level.Info, String.Format(StringTable.GetString(-1473254634), buttons.Count))
                LoadButtons(buttons)
            Catch ex As Exception
                Logger.Log(E_Level.Error, String.Format(StringTable.GetString(-1473254158), ex.Message))
            End Try
        End Sub

#End Region  '> 1/3 METHODS - PRIVATE - PRIMARY 1/3

    End Class

End Namespace
