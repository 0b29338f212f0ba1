Imports TORTERIO.TORTERIOCollections

<Global.Microsoft.VisualBasic.CompilerServices.DesignerGenerated()> _
Partial Class FCategoryEditor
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
        Dim resources As System.ComponentModel.ComponentResourceManager = New System.ComponentModel.ComponentResourceManager(GetType(FCategoryEditor))
        Me.cmdOK = New System.Windows.Forms.Button
        Me.lblName = New System.Windows.Forms.Label
        Me.cmdNewCategory = New System.Windows.Forms.Button
        Me.txtCategoryName = New System.Windows.Forms.TextBox
        Me.lstFields = New System.Windows.Forms.ListView
        Me.splMain = New System.Windows.Forms.SplitContainer
        Me.cmdDelCategory = New System.Windows.Forms.Button
        Me.cmdAddCategory = New System.Windows.Forms.Button
        Me.prgCategory = New System.Windows.Forms.PropertyGrid
        Me.cmdCancel = New System.Windows.Forms.Button
        Me.lblCategories = New System.Windows.Forms.Label
        Me.lblProperties = New System.Windows.Forms.Label
        Me.splMain.Panel1.SuspendLayout()
        Me.splMain.Panel2.SuspendLayout()
        Me.splMain.SuspendLayout()
        Me.SuspendLayout()
        '
        'cmdOK
        '
        Me.cmdOK.Anchor = CType((System.Windows.Forms.AnchorStyles.Bottom Or System.Windows.Forms.AnchorStyles.Right), System.Windows.Forms.AnchorStyles)
        Me.cmdOK.DialogResult = System.Windows.Forms.DialogResult.OK
        Me.cmdOK.Location = New System.Drawing.Point(328, 398)
        Me.cmdOK.Name = "cmdOK"
        Me.cmdOK.Size = New System.Drawing.Size(90, 21)
        Me.cmdOK.TabIndex = 15
        Me.cmdOK.Text = "&OK"
        Me.cmdOK.UseVisualStyleBackColor = True
        '
        'lblName
        '
        Me.lblName.AutoSize = True
        Me.lblName.Font = New System.Drawing.Font("Microsoft Sans Serif", 8.25!, System.Drawing.FontStyle.Bold, System.Drawing.GraphicsUnit.Point, CType(0, Byte))
        Me.lblName.Location = New System.Drawing.Point(14, 402)
        Me.lblName.Name = "lblName"
        Me.lblName.Size = New System.Drawing.Size(65, 13)
        Me.lblName.TabIndex = 12
        Me.lblName.Text = "Kategorie:"
        Me.lblName.Visible = False
        '
        'cmdNewCategory
        '
        Me.cmdNewCategory.Anchor = CType((System.Windows.Forms.AnchorStyles.Top Or System.Windows.Forms.AnchorStyles.Right), System.Windows.Forms.AnchorStyles)
        Me.cmdNewCategory.Location = New System.Drawing.Point(214, 399)
        Me.cmdNewCategory.Name = "cmdNewCategory"
        Me.cmdNewCategory.Size = New System.Drawing.Size(40, 20)
        Me.cmdNewCategory.TabIndex = 11
        Me.cmdNewCategory.Text = "Neu"
        Me.cmdNewCategory.UseVisualStyleBackColor = True
        Me.cmdNewCategory.Visible = False
        '
        'txtCategoryName
        '
        Me.txtCategoryName.Anchor = CType(((System.Windows.Forms.AnchorStyles.Top Or System.Windows.Forms.AnchorStyles.Left) _
                    Or System.Windows.Forms.AnchorStyles.Right), System.Windows.Forms.AnchorStyles)
        Me.txtCategoryName.Location = New System.Drawing.Point(87, 399)
        Me.txtCategoryName.Name = "txtCategoryName"
        Me.txtCategoryName.Size = New System.Drawing.Size(121, 20)
        Me.txtCategoryName.TabIndex = 10
        Me.txtCategoryName.Visible = False
        '
        'lstFields
        '
        Me.lstFields.Anchor = CType((((System.Windows.Forms.AnchorStyles.Top Or System.Windows.Forms.AnchorStyles.Bottom) _
                    Or System.Windows.Forms.AnchorStyles.Left) _
                    Or System.Windows.Forms.AnchorStyles.Right), System.Windows.Forms.AnchorStyles)
        Me.lstFields.FullRowSelect = True
        Me.lstFields.HideSelection = False
        Me.lstFields.LabelEdit = True
        Me.lstFields.Location = New System.Drawing.Point(0, 31)
        Me.lstFields.Name = "lstFields"
        Me.lstFields.Size = New System.Drawing.Size(245, 335)
        Me.lstFields.TabIndex = 8
        Me.lstFields.View = System.Windows.Forms.View.List
        '
        'splMain
        '
        Me.splMain.Anchor = CType((((System.Windows.Forms.AnchorStyles.Top Or System.Windows.Forms.AnchorStyles.Bottom) _
                    Or System.Windows.Forms.AnchorStyles.Left) _
                    Or System.Windows.Forms.AnchorStyles.Right), System.Windows.Forms.AnchorStyles)
        Me.splMain.Location = New System.Drawing.Point(12, 26)
        Me.splMain.Name = "splMain"
        '
        'splMain.Panel1
        '
        Me.splMain.Panel1.Controls.Add(Me.cmdDelCategory)
        Me.splMain.Panel1.Controls.Add(Me.cmdAddCategory)
        Me.splMain.Panel1.Controls.Add(Me.lstFields)
        '
        'splMain.Panel2
        '
        Me.splMain.Panel2.Controls.Add(Me.prgCategory)
        Me.splMain.Size = New System.Drawing.Size(502, 366)
        Me.splMain.SplitterDistance = 247
        Me.splMain.TabIndex = 16
        Me.splMain.Text = "SplitContainer1"
        '
        'cmdDelCategory
        '
        Me.cmdDelCategory.Anchor = CType((System.Windows.Forms.AnchorStyles.Top Or System.Windows.Forms.AnchorStyles.Right), System.Windows.Forms.AnchorStyles)
        Me.cmdDelCategory.Image = CType(resources.GetObject("cmdDelCategory.Image"), System.Drawing.Image)
        Me.cmdDelCategory.Location = New System.Drawing.Point(209, 3)
        Me.cmdDelCategory.Name = "cmdDelCategory"
        Me.cmdDelCategory.Size = New System.Drawing.Size(32, 21)
        Me.cmdDelCategory.TabIndex = 14
        Me.cmdDelCategory.UseVisualStyleBackColor = True
        '
        'cmdAddCategory
        '
        Me.cmdAddCategory.Anchor = CType((System.Windows.Forms.AnchorStyles.Top Or System.Windows.Forms.AnchorStyles.Right), System.Windows.Forms.AnchorStyles)
        Me.cmdAddCategory.Image = CType(resources.GetObject("cmdAddCategory.Image"), System.Drawing.Image)
        Me.cmdAddCategory.Location = New System.Drawing.Point(171, 3)
        Me.cmdAddCategory.Name = "cmdAddCategory"
        Me.cmdAddCategory.Size = New System.Drawing.Size(32, 21)
        Me.cmdAddCategory.TabIndex = 13
        Me.cmdAddCategory.UseVisualStyleBackColor = True
        '
        'prgCategory
        '
        Me.prgCategory.Dock = System.Windows.Forms.DockStyle.Fill
        Me.prgCategory.HelpVisible = False
        Me.prgCategory.LineColor = System.Drawing.Color.FromArgb(CType(CType(185, Byte), Integer), CType(CType(250, Byte), Integer), CType(CType(246, Byte), Integer))
        Me.prgCategory.Location = New System.Drawing.Point(0, 0)
        Me.prgCategory.Name = "prgCategory"
        Me.prgCategory.Size = New System.Drawing.Size(251, 366)
        Me.prgCategory.TabIndex = 0
        Me.prgCategory.ToolbarVisible = False
        '
        'cmdCancel
        '
        Me.cmdCancel.Anchor = CType((System.Windows.Forms.AnchorStyles.Bottom Or System.Windows.Forms.AnchorStyles.Right), System.Windows.Forms.AnchorStyles)
        Me.cmdCancel.DialogResult = System.Windows.Forms.DialogResult.Cancel
        Me.cmdCancel.Location = New System.Drawing.Point(424, 397)
        Me.cmdCancel.Name = "cmdCancel"
        Me.cmdCancel.Size = New System.Drawing.Size(90, 21)
        Me.cmdCancel.TabIndex = 17
        Me.cmdCancel.Text = "&Abbrechen"
        Me.cmdCancel.UseVisualStyleBackColor = True
        '
        'lblCategories
        '
        Me.lblCategories.AutoSize = True
        Me.lblCategories.Font = New System.Drawing.Font("Microsoft Sans Serif", 8.25!, System.Drawing.FontStyle.Bold, System.Drawing.GraphicsUnit.Point, CType(0, Byte))
        Me.lblCategories.Location = New System.Drawing.Point(11, 9)
        Me.lblCategories.Name = "lblCategories"
        Me.lblCategories.Size = New System.Drawing.Size(68, 13)
        Me.lblCategories.TabIndex = 18
        Me.lblCategories.Text = "Kategorien"
        '
        'lblProperties
        '
        Me.lblProperties.Anchor = CType((System.Windows.Forms.AnchorStyles.Top Or System.Windows.Forms.AnchorStyles.Right), System.Windows.Forms.AnchorStyles)
        Me.lblProperties.AutoSize = True
        Me.lblProperties.Font = New System.Drawing.Font("Microsoft Sans Serif", 8.25!, System.Drawing.FontStyle.Bold, System.Drawing.GraphicsUnit.Point, CType(0, Byte))
        Me.lblProperties.Location = New System.Drawing.Point(263, 9)
        Me.lblProperties.Name = "lblProperties"
        Me.lblProperties.Size = New System.Drawing.Size(92, 13)
        Me.lblProperties.TabIndex = 19
        Me.lblProperties.Text = "Eigenschaften:"
        '
        'FCategoryEditor
        '
        Me.AutoScaleDimensions = New System.Drawing.SizeF(6.0!, 13.0!)
        Me.AutoScaleMode = System.Windows.Forms.AutoScaleMode.Font
        Me.BackColor = System.Drawing.Color.FromArgb(CType(CType(225, Byte), Integer), CType(CType(255, Byte), Integer), CType(CType(253, Byte), Integer))
        Me.ClientSize = New System.Drawing.Size(518, 423)
        Me.Controls.Add(Me.lblProperties)
        Me.Controls.Add(Me.lblCategories)
        Me.Controls.Add(Me.cmdCancel)
        Me.Controls.Add(Me.splMain)
        Me.Controls.Add(Me.cmdOK)
        Me.Controls.Add(Me.lblName)
        Me.Controls.Add(Me.cmdNewCategory)
        Me.Controls.Add(Me.txtCategoryName)
        Me.HelpButton = True
        Me.Icon = CType(resources.GetObject("$this.Icon"), System.Drawing.Icon)
        Me.MaximizeBox = False
        Me.MinimizeBox = False
        Me.Name = "FCategoryEditor"
        Me.Text = "Kategorien"
        Me.splMain.Panel1.ResumeLayout(False)
        Me.splMain.Panel2.ResumeLayout(False)
        Me.splMain.ResumeLayout(False)
        Me.ResumeLayout(False)
        Me.PerformLayout()

    End Sub
    Friend WithEvents cmdOK As System.Windows.Forms.Button
    Friend WithEvents lblName As System.Windows.Forms.Label
    Friend WithEvents cmdNewCategory As System.Windows.Forms.Button
    Friend WithEvents txtCategoryName As System.Windows.Forms.TextBox
    Friend WithEvents lstFields As System.Windows.Forms.ListView
    Friend WithEvents splMain As System.Windows.Forms.SplitContainer
    Friend WithEvents prgCategory As System.Windows.Forms.PropertyGrid
    Friend WithEvents cmdDelCategory As System.Windows.Forms.Button
    Friend WithEvents cmdAddCategory As System.Windows.Forms.Button
    Friend WithEvents cmdCancel As System.Windows.Forms.Button
    Friend WithEvents lblCategories As System.Windows.Forms.Label
    Friend WithEvents lblProperties As System.Windows.Forms.Label
End Class
