Option Explicit On
Public Class frmLoad
    Dim browseButton As Button
    Dim loadButton As Button
    Dim fileNameText As TextBox
    Dim infoText As TextBox
    Dim myOpenFileDialog As OpenFileDialog
    ''' <summary>
    ''' Stays True until setupWindow has created and placed every control, so moveForm does nothing
    ''' for Resize events raised before the text boxes exist.
    ''' </summary>
    Dim setupFlag As Boolean = True

    ''' <summary>
    ''' Builds every control in code and lays them out. The Load handler then sets the final size
    ''' and position relative to frmMain.
    ''' </summary>
    Public Sub New()
        InitializeComponent()
        Me.Text = "Max 5: ECU Loader"
        Me.MinimizeBox = False
        Me.MaximizeBox = False
        Me.DoubleBuffered = True
        Me.StartPosition = FormStartPosition.CenterParent
        setupWindow()
    End Sub

    Private Sub setupWindow()
        infoText = New TextBox
        Controls.Add(infoText)
        With infoText
            .Multiline = True
            .ReadOnly = True
            .ScrollBars = ScrollBars.Vertical
        End With
        ' The box starts with the shared firmwareUpdateFileName. Later steps read that shared
        ' variable, not this box's text, so typing here does not change which file is loaded.
        fileNameText = New TextBox
        Controls.Add(fileNameText)
        With fileNameText
            .Text = firmwareUpdateFileName
        End With
        loadButton = New Button
        Controls.Add(loadButton)
        With loadButton
            .Text = "Update Firmware"
            .AutoSize = True
        End With
        AddHandler loadButton.Click, AddressOf loadButton_click
        ' The update button starts disabled when usbDriverLoadedFlag is False, and nothing in this
        ' form enables it later.
        If usbDriverLoadedFlag Then
            loadButton.Enabled = True
        Else
            loadButton.Enabled = False
        End If

        browseButton = New Button
        Controls.Add(browseButton)
        With browseButton
            .Text = "Browse"
            .AutoSize = True
        End With
        AddHandler browseButton.Click, AddressOf browseButton_click
        myOpenFileDialog = New OpenFileDialog
        With myOpenFileDialog
        End With

        loadButton.Location = New Point(10, 10)
        browseButton.Location = New Point(loadButton.Left, loadButton.Bottom + 10)
        ' Centres the file name box vertically on the Browse button. A 23-pixel button and a
        ' 20-pixel box give an offset of 1.5.
        Dim xx As Single = (browseButton.Height - fileNameText.Height) / 2
        fileNameText.Location = New Point(browseButton.Right + 10, browseButton.Top + xx)
        infoText.Location = New Point(browseButton.Left, browseButton.Bottom + 10)
        ' Must be cleared before moveForm runs, or this first sizing pass would be skipped.
        setupFlag = False
        moveForm()
    End Sub

    ''' <summary>
    ''' Stretches the info box and the file name box to the client area with 10-pixel side margins.
    ''' At the 500x600 size set on Load, the info box is 480 wide.
    ''' </summary>
    Private Sub moveForm()
        If Not setupFlag Then
            infoText.Width = Me.ClientSize.Width - 20
            infoText.Height = Me.ClientSize.Height - infoText.Top - 20
            fileNameText.Width = Me.ClientSize.Width - fileNameText.Left - 10
        End If
    End Sub

    Private Sub browseButton_click(ByVal sender As Object, ByVal e As EventArgs)
        myOpenFileDialog.FileName = firmwareUpdateFileName
        myOpenFileDialog.Filter = "nxb (*.nxb)|*.nxb| All Files (*.*)|*.*"
        ' Cancelling leaves the stored name unchanged, but the box is rewritten from it either
        ' way.
        If myOpenFileDialog.ShowDialog = Windows.Forms.DialogResult.OK Then
            firmwareUpdateFileName = myOpenFileDialog.FileName
        End If
        fileNameText.Text = firmwareUpdateFileName
    End Sub

    Private Sub frmLoad_Load(ByVal sender As Object, ByVal e As System.EventArgs) Handles MyBase.Load
        ' Other windows of frmMain are closed before this form appears.
        frmMain.closeAllWindows()
        ' Setting ClientSize raises Resize, which lays out the controls through moveForm.
        Me.ClientSize = New Point(500, 600)
        ' Centres horizontally on frmMain. With frmMain at Left 100 and Width 800, and this form
        ' 516 wide, x is 100 + 142 = 242.
        Dim x As Integer = frmMain.Left + (frmMain.Width - Width) / 2
        ' The top edge sits 50 pixels below frmMain's top plus frmMain's non-client height, which
        ' is its outer height minus its client height.
        Dim y As Integer = (frmMain.Top + (frmMain.Height - frmMain.ClientRectangle.Height) + 50)
        Me.Location = New Point(x, y)
    End Sub

    Private Sub frmLoad_Resize(ByVal sender As Object, ByVal e As System.EventArgs) Handles MyBase.Resize
        moveForm()
    End Sub

    ''' <summary>
    ''' Runs the whole update once the user confirms the erase warning: file check, locating the
    ''' controller, an optional boot-sector erase and reconnect, upload, then reboot on success.
    ''' </summary>
    Private Sub loadButton_click(ByVal sender As System.Object, ByVal e As System.EventArgs)
        Dim tmpbool As Boolean

        If frmMain.myMsgBox("All tuning data will be erased! Be sure to save your tuning file to the PC before continuing." + vbCrLf + _
            "Proceed with Update?", myMsgBoxType.YesNo) = myMsgBoxAnswer.Yes Then
            If Trim(firmwareUpdateFileName) = "" Then
                frmMain.myMsgBox("Please select a file?", myMsgBoxType.Ok)
            Else
                ' With True, this only loads the file and checks its signature; nothing is sent to
                ' the controller yet.
                tmpbool = ReadBinaryFile(True)

                If tmpbool Then
                    frmMain.Cursor = Cursors.WaitCursor
                    updateInfoText("Start", True)
                    ' A controller already in boot mode needs no search. Otherwise findTheEcu runs
                    ' only if no controller has been found yet.
                    If ecuInBootModeFlag Then
                        updateInfoText("BootLoad Mode")
                    Else
                        If Not ecuFoundFlag Then
                            updateInfoText("Searching for Controller")
                            findTheEcu(True)
                        End If
                    End If

                    If ecuFoundFlag Then
                        ' A controller not in boot mode first has its boot sector erased and the
                        ' USB port cycled. The port is then reopened and findTheEcu runs again
                        ' before the upload.
                        If Not ecuInBootModeFlag Then
                            eraseBootSector()

                            ftStatus = ftDevice.CyclePort
                            updateInfoText("Wait for Erase")
                            frmMain.Delay(15)

                            OpenUsbPort()
                            ' 0 To 50 gives 51 passes of Delay(1), each adding one dot so the info
                            ' box shows progress during the wait.
                            For cntr As Integer = 0 To 50
                                frmMain.Delay(1)
                                infoText.AppendText(".")
                            Next
                            updateInfoText("")
                            findTheEcu(False)
                        End If

                        updateInfoText("UploadeCode")
                        tmpbool = UpLoadCode()
                        If tmpbool Then
                            reBoot()
                        End If
                    End If

                End If
            End If
            ' These resets run after every confirmed attempt, whether the file check, the search
            ' or the upload failed or succeeded.
            frmMain.Cursor = Cursors.Default
            ftStatus = ftDevice.CyclePort
            ecuOnline = False
        End If
    End Sub

    ''' <summary>
    ''' With clearScreen True the box is emptied first, so the text starts a fresh log; every call
    ''' ends its text with a line break.
    ''' </summary>
    Private Sub updateInfoText(ByVal tmpstr As String, Optional ByVal clearScreen As Boolean = False)
        If clearScreen = True Then
            infoText.Text = ""
        End If
        infoText.AppendText(tmpstr + vbCrLf)
    End Sub

    ''' <summary>
    ''' Runs eraseFlash, writeFlashSetup and then the full file send in that order. Each step runs
    ''' only if the one before returned True, and loadButton_click reboots only when this returns
    ''' True.
    ''' </summary>
    Private Function UpLoadCode() As Boolean
        Dim tmpBool As Boolean

        tmpBool = eraseFlash()
        If Not tmpBool Then
            updateInfoText("Erase Flash: Error")
        End If

        If tmpBool Then
            tmpBool = writeFlashSetup()
        End If

        If tmpBool Then
            tmpBool = ReadBinaryFile()
            If Not tmpBool Then
                updateInfoText(vbCrLf + "Upload Failed! ")
            Else
                updateInfoText(vbCrLf + vbCrLf + "Upload Success!")
            End If
        Else
            updateInfoText(vbCrLf + "Upload Failed! ")
        End If

        UpLoadCode = tmpBool
    End Function

    ''' <summary>
    ''' Loads the whole firmware file and checks its signature. With checkFileOnlyFlag it stops
    ''' there; otherwise it sends each record to the controller and waits for an acknowledgement.
    ''' Returns True only when the check passes or the send reaches its terminating record.
    ''' </summary>
    Function ReadBinaryFile(Optional ByVal checkFileOnlyFlag As Boolean = False) As Boolean

        Dim myBuffer(100) As Byte, directAddress As Integer
        Dim addr, Length As Integer
        Dim txlength As UInt16, myflag As Boolean, byte3Name As Integer
        Dim fcnt As Byte, eof As Boolean, newlength As Integer
        Dim myBufferIncoming(10) As Byte, tmpError As Integer
        Dim checkBinaryFileFlag As Boolean

        ' frmMain's timer is switched off here and not switched back on in this function.
        frmMain.myTimer.Enabled = False

        ecuOnline = False
        fcnt = 0 : tmpError = 0


        Dim fname As String = firmwareUpdateFileName
        Dim InFile As New System.IO.FileInfo(fname)
        Dim Binary() As Byte
        Try
            Using inStream As New System.IO.BinaryReader(InFile.OpenRead())
                Binary = inStream.ReadBytes(CInt(InFile.Length))
            End Using
        Catch ex As Exception
            MsgBox("File Error!" + vbCrLf + vbCrLf + ex.Message)
            ' A two-byte array fails checkBinaryFile's minimum length, so a read error ends as
            ' "not the correct file".
            ReDim Binary(1) : Binary(1) = 0
        End Try

        checkBinaryFileFlag = checkBinaryFile(Binary)
        Debug.Print("checkBinary " & checkBinaryFileFlag)
        If checkFileOnlyFlag Then
            ' CInt(True) is -1 and CInt(False) is 0, so in check mode the final tmpError <> 0
            ' equals the signature result.
            tmpError = CInt(checkBinaryFileFlag)
            If Not checkBinaryFileFlag Then
                frmMain.myMsgBox("This file is not the correct file!", myMsgBoxType.Critical)
            End If
        Else
            If Not checkBinaryFileFlag Then
                tmpError = 0
                frmMain.myMsgBox("This file is not the correct file!", myMsgBoxType.Critical)
            Else
                updateInfoText("Sending File")
                flushUsbBuffer()
                tmpError = 0
                ' Records start at file offset 100. tmpError stays 0, meaning failure, unless a
                ' terminating record is reached.
                addr = 100 : eof = False
                frmMain.DelayMs(100)
                Do Until eof
                    flushUsbBuffer()
                    ' Each record needs a full 6-byte header of address, length and type, each two
                    ' bytes little-endian; bytes 00 C0 give &HC000.
                    If addr + 5 > UBound(Binary) Then
                        updateInfoText("Write Flash: File Error")
                        tmpError = 0
                        Exit Do
                    End If
                    directAddress = CInt(Binary(addr) + Binary(addr + 1) * 256)
                    Length = CInt(Binary(addr + 2) + Binary(addr + 3) * 256)
                    byte3Name = CInt(Binary(addr + 4) + Binary(addr + 5) * 256)

                    ' Types F8 to FB become 7E and FC to FF become 7F, with the address moved by
                    ' -&H8000, -&H4000, 0 or +&H4000 within each group. Type F9 at &HC000 is sent
                    ' as type 7E at &H8000. Any other type ends the loop with tmpError = -1, the
                    ' success path. The result must stay within 0 to &HFFFF for LowByte and
                    ' HighByte's UInt16 parameter.
                    Select Case byte3Name
                        Case &HF8
                            byte3Name = &H7E
                            directAddress = directAddress - &H8000
                        Case &HF9
                            byte3Name = &H7E
                            directAddress = directAddress - &H4000
                        Case &HFA
                            byte3Name = &H7E
                        Case &HFB
                            byte3Name = &H7E
                            directAddress = directAddress + &H4000
                        Case &HFC
                            byte3Name = &H7F
                            directAddress = directAddress - &H8000
                        Case &HFD
                            byte3Name = &H7F
                            directAddress = directAddress - &H4000
                        Case &HFE
                            byte3Name = &H7F
                        Case &HFF
                            byte3Name = &H7F
                            directAddress = directAddress + &H4000
                        Case Else
                            eof = True
                            directAddress = 0
                            Length = 0
                            tmpError = -1
                    End Select
                    If Not eof Then
                        myBuffer(0) = LowByte(directAddress)
                        myBuffer(1) = HighByte(directAddress)
                        ' The length bytes are copied unchanged from the file.
                        myBuffer(2) = Binary(addr + 2)
                        myBuffer(3) = Binary(addr + 3)
                        myBuffer(4) = LowByte(byte3Name)
                        myBuffer(5) = HighByte(byte3Name)
                        ' Length counts 16-bit words, so the data is Length*2 bytes and newlength
                        ' adds the 6-byte header. Length &H20 sends 70 bytes and puts the next
                        ' record 70 bytes further on.
                        newlength = Length * 2 + 6

                        ' Guards myBuffer's 101 bytes and the end of the file. Length 44 gives 6 +
                        ' 94 = 100 and passes; Length 45 gives 102 and stops with failure.
                        If 6 + newlength > myBuffer.Length OrElse addr + 6 + newlength > Binary.Length Then
                            updateInfoText("Write Flash: File Error")
                            tmpError = 0
                            Exit Do
                        End If

                        For cnt As Integer = 0 To newlength - 1
                            myBuffer(6 + cnt) = Binary(cnt + addr + 6)
                        Next
                        addr += newlength  'this is the next object address
                        txlength = newlength
                        ' fcnt counts 1, 2, 3 and then resets, so a dot is added every third
                        ' record, starting with the fourth.
                        If fcnt = 3 Then fcnt = 0 : infoText.AppendText(".")
                        fcnt += 1
                        ' Lets the form repaint the info box during the long send loop.
                        Application.DoEvents()
                        txlength = newlength

                        Try
                            ' An exception in sending or receiving is reported and then handled
                            ' like a missing reply.
                            myflag = sendEcuData(myBuffer, txlength)
                        Catch ex As Exception
                            frmMain.myMsgBox("frmLoad:readBinaryFile Send - " + vbCrLf + ex.Message, myMsgBoxType.Critical)
                            myflag = False
                        End Try

                        If myflag Then
                            Try
                                myflag = getEcuByte(myBufferIncoming)
                            Catch ex As Exception
                                frmMain.myMsgBox("frmLoad:readBinaryFile Receive - " + vbCrLf + ex.Message, myMsgBoxType.Critical)
                                myflag = False
                            End Try
                        End If

                        ' The controller answers each record. &H80 in the first reply byte is the
                        ' only value accepted; anything else stops the loop with failure.
                        If Not myflag Then
                            updateInfoText("Write Flash: No Response")
                            eof = True
                        ElseIf myBufferIncoming(0) <> &H80 Then
                            updateInfoText("Write Flash: Error " & Hex(myBufferIncoming(0)))
                            eof = True : tmpError = 0
                        End If
                    Else

                    End If
                    ' A zero-length record also ends the loop.
                    If Length = 0 Then eof = True
                Loop
                ' tmpError 0 means the loop stopped on an error, so the last address and length
                ' are shown. Otherwise one more reply is read and six zero bytes are sent as the
                ' end marker before returning True.
                If tmpError = 0 Then
                    updateInfoText("Address " & Hex(directAddress))
                    updateInfoText("Length " & Hex(Length))
                Else
                    myflag = getEcuByte(myBufferIncoming)
                    txlength = 6
                    For cnt As Integer = 0 To txlength - 1
                        myBuffer(cnt) = 0  'this is the bad object address
                    Next
                    sendEcuData(myBuffer, txlength)
                    tmpError = -1
                End If
            End If
        End If
        ReadBinaryFile = tmpError <> 0
    End Function

    ''' <summary>
    ''' Dry run of the same record walk. It reads the file and lists each record's hex address,
    ''' type, decimal length and mapped type in the info box, and sends nothing to the controller.
    ''' </summary>
    Function ReadBinaryFileCheck(Optional ByVal checkFileOnlyFlag As Boolean = False) As Boolean

        Dim myBuffer(100) As Byte, directAddress As Integer
        Dim addr, Length As Integer
        Dim byte3Name As Integer
        Dim eof As Boolean, newlength As Integer
        Dim tmpError As Integer
        Dim checkBinaryFileFlag As Boolean, infoTxt As String

        ecuOnline = False
        tmpError = 0

        Dim fname As String = firmwareUpdateFileName
        updateInfoText("ReadBinaryFile")
        Dim InFile As New System.IO.FileInfo(fname)

        Dim Binary() As Byte
        Try
            Using inStream As New System.IO.BinaryReader(InFile.OpenRead())
                Binary = inStream.ReadBytes(CInt(InFile.Length))
            End Using
        Catch ex As Exception
            MsgBox("File Error!" + vbCrLf + vbCrLf + ex.Message)

            ReDim Binary(1) : Binary(1) = 0
        End Try

        checkBinaryFileFlag = checkBinaryFile(Binary)

        updateInfoText("Sending File")
        If checkBinaryFileFlag Then
            tmpError = 0
            addr = 100 : eof = False
            Do Until eof
                If addr + 5 > UBound(Binary) Then
                    updateInfoText("File Error")
                    Exit Do
                End If
                directAddress = CInt(Binary(addr) + Binary(addr + 1) * 256)
                Length = CInt(Binary(addr + 2) + Binary(addr + 3) * 256)
                byte3Name = CInt(Binary(addr + 4) + Binary(addr + 5) * 256)

                infoTxt = Hex(directAddress) + " " + hex1(CByte(byte3Name)) + " " & Length

                Select Case byte3Name
                    Case &HFC
                        byte3Name = &H7F
                        directAddress = directAddress - &H8000
                    Case &HFD
                        byte3Name = &H7F
                        directAddress = directAddress - &H4000
                    Case &HFE
                        byte3Name = &H7F
                    Case &HFF
                        byte3Name = &H7F
                        directAddress = directAddress + &H4000
                    Case &HF8
                        byte3Name = &H7E
                        directAddress = directAddress - &H8000
                    Case &HF9
                        byte3Name = &H7E
                        directAddress = directAddress - &H4000
                    Case &HFA
                        byte3Name = &H7E
                    Case &HFB
                        byte3Name = &H7E
                        directAddress = directAddress + &H4000
                    ' A zero type word ends the listing; other unlisted types show a message first
                    ' and also end it.
                    Case &H0
                        eof = True
                    Case Else
                        frmMain.myMsgBox("unknown memory location: " & byte3Name, myMsgBoxType.Critical)
                        eof = True
                        directAddress = 0
                        Length = 0
                End Select
                If eof Then
                    myBuffer(0) = 0
                    myBuffer(1) = 0
                    myBuffer(2) = 0
                    myBuffer(3) = 0
                    myBuffer(4) = 0
                    myBuffer(5) = 0
                Else
                    myBuffer(0) = LowByte(directAddress)
                    myBuffer(1) = HighByte(directAddress)
                    myBuffer(2) = Binary(addr + 2)
                    myBuffer(3) = Binary(addr + 3)
                    myBuffer(4) = LowByte(byte3Name)
                    myBuffer(5) = HighByte(byte3Name)
                End If
                infoTxt = infoTxt + " " + hex1(CByte(byte3Name))
                updateInfoText(infoTxt)
                ' A record shorter than 4 words, or one at mapped address &HEF08, stops the
                ' listing.
                If Length < 4 Then
                    eof = True : tmpError = -1
                End If
                If (directAddress) = &HEF08 Then eof = True
                newlength = Length * 2 + 6
                addr += newlength  'this is the next object address
            Loop
        End If
        tmpError = 0
        ReadBinaryFileCheck = tmpError <> 0
    End Function

    ''' <summary>
    ''' Accepts the data only if it has at least 101 bytes, so that offset 100 where records start
    ''' exists. Bytes 8 to 19 must also equal the twelve values in lookUpByte, compared position by
    ''' position, and a single mismatch gives False.
    ''' </summary>
    Function checkBinaryFile(ByVal x() As Byte) As Boolean
        Dim myResult As Boolean
        Dim y(11) As Byte
        Dim lookUpByte(11) As Byte

        myResult = False

        y(0) = 8 : lookUpByte(0) = &H45
        y(1) = 9 : lookUpByte(1) = &H78
        y(2) = 10 : lookUpByte(2) = &H70
        y(3) = 11 : lookUpByte(3) = &H72
        y(4) = 12 : lookUpByte(4) = &H65
        y(5) = 13 : lookUpByte(5) = &H73
        y(6) = 14 : lookUpByte(6) = &H73
        y(7) = 15 : lookUpByte(7) = &H20
        y(8) = 16 : lookUpByte(8) = &H4D
        y(9) = 17 : lookUpByte(9) = &H61
        y(10) = 18 : lookUpByte(10) = &H78
        y(11) = 19 : lookUpByte(11) = &H35

        If UBound(x) < 100 Then
            myResult = False
        Else
            myResult = True
            For cnt As Integer = 0 To UBound(y)
                If lookUpByte(cnt) <> x(y(cnt)) Then myResult = False
            Next
        End If
        Return myResult
    End Function

    ''' <summary>
    ''' Keeps the low eight bits, so &amp;HC123 gives &amp;H23.
    ''' </summary>
    Private Function LowByte(ByVal data As UInt16) As Byte
        LowByte = CByte(data And &HFF)
    End Function

    ''' <summary>
    ''' Integer division by 256 keeps the upper byte, so &amp;HC123 gives &amp;HC1.
    ''' </summary>
    Private Function HighByte(ByVal data As UInt16) As Byte
        HighByte = CByte(data \ 256)
    End Function

End Class
