''' <summary>
''' Lets a user energize one of four ECU outputs at a time for testing. The user holds a button with
''' the mouse or holds a digit key 1 to 4 (main row or keypad). Each press stores that output's
''' single bit in solenoidState, recolors its button and sends the state to the ECU through
''' writeDiagnosticMode, but only when the USB driver is loaded and the ECU is online; it then
''' starts that output's 10 second timer. Release or a timer tick clears the state and sends zero.
''' updateWindow gates the buttons on engine RPM, and keyDownFlag is shared by the key handlers and
''' the fire/off routines.
''' </summary>
Public Class frmDiagnostics
    ''' <summary>
    ''' Bit masks for the four outputs inside solenoidState. The fire routines assign exactly one of
    ''' them, and updateWindow's Select Case matches them as whole values.
    ''' </summary>
    Private Const SOLENOID_BIT_0 As Integer = &H1
    Private Const SOLENOID_BIT_1 As Integer = &H2
    Private Const SOLENOID_BIT_2 As Integer = &H4
    Private Const SOLENOID_BIT_3 As Integer = &H8

    ''' <summary>
    ''' Bitmask of the outputs currently commanded on, and the value sent with
    ''' DIAGNOSTIC_COMMAND_SET_STATES. Zero means all off, and every off path writes zero rather
    ''' than clearing only its own bit.
    ''' </summary>
    Private solenoidState As Byte

    ''' <summary>
    ''' Starts True so digit keys are ignored until setupWindow finishes and clears it.
    ''' </summary>
    Private keyDownFlag = True 'This flag is used to prevent lockup due to auto-repeat when holding down a key
    ''' <summary>
    ''' The designer controls must exist before setupWindow sizes and positions them.
    ''' </summary>
    Public Sub New()

        ' This call is required by the designer.
        InitializeComponent()

        ' Add any initialization after the InitializeComponent() call.

        setupWindow()



    End Sub

    ''' <summary>
    ''' Lays the form out top to bottom: Label1, then the four buttons each 20 pixels under the
    ''' previous one, then the RPM label and the Exit button via updateWindow. The setupButton calls
    ''' must run in order 0 to 3 because each reads the Bottom of the button before it.
    ''' </summary>
    Private Sub setupWindow()
        Me.ClientSize = New Point(400, 400)
        Label1.AutoSize = True
        Label2.AutoSize = True
        Label1.Text = "All output lockouts are disabled!" & vbCrLf & vbCrLf & "Engine RPM must be greater than 2000." & vbCrLf & vbCrLf & "The output will open as long as the mouse button or number is held down." & vbCrLf & "(10 second limit)"
        Label1.Location = New Point(10, 20)
        ' AutoSize lets each button's width follow its text, which the centering in setupButtonN
        ' uses.
        Button0.AutoSize = True
        Button1.AutoSize = True
        Button2.AutoSize = True
        Button3.AutoSize = True
        ButtonStop.AutoSize = True

        ' All outputs start off, so setupButton0 to 3 paint every button with the default control
        ' color.
        solenoidState = 0
        Button0.Text = "Output #1"
        Button1.Text = "Output #2"
        Button2.Text = "Output #3"
        Button3.Text = "Output #4"
        setupButton0()
        setupButton1()
        setupButton2()
        setupButton3()

        'center everything...position vertically
        ' updateWindow reads realTimeData, so it must run before keyDownFlag is cleared and keys
        ' are accepted.
        updateWindow()


        ' 10000 ms is the 10 second limit stated in Label1; each timer only starts when its own
        ' output fires.
        Timer0.Interval = 10000
        Timer1.Interval = 10000
        Timer2.Interval = 10000
        Timer3.Interval = 10000

        keyDownFlag = False
    End Sub
    ''' <summary>
    ''' Refreshes the RPM readout and the lockout from realTimeData on each call. Below 2000 RPM all
    ''' four buttons are disabled, and any output still on is cleared, sent to the ECU as zero and
    ''' uncolored. At 2000 or above the buttons are enabled, but nothing is turned on.
    ''' </summary>
    Sub updateWindow()
        Label2.Text = "RPM = " + realTimeData.rpm.cal.ToString("F0")
        ' Centers horizontally: with a 400 pixel client area and a 120 pixel wide label, x = 200 -
        ' 60 = 140. The Single is narrowed to Integer when the Point is built.
        Dim x As Single = Me.ClientSize.Width / 2 - Label2.Width / 2
        Label2.Location = New Point(x, Button3.Bottom + 20)

        ButtonStop.Text = "Exit"

        x = Me.ClientSize.Width / 2 - ButtonStop.Width / 2
        ButtonStop.Location = New Point(x, Label2.Bottom + 20)


        If realTimeData.rpm.cal < 2000 Then
            Button0.Enabled = False
            Button1.Enabled = False
            Button2.Enabled = False
            Button3.Enabled = False

            If solenoidState > 0 Then
                solenoidState = 0
                If usbDriverLoadedFlag And ecuOnline Then
                    ' Zero turns every output off in one message. The colors are reset directly
                    ' instead of through setupButtonN, so button positions are left alone.
                    Call writeDiagnosticMode(DIAGNOSTIC_COMMAND_SET_STATES, 0)
                End If
                Button0.BackColor = SystemColors.Control
                Button1.BackColor = SystemColors.Control
                Button2.BackColor = SystemColors.Control
                Button3.BackColor = SystemColors.Control
            End If
        Else
            Button0.Enabled = True
            Button1.Enabled = True
            Button2.Enabled = True
            Button3.Enabled = True
        End If

        ' The fire routines only ever set one bit, so the Select Case picks that output's current.
        ' Any other value keeps Label3's previous text.
        If solenoidState > 0 Then
            'display the selected output current
            Label3.Visible = True
            Select Case solenoidState
                Case SOLENOID_BIT_0
                    Label3.Text = "Current " + realTimeData.outputCurrent0.ToString("F1")
                Case SOLENOID_BIT_1
                    Label3.Text = "Current " + realTimeData.outputCurrent1.ToString("F1")
                Case SOLENOID_BIT_2
                    Label3.Text = "Current " + realTimeData.outputCurrent2.ToString("F1")
                Case SOLENOID_BIT_3
                    Label3.Text = "Current " + realTimeData.outputCurrent3.ToString("F1")
                Case Else

            End Select
            ' x still holds ButtonStop's left edge, so Label3 lines up with the Exit button rather
            ' than being centered on its own width.
            Label3.Location = New Point(x, ButtonStop.Bottom + 20)

        Else
            Label3.Visible = False
        End If

    End Sub

    ''' <summary>
    ''' Runs 10 seconds after Solenoid0Fire if output #1 is still on, and disabling the timer first
    ''' makes it one-shot. keyDownFlag stays True, so a held key cannot re-fire through auto-repeat,
    ''' and its later KeyUp just sends zero again.
    ''' </summary>
    Private Sub Timer0_Tick(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles Timer0.Tick
        Timer0.Enabled = False
        solenoidState = 0
        setupButton0()
        sendState()
    End Sub

    ''' <summary>
    ''' Same 10 second cutoff as Timer0_Tick, for output #2.
    ''' </summary>
    Private Sub Timer1_Tick(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles Timer1.Tick
        Timer1.Enabled = False
        solenoidState = 0
        setupButton1()
        sendState()
    End Sub

    ''' <summary>
    ''' Same 10 second cutoff as Timer0_Tick, for output #3.
    ''' </summary>
    Private Sub Timer2_Tick(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles Timer2.Tick
        Timer2.Enabled = False
        solenoidState = 0
        setupButton2()
        sendState()
    End Sub

    ''' <summary>
    ''' Same 10 second cutoff as Timer0_Tick, for output #4.
    ''' </summary>
    Private Sub Timer3_Tick(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles Timer3.Tick
        Timer3.Enabled = False
        solenoidState = 0
        setupButton3()
        sendState()
    End Sub

    ''' <summary>
    ''' Both conditions must be true to send. Otherwise the change only shows on the buttons.
    ''' </summary>
    Private Sub sendState()
        If usbDriverLoadedFlag And ecuOnline Then
            Call writeDiagnosticMode(DIAGNOSTIC_COMMAND_SET_STATES, solenoidState)
        End If
    End Sub

    Private Sub ButtonStop_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles ButtonStop.Click

        Me.Close()

    End Sub

    ''' <summary>
    ''' Runs for every way the form closes, including the Exit button. Only the exit-diagnostic-mode
    ''' command is sent here, with argument 0.
    ''' </summary>
    Private Sub frmDiagnostics_FormClosing(ByVal sender As System.Object, ByVal e As System.Windows.Forms.FormClosingEventArgs) Handles Me.FormClosing
        'turn off all the outputs

        If usbDriverLoadedFlag And ecuOnline Then
            Call writeDiagnosticMode(DIAGNOSTIC_COMMAND_EXIT_DIAG_MODE, 0)
        End If
    End Sub

    ''' <summary>
    ''' Colors button 0 lime while its bit is set and centers it 20 pixels below Label1. Example: a
    ''' 150 pixel wide button in a 400 pixel client area gets x = 200 - 75 = 125.
    ''' </summary>
    Private Sub setupButton0()
        Button0.Text = "Output #1 (click or press 1)"

        If (solenoidState And SOLENOID_BIT_0) = 0 Then
            Button0.BackColor = SystemColors.Control
        Else
            Button0.BackColor = Color.Lime
        End If

        'center everything...position vertically
        Dim x As Single = Me.ClientSize.Width / 2 - Button0.Width / 2
        Button0.Location = New Point(x, Label1.Bottom + 20)
    End Sub
    ''' <summary>
    ''' Placed under Button0, so Button0 must be laid out first; the same chaining holds for Button2
    ''' and Button3.
    ''' </summary>
    Private Sub setupButton1()
        Button1.Text = "Output #2 (click or press 2)"

        If (solenoidState And SOLENOID_BIT_1) = 0 Then
            Button1.BackColor = SystemColors.Control
        Else
            Button1.BackColor = Color.Lime
        End If

        'center everything...position vertically
        Dim x As Single = Me.ClientSize.Width / 2 - Button1.Width / 2
        Button1.Location = New Point(x, Button0.Bottom + 20)
    End Sub
    Private Sub setupButton2()
        Button2.Text = "Output #3 (click or press 3)"

        If (solenoidState And SOLENOID_BIT_2) = 0 Then
            Button2.BackColor = SystemColors.Control
        Else
            Button2.BackColor = Color.Lime
        End If

        'center everything...position vertically
        Dim x As Single = Me.ClientSize.Width / 2 - Button2.Width / 2
        Button2.Location = New Point(x, Button1.Bottom + 20)
    End Sub
    Private Sub setupButton3()
        Button3.Text = "Output #4 (click or press 4)"

        If (solenoidState And SOLENOID_BIT_3) = 0 Then
            Button3.BackColor = SystemColors.Control
        Else
            Button3.BackColor = Color.Lime
        End If

        'center everything...position vertically
        Dim x As Single = Me.ClientSize.Width / 2 - Button3.Width / 2
        Button3.Location = New Point(x, Button2.Bottom + 20)
    End Sub

    ''' <summary>
    ''' Clears every output, not only #1, and resets keyDownFlag so the next digit key press is
    ''' accepted. The timer is stopped after zero is sent, so its tick can no longer fire for this
    ''' press.
    ''' </summary>
    Private Sub solenoid0Off()
        keyDownFlag = False
        solenoidState = 0
        setupButton0()
        sendState()
        Timer0.Enabled = False
    End Sub
    Private Sub solenoid1Off()
        keyDownFlag = False
        solenoidState = 0
        setupButton1()
        sendState()
        Timer1.Enabled = False
    End Sub
    Private Sub solenoid2Off()
        keyDownFlag = False
        solenoidState = 0
        setupButton2()
        sendState()
        Timer2.Enabled = False
    End Sub
    Private Sub solenoid3Off()
        keyDownFlag = False
        solenoidState = 0
        setupButton3()
        sendState()
        Timer3.Enabled = False
    End Sub

    ''' <summary>
    ''' Does nothing while the RPM lockout has the button disabled, and keyDownFlag then stays
    ''' False. Assigning the bit replaces any other output, so only one output is on at a time.
    ''' </summary>
    Private Sub Solenoid0Fire()
        If Button0.Enabled Then
            ' Set for mouse presses too, so digit keys are ignored while a mouse press holds an
            ' output.
            keyDownFlag = True
            solenoidState = SOLENOID_BIT_0
            setupButton0()
            sendState()
            Timer0.Enabled = True
        End If
    End Sub
    Private Sub Solenoid1Fire()
        If Button1.Enabled Then
            keyDownFlag = True
            solenoidState = SOLENOID_BIT_1
            setupButton1()
            sendState()
            Timer1.Enabled = True
        End If
    End Sub
    Private Sub Solenoid2Fire()
        If Button2.Enabled Then
            keyDownFlag = True
            solenoidState = SOLENOID_BIT_2
            setupButton2()
            sendState()
            Timer2.Enabled = True
        End If
    End Sub
    Private Sub Solenoid3Fire()
        If Button3.Enabled Then
            keyDownFlag = True
            solenoidState = SOLENOID_BIT_3
            setupButton3()
            sendState()
            Timer3.Enabled = True
        End If
    End Sub

    ''' <summary>
    ''' MouseDown fires and MouseUp turns off, which gives the hold-to-open behavior.
    ''' </summary>
    Private Sub Button0_MouseDown(ByVal sender As System.Object, ByVal e As System.Windows.Forms.MouseEventArgs) Handles Button0.MouseDown
        Solenoid0Fire()
    End Sub
    Private Sub Button0_MouseUp(ByVal sender As System.Object, ByVal e As System.Windows.Forms.MouseEventArgs) Handles Button0.MouseUp
        solenoid0Off()
    End Sub
    ''' <summary>
    ''' Whichever button has focus receives the key, so all four KeyDown handlers share myKeyDown,
    ''' which picks the output from the digit rather than from the button.
    ''' </summary>
    Private Sub Button0_KeyDown(ByVal sender As System.Object, ByVal e As System.Windows.Forms.KeyEventArgs) Handles Button0.KeyDown
        myKeyDown(e.KeyValue)
    End Sub
    Private Sub Button0_KeyUp(ByVal sender As System.Object, ByVal e As System.Windows.Forms.KeyEventArgs) Handles Button0.KeyUp
        myKeyUp(e.KeyValue)
    End Sub


    Private Sub Button1_MouseDown(ByVal sender As System.Object, ByVal e As System.Windows.Forms.MouseEventArgs) Handles Button1.MouseDown
        Solenoid1Fire()
    End Sub
    Private Sub Button1_MouseUp(ByVal sender As System.Object, ByVal e As System.Windows.Forms.MouseEventArgs) Handles Button1.MouseUp
        solenoid1Off()
    End Sub
    Private Sub Button1_KeyDown(ByVal sender As System.Object, ByVal e As System.Windows.Forms.KeyEventArgs) Handles Button1.KeyDown
        myKeyDown(e.KeyValue)
    End Sub
    Private Sub Button1_KeyUp(ByVal sender As System.Object, ByVal e As System.Windows.Forms.KeyEventArgs) Handles Button1.KeyUp
        myKeyUp(e.KeyValue)
    End Sub

    Private Sub Button2_MouseDown(ByVal sender As System.Object, ByVal e As System.Windows.Forms.MouseEventArgs) Handles Button2.MouseDown
        Solenoid2Fire()
    End Sub
    Private Sub Button2_MouseUp(ByVal sender As System.Object, ByVal e As System.Windows.Forms.MouseEventArgs) Handles Button2.MouseUp
        solenoid2Off()
    End Sub
    Private Sub Button2_KeyDown(ByVal sender As System.Object, ByVal e As System.Windows.Forms.KeyEventArgs) Handles Button2.KeyDown
        myKeyDown(e.KeyValue)
    End Sub
    Private Sub Button2_KeyUp(ByVal sender As System.Object, ByVal e As System.Windows.Forms.KeyEventArgs) Handles Button2.KeyUp
        myKeyUp(e.KeyValue)
    End Sub

    Private Sub Button3_MouseDown(ByVal sender As System.Object, ByVal e As System.Windows.Forms.MouseEventArgs) Handles Button3.MouseDown
        Solenoid3Fire()
    End Sub
    Private Sub Button3_MouseUp(ByVal sender As System.Object, ByVal e As System.Windows.Forms.MouseEventArgs) Handles Button3.MouseUp
        solenoid3Off()
    End Sub
    Private Sub Button3_KeyDown(ByVal sender As System.Object, ByVal e As System.Windows.Forms.KeyEventArgs) Handles Button3.KeyDown
        myKeyDown(e.KeyValue)
    End Sub
    Private Sub Button3_KeyUp(ByVal sender As System.Object, ByVal e As System.Windows.Forms.KeyEventArgs) Handles Button3.KeyUp
        myKeyUp(e.KeyValue)
    End Sub
    ''' <summary>
    ''' Turns off the output matching the released digit, but only while keyDownFlag is True after a
    ''' fire. Because each off routine zeroes the whole state, holding 1 and then releasing 2 still
    ''' clears output #1. After a mouse release the flag is False and key releases are ignored.
    ''' </summary>
    Private Sub myKeyUp(ByVal key As System.Windows.Forms.Keys)
        If key = System.Windows.Forms.Keys.D1 Or key = System.Windows.Forms.Keys.NumPad1 Then
            If keyDownFlag = True Then
                solenoid0Off()
            End If
        End If
        If key = System.Windows.Forms.Keys.D2 Or key = System.Windows.Forms.Keys.NumPad2 Then
            If keyDownFlag = True Then
                solenoid1Off()
            End If
        End If
        If key = System.Windows.Forms.Keys.D3 Or key = System.Windows.Forms.Keys.NumPad3 Then
            If keyDownFlag = True Then
                solenoid2Off()
            End If
        End If
        If key = System.Windows.Forms.Keys.D4 Or key = System.Windows.Forms.Keys.NumPad4 Then
            If keyDownFlag = True Then
                solenoid3Off()
            End If
        End If
    End Sub
    ''' <summary>
    ''' Fires the output for D1 to D4 or NumPad1 to NumPad4 only while keyDownFlag is False.
    ''' Auto-repeat KeyDown events that arrive while the key is held find it True and are dropped.
    ''' The handlers pass KeyValue as an Integer, which converts to the Keys enum on the call.
    ''' </summary>
    Private Sub myKeyDown(ByVal key As System.Windows.Forms.Keys)
        If key = System.Windows.Forms.Keys.D1 Or key = System.Windows.Forms.Keys.NumPad1 Then
            If keyDownFlag = False Then
                Solenoid0Fire()
            End If
        End If
        If key = System.Windows.Forms.Keys.D2 Or key = System.Windows.Forms.Keys.NumPad2 Then
            If keyDownFlag = False Then
                Solenoid1Fire()
            End If
        End If
        If key = System.Windows.Forms.Keys.D3 Or key = System.Windows.Forms.Keys.NumPad3 Then
            If keyDownFlag = False Then
                Solenoid2Fire()
            End If
        End If
        If key = System.Windows.Forms.Keys.D4 Or key = System.Windows.Forms.Keys.NumPad4 Then
            If keyDownFlag = False Then
                Solenoid3Fire()
            End If
        End If
    End Sub
End Class
