Imports System.ComponentModel
Imports System.IO
Imports TORTERIO.XMLStructure.XMLDocument

''' <summary>A theme's queries against the SQL Server stand-in: kept in FQueryEditor, run for a node, written back from its grid.</summary>
Public Class QueryTests
    Implements IDisposable
    ''' <summary>
    ''' Path of a fresh temporary file that the server below is given; Dispose deletes it after the
    ''' server has stopped.
    ''' </summary>
    Private ReadOnly DbFile As String = Path.GetTempFileName()
    ''' <summary>
    ''' Built with port 0; the data source is made from Server.Port only after Start, so Start must
    ''' run before the connection string is composed.
    ''' </summary>
    Private ReadOnly Server As New SqlServerStandIn.Server(0, DbFile, "sa", "pw")
    Private ReadOnly DS As TORTERIOSqlServerDS
    Private ReadOnly Theme As TORTERIOTheme
    Private ReadOnly Node As TORTERIOGraphNode
    Private ReadOnly Adr As New TORTERIOQuery("adr", "SELECT id, plz FROM adr WHERE id = [@Nr]") With
        {.UpdateSql = "UPDATE adr SET <CurrentPropertyName> = <CurrentPropertyValue> WHERE id = [@Nr]"}

    ''' <summary>Project "Abfragen" with the data source (table adr: ids 1-3), theme "Adresse" (Nr, DB field Plz bound to adr.plz,
    ''' queries kd and adr; kd comes first and also has a plz column) and one node with Nr 2.</summary>
    Public Sub New()
        ' Must come first: the data source on the next line reads Server.Port.
        Server.Start()
        DS = New TORTERIOSqlServerDS("127.0.0.1," & Server.Port, "Kunden", "sa", "pw") With {.Name = "Kunden"}
        DS.ExcecuteNonQuery("CREATE TABLE adr (id int PRIMARY KEY, plz nvarchar(10), ort nvarchar(40))")
        ' Row 2 (plz 20095) is the one the node with Nr 2 selects; rows 2 and 3 share the ort
        ' Hamburg, which the subquery test relies on.
        DS.ExcecuteNonQuery("INSERT INTO adr VALUES (1, '10115', 'Berlin'), (2, '20095', 'Hamburg'), (3, '22761', 'Hamburg')")
        ' Registers the data source on project "Abfragen"; Dispose clears it again through
        ' XMLProject.XMLProjects("Abfragen").
        ActiveProject("Gruppe", "Abfragen").DataSources = New ArrayList From {DS}
        Dim doc As XMLDoc = UseDoc()
        Theme = NewTheme(doc, "Adresse")
        AddField(Theme, "Nr", "Zahl")
        ' AddField returns the field row; its data field name "adr.plz" names the query adr and
        ' its column plz.
        AddField(Theme, "Plz", "Datenbankfeld")(TORTERIOTheme.ThemeFieldCols.ThemeDataFieldName) = "adr.plz"
        ' kd is listed first and also yields a plz column, so a grid showing 20095 proves the
        ' field is looked up by the query name adr, not by position.
        Theme.Queries = New ArrayList From {New TORTERIOQuery("kd", "SELECT '99999' AS plz"), Adr}
        Node = AddNode(doc, "Haus2", "Adresse", values:={"Nr=2"})
    End Sub

    Public Sub Dispose() Implements IDisposable.Dispose
        ' Tears down in the reverse order of construction: connection, then server, then its file,
        ' then the project registration.
        DS.CloseConnection()
        Server.Stop()
        File.Delete(DbFile)
        CType(XMLProject.XMLProjects("Abfragen"), XMLProject).DataSources = Nothing
    End Sub

    ''' <summary>Clicks the button; each InputBox it opens gets the next answer, every MsgBox is accepted.</summary>
    Private Shared Sub Click(f As Form, button As String, ParamArray answers As String())
        ' Answers are dequeued in the order the input boxes appear; one more input box than
        ' answers makes Dequeue throw InvalidOperationException.
        Dim q As New Queue(Of String)(answers)
        WithDialogs(Sub() Find(Of Button)(f, button).PerformClick(),
                    Sub(d)
                        ' A dialog with a TextBox is taken for an InputBox and gets the next
                        ' answer; a MsgBox has none and is only accepted.
                        Dim box = d.Controls.OfType(Of TextBox).FirstOrDefault()
                        If box IsNot Nothing Then box.Text = q.Dequeue()
                        Accept(d)
                    End Sub)
    End Sub

    Private Shared Function Names(list As IEnumerable) As String
        ' List view items give their Text; any other object gives its Name, bound late, so the
        ' theme's queries kd and adr give "kd,adr".
        Return String.Join(",", list.Cast(Of Object).Select(Function(o) If(TypeOf o Is ListViewItem, o.Text, o.Name)))
    End Function

    ''' <summary>Ends a label edit of the selected first item as the list view does: AfterLabelEdit, then the new text unless cancelled.</summary>
    Private Shared Sub Rename(lst As ListView, label As String)
        ' The label is always applied to Items(0), so callers select item 0 before renaming.
        Dim e As New LabelEditEventArgs(0, label)
        ' WithDialogs accepts the message box the editor shows when it refuses a name.
        WithDialogs(Sub() Raise(lst, "OnAfterLabelEdit", e), AddressOf Accept)
        ' As in the list view, a cancelled edit keeps the old label.
        If Not e.CancelEdit Then lst.Items(0).Text = label
    End Sub

    <Fact> Public Sub EditorAddsRenamesMovesAndDeletesQueries()
        Dim shown As String = Nothing
        Edit(Theme, "Abfragen", Sub(f)
                                    Dim lst = Find(Of ListView)(f, "lstQueries")
                                    ' Start kd, adr; "ort" is appended as a third query.
                                    Click(f, "cmdNew", "ort")
                                    Click(f, "cmdNew", "1x") ' refused with a message
                                    lst.Items(0).Selected = True
                                    Rename(lst, "kunde")
                                    Rename(lst, "k-d") ' refused with a message, the label stays
                                    ' Item 2 is ort; moving it up gives kunde, ort, adr, then
                                    ' cmdDown restores kunde, adr, ort, and deleting item 0 leaves
                                    ' adr, ort.
                                    lst.Items(2).Selected = True
                                    Click(f, "cmdUp")
                                    shown = Names(lst.Items)
                                    Click(f, "cmdDown")
                                    lst.Items(0).Selected = True
                                    Click(f, "cmdDelete")
                                    Find(Of Button)(f, "OK_Button").PerformClick()
                                End Sub)
        Assert.Equal("kunde,ort,adr", shown)
        Assert.Equal("adr,ort", Names(Theme.Queries))
        ' The renamed list holds the same adr instance the test built, so the editor hands back
        ' the original query objects.
        Assert.Same(Adr, Theme.Queries(0))
        Edit(Theme, "Abfragen", Sub(f) ' a deletion, then Abbrechen: "Wollen Sie die Änderungen wirklich verwerfen?" Yes
                                    Find(Of ListView)(f, "lstQueries").Items(0).Selected = True
                                    Click(f, "cmdDelete")
                                    Click(f, "Cancel_Button")
                                End Sub)
        ' Cancel discarded the deletion: the list is what the first OK stored.
        Assert.Equal("adr,ort", Names(Theme.Queries))
    End Sub

    <Fact> Public Sub DesignerOpensWithQuerySqlAndSavesItBack()
        Dim texts As New List(Of String)
        Edit(Theme, "Abfragen", Sub(f)
                                    Dim lst = Find(Of ListView)(f, "lstQueries")
                                    Find(Of Button)(f, "cmdUpdate").PerformClick() ' nothing selected: no designer opens
                                    ' cmdEdit opens the designer on the selected query's SelectSql
                                    ' and cmdUpdate on its UpdateSql; item 1 is adr, and texts
                                    ' keeps what the designer showed before it is overwritten.
                                    For Each b In {"cmdEdit", "cmdUpdate"}
                                        lst.Items(1).Selected = True
                                        Find(Of Button)(f, b).PerformClick()
                                        lst.Items(0).Selected = True ' the save still goes to the query the designer opened
                                        ' Single also checks that the designer of the previous
                                        ' round was closed.
                                        Dim designer = Application.OpenForms.OfType(Of QueryBrowserCore.FMain).Single()
                                        Dim box = Find(Of TextBox)(designer, "txtQuery")
                                        texts.Add(box.Text)
                                        box.Text = b & " [@Nr]"
                                        Find(Of Button)(designer, "cmdSave").PerformClick()
                                        designer.Close()
                                    Next
                                    Find(Of Button)(f, "OK_Button").PerformClick()
                                End Sub)
        Assert.Equal({"SELECT id, plz FROM adr WHERE id = [@Nr]", "UPDATE adr SET <CurrentPropertyName> = <CurrentPropertyValue> WHERE id = [@Nr]"}, texts)
        Assert.Equal("cmdEdit [@Nr]", Adr.SelectSql)
        Assert.Equal("cmdUpdate [@Nr]", Adr.UpdateSql)
        Dim kd = CType(Theme.Queries(0), TORTERIOQuery)
        ' kd is untouched; & "" turns an unset UpdateSql into "" so it compares equal.
        Assert.Equal({"SELECT '99999' AS plz", ""}, {kd.SelectSql, kd.UpdateSql & ""})
    End Sub

    <Fact> Public Sub RunQueryTakesTokensFromNodeAndGridShowsBoundField()
        ' With Nr 2 the subquery yields Hamburg, matching ids 2 and 3, and [@nr] - 1 adds id 1, so
        ' 1, 2, 3; the token is lower case while the field is Nr.
        Dim q As New TORTERIOQuery("hh", "SELECT id FROM adr WHERE ort = (SELECT ort FROM adr WHERE id = [@nr]) OR id = [@nr] - 1 ORDER BY id")
        Dim rows = q.RunQuery(Node.ThemeFieldValues).Rows.Cast(Of DataRow).Select(Function(r) CInt(r("id")))
        Assert.Equal({1, 2, 3}, rows)
        InGrid(Node.ThemeFieldValues, Sub(g) Assert.Equal("20095", GridRow(g, "Plz").Value)) ' from query adr, not the first query kd
    End Sub

    ''' <summary>Sets the node's Plz in its grid, as the user types it.</summary>
    Private Sub SetPlz(nr As String, plz As String)
        ' Nr is set before the value so the update's WHERE id = [@Nr] uses the new key.
        Node.ThemeFieldValColl("Nr") = nr
        Dim values = Node.ThemeFieldValues
        ' Writes through the grid row's property descriptor, the same path a user's edit takes.
        InGrid(values, Sub(g) GridRow(g, "Plz").PropertyDescriptor.SetValue(values, plz))
    End Sub

    Private Function Plz(id As Integer) As Object
        Return DS.GetValue("SELECT plz FROM adr WHERE id = @id", DS.GetNewParameter("@id", id))
    End Function

    <Fact> Public Sub GridChangeUpdatesRowOrInsertsNewKey()
        ' Key 2 exists, so its row is updated in place.
        SetPlz("2", "20099")
        Assert.Equal("20099", Plz(2))
        ' Key 7 does not exist, so a row is inserted: three rows become four.
        SetPlz("7", "70173")
        Assert.Equal("70173", Plz(7))
        Assert.Equal(4, CInt(DS.GetValue("SELECT COUNT(*) FROM adr")))
        Adr.UpdateSql = ""
        SetPlz("3", "11111") ' without update SQL the query is read-only: nothing is written
        Assert.Equal("22761", Plz(3))
    End Sub

    <Fact> Public Sub DatabaseErrorsLeaveFieldEmptyOrAreReported()
        ' The table fehlt does not exist, so RunQuery returns Nothing and the bound field reads as
        ' "".
        Adr.SelectSql = "SELECT plz FROM fehlt WHERE id = [@nr]"
        Assert.Null(Adr.RunQuery(Node.ThemeFieldValues))
        Assert.Equal("", TypeDescriptor.GetProperties(Node.ThemeFieldValues)("Plz").GetValue(Node.ThemeFieldValues))
        ' adr has no column nr, so this update fails on the server.
        Adr.UpdateSql = "UPDATE adr SET <CurrentPropertyName> = <CurrentPropertyValue> WHERE nr = [@Nr]"
        Dim messages As Integer
        WithDialogs(Sub() SetPlz("2", "20099"), Sub(d)
                                                     messages += 1
                                                     Accept(d)
                                                 End Sub)
        ' The failed update is reported in exactly one message box, and the row keeps its value.
        Assert.Equal(1, messages)
        Assert.Equal("20095", Plz(2))
    End Sub
End Class
