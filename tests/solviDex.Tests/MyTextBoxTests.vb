''' <summary>
''' MyTextBox's rule as a form's own LostFocus handler sees it: frmHeaterControl's desired pressure
''' box (0 to 1500, "F0") writes myValue to engineData.heaterPressureSetpoint.
''' </summary>
Public Class MyTextBoxTests

    ''' <summary>Types into the box and moves the focus on, as the user leaves it.</summary>
    Private Sub typeAndLeave(ByVal box As MyTextBox, ByVal nextControl As Control, ByVal s As String)
        box.Focus()
        Application.DoEvents()
        box.Text = s
        nextControl.Focus()
        Application.DoEvents()
    End Sub

    <Fact>
    Public Sub LeavingTheBoxTakesTheNumberHeldWithinItsLimits()
        frmGlobal.engineData.heaterEnable = 1
        frmGlobal.engineData.heaterEnableChannel = 0
        frmGlobal.engineData.heaterPressureSetpoint = 100
        Dim heater As New frmHeaterControl()
        heater.SetupWindow()
        Dim box = heater.Controls.OfType(Of MyTextBox)().Single()
        Dim combo = heater.Controls.OfType(Of MyComboBox)().Single()

        ' The form sets only the box's Text; text that is not a number keeps the value shown.
        typeAndLeave(box, combo, "abc")
        Assert.Equal(100S, frmGlobal.engineData.heaterPressureSetpoint)
        Assert.Equal("100", box.Text)

        typeAndLeave(box, combo, "750")
        Assert.Equal(750S, frmGlobal.engineData.heaterPressureSetpoint)

        typeAndLeave(box, combo, "99999")
        Assert.Equal(1500S, frmGlobal.engineData.heaterPressureSetpoint)
        Assert.Equal("1500", box.Text)
        heater.Close()
    End Sub

End Class
