''' <summary>
''' Gathers XML documents from a list of paths, loads any that are not yet cached on a background
''' worker, and flattens each document's graph objects into one table per theme in a single DataSet.
''' Callers fill Files and, optionally, ElementDataProviders, then call ReadData and either handle
''' BusyStateChanged or block in Wait. Loaded documents are cached by lower-cased path, so later
''' reads skip loading but append a fresh set of rows each time. ExtendedRowInfos links every
''' produced row back to its graph object name and document path, and Reset clears documents,
''' tables, rows and these links together.
''' </summary>
Public Class FileDataProvider
    Implements IFileDataProvider

#Region " Memberline "
    ' Private Fields
    Private m_Files() As String
    ''' <summary>
    ''' Only the values are used: on a full read with publishing, each provider that supports it
    ''' gets PublishAll for each document.
    ''' </summary>
    Private m_ElementDataProviders As Generic.Dictionary(Of String, IElementsDataProvider)
    ''' <summary>
    ''' Cache keyed by lower-cased path, so paths that differ only in case share one entry; filled
    ''' by the constructor, ReadData(Doc, ...) and the background load.
    ''' </summary>
    Private m_Documents As New Generic.Dictionary(Of String, XMLDocument.XMLDoc)
    Private m_Data As New DataSet
    ''' <summary>
    ''' Maps each DataRow created in ReadDataAsync to the graph object name and document path it
    ''' came from.
    ''' </summary>
    Private m_ExtendedRowInfos As New Generic.Dictionary(Of DataRow, FileDataProvider.ExtendedRowInfo)
    Private m_AsyncFileWorker As New System.ComponentModel.BackgroundWorker
    ''' <summary>
    ''' These four fields are set by ReadData before the worker starts and read on the worker
    ''' thread; CurrentFile also carries status or error text.
    ''' </summary>
    Private m_CurrentFile As String ' for asynchronous Read
    Private m_CurrentProgress As Double ' for asynchronous Read
    Private m_OnlySelected As Boolean ' for asynchronous Read
    Private m_PublishData As Boolean = True ' for asynchronous Read

    ' Constructores
    Public Sub New()
        ' Progress is exposed through the CurrentFile and CurrentProgress fields, which the worker
        ' writes directly, not through ReportProgress, which this setting disables.
        m_AsyncFileWorker.WorkerReportsProgress = False
        m_AsyncFileWorker.WorkerSupportsCancellation = True
        AddHandler m_AsyncFileWorker.DoWork, AddressOf ReadDataAsync
        AddHandler m_AsyncFileWorker.ProgressChanged, AddressOf Me.ReadDataProgess
        AddHandler m_AsyncFileWorker.RunWorkerCompleted, AddressOf Me.ReadDataCompleted
        ' Seeds the cache with the globally current document, if there is one, so it takes part in
        ' the next read without being listed in Files.
        If XMLDocument.XMLDoc.CurrentXMLDoc IsNot Nothing AndAlso Not m_Documents.ContainsKey(XMLDocument.XMLDoc.CurrentXMLDoc.XMLPath.ToLower) Then
            m_Documents.Add(XMLDocument.XMLDoc.CurrentXMLDoc.XMLPath.ToLower, XMLDocument.XMLDoc.CurrentXMLDoc)
        End If
    End Sub

#End Region

#Region "Interfaces Memberlines"
    ' Interfaces Events
    Public Event ReportProgess As IFileDataProvider.ReportProgessEventHandler Implements IFileDataProvider.ReportProgess
    Public Event BusyStateChanged As IFileDataProvider.BusyStateChangedEventHandler Implements IFileDataProvider.BusyStateChanged

    ' Interface Properties
    Public Property Files() As String() Implements IFileDataProvider.Files
        Get
            Return m_Files
        End Get
        Set(ByVal value As String())
            m_Files = value
        End Set
    End Property
    Public Property ElementDataProviders() As System.Collections.Generic.Dictionary(Of String, IElementsDataProvider) Implements IFileDataProvider.ElementDataProviders
        Get
            Return m_ElementDataProviders
        End Get
        Set(ByVal value As System.Collections.Generic.Dictionary(Of String, IElementsDataProvider))
            m_ElementDataProviders = value
        End Set
    End Property
    Public ReadOnly Property Data() As System.Data.DataSet Implements IFileDataProvider.Data
        Get
            Return m_Data
        End Get
    End Property
#End Region

#Region "Interfaces Properties"
    Public ReadOnly Property ExtendedRowInfos() As System.Collections.Generic.Dictionary(Of System.Data.DataRow, FileDataProvider.ExtendedRowInfo)
        Get
            Return m_ExtendedRowInfos
        End Get
    End Property
    Public ReadOnly Property CurrentFile() As String Implements IFileDataProvider.CurrentFile
        Get
            Return m_CurrentFile
        End Get
    End Property
    Public ReadOnly Property CurrentProgress() As Double Implements IFileDataProvider.CurrentProgress
        Get
            Return m_CurrentProgress
        End Get
    End Property
    Public ReadOnly Property IsBusy() As Boolean Implements IFileDataProvider.IsBusy
        Get
            Return m_AsyncFileWorker.IsBusy
        End Get
    End Property
#End Region

#Region "Interfaces Methods"
    Public Function AddFile(ByVal file As String) As Boolean Implements IFileDataProvider.AddFile
        ' A null path returns Nothing, which converts to False.
        If file Is Nothing Then Return Nothing
        ' The duplicate check ignores case; a match leaves the array unchanged and returns False.
        If m_Files IsNot Nothing Then
            For Each A As String In m_Files
                If A.ToLower = file.ToLower Then Return False
            Next
        End If
        If m_Files Is Nothing Then
            ' An empty array lets ReDim Preserve grow it the same way every time; e.g. with two
            ' files, Length 2 becomes bounds 0..2 and the new path goes into index 2.
            ReDim m_Files(-1)
        End If
        ReDim Preserve m_Files(m_Files.Length)
        m_Files(m_Files.Length - 1) = file
        Return True
    End Function
    Public Function RemoveFile(ByVal file As String) As Boolean Implements IFileDataProvider.RemoveFile

        ' Or, not OrElse, evaluates both sides, so the cached document is always dropped; the
        ' result is True if either the cache or the list held the path, ignoring case.
        RemoveFile = m_Documents.Remove(file.ToLower) Or (m_Files IsNot Nothing AndAlso m_Files.Any(Function(A) A.ToLower = file.ToLower))
        ' Removes every case-insensitive match from the list.
        If m_Files IsNot Nothing Then m_Files = m_Files.Where(Function(A) A.ToLower <> file.ToLower).ToArray

    End Function
    Public Sub ClearFiles() Implements IFileDataProvider.ClearFiles

        ' Drops only documents and paths; tables, rows and ExtendedRowInfos remain until Reset.
        m_Documents.Clear()
        m_Files = Nothing

    End Sub
    Public Sub Reset() Implements IFileDataProvider.Reset

        m_Files = Nothing
        m_Documents.Clear()
        m_ExtendedRowInfos.Clear()

        ' Rows are cleared before the tables are removed, leaving the DataSet with no tables; the
        ' next read rebuilds them from themes.
        m_Data.Clear()
        m_Data.Tables.Clear()

        ' Forces a collection so memory held by the released documents and tables is reclaimed
        ' before the next read.
        GC.Collect()
        GC.WaitForPendingFinalizers()

    End Sub
#End Region

#Region "Default Interfaces Methods"

    Public Function ReadData() As Boolean Implements IFileDataProvider.ReadData
        ' A full read covers all graph objects and publishes to the element data providers.
        m_OnlySelected = False
        Me.m_PublishData = True
        ' RunWorkerAsync throws while the worker is still busy, so callers check IsBusy or call
        ' Wait first; True means started, not finished.
        Me.m_AsyncFileWorker.RunWorkerAsync()
        Return True
    End Function
    Public Function ReadData(ByVal Doc As XMLDocument.XMLDoc, ByVal OnlySelected As Boolean, ByVal publishData As Boolean) As Object Implements IFileDataProvider.ReadData
        Me.m_OnlySelected = OnlySelected
        Me.m_PublishData = publishData
        ' Adds or replaces the given document in the cache, so it is read even when its path is
        ' not in Files.
        m_Documents(Doc.XMLPath.ToLower) = Doc
        Me.m_AsyncFileWorker.RunWorkerAsync()
        Return True
    End Function
    Public Sub ReadDataAsync(ByVal sender As Object, ByVal e As System.ComponentModel.DoWorkEventArgs)

        ' Raised on the worker thread at the start, and again by ReadDataCompleted at the end, so
        ' subscribers see two changes per read and should check IsBusy.
        RaiseEvent BusyStateChanged(Me, EventArgs.Empty)
        If m_Files IsNot Nothing AndAlso m_Files.Length > 0 Then

            m_CurrentFile = m_Files(0)
            m_CurrentProgress = 0

            ' Progress is the file index over the last index; e.g. with 5 files, i = 2 gives 2 / 4
            ' * 100 = 50.
            For i As Integer = 0 To m_Files.Length - 1

                Dim File As String = m_Files(i)
                Try
                    ' Cached documents are skipped, so only newly listed files are loaded.
                    If Not m_Documents.ContainsKey(File.ToLower) Then
                        Dim D As XMLDocument.XMLDoc = XMLDocument.XMLDoc.LoadFromXML(File, False, True, False)
                        If D IsNot Nothing Then
                            m_Documents.Add(D.XMLPath.ToLower, D)
                            m_CurrentFile = File
                            m_CurrentProgress = i / (m_Files.Length - 1) * 100
                        End If
                    End If
                Catch ex As Exception
                    ' Any load failure ends the whole read: the status text carries the message,
                    ' no rows are built and AcceptChanges is not reached.
                    m_CurrentFile = "Fehler: " & ex.Message
                    Exit Sub
                End Try

            Next

        End If

        m_CurrentFile = "Daten verarbeiten..."
        m_CurrentProgress = 100
        ' The second phase walks every cached document, including ones not in Files, such as the
        ' one seeded by the constructor or passed to ReadData(Doc, ...).
        For Each Doc As XMLDocument.XMLDoc In m_Documents.Values
            If Doc.GraphDoc Is Nothing Then Continue For

            ' Publishing happens only on full reads with publishData set; an OnlySelected read
            ' never publishes.
            If m_ElementDataProviders IsNot Nothing AndAlso _
                        Not Me.m_OnlySelected AndAlso Me.m_PublishData Then
                For Each DataProvider As IElementsDataProvider In m_ElementDataProviders.Values
                    If DataProvider.SupportsPulishAll Then
                        DataProvider.PublishAll(Doc)
                    End If
                Next
            End If

            ' The loop runs over a snapshot array sized to Count, not over the live collection.
            Dim GOs(Doc.GraphDoc.GraphObjects.Count - 1) As TORTERIO2DEngine.TORTERIOGraphObjects.ISHGBase
            Doc.GraphDoc.GraphObjects.CopyTo(GOs, 0)

            For Each GO As TORTERIO2DEngine.TORTERIOGraphObjects.ISHGBase In GOs
                ' Only objects whose attached object is a graph node produce rows; with
                ' OnlySelected, unselected objects are skipped.
                If (Not Me.m_OnlySelected OrElse GO.Selected) AndAlso _
                    TypeOf GO.AttachedObjects Is XMLStructure.TORTERIOGraphNode Then
                    Dim gNode As XMLStructure.TORTERIOGraphNode
                    gNode = CType(GO.AttachedObjects, XMLStructure.TORTERIOGraphNode)
                    gNode.GElement = GO
                    Dim thisTable As DataTable
                    Dim Values As TORTERIOTypeDescriptor = gNode.ThemeFieldValuesReport
                    ' Returns the theme's table after adding columns for any properties not yet
                    ' present; a null theme returns Nothing and the object is skipped.
                    thisTable = Me.GetOrBuildTableFromThemeFieldValues(gNode.Theme, Values)
                    If Not thisTable Is Nothing AndAlso Values IsNot Nothing Then
                        Dim NewRow As DataRow = thisTable.NewRow
                        Dim valuesRow As DataRow
                        valuesRow = Values.PropertyTable.Rows(0)
                        For Each Col As DataColumn In Values.PropertyTable.Columns
                            ' The conversion depends on the destination column's type, which was
                            ' fixed when that column was first created, possibly from an earlier
                            ' document; the lookup always finds a column because the call above
                            ' added every property column.
                            Select Case thisTable.Columns.Item(Col.ColumnName).DataType.Name
                                Case GetType(String).Name
                                    NewRow(Col.ColumnName) = Values(Col.ColumnName)
                                Case GetType(Integer).Name
                                    ' Val reads leading numeric text and gives 0 for non-numeric
                                    ' text; e.g. "12 mm" becomes 12 and "abc" becomes 0.
                                    NewRow(Col.ColumnName) = Val(Values(Col.ColumnName))
                                Case GetType(Double).Name, GetType(Decimal).Name
                                    NewRow(Col.ColumnName) = Val(Values(Col.ColumnName))
                                Case GetType(DateTime).Name
                                    ' Text that is not a date leaves the cell DBNull instead of
                                    ' failing.
                                    If IsDate(Values(Col.ColumnName)) Then
                                        NewRow(Col.ColumnName) = CDate(Values(Col.ColumnName))
                                    End If
                                Case Else
                                    NewRow(Col.ColumnName) = Values(Col.ColumnName)
                            End Select
                        Next
                        ' The key is the new row object, which is unique each time round, so Add
                        ' cannot hit a duplicate.
                        m_ExtendedRowInfos.Add(NewRow, New ExtendedRowInfo(NewRow, GO.Name, Doc.XMLPath))
                        thisTable.Rows.Add(NewRow)
                    End If
                End If
            Next
        Next

        ' Marks all new rows Unchanged, so later edits are tracked from this point on.
        m_Data.AcceptChanges()

    End Sub
    Public Sub ReadDataProgess(ByVal sender As Object, ByVal e As System.ComponentModel.ProgressChangedEventArgs)
        ' Copies the reported percentage and status object into the fields behind CurrentProgress
        ' and CurrentFile.
        m_CurrentProgress = e.ProgressPercentage
        m_CurrentFile = e.UserState
    End Sub
    Public Sub ReadDataCompleted(ByVal sender As Object, ByVal e As System.ComponentModel.RunWorkerCompletedEventArgs)
        ' An exception thrown in ReadDataAsync outside the per-file Try arrives here and is shown
        ' in CurrentFile in the same way.
        If e.Error IsNot Nothing Then m_CurrentFile = "Fehler: " & e.Error.Message ' as a file that fails to load
        RaiseEvent BusyStateChanged(Me, EventArgs.Empty)
    End Sub
#End Region

#Region "Private Methods"
    ''' <summary>
    ''' Finds or creates the table named after the theme, then adds one String column per FieldTable
    ''' row, taking the read-only flag from that row.
    ''' </summary>
    Private Function GetOrBuildTableFromTheme(ByVal Theme As XMLStructure.TORTERIOTheme) As System.Data.DataTable
        If Theme Is Nothing Then Return Nothing
        Dim theDt As DataTable = Nothing
        If m_Data.Tables.Contains(Theme.ThemeName) Then
            theDt = m_Data.Tables.Item(Theme.ThemeName)
        End If
        If theDt Is Nothing Then
            theDt = New DataTable(Theme.ThemeName)
            m_Data.Tables.Add(theDt)
        End If
        For Each tr As DataRow In Theme.FieldTable.Rows
            If Not theDt.Columns.Contains(CStr(tr.Item(TORTERIOTheme.ThemeFieldCols.Name))) Then
                Dim col As New DataColumn(CStr(tr.Item(TORTERIOTheme.ThemeFieldCols.Name)), GetType(String))
                col.ReadOnly = CBool(tr.Item(TORTERIOTheme.ThemeFieldCols.ReadOnlyF))
                theDt.Columns.Add(col)
            End If
        Next

        Return theDt
    End Function
    ''' <summary>
    ''' Looks up the table by theme name as above, but takes columns from Values, where index i of
    ''' PropertyTable.Columns pairs with DataTypes(i), DisplayNames(i) and Categories(i).
    ''' </summary>
    Private Function GetOrBuildTableFromThemeFieldValues(ByVal Theme As XMLStructure.TORTERIOTheme, ByVal Values As XMLStructure.TORTERIOTypeDescriptor) As System.Data.DataTable
        If Theme Is Nothing Then Return Nothing
        Dim theDt As DataTable = Nothing
        If m_Data.Tables.Contains(Theme.ThemeName) Then
            theDt = m_Data.Tables.Item(Theme.ThemeName)
        End If
        If theDt Is Nothing Then
            theDt = New DataTable(Theme.ThemeName)
            m_Data.Tables.Add(theDt)
        End If
        For i As Integer = 0 To Values.PropertyTable.Columns.Count - 1
            Dim Col As DataColumn = Values.PropertyTable.Columns.Item(i)
            If Not theDt.Columns.Contains(Col.ColumnName) Then
                Dim tt As Type = CType(Values.DataTypes(i), Type)
                ' A missing type falls back to Object, so any value fits.
                If tt Is Nothing Then tt = GetType(Object)
                Dim newCol As New DataColumn(Col.ColumnName, tt)
                ' Every generated column is marked read-only for consumers of the DataSet.
                newCol.ReadOnly = True
                newCol.Caption = CStr(Values.DisplayNames(i))
                ' The category is kept in ExtendedProperties so consumers can group columns by it.
                newCol.ExtendedProperties.Add("Category", Values.Categories(i))
                theDt.Columns.Add(newCol)
            End If
        Next

        Return theDt
    End Function
#End Region

#Region " Helper "
    Public Sub Wait() Implements IFileDataProvider.Wait
        ' Pumps UI messages so RunWorkerCompleted, which BackgroundWorker delivers to the UI
        ' thread that started it, can run during the wait; polls every 100 ms.
        System.Windows.Forms.Application.DoEvents()
        While IsBusy
            System.Threading.Thread.Sleep(100)
            System.Windows.Forms.Application.DoEvents()
        End While
    End Sub
#End Region

    ''' <summary>
    ''' Holds a row together with its source element key and document path; instances are created in
    ''' ReadDataAsync and stored in ExtendedRowInfos.
    ''' </summary>
    Public Class ExtendedRowInfo
        ' Private variables
        Private m_Row As DataRow
        Private m_ElementKey As String
        Private m_DocumentPath As String
        ' A property ReadOnly (wiht no SET)
        Public ReadOnly Property Row() As System.Data.DataRow
            Get
                Return m_Row
            End Get
        End Property
        Public ReadOnly Property ElementKey() As String
            Get
                Return m_ElementKey
            End Get
        End Property
        Public ReadOnly Property DocumentPath() As String
            Get
                Return m_DocumentPath
            End Get
        End Property
        ' A New of a class
        Public Sub New(ByVal Row As DataRow, ByVal ElementKey As String, ByVal DocumentPath As String)
            m_Row = Row
            m_ElementKey = ElementKey
            m_DocumentPath = DocumentPath
        End Sub
    End Class
End Class

''' <summary>
''' Resolves type names during SOAP deserialization, remapping a few names and caching every answer,
''' including failures, in a dictionary shared by all instances.
''' </summary>
Public Class SOAPBinder
    Inherits System.Runtime.Serialization.SerializationBinder

    ''' <summary>
    ''' Counts BindToType calls across all instances.
    ''' </summary>
    Private Shared m_HitCount As Integer = 0
    ''' <summary>
    ''' Keyed by type name only, so the same name arriving from another assembly gets the first
    ''' cached answer.
    ''' </summary>
    Private Shared m_TypeCache As Generic.Dictionary(Of String, System.Type) _
                = New Generic.Dictionary(Of String, Type)()

    ' Methods
    Public Overrides Function BindToType(ByVal assemblyName As String, ByVal typeName As String) As Type

        m_HitCount += 1

        ' Cached names return at once, including names cached as Nothing.
        If m_TypeCache.ContainsKey(typeName) Then
            Return m_TypeCache.Item(typeName)
        End If

        ' Content alignment values are bound as plain Integer instead of the enum.
        If typeName = "System.Drawing.ContentAlignment" Then
            m_TypeCache.Add(typeName, GetType(Integer))
            Return GetType(Integer)
        End If

        ' Tries the assembly-qualified name with case-insensitive matching; a miss returns Nothing
        ' instead of throwing.
        Dim st As System.Type = Type.GetType(typeName & ", " & assemblyName, False, True)
        If st IsNot Nothing Then
            m_TypeCache.Add(typeName, st)
            Return st
        End If

        ' To use a custom SerializationBinder with soap formatter I seem to have to
        ' re-implement all of the functionality given by the default (in the .NET binder.BindToType())

        Select Case typeName
            ' Collections of this type deserialize into the project's own name-value collection
            ' type.
            Case "System.Collections.Specialized.NameValueCollection"
                m_TypeCache.Add(typeName, GetType(TORTERIO.TORTERIOCollections.TORTERIONameValueCollection))
                Return GetType(TORTERIO.TORTERIOCollections.TORTERIONameValueCollection)
            Case "System.Drawing.ContentAlignment"
                m_TypeCache.Add(typeName, GetType(Integer))
                Return GetType(Integer)
                ' Patchen für vorherige Versionen
            Case "TORTERIO.TORTERIO2DEngine.TORTERIOGraphObjects.ISHGPoint" 'old
                ' The old qualified name is mapped to the point type in its current namespace.
                m_TypeCache.Add(typeName, GetType(TORTERIO2DEngine.TORTERIOGraphObjects.ISHGPoint))
                Return GetType(TORTERIO2DEngine.TORTERIOGraphObjects.ISHGPoint)
            Case Else

                ' So, we got here because we didn't find a type with that name in the std dlls.

                ' Maybe our own assembly have it?
                Try
                    ' As a last resort, loads the named assembly by partial name; any exception,
                    ' including a failed load, is swallowed.
                    Dim k As System.Reflection.Assembly = System.Reflection.Assembly.LoadWithPartialName(assemblyName)
                    Dim t As System.Type = k.GetType(typeName)
                    If t IsNot Nothing Then
                        m_TypeCache.Add(typeName, t)
                        Return t
                    End If
                Catch ex As Exception
                    ' i don't really care why it didn't work.
                End Try

                ' Caching Nothing makes later calls for this name return Nothing at once without
                ' retrying.
                m_TypeCache.Add(typeName, Nothing)
                Return Nothing
        End Select

    End Function

End Class
