' Provides SQL Server access for the TORTERIODataSource base type. It keeps one SqlConnection per
' managed thread in the inherited pConnections map, keyed by ManagedThreadId, so every calling
' thread works on its own connection object. OpenConnection builds the connection string from the
' server, the default database and either Windows or SQL login, creates or reopens the current
' thread's entry, and can borrow the connection of a FailSaveConnection instance when opening
' fails. The query and procedure helpers open the thread's connection when it is not open, run a
' SqlCommand, pass the elapsed time to LogTime, and close the connection again on some paths when
' they opened it. Custom serialization writes the instance fields through a shared reflection map,
' encrypting the password field on write and decrypting it on read.
Option Explicit On
Imports System.Runtime.Serialization
Imports System.Reflection
Imports System.Data.SqlClient
Imports System.Data.Common
Imports System.Threading
Imports System.ComponentModel

<Serializable()> _
Public NotInheritable Class TORTERIOSqlServerDS
    Inherits TORTERIODataSource
    Implements ISerializable, IDeserializationCallback

    Dim pServerName As String
    Dim pIntegratedSecurity As Boolean
    Dim pDefaultDB As String
    ''' <summary>
    ''' A second instance whose connection for the current thread is taken over by OpenConnection
    ''' when opening this instance's own connection throws.
    ''' </summary>
    Dim pFailSaveConnection As TORTERIOSqlServerDS

    Private Const pConnStrIN As String = "Data Source=@servername;Initial Catalog=@defdb;Trusted_Connection=True;"
    ''' <summary>
    ''' Template for SQL login; the tcp: prefix makes SqlClient use TCP, and with
    ''' MultipleActiveResultSets off a connection serves only one open reader at a time, which
    ''' matters for the reader returned by DataReader.
    ''' </summary>
    Private Const pConnStrSQL As String = "Data Source=tcp:@servername;Initial Catalog=@defdb;User ID=@user;Password=@pwd;" & _
                                            "MultipleActiveResultSets=False;Workstation ID=RKVViev"

#Region " Properties "
    ''' <summary>
    ''' Returns the inherited pConnectionString, which OpenConnection overwrites with the masked
    ''' built string on every call; OpenConnection never connects with a value set here, because it
    ''' always uses BuildConnectionString.
    ''' </summary>
    <Browsable(False)> _
    Public Property ConnStr() As String
        Get
            Return pConnectionString
        End Get
        Set(ByVal value As String)
            pConnectionString = value
        End Set
    End Property

    <System.ComponentModel.ReadOnly(True)> _
    <DisplayName("Server Name"), Category("Verbindungseigenschaften")> _
    Public ReadOnly Property ServerName() As String
        Get
            Return pServerName
        End Get

    End Property
    ''' <summary>
    ''' Returns the Boolean field through a String-typed property, so VB's implicit conversion shows
    ''' "True" or "False" in the property grid; IntegratedSecurityBool below is the typed, writable
    ''' form.
    ''' </summary>
    <System.ComponentModel.ReadOnly(True)> _
    <Category("Verbindungseigenschaften")> _
    <DisplayName("Windows Authentifizierung")> _
    Public ReadOnly Property IntegratedSecurity() As String
        Get
            Return pIntegratedSecurity
        End Get
    End Property
    <Browsable(False)> _
    Public Property IntegratedSecurityBool() As Boolean
        Get
            Return pIntegratedSecurity
        End Get
        Set(ByVal value As Boolean)
            pIntegratedSecurity = value
        End Set
    End Property

    <Browsable(False)> _
    Public ReadOnly Property UserName() As String
        Get
            Return pUser
        End Get
    End Property

    <System.ComponentModel.ReadOnly(True)> _
    <CategoryAttribute("Verbindungseigenschaften"), DisplayName("Standard Datenbank")> _
    Public ReadOnly Property DefaultDatabase() As String
        Get
            Return pDefaultDB
        End Get

    End Property
    ''' <summary>
    ''' Looks up the current thread's connection without opening one and returns Nothing when this
    ''' thread has no entry; GetDataTable and GetDataCol use it to learn whether the connection was
    ''' already open before they ran.
    ''' </summary>
    <Browsable(False)> _
    Public Overloads ReadOnly Property DbConn() As SqlConnection
        Get
            Dim threadID As Int32 = Thread.CurrentThread.ManagedThreadId
            If pConnections.ContainsKey(threadID) Then
                Return CType(pConnections(threadID), SqlConnection)
            End If
            Return Nothing
        End Get
    End Property


    ''' <summary>
    ''' Indexer that runs SQL on the current thread's existing connection and hands the open reader
    ''' to the caller; it does not open a connection, so the entry must already exist and be open,
    ''' and the caller must close the reader before running other commands on that connection.
    ''' </summary>
    <Browsable(False)> _
    Default Public Overrides ReadOnly Property DataReader(ByVal SQL As String) As System.Data.Common.DbDataReader
        Get
            Dim threadID As Int32 = Thread.CurrentThread.ManagedThreadId
            Dim cmd As SqlCommand = CType(pConnections(threadID).CreateCommand, SqlCommand)
            cmd.CommandText = SQL
            Return cmd.ExecuteReader()
        End Get
    End Property

    ''' <summary>
    ''' Opens lazily: a thread without an entry gets one through OpenConnection, and the entry is
    ''' returned whether or not opening succeeded, so callers should check its State.
    ''' </summary>
    <Browsable(False)> _
    Public Overrides ReadOnly Property Connection() As System.Data.Common.DbConnection
        Get
            Dim threadID As Int32 = Thread.CurrentThread.ManagedThreadId
            If pConnections.ContainsKey(threadID) Then
                Return pConnections(threadID)
            Else
                OpenConnection()
                Return pConnections(threadID)
            End If
        End Get
    End Property

    <Browsable(False)> _
    Public Property FailSaveConnection() As TORTERIOSqlServerDS
        Get
            Return pFailSaveConnection
        End Get
        Set(ByVal value As TORTERIOSqlServerDS)
            pFailSaveConnection = value
        End Set
    End Property

    ''' <summary>
    ''' Yes/No text for the property grid, derived only from whether a fail-save instance is
    ''' assigned.
    ''' </summary>
    <CategoryAttribute("Verbindungseigenschaften"), DisplayName("Fail Save Verbindung vorhanden")> _
    Public ReadOnly Property FailSaveConnectionAviable() As String
        Get
            Return IIf(pFailSaveConnection Is Nothing, "Nein", "Ja")
        End Get
    End Property
#End Region

    Public Sub New()
        MyBase.New()
    End Sub

    ''' <summary>
    ''' Windows-authentication constructor; no user name is set, and the password field gets a fixed
    ''' non-empty placeholder.
    ''' </summary>
    Public Sub New(ByVal ServerName As String, ByVal DefDb As String)
        MyBase.New()
        pIntegratedSecurity = True
        pServerName = ServerName
        pDefaultDB = DefDb
        pPassWd = "noPass"
    End Sub

    ''' <summary>
    ''' SQL-login constructor; user and password are stored and later put into the connection string
    ''' by BuildConnectionString.
    ''' </summary>
    Public Sub New(ByVal ServerName As String, ByVal DefDb As String, ByVal User As String, ByVal PassWd As String)
        MyBase.New()
        pIntegratedSecurity = False
        pServerName = ServerName
        pDefaultDB = DefDb
        pUser = User
        pPassWd = PassWd
    End Sub

    ''' <summary>
    ''' Worked example: with SQL login, server "SRV1", database "Main", user "app" and password
    ''' "pw", the result starts "Data Source=tcp:SRV1;Initial Catalog=Main;User
    ''' ID=app;Password=pw;", followed by the fixed MARS and workstation settings.
    ''' </summary>
    Protected Overrides Function BuildConnectionString() As String
        Dim csb As String = ""
        If pIntegratedSecurity Then
            csb = pConnStrIN.Replace("@servername", pServerName).Replace("@defdb", pDefaultDB)
        Else
            csb = pConnStrSQL.Replace("@servername", pServerName).Replace("@defdb", pDefaultDB)
            csb = csb.Replace("@user", pUser).Replace("@pwd", pPassWd)
        End If

        Return csb
    End Function

    ''' <summary>
    ''' The whole body runs under SyncLock on pConnections, so threads adding or reopening entries
    ''' are serialized. It returns True when this thread's connection ends up open. On failure it
    ''' stores the exception in pLastError, raises ConnectionStateChanged with Broken, and returns
    ''' False. pConnOpen is a single flag for the instance, so it reflects whichever thread opened
    ''' last.
    ''' </summary>
    Public Overrides Function OpenConnection() As Boolean
        Dim ConnString As String = BuildConnectionString()
        Dim ThreadID As Int32 = Thread.CurrentThread.ManagedThreadId
        SyncLock pConnections
            ' The stored copy has every occurrence of the password text replaced with **PASSWD**,
            ' while the unmasked ConnString is still used for the new SqlConnection.
            pConnectionString = If(String.IsNullOrEmpty(PassWd), ConnString, ConnString.Replace(PassWd, "**PASSWD**"))
            Try
                If Not pConnections.ContainsKey(ThreadID) Then
                    pConnections.Add(ThreadID, New SqlConnection(ConnString))
                    ' A connection is registered only when its entry is first created; an existing
                    ' Closed entry is reopened without registering again.
                    RegisterConnectionChangedEvent()
                End If

                ' Closed or Broken entries are reopened here; an entry left Closed by
                ' ExcecuteProcedureQuery's CloseConnection reader behavior comes through this
                ' path.
                If pConnections(ThreadID).State <> ConnectionState.Open Then
                    Try
                        pConnections(ThreadID).Open()
                    Catch ex As Exception
                        ' Fallback: when the fail-save instance opens, its SqlConnection object
                        ' for this thread replaces this instance's entry, so both instances then
                        ' share one connection object and closing it through either one affects
                        ' both.
                        If FailSaveConnection IsNot Nothing Then
                            If FailSaveConnection.OpenConnection() Then
                                pConnections(ThreadID) = FailSaveConnection.pConnections(ThreadID)
                                RegisterConnectionChangedEvent()
                            Else
                                ' Rethrown into the outer Catch, which turns the failure into a
                                ' False return.
                                Throw ex
                            End If
                        Else
                            Throw ex
                        End If
                    End Try
                End If

                pConnOpen = True
                Return True
            Catch ex As Exception
                pLastError = ex
                ' If the entry was never added, for example because the SqlConnection constructor
                ' rejected the string, no event is raised and the function ends without a Return,
                ' which yields the Boolean default False.
                If pConnections.ContainsKey(ThreadID) Then
                    ConnectionStateChanged(Me, New System.Data.StateChangeEventArgs(pConnections(ThreadID).State, Data.ConnectionState.Broken))
                    pConnOpen = False
                    Return False
                End If
            End Try
        End SyncLock
    End Function

    ''' <summary>
    ''' Closes and removes this thread's entry, so the next OpenConnection builds a fresh
    ''' SqlConnection. Errors while closing are swallowed, and pConnOpen is left unchanged.
    ''' </summary>
    Public Overrides Sub CloseConnection()
        Try
            Dim ThreadID As Int32 = Thread.CurrentThread.ManagedThreadId
            If pConnections.ContainsKey(ThreadID) Then
                pConnections(ThreadID).Close()
                pConnections.Remove(ThreadID)
            End If
        Catch ex As Exception
            'Eigentlich sollten wir ja eine Exception haben, aber wir haben schon keine Verbindung
        End Try
    End Sub

    ''' <summary>
    ''' Resolves the factory through the provider invariant name, which must be registered with
    ''' DbProviderFactories.
    ''' </summary>
    Public Overrides Function GetProviderFactory() As System.Data.Common.DbProviderFactory
        Return System.Data.Common.DbProviderFactories.GetFactory("System.Data.SqlClient")
    End Function

    ''' <summary>
    ''' The restriction array for the "tables" schema collection is catalog, schema, table name and
    ''' table type, so "BASE TABLE" keeps user tables and drops views. Returns Nothing when this
    ''' thread's connection is not open, and an empty table when GetSchema fails.
    ''' </summary>
    Public Overrides Function GetTables() As System.Data.DataTable
        Dim ThreadID As Int32 = Thread.CurrentThread.ManagedThreadId
        If pConnections.ContainsKey(ThreadID) AndAlso pConnections(ThreadID).State = ConnectionState.Open Then
            Try
                Return pConnections(ThreadID).GetSchema("tables", {Nothing, Nothing, Nothing, "BASE TABLE"})
            Catch ex As Exception
                Return New DataTable
            End Try
        Else
            Return Nothing
        End If
    End Function

    ''' <summary>
    ''' Same query as GetTables filtered to "VIEW", but both a closed connection and a GetSchema
    ''' error yield Nothing here.
    ''' </summary>
    Public Overrides Function GetViews() As System.Data.DataTable
        Try
            Dim ThreadID As Int32 = Thread.CurrentThread.ManagedThreadId
            If pConnections.ContainsKey(ThreadID) AndAlso pConnections(ThreadID).State = ConnectionState.Open Then
                Return pConnections(ThreadID).GetSchema("tables", {Nothing, Nothing, Nothing, "VIEW"})
            End If
        Catch ex As Exception

        End Try
        Return Nothing
    End Function

    ''' <summary>
    ''' In the "columns" restrictions the third slot is the table name, so only that table's columns
    ''' are returned, from every catalog and schema visible to the connection; a closed connection
    ''' or error yields Nothing.
    ''' </summary>
    Public Overrides Function GetColumns(ByVal TableName As String) As System.Data.DataTable
        Try
            Dim ThreadID As Int32 = Thread.CurrentThread.ManagedThreadId
            If pConnections.ContainsKey(ThreadID) AndAlso pConnections(ThreadID).State = ConnectionState.Open Then
                Return pConnections(ThreadID).GetSchema("columns", {Nothing, Nothing, TableName, Nothing})
            End If
        Catch ex As Exception

        End Try
        Return Nothing
    End Function

    ''' <summary>
    ''' WasOpen must be read before OpenConnection, otherwise the Finally block could not tell a
    ''' connection the caller already had open from one opened here.
    ''' </summary>
    Public Overrides Function GetDataTable(ByVal TableName As String) As System.Data.DataTable
        Dim WasOpen As Boolean = DbConn IsNot Nothing AndAlso DbConn.State = ConnectionState.Open
        If OpenConnection() Then
            Try
                Dim ThreadID As Int32 = Thread.CurrentThread.ManagedThreadId
                ' GetDataTable and GetDataCol open this thread's connection and close it in
                ' Finally, unless the caller had it open already. Any error returns Nothing.
                Dim cmd As New SqlCommand("SELECT * FROM " & QuoteTableName(TableName), CType(pConnections(ThreadID), SqlConnection))
                ' For example, TableName "dbo.Orders" becomes "SELECT * FROM [dbo].[Orders]",
                ' while the DataTable keeps the unquoted "dbo.Orders" as its name.
                Dim adapt As New SqlDataAdapter
                adapt.SelectCommand = cmd
                Dim tbl As New DataTable(TableName)
                adapt.Fill(tbl)
                Return tbl
            Catch ex As Exception
                Return Nothing
            Finally
                If Not WasOpen Then CloseConnection()
            End Try
        End If
        Return Nothing
    End Function

    Public Overrides Function GetDataCol(ByVal Tablename As String, ByVal Col As String) As DataTable
        Dim WasOpen As Boolean = DbConn IsNot Nothing AndAlso DbConn.State = ConnectionState.Open
        If OpenConnection() Then
            Try
                Dim ThreadID As Int32 = Thread.CurrentThread.ManagedThreadId
                ' The column is bracket-quoted with any ] doubled, so "a]b" becomes [a]]b]; the
                ' table name goes through QuoteTableName.
                Dim cmd As New SqlCommand("SELECT [" & Col.Replace("]", "]]") & "] FROM " & QuoteTableName(Tablename), CType(pConnections(ThreadID), SqlConnection))
                Dim adapt As New SqlDataAdapter
                adapt.SelectCommand = cmd
                Dim tbl As New DataTable(Tablename)
                adapt.Fill(tbl)
                Return tbl
            Catch ex As Exception
                Return Nothing
            Finally
                If Not WasOpen Then CloseConnection()
            End Try
        End If
        Return Nothing
    End Function

    ''' <summary>
    ''' Both non-transactional overloads funnel into ExcecuteNonQueryTrans with a Nothing
    ''' transaction.
    ''' </summary>
    Public Overrides Function ExcecuteNonQuery(ByVal SQL As String, ByVal ParamArray Params() As DbParameter) As Boolean
        Return ExcecuteNonQueryTrans(SQL, Nothing, Params)
    End Function

    Public Overrides Function ExcecuteNonQuery(ByVal SQL As String) As Boolean
        Return ExcecuteNonQueryTrans(SQL, Nothing)
    End Function

    Public Function ExcecuteNonQueryTrans(ByVal SQL As String, ByVal trans As DbTransaction) As Boolean
        ' Passing Nothing for the ParamArray leaves Params as Nothing, which the Params check in
        ' the full overload skips.
        Return ExcecuteNonQueryTrans(SQL, trans, Nothing)
    End Function

    ''' <summary>
    ''' Opens the thread's connection if needed and records that in Openet. The open result is
    ''' judged by the instance-wide pConnOpen, and when that flag is False the method returns False
    ''' without running anything. A connection opened here is closed only when the command throws;
    ''' on success it stays open for later calls.
    ''' </summary>
    Public Function ExcecuteNonQueryTrans(ByVal SQL As String, ByVal trans As DbTransaction, ByVal ParamArray Params() As DbParameter) As Boolean
        Dim Openet As Boolean = False
        Dim thrID = Thread.CurrentThread.ManagedThreadId
        If Not pConnections.ContainsKey(thrID) OrElse pConnections(thrID).State <> ConnectionState.Open Then
            OpenConnection()
            Openet = True
        End If
        Try
            If pConnOpen Then

                Dim cmd As SqlCommand
                If trans Is Nothing Then
                    cmd = New SqlCommand(SQL, CType(pConnections(thrID), SqlConnection))
                Else
                    ' SqlClient requires the transaction to belong to this connection, and a
                    ' connection with a pending local transaction rejects commands that do not
                    ' carry it.
                    cmd = New SqlCommand(SQL, CType(pConnections(thrID), SqlConnection), trans)
                End If

                If Params IsNot Nothing AndAlso Params.Length > 0 Then cmd.Parameters.AddRange(Params)

                ' Timer is seconds since midnight as a Double, so the difference passed to LogTime
                ' is the elapsed time in seconds.
                Dim startTime As Double = Microsoft.VisualBasic.DateAndTime.Timer
                cmd.ExecuteNonQuery()
                LogTime(Microsoft.VisualBasic.DateAndTime.Timer - startTime, cmd.CommandText, Params)

                Return True
            Else
                Return False
            End If
        Catch ex As Exception
            If Openet Then CloseConnection()
            Throw ex
        End Try
    End Function

    ''' <summary>
    ''' Forwards with a Nothing parameter array, which the full overload treats as no parameters.
    ''' </summary>
    Public Overrides Function RunQuery(ByVal SQL As String) As DataTable
        Return RunQuery(SQL, Nothing)
    End Function

    ''' <summary>
    ''' Unlike ExcecuteNonQueryTrans, this closes a connection it opened in Finally on every path,
    ''' success included. The returned DataTable is filled and detached from the connection. SQL
    ''' must not be Nothing, because the check calls Trim on it.
    ''' </summary>
    Public Overrides Function RunQuery(ByVal SQL As String, ByVal ParamArray Params() As DbParameter) As DataTable
        Dim Openet As Boolean = False
        Dim thrID = Thread.CurrentThread.ManagedThreadId
        If Not pConnections.ContainsKey(thrID) OrElse pConnections(thrID).State <> ConnectionState.Open Then
            OpenConnection()
            Openet = True
        End If

        Dim da As SqlDataAdapter = Nothing
        Dim cmd As SqlCommand = Nothing
        Try
            ' Plain And evaluates SQL.Trim even when pConnOpen is False; whitespace-only SQL
            ' returns Nothing without touching the database.
            If pConnOpen And SQL.Trim.Length > 0 Then

                cmd = New SqlCommand
                cmd.Connection = CType(pConnections(thrID), SqlConnection)
                cmd.CommandText = SQL
                If Params IsNot Nothing AndAlso Params.Length > 0 Then cmd.Parameters.AddRange(Params)

                Dim dt As New DataTable
                da = New SqlDataAdapter
                da.SelectCommand = cmd
                Dim startTime As Double = Microsoft.VisualBasic.DateAndTime.Timer
                da.Fill(dt)
                LogTime(Microsoft.VisualBasic.DateAndTime.Timer - startTime, cmd.CommandText, Params)

                cmd.Dispose()
                da.Dispose()
                Return dt
            Else
                Return Nothing
            End If
        Catch ex As Exception
            If cmd IsNot Nothing Then cmd.Dispose()
            If da IsNot Nothing Then da = Nothing
            Throw ex
        Finally
            If Openet Then CloseConnection()
        End Try
    End Function

    ''' <summary>
    ''' Decides on opening and closing by the instance-wide pConnOpen rather than this thread's
    ''' entry; RunQuery itself also opens and closes when needed. With no rows the function value is
    ''' never assigned and Nothing is returned.
    ''' </summary>
    Public Overrides Function GetFirstRow(ByVal SQL As String) As System.Data.DataRow
        Dim oldState As Boolean = pConnOpen

        If Not pConnOpen Then OpenConnection()
        If pConnOpen Then
            Dim dt As DataTable = RunQuery(SQL)
            If dt IsNot Nothing AndAlso dt.Rows.Count > 0 Then GetFirstRow = dt.Rows(0)
        End If
        If Not oldState = True AndAlso pConnOpen Then Me.CloseConnection()
    End Function

    ''' <summary>
    ''' A row found returns straight from inside the If, so the close at the end runs only when no
    ''' row came back or the connection did not open.
    ''' </summary>
    Public Overrides Function GetValue(ByVal SQL As String, ByVal ColumnIndex As Integer) As Object
        Dim oldState As Boolean = pConnOpen

        If Not pConnOpen Then OpenConnection()
        If pConnOpen Then
            Dim dt As DataTable = RunQuery(SQL)
            If dt IsNot Nothing AndAlso dt.Rows.Count > 0 Then Return dt.Rows(0).Item(ColumnIndex)
        End If
        If Not oldState = True AndAlso pConnOpen Then Me.CloseConnection()
    End Function

    ''' <summary>
    ''' Closes before returning the value when it opened the connection, and again on the exception
    ''' path before rethrowing. An empty result returns Nothing.
    ''' </summary>
    Public Overrides Function GetValue(ByVal SQL As String, ByVal ColumnName As String) As Object
        Dim oldState As Boolean = pConnOpen
        Try
            If Not pConnOpen Then OpenConnection()
            If pConnOpen Then
                Dim dt As DataTable = RunQuery(SQL)
                If dt IsNot Nothing AndAlso dt.Rows.Count > 0 Then
                    If Not oldState = True AndAlso pConnOpen Then Me.CloseConnection()
                    Return dt.Rows(0).Item(ColumnName)
                End If
            End If
        Catch ex As Exception
            If Not oldState = True AndAlso pConnOpen Then Me.CloseConnection()
            Throw ex
        End Try
    End Function

    ''' <summary>
    ''' ExecuteScalar yields the first column of the first row, Nothing when there are no rows, and
    ''' DBNull.Value for a SQL NULL; a connection opened here is closed after a successful call.
    ''' </summary>
    Public Overrides Function GetValue(ByVal SQL As String) As Object
        Dim Openet As Boolean = False
        Dim thrID = Thread.CurrentThread.ManagedThreadId
        If Not pConnections.ContainsKey(thrID) OrElse pConnections(thrID).State <> ConnectionState.Open Then
            OpenConnection()
            Openet = True
        End If

        Dim cmd As SqlCommand = CType(pConnections(thrID).CreateCommand(), SqlCommand)
        cmd.CommandText = SQL

        Dim startTime As Double = Microsoft.VisualBasic.DateAndTime.Timer
        Dim retVal As Object = cmd.ExecuteScalar()
        LogTime(Microsoft.VisualBasic.DateAndTime.Timer - startTime, cmd.CommandText, Nothing)

        If Openet Then CloseConnection()
        Return retVal

    End Function

    ''' <summary>
    ''' Parameters are added only when the array is not Nothing; LogTime receives Nothing instead of
    ''' the parameters.
    ''' </summary>
    Public Overrides Function GetValue(ByVal SQL As String, ByVal ParamArray Params() As DbParameter) As Object
        Dim Openet As Boolean = False
        Dim thrID = Thread.CurrentThread.ManagedThreadId
        If Not pConnections.ContainsKey(thrID) OrElse pConnections(thrID).State <> ConnectionState.Open Then
            OpenConnection()
            Openet = True
        End If

        Dim cmd As SqlCommand = CType(pConnections(thrID).CreateCommand(), SqlCommand)

        If Params IsNot Nothing Then cmd.Parameters.AddRange(Params)

        cmd.CommandText = SQL

        Dim startTime As Double = Microsoft.VisualBasic.DateAndTime.Timer
        Dim retVal As Object = cmd.ExecuteScalar()
        LogTime(Microsoft.VisualBasic.DateAndTime.Timer - startTime, cmd.CommandText, Nothing)

        If Openet Then CloseConnection()
        Return retVal

    End Function

    Public Overrides Sub ExcecuteProcedure(ByVal Procedure As String, ByVal ParamArray Params() As DbParameter)
        ' A typed local is passed so overload resolution binds to the DbTransaction overload
        ' instead of reading a bare Nothing as the first element of the ParamArray.
        Dim trans As DbTransaction = Nothing
        ExcecuteProcedure(Procedure, trans, Params)
    End Sub

    Public Overrides Function ExcecuteProcedureQuery(ByVal Procedure As String, ByVal ParamArray Params() As DbParameter) As DataTable
        Dim trans As DbTransaction = Nothing
        Return ExcecuteProcedureQuery(Procedure, trans, Params)
    End Function

    Public Overrides Function ExcecuteProcedureSkalar(ByVal Procedure As String, ByVal ParamArray Params() As DbParameter) As Object
        Dim trans As DbTransaction = Nothing
        Return ExcecuteProcedureSkalar(Procedure, trans, Params)
    End Function

    ''' <summary>
    ''' Runs a stored procedure by name with no result. Transaction must be a SqlTransaction, or the
    ''' cast throws. If pConnOpen is False after opening, it throws; a connection opened here is
    ''' closed only on an exception.
    ''' </summary>
    Public Overrides Sub ExcecuteProcedure(ByVal Procedure As String, ByVal Transaction As System.Data.Common.DbTransaction, ByVal ParamArray Params() As System.Data.Common.DbParameter)
        Dim Openet As Boolean = False
        Dim thrID = Thread.CurrentThread.ManagedThreadId
        If Not pConnections.ContainsKey(thrID) OrElse pConnections(thrID).State <> ConnectionState.Open Then
            OpenConnection()
            Openet = True
        End If
        Try
            If pConnOpen Then
                Dim coms As New SqlCommand(Procedure, CType(pConnections(thrID), SqlConnection))
                coms.CommandType = CommandType.StoredProcedure
                If Transaction IsNot Nothing Then coms.Transaction = CType(Transaction, SqlClient.SqlTransaction)
                If Params IsNot Nothing AndAlso Params.Length > 0 Then coms.Parameters.AddRange(Params)
                Dim startTime As Double = Microsoft.VisualBasic.DateAndTime.Timer
                coms.ExecuteNonQuery()
                LogTime(Microsoft.VisualBasic.DateAndTime.Timer - startTime, coms.CommandText, Nothing)
            Else
                Throw New Exception("Connection could not be established.")
            End If
        Catch ex As Exception
            If Openet Then CloseConnection()
            Throw ex
        End Try
    End Sub

    ''' <summary>
    ''' Loads the procedure's result set into a new DataTable; the rules on transaction, pConnOpen
    ''' and closing on error match ExcecuteProcedure.
    ''' </summary>
    Public Overrides Function ExcecuteProcedureQuery(ByVal Procedure As String, ByVal Transaction As System.Data.Common.DbTransaction, ByVal ParamArray Params() As System.Data.Common.DbParameter) As System.Data.DataTable
        Dim Openet As Boolean = False
        Dim thrID = Thread.CurrentThread.ManagedThreadId
        If Not pConnections.ContainsKey(thrID) OrElse pConnections(thrID).State <> ConnectionState.Open Then
            OpenConnection()
            Openet = True
        End If

        Try
            If pConnOpen Then
                Dim coms As New SqlCommand(Procedure, CType(pConnections(thrID), SqlConnection))
                coms.CommandType = CommandType.StoredProcedure
                If Transaction IsNot Nothing Then coms.Transaction = CType(Transaction, SqlClient.SqlTransaction)
                If Params IsNot Nothing AndAlso Params.Length > 0 Then coms.Parameters.AddRange(Params)
                Dim tbl As New DataTable
                Dim startTime As Double = Microsoft.VisualBasic.DateAndTime.Timer
                ' Only a connection this call opened is closed with the reader. The entry stays in
                ' pConnections in the Closed state, and the next call reopens it.
                tbl.Load(coms.ExecuteReader(If(Openet, CommandBehavior.CloseConnection, CommandBehavior.Default)))
                LogTime(Microsoft.VisualBasic.DateAndTime.Timer - startTime, coms.CommandText, Nothing)
                Return tbl
            Else
                Throw New Exception("Connection could not be established.")
            End If
        Catch ex As Exception
            If Openet Then CloseConnection()
            Throw ex
        End Try
    End Function

    ''' <summary>
    ''' Returns ExecuteScalar's value from the stored procedure, with the same opening, transaction
    ''' and error-closing rules as the other procedure overloads.
    ''' </summary>
    Public Overrides Function ExcecuteProcedureSkalar(ByVal Procedure As String, ByVal Transaction As System.Data.Common.DbTransaction, ByVal ParamArray Params() As System.Data.Common.DbParameter) As Object
        Dim Openet As Boolean = False
        Dim thrID = Thread.CurrentThread.ManagedThreadId
        If Not pConnections.ContainsKey(thrID) OrElse pConnections(thrID).State <> ConnectionState.Open Then
            OpenConnection()
            Openet = True
        End If
        Try
            If pConnOpen Then
                Dim coms As New SqlCommand(Procedure, CType(pConnections(thrID), SqlConnection))
                coms.CommandType = CommandType.StoredProcedure
                If Transaction IsNot Nothing Then coms.Transaction = CType(Transaction, SqlClient.SqlTransaction)
                If Params IsNot Nothing AndAlso Params.Length > 0 Then coms.Parameters.AddRange(Params)
                Dim startTime As Double = Microsoft.VisualBasic.DateAndTime.Timer
                Dim ret As Object = coms.ExecuteScalar()
                LogTime(Microsoft.VisualBasic.DateAndTime.Timer - startTime, coms.CommandText, Nothing)
                Return ret
            Else
                Throw New Exception("Connection could not be established.")
            End If
        Catch ex As Exception
            If Openet Then CloseConnection()
            Throw ex
        End Try
    End Function

    ''' <summary>
    ''' Parameter and adapter factories let code that only knows the base type build SqlClient
    ''' objects; GetDataAdapter(cmd) requires a SqlCommand, or the cast throws.
    ''' </summary>
    Public Overrides Function GetNewParameter() As System.Data.Common.DbParameter
        Return New SqlParameter
    End Function

    Public Overrides Function GetNewParameter(ByVal Name As String, ByVal value As Object) As System.Data.Common.DbParameter
        Return New SqlParameter(Name, value)
    End Function

    Public Overrides Function GetDataAdapter() As System.Data.Common.DbDataAdapter
        Return New SqlDataAdapter
    End Function

    Public Overrides Function GetDataAdapter(ByVal cmd As System.Data.Common.DbCommand) As System.Data.Common.DbDataAdapter
        Return New SqlDataAdapter(CType(cmd, SqlCommand))
    End Function

#Region " ISerializable Implementation "

    ''' <summary>
    ''' Deserialization constructor: each stored entry whose name is in the shared field map is
    ''' written into the matching field, and entries without a matching field are skipped. The
    ''' password entry, matched by name without regard to case, is decrypted; when decryption
    ''' returns Nothing or throws, the stored text is used as it is, so unencrypted values still
    ''' load. Other fields are set directly when the entry's type name equals the field's type name,
    ''' and otherwise converted through info.GetValue, with conversion errors ignored so the field
    ''' keeps its default.
    ''' </summary>
    Public Sub New(ByVal info As SerializationInfo, ByVal context As StreamingContext)

        If m_TypeFieldInfo Is Nothing Then GetClassTypeInfos()

        Dim entry As SerializationEntry
        Dim SEnum As SerializationInfoEnumerator = info.GetEnumerator
        Do While SEnum.MoveNext
            entry = SEnum.Current

            If m_TypeFieldInfo.ContainsKey(entry.Name) Then

                Dim field As FieldInfo = m_TypeFieldInfo(entry.Name)

                If entry.Name.ToUpper.Equals("PPASSWD") Then
                    'Encryption
                    Dim SafeString As String = CType(entry.Value, String)
                    Dim RetVal As String
                    Try
                        RetVal = Crypto.AESCrypto.DecryptByPassword(SafeString, "<ENCRYPTION_PASSWORD>", "<ENCRYPTION_SALT>")
                        If RetVal Is Nothing Then RetVal = CType(entry.Value, String)
                    Catch ex As Exception
                        RetVal = CType(entry.Value, String)
                    End Try

                    field.SetValue(Me, RetVal)
                ElseIf entry.ObjectType.Name = field.FieldType.Name Then
                    field.SetValue(Me, entry.Value)
                Else
                    Try
                        Dim v As Object
                        v = info.GetValue(entry.Name, field.FieldType)
                        field.SetValue(Me, v)
                    Catch ex As Exception
                        'Nur Für debug Zwecke
                    End Try


                End If
            End If
        Loop

    End Sub

    ''' <summary>
    ''' Writes every field in the shared map under its own name, which is the same name the
    ''' constructor looks up; only the password field is encrypted first with the same password and
    ''' salt used for decryption.
    ''' </summary>
    Sub GetObjectData(ByVal info As System.Runtime.Serialization.SerializationInfo, ByVal context As System.Runtime.Serialization.StreamingContext) Implements System.Runtime.Serialization.ISerializable.GetObjectData

        If m_TypeFieldInfo Is Nothing Then GetClassTypeInfos()

        For Each field As FieldInfo In m_TypeFieldInfo.Values
            If field.Name.ToUpper.Equals("PPASSWD") Then
                Dim Passwd As String = CType(field.GetValue(Me), String)
                Passwd = Crypto.AESCrypto.EncryptByPassword(Passwd, "<ENCRYPTION_PASSWORD>", "<ENCRYPTION_SALT>")
                info.AddValue(field.Name, Passwd)
            Else
                info.AddValue(field.Name, field.GetValue(Me))
            End If
        Next

    End Sub

    ''' <summary>
    ''' All state is already restored in the deserialization constructor, so nothing is left to do
    ''' after the object graph completes.
    ''' </summary>
    Public Sub OnDeserialization(ByVal sender As Object) Implements System.Runtime.Serialization.IDeserializationCallback.OnDeserialization
        'Empty on purpose
    End Sub

#End Region

#Region " Helper code "

    ''' <summary>
    ''' Field map shared by all instances and built on first use by either serialization path.
    ''' </summary>
    <NonSerialized()> Private Shared m_TypeFieldInfo As Dictionary(Of String, FieldInfo)

    ''' <summary>
    ''' Parses a possibly dotted, possibly bracketed name and requotes each part. Dots split parts
    ''' only outside brackets, and ]] inside brackets stands for one ]. Examples: "dbo.[My.Table]"
    ''' gives [dbo].[My.Table], "[a]]b]" gives [a]]b], and an empty name gives [].
    ''' </summary>
    Private Shared Function QuoteTableName(ByVal name As String) As String
        Dim parts As New List(Of String)
        Dim current As New System.Text.StringBuilder
        Dim inBracket As Boolean = False
        Dim i As Integer = 0
        While i < name.Length
            Dim c As Char = name(i)
            If inBracket Then
                If c = "]"c Then
                    If i + 1 < name.Length AndAlso name(i + 1) = "]"c Then
                        current.Append("]"c)
                        i += 1
                    Else
                        inBracket = False
                    End If
                Else
                    current.Append(c)
                End If
            ElseIf c = "["c Then
                ' The opening bracket itself is not kept; text after a closing bracket joins the
                ' same part, so "[a]x" becomes part "ax".
                inBracket = True
            ElseIf c = "."c Then
                parts.Add(current.ToString)
                current.Length = 0
            Else
                current.Append(c)
            End If
            i += 1
        End While
        parts.Add(current.ToString)

        Dim quoted As New System.Text.StringBuilder
        For p As Integer = 0 To parts.Count - 1
            If p > 0 Then quoted.Append("."c)
            quoted.Append("[").Append(parts(p).Replace("]", "]]")).Append("]")
        Next
        Return quoted.ToString
    End Function

    ''' <summary>
    ''' GetFields on this type returns its own fields and the non-private fields of its base types,
    ''' but not the private fields of base types. Fields marked NonSerialized are left out.
    ''' Dictionary.Add throws if two returned fields share a name.
    ''' </summary>
    Private Sub GetClassTypeInfos()
        Dim classType As Type = [GetType]()
        Dim fields() As FieldInfo = classType.GetFields(BindingFlags.Instance Or BindingFlags.Public Or _
                                                        BindingFlags.NonPublic)
        m_TypeFieldInfo = New Dictionary(Of String, FieldInfo)
        For i As Int32 = 0 To fields.Length - 1
            If Not fields(i).IsNotSerialized Then
                m_TypeFieldInfo.Add(fields(i).Name, fields(i))
            End If
        Next
    End Sub

