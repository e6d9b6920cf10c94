''' <summary>
''' Stand-in for the Windows device management wrapper (setupapi device search, user32 device
''' notifications) that usb.vb uses to find a HID device. The only device present is the stand-in
''' display (see StandInDisplay.vb), and only while SOLVIDEX_DISPLAY_DIR names a folder.
''' </summary>
Public Class DeviceManagement

    ''' <summary>Fills devicePathName from index 0 with the paths of the devices of the class myGuid.</summary>
    Public Function FindDeviceFromGuid(ByVal myGuid As System.Guid, ByRef devicePathName() As String) As Boolean
        Dim hidGuid As System.Guid
        Hid.HidD_GetHidGuid(hidGuid)
        If myGuid <> hidGuid OrElse StandInDisplay.devicePath() Is Nothing Then Return False
        devicePathName(0) = StandInDisplay.devicePath()
        Return True
    End Function

    ''' <summary>
    ''' The stand-in display is never plugged in or out while a handle is open, so no notification is
    ''' ever sent; the registration is the window that would get them.
    ''' </summary>
    Public Function RegisterForDeviceNotifications(ByVal devicePathName As String, ByVal formHandle As IntPtr, ByVal classGuid As System.Guid, ByRef deviceNotificationHandle As IntPtr) As Boolean
        If devicePathName <> StandInDisplay.devicePath() OrElse formHandle = IntPtr.Zero Then Return False
        deviceNotificationHandle = formHandle
        Return True
    End Function

    ''' <summary>Ends a registration; the stand-in sends no notifications, so there is nothing to stop.</summary>
    Public Sub StopReceivingDeviceNotifications(ByVal deviceNotificationHandle As IntPtr)
    End Sub
End Class
