' Builds a fixed-size About dialog whose version, hardware and bootloader lines come from shared
' values. It also adds an OK button in code and a link-style label that opens the website in the
' default browser. The constructor fills the labels through setupwindow and then records Label4's
' colours for the hover and leave handlers. The Load handler stacks the labels under the picture
' box and sizes the form to fit.
Imports System.Windows.Forms
Public Class frmAbout
    Dim foreColorSave As Color, backColorSave As Color
    Dim myButton As Button
    Sub New()

        ' This call is required by the Windows Form Designer.
        InitializeComponent()

        ' Add any initialization after the InitializeComponent() call.
        Call setupwindow()
        ' Saved after setupwindow, so MouseLeave restores the colours the label has once setup is
        ' done.
        foreColorSave = Label4.ForeColor()
        backColorSave = Label4.BackColor()
    End Sub
    Private Sub setupwindow()
        Me.MaximizeBox = False
        Me.MinimizeBox = False
        Me.Text = "About"
        Me.StartPosition = FormStartPosition.CenterParent
        Me.FormBorderStyle = FormBorderStyle.Fixed3D
        myButton = New Button
        Me.Controls.Add(myButton)
        myButton.Text = "Ok"
        myButton.Visible = True
        AddHandler myButton.Click, AddressOf myButton_Click

        If True Then
            Me.Label2.Text = "Version: " & versionMajor.ToString("F0") & "." & padZeros(versionMinor, 2)
        Else
            Me.Label2.Text = "Version: " & versionMajor.ToString("F0") & "." & padZeros(versionMinor, 2) & "." & padZeros(versionBuild, 2)
        End If

        Me.Label3.Text = "Designed and developed for Contoso Motorsport by: Fabrikam Systems Inc."
        Me.Label3.Visible = False
        Me.Label4.Text = "www.contoso-motorsport.example"
        Label4.Font = New Drawing.Font("Microsoft Sans Serif", 8.25, FontStyle.Underline)
        ' The hardware revision is shown only when both build date entries are nonzero; otherwise
        ' Label1 and Label5 are blanked rather than hidden.
        If buildDate(0) <> 0 And buildDate(1) <> 0 Then
            Me.Label5.Visible = False
            Me.Label1.Visible = True
            Me.Label1.Text = "Hardware Rev Level: " & hardwareRevLevel
        Else
            Me.Label5.Text = ""
            Me.Label1.Text = ""
        End If
        ' A zero major bootloader number is treated as no bootloader version, so the line is left
        ' empty.
        If bootLoader(0) <> 0 Then
            Me.Label6.Text = "BootLoader Version: " & bootLoader(0) & "." & padZeros(bootLoader(1), 2) & "." & padZeros(bootLoader(2), 2)
            Me.Label6.Visible = True
        Else
            Me.Label6.Text = ""
        End If

    End Sub
    Private Sub myButton_Click(sender As Object, e As System.EventArgs)
        Me.Close()
    End Sub

    Private Sub frmAbout_Load(sender As Object, e As System.EventArgs) Handles MyBase.Load
        ' Each label is placed 10 pixels below the one above, so blanked labels still keep their
        ' slot; the hidden Label3 shares Label4's position.
        Me.Label2.Location = New Point(5 + 5, myPictureBox.Bottom + 10)
        Me.Label3.Location = New Point(10, Label2.Bottom + 10)
        Me.Label4.Location = New Point(10, Label2.Bottom + 10)
        Me.Label1.Location = New Point(10, Label4.Bottom + 10)
        Me.Label6.Location = New Point(10, Label1.Bottom + 10)
        ' The form's width is set from the picture box, so centring the button on that width
        ' centres it on the form.
        myButton.Location = New Point((myPictureBox.Width - myButton.Width) / 2, Label6.Bottom + 20)
        Me.ClientSize = New Point(myPictureBox.Width, myButton.Bottom + 10)
    End Sub


    Private Sub Label4_Click(sender As Object, e As System.EventArgs) Handles Label4.Click
        System.Diagnostics.Process.Start("http://www.contoso-motorsport.example/")

    End Sub

    Private Sub Label4_MouseHover(sender As Object, e As System.EventArgs) Handles Label4.MouseHover
        Label4.ForeColor = Color.Red
    End Sub

    Private Sub Label4_MouseLeave(sender As Object, e As System.EventArgs) Handles Label4.MouseLeave
        Label4.ForeColor = foreColorSave
        Label4.BackColor = backColorSave
    End Sub
End Class
