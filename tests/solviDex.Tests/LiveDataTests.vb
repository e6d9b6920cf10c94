''' <summary>
''' Live data: frames in the stand-in controller's memory are polled by frmMain's 500 ms timer
''' (frmCom.readRealTime, then readRealTimeSensors) into frmGlobal.realTimeData and shown in the
''' main window's status bar.
''' </summary>
Public Class LiveDataTests
    Inherits StandInControllerTest

    Public Overrides Sub Dispose()
        solviDex.My.MyProject.Forms.frmMain.myTimer.Enabled = False
        solviDex.My.MyProject.Forms.frmMain.Hide()
        MyBase.Dispose()
    End Sub

    <Fact>
    Public Sub PolledFramesShowInTheStatusBar()
        Dim main As frmMain = solviDex.My.MyProject.Forms.frmMain
        ' Real-time frame: data acquisition state 3 (running) in byte 40.
        writeFrame("realtime.bin", 40, 3)
        ' Sensor frame: battery 1264 hundredths of a volt in bytes 44-45, board temperature
        ' 300 tenths of a degree Celsius in bytes 46-47, both high byte first.
        writeFrame("sensors.bin", 44, &H4, 45, &HF0, 46, &H1, 47, &H2C)

        ' Finding the controller starts the poll timer.
        frmCom.findTheEcu(False)
        Assert.True(main.myTimer.Enabled)
        Dim status As StatusStrip = main.Controls.OfType(Of StatusStrip)().Single()
        Dim shown As Func(Of String) = Function() String.Join("|", status.Items.Cast(Of ToolStripItem)().Select(Function(s) s.Text))
        waitFor(Function() shown().Contains("Battery Voltage 12.6"))

        Assert.Equal(12.64F, frmGlobal.realTimeData.batteryVoltage.cal, 3)
        Assert.Equal(CByte(3), frmGlobal.realTimeData.dataAcqEvent)
        Assert.Contains("Battery Voltage 12.6", shown())
        Assert.Contains("MAX5 Temperature 86", shown())
        Assert.Contains("Data Acquisition: Running", shown())
        Assert.True(frmGlobal.ecuOnline)
    End Sub

    ''' <summary>
    ''' Display > Data Window after Find Controller, with the controller set to MAP in kPa and speed
    ''' in KPH: the seeded sensor values show in the controller's units, without Input Config opened.
    ''' </summary>
    <Fact>
    Public Sub DataWindowShowsSensorValuesInTheControllersUnits()
        Dim main As frmMain = solviDex.My.MyProject.Forms.frmMain
        ' Config frame: speed on (byte 4) in KPH (5), MAP on (7) in kPa (9).
        Dim config(89) As Byte
        config(0) = &H50
        config(1) = &H45
        config(4) = 1
        config(5) = CByte(frmGlobal.DISPLAY_KPH)
        config(7) = 1
        config(9) = CByte(frmGlobal.PRESSURE_UNITS_KPA)
        config(88) = &H45
        config(89) = &H50
        File.WriteAllBytes(Path.Combine(memory, "config.bin"), config)
        ' Sensor frame: speed 655 tenths in bytes 15-16.
        writeFrame("sensors.bin", 15, 2, 16, 143)

        ' The data window is a child of the main window, shown as at the program's start.
        main.Show()
        main.FindEcu(False, False)
        menuItem(main, 3, 0).PerformClick()
        Dim data As frmData = solviDex.My.MyProject.Forms.frmData
        Dim cells As Func(Of String()) = Function() data.Controls.OfType(Of DataGridView)().Single().Rows.Cast(Of DataGridViewRow)() _
            .SelectMany(Function(r) r.Cells.Cast(Of DataGridViewCell)().Select(Function(c) CStr(c.Value))).ToArray()
        waitFor(Function() cells().Contains("65.5 KPH"))

        Assert.Contains("65.5 KPH", cells())
        Assert.Contains(cells(), Function(c) c IsNot Nothing AndAlso c.EndsWith(" kPa"))
        data.Close()
    End Sub

    ''' <summary>
    ''' With all five outputs, the three inputs, every sensor and wheelie control on, the Data
    ''' Window holds their 26 items in nine name and value column pairs.
    ''' </summary>
    <Fact>
    Public Sub DataWindowHoldsEveryItemWithEverythingOn()
        Dim main As frmMain = solviDex.My.MyProject.Forms.frmMain
        Dim before As engineDataType = frmGlobal.engineData
        Dim stages(,) As stageType = CType(before.stage.Clone(), stageType(,))
        Dim users() As userType = before.user.ToArray()
        main.Show()
        With frmGlobal.engineData
            For i As Integer = 0 To 4
                .stage(i, .tuneIndex).enable = 1
            Next
            For i As Integer = 0 To 2
                .user(i).enable = 1
            Next
            .tpsEnable = 1
            .rpmEnable = 1
            .mapEnable = 1
            .pressureEnable = 1
            .lambdaEnable = 1
            .speedEnable = 1
            .wheelieControl.enable = 1
        End With

        menuItem(main, 3, 0).PerformClick()
        Dim grid As DataGridView = solviDex.My.MyProject.Forms.frmData.Controls.OfType(Of DataGridView)().Single()
        Dim columns As Integer = grid.ColumnCount
        ' The 26th item, Input C, is the second of the ninth pair.
        Dim lastValue As String = CStr(grid(17, 1).Value)
        solviDex.My.MyProject.Forms.frmData.Close()
        ' The program's settings put back as they were.
        frmGlobal.engineData = before
        frmGlobal.engineData.stage = stages
        frmGlobal.engineData.user = users

        Assert.Equal(18, columns)
        Assert.NotEmpty(lastValue)
    End Sub

End Class
