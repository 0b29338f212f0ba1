' Defines a theme for graph nodes: a table of user-defined fields, categories, thematic rules that
' draw highlight shapes onto map layers, stored queries and user-defined script functions. Field
' edits made through AddField, ImportField, RemoveField and RenameField append "state;key;name"
' strings to pAEList. SyncTheme later reads that log to move a node's field values to renamed
' fields, add new ones and drop deleted ones. UpdateThematics tests each thematic row against node
' field values and redraws shapes on layers placed under a shared root layer. Saving writes every
' instance field not marked NonSerialized by reflection, and loading runs the column migration in
' UpdateThemeFieldColumns.
Imports System
Imports System.Data
Imports System.ComponentModel
Imports System.Runtime.InteropServices.Marshal
Imports System.Reflection
Imports TORTERIO.TORTERIO2DEngine.TORTERIODocuments
Imports TORTERIO.TORTERIO2DEngine.TORTERIOPlatform.TORTERIOComponents
Imports TORTERIO.TORTERIO2DEngine.TORTERIOLayers
Imports TORTERIO.TORTERIO2DEngine.TORTERIOGraphObjects
Imports TORTERIO.DynamicCompileAndRun
Imports TORTERIO.Utilites
Imports System.Xml
Imports System.Runtime.Serialization
Imports System.Runtime.Serialization.Formatters.Soap
''' <summary>
''' GetObjectData and the serialization constructor read and write fields by their declared names,
''' so renaming or retyping a private field changes what older saved data restores into.
''' </summary>
<Serializable()> _
Public Class TORTERIOTheme
    Implements ISerializable
    Implements IDeserializationCallback
    Implements IObjectSyncInfo
    Implements IKeyValue

#Region "Member"
    ''' <summary>
    ''' Set only by the constructor that takes a name and by deserialization; ThemeName and GetKey
    ''' both return it.
    ''' </summary>
    Private pName As String
    Private pDisplayName As String
    Private pShortName As String
    Private pDesc As String
    Private pRightName As String
    ''' <summary>
    ''' One row per theme field, with columns named by ThemeFieldCols; the Key column stays fixed
    ''' for a field while its FieldName may change, and the change log relies on that.
    ''' </summary>
    Private pUserFields As DataTable
    ''' <summary>
    ''' Derived data: rebuilt by UpdateThemeDataTable with one column per field row and no rows.
    ''' </summary>
    Private pThemeDataTable As DataTable
    ''' <summary>
    ''' Compared with ThemeFieldCols.LastChangeDate by the parameterless constructor and
    ''' OnDeserialization to decide whether the column migration runs.
    ''' </summary>
    Private pThemeDataTableLastChangeDate As String
    Private pGraphNode As TORTERIOGraphNode = Nothing
    ''' <summary>
    ''' Categories keyed by category name; RenameCategory keeps each key equal to the category's
    ''' Name.
    ''' </summary>
    Private pCategories As New TORTERIOCollections.TORTERIOHashArrayList
    Private pThematics As DataTable
    ''' <summary>
    ''' Layer objects keyed by thematic name, created on demand by AddThematic and UpdateThematics.
    ''' </summary>
    Private pThematicLayers As TORTERIOCollections.TORTERIOHashArrayList
    ''' <summary>
    ''' Field change log. Entries look like "Added;key;name", "Renamed;key;oldname" and
    ''' "Deleted;name", appended in the order the changes happen.
    ''' </summary>
    Private pAEList As New ArrayList
    ''' <summary>
    ''' Highest key handed out so far; each new or unkeyed field row gets pLastKey + 1.
    ''' </summary>
    Private pLastKey As Integer = 0
    Private pReadonly As Boolean = False
    Private pExtensionToThemes As String
    ''' <summary>
    ''' Split form of pExtensionToThemes, kept in step by its setter and read by ExtendsTheme.
    ''' </summary>
    Private pExtensionToThemesArr() As String
    ''' <summary>
    ''' Shared, so one value is seen by all themes in the process; GetClassTypeInfos only collects
    ''' instance fields, so it is never serialized.
    ''' </summary>
    Private Shared pCurrentCategory As String
    Private pUserFunctions As String
    ''' <summary>
    ''' Not serialized, so after loading it stays Nothing until the UserDefinedFunctions setter or
    ''' RunUserFunction builds it.
    ''' </summary>
    <NonSerialized()> Private pComiler As CompileEngine
    Private pQueries As ArrayList
    ''' <summary>
    ''' Not serialized, so handlers are gone after loading and must be assigned again.
    ''' </summary>
    <NonSerialized()> Private pCategoriesChanged As EventHandler

    ''' <summary>
    ''' Name of the system layer under which UpdateThematics places every thematic layer.
    ''' </summary>
    Public Const ThematicsRootLayerDef As String = "Thematiken"
#End Region

