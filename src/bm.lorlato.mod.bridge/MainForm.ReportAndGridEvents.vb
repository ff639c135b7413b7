' Writes a per-module status report, opens a file's folder, finds and copies module folders, saves
' on close and handles module grid events for the main form. WriteModuleReport merges module ids
' from settings with ids from an access map it gets from the broker, then writes one block per id.
' OpenPath first tries TryActivateFolderWindow, which walks a late-bound COM window collection
' looking for one showing the target directory, and only starts a process if none matches.
' ResolveModuleSource, ContainsModuleFolder and both copy methods all look for the same marker
' file name. On close, CommitGridEdits must run before HasUnsavedChanges, because it pushes
' pending combo-box values into the bound ModuleRow objects that the check compares against their
' Was* baselines.
#Region "Imports"

Imports System.ComponentModel
Imports System.IO
Imports System.Reflection
Imports SolnoFen.Global
Imports SolnoFen.Engine

#End Region

Partial Friend NotInheritable Class MainForm
	Inherits Form

#Region "Private Fields"

#End Region

#Region "Dump Export"

	''' <summary>
	''' Writes a header with the current UTC time, then one block per module id in sorted order,
	''' each followed by a blank line.
	''' </summary>
	Private Shared Sub WriteModuleReport(ByVal as_SW As StreamWriter, ByVal ay_Bro As I_Broker)
		as_SW.WriteLine(StringTable.GetString(1110174470))
		as_SW.WriteLine(String.Format(StringTable.GetString(1110174665), DateTime.UtcNow))
		as_SW.WriteLine()

		Dim ld_All As Dictionary(Of String, C_Access) = Nothing
		' Any failure here, or a missing or differently typed broker entry, leaves ld_All as
		' Nothing, and the report still lists the ids from settings with the default state.
		Try
			If ay_Bro IsNot Nothing Then
				' TryCast only succeeds for this exact delegate type, so any other delegate shape
				' gives Nothing.
				Dim fn_GetAll As Func(Of Dictionary(Of String, C_Access)) = TryCast(ay_Bro.Resolve(StringTable.GetString(1110174622)), Func(Of Dictionary(Of String, C_Access)))
				If fn_GetAll IsNot Nothing Then
					ld_All = fn_GetAll()
				End If
			End If
		Catch
		End Try

		' The case-insensitive sorted set removes duplicates across both sources, e.g. "Abc" from
		' settings and "abc" from the map give one entry, "Abc", the first one added.
		Dim ls_Ids As New SortedSet(Of String)(StringComparer.OrdinalIgnoreCase)

		For Each ls_Id In M_Settings.f_moduleIds()
			' One settings id is skipped here, but ids from the access map are added below without
			' this filter, so it can still appear if the map holds it.
			If Not String.Equals(ls_Id, StringTable.GetString(1110159192), StringComparison.OrdinalIgnoreCase) Then
				ls_Ids.Add(ls_Id)
			End If
		Next

		If ld_All IsNot Nothing Then
			For Each li_D In ld_All
				ls_Ids.Add(li_D.Key)
			Next
		End If

		' With no ids from either source, a single placeholder line is written in place of any
		' blocks.
		If ls_Ids.Count = 0 Then
			as_SW.WriteLine(StringTable.GetString(1110174596))
			Exit Sub
		End If

		For Each ls_Id In ls_Ids
			Dim lio_S As C_Settings = M_Settings.f_get(ls_Id)
			' A Nothing key becomes an empty string, and surrounding whitespace is trimmed before
			' the blank test below.
			Dim ls_Key As String = (If(lio_S.LicenseKey, String.Empty)).Trim()
			Dim ls_State As String = StringTable.GetString(1110174633)
			Dim ls_Sku As String = String.Empty
			Dim li_Days As Integer = 0
			Dim liv_Access As C_Access = Nothing
			' Ids missing from the map, or mapped to Nothing, keep the default state, an empty SKU
			' and zero days.
			If ld_All IsNot Nothing AndAlso ld_All.TryGetValue(ls_Id, liv_Access) AndAlso liv_Access IsNot Nothing Then
				ls_State = liv_Access.State.ToString()
				ls_Sku = If(liv_Access.Plan?.Label, String.Empty)
				' A missing Trial gives 0, so the days line below is written only for a positive
				' count.
				li_Days = If(liv_Access.Trial?.DaysLeft, 0)
			End If

			as_SW.WriteLine(String.Format(StringTable.GetString(1110174296), ls_Id))
			as_SW.WriteLine(String.Format(StringTable.GetString(1110174281), ls_State))
			If Not FileAndHashHelpers.IsBlank(ls_Sku) Then
				as_SW.WriteLine(String.Format(StringTable.GetString(1110174322), ls_Sku))
			End If

			If li_Days > 0 Then
				as_SW.WriteLine(String.Format(StringTable.GetString(1110174235), li_Days))
			End If

			' A blank key is printed as a placeholder string; otherwise the trimmed key is
			' printed.
			as_SW.WriteLine(String.Format(StringTable.GetString(1110174256), If(FileAndHashHelpers.IsBlank(ls_Key), StringTable.GetString(1110174425), ls_Key)))
			as_SW.WriteLine(String.Format(StringTable.GetString(1110174414), lio_S.AutoSignIn))
			as_SW.WriteLine(String.Format(StringTable.GetString(1110174455), lio_S.Enabled))
			as_SW.WriteLine()
		Next

	End Sub

	''' <summary>
	''' Uses the file's directory, not the file, to find an open window, e.g. "C:\a\b.txt" gives
	''' "C:\a"; a root like "C:\" has no directory and returns without doing anything. Errors are
	''' logged, not thrown.
	''' </summary>
	Private Shared Sub OpenPath(ByVal as_Path As String)

		Try
			If FileAndHashHelpers.IsBlank(as_Path) Then Exit Sub

			Dim ls_Dir As String = Path.GetDirectoryName(as_Path)
			If FileAndHashHelpers.IsBlank(ls_Dir) Then Exit Sub

			If TryActivateFolderWindow(ls_Dir) Then
				Exit Sub
			End If

			' Fallback when no matching window was activated: starts a shell-executed process with
			' an argument built from the full file path.
			Dim psi As New ProcessStartInfo(StringTable.GetString(1110174360), String.Format(StringTable.GetString(1110174347), as_Path)) With {.UseShellExecute = True}
			Process.Start(psi)
		Catch ex As Exception
			FileAndHashHelpers.WriteLogEntry(E_Level.Error, String.Format(StringTable.GetString(1110174391), ex.Message))
		End Try

	End Sub

	''' <summary>
	''' Creates a COM object from a ProgID, calls a method that returns a collection, reads its
	''' count and fetches each item by index. It returns True only after finding an item whose
	''' location matches as_Dir and has a non-zero window handle, and any outer failure returns
	''' False.
	''' </summary>
	Private Shared Function TryActivateFolderWindow(ByVal as_Dir As String) As Boolean

		Try
			Dim lo_Ty As Type = Type.GetTypeFromProgID(StringTable.GetString(1110174016))
			If lo_Ty Is Nothing Then Return False

			Dim lo_Inv As Object = Activator.CreateInstance(lo_Ty)
			If lo_Inv Is Nothing Then Return False

			Dim lo_Apps As Object = lo_Ty.InvokeMember(StringTable.GetString(1110174056), BindingFlags.InvokeMethod, Nothing, lo_Inv, Nothing)
			If lo_Apps Is Nothing Then Return False

			Dim lo_Count As Object = lo_Apps.GetType().InvokeMember(StringTable.GetString(1110173982), BindingFlags.GetProperty, Nothing, lo_Apps, Nothing)
			' A Nothing count is treated as 0, which returns False.
			Dim li_Count As Integer = If(lo_Count Is Nothing, 0, CInt(lo_Count))
			If li_Count <= 0 Then Return False

			' Trailing separators are trimmed on both sides, so "C:\a\" and "C:\a" compare equal.
			Dim ls_TargetDir As String = Path.GetFullPath(as_Dir).TrimEnd(Path.DirectorySeparatorChar)

			For li_I As Integer = 0 To li_Count - 1
				' A failure on one item skips only that item.
				Try
					Dim lo_DocsApp As Object = lo_Apps.GetType().InvokeMember(StringTable.GetString(1110173970), BindingFlags.InvokeMethod, Nothing, lo_Apps, New Object() {li_I})
					If lo_DocsApp Is Nothing Then Continue For

					Dim lo_Ty2 As Type = lo_DocsApp.GetType()
					Dim ls_Full As String = TryCast(lo_Ty2.InvokeMember(StringTable.GetString(1110173957), BindingFlags.GetProperty, Nothing, lo_DocsApp, Nothing), String)
					If FileAndHashHelpers.IsBlank(ls_Full) Then Continue For

					Dim ls_DocPath As String = Nothing
					Try
						ls_DocPath = New Uri(ls_Full).LocalPath
					Catch
						Continue For
					End Try

					If FileAndHashHelpers.IsBlank(ls_DocPath) Then Continue For

					' The item's own path, not its parent, is compared with the target directory,
					' ignoring case.
					Dim ls_DocDir As String = Path.GetFullPath(ls_DocPath).TrimEnd(Path.DirectorySeparatorChar)
					If Not String.Equals(ls_DocDir, ls_TargetDir, StringComparison.OrdinalIgnoreCase) Then Continue For

					Dim lv_Wnd As Object = lo_Ty2.InvokeMember(StringTable.GetString(1110174007), BindingFlags.GetProperty, Nothing, lo_DocsApp, Nothing)
					' A Nothing handle converts to 0, so that item is not activated and the loop
					' continues.
					Dim ln_Wnd As New IntPtr(CLng(lv_Wnd))
					If ln_Wnd <> IntPtr.Zero Then
						RestoreAndActivateWindow(ln_Wnd)
						Return True
					End If
				Catch
				End Try
			Next

			Return False
		Catch
			Return False
		End Try

	End Function

	''' <summary>
	''' Both calls are inside one swallowed Try, so TryActivateFolderWindow still returns True even
	''' if activation failed.
	''' </summary>
	Private Shared Sub RestoreAndActivateWindow(ByVal an_Wnd As IntPtr)

		Try
			' Restore the window if minimized and bring it to the front.
			ShowWindow(an_Wnd, 9)
			SetForegroundWindow(an_Wnd)
		Catch
		End Try

	End Sub

	''' <summary>
	''' Returns a (kind, path) pair, and the first matching rule wins: the marker file directly in
	''' as_LibPath; a marker in one of its subfolders; or a marker in a subfolder of one fixed
	''' wrapper folder, in which case the wrapper path is returned. If none match, or the path is
	''' blank or missing, both values are empty.
	''' </summary>
	Private Shared Function ResolveModuleSource(ByVal as_LibPath As String) As (String, String)
		If FileAndHashHelpers.IsBlank(as_LibPath) OrElse Not QuaneRia.oGF.f_Directory_exists(as_LibPath) Then
			Return (String.Empty, String.Empty)
		End If

		If QuaneRia.oGF.f_File_exists(Path.Combine(as_LibPath, StringTable.GetString(1110173994))) Then
			Return (StringTable.GetString(1110152692), as_LibPath)
		End If

		If ContainsModuleFolder(as_LibPath) Then
			Return (StringTable.GetString(1110152370), as_LibPath)
		End If

		Dim ls_wrapper As String = Path.Combine(as_LibPath, StringTable.GetString(1110153444))
		If QuaneRia.oGF.f_Directory_exists(ls_wrapper) Then
			If ContainsModuleFolder(ls_wrapper) Then
				Return (StringTable.GetString(1110152370), ls_wrapper)
			End If
		End If

		Return (String.Empty, String.Empty)
	End Function

	''' <summary>
	''' Checks only the immediate subfolders, one level deep, and any I/O error gives False.
	''' </summary>
	Private Shared Function ContainsModuleFolder(ByVal as_StandardPath As String) As Boolean
		Try
			For Each ls_Dir In Directory.GetDirectories(as_StandardPath)
				If QuaneRia.oGF.f_File_exists(Path.Combine(ls_Dir, StringTable.GetString(1110173994))) Then
					Return True
				End If
			Next
		Catch
		End Try
		Return False
	End Function

	Private Shared Function CopyModuleFolder(ByVal as_Path As String, ByVal as_Dir As String) As Integer
		' Copies a single folder that holds the marker file into the target directory.
		' Returns 1 if it is found and copied, 0 otherwise.
		If FileAndHashHelpers.IsBlank(as_Path) OrElse Not QuaneRia.oGF.f_Directory_exists(as_Path) Then Return 0
		' The folder itself must hold the marker file, unlike CopyModuleFolders, which checks its
		' subfolders.
		Dim ls_vbp As String = Path.Combine(as_Path, StringTable.GetString(1110173994))
		If Not QuaneRia.oGF.f_File_exists(ls_vbp) Then Return 0

		' The target folder name is the last path segment after trimming separators, e.g.
		' "D:\src\Mod1\" gives "Mod1", copied to as_Dir\Mod1; a path with no last segment returns
		' 0.
		Dim ls_folderName As String = Path.GetFileName(as_Path.TrimEnd(Path.DirectorySeparatorChar, Path.AltDirectorySeparatorChar))
		If FileAndHashHelpers.IsBlank(ls_folderName) Then Return 0

		' Existing files at the target are overwritten.
		FileAndHashHelpers.CopyDirectory(as_Path, Path.Combine(as_Dir, ls_folderName), True)
		Return 1
	End Function

	''' <summary>
	''' Each copied subfolder keeps its own name under as_Dir, and subfolders without the marker are
	''' skipped. Errors from listing directories are not caught here.
	''' </summary>
	Private Shared Function CopyModuleFolders(ByVal as_Path As String, ByVal as_Dir As String) As Integer
		' Copies each subfolder that contains the marker file into the target directory.
		' Returns the count of successfully copied folders.
		Dim li_Copied As Integer = 0
		If FileAndHashHelpers.IsBlank(as_Path) OrElse Not QuaneRia.oGF.f_Directory_exists(as_Path) Then Return 0
		If FileAndHashHelpers.IsBlank(as_Dir) Then Return 0
		' Creates the target directory before copying; this makes no change if it already exists.
		Directory.CreateDirectory(as_Dir)
		For Each ls_vaultDir In Directory.GetDirectories(as_Path)
			Dim ls_vaultName As String = Path.GetFileName(ls_vaultDir)
			If Not String.IsNullOrEmpty(ls_vaultName) Then
				Dim ls_vbpSrc As String = Path.Combine(ls_vaultDir, StringTable.GetString(1110173994))
				If QuaneRia.oGF.f_File_exists(ls_vbpSrc) Then
					FileAndHashHelpers.CopyDirectory(ls_vaultDir, Path.Combine(as_Dir, ls_vaultName), True)
					li_Copied += 1
				End If
			End If
		Next
		Return li_Copied
	End Function

