' Shows live controller readings in a read-only three-row grid, where each item takes a name cell
' and the value cell to its right, with up to three status labels below it that have painted
' indicator circles. setupForm turns the numeric enable settings in frmGlobal.engineData into
' enable and skip flags on the shared frmGlobal.realTimeData items. It sizes the grid from how
' many items are enabled, then calls updateForm and moveForm. updateForm sets highlight states and
' fills the grid in two passes: names first, then values. Both passes go through drawItem, which
' moves the shared myRow/myCol cursor. Window bounds, state and open status are stored in
' frmGlobal.saveWindow at this form's window number.
#Region "Imports"
Imports System
Imports System.Drawing
Imports System.Windows.Forms
#End Region

Public Class frmData

#Region "Variables/Objects"
    ''' <summary>
    ''' True only while the constructor runs, so moveForm returns early for the setupForm call and
    ''' any Resize events raised during construction.
    ''' </summary>
    Private setupFlag As Boolean = True
    ''' <summary>
    ''' Grid cursor shared by updateForm and drawItem; myCol is the column of the current pair and
    ''' myRow cycles through rows 0 to 2.
    ''' </summary>
    Private myRow As Integer, myCol As Integer
    Private WithEvents dataGrid As New DataGridView
    Private windowNumber As Integer
    ''' <summary>
    ''' Four labels, indexes 0 to 3: label 0 is for output 1 or AFR control, 1 for output 2, 2 for
    ''' the heater, and 3 is always hidden.
    ''' </summary>
    Private myLabel(3) As Label
    Private infoLabel As Label
    Private myButton As Button
    ''' <summary>
    ''' Latch that lets only one item at a time be marked as a first transition; myButtonClick
    ''' resets it.
    ''' </summary>
    Private firstDisableFlag As Boolean
#End Region

