''' <summary>
''' Lets the user edit the heater settings held in engineData: an enable checkbox, a pressure
''' setpoint and an override input channel, each change being sent out through com.writeWheelie. The
''' Load handler builds the controls in setupForm, and SetupWindow then restores the saved window
''' slot, fills the controls through setupFrame and loadData, and lays them out with moveForm.
''' setupFlag is True while controls are built or filled, so the change handlers write nothing and
''' moveForm does nothing during that time. updateForm is called from outside to refresh the three
''' live readout labels, and the window's position and state go back into frmGlobal.saveWindow on
''' resize end and on close.
''' </summary>
Public Class frmHeaterControl

    Private windowNumber As Integer
    ''' <summary>
    ''' Starts True so that Resize events raised while the designer code runs in New skip moveForm
    ''' before the controls exist.
    ''' </summary>
    Private setupFlag As Boolean = True

    Private myEnable As CheckBox
    ''' <summary>
    ''' Five labels, indexes 0 to 4: 0 and 1 are fixed captions and 2 to 4 are the live readouts
    ''' written by updateForm.
    ''' </summary>
    Private myLabel(4) As Label
    Private myText As MyTextBox
    Private myCombo As MyComboBox

    Public Sub New()
        ' This call is required by the Windows Form Designer.
        InitializeComponent()
        Me.Text = "Heater Control"
        ' Index into frmGlobal.saveWindow; frmActivated uses the same number.
        windowNumber = frmHeaterControlWindowNumber 'reference to the frmGlobal list of windows
        ' The 1 converts to True.
        Me.DoubleBuffered = 1
    End Sub

    Private Sub frmActivated(ByVal sender As Object, ByVal e As System.EventArgs) Handles Me.Activated
        frmGlobal.windowWithFocus = frmHeaterControlWindowNumber
    End Sub

    Private Sub frmDeactivate(ByVal sender As Object, ByVal e As System.EventArgs) Handles Me.Deactivate
        frmGlobal.windowWithFocus = 0 'we are not sure who has the focus
    End Sub

    Private Sub frmFormClosing(ByVal sender As Object, ByVal e As System.Windows.Forms.FormClosingEventArgs) Handles Me.FormClosing
        If e.CloseReason = CloseReason.UserClosing Then
            'this means that the close form came from the user not being able to shut off the form or some other event
            frmGlobal.saveWindow(windowNumber).open = False 'this form is no longer opened
        End If
        ' The window state is saved on every close reason, not only on a user close.
        frmGlobal.saveWindow(windowNumber).windowState = CInt(Me.WindowState)
        ' With the override flag set the close is cancelled and the form is only hidden, so the
        ' same instance and its controls stay alive for later reuse.
        If frmGlobal.overrideDisposeFlag = True Then 'the user wants to close the program
            e.Cancel = True 'only the user should close the form
            Me.Visible = False 'make it invisible instead
        End If
    End Sub

    Public Sub SetupWindow()
        frmGlobal.saveWindow(windowNumber).open = True 'this form is now opened
        ' The saved position is applied only in the Normal state, and before WindowState is
        ' restored, so a minimized or maximized window keeps its normal bounds.
        If Me.WindowState = FormWindowState.Normal Then
            Me.Top = frmGlobal.saveWindow(windowNumber).top
            Me.Left = frmGlobal.saveWindow(windowNumber).left
            Me.ClientSize = New Point(250, 180) 'width/ height
        End If
        Me.WindowState = CType(frmGlobal.saveWindow(windowNumber).windowState, FormWindowState)
        Me.Visible = True
        ' Setting the checkbox and combo inside loadData raises their change events; the flag
        ' keeps those handlers from writing back.
        setupFlag = True
        setupFrame()
        setupFlag = False
        ' Runs after the flag is cleared, because moveForm does nothing while setupFlag is True.
        moveForm()
    End Sub

    Public Sub SaveFormPosition()
        'called when exiting the program to get the last state of the windows (open/closed/location)
        If Me.WindowState = FormWindowState.Normal Then
            'only save the position of the form if it is in the normal windows state
            frmGlobal.saveWindow(windowNumber).top = Me.Top
            frmGlobal.saveWindow(windowNumber).left = Me.Left
            frmGlobal.saveWindow(windowNumber).width = Me.Width
            frmGlobal.saveWindow(windowNumber).height = Me.Height
        End If
    End Sub

    Private Sub frm_Load(ByVal sender As Object, ByVal e As System.EventArgs) Handles Me.Load
        'setup the form when loaded
        setupFlag = True
        setupForm()
        setupFlag = False
    End Sub

    Private Sub moveForm()
        If setupFlag = False Then
            myEnable.Location = New Point(10, 20)
            ' Labels stack below the checkbox with a 15 px gap for labels 0 to 2 and a tighter 5
            ' px gap for labels 3 and 4; AutoSize gives each Bottom its real text height.
            myLabel(0).Location = New Point(10, myEnable.Bottom + 15)
            myLabel(1).Location = New Point(10, myLabel(0).Bottom + 15)
            myLabel(2).Location = New Point(10, myLabel(1).Bottom + 15)
            myLabel(3).Location = New Point(10, myLabel(2).Bottom + 5)
            myLabel(4).Location = New Point(10, myLabel(3).Bottom + 5)

            ' The text box and combo sit in a column at x 130, 2 px above their caption labels 0
            ' and 1.
            myText.Location = New Point(130, myLabel(0).Top - 2)
            myCombo.Location = New Point(130, myLabel(1).Top - 2)
        End If
    End Sub

    '*******************************************************************************************************
    'form specific utility routines
    '*******************************************************************************************************

    Private Sub setupFrame()
        Me.Text = "Heater Control"
        loadData()
    End Sub

    Private Sub loadData()
        ' Any positive value counts as enabled, not only 1.
        If engineData.heaterEnable > 0 Then
            myEnable.Checked = True
        Else
            myEnable.Checked = False
        End If
        myText.Text = engineData.heaterPressureSetpoint.ToString("F0")
        ' The combo items are built from inputChannelArray in order, so the channel number is used
        ' directly as the item index; an index past the end falls back to item 0 and shows an
        ' error.
        If engineData.heaterEnableChannel <= UBound(frmGlobal.inputChannelArray) Then
            myCombo.SelectedIndex = engineData.heaterEnableChannel
        Else
            myCombo.SelectedIndex = 0
            frmMain.myMsgBox("Heater Control: Data Error!", myMsgBoxType.Critical)
        End If

        setupEnables()
    End Sub

    Private Sub setupForm()

        myEnable = New CheckBox
        Me.Controls.Add(myEnable)
        With myEnable
            .Text = "Enable"
            AddHandler .CheckedChanged, AddressOf myEnableCheckChanged
        End With

        Dim w As Integer
        For w = 0 To UBound(myLabel)
            myLabel(w) = New Label
            Me.Controls.Add(myLabel(w))
            ' Needed so each label's Bottom, which moveForm stacks on, follows its text.
            myLabel(w).AutoSize = True
        Next w
 
        myText = New MyTextBox
        Me.Controls.Add(myText)
        With myText
            .myFormat = "F0"
            .myMaxValue = 1500
            .myMinValue = 0
            .Width = 100
            .TextAlign = HorizontalAlignment.Center
            AddHandler .LostFocus, AddressOf myTextLostFocus
        End With

        myLabel(0).Text = "Desired Pressure"
        myLabel(1).Text = "Heater Override Input"

        myCombo = New MyComboBox
        Me.Controls.Add(myCombo)
        With myCombo
            .Width = 100
            .Items.Clear()
            .MyFormatFlag = TextFormatFlags.HorizontalCenter
            ' Keeps item order equal to the channel numbering, so SelectedIndex and
            ' heaterEnableChannel can be copied to each other directly.
            For w = 0 To UBound(inputChannelArray)
                .Items.Add(inputChannelArray(w))
            Next
            AddHandler .SelectedIndexChanged, AddressOf myComboSelectedIndexChanged
        End With

        setupEnables()

    End Sub

    Public Sub updateForm()
        'called periodically to update form real time items only
        Dim pNumber As Integer
        If engineData.heaterEnable > 0 Then
            If engineData.pressureEnable > 0 Then
                Select Case engineData.heaterEnableChannel
                    ' With no override input there is no enable voltage to show, so label 3 shows
                    ' current, and pNumber 99 skips the shared three-line block below.
                    Case Is = INPUT_CHANNEL_NOT_USED
                        myLabel(2).Text = "Pressure " & realTimeData.pressure.cal.ToString("F0") 'places the reading into the voltage units text box
                        myLabel(3).Text = "Current " & realTimeData.hearterCurrentUnits.ToString("F1") & " amps"
                        myLabel(4).Text = ""
                        pNumber = 99
                    ' Channels pair up onto userAnalog indexes: A1 and A2 give 0, B1 and B2 give
                    ' 1, C1 and C2 give 2; for example C2 shows userAnalog(2).volts.
                    Case Is = INPUT_CHANNEL_A1
                        pNumber = 0
                    Case Is = INPUT_CHANNEL_A2
                        pNumber = 0
                    Case Is = INPUT_CHANNEL_B1
                        pNumber = 1
                    Case Is = INPUT_CHANNEL_B2
                        pNumber = 1
                    Case Is = INPUT_CHANNEL_C1
                        pNumber = 2
                    Case Is = INPUT_CHANNEL_C2
                        pNumber = 2
                    Case Else
                        ' Only label 2 is written here, so labels 3 and 4 keep whatever text they
                        ' had before.
                        myLabel(2).Text = "Unknown"
                        pNumber = 99
                End Select
                If pNumber <> 99 Then
                    myLabel(2).Text = "Pressure " & realTimeData.pressure.cal.ToString("F0") & " psi"
                    myLabel(3).Text = "Enable  " & realTimeData.userAnalog(pNumber).volts.ToString("F2") & " volts"
                    myLabel(4).Text = "Current " & realTimeData.hearterCurrentUnits.ToString("F1") & " amps"
                End If
            Else 'no pressure sensor defined
                ' The heater is enabled but pressureEnable is 0, so there is no pressure reading
                ' to show.
                myLabel(2).Text = "Please Define a Pressure Sensor!"
                myLabel(3).Text = ""
                myLabel(4).Text = ""
            End If
        Else 'heater not used.  
            myLabel(2).Text = ""
            myLabel(3).Text = ""
            myLabel(4).Text = ""
        End If

    End Sub

    '*******************************************************************************************************
    'form specific resize routines
    '*******************************************************************************************************

    Private Sub frm_Resize(ByVal sender As Object, ByVal e As System.EventArgs) Handles Me.Resize
        If setupFlag = False Then
            moveForm()
        End If
    End Sub

    Private Sub frm_ResizeEnd(ByVal sender As Object, ByVal e As System.EventArgs) Handles Me.ResizeEnd
        ' Saves position and size after every user move or resize, not just at program exit.
        SaveFormPosition()
    End Sub

    '*******************************************************************************************************
    'form specific control routines 
    '*******************************************************************************************************

    Private Sub setupEnables()
        Dim mEnable As Boolean
        ' Uses the same positive-means-enabled rule as loadData, so the control enables match the
        ' checkbox.
        If engineData.heaterEnable > 0 Then mEnable = True Else mEnable = False
        Dim w As Integer
        For w = 0 To UBound(myLabel)
            myLabel(w).Enabled = mEnable
        Next w
        myText.Enabled = mEnable
        myCombo.Enabled = mEnable
    End Sub

    Private Sub myEnableCheckChanged(ByVal sender As Object, ByVal e As System.EventArgs)
        If setupFlag = False Then
            Dim newValue As Byte
            ' Writes happen only when the 0/1 value differs from engineData; for example,
            ' heaterEnable 2 with the box checked gives 1, which differs, so 1 is stored and sent.
            If myEnable.Checked = True Then newValue = 1 Else newValue = 0
            If newValue <> engineData.heaterEnable Then
                engineData.heaterEnable = newValue
                com.writeWheelie() 'updates the Max5 with the new data
                setupEnables()  'changes the enables on the form
                ' The data form is refreshed only when it is shown.
                If frmData.Visible = True Then
                    frmData.updateForm()
                    frmData.updateDigital()
                End If
            End If
        End If
    End Sub

    Private Sub myComboSelectedIndexChanged(ByVal sender As Object, ByVal e As System.EventArgs)
        If setupFlag = False Then
            Dim newValue As Integer = myCombo.SelectedIndex
            If engineData.heaterEnableChannel <> newValue Then
                ' Only a real change is stored and sent; reselecting the same channel does
                ' nothing.
                engineData.heaterEnableChannel = CByte(newValue) 'changes the data structure
                com.writeWheelie() 'updates the Max5 with the new data
            End If
        End If
    End Sub

    Private Sub myTextLostFocus(ByVal sender As Object, ByVal e As System.EventArgs)
        Dim txtBox As MyTextBox = CType(sender, MyTextBox)
        ' The value is read before the setupFlag check, but it is used only when setup is not
        ' running.
        Dim newValue As Single = txtBox.myValue
        If setupFlag = False Then
            If newValue <> engineData.heaterPressureSetpoint Then
                ' CShort rounds to the nearest whole number, with halves going to the even
                ' neighbour, so 100.5 is stored as 100.
                engineData.heaterPressureSetpoint = CShort(newValue)
                ' Reloads the controls so the text box shows the stored whole number; the checkbox
                ' and combo get values equal to engineData, so their handlers send nothing.
                loadData()
                com.writeWheelie() 'updates the Max5 with the new data
            End If
        End If
    End Sub

   End Class
