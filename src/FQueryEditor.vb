' Edits a list of named queries that the caller passes in and reads back through Queries, showing
' each query as a row in lstQueries. Rows and m_Queries are kept in the same order, and each row's
' Tag holds its query object, so index-based moves and reference-based deletes stay in step.
' Editing opens a separate modeless query browser on the active project's first data source, and
' its save event writes SQL back into the query captured when it opened. Every change sets
' m_Dirty, which only Cancel reads to ask before discarding.
Imports TORTERIO.Utilites
Public Class FQueryEditor

#Region "Variablen"
	''' <summary>
	''' The form adds, removes and reorders entries in this list object itself, so the caller's list
	''' reflects the changes.
	''' </summary>
	Private m_Queries As ArrayList
	''' <summary>
	''' The open query browser, or Nothing; while set, further edit requests are ignored, and
	''' QueryEditorClosed clears it.
	''' </summary>
	Private m_EditDialog As Form
	''' <summary>
	''' The query chosen when the browser opened; the save handlers write into this object whatever
	''' row is selected later.
	''' </summary>
	Private m_EditQuery As TORTERIOQuery
	Private m_Dirty As Boolean = False
#End Region


#Region "Properties"

	Public Property Queries() As ArrayList
		Get
			Return m_Queries
		End Get
		Set(ByVal Value As ArrayList)
			m_Queries = Value
		End Set
	End Property

#End Region

