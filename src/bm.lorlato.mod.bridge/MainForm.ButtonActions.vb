Imports System.ComponentModel
Imports SolnoFen.Engine
Imports SolnoFen.Global

Partial Friend NotInheritable Class MainForm
    Inherits Form

    ' Columns of the modules grid: the ModuleRow properties they are bound to.
    Private Const _VERSION_COLUMN_NAME As String = "Version"
    Private Const _BRANCH_COLUMN_NAME As String = _VERSION_COLUMN_NAME
    Private Const _ENABLED_COLUMN_NAME As String = "Enabled"
    Private Const cc_ColSort As String = "Selected"
    Private Const cc_ColState As String = "Status"
    Private Const cc_LblEnvironEnableCheck As String = "AutoUpdate"
    Private Const cc_LblEnvironicon As String = "Icon"
    Private Const cc_LblEnvironModuleId As String = "ModuleId"
    Private Const cc_LblEnvironForceVersionCheck As String = "ForceVersion"
    Private Const cc_LblEnvironVersionCombo As String = _VERSION_COLUMN_NAME
    Private Const cc_LblEnvironToggleEnable As String = _ENABLED_COLUMN_NAME
    Private Const cc_LblEnvironLicenseKey As String = "LicenseKey"

    ' Texts: the module's translation file, then each key with its English fallback.
    Private Shared ReadOnly cc_LblEnvironFile As String = StringTable.Lookup(1110159192)
    Private Const cc_LblEnvironOrder As String = "#"
    Private Const cc_LblEnvironToggleEnableTooltip As String = "ToggleEnableTooltip"
    Private Const cc_LblEnvironToggleEnableTooltipResource As String = "Load this module in the CAD program"
    Private Const cc_LblEnvironEnableCellEnabledTooltip As String = "EnableCellEnabledTooltip"
    Private Const cc_LblEnvironEnableCellEnabledResource As String = "Enabled: the module loads with the CAD program"
    Private Const cc_LblEnvironEnableCellDisabledTooltip As String = "EnableCellDisabledTooltip"
    Private Const cc_LblEnvironEnableCellDisabledResource As String = "Disabled: the module does not load"
    Private Const cc_LblEnvironEnableCellDeferredTooltip As String = "EnableCellDeferredTooltip"
    Private Const cc_LblEnvironEnableCellDeferredTemplate As String = "Deferred while its older add-in is loaded"
    Private Const cc_LblEnvironEnableCellAcceptedTooltip As String = "EnableCellAcceptedTooltip"
    Private Const cc_LblEnvironEnableCellAcceptedFixedResource As String = "Switch accepted: restart the CAD program"
    Private Const cc_LblEnvironEnableCellLoadBlockedTooltip As String = "EnableCellLoadBlockedTooltip"
    Private Const cc_Placeholder_Reason As String = "{reason}"
    Private Const cc_LblEnvironEnableCellLoadBlockedTemplate As String = "Not loaded: " & cc_Placeholder_Reason
    Private Const cc_LblEnvironEnableCellLoadBlockedReasonFallback As String = "refused by the host"
    Private Const cc_LblLicenseAccessStateNotAuthorized As String = "Not authorized"
    Private Const cc_LblLicenseAccessStateAuthorized As String = "Authorized"
    Private Const cc_LblLicenseAccessStateUnmanaged As String = "Unmanaged"
    Private Const cc_LblLicenseAccessStateSponsored As String = "Sponsored"
    Private Const _BRANCH_CANARY As String = "canary"
    Private Const _BRANCH_CANARY_LABEL As String = "Canary"

    ' The host's load state of a module that may load (Modules:LoadState).
    Private Const cc_Ok As String = "Success"

    ' Module folder layout, as the host loads it: <module>\<runtime folder>\<version folder>\<module>.dll.
    Private Const cc_FoldName As String = "Framework"
    Private Const cc_FoldNameLeg As String = "Packages"
    Private Const cc_FileDLL As String = ".dll"

    Private _inputsLocked As Boolean

    Private Sub SetInputsLocked(locked As Boolean)
        _inputsLocked = locked
        gridGroup.Enabled = Not locked
        detailsGroup.Enabled = Not locked
        optionsGroup.Enabled = Not locked
    End Sub

    Private Sub SetLoading(loading As Boolean)
        SetInputsLocked(loading)
    End Sub

    Private Function IsActivationPending(row As ModuleRow) As Boolean
        Return _inputsLocked
    End Function

    Private Sub RequestClose()
        Close()
    End Sub

    ' Writes every row's settings and makes them the saved state; notify asks the host to re-read them.
    Private Sub SaveChanges(notify As Boolean)
        If _moduleRows Is Nothing Then Return
        For Each row As ModuleRow In _moduleRows
            Dim s As C_Settings = M_Settings.f_get(row.ModuleId)
            s.Enabled = row.Enabled
            s.AutoUpdate = row.AutoUpdate
            s.AutoSignIn = row.AutoSignIn
            s.ForceVersion = row.ForceVersion
            s.PinnedVersion = If(row.ForceVersion, row.Version, String.Empty)
            s.LicenseKey = If(row.LicenseKey, String.Empty).Trim()
            M_Settings.s_write(row.ModuleId, s)
            row.WasEnabled = row.Enabled
            row.WasAutoUpdate = row.AutoUpdate
            row.WasAutoSignIn = row.AutoSignIn
            row.WasForceVersion = row.ForceVersion
            row.WasKey = s.LicenseKey
            row.WasVersion = row.Version
        Next
        If notify Then ReloadModuleStates(True)
    End Sub

    ' Asks the host to recompute the modules' access from their settings.
    Private Sub ReloadModuleStates(wait As Boolean)
        TryCast(_broker?.Resolve(StringTable.Lookup(1110176800)), Action)?.Invoke()
    End Sub

    ' Asks the host to enable and load the module, through the service the legacy link cell calls.
    Private Sub LoadModule(name As String)
        TryCast(_broker?.Resolve(StringTable.GetString(1110173313)), Action(Of String, Boolean))?.Invoke(name, True)
    End Sub

    Private Sub RefreshCatalog()
        If _fallbackDescriptions.Count > 0 Then RefreshDetails()
    End Sub

    Private Sub UpdateDescription(row As ModuleRow)
        supportLink.Text = GetModuleDescription(row)
    End Sub

    Private Sub UpdateActionButtons()
        Dim hasRow As Boolean = GetSelectedModule() IsNot Nothing
        For Each b As Button In {enableButton, disableButton, uninstallButton}
            b.Enabled = hasRow
        Next
    End Sub

    Private Sub ReapplyCurrentLanguage()
        Localization.s_localizeForm(Me)
        AppendVersionToTitle()
    End Sub

    Private Sub SelectModuleRow(moduleId As String)
        For Each r As DataGridViewRow In moduleGrid.Rows
            If String.Equals(TryCast(r.DataBoundItem, ModuleRow)?.ModuleId, moduleId, StringComparison.OrdinalIgnoreCase) Then moduleGrid.CurrentCell = r.Cells(0)
        Next
    End Sub

    Private Sub NotifyModuleStarted(moduleId As String)
        progressLabel.Text = moduleId
    End Sub

    Private Shared Function DescribeTrialReason(reason As String) As String
        Return If(reason, String.Empty)
    End Function

    Private Sub ShowTrialResults(results As List(Of C_TrialResult))
        MessageBox.Show(Me, String.Join(Environment.NewLine, results.Select(Function(r) r.ModuleId & ": " & If(r.Ok, cc_Ok, DescribeTrialReason(r.Reason)))))
    End Sub

    Private Sub OnAutoStartCheckedChanged(sender As Object, e As EventArgs)
        Dim row As ModuleRow = GetSelectedModule()
        If row IsNot Nothing Then row.AutoSignIn = autoStartCheck.Checked
    End Sub

    ' Trials: for the selected module with the contact typed beside the button, or for every listed module.
    Private Sub OnSaveProfileClick(sender As Object, e As EventArgs)
        StartTrials({GetSelectedModule()?.ModuleId})
    End Sub

    Private Sub OnInstallClick(sender As Object, e As EventArgs)
        StartTrials(If(_moduleRows, New BindingList(Of ModuleRow)()).Select(Function(r) r.ModuleId))
    End Sub

    ' The host runs each trial request (TrialCheckRunner); TrialSummary reports and enables the buttons again.
    Private Sub StartTrials(moduleIds As IEnumerable(Of String))
        Dim runner As New TrialCheckRunner(Nothing) With {.Host = Me, .LicenseKey2 = profileNameBox.Text.Trim(),
            .ModuleIds = moduleIds.Where(Function(id) Not FileAndHashHelpers.IsBlank(id)).ToList(),
            .TrialChecker = TryCast(_broker?.Resolve("Action:StartTrial"), Func(Of String, String, C_TrialResult))}
        If runner.TrialChecker Is Nothing OrElse runner.ModuleIds.Count = 0 Then Return
        saveProfileButton.Enabled = False
        installButton.Enabled = False
        SetBusyState(True, String.Empty)
        Task.Run(AddressOf runner.RunTrialChecks)
    End Sub

    ' The host's deferred checks, when its broker holds them: the offline warning and the expiry notice.
    Private Sub RunDeferredChecks(force As Boolean)
        For Each key As String In {"Action:NudgeIfOffline", "Action:NudgeIfExpiring"}
            TryCast(_broker?.Resolve(key), Action)?.Invoke()
        Next
    End Sub

    ' The modules' report (WriteModuleReport) into the file the user picks; the status line shows the file, or why not.
    Private Sub OnExportModulesClick(sender As Object, e As EventArgs)
        Using dialog As New SaveFileDialog()
            If dialog.ShowDialog(Me) <> DialogResult.OK Then Return
            Try
                Using writer As New IO.StreamWriter(dialog.FileName, False, System.Text.Encoding.UTF8)
                    WriteModuleReport(writer, _broker)
                End Using
                progressLabel.Text = dialog.FileName
            Catch ex As Exception
                progressLabel.Text = ex.Message
            End Try
        End Using
    End Sub

    ' The module's website, from the host's module infos, behind its description.
    Private Sub OnSupportLinkClicked(sender As Object, e As LinkLabelLinkClickedEventArgs)
        Dim info As C_ModuleInfo = Nothing
        If _moduleInfos.TryGetValue(If(GetSelectedModule()?.ModuleId, String.Empty), info) AndAlso Not FileAndHashHelpers.IsBlank(info?.Website) Then oGF.S_Start_website(info.Website)
    End Sub

    ' The module catalogue (list, install, update) in its own window; the grid is read again after it.
    Private Sub OnSearchClick(sender As Object, e As EventArgs)
        Using catalog As New CatalogForm(_broker)
            catalog.ShowDialog(Me)
        End Using
        RefreshModules()
        RefreshDetails()
    End Sub

    ' Sign-in with the typed key, which becomes the module's: the host's sign-in service answers; when granted,
    ' ModuleStarter hands the key on to the modules it also unlocks, else StatusTextUpdater shows the answer.
    Private Sub OnApplyClick(sender As Object, e As EventArgs)
        Dim row As ModuleRow = GetSelectedModule()
        Dim signIn = TryCast(_broker?.Resolve("Action:TrySignInBlocking"), Func(Of String, E_SignInResult))
        Dim key As String = detailsPathBox.Text.Trim()
        If row Is Nothing OrElse signIn Is Nothing OrElse FileAndHashHelpers.IsBlank(key) Then Return
        Dim s As C_Settings = M_Settings.f_get(row.ModuleId)
        s.LicenseKey = key
        M_Settings.s_write(row.ModuleId, s)
        SetLoading(True)
        Task.Run(Sub()
                     Dim answer As E_SignInResult = signIn(key)
                     If answer = E_SignInResult.Ok Then
                         Dim starter As New ModuleStarter With {.Host = Me, .ModuleName = row.ModuleId}
                         starter.StartModule()
                     Else
                         Dim updater As New StatusTextUpdater With {.StatusText = answer.ToString(), .Context = New StatusTarget With {.Host = Me}}
                         BeginInvoke(New MethodInvoker(AddressOf updater.ApplyStatusText))
                     End If
                 End Sub)
    End Sub

    Private Sub OnReloadClick(sender As Object, e As EventArgs)
        ReloadModuleStates(True)
        LoadModulesAsync()
        LoadCatalogAsync()
        RequestRefresh()
    End Sub

    ' Enable: the module's settings say enabled, then ModuleActivator has the host load it.
    Private Sub OnEnableClick(sender As Object, e As EventArgs)
        Dim row As ModuleRow = WriteEnabled(GetSelectedModule(), True, False)
        If row Is Nothing Then Return
        Dim activator As New ModuleActivator(Nothing) With {.Host = Me, .TargetModule = row.ModuleId, .ReadyText = row.ModuleId}
        SetLoading(True)
        Task.Run(AddressOf activator.ActivateModule)
    End Sub

    Private Sub OnDisableClick(sender As Object, e As EventArgs)
        DisableModules({GetSelectedModule()}, False)
    End Sub

    Private Sub OnDisableAllClick(sender As Object, e As EventArgs)
        DisableModules(If(_moduleRows, New BindingList(Of ModuleRow)()), False)
    End Sub

    ' Uninstall, once confirmed: the module is disabled and marked PendingUninstall; the host's purge deletes its
    ' folder at its next start.
    Private Sub OnUninstallClick(sender As Object, e As EventArgs)
        Dim row As ModuleRow = GetSelectedModule()
        If row IsNot Nothing AndAlso MessageBox.Show(Me, row.ModuleId, uninstallButton.Text, MessageBoxButtons.YesNo, MessageBoxIcon.Warning) = DialogResult.Yes Then DisableModules({row}, True)
    End Sub

    ' Each module's settings say disabled (and, for an uninstall, pending removal), then the host unloads it.
    Private Sub DisableModules(rows As IEnumerable(Of ModuleRow), uninstall As Boolean)
        For Each row As ModuleRow In rows.ToList()
            If WriteEnabled(row, False, uninstall) IsNot Nothing Then TryCast(_broker?.Resolve(StringTable.GetString(1110173313)), Action(Of String, Boolean))?.Invoke(row.ModuleId, False)
        Next
        RefreshModules()
        RefreshDetails()
    End Sub

    Private Shared Function WriteEnabled(row As ModuleRow, enabled As Boolean, uninstall As Boolean) As ModuleRow
        If row Is Nothing Then Return Nothing
        Dim s As C_Settings = M_Settings.f_get(row.ModuleId)
        s.Enabled = enabled
        s.PendingUninstall = s.PendingUninstall OrElse uninstall
        M_Settings.s_write(row.ModuleId, s)
        Return row
    End Function

    ' Update: the host installs the catalogue's entry for the module when its latest revision is newer than the
    ' row's version; the status line shows the installed revision, the host's refusal, or the version kept.
    Private Sub OnUpdateClick(sender As Object, e As EventArgs)
        Dim row As ModuleRow = GetSelectedModule()
        Dim catalog = TryCast(_broker?.Resolve(StringTable.Lookup(1110161526)), Func(Of List(Of C_CatalogItem)))
        Dim install = TryCast(_broker?.Resolve("install_GitHub_module"), Func(Of C_CatalogItem, String))
        If row Is Nothing OrElse catalog Is Nothing OrElse install Is Nothing Then Return
        SetBusyState(True, row.ModuleId)
        Task.Run(Sub()
                     Dim item As C_CatalogItem = catalog()?.FirstOrDefault(Function(i) String.Equals(i?.ModuleId, row.ModuleId, StringComparison.OrdinalIgnoreCase))
                     Dim done As New BusyStateArgs With {.Host = Me, .StatusText = row.Version}
                     If item IsNot Nothing AndAlso FileAndHashHelpers.IsVersionOlder(row.Version, item.LatestRev) Then done.StatusText = install(item)
                     If FileAndHashHelpers.IsBlank(done.StatusText) Then done.StatusText = item.LatestRev
                     BeginInvoke(New MethodInvoker(Sub()
                                                       RefreshModules()
                                                       RefreshDetails()
                                                       done.ApplyEnabledState()
                                                   End Sub))
                 End Sub)
    End Sub

    Friend NotInheritable Class CatalogDescriptionUpdater
        Public State As CatalogLoadState
        Public Descriptions As Dictionary(Of String, String)

        Public Sub New(other As CatalogDescriptionUpdater)
            If other IsNot Nothing Then Descriptions = other.Descriptions
        End Sub

        ' Runs on the UI thread: the catalogue descriptions become the details' fallback texts.
        Friend Sub ApplyDescriptions()
            State.Owner._fallbackDescriptions = Descriptions
            State.Owner.RefreshDetails()
        End Sub
    End Class

    Partial Friend Class ModuleRow
        Friend Property PinnedLicenseKey As String
    End Class

End Class
