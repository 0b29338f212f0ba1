Imports System.Drawing
Imports System.IO
Imports TORTERIO.XMLStructure.XMLDocument

''' <summary>The library's dialogs, opened from a PropertyGrid as the host program shows them.</summary>
Public Class DialogTests
    ''' <summary>
    ''' Starting from the single field Bezeichnung, the session adds three typed fields, renames
    ''' one, deletes one, moves two, exports, and reads the change list before clearing it. The
    ''' asserts then check the field table, the data table, the recorded changes and the CSV.
    ''' </summary>
    <Fact> Public Sub FieldEditorAddsRenamesDeletesMovesAndExports()
        Dim theme As TORTERIOTheme = NewTheme(UseDoc(), "Raeume", "Bezeichnung")
        ' A GUID file name in the temp folder keeps runs apart; the file is deleted when the test
        ' ends.
        Dim csv As String = Path.Combine(Path.GetTempPath(), Guid.NewGuid.ToString("N") & ".csv")
        ' Both values are captured inside the dialog callback and asserted only after Edit
        ' returns; the -1 start fails the final count check if the callback never gets that far.
        Dim changes As String() = Nothing
        Dim shown As Integer = -1
        Edit(theme, "Felder", Sub(f)
                                  Dim dg = Find(Of DataGridView)(f, "dgFields")
                                  ' The change-list window is opened before any edit, so it is
                                  ' still among Application.OpenForms when it is read later.
                                  Find(Of Button)(f, "cmdShowAEList").PerformClick()
                                  ' A click on the data source column's header opens nothing (handed to the handler as .NET's grid does; Mono's reads the cell first).
                                  f.GetType().GetMethod("dgFields_CellMouseClick", Reflection.BindingFlags.NonPublic Or Reflection.BindingFlags.Instance).Invoke(f, {dg, New DataGridViewCellMouseEventArgs(dg.Columns(TORTERIOTheme.ThemeFieldCols.DataSource).Index, -1, 1, 1, New MouseEventArgs(MouseButtons.Left, 1, 1, 1, 0))})
                                  ' Each pass adds one field, giving rows Bezeichnung, ZahlFeld,
                                  ' KommazahlFeld, ZeichenfolgeFeld.
                                  For Each t As String In {"Zahl", "Kommazahl", "Zeichenfolge"}
                                      Find(Of ComboBox)(f, "cmbFieldType").SelectedItem = t
                                      Find(Of TextBox)(f, "txtFieldName").Text = t & "Feld"
                                      Find(Of Button)(f, "cmdNewField").PerformClick()
                                  Next
                                  ' Row 2 is KommazahlFeld, so Breite keeps the Kommazahl type.
                                  EditCell(dg, 2, "FieldName", "Breite")
                                  dg.CurrentCell = dg.Rows(0).Cells("FieldName")
                                  ' Deleting row 0 (Bezeichnung) brings up a confirmation, which
                                  ' Accept answers; the rows become ZahlFeld, Breite,
                                  ' ZeichenfolgeFeld.
                                  WithDialogs(Sub() Find(Of Button)(f, "cmdDelete").PerformClick(), AddressOf Accept)
                                  dg.CurrentCell = dg.Rows(2).Cells("FieldName")
                                  ' Row 2 moves up: ZahlFeld, ZeichenfolgeFeld, Breite.
                                  Find(Of Button)(f, "cmdUp").PerformClick()
                                  dg.CurrentCell = dg.Rows(0).Cells("FieldName")
                                  ' Row 0 moves down: ZeichenfolgeFeld, ZahlFeld, Breite, the
                                  ' order the asserts expect.
                                  Find(Of Button)(f, "cmdDown").PerformClick()
                                  ' The export opens a save dialog, and SaveAs answers it with the
                                  ' temp path.
                                  WithDialogs(Sub() Find(Of Button)(f, "cmdExportFields").PerformClick(), Sub(d) SaveAs(d, csv))
                                  Dim ae = Application.OpenForms.OfType(Of FAEList).Last()
                                  ' Each entry becomes its text and first two subitems joined by
                                  ' spaces, e.g. "Hinzugefügt 2 ZahlFeld".
                                  changes = Find(Of ListView)(ae, "lstAEList").Items.Cast(Of ListViewItem).Select(Function(i) i.Text & " " & i.SubItems(1).Text & " " & i.SubItems(2).Text).ToArray()
                                  ' Clearing asks for confirmation; once accepted, the count read
                                  ' next must be 0.
                                  WithDialogs(Sub() Find(Of Button)(ae, "cmdClear").PerformClick(), AddressOf Accept)
                                  shown = Find(Of ListView)(ae, "lstAEList").Items.Count
                                  ' OK commits the edits; every assert below depends on it.
                                  Find(Of Button)(f, "cmdOK").PerformClick()
                              End Sub)
        Assert.Equal({"ZeichenfolgeFeld", "ZahlFeld", "Breite"}, theme.FieldTable.Rows.Cast(Of DataRow).Select(Function(r) r("FieldName").ToString))
        Assert.Equal({"Zeichenfolge", "Zahl", "Kommazahl"}, theme.FieldTable.Rows.Cast(Of DataRow).Select(Function(r) r("FieldTypeInt").ToString))
        Assert.Equal({"ZeichenfolgeFeld", "ZahlFeld", "Breite"}, theme.ThemeDataTable.Columns.Cast(Of DataColumn).Select(Function(c) c.ColumnName))
        ' The column renamed to Breite keeps the Double type that Kommazahl gives it.
        Assert.Equal(GetType(Double), theme.ThemeDataTable.Columns("Breite").DataType)
        ' Only adds, the rename and the delete are recorded; the two moves and the export leave no
        ' entry.
        Assert.Equal({"Hinzugefügt 1 Bezeichnung", "Hinzugefügt 2 ZahlFeld", "Hinzugefügt 3 KommazahlFeld", "Hinzugefügt 4 ZeichenfolgeFeld", "Umbenannt 3 KommazahlFeld", "Gelöscht keiner Bezeichnung"}, changes)
        Assert.Equal(0, shown)
        Dim lines As String() = File.ReadAllLines(csv)
        ' One header line plus one line per field: 1 + 3 = 4.
        Assert.Equal(4, lines.Length)
        Assert.StartsWith("Feldname;Feldtyp;", lines(0))
        Assert.StartsWith("ZahlFeld;Zahl;;", lines(2))
        File.Delete(csv)
    End Sub

    <Fact> Public Sub FieldEditorRefusesTakenOrEmptyNamesAndCancelRevertsFieldsAndChanges()
        Dim theme As TORTERIOTheme = NewTheme(UseDoc(), "Raeume", "Bezeichnung", "Breite")
        ' The change list is snapshotted so the test can show that Cancel also discards the
        ' entries the session adds.
        Dim changes As Object() = theme.AEList.ToArray
        Dim said As New List(Of String)
        Edit(theme, "Felder", Sub(f)
                                  Dim dg = Find(Of DataGridView)(f, "dgFields")
                                  ' BEZEICHNUNG differs from the existing Bezeichnung only in case
                                  ' and is refused; only Neu is free.
                                  For Each n As String In {"BEZEICHNUNG", "Neu"}
                                      Find(Of TextBox)(f, "txtFieldName").Text = n
                                      WithDialogs(Sub() Find(Of Button)(f, "cmdNewField").PerformClick(), Noted(said))
                                  Next
                                  ' Breite is already taken and the empty name is invalid, so each
                                  ' rename brings up a message.
                                  For Each n As String In {"Breite", ""}
                                      WithDialogs(Sub() EditCell(dg, 0, "FieldName", n), Noted(said))
                                      ' Cancelling drops the refused text, so the next rename
                                      ' starts from the cell's original name.
                                      dg.CancelEdit()
                                  Next
                                  ' Row 1 is Breite (Neu is row 2); after Cancel both Breite must
                                  ' be back and Neu must be gone.
                                  dg.CurrentCell = dg.Rows(1).Cells("FieldName")
                                  WithDialogs(Sub() Find(Of Button)(f, "cmdDelete").PerformClick(), AddressOf Accept)
                                  Find(Of Button)(f, "cmdCancel").PerformClick()
                              End Sub)
        ' Three refusals: BEZEICHNUNG, Breite and the empty name.
        Assert.Equal(3, said.Count)
        Assert.Equal({"Bezeichnung", "Breite"}, theme.FieldTable.Rows.Cast(Of DataRow).Select(Function(r) r("FieldName").ToString))
        Assert.Equal({"Bezeichnung", "Breite"}, theme.ThemeDataTable.Columns.Cast(Of DataColumn).Select(Function(c) c.ColumnName))
        Assert.Equal(changes, theme.AEList.ToArray)
    End Sub

    <Fact> Public Sub CategoriesAreEditedAndFilterTheNodeGrid()
        Dim theme As TORTERIOTheme = NewTheme(UseDoc(), "Raeume", "Bezeichnung", "Breite", "Hoehe")
        Dim node As TORTERIOGraphNode = AddNode(XMLDoc.MainXMLDoc, "Raum1", theme.ThemeName)
        Edit(theme, "Kategorien", Sub(f)
                                      Dim lst = Find(Of ListView)(f, "lstFields")
                                      ' Three new categories, indexes 0 to 2.
                                      For i As Integer = 1 To 3
                                          Find(Of Button)(f, "cmdAddCategory").PerformClick()
                                      Next
                                      Raise(lst, "OnAfterLabelEdit", New LabelEditEventArgs(0, "Allgemein"))
                                      ' Naming a second category Allgemein is refused with a
                                      ' message, so item 2 is renamed again next.
                                      WithDialogs(Sub() Raise(lst, "OnAfterLabelEdit", New LabelEditEventArgs(2, "Allgemein")), AddressOf Accept)
                                      Raise(lst, "OnAfterLabelEdit", New LabelEditEventArgs(2, "Masse"))
                                      lst.Items(1).Selected = True
                                      ' Deleting item 1 leaves Allgemein and Masse, with Masse now
                                      ' at index 1.
                                      Find(Of Button)(f, "cmdDelCategory").PerformClick()
                                      ' The selection is cleared so only the shifted Masse item is
                                      ' selected when fields are assigned.
                                      lst.SelectedItems.Clear()
                                      lst.Items(1).Selected = True
                                      Edit(Find(Of PropertyGrid)(f, "prgCategory"), "Zugewiesene Felder", Sub(d)
                                                                                                              For Each n As String In {"Breite", "Hoehe"}
                                                                                                                  Find(Of TreeView)(d, "trvFields").Nodes(n).Checked = True
                                                                                                              Next
                                                                                                          End Sub)
                                      Find(Of Button)(f, "cmdOK").PerformClick()
                                  End Sub)
        Assert.Equal({"Allgemein", "Masse"}, theme.Categories.Cast(Of TORTERIOCategory).Select(Function(c) c.Name))
        Try
            ' Thema always appears, while Allgemein, with no fields assigned, shows only Thema,
            ' and keine shows every field.
            TORTERIOTheme.CurrentCategory = "Masse"
            Assert.Equal({"Breite", "Hoehe", "Thema"}, Labels(node.ThemeFieldValues))
            TORTERIOTheme.CurrentCategory = "Allgemein"
            Assert.Equal({"Thema"}, Labels(node.ThemeFieldValues))
            TORTERIOTheme.CurrentCategory = "keine"
            Assert.Equal({"Bezeichnung", "Breite", "Hoehe", "Thema"}, Labels(node.ThemeFieldValues))
        Finally
            ' CurrentCategory is shared, so it is reset even after a failed assert to keep other
            ' tests unfiltered.
            TORTERIOTheme.CurrentCategory = Nothing
        End Try
    End Sub

    <Fact> Public Sub ThematicsAreEditedWithTheirLayers()
        Dim theme As TORTERIOTheme = NewTheme(UseDoc(), "Raeume", "Nutzung")
        Dim said As New List(Of String)
        Edit(theme, "Thematiken", Sub(f)
                                      Dim dg = Find(Of DataGridView)(f, "dgThematics")
                                      ' Three thematics; the asserts show the second one is
                                      ' Thematik2 and the third Thematik3.
                                      For i As Integer = 1 To 3
                                          Find(Of Button)(f, "cmdAddThematics").PerformClick()
                                      Next
                                      ' An empty name is refused; this is the only message the
                                      ' test expects.
                                      WithDialogs(Sub() EditCell(dg, 0, "FieldName", ""), Noted(said))
                                      dg.CancelEdit()
                                      EditCell(dg, 0, "FieldName", "Buero")
                                      Dim color As Integer = dg.Columns("FieldColor").Index
                                      ' Clicking the colour cell of row 0 opens a colour dialog,
                                      ' which PickRed answers.
                                      WithDialogs(Sub() Raise(dg, "OnCellMouseClick", New DataGridViewCellMouseEventArgs(color, 0, 1, 1, New MouseEventArgs(MouseButtons.Left, 1, 1, 1, 0))), AddressOf PickRed)
                                      dg.CurrentCell = dg.Rows(1).Cells("FieldName")
                                      ' Row 1 (Thematik2) is deleted, and its layer must disappear
                                      ' as well.
                                      Find(Of Button)(f, "cmdDelThematics").PerformClick()
                                      Find(Of Button)(f, "cmdOK").PerformClick()
                                  End Sub)
        Assert.Single(said)
        Assert.Equal({"Buero", "Thematik3"}, theme.Thematics.Rows.Cast(Of DataRow).Select(Function(r) r("FieldName").ToString))
        Assert.Equal({"Buero", "Thematik3"}, theme.ThematicsLayer.Cast(Of TORTERIO.TORTERIO2DEngine.TORTERIOLayers.TORTERIOLayer).Select(Function(l) l.Name))
        Dim layers = XMLDoc.MainXMLDoc.GraphDoc.LayerManager
        ' Each remaining thematic gets its own layer under the thematics root layer, which is a
        ' system layer.
        Assert.True(layers.GetLayer(TORTERIOTheme.ThematicsRootLayerDef).SystemLayer)
        Assert.Equal(TORTERIOTheme.ThematicsRootLayerDef, layers.GetLayer("Buero").ParentLayer.Name)
        Assert.Equal(Color.Red.ToArgb, layers.GetLayer("Buero").Color.ToArgb)
        Assert.Equal(TORTERIOTheme.ThematicsRootLayerDef, layers.GetLayer("Thematik3").ParentLayer.Name)
        Assert.Null(layers.GetLayer("Thematik2"))
    End Sub

    <Fact> Public Sub ThematicsEditorWithoutFieldsKeepsTheTable()
        Dim theme As TORTERIOTheme = NewTheme(UseDoc(), "Raeume")
        Dim table As DataTable = theme.Thematics
        Dim said As New List(Of String)
        Edit(theme, "Thematiken", Sub(f)
                                      ' Without fields, the first form shown is a message box
                                      ' rather than the editor.
                                      said.Add(f.GetType().Name)
                                      Accept(f)
                                  End Sub)
        Assert.Contains("MessageBoxForm", said)
        ' The editor leaves the theme's Thematics table as the same object.
        Assert.Same(table, theme.Thematics)
    End Sub

    ''' <summary>The sorted labels a PropertyGrid shows for obj.</summary>
    Private Shared Function Labels(obj As Object) As String()
        Dim shown As String() = Nothing
        ' The labels are sorted, so the asserts do not depend on the order the grid shows them in.
        InGrid(obj, Sub(g) shown = GridRows(g).Select(Function(r) r.Label).OrderBy(Function(s) s).ToArray())
        Return shown
    End Function

    ''' <summary>Types value into a grid cell and leaves it, as a user does.</summary>
    Private Shared Sub EditCell(dg As DataGridView, row As Integer, col As String, value As String)
        ' The edit is committed by moving to another row of the same column, so the grid must have
        ' at least two rows.
        dg.CurrentCell = dg.Rows(row).Cells(col)
        dg.BeginEdit(True)
        dg.EditingControl.Text = value
        ' Row 0 moves to row 1; any other row moves to row 0.
        dg.CurrentCell = dg.Rows(If(row = 0, 1, 0)).Cells(col)
    End Sub

    ''' <summary>Answers Mono's save dialog with a file name.</summary>
    Private Shared Sub SaveAs(d As Form, file As String)
        ' The file name box is the plain ComboBox (not a subclass) whose text is still empty.
        d.Controls.OfType(Of ComboBox).First(Function(c) c.GetType() Is GetType(ComboBox) AndAlso c.Text = "").Text = file
        d.Controls.OfType(Of Button).First(Function(b) b.Text = "Save").PerformClick()
    End Sub

    ''' <summary>Answers Mono's colour dialog with red, typed into its Red box.</summary>
    Private Shared Sub PickRed(d As Form)
        Dim red = d.Controls.OfType(Of Label).First(Function(l) l.Text = "Red:")
        ' The Red box is the text box closest to the right edge of the Red: label, measured as the
        ' sum of vertical and horizontal distance.
        Dim box = d.Controls.OfType(Of TextBox).OrderBy(Function(t) Math.Abs(t.Top - red.Top) + Math.Abs(t.Left - red.Right)).First()
        Raise(box, "OnKeyPress", New KeyPressEventArgs("2"c))
        box.Text = "255"
        d.Controls.OfType(Of Button).First(Function(b) b.Text = "OK").PerformClick()
    End Sub
End Class
