' Stand-in for the host program's DWF viewer layer document, which the host passes (late bound) to
' LayerSettingsManager.InitLayerSettings: the DWF's layers with their visibility.

Namespace TORTERIO.HostStandIns

    ''' <summary>
    ''' Layers are ListViewItems with Name and Text the layer name and Checked its visibility. The
    ''' same list can be given to LayerSettingsManager.CreateXrefSettings (it reads each item's Name).
    ''' </summary>
    Public Class DWFLayerDocument
        Private ReadOnly m_Layers As New List(Of ListViewItem)

        ''' <summary>The layers, all visible at the start.</summary>
        Public Sub New(ByVal ParamArray layerNames() As String)
            For Each n As String In layerNames
                m_Layers.Add(New ListViewItem(n) With {.Name = n, .Checked = True})
            Next
        End Sub

        Public ReadOnly Property DWFLayerListCollection As List(Of ListViewItem)
            Get
                Return m_Layers
            End Get
        End Property

        Public Sub SetLayerVisible(ByVal name As String, ByVal visible As Boolean)
            For Each item As ListViewItem In m_Layers
                If item.Name = name Then item.Checked = visible
            Next
        End Sub
    End Class

End Namespace
