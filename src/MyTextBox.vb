''' <summary>
''' A text box for one number. The forms set myValue, myFormat and the limits, and show
''' Format(myValue, myFormat). When the box loses focus the typed text is taken as a number, held
''' within myMinValue to myMaxValue, stored in myValue and shown in myFormat, all before the form's
''' LostFocus handler reads myValue. Text that is not a number leaves myValue as it was when the box got the focus.
''' </summary>
Public Class MyTextBox
    Inherits TextBox

    Public Property myValue As Single
    Public Property myFormat As String
    Public Property myMinValue As Single
    Public Property myMaxValue As Single

    Protected Overrides Sub OnGotFocus(ByVal e As System.EventArgs)
        ' Forms that set only Text get the value shown as the value to keep.
        If IsNumeric(Me.Text) Then myValue = CSng(Me.Text)
        MyBase.OnGotFocus(e)
    End Sub

    Protected Overrides Sub OnLostFocus(ByVal e As System.EventArgs)
        Dim f As Single
        If IsNumeric(Me.Text) Then
            f = CSng(Me.Text)
            If f > myMaxValue Then f = myMaxValue
            If f < myMinValue Then f = myMinValue
            myValue = f
        End If
        Me.Text = Format(myValue, myFormat)
        ' Raises LostFocus to the form's handlers.
        MyBase.OnLostFocus(e)
    End Sub
End Class
