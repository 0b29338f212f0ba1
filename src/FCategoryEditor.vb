' Lets a user add, delete, rename and edit a theme's categories through a list view and a property
' grid. On load, the list is filled from the Categories collection. Each list item keeps its
' category object in Tag, so selecting an item puts that object into the grid. Adds, deletes and
' renames go through Theme, so both Categories and Theme must be set before the form loads.
Imports TORTERIO.TORTERIOCollections

Public Class FCategoryEditor


#Region " Declarations "
    Private pCategories As TORTERIOHashArrayList
    Private pTheme As TORTERIOTheme
#End Region

#Region " Properties "
    Public Property Categories() As ArrayList
        Set(ByVal value As ArrayList)
            ' The value must be a TORTERIOHashArrayList, or this assignment throws an
            ' InvalidCastException.
            pCategories = value
        End Set
        Get
            Return pCategories
        End Get
    End Property
    Public Property Theme() As TORTERIOTheme
        Set(ByVal value As TORTERIOTheme)
            pTheme = value
        End Set
        Get
            Return pTheme
        End Get
    End Property
#End Region

#Region " Private "
    Private Sub FCategoryEditor_Load(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles MyBase.Load
        ' If Categories was never set, this loop throws.
        For Each cat As TORTERIOCategory In pCategories
            ' Add returns the new item; storing the category in its Tag lets selection and
            ' deletion reach the object behind the text.
            lstFields.Items.Add(cat.Name).Tag = cat
        Next

    End Sub

    Private Sub cmdNewCategory_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles cmdNewCategory.Click
        If txtCategoryName.Text.Length > 0 Then
            Dim categorie As New TORTERIOCategory(txtCategoryName.Text, "")
            categorie.Theme = pTheme
            lstFields.Items.Add(txtCategoryName.Text).Tag = categorie
            pTheme.AddCategory(categorie)
        End If
    End Sub

    Private Sub lstFields_SelectedIndexChanged(ByVal sender As Object, ByVal e As System.EventArgs) Handles lstFields.SelectedIndexChanged
        If lstFields.SelectedItems IsNot Nothing AndAlso lstFields.SelectedItems.Count > 0 Then
            ' The grid edits the category object itself, so changes apply without any copy step.
            prgCategory.SelectedObject = lstFields.SelectedItems(0).Tag
        End If
    End Sub

    Private Sub cmdClose_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles cmdOK.Click
        Me.Close()
    End Sub
    Private Sub cmdAddCategory_Click(ByVal sender As Object, ByVal e As System.EventArgs) Handles cmdAddCategory.Click
        Dim i As Integer
        Dim catBase As String = "Kategorie"
        ' Counts up until a free name is found; with Kategorie1 and Kategorie2 taken, i ends at 3.
        ' This relies on Item returning Nothing for an unknown name.
        Do
            i += 1
        Loop While pTheme.Categories.Item(catBase & i) IsNot Nothing
        Dim categorie As New TORTERIOCategory(catBase & i, "")
        categorie.Theme = pTheme
        lstFields.Items.Add(catBase & i).Tag = categorie
        pTheme.AddCategory(categorie)
    End Sub

    Private Sub cmdDelCategory_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles cmdDelCategory.Click
        If lstFields.SelectedItems IsNot Nothing AndAlso lstFields.SelectedItems.Count > 0 Then
            Dim i As Integer = lstFields.SelectedItems(0).Index
            ' Clears the grid before removal so it no longer shows the removed category.
            prgCategory.SelectedObject = Nothing
            pTheme.RemoveCategory(lstFields.SelectedItems(0).Tag)

            lstFields.Items.Remove(lstFields.SelectedItems(0))

            If lstFields.Items.Count > 0 Then
                ' Selects the item before the removed one; removing index 2 selects index 1, while
                ' removing index 0 gives -1, which is clamped to 0.
                i -= 1
                If i < 0 Then
                    i = 0
                End If
                lstFields.Items(i).Selected = True

            End If

        End If
    End Sub

    Private Sub lstFields_AfterLabelEdit(ByVal sender As Object, ByVal e As System.Windows.Forms.LabelEditEventArgs) Handles lstFields.AfterLabelEdit
        ' Label is Nothing when the edit was cancelled, and then nothing is done.
        If e.Label IsNot Nothing Then
            If e.Label.Length > 0 Then
                ' The item text still holds the old name at this point, so it identifies the
                ' category being renamed.
                Dim theName As String = lstFields.Items(e.Item).Text
                If pTheme.RenameCategory(theName, e.Label) Then
                    prgCategory.Refresh()
                Else
                    MsgBox("Der angegebene Name wird leider bereits verwendet, geben Sie bitte einen anderen Namen ein!", MsgBoxStyle.Exclamation + MsgBoxStyle.OkCancel, "Kategorie umbenennen...")
                    ' Cancelling the edit keeps the old text in the list.
                    e.CancelEdit = True
                End If
            Else
                MsgBox("Bitte geben Sie einen Namen mit mindestens einem Zeichen ein!", MsgBoxStyle.Exclamation + MsgBoxStyle.OkCancel, "Kategorie umbenennen...")
                e.CancelEdit = True
            End If
        End If
    End Sub
#End Region

End Class
