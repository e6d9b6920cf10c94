<Global.Microsoft.VisualBasic.CompilerServices.DesignerGenerated()> _
Partial Class frmProgress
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
        Dim resources As System.ComponentModel.ComponentResourceManager = New System.ComponentModel.ComponentResourceManager(GetType(frmProgress))
        Me.pageLabel = New System.Windows.Forms.Label
        Me.myProgressBar = New System.Windows.Forms.ProgressBar
        Me.myCancelButton = New System.Windows.Forms.Button
        Me.SuspendLayout()
        '
        'pageLabel
        '
        Me.pageLabel.AutoSize = True
        Me.pageLabel.Location = New System.Drawing.Point(12, 12)
        Me.pageLabel.Name = "pageLabel"
        Me.pageLabel.Size = New System.Drawing.Size(39, 13)
        Me.pageLabel.TabIndex = 0
        Me.pageLabel.Text = "Label1"
        '
        'myProgressBar
        '
        Me.myProgressBar.Location = New System.Drawing.Point(12, 34)
        Me.myProgressBar.Name = "myProgressBar"
        Me.myProgressBar.Size = New System.Drawing.Size(296, 23)
        Me.myProgressBar.Step = 1
        Me.myProgressBar.TabIndex = 1
        '
        'myCancelButton
        '
        Me.myCancelButton.Location = New System.Drawing.Point(123, 69)
        Me.myCancelButton.Name = "myCancelButton"
        Me.myCancelButton.Size = New System.Drawing.Size(75, 23)
        Me.myCancelButton.TabIndex = 2
        Me.myCancelButton.Text = "Cancel"
        Me.myCancelButton.UseVisualStyleBackColor = True
        '
        'frmProgress
        '
        Me.AutoScaleDimensions = New System.Drawing.SizeF(6.0!, 13.0!)
        Me.AutoScaleMode = System.Windows.Forms.AutoScaleMode.Font
        Me.ClientSize = New System.Drawing.Size(320, 104)
        Me.ControlBox = False
        Me.Controls.Add(Me.myCancelButton)
        Me.Controls.Add(Me.myProgressBar)
        Me.Controls.Add(Me.pageLabel)
        Me.FormBorderStyle = System.Windows.Forms.FormBorderStyle.FixedSingle
        Me.Icon = CType(resources.GetObject("$this.Icon"), System.Drawing.Icon)
        Me.MaximizeBox = False
        Me.MinimizeBox = False
        Me.Name = "frmProgress"
        Me.StartPosition = System.Windows.Forms.FormStartPosition.Manual
        Me.Text = "Downloading Data"
        Me.ResumeLayout(False)
        Me.PerformLayout()

    End Sub
    Friend WithEvents pageLabel As System.Windows.Forms.Label
    Friend WithEvents myProgressBar As System.Windows.Forms.ProgressBar
    Friend WithEvents myCancelButton As System.Windows.Forms.Button
End Class
