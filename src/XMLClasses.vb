''' <summary>
''' Implements Microsoft Softwares Spreadsheet XML specific addons
''' </summary>
''' <remarks></remarks>
Public Class XLMLWorkSheet

    ''' <summary>
    ''' The document wrapper shared by this sheet's tables, rows and cells; they use its XMLDoc to
    ''' create new nodes, and cells add to its NamedCells list.
    ''' </summary>
    Private pXLMLDoc As XLMLDocument
    Private pWSNode As Xml.XmlNode
    ''' <summary>
    ''' One wrapper per direct Table child element, in document order; non-element children are
    ''' skipped.
    ''' </summary>
    Private pTables As New List(Of XLMLTable)
    Public Sub New(ByVal WSNode As Xml.XmlNode, ByVal XLMLDoc As XLMLDocument)
        pWSNode = WSNode
        pXLMLDoc = XLMLDoc
        Dim lNodeChild As Xml.XmlNode
        Dim lNodeTable As XLMLTable

        If WSNode.HasChildNodes Then
            For Each lNodeChild In WSNode.ChildNodes
                If lNodeChild.NodeType = Xml.XmlNodeType.Element AndAlso lNodeChild.Name = "Table" Then
                    lNodeTable = New XLMLTable(lNodeChild, pXLMLDoc)
                    pTables.Add(lNodeTable)
                End If
            Next
        End If
    End Sub

    Public ReadOnly Property Name() As String
        Get
            ' A sheet without an ss:Name attribute makes the indexer return Nothing, and the
            ' exception from reading Value becomes an empty string.
            Try
                Return pWSNode.Attributes("ss:Name").Value
            Catch ex As Exception
                'nothing to do
                Return String.Empty
            End Try
        End Get
    End Property


    Public ReadOnly Property Table() As XLMLTable
        Get
            ' Only the first table is exposed; with no Table child the getter ends without a
            ' Return and yields Nothing.
            If pTables.Count > 0 Then
                Return pTables.Item(0)
            End If
        End Get
    End Property
End Class