#Region "Setup"
    ''' <summary>
    ''' Builds the grid, labels and button, then runs setupForm while setupFlag is still True, so no
    ''' layout happens until a later Resize or setupWindow.
    ''' </summary>
    Public Sub New()
        MyBase.New()
        InitializeComponent()

        'dataGrid
        dataGrid = New DataGridView
        Me.Controls.Add(Me.dataGrid)
        With dataGrid
            .ShowEditingIcon = False
            .ShowRowErrors = False
            .ShowCellToolTips = False
            .ShowCellErrors = False

            .AllowUserToAddRows = False
            .AllowUserToDeleteRows = False
            .AllowUserToResizeColumns = False
            .AllowUserToResizeRows = False

            .ColumnHeadersHeightSizeMode = DataGridViewColumnHeadersHeightSizeMode.DisableResizing
            .RowHeadersWidthSizeMode = DataGridViewRowHeadersWidthSizeMode.DisableResizing
            .ColumnHeadersBorderStyle = DataGridViewHeaderBorderStyle.Single
            .EnableHeadersVisualStyles = False

            .AutoSize = False
            .AutoSizeColumnsMode = DataGridViewAutoSizeColumnsMode.None
            .AutoSizeRowsMode = DataGridViewAutoSizeRowsMode.None
            .MultiSelect = False

            .ColumnHeadersVisible = False
            .RowHeadersVisible = False

            ' This overrides the False set a few lines above; the later assignment is the one that
            ' takes effect.
            .ShowCellToolTips = True
            .ReadOnly = True

            ' The grid always has three rows, matching drawItem's row cycle of 0, 1, 2.
            .RowCount = 3
        End With

        'System
        Me.DoubleBuffered = True
        SetStyle(ControlStyles.DoubleBuffer Or ControlStyles.AllPaintingInWmPaint, True)
        Me.Text = "Data"
        ' Index into frmGlobal.saveWindow used by every save/restore handler below.
        windowNumber = frmGlobal.frmDataWindowNumber

        'This Form
        Me.MaximizeBox = False
        Me.MinimizeBox = False
        Me.StartPosition = FormStartPosition.Manual
        Me.DoubleBuffered = True

        For i As Integer = 0 To UBound(myLabel)
            myLabel(i) = New Label
            Me.Controls.Add(myLabel(i))
            With myLabel(i)
                .AutoSize = True
                .Text = ""
            End With
        Next i

        infoLabel = New Label
        Me.Controls.Add(infoLabel)
        With infoLabel
            .AutoSize = True
            ' Shown only when setupForm computes zero columns.
            .Text = "No data to display!"     '? to avoid "no rows selected" message
            .Location = New Point(10, 10)
        End With

        myButton = New Button
        Me.Controls.Add(myButton)
        With myButton
            .AutoSize = True
            .Text = "Clear Yellow Block"
            AddHandler .Click, AddressOf myButtonClick
            ' Stays hidden until drawItem paints a yellow name cell.
            .Visible = False
        End With

        setupForm()
        ' Cleared only after the first setupForm, so moveForm starts doing layout from here on.
        setupFlag = False
    End Sub

    ''' <summary>
    ''' Clears the yellow marks: it resets the latch and firstTransitionFlag on each item that
    ''' updateForm passes to checkForTransition. The next updateForm redraws the names in normal
    ''' label colors.
    ''' </summary>
    Public Sub myButtonClick(ByVal sender As [Object], ByVal e As EventArgs)
        myButton.Visible = False
        firstDisableFlag = False

        frmGlobal.realTimeData.tps.firstTransitionFlag = False
        frmGlobal.realTimeData.map.firstTransitionFlag = False
        frmGlobal.realTimeData.pressure.firstTransitionFlag = False
        frmGlobal.realTimeData.lambda.firstTransitionFlag = False
        frmGlobal.realTimeData.rpm.firstTransitionFlag = False
        frmGlobal.realTimeData.speed.firstTransitionFlag = False
        For i As Integer = 0 To UBound(frmGlobal.realTimeData.solenoidGear)
            frmGlobal.realTimeData.solenoidGear(i).firstTransitionFlag = False
        Next
        For i As Integer = 0 To UBound(frmGlobal.realTimeData.solenoidArm)
            frmGlobal.realTimeData.solenoidArm(i).firstTransitionFlag = False
        Next
    End Sub

    ''' <summary>
    ''' Copies configuration into realTimeData enable/skip flags, tallies the grid slots needed, and
    ''' rebuilds the grid's columns and base colors before redrawing and laying out.
    ''' </summary>
    Public Sub setupForm()
        Dim itemCount As Integer
        Dim newColCount As Integer

        ' A setting greater than zero counts as enabled; zero or a negative value disables the
        ' item.
        If (frmGlobal.engineData.tpsEnable > 0) Then
            frmGlobal.realTimeData.tps.enable = True
        Else
            frmGlobal.realTimeData.tps.enable = False
        End If
        If (frmGlobal.engineData.rpmEnable > 0) Then
            frmGlobal.realTimeData.rpm.enable = True
        Else
            frmGlobal.realTimeData.rpm.enable = False
        End If
        If (frmGlobal.engineData.mapEnable > 0) Then
            frmGlobal.realTimeData.map.enable = True
        Else
            frmGlobal.realTimeData.map.enable = False
        End If
        If (frmGlobal.engineData.pressureEnable > 0) Then
            frmGlobal.realTimeData.pressure.enable = True
        Else
            frmGlobal.realTimeData.pressure.enable = False
        End If
        If (frmGlobal.engineData.lambdaEnable > 0) Then
            frmGlobal.realTimeData.lambda.enable = True
        Else
            frmGlobal.realTimeData.lambda.enable = False
        End If
        If (frmGlobal.engineData.speedEnable > 0) Then
            frmGlobal.realTimeData.speed.enable = True
        Else
            frmGlobal.realTimeData.speed.enable = False
        End If
        If (frmGlobal.engineData.waterMethControl.enable > 0) Then
            frmGlobal.realTimeData.waterMethPercent.enable = True
        Else
            frmGlobal.realTimeData.waterMethPercent.enable = False
        End If
        ' Wheelie control enables two items, which is why the tally below adds 2 for it.
        If (frmGlobal.engineData.wheelieControl.enable > 0) Then
            frmGlobal.realTimeData.wheeliePercent.enable = True
            frmGlobal.realTimeData.wheelieVolt.enable = True
        Else
            frmGlobal.realTimeData.wheeliePercent.enable = False
            frmGlobal.realTimeData.wheelieVolt.enable = False
        End If

        For i As Integer = 0 To 2
            If (frmGlobal.engineData.user(i).enable > 0) Then
                frmGlobal.realTimeData.userAnalog(i).enable = True
            Else
                frmGlobal.realTimeData.userAnalog(i).enable = False
            End If
        Next i

        ' UBound on the two-dimensional stage array gives the upper bound of the stage dimension;
        ' tuneIndex selects the tune in the second dimension.
        For i As Integer = 0 To UBound(frmGlobal.engineData.stage)
            If (frmGlobal.engineData.stage(i, frmGlobal.engineData.tuneIndex).enable > 0) Then
                ' An enabled stage adds three items: percent, arm and gear. A skipped arm or gear
                ' still takes a grid cell, because drawItem advances the cursor for every enabled
                ' item.
                frmGlobal.realTimeData.solenoidPercent(i).enable = True
                frmGlobal.realTimeData.solenoidArm(i).enable = True
                frmGlobal.realTimeData.solenoidGear(i).enable = True
                If (frmGlobal.engineData.stage(i, frmGlobal.engineData.tuneIndex).armType = frmGlobal.ARM_TYPE_NOTHING) Then
                    frmGlobal.realTimeData.solenoidArm(i).skipFlag = True
                Else
                    frmGlobal.realTimeData.solenoidArm(i).skipFlag = False
                End If

                If (frmGlobal.engineData.stage(i, frmGlobal.engineData.tuneIndex).firstGearEnable > 0) Then
                    frmGlobal.realTimeData.solenoidGear(i).skipFlag = False
                Else
                    frmGlobal.realTimeData.solenoidGear(i).skipFlag = True
                End If
            Else
                frmGlobal.realTimeData.solenoidPercent(i).enable = False
                frmGlobal.realTimeData.solenoidGear(i).enable = False
                frmGlobal.realTimeData.solenoidArm(i).enable = False
            End If
        Next i

        ' The tally has to be at least the number of enabled items that updateForm draws;
        ' otherwise drawItem would address columns past ColumnCount.
        itemCount = 0
        If (frmGlobal.realTimeData.solenoidPercent(0).enable = True) Then
            itemCount += 3
        End If
        If (frmGlobal.realTimeData.solenoidPercent(1).enable = True) Then
            itemCount += 3
        End If
        If (frmGlobal.realTimeData.solenoidPercent(2).enable = True) Then
            itemCount += 3
        End If
        If (frmGlobal.realTimeData.solenoidPercent(3).enable = True) Then
            itemCount += 3
        End If
        If (frmGlobal.realTimeData.solenoidPercent(4).enable = True) Then
            itemCount += 3
        End If
        If (frmGlobal.realTimeData.userAnalog(0).enable = True) Then
            itemCount += 1
        End If
        If (frmGlobal.realTimeData.userAnalog(1).enable = True) Then
            itemCount += 1
        End If
        If (frmGlobal.realTimeData.userAnalog(2).enable = True) Then
            itemCount += 1
        End If

        If (frmGlobal.realTimeData.map.enable = True) Then
            itemCount += 1
        End If
        If (frmGlobal.realTimeData.pressure.enable = True) Then
            itemCount += 1
        End If
        If (frmGlobal.realTimeData.lambda.enable = True) Then
            itemCount += 1
        End If
        If (frmGlobal.realTimeData.speed.enable = True) Then
            itemCount += 1
        End If
        If (frmGlobal.realTimeData.tps.enable = True) Then
            itemCount += 1
        End If
        If (frmGlobal.realTimeData.rpm.enable = True) Then
            itemCount += 1
        End If
        If (frmGlobal.realTimeData.waterMethPercent.enable = True) Then
            itemCount += 1
        End If
        If (frmGlobal.realTimeData.wheeliePercent.enable = True) Then
            itemCount += 2
        End If
        Debug.Print("itemCount " & itemCount)

        ' Each column pair holds three items, so the column count is 2 × ceil(itemCount / 3). For
        ' example, 10 items gives 8 columns, four pairs, and the last pair holds one item. Over 27
        ' shows a message, and newColCount keeps its default of 0.
        Select Case itemCount
            Case 0
                newColCount = 0
            Case 1 To 3
                newColCount = 2
            Case 4 To 6
                newColCount = 4
            Case 7 To 9
                newColCount = 6
            Case 10 To 12
                newColCount = 8
            Case 13 To 15
                newColCount = 10
            Case 16 To 18
                newColCount = 12
            Case 19 To 21
                newColCount = 14
            Case 22 To 24
                newColCount = 16
            Case 25 To 27
                newColCount = 18
            Case Else
                MsgBox("frmData: Fix this")
        End Select
        If (newColCount = 0) Then
            infoLabel.Visible = True
        Else
            infoLabel.Visible = False
        End If

        With dataGrid
            .RowCount = 3       'This needs to be defined BEFORE your user defined methods!
            .ColumnCount = newColCount

            ' Columns must be made non-sortable one by one after ColumnCount creates them.
            For i As Integer = 0 To .ColumnCount - 1
                .Columns(i).SortMode = DataGridViewColumnSortMode.NotSortable
            Next i

            .ColumnHeadersDefaultCellStyle.Alignment = DataGridViewContentAlignment.MiddleCenter
            .RowHeadersDefaultCellStyle.Alignment = DataGridViewContentAlignment.MiddleRight

            For COL As Integer = 0 To .ColumnCount - 1
                For ROW As Integer = 0 To .RowCount - 1
                    dataGrid(COL, ROW).Style.Alignment = DataGridViewContentAlignment.MiddleCenter
                Next
            Next

            ' Every cell in each name/value pair starts in label colors. drawItem then restyles
            ' the cells that hold items, and unused cells keep this style.
            For x As Integer = 0 To .ColumnCount - 2 Step 2
                For y As Integer = 0 To .RowCount - 1
                    dataGrid(x, y).Style.ForeColor = frmGlobal.foreColorLabel
                    dataGrid(x, y).Style.BackColor = frmGlobal.backColorLabel

                    dataGrid(x + 1, y).Style.ForeColor = frmGlobal.foreColorLabel
                    dataGrid(x + 1, y).Style.BackColor = frmGlobal.backColorLabel
                Next y
            Next x
        End With

        ' updateForm has to run before moveForm because the label widths, which set label spacing,
        ' depend on the text updateForm writes.
        updateForm()
        moveForm()
    End Sub
#End Region

#Region "Update Form"
    ''' <summary>
    ''' Runs before the caller sets highlight to False, so data.highlight still holds the previous
    ''' update's value. A drop from True marks the item only if no other item is latched. ByRef
    ''' makes the flag land in the shared realTimeData item.
    ''' </summary>
    Public Sub checkForTransition(ByRef data As realTimeDataSubType)
        If (data.highlight = True) Then
            If (firstDisableFlag = False) Then
                data.firstTransitionFlag = True
                firstDisableFlag = True
            End If
        End If
    End Sub

    ''' <summary>
    ''' Recomputes highlights, then writes names and values into the grid and refreshes the status
    ''' labels on every call.
    ''' </summary>
    Public Sub updateForm()
        With dataGrid
            For row As Integer = 0 To .RowCount - 1
                For col As Integer = 0 To .ColumnCount - 1
                    ' Only the values are cleared here; drawItem rewrites the styles of the cells
                    ' it fills.
                    .Item(col, row).Value = ""
                Next
            Next
        End With

        'COMPUTER ORDER BELOW
        myRow = -1
        myCol = -2

        ' Sensor items are highlighted by validFlag; the solenoid items below use cal > 0 instead.
        If (frmGlobal.realTimeData.map.validFlag > 0) Then
            frmGlobal.realTimeData.map.highlight = True
        Else
            checkForTransition(frmGlobal.realTimeData.map)
            frmGlobal.realTimeData.map.highlight = False
        End If
        If (frmGlobal.realTimeData.pressure.validFlag > 0) Then
            frmGlobal.realTimeData.pressure.highlight = True
        Else
            checkForTransition(frmGlobal.realTimeData.pressure)
            frmGlobal.realTimeData.pressure.highlight = False
        End If
        If (frmGlobal.realTimeData.tps.validFlag > 0) Then
            frmGlobal.realTimeData.tps.highlight = True
        Else
            checkForTransition(frmGlobal.realTimeData.tps)
            frmGlobal.realTimeData.tps.highlight = False
        End If
        If (frmGlobal.realTimeData.lambda.validFlag > 0) Then
            frmGlobal.realTimeData.lambda.highlight = True
        Else
            checkForTransition(frmGlobal.realTimeData.lambda)
            frmGlobal.realTimeData.lambda.highlight = False
        End If
        If (frmGlobal.realTimeData.rpm.validFlag > 0) Then
            frmGlobal.realTimeData.rpm.highlight = True
        Else
            checkForTransition(frmGlobal.realTimeData.rpm)
            frmGlobal.realTimeData.rpm.highlight = False
        End If
        If (frmGlobal.realTimeData.speed.validFlag > 0) Then
            frmGlobal.realTimeData.speed.highlight = True
        Else
            checkForTransition(frmGlobal.realTimeData.speed)
            frmGlobal.realTimeData.speed.highlight = False
        End If

        For i As Integer = 0 To UBound(frmGlobal.realTimeData.solenoidArm)
            If (frmGlobal.realTimeData.solenoidArm(i).cal > 0) Then
                frmGlobal.realTimeData.solenoidArm(i).highlight = True
            Else
                checkForTransition(frmGlobal.realTimeData.solenoidArm(i))
                frmGlobal.realTimeData.solenoidArm(i).highlight = False
            End If

            If (frmGlobal.realTimeData.solenoidGear(i).cal > 0) Then
                frmGlobal.realTimeData.solenoidGear(i).highlight = True
            Else
                checkForTransition(frmGlobal.realTimeData.solenoidGear(i))
                frmGlobal.realTimeData.solenoidGear(i).highlight = False
            End If

            ' Percent items are never passed to checkForTransition, so they can never turn yellow.
            If (frmGlobal.realTimeData.solenoidPercent(i).cal > 0) Then
                frmGlobal.realTimeData.solenoidPercent(i).highlight = True
            Else
                frmGlobal.realTimeData.solenoidPercent(i).highlight = False
            End If
        Next

        ' On a single controller, stage 1's items are turned off on every update, overriding
        ' setupForm, so they take no grid cells. Otherwise only the percent item's skip flag is
        ' cleared here.
        If (frmGlobal.engineData.controllerType = frmGlobal.CONTROLLER_TYPE_SINGLE) Then
            frmGlobal.realTimeData.solenoidArm(1).skipFlag = True
            frmGlobal.realTimeData.solenoidArm(1).enable = False
            frmGlobal.realTimeData.solenoidPercent(1).skipFlag = True
            frmGlobal.realTimeData.solenoidPercent(1).enable = False
            frmGlobal.realTimeData.solenoidGear(1).skipFlag = True
            frmGlobal.realTimeData.solenoidGear(1).enable = False
        Else
            frmGlobal.realTimeData.solenoidPercent(1).skipFlag = False
        End If

        'DRAW ITEMS TO MOVE TO TOP
        For i As Integer = 0 To UBound(frmGlobal.realTimeData.solenoidPercent)
            ' Name pass. The sequence of drawItem calls decides where each item goes, and the
            ' value pass below must repeat it exactly, because both passes walk the same cursor.
            drawItem(frmGlobal.realTimeData.solenoidPercent(i), True)
            drawItem(frmGlobal.realTimeData.solenoidArm(i), True)
            drawItem(frmGlobal.realTimeData.solenoidGear(i), True)
        Next
        drawItem(frmGlobal.realTimeData.rpm, True)
        drawItem(frmGlobal.realTimeData.tps, True)
        drawItem(frmGlobal.realTimeData.map, True)
        drawItem(frmGlobal.realTimeData.pressure, True)
        drawItem(frmGlobal.realTimeData.lambda, True)
        drawItem(frmGlobal.realTimeData.speed, True)
        drawItem(frmGlobal.realTimeData.waterMethPercent, True)
        drawItem(frmGlobal.realTimeData.wheeliePercent, True)
        drawItem(frmGlobal.realTimeData.wheelieVolt, True)
        drawItem(frmGlobal.realTimeData.userAnalog(0), True)
        drawItem(frmGlobal.realTimeData.userAnalog(1), True)
        drawItem(frmGlobal.realTimeData.userAnalog(2), True)

        'draw the remaining items 
        myRow = -1
        ' Starting at -1 puts the first item's value in column 1, one column right of its name,
        ' and keeps each value beside its name.
        myCol = -1

        ' Percent item 4 shows stages 0 and 1 together. For example, cal values 12.34 and 5 give
        ' "12.3%  (5.0%)". drawItem uses this text when item 4's own cal is above zero and
        ' offString otherwise.
        frmGlobal.realTimeData.solenoidPercent(4).onString = frmGlobal.realTimeData.solenoidPercent(0).cal.ToString("F1") & "%  (" & frmGlobal.realTimeData.solenoidPercent(1).cal.ToString("F1") & "%)"
        frmGlobal.realTimeData.solenoidPercent(4).offString = "0.0% (0.0%)"

        For i As Integer = 0 To UBound(frmGlobal.realTimeData.solenoidPercent)
            drawItem(frmGlobal.realTimeData.solenoidPercent(i), False)
            drawItem(frmGlobal.realTimeData.solenoidArm(i), False)
            drawItem(frmGlobal.realTimeData.solenoidGear(i), False)
        Next
        drawItem(frmGlobal.realTimeData.rpm, False)
        drawItem(frmGlobal.realTimeData.tps, False)
        drawItem(frmGlobal.realTimeData.map, False)
        drawItem(frmGlobal.realTimeData.pressure, False)
        drawItem(frmGlobal.realTimeData.lambda, False)
        drawItem(frmGlobal.realTimeData.speed, False)
        drawItem(frmGlobal.realTimeData.waterMethPercent, False)
        drawItem(frmGlobal.realTimeData.wheeliePercent, False)
        drawItem(frmGlobal.realTimeData.wheelieVolt, False)
        drawItem(frmGlobal.realTimeData.userAnalog(0), False)
        drawItem(frmGlobal.realTimeData.userAnalog(1), False)
        drawItem(frmGlobal.realTimeData.userAnalog(2), False)

        '*******
        '* ALS *
        '*******
        If (frmGlobal.engineData.stage(0, frmGlobal.engineData.tuneIndex).enable > 0) Or (frmGlobal.engineData.stage(4, frmGlobal.engineData.tuneIndex).enable > 0) Then
            ' Stage 0 takes precedence for the label text when both stage 0 and stage 4 are
            ' enabled.
            myLabel(0).Visible = True
            If (frmGlobal.engineData.stage(0, frmGlobal.engineData.tuneIndex).enable > 0) Then
                myLabel(0).Text = "Output #1 Retard "
                If (frmGlobal.engineData.stage(0, frmGlobal.engineData.tuneIndex).rampType = frmGlobal.RAMP_TYPE_TIME) Then
                    ' The F2 format shows the ramp time in seconds to two decimals.
                    myLabel(0).Text &= " (Time " & frmGlobal.realTimeData.solenoidTime(0).ToString("F2") & " sec)"
                End If
            Else
                myLabel(0).Text = "AFR Control Retard "
                If (frmGlobal.engineData.stage(4, frmGlobal.engineData.tuneIndex).rampType = frmGlobal.RAMP_TYPE_TIME) Then
                    myLabel(0).Text &= " (Time " & frmGlobal.realTimeData.solenoidTime(4).ToString("F2") & " sec)"
                End If
            End If
        Else
            myLabel(0).Visible = False
            myLabel(0).Text = ""
        End If

        '*********
        '* ALS 2 *
        '*********
        If (frmGlobal.engineData.stage(1, frmGlobal.engineData.tuneIndex).enable > 0) Then
            If (frmGlobal.engineData.controllerType = frmGlobal.CONTROLLER_TYPE_SINGLE) Then    'arm can't go off on diode boards
                myLabel(1).Visible = False
                myLabel(1).Text = ""
            Else
                myLabel(1).Visible = True
            End If
            ' The text is set even when the label is hidden, replacing the blank assigned just
            ' above.
            myLabel(1).Text = "Output #2 Retard "
            If (frmGlobal.engineData.stage(1, frmGlobal.engineData.tuneIndex).rampType = frmGlobal.RAMP_TYPE_TIME) Then
                myLabel(1).Text &= " (Time " & frmGlobal.realTimeData.solenoidTime(1).ToString("F2") & " sec)"
            End If
        Else
            myLabel(1).Visible = False
            myLabel(1).Text = ""
        End If

        '**********
        '* Heater *
        '**********
        If (frmGlobal.engineData.heaterEnable > 0) Then
            myLabel(2).Visible = True
            myLabel(2).Text = "Heater "
        Else
            myLabel(2).Visible = False
            myLabel(2).Text = ""
        End If

        ' Label 3 is always hidden and empty, though moveForm still positions it.
        myLabel(3).Visible = False
        myLabel(3).Text = ""

        ' The repaint triggers OnPaint, which draws the indicator circles next to the labels just
        ' updated.
        Me.Refresh()
    End Sub

    ''' <summary>
    ''' Places one item at the cursor. Disabled items are ignored and do not move it. Rows go 0, 1,
    ''' 2 and then wrap to row 0 of the next pair (myCol + 2). The starting row of -1 sends the
    ''' first enabled item into the wrap branch.
    ''' </summary>
    Private Sub drawItem(ByVal data As realTimeDataSubType, ByVal drawNameFlag As Boolean)
        If (data.enable = True) Then
            If (myRow = 0) Then
                myRow = 1
            ElseIf (myRow = 1) Then
                myRow = 2
            Else
                myRow = 0
                myCol += 2
            End If

            ' A skipped item keeps its slot but shows a blank cell in label colors.
            If (data.skipFlag = True) Then
                dataGrid(myCol, myRow).Value = ""
                dataGrid(myCol, myRow).Style.ForeColor = frmGlobal.foreColorLabel
                dataGrid(myCol, myRow).Style.BackColor = frmGlobal.backColorLabel
            Else
                ' Name pass: the name turns yellow if the item is latched as the first transition,
                ' and the button appears so the user can clear it.
                If (drawNameFlag = True) Then
                    dataGrid(myCol, myRow).Value = data.name
                    If (data.firstTransitionFlag = True) Then
                        dataGrid(myCol, myRow).Style.ForeColor = Color.Black
                        dataGrid(myCol, myRow).Style.BackColor = Color.Yellow
                        myButton.Visible = True
                    Else
                        dataGrid(myCol, myRow).Style.ForeColor = frmGlobal.foreColorLabel
                        dataGrid(myCol, myRow).Style.BackColor = frmGlobal.backColorLabel
                    End If
                Else
                    ' Without onString, the value is cal formatted with formatStr plus the unit.
                    ' Otherwise the cell shows onString when cal > 0 and offString when it is not.
                    If (data.onString = "") Then
                        dataGrid(myCol, myRow).Value = Format(data.cal, data.formatStr) & " " & data.unitStr
                    Else
                        If (data.cal > 0) Then
                            dataGrid(myCol, myRow).Value = data.onString
                        Else
                            dataGrid(myCol, myRow).Value = data.offString
                        End If
                    End If

                    ' The error colors win over highlighting. A highlighted item without an error
                    ' turns lime, and any other item gets the normal data colors.
                    If (data.highlight = True) Then
                        If (data.errorFlag = True) Then
                            dataGrid(myCol, myRow).Style.ForeColor = frmGlobal.foreColorError
                            dataGrid(myCol, myRow).Style.BackColor = frmGlobal.backColorError
                        Else
                            dataGrid(myCol, myRow).Style.ForeColor = Color.Black
                            dataGrid(myCol, myRow).Style.BackColor = Color.Lime
                        End If
                    Else
                        If (data.errorFlag = True) Then
                            dataGrid(myCol, myRow).Style.ForeColor = frmGlobal.foreColorError
                            dataGrid(myCol, myRow).Style.BackColor = frmGlobal.backColorError
                        Else
                            dataGrid(myCol, myRow).Style.ForeColor = frmGlobal.foreColorData
                            dataGrid(myCol, myRow).Style.BackColor = frmGlobal.backColorData
                        End If
                    End If
                End If
            End If
        End If
    End Sub

    ''' <summary>
    ''' Sizes the grid to three rows across the client width, gives every column the same clamped
    ''' width, and lines up the status labels and button beneath it.
    ''' </summary>
    Private Sub moveForm()
        Dim dataGridHeight As Single, colWidth As Single

        If (setupFlag = True) Then Exit Sub

        With dataGrid
            If (.ColumnCount > 1) Then
                ' Three rows, each with 2 extra pixels. A row height of 22 gives 72.
                dataGridHeight = (.Rows(0).Height + 2) * 3
                dataGrid.Visible = True
            Else
                dataGridHeight = 10
                dataGrid.Visible = False
            End If

            .Location = New Point(1, 1)
            .Size = New Point(ClientSize.Width - 2, dataGridHeight)

            ' The width is shared equally among the columns after taking one pixel per column off
            ' the total. For example, 798 pixels and 6 columns give 132. The result is clamped to
            ' 75 to 200.
            colWidth = ((.Size.Width - .ColumnCount) / .ColumnCount)
            If (colWidth < 75) Then colWidth = 75
            If (colWidth > 200) Then colWidth = 200
            For i As Integer = 0 To .ColumnCount - 1
                .Columns(i).Width = colWidth
            Next i
        End With

        ' The labels run left to right with 50-pixel gaps, leaving room for the circle that
        ' OnPaint draws 5 pixels to the left of each label.
        myLabel(0).Location = New Point(30, dataGrid.Height + 10)
        myLabel(1).Location = New Point(myLabel(0).Right + 50, dataGrid.Height + 10)
        myLabel(2).Location = New Point(myLabel(1).Right + 50, dataGrid.Height + 10)
        myLabel(3).Location = New Point(myLabel(2).Right + 50, dataGrid.Height + 10)

        ' The button sits at the right, under the grid.
        myButton.Location = New Point(dataGrid.Right - myButton.Width - 5, dataGrid.Bottom + 5)
    End Sub
#End Region

#Region "Save/Restore Window"
    ''' <summary>
    ''' Tells frmGlobal which window has focus; Deactivate below resets it to 0.
    ''' </summary>
    Private Sub frmStage_Activated(ByVal sender As Object, ByVal e As EventArgs) Handles Me.Activated
        frmGlobal.windowWithFocus = frmGlobal.frmDataWindowNumber
    End Sub

    Private Sub frmStage_Deactivate(ByVal sender As Object, ByVal e As EventArgs) Handles Me.Deactivate
        frmGlobal.windowWithFocus = 0
    End Sub

    ''' <summary>
    ''' Only a user close marks the window as closed, but the window state is always saved. When
    ''' overrideDisposeFlag is set, the close is cancelled and the form is just hidden, so the same
    ''' instance can be shown again through setupWindow.
    ''' </summary>
    Private Sub frmStage_FormClosing(ByVal sender As Object, ByVal e As FormClosingEventArgs) Handles Me.FormClosing
        If (e.CloseReason = CloseReason.UserClosing) Then
            frmGlobal.saveWindow(windowNumber).open = False 'This form is setup so that once you close it, it must be reopened from the menu.
        End If
        frmGlobal.saveWindow(windowNumber).windowState = Me.WindowState

        If (frmGlobal.overrideDisposeFlag = True) Then
            e.Cancel = True     'This form is setup so that once you close it, it must be reopened from the menu.
            Me.Visible = False
        End If
    End Sub

    ''' <summary>
    ''' Marks the window open and restores its saved bounds (only in the Normal state) and then its
    ''' window state. If that throws, all window positions are reset. It finishes with setupForm,
    ''' which can now do layout because setupFlag is False.
    ''' </summary>
    Public Sub setupWindow()
        frmGlobal.saveWindow(windowNumber).open = True

        If (Me.WindowState = FormWindowState.Normal) Then
            Me.Top = frmGlobal.saveWindow(windowNumber).top
            Me.Left = frmGlobal.saveWindow(windowNumber).left
            Me.Width = frmGlobal.saveWindow(windowNumber).width
            Me.Height = frmGlobal.saveWindow(windowNumber).height
        End If
        Try
            Me.WindowState = frmGlobal.saveWindow(windowNumber).windowState
            Me.Visible = True
        Catch
            frmGlobal.resetWindowPositions()
        End Try
        setupForm()
    End Sub

    ''' <summary>
    ''' Bounds are saved only in the Normal state, so maximized or minimized sizes never overwrite
    ''' the restorable ones.
    ''' </summary>
    Public Sub SaveFormPosition()
        If (WindowState = FormWindowState.Normal) Then
            frmGlobal.saveWindow(windowNumber).top = Me.Top
            frmGlobal.saveWindow(windowNumber).left = Me.Left
            frmGlobal.saveWindow(windowNumber).width = Me.Width
            frmGlobal.saveWindow(windowNumber).height = Me.Height
        End If
    End Sub

    ''' <summary>
    ''' Ignored during construction because moveForm checks setupFlag.
    ''' </summary>
    Private Sub frmData_Resize(ByVal sender As Object, ByVal e As EventArgs) Handles Me.Resize
        moveForm()
    End Sub

    ''' <summary>
    ''' Saves the position once, when the drag ends, not on every Resize step.
    ''' </summary>
    Private Sub frmStage_ResizeEnd(ByVal sender As Object, ByVal e As EventArgs) Handles Me.ResizeEnd
        SaveFormPosition()
        Me.Refresh()
    End Sub

    ''' <summary>
    ''' Making the selection colors match the cell colors keeps the lime, yellow and error colors
    ''' visible on the selected cell.
    ''' </summary>
    Private Sub dataGrid_CellFormatting(ByVal sender As Object, ByVal e As DataGridViewCellFormattingEventArgs) Handles dataGrid.CellFormatting
        e.CellStyle.SelectionBackColor = e.CellStyle.BackColor
        e.CellStyle.SelectionForeColor = e.CellStyle.ForeColor
    End Sub
