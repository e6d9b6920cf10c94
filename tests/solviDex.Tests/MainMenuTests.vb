''' <summary>
''' The main window's File and Help menus: Exit, Reset Data and About, each clicked through its
''' menu item with the stand-in controller (a fresh memory folder) behind the program.
''' </summary>
Public Class MainMenuTests
    Inherits StandInControllerTest

    ''' <summary>
    ''' File > Exit closes the main window, whose disposal writes the layout file; the next start
    ''' reads it with ReadConfigFile, as frmMain_Load does. The window is not the application's
    ''' main form here, so closing it does not end the test process. The user's layout file is
    ''' put back afterwards.
    ''' </summary>
    <Fact>
    Public Sub ExitWritesTheLayoutThatTheNextStartReads()
        Dim main As New frmMain()
        Dim cfgFileName As String = frmGlobal.iniDirectory + "\" & frmGlobal.CFG_FILE_NAME
        Dim userLayout() As Byte = If(File.Exists(cfgFileName), File.ReadAllBytes(cfgFileName), Nothing)
        Try
            main.SetBounds(40, 30, 900, 700)
            frmGlobal.saveWindow(frmGlobal.frmConfigWindowNumber).open = True
            frmGlobal.saveWindow(frmGlobal.frmDataWindowNumber).open = False
            menuItem(main, 0, 4).PerformClick()
            Assert.True(main.IsDisposed)

            ' What this session left in memory is gone at the next start.
            frmGlobal.resetWindowPositions()
            frmGlobal.saveWindow(frmGlobal.frmConfigWindowNumber).open = False
            frmGlobal.saveWindow(frmGlobal.frmDataWindowNumber).open = True
            ' Asserted before the next start's own window closes and stores its bounds.
            Using nextStart As New frmMain()
                nextStart.ReadConfigFile()
                Dim mainWindow As windowType = frmGlobal.saveWindow(frmGlobal.frmMainWindowNumber)
                Assert.Equal({40, 30, 900, 700}, {mainWindow.left, mainWindow.top, mainWindow.width, mainWindow.height})
                Assert.True(frmGlobal.saveWindow(frmGlobal.frmConfigWindowNumber).open)
                Assert.False(frmGlobal.saveWindow(frmGlobal.frmDataWindowNumber).open)
            End Using
        Finally
            main.Dispose()
            If userLayout Is Nothing Then
                File.Delete(cfgFileName)
            Else
                File.WriteAllBytes(cfgFileName, userLayout)
            End If
        End Try
    End Sub

    ''' <summary>
    ''' Help > Reset Data, the item that the -t start argument shows (the test process can't be
    ''' started with it, so the item is shown here as CheckForCommandLineArgs shows it): No keeps
    ''' the controller's settings, Yes has the controller delete them.
    ''' </summary>
    <Fact>
    Public Sub ResetDataDeletesTheControllersSettingsOnlyWhenAnsweredYes()
        findController()
        Dim main As frmMain = solviDex.My.MyProject.Forms.frmMain
        Dim settings() As String = {"config.bin", "user.bin", "stage0-tune0.bin", "stage4-tune2.bin", "watermeth.bin", "wheelie.bin"}
        For Each name As String In settings
            File.WriteAllBytes(Path.Combine(memory, name), {&H50, &H45, 1, &H45, &H50})
        Next
        Dim resetData As ToolStripItem = menuItem(main, 5, 3)
        Dim shown As Boolean = resetData.Available
        resetData.Available = True
        Try
            resetData.PerformClick()
            Assert.All(settings, Sub(name) Assert.True(File.Exists(Path.Combine(memory, name))))

            answerYes = True
            resetData.PerformClick()
            Assert.All(settings, Sub(name) Assert.False(File.Exists(Path.Combine(memory, name))))
            Assert.Equal({"reset to default", "reset to default", "Please Cycle the power!"}, messages)
        Finally
            resetData.Available = shown
        End Try
    End Sub

    ''' <summary>
    ''' Help > About, online: the program's version and the hardware revision and boot loader from
    ''' the controller's hello, under the 480 px picture; its Ok button, inside the window, closes it.
    ''' </summary>
    <Fact>
    Public Sub AboutShowsTheControllersVersionsAndClosesWithOk()
        findController()
        Dim shownText As New List(Of String)
        Dim pictureWidth As Integer
        Dim okInside As Boolean
        Dim closedByOk As Boolean
        Dim timer As New Timer With {.Interval = 50}
        AddHandler timer.Tick, Sub()
                                   timer.Dispose()
                                   Dim about As frmAbout = Application.OpenForms.OfType(Of frmAbout)().Single()
                                   shownText.AddRange(about.Controls.OfType(Of Label)().Where(Function(l) l.Visible).Select(Function(l) l.Text))
                                   pictureWidth = about.myPictureBox.Width
                                   Dim ok As Button = about.Controls.OfType(Of Button)().Single()
                                   okInside = about.ClientRectangle.Contains(ok.Bounds)
                                   ok.PerformClick()
                                   closedByOk = Not about.Visible
                                   ' A button that doesn't close it fails the test rather than hanging it.
                                   If Not closedByOk Then about.Hide()
                               End Sub
        timer.Start()
        menuItem(solviDex.My.MyProject.Forms.frmMain, 5, 2).PerformClick()

        Assert.Contains("Version: 5.11", shownText)
        Assert.Contains("Hardware Rev Level: 1", shownText)
        Assert.Contains("BootLoader Version: 1.00.00", shownText)
        Assert.Equal(480, pictureWidth)
        Assert.True(okInside)
        Assert.True(closedByOk)
        Assert.Empty(Application.OpenForms.OfType(Of frmAbout)())
    End Sub

End Class
