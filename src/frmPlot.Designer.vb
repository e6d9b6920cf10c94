<Global.Microsoft.VisualBasic.CompilerServices.DesignerGenerated()> _
Partial Class frmPlot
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
        Dim resources As System.ComponentModel.ComponentResourceManager = New System.ComponentModel.ComponentResourceManager(GetType(frmPlot))
        Me.ContextMenuStrip1 = New System.Windows.Forms.ContextMenuStrip(Me.components)
        Me.menuZoomIn = New System.Windows.Forms.ToolStripMenuItem
        Me.menuZoomOut = New System.Windows.Forms.ToolStripMenuItem
        Me.menuZoomReset = New System.Windows.Forms.ToolStripMenuItem
        Me.menuAdvanced = New System.Windows.Forms.ToolStripMenuItem
        Me.menuMatchScale = New System.Windows.Forms.ToolStripMenuItem
        Me.menuExportData = New System.Windows.Forms.ToolStripMenuItem
        Me.ContextMenuStrip1.SuspendLayout()
        Me.SuspendLayout()
        '
        'ContextMenuStrip1
        '
        Me.ContextMenuStrip1.Items.AddRange(New System.Windows.Forms.ToolStripItem() {Me.menuZoomIn, Me.menuZoomOut, Me.menuZoomReset, Me.menuAdvanced, Me.menuMatchScale, Me.menuExportData})
        Me.ContextMenuStrip1.Name = "ContextMenuStrip1"
        Me.ContextMenuStrip1.Size = New System.Drawing.Size(139, 136)
        '
        'menuZoomIn
        '
        Me.menuZoomIn.Name = "menuZoomIn"
        Me.menuZoomIn.Size = New System.Drawing.Size(138, 22)
        Me.menuZoomIn.Text = "Zoom In"
        '
        'menuZoomOut
        '
        Me.menuZoomOut.Name = "menuZoomOut"
        Me.menuZoomOut.Size = New System.Drawing.Size(138, 22)
        Me.menuZoomOut.Text = "Zoom Out"
        '
        'menuZoomReset
        '
        Me.menuZoomReset.Name = "menuZoomReset"
        Me.menuZoomReset.Size = New System.Drawing.Size(138, 22)
        Me.menuZoomReset.Text = "Zoom Reset"
        '
        'menuAdvanced
        '
        Me.menuAdvanced.Name = "menuAdvanced"
        Me.menuAdvanced.Size = New System.Drawing.Size(138, 22)
        Me.menuAdvanced.Text = "Advanced"
        '
        'menuMatchScale
        '
        Me.menuMatchScale.Name = "menuMatchScale"
        Me.menuMatchScale.Size = New System.Drawing.Size(138, 22)
        Me.menuMatchScale.Text = "Match Scale"
        '
        'menuExportData
        '
        Me.menuExportData.Name = "menuExportData"
        Me.menuExportData.Size = New System.Drawing.Size(138, 22)
        Me.menuExportData.Text = "Export Data"
        '
        'frmPlot
        '
        Me.AutoScaleDimensions = New System.Drawing.SizeF(6.0!, 13.0!)
        Me.AutoScaleMode = System.Windows.Forms.AutoScaleMode.Font
        Me.BackColor = System.Drawing.SystemColors.Control
        Me.ClientSize = New System.Drawing.Size(284, 261)
        Me.ContextMenuStrip = Me.ContextMenuStrip1
        Me.Icon = CType(resources.GetObject("$this.Icon"), System.Drawing.Icon)
        Me.MaximizeBox = False
        Me.MinimizeBox = False
        Me.Name = "frmPlot"
        Me.StartPosition = System.Windows.Forms.FormStartPosition.Manual
        Me.Text = "frmPlot"
        Me.ContextMenuStrip1.ResumeLayout(False)
        Me.ResumeLayout(False)

    End Sub
    Friend WithEvents ContextMenuStrip1 As System.Windows.Forms.ContextMenuStrip
    Friend WithEvents menuZoomIn As System.Windows.Forms.ToolStripMenuItem
    Friend WithEvents menuZoomOut As System.Windows.Forms.ToolStripMenuItem
    Friend WithEvents menuZoomReset As System.Windows.Forms.ToolStripMenuItem
    Friend WithEvents menuAdvanced As System.Windows.Forms.ToolStripMenuItem
    Friend WithEvents menuMatchScale As System.Windows.Forms.ToolStripMenuItem
    Friend WithEvents menuExportData As System.Windows.Forms.ToolStripMenuItem
End Class
