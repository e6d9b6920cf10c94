Option Explicit On   'default is on

Imports System.IO

Public Class frmDataAcqSetup
    ''' <summary>
    ''' Page count at which the unit's page numbers wrap to 0. getDirectory uses it for runs whose
    ''' end page is below their start page: start 32700 and end 50 give 32751 - 32700 + 50 = 101
    ''' pages. getTheFile adds it to such an end page and subtracts it again from any read address
    ''' at or above it.
    ''' </summary>
    Const DATA_ACQ_MAX_PAGE As Integer = 32751
    '
    Const ONLINE_WIDTH As Integer = 780
    ''' <summary>
    ''' Both widths are 780, so switching between online and offline in SetupWindow leaves the form
    ''' width unchanged.
    ''' </summary>
    Const OFFLINE_WIDTH As Integer = 780
    '
    Private POINTS_PER_SAMPLE = 21
    ''' <summary>
    ''' Declared without a type, like POINTS_PER_SAMPLE above, so these are Object and arithmetic on
    ''' them is late-bound. getDirectory divides this by SAMPLE_RATE: 6.0 / 100.0 = 0.06 seconds per
    ''' page, so a run of 1000 pages is listed as 60 sec. The 6 agrees with DecodePage, which
    ''' decodes six 42-byte samples from each page.
    ''' </summary>
    Private SAMPLES_PER_PAGE = 6.0
    Private SAMPLE_RATE = 100.0 '100 ms == 10Hz
    '
    Dim startPage(64) As Single
    ''' <summary>
    ''' With startPage above, these hold per-run data in display order, filled by sortDirectory from
    ''' the unit's directory: end page, duration in seconds (maxTimeArray, set by getDirectory) and
    ''' the 1-based directory slot (fileIndex, where 0 marks an empty entry). Each array has 65
    ''' entries, indices 0 to 64.
    ''' </summary>
    Dim endPage(64) As Single
    Dim maxTimeArray(64) As Single
    Dim fileIndex(64) As Byte
    '
    Dim startPageSort(64) As UInt16
    ''' <summary>
    ''' Intermediate order used only inside sortDirectory: the compacted list reversed, before it is
    ''' rotated so that the current file comes first.
    ''' </summary>
    Dim endPageSort(64) As UInt16
    Dim maxTimeArraySort(64) As Single
    Dim fileIndexSort(64) As Byte

    ''' <summary>
    ''' Index of this form in frmGlobal.saveWindow, where its open flag, position, size and window
    ''' state are kept.
    ''' </summary>
    Dim windowNumber As Integer
    ''' <summary>
    ''' True while controls are filled in code. startCombo_SelectedIndexChanged, startTextLostFocus,
    ''' frm_Resize and moveForm all do nothing while it is True, so only user edits reach engineData
    ''' and com.writeConfig; loadData is what sets it back to False.
    ''' </summary>
    Dim setupFlag As Boolean = True
    '
    Dim myFrame(1), startFrame As MyFrameBox
    ''' <summary>
    ''' Five buttons whose Tag holds their own index; myButtonClick compares that Tag with the
    ''' BUTTON_INDEX_ values below, which are declared without a type and so are Object.
    ''' </summary>
    Dim myButton(4) As Button
    Dim startCombo(1) As MyComboBox
    Dim startText As MyTextBox
    Dim BUTTON_INDEX_SELECT = 0
    Dim BUTTON_INDEX_GET = 1
    Dim BUTTON_INDEX_VIEW = 2
    Dim BUTTON_INDEX_ERASE = 3
    Dim BUTTON_INDEX_ERASE_FILE = 4
    '
    Dim timePerPage As Single
    Dim totalStorageMinutes As Single
    ''' <summary>
    ''' Set only by fileDownLoadCancel; it stops the page loop in getTheFile and is cleared again in
    ''' getSelectedFileFromEcu after the cancel message.
    ''' </summary>
    Dim cancelFlag As Boolean
    Dim myFileLengthInSec As Single
    '
    Dim directoryForCsv As String
    Dim fileNameSave As String
    Dim label3 As Label
    '
    Dim myStageEnable(4) As Byte
    '
    Dim headerFlags(255) As Int16
    ''' <summary>
    ''' headerFlags, above, holds the 256 entries that fill the fixed header area of every .nxData
    ''' file: getTheFile first writes them as zeros, then copies 129 header bytes into entries 0 to
    ''' 128 and rewrites them; loadTheDataFromAFile reads them back for decodeHeaderBlock, which
    ''' also sets myFileIndex from entry 2.
    ''' </summary>
    Dim myFileIndex As Int16
    Dim myUser() As userType
    '
    Dim myHeaterEnable As Byte
    ''' <summary>
    ''' These fields are set only by decodeHeaderBlock from headerFlags and are read by
    ''' loadTheDataFromAFile to choose each channel's enable, unit and limits; the range values are
    ''' Int16 in the scaled units applied there.
    ''' </summary>
    Dim myWaterMethEnable As Byte
    Dim myRpmEnable As Byte
    Dim myRpmMin As Int16
    Dim myRpmMax As Int16
    Dim mySpeedEnable As Byte
    Dim mySpeedUnitsType As Byte
    Dim mySpeedMin As Int16
    Dim mySpeedMax As Int16
    Dim myTpsEnable As Byte
    Dim myTpsArmPercent As Int16
    Dim myMapEnable As Byte
    Dim myMapUnitsType As Byte
    Dim myMapRangeLow As Int16
    Dim myMapRangeHigh As Int16
    Dim myPressureEnable As Byte
    Dim myPressureUnitsType As Byte
    Dim myPressureRangeLow As Int16
    Dim myPressureRangeHigh As Int16
    Dim myLambdaEnable As Byte
    Dim myLambdaUnitsType As Byte
    Dim myLambdaRangeLow As Int16
    Dim myLambdaRangeHigh As Int16

    ''' <summary>
    ''' Set True by DecodePage for the first page, so the next decodeData call restarts the time
    ''' base at zero; it is cleared once a sample has been decoded.
    ''' </summary>
    Dim initTimeFlag As Boolean
    Dim timeForNextFileFlag As Boolean
    Dim myValidDataFlag As Boolean
    Dim myCurrentPage As Integer
    Dim headerData As Byte
    Dim ecuDirList As ListView
    Dim pcDirList As ListView
    Dim pcDirLocation As String
    Dim infoText As TextBox
    ''' <summary>
    ''' Set to 1 when updateForm sees event 3; the next event 2 clears it and reads the unit's
    ''' directory again, once.
    ''' </summary>
    Dim stateFlag As Byte

    ''' <summary>
    ''' This frame shows dataDirectory next to a Change button that picks a new directory through
    ''' currentDirectoryButton_Click.
    ''' </summary>
    Private currentDirectoryFrame As MyFrameBox
    Private currentDirectoryLabel As Label
    Private currentDirectoryButton As Button

    ''' <summary>
    ''' Builds every control through setupForm before anything else touches them, because
    ''' SetupWindow and loadData assume that startCombo, startText and both lists already exist.
    ''' </summary>
    Public Sub New()
        ' This call is required by the designer.
        InitializeComponent()
        ' Add any initialization after the InitializeComponent() call.
        Me.Text = "Data Acquisition"
        windowNumber = frmDataAcqSetupWindowNumber 'frmGlobal.WINDOW_NUMBER_DATA_ACQ_SETUP
        Me.DoubleBuffered = True
        directoryForCsv = ""
        ' Gives the shared header buffer 501 bytes; decodeData collects two bytes per sample into
        ' it and getTheFile searches it for the 170, 85 marker. getTheFile allocates it the same
        ' way again at each download.
        frmGlobal.dataAcqData.header = New Byte(500) {}
        ' Three user-voltage entries. Each gets an 8-byte name and four 4-byte arrays, matching
        ' the 25-entry blocks that decodeHeaderBlock copies (an enable byte, 8 name bytes, then
        ' four 4-byte Singles).
        ReDim myUser(2)
        '
        For ii As Integer = 0 To UBound(myUser)
            ReDim myUser(ii).nameArray(7)
            ReDim myUser(ii).valueArrayA(3)
            ReDim myUser(ii).valueArrayB(3)
            ReDim myUser(ii).voltArrayA(3)
            ReDim myUser(ii).voltArrayB(3)
        Next
        '
        setupForm()
    End Sub

    ''' <summary>
    ''' Keeps frmGlobal.windowWithFocus at this form's number while the form is active and at 0
    ''' while it is not.
    ''' </summary>
    Private Sub frmActivated(ByVal sender As Object, ByVal e As System.EventArgs) Handles Me.Activated
        frmGlobal.windowWithFocus = frmDataAcqSetupWindowNumber 'WINDOW_NUMBER_DATA_ACQ_SETUP
    End Sub
    Private Sub frmDeactivate(ByVal sender As Object, ByVal e As System.EventArgs) Handles Me.Deactivate
        frmGlobal.windowWithFocus = 0
    End Sub
    Private Sub frmFormClosing(ByVal sender As Object, ByVal e As System.Windows.Forms.FormClosingEventArgs) Handles Me.FormClosing
        ' Only a close by the user clears the open flag, so a close for any other reason keeps the
        ' window marked open; the window state is saved in every case.
        If e.CloseReason = CloseReason.UserClosing Then frmGlobal.saveWindow(windowNumber).open = False
        frmGlobal.saveWindow(windowNumber).windowState = Me.WindowState
        ' With overrideDisposeFlag set, the close is cancelled and the form is only hidden, so the
        ' same instance and its controls serve the next SetupWindow call.
        If frmGlobal.overrideDisposeFlag = True Then
            e.Cancel = True
            Me.Visible = False
        End If
    End Sub
    '
    Public Sub SetupWindow()
        ' The saved position is restored only in the Normal state, and then the saved window state
        ' is applied. loadData runs before moveForm because moveForm lays out nothing until
        ' loadData has set setupFlag to False.
        frmGlobal.saveWindow(windowNumber).open = True
        If Me.WindowState = FormWindowState.Normal Then
            Me.Top = frmGlobal.saveWindow(windowNumber).top
            Me.Left = frmGlobal.saveWindow(windowNumber).left
            Me.ClientSize = New System.Drawing.Point(OFFLINE_WIDTH, 420)
        End If
        Me.WindowState = frmGlobal.saveWindow(windowNumber).windowState
        Me.Visible = True
        setupFlag = True
        Call loadData()
        moveForm()
        '
        'online
        If frmGlobal.ecuOnline = False Then
            ' Offline, the unit frame and the two buttons that need the unit are disabled;
            ' updateForm later sets those two buttons from the acquisition event, whatever was set
            ' here.
            myFrame(0).Enabled = False
            Me.Width = OFFLINE_WIDTH
            myButton(BUTTON_INDEX_GET).Enabled = False
            myButton(BUTTON_INDEX_ERASE).Enabled = False
        Else
            myFrame(0).Enabled = True
            Me.Width = ONLINE_WIDTH
            myButton(BUTTON_INDEX_GET).Enabled = True
            myButton(BUTTON_INDEX_ERASE).Enabled = True
        End If
        ' fixDirectory takes dataDirectory by reference and appends a path separator, which every file
        ' path built in this form relies on.
        fixDirectory(dataDirectory)
        currentDirectoryLabel.Text = dataDirectory
        ' getDirectory queries the unit only when ecuOnline is True, and it refreshes the PC list
        ' in both cases.
        getDirectory()
    End Sub

    ''' <summary>
    ''' Only Normal-state bounds are stored, so a minimized or maximized form does not overwrite the
    ''' saved position and size.
    ''' </summary>
    Public Sub SaveFormPosition()
        If Me.WindowState = FormWindowState.Normal Then
            frmGlobal.saveWindow(windowNumber).top = Me.Top
            frmGlobal.saveWindow(windowNumber).left = Me.Left
            frmGlobal.saveWindow(windowNumber).width = Me.Width
            frmGlobal.saveWindow(windowNumber).height = Me.Height
        End If
    End Sub
    '
    Private Sub moveForm()
        ' Each control is placed relative to one placed earlier: the directory frame right of the
        ' start frame, the buttons beside the PC frame, and the unit frame beside the buttons. The
        ' order of these statements therefore matters.
        If setupFlag = False Then
            startFrame.Location = New Point(10, 10)
            startFrame.Size = New Point(350, 60)
            startCombo(0).Location = New Point(10, 20)
            startCombo(1).Location = New Point(startCombo(0).Right + 10, 20)
            startText.Location = New Point(startCombo(1).Right + 10, 20)
            '
            'currentDirectoryFrame
            currentDirectoryFrame.Location = New Point(startFrame.Right + 10, startFrame.Top)
            currentDirectoryFrame.Size = New Point(startFrame.Width + 40, startFrame.Height)
            currentDirectoryButton.Location = New Point(10, 20)
            currentDirectoryLabel.Location = New Point(currentDirectoryButton.Right + 10, _
                                                     currentDirectoryButton.Top + 5)

            myFrame(1).Location = New Point(10, startFrame.Bottom + 10)
            myFrame(1).Size = New Point(220, 330)
            pcDirList.Location = New Point(10, 20)
            pcDirList.Size = New Point(myFrame(1).Width - 20, 300)
            myButton(0).Location = New Point(myFrame(1).Right + 10, myFrame(1).Top + 20)
            ' Each button sits 10 pixels below the previous one, in index order.
            For ii As Int32 = 1 To UBound(myButton)
                myButton(ii).Location = New Point(myButton(ii - 1).Left, myButton(ii - 1).Bottom + 10)
            Next
            '
            myFrame(0).Location = New Point(myButton(0).Right + 10, myFrame(1).Top)
            myFrame(0).Size = New Point(350, 330)
            ecuDirList.Location = New Point(10, 20)
            ecuDirList.Size = New Point(myFrame(0).Width - 20, 300)
            '
            infoText.Location = New Point(myButton(UBound(myButton)).Left, _
                                          myButton(UBound(myButton)).Bottom + 50)
            ' infoText sits 50 pixels below the last button, takes the width of the first button,
            ' and is shown only when superUserFlag is set.
            infoText.Size = New Point(myButton(0).Width, 100)
            infoText.Visible = superUserFlag
        End If
    End Sub
    '
    Public Sub updateForm()
        ' Called from outside with the current realTimeData. Builds a block of acquisition
        ' counters for infoText, whose monospaced font keeps the padded labels aligned.
        Dim myString As String = ""
        myString &= "page         " & realTimeData.dataAcqPage & vbCrLf
        myString &= "subSector    " & realTimeData.sfmSubSector & vbCrLf
        myString &= "subSubSector " & realTimeData.sfmSubSubSector & vbCrLf
        myString &= "WrapFlag     " & realTimeData.dataAcqWrapFlag & vbCrLf
        myString &= "FileIndex    " & realTimeData.dataAcqFileIndex & vbCrLf
        infoText.Text = myString
        '
        'this will control the GET button
        Dim buttonsEnabled As Boolean = False
        ' Only events 2 and 6 enable GET and ERASE; every other value, including values not listed
        ' here, leaves buttonsEnabled False. Event 3 arms stateFlag, so the next event 2 reloads
        ' the directory once, after which stateFlag is 0 again.
        Select Case realTimeData.dataAcqEvent
            Case 0 'DATA_ACQ_EVENT_WAITING_TO_SAVE
            Case 3 'DATA_ACQ_EVENT_ABORTED
                stateFlag = 1
            Case 10 'DATA_ACQ_EVENT_COMPLETE
            Case 1 'DATA_ACQ_EVENT_IN_PROGRESS
            Case 2 'DATA_ACQ_EVENT_PAGE_COMPLETE
                buttonsEnabled = True
                If stateFlag = 1 Then
                    stateFlag = 0
                    getDirectory()
                End If
            Case 4 'DATA_ACQ_EVENT_STOPPED
            Case 5 'DATA_ACQ_EVENT_STARTED
            Case 6 'DATA_ACQ_EVENT_WAITING_FOR_PAGE_COMPLETE
                buttonsEnabled = True
            Case 7 'DATA_ACQ_EVENT_WAITING_FOR_11_PAGE_COMPLETE
            Case 8 'DATA_ACQ_EVENT_WRITING
            Case 9 'DATA_ACQ_EVENT_ERASING
        End Select
        '
        myButton(BUTTON_INDEX_GET).Enabled = buttonsEnabled
        myButton(BUTTON_INDEX_ERASE).Enabled = buttonsEnabled
    End Sub
    '
    Public Sub loadData()
        ' setupFlag is held True while the combos and the text box are set, so their handlers
        ' ignore these changes. startCombo_SelectedIndexChanged also calls loadData, and this
        ' guard stops that handler from running again on the SelectedIndex changes made here.
        setupFlag = True
        ' The stored type and logic codes are used directly as list positions, which matches
        ' because setupForm added the items in the order of dataAcqStartTypeAray and
        ' dataAcqLogicTypeArray.
        startCombo(0).SelectedIndex = engineData.dataAcqStartType
        startCombo(1).SelectedIndex = engineData.dataAcqLogicType
        '
        decodeStartValue()
        '
        setupFlag = False
    End Sub
    '
    Private Sub setupForm()
        'this routine is called before connecting to the unit b/c contrfols
        '  may be activated (via loadData call) before connect action
        '
        'setup buttons
        For ii As Integer = 0 To UBound(myButton)
            ' Each button is added to the form, tagged with its index and wired to the shared
            ' myButtonClick handler; moveForm sets the positions later.
            myButton(ii) = New Button
            Me.Controls.Add(myButton(ii))
            With myButton(ii)
                .Tag = ii
                .TextAlign = ContentAlignment.MiddleCenter
                .Width = 160
                AddHandler .Click, AddressOf myButtonClick
            End With
        Next
        myButton(BUTTON_INDEX_SELECT).Text = "Refresh Directory"
        ' The refresh button is hidden; the directory is reloaded instead by SetupWindow, after an
        ' erase, and on the event 3 then event 2 sequence in updateForm.
        myButton(BUTTON_INDEX_SELECT).Visible = False
        myButton(BUTTON_INDEX_GET).Text = "View Run on MAX5"
        myButton(BUTTON_INDEX_VIEW).Text = "View Run on PC"
        myButton(BUTTON_INDEX_ERASE).Text = "Erase All Files on MAX5"
        myButton(BUTTON_INDEX_ERASE_FILE).Text = "Erase PC File(s)"
        'setup data acq box
        startFrame = New MyFrameBox
        Me.Controls.Add(startFrame)
        With startFrame
            .Text = "Start Condition "
        End With
        ' Combo 0 picks the start condition and combo 1 the logic type; the Tag tells the shared
        ' handler which of the two changed.
        For ii As Integer = 0 To UBound(startCombo)
            'setup Start Condition box
            startCombo(ii) = New MyComboBox
            startFrame.Controls.Add(startCombo(ii))
            With startCombo(ii)
                .Items.Clear()
                .MyFormatFlag = TextFormatFlags.HorizontalCenter
                .Width = 100
                .Tag = ii
                AddHandler .SelectedIndexChanged, AddressOf startCombo_SelectedIndexChanged
            End With
        Next
        For ii As Integer = 0 To UBound(dataAcqStartTypeAray)
            startCombo(0).Items.Add(dataAcqStartTypeAray(ii))
        Next
        For ii As Integer = 0 To UBound(dataAcqLogicTypeArray)
            startCombo(1).Items.Add(dataAcqLogicTypeArray(ii))
        Next
        startText = New MyTextBox
        startFrame.Controls.Add(startText)
        With startText
            .TextAlign = HorizontalAlignment.Center
            .Width = 100
            ' The start value is committed only when the text box loses focus, not on each
            ' keystroke.
            AddHandler .LostFocus, AddressOf startTextLostFocus
        End With
        'end setup data Acq box
        '
        'data file list labels
        label3 = New Label
        ' label3 is made visible only by getTheFile during a download.
        Me.Controls.Add(label3)
        For ii As Int32 = 0 To UBound(myFrame)
            myFrame(ii) = New MyFrameBox
            Me.Controls.Add(myFrame(ii))
        Next
        myFrame(0).Text = "Files on MAX5 "
        myFrame(1).Text = "Files Saved on PC  "

        ' Four columns for the unit list, in the same order as the four strings that
        ' createDirectory puts in each row.
        Dim col0 As New ColumnHeader
        col0.Text = "File Name"
        col0.Width = 80
        col0.TextAlign = HorizontalAlignment.Center

        Dim col1 As New ColumnHeader
        col1.Text = "Size (sec)"
        col1.Width = 80
        col1.TextAlign = HorizontalAlignment.Center

        Dim col2 As New ColumnHeader
        col2.Text = "Start Page"
        col2.Width = 80
        col2.TextAlign = HorizontalAlignment.Center

        Dim col3 As New ColumnHeader
        col3.Text = "End Page"
        col3.Width = 80
        col3.TextAlign = HorizontalAlignment.Center

        '
        'local directory setup
        ecuDirList = New ListView
        myFrame(0).Controls.Add(ecuDirList)
        With ecuDirList
            .Items.Clear()
            .View = View.Details
            .GridLines = True
            .FullRowSelect = True
            ' Single selection on the unit list, so one run at a time is downloaded;
            ' getSelectedFileFromEcu still handles a count of zero and a count above one.
            .MultiSelect = False
            .Columns.Add(col0)
            .Columns.Add(col1)
            .Columns.Add(col2)
            .Columns.Add(col3)
        End With
        '
        'Setup current directroy box
        '
        currentDirectoryFrame = New MyFrameBox()
        Me.Controls.Add(currentDirectoryFrame)
        With currentDirectoryFrame
            .Text = "Data Acquisition Directory  "
        End With
        currentDirectoryLabel = New Label()
        currentDirectoryFrame.Controls.Add(currentDirectoryLabel)
        With currentDirectoryLabel
            .AutoSize = True
            ' Shows dataDirectory as it is at this point; SetupWindow replaces the text after
            ' fixDirectory has added the trailing separator.
            .Text = dataDirectory
        End With

        currentDirectoryButton = New Button()
        currentDirectoryFrame.Controls.Add(currentDirectoryButton)
        With currentDirectoryButton
            .Text = "Change"
            AddHandler .Click, AddressOf currentDirectoryButton_Click
        End With
        '
        'setup text box
        infoText = New TextBox
        Me.Controls.Add(infoText)
        With infoText
            .Multiline = True
            ' Monospaced so that the padded labels written by updateForm line up.
            .Font = New System.Drawing.Font("Courier New", 8, System.Drawing.FontStyle.Regular)
        End With
        'end setup text box
        '
        'pc data directory location
        pcDirList = New ListView
        myFrame(1).Controls.Add(pcDirList)
        Call pcDirListSetup()
    End Sub
    '
    Private Sub pcDirListSetup()
        ' Creates the PC list's single column again. ListView.Clear removes the columns as well as
        ' the items, so createOldDirectory calls this before each refresh to start from an empty
        ' list with its header. MultiSelect is on so that deleteSelectedFile can remove several
        ' files at once.
        Dim col0 As New ColumnHeader
        col0.Text = "File Name"
        col0.Width = 200
        col0.TextAlign = HorizontalAlignment.Center
        With pcDirList
            .Clear()
            .View = View.Details
            .GridLines = True
            .FullRowSelect = True
            .MultiSelect = True
            .Columns.Add(col0)
        End With
    End Sub
    '
    Private Sub frm_Resize(ByVal sender As Object, ByVal e As EventArgs) Handles Me.Resize
        ' Resize events raised while controls are still being built or filled are ignored.
        If setupFlag = False Then Call moveForm()
    End Sub
    '
    Private Sub frm_ResizeEnd(ByVal sender As Object, ByVal e As System.EventArgs) Handles Me.ResizeEnd
        Call SaveFormPosition()
    End Sub

    '
    Private Sub myButtonClick(ByVal sender As Object, ByVal e As System.EventArgs)
        ' Dispatches on the sender's Tag. FileName and baseFileName are passed by reference and
        ' filled by whichever helper is chosen.
        Dim FileName As String
        Dim baseFileName As String
        '
        Dim ButtonIndex As Integer = CType(CType(sender, Button).Tag, Integer)
        FileName = ""
        baseFileName = ""
        Dim fileFound As Boolean = False
        Select Case ButtonIndex
            Case BUTTON_INDEX_SELECT
                Call getDirectory()
            Case BUTTON_INDEX_GET
                ' getSelectedFileFromEcu downloads the selected run and returns True only when
                ' that download succeeded.
                fileFound = getSelectedFileFromEcu(FileName, baseFileName)
                If fileFound = True Then
                    Call loadTheDataFromAFile(FileName)
                    frmPlot.SetupWindow(baseFileName)
                End If
            Case BUTTON_INDEX_ERASE
                ' Whatever eraseDataAcq reports, the directory is read again so that the unit list
                ' matches the unit.
                If eraseDataAcq() = True Then
                    With frmMain
                        .myMsgBox("Data Erased!", myMsgBoxType.Ok)
                    End With
                Else
                    With frmMain
                        .myMsgBox("An Error has occured!", myMsgBoxType.Critical)
                    End With
                End If
                Call getDirectory()
            Case BUTTON_INDEX_ERASE_FILE
                ' After the selected PC files are deleted, the PC list is rebuilt from the
                ' directory.
                Call deleteSelectedFile()
                Call createOldDirectory()
            Case BUTTON_INDEX_VIEW
                ' getSelectedFileFromPC loads the selected PC file and opens the plot itself.
                fileFound = getSelectedFileFromPC(FileName, baseFileName)
        End Select
    End Sub
    '
    Public Sub loadTheDataFromAFile(ByVal fileName As String)
        ' Reads the layout that getTheFile writes: a count, 256 Int16 header entries, then one
        ' record per sample made of a Single time and 19 Singles in the order decodeData writes
        ' them. After reading, it decodes the header, sets each channel's enable, unit, limits and
        ' format, then rescales the user channels. The results go to frmGlobal.dataAcqData, which
        ' frmPlot reads.
        Dim n As Integer
        Dim i As Integer
        '
        'open the file
        Using br As New BinaryReader(File.Open(fileName, FileMode.Open))
            frmGlobal.dataAcqData.nMax = br.ReadInt32
            ' The stored count is reduced by 2 and records 0 to nMax are read: a stored count of
            ' 100 gives nMax 98, so 99 records are read.
            frmGlobal.dataAcqData.nMax = frmGlobal.dataAcqData.nMax - 2
            For ii As Integer = 0 To UBound(headerFlags)
                headerFlags(ii) = br.ReadInt16
            Next
            ' time, header and every y channel are resized to nMax + 1 entries; y must hold at
            ' least 19 channels, because j runs from 0 to 18.
            ReDim frmGlobal.dataAcqData.time(frmGlobal.dataAcqData.nMax)
            ReDim frmGlobal.dataAcqData.header(frmGlobal.dataAcqData.nMax)
            For ii As Integer = 0 To UBound(frmGlobal.dataAcqData.y)
                ReDim frmGlobal.dataAcqData.y(ii).data(frmGlobal.dataAcqData.nMax)
            Next

            For i = 0 To frmGlobal.dataAcqData.nMax
                frmGlobal.dataAcqData.time(i) = br.ReadSingle
                For j = 0 To 18
                    frmGlobal.dataAcqData.y(j).data(i) = br.ReadSingle
                Next
            Next
        End Using
        '
        'figure out what data was collected and save it   for later
        decodeHeaderBlock()
        ' decodeHeaderBlock has to come after the header read above, since every value below comes
        ' from headerFlags.
        If myMapEnable = 0 Then '0 = off
            frmGlobal.dataAcqData.y(3).enable = False
        Else
            frmGlobal.dataAcqData.y(3).enable = True
        End If
        ' Units type 0 keeps the MAP data as stored and divides the limits by 100, so a limit of
        ' 1500 becomes 15.00. Any other type multiplies the data by 10 and divides the limits by
        ' 10: a stored 1.23 becomes 12.3 and a limit of 1500 becomes 150.0.
        If myMapUnitsType = 0 Then '0 = MAP_UNITS_IN_HG_PSI (after decoding)
            frmGlobal.dataAcqData.y(3).unit = "psi"
            frmGlobal.dataAcqData.y(3).limits(0) = myMapRangeLow / 100
            frmGlobal.dataAcqData.y(3).limits(1) = myMapRangeHigh / 100
            frmGlobal.dataAcqData.y(3).format = "F2"
        Else
            frmGlobal.dataAcqData.y(3).unit = "kpa"
            For ii As Integer = 0 To UBound(frmGlobal.dataAcqData.y(3).data)
                frmGlobal.dataAcqData.y(3).data(ii) = frmGlobal.dataAcqData.y(3).data(ii) * 10
            Next
            frmGlobal.dataAcqData.y(3).limits(0) = myMapRangeLow / 10
            frmGlobal.dataAcqData.y(3).limits(1) = myMapRangeHigh / 10
            frmGlobal.dataAcqData.y(3).format = "F1"
        End If
        If mySpeedEnable > 0 Then
            frmGlobal.dataAcqData.y(1).enable = True
        Else
            frmGlobal.dataAcqData.y(1).enable = False
        End If
        ' The speed limits are kept in tenths: a stored 1200 gives a limit of 120.0.
        If mySpeedUnitsType = 0 Then
            'MPH
            frmGlobal.dataAcqData.y(1).unit = "MPH"
        Else '1 
            frmGlobal.dataAcqData.y(1).unit = "KPH"
        End If
        frmGlobal.dataAcqData.y(1).limits(0) = mySpeedMin / 10
        frmGlobal.dataAcqData.y(1).limits(1) = mySpeedMax / 10
        If myPressureEnable > 0 Then
            frmGlobal.dataAcqData.y(5).enable = True
        Else
            frmGlobal.dataAcqData.y(5).enable = False
        End If
        If myPressureUnitsType = 0 Then '0:EDIT_PRESSURE_UNITS_PSI
            frmGlobal.dataAcqData.y(5).unit = "psi"
        Else
            frmGlobal.dataAcqData.y(5).unit = "kpa"
        End If
        ' The pressure limits are used as stored, with no scaling.
        frmGlobal.dataAcqData.y(5).limits(0) = myPressureRangeLow
        frmGlobal.dataAcqData.y(5).limits(1) = myPressureRangeHigh
        If myLambdaEnable > 0 Then
            frmGlobal.dataAcqData.y(4).enable = True
        Else
            frmGlobal.dataAcqData.y(4).enable = False
        End If
        If myLambdaUnitsType = 0 Then '0:EDIT_LAMBDA_UNITS_LAMBDA
            frmGlobal.dataAcqData.y(4).unit = "lambda"
        Else
            frmGlobal.dataAcqData.y(4).unit = "AFR"
        End If
        ' The lambda limits are in hundredths: a stored 85 gives 0.85.
        frmGlobal.dataAcqData.y(4).limits(0) = myLambdaRangeLow / 100
        frmGlobal.dataAcqData.y(4).limits(1) = myLambdaRangeHigh / 100
        If myRpmEnable > 0 Then
            frmGlobal.dataAcqData.y(0).enable = True
        Else
            frmGlobal.dataAcqData.y(0).enable = False
        End If
        ' The RPM limits are used unscaled.
        frmGlobal.dataAcqData.y(0).limits(0) = myRpmMin
        frmGlobal.dataAcqData.y(0).limits(1) = myRpmMax
        If myTpsEnable > 0 Then
            frmGlobal.dataAcqData.y(2).enable = True
        Else
            frmGlobal.dataAcqData.y(2).enable = False
        End If
        ' Only the lower TPS limit is set, from tenths: 800 gives 80.0.
        frmGlobal.dataAcqData.y(2).limits(0) = myTpsArmPercent / 10
        If myUser(0).enable > 0 Then
            frmGlobal.dataAcqData.y(13).enable = True
            frmGlobal.dataAcqData.y(13).format = "F2"
        Else
            frmGlobal.dataAcqData.y(13).enable = False
        End If
        If myUser(1).enable > 0 Then
            frmGlobal.dataAcqData.y(14).enable = True
            frmGlobal.dataAcqData.y(14).format = "F2"
        Else
            frmGlobal.dataAcqData.y(14).enable = False
        End If
        If myUser(2).enable > 0 Then
            frmGlobal.dataAcqData.y(15).enable = True
            frmGlobal.dataAcqData.y(15).format = "F2"
        Else
            frmGlobal.dataAcqData.y(15).enable = False
        End If
        ' Channel 6 is always enabled and channels 16 to 18 are always disabled, whatever the
        ' header says; superUserFlag below can still switch them on.
        frmGlobal.dataAcqData.y(6).enable = True
        frmGlobal.dataAcqData.y(16).enable = False
        frmGlobal.dataAcqData.y(17).enable = False
        frmGlobal.dataAcqData.y(18).enable = False
        ' Output #6 enables channels 7, 8 and 9 together; without it, channel 9 is off and
        ' channels 7 and 8 follow their own stage flags.
        If myStageEnable(4) > 0 Then '1:bit5(Output #6)
            frmGlobal.dataAcqData.y(7).enable = True
            frmGlobal.dataAcqData.y(8).enable = True
            frmGlobal.dataAcqData.y(9).enable = True
        Else
            frmGlobal.dataAcqData.y(9).enable = False
            If myStageEnable(0) > 0 Then  '0:bit1(pri ign 1)
                frmGlobal.dataAcqData.y(7).enable = True
            Else
                frmGlobal.dataAcqData.y(7).enable = False
            End If
            If myStageEnable(1) > 0 Then   '0:bit2(pri ign 2)
                frmGlobal.dataAcqData.y(8).enable = True
            Else
                frmGlobal.dataAcqData.y(8).enable = False
            End If
        End If
        If myStageEnable(2) > 0 Then '2:bit3(pri ign 3)
            frmGlobal.dataAcqData.y(10).enable = True
        Else
            frmGlobal.dataAcqData.y(10).enable = False
        End If
        ' Water/meth takes precedence over output #4 for channel 11, and the choice also changes
        ' that channel's label.
        If myWaterMethEnable > 0 Then '4:bit5(Water/Meth)
            frmGlobal.dataAcqData.y(11).text = "Water/Meth"
            frmGlobal.dataAcqData.y(11).enable = True
        Else
            If myStageEnable(3) > 0 Then '3:bit4(output #4)
                frmGlobal.dataAcqData.y(11).enable = True
                frmGlobal.dataAcqData.y(11).text = "Output #4"
            Else
                frmGlobal.dataAcqData.y(11).enable = False
            End If
        End If
        frmGlobal.dataAcqData.y(12).enable = (myHeaterEnable > 0)
        ' superUserFlag switches every channel on but leaves the units, limits and formats set
        ' above.
        If superUserFlag = True Then
            For ii As Integer = 0 To UBound(frmGlobal.dataAcqData.y)
                frmGlobal.dataAcqData.y(ii).enable = True
            Next
        End If
        'User Variables
        For ii As Integer = 0 To 2
            ' User channels 13 to 15 take their label from the decoded name, and each sample is
            ' mapped through the two-point line from the header, even when that channel is
            ' disabled.
            n = 13 + ii
            frmGlobal.dataAcqData.y(n).text = myUser(ii).name
            For jj As Integer = 0 To frmGlobal.dataAcqData.nMax
                Dim volts As Single
                Dim value As Single
                volts = frmGlobal.dataAcqData.y(n).data(jj)
                With myUser(ii)
                    ' Linear interpolation: with voltA 0.5, valueA 0, voltB 4.5 and valueB 100, a
                    ' reading of 2.5 gives 0 + 100 / 4 × 2 = 50. Equal voltA and voltB divide by
                    ' zero in Single arithmetic, which yields Infinity or NaN rather than an
                    ' exception.
                    value = .valueA + (.valueB - .valueA) / (.voltB - .voltA) * (volts - .voltA)
                End With
                frmGlobal.dataAcqData.y(n).data(jj) = value
            Next
        Next
    End Sub

    ''' <summary>
    ''' Shows frmMsg modally, placed relative to the main form, this form and frame 0, and returns
    ''' its answer. Any exception is only printed to the debug output, and the function then returns
    ''' the default value of myMsgBoxAnswer.
    ''' </summary>
    Private Function myMsgBox(ByVal myMessage As String, _
                              ByVal myType As myMsgBoxType) As myMsgBoxAnswer
        Try
            frmMsg.StartPosition = FormStartPosition.Manual
            frmMsg.Top = frmMain.Top + Me.Top + myFrame(0).Top + 120
            frmMsg.Left = frmMain.Left + Me.Left + myFrame(0).Left + 20
            frmMsg.myMessageString = myMessage
            frmMsg.myMessageType = myType

            frmMsg.ShowDialog(Me)
            myMsgBox = frmMsg.myMessageAnswer
            frmMsg.Dispose()
        Catch
            Debug.Print("myMsgbox Error")

        End Try


    End Function
    '
    Private Function decodeFileHeader() As String
        ' dataAcquisitionSpeedUnits = 0 For MPH
        '                           = 1 For KPH
        'dataAcquisitionMapUnits = MAP_UNITS_IN_HG_PSI
        '                        = MAP_UNITS_KPA_10KPA
        'dataAcquisitionPressureUnits = 0 = PSI
        '                               1 = KPA
        'dataAcquisitionLambdaUnits  = 0 lambda
        '                              1 AFR
        myMapUnitsType = 0 'MAP_UNITS_IN_HG_PSI
        ' Both unit fields are forced to 0 just before they are tested, so the CSV header always
        ' carries the mph and psi labels; loadTheDataFromAFile sets them again through
        ' decodeHeaderBlock. The string is never empty, so the empty-string check in DecodePage
        ' never flags it.
        mySpeedUnitsType = 0 'MPH
        Dim myString As String
        ' The 22 columns match the 22 values that decodeData puts on each CSV line: the time, the
        ' two header bytes and 19 readings.
        myString = "Time,H1,H2" 'H1 = header byte 1, H2 = header byte 2
        myString &= ",RPM"
        If mySpeedUnitsType = 0 Then 'MPH
            myString &= ",Speed (mph)"
        Else ' KPH
            myString &= ",Speed (kph)"
        End If
        myString &= ",TPS (%)"
        If myMapUnitsType = 0 Then 'MAP_UNITS_IN_HG_PSI Then
            myString &= ",MAP (psi)"
        Else
            myString &= ",MAP (kpa)"
        End If
        myString &= ",Lambda"
        myString &= ",Pressure"
        myString &= ",Battery (v)"
        myString &= ",Output #1"
        myString &= ",Output #2"
        myString &= ",Lambda Factor"
        myString &= ",Output #3"
        myString &= ",Output #4"
        myString &= ",Heater"
        myString &= ",Analog A"
        myString &= ",Analog B"
        myString &= ",Analog C"
        myString &= ",Ex1"
        myString &= ",Ex2"
        myString &= ",Ex3"
        '
        Return myString
    End Function

    ''' <summary>
    ''' Decodes one sample buffer into a CSV line and writes the time and 19 Singles to bw. Layout:
    ''' bytes 0 and 1 are a 16-bit counter, bytes 2 and 3 are two header bytes, then come 19
    ''' two-byte readings, 42 bytes in all, which matches the list count of 21 set in getTheFile. It
    ''' also updates the shared acquisition time, counter and header counter, and adds one to
    ''' frmGlobal.dataAcqData.nMax.
    ''' </summary>
    Private Function decodeData(ByVal x() As Byte, _
                                ByVal initTimeFlag As Boolean, _
                                ByVal bw As System.IO.BinaryWriter) As String
        '
        'NOTE: All other variables were changed, salt, air, map, ...
        'the data is decoded in this list.  Thier is NO look up table!
        Dim myData As Single
        Dim deltaTime As Single
        Dim myString As String
        ' High byte first: x(0) = 1 and x(1) = 44 give 256 + 44 = 300.
        myData = x(0) * 256 + x(1) 'first 2 header bytes
        ' The first sample of a download sets the time to zero and makes its counter the
        ' reference; the header counter restarts, so header bytes are gathered from the start of
        ' the buffer.
        If initTimeFlag = True Then
            dataAcquisitionTime = 0
            dataAcquisitionTcnt = myData
            dataAcquisitionTcntOld = dataAcquisitionTcnt
            dataAcquisitionHeaderCounter = 0
        Else
            dataAcquisitionTcnt = myData
            deltaTime = dataAcquisitionTcnt - dataAcquisitionTcntOld
            dataAcquisitionTcntOld = dataAcquisitionTcnt
            ' The 16-bit counter wraps: an old value of 65000 and a new value of 500 give -64500,
            ' plus 65536 is 1036, so 1036 / 375000 is added to the time.
            If deltaTime < 0 Then
                deltaTime = 65536 + deltaTime
            End If
            dataAcquisitionTime = dataAcquisitionTime + deltaTime / 375000
        End If
        Dim i As Integer = 2
        myString = ""
        ' nMax counts samples; getTheFile zeroes it before a download and stores the final count
        ' at the start of the file.
        frmGlobal.dataAcqData.nMax = frmGlobal.dataAcqData.nMax + 1
        myString = Format(dataAcquisitionTime, "0.000") 'took out /1000
        bw.Write(dataAcquisitionTime)

        'first 2 bytes (0,1) are header
        If dataAcquisitionHeaderCounter < UBound(frmGlobal.dataAcqData.header) - 1 Then
            ' Header bytes are gathered two per sample while the counter is below 499, so the
            ' header block is spread over consecutive samples and getTheFile later searches the
            ' buffer for its marker.
            frmGlobal.dataAcqData.header(dataAcquisitionHeaderCounter) = x(i)
            frmGlobal.dataAcqData.header(dataAcquisitionHeaderCounter + 1) = x(i + 1)
            dataAcquisitionHeaderCounter = dataAcquisitionHeaderCounter + 2
        End If
        'end get the 2 header bytes
        '
        'decode the time 
        myData = x(i)
        ' The same two header bytes also go into the H1 and H2 CSV columns.
        myString = myString & "," & Format(myData, "0")
        myData = x(i + 1)
        myString = myString & "," & Format(myData, "0")
        i += 2
        '
        'decode RPM
        'frmGlobal.dataAcqData.y(0)
        myData = SignedIntConversion(x(i), x(i + 1)) 'decode Data
        ' Each reading is written as a 4-byte Single, the type of myData, giving the 19 Singles
        ' per record that loadTheDataFromAFile reads.
        myString = myString & "," & Format(myData, "0")
        bw.Write(myData)
        i += 2
        '
        'Speed
        'frmGlobal.dataAcqData.y(1)
        myData = SignedIntConversion(x(i), x(i + 1)) / 10
        ' The CSV text is rounded by its format string while the binary file keeps the scaled
        ' Single: speed is divided by 10 but printed with no decimals.
        myString = myString & "," & Format(myData, "0")
        bw.Write(myData)
        i += 2
        '
        'TPS
        'frmGlobal.dataAcqData.y(2)
        myData = SignedIntConversion(x(i), x(i + 1)) / 10
        myString = myString & "," & Format(myData, "0.0")
        bw.Write(myData)
        i += 2
        '
        'MAP
        'frmGlobal.dataAcqData.y(3)
        myData = SignedIntConversion(x(i), x(i + 1)) / 100
        myString = myString & "," & Format(myData, "0.0")
        bw.Write(myData)
        i += 2
        '
        'Lambda
        'frmGlobal.dataAcqData.y(4)
        myData = SignedIntConversion(x(i), x(i + 1)) / 100
        myString = myString & "," & Format(myData, "0.00")
        bw.Write(myData)
        i += 2
        '
        'Pressure
        'frmGlobal.dataAcqData.y(5)
        myData = SignedIntConversion(x(i), x(i + 1))
        myString = myString & "," & Format(myData, "0")
        bw.Write(myData)
        i += 2
        '
        'Battery Volts
        'frmGlobal.dataAcqData.y(6)
        myData = unSignedIntConversion(x(i), x(i + 1)) / 100
        ' Battery volts come from the unsigned conversion divided by 100: a pair that converts to
        ' 1250 gives 12.50.
        myString = myString & "," & Format(myData, "0.0")
        bw.Write(myData)
        i += 2
        '
        'add in stage data
        myData = SignedIntConversion(x(i), x(i + 1)) / 10
        ' Six readings in tenths follow, each written to both outputs.
        myString = myString & "," & Format(myData, "0.0")
        bw.Write(myData)
        i += 2
        '
        myData = SignedIntConversion(x(i), x(i + 1)) / 10
        myString = myString & "," & Format(myData, "0.0")
        bw.Write(myData)
        i += 2
        '
        myData = SignedIntConversion(x(i), x(i + 1)) / 10
        myString = myString & "," & Format(myData, "0.0")
        bw.Write(myData)
        i += 2
        '
        myData = SignedIntConversion(x(i), x(i + 1)) / 10
        myString = myString & "," & Format(myData, "0.0")
        bw.Write(myData)
        i += 2
        myData = SignedIntConversion(x(i), x(i + 1)) / 10
        myString = myString & "," & Format(myData, "0.0")
        bw.Write(myData)
        i += 2
        myData = SignedIntConversion(x(i), x(i + 1)) / 10
        myString = myString & "," & Format(myData, "0.0")
        bw.Write(myData)
        i += 2
        '
        'enable stage voltage display
        myData = (SignedIntConversion(x(i), x(i + 1)) / 1000)
        ' Three readings in thousandths follow: a pair that converts to 2500 gives 2.50.
        myString = myString & "," & Format(myData, "0.00")
        bw.Write(myData)
        i += 2
        myData = (SignedIntConversion(x(i), x(i + 1)) / 1000)
        myString = myString & "," & Format(myData, "0.00")
        bw.Write(myData)
        i += 2
        myData = (SignedIntConversion(x(i), x(i + 1)) / 1000)
        myString = myString & "," & Format(myData, "0.00")
        bw.Write(myData)
        i += 2
        'User Voltages
        'frmGlobal.dataAcqData.y(13)
        'frmGlobal.dataAcqData.y(14)
        'frmGlobal.dataAcqData.y(15)
        myData = SignedIntConversion(x(i), x(i + 1))
        ' The last three readings are written unscaled; loadTheDataFromAFile applies the user
        ' scaling when the file is loaded.
        myString = myString & "," & Format(myData, "0.0") 'User Variable #1
        bw.Write(myData)
        i += 2
        myData = SignedIntConversion(x(i), x(i + 1))
        myString = myString & "," & Format(myData, "0.0") 'User Variable #2
        bw.Write(myData)
        i += 2
        myData = SignedIntConversion(x(i), x(i + 1))
        myString = myString & "," & Format(myData, "0.0") 'User Variable #3
        bw.Write(myData)
        i += 2
        ' The line is never empty, so DecodePage always writes it and clears initTimeFlag after
        ' the first sample.
        Return myString
    End Function
    '
    Private Function getFileName() As String
        'this is called wnen GettoFile is called and uses the File saver dialog
        'box if not it is typed in by the user
        SaveFileDialog1.Filter = "CSV Files (*.csv)|*.csv|All Files (*.*)|*.*"
        ' Returns the chosen CSV path, or an empty string when the dialog is cancelled or no name
        ' is given; with OverwritePrompt off, an existing file is accepted without confirmation.
        SaveFileDialog1.DefaultExt = ".csv"
        SaveFileDialog1.OverwritePrompt = False
        SaveFileDialog1.FilterIndex = 1
        If SaveFileDialog1.ShowDialog(Me) = DialogResult.OK Then
            If SaveFileDialog1.FileName <> "" Then
                Return SaveFileDialog1.FileName
            Else
                Return ""
            End If
        Else
            Return ""
        End If
    End Function
    '

    Public Sub decodeStartValue()
        'convert from ECU Bytes w/ different units to Screen unis
        'example: low resolution MAP into PSI for display on SCREEN
        '
        'SCREEN = ECUBYTES * mult_term + offset_term (for slope/intercept)
        Dim formatString As String = "F0"
        ' Sets startText's format, limits and displayed value for the current start type.
        ' mult_term and offset_term are passed to startText as myMaxValue and myMinValue: the
        ' maximum is 300 for MAP in psi with one decimal, 3000 for kPa, 100 for TPS, 20000 for RPM
        ' and 1 for digital. An unknown type shows an error and keeps the defaults of F0, 5, 0 and
        ' a displayed 0.
        Dim displayValue As Single = 0
        Dim offset_term As Single = 0
        Dim mult_term As Single = 5
        Select Case engineData.dataAcqStartType
            Case DATA_ACQ_START_INPUT2 'DATA_ACQ_START_TYPE_DIGITAL
                mult_term = 1
                formatString = "F0"
                ' A digital start value is normalised to 1 or 0 and written back to engineData, so
                ' any positive stored value becomes 1.
                If engineData.dataAcqStartValue > 0 Then
                    engineData.dataAcqStartValue = 1 'DATA_START_HIGH
                Else
                    engineData.dataAcqStartValue = 0 'DATA_START_LOW
                End If
                displayValue = engineData.dataAcqStartValue
            Case DATA_ACQ_START_MAP 'DATA_ACQ_START_TYPE_MAP
                Select Case engineData.mapUnitsType
                    Case PRESSURE_UNITS_PSI 'EDIT_MAP_UNITS_InHG 'PSI
                        mult_term = 300
                        offset_term = 0
                        formatString = "F1"
                    Case PRESSURE_UNITS_KPA 'EDIT_MAP_UNITS_KPA
                        mult_term = 3000
                        offset_term = 0
                        formatString = "F0"
                End Select
                ' MAP and TPS values go through ecuUnitsToPressure and ecuUnitsToPercent, the
                ' counterparts of the calls in encodeStartValue; RPM and digital values are shown
                ' as stored. For MAP with a unit type other than the two listed, the limits stay
                ' at the defaults.
                displayValue = ecuUnitsToPressure(engineData.dataAcqStartValue, 0, engineData.mapUnitsType, False)
            Case DATA_ACQ_START_TPS 'DATA_ACQ_START_TYPE_TPS
                mult_term = 100
                formatString = "F1"
                displayValue = ecuUnitsToPercent(engineData.dataAcqStartValue)
            Case DATA_ACQ_START_RPM 'DATA_ACQ_START_TYPE_RPM
                mult_term = 20000
                formatString = "F0"
                displayValue = engineData.dataAcqStartValue
            Case Else
                frmMain.myMsgBox("frmDataAcqSetup: " & _
                                    "decodeStartValue " & CStr(engineData.dataAcqStartType), _
                                      myMsgBoxType.Critical)
        End Select
        With startText
            .myFormat = formatString
            .myMaxValue = mult_term
            .myMinValue = offset_term
            .Text = Format(displayValue, .myFormat)
        End With
    End Sub
    '
    Private Sub pickStartValues()
        'statup values for ecu b/c we reset datat
        '
        Select Case engineData.dataAcqStartType
            ' Gives engineData a default start value after the start type changes: 1 for digital,
            ' 1500 for MAP in either unit, 800 for TPS and 2000 for RPM. Any other type keeps its
            ' old value.
            Case DATA_ACQ_START_INPUT2 'DATA_ACQ_START_TYPE_DIGITAL
                engineData.dataAcqStartValue = 1
            Case DATA_ACQ_START_MAP 'DATA_ACQ_START_TYPE_MAP
                If engineData.mapUnitsType = PRESSURE_UNITS_PSI Then 'EDIT_MAP_UNITS_InHG
                    engineData.dataAcqStartValue = 1500
                Else
                    engineData.dataAcqStartValue = 1500
                End If
            Case DATA_ACQ_START_TPS 'DATA_ACQ_START_TYPE_TPS
                engineData.dataAcqStartValue = 800
            Case DATA_ACQ_START_RPM 'DATA_ACQ_START_TYPE_RPM
                engineData.dataAcqStartValue = 2000
        End Select
    End Sub

    '
    Private Sub startCombo_SelectedIndexChanged(ByVal sender As Object, ByVal e As System.EventArgs)
        ' Ignored while setupFlag is True. A new start type gets its default start value first,
        ' then loadData redraws the text box for it, and only then is the configuration sent with
        ' com.writeConfig. Selecting the value that is already stored sends nothing.
        Dim ComboIndex As Integer = CType(CType(sender, MyComboBox).Tag, Integer)
        Dim somethingChangedFlag As Boolean = False
        Dim dataValue As Byte
        If setupFlag = False Then
            dataValue = startCombo(ComboIndex).SelectedIndex
            Select Case ComboIndex
                Case 0 'Start Condition
                    If dataValue <> engineData.dataAcqStartType Then
                        engineData.dataAcqStartType = dataValue
                        Call pickStartValues()
                        somethingChangedFlag = True
                    End If
                Case 1 'Logic
                    If dataValue <> engineData.dataAcqLogicType Then
                        engineData.dataAcqLogicType = dataValue
                        somethingChangedFlag = True
                    End If
            End Select
            If somethingChangedFlag = True Then
                loadData()
                com.writeConfig()
            End If
        End If
    End Sub
    '
    Private Sub startTextLostFocus(ByVal sender As Object, ByVal e As System.EventArgs)
        ' Reads startText.myValue, encodes it for the current start type, and sends the
        ' configuration only when the encoded value differs from the stored one, so leaving the
        ' box unchanged writes nothing.
        Dim myValue As Int16
        Dim myTextBoxValue As Single
        If setupFlag = False Then
            myTextBoxValue = startText.myValue
            '
            myValue = encodeStartValue(myTextBoxValue)
            '
            If engineData.dataAcqStartValue <> myValue Then
                engineData.dataAcqStartValue = myValue
                com.writeConfig()
            End If
        End If
    End Sub
    '
    Private Function encodeStartValue(ByVal x As Single) As Int16
        ' Inverse of decodeStartValue. For digital, 0.5 or more gives 1, so 0.4 gives 0. MAP and
        ' TPS go through pressureToEcuUnits and percentToEcuUnits. RPM uses CShort, which rounds a
        ' tie to the nearest even value (2000.5 gives 2000) and throws OverflowException above
        ' 32767. An unknown type gives 0.
        Dim myValue As Int16
        myValue = 0
        Select Case engineData.dataAcqStartType
            Case DATA_ACQ_START_INPUT2 'DATA_ACQ_START_TYPE_DIGITAL
                If x >= 0.5 Then  '0.002 v
                    myValue = 1 'DATA_START_HIGH
                Else
                    myValue = 0 'DATA_START_LOW
                End If
            Case DATA_ACQ_START_MAP 'DATA_ACQ_START_TYPE_MAP
                myValue = pressureToEcuUnits(x, _
                                             engineData.mapType, _
                                             engineData.mapUnitsType, _
                                             False)
            Case DATA_ACQ_START_TPS 'DATA_ACQ_START_TYPE_TPS
                myValue = percentToEcuUnits(x)
            Case DATA_ACQ_START_RPM 'DATA_ACQ_START_TYPE_RPM
                myValue = CShort(x)
        End Select
        Return myValue
    End Function

    ''' <summary>
    ''' Byte count of one sample: 2 for the time, plus 2 for each set bit across
    ''' engineData.dataAcqSaveList. A list holding 5 and 128 has three set bits, so the result is 2
    ''' + 6 = 8.
    ''' </summary>
    Private Function computeChannels() As UInt16
        Dim myValue As UInt16
        Dim dataEnableFlag As Byte
        'first time byte 1st byte
        myValue = 2 '2 bytes for time
        For ii As Integer = 0 To UBound(engineData.dataAcqSaveList)
            For jj As Integer = 0 To 7
                ' 2 ^ jj is a Double, converted to the mask bytes 1, 2, 4 and so on up to 128.
                dataEnableFlag = CType(2 ^ jj, Byte)
                If (engineData.dataAcqSaveList(ii) And dataEnableFlag) <> 0 Then
                    myValue = myValue + 2
                End If
            Next
        Next
        Return myValue
    End Function
    '
    Private Function fixNumber(ByVal data As Integer) As String
        ' Pads to three digits: 7 gives "007" and 42 gives "042", while 123 and above are
        ' unchanged. A negative value counts as below 10, so -5 gives "00-5".
        Dim paddedNumber As String = ""
        If data < 10 Then
            paddedNumber = "00" & data.ToString("F0")
        Else
            If data < 100 Then
                paddedNumber = "0" & data.ToString("F0")
            Else
                paddedNumber = data.ToString("F0")
            End If
        End If
        Return paddedNumber
    End Function
    '
    Private Function DecodePage(ByVal headerFlag As Boolean, _
                                ByVal sw As System.IO.StreamWriter, _
                                ByVal bw As System.IO.BinaryWriter) As Boolean

        ' Decodes the page held in dataAcqPage into samples of dataAcquisitionListCount × 2 bytes,
        ' which is 42 with a count of 21. Offsets 0, 42, 84, 126, 168 and 210 are decoded; after
        ' 210 the offset becomes 252, which is not below 256 - 42 = 214, so the loop stops after
        ' six samples per page. Returns True only when the CSV header could not be built.
        Dim myTempData(256) As Byte
        Dim nextPageFlag As Boolean
        Dim myFatalError As Boolean = False
        Dim myString As String
        Dim ii As Integer
        Dim jj As Integer
        'NOTE: since the 32K pages are not an exact amount the page
        '      wraps around to the front
        'NOTE: only valid data is processed and stored (ignore ST stuff)
        'Add Header if the first page
        If headerFlag = True Then
            ' On the header call only the CSV header is written and the loop is skipped, so the
            ' page read for it yields no samples; initTimeFlag stays True for the first sample of
            ' the next call.
            initTimeFlag = True
            myString = decodeFileHeader()
            If myString = "" Then myFatalError = True
            sw.WriteLine(myString)
            ii = 0
            nextPageFlag = True
        Else
            nextPageFlag = False
            ii = 0
        End If
        'get DATA_ACQ_COUNT_PER_LIST samples a time
        'use the current setup on the loadData form
        If myFatalError = True Then nextPageFlag = True
        Do While nextPageFlag = False
            jj = 0
            'the next line of data is the number data bytes
            For pp As Integer = ii To ii + frmGlobal.dataAcquisitionListCount * 2
                ' The copy bound is inclusive, so 43 bytes are copied for a count of 21, and
                ' decodeData reads the first 42. The sample at offset 210 reads up to byte 252 of
                ' the page buffer.
                myTempData(jj) = dataAcqPage(pp)
                jj += 1
            Next
            '
            'fill in blank space if not all bytes were filled
            For kk As Integer = jj To UBound(myTempData)
                ' Unused buffer bytes are set to 255.
                myTempData(kk) = 255 'end of buffer characters
            Next
            'end fill
            '      
            'get time then get each sample data
            'add end of line code
            ii += frmGlobal.dataAcquisitionListCount * 2
            myString = decodeData(myTempData, initTimeFlag, bw)
            ' initTimeFlag is cleared after the first decoded sample, so later samples accumulate
            ' time differences.
            If myString <> "" Then initTimeFlag = False
            If myString <> "" Then sw.WriteLine(myString)
            If ii >= 256 - frmGlobal.dataAcquisitionListCount * 2 Then nextPageFlag = True
        Loop
        Return myFatalError
    End Function
    '
    Private Sub getDirectory()
        'get the directory from ECU
        '
        Dim directoryCount As Integer
        ' Each step depends on the one before: readDataAcqDirectory, then readDataAcqFileList,
        ' then readRealTime before sortDirectory, which uses realTimeData.dataAcqFileIndex, and
        ' then the durations. When the form is offline, or after a failed read, the unit list is
        ' left as it was, while the PC list is still refreshed.
        Dim myFactor As Single
        Dim myPage As Single
        Dim readOk As Boolean
        If ecuOnline = True Then
            '
            'read the data Acquisition directory information
            'myEcuMiscData.startPage, myEcuMiscData.endPage, myEcuMiscData.dataFilesPresent..
            'These are written the ECU from 0 to DATA_ACQ_MAX_DIRECTORY_SIZE, but
            'the files start with 1 and end with the last file = myEcuMiscData.dataFilesPresent
            'readOk may be false if ECU turned off and we are online
            readOk = readDataAcqDirectory()
            If readOk = True Then
                '
                'get a list of files from the ECU
                readOk = readDataAcqFileList()
                'readDataAcqFileList could be False
                '    is the ECU is turned off and we are online
                If readOk = True Then
                    'get realtime information so plot will have all the data
                    readRealTime()
                    '
                    directoryCount = sortDirectory()
                    'check to see if there are any files there
                    If directoryCount >= 0 Then
                        'converted from page numbers to time 
                        'Page # to time
                        'time = (endpage-startpage)*SAMPLES_PER_PAGE/SAMPLE_RATE
                        myFactor = SAMPLES_PER_PAGE / SAMPLE_RATE
                        ' directoryCount is the number of files returned by sortDirectory, so this
                        ' loop also covers index directoryCount, the extra entry that
                        ' sortDirectory leaves empty. With 0 files, the loop still runs once over
                        ' the zeroed index 0.
                        For ii As Integer = 0 To directoryCount
                            ' Durations: start 100 and end 1100 give 1000 × 0.06 = 60 seconds; a
                            ' wrapped run from 32700 to 50 gives 101 × 0.06 = 6.06 seconds.
                            If startPage(ii) > endPage(ii) Then
                                'the time wraps around and modification is needed
                                myPage = DATA_ACQ_MAX_PAGE - startPage(ii) + endPage(ii)
                                maxTimeArray(ii) = myPage * myFactor
                            Else
                                maxTimeArray(ii) = (endPage(ii) - startPage(ii)) * myFactor
                            End If
                        Next
                    End If
                    ' createDirectory is called with the same count, and it skips entries whose
                    ' fileIndex is 0.
                    Call createDirectory(directoryCount)
                Else
                    frmMain.myMsgBox("getDirectory: Error 1", myMsgBoxType.Critical)
                End If
            Else
                frmMain.myMsgBox("getDirectory: Error 2", myMsgBoxType.Critical)
            End If
        End If
        Call createOldDirectory()
    End Sub
    '
    Private Function sortDirectory() As Integer
        'convert the start pages into time
        'Page # to time
        'time = (endpage-startpage)*SAMPLES_PER_PAGE/SAMPLE_RATE
        Dim startPageSortTemp(64) As UInt16
        ' Builds the display order from dataAcqStartPage and dataAcqEndPage and returns the number
        ' of files. A slot whose start equals its end is empty and is skipped; fileIndex keeps the
        ' 1-based slot number.
        Dim endPageSortTemp(64) As UInt16
        Dim fileIndexSortTemp(64) As Byte
        Dim count As Integer
        Dim startCount As Integer
        '
        For ii As Integer = 0 To UBound(startPage)
            startPage(ii) = 0
            endPage(ii) = 0
            fileIndex(ii) = 0
        Next
        '
        ' DATA_ACQ_MAX_DIRECTORY_SIZE = DATA_ACQ_MAX_FILES = 11
        'count: first counts the files in a list, second gets the
        '       start page in order, from largest to smallest
        'startCount: see the second loop, it is the start of the 11 files
        'NOTE: this will error if files are somehow aligned wrong (0-5 vs 7-11)

        count = 0
        ' Compaction: with slots 0, 2 and 3 in use, entries 0 to 2 get fileIndex 1, 3 and 4.
        For ii As Integer = 0 To UBound(dataAcqStartPage) 'DATA_ACQ_MAX_DIRECTORY_SIZE
            If dataAcqStartPage(ii) <> dataAcqEndPage(ii) Then
                startPage(count) = dataAcqStartPage(ii)
                endPage(count) = dataAcqEndPage(ii)
                'count goes from 0....n, fi wants 1...n
                fileIndex(count) = ii + 1
                count = count + 1
            End If
        Next
        Dim numFiles = count
        '
        If numFiles > 0 Then
            ' The copy runs numFiles + 1 times, from the last compacted entry backwards, wrapping
            ' to index 64 after 0. The result is the compacted list reversed, plus one more entry
            ' taken from index 64: with fileIndex 1, 2 and 3 this gives 3, 2, 1 and then the
            ' zeroed entry.
            count = numFiles - 1 'DATA_ACQ_MAX_DIRECTORY_SIZE
            For ii As Integer = 0 To numFiles 'DATA_ACQ_MAX_DIRECTORY_SIZE
                startPageSort(ii) = CType(startPage(count), UInt16)
                endPageSort(ii) = CType(endPage(count), UInt16)
                fileIndexSort(ii) = fileIndex(count)
                count = count - 1
                If count < 0 Then count = UBound(startPage)
            Next
            'reoder so the current file is the 1st file
            For ii As Integer = 0 To numFiles
                ' startCount is the position of the file whose index equals
                ' realTimeData.dataAcqFileIndex; the last match wins, and with no match it stays 0
                ' and the order is not rotated.
                If fileIndexSort(ii) = realTimeData.dataAcqFileIndex Then
                    startCount = ii
                End If
            Next
            '      
            'copy all the data, first the current file will be first n the list
            count = 0
            ' The rotation puts the current file first: 3, 2, 1, 0 with current file 2 becomes 2,
            ' 1, 0, 3. createDirectory later skips the 0 entry, so the list shows Run 2, Run 1,
            ' Run 3.
            For ii As Integer = startCount To numFiles
                startPageSortTemp(count) = startPageSort(ii)
                endPageSortTemp(count) = endPageSort(ii)
                fileIndexSortTemp(count) = fileIndexSort(ii)
                count = count + 1
            Next
            For ii As Integer = 0 To startCount - 1
                startPageSortTemp(count) = startPageSort(ii)
                endPageSortTemp(count) = endPageSort(ii)
                fileIndexSortTemp(count) = fileIndexSort(ii)
                count = count + 1
            Next
            For ii As Integer = 0 To numFiles
                startPage(ii) = startPageSortTemp(ii)
                endPage(ii) = endPageSortTemp(ii)
                fileIndex(ii) = fileIndexSortTemp(ii)
            Next
        End If
        ' This is the count of files, not the last index; the callers loop from 0 to this value
        ' inclusive.
        Return numFiles
    End Function
    '
    Private Sub createDirectory(ByVal numFiles As Integer)
        ' Fills the unit list. A negative count shows a single "No Files Found" row. Otherwise,
        ' each entry with a nonzero fileIndex becomes a row holding the name, the duration in
        ' whole seconds and the start and end pages, tagged with its array position.
        Dim myDir(3) As String
        Dim myItems As ListViewItem
        '
        If numFiles < 0 Then
            With ecuDirList
                .Items.Clear()
                myDir(0) = "No Files Found"
                myDir(1) = ""
                myDir(2) = ""
                myDir(3) = ""
                myItems = New ListViewItem(myDir)
                .Items.Add(myItems)
            End With
        Else
            With ecuDirList
                .Items.Clear()
                For ii As Integer = 0 To numFiles
                    If fileIndex(ii) <> 0 Then
                        myDir(0) = "Run " & fileIndex(ii)
                        myDir(1) = maxTimeArray(ii).ToString("F0")
                        myDir(2) = startPage(ii)
                        myDir(3) = endPage(ii)
                        myItems = New ListViewItem(myDir)
                        myItems.Tag = ii
                        .Items.Add(myItems)
                    End If
                Next
            End With
        End If
    End Sub

    ''' <summary>
    ''' Needs exactly one selected row; zero rows or several rows show a message and return False.
    ''' Downloads the run into dataDirectory under a name built from the row text, today's date and
    ''' the duration. On success it loads and plots the run; on failure it reports either a cancel
    ''' or a file error and deletes the partial file.
    ''' </summary>
    Private Function getSelectedFileFromEcu(ByRef fileName As String, _
                                            ByRef baseFileName As String) As Boolean
        ' uses ecuDirList
        Dim fileNameSaveTime As String = " " & Trim(DateTime.Now.ToString("MM_dd_yyyy"))
        Dim myDir As String
        Dim startP As UInt16
        Dim endP As UInt16
        Dim totalTime As String
        Dim success As Boolean = False
        '
        'get the file from ECU then plot it on the scure
        '
        With ecuDirList
            Select Case .SelectedItems.Count
                Case 0
                    With frmMain
                        .myMsgBox("Please Select a Run!", myMsgBoxType.Ok)
                    End With
                Case 1
                    ' Each row's Tag is its index into startPage, endPage and maxTimeArray, as
                    ' createDirectory added it; the empty slot has no row.
                    Dim myIndex As Integer = CInt(.SelectedItems(0).Tag)
                    startP = CType(startPage(myIndex), UInt16)
                    endP = CType(endPage(myIndex), UInt16)
                    totalTime = " (" & maxTimeArray(myIndex).ToString("F0") & " sec)"
                    ' myDir becomes getTheFile's directory argument, which is where tmp.csv is
                    ' written.
                    myDir = dataDirectory
                    baseFileName = .SelectedItems(0).Text
                    ' dataDirectory already ends with a path separator from fixDirectory. The name
                    ' takes the form "Run 3 MM_dd_yyyy (60 sec).nxData".
                    fileName = dataDirectory & baseFileName & fileNameSaveTime & totalTime & ".nxData"

                    success = getTheFile(startP, endP, myDir, fileName)

                    If success = True Then
                        Call loadTheDataFromAFile(fileName)
                        frmPlot.SetupWindow(baseFileName)
                    Else
                        ' After a cancel, cancelFlag is reset here so that the next download can
                        ' run.
                        If cancelFlag = True Then
                            frmMain.myMsgBox("Cancel was pressed!", myMsgBoxType.Ok)
                            cancelFlag = False
                        Else
                            frmMain.myMsgBox("File Error!", myMsgBoxType.Ok)
                        End If
                        If FileExists(fileName) = True Then
                            My.Computer.FileSystem.DeleteFile(fileName)
                        End If
                    End If

                Case Else
                    With frmMain
                        .myMsgBox("Please Select a single Run!", myMsgBoxType.Ok)
                    End With
            End Select
        End With
        Return success
    End Function

    ''' <summary>
    ''' Uses the same selection rule as the unit list. The path is dataDirectory plus the row text
    ''' plus ".nxData", which restores the extension that createOldDirectory strips.
    ''' </summary>
    Private Function getSelectedFileFromPC(ByRef fileName As String, _
                                           ByRef baseFileName As String) As Boolean
        Dim success As Boolean = False
        'show plot on screen for file in PC's drive
        'fileName WILL NOT include the date string on the end
        '
        With pcDirList
            Select Case .SelectedItems.Count
                Case 0
                    With frmMain
                        .myMsgBox("Please Select a Run!", myMsgBoxType.Ok)
                    End With
                Case 1
                    baseFileName = .SelectedItems(0).Text
                    fileName = dataDirectory & baseFileName & ".nxData"
                    Call loadTheDataFromAFile(fileName)
                    frmPlot.SetupWindow("PC File Plot: " & baseFileName)
                Case Else
                    With frmMain
                        .myMsgBox("Please Select a single Run!", myMsgBoxType.Ok)
                    End With
            End Select
        End With
        Return success

    End Function
    '
    Private Function deleteSelectedFile()
        ' Declared without a return type, so it returns Object, here the Boolean False. Deletes
        ' every selected PC file; My.Computer.FileSystem.DeleteFile throws if a file is missing or
        ' cannot be deleted, which ends the loop.
        Dim selectedName As String

        Dim success As Boolean = False
        Dim fileName As String
        '
        'delete the selected files from the PC data directory
        '
        With pcDirList
            Select Case .SelectedItems.Count
                Case 0
                    frmMain.myMsgBox("Please Select a File!", myMsgBoxType.Ok)
                Case Else
                    For ii As Int32 = 0 To .SelectedItems.Count - 1
                        selectedName = .SelectedItems(ii).Text
                        fileName = dataDirectory & selectedName & ".nxData"
                        My.Computer.FileSystem.DeleteFile(fileName)
                    Next

            End Select
        End With
        Return success
    End Function
    '
    Private Function getTheFile(ByVal startPage As UInt16, _
                                ByVal endPage As UInt16, _
                                ByVal directory As String, _
                                ByVal FileName As String) As Boolean
        'reads the DATA_ACQ_DATA_SIZE Bytes of Data from the command Center
        ' startPage, endPage = start, end page in 32K pages
        'directory = always equal to datadirectory   
        'FileName = the full file name of the data file
        Dim myFatalError As Boolean
        ' Downloads pages from startPage up to, but not including, endPage into FileName and into
        ' tmp.csv in the given directory, then writes the header block back over the start of the
        ' file. Returns True when the download finishes, and False on a failed page read, a cancel
        ' or a missing header marker.
        Dim nextPageFlag As Boolean
        Dim sfmPage As UInt16
        ' 21 two-byte fields per sample, as decodeData reads them.
        frmGlobal.dataAcquisitionListCount = 21
        '
        'if cancel flag, just return false, quite, else do action
        frmMain.myTimer.Enabled = False
        ' A wrapped run gets DATA_ACQ_MAX_PAGE added to its end page so that start is below end:
        ' start 32700 and end 50 give an end of 32801. Both branches set nextPageFlag True, so the
        ' block below always runs.
        If endPage < startPage Then
            endPage += DATA_ACQ_MAX_PAGE 'add 32751 to end page, so math will work
            nextPageFlag = True
        Else
            nextPageFlag = True
        End If
        If nextPageFlag = True Then
            '
            'Put up the form that shows the progress and cancel button
            frmProgress.setupWindow(startPage, endPage)
            frmProgress.Visible = True
            '
            'open up a tmp csv file
            Dim sw As New StreamWriter(directory & "tmp.csv")
            ' FileMode.Create replaces any existing file. A placeholder count of 0 and 256 zero
            ' header entries are written next, reserving the area that bw2 overwrites at the end.
            Dim bw As New BinaryWriter(File.Open(FileName, FileMode.Create))

            frmGlobal.dataAcqData.nMax = 0
            frmGlobal.dataAcqData.header = New Byte(500) {}
            bw.Write(frmGlobal.dataAcqData.nMax)
            'An array called headerFlags was firt built and then put in front of
            '  the n-Max and the time, y() array.  Now we have to write out the elements
            For ii As Integer = 0 To UBound(headerFlags)
                headerFlags(ii) = 0
                bw.Write(headerFlags(ii))
            Next
            'seems that this are very time sensitive so ....
            Using sw
                'read the 1st page to start the header info etc
                dataAcquisitionTime = 0
                ' The counters are reset. The first read of startPage serves only the CSV header,
                ' because DecodePage skips samples on the header call, and the loop below reads
                ' the same page again to decode it.
                dataAcquisitionTcnt = 0
                dataAcquisitionTcntOld = 0
                nextPageFlag = frmCom.readDataAcqPage(startPage)
                If nextPageFlag = True Then
                    Call DecodePage(True, sw, bw)
                End If
                '
                frmMain.myTimer.Enabled = False
                frmMain.Cursor = Cursors.WaitCursor
                myFatalError = False
                label3.Visible = True
                ' DoEvents processes pending window messages, here and at the end of each loop
                ' pass; these are the only points where a user action that calls
                ' fileDownLoadCancel can set cancelFlag before the loop tests it.
                System.Windows.Forms.Application.DoEvents()
                '

                'just sit here and read the data 1 page at a time and send it to
                '  to the file
                '
                Do While myFatalError = False And cancelFlag = False
                    '
                    If startPage >= DATA_ACQ_MAX_PAGE Then
                        ' Addresses at or above DATA_ACQ_MAX_PAGE wrap: 32751 reads page 0 and
                        ' 32800 reads page 49.
                        sfmPage = startPage - DATA_ACQ_MAX_PAGE
                        nextPageFlag = frmCom.readDataAcqPage(sfmPage)
                    Else
                        nextPageFlag = frmCom.readDataAcqPage(startPage)
                    End If
                    If nextPageFlag = True Then
                        myFatalError = DecodePage(False, sw, bw)
                        startPage = startPage + 1
                        frmProgress.updateValue()
                        ' Reaching endPage sets myFatalError only to end the loop; nextPageFlag
                        ' stays True, so the download still counts as finished. A failed read ends
                        ' the loop with nextPageFlag False.
                        If startPage = endPage Then myFatalError = True
                    Else
                        myFatalError = True
                    End If
                    'must let form draw itself to give impress of
                    'form moving.  Yields to the windows event pump for now
                    System.Windows.Forms.Application.DoEvents()
                Loop
                sw.Close()
                bw.Close()
            End Using
            '
            frmMain.Cursor = Cursors.Default
            ' The main timer is turned back on after the transfer; it has been off since the start
            ' of getTheFile.
            frmMain.myTimer.Enabled = True
            If cancelFlag = True Then
                nextPageFlag = False
            End If
            '
            'OK, the file has been whritten to disk, read it back in and put the headers
            'in the proper place
            Dim myStartFlag As Boolean = False
            'look for sub action 170/85 in 1st 256 data points or so
            ' we should alwys find it b/c our file is only 2 header line long.
            Dim headerIndex As Integer
            myStartFlag = False
            Dim jj As Integer
            Dim headerStart As Integer = 0
            Do While myStartFlag = False
                ' The header block is recognised by the byte 170 followed by 85 in the gathered
                ' header bytes. From there, 129 bytes go into headerFlags(0) to headerFlags(128),
                ' so headerFlags(2) is the first byte after the marker pair.
                If frmGlobal.dataAcqData.header(headerStart) = 170 And frmGlobal.dataAcqData.header(headerStart + 1) = 85 Then
                    myStartFlag = True
                    headerIndex = 0
                    For jj = headerStart To headerStart + 128
                        headerFlags(headerIndex) = frmGlobal.dataAcqData.header(jj)
                        headerIndex = headerIndex + 1
                    Next
                Else
                    headerStart = headerStart + 1
                    ' The scan gives up once it reaches the last index of the buffer, shows an
                    ' error and makes the function return False; the start of the file is still
                    ' rewritten below.
                    If headerStart >= UBound(frmGlobal.dataAcqData.header) Then
                        myStartFlag = True
                        'Put up error
                        With frmMain
                            .myMsgBox("Data Acquisition Error!", myMsgBoxType.Ok)
                        End With
                        nextPageFlag = False
                    End If
                End If
            Loop
            '
            'given a start, fill the file with the 128 elements
            '
            Dim bw2 As New BinaryWriter(File.Open(FileName, FileMode.Open))
            '
            bw2.Write(frmGlobal.dataAcqData.nMax)
            ' bw2 opens the existing file without truncating it and overwrites, from the start,
            ' the count and the 256 header entries. These have the same size as the placeholders,
            ' so the sample records after them stay intact.
            For ii As Integer = 0 To UBound(headerFlags)
                bw2.Write(headerFlags(ii))
            Next
            bw2.Close()
            frmProgress.Visible = False
        End If
        frmMain.myTimer.Enabled = True
        ' saveDatatoFile is called with the file name whatever the outcome.
        frmMain.saveDatatoFile(FileName, True)
        Return nextPageFlag

    End Function
    '
    Private Sub decodeHeaderBlock()
        ' Unpacks headerFlags, as copied from the 170, 85 marker by getTheFile, into the my*
        ' fields. Fixed offsets: 2 is the file index; 5 to 36 hold the RPM, speed, TPS, MAP,
        ' lambda and pressure settings, with 16-bit values from byte pairs; 38 to 44 hold the
        ' stage, heater and water/meth flags; from 50 onward come three user blocks.
        Dim i As Integer
        ' we will look for the 1st element of array for start
        ' and stor in cireular list.
        i = 0
        myFileIndex = headerFlags(i + 2)

        myRpmEnable = headerFlags(i + 5)
        myRpmMin = SignedIntConversion(headerFlags(i + 6), headerFlags(i + 7))
        myRpmMax = SignedIntConversion(headerFlags(i + 8), headerFlags(i + 9))
        mySpeedEnable = headerFlags(i + 10)
        mySpeedUnitsType = headerFlags(i + 11)
        mySpeedMin = SignedIntConversion(headerFlags(i + 12), headerFlags(i + 13))
        mySpeedMax = SignedIntConversion(headerFlags(i + 14), headerFlags(i + 15))
        'TPS
        myTpsEnable = headerFlags(i + 16)
        myTpsArmPercent = SignedIntConversion(headerFlags(i + 17), headerFlags(i + 18))
        'MAP
        myMapEnable = headerFlags(i + 19)
        myMapUnitsType = headerFlags(i + 20)
        myMapRangeLow = SignedIntConversion(headerFlags(i + 21), headerFlags(i + 22))
        myMapRangeHigh = SignedIntConversion(headerFlags(i + 23), headerFlags(i + 24))
        myLambdaEnable = headerFlags(i + 25)
        myLambdaUnitsType = headerFlags(i + 26)
        myLambdaRangeLow = SignedIntConversion(headerFlags(i + 27), headerFlags(i + 28))
        myLambdaRangeHigh = SignedIntConversion(headerFlags(i + 29), headerFlags(i + 30))
        myPressureEnable = headerFlags(i + 31) 'PRESSURE_ENABLE_LOC
        myPressureUnitsType = headerFlags(i + 32) 'PRESSURE_UNITS_TYPE_LOC
        myPressureRangeLow = SignedIntConversion(headerFlags(i + 33), headerFlags(i + 34))
        myPressureRangeHigh = SignedIntConversion(headerFlags(i + 35), headerFlags(i + 36))
        'Ignition varaibles
        myStageEnable(0) = headerFlags(i + 38) '0: pri ign #1
        myStageEnable(1) = headerFlags(i + 39) '1: pri ign #2
        myStageEnable(2) = headerFlags(i + 40) '2: pri ign #3
        myStageEnable(3) = headerFlags(i + 41) '3: output #4
        myStageEnable(4) = headerFlags(i + 42) '4: output #6
        myHeaterEnable = headerFlags(i + 43)
        myWaterMethEnable = headerFlags(i + 44) '5: water/meth
        Dim xx As Integer = i + 50
        ' Each user block has 25 entries: enable, 8 name bytes, then voltA, voltB, valueA and
        ' valueB as 4 bytes each. The three blocks occupy entries 50 to 124, inside the 129
        ' entries that getTheFile copies.
        For ii As Integer = 0 To 2 'EE_CONFIG_USER_VOLTAGE_1 To EE_CONFIG_USER_VOLTAGE_3
            i = ii
            myUser(i).enable = headerFlags(xx)
            myUser(i).nameArray(0) = headerFlags(xx + 1)
            myUser(i).nameArray(1) = headerFlags(xx + 2)
            myUser(i).nameArray(2) = headerFlags(xx + 3)
            myUser(i).nameArray(3) = headerFlags(xx + 4)
            myUser(i).nameArray(4) = headerFlags(xx + 5)
            myUser(i).nameArray(5) = headerFlags(xx + 6)
            myUser(i).nameArray(6) = headerFlags(xx + 7)
            myUser(i).nameArray(7) = headerFlags(xx + 8)
            myUser(i).name = ByteArrayToString(myUser(i).nameArray)
            myUser(i).voltArrayA(0) = headerFlags(xx + 9)
            myUser(i).voltArrayA(1) = headerFlags(xx + 10)
            myUser(i).voltArrayA(2) = headerFlags(xx + 11)
            myUser(i).voltArrayA(3) = headerFlags(xx + 12)
            myUser(i).voltArrayB(0) = headerFlags(xx + 13)
            myUser(i).voltArrayB(1) = headerFlags(xx + 14)
            myUser(i).voltArrayB(2) = headerFlags(xx + 15)
            myUser(i).voltArrayB(3) = headerFlags(xx + 16)
            myUser(i).valueArrayA(0) = headerFlags(xx + 17)
            myUser(i).valueArrayA(1) = headerFlags(xx + 18)
            myUser(i).valueArrayA(2) = headerFlags(xx + 19)
            myUser(i).valueArrayA(3) = headerFlags(xx + 20)
            myUser(i).valueArrayB(0) = headerFlags(xx + 21)
            myUser(i).valueArrayB(1) = headerFlags(xx + 22)
            myUser(i).valueArrayB(2) = headerFlags(xx + 23)
            myUser(i).valueArrayB(3) = headerFlags(xx + 24)
            ' BitConverter.ToSingle reads the four bytes in the machine's byte order, which on a
            ' little-endian machine makes the first byte the least significant.
            myUser(i).valueA = System.BitConverter.ToSingle(myUser(i).valueArrayA, 0)
            myUser(i).valueB = System.BitConverter.ToSingle(myUser(i).valueArrayB, 0)
            myUser(i).voltA = System.BitConverter.ToSingle(myUser(i).voltArrayA, 0)
            myUser(i).voltB = System.BitConverter.ToSingle(myUser(i).voltArrayB, 0)
            xx += 25 'EE_CONFIG_USER_DATA_SIZE
        Next
    End Sub
    '
    Public Sub fileDownLoadCancel()
        ' Public so that other code can stop a download; getTheFile checks the flag between pages.
        cancelFlag = True
    End Sub

    Private Sub Button1_Click(ByVal sender As System.Object, ByVal e As System.EventArgs)
    End Sub
    '
    Private Sub createOldDirectory()
        ' Lists the .nxData files of dataDirectory, newest write time first, each shown without
        ' its extension. DirectoryInfo.GetFiles throws when the directory does not exist.
        Dim newFile As ListViewItem
        Dim myFiles = New System.IO.DirectoryInfo(dataDirectory).GetFiles("*.nxData")
        'Add the file info, including the date/time it was last written
        '   sorted by date/time
        Dim fileName As String
        Dim fileName2 As String
        Dim index As Integer
        pcDirListSetup()
        Dim sortedFiles = From x As System.IO.FileInfo In myFiles Order By x.LastWriteTime

        For Each x In sortedFiles.Reverse
            fileName = (x.Name)
            fileName2 = fileName.ToLower()
            index = fileName2.IndexOf(".nxdata")
            ' The extension is found case-insensitively; a name that is only ".nxData" gives index
            ' 0 and is skipped.
            If index > 0 Then
                fileName = fileName.Substring(0, index)
                newFile = New ListViewItem(fileName)
                pcDirList.Items.Add(newFile)
            End If
        Next x
    End Sub

    Private Sub Button1_Click_1(sender As System.Object, e As System.EventArgs)

    End Sub

    Private Sub Button1_Click_2(sender As System.Object, e As System.EventArgs)


        Dim myCount As Integer = 0
        Dim myValue As Integer = 0
        For myCount = 0 To 63
            myValue += readTest(0)
        Next
    End Sub

    Private Sub currentDirectoryButton_Click(sender As Object, e As EventArgs)
        ' Opens the browser at the current directory. On OK, the choice gets its trailing
        ' separator and becomes dataDirectory; on cancel nothing changes, and the PC list is
        ' rebuilt either way.
        FolderBrowserDialog1.SelectedPath = dataDirectory

        If FolderBrowserDialog1.ShowDialog() = Windows.Forms.DialogResult.OK Then
            Dim selectedDirectory = FolderBrowserDialog1.SelectedPath
            fixDirectory(selectedDirectory)
            currentDirectoryLabel.Text = selectedDirectory
            ' dataDirectory takes the label text, which already has the trailing separator from
            ' fixDirectory.
            dataDirectory = currentDirectoryLabel.Text
        End If
        Call createOldDirectory()
    End Sub
    ''' <summary>
    ''' Trims the name and appends Path.DirectorySeparatorChar unless the name already ends with it:
    ''' "runs" becomes "runs\" on Windows. GetChar is 1-based, so an empty or all-blank name throws.
    ''' </summary>
    Private Sub fixDirectory(ByRef dirName As String)
        Dim char1 As Char
        dirName = Trim(dirName)
        Dim length As Integer = dirName.Length
        char1 = GetChar(dirName, length)
        If char1 <> Path.DirectorySeparatorChar Then dirName = dirName & Path.DirectorySeparatorChar
    End Sub

End Class
