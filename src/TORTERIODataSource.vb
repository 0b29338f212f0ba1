Imports System.ComponentModel
Imports System.Threading
Imports System.Data.Common

''' <summary>
''' Serializable base for per-thread database access. Derived classes supply the
''' provider-specific opening, querying and parameter handling, and store each thread's
''' connection in pConnections.
''' </summary>
<Serializable()> Public MustInherit Class TORTERIODataSource
    Implements System.IDisposable


#Region "Declarations"
    Protected pOfflineAviable As Boolean      'veraltet
    Protected pConnectionString As String     'ConnectionString
    Protected pUser As String
    Protected pPassWd As String
    Protected pName As String
    ''' <summary>
    ''' Backing field for ConnOpen. It is not updated from connection state changes.
    ''' </summary>
    Protected pConnOpen As Boolean
    Protected pLastError As Exception
    Protected pPWDEncoded As Boolean = False
    ''' <summary>
    ''' Runtime-only state, left out of serialization like the connections.
    ''' </summary>
    <NonSerialized()> Protected pOldConnState As ConnectionState
    ''' <summary>
    ''' Holds one connection per managed thread id. Open connections are not part of the
    ''' serialized state.
    ''' </summary>
    <NonSerialized()> _
    Protected pConnections As New Dictionary(Of Integer, DbConnection)
#End Region

#Region "Functions & Subs"
    ''' <summary>
    ''' Öffnet die Verbindung zur Datenbank.
    ''' </summary>
    ''' <remarks>Diese Funktion ist Parallelisierungs- Threadfähig</remarks>
    Public MustOverride Function OpenConnection() As Boolean

    ''' <summary>
    ''' Schließt die offene Verbindung zur Datenbank.
    ''' </summary>
    ''' <remarks>Diese Funktion ist Parallelisierungs- Threadfähig</remarks>
    Public MustOverride Sub CloseConnection()

    ''' <summary>
    ''' Erzeugt den ConnectionString, der zum Verbindungsaufbau mit der Datenbank benötigt wird.
    ''' Die ConnectionString werden in der Config Datei abgelegt und sind in der Regel verschlüsselt. 
    ''' Diese werden zur Übergabe von Username und Passwort an die Datenbank benötigt.
    ''' </summary>
    ''' <returns>true wenn Erfolgreich beendet, false beim Auftritt eines Fehlers.</returns>
    ''' <remarks>Diese Funktion ist Parallelisierungs- Threadfähig, Ergebnis nur im aufrufenden Thread erreichbar</remarks>
    Protected MustOverride Function BuildConnectionString() As String

    ''' <summary>
    ''' Liefert alle Tabellen innerhalb einer Exceldatei.
    ''' </summary>
    ''' <returns>DataTable</returns>
    ''' <remarks></remarks>
    Public MustOverride Function GetTables() As DataTable
    ''' <summary>
    ''' Liefert alle Tabellen innerhalb einer Exceldatei.
    ''' </summary>
    ''' <returns>DataTable</returns>
    ''' <remarks></remarks>
    Public MustOverride Function GetViews() As DataTable
    ''' <summary>
    ''' Liefert alle Spaltenüberschriften innerhalb einer Exceldatei.
    ''' </summary>
    ''' <returns>DataTable</returns>
    ''' <remarks></remarks>
    Public MustOverride Function GetColumns(ByVal TableName As String) As DataTable

    ''' <summary>
    ''' Ladet eine beliebige DataTable aus der Datenbank.
    ''' </summary>
    ''' <param name="TableName">Name der Tabelle in der Datenbank</param>
    ''' <returns>DataTable; Null wenn Fehler beim Laden auftraten</returns>
    ''' <remarks>Diese Funktion ist Parallelisierungsfähig. Synchronisierung zwischen mehreren Threads sind nicht unterstüzt.</remarks>
    Public MustOverride Function GetDataTable(ByVal TableName As String) As DataTable

    ''' <summary>
    ''' Es wird eine DatenSpalte geladen
    ''' </summary>
    ''' <param name="Tablename">Datentabelle in der die Daten gespeichert sind.</param>
    ''' <param name="Col">Datenspalte die gelesen werden soll.</param>
    ''' <returns>Datatable</returns>
    ''' <remarks></remarks>

    Public MustOverride Function GetDataCol(ByVal Tablename As String, ByVal Col As String) As DataTable
    ''' <summary>
    ''' Ermöglicht das abschicken eines ding...
    ''' </summary>
    ''' <param name="SQL">SQL</param>
    ''' <returns>Boolean</returns>
    ''' <remarks></remarks>
    Public MustOverride Function ExcecuteNonQuery(ByVal SQL As String) As Boolean
    ''' <summary>
    ''' With no parameters passed, overload resolution picks the single-argument form instead.
    ''' </summary>
    Public MustOverride Function ExcecuteNonQuery(ByVal SQL As String, ByVal ParamArray Params() As DbParameter) As Boolean

    ''' <summary>
    ''' Ruft ein SQL-Statment auf und liefert die Datentabelle als Ergebnis zurück
    ''' </summary>
    ''' <param name="SQL">SQL Statement</param>
    ''' <returns>Datatable; Null wenn Fehler beim Laden auftraten</returns>
    ''' <remarks></remarks>
    Public MustOverride Function RunQuery(ByVal SQL As String) As DataTable
    Public MustOverride Function RunQuery(ByVal SQL As String, ByVal ParamArray Params() As DbParameter) As DataTable

    ''' <summary>
    ''' Ruft einen DataReader mit autoclose aber ohne parallelisierung auf
    ''' </summary>
    ''' <param name="SQL"></param>
    ''' <value></value>
    ''' <returns></returns>
    ''' <remarks></remarks>
    Default Public MustOverride ReadOnly Property DataReader(ByVal SQL As String) As System.Data.Common.DbDataReader

    Public MustOverride ReadOnly Property Connection() As DbConnection

    ''' <summary>
    ''' Liefert die erste DataRow der Kompletendatatable
    ''' </summary>
    ''' <param name="SQL">SQL Select</param>
    ''' <returns>DataRow</returns>
    ''' <remarks></remarks>
    Public MustOverride Function GetFirstRow(ByVal SQL As String) As DataRow

    ''' <summary>
    ''' Ruft einen Wert ab über das SQL und die Datenbankspalte. Bei einem gültigen Wert nur genda.
    ''' </summary>
    ''' <param name="SQL">SQL</param>
    ''' <param name="ColumnName">Name der Datenbankspalte</param>
    ''' <returns>Object (NULL wenn nicht vorhanden)</returns>
    ''' <remarks></remarks>
    Public MustOverride Function GetValue(ByVal SQL As String, ByVal ColumnName As String) As Object

    ''' <summary>
    ''' Ruft einen Wert ab über das SQL und die Datenbankspalte. Bei einem gültigen Wert nur genda.
    ''' </summary>
    ''' <param name="SQL">SQL</param>
    ''' <param name="ColumnIndex">Nummer der Datenbankspalte</param>
    ''' <returns>Object (NULL wenn nicht vorhanden)</returns>
    ''' <remarks></remarks>
    Public MustOverride Function GetValue(ByVal SQL As String, ByVal ColumnIndex As Integer) As Object

    ''' <summary>
    ''' Get the first column value of the first row
    ''' </summary>
    ''' <param name="SQL">SQL-Statement</param>
    ''' <returns>Object value</returns>
    ''' <remarks></remarks>
    Public MustOverride Function GetValue(ByVal SQL As String) As Object
    ''' <summary>
    ''' A call with only SQL resolves to the single-argument GetValue. A call with one Integer
    ''' resolves to the column-index overload, not to this one.
    ''' </summary>
    Public MustOverride Function GetValue(ByVal SQL As String, ByVal ParamArray Params() As DbParameter) As Object

    ''' <summary>
    ''' ruft eine Stored Procedure von der Datenbank auf 
    ''' und liefert das Ergebniss in einer DataTable zurück.
    ''' </summary>
    ''' <param name="Procedure">Name der Stored Procedure</param>
    ''' <param name="Params">Parameterliste</param>
    ''' <remarks></remarks>
    Public MustOverride Sub ExcecuteProcedure(ByVal Procedure As String, ByVal ParamArray Params() As DbParameter)
    Public MustOverride Function ExcecuteProcedureSkalar(ByVal Procedure As String, ByVal ParamArray Params() As DbParameter) As Object
    Public MustOverride Function ExcecuteProcedureQuery(ByVal Procedure As String, ByVal ParamArray Params() As DbParameter) As DataTable

    'Ausführen eine Stored in eine Transaction
    Public MustOverride Sub ExcecuteProcedure(ByVal Procedure As String, ByVal Transaction As DbTransaction, ByVal ParamArray Params() As DbParameter)
    ''' <summary>
    ''' Transaction overloads take the transaction from the caller. Commit and rollback are not
    ''' handled by these declarations.
    ''' </summary>
    Public MustOverride Function ExcecuteProcedureSkalar(ByVal Procedure As String, ByVal Transaction As DbTransaction, ByVal ParamArray Params() As DbParameter) As Object
    Public MustOverride Function ExcecuteProcedureQuery(ByVal Procedure As String, ByVal Transaction As DbTransaction, ByVal ParamArray Params() As DbParameter) As DataTable

    ''' <summary>
    ''' eine Parameterklasse zurückliefern
    ''' </summary>
    ''' <param name="Name">Name des Parameters</param>
    ''' <param name="value">Wert der dem Parameter zugewiesen wird</param>
    ''' <returns>DbParameter</returns>
    ''' <remarks></remarks>
    Public MustOverride Function GetNewParameter(ByVal Name As String, ByVal value As Object) As DbParameter
    Public MustOverride Function GetNewParameter() As DbParameter


    ''' <summary>
    ''' eine DbDataAdapter holen
    ''' </summary>
    ''' <returns>DbDataAdapter</returns>
    ''' <remarks></remarks>
    Public MustOverride Function GetDataAdapter() As DbDataAdapter
    Public MustOverride Function GetDataAdapter(ByVal cmd As DbCommand) As DbDataAdapter

    Public MustOverride Function GetProviderFactory() As System.Data.Common.DbProviderFactory

#End Region

    ''' <summary>
    ''' Raised only from ConnectionStateChanged, with the connection as sender, for states other
    ''' than Open and Closed.
    ''' </summary>
    Public Event ConnectionStateChangedEvent(ByVal sender As Object, ByVal e As StateChangeEventArgs)

#Region "Properties"

    ''' <summary>
    ''' Eigenschaft für den Namen der Datenquelle
    ''' </summary>
    ''' <value>String</value>
    ''' <returns>String(-Name)</returns>
    ''' <remarks></remarks>
    <Category("Eigenschaften")> _
    <[ReadOnly](True)> _
    <DisplayName("Name")> _
    <Description("Name der Datenquelle.")> _
    Public Property Name() As String
        Get
            Name = pName
        End Get
        Set(ByVal Value As String)
            pName = Value
        End Set
    End Property
    ''' <summary>
    ''' ReadOnly(True) only blocks editing in a property grid. Code can still assign User.
    ''' </summary>
    <Category("Eigenschaften")> _
    <[ReadOnly](True)> _
    <DisplayName("Benutzername")> _
    <Description("Name des Benutzer der an der Datenbank angemeldet werden soll.")> _
    Public Property User() As String
        Get
            User = pUser
        End Get
        Set(ByVal Value As String)
            pUser = Value
        End Set
    End Property
    ''' <summary>
    ''' Hidden from property grids. The value is stored exactly as assigned, with no encoding
    ''' here.
    ''' </summary>
    <Browsable(False)> _
    Public Property PassWd() As String
        Get
            PassWd = pPassWd
        End Get
        Set(ByVal Value As String)
            pPassWd = Value
        End Set
    End Property
    <Browsable(False)> _
    Public Property OfflineAviable() As Boolean
        Get
            OfflineAviable = pOfflineAviable
        End Get
        Set(ByVal Value As Boolean)
            pOfflineAviable = Value
        End Set
    End Property
    ''' <summary>
    ''' A plain flag set by callers. Nothing in this class ties it to the actual state of any
    ''' connection.
    ''' </summary>
    <Browsable(False)> _
    Public Property ConnOpen() As Boolean
        Get
            ConnOpen = pConnOpen
        End Get
        Set(ByVal Value As Boolean)
            pConnOpen = Value
        End Set
    End Property
    ''' <summary>
    ''' Stores whatever exception a caller assigns. Nothing in this class sets or clears it.
    ''' </summary>
    <Browsable(False)> _
    Public Property LastError() As Exception
        Get
            LastError = pLastError
        End Get
        Set(ByVal Value As Exception)
            pLastError = Value
        End Set
    End Property

#End Region

#Region "Event bindings including validation Subs"

    ''' <summary>
    ''' Overrides that skip calling the base stop ConnectionStateChangedEvent from being raised.
    ''' </summary>
    Protected Overridable Sub ConnectionStateChanged(ByVal sender As Object, ByVal e As StateChangeEventArgs)

        ' Only intermediate states such as Connecting, Executing, Fetching or Broken are
        ' passed on. Open and Closed never reach subscribers, so listeners cannot use this
        ' event to detect opening or closing.
        If e.CurrentState <> ConnectionState.Open AndAlso e.CurrentState <> ConnectionState.Closed Then
            RaiseEvent ConnectionStateChangedEvent(sender, e)
        End If
    End Sub

    Protected Sub RegisterConnectionChangedEvent()
        ' Connections are keyed by managed thread id, so this only wires up the connection
        ' opened by the calling thread. It must run on that thread, after the connection has
        ' been stored.
        Dim Id As Integer = System.Threading.Thread.CurrentThread.ManagedThreadId()

        ' If the calling thread has no stored connection, this does nothing and no error is
        ' raised.
        If Me.pConnections.ContainsKey(Id) Then
            ' Each call adds another handler. Calling this twice for the same connection
            ' raises every state change twice.
            AddHandler Me.pConnections(Id).StateChange, AddressOf ConnectionStateChanged
        End If


    End Sub
