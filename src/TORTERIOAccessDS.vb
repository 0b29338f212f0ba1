Imports System.Data.OleDb
Imports System.Data.Odbc
Imports System.Threading
Imports System.ComponentModel
Imports System.Drawing.Design

''' <summary>
''' Access database source that gives each managed thread its own OLE DB connection, kept in the
''' base class's pConnections map and keyed by ManagedThreadId. CloseConnection never closes a
''' connection straight away: it starts a one-shot timer, and OpenConnection on the same thread
''' cancels it so the open connection is reused. Query helpers open a connection when the thread has
''' none, then hand it back to that delayed close.
''' </summary>
<Serializable()> _
Public Class TORTERIOAccessDS
    Inherits TORTERIODataSource
    Implements System.Runtime.Serialization.ISerializable
    Implements System.Runtime.Serialization.IDeserializationCallback


    ''' <summary>
    ''' Path of the .mdb file. It is read only when a thread creates its connection, so a new value
    ''' does not reach a connection that thread already holds.
    ''' </summary>
    Private pAccessMDB As String

    ''' <summary>
    ''' Pending delayed-close timers, keyed by ManagedThreadId. The dictionary is also the lock
    ''' object for every change to pConnections and to itself.
    ''' </summary>
    <NonSerialized()> Private m_ConnCloseTimers As New Dictionary(Of Integer, System.Threading.Timer)

    ''' <summary>
    ''' Cache of serializable instance fields by name. It is shared by all instances and filled by
    ''' GetClassTypeInfos the first time either serialization path needs it.
    ''' </summary>
    <NonSerialized()> Private Shared m_TypeFieldInfo As Dictionary(Of String, System.Reflection.FieldInfo)


    Public Sub New()
    End Sub

    <DisplayName("Datenbank")> _
    <Category("Eigenschaften")> _
    <Editor(GetType(UIEditors.UIFileBrowse), GetType(UITypeEditor))> _
    Public Property AccessMDB() As String
        Get
            Return Me.pAccessMDB
        End Get
        Set(ByVal Value As String)
            Me.pAccessMDB = Value
        End Set
    End Property


    ''' <summary>
    ''' File part of AccessMDB, for display. VB treats Nothing as equal to String.Empty here, so an
    ''' unset path also gives "".
    ''' </summary>
    <Category("Eigenschaften"), _
    DisplayName("Dateiname")> _
    Public ReadOnly Property FileName() As String
        Get
            If Me.pAccessMDB <> String.Empty Then
                Return System.IO.Path.GetFileName(Me.pAccessMDB)
            End If
            Return ""
        End Get
    End Property


    ''' <summary>
    ''' The calling thread's connection, or Nothing if this thread has never opened one; its state
    ''' is not checked.
    ''' </summary>
    <Browsable(False)> _
    Public ReadOnly Property DbConn() As OleDb.OleDbConnection
        Get
            Dim ManagedThreadId As Integer = Thread.CurrentThread.ManagedThreadId
            If Me.pConnections.ContainsKey(ManagedThreadId) Then
                Return Me.pConnections(ManagedThreadId)
            End If
            Return Nothing
        End Get
    End Property

    ''' <summary>
    ''' True only if the calling thread has a non-null entry whose state is Open. A connection that
    ''' another thread opened does not count.
    ''' </summary>
    Private ReadOnly Property IsConnOpen() As Boolean
        Get
            Dim ManagedThreadId As Integer = Thread.CurrentThread.ManagedThreadId
            If Me.pConnections.ContainsKey(ManagedThreadId) AndAlso Not Me.pConnections(ManagedThreadId) Is Nothing AndAlso Me.pConnections(ManagedThreadId).State = ConnectionState.Open Then
                Return True
            End If
            Return False
        End Get
    End Property


    ''' <summary>
    ''' Jet 4.0 OLE DB string. The password is appended as it stands, so an empty PassWd gives an
    ''' empty Database Password value.
    ''' </summary>
    Protected Overrides Function BuildConnectionString() As String
        Return "Provider=Microsoft.Jet.OLEDB.4.0;" & _
                                "Data Source=" & Me.pAccessMDB & ";" & _
                                "Jet OLEDB:Database Password=" & Me.PassWd
    End Function


    ''' <summary>
    ''' The map gets at most one connection per thread: an existing entry is reopened if needed and
    ''' never replaced. Any exception makes the call return False and is not passed on.
    ''' </summary>
    Public Overrides Function OpenConnection() As Boolean
        Dim ConStr As String = BuildConnectionString()
        Dim ManagedThreadId As Integer = Thread.CurrentThread.ManagedThreadId
        Try
            SyncLock Me.m_ConnCloseTimers
                If Me.pConnections.ContainsKey(ManagedThreadId) = False Then
                    Me.pConnections.Add(ManagedThreadId, New OleDb.OleDbConnection(ConStr))
                End If
                ' Reopens a connection that the timer or anything else has closed, without
                ' creating a new object.
                If Me.pConnections(ManagedThreadId).State <> ConnectionState.Open Then
                    Me.pConnections(ManagedThreadId).Open()
                End If
                ' Cancels a pending delayed close, so a thread that reopens within the window
                ' keeps its connection.
                If Me.m_ConnCloseTimers.ContainsKey(ManagedThreadId) Then
                    Me.m_ConnCloseTimers(ManagedThreadId).Dispose()
                    Me.m_ConnCloseTimers.Remove(ManagedThreadId)
                End If
            End SyncLock

            ' pConnOpen is a single flag on the instance, so it shows the most recent result on
            ' any thread.
            Me.pConnOpen = True
            Return True
        Catch ex As Exception
            Me.pConnOpen = False
            Return False
        End Try

    End Function


    ''' <summary>
    ''' Only schedules a close: one timer per thread, due in 1,200,000 ms (20 minutes), with period
    ''' Infinite so it fires once.
    ''' </summary>
    Public Overrides Sub CloseConnection()

        Dim ManagedThreadId As Integer = Thread.CurrentThread.ManagedThreadId

        Try
            SyncLock Me.m_ConnCloseTimers
                ' A timer that is already pending is left alone, so the first deadline stands.
                ' Close at t=0 and again at t=5 min, and the connection still closes at t=20 min.
                If Me.m_ConnCloseTimers.ContainsKey(ManagedThreadId) = False Then
                    ' The thread id is passed as the timer state because the callback runs on a
                    ' pool thread and cannot read the calling thread's id.
                    Dim tim As New System.Threading.Timer(AddressOf Me.TimerElapsed, ManagedThreadId, 1200000, Timeout.Infinite)
                    Me.m_ConnCloseTimers.Add(ManagedThreadId, tim)
                End If
            End SyncLock

        Catch ex As Exception

        End Try

    End Sub

    ''' <summary>
    ''' Runs on a timer thread and finds the connection by the id in State. It takes the same lock
    ''' as OpenConnection, so a reopen and a close cannot overlap.
    ''' </summary>
    Private Sub TimerElapsed(ByVal State As Object)
        Dim ManagedThreadId As Integer = CType(State, Integer)
        SyncLock Me.m_ConnCloseTimers
            ' Ein inzwischen von OpenConnection entfernter Timer schliesst nichts mehr.
            If Me.m_ConnCloseTimers.ContainsKey(ManagedThreadId) AndAlso Me.pConnections.ContainsKey(ManagedThreadId) AndAlso Me.pConnections(ManagedThreadId).State = ConnectionState.Open Then
                ' The connection is closed but stays in pConnections, so OpenConnection reopens
                ' this same object.
                Me.pConnections(ManagedThreadId).Close()
            End If
            ' Set even when the timer entry was already gone and nothing was closed.
            pConnOpen = False
            ' Disposes and removes its own timer, so a later CloseConnection on that thread
            ' schedules a fresh one.
            If Me.m_ConnCloseTimers.ContainsKey(ManagedThreadId) Then
                Me.m_ConnCloseTimers(ManagedThreadId).Dispose()
                Me.m_ConnCloseTimers.Remove(ManagedThreadId)
            End If
        End SyncLock
    End Sub


    ''' <summary>
    ''' Factory for the OleDb provider, looked up by its registered invariant name.
    ''' </summary>
    Public Overrides Function GetProviderFactory() As System.Data.Common.DbProviderFactory
        Return System.Data.Common.DbProviderFactories.GetFactory("System.Data.OleDb")
    End Function

    ''' <summary>
    ''' Works only on an already open connection for this thread and opens nothing itself. It
    ''' returns Nothing when there is none or when schema reading fails.
    ''' </summary>
    Public Overrides Function GetTables() As DataTable
        Dim ManagedThreadId As Integer = Thread.CurrentThread.ManagedThreadId
        If Me.pConnections.ContainsKey(ManagedThreadId) AndAlso Me.pConnections(ManagedThreadId).State = ConnectionState.Open Then
            Try
                ' The restriction array is catalog, schema, table name, table type; only the type
                ' filter is set.
                Dim TablesNNames As DataTable = Me.pConnections(ManagedThreadId).GetSchema("tables", New String() {Nothing, Nothing, Nothing, "TABLE"})
                ' Access reports linked pass-through queries under their own table type. They are
                ' fetched separately and appended below so callers see them as tables.
                Dim TablesOds As DataTable = Me.pConnections(ManagedThreadId).GetSchema("tables", New String() {Nothing, Nothing, Nothing, "PASS-THROUGH"})

                For Each row As DataRow In TablesOds.Rows
                    TablesNNames.ImportRow(row)
                Next

                Return TablesNNames

            Catch ex As Exception
                Return Nothing
            End Try
        End If
        Return Nothing
    End Function

    ''' <summary>
    ''' Uses the calling thread's connection as it stands. A missing or closed connection makes
    ''' GetSchema throw, which is caught, and the method returns Nothing.
    ''' </summary>
    Public Overrides Function GetViews() As DataTable
        Try
            Dim ManagedThreadId As Integer = Thread.CurrentThread.ManagedThreadId
            Return Me.pConnections(ManagedThreadId).GetSchema("tables", New String() {Nothing, Nothing, Nothing, "VIEW"})
        Catch ex As Exception

        End Try
        Return Nothing
    End Function

    ''' <summary>
    ''' The third restriction is the table name, so only that table's columns come back; any failure
    ''' gives Nothing.
    ''' </summary>
    Public Overrides Function GetColumns(ByVal TableName As String) As DataTable
        Try
            Dim ManagedThreadId As Integer = Thread.CurrentThread.ManagedThreadId
            Return Me.pConnections(ManagedThreadId).GetSchema("columns", New String() {Nothing, Nothing, TableName, Nothing})
        Catch ex As Exception
            Return Nothing
        End Try
    End Function

    ''' <summary>
    ''' Records whether the connection was open beforehand, so the Finally block schedules a close
    ''' only for a connection this call opened.
    ''' </summary>
    Public Overrides Function GetDataTable(ByVal TableName As String) As DataTable
        Dim IsOpen As Boolean = Me.IsConnOpen
        If Me.OpenConnection Then

            Try
                Dim ManagedThreadId As Integer = Thread.CurrentThread.ManagedThreadId
                ' TableName is put into the SQL text unchanged, so names with spaces must already
                ' carry their brackets.
                Dim cmd As New Data.OleDb.OleDbCommand("SELECT * FROM " & TableName, Me.pConnections(ManagedThreadId))
                Dim DataAdapter As New OleDbDataAdapter
                DataAdapter.SelectCommand = cmd
                Dim dt As New DataTable(TableName)
                DataAdapter.Fill(dt)

                Return dt
            Catch ex As Exception
                Return Nothing
            Finally
                ' Runs after the return value is set, so the filled table is still returned; the
                ' close is only scheduled.
                If Not IsOpen Then Me.CloseConnection()
            End Try
        End If
        Return Nothing
    End Function

    ''' <summary>
    ''' Like GetDataTable but selects one column. Col gets brackets here, while Tablename is used
    ''' unchanged.
    ''' </summary>
    Public Overrides Function GetDataCol(ByVal Tablename As String, ByVal Col As String) As DataTable
        Dim IsOpen As Boolean = Me.IsConnOpen
        If Me.OpenConnection Then
            Try
                Dim ManagedThreadId As Integer = Thread.CurrentThread.ManagedThreadId
                Dim cmd As New Data.OleDb.OleDbCommand("SELECT [" & Col & "] FROM " & Tablename, Me.pConnections(ManagedThreadId))
                Dim DataAdapter As New OleDbDataAdapter
                DataAdapter.SelectCommand = cmd
                Dim dt As New DataTable(Tablename)
                DataAdapter.Fill(dt)

                Return dt
            Catch ex As Exception
                Return Nothing
            Finally
                If Not IsOpen Then Me.CloseConnection()
            End Try
        End If
        Return Nothing
    End Function


    ''' <summary>
    ''' Both public overloads go through ExcecuteNonQueryTrans without a transaction.
    ''' </summary>
    Public Overrides Function ExcecuteNonQuery(ByVal SQL As String) As Boolean
        Return Me.ExcecuteNonQueryTrans(SQL, Nothing)
    End Function

    Public Overrides Function ExcecuteNonQuery(ByVal SQL As String, ByVal ParamArray Params() As System.Data.Common.DbParameter) As Boolean
        Return Me.ExcecuteNonQueryTrans(SQL, Nothing, Params)
    End Function



    Public Function ExcecuteNonQueryTrans(ByVal SQL As String, ByVal trans As OleDbTransaction) As Boolean
        Return Me.ExcecuteNonQueryTrans(SQL, trans, Nothing)
    End Function

    ''' <summary>
    ''' Returns True once the command has run, and False if no connection could be opened. Execution
    ''' errors are rethrown after any close this call needs is scheduled.
    ''' </summary>
    Public Function ExcecuteNonQueryTrans(ByVal SQL As String, ByVal trans As OleDbTransaction, ByVal ParamArray Params() As System.Data.Common.DbParameter) As Boolean


        Dim Result As Boolean
        Dim MustClose As Boolean = False
        Dim ManagedThreadId As Integer = Thread.CurrentThread.ManagedThreadId
        ' MustClose is set even when OpenConnection fails, so a failed open still leads to
        ' CloseConnection.
        If Not Me.pConnections.ContainsKey(ManagedThreadId) OrElse Me.pConnections(ManagedThreadId).State <> ConnectionState.Open Then
            Me.OpenConnection()
            MustClose = True
        End If


        Try
            If Me.IsConnOpen Then
                Dim cmd As OleDb.OleDbCommand
                If trans Is Nothing Then
                    cmd = New OleDb.OleDbCommand(SQL, Me.pConnections(ManagedThreadId))
                Else
                    ' A transaction must belong to this thread's connection, because the command
                    ' is bound to both.
                    cmd = New OleDb.OleDbCommand(SQL, Me.pConnections(ManagedThreadId), trans)
                End If
                If Not Params Is Nothing AndAlso Params.Length > 0 Then
                    cmd.Parameters.AddRange(Params)
                End If
                cmd.ExecuteNonQuery()
                Result = True
                ' Leaves the Try so the Result = False line below runs only when the connection
                ' was not open.
                Exit Try
            End If
            Result = False
        Catch ex As Exception
            If MustClose Then
                Me.CloseConnection()
            End If
            Throw ex
        End Try
        If MustClose Then
            Me.CloseConnection()
        End If
        Return Result
    End Function

    ''' <summary>
    ''' Passing Nothing as the ParamArray gives Params = Nothing, which the overload below checks
    ''' for.
    ''' </summary>
    Public Overrides Function RunQuery(ByVal SQL As String) As DataTable

        Return Me.RunQuery(SQL, Nothing)

    End Function

    ''' <summary>
    ''' Returns the filled table, or Nothing when no connection opened or the SQL is only
    ''' whitespace. Errors are rethrown, and Finally schedules the close for a connection this call
    ''' opened.
    ''' </summary>
    Public Overrides Function RunQuery(ByVal SQL As String, ByVal ParamArray Params() As System.Data.Common.DbParameter) As DataTable
        Dim MustClose As Boolean = False
        Dim ManagedThreadId As Integer = Thread.CurrentThread.ManagedThreadId
        If Not Me.pConnections.ContainsKey(ManagedThreadId) OrElse Me.pConnections(ManagedThreadId).State <> ConnectionState.Open Then
            Me.OpenConnection()
            MustClose = True
        End If

        Try
            ' And is not short-circuiting, so SQL.Trim runs even when the connection is closed.
            If Me.IsConnOpen And SQL.Trim.Length > 0 Then
                Dim cmd As New OleDb.OleDbCommand(SQL, Me.pConnections(ManagedThreadId))
                If Not Params Is Nothing AndAlso Params.Length > 0 Then
                    cmd.Parameters.AddRange(Params)
                End If
                Dim dt As New Data.DataTable
                Dim da As New OleDbDataAdapter(cmd)
                da.Fill(dt)
                Return dt
            End If
            Return Nothing
        Catch ex As Exception
            Throw ex
        Finally
            If MustClose Then
                Me.CloseConnection()
            End If
        End Try
    End Function

    ''' <summary>
    ''' Opens the connection itself, so the RunQuery call inside sees it open and leaves the close
    ''' to this method. It returns row 0 of the result, or Nothing when there are no rows.
    ''' </summary>
    Public Overrides Function GetFirstRow(ByVal SQL As String) As DataRow
        Dim IsOpen As Boolean = Me.IsConnOpen
        If Not Me.IsConnOpen Then
            Me.OpenConnection()
        End If
        If Me.IsConnOpen Then
            Dim dt As DataTable = Me.RunQuery(SQL)
            If Not dt Is Nothing AndAlso dt.Rows.Count > 0 Then
                Return dt.Rows(0)
            End If
        End If

        If Not IsOpen AndAlso Me.IsConnOpen Then
            Me.CloseConnection()
        End If

        Return Nothing
    End Function

    ''' <summary>
    ''' Default property: ds(sql) returns a reader on this thread's connection. Nothing here opens
    ''' the connection, so it must already be open, and the caller must close the reader.
    ''' </summary>
    Default Public Overloads Overrides ReadOnly Property DataReader(ByVal SQL As String) As System.Data.Common.DbDataReader
        Get
            Dim ManagedThreadId As Integer = Thread.CurrentThread.ManagedThreadId
            Dim cmd As OleDbCommand = CType(Me.pConnections(ManagedThreadId).CreateCommand, OleDbCommand)
            cmd.CommandText = SQL
            Return cmd.ExecuteReader
        End Get
    End Property

    ''' <summary>
    ''' Same lookup as DbConn but typed as the common DbConnection for base-class callers.
    ''' </summary>
    Public Overrides ReadOnly Property Connection() As System.Data.Common.DbConnection
        Get
            Dim ManagedThreadId As Integer = Thread.CurrentThread.ManagedThreadId
            If Me.pConnections.ContainsKey(ManagedThreadId) Then
                Return Me.pConnections(ManagedThreadId)
            End If
            Return Nothing
        End Get

    End Property

    ''' <summary>
    ''' ExecuteScalar gives the first column of the first row, or Nothing when there are no rows. An
    ''' exception passes straight up, past the CloseConnection call.
    ''' </summary>
    Public Overrides Function GetValue(ByVal SQL As String) As Object
        Dim ManagedThreadId As Integer = Thread.CurrentThread.ManagedThreadId
        Dim MustClose As Boolean = False
        If Not Me.pConnections.ContainsKey(ManagedThreadId) OrElse Me.pConnections(ManagedThreadId).State <> ConnectionState.Open Then
            Me.OpenConnection()
            MustClose = True
        End If
        Dim cmd As OleDbCommand = CType(Me.pConnections(ManagedThreadId).CreateCommand(), System.Data.OleDb.OleDbCommand)
        cmd.CommandText = SQL
        Dim o As Object = cmd.ExecuteScalar()
        If MustClose Then
            Me.CloseConnection()
        End If

        Return o
    End Function

    ''' <summary>
    ''' OLE DB text commands bind parameters by position to ? markers, so Params must come in marker
    ''' order; their names do not bind them.
    ''' </summary>
    Public Overrides Function GetValue(ByVal SQL As String, ByVal ParamArray Params() As System.Data.Common.DbParameter) As Object
        Dim ManagedThreadId As Integer = Thread.CurrentThread.ManagedThreadId
        Dim MustClose As Boolean = False
        If Not Me.pConnections.ContainsKey(ManagedThreadId) OrElse Me.pConnections(ManagedThreadId).State <> ConnectionState.Open Then
            Me.OpenConnection()
            MustClose = True
        End If
        Dim cmd As OleDbCommand = CType(Me.pConnections(ManagedThreadId).CreateCommand(), System.Data.OleDb.OleDbCommand)
        If Not Params Is Nothing Then
            cmd.Parameters.AddRange(Params)
        End If
        cmd.CommandText = SQL
        Dim o As Object = cmd.ExecuteScalar()
        If MustClose Then
            Me.CloseConnection()
        End If
        Return o
    End Function

    ''' <summary>
    ''' ColumnIndex is zero-based against the RunQuery result, and an index out of range throws. A
    ''' query with no rows returns Nothing.
    ''' </summary>
    Public Overrides Function GetValue(ByVal SQL As String, ByVal ColumnIndex As Integer) As Object
        Dim IsOpen As Boolean = Me.IsConnOpen
        If Not Me.IsConnOpen Then
            Me.OpenConnection()
        End If
        If Me.IsConnOpen Then

            Dim dt As DataTable = Me.RunQuery(SQL)
            If Not dt Is Nothing AndAlso dt.Rows.Count > 0 Then
                Return dt.Rows(0)(ColumnIndex)
            End If
        End If
        If Not IsOpen AndAlso Me.IsConnOpen Then
            Me.CloseConnection()
        End If
        Return Nothing
    End Function

    ''' <summary>
    ''' The close is scheduled before the value is read, which is harmless: the DataTable is already
    ''' filled and no longer needs the connection. Exceptions are rethrown after the same close.
    ''' </summary>
    Public Overrides Function GetValue(ByVal SQL As String, ByVal ColumnName As String) As Object
        Dim IsOpen As Boolean = Me.IsConnOpen
        Try
            If Not Me.IsConnOpen Then
                Me.OpenConnection()
            End If
            If Me.IsConnOpen Then

                Dim dt As DataTable = Me.RunQuery(SQL)
                If Not dt Is Nothing AndAlso dt.Rows.Count > 0 Then
                    If Not IsOpen AndAlso Me.IsConnOpen Then
                        Me.CloseConnection()
                    End If
                    Return dt.Rows(0)(ColumnName)
                End If
            End If
        Catch ex As Exception
            If Not IsOpen AndAlso Me.IsConnOpen Then
                Me.CloseConnection()
            End If
            Throw ex
        End Try
        Return Nothing
    End Function

    Public Overrides Sub ExcecuteProcedure(ByVal Procedure As String, ByVal ParamArray Params() As System.Data.Common.DbParameter)
    End Sub
    Public Overrides Function ExcecuteProcedureQuery(ByVal Procedure As String, ByVal ParamArray Params() As System.Data.Common.DbParameter) As System.Data.DataTable
        Return Nothing
    End Function
    Public Overrides Function ExcecuteProcedureSkalar(ByVal Procedure As String, ByVal ParamArray Params() As System.Data.Common.DbParameter) As Object
        Return Nothing
    End Function


    Public Overrides Sub ExcecuteProcedure(ByVal Procedure As String, ByVal Transaction As System.Data.Common.DbTransaction, ByVal ParamArray Params() As System.Data.Common.DbParameter)
    End Sub
    Public Overrides Function ExcecuteProcedureQuery(ByVal Procedure As String, ByVal Transaction As System.Data.Common.DbTransaction, ByVal ParamArray Params() As System.Data.Common.DbParameter) As System.Data.DataTable
        Return Nothing
    End Function
    Public Overrides Function ExcecuteProcedureSkalar(ByVal Procedure As String, ByVal Transaction As System.Data.Common.DbTransaction, ByVal ParamArray Params() As System.Data.Common.DbParameter) As Object
        Return Nothing
    End Function

    ''' <summary>
    ''' OleDb parameters to pass to the Params overloads above; their names do not bind them to
    ''' positions.
    ''' </summary>
    Public Overrides Function GetNewParameter() As System.Data.Common.DbParameter
        Return New System.Data.OleDb.OleDbParameter
    End Function

    Public Overrides Function GetNewParameter(ByVal Name As String, ByVal value As Object) As System.Data.Common.DbParameter
        Return New System.Data.OleDb.OleDbParameter(Name, value)
    End Function

    ''' <summary>
    ''' An adapter with no command; the caller has to set SelectCommand before Fill.
    ''' </summary>
    Public Overrides Function GetDataAdapter() As System.Data.Common.DbDataAdapter
        Return New System.Data.OleDb.OleDbDataAdapter
    End Function
    Public Overrides Function GetDataAdapter(ByVal cmd As System.Data.Common.DbCommand) As System.Data.Common.DbDataAdapter
        Return New System.Data.OleDb.OleDbDataAdapter(cmd)
    End Function

    ''' <summary>
    ''' Deserialization constructor: each stored entry is matched to a cached field by name, and
    ''' entries with no such field are skipped.
    ''' </summary>
    Public Sub New(ByVal info As System.Runtime.Serialization.SerializationInfo, ByVal context As System.Runtime.Serialization.StreamingContext)
        If m_TypeFieldInfo Is Nothing Then
            Me.GetClassTypeInfos()
        End If
        For Each se As System.Runtime.Serialization.SerializationEntry In info
            If m_TypeFieldInfo.ContainsKey(se.Name) Then
                Dim fi As System.Reflection.FieldInfo = m_TypeFieldInfo(se.Name)
                ' The password field is matched by name regardless of case. GetObjectData
                ' encrypted it with the same two arguments.
                If se.Name.ToUpper = "PPASSWD" Then
                    Dim val As String = CType(se.Value, String)
                    Dim pwd As String

                    Try
                        pwd = TORTERIO.Crypto.AESCrypto.DecryptByPassword(val, "CRYPTO_PASSWORD", "CRYPTO_SALT")
                        ' A value that decrypts to Nothing or throws is kept as stored, so an
                        ' unencrypted password still loads.
                        If pwd Is Nothing Then
                            pwd = CType(se.Value, String)
                        End If
                    Catch ex As Exception
                        pwd = CType(se.Value, String)
                    End Try
                    fi.SetValue(Me, pwd)
                Else
                    ' Only the type names are compared. On a mismatch, info.GetValue converts to
                    ' the field's type, and if that fails the field keeps its default.
                    If se.ObjectType.Name = fi.FieldType.Name Then
                        fi.SetValue(Me, se.Value)
                    Else
                        Try
                            Dim o As Object = info.GetValue(se.Name, fi.FieldType)
                            fi.SetValue(Me, o)
                        Catch ex As Exception
                        End Try

                    End If
                End If

            End If
        Next
    End Sub

    ''' <summary>
    ''' Writes every cached field under its own name, so the constructor above can map each entry
    ''' back by reflection. The password is written only after EncryptByPassword.
    ''' </summary>
    Public Sub GetObjectData(ByVal info As System.Runtime.Serialization.SerializationInfo, ByVal context As System.Runtime.Serialization.StreamingContext) Implements System.Runtime.Serialization.ISerializable.GetObjectData
        If m_TypeFieldInfo Is Nothing Then
            Me.GetClassTypeInfos()
        End If
        For Each fi As System.Reflection.FieldInfo In m_TypeFieldInfo.Values
            If fi.Name.ToUpper = "PPASSWD" Then
                Dim pWd As String = CType(fi.GetValue(Me), String)
                pWd = TORTERIO.Crypto.AESCrypto.EncryptByPassword(pWd, "CRYPTO_PASSWORD", "CRYPTO_SALT")
                info.AddValue(fi.Name, pWd)
            Else
                info.AddValue(fi.Name, fi.GetValue(Me))
            End If
        Next
    End Sub

    Public Sub OnDeserialization(ByVal sender As Object) Implements System.Runtime.Serialization.IDeserializationCallback.OnDeserialization

    End Sub


    ''' <summary>
    ''' Builds the shared cache from the runtime type of the first instance that needs it. Every
    ''' later instance of any type uses that same cache.
    ''' </summary>
    Private Sub GetClassTypeInfos()
        Dim t As Type = Me.GetType
        Dim Fields() As Reflection.FieldInfo = t.GetFields(Reflection.BindingFlags.Instance Or Reflection.BindingFlags.NonPublic Or Reflection.BindingFlags.Public)
        m_TypeFieldInfo = New Dictionary(Of String, System.Reflection.FieldInfo)
        For i As Integer = 0 To Fields.Length - 1
            ' NonSerialized fields such as the timer map are left out, so they are neither written
            ' nor restored.
            If Fields(i).IsNotSerialized = False Then
                m_TypeFieldInfo.Add(Fields(i).Name, Fields(i))
            End If
        Next
    End Sub

End Class
