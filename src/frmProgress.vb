Public Class frmProgress
    ''' <summary>
    ''' frmDataAcqSetup.getTheFile reads the pages from startPage up to, but not including,
    ''' endPage, and calls updateValue once after each page.
    ''' </summary>
    Dim pageCount As Integer
    Dim pagesRead As Integer

    Public Sub setupWindow(ByVal startPage As Integer, ByVal endPage As Integer)
        pageCount = endPage - startPage
        pagesRead = 0
        myProgressBar.Maximum = pageCount
        myCancelButton.Enabled = True
        Call showValue()
        Me.ClientSize = New Size(myProgressBar.Right + 12, myCancelButton.Bottom + 12)
        ' Both are children of frmMain, so the box is centred over the data acquisition window.
        Me.Location = New Point(frmDataAcqSetup.Left + (frmDataAcqSetup.Width - Me.Width) / 2, _
                                frmDataAcqSetup.Top + (frmDataAcqSetup.Height - Me.Height) / 2)
        Me.BringToFront()
    End Sub

    Public Sub updateValue()
        pagesRead = pagesRead + 1
        Call showValue()
    End Sub

    Private Sub showValue()
        myProgressBar.Value = Math.Min(pagesRead, myProgressBar.Maximum)
        pageLabel.Text = "Page " & pagesRead & " of " & pageCount
    End Sub

    Private Sub myCancelButton_Click(ByVal sender As Object, ByVal e As System.EventArgs) Handles myCancelButton.Click
        ' The download loop checks the cancel flag between pages.
        frmDataAcqSetup.fileDownLoadCancel()
        myCancelButton.Enabled = False
    End Sub
End Class
