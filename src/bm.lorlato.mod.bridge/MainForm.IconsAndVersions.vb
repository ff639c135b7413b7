' Supplies the main form's module grid with module icons, version choices and custom cell drawing.
' LoadImageResource and LoadAssemblyByName first try an already-loaded assembly whose simple name
' matches the project. If that fails, they search the project folder under
' LorlatoLib.f_modulesRoot(), through the cc_FoldName and then cc_FoldNameLeg build folders,
' taking version folders in descending name order. ResolveInstalledVersion and
' GetAvailableVersions scan the same build folders; the first keeps its answers in
' _resolvedVersionCache under a lock. RebuildVersionColumn turns the version column into a
' combo-box column, and RefreshVersionItems fills it while _isRefreshing is set, which keeps
' OnDataError from logging.
Imports SolnoFen.[Global]
Imports System.Globalization
Imports System.IO
Imports System.Reflection
Imports System.Runtime.InteropServices

Partial Friend NotInheritable Class MainForm
	Inherits Form

	''' <summary>
	''' Returns a new bitmap of the embedded "&lt;Project&gt;.Images.PNG96.png", or PNG32 if that is
	''' absent, or Nothing when the name is blank, nothing matches or an error occurs (logged as a
	''' warning). The copy via New Bitmap(bmp) detaches the result from the resource stream, which
	''' is disposed when the Using block exits.
	''' </summary>
	Friend Shared Function LoadImageResource(ByVal Project As String) As Image
		'Verifica se o módulo é carregada como Assembly
		Try
			If FileAndHashHelpers.IsBlank(Project) Then
				Return Nothing
			End If

			Dim assemblies As Assembly() = AppDomain.CurrentDomain.GetAssemblies()
			For Each loadedAssembly As Assembly In assemblies
				If loadedAssembly IsNot Nothing AndAlso [String].Equals(loadedAssembly.GetName().Name, Project, StringComparison.OrdinalIgnoreCase) Then
					' PNG96 is tried before PNG32, so the larger icon wins when an assembly embeds
					' both.
					Dim imageResourceNames As String() = {"PNG96", "PNG32"}
					For Each resourceType As String In imageResourceNames
						Dim resourceName As String = [String].Format("{0}.Images.{1}.png", Project, resourceType)
						' A failure on one resource name is swallowed so the next name, or the
						' next candidate, is still tried.
						Try
							Using resourceStream As Stream = loadedAssembly.GetManifestResourceStream(resourceName)
								If resourceStream IsNot Nothing Then
									Using bmp As New Bitmap(resourceStream)
										Return New Bitmap(bmp)
									End Using
								End If
							End Using
						Catch
						End Try
					Next
					' Only the first loaded assembly with a matching name is examined; if it has
					' no image, the disk search below still runs.
					Exit For
				End If
			Next

			Dim folderModule As String = System.IO.Path.Combine(LorlatoLib.f_modulesRoot(), Project)
			If Not QuaneRia.oGF.f_Directory_exists(folderModule) Then
				Return Nothing
			End If

			' The build folders are searched in this order, so any hit under cc_FoldName beats
			' cc_FoldNameLeg whatever the version numbers.
			Dim buildFolders As String() = {cc_FoldName, cc_FoldNameLeg}
			For Each buildFolderName As String In buildFolders
				Dim buildFolder As String = System.IO.Path.Combine(folderModule, buildFolderName)
				If Not QuaneRia.oGF.f_Directory_exists(buildFolder) Then
					Continue For
				End If

				Dim versionFolders As List(Of String) = System.IO.Directory.GetDirectories(buildFolder).ToList()
				' Descending order of folder names; runs of digits compare by number, so "v10" sorts
				' ahead of "v9".
				versionFolders = versionFolders.OrderByDescending(Function(x) System.Text.RegularExpressions.Regex.Replace(System.IO.Path.GetFileName(x), "\d+", Function(m) m.Value.PadLeft(10, "0"c)), StringComparer.Ordinal).ToList()

				For Each versionFolder As String In versionFolders
					Dim versionDll As String = System.IO.Path.Combine(versionFolder, Project & ".dll")
					If Not QuaneRia.oGF.f_File_exists(versionDll) Then
						Continue For
					End If

					Dim imageResourceNames As String() = {"PNG96", "PNG32"}
					For Each resourceType As String In imageResourceNames
						Dim resourceName As String = [String].Format("{0}.Images.{1}.png", Project, resourceType)
						Try
							' LoadFrom brings the DLL into the current AppDomain. The first folder
							' whose DLL yields either image ends the whole search.
							Dim moduleAssembly As Assembly = Assembly.LoadFrom(versionDll)
							If moduleAssembly IsNot Nothing Then
								Using resourceStream As Stream = moduleAssembly.GetManifestResourceStream(resourceName)
									If resourceStream IsNot Nothing Then
										Using bmp As New Bitmap(resourceStream)
											Return New Bitmap(bmp)
										End Using
									End If
								End Using
							End If
						Catch
						End Try
					Next
				Next
			Next

			Return Nothing

		Catch ex As Exception
			FileAndHashHelpers.WriteLogEntry(E_Level.Warning, String.Format("LoadImages falhou para {0}: {1}", Project, ex.Message))
			Return Nothing
		End Try
	End Function

	''' <summary>
	''' True when the current process name contains either of two fixed fragments, ignoring case;
	''' any exception gives False.
	''' </summary>
	Private Shared Function IsHostProcess() As Boolean
		Try
			Dim currentProcess As Process = Process.GetCurrentProcess()
			If currentProcess Is Nothing Then Return False

			Dim processName As String = If(currentProcess.ProcessName, String.Empty)
			Return processName.IndexOf("INVENTOR", StringComparison.OrdinalIgnoreCase) >= 0 OrElse processName.IndexOf("ACAD", StringComparison.OrdinalIgnoreCase) >= 0
		Catch
			Return False
		End Try
	End Function

	''' <summary>
	''' Resolves the project's assembly in the same order as LoadImageResource: a loaded assembly
	''' with a matching name is returned at once. Otherwise every existing "&lt;Project&gt;.dll" is
	''' listed across both build folders in sorted order, and the first one that LoadFrom accepts is
	''' returned. Nothing is returned when there is no candidate; errors are logged.
	''' </summary>
	Private Shared Function LoadAssemblyByName(ByVal Project As String) As Assembly
		Try
			Dim assemblies As Assembly() = AppDomain.CurrentDomain.GetAssemblies()
			For Each loadedAssembly As Assembly In assemblies
				If [String].Equals(loadedAssembly.GetName().Name, Project, StringComparison.OrdinalIgnoreCase) Then
					Return loadedAssembly
				End If
			Next

			Dim folderModule As String = System.IO.Path.Combine(LorlatoLib.f_modulesRoot(), Project)
			If Not QuaneRia.oGF.f_Directory_exists(folderModule) Then
				Return Nothing
			End If

			' Paths are gathered before any load, so a DLL that fails to load falls through to the
			' next candidate, including one in the other build folder.
			Dim versionDllPaths As New List(Of String)()
			Dim buildFolders As String() = {cc_FoldName, cc_FoldNameLeg}
			For Each buildFolderName As String In buildFolders
				Dim buildFolder As String = System.IO.Path.Combine(folderModule, buildFolderName)
				If Not QuaneRia.oGF.f_Directory_exists(buildFolder) Then
					Continue For
				End If

				Dim versionFolders As List(Of String) = System.IO.Directory.GetDirectories(buildFolder).ToList()
				versionFolders = versionFolders.OrderByDescending(Function(x) System.Text.RegularExpressions.Regex.Replace(System.IO.Path.GetFileName(x), "\d+", Function(m) m.Value.PadLeft(10, "0"c)), StringComparer.Ordinal).ToList()

				For Each versionFolder As String In versionFolders
					Dim versionDll As String = System.IO.Path.Combine(versionFolder, Project & ".dll")
					If QuaneRia.oGF.f_File_exists(versionDll) Then
						versionDllPaths.Add(versionDll)
					End If
				Next
			Next

			For Each versionDllPath As String In versionDllPaths
				Try
					Return Assembly.LoadFrom(versionDllPath)
				Catch
				End Try
			Next

			Return Nothing
		Catch ex As Exception
			FileAndHashHelpers.WriteLogEntry(E_Level.Warning, String.Format("ResolveModuleAssembly falhou para {0}: {1}", Project, ex.Message))
			Return Nothing
		End Try
	End Function

	''' <summary>
	''' Copies the image into a 32bpp ARGB bitmap and, when one opaque colour covers at least half
	''' of the border pixels, makes that colour transparent. Returns Nothing for a null source.
	''' Returns the source itself for zero size or on error. In every other case the result is a new
	''' bitmap.
	''' </summary>
	Friend Shared Function MakeEdgeColorTransparent(ByVal sourceImage As Image) As Image
		Dim colorCounts As Dictionary(Of Integer, Integer) = Nothing
		Dim imageWidth As Integer
		Dim imageHeight As Integer
		Dim result As Bitmap

		Try
			If sourceImage Is Nothing Then
				Return Nothing
			End If

			imageWidth = sourceImage.Width
			imageHeight = sourceImage.Height
			If imageWidth <= 0 OrElse imageHeight <= 0 Then
				Return sourceImage
			End If

			' The ARGB format supplies the alpha channel that MakeTransparent needs.
			' Nearest-neighbour sampling with a half-pixel offset copies pixels without blending,
			' so border colours are counted exactly.
			result = New Bitmap(imageWidth, imageHeight, Imaging.PixelFormat.Format32bppArgb)
			Using canvas As Graphics = Graphics.FromImage(result)
				canvas.PixelOffsetMode = Drawing2D.PixelOffsetMode.Half
				canvas.InterpolationMode = Drawing2D.InterpolationMode.NearestNeighbor
				canvas.DrawImage(sourceImage, 0, 0, imageWidth, imageHeight)
			End Using

			colorCounts = New Dictionary(Of Integer, Integer)()
			Dim countColor As Action(Of Color) = Sub(pixel As Color)
													 Dim colorKey As Integer = pixel.ToArgb()
													 Dim currentCount As Integer = 0
													 colorCounts.TryGetValue(colorKey, currentCount)
													 colorCounts(colorKey) = currentCount + 1
												 End Sub

			' Top and bottom rows, corners included.
			For x As Integer = 0 To imageWidth - 1
				countColor(result.GetPixel(x, 0))
				countColor(result.GetPixel(x, imageHeight - 1))
			Next

			' Side columns skip the first and last rows, so corners already counted above are not
			' counted twice.
			For y As Integer = 1 To imageHeight - 2
				countColor(result.GetPixel(0, y))
				countColor(result.GetPixel(imageWidth - 1, y))
			Next

			If colorCounts.Count > 0 Then
				Dim dominantColor As KeyValuePair(Of Integer, Integer) = colorCounts.OrderByDescending(Function(pair) pair.Value).First()
				' For a 16x16 image this is (16+16)*2-4 = 60 border pixels, so the dominant colour
				' needs at least 30 of them to pass the test below.
				Dim edgePixelCount As Integer = (imageWidth + imageHeight) * 2 - 4
				If dominantColor.Value * 2 >= edgePixelCount Then
					' The key is a full ARGB value; only an opaque border colour is keyed out,
					' since a border that already has transparency needs nothing more.
					Dim alpha As Integer = (dominantColor.Key >> 24) And 255
					Dim red As Integer = (dominantColor.Key >> 16) And 255
					Dim green As Integer = (dominantColor.Key >> 8) And 255
					Dim blue As Integer = dominantColor.Key And 255
					If alpha = 255 Then
						' MakeTransparent clears every pixel of this RGB value, interior pixels
						' included, not just the border.
						result.MakeTransparent(Color.FromArgb(red, green, blue))
					End If
				End If
			End If

			Return result
		Catch ex As Exception
			FileAndHashHelpers.WriteLogEntry(E_Level.Warning, String.Format("Falha ao tornar transparente a cor de borda da imagem: {0}", ex.Message))
			Return sourceImage
		End Try
	End Function

	''' <summary>
	''' Finds the build folder for a requested version and returns the text after the first
	''' underscore in its name, or empty. A folder matches when ReadFileVersion gives a version
	''' equal to the request; if that reading is blank, the folder name must instead start with
	''' "&lt;version&gt;_". Example: for request "2.1.0", folder "2.1.0_build7" (no readable file
	''' version) yields "build7".
	''' </summary>
	Private Shared Function ResolveInstalledVersion(ByVal moduleDirectory As String, ByVal projectName As String, ByVal requestedVersion As String) As String
		Dim cacheKey As String
		Dim cachedValue As String
		Dim folderPrefix As String
		Dim buildDate As String

		Try
			If FileAndHashHelpers.IsBlank(moduleDirectory) OrElse FileAndHashHelpers.IsBlank(requestedVersion) Then
				Return String.Empty
			End If

			' Hits and misses are both stored, so a repeated project/version pair is answered from
			' the cache without touching the disk.
			cacheKey = String.Format("{0}|{1}", projectName, requestedVersion)
			cachedValue = Nothing
			SyncLock _resolvedVersionCache
				If _resolvedVersionCache.TryGetValue(cacheKey, cachedValue) Then
					Return cachedValue
				End If
			End SyncLock

			folderPrefix = String.Format("{0}_", requestedVersion)
			Dim buildFolders As String() = {cc_FoldName, cc_FoldNameLeg}
			For Each buildFolderName As String In buildFolders
				Dim buildFolder As String = System.IO.Path.Combine(moduleDirectory, buildFolderName)
				If QuaneRia.oGF.f_Directory_exists(buildFolder) Then
					' Folders come in GetDirectories order, unsorted, and the first match wins.
					For Each versionFolder As String In System.IO.Directory.GetDirectories(buildFolder)
						Dim matchesVersion As Boolean = False
						Dim fileVersion As String = ReadFileVersion(versionFolder, projectName)
						If Not FileAndHashHelpers.IsBlank(fileVersion) Then
							matchesVersion = String.Equals(fileVersion, requestedVersion, StringComparison.OrdinalIgnoreCase)
						Else
							matchesVersion = System.IO.Path.GetFileName(versionFolder).StartsWith(folderPrefix, StringComparison.OrdinalIgnoreCase)
						End If

						If matchesVersion Then
							Dim folderName As String = System.IO.Path.GetFileName(versionFolder)
							Dim separatorIndex As Integer = folderName.IndexOf("_"c)
							' A matching folder whose name has no underscore yields empty text,
							' and that empty text is still cached.
							If separatorIndex < 0 Then
								buildDate = String.Empty
							Else
								Dim folderSuffix As String = folderName.Substring(separatorIndex + 1)
								Dim parsedDate As DateTime
								' A valid eight-digit yyyyMMdd suffix round-trips to the same
								' text. Any other suffix is returned exactly as it appears in the
								' name.
								If DateTime.TryParseExact(folderSuffix, "yyyyMMdd", CultureInfo.InvariantCulture, DateTimeStyles.None, parsedDate) Then
									buildDate = parsedDate.ToString("yyyyMMdd")
								Else
									buildDate = folderSuffix
								End If
							End If

							SyncLock _resolvedVersionCache
								_resolvedVersionCache(cacheKey) = buildDate
							End SyncLock
							Return buildDate
						End If
					Next
				End If
			Next
		Catch ex As Exception
			FileAndHashHelpers.WriteLogEntry(E_Level.Warning, String.Format("ResolveInstalledVersion falhou para {0} ({1}): {2}", moduleDirectory, requestedVersion, ex.Message))
		End Try

		' Reached when no folder matches or an exception occurs. The key puts "-" where project or
		' version is blank; when both are non-blank it equals cacheKey, so the miss is remembered.
		' The early blank-argument return skips this step.
		SyncLock _resolvedVersionCache
			_resolvedVersionCache(If(FileAndHashHelpers.IsBlank(projectName), "-", projectName) & "|" & If(FileAndHashHelpers.IsBlank(requestedVersion), "-", requestedVersion)) = String.Empty
		End SyncLock
		Return String.Empty
	End Function

	''' <summary>
	''' Collects version names from both build folders and sorts them newest first. Each name is
	''' LorlatoLib.f_ver's result cut to three parts, or the raw folder name when f_ver gives
	''' Nothing. Blanks and duplicates are dropped. After an exception, whatever was gathered so far
	''' is returned, possibly unsorted.
	''' </summary>
	Private Shared Function GetAvailableVersions(ByVal moduleDirectory As String) As List(Of String)
		Dim versions As New List(Of String)()

		Try
			Dim buildFolders As String() = {cc_FoldName, cc_FoldNameLeg}
			For Each buildFolderName As String In buildFolders
				Dim buildFolder As String = System.IO.Path.Combine(moduleDirectory, buildFolderName)
				If Not QuaneRia.oGF.f_Directory_exists(buildFolder) Then
					Continue For
				End If

				For Each folder As String In System.IO.Directory.GetDirectories(buildFolder)
					Dim parsedVersion As Version = LorlatoLib.f_ver(folder)
					Dim normalized As String = If(parsedVersion IsNot Nothing, parsedVersion.ToString(3), Path.GetFileName(folder))
					If Not FileAndHashHelpers.IsBlank(normalized) AndAlso Not versions.Contains(normalized) Then
						versions.Add(normalized)
					End If
				Next
			Next

			' If both entries parse as Version, they compare numerically in descending order, so
			' "2.10.0" precedes "2.9.0". Otherwise they compare as case-insensitive text, also
			' descending.
			versions.Sort(Function(leftText, rightText)
							  Dim leftValue As Version = Nothing
							  Dim rightValue As Version = Nothing
							  Dim leftOk As Boolean = Version.TryParse(leftText, leftValue)
							  Dim rightOk As Boolean = Version.TryParse(rightText, rightValue)

							  If leftOk AndAlso rightOk Then
								  Return rightValue.CompareTo(leftValue)
							  End If

							  Return [String].Compare(rightText, leftText, StringComparison.OrdinalIgnoreCase)
						  End Function)
		Catch ex As Exception
			FileAndHashHelpers.WriteLogEntry(E_Level.Warning, String.Format("GetAvailableCompatibilityVersionsWithAppFiles falhou para {0}: {1}", moduleDirectory, ex.Message))
		End Try

		Return versions
	End Function

	''' <summary>
	''' Replaces the version column with a combo-box column at the same index and with the same name
	''' and DataPropertyName, so data binding carries on. If the column is already a combo-box
	''' column, only its items are refreshed.
	''' </summary>
	Private Sub RebuildVersionColumn()
		Try
			If moduleGrid Is Nothing OrElse Not moduleGrid.Columns.Contains(_VERSION_COLUMN_NAME) Then
				Return
			End If

			Dim currentColumn As DataGridViewColumn = moduleGrid.Columns(_VERSION_COLUMN_NAME)
			If TypeOf currentColumn Is DataGridViewComboBoxColumn Then
				RefreshVersionItems()
				Return
			End If

			' The index is captured before Remove, while the column still belongs to the grid.
			Dim insertIndex As Integer = currentColumn.Index
			moduleGrid.Columns.Remove(currentColumn)

			Dim versionColumn As New DataGridViewComboBoxColumn() With {
				.Name = _VERSION_COLUMN_NAME,
				.HeaderText = _VERSION_COLUMN_NAME,
				.DataPropertyName = _VERSION_COLUMN_NAME,
				.Width = 90,
				.DropDownWidth = 110,
				.FlatStyle = FlatStyle.Flat,
				.DisplayStyle = DataGridViewComboBoxDisplayStyle.DropDownButton,
				.SortMode = DataGridViewColumnSortMode.NotSortable
			}

			moduleGrid.Columns.Insert(insertIndex, versionColumn)
			RefreshVersionItems()
		Catch ex As Exception
			FileAndHashHelpers.WriteLogEntry(E_Level.Warning, String.Format("Falha ao converter coluna de versão para ComboBox do DataGridView: {0}", ex.Message))
		End Try
	End Sub

	''' <summary>
	''' For each row bound to a ModuleRow, rebuilds the combo items from AvailableVersions. The
	''' row's current Version is kept if it is among them; otherwise the first item is chosen. The
	''' chosen value is written back to both Version and WasVersion, then RefreshRowState runs for
	''' that row.
	''' </summary>
	Private Sub RefreshVersionItems()
		' The previous flag value is restored in Finally rather than False, so a caller that
		' already set _isRefreshing keeps it set.
		Dim oldSynchronizingGrid As Boolean = _isRefreshing
		_isRefreshing = True

		Try
			If moduleGrid Is Nothing OrElse Not moduleGrid.Columns.Contains(_VERSION_COLUMN_NAME) Then
				Return
			End If

			For rowIndex As Integer = 0 To moduleGrid.Rows.Count - 1
				Dim row As ModuleRow = TryCast(moduleGrid.Rows(rowIndex).DataBoundItem, ModuleRow)
				If row Is Nothing Then
					Continue For
				End If

				Dim cell As DataGridViewComboBoxCell = TryCast(moduleGrid.Rows(rowIndex).Cells(_VERSION_COLUMN_NAME), DataGridViewComboBoxCell)
				If cell Is Nothing Then
					Continue For
				End If

				Dim selectedVersion As String = If(row.Version, String.Empty)
				' The value is cleared before the items, so the cell never holds a value missing
				' from its list, which a combo cell reports through DataError.
				cell.Value = Nothing
				cell.Items.Clear()

				If row.AvailableVersions IsNot Nothing Then
					For Each availableVersion As String In row.AvailableVersions
						If Not FileAndHashHelpers.IsBlank(availableVersion) AndAlso Not cell.Items.Contains(availableVersion) Then
							cell.Items.Add(availableVersion)
						End If
					Next
				End If

				' Example: AvailableVersions is empty and Version is "1.2.0", so "1.2.0" becomes
				' the only item and is selected.
				If cell.Items.Count = 0 AndAlso Not FileAndHashHelpers.IsBlank(selectedVersion) Then
					cell.Items.Add(selectedVersion)
				End If

				If Not FileAndHashHelpers.IsBlank(selectedVersion) AndAlso cell.Items.Contains(selectedVersion) Then
					cell.Value = selectedVersion
				ElseIf cell.Items.Count > 0 Then
					cell.Value = cell.Items(0)
				End If

				' When no item could be chosen, the cell value is Nothing and the row's version
				' fields are left untouched.
				Dim synchronizedVersion As String = TryCast(cell.Value, String)
				If Not FileAndHashHelpers.IsBlank(synchronizedVersion) Then
					row.Version = synchronizedVersion
					row.WasVersion = synchronizedVersion
				End If

				RefreshRowState(rowIndex)
			Next

			Try
				If moduleGrid.Columns.Contains(_VERSION_COLUMN_NAME) Then
					' Forces a repaint of the rebuilt column; a failure here is ignored so the
					' refresh still counts as done.
					moduleGrid.InvalidateColumn(moduleGrid.Columns(_VERSION_COLUMN_NAME).Index)
				End If
			Catch
			End Try
		Catch ex As Exception
			FileAndHashHelpers.WriteLogEntry(E_Level.Warning, String.Format("Falha ao atualizar combos de versão no DataGridView: {0}", ex.Message))
		Finally
			_isRefreshing = oldSynchronizingGrid
		End Try
	End Sub

	''' <summary>
	''' Tints selected rows light blue. In the branch column it shows NormalizeVersionText's output,
	''' setting FormattingApplied only when the text actually changes.
	''' </summary>
	Private Sub OnCellFormatting(ByVal sender As Object, ByVal e As DataGridViewCellFormattingEventArgs)
		Try
			If e Is Nothing OrElse e.ColumnIndex < 0 OrElse e.RowIndex < 0 Then
				Return
			End If

			Dim row As ModuleRow = TryCast(moduleGrid.Rows(e.RowIndex).DataBoundItem, ModuleRow)
			If row IsNot Nothing AndAlso row.Selected Then
				e.CellStyle.BackColor = Color.FromArgb(220, 232, 246)
			End If

			Dim column As DataGridViewColumn = moduleGrid.Columns(e.ColumnIndex)
			If column Is Nothing OrElse Not [String].Equals(column.Name, _BRANCH_COLUMN_NAME, StringComparison.OrdinalIgnoreCase) Then
				Return
			End If

			Dim rawValue As String = TryCast(e.Value, String)
			If FileAndHashHelpers.IsBlank(rawValue) Then
				Return
			End If

			Dim displayBranch As String = NormalizeVersionText(rawValue)
			If Not [String].Equals(displayBranch, rawValue, StringComparison.Ordinal) Then
				e.Value = displayBranch
				e.FormattingApplied = True
			End If
		Catch ex As Exception
			FileAndHashHelpers.WriteLogEntry(E_Level.Warning, String.Format("Falha ao aplicar visual de branch na cell formatting: {0}", ex.Message))
		End Try
	End Sub

	''' <summary>
	''' Strips a leading "origin/" (seven characters, any case). If the rest, lowercased, equals
	''' _BRANCH_CANARY, it returns _BRANCH_CANARY_LABEL; otherwise it returns the rest in its
	''' original case. Example: "origin/Feature-X" becomes "Feature-X". Nothing becomes an empty
	''' string.
	''' </summary>
	Private Shared Function NormalizeVersionText(ByVal branchText As String) As String
		If branchText Is Nothing Then
			Return String.Empty
		End If

		Dim normalized As String = branchText
		If normalized.StartsWith("origin/", StringComparison.OrdinalIgnoreCase) Then
			normalized = normalized.Substring(7)
		End If

		Dim branchToken As String = normalized.ToLowerInvariant()
		If branchToken = _BRANCH_CANARY Then
			Return _BRANCH_CANARY_LABEL
		End If

		Return normalized
	End Function

	''' <summary>
	''' Draws the enabled column as a shaded dot instead of its default content. The colour priority
	''' is orange for DeferredByLegacy, then red for LoadBlocked, green for Enabled, and grey
	''' otherwise.
	''' </summary>
	Private Sub OnCellPainting(ByVal sender As Object, ByVal e As DataGridViewCellPaintingEventArgs)
		Try
			If e Is Nothing OrElse e.RowIndex < 0 OrElse e.ColumnIndex < 0 Then
				Return
			End If

			Dim column As DataGridViewColumn = moduleGrid.Columns(e.ColumnIndex)
			If column Is Nothing OrElse Not [String].Equals(column.Name, _ENABLED_COLUMN_NAME, StringComparison.OrdinalIgnoreCase) Then
				Return
			End If

			Dim row As ModuleRow = TryCast(moduleGrid.Rows(e.RowIndex).DataBoundItem, ModuleRow)
			If row Is Nothing Then
				Return
			End If

			' Paints the background, including any selection highlight, but not the cell's own
			' content, which the dot replaces.
			e.PaintBackground(e.CellBounds, True)

			Dim fillColor As Color
			If row.DeferredByLegacy Then
				fillColor = Color.FromArgb(232, 160, 40)
			ElseIf row.LoadBlocked Then
				fillColor = Color.FromArgb(200, 56, 48)
			ElseIf row.Enabled Then
				fillColor = Color.FromArgb(40, 170, 70)
			Else
				fillColor = Color.FromArgb(150, 156, 164)
			End If

			' Scales from a 96 baseline; with an auto-scale width of 144 the factor is 1.5 and the
			' dot is 30 pixels wide.
			Dim dpiScale As Single = If(Me.CurrentAutoScaleDimensions.Width > 0, Me.CurrentAutoScaleDimensions.Width, 96.0F) / 96.0F
			Dim indicatorSize As Integer = CInt(20.0F * dpiScale)
			Dim centerX As Integer = e.CellBounds.Left + (e.CellBounds.Width - indicatorSize) \ 2
			Dim centerY As Integer = e.CellBounds.Top + (e.CellBounds.Height - indicatorSize) \ 2
			Dim canvas As Graphics = e.Graphics
			Dim previousSmoothing As Drawing2D.SmoothingMode = canvas.SmoothingMode
			canvas.SmoothingMode = Drawing2D.SmoothingMode.AntiAlias

			Using fillBrush As New SolidBrush(fillColor)
				canvas.FillEllipse(fillBrush, centerX, centerY, indicatorSize, indicatorSize)
			End Using

			Using outlinePen As New Pen(Color.FromArgb(70, 0, 0, 0), 1.0F)
				' One pixel smaller, so the outline fits inside the same bounds as the fill.
				canvas.DrawEllipse(outlinePen, centerX, centerY, indicatorSize - 1, indicatorSize - 1)
			End Using

			Using glossBrush As New SolidBrush(Color.FromArgb(120, 255, 255, 255))
				' A translucent white highlight in the dot's upper-left area; Math.Max keeps it at
				' least two pixels wide and tall.
				canvas.FillEllipse(glossBrush, centerX + indicatorSize \ 4, centerY + indicatorSize \ 5, Math.Max(2, indicatorSize \ 3), Math.Max(2, indicatorSize \ 4))
			End Using

			' The grid's Graphics is shared, so its smoothing mode is put back, and Handled stops
			' the default painting from drawing over the dot.
			canvas.SmoothingMode = previousSmoothing
			e.Handled = True
		Catch ex As Exception
			FileAndHashHelpers.WriteLogEntry(E_Level.Warning, String.Format("Falha ao desenhar coluna Ativo da grid como bolinha: {0}", ex.Message))
		End Try
	End Sub

	''' <summary>
	''' Suppresses every binding exception. It logs a warning only outside RefreshVersionItems,
	''' where clearing and refilling the combo items can raise expected errors.
	''' </summary>
	Private Sub OnDataError(ByVal sender As Object, ByVal e As DataGridViewDataErrorEventArgs)
		e.ThrowException = False
		If Not _isRefreshing Then
			Try
				FileAndHashHelpers.WriteLogEntry(E_Level.Warning, String.Format("Aviso de binding do DataGridView ignorado (col={0}, row={1}): {2}", e.ColumnIndex, e.RowIndex, e.Exception?.Message))
			Catch
			End Try
		End If
	End Sub

	''' <summary>
	''' Times RefreshDetails and logs an info entry when a tick takes more than 100 ms.
	''' </summary>
	Private Sub OnRefreshTick2(ByVal sender As Object, ByVal e As EventArgs)
		Dim timer As Stopwatch = Stopwatch.StartNew()
		RefreshDetails()
		Dim elapsedMs As Long = timer.ElapsedMilliseconds
		If elapsedMs > 100 Then
			FileAndHashHelpers.WriteLogEntry(E_Level.Info, String.Format("DockDetachedPanelsIfNeeded demorou {0}ms - considerar otimização", elapsedMs))
		End If
	End Sub

	''' <summary>
	''' Reapplies the current language whenever an update is requested.
	''' </summary>
	Private Sub OnUpdateRequested(ByVal sender As Object, ByVal e As EventArgs)
		ReapplyCurrentLanguage()
	End Sub

End Class
