Public Structure waterMethType
    Dim enable As Byte
    Dim percentArray() As Short
    Dim percentStart As Short
    Dim percentEnd As Short
    Dim rampArray() As Short
    Dim rampStart As Short
    Dim rampEnd As Short
    Dim rampTimeType As Byte
End Structure

Public Structure wheelieType
    Dim enable As Byte
    Dim channelEnable As Byte
    Dim channel As Byte
    Dim percentArray() As Short
    Dim percentStart As Short
    Dim percentEnd As Short
    Dim rampArray() As Short
    Dim rampStart As Short
    Dim rampEnd As Short
End Structure

Public Structure userType
    Dim enable As Byte
    Dim name As String
    Dim nameArray() As Byte
    Dim voltA As Single
    Dim valueA As Single
    Dim voltB As Single
    Dim valueB As Single
    Dim voltArrayA() As Byte
    Dim voltArrayB() As Byte
    Dim valueArrayA() As Byte
    Dim valueArrayB() As Byte
End Structure

Public Structure stageType
    Dim enable As Byte
    Dim armType As Byte
    Dim solenoidFreqType As Byte
    Dim digitalOutputPercent As Short
    Dim firstGearEnable As Byte
    Dim firstGearRpm As Short
    Dim firstGearRpmDrop As Short
    Dim firstGearResetType As Byte 'added for release 2.14
    Dim timeResetType As Byte 'added for release 3.13
    Dim percentArray() As Short
    Dim percentStart As Short
    Dim percentEnd As Short
    Dim rampType As Byte
    Dim rampArray() As Short
    Dim rampStart As Short
    Dim rampEnd As Short
    Dim rampTimeType As Byte
    Dim closedLoopEnable As Byte
    Dim closedLoopGain As Byte
    Dim closedLoopSetPoint As Short
    Dim highSideDriverFlag As Byte
End Structure

Public Structure engineDataType
    Dim controllerType As Byte
    Dim stage4Type As Byte
    Dim tuneIndex As Byte
    Dim stage(,) As stageType
    Dim waterMethControl As waterMethType
    Dim wheelieControl As wheelieType
    Dim user() As userType
    Dim rpmEnable As Byte
    Dim rpmMin As Short
    Dim rpmMax As Short
    Dim rpmTimeOut As Short
    Dim rpmMult As Short
    Dim rpmDelay As UShort
    Dim speedEnable As Byte
    Dim speedUnits As Byte
    Dim speedSensorType As Byte
    Dim speedPulsesPerMileLong As UInteger
    Dim speedMin As Short
    Dim speedMax As Short
    Dim speedTimeOut As Short
    Dim tpsEnable As Byte 'tps  Throttle Position
    Dim tpsOpenVoltage As Short
    Dim tpsClosedVoltage As Short
    Dim tpsTimeOut As Short
    Dim tpsArmPercent As Short
    Dim mapEnable As Byte 'map  Manifold Absolute Pressure
    Dim mapType As Byte
    Dim mapUnitsType As Byte 'added for release 2.29
    Dim mapCalLow As Short
    Dim mapCalHigh As Short
    Dim mapRangeLow As Short
    Dim mapRangeHigh As Short
    Dim mapTimeOut As Short
    Dim pressureEnable As Byte 'pressure
    Dim pressureType As Byte
    Dim pressureUnitsType As Byte 'added for release 2.29
    Dim pressureCalLow As Short
    Dim pressureCalHigh As Short
    Dim pressureRangeLow As Short 'changed from pressure low for release 2.29
    Dim pressureRangeHigh As Short
    Dim pressureTimeOut As Short
    Dim lambdaEnable As Byte 'lambda  Air Fuel Ratio
    Dim lambdaUnitsType As Byte
    Dim lambdaFuelType As Byte
    Dim lambdaCal_5V As Short
    Dim lambdaCal_0V As Short
    Dim lambdaRangeLow As Short
    Dim lambdaRangeHigh As Short
    Dim lambdaTimeOut As Short
    Dim heaterEnableChannel As Byte 'heater
    Dim heaterEnable As Byte
    Dim heaterPressureSetpoint As Short
    Dim dataAcqSaveList() As Byte 'data acq channels that should be saved in binary file
    Dim dataAcqLogicType As Byte 'non gated or gated, trigger on configured event before  (reversed in release 2.18 to keep the data acq save list in old block header in correct order)
    Dim dataAcqStartValue As Short 'logic for gate start
    Dim dataAcqStartType As Byte ' < or > gate start point
End Structure

Public Structure axisType
    Dim timeMin As Single
    Dim timeMax As Single
    Dim time() As Single
    Dim timeScreenData() As Single
    Dim timeFormat As String
    Dim lines() As lineType
    Dim zoomState As Boolean
    Dim backColor As Color
    Dim borderColor As Color
    Dim thickness As Single
    Dim top As Single
    Dim left As Single
    Dim height As Single
    Dim width As Single
    Dim grid As gridType
    Dim cursorSelectedIndex As Integer
    Dim cursor() As cursorType 'allow two cursors
    Dim indexMin As Integer
    Dim indexMax As Integer
    Dim fullPlot As fullPlotType
End Structure

Public Structure fullPlotType
    Dim top As Single
    Dim left As Single
    Dim height As Single
    Dim width As Single
    Dim timeScreen() As Single
    Dim yScreen(,) As Single
End Structure

Public Enum comStatus As Integer
    ok = 1
    timeout = 2
    wrongSync = 3
    offline = 4
End Enum
