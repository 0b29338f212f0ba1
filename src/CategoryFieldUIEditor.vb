' Lists every field of the theme's field table as a check box node in a tree and keeps the
' related-fields collection in step with the checks. Load fills the nodes and pre-checks those
' whose name the collection already holds. Afterwards, checking a node adds its name and
' unchecking removes it. Theme must be set before load, and ReleatedFields before the user checks
' anything.
Imports System.Windows.Forms
Imports TORTERIO.TORTERIO2DEngine

Public Class CategoryFieldUIEditor

    Private pTheme As TORTERIOTheme
    Private pReleatedFields As TORTERIOCollections.TORTERIOHashArrayList
    Private pRejEvent As Boolean = False
    Public Property Theme() As TORTERIOTheme
        Get
            Return pTheme
        End Get
        Set(ByVal value As TORTERIOTheme)
            pTheme = value
        End Set
    End Property

    Public Property ReleatedFields() As TORTERIOCollections.TORTERIOHashArrayList
        Get
            Return pReleatedFields
        End Get
        Set(ByVal value As TORTERIOCollections.TORTERIOHashArrayList)
            pReleatedFields = value
        End Set
    End Property

    Private Sub CategoryFieldUIEditor_Load(ByVal sender As Object, ByVal e As EventArgs) Handles MyBase.Load
        ' Blocks the AfterCheck handler while nodes are pre-checked, so filling the tree does not
        ' write back into the collection.
        pRejEvent = True
        For Each lRow As DataRow In pTheme.FieldTable.Rows
            Dim lNode As TreeNode
            lNode = trvFields.Nodes.Add(lRow(TORTERIOTheme.ThemeFieldCols.Name))
            ' The node name is the key the check handler adds and removes.
            lNode.Name = lRow(TORTERIOTheme.ThemeFieldCols.Name)
            If Not pReleatedFields Is Nothing Then
                If Not pReleatedFields.Item(lRow(TORTERIOTheme.ThemeFieldCols.Name)) Is Nothing Then
                    lNode.Checked = True
                End If
            End If
        Next
        pRejEvent = False
    End Sub

    Private Sub trvFields_AfterCheck(ByVal sender As Object, ByVal e As TreeViewEventArgs) Handles trvFields.AfterCheck
        If Not pRejEvent Then
            If e.Node.Checked Then
                pReleatedFields.Add(e.Node.Name, e.Node.Name)
            Else
                pReleatedFields.Remove(e.Node.Name)
            End If
        End If
    End Sub


End Class
