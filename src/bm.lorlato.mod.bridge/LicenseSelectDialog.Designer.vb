Partial Class LicenseSelectDialog
	Inherits System.Windows.Forms.Form

	Private components As System.ComponentModel.IContainer = Nothing

	Friend WithEvents HeaderPanel As System.Windows.Forms.Panel
	Friend WithEvents TitleLabel As System.Windows.Forms.Label
	Friend WithEvents BodyLabel As System.Windows.Forms.Label
	Friend WithEvents HeaderDivider As System.Windows.Forms.Panel
	Friend WithEvents GridPanel As System.Windows.Forms.Panel
	Friend WithEvents PlanGrid As System.Windows.Forms.DataGridView
	Friend WithEvents FooterPanel As System.Windows.Forms.Panel
	Friend WithEvents ContinueButton As System.Windows.Forms.Button
	Friend WithEvents CloseButton As System.Windows.Forms.Button
	Friend WithEvents PlanColumn As System.Windows.Forms.DataGridViewTextBoxColumn
	Friend WithEvents KeyColumn As System.Windows.Forms.DataGridViewTextBoxColumn
	Friend WithEvents StatusColumn As System.Windows.Forms.DataGridViewTextBoxColumn
	Friend WithEvents UseColumn As System.Windows.Forms.DataGridViewButtonColumn
	Friend WithEvents DeactivateColumn As System.Windows.Forms.DataGridViewButtonColumn

	Protected Overrides Sub Dispose(ByVal disposing_ As Boolean)
		Try
			If disposing_ AndAlso components IsNot Nothing Then
				components.Dispose()
			End If
		Finally
			MyBase.Dispose(disposing_)
		End Try
	End Sub

	Private Sub InitializeComponent()
		Me.HeaderPanel = New System.Windows.Forms.Panel()
		Me.TitleLabel = New System.Windows.Forms.Label()
		Me.BodyLabel = New System.Windows.Forms.Label()
		Me.HeaderDivider = New System.Windows.Forms.Panel()
		Me.GridPanel = New System.Windows.Forms.Panel()
		Me.PlanGrid = New System.Windows.Forms.DataGridView()
		Me.PlanColumn = New System.Windows.Forms.DataGridViewTextBoxColumn()
		Me.KeyColumn = New System.Windows.Forms.DataGridViewTextBoxColumn()
		Me.StatusColumn = New System.Windows.Forms.DataGridViewTextBoxColumn()
		Me.UseColumn = New System.Windows.Forms.DataGridViewButtonColumn()
		Me.DeactivateColumn = New System.Windows.Forms.DataGridViewButtonColumn()
		Me.FooterPanel = New System.Windows.Forms.Panel()
		Me.ContinueButton = New System.Windows.Forms.Button()
		Me.CloseButton = New System.Windows.Forms.Button()
		Me.HeaderPanel.SuspendLayout()
		Me.GridPanel.SuspendLayout()
		CType(Me.PlanGrid, System.ComponentModel.ISupportInitialize).BeginInit()
		Me.FooterPanel.SuspendLayout()
		Me.SuspendLayout()
		'
		'HeaderPanel
		'
		Me.HeaderPanel.BackColor = System.Drawing.Color.FromArgb(243, 245, 248)
		Me.HeaderPanel.Controls.Add(Me.TitleLabel)
		Me.HeaderPanel.Controls.Add(Me.BodyLabel)
		Me.HeaderPanel.Dock = System.Windows.Forms.DockStyle.Top
		Me.HeaderPanel.Height = 56
		'
		'TitleLabel
		'
		Me.TitleLabel.AutoSize = True
		Me.TitleLabel.Font = New System.Drawing.Font(StringTable.GetString(1110129651), 12.0F, System.Drawing.FontStyle.Bold)
		Me.TitleLabel.ForeColor = System.Drawing.Color.FromArgb(11, 27, 58)
		Me.TitleLabel.Location = New System.Drawing.Point(16, 9)
		'
		'BodyLabel
		'
		Me.BodyLabel.AutoSize = True
		Me.BodyLabel.ForeColor = System.Drawing.SystemColors.GrayText
		Me.BodyLabel.Location = New System.Drawing.Point(17, 33)
		Me.BodyLabel.Text = StringTable.GetString(1110129563)
		'
		'HeaderDivider
		'
		Me.HeaderDivider.BackColor = System.Drawing.Color.FromArgb(225, 230, 236)
		Me.HeaderDivider.Dock = System.Windows.Forms.DockStyle.Top
		Me.HeaderDivider.Height = 1
		'
		'GridPanel
		'
		Me.GridPanel.BackColor = System.Drawing.Color.White
		Me.GridPanel.Controls.Add(Me.PlanGrid)
		Me.GridPanel.Dock = System.Windows.Forms.DockStyle.Fill
		Me.GridPanel.Padding = New System.Windows.Forms.Padding(14, 6, 14, 8)
		'
		'PlanGrid
		'
		Me.PlanGrid.AllowUserToAddRows = False
		Me.PlanGrid.AllowUserToDeleteRows = False
		Me.PlanGrid.AllowUserToResizeRows = False
		Me.PlanGrid.AutoSizeColumnsMode = System.Windows.Forms.DataGridViewAutoSizeColumnsMode.Fill
		Me.PlanGrid.AutoSizeRowsMode = System.Windows.Forms.DataGridViewAutoSizeRowsMode.AllCells
		Me.PlanGrid.BackgroundColor = System.Drawing.Color.White
		Me.PlanGrid.BorderStyle = System.Windows.Forms.BorderStyle.None
		Me.PlanGrid.CellBorderStyle = System.Windows.Forms.DataGridViewCellBorderStyle.SingleHorizontal
		Me.PlanGrid.ColumnHeadersHeightSizeMode = System.Windows.Forms.DataGridViewColumnHeadersHeightSizeMode.AutoSize
		Me.PlanGrid.Columns.AddRange(New System.Windows.Forms.DataGridViewColumn() {Me.PlanColumn, Me.KeyColumn, Me.StatusColumn, Me.UseColumn, Me.DeactivateColumn})
		Me.PlanGrid.Dock = System.Windows.Forms.DockStyle.Fill
		Me.PlanGrid.EditMode = System.Windows.Forms.DataGridViewEditMode.EditProgrammatically
		Me.PlanGrid.EnableHeadersVisualStyles = False
		Me.PlanGrid.GridColor = System.Drawing.Color.FromArgb(235, 238, 242)
		Me.PlanGrid.MultiSelect = False
		Me.PlanGrid.RowHeadersVisible = False
		Me.PlanGrid.RowTemplate.Height = 30
		Me.PlanGrid.SelectionMode = System.Windows.Forms.DataGridViewSelectionMode.FullRowSelect
		Me.PlanGrid.ColumnHeadersDefaultCellStyle.BackColor = System.Drawing.Color.White
		Me.PlanGrid.ColumnHeadersDefaultCellStyle.ForeColor = System.Drawing.Color.FromArgb(11, 27, 58)
		Me.PlanGrid.ColumnHeadersDefaultCellStyle.Font = New System.Drawing.Font(Me.PlanGrid.Font, System.Drawing.FontStyle.Bold)
		Me.PlanGrid.DefaultCellStyle.SelectionBackColor = System.Drawing.Color.FromArgb(232, 238, 246)
		Me.PlanGrid.DefaultCellStyle.SelectionForeColor = System.Drawing.Color.FromArgb(11, 27, 58)
		Me.PlanGrid.DefaultCellStyle.Padding = New System.Windows.Forms.Padding(4, 0, 4, 0)
		'
		'PlanColumn
		'
		Me.PlanColumn.HeaderText = StringTable.GetString(1110129247)
		Me.PlanColumn.FillWeight = 16.0F
		Me.PlanColumn.ReadOnly = True
		'
		'KeyColumn
		'
		Me.KeyColumn.HeaderText = StringTable.GetString(1110148160)
		Me.KeyColumn.FillWeight = 20.0F
		Me.KeyColumn.ReadOnly = True
		'
		'StatusColumn
		'
		Me.StatusColumn.HeaderText = StringTable.GetString(1110148541)
		Me.StatusColumn.FillWeight = 32.0F
		Me.StatusColumn.ReadOnly = True
		'
		'UseColumn
		'
		Me.UseColumn.HeaderText = String.Empty
		Me.UseColumn.Text = "Activate"
		Me.UseColumn.UseColumnTextForButtonValue = True
		Me.UseColumn.FillWeight = 18.0F
		Me.UseColumn.MinimumWidth = 60
		Me.UseColumn.FlatStyle = System.Windows.Forms.FlatStyle.Flat
		Me.UseColumn.DefaultCellStyle.BackColor = System.Drawing.Color.FromArgb(11, 27, 58)
		Me.UseColumn.DefaultCellStyle.ForeColor = System.Drawing.Color.White
		Me.UseColumn.DefaultCellStyle.SelectionBackColor = System.Drawing.Color.FromArgb(11, 27, 58)
		Me.UseColumn.DefaultCellStyle.SelectionForeColor = System.Drawing.Color.White
		'
		'DeactivateColumn
		'
		Me.DeactivateColumn.HeaderText = String.Empty
		Me.DeactivateColumn.Text = "Reset activations"
		Me.DeactivateColumn.UseColumnTextForButtonValue = True
		Me.DeactivateColumn.FillWeight = 26.0F
		Me.DeactivateColumn.MinimumWidth = 84
		Me.DeactivateColumn.FlatStyle = System.Windows.Forms.FlatStyle.Flat
		Me.DeactivateColumn.DefaultCellStyle.ForeColor = System.Drawing.Color.FromArgb(176, 0, 32)
		Me.DeactivateColumn.DefaultCellStyle.SelectionForeColor = System.Drawing.Color.FromArgb(176, 0, 32)
		'
		'FooterPanel
		'
		Me.FooterPanel.BackColor = System.Drawing.Color.White
		Me.FooterPanel.Controls.Add(Me.ContinueButton)
		Me.FooterPanel.Controls.Add(Me.CloseButton)
		Me.FooterPanel.Dock = System.Windows.Forms.DockStyle.Bottom
		Me.FooterPanel.Size = New System.Drawing.Size(600, 52)
		'
		'ContinueButton
		'
		Me.ContinueButton.Anchor = System.Windows.Forms.AnchorStyles.Top Or System.Windows.Forms.AnchorStyles.Left
		Me.ContinueButton.BackColor = System.Drawing.Color.White
		Me.ContinueButton.FlatStyle = System.Windows.Forms.FlatStyle.Flat
		Me.ContinueButton.Location = New System.Drawing.Point(14, 11)
		Me.ContinueButton.Size = New System.Drawing.Size(150, 30)
		Me.ContinueButton.Text = StringTable.GetString(1110129234)
		Me.ContinueButton.UseVisualStyleBackColor = False
		Me.ContinueButton.FlatAppearance.BorderColor = System.Drawing.Color.FromArgb(205, 212, 220)
		'
		'CloseButton
		'
		Me.CloseButton.Anchor = System.Windows.Forms.AnchorStyles.Top Or System.Windows.Forms.AnchorStyles.Right
		Me.CloseButton.BackColor = System.Drawing.Color.FromArgb(11, 27, 58)
		Me.CloseButton.DialogResult = System.Windows.Forms.DialogResult.Cancel
		Me.CloseButton.FlatStyle = System.Windows.Forms.FlatStyle.Flat
		Me.CloseButton.ForeColor = System.Drawing.Color.White
		Me.CloseButton.Location = New System.Drawing.Point(476, 11)
		Me.CloseButton.Size = New System.Drawing.Size(110, 30)
		Me.CloseButton.Text = StringTable.GetString(1110162351)
		Me.CloseButton.UseVisualStyleBackColor = False
		Me.CloseButton.FlatAppearance.BorderSize = 0
		'
		'LicenseSelectDialog
		'
		Me.AutoScaleDimensions = New System.Drawing.SizeF(96.0F, 96.0F)
		Me.AutoScaleMode = System.Windows.Forms.AutoScaleMode.Dpi
		Me.BackColor = System.Drawing.Color.White
		Me.ClientSize = New System.Drawing.Size(600, 320)
		Me.Font = New System.Drawing.Font(StringTable.GetString(1110162295), 9.0F)
		Me.Controls.Add(Me.GridPanel)
		Me.Controls.Add(Me.FooterPanel)
		Me.Controls.Add(Me.HeaderDivider)
		Me.Controls.Add(Me.HeaderPanel)
		Me.FormBorderStyle = System.Windows.Forms.FormBorderStyle.Sizable
		Me.MaximizeBox = False
		Me.MinimizeBox = False
		Me.MinimumSize = New System.Drawing.Size(480, 260)
		Me.ShowInTaskbar = False
		Me.StartPosition = System.Windows.Forms.FormStartPosition.CenterParent
		Me.Text = StringTable.GetString(1110129279)
		Me.CancelButton = Me.CloseButton
		Me.HeaderPanel.ResumeLayout(False)
		Me.HeaderPanel.PerformLayout()
		Me.GridPanel.ResumeLayout(False)
		CType(Me.PlanGrid, System.ComponentModel.ISupportInitialize).EndInit()
		Me.FooterPanel.ResumeLayout(False)
		Me.ResumeLayout(False)
	End Sub

End Class
