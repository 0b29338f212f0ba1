' Provides SQL Server Compact data access that keeps one SqlCeConnection per managed thread, keyed
' by the thread ID in the inherited pConnections map, and at most one transaction per thread in
' pTransactions. Most query methods look up the calling thread's connection and call
' OpenConnection when it is missing or not open. They then attach the transaction returned by
' CheckAndGetCurrentTransaction, time the command for LogTime, and close the connection on the
' paths where they opened it. OpenConnection builds the connection string through
' BuildConnectionString and can fall back to the connection of FailSaveConnection when opening
' fails. Custom ISerializable code copies the serializable instance fields by reflection,
' encrypting the password field on write and decrypting it on read.
Imports System.Runtime.Serialization
Imports System.Data.Common
Imports System.Data.SqlServerCe
Imports System.Reflection
Imports System.Threading
Imports System.ComponentModel
Imports System.Collections.Concurrent

<Serializable()> _
Public NotInheritable Class TORTERIOSqlCEServerDS
    Inherits TORTERIODataSource
    Implements ISerializable, IDeserializationCallback
    Const pConnStrIN As String = "Data Source=@filename;Persist Security Info=False;"
    Const pConnStrSQL As String = "Data Source=@servername;Initial Catalog=@defdb;User ID=@user;Password=@pwd;MultipleActiveResultSets=False;Network Library=dbmssocn;Workstation ID=RKVViev"

    Private pFileName As String
    ''' <summary>
    ''' Chooses the template in BuildConnectionString. It is True after the file-name constructor
    ''' and False after the parameterless one.
    ''' </summary>
    Private pIntegratedSecurity As Boolean

    ''' <summary>
    ''' Only used by the server template; no code here assigns it, so it gets a value only through
    ''' deserialization.
    ''' </summary>
    Private pDefaultDB As String
    ''' <summary>
    ''' Secondary data source whose connection OpenConnection adopts for the current thread when
    ''' this instance's own Open throws.
    ''' </summary>
    Private pFailSaveConnection As TORTERIOSqlCEServerDS
    ''' <summary>
    ''' While True, BuildConnectionString returns pConnectionString unchanged. Only the ConnStr
    ''' setter sets it, so a built string never sets it.
    ''' </summary>
    Private pConnectionStringSet As Boolean

#Region " Properties "

    <Browsable(False)>
    Public Property ConnStr As String
        Get
            Return pConnectionString
        End Get
        Set(value As String)
            pConnectionString = value
            ' Assigning an empty string clears the flag, so the next BuildConnectionString
            ' overwrites pConnectionString from the templates again.
            pConnectionStringSet = (value <> String.Empty)
        End Set
    End Property

    <Category("Verbindungseigenschaften"), DisplayName("Server Name"), [ReadOnly](True)>
    Public ReadOnly Property ServerName() As String
        Get
            Return pFileName
        End Get
    End Property

    <Category("Verbindungseigenschaften"), DisplayName("Windows Authentifizierung"), [ReadOnly](True)>
    Public ReadOnly Property IntegratedSecurity() As String
        Get
            ' The Boolean is converted to its string form on return, so the property grid shows
            ' "True" or "False".
            Return pIntegratedSecurity
        End Get
    End Property

    <Browsable(False)>
    Public Property IntegratedSecurityBool() As Boolean
        Get
            Return pIntegratedSecurity
        End Get
        Set(value As Boolean)
            pIntegratedSecurity = value
        End Set
    End Property

    ''' <summary>
    ''' Used if no integrated security is set
    ''' </summary>
    ''' <remarks></remarks>
    <Browsable(False)>
    Public ReadOnly Property UserName() As String
        Get
            Return pUser
        End Get
    End Property

    ''' <summary>
    ''' Used if no integrated security is set
    ''' </summary>
    ''' <remarks></remarks>
    <Category("Verbindungseigenschaften"), DisplayName("Standard Datenbank"), [ReadOnly](True)>
    Public ReadOnly Property DefaultDatabase() As String
        Get
            Return pDefaultDB
        End Get
    End Property

    <Browsable(False)>
    Public ReadOnly Property DbConn() As SqlCeConnection
        Get
            ' Looks only at the calling thread's entry and never opens one. It returns Nothing
            ' when this thread has no connection, which GetDataTable and GetDataCol use to tell
            ' whether the caller already had one open.
            Dim id As Integer = Thread.CurrentThread.ManagedThreadId
            If pConnections.ContainsKey(id) Then
                Return CType(pConnections(id), SqlCeConnection)
            Else
                Return Nothing
            End If
        End Get
    End Property

    <Browsable(False)>
    Public Overrides ReadOnly Property DataReader(ByVal SQL As String) As DbDataReader
        Get
            Dim id As Integer = Thread.CurrentThread.ManagedThreadId
            ' Expects the calling thread's connection to exist and be open already; the reader is
            ' returned open and the caller must close it.
            Dim cmd As SqlCeCommand = CType(pConnections(id).CreateCommand, SqlCeCommand)
            cmd.CommandText = SQL
            Return cmd.ExecuteReader
        End Get
    End Property

    <Browsable(False)>
    Public Overrides ReadOnly Property Connection() As DbConnection
        Get
            ' Unlike DbConn, creates and opens a connection for this thread when none exists,
            ' through OpenConnection.
            Dim id As Integer = Thread.CurrentThread.ManagedThreadId
            If pConnections.ContainsKey(id) Then
                Return pConnections(id)
            Else
                OpenConnection()
                Return pConnections(id)
            End If
        End Get
    End Property

    <Browsable(False)> _
    Public Property FailSaveConnection() As TORTERIOSqlCEServerDS
        Get
            Return pFailSaveConnection
        End Get
        Set(ByVal value As TORTERIOSqlCEServerDS)
            pFailSaveConnection = value
        End Set
    End Property

    <Category("Verbindungseigenschaften"), DisplayName("Fail Save Verbindung vorhanden")> _
    Public ReadOnly Property FailSaveConnectionAviable() As String
        Get
            ' IIf evaluates both branches and returns Object; here it yields "Ja" when a fallback
            ' data source is set and "Nein" otherwise.
            Return IIf(pFailSaveConnection Is Nothing, "Nein", "Ja")
        End Get
    End Property

