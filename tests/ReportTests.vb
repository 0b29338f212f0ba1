Imports System.IO
Imports TORTERIO.XMLStructure.XMLDocument

''' <summary>The Excel 2003 XML workbook fill (XLMLDocument) and the Word 2003 XML report per object (XMLReport).</summary>
Public Class ReportTests
    Implements IDisposable
    ''' <summary>
    ''' A new folder per test instance; Dispose removes it with everything written into it.
    ''' </summary>
    Private ReadOnly Dir As String = NewFolder()

    Public Sub Dispose() Implements IDisposable.Dispose
        Directory.Delete(Dir, True)
    End Sub

    ''' <summary>A new main drawing with themes "Pump" (fields Name, Flow, Note) and "Valve", and layer TORTERIO.</summary>
    Private Shared Function PumpDrawing() As XMLDoc
        Dim d As XMLDoc = UseDoc()
        NewTheme(d, "Pump", "Name", "Flow", "Note")
        NewTheme(d, "Valve")
        ' The nodes added by the tests are put on this layer.
        d.GraphDoc.LayerManager.AddLayer("TORTERIO")
        Return d
    End Function

    ''' <summary>
    ''' {0} is the row count written into ss:ExpandedRowCount and {1} the rows; the sheet Tabelle1
    ''' has three columns.
    ''' </summary>
    Private Const Wb As String = "<?xml version=""1.0""?><Workbook xmlns=""urn:schemas-microsoft-com:office:spreadsheet"" xmlns:ss=""urn:schemas-microsoft-com:office:spreadsheet""><Worksheet ss:Name=""Tabelle1""><Table ss:ExpandedColumnCount=""3"" ss:ExpandedRowCount=""{0}"">{1}</Table></Worksheet></Workbook>"

    ''' <summary>A row of cells: "text", "=name" (empty named cell), "text=name" (named cell with text), "@2:..." (cell with ss:Index 2).</summary>
    Private Shared Function Row(ParamArray cells() As String) As String
        Dim s As String = "<Row>"
        For Each c As String In cells
            Dim idx As String = ""
            ' Only one digit after "@" is read, and the colon after it is skipped: "@2:=Note"
            ' gives ss:Index="2" and leaves "=Note".
            If c.StartsWith("@") Then idx = " ss:Index=""" & c.Substring(1, 1) & """" : c = c.Substring(3)
            ' "=START" splits into "" and START: an empty cell named START; "P1" alone gives a
            ' plain text cell.
            Dim p() As String = c.Split("="c)
            s &= "<Cell" & idx & "><Data ss:Type=""String"">" & p(0) & "</Data>" & If(p.Length > 1, "<NamedCell ss:Name=""" & p(1) & """/>", "") & "</Cell>"
        Next
        Return s & "</Row>"
    End Function

    ''' <summary>The saved workbook, loaded again: "row:cell=value cell=value" per row in document order.</summary>
    Private Shared Function Dump(file As String) As String
        Dim x As New Xml.XmlDocument
        ' Loading with XmlDocument first makes a malformed output fail here, before XLMLDocument
        ' reads it.
        x.Load(file) ' well-formed
        Dim t As XLMLTable = New XLMLDocument(file).Worksheets("Tabelle1").Table
        ' One row reads e.g. "3:1=P1 2=10": the row index, then index=value per cell.
        Return String.Join(" / ", t.Rows.Cast(Of XLMLRow).Select(Function(r) r.RowIndex & ":" & String.Join(" ", r.Cells.Cast(Of XLMLCell).Select(Function(c) c.CellIndex & "=" & c.Value))))
    End Function

    <Fact> Public Sub FillXMLWithNodesRepeatsTheTemplateRowsPerNode()
        Dim d As XMLDoc = PumpDrawing()
        AddNode(d, "g1", "Pump", "TORTERIO", {"Name=P1", "Flow=10", "Note=n1"})
        AddNode(d, "g2", "Valve", "TORTERIO")
        AddNode(d, "g3", "Pump", "TORTERIO", {"Name=P2", "Flow=20", "Note=n2"})
        ' Rows 3 and 6 mark START and END; the rows between them hold named cells Name, Flow and
        ' Note (Note in column 2) and are repeated per node. The markers are dropped, so two Pumps
        ' turn the seven template rows into the seven rows checked below.
        Dim src As String = NewFile(Path.Combine(Dir, "t.xml"), String.Format(Wb, 7, Row("Pumps") & Row("Name", "Flow") & Row("=START") & Row("=Name", "=Flow") & _
                                      Row("@2:=Note") & Row("=END") & Row("Total", "", "x")))
        Dim x As New XLMLDocument(src)
        ' Only nodes of theme Pump are passed, so the Valve g2 gets no rows.
        x.FillXML(XMLReport.GetNodes4Report(XMLReport.ReportObjects.CurrentXMLDoc, "Pump"))
        Dim outFile As String = Path.Combine(Dir, "out.xml")
        x.XMLDoc.Save(outFile)
        Assert.Equal("1:1=Pumps / 2:1=Name 2=Flow / 3:1=P1 2=10 / 4:2=n1 / 5:1=P2 2=20 / 6:2=n2 / 7:1=Total 2= 3=x", Dump(outFile))
        Assert.Equal(8, New XLMLDocument(outFile).Worksheets("Tabelle1").Table.ExpandedRowCount)
        ' No attribute may come out with a doubled namespace prefix.
        Assert.DoesNotContain("ss::", File.ReadAllText(outFile))
    End Sub

    <Fact> Public Sub FillXMLWithDataLandsFromTheNamedCellOn()
        ' Row 1 holds "Orders" named T, row 2 the cell named __T, rows 3 to 5 empty cells and row
        ' 6 the cell named UndefImport. Data starts at __T, not at the cell named after the table,
        ' and row 1 keeps Orders.
        Dim src As String = NewFile(Path.Combine(Dir, "d.xml"), String.Format(Wb, 6, Row("Orders=T") & Row("T=__T") & Row("") & Row("") & Row("") & Row("U=UndefImport")))
        Dim ds As New DataSet
        ds.Tables.Add("U").Columns.Add("A")
        ds.Tables("U").Rows.Add("u1")
        Dim t As DataTable = ds.Tables.Add("T")
        t.Columns.Add("No", GetType(Integer))
        t.Columns.Add("Item")
        ' "2" splits into a single value, so its Item stays empty and shows as "2=".
        For Each r As String In {"3 c", "1 a", "2", "4 d"}
            t.Rows.Add(r.Split(" "c))
        Next
        ' Expected per source. DataSet: T fills rows 2-5 from __T and U fills row 6 at
        ' UndefImport. Lone table: it is written at __T and again from row 6. View: filtered and
        ' sorted to 3 and 4, so rows 4 and 5 come out empty.
        Dim expected() As String = {
            "1:1=Orders / 2:1=3 2=c / 3:1=1 2=a / 4:1=2 2= / 5:1=4 2=d / 6:1=u1",
            "1:1=Orders / 2:1=3 2=c / 3:1=1 2=a / 4:1=2 2= / 5:1=4 2=d / 6:1=3 2=c / 7:1=1 2=a / 8:1=2 2= / 9:1=4 2=d",
            "1:1=Orders / 2:1=3 2=c / 3:1=4 2=d / 4:1= / 5:1= / 6:1=3 2=c / 7:1=4 2=d"}
        Dim sources() As Object = {ds, t, New DataView(t, "No > 2", "No", DataViewRowState.CurrentRows)}
        For i As Integer = 0 To 2
            Dim x As New XLMLDocument(src)
            ' sources(i) is typed Object, so those calls bind late by the value's run-time type;
            ' the plain table is passed typed.
            If i = 1 Then x.FillXML(t) Else x.FillXML(sources(i))
            Dim outFile As String = Path.Combine(Dir, "o" & i & ".xml")
            x.XMLDoc.Save(outFile)
            Assert.Equal(expected(i), Dump(outFile))
            Dim tb As XLMLTable = New XLMLDocument(outFile).Worksheets("Tabelle1").Table
            ' The declared row count must cover every row written.
            Assert.True(tb.ExpandedRowCount >= tb.Rows.Count, "ExpandedRowCount " & tb.ExpandedRowCount)
        Next
    End Sub

    <Fact> Public Sub FillXMLWritesIntoTemplateCellsWithoutDataOrIndex()
        ' Excel writes an empty cell without Data; a cell without ss:Index follows the cell before it.
        Dim src As String = NewFile(Path.Combine(Dir, "e.xml"), String.Format(Wb, 2, Row("Orders") & "<Row><Cell ss:StyleID=""s1""/><Cell><NamedCell ss:Name=""__T""/></Cell></Row>"))
        Dim x As New XLMLDocument(src)
        ' The named cell is found at row 2, column 2: the styled cell without Data counts as
        ' column 1.
        Assert.Equal({"__T;2;2"}, x.NamedCells)
        Dim t As New DataTable("T")
        t.Columns.Add("No")
        t.Columns.Add("Item")
        t.Rows.Add("1", "a")
        x.FillXML(t)
        x.XMLDoc.Save(Path.Combine(Dir, "eo.xml"))
        ' The two columns land in cells 1 and 2 of row 2; the styled cell without Data is written
        ' into.
        Assert.Equal("1:1=Orders / 2:1=1 2=a", Dump(Path.Combine(Dir, "eo.xml")))
    End Sub

    ''' <summary>
    ''' Three bookmarks: "Name" is a plain field name, "Pump__Flow" names theme and field, and
    ''' "Valve__Name" belongs to another theme, so a pump's report keeps its OTHER.
    ''' </summary>
    Private Const Wml As String = "<?xml version=""1.0"" encoding=""UTF-8"" standalone=""yes""?><w:wordDocument xmlns:w=""http://schemas.microsoft.com/office/word/2003/wordml"" xmlns:aml=""http://schemas.microsoft.com/aml/2001/core""><w:body>" & _
        "<w:p><aml:annotation aml:id=""0"" w:type=""Word.Bookmark.Start"" w:name=""Name""/><w:r><w:t>NAME</w:t></w:r><aml:annotation aml:id=""0"" w:type=""Word.Bookmark.End""/></w:p>" & _
        "<w:p><w:r><w:t>Flow: </w:t></w:r><aml:annotation aml:id=""1"" w:type=""Word.Bookmark.Start"" w:name=""Pump__Flow""/><w:r><w:t>FLOW</w:t></w:r><aml:annotation aml:id=""1"" w:type=""Word.Bookmark.End""/></w:p>" & _
        "<w:p><aml:annotation aml:id=""2"" w:type=""Word.Bookmark.Start"" w:name=""Valve__Name""/><w:r><w:t>OTHER</w:t></w:r><aml:annotation aml:id=""2"" w:type=""Word.Bookmark.End""/></w:p></w:body></w:wordDocument>"

    ''' <summary>Runs BuildReport into the folder outName (answering any message box) and lists "file=texts" sorted, the run's time stamp shown as T.</summary>
    Private Function Report(outName As String, objs As XMLReport.ReportObjects, theme As String, tf As Boolean, align As Integer, showTime As Boolean) As String
        Dim msgs As New List(Of String)
        NewFile(Path.Combine(Dir, "Report.xml"), Wml)
        ' Arguments in order: template, output folder, objects, theme pattern, tf, "_" as
        ' separator, align, "Name" as the field naming each file, showTime.
        WithDialogs(Sub() XMLReport.BuildReport(Dir & "\Report.xml", Dir & "\" & outName, objs, theme, tf, "_", align, "Name", showTime),
                    Noted(msgs))
        ' Any message box shown during the run fails the test.
        Assert.Empty(msgs)
        ' Ordinal sorting keeps the listing independent of culture.
        Return String.Join(" ", Directory.GetFiles(Path.Combine(Dir, outName)).OrderBy(Function(f) f, StringComparer.Ordinal).Select(Function(f)
            Dim x As New Xml.XmlDocument
            x.Load(f)
            ' A leading prefix of eight digits, an underscore and four digits is replaced by T, so
            ' the expected text stays fixed.
            Return Text.RegularExpressions.Regex.Replace(Path.GetFileName(f), "^\d{8}_\d{4}", "T") & "=" & String.Join("|", x.GetElementsByTagName("w:t").Cast(Of Xml.XmlNode).Select(Function(n) n.InnerText))
        End Function))
    End Function

    <Fact> Public Sub BuildReportWritesOneFilePerObjectNamedByField()
        Dim d As XMLDoc = PumpDrawing()
        AddNode(d, "g1", "Pump", "TORTERIO", {"Name=P1", "Flow=10"})
        AddNode(d, "g2", "Valve", "TORTERIO")
        AddNode(d, "g3", "Pump", "TORTERIO", {"Name=P2", "Flow=20"})
        ' g4 and g5 have no Name: the first gets "kein_Feldwert", the second the free name
        ' "kein_Feldwert_1".
        AddNode(d, "g4", "Pump", "TORTERIO", {"Flow=30"})
        AddNode(d, "g5", "Pump", "TORTERIO", {"Flow=40"})
        ' With align 0 the field value comes before "_Report", and the counter is attached to that
        ' value.
        Assert.Equal("P1_Report.xml=P1|Flow: |10|OTHER P2_Report.xml=P2|Flow: |20|OTHER kein_Feldwert_1_Report.xml=|Flow: |40|OTHER kein_Feldwert_Report.xml=|Flow: |30|OTHER",
                     Report("a", XMLReport.ReportObjects.CurrentXMLDoc, "Pump", True, 0, True))
        ' The time stamp prefix (TFShowTime False) is part of the name checked for a free one.
        Assert.Equal("T_Report_P1.xml=P1|Flow: |10|OTHER T_Report_P2.xml=P2|Flow: |20|OTHER T_Report_kein_Feldwert.xml=|Flow: |30|OTHER T_Report_kein_Feldwert_1.xml=|Flow: |40|OTHER",
                     Report("b", XMLReport.ReportObjects.CurrentXMLDoc, "P*", True, 1, False))
    End Sub

    <Fact> Public Sub BuildReportTakesTheSelectionOrAllDrawingsOfTheProject()
        Dim d As XMLDoc = PumpDrawing()
        AddNode(d, "g1", "Pump", "TORTERIO", {"Name=P1", "Flow=10"}).GElement.Selected = True
        AddNode(d, "g2", "Valve", "TORTERIO").GElement.Selected = True
        AddNode(d, "g3", "Pump", "TORTERIO", {"Name=P2", "Flow=20"})
        ' Each object's report is filled from the template as written: the valve's keeps no value of the pump before it.
        Assert.Equal("T_ALL_Report_0001.xml=P1|Flow: |10|OTHER T_ALL_Report_0002.xml=NAME|Flow: |FLOW|OTHER", Report("s", XMLReport.ReportObjects.Selected, "*", False, 0, True))

        Dim b As New XMLDoc
        b.GraphDoc.LayerManager.AddLayer("TORTERIO")
        AddNode(b, "h1", "Pump", "TORTERIO", {"Name=P3", "Flow=30"})
        ' The empty .dwf files sit beside the saved .xml drawings of the same names, one in
        ' subfolder sub; the run below reports the pumps of both drawings.
        For Each f As String In {"a.dwf", "sub/b.dwf"}
            NewFile(Path.Combine(Dir, f))
        Next
        Assert.True(d.Save(Path.Combine(Dir, "a.xml"), True))
        Assert.True(b.Save(Path.Combine(Dir, "sub", "b.xml"), True))
        ActiveProject("Berichte", "P", Dir & "\a.dwf")
        ' Numbered in order across both drawings, with the theme name in each file name.
        Assert.Equal("T_Pump_Report_0001.xml=P1|Flow: |10|OTHER T_Pump_Report_0002.xml=P2|Flow: |20|OTHER T_Pump_Report_0003.xml=P3|Flow: |30|OTHER",
                     Report("all", XMLReport.ReportObjects.AllObjects, "Pump", False, 0, True))
    End Sub
End Class
