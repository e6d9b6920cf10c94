' Keeps program-wide state and helpers in one module: version and configuration-file constants,
' enumeration constants paired with label arrays indexed by them, the engineData and realTimeData
' records, plot-line and window-layout tables, and raw send and receive buffers. initData has to
' run before the records are read, because it creates the settings and tune folders, sizes their
' nested arrays and fills defaults in ECU integer units. The converters to ECU units clamp, scale
' and round to Short, and the reverse converters divide by the same factor. The byte helpers join
' and split values high byte first, while the Single helpers use little-endian order.
Option Explicit On
Option Strict On

Imports FTD2XX_NET.FTDI
Imports FTD2XX_NET.FTDI.FT_STATUS
Imports Microsoft.VisualBasic.FileIO

Module frmGlobal
  Public Const versionMajor As Integer = 5
  Public Const versionMinor As Integer = 11
  Public Const versionBuild As Integer = 0
  Public Const PED_FILE_VERSION_MAJOR As Integer = 2
  Public Const PED_FILE_VERSION_MINOR As Integer = 1
  Public superUserFlag As Boolean
  Public usbDriverLoadedFlag As Boolean
  Public useEgtFlag As Object = False
  Public comPortStr As String

  ''' <summary>
  ''' Index of the AFR-control stage in the first dimension of engineData.stage and in the
  ''' realTimeData.solenoid* arrays. initData uses it as their upper bound, so indices 0 to 3 are
  ''' the four numbered outputs and 4 is the AFR stage.
  ''' </summary>
  Public Const AFR_STAGE_INDEX As Integer = 4
  ''' <summary>
  ''' Evaluates to "5.11.00" from the constants above: padZeros leaves 11 as "11" and widens 0 to
  ''' "00", while the major number is written unpadded.
  ''' </summary>
  Public versionString As String = CStr(versionMajor) & "." & padZeros(versionMinor, 2) & "." & padZeros(versionBuild, 2)
  ''' <summary>
  ''' Module field initializers run in textual order, so versionString must stay above this line;
  ''' with the constants above this gives "solviDex.5.11.00.cfg", a separate file per version.
  ''' </summary>
  Public CFG_FILE_NAME As Object = ("solviDex." & versionString & ".cfg")
  Public msgBoxTitle As Object = "Maximizer 5"
  Public buildDate(2) As Byte
  Public bootLoader(2) As Byte
  Public hardwareRevLevel As Byte
  Public firmwareUpdateFileName As String
  Public startUpDirectory As String
  Public iniDirectory As String
  Public tuneDirectory As String
  Public dataDirectory As String
  Public myDegChar As Object = Chr(176)

  ''' <summary>
  ''' Window numbers run from 0 to 14, but saveWindow uses this value as its upper bound, giving 16
  ''' slots (0 to 15). resetWindowPositions loops up to this value, so slot 15 also gets cascade
  ''' defaults.
  ''' </summary>
  Public Const NUMBER_OF_WINDOWS As Integer = 15
  Public Const frmMainWindowNumber As Integer = 0
  Public Const frmStageOneWindowNumber As Integer = 1
  Public Const frmStageTwoWindowNumber As Integer = 2
  Public Const frmStageThreeWindowNumber As Integer = 3
  Public Const frmStageFourWindowNumber As Integer = 4
  Public Const frmStageAfrWindowNumber As Integer = 5
  Public Const frmConfigWindowNumber As Integer = 6
  Public Const frmDataWindowNumber As Integer = 7
  Public Const frmExtraWindowNumber As Integer = 8
  Public Const frmHeaterControlWindowNumber As Integer = 9
  Public Const frmWaterMethControlWindowNumber As Integer = 10
  Public Const frmDataAcqSetupWindowNumber As Integer = 11
  Public Const frmPlotWindowNumber As Integer = 12
  Public Const frmWheelieControlWindowNumber As Integer = 13
  Public Const frmAdvancedDiagnosticWindowNumber As Integer = 14
  Public Const TEMPERATURE_TYPE_C As Integer = 1
  'window saving globals
  Public saveWindow(NUMBER_OF_WINDOWS) As windowType
  Public windowWithFocus As Integer
  Public overrideDisposeFlag As Boolean

  Public ecuOnline As Boolean
  Public ecuInBootModeFlag As Boolean
  Public ecuFoundFlag As Boolean
  Public checkEcuDebugModeFlag As Boolean
  Public delayTimerCount As UInt16

  'map sensor types, the index corressponds to the value for map type
  Public Const MAP_TYPE_USER As Integer = 0
  Public Const MAP_TYPE_GM_1 As Integer = 1
  Public Const MAP_TYPE_GM_2 As Integer = 2
  Public Const MAP_TYPE_GM_3 As Integer = 3
  ''' <summary>
  ''' Four labels, indices 0 to 3, sized by the highest MAP_TYPE constant so each constant selects
  ''' its own label. A new sensor type needs a new constant, a raised bound and an appended label
  ''' together.
  ''' </summary>
  Public mapSensorArray As String() = New String(MAP_TYPE_GM_3) _
    {"User Defined ", _
     "1 Atm - GM Sensor 16137039", _
     "2 Atm - GM Sensor 16009886", _
     "3 Atm - GM Sensor 16040749"}
  'pressure sensor types, the index corressponds to the value for pressure type
  Public Const PRESSURE_TYPE_USER As Integer = 0
  Public Const PRESSURE_TYPE_NX_1 As Integer = 1
  Public pressureSensorArray As String() = New String(PRESSURE_TYPE_NX_1) _
    {"User Defined ", _
     "NX Sensor (0-1600psi)"}
  'controller types, the index corressponds to the value for tpsEnable
  Public Const CONTROLLER_TYPE_DUAL As Integer = 0
  Public Const CONTROLLER_TYPE_SINGLE As Integer = 1
  Public Const CONTROLLER_TYPE_CLOSED_LOOP As Integer = 2
  Public controllerTypeArray As String() = New String(CONTROLLER_TYPE_CLOSED_LOOP) _
  {"2-Outputs 60 Amp", _
   "1-Output 120 Amp", _
   "AFR Control"}
  'stage types, the index corressponds to the value for enable
  Public Const STAGE_TYPE_SINGLE As Integer = 0
  Public Const STAGE_TYPE_WATER_METH As Integer = 1
  Public stageTypeArray As String() = New String(STAGE_TYPE_WATER_METH) _
    {"1-External Output", _
     "Water/Meth Control"}
  'ramp types, the index corressponds to the value for ramp type
  Public Const RAMP_TYPE_RPM As Integer = 0
  Public Const RAMP_TYPE_TIME As Integer = 1
  Public Const RAMP_TYPE_TPS As Integer = 2
  Public Const RAMP_TYPE_MAP As Integer = 3
  Public Const RAMP_TYPE_SPEED As Integer = 4
  Public Const RAMP_TYPE_TEMP As Integer = 5
  ''' <summary>
  ''' Sized by RAMP_TYPE_SPEED, so it holds five labels for indices 0 to 4. RAMP_TYPE_TEMP (5) has
  ''' no label here, and indexing with it would be out of range.
  ''' </summary>
  Public rampTypeArray As String() = New String(RAMP_TYPE_SPEED) _
    {"RPM Based", _
     "Time Based", _
     "Throttle Position Based", _
     "Pressure Based", _
     "Speed Based"}
  'arm type configuration, the index corressponds to the value for arm type
  Public Const ARM_TYPE_NOTHING As Integer = 0
  Public Const ARM_TYPE_ARM As Integer = 1
  Public Const ARM_TYPE_DISARM As Integer = 2
  Public armTypeArray As String() = New String(ARM_TYPE_DISARM) _
    {"Do Nothing to this Output", _
     "Arm this Output", _
     "Disarm this Output"}
  'ramp time reset type, the index corressponds to the value for timeResetType
  Public rampTimeArray As String() = New String(1) _
  {"Holds", _
   "Resets"}
  ''' <summary>
  ''' These are declared As Object rather than Const. Under Option Strict, a caller that compares or
  ''' stores them as numbers needs an explicit conversion, as initData does with CByte for
  ''' INPUT_CHANNEL_NOT_USED.
  ''' </summary>
  Public RAMP_TIME_HOLD As Object = 0
  Public RAMP_TIME_RESET As Object = 1
  'pressure units array
  Public Const PRESSURE_UNITS_PSI As Integer = 0
  Public Const PRESSURE_UNITS_KPA As Integer = 1
  Public pressureUnitsTypeArray As String() = New String(PRESSURE_UNITS_KPA) _
  {"psi", "kPa"}
  'first gear reset types
  Public Const FIRST_GEAR_RESET_POWER_ON As Integer = 0
  Public Const FIRST_GEAR_RESET_TPS As Integer = 1
  Public firstGearResetTypeArray As String() = New String(FIRST_GEAR_RESET_TPS) _
  {"only at power on", "after 10 sec TPS disable"}
  'speed units array
  Public Const DISPLAY_MPH As Integer = 0
  Public Const DISPLAY_KPH As Integer = 1
  Public speedUnitsTypeArray As String() = New String(DISPLAY_KPH) _
  {"MPH", "KPH"}
  'speed sensor types
  Public Const SPEED_SENSOR_TWO_WIRE As Integer = 0
  Public Const SPEED_SENSOR_HALL As Integer = 1
  Public speedSensorTypeArray As String() = New String(SPEED_SENSOR_HALL) _
  {"Two Wire", "Hall Effect"}
  'rpm multplier array
  Public rpmMultArray As String() = New String(RPM_MULT_12) _
  {"/12", _
   "/11", _
   "/10", _
   "/9", _
   "/8", _
   "/7", _
   "/6", _
   "/5.5", _
   "/5", _
   "/4.5", _
   "/4", _
   "/3.5", _
   "/3", _
   "/2.5", _
   "/2", _
   "/1.5", _
   "x1", _
   "x2", _
   "x3", _
   "x4", _
   "x5", _
   "x6", _
   "x7", _
   "x8", _
   "x9", _
   "x10", _
   "x11", _
   "x12"}
  ''' <summary>
  ''' Identical 28-entry copy of rpmMultArray, indexed by the RPM_MULT_* constants below. Both
  ''' arrays use RPM_MULT_12 as their bound before its declaration, which is allowed because
  ''' constants are resolved at compile time. They are separate arrays, so changing one leaves the
  ''' other as it was.
  ''' </summary>
  Public rpmMultArrayMaster As String() = New String(RPM_MULT_12) _
  {"/12", _
   "/11", _
   "/10", _
   "/9", _
   "/8", _
   "/7", _
   "/6", _
   "/5.5", _
   "/5", _
   "/4.5", _
   "/4", _
   "/3.5", _
   "/3", _
   "/2.5", _
   "/2", _
   "/1.5", _
   "x1", _
   "x2", _
   "x3", _
   "x4", _
   "x5", _
   "x6", _
   "x7", _
   "x8", _
   "x9", _
   "x10", _
   "x11", _
   "x12"}
  ''' <summary>
  ''' Divisor settings take indices 0 to 15, from /12 down to /1.5, and multiplier settings take 16
  ''' to 27, from x1 to x12, in the same order as the label arrays above. For example,
  ''' RPM_MULT_D_5_5 = 7 picks "/5.5" and RPM_MULT_1 = 16 picks "x1".
  ''' </summary>
  Public Const RPM_MULT_D_12 As Integer = 0
  Public Const RPM_MULT_D_11 As Integer = 1
  Public Const RPM_MULT_D_10 As Integer = 2
  Public Const RPM_MULT_D_9 As Integer = 3
  Public Const RPM_MULT_D_8 As Integer = 4
  Public Const RPM_MULT_D_7 As Integer = 5
  Public Const RPM_MULT_D_6 As Integer = 6
  Public Const RPM_MULT_D_5_5 As Integer = 7
  Public Const RPM_MULT_D_5 As Integer = 8
  Public Const RPM_MULT_D_4_5 As Integer = 9
  Public Const RPM_MULT_D_4 As Integer = 10
  Public Const RPM_MULT_D_3_5 As Integer = 11
  Public Const RPM_MULT_D_3 As Integer = 12
  Public Const RPM_MULT_D_2_5 As Integer = 13
  Public Const RPM_MULT_D_2 As Integer = 14
  Public Const RPM_MULT_D_1_5 As Integer = 15
  Public Const RPM_MULT_1 As Integer = 16
  Public Const RPM_MULT_2 As Integer = 17
  Public Const RPM_MULT_3 As Integer = 18
  Public Const RPM_MULT_4 As Integer = 19
  Public Const RPM_MULT_5 As Integer = 20
  Public Const RPM_MULT_6 As Integer = 21
  Public Const RPM_MULT_7 As Integer = 22
  Public Const RPM_MULT_8 As Integer = 23
  Public Const RPM_MULT_9 As Integer = 24
  Public Const RPM_MULT_10 As Integer = 25
  Public Const RPM_MULT_11 As Integer = 26
  Public Const RPM_MULT_12 As Integer = 27

  'data acquisitions event list
  Public dataAcquisitionHeaderCounter As Integer
  Public dataAcquisitionListCount As Byte
  Public Const DATA_ACQ_EVENT_NOT_AVALIBLE As Integer = 0
  Public Const DATA_ACQ_EVENT_INIT As Integer = 1
  Public Const DATA_ACQ_EVENT_ARMED As Integer = 2
  Public Const DATA_ACQ_EVENT_RUNNING As Integer = 3
  Public Const DATA_ACQ_EVENT_STOP As Integer = 4
  Public Const DATA_ACQ_EVENT_ERROR As Integer = 5
  Public Const DATA_ACQ_EVENT_OFF As Integer = 6
  Public Const DATA_ACQ_EVENT_WAIT_FOR_SUB_SECTOR_ERASE As Integer = 7
  Public Const DATA_ACQ_EVENT_WAIT_FOR_ERASE As Integer = 8
  Public Const DATA_ACQ_EVENT_WRITE_MARKER As Integer = 9
  Public Const DATA_ACQ_EVENT_FORMAT As Integer = 10
  'data acquisition start types
  Public dataAcqStartTypeAray As String() = New String(DATA_ACQ_START_INPUT2) _
  {"RPM", _
   "TPS", _
   "MAP", _
   "Input #2"}
  ''' <summary>
  ''' The start-type label array above uses DATA_ACQ_START_INPUT2 as its bound, giving four labels
  ''' whose indices equal these values.
  ''' </summary>
  Public Const DATA_ACQ_START_RPM As Integer = 0
  Public Const DATA_ACQ_START_TPS As Integer = 1
  Public Const DATA_ACQ_START_MAP As Integer = 2
  Public Const DATA_ACQ_START_INPUT2 As Integer = 3
  'data acquisition logic types
  Public dataAcqLogicTypeArray As String() = New String(DATA_ACQ_LOGIC_LESS) _
  {"Greater than", "Less than"}
  ''' <summary>
  ''' The logic-type label array above has two entries, 0 for greater than and 1 for less than,
  ''' matching these values.
  ''' </summary>
  Public Const DATA_ACQ_LOGIC_GREATER As Integer = 0
  Public Const DATA_ACQ_LOGIC_LESS As Integer = 1

  Public Const LINE_INDEX_RPM As Integer = 0
  Public Const LINE_INDEX_SPEED As Integer = 1
  Public Const LINE_INDEX_TPS As Integer = 2
  Public Const LINE_INDEX_MAP As Integer = 3
  Public Const LINE_INDEX_LAMBDA As Integer = 4
  Public Const LINE_INDEX_PRESSURE As Integer = 5
  Public Const LINE_INDEX_BATTERY As Integer = 6
  Public Const LINE_INDEX_STAGE_1 As Integer = 7
  Public Const LINE_INDEX_STAGE_2 As Integer = 8
  Public Const LINE_INDEX_AFR_CORRECTION As Integer = 9
  Public Const LINE_INDEX_STAGE_3 As Integer = 10
  Public Const LINE_INDEX_STAGE_4 As Integer = 11
  Public Const LINE_INDEX_HEATER As Integer = 12
  Public Const LINE_INDEX_USER_A As Integer = 13
  Public Const LINE_INDEX_USER_B As Integer = 14
  Public Const LINE_INDEX_USER_C As Integer = 15
  Public Const LINE_INDEX_EX_1 As Integer = 16
  Public Const LINE_INDEX_EX_2 As Integer = 17
  Public Const LINE_INDEX_EX_3 As Integer = 18
  ''' <summary>
  ''' Equal to LINE_INDEX_EX_3, the highest plot-line index; the per-line arrays on the next line
  ''' use that bound and so hold 19 entries.
  ''' </summary>
  Public Const LINE_INDEX_NAME_LAST As Integer = 18

  ''' <summary>
  ''' One colour, one rescale flag and one show-limits flag per plot line, indexed by the
  ''' LINE_INDEX_* constants. initData sets all 19 of each.
  ''' </summary>
  Public lineColor(LINE_INDEX_EX_3) As Color, lineRescaleFlag(LINE_INDEX_EX_3) As Boolean, lineShowLimitsFlag(LINE_INDEX_EX_3) As Boolean
  'frequency types
  Public freqTypeArray() As Object = _
  {"10", "11", "12", "13", "14", "15", "16", "17", "18", "19", "20", _
   "21", "22", "23", "24", "25", "26", "27", "28", "29", "30"}

  'digital output descriptions
  Public Const DIGITAL_OUTPUT_BIT As Integer = &H1
  ''' <summary>
  ''' Each mask is a single distinct bit (1, 2, 4, 8), so several states can share one value and
  ''' each can be tested with And.
  ''' </summary>
  Public Const ARM_BIT As Integer = &H2
  Public Const FIRST_GEAR_BIT As Integer = &H4
  Public Const OVER_CURRENT_BIT As Integer = &H8

  ''' <summary>
  ''' Two labels sized by DISPLAY_AFR and indexed by DISPLAY_LAMBDA (0) and DISPLAY_AFR (1). The
  ''' constants are declared after the array but resolve at compile time.
  ''' </summary>
  Public lambdaDisapayArray As String() = New String(DISPLAY_AFR) _
  {"Lambda", "Air Fuel Ratio"}
  Public Const DISPLAY_LAMBDA As Integer = 0
  Public Const DISPLAY_AFR As Integer = 1
  ''' <summary>
  ''' The master and working fuel lists start with the same eight labels, indices 0 to 7. They are
  ''' separate array objects, so changing an element of lambdaFuelTypeArray leaves the master
  ''' untouched.
  ''' </summary>
  Public lambdaFuelTypeArrayMaster As String() = New String(7) _
  {"Gasoline - 14.7", _
   "LPG - 15.5", _
   "Methanol - 6.47", _
   "CNG - 17.0", _
   "E100 9.0", _
   "E90 9.5", _
   "E85 - 9.8", _
   "E70 - 10.7"}
  Public lambdaFuelTypeArray As String() = New String(7) _
  {"Gasoline - 14.7", _
   "LPG - 15.5", _
   "Methanol - 6.47", _
   "CNG - 17.0", _
   "E100 9.0", _
   "E90 9.5", _
   "E85 - 9.8", _
   "E70 - 10.7"}

  ''' <summary>
  ''' Seven labels, indices 0 to 6, matching the INPUT_CHANNEL_* values below. Each analogue channel
  ''' has two entries, one for above 2.5 V and one for below.
  ''' </summary>
  Public inputChannelArray As String() = New String(6) _
  {"Not Used", _
   "Chan A > 2.5V", "Chan A < 2.5V", _
   "Chan B > 2.5V", "Chan B < 2.5V", _
   "Chan C > 2.5V", "Chan C < 2.5V"}
  Public INPUT_CHANNEL_NOT_USED As Object = 0
  Public INPUT_CHANNEL_A1 As Object = 1
  Public INPUT_CHANNEL_A2 As Object = 2
  Public INPUT_CHANNEL_B1 As Object = 3
  Public INPUT_CHANNEL_B2 As Object = 4
  Public INPUT_CHANNEL_C1 As Object = 5
  Public INPUT_CHANNEL_C2 As Object = 6
  ''' <summary>
  ''' Three labels matching WHEELIE_CHANNEL_A to WHEELIE_CHANNEL_C (0 to 2).
  ''' </summary>
  Public wheelieChannelArray As String() = New String(2) _
  {"Chan A volts", _
   "Chan B volts", _
   "Chan C volts"}
  Public WHEELIE_CHANNEL_A As Object = 0
  Public WHEELIE_CHANNEL_B As Object = 1
  Public WHEELIE_CHANNEL_C As Object = 2

  'ini information
  Public engineData As engineDataType

  'real time data runtime globals
  Public realTimeData As realTimeDataType

  Public foreColorLabel As System.Drawing.Color
  Public backColorLabel As System.Drawing.Color
  Public foreColorData As System.Drawing.Color
  Public backColorData As System.Drawing.Color
  Public foreColorError As System.Drawing.Color
  Public backColorError As System.Drawing.Color

  Public animationLoopCounter As Byte

  'ecu diagnostic commands
  Public DIAGNOSTIC_COMMAND_EXIT_DIAG_MODE As Object = 0
  Public DIAGNOSTIC_COMMAND_SET_STATES As Object = 1
  'ecu manage tune commands
  Public Const MANAGE_TUNE_COMMAND_NONE As Integer = 0
  Public Const MANAGE_TUNE_COMMAND_LOAD As Integer = 1
  Public Const MANAGE_TUNE_COMMAND_COPY_0_1 As Integer = 2
  Public Const MANAGE_TUNE_COMMAND_COPY_0_2 As Integer = 3
  Public Const MANAGE_TUNE_COMMAND_COPY_1_0 As Integer = 4
  Public Const MANAGE_TUNE_COMMAND_COPY_1_2 As Integer = 5
  Public Const MANAGE_TUNE_COMMAND_COPY_2_0 As Integer = 6
  Public Const MANAGE_TUNE_COMMAND_COPY_2_1 As Integer = 7

  ''' <summary>
  ''' VB array bounds are inclusive, so these hold 17 directory bytes, 257 file-list bytes, a
  ''' 256-byte page, and 64 start and 64 end page numbers.
  ''' </summary>
  Public dataAcqDirectory(16) As Byte
  Public dataAcqFileList(256) As Byte
  Public dataAcqPage(255) As Byte
  Public timer3Count As Integer
  Public dataAcqStartPage(63) As UInt16
  Public dataAcqEndPage(63) As UInt16
  Public dataAcquisitionTime As Single
  Public dataAcquisitionTcnt As Single
  Public dataAcquisitionTcntOld As Single

  Public dataAcqData As dataAcqDataType

  'communication flags
  Public waitForBytesFlag As Boolean

  'System Errors
  Public Const SYSTEM_ERROR_POWER_BIT As Integer = &H1
  Public Const SYSTEM_ERROR_LOCKOUT_BIT As Integer = &H2
  Public Const SYSTEM_ERROR_OVER_CURRENT_BIT As Integer = &H4

  'Output Data
  Public outputBuffer(300) As Byte
  ''' <summary>
  ''' This is a Byte, so it can count at most 255 bytes even though outputBuffer has 301 slots (0 to
  ''' 300). The same limit applies to inputBufferLength and inputBuffer.
  ''' </summary>
  Public outputBufferLength As Byte

  'Inbound data
  Public inputBuffer(300) As Byte
  Public inputBufferLength As Byte

  Public waitForDataFlag As Boolean

  ''' <summary>
  ''' Sets up folders and every default value. Other code must not read engineData, realTimeData,
  ''' lineColor or dataAcqData before this runs, since this is where their nested arrays are
  ''' created. Inside, engineData.user is filled before realTimeData.userAnalog copies its names,
  ''' and the base line colours are set before later lines copy them.
  ''' </summary>
  Public Sub initData()
    Dim i As Integer, j As Integer, k As Integer, m As Integer, o As Integer
    Dim r As Integer, s As Integer

    'general initialization
    startUpDirectory = My.Application.Info.DirectoryPath
    ' The settings folder goes under ApplicationData. If that special folder resolves to an empty
    ' string, the program's own directory is used instead. The built path ends with a separator,
    ' so file names can be appended directly.
    iniDirectory = System.Environment.GetFolderPath(Environment.SpecialFolder.ApplicationData)
    If iniDirectory <> "" Then
      iniDirectory = iniDirectory & "\ZalvaDex\"
      ' The empty Then branch leaves an existing folder alone, so only a missing folder is
      ' created.
      If My.Computer.FileSystem.DirectoryExists(iniDirectory) Then
      Else
        IO.Directory.CreateDirectory(iniDirectory)
      End If
    Else
      iniDirectory = startUpDirectory
    End If
    ' Tunes go under the Documents folder, with the same empty-string fallback and
    ' create-if-missing step as the settings folder.
    tuneDirectory = Environment.GetFolderPath(Environment.SpecialFolder.Personal)
    If tuneDirectory <> "" Then
      tuneDirectory = tuneDirectory & IO.Path.DirectorySeparatorChar & "ZalvaDex" & IO.Path.DirectorySeparatorChar
      If My.Computer.FileSystem.DirectoryExists(tuneDirectory) Then
      Else
        IO.Directory.CreateDirectory(tuneDirectory)
      End If
    Else
      tuneDirectory = startUpDirectory
    End If

    ' Data files share the tune folder, so both existence checks below test the same path; once
    ' the first check has created it, the second finds it present.
    dataDirectory = tuneDirectory
    If My.Computer.FileSystem.DirectoryExists(tuneDirectory) Then
    Else
      IO.Directory.CreateDirectory(tuneDirectory)
    End If
    If My.Computer.FileSystem.DirectoryExists(dataDirectory) Then
    Else
      IO.Directory.CreateDirectory(dataDirectory)
    End If

    firmwareUpdateFileName = ""

    'engine information
    ecuOnline = False
    'stage information
    ReDim engineData.stage(AFR_STAGE_INDEX, 2)
    For j = 0 To 2
      For k = 0 To UBound(engineData.stage, 1)
        ' Each curve has eleven points, indices 0 to 10.
        ReDim engineData.stage(k, j).percentArray(10)
        ReDim engineData.stage(k, j).rampArray(10)
        With engineData.stage(k, j)
          .enable = 0
          .solenoidFreqType = 5
          .rampType = RAMP_TYPE_RPM
          .firstGearEnable = 1
          .firstGearRpm = 4000
          .firstGearRpmDrop = 500
          .firstGearResetType = FIRST_GEAR_RESET_POWER_ON
          .timeResetType = 0    '0 = hold, 1 = reset
          .digitalOutputPercent = 10
          .armType = ARM_TYPE_DISARM
          ' The default curve has percent steps 0, 5, ..., 50 %, stored as 0, 50, ..., 500 ECU
          ' units, against ramp values 1000, 1250, ..., 3500. For example, m = 4 gives
          ' percentToEcuUnits(20) = 200 at ramp 2000.
          For m = 0 To UBound(.percentArray)
            .percentArray(m) = percentToEcuUnits(m * 5)
            .rampArray(m) = CShort(1000 + m * 250)
          Next m
          ' Start and end copy the first and last curve points: 0 and 500 for percent, 1000 and
          ' 3500 for ramp. rampEnd indexes rampArray with percentArray's upper bound, which works
          ' because both arrays were sized to 10.
          .percentStart = .percentArray(0)
          .percentEnd = .percentArray(UBound(.percentArray))
          .rampStart = .rampArray(0)
          .rampEnd = .rampArray(UBound(.percentArray))
          .highSideDriverFlag = 0
        End With
      Next k
    Next j
    'user input information
    ReDim engineData.user(2)
    ' Three user inputs, 0 to 2. Each default name has a trailing space, so every name is exactly
    ' eight characters.
    For o = 0 To UBound(engineData.user)
      With engineData.user(o)
        ' Each default name is eight ASCII characters, so StringToByteArray returns eight bytes,
        ' the same size this ReDim gives. The assignment replaces the array, so a longer or
        ' non-ASCII name would produce a longer array.
        ReDim .nameArray(7)
        Select Case o
          Case 0
            .name = "Input A "
          Case 1
            .name = "Input B "
          Case 2
            .name = "Input C "
        End Select
        .nameArray = StringToByteArray(.name)
        ' SingleToByteArray returns four bytes, matching these four-element arrays, which it
        ' replaces.
        ReDim .valueArrayA(3)
        ReDim .valueArrayB(3)
        ReDim .voltArrayA(3)
        ReDim .voltArrayB(3)
        ' Default two-point setting: value -100 at 0.5 V and value 100 at 4.5 V. Each Single is
        ' also kept as its four little-endian bytes.
        .valueA = -100.0!
        .valueB = 100.0!
        .voltA = 0.5!
        .voltB = 4.5!
        .valueArrayA = SingleToByteArray(.valueA)
        .valueArrayB = SingleToByteArray(.valueB)
        .voltArrayA = SingleToByteArray(.voltA)
        .voltArrayB = SingleToByteArray(.voltB)
      End With
    Next o
    'midlevel information
    ReDim engineData.waterMethControl.percentArray(10)
    ReDim engineData.waterMethControl.rampArray(10)
    With engineData.waterMethControl
      .enable = 0
      For r = 0 To UBound(.percentArray)
        .percentArray(r) = percentToEcuUnits(r * 5)
        .rampArray(r) = CShort(1500 + r * 200)
      Next r
      ' Unlike the stage records, start and end here do not copy the curve ends. percentEnd is 100
      ' %, which is 1000 units, while the last curve point holds 500.
      .percentStart = percentToEcuUnits(0)
      .percentEnd = percentToEcuUnits(100)
      .rampStart = .rampArray(0)
      .rampEnd = .rampArray(UBound(.percentArray))
    End With
    'wheelie control information
    ReDim engineData.wheelieControl.percentArray(10)
    ReDim engineData.wheelieControl.rampArray(10)
    With engineData.wheelieControl
      .enable = 0
      'wheelie control information
      For s = 0 To UBound(.percentArray)
        ' Every wheelie point ends at 1000 units. Indices 0 to 9 take the 100 % branch, and index
        ' 10 gives 100 - (10 - 10) * 10 = 100 % as well.
        If s < 10 Then
          .percentArray(s) = percentToEcuUnits(100.0!)
        Else
          .percentArray(s) = percentToEcuUnits(CSng(100 - (s - 10) * 10))
        End If
        ' RPM_MULT_10 is 25, so the ramp values run 0, 25, ..., 250; rampStart is 0 and rampEnd is
        ' 250.
        .rampArray(s) = CShort(s * RPM_MULT_10)
      Next s
      .percentStart = percentToEcuUnits(0)
      .percentEnd = percentToEcuUnits(100)
      .rampStart = .rampArray(0)
      .rampEnd = .rampArray(UBound(.percentArray))
    End With

    'ECU information
    engineData.controllerType = CONTROLLER_TYPE_DUAL
    engineData.tpsEnable = 1
    engineData.tpsOpenVoltage = voltsToEcuUnits(4.5!)
    engineData.tpsClosedVoltage = voltsToEcuUnits(0.5!)
    engineData.tpsArmPercent = percentToEcuUnits(80.0!)
    engineData.tpsTimeOut = timeToEcuUnits(0.1!)
    engineData.rpmEnable = 0
    engineData.rpmMax = 10000
    engineData.rpmMin = 1000
    engineData.rpmDelay = CUShort(timeToEcuUnits(0.1!))
    engineData.rpmTimeOut = timeToEcuUnits(0.1!)
    engineData.lambdaEnable = 0
    engineData.lambdaUnitsType = DISPLAY_LAMBDA
    engineData.lambdaFuelType = 0
    ' Lambda uses 100 units per lambda: 1.36 and 0.68 give 136 and 68, and the 1.25 to 0.75 window
    ' gives 125 and 75.
    engineData.lambdaCal_5V = lambdaToEcuUnits(1.36!)
    engineData.lambdaCal_0V = lambdaToEcuUnits(0.68!)
    engineData.lambdaRangeHigh = lambdaToEcuUnits(1.25!)
    engineData.lambdaRangeLow = lambdaToEcuUnits(0.75!)
    engineData.lambdaTimeOut = timeToEcuUnits(0.1!)
    engineData.speedEnable = 0
    engineData.speedUnits = DISPLAY_MPH
    engineData.speedSensorType = SPEED_SENSOR_TWO_WIRE
    ' Speed uses ten units per speed unit, so 100 and 10 become 1000 and 100.
    engineData.speedMax = speedToEcuUnits(100.0!)
    engineData.speedMin = speedToEcuUnits(10.0!)
    engineData.speedPulsesPerMileLong = 80000
    engineData.speedTimeOut = timeToEcuUnits(0.1!)
    engineData.mapEnable = 0
    engineData.mapType = MAP_TYPE_GM_1
    engineData.mapUnitsType = PRESSURE_UNITS_PSI
    ' MAP values take the psi branch (highPressureFlag False, units psi) at 100 units per psi, so
    ' 20 and 5 give 2000 and 500. The 13 and 4 calibration values (1300 and 400) are replaced by
    ' pickMapCalValues a few lines on.
    engineData.mapRangeHigh = pressureToEcuUnits(20.0!, engineData.mapType, engineData.mapUnitsType, False)
    engineData.mapRangeLow = pressureToEcuUnits(5.0!, engineData.mapType, engineData.mapUnitsType, False)
    engineData.mapCalHigh = pressureToEcuUnits(13.0!, engineData.mapType, engineData.mapUnitsType, False)
    engineData.mapCalLow = pressureToEcuUnits(4.0!, engineData.mapType, engineData.mapUnitsType, False)
    engineData.mapTimeOut = timeToEcuUnits(0.1!)
    ' For a non-user MAP type, this overwrites mapCalLow and mapCalHigh from its table; here they
    ' become 286 and 1382 for MAP_TYPE_GM_1 in psi.
    pickMapCalValues(engineData.mapType, engineData.mapUnitsType)
    engineData.pressureEnable = 0
    engineData.pressureType = PRESSURE_TYPE_NX_1
    engineData.pressureUnitsType = PRESSURE_UNITS_PSI
    ' With highPressureFlag True, pressures are stored as whole units, so 1100, 800, 1600 and 0
    ' keep those values.
    engineData.pressureRangeHigh = pressureToEcuUnits(1100.0!, engineData.pressureType, engineData.pressureUnitsType, True)
    engineData.pressureRangeLow = pressureToEcuUnits(800.0!, engineData.pressureType, engineData.pressureUnitsType, True)
    engineData.pressureCalHigh = pressureToEcuUnits(1600.0!, engineData.pressureType, engineData.pressureUnitsType, True)
    engineData.pressureCalLow = pressureToEcuUnits(0.0!, engineData.pressureType, engineData.pressureUnitsType, True)
    engineData.pressureTimeOut = timeToEcuUnits(0.1!)
    ' For any type other than PRESSURE_TYPE_USER this replaces the two pressureCal values set
    ' above; with PRESSURE_TYPE_NX_1 in psi they end as the same 0 and 1600.
    pickPressureCalValues(engineData.pressureType, engineData.pressureUnitsType)
    engineData.heaterEnable = 0
    ' INPUT_CHANNEL_NOT_USED is an Object, so Option Strict requires the explicit CByte.
    engineData.heaterEnableChannel = CByte(INPUT_CHANNEL_NOT_USED)
    engineData.heaterPressureSetpoint = 1000 ' psi
    ReDim engineData.dataAcqSaveList(3)
    engineData.dataAcqSaveList(0) = 0
    engineData.dataAcqSaveList(1) = 0
    engineData.dataAcqSaveList(2) = 0
    engineData.dataAcqSaveList(3) = 0
    engineData.dataAcqStartType = DATA_ACQ_START_RPM
    engineData.dataAcqStartValue = 1000
    engineData.dataAcqLogicType = DATA_ACQ_LOGIC_GREATER

    'real time data
    ReDim realTimeData.solenoidPercent(AFR_STAGE_INDEX)
    ReDim realTimeData.solenoidStatus(AFR_STAGE_INDEX)
    ReDim realTimeData.solenoidArm(AFR_STAGE_INDEX)
    ReDim realTimeData.solenoidGear(AFR_STAGE_INDEX)
    ReDim realTimeData.solenoidDigitalOut(AFR_STAGE_INDEX)
    ReDim realTimeData.solenoidOverCurrentCounter(AFR_STAGE_INDEX)
    ReDim realTimeData.solenoidTime(AFR_STAGE_INDEX)
    ReDim realTimeData.solenoidValue(AFR_STAGE_INDEX)
    ReDim realTimeData.userAnalog(2)
    ReDim realTimeData.boardTemp(1)
    ReDim realTimeData.current(3)
    ReDim realTimeData.currentBits(3)
    ReDim realTimeData.currentIsrBits(3)
    ReDim realTimeData.currentIsr(3)
    ReDim realTimeData.currentMax(3)
    ReDim realTimeData.isrCount(3)
    With realTimeData
      i = 0
      ' The five stage blocks differ only in label text: outputs 1 to 4 use i = 0 to 3, and the
      ' AFR stage uses AFR_STAGE_INDEX.
      With .solenoidPercent(i)
        .name = "Output #1: Percent N2O"
        .cal = 0.0!
        .formatStr = "F1"
        .unitStr = "%"
        .enable = True
      .onString = ""
      .offString = ""
      End With
      With .solenoidArm(i)
        .name = "Output #1: Input #2"
        .enable = True
      .onString = "Armed"
      .offString = "Not Armed"
      End With
      With .solenoidGear(i)
        .name = "Output #1: Gear Lockout"
        .enable = True
      .onString = "Armed"
      .offString = "Not Armed"
      End With

      i = 1
      With .solenoidPercent(i)
        .name = "Output #2: Percent N2O"
        .cal = 0.0!
        .formatStr = "F1"
        .unitStr = "%"
        .enable = True
      .onString = ""
      .offString = ""
      End With
      With .solenoidArm(i)
        .name = "Output #2: Input #2"
        .enable = True
      .onString = "Armed"
      .offString = "Not Armed"
      End With
      With .solenoidGear(i)
        .name = "Output #2: Gear Lockout"
        .enable = True
      .onString = "Armed"
      .offString = "Not Armed"
      End With

      i = 2
      With .solenoidPercent(i)
        .name = "Output #3: Percent N2O"
        .cal = 0.0!
        .formatStr = "F1"
        .unitStr = "%"
        .enable = True
      .onString = ""
      .offString = ""
      End With
      With .solenoidArm(i)
        .name = "Output #3: Input #2"
        .enable = True
      .onString = "Armed"
      .offString = "Not Armed"
      End With
      With .solenoidGear(i)
        .name = "Output #3: Gear Lockout"
        .enable = True
      .onString = "Armed"
      .offString = "Not Armed"
      End With

      i = 3
      With .solenoidPercent(i)
        .name = "Output #4: Percent N2O"
        .cal = 0.0!
        .formatStr = "F1"
        .unitStr = "%"
        .enable = True
      .onString = ""
      .offString = ""
      End With
      With .solenoidArm(i)
        .name = "Output #4: Input #2"
        .enable = True
      .onString = "Armed"
      .offString = "Not Armed"
      End With
      With .solenoidGear(i)
        .name = "Output #4: Gear Lockout"
        .enable = True
      .onString = "Armed"
      .offString = "Not Armed"
      End With

      i = AFR_STAGE_INDEX
      With .solenoidPercent(i)
        .name = "AFR: Percent N2O (Fuel)"
        .cal = 0.0!
        .formatStr = "F1"
        .unitStr = "%"
        .enable = True
      .onString = ""
      .offString = ""
      End With
      With .solenoidArm(i)
        .name = "AFR: Input #2"
        .enable = True
      .onString = "Armed"
      .offString = "Not Armed"
      End With
      With .solenoidGear(i)
        .name = "AFR: Gear Lockout"
        .enable = True
      .onString = "Armed"
      .offString = "Not Armed"
      End With

      ' Scalar channels get a name, a display format and a unit. The map and pressure unit strings
      ' set here are psi defaults, and updateUnitStrings replaces them according to engineData's
      ' unit selectors.
      .rpm.name = "RPM"
      .rpm.enable = True
      .rpm.cal = 0.0!
      .rpm.formatStr = "F0"
      .rpm.unitStr = ""
      .rpm.onString = ""
      .rpm.offString = ""

      .tps.name = "TPS"
      .tps.enable = True
      .tps.cal = 0.0!
      .tps.formatStr = "F1"
      .tps.unitStr = "%"
      .tps.onString = ""
      .tps.offString = ""

      .map.name = "MAP"
      .map.enable = True
      .map.cal = 14.7!
      .map.formatStr = "F1"
      .map.unitStr = "psi"
      .map.onString = ""
      .map.offString = ""

      .pressure.name = "N2O Pressure"
      .pressure.enable = True
      .pressure.cal = 14.7!
      .pressure.formatStr = "F1"
      .pressure.unitStr = "psi"
      .pressure.onString = ""
      .pressure.offString = ""

      ' lambda gets no unitStr here; updateUnitStrings supplies "lambda" or "AFR".
      .lambda.name = "Lambda"
      .lambda.enable = True
      .lambda.cal = 1.0!
      .lambda.formatStr = "F2"
      .lambda.onString = ""
      .lambda.offString = ""

      .speed.name = "Speed"
      .speed.enable = True
      .speed.cal = 0.0!
      .speed.formatStr = "F1"
      .speed.unitStr = "MPH"
      .speed.onString = ""
      .speed.offString = ""

      .waterMethPercent.name = "Water/Meth"
      .waterMethPercent.enable = True
      .waterMethPercent.cal = 0.0!
      .waterMethPercent.formatStr = "F1"
      .waterMethPercent.unitStr = "%"
      .waterMethPercent.onString = ""
      .waterMethPercent.offString = ""

      ' wheeliePercent gets no formatStr or cal here, and wheelieVolt gets no cal, so both keep
      ' whatever values those fields already hold.
      .wheeliePercent.name = "Wheelie Percent"
      .wheeliePercent.enable = True
      .wheeliePercent.onString = ""
      .wheeliePercent.offString = ""
      .wheeliePercent.unitStr = "%"

      .wheelieVolt.name = "Wheelie Volt"
      .wheelieVolt.enable = True
      .wheelieVolt.onString = ""
      .wheelieVolt.offString = ""
      .wheelieVolt.formatStr = "F2"
      .wheelieVolt.unitStr = "v"
      ' User analogue channels take their labels from engineData.user, which is why the user block
      ' above has to run first. The variable i is reused after the stage blocks.
      For i = 0 To 2
        With .userAnalog(i)
          .name = engineData.user(i).name
          .enable = True
          .onString = ""
          .offString = ""
          .unitStr = ""
          .formatStr = "F2"
        End With
      Next i
    End With
    'data acquisition global
    lineColor(LINE_INDEX_RPM) = Color.Aqua
    lineColor(LINE_INDEX_SPEED) = Color.Fuchsia
    lineColor(LINE_INDEX_TPS) = Color.Yellow
    lineColor(LINE_INDEX_MAP) = Color.Lime
    lineColor(LINE_INDEX_LAMBDA) = Color.BlueViolet
    lineColor(LINE_INDEX_AFR_CORRECTION) = Color.Plum
    lineColor(LINE_INDEX_PRESSURE) = Color.Firebrick
    lineColor(LINE_INDEX_STAGE_1) = Color.Teal
    lineColor(LINE_INDEX_STAGE_2) = Color.Silver
    lineColor(LINE_INDEX_BATTERY) = Color.Green
    lineColor(LINE_INDEX_STAGE_3) = Color.Red
    lineColor(LINE_INDEX_STAGE_4) = Color.Crimson
    lineColor(LINE_INDEX_HEATER) = lineColor(LINE_INDEX_RPM)
    lineColor(LINE_INDEX_USER_A) = lineColor(LINE_INDEX_TPS)
    lineColor(LINE_INDEX_USER_B) = lineColor(LINE_INDEX_MAP)
    lineColor(LINE_INDEX_USER_C) = lineColor(LINE_INDEX_LAMBDA)
    lineColor(LINE_INDEX_EX_1) = lineColor(LINE_INDEX_PRESSURE)
    lineColor(LINE_INDEX_EX_2) = lineColor(LINE_INDEX_BATTERY)
    lineColor(LINE_INDEX_EX_3) = lineColor(LINE_INDEX_STAGE_1)
    ' All 19 lines start without auto-rescale and with limits shown.
    For i = 0 To UBound(lineRescaleFlag)
      lineRescaleFlag(i) = False
      lineShowLimitsFlag(i) = True
    Next i
    With dataAcqData
      ' The time axis has 101 samples with time(m) = m / 50, spanning 0 to 2.0 in steps of 0.02;
      ' for example, m = 25 gives 0.5. The loop bound of 100 equals nMax.
      .nMax = 100
      ReDim .time(.nMax)
      ' This creates 21 series (0 to 20), but the LINE_INDEX constants reach only 18, so series 19
      ' and 20 get no labels below.
      ReDim .y(20)
      For m = 0 To 100
        .time(m) = CSng(m / 50)
      Next m
      ' Each series first gets 101 points, then the next loop resizes every one to two points (0
      ' and 1), so the two-point arrays are what remain.
      For k = 0 To UBound(.y)
        ReDim .y(k).data(100)
      Next k
      For i = 0 To UBound(.y)
        ReDim .y(i).data(1)
      Next i
      ' numLimits always matches the size of limits. A value of 2 goes with limits(1), 1 goes with
      ' limits(0), and 0 goes with no ReDim, which leaves limits as it already was.
      j = LINE_INDEX_RPM
      With .y(j)
        .format = "F0"
        .text = "RPM"
        .unit = ""
        .numLimits = 2
        ReDim .limits(1)
      End With
      j = LINE_INDEX_SPEED
      With .y(j)
        .format = "F0"
        .text = "Speed"
        .unit = "MPH"
        .numLimits = 2
        ReDim .limits(1)
      End With
      j = LINE_INDEX_TPS
      With .y(j)
        .text = "TPS"
        .format = "F1"
        .unit = "%"
        .numLimits = 1
        ReDim .limits(0)
      End With
      j = LINE_INDEX_MAP
      With .y(j)
        .text = "MAP"
        .format = "F1"
        .unit = "psi"
        .numLimits = 2
        ReDim .limits(1)
      End With
      j = LINE_INDEX_LAMBDA
      With .y(j)
        .text = "Lambda"
        .format = "F2"
        .unit = ""
        .numLimits = 2
        ReDim .limits(1)
      End With
      j = LINE_INDEX_PRESSURE
      With .y(j)
        .text = "N2O Pressure"
        .format = "F0"
        .unit = "psi"
        .numLimits = 2
        ReDim .limits(1)
      End With
      j = LINE_INDEX_BATTERY
      With .y(j)
        .text = "Battery"
        .format = "F1"
        .unit = "v"
        .numLimits = 0
      End With
      j = LINE_INDEX_STAGE_1
      With .y(j)
        .text = "Output #1"
        .format = "F1"
        .unit = "%"
        .numLimits = 0
      End With
      j = LINE_INDEX_STAGE_2
      With .y(j)
        .text = "Output #2"
        .format = "F1"
        .unit = "%"
        .numLimits = 0
      End With
      j = LINE_INDEX_STAGE_3
      With .y(j)
        .text = "Output #3"
        .format = "F1"
        .unit = "%"
        .numLimits = 0
      End With
      j = LINE_INDEX_STAGE_4
      With .y(j)
        .text = "Output #4"
        .format = "F1"
        .unit = "%"
        .numLimits = 0
      End With
      j = LINE_INDEX_AFR_CORRECTION
      With .y(j)
        .text = "AFR Factor"
        .format = "F1"
        .unit = "%"
        .numLimits = 0
      End With
      j = LINE_INDEX_HEATER
      With .y(j)
        .text = "Heater"
        .format = "F0"
        .unit = "%"
        .numLimits = 0
      End With
      j = LINE_INDEX_USER_A
      With .y(j)
        .text = "User AAA"
        .format = "F1"
        .unit = ""
        .numLimits = 0
      End With
      j = LINE_INDEX_USER_B
      With .y(j)
        .text = "User B"
        .format = "F1"
        .unit = ""
        .numLimits = 0
      End With
      j = LINE_INDEX_USER_C
      With .y(j)
        .text = "User C"
        .format = "F1"
        .unit = ""
        .numLimits = 0
      End With
      j = LINE_INDEX_EX_1
      With .y(j)
        .text = "EX 1"
        .format = "F1"
        .unit = ""
        .numLimits = 0
      End With
      j = LINE_INDEX_EX_2
      With .y(j)
        .text = "EX 2"
        .format = "F1"
        .unit = ""
        .numLimits = 0
      End With
      j = LINE_INDEX_EX_3
      With .y(j)
        .text = "EX 3"
        .format = "F1"
        .unit = ""
        .numLimits = 0
      End With
    End With
    'normal color scheme
    foreColorLabel = Color.Yellow
    backColorLabel = Color.DodgerBlue
    foreColorData = Color.White
    backColorData = Color.Blue
    foreColorError = Color.Black
    backColorError = Color.Yellow
  End Sub

  ''' <summary>
  ''' Refreshes display units and formats from the engineData unit selectors. Run it after
  ''' speedUnits, mapUnitsType, pressureUnitsType or lambdaUnitsType change. A selector outside its
  ''' listed cases leaves the previous strings in place.
  ''' </summary>
  Public Sub updateUnitStrings()
    Select Case engineData.speedUnits
      Case DISPLAY_MPH
        realTimeData.speed.unitStr = "MPH"
      Case DISPLAY_KPH
        realTimeData.speed.unitStr = "KPH"
    End Select
    ' MAP shows two decimals in psi and one in kPa, matching the ECU steps of 0.01 psi and 0.1 kPa
    ' in pressureToEcuUnits. The high-pressure reading shows whole numbers in both units.
    Select Case engineData.mapUnitsType
      Case PRESSURE_UNITS_KPA
        realTimeData.map.unitStr = "kPa"
        realTimeData.map.formatStr = "F1"
      Case PRESSURE_UNITS_PSI
        realTimeData.map.unitStr = "psi"
        realTimeData.map.formatStr = "F2"
    End Select
    Select Case engineData.pressureUnitsType
      Case PRESSURE_UNITS_KPA
        realTimeData.pressure.unitStr = "kPa"
        realTimeData.pressure.formatStr = "F0"
      Case PRESSURE_UNITS_PSI
        realTimeData.pressure.unitStr = "psi"
        realTimeData.pressure.formatStr = "F0"
    End Select
    Select Case engineData.lambdaUnitsType
      Case DISPLAY_LAMBDA
        realTimeData.lambda.unitStr = "lambda"
      Case DISPLAY_AFR
        realTimeData.lambda.unitStr = "AFR"
    End Select
  End Sub

  ''' <summary>
  ''' Clamps to 0 to 100 % and stores tenths, so 37.5 becomes 375. CShort rounds half to even, so
  ''' 12.25 % gives 122.5 tenths and rounds to 122.
  ''' </summary>
  Public Function percentToEcuUnits(ByVal data As Single) As Short
    Dim tmpShort As Short

    'ranges from 0.0 - 100.0
    'ranges from 0 - 1000
    If data < 0 Then data = 0
    If data > 100.0! Then data = 100.0!
    tmpShort = CShort(data * 10.0!)
    Return tmpShort
  End Function

  ''' <summary>
  ''' Reverses percentToEcuUnits without clamping, so 375 gives 37.5. The division is done in Double
  ''' and then narrowed to Single.
  ''' </summary>
  Public Function ecuUnitsToPercent(ByVal data As Short) As Single
    Dim tmpSingle As Single

    'ranges from 0 - 1000
    'ranges from 0.0 - 100.0
    tmpSingle = CSng(data / 10)
    Return tmpSingle
  End Function

  ''' <summary>
  ''' Clamps to 0 to 300 and stores hundredths, so the largest result, 30000, stays within Short.
  ''' For example, 0.1 gives 10 and 2.5 gives 250.
  ''' </summary>
  Public Function timeToEcuUnits(ByVal data As Single) As Short
    Dim tmpShort As Short

    'ranges from 0.0 - 300.0
    'ranges from 0 - 30000
    If data < 0 Then data = 0
    If data > 300 Then data = 300
    tmpShort = CShort(data * 100.0!)
    Return tmpShort
  End Function

  ''' <summary>
  ''' Divides by 100 without clamping, so 250 gives 2.5.
  ''' </summary>
  Public Function ecuUnitsToTime(ByVal data As Short) As Single
    Dim tmpSingle As Single

    'ranges from 0 - 30000
    'ranges from 0.0 - 300.0
    tmpSingle = CSng(data / 100)
    Return tmpSingle
  End Function

  ''' <summary>
  ''' Clamps to 0 to 300 and stores tenths, so 100 gives 1000 and the ceiling of 300 gives 3000.
  ''' </summary>
  Public Function speedToEcuUnits(ByVal data As Single) As Short
    Dim tmpShort As Short

    'ranges from 0.0 - 300.0
    'ranges from 0 - 3000
    If data < 0 Then data = 0
    If data > 300.0! Then data = 300.0!
    tmpShort = CShort(data * 10.0!)
    Return tmpShort
  End Function

  ''' <summary>
  ''' Divides by 10 without clamping, so 1000 gives 100.0.
  ''' </summary>
  Public Function ecuUnitsToSpeed(ByVal data As Short) As Single
    Dim tmpSingle As Single

    'ranges from 0 - 3000
    'ranges from 0.0 - 300.0
    tmpSingle = CSng(data / 10)
    Return tmpSingle
  End Function

  ''' <summary>
  ''' Clamps to 0 to 15 and stores thousandths, so 15 gives 15000, inside Short's 32767 limit, and
  ''' 4.5 gives 4500.
  ''' </summary>
  Public Function voltsToEcuUnits(ByVal data As Single) As Short
    Dim tmpShort As Short

    'ranges from 0 - 15.00 within 2.5%
    'ranges from 0 - 15000
    If data < 0 Then data = 0
    If data > 15.0! Then data = 15.0!
    tmpShort = CShort(data * 1000.0!)
    Return tmpShort
  End Function

  ''' <summary>
  ''' Divides by 1000, so 4500 gives 4.5.
  ''' </summary>
  Public Function ecuUnitsToVolts(ByVal data As Short) As Single
    Dim tmpSingle As Single

    'ranges from 0 - 15000
    'ranges from 0 - 15.00
    tmpSingle = CSng(data / 1000)
    Return tmpSingle
  End Function

  ''' <summary>
  ''' Divides by 100, so 136 gives 1.36.
  ''' </summary>
  Public Function ecuUnitsToLambda(ByVal lambda As Short, Optional ByVal scaleFlag As Boolean = False) As Single
    Dim tmpSingle As Single

    'ranges from 0 - 40 within 2.5%
    'ranges from 0 - 4000
    tmpSingle = CSng(lambda / 100)
    Return tmpSingle
  End Function

  ''' <summary>
  ''' Clamps to 0 to 30 and stores hundredths, so 1.36 becomes 136 and anything above 30 becomes
  ''' 3000.
  ''' </summary>
  Public Function lambdaToEcuUnits(ByVal lambda As Single, Optional ByVal scaleFlag As Boolean = False) As Short
    Dim tmpShort As Short

    If lambda > 30.0! Then lambda = 30.0!
    If lambda < 0.0! Then lambda = 0.0!
    tmpShort = CShort(lambda * 100.0!)
    Return tmpShort
  End Function

  ''' <summary>
  ''' Uses the same scale and range as timeToEcuUnits (hundredths, clamped to 0 to 300), so 14.7
  ''' gives 1470.
  ''' </summary>
  Public Function ratioToEcuUnits(ByVal data As Single) As Short
    Dim tmpShort As Short

    'ranges from 0.0 - 300.0
    'ranges from 0 - 30000
    If data < 0 Then data = 0
    If data > 300.0! Then data = 300.0!
    tmpShort = CShort(data * 100.0!)
    Return tmpShort
  End Function

  Public Function ecuUnitsToRatio(ByVal data As Short) As Single
    Dim tmpSingle As Single

    'ranges from 0 - 30000
    'ranges from 0.0 - 300.0
    tmpSingle = CSng(data / 100)
    Return tmpSingle
  End Function

  ''' <summary>
  ''' Fills saveWindow with a default layout: first the main window, then a cascade for slots 1 to
  ''' NUMBER_OF_WINDOWS, then fixed overrides for particular windows. The cascade shifts each slot
  ''' by 10 per index, so slot 3 starts at top and left 40 with a size of 300 by 300. Overrides
  ''' later in the method take precedence over the cascade.
  ''' </summary>
  Public Sub resetWindowPositions()
    Dim i As Integer
    ' The loop starts at 1, so this method never changes the main window's windowState.
    saveWindow(frmMainWindowNumber).top = 10
    saveWindow(frmMainWindowNumber).left = 10
    saveWindow(frmMainWindowNumber).width = 1000
    saveWindow(frmMainWindowNumber).height = 850
    For i = 1 To NUMBER_OF_WINDOWS
      saveWindow(i).top = 10 + i * 10
      saveWindow(i).left = 10 + i * 10
      saveWindow(i).width = 300
      saveWindow(i).height = 300
      saveWindow(i).windowState = FormWindowState.Normal
    Next i
    saveWindow(frmDataWindowNumber).left = 0
    saveWindow(frmDataWindowNumber).top = 0
    saveWindow(frmDataWindowNumber).width = 950
    saveWindow(frmDataWindowNumber).height = 140

    saveWindow(frmConfigWindowNumber).left = 0
    saveWindow(frmConfigWindowNumber).top = 145
    saveWindow(frmConfigWindowNumber).width = 900
    saveWindow(frmConfigWindowNumber).height = 580

    saveWindow(frmStageOneWindowNumber).top = 145
    saveWindow(frmStageOneWindowNumber).left = 50

    saveWindow(frmStageTwoWindowNumber).top = 145
    saveWindow(frmStageTwoWindowNumber).left = 100

    saveWindow(frmStageThreeWindowNumber).top = 145
    saveWindow(frmStageThreeWindowNumber).left = 150

    ' The stage four and AFR windows reuse stage three's position, so they open stacked on it.
    saveWindow(frmStageFourWindowNumber).top = 145
    saveWindow(frmStageFourWindowNumber).left = 150

    saveWindow(frmStageAfrWindowNumber).top = 145
    saveWindow(frmStageAfrWindowNumber).left = 150

    ' Only the size changes here; the extra window keeps its cascade position of 90, 90.
    saveWindow(frmExtraWindowNumber).width = 200
    saveWindow(frmExtraWindowNumber).height = 200

    saveWindow(frmPlotWindowNumber).top = 10
    saveWindow(frmPlotWindowNumber).left = 10
    saveWindow(frmPlotWindowNumber).width = 900
    saveWindow(frmPlotWindowNumber).height = 500
  End Sub
  Public Sub resetConfig()

  End Sub
  ''' <summary>
  ''' Left-pads the decimal form of num with zeros up to length characters: 0 with length 2 gives
  ''' "00", and 5 with length 3 gives "005". Wider numbers are not cut, so 123 with length 2 stays
  ''' "123".
  ''' </summary>
  Public Function padZeros(ByVal num As Byte, ByVal length As Integer) As String
    Dim tmpStr As String
    Dim i As Integer
    tmpStr = Strings.Format(num, "F0")
    For i = Len(tmpStr) + 1 To length
      tmpStr = "0" & tmpStr
    Next i
    Return tmpStr
  End Function

  ''' <summary>
  ''' Joins a big-endian byte pair into a two's-complement Short. Values above 32767 wrap by
  ''' subtracting 65536, so &amp;HFF, &amp;HFE gives 65534 and then -2, while &amp;H01, &amp;H00
  ''' gives 256.
  ''' </summary>
  Public Function SignedIntConversion(ByVal highByte As Byte, ByVal lowByte As Byte) As Short
    Dim tmpSingle As Single
    Dim tmp As Short

    'convert data to signed int
    tmpSingle = highByte * 256 + lowByte
    If tmpSingle > 32767 Then
      tmp = CShort(tmpSingle - 65536)
    Else
      tmp = CShort(tmpSingle)
    End If
    SignedIntConversion = tmp
  End Function

  ''' <summary>
  ''' Reads x(0) to x(3) as one big-endian unsigned 32-bit value, shifting each byte in by
  ''' multiplying by 256 in UInt32 arithmetic, so {0, 1, 0, 2} gives 65538. The array must hold at
  ''' least four bytes; any after the fourth are ignored.
  ''' </summary>
  Public Function unSignedLongConversion(ByVal x() As Byte) As UInt32
    Dim tmpInt As UInt32
    Dim tmp As UInt32
    'convert data to unsigned long
    tmpInt = 256
    tmp = (((x(0) * tmpInt) + x(1)) * tmpInt + x(2)) * tmpInt + x(3)
    unSignedLongConversion = tmp
  End Function

  ''' <summary>
  ''' Big-endian join, so &amp;H12, &amp;H34 gives 4660. The largest pair, 255 and 255, gives 65535,
  ''' which fits UInt16.
  ''' </summary>
  Public Function unSignedIntConversion(ByVal highByte As Byte, ByVal lowByte As Byte) As UInt16
    Dim tmp As UInt16
    'convert data to unsigned int
    tmp = CUShort(highByte * 256 + lowByte)
    unSignedIntConversion = tmp
  End Function

  ''' <summary>
  ''' Turns a negative Short into its unsigned 16-bit pattern by adding 65536 before splitting, so
  ''' -2 becomes 65534 and yields a low byte of 254. Together with HighByteSI this reverses
  ''' SignedIntConversion.
  ''' </summary>
  Public Function LowbyteSI(ByVal data As Short) As Byte
    Dim tmp As UInt16
    If data < 0 Then
      tmp = CUShort(CInt(data) + 65536)
    Else
      tmp = CUShort(data)
    End If
    Return LowByteUI(tmp)
  End Function

  ''' <summary>
  ''' Uses the same mapping as LowbyteSI, so -2 gives a high byte of 255 and 300 gives 1.
  ''' </summary>
  Public Function HighByteSI(ByVal data As Short) As Byte
    Dim tmp As UInt16
    If data < 0 Then
      tmp = CUShort(CInt(data) + 65536)
    Else
      tmp = CUShort(data)
    End If
    Return HighByteUI(tmp)
  End Function

  ''' <summary>
  ''' Masking with &amp;HFF keeps the lower eight bits, so 4660 gives 52 (&amp;H34).
  ''' </summary>
  Public Function LowByteUI(ByVal data As UInt16) As Byte
    Return CByte(data And &HFF)
  End Function

  ''' <summary>
  ''' Integer division by 256 keeps the upper eight bits, so 4660 gives 18 (&amp;H12).
  ''' </summary>
  Public Function HighByteUI(ByVal data As UInt16) As Byte
    Return CByte(data \ 256)
  End Function

  ''' <summary>
  ''' Always returns two uppercase hex digits for a byte: 10 gives "0A" and 200 gives "C8".
  ''' </summary>
  Public Function hex1(ByVal x As Byte) As String
    If x < 16 Then
      Return "0" & Hex(x)
    Else
      Return Hex(x)
    End If
  End Function

  ''' <summary>
  ''' FileInfo.Exists is False for a directory path. An empty path makes the FileInfo constructor
  ''' throw rather than return False.
  ''' </summary>
  Function FileExists(ByVal FileFullPath As String) As Boolean
    Dim tmpFileInfo As New System.IO.FileInfo(FileFullPath)
    Return tmpFileInfo.Exists()
  End Function

  ''' <summary>
  ''' Chooses the scale by highPressureFlag first, then by unitType. High-pressure values are stored
  ''' as whole units regardless of unit type, low-pressure kPa as tenths, and psi as hundredths.
  ''' Each branch clamps so the scaled value stays within ±30000, and CInt rounds to the nearest
  ''' integer; for example, 101.3 kPa gives 1013 and 20 psi gives 2000.
  ''' </summary>
  Public Function pressureToEcuUnits(ByVal pressure As Single, ByVal sensorType As Byte, ByVal unitType As Byte, ByVal highPressureFlag As Boolean) As Short
    Dim tmpShort As Short

    If highPressureFlag = True Then 'test for units psi vs kpa
      'ecu units for pressure sensor in psi
      'ranges from 0 - 1600 within 2.5%
      'ranges from 0 - 1600
      If pressure > 30000 Then pressure = 30000
      If pressure < -30000 Then pressure = -30000
      tmpShort = CShort(CInt(pressure))
    Else
      If unitType = PRESSURE_UNITS_KPA Then 'test for units psi vs kpa
        'ecu units for pressure sensor in kPa
        'ranges from 0 - 3000 within 2.5%
        'ranges from 0 - 30000
        If pressure > 3000 Then pressure = 3000
        If pressure < -3000 Then pressure = -3000
        tmpShort = CShort(CInt(pressure * 10.0!))
      Else
        'ecu units for pressure sensor in psi
        'ranges from 0 - 300 within 2.5%
        'ranges from 0 - 30000
        If pressure > 300 Then pressure = 300
        If pressure < -300 Then pressure = -300
        tmpShort = CShort(CInt(pressure * 100.0!))
      End If
    End If
    Return tmpShort
  End Function

  ''' <summary>
  ''' Reverses pressureToEcuUnits through the same branches: 2000 in psi gives 20.0, 1013 in kPa
  ''' gives 101.3, and a high-pressure 1100 stays 1100.
  ''' </summary>
  Public Function ecuUnitsToPressure(ByVal pressure As Short, ByVal sensorType As Byte, ByVal unitType As Byte, ByVal highPressureFlag As Boolean) As Single
    Dim tmpSingle As Single
    If highPressureFlag = True Then 'test for units psi vs kpa
      tmpSingle = pressure
    Else
      If unitType = PRESSURE_UNITS_KPA Then 'test for units psi vs kpa
        tmpSingle = CSng(pressure / 10)
      Else
        tmpSingle = CSng(pressure / 100)
      End If
    End If
    Return tmpSingle
  End Function

  ''' <summary>
  ''' Scales by 14.696 psi per 101.325 kPa, so 101.325 kPa gives 14.696 psi; psi2kpa below applies
  ''' the reverse factor.
  ''' </summary>
  Public Function kpa2psi(ByVal kpa As Single) As Single
    Return CSng(kpa * 14.696 / 101.325)
  End Function

  Public Function psi2kpa(ByVal psi As Single) As Single
    Return CSng(psi * 101.325 / 14.696)
  End Function

  ''' <summary>
  ''' Loads fixed calibration values for a known MAP sensor type. It uses the psi table when
  ''' sensorUnits is PRESSURE_UNITS_PSI and the kPa table for any other units. MAP_TYPE_USER matches
  ''' a case with no body, so the user's own mapCalLow and mapCalHigh are kept. An unknown type
  ''' shows a message box and then writes 0 to both fields, because both locals still hold 0.
  ''' </summary>
  Public Sub pickMapCalValues(ByVal sensorType As Byte, ByVal sensorUnits As Byte)
    Dim lowCalValue As Short
    Dim highCalValue As Short
    If sensorUnits = PRESSURE_UNITS_PSI Then
      Select Case sensorType
        Case MAP_TYPE_USER
        Case MAP_TYPE_GM_1
          lowCalValue = 286
          highCalValue = 1382
        Case MAP_TYPE_GM_2
          lowCalValue = 406
          highCalValue = 2726
        Case MAP_TYPE_GM_3
          lowCalValue = 472
          highCalValue = 4120
        Case Else
          MsgBox("unknown Map Type") 'programmer test line
      End Select
    Else
      Select Case sensorType
        Case MAP_TYPE_USER
        Case MAP_TYPE_GM_1
          lowCalValue = 197
          highCalValue = 953
        Case MAP_TYPE_GM_2
          lowCalValue = 280
          highCalValue = 1880
        Case MAP_TYPE_GM_3
          lowCalValue = 325
          highCalValue = 2841
        Case Else
          MsgBox("unknown Map Type") 'programmer test line
      End Select
    End If
    If sensorType <> MAP_TYPE_USER Then
      engineData.mapCalLow = lowCalValue
      engineData.mapCalHigh = highCalValue
    End If
  End Sub

  ''' <summary>
  ''' Works like pickMapCalValues for the high-pressure sensor. PRESSURE_TYPE_NX_1 gets 0 and 1600
  ''' with psi, or 0 and 11032 with other units. The final guard tests MAP_TYPE_USER, which has the
  ''' same value 0 as PRESSURE_TYPE_USER, so a user-defined pressure sensor keeps its calibration.
  ''' </summary>
  Public Sub pickPressureCalValues(ByVal sensorType As Byte, ByVal sensorUnits As Byte)
    Dim lowCalValue As Short
    Dim highCalValue As Short
    If sensorUnits = PRESSURE_UNITS_PSI Then
      Select Case sensorType
        Case PRESSURE_TYPE_USER
        Case PRESSURE_TYPE_NX_1
          lowCalValue = 0
          highCalValue = 1600
        Case Else
          MsgBox("unknown Pressure Type " & CStr(sensorType)) 'programmer test line
      End Select
    Else
      Select Case sensorType
        Case PRESSURE_TYPE_USER
        Case PRESSURE_TYPE_NX_1
          lowCalValue = 0
          highCalValue = 11032
        Case Else
          MsgBox("unknown Pressure Type " & CStr(sensorType)) 'programmer test line
      End Select
    End If
    If sensorType <> MAP_TYPE_USER Then
      engineData.pressureCalLow = lowCalValue
      engineData.pressureCalHigh = highCalValue
    End If
  End Sub

  ''' <summary>
  ''' BinaryWriter writes the Single as its four IEEE 754 bytes in little-endian order. ToArray is
  ''' called before the Using blocks dispose the stream. ByteArrayToSingle reverses this.
  ''' </summary>
  Public Function SingleToByteArray(ByVal data As Single) As Byte()
    Using stream As New IO.MemoryStream()
      Using writer As New IO.BinaryWriter(stream)
        writer.Write(data)
        Return stream.ToArray()
      End Using
    End Using
  End Function

  ''' <summary>
  ''' Reads the first four bytes as a little-endian Single. A shorter array makes ReadSingle throw
  ''' EndOfStreamException, and bytes after the fourth are ignored.
  ''' </summary>
  Public Function ByteArrayToSingle(ByVal data As Byte()) As Single
    Using stream As New IO.MemoryStream(data)
      Using reader As New IO.BinaryReader(stream)
        Return reader.ReadSingle()
      End Using
    End Using
  End Function

  ''' <summary>
  ''' Encodes as UTF-8, then replaces each comma byte (44) with a space (32), so the result never
  ''' contains a comma. Non-ASCII characters take several bytes, so the length can exceed the
  ''' character count. An empty string gives an empty array, and the loop does not run.
  ''' </summary>
  Public Function StringToByteArray(ByVal tmpStr As String) As Byte()
    Dim data() As Byte
    Dim i As Integer
    Dim utf8 As System.Text.UTF8Encoding = New System.Text.UTF8Encoding()

    data = utf8.GetBytes(tmpStr)
    'strip out any commas that maybe present in the string
    For i = 0 To UBound(data)
      If data(i) = 44 Then
        data(i) = 32 'change comma to space
      End If
    Next i
    Return data
  End Function

  ''' <summary>
  ''' Turns each byte into one character with Chr. ASCII text round-trips with StringToByteArray,
  ''' but multi-byte UTF-8 sequences come back as several characters. An empty array gives an empty
  ''' string.
  ''' </summary>
  Public Function ByteArrayToString(ByVal dataArray() As Byte) As String
    Dim tmpStr As String = ""
    Dim i As Integer
    For i = 0 To UBound(dataArray)
      tmpStr = tmpStr & Chr(dataArray(i))
    Next i
    Return tmpStr
  End Function

  ''' <summary>
  ''' Forces an exact width: "AB" with 4 gives "AB  ", and "ABCDEF" with 4 gives "ABCD".
  ''' </summary>
  Public Function trimAndPad(ByVal tmpStr As String, ByVal length As Integer) As String
    If Len(tmpStr) < length Then
      tmpStr = padEnd(tmpStr, length)
    Else
      tmpStr = Left(tmpStr, length)
    End If
    Return tmpStr
  End Function

  ''' <summary>
  ''' Right-pads with spaces; a string already at least length characters long comes back unchanged.
  ''' </summary>
  Public Function padEnd(ByVal tmpStr As String, ByVal length As Integer) As String
    Dim newStr As String = tmpStr
    If Len(newStr) < length Then
      newStr = tmpStr & Space(length - Len(newStr))
    End If
    Return newStr
  End Function

  ''' <summary>
  ''' Left-pads with spaces to right-align, so "7" with 3 gives "  7"; longer strings come back
  ''' unchanged.
  ''' </summary>
  Public Function pad(ByVal tmpStr As String, ByVal length As Integer) As String
    Dim newStr As String = tmpStr
    If Len(newStr) < length Then
      newStr = Space(length - Len(newStr)) & tmpStr
    End If
    Return newStr
  End Function

End Module