#End Region

    ''' <summary>
    ''' Leaves pIntegratedSecurity False, so unless ConnStr is assigned the server template is used.
    ''' </summary>
    Public Sub New()
    End Sub

    ''' <summary>
    ''' Selects the file template. For example, New("C:\db\app.sdf") later builds "Data
    ''' Source=C:\db\app.sdf;Persist Security Info=False;".
    ''' </summary>
    Public Sub New(FileName As String)
        pIntegratedSecurity = True
        pFileName = FileName
    End Sub

    ''' <summary>
    ''' Because this method never sets pConnectionStringSet, it rebuilds pConnectionString from the
    ''' templates on every call. A string assigned through ConnStr is the only one that stays fixed.
    ''' </summary>
    Protected Overrides Function BuildConnectionString() As String
        If Not pConnectionStringSet Then
            Dim str As String = ""
            If pIntegratedSecurity Then
                str = pConnStrIN.Replace("@filename", pFileName)
                pConnectionString = str
            Else
                str = pConnStrSQL.Replace("@servername", pFileName).Replace("@defdb", pDefaultDB)
                str = str.Replace("@user", pUser).Replace("@pwd", pPassWd)
                pConnectionString = str
            End If
        End If
        Return pConnectionString
    End Function

    ''' <summary>
    ''' Returns True when the calling thread ends up with an open connection. It returns False when
    ''' opening fails, including the case where no entry exists for the thread, since the function
    ''' then ends without a Return. The string is built before the lock, and creating, opening and
    ''' replacing the entry all happen under a lock on pConnections.
    ''' </summary>
    Public Overrides Function OpenConnection() As Boolean
        Dim id As Integer = Thread.CurrentThread.ManagedThreadId
        BuildConnectionString()
        SyncLock pConnections
            Try
                ' An entry is created once per thread and reused afterwards; a closed entry is
                ' reopened rather than replaced.
                If Not pConnections.ContainsKey(id) Then
                    pConnections.TryAdd(id, New SqlCeConnection(pConnectionString))
                    RegisterConnectionChangedEvent()
                End If
                ' Because of this check, calling OpenConnection on an already open connection is
                ' harmless and still returns True.
                If pConnections(id).State <> ConnectionState.Open Then
                    Try
                        pConnections(id).Open()
                    Catch ex As Exception
                        ' FailSaveConnection.OpenConnection runs on the same thread, so its
                        ' pConnections(id) is the connection it has just opened. That object then
                        ' becomes this thread's entry here too and is shared by both data sources.
                        If FailSaveConnection IsNot Nothing AndAlso FailSaveConnection.OpenConnection Then
                            pConnections(id) = FailSaveConnection.pConnections(id)
                            RegisterConnectionChangedEvent()
                        Else
                            ' Rethrown to the outer Catch, which stores it in pLastError and
                            ' reports the state change.
                            Throw ex
                        End If
                    End Try
                End If
                ' pConnOpen is one value for the whole instance rather than per thread, and
                ' CloseConnection does not reset it.
                pConnOpen = True
                Return True
            Catch ex As Exception
                pLastError = ex
                If pConnections.ContainsKey(id) Then
                    ' Reports a change from the entry's current state to Broken through
                    ' ConnectionStateChanged before returning False.
                    ConnectionStateChanged(Me, New StateChangeEventArgs(pConnections(id).State, ConnectionState.Broken))
                    pConnOpen = False
                    Return False
                End If
            End Try
        End SyncLock
    End Function

    ''' <summary>
    ''' Closes and removes only the calling thread's entry. Exceptions are swallowed, and if Close
    ''' throws, the entry stays in the map.
    ''' </summary>
    Public Overrides Sub CloseConnection()
        Try
            Dim id As Integer = Thread.CurrentThread.ManagedThreadId
            If pConnections.ContainsKey(id) Then
                pConnections(id).Close()
                ' After removal, the next OpenConnection on this thread creates a fresh
                ' SqlCeConnection from the connection string.
                pConnections.TryRemove(id, Nothing)
            End If
        Catch ex As Exception

        End Try
    End Sub

    Public Overrides Function GetProviderFactory() As DbProviderFactory
        Return SqlCeProviderFactory.Instance
    End Function

    Public Overrides Function GetTables() As System.Data.DataTable
        Dim id As Integer = Thread.CurrentThread.ManagedThreadId
        ' Does not open a connection. It returns Nothing when this thread has no open connection,
        ' and an empty DataTable when GetSchema throws.
        If pConnections.ContainsKey(id) AndAlso pConnections(id).State = ConnectionState.Open Then
            Try
                ' The fourth restriction value selects the table type; Nothing in the other slots
                ' leaves those restrictions open.
                Return pConnections(id).GetSchema("tables", New String() {Nothing, Nothing, Nothing, "BASE TABLE"})
            Catch ex As Exception
                Return New System.Data.DataTable
            End Try
        Else
            Return Nothing
        End If
    End Function

    Public Overrides Function GetViews() As System.Data.DataTable
        Try
            Dim id As Integer = Thread.CurrentThread.ManagedThreadId
            If pConnections.ContainsKey(id) AndAlso pConnections(id).State = ConnectionState.Open Then
                ' Same lookup as GetTables, filtered to "VIEW"; here a failing schema call also
                ' ends in Nothing.
                Return pConnections(id).GetSchema("tables", New String() {Nothing, Nothing, Nothing, "VIEW"})
            End If
        Catch ex As Exception

        End Try
        Return Nothing
    End Function

    Public Overrides Function GetColumns(TableName As String) As System.Data.DataTable
        Try
            Dim id As Integer = Thread.CurrentThread.ManagedThreadId
            If pConnections.ContainsKey(id) AndAlso pConnections(id).State = ConnectionState.Open Then
                ' The table name goes in the third restriction slot, so only that table's columns
                ' are returned.
                Return pConnections(id).GetSchema("columns", New String() {Nothing, Nothing, TableName, Nothing})
            End If
        Catch ex As Exception

        End Try
        Return Nothing
    End Function

    Public Overrides Function GetDataTable(ByVal TableName As String) As System.Data.DataTable
        ' The Finally closes and removes this thread's connection, unless the caller had it open
        ' before this call.
        Dim wasopen As Boolean = DbConn IsNot Nothing AndAlso DbConn.State = ConnectionState.Open
        ' OpenConnection succeeds for both a new and an already open connection, so this one check
        ' covers both cases.
        If OpenConnection() Then
            Try
                Dim id As Integer = Thread.CurrentThread.ManagedThreadId
                ' TableName is placed verbatim into the SQL text, so it must already be valid SQL
                ' syntax for a table name.
                Dim cmd As New SqlCeCommand("SELECT * FROM " + TableName, pConnections(id))
                Dim adap As New SqlCeDataAdapter
                adap.SelectCommand = cmd
                ' The returned DataTable is named after TableName.
                Dim dt As New DataTable(TableName)
                adap.Fill(dt)
                Return dt
            Catch ex As Exception
                ' Errors are written to Trace and turn into Nothing instead of an exception.
                System.Diagnostics.Trace.WriteLine(ex.ToString)
                Return Nothing
            Finally
                If Not wasopen Then CloseConnection()
            End Try
        Else
            Return Nothing
        End If
    End Function

    Public Overrides Function GetDataCol(Tablename As String, Col As String) As System.Data.DataTable
        Dim wasopen As Boolean = DbConn IsNot Nothing AndAlso DbConn.State = ConnectionState.Open
        If OpenConnection() Then
            Try
                Dim id As Integer = Thread.CurrentThread.ManagedThreadId
                ' The column name is wrapped in brackets, but the table name is not.
                Dim cmd As New SqlCeCommand("SELECT [" + Col + "] FROM " + Tablename, pConnections(id))
                Dim adap As New SqlCeDataAdapter
                adap.SelectCommand = cmd
                Dim dt As New DataTable(Tablename)
                adap.Fill(dt)
                Return dt
            Catch ex As Exception
                System.Diagnostics.Trace.WriteLine(ex.ToString)
                Return Nothing
            Finally
                If Not wasopen Then CloseConnection()
            End Try
        Else
            Return Nothing
        End If
    End Function

    Public Overrides Function ExcecuteNonQuery(ByVal SQL As String, ByVal ParamArray Params() As DbParameter) As Boolean
        ' Both overloads pass Nothing as the transaction to ExcecuteNonQueryTrans.
        Return ExcecuteNonQueryTrans(SQL, Nothing, Params)
    End Function

    Public Overrides Function ExcecuteNonQuery(ByVal SQL As String) As Boolean
        Return ExcecuteNonQueryTrans(SQL, Nothing)
    End Function

    Public Overrides Function ExcecuteNonQueryAsync(ByVal SQL As String, ByVal callback As System.AsyncCallback, ByRef result As System.IAsyncResult, ByVal ParamArray Params() As System.Data.Common.DbParameter) As Boolean
        ' Always throws NotImplementedException.
        Throw New System.NotImplementedException("Not possible in SqlCe")
    End Function

    Public Function ExcecuteNonQueryTrans(ByVal SQL As String, ByVal trans As DbTransaction) As Boolean
        Return ExcecuteNonQueryTrans(SQL, trans, Nothing)
    End Function

    ''' <summary>
    ''' Returns True once the statement has run, False when pConnOpen is False after the open
    ''' attempt, and rethrows any error. On success, a connection opened by this call stays open;
    ''' only the failure path closes it.
    ''' </summary>
    Public Function ExcecuteNonQueryTrans(ByVal SQL As String, ByVal trans As DbTransaction, ByVal ParamArray Params() As DbParameter) As Boolean
        Dim closeconn As Boolean = False
        Dim id As Integer = Thread.CurrentThread.ManagedThreadId
        If Not pConnections.ContainsKey(id) OrElse pConnections(id).State <> ConnectionState.Open Then
            OpenConnection()
            closeconn = True
        End If
        Try
            If pConnOpen Then
                Dim cmd As SqlCeCommand
                If trans Is Nothing Then
                    cmd = New SqlCeCommand(SQL, pConnections(id))
                Else
                    cmd = New SqlCeCommand(SQL, pConnections(id), trans)
                End If
                ' Reassigns the command's transaction after construction, so the value used is
                ' whatever CheckAndGetCurrentTransaction returns rather than the trans argument.
                cmd.Transaction = CheckAndGetCurrentTransaction()
                If Params IsNot Nothing AndAlso Params.Length > 0 Then cmd.Parameters.AddRange(Params)
                ' Timer is Visual Basic's seconds since midnight as a Double; the difference is
                ' passed to LogTime as the execution time.
                Dim t As Double = Timer

                cmd.ExecuteNonQuery()

                LogTime(Timer - t, cmd.CommandText, Params)

                Return True
            Else
                Return False
            End If
        Catch ex As Exception
            If closeconn Then CloseConnection()
            Throw ex
        End Try
    End Function

    Public Overrides Function RunQuery(ByVal SQL As String) As DataTable
        Return RunQuery(SQL, Nothing)
    End Function

    ''' <summary>
    ''' Returns Nothing without running anything when pConnOpen is False or SQL is blank or
    ''' whitespace only.
    ''' </summary>
    Public Overrides Function RunQuery(ByVal SQL As String, ByVal ParamArray Params() As DbParameter) As DataTable
        Dim closeconn As Boolean = False
        Dim id As Integer = Thread.CurrentThread.ManagedThreadId
        If Not pConnections.ContainsKey(id) OrElse pConnections(id).State <> ConnectionState.Open Then
            OpenConnection()
            closeconn = True
        End If
        Dim adap As SqlCeDataAdapter = Nothing
        Dim cmd As SqlCeCommand = Nothing
        Try
            If pConnOpen And SQL.Trim.Length > 0 Then
                cmd = New SqlCeCommand
                cmd.Connection = CType(pConnections(id), SqlCeConnection)
                cmd.CommandText = SQL
                cmd.Transaction = CheckAndGetCurrentTransaction()
                If Params IsNot Nothing AndAlso Params.Length > 0 Then cmd.Parameters.AddRange(Params)
                Dim dt As New System.Data.DataTable
                adap = New SqlCeDataAdapter
                adap.SelectCommand = cmd

                Dim t As Double = Timer

                adap.Fill(dt)

                LogTime(Timer - t, cmd.CommandText, Params)

                ' The command and adapter are disposed here on success; the Catch below disposes
                ' only the command.
                cmd.Dispose()
                adap.Dispose()
                Return dt
            Else
                Return Nothing
            End If
        Catch ex As Exception
            If cmd IsNot Nothing Then cmd.Dispose()
            If adap IsNot Nothing Then adap = Nothing
            Throw ex
        Finally
            ' Runs on success and on error, so a connection this call opened is always closed
            ' again.
            If closeconn Then CloseConnection()
        End Try
    End Function

    Public Overrides Function GetFirstRow(ByVal SQL As String) As DataRow
        ' Decides on opening and closing from the instance-wide pConnOpen, not this thread's
        ' entry. When a row is found, it returns before the close check, so a connection opened
        ' here stays open.
        Dim wasopen As Boolean = pConnOpen
        If Not pConnOpen Then OpenConnection()
        If pConnOpen Then
            Dim dt As DataTable = RunQuery(SQL)
            If dt IsNot Nothing AndAlso dt.Rows.Count > 0 Then
                ' The row still belongs to the DataTable that RunQuery built, so the caller can
                ' reach its columns through dt.Rows(0).Table.
                Return dt.Rows(0)
            End If
        End If
        If (Not wasopen) AndAlso pConnOpen Then CloseConnection()
        Return Nothing
    End Function

    ''' <summary>
    ''' Returns the value corresponding to the column index
    ''' </summary>
    Public Overrides Function GetValue(ByVal SQL As String, ByVal ColumnIndex As Integer) As Object
        ' Follows the same pattern as GetFirstRow; a ColumnIndex outside the result's columns
        ' throws from Item.
        Dim wasopen As Boolean = pConnOpen
        If Not pConnOpen Then OpenConnection()
        If pConnOpen Then
            Dim dt As DataTable = RunQuery(SQL)
            If dt IsNot Nothing AndAlso dt.Rows.Count > 0 Then
                Return dt.Rows(0).Item(ColumnIndex)
            End If
        End If
        If (Not wasopen) AndAlso pConnOpen Then CloseConnection()
        Return Nothing
    End Function

    ''' <summary>
    ''' Unlike the index overload, closes a connection it opened before returning the value, and
    ''' also on error before rethrowing.
    ''' </summary>
    Public Overrides Function GetValue(ByVal SQL As String, ByVal ColumnName As String) As Object
        Dim wasopen As Boolean = pConnOpen
        Try
            If Not pConnOpen Then OpenConnection()
            If pConnOpen Then
                Dim dt As DataTable = RunQuery(SQL)
                If dt IsNot Nothing AndAlso dt.Rows.Count > 0 Then
                    If (Not wasopen) AndAlso pConnOpen Then CloseConnection()
                    Return dt.Rows(0).Item(ColumnName)
                End If
            End If
        Catch ex As Exception
            If (Not wasopen) AndAlso pConnOpen Then CloseConnection()
            Throw ex
        End Try
        Return Nothing
    End Function

    ''' <summary>
    ''' ExecuteScalar returns the first column of the first row, Nothing when there are no rows, and
    ''' DBNull for a null value. An exception skips the close below.
    ''' </summary>
    Public Overrides Function GetValue(ByVal SQL As String) As Object
        Dim id As Integer = Thread.CurrentThread.ManagedThreadId
        Dim closeconn As Boolean = False
        If Not pConnections.ContainsKey(id) OrElse pConnections(id).State <> ConnectionState.Open Then
            OpenConnection()
            closeconn = True
        End If
        Dim cmd As SqlCeCommand = pConnections(id).CreateCommand
        cmd.Transaction = CheckAndGetCurrentTransaction()
        cmd.CommandText = SQL
        Dim res As Object
        Dim t As Double = Timer

        res = cmd.ExecuteScalar

        LogTime(Timer - t, cmd.CommandText, Nothing)

        If closeconn Then CloseConnection()
        Return res
    End Function

    ''' <summary>
    ''' The parameters are attached to the command, but LogTime receives Nothing, so they are not
    ''' logged.
    ''' </summary>
    Public Overrides Function GetValue(ByVal SQL As String, ByVal ParamArray Params() As System.Data.Common.DbParameter) As Object
        Dim id As Integer = Thread.CurrentThread.ManagedThreadId
        Dim closeconn As Boolean = False
        If Not pConnections.ContainsKey(id) OrElse pConnections(id).State <> ConnectionState.Open Then
            OpenConnection()
            closeconn = True
        End If
        Dim cmd As SqlCeCommand = pConnections(id).CreateCommand
        cmd.Transaction = CheckAndGetCurrentTransaction()
        If Params IsNot Nothing Then cmd.Parameters.AddRange(Params)
        cmd.CommandText = SQL
        Dim Res As Object
        Dim t As Double = Timer


        Res = cmd.ExecuteScalar

        LogTime(Timer - t, cmd.CommandText, Nothing)

        If closeconn Then CloseConnection()
        Return Res
    End Function

    ''' <summary>
    ''' These three overloads forward with a Nothing transaction, so the current transaction from
    ''' CheckAndGetCurrentTransaction is used.
    ''' </summary>
    Public Overrides Sub ExcecuteProcedure(ByVal Procedure As String, ByVal ParamArray Params() As System.Data.Common.DbParameter)
        Dim Trans As DbTransaction = Nothing
        ExcecuteProcedure(Procedure, Trans, Params)
    End Sub

    Public Overrides Function ExcecuteProcedureQuery(ByVal Procedure As String, ByVal ParamArray Params() As System.Data.Common.DbParameter) As System.Data.DataTable
        Dim Trans As DbTransaction = Nothing
        Return ExcecuteProcedureQuery(Procedure, Trans, Params)
    End Function

    Public Overrides Function ExcecuteProcedureSkalar(ByVal Procedure As String, ByVal ParamArray Params() As System.Data.Common.DbParameter) As Object
        Dim Trans As DbTransaction = Nothing
        Return ExcecuteProcedureSkalar(Procedure, Trans, Params)
    End Function

    ''' <summary>
    ''' When no connection is open after the attempt, throws "Connection could not be established.".
    ''' On success, a connection opened here stays open.
    ''' </summary>
    Public Overrides Sub ExcecuteProcedure(ByVal Procedure As String, ByVal Transaction As System.Data.Common.DbTransaction, ByVal ParamArray Params() As System.Data.Common.DbParameter)
        Dim closeconn As Boolean = False
        Dim id As Integer = Thread.CurrentThread.ManagedThreadId
        If Not pConnections.ContainsKey(id) OrElse pConnections(id).State <> ConnectionState.Open Then
            OpenConnection()
            closeconn = True
        End If
        Try
            If pConnOpen Then
                Dim cmd As New SqlCeCommand(Procedure, pConnections(id))
                cmd.CommandType = CommandType.StoredProcedure
                cmd.Transaction = CheckAndGetCurrentTransaction()
                ' An explicit Transaction argument replaces the one from
                ' CheckAndGetCurrentTransaction; here the argument takes precedence, unlike in
                ' ExcecuteNonQueryTrans.
                If Transaction IsNot Nothing Then cmd.Transaction = Transaction
                If Params IsNot Nothing AndAlso Params.Length > 0 Then cmd.Parameters.AddRange(Params)
                Dim t As Double = Timer

                cmd.ExecuteNonQuery()

                LogTime(Timer - t, cmd.CommandText, Nothing)
            Else
                Throw New Exception("Connection could not be established.")
            End If
        Catch ex As Exception
            If closeconn Then CloseConnection()
            Throw ex
        End Try
    End Sub

    Public Overrides Function ExcecuteProcedureQuery(ByVal Procedure As String, ByVal Transaction As System.Data.Common.DbTransaction, ByVal ParamArray Params() As System.Data.Common.DbParameter) As DataTable
        Dim closeconn As Boolean = False
        Dim id As Integer = Thread.CurrentThread.ManagedThreadId
        If Not pConnections.ContainsKey(id) OrElse pConnections(id).State <> ConnectionState.Open Then
            OpenConnection()
            closeconn = True
        End If
        Try
            If pConnOpen Then
                Dim cmd As New SqlCeCommand(Procedure, pConnections(id))
                cmd.CommandType = CommandType.StoredProcedure
                cmd.Transaction = CheckAndGetCurrentTransaction()
                If Transaction IsNot Nothing Then cmd.Transaction = Transaction
                If Params IsNot Nothing AndAlso Params.Length > 0 Then cmd.Parameters.AddRange(Params)
                Dim dt As New DataTable
                Dim t As Double = Timer

                ' With CommandBehavior.CloseConnection, closing the reader also closes this
                ' thread's connection. The entry stays in pConnections in its closed state, and
                ' the next call reopens it through the State check.
                dt.Load(cmd.ExecuteReader(CommandBehavior.CloseConnection))

                LogTime(Timer - t, cmd.CommandText, Nothing)
                Return dt
            Else
                Throw New Exception("Connection could not be established.")
            End If
        Catch ex As Exception
            If closeconn Then CloseConnection()
            Throw ex
        End Try
    End Function

    Public Overrides Function ExcecuteProcedureSkalar(ByVal Procedure As String, ByVal Transaction As System.Data.Common.DbTransaction, ByVal ParamArray Params() As System.Data.Common.DbParameter) As Object
        Dim closeconn As Boolean = False
        Dim id As Integer = Thread.CurrentThread.ManagedThreadId
        If Not pConnections.ContainsKey(id) OrElse pConnections(id).State <> ConnectionState.Open Then
            OpenConnection()
            closeconn = True
        End If
        Try
            If pConnOpen Then
                Dim cmd As New SqlCeCommand(Procedure, pConnections(id))
                cmd.CommandType = CommandType.StoredProcedure
                cmd.Transaction = CheckAndGetCurrentTransaction()
                If Transaction IsNot Nothing Then cmd.Transaction = Transaction
                If Params IsNot Nothing AndAlso Params.Length > 0 Then cmd.Parameters.AddRange(Params)
                Dim t As Double = Timer

                ' Yields the first column of the first row the procedure returns, or Nothing when
                ' it returns no rows.
                Dim res As Object = cmd.ExecuteScalar

                LogTime(Timer - t, cmd.CommandText, Nothing)
                Return res

            Else
                Throw New Exception("Connection could not be established.")
            End If
        Catch ex As Exception
            If closeconn Then CloseConnection()
            Throw ex
        End Try

    End Function

    ''' <summary>
    ''' Has no transaction parameter and uses only the current transaction. A connection opened here
    ''' stays open on success.
    ''' </summary>
    Public Overrides Function ExcecuteProcedureQuerySet(ByVal Procedure As String, ByVal ParamArray Params() As DbParameter) As DataSet
        Dim closeconn As Boolean = False
        Dim id As Integer = Thread.CurrentThread.ManagedThreadId
        If Not pConnections.ContainsKey(id) OrElse pConnections(id).State <> ConnectionState.Open Then
            OpenConnection()
            closeconn = True
        End If
        Dim cmd As SqlCeCommand = Nothing
        Try
            If pConnOpen Then
                cmd = New SqlCeCommand(Procedure, pConnections(id))
                cmd.CommandType = CommandType.StoredProcedure
                cmd.Transaction = CheckAndGetCurrentTransaction()
                If Params IsNot Nothing AndAlso Params.Length > 0 Then cmd.Parameters.AddRange(Params)
                Dim ds As New DataSet
                Dim t As Double = Timer
                Dim adap As New SqlCeDataAdapter(cmd)
                ' Fill adds one DataTable to the DataSet for each result set the command returns.
                adap.Fill(ds)
                LogTime(Timer - t, cmd.CommandText, Nothing)
                Return ds
            Else
                Throw New Exception("Connection could not be established.")
            End If
        Catch ex As Exception
            If closeconn Then CloseConnection()
            Throw ex
        End Try
    End Function

    ''' <summary>
    ''' These helpers create SqlCe types so that parameters and adapters match the SqlCeCommand
    ''' objects built in this class.
    ''' </summary>
    Public Overrides Function GetNewParameter() As System.Data.Common.DbParameter
        Return New SqlCeParameter
    End Function

    Public Overrides Function GetNewParameter(ByVal Name As String, ByVal value As Object) As System.Data.Common.DbParameter
        Return New SqlCeParameter(Name, value)
    End Function

    Public Overrides Function GetDataAdapter() As System.Data.Common.DbDataAdapter
        Return New SqlCeDataAdapter()
    End Function

    Public Overrides Function GetDataAdapter(ByVal cmd As System.Data.Common.DbCommand) As System.Data.Common.DbDataAdapter
        ' cmd must actually be a SqlCeCommand, or CType throws InvalidCastException.
        Return New SqlCeDataAdapter(CType(cmd, SqlCeCommand))
    End Function

#Region " Serialisation "
    ''' <summary>
    ''' Maps field names to FieldInfo objects. It is shared by all instances and filled lazily by
    ''' GetClassTypeInfos on the first serialization or deserialization.
    ''' </summary>
    <NonSerialized()> Private Shared m_TypeFieldInfo As Dictionary(Of String, Reflection.FieldInfo)
    ''' <summary>
    ''' Deserialization constructor: writes each stored entry back into the field with the same name
    ''' and ignores names that have no matching field.
    ''' </summary>
    Public Sub New(ByVal info As SerializationInfo, ByVal context As StreamingContext)
        'Memberinfos holen
        If m_TypeFieldInfo Is Nothing Then GetClassTypeInfos()

        'Werte aus SerializationInfo in Member zurückschreiben
        Dim iEnum As SerializationInfoEnumerator
        iEnum = info.GetEnumerator
        While iEnum.MoveNext
            Dim curEntry As SerializationEntry
            curEntry = iEnum.Current
            If m_TypeFieldInfo.ContainsKey(curEntry.Name) Then
                Dim fieldinf As FieldInfo = m_TypeFieldInfo(curEntry.Name)
                ' The password field is decrypted with the same fixed password and salt that
                ' GetObjectData encrypts with. If decryption returns Nothing or throws, the stored
                ' text is used as is.
                If curEntry.Name.ToUpper = "PPASSWD" Then
                    Dim val As String = curEntry.Value
                    Dim uncCrypt As String
                    Try
                        uncCrypt = TORTERIO.Crypto.AESCrypto.DecryptByPassword(val, "<password>", "<salt>")
                        If uncCrypt Is Nothing Then uncCrypt = curEntry.Value
                    Catch ex As Exception
                        uncCrypt = curEntry.Value
                    End Try
                    fieldinf.SetValue(Me, uncCrypt)
                Else
                    ' When the stored type name differs from the field's type name, info.GetValue
                    ' converts the value. If conversion fails, the field keeps its default, and
                    ' types are compared by Name only.
                    If curEntry.ObjectType.Name <> fieldinf.FieldType.Name Then
                        Try
                            Dim val As Object = info.GetValue(curEntry.Name, fieldinf.FieldType)
                            fieldinf.SetValue(Me, val)
                        Catch ex As Exception

                        End Try
                    Else
                        fieldinf.SetValue(Me, curEntry.Value)
                    End If
                End If
            End If
        End While
    End Sub

    ''' <summary>
    ''' Writes every cached field by name. The password value is encrypted first, so the constructor
    ''' above and this method must keep the same password and salt.
    ''' </summary>
    Public Sub GetObjectData(ByVal info As System.Runtime.Serialization.SerializationInfo, _
            ByVal context As System.Runtime.Serialization.StreamingContext) Implements System.Runtime.Serialization.ISerializable.GetObjectData
        'Memberinfos holen
        If m_TypeFieldInfo Is Nothing Then GetClassTypeInfos()

        'Member in SerializationInfo kopieren
        For Each fieldinf As FieldInfo In m_TypeFieldInfo.Values
            If fieldinf.Name.ToUpper = "PPASSWD" Then
                Dim val As String = fieldinf.GetValue(Me)
                val = TORTERIO.Crypto.AESCrypto.EncryptByPassword(val, "<password>", "<salt>")
                info.AddValue(fieldinf.Name, val)
            Else
                info.AddValue(fieldinf.Name, fieldinf.GetValue(Me))
            End If
        Next

    End Sub

    ''' <summary>
    ''' The deserialization callback does nothing; all state is restored in the constructor.
    ''' </summary>
    Public Sub OnDeserialization(ByVal sender As Object) Implements System.Runtime.Serialization.IDeserializationCallback.OnDeserialization

    End Sub

    ''' <summary>
    ''' Reflects instance fields of any visibility on the runtime type. Private fields of base
    ''' classes are not returned by GetFields, so they are never serialized.
    ''' </summary>
    Private Sub GetClassTypeInfos()
        Dim t As System.Type = Me.GetType
        Dim fieldinfos() As FieldInfo = t.GetFields( _
                (BindingFlags.Instance Or BindingFlags.Public Or BindingFlags.NonPublic))
        m_TypeFieldInfo = New Dictionary(Of String, FieldInfo)
        For i As Integer = 0 To fieldinfos.Length - 1
            ' Fields marked NonSerialized are skipped, so they keep their default values after
            ' deserialization.
            If Not fieldinfos(i).IsNotSerialized Then
                m_TypeFieldInfo.Add(fieldinfos(i).Name, fieldinfos(i))
            End If
        Next
    End Sub
