' Exposes a set of named, typed values that are defined at run time as though they were ordinary
' properties, by implementing ICustomTypeDescriptor. AddProperty adds a DataColumn for each
' property's metadata and appends to parallel lists, while the values themselves live in a
' Hashtable keyed by the lowercased name. GetProperties builds one nested cTORTERIOProperty per
' column from the entry at the same index in each list. Those descriptors read and write values
' through the default Item property. A write raises ValueChanged, which can copy the value onto a
' same-named public property of CallerClass before PropertyValueChanged is raised.
Option Strict On
Option Explicit On

Imports System
Imports System.Data
Imports System.ComponentModel
Imports System.Collections
Imports System.Reflection

''' <summary>
''' Every member that does not concern properties is handed back to TypeDescriptor with
''' noCustomTypeDesc set to True, so those lookups see this class's own metadata instead of calling
''' back into this implementation.
''' </summary>
<System.Serializable(), TypeConverter("ExpandableObjectConverter")> Public Class TORTERIOTypeDescriptor

    Implements ICustomTypeDescriptor

#Region "   Member Variables"

    ''' <summary>
    ''' Each column describes one property: its name, its Caption (used as the description) and its
    ''' ReadOnly flag. Column order is the index into every parallel list below.
    ''' </summary>
    Private pPropTable As DataTable

    Private pPropDescColl As PropertyDescriptorCollection

    ''' <summary>
    ''' Values keyed by the lowercased property name, so "Width" and "WIDTH" reach the same entry.
    ''' </summary>
    Private pValues As Hashtable
    ''' <summary>
    ''' Six lists run in parallel with pPropTable.Columns: item i of each list belongs to column i.
    ''' AddProperty, RemoveProperty and Clear change all of them together so they keep the same
    ''' length.
    ''' </summary>
    Private pCategories As ArrayList
    Private pIsArray As ArrayList
    Private pDataTypes As ArrayList
    Private pDisplayNames As ArrayList
    Private pTypeConverters As ArrayList
    Private pEditors As ArrayList

    ''' <summary>
    ''' An object that receives copies of changed values by reflection, but only while
    ''' pChangeValueAutomatic is True.
    ''' </summary>
    Private pCallerClass As Object
    Private pChangeValueAutomatic As Boolean = False

#End Region

#Region "   Events"

    ''' <summary>
    ''' Raised after any property descriptor's SetValue, and after the optional copy to CallerClass.
    ''' </summary>
    Public Event PropertyValueChanged(ByVal sender As Object, ByVal e As PropertyChangedEventArgs)

#End Region

