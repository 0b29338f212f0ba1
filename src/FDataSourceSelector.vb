' Lets the user define a data binding, either by picking a data source, table and column from
' lists or by writing an SQL query, and turns the choice into a binding string. The caller puts an
' existing string into DataString. Load parses it, selects the matching tab and data source, fills
' the lists and starts a background thread. That thread checks the query text every 300 ms for
' tags such as <Id> and, when the set of tags changes, shows a new property grid object with one
' property per tag plus the data source. Values entered for tags are substituted into the query
' when it is run as a preview, and OK writes the result back to DataString and DataBinding.
Option Strict On
Imports System.Text.RegularExpressions
Imports System.ComponentModel
Imports TORTERIO.TypeConverters
Imports System.Threading

Public Class FDataSourceSelector

    Private pDataString As String
    ''' <summary>
    ''' While True, the SelectedIndexChanged handlers do nothing, so code can fill or clear the
    ''' lists without the handlers reacting to placeholder entries.
    ''' </summary>
    Private pDropEvent As Boolean = False
    ''' <summary>
    ''' Shared by both tabs: the single tab's source list, the query tab's grid and the loaded
    ''' binding all replace it, and the query execution and OK use whichever was set last.
    ''' </summary>
    Private pDataSource As TORTERIODataSource

    Private pTheme As TORTERIOTheme
    Private pCurrentFieldName As String
    Private pSearchThread As Thread
    ''' <summary>
    ''' Maps each tag found in the query to its replacement value. The polling thread and the UI
    ''' thread both read and replace it. It stays Nothing until the first poll finishes.
    ''' </summary>
    Private pLastFound As Collections.Specialized.NameValueCollection = Nothing
    ''' <summary>
    ''' Hands the descriptor built on the polling thread to DSSetter, which runs on the UI thread.
    ''' </summary>
    Private pNewDSConfig As TORTERIOTypeDescriptor
    Private pDataBinding As New TORTERIODataBinding

    ''' <summary>
    ''' Read in Load to restore an existing binding, and rewritten by OK or emptied by the reset
    ''' button.
    ''' </summary>
    Public Property DataString() As String
        Get
            Return pDataString
        End Get
        Set(ByVal value As String)
            pDataString = value
        End Set
    End Property

    Public Property Theme() As TORTERIOTheme
        Get
            Return pTheme
        End Get
        Set(ByVal value As TORTERIOTheme)
            pTheme = value
        End Set
    End Property

    Public Property CurrentFieldName() As String
        Get
            Return pCurrentFieldName
        End Get
        Set(ByVal value As String)
            pCurrentFieldName = value
        End Set
    End Property

    Public ReadOnly Property DataBinding() As TORTERIODataBinding
        Get
            Return pDataBinding
        End Get
    End Property

    Private Sub FDataSourceSelector_Load(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles MyBase.Load

        Me.SuspendLayout()
        ' Find out what we are editing
        If Not pDataString Is String.Empty Then
            ' The binding is parsed before InitQuery runs, so AddDSProperty can preselect the
            ' loaded data source in the grid.
            pDataBinding.SetBindingString(pDataString)
            If (pDataBinding.IsValid) Then
                Select Case pDataBinding.Type
                    Case TORTERIO.XMLStructure.TORTERIODataBinding.TORTERIODataBindingType.SingleDepend
                        pDataSource = XMLProject.ActiveProject.GetDataSource(pDataBinding.DSN)
                    Case TORTERIO.XMLStructure.TORTERIODataBinding.TORTERIODataBindingType.MulityDepend

                    Case TORTERIO.XMLStructure.TORTERIODataBinding.TORTERIODataBindingType.Query
                        tabMain.SelectedTab = tpQuery
                        txtQuery.Text = pDataBinding.SQL
                        pDataSource = XMLProject.ActiveProject.GetDataSource(pDataBinding.DSN)

                        chkConcat.Checked = pDataBinding.Concat
                        txtConChar.Text = pDataBinding.ConChar
                End Select
            End If
        End If

        ' In the filled branch, setting index 0 picks the placeholder entry, which makes
        ' cmdDataSources_SelectedIndexChanged clear and disable the table list.
        InitSingle()

        InitQuery()

        tabMain.TabPages.Remove(tpMultiDepend)
        Me.ResumeLayout()
    End Sub

    Private Sub InitSingle()
        ' The first entry is a placeholder that cmdDataSources_SelectedIndexChanged recognises by
        ' its text, so the real sources start at index 1.
        If Not XMLProject.ActiveProject Is Nothing AndAlso Not XMLProject.ActiveProject.DataSources Is Nothing AndAlso XMLProject.ActiveProject.DataSources.Count > 0 Then
            cmdDataSources.Items.Add("keine Datenquelle")
            For Each ds As TORTERIODataSource In XMLProject.ActiveProject.DataSources
                cmdDataSources.Items.Add(ds.Name)
            Next
            cmdDataSources.SelectedIndex = 0
        Else
            ' With no data sources, the handlers are switched off while the placeholder texts are
            ' selected, so that no lookup of a source named by a placeholder happens.
            pDropEvent = True
            cmdDataSources.Items.Add("keine Datenquellen vorhanden!")
            cmdDataSources.SelectedIndex = 0

            cmbTables.Items.Add("keine Tabellen vorhanden!")
            cmbTables.SelectedIndex = 0

            cmdCols.Items.Add("keine Spalten vorhanden!")

            cmdDataSources.Enabled = False
            cmdDataSources.Enabled = False
            cmbTables.Enabled = False
            pDropEvent = False
        End If
        ' Needs cmbConChars to already hold at least one item, otherwise setting index 0 throws.
        cmbConChars.SelectedIndex = 0
    End Sub

    Private Sub FDataSourceSelector_FormClosing(ByVal sender As Object, ByVal e As System.Windows.Forms.FormClosingEventArgs) Handles Me.FormClosing
        ' The polling loop never ends by itself, so closing the form has to stop it here. The
        ' thread was created in InitQuery during Load.
        pSearchThread.Abort()
    End Sub


    Private Sub cmdDataSources_SelectedIndexChanged(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles cmdDataSources.SelectedIndexChanged
        If Not pDropEvent Then
            cmbTables.Items.Clear()
            cmbTables.Enabled = True
            ' The placeholder entry clears the table list instead of looking up a source.
            If Not cmdDataSources.Text = "keine Datenquelle" Then

                ' get the datasource
                Dim ds As TORTERIODataSource = XMLProject.ActiveProject.GetDataSource(cmdDataSources.Text)
                If Not ds Is Nothing Then
                    Try
                        ' pDataSource is replaced first, so selecting a table below lists the
                        ' columns of this source. The Finally block always closes the connection
                        ' and ignores errors from closing.
                        pDataSource = ds
                        If ds.OpenConnection Then

                            ' get the tables of the Project
                            Dim DT As DataTable = ds.GetTables

                            For Each R As DataRow In DT.Rows

                                ' add the table name into the listcontrol
                                cmbTables.Items.Add(R("TABLE_NAME"))
                            Next
                            If DT.Rows.Count > 0 Then cmbTables.SelectedIndex = 0

                        End If
                    Catch ex As Exception

                    Finally
                        ' close the connection
                        Try
                            ds.CloseConnection()
                        Catch ex As Exception

                        End Try
                    End Try
                End If

            Else
                ' Suppresses cmbTables_SelectedIndexChanged while the table list is emptied.
                pDropEvent = True

                cmbTables.Items.Clear()
                cmbTables.Enabled = False
                pDropEvent = False
            End If
        End If
    End Sub

    ''' <summary>
    ''' Loads the chosen table through the current pDataSource only to read its column names into
    ''' the column list. The first column is then selected.
    ''' </summary>
    Private Sub cmbTables_SelectedIndexChanged(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles cmbTables.SelectedIndexChanged

        If Not pDropEvent Then

            If Not pDataSource Is Nothing Then
                Dim DT As DataTable = Nothing
                DT = pDataSource.GetDataTable(cmbTables.Text)
                cmdCols.Items.Clear()
                cmdCols.Enabled = True
                If DT IsNot Nothing Then
                    ' loop thru all the columns
                    For Each Col As DataColumn In DT.Columns
                        ' add the column namein the listcontrol
                        cmdCols.Items.Add(Col.ColumnName)
                    Next
                    cmdCols.SelectedIndex = 0
                End If
            End If

        End If

    End Sub

    Private Sub cmdCols_SelectedIndexChanged(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles cmdCols.SelectedIndexChanged

    End Sub

    ''' <summary>
    ''' The first grid object holds only the data source property. Tag properties appear once the
    ''' polling thread started here finds tags.
    ''' </summary>
    Private Sub InitQuery()

        Dim tDSConfig As New TORTERIOTypeDescriptor
        AddDSProperty(tDSConfig)
        prgDSConfig.SelectedObject = tDSConfig
        GenerateAutoComplete()
        pSearchThread = New Thread(AddressOf ThemeFieldTagFinder)
        pSearchThread.Start()
    End Sub

    ''' <summary>
    ''' Offers "&lt;keine&gt;" plus every source name as a semicolon-separated choice list, for
    ''' example "&lt;keine&gt;;A;B;" for sources A and B. It preselects the current pDataSource, and
    ''' routes later edits to SelectedDataSourceChanged.
    ''' </summary>
    Private Sub AddDSProperty(ByRef tDSConfig As TORTERIOTypeDescriptor)
        If Not XMLProject.ActiveProject Is Nothing AndAlso Not XMLProject.ActiveProject.DataSources Is Nothing Then
            Dim DSConverter As New StringSepSelectConverter

            DSConverter.StdValues = "<keine>;"
            For Each ds As TORTERIODataSource In XMLProject.ActiveProject.DataSources
                DSConverter.StdValues += ds.Name & ";"
            Next

            If pDataSource Is Nothing Then
                tDSConfig.AddProperty("Datenquelle", "Datenquelle", GetType(System.String), "Eine Datenquelle die eine Verbindung zu einer Datenbank für eine Abfrage bereitstellt.", "<keine>", "Datenquellen", DSConverter, False, False)
            Else
                tDSConfig.AddProperty("Datenquelle", "Datenquelle", GetType(System.String), "Eine Datenquelle die eine Verbindung zu einer Datenbank für eine Abfrage bereitstellt.", pDataSource.Name, "Datenquellen", DSConverter, False, False)
            End If

            AddHandler tDSConfig.PropertyValueChanged, AddressOf SelectedDataSourceChanged
        End If
    End Sub
    ''' <summary>
    ''' Handles edits in the property grid. A change of the data source property replaces
    ''' pDataSource, and if the lookup fails it becomes Nothing. Any other property is a tag, and
    ''' its new value replaces that tag's entry in pLastFound.
    ''' </summary>
    Private Sub SelectedDataSourceChanged(ByVal sender As Object, ByVal e As System.ComponentModel.PropertyChangedEventArgs)

        If e.PropertyName = "Datenquelle" Then
            Dim pr As TORTERIOTypeDescriptor.cTORTERIOProperty = DirectCast(sender, TORTERIOTypeDescriptor.cTORTERIOProperty)

            Dim DS As String = CStr(pr.GetValue(pr.ParentDescriptor))
            Try
                pDataSource = XMLProject.ActiveProject.GetDataSource(DS)

            Catch ex As Exception
                pDataSource = Nothing
            End Try

        Else
            Try
                Dim pr As TORTERIOTypeDescriptor.cTORTERIOProperty = DirectCast(sender, TORTERIOTypeDescriptor.cTORTERIOProperty)

                Dim Entry As String = CStr(pr.GetValue(pr.ParentDescriptor))
                ' Fails and is ignored while pLastFound is still Nothing. If the value is set to
                ' an empty string, the next poll sees an empty entry and rebuilds the grid.
                pLastFound.Set(e.PropertyName, Entry)
            Catch ex As Exception

            End Try
        End If

    End Sub

    Private Sub cmdExcecuteQuery_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles cmdExcecuteQuery.Click
        ' execute the query
        If pDataSource IsNot Nothing Then
            Try
                pDataSource.OpenConnection()
                Dim SQL As String = txtQuery.Text
                Dim rx As Regex

                ' Each tag is used directly as a regex pattern. Angle brackets and word characters
                ' are literal there, so "<Id>" with value 5 turns "WHERE id = <Id>" into "WHERE id
                ' = 5". Only this preview run is changed: OK stores the query with its tags.
                For Each item As String In pLastFound
                    rx = New Regex(item)
                    SQL = rx.Replace(SQL, pLastFound.Item(item))
                Next
                dgResult.DataSource = pDataSource.RunQuery(SQL)

                pDataSource.CloseConnection()

            Catch ex As Exception
                MsgBox(ex.ToString)
            End Try
        End If
        txtAutoComp.Visible = False
    End Sub

    Private Sub GenerateAutoComplete()

    End Sub

    Private Sub txtQuery_KeyDown(ByVal sender As Object, ByVal e As System.Windows.Forms.KeyEventArgs) Handles txtQuery.KeyDown

    End Sub

    ''' <summary>
    ''' Runs on its own thread until aborted. Errors in a pass are ignored and the next pass follows
    ''' after 300 ms.
    ''' </summary>
    Private Sub ThemeFieldTagFinder()
        Dim CatFieldConfig As String = "Textmarkenersatzwerte"

        Dim DoRefresh As Boolean

        Do
            Try
                ' The text box belongs to the UI thread, so its text is read there.
                Dim TempData As String = CStr(MyBase.Invoke(New Func(Of String)(Function() Me.txtQuery.Text)))
                Dim dsConfig As New TORTERIOTypeDescriptor
                ' A tag is a run of word characters in angle brackets, such as <Kunde>. "<a b>"
                ' does not match.
                Const TagPattern As String = "(?<Fields><\w+>)"

                Dim TagRegEx As New Regex(TagPattern)

                Dim m As Match = TagRegEx.Match(TempData)

                DoRefresh = False
                Dim tBuffer As New Collections.Specialized.NameValueCollection
                While m.Success
                    If tBuffer(m.Value) Is Nothing Then
                        ' Only the first occurrence of a tag is kept, so "<A> and <A>" yields one
                        ' property. The stored value is never empty: "Found" for a tag without
                        ' a value yet, otherwise the value entered for it.
                        tBuffer.Add(m.Value, If(pLastFound Is Nothing OrElse pLastFound(m.Value) & "" = "", "Found", pLastFound(m.Value)))
                        dsConfig.AddProperty(m.Value, m.Value, GetType(System.String), "Ersatzwert.", "", CatFieldConfig, False, False)
                    End If
                    m = m.NextMatch()
                End While

                If pLastFound Is Nothing Then
                    pLastFound = New Collections.Specialized.NameValueCollection
                End If

                ' The grid is rebuilt when the number of distinct tags differs, or when any
                ' current tag has no value or an empty value in pLastFound. Since tBuffer never
                ' stores an empty value, an unchanged query leads to no further rebuilds.
                If pLastFound.Count <> tBuffer.Count Then
                    DoRefresh = True
                End If

                If Not DoRefresh Then
                    For Each key As String In tBuffer
                        If pLastFound(key) Is Nothing OrElse pLastFound.Item(key).ToString.Length = 0 Then
                            DoRefresh = True
                            Exit For
                        End If
                    Next
                End If


                If DoRefresh Then
                    dsConfig = New TORTERIOTypeDescriptor
                    AddDSProperty(dsConfig)
                    For Each key As String In tBuffer
                        ' Takes the value from the previous pLastFound, so tags already filled
                        ' keep their value in the new grid. New tags start empty, because & ""
                        ' turns Nothing into "".
                        Dim value As String = pLastFound.Item(key) & ""
                        dsConfig.AddProperty(key, key, GetType(System.String), "Ersatzwert.", value, CatFieldConfig, False, False)

                    Next
                    pNewDSConfig = dsConfig
                    ' Invoke waits until DSSetter has run on the UI thread, so the grid shows the
                    ' new object before pLastFound is replaced.
                    MyBase.Invoke(New EventHandler(AddressOf DSSetter))
                    pLastFound = tBuffer

                End If

            Catch ex As Exception
            End Try
            Thread.Sleep(300)
        Loop

    End Sub

    Private Sub DSSetter(ByVal sender As Object, ByVal e As EventArgs)

        prgDSConfig.SelectedObject = pNewDSConfig
    End Sub

    ''' <summary>
    ''' Builds a new binding from the active tab. The single tab becomes a query binding, so column
    ''' Name and table T give "SELECT Name FROM T", and it is only set when all three lists have
    ''' text. The query tab needs a data source, otherwise it warns and stays open. Concatenation is
    ''' added for any tab. If an exception occurs, DataString and DataBinding keep their old values,
    ''' but the form still closes.
    ''' </summary>
    Private Sub cmdOK_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles cmdOK.Click
        Dim nDataBinding As New TORTERIODataBinding
        Try
            Select Case tabMain.SelectedTab.Name
                Case tpSingle.Name
                    If Not cmdDataSources.Text.Trim.Length = 0 AndAlso Not cmbTables.Text.Trim.Length = 0 AndAlso Not cmdCols.Text.Trim.Length = 0 Then
                        ' create query to get 1 field 1 line
                        nDataBinding.DSN = cmdDataSources.Text
                        nDataBinding.Type = TORTERIODataBinding.TORTERIODataBindingType.Query
                        nDataBinding.SQL = "SELECT " & cmdCols.Text & " FROM " & cmbTables.Text
                    End If
                Case tpMultiDepend.Name

                Case tpQuery.Name
                    If pDataSource Is Nothing Then
                        MsgBox("Bitte wählen Sie eine Datenquelle für die Abfrage aus.", MsgBoxStyle.Exclamation, "Datenanbindung...")
                        Exit Sub
                    End If
                    nDataBinding.DSN = pDataSource.Name
                    nDataBinding.Type = TORTERIODataBinding.TORTERIODataBindingType.Query
                    nDataBinding.SQL = txtQuery.Text
            End Select


            If chkConcat.Checked Then
                nDataBinding.Concat = True
                nDataBinding.ConChar = txtConChar.Text
            End If

            ' finally set the datastring
            pDataString = nDataBinding.GetBindingString
            pDataBinding = nDataBinding
        Catch ex As Exception

        End Try
        Me.Close()
    End Sub

    Private Sub cmdCancel_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles cmdCancel.Click
        Me.Close()
    End Sub

    Private Sub cmdResetDatabinding_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles cmdResetDatabinding.Click
        ' After confirmation, DataString becomes empty and DataBinding a fresh object, so the
        ' caller sees the binding removed.
        If MsgBox("Achtung, die definitionen für die Datenanbindung gehen verloren! Wollen Sie die Werte wirklich zurücksetzen?", CType(vbQuestion + vbYesNo, Microsoft.VisualBasic.MsgBoxStyle), "Datenanbindung...") = MsgBoxResult.Yes Then
            pDataString = ""
            pDataBinding = New TORTERIODataBinding
            Me.Close()
        End If
    End Sub

    Private Sub cmdSetConcatChar_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles cmdSetConcatChar.Click
        Dim sel As Integer = cmbConChars.SelectedIndex

        ' Only the first entry is handled, and it appends a line break to the separator text.
        ' Other selections leave the text unchanged.
        If sel = 0 Then
            txtConChar.Text &= vbCrLf
        End If

    End Sub
End Class
