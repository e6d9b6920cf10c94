' Edits a water/meth injection curve, percent against MAP pressure, as a draggable 11-point plot
' with text boxes for the start and final values, plus Reset, Smooth and Undo buttons. Data lives
' in frmGlobal.engineData.waterMethControl: loadData copies it into myData/myXdata, initGraphData
' moves it into graphData's raw arrays, ScalePlot maps raw values to pixels and DrawGraph paints
' them. Every edit changes engineData first, then calls loadData to rebuild the display and
' writeWaterMeth to send the result. setupFlag stays set while controls are built or refilled, so
' paint, layout and change handlers do nothing with half-loaded state. Load must run setupForm
' before loadData touches rampText and rampLabel.
Imports System.Math
Imports System.Drawing
Imports System.Drawing.SystemIcons

Public Class frmWaterMethControl

    ''' <summary>
    ''' Raw coordinates are the stored ECU units. Window coordinates are form pixels. ScalePlot
    ''' turns the first into the second, and MouseMove inverts the y mapping when a point is
    ''' dragged.
    ''' </summary>
    Structure Graph2DType
        Dim xGridNum As Integer          'number of x grid lines
        Dim xGridRaw() As Single         'locations of x grid lines in raw coordinates
        Dim xGrid() As Single            'locations of x grid lines in window coordinates
        Dim yGridNum As Integer          'number of y grid lines
        Dim yGridRaw() As Single         'locations of y grid lines in raw coordinates
        Dim yGrid() As Single            'locations of y grid lines in window coordinates
        Dim xCursorRaw() As Single       'location of cursor in raw coordinates (xMin, yMin, xMax, yMax)
        Dim yCursorRaw() As Single
        Dim xCursor() As Single          'location of cursor in window coordinates
        Dim yCursor() As Single
        Dim xRaw() As Single             'x data points in raw coordinates
        Dim yRaw() As Single             'y data points in raw coordinates
        Dim xData() As Single            'x data points in window coordinates
        Dim yData() As Single            'y data ponits in window coordinates
        Dim xMin As Single               'minimum value in raw x coordinates
        Dim xMax As Single               'maximum value in raw x coordinates
        Dim yMin As Single               'minimum value in raw y coordinates
        Dim yMax As Single               'maximum value in raw y coordinates
        Dim windowLeft As Integer        'screen x coordinate of window left edge
        Dim windowTop As Integer         'screen y coordinate of window top edge
        Dim windowHeight As Integer      'window height in screen coordinates
        Dim windowWidth As Integer       'window width in screen coordinates
    End Structure
    ''' <summary>
    ''' The one plot state shared by ScalePlot, DrawGraph, the mouse handlers and updateInfoLabel.
    ''' </summary>
    Dim graphData As Graph2DType
    '
    Dim plotLinePen As New Pen(Color.Yellow, 1)
    Dim plotBorderPen As New Pen(Color.White, 0.1)
    Dim plotGridPen As New Pen(Color.White, 0.1)
    Dim plotCursorPen As New Pen(Color.Red, 0.1)
    '
    Dim plotFillBrush1 As New SolidBrush(Color.Yellow)
    Dim plotFillBrush2 As New SolidBrush(Color.Aquamarine)
    '
    Dim nMax As Integer
    ''' <summary>
    ''' loadData fills these from percentArray and rampArray up to nMax, and initGraphData copies
    ''' them into yRaw and xRaw.
    ''' </summary>
    Dim myData(50), myXdata(50) As Single
    '
    Dim windowNumber As Integer
    '
    Dim setupFlag As Boolean = True
    '
    Dim movePointFlag As Boolean
    Dim movePointIndex As Integer
    ''' <summary>
    ''' hoverPointIndex keeps the last point the pointer came near, even after it moves away, so
    ''' updateInfoLabel still has an index when nothing is hovered.
    ''' </summary>
    Dim hoverFlag As Boolean
    Dim hoverPointIndex As Integer
    ''' <summary>
    ''' Index 0 and 1 hold the start and final percent, 2 and 3 the start and final pressure. Each
    ''' box's Tag holds its index for rampTextLostFocus.
    ''' </summary>
    Dim rampText(3) As MyTextBox
    ''' <summary>
    ''' Labels 0 to 3 are row captions. Labels 4 to 7 show the units to the right of text boxes 0 to
    ''' 3.
    ''' </summary>
    Dim rampLabel(7) As Label
    Dim rampUnits As String
    Dim rampFormat As String
    Dim rampName As String
    Dim rampMax As Single
    Dim rampMin As Single
    '
    ' undo stuff
    Dim undoCounter As Int16
    ''' <summary>
    ''' Ring of 11 snapshots. The first index is the curve point and the second is the slot.
    ''' undoFlag marks which slots hold data, and undoCounter is the next slot to write.
    ''' </summary>
    Dim undoArray(20, 10) As Int16
    Dim undoFlag(10) As Boolean
    '
    Dim newDataFlag As Boolean
    '
    Dim xCursorOld(1), yCursorOld(1) As Single

    Public Sub New()

        MyBase.New()

        InitializeComponent()
        errorLabel.Text = ""
        windowNumber = frmWaterMethControlWindowNumber
        '
        Me.Text = "Water Meth Control"
        MaximizeBox = False
        MinimizeBox = False
        Me.DoubleBuffered = True
        FormBorderStyle = System.Windows.Forms.FormBorderStyle.FixedSingle
        '
        '-----------------------------------------------------
        ' allocate memory for structures
        '-----------------------------------------------------
        Dim n As Byte
        n = UBound(frmGlobal.engineData.waterMethControl.percentArray)
        n = 10 ' force to 10 so that rampArray is hidden
        ' The plot arrays get 11 entries (0 to 10). initGraphData and ScalePlot loop over
        ' UBound(xRaw), so the plot has that many points.
        ReDim graphData.xData(n), graphData.yData(n), graphData.xRaw(n), graphData.yRaw(n)
        ReDim graphData.xGrid(n), graphData.xGridRaw(n), graphData.yGrid(n), graphData.yGridRaw(n)
        ' Two entries each: index 0 is the bottom end and index 1 the top end of the vertical MAP
        ' cursor line.
        ReDim graphData.xCursor(1), graphData.xCursorRaw(1)
        ReDim graphData.yCursor(1), graphData.yCursorRaw(1)
        '
        '-----------------------------------------------------'
        '                       global init
        '-----------------------------------------------------'
        rampFrame.Text = "MAP based Control  "
        ' Starts with an empty undo ring and the Undo button disabled.
        undoClear()
    End Sub

    Private Sub frmStage_Activated(ByVal sender As Object, ByVal e As System.EventArgs) Handles Me.Activated
        frmGlobal.windowWithFocus = frmWaterMethControlWindowNumber
    End Sub

    Private Sub frmStage_Deactivate(ByVal sender As Object, ByVal e As System.EventArgs) Handles Me.Deactivate
        frmGlobal.windowWithFocus = 0
    End Sub

    Private Sub frmStage_FormClosing(ByVal sender As Object, ByVal e As System.Windows.Forms.FormClosingEventArgs) Handles Me.FormClosing

        ' Only a close by the user clears the saved open flag. Other close reasons leave it as it
        ' was.
        If e.CloseReason = CloseReason.UserClosing Then frmGlobal.saveWindow(windowNumber).open = False
        '
        frmGlobal.saveWindow(windowNumber).windowState = Me.WindowState
        '
        If overrideDisposeFlag Then
            e.Cancel = True
            Me.Visible = False
        End If

    End Sub

    ''' <summary>
    ''' Shows the form at its saved place and state. Setting Visible before loadData matters: the
    ''' first show raises Load, which creates the ramp controls that loadData fills.
    ''' </summary>
    Public Sub setupWindow()

        frmGlobal.saveWindow(windowNumber).open = True
        '
        If Me.WindowState = FormWindowState.Normal Then
            Me.Top = frmGlobal.saveWindow(windowNumber).top
            Me.Left = frmGlobal.saveWindow(windowNumber).left
            ' A fixed 590x465 client area. ScalePlot's layout numbers below assume this size.
            Me.ClientSize = New Point(590, 465)
        End If
        '
        Me.WindowState = frmGlobal.saveWindow(windowNumber).windowState
        '
        Me.Visible = True
        '
        loadData()
        '
        moveForm()
    End Sub

    ''' <summary>
    ''' Creates the eight labels and four text boxes in code inside rampFrame. Only boxes 0 and 1
    ''' get their format and range here, because the pressure boxes depend on map units and are set
    ''' in loadData.
    ''' </summary>
    Private Sub setupForm()

        Dim i As Integer
        '
        For i = 0 To UBound(rampLabel)
            rampLabel(i) = New Label
            rampFrame.Controls.Add(rampLabel(i))
            rampLabel(i).AutoSize = True
        Next
        '
        For i = 0 To UBound(rampText)
            rampText(i) = New MyTextBox
            rampFrame.Controls.Add(rampText(i))
            With rampText(i)
                .Tag = i
                .Width = 60
                .TextAlign = HorizontalAlignment.Center
            End With
            AddHandler rampText(i).LostFocus, AddressOf rampTextLostFocus
        Next
        rampLabel(0).Text = "Start Percent"
        rampLabel(1).Text = "Final Percent"
        rampLabel(4).Text = "%"
        rampLabel(5).Text = "%"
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
    End Sub
    ''' <summary>
    ''' Gives the dynamic text boxes a keyboard order after stageEnable and before the buttons.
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
    ''' The single path that re-syncs the whole form from engineData. Every edit handler calls it
    ''' after changing data.
    ''' </summary>
    Public Sub loadData()

        ' Keeps stageEnable_CheckedChanged from writing back the enable value that is only being
        ' loaded.
        setupFlag = True
        nMax = UBound(frmGlobal.engineData.waterMethControl.percentArray)
        '
        Dim i As Integer
        For i = 0 To nMax
            myData(i) = frmGlobal.engineData.waterMethControl.percentArray(i)
            myXdata(i) = frmGlobal.engineData.waterMethControl.rampArray(i)
        Next
        '
        If frmGlobal.engineData.waterMethControl.enable > 0 Then
            Me.stageEnable.Checked = True
        Else
            Me.stageEnable.Checked = False
        End If
        '
        Call setupLables()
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
        ' The boxes show converted values: ECU units become percent or pressure in the current
        ' units. An entered value is redisplayed after its round trip through ECU units.
        rampText(0).myValue = ecuUnitsToPercent(engineData.waterMethControl.percentStart)
        rampText(1).myValue = ecuUnitsToPercent(engineData.waterMethControl.percentEnd)
        rampText(2).myValue = ecuUnitsToRamp(engineData.waterMethControl.rampStart)
        rampText(3).myValue = ecuUnitsToRamp(engineData.waterMethControl.rampEnd)
        For i = 0 To UBound(rampText)
            rampText(i).Text = Format(rampText(i).myValue, rampText(i).myFormat)
        Next
        '
        setupFlag = False
        ' Runs after setupFlag is cleared, because ScalePlot calls moveForm, which returns early
        ' while the flag is True.
        Call initGraphData()
        setupEnables()
        Me.Refresh()

    End Sub
    ''' <summary>
    ''' Chooses the units and number format from engineData.mapUnitsType. With any other units type,
    ''' the previous rampUnits and rampFormat stay as they are.
    ''' </summary>
    Private Sub setupLables()

        Select Case engineData.mapUnitsType
            Case PRESSURE_UNITS_KPA
                rampUnits = "kPa"
                rampFormat = "F1"
            Case PRESSURE_UNITS_PSI
                rampUnits = "psi"
                rampFormat = "F2"
            Case Else
        End Select
        rampName = "Pressure "
        ' Input range for the two pressure text boxes, in display units.
        rampMax = 3000
        rampMin = -3000
        '
        rampLabel(2).Text = "Start Pressure"
        rampLabel(3).Text = "Final Pressure"
        '
        rampLabel(6).Text = rampUnits
        rampLabel(7).Text = rampUnits
        '
        Me.Refresh()
    End Sub

    ''' <summary>
    ''' Places the controls in pixels. Rows 0 to 3 are spaced one text-box height plus 10 px apart,
    ''' and each unit label sits just right of its box on the same row.
    ''' </summary>
    Private Sub moveForm()

        If setupFlag Then Exit Sub
        stageEnable.Location = New Point(20, 10)
        errorLabel.Location = New Point(stageEnable.Right + 10, 10)
        ' move rampFrame
        rampFrame.Location = New Point(stageEnable.Left, stageEnable.Bottom + 10)
        rampFrame.Size = New Point(200, 150)
        Dim labelYoffset As Single
        Dim i As Integer
        ' Shifts each text box by half the height difference so it sits centred on its label. If
        ' the label is shorter than the box, the offset is negative and the box moves up.
        labelYoffset = (rampLabel(0).Height - rampText(0).Height) / 2
        For i = 0 To 3
            rampLabel(i).Location = New Point(10, 20 + i * (rampText(i).Height + 10))
            rampText(i).Location = New Point(100, rampLabel(i).Top + labelYoffset)
        Next
        For i = 4 To 7
            rampLabel(i).Location = New Point(rampText(i - 4).Right + 10, rampLabel(i - 4).Top)
        Next

        ResetButton.Location = New Point(stageEnable.Left, rampFrame.Bottom + 15)
        SmoothButton.Location = New Point(ResetButton.Right + 10, ResetButton.Top)
        undoButton.Location = New Point(SmoothButton.Right + 10, ResetButton.Top)

    End Sub
    ''' <summary>
    ''' Saves bounds only in Normal state, so maximized or minimized bounds never replace the
    ''' restore position.
    ''' </summary>
    Public Sub SaveFormPosition()


        If Me.WindowState = FormWindowState.Normal Then
            frmGlobal.saveWindow(windowNumber).top = Me.Top
            frmGlobal.saveWindow(windowNumber).left = Me.Left
            frmGlobal.saveWindow(windowNumber).width = Me.Width
            frmGlobal.saveWindow(windowNumber).height = Me.Height
        End If

    End Sub


    ''' <summary>
    ''' Builds the dynamic controls under setupFlag so that no handler reacts to them before data is
    ''' loaded.
    ''' </summary>
    Private Sub frmStage_Load(ByVal sender As Object, ByVal e As System.EventArgs) Handles MyBase.Load
        setupFlag = True
        setupForm()
        setupTabStops()
        setupFlag = False
    End Sub

    Private Sub frmStage_MouseDown(ByVal sender As Object, ByVal e As System.Windows.Forms.MouseEventArgs) Handles Me.MouseDown

        '
        'see if we should start moving a point
        movePointFlag = False
        ' With the feature disabled, the curve cannot be edited.
        If engineData.waterMethControl.enable = False Then Exit Sub
        '
        Dim i As Integer
        For i = 0 To UBound(graphData.xData)
            ' A hit is a 20x20 px square around the point. At the 490 px plot width, evenly spaced
            ' ramp values put points 49 px apart, so one point matches. When several match, the
            ' last wins and undoSave runs once for each.
            If Abs(e.X - graphData.xData(i)) < 10 And Abs(e.Y - graphData.yData(i)) < 10 Then
                movePointFlag = True
                movePointIndex = i
                Call undoSave()
            End If
        Next
        Me.Refresh()

    End Sub

    Private Sub frmStage_MouseMove(ByVal sender As Object, ByVal e As System.Windows.Forms.MouseEventArgs) Handles Me.MouseMove

        Dim tempQ As Single

        If engineData.waterMethControl.enable = False Then Exit Sub
        '
        ' check for moving point
        If movePointFlag Then
            'Yes - move point and update engineData array
            graphData.yData(movePointIndex) = e.Y
            ' Inverts ScalePlot's y mapping. With windowTop 240, windowHeight 180, yMin 0 and yMax
            ' 1000, a mouse Y of 330 gives (420 - 330) * 1000 / 180 = 500 raw units.
            tempQ = (graphData.windowTop + graphData.windowHeight - e.Y) * (graphData.yMax - graphData.yMin) / graphData.windowHeight + graphData.yMin
            If tempQ > 1000 Then tempQ = 1000
            If tempQ < 0 Then tempQ = 0
            engineData.waterMethControl.percentArray(movePointIndex) = tempQ
            newDataFlag = True
            ' Dragging an end point also updates percentStart or percentEnd, so the text boxes
            ' keep matching the first and last points.
            If movePointIndex = UBound(frmGlobal.engineData.waterMethControl.percentArray) Then
                frmGlobal.engineData.waterMethControl.percentEnd = tempQ
            End If
            If movePointIndex = 0 Then
                frmGlobal.engineData.waterMethControl.percentStart = tempQ
            End If
            ' Rebuilds and repaints from engineData on each move. Sending to the ECU waits for
            ' MouseUp.
            loadData()
        Else
            '
            ' check hover proximity       
            hoverFlag = False
            Dim i As Integer
            For i = 0 To UBound(graphData.xData)
                If Abs(e.X - graphData.xData(i)) < 10 And Abs(e.Y - graphData.yData(i)) < 10 Then
                    hoverFlag = True
                    hoverPointIndex = i
                End If
            Next
        End If
        Call updateInfoLabel(hoverFlag)

    End Sub

    ''' <summary>
    ''' Sends the dragged curve once, at release, if it changed.
    ''' </summary>
    Private Sub frmStage_MouseUp(ByVal sender As Object, ByVal e As System.Windows.Forms.MouseEventArgs) Handles Me.MouseUp

        If newDataFlag = True Then
            newDataFlag = False
            writeWaterMeth()
        End If
        movePointFlag = False
        Me.Refresh()
    End Sub

    Private Sub frmStage_Paint(ByVal sender As Object, ByVal e As System.Windows.Forms.PaintEventArgs) Handles Me.Paint

        If setupFlag Then Exit Sub
        DrawGraph(e.Graphics)

    End Sub

    ''' <summary>
    ''' Resize only moves pixels. The raw data is left unchanged.
    ''' </summary>
    Private Sub frmStage_Resize(ByVal sender As Object, ByVal e As System.EventArgs) Handles Me.Resize

        If setupFlag Then Exit Sub
        ScalePlot()
        Me.Refresh()

    End Sub


    Private Sub frmStage_ResizeEnd(ByVal sender As Object, ByVal e As System.EventArgs) Handles Me.ResizeEnd

        SaveFormPosition()
        Me.Refresh()

    End Sub
    ''' <summary>
    ''' Shows an error when MAP is not enabled. It repaints only when the cursor value map.cal * 100
    ''' or the y limits differ from the last call, so calls with unchanged data cause no redraw.
    ''' </summary>
    Public Sub updateGraph()

        Dim errorMessage As String = ""
        '
        If engineData.mapEnable = 0 Then errorMessage = "MAP must be defined for Water/Meth to work!"
        '
        If errorMessage <> "" Then
            Me.errorLabel.Visible = True
            Me.errorLabel.Text = errorMessage
        Else
            Me.errorLabel.Visible = False
            Me.errorLabel.Text = ""
        End If
        '
        ' test for new cursor positions
        Dim xCursor As Single
        xCursor = realTimeData.map.cal * 100
        Dim needToRefreshFlag As Boolean = False
        '
        If xCursor <> xCursorOld(0) Or graphData.yMin <> yCursorOld(0) Or graphData.yMax <> yCursorOld(1) Then
            needToRefreshFlag = True
        End If
        '
        xCursorOld(0) = xCursor
        yCursorOld(0) = graphData.yMin
        yCursorOld(1) = graphData.yMax
        '
        If needToRefreshFlag Then Me.Refresh()
        '
    End Sub


    ''' <summary>
    ''' Paints the filled curve area, the curve, the gridlines, the point markers and the live MAP
    ''' cursor. It uses the pixel arrays that ScalePlot has already computed.
    ''' </summary>
    Private Sub DrawGraph(ByVal e As Graphics)

        If Single.IsNaN(graphData.xData(0)) Then Exit Sub
        Me.SuspendLayout()
        '
        ' draw background
        If setupFlag = False Then
            Const maxRadius As Integer = 7
            Dim n As Integer = UBound(graphData.xData)
            e.Clear(Color.Black)
            '
            'clip to window
            Dim myPath As New System.Drawing.Drawing2D.GraphicsPath()
            Dim i As Integer
            ' The fill outline runs along the curve, then down to yGrid(0), the bottom gridline at
            ' yMin, across to the first point's x, and closes there.
            For i = 0 To n - 1
                myPath.AddLine(graphData.xData(i), graphData.yData(i), graphData.xData(i + 1), graphData.yData(i + 1))
            Next
            myPath.AddLine(graphData.xData(n), graphData.yData(n), graphData.xData(n), graphData.yGrid(0))
            myPath.AddLine(graphData.xData(n), graphData.yGrid(0), graphData.xData(0), graphData.yGrid(0))
            e.FillPath(plotFillBrush2, myPath)
            myPath.Dispose()
            '
            ' draw ramp graph data
            For i = 0 To n - 1
                e.DrawLine(plotLinePen, graphData.xData(i), graphData.yData(i), graphData.xData(i + 1), graphData.yData(i + 1))
                ' Vertical gridlines go through each point except the last, which lies on the
                ' right border drawn next.
                e.DrawLine(plotGridPen, graphData.xData(i), graphData.windowTop, graphData.xData(i), (graphData.windowTop + graphData.windowHeight))
            Next
            ' box graph
            e.DrawRectangle(plotBorderPen, graphData.windowLeft, graphData.windowTop, graphData.windowWidth, graphData.windowHeight)
            '
            ' draw yGridlines
            For i = 0 To graphData.yGridNum
                e.DrawLine(plotGridPen, graphData.xData(0), graphData.yGrid(i), graphData.xData(UBound(graphData.xData)), graphData.yGrid(i))
            Next
            '
            ' draw ramp graph points
            For i = 0 To n
                e.FillEllipse(plotFillBrush1, graphData.xData(i) - maxRadius, graphData.yData(i) - maxRadius, 2 * maxRadius, 2 * maxRadius)
                e.DrawEllipse(Pens.Black, graphData.xData(i) - maxRadius, graphData.yData(i) - maxRadius, 2 * maxRadius, 2 * maxRadius)
            Next
            '
            'draw moving ramp graph point and update infoLabel
            If movePointFlag Then
                e.FillEllipse(Brushes.Red, graphData.xData(movePointIndex) - maxRadius, graphData.yData(movePointIndex) - maxRadius, 2 * maxRadius, 2 * maxRadius)
                updateInfoLabel(True)
            Else
                updateInfoLabel(False)
            End If
            '
            graphData.xCursorRaw(0) = realTimeData.map.raw
            graphData.yCursorRaw(0) = graphData.yMin
            graphData.yCursorRaw(1) = graphData.yMax
            graphData.xCursorRaw(1) = realTimeData.map.raw

            For i = 0 To 1
                graphData.xCursor(i) = graphData.windowLeft + (graphData.xCursorRaw(i) - graphData.xMin) * graphData.windowWidth / (graphData.xMax - graphData.xMin)
                graphData.yCursor(i) = graphData.windowTop + graphData.windowHeight - graphData.windowHeight * (graphData.yCursorRaw(i) - graphData.yMin) / (graphData.yMax - graphData.yMin)
            Next
            '
            ' draw flag
            Dim myBrush As New SolidBrush(Color.Red)
            Dim myPoint1, myPoint2, myPoint3 As Point
            ' The triangle has its tip at the top end of the cursor and its base 8 px above it, 8
            ' px wide.
            myPoint1 = New Point(graphData.xCursor(1), graphData.yCursor(1))
            myPoint2 = New Point(graphData.xCursor(1) - 4, graphData.yCursor(1) - 8)
            myPoint3 = New Point(graphData.xCursor(1) + 4, graphData.yCursor(1) - 8)
            Dim myPointArray() As Point = {myPoint1, myPoint2, myPoint3}

            If frmGlobal.engineData.waterMethControl.enable > 0 Then
                e.FillPolygon(myBrush, myPointArray)
                e.DrawLine(plotCursorPen, graphData.xCursor(0), graphData.yCursor(0), graphData.xCursor(1), graphData.yCursor(1))

            End If
            myBrush.Dispose()

        End If
        '
        Me.ResumeLayout()

    End Sub

    ''' <summary>
    ''' Shows pressure and percent for the dragged point, or else for the last hovered one, centred
    ''' 15 px above it. A point at (245, 330) with an 80x26 label puts the label at (205, 289).
    ''' </summary>
    Private Sub updateInfoLabel(ByVal flag As Boolean)

        Dim i As Integer
        If movePointFlag Then
            i = movePointIndex
        Else
            i = hoverPointIndex
        End If

        infoLabel3.Visible = flag

        With frmGlobal.engineData.waterMethControl
            Dim tempString As String = rampName & " " & ecuUnitsToRamp(.rampArray(i)).ToString(rampFormat) & vbCrLf
            tempString = tempString & " Percent " & ecuUnitsToPercent(.percentArray(i)).ToString("F1")
            infoLabel3.Text = tempString
            infoLabel3.Location = New Point(graphData.xData(i) - infoLabel3.Width / 2, graphData.yData(i) - 15 - infoLabel3.Height)
        End With
    End Sub

    ''' <summary>
    ''' The x limits come from the first and last ramp values, so those points touch the left and
    ''' right edges. The y limits span 0 to 100 percent converted to ECU units.
    ''' </summary>
    Private Sub initGraphData()

        '
        'copy arrays
        Dim i As Integer
        For i = 0 To UBound(graphData.xRaw)
            graphData.xRaw(i) = myXdata(i)
            graphData.yRaw(i) = myData(i)
        Next
        '
        ' setup graph limits
        graphData.xMin = graphData.xRaw(0)
        graphData.xMax = graphData.xRaw(UBound(graphData.xRaw))
        graphData.yMin = percentToEcuUnits(0)
        graphData.yMax = percentToEcuUnits(100)
        '
        ' setup graph scaling
        graphData.yGridNum = 10
        For i = 0 To graphData.yGridNum
            ' Gridline i sits at yMin + (yMax - yMin) * i / 10, one line every 10 percent.
            graphData.yGridRaw(i) = graphData.yMin + (graphData.yMax - graphData.yMin) / graphData.yGridNum * i
        Next
        '
        ' scale plot
        ScalePlot()

    End Sub

    ''' <summary>
    ''' Lays out the frame panels and computes the plot box from them. With a 590x465 client area:
    ''' windowTop = 230 + 10 = 240, windowLeft = 50 + 10 = 60, windowHeight = 200 - 20 = 180, and
    ''' windowWidth = 560 - 50 - 20 = 490.
    ''' </summary>
    Private Sub ScalePlot()

        topPanel.Location = New Point(0, 0)
        topPanel.Size = New Point(Me.ClientSize.Width, 230)
        Dim h As Single
        h = 200
        leftPanel.Location = New Point(0, topPanel.Bottom)
        leftPanel.Size = New Point(50, h)
        rightPanel.Location = New Point(Me.ClientSize.Width - 30, topPanel.Bottom)
        rightPanel.Size = New Point(30, h)
        h = Me.ClientSize.Height - leftPanel.Bottom
        ' The bottom panel keeps at least 50 px even when the client area is shorter.
        If h < 50 Then h = 50
        bottomPanel.Location = New Point(0, leftPanel.Bottom)
        bottomPanel.Size = New Point(Me.ClientSize.Width, h)
        bottomLabel1.Text = rampName & " (" & rampUnits & ")"
        Dim tempQ As Single
        ' Centres the axis title between the left and right panels.
        tempQ = leftPanel.Right + (rightPanel.Left - leftPanel.Right) / 2 - bottomLabel1.Width / 2
        bottomLabel1.Location = New Point(tempQ, 10)
        '
        tempQ = ecuUnitsToRamp(engineData.waterMethControl.rampStart)
        bottomLabel2.Text = tempQ.ToString(rampFormat)
        tempQ = ecuUnitsToRamp(engineData.waterMethControl.rampEnd)
        bottomLabel3.Text = tempQ.ToString(rampFormat)
        bottomLabel2.Location = New Point(leftPanel.Right, 10)
        bottomLabel3.Location = New Point(rightPanel.Left - bottomLabel3.Width, 10)
        ' Fixed texts that match the 0 to 100 percent y limits set in initGraphData.
        leftLabel1.Text = "100.0"
        leftLabel2.Text = "0.0"
        leftLabel1.Location = New Point(leftPanel.Right - leftLabel1.Width, 5)
        leftLabel2.Location = New Point(leftPanel.Right - leftLabel2.Width, leftPanel.Height - leftLabel2.Height - 5)

        moveForm()

        graphData.windowTop = topPanel.Bottom + 10
        graphData.windowLeft = leftPanel.Right + 10
        graphData.windowHeight = leftPanel.Height - 20
        graphData.windowWidth = rightPanel.Left - leftPanel.Right - 20
        ' Keeps the divisors below non-zero, for example when rampStart equals rampEnd.
        If graphData.xMax = graphData.xMin Then graphData.xMax = graphData.xMax + 1
        If graphData.yMax = graphData.yMin Then graphData.yMax = graphData.yMax + 1
        Dim i As Integer
        For i = 0 To UBound(graphData.xRaw)
            graphData.xData(i) = graphData.windowLeft + (graphData.xRaw(i) - graphData.xMin) * graphData.windowWidth / (graphData.xMax - graphData.xMin)
            ' Larger raw values give smaller pixel Y, so higher percent is drawn higher on the
            ' screen.
            graphData.yData(i) = graphData.windowTop + graphData.windowHeight - graphData.windowHeight * (graphData.yRaw(i) - graphData.yMin) / (graphData.yMax - graphData.yMin)
        Next
        For i = 0 To graphData.yGridNum
            graphData.yGrid(i) = graphData.windowTop + graphData.windowHeight - graphData.windowHeight * (graphData.yGridRaw(i) - graphData.yMin) / (graphData.yMax - graphData.yMin)
        Next

    End Sub

    ''' <summary>
    ''' Draws the y-axis title turned to read bottom to top. The origin moves to the text's bottom
    ''' end before the -90 degree rotation, and the two transforms are undone in reverse order
    ''' afterwards.
    ''' </summary>
    Private Sub leftPanel_Paint(ByVal sender As Object, ByVal e As System.Windows.Forms.PaintEventArgs) Handles leftPanel.Paint

        Dim s As String = "Percent (%)"
        Dim stringSize As SizeF = e.Graphics.MeasureString(s, Me.Font)
        '
        Dim xTranslate As Single
        xTranslate = leftPanel.Right - stringSize.Height - 20
        If xTranslate < 0 Then xTranslate = 0
        Dim yTranslate As Single
        ' Half the text length below the panel centre, so a 60 px string in a 200 px panel runs
        ' from y 70 to 130.
        yTranslate = leftPanel.Height / 2 + stringSize.Width / 2
        e.Graphics.TranslateTransform(xTranslate, yTranslate)
        e.Graphics.RotateTransform(-90)
        e.Graphics.DrawString(s, Me.Font, Brushes.Black, 0, 0)
        e.Graphics.RotateTransform(90)
        e.Graphics.TranslateTransform(-xTranslate, -yTranslate)

    End Sub


    ''' <summary>
    ''' Turns the checkbox into 0 or 1 and writes only when it differs from engineData, so reloading
    ''' the same state sends nothing.
    ''' </summary>
    Private Sub stageEnable_CheckedChanged(ByVal sender As Object, ByVal e As System.EventArgs) Handles stageEnable.CheckedChanged

        If setupFlag Then Exit Sub
        '
        Dim tempbyte As Byte
        If stageEnable.Checked Then
            tempbyte = 1
        Else
            tempbyte = 0
        End If

        If tempbyte <> frmGlobal.engineData.waterMethControl.enable Then
            frmGlobal.engineData.waterMethControl.enable = tempbyte
            writeWaterMeth()
            setupEnables()
        End If
    End Sub
    ''' <summary>
    ''' Curve editing and Reset and Smooth follow the enable flag. The Undo button is left as it is.
    ''' </summary>
    Public Sub setupEnables()

        Dim flag As Boolean
        If engineData.waterMethControl.enable = False Then
            flag = False
        Else
            flag = True
        End If
        rampFrame.Enabled = flag
        SmoothButton.Enabled = flag
        ResetButton.Enabled = flag
        If frmData.Visible Then
            frmData.setupForm()
            frmData.updateDigital()
        End If
    End Sub
    ''' <summary>
    ''' Rebuilds rampArray as evenly spaced whole ECU steps from rampStart, then sets rampEnd to the
    ''' last entry. For example, start 100, end 205 and n = 10 give 10.5, which CShort rounds to 10,
    ''' so the array runs from 100 to 200 and rampEnd becomes 200.
    ''' </summary>
    Private Sub computeRamp()

        Dim n As Integer = UBound(frmGlobal.engineData.waterMethControl.rampArray)
        '
        Dim offset As Single = (frmGlobal.engineData.waterMethControl.rampEnd - frmGlobal.engineData.waterMethControl.rampStart) / n
        Dim deltaRamp As Int16 = CShort(offset)
        ' When rampEnd is not above rampStart, the step becomes 1 and rampEnd ends up at rampStart
        ' + n.
        If deltaRamp < 1 Then deltaRamp = 1
        Dim i As Integer
        For i = 0 To n
            offset = deltaRamp * i
            frmGlobal.engineData.waterMethControl.rampArray(i) = CShort(engineData.waterMethControl.rampStart + offset)
        Next
        frmGlobal.engineData.waterMethControl.rampEnd = frmGlobal.engineData.waterMethControl.rampArray(UBound(frmGlobal.engineData.waterMethControl.rampArray))

    End Sub

    ''' <summary>
    ''' Replaces the curve with a straight line from percentStart to percentEnd. With start 0, end
    ''' 1000 and n = 10, point 3 becomes 300. The old curve is snapshotted first so Undo can bring
    ''' it back.
    ''' </summary>
    Private Sub ResetButton_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles ResetButton.Click
        '
        ' initialize array to straight line
        Dim n As Integer
        n = UBound(engineData.waterMethControl.percentArray)
        undoSave()
        Dim i As Integer
        For i = 0 To n
            Dim offset As Single = (engineData.waterMethControl.percentEnd - engineData.waterMethControl.percentStart) / n * i
            engineData.waterMethControl.percentArray(i) = engineData.waterMethControl.percentStart + offset
        Next
        '
        loadData()
        writeWaterMeth()
    End Sub
    ''' <summary>
    ''' Applies one text box when it loses focus, chosen by its Tag. Percent edits also move the
    ''' first or last curve point. Pressure edits rebuild the whole rampArray. Nothing is written
    ''' when the ECU value is unchanged.
    ''' </summary>
    Private Sub rampTextLostFocus(ByVal sender As Object, ByVal e As System.EventArgs)
        '
        Dim code As Integer = CInt(CType(sender, MyTextBox).Tag)
        Dim newData As Single = CType(sender, MyTextBox).myValue
        '
        If Not (setupFlag) Then
            Dim dataFlag As Boolean = False
            '
            Dim ecuValue As Int16
            Select Case code
                Case 0
                    ecuValue = percentToEcuUnits(newData)
                    If frmGlobal.engineData.waterMethControl.percentStart <> ecuValue Then
                        frmGlobal.engineData.waterMethControl.percentStart = ecuValue
                        frmGlobal.engineData.waterMethControl.percentArray(0) = ecuValue
                        dataFlag = True
                    End If
                Case 1
                    ecuValue = percentToEcuUnits(newData)
                    If frmGlobal.engineData.waterMethControl.percentEnd <> ecuValue Then
                        frmGlobal.engineData.waterMethControl.percentEnd = ecuValue
                        frmGlobal.engineData.waterMethControl.percentArray(UBound(frmGlobal.engineData.waterMethControl.percentArray)) = ecuValue
                        dataFlag = True
                    End If
                Case 2
                    ecuValue = rampToEcuUnits(newData)
                    If frmGlobal.engineData.waterMethControl.rampStart <> ecuValue Then
                        frmGlobal.engineData.waterMethControl.rampStart = ecuValue
                        computeRamp()
                        dataFlag = True
                    End If
                Case 3
                    ecuValue = rampToEcuUnits(newData)
                    If frmGlobal.engineData.waterMethControl.rampEnd <> ecuValue Then
                        frmGlobal.engineData.waterMethControl.rampEnd = ecuValue
                        computeRamp()
                        dataFlag = True
                    End If
            End Select
            If dataFlag Then
                ' Reloading shows the value as rounded through ECU units, then the change is sent.
                loadData()
                writeWaterMeth()
            End If
        End If
    End Sub
    ''' <summary>
    ''' Converts between display pressure and ECU units using the current MAP type and units. The
    ''' two helpers are used as a pair for the pressure boxes, labels and info text.
    ''' </summary>
    Private Function rampToEcuUnits(ByVal data As Single) As Int16

        Return pressureToEcuUnits(data, frmGlobal.engineData.mapType, frmGlobal.engineData.mapUnitsType, False)

    End Function
    Private Function ecuUnitsToRamp(ByVal data As Int16) As Single

        Return ecuUnitsToPressure(data, frmGlobal.engineData.mapType, frmGlobal.engineData.mapUnitsType, False)

    End Function
    ''' <summary>
    ''' Replaces each inner point with (left + 3 * self + right) / 5, read from an unchanged copy so
    ''' updated neighbours do not feed into later points. For example, 100, 200, 600 gives 1300 / 5
    ''' = 260 for the middle point. The end points stay as they are, so percentStart and percentEnd
    ''' still match.
    ''' </summary>
    Private Sub SmoothButton_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles SmoothButton.Click
        '
        Dim i, n As Integer
        n = UBound(engineData.waterMethControl.percentArray)
        Dim tempArray(n) As Int16
        undoSave()
        For i = 0 To n
            tempArray(i) = engineData.waterMethControl.percentArray(i)
        Next
        For i = 1 To n - 1
            engineData.waterMethControl.percentArray(i) = (tempArray(i - 1) + 3 * tempArray(i) + tempArray(i + 1)) / 5
        Next
        loadData()
        ' The button stays disabled until Timer1 fires one second later, so repeated clicks cannot
        ' send smoothing passes back to back. loadData's setupEnables enabled it again.
        SmoothButton.Enabled = False
        writeWaterMeth()
        '
        ' setup timer
        Timer1.Interval = 1000
        Timer1.Enabled = True
        '
    End Sub
    ''' <summary>
    ''' One-shot: stops itself and enables Smooth again.
    ''' </summary>
    Private Sub Timer1_Tick(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles Timer1.Tick

        Timer1.Enabled = False
        SmoothButton.Enabled = True

    End Sub

    ''' <summary>
    ''' Sets a 10 to 20 pressure ramp in the current units, rebuilds rampArray and empties the undo
    ''' ring.
    ''' </summary>
    Private Sub setDefaults()

        engineData.waterMethControl.rampStart = pressureToEcuUnits(10, frmGlobal.engineData.mapType, frmGlobal.engineData.mapUnitsType, False)
        engineData.waterMethControl.rampEnd = pressureToEcuUnits(20, frmGlobal.engineData.mapType, frmGlobal.engineData.mapUnitsType, False)
        computeRamp()
        undoClear()

    End Sub
    ' Undo Routines
    Private Sub undoButton_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles undoButton.Click
        Call undo()
    End Sub
    Private Sub undoClear()

        undoCounter = 0
        Dim i As Integer
        For i = 0 To UBound(undoFlag)
            undoFlag(i) = False
        Next
        undoButton.Enabled = False

    End Sub
    ''' <summary>
    ''' Stores the current curve in slot undoCounter, marks the slot, and advances the counter.
    ''' After slot 10 it wraps to 0, overwriting the oldest snapshot.
    ''' </summary>
    Private Sub undoSave()

        undoButton.Enabled = True
        undoFlag(undoCounter) = True
        Dim i As Integer
        For i = 0 To UBound(frmGlobal.engineData.waterMethControl.percentArray)
            undoArray(i, undoCounter) = frmGlobal.engineData.waterMethControl.percentArray(i)
        Next
        undoCounter += 1
        If undoCounter > UBound(undoFlag) Then undoCounter = 0

    End Sub
    ''' <summary>
    ''' Steps back one slot, wrapping 0 to 10, and restores it if it holds data. Clearing the slot's
    ''' flag lets the next Undo go further back. After three saves the counter is 3, and Undo
    ''' restores slot 2.
    ''' </summary>
    Private Sub undo()

        If undoCounter = 0 Then
            undoCounter = UBound(undoFlag)
        Else
            undoCounter -= 1
        End If
        If undoFlag(undoCounter) Then
            undoFlag(undoCounter) = False
            Dim i As Integer
            For i = 0 To UBound(frmGlobal.engineData.waterMethControl.percentArray)
                frmGlobal.engineData.waterMethControl.percentArray(i) = undoArray(i, undoCounter)
            Next
        End If
        ' percentStart and percentEnd are taken from the restored array's ends so the text boxes
        ' match it. This runs and the curve is sent even when the slot was empty.
        frmGlobal.engineData.waterMethControl.percentStart = frmGlobal.engineData.waterMethControl.percentArray(0)
        frmGlobal.engineData.waterMethControl.percentEnd = frmGlobal.engineData.waterMethControl.percentArray(UBound(frmGlobal.engineData.waterMethControl.percentArray))
        loadData()
        writeWaterMeth()
        Me.Refresh()

    End Sub

End Class