#Region "   TypeDescriptor functionality"

    Function GetAttributes() As AttributeCollection Implements ICustomTypeDescriptor.GetAttributes

        Return TypeDescriptor.GetAttributes(Me, True)

    End Function

    Function GetClassName() As String Implements ICustomTypeDescriptor.GetClassName

        Return TypeDescriptor.GetClassName(Me, True)

    End Function

    Function GetComponentName() As String Implements ICustomTypeDescriptor.GetComponentName

        Return TypeDescriptor.GetComponentName(Me, True)

    End Function

    Function GetConverter() As TypeConverter Implements ICustomTypeDescriptor.GetConverter
        Return TypeDescriptor.GetConverter(Me, True)
    End Function

    Function GetDefaultEvent() As EventDescriptor Implements ICustomTypeDescriptor.GetDefaultEvent

        Return TypeDescriptor.GetDefaultEvent(Me, True)

    End Function

    ''' <summary>
    ''' The default property is simply the first column added, or Nothing when no property has been
    ''' defined.
    ''' </summary>
    Function GetDefaultProperty() As PropertyDescriptor Implements ICustomTypeDescriptor.GetDefaultProperty
        'Define a property descriptor
        Dim pdc As PropertyDescriptorCollection

        pdc = GetAllProperties()

        'Make sure props are available
        If pdc.Count > 0 Then
            Return pdc(0)
        Else
            Return Nothing
        End If

    End Function

    Function GetEditor(ByVal editorBaseType As Type) As Object Implements ICustomTypeDescriptor.GetEditor
        Return TypeDescriptor.GetEditor(Me, editorBaseType, True)
    End Function

    Function GetEvents() As EventDescriptorCollection Implements ICustomTypeDescriptor.GetEvents
        Return TypeDescriptor.GetEvents(Me, True)
    End Function

    Function GetEvents(ByVal attributes() As Attribute) As EventDescriptorCollection Implements ICustomTypeDescriptor.GetEvents
        Return TypeDescriptor.GetEvents(Me, attributes, True)
    End Function

    Function GetProperties() As PropertyDescriptorCollection Implements ICustomTypeDescriptor.GetProperties

        Return GetAllProperties()

    End Function

    ''' <summary>
    ''' The attribute filter is ignored, so filtered and unfiltered requests return the same full
    ''' set.
    ''' </summary>
    Function GetProperties(ByVal attributes() As Attribute) As PropertyDescriptorCollection Implements ICustomTypeDescriptor.GetProperties

        Return GetAllProperties()

    End Function

    Function GetPropertyOwner(ByVal pd As PropertyDescriptor) As Object Implements ICustomTypeDescriptor.GetPropertyOwner

        Return Me

    End Function

    ''' <summary>
    ''' Builds new descriptors on every call from the current columns and lists, so changes made by
    ''' AddProperty or RemoveProperty show up on the next request. Each call also attaches a fresh
    ''' ValueChanged handler to each new descriptor.
    ''' </summary>
    Private Function GetAllProperties() As PropertyDescriptorCollection
        Dim myDP As ArrayList
        Dim myPropDescs(pPropTable.Columns.Count - 1) As PropertyDescriptor
        ' This class's own attributes are copied onto every generated property descriptor.
        Dim myAtts(Me.GetAttributes.Count - 1) As Attribute
        Dim cnt As Integer = 0
        Dim myProperty As cTORTERIOProperty

        For cnt = 0 To Me.GetAttributes.Count - 1
            myAtts(cnt) = Me.GetAttributes(cnt)
        Next

        For cnt = 0 To pPropTable.Columns.Count - 1

            ' The list entries at index cnt describe column cnt. For example, after two
            ' AddProperty calls, column 1 takes its type, display name, category and array flag
            ' from item 1 of each list. The array flag is passed through the public IsArray list
            ' and ends up as the descriptor's expandable flag.
            myProperty = New cTORTERIOProperty(pPropTable.Columns(cnt), CType(pDataTypes(cnt), Type), CStr(pDisplayNames(cnt)), CStr(pCategories(cnt)), CBool(IsArray(cnt)), myAtts)
            myProperty.TORTERIOTypeConverter = CType(pTypeConverters(cnt), TypeConverter)
            myProperty.Editor = pEditors(cnt)
            myProperty.CallerClass = pCallerClass
            ' Links each descriptor's writes back to this instance, so that edits made through the
            ' descriptor reach ValueChanged below.
            AddHandler myProperty.ValueChanged, AddressOf ValueChanged
            myProperty.ParentDescriptor = Me
            myPropDescs(cnt) = myProperty
        Next

        ' The collection is cached in pPropDescColl but rebuilt again on the next call.
        pPropDescColl = New PropertyDescriptorCollection(myPropDescs)

        Return pPropDescColl

    End Function

    ''' <summary>
    ''' Handles a write made by a generated descriptor. It optionally mirrors the new value onto
    ''' CallerClass, then re-raises the change as PropertyValueChanged.
    ''' </summary>
    Private Sub ValueChanged(ByVal sender As Object, ByVal e As PropertyChangedEventArgs)

        Dim CallerClassType As Type

        Dim myPropInfos() As PropertyInfo
        Dim cnt As Integer

        If Me.pChangeValueAutomatic Then

            If Not Me.pCallerClass Is Nothing Then

                CallerClassType = Me.pCallerClass.GetType
                myPropInfos = CallerClassType.GetProperties(BindingFlags.Instance Or BindingFlags.Public)
                For cnt = 0 To myPropInfos.Length - 1
                    ' e.PropertyName is the column name exactly as passed to AddProperty, and this
                    ' comparison is case-sensitive. A property named "width" therefore does not
                    ' match a caller property called "Width", and no copy is made.
                    If myPropInfos(cnt).Name = e.PropertyName Then
                        ' Reads the value back through the descriptor from this instance.
                        ' PropertyInfo.SetValue throws if the caller property has no setter or
                        ' cannot accept the value's type.
                        myPropInfos(cnt).SetValue(Me.pCallerClass, CType(sender, cTORTERIOProperty).GetValue(Me), Nothing)
                        Exit For
                    End If
                Next

            End If

        End If

        ' Raised whether or not automatic copying is on or a matching caller property was found.
        RaiseEvent PropertyValueChanged(sender, e)

    End Sub

    Public Property CallerClass() As Object
        Get
            Return Me.pCallerClass
        End Get
        Set(ByVal Value As Object)
            Me.pCallerClass = Value
        End Set
    End Property

    Public Property ChangeValueAutomatic() As Boolean
        Get
            Return Me.pChangeValueAutomatic
        End Get
        Set(ByVal Value As Boolean)
            Me.pChangeValueAutomatic = Value
        End Set
    End Property

#End Region

#Region "   Class"

    ''' <summary>
    ''' A PropertyDescriptor for one column. It keeps no value of its own and reads and writes
    ''' through the TORTERIOTypeDescriptor passed in as the component.
    ''' </summary>
    <System.Serializable()> Public Class cTORTERIOProperty
        Inherits System.ComponentModel.PropertyDescriptor

#Region "   Events"

        ''' <summary>
        ''' Raised only by SetValue. ResetValue does not raise it, so a reset is not mirrored to
        ''' CallerClass.
        ''' </summary>
        Public Event ValueChanged(ByVal sender As Object, ByVal e As PropertyChangedEventArgs)

#End Region

#Region "   Member Variables"

        Private myDC As DataColumn
        ''' <summary>
        ''' Fallback category used when the constructor receives Nothing or an empty string.
        ''' </summary>
        Private insertCategory As String = "Misc"
        Private myType As Type
        Private isExpandable As Boolean
        Private pDisplayName As String = ""
        Private myAtts() As Attribute

        Private pConverter As TypeConverter
        Private pTypeDescriptor As TORTERIOTypeDescriptor

        Private pEditor As Object
        Private pCallerClass As Object

