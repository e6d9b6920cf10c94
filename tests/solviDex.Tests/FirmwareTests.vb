''' <summary>
''' Help > Update MAX5 Firmware: frmLoad puts the stand-in controller into boot mode and sends an
''' .nxb file's records one by one; the controller keeps them in flash.bin.
''' </summary>
Public Class FirmwareTests
    Inherits StandInControllerTest

    ''' <summary>The update asks before it starts: every question is answered Yes.</summary>
    Public Sub New()
        answerYes = True
    End Sub

    ''' <summary>
    ''' An .nxb file: 100 bytes with "Express Max5" at 8 to 19, then records of address, length in
    ''' words and memory tag (16 bits each, low byte first) and their words, then an end record.
    ''' </summary>
    Private Function writeNxb(ByVal signature As String) As String
        Dim name As String = Path.Combine(memory, "firmware.nxb")
        Dim bytes As New List(Of Byte)(New Byte(99) {})
        For i As Integer = 0 To signature.Length - 1
            bytes(8 + i) = CByte(AscW(signature(i)))
        Next
        bytes.AddRange({&H0, &H10, 2, 0, &HFE, 0, &H11, &H22, &H33, &H44})
        bytes.AddRange({&H0, &HC0, 1, 0, &HF9, 0, &H55, &H66})
        bytes.AddRange({0, 0, 0, 0, 0, 0})
        File.WriteAllBytes(name, bytes.ToArray())
        Return name
    End Function

    ''' <summary>
    ''' Opens Help > Update MAX5 Firmware with the controller found, presses Update Firmware, and
    ''' gives back the loader's progress text.
    ''' </summary>
    Private Function updateFirmware(ByVal fileName As String) As String
        findController()
        Dim main As frmMain = solviDex.My.MyProject.Forms.frmMain
        frmGlobal.firmwareUpdateFileName = fileName
        Dim progress As String = Nothing
        Dim driver As New Timer With {.Interval = 50}
        AddHandler driver.Tick, Sub()
                                    Dim loader As frmLoad = Application.OpenForms.OfType(Of frmLoad)().FirstOrDefault()
                                    If loader Is Nothing Then Return
                                    driver.Dispose()
                                    loader.Controls.OfType(Of Button)().Single(Function(b) b.Text = "Update Firmware").PerformClick()
                                    progress = loader.Controls.OfType(Of TextBox)().Single(Function(t) t.ReadOnly).Text
                                    loader.Close()
                                End Sub
        driver.Start()
        menuItem(main, 5, 0).PerformClick()
        Return progress
    End Function

    <Fact>
    Public Sub NxbRecordsAreUploadedToTheControllersFlash()
        Dim progress As String = updateFirmware(writeNxb("Express Max5"))

        Assert.Contains("Upload Success!", progress)
        ' Tag FE is memory 7F at the same address; tag F9 is memory 7E, 4000 lower.
        Assert.Equal(New Byte() {&H0, &H10, 2, 0, &H7F, 0, &H11, &H22, &H33, &H44,
                                 &H0, &H80, 1, 0, &H7E, 0, &H55, &H66},
                     File.ReadAllBytes(Path.Combine(memory, "flash.bin")))
        ' Rebooted: the controller answers again in its application firmware.
        frmCom.findTheEcu(False)
        Assert.True(frmGlobal.ecuFoundFlag)
        Assert.False(frmGlobal.ecuInBootModeFlag)
    End Sub

    <Fact>
    Public Sub WrongFileIsRefusedBeforeTheControllerIsErased()
        Dim flash As String = Path.Combine(memory, "flash.bin")
        File.WriteAllBytes(flash, {1, 2, 3})

        Dim progress As String = updateFirmware(writeNxb("Express Max4"))

        Assert.Contains("This file is not the correct file!", messages)
        Assert.DoesNotContain("Upload", progress)
        Assert.Equal(New Byte() {1, 2, 3}, File.ReadAllBytes(flash))
        frmCom.findTheEcu(False)
        Assert.False(frmGlobal.ecuInBootModeFlag)
    End Sub

End Class
