' A Windows Forms dialog for editing a theme's field definitions. It shows the fields in a list
' view with type icons and in a grid bound directly to the theme's FieldTable. Fields can be
' added, renamed, deleted, reordered and exported to a semicolon-separated file. Load snapshots
' the field table and the change list so Cancel can restore them, while OK records change info on
' the theme only if pThemeFieldModified was set. Any open FAEList window is refreshed after each
' edit, and SetTORTERIOTheme must run before the form loads, because Load fills nothing without a
' theme.
Imports System
Imports TORTERIOObjectLibrary

Public Class FFieldEditor

#Region "Private Member"
    Private pTheme As TORTERIOTheme
    ''' <summary>
    ''' Set by adding, deleting and editing names, read by OK to decide whether to record change
    ''' info, cleared by Cancel and exposed through ThemeFieldModifed.
    ''' </summary>
    Private pThemeFieldModified As Boolean = False
    Private pStdEditor As StdValuesEditor
    ''' <summary>
    ''' The change-list window opened most recently, or Nothing when none is open.
    ''' </summary>
    Private tFList As FAEList
    ''' <summary>
    ''' The snapshots taken in Load, kept so Cancel can restore them.
    ''' </summary>
    Private pFields As System.Data.DataTable, pChanges As ArrayList
#End Region

#Region "Public Properties"
    ReadOnly Property ThemeFieldModifed() As Boolean
        Get
            Return pThemeFieldModified
        End Get
    End Property
#End Region

