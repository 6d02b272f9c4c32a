Imports System.IO

Public Class DialogTests

    Private Shared Function Parameter(ByVal sKey As String) As String
        Dim oIni As New IniFile
        oIni.Load(sIniFilePath)
        Return oIni.GetKeyValue("Parameters", sKey)
    End Function

    ' The dialog shows the ini's values; OK writes the edited ones back, the grid's
    ' non-blank cells joined with "_".
    <Fact>
    Public Sub ParametersOkWritesEditedValues()
        NewSettingsFolder()
        Using dlg As New frmParameters
            dlg.Show()
            Assert.Equal({"150", "602", "1"}, {dlg.TextBox1.Text, dlg.TextBox4.Text, dlg.TextBox2.Text})

            dlg.TextBox1.Text = "120"
            dlg.TextBox4.Text = "600"
            dlg.TextBox2.Text = "2"
            dlg.DataGridView1.Rows.Add("5")
            dlg.DataGridView1.Rows.Add("")
            dlg.DataGridView1.Rows.Add("3")
            dlg.Button2.PerformClick()

            Assert.False(dlg.Visible)
        End Using
        Assert.Equal("120", Parameter("TOOL_DIAMETER"))
        Assert.Equal("600", Parameter("AXIS_DISTANCE"))
        Assert.Equal("2", Parameter("ROTATION_STEP"))
        Assert.Equal("5_3", Parameter("APPROACHING_STEPS"))
    End Sub

    ' The approach steps are shown one a row; Cancel closes without writing.
    <Fact>
    Public Sub ParametersCancelWritesNothing()
        NewSettingsFolder()
        Dim oIni As New IniFile
        oIni.Load(sIniFilePath)
        oIni.SetKeyValue("Parameters", "APPROACHING_STEPS", "4_2")
        oIni.Save(sIniFilePath)
        Dim sBefore As String = File.ReadAllText(sIniFilePath)
        Using dlg As New frmParameters
            dlg.Show()
            Assert.Equal("4", dlg.DataGridView1.Rows(0).Cells(0).Value)
            Assert.Equal("2", dlg.DataGridView1.Rows(1).Cells(0).Value)

            dlg.TextBox1.Text = "99"
            dlg.Button1.PerformClick()

            Assert.False(dlg.Visible)
        End Using
        Assert.Equal(sBefore, File.ReadAllText(sIniFilePath))
    End Sub

    ' In demo mode, Activate with a serial of the wrong form clears it and keeps the
    ' dialog open and demo mode on; Cancel closes it.
    <Fact>
    Public Sub ActivationRefusesMalformedSerial()
        Dim bDemo As Boolean = g_DemoMode
        NewSettingsFolder()
        g_DemoMode = True
        Try
            Using dlg As New FrmEnterKey
                dlg.Show()
                dlg.TXT_SN.Text = "ABCD-1234-WRONG"
                dlg.CMD_OK.PerformClick()

                Assert.Equal("", dlg.TXT_SN.Text)
                Assert.True(dlg.Visible)
                Assert.True(g_DemoMode)

                dlg.CMD_Cancel.PerformClick()
                Assert.False(dlg.Visible)
            End Using
            Assert.True(g_DemoMode)
        Finally
            g_DemoMode = bDemo
        End Try
    End Sub

End Class
