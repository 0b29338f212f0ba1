Imports System.Drawing
Imports TORTERIO.TORTERIOGraphNodeHelper

Imports System.Runtime.Serialization
Imports System.Runtime.Serialization.Formatters.Soap
Imports System.Runtime.Serialization.Formatters.Binary

Imports TORTERIO.TORTERIO2DEngine.TORTERIODocuments
Imports TORTERIO.TORTERIO2DEngine.TORTERIOLayers
Imports TORTERIO.TORTERIO2DEngine.TORTERIOGraphObjects

Imports System.IO
Imports System.IO.Compression

Namespace XMLDocument
    ''' <summary>
    ''' Holds one drawing's graph document, themes and metadata, and stores it as a set of files: a
    ''' structure file named after the drawing plus one file per layer, in SOAP or binary form,
    ''' optionally Deflate-compressed. Loading merges the structure file and the associated layer
    ''' files back into one document. Saving splits it again, first renaming the old files to
    ''' .deleted so they can be restored if writing fails. MainXMLDoc is set by callers or by the
    ''' first load, and it collects the themes of imported files.
    ''' </summary>
    <Serializable()> Public Class XMLDoc
        Implements ISerializable, IDeserializationCallback, IObjectSyncInfo
#Region "Events"
        ''' <summary>
        ''' Both instance events are raised through OnUpdateElementProperties and
        ''' OnApplyRightsOnNodeValues, which stamp the arguments with this document first. Their
        ''' backing fields are excluded in GetObjectData, so subscribers are not written with the
        ''' document.
        ''' </summary>
        Public Event UpdateElementProperties As EventHandler(Of GraphNodeValuesEventArgs)
        Public Event ApplyRightsOnNodeValues As EventHandler(Of GraphNodeValuesEventArgs)
        ''' <summary>
        ''' Shared events raised by Save with the saving document as sender. BeforeSave comes before
        ''' the rights check. AfterSave comes after a successful write, or after a caught error with
        ''' the exception attached. The early returns for missing rights or a cancelled folder
        ''' choice raise only BeforeSave.
        ''' </summary>
        Public Shared Event BeforeSave As EventHandler(Of SaveDocEventArgs)
        Public Shared Event AfterSave As EventHandler(Of SaveDocEventArgs)
#End Region

#Region "Members"
        ''' <summary>
        ''' GetObjectData omits this field while DontSaveThemes is set, so per-layer files carry no
        ''' themes and load with pThemes as Nothing.
        ''' </summary>
        Private pThemes As TORTERIO.TORTERIOCollections.TORTERIOHashArrayList
        Private pGraphDoc As ISHGDocument
        Private pXMLPath As String
        ''' <summary>
        ''' Cache of the objects attached to the graph objects, rebuilt by the GraphNodes getter. It
        ''' is not serialized, and its initializer also runs in the deserializing constructor, so it
        ''' starts as an empty list there.
        ''' </summary>
        <NonSerialized()> Private pGraphNodes As New ArrayList
        Private pParentXMLDoc As XMLDoc
        Private pAttachedNodes As New TORTERIO.TORTERIOCollections.TORTERIOHashArrayList
        Private pRootXMLDoc As Boolean = False
        Private pDWFLayerStatus As New [Collection]

        Private pName As String
        Private pDesc As String
        Private pComment As String
        Private pDWGPath As String
        Private pLayoutName As String
        Private pHID As String
        Private pXRefs As ArrayList '-> TORTERIO.XMLStructure.XRefs

        ''' <summary>
        ''' When set, a loaded file is merged into the root document by ImportXMLDoc, and its file
        ''' is renamed to .imported (and deleted if DeleteImported is set).
        ''' </summary>
        Private pToImport As Boolean = False
        ''' <summary>
        ''' These two flags decide how Save writes. pBinary selects the binary formatter and .rkvv
        ''' instead of SOAP and .xml; pCompress adds Deflate compression and the .gzip suffix.
        ''' </summary>
        Private pCompress As Boolean = False
        Private pBinary As Boolean = False

        Private pDrawingUnits As String = cUnits.sMeter

        Private pLayerSettings As LayerSetting()
        ''' <summary>
        ''' Viewport collection read on load from the _~Viewp~_ side file. It is not serialized and
        ''' is exposed through both ViewPortCol and ViewPort.
        ''' </summary>
        <NonSerialized()> Private pViewportCol As Microsoft.VisualBasic.Collection
        ''' <summary>
        ''' Files picked up by the last load: the root path first, then each associated file before
        ''' its deserialization is attempted.
        ''' </summary>
        <NonSerialized()> Private m_FilesRead As New List(Of FileInfo)

        ''' <summary>
        ''' Process-wide documents. The first document loaded becomes MainXMLDoc when none is set
        ''' and receives imported themes; GetTermine reports on CurrentXMLDoc.
        ''' </summary>
        <NonSerialized()> Private Shared pMainXMLDoc As XMLDoc
        <NonSerialized()> Private Shared pCurrentXMLDoc As XMLDoc

        ''' <summary>
        ''' Shared switch read by GetObjectData. Save turns it on while writing layer files and off
        ''' again afterwards, also in its error handler.
        ''' </summary>
        <NonSerialized()> Private Shared pDontSaveThemes As Boolean = False
        ''' <summary>
        ''' When true, ImportXMLDoc deletes the .imported copy of an imported file right after
        ''' renaming it.
        ''' </summary>
        <NonSerialized()> Private Shared pDeleteImported As Boolean = True
#End Region

#Region "Properties"
        <ComponentModel.Browsable(False)> Public Shared Property MainXMLDoc() As XMLDoc
            Get
                Return pMainXMLDoc
            End Get
            Set(ByVal Value As XMLDoc)
                pMainXMLDoc = Value
            End Set
        End Property
        <ComponentModel.Browsable(False)> Public Property ViewPortCol() As Microsoft.VisualBasic.Collection
            Get
                Return pViewportCol
            End Get
            Set(ByVal Value As Microsoft.VisualBasic.Collection)
                pViewportCol = Value
            End Set
        End Property
        <ComponentModel.Browsable(False)> Public Shared Property CurrentXMLDoc() As XMLDoc
            Get
                Return pCurrentXMLDoc
            End Get
            Set(ByVal Value As XMLDoc)
                pCurrentXMLDoc = Value
            End Set
        End Property
        Public Shared Property DontSaveThemes() As Boolean
            Get
                Return pDontSaveThemes
            End Get
            Set(ByVal value As Boolean)
                pDontSaveThemes = value
            End Set
        End Property
        <ComponentModel.Browsable(False)> Public Shared Property DeleteImported() As Boolean
            Get
                Return pDeleteImported
            End Get
            Set(ByVal value As Boolean)
                pDeleteImported = value
            End Set
        End Property
        ''' <summary>
        ''' A path change counts as a modification: SetAEInfo stamps time, user and computer before
        ''' the new value is stored, and setting the same path stamps nothing. Code that must not
        ''' stamp writes pXMLPath directly.
        ''' </summary>
        <ComponentModel.Browsable(False)> Public Property XMLPath() As String
            Get
                Return pXMLPath
            End Get
            Set(ByVal Value As String)
                If pXMLPath <> Value Then
                    SetAEInfo()
                End If
                pXMLPath = Value
            End Set
        End Property
        <ComponentModel.Browsable(False)> Public Property GraphDoc() As ISHGDocument
            Get
                Return pGraphDoc
            End Get
            Set(ByVal Value As ISHGDocument)
                pGraphDoc = Value
            End Set
        End Property
        ''' <summary>
        ''' The cache is rebuilt only when its count differs from the number of graph objects. Each
        ''' object's AttachedObjects is added, and graph nodes get their GElement back-reference.
        ''' Example: 5 graph objects and 3 cached entries clear the cache and refill it with 5. A
        ''' change that keeps the count leaves the old list in place.
        ''' </summary>
        <ComponentModel.Browsable(False)> Public Property GraphNodes() As ArrayList
            Get
                If pGraphNodes.Count <> CType(pGraphDoc.GraphObjects, ArrayList).Count Then
                    pGraphNodes.Clear()
                    For Each gbase As ISHGBase In CType(pGraphDoc.GraphObjects, ArrayList)
                        If TypeOf gbase.AttachedObjects Is TORTERIOGraphNode Then CType(gbase.AttachedObjects, TORTERIOGraphNode).GElement = gbase
                        pGraphNodes.Add(gbase.AttachedObjects)
                    Next
                End If
                Return pGraphNodes
            End Get
            Set(ByVal Value As ArrayList)
                pGraphNodes = Value
            End Set
        End Property
        <ComponentModel.Browsable(False)> Public Property Themes() As TORTERIO.TORTERIOCollections.TORTERIOHashArrayList
            Get
                Return pThemes
            End Get
            Set(ByVal Value As TORTERIO.TORTERIOCollections.TORTERIOHashArrayList)
                pThemes = Value
            End Set
        End Property
        ''' <summary>
        ''' As with XMLPath, changing ToImport, Compress or Binary stamps the modification info
        ''' before the value is stored.
        ''' </summary>
        <ComponentModel.Browsable(False)> Public Property ToImport() As Boolean
            Get
                Return pToImport
            End Get
            Set(ByVal Value As Boolean)
                If pToImport <> Value Then
                    SetAEInfo()
                End If
                pToImport = Value
            End Set
        End Property
        <ComponentModel.Browsable(False)> Public Property Compress() As Boolean
            Get
                Return pCompress
            End Get
            Set(ByVal Value As Boolean)
                If Value <> pCompress Then
                    SetAEInfo()
                End If
                pCompress = Value
            End Set
        End Property
        <ComponentModel.Browsable(False)> Public Property Binary() As Boolean
            Get
                Return pBinary
            End Get
            Set(ByVal Value As Boolean)
                If Value <> pBinary Then
                    SetAEInfo()
                End If
                pBinary = Value
            End Set
        End Property
        <ComponentModel.Browsable(False)> Public Property DWFLayerStatusCol() As Collection
            Get
                Return pDWFLayerStatus
            End Get
            Set(ByVal Value As Collection)
                pDWFLayerStatus = Value
            End Set
        End Property
        <ComponentModel.Browsable(False)> Public Property LayerSettings() As LayerSetting()
            Get
                Return pLayerSettings
            End Get
            Set(ByVal Value As LayerSetting())
                pLayerSettings = Value
            End Set
        End Property
        <ComponentModel.Browsable(False)> Public ReadOnly Property FilesRead() As List(Of FileInfo)
            Get
                Return m_FilesRead
            End Get
        End Property