Public Class XLMLTable
    Private pXLMLDoc As XLMLDocument
    Private pTableNode As Xml.XmlNode
    ''' <summary>
    ''' Rows keyed by their resolved row index; Row elements sharing an index are folded into one
    ''' XLMLRow through MergeRow.
    ''' </summary>
    Private pRows As New TORTERIOCollections.TORTERIOHashArrayList()
    Public Sub New(ByVal TableNode As Xml.XmlNode, ByVal XLMLDoc As XLMLDocument)
        Dim lNodeChild As Xml.XmlNode
        Dim lNodeRow As XLMLRow
        ' Index of the previous Row element; an unindexed row takes this value plus one, so a row
        ' with ss:Index 3 followed by one without an index resolve to 3 and 4.
        Dim LastNodeIndex As Integer
        pTableNode = TableNode
        pXLMLDoc = XLMLDoc
        If TableNode.HasChildNodes Then
            For Each lNodeChild In TableNode.ChildNodes
                If lNodeChild.NodeType = Xml.XmlNodeType.Element AndAlso lNodeChild.Name = "Row" Then
                    lNodeRow = New XLMLRow(lNodeChild, pXLMLDoc, LastNodeIndex)
                    If lNodeRow.RowIndex = 1 AndAlso Not pRows.Item(CStr(1)) Is Nothing Then
                        lNodeRow.LastIndex = LastNodeIndex
                    End If

                    ' Rows resolving to 0 or less are not stored; RowIndex gives -1 for an
                    ' ss:Index that does not convert. A later Row element with an index already
                    ' present adds its node and cells to the existing row instead of replacing it.
                    If lNodeRow.RowIndex > 0 Then
                        If pRows.ContainsKey(lNodeRow.RowIndex) Then
                            pRows.Item(CStr(lNodeRow.RowIndex)).MergeRow(lNodeChild)
                        Else
                            pRows.Add(lNodeRow, lNodeRow.RowIndex)
                        End If
                    End If
                    ' Taken from every Row element, stored or not, so the next unindexed row
                    ' continues from it.
                    LastNodeIndex = lNodeRow.RowIndex
                End If
            Next
        End If
    End Sub

    ''' <summary>
    ''' Alle vorhandenen Rows
    ''' </summary>
    ''' <value></value>
    ''' <returns></returns>
    ''' <remarks></remarks>
    Public ReadOnly Property Rows() As TORTERIOCollections.TORTERIOHashArrayList
        Get
            Return pRows
        End Get
    End Property

    ''' <summary>
    ''' Answer the XMLDoc Row with the given index, appending it to this table if it does not exist.
    ''' </summary>
    ''' <param name="Index">Index of the XMLDoc Row</param>
    ''' <returns>Ref to the XMLDoc Row</returns>
    ''' <remarks></remarks>
    Public Function AppendRow(ByVal Index As Integer) As XLMLRow
        ' Same integer key the constructor stores rows under, so an index read from the file is
        ' found here and not added twice.
        If Not pRows.ContainsKey(Index) Then
            Dim loXLMLRow As XLMLRow
            Dim lrow As System.Xml.XmlNode
            Dim lIndexAttr As Xml.XmlAttribute

            ' The new element gets an explicit ss:Index, so its position does not matter; it is
            ' appended after all existing children, so document order need not follow index order.
            lrow = pXLMLDoc.XMLDoc.CreateElement(Nothing, "Row", "urn:schemas-microsoft-com:office:spreadsheet")
            lIndexAttr = pXLMLDoc.XMLDoc.CreateAttribute("ss", "Index", "urn:schemas-microsoft-com:office:spreadsheet")
            lIndexAttr.Value = Index
            lrow.Attributes.Append(lIndexAttr)
            lrow = pTableNode.AppendChild(lrow)
            ' LastIndex stays 0 here, and the explicit ss:Index set above always takes precedence
            ' over it.
            loXLMLRow = New XLMLRow(lrow, pXLMLDoc)
            pRows.Add(loXLMLRow, Index)
            Return loXLMLRow
        Else
            Return pRows.Item(CStr(Index))
        End If
    End Function

    Public Sub ClearRows()
        Dim idx As Integer
        Dim lRemovedNodes As Integer
        If pTableNode.HasChildNodes Then
            lRemovedNodes = 0
            For idx = 0 To pTableNode.ChildNodes.Count - 1
                ' ChildNodes is live and shrinks with each removal, so the position is shifted
                ' back by the count removed. With children Column, Row, Row: idx 0 keeps Column,
                ' idx 1 removes the first Row, idx 2 reads position 1 and removes the second.
                If pTableNode.ChildNodes.Item(idx - lRemovedNodes).NodeType = Xml.XmlNodeType.Element AndAlso pTableNode.ChildNodes.Item(idx - lRemovedNodes).Name.ToLower = "row" Then
                    pTableNode.RemoveChild(pTableNode.ChildNodes.Item(idx - lRemovedNodes))
                    lRemovedNodes += 1
                End If
            Next
            pRows.Clear()
        End If
    End Sub

    ''' <summary>
    ''' Returns -1 when the attribute is absent; the setter only overwrites an existing attribute
    ''' and never creates one. AppendRow and ClearRows leave it unchanged, so it can differ from the
    ''' stored rows afterwards.
    ''' </summary>
    Public Property ExpandedColCount() As Integer
        Get
            If pTableNode.Attributes("ss:ExpandedColumnCount") IsNot Nothing Then
                Return CType(pTableNode.Attributes("ss:ExpandedColumnCount").Value, Integer)
            Else
                Return -1
            End If
        End Get
        Set(ByVal Val As Integer)
            If pTableNode.Attributes("ss:ExpandedColumnCount") IsNot Nothing Then
                pTableNode.Attributes("ss:ExpandedColumnCount").Value = Val
            End If
        End Set
    End Property

    ''' <summary>
    ''' Same rules as ExpandedColCount: -1 when absent, and the setter writes only an attribute that
    ''' already exists.
    ''' </summary>
    Public Property ExpandedRowCount() As Integer
        Get
            If pTableNode.Attributes("ss:ExpandedRowCount") IsNot Nothing Then
                Return CType(pTableNode.Attributes("ss:ExpandedRowCount").Value, Integer)
            Else
                Return -1
            End If
        End Get
        Set(ByVal Val As Integer)
            If pTableNode.Attributes("ss:ExpandedRowCount") IsNot Nothing Then
                pTableNode.Attributes("ss:ExpandedRowCount").Value = Val
            End If
        End Set
    End Property

End Class

''' <summary>
''' Implements Microsoft Softwares Spreadsheet XML specific addons
''' </summary>
''' <remarks></remarks>
Public Class XLMLRow
    Implements ICloneable

    Private pXLMLDoc As XLMLDocument

    ''' <summary>
    ''' Element 0 is the Row element the wrapper was built from; it receives new cells and ss:Index.
    ''' MergeRow appends further Row elements with the same index.
    ''' </summary>
    Private pRowNodes() As Xml.XmlNode = New Xml.XmlNode(0) {}
    ''' <summary>
    ''' Index of the previous Row element, used only when the first row node has no ss:Index.
    ''' </summary>
    Private pLastIndex As Integer
    ''' <summary>
    ''' Cells from all merged row nodes, keyed by resolved column index.
    ''' </summary>
    Private pCells As TORTERIOCollections.TORTERIOHashArrayList = New TORTERIOCollections.TORTERIOHashArrayList()

    Public Function Clone() As Object Implements System.ICloneable.Clone
        ' Wraps a clone of the first row node only, with LastIndex 0 and no parent; cells of
        ' merged nodes are left out, and any named cells are added to NamedCells again.
        Return New XLMLRow(CType(pRowNodes(0).Clone(), Xml.XmlNode), pXLMLDoc)
    End Function

    Public Sub New(ByVal RowNode As Xml.XmlNode, ByVal XLMLDoc As XLMLDocument, Optional ByVal LastIndex As Integer = 0)
        pRowNodes(0) = RowNode
        pXLMLDoc = XLMLDoc
        ' Must be set before EnumCells, because a cell's constructor can read RowIndex, which
        ' falls back on this value.
        pLastIndex = LastIndex
        EnumCells(RowNode)
    End Sub

    Public Property LastIndex() As Integer
        Get
            Return pLastIndex
        End Get
        Set(ByVal Value As Integer)
            pLastIndex = Value
        End Set
    End Property

    Public ReadOnly Property RowNodes() As Xml.XmlNode()
        Get
            Return pRowNodes
        End Get
    End Property

    Public Sub MergeRow(ByVal RowNode As Xml.XmlNode)
        ' Grows the array by one slot; the new node's cells join the same Cells collection.
        ReDim Preserve pRowNodes(pRowNodes.Length)
        pRowNodes(pRowNodes.Length - 1) = RowNode
        EnumCells(RowNode)
    End Sub

    Private Sub EnumCells(ByVal RowNode As Xml.XmlNode)
        Dim lNodeChild As Xml.XmlNode
        Dim lNodeCell As XLMLCell
        ' Starts at 0 for every row node, so unindexed cells in a merged node count again from
        ' column 1.
        Dim lLastIndex As Integer
        If RowNode.HasChildNodes Then
            For Each lNodeChild In RowNode.ChildNodes
                If lNodeChild.NodeType = Xml.XmlNodeType.Element AndAlso lNodeChild.Name = "Cell" Then
                    ' LastIndex is handed to the constructor, as an unindexed cell derives its
                    ' index from it.
                    lNodeCell = New XLMLCell(lNodeChild, Me, pXLMLDoc, lLastIndex)
                    'übernehmen, da neue Zelle in vorhandene Row aufnehmen.
                    Try
                        ' Cells <Cell/>, <Cell ss:Index="4"/>, <Cell/> resolve to 1, 4 and 5. A
                        ' failing Add is swallowed, and lLastIndex then keeps the previous cell's
                        ' index.
                        If lNodeCell.CellIndex > 0 Then
                            pCells.Add(lNodeCell, lNodeCell.CellIndex)
                            lLastIndex = lNodeCell.CellIndex
                        End If
                    Catch ex As Exception
                    End Try
                End If
            Next
        End If

    End Sub

    ''' <summary>
    ''' Answer the XML Doc Row index.
    ''' </summary>
    ''' <value></value>
    ''' <returns>XML Doc Row index</returns>
    ''' <remarks></remarks>
    Public Property RowIndex() As Integer
        Get
            Try
                ' Only the first row node counts. A missing ss:Index gives the previous row's
                ' index plus one; a value that does not convert to Integer gives -1.
                If pRowNodes(0).Attributes("ss:Index") Is Nothing Then
                    Return pLastIndex + 1
                Else
                    Return CType(pRowNodes(0).Attributes("ss:Index").Value, Integer)
                End If
            Catch ex As Exception
                Return -1
            End Try
        End Get
        Set(ByVal Value As Integer)
            ' Creates the attribute in the spreadsheet namespace when missing, then writes it;
            ' merged row nodes keep their own attributes.
            If pRowNodes(0).Attributes("ss:Index") Is Nothing Then
                Dim RowIndexAttr As Xml.XmlAttribute
                RowIndexAttr = pXLMLDoc.XMLDoc.CreateAttribute("ss", "Index", "urn:schemas-microsoft-com:office:spreadsheet")
                pRowNodes(0).Attributes.Append(RowIndexAttr)
            End If
            pRowNodes(0).Attributes("ss:Index").Value = Value
        End Set
    End Property

    ''' <summary>
    ''' Alle vorhandenen Zellen
    ''' </summary>
    ''' <value></value>
    ''' <returns></returns>
    ''' <remarks></remarks>
    Public ReadOnly Property Cells() As TORTERIOCollections.TORTERIOHashArrayList
        Get
            Return pCells
        End Get
    End Property

    ''' <summary>
    ''' Answer a XMLDoc Cell and set its value
    ''' </summary>
    ''' <param name="Value">Value</param>
    ''' <remarks></remarks>
    Public Function AppendCell(ByVal Index As Integer, ByVal Value As String) As XLMLCell
        Dim lXLMLCell As XLMLCell
        Dim lXLMLDataNode As Xml.XmlNode
        Dim lCellNode As Xml.XmlNode
        Dim lAttribute As Xml.XmlAttribute

        ' A new Cell element is appended after the existing cells of the first row node, always
        ' with an explicit ss:Index and a Data child typed String.
        If Not pCells.ContainsKey(Index) Then
            lCellNode = pXLMLDoc.XMLDoc.CreateElement(Nothing, "Cell", "urn:schemas-microsoft-com:office:spreadsheet")
            lXLMLDataNode = pXLMLDoc.XMLDoc.CreateElement(Nothing, "Data", "urn:schemas-microsoft-com:office:spreadsheet")
            lAttribute = pXLMLDoc.XMLDoc.CreateAttribute("ss", "Index", "urn:schemas-microsoft-com:office:spreadsheet")
            lAttribute.Value = Index
            lCellNode.Attributes.Append(lAttribute)
            lAttribute = pXLMLDoc.XMLDoc.CreateAttribute("ss", "Type", "urn:schemas-microsoft-com:office:spreadsheet")
            lAttribute.Value = "String"
            lXLMLDataNode.Attributes.Append(lAttribute)
            lCellNode.AppendChild(lXLMLDataNode)
            pRowNodes(0).AppendChild(lCellNode)
            ' Setting Value on the wrapper appends the text node under the Data element created
            ' above.
            lXLMLCell = New XLMLCell(lCellNode, Me, pXLMLDoc)
            lXLMLCell.Value = Value
            pCells.Add(lXLMLCell, Index)
            Return lXLMLCell
        Else
            ' For an existing cell only the text changes; its Data type is kept.
            pCells.Item(CStr(Index)).Value = Value
            Return pCells.Item(CStr(Index))
        End If
    End Function
