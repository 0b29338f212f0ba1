Imports System.ComponentModel
Imports System.IO
Imports System.Runtime.Serialization
Imports System.Runtime.Serialization.Formatters.Binary
Imports TORTERIO.XMLStructure.XMLDocument

''' <summary>
''' The tests build drawings under Root and collect them into a DataSet or a FileDataProvider. They
''' then check per-theme tables that hold one row per node, keyed by GID.
''' </summary>
Public Class DataCollectionTests
    ''' <summary>Root drawing Plan (R1 with a link to docs/R1.pdf, R2) and drawing sub/Haus (H1), both saved.</summary>
    Private Shared Function TwoDrawings() As XMLDoc
        Dim main As XMLDoc = NewProject()
        ' R1 gets the only file link, so the link table has one row and only R1's FileLinks column
        ' names it.
        AddNode(main, "R1", "Raum", "TORTERIO", {"Nr=1.01", "Art=Buero"}).AddFileLink(NewLink("docs/R1.pdf"))
        AddNode(main, "R2", "Raum", "TORTERIO", {"Nr=1.02", "Art=Flur"})
        main.Save(True)
        Dim haus As XMLDoc = NewDrawing("sub/Haus")
        AddNode(haus, "H1", "Raum", "TORTERIO", {"Nr=2.01", "Art=Lager"})
        haus.Save(True)
        Return main
    End Function

    <Fact> Public Sub CollectDataGathersEveryDrawingOfTheProject()
        Dim main As XMLDoc = TwoDrawings()
        Dim ds As DataSet = XMLDataCollector.CollectData(main, False, False)

        Assert.Equal("Raum", ds.Tables("T_THEMES").Rows(0)("Name"))
        ' The expected order Nr, Art is the order in which the values were given to AddNode.
        Assert.Equal({"Nr", "Art"}, ds.Tables("T_THEMEFIELDS").Rows.Cast(Of DataRow).Select(Function(r) CStr(r("Name"))).ToArray())
        ' Keying the rows by GID makes ToDictionary fail if a node appears twice, so each node is
        ' present once.
        Dim rows = ds.Tables("T_Raum").Rows.Cast(Of DataRow).ToDictionary(Function(r) CStr(r("GID")))
        Assert.Equal({"H1", "R1", "R2"}, rows.Keys.OrderBy(Function(k) k).ToArray())
        Assert.Equal({"1.01", "Buero"}, {rows("R1")("Nr"), rows("R1")("Art")})
        Assert.Equal("Lager", rows("H1")("Art"))
        Dim link As DataRow = ds.Tables("T_FILELINKS").Rows.Cast(Of DataRow).Single()
        Assert.Equal("R1.pdf", link("Name"))
        ' FileLinks lists link IDs, each followed by ";", so a link with ID 1 gives "1;". A node
        ' without links holds an empty string, not DBNull.
        Assert.Equal(link("ID") & ";", rows("R1")("FileLinks"))
        Assert.Equal("", rows("R2")("FileLinks"))
        ' Without sync nothing is written.
        Assert.False(File.Exists(Path.Combine(Root, "sub/Haus.xml.gzip")))
    End Sub

    <Fact> Public Sub CollectDataWithSyncSyncsAndSavesEachDrawingCompressed()
        Dim main As XMLDoc = TwoDrawings()
        ' This field is added after the drawings were saved. Syncing is expected to add it to
        ' Haus's node on disk while keeping that node's value Lager.
        AddField(main.Themes("Raum"), "Flaeche")

        Assert.NotNull(XMLDataCollector.CollectData(main, True, True))

        Assert.True(File.Exists(Path.Combine(Root, "sub/Haus.xml.gzip")))
        ' Haus is loaded again from disk, so the checks see what the collection wrote rather than
        ' an object in memory.
        Dim haus As XMLDoc = XMLDoc.LoadFromXML(Path.Combine(Root, "sub/Haus.xml"), , True)
        Dim node As TORTERIOGraphNode = haus.GraphNodes.Cast(Of TORTERIOGraphNode).Single()
        Assert.Contains("Flaeche", node.ThemeFieldValColl.AllKeys)
        Assert.Equal("Lager", node.ThemeFieldValColl("Art"))
    End Sub

    <Fact> Public Sub CollectDataWithSyncCollectsEachDrawingOnceWithUniqueLinkIDsAndUnsavedValues()
        Dim main As XMLDoc = NewProject()
        main.XMLPath = XMLProject.ActiveProject.RootDWFPath & "Plan.xml" ' as the host names it
        Dim haus As XMLDoc = NewDrawing("sub/Haus")
        AddNode(haus, "H1", "Raum", "TORTERIO", {"Nr=2.01"}).AddFileLink(NewLink("docs/H1.pdf"))
        haus.Save(True)
        Dim r1 As TORTERIOGraphNode = AddNode(main, "R1", "Raum", "TORTERIO", {"Nr=1.01"})
        r1.AddFileLink(NewLink("docs/R1.pdf"))
        ' This forward link ties the drawing Haus to R1. The collector reaches Haus both this way
        ' and as a drawing of the project, yet H1 must appear only once.
        Dim fwd As TORTERIOFileLink = NewLink("sub/Haus.dwf")
        fwd.IsForwardLink = True
        r1.AddFileLink(fwd)
        main.Save(True)
        ' The value is changed after saving, so "neu" in the result can only come from the
        ' document in memory.
        r1.ThemeFieldValColl("Art") = "neu" ' not saved

        Dim ds As DataSet = XMLDataCollector.CollectData(main, False, True)
        Dim ids = ds.Tables("T_FILELINKS").Rows.Cast(Of DataRow).ToDictionary(Function(r) CStr(r("Name")), Function(r) CInt(r("ID")))
        ' IDs 1 to 3 span both drawings. Numbering continues from one drawing to the next instead
        ' of restarting, which would produce duplicates.
        Assert.Equal({1, 2, 3}, ids.Values.OrderBy(Function(i) i).ToArray())
        Dim rows = ds.Tables("T_Raum").Rows.Cast(Of DataRow).ToDictionary(Function(r) CStr(r("GID")))
        Assert.Equal({"H1", "R1"}, rows.Keys.OrderBy(Function(k) k).ToArray())
        Assert.Equal({ids("R1.pdf") & ";" & ids("Haus.dwf") & ";", "neu"}, {rows("R1")("FileLinks"), rows("R1")("Art")})
        ' H1's LinkID holds, as text, the ID of the forward link that leads to its drawing.
        Assert.Equal({ids("H1.pdf") & ";", CStr(ids("Haus.dwf"))}, {rows("H1")("FileLinks"), rows("H1")("LinkID")})
    End Sub

    <Fact> Public Sub CollectDataWithSyncSkipsAForwardLinkedDrawingThatFailsToLoad()
        Dim main As XMLDoc = NewProject()
        NewFile(Path.Combine(Root, "sub/Haus_Teil.xml"), "kaputt") ' a part file of Haus that cannot be read
        Dim fwd As TORTERIOFileLink = NewLink("sub/Haus.dwf")
        fwd.IsForwardLink = True
        AddNode(main, "R1", "Raum", "TORTERIO", {"Nr=1.01"}).AddFileLink(fwd)
        main.Save(True)
        Dim ds As DataSet = Nothing
        ' Accept answers the message shown for the failed load, and the collection still returns
        ' the rows of the drawing that did load.
        WithDialogs(Sub() ds = XMLDataCollector.CollectData(main, False, True), AddressOf Accept)
        Assert.Equal("R1", ds.Tables("T_Raum").Rows.Cast(Of DataRow).Single()("GID"))
    End Sub

    <Fact> Public Sub StartAsyncCollectionSyncsInTheBackground()
        Dim main As XMLDoc = TwoDrawings()
        ' StartAsyncCollection reports that the work began. Pump then waits, keeping UI messages
        ' flowing, until IsBusy clears.
        Assert.True(XMLDataCollector.StartAsyncCollection(main, True, True))
        Pump(Function() Not XMLDataCollector.IsBusy)
        Assert.False(XMLDataCollector.IsBusy)
        Assert.True(File.Exists(Path.Combine(Root, "sub/Haus.xml.gzip")))
        ' A collection that fails (a field named as the theme table's GID column) ends without bringing the host down.
        AddField(main.Themes("Raum"), "GID")
        ' A new start is accepted once the previous run has finished. The failure inside this run
        ' must still end with IsBusy cleared, which the Pump below waits for.
        Assert.True(XMLDataCollector.StartAsyncCollection(main, False, False))
        Pump(Function() Not XMLDataCollector.IsBusy)
    End Sub

    <Fact> Public Sub FileDataProviderReadsEachDrawingOnceIntoThemeTables()
        Dim main As XMLDoc = TwoDrawings()
        Dim fdp As New FileDataProvider()
        ' The current drawing is already open; adding it under its mixed-case path must not read it again.
        Assert.True(fdp.AddFile(main.XMLPath))
        Assert.True(fdp.AddFile(Path.Combine(Root, "sub/Haus.xml")))
        ' The same path in upper case is refused, so paths are compared without regard to case.
        Assert.False(fdp.AddFile(main.XMLPath.ToUpper))
        fdp.ReadData()
        ' ReadData works in the background, and Wait blocks until it ends before Data is read.
        fdp.Wait()

        Dim rows = fdp.Data.Tables("Raum").Rows.Cast(Of DataRow).ToList()
        Assert.Equal(3, rows.Count)
        ' ExtendedRowInfos maps each data row to the node key and the drawing path it came from.
        Dim infos = rows.Select(Function(r) fdp.ExtendedRowInfos(r)).ToList()
        Assert.Equal({"H1", "R1", "R2"}, infos.Select(Function(i) i.ElementKey).OrderBy(Function(k) k).ToArray())
        Dim h1 = infos.Single(Function(i) i.ElementKey = "H1")
        Assert.EndsWith("Haus.xml", h1.DocumentPath)
        Assert.Equal("Lager", h1.Row("Art"))
        ' The current drawing read on its own, a removed file left out.
        fdp = New FileDataProvider()
        fdp.AddFile(Path.Combine(Root, "sub/Haus.xml"))
        Assert.True(fdp.RemoveFile(Path.Combine(Root, "sub/Haus.xml")))
        fdp.ReadData(main, False, True)
        fdp.Wait()
        Assert.Equal({"R1", "R2"}, fdp.ExtendedRowInfos.Values.Select(Function(i) i.ElementKey).OrderBy(Function(k) k).ToArray())
        ' A value its number field cannot hold fails the read, and the provider says so.
        AddField(main.Themes("Raum"), "Anzahl", "Zahl")
        CType(main.Themes("Raum"), TORTERIOTheme).UpdateThemeDataTable()
        ' The read ends with CurrentFile starting "Fehler: " rather than with an exception on the
        ' test thread.
        CType(main.GraphNodes(0), TORTERIOGraphNode).ThemeFieldValColl("Anzahl") = "99999999999"
        fdp = New FileDataProvider()
        fdp.ReadData(main, False, True)
        fdp.Wait()
        Assert.StartsWith("Fehler: ", fdp.CurrentFile)
    End Sub

    ''' <summary>Restores itself through IExtSerializeable and has no deserialization constructor.</summary>
    <Serializable()> Private Class SelfRestoring
        Implements ISerializable, IExtSerializeable
        ''' <summary>
        ''' Value is written by GetObjectData and rebuilt by SetObjectData.
        ''' </summary>
        Public Value As String
        Public Sub GetObjectData(info As SerializationInfo, context As StreamingContext) Implements ISerializable.GetObjectData
            info.AddValue("v", Value)
        End Sub
        Public Sub SetObjectData(info As SerializationInfo, context As StreamingContext) Implements IExtSerializeable.SetObjectData
            ' The appended "!" lets the test see that the value came back through this method.
            Value = info.GetString("v") & "!"
        End Sub
    End Class

    <Fact> Public Sub ExtSurrogateSelectorRestoresExtAndPlainSerializableObjects()
        Dim ms As New MemoryStream
        Dim link As New TORTERIOFileLink With {.Name = "Plan"}
        Dim bf As New BinaryFormatter
        bf.Serialize(ms, New Object() {New SelfRestoring With {.Value = "x"}, link})
        ms.Position = 0
        ' Only the deserializing formatter gets the surrogate selector; the one that serialized
        ' was plain.
        Dim back = CType(New BinaryFormatter With {.SurrogateSelector = New ExtSurrogateSelector}.Deserialize(ms), Object())
        Assert.Equal("x!", CType(back(0), SelfRestoring).Value)
        ' A class without this kind of self-restoring passes through the same selector and keeps
        ' its name.
        Assert.Equal("Plan", CType(back(1), TORTERIOFileLink).Name)
    End Sub

    <Fact> Public Sub StdValuesEditorEditsListAsRows()
        Dim ed As New StdValuesEditor("a;b;c", 2, 5)
        Using f As New Form
            f.Controls.Add(ed)
            f.Show()
            Dim grid = Find(Of DataGridView)(ed, "dgFields")
            Assert.Equal(3, CType(grid.DataSource, DataTable).Rows.Count)
            ' The second row's cell is edited through BeginEdit and EndEdit, as a user would, so
            ' the DataTable behind the grid changes.
            grid.CurrentCell = grid.Rows(1).Cells(0)
            grid.BeginEdit(True)
            grid.EditingControl.Text = "B"
            grid.EndEdit()
            ' ReadOut ends every item with ";", the last one included, even though the input
            ' "a;b;c" had no trailing mark.
            Assert.Equal("a;B;c;", ed.ReadOut())
            ' Opened again on what it gave back, it gives back the same.
            Dim again As New StdValuesEditor(ed.ReadOut(), 0, 0)
            f.Controls.Add(again)
            ' Reading the trailing ";" back must not add an empty fourth item.
            Assert.Equal("a;B;c;", again.ReadOut())
        End Using
        ' Nothing as the list gives an empty string.
        Assert.Equal("", New StdValuesEditor(Nothing, 0, 0).ReadOut())
    End Sub

    <Fact> Public Sub DrawingUnitsOfferTheUnitNames()
        Using grid As New PropertyGrid With {.SelectedObject = New XMLDoc}
            Dim units As GridItem = GridRow(grid, "Zeichnungseinheiten")
            ' The units are obtained as the property grid would ask for them: from the property's
            ' converter, with the grid item as context.
            Dim values = units.PropertyDescriptor.Converter.GetStandardValues(CType(units, ITypeDescriptorContext))
            Assert.Equal({cUnits.sMillimeter, cUnits.sZentimeter, cUnits.sMeter, cUnits.sKilometer, cUnits.sInch, cUnits.sMile}, values.Cast(Of String).ToArray())
        End Using
    End Sub
End Class
