' Main MDI window of the tuning program. It builds its menus, status strip and toolbar in code,
' owns the stage windows, and runs a 500 ms poll timer that reads live data from the controller
' and refreshes whichever child windows are visible. Settings live in the shared
' frmGlobal.engineData: loadAllData fills it from the controller, sendDataToECU pushes it back,
' and saveDatatoFile and ReadDataFromFile keep it in a binary tune file. frmGlobal.ecuOnline holds
' the connection state, and most actions finish with updateStatusBar and setupAllWindows so the
' strip, menus and open windows follow it. Window layout and folders persist in a separate binary
' config file, read on Load and written on Disposed.
Imports System.IO

Public Class frmMain
    ''' <summary>
    ''' Five stage windows are created with the form. The constructor argument is the stage index
    ''' into engineData.stage, so 0 to 3 are outputs 1 to 4 and the last one uses AFR_STAGE_INDEX.
    ''' setupForm makes them MDI children, and frmMain_FormClosing disposes them explicitly.
    ''' </summary>
    Public frmStageOne As frmStage = New frmStage(0)
    Public frmStageTwo As frmStage = New frmStage(1)
    Public frmStageThree As frmStage = New frmStage(2)
    Public frmStageFour As frmStage = New frmStage(3)
    Public frmStageAfr As frmStage = New frmStage(frmGlobal.AFR_STAGE_INDEX)

    'Menu Strip components
    Dim myMenuStrip As MenuStrip
    ''' <summary>
    ''' Menu items are created and wired in setupForm rather than by the designer. setupMenus and
    ''' enableMenus later switch their Visible and Enabled state to fit the controller configuration
    ''' and connection.
    ''' </summary>
    Dim menuFile As ToolStripMenuItem
    Dim menuSave As ToolStripMenuItem
    Dim menuOpen As ToolStripMenuItem
    Dim menuImport As ToolStripMenuItem
    Dim menuImportFromDataAcq As ToolStripMenuItem
    Dim menuExit As ToolStripMenuItem
    Dim menuController As ToolStripMenuItem
    Dim menuFindEcu As ToolStripMenuItem
    Dim menuDiagnostics As ToolStripMenuItem
    Dim menuAdvDiagnostics As ToolStripMenuItem
    Dim menuTuning As ToolStripMenuItem
    Dim menuConfig As ToolStripMenuItem
    Dim menuStageOne As ToolStripMenuItem
    Dim menuStageTwo As ToolStripMenuItem
    Dim menuStageThree As ToolStripMenuItem
    Dim menuStageFour As ToolStripMenuItem
    Dim menuStageAfr As ToolStripMenuItem
    Dim menuHeaterControl As ToolStripMenuItem
    Dim menuWaterMethControl As ToolStripMenuItem
    Dim menuWheelieControl As ToolStripMenuItem
    Dim menuDisplay As ToolStripMenuItem
    Dim menuData As ToolStripMenuItem
    Dim menuDataAcq As ToolStripMenuItem
    Dim menuDataAcqSetup As ToolStripMenuItem
    Dim menuDataAcqView As ToolStripMenuItem
    Dim menuHelp As ToolStripMenuItem
    Dim menuAbout As ToolStripMenuItem
    Dim menuUploadCode As ToolStripMenuItem
    Dim menuUploadDisplayCode As ToolStripMenuItem
    Dim menuExtra As ToolStripMenuItem

    'Status Strip components
    Dim myStatusStrip As StatusStrip = New StatusStrip
    ''' <summary>
    ''' The status labels are rebuilt in setupForm. updateStatusBar sets their text, colour and
    ''' visibility from ecuOnline, ecuInBootModeFlag and frmGlobal.realTimeData.
    ''' </summary>
    Dim statusOnline As ToolStripStatusLabel
    Dim statusBattery As ToolStripStatusLabel
    Dim statusBoardTemperature As ToolStripStatusLabel
    Dim statusOverCurrent As ToolStripStatusLabel
    Dim statusDataAcq As ToolStripStatusLabel

    'Timers
    Public myTimer As Timer = New Timer
    ''' <summary>
    ''' delayTimer drives Delay by counting 100 ms ticks in frmGlobal.delayTimerCount. setupForm
    ''' replaces myTimer with a new timer set to 500 ms for polling the controller.
    ''' </summary>
    Dim delayTimer As Timer = New Timer

    'File read
    Const FILE_STATE_UNKNOWN As Integer = 0
    ''' <summary>
    ''' These are the outcomes handled by checkFileState. GOOD is a loaded major-version-2 file and
    ''' MAX_4_GOOD a major-version-1 file read through Import. MAX_4 is a version-1 file opened with
    ''' plain Open, which is refused. ERROR covers a wrong header, an unknown major version or a
    ''' failed read, and MAX_4_BAD is treated like ERROR.
    ''' </summary>
    Const FILE_STATE_GOOD As Integer = 1
    Const FILE_STATE_ERROR As Integer = 2
    Const FILE_STATE_MAX_4_GOOD As Integer = 3
    Const FILE_STATE_MAX_4_BAD As Integer = 4
    Const FILE_STATE_MAX_4 As Integer = 5

    '----------------------------------------------------------------------------------------
    '----------------------------------------------------------------------------------------
    '----------------------------------------------------------------------------------------
    Private Sub CheckForCommandLineArgs()

        ' Every argument is compared case-insensitively with -t, including element 0, which is the
        ' program path. Any match sets superUserFlag, and that flag alone decides whether the Help
        ' menu's reset item is visible.
        Dim cmdArgs() As String = Environment.GetCommandLineArgs()   ' Get command line arguments.
        frmGlobal.superUserFlag = False

        Dim i As Integer
        For i = 0 To UBound(cmdArgs)

            Dim commandString As String = cmdArgs(i).ToLower
            If commandString = "-t" Then
                frmGlobal.superUserFlag = True
            End If
        Next
        menuExtra.Visible = frmGlobal.superUserFlag
        menuExtra.Text = "Reset Data"
        If frmGlobal.superUserFlag Then myMsgBox("Test Mode Enabled", myMsgBoxType.Ok)
        ' This re-arms the one-time warning that updateStatusBar shows when the controller reports
        ' ecuInDebugMode.
        frmGlobal.checkEcuDebugModeFlag = True

    End Sub

    Public Sub New()

        ' The install is checked before the designer builds any controls. If the managed
        ' FTD2XX_NET.dll wrapper is missing from the working directory, the process ends at once.
        ' If the wrapper is present but the native driver is missing, only usbDriverLoadedFlag is
        ' cleared and the program runs without a connection.
        MyBase.New()

        Dim systemDirectory As String

        'check the installation and the USB driver
        If My.Computer.FileSystem.FileExists("FTD2XX_NET.dll") Then
            ' The native FTD2XX.DLL is looked for only in the Windows system directory returned by
            ' SpecialFolder.System.
            systemDirectory = Environment.GetFolderPath(Environment.SpecialFolder.System)
            If My.Computer.FileSystem.FileExists(systemDirectory + "\FTD2XX.DLL") Then
                frmGlobal.usbDriverLoadedFlag = True
            Else
                frmGlobal.usbDriverLoadedFlag = False
            End If
        Else
            frmGlobal.usbDriverLoadedFlag = False
            ' The End statement after this message stops the process immediately, so no form is
            ' shown and no later startup code runs.
            MsgBox("This software is not installed correclty!", MsgBoxStyle.Critical, "ZalvaDex: Maximizer 5 Progressive Controller")
            End
        End If

        ' usbDriverLoadedFlag later decides whether FindEcu offers its search prompt and whether
        ' the diagnostics menu writes to the controller. ecuOnline is forced false so the first
        ' paint of the status strip reads Offline.
        If Not frmGlobal.usbDriverLoadedFlag Then
            frmGlobal.ecuOnline = False
            MsgBox("The USB driver is not installed! This program will function, but you will not be able to communicate with the controller.", MsgBoxStyle.Critical, "ZalvaDex: Maximizer 5 Progressive Controller")
        End If

        '--------------------------------------------------
        ' This call is required by the Windows Form Designer.

        InitializeComponent()

        ' Add any initialization after the InitializeComponent() call.

        'initial data
        frmGlobal.initData()


        ' initData is called before setupForm. setupForm ends with updateStatusBar, which reads
        ' frmGlobal.realTimeData and frmGlobal.engineData.
        If Not frmGlobal.usbDriverLoadedFlag Then
            Me.Text = "ZalvaDex: Maximizer 5 Progressive Controller - (USB driver not installed!)"
        Else
            Me.Text = "ZalvaDex: Maximizer 5 Progressive Controller"
        End If
        'Setup form
        Call setupForm()

    End Sub



    ''' <summary>
    ''' Shows only the menu items that fit the current configuration. Water/Meth Control and Output
    ''' 4 exclude each other on stage4Type. The controller type chooses among Output 1, Output 2 and
    ''' AFR Control, and a controllerType outside the three listed cases leaves those three items as
    ''' they were. Output 3 is not changed here.
    ''' </summary>
    Public Sub setupMenus()

        'water/meth control
        If frmGlobal.engineData.stage4Type = frmGlobal.STAGE_TYPE_WATER_METH Then
            menuWaterMethControl.Visible = True
            menuStageFour.Visible = False
        Else
            menuWaterMethControl.Visible = False
            menuStageFour.Visible = True
        End If
        'MAX4 vs MAX5
        Select Case frmGlobal.engineData.controllerType
            ' For a single controller, Output 2 is hidden here, and openStageTwo also refuses to
            ' open its window.
            Case frmGlobal.CONTROLLER_TYPE_SINGLE
                menuStageAfr.Visible = False
                menuStageOne.Visible = True
                menuStageTwo.Visible = False
            Case frmGlobal.CONTROLLER_TYPE_DUAL
                menuStageAfr.Visible = False
                menuStageOne.Visible = True
                menuStageTwo.Visible = True
            ' Closed loop hides both plain outputs and shows only the AFR stage window's menu
            ' item.
            Case frmGlobal.CONTROLLER_TYPE_CLOSED_LOOP
                menuStageAfr.Visible = True
                menuStageOne.Visible = False
                menuStageTwo.Visible = False
        End Select
    End Sub

    '-------------------------------------------------------------------------
    '-------------------------------------------------------------------------
    '-------------------------------------------------------------------------
    Private Sub setupForm()

        '------------------------------------------------------------------------------------
        'Setup the parent/child MDI property
        Me.IsMdiContainer = True

        '------------------------------------------------------------------------------------
        'Setup menus
        myMenuStrip = New MenuStrip
        ' The strip joins Controls before it has any items. The menus are attached by the AddRange
        ' call near the end of the menu section, and their order on screen follows that array.
        Me.Controls.Add(myMenuStrip)
        '-----------------------
        'file menu

        menuFile = New ToolStripMenuItem
        menuOpen = New ToolStripMenuItem
        menuSave = New ToolStripMenuItem
        menuExit = New ToolStripMenuItem
        menuImport = New ToolStripMenuItem
        menuImportFromDataAcq = New ToolStripMenuItem

        With menuFile
            .Text = "&File"
        End With

        With menuOpen
            .Text = "&Open"
            .ShowShortcutKeys = True
            .ShortcutKeys = Keys.O Or Keys.Control
        End With

        With menuSave
            .Text = "&Save"
            .ShowShortcutKeys = True
            .ShortcutKeys = Keys.S Or Keys.Control
        End With

        With menuImport
            .Text = "&Import MAX4 File"
            .ShowShortcutKeys = True
            .ShortcutKeys = Keys.I Or Keys.Control
        End With
        With menuImportFromDataAcq
            .Text = "&Import MAX5 File from Data Log"
            .ShowShortcutKeys = True
            .ShortcutKeys = Keys.J Or Keys.Control
        End With

        With menuExit
            .Text = "&Exit"
            .ShowShortcutKeys = True
            .ShortcutKeys = Keys.X Or Keys.Control
        End With

        '>>>File Section
        menuFile.DropDownItems.AddRange(New ToolStripItem() {menuOpen, menuSave, menuImport, menuImportFromDataAcq, menuExit})

        '-----------------------
        'Controller menu
        menuController = New ToolStripMenuItem
        menuFindEcu = New ToolStripMenuItem
        menuDiagnostics = New ToolStripMenuItem
        menuAdvDiagnostics = New ToolStripMenuItem
        With menuController
            .Text = "Controller"
        End With
        With menuFindEcu
            .Text = "Find Controller"
            .ShowShortcutKeys = True
            .ShortcutKeys = Keys.F Or Keys.Control
        End With
        With menuDiagnostics
            .Text = "Output Diagnostics"
            .ShowShortcutKeys = True
            ' Ctrl+D belongs to Output Diagnostics, so the Data Window below uses Alt+D and the
            ' two keys do not clash.
            .ShortcutKeys = Keys.D Or Keys.Control
        End With
        With menuAdvDiagnostics
            .Text = "Advanced Diagnostics"
            .ShowShortcutKeys = True
            .ShortcutKeys = Keys.A Or Keys.Control
        End With
        '>>>Controller Section
        menuController.DropDownItems.AddRange(New ToolStripItem() {menuFindEcu, menuDiagnostics, menuAdvDiagnostics})

        '-----------------------
        'tuning menu
        menuTuning = New ToolStripMenuItem
        menuConfig = New ToolStripMenuItem
        menuStageOne = New ToolStripMenuItem
        menuStageTwo = New ToolStripMenuItem
        menuStageThree = New ToolStripMenuItem
        menuStageFour = New ToolStripMenuItem
        menuStageAfr = New ToolStripMenuItem
        menuHeaterControl = New ToolStripMenuItem
        menuWaterMethControl = New ToolStripMenuItem
        menuWheelieControl = New ToolStripMenuItem


        With menuTuning
            .Text = "Tuning/Configuration"
        End With
        With menuConfig
            .Text = "Input Config"
            .ShowShortcutKeys = True
            .ShortcutKeys = Keys.C Or Keys.Control
        End With
        With menuStageOne
            .Text = "Output 1"
            .ShowShortcutKeys = True
            ' Output shortcuts follow Ctrl plus a digit: 1 to 4 for the outputs, 5 for AFR, 6
            ' heater, 7 water/meth and 8 wheelie.
            .ShortcutKeys = Keys.D1 Or Keys.Control
        End With
        With menuStageTwo
            .Text = "Output 2"
            .ShowShortcutKeys = True
            .ShortcutKeys = Keys.D2 Or Keys.Control
        End With
        With menuStageAfr
            .Text = "AFR Control"
            .ShowShortcutKeys = True
            .ShortcutKeys = Keys.D5 Or Keys.Control
        End With
        With menuStageThree
            .Text = "Output 3"
            .ShowShortcutKeys = True
            .ShortcutKeys = Keys.D3 Or Keys.Control
        End With
        With menuStageFour
            .Text = "Output 4"
            .ShowShortcutKeys = True
            .ShortcutKeys = Keys.D4 Or Keys.Control
        End With
        With menuHeaterControl
            .Text = "Heater Control"
            .ShowShortcutKeys = True
            .ShortcutKeys = Keys.D6 Or Keys.Control
        End With

        With menuWaterMethControl
            .Text = "Water/Meth Control"
            .ShowShortcutKeys = True
            .ShortcutKeys = Keys.D7 Or Keys.Control
        End With
        With menuWheelieControl
            .Text = "Wheelie Control"
            .ShowShortcutKeys = True
            .ShortcutKeys = Keys.D8 Or Keys.Control
        End With
        '>>>Tuning Section
        menuTuning.DropDownItems.AddRange(New ToolStripItem() {menuConfig, menuStageOne, menuStageTwo, menuStageThree, menuStageFour, menuStageAfr, menuHeaterControl, menuWaterMethControl, menuWheelieControl})

        '-----------------------
        'Display menu
        menuDisplay = New ToolStripMenuItem
        menuData = New ToolStripMenuItem

        With menuDisplay
            .Text = "Display"
        End With

        With menuData
            .Text = "Data Window"
            .ShowShortcutKeys = True
            ' Alt+D opens the data window. Ctrl+D is taken by Output Diagnostics.
            .ShortcutKeys = Keys.D Or Keys.Alt
        End With


        '>>>Display Section
        menuDisplay.DropDownItems.AddRange(New ToolStripItem() {menuData})


        '-----------------------
        'dataacq menu
        menuDataAcq = New ToolStripMenuItem
        menuDataAcqSetup = New ToolStripMenuItem
        menuDataAcqView = New ToolStripMenuItem

        '>>>dataacq Section
        menuDataAcq.DropDownItems.AddRange(New ToolStripItem() {menuDataAcqSetup, menuDataAcqView})

        'menuDataAcqSetup
        menuDataAcq.Text = "&Data Acquisition"

        menuDataAcqSetup.Text = "Setup/View Data"

        menuDataAcqView.Text = "View Data"

        ' openDataAcqSetup and openPlot take no parameters. VB relaxed delegate conversion still
        ' lets them serve as Click handlers, and the same holds for the other open* handlers wired
        ' below.
        AddHandler menuDataAcqSetup.Click, AddressOf openDataAcqSetup
        AddHandler menuDataAcqView.Click, AddressOf openPlot
        ' View Data is hidden, and its handler openPlot has an empty body.
        menuDataAcqView.Visible = False

        '-----------------------
        'help menu
        menuHelp = New ToolStripMenuItem
        menuAbout = New ToolStripMenuItem
        menuUploadCode = New ToolStripMenuItem
        menuUploadDisplayCode = New ToolStripMenuItem
        ' menuExtra starts with the caption Extra. CheckForCommandLineArgs, called from Load,
        ' renames it Reset Data and shows it only when test mode was requested.
        menuExtra = New ToolStripMenuItem

        menuHelp.Text = "&Help"

        menuUploadCode.Text = "Update MAX5 Firmware"
        menuUploadDisplayCode.Text = "Update Display Firmware"

        menuAbout.Text = "&About"
        ' This replaces the &Data Acquisition caption set above, so the final menu caption has no
        ' Alt access key.
        menuDataAcq.Text = "Data Acquisition"


        menuExtra.Text = "Extra"
        '>>>Help Sections
        menuHelp.DropDownItems.AddRange(New ToolStripItem() {menuUploadCode, menuUploadDisplayCode, menuAbout, menuExtra})

        ' F12 starts the firmware update. It is the only shortcut here that uses neither Ctrl nor
        ' Alt.
        menuUploadCode.ShortcutKeys = Keys.F12

        'Add all the menus
        myMenuStrip.Items.AddRange(New ToolStripItem() {menuFile, menuController, menuTuning, menuDisplay, menuDataAcq, menuHelp})

        'Add menu actions
        AddHandler menuExit.Click, AddressOf menuExit_click
        AddHandler menuUploadCode.Click, AddressOf menuUploadCode_click
        AddHandler menuUploadDisplayCode.Click, AddressOf menuUploadDisplayCode_click
        AddHandler menuAbout.Click, AddressOf menuAbout_click
        ' Menu clicks and setupAllWindows both open windows through the same open* methods, so a
        ' change to one of those methods affects both paths.
        AddHandler menuStageOne.Click, AddressOf openStageOne
        AddHandler menuStageTwo.Click, AddressOf openStageTwo
        AddHandler menuFindEcu.Click, AddressOf findTheEcu_click
        AddHandler menuDiagnostics.Click, AddressOf menuDiagnostics_click
        AddHandler menuAdvDiagnostics.Click, AddressOf menuAdvDiagnostics_click
        AddHandler menuConfig.Click, AddressOf openConfig
        AddHandler menuData.Click, AddressOf openData
        AddHandler menuStageThree.Click, AddressOf openStageThree
        AddHandler menuStageFour.Click, AddressOf openStageFour
        AddHandler menuStageAfr.Click, AddressOf openStageAfr
        AddHandler menuHeaterControl.Click, AddressOf openHeaterControl
        AddHandler menuWaterMethControl.Click, AddressOf openWaterMethControl
        AddHandler menuWheelieControl.Click, AddressOf openWheelieControl
        ' Save and Open from the menu share their code with the toolbar buttons
        ' SaveToolStripButton and OpenToolStripButton.
        AddHandler menuSave.Click, AddressOf menuSave_click
        AddHandler menuOpen.Click, AddressOf menuOpen_click
        AddHandler menuImport.Click, AddressOf menuImport_click
        AddHandler menuImportFromDataAcq.Click, AddressOf menuImportFromDataAcq_click
        AddHandler menuExtra.Click, AddressOf menuExtra_click
        '------------------------------------------------------------------------------------
        'Setup Child forms
        'Win 1
        Me.frmStageOne.MdiParent = Me
        ' Each child window is parented to this MDI container and hidden. setupAllWindows later
        ' reopens those whose saved open flag is set.
        Me.frmStageOne.Visible = False
        'Win 2
        Me.frmStageTwo.MdiParent = Me
        Me.frmStageTwo.Visible = False
        'Win 3
        Me.frmStageThree.MdiParent = Me
        Me.frmStageThree.Visible = False
        'Win 4
        Me.frmStageFour.MdiParent = Me
        Me.frmStageFour.Visible = False
        'Win 5
        Me.frmStageAfr.MdiParent = Me
        Me.frmStageAfr.Visible = False
        'Config Window
        frmConfig.MdiParent = Me
        frmConfig.Visible = False
        'Data Window
        frmData.MdiParent = Me
        frmData.Visible = False
        'Water Meth Control Window
        frmWaterMethControl.MdiParent = Me
        frmWaterMethControl.Visible = False
        'Wheelie Control Window
        frmWheelieControl.MdiParent = Me
        frmWheelieControl.Visible = False
        'Heater Control Window
        frmHeaterControl.MdiParent = Me
        frmHeaterControl.Visible = False
        'Data Acq Setup Window
        frmDataAcqSetup.MdiParent = Me
        ' frmConfig, frmData and the other windows from here on are VB default instances, so the
        ' same form object serves until it is disposed.
        frmDataAcqSetup.Visible = False
        'Data Acq View Window
        frmPlot.MdiParent = Me
        frmPlot.Visible = False

        'Form Progress Window
        frmProgress.MdiParent = Me
        frmProgress.Visible = False

        'Advanced Diagnostics Window
        frmAdvancedDiagnostics.MdiParent = Me
        frmAdvancedDiagnostics.Visible = False

        '------------------------------------------------------------------------------------
        'Setup Status Strip
        myStatusStrip = New StatusStrip
        Me.Controls.Add(myStatusStrip)
        'Online/offline state
        statusOnline = New ToolStripStatusLabel
        With statusOnline
            .Text = "Offline"
            .BorderStyle = Border3DStyle.Etched
        End With

        'OverCurrent
        statusOverCurrent = New ToolStripStatusLabel
        With statusOverCurrent
            .Text = "OverCurrent"
            .BorderStyle = Border3DStyle.Etched
            .BackColor = Color.Yellow
            .ForeColor = Color.Black
            ' Clicking the overcurrent label lists the affected outputs and offers to reset their
            ' counters through overCurrentMsg.
            AddHandler .Click, AddressOf statusOverCurrentClick
        End With

        'DataAcq State
        statusDataAcq = New ToolStripStatusLabel
        With statusDataAcq
            .Text = "DataAcq"
            .BorderStyle = Border3DStyle.Etched
            AddHandler .Click, AddressOf statusOverCurrentClick
        End With

        'Battery Voltage State
        statusBattery = New ToolStripStatusLabel
        With statusBattery
            .Text = "Battery Voltage"
            .BorderStyle = Border3DStyle.Etched
            .TextAlign = ContentAlignment.MiddleRight
            .Spring = False
        End With

        'board temperature
        statusBoardTemperature = New ToolStripStatusLabel
        With statusBoardTemperature
            .Text = "MAX5 Temperature"
            .BorderStyle = Border3DStyle.Etched
            .TextAlign = ContentAlignment.MiddleRight
            ' Spring lets the temperature label take up the spare width. That pushes the battery
            ' label, which comes after it in the AddRange order, against the right edge.
            .Spring = True
        End With
        'Add all the blocks to the status bar
        myStatusStrip.Items.AddRange(New ToolStripItem() {statusOnline, statusOverCurrent, statusDataAcq, statusBoardTemperature, statusBattery})

        myTimer = New Timer
        ' The timer is not started here. updateStatusBar turns it on only when the controller is
        ' online and not in boot mode.
        myTimer.Interval = 500
        AddHandler myTimer.Tick, AddressOf myTimer_tick
        ' This first paint runs while ecuOnline is still false, so the strip shows Offline and the
        ' timer stays off.
        updateStatusBar()

        'used for delays
        delayTimer = New Timer
        ' Delay sets the interval on each call before enabling this timer.
        AddHandler delayTimer.Tick, AddressOf delayTimer_tick

        '------------------------------------------------------------------------------------
        'Set up tool bar
        With ToolStrip3
            .Width = 200
            ' ToolStrip3 is made tall enough to cover both the menu strip and ToolStrip1 and is
            ' placed at the top-right corner. frmMain_Resize keeps its Left in step with the
            ' client width.
            .Height = ToolStrip1.Height + myMenuStrip.Height - 1
            .BackColor = ToolStrip1.BackColor
            .Left = Me.ClientSize.Width - ToolStrip3.Width
            .Top = 0
        End With

        '------------------------------------------------------------------------------------
        'set up tool bar buttons
        With ToolStripLabel1
            .Text = " "
            ' Image 7 is shown only until the idle image 8 is assigned a few lines below. While
            ' online, updateAnimation cycles through images 0 to 7.
            .Image = myImageList.Images(7)
            .Height = ToolStrip3.Height
            .Width = .Height
        End With

        With ToolStripLabel2
            .Text = " "
            .AutoSize = True
        End With

        With ToolStripLabel3
            .Text = " "
            .AutoSize = True
        End With
        With ToolStripLabel4
            .Text = " "
            .AutoSize = True
        End With

        With ToolStripButton1
            .AutoSize = True
            .BackColor = Color.Black
            .ForeColor = Color.Yellow
            ' ToolStripButton1 sends the data with frmCom.saveData. updateStatusBar sets it
            ' invisible on every repaint.
            .Text = "Save Data" + vbCrLf + "To The Controller"
            .Height = ToolStrip3.Height
            AddHandler .Click, AddressOf saveButtonClick
        End With
        With ToolStripButton2
            .AutoSize = True
            .BackColor = Color.Black
            .ForeColor = Color.Yellow
            .Text = "Find" + vbCrLf + "The Controller"
            .Height = ToolStrip3.Height
            ' This button searches without a confirmation prompt, unlike the Find Controller menu
            ' item.
            AddHandler .Click, AddressOf findEcubuttonClick
        End With
        'Add animation
        ToolStripLabel1.Image = myImageList.Images(8)
        ' The strip width is the sum of the widths of its six items.
        ToolStrip3.Width = (ToolStripButton1.Width + ToolStripLabel1.Width + ToolStripLabel2.Width + ToolStripLabel3.Width + ToolStripButton2.Width + ToolStripLabel4.Width)
    End Sub


    '----------------------------------------------------------------------------------------
    '----------------------------------------------------------------------------------------
    '----------------------------------------------------------------------------------------
    Private Sub updateAnimation()
        ' While online, the animation moves one frame per poll tick through images 0 to 7 and then
        ' wraps. For example, a counter of 7 shows frame 7 and resets to 0, so frame 0 shows on
        ' the next tick. Offline shows image 8 and resets the counter, so the next connection
        ' starts at frame 0.
        If Not frmGlobal.ecuOnline Then
            ToolStripLabel1.Image = myImageList.Images(8)
            frmGlobal.animationLoopCounter = 0
        Else
            ToolStripLabel1.Image = myImageList.Images(frmGlobal.animationLoopCounter)
            If frmGlobal.animationLoopCounter = 7 Then
                frmGlobal.animationLoopCounter = 0
            Else
                frmGlobal.animationLoopCounter += 1
            End If
        End If
    End Sub

    '----------------------------------------------------------------------------------------
    '----------------------------------------------------------------------------------------
    '----------------------------------------------------------------------------------------
    Private Sub myTimer_tick(ByVal sender As Object, ByVal e As EventArgs)

        'stop timer while we check for dialog
        myTimer.Enabled = False

        '--------------------------------- put any clock routines here
        If Not frmGlobal.waitForBytesFlag Then           '<- MAX3_4
            ' When frmGlobal.waitForBytesFlag is set, this tick skips the whole poll and the child
            ' refreshes inside this block, but the stage graph refreshes further down still run. A
            ' stopped timer cannot fire again while a modal message box raised during the tick is
            ' open.
            Dim result As Boolean

            ' The reads run in order and stop at the first failure: readRealTime, then
            ' readRealTimeSensors, then readRealTime2 only while the advanced diagnostics window
            ' is visible. result ends false if any step failed.
            result = frmCom.readRealTime()
            If result = True Then
                result = frmCom.readRealTimeSensors()
            End If
            If frmAdvancedDiagnostics.Visible = True Then
                If result = True Then
                    result = frmCom.readRealTime2()
                    ' The advanced window is refreshed only when readRealTime2 was attempted,
                    ' which means both earlier reads succeeded.
                    frmAdvancedDiagnostics.updateForm()
                End If
            End If

            If result = False Then
                ' The loss message appears only on the change from online to offline, so later
                ' failed polls stay silent. updateStatusBar runs before the modal message so the
                ' strip already reads Offline while it is open.
                If frmGlobal.ecuOnline Then
                    frmGlobal.ecuOnline = False                 '<- MAX3_4
                    updateStatusBar()
                    myMsgBox("Controller connection lost!", myMsgBoxType.Critical)
                End If
                frmGlobal.ecuOnline = False
            Else
                ' A good poll marks the controller online even if it had been offline.
                frmGlobal.ecuOnline = True
                ' Any nonzero systemError goes to updateSystemError, which acts only on the power
                ' and lockout bits and can set the program offline again.
                If frmGlobal.realTimeData.systemError > 0 Then
                    updateSystemError()
                End If
            End If

            ' When online, updateStatusBar re-enables myTimer. When offline, it keeps it disabled,
            ' and the restart check below then does nothing either.
            updateStatusBar()
            updateAnimation()

            'Update the data window
            If frmData.Visible = True Then
                ' The child refreshes in this block run on every attempted poll, including a
                ' failed one, using whatever realTimeData then holds.
                frmData.updateForm()
            End If

            'Update the waypoint grid
            If frmConfig.Visible = True Then
                frmConfig.updateRealTime()
            End If
            'Update the diagnostics window
            If frmDiagnostics.Visible Then
                frmDiagnostics.updateWindow()
            End If

            'Update the wheelie graph
            If frmWheelieControl.Visible Then
                frmWheelieControl.updateGraph()
            End If

            'update heater control
            If frmHeaterControl.Visible Then
                frmHeaterControl.updateForm()
            End If
        End If

        'auto restart timer if in Online
        If frmGlobal.ecuOnline Then myTimer.Enabled = True

        'MAX4
        'update Percent and ramp 
        If frmStageOne.Visible Then
            ' The stage graphs refresh on every tick that fires, whether or not the poll ran. Once
            ' the program is offline the timer stays stopped, so these refreshes stop too.
            frmStageOne.updateGraph()
        End If
        If frmStageTwo.Visible Then
            frmStageTwo.updateGraph()
        End If
        If frmStageThree.Visible Then
            frmStageThree.updateGraph()
        End If
        If frmStageFour.Visible Then
            frmStageFour.updateGraph()
        End If
        If frmStageAfr.Visible Then
            frmStageAfr.updateGraph()
        End If
        If frmWaterMethControl.Visible Then
            frmWaterMethControl.updateGraph()
        End If

        If frmDataAcqSetup.Visible Then
            frmDataAcqSetup.updateForm()
        End If


    End Sub

    '----------------------------------------------------------------------------------------
    '----------------------------------------------------------------------------------------
    '----------------------------------------------------------------------------------------
    Private Sub updateSystemError()

        ' One message is built from two bits of systemError, and any other bit is ignored here.
        ' For example, a value with both SYSTEM_ERROR_POWER_BIT and SYSTEM_ERROR_LOCKOUT_BIT set
        ' shows the +5V text followed by the output-time text in a single dialog.
        Dim tempMsg As String = ""
        Dim outputMsg As String = ""
        Dim fiveVoltMsg As String = ""

        If ((frmGlobal.realTimeData.systemError) And frmGlobal.SYSTEM_ERROR_POWER_BIT) <> 0 Then
            fiveVoltMsg = "System Lockout due to +5V sensor supply short circuit. " + vbCrLf + "Please check your wiring." + vbCrLf + vbCrLf
        End If
        If ((frmGlobal.realTimeData.systemError) And frmGlobal.SYSTEM_ERROR_LOCKOUT_BIT) <> 0 Then
            outputMsg = "System LockOut due to output on time (>150sec)!" + vbCrLf + "Please cycle the power."
        End If
        If fiveVoltMsg <> "" Or outputMsg <> "" Then
            updateStatusBar()
            ' The poll timer is stopped before the modal message so no tick runs while it is open.
            ' Because ecuOnline ends false, myTimer_tick does not restart the timer afterwards.
            myTimer.Enabled = False
            tempMsg = fiveVoltMsg + outputMsg
            myMsgBox(tempMsg, myMsgBoxType.Critical)
            Call closeAllWindows()
            frmGlobal.ecuOnline = False
        End If
    End Sub

    '----------------------------------------------------------------------------------------
    '----------------------------------------------------------------------------------------
    '----------------------------------------------------------------------------------------
    Public Sub updateStageUnits()
        'called after calibration selctec/changed

        If frmStageOne.Visible Then frmStageOne.loadData()
        ' Only stage windows that are visible reload their data. Hidden stage windows are not
        ' touched here.
        If frmStageTwo.Visible Then frmStageTwo.loadData()
        If frmStageThree.Visible Then frmStageThree.loadData()
        If frmStageFour.Visible Then frmStageFour.loadData()
        If frmStageAfr.Visible Then frmStageAfr.loadData()

    End Sub

    '----------------------------------------------------------------------------------------
    '----------------------------------------------------------------------------------------
    '----------------------------------------------------------------------------------------
    Private Sub saveButtonClick(ByVal sender As System.Object, ByVal e As System.EventArgs)
        ' The whole save to the controller is done by frmCom.saveData. This form only forwards the
        ' click.
        frmCom.saveData()

    End Sub

    '----------------------------------------------------------------------------------------
    '----------------------------------------------------------------------------------------
    '----------------------------------------------------------------------------------------
    Private Sub statusOverCurrentClick(ByVal sender As Object, ByVal e As EventArgs)
        ' This click handler is shared by the overcurrent label and the data acquisition label.
        Call overCurrentMsg()
    End Sub

    Private Sub overCurrentMsg()
        Dim errorMsg As String
        Dim reply As MsgBoxResult
        ' Outputs are listed from solenoidOverCurrentCounter entries 0 to 3 that are above zero,
        ' and the heater from heaterOverCurrentFlag. errorMsg already holds the heading, so every
        ' entry after Output #1 gets a line break in front of it.
        errorMsg = "The following outputs have had an over current:" + vbCrLf + vbCrLf
        If frmGlobal.realTimeData.solenoidOverCurrentCounter(0) > 0 Then
            errorMsg += "Output #1"
        End If
        If frmGlobal.realTimeData.solenoidOverCurrentCounter(1) > 0 Then
            If errorMsg <> "" Then
                errorMsg += vbCrLf
            End If
            errorMsg += "Output #2"
        End If
        If frmGlobal.realTimeData.solenoidOverCurrentCounter(2) > 0 Then
            If errorMsg <> "" Then
                errorMsg += vbCrLf
            End If
            errorMsg += "Output #3"
        End If
        If frmGlobal.realTimeData.solenoidOverCurrentCounter(3) > 0 Then
            If errorMsg <> "" Then
                errorMsg += vbCrLf
            End If
            errorMsg += "Output #4"
        End If
        If frmGlobal.realTimeData.heaterOverCurrentFlag > 0 Then
            If errorMsg <> "" Then
                errorMsg += vbCrLf
            End If
            errorMsg += "Heater"
        End If

        errorMsg += vbCrLf + vbCrLf
        errorMsg += "Press OK to clear then."

        ' myMsgBox returns a myMsgBoxAnswer. It is cast to MsgBoxResult here, and only a value
        ' equal to MsgBoxResult.Ok sends frmCom.resetOverCurrent.
        reply = CType(myMsgBox(errorMsg, myMsgBoxType.Ok), MsgBoxResult)
        If reply = MsgBoxResult.Ok Then
            frmCom.resetOverCurrent()
        Else
            Exit Sub
        End If
    End Sub

    ''' <summary>
    ''' Repaints the status strip and toolbar, and also starts or stops myTimer and enables or
    ''' disables the tuning menus. There are three states. Online and running: green, live readings,
    ''' timer on, menus on. Online in boot mode: cyan, readings hidden, timer off, menus off.
    ''' Offline: red, readings hidden, timer off, menus on.
    ''' </summary>
    Public Sub updateStatusBar()
        Dim displayOverCurrentFlag As Boolean = True
        Dim showDataAcqFlag As Boolean = True
        Dim overCurrentString As String = ""

        If frmGlobal.ecuOnline Then

            ' The debug-mode warning appears once per connection. This clears
            ' checkEcuDebugModeFlag, and only FindEcu and CheckForCommandLineArgs set it again.
            If frmGlobal.realTimeData.ecuInDebugMode > 0 Then
                If frmGlobal.checkEcuDebugModeFlag Then
                    frmGlobal.checkEcuDebugModeFlag = False
                    myMsgBox("The ECU is in Debug Mode. Please remove before release!", myMsgBoxType.Critical)
                End If
            End If

            ' Boot mode matters only while online. Offline takes the red branch whatever
            ' ecuInBootModeFlag holds.
            If frmGlobal.ecuInBootModeFlag = False Then
                'System OK
                statusOnline.Text = "    Online    "
                statusOnline.BackColor = Color.Lime

                With statusBattery
                    .Visible = True
                    ' The battery voltage is shown with one decimal, so 12.63 prints as 12.6. The
                    ' temperature uses F0, so 98.4 prints as 98.
                    .Text = "Battery Voltage " + frmGlobal.realTimeData.batteryVoltage.cal.ToString("F1")
                End With

                With statusBoardTemperature
                    .Visible = True
                    .Text = ("MAX5 Temperature " + frmGlobal.realTimeData.systemTemperature.cal.ToString("F0")) & frmGlobal.myDegChar & "F"
                End With
                ' While online, the active tune's button turns green on each repaint.
                setTuneButtonColor(frmGlobal.engineData.tuneIndex)
                displayOverCurrentFlag = False
                ' The overcurrent label shows when any of the four solenoid counters or the heater
                ' counter is nonzero. For example, counters 0, 2, 0, 0 with a heater counter of 0
                ' make it visible.
                For i As Integer = 0 To 3
                    If (frmGlobal.realTimeData.solenoidOverCurrentCounter(i) > 0) Then
                        displayOverCurrentFlag = True
                    End If
                Next
                If frmGlobal.realTimeData.heaterOverCurrentCounter > 0 Then
                    displayOverCurrentFlag = True
                End If

                If displayOverCurrentFlag = True Then
                    statusOverCurrent.Visible = True
                    overCurrentString += "Over Current - (click to view)"
                    statusOverCurrent.Text = overCurrentString
                Else
                    statusOverCurrent.Visible = False
                End If

                ' This branch, online and not in boot mode, is the only place in updateStatusBar
                ' that turns the poll timer on.
                myTimer.Enabled = True
                enableMenus(True)
                ' This sets the idle image. When called from myTimer_tick, updateAnimation
                ' replaces it with the current frame straight afterwards.
                ToolStripLabel1.Image = myImageList.Images(8)
                statusDataAcq.Visible = True
            Else
                'system controller locked out
                statusOnline.Text = " Boot Load Mode "
                statusOnline.BackColor = Color.Cyan
                myTimer.Enabled = False
                enableMenus(False)
                statusBoardTemperature.Visible = False
                statusBattery.Visible = False
                statusOverCurrent.Visible = False
                statusDataAcq.Visible = False
                displayOverCurrentFlag = False
                ' Clearing showDataAcqFlag hides the data acquisition label below even though
                ' ecuOnline is true.
                showDataAcqFlag = False
            End If

            ToolStripLabel1.Visible = True


        Else
            ' ECU is offline
            ToolStripLabel1.Image = myImageList.Images(8)
            ' Going offline stops polling. Only a later online repaint, reached through FindEcu or
            ' a good poll, turns the timer back on.
            myTimer.Enabled = False
            statusBoardTemperature.Visible = False
            statusOverCurrent.Visible = False
            statusBattery.Visible = False


            statusOnline.Text = "    Offline    "
            statusOnline.BackColor = Color.Red
            ' Menus stay enabled offline, so data loaded from a file can still be opened in the
            ' tuning windows.
            enableMenus(True)
            ' Offline, setTuneButtonColor sets all three tune buttons to the plain control colour.
            setTuneButtonColor(frmGlobal.engineData.tuneIndex)

        End If

        ' ToolStripButton1, the save-to-controller button, is hidden in every state.
        ToolStripButton1.Visible = False

        Dim DataAcqString As String = ""
        ' dataAcqEvent is mapped to a readable state. Any code outside 0 to 10 shows Unknown. For
        ' example, 3 produces " Data Acquisition: Running " on the label.
        Select Case frmGlobal.realTimeData.dataAcqEvent
            Case 0
                DataAcqString = "Hardware Failure "
            Case 3
                DataAcqString = "Running "
            Case 10
                DataAcqString = "Format "
            Case 1
                DataAcqString = "Init "
            Case 2
                DataAcqString = "Armed "
            Case 4
                DataAcqString = "Stop "
            Case 5
                DataAcqString = "Error "
            Case 6
                DataAcqString = "Off "
            Case 7
                DataAcqString = "Wait for Sub Sector Erase "
            Case 8
                DataAcqString = "Wait for Erase "
            Case 9
                DataAcqString = "Marker "
            Case Else
                DataAcqString = "Unknown "
        End Select

        ' Offline always hides the label. Online it shows unless the boot-mode branch cleared
        ' showDataAcqFlag.
        If Not frmGlobal.ecuOnline Then
            statusDataAcq.Text = ""
            statusDataAcq.Visible = False
        Else
            If showDataAcqFlag Then
                statusDataAcq.Text = " Data Acquisition: " + DataAcqString
                statusDataAcq.Visible = True
            Else
                statusDataAcq.Visible = False
            End If
        End If

    End Sub


    ''' <summary>
    ''' Only the configuration, stage and data-window items are switched. Heater, water/meth,
    ''' wheelie and the other menus keep their state, and setupMenus decides visibility separately.
    ''' </summary>
    Private Sub enableMenus(ByVal myFlag As Boolean)
        menuConfig.Enabled = myFlag
        menuStageOne.Enabled = myFlag
        menuStageTwo.Enabled = myFlag
        menuStageThree.Enabled = myFlag
        menuStageFour.Enabled = myFlag
        menuStageAfr.Enabled = myFlag
        menuData.Enabled = myFlag


    End Sub

    '=============================================================================================
    '   for testing
    '=============================================================================================
    Private Sub openTest()
    End Sub

    '=============================================================================================
    Private Sub openConfig()
        ' Every open* method follows this pattern: the child's setupWindow, then BringToFront over
        ' the other MDI children. Menu clicks and setupAllWindows both call them.
        With frmConfig
            .setupWindow()
            .BringToFront()
        End With
    End Sub

    Private Sub openStageOne()
        frmStageOne.setupWindow()
        frmStageOne.BringToFront()
    End Sub

    ''' <summary>
    ''' A single controller has no Output 2 window. If the current tune still has stage index 1
    ''' enabled, a warning is shown, and the saved open flag is cleared so setupAllWindows stops
    ''' trying to reopen it.
    ''' </summary>
    Private Sub openStageTwo()
        If (frmGlobal.engineData.controllerType = frmGlobal.CONTROLLER_TYPE_SINGLE) Then
            If (frmGlobal.engineData.stage(1, frmGlobal.engineData.tuneIndex).enable > 0) Then
                ' Only the stage for the active tune, engineData.tuneIndex, is checked here.
                myMsgBox("Do not configure Stage 2 when using a single 120 Amp stage!", myMsgBoxType.Critical)
            End If
            frmGlobal.saveWindow(frmGlobal.frmStageTwoWindowNumber).open = False
        Else
            frmStageTwo.setupWindow()
            frmStageTwo.BringToFront()
        End If
    End Sub

    Private Sub openWaterMethControl()
        frmWaterMethControl.setupWindow()
        frmWaterMethControl.BringToFront()
    End Sub

    Private Sub openHeaterControl()
        frmHeaterControl.SetupWindow()
        frmHeaterControl.BringToFront()
    End Sub

    Private Sub openWheelieControl()
        frmWheelieControl.setupWindow()
        frmWheelieControl.BringToFront()
    End Sub

    Private Sub openStageThree()
        frmStageThree.setupWindow()
        frmStageThree.BringToFront()
    End Sub

    ''' <summary>
    ''' With stage4Type equal to STAGE_TYPE_SINGLE the Output 4 window opens. Any other type opens
    ''' the water/meth window instead, which also covers setupAllWindows restoring the Output 4
    ''' entry.
    ''' </summary>
    Private Sub openStageFour()
        If frmGlobal.engineData.stage4Type = frmGlobal.STAGE_TYPE_SINGLE Then
            frmStageFour.setupWindow()
            frmStageFour.BringToFront()
        Else
            openWaterMethControl()

        End If
    End Sub

    Private Sub openStageAfr()
        frmStageAfr.setupWindow()
        frmStageAfr.BringToFront()
    End Sub

    '=============================================================================================
    Private Sub openData()
        With frmData
            .setupWindow()
            .BringToFront()
        End With
    End Sub

    Private Sub openDataAcqSetup()
        'setup Window
        frmDataAcqSetup.SetupWindow()
        frmDataAcqSetup.BringToFront()
    End Sub

    ''' <summary>
    ''' The body is empty. View Data is hidden in setupForm, and setupAllWindows never opens the
    ''' plot window.
    ''' </summary>
    Public Sub openPlot()
        'MAX5: view data is done offline from explorer.
    End Sub

    '----------------------------------------------------------------------------------------
    '----------------------------------------------------------------------------------------
    '----------------------------------------------------------------------------------------
    Private Sub OpenToolStripButton_Click(ByVal sender As Object, ByVal e As System.EventArgs) Handles OpenToolStripButton.Click
        openEcuFile(False)

    End Sub

    Private Sub menuOpen_click(ByVal sender As Object, ByVal e As System.EventArgs)
        openEcuFile(False)
    End Sub

    Private Sub menuImport_click(ByVal sender As Object, ByVal e As System.EventArgs)
        ' Import passes True, so ReadDataFromFile accepts major-version-1 files. Open passes
        ' False, and such files come back as FILE_STATE_MAX_4.
        openEcuFile(True)

    End Sub

    Private Sub menuImportFromDataAcq_click(ByVal sender As Object, ByVal e As System.EventArgs)
        importFromDataAcq()
    End Sub

    ''' <summary>
    ''' Asks for a tune file and stores its folder in tuneDirectory, which seeds later dialogs and
    ''' is saved in the config file. The file is read from offset 0 into engineData and the result
    ''' goes to checkFileState. Cancel returns with nothing changed.
    ''' </summary>
    Private Sub openEcuFile(Optional ByVal myFlag As Boolean = False)
        Dim filePath As String
        Dim readState As Byte

        Dim openFileDialog1 As New OpenFileDialog()

        ' tuneDirectory is shared by Open, Save and both import dialogs, so whichever was used
        ' last sets the starting folder for all of them.
        openFileDialog1.InitialDirectory = frmGlobal.tuneDirectory
        openFileDialog1.Filter = "nxd Files (*.nxd)|*.nxd|All Files (*.*)|*.*"

        If openFileDialog1.ShowDialog(Me) = DialogResult.OK Then
            filePath = openFileDialog1.FileName
            frmGlobal.tuneDirectory = System.IO.Path.GetDirectoryName(filePath)

            readState = ReadDataFromFile(filePath, myFlag, 0)

            checkFileState(readState)
        Else
            Exit Sub
        End If

    End Sub

    ''' <summary>
    ''' Handles every read outcome. Out-of-range values are reset and windows rebuilt first, so the
    ''' loaded data is on screen before any prompt. A good file while online asks whether to send
    ''' it: Yes sends it and reconnects, No sets ecuOnline false. FILE_STATE_UNKNOWN produces no
    ''' message.
    ''' </summary>
    Private Sub checkFileState(ByVal state As Byte)
        Dim reply As myMsgBoxAnswer

        checkForBadData()
        setupAllWindows()

        ' The send prompt is offered only for the two good states. An error state skips it and is
        ' handled by the Select Case below.
        If state = FILE_STATE_GOOD Or state = FILE_STATE_MAX_4_GOOD Then
            ' MAX5 file ok or converted Max4 file is ok
            If state = FILE_STATE_MAX_4_GOOD Then
                myMsgBox("Data Imported from a MAX4 file. Please check all settings!", myMsgBoxType.Ok)
            End If
            If frmGlobal.ecuOnline Then
                ' A file loaded while offline is not offered for sending. It stays local until the
                ' data is sent by some other means.
                reply = myMsgBox("Send Data to the Controller?", myMsgBoxType.YesNo)

                If reply = myMsgBoxAnswer.Yes Then
                    ' Child windows are hidden before the write. After a 10 ms pause,
                    ' frmCom.findTheEcu runs the controller search again.
                    closeAllWindows()
                    sendDataToECU()
                    DelayMs(10)
                    frmCom.findTheEcu(False)
                Else
                    ' Declining leaves the controller with its own data and the program offline,
                    ' showing the file's contents.
                    frmGlobal.ecuOnline = False
                End If
            End If
        End If

        Select Case state
            ' Both error states force offline and repaint the strip before the message.
            Case FILE_STATE_ERROR
                frmGlobal.ecuOnline = False
                updateStatusBar()
                reply = myMsgBox("Data Error!", myMsgBoxType.Critical)
            Case FILE_STATE_MAX_4_BAD
                frmGlobal.ecuOnline = False
                updateStatusBar()
                reply = myMsgBox("Data Error!", myMsgBoxType.Critical)
            Case FILE_STATE_UNKNOWN

            Case FILE_STATE_MAX_4
                ' A version-1 file opened through Open is refused here, and engineData is left as
                ' it was, because ReadDataFromFile did not read past the version bytes.
                myMsgBox("This is a MAX4 file! Please use Import File.", myMsgBoxType.Ok)
        End Select

        ' setupAllWindows runs a second time so the windows reflect any change to ecuOnline made
        ' above.
        setupAllWindows()
        updateStatusBar()

    End Sub

    ''' <summary>
    ''' Writes all local settings to the controller in a fixed order. First the config; then, for
    ''' each of tunes 0 to 2, the tune is selected and stages 0 to 4 are written; then tune 0 is
    ''' selected again; then water/meth, wheelie and user data. After the first failure writeOk
    ''' skips every later write, but the tune selections still go out. For example, if writeStage(2,
    ''' 1) fails, nothing after it is written.
    ''' </summary>
    Private Sub sendDataToECU()

        Dim writeOk As Boolean = True
        Dim tuneIndex As Byte

        ' The config goes first. loadAllData reads it only after the stages.
        writeOk = com.writeConfig()      'send all configuration info
        For tuneIndex = 0 To 2    'send all three tuneIndexes
            ' The stage writes for each tune follow the selection of that tune.
            If writeOk Then frmCom.manageTune(frmGlobal.MANAGE_TUNE_COMMAND_LOAD, tuneIndex) 'Set up and select the tuneIndex
            If writeOk Then writeOk = com.writeStage(0, tuneIndex)       'send all 5 stages
            If writeOk Then writeOk = com.writeStage(1, tuneIndex)
            If writeOk Then writeOk = com.writeStage(2, tuneIndex)
            If writeOk Then writeOk = com.writeStage(3, tuneIndex)
            If writeOk Then writeOk = com.writeStage(4, tuneIndex)
        Next
        ' After writing, tune 0 is the active tune both on the controller and in
        ' engineData.tuneIndex, whatever was selected before.
        tuneIndex = 0
        frmCom.manageTune(frmGlobal.MANAGE_TUNE_COMMAND_LOAD, tuneIndex)  'Set up and select the tuneIndex
        frmGlobal.engineData.tuneIndex = tuneIndex
        setTuneButtonColor(tuneIndex)
        If writeOk Then writeOk = com.writeWaterMeth()
        If writeOk Then writeOk = com.writeWheelie()
        If writeOk Then writeOk = com.writeUser()
        ' Any failed write gives a single message. No partial result is reported and the
        ' connection state is not changed here.
        If Not writeOk Then
            myMsgBox("Data Write Error!", myMsgBoxType.Critical)

            Exit Sub
        End If

    End Sub

    Private Sub SaveToolStripButton_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles SaveToolStripButton.Click
        getSaveFileNameAndSaveFile()
    End Sub

    ''' <summary>
    ''' Cancel leaves both the file and tuneDirectory unchanged. AddExtension adds .nxd from the
    ''' first filter to a name typed without an extension.
    ''' </summary>
    Private Sub getSaveFileNameAndSaveFile()
        Dim filePath As String
        Dim saveFileDialog1 As New SaveFileDialog()

        saveFileDialog1.InitialDirectory = frmGlobal.tuneDirectory
        saveFileDialog1.Filter = "nxd Files (*.nxd)|*.nxd|All Files (*.*)|*.*"
        saveFileDialog1.AddExtension = True
        If saveFileDialog1.ShowDialog(Me) = DialogResult.OK Then
            filePath = saveFileDialog1.FileName
            ' The folder is remembered before the write, even if the save then fails.
            frmGlobal.tuneDirectory = System.IO.Path.GetDirectoryName(filePath)

            Call saveDatatoFile(filePath, False)
            updateStatusBar()
        Else
            Exit Sub
        End If

    End Sub

    ''' <summary>
    ''' Writes engineData as a fixed-order binary record that ReadData_V_2 reads back field by
    ''' field. The order is: a 51-character header, major 2, minor 1, a flag byte, general settings,
    ''' all stages for every tune, user channels, pressure, data acquisition, heater, wheelie,
    ''' high-side flags, water/meth, rpmDelay, stage4Type, 108 zero bytes and an end marker. Any
    ''' change must be mirrored in ReadData_V_2 at the same widths, or every later field shifts.
    ''' </summary>
    Public Sub saveDatatoFile(ByVal FileName As String, Optional ByVal appendFlag As Boolean = False)
        Dim myFileInfo As FileInfo
        ' ReadDataFromFile reads this byte, which follows the two version numbers, and discards
        ' it.
        Const versionFlag As Byte = 170   ' 10101010
        Const versionMajorFlag As Byte = 2
        Const versionMinorFlag As Byte = 1
        Dim versionString As String
        Dim padWord As UInt16 = 0

        'initalize the File System Objects
        myFileInfo = New FileInfo(FileName)

        Try
            ' OpenWrite opens the file for writing at offset 0 and creates it if it does not
            ' exist.
            Using mywriter = New BinaryWriter(myFileInfo.OpenWrite())

                'Move the write to the end of the file
                If appendFlag Then
                    ' In append mode the record goes after the existing file contents.
                    ' ReadDataFromFile can read such a record by passing its offset as skipLength.
                    mywriter.Seek(0, SeekOrigin.End)
                End If

                ' Write File Version
                versionString = "ZalvaDex File (V" & versionMajorFlag & "." & versionMinorFlag & ") v" & frmGlobal.versionString & "                           "
                ' The writer uses its default UTF-8 encoding, so these ASCII characters take one
                ' byte each, and the version bytes start at byte 51.
                mywriter.Write(versionString, 0, 50)

                ' The 0x1A character brings the header to exactly 51 characters.
                mywriter.Write(ChrW(&H1A))  'end of string marker
                ' Major 2 sends reading to ReadData_V_2. A minor value of 0 would make the load
                ' show the invalid-data warning.
                mywriter.Write(versionMajorFlag)
                mywriter.Write(versionMinorFlag)
                mywriter.Write(versionFlag)

                '-------------------------------------------------------------------------------------------
                ' General data
                'TPS
                mywriter.Write(frmGlobal.engineData.tpsArmPercent)
                ' General settings follow in the order TPS, MAP, RPM, lambda, speed, then
                ' controllerType. The width of each write comes from the field's declared type and
                ' has to match the ReadInt16 or ReadByte at the same position in ReadData_V_2.
                mywriter.Write(frmGlobal.engineData.tpsClosedVoltage)
                mywriter.Write(frmGlobal.engineData.tpsEnable)
                mywriter.Write(frmGlobal.engineData.tpsOpenVoltage)
                mywriter.Write(frmGlobal.engineData.tpsTimeOut)
                'MAP
                mywriter.Write(frmGlobal.engineData.mapCalHigh)
                mywriter.Write(frmGlobal.engineData.mapCalLow)
                mywriter.Write(frmGlobal.engineData.mapEnable)
                mywriter.Write(frmGlobal.engineData.mapRangeHigh)
                mywriter.Write(frmGlobal.engineData.mapRangeLow)
                mywriter.Write(frmGlobal.engineData.mapTimeOut)
                mywriter.Write(frmGlobal.engineData.mapType)
                mywriter.Write(frmGlobal.engineData.mapUnitsType)
                'RPM
                mywriter.Write(frmGlobal.engineData.rpmEnable)
                mywriter.Write(frmGlobal.engineData.rpmMax)
                mywriter.Write(frmGlobal.engineData.rpmMin)
                mywriter.Write(frmGlobal.engineData.rpmMult)
                mywriter.Write(frmGlobal.engineData.rpmTimeOut)
                'Lambda
                mywriter.Write(frmGlobal.engineData.lambdaCal_0V)
                mywriter.Write(frmGlobal.engineData.lambdaCal_5V)
                mywriter.Write(frmGlobal.engineData.lambdaEnable)
                mywriter.Write(frmGlobal.engineData.lambdaFuelType)
                mywriter.Write(frmGlobal.engineData.lambdaRangeHigh)
                mywriter.Write(frmGlobal.engineData.lambdaRangeLow)
                mywriter.Write(frmGlobal.engineData.lambdaTimeOut)
                mywriter.Write(frmGlobal.engineData.lambdaUnitsType)
                'Speed
                mywriter.Write(frmGlobal.engineData.speedEnable)
                mywriter.Write(frmGlobal.engineData.speedMax)
                mywriter.Write(frmGlobal.engineData.speedMin)
                ' ReadData_V_2 reads this 16-bit word into speedPulsesPerMileLong. The 32-bit
                ' value written after the stage data then replaces it.
                padWord = 170   'pad
                mywriter.Write(padWord)  'pad
                mywriter.Write(frmGlobal.engineData.speedTimeOut)
                mywriter.Write(frmGlobal.engineData.speedUnits)

                mywriter.Write(frmGlobal.engineData.controllerType)


                '-------------------------------------------------------------------------------------------
                ' Stage Data

                Dim i, j, k As Integer
                ' Stages are written tune by tune: the outer loop is the tune (second dimension)
                ' and the inner loop the stage (first dimension), matching the reader. With five
                ' stages and three tunes that makes 15 stage records.
                For i = 0 To UBound(frmGlobal.engineData.stage, 2)
                    For j = 0 To UBound(frmGlobal.engineData.stage, 1)
                        ' Each stage record has a fixed field order, with its percent table after
                        ' firstGearRpmDrop and its ramp table after percentStart.
                        mywriter.Write(frmGlobal.engineData.stage(j, i).armType)
                        mywriter.Write(frmGlobal.engineData.stage(j, i).closedLoopEnable)
                        mywriter.Write(frmGlobal.engineData.stage(j, i).closedLoopGain)
                        mywriter.Write(frmGlobal.engineData.stage(j, i).closedLoopSetPoint)
                        mywriter.Write(frmGlobal.engineData.stage(j, i).digitalOutputPercent)
                        mywriter.Write(frmGlobal.engineData.stage(j, i).enable)
                        mywriter.Write(frmGlobal.engineData.stage(j, i).firstGearEnable)
                        mywriter.Write(frmGlobal.engineData.stage(j, i).firstGearResetType)
                        mywriter.Write(frmGlobal.engineData.stage(j, i).firstGearRpm)
                        mywriter.Write(frmGlobal.engineData.stage(j, i).firstGearRpmDrop)

                        ' Table lengths come from UBound at run time, so reader and writer stay
                        ' aligned only while percentArray and rampArray have the same size on both
                        ' sides.
                        For k = 0 To UBound(frmGlobal.engineData.stage(j, i).percentArray)
                            mywriter.Write(frmGlobal.engineData.stage(j, i).percentArray(k))
                        Next

                        mywriter.Write(frmGlobal.engineData.stage(j, i).percentEnd)
                        mywriter.Write(frmGlobal.engineData.stage(j, i).percentStart)

                        For k = 0 To UBound(frmGlobal.engineData.stage(j, i).rampArray)
                            mywriter.Write(frmGlobal.engineData.stage(j, i).rampArray(k))
                        Next

                        mywriter.Write(frmGlobal.engineData.stage(j, i).rampEnd)
                        mywriter.Write(frmGlobal.engineData.stage(j, i).rampStart)
                        mywriter.Write(frmGlobal.engineData.stage(j, i).rampTimeType)
                        mywriter.Write(frmGlobal.engineData.stage(j, i).rampType)
                        mywriter.Write(frmGlobal.engineData.stage(j, i).solenoidFreqType)
                        mywriter.Write(frmGlobal.engineData.stage(j, i).timeResetType)
                    Next
                Next
                '-----------------------------
                'speed sensor pulses
                mywriter.Write(frmGlobal.engineData.speedPulsesPerMileLong)
                mywriter.Write(frmGlobal.engineData.speedSensorType)
                'user channels
                For i = 0 To 2
                    ' Three user channels, indices 0 to 2, are written at a fixed count, and the
                    ' reader loops the same three times.
                    k = i
                    mywriter.Write(frmGlobal.engineData.user(k).enable)
                    ' Write(String) puts a length prefix before the name, and ReadString reads it
                    ' back. Names therefore take a variable number of bytes, and every later
                    ' offset depends on them.
                    mywriter.Write(frmGlobal.engineData.user(k).name)
                    mywriter.Write(frmGlobal.engineData.user(k).valueA)
                    mywriter.Write(frmGlobal.engineData.user(k).valueB)
                    mywriter.Write(frmGlobal.engineData.user(k).voltA)
                    mywriter.Write(frmGlobal.engineData.user(k).voltB)
                Next

                'pressure Channel
                mywriter.Write(frmGlobal.engineData.pressureCalHigh)
                ' The pressure channel uses the same field pattern as MAP: calibration, enable,
                ' range, timeout, type and units.
                mywriter.Write(frmGlobal.engineData.pressureCalLow)
                mywriter.Write(frmGlobal.engineData.pressureEnable)
                mywriter.Write(frmGlobal.engineData.pressureRangeHigh)
                mywriter.Write(frmGlobal.engineData.pressureRangeLow)
                mywriter.Write(frmGlobal.engineData.pressureTimeOut)
                mywriter.Write(frmGlobal.engineData.pressureType)
                mywriter.Write(frmGlobal.engineData.pressureUnitsType)

                'data acquisition
                mywriter.Write(frmGlobal.engineData.dataAcqStartType)
                ' The data acquisition start settings sit between the pressure and heater blocks.
                mywriter.Write(frmGlobal.engineData.dataAcqStartValue)
                mywriter.Write(frmGlobal.engineData.dataAcqLogicType)

                'heater controller
                mywriter.Write(frmGlobal.engineData.heaterEnable)
                mywriter.Write(frmGlobal.engineData.heaterEnableChannel)
                mywriter.Write(frmGlobal.engineData.heaterPressureSetpoint)

                'wheelie control
                Dim tempByte As Byte = 0
                ' The wheelie block starts with three single settings, followed by one zero byte.
                mywriter.Write(frmGlobal.engineData.wheelieControl.enable)
                mywriter.Write(frmGlobal.engineData.wheelieControl.channel)
                mywriter.Write(frmGlobal.engineData.wheelieControl.channelEnable)
                ' This zero byte keeps the wheelie values that follow at the offset the reader
                ' expects. ReadData_V_2 reads it into a throwaway byte.
                mywriter.Write(tempByte)

                mywriter.Write(frmGlobal.engineData.wheelieControl.percentStart)
                mywriter.Write(frmGlobal.engineData.wheelieControl.percentEnd)

                mywriter.Write(frmGlobal.engineData.wheelieControl.rampStart)
                mywriter.Write(frmGlobal.engineData.wheelieControl.rampEnd)

                ' The 11 wheelie percent and ramp values are interleaved in pairs, unlike the
                ' stage tables, which are written as two separate blocks.
                For i = 0 To 10
                    mywriter.Write(frmGlobal.engineData.wheelieControl.percentArray(i))
                    mywriter.Write(frmGlobal.engineData.wheelieControl.rampArray(i))
                Next


                'high side drivers
                For i = 0 To UBound(frmGlobal.engineData.stage, 2)
                    For j = 0 To UBound(frmGlobal.engineData.stage, 1)
                        mywriter.Write(frmGlobal.engineData.stage(j, i).highSideDriverFlag)

                    Next
                Next

                ' Water/meth is a single setting, not one per tune, so it is written once.
                mywriter.Write(frmGlobal.engineData.waterMethControl.enable)
                mywriter.Write(frmGlobal.engineData.waterMethControl.percentStart)
                mywriter.Write(frmGlobal.engineData.waterMethControl.percentEnd)
                mywriter.Write(frmGlobal.engineData.waterMethControl.rampStart)
                mywriter.Write(frmGlobal.engineData.waterMethControl.rampEnd)
                ' The water/meth tables are interleaved as well. The loop bound comes from
                ' percentArray, so rampArray must be at least as long.
                For i = 0 To UBound(frmGlobal.engineData.waterMethControl.percentArray)
                    mywriter.Write(frmGlobal.engineData.waterMethControl.percentArray(i))
                    mywriter.Write(frmGlobal.engineData.waterMethControl.rampArray(i))
                Next

                'rpm delay
                mywriter.Write(frmGlobal.engineData.rpmDelay)


                ' *********** must be last in file. **********************
                mywriter.Write(frmGlobal.engineData.stage4Type)

                'Add 108 more blank bytes
                tempByte = 0
                ' ReadData_V_2 skips exactly 108 bytes here before checking the end marker, so the
                ' two counts have to match.
                For i = 0 To 107
                    mywriter.Write(tempByte)
                Next

                'add the end of data marker
                tempByte = 85
                ' End marker 85 then 170 (0x55, 0xAA). Both readers treat a record as good only
                ' when these two bytes follow the padding.
                mywriter.Write(tempByte)
                tempByte = 170
                mywriter.Write(tempByte)

            End Using

            ' Only a normal save confirms with a message. An append stays silent.
            If Not appendFlag Then
                myMsgBox("Data saved to: " + vbCrLf + System.IO.Path.GetFileName(FileName), myMsgBoxType.Ok)
            End If

        Catch
            ' Any exception, including a failure to open the file, is shown using Err.Description
            ' and is not rethrown. The Using block has already closed the writer.
            MsgBox(Err.Description, MsgBoxStyle.OkOnly, frmGlobal.msgBoxTitle)
        End Try

    End Sub

    ''' <summary>
    ''' Reads the older major-version-1 layout into tune 0 of stages 0 to 2 only, so other stages
    ''' and tunes keep what engineData held. Scalar fields are stored as they are read, while the
    ''' percent and ramp tables are copied only after the end marker checks out. Returns false on a
    ''' bad marker, or on any read exception after showing a message.
    ''' </summary>
    Private Function ReadData_V_1(ByVal bReader As System.IO.BinaryReader, ByVal versionFlag As Byte) As Boolean
        Dim tempArray1(2, 20) As Short
        Dim tempArray2(2, 20) As Short
        Dim errorMsg As String
        Dim i, j, k, m As Integer
        Dim sourceIndex As Integer
        Dim myByte1 As Byte
        Dim myByte2 As Byte
        Dim myShort As Short
        Dim goodFileFlag As Boolean

        goodFileFlag = True

        'Read in data
        Try
            'TPS
            frmGlobal.engineData.tpsArmPercent = bReader.ReadInt16()
            ' This general block matches version 2 up to lambdaRangeLow, where version 1 has one
            ' extra 16-bit word.
            frmGlobal.engineData.tpsClosedVoltage = bReader.ReadInt16()
            frmGlobal.engineData.tpsEnable = bReader.ReadByte()
            frmGlobal.engineData.tpsOpenVoltage = bReader.ReadInt16()
            frmGlobal.engineData.tpsTimeOut = bReader.ReadInt16()
            'MAP
            frmGlobal.engineData.mapCalHigh = bReader.ReadInt16()
            frmGlobal.engineData.mapCalLow = bReader.ReadInt16()
            frmGlobal.engineData.mapEnable = bReader.ReadByte()
            frmGlobal.engineData.mapRangeHigh = bReader.ReadInt16()
            frmGlobal.engineData.mapRangeLow = bReader.ReadInt16()
            frmGlobal.engineData.mapTimeOut = bReader.ReadInt16()
            frmGlobal.engineData.mapType = bReader.ReadByte()
            frmGlobal.engineData.mapUnitsType = bReader.ReadByte()
            'RPM
            frmGlobal.engineData.rpmEnable = bReader.ReadByte()
            frmGlobal.engineData.rpmMax = bReader.ReadInt16()
            frmGlobal.engineData.rpmMin = bReader.ReadInt16()
            frmGlobal.engineData.rpmMult = bReader.ReadInt16()
            frmGlobal.engineData.rpmTimeOut = bReader.ReadInt16()
            'Lambda
            frmGlobal.engineData.lambdaCal_0V = bReader.ReadInt16()
            frmGlobal.engineData.lambdaCal_5V = bReader.ReadInt16()
            frmGlobal.engineData.lambdaEnable = bReader.ReadByte()
            frmGlobal.engineData.lambdaFuelType = bReader.ReadByte()
            frmGlobal.engineData.lambdaRangeHigh = bReader.ReadInt16()
            frmGlobal.engineData.lambdaRangeLow = bReader.ReadInt16()
            ' The extra version-1 word between lambdaRangeLow and lambdaTimeOut is read and
            ' discarded.
            myShort = bReader.ReadInt16()
            frmGlobal.engineData.lambdaTimeOut = bReader.ReadInt16()
            frmGlobal.engineData.lambdaUnitsType = bReader.ReadByte()
            'Speed
            frmGlobal.engineData.speedEnable = bReader.ReadByte()
            frmGlobal.engineData.speedMax = bReader.ReadInt16()
            frmGlobal.engineData.speedMin = bReader.ReadInt16()
            ' Version 1 stores speed pulses in 16 bits, and the value is widened into the 32-bit
            ' field.
            myShort = bReader.ReadInt16()
            frmGlobal.engineData.speedPulsesPerMileLong = CType(myShort, UInt32)
            frmGlobal.engineData.speedTimeOut = bReader.ReadInt16()
            frmGlobal.engineData.speedUnits = bReader.ReadByte()
            frmGlobal.engineData.controllerType = bReader.ReadByte()

            '-------------------------------------------------------------------------------------------
            ' Stage Data

            For i = 0 To 2
                ' i selects the stage, 0 to 2, and k stays 0, so every value lands in tune 0.
                j = i
                k = 0
                ' A version-1 stage record has no highSideDriverFlag, so that field keeps its
                ' current value.
                frmGlobal.engineData.stage(j, k).armType = bReader.ReadByte()
                frmGlobal.engineData.stage(j, k).closedLoopEnable = bReader.ReadByte()
                frmGlobal.engineData.stage(j, k).closedLoopGain = bReader.ReadByte()
                frmGlobal.engineData.stage(j, k).closedLoopSetPoint = bReader.ReadInt16()
                frmGlobal.engineData.stage(j, k).digitalOutputPercent = bReader.ReadInt16()
                frmGlobal.engineData.stage(j, k).enable = bReader.ReadByte()
                frmGlobal.engineData.stage(j, k).firstGearEnable = bReader.ReadByte()
                frmGlobal.engineData.stage(j, k).firstGearResetType = bReader.ReadByte()
                frmGlobal.engineData.stage(j, k).firstGearRpm = bReader.ReadInt16
                frmGlobal.engineData.stage(j, k).firstGearRpmDrop = bReader.ReadInt16()

                ' The 21 raw table entries wait in tempArray1 and tempArray2 until the end marker
                ' has been checked.
                For m = 0 To 20
                    tempArray1(i, m) = bReader.ReadInt16()
                Next
                frmGlobal.engineData.stage(j, k).percentEnd = bReader.ReadInt16()
                frmGlobal.engineData.stage(j, k).percentStart = bReader.ReadInt16()

                For m = 0 To 20
                    tempArray2(i, m) = bReader.ReadInt16()
                Next
                frmGlobal.engineData.stage(j, k).rampEnd = bReader.ReadInt16()
                frmGlobal.engineData.stage(j, k).rampStart = bReader.ReadInt16()

                frmGlobal.engineData.stage(j, k).rampTimeType = bReader.ReadByte()
                frmGlobal.engineData.stage(j, k).rampType = bReader.ReadByte()
                frmGlobal.engineData.stage(j, k).solenoidFreqType = bReader.ReadByte()
                frmGlobal.engineData.stage(j, k).timeResetType = bReader.ReadByte()

            Next

            ' A minor version above zero adds 12 bytes of user names, which are skipped without
            ' being stored.
            If versionFlag > 0 Then
                'user Names
                For k = 0 To 11
                    myByte1 = bReader.ReadByte()
                Next
            End If

            'padding
            For k = 0 To 255
                ' Version 1 has 256 bytes of padding before its end marker.
                myByte1 = bReader.ReadByte()
            Next

            ' These two bytes must be 85 and 170, the same marker the version-2 format ends with.
            myByte1 = bReader.ReadByte()
            myByte2 = bReader.ReadByte()

            'make sure data is ok
            If (myByte1 = 85) And (myByte2 = 170) Then
                ' A bad marker leaves the scalar fields already loaded but skips the table copy
                ' below.
                goodFileFlag = True
            Else
                goodFileFlag = False
            End If

            If goodFileFlag Then
                ' The tables are copied into stages 0 to 2 of tune 0, mirroring how they were
                ' read.
                For i = 0 To 2  'all three stages

                    j = 0
                    k = i

                    m = 0
                    ' Shrinks 21 entries to 11: source indices 0, 2, 4 through 20 go to slots 0 to
                    ' 10. For example, tempArray1(1, 6) becomes stage(1, 0).percentArray(3).
                    For sourceIndex = 0 To 20 Step 2
                        frmGlobal.engineData.stage(k, m).percentArray(j) = tempArray1(i, sourceIndex)
                        frmGlobal.engineData.stage(k, m).rampArray(j) = tempArray2(i, sourceIndex)
                        j = j + 1
                    Next
                Next
            End If
        Catch
            ' The message is shown from inside the read. The caller only sees false, which
            ' ReadDataFromFile turns into FILE_STATE_ERROR.
            errorMsg = "An error has occured while reading your file." + vbCrLf + "Please resave the file and try to load it again."
            myMsgBox(errorMsg, myMsgBoxType.Critical)
            goodFileFlag = False
        End Try
        Return goodFileFlag
    End Function

    ''' <summary>
    ''' Reads the major-version-2 layout written by saveDatatoFile, in exactly its order and widths.
    ''' Every engineData field is overwritten as it is read, so a file that fails part way leaves
    ''' engineData partly loaded. Returns true only when the end marker follows the 108 padding
    ''' bytes.
    ''' </summary>
    Private Function ReadData_V_2(ByVal bReader As System.IO.BinaryReader, ByVal versionFlag As Byte) As Boolean
        Dim goodFileFlag As Boolean
        Dim myByte1 As Byte
        Dim myByte2 As Byte

        goodFileFlag = True
        Dim myShort As Short

        Dim errorMsg As String

        Dim i, j, k As Integer

        'Read in data
        Try
            'TPS
            frmGlobal.engineData.tpsArmPercent = bReader.ReadInt16()
            ' The general block is read at the widths the writer used: Int16 for values and Byte
            ' for flags and types.
            frmGlobal.engineData.tpsClosedVoltage = bReader.ReadInt16()
            frmGlobal.engineData.tpsEnable = bReader.ReadByte()
            frmGlobal.engineData.tpsOpenVoltage = bReader.ReadInt16()
            frmGlobal.engineData.tpsTimeOut = bReader.ReadInt16()
            'MAP
            frmGlobal.engineData.mapCalHigh = bReader.ReadInt16()
            frmGlobal.engineData.mapCalLow = bReader.ReadInt16()
            frmGlobal.engineData.mapEnable = bReader.ReadByte()
            frmGlobal.engineData.mapRangeHigh = bReader.ReadInt16()
            frmGlobal.engineData.mapRangeLow = bReader.ReadInt16()
            frmGlobal.engineData.mapTimeOut = bReader.ReadInt16()
            frmGlobal.engineData.mapType = bReader.ReadByte()
            frmGlobal.engineData.mapUnitsType = bReader.ReadByte()
            'RPM
            frmGlobal.engineData.rpmEnable = bReader.ReadByte()
            frmGlobal.engineData.rpmMax = bReader.ReadInt16()
            frmGlobal.engineData.rpmMin = bReader.ReadInt16()
            frmGlobal.engineData.rpmMult = bReader.ReadInt16()
            frmGlobal.engineData.rpmTimeOut = bReader.ReadInt16()
            'Lambda
            frmGlobal.engineData.lambdaCal_0V = bReader.ReadInt16()
            frmGlobal.engineData.lambdaCal_5V = bReader.ReadInt16()
            frmGlobal.engineData.lambdaEnable = bReader.ReadByte()
            frmGlobal.engineData.lambdaFuelType = bReader.ReadByte()
            frmGlobal.engineData.lambdaRangeHigh = bReader.ReadInt16()
            frmGlobal.engineData.lambdaRangeLow = bReader.ReadInt16()
            frmGlobal.engineData.lambdaTimeOut = bReader.ReadInt16()
            frmGlobal.engineData.lambdaUnitsType = bReader.ReadByte()
            'Speed
            frmGlobal.engineData.speedEnable = bReader.ReadByte()
            frmGlobal.engineData.speedMax = bReader.ReadInt16()
            frmGlobal.engineData.speedMin = bReader.ReadInt16()
            myShort = bReader.ReadInt16()
            ' The value stored in speedPulsesPerMileLong here is replaced by the 32-bit value read
            ' after the stage data.
            frmGlobal.engineData.speedPulsesPerMileLong = CType(myShort, UInt32)
            frmGlobal.engineData.speedTimeOut = bReader.ReadInt16()
            frmGlobal.engineData.speedUnits = bReader.ReadByte()
            frmGlobal.engineData.controllerType = bReader.ReadByte()

            '-------------------------------------------------------------------------------------------
            ' Stage Data

            Dim tuneIndex As Int32
            Dim stageIndex As Int32

            ' Same order as the writer: the tune is the outer loop and the stage the inner one.
            For tuneIndex = 0 To UBound(frmGlobal.engineData.stage, 2) 'tunes
                For stageIndex = 0 To UBound(frmGlobal.engineData.stage, 1) 'stage 0-4
                    ' Each stage's fields come in the order saveDatatoFile wrote them, with both
                    ' tables sized by the arrays already in engineData.
                    frmGlobal.engineData.stage(stageIndex, tuneIndex).armType = bReader.ReadByte()
                    frmGlobal.engineData.stage(stageIndex, tuneIndex).closedLoopEnable = bReader.ReadByte()
                    frmGlobal.engineData.stage(stageIndex, tuneIndex).closedLoopGain = bReader.ReadByte()
                    frmGlobal.engineData.stage(stageIndex, tuneIndex).closedLoopSetPoint = bReader.ReadInt16()
                    frmGlobal.engineData.stage(stageIndex, tuneIndex).digitalOutputPercent = bReader.ReadInt16()
                    frmGlobal.engineData.stage(stageIndex, tuneIndex).enable = bReader.ReadByte()
                    frmGlobal.engineData.stage(stageIndex, tuneIndex).firstGearEnable = bReader.ReadByte()
                    frmGlobal.engineData.stage(stageIndex, tuneIndex).firstGearResetType = bReader.ReadByte()
                    frmGlobal.engineData.stage(stageIndex, tuneIndex).firstGearRpm = bReader.ReadInt16
                    frmGlobal.engineData.stage(stageIndex, tuneIndex).firstGearRpmDrop = bReader.ReadInt16()

                    For j = 0 To UBound(frmGlobal.engineData.stage(stageIndex, tuneIndex).percentArray)
                        frmGlobal.engineData.stage(stageIndex, tuneIndex).percentArray(j) = bReader.ReadInt16()
                    Next

                    frmGlobal.engineData.stage(stageIndex, tuneIndex).percentEnd = bReader.ReadInt16()
                    frmGlobal.engineData.stage(stageIndex, tuneIndex).percentStart = bReader.ReadInt16()


                    For k = 0 To UBound(frmGlobal.engineData.stage(stageIndex, tuneIndex).rampArray)
                        frmGlobal.engineData.stage(stageIndex, tuneIndex).rampArray(k) = bReader.ReadInt16()
                    Next

                    frmGlobal.engineData.stage(stageIndex, tuneIndex).rampEnd = bReader.ReadInt16()
                    frmGlobal.engineData.stage(stageIndex, tuneIndex).rampStart = bReader.ReadInt16()

                    frmGlobal.engineData.stage(stageIndex, tuneIndex).rampTimeType = bReader.ReadByte()
                    frmGlobal.engineData.stage(stageIndex, tuneIndex).rampType = bReader.ReadByte()
                    frmGlobal.engineData.stage(stageIndex, tuneIndex).solenoidFreqType = bReader.ReadByte()
                    frmGlobal.engineData.stage(stageIndex, tuneIndex).timeResetType = bReader.ReadByte()

                Next
            Next

            '-----------------------------
            'speed sensor pulses
            frmGlobal.engineData.speedPulsesPerMileLong = bReader.ReadUInt32
            ' speedSensorType directly follows the 32-bit pulse count.
            frmGlobal.engineData.speedSensorType = bReader.ReadByte()
            'user channels
            For i = 0 To 2
                j = i
                frmGlobal.engineData.user(j).enable = bReader.ReadByte()
                ' ReadString expects the length prefix that Write(String) produced.
                frmGlobal.engineData.user(j).name = bReader.ReadString()
                frmGlobal.engineData.user(j).valueA = bReader.ReadSingle()
                frmGlobal.engineData.user(j).valueB = bReader.ReadSingle()
                frmGlobal.engineData.user(j).voltA = bReader.ReadSingle()
                frmGlobal.engineData.user(j).voltB = bReader.ReadSingle()
                ' Byte-array forms of the name and of the four calibration floats are rebuilt from
                ' the loaded values. BitConverter.GetBytes gives four bytes per Single in the
                ' machine's byte order.
                frmGlobal.engineData.user(j).nameArray = frmGlobal.StringToByteArray(frmGlobal.engineData.user(j).name)
                frmGlobal.engineData.user(j).voltArrayA = BitConverter.GetBytes(frmGlobal.engineData.user(j).voltA)
                frmGlobal.engineData.user(j).voltArrayB = BitConverter.GetBytes(frmGlobal.engineData.user(j).voltB)
                frmGlobal.engineData.user(j).valueArrayA = BitConverter.GetBytes(frmGlobal.engineData.user(j).valueA)
                frmGlobal.engineData.user(j).valueArrayB = BitConverter.GetBytes(frmGlobal.engineData.user(j).valueB)

            Next

            'pressure Channel
            frmGlobal.engineData.pressureCalHigh = bReader.ReadInt16()
            ' The pressure block is read at the same widths the writer used for it.
            frmGlobal.engineData.pressureCalLow = bReader.ReadInt16()
            frmGlobal.engineData.pressureEnable = bReader.ReadByte()
            frmGlobal.engineData.pressureRangeHigh = bReader.ReadInt16()
            frmGlobal.engineData.pressureRangeLow = bReader.ReadInt16()
            frmGlobal.engineData.pressureTimeOut = bReader.ReadInt16()
            frmGlobal.engineData.pressureType = bReader.ReadByte()
            frmGlobal.engineData.pressureUnitsType = bReader.ReadByte()

            'data acquisition
            frmGlobal.engineData.dataAcqStartType = bReader.ReadByte()
            ' dataAcqStartValue is the only 16-bit field among the data acquisition settings.
            frmGlobal.engineData.dataAcqStartValue = bReader.ReadInt16()
            frmGlobal.engineData.dataAcqLogicType = bReader.ReadByte()

            'heater controller
            frmGlobal.engineData.heaterEnable = bReader.ReadByte()
            ' The heater channel read here can later be reset to 0 by checkForBadData if it is
            ' beyond inputChannelArray.
            frmGlobal.engineData.heaterEnableChannel = bReader.ReadByte()
            frmGlobal.engineData.heaterPressureSetpoint = bReader.ReadInt16()

            'wheelie control
            frmGlobal.engineData.wheelieControl.enable = bReader.ReadByte()
            ' The wheelie channel and enable flags are single bytes, followed by one spare byte.
            frmGlobal.engineData.wheelieControl.channel = bReader.ReadByte()
            frmGlobal.engineData.wheelieControl.channelEnable = bReader.ReadByte()
            ' This is the padding byte that saveDatatoFile writes as zero.
            myByte1 = bReader.ReadByte()

            frmGlobal.engineData.wheelieControl.percentStart = bReader.ReadInt16()
            frmGlobal.engineData.wheelieControl.percentEnd = bReader.ReadInt16()

            frmGlobal.engineData.wheelieControl.rampStart = bReader.ReadInt16()
            frmGlobal.engineData.wheelieControl.rampEnd = bReader.ReadInt16()

            For i = 0 To 10
                ' The wheelie tables are read as 11 interleaved percent and ramp pairs, matching
                ' the writer.
                frmGlobal.engineData.wheelieControl.percentArray(i) = bReader.ReadInt16()
                frmGlobal.engineData.wheelieControl.rampArray(i) = bReader.ReadInt16()
            Next

            'high side drivers
            For tuneIndex = 0 To UBound(frmGlobal.engineData.stage, 2)
                For stageIndex = 0 To UBound(frmGlobal.engineData.stage, 1)
                    ' The high-side flags come back in a second tune-by-tune pass over every
                    ' stage.
                    frmGlobal.engineData.stage(stageIndex, tuneIndex).highSideDriverFlag = bReader.ReadByte()

                Next
            Next

            frmGlobal.engineData.waterMethControl.enable = bReader.ReadByte()
            ' The water/meth values are single settings and are not tied to a tune.
            frmGlobal.engineData.waterMethControl.percentStart = bReader.ReadInt16()
            frmGlobal.engineData.waterMethControl.percentEnd = bReader.ReadInt16()
            frmGlobal.engineData.waterMethControl.rampStart = bReader.ReadInt16()
            frmGlobal.engineData.waterMethControl.rampEnd = bReader.ReadInt16()
            For i = 0 To UBound(frmGlobal.engineData.waterMethControl.percentArray)
                frmGlobal.engineData.waterMethControl.percentArray(i) = bReader.ReadInt16()
                frmGlobal.engineData.waterMethControl.rampArray(i) = bReader.ReadInt16()
            Next

            'rpm delay
            frmGlobal.engineData.rpmDelay = bReader.ReadUInt16()

            ' stage4Type is the last real field. setupMenus uses it to choose between Output 4 and
            ' Water/Meth.
            frmGlobal.engineData.stage4Type = bReader.ReadByte()

            'Add more padding
            For i = 0 To 107
                ' The 108 reserved bytes are skipped without checking their contents.
                myByte1 = bReader.ReadByte()
            Next

            ' A short file throws here at the latest, which the Catch reports.
            myByte1 = bReader.ReadByte()
            myByte2 = bReader.ReadByte()
            'make sure data is ok
            If (myByte1 = 85) And (myByte2 = 170) Then
                goodFileFlag = True
            Else
                goodFileFlag = False
            End If


        Catch
            ' Let the user know what went wrong.
            errorMsg = "An error has occured while reading your file." + vbCrLf + "Please resave the file and try to load it again."
            ' The message comes from inside the read, so the caller only sees false.
            myMsgBox(errorMsg, myMsgBoxType.Critical)
            goodFileFlag = False
        End Try

        Return goodFileFlag

    End Function
    '----------------------------------------------------------------------------------------
    '----------------------------------------------------------------------------------------
    '----------------------------------------------------------------------------------------
    Private Function ReadDataFromFile(ByVal FileName As String, Optional ByVal myflag As Boolean = False, Optional ByVal skipLength As Integer = 0) As Byte

        ' Opens the file and, if asked, skips skipLength bytes to reach an embedded record. It
        ' then checks the 16-character header prefix and branches on the major version byte.
        ' Exceptions from opening the file are not caught here.
        Dim myFileInfo As FileInfo
        Dim versionMinorFlag As Byte
        Dim versionMajorFlag As Byte
        Dim versionString As String
        Dim goodFileFlag As Boolean
        Dim readState As Byte

        ' The state starts as GOOD and every branch below assigns it again.
        readState = FILE_STATE_GOOD

        'initalize the File System Objects
        myFileInfo = New FileInfo(FileName)

        ' Using closes the reader before the state is returned, on every path.
        Using myBinaryReader = New BinaryReader(myFileInfo.OpenRead)

            If skipLength > 0 Then
                ' ReadBytes moves past the prefix. importFromDataAcq passes the offset where it
                ' found the header text.
                myBinaryReader.ReadBytes(skipLength)
            End If

            ' ReadChars decodes with the reader's default UTF-8 encoding, so the 51 ASCII header
            ' characters use 51 bytes and the version bytes follow directly.
            versionString = New String(myBinaryReader.ReadChars(51))
            ' Only the fixed prefix before the version digits is compared, so the program version
            ' text in the header does not matter.
            versionString = Microsoft.VisualBasic.Left(versionString, 16)

            'check the file header
            If StrComp("ZalvaDex File (V", versionString) = 0 Then
                'Read file version
                versionMajorFlag = myBinaryReader.ReadByte()
                versionMinorFlag = myBinaryReader.ReadByte()
                ' This third byte is the versionFlag from saveDatatoFile, read and ignored.
                myBinaryReader.ReadByte()
                Select Case versionMajorFlag
                    Case 1
                        ' Version 1 is read only through Import, when myflag is True.
                        If myflag Then
                            goodFileFlag = ReadData_V_1(myBinaryReader, versionMinorFlag)
                            If goodFileFlag Then
                                readState = FILE_STATE_MAX_4_GOOD
                            Else
                                readState = FILE_STATE_ERROR
                            End If
                        Else
                            ' Plain Open returns without reading any settings, so engineData is
                            ' unchanged.
                            readState = FILE_STATE_MAX_4
                        End If
                    Case 2
                        If versionMinorFlag = 0 Then
                            myMsgBox("Warning: This file may contain invalid data!" + vbCrLf + "Please Check it!", myMsgBoxType.Ok)
                        End If
                        ' Version 2 is read whatever myflag is.
                        goodFileFlag = ReadData_V_2(myBinaryReader, versionMinorFlag)
                        If goodFileFlag Then
                            readState = FILE_STATE_GOOD
                        Else
                            readState = FILE_STATE_ERROR
                        End If
                    Case Else
                        ' An unknown major version is an error, and engineData is unchanged.
                        readState = FILE_STATE_ERROR
                End Select
            Else
                ' A wrong prefix is reported the same way as a failed read.
                readState = FILE_STATE_ERROR
            End If

        End Using

        Return readState
    End Function

    ''' <summary>
    ''' Reachable only in test mode, when menuExtra is visible.
    ''' </summary>
    Private Sub menuExtra_click(ByVal sender As Object, ByVal e As EventArgs)
        Dim myAnswer As myMsgBoxAnswer
        ' Yes asks frmCom.resetDefaultData to restore defaults, then the program goes offline and
        ' asks for a power cycle. No reconnection is attempted.
        myAnswer = myMsgBox("reset to default", myMsgBoxType.YesNo)
        If myAnswer = myMsgBoxAnswer.Yes Then
            frmCom.resetDefaultData()
            frmGlobal.ecuOnline = False
            updateStatusBar()
            myMsgBox("Please Cycle the power!", myMsgBoxType.Ok)
        End If


    End Sub

    '----------------------------------------------------------------------------------------
    '----------------------------------------------------------------------------------------
    '----------------------------------------------------------------------------------------
    Private Sub menuSave_click(ByVal sender As Object, ByVal e As EventArgs)
        getSaveFileNameAndSaveFile()
    End Sub

    Private Sub menuExit_click(ByVal sender As Object, ByVal e As EventArgs)
        Me.Close()

    End Sub

    ''' <summary>
    ''' Polling stops and all child windows are hidden before the modal firmware loader opens. The
    ''' timer is not restarted here; an online repaint through FindEcu is what turns it on again.
    ''' </summary>
    Private Sub menuUploadCode_click(ByVal sender As Object, ByVal e As EventArgs)
        myTimer.Enabled = False
        Call closeAllWindows()
        frmLoad.ShowDialog(Me)
        ' Dispose ends the default instance, so the next use of frmLoad gets a new form.
        frmLoad.Dispose()

    End Sub


    Private Sub menuUploadDisplayCode_click(ByVal sender As Object, ByVal e As EventArgs)
        myTimer.Enabled = False
        Call closeAllWindows()
        ' Same sequence as the firmware update: stop polling, hide the windows, show the loader
        ' modally, then dispose its default instance.
        frmDisplayLoader.ShowDialog(Me)
        frmDisplayLoader.Dispose()

    End Sub

    Private Sub menuAbout_click(ByVal sender As Object, ByVal e As EventArgs)
        ' frmAbout is disposed after closing so the next About shows a new instance.
        frmAbout.ShowDialog(Me)
        frmAbout.Dispose()
    End Sub

    ''' <summary>
    ''' On disposal the main window is marked open and its state stored. Position and size are kept
    ''' only in the Normal state, so exiting maximised or minimised keeps the last normal bounds.
    ''' WriteConfigFile then saves all window records and settings.
    ''' </summary>
    Private Sub frmMain_Disposed(ByVal sender As Object, ByVal e As System.EventArgs) Handles Me.Disposed
        frmGlobal.saveWindow(frmGlobal.frmMainWindowNumber).open = True
        ' CByte stores the FormWindowState value, 0 to 2 for Normal, Minimized and Maximized.
        frmGlobal.saveWindow(frmGlobal.frmMainWindowNumber).windowState = CByte(Me.WindowState)
        If Me.WindowState = FormWindowState.Normal Then
            frmGlobal.saveWindow(frmGlobal.frmMainWindowNumber).top = Me.Top
            frmGlobal.saveWindow(frmGlobal.frmMainWindowNumber).left = Me.Left
            frmGlobal.saveWindow(frmGlobal.frmMainWindowNumber).width = Me.Width
            frmGlobal.saveWindow(frmGlobal.frmMainWindowNumber).height = Me.Height
        End If
        ' Any exception from writing the config file is not caught in this handler.
        WriteConfigFile()
    End Sub

    Private Sub frmMain_FormClosing(ByVal sender As System.Object, ByVal e As System.Windows.Forms.FormClosingEventArgs) Handles Me.FormClosing

        ' overrideDisposeFlag is true from Load until here, and it is cleared before the stage
        ' windows are disposed.
        frmGlobal.overrideDisposeFlag = False
        ' The five stage windows are fields of this form rather than default instances, so they
        ' are disposed here explicitly.
        frmStageOne.Dispose()
        frmStageTwo.Dispose()
        frmStageThree.Dispose()
        frmStageFour.Dispose()
        frmStageAfr.Dispose()

        ' The remaining child windows are hidden. The close is not cancelled.
        closeAllWindows()
        e.Cancel = False
    End Sub

    Private Sub frmMain_Load(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles Me.Load

        ' Startup order: read the config file, fall back to default positions if the main window
        ' has no saved size, restore its bounds and state, handle the command line, then try to
        ' connect.
        frmGlobal.overrideDisposeFlag = True

        'Load Config File - check for a screen size change, etc.
        ReadConfigFile()

        'Check if this is the firts time
        If frmGlobal.saveWindow(frmGlobal.frmMainWindowNumber).width = 0 Or frmGlobal.saveWindow(frmGlobal.frmMainWindowNumber).height = 0 Then
            ' A zero saved width or height is treated as having no usable layout.
            frmGlobal.resetWindowPositions()
        End If

        Me.Top = frmGlobal.saveWindow(frmGlobal.frmMainWindowNumber).top
        Me.Left = frmGlobal.saveWindow(frmGlobal.frmMainWindowNumber).left
        Me.Width = frmGlobal.saveWindow(frmGlobal.frmMainWindowNumber).width
        Me.Height = frmGlobal.saveWindow(frmGlobal.frmMainWindowNumber).height
        ' The state is applied after the bounds, so a maximised start still has the saved normal
        ' size to return to.
        Me.WindowState = CType(frmGlobal.saveWindow(frmGlobal.frmMainWindowNumber).windowState, FormWindowState)

        ' The startUpDirectory read from the config file is replaced with the program's own folder
        ' on every start.
        frmGlobal.startUpDirectory = My.Application.Info.DirectoryPath

        CheckForCommandLineArgs()

        ' With both flags true, the user is asked before the startup search.
        FindEcu(True, True)

    End Sub


    Private Sub findEcubuttonClick(ByVal sender As System.Object, ByVal e As System.EventArgs)
        ' The toolbar button searches without asking, while the menu item below asks first.
        FindEcu(True, False)

    End Sub

    Private Sub findTheEcu_click(ByVal sender As Object, ByVal e As EventArgs)
        ' The menu search asks for confirmation when the driver is present.
        FindEcu(True, True)
    End Sub

    Private Sub menuDiagnostics_click(ByVal sender As Object, ByVal e As EventArgs)

        'Write new diagnostic parameters, then open the window
        closeAllWindows()
        If frmGlobal.usbDriverLoadedFlag And frmGlobal.ecuOnline Then
            ' The diagnostic states are written only with the driver present and the controller
            ' online, but the dialog opens either way.
            frmCom.writeDiagnosticMode(frmGlobal.DIAGNOSTIC_COMMAND_SET_STATES, 0)
        End If

        ' ShowDialog without Dispose hides the form on close, so the same default instance comes
        ' back next time.
        frmDiagnostics.ShowDialog(Me)
    End Sub
    Private Sub menuAdvDiagnostics_click(ByVal sender As Object, ByVal e As EventArgs)
        openAdvDiag()
    End Sub

    Private Sub openAdvDiag()
        ' Used both by the menu item and by setupAllWindows to restore the advanced diagnostics
        ' window.
        frmAdvancedDiagnostics.setupWindow()
        frmAdvancedDiagnostics.BringToFront()
    End Sub

    ''' <summary>
    ''' Searches for the controller and, if it is found and not in boot mode, reads all of its data
    ''' with loadAllData. A failed read also leaves the program offline. Windows are rebuilt from
    ''' the saved flags at the end in every case.
    ''' </summary>
    Public Sub FindEcu(ByVal displayFoundFlag As Boolean, ByVal askFlag As Boolean)

        'reset some flags
        frmGlobal.checkEcuDebugModeFlag = True
        ' The boot-mode flag is cleared before the search so the repaint below does not show boot
        ' mode left over from an earlier session.
        frmGlobal.ecuInBootModeFlag = False
        'update status bar
        updateStatusBar()


        'search for the ECU
        Dim mystatus As comStatus
        Dim reply As myMsgBoxAnswer

        If askFlag Then
            If frmGlobal.usbDriverLoadedFlag Then
                ' With askFlag set, the search runs only after the user says Yes, and only when
                ' the driver is present.
                reply = myMsgBox("Search for the controller?", myMsgBoxType.YesNo)
                If reply = myMsgBoxAnswer.Yes Then
                    frmCom.findTheEcu(True)
                End If
            Else
                ' Without the driver, an asked search is skipped and the program stays offline.
                frmGlobal.ecuOnline = False
            End If

        Else
            ' Without askFlag, the search runs straight away.
            frmCom.findTheEcu(True)
        End If


        If frmGlobal.ecuOnline Then
            ' If the search left ecuInBootModeFlag set, the controller is reported and then
            ' treated as offline.
            If frmGlobal.ecuInBootModeFlag Then
                myMsgBox("Controller found, but in Bootload mode!", myMsgBoxType.Ok)
                frmGlobal.ecuOnline = False
            Else
                ' After a successful search, every setting on the controller replaces the local
                ' engineData.
                mystatus = loadAllData()
                If mystatus <> comStatus.ok Then
                    myMsgBox("Load Fail!", myMsgBoxType.Critical)
                    ' loadAllData has already repainted the strip as offline on failure, and this
                    ' sets the flag again.
                    frmGlobal.ecuOnline = False
                End If
            End If
        Else
            'no controller found
        End If

        'update the windows
        setupAllWindows()

    End Sub

    ''' <summary>
    ''' Reads the controller's data into engineData: for tunes 0 to 2, select the tune and read
    ''' stages 0 to 4; select tune 0; then config, water/meth, wheelie and user data. The first
    ''' status that is not ok skips every later read, though tune selections still go out. Cleanup
    ''' and window reloads run even offline or after a failure.
    ''' </summary>
    Private Function loadAllData() As comStatus

        Dim status As comStatus = comStatus.ok
        Dim tuneIndex As Byte


        If frmGlobal.ecuOnline Then


            tuneIndex = 0                            'do stage 1
            While tuneIndex <= 2
                ' The tune is selected before its stages are read, as in sendDataToECU.
                If status = comStatus.ok Then frmCom.manageTune(frmGlobal.MANAGE_TUNE_COMMAND_LOAD, tuneIndex)
                If status = comStatus.ok Then status = frmCom.readStage(0, tuneIndex)
                If status = comStatus.ok Then status = frmCom.readStage(1, tuneIndex)
                If status = comStatus.ok Then status = frmCom.readStage(2, tuneIndex)
                If status = comStatus.ok Then status = frmCom.readStage(3, tuneIndex)
                If status = comStatus.ok Then status = frmCom.readStage(4, tuneIndex)
                ' CType keeps the counter a Byte, and the loop ends after tune 2.
                tuneIndex = CType(tuneIndex + 1, Byte)
            End While
            tuneIndex = 0
            ' Tune 0 becomes active on the controller and locally, whatever was selected before
            ' the read.
            frmCom.manageTune(frmGlobal.MANAGE_TUNE_COMMAND_LOAD, tuneIndex)
            frmGlobal.engineData.tuneIndex = tuneIndex
            ' Config is read after the stages, the reverse of sendDataToECU, which writes config
            ' first.
            If status = comStatus.ok Then status = frmCom.readConfig()
            If status = comStatus.ok Then status = frmCom.readWaterMeth()
            If status = comStatus.ok Then status = frmCom.readWheelie()
            If status = comStatus.ok Then status = frmCom.readUser()
        End If

        '----------------------------------------------
        'clean and load data
        '----------------------------------------------
        checkForBadData()

        'do Input  Forms 
        If frmConfig.Visible Then
            frmConfig.loadData()
        End If

        'do stage 1 - 5
        If frmStageOne.Visible Then frmStageOne.loadData()
        If frmStageTwo.Visible Then frmStageTwo.loadData()
        If frmStageThree.Visible Then frmStageThree.loadData()
        If frmStageFour.Visible Then frmStageFour.loadData()
        If frmStageAfr.Visible Then frmStageAfr.loadData()

        'do DataAcq Setup
        If frmDataAcqSetup.Visible Then
            frmDataAcqSetup.loadData()
        End If

        'do whellie
        If frmWheelieControl.Visible Then
            frmWheelieControl.loadData()
        End If

        'do Water/meth
        If frmWaterMethControl.Visible Then
            frmWaterMethControl.loadData()
        End If

        'good data read?
        If status <> comStatus.ok Then
            ' A failed read leaves the program offline with the strip repainted before the status
            ' is returned.
            frmGlobal.ecuOnline = False
            updateStatusBar()
        End If

        Return status
    End Function

    ''' <summary>
    ''' Reopens windows from frmGlobal.saveWindow entries 1 to 14, matching entry minus one to a
    ''' window. For example, entry 3 (case 2) opens Output 3, and entry 12 (case 11), the plot
    ''' window, stays closed. Entry 0 is not visited. openStageTwo may clear its own flag, and
    ''' openStageFour may open water/meth instead.
    ''' </summary>
    Public Sub setupAllWindows()
        Dim openFlag As Boolean

        ' Unit strings are updated first, so windows opened below use the current units.
        frmGlobal.updateUnitStrings()

        For winAllCount As Integer = 1 To 14
            openFlag = frmGlobal.saveWindow(winAllCount).open
            If (openFlag = True) Then
                Select Case winAllCount - 1
                    Case 0
                        openStageOne()
                    Case 1
                        openStageTwo()
                    Case 2
                        openStageThree()
                    Case 3
                        openStageFour()
                    Case 4
                        openStageAfr()
                    Case 5
                        openConfig()
                    Case 6
                        openData()
                    Case 9
                        openWaterMethControl()
                    Case 8
                        openHeaterControl()
                    Case 10
                        openDataAcqSetup()
                    Case 11
                        'plot window - do not open it
                    Case 12
                        openWheelieControl()
                    Case 13
                        openAdvDiag()
                    Case Else
                        ' Open flags without a matching case produce a message naming the
                        ' saveWindow index.
                        MsgBox("Window " & CStr(winAllCount) & " not defined!")
                End Select
            End If
        Next

        'update menus
        setupMenus()

    End Sub

    '----------------------------------------------------------------------------------------
    '----------------------------------------------------------------------------------------
    '----------------------------------------------------------------------------------------
    Public Sub ReadConfigFile()

        ' Reads the binary layout file written by WriteConfigFile. The header must be 5, 11, 0 and
        ' the stored monitor count must match the current one; otherwise nothing is loaded and the
        ' current values stay. Any exception, including a missing file, resets window positions
        ' and config to defaults.
        Try
            Dim cfgFileName As String
            Dim cfgFileMajorVersion As Integer
            Dim cfgFileMinorVersion As Integer

            Dim winCount As Integer
            Dim monitors As Integer
            Dim lineCount As Integer
            Dim tempInt As Integer


            'initalize the File System Objects
            cfgFileName = frmGlobal.iniDirectory + "\" & frmGlobal.CFG_FILE_NAME

            '---------------------------------------------------------------------------------------

            Dim myFileInfo As FileInfo
            ' The file sits in iniDirectory under CFG_FILE_NAME, the same path WriteConfigFile
            ' uses.
            myFileInfo = New FileInfo(cfgFileName)
            Using myBinaryReader = New BinaryReader(myFileInfo.OpenRead)

                ' The three header integers are read in the order WriteConfigFile wrote them.
                cfgFileMajorVersion = myBinaryReader.ReadInt32()
                cfgFileMinorVersion = myBinaryReader.ReadInt32()
                tempInt = myBinaryReader.ReadInt32()

                If (cfgFileMajorVersion = 5) And (cfgFileMinorVersion = 11) And (tempInt = 0) Then
                    monitors = myBinaryReader.ReadInt32()
                    ' A change in the number of monitors discards the whole saved layout, colours
                    ' and folders included, so windows are not placed on a screen that is no
                    ' longer there.
                    If (monitors = (System.Windows.Forms.SystemInformation.MonitorCount)) Then

                        ' There are 15 window records, indices 0 to 14, each in the order
                        ' windowState, top, left, height, width, open. The read widths must match
                        ' what WriteConfigFile writes.
                        For winCount = 0 To 14
                            frmGlobal.saveWindow(winCount).windowState = myBinaryReader.ReadInt32()
                            frmGlobal.saveWindow(winCount).top = myBinaryReader.ReadInt32()
                            frmGlobal.saveWindow(winCount).left = myBinaryReader.ReadInt32()
                            frmGlobal.saveWindow(winCount).height = myBinaryReader.ReadInt32()
                            frmGlobal.saveWindow(winCount).width = myBinaryReader.ReadInt32()
                            frmGlobal.saveWindow(winCount).open = myBinaryReader.ReadBoolean()
                        Next
                        ' The four strings come back in the order they were written, each with its
                        ' length prefix.
                        frmGlobal.startUpDirectory = myBinaryReader.ReadString()
                        frmGlobal.firmwareUpdateFileName = myBinaryReader.ReadString()
                        frmGlobal.dataDirectory = myBinaryReader.ReadString()
                        frmGlobal.tuneDirectory = myBinaryReader.ReadString()

                        ' The colour loop runs to the current lineColor bound, so the file has to
                        ' have been written with the same number of lines.
                        For lineCount = 0 To UBound(frmGlobal.lineColor)
                            frmGlobal.lineColor(lineCount) = Color.FromArgb(myBinaryReader.ReadInt32())
                            frmGlobal.lineRescaleFlag(lineCount) = myBinaryReader.ReadBoolean()
                            frmGlobal.lineShowLimitsFlag(lineCount) = myBinaryReader.ReadBoolean()
                        Next

                        'clean up window state. can move away from zero if user changes display settings.
                        'This is usually momentry, but do it anyway.
                        For winCount = 0 To 14
                            ' Any stored windowState that is not one of the three FormWindowState
                            ' values is set to Normal. For example, a stored 5 becomes Normal (0).
                            If (frmGlobal.saveWindow(winCount).windowState <> FormWindowState.Maximized) And _
                                (frmGlobal.saveWindow(winCount).windowState <> FormWindowState.Minimized) And _
                                (frmGlobal.saveWindow(winCount).windowState <> FormWindowState.Normal) Then
                                frmGlobal.saveWindow(winCount).windowState = FormWindowState.Normal
                            End If
                        Next
                    End If

                End If
            End Using

        Catch
            ' Errors are written only to the debug output, and the user is not told.
            Debug.Print("----------  cfg File Error  -----------")
            ' Defaults replace whatever was read before the exception, so a file that breaks part
            ' way leaves no half-loaded layout.
            frmGlobal.resetWindowPositions()
            frmGlobal.resetConfig()
            'on error, just take defaults
        End Try

    End Sub
    ''' <summary>
    ''' Writes the layout file that ReadConfigFile reads: the header 5, 11, 0, the monitor count, 15
    ''' window records, four path strings, and each line's colour and flags. OpenWrite does not
    ''' truncate, so bytes beyond a shorter record remain in the file, and ReadConfigFile never
    ''' reaches them.
    ''' </summary>
    Private Sub WriteConfigFile()

        Dim cfgFileName As String
        ' The path is built exactly as in ReadConfigFile, so both use the same file.
        cfgFileName = frmGlobal.iniDirectory + "\" & frmGlobal.CFG_FILE_NAME

        Dim winCount As Integer
        Dim tempInt As Integer

        Dim myFileInfo As FileInfo
        myFileInfo = New FileInfo(cfgFileName)
        ' Exceptions from opening or writing are not caught here.
        Using myBinaryWriter = New BinaryWriter(myFileInfo.OpenWrite())

            'for upgrade path
            tempInt = 5

            ' 5 and 11 are the header values ReadConfigFile requires before it loads anything.
            myBinaryWriter.Write(tempInt)
            tempInt = 11
            myBinaryWriter.Write(tempInt)
            'save 3 for past issues
            tempInt = 0
            ' The third header integer must be 0 for ReadConfigFile to accept the file.
            myBinaryWriter.Write(tempInt)
            ' The monitor count at save time is compared on the next start.
            myBinaryWriter.Write(SystemInformation.MonitorCount)

            For winCount = 0 To 14
                ' windowState and the four position fields are read back as Int32 and open as
                ' Boolean, so they must be written at those widths.
                myBinaryWriter.Write(frmGlobal.saveWindow(winCount).windowState)
                myBinaryWriter.Write(frmGlobal.saveWindow(winCount).top)
                myBinaryWriter.Write(frmGlobal.saveWindow(winCount).left)
                myBinaryWriter.Write(frmGlobal.saveWindow(winCount).height)
                myBinaryWriter.Write(frmGlobal.saveWindow(winCount).width)
                myBinaryWriter.Write(frmGlobal.saveWindow(winCount).open)
            Next

            ' startUpDirectory is stored but replaced on the next start in frmMain_Load.
            myBinaryWriter.Write(frmGlobal.startUpDirectory)
            'track "will not write empty string issue
            If (frmGlobal.firmwareUpdateFileName = "") Then
                ' An empty name is stored as a single space, and ReadConfigFile gets that space
                ' back.
                frmGlobal.firmwareUpdateFileName = " "
            End If

            ' The strings are written in the order ReadConfigFile reads them: startup, firmware
            ' file, data, tune.
            myBinaryWriter.Write(frmGlobal.firmwareUpdateFileName)
            myBinaryWriter.Write(frmGlobal.dataDirectory)
            myBinaryWriter.Write(frmGlobal.tuneDirectory)

            For lineCount As Integer = 0 To UBound(frmGlobal.lineColor)
                ' Colours are stored as ARGB integers and rebuilt with Color.FromArgb when read.
                myBinaryWriter.Write(frmGlobal.lineColor(lineCount).ToArgb())
                myBinaryWriter.Write(frmGlobal.lineRescaleFlag(lineCount))
                myBinaryWriter.Write(frmGlobal.lineShowLimitsFlag(lineCount))
            Next

        End Using

    End Sub

    '----------------------------------------------------------------------------------------
    '----------------------------------------------------------------------------------------
    '----------------------------------------------------------------------------------------
    Public Sub closeAllWindows()
        ' Hides every MDI child without disposing it, so later opens reuse the same forms. It is
        ' called before modal dialogs, firmware loaders, sending data and on system errors.
        frmStageOne.Visible = False
        frmStageTwo.Visible = False
        frmStageThree.Visible = False
        frmStageFour.Visible = False
        frmStageAfr.Visible = False
        frmConfig.Visible = False
        frmData.Visible = False
        frmWheelieControl.Visible = False
        frmWaterMethControl.Visible = False
        frmDataAcqSetup.Visible = False
        frmHeaterControl.Visible = False
        ' The plot window is hidden too, although setupAllWindows never reopens it.
        frmPlot.Visible = False
        frmAdvancedDiagnostics.Visible = False
    End Sub

    '----------------------------------------------------------------------------------------
    '----------------------------------------------------------------------------------------
    '----------------------------------------------------------------------------------------
    Private Sub delayTimer_tick(ByVal sender As Object, ByVal e As EventArgs)
        ' Each 100 ms tick adds one to the count that Delay waits on.
        frmGlobal.delayTimerCount = CType(frmGlobal.delayTimerCount + 1, UInt16)

    End Sub

    ''' <summary>
    ''' Busy-waits while processing messages. Every 100 ms tick adds one, so Delay(15) returns after
    ''' about 1.5 s, and Delay(0) returns at once.
    ''' </summary>
    Public Sub Delay(ByVal delayTimeInTenthsOfSeconds As Integer)

        delayTimer.Interval = 100

        'Start teh timer

        frmGlobal.delayTimerCount = 0
        ' The count is reset before the timer starts, so a tick left over from an earlier wait
        ' cannot shorten this one.
        delayTimer.Enabled = True
        ' DoEvents lets other handlers, such as menu clicks and myTimer_tick, run during the wait.
        While frmGlobal.delayTimerCount < delayTimeInTenthsOfSeconds
            System.Windows.Forms.Application.DoEvents()
        End While
        delayTimer.Enabled = False

    End Sub
    '----------------------------------------------------------------------------------------
    '----------------------------------------------------------------------------------------
    '----------------------------------------------------------------------------------------
    Private Sub frmMain_Resize(ByVal sender As Object, ByVal e As EventArgs) Handles MyBase.Resize

        ' Keeps the tune and toolbar strip against the right edge as the client width changes.
        ToolStrip3.Left = Me.ClientSize.Width - ToolStrip3.Width

    End Sub

    '--------------------------------------------------------------------------------------------
    '--------------------------------------------------------------------------------------------
    '--------------------------------------------------------------------------------------------
    Public Function myMsgBox(ByVal myMessage As String, ByVal myType As myMsgBoxType) As myMsgBoxAnswer
        ' Shows frmMsg modally, centred on this form, and returns its answer. The form is disposed
        ' after each use, so every call gets a new default instance. If anything throws, the error
        ' goes only to the debug output and the function returns the default value of
        ' myMsgBoxAnswer.
        Try
            With frmMsg
                '-------------------------------------------------------------------------
                '   setup msgbox window
                '-------------------------------------------------------------------------
                .StartPosition = FormStartPosition.CenterParent
                .myMessageString = myMessage
                .myMessageType = myType
                '-------------------------------------------------------------------------
                '   open msgbox window
                '-------------------------------------------------------------------------
                .ShowDialog(Me)
                '-------------------------------------------------------------------------
                '   save detials
                '-------------------------------------------------------------------------
                myMsgBox = .myMessageAnswer
                .Dispose()

            End With
        Catch
            Debug.Print("myMsgbox Error")
        End Try

    End Function

    ''' <summary>
    ''' Works like Delay with a 1 ms interval. Each Windows Forms timer tick takes at least the
    ''' interval and usually longer, so DelayMs(10) waits ten ticks, often well over 10 ms.
    ''' </summary>
    Public Sub DelayMs(ByVal delayTimeInMs As Integer)

        ' Timer3 is designer-created and counts through Timer3_Tick into frmGlobal.timer3Count.
        Timer3.Interval = 1

        'Start teh timer

        frmGlobal.timer3Count = 0
        Timer3.Enabled = True
        ' Messages keep being processed during the wait, so other handlers can run.
        While frmGlobal.timer3Count < delayTimeInMs
            System.Windows.Forms.Application.DoEvents()
        End While
        Timer3.Enabled = False

    End Sub

    Private Sub Timer3_Tick(ByVal sender As Object, ByVal e As EventArgs) Handles Timer3.Tick
        ' One tick adds one to timer3Count.
        frmGlobal.timer3Count = frmGlobal.timer3Count + 1

    End Sub

    Private Sub frmMain_ResizeEnd(ByVal sender As Object, ByVal e As EventArgs) Handles Me.ResizeEnd
    End Sub

    '-------------------------------------------------------
    ' Setup controller modes
    '-------------------------------------------------------
    Public Sub setupControllerType()
        ' Runs after controllerType changes. For each tune it selects the tune and disables stages
        ' below index 2 and the AFR stage, writing each one that was enabled to the controller. It
        ' then selects the previously active tune again, hides those windows and clears their open
        ' flags, rebuilds the data window and updates the menus.
        Dim tuneIndex As Byte
        Dim stageIndex As Int32
        Dim tuneRunIndex As Int32

        tuneIndex = frmGlobal.engineData.tuneIndex

        ' Writes the new type to the debug output only.
        Debug.Print("SetupControllerType: Type " & CStr(frmGlobal.engineData.controllerType))
        'turn off all stages - not that had been enabled
        For tuneRunIndex = 0 To UBound(frmGlobal.engineData.stage, 2)
            ' Each tune is selected on the controller before its stages are written.
            frmCom.manageTune(frmGlobal.MANAGE_TUNE_COMMAND_LOAD, tuneRunIndex)
            For stageIndex = 0 To UBound(frmGlobal.engineData.stage, 1)
                If (stageIndex < 2) Or (stageIndex = frmGlobal.AFR_STAGE_INDEX) Then
                    Debug.Print("enable " + CStr(stageIndex) + " " + CStr(tuneRunIndex) + " " + CStr(frmGlobal.engineData.stage(stageIndex, tuneRunIndex).enable))
                    If (frmGlobal.engineData.stage(stageIndex, tuneRunIndex).enable > 0) Then
                        frmGlobal.engineData.stage(stageIndex, tuneRunIndex).enable = 0
                        ' Only stages that were enabled are written, so unchanged ones cause no
                        ' traffic.
                        frmCom.writeStage(CByte(stageIndex), CByte(tuneRunIndex))
                    End If
                End If
            Next
        Next
        ' tuneIndex was saved before the loop, so the active tune is restored.
        frmCom.manageTune(frmGlobal.MANAGE_TUNE_COMMAND_LOAD, tuneIndex)

        'close and unregister windows if necessarys

        If frmStageOne.Visible Then
            frmStageOne.Visible = False
            ' Clearing the open flag stops setupAllWindows from reopening a window that no longer
            ' fits the controller type.
            frmGlobal.saveWindow(frmGlobal.frmStageOneWindowNumber).open = False
        End If

        If frmStageTwo.Visible Then
            frmStageTwo.Visible = False
            frmGlobal.saveWindow(frmGlobal.frmStageTwoWindowNumber).open = False
        End If

        If frmStageAfr.Visible Then
            frmStageAfr.Visible = False
            frmGlobal.saveWindow(frmGlobal.frmStageAfrWindowNumber).open = False
        End If

        If frmData.Visible Then
            ' The data window is rebuilt in place if it is visible.
            frmData.setupForm()
        End If

        ' The menus follow the new controllerType.
        setupMenus()
    End Sub

    '-------------------------------------------------------
    ' Setup stage 4 type
    '-------------------------------------------------------
    Public Sub setupStage4Type()
        ' Runs when stage4Type changes. Water/meth control and stage 3 are disabled in every tune
        ' and written back if they were enabled; then both windows are closed and their open flags
        ' cleared. savedTuneIndex holds the tune index that is selected again afterwards.
        Dim savedTuneIndex As Byte
        ' savedTuneIndex is kept only for the final tune selection after the loop.
        Dim tuneIndex As Int32

        'close s4 user control
        If frmGlobal.engineData.waterMethControl.enable > 0 Then
            ' Water/meth has a single enable, not one per tune, so it is switched off and written
            ' once.
            frmGlobal.engineData.waterMethControl.enable = 0
            frmCom.writeWaterMeth()
        End If

        'close s4 on/off stage and save state
        savedTuneIndex = frmGlobal.engineData.tuneIndex

        ' Stage index 3 is output 4; frmStageFour is built with index 3.
        For tuneIndex = 0 To UBound(frmGlobal.engineData.stage, 2) 'tunes
            frmCom.manageTune(frmGlobal.MANAGE_TUNE_COMMAND_LOAD, tuneIndex)
            ' Only tunes where output 4 was enabled are written back.
            If frmGlobal.engineData.stage(3, tuneIndex).enable > 0 Then
                frmGlobal.engineData.stage(3, tuneIndex).enable = 0
                frmCom.writeStage(3, CByte(tuneIndex))
            End If
        Next
        frmCom.manageTune(frmGlobal.MANAGE_TUNE_COMMAND_LOAD, savedTuneIndex)

        'close and unregister windows if necessary

        If frmWaterMethControl.Visible Then

            frmWaterMethControl.Visible = False
            ' The open flag is cleared so setupAllWindows does not reopen water/meth under the new
            ' type.
            frmGlobal.saveWindow(frmGlobal.frmWaterMethControlWindowNumber).open = False
        End If

        If frmStageFour.Visible Then
            frmStageFour.Visible = False
            frmGlobal.saveWindow(frmGlobal.frmStageFourWindowNumber).open = False
        End If

        If frmData.Visible Then
            ' The data window is rebuilt and the menus are updated to match the new stage4Type.
            frmData.setupForm()
        End If
        setupMenus()
    End Sub

    '----------------------------------------------------------------------------------------
    '----------------------------------------------------------------------------------------
    '----------------------------------------------------------------------------------------
    Private Sub checkForBadData()
        ' Resets out-of-range values to 0. rampType and firstGearResetType beyond their lookup
        ' arrays are reset in every stage of every tune, and a reset stage is written back at once
        ' with writeStage, whatever the online state. heaterEnableChannel beyond inputChannelArray
        ' is also reset, and only that one appears in the message.
        Dim isBadData As Boolean

        Dim errorString As String = ""
        For tuneIndex As Integer = 0 To UBound(frmGlobal.engineData.stage, 2) 'tunes
            For stageIndex As Integer = 0 To UBound(frmGlobal.engineData.stage, 1) 'stage 0-4
                isBadData = False
                ' For example, if rampTypeArray has four entries (bound 3), a stored rampType of 4
                ' becomes 0.
                If (frmGlobal.engineData.stage(stageIndex, tuneIndex).rampType > UBound(frmGlobal.rampTypeArray)) Then
                    frmGlobal.engineData.stage(stageIndex, tuneIndex).rampType = 0
                    isBadData = True
                End If
                If (frmGlobal.engineData.stage(stageIndex, tuneIndex).firstGearResetType > UBound(frmGlobal.firstGearResetTypeArray)) Then
                    frmGlobal.engineData.stage(stageIndex, tuneIndex).firstGearResetType = 0
                    isBadData = True
                End If
                If isBadData Then
                    ' A stage is written once, even when both of its fields were reset.
                    frmCom.writeStage(CByte(stageIndex), CByte(tuneIndex))
                End If
            Next
        Next

        ' The heater channel is a single setting and is not tied to a tune.
        If (frmGlobal.engineData.heaterEnableChannel > UBound(frmGlobal.inputChannelArray)) Then
            frmGlobal.engineData.heaterEnableChannel = 0
            errorString += "Heater Control" & vbCrLf
        End If

        If (errorString <> "") Then
            ' The message lists the affected modules, which is only Heater Control here.
            errorString = "Data Errors found and fixed in the following modules." & vbCrLf & vbCrLf & errorString
            errorString = errorString & vbCrLf & vbCrLf & "Please check your data."
            myMsgBox(errorString, myMsgBoxType.Critical)
        End If

    End Sub
    '----------------------------------------------------------------------------------------
    '----------------------------------------------------------------------------------------
    '----------------------------------------------------------------------------------------
    Private Sub menuTune1Button_Click(ByVal sender As Object, ByVal e As System.EventArgs) Handles menuTune1Button.Click
        ' Online, the controller is told to switch tunes before the local index changes. Offline,
        ' only engineData.tuneIndex changes. Either way setupAllWindows runs again, and the green
        ' highlight comes later from updateStatusBar.
        If frmGlobal.ecuOnline Then
            ' Tune 0 is the first tune button.
            frmCom.manageTune(frmGlobal.MANAGE_TUNE_COMMAND_LOAD, 0)
            frmGlobal.engineData.tuneIndex = 0
        Else
            'ECU not online- just change the local version of tuneIndex
            frmGlobal.engineData.tuneIndex = 0
        End If
        setupAllWindows()
    End Sub

    ''' <summary>
    ''' Same as the first tune button, with index 1.
    ''' </summary>
    Private Sub menuTune2Button_Click(ByVal sender As Object, ByVal e As System.EventArgs) Handles menuTune2Button.Click
        If frmGlobal.ecuOnline Then
            frmCom.manageTune(frmGlobal.MANAGE_TUNE_COMMAND_LOAD, 1)
            frmGlobal.engineData.tuneIndex = 1
        Else
            'ECU not online- just change the local version of tuneIndex
            frmGlobal.engineData.tuneIndex = 1
        End If

        setupAllWindows()
    End Sub

    ''' <summary>
    ''' Same as the first tune button, with index 2.
    ''' </summary>
    Private Sub menuTune3Button_Click(ByVal sender As Object, ByVal e As System.EventArgs) Handles menuTune3Button.Click
        If frmGlobal.ecuOnline Then
            frmCom.manageTune(frmGlobal.MANAGE_TUNE_COMMAND_LOAD, 2)
            frmGlobal.engineData.tuneIndex = 2
        Else
            'ECU not online- just change the local version of tuneIndex
            frmGlobal.engineData.tuneIndex = 2
        End If
        setupAllWindows()
    End Sub

    ''' <summary>
    ''' Highlights the active tune in lime green, but only while online. Offline, all three buttons
    ''' use the system control colour. An index outside 0 to 2 leaves the colours as they were.
    ''' </summary>
    Private Sub setTuneButtonColor(ByVal index As Byte)

        If frmGlobal.ecuOnline Then
            Select Case index
                Case 0
                    menuTune1Button.BackColor = Color.LimeGreen
                    menuTune2Button.BackColor = SystemColors.Control
                    menuTune3Button.BackColor = SystemColors.Control
                Case 1
                    menuTune1Button.BackColor = SystemColors.Control
                    menuTune2Button.BackColor = Color.LimeGreen
                    menuTune3Button.BackColor = SystemColors.Control

                Case 2
                    menuTune1Button.BackColor = SystemColors.Control
                    menuTune2Button.BackColor = SystemColors.Control
                    menuTune3Button.BackColor = Color.LimeGreen

            End Select
        Else
            menuTune1Button.BackColor = SystemColors.Control
            menuTune2Button.BackColor = SystemColors.Control
            menuTune3Button.BackColor = SystemColors.Control
        End If

    End Sub
    ''' <summary>
    ''' Reads everything from the controller again. On failure it shows a message and skips
    ''' rebuilding the windows; on success it reopens the saved windows.
    ''' </summary>
    Public Sub reLoadData()

        Dim mystatus As comStatus
        ' loadAllData has already repainted the strip as offline if it failed.
        mystatus = loadAllData()

        ' update the windows
        If mystatus <> comStatus.ok Then
            myMsgBox("Load Fail!", myMsgBoxType.Critical)
            frmGlobal.ecuOnline = False
        Else
            ' update the windows
            setupAllWindows()
        End If
    End Sub

    ''' <summary>
    ''' Pulls a saved settings record out of a larger data file. It scans byte by byte for the
    ''' header text, then reads the record from that offset with ReadDataFromFile. Only
    ''' FILE_STATE_GOOD counts as success; a version-1 record comes back as FILE_STATE_MAX_4 and is
    ''' reported as an import error.
    ''' </summary>
    Private Sub importFromDataAcq()
        'find file extracted out of download file

        Dim readState As Byte
        Dim readStartLocationFound As Boolean
        Dim readStartLocationIndex As Integer
        Dim readEndLocationIndex As Integer
        Dim indexFileStart As Integer

        Dim openFileDialogData As New OpenFileDialog()
        Dim myUtf8 As New System.Text.UTF8Encoding()
        Dim NxHeader As String
        Dim byteStringSearch() As Byte
        Dim searchCount As Integer

        NxHeader = "ZalvaDex"
        ' The search pattern is the 8-byte UTF-8 form of NxHeader.
        byteStringSearch = myUtf8.GetBytes(NxHeader)

        readEndLocationIndex = 0
        readStartLocationIndex = 0
        readStartLocationFound = False

        Dim nxDataFilePath As String

        openFileDialogData.InitialDirectory = frmGlobal.tuneDirectory
        openFileDialogData.Filter = "nxData Files (*.nxData)|*.nxData|All Files (*.*)|*.*"

        ' Cancel returns with engineData and ecuOnline unchanged.
        If openFileDialogData.ShowDialog(Me) = DialogResult.OK Then
            nxDataFilePath = openFileDialogData.FileName
            Dim myFileInfo As New FileInfo(nxDataFilePath)
            ' The scan gives up 1400 bytes before the end. For a 10,000-byte file the limit is
            ' offset 8600. For a file shorter than 1400 bytes the limit is negative, so the first
            ' mismatch ends the scan.
            indexFileStart = CInt(myFileInfo.Length - 1400)

            frmGlobal.tuneDirectory = System.IO.Path.GetDirectoryName(nxDataFilePath)
            Using myBinaryReader = New BinaryReader(myFileInfo.OpenRead)
                ' The first byte is read before the loop, and each pass reads the next one at its
                ' end.
                Dim readByte As Byte = myBinaryReader.ReadByte()

                While readStartLocationFound = False
                    ' readStartLocationIndex counts how many header bytes have matched in a row.
                    If readByte = byteStringSearch(readStartLocationIndex) Then
                        readStartLocationIndex += 1
                        ' The match counts as complete when the index reaches UBound, after the
                        ' first seven of the eight header bytes. The offset calculation below
                        ' relies on this.
                        If readStartLocationIndex = UBound(byteStringSearch) Then
                            readStartLocationFound = True
                        End If
                    Else
                        ' A mismatch restarts the match count from the beginning.
                        readStartLocationIndex = 0
                        ' When no header is found before the limit, the read below still starts at
                        ' the last scanned offset.
                        If readEndLocationIndex >= indexFileStart Then
                            readStartLocationFound = True
                        End If
                    End If
                    readEndLocationIndex += 1
                    ' One byte is read past the match before the loop exits.
                    readByte = myBinaryReader.ReadByte()
                End While
            End Using

            ' For example, a header starting at offset 100 completes after byte 106, leaving
            ' readEndLocationIndex at 107. Then 107 - 8 + 1 = 100, so ReadDataFromFile skips
            ' exactly to the header.
            searchCount = readEndLocationIndex - NxHeader.Length + 1
            ' Passing False treats a version-1 record as FILE_STATE_MAX_4 rather than reading it.
            readState = ReadDataFromFile(nxDataFilePath, False, searchCount)
            ' ecuOnline is cleared whatever the read result.
            frmGlobal.ecuOnline = False
            updateStatusBar()
            ' Out-of-range values are reset and windows rebuilt before the result message, so the
            ' imported data is already on screen.
            checkForBadData()
            setupAllWindows()
            ' MAX_4 and ERROR results both show the same import error.
            If readState = FILE_STATE_GOOD Then
                myMsgBox("File Imported!", myMsgBoxType.Ok)
            Else
                myMsgBox("File Import Error!", myMsgBoxType.Ok)
            End If
        End If
    End Sub


    ''' <summary>
    ''' Resets the USB device through frmCom.ftDevice.ResetDevice, stores the status in
    ''' frmCom.ftStatus and shows it as text.
    ''' </summary>
    Private Sub Button1_Click(sender As Object, e As EventArgs)
        frmCom.ftStatus = frmCom.ftDevice.ResetDevice
        MsgBox("resetDevice " + frmCom.ftStatus.ToString())
    End Sub

End Class
