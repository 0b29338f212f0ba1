Imports System.Runtime.Serialization
Imports TORTERIO.TORTERIOGeometrics

''' <summary>
''' Viewport class which is stored in the xml-Layout only
''' </summary>
''' <remarks></remarks>
<Serializable()> Public Class TORTERIOAcadViewport

    ''' <summary>
    ''' The model corners give the drawing area shown, and the paper corners give the box on the
    ''' sheet. All four feed the scale factors and transforms below.
    ''' </summary>
    Private pModelLL As TORTERIOAcadVPPoint  'Statische Größe der Viewportbox
    Private pModelUR As TORTERIOAcadVPPoint
    Private pPaperLL As TORTERIOAcadVPPoint  'Dynamische Größe der Viewportbox
    Private pPaperUR As TORTERIOAcadVPPoint
    Private pRotation As Double         'Drehwinkel 
    Private pName As String             'Name des Views

    ''' <summary>
    ''' The corners stay Nothing until they are set. Until then the scaling properties and
    ''' TransformPaperModel throw, and TransformModelPaper returns Nothing.
    ''' </summary>
    Public Sub New()

    End Sub

    ''' <summary>
    ''' The viewport keeps the passed point objects by reference and does not copy them, so
    ''' changing a passed point later moves this viewport. ViewPName is not set here.
    ''' </summary>
    Public Sub New(ByVal ModLL As TORTERIOAcadVPPoint, ByVal ModUR As TORTERIOAcadVPPoint, ByVal PapLL As TORTERIOAcadVPPoint, ByVal PapUR As TORTERIOAcadVPPoint, Optional ByVal tRotation As Double = 0)
        pModelLL = ModLL
        pModelUR = ModUR
        pPaperLL = PapLL
        pPaperUR = PapUR
        pRotation = tRotation
    End Sub

    ''' <summary>
    ''' Der Name des Viewports
    ''' </summary>
    ''' <value></value>
    ''' <returns></returns>
    ''' <remarks></remarks>
    Public Property ViewPName() As String
        Get
            Return pName
        End Get
        Set(ByVal Value As String)
            pName = Value
        End Set
    End Property

    ''' <summary>
    ''' Die linken untere Ecke in Koordinaten des Modells
    ''' </summary>
    ''' <value></value>
    ''' <returns></returns>
    ''' <remarks></remarks>
    Public Property ModelLL() As TORTERIOAcadVPPoint
        Get
            Return pModelLL
        End Get
        Set(ByVal Value As TORTERIOAcadVPPoint)
            pModelLL = Value
        End Set
    End Property

    ''' <summary>
    ''' Die rechte obere Ecke in Koordinaten des Modells
    ''' </summary>
    ''' <value></value>
    ''' <returns></returns>
    ''' <remarks></remarks>
    Public Property ModelUR() As TORTERIOAcadVPPoint
        Get
            Return pModelUR
        End Get
        Set(ByVal Value As TORTERIOAcadVPPoint)
            pModelUR = Value
        End Set
    End Property

    ''' <summary>
    ''' Die untere linke Ecke in Koordinaten des Papiers
    ''' </summary>
    ''' <value></value>
    ''' <returns></returns>
    ''' <remarks></remarks>
    Public Property PaperLL() As TORTERIOAcadVPPoint
        Get
            Return pPaperLL
        End Get
        Set(ByVal Value As TORTERIOAcadVPPoint)
            pPaperLL = Value
        End Set
    End Property

    ''' <summary>
    ''' Die obere rechte Ecke der Viewportbox in Koordinanten des Papiers
    ''' </summary>
    ''' <value></value>
    ''' <returns></returns>
    ''' <remarks></remarks>
    Public Property PaperUR() As TORTERIOAcadVPPoint
        Get
            Return pPaperUR
        End Get
        Set(ByVal Value As TORTERIOAcadVPPoint)
            pPaperUR = Value
        End Set
    End Property

    ''' <summary>
    ''' Der Drehwinkel der Box beim Zurückdrehen
    ''' </summary>
    ''' <value></value>
    ''' <returns></returns>
    ''' <remarks></remarks>
    Public Property Rotation() As Double
        Get
            Return pRotation
        End Get
        Set(ByVal Value As Double)
            pRotation = Value
        End Set
    End Property

    ''' <summary>
    ''' Errechnet den Skalenfaktor wenn die Ansicht nicht gedreht werden soll
    ''' </summary>
    ''' <value></value>
    ''' <returns></returns>
    ''' <remarks></remarks>
    Public ReadOnly Property Scaling() As Double
        Get
            ' This is the same ratio as ScalingX: paper width over model width. Double
            ' division never throws, so equal model x values on both corners give Infinity or
            ' NaN.
            Return (pPaperUR.x - pPaperLL.x) / (pModelUR.x - pModelLL.x)
        End Get
    End Property

    ''' <summary>
    ''' Errechnet den Skalenfaktor in X-Richtung wenn die Ansicht gedeht werden soll
    ''' </summary>
    ''' <value></value>
    ''' <returns></returns>
    ''' <remarks></remarks>
    Public ReadOnly Property ScalingX() As Double
        Get
            ' For example, paper x from 0 to 100 and model x from 2000 to 3000 give 100 / 1000
            ' = 0.1. If the model UR lies left of LL, the factor is negative and the axis is
            ' mirrored.
            Return (pPaperUR.x - pPaperLL.x) / (pModelUR.x - pModelLL.x)
        End Get
    End Property

    ''' <summary>
    ''' Errechnet den Skalenfaktor in Y-Richtung wenn die Ansicht gedreht werden soll
    ''' </summary>
    ''' <value></value>
    ''' <returns></returns>
    ''' <remarks></remarks>
    Public ReadOnly Property ScalingY() As Double
        Get
            ' This uses heights only, so the X and Y factors differ when the box aspect does
            ' not match the model area.
            Return (pPaperUR.y - pPaperLL.y) / (pModelUR.y - pModelLL.y)
        End Get
    End Property

    ''' <summary>
    ''' Mittelpunkt des Viewports, muss auf null Punkt im Modell rotiert werden
    ''' </summary>
    ''' <value></value>
    ''' <returns></returns>
    ''' <remarks></remarks>
    Public ReadOnly Property RotationNullPoint() As TORTERIOAcadVPPoint
        Get
            ' This is the centre of the model area. Model LL (0, 0) and UR (10, 20) give (5,
            ' 10).
            Return New TORTERIOAcadVPPoint(pModelLL.x + (pModelUR.x - pModelLL.x) / 2, pModelLL.y + (pModelUR.y - pModelLL.y) / 2)
        End Get
    End Property

    ''' <summary>
    ''' Mittelpunkt der Viewportbox, muss auf null Punkt der Breite/Höhe gedreht werden
    ''' </summary>
    ''' <value></value>
    ''' <returns></returns>
    ''' <remarks></remarks>
    Public ReadOnly Property RotationNullPointPaper() As TORTERIOPoint
        Get
            ' The same midpoint rule is applied to the paper box, but the result is a
            ' TORTERIOPoint rather than a TORTERIOAcadVPPoint.
            Return New TORTERIOPoint(pPaperLL.x + (pPaperUR.x - pPaperLL.x) / 2, pPaperLL.y + (pPaperUR.y - pPaperLL.y) / 2)
        End Get
    End Property

    ''' <summary>
    ''' Rechnet einen Punkt aus dem Modell in Koordinaten vom Papier um.
    ''' </summary>
    ''' <param name="pnt">Der wegzurechnende Punkt</param>
    ''' <returns>Der entstande Punkt</returns>
    ''' <remarks></remarks>
    Public Function TransformModelPaper(ByVal pnt As TORTERIOPoint) As TORTERIOPoint
        ' Any exception, such as one from a corner left Nothing, is swallowed, and the caller
        ' gets Nothing instead of a point. Neither this transform nor TransformPaperModel
        ' reads Rotation.
        Try
            Dim tPnt As New TORTERIOPoint
            ' The point is shifted to the model LL, scaled, then shifted to the paper LL. With
            ' the example factors, model x 2500 maps to (2500 - 2000) * 0.1 + 0 = 50.
            tPnt.X = (pnt.X - Me.pModelLL.x) * Me.ScalingX + Me.pPaperLL.x
            tPnt.Y = (pnt.Y - Me.pModelLL.y) * Me.ScalingY + Me.pPaperLL.y
            Return tPnt
        Catch ex As Exception
            Return Nothing
        End Try
    End Function

    ''' <summary>
    ''' Berechnet einen Punkt aus dem Papier in Koordinaten von Modell um.
    ''' </summary>
    ''' <param name="pnt">Der wegzurechnende Punkt</param>
    ''' <returns>Der entstande Punkt</returns>
    ''' <remarks></remarks>
    Public Function TransformPaperModel(ByVal pnt As TORTERIOPoint) As TORTERIOPoint
        ' This is the inverse of TransformModelPaper but has no Try, so missing corners raise
        ' an exception here. Paper x 50 maps back to 50 / 0.1 + 2000 = 2500.
        Dim tx As Double = (pnt.X - Me.PaperLL.x) / Me.ScalingX + Me.ModelLL.x
        Dim ty As Double = (pnt.Y - Me.PaperLL.y) / Me.ScalingY + Me.ModelLL.y
        Return New TORTERIOPoint(tx, ty, 0)
    End Function

