''' <summary>
''' The Controller menu's diagnostics windows and the Tuning menu's water/meth and wheelie windows,
''' each opened by clicking its item in the main window's menu, with the stand-in controller (a
''' fresh memory folder) behind them.
''' </summary>
Public Class ControllerWindowTests
    Inherits StandInControllerTest

    Private main As frmMain = solviDex.My.MyProject.Forms.frmMain

    Public Overrides Sub Dispose()
        main.closeAllWindows()
        main.myTimer.Enabled = False
        main.Hide()
        MyBase.Dispose()
    End Sub

    ''' <summary>Clicks the item of the main window's menu (0 File, 1 Controller, 2 Tuning) that has the text.</summary>
    Private Sub clickMenu(ByVal menu As Integer, ByVal text As String)
        Dim menus As MenuStrip = main.Controls.OfType(Of MenuStrip)().Single()
        CType(menus.Items(menu), ToolStripMenuItem).DropDownItems.Cast(Of ToolStripItem)().Single(Function(i) i.Text = text).PerformClick()
    End Sub

    ''' <summary>
    ''' Output #3's button held down (the window system's left-button-down message) sends its state,
    ''' bit 4, in the diagnostic frame; let go, it sends 0. The buttons work above 2000 rpm, which
    ''' the poll timer reads while the window is up.
    ''' </summary>
    <Fact>
    Public Sub HeldOutputButtonSendsItsStateUntilReleased()
        ' Sensor frame: 3000 rpm in bytes 2-3, high byte first.
        writeFrame("sensors.bin", 2, &HB, 3, &HB8)
        main.Show()
        ' Finding the controller starts the poll timer.
        frmCom.findTheEcu(False)
        Dim diagnostic As String = Path.Combine(memory, "diagnostic.bin")
        Dim held As Byte() = Nothing
        Dim released As Byte() = Nothing
        ' The left button's down (0x201) and up (0x202) messages at (5, 5), given to the button as
        ' the window system gives them.
        Dim mouse As Action(Of Control, Integer) = Sub(button, msg) button.WindowTarget.OnMessage(Message.Create(button.Handle, msg, New IntPtr(If(msg = &H201, 1, 0)), New IntPtr(5 << 16 Or 5)))
        Dim clock As Diagnostics.Stopwatch = Diagnostics.Stopwatch.StartNew()
        ' The window is modal: it is used from a timer's ticks while it is up, then closed.
        Dim user As New Timer With {.Interval = 50}
        AddHandler user.Tick, Sub()
                                  Dim window As frmDiagnostics = Application.OpenForms.OfType(Of frmDiagnostics)().SingleOrDefault()
                                  If window Is Nothing OrElse Not window.Visible Then Return
                                  If window.Button2.Enabled Then
                                      mouse(window.Button2, &H201)
                                      held = File.ReadAllBytes(diagnostic)
                                      mouse(window.Button2, &H202)
                                      released = File.ReadAllBytes(diagnostic)
                                  ElseIf clock.ElapsedMilliseconds < 3000 Then
                                      Return
                                  End If
                                  user.Dispose()
                                  window.ButtonStop.PerformClick()
                              End Sub
        user.Start()
        clickMenu(1, "Output Diagnostics")

        Assert.Equal(New Byte() {&H50, &H45, 1, 4, &H45, &H50}, held)
        Assert.Equal(New Byte() {&H50, &H45, 1, 0, &H45, &H50}, released)
    End Sub

    ''' <summary>
    ''' The grid shows the second real-time frame, read by the poll timer while the window is up:
    ''' output 1's current, interrupt and limit rows, and output 4's rows at its own offsets.
    ''' </summary>
    <Fact>
    Public Sub AdvancedDiagnosticsShowsTheSecondRealTimeFrame()
        ' Output k's current bits at 2 + 2k, current at 10 + 2k, interrupt bits at 18 + 2k,
        ' interrupt current at 26 + 2k, limit at 34 + 2k (high byte first), interrupt count at 42 + k.
        writeFrame("realtime2.bin", 2, 1, 3, &H23, 10, 0, 11, 250, 18, 2, 19, 0, 26, &HFF, 27, &HFB, 34, 1, 35, &H90, 42, 7,
                   16, 0, 17, 99, 45, 9)
        main.Show()
        frmCom.findTheEcu(False)
        clickMenu(1, "Advanced Diagnostics")
        Dim grid As DataGridView = solviDex.My.MyProject.Forms.frmAdvancedDiagnostics.dataGrid
        Dim shown As Func(Of Integer, Integer, String) = Function(column, row) CStr(grid.Item(column, row).FormattedValue)
        waitFor(Function() shown(1, 2) = "250")

        ' Output 1: current and bits, interrupt current (signed), bits and count, limit.
        Assert.Equal({"250", "291", "-5", "512", "7", "400"}, {shown(1, 2), shown(2, 2), shown(1, 3), shown(2, 3), shown(3, 3), shown(1, 4)})
        ' Output 4: current and interrupt count.
        Assert.Equal({"99", "9"}, {shown(1, 17), shown(3, 18)})

        ' The poll's read of this frame timed out: offline, then the grid is updated, and it dashes
        ' the values it showed.
        main.myTimer.Enabled = False
        frmGlobal.ecuOnline = False
        solviDex.My.MyProject.Forms.frmAdvancedDiagnostics.updateForm()
        Assert.Equal({"--", "--"}, {shown(1, 2), shown(3, 2)})
    End Sub

    ''' <summary>
    ''' With water/meth on Output 4, its window's Final Percent, typed after the window is enabled,
    ''' goes to the controller's water/meth frame: enable in byte 2, final percent in tenths in
    ''' bytes 5-6 and as the curve's last point in bytes 36-37, high byte first.
    ''' </summary>
    <Fact>
    Public Sub FinalPercentTypedInWaterMethControlReachesTheController()
        Dim before As waterMethType = frmGlobal.engineData.waterMethControl
        before.percentArray = before.percentArray.ToArray()
        Dim stage4Type As Byte = frmGlobal.engineData.stage4Type
        main.Show()
        findController()
        ' Output 4 set to run water/meth, as Input Config sets it: the menu shows the window.
        frmGlobal.engineData.stage4Type = 1
        main.setupMenus()
        clickMenu(2, "Water/Meth Control")
        Dim window As frmWaterMethControl = solviDex.My.MyProject.Forms.frmWaterMethControl
        ' Its checkbox turns the control on and its boxes with it.
        window.stageEnable.Checked = True
        typeIntoRampBox(window.rampFrame, 1, "80", 0)

        Dim sent() As Byte = File.ReadAllBytes(Path.Combine(memory, "watermeth.bin"))
        ' The program's settings put back as they were.
        frmGlobal.engineData.waterMethControl = before
        frmGlobal.engineData.stage4Type = stage4Type
        main.setupMenus()

        Assert.Equal(New Byte() {1, 3, &H20, 3, &H20}, {sent(2), sent(5), sent(6), sent(36), sent(37)})
    End Sub

    ''' <summary>
    ''' The wheelie window's Start Percent, typed after the window is enabled, goes to the
    ''' controller's wheelie frame: enable in byte 2, start percent in tenths in bytes 3-4 and as the
    ''' curve's first point in bytes 16-17, high byte first.
    ''' </summary>
    <Fact>
    Public Sub StartPercentTypedInWheelieControlReachesTheController()
        Dim before As wheelieType = frmGlobal.engineData.wheelieControl
        before.percentArray = before.percentArray.ToArray()
        main.Show()
        findController()
        clickMenu(2, "Wheelie Control")
        Dim window As frmWheelieControl = solviDex.My.MyProject.Forms.frmWheelieControl
        window.stageEnable.Checked = True
        typeIntoRampBox(window.rampFrame, 0, "25", 1)

        Dim sent() As Byte = File.ReadAllBytes(Path.Combine(memory, "wheelie.bin"))
        ' The program's settings put back as they were.
        frmGlobal.engineData.wheelieControl = before

        Assert.Equal(New Byte() {1, 0, 250, 0, 250}, {sent(2), sent(3), sent(4), sent(16), sent(17)})
    End Sub

End Class
