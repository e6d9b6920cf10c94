Public Class DisplayLoaderTests

    ''' <summary>
    ''' The program's default instance, the one usb.vb uses (this project's own My hides the program's
    ''' My.Forms).
    ''' </summary>
    Private Shared Function loaderForm() As frmDisplayLoader
        Dim myProject As Type = GetType(frmDisplayLoader).Assembly.GetType("solviDex.My.MyProject")
        Dim forms As Object = myProject.GetProperty("Forms", Reflection.BindingFlags.NonPublic Or Reflection.BindingFlags.Static).GetValue(Nothing)
        Return forms.GetType().GetProperty("frmDisplayLoader").GetValue(forms)
    End Function

    ''' <summary>Help > Update Display Firmware with a file chosen, the stand-in display plugged in.</summary>
    <Fact>
    Public Sub UpdateSendsTheWholeFileToTheDisplay()
        Dim dir As String = Path.Combine(Path.GetTempPath(), "solviDex-display-" & Guid.NewGuid().ToString("N"))
        Dim firmware As String = Path.Combine(dir & "-firmware.hex")
        Dim data(3000) As Byte
        Call New Random(6).NextBytes(data)
        File.WriteAllBytes(firmware, data)
        Environment.SetEnvironmentVariable("SOLVIDEX_DISPLAY_DIR", dir)
        Dim loader = loaderForm()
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
        Dim loader = loaderForm()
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
