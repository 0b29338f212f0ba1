Imports System.ComponentModel
Imports System.Drawing.Design
Imports System.Windows.Forms.Design

''' <summary>
''' Base of the property-grid editors that open a dialog. The edited properties are placeholders
''' (...Edit) whose value is only a label, so each editor works on context.Instance and returns the
''' value unchanged.
''' </summary>
Public MustInherit Class TORTERIODialogEditor
    Inherits UITypeEditor

    Public Overrides Function GetEditStyle(ByVal context As ITypeDescriptorContext) As UITypeEditorEditStyle
        Return UITypeEditorEditStyle.Modal
    End Function

    ''' <summary>Shows the form through the grid's editor service.</summary>
    Protected Shared Function ShowDialog(ByVal provider As IServiceProvider, ByVal Dialog As Form) As DialogResult
        Return CType(provider.GetService(GetType(IWindowsFormsEditorService)), IWindowsFormsEditorService).ShowDialog(Dialog)
    End Function
End Class

''' <summary>XMLProject.DataSourcesEditor: FDataSource edits the project's data source list.</summary>
Public Class TORTERIODataSourceEditor
    Inherits TORTERIODialogEditor

    Public Overrides Function EditValue(ByVal context As ITypeDescriptorContext, ByVal provider As IServiceProvider, ByVal value As Object) As Object
        Dim Project As XMLProject = CType(context.Instance, XMLProject)
        Using frm As New FDataSource
            frm.DataSources = Project.DataSources
            ShowDialog(provider, frm)
            ' The form changes the list in place whichever button closes it, and creates one when
            ' the project had none.
            Project.DataSources = frm.DataSources
        End Using
        Return value
    End Function
End Class

''' <summary>TORTERIOTheme.FieldTableEdit: FFieldEditor edits the theme's field table.</summary>
Public Class TORTERIOThemeFieldsValueEditor
    Inherits TORTERIODialogEditor

    Public Overrides Function EditValue(ByVal context As ITypeDescriptorContext, ByVal provider As IServiceProvider, ByVal value As Object) As Object
        Dim Theme As TORTERIOTheme = CType(context.Instance, TORTERIOTheme)
        Using frm As New FFieldEditor
            frm.SetTORTERIOTheme(Theme)
            ShowDialog(provider, frm)
            ' The cached data table and the database-filled choice lists follow the edited fields only when rebuilt.
            Theme.UpdateThemeDataTable()
        End Using
        Return value
    End Function
End Class

''' <summary>TORTERIOTheme.ThematicsEdit: FThematicsEditor edits the theme's thematic rules.</summary>
Public Class TORTERIOThematicsEditor
    Inherits TORTERIODialogEditor

    Public Overrides Function EditValue(ByVal context As ITypeDescriptorContext, ByVal provider As IServiceProvider, ByVal value As Object) As Object
        Dim Theme As TORTERIOTheme = CType(context.Instance, TORTERIOTheme)
        Using frm As New FThematicsEditor
            frm.SetTheme(Theme)
            frm.SetThematics(Theme.Thematics)
            ' Closing the form writes the table back to Theme.Thematics.
            ShowDialog(provider, frm)
        End Using
        ' Puts the rules' layers (with the colours set in the form) under the root layer of the drawing,
        ' where the form's Load reads the colours back and its delete removes them.
        Theme.UpdateThematics()
        Return value
    End Function
End Class

''' <summary>TORTERIOTheme.CategoryEdit: FCategoryEditor edits the theme's categories.</summary>
Public Class TORTERIOThemeCategoryEditor
    Inherits TORTERIODialogEditor

    Public Overrides Function EditValue(ByVal context As ITypeDescriptorContext, ByVal provider As IServiceProvider, ByVal value As Object) As Object
        Dim Theme As TORTERIOTheme = CType(context.Instance, TORTERIOTheme)
        Using frm As New FCategoryEditor
            frm.Theme = Theme
            frm.Categories = Theme.Categories
            ' The form adds, renames and removes through the theme itself.
            ShowDialog(provider, frm)
        End Using
        Return value
    End Function
End Class

''' <summary>TORTERIOTheme.QueriesEdit: FQueryEditor edits the theme's queries.</summary>
Public Class TORTERIOThemeQueryEditor
    Inherits TORTERIODialogEditor

    Public Overrides Function EditValue(ByVal context As ITypeDescriptorContext, ByVal provider As IServiceProvider, ByVal value As Object) As Object
        Dim Theme As TORTERIOTheme = CType(context.Instance, TORTERIOTheme)
        Using frm As New FQueryEditor
            frm.Queries = If(Theme.Queries Is Nothing, Nothing, New ArrayList(Theme.Queries))
            ' The form works on a copy of the list (a new one when the theme has none); it is kept on OK.
            If ShowDialog(provider, frm) = DialogResult.OK Then Theme.Queries = frm.Queries
        End Using
        Return value
    End Function
End Class

''' <summary>
''' TORTERIOTheme.UserDefinedFunctionsEdit: the script source is edited as long text; setting it
''' through UserDefinedFunctions recompiles it. Cancel leaves it as it was.
''' </summary>
Public Class TORTERIOThemeUserFunctionsEditor
    Inherits TORTERIODialogEditor

    Public Overrides Function EditValue(ByVal context As ITypeDescriptorContext, ByVal provider As IServiceProvider, ByVal value As Object) As Object
        Dim Theme As TORTERIOTheme = CType(context.Instance, TORTERIOTheme)
        Dim Source As Object = New TORTERIO.UIEditors.LongTextEditorClass().EditValue(context, provider, Theme.UserDefinedFunctions)
        If Not Object.Equals(Source, Theme.UserDefinedFunctions) Then Theme.UserDefinedFunctions = CStr(Source)
        Return value
    End Function
End Class

''' <summary>
''' TORTERIOCategory.ReletedFieldEditor: drops down CategoryFieldUIEditor, whose check boxes add
''' and remove the theme's fields in the category's ReleatedFields.
''' </summary>
Public Class TORTERIOCategoryFieldsUIEditor
    Inherits UITypeEditor

    Public Overrides Function GetEditStyle(ByVal context As ITypeDescriptorContext) As UITypeEditorEditStyle
        Return UITypeEditorEditStyle.DropDown
    End Function

    Public Overrides Function EditValue(ByVal context As ITypeDescriptorContext, ByVal provider As IServiceProvider, ByVal value As Object) As Object
        Dim Category As TORTERIOCategory = CType(context.Instance, TORTERIOCategory)
        Dim svc As IWindowsFormsEditorService = CType(provider.GetService(GetType(IWindowsFormsEditorService)), IWindowsFormsEditorService)
        Using ctl As New CategoryFieldUIEditor
            ctl.Theme = Category.Theme
            ctl.ReleatedFields = Category.ReleatedFields
            svc.DropDownControl(ctl)
        End Using
        Return value
    End Function
End Class
