' Drives the USB serial link to the controller through the FTDI D2XX .NET wrapper, and moves
' settings and live readings between that link and shared records such as engineData and
' realTimeData. findTheEcu opens and configures the port through OpenUsbPort, sends a hello
' command and sets the online and boot-mode flags that most later exchanges test first. Reads send
' a command and receive a fixed-length frame whose sync bytes checkSync verifies. Configuration
' writes send a command byte, wait for a 0x5A reply, and then send a frame built in the same
' receive buffer. All exchanges share one handle and two buffers, so calls must not overlap and
' each reply must be used before the next call overwrites it.
Imports FTD2XX_NET
Module frmCom

    ''' <summary>
    ''' The single driver object that every function in the module writes to and reads from.
    ''' OpenUsbPort closes and reopens it rather than creating a new one, so a reconnect reuses this
    ''' instance.
    ''' </summary>
    Public ftDevice As FTD2XX_NET.FTDI = New FTD2XX_NET.FTDI 'Create new instance of the FTDI device class
    ''' <summary>
    ''' Holds the last driver status from OpenUsbPort and saveData. The send and receive functions
    ''' declare their own local ftStatus, so their results never land here.
    ''' </summary>
    Public ftStatus As FTD2XX_NET.FTDI.FT_STATUS
    ''' <summary>
    ''' OpenUsbPort resizes this to one entry per enumerated device before GetDeviceList fills it.
    ''' It is only scanned for the matching description.
    ''' </summary>
    Public ftList() As FTDI.FT_DEVICE_INFO_NODE
    ''' <summary>
    ''' Location id of the chosen device, passed to OpenByLocation. It is reset to 0 only when at
    ''' least one device is listed, and it ends as the id of the last matching entry.
    ''' </summary>
    Public deviceId As Integer
    ''' <summary>
    ''' Shared 512-byte receive buffer (indices 0 to 511). Reads land here, and the write functions
    ''' also build their outgoing frames here after the one-byte reply. Any value needed from a
    ''' reply must therefore be copied before the next exchange. The largest frame used is 260
    ''' bytes.
    ''' </summary>
    Private inputData(511) As Byte
    ''' <summary>
    ''' Shared command buffer. Most commands use only byte 0, while the diagnostic, tune and memory
    ''' requests fill six or eight bytes. Bytes beyond the length passed to the driver are never
    ''' sent, so leftovers from earlier commands have no effect.
    ''' </summary>
    Private outputData(511) As Byte

    ''' <summary>
    ''' Sends the same hello command as findTheEcu but does not examine the 16-byte reply. A missing
    ''' reply still clears ecuOnline and shows "Communication Lost!" through sendReceiveEcuData.
    ''' </summary>
    Sub checkForEcu()
        outputData(0) = &H68
        sendReceiveEcuData(outputData, 1, inputData, 16)
    End Sub

    ''' <summary>
    ''' Connects to the controller and classifies it. Flags are cleared first and the port is
    ''' opened. ecuOnline is then set ahead of time so the hello exchange can clear it on timeout.
    ''' The reply decides between running firmware, decoded by decodeHello, and boot mode.
    ''' displayMesssageFlag only controls whether decodeHello shows its dialogs.
    ''' </summary>
    Sub findTheEcu(Optional ByVal displayMesssageFlag As Boolean = True)
        Dim usbOnlineFlag As Boolean = False
        ' Both flags start false, so any early exit (no driver, port not opened, bad reply) leaves
        ' the controller reported as absent.
        ecuFoundFlag = False
        ecuOnline = False
        ' Without the driver no port is touched and ecuOnline stays false; the status bar is still
        ' refreshed below.
        If usbDriverLoadedFlag Then

            usbOnlineFlag = OpenUsbPort()
            If usbOnlineFlag Then
                ' Set before the exchange because sendReceiveEcuData clears it on timeout. After
                ' the call it tells whether a complete 16-byte reply arrived.
                ecuOnline = True
                outputData(0) = &H68  '"h"c
                sendReceiveEcuData(outputData, 1, inputData, 16)
            Else
                If usbDriverLoadedFlag = True Then
                    frmMain.myMsgBox("Controller Not Found!", myMsgBoxType.Critical)
                End If
            End If

            If ecuOnline = True Then
                ' A valid hello starts with 0x50 0x45, the same pair checkSync expects at the
                ' start of every frame. The third byte then picks the mode: 0x45 means running
                ' firmware, so the version data is decoded. Any other value marks boot mode and
                ' decodeHello is skipped. Example: a reply starting 50 45 45 sets
                ' ecuInBootModeFlag False, while one starting 50 45 00 sets it True.
                If inputData(0) = &H50 And inputData(1) = &H45 Then
                    ecuFoundFlag = True
                    If inputData(2) = &H45 Then
                        ecuInBootModeFlag = False
                        decodeHello(inputData, displayMesssageFlag)
                    Else
                        ecuInBootModeFlag = True
                    End If
                End If
            End If
        Else
            ecuOnline = False
        End If
        ' Runs on every path, including the no-driver case, so the status bar always matches the
        ' flags just set.
        frmMain.updateStatusBar()
    End Sub

    ''' <summary>
    ''' Copies the build date (bytes 6 to 8), boot loader version (10 to 12) and hardware revision
    ''' (13) from the hello reply into shared fields. It then compares firmware bytes 3 to 5 with
    ''' versionMajor, versionMinor and versionBuild. A mismatch clears ecuOnline, so guarded reads
    ''' and writes report offline until findTheEcu succeeds again. Byte 9 is not read.
    ''' </summary>
    Sub decodeHello(ByVal data() As Byte, ByVal displayMessageFlag As Boolean)
        buildDate(0) = data(6)
        buildDate(1) = data(7)
        buildDate(2) = data(8)
        bootLoader(0) = data(10)
        bootLoader(1) = data(11)
        bootLoader(2) = data(12)
        hardwareRevLevel = data(13)
        Dim str As String
        Debug.Print("Build Date " & buildDate(0) & "-" & buildDate(1) & "-" & buildDate(2))
        Debug.Print("BootLoaderVersion " & bootLoader(0) & "." & bootLoader(1) & "." & bootLoader(2))
        Debug.Print("HardwareRevLevel " & hardwareRevLevel)
        ' All three parts must match. For example, an expected 2, 5, 1 against a reply carrying 2,
        ' 5, 0 fails on the build byte and takes the Else branch.
        If versionMajor = data(3) And versionMinor = data(4) And versionBuild = data(5) Then
            If displayMessageFlag Then
                frmMain.myMsgBox("Controller Found!", myMsgBoxType.Ok)
            End If
        Else
            If displayMessageFlag Then
                System.Media.SystemSounds.Asterisk.Play()
                str = "Controller Found!" & vbCrLf & vbCrLf
                str = str & "Incorrect Firmware Version!" & vbCrLf & vbCrLf & "Expecting V" & versionMajor & "." & padZeros(versionMinor, 2) & "." & padZeros(versionBuild, 2)
                str = str & vbCrLf & "Found: V" & data(3) & "." & padZeros(data(4), 2) & "." & padZeros(data(5), 2) & "  (on the Max5)"
                frmMain.myMsgBox(str, myMsgBoxType.Ok)
            Else
                Debug.Print("decodeHello: Fix This!!!!")
            End If
            ' Cleared whether or not a message was shown. A silent search (displayMessageFlag
            ' False) that finds the wrong firmware therefore still leaves the link offline.
            ecuOnline = False
        End If
    End Sub

    ''' <summary>
    ''' Returns True only when every step succeeds: enumeration, opening by location id, 5 ms
    ''' latency, 1000 ms read and write timeouts, no flow control, 115200 baud, and 8 data bits with
    ''' 1 stop bit and no parity. Each step runs only if the previous one returned FT_OK. The first
    ''' failure stops configuration and the result stays False, possibly with the port already open.
    ''' </summary>
    Public Function OpenUsbPort() As Boolean
        Dim numDevs As UInt32
        Dim i As UInt32
        OpenUsbPort = False
        Debug.Print("OpenUsbPort " & ftDevice.IsOpen)
        ' Any open handle is closed first, so that a repeated search can open the device again.
        If ftDevice.IsOpen Then
            ftStatus = ftDevice.Close()
        End If

        ' Determine the number of FTDI devices connected to the machine
        ftStatus = ftDevice.GetNumberOfDevices(numDevs)

        ' Check status
        If (ftStatus = FTD2XX_NET.FTDI.FT_STATUS.FT_OK) Then
            Debug.Print("devices " & numDevs.ToString())
            ' Allocate storage for device info list
            ReDim ftList(CInt(numDevs - 1))

            ' Populate our device list
            ftStatus = ftDevice.GetDeviceList(ftList)

            ' Every listed device is checked and the last one whose description matches wins. If
            ' none matches, deviceId keeps 0 and the open below is attempted with location 0.
            If (numDevs > 0) Then
                deviceId = 0
                For i = 0 To UBound(ftList)
                    Debug.Print(ftList(CInt(i)).Description)
                    ' Exact, case-sensitive comparison against the description the driver reports.
                    If ftList(CInt(i)).Description = "Maximizer 5" Then
                        deviceId = CInt(ftList(CInt(i)).LocId)
                    End If
                Next

            End If
            ' Reached even when no device matched. A failed open leaves the result False and skips
            ' all configuration.
            ftStatus = ftDevice.OpenByLocation(CUInt(deviceId))

            ' Check status
            If (ftStatus = FTD2XX_NET.FTDI.FT_STATUS.FT_OK) Then

                ' Set latency
                ftStatus = ftDevice.SetLatency(5)

                If (ftStatus = FTD2XX_NET.FTDI.FT_STATUS.FT_OK) Then

                    ' Set the timeouts
                    ftStatus = ftDevice.SetTimeouts(1000, 1000)

                    ' Timeouts are in milliseconds: 1000 for reads and 1000 for writes. saveData
                    ' raises the read timeout to 10000 for its long operation and then restores
                    ' these values.
                    If (ftStatus = FTD2XX_NET.FTDI.FT_STATUS.FT_OK) Then

                        ' Set flow control
                        ftStatus = ftDevice.SetFlowControl(0, 0, 0)

                        If (ftStatus = FTD2XX_NET.FTDI.FT_STATUS.FT_OK) Then

                            ' Set baud rate
                            ftStatus = ftDevice.SetBaudRate(115200)

                            ' The controller's serial rate must match this value; the data format
                            ' set next completes the 8N1 framing.
                            If (ftStatus = FTD2XX_NET.FTDI.FT_STATUS.FT_OK) Then

                                ' Set data characteristics
                                ftStatus = ftDevice.SetDataCharacteristics(FTDI.FT_DATA_BITS.FT_BITS_8, FTDI.FT_STOP_BITS.FT_STOP_BITS_1, FTDI.FT_PARITY.FT_PARITY_NONE)
                                If (ftStatus = FTD2XX_NET.FTDI.FT_STATUS.FT_OK) Then
                                    ' Only reached when all six configuration calls returned
                                    ' FT_OK.
                                    OpenUsbPort = True
                                End If
                            End If
                        End If
                    End If
                End If
            End If
        End If

    End Function

    ''' <summary>
    ''' Performs one request/response exchange. It writes outDataLength bytes, polls until
    ''' inDataLength bytes are queued or the timeout passes, then reads exactly that many into
    ''' inData. The result is True when the write succeeded and the wait did not time out. On
    ''' timeout it clears ecuOnline, refreshes the status bar and shows a critical message, which is
    ''' why several callers test ecuOnline rather than the returned value.
    ''' </summary>
    Public Function sendReceiveEcuData(ByVal outData() As Byte, ByVal outDataLength As UInteger, ByRef inData() As Byte, ByVal inDataLength As UInteger, Optional ByVal timeOutSeconds As Double = 2) As Boolean
        Dim ftStatus As FTD2XX_NET.FTDI.FT_STATUS
        Dim numBytesWritten As UInteger
        Dim numBytesAvailable As UInteger
        Dim numBytesRead As UInteger
        Dim timeBegin As Double
        Dim timeNow As Double
        Dim timeOutFlag As Boolean
        sendReceiveEcuData = False
        timeOutFlag = False
        ' One write with no retry; its status alone sets the provisional result.
        ftStatus = ftDevice.Write(outData, outDataLength, numBytesWritten)
        If ftStatus = FTD2XX_NET.FTDI.FT_STATUS.FT_OK Then
            sendReceiveEcuData = True
        End If
        numBytesAvailable = 0
        ' DateAndTime.Timer gives seconds since midnight with a fractional part, so the timeout is
        ' measured in seconds.
        timeBegin = DateAndTime.Timer
        ' Busy-polls the driver's receive count with no sleep until inDataLength bytes are queued
        ' or timeOutSeconds (two unless given) pass. Read is only called once the full count is
        ' waiting.
        Do While (numBytesAvailable < inDataLength) And Not timeOutFlag
            ftDevice.GetRxBytesAvailable(numBytesAvailable)
            timeNow = DateAndTime.Timer
            ' Example: timeBegin 100.0 with the default 2 seconds stops once Timer exceeds 102.0.
            ' Because Timer restarts from zero at midnight, any reading below 2 is also treated as
            ' a timeout. This ends a wait that crosses midnight instead of waiting for the clock
            ' to climb back.
            If timeNow > (timeBegin + timeOutSeconds) Or timeNow < 2 Then
                timeOutFlag = True
            End If
        Loop

        ' A timed-out exchange leaves the requested bytes unread. Whatever partial data arrived
        ' stays queued and will precede the next reply unless flushUsbBuffer is called.
        If timeOutFlag Then

            sendReceiveEcuData = False
            ecuOnline = False
            frmMain.updateStatusBar()
            frmMain.myMsgBox("Communication Lost!", myMsgBoxType.Critical)
        Else
            ' Reads exactly inDataLength bytes, so any surplus stays queued for the next exchange.
            ' The result was already set by the write; this read's status goes only to the local
            ' variable.
            ftStatus = ftDevice.Read(inData, inDataLength, numBytesRead)
        End If
    End Function

    ''' <summary>
    ''' Fire-and-forget write with no reply expected. When the driver is not loaded nothing is
    ''' written and a critical message appears. A short write is only logged; the result follows the
    ''' driver status alone.
    ''' </summary>
    Public Function sendEcuData(ByVal data() As Byte, ByVal length As UInteger) As Boolean
        Dim numBytesWritten As UInteger
        Dim ftStatus As FTD2XX_NET.FTDI.FT_STATUS
        If usbDriverLoadedFlag Then

            sendEcuData = False
            ftStatus = ftDevice.Write(data, length, numBytesWritten)
            If length <> numBytesWritten Then
                Debug.Print("sendEcuData: Error  " & length & " " & numBytesWritten)
            End If
            If (ftStatus = FTD2XX_NET.FTDI.FT_STATUS.FT_OK) Then
                sendEcuData = True
            End If
        Else
            sendEcuData = False
            frmMain.myMsgBox("FTD Error!", myMsgBoxType.Critical)
        End If
    End Function

    ''' <summary>
    ''' Write that first waits while waitForBytes is polling, so it does not send in the middle of
    ''' another reply. DoEvents keeps the window processing messages while the flag is set, and
    ''' waitForBytes clears the flag when its wait ends. The result reflects only the write status.
    ''' </summary>
    Public Function sendEcuDataWaitDEL(ByVal data() As Byte, ByVal length As UInteger) As Boolean
        Dim numBytesWritten As UInteger
        Dim ftStatus As FTD2XX_NET.FTDI.FT_STATUS
        sendEcuDataWaitDEL = False

        If waitForBytesFlag Then
            Debug.Print("Wait")
            While waitForBytesFlag
                System.Windows.Forms.Application.DoEvents()
            End While
            Debug.Print("Wait End")
        End If

        ftStatus = ftDevice.Write(data, length, numBytesWritten)
        If (ftStatus = FTD2XX_NET.FTDI.FT_STATUS.FT_OK) Then
            sendEcuDataWaitDEL = True
        End If
    End Function

    ''' <summary>
    ''' Polls the receive queue up to 50 times, pausing with frmMain.DelayMs(1) between checks, and
    ''' returns True once at least length bytes are waiting. waitForBytesFlag stays True for the
    ''' whole wait, so sendEcuDataWaitDEL holds its write back. Example: with length 1 and a byte
    ''' arriving after the 10th check, the loop ends early. If nothing arrives, it gives up after 50
    ''' pauses.
    ''' </summary>
    Function waitForBytes(ByVal length As UInteger) As Boolean
        Dim timeOutCounter As Integer
        Dim gotBytesFlag As Boolean
        Dim numBytesGot As UInteger
        waitForBytes = False
        gotBytesFlag = False
        timeOutCounter = 0
        waitForBytesFlag = True
        Do While Not gotBytesFlag And timeOutCounter < 50
            ftDevice.GetRxBytesAvailable(numBytesGot)
            ' Greater-or-equal, so extra queued bytes still count as success; getEcuData then
            ' reads only length of them.
            If numBytesGot >= length Then
                gotBytesFlag = True
                waitForBytes = True
            Else
                timeOutCounter = timeOutCounter + 1
                frmMain.DelayMs(1) 'allow other things to run like the DEL
            End If
        Loop

        ' Cleared on both success and timeout, so a waiting sendEcuDataWaitDEL is released either
        ' way.
        waitForBytesFlag = False
    End Function

    ''' <summary>
    ''' Waits for and reads exactly length bytes into data. frmMain.Timer3 is switched off during
    ''' the wait, because the delay in waitForBytes lets other events run, and is restored to its
    ''' earlier state afterwards. Arrays are reference types, so the bytes land in the caller's
    ''' array even though it is passed ByVal. Returns False on a timeout or a short read.
    ''' </summary>
    Function getEcuData(ByVal data() As Byte, ByVal length As UInteger) As Boolean
        Dim saveCheck As Boolean
        Dim ftStatus As FTD2XX_NET.FTDI.FT_STATUS
        Dim numBytesRead As UInteger
        saveCheck = frmMain.Timer3.Enabled
        frmMain.Timer3.Enabled = False

        getEcuData = waitForBytes(length)
        If getEcuData Then
            ftStatus = ftDevice.Read(data, length, numBytesRead)
            ' A read returning fewer bytes than requested counts as failure, even though the queue
            ' reported enough.
            If numBytesRead = length Then
                getEcuData = True
            Else
                getEcuData = False
                Debug.Print("NumBytesRead " & numBytesRead & "  expected " & length)
            End If
        Else
            Debug.Print("Fail")
        End If
        frmMain.Timer3.Enabled = saveCheck
    End Function

    ''' <summary>
    ''' Reads a single byte without first checking the queue. True means only that the driver call
    ''' returned FT_OK.
    ''' </summary>
    Function getEcuByte(ByVal data() As Byte) As Boolean
        Dim ftStatus As FTD2XX_NET.FTDI.FT_STATUS
        Dim numBytesRead As UInteger
        ftStatus = ftDevice.Read(data, 1, numBytesRead)
        If ftStatus = FTD2XX_NET.FTDI.FT_STATUS.FT_OK Then
            getEcuByte = True
        Else
            getEcuByte = False
        End If
    End Function

    ''' <summary>
    ''' Sent only while ecuInBootModeFlag is False; no reply is awaited.
    ''' </summary>
    Sub eraseBootSector()
        If Not ecuInBootModeFlag Then
            outputData(0) = &H42  '"B"c
            sendEcuData(outputData, 1)
        End If
    End Sub

    ''' <summary>
    ''' Single command byte with no reply awaited.
    ''' </summary>
    Sub reBoot()
        outputData(0) = &H52  '"R"c
        sendEcuData(outputData, 1)
    End Sub

    ''' <summary>
    ''' Sends the erase command, waits frmMain.Delay(20), then expects a one-byte reply through
    ''' getEcuData. Only the arrival of a byte matters; its value is not examined. A failed send
    ''' skips the reply check and returns False.
    ''' </summary>
    Function eraseFlash() As Boolean
        Dim sendStatus As Boolean = False
        outputData(0) = &H65  '"e"c
        sendStatus = sendEcuData(outputData, 1)
        frmMain.Delay(20)
        If sendStatus Then
            sendStatus = getEcuData(inputData, 1)
        End If
        Return sendStatus
    End Function

    ''' <summary>
    ''' Same pattern as eraseFlash, with a shorter delay before the one-byte reply.
    ''' </summary>
    Function writeFlashSetup() As Boolean
        Dim sendStatus As Boolean = False
        outputData(0) = &H77  '"w"c
        sendStatus = sendEcuData(outputData, 1)
        frmMain.Delay(10)
        If sendStatus Then
            sendStatus = getEcuData(inputData, 1)
        End If
        Return sendStatus
    End Function

    ''' <summary>
    ''' Discards everything queued in both directions, so bytes left over from a timed-out or
    ''' partial exchange do not shift the next reply.
    ''' </summary>
    Sub flushUsbBuffer()
        ftDevice.Purge(FTD2XX_NET.FTDI.FT_PURGE.FT_PURGE_RX)
        ftDevice.Purge(FTD2XX_NET.FTDI.FT_PURGE.FT_PURGE_TX)
    End Sub

    ''' <summary>
    ''' True when the command was written and a one-byte reply arrived in time; the reply byte
    ''' itself is not checked.
    ''' </summary>
    Function resetOverCurrent() As Boolean
        Dim sendStatus As Boolean
        sendStatus = False
        outputData(0) = &H1E
        sendStatus = sendReceiveEcuData(outputData, 1, inputData, 1)

        Return sendStatus
    End Function

    ''' <summary>
    ''' Reads one stage table into engineData.stage(index, tuneIndex). index chooses the command
    ''' byte, and the reply is a 128-byte frame checked by checkSync. Returns offline when ecuOnline
    ''' was already false, timeout when the exchange cleared it, wrongSync when the markers fail,
    ''' and ok otherwise. The frame layout is the same one writeStage produces.
    ''' </summary>
    Function readStage(ByVal index As Byte, ByVal tuneIndex As Byte) As comStatus
        Dim i As Integer
        Dim inputIndex As Integer
        Dim status As comStatus = comStatus.ok
        Dim sendStatus As Boolean
        If ecuOnline Then
            ' Command per stage: 0 gives 0x14, 1 gives 0x16, 2 gives 0x18, 3 gives 0x32 and 4
            ' gives 0x34; writeStage uses each of these plus one. An index above 4 shows an error
            ' box and falls back to the index 0 command.
            Select Case index
                Case 0
                    outputData(0) = &H14
                Case 1
                    outputData(0) = &H16
                Case 2
                    outputData(0) = &H18
                Case 3
                    outputData(0) = &H32
                Case 4
                    outputData(0) = &H34
                Case Else
                    outputData(0) = &H14
                    MsgBox("readStage Error")
            End Select
            sendStatus = sendReceiveEcuData(outputData, 1, inputData, 128)
            ' Tested instead of sendStatus because a timeout in sendReceiveEcuData clears
            ' ecuOnline. sendStatus is then reused for the sync result.
            If ecuOnline Then
                sendStatus = checkSync(128, inputData)
                If Not sendStatus Then
                    status = comStatus.wrongSync
                    Debug.Print("wrong Sync")
                Else
                    ' Byte 7 is skipped on read, and writeStage sends 0 there. Bytes 8 to 25 hold
                    ' the two-byte fields, high byte first to match the HighByteSI/LowbyteSI order
                    ' in writeStage, with single bytes at 22 and 25.
                    With engineData.stage(index, tuneIndex)
                        .enable = inputData(2)
                        .armType = inputData(3)
                        .rampType = inputData(4)
                        .firstGearEnable = inputData(5)
                        .solenoidFreqType = inputData(6)
                        .digitalOutputPercent = SignedIntConversion(inputData(8), inputData(9))
                        .firstGearRpm = SignedIntConversion(inputData(10), inputData(11))
                        .firstGearRpmDrop = SignedIntConversion(inputData(12), inputData(13))
                        .percentStart = SignedIntConversion(inputData(14), inputData(15))
                        .percentEnd = SignedIntConversion(inputData(16), inputData(17))
                        .rampStart = SignedIntConversion(inputData(18), inputData(19))
                        .rampEnd = SignedIntConversion(inputData(20), inputData(21))
                        .closedLoopEnable = inputData(22)
                        .closedLoopSetPoint = SignedIntConversion(inputData(23), inputData(24))
                        .closedLoopGain = inputData(25)
                        ' percentArray and then rampArray follow from byte 26, two bytes per
                        ' entry. Together they must end by byte 109, i.e. at most 42 entries in
                        ' all, because the trailing fields are read from fixed offsets 110 to 113.
                        inputIndex = 26
                        For i = 0 To UBound(.percentArray)
                            .percentArray(i) = SignedIntConversion(inputData(inputIndex), inputData(inputIndex + 1))
                            inputIndex = inputIndex + 2
                        Next
                        For i = 0 To UBound(.rampArray)
                            .rampArray(i) = SignedIntConversion(inputData(inputIndex), inputData(inputIndex + 1))
                            inputIndex = inputIndex + 2
                        Next
                        ' Fixed offsets, independent of where the arrays ended.
                        .firstGearResetType = inputData(110)
                        .timeResetType = inputData(111)
                        .rampTimeType = inputData(112)
                        .highSideDriverFlag = inputData(113)
                    End With
                End If
            Else
                status = comStatus.timeout
                Debug.Print("TimeOut")
            End If
        Else
            status = comStatus.offline
        End If
        Return status
    End Function

    ''' <summary>
    ''' Sends command 0x37, requires the reply 0x5A, then sends a 75-byte frame built in inputData.
    ''' The frame holds sync 50 45, enable at 2, four two-byte values at 3 to 10 (high byte first),
    ''' zeros at 11 to 15, and percentArray then rampArray from 16. Zeros fill 61 to 72, and the
    ''' closing sync 45 50 sits at 73 and 74. Returns False when offline, when the reply is missing
    ''' or not 0x5A, or when the final write fails.
    ''' </summary>
    Function writeWaterMeth() As Boolean
        Dim i As Integer
        Dim inputIndex As Integer
        writeWaterMeth = False
        If ecuOnline Then
            outputData(0) = &H37S
            writeWaterMeth = sendReceiveEcuData(outputData, 1, inputData, 1)
            ' The acknowledgement byte is checked before the payload below overwrites inputData.
            If writeWaterMeth And inputData(0) = &H5AS Then
                With engineData.waterMethControl
                    inputData(0) = &H50
                    inputData(1) = &H45
                    inputData(2) = .enable
                    inputData(3) = HighByteSI(.percentStart)
                    inputData(4) = LowbyteSI(.percentStart)
                    inputData(5) = HighByteSI(.percentEnd)
                    inputData(6) = LowbyteSI(.percentEnd)
                    inputData(7) = HighByteSI(.rampStart)
                    inputData(8) = LowbyteSI(.rampStart)
                    inputData(9) = HighByteSI(.rampEnd)
                    inputData(10) = LowbyteSI(.rampEnd)
                    inputData(11) = 0
                    inputData(12) = 0
                    inputData(13) = 0
                    inputData(14) = 0
                    inputData(15) = 0
                    inputIndex = 16
                    ' The arrays start at 16 and must end by byte 60, because bytes 61 onward are
                    ' set to fixed values afterwards.
                    For i = 0 To UBound(.percentArray)
                        inputData(inputIndex) = HighByteSI(.percentArray(i))
                        inputData(inputIndex + 1) = LowbyteSI(.percentArray(i))
                        inputIndex = inputIndex + 2
                    Next
                    For i = 0 To UBound(.rampArray)
                        inputData(inputIndex) = HighByteSI(.rampArray(i))
                        inputData(inputIndex + 1) = LowbyteSI(.rampArray(i))
                        inputIndex = inputIndex + 2
                    Next
                    inputData(61) = 0
                    inputData(62) = 0
                    inputData(63) = 0
                    inputData(64) = 0
                    inputData(65) = 0
                    inputData(66) = 0
                    inputData(67) = 0
                    inputData(68) = 0
                    inputData(69) = 0
                    inputData(70) = 0
                    inputData(71) = 0
                    inputData(72) = 0
                    inputData(73) = &H45
                    inputData(74) = &H50
                    writeWaterMeth = sendEcuData(inputData, 75)
                End With
            Else
                writeWaterMeth = False
            End If
        End If
    End Function

    ''' <summary>
    ''' Same handshake and 75-byte layout as writeWaterMeth, using command 0x39. channel and
    ''' channelEnable go in bytes 11 and 12. Bytes 61 to 64 carry the heater enable, heater channel
    ''' and two-byte heater pressure setpoint from engineData. readWheelie reads these back from the
    ''' same offsets.
    ''' </summary>
    Public Function writeWheelie() As Boolean
        Dim inputIndex As Integer
        Dim i As Integer
        writeWheelie = False
        If ecuOnline Then
            outputData(0) = &H39S
            writeWheelie = sendReceiveEcuData(outputData, 1, inputData, 1)
            If writeWheelie And inputData(0) = &H5AS Then
                With engineData.wheelieControl
                    inputData(0) = &H50
                    inputData(1) = &H45
                    inputData(2) = .enable
                    inputData(3) = HighByteSI(.percentStart)
                    inputData(4) = LowbyteSI(.percentStart)
                    inputData(5) = HighByteSI(.percentEnd)
                    inputData(6) = LowbyteSI(.percentEnd)
                    inputData(7) = HighByteSI(.rampStart)
                    inputData(8) = LowbyteSI(.rampStart)
                    inputData(9) = HighByteSI(.rampEnd)
                    inputData(10) = LowbyteSI(.rampEnd)
                    inputData(11) = .channel
                    inputData(12) = .channelEnable
                    inputData(13) = 0
                    inputData(14) = 0
                    inputData(15) = 0
                    inputIndex = 16
                    For i = 0 To UBound(.percentArray)
                        inputData(inputIndex) = HighByteSI(.percentArray(i))
                        inputData(inputIndex + 1) = LowbyteSI(.percentArray(i))
                        inputIndex = inputIndex + 2
                    Next
                    For i = 0 To UBound(.rampArray)
                        inputData(inputIndex) = HighByteSI(.rampArray(i))
                        inputData(inputIndex + 1) = LowbyteSI(.rampArray(i))
                        inputIndex = inputIndex + 2
                    Next
                    ' Reset to the fixed heater offset rather than continuing from where the
                    ' arrays ended.
                    inputIndex = 61
                    inputData(inputIndex) = engineData.heaterEnable
                    inputData(inputIndex + 1) = engineData.heaterEnableChannel
                    inputData(inputIndex + 2) = HighByteSI(engineData.heaterPressureSetpoint)
                    inputData(inputIndex + 3) = LowbyteSI(engineData.heaterPressureSetpoint)
                    inputData(65) = 0
                    inputData(66) = 0
                    inputData(67) = 0
                    inputData(68) = 0
                    inputData(69) = 0
                    inputData(70) = 0
                    inputData(71) = 0
                    inputData(72) = 0
                    inputData(73) = &H45
                    inputData(74) = &H50
                    writeWheelie = sendEcuData(inputData, 75)
                End With
            Else
                writeWheelie = False
            End If
        End If
    End Function


    ''' <summary>
    ''' Writes engineData.stage(index, tuneIndex) using the stage's command (0x15, 0x17, 0x19, 0x33
    ''' or 0x35, each one above readStage's) and a 0x5A acknowledgement. It then sends a 128-byte
    ''' frame in the layout readStage decodes. Byte 125 carries tuneIndex, so the frame itself names
    ''' its tune; bytes 114 to 124 are zero.
    ''' </summary>
    Function writeStage(ByVal index As Byte, ByVal tuneIndex As Byte) As Boolean
        Dim i As Integer
        Dim inputIndex As Integer
        writeStage = False
        If ecuOnline Then
            Select Case index
                Case 0
                    outputData(0) = &H15
                Case 1
                    outputData(0) = &H17
                Case 2
                    outputData(0) = &H19
                Case 3
                    outputData(0) = &H33
                Case 4
                    outputData(0) = &H35
                Case Else
                    outputData(0) = &H15
                    MsgBox("writeStage Error")
            End Select

            ' The acknowledgement goes through the same timeout path that clears ecuOnline. On
            ' success inputData(0) holds the reply byte until the payload overwrites it.
            writeStage = sendReceiveEcuData(outputData, 1, inputData, 1)
            If writeStage And inputData(0) = &H5AS Then
                With engineData.stage(index, tuneIndex)
                    inputData(0) = &H50
                    inputData(1) = &H45
                    inputData(2) = .enable
                    inputData(3) = .armType
                    inputData(4) = .rampType
                    inputData(5) = .firstGearEnable
                    inputData(6) = .solenoidFreqType
                    inputData(7) = 0
                    inputData(8) = HighByteSI(.digitalOutputPercent)
                    inputData(9) = LowbyteSI(.digitalOutputPercent)
                    inputData(10) = HighByteSI(.firstGearRpm)
                    inputData(11) = LowbyteSI(.firstGearRpm)
                    inputData(12) = HighByteSI(.firstGearRpmDrop)
                    inputData(13) = LowbyteSI(.firstGearRpmDrop)
                    inputData(14) = HighByteSI(.percentStart)
                    inputData(15) = LowbyteSI(.percentStart)
                    inputData(16) = HighByteSI(.percentEnd)
                    inputData(17) = LowbyteSI(.percentEnd)
                    inputData(18) = HighByteSI(.rampStart)
                    inputData(19) = LowbyteSI(.rampStart)
                    inputData(20) = HighByteSI(.rampEnd)
                    inputData(21) = LowbyteSI(.rampEnd)
                    inputData(22) = .closedLoopEnable
                    inputData(23) = HighByteSI(.closedLoopSetPoint)
                    inputData(24) = LowbyteSI(.closedLoopSetPoint)
                    inputData(25) = .closedLoopGain
                    inputIndex = 26
                    ' The arrays fill from byte 26 and must end by 109, as in readStage, because
                    ' the trailing bytes are written at fixed offsets afterwards.
                    For i = 0 To UBound(.percentArray)
                        inputData(inputIndex) = HighByteSI(.percentArray(i))
                        inputData(inputIndex + 1) = LowbyteSI(.percentArray(i))
                        inputIndex = inputIndex + 2
                    Next
                    For i = 0 To UBound(.rampArray)
                        inputData(inputIndex) = HighByteSI(.rampArray(i))
                        inputData(inputIndex + 1) = LowbyteSI(.rampArray(i))
                        inputIndex = inputIndex + 2
                    Next
                    inputData(110) = .firstGearResetType
                    inputData(111) = .timeResetType
                    inputData(112) = .rampTimeType
                    inputData(113) = .highSideDriverFlag
                    inputData(114) = 0
                    inputData(115) = 0
                    inputData(116) = 0
                    inputData(117) = 0
                    inputData(118) = 0
                    inputData(119) = 0
                    inputData(120) = 0
                    inputData(121) = 0
                    inputData(122) = 0
                    inputData(123) = 0
                    inputData(124) = 0
                    inputData(125) = tuneIndex
                    inputData(126) = &H45
                    inputData(127) = &H50
                    writeStage = sendEcuData(inputData, 128)
                End With
            Else
                writeStage = False
            End If
        End If
    End Function

    ''' <summary>
    ''' Accepts a frame of num bytes when its first two bytes are 50 45 and its last two are 45 50.
    ''' Example: for num 64 it tests indices 0, 1, 62 and 63. Any failure shows a critical message
    ''' box, so each bad frame produces a dialog on top of the caller's own handling.
    ''' </summary>
    Private Function checkSync(ByVal num As Integer, ByVal data() As Byte) As Boolean
        If data(0) = &H50 And data(1) = &H45 And data(num - 2) = &H45 And data(num - 1) = &H50 Then
            checkSync = True
        Else
            frmMain.myMsgBox("Invalid Sync:", myMsgBoxType.Critical)
            checkSync = False
        End If
    End Function

    ''' <summary>
    ''' Requests live output state with command 0x0A and a 64-byte frame. The four solenoid channels
    ''' take 8-byte slices at 2, 10, 18 and 26: percent, over-current counter, status bits, time and
    ''' value. Fields are stored even when the sync check fails, but the result then becomes False
    ''' and calRealTimeData is not run.
    ''' </summary>
    Public Function readRealTime() As Boolean
        Dim i As Integer
        readRealTime = False
        If ecuOnline Then
            outputData(0) = &HA
            readRealTime = sendReceiveEcuData(outputData, 1, inputData, 64)
            If readRealTime Then
                readRealTime = checkSync(64, inputData)

                i = 2 'slice 1
                realTimeData.solenoidPercent(0).raw = SignedIntConversion(inputData(i), inputData(i + 1))
                realTimeData.solenoidOverCurrentCounter(0) = inputData(i + 2)
                realTimeData.solenoidStatus(0) = inputData(i + 3)
                ' Time is an unsigned two-byte value in hundredths; for example, raw 250 becomes
                ' 2.5.
                realTimeData.solenoidTime(0) = unSignedIntConversion(inputData(i + 4), inputData(i + 5)) / 100
                realTimeData.solenoidValue(0) = SignedIntConversion(inputData(i + 6), inputData(i + 7))

                i = 10 'slice 2
                realTimeData.solenoidPercent(1).raw = SignedIntConversion(inputData(i), inputData(i + 1))
                realTimeData.solenoidOverCurrentCounter(1) = inputData(i + 2)
                realTimeData.solenoidStatus(1) = inputData(i + 3)
                realTimeData.solenoidTime(1) = unSignedIntConversion(inputData(i + 4), inputData(i + 5)) / 100
                realTimeData.solenoidValue(1) = SignedIntConversion(inputData(i + 6), inputData(i + 7))

                i = 18 'slice 3
                realTimeData.solenoidPercent(2).raw = SignedIntConversion(inputData(i), inputData(i + 1))
                realTimeData.solenoidOverCurrentCounter(2) = inputData(i + 2)
                realTimeData.solenoidStatus(2) = inputData(i + 3)
                realTimeData.solenoidTime(2) = unSignedIntConversion(inputData(i + 4), inputData(i + 5)) / 100
                realTimeData.solenoidValue(2) = SignedIntConversion(inputData(i + 6), inputData(i + 7))

                i = 26 'slice 4
                realTimeData.solenoidPercent(3).raw = SignedIntConversion(inputData(i), inputData(i + 1))
                realTimeData.solenoidOverCurrentCounter(3) = inputData(i + 2)
                realTimeData.solenoidStatus(3) = inputData(i + 3)
                realTimeData.solenoidTime(3) = unSignedIntConversion(inputData(i + 4), inputData(i + 5)) / 100
                realTimeData.solenoidValue(3) = SignedIntConversion(inputData(i + 6), inputData(i + 7))

                realTimeData.heaterOverCurrentCounter = inputData(34)
                ' The data form is redrawn only when the heater state changes and the form is
                ' shown, so polling does not repaint it on every frame.
                If inputData(35) <> realTimeData.heaterState Then
                    realTimeData.heaterState = inputData(35)
                    If frmData.Visible Then
                        frmData.updateDigital()
                    End If
                End If
                realTimeData.heaterOverCurrentFlag = inputData(36)
                realTimeData.systemLockOut = inputData(39)

                realTimeData.dataAcqEvent = inputData(40)

                realTimeData.waterMethPercent.raw = SignedIntConversion(inputData(41), inputData(42))
                realTimeData.dataAcqPage = unSignedIntConversion(inputData(44), inputData(45))
                realTimeData.dataAcqWrapFlag = inputData(46)
                realTimeData.sfmSubSubSector = inputData(47)
                realTimeData.dataAcqFileIndex = inputData(48)
                ' Big-endian 16-bit value built inline: bytes 0x01 and 0x2C give 1 * 256 + 44 =
                ' 300. CInt widens the byte first, so the multiplication cannot overflow Byte.
                realTimeData.sfmSubSector = CInt(inputData(49)) * 256 + inputData(50)

                realTimeData.wheeliePercent.raw = SignedIntConversion(inputData(51), inputData(52))
                realTimeData.wheelieVolt.raw = SignedIntConversion(inputData(53), inputData(54))

                realTimeData.ecuInDebugMode = inputData(58)
                realTimeData.systemError = (inputData(61))
            End If
        End If
        ' Conversion to display units runs only after a frame has passed checkSync.
        If readRealTime Then
            calRealTimeData()
        End If
    End Function

    ''' <summary>
    ''' Requests sensor readings with command 0x0C and a 64-byte frame. The first part uses a
    ''' running offset: rpm at 2 to 4, tps 5 to 9, map 10 to 14, speed 15 to 19 (three bytes used),
    ''' lambda 20 to 24 and pressure 25 to 29. Three user analog voltages follow at 30, 32 and 34.
    ''' Fixed offsets follow from 36. Values are stored even on a sync failure, but
    ''' calRealTimeSensors runs only on success.
    ''' </summary>
    Public Function readRealTimeSensors() As Boolean
        Dim i As Integer
        Dim data(3) As Byte
        readRealTimeSensors = False
        If ecuOnline Then
            outputData(0) = &HC
            readRealTimeSensors = sendReceiveEcuData(outputData, 1, inputData, 64)
            If readRealTimeSensors Then
                readRealTimeSensors = checkSync(64, inputData)
                i = 2 'slice 1
                realTimeData.rpm.raw = unSignedIntConversion(inputData(i), inputData(i + 1))
                realTimeData.rpm.validFlag = inputData(i + 2)

                i = i + 3 'slice 2
                realTimeData.tps.raw = SignedIntConversion(inputData(i), inputData(i + 1))
                realTimeData.tps.validFlag = inputData(i + 2)
                ' The two bytes after each validity flag are a second reading, converted to volts
                ' by ecuUnitsToVolts.
                realTimeData.tps.volts = ecuUnitsToVolts(SignedIntConversion(inputData(i + 3), inputData(i + 4)))

                i = i + 5 'slice 3
                realTimeData.map.raw = SignedIntConversion(inputData(i), inputData(i + 1))
                realTimeData.map.validFlag = inputData(i + 2)
                realTimeData.map.volts = ecuUnitsToVolts(SignedIntConversion(inputData(i + 3), inputData(i + 4)))

                i = i + 5 'slice 4
                realTimeData.speed.raw = unSignedIntConversion(inputData(i), inputData(i + 1))
                realTimeData.speed.validFlag = inputData(i + 2)

                i = i + 5 'slice 5
                realTimeData.lambda.raw = SignedIntConversion(inputData(i), inputData(i + 1))
                realTimeData.lambda.validFlag = inputData(i + 2)
                realTimeData.lambda.volts = ecuUnitsToVolts(SignedIntConversion(inputData(i + 3), inputData(i + 4)))

                i = i + 5 'slice 6
                realTimeData.pressure.raw = SignedIntConversion(inputData(i), inputData(i + 1))
                realTimeData.pressure.validFlag = inputData(i + 2)
                realTimeData.pressure.volts = ecuUnitsToVolts(SignedIntConversion(inputData(i + 3), inputData(i + 4)))

                i = i + 5  'slice 7
                ' The user inputs carry only a voltage, so raw is zeroed and calRealTimeSensors
                ' derives cal from volts.
                realTimeData.userAnalog(0).raw = 0
                realTimeData.userAnalog(0).volts = ecuUnitsToVolts(SignedIntConversion(inputData(i), inputData(i + 1)))

                i = i + 2 'slice 8
                realTimeData.userAnalog(1).raw = 0
                realTimeData.userAnalog(1).volts = ecuUnitsToVolts(SignedIntConversion(inputData(i), inputData(i + 1)))

                i = i + 2 'slice 8
                realTimeData.userAnalog(2).raw = 0
                realTimeData.userAnalog(2).volts = ecuUnitsToVolts(SignedIntConversion(inputData(i), inputData(i + 1)))

                ' Frequency arrives in fifths; for example, raw 1000 gives 200.
                realTimeData.inputFrequency = CSng(unSignedIntConversion(inputData(36), inputData(37)) / 5)
                data(0) = inputData(38)
                data(1) = inputData(39)
                data(2) = inputData(40)
                data(3) = inputData(41)
                ' Bytes 38 to 41 are passed to unSignedLongConversion in the order received.
                realTimeData.speedCounter = unSignedLongConversion(data)

                realTimeData.batteryVoltage.raw = SignedIntConversion(inputData(44), inputData(45))
                realTimeData.boardTemp(0).raw = unSignedIntConversion(inputData(46), inputData(47))
                realTimeData.boardTemp(1).raw = unSignedIntConversion(inputData(48), inputData(49))

                ' Currents arrive in tenths; for example, raw 35 gives 3.5.
                realTimeData.outputCurrent0 = CSng(SignedIntConversion(inputData(50), inputData(51)) / 10)
                realTimeData.outputCurrent1 = CSng(SignedIntConversion(inputData(52), inputData(53)) / 10)
                realTimeData.outputCurrent2 = CSng(SignedIntConversion(inputData(54), inputData(55)) / 10)
                realTimeData.outputCurrent3 = CSng(SignedIntConversion(inputData(56), inputData(57)) / 10)
                realTimeData.hearterCurrentUnits = CSng(SignedIntConversion(inputData(58), inputData(59)) / 10)
            End If
        End If
        If readRealTimeSensors Then
            calRealTimeSensors() 'cal real time sensor data (convert to english units)
        End If
    End Function

    ''' <summary>
    ''' Requests current diagnostics with command 0x20 and a 64-byte frame. Five groups of four
    ''' two-byte values follow one another from byte 2: currentBits, current, currentIsrBits,
    ''' currentIsr and currentMax. Four single-byte isrCount values sit at 42 to 45. The result is
    ''' the sync check, and no conversion step follows.
    ''' </summary>
    Public Function readRealTime2() As Boolean
        Dim i As Integer
        readRealTime2 = False
        If ecuOnline Then
            outputData(0) = &H20
            readRealTime2 = sendReceiveEcuData(outputData, 1, inputData, 64)
            If readRealTime2 Then
                readRealTime2 = checkSync(64, inputData)
                i = 2 'slice 1
                realTimeData.currentBits(0) = unSignedIntConversion(inputData(i), inputData(i + 1))
                realTimeData.currentBits(1) = unSignedIntConversion(inputData(i + 2), inputData(i + 3))
                realTimeData.currentBits(2) = unSignedIntConversion(inputData(i + 4), inputData(i + 5))
                realTimeData.currentBits(3) = unSignedIntConversion(inputData(i + 6), inputData(i + 7))

                realTimeData.current(0) = SignedIntConversion(inputData(i + 8), inputData(i + 9))
                realTimeData.current(1) = SignedIntConversion(inputData(i + 10), inputData(i + 11))
                realTimeData.current(2) = SignedIntConversion(inputData(i + 12), inputData(i + 13))
                realTimeData.current(3) = SignedIntConversion(inputData(i + 14), inputData(i + 15))

                realTimeData.currentIsrBits(0) = unSignedIntConversion(inputData(i + 16), inputData(i + 17))
                realTimeData.currentIsrBits(1) = unSignedIntConversion(inputData(i + 18), inputData(i + 19))
                realTimeData.currentIsrBits(2) = unSignedIntConversion(inputData(i + 20), inputData(i + 21))
                realTimeData.currentIsrBits(3) = unSignedIntConversion(inputData(i + 22), inputData(i + 23))

                realTimeData.currentIsr(0) = SignedIntConversion(inputData(i + 24), inputData(i + 25))
                realTimeData.currentIsr(1) = SignedIntConversion(inputData(i + 26), inputData(i + 27))
                realTimeData.currentIsr(2) = SignedIntConversion(inputData(i + 28), inputData(i + 29))
                realTimeData.currentIsr(3) = SignedIntConversion(inputData(i + 30), inputData(i + 31))

                realTimeData.currentMax(0) = SignedIntConversion(inputData(i + 32), inputData(i + 33))
                realTimeData.currentMax(1) = SignedIntConversion(inputData(i + 34), inputData(i + 35))
                realTimeData.currentMax(2) = SignedIntConversion(inputData(i + 36), inputData(i + 37))
                realTimeData.currentMax(3) = SignedIntConversion(inputData(i + 38), inputData(i + 39))

                realTimeData.isrCount(0) = inputData(i + 40)
                realTimeData.isrCount(1) = inputData(i + 41)
                realTimeData.isrCount(2) = inputData(i + 42)
                realTimeData.isrCount(3) = inputData(i + 43)

            End If
        End If
    End Function

    ''' <summary>
    ''' Converts the raw readings left by readRealTimeSensors into display values, using the unit
    ''' and type settings in engineData. It works only from realTimeData fields, so it must follow a
    ''' successful read.
    ''' </summary>
    Private Sub calRealTimeSensors()
        Dim max As Single
        With realTimeData
            .tps.cal = ecuUnitsToPercent(.tps.raw)
            .map.cal = ecuUnitsToPressure(.map.raw, engineData.mapType, engineData.mapUnitsType, False) 'map in kPa or psi
            .pressure.cal = ecuUnitsToPressure(.pressure.raw, engineData.pressureType, engineData.pressureUnitsType, True) '(psi)
            .rpm.cal = realTimeData.rpm.raw
            .speed.cal = .speed.raw / 10
            .lambda.cal = ecuUnitsToLambda(.lambda.raw, True)
            .waterMethPercent.cal = .waterMethPercent.raw / 10

            ' The hotter of the two board sensors is the one reported.
            If .boardTemp(0).raw > .boardTemp(1).raw Then
                max = .boardTemp(0).raw
            Else
                max = .boardTemp(1).raw
            End If
            ' Raw temperature is in tenths of a degree Celsius and is then turned into Fahrenheit.
            ' Raw 250 gives 25.0 C, then 25.0 * 9 / 5 + 32 = 77.0 F.
            .systemTemperature.cal = max / 10.0 'celcius
            .systemTemperature.cal = realTimeData.systemTemperature.cal * 9.0 / 5 + 32 'farhenheight

            ' Battery voltage arrives in hundredths; raw 1250 gives 12.5.
            .batteryVoltage.cal = .batteryVoltage.raw / 100
            .wheelieVolt.cal = ecuUnitsToVolts(.wheelieVolt.raw)
            Dim i As Integer
            For i = 0 To 2
                ' Two-point linear scaling through (voltB, valueB) and (voltA, valueA). Example:
                ' voltB 0, valueB 0, voltA 5 and valueA 100 with a reading of 2.5 V give 0 + 100 /
                ' 5 * 2.5 = 50. The slash in Visual Basic is floating-point division, so equal
                ' voltA and voltB give infinity or NaN rather than an exception.
                .userAnalog(i).cal = engineData.user(i).valueB + (engineData.user(i).valueA - engineData.user(i).valueB) / (engineData.user(i).voltA - engineData.user(i).voltB) * (.userAnalog(i).volts - engineData.user(i).voltB)
                .userAnalog(i).name = engineData.user(i).name
            Next
        End With
    End Sub

    ''' <summary>
    ''' Converts each solenoid's raw percent and unpacks its status byte into arm, first-gear,
    ''' over-current and digital-output indicators. It uses the masks ARM_BIT, FIRST_GEAR_BIT,
    ''' OVER_CURRENT_BIT and DIGITAL_OUTPUT_BIT. The loop covers every index of solenoidArm, and
    ''' then the entry at index 4 is filled from channel 0's percent and status.
    ''' </summary>
    Private Sub calRealTimeData()
        Dim j As Integer
        Dim k As Integer
        Dim i As Byte
        realTimeData.wheeliePercent.cal = ecuUnitsToPercent(realTimeData.wheeliePercent.raw)

        For j = 0 To UBound(realTimeData.solenoidArm)
            realTimeData.solenoidPercent(j).cal = ecuUnitsToPercent(realTimeData.solenoidPercent(j).raw)  'convert to percent

            ' A status byte with ARM_BIT set gives cal 1. The indicator is recomputed every frame,
            ' so clearing the bit clears it.
            If (realTimeData.solenoidStatus(j) And ARM_BIT) <> 0 Then  'arm
                realTimeData.solenoidArm(j).cal = 1
            Else
                realTimeData.solenoidArm(j).cal = 0
            End If
            If (realTimeData.solenoidStatus(j) And FIRST_GEAR_BIT) <> 0 Then  'gear
                realTimeData.solenoidGear(j).cal = 1
            Else
                realTimeData.solenoidGear(j).cal = 0
            End If
            If (realTimeData.solenoidStatus(j) And OVER_CURRENT_BIT) <> 0 Then  'error
                realTimeData.solenoidPercent(j).errorFlag = True
            Else
                realTimeData.solenoidPercent(j).errorFlag = False
            End If
            If (realTimeData.solenoidStatus(j) And DIGITAL_OUTPUT_BIT) <> 0 Then  'drive or fire bit
                i = 1
            Else
                i = 0
            End If
            ' Stored and redrawn only on change, so steady outputs do not repaint the form on
            ' every poll.
            If i <> realTimeData.solenoidDigitalOut(j) Then
                realTimeData.solenoidDigitalOut(j) = i
                If frmData.Visible Then
                    frmData.updateDigital()
                End If
            End If
        Next

        'calculate heater out
        j = 4
        ' k is the source channel and j the destination entry for the heater output.
        k = 0
        realTimeData.solenoidPercent(j).cal = ecuUnitsToPercent(realTimeData.solenoidPercent(k).raw)  'convert to percent

        If (realTimeData.solenoidStatus(k) And ARM_BIT) <> 0 Then  'arm
            realTimeData.solenoidArm(j).cal = 1
        Else
            realTimeData.solenoidArm(j).cal = 0
        End If
        If (realTimeData.solenoidStatus(k) And FIRST_GEAR_BIT) <> 0 Then  'gear
            realTimeData.solenoidGear(j).cal = 1
        Else
            realTimeData.solenoidGear(j).cal = 0
        End If
        If (realTimeData.solenoidStatus(k) And OVER_CURRENT_BIT) <> 0 Then  'error
            realTimeData.solenoidPercent(j).errorFlag = True
        Else
            realTimeData.solenoidPercent(j).errorFlag = False
        End If
        If (realTimeData.solenoidStatus(k) And DIGITAL_OUTPUT_BIT) <> 0 Then  'drive or fire bit
            i = 1
        Else
            i = 0
        End If
        If i <> realTimeData.solenoidDigitalOut(k) Then
            realTimeData.solenoidDigitalOut(k) = i
            If frmData.Visible Then
                frmData.updateDigital()
            End If
        End If
    End Sub


    ''' <summary>
    ''' Sends command 0x0E, requires the 0x5A reply, then sends the 90-byte configuration frame. It
    ''' holds sync at 0 and 1, single-byte settings at 2 to 12, and two-byte settings high byte
    ''' first from 13 to 68. Pressure type and units sit at 69 and 70, followed by a four-byte pulse
    ''' count at 71 to 74 and more settings up to 81. Zeros fill 82 to 87, and the closing sync
    ''' takes 88 and 89. readConfig decodes the same offsets.
    ''' </summary>
    Function writeConfig() As Boolean
        writeConfig = False
        If ecuOnline Then
            outputData(0) = &HE
            writeConfig = sendReceiveEcuData(outputData, 1, inputData, 1)
            If writeConfig And inputData(0) = &H5A Then
                inputData(0) = &H50
                inputData(1) = &H45
                inputData(2) = engineData.controllerType
                inputData(3) = engineData.rpmEnable
                inputData(4) = engineData.speedEnable
                inputData(5) = engineData.speedUnits
                inputData(6) = engineData.tpsEnable
                inputData(7) = engineData.mapEnable
                inputData(8) = engineData.mapType
                inputData(9) = engineData.mapUnitsType
                inputData(10) = engineData.lambdaEnable
                inputData(11) = engineData.lambdaUnitsType
                inputData(12) = engineData.lambdaFuelType
                inputData(13) = HighByteSI(engineData.rpmMin)
                inputData(14) = LowbyteSI(engineData.rpmMin)
                inputData(15) = HighByteSI(engineData.rpmMax)
                inputData(16) = LowbyteSI(engineData.rpmMax)
                inputData(17) = HighByteSI(engineData.rpmTimeOut)
                inputData(18) = LowbyteSI(engineData.rpmTimeOut)
                inputData(19) = HighByteSI(engineData.rpmMult)
                inputData(20) = LowbyteSI(engineData.rpmMult)
                ' rpmDelay is split with the UI byte helpers rather than the SI ones used for the
                ' other two-byte fields.
                inputData(21) = HighByteUI(engineData.rpmDelay)
                inputData(22) = LowByteUI(engineData.rpmDelay)
                inputData(23) = HighByteSI(engineData.speedMin)
                inputData(24) = LowbyteSI(engineData.speedMin)
                inputData(25) = HighByteSI(engineData.speedMax)
                inputData(26) = LowbyteSI(engineData.speedMax)
                inputData(27) = HighByteSI(engineData.speedTimeOut)
                inputData(28) = LowbyteSI(engineData.speedTimeOut)
                inputData(29) = HighByteSI(engineData.tpsOpenVoltage)
                inputData(30) = LowbyteSI(engineData.tpsOpenVoltage)
                inputData(31) = HighByteSI(engineData.tpsClosedVoltage)
                inputData(32) = LowbyteSI(engineData.tpsClosedVoltage)
                inputData(33) = HighByteSI(engineData.tpsTimeOut)
                inputData(34) = LowbyteSI(engineData.tpsTimeOut)
                inputData(35) = HighByteSI(engineData.tpsArmPercent)
                inputData(36) = LowbyteSI(engineData.tpsArmPercent)
                inputData(37) = HighByteSI(engineData.mapCalLow)
                inputData(38) = LowbyteSI(engineData.mapCalLow)
                inputData(39) = HighByteSI(engineData.mapCalHigh)
                inputData(40) = LowbyteSI(engineData.mapCalHigh)
                inputData(41) = HighByteSI(engineData.mapRangeLow)
                inputData(42) = LowbyteSI(engineData.mapRangeLow)
                inputData(43) = HighByteSI(engineData.mapRangeHigh)
                inputData(44) = LowbyteSI(engineData.mapRangeHigh)
                inputData(45) = HighByteSI(engineData.mapTimeOut)
                inputData(46) = LowbyteSI(engineData.mapTimeOut)
                inputData(47) = HighByteSI(engineData.lambdaCal_5V)
                inputData(48) = LowbyteSI(engineData.lambdaCal_5V)
                inputData(49) = HighByteSI(engineData.lambdaCal_0V)
                inputData(50) = LowbyteSI(engineData.lambdaCal_0V)
                inputData(51) = HighByteSI(engineData.lambdaRangeLow)
                inputData(52) = LowbyteSI(engineData.lambdaRangeLow)
                inputData(53) = HighByteSI(engineData.lambdaRangeHigh)
                inputData(54) = LowbyteSI(engineData.lambdaRangeHigh)
                inputData(55) = HighByteSI(engineData.lambdaTimeOut)
                inputData(56) = LowbyteSI(engineData.lambdaTimeOut)
                inputData(59) = HighByteSI(engineData.pressureCalLow)
                inputData(60) = LowbyteSI(engineData.pressureCalLow)
                inputData(61) = HighByteSI(engineData.pressureCalHigh)
                inputData(62) = LowbyteSI(engineData.pressureCalHigh)
                inputData(63) = HighByteSI(engineData.pressureRangeLow)
                inputData(64) = LowbyteSI(engineData.pressureRangeLow)
                inputData(65) = HighByteSI(engineData.pressureRangeHigh)
                inputData(66) = LowbyteSI(engineData.pressureRangeHigh)
                inputData(67) = HighByteSI(engineData.pressureTimeOut)
                inputData(68) = LowbyteSI(engineData.pressureTimeOut)
                inputData(69) = engineData.pressureType
                inputData(70) = engineData.pressureUnitsType
                Dim data() As Byte
                ' BitConverter.GetBytes uses the machine's byte order, least significant byte
                ' first on a little-endian PC. The bytes are stored reversed so the most
                ' significant goes out first. Example: 1000 (0x000003E8) is sent as 00 00 03 E8 in
                ' bytes 71 to 74.
                data = BitConverter.GetBytes(engineData.speedPulsesPerMileLong)
                inputData(71) = data(3)
                inputData(72) = data(2)
                inputData(73) = data(1)
                inputData(74) = data(0)
                inputData(75) = engineData.pressureEnable
                inputData(76) = engineData.speedSensorType
                inputData(77) = engineData.stage4Type
                inputData(78) = engineData.dataAcqStartType
                inputData(79) = engineData.dataAcqLogicType
                inputData(80) = HighByteSI(engineData.dataAcqStartValue)
                inputData(81) = LowbyteSI(engineData.dataAcqStartValue)
                inputData(82) = 0
                inputData(83) = 0
                inputData(84) = 0
                inputData(85) = 0
                inputData(86) = 0
                inputData(87) = 0
                inputData(88) = &H45  '"E"c
                inputData(89) = &H50  '"P"c
                writeConfig = sendEcuData(inputData, 90)
            Else
                writeConfig = False
            End If
        End If
    End Function

    ''' <summary>
    ''' Reads the 90-byte configuration frame with command 0x0D and stores each field into
    ''' engineData at the offsets writeConfig uses. Returns offline, timeout, wrongSync or ok in the
    ''' same way as readStage. On wrongSync, engineData is left unchanged.
    ''' </summary>
    Public Function readConfig() As comStatus
        Dim status As comStatus = comStatus.ok
        Dim data(3) As Byte
        Dim syncType As Boolean
        If ecuOnline Then
            outputData(0) = &HD
            sendReceiveEcuData(outputData, 1, inputData, 90)
            ' The exchange's return value is not kept; a timeout shows up as ecuOnline being
            ' cleared.
            If ecuOnline Then
                syncType = checkSync(90, inputData)
                If Not syncType Then
                    status = comStatus.wrongSync
                Else
                    engineData.controllerType = inputData(2)
                    engineData.rpmEnable = inputData(3)
                    engineData.speedEnable = inputData(4)
                    engineData.speedUnits = inputData(5)
                    engineData.tpsEnable = inputData(6)
                    engineData.mapEnable = inputData(7)
                    engineData.mapType = inputData(8)
                    engineData.mapUnitsType = inputData(9)
                    engineData.lambdaEnable = inputData(10)
                    engineData.lambdaUnitsType = inputData(11)
                    engineData.lambdaFuelType = inputData(12)
                    engineData.rpmMin = SignedIntConversion(inputData(13), inputData(14))
                    engineData.rpmMax = SignedIntConversion(inputData(15), inputData(16))
                    engineData.rpmTimeOut = SignedIntConversion(inputData(17), inputData(18))
                    engineData.rpmMult = SignedIntConversion(inputData(19), inputData(20))
                    ' Unsigned 16-bit value assembled inline: bytes 0x01 and 0xF4 give 256 + 244 =
                    ' 500. The literal 256 is an Integer, so the byte is widened before
                    ' multiplying.
                    engineData.rpmDelay = CUShort(inputData(21) * 256 + inputData(22))
                    engineData.speedMin = SignedIntConversion(inputData(23), inputData(24))
                    engineData.speedMax = SignedIntConversion(inputData(25), inputData(26))
                    engineData.speedTimeOut = SignedIntConversion(inputData(27), inputData(28))
                    engineData.tpsOpenVoltage = SignedIntConversion(inputData(29), inputData(30))
                    engineData.tpsClosedVoltage = SignedIntConversion(inputData(31), inputData(32))
                    engineData.tpsTimeOut = SignedIntConversion(inputData(33), inputData(34))
                    engineData.tpsArmPercent = SignedIntConversion(inputData(35), inputData(36))
                    engineData.mapCalLow = SignedIntConversion(inputData(37), inputData(38))
                    engineData.mapCalHigh = SignedIntConversion(inputData(39), inputData(40))
                    engineData.mapRangeLow = SignedIntConversion(inputData(41), inputData(42))
                    engineData.mapRangeHigh = SignedIntConversion(inputData(43), inputData(44))
                    engineData.mapTimeOut = SignedIntConversion(inputData(45), inputData(46))
                    engineData.lambdaCal_5V = SignedIntConversion(inputData(47), inputData(48))
                    engineData.lambdaCal_0V = SignedIntConversion(inputData(49), inputData(50))
                    engineData.lambdaRangeLow = SignedIntConversion(inputData(51), inputData(52))
                    engineData.lambdaRangeHigh = SignedIntConversion(inputData(53), inputData(54))
                    engineData.lambdaTimeOut = SignedIntConversion(inputData(55), inputData(56))
                    engineData.pressureCalLow = SignedIntConversion(inputData(59), inputData(60))
                    engineData.pressureCalHigh = SignedIntConversion(inputData(61), inputData(62))
                    engineData.pressureRangeLow = SignedIntConversion(inputData(63), inputData(64))
                    engineData.pressureRangeHigh = SignedIntConversion(inputData(65), inputData(66))
                    engineData.pressureTimeOut = SignedIntConversion(inputData(67), inputData(68))
                    engineData.pressureType = inputData(69)
                    engineData.pressureUnitsType = inputData(70)
                    ' The bytes are put back in little-endian order before BitConverter.ToUInt32,
                    ' undoing the reversal in writeConfig. Received bytes 00 00 03 E8 give 1000.
                    data(3) = inputData(71)
                    data(2) = inputData(72)
                    data(1) = inputData(73)
                    data(0) = inputData(74)
                    engineData.speedPulsesPerMileLong = BitConverter.ToUInt32(data, 0)
                    engineData.pressureEnable = inputData(75)
                    engineData.speedSensorType = inputData(76)
                    engineData.stage4Type = inputData(77)
                    engineData.dataAcqStartType = inputData(78)
                    engineData.dataAcqLogicType = inputData(79)
                    engineData.dataAcqStartValue = SignedIntConversion(inputData(80), inputData(81))
                End If
            Else
                status = comStatus.timeout
            End If
        Else
            status = comStatus.offline
        End If

        Return status
    End Function


    ''' <summary>
    ''' Sends command 0x1D, requires the 0x5A reply, then sends a 90-byte frame holding the three
    ''' user channels. Each channel takes 21 bytes from byte 2: an enable byte, eight name bytes,
    ''' then four rounds of one byte each from valueArrayA, valueArrayB, voltArrayA and voltArrayB.
    ''' The three channels end at byte 64, and bytes 65 to 87 are zeroed before the closing sync.
    ''' </summary>
    Public Function writeUser() As Boolean
        Dim i As Integer
        Dim j As Integer
        Dim index As Integer
        writeUser = False
        If ecuOnline Then
            outputData(0) = &H1D
            writeUser = sendReceiveEcuData(outputData, 1, inputData, 1)
            If writeUser And inputData(0) = &H5A Then
                inputData(0) = &H50  '"P"c
                inputData(1) = &H45  '"E"c
                index = 2
                For i = 0 To 2
                    With engineData.user(i)
                        inputData(index) = .enable
                        index = index + 1
                        ' Only indices 0 to 7 of nameArray are sent.
                        For j = 0 To 7
                            inputData(index) = .nameArray(j)  'for name
                            index = index + 1
                        Next
                        ' Interleaving example: for j = 0 the bytes go out as valueArrayA(0),
                        ' valueArrayB(0), voltArrayA(0), voltArrayB(0). j = 1 continues at the
                        ' next four positions, and readUser unpacks with the same stride.
                        For j = 0 To 3
                            inputData(index) = .valueArrayA(j)
                            inputData(index + 1) = .valueArrayB(j)
                            inputData(index + 2) = .voltArrayA(j)  'for voltage
                            inputData(index + 3) = .voltArrayB(j)
                            index = index + 4
                        Next
                    End With
                Next
                ' Zero-fills the gap between the last channel (index 65 after three channels) and
                ' the trailer.
                For i = index To 86
                    inputData(i) = 0
                Next

                inputData(87) = 0  '(two word checksum inserted by ecu)
                inputData(88) = &H45  '"E"c
                inputData(89) = &H50  '"P"c
                writeUser = sendEcuData(inputData, 90)
            Else
                writeUser = False
            End If
        End If
    End Function

    ''' <summary>
    ''' Reads the 90-byte user-channel frame with command 0x1C and unpacks it with the same 21-byte
    ''' stride writeUser uses. It then rebuilds each channel's name and four Single values from the
    ''' byte arrays. Status values follow the same pattern as readConfig.
    ''' </summary>
    Public Function readUser() As comStatus
        Dim i As Integer
        Dim j As Integer
        Dim index As Integer
        Dim status As comStatus = comStatus.ok
        Dim syncType As Boolean
        If ecuOnline Then
            outputData(0) = &H1C
            sendReceiveEcuData(outputData, 1, inputData, 90)
            If ecuOnline Then
                syncType = checkSync(90, inputData)
                If Not syncType Then
                    status = comStatus.wrongSync
                Else
                    index = 2
                    For i = 0 To 2
                        With engineData.user(i)
                            .enable = inputData(index)
                            index = index + 1
                            For j = 0 To 7
                                .nameArray(j) = inputData(index)
                                index = index + 1
                            Next
                            For j = 0 To 3
                                .valueArrayA(j) = inputData(index)
                                .valueArrayB(j) = inputData(index + 1)
                                .voltArrayA(j) = inputData(index + 2)  'for voltage
                                .voltArrayB(j) = inputData(index + 3)
                                index = index + 4
                            Next
                            ' The derived name and values are rebuilt right after the raw arrays,
                            ' so calRealTimeSensors sees values consistent with what was just
                            ' read.
                            .name = ByteArrayToString(.nameArray)
                            .valueA = ByteArrayToSingle(.valueArrayA)
                            .valueB = ByteArrayToSingle(.valueArrayB)
                            .voltA = ByteArrayToSingle(.voltArrayA)
                            .voltB = ByteArrayToSingle(.voltArrayB)
                        End With
                    Next
                End If
            Else
                status = comStatus.timeout
            End If
        Else
            status = comStatus.offline
        End If
        Return status
    End Function

    ''' <summary>
    ''' Asks the controller to store its data with command 0x0B and reports the byte count from its
    ''' reply. The wait cursor is shown during the exchange and restored on every path, including
    ''' offline.
    ''' </summary>
    Public Function saveData() As comStatus
        Dim status As comStatus = comStatus.ok
        Dim syncType As Boolean
        Dim bytesSaved As UInt16
        If ecuOnline Then
            frmMain.Cursor = Cursors.WaitCursor
            ' The read timeout, and the wait for the reply, are raised to 10 s while the controller
            ' saves; the read timeout is put back to 1 s afterwards. The reply is 6 bytes: sync,
            ' byte count high and low, sync.
            ftStatus = ftDevice.SetTimeouts(10000, 1000)
            outputData(0) = &HB
            sendReceiveEcuData(outputData, 1, inputData, 6, 10)
            ftStatus = ftDevice.SetTimeouts(1000, 1000)
            If ecuOnline Then
                syncType = checkSync(6, inputData)
                If Not syncType Then
                    status = comStatus.wrongSync
                Else
                    ' Bytes 2 and 3 carry the saved byte count, high byte first.
                    bytesSaved = unSignedIntConversion(inputData(2), inputData(3))
                    frmMain.myMsgBox("Data Saved: " & bytesSaved, myMsgBoxType.Ok)
                End If
            Else
                ' A timeout here shows its own message after the "Communication Lost!" already
                ' shown by sendReceiveEcuData.
                status = comStatus.timeout
                frmMain.myMsgBox("Data Save Timeout!", myMsgBoxType.Critical)
                ecuOnline = False
            End If
        Else
            status = comStatus.offline
        End If
        frmMain.Cursor = Cursors.Default
        Return status
    End Function

    ''' <summary>
    ''' Sends command 0x1F, requires the 0x5A reply, then a 6-byte frame: sync 50 45, command,
    ''' state, sync 45 50. Unlike the configuration writers, it does not test ecuOnline first.
    ''' </summary>
    Public Function writeDiagnosticMode(ByVal command As Byte, state As Byte) As Boolean
        writeDiagnosticMode = False
        outputData(0) = &H1F
        writeDiagnosticMode = sendReceiveEcuData(outputData, 1, inputData, 1)
        If writeDiagnosticMode And inputData(0) = &H5AS Then
            outputData(0) = &H50
            outputData(1) = &H45
            outputData(2) = command
            outputData(3) = state
            outputData(4) = &H45
            outputData(5) = &H50
            writeDiagnosticMode = sendEcuData(outputData, 6)
        Else
            writeDiagnosticMode = False
        End If
    End Function

    ''' <summary>
    ''' Command 0x28 returns a 20-byte frame, and the 16 bytes between the sync markers go into
    ''' dataAcqDirectory. The result is False unless both the exchange and the sync check succeed;
    ''' otherwise dataAcqDirectory is left untouched.
    ''' </summary>
    Public Function readDataAcqDirectory() As Boolean
        Dim i As Integer
        readDataAcqDirectory = False
        If ecuOnline Then
            outputData(0) = &H28
            readDataAcqDirectory = sendReceiveEcuData(outputData, 1, inputData, 20)
            If readDataAcqDirectory Then
                readDataAcqDirectory = checkSync(20, inputData)
                If readDataAcqDirectory Then
                    For i = 0 To 15
                        dataAcqDirectory(i) = inputData(i + 2)
                    Next
                End If
            End If
        End If
    End Function

    ''' <summary>
    ''' Command 0x2D returns a 260-byte frame whose 256 payload bytes are copied to dataAcqFileList.
    ''' They are then split into 64 records of four bytes each: start page and end page, both high
    ''' byte first.
    ''' </summary>
    Public Function readDataAcqFileList() As Boolean
        Dim i As Integer
        Dim j As Integer
        Dim k As Integer
        readDataAcqFileList = False
        If ecuOnline Then
            outputData(0) = &H2D
            readDataAcqFileList = sendReceiveEcuData(outputData, 1, inputData, 260)
            If readDataAcqFileList Then
                readDataAcqFileList = checkSync(260, inputData)
                If readDataAcqFileList Then
                    For i = 0 To 255
                        dataAcqFileList(i) = inputData(i + 2)
                    Next
                    k = 0
                    For j = 0 To 63
                        ' Example: the record 00 10 00 1F gives start page 16 and end page 31.
                        dataAcqStartPage(j) = CUShort(dataAcqFileList(k) * 256 + dataAcqFileList(k + 1))
                        dataAcqEndPage(j) = CUShort(dataAcqFileList(k + 2) * 256 + dataAcqFileList(k + 3))
                        k = k + 4
                    Next
                End If
            End If
        End If
    End Function

    ''' <summary>
    ''' True only when the command was sent and the one-byte reply is 0x5A.
    ''' </summary>
    Public Function eraseDataAcq() As Boolean
        outputData(0) = &H2C
        eraseDataAcq = sendReceiveEcuData(outputData, 1, inputData, 1)
        If eraseDataAcq And inputData(0) = &H5AS Then
        Else
            eraseDataAcq = False
        End If
    End Function

    ''' <summary>
    ''' Same acknowledgement rule as eraseDataAcq, using command 0x3D.
    ''' </summary>
    Public Function resetDefaultData() As Boolean
        outputData(0) = &H3D
        resetDefaultData = sendReceiveEcuData(outputData, 1, inputData, 1)
        If resetDefaultData And inputData(0) = &H5AS Then
        Else
            resetDefaultData = False
        End If
    End Function

    ''' <summary>
    ''' Reads one page in 36-byte pieces. After the 0x29 handshake, the page number goes out high
    ''' byte first and its reply lands in inputData. Seven one-byte requests then fetch pieces into
    ''' dataB to dataH. Pieces are copied into inputData at 32-byte steps from index 35. The last
    ''' two bytes of dataH go to 258 and 259, so checkSync(260) tests the assembled buffer before
    ''' 256 bytes are copied to dataAcqPage.
    ''' </summary>
    Public Function readDataAcqPageold(ByVal page As UInt16) As Boolean
        Dim i As Integer
        Dim j As Integer
        Dim k As Integer
        Dim dataA(36) As Byte
        Dim dataB(36) As Byte
        Dim dataC(36) As Byte
        Dim dataD(36) As Byte
        Dim dataE(36) As Byte
        Dim dataF(36) As Byte
        Dim dataG(36) As Byte
        Dim dataH(36) As Byte
        readDataAcqPageold = False
        If ecuOnline Then
            outputData(0) = &H29
            readDataAcqPageold = sendReceiveEcuData(outputData, 1, inputData, 1)
            If readDataAcqPageold And inputData(0) = &H5AS Then
                ' The page number is split high byte first; page 300 goes out as 0x01 then 0x2C.
                outputData(0) = HighByteUI(page)
                outputData(1) = LowByteUI(page)
                readDataAcqPageold = sendReceiveEcuData(outputData, 2, inputData, 36)
                readDataAcqPageold = sendReceiveEcuData(outputData, 1, dataB, 36)
                readDataAcqPageold = sendReceiveEcuData(outputData, 1, dataC, 36)
                readDataAcqPageold = sendReceiveEcuData(outputData, 1, dataD, 36)
                readDataAcqPageold = sendReceiveEcuData(outputData, 1, dataE, 36)
                readDataAcqPageold = sendReceiveEcuData(outputData, 1, dataF, 36)
                readDataAcqPageold = sendReceiveEcuData(outputData, 1, dataG, 36)
                readDataAcqPageold = sendReceiveEcuData(outputData, 1, dataH, 36)
                k = 35
                For i = 2 To 34
                    inputData(k) = dataB(i)
                    inputData(k + 32) = dataB(i)
                    inputData(k + 64) = dataC(i)
                    inputData(k + 96) = dataD(i)
                    inputData(k + 128) = dataE(i)
                    inputData(k + 160) = dataF(i)
                    inputData(k + 192) = dataG(i)
                    inputData(k + 224) = dataH(i)
                    k = k + 1
                Next
                inputData(258) = dataH(34)
                inputData(259) = dataH(35)
            End If
            If readDataAcqPageold Then
                readDataAcqPageold = checkSync(260, inputData)
                If readDataAcqPageold Then
                    For j = 0 To 255
                        dataAcqPage(j) = inputData(j + 2)
                    Next
                Else
                    Debug.Print("readDataAcqPage: error sync")
                End If
            End If
        End If
    End Function

    ''' <summary>
    ''' After the 0x29 handshake, sends the page number high byte first (page 300 goes out as 0x01,
    ''' 0x2C) and receives a 260-byte frame in one exchange. The 256 bytes between the markers are
    ''' copied to dataAcqPage, which is left unchanged on any failure.
    ''' </summary>
    Public Function readDataAcqPage(ByVal page As UInt16) As Boolean
        Dim j As Integer
        readDataAcqPage = False
        If ecuOnline Then
            outputData(0) = &H29
            readDataAcqPage = sendReceiveEcuData(outputData, 1, inputData, 1)
            If readDataAcqPage And inputData(0) = &H5AS Then
                outputData(0) = HighByteUI(page)
                outputData(1) = LowByteUI(page)
                readDataAcqPage = sendReceiveEcuData(outputData, 2, inputData, 260)
            End If
            If readDataAcqPage Then
                readDataAcqPage = checkSync(260, inputData)
                If readDataAcqPage Then
                    For j = 0 To 255
                        dataAcqPage(j) = inputData(j + 2)
                    Next
                Else
                    Debug.Print("readDataAcqPage: error sync")
                End If
            End If
        End If
    End Function

    ''' <summary>
    ''' Command 0x2B returns a 260-byte frame. A failed exchange shows a message box, and the result
    ''' is the sync check. The frame is left in inputData.
    ''' </summary>
    Public Function readDataAcqHeader() As Boolean
        Dim j As Integer
        readDataAcqHeader = False
        If ecuOnline Then
            outputData(0) = &H2B
            readDataAcqHeader = sendReceiveEcuData(outputData, 1, inputData, 260)
            If Not readDataAcqHeader Then MsgBox("readDataAcqHeader Error")
            If readDataAcqHeader Then
                readDataAcqHeader = checkSync(260, inputData)
                If readDataAcqHeader Then
                    For j = 0 To 255
                    Next
                End If
            End If
        End If
    End Function



    ''' <summary>
    ''' Reads the 75-byte frame for engineData.waterMethControl with command 0x36, in the layout
    ''' writeWaterMeth sends. Bytes 11 to 15 and 61 onward are not read. Status values follow the
    ''' same pattern as readStage.
    ''' </summary>
    Public Function readWaterMeth() As comStatus
        Dim i As Integer
        Dim inputIndex As Integer
        Dim status As comStatus = comStatus.ok
        Dim sendStatus As Boolean
        If ecuOnline Then
            outputData(0) = &H36S
            sendStatus = sendReceiveEcuData(outputData, 1, inputData, 75)
            If ecuOnline Then
                sendStatus = checkSync(75, inputData)
                If Not sendStatus Then
                    status = comStatus.wrongSync
                    Debug.Print("wrong Sync")
                Else
                    With engineData.waterMethControl
                        .enable = inputData(2)
                        .percentStart = SignedIntConversion(inputData(3), inputData(4))
                        .percentEnd = SignedIntConversion(inputData(5), inputData(6))
                        .rampStart = SignedIntConversion(inputData(7), inputData(8))
                        .rampEnd = SignedIntConversion(inputData(9), inputData(10))
                        inputIndex = 16
                        For i = 0 To UBound(.percentArray)
                            .percentArray(i) = SignedIntConversion(inputData(inputIndex), inputData(inputIndex + 1))
                            inputIndex = inputIndex + 2
                        Next
                        For i = 0 To UBound(.rampArray)
                            .rampArray(i) = SignedIntConversion(inputData(inputIndex), inputData(inputIndex + 1))
                            inputIndex = inputIndex + 2
                        Next
                    End With
                End If
            Else
                status = comStatus.timeout
                Debug.Print("TimeOut")
            End If
        Else
            status = comStatus.offline
        End If
        Return status
    End Function

    ''' <summary>
    ''' Same as readWaterMeth but with command 0x38. It also reads channel and channelEnable at 11
    ''' and 12 and the heater fields at 61 to 64, matching writeWheelie.
    ''' </summary>
    Public Function readWheelie() As comStatus
        Dim i As Integer
        Dim inputIndex As Integer
        Dim status As comStatus = comStatus.ok
        Dim sendStatus As Boolean
        If ecuOnline Then
            outputData(0) = &H38S
            sendStatus = sendReceiveEcuData(outputData, 1, inputData, 75)
            If ecuOnline Then
                sendStatus = checkSync(75, inputData)
                If Not sendStatus Then
                    status = comStatus.wrongSync
                    Debug.Print("wrong Sync")
                Else
                    With engineData.wheelieControl
                        .enable = inputData(2)
                        .percentStart = SignedIntConversion(inputData(3), inputData(4))
                        .percentEnd = SignedIntConversion(inputData(5), inputData(6))
                        .rampStart = SignedIntConversion(inputData(7), inputData(8))
                        .rampEnd = SignedIntConversion(inputData(9), inputData(10))
                        .channel = inputData(11)
                        .channelEnable = inputData(12)
                        inputIndex = 16
                        For i = 0 To UBound(.percentArray)
                            .percentArray(i) = SignedIntConversion(inputData(inputIndex), inputData(inputIndex + 1))
                            inputIndex = inputIndex + 2
                        Next
                        For i = 0 To UBound(.rampArray)
                            .rampArray(i) = SignedIntConversion(inputData(inputIndex), inputData(inputIndex + 1))
                            inputIndex = inputIndex + 2
                        Next
                        inputIndex = 61
                        ' The heater settings are stored on engineData directly rather than on
                        ' wheelieControl, even though they travel in this frame.
                        engineData.heaterEnable = inputData(inputIndex)
                        engineData.heaterEnableChannel = inputData(inputIndex + 1)
                        engineData.heaterPressureSetpoint = SignedIntConversion(inputData(inputIndex + 2), inputData(inputIndex + 3))
                    End With
                End If
            Else
                status = comStatus.timeout
                Debug.Print("TimeOut")
            End If
        Else
            status = comStatus.offline
        End If
        Return status
    End Function


    ''' <summary>
    ''' Sends command 0x3A, requires 0x5A, then a 6-byte frame with command and value between the
    ''' sync pairs. Both parameters are Object and go through CByte, which rounds fractional values
    ''' and throws OverflowException outside 0 to 255. It does not test ecuOnline first.
    ''' </summary>
    Public Function manageTune(ByVal command As Object, ByVal value As Object) As Boolean
        manageTune = False
        Debug.Print("manageTune " & command & " " & value)
        outputData(0) = &H3A
        manageTune = sendReceiveEcuData(outputData, 1, inputData, 1)
        If manageTune And inputData(0) = &H5AS Then
            outputData(0) = &H50
            outputData(1) = &H45
            outputData(2) = CByte(command)
            outputData(3) = CByte(value)
            outputData(4) = &H45
            outputData(5) = &H50
            manageTune = sendEcuData(outputData, 6)
        Else
            manageTune = False
        End If
    End Function

    ''' <summary>
    ''' Sends command 0x3C and requires 0x5A. It then sends an 8-byte framed request with a two-byte
    ''' address and a two-byte length, high byte first, and receives exactly length raw bytes into
    ''' inputData with no sync check. CUShort throws OverflowException for values outside 0 to
    ''' 65535. Example: address 256 and length 64 send 50 45 01 00 00 40 45 50.
    ''' </summary>
    Public Function readFramArray(ByVal address As Integer, ByVal length As Integer) As Boolean
        readFramArray = False
        outputData(0) = &H3C
        readFramArray = sendReceiveEcuData(outputData, 1, inputData, 1)

        If readFramArray And inputData(0) = &H5A Then
            outputData(0) = &H50
            outputData(1) = &H45
            outputData(2) = HighByteUI(CUShort(address))
            outputData(3) = LowByteUI(CUShort(address))
            outputData(4) = HighByteUI(CUShort(length))
            outputData(5) = LowByteUI(CUShort(length))
            outputData(6) = &H45
            outputData(7) = &H50

            ' The reply length equals the requested length, so the data starts at inputData(0)
            ' rather than after sync bytes.
            readFramArray = sendReceiveEcuData(outputData, 8, inputData, CUInt(length))

        Else
            readFramArray = False
        End If
    End Function

    ''' <summary>
    ''' Command 0x3B returns a 260-byte test frame whose payload should count 0 to 255 across bytes
    ''' 2 to 257. Returns the number of differing bytes, 99 when the sync check fails, and 0 when
    ''' offline or when the exchange failed. A result of 0 alone therefore does not prove a good
    ''' read.
    ''' </summary>
    Function readTest(page As UInt16) As Integer
        Dim sendStatus As Boolean = False
        Dim err As Integer = 0
        Dim count As Integer

        If ecuOnline Then
            outputData(0) = &H3B
            ' Clearing the first 260 bytes ensures a stale earlier frame cannot pass the sync
            ' check or the pattern test.
            For i = 0 To 259
                inputData(i) = 0
            Next
            sendStatus = sendReceiveEcuData(outputData, 1, inputData, 260)
            If sendStatus Then
                sendStatus = checkSync(260, inputData)
                If sendStatus Then

                    count = 0
                    For i = 2 To 257
                        ' Example: if byte 10 holds 7 instead of 8, one error is printed and
                        ' counted.
                        If inputData(i) <> count Then
                            Debug.Print("err " & i & " " & count)
                            err = err + 1
                        End If
                        count = count + 1
                    Next
                Else
                    Debug.Print("readDataAcqPage: error sync")
                    err = 99
                End If
            End If

        End If
        Return err
    End Function

End Module
