' Builds and runs a tabbed settings window that shows and edits the sensor setup held in
' frmGlobal.engineData: RPM, throttle position, MAP, N2O pressure, lambda/AFR, vehicle speed,
' controller output types and three user analog inputs. The constructor and setupForm create most
' input boxes and labels in code, move the designer frames onto tab pages, and call loadData,
' which converts stored ECU units into display units and fills the controls. Edits flow the other
' way: each LostFocus, CheckedChanged or SelectedIndexChanged handler converts the entry back,
' stores it in engineData only when it differs, and sends it with com.writeConfig or
' com.writeUser. The shared setupFlag is True while the form fills its own controls, so the
' handlers ignore those programmatic changes, and moveForm does all positioning on resize and from
' setupWindow.
Option Explicit On

Public Class frmConfig
    ''' <summary>
    ''' setupTab creates this control again. Because the field is WithEvents, the Handles clause on
    ''' configTab_DrawItem follows whichever instance the field holds, so the replacement still gets
    ''' its tabs drawn.
    ''' </summary>
    Private WithEvents configTabControl As New System.Windows.Forms.TabControl

    ''' <summary>
    ''' Pages built in setupTab, each holding one designer frame. moveForm and setupEnables reach
    ''' the controls through the frames, not through these pages.
    ''' </summary>
    Dim ctrlTab, rpmTab, tpsTab, mapTab, lambdaTab, speedTab, pressureTab As System.Windows.Forms.TabPage
    ''' <summary>
    ''' Three pages, indexes 0 to 2, one for each user input. moveForm sizes each user frame from
    ''' the height of its page.
    ''' </summary>
    Dim userTab(2) As Windows.Forms.TabPage

    ''' <summary>
    ''' Index into frmGlobal.saveWindow, copied from frmConfigWindowNumber in the constructor. The
    ''' open flag, position and window state of this form are saved under it.
    ''' </summary>
    Dim windowNumber As Integer

    ''' <summary>
    ''' True while the form fills its own controls. Every edit handler returns at once while it is
    ''' set, so assigning Text, Checked or SelectedIndex from engineData neither writes back nor
    ''' sends the configuration. It starts True so the constructor's setup runs guarded, and
    ''' loadData raises it for its own duration. moveForm and the tab drawing also skip their work
    ''' while it is set.
    ''' </summary>
    Dim setupFlag As Boolean = True

    ''' <summary>
    ''' Five boxes, 0 to 4, because VB array bounds are inclusive: the calibration at 0.5 V and at
    ''' 4.5 V, disable-below, disable-above, and the out-of-range ignore time.
    ''' </summary>
    Dim mapText(4) As MyTextBox
    ''' <summary>
    ''' Eleven labels. 0 to 4 caption the rows, 5 to 9 sit to the right of box k - 5 and show its
    ''' unit, and 10 is a hidden "Channel" label.
    ''' </summary>
    Dim mapLabel(10) As Label

    ''' <summary>
    ''' Same five-row layout as the MAP boxes, for the N2O pressure sensor.
    ''' </summary>
    Dim pressureText(4) As MyTextBox
    ''' <summary>
    ''' Same eleven-label layout as mapLabel: row captions, unit labels beside box k - 5, and a
    ''' hidden Channel label.
    ''' </summary>
    Dim pressureLabel(10) As Label

    ''' <summary>
    ''' Four boxes: closed-throttle voltage, open-throttle voltage, arm percentage and ignore time.
    ''' </summary>
    Dim tpsText(3) As MyTextBox
    ''' <summary>
    ''' Nine labels. 0 to 3 are captions, 4 to 7 are units beside box k - 4, and 8 is a hidden
    ''' Channel label.
    ''' </summary>
    Dim tpsLabel(8) As Label

    ''' <summary>
    ''' Four boxes: disable-below RPM, disable-above RPM, ignore time and activation delay.
    ''' </summary>
    Dim rpmText(3) As MyTextBox
    ''' <summary>
    ''' Eight labels. 0 to 3 are captions and 4 to 7 are units beside box k - 4.
    ''' </summary>
    Dim rpmLabel(7) As Label

    ''' <summary>
    ''' Five boxes: lambda at 5 V, lambda at 0 V, disable-below, disable-above and ignore time.
    ''' </summary>
    Dim lambdaText(4) As MyTextBox
    ''' <summary>
    ''' Eleven labels laid out as in mapLabel. Only 7 and 8, beside the range boxes, follow the
    ''' display units.
    ''' </summary>
    Dim lambdaLabel(10) As Label

    ''' <summary>
    ''' Four boxes: pulses per distance, disable-below speed, disable-above speed and ignore time.
    ''' </summary>
    Dim speedText(3) As MyTextBox
    ''' <summary>
    ''' Eight labels. 0 to 3 are captions and 4 to 7 sit beside box k - 4. updateUnits gives 5 and 6
    ''' the speed unit, and 4, beside the pulse count, stays blank.
    ''' </summary>
    Dim speedLabel(7) As Label

    ''' <summary>
    ''' Layout metrics in pixels, used by moveForm and the combo widths. With these values textLeft
    ''' is 280 - 60 - 10 = 210, so input boxes sit at 210 - 50 = 160. Combos sit at 280 - 150 - 10 =
    ''' 120, which leaves 10 pixels before each frame's right edge.
    ''' </summary>
    Dim textBoxWidth = 60
    Dim frameWidth = 280
    Dim comboWidth = 150
    Dim textLeft = frameWidth - textBoxWidth - 10
    Dim textLeftOffset = 50
    Dim comboLeft = frameWidth - comboWidth - 10

    ''' <summary>
    ''' Six tune-copy buttons. Each Tag, 0 to 5, selects a copy command in configButtonClick.
    ''' </summary>
    Dim configButton(5) As System.Windows.Forms.Button
    Dim configLabel As System.Windows.Forms.Label

    ''' <summary>
    ''' Controls for user inputs A, B and C. In the two-dimensional arrays the first index is the
    ''' input and the second the field: 0 is volt 1, 1 is volt 2, 2 is value 1 and 3 is value 2.
    ''' </summary>
    Dim userFrame(2) As MyFrameBox
    Dim userEnable(2) As System.Windows.Forms.CheckBox
    Dim userLabel(2, 3) As System.Windows.Forms.Label
    Dim userText(2, 3) As MyTextBox
    Dim userNameLabel(2) As System.Windows.Forms.Label
    Dim userNameText(2) As MyStringBox
    Dim userValueLabel(2) As System.Windows.Forms.Label

    ''' <summary>
    ''' lambdaFuelType holds an index into frmGlobal.lambdaFuelTypeArrayMaster, as stored by
    ''' pickLambdaFuelTypeFactor. fixLambda compares that index against these values to pick a
    ''' ratio.
    ''' </summary>
    Const LAMBDA_FUEL_TYPE_GASOLINE = 0
    Const LAMBDA_FUEL_TYPE_LPG = 1
    Const LAMBDA_FUEL_TYPE_METHANOL = 2
    Const LAMBDA_FUEL_TYPE_CNG = 3
    Const LAMBDA_FUEL_TYPE_E100 = 4
    Const LAMBDA_FUEL_TYPE_E90 = 5
    Const LAMBDA_FUEL_TYPE_E85 = 6
    Const LAMBDA_FUEL_TYPE_E70 = 7

    ''' <summary>
    ''' The order matters. InitializeComponent creates the designer frames, combos and labels that
    ''' setupForm fills. StartPosition Manual lets the saved Top and Left in setupWindow take
    ''' effect. setupFlag stays True until setupForm, including its call to loadData, has finished.
    ''' </summary>
    Public Sub New()
        InitializeComponent()
        Me.Text = "Input Config"
        windowNumber = frmConfigWindowNumber
        Me.MaximizeBox = False
        Me.MinimizeBox = False
        Me.StartPosition = FormStartPosition.Manual
        setupForm()
        setupFlag = False
    End Sub

    ''' <summary>
    ''' Copies engineData into every control in display units. It raises setupFlag first, so the
    ''' combo and check box assignments below do not trigger the handlers' write-back. It lowers the
    ''' flag before updateUnits and setupEnables, which only change label text and Enabled. The edit
    ''' handlers call it after storing a converted value, so each box shows the value as it reads
    ''' back from ECU units.
    ''' </summary>
    Public Sub loadData()
        setupFlag = True

        ' These select combo items by matching text against the master arrays, because each
        ' combo's list comes from a different array than the stored index.
        Call pickRpmMultIndex()
        Call pickLambdaFuelTypeIndex()

        lambdaUnitsCombo.SelectedIndex = frmGlobal.engineData.lambdaUnitsType
        mapUnitsCombo.SelectedIndex = frmGlobal.engineData.mapUnitsType
        mapCombo.SelectedIndex = frmGlobal.engineData.mapType
        pressureUnitsCombo.SelectedIndex = frmGlobal.engineData.pressureUnitsType
        pressureCombo.SelectedIndex = frmGlobal.engineData.pressureType

        speedUnitsCombo.SelectedIndex = frmGlobal.engineData.speedUnits
        speedSensorCombo.SelectedIndex = frmGlobal.engineData.speedSensorType
        controllerCombo.SelectedIndex = frmGlobal.engineData.controllerType
        ' stage3Combo holds a single item and has no change handler, so it is always reset to that
        ' item.
        stage3Combo.SelectedIndex = 0
        stage4Combo.SelectedIndex = frmGlobal.engineData.stage4Type

        ' Each box's myValue is set in display units here. The Text loops further down format it
        ' with the box's own myFormat.
        tpsText(0).myValue = frmGlobal.ecuUnitsToVolts(frmGlobal.engineData.tpsClosedVoltage)
        tpsText(1).myValue = frmGlobal.ecuUnitsToVolts(frmGlobal.engineData.tpsOpenVoltage)
        tpsText(2).myValue = frmGlobal.ecuUnitsToPercent(frmGlobal.engineData.tpsArmPercent)
        tpsText(3).myValue = frmGlobal.ecuUnitsToTime(frmGlobal.engineData.tpsTimeOut)

        rpmText(0).myValue = frmGlobal.engineData.rpmMin
        rpmText(1).myValue = frmGlobal.engineData.rpmMax
        rpmText(2).myValue = frmGlobal.ecuUnitsToTime(frmGlobal.engineData.rpmTimeOut)
        rpmText(3).myValue = frmGlobal.ecuUnitsToTime(frmGlobal.engineData.rpmDelay)

        ' The False passed here matches the False that pressureToEcuUnits gets in
        ' mapTextLostFocus. The pressure rows pass True in both directions, so each sensor's
        ' values go through matching conversions.
        mapText(0).myValue = frmGlobal.ecuUnitsToPressure(frmGlobal.engineData.mapCalLow, frmGlobal.engineData.mapType, frmGlobal.engineData.mapUnitsType, False)
        mapText(1).myValue = frmGlobal.ecuUnitsToPressure(frmGlobal.engineData.mapCalHigh, frmGlobal.engineData.mapType, frmGlobal.engineData.mapUnitsType, False)
        mapText(2).myValue = frmGlobal.ecuUnitsToPressure(frmGlobal.engineData.mapRangeLow, frmGlobal.engineData.mapType, frmGlobal.engineData.mapUnitsType, False)
        mapText(3).myValue = frmGlobal.ecuUnitsToPressure(frmGlobal.engineData.mapRangeHigh, frmGlobal.engineData.mapType, frmGlobal.engineData.mapUnitsType, False)
        mapText(4).myValue = frmGlobal.ecuUnitsToTime(frmGlobal.engineData.mapTimeOut)

        pressureText(0).myValue = frmGlobal.ecuUnitsToPressure(frmGlobal.engineData.pressureCalLow, frmGlobal.engineData.pressureType, frmGlobal.engineData.pressureUnitsType, True)
        pressureText(1).myValue = frmGlobal.ecuUnitsToPressure(frmGlobal.engineData.pressureCalHigh, frmGlobal.engineData.pressureType, frmGlobal.engineData.pressureUnitsType, True)
        pressureText(2).myValue = frmGlobal.ecuUnitsToPressure(frmGlobal.engineData.pressureRangeLow, frmGlobal.engineData.pressureType, frmGlobal.engineData.pressureUnitsType, True)
        pressureText(3).myValue = frmGlobal.ecuUnitsToPressure(frmGlobal.engineData.pressureRangeHigh, frmGlobal.engineData.pressureType, frmGlobal.engineData.pressureUnitsType, True)
        pressureText(4).myValue = frmGlobal.ecuUnitsToTime(frmGlobal.engineData.pressureTimeOut)

        ' Pulses per distance is stored as a plain whole number and shown without conversion. The
        ' other speed rows go through ecuUnitsToSpeed and ecuUnitsToTime.
        speedText(0).myValue = frmGlobal.engineData.speedPulsesPerMileLong
        speedText(1).myValue = frmGlobal.ecuUnitsToSpeed(frmGlobal.engineData.speedMin)
        speedText(2).myValue = frmGlobal.ecuUnitsToSpeed(frmGlobal.engineData.speedMax)
        speedText(3).myValue = frmGlobal.ecuUnitsToTime(frmGlobal.engineData.speedTimeOut)

        lambdaText(0).myValue = frmGlobal.ecuUnitsToLambda(frmGlobal.engineData.lambdaCal_5V, False)
        lambdaText(1).myValue = frmGlobal.ecuUnitsToLambda(frmGlobal.engineData.lambdaCal_0V, False)
        lambdaText(2).myValue = frmGlobal.ecuUnitsToLambda(frmGlobal.engineData.lambdaRangeLow, False)
        lambdaText(3).myValue = frmGlobal.ecuUnitsToLambda(frmGlobal.engineData.lambdaRangeHigh, False)
        lambdaText(4).myValue = frmGlobal.ecuUnitsToTime(frmGlobal.engineData.lambdaTimeOut)

        ' Format with "F2" turns 1.234 into "1.23". The box keeps the full myValue while its text
        ' shows the rounded figure.
        For k = 0 To UBound(tpsText)
            tpsText(k).Text = Format(tpsText(k).myValue, tpsText(k).myFormat)
        Next k

        For k = 0 To UBound(rpmText)
            rpmText(k).Text = Format(rpmText(k).myValue, rpmText(k).myFormat)
        Next k

        ' The ranges are set again before formatting because mapUnitsType may have changed since
        ' the last load. setupMapRanges picks the format the loop below uses: "F1" for kPa, "F2"
        ' otherwise.
        Call setupMapRanges()
        For k = 0 To UBound(mapText)
            mapText(k).Text = Format(mapText(k).myValue, mapText(k).myFormat)
        Next k

        Call setupPressureRanges()
        For k = 0 To UBound(mapText)
            pressureText(k).Text = Format(pressureText(k).myValue, pressureText(k).myFormat)
        Next k

        For k = 0 To UBound(speedText)
            speedText(k).Text = Format(speedText(k).myValue, speedText(k).myFormat)
        Next k

        For k = 0 To UBound(lambdaText)
            lambdaText(k).Text = Format(lambdaText(k).myValue, lambdaText(k).myFormat)
        Next k

        ' Each enable is stored as a byte, and any value above zero counts as on.
        If frmGlobal.engineData.rpmEnable > 0 Then
            rpmCheck.Checked = True
        Else
            rpmCheck.Checked = False
        End If

        If frmGlobal.engineData.tpsEnable > 0 Then
            tpsCheck.Checked = True
        Else
            tpsCheck.Checked = False
        End If

        If frmGlobal.engineData.mapEnable > 0 Then
            mapCheck.Checked = True
        Else
            mapCheck.Checked = False
        End If

        If frmGlobal.engineData.pressureEnable > 0 Then
            pressureCheck.Checked = True
        Else
            pressureCheck.Checked = False
        End If

        If frmGlobal.engineData.speedEnable > 0 Then
            speedCheck.Checked = True
        Else
            speedCheck.Checked = False
        End If

        If frmGlobal.engineData.lambdaEnable > 0 Then
            lambdaCheck.Checked = True
        Else
            lambdaCheck.Checked = False
        End If

        ' User values are floats kept in engineData. They are shown with two decimals directly,
        ' with no ECU unit conversion.
        For k = 0 To 2
            If frmGlobal.engineData.user(k).enable > 0 Then
                userEnable(k).Checked = True
            Else
                userEnable(k).Checked = False
            End If

            userNameText(k).Text = frmGlobal.engineData.user(k).name

            userText(k, 0).Text = frmGlobal.engineData.user(k).voltA.ToString("F2")
            userText(k, 1).Text = frmGlobal.engineData.user(k).voltB.ToString("F2")
            userText(k, 2).Text = frmGlobal.engineData.user(k).valueA.ToString("F2")
            userText(k, 3).Text = frmGlobal.engineData.user(k).valueB.ToString("F2")
        Next k

        ' setupFlag is lowered before these two calls. Neither sets a value that triggers a
        ' write-back handler.
        setupFlag = False
        Call updateUnits()
        Call setupEnables()
    End Sub

    ''' <summary>
    ''' Refreshes the unit strings in frmGlobal, then copies them into the unit labels beside the
    ''' range boxes. Here the MAP and pressure calibration rows (boxes 0 and 1 and their unit labels
    ''' 5 and 6) follow only the sensor's enable flag. In this form every call is followed by
    ''' setupEnables, which narrows that by sensor type.
    ''' </summary>
    Public Sub updateUnits()

        frmGlobal.updateUnitStrings()

        ' Labels 5 to 8 sit beside boxes 0 to 3, which all hold pressures in the current units.
        ' Label 9, beside the ignore time, keeps its fixed "sec".
        mapLabel(5).Text = frmGlobal.realTimeData.map.unitStr
        mapLabel(6).Text = frmGlobal.realTimeData.map.unitStr
        mapLabel(7).Text = frmGlobal.realTimeData.map.unitStr
        mapLabel(8).Text = frmGlobal.realTimeData.map.unitStr

        Dim s As Boolean
        If frmGlobal.engineData.mapEnable > 0 Then
            s = True
        Else
            s = False
        End If
        mapText(0).Enabled = s
        mapLabel(0).Enabled = s
        mapText(1).Enabled = s
        mapLabel(1).Enabled = s
        mapLabel(5).Enabled = s
        mapLabel(6).Enabled = s

        pressureLabel(5).Text = frmGlobal.realTimeData.pressure.unitStr
        pressureLabel(6).Text = frmGlobal.realTimeData.pressure.unitStr
        pressureLabel(7).Text = frmGlobal.realTimeData.pressure.unitStr
        pressureLabel(8).Text = frmGlobal.realTimeData.pressure.unitStr

        If frmGlobal.engineData.pressureEnable > 0 Then
            s = True
        Else
            s = False
        End If
        pressureText(0).Enabled = s
        pressureLabel(0).Enabled = s
        pressureText(1).Enabled = s
        pressureLabel(1).Enabled = s
        pressureLabel(5).Enabled = s
        pressureLabel(6).Enabled = s

        speedLabel(5).Text = frmGlobal.realTimeData.speed.unitStr
        speedLabel(6).Text = frmGlobal.realTimeData.speed.unitStr

        ' The first speed row is a pulse count per mile or per kilometer, following speedUnits.
        ' Any units value other than DISPLAY_MPH gives kilometers.
        If frmGlobal.engineData.speedUnits = DISPLAY_MPH Then
            speedLabel(0).Text = "Pulses per mile"
        Else
            speedLabel(0).Text = "Pulses per kilometer"
        End If

        ' Only range labels 7 and 8 follow the lambda display units. Labels 5 and 6, beside the 5
        ' V and 0 V calibration boxes, keep the fixed text "lambda" set in setupForm.
        lambdaLabel(7).Text = frmGlobal.realTimeData.lambda.unitStr
        lambdaLabel(8).Text = frmGlobal.realTimeData.lambda.unitStr
    End Sub

    ''' <summary>
    ''' Writes the live readings from frmGlobal.realTimeData into the value label under each frame,
    ''' and hides a sensor's label while that sensor is disabled. Each reading uses the sensor's own
    ''' formatStr and unitStr. The analog sensors add their raw voltage with two decimals, so with
    ''' formatStr "F1" a MAP of 14.66 at 1.234 V reads "Current MAP 14.7" then the unit and "( 1.23
    ''' volts )".
    ''' </summary>
    Public Sub updateRealTime()
        Dim k As Integer

        If frmGlobal.engineData.rpmEnable > 0 Then
            rpmValueLabel.Text = "Current RPM " & Format(frmGlobal.realTimeData.rpm.cal, frmGlobal.realTimeData.rpm.formatStr)
            rpmValueLabel.Visible = True
        Else
            rpmValueLabel.Visible = False
        End If

        If frmGlobal.engineData.speedEnable > 0 Then
            speedValueLabel.Visible = True
            speedValueLabel.Text = "Current speed " & Format(frmGlobal.realTimeData.speed.cal, frmGlobal.realTimeData.speed.formatStr) _
                & " " & frmGlobal.realTimeData.speed.unitStr & "  (Freq " & frmGlobal.realTimeData.inputFrequency.ToString("F0") & " )"
        Else
            speedValueLabel.Visible = False
        End If

        If frmGlobal.engineData.mapEnable > 0 Then
            mapValueLabel.Visible = True
            mapValueLabel.Text = "Current MAP " & Format(frmGlobal.realTimeData.map.cal, frmGlobal.realTimeData.map.formatStr) _
                & " " & frmGlobal.realTimeData.map.unitStr & "  ( " & Format(frmGlobal.realTimeData.map.volts, "F2") & " volts )"
        Else
            mapValueLabel.Visible = False
        End If

        If frmGlobal.engineData.pressureEnable > 0 Then
            pressureValueLabel.Visible = True
            pressureValueLabel.Text = "Current Pressure " & Format(frmGlobal.realTimeData.pressure.cal, frmGlobal.realTimeData.pressure.formatStr) _
            & " " & frmGlobal.realTimeData.pressure.unitStr & "  ( " & Format(frmGlobal.realTimeData.pressure.volts, "F2") & " volts )"
        Else
            pressureValueLabel.Visible = False
        End If

        If frmGlobal.engineData.tpsEnable > 0 Then
            tpsValueLabel.Visible = True
            tpsValueLabel.Text = "Current TPS " & Format(frmGlobal.realTimeData.tps.cal, frmGlobal.realTimeData.tps.formatStr) _
                & " " & frmGlobal.realTimeData.tps.unitStr & "  ( " & Format(frmGlobal.realTimeData.tps.volts, "F2") & " volts )"
        Else
            tpsValueLabel.Visible = False
        End If

        If frmGlobal.engineData.lambdaEnable > 0 Then
            lambdaValueLabel.Visible = True
            lambdaValueLabel.Text = "Current lambda " & Format(frmGlobal.realTimeData.lambda.cal, frmGlobal.realTimeData.lambda.formatStr) _
                & " " & frmGlobal.realTimeData.lambda.unitStr & "  ( " & Format(frmGlobal.realTimeData.lambda.volts, "F2") & " volts )"
        Else
            lambdaValueLabel.Visible = False
        End If

        ' A user input's label is rewritten only while that input is enabled. A disabled input
        ' keeps its last text, which setupEnables greys out rather than hides.
        For k = 0 To 2
            If frmGlobal.engineData.user(k).enable > 0 Then
                userValueLabel(k).Text = " Current Value:  " & frmGlobal.realTimeData.userAnalog(k).cal.ToString("F2") _
                    & "  ( " & frmGlobal.realTimeData.userAnalog(k).volts.ToString("F2") & " volts )"
            End If
        Next k
    End Sub

    ''' <summary>
    ''' Builds the N2O pressure frame's labels, boxes and combos, following the same pattern as the
    ''' sensor sections in setupForm, and wires their LostFocus and SelectedIndexChanged handlers.
    ''' </summary>
    Private Sub setupPressure()
        For k = 0 To UBound(pressureLabel)
            pressureLabel(k) = New Windows.Forms.Label
            PressureFrame.Controls.Add(pressureLabel(k))
            With pressureLabel(k)
                .AutoSize = True
            End With
        Next k

        For k = 0 To UBound(pressureText)
            pressureText(k) = New solviDex.MyTextBox
            PressureFrame.Controls.Add(pressureText(k))
            With pressureText(k)
                ' The Tag is the row index. pressureTextLostFocus reads it to pick the engineData
                ' field the box edits.
                .Tag = k
                .Width = textBoxWidth
                .TextAlign = HorizontalAlignment.Center
                AddHandler .LostFocus, AddressOf pressureTextLostFocus
            End With
        Next k

        ' Sets the format and limits of rows 0 to 3 from the current pressure units. The
        ' ignore-time row is set separately just below.
        Call setupPressureRanges()

        With pressureText(4)
            .myFormat = "F2"
            ' Ignore times are limited to 0 through 2 seconds in every frame. The one exception is
            ' the RPM activation delay, which allows up to 3.
            .myMaxValue = 2.0
            .myMinValue = 0.0
        End With

        ' Both pressure combos list their items in array order. SelectedIndex therefore equals the
        ' stored pressureUnitsType or pressureType that loadData assigns and the handlers read
        ' back.
        With pressureUnitsCombo
            .Items.Clear()
            .MyFormatFlag = System.Windows.Forms.TextFormatFlags.HorizontalCenter
            For k = 0 To UBound(frmGlobal.pressureUnitsTypeArray)
                .Items.Add(frmGlobal.pressureUnitsTypeArray(k))
            Next k
            .Width = comboWidth
            AddHandler .SelectedIndexChanged, AddressOf pressureUnitsComboSelectedIndexChanged
        End With

        With pressureCombo
            .Items.Clear()
            .MyFormatFlag = System.Windows.Forms.TextFormatFlags.HorizontalCenter
            For k = 0 To UBound(frmGlobal.pressureSensorArray)
                .Items.Add(frmGlobal.pressureSensorArray(k))
            Next k
            .Width = frameWidth - 20
            AddHandler .SelectedIndexChanged, AddressOf pressureComboSelectedIndexChanged
        End With
    End Sub

    ''' <summary>
    ''' Builds six tune-copy buttons in configFrame. moveForm lays them out, clicks go to
    ''' configButtonClick, and setupTab hides configFrame at its end.
    ''' </summary>
    Private Sub setupConfig()
        For i = 0 To UBound(configButton)
            configButton(i) = New Windows.Forms.Button
            configFrame.Controls.Add(configButton(i))
            configFrame.Text = "Tune Management "
            With configButton(i)
                .Width = 100
                .Tag = i
                AddHandler .Click, AddressOf configButtonClick
            End With
        Next i
        ' The button texts number tunes from 1, while the command names number them from 0. Button
        ' 0, "#1 to #2", sends MANAGE_TUNE_COMMAND_COPY_0_1.
        configButton(0).Text = "#1 to #2"
        configButton(1).Text = "#1 to #3"
        configButton(2).Text = "#2 to #1"
        configButton(3).Text = "#2 to #3"
        configButton(4).Text = "#3 to #1"
        configButton(5).Text = "#3 to #2"

        configLabel = New Windows.Forms.Label
        configFrame.Controls.Add(configLabel)
        With configLabel
            .AutoSize = True
            .Text = "Copy Tunes"
        End With
    End Sub

    ''' <summary>
    ''' Creates the code-built controls for each sensor frame, sets each box's display format and
    ''' limits, fills the combos from frmGlobal's arrays, writes the fixed captions, and then builds
    ''' the tabs. setupTab must run before the closing loadData, because loadData writes into the
    ''' user-input controls that only setupTab creates.
    ''' </summary>
    Private Sub setupForm()

        For k = 0 To UBound(tpsLabel)
            tpsLabel(k) = New Windows.Forms.Label
            tpsFrame.Controls.Add(tpsLabel(k))
            With tpsLabel(k)
                .AutoSize = True
            End With
        Next

        For k = 0 To UBound(tpsText)
            tpsText(k) = New solviDex.MyTextBox
            tpsFrame.Controls.Add(tpsText(k))
            With tpsText(k)
                .Tag = k
                .Width = textBoxWidth
                .TextAlign = HorizontalAlignment.Center
                AddHandler .LostFocus, AddressOf tpsTextLostFocus
            End With
        Next k

        ' Throttle voltages accept 0 to 5 V with two decimals. The arm percentage accepts 50 to
        ' 100 with one decimal.
        With tpsText(0)
            .myFormat = "F2"
            .myMaxValue = 5.0
            .myMinValue = 0.0
        End With

        With tpsText(1)
            .myFormat = "F2"
            .myMaxValue = 5.0
            .myMinValue = 0.0
        End With

        With tpsText(2)
            .myFormat = "F1"
            .myMaxValue = 100.0
            .myMinValue = 50.0
        End With

        With tpsText(3)
            .myFormat = "F2"
            .myMaxValue = 2.0
            .myMinValue = 0.0
        End With

        ' The pressure section is built by its own method, while MAP, RPM, speed, controller and
        ' lambda are built inline below.
        Call setupPressure()

        For k = 0 To UBound(mapLabel)
            mapLabel(k) = New Windows.Forms.Label
            mapFrame.Controls.Add(mapLabel(k))
            With mapLabel(k)
                .AutoSize = True
            End With
        Next

        For k = 0 To UBound(mapText)
            mapText(k) = New solviDex.MyTextBox
            mapFrame.Controls.Add(mapText(k))
            With mapText(k)
                .Tag = k
                .Width = textBoxWidth
                .TextAlign = HorizontalAlignment.Center
                AddHandler .LostFocus, AddressOf mapTextLostFocus
            End With
        Next k

        ' Sets the format and limits of MAP rows 0 to 3 from the current units. The ignore-time
        ' row 4 is set right after.
        Call setupMapRanges()

        With mapText(4)
            .myFormat = "F2"
            .myMaxValue = 2.0
            .myMinValue = 0.0
        End With

        With mapUnitsCombo
            .Items.Clear()
            .MyFormatFlag = System.Windows.Forms.TextFormatFlags.HorizontalCenter
            For k = 0 To UBound(frmGlobal.pressureUnitsTypeArray)
                .Items.Add(frmGlobal.pressureUnitsTypeArray(k))
            Next k
            .Width = comboWidth
            AddHandler .SelectedIndexChanged, AddressOf mapUnitsComboSelectedIndexChanged
        End With

        With mapCombo
            .Items.Clear()
            .MyFormatFlag = System.Windows.Forms.TextFormatFlags.HorizontalCenter
            For k = 0 To UBound(frmGlobal.mapSensorArray)
                .Items.Add(frmGlobal.mapSensorArray(k))
            Next k
            .Width = frameWidth - 20
            AddHandler .SelectedIndexChanged, AddressOf mapComboSelectedIndexChanged
        End With

        For k = 0 To UBound(rpmLabel)
            rpmLabel(k) = New Windows.Forms.Label
            rpmFrame.Controls.Add(rpmLabel(k))
            With rpmLabel(k)
                .AutoSize = True
            End With
        Next

        For k = 0 To UBound(rpmText)
            rpmText(k) = New solviDex.MyTextBox
            rpmFrame.Controls.Add(rpmText(k))
            With rpmText(k)
                .Tag = k
                .Width = textBoxWidth
                .TextAlign = HorizontalAlignment.Center
                AddHandler .LostFocus, AddressOf rpmTextLostFocus
            End With
        Next k

        ' Both RPM limits accept 0 to 25000. rpmTextLostFocus stores them with CShort, and 25000
        ' fits under the Short maximum of 32767.
        With rpmText(0)
            .myFormat = "F0"
            .myMaxValue = 25000
            .myMinValue = 0
        End With

        With rpmText(1)
            .myFormat = "F0"
            .myMaxValue = 25000
            .myMinValue = 0
        End With

        With rpmText(2)
            .myFormat = "F2"
            .myMaxValue = 2.0
            .myMinValue = 0.0
        End With

        With rpmText(3)
            .myFormat = "F2"
            .myMaxValue = 3.0
            .myMinValue = 0.0
        End With

        ' The combo shows rpmMultArray, but the stored rpmMult indexes rpmMultArrayMaster.
        ' pickRpmMultFactor and pickRpmMultIndex translate between the two by item text.
        With rpmMultCombo
            .Items.Clear()
            .MyFormatFlag = System.Windows.Forms.TextFormatFlags.HorizontalCenter
            For k = 0 To UBound(frmGlobal.rpmMultArray)
                .Items.Add(frmGlobal.rpmMultArray(k))
            Next k
            .Width = comboWidth
            AddHandler .SelectedIndexChanged, AddressOf rpmMultComboSelectedIndexChanged
        End With

        For k = 0 To UBound(speedLabel)
            speedLabel(k) = New Windows.Forms.Label
            speedFrame.Controls.Add(speedLabel(k))
            With speedLabel(k)
                .AutoSize = True
            End With
        Next

        For k = 0 To UBound(speedText)
            speedText(k) = New solviDex.MyTextBox
            speedFrame.Controls.Add(speedText(k))
            With speedText(k)
                .Tag = k
                .Width = textBoxWidth
                .TextAlign = HorizontalAlignment.Center
                AddHandler .LostFocus, AddressOf speedTextLostFocus
            End With
        Next k

        ' Pulses per distance allows up to 200000, beyond the Short range. That is why
        ' speedTextLostFocus stores it through an unsigned integer.
        With speedText(0)
            .myFormat = "F0"
            .myMinValue = 0
            .myMaxValue = 200000
        End With

        With speedText(1)
            .myFormat = "F0"
            .myMaxValue = 300.0
            .myMinValue = 0.0
        End With

        With speedText(2)
            .myFormat = "F0"
            .myMaxValue = 300.0
            .myMinValue = 0.0
        End With

        With speedText(3)
            .myFormat = "F2"
            .myMaxValue = 2.0
            .myMinValue = 0.0
        End With

        With speedUnitsCombo
            .Items.Clear()
            .MyFormatFlag = System.Windows.Forms.TextFormatFlags.HorizontalCenter
            For k = 0 To UBound(frmGlobal.speedUnitsTypeArray)
                .Items.Add(frmGlobal.speedUnitsTypeArray(k))
            Next k
            .Width = comboWidth
            AddHandler .SelectedIndexChanged, AddressOf speedUnitsComboSelectedIndexChanged
        End With

        With speedSensorCombo
            .Items.Clear()
            .MyFormatFlag = System.Windows.Forms.TextFormatFlags.HorizontalCenter
            For k = 0 To UBound(frmGlobal.speedSensorTypeArray)
                .Items.Add(frmGlobal.speedSensorTypeArray(k))
            Next k
            .Width = comboWidth
            AddHandler .SelectedIndexChanged, AddressOf speedSensorComboSelectedIndexChanged
        End With

        With controllerCombo
            .Items.Clear()
            .MyFormatFlag = System.Windows.Forms.TextFormatFlags.HorizontalCenter
            For k = 0 To UBound(frmGlobal.controllerTypeArray)
                .Items.Add(frmGlobal.controllerTypeArray(k))
            Next k
            .Width = comboWidth
            AddHandler .SelectedIndexChanged, AddressOf controllerComboSelectedIndexChanged
        End With

        ' stage3Combo gets only the first stage type and no change handler, so output 3 always
        ' shows that single entry.
        With stage3Combo
            .Items.Clear()
            .MyFormatFlag = System.Windows.Forms.TextFormatFlags.HorizontalCenter
            .Items.Add(frmGlobal.stageTypeArray(0))
            .Width = comboWidth
            .SelectedIndex = 0
        End With

        With stage4Combo
            .Items.Clear()
            .MyFormatFlag = System.Windows.Forms.TextFormatFlags.HorizontalCenter
            For k = 0 To UBound(frmGlobal.stageTypeArray)
                .Items.Add(frmGlobal.stageTypeArray(k))
            Next k
            .Width = comboWidth
            AddHandler .SelectedIndexChanged, AddressOf stage4ComboSelectedIndexChanged
        End With

        For k = 0 To UBound(lambdaLabel)
            lambdaLabel(k) = New Windows.Forms.Label
            lambdaFrame.Controls.Add(lambdaLabel(k))
            With lambdaLabel(k)
                .AutoSize = True
            End With
        Next

        For k = 0 To UBound(lambdaText)
            lambdaText(k) = New solviDex.MyTextBox
            lambdaFrame.Controls.Add(lambdaText(k))
            With lambdaText(k)
                .Tag = k
                .Width = textBoxWidth
                .TextAlign = HorizontalAlignment.Center
                AddHandler .LostFocus, AddressOf lambdaTextLostFocus
            End With
        Next k

        ' The lambda calibration points accept 0 to 3. The range rows accept 0 to 30, which is
        ' wide enough for AFR values after fixLambda multiplies by a ratio such as 14.7.
        With lambdaText(0)
            .myFormat = "F2"
            .myMaxValue = 3.0
            .myMinValue = 0.0
        End With

        With lambdaText(1)
            .myFormat = "F2"
            .myMaxValue = 3.0
            .myMinValue = 0.0
        End With

        With lambdaText(2)
            .myFormat = "F2"
            .myMaxValue = 30.0
            .myMinValue = 0.0
        End With

        With lambdaText(3)
            .myFormat = "F2"
            .myMaxValue = 30.0
            .myMinValue = 0.0
        End With

        With lambdaText(4)
            .myFormat = "F2"
            .myMaxValue = 2.0
            .myMinValue = 0.0
        End With

        With lambdaUnitsCombo
            .Items.Clear()
            .MyFormatFlag = System.Windows.Forms.TextFormatFlags.HorizontalCenter
            For k = 0 To UBound(frmGlobal.lambdaDisapayArray)
                .Items.Add(frmGlobal.lambdaDisapayArray(k))
            Next k
            .Width = comboWidth
            AddHandler .SelectedIndexChanged, AddressOf lambdaUnitsComboSelectedIndexChanged
        End With

        With lambdaFuelTypeCombo
            .Items.Clear()
            .MyFormatFlag = System.Windows.Forms.TextFormatFlags.HorizontalCenter
            For k = 0 To UBound(frmGlobal.lambdaFuelTypeArray)
                .Items.Add(frmGlobal.lambdaFuelTypeArray(k))
            Next k
            .Width = comboWidth
            AddHandler .SelectedIndexChanged, AddressOf lambdaFuelTypeComboSelectedIndexChanged
        End With


        ' The label arrays keep a Channel slot in the MAP, pressure, lambda and TPS frames, and
        ' every one of them is hidden.
        lambdaLabel(0).Text = "Lambda at 5 volts"
        lambdaLabel(1).Text = "Lambda at 0 volts"
        lambdaLabel(2).Text = "N2O is disabled below"
        lambdaLabel(3).Text = "N2O is disabled above"
        lambdaLabel(4).Text = "Out of range ignore time"
        lambdaLabel(5).Text = "lambda"
        lambdaLabel(6).Text = "lambda"
        lambdaLabel(9).Text = "sec"
        lambdaLabel(10).Text = "Channel"
        lambdaLabel(10).Visible = False

        lambdaUnitsLabel.Text = "Display Units"
        If frmGlobal.useEgtFlag = True Then
            lambdaFrame.Text = "Lambda/AFR or EGT Sensor   "
        Else
            lambdaFrame.Text = "Lambda/AFR   "
        End If

        speedLabel(0).Text = "Pulses per mile"
        speedLabel(1).Text = "N2O is disabled below"
        speedLabel(2).Text = "N2O is disabled above"
        speedLabel(3).Text = "Out of range ignore time"
        speedLabel(4).Text = ""
        speedLabel(7).Text = "sec"
        speedUnitsLabel.Text = "Display Units"
        speedSensorLabel.Text = "Sensor Type"

        rpmLabel(0).Text = "N2O is disabled below"
        rpmLabel(1).Text = "N2O is disabled above"
        rpmLabel(2).Text = "Out of range ignore time"
        rpmLabel(3).Text = "Activation Delay"
        rpmLabel(4).Text = "RPM"
        rpmLabel(5).Text = "RPM"
        rpmLabel(6).Text = "sec"
        rpmLabel(7).Text = "sec"

        mapLabel(0).Text = "Pressure at 0.5 volts"
        mapLabel(1).Text = "Pressure at 4.5 volts"
        mapLabel(2).Text = "N20 is disabled below"
        mapLabel(3).Text = "N20 is disabled above"
        mapLabel(4).Text = "Out of range ignore time"
        mapLabel(9).Text = "sec"
        mapLabel(10).Text = "Channel"
        mapLabel(10).Visible = False

        mapUnitsLabel.Text = "Display Units"

        pressureLabel(0).Text = "Pressure at 0.5 volts"
        pressureLabel(1).Text = "Pressure at 4.5 volts"
        pressureLabel(2).Text = "N20 is disabled below"
        pressureLabel(3).Text = "N20 is disabled above"
        pressureLabel(4).Text = "Out of range ignore time"
        pressureLabel(9).Text = "sec"
        pressureLabel(10).Text = "Channel"
        pressureLabel(10).Visible = False

        pressureUnitsLabel.Text = "Display Units"

        tpsLabel(0).Text = "Closed throttle voltage"
        tpsLabel(1).Text = "Wide-open throttle voltage"
        tpsLabel(2).Text = "Arm percentage"
        tpsLabel(3).Text = "Out of range ignore time"
        tpsLabel(4).Text = "volts"
        tpsLabel(5).Text = "volts"
        tpsLabel(6).Text = "%"
        tpsLabel(7).Text = "sec"
        tpsLabel(8).Text = "Channel"
        tpsLabel(8).Visible = False

        ' The value labels start blank and updateRealTime fills them.
        tpsValueLabel.Text = ""
        rpmValueLabel.Text = ""
        mapValueLabel.Text = ""
        speedValueLabel.Text = ""
        lambdaValueLabel.Text = ""
        pressureValueLabel.Text = ""

        controllerLabel.Text = "Output #1 and #2"
        controllerLabel1.Text = "Output #3"
        controllerLabel2.Text = "Output #4"

        ' setupTab moves the designer frames into tab pages, so it runs after each frame has
        ' received its code-built children.
        Call setupConfig()

        Call setupTab()

        loadData()
    End Sub

    ''' <summary>
    ''' Chooses the format and limits of the MAP rows from the current units: kPa gets one decimal
    ''' and plus or minus 2068, anything else gets two decimals and plus or minus 300. Only rows 0
    ''' to 3 change. Each box's text is reformatted from its current myValue, so 98.76 reads "98.8"
    ''' in kPa and "98.76" otherwise.
    ''' </summary>
    Private Sub setupMapRanges()
        Dim minValue, maxValue As Single
        Dim fmt As String

        If frmGlobal.engineData.mapUnitsType = PRESSURE_UNITS_KPA Then ' kpa
            fmt = "F1"
            maxValue = 2068
            minValue = -2068
        Else
            fmt = "F2"
            maxValue = 300
            minValue = -300
        End If

        For i = 0 To 3
            With mapText(i)
                .myFormat = fmt
                .myMaxValue = maxValue
                .myMinValue = minValue
                .Text = .myValue.ToString(.myFormat)
            End With
        Next
    End Sub

    ''' <summary>
    ''' Works like setupMapRanges for the pressure rows, except the format is always whole numbers.
    ''' Only the limits follow the units: plus or minus 30000 for kPa, plus or minus 4361 otherwise.
    ''' </summary>
    Private Sub setupPressureRanges()
        Dim minValue, maxValue As Single
        Dim fmt As String
        fmt = "F0"
        If frmGlobal.engineData.pressureUnitsType = PRESSURE_UNITS_KPA Then ' kpa
            maxValue = 30000
            minValue = -30000
        Else
            maxValue = 4361
            minValue = -4361
        End If

        For i = 0 To 3
            With pressureText(i)
                .myFormat = fmt
                .myMaxValue = maxValue
                .myMinValue = minValue
                .Text = .myValue.ToString(.myFormat)
            End With
        Next
    End Sub

    ''' <summary>
    ''' Positions every control, and does nothing while setupFlag is set because the code-built
    ''' controls and tab pages may not exist yet during construction. Each frame is stacked top-down
    ''' from 10 and 20 pixel margins, and its height comes from its last control's Bottom. A new row
    ''' therefore only needs to be placed before its frame's size line.
    ''' </summary>
    Private Sub moveForm()

        If setupFlag = True Then
            Exit Sub
        End If

        Dim yoffset As Single
        Dim k As Integer

        'controller frame
        yoffset = (rpmMultLabel.Height - rpmMultCombo.Height) / 2
        ' yoffset is half the height difference between a label and a combo, added to the label's
        ' Top so the combo is centred on it. With a 13 pixel label and a 21 pixel combo it is (13
        ' - 21) / 2 = -4, lifting the combo 4 pixels.
        controllerFrame.Location = New System.Drawing.Point(10, 10)

        controllerLabel.Location = New System.Drawing.Point(10, 20)
        controllerCombo.Location = New System.Drawing.Point(comboLeft, controllerLabel.Top + yoffset)

        controllerLabel1.Location = New System.Drawing.Point(10, controllerLabel.Bottom + 20)
        controllerLabel2.Location = New System.Drawing.Point(10, controllerLabel1.Bottom + 20)

        stage3Combo.Location = New System.Drawing.Point(comboLeft, controllerLabel1.Top + yoffset)
        stage4Combo.Location = New System.Drawing.Point(comboLeft, controllerLabel2.Top + yoffset)

        controllerFrame.Size = New Point(frameWidth, 130)

        'useful numbers
        yoffset = (rpmMultLabel.Height - rpmMultCombo.Height) / 2

        'rpm frame
        rpmFrame.Location = New System.Drawing.Point(10, 10)
        rpmCheck.Location = New System.Drawing.Point(10, 20)
        rpmMultLabel.Location = New System.Drawing.Point(10, rpmCheck.Bottom + 10)
        rpmMultCombo.Location = New Point(comboLeft, rpmMultLabel.Top + yoffset)

        yoffset = (rpmLabel(0).Height - rpmText(0).Height) / 2
        For k = 0 To 3
            ' Row k sits 10 + k * (box height + 10) pixels below the multiplier combo. With 20
            ' pixel boxes, the rows start 10, 40, 70 and 100 pixels down.
            rpmLabel(k).Location = New System.Drawing.Point(10, rpmMultCombo.Bottom + 10 + k * (rpmText(k).Height + 10))
            rpmText(k).Location = New System.Drawing.Point(textLeft - textLeftOffset, rpmLabel(k).Top + yoffset)
        Next k

        ' Each unit label shares its row's Top and starts 5 pixels to the right of its box.
        rpmLabel(4).Location = New System.Drawing.Point(rpmText(0).Right + 5, rpmLabel(0).Top)
        rpmLabel(5).Location = New System.Drawing.Point(rpmText(1).Right + 5, rpmLabel(1).Top)
        rpmLabel(6).Location = New System.Drawing.Point(rpmText(2).Right + 5, rpmLabel(2).Top)
        rpmLabel(7).Location = New System.Drawing.Point(rpmText(3).Right + 5, rpmLabel(3).Top)

        ' The value label goes under the last box, and the frame's height is that label's Bottom
        ' plus a 10 pixel margin.
        rpmValueLabel.Location = New System.Drawing.Point(10, rpmText(UBound(rpmText)).Bottom + 10)
        rpmFrame.Size = New Point(frameWidth, rpmValueLabel.Bottom + 10)

        'tps
        yoffset = (tpsLabel(0).Height - tpsText(0).Height) / 2
        tpsFrame.Location = New System.Drawing.Point(10, 10)
        tpsCheck.Location = New System.Drawing.Point(10, 20)
        For k = 0 To 3
            tpsLabel(k).Location = New System.Drawing.Point(10, tpsCheck.Bottom + 15 + k * (tpsText(k).Height + 10))
            tpsText(k).Location = New System.Drawing.Point(textLeft - textLeftOffset, tpsLabel(k).Top + yoffset)
        Next k

        ' Label k, for k from 4 to 7, belongs to box k - 4. Frames with five rows use an offset of
        ' 5 in the same way.
        For k = 4 To 7
            tpsLabel(k).Location = New System.Drawing.Point(tpsText(k - 4).Right + 5, tpsLabel(k - 4).Top)
        Next k


        tpsValueLabel.Location = New System.Drawing.Point(10, tpsText(UBound(tpsText)).Bottom + 10)
        tpsFrame.Size = New Point(frameWidth, tpsValueLabel.Bottom + 10)

        'lambda
        yoffset = (lambdaUnitsLabel.Height - lambdaUnitsCombo.Height) / 2
        lambdaFrame.Location = New System.Drawing.Point(10, 10)
        lambdaCheck.Location = New System.Drawing.Point(10, 20)

        lambdaUnitsLabel.Location = New System.Drawing.Point(10, lambdaCheck.Bottom + 10)
        lambdaUnitsCombo.Location = New System.Drawing.Point(comboLeft, lambdaUnitsLabel.Top + yoffset)
        lambdaFuelTypeLabel.Location = New System.Drawing.Point(10, lambdaUnitsCombo.Bottom + 10)
        ' The fuel type combo takes the units combo's left edge and the units row's yoffset, so
        ' the two combos line up.
        lambdaFuelTypeCombo.Location = New System.Drawing.Point(lambdaUnitsCombo.Left, lambdaFuelTypeLabel.Top + yoffset)

        yoffset = (lambdaLabel(0).Height - lambdaText(0).Height) / 2
        For k = 0 To 4
            lambdaLabel(k).Location = New System.Drawing.Point(10, lambdaFuelTypeCombo.Bottom + 10 + k * (lambdaText(k).Height + 10))
            lambdaText(k).Location = New System.Drawing.Point(textLeft - textLeftOffset, lambdaLabel(k).Top + yoffset)
        Next k

        For k = 5 To 9
            lambdaLabel(k).Location = New System.Drawing.Point(lambdaText(k - 5).Right + 5, lambdaLabel(k - 5).Top)
        Next k

        lambdaValueLabel.Location = New System.Drawing.Point(10, lambdaText(UBound(lambdaText)).Bottom + 10)
        lambdaFrame.Size = New Point(frameWidth, lambdaValueLabel.Bottom + 10)

        'speed
        speedFrame.Location = New System.Drawing.Point(10, 10)
        speedCheck.Location = New System.Drawing.Point(10, 20)

        yoffset = (speedUnitsLabel.Height - speedUnitsCombo.Height) / 2
        speedUnitsLabel.Location = New System.Drawing.Point(10, speedCheck.Bottom + 10)
        speedUnitsCombo.Location = New System.Drawing.Point(comboLeft, speedUnitsLabel.Top + yoffset)

        yoffset = (speedSensorLabel.Height - speedSensorCombo.Height) / 2
        speedSensorLabel.Location = New System.Drawing.Point(10, speedUnitsLabel.Bottom + 15)
        speedSensorCombo.Location = New System.Drawing.Point(comboLeft, speedSensorLabel.Top + yoffset)

        For k = 0 To 3
            speedLabel(k).Location = New System.Drawing.Point(10, speedSensorCombo.Bottom + 10 + k * (speedText(k).Height + 10))
            speedText(k).Location = New System.Drawing.Point(textLeft - textLeftOffset, speedLabel(k).Top + yoffset)
        Next k

        For k = 4 To 7
            speedLabel(k).Location = New System.Drawing.Point(speedText(k - 4).Right + 5, speedLabel(k - 4).Top)
        Next k

        speedValueLabel.Location = New System.Drawing.Point(10, speedText(UBound(speedText)).Bottom + 10)
        ' The speed frame adds SpeedButton below the value label, so this frame's height comes
        ' from the button's Bottom.
        SpeedButton.Location = New System.Drawing.Point(10, speedValueLabel.Bottom + 10)
        speedFrame.Size = New Point(frameWidth, SpeedButton.Bottom + 10)

        'map
        mapFrame.Location = New System.Drawing.Point(10, 10)
        mapCheck.Location = New System.Drawing.Point(10, 20)
        mapCombo.Location = New System.Drawing.Point(10, mapCheck.Bottom + 10)
        mapUnitsLabel.Location = New System.Drawing.Point(10, mapCombo.Bottom + 10)
        mapUnitsCombo.Location = New System.Drawing.Point(comboLeft, mapUnitsLabel.Top + yoffset)

        yoffset = (mapLabel(0).Height - mapText(0).Height) / 2
        For k = 0 To 4
            mapLabel(k).Location = New System.Drawing.Point(10, mapUnitsCombo.Bottom + 10 + k * (mapText(k).Height + 10))
            mapText(k).Location = New System.Drawing.Point(textLeft - textLeftOffset, mapLabel(k).Top + yoffset)
        Next k

        For k = 5 To 9
            mapLabel(k).Location = New System.Drawing.Point(mapText(k - 5).Right + 5, mapLabel(k - 5).Top)
        Next k

        mapValueLabel.Location = New System.Drawing.Point(10, mapText(UBound(mapText)).Bottom + 10)

        mapFrame.Size = New Point(frameWidth, mapValueLabel.Bottom + 10)

        'pressure
        PressureFrame.Location = New System.Drawing.Point(10, 10)
        pressureCheck.Location = New System.Drawing.Point(10, 20)
        pressureCombo.Location = New System.Drawing.Point(10, pressureCheck.Bottom + 10)
        pressureUnitsLabel.Location = New System.Drawing.Point(10, pressureCombo.Bottom + 10)
        pressureUnitsCombo.Location = New System.Drawing.Point(comboLeft, pressureUnitsLabel.Top + yoffset)

        yoffset = (pressureLabel(0).Height - pressureText(0).Height) / 2
        For k = 0 To 4
            pressureLabel(k).Location = New System.Drawing.Point(10, pressureUnitsCombo.Bottom + 10 + k * (pressureText(k).Height + 10))
            pressureText(k).Location = New System.Drawing.Point(textLeft - textLeftOffset, pressureLabel(k).Top + yoffset)
        Next k

        For k = 5 To 9
            pressureLabel(k).Location = New System.Drawing.Point(pressureText(k - 5).Right + 5, pressureLabel(k - 5).Top)
        Next k

        pressureValueLabel.Location = New System.Drawing.Point(10, pressureText(UBound(pressureText)).Bottom + 10)

        PressureFrame.Size = New Point(frameWidth, pressureValueLabel.Bottom + 10)

        'user frame 1,2,3
        For n = 0 To 2
            ' Each user frame takes its height from its tab page, less 20 pixels, so this needs
            ' the pages that setupTab created.
            userFrame(n).Size = New Point(frameWidth, userTab(n).Height - 20)
            userFrame(n).Location = New System.Drawing.Point(10, 10)
            userEnable(n).Location = New System.Drawing.Point(10, 20)
            userNameLabel(n).Location = New System.Drawing.Point(10, userEnable(n).Bottom + 10)
            userNameText(n).Location = New System.Drawing.Point(textLeft - textLeftOffset, userNameLabel(n).Top)
            userLabel(n, 0).Location = New System.Drawing.Point(10, userNameLabel(n).Bottom + 10)
            userText(n, 0).Location = New System.Drawing.Point(textLeft - textLeftOffset, userLabel(n, 0).Top)
            For k = 1 To 3
                userLabel(n, k).Location = New System.Drawing.Point(10, userLabel(n, k - 1).Bottom + 10)
                ' Labels step down from the previous label's Bottom and boxes from the previous
                ' box's Bottom, each with a 10 pixel gap, so each column is spaced by its own
                ' control heights.
                userText(n, k).Location = New System.Drawing.Point(userText(n, k - 1).Left, userText(n, k - 1).Bottom + 10)
            Next k
            userValueLabel(n).Location = New System.Drawing.Point(userLabel(n, 3).Left, userLabel(n, 3).Bottom + 20)
        Next n

        'sensor frame
        PictureBox1.Location = New System.Drawing.Point(controllerFrame.Right + 30, 50)

        'config frame
        configFrame.Location = New System.Drawing.Point(10, 10)
        ' configFrame's height follows PictureBox1.
        configFrame.Size = New Point(frameWidth, PictureBox1.Height)

        configLabel.Location = New System.Drawing.Point(10, 15)

        configButton(0).Location = New System.Drawing.Point(10, configLabel.Bottom + 10)
        For k = 1 To UBound(configButton)
            configButton(k).Location = New System.Drawing.Point(configButton(k - 1).Left, configButton(k - 1).Bottom + 10)
        Next k

        ' The tab control fills the client area with a 10 pixel margin on each side. The 830 by
        ' 360 client size from setupWindow gives a control of 810 by 340.
        configTabControl.Location = New System.Drawing.Point(10, 10)
        configTabControl.Height = Me.ClientSize.Height - 20
        configTabControl.Width = Me.ClientSize.Width - 20
    End Sub

    ''' <summary>
    ''' windowWithFocus tells frmGlobal which window is active. This form reports
    ''' frmConfigWindowNumber here and clears it to 0 on Deactivate.
    ''' </summary>
    Private Sub frmStage_Activated(ByVal sender As Object, ByVal e As System.EventArgs) Handles Me.Activated
        frmGlobal.windowWithFocus = frmConfigWindowNumber
    End Sub

    Private Sub frmStage_Deactivate(ByVal sender As Object, ByVal e As System.EventArgs) Handles Me.Deactivate
        frmGlobal.windowWithFocus = 0
    End Sub

    ''' <summary>
    ''' A user close marks the window closed in saveWindow, while other close reasons leave the flag
    ''' alone. When overrideDisposeFlag is set, the close is cancelled and the form is only hidden,
    ''' so its controls and state remain for the next setupWindow.
    ''' </summary>
    Private Sub frmStage_FormClosing(ByVal sender As Object, ByVal e As System.Windows.Forms.FormClosingEventArgs) Handles Me.FormClosing
        If e.CloseReason = CloseReason.UserClosing Then
            frmGlobal.saveWindow(windowNumber).open = False
        End If
        frmGlobal.saveWindow(windowNumber).windowState = Me.WindowState
        If frmGlobal.overrideDisposeFlag Then
            e.Cancel = True
            Me.Visible = False
        End If
    End Sub

    ''' <summary>
    ''' Shows the form at its saved place. Top, Left and the 830 by 360 client size are applied only
    ''' in the normal state, then the saved window state is applied. moveForm runs once the form is
    ''' visible, and loadData runs last so the shown values match engineData.
    ''' </summary>
    Public Sub setupWindow()
        frmGlobal.saveWindow(windowNumber).open = True
        If Me.WindowState = FormWindowState.Normal Then
            Me.Top = frmGlobal.saveWindow(windowNumber).top
            Me.Left = frmGlobal.saveWindow(windowNumber).left
            Me.ClientSize = New System.Drawing.Size(830, 360)
        End If
        Me.WindowState = frmGlobal.saveWindow(windowNumber).windowState
        Me.Visible = True
        Call moveForm()
        loadData()
    End Sub

    ''' <summary>
    ''' Only the normal state is saved, so a maximised or minimised window does not overwrite the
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
    ''' Every resize, including each step while dragging, re-runs the layout. Saving the position
    ''' waits for ResizeEnd.
    ''' </summary>
    Private Sub frmConfig_Resize(ByVal sender As Object, ByVal e As System.EventArgs) Handles Me.Resize
        Call moveForm()
    End Sub

    Private Sub frmStage_ResizeEnd(ByVal sender As Object, ByVal e As System.EventArgs) Handles MyBase.ResizeEnd
        Call SaveFormPosition()
        Me.Refresh()
    End Sub

    ''' <summary>
    ''' The check box handlers share one pattern. Each turns the check into 1 or 0, stores and sends
    ''' it only if it differs from engineData, and then always refreshes the enabled state of the
    ''' frame. They do nothing while setupFlag is set, so the Checked assignments in loadData are
    ''' not echoed back.
    ''' </summary>
    Private Sub tpsCheck_CheckedChanged(ByVal sender As Object, ByVal e As System.EventArgs) Handles tpsCheck.CheckedChanged
        If setupFlag = True Then
            Exit Sub
        End If
        Dim newBool As Byte
        If tpsCheck.Checked = True Then
            newBool = 1
        Else
            newBool = 0
        End If
        If newBool <> frmGlobal.engineData.tpsEnable Then
            frmGlobal.engineData.tpsEnable = newBool
            Call com.writeConfig()
        End If
        Call setupEnables()
    End Sub

    ''' <summary>
    ''' Same pattern as tpsCheck_CheckedChanged, applied to rpmEnable.
    ''' </summary>
    Private Sub rpmCheck_CheckedChanged(ByVal sender As Object, ByVal e As System.EventArgs) Handles rpmCheck.CheckedChanged
        If setupFlag = True Then
            Exit Sub
        End If
        Dim newBool As Byte
        If rpmCheck.Checked = True Then
            newBool = 1
        Else
            newBool = 0
        End If
        If newBool <> frmGlobal.engineData.rpmEnable Then
            frmGlobal.engineData.rpmEnable = newBool
            Call com.writeConfig()
        End If
        Call setupEnables()
    End Sub

    ''' <summary>
    ''' Same pattern, applied to speedEnable.
    ''' </summary>
    Private Sub speedCheck_CheckedChanged(ByVal sender As Object, ByVal e As System.EventArgs) Handles speedCheck.CheckedChanged
        If setupFlag = True Then
            Exit Sub
        End If
        Dim newBool As Byte
        If speedCheck.Checked = True Then
            newBool = 1
        Else
            newBool = 0
        End If
        If newBool <> frmGlobal.engineData.speedEnable Then
            frmGlobal.engineData.speedEnable = newBool
            Call com.writeConfig()
        End If
        Call setupEnables()
    End Sub

    ''' <summary>
    ''' Same pattern, applied to lambdaEnable.
    ''' </summary>
    Private Sub lambdaCheck_CheckedChanged(ByVal sender As Object, ByVal e As System.EventArgs) Handles lambdaCheck.CheckedChanged
        If setupFlag = True Then
            Exit Sub
        End If
        Dim newBool As Byte
        If lambdaCheck.Checked = True Then
            newBool = 1
        Else
            newBool = 0
        End If
        If newBool <> frmGlobal.engineData.lambdaEnable Then
            frmGlobal.engineData.lambdaEnable = newBool
            Call com.writeConfig()
        End If
        Call setupEnables()
    End Sub

    ''' <summary>
    ''' Same pattern, applied to mapEnable. setupEnables then applies the GM sensor rule to the
    ''' calibration rows.
    ''' </summary>
    Private Sub mapCheck_CheckedChanged(ByVal sender As Object, ByVal e As System.EventArgs) Handles mapCheck.CheckedChanged
        If setupFlag = True Then
            Exit Sub
        End If
        Dim newBool As Byte
        If mapCheck.Checked = True Then
            newBool = 1
        Else
            newBool = 0
        End If
        If newBool <> frmGlobal.engineData.mapEnable Then
            frmGlobal.engineData.mapEnable = newBool
            Call com.writeConfig()
        End If
        Call setupEnables()
    End Sub

    ''' <summary>
    ''' Same pattern, applied to pressureEnable.
    ''' </summary>
    Private Sub pressureCheck_CheckedChanged(ByVal sender As Object, ByVal e As System.EventArgs) Handles pressureCheck.CheckedChanged
        If setupFlag = True Then
            Exit Sub
        End If
        Dim newBool As Byte
        If pressureCheck.Checked = True Then
            newBool = 1
        Else
            newBool = 0
        End If
        If newBool <> frmGlobal.engineData.pressureEnable Then
            frmGlobal.engineData.pressureEnable = newBool
            Call com.writeConfig()
        End If
        Call setupEnables()
    End Sub

    ''' <summary>
    ''' Enables or greys each frame's controls from the enable flags in engineData, not from the
    ''' check boxes, so it reflects what was last stored. It runs after loadData and after changes
    ''' to enable flags, units, and the MAP and pressure sensor types. At the end, a visible frmData
    ''' is rebuilt so it matches.
    ''' </summary>
    Private Sub setupEnables()
        Dim enableBool As Boolean
        Dim k As Integer

        If frmGlobal.engineData.tpsEnable > 0 Then
            enableBool = True
        Else
            enableBool = False
        End If

        For k = 0 To UBound(tpsText)
            tpsText(k).Enabled = enableBool
        Next k

        For k = 0 To UBound(tpsLabel)
            tpsLabel(k).Enabled = enableBool
        Next k
        tpsValueLabel.Enabled = enableBool

        '-----------
        If frmGlobal.engineData.rpmEnable > 0 Then
            enableBool = True
        Else
            enableBool = False
        End If

        For k = 0 To UBound(rpmLabel)
            rpmLabel(k).Enabled = enableBool
        Next k

        For k = 0 To UBound(rpmText)
            rpmText(k).Enabled = enableBool
        Next k
        rpmMultCombo.Enabled = enableBool
        rpmMultLabel.Enabled = enableBool
        rpmValueLabel.Enabled = enableBool

        '-----------
        If frmGlobal.engineData.mapEnable > 0 Then
            enableBool = True
        Else
            enableBool = False
        End If

        For k = 0 To UBound(mapLabel)
            mapLabel(k).Enabled = enableBool
        Next k

        For k = 0 To UBound(mapText)
            mapText(k).Enabled = enableBool
        Next k
        mapValueLabel.Enabled = enableBool
        mapUnitsCombo.Enabled = enableBool
        mapUnitsLabel.Enabled = enableBool
        mapCombo.Enabled = enableBool

        ' For the three GM MAP types, the calibration rows and their unit labels are greyed even
        ' while MAP is enabled. Any other type leaves them as set just above.
        If frmGlobal.engineData.mapType = MAP_TYPE_GM_1 Or frmGlobal.engineData.mapType = MAP_TYPE_GM_2 Or frmGlobal.engineData.mapType = MAP_TYPE_GM_3 Then
            mapLabel(0).Enabled = False
            mapLabel(1).Enabled = False
            mapText(0).Enabled = False
            mapText(1).Enabled = False
            mapLabel(5).Enabled = False 'display units
            mapLabel(6).Enabled = False 'display units
        End If

        '-----------
        If frmGlobal.engineData.pressureEnable > 0 Then
            enableBool = True
        Else
            enableBool = False
        End If

        For k = 0 To UBound(pressureLabel)
            pressureLabel(k).Enabled = enableBool
        Next k

        For k = 0 To UBound(pressureText)
            pressureText(k).Enabled = enableBool
        Next k
        pressureValueLabel.Enabled = enableBool
        pressureUnitsCombo.Enabled = enableBool
        pressureUnitsLabel.Enabled = enableBool
        pressureCombo.Enabled = enableBool

        ' Pressure calibration rows 0 and 1, with their unit labels, are editable only for
        ' PRESSURE_TYPE_USER.
        If frmGlobal.engineData.pressureType = PRESSURE_TYPE_USER Then
            enableBool = True
        Else
            enableBool = False
        End If
        pressureLabel(0).Enabled = enableBool
        pressureLabel(1).Enabled = enableBool
        pressureText(0).Enabled = enableBool
        pressureText(1).Enabled = enableBool
        pressureLabel(5).Enabled = enableBool
        pressureLabel(6).Enabled = enableBool

        '-----------
        If frmGlobal.engineData.lambdaEnable > 0 Then
            enableBool = True
        Else
            enableBool = False
        End If
        lambdaValueLabel.Enabled = enableBool

        For k = 0 To UBound(lambdaLabel)
            lambdaLabel(k).Enabled = enableBool
        Next k

        For k = 0 To UBound(lambdaText)
            lambdaText(k).Enabled = enableBool
        Next k
        lambdaUnitsCombo.Enabled = enableBool
        lambdaUnitsLabel.Enabled = enableBool
        lambdaFuelTypeCombo.Enabled = enableBool
        lambdaFuelTypeLabel.Enabled = enableBool

        '-----------
        If frmGlobal.engineData.speedEnable > 0 Then
            enableBool = True
        Else
            enableBool = False
        End If

        For k = 0 To UBound(speedLabel)
            speedLabel(k).Enabled = enableBool
        Next k

        For k = 0 To UBound(speedText)
            speedText(k).Enabled = enableBool
        Next k

        Dim h As Integer
        ' SpeedButton, which opens the speed dialog, follows the speed enable as well.
        SpeedButton.Enabled = enableBool
        speedUnitsCombo.Enabled = enableBool
        speedUnitsLabel.Enabled = enableBool
        speedValueLabel.Enabled = enableBool
        speedSensorCombo.Enabled = enableBool

        '------user
        For h = 0 To 2
            ' Each user input's controls follow that input's own enable flag.
            If frmGlobal.engineData.user(h).enable > 0 Then
                enableBool = True
            Else
                enableBool = False
            End If

            For k = 0 To UBound(userLabel, 2)
                userLabel(h, k).Enabled = enableBool
            Next k

            For k = 0 To UBound(userText, 2)
                userText(h, k).Enabled = enableBool
            Next k

            userNameLabel(h).Enabled = enableBool
            userNameText(h).Enabled = enableBool
            userValueLabel(h).Enabled = enableBool
        Next h

        ' setupForm on frmData is called only while it is visible.
        If frmData.Visible Then
            frmData.setupForm()
        End If
    End Sub

    ''' <summary>
    ''' The speed dialog is modal. loadData afterwards shows whatever engineData holds once the
    ''' dialog closes.
    ''' </summary>
    Private Sub SpeedButton_Click(ByVal sender As Object, ByVal e As System.EventArgs) Handles SpeedButton.Click
        frmSpeed.ShowDialog(Me)
        Call loadData()
    End Sub

    ''' <summary>
    ''' Converts the edited speed box back into engineData. The value and Tag are read before the
    ''' setupFlag test, but nothing is stored while the flag is set. On a change, loadData runs
    ''' first so the box shows the value as it reads back from ECU units, and then writeConfig sends
    ''' the configuration.
    ''' </summary>
    Private Sub speedTextLostFocus(ByVal sender As Object, ByVal e As System.EventArgs)
        With DirectCast(sender, MyTextBox)
            Dim k As Integer
            Dim value As Single
            Dim changeFlag As Boolean
            Dim value2 As Short
            Dim value3 As UInteger

            value = .myValue
            k = .Tag
            If setupFlag = True Then
                Return
            End If

            changeFlag = False
            Select Case k
                Case 0
                    ' Pulses per distance is kept in an unsigned integer. Assigning the Single
                    ' rounds it, so 4000.6 becomes 4001.
                    value3 = value
                    If frmGlobal.engineData.speedPulsesPerMileLong <> value3 Then
                        frmGlobal.engineData.speedPulsesPerMileLong = value3
                        changeFlag = True
                    End If
                Case 1
                    ' speedToEcuUnits converts from the current display units into the stored
                    ' Short.
                    value2 = frmGlobal.speedToEcuUnits(value)
                    If frmGlobal.engineData.speedMin <> value2 Then
                        frmGlobal.engineData.speedMin = value2
                        changeFlag = True
                    End If
                Case 2
                    value2 = frmGlobal.speedToEcuUnits(value)
                    If frmGlobal.engineData.speedMax <> value2 Then
                        frmGlobal.engineData.speedMax = value2
                        changeFlag = True
                    End If
                Case 3
                    value2 = frmGlobal.timeToEcuUnits(value)
                    If frmGlobal.engineData.speedTimeOut <> value2 Then
                        frmGlobal.engineData.speedTimeOut = value2
                        changeFlag = True
                    End If
                Case Else
            End Select

            If changeFlag Then
                Call loadData()
                Call com.writeConfig()
            End If
        End With
    End Sub

    ''' <summary>
    ''' Has the same shape as speedTextLostFocus. The RPM limits are stored as whole RPM with no
    ''' conversion, and the two times go through timeToEcuUnits.
    ''' </summary>
    Private Sub rpmTextLostFocus(ByVal sender As Object, ByVal e As System.EventArgs)
        With DirectCast(sender, MyTextBox)
            Dim k As Short
            Dim value As Single
            Dim changeFlag As Boolean
            Dim value2 As Short

            k = .Tag
            value = .myValue
            If setupFlag = True Then
                Return
            End If

            changeFlag = False
            Select Case k
                Case 0
                    ' CShort rounds halves to even, so 2500.5 stores 2500 and 2501.5 stores 2502.
                    value2 = CShort(value)
                    If frmGlobal.engineData.rpmMin <> value2 Then
                        frmGlobal.engineData.rpmMin = value2
                        changeFlag = True
                    End If
                Case 1
                    value2 = CShort(value)
                    If frmGlobal.engineData.rpmMax <> value2 Then
                        frmGlobal.engineData.rpmMax = value2
                        changeFlag = True
                    End If
                Case 2
                    value2 = frmGlobal.timeToEcuUnits(value)
                    If frmGlobal.engineData.rpmTimeOut <> value2 Then
                        frmGlobal.engineData.rpmTimeOut = value2
                        changeFlag = True
                    End If
                Case 3
                    value2 = frmGlobal.timeToEcuUnits(value)
                    If frmGlobal.engineData.rpmDelay <> value2 Then
                        frmGlobal.engineData.rpmDelay = value2
                        changeFlag = True
                    End If
                Case Else
                    ' setupForm sets Tags 0 to 3, so this branch runs only for a box whose Tag
                    ' holds something else.
                    MsgBox("rpmText: Error")
            End Select

            If changeFlag Then
                Call loadData()
                Call com.writeConfig()
            End If
        End With
    End Sub

    ''' <summary>
    ''' The voltages and the arm percentage go through voltsToEcuUnits and percentToEcuUnits, the
    ''' counterparts of the conversions loadData uses for these rows.
    ''' </summary>
    Private Sub tpsTextLostFocus(ByVal sender As Object, ByVal e As System.EventArgs)
        With DirectCast(sender, MyTextBox)
            Dim k As Integer
            Dim value As Single
            Dim changeFlag As Boolean
            Dim value2 As Short

            k = .Tag
            value = .myValue
            If setupFlag = True Then
                Return
            End If

            changeFlag = False
            Select Case k
                Case 0
                    value2 = frmGlobal.voltsToEcuUnits(value)
                    If frmGlobal.engineData.tpsClosedVoltage <> value2 Then
                        frmGlobal.engineData.tpsClosedVoltage = value2
                        changeFlag = True
                    End If
                Case 1
                    value2 = frmGlobal.voltsToEcuUnits(value)
                    If frmGlobal.engineData.tpsOpenVoltage <> value2 Then
                        frmGlobal.engineData.tpsOpenVoltage = value2
                        changeFlag = True
                    End If
                Case 2
                    value2 = frmGlobal.percentToEcuUnits(value)
                    If frmGlobal.engineData.tpsArmPercent <> value2 Then
                        frmGlobal.engineData.tpsArmPercent = value2
                        changeFlag = True
                    End If
                Case 3
                    value2 = frmGlobal.timeToEcuUnits(value)
                    If frmGlobal.engineData.tpsTimeOut <> value2 Then
                        frmGlobal.engineData.tpsTimeOut = value2
                        changeFlag = True
                    End If
                Case Else
            End Select

            If changeFlag Then
                Call loadData()
                Call com.writeConfig()
            End If
        End With
    End Sub

    ''' <summary>
    ''' MAP rows 0 to 3 are converted with the current mapType and mapUnitsType, so the same typed
    ''' number stores differently under psi and kPa.
    ''' </summary>
    Private Sub mapTextLostFocus(ByVal sender As Object, ByVal e As System.EventArgs)
        With DirectCast(sender, MyTextBox)
            Dim k As Integer
            Dim value As Single
            Dim changeFlag As Boolean
            Dim value2 As Short

            k = .Tag
            value = .myValue
            If setupFlag = True Then
                Return
            End If

            changeFlag = False
            Select Case k
                Case 0
                    value2 = frmGlobal.pressureToEcuUnits(value, frmGlobal.engineData.mapType, frmGlobal.engineData.mapUnitsType, False)
                    If frmGlobal.engineData.mapCalLow <> value2 Then
                        frmGlobal.engineData.mapCalLow = value2
                        changeFlag = True
                    End If
                Case 1
                    value2 = frmGlobal.pressureToEcuUnits(value, frmGlobal.engineData.mapType, frmGlobal.engineData.mapUnitsType, False)
                    If frmGlobal.engineData.mapCalHigh <> value2 Then
                        frmGlobal.engineData.mapCalHigh = value2
                        changeFlag = True
                    End If
                Case 2
                    value2 = frmGlobal.pressureToEcuUnits(value, frmGlobal.engineData.mapType, frmGlobal.engineData.mapUnitsType, False)
                    If frmGlobal.engineData.mapRangeLow <> value2 Then
                        frmGlobal.engineData.mapRangeLow = value2
                        changeFlag = True
                    End If
                Case 3
                    value2 = frmGlobal.pressureToEcuUnits(value, frmGlobal.engineData.mapType, frmGlobal.engineData.mapUnitsType, False)
                    If frmGlobal.engineData.mapRangeHigh <> value2 Then
                        frmGlobal.engineData.mapRangeHigh = value2
                        changeFlag = True
                    End If
                Case 4
                    value2 = frmGlobal.timeToEcuUnits(value)
                    If frmGlobal.engineData.mapTimeOut <> value2 Then
                        frmGlobal.engineData.mapTimeOut = value2
                        changeFlag = True
                    End If
                Case Else
            End Select

            If changeFlag Then
                Call loadData()
                Call com.writeConfig()
            End If
        End With
    End Sub

    ''' <summary>
    ''' Lambda rows 0 to 3 are converted with lambdaToEcuUnits and the same False flag that loadData
    ''' passes to ecuUnitsToLambda. Row 4 is a time.
    ''' </summary>
    Private Sub lambdaTextLostFocus(ByVal sender As Object, ByVal e As System.EventArgs)
        With DirectCast(sender, MyTextBox)
            Dim k As Integer
            Dim value As Single
            Dim changeFlag As Boolean
            Dim value2 As Short

            k = .Tag
            value = .myValue
            If setupFlag = True Then
                Return
            End If

            changeFlag = False
            Select Case k
                Case 0
                    value2 = frmGlobal.lambdaToEcuUnits(value, False)
                    If frmGlobal.engineData.lambdaCal_5V <> value2 Then
                        frmGlobal.engineData.lambdaCal_5V = value2
                        changeFlag = True
                    End If
                Case 1
                    value2 = frmGlobal.lambdaToEcuUnits(value, False)
                    If frmGlobal.engineData.lambdaCal_0V <> value2 Then
                        frmGlobal.engineData.lambdaCal_0V = value2
                        changeFlag = True
                    End If
                Case 2
                    value2 = frmGlobal.lambdaToEcuUnits(value, False)
                    If frmGlobal.engineData.lambdaRangeLow <> value2 Then
                        frmGlobal.engineData.lambdaRangeLow = value2
                        changeFlag = True
                    End If
                Case 3
                    value2 = frmGlobal.lambdaToEcuUnits(value, False)
                    If frmGlobal.engineData.lambdaRangeHigh <> value2 Then
                        frmGlobal.engineData.lambdaRangeHigh = value2
                        changeFlag = True
                    End If
                Case 4
                    value2 = frmGlobal.timeToEcuUnits(value)
                    If frmGlobal.engineData.lambdaTimeOut <> value2 Then
                        frmGlobal.engineData.lambdaTimeOut = value2
                        changeFlag = True
                    End If
                Case Else
            End Select

            If changeFlag Then
                Call loadData()
                Call com.writeConfig()
            End If
        End With
    End Sub

    ''' <summary>
    ''' The combo lists frmGlobal.speedSensorTypeArray in order, so SelectedIndex is stored directly
    ''' as the sensor type. No reload follows, because no box depends on it.
    ''' </summary>
    Private Sub speedSensorComboSelectedIndexChanged(ByVal sender As Object, ByVal e As System.EventArgs)
        Dim k As Byte
        If setupFlag = True Then
            Return
        End If
        k = speedSensorCombo.SelectedIndex
        If frmGlobal.engineData.speedSensorType <> k Then
            frmGlobal.engineData.speedSensorType = k
            Call com.writeConfig()
        End If
    End Sub

    Private Sub speedUnitsComboSelectedIndexChanged(ByVal sender As Object, ByVal e As System.EventArgs)
        Dim k As Byte

        If setupFlag = True Then
            Return
        End If

        k = speedUnitsCombo.SelectedIndex
        If frmGlobal.engineData.speedUnits <> k Then
            frmGlobal.engineData.speedUnits = k
            Call com.writeConfig()
            ' A units change here relabels only; this handler does not rescale the stored speed
            ' limits. setupEnables locks again the rows that updateUnits enabled.
            Call updateUnits()
            Call setupEnables()
        End If
    End Sub

    ''' <summary>
    ''' pickRpmMultFactor returns True only when the stored multiplier index actually changed, so
    ''' the configuration is sent only for a real change.
    ''' </summary>
    Private Sub rpmMultComboSelectedIndexChanged(ByVal sender As Object, ByVal e As System.EventArgs) Handles rpmMultCombo.SelectedIndexChanged
        If setupFlag = True Then
            Exit Sub
        End If
        If pickRpmMultFactor() Then
            Call com.writeConfig()
        End If
    End Sub

    ''' <summary>
    ''' pickLambdaFuelTypeFactor returns True whenever the selected text is found, so any selection
    ''' sends the configuration.
    ''' </summary>
    Private Sub lambdaFuelTypeComboSelectedIndexChanged(ByVal sender As Object, ByVal e As System.EventArgs)
        If setupFlag = True Then
            Exit Sub
        End If
        If pickLambdaFuelTypeFactor() Then
            Call com.writeConfig()
        End If
    End Sub

    ''' <summary>
    ''' Converts the stored lambda range limits between lambda and AFR after lambdaUnitsType has
    ''' been set to the new units. v is the ratio for the stored fuel type, and 14.7 is used for
    ''' gasoline and any unknown type. Going to lambda divides by v, going to AFR multiplies, and
    ''' CShort rounds the result. For example, a gasoline high limit of 150 becomes 150 / 14.7 =
    ''' 10.2, stored as 10. The 5 V and 0 V calibration points are left unchanged.
    ''' </summary>
    Private Sub fixLambda()
        Dim f, v As Single
        Select Case frmGlobal.engineData.lambdaFuelType
            Case LAMBDA_FUEL_TYPE_GASOLINE
                v = 14.7
            Case LAMBDA_FUEL_TYPE_LPG
                v = 15.5
            Case LAMBDA_FUEL_TYPE_METHANOL
                v = 6.47
            Case LAMBDA_FUEL_TYPE_CNG
                v = 17.0
            Case LAMBDA_FUEL_TYPE_E100
                v = 9.0
            Case LAMBDA_FUEL_TYPE_E90
                v = 9.5
            Case LAMBDA_FUEL_TYPE_E85
                v = 9.8
            Case LAMBDA_FUEL_TYPE_E70
                v = 10.7
            Case Else
                v = 14.7
        End Select
        If frmGlobal.engineData.lambdaUnitsType = DISPLAY_LAMBDA Then 'to lambda
            f = frmGlobal.engineData.lambdaRangeHigh / v
            frmGlobal.engineData.lambdaRangeHigh = CShort(f)
            f = frmGlobal.engineData.lambdaRangeLow / v
            frmGlobal.engineData.lambdaRangeLow = CShort(f)
        Else 'to afr
            f = frmGlobal.engineData.lambdaRangeHigh * v
            frmGlobal.engineData.lambdaRangeHigh = CShort(f)
            f = frmGlobal.engineData.lambdaRangeLow * v
            frmGlobal.engineData.lambdaRangeLow = CShort(f)
        End If
    End Sub

    ''' <summary>
    ''' The order is: store the units, rescale the ranges with fixLambda, send, then reload so the
    ''' boxes show the rescaled values, relabel the units, and refresh the enabled states.
    ''' </summary>
    Private Sub lambdaUnitsComboSelectedIndexChanged(ByVal sender As Object, ByVal e As System.EventArgs)
        Dim k As Byte

        If setupFlag = True Then
            Return
        End If

        k = lambdaUnitsCombo.SelectedIndex
        If frmGlobal.engineData.lambdaUnitsType <> k Then
            frmGlobal.engineData.lambdaUnitsType = k
            Call fixLambda()
            Call com.writeConfig()
            Call loadData()
            Call updateUnits()
            Call setupEnables()
        End If
    End Sub

    ''' <summary>
    ''' The selection is printed to the debug output before the setupFlag test, so it also appears
    ''' during loadData. After a change, frmMain.setupControllerType is called so the main window
    ''' follows the new output type.
    ''' </summary>
    Private Sub controllerComboSelectedIndexChanged(ByVal sender As Object, ByVal e As System.EventArgs)
        Dim k As Byte
        Debug.Print(" controllerCombo.SelectedIndex " & controllerCombo.SelectedIndex)
        If setupFlag = True Then
            Return
        End If

        k = controllerCombo.SelectedIndex
        If frmGlobal.engineData.controllerType <> k Then
            frmGlobal.engineData.controllerType = k
            Call com.writeConfig()
            Call frmMain.setupControllerType()
        End If
    End Sub

    ''' <summary>
    ''' Works like the controller handler, for output 4. After a change, frmMain.setupStage4Type is
    ''' called.
    ''' </summary>
    Private Sub stage4ComboSelectedIndexChanged(ByVal sender As Object, ByVal e As System.EventArgs)
        Dim k As Byte

        Debug.Print(" stage4Combo.SelectedIndex " & stage4Combo.SelectedIndex)
        If setupFlag = True Then
            Return
        End If

        k = stage4Combo.SelectedIndex
        If frmGlobal.engineData.stage4Type <> k Then
            frmGlobal.engineData.stage4Type = k
            Call com.writeConfig()
            Call frmMain.setupStage4Type()
        End If
    End Sub

    ''' <summary>
    ''' Rescales the stored MAP range, and for MAP_TYPE_USER also the calibration points, after
    ''' mapUnitsType has changed, choosing the factor by the new units. CShort rounds each result: a
    ''' range of 100 becomes 100 * 1.4503825 = 145.04, stored as 145, and going back gives 145 *
    ''' 0.68947333 = 99.97, stored as 100.
    ''' </summary>
    Private Sub correctMap()
        Dim k As Single
        If frmGlobal.engineData.mapUnitsType = PRESSURE_UNITS_PSI Then ' psi- kpa
            k = 1.4503825
        Else ' kpa - psi
            k = 0.68947333
        End If
        frmGlobal.engineData.mapRangeHigh = CShort(frmGlobal.engineData.mapRangeHigh * k)
        frmGlobal.engineData.mapRangeLow = CShort(frmGlobal.engineData.mapRangeLow * k)

        If frmGlobal.engineData.mapType = MAP_TYPE_USER Then 'from psi
            frmGlobal.engineData.mapCalHigh = CShort(frmGlobal.engineData.mapCalHigh * k)
            frmGlobal.engineData.mapCalLow = CShort(frmGlobal.engineData.mapCalLow * k)
        End If

        ' Other windows that show MAP values are reloaded here, and only while visible.
        If frmWaterMethControl.Visible Then
            frmWaterMethControl.loadData()
        End If
        If frmMain.frmStageOne.Visible Then
            frmMain.frmStageOne.loadData()
        End If
        If frmMain.frmStageTwo.Visible Then
            frmMain.frmStageTwo.loadData()
        End If
        If frmMain.frmStageThree.Visible Then
            frmMain.frmStageThree.loadData()
        End If
        If frmMain.frmStageFour.Visible Then
            frmMain.frmStageFour.loadData()
        End If
        If frmMain.frmStageAfr.Visible Then
            frmMain.frmStageAfr.loadData()
        End If
    End Sub

    ''' <summary>
    ''' Performs the same rescaling for the N2O pressure values with its own pair of factors. For
    ''' example, 1000 becomes 1000 * 0.14503825 = 145.04, stored as 145, and going back gives 145 *
    ''' 6.8947334 = 999.74, stored as 1000. Unlike correctMap, it reloads no other windows.
    ''' </summary>
    Private Sub correctPressure()
        Dim k As Single
        If frmGlobal.engineData.pressureUnitsType = PRESSURE_UNITS_PSI Then ' psi from kpa
            k = 0.14503825
        Else ' kpa from psi
            k = 6.8947334
        End If
        frmGlobal.engineData.pressureRangeHigh = CShort(frmGlobal.engineData.pressureRangeHigh * k)
        frmGlobal.engineData.pressureRangeLow = CShort(frmGlobal.engineData.pressureRangeLow * k)

        If frmGlobal.engineData.pressureType = PRESSURE_TYPE_USER Then 'from psi
            frmGlobal.engineData.pressureCalHigh = CShort(frmGlobal.engineData.pressureCalHigh * k)
            frmGlobal.engineData.pressureCalLow = CShort(frmGlobal.engineData.pressureCalLow * k)
        End If
    End Sub

    ''' <summary>
    ''' The order matters. The new units are stored before pickMapCalValues and correctMap read
    ''' them. The change is sent before the boxes reload. setupMapRanges resets format and limits
    ''' before loadData reformats the text.
    ''' </summary>
    Private Sub mapUnitsComboSelectedIndexChanged(ByVal sender As Object, ByVal e As System.EventArgs)
        Dim k As Byte

        If setupFlag = True Then
            Return
        End If

        k = mapUnitsCombo.SelectedIndex
        If frmGlobal.engineData.mapUnitsType <> k Then
            frmGlobal.engineData.mapUnitsType = k
            Call frmGlobal.pickMapCalValues(frmGlobal.engineData.mapType, frmGlobal.engineData.mapUnitsType)
            Call correctMap()
            Call com.writeConfig()
            Call setupMapRanges()
            Call loadData()
            Call updateUnits()
            Call setupEnables()
        End If
    End Sub

    ''' <summary>
    ''' Same sequence as mapUnitsComboSelectedIndexChanged, applied to the N2O pressure sensor with
    ''' pickPressureCalValues and correctPressure.
    ''' </summary>
    Private Sub pressureUnitsComboSelectedIndexChanged(ByVal sender As Object, ByVal e As System.EventArgs)
        Dim k As Byte
        If setupFlag = True Then
            Return
        End If
        k = pressureUnitsCombo.SelectedIndex
        If frmGlobal.engineData.pressureUnitsType <> k Then
            frmGlobal.engineData.pressureUnitsType = k
            Call frmGlobal.pickPressureCalValues(frmGlobal.engineData.pressureType, frmGlobal.engineData.pressureUnitsType)
            Call correctPressure()
            Call com.writeConfig()
            Call setupPressureRanges()
            Call loadData()
            Call updateUnits()
            Call setupEnables()
        End If
    End Sub

    ''' <summary>
    ''' The new type and current units go to pickMapCalValues before sending. correctMap is not
    ''' called, because the units have not changed. setupEnables at the end re-applies the GM rule
    ''' to the calibration rows.
    ''' </summary>
    Private Sub mapComboSelectedIndexChanged(ByVal sender As Object, ByVal e As System.EventArgs)
        Dim k As Byte

        If setupFlag = True Then
            Return
        End If
        k = mapCombo.SelectedIndex
        If frmGlobal.engineData.mapType <> k Then
            frmGlobal.engineData.mapType = k
            Call frmGlobal.pickMapCalValues(frmGlobal.engineData.mapType, frmGlobal.engineData.mapUnitsType)
            Call com.writeConfig()
            Call setupMapRanges()
            Call loadData()
            Call updateUnits()
            Call setupEnables()
        End If
    End Sub

    ''' <summary>
    ''' Finds the selected text in frmGlobal.rpmMultArrayMaster and stores that index, because the
    ''' combo shows rpmMultArray, whose positions need not match the master's. If the text appears
    ''' more than once, the last match wins. If it is missing, an error box is shown and nothing
    ''' changes. Returns True only when rpmMult changed.
    ''' </summary>
    Private Function pickRpmMultFactor() As Boolean
        Dim ndx As Integer
        pickRpmMultFactor = False
        Dim holdstr As String
        holdstr = CStr(rpmMultCombo.SelectedItem)
        ndx = -1
        For k = 0 To UBound(frmGlobal.rpmMultArrayMaster, 1)
            If frmGlobal.rpmMultArrayMaster(k) = holdstr Then
                ndx = k
            End If
        Next k
        If ndx > -1 Then
            If frmGlobal.engineData.rpmMult <> ndx Then
                frmGlobal.engineData.rpmMult = CShort(ndx)
                pickRpmMultFactor = True
            End If
        Else
            MsgBox("error")
        End If
    End Function

    ''' <summary>
    ''' Reverse lookup for loadData: takes the master text at the stored rpmMult and selects the
    ''' combo item with the same text.
    ''' </summary>
    Private Sub pickRpmMultIndex()
        Dim s As String

        s = frmGlobal.rpmMultArrayMaster(frmGlobal.engineData.rpmMult)
        rpmMultCombo.SelectedItem = s

    End Sub

    ''' <summary>
    ''' Performs the same text lookup for the fuel type. Unlike pickRpmMultFactor, it stores the
    ''' index and returns True without comparing against the old value.
    ''' </summary>
    Private Function pickLambdaFuelTypeFactor() As Boolean
        Dim ndx As Integer

        pickLambdaFuelTypeFactor = False

        Dim holdstr As String
        holdstr = CStr(lambdaFuelTypeCombo.SelectedItem)
        ndx = -1
        For k = 0 To UBound(frmGlobal.lambdaFuelTypeArrayMaster, 1)
            If frmGlobal.lambdaFuelTypeArrayMaster(k) = holdstr Then
                ndx = k
            End If
        Next k

        If ndx > -1 Then
            frmGlobal.engineData.lambdaFuelType = CByte(ndx)
            pickLambdaFuelTypeFactor = True
        Else
            MsgBox("error")
        End If
    End Function

    ''' <summary>
    ''' Reverse lookup for loadData: selects the combo item whose text matches the master entry at
    ''' the stored lambdaFuelType.
    ''' </summary>
    Private Sub pickLambdaFuelTypeIndex()
        Dim s As String

        s = frmGlobal.lambdaFuelTypeArrayMaster(frmGlobal.engineData.lambdaFuelType)
        lambdaFuelTypeCombo.SelectedItem = s

    End Sub

    ''' <summary>
    ''' Creates the tab control with its ten pages and puts the designer frames into them. Adding a
    ''' frame to a page's Controls takes it from its former parent. The three user-input pages get
    ''' frames built here, each with an enable box, a name box, four number boxes with labels, and a
    ''' value label. Their handlers are wired here too.
    ''' </summary>
    Private Sub setupTab()
        Dim xx As Integer
        Dim yy As Integer

        Me.configTabControl = New System.Windows.Forms.TabControl
        Me.Controls.Add(configTabControl)

        With Me.configTabControl
            .Appearance = TabAppearance.Normal
            .DrawMode = TabDrawMode.OwnerDrawFixed
            .Multiline = False
            ' OwnerDrawFixed makes the control raise DrawItem for each tab, which
            ' configTab_DrawItem handles. Padding adds 20 pixels of horizontal and 5 pixels of
            ' vertical space around each tab's text.
            .Padding = New System.Drawing.Point(20, 5)
        End With

        ' Tab order is fixed: Setup 0, RPM 1, TPS 2, MAP 3, Lambda 4, Speed 5, N2O Pressure 6,
        ' then Input A to C at 7 to 9.
        ctrlTab = New Windows.Forms.TabPage
        configTabControl.Controls.Add(ctrlTab)
        ctrlTab.Text = "Setup"
        ctrlTab.Controls.Add(controllerFrame)

        rpmTab = New Windows.Forms.TabPage
        configTabControl.Controls.Add(rpmTab)
        rpmTab.Text = "RPM"
        rpmTab.Controls.Add(rpmFrame)

        tpsTab = New Windows.Forms.TabPage
        configTabControl.Controls.Add(tpsTab)
        tpsTab.Text = "TPS"
        tpsTab.Controls.Add(tpsFrame)

        mapTab = New Windows.Forms.TabPage
        configTabControl.Controls.Add(mapTab)
        mapTab.Text = "MAP"
        mapTab.Controls.Add(mapFrame)

        lambdaTab = New Windows.Forms.TabPage
        configTabControl.Controls.Add(lambdaTab)
        lambdaTab.Text = "Lambda"
        lambdaTab.Controls.Add(lambdaFrame)

        speedTab = New Windows.Forms.TabPage
        configTabControl.Controls.Add(speedTab)
        speedTab.Text = "Speed"
        speedTab.Controls.Add(speedFrame)

        pressureTab = New Windows.Forms.TabPage
        configTabControl.Controls.Add(pressureTab)
        pressureTab.Text = "N2O Pressure"
        pressureTab.Controls.Add(PressureFrame)

        ' The user frames are built in code, unlike the sensor frames, which come from the
        ' designer.
        For k = 0 To 2
            userTab(k) = New Windows.Forms.TabPage
            configTabControl.Controls.Add(userTab(k))
            userFrame(k) = New MyFrameBox()
            userTab(k).Controls.Add(userFrame(k))
        Next k

        userTab(0).Text = "Input A"
        userTab(1).Text = "Input B"
        userTab(2).Text = "Input C"

        userFrame(0).Text = "Input A"
        userFrame(1).Text = "Input B"
        userFrame(2).Text = "Input C"

        ' On the enable and name boxes, Tag k is the input number, 0 to 2. The number boxes
        ' instead carry the field number.
        For k = 0 To UBound(userEnable)
            userEnable(k) = New System.Windows.Forms.CheckBox
            userFrame(k).Controls.Add(userEnable(k))
            With userEnable(k)
                .Text = "Enable"
                .Tag = k
                AddHandler .CheckedChanged, AddressOf userEnable_CheckedChanged
            End With

            ' userNameText_LostFocus passes this box's text through trimAndPad with a length of 8
            ' before storing it.
            userNameText(k) = New MyStringBox
            userFrame(k).Controls.Add(userNameText(k))
            With userNameText(k)
                .TextAlign = HorizontalAlignment.Center
                .Tag = k
                AddHandler .LostFocus, AddressOf userNameText_LostFocus
            End With

            userNameLabel(k) = New Windows.Forms.Label
            userFrame(k).Controls.Add(userNameLabel(k))
            With userNameLabel(k)
                .Text = "Name"
            End With

            userValueLabel(k) = New Windows.Forms.Label
            userFrame(k).Controls.Add(userValueLabel(k))
            With userValueLabel(k)
                .AutoSize = True
            End With
        Next k

        For xx = 0 To UBound(userText, 1)
            For yy = 0 To UBound(userText, 2)
                userText(xx, yy) = New MyTextBox
                With userText(xx, yy)
                    .TextAlign = HorizontalAlignment.Center
                    ' The Tag is the field, 0 to 3; the input is taken from the box's frame.
                    .Tag = yy
                    ' The volt fields accept 0 to 5, the value fields -1000000 to 1000000, and all
                    ' show two decimals.
                    If yy = 0 Or yy = 1 Then
                        .myMinValue = 0
                        .myMaxValue = 5
                    Else
                        .myMinValue = -1000000
                        .myMaxValue = 1000000
                    End If
                    .myFormat = "F2"
                    AddHandler .LostFocus, AddressOf userText_LostFocus
                End With
                userFrame(xx).Controls.Add(userText(xx, yy))

                userLabel(xx, yy) = New Windows.Forms.Label
                userFrame(xx).Controls.Add(userLabel(xx, yy))
            Next yy
        Next xx

        For xx = 0 To 2
            userLabel(xx, 0).Text = "Volt 1"
            userLabel(xx, 1).Text = "Volt 2"
            userLabel(xx, 2).Text = "Value 1"
            userLabel(xx, 3).Text = "Value 2"
        Next xx


        ' configFrame is never put on a tab page and is hidden here, so its copy buttons are laid
        ' out but not shown.
        configFrame.Visible = False

    End Sub

    ''' <summary>
    ''' Draws each tab's caption centred in its bounds, bold for the selected tab and regular
    ''' otherwise. It returns early while setupFlag is set. A new font is made for each call and
    ''' disposed at the end.
    ''' </summary>
    Private Sub configTab_DrawItem(ByVal sender As System.Object, ByVal e As System.Windows.Forms.DrawItemEventArgs) Handles configTabControl.DrawItem
        Dim objFormat As StringFormat = New StringFormat
        Dim fnt As Font
        Dim rtf As Rectangle

        If setupFlag Then Return

        Dim tabControl As System.Windows.Forms.TabControl = CType(sender, System.Windows.Forms.TabControl)

        objFormat.Alignment = StringAlignment.Center
        objFormat.LineAlignment = StringAlignment.Center

        Dim tabName As String = tabControl.TabPages(e.Index).Text
        rtf = New Rectangle(e.Bounds.Left, e.Bounds.Top, e.Bounds.Width, e.Bounds.Height)

        If e.State = DrawItemState.Selected Then 'Draw Font
            fnt = New Font(tabControl.Font, FontStyle.Bold)
            e.Graphics.DrawString(tabName, fnt, Brushes.Black, rtf, objFormat)
        Else
            fnt = New Font(tabControl.Font, FontStyle.Regular)
            e.Graphics.DrawString(tabName, fnt, Brushes.Black, rtf, objFormat)
        End If
        fnt.Dispose()
        objFormat.Dispose()
    End Sub

    ''' <summary>
    ''' Has the same shape as mapTextLostFocus. Rows 0 to 3 pass the pressure type, the pressure
    ''' units and True to pressureToEcuUnits, matching loadData. Row 4 is a time.
    ''' </summary>
    Private Sub pressureTextLostFocus(ByVal sender As Object, ByVal e As System.EventArgs)
        With DirectCast(sender, MyTextBox)
            Dim k As Integer
            Dim value As Single
            Dim changeFlag As Boolean
            Dim value2 As Short

            k = .Tag
            value = .myValue
            If setupFlag = True Then
                Return
            End If

            changeFlag = False
            Select Case k
                Case 0
                    value2 = frmGlobal.pressureToEcuUnits(value, frmGlobal.engineData.pressureType, frmGlobal.engineData.pressureUnitsType, True)
                    If frmGlobal.engineData.pressureCalLow <> value2 Then
                        frmGlobal.engineData.pressureCalLow = value2
                        changeFlag = True
                    End If
                Case 1
                    value2 = frmGlobal.pressureToEcuUnits(value, frmGlobal.engineData.pressureType, frmGlobal.engineData.pressureUnitsType, True)
                    If frmGlobal.engineData.pressureCalHigh <> value2 Then
                        frmGlobal.engineData.pressureCalHigh = value2
                        changeFlag = True
                    End If
                Case 2
                    value2 = frmGlobal.pressureToEcuUnits(value, frmGlobal.engineData.pressureType, frmGlobal.engineData.pressureUnitsType, True)
                    If frmGlobal.engineData.pressureRangeLow <> value2 Then
                        frmGlobal.engineData.pressureRangeLow = value2
                        changeFlag = True
                    End If
                Case 3
                    value2 = frmGlobal.pressureToEcuUnits(value, frmGlobal.engineData.pressureType, frmGlobal.engineData.pressureUnitsType, True)
                    If frmGlobal.engineData.pressureRangeHigh <> value2 Then
                        frmGlobal.engineData.pressureRangeHigh = value2
                        changeFlag = True
                    End If
                Case 4
                    value2 = frmGlobal.timeToEcuUnits(value)
                    If frmGlobal.engineData.pressureTimeOut <> value2 Then
                        frmGlobal.engineData.pressureTimeOut = value2
                        changeFlag = True
                    End If
                Case Else
            End Select

            If changeFlag Then
                Call loadData()
                Call com.writeConfig()
            End If
        End With
    End Sub

    ''' <summary>
    ''' Same sequence as mapComboSelectedIndexChanged, applied to the pressure type. setupEnables at
    ''' the end decides again whether the calibration rows are editable, since only
    ''' PRESSURE_TYPE_USER allows it.
    ''' </summary>
    Private Sub pressureComboSelectedIndexChanged(ByVal sender As Object, ByVal e As System.EventArgs) Handles pressureCombo.SelectedIndexChanged
        Dim k As Byte
        If setupFlag = True Then
            Return
        End If
        k = pressureCombo.SelectedIndex
        If frmGlobal.engineData.pressureType <> k Then
            frmGlobal.engineData.pressureType = k
            Call frmGlobal.pickPressureCalValues(frmGlobal.engineData.pressureType, frmGlobal.engineData.pressureUnitsType)
            Call com.writeConfig()
            Call setupPressureRanges()
            Call loadData()
            Call updateUnits()
            Call setupEnables()
        End If
    End Sub

    ''' <summary>
    ''' Maps the button's Tag to a tune copy command. j starts at 0, so an unknown Tag sends
    ''' nothing. After a copy, frmMain.reLoadData is called.
    ''' </summary>
    Private Sub configButtonClick(ByVal sender As Object, ByVal e As System.EventArgs)
        Dim k As Integer
        Dim j As Byte

        k = CInt(DirectCast(sender, System.Windows.Forms.Button).Tag)
        j = 0
        Select Case k
            Case 0
                j = MANAGE_TUNE_COMMAND_COPY_0_1
            Case 1
                j = MANAGE_TUNE_COMMAND_COPY_0_2
            Case 2
                j = MANAGE_TUNE_COMMAND_COPY_1_0
            Case 3
                j = MANAGE_TUNE_COMMAND_COPY_1_2
            Case 4
                j = MANAGE_TUNE_COMMAND_COPY_2_0
            Case 5
                j = MANAGE_TUNE_COMMAND_COPY_2_1
            Case Else
                MsgBox("configButtonClick: Error")
        End Select
        If j > 0 Then
            Call frmCom.manageTune(j, 0)
            Call frmMain.reLoadData()
        End If
    End Sub

    ''' <summary>
    ''' Normalises the name with trimAndPad to length 8 and stores it only if it differs, along with
    ''' a byte copy made by StringToByteArray. User settings are sent with com.writeUser, not
    ''' writeConfig. The Tag is the input number.
    ''' </summary>
    Private Sub userNameText_LostFocus(ByVal sender As Object, ByVal e As System.EventArgs)
        Dim k As Integer
        Dim s As String
        k = CInt(DirectCast(sender, MyStringBox).Tag)
        If setupFlag = True Then
            Exit Sub
        End If
        s = trimAndPad(userNameText(k).Text, 8)
        With frmGlobal.engineData.user(k)
            If .name <> s Then
                .name = s
                .nameArray = StringToByteArray(.name)
                Call loadData()
                Call com.writeUser()
            End If
        End With
    End Sub

    ''' <summary>
    ''' Reads the raw text with CSng rather than myValue, so the text must convert to a number in
    ''' the current culture. Each changed float is also kept as bytes through SingleToByteArray in
    ''' the matching array field. loadData then reformats the boxes and writeUser sends the input.
    ''' </summary>
    Private Sub userText_LostFocus(ByVal sender As Object, ByVal e As System.EventArgs)
        Dim k As Integer
        Dim f As Single
        Dim j As Integer
        Dim newBool As Boolean
        k = CInt(DirectCast(sender, MyTextBox).Tag)
        f = CSng(DirectCast(sender, MyTextBox).Text)
        newBool = False
        ' The input number is the index of the frame that holds the sender, so it stays right
        ' when focus leaves the box after another tab is selected. The Tag only holds the field:
        ' 0 is volt 1, 1 is volt 2, 2 is value 1, 3 is value 2.
        j = Array.IndexOf(userFrame, DirectCast(sender, MyTextBox).Parent)
        If setupFlag Then
            Return
        End If
        With frmGlobal.engineData.user(j)
            Select Case k
                Case 0
                    If .voltA <> f Then
                        .voltA = f
                        .voltArrayA = SingleToByteArray(.voltA)
                        newBool = True
                    End If
                Case 1
                    If .voltB <> f Then
                        .voltB = f
                        .voltArrayB = SingleToByteArray(.voltB)
                        newBool = True
                    End If
                Case 2
                    If .valueA <> f Then
                        .valueA = f
                        .valueArrayA = SingleToByteArray(.valueA)
                        newBool = True
                    End If
                Case 3
                    If .valueB <> f Then
                        .valueB = f
                        .valueArrayB = SingleToByteArray(.valueB)
                        newBool = True
                    End If
            End Select
            If newBool Then
                Call loadData()
                Call com.writeUser()
            End If
        End With
    End Sub

    ''' <summary>
    ''' Stores the input's enable as 1 or 0, sends it with writeUser only when it changes, and then
    ''' refreshes the enabled states so that input's controls follow. The input number comes from
    ''' the sender's Tag.
    ''' </summary>
    Private Sub userEnable_CheckedChanged(ByVal sender As Object, ByVal e As System.EventArgs) Handles rpmCheck.CheckedChanged
        Dim k As Integer
        Dim j As Byte
        k = CInt(DirectCast(sender, System.Windows.Forms.CheckBox).Tag)
        If setupFlag Then
            Return
        End If
        If userEnable(k).Checked = True Then
            j = 1
        Else
            j = 0
        End If
        If j <> frmGlobal.engineData.user(k).enable Then
            frmGlobal.engineData.user(k).enable = j
            Call com.writeUser()
        End If
        Call setupEnables()
    End Sub
End Class
