''' <summary>
''' Stand-in for the "Maximizer 5" controller at the far end of the USB cable. It answers the
''' commands that frmCom and frmLoad send, each Write being one command, frame or request.
''' Its memory is a folder, SOLVIDEX_CONTROLLER_DIR or else solviDex-controller under the temp
''' folder, with one file per frame or page, each as it goes over the wire (sync bytes included):
'''   config.bin, user.bin (90 bytes), stageS-tuneT.bin (128), watermeth.bin, wheelie.bin (75),
'''   diagnostic.bin (6), tune.bin (the selected tune, one byte): written by the program;
'''   realtime.bin, sensors.bin, realtime2.bin (64), directory.bin (20), filelist.bin, header.bin,
'''   pageN.bin (260), fram.bin (any size): put there beforehand;
'''   flash.bin: the firmware records uploaded in boot mode.
''' A frame not there is read as zeros between the sync bytes.
''' </summary>
Friend Module Maximizer5
    Friend Const description As String = "Maximizer 5"
    Friend Const locId As UInt32 = &H21
    ''' <summary>What the controller has sent and the program has not read yet.</summary>
    Friend answer As New Queue(Of Byte)
    Private bootSectorErased As Boolean
    Private bootMode As Boolean
    ''' <summary>A command answered 0x5A whose frame or request comes with the next Write.</summary>
    Private pending As Byte
    Private pendingLength As Integer

    Friend Function folder() As String
        Dim dir As String = Environment.GetEnvironmentVariable("SOLVIDEX_CONTROLLER_DIR")
        If String.IsNullOrEmpty(dir) Then
            dir = Path.Combine(Path.GetTempPath(), "solviDex-controller")
        End If
        Directory.CreateDirectory(dir)
        Return dir
    End Function

    Private Function memory(ByVal name As String) As String
        Return Path.Combine(folder(), name)
    End Function

    Friend Sub clearAnswer()
        answer.Clear()
    End Sub

    ''' <summary>Power comes back after a port cycle: boot mode if the boot sector was erased.</summary>
    Friend Sub restart()
        answer.Clear()
        pending = 0
        bootMode = bootSectorErased
    End Sub

    Private Sub send(ByVal ParamArray data() As Byte)
        For Each b As Byte In data
            answer.Enqueue(b)
        Next
    End Sub

    ''' <summary>Zeros between the sync bytes.</summary>
    Private Function emptyFrame(ByVal length As Integer) As Byte()
        Dim frame(length - 1) As Byte
        frame(0) = &H50
        frame(1) = &H45
        frame(length - 2) = &H45
        frame(length - 1) = &H50
        Return frame
    End Function

    ''' <summary>A frame of the given length from memory, or an empty one if none is there.</summary>
    Private Function load(ByVal name As String, ByVal length As Integer) As Byte()
        Dim frame() As Byte = emptyFrame(length)
        If File.Exists(memory(name)) Then
            Dim stored() As Byte = File.ReadAllBytes(memory(name))
            Array.Copy(stored, frame, Math.Min(stored.Length, length))
        End If
        Return frame
    End Function

    Private Function selectedTune() As Integer
        If File.Exists(memory("tune.bin")) Then
            Return File.ReadAllBytes(memory("tune.bin"))(0)
        End If
        Return 0
    End Function

    ''' <summary>Memory file of a settings frame, by its read code or its write code.</summary>
    Private Function frameFile(ByVal command As Byte, ByVal tune As Integer) As String
        Select Case command
            Case &HD, &HE : Return "config.bin"
            Case &H1C, &H1D : Return "user.bin"
            Case &H14, &H15 : Return "stage0-tune" & tune & ".bin"
            Case &H16, &H17 : Return "stage1-tune" & tune & ".bin"
            Case &H18, &H19 : Return "stage2-tune" & tune & ".bin"
            Case &H32, &H33 : Return "stage3-tune" & tune & ".bin"
            Case &H34, &H35 : Return "stage4-tune" & tune & ".bin"
            Case &H36, &H37 : Return "watermeth.bin"
            Case &H38, &H39 : Return "wheelie.bin"
            Case Else : Return "diagnostic.bin"
        End Select
    End Function

    Private Function frameLength(ByVal name As String) As Integer
        If name.StartsWith("stage") Then Return 128
        If name = "config.bin" Or name = "user.bin" Then Return 90
        If name = "diagnostic.bin" Then Return 6
        Return 75
    End Function

    Private Function settingsFiles() As List(Of String)
        Dim list As New List(Of String)(Directory.GetFiles(folder(), "stage*-tune*.bin"))
        For Each name As String In {"config.bin", "user.bin", "watermeth.bin", "wheelie.bin"}
            If File.Exists(memory(name)) Then list.Add(memory(name))
        Next
        Return list
    End Function

    Friend Sub receive(ByVal data() As Byte)
        If bootMode Then
            bootReceive(data)
        ElseIf pending <> 0 And data.Length = pendingLength Then
            Dim command As Byte = pending
            pending = 0
            frameReceived(command, data)
        Else
            pending = 0
            commandReceived(data(0))
        End If
    End Sub

    Private Sub sendHello()
        Dim mode As Byte = &H45
        If bootMode Then mode = &H42
        ' sync, mode, firmware 5.11.0, build date, 0, boot loader 1.0.0, hardware revision 1, sync
        send(&H50, &H45, mode, 5, 11, 0, 1, 6, 24, 0, 1, 0, 0, 1, &H45, &H50)
    End Sub

    Private Sub commandReceived(ByVal command As Byte)
        Select Case command
            Case &H68 'h
                sendHello()
            Case &HD, &H1C, &H14, &H16, &H18, &H32, &H34, &H36, &H38
                Dim name As String = frameFile(command, selectedTune())
                send(load(name, frameLength(name)))
            Case &HE, &H1D, &H15, &H17, &H19, &H33, &H35, &H37, &H39, &H1F
                expect(command, frameLength(frameFile(command, 0)))
            Case &H3A
                expect(command, 6)
            Case &H29
                expect(command, 2)
            Case &H3C
                expect(command, 8)
            Case &HA
                send(load("realtime.bin", 64))
            Case &HC
                send(load("sensors.bin", 64))
            Case &H20
                send(load("realtime2.bin", 64))
            Case &H28
                send(load("directory.bin", 20))
            Case &H2D
                send(load("filelist.bin", 260))
            Case &H2B
                send(load("header.bin", 260))
            Case &H3B
                Dim page() As Byte = emptyFrame(260)
                For i As Integer = 2 To 257
                    page(i) = CByte(i - 2)
                Next
                send(page)
            Case &HB
                Dim saved As Integer = 0
                For Each name As String In settingsFiles()
                    saved = saved + CInt(New FileInfo(name).Length)
                Next
                send(&H50, &H45, CByte(saved \ 256), CByte(saved Mod 256), &H45, &H50)
            Case &H1E
                ' Clears the over-current counts of the four outputs and the heater.
                If File.Exists(memory("realtime.bin")) Then
                    Dim frame() As Byte = load("realtime.bin", 64)
                    For Each i As Integer In {4, 12, 20, 28, 34, 36}
                        frame(i) = 0
                    Next
                    File.WriteAllBytes(memory("realtime.bin"), frame)
                End If
                send(&H5A)
            Case &H2C
                For Each name As String In Directory.GetFiles(folder(), "page*.bin")
                    File.Delete(name)
                Next
                File.Delete(memory("directory.bin"))
                File.Delete(memory("filelist.bin"))
                File.Delete(memory("header.bin"))
                send(&H5A)
            Case &H3D
                For Each name As String In settingsFiles()
                    File.Delete(name)
                Next
                File.Delete(memory("tune.bin"))
                File.Delete(memory("diagnostic.bin"))
                send(&H5A)
            Case &H42 'B
                bootSectorErased = True
        End Select
    End Sub

    Private Sub expect(ByVal command As Byte, ByVal length As Integer)
        pending = command
        pendingLength = length
        send(&H5A)
    End Sub

    Private Sub frameReceived(ByVal command As Byte, ByVal frame() As Byte)
        Select Case command
            Case &H3A
                tuneCommand(frame(2), frame(3))
            Case &H29
                send(load("page" & (frame(0) * 256 + frame(1)) & ".bin", 260))
            Case &H3C
                ' sync, address, length, sync: that many bytes of FRAM from that address.
                Dim address As Integer = frame(2) * 256 + frame(3)
                Dim data(frame(4) * 256 + frame(5) - 1) As Byte
                If File.Exists(memory("fram.bin")) Then
                    Dim fram() As Byte = File.ReadAllBytes(memory("fram.bin"))
                    If address < fram.Length Then
                        Array.Copy(fram, address, data, 0, Math.Min(data.Length, fram.Length - address))
                    End If
                End If
                send(data)
            Case Else
                ' A stage frame carries its tune in byte 125, the third byte from its end.
                File.WriteAllBytes(memory(frameFile(command, frame(frame.Length - 3))), frame)
        End Select
    End Sub

    ''' <summary>Command 1 selects tune value; 2 to 7 copy one tune's stages to another.</summary>
    Private Sub tuneCommand(ByVal command As Byte, ByVal value As Byte)
        Dim fromTune() As Integer = {0, 0, 1, 1, 2, 2}
        Dim toTune() As Integer = {1, 2, 0, 2, 0, 1}
        If command = 1 Then
            File.WriteAllBytes(memory("tune.bin"), {value})
        ElseIf command >= 2 And command <= 7 Then
            For stage As Integer = 0 To 4
                Dim source As String = memory("stage" & stage & "-tune" & fromTune(command - 2) & ".bin")
                Dim target As String = memory("stage" & stage & "-tune" & toTune(command - 2) & ".bin")
                If File.Exists(source) Then
                    Dim frame() As Byte = File.ReadAllBytes(source)
                    frame(125) = CByte(toTune(command - 2))
                    File.WriteAllBytes(target, frame)
                Else
                    File.Delete(target)
                End If
            Next
        End If
    End Sub

    ''' <summary>
    ''' Boot loader: hello, 'e' erase flash, 'w' write setup, 'R' reboot to the application, and
    ''' records of a 6-byte header (address, length in words, memory) and their words, each
    ''' answered 0x80. A header of length 0 ends the upload.
    ''' </summary>
    Private Sub bootReceive(ByVal data() As Byte)
        If data.Length = 1 Then
            Select Case data(0)
                Case &H68 'h
                    sendHello()
                Case &H65 'e
                    File.Delete(memory("flash.bin"))
                    send(&H80)
                Case &H77 'w
                    send(&H80)
                Case &H52 'R
                    bootSectorErased = False
                    bootMode = False
            End Select
        ElseIf data.Length >= 6 Then
            Dim words As Integer = data(2) + data(3) * 256
            If words > 0 And data.Length = 6 + words * 2 Then
                Using flash As New FileStream(memory("flash.bin"), FileMode.Append)
                    flash.Write(data, 0, data.Length)
                End Using
                send(&H80)
            End If
        End If
    End Sub

End Module
