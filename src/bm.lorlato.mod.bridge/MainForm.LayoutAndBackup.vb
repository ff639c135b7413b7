' Sets up the main window's buttons, group boxes and module grid, attaches its event handlers, and
' implements the backup, import and export actions. ResetLayout and ConfigureButtons set
' appearance. WireEvents attaches the handlers and recursively hooks mouse-down on container-like
' controls, so clicking empty space clears keyboard focus. Backup and import copy module folders
' between a user-chosen location and a subfolder of the app-data root, and import then refreshes
' the module list and details. Export writes a zip through CreateArchive while SetBusyState shows
' progress, marshalling to the UI thread when needed; these handlers log failures and report
' status in progressLabel rather than rethrowing.
Imports SolnoFen.Global

Partial Friend NotInheritable Class MainForm
    Inherits Form



    ''' <summary>
    ''' Gives each button an icon looked up by string-table id. All calls share one Try, so an
    ''' exception from any call skips every button after it, and the exception is discarded without
    ''' logging.
    ''' </summary>
    Private Sub ConfigureButtons()
        Try
            SetButtonIcon(uninstallButton, StringTable.GetString(1110153964), True, False)
            SetButtonIcon(enableButton, StringTable.GetString(1110153952), False, False)
            SetButtonIcon(updateButton, StringTable.GetString(1110153878), False, False)
            SetButtonIcon(installButton, StringTable.GetString(1110153865), False, False)
            SetButtonIcon(disableButton, StringTable.GetString(1110153913), False, False)
            SetButtonIcon(importButton, StringTable.GetString(1110153913), False, False)
            SetButtonIcon(exportButton, StringTable.GetString(1110153896), True, False)
            SetButtonIcon(reloadButton, StringTable.GetString(1110153890), False, False)
            SetButtonIcon(browseButton, StringTable.GetString(1110153559), False, True)
            SetButtonIcon(applyButton, StringTable.GetString(1110153540), False, False)
            SetButtonIcon(searchButton, StringTable.GetString(1110153594), False, False)
            SetButtonIcon(saveProfileButton, StringTable.GetString(1110153581), False, False)
            SetButtonIcon(resetButton, StringTable.GetString(1110153569), False, False)
            SetButtonIcon(scanButton, StringTable.GetString(1110153495), False, False)
        Catch Exc As Exception
        End Try
    End Sub
    ''' <summary>
    ''' Every listed button first gets the outline style. Browse, update, save-profile and import
    ''' are then restyled, and because those calls come later, their values are the ones left
    ''' wherever they set the same properties.
    ''' </summary>
    Private Sub ResetLayout()
        ApplyOutlineButtonStyle(searchButton, False)
        ApplyOutlineButtonStyle(browseButton, False)
        ApplyOutlineButtonStyle(applyButton, False)
        ApplyOutlineButtonStyle(importButton, False)
        ApplyOutlineButtonStyle(exportButton, False)
        ApplyOutlineButtonStyle(reloadButton, False)
        ApplyOutlineButtonStyle(enableButton, False)
        ApplyOutlineButtonStyle(updateButton, False)
        ApplyOutlineButtonStyle(installButton, False)
        ApplyOutlineButtonStyle(uninstallButton, False)
        ApplyOutlineButtonStyle(saveProfileButton, False)
        ApplyOutlineButtonStyle(closeButton, False)
        ApplyPrimaryButtonStyle(browseButton)
        ApplyAccentButtonStyle(updateButton)
        ApplyAccentButtonStyle(saveProfileButton)
        ApplyAccentButtonStyle(importButton)
        Dim i As Int32
        Dim box As GroupBox
        ' Any group box that is Nothing is skipped by the check inside the loop. A failure on one
        ' box is swallowed, so the remaining boxes are still coloured.
        Dim groups() As GroupBox = {gridGroup, detailsGroup, optionsGroup, moduleGroup}
        For i = 0 To groups.Length - 1
            box = groups(i)
            Try
                If (box IsNot Nothing) Then
                    box.BackColor = Color.White
                    box.ForeColor = Color.FromArgb(11, 27, 58)
                End If
            Catch excIgnore As Exception
            End Try
        Next i
        Try
            Dim rowHeight As Int32
            ' Scales the 44-pixel row height by the form's DPI relative to 96. For example, a
            ' width of 144 gives a scale of 1.5 and rows of 66 pixels; a width of 0 falls back to
            ' 96, giving a scale of 1 and 44 pixels.
            Dim scale As Single = If(Me.CurrentAutoScaleDimensions.Width > 0, Me.CurrentAutoScaleDimensions.Width, 96.0F) / 96.0F
            rowHeight = CInt(44 * scale)
            moduleGrid.RowTemplate.Height = rowHeight
            ' Setting the minimum to the same value stops rows from shrinking below the scaled
            ' height.
            moduleGrid.RowTemplate.MinimumHeight = rowHeight
        Catch
        End Try
    End Sub
    ''' <summary>
    ''' Each AddHandler adds another subscription, so calling this more than once would make every
    ''' event run its handler once per call.
    ''' </summary>
    Private Sub WireEvents()
        AddHandler searchButton.Click, AddressOf OnSearchClick
        AddHandler browseButton.Click, AddressOf OnApplyClick
        AddHandler applyButton.Click, AddressOf OnApplyClick
        AddHandler importButton.Click, AddressOf OnDisableAllClick
        AddHandler exportButton.Click, AddressOf OnExportModulesClick
        AddHandler reloadButton.Click, AddressOf OnReloadClick
        AddHandler enableButton.Click, AddressOf OnEnableClick
        AddHandler updateButton.Click, AddressOf OnUpdateClick
        AddHandler disableButton.Click, AddressOf OnDisableClick
        AddHandler autoStartCheck.CheckedChanged, AddressOf OnAutoStartCheckedChanged
        AddHandler installButton.Click, AddressOf OnInstallClick
        AddHandler uninstallButton.Click, AddressOf OnUninstallClick
        AddHandler saveProfileButton.Click, AddressOf OnSaveProfileClick
        AddHandler openFolderButton.Click, AddressOf OnPrimaryActionClick
        AddHandler checkButton.Click, AddressOf OnBackupToFolderClick
        AddHandler repairButton.Click, AddressOf OnImportClick
        AddHandler resetButton.Click, AddressOf OnExportClick
        AddHandler scanButton.Click, AddressOf OnWebsiteButtonClick
        ' The close button uses an inline lambda, so RequestClose gets no sender or event
        ' arguments.
        AddHandler closeButton.Click, Sub() RequestClose()

        AddHandler updateLink.LinkClicked, AddressOf OnWebsiteLinkClicked
        AddHandler supportLink.LinkClicked, AddressOf OnSupportLinkClicked
        AddHandler helpLink.LinkClicked, AddressOf OnLicenseLinkClicked
        ' SelectionChanged here and CurrentCellChanged below both route to OnRefreshTick2, so a
        ' single click that moves the current cell can run it twice.
        AddHandler moduleGrid.SelectionChanged, AddressOf OnRefreshTick2
        AddHandler moduleGrid.DataError, AddressOf OnDataError
        AddHandler moduleGrid.CurrentCellChanged, AddressOf OnRefreshTick2
        AddHandler detailsPathBox.TextChanged, AddressOf OnUpdateRequested
        AddHandler profileNameBox.Enter, AddressOf ResetFilterCaret
        AddHandler moduleGrid.CellValueChanged, AddressOf HandleCellValueChanged
        AddHandler moduleGrid.CurrentCellDirtyStateChanged, AddressOf HandleCurrentCellDirty
        AddHandler moduleGrid.CellMouseClick, AddressOf HandleLegacyCellClick
        AddHandler moduleGrid.CellFormatting, AddressOf OnCellFormatting
        AddHandler moduleGrid.CellPainting, AddressOf OnCellPainting

        ' Only controls already in the tree at this point are hooked; controls added later get no
        ' mouse-down handler.
        HookMouseDown(Me)
    End Sub
    ''' <summary>
    ''' Walks the control tree depth-first from target and hooks ClearFocusOnMouseDown on forms,
    ''' labels, panels and group boxes. Passing Nothing returns immediately.
    ''' </summary>
    Private Sub HookMouseDown(target As Control)
        If (target Is Nothing) Then Return
        Dim hook As Boolean
        hook = TypeOf target Is Form OrElse TypeOf target Is Label OrElse
        TypeOf target Is Panel OrElse TypeOf target Is GroupBox
        ' LinkLabel derives from Label, so the Label test above matches it; this override keeps
        ' link labels from having focus cleared on mouse-down.
        If (TypeOf target Is LinkLabel) Then
            hook = False
        End If
        If (hook) Then
            AddHandler target.MouseDown, AddressOf ClearFocusOnMouseDown
        End If
        ' Recursion runs whether or not the parent was hooked. A Label inside a non-hooked
        ' container, such as a SplitContainer, is still reached and hooked.
        For Each child As Control In target.Controls
            HookMouseDown(child)
        Next
    End Sub
    Private Sub ClearFocusOnMouseDown(sender As Object, e As MouseEventArgs)
        Try
            ' Clearing ActiveControl takes focus away from whatever had it, such as a text box,
            ' when empty space is clicked. Any exception is ignored.
            Me.ActiveControl = Nothing
        Catch
        End Try
    End Sub

    Private Sub OnWebsiteLinkClicked(sender As Object, e As LinkLabelLinkClickedEventArgs)
        Try
            ' The link is marked visited before the launch, so it shows as visited even if
            ' starting the website throws and only the log records the failure.
            updateLink.LinkVisited = True
            oGF.S_Start_website(StringTable.GetString(1110158907))
        Catch Exc As Exception
            FileAndHashHelpers.WriteLogEntry(E_Level.Error, String.Format(StringTable.GetString(1110153482), Exc.Message))
        End Try
    End Sub
    Private Sub OnWebsiteButtonClick(sender As Object, e As EventArgs)
        Try
            oGF.S_Start_website(StringTable.GetString(1110153688))
        Catch Exc As Exception
            FileAndHashHelpers.WriteLogEntry(E_Level.Error, String.Format(StringTable.GetString(1110153720), Exc.Message))
        End Try
    End Sub
    ''' <summary>
    ''' Shows or hides the wait cursor and the progress bar. A non-blank text replaces
    ''' progressLabel; a blank text leaves the current label alone.
    ''' </summary>
    Private Sub SetBusyState(busy As Boolean, text As String)
        Try
            ' Returning on a disposed form avoids calling BeginInvoke on a handle that no longer
            ' exists.
            If Me.IsDisposed Then Return
            If Me.InvokeRequired Then
                ' BeginInvoke is asynchronous, so a call from a worker thread returns before the
                ' UI has changed; the re-entered call then takes the UI-thread branch.
                Me.BeginInvoke(New MethodInvoker(Sub() SetBusyState(busy, text)))
                Return
            End If

            If busy Then
                Me.Cursor = Cursors.WaitCursor
                loadProgress.Visible = True
                If Not FileAndHashHelpers.IsBlank(text) Then
                    progressLabel.Text = text
                End If
            Else
                Me.Cursor = Cursors.Default
                loadProgress.Visible = False
                If Not FileAndHashHelpers.IsBlank(text) Then
                    progressLabel.Text = text
                End If
            End If
        Catch Exc As Exception
            FileAndHashHelpers.WriteLogEntry(E_Level.Error, String.Format(StringTable.GetString(1110153623), Exc.Message))
        End Try
    End Sub
    Private Sub OnPrimaryActionClick(sender As Object, e As EventArgs)
        Try
            ' Pending grid edits are committed first, so a cell still being edited is included in
            ' what SaveChanges writes.
            CommitGridEdits()
            SaveChanges(True)
        Catch Exc As Exception
            progressLabel.Text = StringTable.GetString(1110153647)
            FileAndHashHelpers.WriteLogEntry(E_Level.Warning, String.Format(StringTable.GetString(1110153342), Exc.Message))
        End Try
    End Sub
    Private Sub OnBackupToFolderClick(sender As Object, e As EventArgs)
        Try
            CommitGridEdits()
            ' Changes are saved before the folder prompt, so they stay saved even if the user
            ' cancels the dialog.
            SaveChanges(False)
            Using dialog As New FolderBrowserDialog()
                dialog.Description = StringTable.GetString(1110153234)
                dialog.ShowNewFolderButton = True
                If dialog.ShowDialog(Me) <> DialogResult.OK Then Return
                Dim selectedPath As String = dialog.SelectedPath
                If FileAndHashHelpers.IsBlank(selectedPath) Then Return
                ' The source is the module subfolder under the app-data root, and the target is a
                ' folder with the same name inside the chosen folder. The status and log show how
                ' many items CopyModuleFolders reports.
                Dim targetDir As String = IO.Path.Combine(selectedPath, StringTable.GetString(1110153444))
                Dim copied As Integer = CopyModuleFolders(IO.Path.Combine(FileAndHashHelpers.GetAppDataRoot(), StringTable.GetString(1110153444)), targetDir)
                progressLabel.Text = String.Format(StringTable.GetString(1110153371), copied, targetDir)
                FileAndHashHelpers.WriteLogEntry(E_Level.Info, String.Format(StringTable.GetString(1110153390), copied, targetDir))
            End Using
        Catch Exc As Exception
            progressLabel.Text = StringTable.GetString(1110153069)
            FileAndHashHelpers.WriteLogEntry(E_Level.Warning, String.Format(StringTable.GetString(1110153016), Exc.Message))
        End Try
    End Sub
    Private Sub OnImportClick(sender As Object, e As EventArgs)
        Try
            Dim selected As IReadOnlyList(Of String) = ShellDialogHelper.CollectSelectedPaths(Me.Handle, StringTable.GetString(1110153161), True, _lastOpenDirectory)
            If selected Is Nothing OrElse selected.Count = 0 Then Return
            ' Remembers the first selection's parent folder as the next starting directory.
            ' Trailing separators are trimmed first, so a selected folder C:\Mods\Pack\ gives
            ' C:\Mods rather than C:\Mods\Pack. A failure here is ignored so the import continues.
            Try
                Dim firstPath As String = selected(0)
                If Not FileAndHashHelpers.IsBlank(firstPath) Then
                    Dim parentDir As String = IO.Path.GetDirectoryName(firstPath.TrimEnd(New Char() {IO.Path.DirectorySeparatorChar, IO.Path.AltDirectorySeparatorChar}))
                    If Not FileAndHashHelpers.IsBlank(parentDir) AndAlso oGF.f_Directory_exists(parentDir) Then
                        _lastOpenDirectory = parentDir
                    End If
                End If
            Catch : End Try

            ' ResolveModuleSource classifies each path. A blank category means the path is not
            ' importable and it goes to the skipped list; everything else becomes a source.
            Dim sources As New List(Of (Category As String, FilePath As String))()
            Dim skipped As New List(Of String)()
            For Each selectedPath As String In selected
                Dim source As (Category As String, FilePath As String) = ResolveModuleSource(selectedPath)
                If FileAndHashHelpers.IsBlank(source.Category) Then
                    skipped.Add(selectedPath)
                Else
                    sources.Add(source)
                End If
            Next
            Dim nl As String = Environment.NewLine
            ' When nothing is importable, only a warning listing the skipped paths is shown, and
            ' nothing is copied.
            If sources.Count = 0 Then
                progressLabel.Text = String.Format(StringTable.GetString(1110153147), skipped.Count)
                Dim skippedText As New System.Text.StringBuilder()
                For Each skippedPath As String In skipped
                    skippedText.AppendLine(String.Format(StringTable.GetString(1110152764), skippedPath))
                Next
                MessageBox.Show(Me, String.Format(StringTable.GetString(1110152745), nl, nl, skippedText, nl) & StringTable.GetString(1110152840), StringTable.GetString(1110152497), MessageBoxButtons.OK, MessageBoxIcon.Warning)
                Return
            End If
            Dim summary As New System.Text.StringBuilder()
            For Each source As (Category As String, FilePath As String) In sources
                ' The display kind is picked by comparing the category with a table string; any
                ' other category gets the alternative label.
                Dim kind As String = If(source.Category = StringTable.GetString(1110152692), StringTable.GetString(1110152603), StringTable.GetString(1110152681))
                summary.AppendLine(String.Format(StringTable.GetString(1110152583), source.FilePath, kind))
            Next
            If skipped.Count > 0 Then
                summary.AppendLine()
                summary.AppendLine(StringTable.GetString(1110152610))
                For Each skippedPath As String In skipped
                    summary.AppendLine(String.Format(StringTable.GetString(1110152764), skippedPath))
                Next
            End If
            ' Any answer other than Yes aborts before a single file is copied.
            If MessageBox.Show(Me, String.Format(StringTable.GetString(1110152312), nl, summary, nl) & StringTable.GetString(1110152223) & String.Format(StringTable.GetString(1110152351), nl, nl), StringTable.GetString(1110152497), MessageBoxButtons.YesNo, MessageBoxIcon.Warning) <> DialogResult.Yes Then Return
            Dim targetDir As String = IO.Path.Combine(FileAndHashHelpers.GetAppDataRoot(), StringTable.GetString(1110153444))
            Dim total As Integer = 0
            For Each source As (Category As String, FilePath As String) In sources
                ' Each category uses a different copy routine. A category matching neither string
                ' still counts in sources.Count but copies nothing toward total.
                If source.Category = StringTable.GetString(1110152370) Then
                    total += CopyModuleFolders(source.FilePath, targetDir)
                ElseIf source.Category = StringTable.GetString(1110152692) Then
                    total += CopyModuleFolder(source.FilePath, targetDir)
                End If
            Next
            ' The note about skipped items is added only when at least one path was skipped;
            ' otherwise it is empty.
            Dim skippedNote As String = If(skipped.Count > 0, String.Format(StringTable.GetString(1110152353), skipped.Count), String.Empty)
            progressLabel.Text = String.Format(StringTable.GetString(1110151946), total, sources.Count, skippedNote)
            FileAndHashHelpers.WriteLogEntry(E_Level.Info, String.Format(StringTable.GetString(1110152140), total) & String.Format(StringTable.GetString(1110152086), sources.Count, skipped.Count))
            ' The module list and details are reloaded so the grid shows the newly copied modules.
            RefreshModules()
            RefreshDetails()
        Catch Exc As Exception
            progressLabel.Text = StringTable.GetString(1110152116)
            FileAndHashHelpers.WriteLogEntry(E_Level.Warning, String.Format(StringTable.GetString(1110151751), Exc.Message))
        End Try
    End Sub
    Private Sub OnExportClick(sender As Object, e As EventArgs)
        Try
            Dim deviceId As String = Me._deviceId
            Dim stamp As String = Date.UtcNow.ToString(StringTable.GetString(1110151696))
            ' Path separators in the device id become dashes so the id can be used in a file name;
            ' for example, lab/pc\01 becomes lab-pc-01. A blank id is replaced by a table string.
            Dim safeId As String = If(FileAndHashHelpers.IsBlank(deviceId), StringTable.GetString(1110149856), deviceId.Replace("/"c, "-"c).Replace("\"c, "-"c))
            Dim fileName As String = String.Format(StringTable.GetString(1110151742), safeId, stamp)
            Dim desktop As String = Environment.GetFolderPath(Environment.SpecialFolder.Desktop)
            Using dialog As New SaveFileDialog() With {
                    .Title = StringTable.GetString(1110151897),
                    .FileName = fileName,
                    .InitialDirectory = desktop,
                    .Filter = StringTable.GetString(1110151924),
                    .DefaultExt = StringTable.GetString(1110151828),
                    .OverwritePrompt = True,
                    .AddExtension = True
                }
                If dialog.ShowDialog(Me) <> DialogResult.OK Then Return
                Dim zipPath As String = dialog.FileName
                If FileAndHashHelpers.IsBlank(zipPath) Then Return
                ' The Finally below clears the busy state even if CreateArchive throws. That
                ' exception then reaches the outer Catch, which sets the failure status.
                SetBusyState(True, StringTable.GetString(1110151822))
                Dim count As Integer
                Try
                    count = CreateArchive(zipPath, deviceId, Me._broker)
                Finally
                    ' Clearing with String.Empty leaves the busy text in progressLabel until one
                    ' of the lines below replaces it.
                    SetBusyState(False, String.Empty)
                End Try
                ' A count of zero ends the export with a status message only: no log entry, no
                ' message box and no opening of the file.
                If count = 0 Then
                    progressLabel.Text = StringTable.GetString(1110151509)
                    Return
                End If
                progressLabel.Text = String.Format(StringTable.GetString(1110151543), count)
                FileAndHashHelpers.WriteLogEntry(E_Level.Info, String.Format(StringTable.GetString(1110151622), zipPath, count))
                Dim nl As String = Environment.NewLine
                MessageBox.Show(Me, String.Format(StringTable.GetString(1110151614), nl, zipPath, nl, nl) & String.Format(StringTable.GetString(1110151254), nl) &
                           String.Format(StringTable.GetString(1110151267), nl, nl) & StringTable.GetString(1110151171),
                           StringTable.GetString(1110151360), MessageBoxButtons.OK, MessageBoxIcon.Information)
                ' The archive is opened only after the user dismisses the information box.
                OpenPath(zipPath)
            End Using
        Catch Exc As Exception
            progressLabel.Text = StringTable.GetString(1110151317)
            FileAndHashHelpers.WriteLogEntry(E_Level.Warning, String.Format(StringTable.GetString(1110175580), Exc.Message))
        End Try
    End Sub
    ''' <summary>
    ''' Builds the export zip in four parts: matching config files, every matching file under the
    ''' app-data module folder, a module report and a readme. FileMode.Create overwrites any
    ''' existing file at zipPath. The returned count rises only when a config file is copied in.
    ''' </summary>
    Private Shared Function CreateArchive(zipPath As String, deviceId As String, broker As I_Broker) As Int32
        Dim count As Int32 = 0
        Dim configDir As String = FileAndHashHelpers.GetConfigDirectory()
        Using zipFile As New IO.FileStream(zipPath, IO.FileMode.Create, IO.FileAccess.Write)
            Using archive As New IO.Compression.ZipArchive(zipFile, IO.Compression.ZipArchiveMode.Create)
                If oGF.f_Directory_exists(configDir) Then
                    For Each configFile As String In IO.Directory.GetFiles(configDir, StringTable.GetString(1110175606))
                        Try
                            Dim entryName As String = StringTable.GetString(1110175595) & IO.Path.GetFileName(configFile)
                            Using entryStream As IO.Stream = archive.CreateEntry(entryName, IO.Compression.CompressionLevel.Optimal).Open()
                                ' Sharing ReadWrite and Delete lets the copy read files that
                                ' another process still has open for writing or deleting.
                                Using source As New IO.FileStream(configFile, IO.FileMode.Open, IO.FileAccess.Read, IO.FileShare.ReadWrite Or IO.FileShare.Delete)
                                    source.CopyTo(entryStream)
                                End Using
                            End Using
                            count += 1
                        Catch Exc As Exception
                            ' A failure on one config file is logged and the loop moves on, so one
                            ' locked file does not stop the export.
                            FileAndHashHelpers.WriteLogEntry(E_Level.Error, String.Format(StringTable.GetString(1110175519), configFile, Exc.Message))
                        End Try
                    Next
                End If
                Dim dataDir As String = IO.Path.Combine(FileAndHashHelpers.GetAppDataRoot(), StringTable.GetString(1110153444))
                If oGF.f_Directory_exists(dataDir) Then
                    For Each dataFile As String In IO.Directory.GetFiles(dataDir, StringTable.GetString(1110175686), IO.SearchOption.AllDirectories)
                        Try
                            ' Builds a zip entry path relative to dataDir with forward slashes.
                            ' For example, dataDir C:\App\Mods and file C:\App\Mods\a\b.cfg give
                            ' \a\b.cfg, then a\b.cfg, then a/b.cfg.
                            Dim relativePath As String = dataFile.Substring(dataDir.Length).TrimStart(New Char() {IO.Path.DirectorySeparatorChar, IO.Path.AltDirectorySeparatorChar}).Replace("\"c, "/"c)
                            Using entryStream As IO.Stream = archive.CreateEntry(String.Format(StringTable.GetString(1110175742), relativePath), IO.Compression.CompressionLevel.Optimal).Open()
                                Using source As New IO.FileStream(dataFile, IO.FileMode.Open, IO.FileAccess.Read, IO.FileShare.ReadWrite Or IO.FileShare.Delete)
                                    source.CopyTo(entryStream)
                                End Using
                            End Using
                        Catch Exc As Exception
                            FileAndHashHelpers.WriteLogEntry(E_Level.Error, String.Format(StringTable.GetString(1110175721), dataFile, Exc.Message))
                        End Try
                    Next
                End If
                Try
                    ' A failure while writing the report is logged, and the readme is still added
                    ' afterwards.
                    Using reportStream As IO.Stream = archive.CreateEntry(StringTable.GetString(1110175298), IO.Compression.CompressionLevel.Optimal).Open()
                        Using reportWriter As New IO.StreamWriter(reportStream, System.Text.Encoding.UTF8)
                            WriteModuleReport(reportWriter, broker)
                        End Using
                    End Using
                Catch Exc As Exception
                    FileAndHashHelpers.WriteLogEntry(E_Level.Error, String.Format(StringTable.GetString(1110175332), Exc.Message))
                End Try
                ' The readme sits outside any Try, so a failure here leaves CreateArchive and is
                ' reported by OnExportClick's Catch.
                Using readmeStream As IO.Stream = archive.CreateEntry(StringTable.GetString(1110175425), IO.Compression.CompressionLevel.Optimal).Open()
                    Using readme As New IO.StreamWriter(readmeStream, System.Text.Encoding.UTF8)
                        readme.WriteLine(StringTable.GetString(1110175474))
                        readme.WriteLine(String.Format(StringTable.GetString(1110175419), Date.UtcNow))
                        readme.WriteLine(String.Format(StringTable.GetString(1110175049), BuildInfo.GetVersionLabel()))
                        ' A blank device id is written as a table string instead of an empty
                        ' value.
                        readme.WriteLine(String.Format(StringTable.GetString(1110175095), If(FileAndHashHelpers.IsBlank(deviceId), StringTable.GetString(1110175005), deviceId)))
                        readme.WriteLine(String.Format(StringTable.GetString(1110174989), Environment.OSVersion))
                        readme.WriteLine()
                        readme.WriteLine(StringTable.GetString(1110175035))
                        readme.WriteLine(StringTable.GetString(1110175225))
                        readme.WriteLine()
                        readme.WriteLine(StringTable.GetString(1110175157))
                        readme.WriteLine(StringTable.GetString(1110175141))
                        readme.WriteLine(StringTable.GetString(1110174836))
                        readme.WriteLine(StringTable.GetString(1110174760))
                        readme.WriteLine()
                        readme.WriteLine(StringTable.GetString(1110174867))
                    End Using
                End Using
            End Using
        End Using

        ' The count is returned only after the Using blocks have disposed the archive and stream,
        ' so the zip is complete on disk before the caller opens it.
        Return count
    End Function
End Class
