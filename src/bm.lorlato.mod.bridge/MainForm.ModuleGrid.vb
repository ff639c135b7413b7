' Rebuilds the module grid from scratch. It enumerates the module folders under the modules root
' and builds one ModuleRow per folder from that module's settings, the versions found in its
' folder and an icon. It then overlays the access snapshot and load-state maps that the broker
' supplies, binds the list to the grid, styles the columns, restores the previously current row
' and sets a tooltip on each enable cell. FindInstalledVersion and ReadFileVersion supply each
' row's fallback version, and _stringCache is shared between calls so dll versions are read once
' per path. Each phase is timed, and the Finally block logs the timings.
Imports System.ComponentModel
Imports System.IO
Imports System.Runtime.InteropServices
Imports SolnoFen.Engine
Imports SolnoFen.Global

Partial Friend NotInheritable Class MainForm
    Inherits Form

    '--------------------------------------------------------------------------------------------------------------------

    Private Sub RefreshModules()

        ' One stopwatch marks the end of each phase in t0a..t5 for the summary log in Finally; a
        ' phase never reached keeps its mark at 0.
        Dim oSW As Stopwatch = Stopwatch.StartNew()
        Dim t0a As Long = 0, t1 As Long = 0, t2 As Long = 0, t3 As Long = 0, t4 As Long = 0, t5 As Long = 0

        ' The flag is held True for the whole rebuild and then put back to its prior value rather
        ' than forced to False, so a refresh nested inside another leaves the outer refresh's flag
        ' in place.
        Dim bWasRestore As Boolean = _isRefreshing
        _isRefreshing = True

        '** Capture the module id of the current row BEFORE anything is rebuilt (binding reset
        '** resets row selection). Falls back to the first row.
        Dim sPrevModuleId As String = String.Empty
        ' Any failure reading the selection only leaves sPrevModuleId empty; the restore step then
        ' falls back to the first row.
        Try
            Dim mrPrev As ModuleRow = Me.GetSelectedModule()
            If mrPrev IsNot Nothing Then sPrevModuleId = If(mrPrev.ModuleId, String.Empty)
        Catch
        End Try

        Try

            ' A fresh list is built on every call, so flags set on rows by a previous build do not
            ' carry over to the new rows.
            _moduleRows = New BindingList(Of ModuleRow)()

            '** Resolver for module icons registered with the broker (Nothing when not registered).
            Dim oImgResolverObj As Object = _broker?.Resolve("ResolveModuleImage")
            ' TryCast yields Nothing both when there is no broker and when the registered object
            ' is some other delegate type; in either case icon lookup skips the resolver and goes
            ' straight to the image resource.
            Dim oImgResolver As Func(Of String, Object) = TryCast(oImgResolverObj, Func(Of String, Object))

            '---------------------------------------------------------------------------------------------------
            '** AUTHORITATIVE ENUMERATION: list every module folder directly from the host's modules folder,
            '** not from the settings registry. A folder can exist without a settings entry, so the folder
            '** is ground truth; every module folder becomes exactly one row.
            Dim sModulesPath As String = LorlatoLib.f_modulesRoot()
            Dim oSW1 As Stopwatch = Stopwatch.StartNew()
            ' These three accumulators sum the per-module phase times for the summary log: time up
            ' to the settings fetch, then through version resolution and the key read, then the
            ' icon step.
            Dim nSettingsOrGetAll As Long = 0L
            Dim nVersionsOrIcon As Long = 0L
            Dim nResolveOrPush As Long = 0L

            '** Reused per-iteration timer so we can attribute slow steps within a single module folder.
            Dim oIter As New Stopwatch()

            ' When the modules root does not exist, no rows are added and an empty list is bound,
            ' so the label shows Rows (0).
            If QuaneRia.oGF.f_Directory_exists(sModulesPath) Then

                ' Each direct subfolder becomes one row, and the folder name is used as the module
                ' id; the row order is whatever order Directory.GetDirectories returns.
                For Each _sFolderPath As String In Directory.GetDirectories(sModulesPath)

                    Dim sModuleId As String = Path.GetFileName(_sFolderPath)

                    '---------------------------------------------------------------------------------------------
                    '** Skip the core module folder; it is not a managed/selectable module, so never show it as a row.
                    If String.Equals(sModuleId _
                                   , QuaneRia.cc_LorlatoModuleId _
                                   , StringComparison.OrdinalIgnoreCase) Then Continue For

                    '** Step 1 settings + GetAvailableVersions
                    oIter.Restart()
                    '** Settings for this module.
                    Dim oSettings As C_Settings = M_Settings.f_get(sModuleId)
                    ' oIter runs from the Restart above, so t0aDelta, t0bDelta and t0cDelta are
                    ' cumulative, and each phase's own time is the difference between two of them.
                    Dim t0aDelta As Long = oIter.ElapsedMilliseconds

                    '---------------------------------------------------------------------------------------------
                    '** Available versions come straight from the module folder.
                    Dim oAvailableVersions As List(Of String) = GetAvailableVersions(_sFolderPath)

                    '** RULE: Pinned version wins whenever it is among the available versions.
                    '** Otherwise fall back to the installed version found in the module folder.
                    Dim _sPinnedVer As String = If(oSettings.PinnedVersion, String.Empty).Trim()
                    ' Example: with pinned "2.1.0" and available ["2.1.0","2.0.0"], the version is
                    ' 2.1.0. With pinned "3.0.0", or a blank pin, the version comes from
                    ' FindInstalledVersion instead.
                    Dim _sVersion As String = If(Not FileAndHashHelpers.IsBlank(_sPinnedVer) AndAlso oAvailableVersions.Contains(_sPinnedVer), _sPinnedVer, FindInstalledVersion(_sFolderPath, sModuleId))

                    '---------------------------------------------------------------------------------------------
                    '** License key from the module settings
                    Dim sKey As String = If(oSettings.LicenseKey, String.Empty).Trim()

                    ' This mark closes the version and license key phase that started after the
                    ' settings read.
                    Dim t0bDelta As Long = oIter.ElapsedMilliseconds

                    '** INSERTION: make sure the resolved version is in the list.
                    If Not FileAndHashHelpers.IsBlank(_sVersion) AndAlso Not oAvailableVersions.Contains(_sVersion) Then
                        ' The version goes to the front so the row's Version value is always one
                        ' of the combo's choices; this also covers the cc_NotAuthorized value that
                        ' FindInstalledVersion returns when it finds nothing.
                        oAvailableVersions.Insert(0, _sVersion)
                    End If

                    '---------------------------------------------------------------------------------------------
                    '** Resolve the icon: image cache first, then the resolver, then the image resource
                    Dim oIcon As Image = GetCachedImage(sModuleId)
                    ' Only a cache miss resolves an icon, and only freshly resolved images get
                    ' their edge color made transparent before caching. Any exception leaves the
                    ' icon as Nothing with nothing cached, so the next refresh tries again.
                    If oIcon Is Nothing Then
                        Try
                            If oImgResolver IsNot Nothing Then oIcon = TryCast(oImgResolver(sModuleId), Image)
                            If oIcon Is Nothing Then oIcon = LoadImageResource(sModuleId)
                            oIcon = MakeEdgeColorTransparent(oIcon)
                            If oIcon IsNot Nothing Then CacheImage(sModuleId, oIcon)
                        Catch
                            oIcon = Nothing
                        End Try
                    End If
                    ' This mark closes the icon step, which is the last per-module phase before
                    ' the row is added.
                    Dim t0cDelta As Long = oIter.ElapsedMilliseconds


                    nSettingsOrGetAll += t0aDelta
                    nVersionsOrIcon += t0bDelta - t0aDelta
                    nResolveOrPush += t0cDelta - t0bDelta
                    ' The 200 ms threshold applies to the whole per-module time: settings,
                    ' versions and icon together.
                    If t0cDelta > 200 Then
                        FileAndHashHelpers.WriteLogEntry(E_Level.Debug, $"Slow module in enumeration: '{sModuleId}' (settings+GetAllModuleVersions={t0aDelta}ms, " & $"folder-versions+icon={t0bDelta - t0aDelta}ms, resolve+push={t0cDelta - t0bDelta}ms)")
                    End If

                    '---------------------------------------------------------------------------------------------
                    _moduleRows.Add(New ModuleRow With {
                        .Selected = False,
                        .AutoUpdate = oSettings.AutoUpdate,
                        .Icon = oIcon,
                        .ModuleId = sModuleId,
                        .Version = _sVersion,
                        .ForceVersion = oSettings.ForceVersion,
                        .Enabled = oSettings.Enabled,
                        .LicenseKey = sKey,
                        .Status = QuaneRia.cc_NotAuthorized,
                        .State = E_Access.Unknown,
                        .AutoSignIn = oSettings.AutoSignIn,
                        .SignedOut = oSettings.SignedOut,
                        .AvailableVersions = oAvailableVersions,
                        .WasEnabled = oSettings.Enabled,
                        .WasKey = sKey,
                        .WasAutoUpdate = oSettings.AutoUpdate,
                        .WasVersion = _sVersion,
                        .WasAutoSignIn = oSettings.AutoSignIn,
                        .WasForceVersion = oSettings.ForceVersion,
                        .PinnedLicenseKey = If(oSettings.PinnedLicenseKey, String.Empty),
                        .DeferredByLegacy = oSettings.DeferredByLegacy
                    })

                Next

            End If

            ' t0a counts from the start of the method, so it also includes the selection capture.
            t0a = oSW.ElapsedMilliseconds

            '** Step 1 timing - authoritative folder enumeration (settings + folder versions + icons)
            FileAndHashHelpers.WriteLogEntry(E_Level.Debug, "Folder enumeration " & $"settings+GetAll={nSettingsOrGetAll}ms, folder versions+icon={nVersionsOrIcon}ms, resolve+push={nResolveOrPush}ms")

            '---------------------------------------------------------------------------------------------------
            '** Apply the cached access snapshot onto each row. Lets the grid paint regardless of whether
            '** the toggle controls are present/visible.
            Try
                ' Rows are built with Status cc_NotAuthorized and State Unknown. Only rows whose
                ' module id is found in the snapshot are overwritten here, and the key match
                ' follows the comparer of the dictionary the provider returns.
                If _broker IsNot Nothing Then
                    Dim oCachedAccessObj As Object = _broker.Resolve("Access:Snapshot")
                    Dim oCachedAccess As Func(Of Dictionary(Of String, C_Access)) = TryCast(oCachedAccessObj, Func(Of Dictionary(Of String, C_Access)))
                    If oCachedAccess IsNot Nothing Then
                        Dim dAS As Dictionary(Of String, C_Access) = oCachedAccess()
                        If dAS IsNot Nothing Then
                            For Each _mr As ModuleRow In _moduleRows
                                Dim eAccess As C_Access = Nothing
                                ' TryGetValue can succeed with a Nothing value, so the entry is
                                ' also checked before its fields are read.
                                If dAS.TryGetValue(_mr.ModuleId, eAccess) AndAlso eAccess IsNot Nothing Then
                                    _mr.State = eAccess.State
                                    _mr.Reason = If(eAccess.Reason, String.Empty)
                                    _mr.KeyReason = If(eAccess.KeyReason, String.Empty)
                                    _mr.Plan = eAccess.Plan
                                    _mr.Trial = eAccess.Trial
                                    ' When Rights or its Items is Nothing, an empty list is
                                    ' stored, so Caps is never Nothing for a row that matched the
                                    ' snapshot.
                                    _mr.Caps = If(eAccess.Rights?.Items, New List(Of String)())
                                    ' The display status is derived in two steps: ResolveAccess
                                    ' combines the state with the trial data, and AccessLabel
                                    ' turns the result into label text.
                                    _mr.Status = AccessLabel(ResolveAccess(eAccess.State, eAccess.Trial))
                                    _mr.Candidates = eAccess.Candidates
                                End If
                            Next
                        End If
                    End If
                End If
            Catch ex As Exception
                ' An exception partway through the loop leaves the earlier rows updated and the
                ' later rows with their build-time defaults.
                FileAndHashHelpers.WriteLogEntry(E_Level.Warning, $"Access snapshot lookup error: {ex.Message}")
            End Try

            '** Apply the load-blocked signal per module. Enabled rows that the load path would refuse are
            '** flagged LoadBlocked BEFORE the first DataGrid bind below, so the tooltip pass can explain them.
            Try
                ' The load-state map holds a reason string per module id. These flags must be set
                ' before the bind below, because the tooltip pass reads LoadBlocked from the bound
                ' rows.
                Dim oLoadBlockedObj As Object = _broker?.Resolve("Modules:LoadState")
                Dim oLoadBlocked As Func(Of Dictionary(Of String, String)) = TryCast(oLoadBlockedObj, Func(Of Dictionary(Of String, String)))
                If oLoadBlocked IsNot Nothing Then
                    Dim dBlocked As Dictionary(Of String, String) = oLoadBlocked()
                    If dBlocked IsNot Nothing Then
                        For Each _mr As ModuleRow In _moduleRows
                            Dim sReason As String = Nothing
                            If dBlocked.TryGetValue(_mr.ModuleId, sReason) Then
                                ' A reason equal to cc_Ok after trimming, ignoring case, means the
                                ' module is not blocked; a Nothing reason is compared as an empty
                                ' string.
                                If String.Equals((If(sReason, String.Empty)).Trim(), cc_Ok, StringComparison.OrdinalIgnoreCase) Then
                                    '** Cleared - nothing to flag.
                                    Continue For
                                End If
                                ' Disabled rows and legacy-deferred rows are never flagged, even
                                ' when the map gives them a blocking reason; this matches the
                                ' tooltip pass, which checks DeferredByLegacy before LoadBlocked.
                                If _mr.Enabled AndAlso Not _mr.DeferredByLegacy Then
                                    _mr.LoadBlocked = True
                                    _mr.LoadReason = If(sReason, String.Empty)
                                End If
                            End If
                        Next
                    End If
                End If
            Catch ex As Exception
                FileAndHashHelpers.WriteLogEntry(E_Level.Warning, $"LoadBlocked reconcile error: {ex.Message}")
            End Try

            ' t1 closes the overlay phase, which covers both the access snapshot and the
            ' load-state passes.
            t1 = oSW.ElapsedMilliseconds

            '** Step 2 timing - DataGrid.DataSource = _moduleRows fires the binding-update walk across all rows
            moduleGrid.DataSource = _moduleRows
            t2 = oSW.ElapsedMilliseconds

            '** Step 3 timing - grid styling (ConfigureColumns + RebuildVersionColumn) + DisplayIndex reorder on ForceVersion
            Try
                ' Styling runs after the DataSource assignment, and every column is looked up by
                ' name with Contains, so a column that is absent is simply skipped.
                ConfigureColumns()       '** Column layout + headers
                RebuildVersionColumn()   '** Version column

                '** Move ForceVersion column to the right of the VersionCombo column
                Try
                    ' Both columns must be present before the reorder. Setting DisplayIndex one
                    ' past the combo's index places the pin column directly to its right, and the
                    ' columns after it shift over.
                    If moduleGrid.Columns.Contains(cc_LblEnvironVersionCombo) AndAlso _
                       moduleGrid.Columns.Contains(cc_LblEnvironForceVersionCheck) Then
                        moduleGrid.Columns(cc_LblEnvironForceVersionCheck).DisplayIndex = moduleGrid.Columns(cc_LblEnvironVersionCombo).DisplayIndex + 1
                    End If
                Catch
                    '** A failed reorder must not abort the rest of step 3
                End Try

            Catch ex As Exception
                ' A styling failure is only logged; the selection restore and the tooltip pass
                ' still run.
                FileAndHashHelpers.WriteLogEntry(E_Level.Warning, $"GridStyling error: {ex.Message}")
            End Try

            t3 = oSW.ElapsedMilliseconds

            '** Restore the active row from the ModuleId captured at the start
            Try
                ' The captured id is matched case-insensitively against each bound row. When
                ' nothing matches, or no id was captured, the first row is used; when the grid has
                ' no rows, nothing is selected.
                Dim nCurIndex As Integer = -1
                If Not FileAndHashHelpers.IsBlank(sPrevModuleId) Then
                    For _i As Integer = 0 To moduleGrid.Rows.Count - 1
                        Dim mrCur As ModuleRow = TryCast(moduleGrid.Rows(_i).DataBoundItem, ModuleRow)
                        If mrCur IsNot Nothing AndAlso String.Equals(mrCur.ModuleId, sPrevModuleId, StringComparison.OrdinalIgnoreCase) Then
                            nCurIndex = _i
                            Exit For
                        End If
                    Next
                End If
                If nCurIndex < 0 AndAlso moduleGrid.Rows.Count >= 1 Then
                    nCurIndex = 0
                End If
                If nCurIndex >= 0 Then
                    ' Selection is cleared first so only the restored row ends up selected.
                    ' Setting CurrentCell to the row's first cell also moves the current row
                    ' there. Any exception in this block is swallowed, leaving the grid's own
                    ' selection as it is.
                    moduleGrid.ClearSelection()
                    moduleGrid.Rows(nCurIndex).Selected = True
                    moduleGrid.CurrentCell = moduleGrid.Rows(nCurIndex).Cells(0)
                End If
            Catch
            End Try

            t4 = oSW.ElapsedMilliseconds


            '** Enable toggle cells: legacy-deferred rows are read-only, all others editable; each gets a tooltip
            '** that explains its state.
            Try
                ' The enable cells are made read-only only for legacy-deferred rows; every other
                ' row is made editable again. Resetting the style colors to Nothing lets each cell
                ' fall back to its inherited colors.
                If moduleGrid.Columns.Contains(cc_LblEnvironToggleEnable) Then
                    For _r As Integer = 0 To moduleGrid.Rows.Count - 1
                        Dim mrSev As ModuleRow = TryCast(moduleGrid.Rows(_r).DataBoundItem, ModuleRow)
                        If mrSev Is Nothing Then Continue For
                        Dim dgCbx As DataGridViewCell = moduleGrid.Rows(_r).Cells(cc_LblEnvironToggleEnable)
                        If dgCbx IsNot Nothing Then
                            If mrSev.DeferredByLegacy Then
                                dgCbx.ReadOnly = True
                                dgCbx.Style.BackColor = Nothing
                                dgCbx.Style.ForeColor = Nothing
                                '** A deferred row that the legacy session has accepted gets its own tooltip.
                                If M_LegacySession.f_isAccepted(mrSev.ModuleId) Then
                                    dgCbx.ToolTipText = Localization.Translate(cc_LblEnvironFile, cc_LblEnvironEnableCellAcceptedTooltip, cc_LblEnvironEnableCellAcceptedFixedResource)
                                Else
                                    dgCbx.ToolTipText = Localization.Translate(cc_LblEnvironFile, cc_LblEnvironEnableCellDeferredTooltip, cc_LblEnvironEnableCellDeferredTemplate)
                                End If
                            Else
                                dgCbx.ReadOnly = False
                                dgCbx.Style.BackColor = Nothing
                                dgCbx.Style.ForeColor = Nothing
                                ' The tooltip priority for editable rows is load-blocked first,
                                ' then enabled, then disabled.
                                If mrSev.LoadBlocked Then
                                    ' Every cc_Placeholder_Reason in the translated template is
                                    ' replaced with the row's load reason, or with the fallback
                                    ' text when that reason is blank.
                                    dgCbx.ToolTipText = Localization.Translate(cc_LblEnvironFile, cc_LblEnvironEnableCellLoadBlockedTooltip, cc_LblEnvironEnableCellLoadBlockedTemplate).Replace( _
                                          cc_Placeholder_Reason, If(FileAndHashHelpers.IsBlank(mrSev.LoadReason), cc_LblEnvironEnableCellLoadBlockedReasonFallback, mrSev.LoadReason))
                                ElseIf mrSev.Enabled Then
                                    dgCbx.ToolTipText = Localization.Translate(cc_LblEnvironFile, cc_LblEnvironEnableCellEnabledTooltip, cc_LblEnvironEnableCellEnabledResource)
                                Else
                                    dgCbx.ToolTipText = Localization.Translate(cc_LblEnvironFile, cc_LblEnvironEnableCellDisabledTooltip, cc_LblEnvironEnableCellDisabledResource)
                                End If
                            End If
                        End If
                    Next
                End If
            Catch ex As Exception
                ' A tooltip failure is only logged; the rows keep whatever cell settings were
                ' applied before the error.
                FileAndHashHelpers.WriteLogEntry(E_Level.Warning, $"Toggle tooltip error: {ex.Message}")
            End Try

            t5 = oSW.ElapsedMilliseconds

            '** Rows box count
            progressLabel.Text = $"Rows ({_moduleRows.Count})"

        Catch ex As Exception

            ' Any failure that reaches this handler shows an unknown row count in the label
            ' instead of a number.
            progressLabel.Text = "Rows (?)"

            FileAndHashHelpers.WriteLogEntry(E_Level.Error, $"Unable to populate modules grid: {ex.Message}")

        Finally

            ' The flag is restored here so it is put back even when the rebuild fails.
            _isRefreshing = bWasRestore
            ' The phase differences come from the t-marks; _moduleRows?.Count reports however many
            ' rows existed when the method ended, including a partial build.
            FileAndHashHelpers.WriteLogEntry(E_Level.Debug, $"BuildGrid phases ms - settings+GetAll:{t0a}" & $" access:{t1 - t0a} bind:{t2 - t1}" & $" style:{t3 - t2} restore:{t4 - t3}" & $" tooltips:{t5 - t4} total:{oSW.ElapsedMilliseconds}" & $" rows total={_moduleRows?.Count}")

        End Try

    End Sub

    ''' <summary>
    ''' Applies the DPI-scaled layout, widths and localized headers to whatever named columns the
    ''' grid has. It is called after each bind and again whenever the font changes.
    ''' </summary>
    Private Sub ConfigureColumns()

        '** Pick sizes that match the active DPI so the row icon isn't clipped.
        Dim _dDPI_Scale As Single
        Dim fScale As Func(Of Integer, Integer)

        '-------------------------------------------------------------------------------------------------------
        '** Only touch the layout/rows when the DataGridView object exists.
        If moduleGrid IsNot Nothing Then

            ' A zero or negative auto-scale width falls back to 96, which gives a scale of 1.
            ' Example: a width of 144 gives a scale of 1.5, so the rows become 66 px, the order
            ' column 42 px and the icon column 48 px.
            Dim _fDpi As Single = If(Me.CurrentAutoScaleDimensions.Width > 0, Me.CurrentAutoScaleDimensions.Width, 96.0F)
            _dDPI_Scale = _fDpi / 96.0F
            ' CInt rounds to the nearest integer, so 44 × 1.25 = 55 and 28 × 1.25 = 35.
            fScale = Function(v As Integer) CInt(v * _dDPI_Scale)

            ' Rows are auto-sized to their cells, and the MinimumHeight set below acts as a floor
            ' under that auto size.
            moduleGrid.AutoSizeRowsMode = DataGridViewAutoSizeRowsMode.AllCellsExceptHeaders

            Dim _rowHeight As Integer = fScale(44)

            '** Set the row template so EVERY row from creation forward is sized for the DPI-scaled icon,
            '** and bump any rows already materialized
            Try
                ' The template only affects rows created later, so the rows that already exist are
                ' raised in the loop. Math.Max keeps any row that is already taller than the
                ' floor.
                moduleGrid.RowTemplate.MinimumHeight = _rowHeight
                For Each dgvR_ As DataGridViewRow In moduleGrid.Rows
                    If dgvR_.MinimumHeight <> _rowHeight Then dgvR_.MinimumHeight = _rowHeight
                    dgvR_.Height = Math.Max(dgvR_.Height, _rowHeight)
                Next
            Catch
            End Try

            '** Order column
            If moduleGrid.Columns.Contains(cc_ColSort) Then
                ' This header may be overwritten by the localized header pass at the end of the
                ' method.
                moduleGrid.Columns(cc_ColSort).HeaderText = cc_LblEnvironOrder
                moduleGrid.Columns(cc_ColSort).Width = fScale(28)
                moduleGrid.Columns(cc_ColSort).Resizable = DataGridViewTriState.False
                moduleGrid.Columns(cc_ColSort).SortMode = DataGridViewColumnSortMode.NotSortable
            End If


            '** Disable resizing of the checkmark column
            If moduleGrid.Columns.Contains(cc_LblEnvironEnableCheck) Then
                ' ColumnHeader auto-sizing makes the width follow the header text, with the scaled
                ' MinimumWidth as a floor.
                moduleGrid.Columns(cc_LblEnvironEnableCheck).AutoSizeMode = DataGridViewAutoSizeColumnMode.ColumnHeader
                moduleGrid.Columns(cc_LblEnvironEnableCheck).MinimumWidth = fScale(50)
                moduleGrid.Columns(cc_LblEnvironEnableCheck).Resizable = DataGridViewTriState.False
                moduleGrid.Columns(cc_LblEnvironEnableCheck).ToolTipText = "Enable/disable environmentmodule"
            End If

            '** Environmentmodule icon column
            If moduleGrid.Columns.Contains(cc_LblEnvironicon) Then

                ' When the column is not an image column, TryCast returns Nothing and the icon
                ' styling is skipped entirely.
                Dim dgoIcon_ = TryCast(moduleGrid.Columns(cc_LblEnvironicon), DataGridViewImageColumn)
                If dgoIcon_ IsNot Nothing Then

                    '** No header text, zoomed icon with small padding
                    dgoIcon_.HeaderText = String.Empty
                    dgoIcon_.Width = fScale(32)
                    dgoIcon_.ImageLayout = DataGridViewImageCellLayout.Zoom
                    dgoIcon_.SortMode = DataGridViewColumnSortMode.NotSortable
                    dgoIcon_.Resizable = DataGridViewTriState.False
                    ' A NullValue of Nothing makes a row without an icon paint an empty cell
                    ' instead of the column's default placeholder image.
                    dgoIcon_.DefaultCellStyle.NullValue = Nothing
                    dgoIcon_.DefaultCellStyle.Alignment = DataGridViewContentAlignment.MiddleCenter
                    dgoIcon_.DefaultCellStyle.Padding = New Padding(1, 1, 1, 1)

                End If

            End If

            '** Environmentmodule id column - Fill at weight 100
            If moduleGrid.Columns.Contains(cc_LblEnvironModuleId) Then
                ' Fill columns share the leftover width in proportion to FillWeight. With module
                ' id at 100 and license key at 50, the id column gets two thirds of that space
                ' once both minimums are met.
                moduleGrid.Columns(cc_LblEnvironModuleId).AutoSizeMode = DataGridViewAutoSizeColumnMode.Fill
                moduleGrid.Columns(cc_LblEnvironModuleId).FillWeight = 100
                moduleGrid.Columns(cc_LblEnvironModuleId).MinimumWidth = fScale(140)
                moduleGrid.Columns(cc_LblEnvironModuleId).ReadOnly = True
                moduleGrid.Columns(cc_LblEnvironModuleId).DefaultCellStyle.Padding = New Padding(8, 2, 4, 2)
            End If

            '** Pin (force version) column
            If moduleGrid.Columns.Contains(cc_LblEnvironForceVersionCheck) Then
                moduleGrid.Columns(cc_LblEnvironForceVersionCheck).AutoSizeMode = DataGridViewAutoSizeColumnMode.ColumnHeader
                moduleGrid.Columns(cc_LblEnvironForceVersionCheck).MinimumWidth = fScale(60)
                moduleGrid.Columns(cc_LblEnvironForceVersionCheck).Resizable = DataGridViewTriState.False
                ' The tooltip is a fixed English string, whereas the enable toggle column's
                ' tooltip is translated.
                moduleGrid.Columns(cc_LblEnvironForceVersionCheck).ToolTipText = "Pin this version as the Desired Version for this module. When checked, the version editbox is locked to the resolved version (or the module zip name when only module.zip cached) until this option is unchecked."
            End If

            '** Defensive floor against gross column squish
            If moduleGrid.Columns.Contains(cc_LblEnvironVersionCombo) Then
                ' AllCells sizing makes the combo column widen to its longest version string,
                ' never narrower than the scaled 90 px.
                moduleGrid.Columns(cc_LblEnvironVersionCombo).AutoSizeMode = DataGridViewAutoSizeColumnMode.AllCells
                moduleGrid.Columns(cc_LblEnvironVersionCombo).MinimumWidth = fScale(90)
            End If

            '** Enable toggle column
            If moduleGrid.Columns.Contains(cc_LblEnvironToggleEnable) Then
                moduleGrid.Columns(cc_LblEnvironToggleEnable).AutoSizeMode = DataGridViewAutoSizeColumnMode.ColumnHeader
                moduleGrid.Columns(cc_LblEnvironToggleEnable).MinimumWidth = fScale(70)
                moduleGrid.Columns(cc_LblEnvironToggleEnable).Resizable = DataGridViewTriState.False
                moduleGrid.Columns(cc_LblEnvironToggleEnable).ToolTipText = Localization.Translate(cc_LblEnvironFile, cc_LblEnvironToggleEnableTooltip, cc_LblEnvironToggleEnableTooltipResource)
            End If

            '** Environmentmodule key width
            If moduleGrid.Columns.Contains(cc_LblEnvironLicenseKey) Then
                moduleGrid.Columns(cc_LblEnvironLicenseKey).AutoSizeMode = DataGridViewAutoSizeColumnMode.Fill
                moduleGrid.Columns(cc_LblEnvironLicenseKey).FillWeight = 50
                moduleGrid.Columns(cc_LblEnvironLicenseKey).MinimumWidth = fScale(80)
                moduleGrid.Columns(cc_LblEnvironLicenseKey).ReadOnly = True
            End If
            If moduleGrid.Columns.Contains(cc_ColState) Then
                ' The state column is hidden from view but stays in the grid's column set.
                moduleGrid.Columns(cc_ColState).Visible = False
            End If

            '** Localized column headers
            For Each dgoColumn_ As DataGridViewColumn In moduleGrid.Columns
                Try
                    ' The translation key is "DataGridColumnName_" followed by the column name. A
                    ' Nothing or empty result keeps the header set earlier, and a failure on one
                    ' column does not stop the others.
                    Dim sDataGrid_ As String = Localization.Translate(cc_LblEnvironFile, "DataGridColumnName_" & dgoColumn_.Name, Nothing)
                    If Not String.IsNullOrEmpty(sDataGrid_) Then dgoColumn_.HeaderText = sDataGrid_
                Catch
                End Try
            Next

        End If

    End Sub

    ''' <summary>
    ''' Re-applies the scaled layout after a font change. Any error is swallowed, and
    ''' ConfigureColumns itself does nothing while moduleGrid is Nothing.
    ''' </summary>
    Protected Overrides Sub OnFontChanged(e As EventArgs)
        MyBase.OnFontChanged(e)
        Try
            ConfigureColumns()
        Catch
        End Try
    End Sub

    '--------------------------------------------------------------------------------------------------------------------

    Friend Shared Function AccessLabel(eaState As E_Access) As String
        ' Any state not listed here, including E_Access.Unknown, gets the literal text "Error".
        Select Case eaState
            Case E_Access.Unauthorized : Return cc_LblLicenseAccessStateNotAuthorized
            Case E_Access.Authorized : Return cc_LblLicenseAccessStateAuthorized
            Case E_Access.Unmanaged : Return cc_LblLicenseAccessStateUnmanaged
            Case E_Access.Sponsored : Return cc_LblLicenseAccessStateSponsored
            Case Else : Return "Error"
        End Select
    End Function

    Private Shared Function FindInstalledVersion(sModFolder As String, sModuleId As String) As String
        Try
            For Each _sSub As String In {cc_FoldName, cc_FoldNameLeg}
                Dim _sLevels As String = Path.Combine(sModFolder, _sSub)
                If Not QuaneRia.oGF.f_Directory_exists(_sLevels) Then Continue For
                Dim _sTop As String = LorlatoLib.f_latest(Directory.GetDirectories(_sLevels).ToList())
                If FileAndHashHelpers.IsBlank(_sTop) Then Continue For
                Dim sModDllBased As String = ReadFileVersion(_sTop, sModuleId)
                If Not FileAndHashHelpers.IsBlank(sModDllBased) Then Return sModDllBased
                Dim ver As Version = LorlatoLib.f_ver(_sTop)
                ' Version.ToString(3) throws when the Version has no build component, such as 1.4.
                ' The Catch below then returns cc_NotAuthorized.
                Return If(ver IsNot Nothing, ver.ToString(3), Path.GetFileName(_sTop))
            Next
            ' When neither subfolder produces an entry, or when any exception occurs, the same
            ' cc_NotAuthorized value is returned, and RefreshModules then inserts that value into
            ' the row's version list.
            Return QuaneRia.cc_NotAuthorized
        Catch
            Return QuaneRia.cc_NotAuthorized
        End Try
    End Function

    '** Fast single-file version read for the modules grid
    '********************************************************************************************
    '** Cache for the resolved module dll file version, keyed by the dll's full path.
    '** Misses are cached as Nothing.

    Private Shared Function ReadFileVersion(sLevelsFolder As String, sModuleId As String) As String
        Try
            ' Reads the file version of "<moduleId><cc_FileDLL>" inside the given folder. Blank
            ' arguments return Nothing without touching the cache.
            If FileAndHashHelpers.IsBlank(sLevelsFolder) OrElse FileAndHashHelpers.IsBlank(sModuleId) Then Return Nothing
            Dim _sModDll As String = Path.Combine(sLevelsFolder, sModuleId & cc_FileDLL)

            Dim sCached As String = Nothing
            ' Each cache access takes the lock, but the file read happens outside it, so two
            ' callers can read the same dll at once and both store the same result. A cached
            ' Nothing counts as a hit, so a missing dll is not looked for again while its entry
            ' remains.
            SyncLock _stringCache
                If _stringCache.TryGetValue(_sModDll, sCached) Then Return sCached
            End SyncLock

            '** Missing dll - remember the miss
            If Not QuaneRia.oGF.f_File_exists(_sModDll) Then
                SyncLock _stringCache
                    _stringCache(_sModDll) = Nothing
                End SyncLock
                Return Nothing
            End If

            Dim fvi As FileVersionInfo = FileVersionInfo.GetVersionInfo(_sModDll)
            Dim sFV As String = Nothing
            If fvi IsNot Nothing AndAlso Not FileAndHashHelpers.IsBlank(fvi.FileVersion) Then
                Dim _vPtr As Version = Nothing
                If Version.TryParse(fvi.FileVersion, _vPtr) AndAlso _vPtr IsNot Nothing Then
                    ' A two-part version such as "2.5" parses but makes ToString(3) throw. The
                    ' Catch then logs the error and returns Nothing without caching, so that dll
                    ' is read again on every call.
                    sFV = _vPtr.ToString(3)
                Else
                    sFV = fvi.FileVersion
                End If
            End If

            SyncLock _stringCache
                _stringCache(_sModDll) = sFV
            End SyncLock
            Return sFV
        Catch ex As Exception
            ' Failures are logged and return Nothing, which makes FindInstalledVersion fall back
            ' to the folder-based version.
            FileAndHashHelpers.WriteLogEntry(E_Level.Warning, $"Module dll version unavailable for '{sModuleId}': {ex.Message}")
            Return Nothing
        End Try
    End Function

    '--------------------------------------------------------------------------------------------------------------------

End Class
