''' <summary>
''' A drop-down list whose items' text is drawn with MyFormatFlag; the forms set HorizontalCenter
''' to centre it.
''' </summary>
Public Class MyComboBox
    Inherits ComboBox

    Public Property MyFormatFlag As TextFormatFlags

    Public Sub New()
        ' Owner drawn list, so the closed box shows the item drawn by OnDrawItem too.
        Me.DrawMode = Windows.Forms.DrawMode.OwnerDrawFixed
        Me.DropDownStyle = ComboBoxStyle.DropDownList
    End Sub

    Protected Overrides Sub OnDrawItem(ByVal e As DrawItemEventArgs)
        e.DrawBackground()
        If e.Index >= 0 Then
            TextRenderer.DrawText(e.Graphics, Me.GetItemText(Me.Items(e.Index)), e.Font, e.Bounds, e.ForeColor, MyFormatFlag)
        End If
        e.DrawFocusRectangle()
        MyBase.OnDrawItem(e)
    End Sub
End Class
