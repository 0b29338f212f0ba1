Imports System.ComponentModel
Imports TORTERIO.XMLStructure.XMLDocument

''' <summary>A theme's user-defined functions compute its calculated fields (Berechnungsfeld) in a node's property grid.</summary>
Public Class UserFunctionTests
    Private ReadOnly Theme As TORTERIOTheme
    Private ReadOnly Node As TORTERIOGraphNode

    ''' <summary>A document with theme "Raum" (Laenge, Breite, calculated field Flaeche) and one polyline with its node, Laenge 3 and Breite 4.</summary>
    Public Sub New()
        Dim doc As XMLDoc = UseDoc()
        Theme = NewTheme(doc, "Raum")
        AddField(Theme, "Laenge", "Zahl")
        AddField(Theme, "Breite", "Zahl")
        ' Flaeche, the third field row, keeps its formula in the StdValue column, as the later
        ' tests that rewrite Rows(2) show.
        AddField(Theme, "Flaeche", "Berechnungsfeld", "Mal(Laenge,Breite)")
        Node = AddNode(doc, "Raum1", "Raum", values:={"Laenge=3", "Breite=4"})
    End Sub

    ''' <summary>The calculated field as the property grid reads it from the node's descriptor.</summary>
    Private Function Calculated(Optional name As String = "Flaeche") As Object
        Dim values As TORTERIOTypeDescriptor = Node.ThemeFieldValues
        ' Reads through TypeDescriptor, the same descriptor path the property grid uses.
        Return TypeDescriptor.GetProperties(values)(name).GetValue(values)
    End Function

    <Fact> Public Sub GridShowsFunctionResultAndFollowsEditedSource()
        ' Source lines are joined by vbLf; with Laenge 3 and Breite 4, Mal gives 12, shown as the
        ' text "12".
        Theme.UserDefinedFunctions = "Function Mal(a, b)" & vbLf & "Return a * b" & vbLf & "End Function"
        InGrid(Node.ThemeFieldValues, Sub(grid)
                                          Assert.Equal("12", GridRow(grid, "Flaeche").Value)

                                          ' The theme's "Benutzerdefinierte Funktionen" opens the long-text form; OK takes the new source.
                                          Dim source As String = "Function Mal(a, b)" & vbLf & "Return a * b * 10" & vbLf & "End Function"
                                          ' The theme itself is shown so that its property for the
                                          ' function source can be edited in the same grid.
                                          grid.SelectedObject = Theme
                                          Dim shown As String = Nothing
                                          Edit(grid, "Benutzerdefinierte Funktionen", Sub(f)
                                                                                          shown = Find(Of TextBox)(f, "txtValue").Text
                                                                                          Find(Of TextBox)(f, "txtValue").Text = source
                                                                                          Find(Of Button)(f, "cmdOK").PerformClick()
                                                                                      End Sub)
                                          ' The form opens on the source stored before.
                                          Assert.Contains("Return a * b" & vbLf, shown)
                                          Assert.Equal(source, Theme.UserDefinedFunctions)
                                          grid.SelectedObject = Node.ThemeFieldValues
                                          ' The new source is used at once: 3 * 4 * 10 = 120.
                                          Assert.Equal("120", GridRow(grid, "Flaeche").Value)
                                      End Sub)
    End Sub

    <Fact> Public Sub FunctionsReadNodeAndProject()
        ActiveProject("Gruppe", "Projekt7")
        ' Replaces the formula of Flaeche with a call to Info.
        Theme.FieldTable.Rows(2)(TORTERIOTheme.ThemeFieldCols.StdValue) = "Info()"
        ' The source can read PROJECT, NODE and GBASE: project Projekt7, the node's theme and
        ' Laenge, and the element's name Raum1.
        Theme.UserDefinedFunctions = "Function Info()" & vbLf & "Return PROJECT.Name & "":"" & NODE.ThemeStr & "":"" & NODE.ThemeFieldValColl(""Laenge"") & "":"" & GBASE.Name" & vbLf & "End Function"
        Assert.Equal("Projekt7:Raum:3:Raum1", Calculated())
        ' The changed Laenge shows at the next read, so the result follows the node's current
        ' values.
        Node.ThemeFieldValColl("Laenge") = "5"
        Assert.Equal("Projekt7:Raum:5:Raum1", Calculated())
    End Sub

    <Fact> Public Sub FaultySourceOrMissingFunctionLeavesFieldEmpty()
        ' "Return a *" does not compile, so the field reads as Nothing while plain fields such as
        ' Breite still read.
        Theme.UserDefinedFunctions = "Function Mal(a, b)" & vbLf & "Return a *" & vbLf & "End Function"
        Assert.Null(Calculated())
        Assert.Equal("4", Calculated("Breite"))
        ' The source now defines only Plus while the formula still calls Mal, so the field stays
        ' empty.
        Theme.UserDefinedFunctions = "Function Plus(a, b)" & vbLf & "Return a + b" & vbLf & "End Function"
        Assert.Null(Calculated())
        Theme.FieldTable.Rows(2)(TORTERIOTheme.ThemeFieldCols.StdValue) = "Plus(Laenge,Breite)"
        Assert.Equal("34", Calculated()) ' field values are text, so + joins them
    End Sub

    <Fact> Public Sub RestoredThemeCompilesOnFirstUse()
        Theme.UserDefinedFunctions = "Function Mal(a, b)" & vbLf & "Return a * b" & vbLf & "End Function"
        Dim stream As New IO.MemoryStream()
        ' A binary round trip of the theme; the copy then replaces it in the main document's
        ' themes.
        Dim formatter As New Runtime.Serialization.Formatters.Binary.BinaryFormatter()
        formatter.Serialize(stream, Theme)
        stream.Position = 0
        XMLDoc.MainXMLDoc.Themes(Theme.ThemeName) = formatter.Deserialize(stream)
        ' The node now resolves to the restored copy, which still yields 12 without its source
        ' being set again.
        Assert.NotSame(Theme, Node.Theme)
        Assert.Equal("12", Calculated())
    End Sub
End Class
