' Stand-in for the maker's 2D CAD engine (TORTERIO.TORTERIO2DEngine: layers, graph objects, documents),
' with only the members the library calls. It draws nothing; it keeps the drawing data and serializes it
' the way XMLDoc.Save and XMLDoc.LoadFromXML use it: the root file holds the layers without the graph
' objects (ISHGDocument.DontSaveGObj), each layer file holds one layer without its manager
' (ISHGDocument.DontSaveInnerLayermanager, Layer2Save) and that layer's objects without their
' document (ISHGBase.DotSaveGDoc False); InitAfterDeserialize links them up again.
Imports System.Drawing
Imports System.Reflection
Imports System.Runtime.Serialization
Imports TORTERIO.TORTERIOCollections
Imports TORTERIO.TORTERIOGeometrics
Imports TORTERIO.TORTERIO2DEngine.TORTERIOLayers
Imports TORTERIO.TORTERIO2DEngine.TORTERIOGraphObjects
Imports TORTERIO.TORTERIO2DEngine.TORTERIODocuments

Namespace TORTERIO.TORTERIO2DEngine

    ''' <summary>
    ''' Field-wise custom serialization of the engine classes: every instance field of the class chain
    ''' except NonSerialized fields, delegates (event handlers) and the names given in skip.
    ''' Reading only stores the values: linked objects may not be complete yet while a stream is read.
    ''' </summary>
    Friend Module FieldSerializer
        Private Const Flags As BindingFlags = BindingFlags.Instance Or BindingFlags.Public Or BindingFlags.NonPublic Or BindingFlags.DeclaredOnly

        Friend Sub Write(ByVal obj As Object, ByVal info As SerializationInfo, ByVal ParamArray skip() As String)
            Dim t As Type = obj.GetType
            Do Until t Is GetType(Object)
                For Each fi As FieldInfo In t.GetFields(Flags)
                    If Not fi.IsNotSerialized AndAlso Not GetType([Delegate]).IsAssignableFrom(fi.FieldType) AndAlso Array.IndexOf(skip, fi.Name) < 0 Then
                        Dim v As Object = fi.GetValue(obj)
                        ' Enums go by name: Mono's SoapFormatter reads a boxed enum back as its default value.
                        If TypeOf v Is [Enum] Then v = v.ToString
                        info.AddValue(fi.Name, v)
                    End If
                Next
                t = t.BaseType
            Loop
        End Sub

        Friend Sub Read(ByVal obj As Object, ByVal info As SerializationInfo)
            For Each e As SerializationEntry In info
                Dim t As Type = obj.GetType
                Do Until t Is GetType(Object)
                    Dim fi As FieldInfo = t.GetField(e.Name, Flags)
                    If fi IsNot Nothing Then
                        If fi.FieldType.IsEnum Then
                            fi.SetValue(obj, [Enum].Parse(fi.FieldType, CStr(e.Value)))
                        Else
                            fi.SetValue(obj, info.GetValue(e.Name, fi.FieldType))
                        End If
                        Exit Do
                    End If
                    t = t.BaseType
                Loop
            Next
        End Sub
    End Module

End Namespace

Namespace TORTERIO.TORTERIO2DEngine.TORTERIOLayers

    Public Enum LayerImportActionEnum
        NotSpecified
        Overwrite
    End Enum

    ''' <summary>
    ''' A layer, known to its manager by name. The parent is held by name (ParentLayerID), so a layer
    ''' written on its own carries no other layer.
    ''' </summary>
    <Serializable()> _
    Public Class TORTERIOLayer
        Implements ISerializable

        Private pParentLayerID As String

        Public Property Name As String
        Public Property RefImages As ArrayList
        Public Property ImportAction As LayerImportActionEnum = LayerImportActionEnum.NotSpecified
        Public Property LayerManager As TORTERIOLayerManager

        ''' <summary>Builds a layer that is not yet in the manager (AddLayer adds one).</summary>
        Public Sub New(ByVal name As String, ByVal parentLayerID As String, ByVal layerManager As TORTERIOLayerManager)
            Me.Name = name
            pParentLayerID = parentLayerID
            Me.LayerManager = layerManager
        End Sub

        Public ReadOnly Property ParentLayerID As String
            Get
                Return pParentLayerID
            End Get
        End Property

        Public ReadOnly Property ParentLayer As TORTERIOLayer
            Get
                If LayerManager Is Nothing OrElse String.IsNullOrEmpty(pParentLayerID) Then Return Nothing
                Return LayerManager.GetLayer(pParentLayerID)
            End Get
        End Property

        ''' <summary>The names of the parents from the top down, joined with "__" ("" for a top layer).</summary>
        Public ReadOnly Property ParentLayersStr As String
            Get
                Dim s As String = ""
                Dim l As TORTERIOLayer = Me
                Do While l IsNot Nothing AndAlso Not String.IsNullOrEmpty(l.ParentLayerID)
                    s = l.ParentLayerID & If(s = "", "", "__" & s)
                    l = l.ParentLayer
                Loop
                Return s
            End Get
        End Property

        ''' <summary>The names of the layers directly below this one.</summary>
        Public ReadOnly Property SubLayers As List(Of String)
            Get
                Dim names As New List(Of String)
                If LayerManager IsNot Nothing Then
                    For Each l As TORTERIOLayer In LayerManager.AllLayers
                        If l.ParentLayerID = Name AndAlso Not String.IsNullOrEmpty(l.ParentLayerID) Then names.Add(l.Name)
                    Next
                End If
                Return names
            End Get
        End Property

        Public Property Color As Color = Color.Black
        Public Property Alpha As Integer = 255
        Public Property Frozen As Boolean
        Public Property PrintAble As Boolean = True
        Public Property SystemLayer As Boolean
        Public Property InheritFromParent As Boolean = True
        Public Property Locked As Boolean
        Public Property DrawOrder As Integer
        Public Property OutLineFullAlpha As Boolean

        ''' <summary>The library brackets its setting changes with these; the stand-in keeps no change time.</summary>
        Public Sub SuspendAE()
        End Sub
        Public Sub ResumeAE()
        End Sub

        ''' <summary>Copies the settings (not name, parent, manager or import action). A missing layer copies nothing.</summary>
        Public Shared Sub CopyLayerSetting(ByVal source As TORTERIOLayer, ByVal target As TORTERIOLayer)
            If source Is Nothing OrElse target Is Nothing Then Exit Sub
            target.Color = source.Color
            target.Alpha = source.Alpha
            target.Frozen = source.Frozen
            target.PrintAble = source.PrintAble
            target.SystemLayer = source.SystemLayer
            target.InheritFromParent = source.InheritFromParent
            target.Locked = source.Locked
            target.DrawOrder = source.DrawOrder
            target.OutLineFullAlpha = source.OutLineFullAlpha
            target.RefImages = source.RefImages
        End Sub

        Protected Sub New(ByVal info As SerializationInfo, ByVal context As StreamingContext)
            FieldSerializer.Read(Me, info)
        End Sub

        ''' <summary>With ISHGDocument.DontSaveInnerLayermanager the manager is left out.</summary>
        Public Sub GetObjectData(ByVal info As SerializationInfo, ByVal context As StreamingContext) Implements ISerializable.GetObjectData
            FieldSerializer.Write(Me, info, If(ISHGDocument.DontSaveInnerLayermanager, "_LayerManager", ""))
        End Sub
    End Class

    ''' <summary>
    ''' The layers of a document, keyed by name. Layers (for the host's loops) is the same list as AllLayers.
    ''' While a layer file is written (ISHGDocument.DontSaveInnerLayermanager with Layer2Save) only the
    ''' layer named by Layer2Save is written.
    ''' </summary>
    <Serializable()> _
    Public Class TORTERIOLayerManager
        Implements ISerializable

        Private pAllLayers As New TORTERIOHashArrayList

        Public Sub New()
        End Sub

        Public ReadOnly Property AllLayers As TORTERIOHashArrayList
            Get
                Return pAllLayers
            End Get
        End Property

        Public ReadOnly Property Layers As TORTERIOHashArrayList
            Get
                Return pAllLayers
            End Get
        End Property

        ''' <summary>Nothing when the name is taken or the named parent is not there.</summary>
        Public Function AddLayer(ByVal name As String, Optional ByVal parentLayerName As String = Nothing) As TORTERIOLayer
            If pAllLayers.ContainsKey(name) Then Return Nothing
            If Not String.IsNullOrEmpty(parentLayerName) AndAlso Not pAllLayers.ContainsKey(parentLayerName) Then Return Nothing
            Dim l As New TORTERIOLayer(name, parentLayerName, Me)
            pAllLayers.Add(l, name)
            Return l
        End Function

        Public Function GetLayer(ByVal name As String) As TORTERIOLayer
            Return CType(pAllLayers(name), TORTERIOLayer)
        End Function

        ''' <summary>Removes the layer with all layers below it.</summary>
        Public Sub RemoveLayer(ByVal name As String)
            Dim l As TORTERIOLayer = GetLayer(name)
            If l Is Nothing Then Exit Sub
            For Each s As String In l.SubLayers
                RemoveLayer(s)
            Next
            pAllLayers.Remove(name)
        End Sub

        Protected Sub New(ByVal info As SerializationInfo, ByVal context As StreamingContext)
            FieldSerializer.Read(Me, info)
        End Sub

        Public Sub GetObjectData(ByVal info As SerializationInfo, ByVal context As StreamingContext) Implements ISerializable.GetObjectData
            FieldSerializer.Write(Me, info, "pAllLayers")
            Dim layers As TORTERIOHashArrayList = pAllLayers
            If ISHGDocument.DontSaveInnerLayermanager AndAlso Not String.IsNullOrEmpty(ISHGDocument.Layer2Save) Then
                layers = New TORTERIOHashArrayList
                If pAllLayers.ContainsKey(ISHGDocument.Layer2Save) Then layers.Add(GetLayer(ISHGDocument.Layer2Save), ISHGDocument.Layer2Save)
            End If
            info.AddValue("pAllLayers", layers)
        End Sub
    End Class

