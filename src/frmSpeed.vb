Public Class frmSpeed
    ''' <summary>
    ''' realTimeData.speedCounter when the learn started. frmMain's poll refreshes speedCounter
    ''' through readRealTimeSensors while the controller is online, also while this dialog is up.
    ''' </summary>
    Dim startCounter As UInteger
    Dim pulseCount As UInteger

    ''' <summary>
    ''' frmConfig shows the same instance each time, so the learn starts over whenever it opens.
    ''' </summary>
    Private Sub frmSpeed_VisibleChanged(ByVal sender As Object, ByVal e As System.EventArgs) Handles MyBase.VisibleChanged
        If Me.Visible Then
            ' Speed units 0 counts pulses per mile; any other value counts per kilometer.
            If frmGlobal.engineData.speedUnits = frmGlobal.DISPLAY_MPH Then
                infoLabel.Text = "Drive exactly one mile, then press OK to store the pulses counted."
            Else
                infoLabel.Text = "Drive exactly one kilometer, then press OK to store the pulses counted."
            End If
            startCounter = frmGlobal.realTimeData.speedCounter
            Call updateCount()
            Timer1.Enabled = True
        Else
            Timer1.Enabled = False
        End If
    End Sub

    Private Sub Timer1_Tick(ByVal sender As Object, ByVal e As System.EventArgs) Handles Timer1.Tick
        Call updateCount()
    End Sub

    Private Sub updateCount()
        If frmGlobal.ecuOnline Then
            ' A counter below the start means the controller restarted it, so the learn restarts.
            If frmGlobal.realTimeData.speedCounter < startCounter Then
                startCounter = frmGlobal.realTimeData.speedCounter
            End If
            pulseCount = frmGlobal.realTimeData.speedCounter - startCounter
            countLabel.Text = "Pulses counted: " & pulseCount
        Else
            countLabel.Text = "Controller Offline! Nothing can be learned."
        End If
        okButton.Enabled = frmGlobal.ecuOnline
    End Sub

    Private Sub okButton_Click(ByVal sender As Object, ByVal e As System.EventArgs) Handles okButton.Click
        Call updateCount()
        If frmGlobal.ecuOnline Then
            frmGlobal.engineData.speedPulsesPerMileLong = pulseCount
            Call frmCom.writeConfig()
        End If
        Me.Close()
    End Sub

    Private Sub myCancelButton_Click(ByVal sender As Object, ByVal e As System.EventArgs) Handles myCancelButton.Click
        Me.Close()
    End Sub
End Class
