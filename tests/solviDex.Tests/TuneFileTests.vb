''' <summary>
''' File > Save, File > Open, File > Import MAX4 File and File > Import MAX5 File from Data Log of
''' frmMain, clicked in its menu. The file dialogs are answered by typing the file name (tuneFile)
''' into them and pressing their accept button; the program's message boxes are closed and their
''' text noted. The program is offline, so no "Send Data to the Controller?" question comes up.
''' </summary>
Public Class TuneFileTests
    Implements IDisposable

    Private tuneFile As String = Path.Combine(Path.GetTempPath(), "solviDex-tune-" & Guid.NewGuid().ToString("N") & ".nxd")
    Private messages As New List(Of String)
    Private WithEvents answerer As New Timer With {.Interval = 50}

    Private Sub answerer_Tick(ByVal sender As Object, ByVal e As EventArgs) Handles answerer.Tick
        For Each box As Form In Application.OpenForms.Cast(Of Form)().ToList()
            If TypeOf box Is frmMsg Then
                messages.Add(CType(box, frmMsg).myMessageString)
                box.Close()
            ElseIf box.Modal Then
                box.ActiveControl.Text = tuneFile
                box.AcceptButton.PerformClick()
            End If
        Next
    End Sub

    Public Sub Dispose() Implements IDisposable.Dispose
        answerer.Dispose()
        File.Delete(tuneFile)
    End Sub

    Private Sub clickFileMenu(ByVal main As frmMain, ByVal item As String)
        Dim fileMenu = CType(main.Controls.OfType(Of MenuStrip)().Single().Items(0), ToolStripMenuItem)
        fileMenu.DropDownItems.Cast(Of ToolStripItem)().Single(Function(m) m.Text = item).PerformClick()
    End Sub

    ''' <summary>The program's main window, offline with no window open and the data set up afresh.</summary>
    Private Function offlineMain() As frmMain
        Dim main As frmMain = solviDex.My.MyProject.Forms.frmMain
        main.myTimer.Enabled = False
        frmGlobal.ecuOnline = False
        ' No window is open, so loading a file reopens none.
        For i As Integer = 0 To UBound(frmGlobal.saveWindow)
            frmGlobal.saveWindow(i).open = False
        Next
        frmGlobal.initData()
        Return main
    End Function

    <Fact>
    Public Sub SavedTuneOpensBack()
        Dim main As frmMain = offlineMain()
        frmGlobal.engineData.tpsArmPercent = 555
        frmGlobal.engineData.stage(2, 1).rampArray(3) = 1234
        frmGlobal.engineData.user(1).name = "Nitrous "
        frmGlobal.engineData.stage4Type = 1
        answerer.Start()

        clickFileMenu(main, "&Save")
        Assert.True(File.Exists(tuneFile))
        frmGlobal.initData()
        clickFileMenu(main, "&Open")

        Assert.Equal(555S, frmGlobal.engineData.tpsArmPercent)
        Assert.Equal(1234S, frmGlobal.engineData.stage(2, 1).rampArray(3))
        Assert.Equal("Nitrous ", frmGlobal.engineData.user(1).name)
        Assert.Equal(CByte(1), frmGlobal.engineData.stage4Type)
        Assert.DoesNotContain("Data Error!", messages)
    End Sub

    ''' <summary>
    ''' Writes tuneFile as a MAX4 tune file, the major-1 layout Import reads: 50 characters of
    ''' version text and the 0x1A marker, major 1, minor 1 and the flag byte, the configuration,
    ''' tune 0's stages 0 to 2 with 21-point tables, 12 bytes of user names (minor 1 and up), 256
    ''' pad bytes and the two end-marker bytes. Percent point p of stage s holds tableBase + 100 * s
    ''' + p, ramp point p tableBase + 1000 + 100 * s + p; each stage's ramp start is 4000 + s.
    ''' </summary>
    Private Sub writeMax4File(ByVal tpsArmPercent As Short, ByVal tableBase As Short, ByVal endMarker() As Byte)
        Using w As New BinaryWriter(File.Create(tuneFile))
            w.Write("ZalvaDex File (V1.1) v4.00.00".PadRight(50).ToCharArray())
            w.Write(ChrW(&H1A))
            w.Write(New Byte() {1, 1, 170})
            ' TPS: arm percent, then closed voltage, enable, open voltage and timeout.
            w.Write(tpsArmPercent)
            w.Write(New Byte(6) {})
            ' MAP (13 bytes), RPM (9), lambda with its extra word (15) and speed (10), then the
            ' controller type.
            w.Write(New Byte(13 + 9 + 15 + 10 - 1) {})
            w.Write(CByte(frmGlobal.CONTROLLER_TYPE_CLOSED_LOOP))
            For s As Short = 0 To 2
                ' Arm, closed-loop enable and gain, set point, digital output percent, enable,
                ' first gear enable and reset type, first gear rpm and rpm drop.
                w.Write(New Byte(13) {})
                For p As Short = 0 To 20
                    w.Write(CShort(tableBase + 100 * s + p))
                Next
                w.Write(New Byte(3) {})     ' percent end, start
                For p As Short = 0 To 20
                    w.Write(CShort(tableBase + 1000 + 100 * s + p))
                Next
                w.Write(0S)                 ' ramp end
                w.Write(CShort(4000 + s))   ' ramp start
                w.Write(New Byte(3) {})     ' ramp time type, ramp type, solenoid frequency, time reset
            Next
            w.Write(New Byte(11) {})        ' user names
            w.Write(New Byte(255) {})       ' padding
            w.Write(endMarker)
        End Using
    End Sub

    <Fact>
    Public Sub Max4FileImportsAndOneWithABadEndIsRefused()
        Dim main As frmMain = offlineMain()
        answerer.Start()

        writeMax4File(321, 100, New Byte() {85, 170})
        clickFileMenu(main, "&Import MAX4 File")

        Assert.Equal(321S, frmGlobal.engineData.tpsArmPercent)
        Assert.Equal(CByte(frmGlobal.CONTROLLER_TYPE_CLOSED_LOOP), frmGlobal.engineData.controllerType)
        ' Every second point of the 21 is kept, in tune 0: source point 14 is point 7.
        Assert.Equal(CShort(100 + 100 + 14), frmGlobal.engineData.stage(1, 0).percentArray(7))
        Assert.Equal(CShort(100 + 1000 + 200 + 20), frmGlobal.engineData.stage(2, 0).rampArray(10))
        Assert.Equal(4002S, frmGlobal.engineData.stage(2, 0).rampStart)
        Assert.Contains("Data Imported from a MAX4 file. Please check all settings!", messages)
        Assert.DoesNotContain("Data Error!", messages)

        ' Other tables in the same file, its end marker damaged: the tables are not taken.
        messages.Clear()
        writeMax4File(321, 500, New Byte() {85, 171})
        clickFileMenu(main, "&Import MAX4 File")

        Assert.Contains("Data Error!", messages)
        Assert.DoesNotContain("Data Imported from a MAX4 file. Please check all settings!", messages)
        Assert.Equal(CShort(100 + 100 + 14), frmGlobal.engineData.stage(1, 0).percentArray(7))
        Assert.Equal(CShort(100 + 1000 + 200 + 20), frmGlobal.engineData.stage(2, 0).rampArray(10))
    End Sub

    ''' <summary>
    ''' Writes tuneFile as a downloaded data log before its tune is appended: the sample count, 256
    ''' header words (the block starting with 170, 85), and per sample the time and 19 channels as
    ''' Singles.
    ''' </summary>
    Private Sub writeDataLog(ByVal samples As Integer)
        Using w As New BinaryWriter(File.Create(tuneFile))
            w.Write(samples)
            w.Write(170S)
            w.Write(85S)
            w.Write(New Byte(254 * 2 - 1) {})
            For i As Integer = 0 To samples - 1
                w.Write(CSng(i * 0.1))
                For c As Integer = 0 To 18
                    w.Write(CSng(1000 + 10 * c + i))
                Next
            Next
        End Using
    End Sub

    <Fact>
    Public Sub TuneInADataLogImports()
        Dim main As frmMain = offlineMain()
        tuneFile = Path.ChangeExtension(tuneFile, ".nxData")
        ' The tune of the logged run, appended after the samples as the data logger appends it.
        frmGlobal.engineData.tpsArmPercent = 432
        frmGlobal.engineData.stage(3, 2).percentArray(5) = 77
        frmGlobal.engineData.user(2).name = "Boost   "
        writeDataLog(40)
        main.saveDatatoFile(tuneFile, True)
        frmGlobal.initData()
        answerer.Start()

        clickFileMenu(main, "&Import MAX5 File from Data Log")

        Assert.Equal(432S, frmGlobal.engineData.tpsArmPercent)
        Assert.Equal(77S, frmGlobal.engineData.stage(3, 2).percentArray(5))
        Assert.Equal("Boost   ", frmGlobal.engineData.user(2).name)
        Assert.Contains("File Imported!", messages)
        Assert.False(frmGlobal.ecuOnline)

        ' A log without a tune block: nothing is taken.
        messages.Clear()
        writeDataLog(40)
        frmGlobal.initData()
        Dim tpsArmPercent As Short = frmGlobal.engineData.tpsArmPercent
        clickFileMenu(main, "&Import MAX5 File from Data Log")

        Assert.Contains("File Import Error!", messages)
        Assert.DoesNotContain("File Imported!", messages)
        Assert.Equal(tpsArmPercent, frmGlobal.engineData.tpsArmPercent)
    End Sub

End Class
