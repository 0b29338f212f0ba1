Imports TORTERIO.XMLStructure.XMLDocument

''' <summary>
''' Each test opens a library form through a constructor or ShowDialog and answers it from a handler
''' that receives the shown form. Assertions run only after the form has closed, so anything a
''' handler captures is stored in locals declared before the call.
''' </summary>
Public Class AppointmentTests
    <Fact> Public Sub NewAppointmentKeepsWhatTheDialogSaves()
        ' whenD carries seconds (30). The round-trip assertions at the end therefore require the
        ' stored date and time to come back exactly, seconds included.
        Dim whenD As New Date(2024, 3, 5, 14, 5, 30), remind As New Date(2024, 3, 4, 9, 15, 0)
        Dim box As Form = Nothing
        Dim t As TORTERIOTermin = Nothing
        ' Constructing a TORTERIOTermin with a collection shows its dialog. The second lambda
        ' fills that form while it is open, and t is assigned only once the constructor returns
        ' after the dialog closes.
        WithDialogs(Sub() t = New TORTERIOTermin(New Collection),
                    Sub(f)
                        ' Saving without a subject is refused with a message.
                        WithDialogs(Sub() Find(Of Button)(f, "cmdSave").PerformClick(), Sub(m)
                                                                                          ' The refusal box is kept so its text can be
                                                                                          ' checked, and it is disposed only after the outer
                                                                                          ' dialog has closed.
                                                                                          box = m
                                                                                          Accept(m)
                                                                                      End Sub)
                        Find(Of TextBox)(f, "txtBetreff").Text = "Abnahme Halle"
                        Find(Of TextBox)(f, "txtOrt").Text = "Halle 3"
                        Find(Of TextBox)(f, "txtPriority").Text = "70"
                        Find(Of TextBox)(f, "txtKommentar").Text = "mit Plan"
                        Find(Of ComboBox)(f, "cmdType").Text = "Abnahme"
                        Find(Of DateTimePicker)(f, "datTermin").Value = whenD
                        Find(Of DateTimePicker)(f, "timeTermin").Value = whenD
                        Find(Of DateTimePicker)(f, "datErinnerung").Value = remind
                        Find(Of DateTimePicker)(f, "TimeErinnerung").Value = remind
                        ' This second click has a subject, so it saves and closes the dialog,
                        ' which lets the constructor return.
                        Find(Of Button)(f, "cmdSave").PerformClick()
                    End Sub)
        Assert.Equal("Kein Betreff angegeben", box.Text)
        ' Under Mono a message box left to its finalizer while owned by a dialog crashes the finalizer thread.
        box.Dispose()
        Assert.Equal(DialogResult.OK, t.CreateDialogResult)
        Assert.Equal({"Abnahme Halle", "Halle 3", "Abnahme", "mit Plan"}, {t.Name, t.Ort, t.Type, t.Bemerkung})
        Assert.Equal(70, t.Priority)
        ' Datum is stored in a form that TORTERIODate2VBDate turns back into whenD. The date from
        ' datTermin and the time from timeTermin must therefore both have been taken.
        Assert.Equal(whenD, TORTERIOTermin.TORTERIODate2VBDate(t.Datum))
        Assert.Equal(remind, TORTERIOTermin.TORTERIODate2VBDate(t.Erinnerungsdatum))
        ' A string with only date and hour does not convert to a partial date. It yields
        ' Date.MinValue.
        Assert.Equal(Date.MinValue, TORTERIOTermin.TORTERIODate2VBDate("2024030514"))
    End Sub

    <Fact> Public Sub DuplicateSubjectIsRefusedForANewAppointmentOnly()
        Dim old As New TORTERIOTermin("Wartung Heizung"), termine As New Collection, box As Form = Nothing
        ' The existing appointment is added under its name as key, so its subject is already
        ' present when the new dialog opens.
        termine.Add(old, old.Name)
        Dim t As TORTERIOTermin = Nothing
        WithDialogs(Sub() t = New TORTERIOTermin(termine),
                    Sub(f)
                        Find(Of TextBox)(f, "txtBetreff").Text = "Wartung Heizung"
                        ' Saving with a taken subject shows a message and leaves the dialog open,
                        ' which is why a Cancel click follows to close it.
                        WithDialogs(Sub() Find(Of Button)(f, "cmdSave").PerformClick(), Sub(m)
                                                                                          box = m
                                                                                          Accept(m)
                                                                                      End Sub)
                        Find(Of Button)(f, "cmdCancel").PerformClick()
                    End Sub)
        ' The ?. operator makes a missing message fail this assertion instead of throwing a
        ' NullReferenceException.
        Assert.Equal("Betreff bereits vorhanden...", box?.Text)
        box.Dispose()
        Assert.Equal(DialogResult.Cancel, t.CreateDialogResult)
        ' Editing an appointment and keeping its subject saves.
        Using edit As New FTermin(termine) With {.Termin = old}
            WithDialogs(Sub() edit.ShowDialog(), Sub(f)
                                                     Find(Of TextBox)(f, "txtOrt").Text = "Keller"
                                                     Find(Of Button)(f, "cmdSave").PerformClick()
                                                 End Sub)
        End Using
        Assert.Equal({"Wartung Heizung", "Keller"}, {old.Name, old.Ort})
        ' The dialog opened without an appointment saves a new one.
        Using fresh As New FTermin(termine)
            WithDialogs(Sub() fresh.ShowDialog(), Sub(f)
                                                      Find(Of TextBox)(f, "txtBetreff").Text = "Begehung"
                                                      Find(Of Button)(f, "cmdSave").PerformClick()
                                                  End Sub)
            Assert.Equal("Begehung", fresh.Termin?.Name)
        End Using
    End Sub

    <Fact> Public Sub PriorityBoxTakesEditingKeysAndAnEmptyPriorityIsZero()
        Dim said As New List(Of String), suppressed As New List(Of Keys), t As TORTERIOTermin = Nothing
        WithDialogs(Sub() t = New TORTERIOTermin(New Collection),
                    Sub(f)
                        Dim box = Find(Of TextBox)(f, "txtPriority")
                        ' The keys are two editing keys, Tab, a modifier, both kinds of digit key
                        ' and one letter. The assertions expect only the letter to be suppressed
                        ' and to raise a message.
                        For Each k As Keys In {Keys.Back, Keys.Delete, Keys.Tab, Keys.ShiftKey, Keys.NumPad5, Keys.D5, Keys.A}
                            Dim e As New KeyEventArgs(k)
                            ' Each key is raised inside its own WithDialogs call, so a message box
                            ' shown for a refused key is recorded in said and answered instead of
                            ' blocking the test.
                            WithDialogs(Sub() Raise(box, "OnKeyDown", e), Noted(said))
                            If e.SuppressKeyPress Then suppressed.Add(k)
                        Next
                        ' An empty priority must not stop saving; the assertion below expects it
                        ' stored as 0.
                        box.Text = ""
                        Find(Of TextBox)(f, "txtBetreff").Text = "Ohne Prioritaet"
                        Find(Of Button)(f, "cmdSave").PerformClick()
                    End Sub)
        Assert.Equal({Keys.A}, suppressed.ToArray())
        Assert.Equal({"Falsche Eingabe"}, said)
        Assert.Equal(DialogResult.OK, t.CreateDialogResult)
        Assert.Equal(0, t.Priority)
    End Sub

    <Fact> Public Sub CancelledAppointmentKeepsNothing()
        Dim t As TORTERIOTermin = Nothing, dlg As Form = Nothing
        WithDialogs(Sub() t = New TORTERIOTermin(New Collection),
                    Sub(f)
                        ' The form is kept so that its disposal can be checked after the
                        ' constructor has returned.
                        dlg = f
                        Find(Of TextBox)(f, "txtBetreff").Text = "Verworfen"
                        Find(Of Button)(f, "cmdCancel").PerformClick()
                    End Sub)
        ' The dialog is disposed: left to its finalizer at exit, Mono's Form.Dispose can kill the process.
        Assert.True(dlg.IsDisposed)
        Assert.Equal(DialogResult.Cancel, t.CreateDialogResult)
        ' Name and Datum stay Nothing, so cancelling copies none of the entered values into the
        ' appointment.
        Assert.Null(t.Name)
        Assert.Null(t.Datum)
    End Sub

    <Fact> Public Sub ChangeStampsUseThe24HourClock()
        ' Stamps are compared by their first ten characters, year to hour. Taking the hour before
        ' and after the work keeps the test valid across an hour change. At 14:05 the prefix ends
        ' in "14"; a 12-hour stamp would end in "02" and match neither.
        Dim before As String = Now.ToString("yyyyMMddHH")
        Dim theme As New TORTERIOTheme("T")
        ' These are one object of each IObjectSyncInfo kind used here. The theme is also stamped
        ' by the field editor below.
        Dim objs As IObjectSyncInfo() = {New TORTERIOTermin("x"), New TORTERIOFileLink, New TORTERIOGraphNode, theme, New XMLProject("P")}
        For Each o As IObjectSyncInfo In objs
            o.SetAEInfo()
        Next
        ' The editor is shown before its button is clicked. The new field's CreateTime column
        ' carries the stamp checked below.
        Using fe As New FFieldEditor
            fe.SetTORTERIOTheme(theme)
            fe.Show()
            Find(Of TextBox)(fe, "txtFieldName").Text = "Neu"
            Find(Of Button)(fe, "cmdNewField").PerformClick()
        End Using
        Dim stamps As New List(Of String) From {CStr(theme.GetField("Neu")(TORTERIOTheme.ThemeFieldCols.CreateTime))}
        For Each o As IObjectSyncInfo In objs
            stamps.AddRange({o.CreateDateTime, o.AEDateTime})
        Next
        Dim after As String = Now.ToString("yyyyMMddHH")
        For Each s As String In stamps
            Assert.Contains(s.Substring(0, 10), {before, after})
        Next
    End Sub

    ''' <summary>
    ''' Builds a Collection of appointments that have only a name, added without keys.
    ''' </summary>
    Private Shared Function Col(ParamArray names() As String) As Collection
        Col = New Collection
        For Each n As String In names
            Col.Add(New TORTERIOTermin(n))
        Next
    End Function

    ''' <summary>
    ''' Names are sorted so the assertions do not depend on the order in which GetTermine returns
    ''' appointments.
    ''' </summary>
    Private Shared Function Names(termine As ArrayList) As String()
        Return termine.Cast(Of TORTERIOTermin).Select(Function(t) t.Name).OrderBy(Function(n) n).ToArray()
    End Function

    <Fact> Public Sub GetTermineCollectsFromNodesAndFileLinks()
        Dim main As XMLDoc = NewProject()
        Dim r1 As TORTERIOGraphNode = AddNode(main, "R1", "Raum", "TORTERIO", {"Nr=1", "Art=a"})
        r1.Termine = Col("Begehung")
        Dim link As TORTERIOFileLink = NewLink("docs/R1.pdf")
        link.Termine = Col("Pruefung", "Reinigung")
        r1.AddFileLink(link)
        Dim r2 As TORTERIOGraphNode = AddNode(main, "R2", "Raum", "TORTERIO", {"Nr=2", "Art=b"})
        r2.Termine = Col("Wartung")
        ' Only R2 is selected, so the Selected scope is expected to yield only its appointment.
        r2.GElement.Selected = True
        ' This text element has no node behind it; collecting must pass over it without failing.
        main.GraphDoc.AddText("T1", New TORTERIOGeometrics.TORTERIOPoint(0, 0), "Notiz") ' an annotation, without a node
        main.Save(True)
        Dim haus As XMLDoc = NewDrawing("sub/Haus")
        AddNode(haus, "H1", "Raum", "TORTERIO", {"Nr=3", "Art=c"}).Termine = Col("Abnahme")
        ' Haus is saved to disk, and only the AllObjects scope is expected to include its
        ' appointment.
        haus.Save(True)

        ' The current drawing yields each node's own appointments plus those of its file links:
        ' Begehung from R1, Pruefung and Reinigung from R1's link, and Wartung from R2.
        Assert.Equal({"Begehung", "Pruefung", "Reinigung", "Wartung"}, Names(XMLDoc.GetTermine(XMLReport.ReportObjects.CurrentXMLDoc)))
        Assert.Equal({"Wartung"}, Names(XMLDoc.GetTermine(XMLReport.ReportObjects.Selected)))
        Assert.Equal({"Abnahme", "Begehung", "Pruefung", "Reinigung", "Wartung"}, Names(XMLDoc.GetTermine(XMLReport.ReportObjects.AllObjects)))
    End Sub
End Class
