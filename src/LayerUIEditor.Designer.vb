<Global.Microsoft.VisualBasic.CompilerServices.DesignerGenerated()> _
Partial Class LayerUIEditor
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
        Me.lblTrans = New System.Windows.Forms.Label
        Me.hsTrans = New System.Windows.Forms.HScrollBar
        Me.SuspendLayout()
        '
        'lblTrans
        '
        Me.lblTrans.AutoSize = True
        Me.lblTrans.Font = New System.Drawing.Font("Tahoma", 8.25!, System.Drawing.FontStyle.Bold, System.Drawing.GraphicsUnit.Point, CType(0, Byte))
        Me.lblTrans.Location = New System.Drawing.Point(4, 20)
        Me.lblTrans.Name = "lblTrans"
        Me.lblTrans.Size = New System.Drawing.Size(106, 13)
        Me.lblTrans.TabIndex = 6
        Me.lblTrans.Text = "Transparenz (%): "
        '
        'hsTrans
        '
        Me.hsTrans.LargeChange = 1
        Me.hsTrans.Location = New System.Drawing.Point(5, 5)
        Me.hsTrans.Name = "hsTrans"
        Me.hsTrans.Size = New System.Drawing.Size(157, 15)
        Me.hsTrans.TabIndex = 5
        '
        'LayerUIEditor
        '
        Me.AutoScaleDimensions = New System.Drawing.SizeF(6.0!, 13.0!)
        Me.AutoScaleMode = System.Windows.Forms.AutoScaleMode.Font
        Me.Controls.Add(Me.lblTrans)
        Me.Controls.Add(Me.hsTrans)
        Me.Name = "LayerUIEditor"
        Me.Size = New System.Drawing.Size(166, 38)
        Me.ResumeLayout(False)
        Me.PerformLayout()

    End Sub
    Friend WithEvents lblTrans As System.Windows.Forms.Label
    Friend WithEvents hsTrans As System.Windows.Forms.HScrollBar

End Class
