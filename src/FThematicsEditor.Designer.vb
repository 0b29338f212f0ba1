<Global.Microsoft.VisualBasic.CompilerServices.DesignerGenerated()> _
Partial Class FThematicsEditor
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
        Dim dataGridViewCellStyle3 As System.Windows.Forms.DataGridViewCellStyle = New System.Windows.Forms.DataGridViewCellStyle
        Dim resources As System.ComponentModel.ComponentResourceManager = New System.ComponentModel.ComponentResourceManager(GetType(FThematicsEditor))
        Me.dgThematics = New System.Windows.Forms.DataGridView
        Me.FieldName = New System.Windows.Forms.DataGridViewTextBoxColumn
        Me.ThemeField = New System.Windows.Forms.DataGridViewComboBoxColumn
        Me.Operator1 = New System.Windows.Forms.DataGridViewComboBoxColumn
        Me.Expression = New System.Windows.Forms.DataGridViewTextBoxColumn
        Me.FieldColor = New System.Windows.Forms.DataGridViewLinkColumn
        Me.Layer = New System.Windows.Forms.DataGridViewComboBoxColumn
        Me.cmdAddThematics = New System.Windows.Forms.Button
        Me.cmdDelThematics = New System.Windows.Forms.Button
        Me.cmdOK = New System.Windows.Forms.Button
        Me.lblThematicsCaption = New System.Windows.Forms.Label
        Me.dlgColor = New System.Windows.Forms.ColorDialog
        Me.cmdCancel = New System.Windows.Forms.Button
        CType(Me.dgThematics, System.ComponentModel.ISupportInitialize).BeginInit()
        Me.SuspendLayout()
        '
        'dgThematics
        '
        Me.dgThematics.AllowUserToAddRows = False
        Me.dgThematics.AllowUserToDeleteRows = False
        Me.dgThematics.AllowUserToResizeRows = False
        dataGridViewCellStyle3.BackColor = System.Drawing.Color.FromArgb(CType(CType(225, Byte), Integer), CType(CType(255, Byte), Integer), CType(CType(253, Byte), Integer))
        dataGridViewCellStyle3.FormatProvider = New System.Globalization.CultureInfo("de-AT")
        Me.dgThematics.AlternatingRowsDefaultCellStyle = dataGridViewCellStyle3
        Me.dgThematics.Anchor = CType((((System.Windows.Forms.AnchorStyles.Bottom Or System.Windows.Forms.AnchorStyles.Left) _
                    Or System.Windows.Forms.AnchorStyles.Top) _
                    Or System.Windows.Forms.AnchorStyles.Right), System.Windows.Forms.AnchorStyles)
        Me.dgThematics.BackgroundColor = System.Drawing.Color.White
        Me.dgThematics.ColumnHeadersHeightSizeMode = System.Windows.Forms.DataGridViewColumnHeadersHeightSizeMode.DisableResizing
        Me.dgThematics.Columns.AddRange(New System.Windows.Forms.DataGridViewColumn() {Me.FieldName, Me.ThemeField, Me.Operator1, Me.Expression, Me.FieldColor, Me.Layer})
        Me.dgThematics.Location = New System.Drawing.Point(13, 40)
        Me.dgThematics.Name = "dgThematics"
        Me.dgThematics.RowHeadersWidth = 22
        Me.dgThematics.Size = New System.Drawing.Size(554, 229)
        Me.dgThematics.TabIndex = 0
        Me.dgThematics.Text = "DataGridView1"
        '
        'FieldName
        '
        Me.FieldName.DataPropertyName = "FieldName"
        Me.FieldName.HeaderText = "Name"
        Me.FieldName.Name = "FieldName"
        '
        'ThemeField
        '
        Me.ThemeField.DataPropertyName = "ThemeField"
        Me.ThemeField.HeaderText = "Themenfeld"
        Me.ThemeField.Name = "ThemeField"
        '
        'Operator1
        '
        Me.Operator1.DataPropertyName = "Operator"
        Me.Operator1.HeaderText = "Operator"
        Me.Operator1.Items.AddRange(New Object() {"=", "<", ">", "<>", "wie"})
        Me.Operator1.Name = "Operator1"
        Me.Operator1.Width = 65
        '
        'Expression
        '
        Me.Expression.DataPropertyName = "Expression"
        Me.Expression.HeaderText = "Ausdruck"
        Me.Expression.Name = "Expression"
        Me.Expression.Width = 160
        '
        'FieldColor
        '
        Me.FieldColor.ActiveLinkColor = System.Drawing.Color.Blue
        Me.FieldColor.HeaderText = "Farbe"
        Me.FieldColor.Name = "FieldColor"
        Me.FieldColor.TrackVisitedState = False
        Me.FieldColor.VisitedLinkColor = System.Drawing.Color.Blue
        Me.FieldColor.Width = 60
        '
        'Layer
        '
        Me.Layer.DataPropertyName = "Layer"
        Me.Layer.HeaderText = "Ebene"
        Me.Layer.Name = "Layer"
        Me.Layer.Visible = False
        '
        'cmdAddThematics
        '
        Me.cmdAddThematics.Anchor = CType((System.Windows.Forms.AnchorStyles.Top Or System.Windows.Forms.AnchorStyles.Right), System.Windows.Forms.AnchorStyles)
        Me.cmdAddThematics.Image = CType(resources.GetObject("cmdAddThematics.Image"), System.Drawing.Image)
        Me.cmdAddThematics.Location = New System.Drawing.Point(497, 13)
        Me.cmdAddThematics.Name = "cmdAddThematics"
        Me.cmdAddThematics.Size = New System.Drawing.Size(32, 21)
        Me.cmdAddThematics.TabIndex = 1
        Me.cmdAddThematics.UseVisualStyleBackColor = True
        '
        'cmdDelThematics
        '
        Me.cmdDelThematics.Anchor = CType((System.Windows.Forms.AnchorStyles.Top Or System.Windows.Forms.AnchorStyles.Right), System.Windows.Forms.AnchorStyles)
        Me.cmdDelThematics.Image = CType(resources.GetObject("cmdDelThematics.Image"), System.Drawing.Image)
        Me.cmdDelThematics.Location = New System.Drawing.Point(535, 13)
        Me.cmdDelThematics.Name = "cmdDelThematics"
        Me.cmdDelThematics.Size = New System.Drawing.Size(32, 21)
        Me.cmdDelThematics.TabIndex = 2
        Me.cmdDelThematics.UseVisualStyleBackColor = True
        '
        'cmdOK
        '
        Me.cmdOK.Anchor = CType((System.Windows.Forms.AnchorStyles.Bottom Or System.Windows.Forms.AnchorStyles.Right), System.Windows.Forms.AnchorStyles)
        Me.cmdOK.Location = New System.Drawing.Point(383, 275)
        Me.cmdOK.Name = "cmdOK"
        Me.cmdOK.Size = New System.Drawing.Size(89, 22)
        Me.cmdOK.TabIndex = 3
        Me.cmdOK.Text = "&OK"
        Me.cmdOK.UseVisualStyleBackColor = True
        '
        'lblThematicsCaption
        '
        Me.lblThematicsCaption.AutoSize = True
        Me.lblThematicsCaption.Font = New System.Drawing.Font("Microsoft Sans Serif", 8.25!, System.Drawing.FontStyle.Bold, System.Drawing.GraphicsUnit.Point, CType(0, Byte))
        Me.lblThematicsCaption.Location = New System.Drawing.Point(12, 17)
        Me.lblThematicsCaption.Name = "lblThematicsCaption"
        Me.lblThematicsCaption.Size = New System.Drawing.Size(73, 13)
        Me.lblThematicsCaption.TabIndex = 4
        Me.lblThematicsCaption.Text = "Thematiken"
        '
        'dlgColor
        '
        Me.dlgColor.AnyColor = True
        Me.dlgColor.Color = System.Drawing.Color.DarkOrange
        '
        'cmdCancel
        '
        Me.cmdCancel.Anchor = CType((System.Windows.Forms.AnchorStyles.Bottom Or System.Windows.Forms.AnchorStyles.Right), System.Windows.Forms.AnchorStyles)
        Me.cmdCancel.Location = New System.Drawing.Point(478, 275)
        Me.cmdCancel.Name = "cmdCancel"
        Me.cmdCancel.Size = New System.Drawing.Size(89, 22)
        Me.cmdCancel.TabIndex = 5
        Me.cmdCancel.Text = "&Abbrechen"
        Me.cmdCancel.UseVisualStyleBackColor = True
        '
        'FThematicsEditor
        '
        Me.AutoScaleDimensions = New System.Drawing.SizeF(6.0!, 13.0!)
        Me.AutoScaleMode = System.Windows.Forms.AutoScaleMode.Font
        Me.BackColor = System.Drawing.Color.FromArgb(CType(CType(225, Byte), Integer), CType(CType(255, Byte), Integer), CType(CType(253, Byte), Integer))
        Me.ClientSize = New System.Drawing.Size(579, 309)
        Me.Controls.Add(Me.cmdCancel)
        Me.Controls.Add(Me.lblThematicsCaption)
        Me.Controls.Add(Me.cmdOK)
        Me.Controls.Add(Me.cmdDelThematics)
        Me.Controls.Add(Me.cmdAddThematics)
        Me.Controls.Add(Me.dgThematics)
        Me.HelpButton = True
        Me.Icon = CType(resources.GetObject("$this.Icon"), System.Drawing.Icon)
        Me.MaximizeBox = False
        Me.MinimizeBox = False
        Me.Name = "FThematicsEditor"
        Me.StartPosition = System.Windows.Forms.FormStartPosition.CenterParent
        Me.Text = "Thematiken Editor"
        CType(Me.dgThematics, System.ComponentModel.ISupportInitialize).EndInit()
        Me.ResumeLayout(False)
        Me.PerformLayout()

    End Sub
    Friend WithEvents dgThematics As System.Windows.Forms.DataGridView
    Friend WithEvents cmdAddThematics As System.Windows.Forms.Button
    Friend WithEvents cmdDelThematics As System.Windows.Forms.Button
    Friend WithEvents cmdOK As System.Windows.Forms.Button
    Friend WithEvents lblThematicsCaption As System.Windows.Forms.Label
    Friend WithEvents dlgColor As System.Windows.Forms.ColorDialog
    Friend WithEvents cmdCancel As System.Windows.Forms.Button
    Friend WithEvents DataGridViewTextBoxColumn1 As System.Windows.Forms.DataGridViewTextBoxColumn
    Friend WithEvents DataGridViewComboBoxColumn1 As System.Windows.Forms.DataGridViewComboBoxColumn
    Friend WithEvents DataGridViewComboBoxColumn2 As System.Windows.Forms.DataGridViewComboBoxColumn
    Friend WithEvents DataGridViewTextBoxColumn2 As System.Windows.Forms.DataGridViewTextBoxColumn
    Friend WithEvents DataGridViewLinkColumn1 As System.Windows.Forms.DataGridViewLinkColumn
    Friend WithEvents DataGridViewComboBoxColumn3 As System.Windows.Forms.DataGridViewComboBoxColumn
    Friend WithEvents FieldName As System.Windows.Forms.DataGridViewTextBoxColumn
    Friend WithEvents ThemeField As System.Windows.Forms.DataGridViewComboBoxColumn
    Friend WithEvents Operator1 As System.Windows.Forms.DataGridViewComboBoxColumn
    Friend WithEvents Expression As System.Windows.Forms.DataGridViewTextBoxColumn
    Friend WithEvents FieldColor As System.Windows.Forms.DataGridViewLinkColumn
    Friend WithEvents Layer As System.Windows.Forms.DataGridViewComboBoxColumn
End Class
