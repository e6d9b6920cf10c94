<Assembly: CollectionBehavior(DisableTestParallelization:=True)>

Public Class StartTests

    <Fact>
    Public Sub MainWindowStartsWithDriverAndMenus()
        Dim main As New frmMain()
        Assert.True(frmGlobal.usbDriverLoadedFlag)
        Dim menus = main.Controls.OfType(Of MenuStrip)().Single()
        ' Ampersand mnemonic markers are stripped from the menu texts before they are compared.
        Dim names = menus.Items.Cast(Of ToolStripItem)().Select(Function(m) m.Text.Replace("&", "")).ToList()
        ' Take(6) checks only the first six top-level menus in order, so more menus may follow.
        Assert.Equal({"File", "Controller", "Tuning/Configuration", "Display", "Data Acquisition", "Help"}, names.Take(6))
        Dim controller = CType(menus.Items(1), ToolStripMenuItem)
        Assert.Contains("Advanced Diagnostics", controller.DropDownItems.Cast(Of ToolStripItem)().Select(Function(m) m.Text))
        ' The window is created here with New rather than taken from My.Forms, so this test
        ' disposes of it itself.
        main.Dispose()
    End Sub

End Class