End Class

''' <summary>
''' Klasse zur Verwaltung der Punkt-Base-Drehung
''' </summary>
''' <remarks></remarks>
<Serializable()> Public Class TORTERIOAcadVPPoint

    ''' <summary>
    ''' These fields are public, so any holder of a reference can move a viewport corner without
    ''' going through the viewport's setters.
    ''' </summary>
    Public x As Double
    Public y As Double

    Public Sub New()

    End Sub

    Public Sub New(ByVal xin As Double, ByVal yin As Double)
        x = xin
        y = yin
    End Sub

    Public Overrides Function ToString() As String
        ' Double.ToString uses the current culture, so the decimal separator depends on the
        ' machine.
        Return "{ X: " & x.ToString() & " Y: " & y.ToString()
    End Function

    Public Function ToStringF(ByVal format As String) As String
        ' format is passed to Double.ToString, so an invalid format string throws
        ' FormatException.
        Return "{ X: " & x.ToString(format) & " Y: " & y.ToString(format)
    End Function

End Class

''' <summary>
''' The formatter uses this binder to resolve types. The viewport type is matched by its full
''' name alone, and the recorded assembly name is ignored.
''' </summary>
Public Class TORTERIOAcadVPBinder
    Inherits SerializationBinder

    Public Overrides Function BindToType(ByVal assemblyName As String, ByVal typeName As String) As System.Type

        Select Case typeName

            ' Because only FullName is compared, streams written by another build or location
            ' of this assembly still load into this type.
            Case GetType(TORTERIOAcadViewport).FullName
                Return GetType(TORTERIOAcadViewport)

            Case Else
                ' Without an assembly-qualified name, Type.GetType searches only the calling
                ' assembly and mscorlib, and it returns Nothing when the type is not found.
                ' assemblyName is never used.
                Return Type.GetType(typeName)

        End Select

    End Function


