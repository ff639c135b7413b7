Partial Class CatalogForm
  Inherits System.Windows.Forms.Form

  Private components As System.ComponentModel.IContainer = Nothing

  Friend WithEvents Label_Title As Label
  Friend WithEvents CatalogGrid As DataGridView
  Friend WithEvents Button_New As Button
  Friend WithEvents SelectAllButton As Button
  Friend WithEvents RefreshButton As Button
  Friend WithEvents CloseButton As Button
  Friend WithEvents StatusLabel As Label
  Friend WithEvents BusyBar As ProgressBar

  Protected Overrides Sub Dispose(disposing As Boolean)
    Try
      If disposing AndAlso components IsNot Nothing Then
        components.Dispose()
      End If
    Finally
      MyBase.Dispose(disposing)
    End Try
  End Sub

  <System.Diagnostics.DebuggerStepThrough()>
  Private Sub InitializeComponent()
    Dim header_Style As New DataGridViewCellStyle()
    Dim Cell_Style As New DataGridViewCellStyle()
    Me.Label_Title = New Label()
    Me.CatalogGrid = New DataGridView()
    Me.Button_New = New Button()
    Me.SelectAllButton = New Button()
    Me.RefreshButton = New Button()
    Me.CloseButton = New Button()
    Me.StatusLabel = New Label()
    Me.BusyBar = New ProgressBar()
    CType(Me.CatalogGrid, System.ComponentModel.ISupportInitialize).BeginInit()
    Me.SuspendLayout()
    '
    'Label_Title
    '
    Me.Label_Title.AutoSize = False
    Me.Label_Title.AutoEllipsis = True
    Me.Label_Title.Font = New Font("Segoe UI", 10.5F, FontStyle.Bold)
    Me.Label_Title.Location = New Point(16, 12)
    Me.Label_Title.Name = "Label_Title"
    Me.Label_Title.Size = New Size(600, 24)
    Me.Label_Title.TabIndex = 0
    Me.Label_Title.Text = "Catalogue des modules"
    '
    'CatalogGrid
    '
    Me.CatalogGrid.AllowUserToAddRows = False
    Me.CatalogGrid.AllowUserToDeleteRows = False
    Me.CatalogGrid.AllowUserToResizeRows = False
    Me.CatalogGrid.Anchor = AnchorStyles.Top Or AnchorStyles.Bottom Or AnchorStyles.Left Or AnchorStyles.Right
    Me.CatalogGrid.BackgroundColor = SystemColors.Window
    Me.CatalogGrid.ColumnHeadersBorderStyle = DataGridViewHeaderBorderStyle.[Single]
    header_Style.Alignment = DataGridViewContentAlignment.MiddleLeft
    header_Style.BackColor = Color.FromArgb(240, 242, 244)
    header_Style.Font = New Font("Segoe UI", 9.0F, FontStyle.Bold)
    header_Style.ForeColor = Color.FromArgb(40, 40, 40)
    header_Style.Padding = New Padding(6, 0, 0, 0)
    header_Style.SelectionBackColor = SystemColors.Highlight
    header_Style.SelectionForeColor = SystemColors.HighlightText
    header_Style.WrapMode = DataGridViewTriState.[True]
    Me.CatalogGrid.ColumnHeadersDefaultCellStyle = header_Style
    Me.CatalogGrid.ColumnHeadersHeightSizeMode = DataGridViewColumnHeadersHeightSizeMode.AutoSize
    Cell_Style.Alignment = DataGridViewContentAlignment.MiddleLeft
    Cell_Style.BackColor = SystemColors.Window
    Cell_Style.Font = New Font("Segoe UI", 9.0F)
    Cell_Style.ForeColor = SystemColors.ControlText
    Cell_Style.Padding = New Padding(6, 0, 0, 0)
    Cell_Style.SelectionBackColor = Color.FromArgb(220, 232, 246)
    Cell_Style.SelectionForeColor = Color.FromArgb(32, 32, 32)
    Cell_Style.WrapMode = DataGridViewTriState.[False]
    Me.CatalogGrid.DefaultCellStyle = Cell_Style
    Me.CatalogGrid.EnableHeadersVisualStyles = False
    Me.CatalogGrid.GridColor = Color.FromArgb(225, 228, 232)
    Me.CatalogGrid.Location = New Point(16, 80)
    Me.CatalogGrid.Name = "DataGridView_Modules"
    Me.CatalogGrid.RowHeadersVisible = False
    Me.CatalogGrid.RowTemplate.Height = 28
    Me.CatalogGrid.SelectionMode = DataGridViewSelectionMode.FullRowSelect
    Me.CatalogGrid.Size = New Size(768, 372)
    Me.CatalogGrid.TabIndex = 1
    '
    'Button_New
    '
    Me.Button_New.Anchor = AnchorStyles.Top Or AnchorStyles.Right
    Me.Button_New.Location = New Point(634, 44)
    Me.Button_New.Name = "Button_New"
    Me.Button_New.Size = New Size(150, 28)
    Me.Button_New.TabIndex = 2
    Me.Button_New.Text = "Installer les modules sélectionnés"
    '
    'SelectAllButton
    '
    Me.SelectAllButton.Location = New Point(16, 44)
    Me.SelectAllButton.Name = "Button_SelectAll"
    Me.SelectAllButton.Size = New Size(140, 28)
    Me.SelectAllButton.TabIndex = 3
    Me.SelectAllButton.Text = "Tout sélectionner"
    '
    'RefreshButton
    '
    Me.RefreshButton.Location = New Point(162, 44)
    Me.RefreshButton.Name = "Button_Refresh"
    Me.RefreshButton.Size = New Size(100, 28)
    Me.RefreshButton.TabIndex = 4
    Me.RefreshButton.Text = "Actualiser"
    '
    'CloseButton
    '
    Me.CloseButton.Anchor = AnchorStyles.Bottom Or AnchorStyles.Right
    Me.CloseButton.Location = New Point(692, 460)
    Me.CloseButton.Name = "Button_Close"
    Me.CloseButton.Size = New Size(92, 28)
    Me.CloseButton.TabIndex = 5
    Me.CloseButton.Text = "Fermer"
    '
    'StatusLabel
    '
    Me.StatusLabel.Anchor = AnchorStyles.Bottom Or AnchorStyles.Left Or AnchorStyles.Right
    Me.StatusLabel.ForeColor = SystemColors.GrayText
    Me.StatusLabel.Location = New Point(16, 466)
    Me.StatusLabel.Name = "Label_Status"
    Me.StatusLabel.Size = New Size(530, 16)
    Me.StatusLabel.TabIndex = 6
    '
    'BusyBar
    '
    'Petit spinner discret (style Marquee) affiché à droite du libellé
    'pendant les opérations longues. Masqué par défaut.
    Me.BusyBar.Anchor = AnchorStyles.Bottom Or AnchorStyles.Right
    Me.BusyBar.Location = New Point(550, 463)
    Me.BusyBar.Name = "ProgressBar_Status"
    Me.BusyBar.Size = New Size(136, 18)
    Me.BusyBar.Style = ProgressBarStyle.Marquee
    Me.BusyBar.MarqueeAnimationSpeed = 30
    Me.BusyBar.TabIndex = 7
    Me.BusyBar.Visible = False
    '
    'CatalogForm
    '
    Me.AutoScaleDimensions = New SizeF(96.0F, 96.0F)
    Me.AutoScaleMode = System.Windows.Forms.AutoScaleMode.Dpi
    Me.BackColor = Color.White
    Me.ClientSize = New Size(804, 501)
    Me.Controls.Add(Me.Label_Title)
    Me.Controls.Add(Me.CatalogGrid)
    Me.Controls.Add(Me.Button_New)
    Me.Controls.Add(Me.SelectAllButton)
    Me.Controls.Add(Me.RefreshButton)
    Me.Controls.Add(Me.CloseButton)
    Me.Controls.Add(Me.StatusLabel)
    Me.Controls.Add(Me.BusyBar)
    Me.Font = New Font("Segoe UI", 9.0F)
    Me.MaximizeBox = False
    Me.MinimumSize = New Size(820, 540)
    Me.Name = "Form_Bridge_Catalog"
    Me.StartPosition = FormStartPosition.CenterParent
    Me.Text = "BM:B:Shield for Inventor :: Catalogue des modules"
    CType(Me.CatalogGrid, System.ComponentModel.ISupportInitialize).EndInit()
    Me.ResumeLayout(False)
    Me.PerformLayout()
  End Sub

End Class