#End Region

#Region "Update Graphics Only"
    ''' <summary>
    ''' Repaints the form so the indicator circles match the current digital states; grid values are
    ''' left unchanged.
    ''' </summary>
    Public Sub updateDigital()
        Me.Refresh()
    End Sub

    ''' <summary>
    ''' Draws a circle to the left of each active status label. Its diameter equals the label
    ''' height; it is lime when the output is on and gray when it is off. The enable conditions
    ''' match those updateForm uses for the labels.
    ''' </summary>
    Protected Overrides Sub OnPaint(ByVal e As PaintEventArgs)
        Dim s As Single, x As Single, y As Single, offset As Single = 5

        If (frmGlobal.engineData.stage(0, frmGlobal.engineData.tuneIndex).enable > 0) Or (frmGlobal.engineData.stage(4, frmGlobal.engineData.tuneIndex).enable > 0) Then
            s = myLabel(0).Height
            x = myLabel(0).Left - s - offset
            y = myLabel(0).Top
            ' The first indicator is lit when either output 0 or output 4 is on, since that label
            ' stands for stage 0 or stage 4.
            If (frmGlobal.realTimeData.solenoidDigitalOut(0) > 0) Or (frmGlobal.realTimeData.solenoidDigitalOut(4) > 0) Then
                e.Graphics.FillEllipse(Brushes.Lime, x, y, s, s)
                e.Graphics.DrawEllipse(Pens.Black, x, y, s, s)
            Else
                e.Graphics.FillEllipse(Brushes.Gray, x, y, s, s)
                e.Graphics.DrawEllipse(Pens.Black, x, y, s, s)
            End If
        End If

        If (frmGlobal.engineData.stage(1, frmGlobal.engineData.tuneIndex).enable > 0) Then
            s = myLabel(1).Height
            x = myLabel(1).Left - s - offset
            y = myLabel(1).Top
            If (frmGlobal.realTimeData.solenoidDigitalOut(1) > 0) Then
                e.Graphics.FillEllipse(Brushes.Lime, x, y, s, s)
                e.Graphics.DrawEllipse(Pens.Black, x, y, s, s)
            Else
                e.Graphics.FillEllipse(Brushes.Gray, x, y, s, s)
                e.Graphics.DrawEllipse(Pens.Black, x, y, s, s)
            End If
        End If

        If (frmGlobal.engineData.heaterEnable > 0) Then
            s = myLabel(2).Height
            x = myLabel(2).Left - s - offset
            y = myLabel(2).Top
            If (frmGlobal.realTimeData.heaterState > 0) Then
                e.Graphics.FillEllipse(Brushes.Lime, x, y, s, s)
                e.Graphics.DrawEllipse(Pens.Black, x, y, s, s)
            Else
                e.Graphics.FillEllipse(Brushes.Gray, x, y, s, s)
                e.Graphics.DrawEllipse(Pens.Black, x, y, s, s)
            End If
        End If

        ' The base call raises the Paint event for any other handlers.
        MyBase.OnPaint(e)
    End Sub
#End Region

End Class
