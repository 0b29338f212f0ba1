Imports TORTERIO.TORTERIO2DEngine.TORTERIOLayers
Imports TORTERIO.TORTERIOGeometrics

''' <summary>Plan views read from their database rows, the layer transparency editor and viewport transforms.</summary>
Public Class PlanViewTests
    ''' <summary>
    ''' Each row is an object array in APP, NAME, VALUE order. APP is typed Integer, and the tests
    ''' use its value to pick which PlanDarstellung property a row feeds.
    ''' </summary>
    Private Shared Function Values(ParamArray rows As Object()()) As DataTable
        Dim t As New DataTable
        t.Columns.Add("APP", GetType(Integer))
        t.Columns.Add("NAME")
        t.Columns.Add("VALUE")
        For Each r In rows
            t.Rows.Add(r)
        Next
        Return t
    End Function

    <Fact> Public Sub PlanDarstellungIsBuiltFromItsRows()
        Dim head As New DataTable
        For Each c In {"UID", "Name", "Description", "DisplayName", "SORT", "Active", "CRUID", "UserName", "Groups"}
            head.Columns.Add(c, If(c = "UID", GetType(Guid), GetType(Object)))
        Next
        Dim key = Guid.NewGuid(), g1 = Guid.NewGuid(), g2 = Guid.NewGuid()
        head.Rows.Add(key, "EG Farben", "Erdgeschoss", "EG", DBNull.Value, True, 4, DBNull.Value, "3;7")
        Dim sym = String.Format("{0}:A|{1}:B;{0}:A|{1}:C;{1}:X|{0}:Y;", g1, g2)
        ' Group 2 "Setting" rows give the layer settings; the repeated Moebel counts once and
        ' "Other" is ignored. Group 0 gives the annotations and the annotation switch, group 3 the
        ' highlight, and group 1 the color options, including a name in another case ("ISACTIVE");
        ' the unknown name in group 1 is ignored.
        Dim v = Values({2, "Setting", "Moebel"}, {2, "Setting", "Waende"}, {2, "Setting", "Moebel"}, {2, "Other", "Text"},
                       {0, "Annotation", "Flaeche"}, {0, "IsActive", "1"}, {3, "x", "Gross"},
                       {1, "ISACTIVE", "True"}, {1, "ColorProperty", "Nutzung"},
                       {1, "DrawLegend", "True"}, {1, "Unbekannt", "x"},
                       {4, "SymbolRepresentations", sym})

        Dim pd As New PlanDarstellung(head.Rows(0), v)
        Assert.Equal("3;7", pd.GroupString)
        Assert.Equal({"Moebel", "Waende"}, pd.ActiveLayerSettings)
        Assert.Equal({"Flaeche"}, pd.ActiveAnnotations)
        Assert.True(pd.IsAnnotationActive And pd.IsColorActive And pd.Color_DrawLegend)
        Assert.Equal("Gross", pd.DoxDataHighlightActive)
        Assert.Equal("Nutzung", pd.ColorProperty)
        ' The symbol string holds three pairs separated by ";". The first two share the key
        ' (g1,A), and the first mapping, to (g2,B), is the one kept, so two entries remain.
        Assert.Equal(2, pd.SymbolRepresentations.Count)
        Assert.Equal(Tuple.Create(g2, "B"), pd.SymbolRepresentations(Tuple.Create(g1, "A")))

        ' Without a header row only the setting rows count.
        Dim onlyValues As New PlanDarstellung(Nothing, Values({2, "setting", "Text"}))
        ' The name "setting" in lower case still counts.
        Assert.Equal({"Text"}, onlyValues.ActiveLayerSettings)
    End Sub

    <Fact> Public Sub LayerUIEditorSliderSetsTheLayersAlpha()
        Dim layer = New TORTERIOLayerManager().AddLayer("Moebel")
        layer.Alpha = 200
        Dim raised = 0
        Using f As New Form, ed As New LayerUIEditor With {.Layer = layer}
            f.Controls.Add(ed)
            f.Show()
            Dim slider = Find(Of HScrollBar)(ed, "hsTrans")
            ' The slider shows 255 minus the alpha: 255 − 200 = 55.
            Assert.Equal(55, slider.Value)
            AddHandler ed.AlphaValueChanged, Sub() raised += 1
            slider.Value = 255
            ' Moving the slider to 255 sets alpha to 255 − 255 = 0, raises AlphaValueChanged once,
            ' and the label reads 255/255 = 100%.
            Assert.Equal(0, layer.Alpha)
            Assert.Equal(1, raised)
            Assert.Equal("Transparenz (%): 100%", Find(Of Label)(ed, "lblTrans").Text)
        End Using
    End Sub

    <Fact> Public Sub ViewportTransformsBetweenModelAndPaper()
        Dim vp As New TORTERIOAcadViewport(New TORTERIOAcadVPPoint(2000, 1000), New TORTERIOAcadVPPoint(3000, 1500),
                                           New TORTERIOAcadVPPoint(10, 20), New TORTERIOAcadVPPoint(110, 120))
        Dim paper = vp.TransformModelPaper(New TORTERIOPoint(2500, 1300))
        ' The model span 2000→3000 maps onto paper 10→110, and 1000→1500 onto 20→120. So x = 10 +
        ' (2500−2000)/1000·100 = 60 and y = 20 + (1300−1000)/500·100 = 80.
        Assert.Equal(60, paper.X, 9)
        Assert.Equal(80, paper.Y, 9)
        Dim model = vp.TransformPaperModel(paper)
        Assert.Equal(2500, model.X, 9)
        Assert.Equal(1300, model.Y, 9)
        ' A viewport made without points returns Nothing rather than a point.
        Assert.Null(New TORTERIOAcadViewport().TransformModelPaper(model))
    End Sub
End Class
