Imports System.IO
Imports Microsoft.Win32.SafeHandles
Module usb

    Private Const MODULE_NAME As String = "USB"

    Dim deviceNotificationHandle As IntPtr
    Dim fileStreamdevicedata As FileStream
    Dim hidUsage As String
    Dim hidHandle As SafeFileHandle

    '	Use a constructor to create instances of other classes.

    Dim MyDeviceManagement As New DeviceManagement
    Dim MyHid As New Hid

    Dim myDevicePathName As String
    Dim myDeviceDetected As Boolean

    ''' <summary>
    ''' Must be set before FindTheHid, because its window handle receives the device arrival and
    ''' removal notifications.
    ''' </summary>
    Friend FrmMy As frmDisplayLoader
    Sub usbSetup()
    End Sub

    ''' <summary>
    ''' Runs when tmrReadTimeout elapses before a read completes. It closes the stream and handle,
    ''' so the next ReadAndWriteToDevice searches for the device again.
    ''' </summary>
    Public Sub OnReadTimeout(ByVal source As Object, ByVal e As System.Timers.ElapsedEventArgs)
        frmDisplayLoader.display("", True)
        frmDisplayLoader.display("Error: TimeOut (2)", True)
        CloseCommunications()
        frmDisplayLoader.tmrReadTimeout.Stop()
    End Sub



    Function FindTheHid() As Boolean

        '	Purpose       : Uses a series of API calls to locate a HID-class device 
        '                 : by its Vendor ID and Product ID.
        '   Accepts       : Nothing
        '	Returns		  : True if device is detected, False if not detected.


        Dim deviceFound As Boolean
        Dim devicePathName(127) As String
        Dim hidGuid As System.Guid
        Dim inputReportBuffer() As Byte = Nothing
        Dim myProductID As Integer
        Dim myVendorID As Integer
        Dim outputReportBuffer() As Byte = Nothing
        Dim memberIndex As Integer
        Dim success As Boolean

        myDeviceDetected = False

        '	The hard-coded VID and PID values come from the INF files for installing the device drivers.

        myVendorID = &H4D8
        myProductID = &H3C

        '	Get the GUID of the HID class and look for devices of that class.

        Hid.HidD_GetHidGuid(hidGuid)

        ' devicePathName holds up to 128 paths, and the search below tries every slot up to that
        ' length.
        deviceFound = MyDeviceManagement.FindDeviceFromGuid(hidGuid, devicePathName)

        If deviceFound Then

            memberIndex = 0

            ' Each candidate is first opened with zero access, which is enough to query attributes
            ' even when another process holds the device. Non-matching handles are closed; the
            ' first VID/PID match wins.
            Do
                '	Attempt to open the device.
                hidHandle = FileIO.CreateFile(devicePathName(memberIndex), 0, FileIO.FILE_SHARE_READ Or FileIO.FILE_SHARE_WRITE, IntPtr.Zero, FileIO.OPEN_EXISTING, 0, 0)

                If (Not hidHandle.IsInvalid) Then

                    ' Set the Size property of DeviceAttributes to the number of bytes in the structure.
                    MyHid.DeviceAttributes.Size = System.Runtime.InteropServices.Marshal.SizeOf(MyHid.DeviceAttributes)

                    '	Retrieve a HIDD_ATTRIBUTES structure containing the device's attributes
                    '	to determine if the HID is the one we are looking for.

                    If (Hid.HidD_GetAttributes(hidHandle, MyHid.DeviceAttributes)) Then

                        If (MyHid.DeviceAttributes.VendorID = myVendorID) And _
                            (MyHid.DeviceAttributes.ProductID = myProductID) Then
                            '	The HID matches both the Vendor ID and the Product ID.
                            myDeviceDetected = True
                            myDevicePathName = devicePathName(memberIndex)

                        Else
                            myDeviceDetected = False
                            hidHandle.Close()

                        End If
                    Else
                        '	There was a problem in retrieving the information.

                        myDeviceDetected = False
                        hidHandle.Close()

                    End If

                End If

                '	If the current member wasn't our target device, increment the array index and 
                '	get the next member from devicePathName and try again.
                memberIndex = memberIndex + 1
            Loop Until (myDeviceDetected Or (memberIndex = devicePathName.Length))

        End If

        If myDeviceDetected Then

            '	Register to be notified if the device is connected or removed.

            success = MyDeviceManagement.RegisterForDeviceNotifications(myDevicePathName, _
                FrmMy.Handle, hidGuid, deviceNotificationHandle)

            MyHid.Capabilities = MyHid.GetDeviceCapabilities(hidHandle)
            If success Then

                hidUsage = MyHid.GetHidUsage(MyHid.Capabilities)

                '	Get the Input Report buffer size.

                GetInputReportBufferSize()

                hidHandle.Close()

                '	Open a handle to the device for reading and writing.
                hidHandle = FileIO.CreateFile(myDevicePathName, FileIO.GENERIC_READ Or FileIO.GENERIC_WRITE, FileIO.FILE_SHARE_READ Or FileIO.FILE_SHARE_WRITE, IntPtr.Zero, FileIO.OPEN_EXISTING, 0, 0)

                ' If this open fails, no FileStream is created and the device is not marked
                ' detected, so the next exchange searches for it again.
                If (hidHandle.IsInvalid) Then
                    '	The device is in use by another application.
                    myDeviceDetected = False
                Else
                    '	The device was detected.

                    '	See if the device returns Input reports.

                    If MyHid.Capabilities.InputReportByteLength > 0 Then
                        ReDim inputReportBuffer(MyHid.Capabilities.InputReportByteLength - 1)

                        ' The stream buffer is exactly one input report, and it is opened
                        ' synchronously (isAsync False).
                        fileStreamdevicedata = New FileStream(hidHandle, FileAccess.ReadWrite, inputReportBuffer.Length, False)
                    End If


                    '	See if the device can receive Output reports.

                    If (MyHid.Capabilities.OutputReportByteLength > 0) Then
                        ReDim outputReportBuffer(MyHid.Capabilities.OutputReportByteLength - 1)
                    End If

                    ' Flush any waiting reports in the input buffer.

                    MyHid.FlushQueue(hidHandle)

                End If
            Else
                ' Without the notifications the zero-access handle is closed and the device is
                ' not marked detected.
                hidHandle.Close()
                myDeviceDetected = False
            End If
        Else
            'The hardware or driver may not be installed.
        End If


        Return (myDeviceDetected)

    End Function


    Private Sub GetInputReportBufferSize()

        '	Purpose       : Retrieves the length of Input Reports
        '                 : supported by the device.
        '   Accepts       : nothing
        '	Returns		  : nothing

        Dim numberOfInputBuffers As Integer

        MyHid.GetNumberOfInputBuffers(hidHandle, numberOfInputBuffers)

    End Sub

    Private Sub SetInputReportBufferSize()

        '	Purpose       : Sets the length of Input Reports for the device.
        '   Accepts       : nothing
        '	Returns		  : nothing


        Dim numberOfInputBuffers As Integer

        Try

            '	Set the Number of Input Buffers property before reading Input Reports to an
            '	integer value from 2 to 512 that's appropriate for your application.
            numberOfInputBuffers = 256
            ' 256 lies inside the 2 to 512 range the HID driver accepts. Errors are shown and then
            ' rethrown to the caller.
            MyHid.SetNumberOfInputBuffers(hidHandle, numberOfInputBuffers)

            GetInputReportBufferSize()

        Catch ex As Exception

            MsgBox(ex.Message)

            Throw

        End Try

    End Sub


    Private Sub ReadAndWriteToDevice()

        '	Purpose       : Transfers HID Input and Output Reports with the device.
        '   Accepts       : nothing
        '	Returns		  : nothing


        '	******************************************************************************************
        '	If necessary, call FindTheHID to check whether the device is currently attached.
        '	******************************************************************************************

        If Not (myDeviceDetected) Then

            ' The device is searched for only when it is not already marked detected.
            ' CloseCommunications clears that mark.
            myDeviceDetected = FindTheHid()

        End If

        If (myDeviceDetected) Then

            '	******************************************************************************************
            '	Exchange Input and Output Reports with the device.
            '	******************************************************************************************

            ExchangeInputAndOutputReports()

        End If

    End Sub

    Function ExchangeInputAndOutputReports(Optional ByVal doNotWaitForResponse As Boolean = False) As Boolean

        '	Purpose       : Transfers HID Input and Output Reports with the device.
        '   Accepts       : nothing
        '	Returns		  : True on success, False on failure.


        '     note, outputBuffer and inputBuffer are Seperate from outputReportBuffer and InputReportBuffer

        Dim inputReportBuffer() As Byte = Nothing
        Dim outputReportBuffer() As Byte = Nothing
        Dim status As Boolean = False

        If hidHandle.IsInvalid = False Then  'make sure we have a valid, open file handle
            ' -----------------------------------------------------
            ' The following code writes an output report to a device
            ' -----------------------------------------------------

            If MyHid.Capabilities.OutputReportByteLength > 0 Then

                '	Set the first byte of the buffer to 0, followed by data to send to the HID.
                '	The number of bytes written is the OutputReportByteLength
                '	of the HIDP_CAPS structure.

                ReDim outputReportBuffer(MyHid.Capabilities.OutputReportByteLength - 1)
                ' The report ID is always 0.
                outputReportBuffer(0) = 0

                '********  Transfer data to outputReportBuffer ********
                Dim i As Integer
                ' Byte 0 carries the report ID, so the payload is shifted up by one. The loop
                ' copies outputBufferLength + 1 bytes, which makes outputBufferLength the last
                ' index rather than a count, and it must not exceed OutputReportByteLength - 2.
                ' For a 65-byte report the highest allowed value is 63.
                For i = 0 To outputBufferLength
                    outputReportBuffer(i + 1) = outputBuffer(i)
                Next

                '**************************************************************************************************************
                '*********************  Pad outputReportBuffer with 0s to avoid stall / respin on the USB bus    *****************
                '**************************************************************************************************************
                For i = outputBufferLength + 2 To UBound(outputReportBuffer) 'assure clean status after interrupt service
                    ' Padding starts at outputBufferLength + 2, the first index after the copied
                    ' payload, so leftover bytes from earlier data never reach the device.
                    outputReportBuffer(i) = 0
                Next

                If (fileStreamdevicedata.CanWrite = True) Then
                    fileStreamdevicedata.Write(outputReportBuffer, 0, _
                        outputReportBuffer.Length)
                    status = True
                Else
                    ' A stream that cannot be written closes the connection, and status stays
                    ' False.
                    CloseCommunications()
                End If

                If status = True Then

                Else
                    CloseCommunications()
                End If
            Else

            End If

            ' ----------------------------------------------------
            ' The following code reads an Input report from a device
            ' ----------------------------------------------------

            If Not doNotWaitForResponse Then
                '	Obtains an Input Report from the device.
                '	The size of the report buffer is InputReportByteLength,
                '	an integer obtained from the HIDP_CAPS structure.

                status = False '********************************  set to true below for full success  ************************
                ' Status is reset here, so when a response is awaited the return value reflects
                ' the read alone. With doNotWaitForResponse it reflects only the write.
                If MyHid.Capabilities.InputReportByteLength > 0 Then
                    ReDim inputReportBuffer(MyHid.Capabilities.InputReportByteLength - 1)

                    '	**************************************************************************************************
                    '	Read an Input report from the device using Async call to GetInputReportData
                    '	**************************************************************************************************

                    frmDisplayLoader.tmrReadTimeout.Start()

                    If fileStreamdevicedata.CanRead = True Then
                        waitForDataFlag = True

                        ' The callback runs on another thread and gets the same buffer back
                        ' through AsyncState. Only waitForDataFlag signals completion to this
                        ' thread.
                        fileStreamdevicedata.BeginRead(inputReportBuffer, 0, inputReportBuffer.Length, New AsyncCallback(AddressOf GetInputReportData), inputReportBuffer)
                        frmDisplayLoader.Timer1.Enabled = True
                        ' DoEvents keeps the UI and timers running while waiting. The loop ends
                        ' when GetInputReportData clears waitForDataFlag or when Timer1.Enabled
                        ' turns False.
                        While (waitForDataFlag = True And frmDisplayLoader.Timer1.Enabled = True)
                            System.Windows.Forms.Application.DoEvents() 'wait for data
                        End While
                        frmDisplayLoader.Timer1.Enabled = False
                        'transfer inputReportBuffer to inputBuffer
                        Dim z As Integer
                        ' The whole report, including the report ID at index 0, is copied into
                        ' inputBuffer. This copy runs however the wait loop ended.
                        For z = 0 To inputReportBuffer.Length - 1
                            inputBuffer(z) = inputReportBuffer(z)
                        Next
                        ' inputBufferLength is a last index. A 65-byte report gives 64.
                        inputBufferLength = inputReportBuffer.Length - 1
                        status = Not waitForDataFlag
                    Else
                        CloseCommunications()
                    End If

                Else

                    ' Handle the situation if the device doesn't provide Input reports

                End If

            End If


        Else

            '	***********************************************************************************
            '	The HID is not attached. Handle this situation.
            '	***********************************************************************************

        End If

        Return status

    End Function

    Public Sub CloseCommunications()
        '	**************************************
        ' FindTheHid registers again when it finds the device, so this registration ends here.
        MyDeviceManagement.StopReceivingDeviceNotifications(deviceNotificationHandle)
        If Not (fileStreamdevicedata Is Nothing) Then
            fileStreamdevicedata.Close()
        End If

        If Not (hidHandle Is Nothing) AndAlso Not (hidHandle.IsInvalid) Then
            hidHandle.Close()
        End If
        ' Clearing this forces a fresh FindTheHid on the next exchange through
        ' ReadAndWriteToDevice.
        myDeviceDetected = False
        '	**************************************

    End Sub

    Sub GetInputReportData(ByVal ar As IAsyncResult)

        '	Purpose       : Reads data previously requested with BeginRead
        '                 : and processes the returned Input report.
        '   Accepts       : An IASyncResult that returns the number of bytes read.
        '	Returns		  : nothing
        '	**************************************

        Try

            Dim inputReportBuffer() As Byte = Nothing

            '	Retrieve the information returned by fileStreamdevicedata.BeginRead.

            inputReportBuffer = ar.AsyncState

            '	Complete the read.

            fileStreamdevicedata.EndRead(ar) 'without a preceding BeginRead, this will throw an exeption

            ' Stopping the timer here keeps OnReadTimeout from closing a connection whose read has
            ' already finished. This runs on the read's own thread, so the form is reached through FrmMy.
            FrmMy.tmrReadTimeout.Stop()

            If ar.IsCompleted Then
                ' Only a completed read releases the wait loop. If EndRead throws, the flag stays
                ' True and only Timer1 can end the wait.
                waitForDataFlag = False

                Dim i As Integer
                For i = 1 To UBound(inputReportBuffer)
                Next


            Else
            End If

        Catch ex As Exception

            ' Exceptions are shown and not rethrown, because nothing on this thread could catch
            ' them.
            Hid.DisplayException(MODULE_NAME, ex)

        End Try

    End Sub

End Module
