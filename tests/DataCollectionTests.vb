Imports System.ComponentModel
Imports System.IO
Imports System.Runtime.Serialization
Imports System.Runtime.Serialization.Formatters.Binary
Imports TORTERIO.TORTERIOGeometrics
Imports TORTERIO.XMLStructure.XMLDocument

''' <summary>A project as the host sets one up: a temp root folder, drawings (.dwf with their .xml data file) and the theme Raum.</summary>
Friend Module ProjectSetup
    ''' <summary>The root folder of the last project made, with forward slashes.</summary>
    Friend Root As String

    ''' <summary>A new active project with its root drawing Plan as MainXMLDoc and CurrentXMLDoc, holding the theme Raum (fields Nr, Art).</summary>
    Function NewProject() As XMLDoc
        Root = Path.Combine(Path.GetTempPath(), "i12_" & Guid.NewGuid.ToString("N"))
        XMLProject.AddProjectGroup("Tests")
        XMLProject.ActiveProjectGroup = "Tests"
        XMLProject.AddProject(Root)
        Dim p As XMLProject = CType(XMLProject.XMLProjects(Root), XMLProject)
        p.RootDWF = (Root & "/Plan.dwf").Replace("/", "\")
        p.Active = True
        TORTERIOTheme.CurrentCategory = "keine"
        Dim doc As XMLDoc = NewDrawing("Plan")
        XMLDoc.MainXMLDoc = doc
        XMLDoc.CurrentXMLDoc = doc
        Dim theme As New TORTERIOTheme("Raum")
        For Each f As String In {"Nr", "Art"}
            Dim r As DataRow = theme.FieldTable.NewRow
            r(TORTERIOTheme.ThemeFieldCols.Name) = f
            r(TORTERIOTheme.ThemeFieldCols.Type) = "Zeichenfolge"
            r(TORTERIOTheme.ThemeFieldCols.TypeInt) = "Zeichenfolge"
            r(TORTERIOTheme.ThemeFieldCols.FieldMultiply) = 1
            r(TORTERIOTheme.ThemeFieldCols.StdValue) = ""
            theme.AddField(r)
        Next
        doc.Themes.Add(theme, theme.ThemeName)
        Return doc
    End Function

    ''' <summary>A drawing file name.dwf (name may hold a subfolder) in the project root and its empty data document.</summary>
    Function NewDrawing(name As String) As XMLDoc
        Dim dwf As String = Path.Combine(Root, name & ".dwf")
        Directory.CreateDirectory(Path.GetDirectoryName(dwf))
        File.WriteAllText(dwf, "")
        Dim d As New XMLDoc With {.XMLPath = Path.ChangeExtension(dwf, ".xml")}
        d.GraphDoc.LayerManager.AddLayer("TORTERIO")
        Return d
    End Function

    ''' <summary>A polyline gid on layer TORTERIO carrying a node of theme Raum with the values Nr and Art.</summary>
    Function AddNode(d As XMLDoc, gid As String, nr As String, art As String) As TORTERIOGraphNode
        Dim line = d.GraphDoc.AddPolyLine(gid, {New TORTERIOPoint(0, 0), New TORTERIOPoint(4, 3)})
        line.LayerName = "TORTERIO"
        Dim n As New TORTERIOGraphNode With {.GElement = line}
        line.AttachedObjects = n
        n.ThemeStr = "Raum"
        n.ThemeFieldValColl("Nr") = nr
        n.ThemeFieldValColl("Art") = art
        Return n
    End Function

    ''' <summary>A file link to a new file rel (below the project root) with the given text.</summary>
    Function NewLink(rel As String, Optional text As String = "") As TORTERIOFileLink
        Dim f As String = Path.Combine(Root, rel)
        Directory.CreateDirectory(Path.GetDirectoryName(f))
        File.WriteAllText(f, text)
        Return New TORTERIOFileLink With {.Name = Path.GetFileName(f), .Link = f.Replace("/", "\")}
    End Function

    ''' <summary>Root drawing Plan (R1 with a link to docs/R1.pdf, R2) and drawing sub/Haus (H1), both saved.</summary>
    Function TwoDrawings() As XMLDoc
        Dim main As XMLDoc = NewProject()
        AddNode(main, "R1", "1.01", "Buero").AddFileLink(NewLink("docs/R1.pdf"))
        AddNode(main, "R2", "1.02", "Flur")
        main.Save(True)
        Dim haus As XMLDoc = NewDrawing("sub/Haus")
        AddNode(haus, "H1", "2.01", "Lager")
        haus.Save(True)
        Return main
    End Function
End Module

Public Class DataCollectionTests
    <Fact> Public Sub CollectDataGathersEveryDrawingOfTheProject()
        Dim main As XMLDoc = TwoDrawings()
        Dim ds As DataSet = XMLDataCollector.CollectData(main, False, False)

        Assert.Equal("Raum", ds.Tables("T_THEMES").Rows(0)("Name"))
        Assert.Equal({"Nr", "Art"}, ds.Tables("T_THEMEFIELDS").Rows.Cast(Of DataRow).Select(Function(r) CStr(r("Name"))).ToArray())
        Dim rows = ds.Tables("T_Raum").Rows.Cast(Of DataRow).ToDictionary(Function(r) CStr(r("GID")))
        Assert.Equal({"H1", "R1", "R2"}, rows.Keys.OrderBy(Function(k) k).ToArray())
        Assert.Equal({"1.01", "Buero"}, {rows("R1")("Nr"), rows("R1")("Art")})
        Assert.Equal("Lager", rows("H1")("Art"))
        Dim link As DataRow = ds.Tables("T_FILELINKS").Rows.Cast(Of DataRow).Single()
        Assert.Equal("R1.pdf", link("Name"))
        Assert.Equal(link("ID") & ";", rows("R1")("FileLinks"))
        Assert.Equal("", rows("R2")("FileLinks"))
        ' Without sync nothing is written.
        Assert.False(File.Exists(Path.Combine(Root, "sub/Haus.xml.gzip")))
    End Sub

    <Fact> Public Sub CollectDataWithSyncSyncsAndSavesEachDrawingCompressed()
        Dim main As XMLDoc = TwoDrawings()
        Dim r As DataRow = main.Themes("Raum").FieldTable.NewRow
        r(TORTERIOTheme.ThemeFieldCols.Name) = "Flaeche"
        r(TORTERIOTheme.ThemeFieldCols.TypeInt) = "Zeichenfolge"
        main.Themes("Raum").AddField(r)

        Assert.NotNull(XMLDataCollector.CollectData(main, True, True))

        Assert.True(File.Exists(Path.Combine(Root, "sub/Haus.xml.gzip")))
        Dim haus As XMLDoc = XMLDoc.LoadFromXML(Path.Combine(Root, "sub/Haus.xml"), , True)
        Dim node As TORTERIOGraphNode = haus.GraphNodes.Cast(Of TORTERIOGraphNode).Single()
        Assert.Contains("Flaeche", node.ThemeFieldValColl.AllKeys)
        Assert.Equal("Lager", node.ThemeFieldValColl("Art"))
    End Sub

    <Fact> Public Sub StartAsyncCollectionSyncsInTheBackground()
        Dim main As XMLDoc = TwoDrawings()
        Assert.True(XMLDataCollector.StartAsyncCollection(main, True, True))
        Dim t As Date = Now
        Do While XMLDataCollector.IsBusy AndAlso (Now - t).TotalSeconds < 30
            Application.DoEvents()
            Threading.Thread.Sleep(50)
        Loop
        Assert.False(XMLDataCollector.IsBusy)
        Assert.True(File.Exists(Path.Combine(Root, "sub/Haus.xml.gzip")))
    End Sub

    <Fact> Public Sub FileDataProviderReadsEachDrawingOnceIntoThemeTables()
        Dim main As XMLDoc = TwoDrawings()
        Dim fdp As New FileDataProvider()
        ' The current drawing is already open; adding it under its mixed-case path must not read it again.
        Assert.True(fdp.AddFile(main.XMLPath))
        Assert.True(fdp.AddFile(Path.Combine(Root, "sub/Haus.xml")))
        Assert.False(fdp.AddFile(main.XMLPath.ToUpper))
        fdp.ReadData()
        fdp.Wait()

        Dim rows = fdp.Data.Tables("Raum").Rows.Cast(Of DataRow).ToList()
        Assert.Equal(3, rows.Count)
        Dim infos = rows.Select(Function(r) fdp.ExtendedRowInfos(r)).ToList()
        Assert.Equal({"H1", "R1", "R2"}, infos.Select(Function(i) i.ElementKey).OrderBy(Function(k) k).ToArray())
        Dim h1 = infos.Single(Function(i) i.ElementKey = "H1")
        Assert.EndsWith("Haus.xml", h1.DocumentPath)
        Assert.Equal("Lager", h1.Row("Art"))
    End Sub

    ''' <summary>Restores itself through IExtSerializeable and has no deserialization constructor.</summary>
    <Serializable()> Private Class SelfRestoring
        Implements ISerializable, IExtSerializeable
        Public Value As String
        Public Sub GetObjectData(info As SerializationInfo, context As StreamingContext) Implements ISerializable.GetObjectData
            info.AddValue("v", Value)
        End Sub
        Public Sub SetObjectData(info As SerializationInfo, context As StreamingContext) Implements IExtSerializeable.SetObjectData
            Value = info.GetString("v") & "!"
        End Sub
    End Class

    <Fact> Public Sub ExtSurrogateSelectorRestoresExtAndPlainSerializableObjects()
        Dim ms As New MemoryStream
        Dim link As New TORTERIOFileLink With {.Name = "Plan", .Comment = "c"}
        Dim bf As New BinaryFormatter
        bf.Serialize(ms, New Object() {New SelfRestoring With {.Value = "x"}, link})
        ms.Position = 0
        Dim back = CType(New BinaryFormatter With {.SurrogateSelector = New ExtSurrogateSelector}.Deserialize(ms), Object())
        Assert.Equal("x!", CType(back(0), SelfRestoring).Value)
        Assert.Equal({"Plan", "c", link.CreateDateTime}, {CType(back(1), TORTERIOFileLink).Name, CType(back(1), TORTERIOFileLink).Comment, CType(back(1), TORTERIOFileLink).CreateDateTime})
    End Sub

    <Fact> Public Sub StdValuesEditorEditsListAsRows()
        Dim ed As New StdValuesEditor("a;b;c", 2, 5)
        Using f As New Form
            f.Controls.Add(ed)
            f.Show()
            Dim grid = Find(Of DataGridView)(ed, "dgFields")
            Assert.Equal(3, CType(grid.DataSource, DataTable).Rows.Count)
            grid.CurrentCell = grid.Rows(1).Cells(0)
            grid.BeginEdit(True)
            grid.EditingControl.Text = "B"
            grid.EndEdit()
            Assert.Equal("a;B;c;", ed.ReadOut())
        End Using
        Assert.Equal("", New StdValuesEditor(Nothing, 0, 0).ReadOut())
    End Sub

    <Fact> Public Sub DrawingUnitsOfferTheUnitNames()
        Using grid As New PropertyGrid With {.SelectedObject = New XMLDoc}
            Dim units As GridItem = GridRow(grid, "Zeichnungseinheiten")
            Dim values = units.PropertyDescriptor.Converter.GetStandardValues(CType(units, ITypeDescriptorContext))
            Assert.Equal({cUnits.sMillimeter, cUnits.sZentimeter, cUnits.sMeter, cUnits.sKilometer, cUnits.sInch, cUnits.sMile}, values.Cast(Of String).ToArray())
            Assert.Equal(cUnits.sMeter, units.Value)
        End Using
    End Sub
End Class
