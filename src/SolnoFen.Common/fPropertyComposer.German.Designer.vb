<Global.Microsoft.VisualBasic.CompilerServices.DesignerGenerated()> _
Partial Class fPropertyComposer
    Inherits System.Windows.Forms.Form

    'Das Formular überschreibt den Löschvorgang, um die Komponentenliste zu bereinigen.
    <System.Diagnostics.DebuggerNonUserCode()> _
    Protected Overrides Sub Dispose(ByVal disposing As Boolean)
        Try
            If disposing AndAlso components IsNot Nothing Then
                components.Dispose()
            End If
        Finally
            MyBase.Dispose(disposing)
        End Try
    End Sub

    'Wird vom Windows Form-Designer benötigt.
    Private components As System.ComponentModel.IContainer

    'Hinweis: Die folgende Prozedur ist für den Windows Form-Designer erforderlich.
    'Das Bearbeiten ist mit dem Windows Form-Designer möglich.  
    'Das Bearbeiten mit dem Code-Editor ist nicht möglich.
    <System.Diagnostics.DebuggerStepThrough()> _
    Private Sub InitializeComponent()
        Me.components = New System.ComponentModel.Container()
        Me.Label1 = New System.Windows.Forms.Label()
        Me.cmbType = New System.Windows.Forms.ComboBox()
        Me.rtbTemplate = New System.Windows.Forms.RichTextBox()
        Me.btnAddProperty = New System.Windows.Forms.Button()
        Me.cmbProperty = New System.Windows.Forms.ComboBox()
        Me.cmbPropertySet = New System.Windows.Forms.ComboBox()
        Me.cmbOpendDocuments = New System.Windows.Forms.ComboBox()
        Me.gSelectDocument = New System.Windows.Forms.GroupBox()
        Me.btnSelOpendDocs = New System.Windows.Forms.Button()
        Me.Button1 = New System.Windows.Forms.Button()
        Me.RadioButton1 = New System.Windows.Forms.RadioButton()
        Me.btnReloadOpendDocs = New System.Windows.Forms.Button()
        Me.cmbTemplateDocuments = New System.Windows.Forms.ComboBox()
        Me.rdbOpendDocs = New System.Windows.Forms.RadioButton()
        Me.rdbTempDocs = New System.Windows.Forms.RadioButton()
        Me.rdbActiveDoc = New System.Windows.Forms.RadioButton()
        Me.btnSelect = New System.Windows.Forms.Button()
        Me.btnAddCustom = New System.Windows.Forms.Button()
        Me.txtAddCustom = New System.Windows.Forms.TextBox()
        Me.chkAddCustom = New System.Windows.Forms.CheckBox()
        Me.btnExit = New System.Windows.Forms.Button()
        Me.Label2 = New System.Windows.Forms.Label()
        Me.ToolTip1 = New System.Windows.Forms.ToolTip(Me.components)
        Me.picBM = New System.Windows.Forms.PictureBox()
        Me.gSelectDocument.SuspendLayout()
        CType(Me.picBM, System.ComponentModel.ISupportInitialize).BeginInit()
        Me.SuspendLayout()
        '
        'Label1
        '
        Me.Label1.Location = New System.Drawing.Point(10, 102)
        Me.Label1.Name = "Label1"
        Me.Label1.Size = New System.Drawing.Size(73, 13)
        Me.Label1.TabIndex = 15
        Me.Label1.Text = "Eigenschaft von"
        '
        'cmbType
        '
        Me.cmbType.Anchor = CType(((System.Windows.Forms.AnchorStyles.Top Or System.Windows.Forms.AnchorStyles.Left) _
            Or System.Windows.Forms.AnchorStyles.Right), System.Windows.Forms.AnchorStyles)
        Me.cmbType.DropDownStyle = System.Windows.Forms.ComboBoxStyle.DropDownList
        Me.cmbType.FormattingEnabled = True
        Me.cmbType.Location = New System.Drawing.Point(93, 98)
        Me.cmbType.Name = "cmbType"
        Me.cmbType.Size = New System.Drawing.Size(133, 21)
        Me.cmbType.TabIndex = 14
        '
        'rtbTemplate
        '
        Me.rtbTemplate.Anchor = CType((((System.Windows.Forms.AnchorStyles.Top Or System.Windows.Forms.AnchorStyles.Bottom) _
            Or System.Windows.Forms.AnchorStyles.Left) _
            Or System.Windows.Forms.AnchorStyles.Right), System.Windows.Forms.AnchorStyles)
        Me.rtbTemplate.Location = New System.Drawing.Point(93, 196)
        Me.rtbTemplate.Name = "rtbTemplate"
        Me.rtbTemplate.Size = New System.Drawing.Size(261, 47)
        Me.rtbTemplate.TabIndex = 12
        Me.rtbTemplate.Text = ""
        '
        'btnAddProperty
        '
        Me.btnAddProperty.Location = New System.Drawing.Point(10, 196)
        Me.btnAddProperty.Name = "btnAddProperty"
        Me.btnAddProperty.Size = New System.Drawing.Size(79, 30)
        Me.btnAddProperty.TabIndex = 10
        Me.btnAddProperty.Text = "Hinzufügen"
        '
        'cmbProperty
        '
        Me.cmbProperty.Anchor = CType(((System.Windows.Forms.AnchorStyles.Top Or System.Windows.Forms.AnchorStyles.Left) _
            Or System.Windows.Forms.AnchorStyles.Right), System.Windows.Forms.AnchorStyles)
        Me.cmbProperty.DropDownStyle = System.Windows.Forms.ComboBoxStyle.DropDownList
        Me.cmbProperty.FormattingEnabled = True
        Me.cmbProperty.Location = New System.Drawing.Point(93, 148)
        Me.cmbProperty.Name = "cmbProperty"
        Me.cmbProperty.Size = New System.Drawing.Size(219, 21)
        Me.cmbProperty.TabIndex = 9
        '
        'cmbPropertySet
        '
        Me.cmbPropertySet.Anchor = CType(((System.Windows.Forms.AnchorStyles.Top Or System.Windows.Forms.AnchorStyles.Left) _
            Or System.Windows.Forms.AnchorStyles.Right), System.Windows.Forms.AnchorStyles)
        Me.cmbPropertySet.DropDownStyle = System.Windows.Forms.ComboBoxStyle.DropDownList
        Me.cmbPropertySet.FormattingEnabled = True
        Me.cmbPropertySet.Location = New System.Drawing.Point(93, 123)
        Me.cmbPropertySet.Name = "cmbPropertySet"
        Me.cmbPropertySet.Size = New System.Drawing.Size(219, 21)
        Me.cmbPropertySet.TabIndex = 8
        '
        'cmbOpendDocuments
        '
        Me.cmbOpendDocuments.Anchor = CType(((System.Windows.Forms.AnchorStyles.Top Or System.Windows.Forms.AnchorStyles.Left) _
            Or System.Windows.Forms.AnchorStyles.Right), System.Windows.Forms.AnchorStyles)
        Me.cmbOpendDocuments.DropDownStyle = System.Windows.Forms.ComboBoxStyle.DropDownList
        Me.cmbOpendDocuments.Enabled = False
        Me.cmbOpendDocuments.FormattingEnabled = True
        Me.cmbOpendDocuments.Location = New System.Drawing.Point(147, 65)
        Me.cmbOpendDocuments.Name = "cmbOpendDocuments"
        Me.cmbOpendDocuments.Size = New System.Drawing.Size(137, 21)
        Me.cmbOpendDocuments.TabIndex = 18
        '
        'gSelectDocument
        '
        Me.gSelectDocument.Anchor = CType(((System.Windows.Forms.AnchorStyles.Top Or System.Windows.Forms.AnchorStyles.Left) _
            Or System.Windows.Forms.AnchorStyles.Right), System.Windows.Forms.AnchorStyles)
        Me.gSelectDocument.Controls.Add(Me.btnSelOpendDocs)
        Me.gSelectDocument.Controls.Add(Me.Button1)
        Me.gSelectDocument.Controls.Add(Me.RadioButton1)
        Me.gSelectDocument.Controls.Add(Me.btnReloadOpendDocs)
        Me.gSelectDocument.Controls.Add(Me.cmbTemplateDocuments)
        Me.gSelectDocument.Controls.Add(Me.rdbOpendDocs)
        Me.gSelectDocument.Controls.Add(Me.rdbTempDocs)
        Me.gSelectDocument.Controls.Add(Me.rdbActiveDoc)
        Me.gSelectDocument.Controls.Add(Me.cmbOpendDocuments)
        Me.gSelectDocument.Location = New System.Drawing.Point(10, 3)
        Me.gSelectDocument.Name = "gSelectDocument"
        Me.gSelectDocument.Size = New System.Drawing.Size(345, 92)
        Me.gSelectDocument.TabIndex = 19
        Me.gSelectDocument.TabStop = False
        Me.gSelectDocument.Text = "Dokument und Eigenschaften auswählen"
        '
        'btnSelOpendDocs
        '
        Me.btnSelOpendDocs.Anchor = CType((System.Windows.Forms.AnchorStyles.Top Or System.Windows.Forms.AnchorStyles.Right), System.Windows.Forms.AnchorStyles)
        Me.btnSelOpendDocs.Enabled = False
        Me.btnSelOpendDocs.FlatAppearance.BorderColor = System.Drawing.Color.White
        Me.btnSelOpendDocs.Location = New System.Drawing.Point(317, 64)
        Me.btnSelOpendDocs.Name = "btnSelOpendDocs"
        Me.btnSelOpendDocs.Size = New System.Drawing.Size(25, 25)
        Me.btnSelOpendDocs.TabIndex = 27
        Me.ToolTip1.SetToolTip(Me.btnSelOpendDocs, "Dokument aus einer Baugruppe entnehmen.")
        '
        'Button1
        '
        Me.Button1.Anchor = CType((System.Windows.Forms.AnchorStyles.Top Or System.Windows.Forms.AnchorStyles.Right), System.Windows.Forms.AnchorStyles)
        Me.Button1.Enabled = False
        Me.Button1.Location = New System.Drawing.Point(294, 10)
        Me.Button1.Name = "Button1"
        Me.Button1.Size = New System.Drawing.Size(46, 20)
        Me.Button1.TabIndex = 26
        Me.Button1.Text = "OK"
        Me.Button1.UseVisualStyleBackColor = True
        Me.Button1.Visible = False
        '
        'RadioButton1
        '
        Me.RadioButton1.Anchor = CType((System.Windows.Forms.AnchorStyles.Top Or System.Windows.Forms.AnchorStyles.Right), System.Windows.Forms.AnchorStyles)
        Me.RadioButton1.Enabled = False
        Me.RadioButton1.Location = New System.Drawing.Point(157, 10)
        Me.RadioButton1.Name = "RadioButton1"
        Me.RadioButton1.Size = New System.Drawing.Size(122, 17)
        Me.RadioButton1.TabIndex = 25
        Me.RadioButton1.Text = "Aktive Zeichnung"
        Me.RadioButton1.UseVisualStyleBackColor = True
        Me.RadioButton1.Visible = False
        '
        'btnReloadOpendDocs
        '
        Me.btnReloadOpendDocs.Anchor = CType((System.Windows.Forms.AnchorStyles.Top Or System.Windows.Forms.AnchorStyles.Right), System.Windows.Forms.AnchorStyles)
        Me.btnReloadOpendDocs.Enabled = False
        Me.btnReloadOpendDocs.FlatAppearance.BorderColor = System.Drawing.Color.White
        Me.btnReloadOpendDocs.Location = New System.Drawing.Point(289, 64)
        Me.btnReloadOpendDocs.Name = "btnReloadOpendDocs"
        Me.btnReloadOpendDocs.Size = New System.Drawing.Size(25, 25)
        Me.btnReloadOpendDocs.TabIndex = 23
        Me.ToolTip1.SetToolTip(Me.btnReloadOpendDocs, "Liste aktualisieren")
        Me.btnReloadOpendDocs.UseVisualStyleBackColor = False
        '
        'cmbTemplateDocuments
        '
        Me.cmbTemplateDocuments.Anchor = CType(((System.Windows.Forms.AnchorStyles.Top Or System.Windows.Forms.AnchorStyles.Left) _
            Or System.Windows.Forms.AnchorStyles.Right), System.Windows.Forms.AnchorStyles)
        Me.cmbTemplateDocuments.DropDownStyle = System.Windows.Forms.ComboBoxStyle.DropDownList
        Me.cmbTemplateDocuments.Enabled = False
        Me.cmbTemplateDocuments.FormattingEnabled = True
        Me.cmbTemplateDocuments.Location = New System.Drawing.Point(147, 39)
        Me.cmbTemplateDocuments.Name = "cmbTemplateDocuments"
        Me.cmbTemplateDocuments.Size = New System.Drawing.Size(137, 21)
        Me.cmbTemplateDocuments.TabIndex = 22
        '
        'rdbOpendDocs
        '
        Me.rdbOpendDocs.Location = New System.Drawing.Point(4, 67)
        Me.rdbOpendDocs.Name = "rdbOpendDocs"
        Me.rdbOpendDocs.Size = New System.Drawing.Size(122, 17)
        Me.rdbOpendDocs.TabIndex = 21
        Me.rdbOpendDocs.Text = "Geöffnete Dokumente"
        Me.rdbOpendDocs.UseVisualStyleBackColor = True
        '
        'rdbTempDocs
        '
        Me.rdbTempDocs.Location = New System.Drawing.Point(4, 41)
        Me.rdbTempDocs.Name = "rdbTempDocs"
        Me.rdbTempDocs.Size = New System.Drawing.Size(132, 17)
        Me.rdbTempDocs.TabIndex = 20
        Me.rdbTempDocs.Text = "Vorlagen Dokumente"
        Me.rdbTempDocs.UseVisualStyleBackColor = True
        '
        'rdbActiveDoc
        '
        Me.rdbActiveDoc.Checked = True
        Me.rdbActiveDoc.Location = New System.Drawing.Point(4, 15)
        Me.rdbActiveDoc.Name = "rdbActiveDoc"
        Me.rdbActiveDoc.Size = New System.Drawing.Size(117, 19)
        Me.rdbActiveDoc.TabIndex = 19
        Me.rdbActiveDoc.TabStop = True
        Me.rdbActiveDoc.Text = "Aktives Dokument"
        Me.rdbActiveDoc.UseVisualStyleBackColor = True
        '
        'btnSelect
        '
        Me.btnSelect.Anchor = CType((System.Windows.Forms.AnchorStyles.Bottom Or System.Windows.Forms.AnchorStyles.Left), System.Windows.Forms.AnchorStyles)
        Me.btnSelect.Location = New System.Drawing.Point(9, 252)
        Me.btnSelect.Name = "btnSelect"
        Me.btnSelect.Size = New System.Drawing.Size(64, 30)
        Me.btnSelect.TabIndex = 21
        Me.btnSelect.Text = "OK"
        '
        'btnAddCustom
        '
        Me.btnAddCustom.Anchor = CType((System.Windows.Forms.AnchorStyles.Top Or System.Windows.Forms.AnchorStyles.Right), System.Windows.Forms.AnchorStyles)
        Me.btnAddCustom.Enabled = False
        Me.btnAddCustom.Location = New System.Drawing.Point(316, 172)
        Me.btnAddCustom.Name = "btnAddCustom"
        Me.btnAddCustom.Size = New System.Drawing.Size(39, 23)
        Me.btnAddCustom.TabIndex = 27
        Me.btnAddCustom.Text = "+"
        Me.btnAddCustom.UseVisualStyleBackColor = True
        '
        'txtAddCustom
        '
        Me.txtAddCustom.Anchor = CType(((System.Windows.Forms.AnchorStyles.Top Or System.Windows.Forms.AnchorStyles.Left) _
            Or System.Windows.Forms.AnchorStyles.Right), System.Windows.Forms.AnchorStyles)
        Me.txtAddCustom.Enabled = False
        Me.txtAddCustom.Location = New System.Drawing.Point(192, 172)
        Me.txtAddCustom.Name = "txtAddCustom"
        Me.txtAddCustom.Size = New System.Drawing.Size(120, 22)
        Me.txtAddCustom.TabIndex = 28
        '
        'chkAddCustom
        '
        Me.chkAddCustom.Location = New System.Drawing.Point(93, 174)
        Me.chkAddCustom.Name = "chkAddCustom"
        Me.chkAddCustom.Size = New System.Drawing.Size(89, 17)
        Me.chkAddCustom.TabIndex = 29
        Me.chkAddCustom.Text = "Eigene Eingabe"
        Me.chkAddCustom.UseVisualStyleBackColor = True
        '
        'btnExit
        '
        Me.btnExit.Anchor = CType((System.Windows.Forms.AnchorStyles.Bottom Or System.Windows.Forms.AnchorStyles.Right), System.Windows.Forms.AnchorStyles)
        Me.btnExit.Location = New System.Drawing.Point(251, 252)
        Me.btnExit.Name = "btnExit"
        Me.btnExit.Size = New System.Drawing.Size(64, 30)
        Me.btnExit.TabIndex = 30
        Me.btnExit.Text = "Abbrechen"
        '
        'Label2
        '
        Me.Label2.Location = New System.Drawing.Point(10, 152)
        Me.Label2.Name = "Label2"
        Me.Label2.Size = New System.Drawing.Size(46, 13)
        Me.Label2.TabIndex = 31
        Me.Label2.Text = "Wert von"
        '
        'picBM
        '
        Me.picBM.Anchor = CType((System.Windows.Forms.AnchorStyles.Bottom Or System.Windows.Forms.AnchorStyles.Right), System.Windows.Forms.AnchorStyles)
        Me.picBM.Cursor = System.Windows.Forms.Cursors.Hand
        Me.picBM.Location = New System.Drawing.Point(315, 244)
        Me.picBM.Name = "picBM"
        Me.picBM.Size = New System.Drawing.Size(40, 40)
        Me.picBM.SizeMode = System.Windows.Forms.PictureBoxSizeMode.Zoom
        Me.picBM.TabIndex = 41
        Me.picBM.TabStop = False
        '
        'fPropertyComposer
        '
        Me.AutoScaleDimensions = New System.Drawing.SizeF(96.0!, 96.0!)
        Me.AutoScaleMode = System.Windows.Forms.AutoScaleMode.Dpi
        Me.ClientSize = New System.Drawing.Size(357, 284)
        Me.Controls.Add(Me.picBM)
        Me.Controls.Add(Me.Label2)
        Me.Controls.Add(Me.btnExit)
        Me.Controls.Add(Me.chkAddCustom)
        Me.Controls.Add(Me.txtAddCustom)
        Me.Controls.Add(Me.btnAddCustom)
        Me.Controls.Add(Me.btnSelect)
        Me.Controls.Add(Me.gSelectDocument)
        Me.Controls.Add(Me.Label1)
        Me.Controls.Add(Me.cmbType)
        Me.Controls.Add(Me.rtbTemplate)
        Me.Controls.Add(Me.btnAddProperty)
        Me.Controls.Add(Me.cmbProperty)
        Me.Controls.Add(Me.cmbPropertySet)
        Me.Font = New System.Drawing.Font("Microsoft Sans Serif", 8.25!, System.Drawing.FontStyle.Regular, System.Drawing.GraphicsUnit.Point, CType(0, Byte))
        Me.Name = "fPropertyComposer"
        Me.Text = "Eigengeschaft zusammensetzen"
        Me.TopMost = True
        Me.gSelectDocument.ResumeLayout(False)
        CType(Me.picBM, System.ComponentModel.ISupportInitialize).EndInit()
        Me.ResumeLayout(False)
        Me.PerformLayout()

    End Sub
    Friend WithEvents Label1 As System.Windows.Forms.Label
    Friend WithEvents cmbType As System.Windows.Forms.ComboBox
    Friend WithEvents rtbTemplate As System.Windows.Forms.RichTextBox
    Friend WithEvents btnAddProperty As System.Windows.Forms.Button
    Friend WithEvents cmbProperty As System.Windows.Forms.ComboBox
    Friend WithEvents cmbPropertySet As System.Windows.Forms.ComboBox
    Friend WithEvents cmbOpendDocuments As System.Windows.Forms.ComboBox
    Friend WithEvents gSelectDocument As System.Windows.Forms.GroupBox
    Friend WithEvents rdbOpendDocs As System.Windows.Forms.RadioButton
    Friend WithEvents rdbTempDocs As System.Windows.Forms.RadioButton
    Friend WithEvents rdbActiveDoc As System.Windows.Forms.RadioButton
    Friend WithEvents btnReloadOpendDocs As System.Windows.Forms.Button
    Friend WithEvents cmbTemplateDocuments As System.Windows.Forms.ComboBox
    Friend WithEvents Button1 As System.Windows.Forms.Button
    Friend WithEvents RadioButton1 As System.Windows.Forms.RadioButton
    Friend WithEvents btnSelect As System.Windows.Forms.Button
    Friend WithEvents btnAddCustom As System.Windows.Forms.Button
    Friend WithEvents txtAddCustom As System.Windows.Forms.TextBox
    Friend WithEvents chkAddCustom As System.Windows.Forms.CheckBox
    Friend WithEvents btnExit As System.Windows.Forms.Button
    Friend WithEvents Label2 As System.Windows.Forms.Label
    Friend WithEvents btnSelOpendDocs As System.Windows.Forms.Button
    Friend WithEvents ToolTip1 As System.Windows.Forms.ToolTip
    Friend WithEvents picBM As System.Windows.Forms.PictureBox
End Class
