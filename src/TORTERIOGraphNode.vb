' Keeps the theme data of one graph element: the name of its theme and a name/value collection of
' field values, keyed by the columns of the theme's data table. GetThemeFieldValues builds a fresh
' TORTERIOTypeDescriptor from the theme's field table in two passes. The first pass adds each
' field by its type, then copies in the properties of polyline children. Theme queries then run,
' and a second pass replaces each DB field with a value from the query results. Edits made in that
' descriptor return through ThemeFieldValueChanged into the collection, and each change stamps the
' last-edit info that SetAEInfo keeps. The class also holds file links and serializes itself by
' reflection over its own fields.
Option Strict Off
Option Explicit On 

Imports System
Imports System.Runtime.Serialization
Imports System.Runtime.Serialization.Formatters.Soap
Imports System.Reflection
Imports System.ComponentModel
Imports System.Drawing.Design
Imports System.Windows.Forms.Design
Imports TORTERIO.TORTERIO2DEngine.TORTERIODocuments
Imports TORTERIO.TORTERIO2DEngine.TORTERIOGraphObjects
Imports TORTERIO.TORTERIOGeometrics
Imports TORTERIO.UIEditors
Imports TORTERIO.XMLStructure.XMLDocument
Imports TORTERIO.XMLStructure.TORTERIOTheme

