<Global.Microsoft.VisualBasic.CompilerServices.DesignerGenerated()> _
Partial Class FFieldEditor
    Inherits System.Windows.Forms.Form

    'Form overrides dispose to clean up the component list.
    <System.Diagnostics.DebuggerNonUserCode()> _
    Protected Overrides Sub Dispose(ByVal disposing As Boolean)
        If disposing AndAlso components IsNot Nothing Then
            components.Dispose()
        End If
        MyBase.Dispose(disposing)
    End Sub

    'Required by the Windows Form Designer
    Private components As System.ComponentModel.IContainer

    'NOTE: The following procedure is required by the Windows Form Designer
    'It can be modified using the Windows Form Designer.  
    'Do not modify it using the code editor.
    <System.Diagnostics.DebuggerStepThrough()> _
    Private Sub InitializeComponent()
        Me.components = New System.ComponentModel.Container()
        Dim resources As System.ComponentModel.ComponentResourceManager = New System.ComponentModel.ComponentResourceManager(GetType(FFieldEditor))
        Dim DataGridViewCellStyle1 As System.Windows.Forms.DataGridViewCellStyle = New System.Windows.Forms.DataGridViewCellStyle()
        Dim DataGridViewCellStyle2 As System.Windows.Forms.DataGridViewCellStyle = New System.Windows.Forms.DataGridViewCellStyle()
        Dim DataGridViewCellStyle3 As System.Windows.Forms.DataGridViewCellStyle = New System.Windows.Forms.DataGridViewCellStyle()
        Me.lstFields = New System.Windows.Forms.ListView()
        Me.imgField = New System.Windows.Forms.ImageList(Me.components)
        Me.cmbFieldType = New System.Windows.Forms.ComboBox()
        Me.txtFieldName = New System.Windows.Forms.TextBox()
        Me.cmdNewField = New System.Windows.Forms.Button()
        Me.lblName = New System.Windows.Forms.Label()
        Me.lblType = New System.Windows.Forms.Label()
        Me.cmdDelete = New System.Windows.Forms.Button()
        Me.cmdOK = New System.Windows.Forms.Button()
        Me.dgFields = New System.Windows.Forms.DataGridView()
        Me.cmdCancel = New System.Windows.Forms.Button()
        Me.cmdUp = New System.Windows.Forms.Button()
        Me.cmdDown = New System.Windows.Forms.Button()
        Me.cmdExportFields = New System.Windows.Forms.Button()
        Me.cmdShowAEList = New System.Windows.Forms.Button()
        Me.cmdShowKeys = New System.Windows.Forms.Button()
        Me.Key = New System.Windows.Forms.DataGridViewTextBoxColumn()
        Me.FieldName = New System.Windows.Forms.DataGridViewTextBoxColumn()
        Me.DisplayName = New System.Windows.Forms.DataGridViewTextBoxColumn()
        Me.FieldTypeInt = New System.Windows.Forms.DataGridViewComboBoxColumn()
        Me.FieldStdValue = New System.Windows.Forms.DataGridViewTextBoxColumn()
        Me.FieldDescription = New System.Windows.Forms.DataGridViewTextBoxColumn()
        Me.FieldCategory = New System.Windows.Forms.DataGridViewTextBoxColumn()
        Me.FieldEditor = New System.Windows.Forms.DataGridViewComboBoxColumn()
        Me.FieldDataSource = New System.Windows.Forms.DataGridViewButtonColumn()
        Me.ThemeDataFieldName = New System.Windows.Forms.DataGridViewTextBoxColumn()
        Me.FieldToolTip = New System.Windows.Forms.DataGridViewCheckBoxColumn()
        Me.FieldAnnotation = New System.Windows.Forms.DataGridViewCheckBoxColumn()
        Me.FieldReadOnly = New System.Windows.Forms.DataGridViewCheckBoxColumn()
        Me.FieldFormat = New System.Windows.Forms.DataGridViewTextBoxColumn()
        Me.Faktor = New System.Windows.Forms.DataGridViewTextBoxColumn()
        Me.FieldDataBinding = New System.Windows.Forms.DataGridViewTextBoxColumn()
        CType(Me.dgFields, System.ComponentModel.ISupportInitialize).BeginInit()
        Me.SuspendLayout()
        '
        'lstFields
        '
        Me.lstFields.Anchor = CType((((System.Windows.Forms.AnchorStyles.Top Or System.Windows.Forms.AnchorStyles.Bottom) _
                    Or System.Windows.Forms.AnchorStyles.Left) _
                    Or System.Windows.Forms.AnchorStyles.Right), System.Windows.Forms.AnchorStyles)
        Me.lstFields.HideSelection = False
        Me.lstFields.Location = New System.Drawing.Point(311, 6)
        Me.lstFields.Name = "lstFields"
        Me.lstFields.Size = New System.Drawing.Size(588, 21)
        Me.lstFields.SmallImageList = Me.imgField
        Me.lstFields.TabIndex = 0
        Me.lstFields.UseCompatibleStateImageBehavior = False
        Me.lstFields.View = System.Windows.Forms.View.List
        Me.lstFields.Visible = False
        '
        'imgField
        '
        Me.imgField.ImageStream = CType(resources.GetObject("imgField.ImageStream"), System.Windows.Forms.ImageListStreamer)
        Me.imgField.TransparentColor = System.Drawing.Color.Transparent
        Me.imgField.Images.SetKeyName(0, "TypeNumber")
        Me.imgField.Images.SetKeyName(1, "TypeString")
        '
        'cmbFieldType
        '
        Me.cmbFieldType.DropDownStyle = System.Windows.Forms.ComboBoxStyle.DropDownList
        Me.cmbFieldType.FormattingEnabled = True
        Me.cmbFieldType.Items.AddRange(New Object() {"Zahl", "Kommazahl", "Zeichenfolge", "Vorschlagsfeld", "Auswahlfeld", "Eigenschaftsfeld", "Datenbankfeld", "Berechnungsfeld"})
        Me.cmbFieldType.Location = New System.Drawing.Point(85, 6)
        Me.cmbFieldType.Name = "cmbFieldType"
        Me.cmbFieldType.Size = New System.Drawing.Size(150, 21)
        Me.cmbFieldType.TabIndex = 1
        '
        'txtFieldName
        '
        Me.txtFieldName.Anchor = CType(((System.Windows.Forms.AnchorStyles.Top Or System.Windows.Forms.AnchorStyles.Left) _
                    Or System.Windows.Forms.AnchorStyles.Right), System.Windows.Forms.AnchorStyles)
        Me.txtFieldName.Location = New System.Drawing.Point(85, 33)
        Me.txtFieldName.Name = "txtFieldName"
        Me.txtFieldName.Size = New System.Drawing.Size(790, 20)
        Me.txtFieldName.TabIndex = 2
        '
        'cmdNewField
        '
        Me.cmdNewField.Anchor = CType((System.Windows.Forms.AnchorStyles.Top Or System.Windows.Forms.AnchorStyles.Right), System.Windows.Forms.AnchorStyles)
        Me.cmdNewField.Location = New System.Drawing.Point(881, 33)
        Me.cmdNewField.Name = "cmdNewField"
        Me.cmdNewField.Size = New System.Drawing.Size(40, 20)
        Me.cmdNewField.TabIndex = 3
        Me.cmdNewField.Text = "&Neu"
        Me.cmdNewField.UseVisualStyleBackColor = True
        '
        'lblName
        '
        Me.lblName.AutoSize = True
        Me.lblName.Font = New System.Drawing.Font("Microsoft Sans Serif", 8.25!, System.Drawing.FontStyle.Bold, System.Drawing.GraphicsUnit.Point, CType(0, Byte))
        Me.lblName.Location = New System.Drawing.Point(12, 36)
        Me.lblName.Name = "lblName"
        Me.lblName.Size = New System.Drawing.Size(65, 13)
        Me.lblName.TabIndex = 4
        Me.lblName.Text = "Feldname:"
        '
        'lblType
        '
        Me.lblType.AutoSize = True
        Me.lblType.Font = New System.Drawing.Font("Microsoft Sans Serif", 8.25!, System.Drawing.FontStyle.Bold, System.Drawing.GraphicsUnit.Point, CType(0, Byte))
        Me.lblType.Location = New System.Drawing.Point(12, 9)
        Me.lblType.Name = "lblType"
        Me.lblType.Size = New System.Drawing.Size(52, 13)
        Me.lblType.TabIndex = 5
        Me.lblType.Text = "Feldtyp:"
        '
        'cmdDelete
        '
        Me.cmdDelete.Anchor = CType((System.Windows.Forms.AnchorStyles.Bottom Or System.Windows.Forms.AnchorStyles.Left), System.Windows.Forms.AnchorStyles)
        Me.cmdDelete.Location = New System.Drawing.Point(13, 454)
        Me.cmdDelete.Name = "cmdDelete"
        Me.cmdDelete.Size = New System.Drawing.Size(73, 21)
        Me.cmdDelete.TabIndex = 6
        Me.cmdDelete.Text = "&Löschen"
        Me.cmdDelete.UseVisualStyleBackColor = True
        '
        'cmdOK
        '
        Me.cmdOK.Anchor = CType((System.Windows.Forms.AnchorStyles.Bottom Or System.Windows.Forms.AnchorStyles.Right), System.Windows.Forms.AnchorStyles)
        Me.cmdOK.Location = New System.Drawing.Point(735, 454)
        Me.cmdOK.Name = "cmdOK"
        Me.cmdOK.Size = New System.Drawing.Size(90, 21)
        Me.cmdOK.TabIndex = 7
        Me.cmdOK.Text = "&OK"
        Me.cmdOK.UseVisualStyleBackColor = True
        '
        'dgFields
        '
        Me.dgFields.AllowUserToAddRows = False
        Me.dgFields.AllowUserToDeleteRows = False
        Me.dgFields.AllowUserToResizeRows = False
        DataGridViewCellStyle1.BackColor = System.Drawing.Color.FromArgb(CType(CType(225, Byte), Integer), CType(CType(255, Byte), Integer), CType(CType(253, Byte), Integer))
        DataGridViewCellStyle1.FormatProvider = New System.Globalization.CultureInfo("de-AT")
        Me.dgFields.AlternatingRowsDefaultCellStyle = DataGridViewCellStyle1
        Me.dgFields.Anchor = CType((((System.Windows.Forms.AnchorStyles.Top Or System.Windows.Forms.AnchorStyles.Bottom) _
                    Or System.Windows.Forms.AnchorStyles.Left) _
                    Or System.Windows.Forms.AnchorStyles.Right), System.Windows.Forms.AnchorStyles)
        Me.dgFields.BackgroundColor = System.Drawing.Color.White
        DataGridViewCellStyle2.Alignment = System.Windows.Forms.DataGridViewContentAlignment.MiddleLeft
        DataGridViewCellStyle2.BackColor = System.Drawing.SystemColors.Control
        DataGridViewCellStyle2.Font = New System.Drawing.Font("Arial", 8.25!, System.Drawing.FontStyle.Bold, System.Drawing.GraphicsUnit.Point, CType(0, Byte))
        DataGridViewCellStyle2.ForeColor = System.Drawing.SystemColors.WindowText
        DataGridViewCellStyle2.FormatProvider = New System.Globalization.CultureInfo("de-AT")
        DataGridViewCellStyle2.SelectionBackColor = System.Drawing.SystemColors.Highlight
        DataGridViewCellStyle2.SelectionForeColor = System.Drawing.SystemColors.HighlightText
        DataGridViewCellStyle2.WrapMode = System.Windows.Forms.DataGridViewTriState.[True]
        Me.dgFields.ColumnHeadersDefaultCellStyle = DataGridViewCellStyle2
        Me.dgFields.ColumnHeadersHeight = 37
        Me.dgFields.Columns.AddRange(New System.Windows.Forms.DataGridViewColumn() {Me.Key, Me.FieldName, Me.DisplayName, Me.FieldTypeInt, Me.FieldStdValue, Me.FieldDescription, Me.FieldCategory, Me.FieldEditor, Me.FieldDataSource, Me.ThemeDataFieldName, Me.FieldToolTip, Me.FieldAnnotation, Me.FieldReadOnly, Me.FieldFormat, Me.Faktor, Me.FieldDataBinding})
        Me.dgFields.Cursor = System.Windows.Forms.Cursors.Default
        Me.dgFields.Location = New System.Drawing.Point(12, 59)
        Me.dgFields.Name = "dgFields"
        Me.dgFields.RowHeadersWidth = 25
        DataGridViewCellStyle3.Font = New System.Drawing.Font("Arial", 8.25!, System.Drawing.FontStyle.Regular, System.Drawing.GraphicsUnit.Point, CType(0, Byte))
        DataGridViewCellStyle3.FormatProvider = New System.Globalization.CultureInfo("de-AT")
        Me.dgFields.RowsDefaultCellStyle = DataGridViewCellStyle3
        Me.dgFields.RowTemplate.Height = 19
        Me.dgFields.SelectionMode = System.Windows.Forms.DataGridViewSelectionMode.CellSelect
        Me.dgFields.Size = New System.Drawing.Size(908, 389)
        Me.dgFields.TabIndex = 8
        Me.dgFields.Text = "DataGridView1"
        '
        'cmdCancel
        '
        Me.cmdCancel.Anchor = CType((System.Windows.Forms.AnchorStyles.Bottom Or System.Windows.Forms.AnchorStyles.Right), System.Windows.Forms.AnchorStyles)
        Me.cmdCancel.Location = New System.Drawing.Point(831, 454)
        Me.cmdCancel.Name = "cmdCancel"
        Me.cmdCancel.Size = New System.Drawing.Size(90, 21)
        Me.cmdCancel.TabIndex = 9
        Me.cmdCancel.Text = "&Abbrechen"
        Me.cmdCancel.UseVisualStyleBackColor = True
        '
        'cmdUp
        '
        Me.cmdUp.Anchor = CType((System.Windows.Forms.AnchorStyles.Top Or System.Windows.Forms.AnchorStyles.Right), System.Windows.Forms.AnchorStyles)
        Me.cmdUp.Image = CType(resources.GetObject("cmdUp.Image"), System.Drawing.Image)
        Me.cmdUp.Location = New System.Drawing.Point(927, 59)
        Me.cmdUp.Name = "cmdUp"
        Me.cmdUp.Size = New System.Drawing.Size(25, 25)
        Me.cmdUp.TabIndex = 10
        Me.cmdUp.UseVisualStyleBackColor = True
        '
        'cmdDown
        '
        Me.cmdDown.Anchor = CType((System.Windows.Forms.AnchorStyles.Top Or System.Windows.Forms.AnchorStyles.Right), System.Windows.Forms.AnchorStyles)
        Me.cmdDown.Image = CType(resources.GetObject("cmdDown.Image"), System.Drawing.Image)
        Me.cmdDown.Location = New System.Drawing.Point(927, 90)
        Me.cmdDown.Name = "cmdDown"
        Me.cmdDown.Size = New System.Drawing.Size(25, 25)
        Me.cmdDown.TabIndex = 11
        Me.cmdDown.UseVisualStyleBackColor = True
        '
        'cmdExportFields
        '
        Me.cmdExportFields.Anchor = CType((System.Windows.Forms.AnchorStyles.Bottom Or System.Windows.Forms.AnchorStyles.Left), System.Windows.Forms.AnchorStyles)
        Me.cmdExportFields.Location = New System.Drawing.Point(92, 454)
        Me.cmdExportFields.Name = "cmdExportFields"
        Me.cmdExportFields.Size = New System.Drawing.Size(143, 21)
        Me.cmdExportFields.TabIndex = 12
        Me.cmdExportFields.Text = "Felddefinitonen extrahieren"
        Me.cmdExportFields.UseVisualStyleBackColor = True
        '
        'cmdShowAEList
        '
        Me.cmdShowAEList.Anchor = CType((System.Windows.Forms.AnchorStyles.Bottom Or System.Windows.Forms.AnchorStyles.Left), System.Windows.Forms.AnchorStyles)
        Me.cmdShowAEList.Location = New System.Drawing.Point(241, 454)
        Me.cmdShowAEList.Name = "cmdShowAEList"
        Me.cmdShowAEList.Size = New System.Drawing.Size(137, 21)
        Me.cmdShowAEList.TabIndex = 13
        Me.cmdShowAEList.Text = "Bearbeitungsliste anzeigen"
        Me.cmdShowAEList.UseVisualStyleBackColor = True
        '
        'cmdShowKeys
        '
        Me.cmdShowKeys.Anchor = CType((System.Windows.Forms.AnchorStyles.Bottom Or System.Windows.Forms.AnchorStyles.Left), System.Windows.Forms.AnchorStyles)
        Me.cmdShowKeys.Location = New System.Drawing.Point(384, 454)
        Me.cmdShowKeys.Name = "cmdShowKeys"
        Me.cmdShowKeys.Size = New System.Drawing.Size(112, 21)
        Me.cmdShowKeys.TabIndex = 14
        Me.cmdShowKeys.Text = "Schlüssel anzeigen"
        Me.cmdShowKeys.UseVisualStyleBackColor = True
        '
        'Key
        '
        Me.Key.DataPropertyName = "Key"
        Me.Key.HeaderText = "Schlüssel"
        Me.Key.Name = "Key"
        Me.Key.Visible = False
        Me.Key.Width = 60
        '
        'FieldName
        '
        Me.FieldName.DataPropertyName = "FieldName"
        Me.FieldName.HeaderText = "Feldname"
        Me.FieldName.Name = "FieldName"
        Me.FieldName.SortMode = System.Windows.Forms.DataGridViewColumnSortMode.NotSortable
        '
        'DisplayName
        '
        Me.DisplayName.DataPropertyName = "FieldDisplayName"
        Me.DisplayName.HeaderText = "Anzeigename"
        Me.DisplayName.Name = "DisplayName"
        Me.DisplayName.SortMode = System.Windows.Forms.DataGridViewColumnSortMode.NotSortable
        '
        'FieldTypeInt
        '
        Me.FieldTypeInt.DataPropertyName = "FieldTypeInt"
        Me.FieldTypeInt.HeaderText = "Feldtyp"
        Me.FieldTypeInt.Items.AddRange(New Object() {"Zahl", "Kommazahl", "Zeichenfolge", "Vorschlagsfeld", "Auswahlfeld", "Eigenschaftsfeld", "Datenbankfeld", "Berechnungsfeld"})
        Me.FieldTypeInt.Name = "FieldTypeInt"
        Me.FieldTypeInt.Width = 115
        '
        'FieldStdValue
        '
        Me.FieldStdValue.DataPropertyName = "FieldStdValue"
        Me.FieldStdValue.HeaderText = "Standardwert(e) / Feldname"
        Me.FieldStdValue.Name = "FieldStdValue"
        Me.FieldStdValue.Width = 180
        '
        'FieldDescription
        '
        Me.FieldDescription.DataPropertyName = "FieldDescription"
        Me.FieldDescription.HeaderText = "Beschreibung"
        Me.FieldDescription.Name = "FieldDescription"
        Me.FieldDescription.SortMode = System.Windows.Forms.DataGridViewColumnSortMode.NotSortable
        '
        'FieldCategory
        '
        Me.FieldCategory.DataPropertyName = "FieldCategory"
        Me.FieldCategory.HeaderText = "Gruppe"
        Me.FieldCategory.Name = "FieldCategory"
        Me.FieldCategory.SortMode = System.Windows.Forms.DataGridViewColumnSortMode.NotSortable
        '
        'FieldEditor
        '
        Me.FieldEditor.DataPropertyName = "FieldEditor"
        Me.FieldEditor.HeaderText = "Bearbeiten mit..."
        Me.FieldEditor.Items.AddRange(New Object() {"<keiner>", "Langtexteditor", "Auswahl", "Mehrfachauswahl"})
        Me.FieldEditor.Name = "FieldEditor"
        '
        'FieldDataSource
        '
        Me.FieldDataSource.DataPropertyName = "FieldDataSource"
        Me.FieldDataSource.HeaderText = "Datenbindung"
        Me.FieldDataSource.Name = "FieldDataSource"
        '
        'ThemeDataFieldName
        '
        Me.ThemeDataFieldName.DataPropertyName = "FieldThemeDataFieldName"
        Me.ThemeDataFieldName.HeaderText = "Themendaten/Eigenschaft Feldname"
        Me.ThemeDataFieldName.Name = "ThemeDataFieldName"
        Me.ThemeDataFieldName.SortMode = System.Windows.Forms.DataGridViewColumnSortMode.NotSortable
        Me.ThemeDataFieldName.Width = 170
        '
        'FieldToolTip
        '
        Me.FieldToolTip.DataPropertyName = "FieldToolTip"
        Me.FieldToolTip.HeaderText = "ToolTip"
        Me.FieldToolTip.Name = "FieldToolTip"
        Me.FieldToolTip.Width = 55
        '
        'FieldAnnotation
        '
        Me.FieldAnnotation.DataPropertyName = "FieldAnnotation"
        Me.FieldAnnotation.HeaderText = "Beschriftung"
        Me.FieldAnnotation.Name = "FieldAnnotation"
        Me.FieldAnnotation.Width = 80
        '
        'FieldReadOnly
        '
        Me.FieldReadOnly.DataPropertyName = "FieldReadOnly"
        Me.FieldReadOnly.HeaderText = "Nur Lesen"
        Me.FieldReadOnly.Name = "FieldReadOnly"
        Me.FieldReadOnly.Width = 70
        '
        'FieldFormat
        '
        Me.FieldFormat.DataPropertyName = "FieldFormat"
        Me.FieldFormat.HeaderText = "Formatierung"
        Me.FieldFormat.Name = "FieldFormat"
        Me.FieldFormat.SortMode = System.Windows.Forms.DataGridViewColumnSortMode.NotSortable
        '
        'Faktor
        '
        Me.Faktor.DataPropertyName = "FieldMultiply"
        Me.Faktor.HeaderText = "MultiplyFaktor"
        Me.Faktor.Name = "Faktor"
        '
        'FieldDataBinding
        '
        Me.FieldDataBinding.DataPropertyName = "FieldDataBinding"
        Me.FieldDataBinding.HeaderText = "FieldDataBinding"
        Me.FieldDataBinding.Name = "FieldDataBinding"
        Me.FieldDataBinding.Visible = False
        '
        'FFieldEditor
        '
        Me.AutoScaleDimensions = New System.Drawing.SizeF(6.0!, 13.0!)
        Me.AutoScaleMode = System.Windows.Forms.AutoScaleMode.Font
        Me.BackColor = System.Drawing.Color.FromArgb(CType(CType(225, Byte), Integer), CType(CType(255, Byte), Integer), CType(CType(253, Byte), Integer))
        Me.ClientSize = New System.Drawing.Size(964, 479)
        Me.Controls.Add(Me.cmdShowKeys)
        Me.Controls.Add(Me.cmdShowAEList)
        Me.Controls.Add(Me.cmdExportFields)
        Me.Controls.Add(Me.cmdDown)
        Me.Controls.Add(Me.cmdUp)
        Me.Controls.Add(Me.cmdCancel)
        Me.Controls.Add(Me.dgFields)
        Me.Controls.Add(Me.cmdOK)
        Me.Controls.Add(Me.cmdDelete)
        Me.Controls.Add(Me.lblType)
        Me.Controls.Add(Me.lblName)
        Me.Controls.Add(Me.cmdNewField)
        Me.Controls.Add(Me.txtFieldName)
        Me.Controls.Add(Me.cmbFieldType)
        Me.Controls.Add(Me.lstFields)
        Me.HelpButton = True
        Me.Icon = CType(resources.GetObject("$this.Icon"), System.Drawing.Icon)
        Me.MinimizeBox = False
        Me.Name = "FFieldEditor"
        Me.StartPosition = System.Windows.Forms.FormStartPosition.CenterParent
        Me.Text = "Themen Feldeditor"
        CType(Me.dgFields, System.ComponentModel.ISupportInitialize).EndInit()
        Me.ResumeLayout(False)
        Me.PerformLayout()

    End Sub
    Friend WithEvents lstFields As System.Windows.Forms.ListView
    Friend WithEvents cmbFieldType As System.Windows.Forms.ComboBox
    Friend WithEvents txtFieldName As System.Windows.Forms.TextBox
    Friend WithEvents cmdNewField As System.Windows.Forms.Button
    Friend WithEvents lblName As System.Windows.Forms.Label
    Friend WithEvents lblType As System.Windows.Forms.Label
    Friend WithEvents cmdDelete As System.Windows.Forms.Button
    Friend WithEvents imgField As System.Windows.Forms.ImageList
    Friend WithEvents cmdOK As System.Windows.Forms.Button
    Friend WithEvents dgFields As System.Windows.Forms.DataGridView
    Friend WithEvents cmdCancel As System.Windows.Forms.Button
    Friend WithEvents cmdUp As System.Windows.Forms.Button
    Friend WithEvents cmdDown As System.Windows.Forms.Button
    Friend WithEvents cmdExportFields As System.Windows.Forms.Button
    Friend WithEvents DataGridViewTextBoxColumn1 As System.Windows.Forms.DataGridViewTextBoxColumn
    Friend WithEvents DataGridViewComboBoxColumn1 As System.Windows.Forms.DataGridViewComboBoxColumn
    Friend WithEvents DataGridViewTextBoxColumn2 As System.Windows.Forms.DataGridViewTextBoxColumn
    Friend WithEvents DataGridViewTextBoxColumn3 As System.Windows.Forms.DataGridViewTextBoxColumn
    Friend WithEvents DataGridViewTextBoxColumn4 As System.Windows.Forms.DataGridViewTextBoxColumn
    Friend WithEvents DataGridViewComboBoxColumn2 As System.Windows.Forms.DataGridViewComboBoxColumn
    Friend WithEvents DataGridViewButtonColumn1 As System.Windows.Forms.DataGridViewButtonColumn
    Friend WithEvents DataGridViewCheckBoxColumn1 As System.Windows.Forms.DataGridViewCheckBoxColumn
    Friend WithEvents DataGridViewCheckBoxColumn2 As System.Windows.Forms.DataGridViewCheckBoxColumn
    Friend WithEvents DataGridViewCheckBoxColumn3 As System.Windows.Forms.DataGridViewCheckBoxColumn
    Friend WithEvents DataGridViewTextBoxColumn6 As System.Windows.Forms.DataGridViewTextBoxColumn
    Friend WithEvents DataGridViewTextBoxColumn5 As System.Windows.Forms.DataGridViewTextBoxColumn
    Friend WithEvents cmdShowAEList As System.Windows.Forms.Button
    Friend WithEvents cmdShowKeys As System.Windows.Forms.Button
    Friend WithEvents Key As System.Windows.Forms.DataGridViewTextBoxColumn
    Friend WithEvents FieldName As System.Windows.Forms.DataGridViewTextBoxColumn
    Friend WithEvents DisplayName As System.Windows.Forms.DataGridViewTextBoxColumn
    Friend WithEvents FieldTypeInt As System.Windows.Forms.DataGridViewComboBoxColumn
    Friend WithEvents FieldStdValue As System.Windows.Forms.DataGridViewTextBoxColumn
    Friend WithEvents FieldDescription As System.Windows.Forms.DataGridViewTextBoxColumn
    Friend WithEvents FieldCategory As System.Windows.Forms.DataGridViewTextBoxColumn
    Friend WithEvents FieldEditor As System.Windows.Forms.DataGridViewComboBoxColumn
    Friend WithEvents FieldDataSource As System.Windows.Forms.DataGridViewButtonColumn
    Friend WithEvents ThemeDataFieldName As System.Windows.Forms.DataGridViewTextBoxColumn
    Friend WithEvents FieldToolTip As System.Windows.Forms.DataGridViewCheckBoxColumn
    Friend WithEvents FieldAnnotation As System.Windows.Forms.DataGridViewCheckBoxColumn
    Friend WithEvents FieldReadOnly As System.Windows.Forms.DataGridViewCheckBoxColumn
    Friend WithEvents FieldFormat As System.Windows.Forms.DataGridViewTextBoxColumn
    Friend WithEvents Faktor As System.Windows.Forms.DataGridViewTextBoxColumn
    Friend WithEvents FieldDataBinding As System.Windows.Forms.DataGridViewTextBoxColumn

End Class
