''' <summary>
''' File > Save and File > Open of frmMain, clicked in its menu. The file dialogs are answered by
''' typing the file name into them and pressing their accept button; the program's message boxes
''' are closed and their text noted.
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

    <Fact>
    Public Sub SavedTuneOpensBack()
        Dim main As frmMain = solviDex.My.MyProject.Forms.frmMain
        main.myTimer.Enabled = False
        frmGlobal.ecuOnline = False
        ' No window is open, so opening the file reopens none.
        For i As Integer = 0 To UBound(frmGlobal.saveWindow)
            frmGlobal.saveWindow(i).open = False
        Next
        frmGlobal.initData()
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

End Class