#Region "Properties"
    ''' <summary>
    ''' Built on first read. When there are no field rows UpdateThemeDataTable leaves the table
    ''' Nothing, so every read retries the build and returns Nothing.
    ''' </summary>
    <Browsable(False)> Public ReadOnly Property ThemeDataTable() As DataTable
        Get
            If pThemeDataTable Is Nothing Then
                UpdateThemeDataTable()
            End If
            Return pThemeDataTable
        End Get
    End Property

    ''' <summary>
    ''' Builds a fresh empty table with one column per field row, named by FieldName and typed from
    ''' FieldTypeInt: Number gives Integer, RealNumber gives Double, anything else gives String.
    ''' FillDBFields then refreshes the standard values. Field edits made later are not reflected
    ''' until this runs again.
    ''' </summary>
    Public Sub UpdateThemeDataTable()
        If pUserFields Is Nothing OrElse pUserFields.Rows.Count = 0 Then
            pThemeDataTable = Nothing
        Else
            Dim dt As New DataTable()
            For Each dr As DataRow In pUserFields.Rows
                Dim FieldName As String = CType(dr.Item(ThemeFieldCols.Name), String)
                Dim FieldType As String = CType(dr.Item(ThemeFieldCols.TypeInt), String)
                Dim t As System.Type
                ' Compared against the ThemeFieldDataTyp strings; suggestion, choice and other
                ' field types all end in the String branch.
                Select Case FieldType
                    Case ThemeFieldDataTyp.VarChar
                        t = GetType(String)
                    Case ThemeFieldDataTyp.Number
                        t = GetType(Integer)
                    Case ThemeFieldDataTyp.RealNumber
                        t = GetType(Double)
                    Case Else
                        t = GetType(String)
                End Select
                ' Columns.Add throws if an earlier field row already produced a column with the
                ' same name, which aborts the whole rebuild.
                dt.Columns.Add(FieldName, t)
            Next dr
            pThemeDataTable = dt
            FillDBFields()
        End If
    End Sub

    ''' <summary>
    ''' For each field row with a non-blank binding string, runs the binding's SQL on the named data
    ''' source of the active project and writes the first column of every result row into
    ''' FieldStdValue, each followed by ";". Results "A" and "B" give "A;B;"; rows whose data source
    ''' is not found keep their old standard value.
    ''' </summary>
    Private Sub FillDBFields()
        Dim value As String = ""
        For Each dr As DataRow In pUserFields.Rows
            ' ToString turns DBNull into an empty string, so rows with no binding are skipped
            ' here.
            If dr.Item(ThemeFieldCols.DataBinding).ToString.Trim.Length > 0 Then
                Dim db As New TORTERIODataBinding
                db.SetBindingString(CType(dr.Item(ThemeFieldCols.DataBinding), String))
                Dim ds As TORTERIODataSource = XMLProject.ActiveProject.GetDataSource(db.DSN)
                If ds IsNot Nothing Then
                    Dim urdt As DataTable = ds.RunQuery(db.SQL)
                    value = ""
                    For Each urdr As DataRow In urdt.Rows
                        value = value & urdr.Item(0) & ";"
                    Next urdr
                    ' FieldStdValue has a MaxLength of 2000, so a joined result longer than that
                    ' makes this assignment throw.
                    dr.Item(ThemeFieldCols.StdValue) = value
                End If
            End If
        Next dr
    End Sub

    ''' <summary>
    ''' Raw field table. Rows added, removed or renamed directly here are not logged, so SyncTheme
    ''' cannot follow those changes on nodes.
    ''' </summary>
    <Browsable(False)> Public Property FieldTable() As DataTable
        Get
            Return pUserFields
        End Get
        Set(ByVal Value As DataTable)
            pUserFields = Value
        End Set
    End Property

    ''' <summary>
    ''' Property-grid entry: the getter returns fixed label text and the setter discards the value;
    ''' the attached editor type does the actual editing.
    ''' </summary>
    <Editor(GetType(TORTERIOThemeFieldsValueEditor), GetType(System.Drawing.Design.UITypeEditor)), _
    Category("Felder verwalten"), DisplayName("Felder")> _
    Public Property FieldTableEdit() As String
        Get
            Return "Felder verwalten"
        End Get
        Set(ByVal Value As String)
        End Set
    End Property

    ''' <summary>
    ''' Thematic rule rows with the columns from ThematicsCols; UpdateThematics evaluates them.
    ''' </summary>
    <Browsable(False)> Public Property Thematics() As DataTable
        Get
            Return pThematics
        End Get
        Set(ByVal Value As DataTable)
            pThematics = Value
        End Set
    End Property

    ''' <summary>
    ''' Same pattern as FieldTableEdit: a fixed label for the grid, with editing done by the editor
    ''' type.
    ''' </summary>
    <Editor(GetType(TORTERIOThematicsEditor), GetType(System.Drawing.Design.UITypeEditor)), _
        DisplayName("Thematiken"), Category("Thematiken verwalten")> _
    Public Property ThematicsEdit() As String
        Get
            Return "Thematiken verwalten"
        End Get
        Set(ByVal Value As String)
        End Set
    End Property

    <Browsable(False)> Public Property Categories() As TORTERIOCollections.TORTERIOHashArrayList
        Get
            Return pCategories
        End Get
        Set(ByVal Value As TORTERIOCollections.TORTERIOHashArrayList)
            pCategories = Value
        End Set
    End Property

    <Category("Kategorien verwalten"), Editor(GetType(TORTERIOThemeCategoryEditor), GetType(System.Drawing.Design.UITypeEditor)), DisplayName("Kategorien")> _
    Public Property CategoryEdit() As String
        Get
            Return "Kategorien verwalten"
        End Get
        Set(ByVal Value As String)
        End Set
    End Property
    ''' <summary>
    ''' Semicolon-separated Like patterns tested by ExtendsTheme against other theme names.
    ''' </summary>
    <Category("Thema"), DisplayName("Erweitert Themen")> _
    Public Property ExtensionToThemes() As String
        Get
            Return pExtensionToThemes
        End Get
        Set(ByVal Value As String)
            ' Appending "" turns Nothing into "", so Split always has a string; an empty list then
            ' yields one empty pattern.
            Value += ""
            pExtensionToThemes = Value
            pExtensionToThemesArr = Value.Split(CChar(";"))
        End Set
    End Property

    <DisplayName("Anzeigename"), Category("Thema")> _
    Public Property DisplayName() As String
        Get
            Return pDisplayName
        End Get
        Set(ByVal Value As String)
            pDisplayName = Value
        End Set
    End Property

    <DisplayName("Kurzname"), Category("Thema")> _
    Public Property ShortName() As String
        Get
            Return pShortName
        End Get
        Set(ByVal Value As String)
            pShortName = Value
        End Set
    End Property

    <DisplayName("Beschreibung"), Category("Thema")> _
    Public Property Description() As String
        Get
            Return pDesc
        End Get
        Set(ByVal Value As String)
            pDesc = Value
        End Set
    End Property

    <DisplayName("Recht"), Category("Thema")> _
    Public Property RightName() As String
        Get
            Return pRightName
        End Get
        Set(ByVal Value As String)
            pRightName = Value
        End Set
    End Property

    ''' <summary>
    ''' The setter rebuilds the script compiler at once, so the next RunUserFunction call uses the
    ''' new source.
    ''' </summary>
    <Browsable(False)> _
    Public Property UserDefinedFunctions() As String
        Get
            Return pUserFunctions
        End Get
        Set(ByVal value As String)
            pUserFunctions = value
            InitCompiler()
        End Set
    End Property

    ''' <summary>
    ''' Fixed label for the grid; the attached editor type does the editing.
    ''' </summary>
    <Category("Dynamischer Code"), DisplayName("Benutzerdefinierte Funktionen"), Editor(GetType(TORTERIOThemeUserFunctionsEditor), GetType(System.Drawing.Design.UITypeEditor))> _
    Public Property UserDefinedFunctionsEdit() As String
        Get
            Return "Benutzerdefinierte Funktionen..."
        End Get
        Set(ByVal value As String)
        End Set
    End Property

    <Browsable(False)> _
    Public Property Queries() As ArrayList
        Get
            Return pQueries
        End Get
        Set(ByVal value As ArrayList)
            pQueries = value
        End Set
    End Property

    ''' <summary>
    ''' Fixed label for the grid; the attached editor type edits the query list.
    ''' </summary>
    <Editor(GetType(TORTERIOThemeQueryEditor), GetType(System.Drawing.Design.UITypeEditor)), Category("Daten"), DisplayName("Abfragen")> _
    Public Property QueriesEdit() As String
        Get
            Return "Abfragen..."
        End Get
        Set(ByVal value As String)
        End Set
    End Property

    <Browsable(False)> Public ReadOnly Property ThemeName() As String
        Get
            Return pName
        End Get
    End Property

    ''' <summary>
    ''' Returns the live change log list rather than a copy made here.
    ''' </summary>
    <Browsable(False)> Public ReadOnly Property AEList() As ArrayList
        Get
            Return pAEList
        End Get
    End Property

    <Browsable(False)> Public Property GraphNode() As TORTERIOGraphNode
        Get
            Return pGraphNode
        End Get
        Set(ByVal Value As TORTERIOGraphNode)
            pGraphNode = Value
        End Set
    End Property

    ''' <summary>
    ''' Shared across every theme instance in the process.
    ''' </summary>
    Public Shared Property CurrentCategory() As String
        Get
            Return pCurrentCategory
        End Get
        Set(ByVal Value As String)
            pCurrentCategory = Value
        End Set
    End Property

    ''' <summary>
    ''' Holds one delegate; assigning replaces whatever handler chain was stored before.
    ''' </summary>
    <Browsable(False)> Public Property CategoryChangedEventHander() As EventHandler
        Get
            Return pCategoriesChanged
        End Get
        Set(ByVal Value As EventHandler)
            pCategoriesChanged = Value
        End Set
    End Property
#End Region

#Region "Methods"
    ''' <summary>
    ''' Raises the handler with this theme as sender and empty EventArgs; does nothing when no
    ''' handler is set.
    ''' </summary>
    Public Sub NotifyCategoryChangedSubscribers()
        If pCategoriesChanged IsNot Nothing Then
            pCategoriesChanged.Invoke(Me, New System.EventArgs)
        End If
    End Sub
#End Region

#Region "Methods"
    'Public Methods
    Public Sub New()
        ' For a new instance pName and pUserFields are still Nothing, so UpdateThemeFieldColumns
        ' makes no change here; the same check in OnDeserialization is where the migration takes
        ' effect.
        If pThemeDataTableLastChangeDate <> ThemeFieldCols.LastChangeDate Then

            UpdateThemeFieldColumns()

        End If
    End Sub

    Public Sub New(ByVal Name As String)
        ' With a Nothing or empty name the theme gets no creation stamp, no name and no field or
        ' thematic tables, so later calls that read pUserFields or pThematics need a named theme.
        If Name IsNot Nothing AndAlso Name.Length > 0 Then
            SetCreateInfo()
            pName = Name
            InitTheme()
        End If
    End Sub

    ''' <summary>
    ''' Creates empty field and thematic tables with the current column set. The MaxLength limits
    ''' make longer values throw when assigned later. Any exception here is swallowed, which can
    ''' leave the tables only partly built.
    ''' </summary>
    Private Sub InitTheme()
        pUserFields = New DataTable
        Try
            Dim ClName As DataColumn
            ClName = pUserFields.Columns.Add(ThemeFieldCols.Name, GetType(String))
            ClName.MaxLength = 100
            ClName = pUserFields.Columns.Add(ThemeFieldCols.Description, GetType(String))
            ClName.MaxLength = 100
            ClName = pUserFields.Columns.Add(ThemeFieldCols.Type, GetType(String))
            ClName.MaxLength = 150
            ClName = pUserFields.Columns.Add(ThemeFieldCols.TypeInt, GetType(String))
            ClName.MaxLength = 250
            ClName = pUserFields.Columns.Add(ThemeFieldCols.CreateUser, GetType(String))
            ClName.MaxLength = 100
            ClName = pUserFields.Columns.Add(ThemeFieldCols.CreateTime, GetType(String))
            ClName.MaxLength = 20
            ClName = pUserFields.Columns.Add(ThemeFieldCols.Value, GetType(String))
            ClName.MaxLength = 20000
            ClName = pUserFields.Columns.Add(ThemeFieldCols.StdValue, GetType(String))
            ClName.MaxLength = 2000
            ClName = pUserFields.Columns.Add(ThemeFieldCols.ToolTip, GetType(Boolean))
            ClName = pUserFields.Columns.Add(ThemeFieldCols.Annotation, GetType(Boolean))
            ClName = pUserFields.Columns.Add(ThemeFieldCols.ReadOnlyF, GetType(Boolean))
            ClName = pUserFields.Columns.Add(ThemeFieldCols.Format, GetType(String))
            ClName.MaxLength = 250
            ClName = pUserFields.Columns.Add(ThemeFieldCols.FieldMultiply, GetType(String))
            ClName = pUserFields.Columns.Add(ThemeFieldCols.Category, GetType(String))
            ClName = pUserFields.Columns.Add(ThemeFieldCols.Editor, GetType(String))
            ClName = pUserFields.Columns.Add(ThemeFieldCols.DataSource, GetType(String))
            ClName = pUserFields.Columns.Add(ThemeFieldCols.DataBinding, GetType(String))
            ClName.MaxLength = 20000
            ' Integer key column, filled by AddField, ImportField and UpdateKeys.
            ClName = pUserFields.Columns.Add(ThemeFieldCols.Key, GetType(Integer))
            ClName = pUserFields.Columns.Add(ThemeFieldCols.DisplayName, GetType(String))
            ClName = pUserFields.Columns.Add(ThemeFieldCols.ThemeDataFieldName, GetType(String))
            ' ThematicsCols.Name is the same column name as ThemeFieldCols.Name.
            pThematics = New DataTable
            ClName = pThematics.Columns.Add(ThematicsCols.Name, GetType(String))
            ClName.MaxLength = 250
            ClName = pThematics.Columns.Add(ThematicsCols.ThemeField, GetType(String))
            ClName.MaxLength = 250
            ClName = pThematics.Columns.Add(ThematicsCols.OperatorF, GetType(String))
            ClName.MaxLength = 250
            ClName = pThematics.Columns.Add(ThematicsCols.Expression, GetType(String))
            ClName.MaxLength = 250
            ClName = pThematics.Columns.Add(ThematicsCols.Layer, GetType(String))
            ClName.MaxLength = 250
        Catch e As Exception

        End Try
    End Sub

    ''' <summary>
    ''' This sub makes shure to that all columns are created in the FieldDataTable (in case of downwards compatibility XML errors)
    ''' </summary>
    ''' <remarks></remarks>
    Private Sub UpdateThemeFieldColumns()
        ' Adds columns missing from field tables saved with an older column set, so code that
        ' reads these columns by name finds them. It acts only on named themes whose tables exist.
        If ThemeName IsNot Nothing Then
            If pUserFields IsNot Nothing Then
                ' DataColumnCollection.Item(String) returns Nothing for an unknown name, so only
                ' absent columns are added and existing columns keep their data.
                If pUserFields.Columns.Item(ThemeFieldCols.Category) Is Nothing Then pUserFields.Columns.Add(ThemeFieldCols.Category, GetType(String))
                If pUserFields.Columns.Item(ThemeFieldCols.Editor) Is Nothing Then pUserFields.Columns.Add(ThemeFieldCols.Editor, GetType(String))
                If pUserFields.Columns.Item(ThemeFieldCols.DataSource) Is Nothing Then pUserFields.Columns.Add(ThemeFieldCols.DataSource, GetType(String))
                If pUserFields.Columns.Item(ThemeFieldCols.DataBinding) Is Nothing Then
                    Dim c As DataColumn = pUserFields.Columns.Add(ThemeFieldCols.DataBinding, GetType(String))
                    c.MaxLength = 20000
                End If
                If pUserFields.Columns.Item(ThemeFieldCols.Key) Is Nothing Then pUserFields.Columns.Add(ThemeFieldCols.Key, GetType(Integer))
                If pUserFields.Columns.Item(ThemeFieldCols.FieldMultiply) Is Nothing Then pUserFields.Columns.Add(ThemeFieldCols.FieldMultiply, GetType(String))
                If Not pUserFields.Columns.Contains(ThemeFieldCols.DisplayName) Then pUserFields.Columns.Add(ThemeFieldCols.DisplayName, GetType(String))
                If Not pUserFields.Columns.Contains(ThemeFieldCols.ThemeDataFieldName) Then pUserFields.Columns.Add(ThemeFieldCols.ThemeDataFieldName, GetType(String))
                If pUserFields.Columns.Contains(ThemeFieldCols.StdValue) Then
                    pUserFields.Columns.Item(ThemeFieldCols.StdValue).MaxLength = 2000
                End If
            End If
        End If
        If ThemeName IsNot Nothing Then
            If pThematics IsNot Nothing Then
                ' Thematic columns stored under the older names are removed together with their
                ' values; then the current ThematicsCols columns are added empty if missing.
                If pThematics.Columns.Item("FieldThemeField") IsNot Nothing Then pThematics.Columns.Remove("FieldThemeField")
                If pThematics.Columns.Item("FieldOperator") IsNot Nothing Then pThematics.Columns.Remove("FieldOperator")
                If pThematics.Columns.Item("FieldExpression") IsNot Nothing Then pThematics.Columns.Remove("FieldExpression")
                If pThematics.Columns.Item("FieldLayer") IsNot Nothing Then pThematics.Columns.Remove("FieldLayer")
                If pThematics.Columns.Item(ThematicsCols.ThemeField) Is Nothing Then pThematics.Columns.Add(ThematicsCols.ThemeField, GetType(String))
                If pThematics.Columns.Item(ThematicsCols.OperatorF) Is Nothing Then pThematics.Columns.Add(ThematicsCols.OperatorF, GetType(String))
                If pThematics.Columns.Item(ThematicsCols.Expression) Is Nothing Then pThematics.Columns.Add(ThematicsCols.Expression, GetType(String))
                If pThematics.Columns.Item(ThematicsCols.Layer) Is Nothing Then pThematics.Columns.Add(ThematicsCols.Layer, GetType(String))
            End If
        End If
        ' Runs even when the migration above was skipped, giving any unkeyed field rows a key.
        UpdateKeys()
    End Sub

    ''' <summary>
    ''' Gives each field row whose Key is null the next number. With pLastKey 5 and two unkeyed
    ''' rows, they get 6 and 7 and pLastKey ends at 7. Rows that already have keys are left alone,
    ''' and pLastKey is not raised to match them.
    ''' </summary>
    Private Sub UpdateKeys()
        If pUserFields IsNot Nothing Then
            For Each dr As DataRow In pUserFields.Rows
                If dr.Item(ThemeFieldCols.Key) Is DBNull.Value Then
                    dr.Item(ThemeFieldCols.Key) = pLastKey + 1
                    pLastKey += 1
                End If
            Next
        End If
    End Sub
    '''<summary>This function searches for a theme field by name and returns the DataRow which represents the field</summary>
    '''<param name="Name">Name of the searched theme field</param>
    '''<returns>DataRow which represents the theme field if available, otherwise Nothing</returns>
    Public Function GetField(ByVal Name As String) As DataRow
        Dim dr As DataRow
        ' Match is case-insensitive through ToUpper, and the first matching row wins; Nothing is
        ' returned when no row matches.
        GetField = Nothing
        For Each dr In pUserFields.Rows
            If dr.Item(ThemeFieldCols.Name).ToString.ToUpper = Name.ToUpper Then
                GetField = dr
                Exit For
            End If
        Next
    End Function
    '''<summary>Use this function as the only way you add fields to the FieldTable otherwise sync information can't be updated</summary>
    '''<param name="dr">DataRow to add. Contains all field properties</param>
    '''<remarks>When you add deleted fields, id will reappear, no electronical undelete is needed (No FieldState.Removed from the AEList)</remarks>
    Public Sub AddField(ByRef dr As DataRow)
        ' Re-adding a name logged as deleted drops that Deleted entry, so SyncTheme does not strip
        ' the field from nodes again.
        If IsFieldDeleted(CType(dr.Item(ThemeFieldCols.Name), String)) Then RemoveFromDeleted(CType(dr.Item(ThemeFieldCols.Name), String))
        ' A re-added name always gets a fresh key, so it is not linked to the rename history of
        ' the old key.
        dr.Item(ThemeFieldCols.Key) = pLastKey + 1
        ' For key 7 and name "Width" the entry is "Added;7;Width".
        pAEList.Add(FieldStates.Added & ";" & dr.Item(ThemeFieldCols.Key) & ";" & dr.Item(ThemeFieldCols.Name))
        pLastKey += 1
        ' DataRowCollection.Add only accepts a row that belongs to no other table, normally one
        ' made by pUserFields.NewRow.
        pUserFields.Rows.Add(dr)
        SetAEInfo()
    End Sub

    ''' <summary>
    ''' Like AddField, but ImportRow copies the row, so it may come from another table. The key is
    ''' written into the source row first so the copy carries it, and the source row keeps that key.
    ''' </summary>
    Public Sub ImportField(ByRef dr As DataRow)
        If IsFieldDeleted(CType(dr.Item(ThemeFieldCols.Name), String)) Then RemoveFromDeleted(CType(dr.Item(ThemeFieldCols.Name), String))
        dr.Item(ThemeFieldCols.Key) = pLastKey + 1
        pAEList.Add(FieldStates.Added & ";" & dr.Item(ThemeFieldCols.Key) & ";" & dr.Item(ThemeFieldCols.Name))
        pLastKey += 1
        pUserFields.ImportRow(dr)
        SetAEInfo()
    End Sub

    ''' <summary>
    ''' This function removes a field from the FieldTable. Use this function only so your sync information in not outdated.
    ''' </summary>
    ''' <param name="dr">Field record to remove</param>
    ''' <remarks></remarks>
    Public Sub RemoveField(ByVal dr As DataRow)
        ' Deleted entries hold only the name, e.g. "Deleted;Width"; IsFieldDeleted and GetDeleted
        ' read the text after the last ";".
        pAEList.Add(FieldStates.Deleted & ";" & dr.Item(ThemeFieldCols.Name))
        pUserFields.Rows.Remove(dr)
        SetAEInfo()
    End Sub

    ''' <summary>
    ''' Matches with = rather than GetField's upper-case comparison. The row is removed inside the
    ''' loop and Exit For follows at once, so enumeration does not go on over the changed
    ''' collection. SetAEInfo runs even when no row matched.
    ''' </summary>
    Public Sub RemoveField(ByVal FieldName As String)
        If pUserFields IsNot Nothing AndAlso pUserFields.Rows.Count > 0 Then
            For Each dr As DataRow In pUserFields.Rows
                If dr.Item(ThemeFieldCols.Name) = FieldName Then
                    pAEList.Add(FieldStates.Deleted & ";" & dr.Item(ThemeFieldCols.Name))
                    pUserFields.Rows.Remove(dr)
                    Exit For
                End If
            Next
            SetAEInfo()
        End If
    End Sub
    '''<summary>Rename a field of the FieldTable. Use this sub because so the sync information remains consistent</summary>
    '''<param name="OldName">Name of the field which should be renamed</param>
    '''<param name="NewName">New name of the field</param>
    '''<returns>True, if field exist and could be renamed, otherwise False</returns>
    Public Function RenameField(ByVal OldName As String, ByVal NewName As String) As Boolean
        Dim dr As DataRow = GetField(OldName)
        RenameField = False
        ' Allowed when NewName is non-empty and either unused or resolving to the same row. Since
        ' GetField ignores case, this permits a case-only change such as "width" to "Width".
        If dr IsNot Nothing AndAlso NewName <> "" AndAlso (GetField(NewName) Is Nothing OrElse GetField(NewName) Is dr) Then
            ' Logged before the name changes, e.g. "Renamed;4;Len"; SyncTheme looks up old names
            ' by key to find values still stored under them on nodes.
            pAEList.Add(FieldStates.Renamed & ";" & dr.Item(ThemeFieldCols.Key) & ";" & OldName)
            dr.Item(ThemeFieldCols.Name) = NewName
            RenameField = True
        End If
    End Function

    ''' <summary>
    ''' Maps theme type strings to CLR types. PropertyField has no branch body, so it and any
    ''' unknown string fall through to String.
    ''' </summary>
    Public Shared Function GetTypeFromThemeType(ByVal ThemeTyp As String) As Type
        ' This function gives back the CLR type given by the TORTERIO theme typ
        Select Case ThemeTyp
            Case ThemeFieldDataTyp.Number
                Return GetType(Integer)
            Case ThemeFieldDataTyp.RealNumber
                Return GetType(Double)
            Case ThemeFieldDataTyp.VarChar
                Return GetType(String)
            Case ThemeFieldDataTyp.SuggestionField
                Return GetType(String)
            Case ThemeFieldDataTyp.ChoiceField
                Return GetType(String)
            Case ThemeFieldDataTyp.PropertyField
        End Select
        Return GetType(String)
    End Function

    ''' <summary>
    ''' Categories are keyed by their Name. An exception from Add is swallowed, and SetAEInfo is
    ''' then skipped.
    ''' </summary>
    Public Sub AddCategory(ByVal Cat As TORTERIOCategory)
        Try
            pCategories.Add(Cat, Cat.Name)
            SetAEInfo()
        Catch ex As Exception

        End Try
    End Sub

    Public Sub RemoveCategory(ByVal Cat As TORTERIOCategory)
        ' Removal is by Cat.Name. The following Cat = Nothing only clears the ByVal parameter.
        pCategories.Remove(Cat.Name)
        Cat = Nothing
        SetAEInfo()
    End Sub

    ''' <summary>
    ''' Returns True after a rename. Equal names fall through to the function's default value,
    ''' False, and any exception also gives False. Changing the key and then setting Name keeps the
    ''' two equal, which RemoveCategory relies on.
    ''' </summary>
    Public Function RenameCategory(ByVal OldName As String, ByVal NewName As String) As Boolean
        Try
            If OldName <> NewName Then
                pCategories.ChangeKey(OldName, NewName)
                CType(pCategories.Item(NewName), TORTERIOCategory).Name = NewName
                SetAEInfo()
                Return True
            End If
        Catch ex As Exception

            Return False
        End Try
    End Function

