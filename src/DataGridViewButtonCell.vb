' Declares an empty column class and a cell derived from DataGridViewCell. The cell's constructor
' and Paint override pass straight through to the base class, so the cell draws just as the base
' cell does.
Imports System
Imports System.Windows.Forms
Imports System.Drawing


Public Class DataGridViewButtonColumn

End Class


Public Class DataGridViewButtonCell
    Inherits DataGridViewCell

    Public Sub New()
        MyBase.New()
    End Sub

    Protected Overrides Sub Paint(ByVal graphics As System.Drawing.Graphics, ByVal clipBounds As System.Drawing.Rectangle, ByVal cellBounds As System.Drawing.Rectangle, ByVal rowIndex As Integer, ByVal cellState As System.Windows.Forms.DataGridViewElementStates, ByVal value As Object, ByVal formattedValue As Object, ByVal errorText As String, ByVal cellStyle As System.Windows.Forms.DataGridViewCellStyle, ByVal advancedBorderStyle As System.Windows.Forms.DataGridViewAdvancedBorderStyle, ByVal paintParts As System.Windows.Forms.DataGridViewPaintParts)
        MyBase.Paint(graphics, clipBounds, cellBounds, rowIndex, cellState, value, formattedValue, errorText, cellStyle, advancedBorderStyle, paintParts)

    End Sub

End Class
