''' <summary>
''' Base of the tests that run the program against the stand-in controller: each test gets a fresh
''' memory folder (SOLVIDEX_CONTROLLER_DIR), and every message box the program raises is closed
''' (a question answered Yes when answerYes is set), its text (a plain MsgBox's caption) noted in
''' messages.
''' </summary>
Public MustInherit Class StandInControllerTest
    Implements IDisposable

    Protected memory As String = Path.Combine(Path.GetTempPath(), "solviDex-tests-" & Guid.NewGuid().ToString("N"))
    Protected messages As New List(Of String)
    Protected answerYes As Boolean
    ''' <summary>The windows' open flags, which opening a window sets, put back after each test.</summary>
    Private savedWindows() As windowType = frmGlobal.saveWindow.ToArray()
    Private WithEvents closer As New Timer With {.Interval = 50, .Enabled = True}

    Public Sub New()
        Directory.CreateDirectory(memory)
        Environment.SetEnvironmentVariable("SOLVIDEX_CONTROLLER_DIR", memory)
    End Sub

    Private Sub closer_Tick(ByVal sender As Object, ByVal e As EventArgs) Handles closer.Tick
        For Each box As frmMsg In Application.OpenForms.OfType(Of frmMsg)().ToList()
            messages.Add(box.myMessageString)
            If answerYes And box.myMessageType = myMsgBoxType.YesNo Then
                box.yesButton.PerformClick()
            Else
                box.Close()
            End If
        Next
        ' A plain MsgBox, which Mono shows as its own form, is closed too, its caption noted.
        For Each box As Form In Application.OpenForms.Cast(Of Form)().Where(Function(f) f.GetType().Name = "MessageBoxForm").ToList()
            messages.Add(box.Text)
            box.Close()
        Next
    End Sub

    ''' <summary>Finds the controller, the program's main window made first, its poll timer left off.</summary>
    Protected Sub findController()
        Dim main As frmMain = solviDex.My.MyProject.Forms.frmMain
        frmCom.findTheEcu(False)
        main.myTimer.Enabled = False
    End Sub

    ''' <summary>A 64-byte frame in the controller's memory, sync bytes at both ends, with the given bytes set.</summary>
    Protected Sub writeFrame(ByVal name As String, ByVal ParamArray offsetAndValue() As Integer)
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

    ''' <summary>Lets the program's timers run until the condition holds, three seconds at most.</summary>
    Protected Sub waitFor(ByVal condition As Func(Of Boolean))
        Dim clock As Diagnostics.Stopwatch = Diagnostics.Stopwatch.StartNew()
        Do While Not condition() And clock.ElapsedMilliseconds < 3000
            Application.DoEvents()
            Threading.Thread.Sleep(10)
        Loop
    End Sub

    ''' <summary>Types text into the ramp box with the given Tag, then moves the focus to the box with leaveTag, as a user does.</summary>
    Protected Sub typeIntoRampBox(ByVal rampFrame As Control, ByVal tag As Integer, ByVal text As String, ByVal leaveTag As Integer)
        Dim boxes = rampFrame.Controls.OfType(Of MyTextBox)().ToList()
        Dim box = boxes.Single(Function(b) CInt(b.Tag) = tag)
        box.Focus()
        Application.DoEvents()
        box.Text = text
        boxes.Single(Function(b) CInt(b.Tag) = leaveTag).Focus()
        Application.DoEvents()
    End Sub

    ''' <summary>A menu item of the main window, menu and item counted from 0 in the order setupForm adds them.</summary>
    Protected Function menuItem(ByVal main As frmMain, ByVal menu As Integer, ByVal item As Integer) As ToolStripItem
        Dim menus As MenuStrip = main.Controls.OfType(Of MenuStrip)().Single()
        Return CType(menus.Items(menu), ToolStripMenuItem).DropDownItems(item)
    End Function

    Public Overridable Sub Dispose() Implements IDisposable.Dispose
        closer.Dispose()
        frmGlobal.saveWindow = savedWindows
        Environment.SetEnvironmentVariable("SOLVIDEX_CONTROLLER_DIR", Nothing)
        Directory.Delete(memory, True)
    End Sub
End Class