#Region "Thematics"
    <Browsable(False)> _
    Public Property ThematicsLayer() As TORTERIOCollections.TORTERIOHashArrayList
        Get
            Return pThematicLayers
        End Get
        Set(ByVal Value As TORTERIOCollections.TORTERIOHashArrayList)
            pThematicLayers = Value
        End Set
    End Property

    ''' <summary>
    ''' SetAEInfo runs before any check. When a layer with the rule's name already exists, nothing
    ''' is added and False is returned. TRow must be addable to pThematics, normally by coming from
    ''' pThematics.NewRow. The new layer is created against the current document's LayerManager.
    ''' </summary>
    Public Function AddThematic(ByRef TRow As DataRow) As Boolean
        SetAEInfo()
        If pThematicLayers Is Nothing Then pThematicLayers = New TORTERIOCollections.TORTERIOHashArrayList
        If pThematicLayers(TRow(ThematicsCols.Name).ToString) Is Nothing Then
            pThematics.Rows.Add(TRow)
            pThematicLayers.Add(New TORTERIOLayer(TRow(ThematicsCols.Name).ToString, Nothing, _
                TORTERIO.XMLStructure.XMLDocument.XMLDoc.CurrentXMLDoc.GraphDoc.LayerManager), TRow(ThematicsCols.Name).ToString)
            Return True
        End If
        Return False
    End Function

    Public Sub RemoveThematic(ByVal Thematic As String)
        Dim ThematicsRows() As DataRow
        Dim GBaseNames As New Specialized.StringCollection
        If (XMLDocument.XMLDoc.CurrentXMLDoc IsNot Nothing) AndAlso (XMLDocument.XMLDoc.CurrentXMLDoc.GraphDoc IsNot Nothing) Then
            ' Thematic shapes are named thematic name + base name and lie on the thematic's layer,
            ' so every graph object on that layer whose name starts with the thematic name is
            ' removed. Names are collected first and removed afterwards, so GraphObjects is not
            ' changed while it is being enumerated.
            For Each GBase As ISHGBase In XMLDocument.XMLDoc.CurrentXMLDoc.GraphDoc.GraphObjects
                If GBase.LayerName = Thematic AndAlso GBase.Name.StartsWith(Thematic) Then
                    GBaseNames.Add(GBase.Name)
                End If
            Next
            Dim e As Specialized.StringEnumerator = GBaseNames.GetEnumerator()
            While e.MoveNext()
                Dim GBaseName As String = e.Current
                XMLDocument.XMLDoc.CurrentXMLDoc.GraphDoc.RemoveGraphObject(GBaseName)
            End While
        End If
        ' The filter doubles single quotes, so a thematic named It's becomes FieldName='It''s'.
        ' Only the first matching rule row is deleted.
        ThematicsRows = pThematics.Select(ThematicsCols.Name & "='" & Replace(Thematic, "'", "''") & "'")
        If ThematicsRows.Length > 0 Then pThematics.Rows.Remove(ThematicsRows(0))
        pThematicLayers.Remove(Thematic)
    End Sub

    ''' <summary>
    ''' SetAEInfo runs even when the rename fails. Only the layer object's Name and its key in
    ''' pThematicLayers change; False is returned for an empty name or one already in use.
    ''' </summary>
    Public Function ChangeThematicsName(ByVal OldName As String, ByVal NewName As String) As Boolean
        SetAEInfo()
        If NewName <> "" AndAlso pThematicLayers(NewName) Is Nothing Then
            Dim l As TORTERIOLayer = pThematicLayers(OldName)
            l.Name = NewName
            pThematicLayers.ChangeKey(OldName, NewName)
            Return True
        End If
        Return False
    End Function

    ''' <summary>
    ''' This method syncronizes the themtically information of an theme with the map itself
    ''' </summary>
    ''' <remarks></remarks>
    Public Sub UpdateThematics(Optional ByVal GNode As TORTERIOGraphNode = Nothing, Optional ByVal OldValue As String = "", Optional ByVal NewValue As String = "")
        ' Nothing happens without a current document and graph document.
        If (XMLDocument.XMLDoc.CurrentXMLDoc IsNot Nothing) AndAlso (XMLDocument.XMLDoc.CurrentXMLDoc.GraphDoc IsNot Nothing) Then
            ' The root layer is created once, as a system layer; later calls reuse it.
            If XMLDocument.XMLDoc.CurrentXMLDoc.GraphDoc.LayerManager.GetLayer(ThematicsRootLayerDef) Is Nothing Then
                XMLDocument.XMLDoc.CurrentXMLDoc.GraphDoc.LayerManager.AddLayer(ThematicsRootLayerDef).SystemLayer = True
            End If
            Dim RootLayer As TORTERIOLayer = XMLDocument.XMLDoc.CurrentXMLDoc.GraphDoc.LayerManager.GetLayer(ThematicsRootLayerDef)
            If pThematicLayers Is Nothing Then
                pThematicLayers = New TORTERIOCollections.TORTERIOHashArrayList
            End If

            ' Each thematic layer is made a child of the root. A missing one is added with this
            ' theme's colour and alpha, locked and not inheriting. A layer of that name found
            ' elsewhere in the tree is removed and added again under the root.
            For Each ly As TORTERIOLayer In pThematicLayers
                If XMLDocument.XMLDoc.CurrentXMLDoc.GraphDoc.LayerManager.GetLayer(ly.Name) Is Nothing Then
                    Dim l As TORTERIOLayer = XMLDocument.XMLDoc.CurrentXMLDoc.GraphDoc.LayerManager.AddLayer(ly.Name, RootLayer.Name)
                    If l IsNot Nothing Then
                        l.InheritFromParent = False
                        l.Color = ly.Color
                        l.Alpha = ly.Alpha
                        l.Locked = True
                    End If
                Else
                    Dim ll As TORTERIOLayer = XMLDocument.XMLDoc.CurrentXMLDoc.GraphDoc.LayerManager.GetLayer(ly.Name)
                    If ll.ParentLayer Is Nothing OrElse ll.ParentLayer.Name <> RootLayer.Name Then
                        XMLDocument.XMLDoc.CurrentXMLDoc.GraphDoc.LayerManager.RemoveLayer(ll.Name)
                        Dim l As TORTERIOLayer = XMLDocument.XMLDoc.CurrentXMLDoc.GraphDoc.LayerManager.AddLayer(ll.Name, RootLayer.Name)
                        l.InheritFromParent = False
                        l.Color = ly.Color
                        l.Alpha = ly.Alpha
                        l.Locked = True
                    End If
                End If
            Next

            ' Processes the given node alone, or else every graph node of the current document;
            ' only nodes whose theme has this theme's name are touched.
            Dim NodeList As ArrayList
            If GNode IsNot Nothing Then
                NodeList = New ArrayList
                NodeList.Add(GNode)
            Else
                NodeList = XMLDocument.XMLDoc.CurrentXMLDoc.GraphNodes
            End If
            Dim Success As Boolean = False
            For Each Node As TORTERIOGraphNode In NodeList
                If Node IsNot Nothing AndAlso Node.Theme IsNot Nothing AndAlso Node.Theme.ThemeName = ThemeName Then
                    For Each dr As DataRow In pThematics.Rows
                        ' The node's value is looked up by the rule's ThemeField column.
                        Dim FieldVal As Object = Node.ThemeFieldValColl.Item(dr.Item(ThematicsCols.ThemeField))
                        Dim CompVal As Object = dr.Item(ThematicsCols.Expression)
                        ' When the field value or the expression is missing, the rule is skipped
                        ' entirely, so any shape drawn earlier stays on the map.
                        If FieldVal IsNot Nothing AndAlso FieldVal IsNot DBNull.Value AndAlso CompVal IsNot DBNull.Value Then
                            ' Reset per rule, so one rule's result does not carry into the next.
                            Success = False
                            Try
                                ' Upper-casing lets "wie" match "WIE". An unknown operator leaves
                                ' Success False, so the old shape is removed and not redrawn.
                                Select Case dr.Item(ThematicsCols.OperatorF).ToString.ToUpper
                                    Case "<"
                                        Try
                                            ' Both sides pass through MyVal with 0 as its second
                                            ' argument; if that throws, the inner Try leaves
                                            ' Success False.
                                            If MyVal(CStr(FieldVal), 0) < MyVal(CStr(CompVal), 0) Then Success = True
                                        Catch ex As Exception

                                        End Try
                                    Case ">"
                                        Try
                                            If MyVal(CStr(FieldVal), 0) > MyVal(CStr(CompVal), 0) Then Success = True
                                        Catch ex As Exception

                                        End Try
                                    Case "="
                                        Try
                                            ' = and <> compare the two objects late-bound, without
                                            ' the MyVal step.
                                            If FieldVal = CompVal Then Success = True
                                        Catch ex As Exception

                                        End Try
                                    Case "<>"
                                        Try
                                            If FieldVal <> CompVal Then Success = True
                                        Catch ex As Exception

                                        End Try
                                    Case "WIE"
                                        Try
                                            ' Like with the expression as the pattern: "Main*"
                                            ' matches a field value of "Main Street".
                                            If FieldVal Like CompVal Then Success = True
                                        Catch ex As Exception

                                        End Try
                                End Select
                                ' First remove the current object (only if exist)
                                RemoveThematicObject(XMLDocument.XMLDoc.CurrentXMLDoc.GraphDoc, Node.GElement, CStr(dr.Item(ThematicsCols.Name)))

                                ' Now we paint the new object (if needed)
                                If Success = True Then
                                    ' The layer is found by the rule's name; it exists only if a
                                    ' layer of that name was set up from pThematicLayers above.
                                    Dim l As TORTERIOLayer = XMLDocument.XMLDoc.CurrentXMLDoc.GraphDoc.LayerManager.GetLayer(CStr(dr.Item(ThematicsCols.Name)))
                                    AddThematicObject(XMLDocument.XMLDoc.CurrentXMLDoc.GraphDoc, Node.GElement, l, CStr(dr.Item(ThematicsCols.Name)))
                                End If
                            Catch ex As Exception

                            End Try
                        End If
                    Next
                End If
            Next
        End If
    End Sub

    ''' <summary>
    ''' Handles only polyline bases. Draws a closed, filled copy of the base's points named thematic
    ''' name plus base name, on the target layer, with the base as parent; thematic "High" on base
    ''' "P12" gives "HighP12". Nothing is drawn when that name already exists.
    ''' </summary>
    Private Sub AddThematicObject(ByRef GraphDoc As ISHGDocument, ByRef Base As Object, ByRef TargetLayer As TORTERIOLayer, ByVal ThematicName As String)
        SetAEInfo()
        Dim GPol As ISHGPolyLine
        ' Compares the runtime type's name with the type name string; any other base type matches
        ' no case, so no shape is drawn.
        Select Case Base.GetType.ToString
            Case GetType(ISHGPolyLine).ToString
                If GraphDoc.GraphObjects(ThematicName & CType(Base, ISHGBase).Name) Is Nothing Then
                    ' DropNotifySubscribers is True only while the shape is created and set up,
                    ' and is set back to False afterwards.
                    GraphDoc.DropNotifySubscribers = True
                    GPol = GraphDoc.AddPolyLine(ThematicName & CType(Base, ISHGBase).Name, CType(Base, ISHGPolyLine).Points)
                    GPol.Parent = Base
                    GPol.LayerName = TargetLayer.Name
                    GPol.Filled = True
                    GPol.Closed = True
                    GraphDoc.DropNotifySubscribers = False
                End If
        End Select
    End Sub

    ''' <summary>
    ''' Finds the shape by the same thematic-plus-base name as AddThematicObject, removes it from
    ''' the collection and disposes it; SetAEInfo runs only when something was removed.
    ''' </summary>
    Private Sub RemoveThematicObject(ByRef GraphDoc As ISHGDocument, ByRef Base As Object, ByVal ThematicName As String)
        Dim GRemove As ISHGBase = GraphDoc.GraphObjects(ThematicName & CType(Base, ISHGBase).Name)
        If GRemove IsNot Nothing Then
            SetAEInfo()
            GraphDoc.GraphObjects.Remove(GRemove.Name)
            CType(GRemove, IDisposable).Dispose()
            GRemove = Nothing
        End If
    End Sub