#End Region

#Region "Commit On Close"

	''' <summary>
	''' Commits any in-progress cell edit, then copies each row's non-blank version cell value into
	''' its ModuleRow.Version and logs the cell, current and saved values for every row. Returns
	''' early if the grid is gone or the version column is missing.
	''' </summary>
	Private Sub CommitGridEdits()
		Try
			If moduleGrid Is Nothing OrElse moduleGrid.IsDisposed Then Exit Sub
			If moduleGrid.IsCurrentCellInEditMode Then
				moduleGrid.CommitEdit(DataGridViewDataErrorContexts.Commit)
			End If
			moduleGrid.EndEdit()

			If Not moduleGrid.Columns.Contains(StringTable.GetString(1110161910)) Then Exit Sub
			Dim li_VersionCol As Integer = moduleGrid.Columns(StringTable.GetString(1110161910)).Index

			For li_Row As Integer = 0 To moduleGrid.Rows.Count - 1
				Dim lor_Mod As ModuleRow = TryCast(moduleGrid.Rows(li_Row).DataBoundItem, ModuleRow)
				Dim loc_Ver As DataGridViewComboBoxCell = TryCast(moduleGrid.Rows(li_Row).Cells(li_VersionCol), DataGridViewComboBoxCell)
				If lor_Mod Is Nothing OrElse loc_Ver Is Nothing Then Continue For

				' Non-string cell values become Nothing; they are logged as a placeholder and
				' never written to the row.
				Dim ls_Ver As String = TryCast(loc_Ver.Value, String)
				FileAndHashHelpers.WriteLogEntry(E_Level.Info, String.Format(StringTable.GetString(1110174166), li_Row) _
					& String.Format(StringTable.GetString(1110174110), lor_Mod.ModuleId, If(ls_Ver, StringTable.GetString(1110174140))) _
					& String.Format(StringTable.GetString(1110174129), If(lor_Mod.Version, StringTable.GetString(1110174140))) _
					& String.Format(StringTable.GetString(1110173784), If(lor_Mod.WasVersion, StringTable.GetString(1110174140))))

				If Not FileAndHashHelpers.IsBlank(ls_Ver) Then
					lor_Mod.Version = ls_Ver
				End If
			Next
		Catch ex As Exception
			FileAndHashHelpers.WriteLogEntry(E_Level.Error, String.Format(StringTable.GetString(1110173761), ex.Message))
		End Try
	End Sub

	''' <summary>
	''' Yes saves, and No closes without saving. Cancel, or dismissing the dialog, cancels the close
	''' and returns before the timer is released and before the base handler runs. An exception
	''' while checking or saving is logged and the close continues.
	''' </summary>
	Protected Overrides Sub OnFormClosing(ByVal as_Evt As FormClosingEventArgs)
		Try
			CommitGridEdits()

			If HasUnsavedChanges() Then
				Select Case MessageBox.Show(Me, StringTable.GetString(1110173711), StringTable.GetString(1110173896), MessageBoxButtons.YesNoCancel, MessageBoxIcon.Question, MessageBoxDefaultButton.Button1)
					Case DialogResult.No
						' Do not save
					Case DialogResult.Yes
						SaveChanges(False)
					Case Else
						as_Evt.Cancel = True
						Exit Sub
				End Select

			End If
		Catch ex As Exception
			FileAndHashHelpers.WriteLogEntry(E_Level.Error, String.Format(StringTable.GetString(1110173843), ex.Message))
		End Try
		' Stopping and disposing the refresh timer ends its ticks once the form is closing, and
		' setting it to Nothing keeps a later close from disposing it twice.
		Try
			If _refreshTimer IsNot Nothing Then
				_refreshTimer.Stop()
				_refreshTimer.Dispose()
				_refreshTimer = Nothing
			End If
		Catch
			' If we weren't able to detach fine. Not the end of the world.
		End Try
		' The base handler runs last, so Closing event subscribers see the final Cancel value.
		MyBase.OnFormClosing(as_Evt)
	End Sub

	''' <summary>
	''' Returns True at the first differing field of any row. The key is trimmed and compared
	''' case-sensitively with WasKey, so "ABC " against "ABC" counts as unchanged but "ABC" against
	''' "abc" counts as a change. On an exception it logs and returns False, so closing proceeds
	''' without a prompt.
	''' </summary>
	Private Function HasUnsavedChanges() As Boolean
		Try
			' Check for changes between the in-memory state and the saved baseline.
			If _moduleRows Is Nothing Then Return False
			For Each lor_m In _moduleRows
				If lor_m.Enabled <> lor_m.WasEnabled Then Return True
				If lor_m.AutoUpdate <> lor_m.WasAutoUpdate Then Return True
				If lor_m.AutoSignIn <> lor_m.WasAutoSignIn Then Return True
				If lor_m.ForceVersion <> lor_m.WasForceVersion Then Return True

				Dim lsGridKey As String = (If(lor_m.LicenseKey, String.Empty)).Trim()
				If Not String.Equals(lsGridKey, lor_m.WasKey, StringComparison.Ordinal) Then Return True

				Dim lsGridVersion As String = (If(lor_m.Version, String.Empty)).Trim()
				Dim lsSavedVersion As String = If(lor_m.WasVersion, String.Empty)
				If Not String.Equals(lsGridVersion, lsSavedVersion, StringComparison.Ordinal) Then Return True
			Next
		Catch ex As Exception
			FileAndHashHelpers.WriteLogEntry(E_Level.Error, String.Format(StringTable.GetString(1110173863), ex.Message))
		End Try
		Return False
	End Function