#End Region

    Private Sub LogTime(execTime As Double, sql As String, params As DbParameter())
        ' A Static local in an instance method is kept per instance, so the setting is read once
        ' on the first call, and later changes are not seen.
        Static log As Boolean = PropertyService.Get(Of Boolean)("RKVView.Core.DBLog", False)
        If Not log Then Exit Sub
        Try
            Dim st As New StackTrace
            Dim sf As StackFrame() = st.GetFrames
            ' Frame 0 is LogTime itself and frame 1 is the data-source method that called it.
            Dim dsFunc As String = sf(1).GetMethod.Name
            Dim asm As String = GetType(TORTERIOSqlCEServerDS).Assembly.FullName
            Dim modname As String = ""
            Dim modfunc As String = ""
            ' Walks up from frame 2 to the first method declared outside this assembly and records
            ' it as the calling module and function. Both stay empty when no such frame exists.
            For i As Integer = 2 To sf.Length - 1
                Dim mi As MethodBase = sf(i).GetMethod
                If mi.DeclaringType.Assembly.FullName <> asm Then
                    modname = mi.DeclaringType.Assembly.FullName
                    modfunc = mi.Name
                    Exit For
                End If
            Next
            Dim logSql As String = "INSERT INTO T_FM_LOG_SQL (UserName,LogDate,DSFunctionName,ExecutionTime," &
            "ModuleFunctionName,ModuleName,CallStack,SQLStatement,Parameter,ThreadName) VALUES (" & vbNewLine
            ' GETDATE() is evaluated by the database, and @params is always logged as an empty
            ' string.
            logSql += "@username,GETDATE(),@dsfunc,@exectime,@modfunc,@modname,@callstack,@sql,@params,@threadname)"
            Dim l As New List(Of DbParameter)
            l.Add(GetNewParameter("@username", My.User.Name))
            l.Add(GetNewParameter("@dsfunc", dsFunc))
            l.Add(GetNewParameter("@exectime", execTime))
            l.Add(GetNewParameter("@modfunc", modfunc))
            l.Add(GetNewParameter("@modname", modname))
            l.Add(GetNewParameter("@callstack", st.ToString))
            l.Add(GetNewParameter("@sql", sql))
            l.Add(GetNewParameter("@params", ""))
            l.Add(GetNewParameter("@threadname", Thread.CurrentThread.Name & " (" & Thread.CurrentThread.ManagedThreadId & ")"))
            ' Goes through the Connection property, which opens this thread's connection if
            ' needed. The insert calls ExecuteNonQuery directly, so it is neither timed nor logged
            ' again.
            Dim con As DbConnection = Connection
            Using cmd As DbCommand = con.CreateCommand
                cmd.CommandText = logSql
                cmd.Parameters.AddRange(l.ToArray)
                cmd.ExecuteNonQuery()
            End Using
        Catch ex As Exception
            ' Any logging failure is reported to LogHandler and never reaches the caller of the
            ' data method.
            LogHandler.LogError(GetType(TORTERIOSqlCEServerDS), "Fehler beim loggen im DBLayer.", ex)
        End Try
    End Sub

    Public Overrides Function BeginTransaction() As DbTransaction
        Return BeginTransaction(IsolationLevel.ReadCommitted)
    End Function

    ''' <summary>
    ''' Returns this thread's existing transaction, ignoring level, when one is present. Otherwise
    ''' it opens the connection if needed and starts a transaction at the given level.
    ''' </summary>
    Public Overrides Function BeginTransaction(level As IsolationLevel) As DbTransaction
        Dim id As Integer = Thread.CurrentThread.ManagedThreadId
        If pTransactions.ContainsKey(id) Then
            Return pTransactions(id)
        Else
            If Not pConnections.ContainsKey(id) OrElse pConnections(id).State <> ConnectionState.Open Then
                OpenConnection()
            End If
            pTransactions.TryAdd(id, pConnections(id).BeginTransaction(level))
            Return pTransactions(id)
        End If
    End Function

    Public Overrides Sub CommitTransaction()
        Dim id As Integer = Thread.CurrentThread.ManagedThreadId
        If pTransactions.ContainsKey(id) Then
            ' If Commit throws, the entry stays in pTransactions; the method does nothing when
            ' this thread has no transaction.
            pTransactions(id).Commit()
            pTransactions.TryRemove(id, Nothing)
        End If
    End Sub

    Public Overrides Sub RollbackTransaction()
        Dim id As Integer = Thread.CurrentThread.ManagedThreadId
        If pTransactions.ContainsKey(id) Then
            ' Same as CommitTransaction, but rolls back; the entry is removed only after Rollback
            ' returns.
            pTransactions(id).Rollback()
            pTransactions.TryRemove(id, Nothing)
        End If
    End Sub

    Public Overrides ReadOnly Property HasTransaction As Boolean
        Get
            Dim id As Integer = Thread.CurrentThread.ManagedThreadId
            Return pTransactions.ContainsKey(id)
        End Get
    End Property


    Public Function CreateCeDatabase() As Boolean
        Try
            ' Takes the connection string from this thread's connection through Connection, which
            ' calls OpenConnection when no entry exists. Any exception from either step makes the
            ' method return False.
            Dim engine As New SqlCeEngine(Connection.ConnectionString)
            engine.CreateDatabase()
            Return True
        Catch
            Return False
        End Try
    End Function

End Class
