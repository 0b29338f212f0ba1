<Global.Microsoft.VisualBasic.CompilerServices.DesignerGenerated()> _
Partial Class FTermin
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
        Dim resources As System.ComponentModel.ComponentResourceManager = New System.ComponentModel.ComponentResourceManager(GetType(FTermin))
        Me.txtBetreff = New System.Windows.Forms.TextBox()
        Me.Label1 = New System.Windows.Forms.Label()
        Me.Label2 = New System.Windows.Forms.Label()
        Me.txtOrt = New System.Windows.Forms.TextBox()
        Me.Label3 = New System.Windows.Forms.Label()
        Me.datTermin = New System.Windows.Forms.DateTimePicker()
        Me.Label4 = New System.Windows.Forms.Label()
        Me.cmdType = New System.Windows.Forms.ComboBox()
        Me.txtPriority = New System.Windows.Forms.TextBox()
        Me.Label5 = New System.Windows.Forms.Label()
        Me.scrPriority = New System.Windows.Forms.VScrollBar()
        Me.datErinnerung = New System.Windows.Forms.DateTimePicker()
        Me.Label6 = New System.Windows.Forms.Label()
        Me.txtKommentar = New System.Windows.Forms.TextBox()
        Me.Label7 = New System.Windows.Forms.Label()
        Me.cmdSave = New System.Windows.Forms.Button()
        Me.cmdCancel = New System.Windows.Forms.Button()
        Me.timeTermin = New System.Windows.Forms.DateTimePicker()
        Me.TimeErinnerung = New System.Windows.Forms.DateTimePicker()
        Me.SuspendLayout()
        '
        'txtBetreff
        '
        Me.txtBetreff.Location = New System.Drawing.Point(78, 16)
        Me.txtBetreff.Name = "txtBetreff"
        Me.txtBetreff.Size = New System.Drawing.Size(439, 20)
        Me.txtBetreff.TabIndex = 1
        '
        'Label1
        '
        Me.Label1.AutoSize = True
        Me.Label1.Location = New System.Drawing.Point(5, 15)
        Me.Label1.Name = "Label1"
        Me.Label1.Size = New System.Drawing.Size(41, 13)
        Me.Label1.TabIndex = 0
        Me.Label1.Text = "Betreff:"
        Me.Label1.TextAlign = System.Drawing.ContentAlignment.MiddleLeft
        '
        'Label2
        '
        Me.Label2.AutoSize = True
        Me.Label2.Location = New System.Drawing.Point(5, 41)
        Me.Label2.Name = "Label2"
        Me.Label2.Size = New System.Drawing.Size(24, 13)
        Me.Label2.TabIndex = 2
        Me.Label2.Text = "Ort:"
        Me.Label2.TextAlign = System.Drawing.ContentAlignment.MiddleLeft
        '
        'txtOrt
        '
        Me.txtOrt.Location = New System.Drawing.Point(78, 42)
        Me.txtOrt.Name = "txtOrt"
        Me.txtOrt.Size = New System.Drawing.Size(439, 20)
        Me.txtOrt.TabIndex = 3
        '
        'Label3
        '
        Me.Label3.AutoSize = True
        Me.Label3.Location = New System.Drawing.Point(5, 68)
        Me.Label3.Name = "Label3"
        Me.Label3.Size = New System.Drawing.Size(41, 13)
        Me.Label3.TabIndex = 4
        Me.Label3.Text = "Datum:"
        Me.Label3.TextAlign = System.Drawing.ContentAlignment.MiddleLeft
        '
        'datTermin
        '
        Me.datTermin.Location = New System.Drawing.Point(78, 68)
        Me.datTermin.MinDate = New Date(1800, 1, 1, 0, 0, 0, 0)
        Me.datTermin.Name = "datTermin"
        Me.datTermin.Size = New System.Drawing.Size(205, 20)
        Me.datTermin.TabIndex = 5
        '
        'Label4
        '
        Me.Label4.AutoSize = True
        Me.Label4.Location = New System.Drawing.Point(5, 108)
        Me.Label4.Name = "Label4"
        Me.Label4.Size = New System.Drawing.Size(28, 13)
        Me.Label4.TabIndex = 7
        Me.Label4.Text = "Typ:"
        Me.Label4.TextAlign = System.Drawing.ContentAlignment.MiddleLeft
        '
        'cmdType
        '
        Me.cmdType.FormattingEnabled = True
        Me.cmdType.Items.AddRange(New Object() {"Besprechung", "Anruf", "Abnahme", "Treffen", "Ablauf"})
        Me.cmdType.Location = New System.Drawing.Point(78, 107)
        Me.cmdType.Name = "cmdType"
        Me.cmdType.Size = New System.Drawing.Size(205, 21)
        Me.cmdType.TabIndex = 8
        '
        'txtPriority
        '
        Me.txtPriority.Anchor = CType((System.Windows.Forms.AnchorStyles.Top Or System.Windows.Forms.AnchorStyles.Right), System.Windows.Forms.AnchorStyles)
        Me.txtPriority.Location = New System.Drawing.Point(468, 108)
        Me.txtPriority.Name = "txtPriority"
        Me.txtPriority.Size = New System.Drawing.Size(44, 20)
        Me.txtPriority.TabIndex = 10
        Me.txtPriority.Text = "50"
        '
        'Label5
        '
        Me.Label5.Anchor = CType((System.Windows.Forms.AnchorStyles.Top Or System.Windows.Forms.AnchorStyles.Right), System.Windows.Forms.AnchorStyles)
        Me.Label5.Location = New System.Drawing.Point(416, 108)
        Me.Label5.Name = "Label5"
        Me.Label5.Size = New System.Drawing.Size(46, 20)
        Me.Label5.TabIndex = 9
        Me.Label5.Text = "Priorität"
        Me.Label5.TextAlign = System.Drawing.ContentAlignment.MiddleLeft
        '
        'scrPriority
        '
        Me.scrPriority.Anchor = CType((System.Windows.Forms.AnchorStyles.Top Or System.Windows.Forms.AnchorStyles.Right), System.Windows.Forms.AnchorStyles)
        Me.scrPriority.Location = New System.Drawing.Point(515, 107)
        Me.scrPriority.Maximum = 999
        Me.scrPriority.Name = "scrPriority"
        Me.scrPriority.Size = New System.Drawing.Size(17, 21)
        Me.scrPriority.TabIndex = 11
        Me.scrPriority.Value = 950
        '
        'datErinnerung
        '
        Me.datErinnerung.Location = New System.Drawing.Point(78, 134)
        Me.datErinnerung.MinDate = New Date(1800, 1, 1, 0, 0, 0, 0)
        Me.datErinnerung.Name = "datErinnerung"
        Me.datErinnerung.Size = New System.Drawing.Size(205, 20)
        Me.datErinnerung.TabIndex = 13
        '
        'Label6
        '
        Me.Label6.AutoSize = True
        Me.Label6.Location = New System.Drawing.Point(5, 134)
        Me.Label6.Name = "Label6"
        Me.Label6.Size = New System.Drawing.Size(61, 13)
        Me.Label6.TabIndex = 12
        Me.Label6.Text = "Erinnerung:"
        Me.Label6.TextAlign = System.Drawing.ContentAlignment.MiddleLeft
        '
        'txtKommentar
        '
        Me.txtKommentar.Anchor = CType((((System.Windows.Forms.AnchorStyles.Top Or System.Windows.Forms.AnchorStyles.Bottom) _
            Or System.Windows.Forms.AnchorStyles.Left) _
            Or System.Windows.Forms.AnchorStyles.Right), System.Windows.Forms.AnchorStyles)
        Me.txtKommentar.Location = New System.Drawing.Point(78, 160)
        Me.txtKommentar.Multiline = True
        Me.txtKommentar.Name = "txtKommentar"
        Me.txtKommentar.Size = New System.Drawing.Size(454, 214)
        Me.txtKommentar.TabIndex = 16
        '
        'Label7
        '
        Me.Label7.AutoSize = True
        Me.Label7.Location = New System.Drawing.Point(5, 160)
        Me.Label7.Name = "Label7"
        Me.Label7.Size = New System.Drawing.Size(63, 13)
        Me.Label7.TabIndex = 15
        Me.Label7.Text = "Kommentar:"
        Me.Label7.TextAlign = System.Drawing.ContentAlignment.MiddleLeft
        '
        'cmdSave
        '
        Me.cmdSave.Anchor = CType((System.Windows.Forms.AnchorStyles.Bottom Or System.Windows.Forms.AnchorStyles.Right), System.Windows.Forms.AnchorStyles)
        Me.cmdSave.Location = New System.Drawing.Point(393, 380)
        Me.cmdSave.Name = "cmdSave"
        Me.cmdSave.Size = New System.Drawing.Size(139, 24)
        Me.cmdSave.TabIndex = 17
        Me.cmdSave.Text = "Speichern und Schließen"
        Me.cmdSave.UseVisualStyleBackColor = True
        '
        'cmdCancel
        '
        Me.cmdCancel.Anchor = CType((System.Windows.Forms.AnchorStyles.Bottom Or System.Windows.Forms.AnchorStyles.Right), System.Windows.Forms.AnchorStyles)
        Me.cmdCancel.Location = New System.Drawing.Point(320, 380)
        Me.cmdCancel.Name = "cmdCancel"
        Me.cmdCancel.Size = New System.Drawing.Size(67, 24)
        Me.cmdCancel.TabIndex = 18
        Me.cmdCancel.Text = "Verwerfen"
        Me.cmdCancel.UseVisualStyleBackColor = True
        '
        'timeTermin
        '
        Me.timeTermin.Format = System.Windows.Forms.DateTimePickerFormat.Time
        Me.timeTermin.Location = New System.Drawing.Point(292, 68)
        Me.timeTermin.MinDate = New Date(1800, 1, 1, 0, 0, 0, 0)
        Me.timeTermin.Name = "timeTermin"
        Me.timeTermin.ShowUpDown = True
        Me.timeTermin.Size = New System.Drawing.Size(68, 20)
        Me.timeTermin.TabIndex = 6
        '
        'TimeErinnerung
        '
        Me.TimeErinnerung.Format = System.Windows.Forms.DateTimePickerFormat.Time
        Me.TimeErinnerung.Location = New System.Drawing.Point(292, 134)
        Me.TimeErinnerung.MinDate = New Date(1800, 1, 1, 0, 0, 0, 0)
        Me.TimeErinnerung.Name = "TimeErinnerung"
        Me.TimeErinnerung.ShowUpDown = True
        Me.TimeErinnerung.Size = New System.Drawing.Size(68, 20)
        Me.TimeErinnerung.TabIndex = 14
        '
        'FTermin
        '
        Me.AutoScaleDimensions = New System.Drawing.SizeF(6.0!, 13.0!)
        Me.AutoScaleMode = System.Windows.Forms.AutoScaleMode.Font
        Me.BackColor = System.Drawing.Color.FromArgb(CType(CType(225, Byte), Integer), CType(CType(255, Byte), Integer), CType(CType(253, Byte), Integer))
        Me.ClientSize = New System.Drawing.Size(541, 410)
        Me.Controls.Add(Me.TimeErinnerung)
        Me.Controls.Add(Me.timeTermin)
        Me.Controls.Add(Me.cmdCancel)
        Me.Controls.Add(Me.cmdSave)
        Me.Controls.Add(Me.Label7)
        Me.Controls.Add(Me.txtKommentar)
        Me.Controls.Add(Me.datErinnerung)
        Me.Controls.Add(Me.Label6)
        Me.Controls.Add(Me.scrPriority)
        Me.Controls.Add(Me.Label5)
        Me.Controls.Add(Me.txtPriority)
        Me.Controls.Add(Me.cmdType)
        Me.Controls.Add(Me.Label4)
        Me.Controls.Add(Me.datTermin)
        Me.Controls.Add(Me.Label3)
        Me.Controls.Add(Me.Label2)
        Me.Controls.Add(Me.txtOrt)
        Me.Controls.Add(Me.Label1)
        Me.Controls.Add(Me.txtBetreff)
        Me.Icon = CType(resources.GetObject("$this.Icon"), System.Drawing.Icon)
        Me.MinimumSize = New System.Drawing.Size(549, 444)
        Me.Name = "FTermin"
        Me.Text = "Termin anlegen/bearbeiten"
        Me.ResumeLayout(False)
        Me.PerformLayout()

    End Sub
    Friend WithEvents txtBetreff As System.Windows.Forms.TextBox
    Friend WithEvents Label1 As System.Windows.Forms.Label
    Friend WithEvents Label2 As System.Windows.Forms.Label
    Friend WithEvents txtOrt As System.Windows.Forms.TextBox
    Friend WithEvents Label3 As System.Windows.Forms.Label
    Friend WithEvents datTermin As System.Windows.Forms.DateTimePicker
    Friend WithEvents Label4 As System.Windows.Forms.Label
    Friend WithEvents cmdType As System.Windows.Forms.ComboBox
    Friend WithEvents txtPriority As System.Windows.Forms.TextBox
    Friend WithEvents Label5 As System.Windows.Forms.Label
    Friend WithEvents scrPriority As System.Windows.Forms.VScrollBar
    Friend WithEvents datErinnerung As System.Windows.Forms.DateTimePicker
    Friend WithEvents Label6 As System.Windows.Forms.Label
    Friend WithEvents txtKommentar As System.Windows.Forms.TextBox
    Friend WithEvents Label7 As System.Windows.Forms.Label
    Friend WithEvents cmdSave As System.Windows.Forms.Button
    Friend WithEvents cmdCancel As System.Windows.Forms.Button
    Friend WithEvents timeTermin As System.Windows.Forms.DateTimePicker
    Friend WithEvents TimeErinnerung As System.Windows.Forms.DateTimePicker
End Class
