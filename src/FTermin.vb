''' <summary>
''' Edits an existing appointment or creates a new one in a dialog. The caller passes the collection
''' of existing entries to the constructor and may set Termin before showing the form. Load copies
''' that object's fields into the controls, and Save checks the subject, then writes the controls
''' back into the object and closes with OK. The priority text box and scroll bar stay in step
''' through their handlers, with the bar holding Maximum minus the priority.
''' </summary>
Public Class FTermin

    Public Property Termin() As TORTERIOTermin
        Get
            Return pTermin
        End Get
        Set(ByVal value As TORTERIOTermin)
            pTermin = value
        End Set
    End Property

    Private Sub txtPriority_KeyDown(ByVal sender As Object, ByVal e As System.Windows.Forms.KeyEventArgs) Handles txtPriority.KeyDown

        ' Compares the key code as a character, so the top-row digit keys pass; so do the keypad
        ' digits and the editing keys. Every other key is suppressed.
        If Not "0123456789".Contains(Chr(e.KeyCode)) AndAlso Not (e.KeyCode >= Keys.NumPad0 AndAlso e.KeyCode <= Keys.NumPad9) _
            AndAlso Not {Keys.Back, Keys.Delete, Keys.Tab, Keys.ShiftKey, Keys.Left, Keys.Right, Keys.Home, Keys.End}.Contains(e.KeyCode) Then
            e.SuppressKeyPress = True
            MsgBox("Bitte nur Zahlenwerte(0-9) eingeben!", MsgBoxStyle.OkOnly, "Falsche Eingabe")
        End If

    End Sub

    Private Sub txtPriority_TextChanged(ByVal sender As Object, ByVal e As System.EventArgs) Handles txtPriority.TextChanged

        ' Val reads text that is empty or not a number as 0. With a Maximum of 999, the text "250"
        ' puts the bar at 749.
        If Val(txtPriority.Text) <= 999 Then
            scrPriority.Value = CInt(scrPriority.Maximum - Val(txtPriority.Text))
        Else
            scrPriority.Value = 999
            txtPriority.Text = "999"
            MsgBox("Bitte nur Werte zwischen 0 und 999 eingeben!", MsgBoxStyle.OkOnly, "Wert zu groß")
        End If

    End Sub

    Private Sub scrPriority_Scroll(ByVal sender As Object, ByVal e As System.Windows.Forms.ScrollEventArgs) Handles scrPriority.Scroll
        ' Str puts a leading space before non-negative numbers. Val ignores that space when
        ' TextChanged fires in response.
        txtPriority.Text = Str(scrPriority.Maximum - scrPriority.Value)
    End Sub

    Private Sub FTermin_Load(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles MyBase.Load
        If Not pTermin Is Nothing Then
            txtBetreff.Text = pTermin.Name
            txtKommentar.Text = pTermin.Bemerkung
            txtOrt.Text = pTermin.Ort
            txtPriority.Text = CStr(pTermin.Priority)
            ' The bar is inverted the same way as in the TextChanged and Scroll handlers.
            scrPriority.Value = scrPriority.Maximum - pTermin.Priority
            cmdType.Text = pTermin.Type

            If Not pTermin.Erinnerungsdatum Is Nothing Then
                datErinnerung.Value = TORTERIOTermin.TORTERIODate2VBDate(pTermin.Erinnerungsdatum)
                TimeErinnerung.Value = TORTERIOTermin.TORTERIODate2VBDate(pTermin.Erinnerungsdatum)
            End If

            If Not pTermin.Datum Is Nothing Then
                datTermin.Value = TORTERIOTermin.TORTERIODate2VBDate(pTermin.Datum)
                timeTermin.Value = TORTERIOTermin.TORTERIODate2VBDate(pTermin.Datum)
            End If

        End If

        ' When there is no stored reminder, both reminder pickers start at the current time, so
        ' saving writes that time.
        If pTermin Is Nothing OrElse pTermin.Erinnerungsdatum Is Nothing Then
            datErinnerung.Value = Now
            TimeErinnerung.Value = Now
        End If

    End Sub

    Private Sub cmdSave_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles cmdSave.Click
        If txtBetreff.Text Is Nothing OrElse txtBetreff.Text.Length = 0 Then
            MsgBox("Kein Betreff angegeben. Um den Termin speichern zu können, müssen Sie einen Betreff angeben!", MsgBoxStyle.Exclamation, "Kein Betreff angegeben")
        ElseIf (pTermin Is Nothing OrElse txtBetreff.Text <> pTermin.Name) AndAlso Not pTermine Is Nothing AndAlso pTermine.Contains(txtBetreff.Text) Then
            MsgBox("Dieser Betreff ist bereits vorhanden! Bitte ändern Sie den Betreff!", MsgBoxStyle.Exclamation, "Betreff bereits vorhanden...")
        Else
            If pTermin Is Nothing Then pTermin = New TORTERIOTermin(txtBetreff.Text) ' a new entry
            pTermin.Name = txtBetreff.Text
            pTermin.Ort = txtOrt.Text
            pTermin.Priority = CInt(Val(txtPriority.Text))
            pTermin.Bemerkung = txtKommentar.Text
            ' The date from one picker and the time from the other are joined into one 14-digit
            ' string in the form yyyyMMddHHmmss.
            pTermin.Datum = Format(datTermin.Value, "yyyyMMdd") & Format(timeTermin.Value, "HHmmss")
            pTermin.Erinnerungsdatum = Format(datErinnerung.Value, "yyyyMMdd") & Format(TimeErinnerung.Value, "HHmmss")
            pTermin.Type = cmdType.Text
            Me.DialogResult = Windows.Forms.DialogResult.OK
            Me.Close()
        End If

    End Sub

    Private Sub cmdCancel_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles cmdCancel.Click
        ' Hiding leaves pTermin untouched, so a cancelled edit changes nothing.
        Me.DialogResult = Windows.Forms.DialogResult.Cancel
        Me.Hide()
    End Sub

    ''' <summary>
    ''' Termine is used only for the duplicate-subject check. If it is Nothing, the check is
    ''' skipped.
    ''' </summary>
    Public Sub New(ByVal Termine As Collection)

        MyBase.New()

        ' This call is required by the designer.
        InitializeComponent()

        ' Add any initialization after the InitializeComponent() call
        pTermine = Termine
    End Sub

    ''' <summary>
    ''' While this is Nothing, saving creates a new entry. Setting Termin before the form loads
    ''' turns the dialog into an edit.
    ''' </summary>
    Private pTermin As TORTERIOTermin = Nothing
    Private pTermine As Collection

End Class