End Class

Public Class XLMLCell
    Implements ICloneable

    Private pXLMLDoc As XLMLDocument
    Private pRow As XLMLRow
    Private pCellNode As Xml.XmlNode
    ''' <summary>
    ''' Set only when the cell has a NamedCell child; CellName reads ss:Name from it.
    ''' </summary>
    Private pNameNode As Xml.XmlNode
    Private pDataNode As Xml.XmlNode
    Private pLastIndex As Integer

    Public Function Clone() As Object Implements System.ICloneable.Clone
        ' Wraps the same cell node, not a copy, with LastIndex 0; a named cell is added to
        ' NamedCells again.
        Return New XLMLCell(pCellNode, pRow, pXLMLDoc)
    End Function

    Public Property Cellnode() As Xml.XmlNode
        Get
            Return pCellNode
        End Get
        Set(ByVal node As Xml.XmlNode)
            pCellNode = node
        End Set
    End Property


    Public Property DataNode() As Xml.XmlNode
        Get
            Return pDataNode
        End Get
        Set(ByVal node As Xml.XmlNode)
            pDataNode = node
        End Set
    End Property


    Public Sub New(ByVal CellNode As Xml.XmlNode, ByVal Row As XLMLRow, ByVal XLMLDoc As XLMLDocument, Optional ByVal LastIndex As Integer = 0)
        Dim lNodeChild As Xml.XmlNode
        pCellNode = CellNode
        pXLMLDoc = XLMLDoc
        pRow = Row
        ' Assigned before the child loop because the NamedCell case reads CellIndex, which depends
        ' on it.
        pLastIndex = LastIndex

        If CellNode.HasChildNodes Then
            For Each lNodeChild In CellNode.ChildNodes
                If lNodeChild.NodeType = Xml.XmlNodeType.Element Then
                    Select Case lNodeChild.Name
                        Case "Data"
                            pDataNode = lNodeChild
                        Case "NamedCell"
                            'Spaltenname einfügen
                            pNameNode = lNodeChild
                            ' Adds an entry of the form name;row;column, e.g. Total;5;3. pNameNode
                            ' is assigned just before, so CellName already returns the name.
                            pXLMLDoc.NamedCells.Add(CellName & ";" & pRow.RowIndex & ";" & Me.CellIndex)
                    End Select
                End If
            Next
        End If
    End Sub

    Public Property LastIndex() As Integer
        Get
            Return pLastIndex
        End Get
        Set(ByVal Value As Integer)
            pLastIndex = Value
        End Set
    End Property


    Public Property CellType() As CellDataType
        Get
            Dim lStr As String
            Try
                ' A missing Data node or ss:Type attribute throws and is reported as None; the
                ' match ignores case.
                lStr = pDataNode.Attributes("ss:Type").Value
                Select Case lStr.ToLower
                    Case "number"
                        Return CellDataType.Number
                    Case "string"
                        Return CellDataType.VarChar
                    Case Else
                        Return CellDataType.None
                End Select
            Catch ex As Exception
                Return CellDataType.None
            End Try
        End Get
        Set(ByVal Value As CellDataType)
        End Set
    End Property

    Public Property Value() As String
        Get
            Try
                ' Empty when the cell has no Data node or the Data node has no child.
                Return pDataNode.FirstChild.Value
            Catch ex As Exception
                Return String.Empty
            End Try
        End Get
        Set(ByVal Text As String)
            Dim lText As Xml.XmlText
            ' Any exception is swallowed, so a failed assignment leaves the cell unchanged without
            ' notice.
            Try
                ' Replaces the existing first child's value, otherwise appends a new text node. A
                ' cell without a Data node first gets one of type String.
                If pDataNode Is Nothing Then
                    pDataNode = pCellNode.PrependChild(pXLMLDoc.XMLDoc.CreateElement(Nothing, "Data", "urn:schemas-microsoft-com:office:spreadsheet"))
                    pDataNode.Attributes.Append(pXLMLDoc.XMLDoc.CreateAttribute("ss", "Type", "urn:schemas-microsoft-com:office:spreadsheet")).Value = "String"
                End If
                If Not pDataNode.FirstChild Is Nothing Then
                    pDataNode.FirstChild.Value = Text
                Else
                    lText = CType(pXLMLDoc.XMLDoc.CreateNode(Xml.XmlNodeType.Text, "", Text), Xml.XmlText)
                    lText.Value = Text
                    pDataNode.AppendChild(lText)
                End If
            Catch ex As Exception
                'continue
            End Try
        End Set
    End Property

    Public ReadOnly Property CellName() As String
        Get
            Try
                ' Empty for a cell without a NamedCell child or without ss:Name on it.
                Return pNameNode.Attributes("ss:Name").Value
            Catch ex As Exception
                Return String.Empty
            End Try
        End Get
    End Property

    Public ReadOnly Property CellIndex() As Integer
        Get
            Try
                ' Same rule as RowIndex: explicit ss:Index, else the previous cell's index plus
                ' one, and -1 when the attribute does not convert.
                If pCellNode.Attributes("ss:Index") Is Nothing Then
                    Return pLastIndex + 1
                Else
                    Return CType(pCellNode.Attributes("ss:Index").Value, Integer)
                End If
            Catch ex As Exception
                Return -1
            End Try
        End Get
    End Property

    ''' <summary>
    ''' Result of CellType: Number and VarChar stand for ss:Type Number and String; None covers any
    ''' other type or a missing one.
    ''' </summary>
    Public Enum CellDataType
        Number = 0
        VarChar = 1
        None = 2
    End Enum
End Class
