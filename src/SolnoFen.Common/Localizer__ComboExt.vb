' Gives combo boxes and grid combo columns localized labels in three ways: by binding a list of
' C_LocItem objects as DataSource, by owner-drawing each item of a DropDownList box, and by
' rewriting cell values in a grid column's CellFormatting event. Each way builds a key from the
' prefix, a dot and the item key. It then asks Translate, using the module id derived from
' Assembly.GetCallingAssembly(), and falls back to the item key or to a supplied English text.
' f_key and s_selectKey read and set the selection by key. The two tracking sets are guarded by
' g_syncLock and keep a handler from being attached twice; entries leave the sets when the control
' or grid is disposed.
Imports System.Drawing
Imports System.Reflection
Imports System.Windows.Forms

Partial Friend Module Localizer

    ' ---------------------------------------------------------------------------
    ' ComboBox-Helfer
    ' ---------------------------------------------------------------------------
#Region "ComboBox"

    ''' <summary>
    ''' Bindet eine ComboBox aus uebergebener Liste von Schluesseln.
    ''' Bezeichnungen werden aus der aktuellen Fallback-Kette aufgeloest.
    ''' </summary>
    ''' <param name="keyPrefix">Praefix, z.B. "Form_Main.cmb_Connection".</param>
    Friend Sub s_bindItems(cmb As ComboBox, keyPrefix As String, keys As IEnumerable(Of String))
        ' With keys only, no display map is passed, so an item without a translation shows its raw
        ' key.
        moduleCmbItemsLocalize(cmb, keyPrefix, keys, Nothing)
    End Sub

    ''' <summary>
    ''' Each pair's Key becomes the item key and its Value the English fallback. If a key repeats,
    ''' both items are added, but the case-insensitive map keeps only the last Value, and both items
    ''' use it.
    ''' </summary>
    Friend Sub s_bindItems(cmb As ComboBox, keyPrefix As String, pairs As IEnumerable(Of KeyValuePair(Of String, String)))
        Dim keyList = New List(Of String)()
        Dim displayMap As New Dictionary(Of String, String)(StringComparer.OrdinalIgnoreCase)

        For Each kv In pairs
            keyList.Add(kv.Key)
            displayMap(kv.Key) = kv.Value
        Next
        moduleCmbItemsLocalize(cmb, keyPrefix, keyList, displayMap)
    End Sub

    ''' <summary>
    ''' Shared worker for both overloads. It resolves every label once, at binding time. A later
    ''' language switch does not change the bound items until this runs again.
    ''' </summary>
    Private Sub moduleCmbItemsLocalize(
        cmb As ComboBox,
        keyPrefix As String,
        keys As IEnumerable(Of String),
        displayMap As Dictionary(Of String, String))

        Try
            ' A null combo or key list leaves the combo untouched. Any exception below is
            ' swallowed, so the combo keeps its earlier items if the failure comes before
            ' DataSource is set.
            If cmb Is Nothing OrElse keys Is Nothing Then Return

            Dim strSrc = GetModuleId(Assembly.GetCallingAssembly())

            Dim tmpItems As New List(Of C_LocItem)()
            For Each k In keys
                ' Null keys are skipped, so the combo can end up with fewer items than keys were
                ' passed.
                If k Is Nothing Then Continue For

                ' Englischer Fallback dieses Items: aus Pair wenn vorhanden, sonst = Key.
                Dim fbEn As String = Nothing
                If displayMap Is Nothing OrElse Not displayMap.TryGetValue(k, fbEn) Then fbEn = k
                ' Example: prefix "Form_Main.cmb_Connection" and key "Tcp" give
                ' "Form_Main.cmb_Connection.Tcp". An empty prefix uses the bare key.
                Dim strKey = If(String.IsNullOrEmpty(keyPrefix), k, keyPrefix & "." & k)
                ' Translate returns fbEn when the module has no dictionary, when the key is
                ' missing, or when its value is empty.
                tmpItems.Add(New C_LocItem(k, Translate(strSrc, strKey, fbEn)))
            Next

            ' DataSource replaces any earlier items. The members are set first so the first
            ' display already uses Display.
            cmb.BeginUpdate()
            ' Finally pairs EndUpdate with BeginUpdate even if one of the assignments throws, so
            ' the combo does not stay frozen.
            Try
                cmb.DisplayMember = NameOf(C_LocItem.Display)
                cmb.ValueMember = NameOf(C_LocItem.Key)
                cmb.DataSource = tmpItems
            Finally
                cmb.EndUpdate()
            End Try

        Catch
            ' silent — kein Crash bei ungueltigen Objekten
        End Try
    End Sub

    ''' <summary>
    ''' Liefert den aktuell selektierten Key einer lokalisierten ComboBox
    ''' zurueck. Funktioniert sowohl fuer gebundene ComboBoxen (DataSource + ValueMember)
    ''' als auch fuer ComboBoxen mit eigenen Items.
    ''' </summary>
    Friend Function f_key(cmb As ComboBox) As String
        Try
            If cmb Is Nothing Then Return String.Empty
            ' Bound lists and hand-added C_LocItem items give the stable Key, not the translated
            ' Display text.
            Dim itm = TryCast(cmb.SelectedItem, C_LocItem)
            If itm IsNot Nothing Then Return If(itm.Key, String.Empty)

            Dim val = cmb.SelectedValue
            ' Boxes bound to other item types go through SelectedValue; non-string values are
            ' turned into text with ToString.
            If TypeOf val Is String Then Return CStr(val)
            If val IsNot Nothing Then Return val.ToString()

            ' Last resort is the visible text. For an editable combo this can be whatever the user
            ' typed.
            Return If(cmb.Text, String.Empty)
        Catch
            Return String.Empty
        End Try
    End Function

    ''' <summary>
    ''' Selektiert das Item mit dem gegebenen Key.
    ''' </summary>
    Friend Sub s_selectKey(cmb As ComboBox, key As String)
        Try
            If cmb Is Nothing OrElse String.IsNullOrEmpty(key) Then Return
            ' A list bound by s_bindItems matches this cast. Any other DataSource, or none, falls
            ' through to scanning Items one by one.
            Dim itms = TryCast(cmb.DataSource, IList(Of C_LocItem))
            If itms Is Nothing Then
                ' Fallback: Items kommen als C_LocItem vor
                For idx As Integer = 0 To cmb.Items.Count - 1
                    Dim itm = TryCast(cmb.Items(idx), C_LocItem)
                    If itm IsNot Nothing AndAlso String.Equals(itm.Key, key, StringComparison.OrdinalIgnoreCase) Then
                        ' The first item whose key matches, ignoring case, wins. Later duplicates
                        ' can't be selected by key.
                        cmb.SelectedIndex = idx
                        Return
                    End If
                    ' Legacy: unlokalisierte String-Items
                    If TypeOf cmb.Items(idx) Is String Then
                        If String.Equals(CStr(cmb.Items(idx)), key, StringComparison.OrdinalIgnoreCase) Then
                            cmb.SelectedIndex = idx
                            Return
                        End If
                    End If
                Next
                ' If nothing matches, the current selection stays as it was.
                Return
            End If
            ' The combo shows the bound list in its own order, so a list index is also the
            ' SelectedIndex.
            For idx As Integer = 0 To itms.Count - 1
                If String.Equals(itms(idx).Key, key, StringComparison.OrdinalIgnoreCase) Then
                    cmb.SelectedIndex = idx
                    Return
                End If
            Next
        Catch
        End Try
    End Sub

