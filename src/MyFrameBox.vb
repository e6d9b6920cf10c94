''' <summary>
''' A frame (group box) whose border is drawn in BorderColor.
''' </summary>
Public Class MyFrameBox
    Inherits GroupBox

    Public Property BorderColor As Color = Color.Black

    Protected Overrides Sub OnPaint(ByVal e As PaintEventArgs)
        Dim textSize As Size = TextRenderer.MeasureText(Me.Text, Me.Font)
        Dim textRect As New Rectangle(6, 0, textSize.Width, textSize.Height)
        Dim top As Integer = textSize.Height \ 2
        TextRenderer.DrawText(e.Graphics, Me.Text, Me.Font, textRect, Me.ForeColor)
        ' The border runs behind the caption, so the caption is cut out of it.
        e.Graphics.SetClip(textRect, Drawing2D.CombineMode.Exclude)
        Using p As New Pen(BorderColor)
            e.Graphics.DrawRectangle(p, 0, top, Me.Width - 1, Me.Height - top - 1)
        End Using
        e.Graphics.ResetClip()
    End Sub
End Class