End Namespace

Namespace TORTERIO.TORTERIO2DEngine.TORTERIOGraphObjects

    ''' <summary>
    ''' A graph object of a document, keyed by Name. The document is written with it only when
    ''' DotSaveGDoc is set; the parent object is written by name and found again through the document.
    ''' </summary>
    <Serializable()> _
    Public Class ISHGBase
        Implements ISerializable, IDisposable

        Private Shared pSerializedGObjs As New ArrayList
        <NonSerialized()> Private pParent As ISHGBase
        Private pParentName As String
        <NonSerialized()> Private pSelected As Boolean

        Public Property Name As String
        Public Property LayerName As String = ""
        Public Property X As Double
        Public Property Y As Double
        Public Property AttachedObjects As Object
        Public Property IsReadonly As Boolean
        Public Property Document As ISHGDocument

        ''' <summary>The objects written since the last Clear.</summary>
        Public Shared ReadOnly Property SerializedGObjs As ArrayList
            Get
                Return pSerializedGObjs
            End Get
        End Property

        Public Shared Property DotSaveGDoc As Boolean

        Public Sub New()
        End Sub

        Public Property Selected As Boolean
            Get
                Return pSelected
            End Get
            Set(ByVal value As Boolean)
                pSelected = value
            End Set
        End Property

        ''' <summary>The object this one belongs to (a thematic shape's base object).</summary>
        Public Property Parent As Object
            Get
                If pParent Is Nothing AndAlso pParentName IsNot Nothing AndAlso Document IsNot Nothing Then
                    pParent = CType(Document.GraphObjects(pParentName), ISHGBase)
                End If
                Return pParent
            End Get
            Set(ByVal value As Object)
                pParent = CType(value, ISHGBase)
                pParentName = If(pParent Is Nothing, Nothing, pParent.Name)
            End Set
        End Property

        ''' <summary>Drops the links found through the document, so they are found again in a new one.</summary>
        Public Sub ResetCache()
            pParent = Nothing
        End Sub

        Public Shared Narrowing Operator CType(ByVal g As ISHGBase) As TORTERIOPoint
            Return New TORTERIOPoint(g.X, g.Y)
        End Operator

        Public Sub Dispose() Implements IDisposable.Dispose
            Document = Nothing
            pParent = Nothing
        End Sub

        Protected Sub New(ByVal info As SerializationInfo, ByVal context As StreamingContext)
            FieldSerializer.Read(Me, info)
        End Sub

        Public Sub GetObjectData(ByVal info As SerializationInfo, ByVal context As StreamingContext) Implements ISerializable.GetObjectData
            pSerializedGObjs.Add(Me)
            FieldSerializer.Write(Me, info, If(DotSaveGDoc, "", "_Document"))
        End Sub
    End Class

    <Serializable()> _
    Public Class ISHGPolyLine
        Inherits ISHGBase

        Private pPoints As TORTERIOPoint()

        Public Property Filled As Boolean
        Public Property Closed As Boolean

        ''' <summary>The position is the first point.</summary>
        Public Sub New(ByVal name As String, ByVal points As TORTERIOPoint())
            Me.Name = name
            pPoints = Array.ConvertAll(points, Function(p) New TORTERIOPoint(p.X, p.Y))
            If pPoints.Length > 0 Then
                X = pPoints(0).X
                Y = pPoints(0).Y
            End If
        End Sub

        Public ReadOnly Property Points As TORTERIOPoint()
            Get
                Return pPoints
            End Get
        End Property

        ''' <summary>The objects of the document whose parent is this polyline.</summary>
        Public Function GetChilds() As List(Of ISHGBase)
            Dim childs As New List(Of ISHGBase)
            If Document IsNot Nothing Then
                For Each g As ISHGBase In Document.GraphObjects
                    If g.Parent Is Me Then childs.Add(g)
                Next
            End If
            Return childs
        End Function

        Protected Sub New(ByVal info As SerializationInfo, ByVal context As StreamingContext)
            MyBase.New(info, context)
        End Sub
    End Class

    ''' <summary>A point object; ISHGDocument.AddText places texts as points carrying a Text.</summary>
    <Serializable()> _
    Public Class ISHGPoint
        Inherits ISHGBase

        Public Property Text As String

        Public Sub New(ByVal name As String, ByVal position As TORTERIOPoint, ByVal text As String)
            Me.Name = name
            X = position.X
            Y = position.Y
            Me.Text = text
        End Sub

        Protected Sub New(ByVal info As SerializationInfo, ByVal context As StreamingContext)
            MyBase.New(info, context)
        End Sub
    End Class

End Namespace

Namespace TORTERIO.TORTERIO2DEngine.TORTERIODocuments

    ''' <summary>
    ''' A drawing: graph objects keyed by name and a layer manager.
    ''' </summary>
    <Serializable()> _
    Public Class ISHGDocument
        Implements ISerializable

        Private pGraphObjects As New TORTERIOHashArrayList
        Private pLayerManager As New TORTERIOLayerManager

        ''' <summary>The document is written without its graph objects.</summary>
        Public Shared Property DontSaveGObj As Boolean
        ''' <summary>Layers are written without their manager; with Layer2Save only that layer and its objects are written.</summary>
        Public Shared Property DontSaveInnerLayermanager As Boolean
        Public Shared Property Layer2Save As String = ""

        Public Sub New()
        End Sub

        Public ReadOnly Property GraphObjects As TORTERIOHashArrayList
            Get
                Return pGraphObjects
            End Get
        End Property

        Public ReadOnly Property LayerManager As TORTERIOLayerManager
            Get
                Return pLayerManager
            End Get
        End Property

        Public ReadOnly Property SelectedObjects As ArrayList
            Get
                Dim sel As New ArrayList
                For Each g As ISHGBase In pGraphObjects
                    If g.Selected Then sel.Add(g)
                Next
                Return sel
            End Get
        End Property

        ''' <summary>Set by the library around changes hosts need not redraw; the stand-in draws nothing.</summary>
        <NonSerialized()> Public DropNotifySubscribers As Boolean

        ''' <summary>Adds a polyline with a copy of the points; Nothing when the name is taken.</summary>
        Public Function AddPolyLine(ByVal name As String, ByVal points As TORTERIOPoint()) As ISHGPolyLine
            Return CType(AddGraphObject(New ISHGPolyLine(name, points)), ISHGPolyLine)
        End Function

        ''' <summary>Places a text; a text already under the name is moved and gets the new text.</summary>
        Public Function AddText(ByVal name As String, ByVal position As TORTERIOPoint, ByVal text As String) As ISHGPoint
            Dim t As ISHGPoint = TryCast(pGraphObjects(name), ISHGPoint)
            If t Is Nothing Then Return CType(AddGraphObject(New ISHGPoint(name, position, text)), ISHGPoint)
            t.X = position.X
            t.Y = position.Y
            t.Text = text
            Return t
        End Function

        Private Function AddGraphObject(ByVal g As ISHGBase) As ISHGBase
            If pGraphObjects.ContainsKey(g.Name) Then Return Nothing
            g.Document = Me
            pGraphObjects.Add(g, g.Name)
            Return g
        End Function

        Public Sub RemoveGraphObject(ByVal name As String)
            Dim g As ISHGBase = CType(pGraphObjects(name), ISHGBase)
            If g Is Nothing Then Exit Sub
            pGraphObjects.Remove(name)
            g.Dispose()
        End Sub

        ''' <summary>The library asks hosts to redraw the area; the stand-in draws nothing.</summary>
        Public Sub NotifySubscribers(ByVal area As RectangleF, ByVal obj As Object)
        End Sub

        ''' <summary>Links every object to this document and every layer to this manager again.</summary>
        Public Sub InitAfterDeserialize()
            For Each g As ISHGBase In pGraphObjects
                g.Document = Me
                g.ResetCache()
            Next
            For Each l As TORTERIOLayer In pLayerManager.AllLayers
                l.LayerManager = pLayerManager
            Next
        End Sub

        ''' <summary>Table T_GELEMENTS (one row per object) and T_LAYERS (one row per layer), each with the LinkID.</summary>
        Public Function ItemsAsDataSet(ByVal rootLinkID As Integer) As DataTable()
            Dim objs As New DataTable("T_GELEMENTS")
            objs.Columns.Add("GID")
            objs.Columns.Add("LinkID", GetType(Integer))
            objs.Columns.Add("Type")
            objs.Columns.Add("LayerName")
            For Each g As ISHGBase In pGraphObjects
                objs.Rows.Add(g.Name, rootLinkID, g.GetType.Name, g.LayerName)
            Next
            Dim layers As New DataTable("T_LAYERS")
            layers.Columns.Add("Name")
            layers.Columns.Add("LinkID", GetType(Integer))
            layers.Columns.Add("ParentLayer")
            For Each l As TORTERIOLayer In pLayerManager.AllLayers
                layers.Rows.Add(l.Name, rootLinkID, l.ParentLayerID)
            Next
            Return New DataTable() {objs, layers}
        End Function

        Protected Sub New(ByVal info As SerializationInfo, ByVal context As StreamingContext)
            FieldSerializer.Read(Me, info)
        End Sub

        Public Sub GetObjectData(ByVal info As SerializationInfo, ByVal context As StreamingContext) Implements ISerializable.GetObjectData
            FieldSerializer.Write(Me, info, "pGraphObjects")
            If DontSaveGObj Then Exit Sub
            Dim objs As TORTERIOHashArrayList = pGraphObjects
            If DontSaveInnerLayermanager AndAlso Not String.IsNullOrEmpty(Layer2Save) Then
                objs = New TORTERIOHashArrayList
                For Each g As ISHGBase In pGraphObjects
                    If g.LayerName = Layer2Save Then objs.Add(g, g.Name)
                Next
            End If
            info.AddValue("pGraphObjects", objs)
        End Sub
    End Class

End Namespace
