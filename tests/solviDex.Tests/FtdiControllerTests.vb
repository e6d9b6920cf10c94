''' <summary>
''' frmCom talking through the FTD2XX_NET stand-in to the stand-in controller, whose memory is a
''' fresh folder for each test.
''' </summary>
Public Class FtdiControllerTests
    Inherits StandInControllerTest

    <Fact>
    Public Sub HelloFindsTheControllerOnline()
        findController()
        Assert.True(frmGlobal.ecuFoundFlag)
        Assert.True(frmGlobal.ecuOnline)
        Assert.False(frmGlobal.ecuInBootModeFlag)
    End Sub

    <Fact>
    Public Sub StageWrittenToATuneReadsBack()
        findController()
        ' Both values are nonzero, so zeroing them before readStage proves that the read-back
        ' values came from the controller's stage2-tune1.bin file rather than from memory left
        ' unchanged.
        frmGlobal.engineData.stage(2, 1).percentStart = -300
        frmGlobal.engineData.stage(2, 1).rampArray(3) = 1234
        frmCom.manageTune(1, 1)
        Assert.True(frmCom.writeStage(2, 1))
        Assert.True(File.Exists(Path.Combine(memory, "stage2-tune1.bin")))

        frmGlobal.engineData.stage(2, 1).percentStart = 0
        frmGlobal.engineData.stage(2, 1).rampArray(3) = 0
        Assert.Equal(comStatus.ok, frmCom.readStage(2, 1))
        Assert.Equal(-300S, frmGlobal.engineData.stage(2, 1).percentStart)
        Assert.Equal(1234S, frmGlobal.engineData.stage(2, 1).rampArray(3))
    End Sub

    <Fact>
    Public Sub NoAnswerTimesOutAndGoesOffline()
        findController()
        ' With the device closed no answer can arrive, so readConfig returns timeout, the program
        ' marks itself offline and raises the lost-communication message.
        frmCom.ftDevice.Close()
        Assert.Equal(comStatus.timeout, frmCom.readConfig())
        Assert.False(frmGlobal.ecuOnline)
        Assert.Contains("Communication Lost!", messages)
    End Sub

    <Fact>
    Public Sub WrongSyncIsReported()
        findController()
        ' The frame is 90 bytes like a real config frame, but only byte 0 holds a sync value.
        ' Bytes 1, 88 and 89 stay zero, so the sync check fails while the controller stays online.
        Dim frame(89) As Byte
        frame(0) = &H50
        File.WriteAllBytes(Path.Combine(memory, "config.bin"), frame)
        Assert.Equal(comStatus.wrongSync, frmCom.readConfig())
        Assert.True(frmGlobal.ecuOnline)
        Assert.Contains("Invalid Sync:", messages)
    End Sub

End Class
