' Loads a SpreadsheetML workbook into worksheet objects keyed by sheet name, and exposes the
' workbook's document properties as strings read and written through the DocumentProperties
' element. The FillXML overloads write data into the worksheet named "Tabelle1". The ArrayList
' overload repeats the template rows found between START and END marker rows once per graph node.
' The DataSet path appends table rows as directed by the entries in NamedCells. The DataView,
' DataTable and Object overloads convert their input and end in the DataSet path. WmlAnnotation
' wraps a WordprocessingML annotation element and, for bookmark starts, finds the first following
' w:t node so its text can be read or replaced.
Imports TORTERIO.TORTERIOCollections
Imports System.Xml
Public Class XLMLDocument
    ''' <summary>
    ''' ParseCommand maps a named-cell name to one of these values, but FillXML(DataSet) only acts
    ''' on Table and UndefImport; every other value leaves the sheet unchanged.
    ''' </summary>
    Enum XLMLCommands
        Column
        TableColumn
        Table
        All
        WSColumn
        WSTable
        UndefImport
        none
    End Enum

    ''' <summary>
    ''' The marker text is compared against the upper-cased CellName of a row's first cell, so "end"
    ''' and "End" also match.
    ''' </summary>
    Private Const AbschnittEnde As String = "END"
    Private Const AbschnittStart As String = "START"
    Private pXDoc As Xml.XmlDocument
    Private pXLMLDocNode As XmlNode
    Private pDocPropNode As XmlNode
    Private pNamedCells As New List(Of String)
    Private pWorkSheets As New TORTERIOHashArrayList

    ''' <summary>
    ''' If the file does not exist, nothing is loaded and Worksheets stays empty. Any exception
    ''' during loading is caught and ignored, so the object keeps whatever fields were set before
    ''' the failure.
    ''' </summary>
    Public Sub New(ByVal XLMLDocPath As String)
        Dim tmpNode As XmlNode
        Dim tmpWS As XLMLWorkSheet
        Dim tmpEx As Exception
        If IO.File.Exists(XLMLDocPath) Then
            Try
                pXDoc = New Xml.XmlDocument()
                ' With no resolver, Load does not fetch external DTDs or entities that the file
                ' references.
                pXDoc.XmlResolver = Nothing
                pXDoc.Load(XLMLDocPath)
                ' Item matches a child by qualified name, so a root element that is not named
                ' exactly "Workbook" leaves the document without worksheets or properties.
                pXLMLDocNode = pXDoc.Item("Workbook")
                If pXLMLDocNode IsNot Nothing Then
                    pDocPropNode = pXLMLDocNode.Item("DocumentProperties")
                    ' Only element children named Worksheet become sheets; each sheet gets this
                    ' document as its owner and is stored under its own Name, which FillXML later
                    ' looks up as "Tabelle1".
                    For Each tmpNode In pXLMLDocNode.ChildNodes
                        If tmpNode.NodeType = XmlNodeType.Element _
                            AndAlso tmpNode.Name = "Worksheet" Then
                            tmpWS = New XLMLWorkSheet(tmpNode, Me)
                            pWorkSheets.Add(tmpWS, tmpWS.Name)
                        End If
                    Next
                End If
            Catch tmpEx
            End Try
        End If

    End Sub

    Public ReadOnly Property XMLDoc() As Xml.XmlDocument
        Get
            Return pXDoc
        End Get
    End Property

    Public ReadOnly Property Worksheets() As TORTERIOHashArrayList
        Get
            Return pWorkSheets
        End Get
    End Property

    ''' <summary>
    ''' This getter and the property accessors below share one pattern. The getter returns the first
    ''' text child of the named element, and a missing element or child ends in the catch with an
    ''' empty string. The setter only rewrites an existing text child and silently does nothing
    ''' otherwise.
    ''' </summary>
    Public Property Author() As String
        Get
            Dim tmpNode As XmlNode
            Dim tmpEx As Exception
            Try
                tmpNode = pDocPropNode.Item("Author")
                Return tmpNode.FirstChild.Value
            Catch tmpEx
                Return String.Empty
            End Try
        End Get
        Set(ByVal value As String)
            Dim tmpNode As XmlNode
            Dim tmpEx As Exception
            Try
                tmpNode = pDocPropNode.Item("Author")
                tmpNode.FirstChild.Value = value
            Catch tmpEx

            End Try
        End Set
    End Property

    Public Property LastAuthor() As String
        Get
            Dim tmpNode As XmlNode
            Dim tmpEx As Exception
            Try
                tmpNode = pDocPropNode.Item("LastAuthor")
                Return tmpNode.FirstChild.Value
            Catch tmpEx
                Return String.Empty
            End Try
        End Get
        Set(ByVal value As String)
            Dim tmpNode As XmlNode
            Dim tmpEx As Exception
            Try
                tmpNode = pDocPropNode.Item("LastAuthor")
                tmpNode.FirstChild.Value = value
            Catch tmpEx

            End Try
        End Set
    End Property

    Public Property Created() As String
        Get
            Dim tmpNode As XmlNode
            Dim tmpEx As Exception
            Try
                tmpNode = pDocPropNode.Item("Created")
                Return tmpNode.FirstChild.Value
            Catch tmpEx
                Return String.Empty
            End Try
        End Get
        Set(ByVal value As String)
            Dim tmpNode As XmlNode
            Dim tmpEx As Exception
            Try
                tmpNode = pDocPropNode.Item("Created")
                tmpNode.FirstChild.Value = value
            Catch tmpEx

            End Try
        End Set
    End Property

    Public Property Company() As String
        Get
            Dim tmpNode As XmlNode
            Dim tmpEx As Exception
            Try
                tmpNode = pDocPropNode.Item("Company")
                Return tmpNode.FirstChild.Value
            Catch tmpEx
                Return String.Empty
            End Try
        End Get
        Set(ByVal value As String)
            Dim tmpNode As XmlNode
            Dim tmpEx As Exception
            Try
                tmpNode = pDocPropNode.Item("Company")
                tmpNode.FirstChild.Value = value
            Catch tmpEx

            End Try
        End Set
    End Property

    Public Property Version() As String
        Get
            Dim tmpNode As XmlNode
            Dim tmpEx As Exception
            Try
                tmpNode = pDocPropNode.Item("Version")
                Return tmpNode.FirstChild.Value
            Catch tmpEx
                Return String.Empty
            End Try
        End Get
        Set(ByVal value As String)
            Dim tmpNode As XmlNode
            Dim tmpEx As Exception
            Try
                tmpNode = pDocPropNode.Item("Version")
                tmpNode.FirstChild.Value = value
            Catch tmpEx

            End Try
        End Set
    End Property

    Public ReadOnly Property NamedCells() As List(Of String)
        Get
            Return pNamedCells
        End Get
    End Property

    ''' <summary>
    ''' Returns the rows strictly between the first START row and the first END row. For rows [H,
    ''' START, A, B, END, F] this gives [A, B]. Because END is tested first, an END before any START
    ''' stops the scan with an empty list. Every row reached must have at least one cell.
    ''' </summary>
    Private Function GetPartFromTable(ByVal tTable As XLMLTable) As ArrayList
        Dim tmpRows As New ArrayList
        Dim tmpPart As Boolean = False
        For i As Integer = 0 To tTable.Rows.Count - 1
            If tTable.Rows.Item(i).Cells(0).CellName.ToUpper = AbschnittEnde Then
                Exit For
            ElseIf tmpPart Then
                tmpRows.Add(tTable.Rows.Item(i))
            ElseIf tTable.Rows.Item(i).Cells(0).CellName.ToUpper = AbschnittStart Then
                tmpPart = True
            End If
        Next
        Return tmpRows
    End Function

    ''' <summary>
    ''' Returns the rows before the first START row, or every row when no START row exists; for [H,
    ''' START, A, END, F] this gives [H].
    ''' </summary>
    Private Function GetStartRows(ByVal tTable As XLMLTable) As ArrayList
        Dim tmpRows As New ArrayList
        Dim tmpPart As Boolean = False
        For i As Integer = 0 To tTable.Rows.Count - 1
            If tTable.Rows.Item(i).Cells(0).CellName.ToUpper = AbschnittStart Then
                Exit For
            Else
                tmpRows.Add(tTable.Rows.Item(i))
            End If
        Next
        Return tmpRows
    End Function

    ''' <summary>
    ''' Returns the rows after the first END row, leaving out any later END rows. For [H, START, A,
    ''' END, F1, F2] this gives [F1, F2]; without an END row the list is empty.
    ''' </summary>
    Private Function GetEndRows(ByVal tTable As XLMLTable) As ArrayList
        Dim tmpRows As New ArrayList
        Dim tmpPart As Boolean = False
        For i As Integer = 0 To tTable.Rows.Count - 1

            If tTable.Rows.Item(i).Cells(0).CellName.ToUpper = AbschnittEnde Then
                tmpPart = True
            ElseIf tmpPart Then
                tmpRows.Add(tTable.Rows.Item(i))
            End If
        Next
        Return tmpRows
    End Function

    ''' <summary>
    ''' Splits the sheet into header, template and footer rows, clears the table, and writes the
    ''' header rows back. Each node then gets one copy of the template rows, filled from that node,
    ''' and the footer rows follow.
    ''' </summary>
    Public Sub FillXML(ByVal nodes As ArrayList)
        ' All three slices are read from the table's current rows, so they must be taken before
        ' ClearRows is called below.
        Dim tStartRows As ArrayList = GetStartRows(Worksheets.Item("Tabelle1").Table)
        Dim tEndRows As ArrayList = GetEndRows(Worksheets.Item("Tabelle1").Table)
        Dim tDocuRows As ArrayList = GetPartFromTable(Worksheets.Item("Tabelle1").Table)
        Dim tTable As XLMLTable = Worksheets.Item("Tabelle1").Table
        tTable.ClearRows()
        insertRows(tTable, tStartRows)
        Dim tCellCtr As XLMLCell
        Dim tRowCtr As XLMLRow

        For i As Integer = 0 To nodes.Count - 1
            For j As Integer = 0 To tDocuRows.Count - 1
                ' Each template row of a node lands after the header rows. With 2 header rows and
                ' 3 template rows, node 1, row 0 gives 1*3+0+2+1 = 6.
                tRowCtr = tTable.AppendRow((i * tDocuRows.Count + j) + tStartRows.Count + 1)
                For k As Integer = 0 To tDocuRows.Item(j).cells.Count - 1
                    ' A new cell takes the template cell's CellIndex and empty text, then receives
                    ' a clone of each attribute of the template cell's node so its formatting
                    ' carries over.
                    tCellCtr = tRowCtr.AppendCell(TryCast(tDocuRows.Item(j).cells(k), XLMLCell).CellIndex, "")
                    For Each tXMLAttr As XmlAttribute In tDocuRows.Item(j).cells(k).cellnode.attributes
                        tCellCtr.Cellnode.Attributes.Append(tXMLAttr.Clone)
                    Next
                Next
                ' Values are set by position, which relies on the new row's cells following the
                ' same order in which the loop above appended them from the template. Each value
                ' is looked up in the node's ThemeFieldValColl under the template cell's CellName.
                For l As Integer = 0 To TryCast(tDocuRows.Item(j), XLMLRow).Cells.Count - 1
                    Dim tvalue As String
                    tvalue = TryCast(nodes.Item(i), TORTERIOGraphNode).ThemeFieldValColl(TryCast(TryCast(tDocuRows.Item(j), XLMLRow).Cells.Item(l), XLMLCell).CellName)
                    TryCast(tRowCtr.Cells(l), XLMLCell).Value = tvalue
                Next
            Next
        Next
        insertRows(tTable, tEndRows)

        ' Sets the declared row count to one more than the number of rows now in the table.
        tTable.ExpandedRowCount = tTable.Rows.Count + 1
    End Sub

    ''' <summary>
    ''' Each row is appended at index Rows.Count + 1, directly after the current last row. A table
    ''' holding 2 rows gets its next row at index 3. Cell index, value and every attribute are
    ''' copied from the source cell.
    ''' </summary>
    Private Sub insertRows(ByRef tTable As XLMLTable, ByVal tRows As ArrayList)
        Dim tCellCtr As XLMLCell
        Dim tRowCtr As XLMLRow
        For j As Integer = 0 To tRows.Count - 1
            tRowCtr = tTable.AppendRow((tTable.Rows.Count + 1))
            For k As Integer = 0 To (tRows.Item(j).cells.Count - 1)
                tCellCtr = tRowCtr.AppendCell(TryCast(tRows.Item(j).cells(k), XLMLCell).CellIndex, "")
                tCellCtr.Value = TryCast(tRows.Item(j).cells(k), XLMLCell).Value
                For Each tXMLAttr As XmlAttribute In tRows.Item(j).cells(k).cellnode.attributes
                    tCellCtr.Cellnode.Attributes.Append(tXMLAttr.Clone)
                Next
            Next
        Next
    End Sub

    ''' <summary>
    ''' Each named-cell entry has the form "name;a;b". Field 0 selects the command and, for Table,
    ''' the DataTable. Field 1 is the row index of the first appended row. An entry with fewer than
    ''' three fields makes the indexing throw.
    ''' </summary>
    Public Sub FillXML(ByVal ds As DataSet)
        For Each DCMndCell As String In pNamedCells
            Dim mainOffset As Integer
            Dim colOffset As Integer
            Dim DSObjName As String
            Dim tmpCmd As XLMLCommands
            colOffset = DCMndCell.Split(";")(1)
            mainOffset = DCMndCell.Split(";")(2)
            DSObjName = DCMndCell.Split(";")(0)
            tmpCmd = ParseCommand(DSObjName)
            Select Case tmpCmd
                Case XLMLCommands.Table
                    ' The table name is the entry name with every "__" removed, so "__Orders__"
                    ' reads table "Orders". A missing table returns Nothing and the entry is
                    ' skipped.
                    Dim DataTable As DataTable = ds.Tables.Item(DSObjName.Replace("__", ""))
                    If DataTable IsNot Nothing Then
                        Dim pXLMLTable As XLMLTable = Worksheets.Item("Tabelle1").Table
                        Dim tmpMainIndex As Integer = colOffset
                        ' The declared row count grows by the number of incoming rows before they
                        ' are appended.
                        pXLMLTable.ExpandedRowCount += DataTable.Rows.Count
                        For Each DR As DataRow In DataTable.Rows
                            Dim tmpRow As XLMLRow = pXLMLTable.AppendRow(tmpMainIndex)
                            For i As Integer = 0 To DataTable.Columns.Count - 1
                                ' Cells are placed 1-based by column position, and each field is
                                ' turned into text by concatenation with an empty string.
                                tmpRow.AppendCell(i + 1, DR.Item(i) & "")
                            Next
                            tmpMainIndex += 1
                        Next
                    End If
                ' UndefImport ignores names and always takes the DataSet's first table.
                Case XLMLCommands.UndefImport
                    If ds IsNot Nothing AndAlso ds.Tables.Count > 0 Then
                        Dim DataTable As DataTable = ds.Tables(0)
                        If DataTable IsNot Nothing Then
                            Dim pXLMLTable As XLMLTable = Worksheets.Item("Tabelle1").Table
                            Dim tmpMainIndex As Integer = colOffset
                            pXLMLTable.ExpandedRowCount += DataTable.Rows.Count
                            For Each DR As DataRow In DataTable.Rows
                                Dim tmpRow As XLMLRow = pXLMLTable.AppendRow(tmpMainIndex)
                                For i As Integer = 0 To DataTable.Columns.Count - 1
                                    tmpRow.AppendCell(i + 1, DR.Item(i) & "")
                                Next
                                tmpMainIndex += 1
                            Next
                        End If
                    End If

            End Select

        Next

    End Sub

    Public Sub FillXML(ByVal dt As DataTable)
        Dim ds As New DataSet
        ' A copy is added because a DataTable can belong to only one DataSet, and the caller's
        ' table may already have one.
        ds.Tables.Add(dt.Copy)
        FillXML(ds)
    End Sub

    Public Sub FillXML(ByVal DataSource As Object)
        ' Dispatch uses the exact runtime type name, so a class derived from DataTable or DataSet
        ' matches no case and nothing is filled.
        Select Case DataSource.GetType.Name
            Case GetType(DataView).Name
                Dim DataView As DataView = DataSource
                ' Clone copies only the schema; the loop then copies the rows visible through the
                ' view, in view order, column by column.
                Dim DT As DataTable = DataView.Table.Clone
                Dim Row As DataRow
                Dim rviewrow As DataRowView
                For i As Integer = 0 To DataView.Count - 1
                    Row = DT.NewRow
                    rviewrow = DataView.Item(i)
                    For j As Integer = 0 To DT.Columns.Count - 1
                        Row.Item(j) = rviewrow.Item(j)
                    Next
                    DT.Rows.Add(Row)
                Next
                FillXML(DT)
            Case GetType(DataTable).Name
                FillXML(CType(DataSource, DataTable))
            Case GetType(DataSet).Name
                FillXML(CType(DataSource, DataSet))
        End Select

    End Sub

    ''' <summary>
    ''' Cases are tested in order. "UndefImport" gives UndefImport, "__A__B" gives TableColumn,
    ''' "Orders" gives Column and "__xx__" gives All. "__Orders__" fails every earlier test and
    ''' falls to Else, giving Table. An empty name makes Substring throw.
    ''' </summary>
    Private Function ParseCommand(ByVal Cmd As String) As XLMLCommands
        Select Case True
            Case Cmd = "UndefImport"
                Return XLMLCommands.UndefImport
            Case Cmd Like "__?*__?*"
                Return XLMLCommands.TableColumn
            Case Not Cmd.Substring(0, 1) = "_"
                Return XLMLCommands.Column
            ' Here the name is the Like pattern and the literal "__*" is the text being tested.
            Case "__*" Like Cmd
                Return XLMLCommands.Table
            Case Cmd = "__xx__"
                Return XLMLCommands.All
            Case Else
                Return XLMLCommands.Table
        End Select

    End Function


End Class

''' <summary>
''' Wraps one annotation element. When it is a bookmark start, the constructor locates the text node
''' that Text reads and writes. ErrState becomes 1 when that search runs out of nodes.
''' </summary>
Public Class WmlAnnotation
    Private pNode As XmlNode
    Private pTextNode As XmlNode
    Private pErrState As Integer = 0

    Public Sub New(ByVal Node As XmlNode)
        Dim pTempNode As XmlNode
        Dim pParentTried As Boolean = False

        pNode = Node
        pTempNode = Node.NextSibling
        ' The search walks the following siblings, testing each subtree for a w:t node. When the
        ' siblings run out, it tries the parent's subtree once and then the parent's following
        ' siblings. A second run-out sets ErrState to 1. Nodes that are not bookmark starts skip
        ' the search, so ContainsText is False.
        While (pTextNode Is Nothing) AndAlso IsBeginBookmark()
            pTextNode = GetTextNode(pTempNode)
            If (pTempNode Is Nothing) AndAlso (pParentTried = False) Then
                pParentTried = True
                pTempNode = Node.ParentNode
            ElseIf pTempNode IsNot Nothing Then
                pTempNode = pTempNode.NextSibling
            Else
                pErrState = 1
                Exit Sub
            End If
        End While
    End Sub

    ''' <summary>
    ''' The attribute is matched by its qualified name, so only the exact prefix "w" counts; an
    ''' empty string means no such attribute.
    ''' </summary>
    Public ReadOnly Property AnnotationName() As String
        Get
            For j As Integer = 0 To pNode.Attributes.Count - 1
                If pNode.Attributes.Item(j).Name = "w:name" Then
                    Return pNode.Attributes.Item(j).Value
                End If
            Next
            Return ""
        End Get
    End Property

    ''' <summary>
    ''' The first "w:type" attribute decides. If there is none, the getter ends without a Return and
    ''' yields the Boolean default, False.
    ''' </summary>
    Public ReadOnly Property IsBeginBookmark() As Boolean
        Get
            Dim pAttrValue As String
            For j As Integer = 0 To pNode.Attributes.Count - 1
                If pNode.Attributes.Item(j).Name = "w:type" Then
                    pAttrValue = pNode.Attributes.Item(j).Value
                    If pAttrValue = "Word.Bookmark.Start" Then
                        Return True
                    Else
                        Return False
                    End If
                End If
            Next
        End Get
    End Property

    Public ReadOnly Property Id() As Integer
        Get

        End Get
    End Property

    Public ReadOnly Property ContainsText() As Boolean
        Get
            If pTextNode Is Nothing Then Return False
            Return True
        End Get
    End Property

    Public ReadOnly Property ErrState() As Integer
        Get
            Return pErrState
        End Get
    End Property

    ''' <summary>
    ''' Both accessors work on the first child of the located w:t node. Without a located node,
    ''' reading gives an empty string and writing has no effect.
    ''' </summary>
    Public Property Text() As String
        Get
            If pTextNode IsNot Nothing Then
                Return pTextNode.FirstChild.Value
            End If
            Return ""
        End Get
        Set(ByVal value As String)
            If pTextNode IsNot Nothing Then
                pTextNode.FirstChild.Value = value
            End If
        End Set
    End Property

    ''' <summary>
    ''' Searches depth-first in document order and returns the first node whose qualified name is
    ''' "w:t", or Nothing when the subtree has none.
    ''' </summary>
    Private Function GetTextNode(ByVal Node As XmlNode) As XmlNode
        Dim m_txtNode As XmlNode = Nothing
        If Not Node Is Nothing Then
            If Node.Name = "w:t" Then
                m_txtNode = Node
            Else
                If Node.HasChildNodes Then
                    For Each tmpNode As XmlNode In Node.ChildNodes
                        m_txtNode = GetTextNode(tmpNode)
                        If (Not m_txtNode Is Nothing) AndAlso m_txtNode.Name = "w:t" Then
                            Exit For
                        End If
                    Next
                End If
            End If
        End If
        Return m_txtNode
    End Function

End Class
