' Builds one DataSet that describes every drawing of the active project: theme definitions, the
' theme field values of each graphic object, file links, layers and graphic elements. CollectData
' creates the theme and link tables from the main document's themes. It then enumerates every .dwf
' file under the project root, moves the main drawing to the front, and passes each matching .xml
' document to FileLinkWalkerCollector, which recurses into forward-linked files. Shared fields
' carry the compress and sync flags and the set of collected paths across these calls.
' StartAsyncCollection runs CollectData on a BackgroundWorker, and WorkerCompleted stores the
' result.
Imports System.Xml
Imports TORTERIO.Persistence.Serializer
Imports System.Runtime.Serialization.Formatters.Soap
Imports System.Runtime.Serialization.Formatters.Binary
Imports System.IO
Imports System.ComponentModel
Public Class XMLDataCollector
 ''' <summary>
 ''' Compress setting applied to every document saved during the current collection.
 ''' </summary>
 Private Shared pCompress As Boolean
 ''' <summary>
 ''' When set, each visited document is synced and saved back, and forward links are followed
 ''' recursively.
 ''' </summary>
 Private Shared pSync As Boolean
 ''' <summary>
 ''' Worker created by the latest StartAsyncCollection call; IsBusy reads it.
 ''' </summary>
 Private Shared pBgWorker As BackgroundWorker
 Private Shared pCollected As HashSet(Of String) ' the data files collected by the current CollectData call
 ''' <summary>
 ''' Set by WorkerCompleted to the finished DataSet, or Nothing when the worker failed.
 ''' </summary>
 Private Shared pRetDataSet As DataSet

 Public Sub New()

 End Sub

 ''' <summary>
 ''' Returns Nothing when the main document has no themes. Otherwise the result has one "T_" plus
 ''' theme name table per theme, T_THEMES, T_THEMEFIELDS and T_FILELINKS, plus T_LAYERS and
 ''' T_GELEMENTS added by the walker.
 ''' </summary>
 Public Shared Function CollectData(ByRef MainXMLDoc As XMLDocument.XMLDoc, ByVal Compress As Boolean, ByVal Sync As Boolean) As Data.DataSet
  pCompress = Compress
  pSync = Sync
  ' Reset on each call, so the once-per-drawing rule only covers the current collection.
  pCollected = New HashSet(Of String)
  Dim RVal As DataSet
  If MainXMLDoc.Themes IsNot Nothing AndAlso MainXMLDoc.Themes.Count > 0 Then
   Dim tblThemes As New DataTable("T_THEMES"), tblFields As New DataTable("T_THEMEFIELDS")
   ' Here LinkID numbers the themes (first theme 1, second 2), and ThemeNr ties each field row to
   ' its theme row.
   Dim LinkID As Integer = 1
   RVal = New DataSet()
   tblThemes.Columns.Add("ThemeNr", GetType(String))
   tblThemes.Columns.Add("Name", GetType(String))
   'Themes
   tblFields.Columns.Add("ThemeNr", GetType(Integer))
   tblFields.Columns.Add("Name", GetType(String))
   tblFields.Columns.Add("Type", GetType(String))
   tblFields.Columns.Add("StdValue", GetType(String))
   tblFields.Columns.Add("Description", GetType(String))
   tblFields.Columns.Add("ToolTip", GetType(Boolean))
   tblFields.Columns.Add("Annotation", GetType(Boolean))
   tblFields.Columns.Add("ReadOnly", GetType(Boolean))
   tblFields.Columns.Add("Format", GetType(String))

   For Each CurTheme As TORTERIOTheme In MainXMLDoc.Themes
    Dim NewRow As DataRow = tblThemes.NewRow
    NewRow("ThemeNr") = LinkID
    NewRow("Name") = CurTheme.ThemeName
    tblThemes.Rows.Add(NewRow)
    Dim tblTheme As New DataTable("T_" & CurTheme.ThemeName)
    tblTheme.Columns.Add("GID", GetType(String))
    tblTheme.Columns.Add("LinkID", GetType(String))
    tblTheme.Columns.Add("FileLinks", GetType(String))
    For Each ThsRow As DataRow In CurTheme.FieldTable.Rows
     Dim NewFldRow As DataRow = tblFields.NewRow
     NewFldRow("ThemeNr") = LinkID
     NewFldRow("Name") = ThsRow(TORTERIOTheme.ThemeFieldCols.Name)
     NewFldRow("Type") = ThsRow(TORTERIOTheme.ThemeFieldCols.Type)
     NewFldRow("StdValue") = ThsRow(TORTERIOTheme.ThemeFieldCols.StdValue)
     NewFldRow("Description") = ThsRow(TORTERIOTheme.ThemeFieldCols.Description)
     NewFldRow("ToolTip") = ThsRow(TORTERIOTheme.ThemeFieldCols.ToolTip)
     NewFldRow("Annotation") = ThsRow(TORTERIOTheme.ThemeFieldCols.Annotation)
     NewFldRow("ReadOnly") = ThsRow(TORTERIOTheme.ThemeFieldCols.ReadOnlyF)
     NewFldRow("Format") = ThsRow(TORTERIOTheme.ThemeFieldCols.Format)
     ' Each field becomes a string column of the theme's table, whatever its declared Type.
     tblTheme.Columns.Add(CStr(NewFldRow("Name")), GetType(String))
     tblFields.Rows.Add(NewFldRow)
    Next
    RVal.Tables.Add(tblTheme)
    LinkID += 1
   Next
   RVal.Tables.Add(tblThemes)
   RVal.Tables.Add(tblFields)
   ' Must exist before the first walk, because the walker takes its next ID from this table's row
   ' count.
   Dim tblFileLinks As New DataTable("T_FILELINKS")
   tblFileLinks.Columns.Add("ID", GetType(Integer))
   tblFileLinks.Columns.Add("Name", GetType(String))
   tblFileLinks.Columns.Add("Description", GetType(String))
   tblFileLinks.Columns.Add("Link", GetType(String))
   tblFileLinks.Columns.Add("ForwardLink", GetType(Boolean))
   tblFileLinks.Columns.Add("OpenPreview", GetType(Boolean))

   RVal.Tables.Add(tblFileLinks)

   'Ohne Referenz auf die Hauptdatei, alle Dateien und Unterdateien rekursiv betrachtet
   Dim DWFFiles As New System.Collections.Specialized.StringCollection
   EnumFiles(XMLProject.ActiveProject.RootDWFPath, DWFFiles)
   ' The top-level file is walked first, so the drawings it links forward get their link's ID.
   Dim MainDWF As String = MainXMLDoc.XMLPath.Substring(0, MainXMLDoc.XMLPath.Length - 3) & "dwf"
   If DWFFiles.Contains(MainDWF) Then
    DWFFiles.Remove(MainDWF)
    DWFFiles.Insert(0, MainDWF)
   End If
   For Each CFile As String In DWFFiles
    Dim tmpXML As String = CFile.Substring(0, CFile.Length - 3) & "xml"
    ' A drawing already collected through a forward link is not read again.
    If Not pCollected.Add(tmpXML) Then Continue For
    Dim tmpXMLDoc As XMLDocument.XMLDoc
    ' The shared main document is reused rather than reloaded from disk.
    If tmpXML = XMLDocument.XMLDoc.MainXMLDoc.XMLPath Then
     tmpXMLDoc = XMLDocument.XMLDoc.MainXMLDoc
    Else
     tmpXMLDoc = XMLDocument.XMLDoc.LoadFromXML(tmpXML, False, False, False)
    End If
    ' Syncing and saving happen before the document's rows are collected.
    If pSync AndAlso tmpXMLDoc IsNot Nothing Then
     tmpXMLDoc.SyncNodes()
     tmpXMLDoc.Compress = pCompress
     tmpXMLDoc.Save(tmpXML)
    End If
    ' Top-level documents are walked with RootLinkID 0, so their theme rows carry LinkID 0.
    If tmpXMLDoc IsNot Nothing Then FileLinkWalkerCollector(RVal, tmpXMLDoc)
   Next

   Return RVal
  End If
  Return Nothing
 End Function

 ''' <summary>
 ''' For each graph object with an attached node, this adds one T_FILELINKS row per link and stamps
 ''' that ID onto the link object. It then writes one theme row, merges the layer and element
 ''' tables, and finally recurses into forward links. RootLinkID is the ID of the link that led
 ''' here.
 ''' </summary>
 Private Shared Sub FileLinkWalkerCollector(ByRef ds As DataSet, ByVal tmpXMLDoc As XMLDocument.XMLDoc, Optional ByVal RootLinkID As Integer = 0)
  ' Numbering carries on from the links already collected, so link IDs stay unique across all
  ' drawings and linked files of one collection.
  Dim LinkID As Integer = ds.Tables("T_FILELINKS").Rows.Count + 1
  ' Forward links are held back until this document is done, so their IDs are assigned before
  ' recursion uses them.
  Dim Links As New ArrayList
  For Each ICB As TORTERIO2DEngine.TORTERIOGraphObjects.ISHGBase In tmpXMLDoc.GraphDoc.GraphObjects
   If ICB.AttachedObjects IsNot Nothing Then
    Dim Node As TORTERIOGraphNode = CType(ICB.AttachedObjects, TORTERIOGraphNode)
    Dim FileLinkString As String = ""
    If Node.FileLinks IsNot Nothing Then
     For Each ILink As TORTERIOFileLink In Node.FileLinks
      Dim tmpRow As DataRow = ds.Tables("T_FILELINKS").NewRow
      If ILink.IsForwardLink Then
       Links.Add(ILink)
      End If
      ILink.ID = LinkID
      tmpRow("ID") = LinkID
      tmpRow("Name") = ILink.Name
      tmpRow("Description") = ILink.Comment
      tmpRow("Link") = ILink.Link
      tmpRow("ForwardLink") = ILink.IsForwardLink
      tmpRow("OpenPreview") = ILink.OpenPreview
      ds.Tables("T_FILELINKS").Rows.Add(tmpRow)
      ' A node whose three links start at ID 5 gets "5;6;7;".
      FileLinkString &= LinkID & ";"
      LinkID += 1
     Next
    End If
    If Node.Theme IsNot Nothing Then
     'create a new and empty datarow
     Dim tmpTable As DataTable = ds.Tables("T_" & Node.Theme.ThemeName)
     Dim tmpRow As DataRow = tmpTable.NewRow
     tmpRow("GID") = ICB.Name
     tmpRow("LinkID") = RootLinkID
     tmpRow("FileLinks") = FileLinkString
     For Each EditRow As DataRow In Node.Theme.FieldTable.Rows
      ' A failure on one field is swallowed, leaving that column empty while the other fields
      ' still fill.
      Try
       tmpRow.Item(EditRow(TORTERIOTheme.ThemeFieldCols.Name).ToString) = Node.ThemeFieldValColl(EditRow(TORTERIOTheme.ThemeFieldCols.Name).ToString)
      Catch ex As Exception
      End Try
     Next
     tmpTable.Rows.Add(tmpRow)
    End If
   End If
  Next
  ' Index 0 holds the graphic elements and index 1 holds the layers, built with this walk's
  ' RootLinkID.
  Dim tmpDTable = tmpXMLDoc.GraphDoc.ItemsAsDataSet(RootLinkID)
  Dim LayersTable As DataTable = tmpDTable(1)
  Dim GelementsTable As DataTable = tmpDTable(0)
  ' The first document's tables are added as they are; later documents are merged into them.
  If ds.Tables("T_LAYERS") Is Nothing Then ds.Tables.Add(LayersTable) Else ds.Tables("T_LAYERS").Merge(LayersTable)
  If ds.Tables("T_GELEMENTS") Is Nothing Then ds.Tables.Add(GelementsTable) Else ds.Tables("T_GELEMENTS").Merge(GelementsTable)
  ' Recursing after this document's rows keeps the child's link IDs numbering on from the
  ' parent's.
  For Each CFileLink As TORTERIOFileLink In Links
   Dim tmpXMLDoc2 As XMLDocument.XMLDoc
   If CFileLink.IsValid Then
    Dim XMLFileName As String = CFileLink.Link
    ' The link's last three characters are replaced with "xml" to find the linked document.
    Dim tmpStr As String = XMLFileName.Substring(0, XMLFileName.Length - 3) & "xml"
    tmpXMLDoc2 = XMLDocument.XMLDoc.LoadFromXML(tmpStr, False, False, False)
    ' Linked files are only walked and saved when syncing, each drawing once per collection; one
    ' that failed to load is skipped.
    If pSync AndAlso pCollected.Add(tmpStr) AndAlso tmpXMLDoc2 IsNot Nothing Then
     tmpXMLDoc2.SyncNodes()
     ' Rows of the linked drawing carry this link's ID, tying them to its T_FILELINKS row.
     FileLinkWalkerCollector(ds, tmpXMLDoc2, CFileLink.ID)
     tmpXMLDoc2.Compress = pCompress
     tmpXMLDoc2.Save(tmpStr)
    End If
   End If
  Next
 End Sub

 ''' <summary>
 ''' Appends to Files without clearing it. It adds every file matching each ";"-separated pattern in
 ''' RootDir and all its subdirectories. Empty entries are dropped, so a trailing ";" does nothing,
 ''' and a file matching two patterns is added twice.
 ''' </summary>
 Public Shared Sub EnumFiles(ByVal RootDir As String, ByVal Files As System.Collections.Specialized.StringCollection, Optional ByVal Extensions As String = "*.dwf;")
  Dim Root As New DirectoryInfo(RootDir)
  For Each CFilter As String In Extensions.Split(New Char() {";"c}, StringSplitOptions.RemoveEmptyEntries)
   For Each CFile As FileInfo In Root.GetFiles(CFilter, SearchOption.AllDirectories)
    Files.Add(CFile.FullName.Replace(System.IO.Path.DirectorySeparatorChar, "\"c)) ' the library's backslash form on every platform
   Next
  Next

 End Sub

 ''' <summary>
 ''' Returns True once the worker has started and False only if setting it up throws; errors raised
 ''' during collection appear in WorkerCompleted instead. Each call replaces pBgWorker.
 ''' </summary>
 Public Shared Function StartAsyncCollection(ByRef MainXMLDoc As XMLDocument.XMLDoc, ByVal Compress As Boolean, ByVal Sync As Boolean) As Boolean
  Try
   pBgWorker = New BackgroundWorker()
   pBgWorker.WorkerReportsProgress = True
   pBgWorker.WorkerSupportsCancellation = True
   AddHandler pBgWorker.DoWork, AddressOf StartWorker
   AddHandler pBgWorker.ProgressChanged, AddressOf SyncPrgChanged
   AddHandler pBgWorker.RunWorkerCompleted, AddressOf WorkerCompleted
   ' The argument order is document, Compress, Sync, and StartWorker unpacks them by those same
   ' positions.
   pBgWorker.RunWorkerAsync(New Object() {MainXMLDoc, Compress, Sync})
   Return True
  Catch ex As Exception
   Return False
  End Try
 End Function

 ''' <summary>
 ''' Runs on the worker thread; its DataSet becomes e.Result for WorkerCompleted.
 ''' </summary>
 Public Shared Sub StartWorker(ByVal sender As Object, ByVal e As DoWorkEventArgs)
  Dim tmpDoc As XMLDocument.XMLDoc = CType(e.Argument(0), XMLDocument.XMLDoc)
  Dim Compress As Boolean = CType(e.Argument(1), Boolean)
  Dim Sync As Boolean = CType(e.Argument(2), Boolean)
  Dim RetData As DataSet = XMLDataCollector.CollectData(tmpDoc, Compress, Sync)
  e.Argument(0) = tmpDoc
  e.Result = RetData
 End Sub

 Private Shared Sub SyncPrgChanged(ByVal sender As Object, ByVal e As ProgressChangedEventArgs)
 End Sub

 Private Shared Sub WorkerCompleted(ByVal sender As Object, ByVal e As System.ComponentModel.RunWorkerCompletedEventArgs)
  ' e.Result throws if StartWorker raised an exception, so a failed collection leaves no result.
  If e.Error IsNot Nothing Then pRetDataSet = Nothing Else pRetDataSet = CType(e.Result, DataSet)
 End Sub

 ''' <summary>
 ''' False before any asynchronous collection has been started.
 ''' </summary>
 Public Shared ReadOnly Property IsBusy As Boolean
  Get
   If pBgWorker IsNot Nothing AndAlso pBgWorker.IsBusy Then Return True Else Return False
  End Get
 End Property
End Class
