<Global.Microsoft.VisualBasic.CompilerServices.DesignerGenerated()> _
Partial Class frmMsg
    Inherits System.Windows.Forms.Form

    'Form overrides dispose to clean up the component list.
    <System.Diagnostics.DebuggerNonUserCode()> _
    Protected Overrides Sub Dispose(ByVal disposing As Boolean)
        Try
            If disposing AndAlso components IsNot Nothing Then
                components.Dispose()
            End If
        Finally
            MyBase.Dispose(disposing)
        End Try
    End Sub

    'Required by the Windows Form Designer
    Private components As System.ComponentModel.IContainer

    'NOTE: The following procedure is required by the Windows Form Designer
    'It can be modified using the Windows Form Designer.  
    'Do not modify it using the code editor.
    <System.Diagnostics.DebuggerStepThrough()> _
    Private Sub InitializeComponent()
        Dim resources As System.ComponentModel.ComponentResourceManager = New System.ComponentModel.ComponentResourceManager(GetType(frmMsg))
        Me.errorPictureBox = New System.Windows.Forms.PictureBox
        Me.messageLabel = New System.Windows.Forms.Label
        Me.yesButton = New System.Windows.Forms.Button
        Me.noButton = New System.Windows.Forms.Button
        Me.okButton = New System.Windows.Forms.Button
        CType(Me.errorPictureBox, System.ComponentModel.ISupportInitialize).BeginInit()
        Me.SuspendLayout()
        '
        'errorPictureBox
        '
        Me.errorPictureBox.Location = New System.Drawing.Point(12, 12)
        Me.errorPictureBox.Name = "errorPictureBox"
        Me.errorPictureBox.Size = New System.Drawing.Size(32, 32)
        Me.errorPictureBox.TabIndex = 0
        Me.errorPictureBox.TabStop = False
        Me.errorPictureBox.Visible = False
        '
        'messageLabel
        '
        Me.messageLabel.AutoSize = True
        Me.messageLabel.Location = New System.Drawing.Point(20, 20)
        Me.messageLabel.MaximumSize = New System.Drawing.Size(400, 0)
        Me.messageLabel.Name = "messageLabel"
        Me.messageLabel.Size = New System.Drawing.Size(39, 13)
        Me.messageLabel.TabIndex = 1
        Me.messageLabel.Text = "Label1"
        '
        'yesButton
        '
        Me.yesButton.Location = New System.Drawing.Point(56, 60)
        Me.yesButton.Name = "yesButton"
        Me.yesButton.Size = New System.Drawing.Size(75, 23)
        Me.yesButton.TabIndex = 2
        Me.yesButton.Text = "Yes"
        Me.yesButton.UseVisualStyleBackColor = True
        '
        'noButton
        '
        Me.noButton.Location = New System.Drawing.Point(137, 60)
        Me.noButton.Name = "noButton"
        Me.noButton.Size = New System.Drawing.Size(75, 23)
        Me.noButton.TabIndex = 3
        Me.noButton.Text = "No"
        Me.noButton.UseVisualStyleBackColor = True
        '
        'okButton
        '
        Me.okButton.Location = New System.Drawing.Point(96, 60)
        Me.okButton.Name = "okButton"
        Me.okButton.Size = New System.Drawing.Size(75, 23)
        Me.okButton.TabIndex = 4
        Me.okButton.Text = "OK"
        Me.okButton.UseVisualStyleBackColor = True
        '
        'frmMsg
        '
        Me.AutoScaleDimensions = New System.Drawing.SizeF(6.0!, 13.0!)
        Me.AutoScaleMode = System.Windows.Forms.AutoScaleMode.Font
        Me.ClientSize = New System.Drawing.Size(268, 95)
        Me.Controls.Add(Me.okButton)
        Me.Controls.Add(Me.noButton)
        Me.Controls.Add(Me.yesButton)
        Me.Controls.Add(Me.messageLabel)
        Me.Controls.Add(Me.errorPictureBox)
        Me.FormBorderStyle = System.Windows.Forms.FormBorderStyle.FixedDialog
        Me.Icon = CType(resources.GetObject("$this.Icon"), System.Drawing.Icon)
        Me.MaximizeBox = False
        Me.MinimizeBox = False
        Me.Name = "frmMsg"
        Me.ShowInTaskbar = False
        Me.Text = "frmMsg"
        CType(Me.errorPictureBox, System.ComponentModel.ISupportInitialize).EndInit()
        Me.ResumeLayout(False)
        Me.PerformLayout()

    End Sub
    Friend WithEvents errorPictureBox As System.Windows.Forms.PictureBox
    Friend WithEvents messageLabel As System.Windows.Forms.Label
    Friend WithEvents yesButton As System.Windows.Forms.Button
    Friend WithEvents noButton As System.Windows.Forms.Button
    Friend WithEvents okButton As System.Windows.Forms.Button
End Class
