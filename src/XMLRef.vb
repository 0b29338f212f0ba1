''' <summary>
''' Holds the description of a file reference for editing in a property grid, with German display
''' names and two categories. Path gets a file-browse editor, PathRel and Name are shown read-only,
''' and XMLRootPath is hidden from the grid. All six properties are plain stores: nothing here
''' derives PathRel or XMLRootPath from Path. Instances can be created with a name alone or with a
''' name and path.
''' </summary>
<Serializable()> Public Class XMLRef

  Private pPath As String
  Private pPathRel As String
  Private pXMLRootPath As String
  Private pName As String
  Private pDesc As String
  Private pComment As String

  <System.ComponentModel.DisplayName("Verweisfad")> _
  <System.ComponentModel.Editor(GetType(TORTERIO.UIEditors.UIFileBrowse), GetType(System.Drawing.Design.UITypeEditor))> _
  <System.ComponentModel.Category("Verweis Eigenschaften")> _
  Public Property Path() As String
    Get
      Return pPath
    End Get
    Set(ByVal Value As String)
      pPath = Value
    End Set
  End Property

  ''' <summary>
  ''' Read-only applies only in the grid; code can still set it through the setter.
  ''' </summary>
  <System.ComponentModel.Category("Verweis Eigenschaften")> _
  <System.ComponentModel.DisplayName("Verweisfad relativ")> _
  <System.ComponentModel.ReadOnly(True)> _
  Public Property PathRel() As String
    Get
      Return pPathRel
    End Get
    Set(ByVal Value As String)
      pPathRel = Value
    End Set
  End Property

  ''' <summary>
  ''' Kept out of the grid but still stored and serialized with the other fields.
  ''' </summary>
  <System.ComponentModel.Browsable(False)> _
  Public Property XMLRootPath() As String
    Get
      Return pXMLRootPath
    End Get
    Set(ByVal Value As String)
      pXMLRootPath = Value
    End Set
  End Property

  ''' <summary>
  ''' Not editable in the grid, so the name normally comes from a constructor.
  ''' </summary>
  <System.ComponentModel.DisplayName("Name")> _
<System.ComponentModel.ReadOnly(True)> _
<System.ComponentModel.Category("Verweis Beschreibung")> _
Public Property Name() As String
    Get
      Return pName
    End Get
    Set(ByVal Value As String)
      pName = Value
    End Set
  End Property

  <System.ComponentModel.DisplayName("Beschreibung")> _
  <System.ComponentModel.Category("Verweis Beschreibung")> _
  Public Property Desc() As String
    Get
      Return pDesc
    End Get
    Set(ByVal Value As String)
      pDesc = Value
    End Set
  End Property

  <System.ComponentModel.Category("Verweis Beschreibung")> _
  <System.ComponentModel.DisplayName("Kommentar")> _
  Public Property Comment() As String
    Get
      Return pComment
    End Get
    Set(ByVal Value As String)
      pComment = Value
    End Set
  End Property

  ''' <summary>
  ''' Leaves Path, PathRel, Desc and Comment as Nothing.
  ''' </summary>
  Public Sub New(ByVal Name As String)
    Me.pName = Name
  End Sub

  Public Sub New(ByVal Name As String, ByVal Path As String)
    Me.pName = Name
    ' Goes through the Path setter, which only assigns pPath.
    Me.Path = Path
  End Sub

End Class
