' Imitates the hid.dll calls made by usb.vb, answering every open handle as the display from
' StandInDisplay.vb with fixed IDs and capabilities and one shared input-buffer count.
Imports Microsoft.Win32.SafeHandles

''' <summary>
''' Stand-in for the Windows HID API wrapper (hid.dll) that usb.vb uses. The only HID device present
''' is the stand-in display (see StandInDisplay.vb), so every open handle is the display's.
''' </summary>
Public Class Hid

    Public Structure HIDD_ATTRIBUTES
        Public Size As Integer
        Public VendorID As Short
        Public ProductID As Short
    End Structure

    Public Structure HIDP_CAPS
        Public Usage As Short
        Public UsagePage As Short
        Public InputReportByteLength As Short
        Public OutputReportByteLength As Short
    End Structure

    Public Capabilities As HIDP_CAPS
    Public DeviceAttributes As HIDD_ATTRIBUTES

    ''' <summary>The GUID of the HID device interface class.</summary>
    Public Shared Sub HidD_GetHidGuid(ByRef HidGuid As System.Guid)
        HidGuid = New System.Guid("4d1e55b2-f16f-11cf-88cb-001111000030")
    End Sub

    Public Shared Function HidD_GetAttributes(ByVal HidDeviceObject As SafeFileHandle, ByRef Attributes As HIDD_ATTRIBUTES) As Boolean
        If HidDeviceObject.IsInvalid OrElse HidDeviceObject.IsClosed Then Return False
        ' Any open handle gets the display's fixed IDs, unlike HidD_GetAttributes, which asks the
        ' device behind the handle.
        Attributes.VendorID = StandInDisplay.vendorID
        Attributes.ProductID = StandInDisplay.productID
        Return True
    End Function

    Public Function GetDeviceCapabilities(ByVal hidHandle As SafeFileHandle) As HIDP_CAPS
        Dim caps As HIDP_CAPS
        If Not (hidHandle.IsInvalid OrElse hidHandle.IsClosed) Then
            ' A vendor-defined usage page.
            caps.UsagePage = &HFF00S
            caps.Usage = 1
            caps.InputReportByteLength = StandInDisplay.reportLength
            caps.OutputReportByteLength = StandInDisplay.reportLength
        End If
        Return caps
    End Function

    Public Function GetHidUsage(ByVal MyCapabilities As HIDP_CAPS) As String
        Return "Usage page " & Hex(MyCapabilities.UsagePage) & ", usage " & Hex(MyCapabilities.Usage)
    End Function

    Public Function GetNumberOfInputBuffers(ByVal hidDeviceObject As SafeFileHandle, ByRef numberOfInputBuffers As Integer) As Boolean
        If hidDeviceObject.IsInvalid OrElse hidDeviceObject.IsClosed Then Return False
        numberOfInputBuffers = StandInDisplay.numberOfInputBuffers
        Return True
    End Function

    ''' <summary>The driver accepts 2 to 512 buffers.</summary>
    Public Function SetNumberOfInputBuffers(ByVal hidDeviceObject As SafeFileHandle, ByVal numberBuffers As Integer) As Boolean
        If hidDeviceObject.IsInvalid OrElse hidDeviceObject.IsClosed OrElse numberBuffers < 2 OrElse numberBuffers > 512 Then Return False
        StandInDisplay.numberOfInputBuffers = numberBuffers
        Return True
    End Function

    Public Function FlushQueue(ByVal hidHandle As SafeFileHandle) As Boolean
        If hidHandle.IsInvalid OrElse hidHandle.IsClosed Then Return False
        StandInDisplay.flush(hidHandle)
        Return True
    End Function

    ''' <summary>Shows an exception met in moduleName.</summary>
    Public Shared Sub DisplayException(ByVal moduleName As String, ByVal e As Exception)
        MessageBox.Show(e.Message, moduleName, MessageBoxButtons.OK, MessageBoxIcon.Error)
    End Sub
End Class
