Imports System.Drawing.Drawing2D

Public Class OutlineLabel
    Inherits Label

    ''' <summary>
    ''' Paints a 2-pixel black outline by drawing the text in black at shifted positions, then draws
    ''' the text in ForeColor on top.
    ''' </summary>
    Protected Overrides Sub OnPaint(ByVal e As System.Windows.Forms.PaintEventArgs)
        ' The outline is always black, whatever the label's properties.
        Dim outlineColor As Color = Color.Black ' 外圍顏色
        Dim textColor As Color = Me.ForeColor
        Dim g As Graphics = e.Graphics

        ' 設置文字的顯示格式為居中
        Dim sFormat As New StringFormat()
        ' Centering both ways keeps every shifted copy the same text moved by exactly (i, j)
        ' pixels.
        sFormat.Alignment = StringAlignment.Center
        sFormat.LineAlignment = StringAlignment.Center
        Dim outlineBrush As New SolidBrush(outlineColor)

        ' 顯示四周的外圍
        For i As Integer = -2 To 2
            ' The 5-by-5 grid minus its centre gives 24 copies; for example, i = -2 and j = 2
            ' draws one 2 pixels left and 2 down.
            For j As Integer = -2 To 2
                ' The centre is skipped because the fill is drawn there last.
                If i <> 0 Or j <> 0 Then
                    g.DrawString(Me.Text, Me.Font, outlineBrush, _
                    New RectangleF(i, j, Me.Width, Me.Height), _
                    sFormat)
                End If
            Next
        Next

        ' 顯示文字
        Using foreBrush As New SolidBrush(textColor)
            ' This is drawn last so the fill covers the inner edges of the outline copies.
            g.DrawString(Me.Text, Me.Font, foreBrush, _
            New RectangleF(0, 0, Me.Width, Me.Height), _
            sFormat)
        End Using
        outlineBrush.Dispose()
        sFormat.Dispose()
    End Sub

End Class
