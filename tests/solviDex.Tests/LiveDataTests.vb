''' <summary>
''' Live data: frames in the stand-in controller's memory are polled by frmMain's 500 ms timer
''' (frmCom.readRealTime, then readRealTimeSensors) into frmGlobal.realTimeData and shown in the
''' main window's status bar.
''' </summary>
Public Class LiveDataTests
    Inherits StandInControllerTest

    Public Overrides Sub Dispose()
        solviDex.My.MyProject.Forms.frmMain.myTimer.Enabled = False
        MyBase.Dispose()
    End Sub

    ''' <summary>A 64-byte frame, sync bytes at both ends, with the given bytes set.</summary>
    Private Sub writeFrame(ByVal name As String, ByVal ParamArray offsetAndValue() As Integer)
        Dim frame(63) As Byte
        frame(0) = &H50
        frame(1) = &H45
        frame(62) = &H45
        frame(63) = &H50
        For i As Integer = 0 To UBound(offsetAndValue) Step 2
            frame(offsetAndValue(i)) = CByte(offsetAndValue(i + 1))
        Next
        File.WriteAllBytes(Path.Combine(memory, name), frame)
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
        Dim clock As Diagnostics.Stopwatch = Diagnostics.Stopwatch.StartNew()
        Do While Not shown().Contains("Battery Voltage 12.6") And clock.ElapsedMilliseconds < 3000
            Application.DoEvents()
            Threading.Thread.Sleep(10)
        Loop

        Assert.Equal(12.64F, frmGlobal.realTimeData.batteryVoltage.cal, 3)
        Assert.Equal(CByte(3), frmGlobal.realTimeData.dataAcqEvent)
        Assert.Contains("Battery Voltage 12.6", shown())
        Assert.Contains("MAX5 Temperature 86", shown())
        Assert.Contains("Data Acquisition: Running", shown())
        Assert.True(frmGlobal.ecuOnline)
    End Sub

End Class
