' Finds standalone legacy add-ins that duplicate a SolnoFen module and, with the user's consent,
' disables them by renaming their .addin files. CollectLegacyAddIns matches Inventor's loaded
' add-ins against the client ids a module declares through I_LegacyMigrator and turns each match
' into a ButtonDescriptor row. PromptLegacyAddIn asks about one module, hands a "yes" to
' DisableLegacyHits, records the outcome in that module's C_Settings, and then runs the refresh
' callback read from _pendingAction under _syncLock. LoadButtons is a batched prompt over rows
' from several modules and writes a state file whatever the answer. Exceptions are logged or
' swallowed inside each method, so none of these members throws to its caller.
Option Strict On
Option Explicit On
Option Infer Off

Imports System.IO
Imports System.Windows.Forms
Imports SolnoFen.Engine
Imports SolnoFen.Global

Namespace Host

Partial Public Class C_Host

    '──────────────────────────────────────────────
    '  Legacy add-in enable-switch prompt.
    '
    '  A "yes" renames the legacy .addin files and marks the module accepted;
    '  a "no" keeps the module disabled and deferred by the legacy add-in.
    '  With no live legacy add-in left, a stale deferral is cleared.
    '──────────────────────────────────────────────

    Friend Sub PromptLegacyAddIn(
        ByVal as_moduleNameId As String,
        ByVal aby_module As I_Module)
        ' Every failure in this method is logged at Critical level and never reaches the caller,
        ' so a prompt problem cannot break module loading.
        Try
            Dim l_legacyHits As List(Of ButtonDescriptor) = CollectLegacyAddIns(aby_module)
            Dim l_settings As C_Settings
            ' An empty or missing list means no live legacy add-in remains, so no prompt is shown
            ' and only a stale deferral is cleaned up.
            If l_legacyHits Is Nothing OrElse l_legacyHits.Count = 0 Then
                Try
                    l_settings = M_Settings.f_get(as_moduleNameId)
                    If l_settings IsNot Nothing AndAlso l_settings.DeferredByLegacy Then
                        ' Only the deferral flag is cleared here; Enabled keeps whatever value was
                        ' stored, so an earlier decline still leaves the module disabled.
                        l_settings.DeferredByLegacy = False
                        M_Settings.s_write(as_moduleNameId, l_settings)
                    End If
                Catch
                End Try
                ' This early return also skips the toolbar refresh callback at the end of the
                ' method.
                Return
            End If

            Dim l_callback As Action
            ' Each row shows the add-in's display name, or the module name when f_isDefault holds
            ' for the display name, one bullet per line.
            Dim l_list As String = String.Join(vbCrLf, l_legacyHits.Select(
                Function(ah As ButtonDescriptor) $"  • {If(Logger.f_isDefault(ah.DisplayName), ah.ModuleName, ah.DisplayName)}"))
            Dim l_message As String = $"SolnoFen {as_moduleNameId} is held back because the legacy " &
                "standalone version is still loaded:" & vbCrLf & vbCrLf & l_list & vbCrLf & vbCrLf &
                "Switch to the SolnoFen version? The legacy .addin file(s) will be renamed (.addin → .addin.disabled) so they stop loading. You'll need to restart Inventor to see the SolnoFen module."

            ' The hidden form parents every dialog in this block and is disposed once the Using
            ' block ends, after the follow-up message box.
            Using l_owner As Form = CreateHiddenOwnerForm()
                If MessageBox.Show(l_owner, l_message, $"SolnoFen — Switch {as_moduleNameId} to SolnoFen?",
                                   MessageBoxButtons.YesNo, MessageBoxIcon.Question, MessageBoxDefaultButton.Button1) = DialogResult.Yes Then
                    ' The result counts files, not hits: two hits with one and two matching files
                    ' that all rename return 3.
                    Dim l_renamed As Integer = DisableLegacyHits(l_legacyHits, aby_module)
                    ' Partial success is enough; if one file of several is renamed, the module is
                    ' still marked accepted and the restart message is shown.
                    If l_renamed > 0 Then
                        Try
                            ' A failure to mark the session as accepted is ignored so the restart
                            ' message still appears.
                            M_LegacySession.s_markAccepted(as_moduleNameId)
                        Catch
                        End Try
                        MessageBox.Show(l_owner, $"Disabled {l_renamed} legacy .addin file(s). " &
                                        "Please restart Inventor to load the SolnoFen version.",
                                        "SolnoFen — Restart needed", MessageBoxButtons.OK, MessageBoxIcon.Information)
                    Else
                        MessageBox.Show(l_owner, "Could not disable any legacy .addin file. Check relay.log for details. The SolnoFen version stays disabled.",
                                        "SolnoFen — Migration failed", MessageBoxButtons.OK, MessageBoxIcon.Warning)
                        Try
                            ' When nothing is renamed, the module is kept disabled, but
                            ' DeferredByLegacy is left untouched on this path.
                            Dim l_failedSettings As C_Settings = M_Settings.f_get(as_moduleNameId)
                            If l_failedSettings IsNot Nothing Then
                                l_failedSettings.Enabled = False
                                M_Settings.s_write(as_moduleNameId, l_failedSettings)
                            End If
                        Catch
                        End Try
                    End If
                Else
                    Try
                        ' Declining both disables the module and sets the deferral flag, so the
                        ' prompt path above can later clear it once the legacy add-in is gone.
                        Dim l_deferredSettings As C_Settings = M_Settings.f_get(as_moduleNameId)
                        If l_deferredSettings IsNot Nothing Then
                            ' Declining sets DeferredByLegacy. That flag is cleared again once
                            ' CollectLegacyAddIns finds no live legacy add-in.
                            l_deferredSettings.Enabled = False
                            l_deferredSettings.DeferredByLegacy = True
                            M_Settings.s_write(as_moduleNameId, l_deferredSettings)
                        End If
                    Catch
                    End Try
                End If
            End Using

            '── Refresh the toolbar through the registered callback ──
            Try
                ' The callback is copied under the lock and invoked after the lock is released, so
                ' the refresh never runs while _syncLock is held.
                SyncLock _syncLock
                    l_callback = _pendingAction
                End SyncLock
                ' A missing callback is skipped, and a throwing callback is logged at Error level
                ' here instead of reaching the outer Critical handler.
                If l_callback IsNot Nothing Then l_callback.Invoke()
            Catch l_cbEx As Exception
                Logger.s_writeLog(E_Level.Error, $"C_Host.s_promptEnableSwitch[{as_moduleNameId}]: refresh callback — {l_cbEx.Message}")
            End Try
        Catch l_ex As Exception
            Logger.s_writeLog(E_Level.Critical, $"C_Host.s_promptEnableSwitch[{as_moduleNameId}]: {l_ex.Message}")
        End Try
    End Sub

    ''' <summary>
    ''' Detect the LIVE legacy add-ins for <paramref name="aby_module"/>'s
    ''' declared <c>I_LegacyMigrator.LegacyClientIds</c> and return them as rows —
    ''' no prompt, no migration. Add-ins loaded from our own bundle are skipped.
    ''' </summary>
    Friend Function CollectLegacyAddIns(
        ByVal aby_module As I_Module) As List(Of ButtonDescriptor)

        ' The list is created before any check, so every return path hands back a non-null list,
        ' possibly partial if an exception stops the loop.
        Dim l_legacyHits As New List(Of ButtonDescriptor)
        Try
            If aby_module Is Nothing OrElse
                    _inventorApplication Is Nothing Then Return l_legacyHits

            ' A module that does not implement I_LegacyMigrator has no legacy counterpart and
            ' yields no rows.
            Dim l_migrator As I_LegacyMigrator = TryCast(aby_module, I_LegacyMigrator)
            If l_migrator Is Nothing Then Return l_legacyHits

            Dim l_versions As IList(Of String) = l_migrator.LegacyClientIds
            If l_versions Is Nothing OrElse l_versions.Count = 0 Then Return l_legacyHits

            ' Declared ids are normalized with NormalizeHexDigits and compared case-insensitively,
            ' and ids for which f_isDefault holds are dropped. Installed ids get the same
            ' normalization so both sides match in one form.
            Dim l_clientIds As New HashSet(Of String)(StringComparer.OrdinalIgnoreCase)
            For Each l_rawVersion As String In l_versions
                Dim l_canon As String = NormalizeHexDigits(l_rawVersion)
                If Not Logger.f_isDefault(l_canon) Then l_clientIds.Add(l_canon)
            Next
            If l_clientIds.Count = 0 Then Return l_legacyHits

            ' Add-ins whose location lies under this root belong to the bundle itself and must not
            ' be treated as legacy.
            Dim l_bundleRoot As String = GetAddInRootFolder()
            ' Rows here carry ModuleId, while the sweep uses GetModuleId(). Later lookups by
            ' ModuleName see whichever name was stored.
            Dim l_moduleNameId As String = aby_module.ModuleId

            ' Each add-in is handled in its own Try, so one add-in that throws is skipped without
            ' ending the scan.
            For Each l_addIn As Inventor.ApplicationAddIn In _inventorApplication.ApplicationAddIns
                Try
                    Dim l_addInClientId As String = NormalizeHexDigits(l_addIn.ClientId)
                    If Logger.f_isDefault(l_addInClientId) Then Continue For
                    If Not l_clientIds.Contains(l_addInClientId) Then Continue For

                    Dim l_location As String = String.Empty
                    ' A Location that cannot be read stays empty and that add-in is skipped by the
                    ' next check.
                    Try : l_location = l_addIn.Location : Catch : End Try
                    If Logger.f_isDefault(l_location) Then Continue For
                    ' The bundle-root exclusion only applies when a root was found; otherwise
                    ' every matching location is kept.
                    If Not Logger.f_isDefault(l_bundleRoot) AndAlso
                            l_location.StartsWith(l_bundleRoot, StringComparison.OrdinalIgnoreCase) Then Continue For

                    ' Files are searched using the raw ClientId rather than the normalized form. A
                    ' match without any file to rename produces no row, because there would be
                    ' nothing to disable.
                    Dim l_addinFiles As List(Of String) = FindFilesContainingHash(l_location, l_addIn.ClientId)
                    If l_addinFiles Is Nothing OrElse l_addinFiles.Count = 0 Then Continue For

                    Dim l_displayName As String = String.Empty
                    Try : l_displayName = l_addIn.DisplayName : Catch : End Try

                    ' ModuleName is filled from the module's ModuleId, and DisplayName stays empty
                    ' if reading it failed.
                    l_legacyHits.Add(New ButtonDescriptor With {
                        .ModuleName = l_moduleNameId,
                        .ClientId = l_addIn.ClientId,
                        .Location = l_location,
                        .MatchingFiles = l_addinFiles,
                        .DisplayName = l_displayName
                    })
                Catch
                End Try
            Next
        Catch
        End Try
        Return l_legacyHits
    End Function

    ''' <summary>
    ''' Disable the legacy add-in(s) in <paramref name="ao_hits"/>: hand each
    ''' legacy location to <paramref name="aby_module"/>'s
    ''' <c>I_LegacyMigrator.MigrateLegacyState</c>, then rename every .addin file
    ''' to .addin.disabled (replacing an older .disabled copy).
    ''' Returns the number of files renamed.
    ''' </summary>
    Friend Function DisableLegacyHits(
            ByVal ao_hits As List(Of ButtonDescriptor),
            ByVal aby_module As I_Module) As Integer
        Dim l_renamed As Integer = 0
        Try
            ' A missing list disables nothing and returns 0.
            If ao_hits Is Nothing Then Return 0

            For Each l_hit As ButtonDescriptor In ao_hits
                Try
                    ' The module is the same for every hit, so each location goes to the same
                    ' migrator before that hit's files are renamed.
                    Dim l_migrator As I_LegacyMigrator = TryCast(aby_module, I_LegacyMigrator)
                    If l_migrator IsNot Nothing Then
                        Try
                            ' A migration failure is logged, but the rename below still runs for
                            ' this hit.
                            l_migrator.MigrateLegacyState(l_hit.Location)
                        Catch l_migEx As Exception
                            Logger.s_writeLog(E_Level.Error, $"C_Host.legacy[{l_hit.ModuleName}]: MigrateLegacyState — {l_migEx.Message}")
                        End Try
                    End If

                    For Each l_addinFile As String In l_hit.MatchingFiles
                        Try
                            ' For example, "Tool.addin" becomes "Tool.addin.disabled", the name
                            ' the prompts tell users to rename back to revert.
                            Dim l_disabledPath As String = l_addinFile & ".disabled"
                            ' A leftover .disabled copy is deleted first because File.Move fails
                            ' when the target exists. If the delete fails, the Move throws and is
                            ' logged as a rename failure.
                            If File.Exists(l_disabledPath) Then
                                Try
                                    File.Delete(l_disabledPath)
                                Catch
                                End Try
                            End If
                            File.Move(l_addinFile, l_disabledPath)
                            ' Only files that actually moved are counted, so the caller can tell
                            ' total failure (0) from partial success.
                            l_renamed += 1
                            Logger.s_writeLog(E_Level.Information, $"C_Host.legacy[{l_hit.ModuleName}]: renamed {l_addinFile} → .addin.disabled")
                        Catch l_renameEx As Exception
                            Logger.s_writeLog(E_Level.Error, $"C_Host.legacy[{l_hit.ModuleName}]: rename failed for {l_addinFile} — {l_renameEx.Message}")
                        End Try
                    Next
                Catch
                End Try
            Next
        Catch l_ex As Exception
            Logger.s_writeLog(E_Level.Error, $"C_Host.f_disableLegacyHits: {l_ex.Message}")
        End Try
        Return l_renamed
    End Function

    ''' <summary>
    ''' Batched "Migrate?" prompt. On yes, each hit's legacy state is handed to
    ''' its module (or recorded in the module's settings when the module is not
    ''' loaded), the .addin files are renamed, and a summary is shown. The
    ''' migration sentinel is written either way.
    ''' </summary>
    Private Sub LoadButtons(ByVal ao_hits As List(Of ButtonDescriptor))
        Try
            ' An empty batch shows no prompt and writes no state file.
            If ao_hits Is Nothing OrElse ao_hits.Count = 0 Then Return

            Dim l_list As String = String.Join(vbCrLf, ao_hits.Select(
                Function(ah As ButtonDescriptor) $"  • {If(Logger.f_isDefault(ah.DisplayName), ah.ModuleName, ah.DisplayName)}"))
            Dim l_message As String = $"SolnoFen has detected {ao_hits.Count} legacy DormeDex add-in(s) " &
                "on this machine that have been replaced by SolnoFen modules:" & vbCrLf & vbCrLf & l_list & vbCrLf & vbCrLf &
                "Migrating disables the legacy .addin files (renamed to .addin.disabled) so the SolnoFen versions take over on the next Inventor restart. Your old add-in folders and their settings are left untouched — you can revert by renaming the .addin.disabled file back." &
                vbCrLf & vbCrLf & "Migrate now?"

            ' The owner form is disposed in the Finally block, so it is released on the decline
            ' path, on success and when an exception occurs.
            Dim l_owner As Form = CreateHiddenOwnerForm()
            Try
                If MessageBox.Show(l_owner, l_message, "SolnoFen — Migrate legacy add-ins?",
                                   MessageBoxButtons.YesNo, MessageBoxIcon.Question, MessageBoxDefaultButton.Button1) <> DialogResult.Yes Then
                    ' A decline still writes the state file with the reason, and no settings are
                    ' changed.
                    WriteStateFile($"user declined migration of {ao_hits.Count} legacy add-in(s)")
                    Logger.s_writeLog(E_Level.Information, $"C_Host.legacy: user declined migration ({ao_hits.Count} hit(s)) — sentinel written")
                    Return
                End If

                Dim l_migrated As Integer = 0
                Dim l_failures As New List(Of String)()
                For Each l_hit As ButtonDescriptor In ao_hits
                    Try
                        ' Each hit is resolved to its own module by ModuleName, unlike
                        ' DisableLegacyHits, which uses one module for all hits.
                        Dim l_migrator As I_LegacyMigrator = TryCast(FindModule(l_hit.ModuleName), I_LegacyMigrator)
                        If l_migrator IsNot Nothing Then
                            Logger.s_writeLog(E_Level.Information, $"C_Host.legacy[{l_hit.ModuleName}]: invoking I_LegacyMigrator.MigrateLegacyState({l_hit.Location})")
                            l_migrator.MigrateLegacyState(l_hit.Location)
                        Else
                            '  Module not loaded yet — record the legacy source for its first load.
                            Try
                                ' When the module is not loaded, the legacy location is stored in
                                ' its settings, and a fresh C_Settings is created if none exists
                                ' yet.
                                Dim l_settings As C_Settings = M_Settings.f_get(l_hit.ModuleName)
                                If l_settings Is Nothing Then
                                    l_settings = New C_Settings()
                                End If
                                l_settings.PendingLegacyConfigSource = l_hit.Location
                                M_Settings.s_write(l_hit.ModuleName, l_settings)
                            Catch l_recordEx As Exception
                                Logger.s_writeLog(E_Level.Error, $"C_Host.legacy[{l_hit.ModuleName}]: record pre-load legacy source — {l_recordEx.Message}")
                            End Try
                        End If
                    Catch l_migEx As Exception
                        ' A migrator failure is logged and the file renames for this hit still
                        ' proceed.
                        Logger.s_writeLog(E_Level.Error, $"C_Host.legacy[{l_hit.ModuleName}]: MigrateLegacyState threw — {l_migEx.Message}")
                    End Try

                    ' A hit counts as migrated if any file is renamed, so a hit with one renamed
                    ' and one failed file adds 1 to l_migrated and also gets a failure entry.
                    Dim l_renamedAny As Boolean = False
                    Dim l_hitErrors As New List(Of String)()
                    For Each l_addinFile As String In l_hit.MatchingFiles
                        Try
                            Dim l_disabledPath As String = l_addinFile & ".disabled"
                            If File.Exists(l_disabledPath) Then
                                Try
                                    File.Delete(l_disabledPath)
                                Catch
                                End Try
                            End If
                            File.Move(l_addinFile, l_disabledPath)
                            l_renamedAny = True
                            Logger.s_writeLog(E_Level.Information, $"C_Host.legacy[{l_hit.ModuleName}]: renamed {l_addinFile} → .addin.disabled")
                        Catch l_renameEx As Exception
                            l_hitErrors.Add($"{l_addinFile} ({l_renameEx.Message})")
                            Logger.s_writeLog(E_Level.Error, $"C_Host.legacy[{l_hit.ModuleName}]: rename failed for {l_addinFile} — {l_renameEx.Message}")
                        End Try
                    Next
                    If l_renamedAny Then
                        l_migrated += 1
                    End If
                    If l_hitErrors.Count > 0 Then
                        ' Failure lines use the display name with the module-name fallback and
                        ' join all errors for the hit with semicolons.
                        l_failures.Add($"{If(Logger.f_isDefault(l_hit.DisplayName), l_hit.ModuleName, l_hit.DisplayName)}: " &
                                       String.Join("; ", l_hitErrors))
                    End If
                Next

                ' The state file is written after the loop whatever the failure count; for
                ' example, 1 of 2 hits gives "migrated 1/2 legacy add-in(s)".
                WriteStateFile($"migrated {l_migrated}/{ao_hits.Count} legacy add-in(s)")

                Dim l_summary As String
                ' The short summary is used only when no file rename failed; otherwise the failed
                ' files are listed per hit.
                If l_failures.Count = 0 Then
                    l_summary = $"Migrated {l_migrated} legacy add-in(s). " &
                        "Please restart Inventor to load the SolnoFen versions."
                Else
                    l_summary = $"Migrated {l_migrated} of {ao_hits.Count} legacy add-in(s)." &
                        vbCrLf & vbCrLf & "Could not migrate:" & vbCrLf &
                        String.Join(vbCrLf, l_failures.Select(Function(af As String) "  • " & af)) &
                        vbCrLf & vbCrLf & "Restart Inventor to load the migrated SolnoFen versions; the failures above can be re-tried by renaming the legacy .addin file manually."
                End If
                ' The summary uses the Information icon even when some renames failed.
                MessageBox.Show(l_owner, l_summary, "SolnoFen — Migration complete", MessageBoxButtons.OK, MessageBoxIcon.Information)
            Finally
                Try
                    ' Dispose errors are swallowed so the Finally block cannot replace an
                    ' exception already being handled.
                    l_owner?.Dispose()
                Catch
                End Try
            End Try
        Catch l_ex As Exception
            ' Anything not caught per hit, such as a prompt failure, is logged at Critical level
            ' and the method returns without throwing.
            Logger.s_writeLog(E_Level.Critical, $"C_Host.s_promptAndApplyMigration: {l_ex.Message}")
        End Try
    End Sub

End Class

End Namespace
