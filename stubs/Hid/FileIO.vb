Imports Microsoft.Win32.SafeHandles

''' <summary>
''' Stand-in for the Windows file API wrapper (kernel32 CreateFile and its constants) that usb.vb uses
''' to open a HID device. The only device it opens is the stand-in display (see StandInDisplay.vb).
''' </summary>
Public Class FileIO
    Public Const GENERIC_READ As Integer = &H80000000
    Public Const GENERIC_WRITE As Integer = &H40000000
    Public Const FILE_SHARE_READ As Integer = 1
    Public Const FILE_SHARE_WRITE As Integer = 2
    Public Const OPEN_EXISTING As Integer = 3

    ''' <summary>An invalid handle when the path is not the display's or the display is not plugged in.</summary>
    Public Shared Function CreateFile(ByVal lpFileName As String, ByVal dwDesiredAccess As Integer, ByVal dwShareMode As Integer, ByVal lpSecurityAttributes As IntPtr, ByVal dwCreationDisposition As Integer, ByVal dwFlagsAndAttributes As Integer, ByVal hTemplateFile As Integer) As SafeFileHandle
        If lpFileName Is Nothing OrElse lpFileName <> StandInDisplay.devicePath() OrElse dwCreationDisposition <> OPEN_EXISTING Then
            Return New SafeFileHandle(New IntPtr(-1), True)
        End If
        Return StandInDisplay.open()
    End Function
End Class
