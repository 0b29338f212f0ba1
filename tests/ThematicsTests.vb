Imports System.IO
Imports TORTERIO.TORTERIO2DEngine.TORTERIOGraphObjects
Imports TORTERIO.XMLStructure.XMLDocument
Imports TORTERIO.XMLStructure.Tests.XMLDocTests

''' <summary>Thematic shapes drawn by a theme's rules, and annotation texts of theme fields.</summary>
Public Class ThematicsTests
    ''' <summary>
    ''' Builds one thematics row (rule name, theme field, operator, expression) and hands it to
    ''' AddThematic.
    ''' </summary>
    Private Shared Sub AddRule(theme As TORTERIOTheme, name As String, field As String, op As String, expression As String)
        Dim r As DataRow = theme.Thematics.NewRow
        r(TORTERIOTheme.ThematicsCols.Name) = name
        r(TORTERIOTheme.ThematicsCols.ThemeField) = field
        r(TORTERIOTheme.ThematicsCols.OperatorF) = op
        r(TORTERIOTheme.ThematicsCols.Expression) = expression
        theme.AddThematic(r)
    End Sub

    <Fact>
    Public Sub RuleDrawsFilledClosedCopyOnItsLayerAndTakesItAway()
        Dim doc As XMLDoc = NewDoc()
        Dim theme As TORTERIOTheme = CType(doc.Themes("Raum"), TORTERIOTheme)
        ' Rule Bueros matches nodes whose Nutzung equals Buero.
        AddRule(theme, "Bueros", "Nutzung", "=", "Buero")
        Dim n As TORTERIOGraphNode = Node(doc, "R1")
        theme.UpdateThematics(n)
        ' The shape's name is the rule name followed by the element's name: Bueros + R1.
        Dim shape As ISHGPolyLine = CType(doc.GraphDoc.GraphObjects("BuerosR1"), ISHGPolyLine)
        Assert.True(shape.Filled AndAlso shape.Closed)
        Assert.Same(n.GElement, shape.Parent)
        ' The copy keeps the element's points; its third point is (5, 6).
        Assert.Equal({5.0, 6.0}, {shape.Points(2).X, shape.Points(2).Y})
        Assert.Equal("Bueros", shape.LayerName)
        ' Each rule gets a layer of its own name below the thematics root layer, which is a system
        ' layer.
        Assert.Equal(TORTERIOTheme.ThematicsRootLayerDef, doc.GraphDoc.LayerManager.GetLayer("Bueros").ParentLayerID)
        Assert.True(doc.GraphDoc.LayerManager.GetLayer(TORTERIOTheme.ThematicsRootLayerDef).SystemLayer)

        n.ThemeFieldValColl("Nutzung") = "Labor"
        ' Labor no longer matches Buero, so the update removes the shape.
        theme.UpdateThematics(n)
        Assert.Null(doc.GraphDoc.GraphObjects("BuerosR1"))
        ' Removing a rule takes its own shapes only, not the objects whose names hold its name.
        AddRule(theme, "R", "Nutzung", "=", "Labor")
        theme.UpdateThematics(n)
        Assert.NotNull(doc.GraphDoc.GraphObjects("RR1"))
        theme.RemoveThematic("R")
        Assert.Null(doc.GraphDoc.GraphObjects("RR1"))
        Assert.NotNull(doc.GraphDoc.GraphObjects("R1"))
    End Sub

    <Fact>
    Public Sub AfterLoadingEveryNodeIsDrawnByEachOperator()
        Dim doc As XMLDoc = NewDoc()
        Dim theme As TORTERIOTheme = CType(doc.Themes("Raum"), TORTERIOTheme)
        ' The four rules cover >, <, "wie" with pattern B*, and <>.
        AddRule(theme, "Gross", "Flaeche", ">", "10")
        AddRule(theme, "Klein", "Flaeche", "<", "10")
        AddRule(theme, "B", "Nutzung", "wie", "B*")
        AddRule(theme, "Andere", "Nutzung", "<>", "Buero")
        Dim file As String = Path.Combine(NewFolder(), "plan.xml")
        doc.Save(file, True)
        ' The saved rules must survive loading; UseDoc then makes the loaded document the current
        ' one before all nodes are updated.
        Dim loaded As XMLDoc = XMLDoc.LoadFromXML(file, False, True)
        UseDoc(loaded)
        ' Without a node argument every node of the theme is updated.
        CType(loaded.Themes("Raum"), TORTERIOTheme).UpdateThematics()
        ' Names of three characters or fewer (the elements R1, W1) are filtered out, leaving only
        ' rule shapes: R1 is Gross and matches B*, W1 is Klein and not Buero.
        Assert.Equal({"AndereW1", "BR1", "GrossR1", "KleinW1"}, CType(loaded.GraphDoc.GraphObjects, ArrayList).Cast(Of ISHGBase).Select(Function(g) g.Name).Where(Function(g) g.Length > 2).OrderBy(Function(g) g).ToArray)
    End Sub

    <Fact>
    Public Sub AnnotationFieldPutsNodesValueAtItsElement()
        Dim doc As XMLDoc = NewDoc()
        ' Marks Nutzung as an annotation field; assigning the node's theme below then creates the
        ' text.
        CType(doc.Themes("Raum"), TORTERIOTheme).GetField("Nutzung")(TORTERIOTheme.ThemeFieldCols.Annotation) = True
        Node(doc, "R1").ThemeStr = "Raum"
        ' The text object is named ANNO_ + field + element name, and it sits at the element's
        ' point (1, 2).
        Dim text As ISHGPoint = CType(doc.GraphDoc.GraphObjects("ANNO_NutzungR1"), ISHGPoint)
        Assert.Equal("Buero", text.Text)
        Assert.Equal({1.0, 2.0}, {text.X, text.Y})
    End Sub
End Class
