''' <summary>
''' Stand-in for FTDI's managed USB driver (FTD2XX_NET.dll, class FTDI), which needs FTDI's native
''' driver and a real device. Only the members that frmCom, frmLoad and frmMain call are here. The
''' one device it lists is the stand-in controller "Maximizer 5" (Maximizer5.vb): Write hands it the
''' bytes, GetRxBytesAvailable and Read give back its answer.
''' </summary>
Public Class FTDI

    Public Enum FT_STATUS
        FT_OK = 0
        FT_DEVICE_NOT_FOUND = 2
        FT_DEVICE_NOT_OPENED = 3
    End Enum

    Public Enum FT_PURGE
        FT_PURGE_RX = 1
        FT_PURGE_TX = 2
    End Enum

    Public Enum FT_DATA_BITS As Byte
        FT_BITS_8 = 8
    End Enum

    Public Enum FT_STOP_BITS As Byte
        FT_STOP_BITS_1 = 0
    End Enum

    Public Enum FT_PARITY As Byte
        FT_PARITY_NONE = 0
    End Enum

    Public Class FT_DEVICE_INFO_NODE
        Public Description As String
        Public LocId As UInt32
    End Class

    Private openFlag As Boolean

    Public ReadOnly Property IsOpen As Boolean
        Get
            Return openFlag
        End Get
    End Property

    Private Function openStatus() As FT_STATUS
        If openFlag Then
            Return FT_STATUS.FT_OK
        End If
        Return FT_STATUS.FT_DEVICE_NOT_OPENED
    End Function

    Public Function GetNumberOfDevices(ByRef devcount As UInt32) As FT_STATUS
        devcount = 1
        Return FT_STATUS.FT_OK
    End Function

    Public Function GetDeviceList(ByVal devicelist() As FT_DEVICE_INFO_NODE) As FT_STATUS
        If devicelist.Length < 1 Then
            Return FT_STATUS.FT_DEVICE_NOT_FOUND
        End If
        devicelist(0) = New FT_DEVICE_INFO_NODE
        devicelist(0).Description = Maximizer5.description
        devicelist(0).LocId = Maximizer5.locId
        Return FT_STATUS.FT_OK
    End Function

    Public Function OpenByLocation(ByVal location As UInt32) As FT_STATUS
        If location <> Maximizer5.locId Then
            Return FT_STATUS.FT_DEVICE_NOT_FOUND
        End If
        Maximizer5.clearAnswer()
        openFlag = True
        Return FT_STATUS.FT_OK
    End Function

    Public Function Close() As FT_STATUS
        Dim status As FT_STATUS = openStatus()
        openFlag = False
        Return status
    End Function

    ' Line settings: the stand-in has no line, so these only need an open device.
    Public Function SetLatency(ByVal latency As Byte) As FT_STATUS
        Return openStatus()
    End Function

    Public Function SetTimeouts(ByVal readTimeout As UInt32, ByVal writeTimeout As UInt32) As FT_STATUS
        Return openStatus()
    End Function

    Public Function SetFlowControl(ByVal flowControl As UInt16, ByVal xon As Byte, ByVal xoff As Byte) As FT_STATUS
        Return openStatus()
    End Function

    Public Function SetBaudRate(ByVal baudRate As UInt32) As FT_STATUS
        Return openStatus()
    End Function

    Public Function SetDataCharacteristics(ByVal dataBits As FT_DATA_BITS, ByVal stopBits As FT_STOP_BITS, ByVal parity As FT_PARITY) As FT_STATUS
        Return openStatus()
    End Function

    Public Function Write(ByVal dataBuffer() As Byte, ByVal numBytesToWrite As UInt32, ByRef numBytesWritten As UInt32) As FT_STATUS
        numBytesWritten = 0
        If Not openFlag Then
            Return FT_STATUS.FT_DEVICE_NOT_OPENED
        End If
        Dim data(CInt(numBytesToWrite) - 1) As Byte
        Array.Copy(dataBuffer, data, data.Length)
        numBytesWritten = numBytesToWrite
        Maximizer5.receive(data)
        Return FT_STATUS.FT_OK
    End Function

    Public Function GetRxBytesAvailable(ByRef rxQueue As UInt32) As FT_STATUS
        rxQueue = 0
        If openFlag Then
            rxQueue = CUInt(Maximizer5.answer.Count)
        End If
        Return openStatus()
    End Function

    ''' <summary>
    ''' Gives back at most numBytesToRead bytes of the controller's answer. The controller answers
    ''' at once, so there is nothing to wait for: fewer bytes than asked means no more are coming.
    ''' </summary>
    Public Function Read(ByVal dataBuffer() As Byte, ByVal numBytesToRead As UInt32, ByRef numBytesRead As UInt32) As FT_STATUS
        numBytesRead = 0
        If Not openFlag Then
            Return FT_STATUS.FT_DEVICE_NOT_OPENED
        End If
        Do While numBytesRead < numBytesToRead And Maximizer5.answer.Count > 0
            dataBuffer(CInt(numBytesRead)) = Maximizer5.answer.Dequeue()
            numBytesRead = numBytesRead + 1UI
        Loop
        Return FT_STATUS.FT_OK
    End Function

    Public Function Purge(ByVal purgemask As FT_PURGE) As FT_STATUS
        If openFlag And (purgemask And FT_PURGE.FT_PURGE_RX) <> 0 Then
            Maximizer5.clearAnswer()
        End If
        Return openStatus()
    End Function

    ''' <summary>
    ''' The device drops off the bus and comes back: the handle is closed and the controller starts
    ''' again (in boot mode if its boot sector was erased).
    ''' </summary>
    Public Function CyclePort() As FT_STATUS
        Dim status As FT_STATUS = openStatus()
        If openFlag Then
            openFlag = False
            Maximizer5.restart()
        End If
        Return status
    End Function

    Public Function ResetDevice() As FT_STATUS
        If openFlag Then
            Maximizer5.clearAnswer()
        End If
        Return openStatus()
    End Function

End Class
