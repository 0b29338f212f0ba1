''' <summary>
''' A saved view of a floor plan. Serializable, so every field is part of the serialized form,
''' including the hidden backing fields of auto properties. Renaming or retyping a field changes
''' what was stored before.
''' </summary>
<System.Serializable()> _
Public Class PlanDarstellung        
    Private m_Key As Guid
    Private m_Name As String
    Private m_Desc As String        
    Private m_Active As Boolean
    Private m_DisplayText As String
    Private m_Groups As List(Of Integer)
    Private m_Sort As String
    Private m_ActiveLayerSettings As List(Of String)  'die aktivierten Layer
    Private m_ActiveAnnotation As List(Of String)       'die aktivierten Annotationen
    ''' <summary>
    ''' Maps a symbol configuration (Guid, value) to the configuration shown in its place. Keys
    ''' compare by content, because Tuple equality compares both items.
    ''' </summary>
    Private m_SymbolRepresentations As Dictionary(Of Tuple(Of Guid, String), Tuple(Of Guid, String))

#Region "Eigenschaften"

    ''' <summary>
    ''' Gibt die oder setzt die User-ID des Erstellers der Darstellung
    ''' </summary>
    Public Property CreateUser As Integer

    ''' <summary>
    ''' Gibt den User-Name 
    ''' </summary>
    Public Property CreateUserName As String

    ''' <summary>
    ''' Gibt die oder setzt den Namen der Darstellung
    ''' </summary>        
    Public Property Name() As String
        Get
            Return m_Name
        End Get
        Set(ByVal value As String)
            m_Name = value
        End Set
    End Property

    ''' <summary>
    ''' Gibt die oder setzt den Schlüssel der Darstellung
    ''' </summary>        
    Public Property Key() As Guid
        Get
            Return m_Key
        End Get
        Set(ByVal value As Guid)
            m_Key = value
        End Set
    End Property

    ''' <summary>
    ''' gibt die oder setzt die Beschreibung
    ''' </summary>        
    Public Property Description() As String
        Get
            Return m_Desc
        End Get
        Set(ByVal value As String)
            m_Desc = value
        End Set
    End Property

    ''' <summary>
    ''' Gibt an ob die Darstellung aktiv ist oder nicht
    ''' </summary>
    Public Property Active() As Boolean
        Get
            Return m_Active
        End Get
        Set(ByVal value As Boolean)
            m_Active = value
        End Set
    End Property

    ''' <summary>
    ''' Anzeigename
    ''' </summary>
    Public Property DisplayText() As String
        Get
            Return m_DisplayText
        End Get
        Set(ByVal value As String)
            m_DisplayText = value
        End Set
    End Property

    ''' <summary>
    ''' Sort
    ''' </summary>
    Public Property Sort() As String
        Get
            Return m_Sort
        End Get
        Set(ByVal value As String)
            m_Sort = value
        End Set
    End Property

    ''' <summary>
    ''' Gibt die Benutzergruppen Ids an.
    ''' </summary>        
    Public Property Groups() As List(Of Integer)
        Get
            ' Unlike the list properties, this returns Nothing if Nothing was assigned.
            Return m_Groups
        End Get
        Set(ByVal value As List(Of Integer))
            m_Groups = value
        End Set
    End Property

    ''' <summary>
    ''' gibt an ob der Schlüsselwert und somit die Darstellung gespeichert ist.
    ''' </summary>        
    Public ReadOnly Property HasKey() As Boolean
        Get
            ' Guid.Empty counts as "no key". Any other value, even one not yet in the
            ' database, gives True.
            If m_Key <> Guid.Empty Then Return True Else Return False
        End Get
    End Property

    ''' <summary>
    ''' Gibt die Usergruppen als ganze String zurück. Mit ; getrennt
    ''' </summary>        
    Public ReadOnly Property GroupString() As String
        Get
            ' For {3, 7} the loop builds "3;7;" and the Trim gives "3;7". Nothing or an empty
            ' list gives "".
            Dim retval As String = ""
            If Not m_Groups Is Nothing AndAlso m_Groups.Count > 0 Then
                For Each item As Integer In m_Groups
                    retval &= item & ";"
                Next
            End If
            retval = retval.Trim(";"c)
            Return retval
        End Get
    End Property

    ''' <summary>
    ''' Kennzeichen, dass es sich um eine Systemdarstellung handelt
    ''' </summary>
    Public Property IsSystem As Boolean

#Region "Felder für die Darstellung von Annotationen"

    ''' <summary>
    ''' Information, ob Annotationen grundsätzlich ein- oder ausgeschaltet sind.
    ''' </summary>        
    Public Property IsAnnotationActive As Boolean

