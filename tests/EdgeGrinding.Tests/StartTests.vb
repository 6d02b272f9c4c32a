Public Class StartTests

    ' The main window opens with its viewport, menus translated from the dictionary.
    <Fact>
    Public Sub MainWindowOpensWithTranslatedMenus()
        Dim frm As Form1 = StartProgram()
        Try
            Assert.True(frm.Visible)
            Assert.NotNull(frm.viewportLayout1)
            Assert.Equal("File", frm.FILEToolStripMenuItem.Text)
            Assert.Equal("Open...", frm.OPENToolStripMenuItem.Text)
        Finally
            frm.Close()
        End Try
    End Sub

End Class
