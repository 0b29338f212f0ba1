''' <summary>
''' Die Grundlagen einer DataBinding Klasse
''' </summary>
''' <remarks></remarks>
Public Class TORTERIODataBinding

    'DSN#BeginSQL#SQL#EndSQL#Typ
    Private pDSN As String
    Private pSQL As String
    ''' <summary>
    ''' Konigliert die Werte, die mit dem Binding gefunden wurden
    ''' </summary>
    ''' <remarks></remarks>
    Private pType As TORTERIODataBindingType
    Private pBindingStr As String

    Private pConcat As Boolean
    Private pConChar As String

    Public Property DSN() As String
        Get
            Return Me.pDSN
        End Get
        Set(ByVal Value As String)
            Me.pDSN = Value
        End Set
    End Property

    Public Property SQL() As String
        Get
            Return Me.pSQL
        End Get
        Set(ByVal Value As String)
            Me.pSQL = Value
        End Set
    End Property


    Public Property Concat() As Boolean
        Get
            Return Me.pConcat
        End Get
        Set(ByVal Value As Boolean)
            Me.pConcat = Value
        End Set
    End Property

    Public Property ConChar() As String
        Get
            Return Me.pConChar
        End Get
        Set(ByVal Value As String)
            Me.pConChar = Value
        End Set
    End Property

    Public Property Type() As TORTERIODataBindingType
        Get
            Return pType
        End Get
        Set(ByVal Value As TORTERIODataBindingType)
            Me.pType = Value
        End Set
    End Property

    ReadOnly Property IsValid() As Boolean
        Get
            If Me.pDSN <> String.Empty AndAlso Me.pSQL <> String.Empty AndAlso Me.pType <> TORTERIODataBindingType.None Then
                Return True
            End If
            Return False
        End Get
    End Property


    Public Function GetBindingString() As String
        Try
            Dim ConcatStr As String = ""
            If Me.pConcat Then
                ConcatStr = "~~1" & Me.pConChar
            End If
            'Die Kopfinformation (DSN=...;") der Verbindung wird für jedes Binding gebraucht
            'Ohne diese Information (nur BeginSQL#...#EndSQL#Typ) kann in der TORTERIOReportJob Verbindung das interne ODBC erstellen
            'Irgendwo muss dann wieder ein Parsing stattfinden und dan besser gleich hier machen
            Return Me.pDSN & vbCrLf & "DSN=" & Me.pDSN & "#BeginSQL#" & Me.pSQL & "#EndSQL#;" & CType(Me.pType, String) & ConcatStr
        Catch ex As Exception
            Return Nothing
        End Try
    End Function

    Public Sub SetBindingString(ByVal Str As String)
        Try
            Dim DSN As String = (Str.Substring(0, Str.IndexOf("#BeginSQL#", 0))).Split("="c)(1)
            Dim SQL As String = Str.Substring(Str.IndexOf("#BeginSQL#", 0) + 10, Str.IndexOf("#EndSQL#", 0) - Str.IndexOf("#BeginSQL#", 0) - 10)
            Dim Type As String = ""
            Dim Concat As String
            Dim cc As String
            If Str.IndexOf("~~") > 0 Then
                Type = Str.Substring(Str.IndexOf("#EndSQL#", 0) + 9, Str.IndexOf("~~", 0) - (Str.IndexOf("#EndSQL#", 0) + 9))
                '~~1" & Me.pConChar
                Concat = Str.Substring(Str.IndexOf("~~") + 2)
                cc = ""
                If Concat.Length > 0 Then
                    cc = Concat.Substring(1)
                    Concat = Concat.Substring(0, 1)
                End If
                Me.pConcat = Concat <> "0"
                Me.pConChar = cc
            Else
                Type = Str.Substring(Str.IndexOf("#EndSQL#") + 9)
            End If
            Me.pDSN = DSN
            Me.pSQL = SQL
            Me.pType = CType(Type, TORTERIODataBindingType)
        Catch ex As Exception

        End Try
    End Sub

    ''' <summary>
    ''' Ersetzt die Tags im SQL aus der Sammlung und passt die SQL Command an.
    ''' Tags können Abfragefelder sein (z.B. TAG aus der Abfrage SELECT TAG from Tabelle1).
    ''' Als Marker für ein Tag dienen die <>, die in der HMTL Auszeichnungssprache als Tag-Marker gelten.
    ''' In XML:IS werden sie dann durch die Inhalte ausgetauscht.
    ''' Ein SELECT * FROM Tabelle1 WHERE Flieder = '<TAG>' return alle Einträge, in denen Flieder die Inhalt Tag hatte.
    ''' Werden alle Binding abgearbeitet lassen sich z.B. Tags aus Vorabfragen ermitteln und damit drauf basierende
    ''' Folgeabfragen anpassen.
    ''' </summary>
    ''' <param name="Values">Das Namedvalue-Object sammelt alle gefundenen Tags, sollte im Laufe des Auswertungsprozesses nicht neu instanziert werden.</param>
    ''' <remarks>Datum: 25.11.05
    ''' Wurde implementiert, um Abfragen in Abfragen abzubilden.
    ''' </remarks>
    Public Sub ReplaceTagMarks(ByVal Values As Specialized.NameValueCollection)
        'Bindings können selbst auch Tags enthalten, die dann ersetzt werden müssen.
        Dim TagExp As New System.Text.RegularExpressions.Regex("(?<Fields><\w+>)")
        Dim m As System.Text.RegularExpressions.Match = TagExp.Match(Me.pSQL)
        Dim nv As New Specialized.NameValueCollection
        While m.Success
            If nv(m.Value) Is Nothing Then
                nv.Add(m.Value, "")
            End If
            m = m.NextMatch()
        End While
        For Each t As String In nv
            Dim TagValue As String = Values(t.Replace("<", "").Replace(">", "")) & ""
            Me.pSQL = Me.pSQL.Replace(t, TagValue.Replace("'", "''"))
        Next
    End Sub

    Public Enum TORTERIODataBindingType
        ''' <summary>
        ''' Einfache Abhängigkeit
        ''' </summary>
        ''' <remarks></remarks>
        SingleDepend
        ''' <summary>
        ''' Mehrfache Abhängigkeit
        ''' </summary>
        ''' <remarks></remarks>
        MulityDepend
        ''' <summary>
        ''' Abfrage
        ''' </summary>
        ''' <remarks></remarks>
        Query
        None
    End Enum

End Class
