' Builds a data source from the user's input, either an Access database file or a SQL Server,
' tests it, and hands it back through DataSource when OK succeeds. The type combo's index drives
' both which fields are shown and which object TestConnection creates: 0 is Access, 1 is SQL
' Server, and 2 creates nothing. OK and the test button both run TestConnection, which sets
' pDataSource and pConnSuccessfullyTested, and OK closes only when that flag is true. A second
' instance of this dialog, opened in fail-save mode, edits a separate SQL Server connection that
' is then attached to the tested source.
Imports TORTERIO.Utilites.M_Utilities


Public Class FDataSourceWiz

    Private pDataSource As TORTERIODataSource
    ''' <summary>
    ''' Set only by TestConnection and cleared by Cancel; OK reads it right after running a silent
    ''' test.
    ''' </summary>
    Private pConnSuccessfullyTested As Boolean = False
    Private pFailSave As Boolean
    ''' <summary>
    ''' Taken from an existing SQL Server source in Load and replaced by the nested wizard, so it
    ''' survives re-tests even though pDataSource is rebuilt each time.
    ''' </summary>
    Private pFailSaveConnection As TORTERIOSqlServerDS

    'Property

    Public Property DataSource() As TORTERIODataSource
        Get
            Return pDataSource
        End Get
        Set(ByVal Value As TORTERIODataSource)
            pDataSource = Value
        End Set
    End Property

    Public Sub New()
        'Fenster aufbauen
        InitializeComponent()
    End Sub

    ''' <summary>
    ''' The combo is disabled whatever FailSave holds; the stored flag makes Load select SQL Server
    ''' and keeps the fail-save button hidden.
    ''' </summary>
    Public Sub New(ByVal FailSave As Boolean)
        'Fenster aufbauen
        InitializeComponent()

        'Bei failsave-option SQL-Server auswählen und cmbDataSourceType disablen
        cmdFailSaveServer.Visible = False
        cmbDataSourceType.Enabled = False
        pFailSave = FailSave
    End Sub

    Private Sub FDataSourceWiz_Load(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles MyBase.Load
        ' Runs before the DataSource check so an existing source can override it; each assignment
        ' raises SelectedIndexChanged, which adjusts field visibility.
        If pFailSave Then
            cmbDataSourceType.SelectedIndex = 1
        Else
            cmbDataSourceType.SelectedIndex = 0
        End If

        If Not (pDataSource Is Nothing) Then
            ' Types are matched by name only, so any other type matches no case and the fields
            ' keep their defaults.
            Select Case pDataSource.GetType.Name
                Case GetType(TORTERIOSqlServerDS).Name
                    cmbDataSourceType.SelectedIndex = 1
                    Dim s As TORTERIOSqlServerDS = pDataSource
                    txtConnName.Text = s.Name
                    txtDefDb.Text = s.DefaultDatabase
                    ' The same text box holds the server name for SQL Server and the file path for
                    ' Access.
                    txtMDBPath.Text = s.ServerName
                    chkIntSec.Checked = s.IntegratedSecurityBool
                    txtUser.Text = s.User
                    txtPassWd.Text = s.PassWd
                    pFailSaveConnection = s.FailSaveConnection
                Case GetType(TORTERIOAccessDS).Name
                    cmbDataSourceType.SelectedIndex = 0
                    Dim a As TORTERIOAccessDS = pDataSource
                    txtConnName.Text = a.Name
                    txtMDBPath.Text = a.AccessMDB
                    txtUser.Text = a.User
                    txtPassWd.Text = a.PassWd
            End Select
        End If
    End Sub


    Private Sub cmdOK_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles cmdOK.Click
        'Verbindung testen
        TestConnection(False)

        Try
            ' When the selected index creates no object (index 2), TestConnection leaves this flag
            ' as it was, so an earlier result decides.
            If pConnSuccessfullyTested Then
                Me.DialogResult = Windows.Forms.DialogResult.OK
                Me.Close()
            Else
                'Fehlermeldung, dass verbindung nicht erfolgreich getestet werden konnte
                MsgBox("Datenquelle konnte nicht erfolgreich getestet werden!", MsgBoxStyle.Critical, "Datenquellen...")
            End If
        Catch ex As Exception
            MsgBox("Ein Fehler ist beim Testen und anlegen der Datenquelle aufgetreten!", MsgBoxStyle.Critical, "Datenquellen...")
            pConnSuccessfullyTested = False
        End Try

    End Sub

    Private Sub cmdCancel_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles cmdCancel.Click

        ' Cleared so a caller reading DataSource after Cancel gets Nothing; Close without a
        ' DialogResult makes ShowDialog return Cancel.
        pDataSource = Nothing
        pConnSuccessfullyTested = False
        Me.Close()

    End Sub

    Private Sub cmdTestConn_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles cmdTestConn.Click

        'Verbindung testen
        TestConnection(True)

    End Sub

    ''' <summary>
    ''' A new object is built on every call. Whenever one is created, pDataSource ends as either
    ''' that tested object or Nothing, never the previous value.
    ''' </summary>
    Private Sub TestConnection(ByVal ShowMessages As Boolean)
        Dim pDB As TORTERIODataSource = Nothing

        'Aus eingaben eine entsprechende Datasource erzeugen und diese testen
        Select Case cmbDataSourceType.SelectedIndex
            Case 0
                'Access
                pDB = New TORTERIOAccessDS
                TryCast(pDB, TORTERIOAccessDS).AccessMDB = txtMDBPath.Text
            Case 1
                'MSSQLServer
                If chkIntSec.Checked Then
                    pDB = New TORTERIOSqlServerDS(txtMDBPath.Text, txtDefDb.Text)
                Else
                    pDB = New TORTERIOSqlServerDS(txtMDBPath.Text, txtDefDb.Text, txtUser.Text, txtPassWd.Text)
                End If
            ' pDB stays Nothing here, so everything after the Select is skipped.
            Case 2
                'Excel
        End Select

        If Not (pDB Is Nothing) Then
            ' Set even under integrated security, from the disabled fields' text, after the
            ' constructor has already run.
            pDB.User = txtUser.Text
            pDB.PassWd = txtPassWd.Text
            pDB.Name = txtConnName.Text

            Dim LastErrorMsg As String = ""
            Try
                'Namen auf Gültigkeit überprüfen
                If Not CheckString(pDB.Name) Then
                    If ShowMessages Then MsgBox("Der angegebene Name für die Verbindung ist leider nicht gültig!" & vbCrLf & _
                    "Bitte beachten Sie der Name darf nicht leer sein und darf auch keine Sonderzeichen enthalten!", MsgBoxStyle.Information, "Datenquellen...")
                    pDataSource = Nothing
                Else
                    'DB-Testen
                    If pDB.OpenConnection Then
                        ' The test only proves the connection opens; it is closed at once and the
                        ' object is kept unopened.
                        pDB.CloseConnection()
                        pDataSource = pDB
                        ' pFailSaveConnection may be Nothing if none was loaded or defined.
                        If TypeOf pDB Is TORTERIOSqlServerDS Then CType(pDB, TORTERIOSqlServerDS).FailSaveConnection = pFailSaveConnection
                    Else
                        If Not pDB.LastError Is Nothing Then
                            LastErrorMsg = vbCrLf & pDB.LastError.Message
                        End If
                        pDataSource = Nothing
                    End If
                End If
            Catch ex As Exception
                pDataSource = Nothing
                LastErrorMsg = vbCrLf & ex.Message
            End Try

            ' Success is judged only by pDataSource, which every failure path above sets to
            ' Nothing.
            If Not pDataSource Is Nothing Then
                If ShowMessages Then MsgBox("Erfolgreich!", MsgBoxStyle.Information, "Datenquellen...")
                pConnSuccessfullyTested = True
            Else
                If ShowMessages Then MsgBox("Nicht Erfolgreich! " & LastErrorMsg, MsgBoxStyle.Critical, "Datenquellen...")
                pConnSuccessfullyTested = False
            End If
        End If
    End Sub

    Private Sub cmdMDBPath_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles cmdMDBPath.Click

        dlgAccess.CheckFileExists = True
        dlgAccess.CheckPathExists = True
        ' The path is copied only on OK, and the dialog rejects files or folders that do not
        ' exist.
        If (dlgAccess.ShowDialog() = Windows.Forms.DialogResult.OK) Then txtMDBPath.Text = dlgAccess.FileName

    End Sub

    Private Sub cmbDataSourceType_SelectedIndexChanged(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles cmbDataSourceType.SelectedIndexChanged

        'Abhänig vom Verbindungstyp Verhalten des Wizard anpassen
        Select Case cmbDataSourceType.SelectedIndex
            Case 0
                'Access
                lblDefDb.Visible = False
                chkIntSec.Visible = False
                txtDefDb.Visible = False
                lblMDBPath.Text = "Access Datenbank:"
                cmdMDBPath.Visible = True
                cmdFailSaveServer.Visible = False
            Case 1
                'MSSQLServer
                lblDefDb.Visible = True
                chkIntSec.Visible = True
                txtDefDb.Visible = True
                lblMDBPath.Text = "Server Name:"
                cmdMDBPath.Visible = False
                ' Hidden in fail-save mode, so a fail-save connection cannot define its own
                ' fail-save.
                cmdFailSaveServer.Visible = Not pFailSave
            Case 2
                'Excel
        End Select

    End Sub

    Private Sub chkIntSec_CheckedChanged(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles chkIntSec.CheckedChanged
        'Alle Felder je nach Eingabe freigeben oder kapseln
        txtPassWd.Enabled = Not chkIntSec.Checked
        txtUser.Enabled = Not chkIntSec.Checked
    End Sub

    Private Sub cmdFailSaveServer_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles cmdFailSaveServer.Click
        'FailSafe Verbindung definieren
        Dim wiz As New FDataSourceWiz(True)
        ' The fail-save connection is kept apart and joined to the source after a successful test.
        wiz.DataSource = pFailSaveConnection
        ' On Cancel the nested wizard's DataSource is ignored and the previous fail-save
        ' connection is kept; on OK, fail-save mode has forced SQL Server, so the cast gets a SQL
        ' Server object.
        If wiz.ShowDialog(Me) = Windows.Forms.DialogResult.OK Then pFailSaveConnection = CType(wiz.DataSource, TORTERIOSqlServerDS)
    End Sub
End Class
