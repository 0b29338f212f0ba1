<Global.Microsoft.VisualBasic.CompilerServices.DesignerGenerated()> _
Partial Class CategoryFieldUIEditor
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
        Me.lblCaption = New System.Windows.Forms.Label()
        Me.trvFields = New System.Windows.Forms.TreeView()
        Me.SuspendLayout()
        '
        'lblCaption
        '
        Me.lblCaption.AutoSize = True
        Me.lblCaption.Font = New System.Drawing.Font("Tahoma", 8.25!, System.Drawing.FontStyle.Bold, System.Drawing.GraphicsUnit.Point, CType(0, Byte))
        Me.lblCaption.Location = New System.Drawing.Point(3, 2)
        Me.lblCaption.Name = "lblCaption"
        Me.lblCaption.Size = New System.Drawing.Size(108, 13)
        Me.lblCaption.TabIndex = 1
        Me.lblCaption.Text = "Zugehörige Felder:"
        '
        'trvFields
        '
        Me.trvFields.BackColor = System.Drawing.Color.FromArgb(CType(CType(225, Byte), Integer), CType(CType(255, Byte), Integer), CType(CType(253, Byte), Integer))
        Me.trvFields.BorderStyle = System.Windows.Forms.BorderStyle.None
        Me.trvFields.CheckBoxes = True
        Me.trvFields.Location = New System.Drawing.Point(13, 19)
        Me.trvFields.Name = "trvFields"
        Me.trvFields.ShowLines = False
        Me.trvFields.ShowRootLines = False
        Me.trvFields.Size = New System.Drawing.Size(145, 199)
        Me.trvFields.TabIndex = 2
        '
        'CategoryFieldUIEditor
        '
        Me.AutoScaleDimensions = New System.Drawing.SizeF(6.0!, 13.0!)
        Me.AutoScaleMode = System.Windows.Forms.AutoScaleMode.Font
        Me.BackColor = System.Drawing.Color.FromArgb(CType(CType(225, Byte), Integer), CType(CType(255, Byte), Integer), CType(CType(253, Byte), Integer))
        Me.Controls.Add(Me.trvFields)
        Me.Controls.Add(Me.lblCaption)
        Me.Name = "CategoryFieldUIEditor"
        Me.Size = New System.Drawing.Size(161, 221)
        Me.ResumeLayout(False)
        Me.PerformLayout()

    End Sub
    Friend WithEvents lblCaption As System.Windows.Forms.Label
    Friend WithEvents trvFields As System.Windows.Forms.TreeView
End Class
