' Fills the module details panel from the grid's selected row and runs the licence-key actions
' (choosing, pinning and reactivating a key). RefreshDetails reads the selected ModuleRow and uses
' ResolveAccess, DescribeAccess, DescribeExpiry, GetReasonText, PickLicenseKey and MaskLicenseKey
' to build each label's text. The same PickLicenseKey result is shown masked in the panel and
' preselected in the LicenseSelectDialog. The dialog calls back into MaskLicenseKey,
' FormatStatusText and StartActivation. Pinning writes the key to the module settings first, then
' to the in-memory row, so the next refresh and PickLicenseKey see the same value.
Partial Friend NotInheritable Class MainForm
    Inherits Form

    ' ============================================================
    '  REFRESH UI FROM SELECTED MODULE
    ' ============================================================

    Private Sub RefreshDetails()

        ' While _allowAutoStart is True the panel is left as it is and no control is touched.
        If _allowAutoStart Then Exit Sub

        Try

            Dim module_row = GetSelectedModule()
            ' With no row selected, every field gets a placeholder and the path box is cleared,
            ' but the action buttons are still updated so they reflect the empty selection.
            If module_row Is Nothing Then
                limitLabel.Text = StringTable.Lookup(1110148585)
                retryLabel.Text = StringTable.Lookup(1110148190) : retryLabel.ForeColor = System.Drawing.Color.FromArgb(120, 120, 120)
                authorLabel.Text = StringTable.Lookup(1110148190)
                dateLabel.Text = StringTable.Lookup(1110148190)
                pathValueLabel.Text = StringTable.Lookup(1110148190)
                countLabel.Text = StringTable.Lookup(1110148190)
                supportLink.Text = StringTable.Lookup(1110148190)
                detailsPathBox.Text = String.Empty
                UpdateActionButtons()
                Exit Sub
            End If

            limitLabel.Text = module_row.ModuleId

            ' The effective state, not the raw state, drives the status text, colour, trial flag
            ' and expiry. An active trial on a licensed module is shown as a trial.
            Dim effective_state = ResolveAccess(module_row.State, module_row.Trial)

            retryLabel.AutoSize = True
            retryLabel.Text = DescribeAccess(effective_state, module_row.Plan, module_row.Trial)
            retryLabel.ForeColor = GetStatusColor(effective_state)
            Dim reason_text = GetReasonText(module_row.State, module_row.Reason)
            ' A blocked load overrides the access status: text, colour and tooltip reason all
            ' switch. A blank LoadReason falls back to a fixed message so the tooltip is never
            ' empty here.
            If module_row.LoadBlocked Then
                retryLabel.Text = Localization.Translate(StringTable.Lookup(1110159192), StringTable.Lookup(1110177709), StringTable.Lookup(1110177356))
                retryLabel.ForeColor = System.Drawing.Color.FromArgb(200, 56, 48)
                reason_text = If(FileAndHashHelpers.IsBlank(module_row.LoadReason), StringTable.Lookup(1110179424), module_row.LoadReason)
            End If
            If FileAndHashHelpers.IsBlank(reason_text) Then
                _toolTip.SetToolTip(retryLabel, String.Empty)
            Else
                _toolTip.SetToolTip(retryLabel, reason_text)
            End If

            Dim is_trial = (effective_state = SolnoFen.Global.E_Access.Trial)
            Dim effective_key = PickLicenseKey(module_row)
            ' Trials show a fixed text instead of a key. Otherwise the chosen key is shown masked,
            ' or a "no key" text when PickLicenseKey returns blank.
            authorLabel.Text = If(is_trial, StringTable.Lookup(1110177399),
                         If(FileAndHashHelpers.IsBlank(effective_key), StringTable.Lookup(1110174425), MaskLicenseKey(effective_key)))
            Dim has_stored_key = Not FileAndHashHelpers.IsBlank(If(module_row.LicenseKey, String.Empty).Trim())
            Dim has_candidates = module_row.Candidates IsNot Nothing AndAlso module_row.Candidates.Count > 0
            ' The link that opens the picker is shown only when OnLicenseLinkClicked would have
            ' something to list (a stored key or candidates). This test uses the raw State, so a
            ' licensed module with an active trial can still show the link.
            helpLink.Visible = (module_row.State <> SolnoFen.Global.E_Access.Trial) AndAlso Not IsActivationPending(module_row) AndAlso
                         (has_stored_key OrElse has_candidates)
            dateLabel.Text = DescribeExpiry(effective_state, module_row.Plan, module_row.Trial)
            pathValueLabel.Text = If(module_row.Caps Is Nothing OrElse module_row.Caps.Count = 0,
                        StringTable.Lookup(1110148190), String.Join(StringTable.Lookup(1110156872), module_row.Caps))

            ' The version lookup has its own Try so a failure only blanks the version label and
            ' the rest of the panel still fills. A lookup over 100 ms is logged with its duration,
            ' e.g. 250 ms gives one Info entry.
            Try
                Dim sw = System.Diagnostics.Stopwatch.StartNew()
                Dim version_text = ResolveInstalledVersion(System.IO.Path.Combine(SolnoFen.Global.LorlatoLib.f_modulesRoot(), module_row.ModuleId), module_row.ModuleId, module_row.Version)
                countLabel.Text = If(FileAndHashHelpers.IsBlank(version_text), StringTable.Lookup(1110148190), version_text)
                Dim elapsed_ms = sw.ElapsedMilliseconds
                If elapsed_ms > 100 Then
                    FileAndHashHelpers.WriteLogEntry(SolnoFen.Global.E_Level.Info, String.Format(StringTable.Lookup(1110177381), module_row.ModuleId, elapsed_ms))
                End If
            Catch
                countLabel.Text = StringTable.Lookup(1110148190)
            End Try

            UpdateDescription(module_row)

            detailsPathBox.Text = If(module_row.LicenseKey, String.Empty)
            ' Set without firing OnAutoStartCheckedChanged, so loading a row never looks like a
            ' user edit.
            SetCheckedSilently(autoStartCheck, module_row.AutoSignIn)
            UpdateActionButtons()

        Catch ex As Exception
            FileAndHashHelpers.WriteLogEntry(SolnoFen.Global.E_Level.Error, String.Format(StringTable.Lookup(1110177313), ex.Message))
        End Try

    End Sub

    ' ============================================================
    '  CANDIDATE PICKER
    ' ============================================================

    Private Sub OnLicenseLinkClicked(sender As Object, e As System.Windows.Forms.LinkLabelLinkClickedEventArgs)

        Try
            ' The closure carries the form and module name into the dialog's apply callback.
            Dim closure As New ModuleClosure()
            closure.Host = Me
            Dim module_row = GetSelectedModule()
            If module_row Is Nothing Then Exit Sub

            ' Same stored-key test as in RefreshDetails, so the link's visibility and this handler
            ' agree on when the list is non-empty.
            Dim has_stored_key = Not FileAndHashHelpers.IsBlank(If(module_row.LicenseKey, String.Empty).Trim())
            Dim cand = If(module_row.Candidates, New List(Of SolnoFen.Global.C_LicenseCandidate))

            ' Filet de sécurité : si la liste est vide mais qu'on a une clé,
            ' on ajoute une entrée pour ne jamais laisser un bouton mort.
            If cand.Count = 0 AndAlso has_stored_key Then
                cand = New List(Of SolnoFen.Global.C_LicenseCandidate) From {
                    New SolnoFen.Global.C_LicenseCandidate() With {
                        .Key = module_row.LicenseKey.Trim(),
                        .PlanLabel = StringTable.Lookup(1110148190),
                        .State = String.Empty
                    }
                }
            End If

            ' Nothing to choose from: the dialog is not opened.
            If cand.Count = 0 Then Exit Sub

            ' The dialog preselects the key the panel shows and marks the pinned key separately; a
            ' null pin is passed as empty.
            Dim sel = PickLicenseKey(module_row)
            Dim pin = If(module_row.PinnedLicenseKey, String.Empty)

            closure.ModuleName = module_row.ModuleId

            Dim dialog_title = NormalizeVersionText(If(closure.ModuleName, String.Empty))

            ' The dialog gets formatting and action callbacks rather than doing this work itself.
            ' Choosing "activate" runs StartActivation on this form. The Using block disposes the
            ' dialog after the modal ShowDialog returns.
            Using picker As New LicenseSelectDialog(dialog_title, cand, sel, pin,
                                 Function(k) MaskLicenseKey(k),
                                 Function(state_text, expires, with_suffix) FormatStatusText(state_text, expires, with_suffix),
                                 AddressOf closure.ApplyValue,
                                 Sub(key) StartActivation(key),
                                 Icon)
                picker.ShowDialog(Me)
            End Using

        Catch ex As Exception
            FileAndHashHelpers.WriteLogEntry(SolnoFen.Global.E_Level.Error, String.Format(StringTable.Lookup(1110177521), ex.Message))
        End Try

    End Sub


    ' Label "carte" d'un candidat : libellé du plan + échéance.
    Private Function FormatStatusText(state_text As String, expires As System.Nullable(Of DateTime), with_suffix As Boolean) As String

        ' The state is trimmed and lowercased before matching, so " Active " and "active" pick the
        ' same case. Two state values share one title, an empty state gets the placeholder, and an
        ' unknown state is shown as its normalized text.
        Dim norm = If(state_text, String.Empty).Trim().ToLowerInvariant()
        Dim title As String
        Select Case norm
            Case StringTable.Lookup(1110149952)
                title = StringTable.Lookup(1110177142)
            Case StringTable.Lookup(1110177415)
                title = StringTable.Lookup(1110177050)
            Case StringTable.Lookup(1110177454)
                title = StringTable.Lookup(1110177454)
            Case StringTable.Lookup(1110177116)
                title = StringTable.Lookup(1110177454)
            Case StringTable.Lookup(1110177105)
                title = StringTable.Lookup(1110177105)
            Case StringTable.Lookup(1110177088)
                title = StringTable.Lookup(1110177088)
            Case String.Empty
                title = StringTable.Lookup(1110148190)
            Case Else
                title = norm
        End Select

        ' A missing expiry gives a fixed text. A present one is converted to local time and
        ' formatted with the same pattern DescribeExpiry uses for plan dates.
        Dim until_text As String = If(
            expires Is Nothing, StringTable.Lookup(1110177081),
            StringTable.Lookup(1110177064) & expires.Value.ToLocalTime().ToString(StringTable.Lookup(1110178215)))

        Dim body As String = String.Format(StringTable.Lookup(1110177245), title, until_text)
        If with_suffix Then body &= StringTable.Lookup(1110177229)
        Return body

    End Function

    Private Sub OnPinMenuItemClick(sender As Object, e As EventArgs)

        Try
            ' Only ToolStripItems are handled. The key to pin is read from the item's Tag, and a
            ' missing Tag pins an empty key, which clears the pin.
            Dim item = TryCast(sender, System.Windows.Forms.ToolStripItem)
            If item Is Nothing Then Exit Sub

            Dim m = GetSelectedModule()
            If m Is Nothing Then Exit Sub

            Dim tag = TryCast(item.Tag, String)
            PinLicenseKey(m.ModuleId, If(tag, String.Empty))

        Catch ex As Exception
            FileAndHashHelpers.WriteLogEntry(SolnoFen.Global.E_Level.Error, String.Format(StringTable.Lookup(1110177266), ex.Message))
        End Try

    End Sub

    ''' <summary>
    ''' Enregistre la clé épinglée du module, met à jour la ligne et le libellé
    ''' de progression, puis déclenche le rafraîchissement exposé par le broker.
    ''' </summary>
    Friend Sub PinLicenseKey(module_id As String, license_key As String)

        ' The filter holds the module id so the row lookup below can use its MatchesModuleKey
        ' method as the predicate.
        Dim filter As New ModuleKeyFilter()
        filter.ModuleKey = module_id
        Try
            If FileAndHashHelpers.IsBlank(filter.ModuleKey) Then Exit Sub

            Dim key_s = If(license_key, String.Empty)

            ' The setting is written before the in-memory row changes. If the write throws, the
            ' row and label keep their old pin and the error is logged.
            Dim s = SolnoFen.Engine.M_Settings.f_get(filter.ModuleKey)
            s.PinnedLicenseKey = key_s
            SolnoFen.Engine.M_Settings.s_write(filter.ModuleKey, s)

            ' Only the first row accepted by the filter is updated. If none is found, the settings
            ' still hold the new pin.
            Dim row As ModuleRow = System.Linq.Enumerable.FirstOrDefault(Of ModuleRow)(_moduleRows, AddressOf filter.MatchesModuleKey)
            If row IsNot Nothing Then
                row.PinnedLicenseKey = key_s
            End If

            ' An empty key reports that the pin was removed; otherwise the masked key is reported.
            progressLabel.Text = If(FileAndHashHelpers.IsBlank(key_s),
                         String.Format(StringTable.Lookup(1110177190), filter.ModuleKey),
                         String.Format(StringTable.Lookup(1110177212), filter.ModuleKey, MaskLicenseKey(key_s)))

            FileAndHashHelpers.WriteLogEntry(SolnoFen.Global.E_Level.Info, String.Format(StringTable.Lookup(1110176890), filter.ModuleKey) &
                     If(FileAndHashHelpers.IsBlank(key_s), StringTable.Lookup(1110176819), MaskLicenseKey(key_s)))

            Try
                ' The broker may supply a refresh action under a known name. If it is absent, or
                ' the broker is Nothing, no refresh happens, and any error from it is swallowed so
                ' pinning still counts as done.
                Dim refresh = TryCast(_broker?.Resolve(StringTable.Lookup(1110176800)), System.Action)
                If refresh IsNot Nothing Then refresh()
            Catch
                ' ignore
            End Try

        Catch ex As Exception
            FileAndHashHelpers.WriteLogEntry(SolnoFen.Global.E_Level.Error, String.Format(StringTable.Lookup(1110176971), ex.Message))
        End Try

    End Sub

    ''' <summary>
    ''' Declenche une reactivation ciblée sur une licence precise du pool.
    ''' Applique l'etat Busy avant l'appel async.
    ''' </summary>
    Friend Sub StartActivation(license_key As String)

        Try
            Dim worker As New ActivationWorker()
            worker.Host = Me
            ' The key is trimmed, and a blank key returns before any UI state changes.
            Dim key_s = (If(license_key, String.Empty)).Trim()
            If FileAndHashHelpers.IsBlank(key_s) Then Exit Sub

            ' Reset de la saisie avant l'appel distant.
            detailsPathBox.Text = String.Empty

            progressLabel.Text = String.Format(StringTable.Lookup(1110176921), MaskLicenseKey(key_s))
            FileAndHashHelpers.WriteLogEntry(SolnoFen.Global.E_Level.Info, String.Format(StringTable.Lookup(1110176954), MaskLicenseKey(key_s)))

            ' Lock visuel immédiat.
            SetInputsLocked(True)
            SetBusyState(True, StringTable.Lookup(1110176581))

            ' ModuleName receives the trimmed licence key; the module loaded again is the selected one.
            worker.ModuleName = key_s
            ' If no row is selected at this moment, the worker receives Nothing as the module id.
            worker.ModuleId = GetSelectedModule()?.ModuleId
            ' StartModuleLoad runs on a thread-pool thread; this method returns right away, with
            ' the form still locked and busy.
            System.Threading.Tasks.Task.Run(AddressOf worker.StartModuleLoad)

        Catch ex As Exception
            FileAndHashHelpers.WriteLogEntry(SolnoFen.Global.E_Level.Error, String.Format(StringTable.Lookup(1110176534), ex.Message))
            ' If queuing fails, the lock and busy state are undone so the form is not left stuck.
            ' Errors during that undo are ignored.
            Try
                SetInputsLocked(False)
                SetBusyState(False, String.Empty)
            Catch
                ' ignore
            End Try
        End Try

    End Sub

    ' Coche la case sans déclencher son gestionnaire CheckedChanged.
    Private Sub SetCheckedSilently(check_box As System.Windows.Forms.CheckBox, checked_value As Boolean)
        ' The handler is always OnAutoStartCheckedChanged, whichever box is passed. The Finally
        ' reattaches it even if setting Checked throws.
        RemoveHandler check_box.CheckedChanged, AddressOf OnAutoStartCheckedChanged
        Try
            check_box.Checked = checked_value
        Finally
            AddHandler check_box.CheckedChanged, AddressOf OnAutoStartCheckedChanged
        End Try
    End Sub

    ' ============================================================
    '  HELPERS
    ' ============================================================

    Private Function GetRunModeLabel() As String
        Try
            ' If the broker resolves the named service, this label wins. Broker errors fall
            ' through to the host-process test.
            If _broker IsNot Nothing AndAlso _broker.Resolve(StringTable.Lookup(1110159070)) IsNot Nothing Then
                Return StringTable.Lookup(1110176732)
            End If
        Catch
        End Try
        Try
            ' If IsHostProcess returns True, the result is the same label as a resolved broker
            ' service, otherwise a second label; an exception gives a third.
            Return If(IsHostProcess(), StringTable.Lookup(1110176732), StringTable.Lookup(1110176727))
        Catch
            Return StringTable.Lookup(1110149856)
        End Try
    End Function

    Private Function GetSelectedModule() As ModuleRow
        Try
            If moduleGrid Is Nothing Then Return Nothing
            ' A selected row wins over the current cell's row. A bound item that is not a
            ' ModuleRow, or any grid exception, yields Nothing.
            If moduleGrid.SelectedRows.Count > 0 Then Return TryCast(moduleGrid.SelectedRows(0).DataBoundItem, ModuleRow)
            If moduleGrid.CurrentRow IsNot Nothing Then Return TryCast(moduleGrid.CurrentRow.DataBoundItem, ModuleRow)
            Return Nothing
        Catch
            Return Nothing
        End Try
    End Function

    Private Shared Function GetStatusColor(state As SolnoFen.Global.E_Access) As System.Drawing.Color
        Select Case state
            Case SolnoFen.Global.E_Access.Licensed : Return System.Drawing.Color.FromArgb(16, 137, 62)
            Case SolnoFen.Global.E_Access.Trial : Return System.Drawing.Color.FromArgb(204, 138, 0)
            Case SolnoFen.Global.E_Access.Locked : Return System.Drawing.Color.FromArgb(11, 27, 58)
            Case SolnoFen.Global.E_Access.Blocked : Return System.Drawing.Color.FromArgb(196, 43, 28)
            ' States without a case, such as Expired, get the same grey used for the empty
            ' selection.
            Case Else : Return System.Drawing.Color.FromArgb(120, 120, 120)
        End Select
    End Function

    ' Etat effectif : un trial actif (jours restants > 0) prime sur l'etat licencie.
    Friend Shared Function ResolveAccess(state As SolnoFen.Global.E_Access, trial As SolnoFen.Global.C_Trial) As SolnoFen.Global.E_Access
        ' Example: Licensed with an active trial of 5 days left gives Trial. With 0 days left, or
        ' an inactive trial, the result stays Licensed. Any state other than Licensed is returned
        ' unchanged.
        If state = SolnoFen.Global.E_Access.Licensed AndAlso trial IsNot Nothing AndAlso trial.Active AndAlso trial.DaysLeft > 0 Then
            Return SolnoFen.Global.E_Access.Trial
        End If
        Return state
    End Function

    Private Shared Function DescribeAccess(state As SolnoFen.Global.E_Access, plan As SolnoFen.Global.C_Plan, trial As SolnoFen.Global.C_Trial) As String
        Dim base As String
        Select Case state
            Case SolnoFen.Global.E_Access.Licensed : base = StringTable.Lookup(1110176709)
            Case SolnoFen.Global.E_Access.Trial : base = StringTable.Lookup(1110148354)
            Case SolnoFen.Global.E_Access.Locked : base = StringTable.Lookup(1110176762)
            Case SolnoFen.Global.E_Access.Blocked : base = StringTable.Lookup(1110176744)
            Case Else : base = StringTable.Lookup(1110174633)
        End Select
        ' Trials append the days left only when positive, e.g. 3 days gives the base text
        ' formatted with 3. Other states append the plan label unless it is blank or equals the
        ' base text ignoring case.
        If state = SolnoFen.Global.E_Access.Trial Then
            If trial IsNot Nothing AndAlso trial.DaysLeft > 0 Then
                Return String.Format(StringTable.Lookup(1110176669), base, trial.DaysLeft)
            End If
            Return base
        ElseIf plan IsNot Nothing AndAlso Not FileAndHashHelpers.IsBlank(plan.Label) AndAlso Not String.Equals(plan.Label, base, StringComparison.OrdinalIgnoreCase) Then
            Return String.Format(StringTable.Lookup(1110176641), base, plan.Label)
        End If
        Return base
    End Function

    Private Shared Function DescribeExpiry(state As SolnoFen.Global.E_Access, plan As SolnoFen.Global.C_Plan, trial As SolnoFen.Global.C_Trial) As String
        ' For a trial the end date is computed from the current UTC time plus the days left, e.g.
        ' 7 days gives now + 7 days, rather than read from the plan.
        If state = SolnoFen.Global.E_Access.Trial AndAlso trial IsNot Nothing AndAlso trial.DaysLeft > 0 Then
            Dim until_date As Date = FileAndHashHelpers.GetUtcNowSafe().AddDays(trial.DaysLeft)
            Return String.Format(StringTable.Lookup(1110176689), until_date, trial.DaysLeft)
        End If
        Dim until_p As System.Nullable(Of DateTime) = If(plan Is Nothing, CType(Nothing, System.Nullable(Of DateTime)), plan.Until)
        If until_p Is Nothing Then
            Return StringTable.Lookup(1110148190)
        End If
        ' A plan ending in year 9999 or later is shown as a fixed open-ended text rather than a
        ' date.
        If until_p.Value.Year >= 9999 Then
            Return StringTable.Lookup(1110176328)
        Else
            Return until_p.Value.ToString(StringTable.Lookup(1110178215))
        End If
    End Function

    Private Shared Function MaskLicenseKey(license_key As String) As String
        If FileAndHashHelpers.IsBlank(license_key) Then Return String.Empty
        ' Keys of up to 12 characters are shown whole. A 20-character key becomes its first 8
        ' characters followed by a fixed suffix.
        If license_key.Length <= 12 Then Return license_key
        Return license_key.Substring(0, 8) & StringTable.Lookup(1110176380)
    End Function

    ' Source canonique pour afficher/amorcer la cle actuelle du module.
    Private Shared Function PickLicenseKey(row As ModuleRow) As String
        ' The resolver is given the row so its MatchesLicenseCandidate can test candidates against
        ' it.
        Dim resolver As New CandidateResolver(Nothing)
        resolver.Row = row
        If row Is Nothing Then Return String.Empty

        Dim key_s = (If(row.LicenseKey, String.Empty)).Trim()
        Dim pinned_s = (If(row.PinnedLicenseKey, String.Empty)).Trim()

        Dim candidates = row.Candidates

        ' First choice: for a licensed row with a plan label, exactly one candidate accepted by
        ' the resolver is returned. Zero or several matches fall through to the next rules.
        If row.State = SolnoFen.Global.E_Access.Licensed AndAlso row.Plan IsNot Nothing AndAlso
           Not FileAndHashHelpers.IsBlank(row.Plan.Label) AndAlso candidates IsNot Nothing Then
            Dim plan_matching = System.Linq.Enumerable.ToList(Of SolnoFen.Global.C_LicenseCandidate)(System.Linq.Enumerable.Where(Of SolnoFen.Global.C_LicenseCandidate)(candidates, AddressOf resolver.MatchesLicenseCandidate))
            If plan_matching.Count = 1 Then
                Return plan_matching(0).Key
            End If
        End If

        ' Second choice: the pinned key, only if a candidate with that key (ignoring case) has the
        ' state text that FormatStatusText's first case maps. The candidate's own spelling of the
        ' key is returned.
        If Not FileAndHashHelpers.IsBlank(pinned_s) AndAlso candidates IsNot Nothing Then
            For Each c In candidates
                If c IsNot Nothing AndAlso Not FileAndHashHelpers.IsBlank(c.Key) AndAlso
                   String.Equals(c.Key, pinned_s, StringComparison.OrdinalIgnoreCase) AndAlso
                   String.Equals(c.State, StringTable.Lookup(1110149952), StringComparison.OrdinalIgnoreCase) Then
                    Return c.Key
                End If
            Next
        End If

        ' Third choice: the stored key, returned at once when there are no candidates, or when a
        ' candidate with the same key has that state.
        If Not FileAndHashHelpers.IsBlank(key_s) Then
            If candidates Is Nothing OrElse candidates.Count = 0 Then
                Return key_s
            End If
            For Each c In candidates
                If c IsNot Nothing AndAlso Not FileAndHashHelpers.IsBlank(c.Key) AndAlso
                   String.Equals(c.Key, key_s, StringComparison.OrdinalIgnoreCase) AndAlso
                   String.Equals(c.State, StringTable.Lookup(1110149952), StringComparison.OrdinalIgnoreCase) Then
                    Return key_s
                End If
            Next
        End If

        ' Fourth choice: the first candidate with that state. Otherwise the trimmed stored key is
        ' returned, which may be empty.
        If candidates IsNot Nothing Then
            For Each c In candidates
                If c IsNot Nothing AndAlso Not FileAndHashHelpers.IsBlank(c.Key) AndAlso
                   String.Equals(c.State, StringTable.Lookup(1110149952), StringComparison.OrdinalIgnoreCase) Then
                    Return c.Key
                End If
            Next
        End If

        Return key_s
    End Function

    Private Function GetModuleDescription(row As ModuleRow) As String
        If row Is Nothing Then Return StringTable.Lookup(1110148190)

        Dim module_info As SolnoFen.Global.C_ModuleInfo = Nothing
        ' Descriptions are tried in order: loaded module info, then fallback descriptions, then a
        ' text built from the caps, then a generic text with the module id. Blank entries are
        ' skipped at each step.
        If _moduleInfos IsNot Nothing AndAlso Not FileAndHashHelpers.IsBlank(row.ModuleId) AndAlso
           _moduleInfos.TryGetValue(row.ModuleId, module_info) AndAlso
           module_info IsNot Nothing AndAlso Not FileAndHashHelpers.IsBlank(module_info.Description) Then
            Return module_info.Description
        End If

        Dim catalog_description As String = Nothing
        If _fallbackDescriptions IsNot Nothing AndAlso Not FileAndHashHelpers.IsBlank(row.ModuleId) AndAlso
           _fallbackDescriptions.TryGetValue(row.ModuleId, catalog_description) AndAlso Not FileAndHashHelpers.IsBlank(catalog_description) Then
            Return catalog_description
        End If

        If row.Caps IsNot Nothing AndAlso row.Caps.Count > 0 Then
            Return String.Format(StringTable.Lookup(1110176373), String.Join(StringTable.Lookup(1110156872), row.Caps))
        End If

        Return String.Format(StringTable.Lookup(1110176278), row.ModuleId)
    End Function

    Private Shared Function GetReasonText(state As SolnoFen.Global.E_Access, reason As String) As String
        ' The reason is lowercased but not trimmed before matching, and two reasons give no text
        ' at all. An unknown reason falls back on the state: Locked, Blocked and Expired get a
        ' text, others none. Blocked shares its text with one reason case.
        Dim norm = If(reason, String.Empty).ToLowerInvariant()
        Dim res As String
        Select Case norm
            Case StringTable.Lookup(1110176473), StringTable.Lookup(1110176466) : res = String.Empty
            Case StringTable.Lookup(1110176454) : res = StringTable.Lookup(1110176123)
            Case StringTable.Lookup(1110176507) : res = StringTable.Lookup(1110176096)
            Case StringTable.Lookup(1110177454) : res = StringTable.Lookup(1110176009)
            Case StringTable.Lookup(1110177105) : res = StringTable.Lookup(1110176055)
            Case StringTable.Lookup(1110176485) : res = StringTable.Lookup(1110176222)
            Case StringTable.Lookup(1110177088) : res = StringTable.Lookup(1110176198)
            Case StringTable.Lookup(1110176408) : res = StringTable.Lookup(1110176236)
            Case StringTable.Lookup(1110176399) : res = StringTable.Lookup(1110176154)
            Case StringTable.Lookup(1110176447) : res = StringTable.Lookup(1110176182)
            Case StringTable.Lookup(1110176422) : res = StringTable.Lookup(1110175828)
            Case StringTable.Lookup(1110176081) : res = StringTable.Lookup(1110175852)
            Case Else
                Select Case state
                    Case SolnoFen.Global.E_Access.Locked : res = StringTable.Lookup(1110175753)
                    Case SolnoFen.Global.E_Access.Blocked : res = StringTable.Lookup(1110176009)
                    Case SolnoFen.Global.E_Access.Expired : res = StringTable.Lookup(1110175784)
                    Case Else : res = String.Empty
                End Select
        End Select
        Return res
    End Function


End Class
