<Global.Microsoft.VisualBasic.CompilerServices.DesignerGenerated()> _
Partial Class FDataSourceWiz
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
        Dim resources As System.ComponentModel.ComponentResourceManager = New System.ComponentModel.ComponentResourceManager(GetType(FDataSourceWiz))
        Me.txtMDBPath = New System.Windows.Forms.TextBox()
        Me.cmdMDBPath = New System.Windows.Forms.Button()
        Me.txtUser = New System.Windows.Forms.TextBox()
        Me.lblUser = New System.Windows.Forms.Label()
        Me.lblPassWD = New System.Windows.Forms.Label()
        Me.txtPassWd = New System.Windows.Forms.TextBox()
        Me.cmdOK = New System.Windows.Forms.Button()
        Me.cmdCancel = New System.Windows.Forms.Button()
        Me.lblCaption = New System.Windows.Forms.Label()
        Me.cmdTestConn = New System.Windows.Forms.Button()
        Me.lblConnName = New System.Windows.Forms.Label()
        Me.txtConnName = New System.Windows.Forms.TextBox()
        Me.dlgAccess = New System.Windows.Forms.OpenFileDialog()
        Me.cmbDataSourceType = New System.Windows.Forms.ComboBox()
        Me.lblConnType = New System.Windows.Forms.Label()
        Me.lblMDBPath = New System.Windows.Forms.Label()
        Me.chkIntSec = New System.Windows.Forms.CheckBox()
        Me.txtDefDb = New System.Windows.Forms.TextBox()
        Me.lblDefDb = New System.Windows.Forms.Label()
        Me.cmdFailSaveServer = New System.Windows.Forms.Button()
        Me.SuspendLayout()
        '
        'txtMDBPath
        '
        Me.txtMDBPath.Location = New System.Drawing.Point(132, 89)
        Me.txtMDBPath.Name = "txtMDBPath"
        Me.txtMDBPath.Size = New System.Drawing.Size(305, 20)
        Me.txtMDBPath.TabIndex = 3
        '
        'cmdMDBPath
        '
        Me.cmdMDBPath.Font = New System.Drawing.Font("Microsoft Sans Serif", 8.25!, System.Drawing.FontStyle.Bold, System.Drawing.GraphicsUnit.Point, CType(0, Byte))
        Me.cmdMDBPath.Location = New System.Drawing.Point(443, 89)
        Me.cmdMDBPath.Name = "cmdMDBPath"
        Me.cmdMDBPath.Size = New System.Drawing.Size(24, 21)
        Me.cmdMDBPath.TabIndex = 4
        Me.cmdMDBPath.Text = "..."
        Me.cmdMDBPath.UseVisualStyleBackColor = True
        '
        'txtUser
        '
        Me.txtUser.Location = New System.Drawing.Point(132, 115)
        Me.txtUser.Name = "txtUser"
        Me.txtUser.Size = New System.Drawing.Size(162, 20)
        Me.txtUser.TabIndex = 6
        '
        'lblUser
        '
        Me.lblUser.AutoSize = True
        Me.lblUser.Font = New System.Drawing.Font("Microsoft Sans Serif", 8.25!, System.Drawing.FontStyle.Bold, System.Drawing.GraphicsUnit.Point, CType(0, Byte))
        Me.lblUser.Location = New System.Drawing.Point(12, 118)
        Me.lblUser.Name = "lblUser"
        Me.lblUser.Size = New System.Drawing.Size(61, 13)
        Me.lblUser.TabIndex = 3
        Me.lblUser.Text = "Benutzer:"
        '
        'lblPassWD
        '
        Me.lblPassWD.AutoSize = True
        Me.lblPassWD.Font = New System.Drawing.Font("Microsoft Sans Serif", 8.25!, System.Drawing.FontStyle.Bold, System.Drawing.GraphicsUnit.Point, CType(0, Byte))
        Me.lblPassWD.Location = New System.Drawing.Point(12, 144)
        Me.lblPassWD.Name = "lblPassWD"
        Me.lblPassWD.Size = New System.Drawing.Size(62, 13)
        Me.lblPassWD.TabIndex = 4
        Me.lblPassWD.Text = "Passwort:"
        '
        'txtPassWd
        '
        Me.txtPassWd.Location = New System.Drawing.Point(132, 141)
        Me.txtPassWd.Name = "txtPassWd"
        Me.txtPassWd.PasswordChar = Global.Microsoft.VisualBasic.ChrW(42)
        Me.txtPassWd.Size = New System.Drawing.Size(162, 20)
        Me.txtPassWd.TabIndex = 7
        '
        'cmdOK
        '
        Me.cmdOK.Location = New System.Drawing.Point(392, 180)
        Me.cmdOK.Name = "cmdOK"
        Me.cmdOK.Size = New System.Drawing.Size(75, 23)
        Me.cmdOK.TabIndex = 10
        Me.cmdOK.Text = "&OK"
        Me.cmdOK.UseVisualStyleBackColor = True
        '
        'cmdCancel
        '
        Me.cmdCancel.Location = New System.Drawing.Point(311, 180)
        Me.cmdCancel.Name = "cmdCancel"
        Me.cmdCancel.Size = New System.Drawing.Size(75, 23)
        Me.cmdCancel.TabIndex = 9
        Me.cmdCancel.Text = "&Abbrechen"
        Me.cmdCancel.UseVisualStyleBackColor = True
        '
        'lblCaption
        '
        Me.lblCaption.AutoSize = True
        Me.lblCaption.Font = New System.Drawing.Font("Microsoft Sans Serif", 9.75!, System.Drawing.FontStyle.Bold, System.Drawing.GraphicsUnit.Point, CType(0, Byte))
        Me.lblCaption.Location = New System.Drawing.Point(12, 9)
        Me.lblCaption.Name = "lblCaption"
        Me.lblCaption.Size = New System.Drawing.Size(204, 16)
        Me.lblCaption.TabIndex = 8
        Me.lblCaption.Text = "Neue Verbindung erstellen..."
        '
        'cmdTestConn
        '
        Me.cmdTestConn.Location = New System.Drawing.Point(13, 180)
        Me.cmdTestConn.Name = "cmdTestConn"
        Me.cmdTestConn.Size = New System.Drawing.Size(115, 23)
        Me.cmdTestConn.TabIndex = 8
        Me.cmdTestConn.Text = "&Verbindung testen"
        Me.cmdTestConn.UseVisualStyleBackColor = True
        '
        'lblConnName
        '
        Me.lblConnName.AutoSize = True
        Me.lblConnName.Font = New System.Drawing.Font("Microsoft Sans Serif", 8.25!, System.Drawing.FontStyle.Bold, System.Drawing.GraphicsUnit.Point, CType(0, Byte))
        Me.lblConnName.Location = New System.Drawing.Point(12, 66)
        Me.lblConnName.Name = "lblConnName"
        Me.lblConnName.Size = New System.Drawing.Size(111, 13)
        Me.lblConnName.TabIndex = 10
        Me.lblConnName.Text = "Verbindungsname:"
        '
        'txtConnName
        '
        Me.txtConnName.Location = New System.Drawing.Point(132, 63)
        Me.txtConnName.Name = "txtConnName"
        Me.txtConnName.Size = New System.Drawing.Size(162, 20)
        Me.txtConnName.TabIndex = 1
        '
        'dlgAccess
        '
        Me.dlgAccess.Filter = "Access Datenbank| *.mdb"
        '
        'cmbDataSourceType
        '
        Me.cmbDataSourceType.DropDownStyle = System.Windows.Forms.ComboBoxStyle.DropDownList
        Me.cmbDataSourceType.FormattingEnabled = True
        Me.cmbDataSourceType.Items.AddRange(New Object() {"Access Datenbank", "MS SQL Server"})
        Me.cmbDataSourceType.Location = New System.Drawing.Point(132, 36)
        Me.cmbDataSourceType.Name = "cmbDataSourceType"
        Me.cmbDataSourceType.Size = New System.Drawing.Size(162, 21)
        Me.cmbDataSourceType.TabIndex = 0
        '
        'lblConnType
        '
        Me.lblConnType.AutoSize = True
        Me.lblConnType.Font = New System.Drawing.Font("Microsoft Sans Serif", 8.25!, System.Drawing.FontStyle.Bold, System.Drawing.GraphicsUnit.Point, CType(0, Byte))
        Me.lblConnType.Location = New System.Drawing.Point(12, 39)
        Me.lblConnType.Name = "lblConnType"
        Me.lblConnType.Size = New System.Drawing.Size(98, 13)
        Me.lblConnType.TabIndex = 13
        Me.lblConnType.Text = "Verbindungstyp:"
        '
        'lblMDBPath
        '
        Me.lblMDBPath.AutoSize = True
        Me.lblMDBPath.Font = New System.Drawing.Font("Microsoft Sans Serif", 8.25!, System.Drawing.FontStyle.Bold, System.Drawing.GraphicsUnit.Point, CType(0, Byte))
        Me.lblMDBPath.Location = New System.Drawing.Point(12, 92)
        Me.lblMDBPath.Name = "lblMDBPath"
        Me.lblMDBPath.Size = New System.Drawing.Size(118, 13)
        Me.lblMDBPath.TabIndex = 14
        Me.lblMDBPath.Text = "Access Datenbank:"
        '
        'chkIntSec
        '
        Me.chkIntSec.AutoSize = True
        Me.chkIntSec.Location = New System.Drawing.Point(300, 117)
        Me.chkIntSec.Name = "chkIntSec"
        Me.chkIntSec.Size = New System.Drawing.Size(111, 17)
        Me.chkIntSec.TabIndex = 5
        Me.chkIntSec.Text = "Windowsbenutzer"
        Me.chkIntSec.UseVisualStyleBackColor = True
        Me.chkIntSec.Visible = False
        '
        'txtDefDb
        '
        Me.txtDefDb.Location = New System.Drawing.Point(311, 63)
        Me.txtDefDb.Name = "txtDefDb"
        Me.txtDefDb.Size = New System.Drawing.Size(126, 20)
        Me.txtDefDb.TabIndex = 2
        Me.txtDefDb.Visible = False
        '
        'lblDefDb
        '
        Me.lblDefDb.AutoSize = True
        Me.lblDefDb.Font = New System.Drawing.Font("Microsoft Sans Serif", 8.25!, System.Drawing.FontStyle.Bold, System.Drawing.GraphicsUnit.Point, CType(0, Byte))
        Me.lblDefDb.Location = New System.Drawing.Point(308, 47)
        Me.lblDefDb.Name = "lblDefDb"
        Me.lblDefDb.Size = New System.Drawing.Size(73, 13)
        Me.lblDefDb.TabIndex = 17
        Me.lblDefDb.Text = "Datenbank:"
        Me.lblDefDb.Visible = False
        '
        'cmdFailSaveServer
        '
        Me.cmdFailSaveServer.Location = New System.Drawing.Point(134, 180)
        Me.cmdFailSaveServer.Name = "cmdFailSaveServer"
        Me.cmdFailSaveServer.Size = New System.Drawing.Size(115, 23)
        Me.cmdFailSaveServer.TabIndex = 18
        Me.cmdFailSaveServer.Text = "FailSave Server..."
        Me.cmdFailSaveServer.UseVisualStyleBackColor = True
        '
        'FDataSourceWiz
        '
        Me.AutoScaleDimensions = New System.Drawing.SizeF(6.0!, 13.0!)
        Me.AutoScaleMode = System.Windows.Forms.AutoScaleMode.Font
        Me.BackColor = System.Drawing.Color.FromArgb(CType(CType(225, Byte), Integer), CType(CType(255, Byte), Integer), CType(CType(253, Byte), Integer))
        Me.ClientSize = New System.Drawing.Size(479, 208)
        Me.ControlBox = False
        Me.Controls.Add(Me.cmdFailSaveServer)
        Me.Controls.Add(Me.txtDefDb)
        Me.Controls.Add(Me.chkIntSec)
        Me.Controls.Add(Me.lblMDBPath)
        Me.Controls.Add(Me.lblConnType)
        Me.Controls.Add(Me.cmbDataSourceType)
        Me.Controls.Add(Me.txtConnName)
        Me.Controls.Add(Me.lblConnName)
        Me.Controls.Add(Me.cmdTestConn)
        Me.Controls.Add(Me.lblCaption)
        Me.Controls.Add(Me.cmdCancel)
        Me.Controls.Add(Me.cmdOK)
        Me.Controls.Add(Me.txtPassWd)
        Me.Controls.Add(Me.lblPassWD)
        Me.Controls.Add(Me.lblUser)
        Me.Controls.Add(Me.txtUser)
        Me.Controls.Add(Me.cmdMDBPath)
        Me.Controls.Add(Me.txtMDBPath)
        Me.Controls.Add(Me.lblDefDb)
        Me.Icon = CType(resources.GetObject("$this.Icon"), System.Drawing.Icon)
        Me.MaximizeBox = False
        Me.MinimizeBox = False
        Me.Name = "FDataSourceWiz"
        Me.StartPosition = System.Windows.Forms.FormStartPosition.CenterParent
        Me.Text = "Verbindungen..."
        Me.ResumeLayout(False)
        Me.PerformLayout()

    End Sub
    Friend WithEvents txtMDBPath As System.Windows.Forms.TextBox
    Friend WithEvents cmdMDBPath As System.Windows.Forms.Button
    Friend WithEvents txtUser As System.Windows.Forms.TextBox
    Friend WithEvents lblUser As System.Windows.Forms.Label
    Friend WithEvents lblPassWD As System.Windows.Forms.Label
    Friend WithEvents txtPassWd As System.Windows.Forms.TextBox
    Friend WithEvents cmdOK As System.Windows.Forms.Button
    Friend WithEvents cmdCancel As System.Windows.Forms.Button
    Friend WithEvents lblCaption As System.Windows.Forms.Label
    Friend WithEvents cmdTestConn As System.Windows.Forms.Button
    Friend WithEvents lblConnName As System.Windows.Forms.Label
    Friend WithEvents txtConnName As System.Windows.Forms.TextBox
    Friend WithEvents dlgAccess As System.Windows.Forms.OpenFileDialog
    Friend WithEvents cmbDataSourceType As System.Windows.Forms.ComboBox
    Friend WithEvents lblConnType As System.Windows.Forms.Label
    Friend WithEvents lblMDBPath As System.Windows.Forms.Label
    Friend WithEvents chkIntSec As System.Windows.Forms.CheckBox
    Friend WithEvents txtDefDb As System.Windows.Forms.TextBox
    Friend WithEvents lblDefDb As System.Windows.Forms.Label
    Friend WithEvents cmdFailSaveServer As System.Windows.Forms.Button
End Class
