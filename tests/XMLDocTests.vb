Imports System.Drawing
Imports System.IO
Imports TORTERIO.TORTERIOGeometrics
Imports TORTERIO.TORTERIO2DEngine.TORTERIOGraphObjects
Imports TORTERIO.XMLStructure.XMLDocument

''' <summary>Drawing data files: XMLDoc.Save in its four formats, LoadFromXML with imports and viewports, SyncNodes.</summary>
Public Class XMLDocTests
    ''' <summary>The main document: layers TORTERIO > Bau > Raeume, theme "Raum" and two objects.</summary>
    Friend Shared Function NewDoc() As XMLDoc
        Dim doc As XMLDoc = UseDoc()
        ' The second argument of AddLayer names the parent, giving the chain TORTERIO, Bau,
        ' Raeume; only the root is a system layer and only Raeume gets a colour, which the
        ' round-trip test reads back.
        doc.GraphDoc.LayerManager.AddLayer("TORTERIO").SystemLayer = True
        doc.GraphDoc.LayerManager.AddLayer("Bau", "TORTERIO")
        doc.GraphDoc.LayerManager.AddLayer("Raeume", "Bau").Color = Color.Red
        NewTheme(doc, "Raum", "Nutzung", "Flaeche").UpdateThemeDataTable()
        ' R1 carries both fields while W1 on layer Bau gets only Nutzung, so a node with an unset
        ' field is covered too.
        AddNode(doc, "R1", "Raum", "Raeume", {"Nutzung=Buero", "Flaeche=12"})
        AddNode(doc, "W1", "Raum", "Bau", {"Nutzung=Flur"})
        Return doc
    End Function

    ''' <summary>
    ''' Looks an object up by name in GraphObjects and returns the node attached to it; the merge
    ''' test shows the lookup gives Nothing for an unknown name, so this helper then fails on a null
    ''' reference instead of returning Nothing.
    ''' </summary>
    Friend Shared Function Node(doc As XMLDoc, name As String) As TORTERIOGraphNode
        Return CType(CType(doc.GraphDoc.GraphObjects(name), ISHGBase).AttachedObjects, TORTERIOGraphNode)
    End Function

    ''' <summary>
    ''' Each row pairs the Compress and Binary flags with the root file name expected from the same
    ''' requested path plan.xml.
    ''' </summary>
    <Theory>
    <InlineData(False, False, "plan.xml")>
    <InlineData(True, False, "plan.xml.gzip")>
    <InlineData(True, True, "plan.rkvv.gzip")>
    Public Sub SaveWritesEachFormatAndLoadReadsItBack(compress As Boolean, binary As Boolean, rootFile As String)
        Dim dir As String = NewFolder()
        Dim doc As XMLDoc = NewDoc()
        doc.GraphDoc.LayerManager.AddLayer("Raeume.alt", "Bau") ' the dot is no extension: the layer gets a file of its own
        AddNode(doc, "R2", "Raum", "Raeume.alt")
        doc.Compress = compress
        doc.Binary = binary
        Assert.True(doc.Save(Path.Combine(dir, "plan.xml"), True))
        ' The value changed between the two saves proves that the reload reads what the second
        ' save wrote.
        Node(doc, "R1").ThemeFieldValColl("Nutzung") = "Labor"
        Assert.True(doc.Save(True))
        ' Cutting the four characters of "plan" leaves the extension chain, for example
        ' ".xml.gzip" or ".rkvv.gzip", which every layer file must share.
        Dim ext As String = rootFile.Substring(4)
        ' Six files are expected: the root, its backup from the second save, and one file per
        ' layer named by its ancestor path joined with double underscores, the dot of Raeume.alt
        ' becoming a comma; sorting by length gives a fixed order, for ".xml" the lengths 8, 15,
        ' 18, 23, 31 and 35.
        Assert.Equal({rootFile, rootFile & ".backup", "plan__TORTERIO" & ext, "plan__TORTERIO__Bau" & ext, "plan__TORTERIO__Bau__Raeume" & ext, "plan__TORTERIO__Bau__Raeume,alt" & ext},
                     Directory.GetFiles(dir).Select(Function(f) Path.GetFileName(f)).OrderBy(Function(f) f.Length).ToArray)

        ' MainXMLDoc is shared static state read during loading, so it is cleared before the load
        ' and then pointed at the loaded document.
        XMLDoc.MainXMLDoc = Nothing
        Dim loaded As XMLDoc = XMLDoc.LoadFromXML(Path.Combine(dir, "plan.xml"), compress, True, binary)
        XMLDoc.MainXMLDoc = loaded
        ' The request named plan.xml, but XMLPath reports the file actually read, with the
        ' extension of the chosen format.
        Assert.Equal(Path.Combine(dir, rootFile), loaded.XMLPath)
        Assert.Equal("Bau", loaded.GraphDoc.LayerManager.GetLayer("Raeume").ParentLayerID)
        Assert.Equal("TORTERIO", loaded.GraphDoc.LayerManager.GetLayer("Raeume").ParentLayer.ParentLayerID)
        ' Colours are compared as ARGB values.
        Assert.Equal(Color.Red.ToArgb, loaded.GraphDoc.LayerManager.GetLayer("Raeume").Color.ToArgb)
        Assert.Equal("Raeume", CType(loaded.GraphDoc.GraphObjects("R1"), ISHGBase).LayerName)
        Assert.Equal("Raeume.alt", CType(loaded.GraphDoc.GraphObjects("R2"), ISHGBase).LayerName)
        Assert.Equal(3, CType(loaded.GraphDoc.GraphObjects("R1"), ISHGPolyLine).Points.Length)
        ' "Labor" comes from the second save and "12" from the first, so both the change and the
        ' untouched field must come back.
        Assert.Equal({"Labor", "12"}, {Node(loaded, "R1").ThemeFieldValColl("Nutzung"), Node(loaded, "R1").ThemeFieldValColl("Flaeche")})
        Assert.Equal("Flur", Node(loaded, "W1").ThemeFieldValColl("Nutzung"))
        ' The field order Nutzung, Flaeche of W1's theme must survive loading.
        Assert.Equal({"Nutzung", "Flaeche"}, Node(loaded, "W1").Theme.FieldTable.Rows.Cast(Of DataRow).Select(Function(r) CStr(r(TORTERIOTheme.ThemeFieldCols.Name))).ToArray)
    End Sub

    <Fact>
    Public Sub SaveFailingOnALayerFileReturnsFalseAndTheNextSaveKeepsTheThemes()
        Dim dir As String = NewFolder()
        Dim doc As XMLDoc = NewDoc()
        Assert.True(doc.Save(Path.Combine(dir, "plan.xml"), True))
        doc.GraphDoc.LayerManager.AddLayer("Neu", "TORTERIO")
        ' A directory under the new layer's file name blocks the write.
        Directory.CreateDirectory(Path.Combine(dir, "plan__TORTERIO__Neu.xml")) ' the new layer's file cannot be written
        ' Save reports the failure through its return value.
        Assert.False(doc.Save(True))
        Directory.Delete(Path.Combine(dir, "plan__TORTERIO__Neu.xml"))
        Assert.True(doc.Save(True))
        XMLDoc.MainXMLDoc = Nothing
        ' The reload checks that theme Raum was still written by the save after the failed
        ' attempt.
        Assert.NotNull(XMLDoc.LoadFromXML(Path.Combine(dir, "plan.xml"), False, True).Themes("Raum"))
    End Sub

    <Fact>
    Public Sub LoadFallsBackOnThePackedBinaryBackup()
        Dim dir As String = NewFolder()
        Dim doc As XMLDoc = NewDoc()
        doc.Compress = True
        doc.Binary = True
        Assert.True(doc.Save(Path.Combine(dir, "plan.xml"), True))
        Assert.True(doc.Save(True)) ' the first root file becomes plan.rkvv.gzip.backup
        ' Overwrites the top layer file with text that is not valid packed data.
        File.WriteAllText(Path.Combine(dir, "plan__TORTERIO.rkvv.gzip"), "kaputt")
        XMLDoc.MainXMLDoc = Nothing
        Dim loaded As XMLDoc = Nothing
        ' WithDialogs answers the dialogs raised during the load through Accept, so the load
        ' proceeds without a user.
        WithDialogs(Sub() loaded = XMLDoc.LoadFromXML(Path.Combine(dir, "plan.xml"), True, True, True), AddressOf Accept)
        Assert.NotNull(loaded.Themes("Raum"))
        Assert.Equal("Bau", loaded.GraphDoc.LayerManager.GetLayer("Raeume").ParentLayerID)
    End Sub

    <Fact>
    Public Sub LoadMergesDataFileToImportAndReadsViewports()
        Dim dir As String = NewFolder()
        Dim doc As XMLDoc = NewDoc()
        doc.Save(Path.Combine(dir, "plan.xml"), True)
        ' The project's main document holds the themes; the import brings a new field and replaces the objects of its layer.
        Dim main As XMLDoc = NewDoc()
        main.Save(Path.Combine(NewFolder(), "haupt.xml"), True)
        Dim imp As New XMLDoc With {.ToImport = True}
        imp.GraphDoc.LayerManager.AddLayer("TORTERIO")
        imp.GraphDoc.LayerManager.AddLayer("Raeume", "TORTERIO")
        NewTheme(imp, "Raum", "Nutzung", "Farbe").UpdateThemeDataTable()
        Dim pl As ISHGPolyLine = imp.GraphDoc.AddPolyLine("W1", {New TORTERIOPoint(0, 0), New TORTERIOPoint(1, 1)})
        pl.LayerName = "Raeume"
        ' The value is keyed "NUTZUNG" in upper case, yet the check below reads it under Nutzung,
        ' so the key must be matched to the theme field regardless of case.
        pl.AttachedObjects = New TORTERIOGraphNode With {.ImportedTheme = "Raum", .ImportedValues = New Specialized.NameValueCollection From {{"NUTZUNG", "Lager"}}}
        imp.Save(Path.Combine(dir, "plan_import.xml"), True)
        ' The viewports are SOAP-serialized as a Collection keyed "A3" into plan_~Viewp~_.xml,
        ' which the load reads into ViewPortCol.
        Dim vps As New Collection
        vps.Add(New TORTERIOAcadViewport(New TORTERIOAcadVPPoint(0, 0), New TORTERIOAcadVPPoint(100, 50), New TORTERIOAcadVPPoint(0, 0), New TORTERIOAcadVPPoint(10, 5)) With {.ViewPName = "A3"}, "A3")
        Using f As New FileStream(Path.Combine(dir, "plan_~Viewp~_.xml"), FileMode.Create)
            Call New Runtime.Serialization.Formatters.Soap.SoapFormatter().Serialize(f, vps)
        End Using

        For Each pass As Integer In {1, 2} ' the second load reads what the first one saved after merging
            ' Each pass loads with MainXMLDoc set to main, whose theme Raum must hold the field
            ' Farbe by the end.
            XMLDoc.MainXMLDoc = main
            Dim loaded As XMLDoc = XMLDoc.LoadFromXML(Path.Combine(dir, "plan.xml"), False, True)
            ' Single throws unless exactly one object sits on Raeume, so the imported object must
            ' have replaced R1 rather than been added beside it.
            Dim onRaeume As ISHGBase = CType(loaded.GraphDoc.GraphObjects, ArrayList).Cast(Of ISHGBase).Single(Function(g) g.LayerName = "Raeume")
            Assert.Equal(32, onRaeume.Name.Length) ' a new name: "W1" is taken in the drawing
            Assert.Equal("Lager", CType(onRaeume.AttachedObjects, TORTERIOGraphNode).ThemeFieldValColl("Nutzung"))
            Assert.Null(loaded.GraphDoc.GraphObjects("R1"))
            Assert.Equal("Flur", Node(loaded, "W1").ThemeFieldValColl("Nutzung"))
            ' The expected 0.1 equals both 10/100 and 5/50 from the viewport's points.
            Assert.Equal(0.1, CType(loaded.ViewPortCol("A3"), TORTERIOAcadViewport).Scaling)
        Next
        Assert.NotNull(CType(main.Themes("Raum"), TORTERIOTheme).GetField("Farbe"))
        ' No file of the delivery may be left, so pass 2 sees only the merged drawing.
        Assert.Empty(Directory.GetFiles(dir, "plan_import*"))
    End Sub

    <Fact>
    Public Sub FirstLoadedDrawingTakesDeliveriesWithNewAndKnownThemes()
        Dim dir As String = NewFolder()
        NewDoc().Save(Path.Combine(dir, "plan.xml"), True)
        ' Each delivery puts one node named after its theme, with FARBE=rot, on layer "L" plus the
        ' theme name, saved as plan_Tuer.xml or plan_Raum.xml.
        For Each t As String In {"Tuer", "Raum"} ' a new theme, and the drawing's theme with a new field
            Dim imp As New XMLDoc With {.ToImport = True}
            imp.GraphDoc.LayerManager.AddLayer("TORTERIO")
            imp.GraphDoc.LayerManager.AddLayer("L" & t, "TORTERIO")
            NewTheme(imp, t, "Farbe").UpdateThemeDataTable()
            ' The node gets no theme of its own; only ImportedTheme and ImportedValues tie it to
            ' one.
            Dim n As TORTERIOGraphNode = AddNode(imp, t, Nothing, "L" & t)
            n.ImportedTheme = t
            n.ImportedValues = New Specialized.NameValueCollection From {{"FARBE", "rot"}}
            imp.Save(Path.Combine(dir, "plan_" & t & ".xml"), True)
        Next
        For Each pass As Integer In {1, 2} ' loaded before the host sets MainXMLDoc; the second load reads what the first saved
            XMLDoc.MainXMLDoc = Nothing
            Dim loaded As XMLDoc = XMLDoc.LoadFromXML(Path.Combine(dir, "plan.xml"), False, True)
            XMLDoc.MainXMLDoc = loaded
            Assert.Equal({"Flur", "Buero"}, {Node(loaded, "W1").ThemeFieldValColl("Nutzung"), Node(loaded, "R1").ThemeFieldValColl("Nutzung")})
            ' Exactly two nodes carry Farbe=rot on both passes, one per delivery, so the second
            ' load must not add them again.
            Assert.Equal(2, loaded.GraphNodes.Cast(Of TORTERIOGraphNode).Count(Function(g) g.ThemeFieldValColl("Farbe") = "rot"))
            ' The drawing's own theme Raum must gain the delivered field Farbe.
            Assert.NotNull(CType(loaded.Themes("Raum"), TORTERIOTheme).GetField("Farbe"))
        Next
    End Sub

    <Fact>
    Public Sub SyncNodesCarriesRenamedAndDeletedFieldsIntoEveryNode()
        Dim doc As XMLDoc = NewDoc()
        Dim theme As TORTERIOTheme = CType(doc.Themes("Raum"), TORTERIOTheme)
        ' Nutzung is renamed twice and Flaeche removed before one SyncNodes call, so nodes must
        ' follow the chain Nutzung, Art, Zweck in a single step.
        theme.RenameField("Nutzung", "Art")
        theme.RenameField("Art", "Zweck")
        theme.RemoveField("Flaeche")
        doc.SyncNodes()
        ' R1 loses Flaeche=12 and keeps its value under the new name; W1, which never had Flaeche,
        ' ends with the same single key.
        Assert.Equal({"Zweck=Buero"}, Node(doc, "R1").ThemeFieldValColl.AllKeys.Select(Function(k) k & "=" & Node(doc, "R1").ThemeFieldValColl(k)).ToArray)
        Assert.Equal({"Zweck=Flur"}, Node(doc, "W1").ThemeFieldValColl.AllKeys.Select(Function(k) k & "=" & Node(doc, "W1").ThemeFieldValColl(k)).ToArray)
    End Sub
End Class
