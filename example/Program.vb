Module Program
    Sub Main(args As String())
        Application.EnableVisualStyles()
        Application.Run(New Form With {.Text = "TORTERIO.XMLStructure example"})
    End Sub
End Module