#End Region

#Region "Felder für die Farbgebung"

    ''' <summary>
    ''' True, wenn Farbgebung aktiv ist.
    ''' </summary>        
    Public Property IsColorActive As Boolean

    ''' <summary>
    ''' Datenfeld, welches statt Symbolen eine Farbe anzeigt.
    ''' </summary>
    Public Property ColorProperty As String

    ''' <summary>
    ''' Liste der zu summierenden Datenbankfelder für Farbgebung
    ''' </summary>    
    Public Property ColorSumProperty As String


    Public Property Color_AktCategory As Boolean


    Public Property Color_AktProperty As Boolean


    Public Property Color_ShowUsed As Boolean

    Public Property Color_ShowEmpty As Boolean

    ''' <summary>
    ''' Defaultbeschriftung und Farben
    ''' </summary>
    Public Property Color_DefaultSum As Boolean

    ''' <summary>
    ''' Defaultbeschriftung und Farben
    ''' </summary>
    Public Property Color_PrintFullColor As Boolean

    ''' <summary>
    ''' Defaultbeschriftung und Farben
    ''' </summary>
    Public Property Color_ShowOptionalFields As Boolean

    ''' <summary>
    ''' Legende zur Farbgebung anzeigen?
    ''' </summary>
    Public Property Color_DrawLegend As Boolean

    ''' <summary>
    ''' Defaultbeschriftung und Farben
    ''' </summary>
    Public Property Color_ShowCount As Boolean


    ''' <summary>
    ''' Parameter der Legendenbeschriftung
    ''' </summary>
    Public Property Color_Legend_Width As Integer

    Public Property Color_Legend_Height As Integer

    Public Property Color_Legend_Distance As Integer

    ''' <summary>
    ''' Abstand der Legende vom Seitenrand bei einer Seitenausrichtung Links oder Rechts
    ''' </summary>
    Public Property Color_Legend_DistanceLR As Single


    ''' <summary>
    ''' Abstand der Legende vom Seitenrand bei einer Seitenausrichtung Oben oder unten
    ''' </summary>
    Public Property Color_Legend_DistanceTB As Single


    Public Property Color_Legend_ColumnValueCount As Integer

    Public Property Color_Legend_Font As String

    Public Property Color_Legend_Position As Integer

    Public Property Color_Legend_Orientation As String

    ''' <summary>
    ''' Ein ToString() geht nicht, der MainFormController-Service wandelt den Colorcode dann falsch um. Daher als String
    ''' </summary>
    Public Property Color_Legend_Background_Color As String

    Public Property Color_Legend_Background_Show As Boolean

    Public Property Color_Legend_TextAlign As Integer

    Public Property Color_Legend_ViewWindow As Boolean

    Public Property Color_Legend_ShowTitle As Boolean

    Public Property Color_Legend_Scale As Integer

    ''' <summary>
    ''' Gibt die aktuell gesetzten Layer (Strukturinformationen) zurück
    ''' </summary>    
    Public Property ActiveLayerSettings As List(Of String)
        Get
            ' New() does not create this list, and the setter accepts Nothing. The getter
            ' creates it on demand, so callers never get Nothing.
            If m_ActiveLayerSettings Is Nothing Then m_ActiveLayerSettings = New List(Of String)
            Return m_ActiveLayerSettings
        End Get
        Set(ByVal value As List(Of String))
            m_ActiveLayerSettings = value
        End Set
    End Property

    ''' <summary>
    ''' Gibt die aktuell gesetzten Annotationen zurück
    ''' </summary>    
    Public Property ActiveAnnotations As List(Of String)
        Get
            ' The setter accepts Nothing. The getter recreates the list on demand, so callers
            ' never get Nothing.
            If m_ActiveAnnotation Is Nothing Then m_ActiveAnnotation = New List(Of String)
            Return m_ActiveAnnotation
        End Get
        Set(ByVal value As List(Of String))
            m_ActiveAnnotation = value
        End Set
    End Property

    ''' <summary>
    ''' Liste enthält Key1 als erstes Guid, Value:1 und Key1 als zweites Guid Value2.
    ''' Steht für das Symbol mit Konfiguration1 soll nach Ersetzung die Konfiguration 2 angezeigt werden.
    ''' </summary>
    ''' <value>Guid1:Value1|Guid2:Value2</value>
    Public Property SymbolRepresentations() As Dictionary(Of Tuple(Of Guid, String), Tuple(Of Guid, String))
        Get
            ' The setter accepts Nothing. The getter recreates the dictionary on demand, so
            ' callers never get Nothing.
            If m_SymbolRepresentations Is Nothing Then m_SymbolRepresentations = New Dictionary(Of Tuple(Of Guid, String), Tuple(Of Guid, String))
            Return m_SymbolRepresentations
        End Get
        Set(ByVal value As Dictionary(Of Tuple(Of Guid, String), Tuple(Of Guid, String)))
            m_SymbolRepresentations = value
        End Set
    End Property

#End Region

#Region "Felder für die Daten Hervorhebung"

    ''' <summary>
    ''' Einstellung der Datenhervorhebung.
    ''' </summary>
    Public Property DoxDataHighlightActive As String

