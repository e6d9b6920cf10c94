Public Class frmMsg
    ''' <summary>
    ''' The caller sets the text and type before ShowDialog and reads the answer after it closes,
    ''' then disposes the form. A box closed without a button answers No.
    ''' </summary>
    Public myMessageString As String = ""
    Public myMessageType As myMsgBoxType = myMsgBoxType.Ok
    Public myMessageAnswer As myMsgBoxAnswer = myMsgBoxAnswer.No

    Private Sub frmMsg_Load(ByVal sender As Object, ByVal e As System.EventArgs) Handles MyBase.Load
        Dim yesNoFlag As Boolean = (myMessageType = myMsgBoxType.YesNo)

        messageLabel.Text = myMessageString
        yesButton.Visible = yesNoFlag
        noButton.Visible = yesNoFlag
        okButton.Visible = Not yesNoFlag
        Select Case myMessageType
            Case myMsgBoxType.YesNo
                Me.Text = "Question"
                Me.AcceptButton = yesButton
                Me.CancelButton = noButton
            Case myMsgBoxType.Critical
                Me.Text = "Error"
                errorPictureBox.Image = SystemIcons.Error.ToBitmap
                errorPictureBox.Visible = True
                messageLabel.Left = errorPictureBox.Right + 12
                Me.AcceptButton = okButton
            Case Else
                Me.Text = "Message"
                Me.AcceptButton = okButton
        End Select

        ' The box grows with the text; the buttons are centred under it.
        Dim buttonTop As Integer = Math.Max(messageLabel.Bottom, errorPictureBox.Bottom) + 20
        Me.ClientSize = New Size(Math.Max(messageLabel.Right + 20, 268), buttonTop + okButton.Height + 12)
        okButton.Location = New Point((Me.ClientSize.Width - okButton.Width) / 2, buttonTop)
        yesButton.Location = New Point(Me.ClientSize.Width / 2 - yesButton.Width - 3, buttonTop)
        noButton.Location = New Point(Me.ClientSize.Width / 2 + 3, buttonTop)
    End Sub

    Private Sub yesButton_Click(ByVal sender As Object, ByVal e As System.EventArgs) Handles yesButton.Click
        myMessageAnswer = myMsgBoxAnswer.Yes
        Me.Close()
    End Sub

    Private Sub noButton_Click(ByVal sender As Object, ByVal e As System.EventArgs) Handles noButton.Click
        myMessageAnswer = myMsgBoxAnswer.No
        Me.Close()
    End Sub

    ''' <summary>
    ''' The single button of Ok and Critical answers Yes, whose value equals MsgBoxResult.Ok, which
    ''' frmMain.overCurrentMsg tests for.
    ''' </summary>
    Private Sub okButton_Click(ByVal sender As Object, ByVal e As System.EventArgs) Handles okButton.Click
        myMessageAnswer = myMsgBoxAnswer.Yes
        Me.Close()
    End Sub
End Class