#Region "Public Functions"
    ''' <summary>
    ''' Only stores the reference, so the theme must be set before the form's Load event fires.
    ''' </summary>
    Sub SetTORTERIOTheme(ByRef Theme As TORTERIOTheme)
        pTheme = Theme
    End Sub
#End Region

#Region "Private Functions"
    ''' <summary>
    ''' The open change-list window is hidden rather than closed, and the reference is dropped so
    ''' later code does not refresh it.
    ''' </summary>
    Private Sub FFieldEditor_FormClosing(ByVal sender As System.Object, ByVal e As System.Windows.Forms.FormClosingEventArgs) Handles MyBase.FormClosing
        If tFList IsNot Nothing Then
            tFList.Hide()
            tFList = Nothing
        End If
    End Sub

    Private Sub FFieldEditor_Load(ByVal sender As Object, ByVal e As System.EventArgs) Handles MyBase.Load
        ' The grid uses its designer columns, which other handlers match by name against
        ' ThemeFieldCols values.
        dgFields.AutoGenerateColumns = False

        If pTheme IsNot Nothing Then
            Dim ti As System.Windows.Forms.ListViewItem
            Dim tRow As System.Data.DataRow, tType As System.Type
            ' Cancel puts back the copies of the fields and change list taken here.
            pTheme.UpdateThemeDataTable()
            ' Marking every row Unchanged before the copy means the live table and the snapshot
            ' start with no pending row states.
            pTheme.FieldTable.AcceptChanges()
            pFields = pTheme.FieldTable.Copy
            pChanges = pTheme.AEList.Clone

            ' The Type column holds a type name resolved with Type.GetType; System.String gets the
            ' "TypeString" icon, and any other type, including a name that resolves to Nothing,
            ' gets "TypeNumber".
            For Each tRow In pTheme.FieldTable.Rows
                ti = lstFields.Items.Add(tRow(TORTERIOTheme.ThemeFieldCols.Name))
                tType = System.Type.GetType(tRow(TORTERIOTheme.ThemeFieldCols.Type))
                ti.ImageKey = CStr(IIf(tType Is GetType(System.String), "TypeString", "TypeNumber"))
            Next

            cmbFieldType.SelectedIndex = 0

            ' Binding the live table, not the copy, sends grid edits straight into the theme.
            dgFields.DataSource = pTheme.FieldTable
        End If
    End Sub

    ''' <summary>
    ''' The name must be non-empty and unknown to GetField. The combo text goes into both Type and
    ''' TypeInt, the creation time is stored as 14 digits ordered year, month, day, hour, minute and
    ''' second, and the multiplier starts at 1 with an empty standard value.
    ''' </summary>
    Private Sub cmdNewField_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles cmdNewField.Click
        If txtFieldName.Text.Length > 0 Then
            If pTheme.GetField(txtFieldName.Text) Is Nothing Then
                Dim tRow As System.Data.DataRow
                Dim ti As System.Windows.Forms.ListViewItem
                Dim tType As System.Type

                tRow = pTheme.FieldTable.NewRow
                tRow(TORTERIOTheme.ThemeFieldCols.Name) = txtFieldName.Text
                tRow(TORTERIOTheme.ThemeFieldCols.Type) = cmbFieldType.Text
                tRow(TORTERIOTheme.ThemeFieldCols.TypeInt) = cmbFieldType.Text
                tRow(TORTERIOTheme.ThemeFieldCols.CreateUser) = My.User.Name
                tRow(TORTERIOTheme.ThemeFieldCols.CreateTime) = Format(Now, "yyyyMMddHHmmss")
                tRow(TORTERIOTheme.ThemeFieldCols.FieldMultiply) = 1
                tRow(TORTERIOTheme.ThemeFieldCols.StdValue) = ""
                pTheme.AddField(tRow)

                ' The grid is rebound after AddField so it shows the new row.
                dgFields.DataSource = pTheme.FieldTable

                ti = lstFields.Items.Add(tRow(TORTERIOTheme.ThemeFieldCols.Name))

                tType = System.Type.GetType(tRow(TORTERIOTheme.ThemeFieldCols.Type))
                ti.ImageKey = CStr(IIf(tType Is GetType(System.String), "TypeString", "TypeNumber"))

                pThemeFieldModified = True
                ' The change list is refreshed so it shows the new field.
                If tFList IsNot Nothing Then tFList.UpdateAEList()
                dgFields.ResumeLayout()
            Else
                MsgBox("Ein Feld mit dem selben Name existiert bereits! Bitte geben Sie einen anderen Namen ein.", MsgBoxStyle.Exclamation)
            End If
        Else
            MsgBox("Bitte geben Sie einen Namen für das neue Feld ein!", MsgBoxStyle.Critical)
        End If
    End Sub

    ''' <summary>
    ''' Change info and the fixed comment key are recorded only when a field was modified, and
    ''' AcceptChanges runs in both cases before closing.
    ''' </summary>
    Private Sub cmdClose_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles cmdOK.Click
        If pThemeFieldModified Then
            pTheme.SetAEInfo()
            pTheme.SetAEComment("ThemeFieldDefsValuesChanged")
        End If

        pTheme.FieldTable.AcceptChanges()
        Me.Close()
    End Sub

    Private Sub cmdDelete_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles cmdDelete.Click
        Dim tR As MsgBoxResult

        tR = MsgBox("Achtung, beim Löschen eines Feldes können Daten verloren gehen!", MsgBoxStyle.Question Or MsgBoxStyle.YesNo Or MsgBoxStyle.Critical)
        ' Only the row of the first selected cell is deleted, and the field is removed by the
        ' value in its Name cell.
        If tR = MsgBoxResult.Yes AndAlso dgFields.SelectedCells IsNot Nothing AndAlso dgFields.SelectedCells.Count > 0 Then
            Dim tCell As System.Windows.Forms.DataGridViewCell, tRow As System.Windows.Forms.DataGridViewRow
            tCell = dgFields.SelectedCells(0)

            tRow = dgFields.Rows(tCell.RowIndex)
            pTheme.RemoveField(tRow.Cells(TORTERIOTheme.ThemeFieldCols.Name).Value)
            pThemeFieldModified = True
            If tFList IsNot Nothing Then tFList.UpdateAEList()
        End If
    End Sub

    ''' <summary>
    ''' Enter in the name box acts like the add button; passing Nothing is fine because
    ''' cmdNewField_Click never reads its arguments.
    ''' </summary>
    Private Sub txtFieldName_KeyDown(ByVal sender As System.Object, ByVal e As System.Windows.Forms.KeyEventArgs) Handles txtFieldName.KeyDown
        If e.KeyCode = Windows.Forms.Keys.Enter Then
            cmdNewField_Click(Nothing, Nothing)
        End If
    End Sub

    Private Sub cmdCancel_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles cmdCancel.Click
        pThemeFieldModified = False
        ' Reverts the fields and the change list to their state at Load.
        pTheme.FieldTable = pFields
        ' The existing list is cleared and refilled rather than replaced, so anything holding the
        ' same list object sees the restored entries.
        pTheme.AEList.Clear()
        pTheme.AEList.AddRange(pChanges)
        Me.Close()
    End Sub

    Private Sub cmdUp_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles cmdUp.Click
        If dgFields.SelectedCells.Count = 0 Then Exit Sub
        Dim tRow As System.Data.DataRow
        ' The DataRow behind the first selected cell is taken through its DataRowView.
        tRow = CType(dgFields.SelectedCells(0).OwningRow.DataBoundItem, System.Data.DataRowView).Row
        MoveDataRow(tRow, -1)
    End Sub

    Private Sub cmdDown_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles cmdDown.Click
        If dgFields.SelectedCells.Count = 0 Then Exit Sub
        Dim tRow As System.Data.DataRow
        tRow = CType(dgFields.SelectedCells(0).OwningRow.DataBoundItem, System.Data.DataRowView).Row
        MoveDataRow(tRow, +1)
    End Sub

    ''' <summary>
    ''' Moves a row by removing it and inserting a copy at its index plus NewRelPos. For example, a
    ''' row at index 2 moved by -1 is reinserted at index 1. A target below 0 fails the range check,
    ''' so moving the top row up does nothing.
    ''' </summary>
    Private Sub MoveDataRow(ByVal tRow As System.Data.DataRow, ByVal NewRelPos As Integer)
        If dgFields.SelectedCells.Count > 0 Then
            Try
                Dim tRowIdx As Integer
                Dim tArray As Object()
                Dim tColIdx As Integer
                Dim tCellIdx As Integer
                Dim tNewRow As System.Data.DataRow

                tRowIdx = tRow.Table.Rows.IndexOf(tRow)

                If tRowIdx + NewRelPos >= 0 AndAlso tRowIdx + NewRelPos <= tRow.Table.Rows.Count Then
                    ' The values are read while the row is still in the table, because after
                    ' Remove they are copied from this array.
                    tArray = tRow.ItemArray
                    tColIdx = dgFields.SelectedCells(0).ColumnIndex
                    tCellIdx = dgFields.SelectedCells(0).RowIndex

                    'copy row
                    tNewRow = tRow.Table.NewRow
                    ' The old cell is deselected before its row leaves the table.
                    dgFields.Rows(tCellIdx).Cells(tColIdx).Selected = False

                    tRow.Table.Rows.Remove(tRow)
                    tNewRow.ItemArray = tArray
                    tRow.Table.Rows.InsertAt(tNewRow, tRowIdx + NewRelPos)
                    ' The reinserted row is marked Unchanged, so a move does not look like an
                    ' added row.
                    tNewRow.AcceptChanges()

                    If dgFields.SelectedCells.Count > 0 Then dgFields.SelectedCells(0).Selected = False
                    ' The selection follows the row to the same column, offset by the same amount.
                    dgFields.Rows(tCellIdx + NewRelPos).Cells(tColIdx).Selected = True
                End If
            Catch ex As Exception

            End Try
        End If
    End Sub

    ''' <summary>
    ''' Only edits in the Name column enable OK and set the modified flag; edits in other columns do
    ''' neither.
    ''' </summary>
    Private Sub dgFields_CellBeginEdit(ByVal sender As Object, ByVal e As System.Windows.Forms.DataGridViewCellCancelEventArgs) Handles dgFields.CellBeginEdit
        If dgFields.Columns(e.ColumnIndex).Name = TORTERIOTheme.ThemeFieldCols.Name Then
            cmdOK.Enabled = True
            pThemeFieldModified = True
        End If
    End Sub

    ''' <summary>
    ''' A click on a DataSource cell opens FDataSourceSelector modally. It is given the row's
    ''' DataBinding string, the theme and the first column's value as the field name. Afterwards the
    ''' DSN goes into the clicked cell and the returned string into DataBinding, whatever way the
    ''' dialog was closed.
    ''' </summary>
    Private Sub dgFields_CellMouseClick(ByVal sender As Object, ByVal e As System.Windows.Forms.DataGridViewCellMouseEventArgs) Handles dgFields.CellMouseClick
        If e.ColumnIndex >= 0 AndAlso e.RowIndex >= 0 Then
            Dim tcol As System.Windows.Forms.DataGridViewColumn
            tcol = dgFields.Columns(e.ColumnIndex)
            If tcol.Name = TORTERIOTheme.ThemeFieldCols.DataSource Then
                Dim tCell As System.Windows.Forms.DataGridViewCell
                tCell = dgFields.Rows(e.RowIndex).Cells(e.ColumnIndex)
                Dim tDSelector As New FDataSourceSelector

                tDSelector.DataString = dgFields.Rows(e.RowIndex).Cells(TORTERIOTheme.ThemeFieldCols.DataBinding).Value.ToString
                tDSelector.Theme = pTheme
                tDSelector.CurrentFieldName = CType(dgFields.Rows(e.RowIndex).Cells(0).Value, String)
                tDSelector.ShowDialog()
                tCell.Value = tDSelector.DataBinding.DSN
                dgFields.Rows(e.RowIndex).Cells(TORTERIOTheme.ThemeFieldCols.DataBinding).Value = tDSelector.DataString
            End If
        End If

    End Sub

    Private Sub dgFields_CellValidating(ByVal sender As Object, ByVal e As System.Windows.Forms.DataGridViewCellValidatingEventArgs) Handles dgFields.CellValidating
        Try
            Dim tCell As System.Windows.Forms.DataGridViewCell
            tCell = dgFields.Rows(e.RowIndex).Cells(e.ColumnIndex)
            ' Only a Name cell whose new text differs from its displayed value triggers a rename.
            If tCell.OwningColumn.Name = TORTERIOTheme.ThemeFieldCols.Name AndAlso tCell.FormattedValue <> e.FormattedValue Then
                ' When RenameField returns False, an empty name and any other failure get separate
                ' messages, and e.Cancel keeps the cell in edit mode.
                If pTheme.RenameField(tCell.FormattedValue, e.FormattedValue) = False Then
                    If e.FormattedValue Is Nothing OrElse e.FormattedValue.ToString.Length = 0 Then
                        MsgBox("Feldname darf nicht leer sein! Bitte geben Sie einen Namen ein.", MsgBoxStyle.Exclamation)
                        e.Cancel = True
                    Else
                        MsgBox("Wahrscheinlich ist der Name schon vergeben! Bitte geben Sie einen neuen Namen ein.", MsgBoxStyle.Exclamation)
                        e.Cancel = True
                    End If
                End If
                ' The change list is refreshed even when the rename failed.
                If tFList IsNot Nothing Then tFList.UpdateAEList()
            End If
        Catch ex As Exception

        End Try
    End Sub

    Private Sub cmdExportFields_Click(ByVal sender As Object, ByVal e As System.EventArgs) Handles cmdExportFields.Click
        Dim tSaveFile As New SaveFileDialog
        tSaveFile.Filter = "Felddefinitionen|*.csv"

        If tSaveFile.ShowDialog() = Windows.Forms.DialogResult.OK Then
            Dim tText As New System.Text.StringBuilder
            Dim tRow As System.Data.DataRow

            ' The header names the twelve columns written per row, in the same order as the values
            ' below.
            tText.AppendLine("Feldname;Feldtyp;Standardwert(e);Beschreibung;Gruppe;Bearbeiten;Datenbindung;Tooltip;Beschriftung;ReadOnly;Format;MultiplyFaktor")

            For Each tRow In pTheme.FieldTable.Rows
                tText.AppendLine(tRow(TORTERIOTheme.ThemeFieldCols.Name) & ";" & tRow(TORTERIOTheme.ThemeFieldCols.Type) & ";" & tRow(TORTERIOTheme.ThemeFieldCols.StdValue) & ";" & tRow(TORTERIOTheme.ThemeFieldCols.Description) & ";" & tRow(TORTERIOTheme.ThemeFieldCols.Category) & ";" & tRow(TORTERIOTheme.ThemeFieldCols.Editor) & ";" & _
                    tRow(TORTERIOTheme.ThemeFieldCols.DataSource) & ";" & tRow(TORTERIOTheme.ThemeFieldCols.ToolTip) & ";" & tRow(TORTERIOTheme.ThemeFieldCols.Annotation) & ";" & tRow(TORTERIOTheme.ThemeFieldCols.ReadOnlyF) & ";" & tRow(TORTERIOTheme.ThemeFieldCols.Format) & ";" & tRow(TORTERIOTheme.ThemeFieldCols.FieldMultiply))
            Next

            ' Any existing file at the chosen path is deleted before the text is written.
            If System.IO.File.Exists(tSaveFile.FileName) Then System.IO.File.Delete(tSaveFile.FileName)
            System.IO.File.WriteAllText(tSaveFile.FileName, tText.ToString)
        End If
    End Sub

    Private Sub dgFields_DataError(ByVal sender As Object, ByVal e As System.Windows.Forms.DataGridViewDataErrorEventArgs) Handles dgFields.DataError
        ' Handling DataError suppresses the grid's default error dialog, and the bad cell is reset
        ' to an empty string.
        dgFields.Rows(e.RowIndex).Cells(e.ColumnIndex).Value = ""
    End Sub

    Private Sub cmdShowAEList_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles cmdShowAEList.Click
        ' Each click opens a new list; FListClosed drops the reference to the latest list when it is
        ' closed, so later edits stop calling UpdateAEList.
        tFList = New FAEList
        AddHandler tFList.FormClosed, AddressOf FListClosed
        tFList.Theme = pTheme
        tFList.Show()
    End Sub

    Private Sub FListClosed(ByVal sender As Object, ByVal e As System.Windows.Forms.FormClosedEventArgs)
        ' The sender is compared so that closing an older list window does not clear the reference
        ' to a newer one.
        If tFList Is sender Then tFList = Nothing
    End Sub

    Private Sub cmdShowKeys_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles cmdShowKeys.Click
        ' Toggles the Key column, and the button caption then names the opposite action.
        Key.Visible = Not Key.Visible

        If Key.Visible = True Then
            cmdShowKeys.Text = "Schlüssel ausblenden"
        Else
            cmdShowKeys.Text = "Schlüssel anzeigen"
        End If
    End Sub
#End Region

End Class
