''' <summary>
''' The program's own dialogs: frmMsg through frmMain.myMsgBox, and frmSpeed (Learn Mode) shown
''' modally as frmConfig's Learn Mode button shows it, with the stand-in controller behind it.
''' </summary>
Public Class DialogTests

    ''' <summary>Does act once the modal dialog that the next call opens is up.</summary>
    Private Sub whenShown(ByVal act As Action)
        Dim timer As New Timer With {.Interval = 50}
        AddHandler timer.Tick, Sub()
                                   timer.Dispose()
                                   act()
                               End Sub
        timer.Start()
    End Sub

    <Fact>
    Public Sub YesNoQuestionAnswersTheButtonPressed()
        Dim main As New frmMain()
        whenShown(Sub() Application.OpenForms.OfType(Of frmMsg)().Single().yesButton.PerformClick())
        Assert.Equal(myMsgBoxAnswer.Yes, main.myMsgBox("Search for the controller?", myMsgBoxType.YesNo))
        whenShown(Sub() Application.OpenForms.OfType(Of frmMsg)().Single().noButton.PerformClick())
        Assert.Equal(myMsgBoxAnswer.No, main.myMsgBox("Search for the controller?", myMsgBoxType.YesNo))
        main.Dispose()
    End Sub

    ''' <summary>The controller's pulse counter, bytes 38 to 41 of its sensor frame, high first.</summary>
    Private Sub writeSensors(ByVal memory As String, ByVal counter As UInteger)
        Dim frame(63) As Byte
        frame(0) = &H50
        frame(1) = &H45
        frame(62) = &H45
        frame(63) = &H50
        frame(38) = CByte(counter >> 24)
        frame(39) = CByte((counter >> 16) And &HFF)
        frame(40) = CByte((counter >> 8) And &HFF)
        frame(41) = CByte(counter And &HFF)
        File.WriteAllBytes(Path.Combine(memory, "sensors.bin"), frame)
    End Sub

    <Fact>
    Public Sub LearnModeStoresThePulsesCountedAndSendsThem()
        Dim memory As String = Path.Combine(Path.GetTempPath(), "solviDex-tests-" & Guid.NewGuid().ToString("N"))
        Directory.CreateDirectory(memory)
        Environment.SetEnvironmentVariable("SOLVIDEX_CONTROLLER_DIR", memory)
        ' The program's main window, which frmCom reports to, is made first: making it sets up the data.
        Dim main As frmMain = solviDex.My.MyProject.Forms.frmMain
        Dim learn As New frmSpeed()
        Try
            writeSensors(memory, 70000)
            frmCom.findTheEcu(False)
            Assert.True(frmCom.readRealTimeSensors())
            frmGlobal.engineData.speedPulsesPerMileLong = 80000
            ' The vehicle covers the mile: the controller counts 1234 more pulses.
            whenShown(Sub()
                          writeSensors(memory, 71234)
                          frmCom.readRealTimeSensors()
                          learn.okButton.PerformClick()
                      End Sub)
            learn.ShowDialog()

            Assert.Equal(1234UI, frmGlobal.engineData.speedPulsesPerMileLong)
            Dim sent() As Byte = File.ReadAllBytes(Path.Combine(memory, "config.bin"))
            Assert.Equal(New Byte() {0, 0, 4, 210}, sent.Skip(71).Take(4).ToArray())
        Finally
            Environment.SetEnvironmentVariable("SOLVIDEX_CONTROLLER_DIR", Nothing)
            learn.Dispose()
            Directory.Delete(memory, True)
        End Try
    End Sub

End Class
