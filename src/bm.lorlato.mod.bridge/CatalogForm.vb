' Shows a module catalogue in a grid window and installs the modules the user picks. The
' catalogue, the loaded-module snapshot, the install handler and the activation handler are all
' delegates fetched by string key from the broker given to the constructor. The catalogue call and
' the installs run on Task.Run workers and report back to the UI thread through BeginInvoke. Each
' load builds a new BindingList of CatalogRow and marks rows installed from folders on disk and
' loaded from the broker snapshot. It then restyles the grid, swaps the Version column for a
' per-row combo box of versions, and fills an icon column from local resources, a shared download
' cache or a placeholder. After a successful install the chosen version is pinned, or unpinned
' when it is the latest, and the catalogue is reloaded.
Imports SolnoFen.Engine
Imports SolnoFen.[Global]
Imports SolnoFen.Common
Imports System.ComponentModel
Imports System.IO
Imports System.Net.Http
Imports System.Text

Partial Friend NotInheritable Class CatalogForm

  ''' <summary>
  ''' Every outside action goes through this service locator: the catalogue provider, the
  ''' loaded-module snapshot, the install handler and the activation handler are each fetched by
  ''' string key and cast to a specific delegate type. It may be Nothing. Each consumer checks for
  ''' that and falls back to a status text or an empty result instead of throwing.
  ''' </summary>
  Private ReadOnly oBroker As I_Broker
  ''' <summary>
  ''' Load_Modules replaces this with a new list on every call and binds it to CatalogGrid. The
  ''' UI-thread callback fills it later, so the grid shows no rows between the start of a load and
  ''' its callback.
  ''' </summary>
  Private Rows As BindingList(Of CatalogRow)
  ''' <summary>
  ''' Shared by every instance of the form. Get_Placeholder loads it at most once per process. It is
  ''' used for any module with no local icon, no URL or a failed download, and it stays Nothing if
  ''' no embedded placeholder could be read.
  ''' </summary>
  Private Shared Thumbnail_Placeholder As Image
  ''' <summary>
  ''' Set before the first load attempt, so a failed attempt is never retried and later calls return
  ''' the same image, which may be Nothing. It is read and written only under Placeholder_Lock,
  ''' because download workers also call Get_Placeholder.
  ''' </summary>
  Private Shared Placeholder_Attempted As Boolean
  Private Shared ReadOnly Placeholder_Lock As New Object()
  ''' <summary>
  ''' Downloaded icons, keyed by URL and compared case-insensitively, shared by every form instance
  ''' and every reload. Only successful downloads are stored, so a URL that failed is fetched again
  ''' on the next load. When two loads miss the same URL at once, both download it and TryAdd keeps
  ''' the first image.
  ''' </summary>
  Private Shared ReadOnly Thumbnail_Cache As New System.Collections.Concurrent.ConcurrentDictionary(Of String, Image)(StringComparer.OrdinalIgnoreCase)
  ''' <summary>
  ''' One client serves every icon download for the life of the process. The 6-second timeout caps
  ''' how long a worker waits before it falls back to the placeholder.
  ''' </summary>
  Private Shared ReadOnly http_Catalog As HttpClient = Create_HttpClient()

#Region "Constructeur"

  ''' <summary>
  ''' The order matters. The designer controls must exist before styling and handler registration,
  ''' and the grid handlers are attached before the first load binds any rows, so combo edits are
  ''' caught from the start.
  ''' </summary>
  Friend Sub New(avec_notreBroker As I_Broker)
    Me.oBroker = avec_notreBroker
    Call Me.InitializeComponent()
    Call Try_Set_Window_Icon()
    Call Try_Set_Window_Position()
    Call Button_CHAMPIONS()
    Call Register_EventHandlers()
    ' The background load answers through BeginInvoke, which needs the window's handle, also when the
    ' catalogue comes back before the window is shown (no relay).
    Call Me.CreateHandle()
    ' Starts the first asynchronous catalogue load; the constructor returns before the rows
    ' arrive.
    Call Load_Modules()
    Return
  End Sub

  ''' <summary>
  ''' Runs once, from the shared field initializer. If creating the handler throws, a default client
  ''' with the same 6-second timeout is built instead, so a handler failure does not leave the field
  ''' empty.
  ''' </summary>
  Private Shared Function Create_HttpClient() As HttpClient
    Try
      Dim handler As New HttpClientHandler()
      Return New HttpClient(handler) With {.Timeout = TimeSpan.FromSeconds(6)}
    Catch
      Return New HttpClient() With {.Timeout = TimeSpan.FromSeconds(6)}
    End Try
  End Function

#End Region

#Region "Chargement / Style / Position"

  ''' <summary>
  ''' Settings are reloaded and the form localised before the base call raises Load, so Load
  ''' subscribers see translated text. Any failure is swallowed and the window opens with its
  ''' designer text.
  ''' </summary>
  Protected Overrides Sub OnLoad(e As EventArgs)
    Try
      AppSettings2.Reload()
      Localization.s_localizeForm(Me)
    Catch
    End Try

    MyBase.OnLoad(e)
    Return
  End Sub

  ''' <summary>
  ''' Places the window at the active view's coordinates when both are known, and centres it
  ''' otherwise. Either value being -1 counts as unknown: (250, 140) opens at 250,140, while (250,
  ''' -1) centres on screen. CInt rounds .5 to even, so 250.5 becomes 250. An exception is logged
  ''' and leaves the designer's start position.
  ''' </summary>
  Private Sub Try_Set_Window_Position()
    Try
      Dim active_View_Position_x As Double = QuaneRia.oGF.f_App_ActiveView_PositionValues(0, Nothing)
      Dim active_View_Position_y As Double = QuaneRia.oGF.f_App_ActiveView_PositionValues(1, Nothing)

      Call FileAndHashHelpers.WriteLogEntry(E_Level.Debug, "Positionnement bordereau: " & String.Format("active view x={0} y={1}", active_View_Position_x, active_View_Position_y))

      If active_View_Position_x <> -1 AndAlso active_View_Position_y <> -1 Then
        Me.StartPosition = FormStartPosition.Manual
        Me.Location = New Point(CInt(active_View_Position_x), CInt(active_View_Position_y))

        Return
      End If

      Me.StartPosition = FormStartPosition.CenterScreen
    Catch ex As Exception
      Call FileAndHashHelpers.WriteLogEntry(E_Level.Warning, $"Positionnement bordereau impossible: {ex.Message}")
    End Try
    Return
  End Sub

  ''' <summary>
  ''' Takes the window icon from the manifest resources of the assembly that defines the type of
  ''' QuaneRia.oGF, not from this form's assembly. A missing resource gives a Nothing stream and the
  ''' default icon stays. A resource that Icon cannot read throws, and the error is logged.
  ''' </summary>
  Private Sub Try_Set_Window_Icon()
    Try
      Using stream = QuaneRia.oGF.GetType().Assembly.GetManifestResourceStream("SolnoFen.Bridge.Lorlato_Shield_Square_64.ico")
        If stream Is Nothing Then Return

        Me.Icon = New Icon(stream)
      End Using
    Catch ex As Exception
      Call FileAndHashHelpers.WriteLogEntry(E_Level.Warning, $"Icône du catalogue non chargée: {ex.Message}")
    End Try
    Return
  End Sub

  ''' <summary>
  ''' Hover and pressed colours are set explicitly for both variants because UseVisualStyleBackColor
  ''' is turned off. A primary button has no border; a secondary one has a 1-pixel light border.
  ''' </summary>
  Private Shared Sub Apply_Button_Style(button_To_Style As Button, is_Primary As Boolean)
    'Style plat des boutons; le bouton primaire utilise la palette principale.
    '
    button_To_Style.FlatStyle = FlatStyle.Flat
    button_To_Style.Padding = New Padding(8, 2, 8, 2)
    button_To_Style.UseVisualStyleBackColor = False
    button_To_Style.Cursor = Cursors.Hand

    If is_Primary Then
      button_To_Style.BackColor = Color.FromArgb(11, 27, 58)
      button_To_Style.ForeColor = Color.White
      button_To_Style.FlatAppearance.BorderSize = 0
      button_To_Style.FlatAppearance.MouseOverBackColor = Color.FromArgb(26, 45, 80)
      button_To_Style.FlatAppearance.MouseDownBackColor = Color.FromArgb(26, 45, 80)

      Return
    End If

    button_To_Style.BackColor = Color.White
    button_To_Style.ForeColor = Color.FromArgb(11, 27, 58)
    button_To_Style.FlatAppearance.BorderSize = 1
    button_To_Style.FlatAppearance.BorderColor = Color.FromArgb(225, 230, 238)
    button_To_Style.FlatAppearance.MouseOverBackColor = Color.FromArgb(243, 245, 248)
    button_To_Style.FlatAppearance.MouseDownBackColor = Color.FromArgb(232, 238, 246)
    Return
  End Sub

  ''' <summary>
  ''' Button_New is the only primary button; the select-all, refresh and close buttons use the white
  ''' secondary style.
  ''' </summary>
  Private Sub Button_CHAMPIONS()
    Call Apply_Button_Style(Me.Button_New, True)
    Call Apply_Button_Style(Me.SelectAllButton, False)
    Call Apply_Button_Style(Me.RefreshButton, False)
    Call Apply_Button_Style(Me.CloseButton, False)
    Return
  End Sub

  ''' <summary>
  ''' Each handler is attached once here. Calling this method a second time would attach every
  ''' handler again, and each action would then run twice per click.
  ''' </summary>
  Private Sub Register_EventHandlers()
    AddHandler Me.Button_New.Click, AddressOf Me.Install_Selected_Modules
    AddHandler Me.SelectAllButton.Click, AddressOf Me.Select_All_Modules
    AddHandler Me.RefreshButton.Click, AddressOf Me.Refresh_Modules
    ' The download workers check IsDisposed before posting back, so closing the form while icons
    ' are still loading is tolerated.
    AddHandler Me.CloseButton.Click, Sub(sender, e) Me.Close()

    'Gestion des combobox de version dans la DataGridView
    '
    'CurrentCellDirtyStateChanged: commit immédiat de la cellule en cours d'édition.
    'CellValueChanged: met à jour la version choisie dans la ligne liée.
    'DataError: neutralise les exceptions de cellule pour éviter un MessageBox intempestif.
    AddHandler Me.CatalogGrid.CurrentCellDirtyStateChanged, AddressOf Me.Commit_ComboBox_Edit
    AddHandler Me.CatalogGrid.CellValueChanged, AddressOf Me.CatalogGrid_CellValueChanged
    AddHandler Me.CatalogGrid.DataError, AddressOf Me.CatalogGrid_DataError
    Return
  End Sub

  'Neutralise les erreurs de cellule (ex : valeur de combobox absente de la liste).
  Private Sub CatalogGrid_DataError(sender As Object, e As DataGridViewDataErrorEventArgs)
    ' With ThrowException set to False the grid does not raise the error. A value that is missing
    ' from a combo cell's item list is therefore dropped silently instead of being shown to the
    ' user.
    e.ThrowException = False
    Return
  End Sub

  'Sélectionne toutes les lignes, tout de suite puis après le traitement des messages en attente.
  '
  Private Sub Select_All_Modules(sender As Object, e As EventArgs)
    ' The second pass is queued on the grid's message loop, so it runs after the current click has
    ' been processed and reapplies the selection if anything queued earlier changed it. When
    ' CatalogGrid is Nothing, the null-conditional skips the queued pass.
    Try
      Call Me.MultiSelect_Line()
      Me.CatalogGrid?.BeginInvoke(New MethodInvoker(Sub() Me.MultiSelect_Line()))
    Catch ex As Exception
      Call FileAndHashHelpers.WriteLogEntry(E_Level.Warning, String.Format("", ex.Message))
    End Try
    Return
  End Sub

  '-----------------------------------------------------------------------------------STYLE----

  'Sélectionne toutes les lignes de la grille.
  '
  Private Sub MultiSelect_Line()
    ' An open cell edit is ended first, so a half-edited version combo is settled before the
    ' selection moves; if that fails, selection still goes ahead. An empty or missing grid returns
    ' at once.
    Try
      If Me.CatalogGrid Is Nothing OrElse Me.CatalogGrid.RowCount = 0 Then Return

      Try
        Me.CatalogGrid.EndEdit()
      Catch
      End Try

      Me.CatalogGrid.ClearSelection()
      For Each row As DataGridViewRow In Me.CatalogGrid.Rows
        row.Selected = True
      Next
    Catch ex As Exception
      Call FileAndHashHelpers.WriteLogEntry(E_Level.Warning, $"multiselect ligne: {ex.Message}")
    End Try
    Return
  End Sub

  '-----------------------------------------------------------------------------------EVENTS----

  'Commit immédiat de l'édition d'un combobox dans la DataGridView dès qu'une valeur
  'change, ce qui déclenche CellValueChanged sans attendre que le focus quitte la cellule.
  Private Sub Commit_ComboBox_Edit(sender As Object, e As EventArgs)
    ' CommitEdit clears the dirty flag, which raises this event a second time. The
    ' IsCurrentCellDirty check makes that second call do nothing.
    Try
      If (Me.CatalogGrid IsNot Nothing) AndAlso Me.CatalogGrid.IsCurrentCellDirty Then _
         Me.CatalogGrid.CommitEdit(DataGridViewDataErrorContexts.Commit)
    Catch ex As Exception
      Call FileAndHashHelpers.WriteLogEntry(E_Level.Error, $"commit combo: {ex.Message}")
    End Try
    Return
  End Sub

  'Met à jour la version choisie par l'utilisateur dans la ligne liée (CatalogRow),
  'en lisant la valeur courante de la combobox de la cellule éditée.
  Private Sub CatalogGrid_CellValueChanged(sender As Object, e As DataGridViewCellEventArgs)
    ' Negative indices come from header cells and are skipped, and only the column named "Version"
    ' is handled. A blank selection leaves the row's Version unchanged. The installs later read
    ' the text stored here from CatalogRow.Version.
    Try
      If (e.RowIndex < 0 OrElse e.ColumnIndex < 0) Then Exit Sub
      If Not String.Equals(Me.CatalogGrid.Columns(e.ColumnIndex).Name, "Version", StringComparison.Ordinal) Then Exit Sub

      Dim dataBoundItem As CatalogRow = TryCast(Me.CatalogGrid.Rows(e.RowIndex).DataBoundItem, CatalogRow)
      Dim cell = TryCast(Me.CatalogGrid.Rows(e.RowIndex).Cells(e.ColumnIndex), DataGridViewComboBoxCell)

      If (dataBoundItem Is Nothing OrElse cell Is Nothing) Then Exit Sub

      Dim selected_Version As String = TryCast(cell.Value, String)

      If Not FileAndHashHelpers.IsBlank(selected_Version) Then dataBoundItem.Version = selected_Version
    Catch ex As Exception
      Call FileAndHashHelpers.WriteLogEntry(E_Level.Error, $"CellValueChanged: {ex.Message}")
    End Try
    Return
  End Sub

  'Recharge du catalogue: handler simple relié au bouton de rafraîchissement.
  Private Sub Refresh_Modules(sender As Object, e As EventArgs)
    ' Running Load_Modules again drops the current rows and selection and rebuilds them from a
    ' fresh catalogue call.
    Call Me.Load_Modules()
    Return
  End Sub

  'Charger les modules dans la DataGridView de la fenêtre
  '
  Private Sub Load_Modules()
    ' Works in two phases. On the UI thread it binds an empty list, checks the broker, resolves
    ' the provider and gathers the installed and loaded ids. A worker then calls the provider, and
    ' a BeginInvoke callback re-enables the buttons and hands the result to Fill_Modules_Grid. The
    ' install and refresh buttons stay disabled in between, so no second load or install can start
    ' against rows about to be replaced. A missing broker or provider leaves the grid empty, with
    ' only the status text reporting it.
    Try
      Me.StatusLabel.Text = "Chargement du catalogue"

      Me.Rows = New BindingList(Of CatalogRow)()
      Me.CatalogGrid.DataSource = Me.Rows

      If Me.oBroker Is Nothing Then

        Me.StatusLabel.Text = "Erreur: Broker non initialisé"

        Return
      End If

      ' TryCast gives Nothing when the key is not registered or was registered with another
      ' delegate signature, and both cases are reported the same way.
      Dim catalog_Provider As Func(Of List(Of C_CatalogItem)) = TryCast(Me.oBroker.Resolve("bridge_ia_dispo_git"), Func(Of List(Of C_CatalogItem)))

      If catalog_Provider Is Nothing Then
        Me.StatusLabel.Text = "Erreur: fournisseur du catalogue non initialisé"
        Return
      End If

      ' Both sets are gathered here on the UI thread, before the worker starts. The worker only
      ' calls the provider, and the sets are read again only in the UI callback.
      Dim installed_Ids As HashSet(Of String) = Me.Collect_Available_Modules_Id()
      Dim loaded_Ids As HashSet(Of String) = Me.Collect_Loaded_Modules_Id()

      Me.Button_New.Enabled = False
      Me.RefreshButton.Enabled = False

      'Chargement du catalogue en arrière-plan, puis remplissage de la grille sur le thread UI
      '
      Task.Run(Sub()
                 Dim list_Catalog_Items As List(Of C_CatalogItem) = Nothing
                 Dim catalog_Load_Error As String = Nothing

                 Try
                   ' The provider runs off the UI thread and may wait on the network. An exception
                   ' is reduced to its message, which the callback only tests for Nothing.
                   list_Catalog_Items = catalog_Provider.Invoke()
                 Catch ex As Exception
                   catalog_Load_Error = ex.Message
                   Call FileAndHashHelpers.WriteLogEntry(E_Level.Warning, String.Format("Erreur_Chargement_Catalogue", ex.Message))
                 End Try

                 ' Sends the result back to the UI thread. The buttons are re-enabled first, so
                 ' even a failed load leaves the form usable.
                 Me.BeginInvoke(New MethodInvoker(Sub()
                                                     Try
                                                       Me.Button_New.Enabled = True
                                                       Me.RefreshButton.Enabled = True

                                                       ' Only an exception counts as a failure here. A
                                                       ' provider that returns Nothing reaches
                                                       ' Fill_Modules_Grid, which then reports 0 modules.
                                                       If catalog_Load_Error IsNot Nothing Then
                                                         Me.StatusLabel.Text = "Erreur: loadModules()"

                                                         Return
                                                       End If

                                                       Call Me.Fill_Modules_Grid(list_Catalog_Items, installed_Ids, loaded_Ids)

                                                     Catch ex As Exception
                                                       Call FileAndHashHelpers.WriteLogEntry(E_Level.Error, String.Format("Erreur_Affichage_Modules", ex.Message))
                                                     End Try
                                                   End Sub))
               End Sub)

    Catch ex As Exception
      Me.StatusLabel.Text = "Erreur: loadModules()"
      Call FileAndHashHelpers.WriteLogEntry(E_Level.Error, $"loadModules: {ex.Message}")
    End Try
    Return
  End Sub

  'Remplit la grille avec les modules reçus du fournisseur du catalogue,
  'puis applique le style et les colonnes (versions, icônes).
  '
  Private Sub Fill_Modules_Grid(catalogItems As List(Of C_CatalogItem), installed_Ids As HashSet(Of String), loaded_Ids As HashSet(Of String))
    ' Adds one CatalogRow per catalogue item, then decorates the grid in a fixed order: column
    ' styling, the Version combo column (which needs the rows to exist so it can fill each cell's
    ' list), the icon column, then the icons. Each row starts with LatestRev as its chosen
    ' version. For example, an item with no AvailableVersions and LatestRev "2.1.0" gets the
    ' one-entry list {"2.1.0"}. Its title falls back to its ModuleId when blank.
    Try
      If catalogItems IsNot Nothing Then

        For Each Module_Item As C_CatalogItem In catalogItems

          Dim Available_Versions As List(Of String) = Module_Item.AvailableVersions

          If Available_Versions Is Nothing OrElse Available_Versions.Count = 0 Then
            Available_Versions = New List(Of String) From {Module_Item.LatestRev}
          End If

          ' Installed only means that a folder named after the module id exists under the modules
          ' root, matched without regard to case; the folder's contents are not checked.
          Dim Is_Installed As Boolean = installed_Ids.Contains(Module_Item.ModuleId)
          ' For an installed module with no parsable V folder this is empty. The install paths
          ' then treat any chosen version as a version change, because the chosen version differs
          ' from an empty installed version.
          Dim Installed_Version As String = If(Is_Installed, Get_Installed_Version_On_Disk(Module_Item.ModuleId, Module_Item.Runtime), String.Empty)

          Me.Rows.Add(New CatalogRow With {
             .ModuleId = Module_Item.ModuleId,
             .Title = If(FileAndHashHelpers.IsBlank(Module_Item.Title), Module_Item.ModuleId, Module_Item.Title),
             .Version = Module_Item.LatestRev,
             .Description = Module_Item.Description,
             .Installed = Is_Installed,
             .InstalledVersion = Installed_Version,
             .IsLoaded = loaded_Ids.Contains(Module_Item.ModuleId),
             .Runtime = Module_Item.Runtime,
             .BuiltAt = Module_Item.BuiltAt,
             .AvailableVersions = Available_Versions,
             .LatestRev = Module_Item.LatestRev
             })

        Next
      End If

      Me.CatalogGrid.DataSource = Me.Rows

      ' This block has its own Try, so a failure in styling, the combo column or the icons still
      ' lets the status show the module count.
      Try
        Call SetupGridStyle()
        Call Set_MultiSelect_ComboBox_Version()
        Call Ensure_Icons_Column()

        If catalogItems IsNot Nothing Then
          Call Add_Icons_Column_With_Icons(catalogItems, installed_Ids)
        End If
      Catch ex As Exception
        Call FileAndHashHelpers.WriteLogEntry(E_Level.Warning, $"Post-update grid outils: {ex.Message}")
      End Try

      ' Counts the rows in the list, so an item listed twice by the catalogue is counted twice.
      Me.StatusLabel.Text = $"{Me.Rows.Count} modules"

    Catch ex As Exception
      Me.StatusLabel.Text = "Erreur: loadModules()"
      Call FileAndHashHelpers.WriteLogEntry(E_Level.Error, $"loadModules: {ex.Message}")
    End Try
    Return
  End Sub

  'Style de la DataGridView et de ses colonnes.
  '
  Private Sub SetupGridStyle()
    ' Minimum widths are scaled by CurrentAutoScaleDimensions.Width, read as a DPI against a base
    ' of 96, with 96 used when it reports 0. At 144 the factor is 1.5, so the minimums become 270
    ' for ModuleId, 165 for Version, 360 for Title and 120 for InstalledVersion. Every step is
    ' guarded by Columns.Contains, so this can run on an empty grid, before data arrives, or again
    ' from OnFontChanged.
    If Me.CatalogGrid Is Nothing Then Return

    'DPI effectif de la fenêtre
    '
    Dim dpi_Value As Single = If(Me.CurrentAutoScaleDimensions.Width > 0, Me.CurrentAutoScaleDimensions.Width, 96.0F)
    Dim dpi_Scale_Factor As Single = dpi_Value / 96.0F
    Dim scale_Width As Func(Of Integer, Integer) = Function(base_Width As Integer) CInt(base_Width * dpi_Scale_Factor)

    Me.CatalogGrid.AutoSizeRowsMode = DataGridViewAutoSizeRowsMode.AllCellsExceptHeaders

    '-----------------------------------------------------------------
    'Masquage de la colonne autogénérée "Installed"

    If Me.CatalogGrid.Columns.Contains("Installed") Then Me.CatalogGrid.Columns("Installed").Visible = False

    '-----------------------------------------------------------------
    'Dimension des colonnes autogénérées, mise à l'échelle du DPI

    If Me.CatalogGrid.Columns.Contains("ModuleId") Then

      ' ModuleId, Title and InstalledVersion are made read-only. Version is not locked here, and
      ' the combo column that later replaces it must stay editable.
      Me.CatalogGrid.Columns("ModuleId").AutoSizeMode = DataGridViewAutoSizeColumnMode.AllCells
      Me.CatalogGrid.Columns("ModuleId").MinimumWidth = scale_Width(180)
      Me.CatalogGrid.Columns("ModuleId").DefaultCellStyle.Font = New Font("Segoe UI", 9.0F, FontStyle.Bold)
      Me.CatalogGrid.Columns("ModuleId").ReadOnly = True

    End If

    If Me.CatalogGrid.Columns.Contains("Version") Then
      Me.CatalogGrid.Columns("Version").AutoSizeMode = DataGridViewAutoSizeColumnMode.AllCells
      Me.CatalogGrid.Columns("Version").MinimumWidth = scale_Width(110)
    End If

    If Me.CatalogGrid.Columns.Contains("Title") Then
      ' Title takes the width left after the other columns and does not wrap, so a long title is
      ' cut off instead of making its row taller.
      Me.CatalogGrid.Columns("Title").AutoSizeMode = DataGridViewAutoSizeColumnMode.Fill
      Me.CatalogGrid.Columns("Title").MinimumWidth = scale_Width(240)
      Me.CatalogGrid.Columns("Title").DefaultCellStyle.WrapMode = DataGridViewTriState.[False]
      Me.CatalogGrid.Columns("Title").ReadOnly = True
    End If

    If Me.CatalogGrid.Columns.Contains("InstalledVersion") Then
      ' Sized to its header text rather than its cells, with the scaled minimum as a floor.
      Me.CatalogGrid.Columns("InstalledVersion").AutoSizeMode = DataGridViewAutoSizeColumnMode.ColumnHeader
      Me.CatalogGrid.Columns("InstalledVersion").MinimumWidth = scale_Width(80)
      Me.CatalogGrid.Columns("InstalledVersion").ReadOnly = True
    End If

    '-----------------------------------------------
    'Changer les noms de colonne automatiquement générés par DataGridView

    For Each gridColumn As DataGridViewColumn In Me.CatalogGrid.Columns
      Try
        ' Headers are looked up in the "#Lst#" table under "DataGridView_Modules_<column
        ' name>_Header", so "Title" looks up "DataGridView_Modules_Title_Header". An empty or
        ' Nothing translation keeps the current header, and a failed lookup skips only that
        ' column. In Fill_Modules_Grid this runs before the Version column is swapped and the
        ' Icons column added, so those two are translated only by a later call such as
        ' OnFontChanged.
        Dim Column_Header_Text As String = Localization.Translate("#Lst#", "DataGridView_Modules_" & gridColumn.Name & "_Header", Nothing)

        If Not String.IsNullOrEmpty(Column_Header_Text) Then gridColumn.HeaderText = Column_Header_Text

      Catch
      End Try
    Next
    Return
  End Sub

  ''' <summary>
  ''' Reapplies the scaled widths and fonts after a font change. The Nothing check in SetupGridStyle
  ''' covers a call made before the designer has created the grid, and errors are swallowed so a
  ''' font change never fails.
  ''' </summary>
  Protected Overrides Sub OnFontChanged(e As EventArgs)
    MyBase.OnFontChanged(e)

    Try
      Call SetupGridStyle()
    Catch
    End Try

    Return
  End Sub

  '-------------------------------------------------------------------CURSEUR SPÉCIAL------------------------------------

  'Active ou désactive l'état occupé de la fenêtre (curseur, boutons, spinner, statut)
  '
  Private Sub Set_Busy_State(is_Busy As Boolean, status_Text As String)
    ' Only the install, select-all and refresh buttons are disabled; CloseButton stays usable
    ' during an install. Leaving the busy state restores the caption that the busy state replaced
    ' on Button_New. Both install paths call this with True before starting their worker and with
    ' False first thing in the UI callback, so the busy state ends whatever the result.
    Try
      If is_Busy Then
        'Affichage du spinner
        '
        Me.Cursor = Cursors.WaitCursor
        Me.Button_New.Enabled = False
        Me.SelectAllButton.Enabled = False
        Me.RefreshButton.Enabled = False
        Me.Button_New.Text = "Téléchargement…"
        Me.StatusLabel.Text = status_Text
        Me.BusyBar.Visible = True

      Else
        'Masquage du spinner
        '
        Me.Cursor = Cursors.Default
        Me.Button_New.Enabled = True
        Me.SelectAllButton.Enabled = True
        Me.RefreshButton.Enabled = True
        Me.Button_New.Text = "Installer les modules sélectionnés"

        'Ne pas écraser le statut courant si aucun texte n'est fourni
        '
        If Not FileAndHashHelpers.IsBlank(status_Text) Then Me.StatusLabel.Text = status_Text
        Me.BusyBar.Visible = False
      End If
    Catch ex As Exception
      Call FileAndHashHelpers.WriteLogEntry(E_Level.Warning, $"Set_Busy_State: {ex.Message}")
    End Try
    Return
  End Sub