#End Region

    ' ---------------------------------------------------------------------------
    ' ComboBox OwnerDraw
    ' ---------------------------------------------------------------------------
#Region "ComboBox OwnerDraw"

    ''' <summary>
    ''' Haengt sich an das DrawItem-Ereignis einer DropDownList-ComboBox und zeichnet
    ''' die Bezeichnung lokalisiert.
    ''' </summary>
    Friend Sub s_localizeComboItems(cmb As ComboBox, keyPrefix As String)

        Try
            If cmb Is Nothing Then Return
            ' Other styles return before anything is registered, so they stay drawn by the system.
            If cmb.DropDownStyle <> ComboBoxStyle.DropDownList Then Return

            ' Einmalige Registrierung pro Control
            SyncLock g_syncLock
                ' The check and the add happen under one lock, so two concurrent calls for the
                ' same combo attach handlers only once.
                If _localizedComboBoxes.Contains(cmb) Then Return
                _localizedComboBoxes.Add(cmb)
            End SyncLock

            Dim strSrc = GetModuleId(Assembly.GetCallingAssembly())

            ' The set holds the combo strongly. Removing it on Disposed frees it, and a new combo
            ' reusing the slot can register again.
            AddHandler cmb.Disposed,
                Sub(s As Object, e As EventArgs)
                    SyncLock g_syncLock
                        _localizedComboBoxes.Remove(cmb)
                    End SyncLock
                End Sub

            ' DrawItem is raised only in owner-draw mode, so the handler below depends on this
            ' assignment.
            cmb.DrawMode = DrawMode.OwnerDrawFixed
            AddHandler cmb.DrawItem,
                Sub(s As Object, e As DrawItemEventArgs)
                    Try
                        e.DrawBackground()

                        ' An index of -1 (nothing to draw, such as the edit area with no
                        ' selection) gets only the background and the focus rectangle.
                        If e.Index >= 0 AndAlso e.Index < cmb.Items.Count Then
                            Dim item = cmb.Items(e.Index)
                            ' The item's text is both the key suffix and the fallback, so an item
                            ' without a translation is drawn with its own text.
                            Dim strKey As String = If(item Is Nothing, String.Empty, item.ToString())

                            Dim label = Translate(strSrc, If(String.IsNullOrEmpty(keyPrefix), strKey, keyPrefix & "." & strKey), strKey)

                            Using b As New SolidBrush(e.ForeColor)
                                Dim r = e.Bounds
                                ' Shrinks the rectangle by 2 px on the left and right as padding;
                                ' the height stays the same.
                                r.Inflate(-2, 0)
                                e.Graphics.DrawString(label, e.Font, b, r)
                            End Using
                        End If

                        e.DrawFocusRectangle()
                    Catch
                    End Try
                End Sub

        Catch
            ' silent
        End Try
    End Sub

    ''' <summary>
    ''' Haengt sich an das CellFormatting-Ereignis des Grids und uebersetzt die
    ''' Anzeige jeder Zelle der angegebenen DataGridViewComboBoxColumn.
    ''' </summary>
    ''' <param name="grid">DataGridView, das die Spalte enthaelt.</param>
    ''' <param name="column">Die zu lokalisierende ComboBox-Spalte.</param>
    ''' <param name="keyPrefix">Key-Praefix, z.B. "Form_Main.dgv_Logs.Level"</param>
    Friend Sub s_localizeDgvComboColumn(
        grid As DataGridView,
        column As DataGridViewComboBoxColumn,
        keyPrefix As String)

        Try
            If grid Is Nothing OrElse column Is Nothing Then Return

            SyncLock g_syncLock
                ' Tracking is per column, so each combo column of the same grid gets its own
                ' CellFormatting handler.
                If _localizedDgvComboCols.Contains(column) Then Return
                _localizedDgvComboCols.Add(column)
            End SyncLock

            Dim strSrc = GetModuleId(Assembly.GetCallingAssembly())

            ' Disposing the grid, not the column, is what drops the column from the tracker.
            AddHandler grid.Disposed,
                Sub(s As Object, e As EventArgs)
                    SyncLock g_syncLock
                        _localizedDgvComboCols.Remove(column)
                    End SyncLock
                End Sub

            AddHandler grid.CellFormatting,
                Sub(s As Object, e As DataGridViewCellFormattingEventArgs)
                    Try
                        ' Nur die Zielspalte bearbeiten
                        If e.ColumnIndex <> column.Index Then Return
                        ' Null and empty cell values keep their default formatting.
                        If e.Value Is Nothing Then Return

                        Dim rawValue = e.Value.ToString()
                        If String.IsNullOrEmpty(rawValue) Then Return

                        ' Example: prefix "Form_Main.dgv_Logs.Level" and cell value "Error" give
                        ' "Form_Main.dgv_Logs.Level.Error".
                        Dim strKey = If(String.IsNullOrEmpty(keyPrefix), rawValue, keyPrefix & "." & rawValue)
                        Dim localized = Translate(strSrc, strKey, rawValue)

                        ' The value is replaced only when a translation differs from the raw
                        ' value. Otherwise the grid formats the raw value as usual.
                        If Not String.Equals(localized, rawValue, StringComparison.Ordinal) Then
                            e.Value = localized
                            e.FormattingApplied = True
                        End If
                    Catch

                    End Try
                End Sub

        Catch
            ' silent
        End Try
    End Sub

#End Region


End Module
