Imports System.ComponentModel
Imports System.ComponentModel.Design
Imports System.Drawing.Design
Imports System.Reflection
Imports System.Windows.Forms.Design

''' <summary>Answers the modal dialogs (forms, MsgBox) that the library opens while a test runs, and drives a PropertyGrid as a user does.</summary>
Public Module UiDriver
    ''' <summary>
    ''' Runs action; each modal form that opens meanwhile is handed once to handler, which must close it. Forms open before
    ''' are left alone, so a handler may call WithDialogs again for the dialogs its own clicks open.
    ''' </summary>
    Public Sub WithDialogs(action As Action, handler As Action(Of Form))
        Dim seen As New HashSet(Of Form)(Application.OpenForms.Cast(Of Form))
        Dim t As New Timer With {.Interval = 100}
        AddHandler t.Tick, Sub()
                               For Each f As Form In Application.OpenForms.Cast(Of Form).ToList()
                                   If f.Modal AndAlso f.Visible AndAlso seen.Add(f) Then handler(f)
                               Next
                           End Sub
        t.Start()
        Try
            action()
        Finally
            t.Stop()
            t.Dispose()
        End Try
    End Sub

    ''' <summary>The first control named name on the form, of type T.</summary>
    Public Function Find(Of T As Control)(f As Control, name As String) As T
        Return DirectCast(f.Controls.Find(name, True).First(), T)
    End Function

    ''' <summary>Closes a MsgBox or any other dialog with its accept (OK/Yes) button.</summary>
    Public Sub Accept(f As Form)
        If f.AcceptButton IsNot Nothing Then f.AcceptButton.PerformClick() Else f.DialogResult = DialogResult.OK
    End Sub

    ''' <summary>A handler that notes each dialog's text (a MsgBox's title) in texts and accepts it.</summary>
    Public Function Noted(texts As List(Of String)) As Action(Of Form)
        Return Sub(f)
                   texts.Add(f.Text)
                   Accept(f)
               End Sub
    End Function

    ''' <summary>Raises a control's event that only user input triggers, through its protected On... method.</summary>
    Public Sub Raise(c As Control, method As String, e As EventArgs)
        c.GetType().GetMethod(method, BindingFlags.NonPublic Or BindingFlags.Instance).Invoke(c, {e})
    End Sub

    ''' <summary>Pumps messages until done says so, for 30 seconds at most.</summary>
    Public Sub Pump(done As Func(Of Boolean))
        Dim sw = Diagnostics.Stopwatch.StartNew()
        Do Until done() OrElse sw.ElapsedMilliseconds > 30000
            Application.DoEvents()
            Threading.Thread.Sleep(10)
        Loop
    End Sub

    ''' <summary>Every control inside c, at any depth.</summary>
    Public Function All(c As Control) As IEnumerable(Of Control)
        Return c.Controls.Cast(Of Control).SelectMany(Function(x) {x}.Concat(All(x)))
    End Function

    ''' <summary>
    ''' Shows obj in a PropertyGrid on a form of its own while body runs. The grid lists alphabetically: Mono's
    ''' categorized view drops a property whose name equals its category (XMLProject's "Datenquellen").
    ''' </summary>
    Public Sub InGrid(obj As Object, body As Action(Of PropertyGrid))
        Using host As New Form, grid As New PropertyGrid With {.Dock = DockStyle.Fill, .PropertySort = PropertySort.Alphabetical}
            host.Controls.Add(grid)
            host.Show()
            Application.DoEvents()
            grid.SelectedObject = obj
            body(grid)
        End Using
    End Sub

    ''' <summary>The property rows of the grid, below its category rows (their own sub-rows left unread).</summary>
    Public Function GridRows(grid As PropertyGrid) As IEnumerable(Of GridItem)
        Dim root As GridItem = grid.SelectedGridItem
        Do While root.Parent IsNot Nothing
            root = root.Parent
        Loop
        Return root.GridItems.Cast(Of GridItem).SelectMany(Function(c) If(c.GridItemType = GridItemType.Category, c.GridItems.Cast(Of GridItem), {c}))
    End Function

    ''' <summary>The one property row of the grid labelled label.</summary>
    Public Function GridRow(grid As PropertyGrid, label As String) As GridItem
        Return GridRows(grid).Single(Function(g) g.Label = label)
    End Function

    ''' <summary>Shows obj in a PropertyGrid of its own (InGrid) and opens the editor of its row labelled label there.</summary>
    Public Sub Edit(obj As Object, label As String, handler As Action(Of Form))
        InGrid(obj, Sub(g) Edit(g, label, handler))
    End Sub

    ''' <summary>
    ''' Opens the editor of the row labelled label as the grid does (Mono's GridEntry.EditValue) and stores its answer: the row
    ''' is the context, the provider holds the grid's view as IWindowsFormsEditorService. The modal dialogs opened meanwhile
    ''' go to handler; so does a drop-down's form, which is closed after. The drop-down runs its own message loop, where
    ''' Mono runs no timers, so its turn is posted before it opens.
    ''' </summary>
    Public Sub Edit(grid As PropertyGrid, label As String, handler As Action(Of Form))
        Dim item As GridItem = GridRow(grid, label)
        grid.SelectedGridItem = item
        Dim svc = All(grid).OfType(Of IWindowsFormsEditorService).First()
        Dim services As New ServiceContainer
        services.AddService(GetType(IWindowsFormsEditorService), svc)
        Dim context = CType(item, ITypeDescriptorContext)
        Dim ed = CType(item.PropertyDescriptor.GetEditor(GetType(UITypeEditor)), UITypeEditor)
        If ed.GetEditStyle(context) = UITypeEditorEditStyle.DropDown Then
            grid.BeginInvoke(Sub()
                                 handler(Application.OpenForms.Cast(Of Form).Last(Function(f) f.Visible))
                                 svc.CloseDropDown()
                             End Sub)
        End If
        WithDialogs(Sub() item.PropertyDescriptor.SetValue(grid.SelectedObject, ed.EditValue(context, services, item.Value)), handler)
    End Sub
End Module