#End Region

#Region "IDisposable Support"
    ''' <summary>
    ''' Protected so derived classes can check for disposal in their own overrides.
    ''' </summary>
    Protected disposedValue As Boolean = False        ' So ermitteln Sie überflüssige Anrufe

    ' IDisposable
    Protected Overridable Sub Dispose(ByVal disposing As Boolean)
        If Not Me.disposedValue Then
            Try
                ' Connections are closed but stay in the dictionary. A failing Close ends the
                ' loop, and the exception is discarded, so connections after it are not
                ' closed.
                For Each db As DbConnection In Me.pConnections.Values
                    db.Close()
                Next
            Catch ex As Exception

            End Try

        End If
        ' Set even on repeat calls. Only the first call closes connections.
        Me.disposedValue = True
    End Sub

#Region " IDisposable Support "
    ' Dieser Code wird von Visual Basic hinzugefügt, um das Verwerfen objects richtig zu implementieren.
    Public Sub Dispose() Implements IDisposable.Dispose
        ' Setzen Sie diesen Code nicht in eine Überlagerung von Dispose(ByVal disposing As Boolean).
        Dispose(True)
        ' Dispose(True) has already closed the connections, so finalization is suppressed.
        GC.SuppressFinalize(Me)
    End Sub
#End Region
#End Region


End Class
