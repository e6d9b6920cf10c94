' Builds an advanced settings grid with 19 rows, one per data channel, each holding a colour
' button, an auto-rescale checkbox and a show-limits checkbox. setupWindow creates the controls
' from the shared colour and flag arrays and the channel data. moveForm then lays them out in
' three columns under the title labels. Each control's handler writes a change straight back into
' the shared array, at the row index stored in its Tag.
Imports System.Windows.Forms


Public Class frmAdvanced
    ''' <summary>
    ''' Array bounds are upper indexes, so there are 3 title labels and 19 entries per row array, 0
    ''' to 18. The shared lineColor, lineRescaleFlag, lineShowLimitsFlag and dataAcqData.y arrays
    ''' must hold at least that many.
    ''' </summary>
    Dim titleLabel(2) As Label
    Dim rescaleCheck(18) As CheckBox
    Dim colorButton(18) As Button
    Dim limitsCheck(18) As CheckBox
    Sub New()

        ' This call is required by the Windows Form Designer.
        InitializeComponent()

        ' Add any initialization after the InitializeComponent() call.
        Me.Text = "Advanced Settings"
        ' A width of 250 fits the three columns and their gaps: 10 + 100 + 10 + 60 + 10 + 60.
        Me.ClientSize = New System.Drawing.Point(250, 560)

        Call setupWindow()
        Call moveForm()

    End Sub
    Private Sub setupWindow()
        Dim i As Integer
        Dim width0 As Integer
        Dim width1 As Integer
        Dim width2 As Integer
        width0 = 100
        width1 = 60
        width2 = 60

        For i = 0 To UBound(titleLabel)
            titleLabel(i) = New Label
            Me.Controls.Add(titleLabel(i))
            With titleLabel(i)
                .AutoSize = False
                .TextAlign = ContentAlignment.MiddleCenter
            End With
        Next i
        titleLabel(0).Text = "Line" & vbCrLf & "Color"
        titleLabel(0).Width = width0
        titleLabel(0).Height = 60
        titleLabel(1).Text = "Auto" & vbCrLf & "Rescale"
        titleLabel(1).Width = width1
        titleLabel(1).Height = 60
        titleLabel(2).Text = "Show" & vbCrLf & " Limits" & vbCrLf & " (dotted)"
        titleLabel(2).Width = width2
        titleLabel(2).Height = 60

        For i = 0 To UBound(rescaleCheck)
            rescaleCheck(i) = New CheckBox
            Me.Controls.Add(rescaleCheck(i))
            With rescaleCheck(i)
                .Width = width1
                .Text = ""
                ' Checked is set before the handler is attached, so loading the stored value does
                ' not trigger a write-back.
                .Checked = lineRescaleFlag(i)
                .Tag = i
                AddHandler .CheckedChanged, AddressOf rescaleCheck_CheckChanged
            End With
        Next i

        For i = 0 To UBound(limitsCheck)
            limitsCheck(i) = New CheckBox
            Me.Controls.Add(limitsCheck(i))
            With limitsCheck(i)
                .Width = width2
                .Text = ""
                .Checked = lineShowLimitsFlag(i)
                .Tag = i
                AddHandler .CheckedChanged, AddressOf limitsCheck_CheckChanged
                ' The limits box is shown only for channels that define at least one limit; a
                ' hidden box still keeps its stored flag.
                If dataAcqData.y(i).numLimits > 0 Then
                    .Visible = True
                Else
                    .Visible = False
                End If
            End With
        Next i

        For i = 0 To UBound(colorButton)
            colorButton(i) = New Button
            Me.Controls.Add(colorButton(i))
            With colorButton(i)
                .Text = dataAcqData.y(i).text
                .Width = width0
                .BackColor = lineColor(i)
                .Tag = i
                AddHandler .Click, AddressOf colorButtonClick
            End With
        Next i
    End Sub
    Private Sub moveForm()
        Dim i As Integer
        Dim offset As Integer

        titleLabel(0).Location = New Point(10, 10)
        titleLabel(1).Location = New Point(titleLabel(0).Right + 10, 10)
        titleLabel(2).Location = New Point(titleLabel(1).Right + 10, 10)

        ' Buttons stack down the first column 2 pixels apart. Each row's checkboxes take their
        ' vertical position from that row's button, so buttons must be placed first.
        colorButton(0).Location = New Point(titleLabel(0).Left, titleLabel(2).Bottom)
        For i = 1 To UBound(colorButton)
            colorButton(i).Location = New Point(titleLabel(0).Left, colorButton(i - 1).Bottom + 2)
        Next i

        ' With a 60-pixel column the offset is 60 / 2 - 5 = 25, which puts each box near the
        ' middle of its column.
        offset = titleLabel(1).Width() / 2 - 5
        For i = 0 To UBound(rescaleCheck)
            rescaleCheck(i).Location = New Point(titleLabel(1).Left + offset, colorButton(i).Top + 4)
        Next i

        offset = titleLabel(2).Width() / 2 - 5
        For i = 0 To UBound(limitsCheck)
            limitsCheck(i).Location = New Point(titleLabel(2).Left + offset, rescaleCheck(i).Top)
        Next i

    End Sub
    ''' <summary>
    ''' Returns the chosen colour, or the input unchanged when the dialog is cancelled, so the
    ''' caller can assign the result either way. Using disposes the dialog on both paths.
    ''' </summary>
    Private Function pickColor(ByVal inColor As Color) As Color
        Using myColorDialog As New ColorDialog
            myColorDialog.Color = inColor
            If myColorDialog.ShowDialog() = Windows.Forms.DialogResult.OK Then
                Return myColorDialog.Color
            Else : Return inColor
            End If
        End Using

    End Function
    Private Sub colorButtonClick(ByVal sender As System.Object, ByVal e As System.EventArgs)
        Dim index As Integer
        ' Tag holds the row index set at creation, so one handler serves every button and updates
        ' both the button and the shared colour.
        index = CType(sender, Button).Tag
        colorButton(index).BackColor = pickColor(colorButton(index).BackColor)
        lineColor(index) = colorButton(index).BackColor
    End Sub


    Private Sub frmAdvanced_Resize(ByVal sender As Object, ByVal e As System.EventArgs) Handles Me.Resize

    End Sub

    Private Sub rescaleCheck_CheckChanged(ByVal sender As Object, ByVal e As System.EventArgs)
        Dim index As Integer
        index = CType(sender, CheckBox).Tag
        ' Changes go into the shared flag array at once; this form has no cancel step that would
        ' undo them.
        lineRescaleFlag(index) = rescaleCheck(index).Checked
    End Sub
    Private Sub limitsCheck_CheckChanged(ByVal sender As Object, ByVal e As System.EventArgs)
        Dim index As Integer
        index = CType(sender, CheckBox).Tag
        ' Same pattern as the rescale handler, writing into the show-limits flags for the row held
        ' in Tag.
        lineShowLimitsFlag(index) = limitsCheck(index).Checked
    End Sub
End Class
