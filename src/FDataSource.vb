''' <summary>
''' Lets the user manage a list of data sources and inspect their contents. The list is held in
''' pDataSources, shown as one tree node per source, and each node's Tag holds the source object.
''' Add, edit and delete change both the list and the tree in the same handler, so every node's Tag
''' stays an element of the list. Selecting a node shows its source in the property grid.
''' Double-clicking a node opens a connection and lists the source's tables and views in a second
''' tree.
''' </summary>
Public Class FDataSource
    ''' <summary>
    ''' Backing list for DataSources. It may be Nothing until a caller sets it or the first source
    ''' is added.
    ''' </summary>
    Private pDataSources As ArrayList
    Public Property DataSources() As ArrayList
        Get
            Return pDataSources
        End Get
        Set(ByVal value As ArrayList)
            pDataSources = value
        End Set
    End Property

    Private Sub FDataSource_Load(ByVal sender As Object, ByVal e As System.EventArgs) Handles MyBase.Load
        If Not pDataSources Is Nothing Then
            Dim m_DataSource As TORTERIODataSource
            For Each m_DataSource In pDataSources
                ' Nodes.Add returns the new node, so the source is stored in its Tag. The other
                ' handlers get the source back from the selected node this way.
                trvDataSources.Nodes.Add(m_DataSource.Name).Tag = m_DataSource
            Next
        End If
        ' With no sources there is nothing to edit or delete, so both buttons start disabled.
        ' AfterSelect enables them again once a node is selected.
        If trvDataSources.Nodes.Count > 0 Then
            trvDataSources.SelectedNode = trvDataSources.Nodes(0)
        Else
            cmdEdit.Enabled = False
            cmdDelete.Enabled = False
        End If
    End Sub

    Private Sub cmdAddDatasource_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles cmdAddDatasource.Click
        Dim m_frmDsWiz As New FDataSourceWiz
        m_frmDsWiz.ShowDialog()
        ' Only a non-Nothing wizard result is added. The list is created on first use because Load
        ' may have run with no list set.
        If Not m_frmDsWiz.DataSource Is Nothing Then
            trvDataSources.Nodes.Add(m_frmDsWiz.DataSource.Name).Tag = m_frmDsWiz.DataSource
            If pDataSources Is Nothing Then pDataSources = New ArrayList()
            pDataSources.Add(m_frmDsWiz.DataSource)
        End If
    End Sub

    Private Sub cmdDelete_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles cmdDelete.Click
        If Not trvDataSources.SelectedNode Is Nothing Then
            ' The source is removed from the list before its node is removed, because the lookup
            ' reads the Tag of the node that is still selected. The content tree is cleared
            ' because it may show the deleted source.
            pDataSources.Remove(trvDataSources.SelectedNode.Tag)
            trvDataSources.Nodes.Remove(trvDataSources.SelectedNode)
            trvDsContent.Nodes.Clear()
        End If
    End Sub
    Private Sub LöschenToolStripMenuItem_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles LöschenToolStripMenuItem.Click
        If Not trvDataSources.SelectedNode Is Nothing Then
            pDataSources.Remove(trvDataSources.SelectedNode.Tag)
            trvDataSources.Nodes.Remove(trvDataSources.SelectedNode)
            trvDsContent.Nodes.Clear()
        End If
    End Sub

    Private Sub trvDataSources_NodeMouseDoubleClick(ByVal sender As Object, ByVal e As System.Windows.Forms.TreeNodeMouseClickEventArgs) Handles trvDataSources.NodeMouseDoubleClick
        Dim m_DataSource As TORTERIODataSource = TryCast(e.Node.Tag, TORTERIODataSource)
        If Not m_DataSource Is Nothing Then
            Try
                ' OpenConnection reports failure through its return value and LastError.
                ' Exceptions raised while reading are handled by the Catch below.
                If m_DataSource.OpenConnection Then
                    Dim m_Tables As DataTable = m_DataSource.GetTables
                    trvDsContent.Nodes.Clear()
                    ' Two fixed root nodes are used: table names go under the first and view names
                    ' under the second. The tree is cleared first so only one source's content is
                    ' shown.
                    Dim m_TableParent As TreeNode = trvDsContent.Nodes.Add("Tabellen")
                    Dim m_QueryParent As TreeNode = trvDsContent.Nodes.Add("Abfragen")
                    Dim m_Table As DataRow
                    Dim m_Node As TreeNode
                    For Each m_Table In m_Tables.Rows
                        m_Node = m_TableParent.Nodes.Add(m_Table("TABLE_NAME"))
                    Next
                    m_Tables = m_DataSource.GetViews
                    Dim m_View As DataRow
                    For Each m_View In m_Tables.Rows
                        m_Node = m_QueryParent.Nodes.Add(m_View("TABLE_NAME"))
                    Next
                    m_DataSource.CloseConnection()
                Else
                    MsgBox("Die Verbindung zur Datenquelle konnte nicht geöffnet werden!" & If(m_DataSource.LastError Is Nothing, "", vbCrLf & m_DataSource.LastError.Message), MsgBoxStyle.Critical, "Datenquellen...")
                End If
            Catch ex As Exception
                ' The connection is closed only if it is still open, because the failure may have
                ' happened before or after opening.
                If m_DataSource.ConnOpen Then m_DataSource.CloseConnection()
                MsgBox("Der Inhalt der Datenquelle konnte nicht gelesen werden!" & vbCrLf & ex.Message, MsgBoxStyle.Critical, "Datenquellen...")
            End Try
        End If
    End Sub
    ''' <summary>
    ''' Adds one child node per column name under the given table node. The table is looked up by
    ''' the node's text, so the node must carry the exact table name.
    ''' </summary>
    Private Sub EnumColumns(ByVal TableNode As TreeNode, ByVal DataSource As TORTERIODataSource)
        Dim m_ColumnList As DataTable = DataSource.GetColumns(TableNode.Text)
        If Not m_ColumnList Is Nothing Then
            For Each m_Column As DataRow In m_ColumnList.Rows
                TableNode.Nodes.Add(m_Column("COLUMN_NAME"))
            Next
        End If
    End Sub

    Private Sub trvDataSources_AfterSelect(ByVal sender As Object, ByVal e As System.Windows.Forms.TreeViewEventArgs) Handles trvDataSources.AfterSelect
        prgDSProp.SelectedObject = e.Node.Tag
        cmdDelete.Enabled = True
        cmdEdit.Enabled = True
    End Sub

    ''' <summary>
    ''' Both buttons only close the form. Every add, edit and delete has already been applied to the
    ''' list, so a caller reading DataSources afterwards sees the changes either way.
    ''' </summary>
    Private Sub cmdOK_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles cmdOK.Click
        Me.Close()
    End Sub

    Private Sub cmdCancel_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles cmdCancel.Click
        Me.Close()
    End Sub

    Private Sub cmdEdit_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles cmdEdit.Click
        If trvDataSources.SelectedNode Is Nothing Then Exit Sub
        Dim m_frmDsWiz As New FDataSourceWiz
        ' DirectCast requires the Tag to be a TORTERIODataSource, which holds for every node made
        ' by Load and Add.
        m_frmDsWiz.DataSource = DirectCast(trvDataSources.SelectedNode.Tag, TORTERIODataSource)
        ' The grid is cleared while the wizard runs. If the dialog is cancelled, it shows the old
        ' source again.
        prgDSProp.SelectedObject = Nothing
        If m_frmDsWiz.ShowDialog(Me) = Windows.Forms.DialogResult.OK Then
            ' The edited source replaces the old entry in its place, and the node shows its name.
            pDataSources(pDataSources.IndexOf(trvDataSources.SelectedNode.Tag)) = m_frmDsWiz.DataSource
            trvDataSources.SelectedNode.Tag = m_frmDsWiz.DataSource
            trvDataSources.SelectedNode.Text = m_frmDsWiz.DataSource.Name
            prgDSProp.SelectedObject = m_frmDsWiz.DataSource
            prgDSProp.Refresh()
        Else
            prgDSProp.SelectedObject = trvDataSources.SelectedNode.Tag
        End If
    End Sub
End Class
