<Global.Microsoft.VisualBasic.CompilerServices.DesignerGenerated()> _
Partial Class FDataSource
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
        Dim resources As System.ComponentModel.ComponentResourceManager = New System.ComponentModel.ComponentResourceManager(GetType(FDataSource))
        Me.cmdAddDatasource = New System.Windows.Forms.Button()
        Me.trvDataSources = New System.Windows.Forms.TreeView()
        Me.cmdDelete = New System.Windows.Forms.Button()
        Me.trvDsContent = New System.Windows.Forms.TreeView()
        Me.cmdOK = New System.Windows.Forms.Button()
        Me.cmdCancel = New System.Windows.Forms.Button()
        Me.Label1 = New System.Windows.Forms.Label()
        Me.Label2 = New System.Windows.Forms.Label()
        Me.prgDSProp = New System.Windows.Forms.PropertyGrid()
        Me.lblDSProp = New System.Windows.Forms.Label()
        Me.cmdEdit = New System.Windows.Forms.Button()
        Me.SplitContainer1 = New System.Windows.Forms.SplitContainer()
        Me.cmnuDataSource = New System.Windows.Forms.ContextMenuStrip(Me.components)
        Me.LöschenToolStripMenuItem = New System.Windows.Forms.ToolStripMenuItem()
        Me.SplitContainer1.Panel1.SuspendLayout()
        Me.SplitContainer1.Panel2.SuspendLayout()
        Me.SplitContainer1.SuspendLayout()
        Me.cmnuDataSource.SuspendLayout()
        Me.SuspendLayout()
        '
        'cmdAddDatasource
        '
        Me.cmdAddDatasource.Anchor = CType((System.Windows.Forms.AnchorStyles.Bottom Or System.Windows.Forms.AnchorStyles.Left), System.Windows.Forms.AnchorStyles)
        Me.cmdAddDatasource.Location = New System.Drawing.Point(94, 339)
        Me.cmdAddDatasource.Name = "cmdAddDatasource"
        Me.cmdAddDatasource.Size = New System.Drawing.Size(134, 24)
        Me.cmdAddDatasource.TabIndex = 0
        Me.cmdAddDatasource.Text = "Datenquelle hinzufügen"
        Me.cmdAddDatasource.UseVisualStyleBackColor = True
        '
        'trvDataSources
        '
        Me.trvDataSources.Anchor = CType((((System.Windows.Forms.AnchorStyles.Top Or System.Windows.Forms.AnchorStyles.Bottom) _
                    Or System.Windows.Forms.AnchorStyles.Left) _
                    Or System.Windows.Forms.AnchorStyles.Right), System.Windows.Forms.AnchorStyles)
        Me.trvDataSources.ContextMenuStrip = Me.cmnuDataSource
        Me.trvDataSources.FullRowSelect = True
        Me.trvDataSources.HideSelection = False
        Me.trvDataSources.Location = New System.Drawing.Point(0, 16)
        Me.trvDataSources.Name = "trvDataSources"
        Me.trvDataSources.ShowLines = False
        Me.trvDataSources.ShowPlusMinus = False
        Me.trvDataSources.ShowRootLines = False
        Me.trvDataSources.Size = New System.Drawing.Size(240, 317)
        Me.trvDataSources.TabIndex = 1
        '
        'cmdDelete
        '
        Me.cmdDelete.Anchor = CType((System.Windows.Forms.AnchorStyles.Top Or System.Windows.Forms.AnchorStyles.Right), System.Windows.Forms.AnchorStyles)
        Me.cmdDelete.BackgroundImage = Global.TORTERIO.XMLStructure.My.Resources.Resources.icon_delete
        Me.cmdDelete.BackgroundImageLayout = System.Windows.Forms.ImageLayout.Stretch
        Me.cmdDelete.Font = New System.Drawing.Font("Microsoft Sans Serif", 8.25!, System.Drawing.FontStyle.Bold, System.Drawing.GraphicsUnit.Point, CType(0, Byte))
        Me.cmdDelete.Location = New System.Drawing.Point(215, 16)
        Me.cmdDelete.Name = "cmdDelete"
        Me.cmdDelete.Size = New System.Drawing.Size(25, 27)
        Me.cmdDelete.TabIndex = 3
        Me.cmdDelete.UseVisualStyleBackColor = True
        Me.cmdDelete.Visible = False
        '
        'trvDsContent
        '
        Me.trvDsContent.HideSelection = False
        Me.trvDsContent.Location = New System.Drawing.Point(295, 40)
        Me.trvDsContent.Name = "trvDsContent"
        Me.trvDsContent.Size = New System.Drawing.Size(225, 139)
        Me.trvDsContent.TabIndex = 4
        Me.trvDsContent.Visible = False
        '
        'cmdOK
        '
        Me.cmdOK.Anchor = CType((System.Windows.Forms.AnchorStyles.Bottom Or System.Windows.Forms.AnchorStyles.Right), System.Windows.Forms.AnchorStyles)
        Me.cmdOK.Location = New System.Drawing.Point(364, 384)
        Me.cmdOK.Name = "cmdOK"
        Me.cmdOK.Size = New System.Drawing.Size(75, 24)
        Me.cmdOK.TabIndex = 5
        Me.cmdOK.Text = "&OK"
        Me.cmdOK.UseVisualStyleBackColor = True
        '
        'cmdCancel
        '
        Me.cmdCancel.Anchor = CType((System.Windows.Forms.AnchorStyles.Bottom Or System.Windows.Forms.AnchorStyles.Right), System.Windows.Forms.AnchorStyles)
        Me.cmdCancel.Location = New System.Drawing.Point(445, 384)
        Me.cmdCancel.Name = "cmdCancel"
        Me.cmdCancel.Size = New System.Drawing.Size(75, 24)
        Me.cmdCancel.TabIndex = 6
        Me.cmdCancel.Text = "&Abbrechen"
        Me.cmdCancel.UseVisualStyleBackColor = True
        '
        'Label1
        '
        Me.Label1.AutoSize = True
        Me.Label1.Font = New System.Drawing.Font("Microsoft Sans Serif", 8.25!, System.Drawing.FontStyle.Bold, System.Drawing.GraphicsUnit.Point, CType(0, Byte))
        Me.Label1.Location = New System.Drawing.Point(3, 0)
        Me.Label1.Name = "Label1"
        Me.Label1.Size = New System.Drawing.Size(86, 13)
        Me.Label1.TabIndex = 7
        Me.Label1.Text = "Datenquellen:"
        '
        'Label2
        '
        Me.Label2.AutoSize = True
        Me.Label2.Font = New System.Drawing.Font("Microsoft Sans Serif", 8.25!, System.Drawing.FontStyle.Bold, System.Drawing.GraphicsUnit.Point, CType(0, Byte))
        Me.Label2.Location = New System.Drawing.Point(294, 24)
        Me.Label2.Name = "Label2"
        Me.Label2.Size = New System.Drawing.Size(140, 13)
        Me.Label2.TabIndex = 8
        Me.Label2.Text = "Tabellen und Abfragen:"
        Me.Label2.Visible = False
        '
        'prgDSProp
        '
        Me.prgDSProp.Anchor = CType((((System.Windows.Forms.AnchorStyles.Top Or System.Windows.Forms.AnchorStyles.Bottom) _
                    Or System.Windows.Forms.AnchorStyles.Left) _
                    Or System.Windows.Forms.AnchorStyles.Right), System.Windows.Forms.AnchorStyles)
        Me.prgDSProp.HelpBackColor = System.Drawing.SystemColors.Info
        Me.prgDSProp.LineColor = System.Drawing.Color.FromArgb(CType(CType(185, Byte), Integer), CType(CType(250, Byte), Integer), CType(CType(246, Byte), Integer))
        Me.prgDSProp.Location = New System.Drawing.Point(3, 16)
        Me.prgDSProp.Name = "prgDSProp"
        Me.prgDSProp.Size = New System.Drawing.Size(258, 350)
        Me.prgDSProp.TabIndex = 9
        Me.prgDSProp.ToolbarVisible = False
        '
        'lblDSProp
        '
        Me.lblDSProp.AutoSize = True
        Me.lblDSProp.Font = New System.Drawing.Font("Microsoft Sans Serif", 8.25!, System.Drawing.FontStyle.Bold, System.Drawing.GraphicsUnit.Point, CType(0, Byte))
        Me.lblDSProp.Location = New System.Drawing.Point(3, 0)
        Me.lblDSProp.Name = "lblDSProp"
        Me.lblDSProp.Size = New System.Drawing.Size(186, 13)
        Me.lblDSProp.TabIndex = 10
        Me.lblDSProp.Text = "Eigenschaften der Datenquelle:"
        '
        'cmdEdit
        '
        Me.cmdEdit.Anchor = CType((System.Windows.Forms.AnchorStyles.Bottom Or System.Windows.Forms.AnchorStyles.Left), System.Windows.Forms.AnchorStyles)
        Me.cmdEdit.Location = New System.Drawing.Point(3, 339)
        Me.cmdEdit.Name = "cmdEdit"
        Me.cmdEdit.Size = New System.Drawing.Size(85, 24)
        Me.cmdEdit.TabIndex = 0
        Me.cmdEdit.Text = "Bearbeiten..."
        Me.cmdEdit.UseVisualStyleBackColor = True
        '
        'SplitContainer1
        '
        Me.SplitContainer1.Location = New System.Drawing.Point(12, 12)
        Me.SplitContainer1.Name = "SplitContainer1"
        '
        'SplitContainer1.Panel1
        '
        Me.SplitContainer1.Panel1.Controls.Add(Me.trvDataSources)
        Me.SplitContainer1.Panel1.Controls.Add(Me.cmdDelete)
        Me.SplitContainer1.Panel1.Controls.Add(Me.cmdEdit)
        Me.SplitContainer1.Panel1.Controls.Add(Me.cmdAddDatasource)
        Me.SplitContainer1.Panel1.Controls.Add(Me.Label1)
        '
        'SplitContainer1.Panel2
        '
        Me.SplitContainer1.Panel2.Controls.Add(Me.prgDSProp)
        Me.SplitContainer1.Panel2.Controls.Add(Me.lblDSProp)
        Me.SplitContainer1.Size = New System.Drawing.Size(508, 366)
        Me.SplitContainer1.SplitterDistance = 243
        Me.SplitContainer1.TabIndex = 11
        '
        'cmnuDataSource
        '
        Me.cmnuDataSource.Items.AddRange(New System.Windows.Forms.ToolStripItem() {Me.LöschenToolStripMenuItem})
        Me.cmnuDataSource.Name = "cmnuDataSource"
        Me.cmnuDataSource.Size = New System.Drawing.Size(125, 26)
        '
        'LöschenToolStripMenuItem
        '
        Me.LöschenToolStripMenuItem.Image = CType(resources.GetObject("LöschenToolStripMenuItem.Image"), System.Drawing.Image)
        Me.LöschenToolStripMenuItem.Name = "LöschenToolStripMenuItem"
        Me.LöschenToolStripMenuItem.Size = New System.Drawing.Size(124, 22)
        Me.LöschenToolStripMenuItem.Text = "Löschen"
        '
        'FDataSource
        '
        Me.AutoScaleDimensions = New System.Drawing.SizeF(6.0!, 13.0!)
        Me.AutoScaleMode = System.Windows.Forms.AutoScaleMode.Font
        Me.BackColor = System.Drawing.Color.FromArgb(CType(CType(225, Byte), Integer), CType(CType(255, Byte), Integer), CType(CType(253, Byte), Integer))
        Me.ClientSize = New System.Drawing.Size(527, 413)
        Me.Controls.Add(Me.SplitContainer1)
        Me.Controls.Add(Me.cmdCancel)
        Me.Controls.Add(Me.cmdOK)
        Me.Controls.Add(Me.trvDsContent)
        Me.Controls.Add(Me.Label2)
        Me.FormBorderStyle = System.Windows.Forms.FormBorderStyle.FixedDialog
        Me.Icon = CType(resources.GetObject("$this.Icon"), System.Drawing.Icon)
        Me.MaximizeBox = False
        Me.MinimizeBox = False
        Me.Name = "FDataSource"
        Me.StartPosition = System.Windows.Forms.FormStartPosition.CenterParent
        Me.Text = "Datenquellen"
        Me.SplitContainer1.Panel1.ResumeLayout(False)
        Me.SplitContainer1.Panel1.PerformLayout()
        Me.SplitContainer1.Panel2.ResumeLayout(False)
        Me.SplitContainer1.Panel2.PerformLayout()
        Me.SplitContainer1.ResumeLayout(False)
        Me.cmnuDataSource.ResumeLayout(False)
        Me.ResumeLayout(False)
        Me.PerformLayout()

    End Sub
    Friend WithEvents cmdAddDatasource As System.Windows.Forms.Button
    Friend WithEvents trvDataSources As System.Windows.Forms.TreeView
    Friend WithEvents cmdDelete As System.Windows.Forms.Button
    Friend WithEvents trvDsContent As System.Windows.Forms.TreeView
    Friend WithEvents cmdOK As System.Windows.Forms.Button
    Friend WithEvents cmdCancel As System.Windows.Forms.Button
    Friend WithEvents Label1 As System.Windows.Forms.Label
    Friend WithEvents Label2 As System.Windows.Forms.Label
    Friend WithEvents prgDSProp As System.Windows.Forms.PropertyGrid
    Friend WithEvents lblDSProp As System.Windows.Forms.Label
    Friend WithEvents cmdEdit As System.Windows.Forms.Button
    Friend WithEvents SplitContainer1 As System.Windows.Forms.SplitContainer
    Friend WithEvents cmnuDataSource As System.Windows.Forms.ContextMenuStrip
    Friend WithEvents LöschenToolStripMenuItem As System.Windows.Forms.ToolStripMenuItem
End Class