#End Region

#Region "Clone Theme"
    ''' <summary>
    ''' The copy gets only the name and a copy of the field table with its rows; categories,
    ''' thematics, queries, functions, the change log and pLastKey are not copied. New(Name) gives
    ''' it a fresh creation stamp.
    ''' </summary>
    Public Function Clone() As TORTERIOTheme
        Dim T As New TORTERIOTheme(pName)
        T.FieldTable = pUserFields.Copy
        Return T
    End Function
#End Region

    ''' <summary>
    ''' Brings a node's field values in line with the theme's fields using the change log. If field
    ''' key 4 was renamed from "Len" to "Length" and the node still holds "Len" = "12", it ends with
    ''' "Length" = "12". Names of fields added since get a Nothing value, and deleted names are
    ''' removed.
    ''' </summary>
    Public Shared Sub SyncTheme(ByVal Node2Sync As TORTERIOGraphNode, ByVal ThemeRoot As TORTERIOTheme)
        Dim Values As New Specialized.NameValueCollection
        Dim Deleted As ArrayList
        Dim DocFields As New Specialized.NameValueCollection
        Dim NodeFields As New Hashtable
        Values = Node2Sync.ThemeFieldValColl
        ' NodeFields is a snapshot of the node's keys taken before any change, and every later
        ' check uses it.
        For Each key As String In Values.Keys
            NodeFields.Add(key, key)
        Next
        For Each dr As DataRow In ThemeRoot.FieldTable.Rows
            DocFields.Add(CType(dr.Item(ThemeFieldCols.Name), String), CType(dr.Item(ThemeFieldCols.Name), String))
        Next
        For Each dr As DataRow In ThemeRoot.FieldTable.Rows
            Dim FieldName As String = CType(dr.Item(ThemeFieldCols.Name), String)
            If Not NodeFields.ContainsKey(FieldName) Then
                ' Neuer Schlüssel
                Dim OldFieldNames As ArrayList = ThemeRoot.GetOldFieldNames(CType(dr.Item(ThemeFieldCols.Key), Integer))
                Dim success As Boolean = False
                ' The first old name found on the node wins, in log order; its value moves to the
                ' current name as a string.
                For Each ofn As String In OldFieldNames
                    If NodeFields.ContainsKey(ofn) Then
                        Dim value As Object = Values(ofn)
                        Values.Remove(ofn)
                        Values.Add(FieldName, CType(value, String))
                        success = True
                        Exit For
                    End If
                Next
                ' No old name was present on the node, so the field is treated as new.
                If success = False Then
                    ' Neues Feld
                    Values.Add(FieldName, Nothing)
                End If
            End If
        Next
        ' A deleted name is removed only if the node had it in the snapshot.
        Deleted = ThemeRoot.GetDeleted
        For Each FieldName As String In Deleted
            ' Gelöschte Felder
            If NodeFields.ContainsKey(FieldName) Then Values.Remove(FieldName)
        Next
    End Sub

    ''' <summary>
    ''' The ";" on both sides of the key keeps key 3 from matching "Renamed;13;Len".
    ''' </summary>
    Public Function IsFieldRenamed(ByVal Key As Integer) As Boolean
        For Each s As String In pAEList
            If s.Contains(FieldStates.Renamed & ";") Then
                If s.Contains(";" & Key & ";") Then
                    Return True
                End If
            End If
        Next
        Return False
    End Function

    ''' <summary>
    ''' Only Deleted entries are checked, and the name must equal the text after the last ";"
    ''' exactly.
    ''' </summary>
    Public Function IsFieldDeleted(ByVal Name As String) As Boolean
        For Each s As String In pAEList
            If s.Contains(FieldStates.Deleted & ";") Then
                If s.Substring(s.LastIndexOf(";") + 1) = Name Then
                    Return True
                End If
            End If
        Next
        Return False
    End Function

    Public Sub RemoveFromDeleted(ByVal Name As String)
        ' ArrayList.Remove drops only the first entry equal to the string, so a name logged as
        ' deleted twice still counts as deleted afterwards.
        pAEList.Remove(FieldStates.Deleted & ";" & Name)
    End Sub

    ''' <summary>
    ''' Returns the names of all Deleted entries in log order, duplicates included.
    ''' </summary>
    Public Function GetDeleted() As ArrayList
        Dim DelStrings As New ArrayList
        Dim Str As String
        For Each Str In pAEList
            If Str.Contains(FieldStates.Deleted & ";") Then
                DelStrings.Add(Str.Substring(Str.LastIndexOf(";") + 1))
            End If
        Next
        Return DelStrings
    End Function

    ''' <summary>
    ''' This function returns the old field name/s for a Key value. The ArrayList can contain more as one rename value.
    ''' </summary>
    ''' <param name="Key">Key of the theme field (stored in Categories, pAEList and FieldTable)</param>
    ''' <returns>ArrayList of all old names of a spefic key.</returns>
    ''' <remarks>ArrayList contains name in reverse order (latest name at beginning)</remarks>
    Public Function GetOldFieldNames(ByVal Key As Integer) As ArrayList
        ' Collects the name part of every Renamed entry whose key matches, in the order the
        ' renames were logged.
        Dim OldNames As New ArrayList
        Dim Str As String
        For Each Str In pAEList
            If Str.Contains(FieldStates.Renamed & ";") Then
                If Str.Contains(";" & Key & ";") Then
                    OldNames.Add(Str.Substring(Str.LastIndexOf(";") + 1))
                End If
            End If
        Next
        Return OldNames
    End Function

    ''' <summary>
    ''' Tests the theme name against each pattern with Like: with "Road*;Rail", "RoadMain" returns
    ''' True. When no pattern matches the loop ends and the function returns its default, False.
    ''' </summary>
    Public Function ExtendsTheme(ByVal Theme As String) As Boolean
        If pExtensionToThemesArr Is Nothing Then Return False
        For Each Pattern As String In pExtensionToThemesArr
            If Theme Like Pattern Then Return True
        Next
    End Function

    Private Sub InitCompiler()
        ' Builds the engine from the current pUserFunctions text with "Main" as its entry name.
        pComiler = New CompileEngine(pUserFunctions, LanguageType.SMALL_BASIC, "Main", True, False)
    End Sub

    ''' <summary>
    ''' Runs a user function. The engine's user objects are cleared and refilled on every call, so
    ''' scripts see the current documents, project, node and base. Params is a comma-separated list
    ''' of field names, each replaced by the node's value: "Width,Height" passes those two values,
    ''' empty entries are dropped, and an empty string passes Nothing. Any exception returns
    ''' Nothing, the same as a function that returns Nothing.
    ''' </summary>
    Public Function RunUserFunction(ByVal FuncName As String, ByVal Node As TORTERIOGraphNode, ByVal GBase As ISHGBase, ByVal Params As String) As Object
        Try
            ' The compiler is missing after deserialization because its field is NonSerialized, so
            ' it is built here on demand.
            If pComiler Is Nothing Then InitCompiler()
            pComiler.UserObjects.Clear()
            pComiler.UserObjects.Add("MAIN_XMLDOC", XMLDocument.XMLDoc.MainXMLDoc)
            pComiler.UserObjects.Add("CURRENT_XMLDOC", XMLDocument.XMLDoc.CurrentXMLDoc)
            pComiler.UserObjects.Add("GDOC", XMLDocument.XMLDoc.CurrentXMLDoc.GraphDoc)
            pComiler.UserObjects.Add("NODE", Node)
            pComiler.UserObjects.Add("GBASE", GBase)
            pComiler.UserObjects.Add("PROJECT", XMLProject.ActiveProject)

            Dim theParams() As String
            Dim param() As Object = Nothing
            Dim i As Integer
            If Params <> String.Empty Then
                theParams = Params.Split(New Char() {CChar(",")}, System.StringSplitOptions.RemoveEmptyEntries)
                ReDim param(theParams.Length - 1)
                For i = 0 To theParams.Length - 1
                    param(i) = Node.ThemeFieldValColl(theParams(i))
                Next i
            End If
            Return pComiler.RunInstance(FuncName, param)
        Catch ex As Exception
            Return Nothing
        End Try
    End Function