#End Region

#Region "   TypeDescriptor.PropertyDescriptor"

#Region "   Enable Modifications through TypeConverter"

        <System.ComponentModel.Browsable(False)> Public Property TORTERIOTypeConverter() As TypeConverter
            Get
                Return pConverter
            End Get
            Set(ByVal Value As TypeConverter)
                pConverter = Value
            End Set
        End Property

        <System.ComponentModel.Browsable(False)> Public Property ParentDescriptor() As TORTERIOTypeDescriptor
            Get
                Return pTypeDescriptor
            End Get
            Set(ByVal Value As TORTERIOTypeDescriptor)
                pTypeDescriptor = Value
            End Set
        End Property

        Public Property Editor() As Object
            Get
                Return pEditor
            End Get
            Set(ByVal Value As Object)
                pEditor = Value
            End Set
        End Property

        Public Property CallerClass() As Object
            Get
                Return pCallerClass
            End Get
            Set(ByVal Value As Object)
                pCallerClass = Value
            End Set
        End Property

#End Region

        Public Sub New(ByVal DataCol As DataColumn, ByVal PropType As Type, ByVal DisplayName As String, ByVal insCat As String, ByVal expandable As Boolean, ByVal Atts() As Attribute)
            ' The descriptor's Name is the column name, which is also the key used for every value
            ' lookup.
            MyBase.New(DataCol.ColumnName, Atts)
            myDC = DataCol
            myType = PropType
            ' IIf evaluates both branches, which is harmless here because both are plain values.
            ' An empty or Nothing category keeps "Misc".
            insertCategory = CStr(IIf(insCat IsNot Nothing AndAlso insCat.Length > 0, insCat, insertCategory))
            isExpandable = expandable
            pDisplayName = DisplayName

        End Sub

        Public Overrides ReadOnly Property DisplayName() As String
            Get
                ' A display name of Nothing or "" falls back to the column name. AddProperty
                ' stores "" when it is given Nothing.
                If pDisplayName Is Nothing OrElse pDisplayName.Length = 0 Then
                    Return myDC.ColumnName
                Else
                    Return pDisplayName
                End If
            End Get
        End Property

        Public Overrides ReadOnly Property Category() As String
            Get
                Return insertCategory
            End Get
        End Property

        ''' <summary>
        ''' Always reports that a reset is possible. ResetValue then stores Nothing for this name.
        ''' </summary>
        Public Overrides Function CanResetValue(ByVal component As Object) As Boolean

            Return True

        End Function

        Public Overrides ReadOnly Property ComponentType() As System.Type
            Get
                Return Nothing
            End Get
        End Property

        ''' <summary>
        ''' The component must be a TORTERIOTypeDescriptor or CType throws. A component of Nothing
        ''' gives a result of Nothing rather than an exception.
        ''' </summary>
        Public Overrides Function GetValue(ByVal component As Object) As Object

            Dim myTD As TORTERIOTypeDescriptor
            Dim ObjValue As Object

            myTD = CType(component, TORTERIOTypeDescriptor)

            If Not myDC Is Nothing Then

                ' Goes through the default Item property, which yields Nothing while the table has
                ' no row and otherwise looks up the lowercased column name.
                If Not myTD Is Nothing AndAlso Not myTD.Item(myDC.ColumnName) Is Nothing Then
                    ObjValue = myTD.Item(myDC.ColumnName)
                Else
                    ObjValue = Nothing
                End If

                Return ObjValue

            Else

                Throw New ArgumentException("Component is shit!")

            End If

        End Function

        Public Overrides ReadOnly Property IsReadOnly() As Boolean
            Get
                Return myDC.ReadOnly
            End Get
        End Property

        ''' <summary>
        ''' Returns the type given to the constructor whether or not the expandable flag is set.
        ''' </summary>
        Public Overrides ReadOnly Property PropertyType() As System.Type
            Get
                If isExpandable Then
                    Return myType
                Else
                    Return myType
                End If
            End Get
        End Property

        ''' <summary>
        ''' Stores Nothing under this name. Unlike GetValue, a component of Nothing throws an
        ''' ArgumentException here.
        ''' </summary>
        Public Overrides Sub ResetValue(ByVal component As Object)

            Dim myTD As TORTERIOTypeDescriptor

            myTD = CType(component, TORTERIOTypeDescriptor)
            If Not myTD Is Nothing Then
                myTD.Item(myDC.ColumnName) = Nothing
            Else
                Throw New ArgumentException("Component is shit!")
            End If

        End Sub

        ''' <summary>
        ''' Writes through Item, which adds or replaces the Hashtable entry, and then notifies the
        ''' parent. A component of Nothing throws an ArgumentException.
        ''' </summary>
        Public Overrides Sub SetValue(ByVal component As Object, ByVal value As Object)

            Dim myTD As TORTERIOTypeDescriptor

            myTD = CType(component, TORTERIOTypeDescriptor)
            If Not myTD Is Nothing Then
                myTD.Item(myDC.ColumnName) = value
                RaiseEvent ValueChanged(Me, New PropertyChangedEventArgs(myDC.ColumnName))
            Else
                Throw New ArgumentException("Component is shit!")
            End If

        End Sub

        ''' <summary>
        ''' Always False, so designers never treat these values as needing to be persisted.
        ''' </summary>
        Public Overrides Function ShouldSerializeValue(ByVal component As Object) As Boolean

            Return False

        End Function

        ''' <summary>
        ''' The description shown is the column Caption, which AddProperty fills from its
        ''' Description argument.
        ''' </summary>
        Public Overrides ReadOnly Property Description() As String
            Get
                Return myDC.Caption
            End Get
        End Property

        ''' <summary>
        ''' A converter stored through TORTERIOTypeConverter wins. Otherwise the base class picks
        ''' one from PropertyType.
        ''' </summary>
        Public Overrides ReadOnly Property Converter() As System.ComponentModel.TypeConverter
            Get
                If pConverter Is Nothing Then
                    Return MyBase.Converter
                Else
                    Return pConverter
                End If
            End Get
        End Property

        ''' <summary>
        ''' An editor stored from the Editors list wins. Otherwise the base class looks one up for
        ''' editorBaseType.
        ''' </summary>
        Public Overrides Function GetEditor(ByVal editorBaseType As System.Type) As Object
            If pEditor Is Nothing Then
                Return MyBase.GetEditor(editorBaseType)
            Else
                Return pEditor
            End If
        End Function

#End Region

    End Class

#End Region

#Region "   Properties"

    Public ReadOnly Property PropertyTable() As DataTable
        Get
            Return pPropTable
        End Get
    End Property

    Public ReadOnly Property Categories() As ArrayList
        Get
            Return pCategories
        End Get
    End Property

    Public ReadOnly Property DisplayNames() As ArrayList
        Get
            Return pDisplayNames
        End Get
    End Property

    Public ReadOnly Property DataTypes() As ArrayList
        Get
            Return pDataTypes
        End Get
    End Property

    Public ReadOnly Property IsArray() As ArrayList
        Get
            Return pIsArray
        End Get
    End Property

    Public ReadOnly Property TypeConverters() As ArrayList
        Get
            Return pTypeConverters
        End Get
    End Property

    Public ReadOnly Property Editors() As ArrayList
        Get
            Return pEditors
        End Get
    End Property

    Public ReadOnly Property Values() As Hashtable
        Get
            Return pValues
        End Get
    End Property

    ''' <summary>
    ''' Names are lowercased on both get and set, so lookups ignore case.
    ''' </summary>
    Default Public Property Item(ByVal Name As String) As Object
        Get
            ' The single row appears with the first AddProperty. Before that the getter always
            ' returns Nothing, even though the setter still writes into pValues.
            If Not pPropTable Is Nothing AndAlso pPropTable.Rows.Count > 0 Then
                Return pValues(Name.ToLower)
            Else
                Return Nothing
            End If
        End Get
        Set(ByVal Value As Object)
            pValues.Item(Name.ToLower) = Value
        End Set
    End Property