#Region "Displayed"
        <ComponentModel.Category("XML Dokument Beschreibung"), ComponentModel.DisplayName("Name")> Public Property Name() As String
            Get
                Return pName
            End Get
            Set(ByVal Value As String)
                pName = Value
            End Set
        End Property
        <ComponentModel.Category("XML Dokument Beschreibung"), ComponentModel.DisplayName("Beschreibung")> Public Property Desc() As String
            Get
                Return pDesc
            End Get
            Set(ByVal Value As String)
                pDesc = Value
            End Set
        End Property
        <ComponentModel.Category("XML Dokument Beschreibung"), ComponentModel.DisplayName("Kommentar")> Public Property Comment() As String
            Get
                Return pComment
            End Get
            Set(ByVal Value As String)
                pComment = Value
            End Set
        End Property

        <ComponentModel.Category("XML Dokument Beschreibung"), ComponentModel.DisplayName("DWG Zeichung"), ComponentModel.ReadOnly(True)> Public Property DWGPath() As String
            Get
                Return pDWGPath
            End Get
            Set(ByVal Value As String)
                pDWGPath = Value
            End Set
        End Property
        <ComponentModel.Category("XML Dokument Beschreibung"), ComponentModel.DisplayName("DWG Layout"), ComponentModel.ReadOnly(True)> Public Property LayoutName() As String
            Get
                Return pLayoutName
            End Get
            Set(ByVal Value As String)
                pLayoutName = Value
            End Set
        End Property
        <ComponentModel.Category("XML Dokument Beschreibung"), ComponentModel.DisplayName("Hierachischer Schlüssel"), ComponentModel.ReadOnly(True)> Public Property HID() As String
            Get
                Return pHID
            End Get
            Set(ByVal Value As String)
                pHID = Value
            End Set
        End Property
        ''' <summary>
        ''' Returns a fixed caption; assigned values are discarded.
        ''' </summary>
        <ComponentModel.Browsable(False)> Public Property XRefsEdit() As String
            Get
                Return "Verweise verwalten..."
            End Get
            Set(ByVal Value As String)

            End Set
        End Property
        ''' <summary>
        ''' Unit string that defaults to cUnits.sMeter; the property grid edits it through
        ''' TCDrawingUnits.
        ''' </summary>
        <ComponentModel.Category("XML Dokument Beschreibung"), ComponentModel.DisplayName("Zeichnungseinheiten"), ComponentModel.TypeConverterAttribute(GetType(TCDrawingUnits))> Public Property DrawingUnits() As String
            Get
                Return pDrawingUnits
            End Get
            Set(ByVal Value As String)
                pDrawingUnits = Value
            End Set
        End Property
#End Region
        <ComponentModel.Browsable(False)> Public Property XRefs() As ArrayList
            Get
                Return pXRefs
            End Get
            Set(ByVal Value As ArrayList)
                pXRefs = Value
            End Set
        End Property
#End Region

        ''' <summary>
        ''' A new document gets an empty graph document, an empty theme collection, creation and
        ''' modification stamps, and no viewports.
        ''' </summary>
        Sub New()
            pGraphDoc = New ISHGDocument
            pThemes = New TORTERIO.TORTERIOCollections.TORTERIOHashArrayList
            pGraphNodes = New TORTERIO.TORTERIOCollections.TORTERIOHashArrayList
            SetCreateInfo()
            pViewportCol = Nothing
        End Sub

#Region "Save Load XML Functions"

        ''' <summary>
        ''' File naming: a base name takes .xml (SOAP) or .rkvv (binary), optionally followed by
        ''' .gzip for Deflate data, e.g. Plan.rkvv.gzip. The .backup and .deleted suffixes are
        ''' appended to a full file name, as in Plan.xml.backup.
        ''' </summary>
        <NonSerialized()> Public Const ZipExt As String = ".gzip"
        <NonSerialized()> Public Const BinExt As String = ".rkvv"
        <NonSerialized()> Public Const DefaultExt As String = ".xml"
        <NonSerialized()> Public Const DeletedExt As String = ".deleted"
        <NonSerialized()> Public Const BackupExt As String = ".backup"

        ''' <summary>
        ''' Public entry for loading; passes all arguments to LoadFromXML_Seq.
        ''' </summary>
        Public Shared Function LoadFromXML(ByVal Path As String, Optional ByVal Compressed As Boolean = False, Optional ByVal SupressMessages As Boolean = False, Optional ByVal BinarySaveOnImport As Boolean = False) As XMLDoc
            Return LoadFromXML_Seq(Path, Compressed, SupressMessages, BinarySaveOnImport)
        End Function

        ''' <summary>
        ''' Loads a drawing from its root file and its associated layer files and merges them into
        ''' one document. Compressed and BinarySaveOnImport are stored on the result and decide how
        ''' the next Save writes. Reading detects each file's format from its extension. If loading
        ''' fails, the handler returns Nothing, a backup, or an empty document, depending on the
        ''' path it takes.
        ''' </summary>
        Public Shared Function LoadFromXML_Seq(ByVal Path As String, Optional ByVal Compressed As Boolean = False, Optional ByVal SupressMessages As Boolean = False, Optional ByVal BinarySaveOnImport As Boolean = False) As XMLDoc
            Dim t1 As Double = Microsoft.VisualBasic.DateAndTime.Timer
            Try
                Dim BuildLayerTree As Boolean = False
                Dim TmpRootXMLDoc As XMLDoc = Nothing

                ' A missing or unreadable root file yields an empty document, so a drawing without
                ' data still loads. When a file is found, Path becomes the variant actually read,
                ' e.g. Plan.xml may become Plan.rkvv.gzip.
                If Not DeserialzeFile(Path, TmpRootXMLDoc) Then
                    TmpRootXMLDoc = New XMLDoc
                Else
                    Path = TmpRootXMLDoc.XMLPath
                End If
                If MainXMLDoc Is Nothing Then MainXMLDoc = TmpRootXMLDoc ' the first drawing loaded is the main one, its themes take the imports
                TmpRootXMLDoc.XMLPath = Path
                ' Setting these through the properties stamps the modification info when they
                ' differ from the deserialized values.
                TmpRootXMLDoc.Compress = Compressed
                TmpRootXMLDoc.Binary = BinarySaveOnImport

                TmpRootXMLDoc.FilesRead.Add(New FileInfo(Path))

                ' The viewport side file is the base name with two extensions stripped plus
                ' _~Viewp~_.xml, so Plan.xml.gzip gives Plan_~Viewp~_.xml in the same folder.
                ImportViewports(IO.Path.Combine(IO.Path.GetDirectoryName(TmpRootXMLDoc.XMLPath), IO.Path.GetFileNameWithoutExtension(IO.Path.GetFileNameWithoutExtension(TmpRootXMLDoc.XMLPath))) & "_~Viewp~_.xml", TmpRootXMLDoc)

                ' The candidates include the four root variants whether they exist or not, so the
                ' filter below has to drop missing files.
                Dim AssociatedFiles As List(Of IO.FileInfo) = GetAssociatedFiles(IO.Path.GetDirectoryName(Path), GetFilenameWithoutExtension(Path))

                Dim FoundEObj As Boolean = False
                Dim TmpHA As New TORTERIO.TORTERIOCollections.TORTERIOHashArrayList
                Dim AllXMLDocs As New List(Of XMLDoc)
                Dim AllXMLDocs2Import As New List(Of XMLDoc)

                'For Files Read
                For Each tmpFileRead As FileInfo In AssociatedFiles
                    ' Skips missing files, files with the root's base name (the root variants
                    ' already read), backups and viewport files. Example: for root Plan.xml,
                    ' Plan.xml.gzip is skipped and Plan__A.xml is read.
                    If tmpFileRead.Exists AndAlso Not GetFilenameWithoutExtension(tmpFileRead.FullName) = GetFilenameWithoutExtension(Path) AndAlso _
                    Not tmpFileRead.FullName.Contains(BackupExt) AndAlso Not tmpFileRead.Name.ToLower.Contains("~viewp~") Then
                        Try
                            TmpRootXMLDoc.FilesRead.Add(tmpFileRead)

                            Dim TmpXMLDoc As XMLDoc = Nothing
                            ' DeserialzeFile picks its own variant by base name, so for
                            ' Plan__A.xml an existing Plan__A.rkvv.gzip would be read instead; the
                            ' path is set back to the listed file below. A file that cannot be
                            ' read aborts the whole load and reaches the outer handler, which
                            ' offers the root backup.
                            If Not DeserialzeFile(tmpFileRead.FullName, TmpXMLDoc) Then
                                Throw New InvalidOperationException("datafile could not be deserialzed " & tmpFileRead.FullName)
                            End If

                            If Not (TmpXMLDoc Is Nothing) Then
                                TmpXMLDoc.XMLPath = tmpFileRead.FullName

                                ' Imports are queued separately and appended after the ordinary
                                ' files, so ordinary layers and objects are merged first and
                                ' imports can then overwrite layers.
                                If TmpXMLDoc.ToImport Then
                                    AllXMLDocs2Import.Add(TmpXMLDoc)
                                Else
                                    AllXMLDocs.Add(TmpXMLDoc)
                                End If
                            End If
                        Catch ex As Exception
                            Throw ex
                        End Try
                    End If
                Next

                'At least import XML Docs with ToImport=True
                AllXMLDocs.AddRange(AllXMLDocs2Import)

                For Each tmpNewDoc As XMLDoc In AllXMLDocs
                    If tmpNewDoc.ToImport Then
                        'Use DWGPath and LayoutName only of Imports for FileselectForm
                        If Not tmpNewDoc.DWGPath = String.Empty Then TmpRootXMLDoc.DWGPath = tmpNewDoc.DWGPath
                        If Not tmpNewDoc.LayoutName = String.Empty Then TmpRootXMLDoc.LayoutName = tmpNewDoc.LayoutName

                        ' ImportXMLDoc merges the import's themes into MainXMLDoc, gives its
                        ' objects new GUID names and renames its file to .imported.
                        ImportXMLDoc(tmpNewDoc, TmpRootXMLDoc)
                        BuildLayerTree = True
                    End If
                    ' DoLayerImportAction runs before the objects are moved, so an import can
                    ' first clear the root's objects on a layer of the same name.
                    For Each tmpLayer As TORTERIOLayer In tmpNewDoc.GraphDoc.LayerManager.AllLayers
                        DoLayerImportAction(TmpRootXMLDoc, tmpNewDoc, tmpLayer)

                        'Der Layer Name ist auf TORTERIO festgelegt
                        If FoundEObj AndAlso tmpLayer.Name = "TORTERIO" Then Continue For
                        ' Only the first TORTERIO layer met across all files is processed; later
                        ' ones are skipped entirely.
                        If tmpLayer.Name = "TORTERIO" Then FoundEObj = True

                        ' A failure on one layer is swallowed so the rest of the file still loads.
                        Try
                            ' System layers and TORTERIO are created directly in the root and,
                            ' when AddLayer returns a layer, flagged as system in both documents.
                            If tmpLayer.SystemLayer OrElse tmpLayer.Name = "TORTERIO" Then
                                Dim tModel As TORTERIOLayer = TmpRootXMLDoc.GraphDoc.LayerManager.AddLayer(tmpLayer.Name)
                                If Not tModel Is Nothing Then
                                    tModel.SystemLayer = True
                                    tmpLayer.SystemLayer = True
                                End If

                            Else
                                ' Top-level layers are placed under TORTERIO. Child layers are
                                ' collected by name in TmpHA and added after the loop, once their
                                ' parents can exist. With a duplicate child name, the first layer
                                ' is kept and only the later RefImages are copied onto it.
                                If tmpLayer.ParentLayerID Is Nothing OrElse tmpLayer.ParentLayerID.Length = 0 Then
                                    TmpRootXMLDoc.GraphDoc.LayerManager.AddLayer(tmpLayer.Name, "TORTERIO")
                                Else

                                    If TmpHA.ContainsKey(tmpLayer.Name) Then
                                        CType(TmpHA.Item(tmpLayer.Name), TORTERIO.TORTERIO2DEngine.TORTERIOLayers.TORTERIOLayer).RefImages = tmpLayer.RefImages
                                    Else
                                        TmpHA.Add(tmpLayer, tmpLayer.Name)
                                    End If

                                End If
                            End If
                        Catch ex As Exception
                        End Try
                    Next
                    ' Each object moves into the root document: its document reference is
                    ' redirected and its cache reset before it is added under its name.
                    For Each gobj As ISHGBase In tmpNewDoc.GraphDoc.GraphObjects
                        gobj.Document = TmpRootXMLDoc.GraphDoc
                        gobj.ResetCache()
                        TmpRootXMLDoc.GraphDoc.GraphObjects.Add(gobj, gobj.Name)
                    Next
                Next

                ' Each ReBuildLayerTree call adds and removes one pending layer, recursing to its
                ' highest pending ancestor first, so parents are created before children. Example:
                ' pending B (parent A) and A (parent TORTERIO, already present). The call for B
                ' recurses to A and adds A under TORTERIO; the next call adds B under A.
                While TmpHA.Count > 0
                    ReBuildLayerTree(TmpRootXMLDoc, TmpHA, CType(TmpHA.Item(0), TORTERIOLayer))
                End While

                ' Each layer in the root, including those taken from other files, gets its
                ' LayerManager reference set to the root's manager.
                For Each templayer As TORTERIOLayer In TmpRootXMLDoc.GraphDoc.LayerManager.AllLayers
                    templayer.LayerManager = TmpRootXMLDoc.GraphDoc.LayerManager
                Next

                TmpRootXMLDoc.GraphDoc.InitAfterDeserialize()

                ' Written to the field, so restoring the path does not stamp a modification.
                TmpRootXMLDoc.pXMLPath = Path

                ' A root file marked for import is imported with no parent: its objects keep their
                ' names and its themes go to MainXMLDoc.
                If TmpRootXMLDoc.ToImport Then
                    ImportXMLDoc(TmpRootXMLDoc, Nothing)
                    BuildLayerTree = True
                End If

                LoadFromXML_Seq = TmpRootXMLDoc

                ' After any import, the merged result is saved without the import flag, so the
                ' split layer files replace the import files. MainXMLDoc is saved too when it is
                ' another document, since it received the imported themes.
                If BuildLayerTree Then
                    TmpRootXMLDoc.ToImport = False
                    TmpRootXMLDoc.Save()
                    If MainXMLDoc IsNot TmpRootXMLDoc Then MainXMLDoc.Save()
                End If

            Catch ex As Exception
                LoadFromXML_Seq = Nothing
                ' The exception, any inner exception and the path are copied to the clipboard
                ' before any dialog appears.
                My.Computer.Clipboard.SetText("LoadFromXML: " & ex.ToString & vbCrLf & If(ex.InnerException IsNot Nothing, ex.InnerException.ToString, "") & vbCrLf & " -- ### -- Pfad:" & Path)
                Dim pa As New TORTERIO.Utilites.PathAnalyser
                pa.PathAFile = Path
                Dim BackupStream As FileStream = Nothing
                ' AndAlso binds tighter than OrElse here. With SupressMessages the backup is tried
                ' without asking; otherwise the user decides.
                If SupressMessages OrElse MsgBox("Beim Laden der Daten ist ein Fehler aufgetreten! Soll versucht werden das letzte Backup zu laden?", MsgBoxStyle.YesNo Or MsgBoxStyle.Critical) = MsgBoxResult.Yes AndAlso Not SupressMessages Then
                    ' If neither backup exists, the function returns the Nothing assigned at the
                    ' top of this handler.
                    If IO.File.Exists(Path & BackupExt) OrElse IO.File.Exists(Path & ".gzip.backup") Then 'wegen Umgewöhnung von .gzip.backup auf .backup
                        Try
                            If IO.File.Exists(Path & BackupExt) Then
                                BackupStream = New FileStream(Path & BackupExt, FileMode.Open)
                            Else
                                BackupStream = New FileStream(Path & ".gzip.backup", FileMode.Open)
                            End If
                            'wie beim Laden: Binärformat oder SOAP nach der Endung, gepackt entpacken, mit SOAPBinder
                            Dim Formatter As Runtime.Serialization.IFormatter = New SoapFormatter
                            ' Example: Plan.xml.gzip.backup contains .gzip, so it is inflated and
                            ' read as SOAP; Plan.rkvv.backup is read with the binary formatter and
                            ' is not inflated.
                            If IO.Path.GetFileName(BackupStream.Name).Contains(BinExt) Then Formatter = New BinaryFormatter
                            Formatter.Binder = New SOAPBinder
                            Dim BackupData As Stream = BackupStream
                            If IO.Path.GetFileName(BackupStream.Name).Contains(ZipExt) Then BackupData = New DeflateStream(BackupStream, CompressionMode.Decompress)
                            Dim BackupTmpRootXMLDoc As XMLDoc = CType(Formatter.Deserialize(BackupData), XMLDoc)
                            ' Only the backup's own contents are returned; no layer files are
                            ' merged on this path.
                            BackupTmpRootXMLDoc.GraphDoc.InitAfterDeserialize()
                            BackupTmpRootXMLDoc.pXMLPath = Path

                            LoadFromXML_Seq = BackupTmpRootXMLDoc
                            BackupStream.Close()
                        Catch ex_ As Exception
                            My.Computer.Clipboard.SetText("LoadFromXML: " & ex.ToString & " -- ### -- Pfad:" & Path)
                            If Not SupressMessages Then MsgBox("Der Versuch das Backup zu laden ist gescheitert! Gespeicherte Objekte sind unwiderbringlich verloren!", MsgBoxStyle.Critical)
                            ' A failed backup read returns an empty document rather than Nothing.
                            LoadFromXML_Seq = New XMLDoc
                        End Try
                    End If 'End If File.Exists
                Else
                    My.Computer.Clipboard.SetText("LoadFromXML: " & ex.ToString & " -- ### -- Pfad:" & Path)
                    If Not SupressMessages Then MsgBox("Beim Laden der Daten ist ein Fehler aufgetreten! Gespeicherte Objekte sind unwiderbringlich verloren!", MsgBoxStyle.Critical)
                    If Not BackupStream Is Nothing Then BackupStream.Close()
                    LoadFromXML_Seq = New XMLDoc
                End If
            End Try
        End Function

        ''' <summary>
        ''' Callback whose state is a DeserializeFileMPContainer; DoJob reads the file and signals
        ''' the container's handle.
        ''' </summary>
        Private Shared Sub WorkerDeserializeMP(ByVal state As Object)
            CType(state, DeserializeFileMPContainer).DoJob()
        End Sub

        ''' <summary>
        ''' The state is an array: its first element holds the wait handles, and its second is a
        ''' ManualResetEvent that is set once all of those handles are signalled.
        ''' </summary>
        Private Shared Sub WorkerDeserializeMP_Wait(ByVal state As Object)
            System.Threading.WaitHandle.WaitAll(state(0))
            CType(state(1), System.Threading.ManualResetEvent).Set()
        End Sub

        ''' <summary>
        ''' Reads a document by base name rather than by the exact file given. It builds the four
        ''' variants and tries them from last to first: Plan.rkvv.gzip, then Plan.rkvv, then
        ''' Plan.xml.gzip, then Plan.xml. A variant that fails shows its exception and the next one
        ''' is tried. On success graph's path is the variant read; the result is False when none
        ''' exists or every one fails.
        ''' </summary>
        Private Shared Function DeserialzeFile(ByVal FullFile As String, ByRef graph As XMLDoc) As Boolean

            Dim tDirectory As String = Path.GetDirectoryName(FullFile)
            Dim tFilenameNoEx As String = GetFilenameWithoutExtension(FullFile)

            Dim Files2Deserialize() As String = {Path.Combine(tDirectory, tFilenameNoEx & DefaultExt), Path.Combine(tDirectory, tFilenameNoEx & DefaultExt & ZipExt), Path.Combine(tDirectory, tFilenameNoEx & BinExt), Path.Combine(tDirectory, tFilenameNoEx & BinExt & ZipExt)}

            For fi As Integer = Files2Deserialize.Length - 1 To 0 Step -1
                If File.Exists(Files2Deserialize(fi)) Then
                    Try
                        Using fileStream As New FileStream(Files2Deserialize(fi), FileMode.Open, IO.FileAccess.Read)
                            '----------Check GZip & Header---------------
                            Dim data() As Byte
                            ' Files ending in .gzip hold a raw Deflate stream, which is inflated
                            ' byte by byte into a list before deserializing.
                            If Files2Deserialize(fi).EndsWith(ZipExt) Then
                                'gzip
                                Using Dest As New DeflateStream(fileStream, CompressionMode.Decompress)
                                    Dim lst As New List(Of Byte)
                                    Dim [cByte] As Integer = 0
                                    Do
                                        [cByte] = Dest.ReadByte
                                        If [cByte] > -1 Then lst.Add(CByte([cByte]))
                                    Loop Until [cByte] = -1
                                    data = lst.ToArray
                                End Using 'End using dest
                            Else
                                'non gzip
                                ReDim data(fileStream.Length - 1)
                                ' Uncompressed files are read whole into an array sized to the
                                ' file length.
                                fileStream.Read(data, 0, fileStream.Length)
                            End If
                            '----------Check GZip & Header---------------
                            Using DataMemStream As New MemoryStream(data)
                                Dim Formatter As Runtime.Serialization.IFormatter
                                If Files2Deserialize(fi).EndsWith(DefaultExt) OrElse Files2Deserialize(fi).EndsWith(DefaultExt & ZipExt) Then
                                    Formatter = New SoapFormatter
                                    CType(Formatter, SoapFormatter).AssemblyFormat = Runtime.Serialization.Formatters.FormatterAssemblyStyle.Simple
                                    Formatter.Binder = New SOAPBinder
                                Else
                                    Formatter = New BinaryFormatter
                                    CType(Formatter, BinaryFormatter).AssemblyFormat = Runtime.Serialization.Formatters.FormatterAssemblyStyle.Simple
                                    Formatter.Binder = New SOAPBinder
                                End If
                                graph = Formatter.Deserialize(DataMemStream)
                            End Using 'End Using DataMemStream
                        End Using 'End Using fileStream
                        ' Assigning through the property stamps modification info when this path
                        ' differs from the one stored in the file.
                        graph.XMLPath = Files2Deserialize(fi)
                        Return True
                    Catch ex As Exception
                        MsgBox(ex.ToString)
                        Continue For
                    End Try
                End If
            Next
            Return False
        End Function


        ''' <summary>
        ''' Lists the candidate files of one drawing. These are the four root variants, whether or
        ''' not they exist, plus existing files matching the patterns for .xml__ files and for the
        ''' __ and _ layer names in each format. The _ patterns also match __ names, so duplicates
        ''' are removed by full path in a SortedList, which also returns the list ordered by path.
        ''' </summary>
        Friend Shared Function GetAssociatedFiles(ByVal Path As String, ByVal FileNameWE As String) As List(Of IO.FileInfo)
            Dim Dir As New DirectoryInfo(Path)
            Dim AssociatedFiles As New List(Of IO.FileInfo)

            'Load Associated Files
            AssociatedFiles.Add(New FileInfo(IO.Path.Combine(Path, FileNameWE & DefaultExt)))
            AssociatedFiles.Add(New FileInfo(IO.Path.Combine(Path, FileNameWE & DefaultExt & ZipExt)))
            AssociatedFiles.Add(New FileInfo(IO.Path.Combine(Path, FileNameWE & BinExt)))
            AssociatedFiles.Add(New FileInfo(IO.Path.Combine(Path, FileNameWE & BinExt & ZipExt)))
            '.... default
            AssociatedFiles.AddRange(Dir.GetFiles(FileNameWE & ".xml__*.xml"))
            '....object
            AssociatedFiles.AddRange(Dir.GetFiles(FileNameWE & "__????*.xml"))
            AssociatedFiles.AddRange(Dir.GetFiles(FileNameWE & "__????*.xml" & ZipExt))
            AssociatedFiles.AddRange(Dir.GetFiles(FileNameWE & "__????*" & BinExt))
            AssociatedFiles.AddRange(Dir.GetFiles(FileNameWE & "__????*.rkvv" & ZipExt))

            AssociatedFiles.AddRange(Dir.GetFiles(FileNameWE & "_????*.xml"))
            AssociatedFiles.AddRange(Dir.GetFiles(FileNameWE & "_????*.xml" & ZipExt))
            AssociatedFiles.AddRange(Dir.GetFiles(FileNameWE & "_????*" & BinExt))
            AssociatedFiles.AddRange(Dir.GetFiles(FileNameWE & "_????*.rkvv" & ZipExt))

            Dim sl As New SortedList(Of String, IO.FileInfo)
            For Each f As IO.FileInfo In AssociatedFiles
                If Not sl.ContainsKey(f.FullName) Then sl.Add(f.FullName, f)
            Next

            AssociatedFiles.Clear()
            For Each f As IO.FileInfo In sl.Values
                AssociatedFiles.Add(f)
            Next

            Return AssociatedFiles
        End Function
#End Region

#Region "Viewports"
        <ComponentModel.Browsable(False)> Public Property ViewPort() As Microsoft.VisualBasic.Collection
            Get
                Return pViewportCol
            End Get
            Set(ByVal Value As Microsoft.VisualBasic.Collection)
                pViewportCol = Value
            End Set
        End Property
        ''' <summary>
        ''' True only when a collection is set and holds at least one entry.
        ''' </summary>
        <ComponentModel.Browsable(False)> Public ReadOnly Property IsViewportAviable() As Boolean
            Get
                If pViewportCol IsNot Nothing AndAlso pViewportCol.Count > 0 Then
                    Return True
                Else
                    Return False
                End If
            End Get
        End Property
        ''' <summary>
        ''' Reads the viewport collection from its SOAP side file using TORTERIOAcadVPBinder. A
        ''' missing file clears the document's viewports; a file with an empty collection leaves the
        ''' current value unchanged.
        ''' </summary>
        Private Shared Sub ImportViewports(ByVal XMLFilename As String, ByVal XMLFile As XMLDoc)
            If IO.File.Exists(XMLFilename) Then
                Dim File2Read As New FileStream(XMLFilename, FileMode.Open, IO.FileAccess.Read)
                Dim SoapFor As New SoapFormatter
                SoapFor.Binder = New TORTERIOAcadVPBinder
                SoapFor.AssemblyFormat = Runtime.Serialization.Formatters.FormatterAssemblyStyle.Simple
                '-----------------------------------Deserialisierung Projekt
                Dim tViewPCol As Microsoft.VisualBasic.Collection = SoapFor.Deserialize(File2Read)
                If Not tViewPCol Is Nothing AndAlso tViewPCol.Count > 0 Then
                    XMLFile.ViewPortCol = tViewPCol
                End If

                File2Read.Close()
            Else
                XMLFile.pViewportCol = Nothing
            End If
        End Sub
#End Region

        ''' <summary>
        ''' Adds one pending layer to the document's layer manager and removes it from Layers. If
        ''' its parent is still pending, the parent is handled first by recursion. If the parent
        ''' already exists in the manager, the layer goes under it; otherwise it goes under
        ''' TORTERIO. Settings are copied from the loaded layer onto the new one.
        ''' </summary>
        Private Shared Sub ReBuildLayerTree(ByVal XDoc As XMLDoc, ByVal Layers As TORTERIO.TORTERIOCollections.TORTERIOHashArrayList, ByVal Layer As TORTERIOLayer)
            'Wenn der ParentLayer noch drin ist dann Rekursiv aufrufen
            If Layers.ContainsKey(Layer.ParentLayerID) Then
                ReBuildLayerTree(XDoc, Layers, CType(Layers.Item(Layer.ParentLayerID), TORTERIOLayer))
            ElseIf XDoc.GraphDoc.LayerManager.AllLayers.ContainsKey(Layer.ParentLayerID) Then
                Dim tOrg As TORTERIOLayer = XDoc.GraphDoc.LayerManager.AddLayer(Layer.Name, Layer.ParentLayerID)
                TORTERIOLayer.CopyLayerSetting(Layer, tOrg)

                Layers.Remove(Layer.Name)
            Else
                Dim tOrg As TORTERIOLayer = XDoc.GraphDoc.LayerManager.AddLayer(Layer.Name, "TORTERIO")
                TORTERIOLayer.CopyLayerSetting(Layer, tOrg)
                Layers.Remove(Layer.Name)
            End If
        End Sub

        ''' <summary>
        ''' Acts only for documents flagged for import. An unspecified action becomes Overwrite when
        ''' the import holds objects. Overwrite removes each root object on that layer name, so the
        ''' imported objects added later replace them rather than join them.
        ''' </summary>
        Private Shared Sub DoLayerImportAction(ByVal tXMLDoc As XMLDoc, ByVal tNewDoc As XMLDoc, ByVal tmpLayer As TORTERIO.TORTERIO2DEngine.TORTERIOLayers.TORTERIOLayer)
            If tNewDoc.ToImport Then
                If tmpLayer.ImportAction = LayerImportActionEnum.NotSpecified AndAlso CType(tNewDoc.GraphDoc.GraphObjects, ArrayList).Count > 0 Then
                    tmpLayer.ImportAction = LayerImportActionEnum.Overwrite
                End If
                Select Case tmpLayer.ImportAction
                    ' For a layer whose action stays unspecified, the import's own objects on that
                    ' layer are dropped instead.
                    Case LayerImportActionEnum.NotSpecified
                        If tNewDoc.GraphDoc IsNot Nothing AndAlso CType(tNewDoc.GraphDoc.GraphObjects, ArrayList).Count > 0 Then
                            ' These loops run backwards so RemoveAt does not shift indexes not yet
                            ' visited.
                            For i As Integer = CType(tNewDoc.GraphDoc.GraphObjects, ArrayList).Count - 1 To 0 Step -1
                                If CType(tNewDoc.GraphDoc.GraphObjects(i), TORTERIO.TORTERIO2DEngine.TORTERIOGraphObjects.ISHGBase).LayerName = tmpLayer.Name Then
                                    CType(tNewDoc.GraphDoc.GraphObjects, ArrayList).RemoveAt(i)
                                End If
                            Next
                        End If
                    Case LayerImportActionEnum.Overwrite
                        If tXMLDoc.GraphDoc IsNot Nothing AndAlso CType(tXMLDoc.GraphDoc.GraphObjects, ArrayList).Count > 0 Then
                            For i As Integer = CType(tXMLDoc.GraphDoc.GraphObjects, ArrayList).Count - 1 To 0 Step -1
                                If CType(tXMLDoc.GraphDoc.GraphObjects(i), TORTERIO.TORTERIO2DEngine.TORTERIOGraphObjects.ISHGBase).LayerName = tmpLayer.Name Then
                                    CType(tXMLDoc.GraphDoc.GraphObjects, ArrayList).RemoveAt(i)
                                End If
                            Next
                        End If
                End Select
            End If
        End Sub

        ''' <summary>
        ''' Writes the document as a structure file plus one file per layer. Before writing, old
        ''' files get a .backup copy and the existing set is renamed to .deleted. On success the
        ''' .deleted files are removed; on error they are renamed back. Returns False on missing
        ''' rights, a cancelled folder choice or an error.
        ''' </summary>
        Public Function Save(Optional ByVal SupressMessages As Boolean = False) As Boolean
            Dim t1 As Double = Microsoft.VisualBasic.DateAndTime.Timer
            Dim fs As FileStream = Nothing
            RaiseEvent BeforeSave(Me, New SaveDocEventArgs(Me, SupressMessages, Nothing))

            ' The rights check runs on the stored path's folder before anything is touched.
            If Not TORTERIO.Utilites.FileUtility.FolderReadWriteAccess(Path.GetDirectoryName(pXMLPath)) Then
                If Not SupressMessages Then MsgBox("Sie haben leider nicht die notwendigen Rechte um diese Datei zu speichern!", MsgBoxStyle.Exclamation, "Speichern...")
                Return False
            End If

            If pXMLPath Is Nothing Then pXMLPath = ""
            ' Every save stamps the modification info, which is then serialized into the structure
            ' file.
            SetAEInfo()

            Try
                ' With existing data, the root file is backed up under its uncompressed name. For
                ' Plan.xml.gzip in SOAP form that name is Plan.xml, so Plan.xml.gzip moves to
                ' Plan.xml.gzip.backup and Plan.xml to Plan.xml.backup.
                If DataFileExsists() Then
                    CheckXMLFilesBackupAndDelete(CStr(BuildFileName(pXMLPath, False, pBinary)))
                Else
                    ' With no data and no folder, the user may pick a new folder. The path then
                    ' becomes that folder plus the base name and the current format's extensions.
                    ' With messages suppressed, a missing folder is not handled here.
                    If Not Directory.Exists(Path.GetDirectoryName(pXMLPath)) AndAlso Not SupressMessages Then
                        Dim ret As MsgBoxResult = MsgBox("Speicherordner kann nicht gefunden werden! Wollen Sie einen neuen wählen? Wenn nein gewählt wird sind die Daten unwiederbringlich verloren!", MsgBoxStyle.YesNo Or MsgBoxStyle.Critical)
                        If ret = MsgBoxResult.Yes Then
                            Dim fbd As New System.Windows.Forms.FolderBrowserDialog
                            fbd.ShowNewFolderButton = True
                            If fbd.ShowDialog() = Windows.Forms.DialogResult.OK Then
                                Dim tDirectory As String = Path.Combine(fbd.SelectedPath, GetFilenameWithoutExtension(pXMLPath))
                                tDirectory = CStr(BuildFileName(tDirectory, pCompress, pBinary))
                                '------------------------------------------------------------Set File to Save--------------------------------------------------------------
                                pXMLPath = tDirectory
                                CheckXMLFilesBackupAndDelete(pXMLPath)
                            Else
                                Return False
                            End If

                        Else
                            Return False
                        End If
                    End If
                End If

                'remove/mark obsolete files that follow XML convention
                MarkXMLsToDelete(Path.GetDirectoryName(pXMLPath), GetFilenameWithoutExtension(pXMLPath))

                '(1) Save Parent XMLDocument
                Dim Formatter As Runtime.Serialization.IFormatter
                ' By this point MarkXMLsToDelete has renamed the drawing's existing files to
                ' .deleted, so the writes below start from an empty set while the old files stay
                ' restorable.
                Formatter = GetFormatter()

                ' Structure pass: the shared ISHGBase and ISHGDocument switches are set for this
                ' one write, and DontSaveGObj is reset right after. The layer pass below uses
                ' different settings.
                ISHGBase.SerializedGObjs.Clear()
                ISHGDocument.DontSaveInnerLayermanager = False
                ISHGDocument.DontSaveGObj = True
                SerializeData(CStr(BuildFileName(pXMLPath, pCompress, pBinary)), Me, Formatter)
                ISHGDocument.DontSaveGObj = False

                TORTERIOTrace.WriteLine("XMLDoc structure saved")

                '(2) Save each Layer into a new XMLDoc and save this
                DontSaveThemes = True
                ISHGDocument.DontSaveInnerLayermanager = True
                ISHGBase.DotSaveGDoc = False
                ISHGBase.SerializedGObjs.Clear()
                For Each L As TORTERIOLayer In GraphDoc.LayerManager.AllLayers
                    Dim PL As TORTERIOLayer = L.ParentLayer
                    ' Older naming joins base name, ParentLayersStr and layer name with double
                    ' underscores, collapsing quadruple ones. Its plain .xml file is deleted,
                    ' along with the first file matching two or three digits before .xml.
                    Dim tTmpPath As String = GetFilenameWithoutExtension(pXMLPath) & "__" & L.ParentLayersStr & "__" & L.Name
                    tTmpPath = tTmpPath.Replace("____", "__")
                    tTmpPath = Path.Combine(Path.GetDirectoryName(pXMLPath), tTmpPath)
                    '-----------------------Remove Defaults-----------------
                    'Remove default files
                    'Default
                    If IO.File.Exists(tTmpPath & DefaultExt) Then IO.File.Delete(tTmpPath & DefaultExt)
                    'Default successors
                    Dim tSaveFile As String = GetFileNameByPattern(tTmpPath & "##.xml")
                    If Not tSaveFile = String.Empty Then IO.File.Delete(tSaveFile)
                    'remove secound version
                    tSaveFile = GetFileNameByPattern(tTmpPath & "###.xml")
                    If Not tSaveFile = String.Empty Then IO.File.Delete(tSaveFile)

                    ' The current name comes from BuildFileName with the layer's parent chain; any
                    ' file already there is backed up and removed before writing.
                    Dim tSaveFile2Save As String = CStr(BuildFileName(pXMLPath, L, Me.GraphDoc.LayerManager.AllLayers, pCompress, pBinary))
                    '------------------------------------------------------------Create Backup-----------------------------------------------------------------
                    CheckXMLFilesBackupAndDelete(tSaveFile2Save)
                    If IO.File.Exists(tSaveFile2Save) Then IO.File.Delete(tSaveFile2Save)
                    '------------------------------------------------------------Create Backup-----------------------------------------------------------------
                    ISHGDocument.Layer2Save = L.Name
                    TORTERIOTrace.WriteLine("Begin Layer saving Layer: " & L.Name & " Path: " & tSaveFile2Save)
                    ' Each layer is written as its own XMLDoc, holding a copy of the layer and
                    ' copies of its objects, with this document's import flag.
                    Dim tmpXMLDoc As XMLDoc = BuildNewXMLDoc(L)
                    tmpXMLDoc.ToImport = Me.ToImport
                    SerializeData(tSaveFile2Save, tmpXMLDoc, Formatter)
                Next
                TORTERIOTrace.WriteLine("End saving of XMLDoc")
                ISHGDocument.Layer2Save = ""
                ISHGDocument.DontSaveInnerLayermanager = False
                ISHGBase.DotSaveGDoc = False
                DontSaveThemes = False

                ' The renamed originals are deleted only after every file has been written.
                DeleteMarkedXMLs(Path.GetDirectoryName(pXMLPath), GetFilenameWithoutExtension(pXMLPath))
                RaiseEvent AfterSave(Me, New SaveDocEventArgs(Me, SupressMessages, Nothing))

                Return True

            Catch ex As Exception
                DontSaveThemes = False
                ' On error, the .deleted originals are renamed back, replacing any files this save
                ' already wrote.
                UnMarkXMLsToDelete(Path.GetDirectoryName(pXMLPath), GetFilenameWithoutExtension(pXMLPath))

                If Not SupressMessages Then
                    If MsgBox("Beim Speichern der Daten ist ein Fehler aufgetreten! Wollen Sie das letzte Backup zurückspielen?", MsgBoxStyle.YesNo Or MsgBoxStyle.Critical) = MsgBoxResult.Yes Then
                        ' Restoring copies the stored path's backup over it; with messages
                        ' suppressed, nothing is restored.
                        If IO.File.Exists(pXMLPath & BackupExt) Then File.Copy(pXMLPath & BackupExt, pXMLPath, True)
                        If IO.File.Exists(pXMLPath & ".gzip.backup") Then File.Copy(pXMLPath & ".gzip.backup", pXMLPath, True) 'wegen Umgewöhnung von .gzip.backup auf .backup

                    End If
                    MsgBox("Beim Speichern der Daten ist ein Fehler aufgetreten! Erstelle Objekte sind unwiderbringlich verloren!", MsgBoxStyle.Critical)
                End If
                If fs IsNot Nothing Then fs.Close()
                RaiseEvent AfterSave(Me, New SaveDocEventArgs(Me, SupressMessages, ex))
                Return False
            End Try
        End Function
        ''' <summary>
        ''' Sets the target path without a modification stamp; Save then stamps anyway.
        ''' </summary>
        Public Function Save(ByVal Path As String, Optional ByVal SupressMessages As Boolean = False) As Boolean
            pXMLPath = Path
            Return Save(SupressMessages)
        End Function

        ''' <summary>
        ''' Builds a single-layer document for saving. The layer is copied with ObjectCopy, its
        ''' display settings are then copied explicitly, and each graph object on that layer name is
        ''' copied in under its name. DontSaveInnerLayermanager is set during the layer copy and
        ''' then restored to the caller's value.
        ''' </summary>
        Public Function BuildNewXMLDoc(ByRef tLayer As TORTERIOLayer) As XMLDoc
            Dim tmpXMLDoc As New XMLDoc

            tmpXMLDoc.GraphDoc = New ISHGDocument
            Dim OrgState As Boolean = ISHGDocument.DontSaveInnerLayermanager
            ISHGDocument.DontSaveInnerLayermanager = True
            Dim tmpLayer As TORTERIOLayer = CType(TORTERIO.Utilites.M_Utilities.ObjectCopy(tLayer), TORTERIOLayer)
            ISHGDocument.DontSaveInnerLayermanager = OrgState
            tmpLayer.InheritFromParent = tLayer.InheritFromParent
            tmpLayer.Color = tLayer.Color
            tmpLayer.Alpha = tLayer.Alpha
            tmpLayer.DrawOrder = tLayer.DrawOrder
            tmpLayer.Frozen = tLayer.Frozen
            tmpLayer.OutLineFullAlpha = tLayer.OutLineFullAlpha

            tmpXMLDoc.GraphDoc.LayerManager.AllLayers.Add(tmpLayer, tmpLayer.Name)
            Dim ARLB As System.Collections.ArrayList = CType(Me.GraphDoc.GraphObjects, ArrayList)
            For Each tmpGObj As ISHGBase In ARLB
                If tmpGObj.LayerName = tLayer.Name Then
                    tmpXMLDoc.GraphDoc.GraphObjects.Add(TORTERIO.Utilites.M_Utilities.ObjectCopy(tmpGObj), tmpGObj.Name)
                End If

                ' IndexOf gives the current position. At positions 0, 2000, 4000 and so on, a full
                ' garbage collection runs and pending finalizers are awaited.
                If ARLB.IndexOf(tmpGObj) Mod 2000 = 0 Then
                    System.GC.Collect()
                    System.GC.WaitForPendingFinalizers()
                End If

            Next
            Return tmpXMLDoc
        End Function

        ''' <summary>
        ''' True when any of the four root variants exists for the stored base name; an empty path
        ''' gives False.
        ''' </summary>
        Private Function DataFileExsists() As Boolean
            If pXMLPath = String.Empty Then Return False
            Dim tDirectory As String = Path.GetDirectoryName(pXMLPath)
            Dim tFilenameNoEx As String = GetFilenameWithoutExtension(pXMLPath)
            Dim Files2Verify() As String = {Path.Combine(tDirectory, tFilenameNoEx & DefaultExt), Path.Combine(tDirectory, tFilenameNoEx & DefaultExt & ZipExt), Path.Combine(tDirectory, tFilenameNoEx & BinExt), Path.Combine(tDirectory, tFilenameNoEx & BinExt & ZipExt)}
            For fi As Integer = 0 To Files2Verify.Length - 1
                If IO.File.Exists(Files2Verify(fi)) Then Return True
            Next
            Return False
        End Function
        ''' <summary>
        ''' Chooses the write formatter from pBinary alone; SerializeData sets the binder.
        ''' </summary>
        Private Function GetFormatter() As System.Runtime.Serialization.IFormatter
            Dim Formatter As Runtime.Serialization.IFormatter
            If pBinary Then
                Formatter = New BinaryFormatter
                CType(Formatter, BinaryFormatter).AssemblyFormat = Runtime.Serialization.Formatters.FormatterAssemblyStyle.Simple
            Else
                Formatter = New SoapFormatter
                CType(Formatter, SoapFormatter).AssemblyFormat = Runtime.Serialization.Formatters.FormatterAssemblyStyle.Simple
            End If
            Return Formatter
        End Function
        ''' <summary>
        ''' The extension comes from this document's pBinary and pCompress, even when graph is
        ''' another document; only the folder and base name are taken from FullFilename. Example:
        ''' dir\Plan__A.xml.gzip with pBinary set and pCompress clear is written as
        ''' dir\Plan__A.rkvv. FileMode.Create replaces an existing file.
        ''' </summary>
        Private Sub SerializeData(ByVal FullFilename As String, ByVal graph As Object, ByVal Formatter As System.Runtime.Serialization.IFormatter)
            Dim tExt As String = IIf(pBinary, BinExt, DefaultExt) & IIf(pCompress, ZipExt, "")
            Dim tDirectory As String = Path.GetDirectoryName(FullFilename)
            Dim tFilenameNoEx As String = GetFilenameWithoutExtension(FullFilename)
            Dim tFilename2Save2 As String = Path.Combine(tDirectory, tFilenameNoEx & tExt)

            Formatter.Binder = New SOAPBinder
            Using fileStream As New FileStream(tFilename2Save2, FileMode.Create)
                If pCompress Then
                    ' The Deflate stream is disposed before the file stream, so its final block is
                    ' written before the file closes.
                    Using Dest As New DeflateStream(fileStream, CompressionMode.Compress)
                        Formatter.Serialize(Dest, graph)
                    End Using 'End using dest
                Else
                    Formatter.Serialize(fileStream, graph)
                End If
            End Using 'End Using fileStream
        End Sub

        ''' <summary>
        ''' Strips extensions repeatedly until none remain, but stops at a name matching *.xml__*.
        ''' Example: Plan.xml.gzip gives Plan. Plan.xml__A.xml first becomes Plan.xml__A, which
        ''' matches the pattern, so that is returned.
        ''' </summary>
        Friend Shared Function GetFilenameWithoutExtension(ByVal Filename As String) As String
            GetFilenameWithoutExtension = System.IO.Path.GetFileNameWithoutExtension(Filename)
            Dim tFilenameWOEx As String = GetFilenameWithoutExtension
            While Not (tFilenameWOEx = System.IO.Path.GetFileNameWithoutExtension(tFilenameWOEx)) And Not (tFilenameWOEx Like "*.xml__*")
                tFilenameWOEx = System.IO.Path.GetFileNameWithoutExtension(tFilenameWOEx)
            End While
            Return tFilenameWOEx
        End Function

        ''' <summary>
        ''' Keeps one generation of backups: old .backup and .gzip.backup files are deleted, then
        ''' the compressed and plain files at this path are moved onto those names. Any IO error is
        ''' caught and reported only through the False result.
        ''' </summary>
        Private Shared Function CheckXMLFilesBackupAndDelete(ByVal Path As String) As Boolean
            Try
                If IO.File.Exists(Path & BackupExt) Then IO.File.Delete(Path & BackupExt)
                If IO.File.Exists(Path & ".gzip.backup") Then IO.File.Delete(Path & ".gzip.backup")

                If File.Exists(Path & ZipExt) Then File.Move(Path & ZipExt, Path & ".gzip.backup")
                If IO.File.Exists(Path) Then File.Move(Path, Path & BackupExt)
                Return True
            Catch ex As Exception
                Return False
            End Try
        End Function

        ''' <summary>
        ''' Rebuilds a path from the folder, the extension-free base name and the chosen extensions.
        ''' Example: dir\Plan.xml.gzip with Binary set and Compress clear gives dir\Plan.rkvv; with
        ''' both set it gives dir\Plan.rkvv.gzip. The string is returned typed as Object.
        ''' </summary>
        Public Function BuildFileName(ByVal RootFileName As String, ByVal Compress As Boolean, ByVal Binary As Boolean) As Object
            Dim tFileName As String = Path.Combine(Path.GetDirectoryName(RootFileName), GetFilenameWithoutExtension(RootFileName))

            tFileName &= IIf(Binary, BinExt, DefaultExt)
            tFileName &= IIf(Compress, ZipExt, "")
            Return tFileName
        End Function

        ''' <summary>
        ''' Builds a layer file path. All extensions are stripped from RootFileName, then __ plus
        ''' each ancestor found in Layers is prefixed to the layer name. Example: layer B, whose
        ''' parent A has no parent in Layers, gives __A____B, collapsed to __A__B, so dir\Plan.xml
        ''' yields dir\Plan__A__B.xml. Dots become commas, and a trailing __ is dropped before the
        ''' extensions are added.
        ''' </summary>
        Public Function BuildFileName(ByVal RootFileName As String, ByVal Layer As TORTERIOLayer, ByVal Layers As TORTERIOCollections.TORTERIOHashArrayList, ByVal Compress As Boolean, ByVal Binary As Boolean) As Object
            Dim tFileName As String = RootFileName
            Dim tExt As String = IO.Path.GetExtension(tFileName)
            Do
                If Not tExt = String.Empty Then
                    tFileName = tFileName.Replace(tExt, "")
                    tExt = IO.Path.GetExtension(tFileName)
                End If
            Loop Until tExt = String.Empty

            Dim tLayerPath As String = "__" & Layer.Name
            ' String.Concat turns a Nothing ParentLayerID into an empty key for the lookup.
            If Layers.ContainsKey(String.Concat(Layer.ParentLayerID, "")) Then
                Dim tParentLayer As TORTERIOLayer = CType(Layers(Layer.ParentLayerID), TORTERIOLayer)
                Do Until tParentLayer.Name = ""
                    tLayerPath = "__" & tParentLayer.Name & "__" & tLayerPath
                    If Not Layers.ContainsKey(String.Concat(tParentLayer.ParentLayerID, "")) Then Exit Do
                    tParentLayer = CType(Layers(tParentLayer.ParentLayerID), TORTERIOLayer)
                Loop
            End If
            tLayerPath = tLayerPath.Replace("____", "__").Replace(".", ",") 'ein Punkt im Layernamen würde als Dateiendung abgeschnitten
            If tLayerPath.EndsWith("__") Then
                tLayerPath = tLayerPath.Substring(0, tLayerPath.Length - 2)
            End If
            Return BuildFileName(tFileName & tLayerPath, Compress, Binary)
        End Function
        ''' <summary>
        ''' Returns the first file in the folder that matches the Like pattern, where # stands for
        ''' one digit, or an empty string when none matches.
        ''' </summary>
        Private Function GetFileNameByPattern(ByVal Filename As String) As String
            Dim FileList() As String = Directory.GetFiles(Path.GetDirectoryName(Filename))
            For Each tFile As String In FileList
                If tFile Like Filename Then Return tFile
            Next
            Return String.Empty
        End Function

        ''' <summary>
        ''' Renames each existing associated file without ~ in its name to .deleted, replacing an
        ''' older .deleted file. If a rename fails, the renames done so far are undone before the
        ''' exception is rethrown.
        ''' </summary>
        Private Sub MarkXMLsToDelete(ByVal Path As String, ByVal FileNameWE As String)
            Try
                Dim FilesToDelete As List(Of IO.FileInfo) = GetAssociatedFiles(Path, FileNameWE)

                For Each f As FileInfo In FilesToDelete
                    If f.Exists AndAlso Not f.Name.Contains("~") Then
                        If IO.File.Exists(f.FullName & DeletedExt) Then IO.File.Delete(f.FullName & DeletedExt)
                        IO.File.Move(f.FullName, f.FullName & DeletedExt)
                    End If
                Next
            Catch ex As Exception
                UnMarkXMLsToDelete(Path, FileNameWE)
                Throw ex
            End Try
        End Sub
        ''' <summary>
        ''' Reverses MarkXMLsToDelete: each .deleted file starting with the base name and without ~
        ''' is renamed back, replacing any file now at the original name.
        ''' </summary>
        Private Sub UnMarkXMLsToDelete(ByVal Path As String, ByVal FileNameWE As String)
            Try
                Dim tDir As New DirectoryInfo(Path)
                Dim Fi() As FileInfo = tDir.GetFiles(FileNameWE & "*" & DeletedExt)
                For Each tFile As FileInfo In Fi
                    If Not tFile.Name.Contains("~") Then
                        If File.Exists(tFile.FullName.Replace(DeletedExt, "")) Then File.Delete(tFile.FullName.Replace(DeletedExt, ""))
                        File.Move(tFile.FullName, tFile.FullName.Replace(DeletedExt, ""))
                    End If
                Next
            Catch ex As Exception
                Throw ex
            End Try
        End Sub

        ''' <summary>
        ''' Removes a drawing's .deleted files after a finished save; names containing ~ are left
        ''' alone.
        ''' </summary>
        Private Sub DeleteMarkedXMLs(ByVal Path As String, ByVal FileNameWE As String)
            Try 'Delete 
                Dim tDir As New DirectoryInfo(Path)
                Dim Fi() As FileInfo = tDir.GetFiles(FileNameWE & "*" & DeletedExt)
                For Each tFile As FileInfo In Fi
                    If Not tFile.Name.Contains("~") Then
                        File.Delete(tFile.FullName)
                    End If
                Next
            Catch ex As Exception
                Throw ex
            End Try
        End Sub
#Region "NOT_IMPLEMENTED - Themes dynamically"
        Public Sub AddTheme(ByVal Theme As TORTERIOTheme)

        End Sub

        Public Sub RemoveTheme(ByVal Theme As TORTERIOTheme)

        End Sub

        Public Sub RenameTheme(ByVal OldName As String, ByVal NewName As String)
            pThemes.Item(1) = New TORTERIOTheme
        End Sub
#End Region

#Region "Event Subs"

        ''' <summary>
        ''' Both forwarders set e.Doc to this document before raising, so handlers see the owning
        ''' document.
        ''' </summary>
        Friend Sub OnUpdateElementProperties(ByVal sender As Object, ByVal e As GraphNodeValuesEventArgs)
            e.Doc = Me
            RaiseEvent UpdateElementProperties(sender, e)
        End Sub

        Friend Sub OnApplyRightsOnNodeValues(ByVal sender As Object, ByVal e As GraphNodeValuesEventArgs)
            e.Doc = Me
            RaiseEvent ApplyRightsOnNodeValues(sender, e)
        End Sub

#End Region

#Region "Theme Syncronisation and Update"

        ''' <summary>
        ''' Re-syncs each graph node whose theme name exists in MainXMLDoc's themes against that
        ''' main theme. MainXMLDoc must be set, and each attached object must be a graph node or
        ''' Nothing.
        ''' </summary>
        Public Sub SyncNodes()
            If pGraphDoc IsNot Nothing Then
                For Each gobj As ISHGBase In pGraphDoc.GraphObjects
                    Dim tGrNode As TORTERIOGraphNode = CType(gobj.AttachedObjects, TORTERIOGraphNode)
                    If Not tGrNode Is Nothing AndAlso Not tGrNode.Theme Is Nothing AndAlso MainXMLDoc.Themes.ContainsKey(tGrNode.Theme.ThemeName) Then
                        Dim T As TORTERIOTheme = CType(MainXMLDoc.Themes.Item(tGrNode.Theme.ThemeName), TORTERIOTheme)
                        If Not T Is Nothing Then TORTERIOTheme.SyncTheme(tGrNode, T)
                    End If
                Next
            End If
        End Sub

        ''' <summary>
        ''' Merges one loaded document into the shared theme set and adjusts its objects. Themes
        ''' already in MainXMLDoc are synced field by field. New themes are added to MainXMLDoc, and
        ''' also to ParXMLDoc when that is a different document. With a parent, each object gets a
        ''' new GUID name, so names from different files cannot collide in the merged document.
        ''' </summary>
        Private Shared Sub ImportXMLDoc(ByVal XMLDoc2Import As XMLDoc, ByRef ParXMLDoc As XMLDoc)
            'Import Themes
            'Import GraphNode ReCreate DefValues with Themes
            If XMLDoc2Import.GraphDoc IsNot Nothing Then
                If pMainXMLDoc IsNot Nothing AndAlso XMLDoc2Import.Themes IsNot Nothing Then
                    If pMainXMLDoc.Themes Is Nothing Then pMainXMLDoc.Themes = New TORTERIOCollections.TORTERIOHashArrayList
                    For Each Theme As TORTERIOTheme In XMLDoc2Import.Themes
                        If Not pMainXMLDoc.Themes.Item(Theme.ThemeName) Is Nothing Then
                            '!!!Ein wichtiger Aspekt!!!
                            '===============================================
                            'Mit TargetRef.Item("KEY")
                            Dim MainTheme As TORTERIOTheme = CType(pMainXMLDoc.Themes.Item(Theme.GetKey), TORTERIOTheme)
                            SyncThemes(MainTheme, Theme)
                            pMainXMLDoc.Themes.Item(Theme.GetKey) = MainTheme
                            '===============================================
                        Else
                            pMainXMLDoc.Themes.Add(Theme, Theme.GetKey)
                            If Not ParXMLDoc Is Nothing AndAlso ParXMLDoc IsNot pMainXMLDoc Then
                                ParXMLDoc.Themes.Add(Theme, Theme.GetKey)
                            End If
                        End If
                    Next
                End If
                For Each tGObj As ISHGBase In XMLDoc2Import.GraphDoc.GraphObjects
                    If Not ParXMLDoc Is Nothing Then
                        'Objektname wird ersetzt (wegen gleicher Namen im neuen XML Doc)
                        tGObj.Name = System.Guid.NewGuid.ToString("N")
                    End If
                    ' A node with an imported theme is bound to the theme from MainXMLDoc, or from
                    ' the import's own themes when no main document exists. Each field row of its
                    ' theme then takes the imported value stored under the upper-cased field name,
                    ' e.g. field Room reads ImportedValues("ROOM"); a missing value becomes an
                    ' empty string.
                    Dim tGNode As TORTERIOGraphNode = TryCast(tGObj.AttachedObjects, TORTERIOGraphNode)
                    If Not tGNode Is Nothing AndAlso Not tGNode.ImportedTheme Is Nothing Then
                        Dim tMainTheme As TORTERIOTheme
                        If Not pMainXMLDoc Is Nothing Then
                            tMainTheme = CType(pMainXMLDoc.Themes.Item(tGNode.ImportedTheme), TORTERIOTheme)
                        Else
                            tMainTheme = CType(XMLDoc2Import.Themes.Item(tGNode.ImportedTheme), TORTERIOTheme)
                        End If
                        If Not tMainTheme Is Nothing Then
                            tGNode.ThemeStr = tMainTheme.ThemeName
                            For Each DRow As DataRow In tGNode.Theme.FieldTable.Rows
                                If Not tGNode.ImportedValues.Item(DRow(TORTERIOTheme.ThemeFieldCols.Name).ToString.ToUpper) Is Nothing Then
                                    DRow(TORTERIOTheme.ThemeFieldCols.Value) = tGNode.ImportedValues.Item(DRow(TORTERIOTheme.ThemeFieldCols.Name).ToString.ToUpper)
                                    tGNode.ThemeFieldValColl(DRow(TORTERIOTheme.ThemeFieldCols.Name)) = tGNode.ImportedValues.Item(DRow(TORTERIOTheme.ThemeFieldCols.Name).ToString.ToUpper)
                                Else
                                    tGNode.ThemeFieldValColl(DRow(TORTERIOTheme.ThemeFieldCols.Name)) = ""
                                End If
                            Next
                        End If
                    End If
                Next
            End If
            '====================== Import File RenameTo xml.imported
            If File.Exists(XMLDoc2Import.XMLPath) Then
                ' An earlier .imported copy is removed first, since File.Move fails when the
                ' target exists.
                If File.Exists(XMLDoc2Import.XMLPath & ".imported") Then IO.File.Delete(XMLDoc2Import.XMLPath & ".imported")
                File.Move(XMLDoc2Import.XMLPath, XMLDoc2Import.XMLPath & ".imported")
                If File.Exists(XMLDoc2Import.XMLPath & ".imported") AndAlso DeleteImported Then
                    IO.File.Delete(XMLDoc2Import.XMLPath & ".imported")
                End If
            End If
        End Sub

        ''' <summary>
        ''' Adds to MainTheme each field of NewTheme whose name it lacks, using ImportField, then
        ''' refreshes the main theme's table; existing fields keep their definitions.
        ''' </summary>
        Public Shared Sub SyncThemes(ByRef MainTheme As TORTERIOTheme, ByVal NewTheme As TORTERIOTheme)
            For Each Row As DataRow In NewTheme.FieldTable.Rows
                If MainTheme.GetField(CStr(Row(TORTERIOTheme.ThemeFieldCols.Name))) Is Nothing Then
                    Dim NRow As DataRow = MainTheme.FieldTable.NewRow
                    For Each col As DataColumn In Row.Table.Columns
                        NRow(col.ColumnName) = Row(col.ColumnName)
                    Next
                    MainTheme.ImportField(Row)
                End If
            Next
            MainTheme.UpdateThemeDataTable()
        End Sub

#End Region

#Region "Termine Funk."
        ''' <summary>
        ''' Collects the Termine items of graph nodes for a report scope: the current document, its
        ''' selection, or every drawing of the active project. In the project scope, each .dwf under
        ''' RootDWFPath maps to the .xml of the same name by replacing its last three characters.
        ''' Documents already loaded are reused; others are loaded with messages suppressed, and a
        ''' load that finds imports also saves.
        ''' </summary>
        Public Shared Function GetTermine(ByVal RObjects As XMLReport.ReportObjects) As ArrayList
            Dim TTermine As New ArrayList
            If RObjects = XMLReport.ReportObjects.CurrentXMLDoc Then
                For Each GrOb As ISHGBase In CurrentXMLDoc.GraphDoc.GraphObjects
                    If Not GrOb.AttachedObjects Is Nothing Then TermineFromGraphNode(CType(GrOb.AttachedObjects, TORTERIOGraphNode), TTermine)
                Next
            ElseIf RObjects = XMLReport.ReportObjects.Selected Then
                For Each GrOb As ISHGBase In CurrentXMLDoc.GraphDoc.SelectedObjects
                    If Not GrOb.AttachedObjects Is Nothing Then TermineFromGraphNode(CType(GrOb.AttachedObjects, TORTERIOGraphNode), TTermine)
                Next
            ElseIf RObjects = XMLReport.ReportObjects.AllObjects Then
                Dim SC As New Specialized.StringCollection
                XMLDataCollector.EnumFiles(XMLProject.ActiveProject.RootDWFPath, SC, "*.dwf;")
                For i As Integer = 0 To SC.Count - 1
                    Dim tFile As String = SC(i)
                    tFile = tFile.Substring(0, tFile.Length - 3) & "xml"
                    Dim tmpXMLDoc As XMLDoc
                    If tFile = MainXMLDoc.XMLPath Then
                        tmpXMLDoc = MainXMLDoc
                    ElseIf tFile = CurrentXMLDoc.XMLPath Then
                        tmpXMLDoc = CurrentXMLDoc
                    Else
                        tmpXMLDoc = LoadFromXML(tFile, , True)
                    End If
                    If tmpXMLDoc IsNot Nothing AndAlso Not tmpXMLDoc.GraphDoc Is Nothing AndAlso Not tmpXMLDoc.GraphDoc.GraphObjects Is Nothing Then
                        For Each GrOb As ISHGBase In CType(tmpXMLDoc.GraphDoc.GraphObjects, ArrayList)
                            If Not GrOb.AttachedObjects Is Nothing Then TermineFromGraphNode(CType(GrOb.AttachedObjects, TORTERIOGraphNode), TTermine)
                        Next
                    End If
                Next
            End If
            Return TTermine
        End Function
        ''' <summary>
        ''' Appends each file link's Termine items first, then the node's own. FileLinks is indexed
        ''' from 0, while both Termine collections are indexed from 1.
        ''' </summary>
        Public Shared Sub TermineFromGraphNode(ByVal GrNode As TORTERIOGraphNode, ByRef tTermine As ArrayList)
            If Not GrNode.FileLinks Is Nothing Then
                For i As Integer = 0 To GrNode.FileLinks.Count - 1
                    If Not GrNode.FileLinks.Item(i).termine Is Nothing Then
                        For Item As Integer = 1 To GrNode.FileLinks.Item(i).termine.count
                            tTermine.Add(GrNode.FileLinks.Item(i).Termine(Item))
                        Next
                    End If
                Next
            End If
            If Not GrNode.Termine Is Nothing Then
                For i As Integer = 1 To GrNode.Termine.Count
                    tTermine.Add(GrNode.Termine(i))
                Next
            End If
        End Sub
#End Region

#Region "Create or AEInfo"
        Public Property AEComment() As String Implements IObjectSyncInfo.AEComment
        Public Property AEComputer() As String Implements IObjectSyncInfo.AEComputer
        Public Property AEDateTime() As String Implements IObjectSyncInfo.AEDateTime

        ''' <summary>
        ''' Formats a yyyyMMddHHmmss stamp as yyyy.MM.dd HH:mm, dropping the seconds. A stamp
        ''' shorter than twelve characters, or Nothing, makes Substring throw, and an empty string
        ''' is returned.
        ''' </summary>
        <ComponentModel.Category("XML Dokument Eigenschaften"), ComponentModel.ReadOnly(True), ComponentModel.DisplayName("Letzte Änderung")> Public ReadOnly Property AEDateTimeFormatted() As String
            Get
                Try
                    Return _AEDateTime.Substring(0, 4) & "." & _AEDateTime.Substring(4, 2) & "." & _AEDateTime.Substring(6, 2) & " " & _AEDateTime.Substring(8, 2) & ":" & _AEDateTime.Substring(10, 2)
                Catch ex As Exception
                    Return ""
                End Try
            End Get
        End Property
        Public Property AEUser() As String Implements IObjectSyncInfo.AEUser
        Public Property CreateComputer() As String Implements IObjectSyncInfo.CreateComputer
        Public Property CreateDateTime() As String Implements IObjectSyncInfo.CreateDateTime
        <ComponentModel.Category("XML Dokument Eigenschaften"), ComponentModel.ReadOnly(True), ComponentModel.DisplayName("Erstellungsdatum")> Public ReadOnly Property CreateDateTimeFormatted() As String
            Get
                Try
                    If _CreateDateTime = String.Empty Then Return ""
                    Return _CreateDateTime.Substring(0, 4) & "." & _CreateDateTime.Substring(4, 2) & "." & _CreateDateTime.Substring(6, 2) & " " & _CreateDateTime.Substring(8, 2) & ":" & _CreateDateTime.Substring(10, 2)
                Catch ex As Exception
                    Return ""
                End Try
            End Get
        End Property
        Public Property CreateUser() As String Implements IObjectSyncInfo.CreateUser
        ''' <summary>
        ''' While this is set, SetAEInfo leaves the modification stamp unchanged; SuspendAE and
        ''' ResumeAE switch it.
        ''' </summary>
        Private _AESuspended As Boolean = False

        ''' <summary>
        ''' Stamps the current local time as yyyyMMddHHmmss, together with the user and computer
        ''' names, unless suspended.
        ''' </summary>
        Public Sub SetAEInfo() Implements IObjectSyncInfo.SetAEInfo
            If Not _AESuspended Then
                _AEDateTime = Format(Now, "yyyyMMddHHmmss")
                _AEUser = My.User.Name
                _AEComputer = My.Computer.Name
            End If
        End Sub
        ''' <summary>
        ''' Stamps the creation info and then the modification info; suspension can still block the
        ''' latter.
        ''' </summary>
        Public Sub SetCreateInfo() Implements IObjectSyncInfo.SetCreateInfo
            _CreateDateTime = Format(Now, "yyyyMMddHHmmss")
            _CreateUser = My.User.Name
            _CreateComputer = My.Computer.Name
            SetAEInfo()
        End Sub
        Public Sub SetAEComment(ByVal Comment As String) Implements IObjectSyncInfo.SetAEComment
            _AEComment = Comment
        End Sub
        Public Sub ResumeAE() Implements IObjectSyncInfo.ResumeAE
            _AESuspended = False
        End Sub
        Public Sub SuspendAE() Implements IObjectSyncInfo.SuspendAE
            _AESuspended = True
        End Sub
#End Region

#Region "Serialisation Regions"
#Region "De/Serialize info"
#Region "  Members for Serialisation"

        ''' <summary>
        ''' Semicolon-separated field names written by GetObjectData, such as "pName;pDesc;". The
        ''' deserializing constructor reads back exactly these fields.
        ''' </summary>
        Private pSerializedMembers As String = ""

#End Region

        ''' <summary>
        ''' Restores fields by reflection. bError ends up True only when a non-empty
        ''' pSerializedMembers entry is found; then exactly the listed fields are read, and names
        ''' that are no longer fields are skipped. Without that entry, each field not marked
        ''' NonSerialized is tried, and any that fails is ignored. Field initializers still run in
        ''' this constructor, so fields not read keep their declared starting values.
        ''' </summary>
        Sub New(ByVal info As SerializationInfo, ByVal context As StreamingContext)
            Dim type As Type = Me.GetType()
            Dim mi As Reflection.FieldInfo() = type.GetFields(Reflection.BindingFlags.Instance Or Reflection.BindingFlags.NonPublic Or Reflection.BindingFlags.Public)

            Dim bError As Boolean = True
            Dim sMembers As String = ""
            Try
                sMembers = info.GetString("pSerializedMembers")
                If sMembers Is Nothing OrElse sMembers.Length = 0 Then
                    bError = False
                End If
            Catch ex As Exception
                bError = False
            End Try


            If bError Then
                If sMembers.EndsWith(";") Then
                    sMembers = sMembers.Substring(0, sMembers.Length - 1)
                End If
                Dim sMembersArr As String() = sMembers.Split(New Char() {";"c})
                For Each tmpFieldName As String In sMembersArr
                    Dim fi As Reflection.FieldInfo = type.GetField(tmpFieldName, Reflection.BindingFlags.Instance Or Reflection.BindingFlags.NonPublic Or Reflection.BindingFlags.Public)
                    If Not fi Is Nothing Then
                        Dim tmpObj As Object = info.GetValue(tmpFieldName, fi.FieldType)
                        fi.SetValue(Me, tmpObj)
                    End If
                Next
            Else
                For i As Integer = 0 To mi.Length - 1
                    Try
                        If Not mi(i).IsNotSerialized AndAlso Not mi(i).Name.Contains("$STATIC$") Then
                            Dim tmpObj As Object = info.GetValue(mi(i).Name, mi(i).FieldType)
                            mi(i).SetValue(Me, tmpObj)
                        End If
                    Catch ex As Exception

                    End Try
                Next
            End If
        End Sub

        ''' <summary>
        ''' Writes each instance field not marked NonSerialized, including auto-property backing
        ''' fields such as _AEUser. Event backing fields (the event name plus Event), pThemes while
        ''' DontSaveThemes is set, and the list itself are left out, and the list is added last.
        ''' Example: during Save's layer pass pThemes is omitted, so those files load with pThemes
        ''' as Nothing.
        ''' </summary>
        Public Sub GetObjectData(ByVal info As SerializationInfo, ByVal context As StreamingContext) Implements ISerializable.GetObjectData
            Dim type As Type = Me.GetType()
            Dim mi As Reflection.FieldInfo() = type.GetFields(Reflection.BindingFlags.Instance Or Reflection.BindingFlags.NonPublic Or Reflection.BindingFlags.Public)

            pSerializedMembers = ""
            For i As Integer = 0 To mi.Length - 1
                If Not mi(i).IsNotSerialized AndAlso Not mi(i).Name.Contains("$STATIC$") AndAlso mi(i).Name <> "UpdateElementPropertiesEvent" AndAlso mi(i).Name <> "ApplyRightsOnNodeValuesEvent" Then
                    If mi(i).Name <> "pThemes" OrElse (mi(i).Name = "pThemes" AndAlso pDontSaveThemes = False) Then
                        If mi(i).Name <> "pSerializedMembers" Then
                            Dim fieldValue As Object = mi(i).GetValue(Me)
                            info.AddValue(mi(i).Name, fieldValue)
                            pSerializedMembers &= mi(i).Name & ";"
                        End If
                    End If
                End If
            Next
            info.AddValue("pSerializedMembers", pSerializedMembers)

        End Sub

        ''' <summary>
        ''' Carries one file read for a worker: the path, the target document, and the event to
        ''' signal when the read is done.
        ''' </summary>
        Private Class DeserializeFileMPContainer
            Private m_FullFile As String
            Private m_Doc As XMLDoc
            Private m_Handle As System.Threading.ManualResetEvent
            Private m_Success As Boolean = False

            Public ReadOnly Property Doc() As XMLDoc
                Get
                    Return m_Doc
                End Get
            End Property
            Public ReadOnly Property FullFile() As String
                Get
                    Return m_FullFile
                End Get
            End Property

            Public ReadOnly Property Success() As Boolean
                Get
                    Return m_Success
                End Get
            End Property

            Public Sub New(ByVal FullFile As String, ByVal Doc As XMLDoc, ByVal Handle As System.Threading.ManualResetEvent)
                m_FullFile = FullFile
                m_Doc = Doc
                m_Handle = Handle
            End Sub

            ''' <summary>
            ''' DeserialzeFile writes the loaded document into m_Doc through the ByRef field, then
            ''' the handle is set so a waiter can read Success and Doc.
            ''' </summary>
            Public Sub DoJob()
                m_Success = DeserialzeFile(m_FullFile, m_Doc)
                m_Handle.Set()
            End Sub
        End Class

        Public Sub OnDeserialization(ByVal sender As Object) Implements IDeserializationCallback.OnDeserialization

        End Sub
#End Region
#End Region
    End Class
End Namespace
