Imports System.ComponentModel
Imports System.Drawing.Design
Imports TORTERIO.TORTERIOGeometrics
Imports TORTERIO.XMLStructure.XMLDocument

''' <summary>A theme's user-defined functions compute its calculated fields (Berechnungsfeld) in a node's property grid.</summary>
Public Class UserFunctionTests
    Private ReadOnly Theme As TORTERIOTheme
    Private ReadOnly Node As New TORTERIOGraphNode()

    ''' <summary>A document with theme "Raum" (Laenge, Breite, calculated field Flaeche) and one polyline with its node, Laenge 3 and Breite 4.</summary>
    Public Sub New()
        Dim doc As New XMLDoc()
        XMLDoc.MainXMLDoc = doc
        XMLDoc.CurrentXMLDoc = doc
        TORTERIOTheme.CurrentCategory = "keine" ' the host's category choice: all fields
        Theme = New TORTERIOTheme("Raum")
        For Each f As String() In {({"Laenge", "Zahl", ""}), ({"Breite", "Zahl", ""}), ({"Flaeche", "Berechnungsfeld", "Mal(Laenge,Breite)"})}
            Dim row As DataRow = Theme.FieldTable.NewRow
            row(TORTERIOTheme.ThemeFieldCols.Name) = f(0)
            row(TORTERIOTheme.ThemeFieldCols.Type) = f(1)
            row(TORTERIOTheme.ThemeFieldCols.TypeInt) = f(1)
            row(TORTERIOTheme.ThemeFieldCols.FieldMultiply) = 1
            row(TORTERIOTheme.ThemeFieldCols.StdValue) = f(2)
            Theme.AddField(row)
        Next
        doc.AddTheme(Theme)
        doc.Themes.Add(Theme, Theme.ThemeName) ' AddTheme is left unimplemented in XMLDoc
        Dim line = doc.GraphDoc.AddPolyLine("Raum1", {New TORTERIOPoint(0, 0), New TORTERIOPoint(3, 0), New TORTERIOPoint(3, 4)})
        Node.GElement = line
        line.AttachedObjects = Node
        Node.ThemeStr = Theme.ThemeName
        Node.ThemeFieldValColl("Laenge") = "3"
        Node.ThemeFieldValColl("Breite") = "4"
    End Sub

    ''' <summary>The calculated field as the property grid reads it from the node's descriptor.</summary>
    Private Function Calculated(Optional name As String = "Flaeche") As Object
        Dim values As TORTERIOTypeDescriptor = Node.ThemeFieldValues
        Return TypeDescriptor.GetProperties(values)(name).GetValue(values)
    End Function

    <Fact> Public Sub GridShowsFunctionResultAndFollowsEditedSource()
        Theme.UserDefinedFunctions = "Function Mal(a, b)" & vbLf & "Return a * b" & vbLf & "End Function"
        InGrid(Node.ThemeFieldValues, Sub(grid)
                                          Assert.Equal("12", GridRow(grid, "Flaeche").Value)

                                          ' The theme's "Benutzerdefinierte Funktionen" opens the long-text form; OK takes the new source.
                                          Dim source As String = "Function Mal(a, b)" & vbLf & "Return a * b * 10" & vbLf & "End Function"
                                          grid.SelectedObject = Theme
                                          Dim shown As String = Nothing
                                          Edit(grid, "Benutzerdefinierte Funktionen", Sub(f)
                                                                                          shown = Find(Of TextBox)(f, "txtValue").Text
                                                                                          Find(Of TextBox)(f, "txtValue").Text = source
                                                                                          Find(Of Button)(f, "cmdOK").PerformClick()
                                                                                      End Sub)
                                          Assert.Contains("Return a * b" & vbLf, shown)
                                          Assert.Equal(source, Theme.UserDefinedFunctions)
                                          grid.SelectedObject = Node.ThemeFieldValues
                                          Assert.Equal("120", GridRow(grid, "Flaeche").Value)
                                      End Sub)
    End Sub

    <Fact> Public Sub FunctionsReadNodeAndProject()
        XMLProject.AddProjectGroup("Gruppe")
        XMLProject.ActiveProjectGroup = "Gruppe"
        XMLProject.AddProject("Projekt7")
        CType(XMLProject.XMLProjects("Projekt7"), XMLProject).Active = True
        Theme.FieldTable.Rows(2)(TORTERIOTheme.ThemeFieldCols.StdValue) = "Info()"
        Theme.UserDefinedFunctions = "Function Info()" & vbLf & "Return PROJECT.Name & "":"" & NODE.ThemeStr & "":"" & NODE.ThemeFieldValColl(""Laenge"") & "":"" & GBASE.Name" & vbLf & "End Function"
        Assert.Equal("Projekt7:Raum:3:Raum1", Calculated())
        Node.ThemeFieldValColl("Laenge") = "5"
        Assert.Equal("Projekt7:Raum:5:Raum1", Calculated())
    End Sub

    <Fact> Public Sub FaultySourceOrMissingFunctionLeavesFieldEmpty()
        Theme.UserDefinedFunctions = "Function Mal(a, b)" & vbLf & "Return a *" & vbLf & "End Function"
        Assert.Null(Calculated())
        Assert.Equal("4", Calculated("Breite"))
        Theme.UserDefinedFunctions = "Function Plus(a, b)" & vbLf & "Return a + b" & vbLf & "End Function"
        Assert.Null(Calculated())
        Theme.FieldTable.Rows(2)(TORTERIOTheme.ThemeFieldCols.StdValue) = "Plus(Laenge,Breite)"
        Assert.Equal("34", Calculated()) ' field values are text, so + joins them
    End Sub

    <Fact> Public Sub RestoredThemeCompilesOnFirstUse()
        Theme.UserDefinedFunctions = "Function Mal(a, b)" & vbLf & "Return a * b" & vbLf & "End Function"
        Dim stream As New IO.MemoryStream()
        Dim formatter As New Runtime.Serialization.Formatters.Binary.BinaryFormatter()
        formatter.Serialize(stream, Theme)
        stream.Position = 0
        XMLDoc.MainXMLDoc.Themes(Theme.ThemeName) = formatter.Deserialize(stream)
        Assert.NotSame(Theme, Node.Theme)
        Assert.Equal("12", Calculated())
    End Sub
End Class