#End Region

#Region "IObjectSyncInfo Member"
    ''' <summary>
    ''' Stamps are strings in yyyyMMddHHmmss form, 14 digits with the year first, so they sort in
    ''' time order as plain text.
    ''' </summary>
    Private _CreateDateTime As String
    Private _CreateUser As String
    Private _CreateComputer As String
    Private _AEDateTime As String
    Private _AEUser As String
    Private _AEComputer As String
    Private _AEComment As String
    ''' <summary>
    ''' When True, SetAEInfo leaves the change stamp alone; SuspendAE sets it and ResumeAE clears
    ''' it.
    ''' </summary>
    Private _AESuspended As Boolean = False

    Property AEComment() As String Implements IObjectSyncInfo.AEComment
        Get
            Return _AEComment
        End Get
        Set(ByVal value As String)
            _AEComment = value
        End Set
    End Property

    Property AEComputer() As String Implements IObjectSyncInfo.AEComputer
        Get
            Return _AEComputer
        End Get
        Set(ByVal value As String)
            _AEComputer = value
        End Set
    End Property

    Property AEDateTime() As String Implements IObjectSyncInfo.AEDateTime
        Get
            Return _AEDateTime
        End Get
        Set(ByVal value As String)
            _AEDateTime = value
        End Set
    End Property

    Property AEUser() As String Implements IObjectSyncInfo.AEUser
        Get
            Return _AEUser
        End Get
        Set(ByVal value As String)
            _AEUser = value
        End Set
    End Property

    Property CreateComputer() As String Implements IObjectSyncInfo.CreateComputer
        Get
            Return _CreateComputer
        End Get
        Set(ByVal value As String)
            _CreateComputer = value
        End Set
    End Property

    Property CreateDateTime() As String Implements IObjectSyncInfo.CreateDateTime
        Get
            Return _CreateDateTime
        End Get
        Set(ByVal value As String)
            _CreateDateTime = value
        End Set
    End Property

    Property CreateUser() As String Implements IObjectSyncInfo.CreateUser
        Get
            Return _CreateUser
        End Get
        Set(ByVal value As String)
            _CreateUser = value
        End Set
    End Property

    ''' <summary>
    ''' Records the change time, user and computer unless stamping is suspended.
    ''' </summary>
    Public Sub SetAEInfo() Implements IObjectSyncInfo.SetAEInfo
        If Not _AESuspended Then
            _AEDateTime = Format(Now, "yyyyMMddHHmmss")
            _AEUser = My.User.Name
            _AEComputer = My.Computer.Name
        End If
    End Sub

    ''' <summary>
    ''' Also calls SetAEInfo, so a new theme carries both a creation stamp and a change stamp unless
    ''' stamping is suspended.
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

