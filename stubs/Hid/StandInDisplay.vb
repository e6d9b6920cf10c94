Imports System.IO
Imports System.Threading
Imports Microsoft.Win32.SafeHandles

''' <summary>
''' Stand-in for the display (a HID device, VID 0x04D8, PID 0x003C) at the far end of the handle that
''' the Hid, DeviceManagement and FileIO stand-ins give usb.vb. It is plugged in only when the
''' environment variable SOLVIDEX_DISPLAY_DIR names a folder. Input and output reports are 65 bytes,
''' byte 0 the report ID. Each output report is answered with an input report that echoes it, and its
''' payload (byte 1 holds the count of data bytes that follow, at most 63) is appended to
''' firmware.bin in that folder.
''' A handle is one end of a Unix socket pair (one report per read), served by a thread at the other
''' end. Mono's FileStream takes only handles that Mono opened itself, so the socket is put in place
''' of a handle Mono opened on /dev/null. Linux only, like the libc calls below.
''' </summary>
Friend Module StandInDisplay
    Friend Const vendorID As Short = &H4D8
    Friend Const productID As Short = &H3C
    Friend Const reportLength As Short = 65
    Friend numberOfInputBuffers As Integer = 32

    Private Declare Function socketpair Lib "libc" (ByVal domain As Integer, ByVal type As Integer, ByVal protocol As Integer, ByVal sv() As Integer) As Integer
    Private Declare Function dup2 Lib "libc" (ByVal oldfd As Integer, ByVal newfd As Integer) As Integer
    Private Declare Function close Lib "libc" (ByVal fd As Integer) As Integer
    Private Declare Function read Lib "libc" (ByVal fd As Integer, ByVal buf() As Byte, ByVal count As IntPtr) As IntPtr
    Private Declare Function write Lib "libc" (ByVal fd As Integer, ByVal buf() As Byte, ByVal count As IntPtr) As IntPtr
    Private Declare Function recv Lib "libc" (ByVal fd As Integer, ByVal buf() As Byte, ByVal count As IntPtr, ByVal flags As Integer) As IntPtr
    Private Const AF_UNIX As Integer = 1
    Private Const SOCK_SEQPACKET As Integer = 5
    Private Const MSG_DONTWAIT As Integer = &H40

    ''' <summary>The display's device path (its folder), or Nothing when no display is plugged in.</summary>
    Friend Function devicePath() As String
        Dim dir As String = Environment.GetEnvironmentVariable("SOLVIDEX_DISPLAY_DIR")
        If String.IsNullOrEmpty(dir) Then Return Nothing
        Return Path.GetFullPath(dir)
    End Function

    Friend Function open() As SafeFileHandle
        Dim ends(1) As Integer
        Dim dir As String = devicePath()
        If dir Is Nothing OrElse socketpair(AF_UNIX, SOCK_SEQPACKET, 0, ends) <> 0 Then
            Return New SafeFileHandle(New IntPtr(-1), True)
        End If
        Directory.CreateDirectory(dir)
        Dim placeholder As New FileStream("/dev/null", FileMode.Open, FileAccess.ReadWrite)
        GC.SuppressFinalize(placeholder)
        Dim handle As IntPtr = placeholder.SafeFileHandle.DangerousGetHandle()
        dup2(ends(0), handle.ToInt32())
        close(ends(0))
        Dim server As New Thread(Sub() serve(ends(1), Path.Combine(dir, "firmware.bin")))
        server.IsBackground = True
        server.Start()
        Return New SafeFileHandle(handle, True)
    End Function

    ''' <summary>Runs until the program closes its handle.</summary>
    Private Sub serve(ByVal fd As Integer, ByVal firmwareFile As String)
        Dim report(reportLength - 1) As Byte
        Do While read(fd, report, New IntPtr(report.Length)).ToInt32() = report.Length
            Using received As New FileStream(firmwareFile, FileMode.Append)
                received.Write(report, 2, Math.Min(CInt(report(1)), reportLength - 2))
            End Using
            write(fd, report, New IntPtr(report.Length))
        Loop
        close(fd)
    End Sub

    ''' <summary>Drops input reports that wait unread.</summary>
    Friend Sub flush(ByVal handle As SafeFileHandle)
        Dim report(reportLength - 1) As Byte
        Do While recv(handle.DangerousGetHandle().ToInt32(), report, New IntPtr(report.Length), MSG_DONTWAIT).ToInt32() > 0
        Loop
    End Sub
End Module