End Class

''' <summary>
''' Viewport collection
''' </summary>
''' <remarks></remarks>
<Serializable()> Public Class TORTERIOAcadViewPortCollection
    Implements ISerializable
    Implements System.Runtime.Serialization.IDeserializationCallback

    Public Sub New()

    End Sub

    ''' <summary>
    ''' Every instance field of the runtime type is restored by field name, so renaming a field
    ''' breaks reading older streams. GetFields does not return private fields declared in base
    ''' classes, so those keep their defaults.
    ''' </summary>
    Public Sub New(ByVal info As SerializationInfo, ByVal context As StreamingContext)
        Dim pfi As System.Reflection.FieldInfo()
        Dim myt As Type = Me.GetType()
        'Read all public Fields from the Object
        pfi = myt.GetFields(Reflection.BindingFlags.Public Or Reflection.BindingFlags.NonPublic Or Reflection.BindingFlags.Instance)
        Dim p As [Object]
        'Loop through all public Fields
        Dim i As Int32
        For i = 0 To pfi.Length - 1
            ' A missing name makes GetValue throw. The error is swallowed and the field keeps
            ' its default, so a partial stream loads without any notice.
            Try
                If pfi(i).IsNotSerialized = False Then
                    'Retrive the value from the info Object (Serialized)
                    p = info.GetValue(pfi(i).Name, pfi(i).FieldType)
                    'Set the readed value to this Object
                    pfi(i).SetValue(Me, p)
                End If
            Catch ex As Exception
            End Try
        Next
    End Sub

    ''' <summary>
    ''' This must write the same field names that the deserialization constructor reads. Both
    ''' skip NonSerialized fields.
    ''' </summary>
    Public Overridable Sub GetObjectData(ByVal info As SerializationInfo, ByVal context As StreamingContext) Implements ISerializable.GetObjectData
        Dim pfi As System.Reflection.FieldInfo()

        'reads all public fields from the object
        Dim myt As Type = Me.GetType()
        pfi = myt.GetFields(Reflection.BindingFlags.Public Or Reflection.BindingFlags.NonPublic Or Reflection.BindingFlags.Instance)
        Dim p As [Object]
        Dim i As Int32

        'write all public fields to the serialize stream
        For i = 0 To pfi.Length - 1
            If pfi(i).IsNotSerialized = False Then
                p = pfi(i).GetValue(Me)
                info.AddValue(pfi(i).Name, p)
            End If
        Next i
    End Sub

    ''' <summary>
    ''' The formatter calls this after the whole object graph is deserialized, and derived
    ''' classes can rebuild state here.
    ''' </summary>
    Public Overridable Sub OnDeserialization(ByVal sender As Object) Implements System.Runtime.Serialization.IDeserializationCallback.OnDeserialization

    End Sub

End Class
''' <summary>
''' Klasse zur Haltung der Information eins Viewports als Homogene koordinaten
''' </summary>
''' <remarks></remarks>
<Serializable()> Public Class TORTERIOAcadVPHR
    ''' <summary>
    ''' This class follows the same layout and scale rules as TORTERIOAcadViewport, but with
    ''' TORTERIOPoint corners.
    ''' </summary>
    Private pModelLL As TORTERIOPoint  'Statische Größe der Viewportbox
    Private pModelUR As TORTERIOPoint
    Private pPaperLL As TORTERIOPoint  'Dynamische Größe der Viewportbox
    Private pPaperUR As TORTERIOPoint

    Private pRotation As Double     'Drehwinkel 
    Private pName As String 'Name des Views

    ''' <summary>
    ''' This is the only constructor. All four corners must be passed, though Nothing is still
    ''' accepted for any of them.
    ''' </summary>
    Public Sub New(ByVal ModLL As TORTERIOPoint, ByVal ModUR As TORTERIOPoint, ByVal PapLL As TORTERIOPoint, ByVal PapUR As TORTERIOPoint, Optional ByVal tRotation As Double = 0)
        pModelLL = ModLL
        pModelUR = ModUR
        pPaperLL = PapLL
        pPaperUR = PapUR
        pRotation = tRotation
    End Sub

    ''' <summary>
    ''' Der Name des Viewports
    ''' </summary>
    ''' <value></value>
    ''' <returns></returns>
    ''' <remarks></remarks>
    Public Property ViewPName() As String
        Get
            Return pName
        End Get
        Set(ByVal Value As String)
            pName = Value
        End Set
    End Property

    ''' <summary>
    ''' Die linken untere Ecke in Koordinaten des Modells
    ''' </summary>
    ''' <value></value>
    ''' <returns></returns>
    ''' <remarks></remarks>
    Public Property ModelLL() As TORTERIOPoint
        Get
            Return pModelLL
        End Get
        Set(ByVal Value As TORTERIOPoint)
            pModelLL = Value
        End Set
    End Property

    ''' <summary>
    ''' Die rechte obere Ecke in Koordinaten des Modells
    ''' </summary>
    ''' <value></value>
    ''' <returns></returns>
    ''' <remarks></remarks>
    Public Property ModelUR() As TORTERIOPoint
        Get
            Return pModelUR
        End Get
        Set(ByVal Value As TORTERIOPoint)
            pModelUR = Value
        End Set
    End Property

    ''' <summary>
    ''' Die untere linke Ecke in Koordinaten des Papiers
    ''' </summary>
    ''' <value></value>
    ''' <returns></returns>
    ''' <remarks></remarks>
    Public Property PaperLL() As TORTERIOPoint
        Get
            Return pPaperLL
        End Get
        Set(ByVal Value As TORTERIOPoint)
            pPaperLL = Value
        End Set
    End Property

    ''' <summary>
    ''' Die obere rechte Ecke der Viewportbox in Koordinanten des Papiers
    ''' </summary>
    ''' <value></value>
    ''' <returns></returns>
    ''' <remarks></remarks>
    Public Property PaperUR() As TORTERIOPoint
        Get
            Return pPaperUR
        End Get
        Set(ByVal Value As TORTERIOPoint)
            pPaperUR = Value
        End Set
    End Property

    ''' <summary>
    ''' Der Drehwinkel der Box beim Zurückdrehen
    ''' </summary>
    ''' <value></value>
    ''' <returns></returns>
    ''' <remarks></remarks>
    Public Property Rotation() As Double
        Get
            Return pRotation
        End Get
        Set(ByVal Value As Double)
            pRotation = Value
        End Set
    End Property

    ''' <summary>
    ''' Errechnet den Skalenfaktor wenn die Ansicht nicht gedreht werden soll
    ''' </summary>
    ''' <value></value>
    ''' <returns></returns>
    ''' <remarks></remarks>
    Public ReadOnly Property Scaling() As Double
        Get
            ' This is the same ratio as ScalingX. A zero model width gives Infinity or NaN
            ' rather than an exception.
            Return (pPaperUR.X - pPaperLL.X) / (pModelUR.X - pModelLL.X)
        End Get
    End Property

    ''' <summary>
    ''' Errechnet den Skalenfaktor in X-Richtung wenn die Ansicht gedeht werden soll
    ''' </summary>
    ''' <value></value>
    ''' <returns></returns>
    ''' <remarks></remarks>
    Public ReadOnly Property ScalingX() As Double
        Get
            Return (pPaperUR.X - pPaperLL.X) / (pModelUR.X - pModelLL.X)
        End Get
    End Property

    ''' <summary>
    ''' Errechnet den Skalenfaktor in Y-Richtung wenn die Ansicht gedreht werden soll
    ''' </summary>
    ''' <value></value>
    ''' <returns></returns>
    ''' <remarks></remarks>
    Public ReadOnly Property ScalingY() As Double
        Get
            Return (pPaperUR.Y - pPaperLL.Y) / (pModelUR.Y - pModelLL.Y)
        End Get
    End Property

End Class
