''' <summary>
''' Diagnostics window that lays out four outputs in a fixed 21 by 4 grid. It fills the grid from
''' realTimeData while the unit is online, shows dashes otherwise, and keeps its position in
''' saveWindow slot 14.
''' </summary>
Public Class frmAdvancedDiagnostics

    ' flag used to ignore events while the form is setup
    Private setupFlag As Boolean = True

    ' saved window number
    Private windowNumber As Integer

    ' data row definitions
    Private Const DATA_ROW_OUT_1 As Integer = 1
    ''' <summary>
    ''' Each output block is a title row followed by the current, interrupt and limit rows; rows 0,
    ''' 5, 10, 15 and 20 hold no output data.
    ''' </summary>
    Private Const DATA_ROW_OUT_1_CURRENT As Integer = 2
    Private Const DATA_ROW_OUT_1_CURRENT_ISR As Integer = 3
    Private Const DATA_ROW_OUT_1_CURRENT_LIMIT As Integer = 4
    Private Const DATA_ROW_OUT_2 As Integer = 6
    Private Const DATA_ROW_OUT_2_CURRENT As Integer = 7
    Private Const DATA_ROW_OUT_2_CURRENT_ISR As Integer = 8
    Private Const DATA_ROW_OUT_2_CURRENT_LIMIT As Integer = 9
    Private Const DATA_ROW_OUT_3 As Integer = 11
    Private Const DATA_ROW_OUT_3_CURRENT As Integer = 12
    Private Const DATA_ROW_OUT_3_CURRENT_ISR As Integer = 13
    Private Const DATA_ROW_OUT_3_CURRENT_LIMIT As Integer = 14
    Private Const DATA_ROW_OUT_4 As Integer = 16
    Private Const DATA_ROW_OUT_4_CURRENT As Integer = 17
    Private Const DATA_ROW_OUT_4_CURRENT_ISR As Integer = 18
    Private Const DATA_ROW_OUT_4_CURRENT_LIMIT As Integer = 19

    ' constructor - set up the window
    Public Sub New()

        ' this call is required by the Windows Form Designer.
        InitializeComponent()

        ' add any initialization after the InitializeComponent() call.

        ' initialize variables
        Me.Text = "Advanced Diagnostics"
        ' Index into saveWindow, and the value Activated puts in windowWithFocus; both must use
        ' the same number.
        windowNumber = frmAdvancedDiagnosticWindowNumber

        ' initialize form controls
        Me.MaximizeBox = False
        Me.MinimizeBox = False

        ' turn on double buffering
        Me.DoubleBuffered = True

        ' setup form
        setupForm()

        ' used to ignore events while the form is setup
        setupFlag = False
    End Sub

    ' setup form
    Public Sub setupForm()

        ' declare variables
        Dim rowLoop, colLoop As Integer
        ' These totals size the grid so that all 21 rows and 4 columns show without scroll bars.
        Dim totalPixelsHeight, totalPixelsWidth As Integer

        With dataGrid

            ' set number of rows and columns
            .RowCount = 21
            .ColumnCount = 4

            ' row and column buttons invisible
            .RowHeadersVisible = False
            .ColumnHeadersVisible = False

            ' visible
            .Visible = True

            ' hide scroll bars
            .ScrollBars = ScrollBars.None

            ' enabled
            .Enabled = True

            ' allow resize columns
            .AllowUserToResizeColumns = False

            ' allow resize rows
            .AllowUserToResizeRows = False

            ' set read only
            .ReadOnly = True

            ' set default font
            .Font = New Font("Arial", 10, FontStyle.Regular)

            ' determine total grid height
            totalPixelsHeight = 0
            For rowLoop = 0 To .RowCount - 1

                ' set autosize
                .AutoSize = True

                ' determine total pixels in height
                totalPixelsHeight = totalPixelsHeight + .Rows(rowLoop).Height
            Next

            ' set column width
            .Columns(0).Width = 230
            .Columns(1).Width = 80
            .Columns(2).Width = 230
            .Columns(3).Width = 80

            ' determine total grid width
            totalPixelsWidth = 0
            For colLoop = 0 To .ColumnCount - 1
                ' One extra pixel per column for the grid line, so 230 + 80 + 230 + 80 plus 4
                ' gives 624.
                totalPixelsWidth = totalPixelsWidth + .Columns(colLoop).Width + 1
            Next

            ' clear selection
            .ClearSelection()

            ' change size
            .Size = New Point(totalPixelsWidth, totalPixelsHeight)

            ' set column specific cells
            For colLoop = 0 To .ColumnCount - 1
                For rowLoop = 0 To .RowCount - 1
                    .Item(colLoop, rowLoop).Style.Alignment = DataGridViewContentAlignment.MiddleCenter
                    ' F0 shows numeric values rounded to whole numbers; text such as the dashes is
                    ' left as it is.
                    .Item(colLoop, rowLoop).Style.Format = "F0"
                    .Item(colLoop, rowLoop).Style.BackColor = Color.Black
                    .Item(colLoop, rowLoop).Style.ForeColor = Color.White
                    .Item(colLoop, rowLoop).Style.Font = New Font("Arial", 10, FontStyle.Regular)
                    ' Selection colors match the normal ones, so a selected cell looks the same as
                    ' the rest.
                    .Item(colLoop, rowLoop).Style.SelectionBackColor = .Item(colLoop, rowLoop).Style.BackColor
                    .Item(colLoop, rowLoop).Style.SelectionForeColor = .Item(colLoop, rowLoop).Style.ForeColor
                Next
            Next

            ' set header text
            .Item(1, 0).Value = "Units"
            .Item(2, 0).Value = "Bits"

            .Item(0, DATA_ROW_OUT_1).Value = "OUT #1"
            .Item(0, DATA_ROW_OUT_1_CURRENT).Value = "Current"
            ' The trailing space is the only difference from the row above, so both rows read
            ' "Current" on screen.
            .Item(0, DATA_ROW_OUT_1_CURRENT_ISR).Value = "Current "
            .Item(0, DATA_ROW_OUT_1_CURRENT_LIMIT).Value = "Limit"

            .Item(0, DATA_ROW_OUT_2).Value = "OUT #2"
            .Item(0, DATA_ROW_OUT_2_CURRENT).Value = "Current"
            .Item(0, DATA_ROW_OUT_2_CURRENT_ISR).Value = "Current "
            .Item(0, DATA_ROW_OUT_2_CURRENT_LIMIT).Value = "Limit"

            .Item(0, DATA_ROW_OUT_3).Value = "OUT #3"
            .Item(0, DATA_ROW_OUT_3_CURRENT).Value = "Current"
            .Item(0, DATA_ROW_OUT_3_CURRENT_ISR).Value = "Current "
            .Item(0, DATA_ROW_OUT_3_CURRENT_LIMIT).Value = "Limit"

            .Item(0, DATA_ROW_OUT_4).Value = "OUT #4"
            .Item(0, DATA_ROW_OUT_4_CURRENT).Value = "Current"
            .Item(0, DATA_ROW_OUT_4_CURRENT_ISR).Value = "Current "
            .Item(0, DATA_ROW_OUT_4_CURRENT_LIMIT).Value = "Limit"

            ' set units
            For rowLoop = 0 To .RowCount - 1
                ' An empty cell holds Nothing, which VB compares equal to "", so only labelled
                ' rows get dashes. Column 3 is dashed only where column 2 has text, which at this
                ' point is the header row alone.
                If .Item(0, rowLoop).Value <> "" Then .Item(1, rowLoop).Value = "--"
                If .Item(2, rowLoop).Value <> "" Then .Item(3, rowLoop).Value = "--"
            Next

        End With

        ' update form
        updateForm()

        ' move form
        moveForm()

    End Sub

    ' update form
    Public Sub updateForm()

        ' This runs once from setupForm while setupFlag is still True and then does nothing, so
        ' the first dashes come from setupForm itself.
        Dim rowLoop As Integer

        ' check setup flag
        If setupFlag = False Then

            ' use update table
            With dataGrid

                ' check online flag
                If ecuOnline = True Then

                    ' show current status
                    .Item(1, DATA_ROW_OUT_1).Value = " "
                    .Item(1, DATA_ROW_OUT_1_CURRENT).Value = realTimeData.current(0)
                    .Item(2, DATA_ROW_OUT_1_CURRENT).Value = realTimeData.currentBits(0)
                    .Item(1, DATA_ROW_OUT_1_CURRENT_ISR).Value = realTimeData.currentIsr(0)
                    .Item(2, DATA_ROW_OUT_1_CURRENT_ISR).Value = realTimeData.currentIsrBits(0)
                    ' The interrupt sample count goes in column 3 of the interrupt row.
                    .Item(3, DATA_ROW_OUT_1_CURRENT_ISR).Value = realTimeData.isrCount(0)
                    .Item(1, DATA_ROW_OUT_1_CURRENT_LIMIT).Value = realTimeData.currentMax(0)

                    ' A blank replaces the dashes on each output title row once the unit is
                    ' online.
                    .Item(1, DATA_ROW_OUT_2).Value = " "
                    .Item(1, DATA_ROW_OUT_2_CURRENT).Value = realTimeData.current(1)
                    .Item(2, DATA_ROW_OUT_2_CURRENT).Value = realTimeData.currentBits(1)
                    .Item(1, DATA_ROW_OUT_2_CURRENT_ISR).Value = realTimeData.currentIsr(1)
                    .Item(2, DATA_ROW_OUT_2_CURRENT_ISR).Value = realTimeData.currentIsrBits(1)
                    .Item(3, DATA_ROW_OUT_2_CURRENT_ISR).Value = realTimeData.isrCount(1)
                    .Item(1, DATA_ROW_OUT_2_CURRENT_LIMIT).Value = realTimeData.currentMax(1)

                    .Item(1, DATA_ROW_OUT_3).Value = " "
                    .Item(1, DATA_ROW_OUT_3_CURRENT).Value = realTimeData.current(2)
                    .Item(2, DATA_ROW_OUT_3_CURRENT).Value = realTimeData.currentBits(2)
                    .Item(1, DATA_ROW_OUT_3_CURRENT_ISR).Value = realTimeData.currentIsr(2)
                    .Item(2, DATA_ROW_OUT_3_CURRENT_ISR).Value = realTimeData.currentIsrBits(2)
                    .Item(3, DATA_ROW_OUT_3_CURRENT_ISR).Value = realTimeData.isrCount(2)
                    .Item(1, DATA_ROW_OUT_3_CURRENT_LIMIT).Value = realTimeData.currentMax(2)

                    .Item(1, DATA_ROW_OUT_4).Value = " "
                    .Item(1, DATA_ROW_OUT_4_CURRENT).Value = realTimeData.current(3)
                    .Item(2, DATA_ROW_OUT_4_CURRENT).Value = realTimeData.currentBits(3)
                    .Item(1, DATA_ROW_OUT_4_CURRENT_ISR).Value = realTimeData.currentIsr(3)
                    .Item(2, DATA_ROW_OUT_4_CURRENT_ISR).Value = realTimeData.currentIsrBits(3)
                    .Item(3, DATA_ROW_OUT_4_CURRENT_ISR).Value = realTimeData.isrCount(3)
                    .Item(1, DATA_ROW_OUT_4_CURRENT_LIMIT).Value = realTimeData.currentMax(3)

                Else

                    ' show no status
                    For rowLoop = 0 To .RowCount - 1
                        ' After the unit has been online, column 2 holds bits values, numbers that
                        ' are compared as text, so column 3 of those rows is dashed too; column 2
                        ' keeps its last value.
                        If .Item(0, rowLoop).Value <> "" Then
                            .Item(1, rowLoop).Value = "--"
                            .Item(1, rowLoop).Style.BackColor = Color.Black
                            .Item(1, rowLoop).Style.ForeColor = Color.White
                        End If
                        If CStr(.Item(2, rowLoop).Value) <> "" Then
                            .Item(3, rowLoop).Value = "--"
                            .Item(3, rowLoop).Style.BackColor = Color.Black
                            .Item(3, rowLoop).Style.ForeColor = Color.White
                        End If
                    Next

                End If
            End With

        End If
    End Sub

    ' move form
    Private Sub moveForm()

    End Sub

    ' activated - got focus
    Private Sub frmStage_Activated(ByVal sender As Object, ByVal e As System.EventArgs) Handles Me.Activated
        ' Same number as windowNumber; Deactivate sets it back to 0.
        windowWithFocus = frmAdvancedDiagnosticWindowNumber
    End Sub

    ' deactivated - lost focus
    Private Sub frmStage_Deactivate(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles MyBase.Deactivate
        windowWithFocus = 0
    End Sub

    ' form closing
    Private Sub frmStage_FormClosing(ByVal sender As Object, ByVal e As System.Windows.Forms.FormClosingEventArgs) Handles Me.FormClosing

        ' check if the close was initiated by clicking on the [x] box
        If (e.CloseReason = CloseReason.UserClosing) Then

            ' set window open state to false
            saveWindow(windowNumber).open = False
        End If

        ' save current window state
        saveWindow(windowNumber).windowState = Me.WindowState

        ' check if closing is prevented at this point
        If overrideDisposeFlag = True Then

            ' cancel the close and set form as not visible
            e.Cancel = True
            ' A user close clears the open flag and other close reasons leave it as it was. Hiding
            ' instead of closing keeps this instance, so setupWindow can show it again.
            Me.Visible = False
        End If
    End Sub

    ' setup form window size/position
    Public Sub setupWindow()

        ' set window state flag to open
        saveWindow(windowNumber).open = True

        ' check if window is in normal mode
        If Me.WindowState = FormWindowState.Normal Then

            ' set up size and position per saved data
            Me.Top = saveWindow(windowNumber).top
            ' Position is applied while the state is still Normal and the saved state is set
            ' afterwards, so a maximized window restores to this spot.
            Me.Left = saveWindow(windowNumber).left
            ' The size is fixed rather than taken from the saved width and height; 625 leaves room
            ' for the 624-pixel grid.
            Me.ClientSize = New Point(625, 470)
        End If

        ' set up window state per saved data
        Me.WindowState = saveWindow(windowNumber).windowState

        ' display window
        Me.Visible = True
    End Sub

    ' save form window size/position
    Public Sub SaveFormPosition()

        ' check if window is in normal mode
        If Me.WindowState = FormWindowState.Normal Then

            ' save current size and position
            saveWindow(windowNumber).top = Me.Top
            ' Only Normal bounds are saved, so a maximized or minimized form does not overwrite
            ' the restore position.
            saveWindow(windowNumber).left = Me.Left
            saveWindow(windowNumber).width = Me.Width
            saveWindow(windowNumber).height = Me.Height
        End If
    End Sub

    ' resized
    Private Sub frmData_Resize(ByVal sender As Object, ByVal e As System.EventArgs) Handles MyBase.Resize
        moveForm()
    End Sub

    ' end of resize operation
    Private Sub frmStage_ResizeEnd(ByVal sender As Object, ByVal e As System.EventArgs) Handles Me.ResizeEnd

        ' save form window position
        SaveFormPosition()

        ' refresh form
        Me.Refresh()
    End Sub

End Class
