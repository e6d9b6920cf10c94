<Global.Microsoft.VisualBasic.CompilerServices.DesignerGenerated()> _
Partial Class frmDisplayLoader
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
        Me.components = New System.ComponentModel.Container
        Me.updateButton = New System.Windows.Forms.Button
        Me.browseButton = New System.Windows.Forms.Button
        Me.fileNameText = New System.Windows.Forms.TextBox
        Me.infoText = New System.Windows.Forms.TextBox
        Me.Timer1 = New System.Windows.Forms.Timer(Me.components)
        Me.tmrReadTimeout = New System.Timers.Timer
        CType(Me.tmrReadTimeout, System.ComponentModel.ISupportInitialize).BeginInit()
        Me.SuspendLayout()
        '
        'updateButton
        '
        Me.updateButton.AutoSize = True
        Me.updateButton.Location = New System.Drawing.Point(10, 10)
        Me.updateButton.Name = "updateButton"
        Me.updateButton.Size = New System.Drawing.Size(150, 23)
        Me.updateButton.TabIndex = 0
        Me.updateButton.Text = "Update Display Firmware"
        Me.updateButton.UseVisualStyleBackColor = True
        '
        'browseButton
        '
        Me.browseButton.AutoSize = True
        Me.browseButton.Location = New System.Drawing.Point(10, 43)
        Me.browseButton.Name = "browseButton"
        Me.browseButton.Size = New System.Drawing.Size(75, 23)
        Me.browseButton.TabIndex = 1
        Me.browseButton.Text = "Browse"
        Me.browseButton.UseVisualStyleBackColor = True
        '
        'fileNameText
        '
        Me.fileNameText.Anchor = CType(((System.Windows.Forms.AnchorStyles.Top Or System.Windows.Forms.AnchorStyles.Left) _
                    Or System.Windows.Forms.AnchorStyles.Right), System.Windows.Forms.AnchorStyles)
        Me.fileNameText.Location = New System.Drawing.Point(95, 45)
        Me.fileNameText.Name = "fileNameText"
        Me.fileNameText.Size = New System.Drawing.Size(395, 20)
        Me.fileNameText.TabIndex = 2
        '
        'infoText
        '
        Me.infoText.Anchor = CType((((System.Windows.Forms.AnchorStyles.Top Or System.Windows.Forms.AnchorStyles.Bottom) _
                    Or System.Windows.Forms.AnchorStyles.Left) _
                    Or System.Windows.Forms.AnchorStyles.Right), System.Windows.Forms.AnchorStyles)
        Me.infoText.Location = New System.Drawing.Point(10, 76)
        Me.infoText.Multiline = True
        Me.infoText.Name = "infoText"
        Me.infoText.ReadOnly = True
        Me.infoText.ScrollBars = System.Windows.Forms.ScrollBars.Vertical
        Me.infoText.Size = New System.Drawing.Size(480, 504)
        Me.infoText.TabIndex = 3
        '
        'Timer1
        '
        Me.Timer1.Interval = 2000
        '
        'tmrReadTimeout
        '
        Me.tmrReadTimeout.Interval = 1000
        Me.tmrReadTimeout.SynchronizingObject = Me
        '
        'frmDisplayLoader
        '
        Me.AutoScaleDimensions = New System.Drawing.SizeF(6.0!, 13.0!)
        Me.AutoScaleMode = System.Windows.Forms.AutoScaleMode.Font
        Me.ClientSize = New System.Drawing.Size(500, 600)
        Me.Controls.Add(Me.infoText)
        Me.Controls.Add(Me.fileNameText)
        Me.Controls.Add(Me.browseButton)
        Me.Controls.Add(Me.updateButton)
        Me.MaximizeBox = False
        Me.MinimizeBox = False
        Me.Name = "frmDisplayLoader"
        Me.StartPosition = System.Windows.Forms.FormStartPosition.Manual
        Me.Text = "Max 5: Display Loader"
        CType(Me.tmrReadTimeout, System.ComponentModel.ISupportInitialize).EndInit()
        Me.ResumeLayout(False)
        Me.PerformLayout()

    End Sub
    Friend WithEvents updateButton As System.Windows.Forms.Button
    Friend WithEvents browseButton As System.Windows.Forms.Button
    Friend WithEvents fileNameText As System.Windows.Forms.TextBox
    Friend WithEvents infoText As System.Windows.Forms.TextBox
    Friend WithEvents Timer1 As System.Windows.Forms.Timer
    Friend WithEvents tmrReadTimeout As System.Timers.Timer
End Class
