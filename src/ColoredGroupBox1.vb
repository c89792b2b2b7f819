''' <summary>
''' A group box whose frame is drawn in BorderColor and its caption in ForeColor.
''' </summary>
Public Class ColoredGroupBox1
    Inherits GroupBox

    ''' <summary>
    ''' Widens the gap behind the caption.
    ''' </summary>
    Public Property AddWidth As Integer = 0
    ''' <summary>
    ''' Lowers the frame's top line.
    ''' </summary>
    Public Property AdjustHeight As Integer = 0
    Public Property BorderColor As Color = Color.Black

    Protected Overrides Sub OnPaint(ByVal e As PaintEventArgs)
        Dim szText As Size = TextRenderer.MeasureText(Me.Text, Me.Font)
        e.Graphics.Clear(Me.BackColor)
        Using objPen As New Pen(BorderColor)
            e.Graphics.DrawRectangle(objPen, 0, AdjustHeight, Me.Width - 1, Me.Height - AdjustHeight - 1)
        End Using
        Using objBrush As New SolidBrush(Me.BackColor)
            e.Graphics.FillRectangle(objBrush, 6, 0, szText.Width + AddWidth, szText.Height)
        End Using
        TextRenderer.DrawText(e.Graphics, Me.Text, Me.Font, New Point(6 + AddWidth \ 2, 0), Me.ForeColor)
    End Sub

End Class