#End Region

#Region " Logging for DB "

    ''' <summary>
    ''' Writes one row per timed command into T_FM_LOG_SQL when the DBLog setting is on. As a Static
    ''' local in an instance method, LogTimes is read once per instance on its first call, so later
    ''' changes to the setting do not reach that instance.
    ''' </summary>
    Private Sub LogTime(ByVal execTime As Double, ByVal sql As String, ByVal params() As DbParameter)
        Static LogTimes As Boolean = PropertyService.Get(Of Boolean)("RKVView.Core.DBLog", False)
        If Not LogTimes Then Exit Sub

        Try
            Dim stack As New StackTrace
            Dim frames() As StackFrame = stack.GetFrames
            ' Frame 0 is LogTime itself, so frame 1 is the data-source method that called it; the
            ' loop from frame 2 finds the first caller outside this assembly and records its
            ' assembly and method.
            Dim DSFuncName As String = frames(1).GetMethod.Name
            Dim thisAssembly As String = GetType(TORTERIOSqlServerDS).Assembly.FullName
            Dim moduleFuncName As String = ""
            Dim moduleName As String = ""
            Dim method As MethodBase
            For i As Integer = 2 To frames.Length - 1
                method = frames(i).GetMethod
                If Not method.DeclaringType.Assembly.FullName = thisAssembly Then
                    moduleName = method.DeclaringType.Assembly.FullName
                    moduleFuncName = method.Name
                    Exit For
                End If
            Next

            Dim logSql As String = "INSERT INTO T_FM_LOG_SQL (UserName,LogDate,DSFunctionName,ExecutionTime,ModuleFunctionName,ModuleName,CallStack,SQLStatement,Parameter,ThreadName) VALUES (" & vbNewLine
            logSql &= "@username,GETDATE(),@dsfunc,@exectime,@modfunc,@modname,@callstack,@sql,@params,@threadname)"

            Dim plist As New List(Of DbParameter)
            plist.Add(GetNewParameter("@username", My.User.Name))
            plist.Add(GetNewParameter("@dsfunc", DSFuncName))
            plist.Add(GetNewParameter("@exectime", execTime))
            plist.Add(GetNewParameter("@modfunc", moduleFuncName))
            plist.Add(GetNewParameter("@modname", moduleName))
            plist.Add(GetNewParameter("@callstack", stack.ToString))
            plist.Add(GetNewParameter("@sql", sql))
            plist.Add(GetNewParameter("@params", ""))
            plist.Add(GetNewParameter("@threadname", Thread.CurrentThread.Name & " (" & Thread.CurrentThread.ManagedThreadId & ")"))

            ' Connection opens this thread's connection if it has none, and the insert runs
            ' through a plain command rather than ExcecuteNonQueryTrans so logging does not call
            ' LogTime again.
            Dim cn As DbConnection = Connection

            Using cmd = cn.CreateCommand
                cmd.CommandText = logSql
                cmd.Parameters.AddRange(plist.ToArray)
                ' The insert carries no transaction, so while the connection has a pending
                ' transaction SqlClient rejects it; that error and any other end up in the Catch
                ' below and are reported through LogHandler instead of reaching the caller.
                cmd.ExecuteNonQuery()

            End Using


        Catch ex As Exception
            LogHandler.LogError(GetType(TORTERIOSqlServerDS), "Fehler beim loggen im DBLayer.", ex)
        End Try
    End Sub

#End Region
End Class
