' Shows recorded time series as a zoomable, pannable line chart, with two measurement cursors and
' a side table of each channel's values at those cursors. SetupWindow copies the shared
' dataAcqData into myAxis through loadData; computeAxis then calls scaleData for each enabled line
' to turn values into screen coordinates for the main plot and for a compressed full-range strip
' below it, and Paint draws them with DrawGraph and DrawCursor. Mouse, key and menu handlers only
' change the visible index window, the cursor indexes or the line enable flags, then call
' computeAxis and Refresh, so the screen arrays are rebuilt before each repaint. setupFlag blocks
' layout and painting until Load ends, and okToDrawAxisFlag blocks plotting until a checkbox
' changes.
Option Explicit On

Imports System.IO

Public Class frmPlot

    ''' <summary>
    ''' Command codes passed to zoom to choose which zoom routine runs.
    ''' </summary>
    Private Const ZOOM_PREVIOUS = 3
    Private Const ZOOM_RESET = 2
    Private Const ZOOM_IN = 1
    Private Const ZOOM_OUT = 0

    ''' <summary>
    ''' Header cells for the table's columns: parameter, cursor A, cursor B, unit. Their widths set
    ''' the column positions that moveForm copies to every row below.
    ''' </summary>
    Dim headerLabel(3) As Label
    Dim footerFrame As MyFrameBox
    Dim footerLabel(2) As Label
    Dim infoLabel As Label
    Dim timeLable(3) As Label
    ''' <summary>
    ''' One checkbox, unit label and two cursor value labels per channel. The array index is also
    ''' the index into myAxis.lines and dataAcqData.y, and each checkbox's Tag holds it so the
    ''' shared CheckedChanged handler can find its line.
    ''' </summary>
    Dim myCheck(LINE_INDEX_NAME_LAST) As CheckBox
    Dim unitLabel(LINE_INDEX_NAME_LAST) As Label
    Dim c1Label(LINE_INDEX_NAME_LAST) As Label
    Dim c2Label(LINE_INDEX_NAME_LAST) As Label
    ''' <summary>
    ''' Slot in saveWindow that holds this form's open flag, placement and window state, taken from
    ''' frmPlotWindowNumber in the constructor.
    ''' </summary>
    Dim windowNumber As Integer
    ''' <summary>
    ''' True until frm_Load finishes; moveForm, frm_Resize and Paint do nothing while it is set, so
    ''' nothing is laid out or drawn before the form has loaded.
    ''' </summary>
    Dim setupFlag As Boolean = True
    ''' <summary>
    ''' Holds all plot state: copied samples, the visible index window, screen coordinates for the
    ''' main plot and the strip, the cursors, the grid and the line settings.
    ''' </summary>
    Dim myAxis As axisType
    ''' <summary>
    ''' Set when a left press lands within 10 pixels of a cursor, so MouseMove drags that cursor;
    ''' panFlag is set by any other left press and makes MouseMove pan. MouseUp or a press with
    ''' another button clears both.
    ''' </summary>
    Dim mouseDownFlag As Boolean
    Dim panFlag As Boolean
    ''' <summary>
    ''' Sample index under the mouse when panning began; pan measures movement as the current sample
    ''' index minus this one.
    ''' </summary>
    Dim panStartIndex As Integer
    ''' <summary>
    ''' When set, scaleData plots every line against the shared yMinMatch/yMaxMatch range from
    ''' computeMatchScale instead of each line's own range.
    ''' </summary>
    Dim matchScaleFlag As Boolean
    Dim yMaxMatch As Single
    Dim yMinMatch As Single

    ''' <summary>
    ''' Pixel sizes of the table columns and rows; OFFSET is the x position where the blue footer
    ''' bar starts, to the right of the table.
    ''' </summary>
    Const C0_WIDTH As Integer = 100
    Const UNIT_WIDTH As Integer = 45
    Const C1_WIDTH As Integer = 40
    Const C2_WIDTH As Integer = 40
    Const C_HEIGHT As Integer = 23
    Const OFFSET As Integer = 225
    ''' <summary>
    ''' Cleared by SetupWindow and set by the first checkbox change, so DrawGraph and DrawCursor
    ''' draw nothing until the user picks a channel.
    ''' </summary>
    Dim okToDrawAxisFlag As Boolean
    ''' <summary>
    ''' The cursor colours are reused for the cursor lines, the cursor column headers, the cursor
    ''' time cells and every value label, so each value column matches its cursor. They are declared
    ''' without a type, so CType converts them back to Color where needed.
    ''' </summary>
    Dim CURSOR_A_COLOR = Color.LimeGreen
    Dim CURSOR_B_COLOR = Color.Cyan

    Public Sub New()

        ' This call is required by the Windows Form Designer.
        InitializeComponent()

        ' Add any initialization after the InitializeComponent() call.
        Me.Text = "Plot"
        windowNumber = frmPlotWindowNumber
        Me.DoubleBuffered = True
        Me.BackColor = Color.Black
        Me.ForeColor = Color.White
        Me.DoubleBuffered = True
        ' Gives lines and cursor storage before any handler reads them; loadData later resizes
        ' lines to one per checkbox, and cursor keeps two slots, 0 for A and 1 for B.
        ReDim myAxis.lines(0)
        ReDim myAxis.cursor(1)
        menuMatchScale.Visible = False 'temporarily disabled
        ' The table controls are built in the constructor, before Load; setupFrame reads names and
        ' units from dataAcqData.y, so that data must already exist when the form is created.
        setupFrame()
    End Sub

    Private Sub frmActivated(ByVal sender As Object, ByVal e As System.EventArgs) Handles Me.Activated
        ' Publishes this window as the focused one while it is active; frmDeactivate sets the
        ' shared value back to 0.
        windowWithFocus = frmPlotWindowNumber
    End Sub

    Private Sub frmDeactivate(ByVal sender As Object, ByVal e As System.EventArgs) Handles Me.Deactivate
        windowWithFocus = 0
    End Sub

    Private Sub frmFormClosing(ByVal sender As Object, ByVal e As System.Windows.Forms.FormClosingEventArgs) Handles Me.FormClosing
        ' Only a close started by the user clears the saved open flag; other close reasons leave
        ' it as it was. The window state is saved in every case.
        If e.CloseReason = CloseReason.UserClosing Then
            saveWindow(windowNumber).open = False
        End If
        saveWindow(windowNumber).windowState = CInt(Me.WindowState)
        ' With overrideDisposeFlag set, the close is cancelled and the form is only hidden, so the
        ' same instance and its controls remain for a later SetupWindow call.
        If overrideDisposeFlag = True Then
            e.Cancel = True
            Me.Visible = False
        End If
    End Sub

    ''' <summary>
    ''' Shows the window for the current data set. After restoring placement, it unchecks every box;
    ''' unchecking a box fires CheckedChanged, which sets okToDrawAxisFlag, so the flag is cleared
    ''' after that loop. The order that follows matters: loadData sizes and fills all arrays before
    ''' computeAxis scales them and updateValues reads them, and zoomReset finally shows the whole
    ''' record.
    ''' </summary>
    Public Sub SetupWindow(ByVal name As String)
        Dim i As Integer
        saveWindow(windowNumber).open = True
        ' Saved bounds are applied only in Normal state; the saved window state is applied right
        ' after, so a maximized window keeps its last normal bounds underneath.
        If Me.WindowState = FormWindowState.Normal Then 'only restore position if window was not maximized or minimized
            'get last position from registry file
            Me.Top = saveWindow(windowNumber).top
            Me.Left = saveWindow(windowNumber).left
            Me.Width = saveWindow(windowNumber).width
            Me.Height = saveWindow(windowNumber).height
        End If
        Me.WindowState = CType(saveWindow(windowNumber).windowState, FormWindowState)
        Me.Visible = True
        Me.Text = name

        For i = 0 To UBound(myCheck)
            myCheck(i).Checked = False
        Next
        okToDrawAxisFlag = False

        For i = 0 To UBound(myCheck)
            myCheck(i).Text = dataAcqData.y(i).text
            unitLabel(i).Text = dataAcqData.y(i).unit
        Next
        loadData()
        computeAxis()
        updateValues()
        moveForm()
        zoomReset()
    End Sub

    ''' <summary>
    ''' Copies the bounds into saveWindow only in Normal state, so a maximized or minimized size
    ''' never replaces the last normal bounds. frm_ResizeEnd calls it after each user resize.
    ''' </summary>
    Public Sub SaveFormPosition()
        If Me.WindowState = FormWindowState.Normal Then 'only save position if window was not maximized or minimized
            saveWindow(windowNumber).top = Me.Top
            saveWindow(windowNumber).left = Me.Left
            saveWindow(windowNumber).width = Me.Width
            saveWindow(windowNumber).height = Me.Height
        End If
    End Sub

    Private Sub frm_Load(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles Me.Load
        ' Clearing setupFlag at the end of Load is what lets moveForm, frm_Resize and Paint run
        ' from now on.
        setupFlag = True
        setupForm()
        setupFlag = False
    End Sub

    ''' <summary>
    ''' Lays out the value table. Header cells sit side by side from x=10, the time row sits 2
    ''' pixels below them, and each visible channel row is stacked under the first row with a step
    ''' of row height plus 2, so hidden channels leave no gap. Example: with 23-pixel rows the step
    ''' is 25; if only channels 0 and 3 are visible, channel 3 goes at myCheck(0).Top + 25. The info
    ''' label follows the last row.
    ''' </summary>
    Private Sub moveForm()
        Dim vert As Single
        Dim count, i As Integer
        Dim height As Single
        If setupFlag = False Then 'form already setup so move labels.
            vert = 2
            headerLabel(0).Location = New Point(10, 0)
            headerLabel(1).Location = New Point(headerLabel(0).Right, 0)
            headerLabel(2).Location = New Point(headerLabel(1).Right, 0)
            headerLabel(3).Location = New Point(headerLabel(2).Right, 0)
            timeLable(0).Location = New Point(headerLabel(0).Left, CInt(headerLabel(0).Bottom + vert))
            timeLable(1).Location = New Point(headerLabel(1).Left, CInt(headerLabel(0).Bottom + vert))
            timeLable(2).Location = New Point(headerLabel(2).Left, CInt(headerLabel(0).Bottom + vert))
            timeLable(3).Location = New Point(headerLabel(3).Left, CInt(headerLabel(0).Bottom + vert))
            c1Label(0).Location = New Point(headerLabel(1).Left, CInt(timeLable(0).Bottom + vert))
            c2Label(0).Location = New Point(headerLabel(2).Left, CInt(timeLable(0).Bottom + vert))
            unitLabel(0).Location = New Point(headerLabel(3).Left, CInt(timeLable(0).Bottom + vert))

            ' Row 0 is always placed, and its checkbox's Top is the anchor for every other row.
            myCheck(0).Location = New Point(headerLabel(0).Left, CInt(timeLable(0).Bottom + vert))

            ' If channel 0 is hidden, count starts at 0, so the first visible later channel takes
            ' row 0's place.
            If myCheck(0).Visible = True Then
                count = 1
            Else
                count = 0
            End If
            height = c1Label(0).Height + vert
            For i = 1 To UBound(c1Label)
                If myCheck(i).Visible = True Then
                    myCheck(i).Location = New Point(myCheck(0).Left, CInt(myCheck(0).Top + height * count))
                    unitLabel(i).Location = New Point(unitLabel(0).Left, CInt(myCheck(0).Top + height * count))
                    c1Label(i).Location = New Point(c1Label(0).Left, CInt(myCheck(0).Top + height * count))
                    c2Label(i).Location = New Point(c2Label(0).Left, CInt(myCheck(0).Top + height * count))
                    count += 1
                End If
            Next
            infoLabel.Location = New Point(myCheck(0).Left, CInt(myCheck(0).Top + height * count))
            infoLabel.Text = "right click for more options"
            ' The footer bar spans from OFFSET to the right edge of the client area, above the
            ' plot.
            footerFrame.Location = New Point(OFFSET, 0)
            footerFrame.Width = Me.ClientSize.Width - OFFSET
            footerFrame.Height = 20
            ' Centres the interval label horizontally inside the bar.
            footerLabel(0).Location = New Point(CInt((footerFrame.Width - footerLabel(0).Width) / 2), 2)
            footerFrame.BackColor = Color.Blue
            footerLabel(1).Visible = False
            footerLabel(2).Visible = False

        End If
    End Sub

    ''' <summary>
    ''' Creates every table label, checkbox, footer and time cell once and adds them to Controls;
    ''' positions are left to moveForm. Each checkbox gets its index in Tag and the shared
    ''' myCheck_CheckChanged handler.
    ''' </summary>
    Private Sub setupFrame()
        Dim i As Integer
        For i = 0 To UBound(headerLabel)
            headerLabel(i) = New Label
            Me.Controls.Add(headerLabel(i))
            With headerLabel(i)
                .Height = 46
                .BackColor = Color.Blue
                .TextAlign = ContentAlignment.MiddleCenter
            End With
        Next
        ' Header widths match the widths of the row cells below, so columns line up when moveForm
        ' copies header positions to the rows.
        headerLabel(0).TextAlign = ContentAlignment.MiddleLeft
        headerLabel(0).Width = C0_WIDTH
        headerLabel(1).Width = C1_WIDTH
        headerLabel(2).Width = C1_WIDTH
        headerLabel(3).Width = UNIT_WIDTH
        headerLabel(0).Text = "Parameter"
        headerLabel(1).Text = "Cursor" & vbNewLine & "A"
        headerLabel(2).Text = "Cursor" & vbNewLine & "B"
        headerLabel(3).Text = "Unit"


        For i = 0 To UBound(c1Label)
            myCheck(i) = New CheckBox
            With myCheck(i)
                .Padding = New Padding(10, 0, 0, 0)
                .Tag = i
                .Checked = False
                AddHandler .CheckedChanged, AddressOf myCheck_CheckChanged
            End With
            c1Label(i) = New Label
            c2Label(i) = New Label
            unitLabel(i) = New Label
            Me.Controls.Add(myCheck(i))
            Me.Controls.Add(unitLabel(i))
            Me.Controls.Add(c1Label(i))
            Me.Controls.Add(c2Label(i))
        Next

        For i = 0 To UBound(myCheck)
            With myCheck(i)
                .Width = C0_WIDTH
                .Height = C_HEIGHT
                .BackColor = Color.Blue
                .TextAlign = ContentAlignment.MiddleLeft
            End With
            With c1Label(i)
                .Width = C1_WIDTH
                .Height = C_HEIGHT
                .TextAlign = ContentAlignment.MiddleCenter
                .AutoSize = False
                .BackColor = CType(CURSOR_A_COLOR, Color)
                .ForeColor = Color.Black
            End With
            With c2Label(i)
                .Width = C2_WIDTH
                .Height = C_HEIGHT
                .TextAlign = ContentAlignment.MiddleCenter
                .AutoSize = False
                .BackColor = CType(CURSOR_B_COLOR, Color)
                .ForeColor = Color.Black
            End With

            With unitLabel(i)
                .Width = UNIT_WIDTH
                .Height = C_HEIGHT
                .TextAlign = ContentAlignment.MiddleCenter
                .AutoSize = False
                .BackColor = Color.Blue
            End With
        Next

        ' Requires dataAcqData.y to hold an entry for every checkbox index, up to
        ' LINE_INDEX_NAME_LAST.
        For i = 0 To UBound(myCheck)
            myCheck(i).Text = dataAcqData.y(i).text
            unitLabel(i).Text = dataAcqData.y(i).unit
        Next

        ' The footer bar holds three autosized labels; moveForm hides the last two, so only the
        ' interval text in footerLabel(0) shows.
        footerFrame = New MyFrameBox
        Me.Controls.Add(footerFrame)
        For i = 0 To UBound(footerLabel)
            footerLabel(i) = New Label
            footerFrame.Controls.Add(footerLabel(i))
            With footerLabel(i)
                .AutoSize = True
            End With
        Next
        infoLabel = New Label
        Me.Controls.Add(infoLabel)
        With infoLabel
            .AutoSize = True
        End With
        ' Only the text shown in the menu; the plus and minus keys are handled in ProcessCmdKey.
        menuZoomIn.ShortcutKeyDisplayString = " + "
        menuZoomOut.ShortcutKeyDisplayString = " - "
        For i = 0 To UBound(timeLable)
            timeLable(i) = New Label
            Me.Controls.Add(timeLable(i))
            With timeLable(i)
                .AutoSize = False
                .BackColor = Color.Blue
                .ForeColor = Color.White
                .Height = C_HEIGHT
            End With
        Next
        timeLable(0).Width = C0_WIDTH
        timeLable(1).Width = C1_WIDTH
        timeLable(2).Width = C1_WIDTH
        timeLable(3).Width = UNIT_WIDTH
        timeLable(0).TextAlign = ContentAlignment.MiddleLeft
        timeLable(1).TextAlign = ContentAlignment.MiddleCenter
        timeLable(2).TextAlign = ContentAlignment.MiddleCenter
        timeLable(3).TextAlign = ContentAlignment.MiddleCenter
        timeLable(1).BackColor = CType(CURSOR_A_COLOR, Color)
        timeLable(2).BackColor = CType(CURSOR_B_COLOR, Color)
        timeLable(1).ForeColor = Color.Black
        timeLable(2).ForeColor = Color.Black
        timeLable(0).Text = "Time"
        timeLable(3).Text = "sec"

    End Sub

    ''' <summary>
    ''' Widens a range that is narrow compared with the values in it. ratio1 is span over yMax and
    ''' ratio2 is span over yMin; a ratio left at 1 blocks widening, so nothing changes when yMax is
    ''' not positive or the line's stored yMin is not positive. When both ratios are under 0.5, four
    ''' spans are added on each side. Example: 100 to 102 gives d=2, ratios about 0.02, so the range
    ''' becomes 92 to 110.
    ''' </summary>
    Private Sub fixMaxMin(ByVal index As Integer, ByRef yMin As Single, ByRef yMax As Single)
        Dim ratio1, ratio2 As Single
        Dim d As Single
        Dim j As Integer 'index
        ratio1 = 1
        ratio2 = 1 'prepare for the (numerator / denominator) multiplication later
        j = index
        'fix too small screen scale problem with jittering
        d = yMax - yMin
        'avoid problem by forcing max to be at least 1 greater than the min
        If yMax > 0 Then
            ratio1 = d / yMax 'numerator / denominator
        End If
        If myAxis.lines(j).yMin > 0 Then
            ratio2 = d / yMin 'numerator / denominator
        End If

        If ratio2 < 0.5 And ratio1 < 0.5 Then  '0.1 fails on EIV plot
            yMax = yMax + (d * 4)
            yMin = yMin - (d * 4)
        End If
    End Sub

    ''' <summary>
    ''' Converts one line to pixel coordinates twice: for the main plot, using the visible index
    ''' window, and for the strip, using all samples. It first clamps indexMin and indexMax into the
    ''' time array, so callers may set them out of range before calling computeAxis.
    ''' </summary>
    Private Sub scaleData(ByVal index As Integer)
        Dim left, top, height As Single
        Dim i As Integer
        Dim yMin, yMax, tMin, tMax As Single
        Dim width As Single
        Dim j As Integer
        'scale data from full plot width
        left = myAxis.left
        ' Screen y grows downward, so values are measured up from the bottom edge: y = bottom -
        ' height * (v - yMin) / (yMax - yMin).
        top = myAxis.top + myAxis.height 'invert data
        width = myAxis.width
        height = myAxis.height
        'scale time
        If myAxis.indexMax > UBound(myAxis.time) Then 'trap out of bounds data
            myAxis.indexMax = UBound(myAxis.time)
        End If
        If myAxis.indexMax < LBound(myAxis.time) Then 'trap out of bounds data
            myAxis.indexMax = LBound(myAxis.time)
        End If
        If myAxis.indexMin < LBound(myAxis.time) Then 'trap out of bounds data
            myAxis.indexMin = LBound(myAxis.time)
        End If
        If myAxis.indexMin > UBound(myAxis.time) Then 'trap out of bounds data
            myAxis.indexMin = UBound(myAxis.time)
        End If
        ' An empty or inverted window after clamping falls back to the whole record, which also
        ' keeps the time span below from being taken over a single sample.
        If myAxis.indexMin >= myAxis.indexMax Then
            myAxis.indexMin = 0
            myAxis.indexMax = UBound(myAxis.time)
        End If

        myAxis.timeMin = myAxis.time(myAxis.indexMin)
        myAxis.timeMax = myAxis.time(myAxis.indexMax)
        ' Example: left 235, width 500, visible times 2 to 4 s; a sample at 3 s maps to 235 + 500
        ' * 1 / 2 = 485. Only indexes inside the window are written; the rest keep earlier values.
        For i = myAxis.indexMin To myAxis.indexMax
            myAxis.timeScreenData(i) = left + (width * (myAxis.time(i) - myAxis.timeMin) / (myAxis.timeMax - myAxis.timeMin))
        Next

        ' With rescaleFlag, the range comes only from the visible samples, so zooming in stretches
        ' the trace vertically; otherwise it comes from all samples, or from the shared match
        ' range when match scale is on.
        j = index
        'fix too small screen scale problem with jittering
        If myAxis.lines(j).rescaleFlag = True Then
            myAxis.lines(j).yMin = myAxis.lines(j).yData(myAxis.indexMin)
            myAxis.lines(j).yMax = myAxis.lines(j).yData(myAxis.indexMin)
            For i = myAxis.indexMin To myAxis.indexMax
                If myAxis.lines(j).yData(i) > myAxis.lines(j).yMax Then
                    myAxis.lines(j).yMax = myAxis.lines(j).yData(i)
                End If
                If myAxis.lines(j).yData(i) < myAxis.lines(j).yMin Then
                    myAxis.lines(j).yMin = myAxis.lines(j).yData(i)
                End If
            Next
        Else
            ' In match-scale mode only the locals take the shared range; the line's stored
            ' yMin/yMax are left as they were.
            If matchScaleFlag = False Then
                myAxis.lines(j).yMin = myAxis.lines(j).yData(0)
                myAxis.lines(j).yMax = myAxis.lines(j).yData(0)
                For i = 1 To UBound(myAxis.lines(j).yData)
                    If myAxis.lines(j).yData(i) > myAxis.lines(j).yMax Then
                        myAxis.lines(j).yMax = myAxis.lines(j).yData(i)
                    End If
                    If myAxis.lines(j).yData(i) < myAxis.lines(j).yMin Then
                        myAxis.lines(j).yMin = myAxis.lines(j).yData(i)
                    End If
                Next
            Else
                yMin = yMinMatch
                yMax = yMaxMatch
            End If
        End If
        ' A flat line would divide by zero below, so it is padded by 1 each way; a constant 5
        ' plots between 4 and 6.
        If myAxis.lines(j).yMin = myAxis.lines(j).yMax Then
            myAxis.lines(j).yMin = myAxis.lines(j).yMin - 1
            myAxis.lines(j).yMax = myAxis.lines(j).yMax + 1
        End If
        If matchScaleFlag = True Then
            yMin = yMinMatch
            yMax = yMaxMatch
        Else
            yMin = myAxis.lines(j).yMin
            yMax = myAxis.lines(j).yMax
        End If
        ' fixMaxMin works on the locals only; the stored yMin/yMax stay unwidened, and
        ' computeMatchScale reads those stored values.
        fixMaxMin(index, yMin, yMax)
        'scale y data
        For i = 0 To UBound(myAxis.lines(j).yData)
            ' Every sample is scaled, not only the window, but DrawGraph reads only the window's
            ' entries.
            myAxis.lines(j).yScreenData(i) = top - (height * (myAxis.lines(j).yData(i) - yMin) / (yMax - yMin))
        Next

        'Scale limits
        If myAxis.lines(j).numLimits > 0 Then
            ' Limits use the same mapping as the trace, so threshold lines line up with the data.
            For i = 0 To myAxis.lines(j).numLimits - 1
                myAxis.lines(j).limitsScreen(i) = top - (height * (myAxis.lines(j).limits(i) - yMin) / (yMax - yMin))
            Next
        End If

        ' Second pass, for the strip below the main plot.
        left = myAxis.fullPlot.left
        top = myAxis.fullPlot.top + myAxis.fullPlot.height 'invert data
        width = myAxis.fullPlot.width
        height = myAxis.fullPlot.height

        tMin = 0
        ' The strip's time axis runs from 0 to the last sample time, not from the first sample
        ' time.
        tMax = myAxis.time(UBound(myAxis.time))
        For i = 0 To UBound(myAxis.time)
            myAxis.fullPlot.timeScreen(i) = left + (width * (myAxis.time(i) - tMin) / (tMax - tMin))
        Next

        j = index
        ' With match scale on, the locals still hold the range used for the main plot, already
        ' adjusted by fixMaxMin, and fixMaxMin runs on it again.
        If matchScaleFlag = False Then
            yMin = myAxis.lines(j).yData(0)
            yMax = myAxis.lines(j).yData(0)
            For i = 1 To UBound(myAxis.lines(j).yData)
                If myAxis.lines(j).yData(i) > yMax Then
                    yMax = myAxis.lines(j).yData(i)
                End If
                If myAxis.lines(j).yData(i) < yMin Then
                    yMin = myAxis.lines(j).yData(i)
                End If
            Next
            If yMin = yMax Then
                yMin = yMin - 1
                yMax = yMax + 1
            End If
        Else
            'do not change scale
        End If
        fixMaxMin(index, yMin, yMax)

        'scale y data
        For i = 0 To UBound(myAxis.lines(j).yData)
            ' yScreen is indexed by sample and line, with a column for every possible line, as
            ' sized in loadData.
            myAxis.fullPlot.yScreen(i, index) = top - (height * (myAxis.lines(j).yData(i) - yMin) / (yMax - yMin))
        Next
    End Sub

    ''' <summary>
    ''' Rebuilds the plot geometry from the current client size, then rescales every enabled line;
    ''' disabled lines keep old screen arrays but are never drawn. The main plot gets 90% of the
    ''' height left under the footer and the strip gets the rest. Example: client height 600 with a
    ''' 20-pixel footer leaves 540, so the main plot is 486 and the strip 54.
    ''' </summary>
    Private Sub computeAxis()
        Dim windowHeight As Single = Me.ClientSize.Height - footerFrame.Height - 40
        Dim height As Single = CType(windowHeight * 0.9, Single)
        Dim offset As Single = windowHeight - height

        myAxis.borderColor = Color.White
        myAxis.thickness = 0.1
        myAxis.left = 235
        ' The plot starts 15 pixels under the footer bar; the strip starts 10 pixels under the
        ' main plot.
        myAxis.top = footerFrame.Bottom + 15
        ' left=235 puts the plot just right of the footer start at OFFSET; 20 pixels are kept free
        ' at the right edge.
        myAxis.width = Me.ClientSize.Width - myAxis.left - 20
        myAxis.height = height
        myAxis.fullPlot.top = myAxis.top + myAxis.height + 10
        myAxis.fullPlot.left = myAxis.left
        myAxis.fullPlot.height = offset
        myAxis.fullPlot.width = myAxis.width

        'myGrid
        myAxis.grid.enable = True
        myAxis.grid.xNum = 10
        myAxis.grid.yNum = 5
        myAxis.grid.foreColor = Color.Gray
        myAxis.grid.thickness = 0.1

        ' The shared range is built from the lines' stored yMin/yMax, which come from the previous
        ' scaleData pass.
        If matchScaleFlag = True Then computeMatchScale()
        For i = 0 To UBound(myAxis.lines)
            If myAxis.lines(i).enable = True Then
                scaleData(i)
            Else
            End If
        Next


    End Sub

    ''' <summary>
    ''' Copies dataAcqData into myAxis. It sizes every per-sample array to the number of time
    ''' samples, rounds values to each channel's format, copies colour, rescale and limit settings,
    ''' sets the cursors at a quarter and three quarters of the record, and shows table rows only
    ''' for defined channels. Every line starts disabled, so nothing is plotted until a checkbox is
    ''' ticked.
    ''' </summary>
    Sub loadData()
        Dim j As Integer
        Dim indexMax As Integer
        Dim maxSize As Integer
        ' One line per checkbox, so the line index, checkbox index and dataAcqData.y index all
        ' match.
        ReDim myAxis.lines(UBound(myCheck))
        indexMax = UBound(dataAcqData.time)
        ReDim myAxis.time(indexMax)
        ReDim myAxis.timeScreenData(indexMax)
        For j = 0 To UBound(myAxis.lines)
            ReDim myAxis.lines(j).yData(indexMax)
            ReDim myAxis.lines(j).yScreenData(indexMax)
        Next

        For i = 0 To indexMax
            myAxis.time(i) = dataAcqData.time(i)
        Next
        myAxis.timeFormat = "F2"

        For j = 0 To UBound(myAxis.lines)
            ' maxSize starts at 100, so any format other than F0, F1 or F2 reaches Case Else and
            ' is copied unrounded.
            maxSize = C0_WIDTH
            If dataAcqData.y(j).format = "F0" Then maxSize = 0
            If dataAcqData.y(j).format = "F1" Then maxSize = 1
            If dataAcqData.y(j).format = "F2" Then maxSize = 2
            Select Case maxSize
                Case 0
                    For i = 0 To indexMax
                        myAxis.lines(j).yData(i) = CInt(dataAcqData.y(j).data(i))
                    Next
                Case 1
                    For i = 0 To indexMax
                        ' Values are rounded to the format's decimals, so the plot shows the same
                        ' numbers as the table: 3.14159 with F1 gives CInt(31.4159) = 31, then
                        ' 3.1.
                        myAxis.lines(j).yData(i) = CInt(dataAcqData.y(j).data(i) * 10) / 10
                    Next
                Case 2
                    For i = 0 To indexMax
                        myAxis.lines(j).yData(i) = CInt(dataAcqData.y(j).data(i) * 100) / 100
                    Next
                Case Else
                    For i = 0 To indexMax
                        myAxis.lines(j).yData(i) = dataAcqData.y(j).data(i)
                    Next
            End Select

            ' defined decides whether a channel gets a visible row and can be drawn at all; enable
            ' is the on/off switch tied to its checkbox.
            myAxis.lines(j).defined = dataAcqData.y(j).enable
            myAxis.lines(j).format = dataAcqData.y(j).format
            myAxis.lines(j).enable = False 'turn off display by default
            myAxis.lines(j).foreColor = lineColor(j)
            myAxis.lines(j).thickness = 1
            myAxis.lines(j).rescaleFlag = lineRescaleFlag(j)
            myAxis.lines(j).numLimits = dataAcqData.y(j).numLimits
            If myAxis.lines(j).numLimits > 0 Then
                ' limits holds exactly numLimits values; limitsScreen is created even for channels
                ' with no limits.
                ReDim myAxis.lines(j).limits(myAxis.lines(j).numLimits - 1)
                For i = 0 To myAxis.lines(j).numLimits - 1
                    myAxis.lines(j).limits(i) = dataAcqData.y(j).limits(i)
                Next
            End If
            ReDim myAxis.lines(j).limitsScreen(myAxis.lines(j).numLimits)
        Next

        ' Example: 1001 samples give indexMax 1000, so cursor A starts at 250 and cursor B at 750.
        myAxis.cursor(0).index = CInt(indexMax / 4)
        myAxis.cursor(0).color = CType(CURSOR_A_COLOR, Color)
        myAxis.cursor(0).thickness = 2

        myAxis.cursor(1).index = CInt((indexMax * 3) / 4)
        myAxis.cursor(1).color = CType(CURSOR_B_COLOR, Color)
        myAxis.cursor(1).thickness = 2

        For j = 0 To UBound(myAxis.lines)
            ' Undefined channels get a disabled, hidden row, and moveForm skips them when stacking
            ' rows.
            myCheck(j).Enabled = myAxis.lines(j).defined
            If myCheck(j).Enabled = True Then
                myCheck(j).BackColor = myAxis.lines(j).foreColor
                myCheck(j).ForeColor = Color.Black
                unitLabel(j).ForeColor = Color.White
                myCheck(j).Visible = True
                unitLabel(j).Visible = True
                c1Label(j).Visible = True
                c2Label(j).Visible = True
            Else
                myCheck(j).Visible = False
                unitLabel(j).Visible = False
                c1Label(j).Visible = False
                c2Label(j).Visible = False
            End If
        Next
        ' Strip arrays are sized for all samples and for every possible line, whether defined or
        ' not.
        ReDim myAxis.fullPlot.timeScreen(indexMax)
        ReDim myAxis.fullPlot.yScreen(indexMax, LINE_INDEX_NAME_LAST)

    End Sub

    Private Sub setupForm()
    End Sub

    ''' <summary>
    ''' Returns the last sample whose screen x is at or left of x, scanning in index order, so it
    ''' depends on screen x rising with the index. If x is left of every sample it returns 0, even
    ''' in the main plot where the window may start after 0.
    ''' </summary>
    Private Function findCursorIndex(ByVal x As Single, ByVal fullPlotFlag As Boolean) As Integer
        Dim index As Integer = 0
        If fullPlotFlag = True Then
            For i = 0 To UBound(myAxis.fullPlot.timeScreen)
                If myAxis.fullPlot.timeScreen(i) <= x Then
                    index = i
                End If
            Next
        Else
            ' Only the visible window is scanned, because timeScreenData outside it can hold
            ' values from an earlier window.
            For i = myAxis.indexMin To myAxis.indexMax
                If myAxis.timeScreenData(i) <= x Then
                    index = i
                End If
            Next
        End If
        Return index
    End Function

    ''' <summary>
    ''' A left press below the strip's top edge always starts a pan and deselects the cursors. Above
    ''' it, a press within 10 pixels of cursor A, checked first, or cursor B grabs that cursor and
    ''' moves it to the mouse; any other press starts a pan. Any other button cancels dragging and
    ''' panning.
    ''' </summary>
    Private Sub frmPlot_MouseDown(ByVal sender As System.Object, ByVal e As System.Windows.Forms.MouseEventArgs) Handles Me.MouseDown
        Dim x1, x2 As Single
        Dim fullPlotFlag As Boolean

        If e.Button = Windows.Forms.MouseButtons.Left Then
            If e.Y > myAxis.fullPlot.top Then
                fullPlotFlag = True
                myAxis.cursorSelectedIndex = -1 'deselect cursors
            Else
                x1 = myAxis.timeScreenData(myAxis.cursor(0).index)
                x2 = myAxis.timeScreenData(myAxis.cursor(1).index)
                fullPlotFlag = False
                ' When both cursors are within 10 pixels of the press, cursor A wins.
                If Math.Abs(x1 - e.X) < 10 Then
                    myAxis.cursorSelectedIndex = 0
                Else
                    If Math.Abs(x2 - e.X) < 10 Then
                        myAxis.cursorSelectedIndex = 1
                    Else
                        myAxis.cursorSelectedIndex = -1
                    End If
                End If
            End If
            If myAxis.cursorSelectedIndex >= 0 Then  'was cursor selected
                If fullPlotFlag = True Then
                Else
                    myAxis.cursor(myAxis.cursorSelectedIndex).timeScreen = e.X
                    myAxis.cursor(myAxis.cursorSelectedIndex).index = findCursorIndex(e.X, False)
                End If
                mouseDownFlag = True
            Else 'pan display
                panFlag = True
                If e.Y > myAxis.fullPlot.top Then
                    ' The start index is taken from the strip's full time scale or from the main
                    ' plot's window, depending on where the press landed.
                    panStartIndex = findCursorIndex(e.X, True)
                Else
                    panStartIndex = findCursorIndex(e.X, False)
                End If
            End If
            Me.Refresh()
        Else
            mouseDownFlag = False
            panFlag = False
        End If
    End Sub

    Private Sub frmPlot_MouseEnter(ByVal sender As Object, ByVal e As System.EventArgs) Handles Me.MouseEnter
    End Sub

    ''' <summary>
    ''' While dragging, the cursor snaps to the sample under the mouse on each move; while panning,
    ''' pan shifts the window.
    ''' </summary>
    Private Sub frmPlot_MouseMove(ByVal sender As System.Object, ByVal e As System.Windows.Forms.MouseEventArgs) Handles Me.MouseMove
        If mouseDownFlag = True Then
            myAxis.cursor(myAxis.cursorSelectedIndex).timeScreen = e.X
            myAxis.cursor(myAxis.cursorSelectedIndex).index = findCursorIndex(e.X, False)
            Me.Refresh()
        End If
        If panFlag = True Then
            pan(e.X, e.Y)
        End If
    End Sub

    ''' <summary>
    ''' Shifts the visible window by the number of samples the mouse has moved. On the strip the
    ''' window follows the mouse and panStartIndex moves with it, so each move is measured from the
    ''' last one. On the main plot the window moves against the mouse, like dragging the trace, and
    ''' panStartIndex is not changed: after the shift the same screen point again maps to the
    ''' starting sample.
    ''' </summary>
    Private Sub pan(ByVal pos As Integer, ByVal vertPos As Integer)
        Dim panIndex, panLength As Integer
        Dim validPanFlag As Boolean

        If vertPos > myAxis.fullPlot.top Then 'pan entire display if vertPos is below data plots.
            'test to see if mouse moved above screen
            myAxis.cursorSelectedIndex = -1 'deselect cursor
            'find time index
            panIndex = findCursorIndex(pos, True) 'find index for full time scale
            ' Example on the strip: start 300, mouse now at 320, so window 100..200 becomes
            ' 120..220.
            panLength = panIndex - panStartIndex
            validPanFlag = True
            If panLength <> 0 Then
                ' The strip shift is taken only if the new window stays strictly inside the
                ' record, above index 0 and below the last index; otherwise this move is ignored.
                If myAxis.indexMin + panLength > 0 And _
                    myAxis.indexMax + panLength < UBound(myAxis.lines(0).yData) Then
                    myAxis.indexMin = myAxis.indexMin + panLength
                    myAxis.indexMax = myAxis.indexMax + panLength
                    panStartIndex = panStartIndex + panLength
                End If
            End If
        Else
            'find time index
            panIndex = findCursorIndex(pos, False)
            panLength = panIndex - panStartIndex
            validPanFlag = True
            If panLength <> 0 Then
                ' A main-plot shift that would push either end past the record is rejected whole,
                ' so the window keeps its width.
                If myAxis.indexMin - panLength < 0 Then
                    validPanFlag = False
                End If
                If myAxis.indexMax - panLength > UBound(myAxis.time) Then
                    validPanFlag = False
                End If
                If validPanFlag Then
                    myAxis.indexMin = myAxis.indexMin - panLength
                    myAxis.indexMax = myAxis.indexMax - panLength
                End If
            End If
        End If

        ' Rescales and repaints on every move event, even when the window did not move.
        computeAxis()
        Me.Refresh()
    End Sub

    ''' <summary>
    ''' Ends any cursor drag and any pan.
    ''' </summary>
    Private Sub frmPlot_MouseUp(ByVal sender As System.Object, ByVal e As System.Windows.Forms.MouseEventArgs) Handles Me.MouseUp
        mouseDownFlag = False
        If panFlag = True Then
        End If
        panFlag = False
    End Sub

    ''' <summary>
    ''' Draws only after Load has finished; cursors are drawn after the graph so they sit on top.
    ''' </summary>
    Private Sub frmPlot_Paint(ByVal sender As Object, ByVal e As System.Windows.Forms.PaintEventArgs) Handles Me.Paint
        If setupFlag = False Then
            DrawGraph(e.Graphics)
            DrawCursor(e.Graphics)
        End If
    End Sub

    ''' <summary>
    ''' Lays out the table again and rescales the plot to the new client size.
    ''' </summary>
    Private Sub frm_Resize(ByVal sender As Object, ByVal e As System.EventArgs) Handles Me.Resize
        If setupFlag = False Then
            moveForm()
            computeAxis()
            Me.Refresh()
        End If
    End Sub

    Private Sub frm_ResizeEnd(ByVal sender As Object, ByVal e As System.EventArgs) Handles Me.ResizeEnd
        SaveFormPosition()
    End Sub

    ''' <summary>
    ''' Draws the grid and frame, each defined and enabled line over the visible window with
    ''' optional dotted limits, then every such line across the strip, and finally a box on the
    ''' strip around the visible window. A new pen is made for each line, and all pens and the brush
    ''' are disposed at the end.
    ''' </summary>
    Private Sub DrawGraph(ByVal e As System.Drawing.Graphics)
        'draw myAxis
        Dim graphRect As Rectangle
        Dim myPen, axisPen, gridPen As System.Drawing.Pen
        Dim xPos, xStep, yPos, yStep As Single
        Dim j, i As Integer
        Dim index As Integer
        Dim brush As SolidBrush

        'define pens
        axisPen = New Pen(myAxis.borderColor, myAxis.thickness)
        myPen = New Pen(myAxis.lines(0).foreColor, myAxis.lines(0).thickness)
        gridPen = New Pen(myAxis.grid.foreColor, myAxis.grid.thickness)
        brush = New SolidBrush(myAxis.lines(0).foreColor)
        If Me.setupFlag = False Then
            If okToDrawAxisFlag = True Then

                graphRect.X = CInt(myAxis.left)
                graphRect.Y = CInt(myAxis.top - 2)
                graphRect.Width = CInt(myAxis.width)
                graphRect.Height = CInt(myAxis.height + 4)
                'draw grid lines
                If myAxis.grid.enable = True Then
                    ' xNum steps give xNum + 1 vertical lines, including both edges.
                    xStep = myAxis.width / myAxis.grid.xNum
                    xPos = myAxis.left
                    yPos = myAxis.top
                    ' Here yStep holds the bottom edge, not a step.
                    yStep = myAxis.top + myAxis.height
                    For i = 0 To myAxis.grid.xNum
                        e.DrawLine(gridPen, xPos, yPos, xPos, yStep)
                        xPos = xPos + xStep
                    Next
                    yPos = myAxis.top
                    yStep = myAxis.height / myAxis.grid.yNum
                    xPos = myAxis.left
                    ' Here xStep holds the right edge, not a step.
                    xStep = myAxis.left + myAxis.width
                    For i = 0 To myAxis.grid.yNum
                        e.DrawLine(gridPen, xPos, yPos, xStep, yPos)
                        yPos = yPos + yStep
                    Next
                End If


                'draw graph
                e.DrawRectangle(axisPen, graphRect)
                For j = 0 To UBound(myAxis.lines)
                    If myAxis.lines(j).defined = True Then
                        If myAxis.lines(j).enable = True Then
                            myPen.Dispose()
                            myPen = New Pen(myAxis.lines(j).foreColor, myAxis.lines(j).thickness)
                            index = j 'get index outside of routine
                            ' Consecutive samples are joined, using only screen coordinates inside
                            ' the visible window.
                            For i = myAxis.indexMin To myAxis.indexMax - 1
                                e.DrawLine(myPen, myAxis.timeScreenData(i), myAxis.lines(index).yScreenData(i), myAxis.timeScreenData(i + 1), myAxis.lines(index).yScreenData(i + 1))
                            Next

                            ' Limit lines use the line's own pen set to dotted and span the
                            ' visible window; the pen is rebuilt for the next line, so the dash
                            ' style does not carry over.
                            If frmGlobal.lineShowLimitsFlag(j) = True Then 'draw limit lines if needed
                                myPen.DashStyle = Drawing2D.DashStyle.Dot
                                If myAxis.lines(index).numLimits > 0 Then
                                    For i = 0 To myAxis.lines(index).numLimits - 1
                                        e.DrawLine(myPen, myAxis.timeScreenData(myAxis.indexMin), myAxis.lines(index).limitsScreen(i), myAxis.timeScreenData(myAxis.indexMax), myAxis.lines(index).limitsScreen(i))
                                    Next
                                End If
                            End If
                        End If
                    End If
                Next

                'draw graph
                graphRect.X = CInt(myAxis.fullPlot.left)
                graphRect.Y = CInt(myAxis.fullPlot.top - 2)
                graphRect.Width = CInt(myAxis.fullPlot.width)
                graphRect.Height = CInt(myAxis.fullPlot.height + 4)
                ' Strip traces always cover every sample.
                For j = 0 To UBound(myAxis.lines)
                    If myAxis.lines(j).defined = True Then
                        If myAxis.lines(j).enable = True Then
                            myPen.Dispose()
                            myPen = New Pen(myAxis.lines(j).foreColor, myAxis.lines(j).thickness)
                            For i = 0 To UBound(myAxis.fullPlot.timeScreen) - 1
                                e.DrawLine(myPen, myAxis.fullPlot.timeScreen(i), myAxis.fullPlot.yScreen(i, j), myAxis.fullPlot.timeScreen(i + 1), myAxis.fullPlot.yScreen(i + 1, j))
                            Next
                        End If
                    End If
                Next
                ' Box on the strip from the x of indexMin to the x of indexMax, showing which part
                ' of the record the main plot shows.
                graphRect.X = CInt(myAxis.fullPlot.timeScreen(myAxis.indexMin))
                graphRect.Y = CInt(myAxis.fullPlot.top - 2)
                graphRect.Width = CInt(myAxis.fullPlot.timeScreen(myAxis.indexMax) - myAxis.fullPlot.timeScreen(myAxis.indexMin))
                graphRect.Height = CInt(myAxis.fullPlot.height + 4)
                e.DrawRectangle(axisPen, graphRect)
            End If
        End If
        ' Pens and brushes hold drawing resources, so they are disposed on each paint.
        axisPen.Dispose()
        myPen.Dispose()
        gridPen.Dispose()
        brush.Dispose()
    End Sub

    ''' <summary>
    ''' Draws each cursor as a vertical line: in the main plot only when it lies strictly inside the
    ''' visible window, with its time printed above the plot, and in the strip always. Each cursor's
    ''' timeScreen ends up holding its strip x. updateValues then refreshes the table text.
    ''' </summary>
    Private Sub DrawCursor(ByVal e As System.Drawing.Graphics)
        Dim y1, y2, x As Single
        Dim myPen1 As New Pen(myAxis.cursor(0).color, myAxis.cursor(0).thickness)
        Dim myPen2 As New Pen(myAxis.cursor(1).color, myAxis.cursor(1).thickness)
        Dim i As Integer
        Dim label As String
        Dim size As SizeF
        If okToDrawAxisFlag = True Then
            i = myAxis.cursor(0).index
            ' The strict comparison means a cursor exactly on the window edge is not drawn in the
            ' main plot.
            If i > myAxis.indexMin And i < myAxis.indexMax Then
                x = myAxis.timeScreenData(i)
                myAxis.cursor(0).timeScreen = x
                y1 = myAxis.top
                y2 = myAxis.top + myAxis.height
                e.DrawLine(myPen1, x, y1, x, y2)
                label = "(A: " & myAxis.time(i).ToString("F2") & ")"
                size = e.MeasureString(label, Me.Font)
                e.DrawString(label, Me.Font, Brushes.White, x - size.Width / 2, y1 - size.Height)
            End If
            x = myAxis.fullPlot.timeScreen(i)
            myAxis.cursor(0).timeScreen = x
            y1 = myAxis.fullPlot.top
            y2 = y1 + myAxis.fullPlot.height
            e.DrawLine(myPen1, x, y1, x, y2)

            i = myAxis.cursor(1).index
            If i > myAxis.indexMin And i < myAxis.indexMax Then
                x = myAxis.timeScreenData(i)
                myAxis.cursor(1).timeScreen = x
                y1 = myAxis.top
                y2 = myAxis.top + myAxis.height
                e.DrawLine(myPen2, x, y1, x, y2)
                label = "(B: " & myAxis.time(i).ToString("F2") & ")"
                size = e.MeasureString(label, Me.Font)
                e.DrawString(label, Me.Font, Brushes.White, x - size.Width / 2, y1 - size.Height)

            End If
            x = myAxis.fullPlot.timeScreen(i)
            myAxis.cursor(1).timeScreen = x
            y1 = myAxis.fullPlot.top
            y2 = y1 + myAxis.fullPlot.height
            e.DrawLine(myPen2, x, y1, x, y2)
            ' Refreshing the table on every paint keeps it in step with cursor moves from both the
            ' mouse and the keys.
            updateValues()
        End If
        myPen1.Dispose()
        myPen2.Dispose()
    End Sub

    Private Sub menuZoomIn_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles menuZoomIn.Click
        zoomIn()
    End Sub

    ''' <summary>
    ''' Zooms to the span between the cursors plus a tenth of that span on each side, in either
    ''' cursor order. Example: A at 250 and B at 750 give w=50 and a window of 200..800. Margins
    ''' past the record are clamped in scaleData; equal cursors give an empty window, which
    ''' scaleData resets to the whole record.
    ''' </summary>
    Private Sub zoomIn()
        Dim w As Integer
        If myAxis.cursor(0).index < myAxis.cursor(1).index Then
            w = CInt((myAxis.cursor(1).index - myAxis.cursor(0).index) / 10)
            myAxis.indexMin = myAxis.cursor(0).index - w
            myAxis.indexMax = myAxis.cursor(1).index + w
        Else
            w = CInt((myAxis.cursor(0).index - myAxis.cursor(1).index) / 10)
            myAxis.indexMin = myAxis.cursor(1).index - w
            myAxis.indexMax = myAxis.cursor(0).index + w
        End If
        computeAxis()
        Me.Refresh()
    End Sub

    ''' <summary>
    ''' Widens the window by a tenth of the record on each side, clamped to the record. Example:
    ''' 1000 samples give w=100, so 200..800 becomes 100..900.
    ''' </summary>
    Private Sub zoomOut()
        Dim indexMax As Integer
        indexMax = UBound(myAxis.time)
        Dim w As Integer = CInt(indexMax / 10)
        myAxis.indexMin = myAxis.indexMin - w
        If myAxis.indexMin < 0 Then
            myAxis.indexMin = 0
        End If
        myAxis.indexMax = myAxis.indexMax + w
        If myAxis.indexMax > indexMax Then
            myAxis.indexMax = indexMax
        End If
        computeAxis()
        Me.Refresh()
    End Sub

    ''' <summary>
    ''' Shows the whole record.
    ''' </summary>
    Private Sub zoomReset()
        myAxis.indexMin = 0
        myAxis.indexMax = UBound(myAxis.time)
        computeAxis()
        Me.Refresh()
    End Sub

    Private Sub menuZoomOut_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles menuZoomOut.Click
        zoomOut()
    End Sub

    ''' <summary>
    ''' Writes the cursor times, each channel's value at both cursors in that channel's format, and
    ''' the interval B minus A, which is negative when B is left of A. Rows of hidden channels are
    ''' filled as well.
    ''' </summary>
    Private Sub updateValues()
        Dim index As Integer
        Dim tCursorA, tCursorB As Single
        Dim j As Integer
        tCursorA = myAxis.time(myAxis.cursor(0).index)
        tCursorB = myAxis.time(myAxis.cursor(1).index)
        timeLable(1).Text = tCursorA.ToString("F2")
        timeLable(2).Text = tCursorB.ToString("F2")

        For j = 0 To UBound(myAxis.lines)
            index = myAxis.cursor(0).index
            c1Label(j).Text = myAxis.lines(j).yData(index).ToString(myAxis.lines(j).format)
            index = myAxis.cursor(1).index
            c2Label(j).Text = myAxis.lines(j).yData(index).ToString(myAxis.lines(j).format)
        Next
        footerLabel(0).Text = "Interval " & (tCursorB - tCursorA).ToString(myAxis.timeFormat) & " (sec)"
        Me.ResumeLayout()
    End Sub

    ''' <summary>
    ''' Tag gives the line index. Any checkbox change turns drawing on, and it stays on until the
    ''' next SetupWindow.
    ''' </summary>
    Private Sub myCheck_CheckChanged(ByVal sender As System.Object, ByVal e As System.EventArgs)
        Dim index As Integer = CType(CType(sender, CheckBox).Tag, Integer)
        myAxis.lines(index).enable = myCheck(index).Checked
        okToDrawAxisFlag = True
        computeAxis()
        Me.Refresh()
    End Sub

    ''' <summary>
    ''' state is Object, so Select Case compares the passed value with each code.
    ''' </summary>
    Private Sub zoom(ByVal state As Object)
        Select Case state
            Case ZOOM_IN
                zoomIn()
            Case ZOOM_OUT
                zoomOut()
            Case ZOOM_RESET
                zoomReset()
        End Select
    End Sub

    ''' <summary>
    ''' Masking with KeyCode drops modifier bits, so shifted keys match too. Left and Right move the
    ''' selected cursor one sample, clamped to the record; Tab switches the selected cursor, and
    ''' selects A when none is selected, without moving it; plus, minus and R zoom. Every key is
    ''' still passed to the base handler.
    ''' </summary>
    Protected Overrides Function ProcessCmdKey(ByRef msg As System.Windows.Forms.Message, ByVal keyData As System.Windows.Forms.Keys) As Boolean
        Dim inc As Integer
        'make function case insensitive
        Dim keyInput As Long = CLng(keyData And Keys.KeyCode)
        'Use the big values here because it looks like the rich text box is not case sensitive.
        Dim processed As Boolean = False
        Select Case keyInput
            Case Keys.Left
                processed = True
                inc = -1
            Case Keys.Right
                processed = True
                inc = 1
            Case Keys.Add
                zoom(ZOOM_IN)
            Case Keys.Oemplus
                zoom(ZOOM_IN)
            Case Keys.Subtract
                zoom(ZOOM_OUT)
            Case Keys.OemMinus
                zoom(ZOOM_OUT)
            Case Keys.R
                zoom(ZOOM_RESET)
            Case Keys.A
            Case Keys.P
                zoom(ZOOM_PREVIOUS)
            Case Keys.Tab
                processed = True
                If myAxis.cursorSelectedIndex = 0 Then
                    myAxis.cursorSelectedIndex = 1
                Else
                    myAxis.cursorSelectedIndex = 0
                End If
                inc = 0
        End Select
        If processed = True Then
            ' Arrow keys move nothing while no cursor is selected, as after a press on the strip
            ' or away from both cursors.
            If myAxis.cursorSelectedIndex > -1 Then
                myAxis.cursor(myAxis.cursorSelectedIndex).index = myAxis.cursor(myAxis.cursorSelectedIndex).index + inc
                If myAxis.cursor(myAxis.cursorSelectedIndex).index > UBound(myAxis.time) Then
                    myAxis.cursor(myAxis.cursorSelectedIndex).index = UBound(myAxis.time)
                End If
                If myAxis.cursor(myAxis.cursorSelectedIndex).index < LBound(myAxis.time) Then
                    myAxis.cursor(myAxis.cursorSelectedIndex).index = LBound(myAxis.time)
                End If
            End If
            Me.Refresh()
        End If
        Return MyBase.ProcessCmdKey(msg, keyData)
    End Function

    Private Sub menuZoomReset_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles menuZoomReset.Click
        zoomReset()
    End Sub

    Private Sub menuAdvanced_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles menuAdvanced.Click
        advancedSetup()
    End Sub

    ''' <summary>
    ''' Opens the dialog modally, then reads back each line's colour and rescale flag from lineColor
    ''' and lineRescaleFlag, recolours the checkboxes and rescales.
    ''' </summary>
    Private Sub advancedSetup()
        Dim j As Integer
        frmAdvanced.ShowDialog()
        'save advanced settings
        For j = 0 To UBound(myAxis.lines)
            myAxis.lines(j).foreColor = lineColor(j)
            myAxis.lines(j).rescaleFlag = lineRescaleFlag(j)
            myCheck(j).BackColor = lineColor(j)
        Next
        computeAxis()
        Me.Refresh()
    End Sub

    ''' <summary>
    ''' Turns the shared range on; nothing in this form turns it off again.
    ''' </summary>
    Private Sub menuMatchScale_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles menuMatchScale.Click
        matchScaleFlag = True
        computeMatchScale()
        computeAxis()
        Me.Refresh()
    End Sub

    ''' <summary>
    ''' Builds the union of the stored ranges of all enabled lines, starting from -10000 for the
    ''' maximum and 10000 for the minimum; an equal result is padded by 1 each way.
    ''' </summary>
    Private Sub computeMatchScale()
        yMaxMatch = -10000
        yMinMatch = 10000
        For i = 0 To UBound(myAxis.lines)
            If myAxis.lines(i).enable = True Then
                If myAxis.lines(i).yMax > yMaxMatch Then yMaxMatch = myAxis.lines(i).yMax
                If myAxis.lines(i).yMin < yMinMatch Then yMinMatch = myAxis.lines(i).yMin
            End If
        Next
        If yMaxMatch = yMinMatch Then
            yMaxMatch = yMaxMatch + 1
            yMinMatch = yMinMatch - 1
        End If
    End Sub

    Private Sub menuExportData_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles menuExportData.Click
        exportData()
    End Sub

    ''' <summary>
    ''' Writes a CSV file: a header of "Time (sec)" and "text unit" per column, then one row per
    ''' sample with time in F2 and each value in its channel's format. Channels appear when enabled,
    ''' or all of them when superUserFlag is set. It reads the raw dataAcqData values, not the
    ''' rounded plot copies. Cancelling the dialog writes nothing.
    ''' </summary>
    Private Sub exportData()
        Dim SWriteFile As StreamWriter
        Dim s, fileName As String
        Dim i As Integer
        Dim j As Integer

        'set filds if the file is a csv file. Otherwise record as a text file.
        Dim saveData As New SaveFileDialog
        With saveData
            .InitialDirectory = dataDirectory
            .Filter = "csv Files (*.csv)|*.csv|All Files (*.*)|*.*"
            .AddExtension = True
        End With

        If saveData.ShowDialog(Me) = Windows.Forms.DialogResult.OK Then
            fileName = saveData.FileName
            'get directory by stripping path of filename
            dataDirectory = Path.GetDirectoryName(fileName) & Path.DirectorySeparatorChar
            SWriteFile = New StreamWriter(fileName)
            'write header
            With SWriteFile
                ' Using disposes the writer when the block ends, even if a write throws.
                Using (SWriteFile)
                    s = "Time (sec)"
                    For j = 0 To UBound(dataAcqData.y)
                        If dataAcqData.y(j).enable = True Or superUserFlag = True Then
                            s = s & "," & dataAcqData.y(j).text & " " & dataAcqData.y(j).unit
                        End If
                    Next
                    SWriteFile.WriteLine(s)

                    ' The row count follows channel 0's data, so the time array and every exported
                    ' channel need at least that many samples.
                    For i = 0 To UBound(dataAcqData.y(0).data)
                        'time data is the most important so save this data all the time
                        s = dataAcqData.time(i).ToString("F2")
                        For j = 0 To UBound(dataAcqData.y)
                            If dataAcqData.y(j).enable = True Or superUserFlag = True Then
                                s = s & "," & dataAcqData.y(j).data(i).ToString(dataAcqData.y(j).format)
                            End If
                        Next
                        SWriteFile.WriteLine(s)
                    Next
                End Using
            End With
            SWriteFile.Close()
        End If
    End Sub


End Class