#End Region

#End Region

#Region "Konstruktoren"

    ''' <summary>
    ''' Creates the annotation, symbol and group collections. The row constructor adds to
    ''' m_Groups directly, so it relies on this. The layer list is only created by its getter.
    ''' </summary>
    Public Sub New()            
        m_ActiveAnnotation = New List(Of String)
        m_SymbolRepresentations = New Dictionary(Of Tuple(Of Guid, String), Tuple(Of Guid, String))
        m_Groups = New List(Of Integer)
    End Sub

    Public Sub New(ByVal key As Guid)
        ' Runs first so that the collections exist before anything else is set.
        Me.New()
        m_Key = key
    End Sub

    ''' <summary>
    ''' Erstellt an neues Objekt der Klasse PlanDarstellung
    ''' </summary>
    ''' <param name="key">Schlüsselwert (UID) der Darstellung</param>
    ''' <param name="name">Name der Darstellung</param>
    ''' <param name="desc">Beschreibung der Darstellung</param>
    ''' <param name="displayText">Anzeigename</param>
    Public Sub New(ByVal key As Guid, ByVal name As String, ByVal desc As String, ByVal displayText As String)
        Me.New(key)
        m_Name = name
        m_Desc = desc
        m_DisplayText = displayText
    End Sub

    ''' <summary>
    ''' Erstellt an neues Objekt der Klasse PlanDarstellung
    ''' </summary>
    ''' <param name="key">Schlüsselwert (UID) der Darstellung</param>
    ''' <param name="name">Name der Darstellung</param>
    ''' <param name="desc">Beschreibung der Darstellung</param>
    ''' <param name="displayText">Anzeigename</param>
    ''' <param name="sort">Sortierung</param>
    Public Sub New(ByVal key As Guid, ByVal name As String, ByVal desc As String, ByVal displayText As String, ByVal sort As String)
        Me.New(key, name, desc, displayText)            
        m_Key = key
        m_Sort = sort
    End Sub

    ''' <summary>
    ''' Builds the view from its record and its setting rows. If row is Nothing, only the
    ''' settings are applied. Setting rows whose APP or NAME matches no case are ignored. For
    ''' single-valued settings, a later row overwrites an earlier one.
    ''' </summary>
    Public Sub New(ByVal row As DataRow, ByVal values As DataTable)
        Me.New()
        If Not row Is Nothing Then
            ' UID must hold a Guid. The value is converted implicitly, and a DBNull here
            ' throws.
            m_Key = row("UID")
            ' CStr throws on DBNull, so Name, Description and DisplayName must be filled. SORT
            ' and UserName are the only text columns that fall back to "".
            m_Name = CStr(row("Name"))
            m_Desc = CStr(row("Description"))                
            m_DisplayText = CStr(row("DisplayName"))
            m_Sort = CStr(If(IsDBNull(row("SORT")), "", row("SORT")))
            m_Active = CBool(row("Active"))
            ' CRUID must be a non-null integer.
            CreateUser = CInt(row("CRUID"))
            CreateUserName = CStr(If(IsDBNull(row("UserName")), "", row("UserName")))

            ' Groups is stored in the same form GroupString produces: "3;7" gives {3, 7}.
            ' Every part must convert with CInt, so an empty part such as one from a trailing
            ' ';' throws.
            If Not IsDBNull(row("Groups")) AndAlso row("Groups").ToString <> String.Empty Then
                Dim _groups() As String = row("Groups").ToString().Split(";"c)
                For Each _group In _groups
                    m_Groups.Add(CInt(_group))
                Next
            End If
        End If
        ' Without setting rows, layers, annotations, symbol replacements and colour settings
        ' keep their defaults (empty lists, False, 0, Nothing).
        If Not values Is Nothing AndAlso values.Rows.Count > 0 Then
            'die Layerinformation
            For Each valueRow As DataRow In values.Rows
                Select Case valueRow("APP")
                    Case PlanDarstellungsApps.LayerSettings
                        If valueRow("NAME").ToString().ToLower() = "Setting".ToLower Then
                            ' Duplicate layer values are skipped, and the order of first
                            ' appearance is kept.
                            If Not Me.ActiveLayerSettings.Contains(CStr(valueRow("VALUE"))) Then Me.ActiveLayerSettings.Add(CStr(valueRow("VALUE")))
                        End If
                    Case PlanDarstellungsApps.Annotation
                        If valueRow("NAME").ToString().ToLower() = "Annotation".ToLower Then
                            ' Duplicate annotation values are skipped, and the order of first
                            ' appearance is kept.
                            If Not Me.ActiveAnnotations.Contains(CStr(valueRow("VALUE"))) Then Me.ActiveAnnotations.Add(CStr(valueRow("VALUE")))
                        ElseIf valueRow("NAME").ToString().ToLower() = "IsActive".ToLower Then
                            ' CBool accepts "True"/"False" or a numeric string (non-zero is
                            ' True). Any other text throws.
                            Me.IsAnnotationActive = CBool(valueRow("VALUE"))
                        End If
                    Case PlanDarstellungsApps.DataHighlight                            
                        ' Every DataHighlight row is taken regardless of NAME, so the last
                        ' such row decides. DBNull becomes "".
                        Me.DoxDataHighlightActive = valueRow("VALUE").ToString
                    Case PlanDarstellungsApps.Color
                        ' NAME is lowercased and compared to lowercased constants, so the
                        ' match ignores case: "LEGEND_WIDTH" and "Legend_Width" both hit.
                        Select Case valueRow("NAME").ToString().ToLower
                            Case "IsActive".ToLower : Me.IsColorActive = CBool(valueRow("VALUE"))
                            Case "ColorProperty".ToLower : Me.ColorProperty = valueRow("VALUE").ToString()                                
                            Case "ColorSumProperty".ToLower : Me.ColorSumProperty = valueRow("VALUE").ToString
                            Case "AktCategory".ToLower
                                Color_AktCategory = CBool(valueRow("VALUE").ToString())
                            Case "AktProperty".ToLower
                                Color_AktProperty = CBool(valueRow("VALUE").ToString())
                            Case "DefaultSum".ToLower
                                Color_DefaultSum = CBool(valueRow("VALUE").ToString())
                            Case "DrawLegend".ToLower
                                Color_DrawLegend = CBool(valueRow("VALUE").ToString())
                            Case "PrintFullColor".ToLower
                                Color_PrintFullColor = CBool(valueRow("VALUE").ToString())
                            Case "ShowCount".ToLower
                                Color_ShowCount = CBool(valueRow("VALUE").ToString())
                            Case "ShowEmpty".ToLower
                                Color_ShowEmpty = CBool(valueRow("VALUE").ToString())
                            Case "ShowOptionalFields".ToLower
                                Color_ShowOptionalFields = CBool(valueRow("VALUE").ToString())
                            Case "ShowUsed".ToLower
                                Color_ShowUsed = CBool(valueRow("VALUE").ToString())
                            Case "Legend_Width".ToLower
                                Color_Legend_Width = CInt(valueRow("VALUE").ToString())
                            Case "Legend_Height".ToLower
                                Color_Legend_Height = CInt(valueRow("VALUE").ToString())
                            Case "Legend_Distance".ToLower
                                Color_Legend_Distance = CInt(valueRow("VALUE").ToString())
                            Case "Legend_DistanceLR".ToLower
                                ' CSng converts with the current culture, so "2.5" and "2,5"
                                ' read differently depending on the machine's settings.
                                Color_Legend_DistanceLR = CSng(valueRow("VALUE").ToString())
                            Case "Legend_DistanceTB".ToLower
                                Color_Legend_DistanceTB = CSng(valueRow("VALUE").ToString())
                            Case "Legend_ColumnValueCount".ToLower
                                Color_Legend_ColumnValueCount = CInt(valueRow("VALUE").ToString())
                            Case "Legend_Font".ToLower
                                Color_Legend_Font = valueRow("VALUE").ToString()
                            Case "Legend_Position".ToLower
                                Color_Legend_Position = CInt(valueRow("VALUE").ToString())
                            Case "Legend_Orientation".ToLower
                                Color_Legend_Orientation = valueRow("VALUE").ToString()
                            Case "Legend_Background_Color".ToLower
                                Color_Legend_Background_Color = valueRow("VALUE").ToString()
                            Case "Legend_Background_Show".ToLower
                                Color_Legend_Background_Show = CBool(valueRow("VALUE").ToString())
                            Case "Legend_TextAlign".ToLower
                                Color_Legend_TextAlign = CInt(valueRow("VALUE").ToString())
                            Case "Legend_ViewWindow".ToLower
                                Color_Legend_ViewWindow = CBool(valueRow("VALUE").ToString())
                            Case "Legend_ShowTitle".ToLower
                                Color_Legend_ShowTitle = CBool(valueRow("VALUE").ToString())
                            Case "Legend_Scale".ToLower
                                Color_Legend_Scale = CInt(valueRow("VALUE").ToString())
                        End Select
                    Case PlanDarstellungsApps.SymbolRepresentation

                        If valueRow("NAME").ToString().ToLower() = "SymbolRepresentations".ToLower Then
                            If Not IsDBNull(valueRow("VALUE")) AndAlso valueRow("VALUE") <> String.Empty Then
                                ' VALUE is a ;-separated list of "Guid:text|Guid:text" pairs,
                                ' left side the key and right side the replacement. For
                                ' example "g1:A|g2:B;" gives (g1,"A") -> (g2,"B"). Empty
                                ' entries from a trailing ';' are dropped.
                                Dim _list As String() = valueRow("VALUE").ToString().Split(New Char() {";"c}, StringSplitOptions.RemoveEmptyEntries)
                                For Each _sv As String In _list
                                    ' Each entry needs a '|' and a ':' on both sides, or
                                    ' indexing throws. The Guid part must parse, or New Guid
                                    ' throws. Only the text between the first and second ':'
                                    ' is kept, so the texts must not contain ':', ';' or '|'.
                                    Dim _vc = _sv.Split("|"c)
                                    Dim _c1 = _vc(0).Split(":"c) 'Schlüssel
                                    Dim _c2 = _vc(1).Split(":"c) 'Wert
                                    ' The first mapping for a key wins; later duplicates are
                                    ' skipped instead of throwing from Add.
                                    If Not Me.SymbolRepresentations.ContainsKey(New Tuple(Of Guid, String)(New Guid(_c1(0)), _c1(1))) Then Me.SymbolRepresentations.Add(New Tuple(Of Guid, String)(New Guid(_c1(0)), _c1(1)), New Tuple(Of Guid, String)(New Guid(_c2(0)), _c2(1)))
                                Next
                            End If
                        End If

                End Select
            Next
        End If
    End Sub

#End Region

End Class
