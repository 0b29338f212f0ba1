' Stand-in for the maker's query designer component QueryBrowserCore, used by FQueryEditor: a window
' holding one query's SQL text with a save button, and a connection manager that opens the
' project's data source (the stand-in cannot reference the library, so data sources are late bound).

Namespace QueryBrowserCore

    ''' <summary>
    ''' The designer window: the SQL is in the multi-line text box txtQuery; the button cmdSave raises
    ''' SaveQuery with the window as sender.
    ''' </summary>
    Public Class FMain
        Inherits Form

        Private WithEvents cmdSave As New Button
        Private txtQuery As New TextBox

        Public Event SaveQuery(ByVal sender As Object, ByVal e As EventArgs)

        Public Property AllowNewQuery As Boolean = True
        Public Property HandleUnsavedQueries As Boolean = True

        Public Sub New()
            Name = "FMain"
            Text = "Abfrage"
            ClientSize = New Drawing.Size(500, 350)
            txtQuery.Name = "txtQuery"
            txtQuery.Multiline = True
            txtQuery.AcceptsReturn = True
            txtQuery.ScrollBars = ScrollBars.Both
            txtQuery.Dock = DockStyle.Fill
            cmdSave.Name = "cmdSave"
            cmdSave.Text = "Speichern"
            cmdSave.Dock = DockStyle.Bottom
            Controls.Add(txtQuery)
            Controls.Add(cmdSave)
        End Sub

        Public Sub NewQuery(ByVal sql As String)
            txtQuery.Text = sql
        End Sub

        Public ReadOnly Property Query As String
            Get
                Return txtQuery.Text
            End Get
        End Property

        Private Sub cmdSave_Click(ByVal sender As Object, ByVal e As EventArgs) Handles cmdSave.Click
            RaiseEvent SaveQuery(Me, EventArgs.Empty)
        End Sub
    End Class

    ''' <summary>A data source of the project (a TORTERIODataSource), known by its Name.</summary>
    Public Class ConnectionInfo
        Private m_DataSource As Object

        Public Shared Function FromXMLDataSource(ByVal ds As Object) As ConnectionInfo
            Return New ConnectionInfo With {.m_DataSource = ds}
        End Function

        Public ReadOnly Property DataSource As Object
            Get
                Return m_DataSource
            End Get
        End Property

        Public ReadOnly Property Name As String
            Get
                Return m_DataSource.Name
            End Get
        End Property
    End Class

    Public NotInheritable Class ConnectionManager
        Private Shared m_Connections As New Dictionary(Of String, ConnectionInfo)

        ''' <summary>Keeps the connection under its name; one imported again replaces the old one.</summary>
        Public Shared Sub ImportConnection(ByVal ci As ConnectionInfo)
            m_Connections(ci.Name) = ci
        End Sub

        ''' <summary>Opens the named connection's data source (its OpenConnection) and returns its result.</summary>
        Public Shared Function OpenConnection(ByVal name As String) As Boolean
            Return m_Connections(name).DataSource.OpenConnection()
        End Function
    End Class

End Namespace
