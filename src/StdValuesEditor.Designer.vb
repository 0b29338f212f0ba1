<Global.Microsoft.VisualBasic.CompilerServices.DesignerGenerated()> _
Partial Public Class StdValuesEditor
    Inherits System.Windows.Forms.UserControl

    'UserControl overrides dispose to clean up the component list.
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
        Dim DataGridViewCellStyle1 As System.Windows.Forms.DataGridViewCellStyle = New System.Windows.Forms.DataGridViewCellStyle
        Dim DataGridViewCellStyle2 As System.Windows.Forms.DataGridViewCellStyle = New System.Windows.Forms.DataGridViewCellStyle
        Dim DataGridViewCellStyle3 As System.Windows.Forms.DataGridViewCellStyle = New System.Windows.Forms.DataGridViewCellStyle
        Me.dgFields = New System.Windows.Forms.DataGridView
        Me.colStdValue = New System.Windows.Forms.DataGridViewTextBoxColumn
        CType(Me.dgFields, System.ComponentModel.ISupportInitialize).BeginInit()
        Me.SuspendLayout()
        '
        'dgFields
        '
        Me.dgFields.AllowUserToAddRows = False
        Me.dgFields.AllowUserToDeleteRows = False
        Me.dgFields.AllowUserToResizeRows = False
        DataGridViewCellStyle1.BackColor = System.Drawing.Color.FromArgb(CType(CType(225, Byte), Integer), CType(CType(255, Byte), Integer), CType(CType(253, Byte), Integer))
        DataGridViewCellStyle1.FormatProvider = New System.Globalization.CultureInfo("de-AT")
        Me.dgFields.AlternatingRowsDefaultCellStyle = DataGridViewCellStyle1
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
        Me.dgFields.Columns.Add(Me.colStdValue)
        Me.dgFields.Cursor = System.Windows.Forms.Cursors.Default
        Me.dgFields.Dock = System.Windows.Forms.DockStyle.Fill
        Me.dgFields.Location = New System.Drawing.Point(0, 0)
        Me.dgFields.Name = "dgFields"
        Me.dgFields.RowHeadersWidth = 25
        DataGridViewCellStyle3.Font = New System.Drawing.Font("Arial", 8.25!, System.Drawing.FontStyle.Regular, System.Drawing.GraphicsUnit.Point, CType(0, Byte))
        DataGridViewCellStyle3.FormatProvider = New System.Globalization.CultureInfo("de-AT")
        Me.dgFields.RowsDefaultCellStyle = DataGridViewCellStyle3
        Me.dgFields.RowTemplate.Height = 19
        Me.dgFields.SelectionMode = System.Windows.Forms.DataGridViewSelectionMode.CellSelect
        Me.dgFields.Size = New System.Drawing.Size(248, 312)
        Me.dgFields.TabIndex = 9
        Me.dgFields.Text = "DataGridView1"
        '
        'colStdValue
        '
        Me.colStdValue.DataPropertyName = "StdValue"
        Me.colStdValue.HeaderText = "Standartwert"
        Me.colStdValue.Name = "colStdValue"
        Me.colStdValue.Width = 200
        '
        'StdValuesEditor
        '
        Me.AutoScaleDimensions = New System.Drawing.SizeF(6.0!, 13.0!)
        Me.AutoScaleMode = System.Windows.Forms.AutoScaleMode.Font
        Me.Controls.Add(Me.dgFields)
        Me.Name = "StdValuesEditor"
        Me.Size = New System.Drawing.Size(248, 312)
        CType(Me.dgFields, System.ComponentModel.ISupportInitialize).EndInit()
        Me.ResumeLayout(False)

    End Sub
    Friend WithEvents dgFields As System.Windows.Forms.DataGridView
    Friend WithEvents colStdValue As System.Windows.Forms.DataGridViewTextBoxColumn

End Class
