Partial Friend NotInheritable Class MainForm
    Inherits System.Windows.Forms.Form

    <System.Diagnostics.DebuggerStepThrough()>
    Private Sub InitializeComponent()
        Dim DataGridViewCellStyle1 As System.Windows.Forms.DataGridViewCellStyle = New System.Windows.Forms.DataGridViewCellStyle()
        Dim DataGridViewCellStyle2 As System.Windows.Forms.DataGridViewCellStyle = New System.Windows.Forms.DataGridViewCellStyle()
        Me.titleLabel = New System.Windows.Forms.Label()
        Me.searchBox = New System.Windows.Forms.TextBox()
        Me.searchButton = New System.Windows.Forms.Button()
        Me.filterLabel = New System.Windows.Forms.Label()
        Me.moduleFilter = New System.Windows.Forms.ComboBox()
        Me.gridGroup = New System.Windows.Forms.GroupBox()
        Me.updateButton = New System.Windows.Forms.Button()
        Me.installButton = New System.Windows.Forms.Button()
        Me.uninstallButton = New System.Windows.Forms.Button()
        Me.disableButton = New System.Windows.Forms.Button()
        Me.enableButton = New System.Windows.Forms.Button()
        Me.moduleGrid = New System.Windows.Forms.DataGridView()
        Me.detailsGroup = New System.Windows.Forms.GroupBox()
        Me.detailsPathBox = New System.Windows.Forms.TextBox()
        Me.browseButton = New System.Windows.Forms.Button()
        Me.applyButton = New System.Windows.Forms.Button()
        Me.autoStartCheck = New System.Windows.Forms.CheckBox()
        Me.statusLabel = New System.Windows.Forms.Label()
        Me.actionPanel = New System.Windows.Forms.Panel()
        Me.profileNameBox = New System.Windows.Forms.TextBox()
        Me.saveProfileButton = New System.Windows.Forms.Button()
        Me.profileLabel = New System.Windows.Forms.Label()
        Me.optionsGroup = New System.Windows.Forms.GroupBox()
        Me.limitLabel = New System.Windows.Forms.Label()
        Me.timeoutLabel = New System.Windows.Forms.Label()
        Me.retryLabel = New System.Windows.Forms.Label()
        Me.versionLabel = New System.Windows.Forms.Label()
        Me.authorLabel = New System.Windows.Forms.Label()
        Me.helpLink = New System.Windows.Forms.LinkLabel()
        Me.sizeLabel = New System.Windows.Forms.Label()
        Me.dateLabel = New System.Windows.Forms.Label()
        Me.pathLabel = New System.Windows.Forms.Label()
        Me.pathValueLabel = New System.Windows.Forms.Label()
        Me.stateLabel = New System.Windows.Forms.Label()
        Me.countLabel = New System.Windows.Forms.Label()
        Me.ownerLabel = New System.Windows.Forms.Label()
        Me.supportLink = New System.Windows.Forms.LinkLabel()
        Me.moduleGroup = New System.Windows.Forms.GroupBox()
        Me.moduleInfoLabel = New System.Windows.Forms.Label()
        Me.errorLabel = New System.Windows.Forms.Label()
        Me.importButton = New System.Windows.Forms.Button()
        Me.exportButton = New System.Windows.Forms.Button()
        Me.reloadButton = New System.Windows.Forms.Button()
        Me.checkButton = New System.Windows.Forms.Button()
        Me.repairButton = New System.Windows.Forms.Button()
        Me.resetButton = New System.Windows.Forms.Button()
        Me.scanButton = New System.Windows.Forms.Button()
        Me.openFolderButton = New System.Windows.Forms.Button()
        Me.closeButton = New System.Windows.Forms.Button()
        Me.progressLabel = New System.Windows.Forms.Label()
        Me.loadProgress = New System.Windows.Forms.ProgressBar()
        Me.updateLink = New System.Windows.Forms.LinkLabel()
        Me.gridGroup.SuspendLayout()
        CType(Me.moduleGrid, System.ComponentModel.ISupportInitialize).BeginInit()
        Me.detailsGroup.SuspendLayout()
        Me.optionsGroup.SuspendLayout()
        Me.moduleGroup.SuspendLayout()
        Me.SuspendLayout()
        '
        'titleLabel
        '
        Me.titleLabel.Location = New System.Drawing.Point(16, 20)
        Me.titleLabel.Name = "LblConfiguration"
        Me.titleLabel.Size = New System.Drawing.Size(59, 15)
        Me.titleLabel.TabIndex = 0
        Me.titleLabel.Text = "Produkt"
        Me.titleLabel.TextAlign = System.Drawing.ContentAlignment.MiddleLeft
        '
        'searchBox
        '
        Me.searchBox.Anchor = CType(((System.Windows.Forms.AnchorStyles.Top Or System.Windows.Forms.AnchorStyles.Left) _
            Or System.Windows.Forms.AnchorStyles.Right), System.Windows.Forms.AnchorStyles)
        Me.searchBox.Font = New System.Drawing.Font("Microsoft Sans Serif", 8.25!)
        Me.searchBox.Location = New System.Drawing.Point(88, 17)
        Me.searchBox.Name = "TxtInventorIProp"
        Me.searchBox.ReadOnly = True
        Me.searchBox.Size = New System.Drawing.Size(444, 20)
        Me.searchBox.TabIndex = 1
        '
        'searchButton
        '
        Me.searchButton.Anchor = CType((System.Windows.Forms.AnchorStyles.Top Or System.Windows.Forms.AnchorStyles.Right), System.Windows.Forms.AnchorStyles)
        Me.searchButton.Location = New System.Drawing.Point(538, 13)
        Me.searchButton.Name = "BtnBrowseIProp"
        Me.searchButton.Size = New System.Drawing.Size(90, 28)
        Me.searchButton.TabIndex = 2
        Me.searchButton.Text = "Browse..."
        '
        'filterLabel
        '
        Me.filterLabel.Location = New System.Drawing.Point(648, 16)
        Me.filterLabel.Name = "LblCaption"
        Me.filterLabel.Size = New System.Drawing.Size(67, 22)
        Me.filterLabel.TabIndex = 3
        Me.filterLabel.Text = "Schemes"
        Me.filterLabel.TextAlign = System.Drawing.ContentAlignment.MiddleLeft
        '
        'moduleFilter
        '
        Me.moduleFilter.DropDownStyle = System.Windows.Forms.ComboBoxStyle.DropDownList
        Me.moduleFilter.FormattingEnabled = True
        Me.moduleFilter.Location = New System.Drawing.Point(721, 16)
        Me.moduleFilter.Name = "CmbCaptions"
        Me.moduleFilter.Size = New System.Drawing.Size(110, 23)
        Me.moduleFilter.TabIndex = 4
        '
        'gridGroup
        '
        Me.gridGroup.Anchor = CType(((System.Windows.Forms.AnchorStyles.Top Or System.Windows.Forms.AnchorStyles.Bottom) _
            Or System.Windows.Forms.AnchorStyles.Left), System.Windows.Forms.AnchorStyles)
        Me.gridGroup.Controls.Add(Me.updateButton)
        Me.gridGroup.Controls.Add(Me.installButton)
        Me.gridGroup.Controls.Add(Me.uninstallButton)
        Me.gridGroup.Controls.Add(Me.disableButton)
        Me.gridGroup.Controls.Add(Me.enableButton)
        Me.gridGroup.Controls.Add(Me.moduleGrid)
        Me.gridGroup.Location = New System.Drawing.Point(16, 62)
        Me.gridGroup.Name = "GB_SelectedProjects"
        Me.gridGroup.Size = New System.Drawing.Size(620, 563)
        Me.gridGroup.TabIndex = 3
        Me.gridGroup.TabStop = False
        Me.gridGroup.Text = "Sync Projects - Used in Combination Bridge and Shield"
        '
        'updateButton
        '
        Me.updateButton.Location = New System.Drawing.Point(490, 22)
        Me.updateButton.Name = "btnUp75"
        Me.updateButton.Size = New System.Drawing.Size(122, 29)
        Me.updateButton.TabIndex = 5
        Me.updateButton.Text = "Up 100"
        '
        'installButton
        '
        Me.installButton.Location = New System.Drawing.Point(10, 22)
        Me.installButton.Name = "btnUp100"
        Me.installButton.Size = New System.Drawing.Size(90, 29)
        Me.installButton.TabIndex = 9
        Me.installButton.Text = "Up All"
        '
        'uninstallButton
        '
        Me.uninstallButton.Location = New System.Drawing.Point(105, 22)
        Me.uninstallButton.Name = "btnDown75"
        Me.uninstallButton.Size = New System.Drawing.Size(140, 29)
        Me.uninstallButton.TabIndex = 17
        Me.uninstallButton.Text = "Down 75"
        '
        'disableButton
        '
        Me.disableButton.Location = New System.Drawing.Point(250, 22)
        Me.disableButton.Name = "btnDown100"
        Me.disableButton.Size = New System.Drawing.Size(140, 29)
        Me.disableButton.TabIndex = 19
        Me.disableButton.Text = "Down 50"
        '
        'enableButton
        '
        Me.enableButton.Anchor = CType((System.Windows.Forms.AnchorStyles.Top Or System.Windows.Forms.AnchorStyles.Right), System.Windows.Forms.AnchorStyles)
        Me.enableButton.Location = New System.Drawing.Point(395, 22)
        Me.enableButton.Name = "btnDeleteProject"
        Me.enableButton.Size = New System.Drawing.Size(90, 29)
        Me.enableButton.TabIndex = 18
        Me.enableButton.Text = "Delete"
        '
        'moduleGrid
        '
        Me.moduleGrid.AllowUserToAddRows = False
        Me.moduleGrid.AllowUserToDeleteRows = False
        Me.moduleGrid.AllowUserToResizeRows = False
        Me.moduleGrid.Anchor = CType((((System.Windows.Forms.AnchorStyles.Top Or System.Windows.Forms.AnchorStyles.Bottom) _
            Or System.Windows.Forms.AnchorStyles.Left) _
            Or System.Windows.Forms.AnchorStyles.Right), System.Windows.Forms.AnchorStyles)
        Me.moduleGrid.BackgroundColor = System.Drawing.SystemColors.Window
        Me.moduleGrid.ColumnHeadersBorderStyle = System.Windows.Forms.DataGridViewHeaderBorderStyle.[Single]
        DataGridViewCellStyle1.Alignment = System.Windows.Forms.DataGridViewContentAlignment.MiddleLeft
        DataGridViewCellStyle1.BackColor = System.Drawing.Color.FromArgb(CType(CType(240, Byte), Integer), CType(CType(242, Byte), Integer), CType(CType(244, Byte), Integer))
        DataGridViewCellStyle1.Font = New System.Drawing.Font("Segoe UI", 9.0!)
        DataGridViewCellStyle1.ForeColor = System.Drawing.Color.FromArgb(CType(CType(40, Byte), Integer), CType(CType(40, Byte), Integer), CType(CType(40, Byte), Integer))
        DataGridViewCellStyle1.Padding = New System.Windows.Forms.Padding(6, 0, 0, 0)
        DataGridViewCellStyle1.SelectionBackColor = System.Drawing.SystemColors.Highlight
        DataGridViewCellStyle1.SelectionForeColor = System.Drawing.SystemColors.HighlightText
        DataGridViewCellStyle1.WrapMode = System.Windows.Forms.DataGridViewTriState.[True]
        Me.moduleGrid.ColumnHeadersDefaultCellStyle = DataGridViewCellStyle1
        Me.moduleGrid.ColumnHeadersHeightSizeMode = System.Windows.Forms.DataGridViewColumnHeadersHeightSizeMode.AutoSize
        DataGridViewCellStyle2.Alignment = System.Windows.Forms.DataGridViewContentAlignment.MiddleLeft
        DataGridViewCellStyle2.BackColor = System.Drawing.SystemColors.Window
        DataGridViewCellStyle2.Font = New System.Drawing.Font("Segoe UI", 9.0!)
        DataGridViewCellStyle2.ForeColor = System.Drawing.SystemColors.ControlText
        DataGridViewCellStyle2.Padding = New System.Windows.Forms.Padding(6, 0, 0, 0)
        DataGridViewCellStyle2.SelectionBackColor = System.Drawing.Color.FromArgb(CType(CType(220, Byte), Integer), CType(CType(232, Byte), Integer), CType(CType(246, Byte), Integer))
        DataGridViewCellStyle2.SelectionForeColor = System.Drawing.Color.FromArgb(CType(CType(32, Byte), Integer), CType(CType(32, Byte), Integer), CType(CType(32, Byte), Integer))
        DataGridViewCellStyle2.WrapMode = System.Windows.Forms.DataGridViewTriState.[False]
        Me.moduleGrid.DefaultCellStyle = DataGridViewCellStyle2
        Me.moduleGrid.EnableHeadersVisualStyles = False
        Me.moduleGrid.GridColor = System.Drawing.Color.FromArgb(CType(CType(225, Byte), Integer), CType(CType(228, Byte), Integer), CType(CType(232, Byte), Integer))
        Me.moduleGrid.Location = New System.Drawing.Point(10, 58)
        Me.moduleGrid.MultiSelect = False
        Me.moduleGrid.Name = "dgvSelectedProjects"
        Me.moduleGrid.RowHeadersVisible = False
        Me.moduleGrid.RowTemplate.Height = 24
        Me.moduleGrid.SelectionMode = System.Windows.Forms.DataGridViewSelectionMode.FullRowSelect
        Me.moduleGrid.Size = New System.Drawing.Size(604, 495)
        Me.moduleGrid.TabIndex = 0
        '
        'detailsGroup
        '
        Me.detailsGroup.Anchor = CType((System.Windows.Forms.AnchorStyles.Top Or System.Windows.Forms.AnchorStyles.Right), System.Windows.Forms.AnchorStyles)
        Me.detailsGroup.Controls.Add(Me.detailsPathBox)
        Me.detailsGroup.Controls.Add(Me.browseButton)
        Me.detailsGroup.Controls.Add(Me.applyButton)
        Me.detailsGroup.Controls.Add(Me.autoStartCheck)
        Me.detailsGroup.Controls.Add(Me.statusLabel)
        Me.detailsGroup.Controls.Add(Me.actionPanel)
        Me.detailsGroup.Controls.Add(Me.profileNameBox)
        Me.detailsGroup.Controls.Add(Me.saveProfileButton)
        Me.detailsGroup.Controls.Add(Me.profileLabel)
        Me.detailsGroup.Location = New System.Drawing.Point(648, 50)
        Me.detailsGroup.Name = "gbBrowse"
        Me.detailsGroup.Size = New System.Drawing.Size(344, 204)
        Me.detailsGroup.TabIndex = 4
        Me.detailsGroup.TabStop = False
        Me.detailsGroup.Text = "Search Project Path"
        '
        'detailsPathBox
        '
        Me.detailsPathBox.Anchor = CType(((System.Windows.Forms.AnchorStyles.Top Or System.Windows.Forms.AnchorStyles.Left) _
            Or System.Windows.Forms.AnchorStyles.Right), System.Windows.Forms.AnchorStyles)
        Me.detailsPathBox.Font = New System.Drawing.Font("Microsoft Sans Serif", 9.0!)
        Me.detailsPathBox.Location = New System.Drawing.Point(12, 28)
        Me.detailsPathBox.Name = "txtBrowseScript"
        Me.detailsPathBox.Size = New System.Drawing.Size(320, 21)
        Me.detailsPathBox.TabIndex = 1
        '
        'browseButton
        '
        Me.browseButton.Location = New System.Drawing.Point(12, 60)
        Me.browseButton.Name = "btnBrowseScript"
        Me.browseButton.Size = New System.Drawing.Size(96, 29)
        Me.browseButton.TabIndex = 2
        Me.browseButton.Text = "Browse..."
        '
        'applyButton
        '
        Me.applyButton.Location = New System.Drawing.Point(116, 60)
        Me.applyButton.Name = "btnErlSuche"
        Me.applyButton.Size = New System.Drawing.Size(96, 29)
        Me.applyButton.TabIndex = 3
        Me.applyButton.Text = "OK"
        '
        'autoStartCheck
        '
        Me.autoStartCheck.AutoSize = True
        Me.autoStartCheck.Location = New System.Drawing.Point(12, 98)
        Me.autoStartCheck.Name = "chbAutoSave"
        Me.autoStartCheck.Size = New System.Drawing.Size(153, 19)
        Me.autoStartCheck.TabIndex = 4
        Me.autoStartCheck.Text = "Autosave Warning"
        '
        'statusLabel
        '
        Me.statusLabel.AutoEllipsis = True
        Me.statusLabel.ForeColor = System.Drawing.SystemColors.GrayText
        Me.statusLabel.Location = New System.Drawing.Point(12, 120)
        Me.statusLabel.Name = "lblVakFilter"
        Me.statusLabel.Size = New System.Drawing.Size(320, 18)
        Me.statusLabel.TabIndex = 5
        '
        'actionPanel
        '
        Me.actionPanel.Anchor = CType(((System.Windows.Forms.AnchorStyles.Top Or System.Windows.Forms.AnchorStyles.Left) _
            Or System.Windows.Forms.AnchorStyles.Right), System.Windows.Forms.AnchorStyles)
        Me.actionPanel.BackColor = System.Drawing.Color.FromArgb(CType(CType(229, Byte), Integer), CType(CType(231, Byte), Integer), CType(CType(235, Byte), Integer))
        Me.actionPanel.Location = New System.Drawing.Point(12, 144)
        Me.actionPanel.Name = "Panel1"
        Me.actionPanel.Size = New System.Drawing.Size(320, 1)
        Me.actionPanel.TabIndex = 6
        '
        'profileNameBox
        '
        Me.profileNameBox.Anchor = CType(((System.Windows.Forms.AnchorStyles.Top Or System.Windows.Forms.AnchorStyles.Left) _
            Or System.Windows.Forms.AnchorStyles.Right), System.Windows.Forms.AnchorStyles)
        Me.profileNameBox.Location = New System.Drawing.Point(12, 156)
        Me.profileNameBox.Name = "txtSearchParameter"
        Me.profileNameBox.Size = New System.Drawing.Size(214, 23)
        Me.profileNameBox.TabIndex = 7
        '
        'saveProfileButton
        '
        Me.saveProfileButton.Anchor = CType((System.Windows.Forms.AnchorStyles.Top Or System.Windows.Forms.AnchorStyles.Right), System.Windows.Forms.AnchorStyles)
        Me.saveProfileButton.Location = New System.Drawing.Point(240, 150)
        Me.saveProfileButton.Name = "btnSpeichern"
        Me.saveProfileButton.Size = New System.Drawing.Size(100, 29)
        Me.saveProfileButton.TabIndex = 8
        Me.saveProfileButton.Text = "Save"
        '
        'profileLabel
        '
        Me.profileLabel.AutoEllipsis = True
        Me.profileLabel.ForeColor = System.Drawing.SystemColors.GrayText
        Me.profileLabel.Location = New System.Drawing.Point(12, 184)
        Me.profileLabel.Name = "btnErl"
        Me.profileLabel.Size = New System.Drawing.Size(320, 15)
        Me.profileLabel.TabIndex = 9
        '
        'optionsGroup
        '
        Me.optionsGroup.Anchor = CType(((System.Windows.Forms.AnchorStyles.Top Or System.Windows.Forms.AnchorStyles.Bottom) _
            Or System.Windows.Forms.AnchorStyles.Right), System.Windows.Forms.AnchorStyles)
        Me.optionsGroup.Controls.Add(Me.limitLabel)
        Me.optionsGroup.Controls.Add(Me.timeoutLabel)
        Me.optionsGroup.Controls.Add(Me.retryLabel)
        Me.optionsGroup.Controls.Add(Me.versionLabel)
        Me.optionsGroup.Controls.Add(Me.authorLabel)
        Me.optionsGroup.Controls.Add(Me.helpLink)
        Me.optionsGroup.Controls.Add(Me.sizeLabel)
        Me.optionsGroup.Controls.Add(Me.dateLabel)
        Me.optionsGroup.Controls.Add(Me.pathLabel)
        Me.optionsGroup.Controls.Add(Me.pathValueLabel)
        Me.optionsGroup.Controls.Add(Me.stateLabel)
        Me.optionsGroup.Controls.Add(Me.countLabel)
        Me.optionsGroup.Controls.Add(Me.ownerLabel)
        Me.optionsGroup.Controls.Add(Me.supportLink)
        Me.optionsGroup.Location = New System.Drawing.Point(648, 264)
        Me.optionsGroup.Name = "LblSearch"
        Me.optionsGroup.Size = New System.Drawing.Size(344, 244)
        Me.optionsGroup.TabIndex = 5
        Me.optionsGroup.TabStop = False
        Me.optionsGroup.Text = "Current Configuration Details"
        '
        'limitLabel
        '
        Me.limitLabel.Font = New System.Drawing.Font("Segoe UI", 10.5!, System.Drawing.FontStyle.Bold)
        Me.limitLabel.Location = New System.Drawing.Point(12, 24)
        Me.limitLabel.Name = "GB_SV"
        Me.limitLabel.Size = New System.Drawing.Size(124, 19)
        Me.limitLabel.TabIndex = 0
        Me.limitLabel.Text = "VAULT PDM"
        '
        'timeoutLabel
        '
        Me.timeoutLabel.ForeColor = System.Drawing.SystemColors.GrayText
        Me.timeoutLabel.Location = New System.Drawing.Point(12, 56)
        Me.timeoutLabel.Name = "lblLegendValue"
        Me.timeoutLabel.Size = New System.Drawing.Size(39, 15)
        Me.timeoutLabel.TabIndex = 2
        Me.timeoutLabel.Text = "Value"
        '
        'retryLabel
        '
        Me.retryLabel.AutoSize = True
        Me.retryLabel.Font = New System.Drawing.Font("Segoe UI", 9.0!, System.Drawing.FontStyle.Bold)
        Me.retryLabel.Location = New System.Drawing.Point(120, 56)
        Me.retryLabel.Name = "lblLegendKey"
        Me.retryLabel.Size = New System.Drawing.Size(19, 15)
        Me.retryLabel.TabIndex = 3
        Me.retryLabel.Text = "..."
        '
        'versionLabel
        '
        Me.versionLabel.ForeColor = System.Drawing.SystemColors.GrayText
        Me.versionLabel.Location = New System.Drawing.Point(12, 80)
        Me.versionLabel.Name = "lblLegendSection"
        Me.versionLabel.Size = New System.Drawing.Size(67, 15)
        Me.versionLabel.TabIndex = 4
        Me.versionLabel.Text = "Section"
        '
        'authorLabel
        '
        Me.authorLabel.AutoSize = True
        Me.authorLabel.Location = New System.Drawing.Point(120, 80)
        Me.authorLabel.Name = "lblLegendNotSet"
        Me.authorLabel.Size = New System.Drawing.Size(19, 15)
        Me.authorLabel.TabIndex = 5
        Me.authorLabel.Text = "..."
        '
        'helpLink
        '
        Me.helpLink.AutoSize = True
        Me.helpLink.Location = New System.Drawing.Point(286, 80)
        Me.helpLink.Name = "lblLegendFlagged"
        Me.helpLink.Size = New System.Drawing.Size(59, 15)
        Me.helpLink.TabIndex = 22
        Me.helpLink.TabStop = True
        Me.helpLink.Text = "Flagged"
        Me.helpLink.Visible = False
        '
        'sizeLabel
        '
        Me.sizeLabel.ForeColor = System.Drawing.SystemColors.GrayText
        Me.sizeLabel.Location = New System.Drawing.Point(12, 104)
        Me.sizeLabel.Name = "lblLegendIpropNotSet"
        Me.sizeLabel.Size = New System.Drawing.Size(59, 15)
        Me.sizeLabel.TabIndex = 6
        Me.sizeLabel.Text = "Not set"
        '
        'dateLabel
        '
        Me.dateLabel.AutoSize = True
        Me.dateLabel.Location = New System.Drawing.Point(120, 104)
        Me.dateLabel.Name = "lblLegendMapped"
        Me.dateLabel.Size = New System.Drawing.Size(19, 15)
        Me.dateLabel.TabIndex = 7
        Me.dateLabel.Text = "..."
        '
        'pathLabel
        '
        Me.pathLabel.ForeColor = System.Drawing.SystemColors.GrayText
        Me.pathLabel.Location = New System.Drawing.Point(12, 128)
        Me.pathLabel.Name = "lblLegendIPROP"
        Me.pathLabel.Size = New System.Drawing.Size(51, 15)
        Me.pathLabel.TabIndex = 10
        Me.pathLabel.Text = "Mapping"
        '
        'pathValueLabel
        '
        Me.pathValueLabel.AutoSize = True
        Me.pathValueLabel.Location = New System.Drawing.Point(120, 128)
        Me.pathValueLabel.Name = "LLIProp"
        Me.pathValueLabel.Size = New System.Drawing.Size(19, 15)
        Me.pathValueLabel.TabIndex = 11
        Me.pathValueLabel.Text = "..."
        '
        'stateLabel
        '
        Me.stateLabel.ForeColor = System.Drawing.SystemColors.GrayText
        Me.stateLabel.Location = New System.Drawing.Point(12, 152)
        Me.stateLabel.Name = ""
        Me.stateLabel.Size = New System.Drawing.Size(53, 15)
        Me.stateLabel.TabIndex = 12
        Me.stateLabel.Text = ""
        '
        'countLabel
        '
        Me.countLabel.AutoSize = True
        Me.countLabel.Location = New System.Drawing.Point(120, 152)
        Me.countLabel.Name = ""
        Me.countLabel.Size = New System.Drawing.Size(19, 15)
        Me.countLabel.TabIndex = 13
        Me.countLabel.Text = "..."
        '
        'ownerLabel
        '
        Me.ownerLabel.ForeColor = System.Drawing.SystemColors.GrayText
        Me.ownerLabel.Location = New System.Drawing.Point(12, 180)
        Me.ownerLabel.Name = ""
        Me.ownerLabel.Size = New System.Drawing.Size(67, 15)
        Me.ownerLabel.TabIndex = 14
        Me.ownerLabel.Text = ""
        '
        'supportLink
        '
        Me.supportLink.Anchor = CType((((System.Windows.Forms.AnchorStyles.Top Or System.Windows.Forms.AnchorStyles.Bottom) _
            Or System.Windows.Forms.AnchorStyles.Left) _
            Or System.Windows.Forms.AnchorStyles.Right), System.Windows.Forms.AnchorStyles)
        Me.supportLink.AutoEllipsis = True
        Me.supportLink.LinkBehavior = System.Windows.Forms.LinkBehavior.HoverUnderline
        Me.supportLink.Location = New System.Drawing.Point(120, 180)
        Me.supportLink.Name = ""
        Me.supportLink.Size = New System.Drawing.Size(216, 50)
        Me.supportLink.TabIndex = 15
        Me.supportLink.TabStop = True
        Me.supportLink.Text = "..."
        '
        'moduleGroup
        '
        Me.moduleGroup.Anchor = CType((System.Windows.Forms.AnchorStyles.Bottom Or System.Windows.Forms.AnchorStyles.Right), System.Windows.Forms.AnchorStyles)
        Me.moduleGroup.Controls.Add(Me.moduleInfoLabel)
        Me.moduleGroup.Controls.Add(Me.errorLabel)
        Me.moduleGroup.Controls.Add(Me.importButton)
        Me.moduleGroup.Controls.Add(Me.exportButton)
        Me.moduleGroup.Controls.Add(Me.reloadButton)
        Me.moduleGroup.Location = New System.Drawing.Point(648, 510)
        Me.moduleGroup.Name = "Gb_Mapping"
        Me.moduleGroup.Size = New System.Drawing.Size(344, 103)
        Me.moduleGroup.TabIndex = 6
        Me.moduleGroup.TabStop = False
        Me.moduleGroup.Text = "Vault / Local Mapping"
        '
        'moduleInfoLabel
        '
        Me.moduleInfoLabel.ForeColor = System.Drawing.SystemColors.GrayText
        Me.moduleInfoLabel.Location = New System.Drawing.Point(10, 24)
        Me.moduleInfoLabel.Name = "lblVault_BM_Part_Number"
        Me.moduleInfoLabel.Size = New System.Drawing.Size(42, 15)
        Me.moduleInfoLabel.TabIndex = 0
        Me.moduleInfoLabel.Text = "Artikel"
        '
        'errorLabel
        '
        Me.errorLabel.ForeColor = System.Drawing.SystemColors.GrayText
        Me.errorLabel.Location = New System.Drawing.Point(60, 24)
        Me.errorLabel.Name = "lblVault_BM_Revision"
        Me.errorLabel.Size = New System.Drawing.Size(74, 15)
        Me.errorLabel.TabIndex = 1
        Me.errorLabel.Text = "Master-Index"
        '
        'importButton
        '
        Me.importButton.Location = New System.Drawing.Point(10, 58)
        Me.importButton.Name = "lblVault_BM_Datum"
        Me.importButton.Size = New System.Drawing.Size(140, 29)
        Me.importButton.TabIndex = 2
        Me.importButton.Text = "Down 50"
        '
        'exportButton
        '
        Me.exportButton.Location = New System.Drawing.Point(163, 58)
        Me.exportButton.Name = "LblVault_Description"
        Me.exportButton.Size = New System.Drawing.Size(82, 29)
        Me.exportButton.TabIndex = 3
        Me.exportButton.Text = "Description"
        '
        'reloadButton
        '
        Me.reloadButton.Location = New System.Drawing.Point(258, 58)
        Me.reloadButton.Name = "lblVault_BM_State"
        Me.reloadButton.Size = New System.Drawing.Size(82, 29)
        Me.reloadButton.TabIndex = 4
        Me.reloadButton.Text = "Lifecycle"
        '
        'checkButton
        '
        Me.checkButton.Anchor = CType((System.Windows.Forms.AnchorStyles.Bottom Or System.Windows.Forms.AnchorStyles.Left), System.Windows.Forms.AnchorStyles)
        Me.checkButton.Location = New System.Drawing.Point(307, 625)
        Me.checkButton.Name = "lblVault_BM_Creator"
        Me.checkButton.Size = New System.Drawing.Size(92, 34)
        Me.checkButton.TabIndex = 11
        Me.checkButton.Text = "Verantwortlicher"
        '
        'repairButton
        '
        Me.repairButton.Anchor = CType((System.Windows.Forms.AnchorStyles.Bottom Or System.Windows.Forms.AnchorStyles.Left), System.Windows.Forms.AnchorStyles)
        Me.repairButton.Location = New System.Drawing.Point(602, 625)
        Me.repairButton.Name = "LblVault_Description2"
        Me.repairButton.Size = New System.Drawing.Size(92, 34)
        Me.repairButton.TabIndex = 12
        Me.repairButton.Text = "Description"
        '
        'resetButton
        '
        Me.resetButton.Anchor = CType((System.Windows.Forms.AnchorStyles.Top Or System.Windows.Forms.AnchorStyles.Right), System.Windows.Forms.AnchorStyles)
        Me.resetButton.Location = New System.Drawing.Point(834, 13)
        Me.resetButton.Name = "LblVault_SK_EntryValue"
        Me.resetButton.Size = New System.Drawing.Size(96, 28)
        Me.resetButton.TabIndex = 17
        Me.resetButton.Text = "Local"
        '
        'scanButton
        '
        Me.scanButton.Anchor = CType((System.Windows.Forms.AnchorStyles.Top Or System.Windows.Forms.AnchorStyles.Right), System.Windows.Forms.AnchorStyles)
        Me.scanButton.Location = New System.Drawing.Point(933, 13)
        Me.scanButton.Name = "LblVault_BM_Name_Project_DE"
        Me.scanButton.Size = New System.Drawing.Size(55, 28)
        Me.scanButton.TabIndex = 18
        Me.scanButton.Text = "Vault"
        '
        'openFolderButton
        '
        Me.openFolderButton.Anchor = CType((System.Windows.Forms.AnchorStyles.Bottom Or System.Windows.Forms.AnchorStyles.Left), System.Windows.Forms.AnchorStyles)
        Me.openFolderButton.Location = New System.Drawing.Point(12, 625)
        Me.openFolderButton.Name = "LblValue_Emtpy"
        Me.openFolderButton.Size = New System.Drawing.Size(92, 34)
        Me.openFolderButton.TabIndex = 13
        Me.openFolderButton.Text = "-"
        '
        'closeButton
        '
        Me.closeButton.Anchor = CType((System.Windows.Forms.AnchorStyles.Bottom Or System.Windows.Forms.AnchorStyles.Right), System.Windows.Forms.AnchorStyles)
        Me.closeButton.Location = New System.Drawing.Point(897, 625)
        Me.closeButton.Name = "LblFirma"
        Me.closeButton.Size = New System.Drawing.Size(92, 34)
        Me.closeButton.TabIndex = 14
        Me.closeButton.Text = "Company"
        '
        'progressLabel
        '
        Me.progressLabel.Anchor = CType((System.Windows.Forms.AnchorStyles.Bottom Or System.Windows.Forms.AnchorStyles.Left), System.Windows.Forms.AnchorStyles)
        Me.progressLabel.AutoSize = True
        Me.progressLabel.ForeColor = System.Drawing.SystemColors.GrayText
        Me.progressLabel.Location = New System.Drawing.Point(16, 662)
        Me.progressLabel.Name = "LblVault_Author"
        Me.progressLabel.Size = New System.Drawing.Size(0, 15)
        Me.progressLabel.TabIndex = 15
        '
        'loadProgress
        '
        Me.loadProgress.Anchor = CType((System.Windows.Forms.AnchorStyles.Bottom Or System.Windows.Forms.AnchorStyles.Right), System.Windows.Forms.AnchorStyles)
        Me.loadProgress.Location = New System.Drawing.Point(811, 663)
        Me.loadProgress.MarqueeAnimationSpeed = 30
        Me.loadProgress.Name = "Lbl_Geprueft_von"
        Me.loadProgress.Size = New System.Drawing.Size(101, 19)
        Me.loadProgress.Style = System.Windows.Forms.ProgressBarStyle.Marquee
        Me.loadProgress.TabIndex = 16
        Me.loadProgress.Visible = False
        '
        'updateLink
        '
        Me.updateLink.Anchor = CType((System.Windows.Forms.AnchorStyles.Bottom Or System.Windows.Forms.AnchorStyles.Right), System.Windows.Forms.AnchorStyles)
        Me.updateLink.AutoSize = True
        Me.updateLink.LinkBehavior = System.Windows.Forms.LinkBehavior.HoverUnderline
        Me.updateLink.Location = New System.Drawing.Point(918, 664)
        Me.updateLink.Name = "LblVault_Owner"
        Me.updateLink.Size = New System.Drawing.Size(71, 15)
        Me.updateLink.TabIndex = 16
        Me.updateLink.TabStop = True
        Me.updateLink.Text = "Ersteller"
        Me.updateLink.TextAlign = System.Drawing.ContentAlignment.MiddleRight
        '
        'MainForm
        '
        Me.AutoScaleDimensions = New System.Drawing.SizeF(96.0!, 96.0!)
        Me.AutoScaleMode = System.Windows.Forms.AutoScaleMode.Dpi
        Me.BackColor = System.Drawing.Color.FromArgb(CType(CType(248, Byte), Integer), CType(CType(249, Byte), Integer), CType(CType(250, Byte), Integer))
        Me.ClientSize = New System.Drawing.Size(1008, 683)
        Me.Controls.Add(Me.titleLabel)
        Me.Controls.Add(Me.searchBox)
        Me.Controls.Add(Me.searchButton)
        Me.Controls.Add(Me.filterLabel)
        Me.Controls.Add(Me.moduleFilter)
        Me.Controls.Add(Me.gridGroup)
        Me.Controls.Add(Me.detailsGroup)
        Me.Controls.Add(Me.optionsGroup)
        Me.Controls.Add(Me.moduleGroup)
        Me.Controls.Add(Me.checkButton)
        Me.Controls.Add(Me.repairButton)
        Me.Controls.Add(Me.resetButton)
        Me.Controls.Add(Me.scanButton)
        Me.Controls.Add(Me.openFolderButton)
        Me.Controls.Add(Me.closeButton)
        Me.Controls.Add(Me.progressLabel)
        Me.Controls.Add(Me.loadProgress)
        Me.Controls.Add(Me.updateLink)
        Me.MaximizeBox = False
        Me.MinimumSize = New System.Drawing.Size(1024, 680)
        Me.Name = "BM_AppMain"
        Me.StartPosition = System.Windows.Forms.FormStartPosition.CenterParent
        Me.Text = "BM_Directory Configuration"
        Me.gridGroup.ResumeLayout(False)
        CType(Me.moduleGrid, System.ComponentModel.ISupportInitialize).EndInit()
        Me.detailsGroup.ResumeLayout(False)
        Me.detailsGroup.PerformLayout()
        Me.optionsGroup.ResumeLayout(False)
        Me.optionsGroup.PerformLayout()
        Me.moduleGroup.ResumeLayout(False)
        Me.ResumeLayout(False)
        Me.PerformLayout()

    End Sub

    Friend WithEvents pathValueLabel As Label
End Class
