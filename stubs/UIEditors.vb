' Stand-in for the maker's assembly TORTERIO.UIEditors: the property-grid editors the library names in
' Editor attributes (UIFileBrowse, UIFolderBrowse) and sets up for a theme's fields in
' TORTERIOGraphNode.GetEditorsFromField (LongTextEditorClass, MultiSelectEditorClass).
Imports System.ComponentModel
Imports System.Drawing.Design
Imports System.Windows.Forms.Design

Namespace TORTERIO.UIEditors

    ''' <summary>Chooses a file in an OpenFileDialog that starts at the current path; returns it with backslashes, as the library writes paths.</summary>
    Public Class UIFileBrowse
        Inherits UITypeEditor

        Public Overrides Function GetEditStyle(ByVal context As ITypeDescriptorContext) As UITypeEditorEditStyle
            Return UITypeEditorEditStyle.Modal
        End Function

        Public Overrides Function EditValue(ByVal context As ITypeDescriptorContext, ByVal provider As IServiceProvider, ByVal value As Object) As Object
            Using dlg As New OpenFileDialog
                Dim cur As String = value & ""
                If cur <> "" Then
                    dlg.FileName = IO.Path.GetFileName(cur)
                    Dim dir As String = IO.Path.GetDirectoryName(cur)
                    If IO.Directory.Exists(dir) Then dlg.InitialDirectory = dir
                End If
                If dlg.ShowDialog() = DialogResult.OK Then Return dlg.FileName.Replace("/"c, "\"c)
            End Using
            Return value
        End Function
    End Class

    ''' <summary>Chooses a folder in a FolderBrowserDialog that starts at the current folder; returns it with backslashes.</summary>
    Public Class UIFolderBrowse
        Inherits UITypeEditor

        Public Overrides Function GetEditStyle(ByVal context As ITypeDescriptorContext) As UITypeEditorEditStyle
            Return UITypeEditorEditStyle.Modal
        End Function

        Public Overrides Function EditValue(ByVal context As ITypeDescriptorContext, ByVal provider As IServiceProvider, ByVal value As Object) As Object
            Using dlg As New FolderBrowserDialog
                dlg.SelectedPath = value & ""
                If dlg.ShowDialog() = DialogResult.OK Then Return dlg.SelectedPath.Replace("/"c, "\"c)
            End Using
            Return value
        End Function
    End Class

    ''' <summary>
    ''' Edits the value as text in a form with a multi-line text box (txtValue) and the buttons cmdOK
    ''' and cmdCancel (the form's Accept and Cancel buttons). Cancel keeps the old value.
    ''' </summary>
    Public Class LongTextEditorClass
        Inherits UITypeEditor

        Public Overrides Function GetEditStyle(ByVal context As ITypeDescriptorContext) As UITypeEditorEditStyle
            Return UITypeEditorEditStyle.Modal
        End Function

        Public Overrides Function EditValue(ByVal context As ITypeDescriptorContext, ByVal provider As IServiceProvider, ByVal value As Object) As Object
            Using frm As New Form, txt As New TextBox, pnl As New FlowLayoutPanel, cmdOK As New Button, cmdCancel As New Button
                frm.Name = "LongTextEditorForm"
                frm.Text = "Text bearbeiten"
                frm.ClientSize = New Drawing.Size(420, 300)
                frm.StartPosition = FormStartPosition.CenterParent
                txt.Name = "txtValue"
                txt.Multiline = True
                txt.AcceptsReturn = True
                txt.ScrollBars = ScrollBars.Both
                txt.Dock = DockStyle.Fill
                txt.Text = value & ""
                cmdOK.Name = "cmdOK"
                cmdOK.Text = "OK"
                cmdOK.DialogResult = DialogResult.OK
                cmdCancel.Name = "cmdCancel"
                cmdCancel.Text = "Abbrechen"
                cmdCancel.DialogResult = DialogResult.Cancel
                pnl.FlowDirection = FlowDirection.RightToLeft
                pnl.Dock = DockStyle.Bottom
                pnl.Height = 34
                pnl.Controls.AddRange(New Control() {cmdCancel, cmdOK})
                frm.Controls.Add(txt)
                frm.Controls.Add(pnl)
                frm.AcceptButton = cmdOK
                frm.CancelButton = cmdCancel

                Dim svc As IWindowsFormsEditorService = Nothing
                If provider IsNot Nothing Then svc = TryCast(provider.GetService(GetType(IWindowsFormsEditorService)), IWindowsFormsEditorService)
                Dim res As DialogResult = If(svc Is Nothing, frm.ShowDialog(), svc.ShowDialog(frm))
                If res = DialogResult.OK Then Return txt.Text
            End Using
            Return value
        End Function
    End Class

    ''' <summary>
    ''' Drops down a CheckedListBox (lstValues) with AllValues (empty entries left out); the entries
    ''' already in the value are checked. The value becomes the checked entries joined by ";".
    ''' </summary>
    Public Class MultiSelectEditorClass
        Inherits UITypeEditor

        Public Property AllValues As String()

        Public Overrides Function GetEditStyle(ByVal context As ITypeDescriptorContext) As UITypeEditorEditStyle
            Return UITypeEditorEditStyle.DropDown
        End Function

        Public Overrides Function EditValue(ByVal context As ITypeDescriptorContext, ByVal provider As IServiceProvider, ByVal value As Object) As Object
            Dim svc As IWindowsFormsEditorService = Nothing
            If provider IsNot Nothing Then svc = TryCast(provider.GetService(GetType(IWindowsFormsEditorService)), IWindowsFormsEditorService)
            If svc Is Nothing Then Return value

            Dim chosen() As String = (value & "").Split(";"c)
            Using lst As New CheckedListBox
                lst.Name = "lstValues"
                lst.CheckOnClick = True
                If AllValues IsNot Nothing Then
                    For Each v As String In AllValues
                        If v <> "" Then lst.Items.Add(v, Array.IndexOf(chosen, v) >= 0)
                    Next
                End If
                svc.DropDownControl(lst)
                Dim res As New List(Of String)
                For Each v As String In lst.CheckedItems
                    res.Add(v)
                Next
                Return String.Join(";", res)
            End Using
        End Function
    End Class

End Namespace
