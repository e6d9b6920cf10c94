''' <summary>
''' Drives the display loader end to end. With SOLVIDEX_DISPLAY_DIR naming a folder, the display
''' echoes each report and appends its payload to firmware.bin there, so that file must equal the
''' one chosen. With the variable cleared, the loader must report that no display was found.
''' </summary>
Public Class DisplayLoaderTests

    ''' <summary>Help > Update Display Firmware with a file chosen, the stand-in display plugged in.</summary>
    <Fact>
    Public Sub UpdateSendsTheWholeFileToTheDisplay()
        Dim dir As String = Path.Combine(Path.GetTempPath(), "solviDex-display-" & Guid.NewGuid().ToString("N"))
        ' The chosen file sits beside the display folder, not inside it.
        Dim firmware As String = dir & ".bin"
        ' 3001 bytes is not a multiple of 63, the most data bytes one report carries, so the last
        ' report is only partly filled.
        Dim data(3000) As Byte
        Call New Random(6).NextBytes(data)
        File.WriteAllBytes(firmware, data)
        Environment.SetEnvironmentVariable("SOLVIDEX_DISPLAY_DIR", dir)
        Dim loader = solviDex.My.MyProject.Forms.frmDisplayLoader
        Try
            loader.Show()
            loader.fileNameText.Text = firmware
            loader.updateButton.PerformClick()
            Assert.Contains("Update Success!", loader.infoText.Text)
            Assert.Equal(data, File.ReadAllBytes(Path.Combine(dir, "firmware.bin")))
        Finally
            Environment.SetEnvironmentVariable("SOLVIDEX_DISPLAY_DIR", Nothing)
            loader.Dispose()
        End Try
    End Sub

    <Fact>
    Public Sub UpdateWithoutDisplaySaysNoneFound()
        Dim firmware As String = Path.GetTempFileName()
        File.WriteAllBytes(firmware, {1, 2, 3})
        ' With no folder named, FileIO.CreateFile gives an invalid handle for every path.
        Environment.SetEnvironmentVariable("SOLVIDEX_DISPLAY_DIR", Nothing)
        Dim loader = solviDex.My.MyProject.Forms.frmDisplayLoader
        Try
            loader.Show()
            loader.fileNameText.Text = firmware
            loader.updateButton.PerformClick()
            Assert.Contains("Display not found!", loader.infoText.Text)
            Assert.DoesNotContain("Success", loader.infoText.Text)
        Finally
            loader.Dispose()
        End Try
    End Sub

End Class
