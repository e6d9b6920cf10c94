' Edits the wheelie control table in engineData.wheelieControl: a curve of percent values plotted
' against a ramp of sensor values, with start and end text boxes, a channel selector and output
' check boxes. loadData copies the table into local arrays, initGraphData turns them into raw
' graph values, and ScalePlot converts those into pixel positions that DrawGraph paints in the
' form's Paint event. Mouse handlers drag single points, write the percent straight back into
' engineData and call writeWheelie on release. setupFlag is shared by every handler and blocks
' writes, layout and painting while controls are being filled. Undo keeps a ring of saved percent
' arrays.
Option Explicit On

Public Class frmWheelieControl

    ''' <summary>
    ''' Holds each curve, grid and cursor value twice, as raw ECU units and as pixels. ScalePlot
    ''' rebuilds every pixel array from the raw arrays, the min/max fields and the window fields, so
    ''' it must run after any of those change and before painting.
    ''' </summary>
    Public Structure Graph2DType

        Public xGridNum As Integer  'total number of points on the grid
        Public xGridRaw() As Single          'value for each point in terms of raw units
        Public xGrid() As Single            'pixel values
        Public yGridNum As Integer  'total number of points on the grid
        Public yGridRaw() As Single          'value for each point in terms of raw units
        Public yGrid() As Single            'pixel values

        Public xCursorRaw() As Single 'value for each cursor line in terms of raw units
        Public yCursorRaw() As Single
        Public xCursor() As Single           'pixel values of cursors
        Public yCursor() As Single

        Public xRaw() As Single             'raw data as read in ECU units
        Public yRaw() As Single
        Public xData() As Single            'data scaled to the screen in pixel units after compression
        Public yData() As Single

        Public xMin As Single                     'range limits in terms of raw units
        Public xMax As Single
        Public yMin As Single
        Public yMax As Single

        Public windowLeft As Integer            'plot area in pixel values
        Public windowTop As Integer
        Public windowHeight As Integer
        Public windowWidth As Integer
    End Structure

    ''' <summary>
    ''' The only graph instance; its arrays are sized in the constructor from the length of
    ''' percentArray.
    ''' </summary>
    Private graphData As Graph2DType

    Private plotLinePen As System.Drawing.Pen = New System.Drawing.Pen(Color.Yellow, 1)
    Private plotBorderPen As System.Drawing.Pen = New System.Drawing.Pen(Color.White, 0.1)
    Private plotGridPen As System.Drawing.Pen = New System.Drawing.Pen(Color.White, 0.1)
    Private plotCursorPen As System.Drawing.Pen = New System.Drawing.Pen(Color.Red, 0.1)
    Private plotFillBrush1 As New System.Drawing.SolidBrush(Color.Yellow)
    Private plotFillBrush2 As New System.Drawing.SolidBrush(Color.Aquamarine)

    ''' <summary>
    ''' Set from UBound(percentArray) by loadData and updateGraphMove.
    ''' </summary>
    Private nMax As Integer                   'number of points used in this data table
    ''' <summary>
    ''' Local copies of percentArray (myData) and rampArray (myXdata) with slots 0 to 50;
    ''' initGraphData reads them into yRaw and xRaw.
    ''' </summary>
    Private myData(50) As Single
    Private myXdata(50) As Single
    Private windowNumber As Integer
    ''' <summary>
    ''' Starts True, so Paint, Resize, moveForm and the change handlers do nothing until Load has
    ''' built the controls.
    ''' </summary>
    Private setupFlag As Boolean = True
    ''' <summary>
    ''' True only while a point is being dragged; movePointIndex is the point being dragged.
    ''' </summary>
    Private movePointFlag As Boolean
    Private movePointIndex As Integer
    ''' <summary>
    ''' Set by MouseMove when no drag is active; hoverPointIndex keeps its last value after the
    ''' pointer leaves a point.
    ''' </summary>
    Private hoverFlag As Boolean
    Private hoverPointIndex As Integer
    ''' <summary>
    ''' Index 0 is start percent, 1 is final percent, 2 is ramp start, 3 is ramp end; each box's Tag
    ''' equals its index and rampTextLostFocus uses it.
    ''' </summary>
    Private rampText(3) As MyTextBox
    ''' <summary>
    ''' Labels 0 to 3 are captions left of the text boxes; labels 4 to 7 are units placed right of
    ''' text box i-4 by moveForm.
    ''' </summary>
    Private rampLabel(7) As Label
    Private rampUnits As String
    Private rampFormat As String
    Private rampName As String
    Private rampMax As Single
    Private rampMin As Single
    ' The undo is limited to 10 saves
    Private undoCounter As Short            'number of times to bump
    ''' <summary>
    ''' First index is the table point, second is the save slot; undoFlag marks which slots hold a
    ''' copy that has not been restored yet.
    ''' </summary>
    Private undoArray(20, 10) As Short
    Private undoFlag(10) As Boolean
    ''' <summary>
    ''' Set on each drag step so MouseUp sends the table once, rather than on every mouse move.
    ''' </summary>
    Private newDataFlag As Boolean             'set true anytime new data has been sent over to the

    ''' <summary>
    ''' Last cursor value and y range seen by updateGraph, so the form repaints only when one of
    ''' them changes.
    ''' </summary>
    Private xCursorOld(1) As Single
    Private yCursorOld(1) As Single
    Private myFrame As MyFrameBox
    Private channelCombo As MyComboBox
    Private myLabel(1) As Label
    Private channelCheck(4) As CheckBox

    Public Sub New()

        ' This call is required by the Windows Form Designer.
        InitializeComponent()

        ' Add any initialization after the InitializeComponent() call.

        errorLabel.Text = ""
        ' windowNumber selects this form's entry in saveWindow for position, state and open flag.
        windowNumber = frmWheelieControlWindowNumber
        Me.Text = "Wheelie Control"

        Me.MaximizeBox = False
        Me.MinimizeBox = False

        Me.DoubleBuffered = True
        Me.FormBorderStyle = Windows.Forms.FormBorderStyle.FixedSingle

        ' Held in a Byte, so the table's upper bound must fit in 0 to 255.
        Dim i As Byte = UBound(frmGlobal.engineData.wheelieControl.percentArray, 1)

        graphData.xData = New Single(i) {}
        graphData.yData = New Single(i) {}

        graphData.xRaw = New Single(i) {}
        graphData.yRaw = New Single(i) {}

        'setup the grid arrays
        graphData.xGrid = New Single(i) {}
        ' initGraphData and ScalePlot write grid entries 0 to 10, so these arrays need i to be at
        ' least 10.
        graphData.xGridRaw = New Single(i) {}

        graphData.yGrid = New Single(i) {}
        graphData.yGridRaw = New Single(i) {}

        ' Two entries each: the lower and upper ends of the vertical cursor line.
        graphData.xCursor = New Single(1) {}
        graphData.xCursorRaw = New Single(1) {}

        graphData.yCursor = New Single(1) {}
        graphData.yCursorRaw = New Single(1) {}

        rampFrame.Text = "Angle based Control  "

        ' Starts with every undo slot empty and the undo button disabled.
        undoClear()

    End Sub

    Private Sub frmStage_Activated(ByVal sender As Object, ByVal e As System.EventArgs) Handles Me.Activated
        ' Records this form as the active window in the shared windowWithFocus value; Deactivate
        ' resets it to 0.
        windowWithFocus = frmWheelieControlWindowNumber
    End Sub

    Private Sub frmStage_Deactivate(ByVal sender As Object, ByVal e As System.EventArgs) Handles Me.Deactivate
        windowWithFocus = 0
    End Sub

    Private Sub frmStage_FormClosing(ByVal sender As Object, ByVal e As System.Windows.Forms.FormClosingEventArgs) Handles Me.FormClosing

        ' Only a user close marks the window as no longer open; the window state is saved whatever
        ' the close reason.
        If e.CloseReason = CloseReason.UserClosing Then
            saveWindow(windowNumber).open = False
        End If

        saveWindow(windowNumber).windowState = WindowState

        ' With overrideDisposeFlag set, the close is cancelled and the form is hidden, so the same
        ' instance can be shown again through setupWindow.
        If overrideDisposeFlag = True Then
            e.Cancel = True
            Me.Visible = False
        End If

    End Sub

    ''' <summary>
    ''' Restores the saved position only in Normal state and gives the client area a fixed 590 by
    ''' 465 size. loadData leaves setupFlag False, so the moveForm call after it does the layout.
    ''' </summary>
    Public Sub setupWindow()

        saveWindow(windowNumber).open = True

        If WindowState = FormWindowState.Normal Then
            Me.Top = saveWindow(windowNumber).top
            Me.Left = saveWindow(windowNumber).left
            Me.ClientSize = New Drawing.Point(590, 465)
        End If

        Me.WindowState = saveWindow(windowNumber).windowState
        Me.Visible = True

        loadData()

        Call moveForm()

    End Sub

    ''' <summary>
    ''' Builds the labels, text boxes, combo and check boxes at run time and attaches their
    ''' handlers. Load calls it once; calling it again would add duplicate controls and duplicate
    ''' handlers.
    ''' </summary>
    Private Sub setupForm()

        Dim i As Integer

        For i = LBound(rampLabel) To UBound(rampLabel)
            rampLabel(i) = New Label
            rampFrame.Controls.Add(rampLabel(i))
            With rampLabel(i)
                .AutoSize = True
            End With
        Next

        For i = LBound(rampText) To UBound(rampText)
            rampText(i) = New MyTextBox
            rampFrame.Controls.Add(rampText(i))
            With rampText(i)
                .Tag = i
                .Width = 60
                .TextAlign = HorizontalAlignment.Center
            End With

            ' All four boxes share one LostFocus handler, which tells them apart by Tag, so a
            ' value is only committed when focus leaves the box.
            AddHandler rampText(i).LostFocus, AddressOf rampTextLostFocus

        Next

        rampLabel(0).Text = "Start Percent"
        rampLabel(1).Text = "Final Percent"

        rampLabel(4).Text = "%"
        rampLabel(5).Text = "%"

        ' The percent boxes get fixed limits of 0 to 100 with one decimal; boxes 2 and 3 get their
        ' format and limits in loadData, after setupLables has set them.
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

        myFrame = New MyFrameBox
        topPanel.Controls.Add(myFrame)

        channelCombo = New MyComboBox
        myFrame.Controls.Add(channelCombo)
        With channelCombo
            .Items.Clear()
            ' Items are added in array order, so SelectedIndex is the same number stored in
            ' engineData.wheelieControl.channel.
            For i = 0 To UBound(wheelieChannelArray)
                .Items.Add(wheelieChannelArray(i))
            Next
            .MyFormatFlag = TextFormatFlags.HorizontalCenter
        End With
        AddHandler channelCombo.SelectedIndexChanged, AddressOf channelComboSelectedIndexChanged


        For i = LBound(myLabel) To UBound(myLabel)
            myLabel(i) = New Label
            myFrame.Controls.Add(myLabel(i))
            With myLabel(i)
                .AutoSize = True
            End With
        Next

        myFrame.Text = "Sensor"

        myLabel(0).Text = "Channel"
        myLabel(1).Text = "The wheelie control percent is a factor that" & vbCrLf & "is applied to the following selected outputs."

        ' Each check box's Tag and index is its bit position in channelEnable.
        For i = LBound(channelCheck) To UBound(channelCheck)
            channelCheck(i) = New CheckBox

            myFrame.Controls.Add(channelCheck(i))
            With channelCheck(i)
                .Tag = i
            End With

            AddHandler channelCheck(i).CheckedChanged, AddressOf channelCheck_CheckedChanged

        Next

        channelCheck(0).Text = "Output #1"
        channelCheck(1).Text = "Output #2"
        channelCheck(2).Text = "AFR Control"
        channelCheck(3).Text = "Output #3"
        channelCheck(4).Text = "Output #4"


    End Sub

    ''' <summary>
    ''' Tab order follows these numbers; the gaps leave room between the enable box, the ramp boxes
    ''' and the buttons.
    ''' </summary>
    Private Sub setupTabStops()

        stageEnable.TabIndex = 1

        rampText(0).TabIndex = 4
        rampText(1).TabIndex = 5
        rampText(2).TabIndex = 6
        rampText(3).TabIndex = 7

        ResetButton.TabIndex = 300
        SmoothButton.TabIndex = 310
        undoButton.TabIndex = 320


    End Sub

    ''' <summary>
    ''' Refreshes every control from engineData. setupFlag stays True while the Checked,
    ''' SelectedIndex and Text assignments below fire their change events, so those handlers return
    ''' without writing anything back.
    ''' </summary>
    Public Sub loadData()

        'create a global flag which will be used to block serial traffic
        'till the form is loaded and displayed
        setupFlag = True

        Dim i As Integer

        ' The copy loop writes myData up to nMax, so percentArray's upper bound must not exceed
        ' 50.
        nMax = UBound(engineData.wheelieControl.percentArray)
        For i = 0 To nMax
            myData(i) = engineData.wheelieControl.percentArray(i)
            myXdata(i) = engineData.wheelieControl.rampArray(i)
        Next i

        ' Any nonzero enable value counts as enabled.
        If engineData.wheelieControl.enable > 0 Then
            stageEnable.Checked = True
        Else
            stageEnable.Checked = False
        End If

        ' Must run before the rampText(2) and rampText(3) blocks, because it sets rampFormat,
        ' rampMax and rampMin.
        setupLables()

        setupChannelCheck()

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

        ' Percents go through ecuUnitsToPercent; the ramp ends go through ecuUnitsTowheelie, which
        ' gives volts.
        rampText(0).myValue = ecuUnitsToPercent(engineData.wheelieControl.percentStart)
        rampText(1).myValue = ecuUnitsToPercent(engineData.wheelieControl.percentEnd)
        rampText(2).myValue = ecuUnitsTowheelie(engineData.wheelieControl.rampStart)
        rampText(3).myValue = ecuUnitsTowheelie(engineData.wheelieControl.rampEnd)

        For i = LBound(rampText) To UBound(rampText)
            rampText(i).Text = Format(rampText(i).myValue, rampText(i).myFormat)
        Next

        channelCombo.SelectedIndex = engineData.wheelieControl.channel

        Dim tempByte As Byte
        For i = 0 To UBound(channelCheck)
            ' 2 ^ i gives bits 1, 2, 4, 8 and 16 for boxes 0 to 4; for example, a channelEnable of
            ' 9 (1 + 8) checks Output #1 and Output #3.
            tempByte = 2 ^ i 'translate the number to binary
            If (tempByte And engineData.wheelieControl.channelEnable) <> 0 Then
                channelCheck(i).Checked = True
            Else
                channelCheck(i).Checked = False
            End If
        Next i

        ' Cleared before initGraphData, because ScalePlot calls moveForm, which does no layout
        ' while setupFlag is True.
        setupFlag = False

        initGraphData()
        setupEnables()
        Me.Refresh() 'MUST HAVE THIS HERE OTHERWISE THE FORM PAINT EVENT BLOCKES THE SERIAL TRAFFIC

    End Sub

    ''' <summary>
    ''' Sets the ramp text, format and limits: one decimal, a range of -3000 to 3000, and unit
    ''' labels 6 and 7 beside the ramp boxes.
    ''' </summary>
    Private Sub setupLables()
        Dim c As Byte = engineData.wheelieControl.channel
        Select Case c
            Case WHEELIE_CHANNEL_A
                rampUnits = "Channel A"
            Case WHEELIE_CHANNEL_B
                rampUnits = "Channel B"
            Case WHEELIE_CHANNEL_C
                rampUnits = "Channel C"
            Case Else
                rampUnits = "Not defined"
        End Select

        rampUnits = "volts"
        rampFormat = "F1"
        rampName = ""
        rampMax = 3000
        rampMin = -3000

        rampLabel(2).Text = "Start volts"
        rampLabel(3).Text = "Final volts"

        Debug.Print("setupLabels " & rampLabel(2).Text)

        rampLabel(6).Text = rampUnits
        rampLabel(7).Text = rampUnits

        Me.Refresh()

    End Sub

    ''' <summary>
    ''' Places each control relative to ones placed before it, using their Right and Bottom, so the
    ''' statement order matters. Yoffset centres each text box on its label's row; for example, a 13
    ''' px label and a 20 px box give -3.5.
    ''' </summary>
    Private Sub moveForm()

        If setupFlag Then Exit Sub

        stageEnable.Location = New System.Drawing.Point(20, 10)
        errorLabel.Location = New System.Drawing.Point(stageEnable.Right + 10, 10)

        rampFrame.Location = New Drawing.Point(stageEnable.Left, stageEnable.Bottom + 10)
        rampFrame.Size = New Drawing.Size(230, 150)

        Dim Yoffset As Single = ((rampLabel(0).Height - rampText(0).Height) / 2)
        For i As Integer = 0 To 3
            ' Rows are spaced by the text box height plus 10 px.
            rampLabel(i).Location = New System.Drawing.Point(10, 20 + i * (rampText(i).Height + 10))
            rampText(i).Location = New Drawing.Point(100, rampLabel(i).Top + Yoffset)
        Next

        For i As Integer = 4 To 7
            rampLabel(i).Location = New Drawing.Point(rampText(i - 4).Right + 10, rampLabel(i - 4).Top)
        Next

        ResetButton.Location = New Drawing.Point(stageEnable.Left, rampFrame.Bottom + 15)
        SmoothButton.Location = New Drawing.Point(ResetButton.Right + 10, ResetButton.Top)

        undoButton.Location = New Drawing.Point(SmoothButton.Right + 10, ResetButton.Top)

        myFrame.Location = New Point(rampFrame.Right + 10, rampFrame.Top)
        myFrame.Size = New Size(300, 150)

        myLabel(0).Location = New Point(10, 17)
        channelCombo.Location = New Point(myLabel(0).Right + 10, 15)

        myLabel(1).Location = New Point(10, myLabel(0).Bottom + 20)

        channelCheck(0).Location = New Point(10, myLabel(1).Bottom + 10)
        channelCheck(1).Location = New Point(10, channelCheck(0).Bottom + 10)

        channelCheck(3).Location = New Point(channelCheck(0).Right + 10, channelCheck(0).Top)
        channelCheck(4).Location = New Point(channelCheck(3).Left, channelCheck(3).Bottom + 10)

        ' AFR Control sits midway between the Output #1 and #2 rows, because setupChannelCheck
        ' shows it only when those two are hidden.
        channelCheck(2).Location = New Point(10, (channelCheck(0).Top + channelCheck(1).Top) / 2)

        setupChannelCheck()

    End Sub

    Private Sub setupChannelCheck()

        ' A closed-loop controller hides Output #1 and #2 and shows AFR Control; any other type
        ' does the reverse. Output #3 and #4 are never hidden here. channelCheck_CheckedChanged
        ' leaves hidden boxes out of the mask.
        If engineData.controllerType = CONTROLLER_TYPE_CLOSED_LOOP Then
            channelCheck(0).Visible = False
            channelCheck(1).Visible = False
            channelCheck(2).Visible = True
        Else
            channelCheck(0).Visible = True
            channelCheck(1).Visible = True
            channelCheck(2).Visible = False
        End If


    End Sub

    Public Sub SaveFormPosition()

        ' Bounds are stored only in Normal state, so a maximised window does not overwrite the
        ' saved normal position.
        If WindowState = FormWindowState.Normal Then
            saveWindow(windowNumber).top = Me.Top
            saveWindow(windowNumber).left = Me.Left
            saveWindow(windowNumber).width = Me.Width
            saveWindow(windowNumber).height = Me.Height
        End If

    End Sub

    Private Sub frmStage_Load(ByVal sender As Object, ByVal e As System.EventArgs) Handles MyBase.Load

        ' setupFlag guards control creation; the data itself is loaded later by setupWindow.
        setupFlag = True
        setupForm()
        setupTabStops()
        setupFlag = False

    End Sub

    ''' <summary>
    ''' A point is hit when the click is within 10 px of it in both x and y. If several points
    ''' match, the last index wins, and undoSave runs once for each match. Nothing can be dragged
    ''' while the feature is disabled.
    ''' </summary>
    Private Sub frmStage_MouseDown(ByVal sender As Object, ByVal e As System.Windows.Forms.MouseEventArgs) Handles Me.MouseDown

        Dim i As Integer

        movePointFlag = False

        If engineData.wheelieControl.enable = 0 Then Exit Sub

        For i = 0 To UBound(graphData.xData)
            If Math.Abs(e.X - graphData.xData(i)) < 10 And _
              Math.Abs(e.Y - graphData.yData(i)) < 10 Then
                movePointFlag = True
                movePointIndex = i
                undoSave()
            End If
        Next
        Me.Refresh()

    End Sub

    Private Sub frmStage_MouseMove(ByVal sender As Object, ByVal e As System.Windows.Forms.MouseEventArgs) Handles Me.MouseMove

        Dim table As Single
        Dim i As Integer

        If engineData.wheelieControl.enable = 0 Then Exit Sub

        If movePointFlag Then

            ' Reverses ScalePlot's y mapping. With windowTop 240 and windowHeight 180, e.Y = 330
            ' is 90 px above the bottom at 420, which is half the height, so table = yMin + (yMax
            ' - yMin) / 2.
            graphData.yData(movePointIndex) = e.Y
            table = (graphData.windowTop + graphData.windowHeight - e.Y) * _
              (graphData.yMax - graphData.yMin) / graphData.windowHeight + _
              graphData.yMin

            ' The dragged value is clamped to 0 to 1000 ECU units.
            If table > 1000 Then table = 1000
            If table < 0 Then table = 0

            engineData.wheelieControl.percentArray(movePointIndex) = table

            newDataFlag = True

            ' Dragging an end point also moves percentStart or percentEnd, so the text boxes and
            ' Reset use the dragged end values.
            If movePointIndex = UBound(engineData.wheelieControl.percentArray) Then
                engineData.wheelieControl.percentEnd = table
            End If

            If movePointIndex = 0 Then
                engineData.wheelieControl.percentStart = table
            End If

            ' Reloads the table and rescales, which replaces the raw e.Y set above with the
            ' clamped value's pixel position.
            updateGraphMove()
        Else
            hoverFlag = False
            For i = 0 To UBound(graphData.xData)
                If Math.Abs(e.X - graphData.xData(i)) < 10 And _
                  Math.Abs(e.Y - graphData.yData(i)) < 10 Then
                    hoverFlag = True
                    hoverPointIndex = i
                End If
            Next
        End If

        ' During a drag, hoverFlag keeps the value it had before the button was pressed.
        updateInfoLabel(hoverFlag)

    End Sub

    Private Sub frmStage_MouseUp(ByVal sender As Object, ByVal e As System.Windows.Forms.MouseEventArgs) Handles Me.MouseUp

        ' Sends the edited table once per drag.
        If newDataFlag Then
            newDataFlag = False
            writeWheelie()
        End If

        movePointFlag = False
        Me.Refresh()

    End Sub


    Private Sub frmStage_Paint(ByVal sender As Object, ByVal e As System.Windows.Forms.PaintEventArgs) Handles Me.Paint

        ' Skipped during setup, when the pixel arrays may not yet match the controls.
        If Not setupFlag Then DrawGraph(e.Graphics)

    End Sub

    Private Sub frmStage_Resize(ByVal sender As Object, ByVal e As System.EventArgs) Handles Me.Resize

        If setupFlag = True Then Exit Sub
        ' Recomputes the panel layout and the pixel positions for the new client size.
        ScalePlot()
        Me.Refresh()

    End Sub

    Private Sub frmStage_ResizeEnd(ByVal sender As Object, ByVal e As System.EventArgs) Handles Me.ResizeEnd

        SaveFormPosition()
        Me.Refresh()
    End Sub

    ''' <summary>
    ''' Does the same table copy as loadData but leaves the controls alone, then rescales and
    ''' repaints. This is the path used while dragging.
    ''' </summary>
    Private Sub updateGraphMove()

        Dim i As Integer

        Me.SuspendLayout()

        nMax = UBound(engineData.wheelieControl.percentArray)
        For i = 0 To nMax
            myData(i) = engineData.wheelieControl.percentArray(i)
            myXdata(i) = engineData.wheelieControl.rampArray(i)
        Next i

        initGraphData()
        Me.Refresh()
        Me.ResumeLayout()

    End Sub

    ''' <summary>
    ''' Called from outside the form. It repaints only when the live sensor value or the y range has
    ''' changed since the last call.
    ''' </summary>
    Public Sub updateGraph()

        Dim redrawFlag As Boolean
        Dim s As String

        s = ""
        If s <> "" Then
            errorLabel.Visible = True
            errorLabel.Text = s
        Else
            errorLabel.Visible = False
            errorLabel.Text = ""
        End If

        redrawFlag = False

        If realTimeData.wheelieVolt.cal <> xCursorOld(0) Or _
           graphData.yMin <> yCursorOld(0) Or _
           graphData.yMax <> yCursorOld(1) Then
            redrawFlag = True
        End If

        xCursorOld(0) = realTimeData.wheelieVolt.cal
        yCursorOld(0) = graphData.yMin
        yCursorOld(1) = graphData.yMax

        If redrawFlag Then Me.Refresh()

    End Sub

    ''' <summary>
    ''' Painting order: clear to black, fill the area under the curve, then curve segments and
    ''' vertical grid lines, border, horizontal grid lines, point markers, the dragged point in red,
    ''' and the live cursor. Each layer covers the ones before it.
    ''' </summary>
    Private Sub DrawGraph(ByVal e As System.Drawing.Graphics)

        Dim i As Integer

        If Single.IsNaN(graphData.xData(0)) Then Exit Sub

        Me.SuspendLayout()

        If Not setupFlag Then


            Dim rSize As Integer

            Dim N As Integer
            Dim myPolygon As System.Drawing.Point()
            Dim myBrush As SolidBrush
            Dim a, b, c As System.Drawing.Point

            rSize = 7
            N = UBound(graphData.xData)

            'grid points
            e.Clear(System.Drawing.Color.Black)

            'add the fill to the graph
            Dim MyPath As New System.Drawing.Drawing2D.GraphicsPath
            ' The path follows the curve, drops from the last point to the bottom grid line
            ' yGrid(0), and runs back to the first point's x. FillPath closes it back up to the
            ' first point.
            For i = 0 To N - 1
                MyPath.AddLine(graphData.xData(i), graphData.yData(i), _
                               graphData.xData(i + 1), graphData.yData(i + 1))

            Next
            'add the closing lines
            MyPath.AddLine(graphData.xData(N), graphData.yData(N), graphData.xData(N), graphData.yGrid(0))
            MyPath.AddLine(graphData.xData(N), graphData.yGrid(0), graphData.xData(0), graphData.yGrid(0))
            e.FillPath(plotFillBrush2, MyPath)
            MyPath.Dispose()

            For i = 0 To N - 1

                e.DrawLine(plotLinePen, graphData.xData(i), graphData.yData(i), _
                   graphData.xData(i + 1), graphData.yData(i + 1))

                ' The last point gets no vertical line; it sits at xMax, on the border's right
                ' edge drawn next.
                e.DrawLine(plotGridPen, graphData.xData(i), graphData.windowTop, graphData.xData(i), graphData.windowTop + graphData.windowHeight)
            Next

            e.DrawRectangle(plotBorderPen, graphData.windowLeft, graphData.windowTop, graphData.windowWidth, graphData.windowHeight)

            ' yGridNum of 10 gives 11 horizontal lines, evenly spaced from yMin up to yMax.
            For i = 0 To graphData.yGridNum
                e.DrawLine(plotGridPen, graphData.xData(0), graphData.yGrid(i), _
                    graphData.xData(UBound(graphData.xData)), graphData.yGrid(i))
            Next

            For i = 0 To N
                ' Each marker is a 14 px circle centred on its point (rSize 7).
                e.FillEllipse(plotFillBrush1, graphData.xData(i) - rSize, graphData.yData(i) - rSize, 2 * rSize, 2 * rSize)
                e.DrawEllipse(Pens.Black, graphData.xData(i) - rSize, graphData.yData(i) - rSize, 2 * rSize, 2 * rSize)
            Next

            If movePointFlag Then
                e.FillEllipse(Brushes.Red, graphData.xData(movePointIndex) - rSize, graphData.yData(movePointIndex) - rSize, 2 * rSize, 2 * rSize)
                updateInfoLabel(True)
            Else
                updateInfoLabel(False)
            End If

            'draw the cursor for the wheelie control to show the result
            graphData.xCursorRaw(0) = realTimeData.wheelieVolt.raw 'save this in case the scale needs to be changed
            graphData.yCursorRaw(0) = graphData.yMin
            graphData.yCursorRaw(1) = graphData.yMax
            graphData.xCursorRaw(1) = realTimeData.wheelieVolt.raw

            For i = 0 To 1
                ' Same mapping as ScalePlot; a sensor value outside xMin to xMax falls outside the
                ' plot window.
                graphData.xCursor(i) = graphData.windowLeft + (graphData.xCursorRaw(i) - graphData.xMin) _
                  * (graphData.windowWidth) / (graphData.xMax - graphData.xMin)
                graphData.yCursor(i) = (graphData.windowTop + graphData.windowHeight) - _
                  graphData.windowHeight * (graphData.yCursorRaw(i) - graphData.yMin) / (graphData.yMax - graphData.yMin)
            Next

            myBrush = New SolidBrush(Color.Red)
            '   1
            '2     3
            a = New System.Drawing.Point(graphData.xCursor(1), graphData.yCursor(1))
            b = New System.Drawing.Point(graphData.xCursor(1) - 4, graphData.yCursor(1) - 8)
            c = New System.Drawing.Point(graphData.xCursor(1) + 4, graphData.yCursor(1) - 8)

            myPolygon = New Drawing.Point() {a, b, c}

            ' The cursor and marker are drawn only when the feature is enabled.
            If engineData.wheelieControl.enable > 0 Then
                e.FillPolygon(myBrush, myPolygon)
                e.DrawLine(plotCursorPen, graphData.xCursor(0), graphData.yCursor(0), graphData.xCursor(1), graphData.yCursor(1))
            End If
            myBrush.Dispose()
        End If

        Me.ResumeLayout()

    End Sub

    ''' <summary>
    ''' Uses the dragged point if there is one, otherwise the last hovered point. It shows that
    ''' point's ramp value in volts and its percent, and centres the label 15 px above the point.
    ''' </summary>
    Private Sub updateInfoLabel(ByVal flag As Boolean)
        Dim i As Integer

        If movePointFlag Then
            i = movePointIndex
        Else
            i = hoverPointIndex
        End If

        infoLabel3.Visible = flag

        Dim s = rampName & " " & ecuUnitsToVolts(engineData.wheelieControl.rampArray(i)).ToString(rampFormat) & vbCrLf
        s = s & " Percent " & ecuUnitsToPercent(engineData.wheelieControl.percentArray(i)).ToString("F1")

        infoLabel3.Text = s
        infoLabel3.Location = New Point(graphData.xData(i) - (infoLabel3.Width / 2), graphData.yData(i) - 15 - infoLabel3.Height)

    End Sub

    ''' <summary>
    ''' Loads raw values from the local copies. The x range is the first and last ramp value, so
    ''' points run left to right only when rampArray ascends. The y range is fixed at 0 to 100
    ''' percent in ECU units, split into 10 grid steps of 10 percent each.
    ''' </summary>
    Private Sub initGraphData()

        Dim i As Integer

        for i = 0 to ubound(graphData.xRaw)
            graphData.xRaw(i) = myXdata(i)
            graphData.yRaw(i) = myData(i)
        next

        With graphData
            .xMin = .xRaw(0)
            .xMax = .xRaw(UBound(.xRaw))

            .yMin = percentToEcuUnits(0)
            .yMax = percentToEcuUnits(100)
            .yGridNum = 10

            For i = 0 To .yGridNum
                .yGridRaw(i) = .yMin + (.yMax - .yMin) / .yGridNum * i
            Next
        End With

        ' Converts the raw values just set into pixels.
        Call ScalePlot()

    End Sub

    ''' <summary>
    ''' Lays out four panels around the plot. The top panel is 230 px tall and full width. The left
    ''' (50 px) and right (30 px) panels are 200 px tall. The bottom panel fills the rest, with a
    ''' minimum of 50 px. At 590 by 465 this gives windowLeft 60, windowTop 240, windowWidth 490 and
    ''' windowHeight 180, and the bottom panel's 35 px is raised to 50.
    ''' </summary>
    Private Sub ScalePlot()

        topPanel.Location = New Point(0, 0)
        topPanel.Size = New Point(Me.ClientSize.Width, 230)

        Dim a As Single = 200
        leftPanel.Location = New Point(0, topPanel.Bottom)
        leftPanel.Size = New Point(50, a)

        rightPanel.Location = New Point(Me.ClientSize.Width - 30, topPanel.Bottom)
        rightPanel.Size = New Point(30, a)

        a = Me.ClientSize.Height - leftPanel.Bottom
        If a < 50 Then a = 50

        bottomPanel.Location = New Point(0, leftPanel.Bottom)
        bottomPanel.Size = New Point(Me.ClientSize.Width, a)

        bottomLabel1.Text = rampName & " " & rampUnits

        Dim x As Single

        ' Centres the axis caption between the left and right panels.
        x = leftPanel.Right + ((rightPanel.Left - leftPanel.Right) / 2) - (bottomLabel1.Width / 2)
        bottomLabel1.Location = New Point(x, 10)

        x = ecuUnitsToVolts(engineData.wheelieControl.rampStart)
        bottomLabel2.Text = x.ToString(rampFormat)

        x = ecuUnitsToVolts(engineData.wheelieControl.rampEnd)
        bottomLabel3.Text = x.ToString(rampFormat)

        bottomLabel2.Location = New Point(leftPanel.Right, 10)
        bottomLabel3.Location = New Point(rightPanel.Left - bottomLabel3.Width, 10)

        leftLabel1.Text = "100.0"
        leftLabel2.Text = "0.0"

        leftLabel1.Location = New Point(leftPanel.Right - leftLabel1.Width, 5)
        leftLabel2.Location = New Point(leftPanel.Right - leftLabel2.Width, leftPanel.Height - leftLabel2.Height - 5)

        ' Relays the controls on every rescale; moveForm itself returns while setupFlag is True.
        moveForm()

        graphData.windowTop = topPanel.Bottom + 10
        graphData.windowLeft = leftPanel.Right + 10
        graphData.windowHeight = leftPanel.Height - 20
        graphData.windowWidth = rightPanel.Left - leftPanel.Right - 20

        ' Widening an empty range by one unit keeps the divisions below from dividing by zero.
        If graphData.xMax = graphData.xMin Then graphData.xMax = graphData.xMax + 1
        If graphData.yMax = graphData.yMin Then graphData.yMax = graphData.yMax + 1

        Dim i As Integer
        For i = 0 To UBound(graphData.xRaw)
            ' xMin maps to windowLeft and xMax to windowLeft + windowWidth; y is inverted so yMin
            ' is at the bottom. With a width of 490, a value halfway between xMin and xMax lands
            ' at 60 + 245 = 305.
            graphData.xData(i) = graphData.windowLeft + (graphData.xRaw(i) - graphData.xMin) _
              * (graphData.windowWidth) / (graphData.xMax - graphData.xMin)
            graphData.yData(i) = (graphData.windowTop + graphData.windowHeight) - _
              graphData.windowHeight * (graphData.yRaw(i) - graphData.yMin) / (graphData.yMax - graphData.yMin)
        Next

        For i = 0 To graphData.yGridNum
            graphData.yGrid(i) = (graphData.windowTop + graphData.windowHeight) - _
              graphData.windowHeight * (graphData.yGridRaw(i) - graphData.yMin) / (graphData.yMax - graphData.yMin)
        Next

    End Sub

    ''' <summary>
    ''' Draws "Percent (%)" rotated -90 degrees so it reads upward. Setting tempY to the panel's
    ''' mid-height plus half the text width centres the text vertically. The rotation and
    ''' translation are undone in reverse order.
    ''' </summary>
    Private Sub leftPanel_Paint(ByVal sender As Object, ByVal e As System.Windows.Forms.PaintEventArgs) Handles leftPanel.Paint

        Dim myString As String

        Dim mySizef As SizeF
        Dim tempX As Single
        Dim tempY As Single

        myString = "Percent (%)"

        mySizef = e.Graphics.MeasureString(myString, Font)

        With leftPanel
            tempX = .Right - mySizef.Height - 20
            If tempX < 0 Then tempX = 0
            tempY = (leftPanel.Height / 2) + (mySizef.Width / 2)
        End With

        e.Graphics.TranslateTransform(tempX, tempY)
        e.Graphics.RotateTransform(-90)
        e.Graphics.DrawString(myString, Font, Brushes.Black, 0, 0)
        e.Graphics.RotateTransform(90)
        e.Graphics.TranslateTransform(-tempX, -tempY)

    End Sub

    Private Sub stageEnable_CheckedChanged(ByVal sender As Object, ByVal e As System.EventArgs) Handles stageEnable.CheckedChanged

        Dim flag As Byte

        ' Ignored while loadData is setting the check box.
        If setupFlag Then Exit Sub

        If stageEnable.Checked = True Then
            flag = 1
        Else
            flag = 0
        End If

        ' Writes only on a real change, then enables or disables the editing controls to match.
        If flag <> engineData.wheelieControl.enable Then
            engineData.wheelieControl.enable = flag
            Call writeWheelie()
            setupEnables()
        End If

    End Sub

    ''' <summary>
    ''' Enables the ramp frame, Smooth, Reset and the sensor frame only when the feature is enabled,
    ''' and refreshes frmData when it is visible.
    ''' </summary>
    Public Sub setupEnables()

        Dim enableFlag As Boolean

        If engineData.wheelieControl.enable = 0 Then
            enableFlag = False
        Else
            enableFlag = True
        End If

        rampFrame.Enabled = enableFlag
        SmoothButton.Enabled = enableFlag
        ResetButton.Enabled = enableFlag
        myFrame.Enabled = enableFlag

        If frmData.Visible Then
            frmData.setupForm()
            frmData.updateDigital()
        End If


    End Sub

    ''' <summary>
    ''' Fills rampArray with equal integer steps from rampStart. The step is (rampEnd - rampStart) /
    ''' n rounded by CInt, with a minimum of 1, and rampEnd is then moved to the last element. For
    ''' example, 100 to 1100 with n = 20 gives a step of 50 and keeps 1100, but 100 to 110 gives
    ''' 0.5, which CInt rounds to 0; the step becomes 1 and rampEnd becomes 120. An end below the
    ''' start also gives a step of 1.
    ''' </summary>
    Private Sub computeRamp()

        Dim i As Short
        Dim n As Integer
        Dim y As Single

        n = UBound(engineData.wheelieControl.rampArray)
        y = (engineData.wheelieControl.rampEnd - engineData.wheelieControl.rampStart) / n
        i = CInt(y)
        If i < 1 Then i = 1
        For n = 0 To UBound(engineData.wheelieControl.rampArray)
            y = (i * n)
            engineData.wheelieControl.rampArray(n) = CShort(engineData.wheelieControl.rampStart + y)
        Next

        engineData.wheelieControl.rampEnd = engineData.wheelieControl.rampArray(UBound(engineData.wheelieControl.rampArray))

    End Sub

    ''' <summary>
    ''' Saves for undo, then replaces the table with a straight line from percentStart to
    ''' percentEnd. For example, n = 20, start 0 and end 1000 gives steps of 50. It then reloads the
    ''' controls and writes the table.
    ''' </summary>
    Private Sub ResetButton_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles ResetButton.Click
        Dim n As Integer
        Dim i As Integer
        Dim x As Single

        n = UBound(engineData.wheelieControl.percentArray)
        undoSave()
        For i = 0 To n
            x = (engineData.wheelieControl.percentEnd - engineData.wheelieControl.percentStart) / n * i
            engineData.wheelieControl.percentArray(i) = engineData.wheelieControl.percentStart + x
        Next
        Call loadData()
        Call writeWheelie()
    End Sub

    Private Sub rampTextLostFocus(ByVal sender As Object, ByVal e As EventArgs)

        Dim i As Integer
        Dim flag As Boolean
        Dim ecuValue As Short
        Dim y As Single


        i = CInt(CType(sender, myTextBox).Tag)
        y = CType(sender, myTextBox).myValue

        ' Nothing is committed while loadData is filling the boxes.
        If setupFlag = False Then

            flag = False

            Select Case i
                Case 0  '"percent low"
                    ' The percent boxes also set the first or last table point, so the curve's
                    ' ends follow the typed values.
                    ecuValue = percentToEcuUnits(y)
                    If engineData.wheelieControl.percentStart <> ecuValue Then
                        engineData.wheelieControl.percentStart = ecuValue
                        engineData.wheelieControl.percentArray(0) = ecuValue
                        flag = True
                    End If
                Case 1  '"percent high"
                    ecuValue = percentToEcuUnits(y)
                    If engineData.wheelieControl.percentEnd <> ecuValue Then
                        engineData.wheelieControl.percentEnd = ecuValue
                        engineData.wheelieControl.percentArray(UBound(engineData.wheelieControl.percentArray)) = ecuValue
                        flag = True
                    End If
                Case 2  '"wheelie low"
                    ' The ramp boxes rebuild the whole ramp with computeRamp, which can move
                    ' rampEnd. loadData then shows the adjusted value.
                    ecuValue = wheelieToEcuUnits(y)
                    If engineData.wheelieControl.rampStart <> ecuValue Then
                        engineData.wheelieControl.rampStart = ecuValue
                        computeRamp()
                        flag = True
                    End If
                Case 3  '"wheelie high"
                    ecuValue = wheelieToEcuUnits(y)
                    If engineData.wheelieControl.rampEnd <> ecuValue Then
                        engineData.wheelieControl.rampEnd = ecuValue
                        computeRamp()
                        flag = True
                    End If
            End Select

            ' Reloads and writes only when a value actually changed.
            If flag Then
                Call loadData()
                Call writeWheelie()
            End If

        End If


    End Sub

    ''' <summary>
    ''' Saves for undo, then applies a 1-3-1 weighted average to each interior point, reading from a
    ''' copy so every point uses its neighbours' original values. The two end points are unchanged,
    ''' so percentStart and percentEnd still match them. For example, 0, 100, 0 becomes 0, 60, 0.
    ''' </summary>
    Private Sub SmoothButton_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles SmoothButton.Click

        Dim i As Integer
        Dim n As Integer
        Dim tempArray() As Short

        n = UBound(engineData.wheelieControl.percentArray)
        ReDim tempArray(n)

        'save a copy of the current array
        undoSave()

        'fill the temp array
        For i = 0 To n
            tempArray(i) = engineData.wheelieControl.percentArray(i)
        Next

        For i = 1 To n - 1
            engineData.wheelieControl.percentArray(i) = (tempArray(i - 1) + 3 * tempArray(i) + tempArray(i + 1)) / 5
        Next

        Call loadData()
        ' The button stays disabled until Timer1 fires; loadData's setupEnables enabled it again.
        SmoothButton.Enabled = False
        Call writeWheelie()


        'disable this for 1 second so the user cannot make changes to quickly
        Timer1.Interval = 1000
        Timer1.Enabled = True
    End Sub


    ''' <summary>
    ''' Fires once and turns itself off, giving Smooth back after the interval.
    ''' </summary>
    Private Sub Timer1_Tick(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles Timer1.Tick
        Timer1.Enabled = False
        SmoothButton.Enabled = True
    End Sub

    ''' <summary>
    ''' Sets the ramp ends from pressures of 10 and 20 through pressureToEcuUnits, rebuilds the ramp
    ''' and empties the undo ring.
    ''' </summary>
    Private Sub setDefaultsDELME()

        engineData.wheelieControl.rampStart = pressureToEcuUnits(10, engineData.mapType, engineData.mapUnitsType, False)
        engineData.wheelieControl.rampEnd = pressureToEcuUnits(20, engineData.mapType, engineData.mapUnitsType, False)

        computeRamp()
        undoClear()

    End Sub

    Private Sub undoButton_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles undoButton.Click
        undo()
    End Sub

    ''' <summary>
    ''' Marks every slot empty and disables the undo button; the saved data in undoArray is left in
    ''' place.
    ''' </summary>
    Private Sub undoClear()

        Dim i As Integer

        undoCounter = 0
        For i = LBound(undoFlag) To UBound(undoFlag)
            undoFlag(i) = False
        Next
        undoButton.Enabled = False

    End Sub

    ''' <summary>
    ''' Copies the table into slot undoCounter, marks the slot, and advances the counter with
    ''' wrap-around, so once the ring is full the oldest copy is overwritten. The copy runs to
    ''' UBound(percentArray), which must not exceed undoArray's first bound of 20.
    ''' </summary>
    Private Sub undoSave()

        Dim i As Integer

        undoButton.Enabled = True

        undoFlag(undoCounter) = True
        For i = 0 To UBound(engineData.wheelieControl.percentArray)
            undoArray(i, undoCounter) = engineData.wheelieControl.percentArray(i)
        Next

        undoCounter += 1
        If undoCounter > UBound(undoFlag) Then undoCounter = 0
    End Sub

    ''' <summary>
    ''' Steps back one slot, wrapping from 0 to the last slot, and restores it only if it is marked,
    ''' clearing the mark so each copy is restored once. After two saves the counter is 2, so undo
    ''' restores slot 1 and then slot 0; a third undo wraps to an empty slot and restores nothing.
    ''' The end values are resynced and the table is reloaded and written in every case.
    ''' </summary>
    Private Sub undo()
        Dim i As Integer

        If undoCounter = 0 Then
            undoCounter = UBound(undoFlag)
        Else
            undoCounter -= 1
        End If

        If undoFlag(undoCounter) Then
            undoFlag(undoCounter) = False
            For i = 0 To UBound(engineData.wheelieControl.percentArray)
                engineData.wheelieControl.percentArray(i) = undoArray(i, undoCounter)
            Next
        End If
        engineData.wheelieControl.percentStart = engineData.wheelieControl.percentArray(0)
        engineData.wheelieControl.percentEnd = engineData.wheelieControl.percentArray(UBound(engineData.wheelieControl.percentArray))

        Call loadData()
        Call writeWheelie()
        Me.Refresh()
    End Sub

    Private Sub channelComboSelectedIndexChanged(ByVal sender As Object, ByVal e As System.EventArgs)

        ' The combo index is stored directly as the channel number, and written only when it
        ' changes.
        If setupFlag Then Exit Sub

        Dim i As Integer
        i = channelCombo.SelectedIndex

        If engineData.wheelieControl.channel = i Then Exit Sub
        engineData.wheelieControl.channel = i
        Call writeWheelie()

    End Sub

    Private Sub channelCheck_CheckedChanged(ByVal sender As Object, ByVal e As System.EventArgs)

        Dim i As Integer
        Dim tempByte As Byte
        Dim myByte As Byte

        i = CInt(CType(sender, CheckBox).Tag)

        myByte = 0
        tempByte = 0

        ' Returns while loadData is setting the boxes, before anything is changed.
        If setupFlag Then Exit Sub

        ' Rebuilds the whole mask from the visible checked boxes rather than flipping one bit.
        ' With a closed-loop controller, AFR Control (4) and Output #4 (16) checked give 20.
        For i = 0 To UBound(channelCheck)
            If channelCheck(i).Checked = True And channelCheck(i).Visible = True Then
                tempByte = 2 ^ i 'translate the number to binary
                myByte = myByte + tempByte
            End If
        Next i

        If myByte <> engineData.wheelieControl.channelEnable Then
            engineData.wheelieControl.channelEnable = myByte
            Call writeWheelie()
        End If

    End Sub

    ''' <summary>
    ''' Converts a typed ramp value to ECU units through voltsToEcuUnits.
    ''' </summary>
    Private Function wheelieToEcuUnits(ByVal x As Single) As Short

        Dim y As Short

        y = voltsToEcuUnits(x)

        Return y

    End Function

    ''' <summary>
    ''' Converts ECU units to the volts shown in the ramp boxes through ecuUnitsToVolts.
    ''' </summary>
    Private Function ecuUnitsTowheelie(ByVal x As Short) As Single

        Dim y As Single

        y = x
        y = ecuUnitsToVolts(x)

        Return y

    End Function

End Class
