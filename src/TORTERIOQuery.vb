' Wraps a named select statement and an optional update statement that run against a project data
' source, with parameters written as [@name] tokens in the SQL text. Tokens are found by regular
' expression and stripped to @name for the executed text. Their lower-cased names are looked up in
' a TORTERIOTypeDescriptor to build DbParameters. RunQuery fills a DataTable whose columns are
' read-only unless update text exists. The shared UpdateValue maps a theme field to one of the
' theme's queries, and the instance UpdateValue updates that row or inserts it when its key is
' absent.
Imports System.Text.RegularExpressions
Imports System.Data.Common

<Serializable()> Public Class TORTERIOQuery
    Private m_Name As String
    Private m_SelectSql As String
    Private m_UpdateSql As String
    Private m_DataSourceName As String
    Private m_UseDefaultDataSource As Boolean = True

    ''' <summary>
    ''' Runtime state only, so it is empty again after deserialization; the two name dictionaries
    ''' are refreshed by the 800 ms rule in the Get...Parameters methods.
    ''' </summary>
    <NonSerialized()> Private m_CacheDT As DataTable
    <NonSerialized()> Private m_SelectParamNameValue As Dictionary(Of String, Object)
    <NonSerialized()> Private m_SelectCacheTimeStamp As Date
    <NonSerialized()> Private m_SelectSql2Execute As String
    <NonSerialized()> Private m_UpdateParamNameValue As Dictionary(Of String, Object)
    <NonSerialized()> Private m_DataSource As TORTERIODataSource


    Sub New()
    End Sub
    Sub New(ByVal Name As String, ByVal Sql As String)
        m_Name = Name
        m_SelectSql = Sql
    End Sub

    Public Property Name() As String
        Get
            Return m_Name
        End Get
        Set(ByVal value As String)
            ' VB compares a Nothing string as equal to String.Empty, so both Nothing and "" are
            ' rejected here.
            If value = String.Empty Then
                Throw New Exception("Name darf nicht leer sein!")
            End If
            m_Name = value
        End Set
    End Property

    ReadOnly Property DataSource() As TORTERIODataSource
        Get
            ' Re-resolved on every read while the active project has data sources, so changes to
            ' UseDefaultDataSource or DataSourceName take effect at once; otherwise the last
            ' resolved value, or Nothing, is returned.
            If Not XMLProject.ActiveProject Is Nothing AndAlso Not XMLProject.ActiveProject.DataSources Is Nothing _
                    AndAlso XMLProject.ActiveProject.DataSources.Count > 0 Then
                If m_UseDefaultDataSource Then
                    m_DataSource = CType(XMLProject.ActiveProject.DataSources(0), TORTERIODataSource)
                Else
                    m_DataSource = XMLProject.ActiveProject.GetDataSource(m_DataSourceName)
                End If
            End If
            Return m_DataSource
        End Get
    End Property

    Public ReadOnly Property CanUpdate() As Boolean
        Get
            ' Because a Nothing string equals String.Empty in VB, an UpdateSql that was never set
            ' also gives False.
            Return m_UpdateSql <> String.Empty
        End Get
    End Property

    Public Property SelectSql() As String
        Get
            Return m_SelectSql
        End Get
        Set(ByVal Value As String)
            ' Clears everything derived from the old text, so the next run rebuilds the executed
            ' SQL and the parameter names.
            m_CacheDT = Nothing
            m_SelectParamNameValue = Nothing
            m_SelectSql2Execute = Nothing
            m_SelectSql = Value
        End Set
    End Property

    ReadOnly Property SelectSqlParameterToken() As String()
        Get
            ' Matches tokens such as [@KdNr] and returns every occurrence in text order,
            ' duplicates included.
            Dim mr As Regex = New Regex("\[@[a-zA-z_0-9]+]")
            Dim en As Match = mr.Match(m_SelectSql)
            Dim Params As List(Of String) = New List(Of String)
            While en.Success
                Params.Add(m_SelectSql.Substring(en.Index, en.Length))
                en = en.NextMatch
            End While
            Return Params.ToArray
        End Get
    End Property

    ReadOnly Property SelectSql2Execute() As String
        Get
            ' Built once and kept until SelectSql is assigned again.
            If m_SelectSql2Execute Is Nothing Then
                Dim ps() As String = SelectSqlParameterToken
                Dim sql As String = m_SelectSql
                For Each p As String In ps
                    ' Drops the first and last character: "[@KdNr]" becomes "@KdNr", so "WHERE
                    ' nr=[@KdNr]" runs as "WHERE nr=@KdNr".
                    sql = sql.Replace(p, p.Substring(1, p.Length - 2))
                Next
                m_SelectSql2Execute = sql
            End If
            Return m_SelectSql2Execute
        End Get
    End Property

    Function GetSelectSqlParameters(ByVal Properties As TORTERIOTypeDescriptor) As DbParameter()
        ' The name set is rebuilt when it is missing or when more than 800 ms have passed since
        ' the last RunQuery. The timestamp stays at Date.MinValue until a query has run, so before
        ' that it is rebuilt on every call. Example: a call 500 ms after RunQuery reuses the
        ' names.
        If m_SelectParamNameValue Is Nothing OrElse (Now - m_SelectCacheTimeStamp).TotalMilliseconds > 800 Then
            Dim ps() As String = SelectSqlParameterToken
            m_SelectParamNameValue = New Dictionary(Of String, Object)
            For Each p As String In ps
                Dim pn As String = p
                ' "[@KdNr]" becomes key "kdnr". The ContainsKey check means a token used twice
                ' yields only one parameter.
                pn = pn.Replace("@", "").Replace("[", "").Replace("]", "").ToLower
                If Not m_SelectParamNameValue.ContainsKey(pn) Then
                    If Not Properties(pn) Is Nothing Then
                        Dim pv As Object = Properties(pn)
                        m_SelectParamNameValue.Add(pn, pv)
                    Else
                        m_SelectParamNameValue.Add(pn, DBNull.Value)
                    End If
                End If
            Next
        End If
        Dim parv As New List(Of DbParameter)

        ' Only the dictionary's keys are used here. Values are read fresh from Properties on each
        ' call, and a missing value is passed as DBNull.
        For Each s As String In m_SelectParamNameValue.Keys
            Dim v As Object = Properties(s)
            parv.Add(DataSource.GetNewParameter(s, IIf(v Is Nothing, DBNull.Value, v)))
        Next
        Return parv.ToArray
    End Function

    Function RunQuery(ByVal Properties As TORTERIOTypeDescriptor) As DataTable
        Try
            If Not DataSource Is Nothing AndAlso Not SelectSql2Execute = String.Empty Then
                ' The timestamp set next starts the 800 ms window in which the parameter names are
                ' reused.
                m_CacheDT = DataSource.RunQuery(SelectSql2Execute, GetSelectSqlParameters(Properties))
                m_SelectCacheTimeStamp = Now
                For Each c As DataColumn In m_CacheDT.Columns
                    ' Without update text the grid cannot edit any column.
                    c.ReadOnly = Not Me.CanUpdate
                Next
                Return m_CacheDT
            End If
        Catch ex As Exception
        End Try
        ' Reached when there is no data source, the executed text is empty, or anything above
        ' threw; the cached table then keeps its previous value.
        Return Nothing
    End Function

    Friend Shared Sub UpdateValue(ByVal Name As String, ByVal Value As Object, ByVal Properties As TORTERIOTypeDescriptor, ByVal Theme As TORTERIOTheme)
        ' Finds the theme field row by its name. Single quotes are doubled so a name like O'Brien
        ' stays a valid filter literal. Only the first matching row is used.
        Dim rws() As DataRow = Theme.FieldTable.Select(TORTERIOTheme.ThemeFieldCols.Name & "='" & Name.Replace("'", "''") & "'")
        If rws.Length > 0 Then
            Dim FieldName As String = rws(0)(TORTERIOTheme.ThemeFieldCols.ThemeDataFieldName).ToString
            Dim Query As TORTERIOQuery = Nothing
            Dim QName As String = Nothing
            ' A double underscore escapes a literal underscore. "adr_plz__alt" gives query "adr"
            ' and field "plz_alt"; "adr.plz" (as the grid binds it) gives query "adr" and field "plz".
            ' Without a single underscore or dot, the theme's first query is used.
            FieldName = FieldName.Replace("__", "~").Replace(".", "_")
            If FieldName.Contains("_") Then
                QName = FieldName.Substring(0, FieldName.IndexOf("_")).ToLower
                ' IndexOf is zero-based and Mid is one-based, so +2 starts just past the
                ' underscore: in "adr_plz" the underscore is at 3, and Mid from 5 gives "plz".
                FieldName = Mid(FieldName, FieldName.IndexOf("_") + 2).ToLower
            End If
            ' Turns the escaped double underscores back into literal ones now that the split is
            ' done.
            FieldName = FieldName.Replace("~", "_")
            If QName <> String.Empty Then
                For Each Q As TORTERIOQuery In Theme.Queries
                    ' The match ignores case. An unknown query name leaves Query as Nothing, and
                    ' nothing is updated.
                    If Q.Name.ToLower = QName.ToLower Then
                        Query = Q
                        Exit For
                    End If
                Next
            ElseIf Theme.Queries.Count > 0 Then
                Query = CType(Theme.Queries(0), TORTERIOQuery)
            End If
            If Not Query Is Nothing Then
                Query.UpdateValue(FieldName, Name, Value, Properties)
            End If
        End If
    End Sub

    Sub UpdateValue(ByVal FieldName As String, ByVal Name As String, ByVal Value As Object, ByVal Properties As TORTERIOTypeDescriptor)
        If CanUpdate Then
            Dim ps() As DbParameter = GetUpdateSqlParameters(Properties)
            ' Lower-cased so the placeholders match below; this also lower-cases the table, the
            ' key column and the parameter names.
            Dim SqlTxt As String = UpdateSql2Execute.ToLower
            Try
                Dim tBuffer As String
                Dim kNam() As String
                Dim KeyName As String
                Dim key As DbParameter
                'Erzeugt Select der die Present Value ermittelt und checkt ob Update nötig ist
                tBuffer = SqlTxt.Replace(vbCr, " ").Replace(vbLf, " ").Trim
                ' Repeats until stable, so "where kdnr = @kdnr" collapses to "where kdnr=@kdnr"
                ' and the key comparison becomes a single word when split on spaces.
                While tBuffer.Contains("  ") Or tBuffer.Contains(" =") Or tBuffer.Contains("= ")
                    tBuffer = tBuffer.Replace("  ", " ")
                    tBuffer = tBuffer.Replace(" =", "=")
                    tBuffer = tBuffer.Replace("= ", "=")
                End While
                kNam = tBuffer.ToLower.Split(New Char() {" "c})
                ' For "update kunden set ... where kdnr=@kdnr", the word after "where" is
                ' "kdnr=@kdnr", giving KeyName "kdnr"; kNam(1) is the table "kunden".
                KeyName = kNam(Array.IndexOf(kNam, "where") + 1)
                KeyName = KeyName.Split(New Char() {"="c})(0)
                ' Builds a probe such as "SELECT kdnr FROM kunden WHERE kdnr =@kdnr". A fresh
                ' parameter is created for it because ps(0) is reused by the update afterwards.
                tBuffer = "SELECT " & KeyName & " FROM " & kNam(1) & " WHERE " & KeyName & " =@" & ps(0).ParameterName
                key = DataSource.GetNewParameter(ps(0).ParameterName, ps(0).Value)
                Dim RtValue As Object = DataSource.GetValue(tBuffer, key)
                ' Any non-Nothing result is taken to mean the row exists.
                If Not RtValue Is Nothing Then          'Key Exists
                    SqlTxt = SqlTxt.Replace("<currentpropertyname>", FieldName)
                    SqlTxt = SqlTxt.Replace("<currentpropertyvalue>", "@fieldvalue")
                    Array.Resize(ps, ps.Length + 1)
                    ' In the SET ... WHERE text @fieldvalue comes before the key, so the key moves
                    ' to the end and the new value takes slot 0, keeping the array in placeholder
                    ' order.
                    ps(ps.Length - 1) = ps(0)                                                           'verschiebe ParameterKey nach Ende
                    ps(0) = DataSource.GetNewParameter("fieldvalue", Value)                              'setze neuen Parameter an Stelle 0
                    DataSource.ExcecuteNonQuery(SqlTxt, ps)

                Else                                    'Key not Exists
                    ' The inserted row gets only the edited field and the key; the other update
                    ' parameters are not used.
                    SqlTxt = "INSERT INTO " & kNam(1) & " (" & FieldName & "," & KeyName & ") VALUES (@val,@key)"
                    Dim pVal As DbParameter = DataSource.GetNewParameter("val", Value)                           'selbe Reihenfolge wie in SQL
                    Dim pKey As DbParameter = DataSource.GetNewParameter("key", ps(0).Value)
                    DataSource.ExcecuteNonQuery(SqlTxt, pVal, pKey)
                End If
            Catch ex As Exception
                ' Failures are shown to the user in a message box and are not rethrown.
                MsgBox("Fehler beim aktualisieren der Daten Feld: " & FieldName & vbCrLf & ex.Message, MsgBoxStyle.Critical)
            End Try
        End If
    End Sub

    Public Property UpdateSql() As String
        Get
            Return m_UpdateSql
        End Get
        Set(ByVal Value As String)
            m_UpdateSql = Value
        End Set
    End Property

    ReadOnly Property UpdateSqlParameterToken() As String()
        Get
            Dim mr As Regex = New Regex("\[@[a-zA-z_0-9]+]")
            Dim en As Match = mr.Match(m_UpdateSql)
            Dim Params As List(Of String) = New List(Of String)
            While en.Success
                Params.Add(m_UpdateSql.Substring(en.Index, en.Length))
                en = en.NextMatch
            End While
            Return Params.ToArray
        End Get
    End Property

    ReadOnly Property UpdateSql2Execute() As String
        Get
            ' Unlike the select text, this is rebuilt on every read.
            Dim ps() As String = UpdateSqlParameterToken
            Dim sql As String = m_UpdateSql
            For Each p As String In ps
                sql = sql.Replace(p, p.Substring(1, p.Length - 2))
            Next
            Return sql
        End Get
    End Property

    Function GetUpdateSqlParameters(ByVal Properties As TORTERIOTypeDescriptor) As DbParameter()
        ' Same rule as GetSelectSqlParameters. The 800 ms window is measured from the last
        ' RunQuery.
        If m_UpdateParamNameValue Is Nothing OrElse (Now - m_SelectCacheTimeStamp).TotalMilliseconds > 800 Then
            Dim ps() As String = UpdateSqlParameterToken
            m_UpdateParamNameValue = New Dictionary(Of String, Object)
            For Each p As String In ps
                Dim pn As String = p
                pn = pn.Replace("@", "").Replace("[", "").Replace("]", "").ToLower
                If Not m_UpdateParamNameValue.ContainsKey(pn) Then
                    If Not Properties(pn) Is Nothing Then
                        Dim pv As Object = Properties(pn)
                        m_UpdateParamNameValue.Add(pn, pv)
                    Else
                        m_UpdateParamNameValue.Add(pn, DBNull.Value)
                    End If
                End If
            Next
        End If
        Dim parv As New List(Of DbParameter)
        For Each s As String In m_UpdateParamNameValue.Keys
            Dim v As Object = Properties(s)
            parv.Add(DataSource.GetNewParameter(s, IIf(v Is Nothing, DBNull.Value, v)))
        Next
        Return parv.ToArray
    End Function

    Public Property DataSourceName() As String
        Get
            Return m_DataSourceName
        End Get
        Set(ByVal value As String)
            m_DataSourceName = value
        End Set
    End Property

    ''' <summary>
    ''' While True, DataSourceName is ignored and the project's first data source is used.
    ''' </summary>
    Public Property UseDefaultDataSource() As Boolean
        Get
            Return m_UseDefaultDataSource
        End Get
        Set(ByVal value As Boolean)
            m_UseDefaultDataSource = value
        End Set
    End Property

End Class
