''' <summary>
''' The data logger: a run logged in the stand-in controller's flash is listed, downloaded page by
''' page and loaded for the plot by frmDataAcqSetup (Data Acquisition > Setup/View Data, then
''' View Run on MAX5).
''' </summary>
Public Class DataLoggerTests
    Inherits StandInControllerTest

    Private savedDataDirectory As String

    Public Overrides Sub Dispose()
        solviDex.My.MyProject.Forms.frmMain.closeAllWindows()
        solviDex.My.MyProject.Forms.frmMain.myTimer.Enabled = False
        solviDex.My.MyProject.Forms.frmMain.Hide()
        If savedDataDirectory IsNot Nothing Then frmGlobal.dataDirectory = savedDataDirectory
        MyBase.Dispose()
    End Sub

    ''' <summary>A 260-byte frame in the controller's memory: sync, the 256 data bytes, sync.</summary>
    Private Overloads Sub writeFrame(ByVal name As String, ByVal data() As Byte)
        Dim frame(259) As Byte
        frame(0) = &H50
        frame(1) = &H45
        Array.Copy(data, 0, frame, 2, data.Length)
        frame(258) = &H45
        frame(259) = &H50
        File.WriteAllBytes(Path.Combine(memory, name), frame)
    End Sub

    ''' <summary>
    ''' Logs run r in pages 16r to 16r + 10, six 42-byte samples a page, 0.1 s apart (37500 timer
    ''' counts), rpm 1000r + 2000 + 10 per sample and battery 12.50 V. Bytes 2 and 3 of the samples
    ''' carry the run's header block: 170, 85, file index, ..., heater flag at 43.
    ''' </summary>
    Private Sub logRun(ByVal r As Integer)
        Dim header(131) As Byte
        header(0) = 170
        header(1) = 85
        header(2) = CByte(r)
        header(5) = 1 'rpm enabled
        header(43) = 1 'heater on
        ' The three user inputs' calibration from offset 50, 25 bytes each: enable, name, then
        ' 0.5 V and 4.5 V read as -100 and 100 (the program's defaults).
        For user As Integer = 0 To 2
            Dim cal() As Byte = {0.5F, 4.5F, -100.0F, 100.0F}.SelectMany(Function(f) BitConverter.GetBytes(f)).ToArray()
            Array.Copy(cal, 0, header, 50 + 25 * user + 9, cal.Length)
        Next
        For page As Integer = 0 To 10
            Dim data(255) As Byte
            For k As Integer = 0 To 5
                Dim s As Integer = page * 6 + k
                Dim i As Integer = k * 42
                Dim count As Integer = (s * 37500) Mod 65536
                data(i) = CByte(count \ 256)
                data(i + 1) = CByte(count Mod 256)
                data(i + 2) = header(2 * s)
                data(i + 3) = header(2 * s + 1)
                data(i + 4) = CByte((1000 * r + 2000 + 10 * s) \ 256)
                data(i + 5) = CByte((1000 * r + 2000 + 10 * s) Mod 256)
                data(i + 16) = CByte(1250 \ 256)
                data(i + 17) = CByte(1250 Mod 256)
            Next
            writeFrame("page" & (16 * r + page) & ".bin", data)
        Next
        ' File list: slot n - 1 holds run n for runs 1 to r, start page then end page (one past
        ' the last), high first.
        writeFrame("filelist.bin", Enumerable.Range(1, r).SelectMany(Function(n) New Byte() {0, CByte(16 * n), 0, CByte(16 * n + 11)}).ToArray())
        ' Real-time frame: the controller's current file index (byte 48) is run 1, slot 0 + 1.
        Dim realTime(63) As Byte
        realTime(0) = &H50
        realTime(1) = &H45
        realTime(48) = 1
        realTime(62) = &H45
        realTime(63) = &H50
        File.WriteAllBytes(Path.Combine(memory, "realtime.bin"), realTime)
    End Sub

    Private Function allControls(ByVal parent As Control) As IEnumerable(Of Control)
        Return parent.Controls.Cast(Of Control)().SelectMany(Function(c) {c}.Concat(allControls(c)))
    End Function

    ''' <summary>Logs runs 1 to runs, opens the data window and returns its list of the controller's runs.</summary>
    Private Function openRunList(ByVal runs As Integer) As ListView
        For r As Integer = 1 To runs
            logRun(r)
        Next
        ' The data window is a child of the main window, shown as at the program's start (its
        ' search question is answered No here).
        Dim main As frmMain = solviDex.My.MyProject.Forms.frmMain
        main.Show()
        ' The data folder, set after the start has read it from the settings.
        savedDataDirectory = frmGlobal.dataDirectory
        frmGlobal.dataDirectory = memory & Path.DirectorySeparatorChar
        findController()
        messages.Clear()
        frmGlobal.dataAcqData.y(frmGlobal.LINE_INDEX_HEATER).enable = False

        openDataWindow()
        Return allControls(solviDex.My.MyProject.Forms.frmDataAcqSetup).OfType(Of ListView)().Single(Function(l) l.Columns.Count = 4)
    End Function

    ''' <summary>Data Acquisition > Setup/View Data.</summary>
    Private Sub openDataWindow()
        menuItem(solviDex.My.MyProject.Forms.frmMain, 4, 0).PerformClick()
    End Sub

    ''' <summary>Selects the list's row (the list takes one at a time) and presses View Run on MAX5.</summary>
    Private Sub viewRun(ByVal runs As ListView, ByVal row As Integer)
        runs.Items(row).Selected = True
        allControls(runs.FindForm()).OfType(Of Button)().Single(Function(b) b.Text = "View Run on MAX5").PerformClick()
    End Sub

    <Fact>
    Public Sub LoggedRunIsDownloadedAndLoadedForThePlot()
        Dim runs As ListView = openRunList(1)
        Assert.Equal({"Run 1", "16", "27"}, {runs.Items(0).Text, runs.Items(0).SubItems(2).Text, runs.Items(0).SubItems(3).Text})
        viewRun(runs, 0)

        Assert.Empty(messages)
        Assert.Single(Directory.GetFiles(memory, "*Run 1 *.nxData"))
        ' Sample 10, the fifth of page 17: one second into the run.
        Assert.Equal(1.0F, frmGlobal.dataAcqData.time(10), 3)
        Assert.Equal(3100.0F, frmGlobal.dataAcqData.y(frmGlobal.LINE_INDEX_RPM).data(10))
        Assert.Equal(12.5F, frmGlobal.dataAcqData.y(frmGlobal.LINE_INDEX_BATTERY).data(10), 3)
        Assert.True(frmGlobal.dataAcqData.y(frmGlobal.LINE_INDEX_RPM).enable)
        ' The header's heater flag turns the heater line on.
        Assert.True(frmGlobal.dataAcqData.y(frmGlobal.LINE_INDEX_HEATER).enable)
        Dim plot As frmPlot = solviDex.My.MyProject.Forms.frmPlot
        Assert.True(plot.Visible)
        Assert.Equal("Run 1", plot.Text)
    End Sub

    <Fact>
    Public Sub RunPastTheEmptySlotIsDownloadedAfterAShortRunWasViewed()
        ' Runs 1 to 3, the controller on run 1: rows Run 1, Run 3, Run 2 (the empty slot before Run 3).
        Dim runs As ListView = openRunList(3)
        Assert.Equal({"Run 1", "Run 3", "Run 2"}, runs.Items.Cast(Of ListViewItem)().Select(Function(i) i.Text).ToArray())
        viewRun(runs, 0)
        viewRun(runs, 2)

        Assert.Empty(messages)
        ' Run 2's own pages 32 to 42: sample 10 at 4100 rpm.
        Assert.Equal(4100.0F, frmGlobal.dataAcqData.y(frmGlobal.LINE_INDEX_RPM).data(10))
        Assert.Equal("Run 2", solviDex.My.MyProject.Forms.frmPlot.Text)
    End Sub

    <Fact>
    Public Sub DownloadedRunsAreListedAndViewedOnThePC()
        Dim runs As ListView = openRunList(2)
        viewRun(runs, 0)
        viewRun(runs, 1)
        openDataWindow()

        Dim form As Form = runs.FindForm()
        Dim pcRuns As ListView = allControls(form).OfType(Of ListView)().Single(Function(l) l.Columns.Count = 1)
        Dim names() As String = pcRuns.Items.Cast(Of ListViewItem)().Select(Function(i) i.Text).OrderBy(Function(n) n).ToArray()
        Assert.Equal(2, names.Length)
        Assert.StartsWith("Run 1 ", names(0))
        Assert.StartsWith("Run 2 ", names(1))
        Assert.Equal(names, Directory.GetFiles(memory, "*.nxData").Select(Function(f) Path.GetFileNameWithoutExtension(f)).OrderBy(Function(n) n).ToArray())

        pcRuns.Items.Cast(Of ListViewItem)().Single(Function(i) i.Text = names(0)).Selected = True
        allControls(form).OfType(Of Button)().Single(Function(b) b.Text = "View Run on PC").PerformClick()

        Assert.Empty(messages)
        Assert.Equal(3100.0F, frmGlobal.dataAcqData.y(frmGlobal.LINE_INDEX_RPM).data(10))
        Assert.Equal("PC File Plot: " & names(0), solviDex.My.MyProject.Forms.frmPlot.Text)
    End Sub

End Class
