<Global.Microsoft.VisualBasic.CompilerServices.DesignerGenerated()> _
Partial Class FDataSourceSelector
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
        Me.cmdDataSources = New System.Windows.Forms.ComboBox
        Me.cmbTables = New System.Windows.Forms.ComboBox
        Me.cmdCols = New System.Windows.Forms.ComboBox
        Me.Label1 = New System.Windows.Forms.Label
        Me.Label2 = New System.Windows.Forms.Label
        Me.Label3 = New System.Windows.Forms.Label
        Me.cmdOK = New System.Windows.Forms.Button
        Me.cmdCancel = New System.Windows.Forms.Button
        Me.tabMain = New System.Windows.Forms.TabControl
        Me.tpSingle = New System.Windows.Forms.TabPage
        Me.cmdSetConcatChar = New System.Windows.Forms.Button
        Me.cmbConChars = New System.Windows.Forms.ComboBox
        Me.txtConChar = New System.Windows.Forms.TextBox
        Me.chkConcat = New System.Windows.Forms.CheckBox
        Me.Label10 = New System.Windows.Forms.Label
        Me.tpMultiDepend = New System.Windows.Forms.TabPage
        Me.Label9 = New System.Windows.Forms.Label
        Me.ComboBox6 = New System.Windows.Forms.ComboBox
        Me.Label8 = New System.Windows.Forms.Label
        Me.Label7 = New System.Windows.Forms.Label
        Me.Label6 = New System.Windows.Forms.Label
        Me.Label5 = New System.Windows.Forms.Label
        Me.Label4 = New System.Windows.Forms.Label
        Me.ComboBox5 = New System.Windows.Forms.ComboBox
        Me.ComboBox4 = New System.Windows.Forms.ComboBox
        Me.ComboBox3 = New System.Windows.Forms.ComboBox
        Me.ComboBox2 = New System.Windows.Forms.ComboBox
        Me.ComboBox1 = New System.Windows.Forms.ComboBox
        Me.tpQuery = New System.Windows.Forms.TabPage
        Me.splMain = New System.Windows.Forms.SplitContainer
        Me.splTop = New System.Windows.Forms.SplitContainer
        Me.cmdExcecuteQuery = New System.Windows.Forms.Button
        Me.txtQuery = New System.Windows.Forms.TextBox
        Me.prgDSConfig = New System.Windows.Forms.PropertyGrid
        Me.dgResult = New System.Windows.Forms.DataGridView
        Me.txtAutoComp = New System.Windows.Forms.TextBox
        Me.cmdResetDatabinding = New System.Windows.Forms.Button
        Me.tabMain.SuspendLayout()
        Me.tpSingle.SuspendLayout()
        Me.tpMultiDepend.SuspendLayout()
        Me.tpQuery.SuspendLayout()
        Me.splMain.Panel1.SuspendLayout()
        Me.splMain.Panel2.SuspendLayout()
        Me.splMain.SuspendLayout()
        Me.splTop.Panel1.SuspendLayout()
        Me.splTop.Panel2.SuspendLayout()
        Me.splTop.SuspendLayout()
        CType(Me.dgResult, System.ComponentModel.ISupportInitialize).BeginInit()
        Me.SuspendLayout()
        '
        'cmdDataSources
        '
        Me.cmdDataSources.DropDownStyle = System.Windows.Forms.ComboBoxStyle.DropDownList
        Me.cmdDataSources.FormattingEnabled = True
        Me.cmdDataSources.Location = New System.Drawing.Point(154, 15)
        Me.cmdDataSources.Name = "cmdDataSources"
        Me.cmdDataSources.Size = New System.Drawing.Size(220, 21)
        Me.cmdDataSources.TabIndex = 0
        '
        'cmbTables
        '
        Me.cmbTables.DropDownStyle = System.Windows.Forms.ComboBoxStyle.DropDownList
        Me.cmbTables.FormattingEnabled = True
        Me.cmbTables.Location = New System.Drawing.Point(154, 49)
        Me.cmbTables.Name = "cmbTables"
        Me.cmbTables.Size = New System.Drawing.Size(220, 21)
        Me.cmbTables.TabIndex = 1
        '
        'cmdCols
        '
        Me.cmdCols.DropDownStyle = System.Windows.Forms.ComboBoxStyle.DropDownList
        Me.cmdCols.FormattingEnabled = True
        Me.cmdCols.Location = New System.Drawing.Point(155, 84)
        Me.cmdCols.Name = "cmdCols"
        Me.cmdCols.Size = New System.Drawing.Size(220, 21)
        Me.cmdCols.TabIndex = 2
        '
        'Label1
        '
        Me.Label1.AutoSize = True
        Me.Label1.Font = New System.Drawing.Font("Microsoft Sans Serif", 8.25!, System.Drawing.FontStyle.Bold, System.Drawing.GraphicsUnit.Point, CType(0, Byte))
        Me.Label1.Location = New System.Drawing.Point(17, 18)
        Me.Label1.Name = "Label1"
        Me.Label1.Size = New System.Drawing.Size(79, 13)
        Me.Label1.TabIndex = 3
        Me.Label1.Text = "Datenquelle:"
        '
        'Label2
        '
        Me.Label2.AutoSize = True
        Me.Label2.Font = New System.Drawing.Font("Microsoft Sans Serif", 8.25!, System.Drawing.FontStyle.Bold, System.Drawing.GraphicsUnit.Point, CType(0, Byte))
        Me.Label2.Location = New System.Drawing.Point(17, 52)
        Me.Label2.Name = "Label2"
        Me.Label2.Size = New System.Drawing.Size(123, 13)
        Me.Label2.TabIndex = 4
        Me.Label2.Text = "Tabelle od. Abfrage:"
        '
        'Label3
        '
        Me.Label3.AutoSize = True
        Me.Label3.Font = New System.Drawing.Font("Microsoft Sans Serif", 8.25!, System.Drawing.FontStyle.Bold, System.Drawing.GraphicsUnit.Point, CType(0, Byte))
        Me.Label3.Location = New System.Drawing.Point(17, 87)
        Me.Label3.Name = "Label3"
        Me.Label3.Size = New System.Drawing.Size(47, 13)
        Me.Label3.TabIndex = 5
        Me.Label3.Text = "Spalte:"
        '
        'cmdOK
        '
        Me.cmdOK.Anchor = CType((System.Windows.Forms.AnchorStyles.Bottom Or System.Windows.Forms.AnchorStyles.Right), System.Windows.Forms.AnchorStyles)
        Me.cmdOK.Location = New System.Drawing.Point(418, 417)
        Me.cmdOK.Name = "cmdOK"
        Me.cmdOK.Size = New System.Drawing.Size(75, 23)
        Me.cmdOK.TabIndex = 6
        Me.cmdOK.Text = "&OK"
        Me.cmdOK.UseVisualStyleBackColor = True
        '
        'cmdCancel
        '
        Me.cmdCancel.Anchor = CType((System.Windows.Forms.AnchorStyles.Bottom Or System.Windows.Forms.AnchorStyles.Right), System.Windows.Forms.AnchorStyles)
        Me.cmdCancel.Location = New System.Drawing.Point(337, 417)
        Me.cmdCancel.Name = "cmdCancel"
        Me.cmdCancel.Size = New System.Drawing.Size(75, 23)
        Me.cmdCancel.TabIndex = 7
        Me.cmdCancel.Text = "&Abbrechen"
        Me.cmdCancel.UseVisualStyleBackColor = True
        '
        'tabMain
        '
        Me.tabMain.Anchor = CType((((System.Windows.Forms.AnchorStyles.Top Or System.Windows.Forms.AnchorStyles.Bottom) _
                    Or System.Windows.Forms.AnchorStyles.Left) _
                    Or System.Windows.Forms.AnchorStyles.Right), System.Windows.Forms.AnchorStyles)
        Me.tabMain.Controls.Add(Me.tpSingle)
        Me.tabMain.Controls.Add(Me.tpMultiDepend)
        Me.tabMain.Controls.Add(Me.tpQuery)
        Me.tabMain.Location = New System.Drawing.Point(2, 2)
        Me.tabMain.Name = "tabMain"
        Me.tabMain.SelectedIndex = 0
        Me.tabMain.Size = New System.Drawing.Size(501, 411)
        Me.tabMain.TabIndex = 8
        '
        'tpSingle
        '
        Me.tpSingle.BackColor = System.Drawing.Color.FromArgb(CType(CType(225, Byte), Integer), CType(CType(255, Byte), Integer), CType(CType(253, Byte), Integer))
        Me.tpSingle.Controls.Add(Me.cmdSetConcatChar)
        Me.tpSingle.Controls.Add(Me.cmbConChars)
        Me.tpSingle.Controls.Add(Me.txtConChar)
        Me.tpSingle.Controls.Add(Me.chkConcat)
        Me.tpSingle.Controls.Add(Me.Label1)
        Me.tpSingle.Controls.Add(Me.cmdDataSources)
        Me.tpSingle.Controls.Add(Me.cmbTables)
        Me.tpSingle.Controls.Add(Me.Label10)
        Me.tpSingle.Controls.Add(Me.Label3)
        Me.tpSingle.Controls.Add(Me.cmdCols)
        Me.tpSingle.Controls.Add(Me.Label2)
        Me.tpSingle.Location = New System.Drawing.Point(4, 22)
        Me.tpSingle.Name = "tpSingle"
        Me.tpSingle.Padding = New System.Windows.Forms.Padding(3)
        Me.tpSingle.Size = New System.Drawing.Size(493, 385)
        Me.tpSingle.TabIndex = 0
        Me.tpSingle.Text = "Einfach"
        '
        'cmdSetConcatChar
        '
        Me.cmdSetConcatChar.Location = New System.Drawing.Point(261, 177)
        Me.cmdSetConcatChar.Name = "cmdSetConcatChar"
        Me.cmdSetConcatChar.Size = New System.Drawing.Size(85, 22)
        Me.cmdSetConcatChar.TabIndex = 9
        Me.cmdSetConcatChar.Text = "Setzten"
        Me.cmdSetConcatChar.UseVisualStyleBackColor = True
        '
        'cmbConChars
        '
        Me.cmbConChars.DropDownStyle = System.Windows.Forms.ComboBoxStyle.DropDownList
        Me.cmbConChars.FormattingEnabled = True
        Me.cmbConChars.Items.AddRange(New Object() {"{Enter}"})
        Me.cmbConChars.Location = New System.Drawing.Point(261, 150)
        Me.cmbConChars.Name = "cmbConChars"
        Me.cmbConChars.Size = New System.Drawing.Size(85, 21)
        Me.cmbConChars.TabIndex = 8
        '
        'txtConChar
        '
        Me.txtConChar.Location = New System.Drawing.Point(155, 151)
        Me.txtConChar.Name = "txtConChar"
        Me.txtConChar.Size = New System.Drawing.Size(100, 20)
        Me.txtConChar.TabIndex = 7
        '
        'chkConcat
        '
        Me.chkConcat.AutoSize = True
        Me.chkConcat.Location = New System.Drawing.Point(20, 126)
        Me.chkConcat.Name = "chkConcat"
        Me.chkConcat.Size = New System.Drawing.Size(126, 17)
        Me.chkConcat.TabIndex = 6
        Me.chkConcat.Text = "Ergebnisse verketten"
        Me.chkConcat.UseVisualStyleBackColor = True
        '
        'Label10
        '
        Me.Label10.AutoSize = True
        Me.Label10.Font = New System.Drawing.Font("Microsoft Sans Serif", 8.25!, System.Drawing.FontStyle.Bold, System.Drawing.GraphicsUnit.Point, CType(0, Byte))
        Me.Label10.Location = New System.Drawing.Point(17, 154)
        Me.Label10.Name = "Label10"
        Me.Label10.Size = New System.Drawing.Size(88, 13)
        Me.Label10.TabIndex = 5
        Me.Label10.Text = "Trennzeichen:"
        '
        'tpMultiDepend
        '
        Me.tpMultiDepend.BackColor = System.Drawing.Color.FromArgb(CType(CType(225, Byte), Integer), CType(CType(255, Byte), Integer), CType(CType(253, Byte), Integer))
        Me.tpMultiDepend.Controls.Add(Me.Label9)
        Me.tpMultiDepend.Controls.Add(Me.ComboBox6)
        Me.tpMultiDepend.Controls.Add(Me.Label8)
        Me.tpMultiDepend.Controls.Add(Me.Label7)
        Me.tpMultiDepend.Controls.Add(Me.Label6)
        Me.tpMultiDepend.Controls.Add(Me.Label5)
        Me.tpMultiDepend.Controls.Add(Me.Label4)
        Me.tpMultiDepend.Controls.Add(Me.ComboBox5)
        Me.tpMultiDepend.Controls.Add(Me.ComboBox4)
        Me.tpMultiDepend.Controls.Add(Me.ComboBox3)
        Me.tpMultiDepend.Controls.Add(Me.ComboBox2)
        Me.tpMultiDepend.Controls.Add(Me.ComboBox1)
        Me.tpMultiDepend.Location = New System.Drawing.Point(4, 22)
        Me.tpMultiDepend.Name = "tpMultiDepend"
        Me.tpMultiDepend.Padding = New System.Windows.Forms.Padding(3)
        Me.tpMultiDepend.Size = New System.Drawing.Size(493, 385)
        Me.tpMultiDepend.TabIndex = 1
        Me.tpMultiDepend.Text = "Mehrfach Abhängigkeit"
        '
        'Label9
        '
        Me.Label9.AutoSize = True
        Me.Label9.Font = New System.Drawing.Font("Microsoft Sans Serif", 8.25!, System.Drawing.FontStyle.Bold, System.Drawing.GraphicsUnit.Point, CType(0, Byte))
        Me.Label9.Location = New System.Drawing.Point(227, 177)
        Me.Label9.Name = "Label9"
        Me.Label9.Size = New System.Drawing.Size(72, 13)
        Me.Label9.TabIndex = 11
        Me.Label9.Text = "Ziel Spalte:"
        '
        'ComboBox6
        '
        Me.ComboBox6.FormattingEnabled = True
        Me.ComboBox6.Location = New System.Drawing.Point(228, 193)
        Me.ComboBox6.Name = "ComboBox6"
        Me.ComboBox6.Size = New System.Drawing.Size(189, 21)
        Me.ComboBox6.TabIndex = 10
        '
        'Label8
        '
        Me.Label8.AutoSize = True
        Me.Label8.Font = New System.Drawing.Font("Microsoft Sans Serif", 8.25!, System.Drawing.FontStyle.Bold, System.Drawing.GraphicsUnit.Point, CType(0, Byte))
        Me.Label8.Location = New System.Drawing.Point(227, 67)
        Me.Label8.Name = "Label8"
        Me.Label8.Size = New System.Drawing.Size(60, 13)
        Me.Label8.TabIndex = 9
        Me.Label8.Text = "Tabelle2:"
        '
        'Label7
        '
        Me.Label7.AutoSize = True
        Me.Label7.Font = New System.Drawing.Font("Microsoft Sans Serif", 8.25!, System.Drawing.FontStyle.Bold, System.Drawing.GraphicsUnit.Point, CType(0, Byte))
        Me.Label7.Location = New System.Drawing.Point(227, 127)
        Me.Label7.Name = "Label7"
        Me.Label7.Size = New System.Drawing.Size(111, 13)
        Me.Label7.TabIndex = 8
        Me.Label7.Text = "Abhängige Spalte:"
        '
        'Label6
        '
        Me.Label6.AutoSize = True
        Me.Label6.Font = New System.Drawing.Font("Microsoft Sans Serif", 8.25!, System.Drawing.FontStyle.Bold, System.Drawing.GraphicsUnit.Point, CType(0, Byte))
        Me.Label6.Location = New System.Drawing.Point(20, 127)
        Me.Label6.Name = "Label6"
        Me.Label6.Size = New System.Drawing.Size(47, 13)
        Me.Label6.TabIndex = 7
        Me.Label6.Text = "Spalte:"
        '
        'Label5
        '
        Me.Label5.AutoSize = True
        Me.Label5.Font = New System.Drawing.Font("Microsoft Sans Serif", 8.25!, System.Drawing.FontStyle.Bold, System.Drawing.GraphicsUnit.Point, CType(0, Byte))
        Me.Label5.Location = New System.Drawing.Point(21, 67)
        Me.Label5.Name = "Label5"
        Me.Label5.Size = New System.Drawing.Size(60, 13)
        Me.Label5.TabIndex = 6
        Me.Label5.Text = "Tabelle1:"
        '
        'Label4
        '
        Me.Label4.AutoSize = True
        Me.Label4.Font = New System.Drawing.Font("Microsoft Sans Serif", 8.25!, System.Drawing.FontStyle.Bold, System.Drawing.GraphicsUnit.Point, CType(0, Byte))
        Me.Label4.Location = New System.Drawing.Point(21, 18)
        Me.Label4.Name = "Label4"
        Me.Label4.Size = New System.Drawing.Size(79, 13)
        Me.Label4.TabIndex = 5
        Me.Label4.Text = "Datenquelle:"
        '
        'ComboBox5
        '
        Me.ComboBox5.FormattingEnabled = True
        Me.ComboBox5.Location = New System.Drawing.Point(22, 34)
        Me.ComboBox5.Name = "ComboBox5"
        Me.ComboBox5.Size = New System.Drawing.Size(188, 21)
        Me.ComboBox5.TabIndex = 4
        '
        'ComboBox4
        '
        Me.ComboBox4.FormattingEnabled = True
        Me.ComboBox4.Location = New System.Drawing.Point(228, 86)
        Me.ComboBox4.Name = "ComboBox4"
        Me.ComboBox4.Size = New System.Drawing.Size(189, 21)
        Me.ComboBox4.TabIndex = 3
        '
        'ComboBox3
        '
        Me.ComboBox3.FormattingEnabled = True
        Me.ComboBox3.Location = New System.Drawing.Point(228, 143)
        Me.ComboBox3.Name = "ComboBox3"
        Me.ComboBox3.Size = New System.Drawing.Size(189, 21)
        Me.ComboBox3.TabIndex = 2
        '
        'ComboBox2
        '
        Me.ComboBox2.FormattingEnabled = True
        Me.ComboBox2.Location = New System.Drawing.Point(21, 143)
        Me.ComboBox2.Name = "ComboBox2"
        Me.ComboBox2.Size = New System.Drawing.Size(189, 21)
        Me.ComboBox2.TabIndex = 1
        '
        'ComboBox1
        '
        Me.ComboBox1.FormattingEnabled = True
        Me.ComboBox1.Location = New System.Drawing.Point(21, 86)
        Me.ComboBox1.Name = "ComboBox1"
        Me.ComboBox1.Size = New System.Drawing.Size(189, 21)
        Me.ComboBox1.TabIndex = 0
        '
        'tpQuery
        '
        Me.tpQuery.Controls.Add(Me.splMain)
        Me.tpQuery.Location = New System.Drawing.Point(4, 22)
        Me.tpQuery.Name = "tpQuery"
        Me.tpQuery.Size = New System.Drawing.Size(493, 385)
        Me.tpQuery.TabIndex = 2
        Me.tpQuery.Text = "Abfrage"
        '
        'splMain
        '
        Me.splMain.Dock = System.Windows.Forms.DockStyle.Fill
        Me.splMain.Location = New System.Drawing.Point(0, 0)
        Me.splMain.Name = "splMain"
        Me.splMain.Orientation = System.Windows.Forms.Orientation.Horizontal
        '
        'splMain.Panel1
        '
        Me.splMain.Panel1.Controls.Add(Me.splTop)
        '
        'splMain.Panel2
        '
        Me.splMain.Panel2.Controls.Add(Me.dgResult)
        Me.splMain.Size = New System.Drawing.Size(493, 385)
        Me.splMain.SplitterDistance = 269
        Me.splMain.TabIndex = 1
        Me.splMain.Text = "SplitContainer1"
        '
        'splTop
        '
        Me.splTop.Dock = System.Windows.Forms.DockStyle.Fill
        Me.splTop.Location = New System.Drawing.Point(0, 0)
        Me.splTop.Name = "splTop"
        '
        'splTop.Panel1
        '
        Me.splTop.Panel1.Controls.Add(Me.cmdExcecuteQuery)
        Me.splTop.Panel1.Controls.Add(Me.txtQuery)
        '
        'splTop.Panel2
        '
        Me.splTop.Panel2.Controls.Add(Me.prgDSConfig)
        Me.splTop.Size = New System.Drawing.Size(493, 269)
        Me.splTop.SplitterDistance = 340
        Me.splTop.TabIndex = 0
        Me.splTop.Text = "SplitContainer2"
        '
        'cmdExcecuteQuery
        '
        Me.cmdExcecuteQuery.Anchor = CType((System.Windows.Forms.AnchorStyles.Bottom Or System.Windows.Forms.AnchorStyles.Right), System.Windows.Forms.AnchorStyles)
        Me.cmdExcecuteQuery.Location = New System.Drawing.Point(239, 244)
        Me.cmdExcecuteQuery.Name = "cmdExcecuteQuery"
        Me.cmdExcecuteQuery.Size = New System.Drawing.Size(98, 22)
        Me.cmdExcecuteQuery.TabIndex = 1
        Me.cmdExcecuteQuery.Text = "Abfrage starten"
        '
        'txtQuery
        '
        Me.txtQuery.AutoCompleteCustomSource.AddRange(New String() {"<Test1>", "<Test2>", "<Test3>", "<Test4>"})
        Me.txtQuery.AutoCompleteMode = System.Windows.Forms.AutoCompleteMode.Suggest
        Me.txtQuery.Dock = System.Windows.Forms.DockStyle.Fill
        Me.txtQuery.Font = New System.Drawing.Font("Courier New", 9.0!, System.Drawing.FontStyle.Regular, System.Drawing.GraphicsUnit.Point, CType(0, Byte))
        Me.txtQuery.HideSelection = False
        Me.txtQuery.Location = New System.Drawing.Point(0, 0)
        Me.txtQuery.Multiline = True
        Me.txtQuery.Name = "txtQuery"
        Me.txtQuery.Size = New System.Drawing.Size(340, 269)
        Me.txtQuery.TabIndex = 0
        '
        'prgDSConfig
        '
        Me.prgDSConfig.Dock = System.Windows.Forms.DockStyle.Fill
        Me.prgDSConfig.Location = New System.Drawing.Point(0, 0)
        Me.prgDSConfig.Name = "prgDSConfig"
        Me.prgDSConfig.Size = New System.Drawing.Size(149, 269)
        Me.prgDSConfig.TabIndex = 0
        Me.prgDSConfig.ToolbarVisible = False
        '
        'dgResult
        '
        Me.dgResult.AllowUserToAddRows = False
        Me.dgResult.AllowUserToDeleteRows = False
        Me.dgResult.BackgroundColor = System.Drawing.Color.White
        Me.dgResult.Dock = System.Windows.Forms.DockStyle.Fill
        Me.dgResult.Location = New System.Drawing.Point(0, 0)
        Me.dgResult.Name = "dgResult"
        Me.dgResult.ReadOnly = True
        Me.dgResult.Size = New System.Drawing.Size(493, 112)
        Me.dgResult.TabIndex = 0
        Me.dgResult.Text = "DataGridView1"
        '
        'txtAutoComp
        '
        Me.txtAutoComp.AutoCompleteMode = System.Windows.Forms.AutoCompleteMode.Suggest
        Me.txtAutoComp.AutoCompleteSource = System.Windows.Forms.AutoCompleteSource.CustomSource
        Me.txtAutoComp.Location = New System.Drawing.Point(255, 419)
        Me.txtAutoComp.Name = "txtAutoComp"
        Me.txtAutoComp.Size = New System.Drawing.Size(70, 20)
        Me.txtAutoComp.TabIndex = 2
        Me.txtAutoComp.Visible = False
        '
        'cmdResetDatabinding
        '
        Me.cmdResetDatabinding.Anchor = CType((System.Windows.Forms.AnchorStyles.Bottom Or System.Windows.Forms.AnchorStyles.Left), System.Windows.Forms.AnchorStyles)
        Me.cmdResetDatabinding.Location = New System.Drawing.Point(6, 417)
        Me.cmdResetDatabinding.Name = "cmdResetDatabinding"
        Me.cmdResetDatabinding.Size = New System.Drawing.Size(153, 23)
        Me.cmdResetDatabinding.TabIndex = 9
        Me.cmdResetDatabinding.Text = "&Datenbindung aufheben"
        Me.cmdResetDatabinding.UseVisualStyleBackColor = True
        '
        'FDataSourceSelector
        '
        Me.AutoScaleDimensions = New System.Drawing.SizeF(6.0!, 13.0!)
        Me.AutoScaleMode = System.Windows.Forms.AutoScaleMode.Font
        Me.BackColor = System.Drawing.Color.FromArgb(CType(CType(225, Byte), Integer), CType(CType(255, Byte), Integer), CType(CType(253, Byte), Integer))
        Me.ClientSize = New System.Drawing.Size(505, 447)
        Me.Controls.Add(Me.cmdResetDatabinding)
        Me.Controls.Add(Me.txtAutoComp)
        Me.Controls.Add(Me.tabMain)
        Me.Controls.Add(Me.cmdCancel)
        Me.Controls.Add(Me.cmdOK)
        Me.Name = "FDataSourceSelector"
        Me.StartPosition = System.Windows.Forms.FormStartPosition.CenterParent
        Me.Text = "Datenquelle wählen"
        Me.tabMain.ResumeLayout(False)
        Me.tpSingle.ResumeLayout(False)
        Me.tpSingle.PerformLayout()
        Me.tpMultiDepend.ResumeLayout(False)
        Me.tpMultiDepend.PerformLayout()
        Me.tpQuery.ResumeLayout(False)
        Me.splMain.Panel1.ResumeLayout(False)
        Me.splMain.Panel2.ResumeLayout(False)
        Me.splMain.ResumeLayout(False)
        Me.splTop.Panel1.ResumeLayout(False)
        Me.splTop.Panel1.PerformLayout()
        Me.splTop.Panel2.ResumeLayout(False)
        Me.splTop.ResumeLayout(False)
        CType(Me.dgResult, System.ComponentModel.ISupportInitialize).EndInit()
        Me.ResumeLayout(False)
        Me.PerformLayout()

    End Sub
    Friend WithEvents cmdDataSources As System.Windows.Forms.ComboBox
    Friend WithEvents cmbTables As System.Windows.Forms.ComboBox
    Friend WithEvents cmdCols As System.Windows.Forms.ComboBox
    Friend WithEvents Label1 As System.Windows.Forms.Label
    Friend WithEvents Label2 As System.Windows.Forms.Label
    Friend WithEvents Label3 As System.Windows.Forms.Label
    Friend WithEvents cmdOK As System.Windows.Forms.Button
    Friend WithEvents cmdCancel As System.Windows.Forms.Button
    Friend WithEvents tabMain As System.Windows.Forms.TabControl
    Friend WithEvents tpSingle As System.Windows.Forms.TabPage
    Friend WithEvents tpQuery As System.Windows.Forms.TabPage
    Friend WithEvents tpMultiDepend As System.Windows.Forms.TabPage
    Friend WithEvents ComboBox6 As System.Windows.Forms.ComboBox
    Friend WithEvents Label8 As System.Windows.Forms.Label
    Friend WithEvents Label7 As System.Windows.Forms.Label
    Friend WithEvents Label6 As System.Windows.Forms.Label
    Friend WithEvents Label5 As System.Windows.Forms.Label
    Friend WithEvents Label4 As System.Windows.Forms.Label
    Friend WithEvents ComboBox5 As System.Windows.Forms.ComboBox
    Friend WithEvents ComboBox4 As System.Windows.Forms.ComboBox
    Friend WithEvents ComboBox3 As System.Windows.Forms.ComboBox
    Friend WithEvents ComboBox2 As System.Windows.Forms.ComboBox
    Friend WithEvents ComboBox1 As System.Windows.Forms.ComboBox
    Friend WithEvents Label9 As System.Windows.Forms.Label
    Friend WithEvents splMain As System.Windows.Forms.SplitContainer
    Friend WithEvents splTop As System.Windows.Forms.SplitContainer
    Friend WithEvents txtQuery As System.Windows.Forms.TextBox
    Friend WithEvents cmdExcecuteQuery As System.Windows.Forms.Button
    Friend WithEvents prgDSConfig As System.Windows.Forms.PropertyGrid
    Friend WithEvents dgResult As System.Windows.Forms.DataGridView
    Friend WithEvents txtAutoComp As System.Windows.Forms.TextBox
    Friend WithEvents cmdResetDatabinding As System.Windows.Forms.Button
    Friend WithEvents cmdSetConcatChar As System.Windows.Forms.Button
    Friend WithEvents cmbConChars As System.Windows.Forms.ComboBox
    Friend WithEvents txtConChar As System.Windows.Forms.TextBox
    Friend WithEvents chkConcat As System.Windows.Forms.CheckBox
    Friend WithEvents Label10 As System.Windows.Forms.Label
End Class