#End Region

#Region "Modules installés + chargés"

  'Identifiants des modules présents dans le dossier des modules.
  '
  Private Function Collect_Available_Modules_Id() As HashSet(Of String)
    ' Returns the names of the immediate subfolders of the modules root, compared without regard
    ' to case. A missing root gives an empty set. An exception stops the scan and returns whatever
    ' was added before it, so the remaining rows then show as not installed.
    Dim installed_Ids As New HashSet(Of String)(StringComparer.OrdinalIgnoreCase)

    Try
      Dim modules_Root As String = LorlatoLib.f_modulesRoot()

      If Not QuaneRia.oGF.f_Directory_exists(modules_Root) Then Return installed_Ids

      For Each module_Directory As String In Directory.GetDirectories(modules_Root)
        installed_Ids.Add(QuaneRia.oGF.f_FileNameWithExtension(module_Directory))
      Next
    Catch
    End Try

    Return installed_Ids
  End Function

  'Version installée la plus récente d'un module (dossiers "V<version>[_suffixe]").
  '
  Private Shared Function Get_Installed_Version_On_Disk(module_Id As String, module_Runtime As String) As String
    ' Scans <modules root>\<id>\<runtime> for V folders and returns the version text of the
    ' highest one, without the V and without any suffix. A blank id, no matching folder or any
    ' exception gives an empty string, and a Nothing runtime scans <modules root>\<id> itself.
    ' Only a strictly greater version replaces the current best, so of "V1.4.2" and "V1.4.2_beta"
    ' the folder listed first is kept.
    Try
      If FileAndHashHelpers.IsBlank(module_Id) Then Return String.Empty

      Dim runtime_Directory As String = Path.Combine(LorlatoLib.f_modulesRoot(), module_Id, If(module_Runtime, String.Empty))

      If Not QuaneRia.oGF.f_Directory_exists(runtime_Directory) Then Return String.Empty

      Dim base_Version As Version = Nothing
      Dim version_Suffix As String = String.Empty

      For Each version_Directory As String In Directory.GetDirectories(runtime_Directory)
        Dim version_Folder_Name As String = QuaneRia.oGF.f_FileNameWithExtension(version_Directory)

        If Not String.IsNullOrEmpty(version_Folder_Name) AndAlso version_Folder_Name.StartsWith("V", StringComparison.OrdinalIgnoreCase) Then
          ' Folder layout is Modules\<id>\<runtime>\V<version>[_suffix]. "V1.4.2_beta" gives
          ' "1.4.2", and "v1.4.2_20250101" too. "V1.10.0" beats "V1.9.3" because Version compares
          ' numbers, not text. One-part names like "V3" and names like "V_x" fail to parse and are
          ' skipped.
          Dim version_Candidate As String = version_Folder_Name.Substring(1)
          Dim underscore_Index As Integer = version_Candidate.IndexOf("_"c)

          If underscore_Index > 0 Then version_Candidate = version_Candidate.Substring(0, underscore_Index)

          Dim version_Parsed As Version = Nothing

          If Version.TryParse(version_Candidate, version_Parsed) Then
            If (base_Version Is Nothing) OrElse (version_Parsed > base_Version) Then
              base_Version = version_Parsed
              version_Suffix = version_Candidate
            End If
          End If
        End If
      Next

      Return version_Suffix
    Catch
      Return String.Empty
    End Try
  End Function

  'Identifiants des modules actuellement chargés, fournis par le broker.
  '
  Private Function Collect_Loaded_Modules_Id() As HashSet(Of String)
    ' Only the keys of the snapshot are used; the info values are ignored and blank keys skipped.
    ' A missing broker, an unregistered key, a Nothing snapshot or an exception all give an empty
    ' set. Every row then shows as not loaded, so a successful single install will try to activate
    ' its module.
    Dim loaded_Ids As New HashSet(Of String)(StringComparer.OrdinalIgnoreCase)

    Try
      If Me.oBroker Is Nothing Then Return loaded_Ids

      Dim loaded_Provider As Func(Of Dictionary(Of String, C_ModuleInfo)) = TryCast(Me.oBroker.Resolve("Modules:InfoSnapshot"), Func(Of Dictionary(Of String, C_ModuleInfo)))

      If loaded_Provider Is Nothing Then Return loaded_Ids

      Dim loaded_Modules As Dictionary(Of String, C_ModuleInfo) = loaded_Provider.Invoke()

      If loaded_Modules Is Nothing Then Return loaded_Ids

      For Each loaded_Entry As KeyValuePair(Of String, C_ModuleInfo) In loaded_Modules
        If Not FileAndHashHelpers.IsBlank(loaded_Entry.Key) Then loaded_Ids.Add(loaded_Entry.Key)
      Next
    Catch
    End Try

    Return loaded_Ids
  End Function