#Region "ISerializable interface"
    ''' <summary>
    ''' Restores fields by name using the shared field map; stored entries with no matching field
    ''' are ignored. When the stored type name equals the field's type name the value is assigned
    ''' directly, otherwise GetValue converts it to the field's type. NonSerialized fields are
    ''' absent from the map, so they are not restored from the stream.
    ''' </summary>
    Public Sub New(ByVal info As System.Runtime.Serialization.SerializationInfo, ByVal context As System.Runtime.Serialization.StreamingContext)
        If m_TypeFieldInfo Is Nothing Then
            ' Klasseninfos ermitteln
            GetClassTypeInfos()
        End If
        ' über alle Serialisierungsinfos iterieren und
        ' Objekt wiederherstellen
        Dim entry As SerializationEntry
        For Each entry In info
            If m_TypeFieldInfo.ContainsKey(entry.Name) Then
                ' Use instance field setter to set value
                ' of object's instance field
                Dim fi As FieldInfo = CType(m_TypeFieldInfo.Item(entry.Name), FieldInfo)
                ' Only the short type names are compared, without namespaces.
                If entry.ObjectType.Name = fi.FieldType.Name Then
                    fi.SetValue(Me, entry.Value)
                Else
                    Dim v As Object = info.GetValue(entry.Name, fi.FieldType)
                    fi.SetValue(Me, v)
                End If
            End If
        Next

    End Sub

    ''' <summary>
    ''' Writes every collected instance field, public or private, under its field name.
    ''' </summary>
    Public Overridable Sub GetObjectData(ByVal info As System.Runtime.Serialization.SerializationInfo, ByVal context As System.Runtime.Serialization.StreamingContext) Implements System.Runtime.Serialization.ISerializable.GetObjectData
        If m_TypeFieldInfo Is Nothing Then
            GetClassTypeInfos()
        Else
            ' Klasseninfos sind bereits erstellt
        End If
        'alle Instanzvariablen speichern (und sub klassenvariablen ebenfals)
        Dim fi As FieldInfo
        For Each fi In m_TypeFieldInfo.Values
            ' Instanzvariable serialisieren
            info.AddValue(fi.Name, fi.GetValue(Me))

        Next
    End Sub

#End Region

#Region "IDeserializationCallbackInterface"
    ''' <summary>
    ''' Called once the whole object graph is deserialized, so the tables are complete when the
    ''' migration adds columns.
    ''' </summary>
    Public Overridable Sub OnDeserialization(ByVal sender As Object) Implements IDeserializationCallback.OnDeserialization
        If pThemeDataTableLastChangeDate <> ThemeFieldCols.LastChangeDate Then
            UpdateThemeFieldColumns()
        End If
    End Sub
#End Region

#Region "Private Methods"
    ''' <summary>
    ''' Collects public and non-public instance fields and skips those marked NonSerialized. The
    ''' result goes into a shared dictionary, so reflection runs only on first use in the process.
    ''' </summary>
    Private Sub GetClassTypeInfos()
        Dim t As Type = Me.GetType()
        ' Erzeuge ein FieldInfos-Array
        Dim fiArr As FieldInfo() = t.GetFields( _
            BindingFlags.Instance Or BindingFlags.Public Or _
            BindingFlags.NonPublic)

        ' FieldInfos in ein Dictionary übertragen
        m_TypeFieldInfo = New Dictionary(Of String, FieldInfo)()
        Dim i As Integer
        For i = 0 To fiArr.Length - 1
            'nur die Variablen übertragen, die nicht not serialized werden
            If Not fiArr(i).IsNotSerialized Then
                m_TypeFieldInfo.Add(fiArr(i).Name, fiArr(i))
            End If
        Next
    End Sub

    ' Diese Information sollte zwischen allen Instanzen dieser 
    ' Klasse geteilt werden und muss daher als statisches und
    ' privates Feld der Klasse gespeichert werden.
    <System.NonSerialized()> Private Shared m_TypeFieldInfo As Dictionary(Of String, FieldInfo)


    ''' <summary>
    ''' Column names for the field table. The dummy field exists because a Visual Basic structure
    ''' needs at least one instance member; all real members are shared.
    ''' </summary>
    Public Structure ThemeFieldCols
        Private dummy As Integer
        Public Shared Key As String = "Key"
        Public Shared Name As String = "FieldName"
        Public Shared DisplayName As String = "FieldDisplayName"
        Public Shared Description As String = "FieldDescription"
        Public Shared Type As String = "FieldType"
        Public Shared TypeInt As String = "FieldTypeInt"
        Public Shared CreateUser As String = "FieldCreateUser"
        Public Shared CreateTime As String = "FieldCreateTime"
        Public Shared Value As String = "FieldValue"
        Public Shared StdValue As String = "FieldStdValue"
        Public Shared ToolTip As String = "FieldToolTip"
        Public Shared Annotation As String = "FieldAnnotation"
        Public Shared ReadOnlyF As String = "FieldReadOnly"
        Public Shared Format As String = "FieldFormat"
        Public Shared FieldMultiply As String = "FieldMultiply"
        Public Shared Category As String = "FieldCategory"
        Public Shared Editor As String = "FieldEditor"
        Public Shared DataSource As String = "FieldDataSource"
        Public Shared DataBinding As String = "FieldDataBinding"
        Public Shared ThemeDataFieldName As String = "FieldThemeDataFieldName"
        ''' <summary>
        ''' Marker compared with pThemeDataTableLastChangeDate to decide whether
        ''' UpdateThemeFieldColumns runs.
        ''' </summary>
        Public Shared LastChangeDate As String = "20081015"
    End Structure

    ''' <summary>
    ''' Type strings stored in FieldTypeInt and compared by UpdateThemeDataTable and
    ''' GetTypeFromThemeType.
    ''' </summary>
    Public Structure ThemeFieldDataTyp
        Private dummy As Integer
        Public Shared Number As String = "Zahl"
        Public Shared RealNumber As String = "Kommazahl"
        Public Shared VarChar As String = "Zeichenfolge"
        Public Shared SuggestionField As String = "Vorschlagsfeld"
        Public Shared ChoiceField As String = "Auswahlfeld"
        Public Shared PropertyField As String = "Eigenschaftsfeld"
        Public Shared DBField As String = "Datenbankfeld"
        Public Shared CodeField As String = "Berechnungsfeld"
    End Structure

    ''' <summary>
    ''' Column names for the thematic rule table; Name uses the same column name as the field
    ''' table's FieldName.
    ''' </summary>
    Public Structure ThematicsCols
        Private dummy As Integer
        Public Shared Name As String = "FieldName"
        Public Shared ThemeField As String = "ThemeField"
        Public Shared OperatorF As String = "Operator"
        Public Shared Expression As String = "Expression"
        Public Shared Layer As String = "Layer"
    End Structure

    ''' <summary>
    ''' Prefixes of the pAEList entries, followed by ";".
    ''' </summary>
    Public Structure FieldStates
        Private dummy As Integer
        Public Shared Renamed As String = "Renamed"
        Public Shared Deleted As String = "Deleted"
        Public Shared Added As String = "Added"
    End Structure

#End Region

#Region "IKeyValue Members"

    ''' <summary>
    ''' The theme name serves as the key.
    ''' </summary>
    Public Function GetKey() As Object Implements IKeyValue.GetKey
        Return pName
    End Function

#End Region
End Class
