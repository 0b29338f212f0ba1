Imports System.Linq

''' <summary>Answers the modal dialogs (forms, MsgBox) that the library opens while a test runs.</summary>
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
End Module
