Imports System.ComponentModel
Imports System.Runtime.Serialization
Imports System.Windows.Forms
Imports TORTERIO.TORTERIOCollections
Imports System.Drawing.Design

''' <summary> 
''' TORTERIOCategory - stores the information about applied fields at connector geometry
''' </summary>
''' <remarks></remarks>
<Serializable()> Public Class [TORTERIOCategory]
    Implements ISerializable
    Implements IDeserializationCallback

    Private pName As String 'Name of the category (KeyValue)
    Private pDescription As String 'Description
    'A TORTERIOHashArrayList which holds the fieldnames which a category to according of
    Private pReleatedFields As New TORTERIOHashArrayList
    Private pTheme As TORTERIOTheme
    Private pCreateTime As String
    Private pCreateUser As String

    ''' <summary>
    ''' ReadOnly only blocks editing in the property grid; code can still set Name.
    ''' </summary>
    <DisplayName("Name"), [ReadOnly](True), System.ComponentModel.Category("Eigenschaften")> _
    Public Property Name() As String
        Get
            Return pName
        End Get
        Set(ByVal Value As String)
            pName = Value
        End Set
    End Property

    <System.ComponentModel.Category("Eigenschaften"), DisplayName("Beschreibung")> _
    Public Property Description() As String
        Get
            Return pDescription
        End Get
        Set(ByVal Value As String)
            pDescription = Value
        End Set
    End Property

    <Browsable(False)> _
    Public Property Theme() As TORTERIOTheme
        Get
            Return pTheme
        End Get
        Set(ByVal Value As TORTERIOTheme)
            pTheme = Value
        End Set
    End Property

    <Browsable(False)> _
    Public Property ReleatedFields() As TORTERIOHashArrayList
        Get
            Return pReleatedFields
        End Get
        Set(ByVal Value As TORTERIOHashArrayList)
            pReleatedFields = Value
        End Set
    End Property

    ''' <summary>
    ''' The grid shows this fixed text, and the setter discards any value, so the row label
    ''' never changes.
    ''' </summary>
    <DisplayName("Zugewiesene Felder"), [Editor](GetType(TORTERIOCategoryFieldsUIEditor), GetType(UITypeEditor)), System.ComponentModel.Category("Eigenschaften")> _
    Public Property ReletedFieldEditor() As String
        Get
            Return "Zugewiesene Felder"
        End Get
        Set(ByVal Value As String)

        End Set
    End Property

    Public Sub New()

    End Sub


    Public Sub New(ByVal Name As String, ByVal Description As String)
        pName = Name
        pDescription = Description
    End Sub

    ''' <summary>
    ''' Serialization Support for TORTERIOCategory
    ''' </summary>
    ''' <param name="info">Serialization information block</param>
    ''' <param name="context">Serialization Context</param>
    ''' <remarks></remarks>
    Public Sub New(ByVal info As SerializationInfo, ByVal context As StreamingContext)
        ' NonSerialized fields are not skipped here, so every instance field is read. A
        ' missing one is swallowed and keeps its initializer value or default.
        Dim pfi As System.Reflection.FieldInfo()
        'Read all public Fields from the Object
        Dim myt As Type = Me.GetType()
        pfi = myt.GetFields(Reflection.BindingFlags.Public Or Reflection.BindingFlags.NonPublic Or Reflection.BindingFlags.Instance)
        Dim p As [Object]
        'Loop through all public Fields
        Dim i As Int32
        For i = 0 To pfi.Length - 1
            Try
                'Retrive the value from the info Object (Serialized)
                p = info.GetValue(pfi(i).Name, pfi(i).FieldType)
                'Set the readed value to this Object
                pfi(i).SetValue(Me, p)
            Catch ex As Exception
            End Try
        Next
    End Sub

    ''' <summary>
    ''' Getobjectdata for Serialization of TORTERIOCategory properties
    ''' </summary>
    ''' <param name="info">the serializationinfo block for serialization</param>
    ''' <param name="context">the streamingcontext of serialization</param>
    ''' <remarks></remarks>
    Public Sub GetObjectData(ByVal info As SerializationInfo, ByVal context As StreamingContext) Implements ISerializable.GetObjectData
        ' Every instance field is written by name, including Theme and the field list, and
        ' marking a field NonSerialized has no effect. The deserialization constructor reads
        ' the same names back.
        Dim pfi As System.Reflection.FieldInfo()

        'read all public fields from the object
        Dim myt As Type = Me.GetType()
        pfi = myt.GetFields(Reflection.BindingFlags.Public Or Reflection.BindingFlags.NonPublic Or Reflection.BindingFlags.Instance)
        Dim p As [Object]
        Dim i As Int32

        'write all public fields to the serialize stream
        For i = 0 To pfi.Length - 1
            p = pfi(i).GetValue(Me)
            info.AddValue(pfi(i).Name, p)
        Next i
    End Sub

    ''' <summary>
    ''' Deserialization of TORTERIOCategory items is done here
    ''' </summary>
    ''' <param name="sender">sender</param>
    ''' <remarks></remarks>
    Public Sub OnDeserialization(ByVal sender As Object) Implements IDeserializationCallback.OnDeserialization
        'No additional deserialization needed here
    End Sub
End Class