#End Region

#Region "Combobox des versions"

  'La combobox de version d'installation des modules dans la grille.
  '
  Private Sub Set_MultiSelect_ComboBox_Version()
    Try
      If Me.CatalogGrid Is Nothing OrElse Not Me.CatalogGrid.Columns.Contains("Version") Then _
         Return

      Dim old_column = Me.CatalogGrid.Columns("Version")

      If TypeOf old_column Is DataGridViewComboBoxColumn Then
        Call Populate_Version_ComboBoxes()
        Return
      End If

      'Remplacement par une colonne ComboBox (au même index pour préserver l'ordre)
      '
      Dim column_Index As Integer = old_column.Index

      ' The index was read before the removal and the new column goes back in at that index, so
      ' Version keeps its place between its neighbours.
      Me.CatalogGrid.Columns.Remove(old_column)

      Dim dpiScale As Single = If(Me.CurrentAutoScaleDimensions.Width > 0, Me.CurrentAutoScaleDimensions.Width, 96.0F)
      ' Uses the same scaling as SetupGridStyle. At 120 the minimum and starting width are
      ' CInt(110 × 1.25), which is 137.5 rounded to the even 138.
      Dim Combo_Minimum_Width As Integer = CInt(110 * (dpiScale / 96.0F))

      Dim combo_Column As New DataGridViewComboBoxColumn() With {
           .Name = "Version",
           .HeaderText = "Version",
           .DataPropertyName = "Version",
           .DisplayStyle = DataGridViewComboBoxDisplayStyle.DropDownButton,
           .FlatStyle = FlatStyle.Flat,
           .SortMode = DataGridViewColumnSortMode.NotSortable,
           .AutoSizeMode = DataGridViewAutoSizeColumnMode.AllCells,
           .MinimumWidth = Combo_Minimum_Width,
           .Width = Combo_Minimum_Width
        }
      Me.CatalogGrid.Columns.Insert(column_Index, combo_Column)

      Call Populate_Version_ComboBoxes()

    Catch ex As Exception
      Call FileAndHashHelpers.WriteLogEntry(E_Level.Warning, $"MultiSelect_ComboBox_Version: {ex.Message}")
    End Try
    Return
  End Sub

  'Remplit la combobox de version de chaque module à partir de la liste
  'des versions disponibles (AvailableVersions) et sélectionne la version de la ligne,
  'ou à défaut la première de la liste.
  '
  Private Sub Populate_Version_ComboBoxes()
    ' Refills the combo of every bound row from its AvailableVersions, skipping blanks and
    ' repeats. If that leaves the list empty, the row's Version becomes the only entry. The row's
    ' Version is selected when it is in the list, otherwise the first entry. For example, {"2.0",
    ' "1.9", "2.0", ""} with Version "1.9" gives the items 2.0 and 1.9 and selects 1.9, while
    ' Version "3.0" selects 2.0. Rows not bound to a CatalogRow, or without a combo cell, are
    ' skipped.
    Dim combo_Cell As DataGridViewComboBoxCell
    Dim Data_Bound_Item As CatalogRow
    Dim rowIndex As Integer

    Try
      If Me.CatalogGrid Is Nothing OrElse Me.Rows Is Nothing Then Exit Sub

      If Not Me.CatalogGrid.Columns.Contains("Version") Then Exit Sub

      For rowIndex = 0 To Me.CatalogGrid.Rows.Count - 1

        Data_Bound_Item = TryCast(Me.CatalogGrid.Rows(rowIndex).DataBoundItem, CatalogRow)

        If Data_Bound_Item Is Nothing Then Continue For

        combo_Cell = TryCast(Me.CatalogGrid.Rows(rowIndex).Cells("Version"), DataGridViewComboBoxCell)

        If combo_Cell Is Nothing Then Continue For

        'Définir les éléments possibles dans le combo

        combo_Cell.Value = Nothing
        combo_Cell.Items.Clear()

        If Data_Bound_Item.AvailableVersions IsNot Nothing Then
          For Each version_string As String In Data_Bound_Item.AvailableVersions
            ' Repeats are found by exact, case-sensitive string equality, so "2.0" and "2.0.0"
            ' both stay in the list.
            If FileAndHashHelpers.IsBlank(version_string) OrElse combo_Cell.Items.Contains(version_string) Then Continue For
            combo_Cell.Items.Add(version_string)
          Next
        End If

        If (combo_Cell.Items.Count = 0) AndAlso Not FileAndHashHelpers.IsBlank(Data_Bound_Item.Version) Then combo_Cell.Items.Add(Data_Bound_Item.Version)

        'Définir la valeur à afficher dans le menu déroulant du combo

        If Not FileAndHashHelpers.IsBlank(Data_Bound_Item.Version) AndAlso
           combo_Cell.Items.Contains(Data_Bound_Item.Version) Then
          combo_Cell.Value = Data_Bound_Item.Version
        ElseIf combo_Cell.Items.Count > 0 Then
          combo_Cell.Value = combo_Cell.Items(0)
        End If

      Next

      'Redessiner la colonne des versions
      '
      Try
        If Me.CatalogGrid.Columns.Contains("Version") Then
          Me.CatalogGrid.InvalidateColumn(Me.CatalogGrid.Columns("Version").Index)
        End If
      Catch
      End Try

    Catch ex As Exception
      Call FileAndHashHelpers.WriteLogEntry(E_Level.Warning, $"Populate_Version_ComboBoxes: {ex.Message}")
    End Try
    Return
  End Sub

  ''' <summary>
  ''' Runs for the CreateHandle call in the constructor and again whenever the handle is recreated,
  ''' so the window chrome is reapplied to every new handle. A failure leaves the default chrome.
  ''' </summary>
  Protected Overrides Sub OnHandleCreated(e As EventArgs)
    MyBase.OnHandleCreated(e)

    Try
      M_FormStyle.s_applyWindowChrome(Me)

    Catch
    End Try
    Return
  End Sub

  ''' <summary>
  ''' Runs after the first show. It applies the form style, then rebuilds the version combos of any
  ''' rows already bound, which covers a catalogue that arrived before the window appeared. A
  ''' catalogue that arrives later has its combos filled by Fill_Modules_Grid.
  ''' </summary>
  Protected Overrides Sub OnShown(e As EventArgs)
    MyBase.OnShown(e)

    Try
      Try
        M_FormStyle.s_apply(Me)

      Catch
      End Try

      Call Populate_Version_ComboBoxes()

    Catch ex As Exception
      Call FileAndHashHelpers.WriteLogEntry(E_Level.Warning, $"PostShow: {ex.Message}")
    End Try
    Return
  End Sub

#End Region

#Region "Thumbnails"

  'Colonne "Icons" : créée si absente, et hauteur minimale des lignes adaptée au DPI.
  '
  Private Sub Ensure_Icons_Column()
    ' Inserts the image column at position 0 when it is missing, 32 units wide after scaling, and
    ' raises every row's minimum height to 44 scaled so the icons have room. At 120 that is 40
    ' wide and 55 high. If a column named "Icons" exists but is not an image column, the method
    ' returns without changing any row height.
    Dim imageColumn As DataGridViewImageColumn

    Try

      If Me.CatalogGrid Is Nothing Then Return

      Dim dpiScale As Single = If(Me.CurrentAutoScaleDimensions.Width > 0, Me.CurrentAutoScaleDimensions.Width, 96.0F)
      Dim icon_Scale_Factor As Single = dpiScale / 96.0F
      Dim scale_Size As Func(Of Integer, Integer) = Function(base_Size As Integer) CInt(base_Size * icon_Scale_Factor)

      If Me.CatalogGrid.Columns.Contains("Icons") Then
        imageColumn = TryCast(Me.CatalogGrid.Columns("Icons"), DataGridViewImageColumn)

        If imageColumn Is Nothing Then Return

      Else
        imageColumn = New DataGridViewImageColumn() With {
          .Name = "Icons",
          .HeaderText = String.Empty,
          .Width = scale_Size(32),
          .ImageLayout = DataGridViewImageCellLayout.Zoom,
          .Resizable = DataGridViewTriState.[False],
          .SortMode = DataGridViewColumnSortMode.NotSortable,
          .ReadOnly = True
        }

        ' With a Nothing NullValue, a row without an icon stays blank instead of showing the
        ' grid's default missing-image glyph.
        imageColumn.DefaultCellStyle.NullValue = Nothing
        imageColumn.DefaultCellStyle.Alignment = DataGridViewContentAlignment.MiddleCenter
        imageColumn.DefaultCellStyle.Padding = New Padding(1, 1, 1, 1)

        Me.CatalogGrid.Columns.Insert(0, imageColumn)
      End If

      Dim row_Height As Integer = scale_Size(44)

      ' The template applies to rows added later. The loop below updates the rows already present,
      ' which a template change does not reach.
      Me.CatalogGrid.RowTemplate.MinimumHeight = row_Height

      'Appliquer à toutes les lignes déjà présentes
      '
      For Each row As DataGridViewRow In Me.CatalogGrid.Rows
        If row.MinimumHeight <> row_Height Then row.MinimumHeight = row_Height
      Next

    Catch ex As Exception
      Call FileAndHashHelpers.WriteLogEntry(E_Level.Warning, $"Ensure_Thumbnail_Column: {ex.Message}")
    End Try
    Return
  End Sub

  'Icône de chaque module : ressource locale pour les modules installés, sinon
  'téléchargement (avec cache par URL), sinon placeholder.
  '
  Private Sub Add_Icons_Column_With_Icons(catalogItems As List(Of C_CatalogItem), installed_Ids As HashSet(Of String))
    ' Picks each module's icon in this order: the local image resource when the module is
    ' installed, then the shared cache by IconUrl, then a background download, then the
    ' placeholder. Cache hits and placeholders are applied at once. Downloads post back to the UI
    ' thread when they finish, so icons can appear after the grid is shown and in any order. A
    ' module with a blank id gets no icon.
    Try
      If catalogItems Is Nothing OrElse catalogItems.Count = 0 Then Return

      ' Captured so the worker can check IsHandleCreated and IsDisposed on the form before it
      ' posts back.
      Dim owner_Form As CatalogForm = Me
      Dim known_Ids As HashSet(Of String) = If(installed_Ids, New HashSet(Of String)(StringComparer.OrdinalIgnoreCase))

      For Each Module_Item As C_CatalogItem In catalogItems

        Dim Module_Id As String = Module_Item.ModuleId
        Dim Icon_Url As String = If(Module_Item.IconUrl, String.Empty)

        If FileAndHashHelpers.IsBlank(Module_Id) Then Continue For

        ' An installed module whose local resource cannot be loaded falls through to the URL path
        ' like any other module.
        If known_Ids.Contains(Module_Id) Then
          Dim local_Icon As Image = MainForm.LoadImageResource(Module_Id)

          If local_Icon IsNot Nothing Then
            Dim transparent_Icon As Image = MainForm.MakeEdgeColorTransparent(local_Icon)
            ' If MakeEdgeColorTransparent returns Nothing, the original image is used.
            Call Me.Thumbnail_Row_Update(Module_Id, If(transparent_Icon, local_Icon))
            Continue For
          End If
        End If

        If Not FileAndHashHelpers.IsBlank(Icon_Url) Then
          Dim cached_Icon As Image = Nothing

          If Thumbnail_Cache.TryGetValue(Icon_Url, cached_Icon) Then
            Call Me.Thumbnail_Row_Update(Module_Id, cached_Icon)
          Else
            Task.Run(Async Function()
                       Dim downloaded_Icon As Image = Nothing

                       Try
                         ' ConfigureAwait(False) keeps the rest of the worker off the UI thread,
                         ' so decoding and the transparency work happen on the pool thread.
                         Dim icon_Bytes As Byte() = Await http_Catalog.GetByteArrayAsync(Icon_Url).ConfigureAwait(False)

                         If icon_Bytes IsNot Nothing AndAlso icon_Bytes.Length > 0 Then
                           Using icon_Stream As New MemoryStream(icon_Bytes)
                             Using icon_Bitmap As New Bitmap(icon_Stream)
                               ' The bitmap is copied before its stream is disposed, because a
                               ' GDI+ bitmap built from a stream needs that stream for as long as
                               ' it lives; the copy does not.
                               downloaded_Icon = MainForm.MakeEdgeColorTransparent(New Bitmap(icon_Bitmap))
                             End Using
                           End Using
                         End If
                       Catch
                         ' Any network, timeout or decode error leads to the placeholder below,
                         ' and nothing is cached for that URL.
                         downloaded_Icon = Nothing
                       End Try

                       If downloaded_Icon IsNot Nothing Then
                         Thumbnail_Cache.TryAdd(Icon_Url, downloaded_Icon)
                       Else
                         downloaded_Icon = Get_Placeholder()
                       End If

                       If downloaded_Icon IsNot Nothing Then
                         Try
                           ' The form may have closed while the download ran. This check, together
                           ' with the Catch, keeps a late result from throwing once the form is
                           ' gone.
                           If owner_Form.IsHandleCreated AndAlso Not owner_Form.IsDisposed Then
                             ' The row is looked up by id when the update arrives. If the grid was
                             ' reloaded in the meantime, the icon goes to the matching new row, or
                             ' nowhere if that module is no longer listed.
                             owner_Form.BeginInvoke(New MethodInvoker(Sub() Me.Thumbnail_Row_Update(Module_Id, downloaded_Icon)))
                           End If
                         Catch
                         End Try
                       End If
                     End Function)
          End If
        Else
          Dim placeholder_Image As Image = Get_Placeholder()

          If placeholder_Image IsNot Nothing Then Call Me.Thumbnail_Row_Update(Module_Id, placeholder_Image)
        End If

      Next

    Catch ex As Exception
      Call FileAndHashHelpers.WriteLogEntry(E_Level.Warning, $"Add_Icons_Column_With_Icons: {ex.Message}")
    End Try
    Return
  End Sub

  'Charge le placeholder la première fois seulement.
  '
  Private Shared Function Get_Placeholder() As Image
    ' The first caller does the whole load under the lock. Later callers, whether on the UI thread
    ' or a download worker, get the same result without a retry. Among the loaded assemblies it
    ' takes the one whose simple name matches this form's assembly and tries the 128 resource,
    ' then the 256 one, keeping the first that decodes. It stops after that assembly whether or
    ' not an image loaded.
    SyncLock Placeholder_Lock
    If Placeholder_Attempted Then Return Thumbnail_Placeholder

    Placeholder_Attempted = True

    Try
      For Each candidate As Reflection.Assembly In AppDomain.CurrentDomain.GetAssemblies()
        If candidate IsNot Nothing AndAlso
           String.Equals(candidate.GetName().Name, GetType(CatalogForm).Assembly.GetName().Name, StringComparison.OrdinalIgnoreCase) Then

          Dim resourcesToTry As String() = {
                "SolnoFen.Bridge.App_Icon_Placeholder_128.png",
                "SolnoFen.Bridge.App_Icon_Placeholder_256.png"
            }

          For Each resourceName As String In resourcesToTry
            Try
              Using Placeholder_Stream As Stream = candidate.GetManifestResourceStream(resourceName)

                If Placeholder_Stream IsNot Nothing Then

                  Using placeholder_Bitmap As New Bitmap(Placeholder_Stream)

                    Dim icon_Prepared As New Bitmap(placeholder_Bitmap)

                    ' The image is copied so it outlives both the stream and the disposed decoded
                    ' bitmap. If the transparency step returns Nothing, the untouched copy is
                    ' used.
                    Thumbnail_Placeholder = If(MainForm.MakeEdgeColorTransparent(icon_Prepared), icon_Prepared)

                    Return Thumbnail_Placeholder
                  End Using
                End If
              End Using
            Catch
            End Try
          Next

          Exit For
        End If
      Next

    Catch
    End Try

    Return Thumbnail_Placeholder
    End SyncLock
  End Function

  'Applique l'icône à la première ligne du module.
  '
  Private Sub Thumbnail_Row_Update(module_Id As String, thumbnail As Image)
    ' Scans the rows for the first CatalogRow whose ModuleId matches, ignoring case, so later rows
    ' with the same id never get an icon from here. Nothing changes when the Icons column is
    ' missing or the matching cell is not an image cell. All errors are swallowed, because this
    ' also runs from late download callbacks.
    Try
      If Me.CatalogGrid Is Nothing OrElse Not Me.CatalogGrid.Columns.Contains("Icons") Then _
         Return

      For Each Module_Row As DataGridViewRow In Me.CatalogGrid.Rows

        Dim Installer_Catalog_Row As CatalogRow = TryCast(Module_Row.DataBoundItem, CatalogRow)

        If Installer_Catalog_Row IsNot Nothing AndAlso
           String.Equals(Installer_Catalog_Row.ModuleId, module_Id, StringComparison.OrdinalIgnoreCase) Then

          Dim icon_Cell_To_Update As DataGridViewImageCell = TryCast(Module_Row.Cells("Icons"), DataGridViewImageCell)

          If icon_Cell_To_Update Is Nothing Then
            Exit For
          End If

          icon_Cell_To_Update.Value = thumbnail

          Exit For
        End If
      Next
    Catch
    End Try
    Return
  End Sub

#End Region

#Region "Installation des modules"

  'Installer le module sélectionné (ou plusieurs via Install_Several_Modules).
  '
  Private Sub Install_Selected_Modules(sender As Object, e As EventArgs)
    ' With no rows selected it only informs the user, and several rows go to
    ' Install_Several_Modules. A single row is classified first: installed at the same version is
    ' a reinstall, installed at another version is a version change, and not installed is a fresh
    ' install with no prompt. For example, InstalledVersion "1.9.0" with Version "2.1.0" is a
    ' change; both parse and 2.1.0 is greater, so the greater-than branch sets the direction text.
    ' The install handler then runs on a worker. A blank result means success; anything else is an
    ' error code or message.
    Try
      Dim selectedModules As List(Of CatalogRow) = Me.Selected_Modules_CatalogRow()

      If selectedModules Is Nothing OrElse selectedModules.Count = 0 Then
        MessageBox.Show(Me, "Aucun module sélectionné pour l'installation.", "Informations", MessageBoxButtons.OK, MessageBoxIcon.Information)
        Return
      End If

      If selectedModules.Count > 1 Then
        Call Me.Install_Several_Modules(selectedModules)
        Return
      End If

      Dim Module_Current As CatalogRow = selectedModules(0)
      Dim selected_Version As String = If(Module_Current.Version, String.Empty).Trim()
      Dim installed_Version As String = If(Module_Current.InstalledVersion, String.Empty).Trim()
      ' Both versions are trimmed and compared ignoring case, so " 2.1.0" and "2.1.0" count as the
      ' same version.
      Dim is_Same_Version As Boolean = Module_Current.Installed AndAlso String.Equals(selected_Version, installed_Version, StringComparison.OrdinalIgnoreCase)
      Dim is_Version_Change As Boolean = Module_Current.Installed AndAlso Not is_Same_Version

      'Confirmation d'une réinstallation ou d'un changement de version
      '
      If is_Same_Version Then
        If MessageBox.Show(Me, String.Format("", Module_Current.Title, installed_Version) & Environment.NewLine & Environment.NewLine & "" & Environment.NewLine & Environment.NewLine & "", "", MessageBoxButtons.YesNo, MessageBoxIcon.Question) <> DialogResult.Yes Then
          Return
        End If
      ElseIf is_Version_Change Then
        Dim change_Direction As String = ""

        Try
          Dim installed_Parsed As Version = Nothing
          Dim selected_Parsed As Version = Nothing

          ' When either version fails to parse, as a blank InstalledVersion does, change_Direction
          ' keeps its starting value.
          If Version.TryParse(installed_Version, installed_Parsed) AndAlso Version.TryParse(selected_Version, selected_Parsed) Then
            If selected_Parsed > installed_Parsed Then
              change_Direction = ""
            ElseIf selected_Parsed < installed_Parsed Then
              change_Direction = ""
            End If
          End If
        Catch
        End Try

        If MessageBox.Show(Me, String.Format("", Module_Current.Title, installed_Version) & Environment.NewLine & Environment.NewLine & String.Format("", change_Direction, selected_Version) & Environment.NewLine & Environment.NewLine & If(Module_Current.IsLoaded, "", ""), "Informations", MessageBoxButtons.YesNo, MessageBoxIcon.Question) <> DialogResult.Yes Then
          Return
        End If
      End If

      ' A missing broker returns here without any message, even though the user has already
      ' confirmed.
      If Me.oBroker Is Nothing Then Return

      Dim install_Handler As Func(Of C_CatalogItem, String) = TryCast(Me.oBroker.Resolve("install_GitHub_module"), Func(Of C_CatalogItem, String))

      If install_Handler Is Nothing Then
        Me.StatusLabel.Text = ""
        Return
      End If

      Call Me.Set_Busy_State(True, String.Format("", Module_Current.Title))

      ' Built from the row rather than the catalogue item, so the installer receives the version
      ' chosen in the combo as SelectedVersion. LatestRev falls back to that choice when the row
      ' has none.
      Dim Selected_Module_CatalogItem As New C_CatalogItem() With {
        .ModuleId = Module_Current.ModuleId,
        .Title = Module_Current.Title,
        .Description = Module_Current.Description,
        .Runtime = Module_Current.Runtime,
        .LatestRev = If(FileAndHashHelpers.IsBlank(Module_Current.LatestRev), Module_Current.Version, Module_Current.LatestRev),
        .BuiltAt = Module_Current.BuiltAt,
        .SelectedVersion = Module_Current.Version
      }
      ' Read once on the UI thread. The callback uses it to decide whether the module still needs
      ' to be activated.
      Dim was_Loaded As Boolean = Module_Current.IsLoaded

      'Action en arrière-plan, puis compte rendu sur le thread UI
      '
      Task.Run(Sub()
                 Dim install_Result As String = ""

                 Try
                   ' The installer runs off the UI thread. An exception becomes "<type>:
                   ' <message>", a non-blank result, so it is reported as a failure just like a
                   ' returned error.
                   install_Result = install_Handler.Invoke(Selected_Module_CatalogItem)
                 Catch ex As Exception
                   install_Result = ex.GetType().Name & ": " & ex.Message
                   Call FileAndHashHelpers.WriteLogEntry(E_Level.Error, String.Format("", ex.Message))
                 End Try

                 Me.BeginInvoke(New MethodInvoker(Sub()
                                                     Call Me.Set_Busy_State(False, String.Empty)

                                                     If FileAndHashHelpers.IsBlank(install_Result) Then
                                                       Dim load_Status As String
                                                       Dim report_Title As String
                                                       Dim report_Body As String
                                                       Dim report_Status As String

                                                       Try
                                                         ' The version is pinned only after a success.
                                                         ' If(LatestRev, selected) replaces only Nothing, not
                                                         ' a blank string. With LatestRev "2.1.0", choosing
                                                         ' "2.1.0" clears any pin, while choosing "1.9.0"
                                                         ' pins 1.9.0 with ForceVersion on. A settings
                                                         ' failure is logged and does not turn the install
                                                         ' into a failure.
                                                         Call Pin_Module_Version(Module_Current.ModuleId, selected_Version, If(Module_Current.LatestRev, selected_Version))
                                                       Catch ex As Exception
                                                         Call FileAndHashHelpers.WriteLogEntry(E_Level.Warning, String.Format("", ex.Message))
                                                       End Try

                                                       ' A module that was already loaded is not activated
                                                       ' again. Only modules missing from the loaded
                                                       ' snapshot go through Resolve_Module_Status, and its
                                                       ' text goes into the report.
                                                       If was_Loaded Then
                                                         load_Status = ""
                                                       Else
                                                         load_Status = Me.Resolve_Module_Status(Module_Current.ModuleId)
                                                       End If

                                                       If is_Same_Version Then
                                                         report_Title = ""
                                                         report_Body = String.Format("", Module_Current.Title, selected_Version) & Environment.NewLine & Environment.NewLine & If(was_Loaded, "", load_Status)
                                                         report_Status = String.Format("", Module_Current.Title, selected_Version)
                                                       ElseIf is_Version_Change Then
                                                         report_Title = ""
                                                         report_Body = String.Format("", Module_Current.Title, selected_Version, installed_Version) & Environment.NewLine & Environment.NewLine & If(was_Loaded, "", load_Status)
                                                         report_Status = String.Format("", Module_Current.Title, selected_Version)
                                                       Else
                                                         report_Title = ""
                                                         report_Body = String.Format("", Module_Current.Title, selected_Version) & Environment.NewLine & Environment.NewLine & load_Status
                                                         report_Status = String.Format("", Module_Current.Title, selected_Version)
                                                       End If

                                                       Me.StatusLabel.Text = report_Status
                                                       MessageBox.Show(Me, report_Body, String.Format("{0}", report_Title), MessageBoxButtons.OK, MessageBoxIcon.Information)
                                                       ' The reload refreshes Installed, InstalledVersion
                                                       ' and IsLoaded from disk and the broker. The failure
                                                       ' path below does not reload, so the grid keeps the
                                                       ' user's selection.
                                                       Call Me.Load_Modules()
                                                       Return
                                                     End If

                                                     ' On failure the raw result goes to the status bar,
                                                     ' and Describe_Install_Error turns it into the
                                                     ' dialog text.
                                                     Me.StatusLabel.Text = String.Format("", install_Result)
                                                     MessageBox.Show(Me, String.Format("", Module_Current.Title) & Environment.NewLine & Environment.NewLine & Describe_Install_Error(install_Result), "Informations", MessageBoxButtons.OK, MessageBoxIcon.Warning)
                                                   End Sub))
               End Sub)

    Catch ex As Exception
      ' Ends the busy state if anything throws before the worker starts; an exception inside the
      ' worker is caught there instead.
      Call Me.Set_Busy_State(False, "")
      Call FileAndHashHelpers.WriteLogEntry(E_Level.Error, String.Format("", ex.Message))
    End Try
    Return
  End Sub

  'Active le module installé via le broker et renvoie le statut à afficher.
  Private Function Resolve_Module_Status(module_Id As String) As String
    ' Fetches the activation handler under a key read from StringTable, calls it with the module
    ' id and maps its answer to a localisation key. A missing broker, a missing handler or an
    ' exception all give the same key, and a blank answer gives another. "success", in any case,
    ' gives the installed key, and any other answer is kept in brackets, so "restart" yields
    ' "#Lst#Lst_A_installer# [restart]". The single install calls this on the UI thread; the multi
    ' install calls it from its worker.
    Try
      If Me.oBroker Is Nothing Then Return "#Lst#Lst_Aucun_Lorlato_compatible#"

      ' The host's module loader (C_Host.PublishHandlers), published under the host's hidden id.
      Dim Handler As Func(Of String, String) = TryCast(Me.oBroker.Resolve(StringTable.GetString(-1473256844)), Func(Of String, String))

      If Handler Is Nothing Then Return "#Lst#Lst_Aucun_Lorlato_compatible#"

      Dim status_Action As String = Handler.Invoke(module_Id)

      If FileAndHashHelpers.IsBlank(status_Action) Then Return "#Lst#Lst_Rien_installa_installer#"

      If String.Equals(status_Action, "success", StringComparison.OrdinalIgnoreCase) Then
        Return "#Lst#Lst_Installe_Lorlato_compatible#"
      End If

      Return String.Format("#Lst#Lst_A_installer# [{0}]", status_Action)

    Catch ex As Exception
      Call FileAndHashHelpers.WriteLogEntry(E_Level.Warning, $"Resolve_Module_Status({module_Id}): {ex.Message}")
      Return "#Lst#Lst_Aucun_Lorlato_compatible#"
    End Try
  End Function

  'Lignes sélectionnées dans la grille, dans l'ordre d'affichage.
  '
  Private Function Selected_Modules_CatalogRow() As List(Of CatalogRow)
    ' Rows not bound to a CatalogRow are skipped, and an exception returns the rows gathered so
    ' far.
    Dim Catalog_Row_Selection As New List(Of CatalogRow)

    Try
      If Me.CatalogGrid Is Nothing Then Return Catalog_Row_Selection

      Dim selectedRows As New List(Of DataGridViewRow)

      ' SelectedRows is copied into a list first so that the list can be sorted by Index.
      For Each datagridSelected As DataGridViewRow In Me.CatalogGrid.SelectedRows
        selectedRows.Add(datagridSelected)
      Next

      'Rétablir l'ordre d'affichage car SelectedRows renvoie dans l'ordre de sélection
      '
      selectedRows.Sort(Function(selection_LHS As DataGridViewRow, selection_RHS As DataGridViewRow) _
                      selection_LHS.Index.CompareTo(selection_RHS.Index))

      For Each datagridSelected As DataGridViewRow In selectedRows

        Dim Catalog_Row As CatalogRow = TryCast(datagridSelected.DataBoundItem, CatalogRow)

        If Catalog_Row IsNot Nothing Then

          Catalog_Row_Selection.Add(Catalog_Row)

        End If

      Next

    Catch
    End Try

    Return Catalog_Row_Selection
  End Function

  'Installation de plusieurs modules après confirmation, en arrière-plan.
  '
  Private Sub Install_Several_Modules(modules_To_Install As List(Of CatalogRow))
    ' Lists every selected module with its planned action, asks once for confirmation, then
    ' installs the modules one after another on a single worker. Each row is classified like the
    ' single install: not installed, same version, or version change. A failing row is counted and
    ' reported but does not stop the rest. Unlike the single install, activation is attempted for
    ' every successful row, loaded or not, and its status text is not used.
    Dim selection_Text As StringBuilder
    Dim status_Text As String

    Try
      selection_Text = New StringBuilder()
      selection_Text.AppendLine(String.Format("#Lst#MessageBox_InstallerSelection_Line1#", modules_To_Install.Count))
      selection_Text.AppendLine()

      For Each Module_Current As CatalogRow In modules_To_Install

        Dim selected_Version As String = If(Module_Current.Version, String.Empty).Trim()
        Dim installed_Version As String = If(Module_Current.InstalledVersion, String.Empty).Trim()

        If Not Module_Current.Installed Then
          status_Text = String.Format("À installer.", selected_Version)
        ElseIf String.Equals(selected_Version, installed_Version, StringComparison.OrdinalIgnoreCase) Then
          status_Text = String.Format("", selected_Version)
        Else
          status_Text = String.Format("", installed_Version, selected_Version)
        End If

        selection_Text.AppendLine($"{Get_Module_Display_Name(Module_Current)} : {status_Text}")

      Next

      selection_Text.AppendLine()
      selection_Text.Append("#Lst#MessageBox_ConfirmerInstaller_Dialog#")

      If MessageBox.Show(Me, selection_Text.ToString(), "Confirmation d'installation", MessageBoxButtons.YesNo, MessageBoxIcon.Question) <> DialogResult.Yes Then Return

      If Me.oBroker Is Nothing Then Return

      Dim install_Handler As Func(Of C_CatalogItem, String) = TryCast(Me.oBroker.Resolve("install_GitHub_module"), Func(Of C_CatalogItem, String))

      If install_Handler Is Nothing Then
        Me.StatusLabel.Text = ""
        Return
      End If

      Call Me.Set_Busy_State(True, String.Format("", modules_To_Install.Count))

      ' A separate copy, so the worker's loop does not depend on the list the caller passed in.
      Dim rows_To_Install As List(Of CatalogRow) = modules_To_Install.ToList()

      'Action en arrière-plan, puis compte rendu sur le thread UI
      '
      Task.Run(Sub()
                 Dim updated_Count As Integer = 0
                 Dim failed_Count As Integer = 0
                 Dim report_Lines As New List(Of String)

                 For Each Row_To_Install As CatalogRow In rows_To_Install
                   ' Each row's version is read on the worker when that row's turn comes, not at
                   ' the moment the user confirmed.
                   Dim row_Version As String = If(Row_To_Install.Version, String.Empty).Trim()
                   Dim Row_CatalogItem As New C_CatalogItem() With {
                     .ModuleId = Row_To_Install.ModuleId,
                     .Title = Row_To_Install.Title,
                     .Description = Row_To_Install.Description,
                     .Runtime = Row_To_Install.Runtime,
                     .LatestRev = If(FileAndHashHelpers.IsBlank(Row_To_Install.LatestRev), row_Version, Row_To_Install.LatestRev),
                     .BuiltAt = Row_To_Install.BuiltAt,
                     .SelectedVersion = row_Version
                   }
                   Dim install_Result As String = ""

                   Try
                     install_Result = install_Handler.Invoke(Row_CatalogItem)
                   Catch ex As Exception
                     install_Result = ex.GetType().Name & ": " & ex.Message
                     Call FileAndHashHelpers.WriteLogEntry(E_Level.Error, String.Format("", Row_To_Install.ModuleId, ex.Message))
                   End Try

                   ' Same success rule as the single install: a blank result means installed, and
                   ' the version is pinned before activation.
                   If FileAndHashHelpers.IsBlank(install_Result) Then
                     updated_Count += 1
                     report_Lines.Add(String.Format("{0}", Get_Module_Display_Name(Row_To_Install), row_Version))

                     Try
                       Call Pin_Module_Version(Row_To_Install.ModuleId, row_Version, If(Row_To_Install.LatestRev, row_Version))
                     Catch ex As Exception
                       Call FileAndHashHelpers.WriteLogEntry(E_Level.Warning, String.Format("", Row_To_Install.ModuleId, ex.Message))
                     End Try

                     Try
                       Call Me.Resolve_Module_Status(Row_To_Install.ModuleId)
                     Catch
                     End Try

                     Continue For
                   End If

                   failed_Count += 1
                   report_Lines.Add(String.Format("{0} : {1}", Get_Module_Display_Name(Row_To_Install), Describe_Install_Error(install_Result)))
                 Next

                 Me.BeginInvoke(New MethodInvoker(Sub()
                                                     ' The status shows successes over failures, so 3
                                                     ' installed and 1 failed reads "3/1". The dialog
                                                     ' title and icon switch to their warning variants as
                                                     ' soon as any row failed.
                                                     Call Me.Set_Busy_State(False, $"{updated_Count}/{failed_Count}")

                                                     Dim summary_Text As String = If(failed_Count = 0, "#Lst#Lst_2000 modules de bibliothèques#", "#Lst#Lst_Modules_partiellement_installe#")

                                                     'Message récapitulatif des succès/échecs
                                                     '
                                                     Dim status_Text_msg As New StringBuilder()
                                                     status_Text_msg.AppendLine(String.Format("#Lst#Lst_Installation/Désinstallation de modules#", updated_Count, rows_To_Install.Count))
                                                     status_Text_msg.AppendLine()

                                                     For Each report_Line As String In report_Lines
                                                       status_Text_msg.AppendLine(report_Line)
                                                     Next

                                                     status_Text_msg.AppendLine()
                                                     status_Text_msg.Append("#Lst#Lst_Suuposees_mises_a_jour_en_sortie#")

                                                     MessageBox.Show(Me, status_Text_msg.ToString(), $"{summary_Text}", MessageBoxButtons.OK, If(failed_Count = 0, MessageBoxIcon.[Information], MessageBoxIcon.Warning))

                                                     ' The grid is reloaded after every batch, including
                                                     ' a partly failed one; the single install reloads
                                                     ' only after a success.
                                                     Call Me.Load_Modules()
                                                   End Sub))
               End Sub)

    Catch ex As Exception
      ' Ends the busy state when building the confirmation or starting the worker throws.
      Call Me.Set_Busy_State(False, "Erreur: UninstalerModuleGitHub()")
      Call FileAndHashHelpers.WriteLogEntry(E_Level.Error, $"UninstallSelectedModulesGitHub: {ex.Message}")
    End Try
    Return
  End Sub

  'Épingle la version choisie dans les réglages du module, sauf s'il s'agit de la dernière version.
  Private Shared Sub Pin_Module_Version(module_Id As String, selected_Version As String, latest_Version As String)
    ' Reads the module's settings through M_Settings, changes them and writes them back; a blank
    ' id or version writes nothing. The latest version clears the pin and turns ForceVersion off,
    ' and any other version is pinned with ForceVersion on. The comparison ignores case, so
    ' "2.1.0-RC" counts as the latest when LatestRev is "2.1.0-rc".
    If Not FileAndHashHelpers.IsBlank(module_Id) AndAlso Not FileAndHashHelpers.IsBlank(selected_Version) Then
      Dim is_Latest As Boolean = String.Equals(selected_Version, latest_Version, StringComparison.OrdinalIgnoreCase)
      Dim module_Settings As C_Settings = M_Settings.f_get(module_Id)

      If is_Latest Then
        module_Settings.PinnedVersion = String.Empty
        module_Settings.ForceVersion = False
      Else
        module_Settings.PinnedVersion = selected_Version
        module_Settings.ForceVersion = True
      End If

      M_Settings.s_write(module_Id, module_Settings)
    End If
    Return
  End Sub

  ''' <summary>
  ''' Uses the Title first, then the ModuleId, then a fixed default when both are blank; a Nothing
  ''' row gives an empty string.
  ''' </summary>
  Private Shared Function Get_Module_Display_Name(module_Row As CatalogRow) As String
    Dim display_Name As String

    If module_Row Is Nothing Then
      display_Name = String.Empty
    ElseIf Not FileAndHashHelpers.IsBlank(module_Row.Title) Then
      display_Name = module_Row.Title
    ElseIf Not FileAndHashHelpers.IsBlank(module_Row.ModuleId) Then
      display_Name = module_Row.ModuleId
    Else
      display_Name = ""
    End If

    Return display_Name
  End Function

  'Libellé lisible d'un code d'erreur d'installation.
  Private Shared Function Describe_Install_Error(install_Result As String) As String
    ' Nothing is compared as an empty string. Select Case takes the first matching Case, and a
    ' result that matches none is placed between the fallback's fixed texts, so unknown codes and
    ' exception messages still reach the user.
    Dim error_Description As String

    Select Case If(install_Result, String.Empty)
      Case ""
        error_Description = ""
      Case ""
        error_Description = ""
      Case ""
        error_Description = ""
      Case ""
        error_Description = ""
      Case Else
        error_Description = "" & install_Result & ""
    End Select

    Return error_Description
  End Function

#End Region

  Friend Class CatalogRow
    Public Property ModuleId As String
    Public Property Title As String
    Public Property Version As String
    Public Property Description As String
    Public Property Installed As Boolean
    Friend Property Runtime As String
    Friend Property BuiltAt As String
    Public Property InstalledVersion As String
    Friend Property IsLoaded As Boolean
    Friend Property AvailableVersions As List(Of String)
    Friend Property LatestRev As String
  End Class

End Class
