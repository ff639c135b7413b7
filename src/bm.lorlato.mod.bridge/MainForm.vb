' Runs the main window of the bridge: it enforces a single running copy, styles and localizes the
' form, remembers the filter text and culture, and drives a staged startup. A named mutex plus a
' PID file carry the single-instance state: TryAcquireInstance sets _instanceMutex and writes the
' file, ActivateRunningInstance reads it from a second launch, and ReleaseInstance clears both on
' close. OnShown applies styling, caches module icons on a pool thread, then posts FinishStartup
' back to the UI thread. FinishStartup refreshes the lists and subscribes RequestRefresh to a
' broker callback, and RequestRefresh debounces later refreshes through a 150 ms timer. The image
' cache is shared between the worker and UI threads under _imageCacheLock.
Imports System.IO
Imports System.Runtime.InteropServices
Imports SolnoFen.Global
Imports SolnoFen.Common

Partial Friend NotInheritable Class MainForm
    Inherits Form

    ''' <summary>
    ''' Win32 imports used only by ActivateRunningInstance to raise another process's main window.
    ''' </summary>
    <DllImport("user32.dll", EntryPoint:="SetForegroundWindow", SetLastError:=True)>
    Private Shared Function SetForegroundWindow(hWnd As IntPtr) As Boolean
    End Function

    <DllImport("user32.dll", EntryPoint:="ShowWindow", SetLastError:=True)>
    Private Shared Function ShowWindow(hWnd As IntPtr, nCmdShow As Integer) As Boolean
    End Function

    ''' <summary>
    ''' Returns True when this process now owns the named mutex. It returns False when another
    ''' process holds it, or when this process already called it successfully.
    ''' </summary>
    Friend Shared Function TryAcquireInstance() As Boolean
        Try
            ' A second call in the same process reports False rather than opening another handle.
            If _instanceMutex IsNot Nothing Then
                Return False
            End If
            Dim createdNew As Boolean = False
            ' The mutex is created with initial ownership requested, and createdNew is True only
            ' when no handle with this name existed anywhere.
            Dim mutex As New Threading.Mutex(True, StringTable.Lookup(1110147760), createdNew)
            If createdNew Then
                _instanceMutex = mutex
                WritePidFile()
                Return True
            End If
            ' Another process created the name first, so this handle is released at once and
            ' nothing is kept.
            mutex.Dispose()
            Return False
        Catch ex As Threading.AbandonedMutexException
            ' The previous owner ended without releasing. A fresh handle is opened with ownership
            ' requested and recorded, and the PID file is rewritten for this process.
            _instanceMutex = New Threading.Mutex(True, StringTable.Lookup(1110147760))
            WritePidFile()
            Return True
        Catch ex As Exception
            ' Any other failure still returns True, so startup continues with _instanceMutex left
            ' Nothing and no PID file written.
            Return True
        End Try
    End Function

    ''' <summary>
    ''' Reports True if this process holds the mutex, or if the name can be opened without taking
    ''' ownership. The probe handle is disposed immediately, and errors count as not running.
    ''' </summary>
    Friend Shared Function IsInstanceRunning() As Boolean
        Try
            If _instanceMutex IsNot Nothing Then
                Return True
            End If
            Dim existing As Threading.Mutex = Nothing
            If Threading.Mutex.TryOpenExisting(StringTable.Lookup(1110147760), existing) Then
                Try
                    existing.Dispose()
                Catch ex As Exception
                End Try
                Return True
            End If
            Return False
        Catch ex As Exception
            Return False
        End Try
    End Function

    ''' <summary>
    ''' Uses the PID file to bring another copy's window forward. For example, file text " 4312\r\n"
    ''' trims to 4312, while empty text, "abc" or "0" all return False.
    ''' </summary>
    Friend Shared Function ActivateRunningInstance() As Boolean
        Try
            If Not QuaneRia.oGF.f_File_exists(_pidFilePath) Then
                Return False
            End If
            Dim pid As Integer
            If Not Integer.TryParse(File.ReadAllText(_pidFilePath).Trim(), pid) Then
                Return False
            End If
            If pid <= 0 Then
                Return False
            End If
            Dim proc As Process = Nothing
            Try
                ' GetProcessById throws when no such process exists, so the file is treated as
                ' stale and deleted.
                proc = Process.GetProcessById(pid)
            Catch ex As Exception
                QuaneRia.oGF.S_File_Delete(_pidFilePath)
                Return False
            End Try
            Try
                Dim handle As IntPtr = proc.MainWindowHandle
                ' The target has no main window yet (for example, still starting). The file is
                ' kept and False is returned.
                If handle = IntPtr.Zero Then
                    Return False
                End If
                ' ShowWindow's result is ignored; only SetForegroundWindow decides the return
                ' value.
                ShowWindow(handle, 9)
                Return SetForegroundWindow(handle)
            Finally
                Try
                    proc.Dispose()
                Catch ex As Exception
                End Try
            End Try
        Catch ex As Exception
            Return False
        End Try
    End Function

    ''' <summary>
    ''' Writes the current process id as plain decimal text, the format ActivateRunningInstance
    ''' parses. A failed write is swallowed, so acquisition still succeeds but activation later
    ''' finds no file.
    ''' </summary>
    Private Shared Sub WritePidFile()
        Try
            File.WriteAllText(_pidFilePath, Process.GetCurrentProcess().Id.ToString())
        Catch ex As Exception
        End Try
    End Sub

    ''' <summary>
    ''' Releases ownership before disposing so other processes can open the name. A failing
    ''' ReleaseMutex (for example, when called from a thread that does not own it) is swallowed so
    ''' disposal and PID file deletion still happen.
    ''' </summary>
    Private Shared Sub ReleaseInstance()
        Try
            If _instanceMutex IsNot Nothing Then
                Try
                    _instanceMutex.ReleaseMutex()
                Catch ex As Exception
                End Try
                _instanceMutex.Dispose()
                _instanceMutex = Nothing
            End If
            If QuaneRia.oGF.f_File_exists(_pidFilePath) Then
                QuaneRia.oGF.S_File_Delete(_pidFilePath)
            End If
        Catch ex As Exception
        End Try
    End Sub

    ''' <summary>
    ''' Instance cleanup runs before the base class raises FormClosed.
    ''' </summary>
    Protected Overrides Sub OnFormClosed(e As FormClosedEventArgs)
        ReleaseInstance()
        MyBase.OnFormClosed(e)
    End Sub

    ''' <summary>
    ''' Fills the background with the style's surface colour instead of BackColor. The base painter
    ''' is used only if that Clear call throws.
    ''' </summary>
    Protected Overrides Sub OnPaintBackground(e As PaintEventArgs)
        Try
            e.Graphics.Clear(M_FormStyle.Surface)
        Catch ex As Exception
            Try
                MyBase.OnPaintBackground(e)
            Catch innerEx As Exception
            End Try
        End Try
    End Sub

    ''' <summary>
    ''' Binds the supported cultures to moduleFilter and selects the saved culture, falling back to
    ''' the default culture. If both are empty or Nothing, an empty key is passed. _isUpdating is
    ''' held True across the binding so OnCultureSelected ignores selection events raised by
    ''' DataSource and s_selectKey.
    ''' </summary>
    Private Sub PopulateCultures()
        Try
            If moduleFilter Is Nothing Then
                Return
            End If
            _isUpdating = True
            Try
                moduleFilter.DataSource = Localization.f_supportedCultures()
                moduleFilter.DisplayMember = StringTable.Lookup(1110147401)
                moduleFilter.ValueMember = StringTable.Lookup(1110147455)
                moduleFilter.IntegralHeight = True
                ' The drop-down lists at most 10 entries before it scrolls.
                moduleFilter.MaxDropDownItems = 10
                Dim savedCulture As String = AppSettings2.GetSavedCulture()
                Dim cultureKey As String = If(String.IsNullOrEmpty(savedCulture), AppSettings2.GetDefaultCulture(), savedCulture)
                Localization.s_selectKey(moduleFilter, If(cultureKey, String.Empty))
            Finally
                _isUpdating = False
            End Try
            ' The handler is attached only after the initial selection is made. The log entry
            ' records the item count and the resulting SelectedIndex, which is -1 if no key
            ' matched.
            AddHandler moduleFilter.SelectedIndexChanged, AddressOf OnCultureSelected
            FileAndHashHelpers.WriteLogEntry(E_Level.Info, String.Format(StringTable.Lookup(1110147441), moduleFilter.Items.Count, moduleFilter.SelectedIndex))
        Catch ex As Exception
            FileAndHashHelpers.WriteLogEntry(E_Level.[Error], String.Format(StringTable.Lookup(1110147370), ex.GetType().Name, ex.Message))
        End Try
    End Sub

    ''' <summary>
    ''' Saves the chosen culture, logs whether the language layer's last write succeeded, then
    ''' relocalizes the form, title and buttons. Events raised while _isUpdating is True are only
    ''' logged.
    ''' </summary>
    Private Sub OnCultureSelected(sender As Object, e As EventArgs)
        If _isUpdating Then
            FileAndHashHelpers.WriteLogEntry(E_Level.Info, StringTable.Lookup(1110147572))
            Return
        End If
        Try
            Dim cultureKey As String = Localization.f_key(moduleFilter)
            FileAndHashHelpers.WriteLogEntry(E_Level.Info, String.Format(StringTable.Lookup(1110147509), cultureKey, moduleFilter.SelectedIndex, M_GlobalLanguage.f_subscriberCount()))
            FileAndHashHelpers.WriteLogEntry(E_Level.Info, String.Format(StringTable.Lookup(1110147182), cultureKey))
            AppSettings2.SaveCulture(cultureKey)
            Dim okText As String
            Dim lastWriteOk As Boolean? = M_GlobalLanguage.g_lastWriteOk
            Dim lastStamp As DateTime? = M_GlobalLanguage.g_lastEntryStamp
            Dim lastPath As String = M_GlobalLanguage.g_lastPath
            ' A missing stamp is shown as a fixed placeholder text instead of a formatted time.
            Dim stampText As String = If(lastStamp.HasValue, lastStamp.Value.ToString(StringTable.Lookup(1110147286)), StringTable.Lookup(1110147106))
            ' Both a Nothing flag and False take the error branch. okText distinguishes them by
            ' printing the flag's value or a placeholder.
            If lastWriteOk.HasValue AndAlso lastWriteOk.Value Then
                FileAndHashHelpers.WriteLogEntry(E_Level.Info, String.Format(StringTable.Lookup(1110147265), cultureKey, stampText, lastPath))
            Else
                okText = If(lastWriteOk.HasValue, lastWriteOk.Value.ToString(), StringTable.Lookup(1110155101))
                FileAndHashHelpers.WriteLogEntry(E_Level.[Error], String.Format(StringTable.Lookup(1110155091), okText, stampText, lastPath, M_GlobalLanguage.g_lastWriteError))
            End If
            ' The title is rebuilt after localization because s_localizeForm can reset Text.
            ' ConfigureButtons failures are swallowed so the completion entry is still logged.
            Localization.s_localizeForm(Me)
            AppendVersionToTitle()
            Try
                ConfigureButtons()
            Catch ex As Exception
            End Try
            FileAndHashHelpers.WriteLogEntry(E_Level.Info, StringTable.Lookup(1110155136))
        Catch ex As Exception
            FileAndHashHelpers.WriteLogEntry(E_Level.[Error], String.Format(StringTable.Lookup(1110154825), ex.GetType().Name, ex.Message))
        End Try
    End Sub

    ''' <summary>
    ''' The saved culture is applied and the form localized before base OnLoad raises Load, so Load
    ''' handlers see translated text. Any failure here is ignored.
    ''' </summary>
    Protected Overrides Sub OnLoad(e As EventArgs)
        Try
            AppSettings2.ApplySavedCulture()
            Localization.s_localizeForm(Me)
            AppendVersionToTitle()
        Catch ex As Exception
        End Try
        MyBase.OnLoad(e)
    End Sub

    ''' <summary>
    ''' Restores the saved filter text. Both missing settings and a Nothing FilterText yield an
    ''' empty box. TextChanged is subscribed after the assignment, so restoring never triggers a
    ''' save.
    ''' </summary>
    Private Sub LoadFilterText()
        Try
            Dim settings As AppSettings = SettingsStore.LoadSettings()
            Dim filterText As String = If(settings?.FilterText, String.Empty)
            _isInitialized = True
            Try
                profileNameBox.Text = filterText
            Finally
                _isInitialized = False
            End Try
            AddHandler profileNameBox.TextChanged, AddressOf OnFilterTextChanged
        Catch ex As Exception
            FileAndHashHelpers.WriteLogEntry(E_Level.Warning, String.Format(StringTable.Lookup(1110154777), ex.Message))
        End Try
    End Sub

    ''' <summary>
    ''' Each change reloads the whole settings object, replaces only FilterText with the trimmed box
    ''' text, and saves it back. Nothing is saved while _isInitialized is True.
    ''' </summary>
    Private Sub OnFilterTextChanged(sender As Object, e As EventArgs)
        If Not _isInitialized Then
            Try
                Dim settings As AppSettings = SettingsStore.LoadSettings()
                settings.FilterText = If(profileNameBox.Text, String.Empty).Trim()
                SettingsStore.SaveSettings(settings)
            Catch ex As Exception
                FileAndHashHelpers.WriteLogEntry(E_Level.Warning, String.Format(StringTable.Lookup(1110154803), ex.Message))
            End Try
        End If
    End Sub

    Private Sub ReservedHook()
    End Sub

    ''' <summary>
    ''' The caret move is posted with BeginInvoke so it runs after the current event finishes. For
    ''' text "abc", the caret lands at 3 with nothing selected.
    ''' </summary>
    Private Sub ResetFilterCaret(sender As Object, e As EventArgs)
        Try
            BeginInvoke(New MethodInvoker(Sub()
                                               Try
                                                   profileNameBox.SelectionLength = 0
                                                   profileNameBox.SelectionStart = profileNameBox.Text.Length
                                               Catch ex As Exception
                                               End Try
                                           End Sub))
        Catch ex As Exception
        End Try
    End Sub

    ''' <summary>
    ''' Window chrome is applied once the handle exists, after base processing; OnShown applies it
    ''' again.
    ''' </summary>
    Protected Overrides Sub OnHandleCreated(e As EventArgs)
        MyBase.OnHandleCreated(e)
        Try
            M_FormStyle.s_applyWindowChrome(Me)
        Catch ex As Exception
        End Try
    End Sub

    ''' <summary>
    ''' Applies styling and buttons, shows a loading text, then hands icon caching to a pool thread.
    ''' Each styling step has its own swallow so one failure does not block the rest.
    ''' </summary>
    Protected Overrides Sub OnShown(e As EventArgs)
        MyBase.OnShown(e)
        Try
            Try
                M_FormStyle.s_apply(Me)
                M_FormStyle.s_applyWindowChrome(Me)
            Catch ex As Exception
            End Try
            Try
                ConfigureButtons()
            Catch ex As Exception
            End Try
            Dim label As Label = progressLabel
            If label IsNot Nothing Then
                label.Text = StringTable.Lookup(1110154946)
            End If
            ' Runs off the UI thread. After caching, whether it succeeded or not, FinishStartup is
            ' posted back to the UI thread, but only while the form still has a live handle.
            Task.Run(Sub()
                         Try
                             CacheIconFolders()
                         Catch ex As Exception
                             FileAndHashHelpers.WriteLogEntry(E_Level.Warning, String.Format(StringTable.Lookup(1110129744), ex.Message))
                         End Try
                         Try
                             If IsHandleCreated AndAlso Not IsDisposed Then
                                 BeginInvoke(New Action(AddressOf FinishStartup))
                             End If
                         Catch ex As Exception
                             FileAndHashHelpers.WriteLogEntry(E_Level.Warning, String.Format(StringTable.Lookup(1110129766), ex.Message))
                         End Try
                     End Sub)
        Catch ex As Exception
            FileAndHashHelpers.WriteLogEntry(E_Level.Warning, String.Format(StringTable.Lookup(1110154985), ex.Message))
        End Try
    End Sub

    ''' <summary>
    ''' Completes startup on the UI thread: refresh modules, catalog, versions and details in that
    ''' order, subscribe to broker change notifications, then run deferred checks. It rechecks
    ''' disposal because the form may close between the post and this call.
    ''' </summary>
    Private Sub FinishStartup()
        Try
            If IsDisposed OrElse Not IsHandleCreated Then
                Return
            End If
            RefreshModules()
            RefreshCatalog()
            RefreshVersionItems()
            ' _allowAutoStart is cleared before RefreshDetails, so only the refresh steps above it
            ' can see it set.
            _allowAutoStart = False
            RefreshDetails()
            Try
                ' With no broker, or a resolved object of another type, subscribe is Nothing and
                ' no refresh subscription is made.
                Dim subscribe As Action(Of Action) = TryCast(_broker?.Resolve(StringTable.Lookup(1110154887)), Action(Of Action))
                If subscribe IsNot Nothing Then
                    subscribe.Invoke(New Action(AddressOf RequestRefresh))
                End If
            Catch ex As Exception
                FileAndHashHelpers.WriteLogEntry(E_Level.Warning, String.Format(StringTable.Lookup(1110154917), ex.Message))
            End Try
            Try
                RunDeferredChecks(False)
            Catch ex As Exception
                FileAndHashHelpers.WriteLogEntry(E_Level.Warning, String.Format(StringTable.Lookup(1110154714), ex.Message))
            End Try
        Catch ex As Exception
            FileAndHashHelpers.WriteLogEntry(E_Level.Warning, String.Format(StringTable.Lookup(1110154335), ex.Message))
        End Try
    End Sub

    ''' <summary>
    ''' Lookup is guarded by the same lock CacheImage uses, because the worker thread fills the
    ''' cache while the UI may read it. A blank key returns Nothing without locking.
    ''' </summary>
    Private Shared Function GetCachedImage(key As String) As Image
        If FileAndHashHelpers.IsBlank(key) Then
            Return Nothing
        End If
        SyncLock _imageCacheLock
            Dim cached As Image = Nothing
            If _imageCache.TryGetValue(key, cached) Then
                Return cached
            End If
        End SyncLock
        Return Nothing
    End Function

    ''' <summary>
    ''' Blank keys and Nothing images are ignored, and an existing key is overwritten.
    ''' </summary>
    Private Shared Sub CacheImage(key As String, img As Image)
        If Not FileAndHashHelpers.IsBlank(key) AndAlso img IsNot Nothing Then
            SyncLock _imageCacheLock
                _imageCache(key) = img
            End SyncLock
        End If
    End Sub

    ''' <summary>
    ''' For each module folder under the modules root, loads and caches an icon keyed by folder
    ''' name, then resolves the installed version. One folder name is skipped. A missing root does
    ''' nothing, and each folder has its own try so one bad folder does not stop the rest.
    ''' </summary>
    Private Shared Sub CacheIconFolders()
        Dim folderName As String
        Dim img As Image
        Dim rootPath As String = LorlatoLib.f_modulesRoot()
        If QuaneRia.oGF.f_Directory_exists(rootPath) Then
            For Each folderPath As String In Directory.GetDirectories(rootPath)
                Try
                    folderName = Path.GetFileName(folderPath)
                    If FileAndHashHelpers.IsBlank(folderName) Then
                        Continue For
                    End If
                    If String.Equals(folderName, StringTable.Lookup(1110159192), StringComparison.OrdinalIgnoreCase) Then
                        Continue For
                    End If
                    ' Icons already cached are not reloaded, but version resolution below still
                    ' runs for every folder.
                    If GetCachedImage(folderName) Is Nothing Then
                        img = LoadImageResource(folderName)
                        img = MakeEdgeColorTransparent(img)
                        If img IsNot Nothing Then
                            CacheImage(folderName, img)
                        End If
                    End If
                    Dim installedVersion As String = FindInstalledVersion(folderPath, folderName)
                    If Not FileAndHashHelpers.IsBlank(installedVersion) Then
                        ResolveInstalledVersion(folderPath, folderName, installedVersion)
                    End If
                Catch ex As Exception
                    FileAndHashHelpers.WriteLogEntry(E_Level.Warning, String.Format(StringTable.Lookup(1110154351), folderPath, ex.Message))
                End Try
            Next
        End If
    End Sub

    ''' <summary>
    ''' Can be called from any thread; off the UI thread it reposts itself and returns. Restarting
    ''' the timer on every call coalesces bursts: calls at 0, 100 and 200 ms give a single refresh
    ''' at about 350 ms.
    ''' </summary>
    Private Sub RequestRefresh()
        Try
            If IsDisposed OrElse Not IsHandleCreated Then
                Return
            End If
            If InvokeRequired Then
                Try
                    BeginInvoke(New Action(AddressOf RequestRefresh))
                Catch ex As Exception
                End Try
                Return
            End If
            If _refreshTimer Is Nothing Then
                _refreshTimer = New System.Windows.Forms.Timer() With {.Interval = 150}
                AddHandler _refreshTimer.Tick, AddressOf OnRefreshTick
            End If
            _refreshTimer.Stop()
            _refreshTimer.Start()
        Catch ex As Exception
            FileAndHashHelpers.WriteLogEntry(E_Level.Warning, String.Format(StringTable.Lookup(1110154291), ex.Message))
        End Try
    End Sub

    ''' <summary>
    ''' Stopping the timer first makes each debounce fire once. The timings are cumulative stopwatch
    ''' readings whose differences give each step's time. For example, readings of 20 and 50 ms log
    ''' 30 ms for the catalog, and detailsMs is the total.
    ''' </summary>
    Private Sub OnRefreshTick(sender As Object, e As EventArgs)
        Try
            _refreshTimer?.Stop()
            If IsDisposed OrElse Not IsHandleCreated Then
                Return
            End If
            Dim watch As Stopwatch = Stopwatch.StartNew()
            Dim modulesMs, catalogMs, versionsMs, detailsMs As Long
            Dim startMs As Long = watch.ElapsedMilliseconds
            RefreshModules()
            modulesMs = watch.ElapsedMilliseconds
            RefreshCatalog()
            catalogMs = watch.ElapsedMilliseconds
            RefreshVersionItems()
            versionsMs = watch.ElapsedMilliseconds
            RefreshDetails()
            detailsMs = watch.ElapsedMilliseconds
            FileAndHashHelpers.WriteLogEntry(E_Level.Info, String.Format(StringTable.Lookup(1110154493), modulesMs - startMs) & String.Format(StringTable.Lookup(1110154377), catalogMs - modulesMs, versionsMs - catalogMs, detailsMs - versionsMs) & String.Format(StringTable.Lookup(1110154077), detailsMs))
        Catch ex As Exception
            FileAndHashHelpers.WriteLogEntry(E_Level.Warning, String.Format(StringTable.Lookup(1110154051), ex.Message))
        End Try
    End Sub

    ''' <summary>
    ''' Reads the icon from the assembly that defines QuaneRia.oGF's type, not this form's assembly.
    ''' A missing resource leaves the current icon unchanged.
    ''' </summary>
    Private Sub LoadWindowIcon()
        Try
            Using iconStream As Stream = QuaneRia.oGF.GetType().Assembly.GetManifestResourceStream(StringTable.Lookup(1110162054))
                If iconStream Is Nothing Then
                    Return
                End If
                Me.Icon = New System.Drawing.Icon(iconStream)
            End Using
        Catch ex As Exception
            FileAndHashHelpers.WriteLogEntry(E_Level.Warning, String.Format(StringTable.Lookup(1110153998), ex.Message))
        End Try
    End Sub

    ''' <summary>
    ''' Cuts the title at the first occurrence of a marker text, applies one replacement, then
    ''' formats it with Major.Minor.Build. Revision is not shown. A suffix from an earlier call that
    ''' begins with the marker is removed, so repeated calls do not stack.
    ''' </summary>
    Private Sub AppendVersionToTitle()
        Try
            Dim asmVersion As Version = GetType(MainForm).Assembly.GetName().Version
            If asmVersion Is Nothing Then
                Return
            End If
            Dim title As String = If(Text, String.Empty)
            Dim cut As Integer = title.IndexOf(StringTable.Lookup(1110154016), StringComparison.Ordinal)
            If cut >= 0 Then
                title = title.Substring(0, cut)
            End If
            title = title.Replace(StringTable.Lookup(1110154203), StringTable.Lookup(1110154186))
            Text = String.Format(StringTable.Lookup(1110154238), title, asmVersion.Major, asmVersion.Minor, asmVersion.Build)
        Catch ex As Exception
            FileAndHashHelpers.WriteLogEntry(E_Level.Warning, String.Format(StringTable.Lookup(1110154215), ex.Message))
        End Try
    End Sub

    ''' <summary>
    ''' Moves the form to the active view's position when both coordinates are present; -1 in either
    ''' one means no position, and the form is centred instead. CInt rounds, so 120.6 becomes 121.
    ''' StartPosition only matters if this runs before the form is first shown.
    ''' </summary>
    Private Sub PlaceNearInventorView()
        Try
            Dim x As Double = QuaneRia.oGF.f_App_ActiveView_PositionValues(0, Nothing)
            Dim y As Double = QuaneRia.oGF.f_App_ActiveView_PositionValues(1, Nothing)
            FileAndHashHelpers.WriteLogEntry(E_Level.Info, StringTable.Lookup(1110154170) & String.Format(StringTable.Lookup(1110162120), x, y))
            If x <> -1.0 AndAlso y <> -1.0 Then
                StartPosition = FormStartPosition.Manual
                Me.Location = New Point(CInt(x), CInt(y))
                Return
            End If
            StartPosition = FormStartPosition.CenterScreen
        Catch ex As Exception
            FileAndHashHelpers.WriteLogEntry(E_Level.Warning, String.Format(StringTable.Lookup(1110153802), ex.Message))
        End Try
    End Sub

    ''' <summary>
    ''' Starts module info loading on a pool thread through a broker-supplied dictionary source.
    ''' With no broker or an unexpected source type, nothing starts. Exceptions inside
    ''' LoadModuleInfo are not observed here because the task is not awaited.
    ''' </summary>
    Private Sub LoadModulesAsync()
        Try
            Dim loader As New ModuleInfoLoader()
            loader.Host = Me
            If _broker Is Nothing Then
                Return
            End If
            loader.ModuleInfoSource = TryCast(_broker.Resolve(StringTable.Lookup(1110161204)), Func(Of Dictionary(Of String, C_ModuleInfo)))
            If loader.ModuleInfoSource Is Nothing Then
                Return
            End If
            Task.Run(New Action(AddressOf loader.LoadModuleInfo))
        Catch ex As Exception
            FileAndHashHelpers.WriteLogEntry(E_Level.Warning, String.Format(StringTable.Lookup(1110153749), ex.Message))
        End Try
    End Sub

    ''' <summary>
    ''' Same pattern as LoadModulesAsync for the catalog, but failures to start are logged as
    ''' errors. The state object is handed to the pool thread and carries the owner form.
    ''' </summary>
    Private Sub LoadCatalogAsync()
        Dim state As CatalogLoadState = Nothing
        Try
            state = New CatalogLoadState(state)
            state.Owner = Me
            If _broker Is Nothing Then
                Return
            End If
            state.CatalogSource = TryCast(_broker.Resolve(StringTable.Lookup(1110161526)), Func(Of List(Of C_CatalogItem)))
            If state.CatalogSource Is Nothing Then
                Return
            End If
            Task.Run(New Action(AddressOf state.LoadCatalog))
        Catch ex As Exception
            FileAndHashHelpers.WriteLogEntry(E_Level.[Error], String.Format(StringTable.Lookup(1110153764), ex.Message))
        End Try
    End Sub

    ''' <summary>
    ''' btn must not be Nothing. Common flat settings come first, then one branch overrides them.
    ''' Primary gives a dark fill with no border and returns early. Otherwise a white fill is used,
    ''' and its lighter border colour replaces the one set above.
    ''' </summary>
    Private Shared Sub ApplyOutlineButtonStyle(btn As Button, primary As Boolean)
        btn.FlatStyle = FlatStyle.Flat
        btn.FlatAppearance.BorderSize = 1
        btn.FlatAppearance.BorderColor = Color.FromArgb(204, 206, 209)
        btn.Padding = New Padding(8, 2, 8, 2)
        btn.UseVisualStyleBackColor = False
        btn.Cursor = Cursors.Hand
        If primary Then
            btn.BackColor = Color.FromArgb(11, 27, 58)
            btn.ForeColor = Color.White
            btn.FlatAppearance.BorderSize = 0
            btn.FlatAppearance.MouseOverBackColor = Color.FromArgb(26, 45, 80)
            btn.FlatAppearance.MouseDownBackColor = Color.FromArgb(26, 45, 80)
            Return
        End If
        btn.BackColor = Color.White
        btn.ForeColor = Color.FromArgb(11, 27, 58)
        btn.FlatAppearance.BorderColor = Color.FromArgb(225, 230, 238)
        btn.FlatAppearance.MouseOverBackColor = Color.FromArgb(243, 245, 248)
        btn.FlatAppearance.MouseDownBackColor = Color.FromArgb(232, 238, 246)
    End Sub

    ''' <summary>
    ''' Accepts Nothing and does nothing then. It sets only colours and flat style, leaving padding
    ''' and cursor as they were.
    ''' </summary>
    Private Shared Sub ApplyAccentButtonStyle(btn As Button)
        If btn IsNot Nothing Then
            btn.FlatStyle = FlatStyle.Flat
            btn.UseVisualStyleBackColor = False
            btn.BackColor = Color.FromArgb(245, 182, 0)
            btn.ForeColor = Color.FromArgb(11, 27, 58)
            btn.FlatAppearance.BorderSize = 0
            btn.FlatAppearance.MouseOverBackColor = Color.FromArgb(216, 156, 0)
            btn.FlatAppearance.MouseDownBackColor = Color.FromArgb(216, 156, 0)
        End If
    End Sub

    ''' <summary>
    ''' Same null handling as the accent style, with a blue fill and darker hover and pressed
    ''' colours.
    ''' </summary>
    Private Shared Sub ApplyPrimaryButtonStyle(btn As Button)
        If btn IsNot Nothing Then
            btn.FlatStyle = FlatStyle.Flat
            btn.UseVisualStyleBackColor = False
            btn.BackColor = Color.FromArgb(9, 116, 217)
            btn.ForeColor = Color.White
            btn.FlatAppearance.BorderSize = 0
            btn.FlatAppearance.MouseOverBackColor = Color.FromArgb(8, 100, 188)
            btn.FlatAppearance.MouseDownBackColor = Color.FromArgb(8, 100, 188)
        End If
    End Sub

    ''' <summary>
    ''' Draws a glyph scaled from a 96 baseline using CurrentAutoScaleDimensions.Width, then centres
    ''' it vertically on a canvas sized to the button. At 144, iconSize is 24 and canvasHeight is
    ''' max(26, Height - 12), so a 40-pixel button gives 28 and the glyph is drawn at y = 2. The
    ''' danger colour wins over onDark.
    ''' </summary>
    Private Sub SetButtonIcon(btn As Button, glyph As String, isDanger As Boolean, onDark As Boolean)
        Try
            If btn Is Nothing Then
                Return
            End If
            Dim iconSize As Integer
            Dim dpi As Integer = Me.CurrentAutoScaleDimensions.Width
            iconSize = CInt(16.0 * dpi / 96.0)
            Dim canvasHeight As Integer
            Dim glyphBitmap, canvas As Bitmap
            Dim oldImage As Image
            Dim glyphColor As Color = If(isDanger, Color.FromArgb(176, 0, 32), If(onDark, Color.White, Color.FromArgb(11, 27, 58)))
            canvasHeight = Math.Max(iconSize + 2, btn.Height - CInt(8.0 * dpi / 96.0))
            glyphBitmap = CreateGlyphBitmap(glyph, iconSize, glyphColor)
            canvas = New Bitmap(iconSize, canvasHeight)
            Using g As Graphics = Graphics.FromImage(canvas)
                g.DrawImageUnscaled(glyphBitmap, 0, (canvasHeight - iconSize) \ 2)
            End Using
            glyphBitmap.Dispose()
            ' The old image is disposed only after the new one is assigned, so the button never
            ' holds a disposed bitmap.
            oldImage = btn.Image
            btn.Image = canvas
            If oldImage IsNot Nothing Then
                oldImage.Dispose()
            End If
            btn.ImageAlign = ContentAlignment.MiddleCenter
            btn.TextAlign = ContentAlignment.MiddleCenter
            btn.TextImageRelation = TextImageRelation.ImageBeforeText
            btn.AutoEllipsis = True
            Dim caption As String = If(btn.Text, String.Empty)
            ' Text width is the button width minus the icon and an 18-unit scaled margin. A
            ' 120-pixel button at 144 leaves 69 pixels, and negative results clamp to 0. The text
            ' is refit from the button's current text.
            Dim available As Integer = btn.Width - iconSize - CInt(18.0 * dpi / 96.0)
            btn.Text = FitButtonText(caption, btn.Font, Math.Max(0, available))
            btn.Padding = New Padding(4, 0, 4, 0)
        Catch ex As Exception
        End Try
    End Sub

    Private Shared Function CreateGlyphBitmap(glyph As String, size As Integer, glyphColor As Color) As Bitmap
        Return M_FormStyle.f_glyph(glyph, size, glyphColor)
    End Function

    ''' <summary>
    ''' May receive a width of 0 from SetButtonIcon; the result is whatever M_FormStyle.f_fitText
    ''' returns for that width.
    ''' </summary>
    Private Shared Function FitButtonText(text As String, textFont As Font, maxWidth As Integer) As String
        Return M_FormStyle.f_fitText(text, textFont, maxWidth)
    End Function
End Class