''' <summary>
''' Serialization is custom. Every instance field without NonSerialized is written under its field
''' name, so pGElement and both handler fields are Nothing after loading and must be set again.
''' </summary>
<Serializable()> _
Public Class TORTERIOGraphNode

    Implements ISerializable, IDeserializationCallback _
        , IObjectSyncInfo _
        , ICopyAble

    ''' <summary>
    ''' Keys are the column names of the current theme's ThemeDataTable and values are strings. The
    ''' ThemeStr setter rebuilds this collection, and it is Nothing while no theme is assigned.
    ''' </summary>
    Private pThemeFieldsVals As Specialized.NameValueCollection

    ''' <summary>
    ''' Stays Nothing until a theme is set, and becomes "" when the theme is cleared or when
    ''' ThemeStrL is read. The Theme getter returns Nothing early only for Nothing.
    ''' </summary>
    Private pThemeName As String

    ''' <summary>
    ''' Created on first read of FileLinks. GetFileLink, GetFileLinkP and FileLinkExisits read the
    ''' field directly, so before any link exists they return Nothing or False without creating the
    ''' list.
    ''' </summary>
    Private pFileLinks As ArrayList
    ''' <summary>
    ''' Folder that UpdateAutoLinks scans. It is scanned again each time the property is set.
    ''' </summary>
    Private pAutoLinkDir As String

    Private pCurrentCategory As TORTERIOCategory
    Private pImportedValues As Specialized.NameValueCollection
    Private pImportedTheme As String
    Private pTermine As Collection
    Private pTag As Object
    ''' <summary>
    ''' The graph element this node belongs to. It is not serialized, and each path that needs it
    ''' checks for Nothing first: no annotations, read-only theme selection, no property fields.
    ''' </summary>
    <NonSerialized()> Private pGElement As ISHGBase
    ''' <summary>
    ''' Invoked after a theme change and after each field edit. It is not serialized, so it must be
    ''' attached again after loading.
    ''' </summary>
    <NonSerialized()> Private pPropertyValueChanged As System.EventHandler
    <NonSerialized()> Private pThemePropChanged As System.EventHandler
    Public Event ThemePropChanged(ByRef sender As TORTERIOGraphNode)
    <Browsable(False)> _
    Public Property PropertyValueChangedHandler() As System.EventHandler
        Get
            PropertyValueChangedHandler = pPropertyValueChanged
        End Get
        Set(ByVal Value As System.EventHandler)
            pPropertyValueChanged = Value
        End Set
    End Property
    <Browsable(False)> _
    Public Property Termine() As Collection
        Get
            Termine = pTermine
        End Get
        Set(ByVal Value As Collection)
            ' The edit stamp is taken before the assignment and is taken on every set, even when
            ' the same collection is assigned again.
            SetAEInfo()
            pTermine = Value
        End Set
    End Property
    <Browsable(False)> _
    Public Property ThemePropChangedHandler() As System.EventHandler
        Get
            ThemePropChangedHandler = pThemePropChanged
        End Get
        Set(ByVal Value As System.EventHandler)
            pThemePropChanged = Value
        End Set
    End Property
    <Browsable(False)> _
    Public ReadOnly Property Theme() As TORTERIOTheme
        Get
            ' Returns Nothing while the main document has no theme collection or no theme name is
            ' set. Otherwise it looks the theme up by name on every read, with no cache.
            If IsNothing(TORTERIO.XMLStructure.XMLDocument.XMLDoc.MainXMLDoc.Themes) Then
                Theme = Nothing
                Exit Property
            End If
            If pThemeName Is Nothing Then
                Theme = Nothing
                Exit Property
            End If
            Theme = CType(MainXMLDoc.Themes(pThemeName), TORTERIOTheme)
        End Get
    End Property
    <Category("Themen"), DisplayName("Thema"), TypeConverterAttribute(GetType(ThemeSelectConverter))> _
            Public Property ThemeStr() As String
        Get
            ' A placeholder text stands in for a missing theme. If that text is written back
            ' through the setter, it is looked up as a theme name, and unless a theme has that
            ' name, the theme is cleared.
            If Not pThemeName Is Nothing AndAlso pThemeName.Length > 0 Then
                ThemeStr = pThemeName
            Else
                ThemeStr = "kein Thema zugewiesen"
            End If
        End Get
        Set(ByVal Value As String)
            ' A known, non-empty name rebuilds the values. Nothing and "" fall into the Else
            ' branch, because in Visual Basic Nothing compares equal to "".
            If Value <> String.Empty AndAlso Not MainXMLDoc.Themes(Value) Is Nothing Then

                Dim Theme As TORTERIOTheme = CType(MainXMLDoc.Themes(Value), TORTERIOTheme)

                ' Builds a new collection with "" for every column of the new theme. Old values
                ' are then copied only for keys that still exist. For example, old {A="1", B="2"}
                ' with new columns A and C gives {A="1", C=""}, and B is dropped.
                Dim TFV As Specialized.NameValueCollection = pThemeFieldsVals
                pThemeFieldsVals = New Specialized.NameValueCollection()
                Dim tCol As DataColumn
                If Not Theme.ThemeDataTable Is Nothing Then
                    For Each tCol In Theme.ThemeDataTable.Columns
                        pThemeFieldsVals.Add(tCol.ColumnName, "")
                    Next
                End If
                ' The stored name is the theme's own ThemeName rather than the string passed in.
                pThemeName = Theme.ThemeName
                If Not TFV Is Nothing AndAlso TFV.Count > 0 Then
                    Dim i As Integer
                    For i = 0 To TFV.Count - 1
                        ' New keys hold "" rather than Nothing, so this test is false only for
                        ' keys the new theme lacks.
                        If Not pThemeFieldsVals(TFV.AllKeys(i)) Is Nothing Then
                            pThemeFieldsVals(TFV.AllKeys(i)) = TFV(i)
                        End If
                    Next
                End If

                ' PRF 198: Themenwechsel untersuchen Kommentartext
                If Not pGElement Is Nothing Then
                    ' For each field row marked as an annotation, adds a text named "ANNO_" +
                    ' field name + element name at the element's X/Y with Z 0, showing the field's
                    ' value, or "" when the field has none. The element must convert to
                    ' TORTERIOPoint, or the CType throws.
                    Dim tRow As DataRow
                    For Each tRow In Theme.FieldTable.Rows
                        Dim tStr As String = pThemeFieldsVals(CStr(tRow(ThemeFieldCols.Name)))
                        ' DBNull is tested first, so the late-bound comparison with True is never
                        ' made on an empty cell.
                        If Not tRow(ThemeFieldCols.Annotation) Is DBNull.Value AndAlso tRow(ThemeFieldCols.Annotation) = True Then
                            If tStr Is Nothing Then
                                tStr = ""
                            End If
                            pGElement.Document.AddText("ANNO_" & tRow(ThemeFieldCols.Name) & pGElement.Name, New TORTERIOPoint(CType(pGElement, TORTERIOPoint).X, CType(pGElement, TORTERIOPoint).Y, 0), tStr)

                        End If
                    Next
                End If
            Else
                ' An empty or unknown name clears both the theme and all field values.
                pThemeName = ""
                pThemeFieldsVals = Nothing
            End If
            ' Runs after either branch: the edit stamp, the "ThemeChanged" comment and the change
            ' handler follow every set, including one that clears the theme.
            SetAEInfo()
            SetAEComment("ThemeChanged")
            If Not pPropertyValueChanged Is Nothing Then
                pPropertyValueChanged.Invoke(Me, New EventArgs)
            End If
        End Set
    End Property
    <Browsable(False)> _
    Public ReadOnly Property ThemeStrL() As Integer
        Get
            ' This getter writes the field. After one read, a missing theme name is stored as ""
            ' instead of Nothing.
            If pThemeName Is Nothing Then
                pThemeName = ""
            End If
            ThemeStrL = pThemeName.Length
        End Get
    End Property
    <Browsable(False)> _
    Public Property GElement() As ISHGBase
        Get
            GElement = pGElement
        End Get
        Set(ByVal Value As ISHGBase)
            pGElement = Value
        End Set
    End Property

    <Browsable(False)> _
    Public Property Tag() As Object
        Get
            Tag = pTag
        End Get
        Set(ByVal Value As Object)
            pTag = Value
        End Set
    End Property
    ''' <summary>
    ''' Only this constructor stamps creation info. The deserialization constructor takes the stamps
    ''' from the stream instead.
    ''' </summary>
    Public Sub New()
        SetCreateInfo()
    End Sub
    <Browsable(False)> _
    Public ReadOnly Property ThemeFieldValues() As TORTERIOTypeDescriptor
        Get
            ' Builds a new descriptor on each read, running the field bindings and theme queries
            ' again, so repeated reads are not cheap.
            ThemeFieldValues = GetThemeFieldValues(False)
        End Get
    End Property
    <Browsable(False)> _
    Public ReadOnly Property ThemeFieldValuesReport() As TORTERIOTypeDescriptor
        Get
            ' Report mode puts first-pass fields under "Themenfelder" and gives default and DB
            ' fields no editor or converter.
            ThemeFieldValuesReport = GetThemeFieldValues(True)
        End Get
    End Property
    <Browsable(False)> _
    Public Property ThemeFieldValColl() As Specialized.NameValueCollection
        Get
            ' Returns the live collection itself: changes made through it take no edit stamp and
            ' raise no handler.
            ThemeFieldValColl = pThemeFieldsVals
        End Get
        Set(ByVal Value As Specialized.NameValueCollection)
            pThemeFieldsVals = Value
        End Set
    End Property
    ''' <summary>
    ''' Attached by GetThemeFieldValues to every descriptor it fills. A "Thema" edit becomes a full
    ''' theme change through ThemeStr, and a "Kategorie" edit changes nothing here. Any other name
    ''' stores the new value, writes DB fields back, updates the thematics and notifies the graph
    ''' document's subscribers. The handler fires in all three cases.
    ''' </summary>
    Public Sub ThemeFieldValueChanged(ByVal sender As Object, ByVal e As System.ComponentModel.PropertyChangedEventArgs)
        Dim r As System.Drawing.RectangleF
        ' The sender must be a cTORTERIOProperty, or the cast throws.
        Dim TypeDescr As TORTERIOTypeDescriptor.cTORTERIOProperty = CType(sender, TORTERIOTypeDescriptor.cTORTERIOProperty)
        ' Names are compared in upper case, so "Thema", "THEMA" and "thema" all match.
        If e.PropertyName.ToUpper = "THEMA" Then
            ThemeStr = CType(TypeDescr.GetValue(TypeDescr.ParentDescriptor), String)
        ElseIf e.PropertyName.ToUpper = "KATEGORIE" Then
        Else
            SetAEInfo()
            Dim V As Object = TypeDescr.GetValue(TypeDescr.ParentDescriptor)
            ' DBNull is turned into Nothing, so the collection stores Nothing rather than a
            ' DBNull.
            If IsDBNull(V) Then
                V = Nothing
            End If
            ' The old value is read before the overwrite, because UpdateThematics needs both the
            ' old value and the new one already stored.
            Dim OldValue As Object = pThemeFieldsVals(e.PropertyName)
            pThemeFieldsVals(e.PropertyName) = CType(V, String)
            ' Single quotes in the field name are doubled for the filter expression: a field
            ' O'Neil gives the filter Name='O''Neil'.
            Dim Rows() As DataRow = _
                    (Theme.FieldTable.Select(ThemeFieldCols.Name & "='" & e.PropertyName.Replace("'", "''") & "'"))
            If Not Rows Is Nothing AndAlso Rows.Length > 0 Then
                ' Only DB fields write the new value back through TORTERIOQuery.
                Select Case Rows(0)(ThemeFieldCols.TypeInt).ToString
                    Case ThemeFieldDataTyp.DBField
                        TORTERIOQuery.UpdateValue(e.PropertyName, V, TypeDescr.ParentDescriptor, Theme)
                End Select
            End If
            ' This runs for every field type, after the new value is in the collection.
            Theme.UpdateThematics(Me, OldValue, "")
            CurrentXMLDoc.GraphDoc.NotifySubscribers(r, Nothing)
        End If
        If Not pPropertyValueChanged Is Nothing Then
            pPropertyValueChanged.Invoke(Me, New EventArgs)
        End If
    End Sub
    ''' <summary>
    ''' Returns Nothing when there is no theme. When the current category is missing from this theme
    ''' and is not "keine", the result holds only the "Thema" property, and ThemeFieldValueChanged
    ''' is never attached to it.
    ''' </summary>
    Private Function GetThemeFieldValues(ByVal Report As Boolean) As TORTERIOTypeDescriptor
        If Not Theme Is Nothing Then
            GetThemeFieldValues = New TORTERIOTypeDescriptor
            Dim tTheme As TORTERIOTheme = CType(MainXMLDoc.Themes(pThemeName), TORTERIOTheme)
            ' The category comes from TORTERIOTheme.CurrentCategory, which is shared. Every node
            ' is therefore filtered by the same category name, looked up in each node's own theme.
            Dim tCategory As TORTERIOCategory = CType(tTheme.Categories(TORTERIOTheme.CurrentCategory), TORTERIOCategory)

            GetThemeFieldValues.CallerClass = Me
            ' This flag governs only the "Thema" entry: read-only when there is no element,
            ' otherwise the element's IsReadonly.
            Dim ReadOnlyF As Boolean = False
            If pGElement Is Nothing Then
                ReadOnlyF = True
            Else
                ReadOnlyF = pGElement.IsReadonly
            End If


            GetThemeFieldValues.AddProperty("Thema", "Thema", GetType(String), "", _
                    Theme.ThemeName, "__Themen", _
                    New ThemeSelectConverter, False, ReadOnlyF)
            ' A category that is Nothing together with "keine" lists every field. A category that
            ' exists lists only the fields named in its ReleatedFields.
            If Not tCategory Is Nothing OrElse TORTERIOTheme.CurrentCategory = "keine" Then
                Dim tRow As DataRow

                For Each tRow In Theme.FieldTable.Rows
                    ' DBNull is replaced by False in the theme's own field table, which all nodes
                    ' share, because the later CType of this cell to Boolean would throw on
                    ' DBNull.
                    If TypeOf (tRow(ThemeFieldCols.ReadOnlyF)) Is DBNull Then
                        tRow(ThemeFieldCols.ReadOnlyF) = False
                    End If
                    Dim tDataCategory As String = "Themenfelder"
                    ' In report mode every field goes under "Themenfelder". Otherwise the row's
                    ' category is used, with "Themenfelder" when that is empty.
                    If Not Report AndAlso Not Theme.FieldTable.Columns(ThemeFieldCols.Category) Is Nothing Then
                        tDataCategory = tRow(ThemeFieldCols.Category).ToString
                        If tDataCategory Is Nothing OrElse tDataCategory.Length = 0 Then
                            tDataCategory = "Themenfelder"
                        End If
                    End If

                    If tCategory Is Nothing OrElse Not tCategory.ReleatedFields(tRow(ThemeFieldCols.Name).ToString) Is Nothing Then
                        Dim tCol As DataColumn
                        ' Rows without a matching column in ThemeDataTable are skipped, so a field
                        ' needs both a field-table row and a data column.
                        tCol = CType(Theme.ThemeDataTable.Columns(tRow(ThemeFieldCols.Name)), DataColumn)
                        If Not tCol Is Nothing Then
                            ' Each field type has its own builder. Types not listed fall to the
                            ' default builder, which is the only one that takes the Report flag.
                            Select Case tRow(ThemeFieldCols.TypeInt).ToString
                                Case ThemeFieldDataTyp.SuggestionField
                                    AddSuggestionField(GetThemeFieldValues, tRow, tCol, tDataCategory)

                                Case ThemeFieldDataTyp.ChoiceField
                                    AddChoiceField(GetThemeFieldValues, tRow, tCol, tDataCategory)
                                Case ThemeFieldDataTyp.PropertyField
                                    AddPropertyField(GetThemeFieldValues, tRow, tCol, tDataCategory)
                                Case ThemeFieldDataTyp.DBField
                                    AddDBFieldProperty(GetThemeFieldValues, tRow, tCol, tDataCategory)
                                Case ThemeFieldDataTyp.CodeField
                                    AddCodeFieldProperty(GetThemeFieldValues, tRow, tCol, tDataCategory)
                                Case Else
                                    AddDefaultFieldProperty(GetThemeFieldValues, tRow, tCol, tDataCategory, Report)
                            End Select
                        End If
                    End If
                Next
                If Not Theme Is Nothing Then
                    ' Polyline children whose theme extends this one add their properties with
                    ' numbered suffixes.
                    GetGraphChildProperties(GetThemeFieldValues, Theme.ThemeName)
                End If

                ' Listeners may add or change properties here. The theme queries below receive the
                ' descriptor as filled up to this point.
                CurrentXMLDoc.OnUpdateElementProperties(Me, New GraphNodeValuesEventArgs(Nothing, Me, Me.GElement, GetThemeFieldValues))

                ' The second pass looks only at DB fields. Each replaces its first-pass entry
                ' using the query results. Unlike the first pass, this loop does not check Report,
                ' so DB fields keep their row's category in report mode too.
                Dim ThemeQueries As Generic.Dictionary(Of String, DataTable) = RunThemeQueries(GetThemeFieldValues)
                For Each tRow In Theme.FieldTable.Rows
                    If TypeOf (tRow(ThemeFieldCols.ReadOnlyF)) Is DBNull Then
                        tRow(ThemeFieldCols.ReadOnlyF) = False
                    End If
                    Dim tDataCategory As String
                    If Theme.FieldTable.Columns(ThemeFieldCols.Category).ToString = String.Empty Then
                        tDataCategory = "Themenfelder"
                    Else
                        tDataCategory = tRow(ThemeFieldCols.Category).ToString
                        If tDataCategory Is Nothing OrElse tDataCategory.Length = 0 Then
                            tDataCategory = "Themenfelder"
                        End If
                    End If

                    If tCategory Is Nothing OrElse Not tCategory.ReleatedFields(tRow(ThemeFieldCols.Name).ToString) Is Nothing Then
                        Dim tCol As DataColumn
                        tCol = CType(Theme.ThemeDataTable.Columns(tRow(ThemeFieldCols.Name)), DataColumn)
                        If Not tCol Is Nothing Then
                            Select Case tRow(ThemeFieldCols.TypeInt).ToString

                                Case ThemeFieldDataTyp.DBField
                                    AddDBFieldThemeRefProperty(GetThemeFieldValues, tRow, tCol, tDataCategory, ThemeQueries, Report)
                            End Select
                        End If
                    End If
                Next

                ' Rechte
                CurrentXMLDoc.OnApplyRightsOnNodeValues(Me, New GraphNodeValuesEventArgs(Nothing, Me, Me.GElement, GetThemeFieldValues))

                ' Attached only after every property is in place, so the descriptor's later edits
                ' return to this node.
                AddHandler GetThemeFieldValues.PropertyValueChanged, AddressOf ThemeFieldValueChanged
            End If
        End If
    End Function
    ''' <summary>
    ''' Runs the field's data binding, if it has a data source, after giving it this node's current
    ''' values. The Editor column, compared in lower case, then picks the editor or converter.
    ''' Editor and Converter keep what the caller passed when no case sets them.
    ''' </summary>
    Private Sub GetEditorsFromField(ByVal tRow As DataRow, ByRef Editor As UITypeEditor, ByRef Converter As TypeConverter)
        Dim tQueryTab As DataTable = Nothing
        If Not tRow(ThemeFieldCols.DataSource).ToString Is String.Empty Then
            Dim tDataBinding As New TORTERIODataBinding()
            tDataBinding.SetBindingString(tRow(ThemeFieldCols.DataBinding).ToString)
            If tDataBinding.IsValid Then
                ' The binding receives the current field values before its SQL is read.
                tDataBinding.ReplaceTagMarks(pThemeFieldsVals)
                Dim tDS As TORTERIODataSource = XMLProject.ActiveProject.GetDataSource(tDataBinding.DSN)

                If Not tDS Is Nothing Then
                    tQueryTab = tDS.RunQuery(tDataBinding.SQL)
                End If
            End If
        End If

        Dim tStr As String = tRow(ThemeFieldCols.Editor).ToString
        If Not tStr Is String.Empty Then
            Select Case tStr.ToLower
                Case "langtexteditor"
                    Editor = New LongTextEditorClass
                Case "auswahl"
                    Converter = New TypeConverters.StringSepSelectConverter
                    If Not tQueryTab Is Nothing Then
                        ' Choices are the first column of each query row, skipping DBNull, each
                        ' followed by ";". Rows "A" and "B" give "A;B;". A query with no rows
                        ' leaves the list empty and does not fall back to StdValue.
                        Dim tSB As New Text.StringBuilder
                        Dim tRowQ As DataRow
                        For Each tRowQ In tQueryTab.Rows
                            If tRowQ(0) IsNot DBNull.Value Then
                                tSB.Append(tRowQ(0).ToString)
                                tSB.Append(";")
                            End If
                        Next
                        DirectCast(Converter, TypeConverters.StringSepSelectConverter).StdValues = tSB.ToString
                    ElseIf tRow(ThemeFieldCols.StdValue).ToString <> String.Empty Then
                        DirectCast(Converter, TypeConverters.StringSepSelectConverter).StdValues = tRow(ThemeFieldCols.StdValue).ToString
                    End If


                Case "mehrfachauswahl"
                    Editor = New MultiSelectEditorClass
                    If Not tQueryTab Is Nothing Then
                        ' The array has one slot per row, so a query with no rows gives an empty
                        ' array. The & "" makes each cell a string.
                        Dim tStrArray(tQueryTab.Rows.Count() - 1) As String
                        Dim i As Integer
                        For i = 0 To tQueryTab.Rows.Count - 1

                            tStrArray(i) = tQueryTab.Rows(i)(0) & ""
                        Next
                        DirectCast(Editor, MultiSelectEditorClass).AllValues = tStrArray
                    ElseIf tRow(ThemeFieldCols.StdValue).ToString <> String.Empty Then
                        ' StdValue is split on ";": "A;B" gives {"A", "B"}.
                        DirectCast(Editor, MultiSelectEditorClass).AllValues = _
                                tRow(ThemeFieldCols.StdValue).ToString.Split(";"c)
                    End If
                Case "<keiner>"
                    ' kein Editor...
                Case Else
                    ' alle anderen, nicht unterstützten Editortypen werden ignoriert...
            End Select

        End If
    End Sub
    ''' <summary>
    ''' Shows the stored value of the column, which is Nothing when the key is absent. Editors and
    ''' converters are looked up only outside report mode.
    ''' </summary>
    Private Sub AddDefaultFieldProperty(ByVal tThemeFieldValues As TORTERIOTypeDescriptor, ByVal tRow As DataRow, _
            ByVal tCol As DataColumn, ByVal tDataCategory As String, ByVal Report As Boolean)
        Dim Editor As UITypeEditor = Nothing
        Dim Converter As TypeConverter = Nothing

        If Not Report Then
            GetEditorsFromField(tRow, Editor, Converter)
        End If
        AddProperty(tThemeFieldValues, tCol.ColumnName, tRow(ThemeFieldCols.DisplayName).ToString, tCol.DataType, _
                pThemeFieldsVals(tCol.ColumnName), _
                tDataCategory, _
                Editor, Converter, _
                CType(tRow(ThemeFieldCols.ReadOnlyF), Boolean))

    End Sub
    Private Sub AddCodeFieldProperty(ByVal tThemeFieldValues As TORTERIOTypeDescriptor, ByVal tRow As DataRow, _
                                        ByVal tCol As DataColumn, ByVal tDataCategory As String)

        ' The call text is ThemeDataFieldName followed by StdValue. For "Sum(a,b)", tParam is
        ' "a,b" and tName is "Sum". The last character is always dropped as the closing
        ' parenthesis.
        Dim tName As String = CStr(tRow(ThemeFieldCols.ThemeDataFieldName) & tRow(ThemeFieldCols.StdValue) & "")
        Dim tParam As String = ""
        If tName.Contains("(") Then
            tParam = Mid(tName, tName.IndexOf("(") + 2)
            tParam = Left(tParam, tParam.Length - 1)
            tName = Left(tName, tName.IndexOf("("))
        End If
        ' The value is computed on every build and is never stored in the collection.
        Dim tVal As String = CStr(Theme.RunUserFunction(tName, Me, GElement, tParam))
        ' The column name is also the display name, and the last argument is passed as True.
        tThemeFieldValues.AddProperty(tCol.ColumnName, tCol.ColumnName, tCol.DataType, "", tVal, tDataCategory, False, True)

    End Sub
    ''' <summary>
    ''' First-pass DB value. Nothing is added when the field has no data source, and the second pass
    ''' then adds the entry. A missing data source, an invalid binding or an empty result gives "".
    ''' </summary>
    Private Sub AddDBFieldProperty(ByVal tThemeFieldValues As TORTERIOTypeDescriptor, ByVal tRow As DataRow, _
                                ByVal tCol As DataColumn, ByVal tDataCategory As String)
        Dim tQueryTab As DataTable = Nothing
        Dim tStr As String = ""
        If Not tRow(ThemeFieldCols.DataSource).ToString Is String.Empty Then
            Dim tDataBinding As New TORTERIODataBinding()
            tDataBinding.SetBindingString(tRow(ThemeFieldCols.DataBinding).ToString)
            If tDataBinding.IsValid Then
                tDataBinding.ReplaceTagMarks(pThemeFieldsVals)
                Dim tDS As TORTERIODataSource = XMLProject.ActiveProject.GetDataSource(tDataBinding.DSN)

                If Not tDS Is Nothing Then
                    tQueryTab = tDS.RunQuery(tDataBinding.SQL)
                End If
                If Not tQueryTab Is Nothing AndAlso tQueryTab.Rows.Count > 0 Then
                    If tDataBinding.Concat Then
                        Dim tRow2 As DataRow
                        For Each tRow2 In tQueryTab.Rows
                            ' With Concat, the first column of every row is joined by ConChar.
                            ' Rows "A" and "B" with ConChar "," build "A,B,", and the trailing
                            ' separator is cut to "A,B".
                            tStr = tStr & tRow2(0).ToString & tDataBinding.ConChar
                        Next
                        If tStr.Length > 0 Then
                            ' The & "" makes a ConChar of Nothing count as length 0, so nothing is
                            ' cut in that case.
                            tStr = tStr.Substring(0, tStr.Length - (tDataBinding.ConChar & "").Length)

                        End If
                    Else
                        ' Without Concat, only the first row's first column is used.
                        tStr = tQueryTab.Rows(0)(0) & ""
                    End If
                End If

            End If
            tThemeFieldValues.AddProperty(tCol.ColumnName, "", tCol.DataType, "", tStr, tDataCategory, False, CType(tRow(ThemeFieldCols.ReadOnlyF), Boolean))
        End If
    End Sub
    Private Sub AddDBFieldThemeRefProperty(ByVal tThemeFieldValues As TORTERIOTypeDescriptor, ByVal tRow As DataRow, _
              ByVal tCol As DataColumn, ByVal tDataCategory As String, ByVal tQueries As Generic.Dictionary(Of String, DataTable), ByVal Report As Boolean)
        ' Starts from the value the first pass stored under this column, or "" if there is none.
        Dim tVal As String = tThemeFieldValues(tCol.ColumnName) & ""
        Dim tEditable As Boolean = True
        Dim ValRO As Object
        Dim Editor As UITypeEditor = Nothing
        Dim Converter As TypeConverter = Nothing
        Dim tType As Type = tCol.DataType
        If Not Report Then
            GetEditorsFromField(tRow, Editor, Converter)
        End If
        If Not tRow(ThemeFieldCols.ThemeDataFieldName).ToString = String.Empty Then
            Dim tName As String = tRow(ThemeFieldCols.ThemeDataFieldName).ToString
            Dim tQuery As DataTable = Nothing
            Dim tFieldName As String = ""
            If tName.Contains(".") Then
                ' "Q1.Name" selects query "q1" and field "name". Query keys are lower-case, as
                ' RunThemeQueries stores them.
                Dim tQueryName As String = tName.Substring(0, tName.IndexOf(".")).ToLower
                tFieldName = Mid(tName, tName.IndexOf(".") + 2).ToLower
                If tQueries.ContainsKey(tQueryName) Then
                    tQuery = tQueries(tQueryName)
                End If
            ElseIf tQueries.Count > 0 Then
                tFieldName = tName
                ' The loop only takes the first value and then stops.
                For Each tQuery In tQueries.Values
                    Exit For
                Next
            End If


            ' The type follows the query column whenever the column exists. The value is replaced
            ' only when the query returned at least one row, and otherwise the first-pass value
            ' stays.
            If Not tQuery Is Nothing AndAlso tQuery.Columns.Contains(tFieldName) Then
                tType = tQuery.Columns.Item(tFieldName).DataType
                If tQuery.Rows.Count > 0 Then
                    tVal = tQuery.Rows(0)(tFieldName).ToString
                    tEditable = tQuery.Columns.Item(tFieldName).ReadOnly
                End If
            End If
        End If
        ValRO = tRow(ThemeFieldCols.ReadOnlyF)
        If IsDBNull(ValRO) Then ValRO = True
        ' The first-pass entry for this DB field (its binding's value, kept above unless a query
        ' gives one) is removed so that this one replaces it and does not sit beside it.
        tThemeFieldValues.RemoveProperty(tCol.ColumnName)
        AddProperty(tThemeFieldValues, tCol.ColumnName, tRow(ThemeFieldCols.DisplayName).ToString, _
                    tType, tVal, tDataCategory, Editor, Converter, CType(tRow(ThemeFieldCols.ReadOnlyF), Boolean))


    End Sub
    ''' <summary>
    ''' Reads the element property named in ThemeDataFieldName by reflection, with an exact name
    ''' match. Nothing is added when there is no element or no property of that name.
    ''' </summary>
    Private Sub AddPropertyField(ByVal tThemeFieldValues As TORTERIOTypeDescriptor, ByVal tRow As DataRow, _
           ByVal tCol As DataColumn, ByVal tDataCategory As String)
        If Not GElement Is Nothing Then
            Dim tProps As PropertyInfo() = GElement.GetType().GetProperties(BindingFlags.Public _
                  Or BindingFlags.Instance)
            Dim i As Integer
            Dim V As Object
            For i = 0 To tProps.Length - 1
                If tProps(i).Name = tRow(ThemeFieldCols.ThemeDataFieldName).ToString Then
                    V = Nothing
                    Try
                        V = tProps(i).GetValue(pGElement, Nothing)

                        ' Numeric values are scaled by Val of the FieldMultiply cell and then
                        ' formatted. For example, 2.5 with multiply "1000" and format "0.00" gives
                        ' "2500.00".
                        If IsNumeric(V) Then V = V * Val(tRow(ThemeFieldCols.FieldMultiply))
                        If tRow(ThemeFieldCols.Format).ToString.Length > 0 Then
                            V = Format(V, tRow(ThemeFieldCols.Format).ToString)
                        End If

                    Catch ex As System.Exception

                    End Try
                    ' The property is added even after an exception. V then holds whatever it
                    ' reached: Nothing if reading failed, the scaled number if only formatting
                    ' failed.
                    tThemeFieldValues.AddProperty(tCol.ColumnName, "", tCol.DataType, "", V, tDataCategory, False, CType(tRow(ThemeFieldCols.ReadOnlyF), Boolean))
                    Exit For
                End If
            Next


        End If
    End Sub

    Private Sub AddChoiceField(ByVal tThemeFieldValues As TORTERIOTypeDescriptor, ByVal tRow As DataRow, _
           ByVal tCol As DataColumn, ByVal tDataCategory As String)
        Dim tConverter As New TypeConverters.StringSepSelectConverter
        ' TryCast gives Nothing when the cell is not a string, for example DBNull.
        tConverter.StdValues = TryCast(tRow(ThemeFieldCols.StdValue), String)
        tThemeFieldValues.AddProperty(tCol.ColumnName, "", tCol.DataType, "", pThemeFieldsVals(tCol.ColumnName), tDataCategory, tConverter, , tRow(ThemeFieldCols.ReadOnlyF))
    End Sub

    Private Sub AddSuggestionField(ByVal tThemeFieldValues As TORTERIOTypeDescriptor, ByVal tRow As DataRow, _
           ByVal tCol As DataColumn, ByVal tDataCategory As String)
        Dim tConverter As New TypeConverters.StringSepSelectConverter
        tConverter.StdValues = TryCast(tRow(ThemeFieldCols.StdValue), String)
        ' Built the same way as a choice field. The read-only cell is passed unconverted, and
        ' Option Strict Off converts it.
        tThemeFieldValues.AddProperty(tCol.ColumnName, "", tCol.DataType, "", pThemeFieldsVals(tCol.ColumnName), tDataCategory, tConverter, , tRow(ThemeFieldCols.ReadOnlyF))

    End Sub

    ''' <summary>
    ''' Picks the AddProperty overload by which of editor and converter are set. An empty display
    ''' name falls back to Name.
    ''' </summary>
    Private Sub AddProperty(ByVal Properties As TORTERIOTypeDescriptor, ByVal Name As String, ByVal DisplayName As String, _
        ByVal DataType As Type, ByVal Value As Object, ByVal Category As String, _
        ByVal Editor As UITypeEditor, ByVal Converter As TypeConverter, ByVal [ReadOnly] As Boolean)
        Dim tName As String = IIf(DisplayName <> String.Empty, DisplayName, Name)
        If Not Editor Is Nothing AndAlso Not Converter Is Nothing Then
            Properties.AddProperty(Name, tName, DataType, "", Value, _
                           Category, Editor, Converter, False, [ReadOnly])
        ElseIf Not Editor Is Nothing Then
            Properties.AddProperty(Name, tName, DataType, "", Value, _
                                   Category, Editor, False, [ReadOnly])
        ElseIf Not Converter Is Nothing Then
            Properties.AddProperty(Name, tName, DataType, "", Value, _
                                 Category, Converter, False, [ReadOnly])
        Else
            Properties.AddProperty(Name, tName, DataType, "", Value, _
                                 Category, False, [ReadOnly])
        End If
    End Sub

    ''' <summary>
    ''' Copies the properties of a polyline's children whose theme extends ParentTheme, except the
    ''' names in ExcludeList. Each copy gets the suffix "_" plus a four-digit counter. The counter
    ''' moves only for matching children, so the second matching child in theme "Pipe" turns
    ''' property "Len" of category "Data" into "Len_0002" under "Pipe Data 2".
    ''' </summary>
    Private Sub GetGraphChildProperties(ByRef Values As TORTERIOTypeDescriptor, ByVal ParentTheme As String)
        ' Any exception ends the whole copy, and properties already added stay in Values.
        Try
            If TypeOf (GElement) Is ISHGPolyLine Then
                Dim LineChilds As List(Of ISHGBase) = (DirectCast(GElement, ISHGPolyLine)).GetChilds
                Dim ExcludeList As String = "Thema,AcadHandle,RKVId,ConfigId,GewerkId,RKV_LiegId,RKV_ObjId,RKV_StockId,RKV_RaumGrpId,RKV_RaumId,AEComment,"
                ExcludeList &= "AEComputer,AEDateTime,AEUser,CreateComputer,CreateUser,FixedScreen,LayerName,Rotation,X,Y,Z,"
                ExcludeList &= "Area,Filled,Closed"
                Dim i As Integer = 1
                If Not LineChilds Is Nothing Then
                    For Each T As ISHGBase In LineChilds
                        If Not T.AttachedObjects Is Nothing Then
                            ' The cast is direct, so an attached object that is not a node throws
                            ' and is caught above.
                            Dim N As TORTERIOGraphNode = DirectCast(T.AttachedObjects, TORTERIOGraphNode)
                            If Not N.Theme Is Nothing AndAlso N.Theme.ExtendsTheme(ParentTheme) Then
                                ' Reading ThemeFieldValues builds the child's complete descriptor,
                                ' with its own queries and events.
                                Dim V As TORTERIOTypeDescriptor = N.ThemeFieldValues
                                For Each P As TORTERIOTypeDescriptor.cTORTERIOProperty In V.GetProperties
                                    If ExcludeList.Contains(P.Name & ",") = False Then
                                        Dim Suff As String = "_" & Format(i, "0000")
                                        Dim Cat As String = IIf(P.Category.ToUpper = N.Theme.ThemeName.ToUpper, P.Category, N.Theme.ThemeName & " " & P.Category) & " " & i
                                        ' A converter wins over an editor, and only one of them is
                                        ' passed on.
                                        If Not P.Converter Is Nothing Then
                                            Values.AddProperty(P.Name & Suff, P.DisplayName, P.PropertyType, P.Description, P.GetValue(V), Cat, P.Converter, False, P.IsReadOnly)
                                        ElseIf Not P.Editor Is Nothing Then
                                            Values.AddProperty(P.Name & Suff, P.DisplayName, P.PropertyType, P.Description, P.GetValue(V), Cat, P.Editor, False, P.IsReadOnly)
                                        Else
                                            Values.AddProperty(P.Name & Suff, P.DisplayName, P.PropertyType, P.Description, P.GetValue(V), Cat, False, P.IsReadOnly)

                                        End If
                                    End If
                                Next
                                i += 1
                            End If
                        End If
                    Next
                End If
            End If
        Catch ex As System.Exception
        End Try

    End Sub

    ''' <summary>
    ''' Runs every theme query against the descriptor and keys each result by the query name in
    ''' lower case. A query that throws is left out. A second query whose name matches in lower case
    ''' makes Add throw, which is caught, so the first one is kept.
    ''' </summary>
    Private Function RunThemeQueries(ByVal tThemeFieldValues As TORTERIOTypeDescriptor) As Generic.Dictionary(Of String, DataTable)
        Dim Cols As PropertyDescriptorCollection
        Dim tQueries As New Generic.Dictionary(Of String, DataTable)

        Cols = tThemeFieldValues.GetProperties
        If Not Theme Is Nothing AndAlso Not Theme.Queries Is Nothing Then
            Dim tQuery As TORTERIOQuery
            For Each tQuery In Theme.Queries
                Try
                    tQueries.Add(tQuery.Name.ToLower, tQuery.RunQuery(tThemeFieldValues))
                Catch ex As System.Exception
                End Try
            Next
        End If
        Return tQueries
    End Function

    <Browsable(False)> _
            Public Property ImportedValues() As Specialized.NameValueCollection
        Get
            ImportedValues = pImportedValues
        End Get
        Set(ByVal Value As Specialized.NameValueCollection)
            pImportedValues = Value
        End Set
    End Property
    <Browsable(False)> _
            Public Property ImportedTheme() As String
        Get
            ImportedTheme = pImportedTheme
        End Get
        Set(ByVal Value As String)
            pImportedTheme = Value
        End Set
    End Property
    <Browsable(False)> _
   Public Property FileLinks() As ArrayList
        Get
            ' Lazy creation: reading FileLinks never returns Nothing.
            If pFileLinks Is Nothing Then
                pFileLinks = New ArrayList
            End If

            FileLinks = pFileLinks
        End Get
        Set(ByVal Value As ArrayList)
            pFileLinks = Value
        End Set
    End Property
    Public Sub AddFileLink(ByVal Link As TORTERIOFileLink)
        ' Adding or removing a link takes an edit stamp. Removing a link that is not in the list
        ' changes nothing.
        SetAEInfo()
        FileLinks.Add(Link)
    End Sub
    Public Sub RemoveFileLink(ByVal Link As TORTERIOFileLink)
        SetAEInfo()
        FileLinks.Remove(Link)
    End Sub
    Public Function GetFileLink(ByVal FileName As String) As TORTERIOFileLink
        GetFileLink = Nothing
        If Not pFileLinks Is Nothing Then
            For Each tFileLink As TORTERIOFileLink In pFileLinks
                ' File names are compared ignoring case, and the first match wins. Nothing is
                ' returned when there is no match.
                If tFileLink.FileName.ToUpper = FileName.ToUpper Then
                    GetFileLink = tFileLink
                    Exit For
                End If
            Next
        End If
    End Function

    Public Function GetFileLinkP(ByVal Path As String) As TORTERIOFileLink
        GetFileLinkP = Nothing
        If Not pFileLinks Is Nothing Then
            For Each tFileLink As TORTERIOFileLink In pFileLinks
                ' Same search as GetFileLink, but on the Link path.
                If tFileLink.Link.ToUpper = Path.ToUpper Then
                    GetFileLinkP = tFileLink
                    Exit For
                End If
            Next
        End If
    End Function

    <Browsable(False)> _
    Public Property AutoLinkDir() As String
        Set(ByVal value As String)
            ' Setting the folder scans it straight away.
            pAutoLinkDir = value
            UpdateAutoLinks()
        End Set
        Get
            Return pAutoLinkDir
        End Get
    End Property
    ''' <summary>
    ''' Adds a link for each file directly in the folder that is not yet linked. A folder that does
    ''' not exist adds nothing. Links are never removed when files disappear, and no edit stamp is
    ''' taken.
    ''' </summary>
    Public Sub UpdateAutoLinks()
        Dim tLink As TORTERIOFileLink
        If System.IO.Directory.Exists(pAutoLinkDir) Then
            Dim tDirInfo As New System.IO.DirectoryInfo(pAutoLinkDir)
            Dim tFiles() As System.IO.FileInfo = tDirInfo.GetFiles
            For Each tFileInfo As System.IO.FileInfo In tFiles
                ' Links are written with backslashes, also where the platform's separator is "/".
                Dim tPath As String = tFileInfo.FullName.Replace(System.IO.Path.DirectorySeparatorChar, "\"c)
                ' The check is an exact, case-sensitive comparison with the backslash path.
                If Not FileLinkExisits(tPath) Then
                    tLink = New TORTERIOFileLink
                    tLink.Link = tPath
                    FileLinks.Add(tLink)
                End If
            Next
        End If


    End Sub
    ''' <summary>
    ''' Compares Link exactly and case-sensitively, unlike GetFileLinkP, which ignores case.
    ''' </summary>
    Public Function FileLinkExisits(ByVal Path As String) As Boolean
        FileLinkExisits = False
        Dim tLink As TORTERIOFileLink
        If Not pFileLinks Is Nothing Then
            For Each tLink In pFileLinks
                If tLink.Link = Path Then
                    FileLinkExisits = True
                    Exit For
                End If
            Next
        End If
    End Function

#Region " Cooperative Work "
    Public Property AEComment() As String Implements IObjectSyncInfo.AEComment
        Get
            Return _AEComment
        End Get
        Set(ByVal value As String)
            _AEComment = value
        End Set
    End Property

    Public Property AEComputer() As String Implements IObjectSyncInfo.AEComputer
        Get
            Return _AEComputer
        End Get
        Set(ByVal value As String)
            _AEComputer = value
        End Set
    End Property

    Public Property AEDateTime() As String Implements IObjectSyncInfo.AEDateTime
        Get
            Return _AEDateTime
        End Get
        Set(ByVal value As String)
            _AEDateTime = value
        End Set
    End Property

    Public Property AEUser() As String Implements IObjectSyncInfo.AEUser
        Get
            Return _AEUser
        End Get
        Set(ByVal value As String)
            _AEUser = value
        End Set
    End Property

    Public Property CreateComputer() As String Implements IObjectSyncInfo.CreateComputer
        Get
            Return _CreateComputer
        End Get
        Set(ByVal value As String)
            _CreateComputer = value
        End Set
    End Property

    Public Property CreateDateTime() As String Implements IObjectSyncInfo.CreateDateTime
        Get
            Return _CreateDateTime
        End Get
        Set(ByVal value As String)
            _CreateDateTime = value
        End Set
    End Property

    Public Property CreateUser() As String Implements IObjectSyncInfo.CreateUser
        Get
            Return _CreateUser
        End Get
        Set(ByVal value As String)
            _CreateUser = value
        End Set
    End Property

    ''' <summary>
    ''' The stamps are 14-digit strings in the form yyyyMMddHHmmss, which sort correctly as text.
    ''' </summary>
    Private _AEDateTime As String
    Private _AEUser As String
    Private _AEComputer As String
    Private _AEComment As String

    Private _CreateDateTime As String
    Private _CreateUser As String
    Private _CreateComputer As String

    ''' <summary>
    ''' This is a normal field, so it is serialized: a node saved while suspended is still suspended
    ''' after loading.
    ''' </summary>
    Private _AESuspended As Boolean = False

    ''' <summary>
    ''' While suspended, neither this node nor the document is stamped.
    ''' </summary>
    Public Sub SetAEInfo() Implements IObjectSyncInfo.SetAEInfo
        If Not _AESuspended Then
            _AEDateTime = Format(Now, "yyyyMMddHHmmss")
            _AEUser = My.User.Name
            _AEComputer = My.Computer.Name
            If Not CurrentXMLDoc Is Nothing Then
                CurrentXMLDoc.SetAEInfo()
            End If
        End If
    End Sub

    ''' <summary>
    ''' Creation info is always written. The edit stamp that follows is skipped while suspended.
    ''' </summary>
    Public Sub SetCreateInfo() Implements IObjectSyncInfo.SetCreateInfo
        _CreateDateTime = Format(Now, "yyyyMMddHHmmss")
        _CreateUser = My.User.Name
        _CreateComputer = My.Computer.Name
        SetAEInfo()
    End Sub

    ''' <summary>
    ''' Sets the comment only, with no edit stamp.
    ''' </summary>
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

#Region " Serialization "
    ''' <summary>
    ''' Reads each serializable field of the runtime type by its name. A missing or mismatched entry
    ''' throws, the exception is swallowed, and the field keeps its default, so streams without a
    ''' field still load.
    ''' </summary>
    Public Sub New(ByVal info As SerializationInfo, ByVal context As StreamingContext)
        Dim tFieldInfos() As FieldInfo
        Dim tFieldInfo As FieldInfo
        Dim tType As System.Type = Me.GetType
        tFieldInfos = tType.GetFields(BindingFlags.Public Or BindingFlags.NonPublic Or BindingFlags.Instance)
        For Each tFieldInfo In tFieldInfos
            If tFieldInfo.IsNotSerialized = False Then
                Dim p As Object
                Try
                    p = info.GetValue(tFieldInfo.Name, tFieldInfo.FieldType)
                    tFieldInfo.SetValue(Me, p)
                Catch ex As System.Exception
                End Try
            End If
        Next
    End Sub
    ''' <summary>
    ''' Every field value written here must itself be serializable, or serialization fails.
    ''' </summary>
    Public Sub GetObjectData(ByVal info As SerializationInfo, ByVal context As StreamingContext) Implements ISerializable.GetObjectData
        Dim tFieldInfos() As FieldInfo
        Dim tFieldInfo As FieldInfo
        Dim tType As System.Type = Me.GetType
        tFieldInfos = tType.GetFields(BindingFlags.Public Or BindingFlags.NonPublic Or BindingFlags.Instance)
        For Each tFieldInfo In tFieldInfos
            If tFieldInfo.IsNotSerialized = False Then
                Dim p As Object
                p = tFieldInfo.GetValue(Me)
                info.AddValue(tFieldInfo.Name, p)
            End If
        Next
    End Sub

    Public Sub OnDeserialization(ByVal sender As Object) Implements IDeserializationCallback.OnDeserialization

    End Sub

#End Region

#Region " Copy "
    ''' <summary>
    ''' Builds a new node, which gets fresh creation info, and assigns the same theme. File links,
    ''' tag, element, imported values and edit info are not copied.
    ''' </summary>
    Public Function Copy() As Object Implements ICopyAble.Copy
        Dim tNode As New TORTERIOGraphNode
        ' The new node has no element yet, so no annotations are added. Its values are replaced on
        ' the next line.
        tNode.ThemeStr = pThemeName
        ' The copy gets its own value collection with the same values, so editing one node's
        ' values leaves the other's as they are.
        tNode.pThemeFieldsVals = If(pThemeFieldsVals Is Nothing, Nothing, New Specialized.NameValueCollection(pThemeFieldsVals))
        ' The same Collection object is assigned, so both nodes share one Termine collection.
        tNode.Termine = Termine
        Return tNode
    End Function
#End Region

End Class
