Imports System.ComponentModel
Imports System.Data.Common
Imports System.Data.SqlClient
Imports System.IO
Imports System.Reflection
Imports TORTERIO.XMLStructure.XMLDocument

''' <summary>One SQL Server stand-in for the class: table Kunden (Anna in Bonn, Bert in Koeln), view KundenBonn, procedures KundeVon and Buche.</summary>
Public Class StandInFixture
    Implements IDisposable
    Public ReadOnly Dir As String = NewFolder()
    Public ReadOnly Srv As SqlServerStandIn.Server

    Public Sub New()
        ' Port 0 is passed in; NewSource reads the port actually in use from Srv.Port after Start.
        Srv = New SqlServerStandIn.Server(0, Path.Combine(Dir, "a.db"), "sa", "pw")
        Srv.Start()
        Dim ds As TORTERIOSqlServerDS = NewSource("Setup")
        ' These are the rows every test reads. The two customers live in different cities, so a
        ' filter by city returns one name each. Buchung starts empty for the writing test.
        ds.ExcecuteNonQuery("CREATE TABLE Kunden (id int, name nvarchar(50), ort nvarchar(50)); INSERT INTO Kunden VALUES (1, N'Anna', N'Bonn'); " &
                            "INSERT INTO Kunden VALUES (2, N'Bert', N'Koeln'); CREATE TABLE Buchung (id int, text nvarchar(max)); CREATE VIEW KundenBonn AS SELECT name FROM Kunden WHERE ort = 'Bonn'")
        ds.ExcecuteNonQuery("CREATE PROCEDURE KundeVon @ort nvarchar(50) AS SELECT name FROM Kunden WHERE ort = @ort")
        ds.ExcecuteNonQuery("CREATE PROCEDURE Buche @id int, @text nvarchar(max) AS INSERT INTO Buchung VALUES (@id, @text)")
    End Sub

    ''' <summary>A source for the stand-in listening on port (default: this one), user sa.</summary>
    Public Function NewSource(name As String, Optional port As Integer = 0, Optional pw As String = "pw") As TORTERIOSqlServerDS
        ' The server is given in the "host,port" form that SQL Server clients accept. Port 0 means
        ' this fixture's own server.
        Return New TORTERIOSqlServerDS("127.0.0.1," & If(port = 0, Srv.Port, port), "db", "sa", pw) With {.Name = name}
    End Function

    Public Sub Dispose() Implements IDisposable.Dispose
        Srv.Stop()
    End Sub
End Class

