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
        typeIntoRampBox(output1.rampFrame, 1, "80", 0)

        Assert.Equal(800S, frmGlobal.engineData.stage(0, tune).percentEnd)
        Assert.Equal(800S, frmGlobal.engineData.stage(0, tune).percentArray(10))
        frmGlobal.engineData.stage(0, tune).percentEnd = 0
        frmCom.manageTune(1, tune)
        Assert.Equal(comStatus.ok, frmCom.readStage(0, tune))
        Assert.Equal(800S, frmGlobal.engineData.stage(0, tune).percentEnd)
        output1.Close()
    End Sub

    ''' <summary>Undo after Reset to Straight Line brings back the curve as it was before the reset.</summary>
    <Fact>
    Public Sub UndoAfterResetRestoresTheEditedCurve()
        findController()
        Dim tune As Byte = frmGlobal.engineData.tuneIndex
        Dim before As stageType = frmGlobal.engineData.stage(0, tune)
        before.percentArray = before.percentArray.ToArray()
        frmGlobal.engineData.stage(0, tune).enable = 1
        Dim output1 As New frmStage(0)
        output1.setupWindow()
        typeIntoRampBox(output1.rampFrame, 1, "80", 0)
        Dim edited() As Short = frmGlobal.engineData.stage(0, tune).percentArray.ToArray()

        output1.ResetButton.PerformClick()
        Dim straight() As Short = frmGlobal.engineData.stage(0, tune).percentArray.ToArray()
        output1.undoButton.PerformClick()
        Dim undone() As Short = frmGlobal.engineData.stage(0, tune).percentArray.ToArray()
        output1.Close()
        ' The program's settings put back as they were.
        frmGlobal.engineData.stage(0, tune) = before

        Assert.NotEqual(edited, straight)
        Assert.Equal(edited, undone)
    End Sub

    ''' <summary>
    ''' Input Config: a value typed in Input B's box goes to Input B when focus leaves the box after
    ''' another tab (Setup) was selected.
    ''' </summary>
    <Fact>
    Public Sub InputValueTypedBeforeChangingTabGoesToItsInput()
        findController()
        Dim before() As userType = frmGlobal.engineData.user.ToArray()
        frmGlobal.engineData.user(1).enable = 1
        Dim config As New frmConfig()
        config.setupWindow()
        Dim tabs As TabControl = config.Controls.OfType(Of TabControl)().Single()
        tabs.SelectedIndex = 8
        Dim value1 As MyTextBox = tabs.TabPages(8).Controls(0).Controls.OfType(Of MyTextBox)().Single(Function(b) CInt(b.Tag) = 2)
        value1.Focus()
        Application.DoEvents()
        value1.Text = "42"

        tabs.SelectedIndex = 0
        tabs.Focus()
        Application.DoEvents()
        Dim valueA As Single = frmGlobal.engineData.user(1).valueA
        config.Close()
        ' The program's settings put back as they were.
        frmGlobal.engineData.user = before

        Assert.Equal(42.0F, valueA)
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
