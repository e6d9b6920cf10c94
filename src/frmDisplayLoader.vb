Option Explicit On
''' <summary>
''' Updates the display's firmware through usb.vb, as frmLoad does for the controller. The file goes
''' out one output report at a time, each holding a count byte and up to 63 bytes of the file, and
''' the display echoes every report back.
''' </summary>
Public Class frmDisplayLoader

    Public Sub New()
        InitializeComponent()
        ' usb.OnReadTimeout closes the connection when a read has not completed in time.
        AddHandler tmrReadTimeout.Elapsed, AddressOf usb.OnReadTimeout
    End Sub

    Private Sub frmDisplayLoader_Load(ByVal sender As Object, ByVal e As System.EventArgs) Handles MyBase.Load
        ' As frmLoad: centred horizontally on frmMain, its top 50 pixels below frmMain's title bar.
        If Owner IsNot Nothing Then
            Me.Location = New Point(Owner.Left + (Owner.Width - Width) / 2, Owner.Top + (Owner.Height - Owner.ClientRectangle.Height) + 50)
        End If
    End Sub

    Private Sub browseButton_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles browseButton.Click
        Dim myOpenFileDialog As New OpenFileDialog
        myOpenFileDialog.FileName = fileNameText.Text
        myOpenFileDialog.Filter = "All Files (*.*)|*.*"
        If myOpenFileDialog.ShowDialog = Windows.Forms.DialogResult.OK Then
            fileNameText.Text = myOpenFileDialog.FileName
        End If
    End Sub

    Private Sub updateButton_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles updateButton.Click
        Dim Binary() As Byte

        If Trim(fileNameText.Text) = "" Then
            frmMain.myMsgBox("Please select a file?", myMsgBoxType.Ok)
            Exit Sub
        End If
        Try
            Binary = System.IO.File.ReadAllBytes(fileNameText.Text)
        Catch ex As Exception
            display("File Error! " + ex.Message, True)
            Exit Sub
        End Try

        Me.Cursor = Cursors.WaitCursor
        display("Searching for Display", True)
        ' FindTheHid registers this form's window for the display's arrival and removal.
        usb.FrmMy = Me
        If Not usb.FindTheHid() Then
            display("Display not found!")
        Else
            display("Sending File")
            If sendFile(Binary) Then
                display(vbCrLf + "Sent " & Binary.Length & " bytes")
                display("Update Success!")
            Else
                display("Update Failed!")
            End If
        End If
        usb.CloseCommunications()
        Me.Cursor = Cursors.Default
    End Sub

    ''' <summary>
    ''' True when every report came back as it went out; the first one that did not stops the update.
    ''' </summary>
    Private Function sendFile(ByVal Binary() As Byte) As Boolean
        Dim addr As Integer = 0, count As Integer, reports As Integer = 0
        Dim myflag As Boolean

        Do While addr < Binary.Length
            count = Math.Min(63, Binary.Length - addr)
            outputBuffer(0) = count
            Array.Copy(Binary, addr, outputBuffer, 1, count)
            ' outputBufferLength is the last index: the count byte and the data after it.
            outputBufferLength = count
            myflag = usb.ExchangeInputAndOutputReports()
            ' inputBuffer(0) holds the report ID, so the echo starts at index 1.
            For i As Integer = 0 To outputBufferLength
                If inputBuffer(i + 1) <> outputBuffer(i) Then myflag = False
            Next
            If Not myflag Then
                display(vbCrLf + "Error: no echo for byte " & addr)
                Return False
            End If
            addr += count
            reports += 1
            If reports Mod 4 = 0 Then infoText.AppendText(".")
        Loop
        Return True
    End Function

    ''' <summary>Writes a line to the info box; clearScreen empties it first.</summary>
    Public Sub display(ByVal tmpstr As String, Optional ByVal clearScreen As Boolean = False)
        If clearScreen = True Then
            infoText.Text = ""
        End If
        infoText.AppendText(tmpstr + vbCrLf)
    End Sub

    ''' <summary>Ends usb.ExchangeInputAndOutputReports' wait for an input report.</summary>
    Private Sub Timer1_Tick(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles Timer1.Tick
        Timer1.Enabled = False
    End Sub

End Class