''' <summary>SQL Server data sources: the wizard, the project's source list, the data source's calls and field bindings.</summary>
Public Class DataSourceTests
    Implements IClassFixture(Of StandInFixture)
    ''' <summary>
    ''' xUnit passes one fixture to every test of the class, so all tests share the same server and
    ''' data.
    ''' </summary>
    Private ReadOnly Fx As StandInFixture

    Public Sub New(fx As StandInFixture)
        Me.Fx = fx
    End Sub

    ''' <summary>Runs run with a dialog handler; each library form it opens gets the next step, run after the timer tick so that
    ''' forms the step opens are answered too; message boxes are accepted and their texts returned.</summary>
    Private Shared Function Drive(run As Action(Of Action(Of Form)), ParamArray steps As Action(Of Form)()) As List(Of String)
        Dim msgs As New List(Of String), todo As New Queue(Of Action(Of Form))(steps)
        run(Sub(f)
                ' A form from the Windows Forms assembly itself is taken to be a message box. Its
                ' text is read from the non-public field msgbox_text, which must exist on that
                ' type at run time.
                If f.GetType.Assembly Is GetType(Form).Assembly Then
                    msgs.Add(CStr(f.GetType.GetField("msgbox_text", BindingFlags.NonPublic Or BindingFlags.Instance).GetValue(f)))
                    Accept(f)
                Else
                    Dim s As Action(Of Form) = todo.Dequeue()
                    ' BeginInvoke posts the step so it runs once the form's message loop is
                    ' running. A modal form the step opens then reaches this handler as well.
                    f.BeginInvoke(New MethodInvoker(Sub() s(f)))
                End If
            End Sub)
        ' Every step must have been used; fewer forms than steps fails here.
        Assert.Empty(todo)
        Return msgs
    End Function

    Private Shared Sub Click(f As Form, ParamArray buttons As String())
        For Each b As String In buttons
            Find(Of Button)(f, b).PerformClick()
        Next
    End Sub

    ''' <summary>Fills the wizard's SQL Server fields.</summary>
    Private Shared Sub Fill(f As Form, name As String, port As Integer, pw As String)
        ' Index 1 is the SQL Server entry, and the server goes into txtMDBPath as "host,port".
        Find(Of ComboBox)(f, "cmbDataSourceType").SelectedIndex = 1
        Find(Of TextBox)(f, "txtConnName").Text = name
        Find(Of TextBox)(f, "txtMDBPath").Text = "127.0.0.1," & port
        Find(Of TextBox)(f, "txtDefDb").Text = "db"
        Find(Of TextBox)(f, "txtUser").Text = "sa"
        Find(Of TextBox)(f, "txtPassWd").Text = pw
    End Sub

    Private Shared Function Col(t As DataTable, name As String) As Object()
        Return t.Rows.Cast(Of DataRow).Select(Function(r) r(name)).ToArray()
    End Function

    <Fact> Public Sub WizardKeepsTestedSourceWithItsFailSaveServerAndRefusesBadOnes()
        Dim first As New SqlServerStandIn.Server(0, Path.Combine(Fx.Dir, "b.db"), "sa", "pw")
        first.Start()
        Dim wiz As New FDataSourceWiz
        Dim msgs = Drive(Sub(h) WithDialogs(Sub() wiz.ShowDialog(), h),
                         Sub(f)
                             Fill(f, "Haupt", first.Port, "pw")
                             ' cmdFailSaveServer opens a second wizard, answered by the next step.
                             ' After that wizard closes, the test and OK finish the first wizard.
                             Click(f, "cmdFailSaveServer", "cmdTestConn", "cmdOK")
                         End Sub,
                         Sub(f)
                             Fill(f, "Reserve", Fx.Srv.Port, "pw")
                             Click(f, "cmdOK")
                         End Sub)
        ' Only the main connection test shows a message; the fail-save wizard's OK shows none.
        Assert.Equal({"Erfolgreich!"}, msgs)
        Assert.Equal(DialogResult.OK, wiz.DialogResult)
        Dim ds = CType(wiz.DataSource, TORTERIOSqlServerDS)
        ' FailSaveConnectionAviable holds the text "Ja", and the fail-save server is the one
        ' filled in the second wizard.
        Assert.Equal({"Haupt", "Ja", "127.0.0.1," & Fx.Srv.Port}, {ds.Name, ds.FailSaveConnectionAviable, ds.FailSaveConnection.ServerName})
        ' The first server goes away (its port closed, its pooled connections dropped); the fail-save server answers instead.
        first.Stop()
        SqlConnection.ClearAllPools()
        ' The main server is gone, so these rows can only come through the fail-save connection.
        Assert.Equal({"Anna", "Bert"}, Col(ds.GetDataTable("Kunden"), "name"))

        ' A wrong password, then a name with a blank: each test is reported, OK refuses, nothing is kept.
        wiz = New FDataSourceWiz
        msgs = Drive(Sub(h) WithDialogs(Sub() wiz.ShowDialog(), h),
                     Sub(f)
                         Fill(f, "Haupt", Fx.Srv.Port, "falsch")
                         Click(f, "cmdTestConn")
                         Fill(f, "Haupt 2", Fx.Srv.Port, "pw")
                         ' The second test fails too, OK is refused, and Cancel closes the wizard.
                         Click(f, "cmdTestConn", "cmdOK", "cmdCancel")
                     End Sub)
        ' There are four messages: the login error, the invalid name ("Haupt 2" contains a blank),
        ' a failed test without server detail, and OK's refusal.
        Assert.Equal(4, msgs.Count)
        Assert.StartsWith("Nicht Erfolgreich! " & vbCrLf & "Login failed for user 'sa'.", msgs(0))
        Assert.StartsWith("Der angegebene Name für die Verbindung ist leider nicht gültig!", msgs(1))
        Assert.Equal({"Nicht Erfolgreich! ", "Datenquelle konnte nicht erfolgreich getestet werden!"}, msgs.Skip(2))
        Assert.Null(wiz.DataSource)

        ' Edit: the fail-save wizard has no fail-save button and its Abbrechen keeps the fail-save; a wrong main password fails.
        Dim offered As Boolean = True
        ' Setting DataSource before the dialog opens makes the wizard edit ds.
        wiz = New FDataSourceWiz With {.DataSource = ds}
        msgs = Drive(Sub(h) WithDialogs(Sub() wiz.ShowDialog(), h),
                     Sub(f)
                         ' The fail-save wizard opened here is answered by step two. Step one then
                         ' continues with a failing and a passing main password before OK.
                         Click(f, "cmdFailSaveServer")
                         Fill(f, "Haupt", Fx.Srv.Port, "falsch")
                         Click(f, "cmdTestConn")
                         Fill(f, "Haupt", Fx.Srv.Port, "pw")
                         Click(f, "cmdOK")
                     End Sub,
                     Sub(f)
                         offered = Find(Of Button)(f, "cmdFailSaveServer").Visible
                         Click(f, "cmdCancel")
                     End Sub)
        Assert.False(offered)
        Assert.StartsWith("Nicht Erfolgreich!", Assert.Single(msgs))
        ' Cancel in the fail-save wizard left the fail-save server already configured in place.
        Assert.Equal("127.0.0.1," & Fx.Srv.Port, CType(wiz.DataSource, TORTERIOSqlServerDS).FailSaveConnection.ServerName)
    End Sub

    <Fact> Public Sub ProjectGridListsAddsEditsAndDeletesSources()
        Dim p As XMLProject = ActiveProject("G9", "P9")
        p.DataSources = New ArrayList From {Fx.NewSource("Alt"), Fx.NewSource("Zwei")}
        Dim listed As String() = Nothing, shown As Object = Nothing, editing As String = Nothing, after As String() = Nothing
        ' Edit opens the project's Datenquellen editor. The steps answer, in order, the list form,
        ' the wizard for a new source and the wizard for editing one.
        Drive(Sub(h) Edit(p, "Datenquellen", h),
              Sub(f)
                  Dim tree = Find(Of TreeView)(f, "trvDataSources")
                  listed = tree.Nodes.Cast(Of TreeNode).Select(Function(n) n.Text).ToArray()
                  shown = GridRow(Find(Of PropertyGrid)(f, "prgDSProp"), "Server Name").Value
                  Click(f, "cmdAddDatasource")
                  ' After the add, the nodes are Alt, Zwei, Neu. Editing Nodes(1) renames Zwei to
                  ' Erst, and deleting Nodes(0) removes Alt, which leaves Erst and Neu.
                  tree.SelectedNode = tree.Nodes(1)
                  Click(f, "cmdEdit")
                  tree.SelectedNode = tree.Nodes(0)
                  tree.ContextMenuStrip.Items("LöschenToolStripMenuItem").PerformClick()
                  after = tree.Nodes.Cast(Of TreeNode).Select(Function(n) n.Text).ToArray()
                  Click(f, "cmdOK")
              End Sub,
              Sub(f)
                  Fill(f, "Neu", Fx.Srv.Port, "pw")
                  Click(f, "cmdOK")
              End Sub,
              Sub(f)
                  ' The edit wizard opens already filled with the selected source's name and
                  ' server.
                  editing = Find(Of TextBox)(f, "txtConnName").Text & "@" & Find(Of TextBox)(f, "txtMDBPath").Text
                  Find(Of TextBox)(f, "txtConnName").Text = "Erst"
                  Find(Of TextBox)(f, "txtDefDb").Text = "andere"
                  Click(f, "cmdOK")
              End Sub)
        Assert.Equal({"Alt", "Zwei"}, listed)
        Assert.Equal("127.0.0.1," & Fx.Srv.Port, shown)
        Assert.Equal("Zwei@127.0.0.1," & Fx.Srv.Port, editing)
        Assert.Equal({"Erst", "Neu"}, after)
        Assert.Equal({"Erst", "Neu"}, p.DataSources.Cast(Of TORTERIOSqlServerDS).Select(Function(d) d.Name))
        ' The changes made in the edit wizard reach the source object that the project keeps.
        Assert.Equal("andere", CType(p.DataSources(0), TORTERIOSqlServerDS).DefaultDatabase)
    End Sub

    <Fact> Public Sub SqlServerSourceReadsCatalogTablesAndValues()
        Dim ds = Fx.NewSource("Lesen")
        Assert.True(ds.OpenConnection())
        Assert.Contains("Kunden", Col(ds.GetTables(), "TABLE_NAME"))
        ' GetTables lists base tables only; views come from GetViews.
        Assert.DoesNotContain("KundenBonn", Col(ds.GetTables(), "TABLE_NAME"))
        Assert.Equal({"KundenBonn"}, Col(ds.GetViews(), "TABLE_NAME"))
        Assert.Equal({"id", "name", "ort"}, Col(ds.GetColumns("Kunden"), "COLUMN_NAME"))
        ' The source's default member takes SQL and returns a reader, which Using disposes.
        Using rd As DbDataReader = ds("SELECT name FROM Kunden ORDER BY id")
            Assert.True(rd.Read())
            Assert.Equal("Anna", rd(0))
        End Using
        Assert.Equal({"Anna", "Bert"}, Col(ds.GetDataCol("Kunden", "name"), "name")) ' leaves the caller's connection open
        Assert.Equal({"KundenBonn"}, Col(ds.GetViews(), "TABLE_NAME"))
        ds.CloseConnection()
        ' GetDataTable accepts a schema-qualified table name.
        Assert.Equal(2, ds.GetDataTable("dbo.Kunden").Rows.Count)
        Assert.Equal({"Anna", "Bert"}, Col(ds.GetDataCol("Kunden", "name"), "name"))
        Assert.Equal(2, ds.RunQuery("SELECT * FROM Kunden").Rows.Count)
        Assert.Equal("Bert", ds.RunQuery("SELECT name FROM Kunden WHERE id = @id", ds.GetNewParameter("@id", 2)).Rows(0)(0))
        ' GetValue takes a value from the first row, either by column name or by index. Without a
        ' column it returns the first column.
        Assert.Equal("Bonn", ds.GetValue("SELECT name, ort FROM Kunden ORDER BY id", "ort"))
        Assert.Equal("Anna", ds.GetValue("SELECT name, ort FROM Kunden ORDER BY id", 0))
        Assert.Equal(2, CInt(ds.GetValue("SELECT count(*) FROM Kunden")))
        Assert.Equal("Koeln", ds.GetValue("SELECT ort FROM Kunden WHERE id = @id", ds.GetNewParameter("@id", 2)))
        Assert.Equal("Bert", ds.GetFirstRow("SELECT * FROM Kunden ORDER BY id DESC")("name"))
        ' A query with no row gives Nothing rather than an exception.
        Assert.Null(ds.GetFirstRow("SELECT * FROM Kunden WHERE id = 9"))
    End Sub

    <Fact> Public Sub SqlServerSourceWritesAndRunsProceduresAlsoInATransaction()
        Dim ds = Fx.NewSource("Schreiben")
        Dim P = Function(name As String, value As Object) ds.GetNewParameter(name, value)
        Assert.True(ds.ExcecuteNonQuery("INSERT INTO Buchung VALUES (1, 'a')"))
        Assert.True(ds.ExcecuteNonQuery("INSERT INTO Buchung VALUES (@id, @text)", P("@id", 2), P("@text", "b")))
        ds.ExcecuteProcedure("Buche", P("@id", 3), P("@text", "c"))
        Assert.Equal({"Anna"}, Col(ds.ExcecuteProcedureQuery("KundeVon", P("@ort", "Bonn")), "name"))
        Assert.Equal("Bert", ds.ExcecuteProcedureSkalar("KundeVon", P("@ort", "Koeln")))

        Assert.True(ds.OpenConnection())
        ' Transactions come from the source's Connection, so OpenConnection has to run first and
        ' CloseConnection only after the last commit.
        Dim tr As DbTransaction = ds.Connection.BeginTransaction()
        Assert.True(ds.ExcecuteNonQueryTrans("INSERT INTO Buchung VALUES (@id, 'd')", tr, P("@id", 4)))
        ds.ExcecuteProcedure("Buche", tr, P("@id", 5), P("@text", "e"))
        ' The rollback drops ids 4 and 5, while 6 and 7 are committed. Together with 1 to 3
        ' written outside any transaction, this gives the final list.
        tr.Rollback()
        tr = ds.Connection.BeginTransaction()
        ds.ExcecuteProcedure("Buche", tr, P("@id", 6), P("@text", "f"))
        ' A scalar procedure call can also read inside an open transaction.
        Assert.Equal("Anna", ds.ExcecuteProcedureSkalar("KundeVon", tr, P("@ort", "Bonn")))
        tr.Commit()
        tr = ds.Connection.BeginTransaction()
        ds.ExcecuteProcedure("Buche", tr, P("@id", 7), P("@text", "g"))
        Assert.Equal({"Bert"}, Col(ds.ExcecuteProcedureQuery("KundeVon", tr, P("@ort", "Koeln")), "name"))
        tr.Commit()
        ds.CloseConnection()
        Assert.Equal({1, 2, 3, 6, 7}, Col(ds.RunQuery("SELECT id FROM Buchung ORDER BY id"), "id").Select(Function(v) CInt(v)))
    End Sub

    <Fact> Public Sub SqlErrorsAreReportedAndTheSourceStaysUsable()
        Dim ds = Fx.NewSource("Fehler")
        ' Statement errors reach the caller as SqlException. GetDataTable on a missing table gives
        ' Nothing instead.
        Assert.Throws(Of SqlException)(Function() ds.RunQuery("SELECT nix FROM Kunden"))
        Assert.Throws(Of SqlException)(Function() ds.ExcecuteNonQuery("UPDATE Fehlt SET a = 1"))
        Assert.Throws(Of SqlException)(Sub() ds.ExcecuteProcedure("Fehlt"))
        Assert.Null(ds.GetDataTable("Fehlt"))
        ' After these errors the same source still runs queries.
        Assert.Equal(2, ds.RunQuery("SELECT * FROM Kunden").Rows.Count)
        ' Logins refused, also with an empty password: OpenConnection says False and keeps the server's error.
        For Each pw As String In {"falsch", ""}
            Dim bad = Fx.NewSource("Falsch", pw:=pw)
            Assert.False(bad.OpenConnection())
            ' 18456 is SQL Server's login-failed error number, kept in LastError.
            Assert.Equal(18456, CType(bad.LastError, SqlException).Number)
        Next
    End Sub

    <Fact> Public Sub SelectorBindsFieldsAndNodesTakeTheirChoicesFromTheDatabase()
        ' The source registered as "Main" in the active project is the one the selector offers.
        ActiveProject("G9", "P9").DataSources = New ArrayList From {Fx.NewSource("Main")}
        Dim doc As XMLDoc = UseDoc()
        Dim theme As TORTERIOTheme = NewTheme(doc, "Kunde")
        AddField(theme, "Name", TORTERIOTheme.ThemeFieldDataTyp.ChoiceField)
        AddField(theme, "Ort", TORTERIOTheme.ThemeFieldDataTyp.DBField, editor:="Auswahl")

        Dim columns As Object() = Nothing, tried As Object = Nothing
        ' Clicks a field's DataSource cell by raising OnCellMouseClick with a left-button event.
        ' Each click opens the binding selector, which takes one step.
        Dim clickCell = Sub(f As Form, field As String)
                            Dim g = Find(Of DataGridView)(f, "dgFields")
                            Dim row = g.Rows.Cast(Of DataGridViewRow).First(Function(r) CStr(r.Cells(TORTERIOTheme.ThemeFieldCols.Name).Value) = field)
                            Dim e As New DataGridViewCellMouseEventArgs(g.Columns(TORTERIOTheme.ThemeFieldCols.DataSource).Index, row.Index, 0, 0, New MouseEventArgs(MouseButtons.Left, 1, 0, 0, 0))
                            Raise(g, "OnCellMouseClick", e)
                        End Sub
        ' The steps answer the field grid, then the selector for Name and the selector for Ort.
        Dim msgs = Drive(Sub(h) Edit(theme, "Felder", h),
                         Sub(f)
                             clickCell(f, "Name")
                             clickCell(f, "Ort")
                             Click(f, "cmdOK")
                         End Sub,
                         Sub(f)
                             ' Einfach: source, table, column.
                             Find(Of ComboBox)(f, "cmdDataSources").SelectedItem = "Main"
                             Find(Of ComboBox)(f, "cmbTables").SelectedItem = "Kunden"
                             ' The columns offered for the chosen table, captured before one is
                             ' picked.
                             columns = Find(Of ComboBox)(f, "cmdCols").Items.Cast(Of Object).ToArray()
                             Find(Of ComboBox)(f, "cmdCols").SelectedItem = "name"
                             Click(f, "cmdOK")
                         End Sub,
                         Sub(f)
                             ' Abfrage: the <Name> mark gets a property for its value once the form has seen it.
                             Dim tabs = Find(Of TabControl)(f, "tabMain")
                             tabs.SelectedTab = tabs.TabPages("tpQuery")
                             Find(Of TextBox)(f, "txtQuery").Text = "SELECT ort FROM Kunden WHERE name = '<Name>'"
                             Dim grid = Find(Of PropertyGrid)(f, "prgDSConfig")
                             ' The mark's property appears only after the form has reacted to the
                             ' new text, so Pump waits for it.
                             Pump(Function() TypeDescriptor.GetProperties(grid.SelectedObject)("<Name>") IsNot Nothing)
                             Click(f, "cmdOK") ' no source yet: a message, the form stays open
                             Dim props = TypeDescriptor.GetProperties(grid.SelectedObject)
                             props("Datenquelle").SetValue(grid.SelectedObject, "Main")
                             props("<Name>").SetValue(grid.SelectedObject, "Bert")
                             ' A second mark rebuilds the properties; the value entered for <Name> stays.
                             Find(Of TextBox)(f, "txtQuery").Text &= " OR name = '<Vorname>'"
                             Pump(Function() TypeDescriptor.GetProperties(grid.SelectedObject)("<Vorname>") IsNot Nothing)
                             Click(f, "cmdExcecuteQuery")
                             ' Takes the first cell of the result's first row, or Nothing for an
                             ' empty result. With <Name> set to Bert this gives Koeln.
                             tried = CType(Find(Of DataGridView)(f, "dgResult").DataSource, DataTable).Select().FirstOrDefault()?(0)
                             Click(f, "cmdOK")
                         End Sub)
        ' The only message comes from the first OK in the query tab.
        Assert.Equal({"Bitte wählen Sie eine Datenquelle für die Abfrage aus."}, msgs)
        Assert.Equal({"id", "name", "ort"}, columns)
        Assert.Equal("Koeln", tried)
        Dim binding As New TORTERIODataBinding
        ' The DataBinding column holds a string that SetBindingString parses into DSN, SQL and
        ' Type.
        binding.SetBindingString(CStr(theme.GetField("Name")(TORTERIOTheme.ThemeFieldCols.DataBinding)))
        ' The simple choice of source, table and column is stored as a Query binding whose SQL
        ' selects that column from that table.
        Assert.Equal({"Main", "Main", "SELECT name FROM Kunden"}, {CStr(theme.GetField("Name")(TORTERIOTheme.ThemeFieldCols.DataSource)), binding.DSN, binding.SQL})
        Assert.Equal(TORTERIODataBinding.TORTERIODataBindingType.Query, binding.Type)
        binding.SetBindingString(CStr(theme.GetField("Ort")(TORTERIOTheme.ThemeFieldCols.DataBinding)))
        Assert.Equal({"Main", "SELECT ort FROM Kunden WHERE name = '<Name>' OR name = '<Vorname>'"}, {binding.DSN, binding.SQL})
        ' The node's values replace the marks; SQL's <> operator is no mark.
        binding.SQL = "SELECT ort FROM Kunden WHERE ort <> 'Bonn' AND name = '<Name>'"
        binding.ReplaceTagMarks(New Specialized.NameValueCollection From {{"Name", "Bert"}})
        Assert.Equal("SELECT ort FROM Kunden WHERE ort <> 'Bonn' AND name = 'Bert'", binding.SQL)

        ' The bound choice field's list is filled from the database, and the node's grid offers it;
        ' the query field's list follows the node's own Name.
        Assert.Equal("Anna;Bert;", theme.GetField("Name")(TORTERIOTheme.ThemeFieldCols.StdValue))
        Dim node As TORTERIOGraphNode = AddNode(doc, "K1", "Kunde", values:={"Name=Bert"})
        Using grid As New PropertyGrid With {.SelectedObject = node.ThemeFieldValues}
            Dim choices = Function(label As String)
                              Dim item = GridRow(grid, label)
                              Return item.PropertyDescriptor.Converter.GetStandardValues(CType(item, ITypeDescriptorContext)).Cast(Of Object).ToArray()
                          End Function
            Assert.Equal({"Anna", "Bert"}, choices("Name"))
            ' The Ort query runs with K1's Name, Bert, and yields only Koeln, which is also the
            ' value shown.
            Assert.Equal({"Koeln"}, choices("Ort"))
            Assert.Equal("Koeln", GridRow(grid, "Ort").Value)
        End Using

        ' Datenbindung aufheben: the field no longer names the source.
        Drive(Sub(h) Edit(theme, "Felder", h),
              Sub(f)
                  ' Step one opens the selector for Name, and step two resets its binding there.
                  clickCell(f, "Name")
                  Click(f, "cmdOK")
              End Sub,
              Sub(f) Click(f, "cmdResetDatabinding"))
        ' After the reset, DataSource holds an empty string.
        Assert.Equal("", theme.GetField("Name")(TORTERIOTheme.ThemeFieldCols.DataSource).ToString)
    End Sub
End Class
