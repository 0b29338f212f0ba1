Imports System.IO
Imports System.Linq
Imports TORTERIO.TORTERIOGeometrics
Imports TORTERIO.TORTERIO2DEngine.TORTERIOGraphObjects
Imports TORTERIO.XMLStructure.XMLDocument

''' <summary>The Excel 2003 XML workbook fill (XLMLDocument) and the Word 2003 XML report per object (XMLReport).</summary>
Public Class ReportTests
    Private ReadOnly Dir As String = Path.Combine(Path.GetTempPath(), "rep" & Guid.NewGuid().ToString("N"))

    Public Sub New()
        Directory.CreateDirectory(Dir)
    End Sub

    ''' <summary>A new current drawing with theme "Pump" (fields Name, Flow, Note) and layer TORTERIO.</summary>
    Private Shared Function NewDrawing() As XMLDoc
        Dim d As New XMLDoc
        XMLDoc.MainXMLDoc = d
        XMLDoc.CurrentXMLDoc = d
        Dim t As New TORTERIOTheme("Pump")
        For Each f As String In {"Name", "Flow", "Note"}
            Dim r As DataRow = t.FieldTable.NewRow
            r(TORTERIOTheme.ThemeFieldCols.Name) = f
            r(TORTERIOTheme.ThemeFieldCols.TypeInt) = TORTERIOTheme.ThemeFieldDataTyp.VarChar
            t.AddField(r)
        Next
        d.Themes.Add(t, t.ThemeName)
        d.Themes.Add(New TORTERIOTheme("Valve"), "Valve")
        d.GraphDoc.LayerManager.AddLayer("TORTERIO")
        Return d
    End Function

    ''' <summary>A polyline on layer TORTERIO carrying a node of the theme with the values "field=value".</summary>
    Private Shared Function AddNode(d As XMLDoc, name As String, theme As String, ParamArray vals() As String) As ISHGPolyLine
        Dim g As ISHGPolyLine = d.GraphDoc.AddPolyLine(name, {New TORTERIOPoint(0, 0), New TORTERIOPoint(1, 1)})
        g.LayerName = "TORTERIO"
        Dim n As New TORTERIOGraphNode
        n.ThemeStr = theme
        For Each v As String In vals
            n.ThemeFieldValColl(v.Split("="c)(0)) = v.Split("="c)(1)
        Next
        g.AttachedObjects = n
        n.GElement = g
        Return g
    End Function

    Private Function WriteFile(name As String, text As String) As String
        Dim p As String = Path.Combine(Dir, name)
        File.WriteAllText(p, text)
        Return p
    End Function

    Private Const Wb As String = "<?xml version=""1.0""?><Workbook xmlns=""urn:schemas-microsoft-com:office:spreadsheet"" xmlns:ss=""urn:schemas-microsoft-com:office:spreadsheet""><Worksheet ss:Name=""Tabelle1""><Table ss:ExpandedColumnCount=""3"" ss:ExpandedRowCount=""{0}"">{1}</Table></Worksheet></Workbook>"

    ''' <summary>A row of cells: "text", "=name" (empty named cell), "text=name" (named cell with text), "@2:..." (cell with ss:Index 2).</summary>
    Private Shared Function Row(ParamArray cells() As String) As String
        Dim s As String = "<Row>"
        For Each c As String In cells
            Dim idx As String = ""
            If c.StartsWith("@") Then idx = " ss:Index=""" & c.Substring(1, 1) & """" : c = c.Substring(3)
            Dim p() As String = c.Split("="c)
            s &= "<Cell" & idx & "><Data ss:Type=""String"">" & p(0) & "</Data>" & If(p.Length > 1, "<NamedCell ss:Name=""" & p(1) & """/>", "") & "</Cell>"
        Next
        Return s & "</Row>"
    End Function

    ''' <summary>The saved workbook, loaded again: "row:cell=value cell=value" per row in document order.</summary>
    Private Shared Function Dump(file As String) As String
        Dim x As New Xml.XmlDocument
        x.Load(file) ' well-formed
        Dim t As XLMLTable = New XLMLDocument(file).Worksheets("Tabelle1").Table
        Return String.Join(" / ", t.Rows.Cast(Of XLMLRow).Select(Function(r) r.RowIndex & ":" & String.Join(" ", r.Cells.Cast(Of XLMLCell).Select(Function(c) c.CellIndex & "=" & c.Value))))
    End Function

    <Fact> Public Sub FillXMLWithNodesRepeatsTheTemplateRowsPerNode()
        Dim d As XMLDoc = NewDrawing()
        AddNode(d, "g1", "Pump", "Name=P1", "Flow=10", "Note=n1")
        AddNode(d, "g2", "Valve")
        AddNode(d, "g3", "Pump", "Name=P2", "Flow=20", "Note=n2")
        Dim src As String = WriteFile("t.xml", String.Format(Wb, 7, Row("Pumps") & Row("Name", "Flow") & Row("=START") & Row("=Name", "=Flow") & _
                                      Row("@2:=Note") & Row("=END") & Row("Total", "", "x")))
        Dim x As New XLMLDocument(src)
        x.FillXML(XMLReport.GetNodes4Report(XMLReport.ReportObjects.CurrentXMLDoc, "Pump"))
        Dim outFile As String = Path.Combine(Dir, "out.xml")
        x.XMLDoc.Save(outFile)
        Assert.Equal("1:1=Pumps / 2:1=Name 2=Flow / 3:1=P1 2=10 / 4:2=n1 / 5:1=P2 2=20 / 6:2=n2 / 7:1=Total 2= 3=x", Dump(outFile))
        Assert.Equal(8, New XLMLDocument(outFile).Worksheets("Tabelle1").Table.ExpandedRowCount)
        Assert.DoesNotContain("ss::", File.ReadAllText(outFile))
    End Sub

    <Fact> Public Sub FillXMLWithDataLandsFromTheNamedCellOn()
        Dim src As String = WriteFile("d.xml", String.Format(Wb, 6, Row("Orders") & Row("T=__T") & Row("") & Row("") & Row("") & Row("U=UndefImport")))
        Dim ds As New DataSet
        ds.Tables.Add("U").Columns.Add("A")
        ds.Tables("U").Rows.Add("u1")
        Dim t As DataTable = ds.Tables.Add("T")
        t.Columns.Add("No", GetType(Integer))
        t.Columns.Add("Item")
        For Each r As String In {"3 c", "1 a", "2", "4 d"}
            t.Rows.Add(r.Split(" "c))
        Next
        Dim expected() As String = {
            "1:1=Orders / 2:1=3 2=c / 3:1=1 2=a / 4:1=2 2= / 5:1=4 2=d / 6:1=u1",
            "1:1=Orders / 2:1=3 2=c / 3:1=1 2=a / 4:1=2 2= / 5:1=4 2=d / 6:1=3 2=c / 7:1=1 2=a / 8:1=2 2= / 9:1=4 2=d",
            "1:1=Orders / 2:1=3 2=c / 3:1=4 2=d / 4:1= / 5:1= / 6:1=3 2=c / 7:1=4 2=d"}
        Dim sources() As Object = {ds, t, New DataView(t, "No > 2", "No", DataViewRowState.CurrentRows)}
        For i As Integer = 0 To 2
            Dim x As New XLMLDocument(src)
            If i = 1 Then x.FillXML(t) Else x.FillXML(sources(i))
            Dim outFile As String = Path.Combine(Dir, "o" & i & ".xml")
            x.XMLDoc.Save(outFile)
            Assert.Equal(expected(i), Dump(outFile))
            Dim tb As XLMLTable = New XLMLDocument(outFile).Worksheets("Tabelle1").Table
            Assert.True(tb.ExpandedRowCount >= tb.Rows.Count, "ExpandedRowCount " & tb.ExpandedRowCount)
        Next
    End Sub
End Class
