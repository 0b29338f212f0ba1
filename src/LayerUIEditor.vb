Imports System.Windows.Forms
Imports TORTERIO.TORTERIO2DEngine.TORTERIOLayers

Public Class LayerUIEditor

    Private pLayer As TORTERIOLayer
    Public Event AlphaValueChanged()
    Public pAlphaValueChangedEventhandler As EventHandler
    Public Property Layer() As TORTERIOLayer
        Get
            Return pLayer
        End Get
        Set(ByVal value As TORTERIOLayer)
            pLayer = value
        End Set
    End Property

    Private Sub LayerUIEditor_Load(ByVal sender As Object, ByVal e As EventArgs) Handles MyBase.Load
        hsTrans.Minimum = 0
        hsTrans.Maximum = 255
        ' The slider shows transparency, the inverse of Alpha: Alpha 255 gives 0, Alpha 0 gives
        ' 255. Layer must be set before loading. At Alpha 255 the value stays 0 and ValueChanged
        ' does not fire, so the label is filled here.
        If hsTrans.Value = 255 - Layer.Alpha Then ApplyAlphaChanged()
        hsTrans.Value = 255 - Layer.Alpha
    End Sub

    Private Sub ApplyAlphaChanged()
        ' Rounded to a whole percent, e.g. slider 128 gives 50.2, shown as 50.
        Dim realValue As Integer = 100 / 255 * hsTrans.Value
        lblTrans.Text = "Transparenz (%): " & realValue & "%"
        Layer.Alpha = 255 - hsTrans.Value
        RaiseEvent AlphaValueChanged()
        If Not pAlphaValueChangedEventhandler Is Nothing Then
            ' The sender is the Layer.
            pAlphaValueChangedEventhandler.Invoke(Layer, New EventArgs)
        End If
    End Sub

    Private Sub hsTrans_ValueChanged(ByVal sender As Object, ByVal e As EventArgs) Handles hsTrans.ValueChanged
        ApplyAlphaChanged()
    End Sub

    Private Sub hsTrans_Scroll(ByVal sender As Object, ByVal e As ScrollEventArgs) Handles hsTrans.Scroll
        ApplyAlphaChanged()
    End Sub
End Class
