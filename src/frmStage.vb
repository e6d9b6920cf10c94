''' <summary>
''' Edits one output stage of the current tune, shows its output-percent curve, and stores each
''' accepted change in frmGlobal.engineData.stage(myIndex, tuneIndex) before sending it with
''' com.writeStage. The constructor picks the stage and its saved-window slot, and Load builds the
''' controls made in code. setupWindow then shows the form and calls loadData, which copies the
''' stage into the controls and the graph buffers, then runs initGraphData (which calls ScalePlot
''' and moveForm) and setupEnables. Paint draws graphData, whose ECU-unit points ScalePlot maps to
''' pixels. Mouse drags rewrite percentArray points, with a ring of undo snapshots taken first,
''' while setupFlag stops change handlers from writing back when controls are filled from code.
''' </summary>
Public Class frmStage
    ' Stage Setup GUI

    ' On Form (Localy created instances)
    Private rampTimelabel As Label
    ''' <summary>
    ''' Created in setupForm and placed by moveForm; setupEnables shows it, together with
    ''' rampTimelabel, only when the ramp type is RAMP_TYPE_TIME.
    ''' </summary>
    Private rampTimeCombo As MyComboBox
    ''' <summary>
    ''' Index 0 holds the shift RPM and index 1 the drop RPM; each box's Tag holds its index so the
    ''' shared firstGearTextLostFocus handler knows which field changed.
    ''' </summary>
    Private firstGearText(1) As MyTextBox
    Private firstGearLabel(1) As Label
    ''' <summary>
    ''' Index 0 is the start percent, 1 the final percent, 2 the ramp start and 3 the ramp end in
    ''' display units; Tag carries the index that rampTextLostFocus switches on.
    ''' </summary>
    Private rampText(3) As MyTextBox
    ''' <summary>
    ''' Labels 0 to 3 are captions left of rampText 0 to 3, and labels 4 to 7 sit right of
    ''' rampText(k - 4) showing "%" or the ramp units, as moveForm pairs them.
    ''' </summary>
    Private rampLabel(7) As Label

    ''' <summary>
    ''' Set by setupLables from the stage's ramp type; rampStep is the grid that typed ramp start
    ''' and end values are snapped to in rampTextLostFocus.
    ''' </summary>
    Private rampUnits As String
    Private rampFormat As String
    Private rampName As String
    Private rampMax, rampMin, rampStep As Single

    ''' <summary>
    ''' Next slot of the undo ring that undoSave writes to; undo steps back from it.
    ''' </summary>
    Private undoCounter As Short
    ''' <summary>
    ''' First index is the point within percentArray, second is one of the 11 ring slots that match
    ''' undoFlag's 0 to 10.
    ''' </summary>
    Private undoArray(20, 10) As Short
    ''' <summary>
    ''' True while a slot holds a snapshot that has not yet been restored by undo.
    ''' </summary>
    Private undoFlag(10) As Boolean

    ''' <summary>
    ''' Set while dragging a point so the stage is sent once in MouseUp instead of on every mouse
    ''' move.
    ''' </summary>
    Private newDataFlag As Boolean
    ''' <summary>
    ''' True only for the AFR closed loop stage; it shows the closed loop frame, sets its label and
    ''' limits, and shifts armFrame to the right in moveForm.
    ''' </summary>
    Private afrFlag As Boolean
    ''' <summary>
    ''' Result of checkForOtherStages, read right after it by setupEnables.
    ''' </summary>
    Private okToUseThisStageFlag As Boolean

    ''' <summary>
    ''' Last live solenoid value and y range seen by updateGraph, kept so the form repaints only
    ''' when one of them changes.
    ''' </summary>
    Private xCursorOld(1) As Single
    Private yCursorOld(1) As Single

    ''' <summary>
    ''' The Raw arrays hold ECU-unit values and the matching arrays without Raw hold pixel
    ''' positions; the window fields give the plot rectangle in client pixels, and the Min and Max
    ''' fields are the ECU values mapped to its edges.
    ''' </summary>
    Public Structure Graph2DType
        Public xGridNum As Integer
        Public xGridRaw() As Single
        Public xGrid() As Single

        Public yGridNum As Integer
        Public yGridRaw() As Single
        Public yGrid() As Single

        Public xCursorRaw() As Single
        Public yCursorRaw() As Single
        Public xCursor() As Single
        Public yCursor() As Single

        Public xRaw() As Single
        Public yRaw() As Single
        Public xData() As Single
        Public yData() As Single

        Public xMin As Single
        Public xMax As Single
        Public yMin As Single
        Public yMax As Single

        Public windowLeft As Integer
        Public windowTop As Integer
        Public windowHeight As Integer
        Public windowWidth As Integer
    End Structure

    ''' <summary>
    ''' Its arrays are sized in the constructor to 11 points (indices 0 to 10), which sets how many
    ''' curve points are plotted and can be dragged.
    ''' </summary>
    Private graphData As Graph2DType

    ''' <summary>
    ''' Pens and brushes live for the form's lifetime and are reused on every paint.
    ''' </summary>
    Private plotLinePen As New Pen(Color.Yellow, 1)
    Private plotBorderPen As New Pen(Color.White, 0.1)
    Private plotGridPen As New Pen(Color.White, 0.1)
    Private plotCursorPen As New Pen(Color.Red, 0.1)
    Private plotFillBrush1 As New SolidBrush(Color.Yellow)
    Private plotFillBrush2 As New SolidBrush(Color.Aquamarine)

    ''' <summary>
    ''' nMax is the last index of the stage's percentArray; myData and myXdata are 51-entry copies
    ''' of percentArray and rampArray that initGraphData reads.
    ''' </summary>
    Private nMax As Integer
    Private myData(50) As Single
    Private myXdata(50) As Single

    ''' <summary>
    ''' windowNumber indexes frmGlobal.saveWindow and the focus tracking, while myIndex is the stage
    ''' index used as the first subscript of engineData.stage.
    ''' </summary>
    Private windowNumber As Integer
    Private myIndex As Integer

    ''' <summary>
    ''' While True, change handlers return at once and moveForm and Paint do nothing, so filling
    ''' controls from code does not write back or lay out half-built controls.
    ''' </summary>
    Private setupFlag As Boolean
    ''' <summary>
    ''' Set by MouseDown when a point is grabbed; movePointIndex is that point's index in graphData
    ''' and in percentArray.
    ''' </summary>
    Private movePointFlag As Boolean
    Private movePointIndex As Integer

    ''' <summary>
    ''' Set by MouseMove when the cursor is within 10 pixels of a point; hoverPointIndex is read by
    ''' updateInfoLabel when no drag is active.
    ''' </summary>
    Private hoverFlag As Boolean
    Private hoverPointIndex As Integer

    Public Sub New(ByVal typeFlag As Byte)

        ' Raised before InitializeComponent so that events fired while designer controls are
        ' created return early; it stays True until Load finishes.
        setupFlag = True

        ' This call is required by the Windows Form Designer
        InitializeComponent()

        ' The error text is filled in later by updateGraph when a needed input is not defined.
        errorLabel.Text = ""

        ' typeFlag 0 to 3 selects outputs 1 to 4 and AFR_STAGE_INDEX the AFR stage; any other
        ' value leaves windowNumber at 0 and only sets the caption.
        myIndex = typeFlag
        Select Case myIndex
            Case 0
                windowNumber = frmStageOneWindowNumber
                Me.Text = "Output 1: Setup"
                afrFlag = False
            Case 1
                windowNumber = frmStageTwoWindowNumber
                Me.Text = "Output 2: Setup"
                afrFlag = False
            Case 2
                windowNumber = frmStageThreeWindowNumber
                Me.Text = "Output 3: Setup"
                afrFlag = False
                ' Outputs 3 and 4 have no digital output setting, so that frame is hidden for
                ' them.
                digitalOutputFrame.Visible = False
            Case 3
                windowNumber = frmStageFourWindowNumber
                Me.Text = "Output 4: Setup"
                afrFlag = False
                digitalOutputFrame.Visible = False
            Case AFR_STAGE_INDEX
                windowNumber = frmStageAfrWindowNumber
                Me.Text = "AFR Control (Closed Loop): Setup"
                afrFlag = True
            Case Else
                Me.Text = "unknown Output"
        End Select
        ' With no maximise box and a fixed border the size is set only by setupWindow; double
        ' buffering keeps the frequent Refresh calls during drags from flickering.
        Me.MaximizeBox = False
        Me.MinimizeBox = False
        Me.DoubleBuffered = True
        Me.FormBorderStyle = FormBorderStyle.FixedSingle


        'init Arrays
        Dim myArraySize As Byte = 10
        ' Size 10 gives 11 elements; initGraphData, ScalePlot and DrawGraph all loop to UBound of
        ' these arrays.
        ReDim graphData.xData(myArraySize)
        ReDim graphData.yData(myArraySize)
        ReDim graphData.xRaw(myArraySize)
        ReDim graphData.yRaw(myArraySize)

        'these hold the data in ecu units
        ReDim graphData.xGrid(myArraySize)
        ReDim graphData.xGridRaw(myArraySize)
        ReDim graphData.yGrid(myArraySize)
        ReDim graphData.yGridRaw(myArraySize)

        'Allocate small number of cursors
        ReDim graphData.xCursor(1)
        ReDim graphData.xCursorRaw(1)
        ReDim graphData.yCursor(1)
        ReDim graphData.yCursorRaw(1)

        ' Starts with an empty undo ring and the undo button disabled; the button exists once
        ' InitializeComponent has run.
        undoClear()

    End Sub


    Private Sub frmStage_Activated(ByVal sender As Object, ByVal e As System.EventArgs) Handles Me.Activated
        ' Uses the same index-to-window mapping as the constructor so other code can tell which
        ' stage window has focus.
        Select Case myIndex
            Case 0
                frmGlobal.windowWithFocus = frmStageOneWindowNumber
            Case 1
                frmGlobal.windowWithFocus = frmStageTwoWindowNumber
            Case 2
                frmGlobal.windowWithFocus = frmStageThreeWindowNumber
            Case 3
                frmGlobal.windowWithFocus = frmStageFourWindowNumber
            Case AFR_STAGE_INDEX
                frmGlobal.windowWithFocus = frmStageAfrWindowNumber
        End Select
    End Sub

    Private Sub frmStage_Deactivate(ByVal sender As Object, ByVal e As EventArgs) Handles Me.Deactivate
        ' Zero marks that no window has focus.
        frmGlobal.windowWithFocus = 0 'Nobody is active
    End Sub

    Private Sub frmStage_FormClosing(ByVal sender As Object, ByVal e As System.Windows.Forms.FormClosingEventArgs) Handles Me.FormClosing
        ' Only a close by the user marks the window as closed in its saved state; the window state
        ' is saved whatever the reason.
        If e.CloseReason = CloseReason.UserClosing Then
            frmGlobal.saveWindow(windowNumber).open = False
        End If
        frmGlobal.saveWindow(windowNumber).windowState = WindowState

        ' When overrideDisposeFlag is set the close is cancelled and the form hidden, so the same
        ' instance and its data stay alive to be shown again by setupWindow.
        If frmGlobal.overrideDisposeFlag = True Then
            e.Cancel = True
            Me.Visible = False
        End If
    End Sub

    Public Sub setupWindow()
        ' Marks the window open, restores its saved place and state, shows it, then loads the
        ' stage data and lays out the controls.
        frmGlobal.saveWindow(windowNumber).open = True

        ' Position and fixed client size are applied only in the Normal state; the AFR window is
        ' 800 pixels wide instead of 590 to fit the closed loop frame.
        If Me.WindowState = FormWindowState.Normal Then
            Me.Top = frmGlobal.saveWindow(windowNumber).top
            Me.Left = frmGlobal.saveWindow(windowNumber).left
            Select Case windowNumber
                Case frmStageOneWindowNumber
                    Me.ClientSize = New System.Drawing.Point(590, 535)
                Case frmStageTwoWindowNumber
                    Me.ClientSize = New System.Drawing.Point(590, 535)
                Case frmStageThreeWindowNumber
                    Me.ClientSize = New System.Drawing.Point(590, 535)
                Case frmStageFourWindowNumber
                    Me.ClientSize = New System.Drawing.Point(590, 535)
                Case frmStageAfrWindowNumber
                    Me.ClientSize = New System.Drawing.Point(800, 535)
            End Select
        End If

        Me.WindowState = frmGlobal.saveWindow(windowNumber).windowState


        ' Making a form visible for the first time raises Load, which runs setupForm and creates
        ' rampText, rampLabel and rampTimeCombo; loadData below uses these, so this line must come
        ' first.
        Me.Visible = True

        loadData()
        ' Runs after loadData has cleared setupFlag, since moveForm does nothing while it is set.
        moveForm()
    End Sub

    ''' <summary>
    ''' Called once from Load; it fills the combos from frmGlobal arrays in order so that a combo's
    ''' SelectedIndex equals the value stored in the stage, and creates the labels and text boxes
    ''' that the designer does not.
    ''' </summary>
    Private Sub setupForm()
        Dim j, k As Integer


        armFrame.Text = "Input #2 will"

        freqCombo.MyFormatFlag = TextFormatFlags.HorizontalCenter
        freqCombo.Items.Clear()
        ' Item k is frmGlobal.freqTypeArray(k), so the selected index is stored directly as
        ' solenoidFreqType.
        For k = 0 To UBound(frmGlobal.freqTypeArray)
            freqCombo.Items.Add((frmGlobal.freqTypeArray(k)))
        Next
        freqCombo.Width = 175

        rampTypeCombo.MyFormatFlag = TextFormatFlags.HorizontalCenter
        rampTypeCombo.Items.Clear()
        For k = 0 To UBound(frmGlobal.rampTypeArray)
            rampTypeCombo.Items.Add((frmGlobal.rampTypeArray(k)))
        Next
        rampTypeCombo.Width = freqCombo.Width

        armCombo.MyFormatFlag = TextFormatFlags.HorizontalCenter
        armCombo.Items.Clear()
        armCombo.Width = 170
        For k = 0 To UBound(frmGlobal.armTypeArray)
            armCombo.Items.Add((frmGlobal.armTypeArray(k)))
        Next

        ' These labels size themselves to their text; moveForm places them later.
        For k = 0 To UBound(firstGearLabel)
            firstGearLabel(k) = New Label
            Me.firstGearFrame.Controls.Add(firstGearLabel(k))
            With firstGearLabel(k)
                .AutoSize = True
            End With
        Next k

        For k = 0 To UBound(firstGearText)
            firstGearText(k) = New MyTextBox
            Me.firstGearFrame.Controls.Add(firstGearText(k))
            With firstGearText(k)
                .Tag = k
                .Width = 100    'This should be before align.
                .TextAlign = HorizontalAlignment.Center
                ' All first-gear boxes share one LostFocus handler, which reads the Tag set above
                ' to tell them apart.
                AddHandler firstGearText(k).LostFocus, AddressOf firstGearTextLostFocus
            End With
        Next k

        firstGearLabel(0).Text = "Shift RPM"
        firstGearLabel(1).Text = "Drop RPM"

        For k = 0 To UBound(rampLabel)
            rampLabel(k) = New Label
            rampFrame.Controls.Add(rampLabel(k))
            With rampLabel(k)
                .AutoSize = True
            End With
        Next k

        For k = 0 To UBound(rampText)
            rampText(k) = New MyTextBox
            Me.rampFrame.Controls.Add(rampText(k))
            With rampText(k)
                .Tag = k
                .Width = 60         'This should be before align.
                .TextAlign = HorizontalAlignment.Center
                AddHandler rampText(k).LostFocus, AddressOf rampTextLostFocus
            End With
        Next k

        rampLabel(0).Text = "Start Percent"
        rampLabel(1).Text = "Final Percent"
        rampLabel(4).Text = "%"
        rampLabel(5).Text = "%"

        ' The two percent boxes accept 0 to 100 with one decimal; rampText 2 and 3 get their
        ' format and limits in loadData because they depend on the ramp type.
        With rampText(0)
            .myFormat = "F1"
            .myMaxValue = 100
            .myMinValue = 0
        End With

        With rampText(1)
            .myFormat = "F1"
            .myMaxValue = 100
            .myMinValue = 0
        End With


        ' Shift and drop RPM are whole numbers from 0 to 20000, which also fits the Short they are
        ' stored as.
        With firstGearText(0)
            .myFormat = "F0"
            .myMaxValue = 20000
            .myMinValue = 0
        End With

        With firstGearText(1)
            .myFormat = "F0"
            .myMaxValue = 20000
            .myMinValue = 0
        End With

        ' The selected index is stored directly as firstGearResetType.
        firstGearCombo.Items.Clear()
        firstGearCombo.Width = 140        'Make the combo box wider, will help with output.
        firstGearCombo.MyFormatFlag = TextFormatFlags.HorizontalCenter 'Align text in resized combo box
        For k = 0 To UBound(frmGlobal.firstGearResetTypeArray)
            firstGearCombo.Items.Add(frmGlobal.firstGearResetTypeArray(k))
        Next


        '
        'Setup Digital Output
        '

        digitalOutputLabel.Text = "Output percent for the" & vbCrLf & "ignition retard signal" & " to turn on."

        'Allocate data
        With digitalOutputText
            .TextAlign = HorizontalAlignment.Center
            .myFormat = "F1"
            .myMaxValue = 100
            .myMinValue = 0
        End With

        '
        'Setup Closed Loop
        '

        If afrFlag Then

            'afr
            If frmGlobal.engineData.lambdaUnitsType = DISPLAY_LAMBDA Then
                closedLooplabel.Text = "Lambda Setpoint"
            Else
                closedLooplabel.Text = "AFR Setpoint"
            End If

            ' The trackbar value 0 to 9 is stored as closedLoopGain and shown to the user as
            ' sensitivity 1 to 10.
            closedLoopTrackBar.Minimum = 0
            closedLoopTrackBar.Maximum = 9
            closedLoopTrackBar.Value = 1

            closedLoopTrackBar.SmallChange = 1
            closedLoopTrackBar.LargeChange = 1


            'afr
            With closedLoopText
                .Width = 60         'This should be before align.
                .TextAlign = HorizontalAlignment.Center
                .myFormat = "F2"
                .myMaxValue = 30
                .myMinValue = 0
            End With

        Else 'Stages 1 through 4
            ' Zero width as well as hidden, so the frame takes no room in the layout for outputs 1
            ' to 4.
            closedLoopFrame.Visible = False
            closedLoopFrame.Width = 0

        End If

        'Make extra label and combo for the ramp time option
        rampTimelabel = New Label
        rampFrame.Controls.Add(rampTimelabel)
        With rampTimelabel
            .AutoSize = True
            .Text = "if TPS is smaller than" & vbCrLf & "Arm Percentage" & vbCrLf & " then Time"
        End With

        rampTimeCombo = New MyComboBox
        rampFrame.Controls.Add(rampTimeCombo)
        With rampTimeCombo
            .MyFormatFlag = TextFormatFlags.HorizontalCenter
            .Items.Clear()
            .Width = 100
            ' Item j is frmGlobal.rampTimeArray(j), so the selected index is stored as
            ' rampTimeType.
            For j = 0 To UBound(frmGlobal.rampTimeArray)
                .Items.Add((frmGlobal.rampTimeArray(j)))
            Next
            ' The initial selection is made before the handler is attached, so it does not fire
            ' rampTimeComboSelectedIndexChanged.
            .SelectedIndex = 0
            AddHandler .SelectedIndexChanged, AddressOf rampTimeComboSelectedIndexChanged
        End With

    End Sub

    ''' <summary>
    ''' Tab order follows ascending TabIndex, so armCombo at 180 is reached after digitalOutputText
    ''' at 40 and before the buttons from 300 up.
    ''' </summary>
    Private Sub setupTabStops()

        stageEnable.TabIndex = 1
        freqCombo.TabIndex = 2
        rampTypeCombo.TabIndex = 3
        rampText(0).TabIndex = 4
        rampText(1).TabIndex = 5
        rampText(2).TabIndex = 6
        rampText(3).TabIndex = 7

        armCombo.TabIndex = 180
        firstGearCheck.TabIndex = 20
        firstGearText(0).TabIndex = 21
        firstGearText(1).TabIndex = 22
        firstGearCombo.TabIndex = 23

        digitalOutputText.TabIndex = 40

        ResetButton.TabIndex = 300
        SmoothButton.TabIndex = 310
        undoButton.TabIndex = 320
    End Sub

    ''' <summary>
    ''' The AFR stage may be used only while outputs 1 and 2 (stage indexes 0 and 1) are disabled,
    ''' and outputs 1 and 2 only while the AFR stage is disabled; this checks the current tune only
    ''' and warns the user when the rule is broken.
    ''' </summary>
    Public Sub checkForOtherStages()
        okToUseThisStageFlag = True


        If afrFlag Then
            'If output 1 or output 2 is activated
            If frmGlobal.engineData.stage(0, frmGlobal.engineData.tuneIndex).enable > 0 Or frmGlobal.engineData.stage(1, frmGlobal.engineData.tuneIndex).enable > 0 Then
                okToUseThisStageFlag = False
                frmMain.myMsgBox("Output 1 and 2 must be disabled to use this output!", myMsgBoxType.Critical)
            End If
        Else
            If frmGlobal.engineData.stage(AFR_STAGE_INDEX, frmGlobal.engineData.tuneIndex).enable > 0 Then
                okToUseThisStageFlag = False
                frmMain.myMsgBox("AFR Control must be disabled to use this output!", myMsgBoxType.Critical)
            End If
        End If
    End Sub

    ''' <summary>
    ''' Copies the stage for the current tune into every control and the graph buffers, then
    ''' rebuilds the graph and the enabled state; most handlers call it after a change so the boxes
    ''' show the stored, converted values.
    ''' </summary>
    Public Sub loadData()
        Dim k, m As Integer

        setupFlag = True

        ' The copy loop runs to nMax, so percentArray and rampArray may hold at most 51 entries to
        ' fit myData and myXdata.
        nMax = UBound(frmGlobal.engineData.stage(myIndex, frmGlobal.engineData.tuneIndex).percentArray)

        For k = 0 To nMax
            myData(k) = frmGlobal.engineData.stage(myIndex, frmGlobal.engineData.tuneIndex).percentArray(k)
            myXdata(k) = frmGlobal.engineData.stage(myIndex, frmGlobal.engineData.tuneIndex).rampArray(k)
        Next k

        ' Any nonzero enable byte counts as on.
        If frmGlobal.engineData.stage(myIndex, frmGlobal.engineData.tuneIndex).enable > 0 Then
            stageEnable.Checked = True
        Else
            stageEnable.Checked = False
        End If

        If frmGlobal.engineData.stage(myIndex, frmGlobal.engineData.tuneIndex).highSideDriverFlag > 0 Then
            HighSideCheckBox.Checked = True
        Else
            HighSideCheckBox.Checked = False
        End If


        ' Stored bytes are used directly as combo indexes, so each must be a valid item index; an
        ' out-of-range SelectedIndex throws ArgumentOutOfRangeException.
        armCombo.SelectedIndex = frmGlobal.engineData.stage(myIndex, frmGlobal.engineData.tuneIndex).armType

        freqCombo.SelectedIndex = frmGlobal.engineData.stage(myIndex, frmGlobal.engineData.tuneIndex).solenoidFreqType

        rampTypeCombo.SelectedIndex = frmGlobal.engineData.stage(myIndex, frmGlobal.engineData.tuneIndex).rampType

        rampTimeCombo.SelectedIndex = frmGlobal.engineData.stage(myIndex, frmGlobal.engineData.tuneIndex).rampTimeType

        ' setupLables must run before rampText 2 and 3 take rampFormat, rampMax and rampMin, which
        ' it sets for the current ramp type.
        setupLables()

        With rampText(2)
            .myFormat = rampFormat
            .myMaxValue = rampMax
            .myMinValue = rampMin
        End With

        With rampText(3)
            .myFormat = rampFormat
            .myMaxValue = rampMax
            .myMinValue = rampMin
        End With


        If frmGlobal.engineData.stage(myIndex, frmGlobal.engineData.tuneIndex).firstGearEnable > 0 Then
            firstGearCheck.Checked = True
        Else
            firstGearCheck.Checked = False
        End If


        firstGearText(0).myValue = frmGlobal.engineData.stage(myIndex, frmGlobal.engineData.tuneIndex).firstGearRpm
        firstGearText(1).myValue = frmGlobal.engineData.stage(myIndex, frmGlobal.engineData.tuneIndex).firstGearRpmDrop

        firstGearCombo.SelectedIndex = frmGlobal.engineData.stage(myIndex, frmGlobal.engineData.tuneIndex).firstGearResetType

        For m = 0 To UBound(firstGearText)
            ' Each box shows its value in its own format, for example F0 gives 5500 for the shift
            ' RPM.
            firstGearText(m).Text = Format(firstGearText(m).myValue, firstGearText(m).myFormat)
        Next

        'Allocate data
        rampText(0).myValue = frmGlobal.ecuUnitsToPercent(frmGlobal.engineData.stage(myIndex, frmGlobal.engineData.tuneIndex).percentStart)
        rampText(1).myValue = frmGlobal.ecuUnitsToPercent(frmGlobal.engineData.stage(myIndex, frmGlobal.engineData.tuneIndex).percentEnd)
        rampText(2).myValue = ecuUnitsToRamp(frmGlobal.engineData.stage(myIndex, frmGlobal.engineData.tuneIndex).rampStart)
        rampText(3).myValue = ecuUnitsToRamp(frmGlobal.engineData.stage(myIndex, frmGlobal.engineData.tuneIndex).rampEnd)

        For m = 0 To UBound(rampText)
            rampText(m).Text = Format(rampText(m).myValue, rampText(m).myFormat)
        Next

        '
        'Setup Closed Loop
        '
        'afr
        If frmGlobal.engineData.stage(myIndex, frmGlobal.engineData.tuneIndex).closedLoopEnable > 0 Then
            closedLoopCheck.Checked = True
        Else
            closedLoopCheck.Checked = False
        End If

        'afr
        closedLoopText.myValue = frmGlobal.ecuUnitsToLambda(frmGlobal.engineData.stage(myIndex, frmGlobal.engineData.tuneIndex).closedLoopSetPoint, False)
        closedLoopText.Text = Format(closedLoopText.myValue, closedLoopText.myFormat)

        ' The stored closedLoopGain must lie within the trackbar's range of 0 to 9 set in
        ' setupForm.
        closedLoopTrackBar.Value = frmGlobal.engineData.stage(myIndex, frmGlobal.engineData.tuneIndex).closedLoopGain

        closedLoopInfo.Text = "Closed Loop Sensitivity " & closedLoopTrackBar.Value + 1

        '
        'Setup Digital Output
        '
        'Allocate data
        digitalOutputText.myValue = frmGlobal.ecuUnitsToPercent(frmGlobal.engineData.stage(myIndex, frmGlobal.engineData.tuneIndex).digitalOutputPercent)
        digitalOutputText.Text = Format(digitalOutputText.myValue, digitalOutputText.myFormat)


        ' Cleared before initGraphData because initGraphData calls ScalePlot, which calls
        ' moveForm, and moveForm exits while setupFlag is set.
        setupFlag = False

        initGraphData()
        ' setupEnables may turn the stage off again if checkForOtherStages finds a conflicting
        ' stage.
        setupEnables()
        Me.Refresh()
    End Sub

    ''' <summary>
    ''' Sets the ramp axis name, units, number format, input limits and snap step for the stage's
    ''' ramp type, and writes the start and final captions.
    ''' </summary>
    Private Sub setupLables()

        Select Case frmGlobal.engineData.stage(myIndex, frmGlobal.engineData.tuneIndex).rampType
            Case RAMP_TYPE_MAP 'Pressure
                ' A map units value that is neither kPa nor psi leaves rampUnits, rampFormat and
                ' rampStep as set by the previous call.
                Select Case frmGlobal.engineData.mapUnitsType
                    Case PRESSURE_UNITS_KPA 'kPa
                        rampUnits = "kPa"
                        rampFormat = "F1"
                        rampStep = 10

                    Case PRESSURE_UNITS_PSI 'psi
                        rampUnits = "psi"
                        rampFormat = "F2"
                        rampStep = 1

                    Case Else
                End Select
                rampName = "Pressure "
                rampMax = 3000
                rampMin = -3000
                rampLabel(2).Text = "Start Pressure"
                rampLabel(3).Text = "Final Pressure"


            ' RPM entries snap to steps of 100, so a typed 1234 is stored as 1200.
            Case RAMP_TYPE_RPM 'RPM
                'Current rpm data
                rampUnits = ""
                rampFormat = "F0"
                rampName = "RPM"
                rampMax = 20000
                rampMin = 0
                rampStep = 100
                rampLabel(2).Text = "Start RPM"
                rampLabel(3).Text = "Final RPM"

            Case RAMP_TYPE_SPEED 'Speed
                ' An unknown speed unit leaves rampUnits as before; format, limits and step are
                ' set for speed either way.
                Select Case frmGlobal.engineData.speedUnits
                    Case DISPLAY_MPH
                        rampUnits = "MPH"

                    Case DISPLAY_KPH
                        rampUnits = "KPH"

                    Case Else
                End Select

                rampFormat = "F1"
                rampName = "Speed "
                rampMax = 300
                rampMin = 0
                rampStep = 1
                rampLabel(2).Text = "Start Speed"
                rampLabel(3).Text = "Final Speed"
            ' Time entries snap to steps of 0.1 seconds.
            Case RAMP_TYPE_TIME 'Time
                'Current Time data
                rampFormat = "F2"
                rampUnits = "(sec)"
                rampName = "Time "
                rampMax = 100
                rampMin = 0
                rampStep = .1
                rampLabel(2).Text = "Start Time"
                rampLabel(3).Text = "Final Time"

            ' TPS ramps are limited to 50 to 100 percent.
            Case RAMP_TYPE_TPS 'TPS
                'Current tps data
                rampFormat = "F1"
                rampUnits = "(%)"
                rampName = "TPS "
                rampMax = 100
                rampMin = 50
                rampStep = 1
                rampLabel(2).Text = "Start TPS"
                rampLabel(3).Text = "Final TPS"

            Case Else
                Debug.Print("setupLables: Unknown")
                rampFormat = "F0"
                rampUnits = ""
                rampName = "Unknown"
                rampMax = 100
                rampMin = 0
                rampStep = .1
                rampLabel(2).Text = "unknown"
                rampLabel(3).Text = "unknown"
        End Select

        Debug.Print("setupLabels " & rampMax & " " & rampStep & " " & rampMin)

        ' Labels 6 and 7 are the unit captions beside the ramp start and end boxes.
        rampLabel(6).Text = rampUnits
        rampLabel(7).Text = rampUnits


        Me.Refresh()
    End Sub

    ''' <summary>
    ''' Lays out every control from fixed offsets and from the positions of controls placed before
    ''' it, so the order of the steps matters; it does nothing while setupFlag is set.
    ''' </summary>
    Private Sub moveForm()
        Dim y As Single
        Dim offset1, offset2 As Single
        Dim k As Integer


        offset1 = 20
        offset2 = 30

        If setupFlag Then Exit Sub

        stageEnable.Location = New Point(20, 10)
        errorLabel.Location = New Point(stageEnable.Right + 10, 10)

        rampFrame.Location = New Point(stageEnable.Left, stageEnable.Bottom + 10)
        rampFrame.Size = New Point(freqCombo.Right + 10, 200)

        ' Vertical offset that centres a combo on its label, for example a label 13 pixels high
        ' and a combo 21 pixels high give -4, so the combo sits 4 pixels higher.
        y = (freqLabel.Height - freqCombo.Height) / 2 'Find offset for center of combobox

        freqLabel.Location = New Point(10, offset1)
        freqCombo.Location = New Point((freqLabel.Right + 10), offset1 + y)

        rampTypeLabel.Location = New Point(freqLabel.Left, offset1 + offset2)
        rampTypeCombo.Location = New Point(freqCombo.Left, offset1 + offset2 + y)

        ' Row k sits below the ramp type combo at a pitch of one text box height plus 10 pixels,
        ' with the box at x = 100.
        For k = 0 To 3
            rampLabel(k).Location = New Point(10, rampTypeCombo.Bottom + 10 + k * (rampText(k).Height + 10))
            rampText(k).Location = New Point(100, rampLabel(k).Top + y)
        Next k

        ' Labels 4 to 7 go on the same row as box k - 4, just right of it.
        For k = 4 To 7
            rampLabel(k).Location = New Point(rampText(k - 4).Right + 10, rampLabel(k - 4).Top)
        Next k

        ' Right-aligned 4 pixels inside the ramp frame at a fixed height of 100.
        rampTimelabel.Location = New Point((rampFrame.Width - rampTimelabel.Width - 4), 100)
        rampTimeCombo.Location = New Point(rampTimelabel.Left, rampTimelabel.Bottom + 10)

        ResetButton.Location = New Point(stageEnable.Left, rampFrame.Bottom + 15)
        SmoothButton.Location = New Point(ResetButton.Right + 10, ResetButton.Top)
        undoButton.Location = New Point(SmoothButton.Right + 10, ResetButton.Top)



        ' For the AFR stage the closed loop frame sits between the ramp frame and armFrame;
        ' otherwise armFrame sits directly right of the ramp frame.
        If afrFlag Then

            closedLoopFrame.Location = New Point(rampFrame.Right + 10, 10)
            closedLoopFrame.Size = New Point(200, 200)
            armFrame.Location = New Point(closedLoopFrame.Right + 10, 10)

            'afr
            'Define the location of the enable checkbox
            closedLoopCheck.Location = New Point(10, 20)
            ' Centring offset of the setpoint box against its label, worked out like the combo
            ' offset above.
            y = (closedLooplabel.Height - closedLoopText.Height) / 2 'Find offset for center of text box
            closedLooplabel.Location = New Point(10, closedLoopCheck.Bottom + 10)
            closedLoopText.Location = New Point(closedLooplabel.Right + 10, closedLooplabel.Top + y)
            closedLoopTrackBar.Location = New Point(10, closedLoopText.Bottom + 10)
            closedLoopTrackBar.Width = closedLoopFrame.Width - 20
            closedLoopInfo.Location = New Point(10, closedLoopTrackBar.Bottom + 10)

        Else

            armFrame.Location = New Point(rampFrame.Right + 10, 10)

        End If

        armFrame.Size = New Point(200, 50)
        armCombo.Location = New Point(10, 20)


        ' The first-gear boxes and combo are right-aligned 10 pixels inside the frame, and the
        ' frame's height is set afterwards from the combo's bottom edge because it depends on
        ' them.
        y = (firstGearCheck.Height - firstGearText(0).Height) / 2 'Find offset for center of text box
        firstGearFrame.Location = New Point(armFrame.Left, armFrame.Bottom + 10)
        firstGearCheck.Location = New Point(10, 20)
        For k = 0 To UBound(firstGearLabel)
            firstGearLabel(k).Location = New Point(10, firstGearCheck.Bottom + 10 + k * (firstGearText(k).Height + 10))
            firstGearText(k).Location = New Point(firstGearFrame.Width - firstGearText(k).Width - 10, firstGearLabel(k).Top + y)
        Next k

        firstGearResetLabel.Location = New Point(10, firstGearText(1).Bottom + 10)
        firstGearCombo.Location = New Point(firstGearFrame.Width - firstGearCombo.Width - 10, firstGearResetLabel.Top + y)

        firstGearFrame.Size = New Point(armFrame.Width, firstGearCombo.Bottom + 10)


        ' The digital output frame is stacked under the first-gear frame, takes armFrame's width
        ' and gets its height from the text box's bottom.
        digitalOutputFrame.Location = New Point(firstGearFrame.Left, firstGearFrame.Bottom + 10)
        digitalOutputLabel.Location = New Point(10, 15)
        digitalOutputText.Width = 50     'This should be before align.
        digitalOutputFrame.Width = armFrame.Width
        digitalOutputText.Location = New Point(10, digitalOutputLabel.Bottom + 10)
        digitalOutputFrame.Height = digitalOutputText.Bottom + 10

        ' The high side checkbox sits on the same row as the percent box, 2 pixels lower.
        HighSideCheckBox.Location = New Point(digitalOutputText.Right + 10, digitalOutputText.Top + 2)

    End Sub

    ''' <summary>
    ''' Only Normal-state bounds are stored, so a minimised or maximised size never replaces the
    ''' saved position.
    ''' </summary>
    Public Sub SaveFormPosition() 'Save the form size and location
        If WindowState = FormWindowState.Normal Then
            frmGlobal.saveWindow(windowNumber).top = Me.Top
            frmGlobal.saveWindow(windowNumber).left = Me.Left
            frmGlobal.saveWindow(windowNumber).width = Me.Width
            frmGlobal.saveWindow(windowNumber).height = Me.Height
        End If
    End Sub

    ''' <summary>
    ''' setupForm and setupTabStops set combo items and selections, so setupFlag keeps their change
    ''' handlers from writing to the stage.
    ''' </summary>
    Private Sub frmStage_Load(ByVal sender As Object, ByVal e As System.EventArgs) Handles MyBase.Load
        setupFlag = True
        Call setupForm()
        Call setupTabStops()
        setupFlag = False
    End Sub

    ''' <summary>
    ''' A press within 10 pixels on both axes of a plotted point starts a drag of that point; when
    ''' several points match, the highest index wins. A disabled stage ignores the mouse, and the
    ''' curve is snapshotted for undo before it changes.
    ''' </summary>
    Private Sub frmStage_MouseDown(ByVal sender As Object, ByVal e As System.Windows.Forms.MouseEventArgs) Handles Me.MouseDown
        movePointFlag = False
        If frmGlobal.engineData.stage(myIndex, frmGlobal.engineData.tuneIndex).enable = 0 Then Exit Sub
        Dim k As Integer
        For k = 0 To UBound(graphData.xData)
            If Math.Abs(e.X - graphData.xData(k)) < 10 And Math.Abs(e.Y - graphData.yData(k)) < 10 Then
                movePointFlag = True
                movePointIndex = k
                undoSave()
            End If
        Next k
        Me.Refresh()
    End Sub

    Private Sub frmStage_MouseMove(ByVal sender As Object, ByVal e As System.Windows.Forms.MouseEventArgs) Handles Me.MouseMove
        If frmGlobal.engineData.stage(myIndex, frmGlobal.engineData.tuneIndex).enable = 0 Then Exit Sub

        If movePointFlag Then
            ' The pixel position is set first so the point follows the cursor; updateGraphMove
            ' then recomputes all positions from the stored data.
            graphData.yData(movePointIndex) = e.Y

            Dim yData As Single = 0
            'convert mouse to values
            yData = (graphData.windowTop + graphData.windowHeight - e.Y) * (graphData.yMax - graphData.yMin) / graphData.windowHeight + graphData.yMin

            ' Clamps to 0 to 1000 ECU units, so dragging beyond the plot edges pins the point at
            ' the limit.
            If yData > 1000 Then yData = 1000
            If yData < 0 Then yData = 0

            frmGlobal.engineData.stage(myIndex, frmGlobal.engineData.tuneIndex).percentArray(movePointIndex) = yData
            newDataFlag = True

            ' Keeps percentEnd and percentStart equal to the last and first curve points, which
            ' the start and final percent boxes show.
            If movePointIndex = UBound(frmGlobal.engineData.stage(myIndex, frmGlobal.engineData.tuneIndex).percentArray) Then
                frmGlobal.engineData.stage(myIndex, frmGlobal.engineData.tuneIndex).percentEnd = yData
            End If

            If movePointIndex = 0 Then
                frmGlobal.engineData.stage(myIndex, frmGlobal.engineData.tuneIndex).percentStart = yData
            End If


            updateGraphMove()
        Else
            ' With no drag in progress this only tracks which point is under the cursor for the
            ' info label.
            hoverFlag = False
            Dim k As Integer
            For k = 0 To UBound(graphData.xData)
                If Math.Abs(e.X - graphData.xData(k)) < 10 And Math.Abs(e.Y - graphData.yData(k)) < 10 Then
                    hoverFlag = True
                    hoverPointIndex = k
                End If
            Next k
        End If
        updateInfoLabel(hoverFlag)
    End Sub

    ''' <summary>
    ''' Recopies the curve from the stage data and rescales it, so the plotted points reflect the
    ''' clamped values stored by the drag.
    ''' </summary>
    Private Sub updateGraphMove()
        Dim k As Integer

        Me.SuspendLayout()
        nMax = UBound(frmGlobal.engineData.stage(myIndex, frmGlobal.engineData.tuneIndex).percentArray)

        For k = 0 To nMax
            myData(k) = frmGlobal.engineData.stage(myIndex, frmGlobal.engineData.tuneIndex).percentArray(k)
            myXdata(k) = frmGlobal.engineData.stage(myIndex, frmGlobal.engineData.tuneIndex).rampArray(k)
        Next k
        initGraphData()
        Me.Refresh()
        Me.ResumeLayout()
    End Sub

    Private Sub frmStage_MouseUp(ByVal sender As Object, ByVal e As System.Windows.Forms.MouseEventArgs) Handles Me.MouseUp

        ' Sends the stage once per drag, and only if a move changed a value.
        If newDataFlag Then
            newDataFlag = False
            com.writeStage(myIndex, frmGlobal.engineData.tuneIndex)
        End If

        movePointFlag = False
        Me.Refresh()
    End Sub

    Private Sub frmStage_Paint(ByVal sender As Object, ByVal e As System.Windows.Forms.PaintEventArgs) Handles Me.Paint
        ' Nothing is drawn while setupFlag is set, since graphData may not be scaled yet.
        If Not setupFlag Then
            DrawGraph(e.Graphics)
        End If
    End Sub

    Private Sub frmStage_Resize(ByVal sender As Object, ByVal e As System.EventArgs) Handles Me.Resize        'Recalculate if max, min or units change
        If Not setupFlag Then
            ' Rescaling maps the same ECU data onto the new client size.
            ScalePlot()
            Me.Refresh()
        End If
    End Sub

    Private Sub frmStage_ResizeEnd(ByVal sender As Object, ByVal e As System.EventArgs) Handles Me.ResizeEnd        'Recalculate if max, min or units change
        ' The new bounds are stored once the user finishes resizing or moving, not on every step.
        SaveFormPosition()
        Me.Refresh()
    End Sub


    ''' <summary>
    ''' Lists every input that the stage's current settings need but that is not defined, and
    ''' repaints the graph only when the live solenoid value or the y range has changed since the
    ''' last call.
    ''' </summary>
    Public Sub updateGraph()

        Dim str As String = ""
        Select Case frmGlobal.engineData.stage(myIndex, frmGlobal.engineData.tuneIndex).rampType
            Case RAMP_TYPE_MAP 'Pressure
                If frmGlobal.engineData.mapEnable = 0 Then str = "Pressure must be defined for this output to work!"
            Case RAMP_TYPE_RPM 'RPM
                If frmGlobal.engineData.rpmEnable = 0 Then str = "RPM must be defined for this output to work!"
            Case RAMP_TYPE_SPEED 'Speed
                If frmGlobal.engineData.speedEnable = 0 Then str = "Speed must be defined for this output to work!"
            Case RAMP_TYPE_TIME 'Time
                If frmGlobal.engineData.tpsEnable = 0 Then str = "TPS must be defined for this output to work!"
            Case RAMP_TYPE_TPS 'TPS
                If frmGlobal.engineData.tpsEnable = 0 Then str = "TPS must be defined for this output to work!"
        End Select


        If frmGlobal.engineData.stage(myIndex, frmGlobal.engineData.tuneIndex).firstGearEnable > 0 Then
            If frmGlobal.engineData.rpmEnable = 0 Then
                ' Messages are joined with a line break so several can show at once in errorLabel.
                If str <> "" Then str = str & vbCrLf
                str = str & "RPM must be defined for First Gear Lockout to work!"
            End If

        End If


        If frmGlobal.engineData.stage(myIndex, frmGlobal.engineData.tuneIndex).closedLoopEnable > 0 Then
            If frmGlobal.engineData.lambdaEnable = 0 Then
                If str <> "" Then str = str & vbCrLf
                str = str & "Lambda must be defined for Closed Loop to work!"
            End If
        End If

        If str <> "" Then
            errorLabel.Visible = True
            errorLabel.Text = str
        Else
            errorLabel.Visible = False
            errorLabel.Text = ""
        End If

        ' Comparing with the values from the previous call avoids repainting the whole graph when
        ' nothing shown has changed.
        Dim myRefreshFlag As Boolean = False
        If (frmGlobal.realTimeData.solenoidValue(myIndex) <> xCursorOld(0)) Or (graphData.yMin <> yCursorOld(0)) Or (graphData.yMax <> yCursorOld(1)) Then
            myRefreshFlag = True
        End If

        xCursorOld(0) = frmGlobal.realTimeData.solenoidValue(myIndex)
        yCursorOld(0) = graphData.yMin
        yCursorOld(1) = graphData.yMax

        If myRefreshFlag Then

            Me.Refresh()
        End If

    End Sub

    ''' <summary>
    ''' Draws the filled curve, grid, border, points, info label and live-value cursor from the
    ''' pixel positions that ScalePlot put into graphData.
    ''' </summary>
    Private Sub DrawGraph(ByVal e As Graphics)
        Dim k As Integer
        Dim m As Integer
        Dim r As Integer   ' Ellipse radius

        ' Skips drawing when the first scaled x is not a number, which leaves the last frame on
        ' screen.
        If Single.IsNaN(graphData.xData(0)) Then Exit Sub

        Me.SuspendLayout()
        If Not setupFlag Then

            'Erase graphics and setup graph path
            r = 7
            m = UBound(graphData.xData)
            e.Clear(Color.Black)
            Dim GraphPath As New System.Drawing.Drawing2D.GraphicsPath

            ' Draw lines and grid
            For k = 0 To m - 1
                GraphPath.AddLine(graphData.xData(k), graphData.yData(k), graphData.xData(k + 1), graphData.yData(k + 1))
            Next k

            ' These two lines run down to the baseline yGrid(0), the yMin row, and back along it
            ' to the first point's x; FillPath closes the figure so the area under the curve is
            ' filled.
            GraphPath.AddLine(graphData.xData(m), graphData.yData(m), graphData.xData(m), graphData.yGrid(0)) 'add line to x-axis
            GraphPath.AddLine(graphData.xData(m), graphData.yGrid(0), graphData.xData(0), graphData.yGrid(0))

            e.FillPath(plotFillBrush2, GraphPath) ' fill the path
            GraphPath.Dispose()

            ' A vertical grid line is drawn at each point's x together with the curve segment that
            ' starts there.
            For k = 0 To m - 1
                e.DrawLine(plotLinePen, graphData.xData(k), graphData.yData(k), graphData.xData(k + 1), graphData.yData(k + 1))
                e.DrawLine(plotGridPen, graphData.xData(k), graphData.windowTop, graphData.xData(k), graphData.windowTop + graphData.windowHeight)
            Next k

            'Draw border
            e.DrawRectangle(plotBorderPen, graphData.windowLeft, graphData.windowTop, graphData.windowWidth, graphData.windowHeight)

            'Set up labels and y-grid
            For k = 0 To graphData.yGridNum
                e.DrawLine(plotGridPen, graphData.xData(0), graphData.yGrid(k), graphData.xData(UBound(graphData.xData)), graphData.yGrid(k))
            Next k

            'Draw data points
            For k = 0 To m
                e.FillEllipse(plotFillBrush1, graphData.xData(k) - r, graphData.yData(k) - r, 2 * r, 2 * r)
                e.DrawEllipse(Pens.Black, graphData.xData(k) - r, graphData.yData(k) - r, 2 * r, 2 * r)
            Next k

            ' The dragged point is redrawn in red and the info label is shown only during a drag.
            If movePointFlag Then
                e.FillEllipse(Brushes.Red, graphData.xData(movePointIndex) - r, graphData.yData(movePointIndex) - r, 2 * r, 2 * r)
                updateInfoLabel(True)
            Else
                updateInfoLabel(False)
            End If
            '
            'Show current ECU data
            '

            graphData.xCursorRaw(0) = frmGlobal.realTimeData.solenoidValue(myIndex)
            graphData.yCursorRaw(0) = graphData.yMin
            graphData.yCursorRaw(1) = graphData.yMax
            graphData.xCursorRaw(1) = frmGlobal.realTimeData.solenoidValue(myIndex)

            For k = 0 To 1
                graphData.xCursor(k) = graphData.windowLeft + ((graphData.xCursorRaw(k)) - graphData.xMin) * graphData.windowWidth / (graphData.xMax - graphData.xMin)
                graphData.yCursor(k) = (graphData.windowTop + graphData.windowHeight) - (graphData.windowHeight) * ((graphData.yCursorRaw(k)) - graphData.yMin) / (graphData.yMax - graphData.yMin)
            Next k

            Dim DisplayCursorBrush As New SolidBrush(Color.Red)
            Dim pt0, pt1, pt2 As Point

            ' A triangle whose tip is at the top of the cursor line and whose 8-pixel base lies 8
            ' pixels above it.
            pt0 = New Point(graphData.xCursor(1), graphData.yCursor(1))
            pt1 = New Point(graphData.xCursor(1) - 4, graphData.yCursor(1) - 8)
            pt2 = New Point(graphData.xCursor(1) + 4, graphData.yCursor(1) - 8)

            Dim points2() As Point = {pt0, pt1, pt2}
            ' The live cursor is drawn only while the stage is enabled.
            If frmGlobal.engineData.stage(myIndex, frmGlobal.engineData.tuneIndex).enable > 0 Then
                e.FillPolygon(DisplayCursorBrush, points2)
                e.DrawLine(plotCursorPen, graphData.xCursor(0), graphData.yCursor(0), graphData.xCursor(1), graphData.yCursor(1))
            End If
            DisplayCursorBrush.Dispose()
        End If
        Me.ResumeLayout()
    End Sub

    ''' <summary>
    ''' Fills the point info label from the stored ramp and percent values of the dragged point, or
    ''' else the hovered point, and shows it only when flag is True.
    ''' </summary>
    Private Sub updateInfoLabel(ByVal flag As Boolean)
        Dim index As Integer

        If movePointFlag Then
            index = movePointIndex
        Else
            index = hoverPointIndex
        End If

        infoLabel3.Visible = flag

        Dim str As String = rampName & " " & ecuUnitsToRamp(frmGlobal.engineData.stage(myIndex, frmGlobal.engineData.tuneIndex).rampArray(index)).ToString(rampFormat) + vbCrLf
        str = str & " Percent " & frmGlobal.ecuUnitsToPercent(frmGlobal.engineData.stage(myIndex, frmGlobal.engineData.tuneIndex).percentArray(index)).ToString("F1")
        infoLabel3.Text = str
        ' Centres the label horizontally on the point with its bottom 15 pixels above the point's
        ' centre.
        infoLabel3.Location = New Point(CInt(graphData.xData(index) - (infoLabel3.Width / 2)), graphData.yData(index) - 15 - infoLabel3.Height)
    End Sub

    ''' <summary>
    ''' Copies the curve copies into graphData's raw arrays, sets the ranges and the y grid values,
    ''' then scales everything to pixels.
    ''' </summary>
    Private Sub initGraphData()
        'Translate ecu data to data variable
        Dim k As Integer

        ' Only UBound(xRaw) + 1 points, 11 here, are taken from myXdata and myData.
        For k = 0 To UBound(graphData.xRaw)
            graphData.xRaw(k) = myXdata(k)
            graphData.yRaw(k) = myData(k)
        Next k

        ' The x range runs from the first to the last ramp value, and the y range from 0 to 100
        ' percent in ECU units.
        graphData.xMin = graphData.xRaw(0)
        graphData.xMax = graphData.xRaw(UBound(graphData.xRaw))
        graphData.yMin = frmGlobal.percentToEcuUnits(0)
        graphData.yMax = frmGlobal.percentToEcuUnits(100)
        graphData.yGridNum = 10


        ' Evenly spaced grid values: with yMin 0, yMax 1000 and yGridNum 10 they are 0, 100, 200
        ' and so on up to 1000.
        For k = 0 To graphData.yGridNum
            graphData.yGridRaw(k) = graphData.yMin + (((graphData.yMax - graphData.yMin) / graphData.yGridNum) * k)
        Next k

        Call ScalePlot()

    End Sub

    ''' <summary>
    ''' Sizes the panels around the plot, refreshes the axis labels, re-runs moveForm and then maps
    ''' every raw point and grid value to pixels.
    ''' </summary>
    Private Sub ScalePlot()
        Dim k As Integer

        'resize the all panels and form
        topPanel.Location = New Point(0, 0)
        topPanel.Size = New Point(Me.ClientSize.Width, 300)

        Dim leftBottom As Single = 200
        leftPanel.Location = New Point(0, topPanel.Bottom)
        leftPanel.Size = New Point(50, leftBottom)

        rightPanel.Location = New Point(Me.ClientSize.Width - 30, topPanel.Bottom)
        rightPanel.Size = New Point(30, leftBottom)

        ' The bottom panel fills the rest of the client area but is never less than 50 pixels
        ' high.
        leftBottom = Me.ClientSize.Height - leftPanel.Bottom
        If leftBottom < 50 Then leftBottom = 50
        bottomPanel.Location = New Point(0, leftPanel.Bottom)
        bottomPanel.Size = New Point(Me.ClientSize.Width, leftBottom)

        Dim offset As Single

        'Setup Bottom Panel
        bottomLabel1.Text = rampName & " " & rampUnits
        ' Centres the axis title between the left and right panels.
        offset = leftPanel.Right + ((rightPanel.Left - leftPanel.Right) / 2) - (bottomLabel1.Width / 2)
        bottomLabel1.Location = New Point(CInt(offset), 10)

        offset = ecuUnitsToRamp(frmGlobal.engineData.stage(myIndex, frmGlobal.engineData.tuneIndex).rampStart)
        bottomLabel2.Text = offset.ToString(rampFormat)

        offset = ecuUnitsToRamp(frmGlobal.engineData.stage(myIndex, frmGlobal.engineData.tuneIndex).rampEnd)
        bottomLabel3.Text = offset.ToString(rampFormat)

        ' The start and end ramp values label the left and right ends of the x axis.
        bottomLabel2.Location = New Point(leftPanel.Right, 10)
        bottomLabel3.Location = New Point(rightPanel.Left - bottomLabel3.Width, 10)

        'Setup Left Panel
        leftLabel1.Text = "100.0"
        leftLabel2.Text = "0.0"

        leftLabel1.Location = New Point(leftPanel.Right - leftLabel1.Width, 5)
        leftLabel2.Location = New Point(leftPanel.Right - leftLabel2.Width, leftPanel.Height - leftLabel2.Height - 5)


        moveForm()


        'Setup Plot Variables
        graphData.windowTop = topPanel.Bottom + 10
        graphData.windowLeft = leftPanel.Right + 10
        graphData.windowHeight = leftPanel.Height - 20
        graphData.windowWidth = rightPanel.Left - leftPanel.Right - 20
        ' A zero range is widened by 1 so the scaling below never divides by zero.
        If graphData.xMax = graphData.xMin Then graphData.xMax = graphData.xMax + 1  'Prevents a divide by zero error
        If graphData.yMax = graphData.yMin Then graphData.yMax = graphData.yMax + 1

        For k = 0 To UBound(graphData.xRaw)
            ' Linear mapping: xMin goes to windowLeft and xMax to windowLeft + windowWidth; yMin
            ' goes to the bottom edge and yMax to windowTop, since pixel y grows downward.
            graphData.xData(k) = graphData.windowLeft + ((graphData.xRaw(k)) - graphData.xMin) * graphData.windowWidth / (graphData.xMax - graphData.xMin)
            graphData.yData(k) = (graphData.windowTop + graphData.windowHeight) - (graphData.windowHeight) * ((graphData.yRaw(k)) - graphData.yMin) / (graphData.yMax - graphData.yMin)
        Next k

        For k = 0 To graphData.yGridNum
            graphData.yGrid(k) = (graphData.windowTop + graphData.windowHeight) - (graphData.windowHeight) * (graphData.yGridRaw(k) - graphData.yMin) / (graphData.yMax - graphData.yMin)
        Next k
    End Sub

    ''' <summary>
    ''' Draws the y-axis title rotated to read bottom to top, centred vertically in the left panel.
    ''' </summary>
    Private Sub leftPanel_Paint(ByVal sender As Object, ByVal e As System.Windows.Forms.PaintEventArgs) Handles leftPanel.Paint
        Dim myLabel As String
        myLabel = "Output Percent (%)"

        Dim stringSize As SizeF = e.Graphics.MeasureString(myLabel, Me.Font)

        Dim x As Single = leftPanel.Right - stringSize.Height - 20
        If x < 0 Then x = 0
        ' After the -90 degree rotation the text runs upward from the origin, so starting half its
        ' width below the middle centres it vertically.
        Dim y As Single = (leftPanel.Height / 2) + (stringSize.Width / 2)

        e.Graphics.TranslateTransform(x, y)
        e.Graphics.RotateTransform(-90)

        e.Graphics.DrawString(myLabel, Me.Font, Brushes.Black, 0, 0)

        ' The transforms are undone in reverse order so later drawing on this Graphics is not
        ' rotated.
        e.Graphics.RotateTransform(90)
        e.Graphics.TranslateTransform(-x, -y)

    End Sub

    Private Sub stageEnable_CheckedChanged(ByVal sender As Object, ByVal e As System.EventArgs) Handles stageEnable.CheckedChanged

        If setupFlag Then Exit Sub
        Dim temp As Byte

        If stageEnable.Checked Then
            temp = 1
        Else
            temp = 0
        End If

        ' Writes only on a real change; setupEnables may then switch the stage back off if another
        ' stage conflicts.
        If temp <> frmGlobal.engineData.stage(myIndex, frmGlobal.engineData.tuneIndex).enable Then
            frmGlobal.engineData.stage(myIndex, frmGlobal.engineData.tuneIndex).enable = temp
            com.writeStage(myIndex, frmGlobal.engineData.tuneIndex)
            setupEnables()
        End If
    End Sub

    ''' <summary>
    ''' Enables or disables the editing frames and buttons to match the stage's enable byte,
    ''' enforcing the exclusion between outputs 1, 2 and the AFR stage, and shows the ramp time
    ''' controls only for time ramps.
    ''' </summary>
    Public Sub setupEnables()
        Dim flag As Boolean

        If frmGlobal.engineData.stage(myIndex, frmGlobal.engineData.tuneIndex).enable = 0 Then
            flag = False
        Else
            flag = True

        End If

        If flag Then
            ' Only outputs 1 and 2 and the AFR stage take part in the exclusion rule.
            If myIndex = 0 Or myIndex = 1 Or myIndex = AFR_STAGE_INDEX Then
                checkForOtherStages()
                If okToUseThisStageFlag = False Then
                    ' The stored enable is cleared before the checkbox is unchecked, so
                    ' stageEnable_CheckedChanged finds no change and neither writes again nor
                    ' calls back into this method.
                    frmGlobal.engineData.stage(myIndex, frmGlobal.engineData.tuneIndex).enable = 0
                    stageEnable.Checked = False
                    com.writeStage(myIndex, frmGlobal.engineData.tuneIndex)
                    flag = False
                End If
            End If
        End If


        ' undoButton is not touched here; undoSave and undoClear manage it.
        rampFrame.Enabled = flag
        armFrame.Enabled = flag
        firstGearFrame.Enabled = flag
        digitalOutputFrame.Enabled = flag

        SmoothButton.Enabled = flag
        ResetButton.Enabled = flag
        closedLoopFrame.Enabled = flag

        ' frmData is rebuilt only when visible, to reflect the new enable state.
        If frmData.Visible Then
            frmData.setupForm()
            frmData.updateDigital()
        End If

        If frmGlobal.engineData.stage(myIndex, frmGlobal.engineData.tuneIndex).rampType = RAMP_TYPE_TIME Then
            rampTimeCombo.Visible = True
            rampTimelabel.Visible = True
        Else
            rampTimeCombo.Visible = False
            rampTimelabel.Visible = False
        End If

    End Sub

    ''' <summary>
    ''' Rebuilds rampArray as evenly spaced whole ECU values from rampStart, then sets rampEnd to
    ''' the last entry so both always agree.
    ''' </summary>
    Private Sub computeRamp()
        Dim g As Short
        Dim incrementValue As Single
        Dim k, nn As Integer
        Dim rampValue As Single

        nn = UBound(frmGlobal.engineData.stage(myIndex, frmGlobal.engineData.tuneIndex).rampArray)
        ' The spacing is the full range over the number of intervals: start 1000, end 5000 and 10
        ' intervals give 400, so the entries run 1000, 1400 up to 5000.
        incrementValue = (frmGlobal.engineData.stage(myIndex, frmGlobal.engineData.tuneIndex).rampEnd - frmGlobal.engineData.stage(myIndex, frmGlobal.engineData.tuneIndex).rampStart) / nn
        ' Assigning to a Short rounds the spacing, and a spacing below 1 is raised to 1 so the
        ' entries strictly increase; for example start 1000, end 1003 over 10 intervals gives 0.3,
        ' then 1, and rampEnd becomes 1010.
        g = incrementValue
        If g < 1 Then g = 1

        For k = 0 To nn
            rampValue = g * k
            frmGlobal.engineData.stage(myIndex, frmGlobal.engineData.tuneIndex).rampArray(k) = frmGlobal.engineData.stage(myIndex, frmGlobal.engineData.tuneIndex).rampStart + rampValue
        Next k
        ' rampEnd may move from the typed value because of that rounding, for example a spacing of
        ' 100.7 becomes 101 and an end of 1007 becomes 1010.
        frmGlobal.engineData.stage(myIndex, frmGlobal.engineData.tuneIndex).rampEnd = frmGlobal.engineData.stage(myIndex, frmGlobal.engineData.tuneIndex).rampArray(UBound(frmGlobal.engineData.stage(myIndex, frmGlobal.engineData.tuneIndex).rampArray))
    End Sub

    ''' <summary>
    ''' Replaces the curve with a straight line from percentStart to percentEnd after saving an undo
    ''' snapshot, then reloads and sends the stage.
    ''' </summary>
    Private Sub ResetButton_Click(ByVal sender As Object, ByVal e As System.EventArgs) Handles ResetButton.Click
        Dim nn As Integer
        Dim incrementValue As Single
        Dim k As Integer

        nn = UBound(frmGlobal.engineData.stage(myIndex, frmGlobal.engineData.tuneIndex).percentArray)
        undoSave()

        For k = 0 To nn
            ' Point k gets its share of the rise: start 0, end 1000 and nn = 10 give 0, 100, 200
            ' and so on up to 1000.
            incrementValue = ((frmGlobal.engineData.stage(myIndex, frmGlobal.engineData.tuneIndex).percentEnd - frmGlobal.engineData.stage(myIndex, frmGlobal.engineData.tuneIndex).percentStart) / nn) * k
            frmGlobal.engineData.stage(myIndex, frmGlobal.engineData.tuneIndex).percentArray(k) = frmGlobal.engineData.stage(myIndex, frmGlobal.engineData.tuneIndex).percentStart + incrementValue
        Next k
        ' loadData copies the new curve into the controls and graph before the stage is sent.
        loadData()
        com.writeStage(myIndex, frmGlobal.engineData.tuneIndex)
    End Sub



    ''' <summary>
    ''' Stores a typed start or final percent or ramp value when its box loses focus; box values are
    ''' converted to ECU units and compared with the stored ones, so a display-only difference that
    ''' maps to the same ECU value is not written.
    ''' </summary>
    Private Sub rampTextLostFocus(ByVal sender As System.Object, ByVal e As System.EventArgs)
        Dim k As Integer = CInt((CType(sender, MyTextBox)).Tag)

        Dim temp1 As Single = (CType(sender, MyTextBox)).myValue
        If Not setupFlag Then
            Dim msgFlag As Boolean = False
            Dim data1 As Short

            Dim data2 As Single

            With frmGlobal.engineData.stage(myIndex, frmGlobal.engineData.tuneIndex)
                Select Case k
                    Case 0
                        data2 = temp1
                        data1 = frmGlobal.percentToEcuUnits(data2)
                        ' Changing the start percent also moves the first curve point so the two
                        ' stay equal.
                        If .percentStart <> data1 Then
                            .percentStart = data1
                            .percentArray(0) = data1
                            msgFlag = True
                        End If


                    Case 1

                        data2 = temp1
                        data1 = frmGlobal.percentToEcuUnits(data2)
                        If .percentEnd <> data1 Then
                            .percentEnd = data1
                            ' Changing the final percent also moves the last curve point.
                            .percentArray(UBound(.percentArray)) = data1
                            msgFlag = True
                        End If


                    Case 2
                        ' Snaps the typed value to the nearest rampStep, for example 1234 with
                        ' step 100 gives CInt(12.34) * 100 = 1200.
                        data2 = CInt((temp1 / rampStep)) * rampStep
                        Debug.Print(rampStep & " " & temp1 & " " & data2)
                        data1 = rampToEcuUnits(data2)

                        ' The start must stay below the stored end in ECU units; a rejected value
                        ' still sets msgFlag so loadData puts the stored value back into the box.
                        If data1 < .rampEnd Then
                            If .rampStart <> data1 Then
                                .rampStart = data1
                                computeRamp()
                                msgFlag = True
                            Else
                                ' When only the snapping changed the value, msgFlag makes loadData
                                ' show the snapped value in the box.
                                If data2 <> temp1 Then
                                    msgFlag = True
                                End If
                            End If
                        Else
                            frmMain.myMsgBox("Start must be less than end!", myMsgBoxType.Ok)
                            msgFlag = True
                        End If

                    Case 3
                        Debug.Print(rampStep & " " & temp1 & " " & data2)
                        data2 = CInt((temp1 / rampStep)) * rampStep
                        data1 = rampToEcuUnits(data2)

                        ' The end must stay above the stored start; a rejected value is replaced
                        ' by the stored one the same way.
                        If data1 > .rampStart Then
                            If .rampEnd <> data1 Then
                                .rampEnd = data1
                                computeRamp()
                                msgFlag = True
                            Else
                                If data2 <> temp1 Then

                                    msgFlag = True
                                End If
                            End If
                        Else
                            frmMain.myMsgBox("End must be greater than start!", myMsgBoxType.Ok)
                            msgFlag = True
                        End If
                End Select

                ' loadData rewrites every box from the stage data, so the boxes show exactly what
                ' was stored and sent.
                If msgFlag Then
                    loadData()
                    com.writeStage(myIndex, frmGlobal.engineData.tuneIndex)

                End If


            End With
        End If
    End Sub

    ''' <summary>
    ''' Converts a display value for the stage's ramp type into ECU units, the inverse of
    ''' ecuUnitsToRamp; RPM is stored unchanged and an unknown ramp type gives 0.
    ''' </summary>
    Private Function rampToEcuUnits(ByVal data As Single) As Short
        Select Case frmGlobal.engineData.stage(myIndex, frmGlobal.engineData.tuneIndex).rampType
            Case RAMP_TYPE_MAP 'Pressure
                rampToEcuUnits = frmGlobal.pressureToEcuUnits(data, frmGlobal.engineData.mapType, frmGlobal.engineData.mapUnitsType, False)
            Case RAMP_TYPE_RPM 'RPM
                rampToEcuUnits = CShort(data)
            Case RAMP_TYPE_SPEED 'Speed
                rampToEcuUnits = frmGlobal.speedToEcuUnits(data)
            Case RAMP_TYPE_TIME 'Time
                rampToEcuUnits = frmGlobal.timeToEcuUnits(data)
            Case RAMP_TYPE_TPS 'TPS
                rampToEcuUnits = frmGlobal.percentToEcuUnits(data)
            Case Else
                Return 0
        End Select
    End Function


    ''' <summary>
    ''' Converts a stored ramp value into display units for the stage's ramp type; an unknown ramp
    ''' type gives 0.
    ''' </summary>
    Private Function ecuUnitsToRamp(ByVal data As Short) As Single
        Select Case frmGlobal.engineData.stage(myIndex, frmGlobal.engineData.tuneIndex).rampType
            Case RAMP_TYPE_MAP 'Pressure
                ecuUnitsToRamp = frmGlobal.ecuUnitsToPressure(data, frmGlobal.engineData.mapType, frmGlobal.engineData.mapUnitsType, False)
            Case RAMP_TYPE_RPM 'RPM
                ecuUnitsToRamp = data
            Case RAMP_TYPE_SPEED 'Speed
                ecuUnitsToRamp = frmGlobal.ecuUnitsToSpeed(data)
            Case RAMP_TYPE_TIME 'Time
                ecuUnitsToRamp = frmGlobal.ecuUnitsToTime(data)
            Case RAMP_TYPE_TPS 'TPS
                ecuUnitsToRamp = frmGlobal.ecuUnitsToPercent(data)
            Case Else
                Return 0
        End Select
    End Function

    ''' <summary>
    ''' Smooths the curve once after saving an undo snapshot, leaves the end points alone so
    ''' percentStart and percentEnd still match, then reloads, sends and blocks the button for one
    ''' second.
    ''' </summary>
    Private Sub SmoothButton_Click(ByVal sender As Object, ByVal e As System.EventArgs) Handles SmoothButton.Click
        Dim nn As Integer = UBound(frmGlobal.engineData.stage(myIndex, frmGlobal.engineData.tuneIndex).percentArray)
        Dim temp(nn) As Short
        Dim k As Integer

        undoSave()

        ' Works from a copy so each new value is computed from the unsmoothed neighbours.
        For k = 0 To nn
            temp(k) = frmGlobal.engineData.stage(myIndex, frmGlobal.engineData.tuneIndex).percentArray(k)
        Next k

        For k = 1 To nn - 1
            ' Weighted average of 1, 3 and 1: neighbours 100 and 400 around 200 give (100 + 600 +
            ' 400) / 5 = 220, rounded to a Short.
            frmGlobal.engineData.stage(myIndex, frmGlobal.engineData.tuneIndex).percentArray(k) = CShort((temp(k - 1) + 3 * temp(k) + temp(k + 1)) / 5)
        Next k
        loadData()
        ' After loadData, whose setupEnables enables the button again.
        SmoothButton.Enabled = False
        com.writeStage(myIndex, frmGlobal.engineData.tuneIndex)
        ' Timer1_Tick re-enables the button after 1000 ms.
        Timer1.Interval = 1000
        Timer1.Enabled = True
    End Sub

    Private Sub Timer1_Tick(ByVal sender As Object, ByVal e As System.EventArgs) Handles Timer1.Tick
        ' One-shot: the timer turns itself off on its first tick.
        Timer1.Enabled = False
        SmoothButton.Enabled = True
    End Sub

    Private Sub freqCombo_SelectedIndexChanged(ByVal sender As Object, ByVal e As System.EventArgs) Handles freqCombo.SelectedIndexChanged
        If setupFlag Then Exit Sub
        ' The combo index is stored directly as solenoidFreqType; nothing is written if it has not
        ' changed.
        If frmGlobal.engineData.stage(myIndex, frmGlobal.engineData.tuneIndex).solenoidFreqType <> freqCombo.SelectedIndex Then

            frmGlobal.engineData.stage(myIndex, frmGlobal.engineData.tuneIndex).solenoidFreqType = freqCombo.SelectedIndex
            com.writeStage(myIndex, frmGlobal.engineData.tuneIndex)
        End If
    End Sub

    Private Sub rampTypeCombo_SelectedIndexChanged(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles rampTypeCombo.SelectedIndexChanged
        If setupFlag Then Exit Sub
        ' A new ramp type replaces the stored ramp start and end with that type's defaults and
        ' rebuilds rampArray before the controls are reloaded and the stage is sent.
        If (frmGlobal.engineData.stage(myIndex, frmGlobal.engineData.tuneIndex).rampType <> rampTypeCombo.SelectedIndex) Then

            frmGlobal.engineData.stage(myIndex, frmGlobal.engineData.tuneIndex).rampType = rampTypeCombo.SelectedIndex
            setDefaults()
            loadData()
            com.writeStage(myIndex, frmGlobal.engineData.tuneIndex)
        End If
    End Sub

    Private Sub firstGearCombo_SelectedIndexChanged(ByVal sender As Object, ByVal e As System.EventArgs) Handles firstGearCombo.SelectedIndexChanged
        If setupFlag Then Exit Sub
        If (frmGlobal.engineData.stage(myIndex, frmGlobal.engineData.tuneIndex).firstGearResetType <> firstGearCombo.SelectedIndex) Then

            ' The selected index is stored as the reset type byte.
            frmGlobal.engineData.stage(myIndex, frmGlobal.engineData.tuneIndex).firstGearResetType = CType(firstGearCombo.SelectedIndex, Byte)
            com.writeStage(myIndex, frmGlobal.engineData.tuneIndex)

        End If
    End Sub

    Private Sub rampTimeComboSelectedIndexChanged(ByVal sender As Object, ByVal e As System.EventArgs)
        If setupFlag Then Exit Sub
        If (frmGlobal.engineData.stage(myIndex, frmGlobal.engineData.tuneIndex).rampTimeType <> rampTimeCombo.SelectedIndex) Then
            frmGlobal.engineData.stage(myIndex, frmGlobal.engineData.tuneIndex).rampTimeType = CType(rampTimeCombo.SelectedIndex, Byte)
            com.writeStage(myIndex, frmGlobal.engineData.tuneIndex)
        End If
    End Sub

    ''' <summary>
    ''' Sets the ramp start and end in ECU units to defaults for the stage's ramp type, rebuilds
    ''' rampArray with computeRamp and clears the undo ring.
    ''' </summary>
    Private Sub setDefaults()
        Dim k, j As Integer

        Debug.Print("setDefaults")


        k = myIndex
        j = frmGlobal.engineData.tuneIndex

        'Note use EcuUnits
        Select Case frmGlobal.engineData.stage(k, j).rampType
            Case RAMP_TYPE_MAP 'Pressure
                'Current pressure values
                frmGlobal.engineData.stage(k, j).rampStart = frmGlobal.pressureToEcuUnits(10, frmGlobal.engineData.mapType, frmGlobal.engineData.mapUnitsType, False)
                frmGlobal.engineData.stage(k, j).rampEnd = frmGlobal.pressureToEcuUnits(20, frmGlobal.engineData.mapType, frmGlobal.engineData.mapUnitsType, False)
            Case RAMP_TYPE_RPM 'RPM
                'Current rpm values
                frmGlobal.engineData.stage(k, j).rampStart = 1000
                frmGlobal.engineData.stage(k, j).rampEnd = 5000
            Case RAMP_TYPE_SPEED 'Speed
                'Current speed values
                frmGlobal.engineData.stage(k, j).rampStart = frmGlobal.speedToEcuUnits(10)
                frmGlobal.engineData.stage(k, j).rampEnd = frmGlobal.speedToEcuUnits(100)
            Case RAMP_TYPE_TIME 'Time
                frmGlobal.engineData.stage(k, j).rampStart = frmGlobal.timeToEcuUnits(0)
                frmGlobal.engineData.stage(k, j).rampEnd = frmGlobal.timeToEcuUnits(10)
                ' Time ramps also reset rampTimeType to frmGlobal.RAMP_TIME_RESET.
                frmGlobal.engineData.stage(k, j).rampTimeType = frmGlobal.RAMP_TIME_RESET
            Case RAMP_TYPE_TPS 'TPS
                'Current tps values
                frmGlobal.engineData.stage(k, j).rampStart = frmGlobal.percentToEcuUnits(50)
                frmGlobal.engineData.stage(k, j).rampEnd = frmGlobal.percentToEcuUnits(100)
            Case Else
                frmGlobal.engineData.stage(k, j).rampStart = 0
                frmGlobal.engineData.stage(k, j).rampEnd = 10
        End Select
        ' computeRamp may move rampEnd to a whole multiple of the spacing above rampStart.
        Call computeRamp()
        undoClear()
    End Sub


    Private Sub firstGearCheck_CheckedChanged(ByVal sender As Object, ByVal e As System.EventArgs) Handles firstGearCheck.CheckedChanged
        If setupFlag Then Exit Sub

        Dim temp As Byte
        If firstGearCheck.Checked Then
            temp = 1
        Else
            temp = 0
        End If
        ' Written only on a real change; frmData is rebuilt when visible so it reflects the
        ' first-gear setting.
        If temp <> frmGlobal.engineData.stage(myIndex, frmGlobal.engineData.tuneIndex).firstGearEnable Then
            frmGlobal.engineData.stage(myIndex, frmGlobal.engineData.tuneIndex).firstGearEnable = temp
            com.writeStage(myIndex, frmGlobal.engineData.tuneIndex)
            If frmData.Visible Then
                frmData.setupForm()
            End If
        End If

    End Sub

    ''' <summary>
    ''' Stores a typed shift or drop RPM when its box loses focus, then reloads and sends the stage
    ''' if it changed.
    ''' </summary>
    Private Sub firstGearTextLostFocus(ByVal sender As System.Object, ByVal e As System.EventArgs)
        Dim k As Integer = CInt((CType(sender, MyTextBox)).Tag)

        If Not setupFlag Then
            ' The Single is rounded to a Short; the 0 to 20000 box limits keep it in range.
            Dim data As Short = CType(firstGearText(k).myValue, Short)

            Dim msgFlag As Boolean = False

            With frmGlobal.engineData.stage(myIndex, frmGlobal.engineData.tuneIndex)
                Select Case k
                    Case 0
                        If .firstGearRpm <> data Then
                            .firstGearRpm = data
                            msgFlag = True
                        End If

                    Case 1
                        If .firstGearRpmDrop <> data Then
                            .firstGearRpmDrop = data
                            msgFlag = True
                        End If
                End Select

                If msgFlag Then
                    loadData()
                    com.writeStage(myIndex, frmGlobal.engineData.tuneIndex)

                End If
            End With
        End If
    End Sub

    Private Sub armCombo_SelectedIndexChanged(ByVal sender As Object, ByVal e As System.EventArgs) Handles armCombo.SelectedIndexChanged
        If Not setupFlag Then
            Dim j As Integer = frmGlobal.engineData.tuneIndex
            Dim k As Integer = myIndex
            ' The combo index is stored as armType; frmData is rebuilt only on a real change and
            ' only when visible.
            Dim data As Byte = CByte(armCombo.SelectedIndex)

            If frmGlobal.engineData.stage(k, j).armType <> data Then
                frmGlobal.engineData.stage(k, j).armType = data
                com.writeStage(myIndex, frmGlobal.engineData.tuneIndex)

                If frmData.Visible Then
                    frmData.setupForm()
                End If
            End If
        End If

    End Sub

    Private Sub undoButton_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles undoButton.Click
        undo()
    End Sub

    ''' <summary>
    ''' Empties the undo ring by clearing every slot flag and resetting the counter, and disables
    ''' the undo button.
    ''' </summary>
    Private Sub undoClear()
        Dim k As Integer

        undoCounter = 0
        For k = 0 To UBound(undoFlag)
            undoFlag(k) = False
        Next k
        undoButton.Enabled = False
    End Sub

    ''' <summary>
    ''' Saves the current percentArray into the ring slot at undoCounter and advances the counter,
    ''' so undo can return to this curve.
    ''' </summary>
    Private Sub undoSave()

        undoButton.Enabled = True
        Dim j As Integer = frmGlobal.engineData.tuneIndex
        Dim k As Integer = myIndex
        Dim i As Integer

        ' Each point i goes to undoArray(i, slot), so percentArray may hold at most 21 entries to
        ' fit undoArray.
        undoFlag(undoCounter) = True
        For i = 0 To UBound(frmGlobal.engineData.stage(k, j).percentArray)
            undoArray(i, undoCounter) = frmGlobal.engineData.stage(k, j).percentArray(i)
        Next i

        undoCounter += 1
        ' After slot 10 the counter wraps to 0, so the twelfth save overwrites the oldest snapshot
        ' and at most 11 steps can be undone.
        If undoCounter > UBound(undoFlag) Then
            undoCounter = 0
        End If


    End Sub

    ''' <summary>
    ''' Steps back one ring slot and restores its snapshot if one is stored, then resyncs
    ''' percentStart and percentEnd with the curve ends, reloads, sends and repaints.
    ''' </summary>
    Private Sub undo()
        Dim k, j As Integer
        Dim i As Integer

        k = myIndex
        j = frmGlobal.engineData.tuneIndex

        ' Stepping back from 0 wraps to slot 10, matching the wrap in undoSave.
        If undoCounter = 0 Then
            undoCounter = UBound(undoFlag)
        Else
            undoCounter -= 1
        End If

        ' An empty slot restores nothing, but the counter still moves back and the stage is still
        ' reloaded and sent.
        If undoFlag(undoCounter) Then
            undoFlag(undoCounter) = False
            For i = 0 To UBound(frmGlobal.engineData.stage(k, j).percentArray)
                frmGlobal.engineData.stage(k, j).percentArray(i) = undoArray(i, undoCounter)
            Next i
        End If
        ' The start and final percents are taken from the curve ends so the boxes match the
        ' restored curve.
        frmGlobal.engineData.stage(k, j).percentStart = frmGlobal.engineData.stage(k, j).percentArray(0)
        frmGlobal.engineData.stage(k, j).percentEnd = frmGlobal.engineData.stage(k, j).percentArray(UBound(frmGlobal.engineData.stage(k, j).percentArray))

        loadData()
        com.writeStage(myIndex, frmGlobal.engineData.tuneIndex)
        Me.Refresh()
    End Sub

    Private Sub closedLoopCheck_CheckedChanged(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles closedLoopCheck.CheckedChanged
        If setupFlag Then Exit Sub

        Dim temp As Byte

        If closedLoopCheck.Checked Then
            temp = 1
        Else
            temp = 0
        End If
        ' Written only on a real change; setupEnables then updates frames and frmData.
        If temp <> frmGlobal.engineData.stage(myIndex, frmGlobal.engineData.tuneIndex).closedLoopEnable Then
            frmGlobal.engineData.stage(myIndex, frmGlobal.engineData.tuneIndex).closedLoopEnable = temp
            com.writeStage(myIndex, frmGlobal.engineData.tuneIndex)
            setupEnables()
        End If
    End Sub

    Private Sub closedLoopText_LostFocus(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles closedLoopText.LostFocus
        If setupFlag Then Exit Sub

        ' The typed setpoint is converted with lambdaToEcuUnits and compared in ECU units, so an
        ' edit that maps to the same stored value is not sent.
        Dim data As Short = frmGlobal.lambdaToEcuUnits(closedLoopText.myValue, False)
        Dim j As Integer = frmGlobal.engineData.tuneIndex
        Dim myStage As Integer = myIndex

        If frmGlobal.engineData.stage(myStage, j).closedLoopSetPoint <> data Then
            frmGlobal.engineData.stage(myStage, j).closedLoopSetPoint = data
            com.writeStage(myIndex, frmGlobal.engineData.tuneIndex)
        End If
    End Sub

    Private Sub digitalOutputText_LostFocus(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles digitalOutputText.LostFocus
        If setupFlag Then Exit Sub

        ' The typed percent is converted to ECU units and sent only if it differs from the stored
        ' value.
        Dim data As Short = frmGlobal.percentToEcuUnits(digitalOutputText.myValue)

        If frmGlobal.engineData.stage(myIndex, frmGlobal.engineData.tuneIndex).digitalOutputPercent <> data Then
            frmGlobal.engineData.stage(myIndex, frmGlobal.engineData.tuneIndex).digitalOutputPercent = data
            com.writeStage(myIndex, frmGlobal.engineData.tuneIndex)
        End If
    End Sub

    Private Sub closedLoopTrackBar_Scroll(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles closedLoopTrackBar.Scroll
        ' The caption shows the trackbar value plus one, so 0 to 9 reads as sensitivity 1 to 10;
        ' it is updated even while setupFlag is set.
        closedLoopInfo.Text = "Closed Loop Sensitivity " & closedLoopTrackBar.Value + 1
        If setupFlag = True Then Exit Sub

        ' The trackbar value is stored as closedLoopGain and sent only on a real change.
        If frmGlobal.engineData.stage(myIndex, frmGlobal.engineData.tuneIndex).closedLoopGain <> closedLoopTrackBar.Value Then
            frmGlobal.engineData.stage(myIndex, frmGlobal.engineData.tuneIndex).closedLoopGain = CByte(closedLoopTrackBar.Value)
            com.writeStage(myIndex, frmGlobal.engineData.tuneIndex)
        End If
    End Sub


    Private Sub HighSideCheckBox_CheckedChanged(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles HighSideCheckBox.CheckedChanged
        If setupFlag Then Exit Sub

        Dim temp As Byte

        If HighSideCheckBox.Checked Then
            temp = 1
        Else
            temp = 0
        End If
        ' Any checked state is stored as 1 and unchecked as 0, and sent only when it differs from
        ' the stored byte.
        If temp <> frmGlobal.engineData.stage(myIndex, frmGlobal.engineData.tuneIndex).highSideDriverFlag Then
            frmGlobal.engineData.stage(myIndex, frmGlobal.engineData.tuneIndex).highSideDriverFlag = temp
            com.writeStage(myIndex, frmGlobal.engineData.tuneIndex)
        End If
    End Sub
End Class