#End Region

#Region "   Constructors"

    Public Sub New()
        pPropTable = New DataTable("Properties")
        pCategories = New ArrayList
        pIsArray = New ArrayList
        pDataTypes = New ArrayList
        pDisplayNames = New ArrayList
        pTypeConverters = New ArrayList
        pEditors = New ArrayList
        pValues = New Hashtable
    End Sub

#End Region

#Region "   Property Handlings"

    ''' <summary>
    ''' Adds one property. Its metadata becomes a new column plus one appended entry in each
    ''' parallel list, and its value is stored through Item. The other AddProperty overloads call
    ''' this one and then overwrite the last list slot it created.
    ''' </summary>
    Public Sub AddProperty(ByVal Name As String, ByVal DisplayName As String, ByVal PropType As Type, ByVal Description As String, ByVal Value As Object, ByVal Category As String, Optional ByVal IsArray As Boolean = False, Optional ByVal IsReadonly As Boolean = False)

        Dim myCol As DataColumn
        Dim myRow As DataRow

        myCol = New DataColumn(Name)
        myCol.Caption = Description
        ' DataColumnCollection.Add throws a DuplicateNameException for a name already present,
        ' before any list is changed, so a failed add leaves the lists and columns in step.
        pPropTable.Columns.Add(myCol)

        ' Only the first property creates the table's one row and seeds its value key. Later names
        ' are added to pValues by the Item setter below.
        If pPropTable.Rows.Count = 0 Then
            myRow = pPropTable.NewRow
            pPropTable.Rows.Add(myRow)
            pValues.Add(Name.ToLower, Nothing)
        End If

        ' Column and Value are interlocked!!!!!
        Me.Item(Name) = Value

        ' These appends must happen for every column, in the same order, to keep index i of each
        ' list matched to column i.
        pDataTypes.Add(PropType)
        pCategories.Add(Category)
        pIsArray.Add(IsArray)

        ' A display name of Nothing is stored as "", which the descriptor's DisplayName treats as
        ' "use the column name".
        If DisplayName Is Nothing Then
            DisplayName = ""
        End If
        pDisplayNames.Add(DisplayName)
        ' Placeholders keep the converter and editor lists the same length as the others. The
        ' overloads fill the last slot afterwards.
        pTypeConverters.Add(Nothing)
        pEditors.Add(Nothing)
        myCol.ReadOnly = IsReadonly

    End Sub

    ''' <summary>
    ''' Same as the basic overload, plus a custom TypeConverter placed in the slot just appended for
    ''' this property.
    ''' </summary>
    Public Sub AddProperty(ByVal Name As String, ByVal DisplayName As String, ByVal PropType As Type, ByVal Description As String, ByVal Value As Object, ByVal Category As String, ByVal MyTypeConverter As TypeConverter, Optional ByVal IsArray As Boolean = False, Optional ByVal Isreadonly As Boolean = False)

        AddProperty(Name, DisplayName, PropType, Description, Value, Category, IsArray, Isreadonly)
        pTypeConverters(pTypeConverters.Count - 1) = MyTypeConverter

    End Sub

    ''' <summary>
    ''' Same as the basic overload, plus an editor object placed in the slot just appended for this
    ''' property.
    ''' </summary>
    Public Sub AddProperty(ByVal Name As String, ByVal DisplayName As String, ByVal PropType As Type, ByVal Description As String, ByVal Value As Object, ByVal Category As String, ByVal Editor As Object, Optional ByVal IsArray As Boolean = False, Optional ByVal Isreadonly As Boolean = False)

        AddProperty(Name, DisplayName, PropType, Description, Value, Category, IsArray, Isreadonly)
        pEditors(pEditors.Count - 1) = Editor

    End Sub

    ''' <summary>
    ''' Same as the basic overload, with both the editor and the converter slots filled for the new
    ''' property.
    ''' </summary>
    Public Sub AddProperty(ByVal Name As String, ByVal DisplayName As String, ByVal PropType As Type, ByVal Description As String, ByVal Value As Object, ByVal Category As String, ByVal Editor As Object, ByVal MyTypeConverter As TypeConverter, Optional ByVal IsArray As Boolean = False, Optional ByVal Isreadonly As Boolean = False)
        AddProperty(Name, DisplayName, PropType, Description, Value, Category, IsArray, Isreadonly)
        pEditors(pEditors.Count - 1) = Editor
        pTypeConverters(pTypeConverters.Count - 1) = MyTypeConverter

    End Sub

    ''' <summary>
    ''' Removes a property's metadata. The column index is looked up before each RemoveAt and stays
    ''' the same because the column is removed last.
    ''' </summary>
    Public Sub RemoveProperty(ByVal Name As String)

        If pPropTable.Columns.Contains(Name) Then
            pCategories.RemoveAt(pPropTable.Columns.IndexOf(Name))
            pDisplayNames.RemoveAt(pPropTable.Columns.IndexOf(Name))
            pIsArray.RemoveAt(pPropTable.Columns.IndexOf(Name))
            pDataTypes.RemoveAt(pPropTable.Columns.IndexOf(Name))
            pTypeConverters.RemoveAt(pPropTable.Columns.IndexOf(Name))
            pEditors.RemoveAt(pPropTable.Columns.IndexOf(Name))
            ' Must come after all RemoveAt calls. Removing the column first would make IndexOf
            ' return -1, and the RemoveAt calls would then fail.
            pPropTable.Columns.Remove(Name)
        End If

    End Sub

    ''' <summary>
    ''' Empties the metadata lists and the columns together, so the next GetProperties returns no
    ''' descriptors.
    ''' </summary>
    Public Sub Clear()

        pCategories.Clear()
        pDisplayNames.Clear()
        pIsArray.Clear()
        pDataTypes.Clear()
        pTypeConverters.Clear()
        pEditors.Clear()
        pPropTable.Columns.Clear()

    End Sub

#End Region

End Class
