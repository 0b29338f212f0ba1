<Global.Microsoft.VisualBasic.CompilerServices.DesignerGenerated()> _
Partial Class FAEList
  Inherits System.Windows.Forms.Form

  'Das Formular überschreibt den Löschvorgang, um die Komponentenliste zu bereinigen.
  <System.Diagnostics.DebuggerNonUserCode()> _
  Protected Overrides Sub Dispose(ByVal disposing As Boolean)
    If disposing AndAlso components IsNot Nothing Then
      components.Dispose()
    End If
    MyBase.Dispose(disposing)
  End Sub

  'Wird vom Windows Form-Designer benötigt.
  Private components As System.ComponentModel.IContainer

  'Hinweis: Die folgende Prozedur ist für den Windows Form-Designer erforderlich.
  'Das Bearbeiten ist mit dem Windows Form-Designer möglich.  
  'Das Bearbeiten mit dem Code-Editor ist nicht möglich.
  <System.Diagnostics.DebuggerStepThrough()> _
  Private Sub InitializeComponent()
    Dim resources As System.ComponentModel.ComponentResourceManager = New System.ComponentModel.ComponentResourceManager(GetType(FAEList))
    Me.lstAEList = New System.Windows.Forms.ListView
    Me.colAction = New System.Windows.Forms.ColumnHeader
    Me.colKey = New System.Windows.Forms.ColumnHeader
    Me.colW1 = New System.Windows.Forms.ColumnHeader
    Me.colW2 = New System.Windows.Forms.ColumnHeader
    Me.cmdClose = New System.Windows.Forms.Button
    Me.cmdClear = New System.Windows.Forms.Button
    Me.SuspendLayout()
    '
    'lstAEList
    '
    Me.lstAEList.Anchor = CType(((System.Windows.Forms.AnchorStyles.Top Or System.Windows.Forms.AnchorStyles.Bottom) _
                  Or System.Windows.Forms.AnchorStyles.Left) _
                  Or System.Windows.Forms.AnchorStyles.Right, System.Windows.Forms.AnchorStyles)
    Me.lstAEList.Columns.AddRange(New System.Windows.Forms.ColumnHeader() {Me.colAction, Me.colKey, Me.colW1, Me.colW2})
    Me.lstAEList.FullRowSelect = True
    Me.lstAEList.HideSelection = False
    Me.lstAEList.Location = New System.Drawing.Point(12, 12)
    Me.lstAEList.Name = "lstAEList"
    Me.lstAEList.Size = New System.Drawing.Size(364, 282)
    Me.lstAEList.TabIndex = 0
    Me.lstAEList.UseCompatibleStateImageBehavior = False
    Me.lstAEList.View = System.Windows.Forms.View.Details
    '
    'colAction
    '
    Me.colAction.Name = "colAction"
    Me.colAction.Text = "Aktion"
    Me.colAction.Width = 66
    '
    'colKey
    '
    Me.colKey.Name = "colKey"
    Me.colKey.Text = "Schlüssel"
    '
    'colW1
    '
    Me.colW1.Name = "colW1"
    Me.colW1.Text = "W1"
    Me.colW1.Width = 114
    '
    'colW2
    '
    Me.colW2.Name = "colW2"
    Me.colW2.Text = "W2"
    Me.colW2.Width = 117
    '
    'cmdClose
    '
    Me.cmdClose.Anchor = CType((System.Windows.Forms.AnchorStyles.Bottom Or System.Windows.Forms.AnchorStyles.Right), System.Windows.Forms.AnchorStyles)
    Me.cmdClose.Location = New System.Drawing.Point(301, 300)
    Me.cmdClose.Name = "cmdClose"
    Me.cmdClose.Size = New System.Drawing.Size(75, 23)
    Me.cmdClose.TabIndex = 1
    Me.cmdClose.Text = "Schließen"
    Me.cmdClose.UseVisualStyleBackColor = True
    '
    'cmdClear
    '
    Me.cmdClear.Anchor = CType((System.Windows.Forms.AnchorStyles.Bottom Or System.Windows.Forms.AnchorStyles.Left), System.Windows.Forms.AnchorStyles)
    Me.cmdClear.Location = New System.Drawing.Point(12, 300)
    Me.cmdClear.Name = "cmdClear"
    Me.cmdClear.Size = New System.Drawing.Size(75, 23)
    Me.cmdClear.TabIndex = 2
    Me.cmdClear.Text = "Bereinigen"
    Me.cmdClear.UseVisualStyleBackColor = True
    '
    'FAEList
    '
    Me.AutoScaleDimensions = New System.Drawing.SizeF(6.0!, 13.0!)
    Me.AutoScaleMode = System.Windows.Forms.AutoScaleMode.Font
    Me.BackColor = System.Drawing.Color.FromArgb(CType(CType(225, Byte), Integer), CType(CType(255, Byte), Integer), CType(CType(253, Byte), Integer))
    Me.ClientSize = New System.Drawing.Size(383, 329)
    Me.Controls.Add(Me.cmdClear)
    Me.Controls.Add(Me.cmdClose)
    Me.Controls.Add(Me.lstAEList)
    Me.Icon = CType(resources.GetObject("$this.Icon"), System.Drawing.Icon)
    Me.Name = "FAEList"
    Me.Text = "Änderungsliste"
    Me.ResumeLayout(False)

  End Sub
    Friend WithEvents lstAEList As System.Windows.Forms.ListView
    Friend WithEvents colAction As System.Windows.Forms.ColumnHeader
    Friend WithEvents colKey As System.Windows.Forms.ColumnHeader
    Friend WithEvents colW1 As System.Windows.Forms.ColumnHeader
    Friend WithEvents colW2 As System.Windows.Forms.ColumnHeader
    Friend WithEvents cmdClose As System.Windows.Forms.Button
    Friend WithEvents cmdClear As System.Windows.Forms.Button
End Class