#Region "Ereignishandler"


	Private Sub OK_Button_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles OK_Button.Click
		DialogResult = Windows.Forms.DialogResult.OK
		Me.Close()
	End Sub

	Private Sub Cancel_Button_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles Cancel_Button.Click
		If m_Dirty Then
			' Setting None when the user answers No keeps the form open with its changes.
			If MsgBox("Wollen Sie die Änderungen wirklich verwerfen?", MsgBoxStyle.YesNo Or MsgBoxStyle.Question) = MsgBoxResult.No Then
				DialogResult = Windows.Forms.DialogResult.None
				Exit Sub
			End If
		End If
		DialogResult = Windows.Forms.DialogResult.Cancel
		Me.Close()
	End Sub

	Private Sub FQueryEditor_Load(ByVal sender As Object, ByVal e As System.EventArgs) Handles MyBase.Load
		' A missing list is replaced by an empty one so adding works, and the caller can read it
		' back through Queries.
		If m_Queries Is Nothing Then
			m_Queries = New ArrayList
		End If
		Dim item As TORTERIOQuery
		For Each item In m_Queries
			' The Tag link lets delete, edit, rename and move reach the query object from the
			' selected row.
			lstQueries.Items.Add(item.Name).Tag = item
		Next
	End Sub

	Private Sub lstQueries_SelectedIndexChanged(ByVal sender As Object, ByVal e As System.EventArgs) Handles lstQueries.SelectedIndexChanged
		' These buttons all read SelectedItems(0), so they stay enabled only while a row is
		' selected.
		cmdEdit.Enabled = lstQueries.SelectedItems.Count > 0
		cmdDelete.Enabled = cmdEdit.Enabled
		cmdUpdate.Enabled = cmdEdit.Enabled
		cmdUp.Enabled = cmdEdit.Enabled
		cmdDown.Enabled = cmdEdit.Enabled
	End Sub

	Private Sub cmdNew_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles cmdNew.Click
		Dim name As String = InputBox("Name:", "Abfrage anlegen...")
		' An empty result, as from a cancelled InputBox, is ignored silently; a non-empty name
		' that fails CheckString gets a warning instead.
		If name <> String.Empty AndAlso CheckString(name) Then
			m_Queries.Add(New TORTERIOQuery(name, ""))
			' The new query goes last in both lists, which keeps their indexes matched.
			lstQueries.Items.Add(name).Tag = m_Queries(m_Queries.Count - 1)
			m_Dirty = True
		ElseIf name <> String.Empty Then
			MsgBox("Der angegebene Name ist nicht gültig! Bitte geben Sie nur folgende Zeichen ein: a-z A-Z 0-9.", MsgBoxStyle.Exclamation)
		End If
	End Sub

	Private Sub cmdDelete_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles cmdDelete.Click
		If MsgBox("Wollen Sie diese Abfrage wirklich löschen?", MsgBoxStyle.YesNo Or MsgBoxStyle.Question) = MsgBoxResult.Yes Then
			' The query is removed by reference through the row's Tag, then the row itself.
			m_Queries.Remove(lstQueries.SelectedItems(0).Tag)
			lstQueries.Items.Remove(lstQueries.SelectedItems(0))
			m_Dirty = True
		End If
	End Sub

	Private Sub cmdEdit_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles cmdEdit.Click
		If Not m_EditDialog Is Nothing Then
			Return
		End If
		Dim dlg As New QueryBrowserCore.FMain()


		' The browser opens only if the active project has at least one data source; the first one
		' is imported and opened as the connection, and otherwise nothing is shown.
		If Not XMLProject.ActiveProject Is Nothing _
		  AndAlso Not XMLProject.ActiveProject.DataSources Is Nothing _
		  AndAlso XMLProject.ActiveProject.DataSources.Count > 0 Then

			Dim SourceInfo As TORTERIODataSource = CType(XMLProject.ActiveProject.DataSources(0), TORTERIODataSource)
			Dim Connection As QueryBrowserCore.ConnectionInfo = QueryBrowserCore.ConnectionInfo.FromXMLDataSource(SourceInfo)
			QueryBrowserCore.ConnectionManager.ImportConnection(Connection)
			QueryBrowserCore.ConnectionManager.OpenConnection(Connection.Name)
			AddHandler dlg.FormClosed, AddressOf QueryEditorClosed
			AddHandler dlg.SaveQuery, AddressOf QuerySaves
			m_EditDialog = dlg
			dlg.AllowNewQuery = False
			dlg.HandleUnsavedQueries = False
			m_EditQuery = CType(lstQueries.SelectedItems(0).Tag, TORTERIOQuery)
			dlg.NewQuery(m_EditQuery.SelectSql)
			' Shown modeless, so the selection can change while it is open; the save handler
			' writes to the query it was opened with.
			m_EditDialog.Show(Me)
		End If
	End Sub

	''' <summary>
	''' Works like cmdEdit_Click, but loads and saves UpdateSql instead of SelectSql.
	''' </summary>
	Private Sub cmdUpdate_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles cmdUpdate.Click
		If Not m_EditDialog Is Nothing Then
			Return
		End If
		Dim dlg As New QueryBrowserCore.FMain()


		If Not XMLProject.ActiveProject Is Nothing _
		  AndAlso Not XMLProject.ActiveProject.DataSources Is Nothing _
		  AndAlso XMLProject.ActiveProject.DataSources.Count > 0 Then

			Dim SourceInfo As TORTERIODataSource = CType(XMLProject.ActiveProject.DataSources(0), TORTERIODataSource)
			Dim Connection As QueryBrowserCore.ConnectionInfo = QueryBrowserCore.ConnectionInfo.FromXMLDataSource(SourceInfo)
			QueryBrowserCore.ConnectionManager.ImportConnection(Connection)
			QueryBrowserCore.ConnectionManager.OpenConnection(Connection.Name)
			AddHandler dlg.FormClosed, AddressOf QueryEditorClosed
			AddHandler dlg.SaveQuery, AddressOf UpdateQuerySaves
			m_EditDialog = dlg
			dlg.AllowNewQuery = False
			dlg.HandleUnsavedQueries = False
			m_EditQuery = CType(lstQueries.SelectedItems(0).Tag, TORTERIOQuery)
			dlg.NewQuery(m_EditQuery.UpdateSql)
			m_EditDialog.Show(Me)
		End If
	End Sub

	Private Sub QueryEditorClosed(ByVal sender As Object, ByVal e As System.Windows.Forms.FormClosedEventArgs)
		' Clearing the field lets the next edit or update open a browser again.
		m_EditDialog = Nothing
	End Sub

	Private Sub QuerySaves(ByVal sender As Object, ByVal e As EventArgs)
		' The sender is the browser form, and Query is read from it late-bound.
		m_EditQuery.SelectSql = sender.Query

		m_Dirty = True
	End Sub

	Private Sub UpdateQuerySaves(ByVal sender As Object, ByVal e As EventArgs)
		m_EditQuery.UpdateSql = sender.Query

		m_Dirty = True
	End Sub

	Private Sub lstQueries_AfterLabelEdit(ByVal sender As Object, ByVal e As System.Windows.Forms.LabelEditEventArgs) Handles lstQueries.AfterLabelEdit
		' Nothing means the edit was cancelled or left unchanged; the name stays as it is.
		If e.Label Is Nothing Then Exit Sub
		' An invalid label sets CancelEdit so the row shows its old name again.
		If e.Label <> String.Empty AndAlso Utilites.M_Utilities.CheckString(e.Label) Then
			CType(lstQueries.SelectedItems(0).Tag, TORTERIOQuery).Name = e.Label
			m_Dirty = True
		Else
			MsgBox("Der angegebene Name war leer oder hat ungültige Zeichen enthalten.", MsgBoxStyle.Exclamation)
			e.CancelEdit = True
		End If
	End Sub

	Private Sub cmdUp_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles cmdUp.Click
		' For a row at index 2, it is removed and reinserted at 1 in both the list view and
		' m_Queries, so the shared indexes keep matching.
		If lstQueries.SelectedItems(0).Index > 0 Then
			Dim item As ListViewItem = lstQueries.SelectedItems(0)
			Dim pos As Integer = lstQueries.SelectedItems(0).Index
			lstQueries.Items.RemoveAt(pos)
			lstQueries.Items.Insert(pos - 1, item)
			m_Queries.RemoveAt(pos)
			m_Queries.Insert(pos - 1, item.Tag)
			m_Dirty = True
		End If
	End Sub

	Private Sub cmdDown_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles cmdDown.Click
		' The last row cannot move down; otherwise it swaps with the next row the same way as
		' cmdUp_Click.
		If lstQueries.SelectedItems(0).Index < lstQueries.Items.Count - 1 Then
			Dim item As ListViewItem = lstQueries.SelectedItems(0)
			Dim pos As Integer = lstQueries.SelectedItems(0).Index
			lstQueries.Items.RemoveAt(pos)
			lstQueries.Items.Insert(pos + 1, item)
			m_Queries.RemoveAt(pos)
			m_Queries.Insert(pos + 1, item.Tag)
			m_Dirty = True
		End If
	End Sub
#End Region

End Class
