''' <summary>
''' The tuning windows, each made and opened with setupWindow as the Tuning menu opens it, and used
''' through its own controls, with the stand-in controller (a fresh memory folder) behind them.
''' </summary>
Public Class TuningTests
    Inherits StandInControllerTest

    <Fact>
    Public Sub FinalPercentTypedInOutput1ReachesTheController()
        findController()
        Dim tune As Byte = frmGlobal.engineData.tuneIndex
        frmGlobal.engineData.stage(0, tune).enable = 1
        frmGlobal.engineData.stage(4, tune).enable = 0
        Dim output1 As New frmStage(0)
        output1.setupWindow()
        Dim boxes = output1.rampFrame.Controls.OfType(Of MyTextBox)().ToList()
        Dim finalPercent = boxes.Single(Function(b) CInt(b.Tag) = 1)

        finalPercent.Focus()
        Application.DoEvents()
        finalPercent.Text = "80"
        boxes.Single(Function(b) CInt(b.Tag) = 0).Focus()
        Application.DoEvents()

        Assert.Equal(800S, frmGlobal.engineData.stage(0, tune).percentEnd)
        Assert.Equal(800S, frmGlobal.engineData.stage(0, tune).percentArray(10))
        frmGlobal.engineData.stage(0, tune).percentEnd = 0
        frmCom.manageTune(1, tune)
        Assert.Equal(comStatus.ok, frmCom.readStage(0, tune))
        Assert.Equal(800S, frmGlobal.engineData.stage(0, tune).percentEnd)
        output1.Close()
    End Sub

    ''' <summary>"Chan C &lt; 2.5V" is the last entry of inputChannelArray, and a valid channel.</summary>
    <Fact>
    Public Sub HeaterShowsTheLastInputChannelWithoutDataError()
        frmGlobal.engineData.heaterEnable = 1
        frmGlobal.engineData.heaterEnableChannel = CByte(UBound(frmGlobal.inputChannelArray))
        Dim heater As New frmHeaterControl()
        heater.SetupWindow()

        Assert.Equal("Chan C < 2.5V", heater.Controls.OfType(Of MyComboBox)().Single().SelectedItem)
        Assert.DoesNotContain("Heater Control: Data Error!", messages)
        heater.Close()
    End Sub

    ''' <summary>
    ''' Find Controller reads every tune and selects tune 1 on the controller: after Tune #3 was
    ''' chosen, the program's tune and its lit button follow the controller back to tune 1.
    ''' </summary>
    <Fact>
    Public Sub FindControllerAfterTune3LeavesTune1Selected()
        Dim main As frmMain = solviDex.My.MyProject.Forms.frmMain
        findController()
        main.menuTune3Button.PerformClick()
        Assert.Equal(New Byte() {2}, File.ReadAllBytes(Path.Combine(memory, "tune.bin")))

        main.FindEcu(False, False)
        ' The status bar's poll lights the program's tune.
        waitFor(Function() main.menuTune1Button.BackColor = Color.LimeGreen)
        main.myTimer.Enabled = False

        Assert.Equal(New Byte() {0}, File.ReadAllBytes(Path.Combine(memory, "tune.bin")))
        Assert.Equal(CByte(0), frmGlobal.engineData.tuneIndex)
        Assert.Equal(Color.LimeGreen, main.menuTune1Button.BackColor)
        Assert.Equal(SystemColors.Control, main.menuTune3Button.BackColor)
    End Sub

End Class
