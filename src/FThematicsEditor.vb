''' <summary>
''' Edits a theme's thematics in a grid bound to the theme's Thematics table, with a field combo
''' column and a colour column that mirrors layer colours in the current graphics document. SetTheme
''' has to be called before the form loads. Load fills the combo from the theme's field table, binds
''' the grid and paints the colours, or closes at once when the theme has no fields. Adding,
''' renaming and deleting all go through the theme, whose return values decide whether a name is
''' accepted. On closing, whatever table the grid is bound to is written back to the theme.
''' </summary>
Public Class FThematicsEditor

    Private pThematics As DataTable

    Private pTheme As TORTERIOTheme

    ''' <summary>
    ''' Load checks the stored theme for Nothing, but the button and grid handlers use it without
    ''' any check.
    ''' </summary>
    Public Sub SetTheme(ByRef Theme As TORTERIOTheme)
        pTheme = Theme
    End Sub

    Public Sub SetThematics(ByRef Thematics As DataTable)
        pThematics = Thematics
    End Sub

    Private Sub cmdAddThematics_Click(ByVal sender As Object, ByVal e As System.EventArgs) Handles cmdAddThematics.Click
        Dim i As Integer
        ' One new row is reused for every attempt, and each pass overwrites its fields. Names are
        ' tried as Thematik1, Thematik2 and so on until AddThematic returns True, so two refusals
        ' give Thematik3. The loop ends only when AddThematic accepts a row.
        Dim tRow As DataRow = pTheme.Thematics.NewRow
        Dim bOK As Boolean = False
        i = 1
        'Hinzufügen des gewählten Namens nur wenn noch nicht existent!
        Do
            tRow.Item(TORTERIOTheme.ThematicsCols.Name) = "Thematik" & i
            tRow.Item(TORTERIOTheme.ThematicsCols.OperatorF) = "="
            ' The first combo item becomes the default field. Load binds the grid only when at
            ' least one field exists, so Items(0) is filled on that path.
            tRow.Item(TORTERIOTheme.ThematicsCols.ThemeField) = CType(dgThematics.Columns(TORTERIOTheme.ThematicsCols.ThemeField), DataGridViewComboBoxColumn).Items(0).ToString()
            bOK = pTheme.AddThematic(tRow)
            i = i + 1
        Loop Until bOK

    End Sub

    Private Sub dgThematics_CellValidating(ByVal sender As Object, ByVal e As System.Windows.Forms.DataGridViewCellValidatingEventArgs) Handles dgThematics.CellValidating
        Dim eCell As DataGridViewCell
        Try
            eCell = dgThematics.Rows(e.RowIndex).Cells(e.ColumnIndex)
            If eCell.OwningColumn.Name = TORTERIOTheme.ThematicsCols.Name Then
                ' The rename is tried only when the typed text differs from the cell, and it
                ' happens during validation. Setting Cancel on a refusal keeps the user in the
                ' cell until an accepted name is typed.
                If eCell.FormattedValue <> e.FormattedValue Then
                    If Not pTheme.ChangeThematicsName(CStr(eCell.FormattedValue), CStr(e.FormattedValue)) Then
                        If e.FormattedValue Is Nothing OrElse e.FormattedValue.ToString.Length = 0 Then
                            MsgBox("Name der Thematik darf nicht leer sein! Bitte geben Sie einen Namen ein.", MsgBoxStyle.Exclamation)
                            e.Cancel = True
                        Else
                            MsgBox("Wahrscheinlich ist der Name schon vergeben! Bitte geben Sie einen neuen Namen ein.", MsgBoxStyle.Exclamation)
                            e.Cancel = True
                        End If
                    End If
                End If
            End If
        Catch ex As Exception

        End Try

    End Sub

    Private Function ValidateRow() As Boolean

    End Function

    Private Sub cmdDelThematics_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles cmdDelThematics.Click
        Dim sName As String
        If dgThematics.SelectedCells.Count > 0 Then
            ' Only the row of the first selected cell is deleted, even when cells in several rows
            ' are selected.
            sName = CStr(dgThematics.Rows(dgThematics.SelectedCells(0).RowIndex).Cells(TORTERIOTheme.ThematicsCols.Name).Value)
            ' The layer with the thematic's name is removed first, then the thematic. The grid is
            ' then rebound to the theme's table.
            XMLDocument.XMLDoc.CurrentXMLDoc.GraphDoc.LayerManager.RemoveLayer(sName)
            pTheme.RemoveThematic(sName)
            dgThematics.DataSource = pTheme.Thematics
        End If
    End Sub

    Private Sub FThematicsEditor_FormClosing(ByVal sender As Object, ByVal e As System.Windows.Forms.FormClosingEventArgs) Handles MyBase.FormClosing
        ' This runs on every close, including Abbrechen; after the close from Load the grid is unbound.
        If dgThematics.DataSource IsNot Nothing Then pTheme.Thematics = CType(dgThematics.DataSource, DataTable)
    End Sub

    Private Sub FThematicsEditor_Load(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles MyBase.Load
        Dim oRow As DataRow
        Dim dgRow As DataGridViewRow
        Dim aLy As TORTERIO2DEngine.TORTERIOLayers.TORTERIOLayer

        dgThematics.AutoGenerateColumns = False
        If Not pTheme Is Nothing AndAlso pTheme.FieldTable.Rows.Count > 0 Then
            For Each oRow In pTheme.FieldTable.Rows
                ' Combo items are added before binding, so the bound ThemeField values can find a
                ' matching item.
                CType(dgThematics.Columns("ThemeField"), DataGridViewComboBoxColumn).Items.Add(oRow.Item(TORTERIOTheme.ThemeFieldCols.Name).ToString)
            Next

            dgThematics.DataSource = pTheme.Thematics

            For Each dgRow In dgThematics.Rows
                ' A layer is looked up by the thematic's name. Rows without a matching layer keep
                ' the default cell colour.
                aLy = XMLDocument.XMLDoc.CurrentXMLDoc.GraphDoc.LayerManager.GetLayer(CStr(dgRow.Cells(TORTERIOTheme.ThematicsCols.Name).Value))
                If aLy IsNot Nothing Then
                    dgRow.Cells("FieldColor").Style.BackColor = aLy.Color
                    dgRow.Cells("FieldColor").Style.SelectionBackColor = aLy.Color
                End If
            Next
        Else
            MsgBox("Es sind noch keine Themenfelder angelegt, deswegen können leider keine Thematiken angelegt werden!", MsgBoxStyle.Critical)
            Me.Close()
        End If

    End Sub

    Private Sub dgThematics_CellMouseClick(ByVal sender As Object, ByVal e As System.Windows.Forms.DataGridViewCellMouseEventArgs) Handles dgThematics.CellMouseClick
        Dim dgCell As DataGridViewCell
        Dim DlgResult As DialogResult
        Dim aLy As TORTERIO2DEngine.TORTERIOLayers.TORTERIOLayer

        'DataGridViewLinkColumnEinselectit
        If e.ColumnIndex > -1 AndAlso dgThematics.Columns(e.ColumnIndex).Name = "FieldColor" AndAlso e.RowIndex >= 0 And e.ColumnIndex >= 0 Then
            dgCell = dgThematics.Rows(e.RowIndex).Cells(e.ColumnIndex)
            dlgColor.Color = dgCell.Style.BackColor
            DlgResult = dlgColor.ShowDialog()
            If DlgResult = Windows.Forms.DialogResult.OK Then
                dgCell.Style.BackColor = dlgColor.Color
                dgCell.Style.SelectionBackColor = dlgColor.Color

                aLy = XMLDocument.XMLDoc.CurrentXMLDoc.GraphDoc.LayerManager.GetLayer(CStr(dgThematics.Rows(e.RowIndex).Cells(TORTERIOTheme.ThematicsCols.Name).Value))
                ' When the layer manager has no layer with that name, the theme's own
                ' ThematicsLayer collection is tried. If neither has one, only the cell colour
                ' changes.
                If aLy Is Nothing Then
                    aLy = pTheme.ThematicsLayer.Item(dgThematics.Rows(e.RowIndex).Cells(TORTERIOTheme.ThematicsCols.Name).Value)
                End If
                If Not aLy Is Nothing Then
                    aLy.Color = dlgColor.Color
                End If
            End If
        End If

    End Sub


    ''' <summary>
    ''' OK and Cancel both just close the form, so FormClosing writes the grid's table back in
    ''' either case.
    ''' </summary>
    Private Sub cmdClose_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles cmdOK.Click
        Me.Close()
    End Sub

    Private Sub cmdCancel_Click(ByVal sender As Object, ByVal e As System.EventArgs) Handles cmdCancel.Click
        'Der Dialog soll auf jeden Fall geschlossen werden, sei es auf OK oder abbrechen!
        Me.Close()
    End Sub

End Class
