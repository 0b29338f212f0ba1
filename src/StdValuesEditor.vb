''' <summary>
''' Edits a semicolon-separated list of standard values as rows of a one-column grid. The
''' constructor stores the list with the column and row index it belongs to. On load the list is
''' split into rows, and ReadOut joins the grid rows back into the same format. A null or empty list
''' leaves the grid without a data source, and ReadOut then returns an empty string.
''' </summary>
Public Class StdValuesEditor

    Private pStdValues As String
    Public Property StdValues() As String
        Get
            Return pStdValues
        End Get
        Set(ByVal value As String)
            pStdValues = value
        End Set
    End Property

    Private pRowI As Integer

    Public Property RowIndex() As Integer
        Get
            Return pRowI
        End Get
        Set(ByVal value As Integer)
            pRowI = value
        End Set
    End Property


    Private pColI As Integer
    Public Property ColIndex() As Integer
        Get
            Return pColI
        End Get
        Set(ByVal value As Integer)
            pColI = value
        End Set
    End Property

    Public Sub New(ByVal StdValues As String, ByVal ColIndex As Integer, ByVal RowIndex As Integer)
        MyBase.New()
        InitializeComponent()
        pStdValues = StdValues
        pRowI = RowIndex
        pColI = ColIndex
    End Sub

    Private Sub StdValuesEditor_Load(ByVal sender As Object, ByVal e As System.EventArgs) Handles MyBase.Load
        Dim lTable As New DataTable("StdValues")
        lTable.Columns.Add("StdValue", GetType(System.String))
        If Not pStdValues Is Nothing Then
            If pStdValues.Length > 0 Then
                Dim lStdValues() As String
                lStdValues = pStdValues.Split(";"c)
                ' A trailing separator leaves an empty last part: "a;b;" splits into "a", "b", ""
                ' and becomes two rows. Only the last part is dropped, so "a;;b" keeps an empty
                ' middle row.
                If lStdValues(lStdValues.Length - 1) = "" Then ReDim Preserve lStdValues(lStdValues.Length - 2)
                Dim lRow As DataRow
                For Each StdValue As String In lStdValues
                    lRow = lTable.NewRow
                    lRow(0) = StdValue
                    lTable.Rows.Add(lRow)
                Next
                dgFields.DataSource = lTable
            End If
        End If

    End Sub

    Public Function ReadOut() As String
        ' Load set this data source to a DataTable, or left it unset when there were no values.
        Dim lTable As DataTable = dgFields.DataSource
        Dim lResult As String = ""
        If Not lTable Is Nothing Then
            For Each lRow As DataRow In lTable.Rows
                ' Every value gets a trailing separator: rows "a" and "b" give "a;b;", which loads
                ' back as the same two rows.
                lResult &= lRow(0) & ";"
            Next
        End If
        Return lResult
    End Function
End Class
