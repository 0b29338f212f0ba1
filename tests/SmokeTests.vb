Public Class SmokeTests
    <Fact> Public Sub MsgBoxIsAnswered()
        Dim r As MsgBoxResult
        Dim title As String = Nothing
        WithDialogs(Sub() r = MsgBox("x", MsgBoxStyle.YesNo), Sub(f)
                                                                 title = f.GetType().Name
                                                                 Accept(f)
                                                             End Sub)
        Assert.Equal(MsgBoxResult.Yes, r)
    End Sub
End Class