#End Region

#Region "Event Handlers"

	Private Sub HandleLegacyCellClick(ByVal as_Obj As Object, ByVal ay_Evt As DataGridViewCellMouseEventArgs)
		Try
			' Clicking the link cell of a row deferred by the legacy session starts manual activation.
			If ay_Evt Is Nothing OrElse ay_Evt.RowIndex < 0 OrElse ay_Evt.ColumnIndex < 0 Then Exit Sub
			Dim loc_Cm As DataGridViewColumn = moduleGrid.Columns(ay_Evt.ColumnIndex)
			' Only clicks in the link column matter here; header clicks have negative indexes and
			' were rejected above.
			If loc_Cm Is Nothing OrElse Not String.Equals(loc_Cm.Name, StringTable.GetString(1110173553), StringComparison.OrdinalIgnoreCase) Then Exit Sub

			Dim lor_Mod As ModuleRow = TryCast(moduleGrid.Rows(ay_Evt.RowIndex).DataBoundItem, ModuleRow)
			If lor_Mod Is Nothing Then Exit Sub
			If Not lor_Mod.DeferredByLegacy Then Exit Sub

			' An already accepted module only gets an information message; the activation callback
			' is not run again.
			If M_LegacySession.f_isAccepted(lor_Mod.ModuleId) Then
				MessageBox.Show(Me, String.Format(Localization.Translate(StringTable.GetString(1110159192), StringTable.GetString(1110173543), StringTable.GetString(1110173500)), lor_Mod.ModuleId.Replace(StringTable.GetString(1110173234), String.Empty)), Localization.Translate(StringTable.GetString(1110159192), StringTable.GetString(1110173218), StringTable.GetString(1110173432)), MessageBoxButtons.OK, MessageBoxIcon.Information)
				Exit Sub
			End If

			Try
				' With no broker, or no matching Action(Of String, Boolean) registered, lo_Cb is
				' Nothing and the user gets a message in place of activation.
				Dim lo_Cb As Action(Of String, Boolean) = TryCast(_broker?.Resolve(StringTable.GetString(1110173313)), Action(Of String, Boolean))
				If lo_Cb IsNot Nothing Then
					lo_Cb(lor_Mod.ModuleId, True)
				Else
					MessageBox.Show(Me, String.Format(Localization.Translate(StringTable.GetString(1110159192), StringTable.GetString(1110173351), StringTable.GetString(1110173044)), lor_Mod.ModuleId.Replace(StringTable.GetString(1110173234), String.Empty)), Localization.Translate(StringTable.GetString(1110159192), StringTable.GetString(1110173121), StringTable.GetString(1110173079)), MessageBoxButtons.OK, MessageBoxIcon.Information)
				End If
			Catch ex As Exception
				FileAndHashHelpers.WriteLogEntry(E_Level.Error, String.Format(StringTable.GetString(1110172760), lor_Mod.ModuleId, ex.Message))
			End Try
		Catch ex As Exception
			FileAndHashHelpers.WriteLogEntry(E_Level.Error, String.Format(StringTable.GetString(1110172699), ex.Message))
		End Try
	End Sub

	''' <summary>
	''' Committing as soon as the cell is dirty makes checkbox and combo-box changes raise
	''' CellValueChanged at once, not only after the cell loses focus.
	''' </summary>
	Private Sub HandleCurrentCellDirty(ByVal as_Obj As Object, ByVal ay_Evt As EventArgs)
		Try
			If moduleGrid.IsCurrentCellDirty Then
				moduleGrid.CommitEdit(DataGridViewDataErrorContexts.Commit)
			End If
		Catch ex As Exception
			FileAndHashHelpers.WriteLogEntry(E_Level.Warning, String.Format(StringTable.GetString(1110172708), ex.Message))
		End Try
	End Sub

	''' <summary>
	''' Skips header rows and any change made while _isRefreshing is set. The steps run in order:
	''' row state, version sync to the bound row, status text, repaints, then RefreshDetails last so
	''' it sees the updated Version.
	''' </summary>
	Private Sub HandleCellValueChanged(ByVal as_Obj As Object, ByVal ay_Evt As DataGridViewCellEventArgs)
		Try
			If ay_Evt.RowIndex < 0 Then Exit Sub
			If _isRefreshing Then Exit Sub

			' Refresh the row's editable state when the controlling column changes.
			If ay_Evt.ColumnIndex >= 0 _
				AndAlso moduleGrid.Columns(ay_Evt.ColumnIndex).Name = StringTable.GetString(1110172912) Then
				RefreshRowState(ay_Evt.RowIndex)
			End If

			' If the version cell changed (ComboBox), sync the bound ModuleRow immediately.
			If ay_Evt.ColumnIndex >= 0 _
				AndAlso moduleGrid.Columns(ay_Evt.ColumnIndex).Name = StringTable.GetString(1110161910) Then

				Dim lor_Mod As ModuleRow = TryCast(moduleGrid.Rows(ay_Evt.RowIndex).DataBoundItem, ModuleRow)
				Dim loc_Ver As DataGridViewComboBoxCell = TryCast(moduleGrid.Rows(ay_Evt.RowIndex).Cells(ay_Evt.ColumnIndex), DataGridViewComboBoxCell)
				If lor_Mod IsNot Nothing AndAlso loc_Ver IsNot Nothing Then
					Dim ls_Ver As String = TryCast(loc_Ver.Value, String)
					If Not FileAndHashHelpers.IsBlank(ls_Ver) Then lor_Mod.Version = ls_Ver
				End If
			End If

			progressLabel.Text = StringTable.GetString(1110172899)

			' Repaint the link cell.
			Try
				If ay_Evt.ColumnIndex >= 0 AndAlso String.Equals(moduleGrid.Columns(ay_Evt.ColumnIndex).Name, StringTable.GetString(1110173553), StringComparison.OrdinalIgnoreCase) Then
					moduleGrid.InvalidateCell(ay_Evt.ColumnIndex, ay_Evt.RowIndex)
				End If
			Catch
			End Try

			' Repaint the whole row when this column changes.
			Try
				If ay_Evt.ColumnIndex >= 0 AndAlso String.Equals(moduleGrid.Columns(ay_Evt.ColumnIndex).Name, StringTable.GetString(1110172490), StringComparison.OrdinalIgnoreCase) Then
					moduleGrid.InvalidateRow(ay_Evt.RowIndex)
				End If
			Catch
			End Try

			RefreshDetails()
		Catch ex As Exception
			FileAndHashHelpers.WriteLogEntry(E_Level.Warning, String.Format(StringTable.GetString(1110172537), ex.Message))
		End Try
	End Sub

	''' <summary>
	''' The version cell is read-only and grey unless ForceVersion is set, and the force checkbox
	''' gets a shaded background and tooltip while it is set. Color.Empty returns each style to the
	''' inherited value, and out-of-range rows are ignored.
	''' </summary>
	Private Sub RefreshRowState(ByVal ai_Row As Integer)
		Try
			' Apply the version cell's editable state and styling for the given row.
			If ai_Row < 0 OrElse ai_Row >= moduleGrid.Rows.Count Then Exit Sub

			Dim lor_Mod As ModuleRow = TryCast(moduleGrid.Rows(ai_Row).DataBoundItem, ModuleRow)
			If lor_Mod Is Nothing Then Exit Sub

			Dim loc_Ver As DataGridViewComboBoxCell = TryCast(moduleGrid.Rows(ai_Row).Cells(StringTable.GetString(1110161910)), DataGridViewComboBoxCell)
			If loc_Ver IsNot Nothing Then
				loc_Ver.ReadOnly = Not lor_Mod.ForceVersion
				If loc_Ver.ReadOnly Then
					loc_Ver.Style.ForeColor = Color.FromArgb(120, 120, 120)
				Else
					loc_Ver.Style.ForeColor = Color.Empty
				End If
			End If

			' Keep the checkbox appearance consistent with the editable state
			Dim loc_Force As DataGridViewCheckBoxCell = TryCast(moduleGrid.Rows(ai_Row).Cells(StringTable.GetString(1110172420)), DataGridViewCheckBoxCell)
			If loc_Force IsNot Nothing Then
				If lor_Mod.ForceVersion Then
					loc_Force.Style.BackColor = Color.FromArgb(240, 240, 240)
					loc_Force.Style.SelectionBackColor = Color.FromArgb(&HDC, &HDC, &HDC)
					loc_Force.ToolTipText = StringTable.GetString(1110172469)
				Else
					loc_Force.Style.BackColor = Color.Empty
					loc_Force.Style.SelectionBackColor = Color.Empty
					loc_Force.ToolTipText = String.Empty
				End If
			End If
		Catch ex As Exception
			FileAndHashHelpers.WriteLogEntry(E_Level.Error, String.Format(StringTable.GetString(1110172602), ex.Message))
		End Try
	End Sub

	''' <summary>
	''' _deviceId stays empty when the id is blank or reading it fails. searchBox shows the id or
	''' one of two placeholder strings, one for a blank id and another for an exception.
	''' </summary>
	Private Sub ShowDeviceId()
		Try
			Dim ls_Id As String = New C_Device().f_id()
			_deviceId = If(FileAndHashHelpers.IsBlank(ls_Id), String.Empty, ls_Id)
			searchBox.Text = If(FileAndHashHelpers.IsBlank(ls_Id), StringTable.GetString(1110172225), ls_Id)
		Catch ex As Exception
			_deviceId = String.Empty
			searchBox.Text = StringTable.GetString(1110172269)
			FileAndHashHelpers.WriteLogEntry(E_Level.Warning, String.Format(StringTable.GetString(1110172259), ex.Message))
		End Try
	End Sub

#End Region

End Class
