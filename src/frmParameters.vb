''' <summary>
''' Edits machining parameters kept in the "Parameters" section of the INI file at sIniFilePath:
''' tool diameter, X-to-A axis distance, rotation step and an ordered list of approach steps. On
''' load it reads those keys into the public fields, shows three of them in text boxes and splits
''' the underscore-joined APPROACHING_STEPS value into grid rows. Button2 reloads the file,
''' overwrites those four keys from the text boxes and grid, saves and closes. If anything fails
''' during load, defaults are filled in and written back.
''' </summary>
Public Class frmParameters
    ''' <summary>
    ''' Public so a caller can read the values after the form closes; Rounds and APPROACH_STEP are
    ''' read on load but have no text box and are never written on save.
    ''' </summary>
    Public ToolDiameter As Double
    Public RotationStep As Double
    Public XtoAAxisDistance As Double
    Public Rounds As Integer
    Public APPROACH_STEP As Double

    ''' <summary>
    ''' Only captions are translated here, before any values are loaded; text boxes and grid cells
    ''' keep their contents.
    ''' </summary>
    Private Sub frmOptions_Load(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles MyBase.Load
        Me.CenterToScreen()
        'Call this to translate the menus and the captions of the controls
        pInitMenus()
        Me.Text = g_oTranslator.GetText("PARAMETERS")
        Dim oIniFile = New IniFile
        '------------------------------------------------------
        oIniFile.Load(sIniFilePath)
        ' A failure anywhere in this block, such as a key ValReplaceComma cannot convert, jumps to
        ' the Catch with whatever fields were already assigned.
        Try
            ToolDiameter = ValReplaceComma(oIniFile.GetKeyValue("Parameters", "TOOL_DIAMETER"))
            XtoAAxisDistance = ValReplaceComma(oIniFile.GetKeyValue("Parameters", "AXIS_DISTANCE"))
            RotationStep = ValReplaceComma(oIniFile.GetKeyValue("Parameters", "ROTATION_STEP"))
            Rounds = ValReplaceComma(oIniFile.GetKeyValue("Parameters", "ROUNDS"))
            APPROACH_STEP = ValReplaceComma(oIniFile.GetKeyValue("Parameters", "APPROACH_STEP"))
            'Put the values to the textboxes
            TextBox1.Text = ReplaceComma(ToolDiameter.ToString)
            TextBox4.Text = ReplaceComma(XtoAAxisDistance.ToString)
            TextBox2.Text = ReplaceComma(RotationStep.ToString)
            Dim sApp As String = Trim(oIniFile.GetKeyValue("Parameters", "APPROACHING_STEPS"))
            Dim lWrittenStrings As Int32
            Dim sValues() As String = Nothing
            ' A blank or missing list is stored as an empty key and saved at once, so the key
            ' exists on later reads.
            If Trim(sApp) = "" Then
                oIniFile.AddSection("Parameters").AddKey("APPROACHING_STEPS").Value = ""
                oIniFile.Save(sIniFilePath)
                sApp = ""
            End If
            ' GetToken splits on underscores and returns the token count; the loop reads sValues
            ' from index 1 through that count, so "5_3" gives two rows and an empty string gives
            ' none.
            lWrittenStrings = GetToken(sApp, sValues, "_")
            DataGridView1.Rows.Clear()
            For lcounter As Int32 = 1 To lWrittenStrings
                DataGridView1.Rows.Add(sValues(lcounter))
            Next
            DataGridView1.Refresh()
        Catch
            ' Only fields still zero get defaults: if TOOL_DIAMETER was read as 120 before
            ' AXIS_DISTANCE failed, the diameter stays 120 and the distance becomes 602.
            If ToolDiameter = 0 Then
                oIniFile.AddSection("Parameters").AddKey("TOOL_DIAMETER").Value = "150"
                ToolDiameter = 150
            End If
            If XtoAAxisDistance = 0 Then
                oIniFile.AddSection("Parameters").AddKey("AXIS_DISTANCE").Value = "602"
                XtoAAxisDistance = 602
            End If
            If RotationStep = 0 Then
                oIniFile.AddSection("Parameters").AddKey("ROTATION_STEP").Value = "1"
                RotationStep = 1
            End If
            ' A missing approach list is written as an empty key; a saved list is kept. The grid is
            ' emptied below.
            If Trim(oIniFile.GetKeyValue("Parameters", "APPROACHING_STEPS")) = "" Then
                oIniFile.AddSection("Parameters").AddKey("APPROACHING_STEPS").Value = ""
            End If
            ' Saving persists the defaults so the next load reads them from the file.
            oIniFile.Save(sIniFilePath)
            '-----------------------
            'Put the values to the textboxes
            TextBox1.Text = ReplaceComma(ToolDiameter.ToString)
            TextBox4.Text = ReplaceComma(XtoAAxisDistance.ToString)
            TextBox2.Text = ReplaceComma(RotationStep.ToString)
            ' The grid stays empty here even when the file holds an approach list.
            DataGridView1.Rows.Clear()

        End Try
    End Sub


    ''' <summary>
    ''' Walks only the form's direct child controls, so controls nested in a group box keep their
    ''' designer text. Menu strips are translated three levels deep, and each lookup falls back to
    ''' the original trimmed text when the translator returns an empty string.
    ''' </summary>
    Private Sub pInitMenus()
        For Each Oct As Control In Me.Controls
            If TypeOf Oct Is MenuStrip Then
                Dim o As MenuStrip = CType(Oct, MenuStrip)

                Dim MainItem As ToolStripMenuItem
                Dim SubItem As ToolStripMenuItem
                Dim SubSubItem As ToolStripMenuItem
                Dim i, j, k As Int16
                Dim sTmp As String
                Dim sTrans As String
                For i = 0 To o.Items.Count - 1
                    MainItem = CType(o.Items(i), ToolStripMenuItem)
                    sTmp = RTrim(MainItem.Text)
                    sTrans = g_oTranslator.GetText(sTmp)
                    If sTrans = "" Then
                        sTrans = sTmp
                    End If
                    MainItem.Text = sTrans
                    'Here we have the lists in the top level
                    For j = 0 To MainItem.DropDownItems.Count - 1
                        sTmp = RTrim(MainItem.DropDownItems(j).Text)
                        sTrans = g_oTranslator.GetText(sTmp)
                        If sTrans = "" Then
                            sTrans = sTmp
                        End If
                        MainItem.DropDownItems(j).Text = sTrans
                        SubItem = CType(MainItem.DropDownItems(j), ToolStripMenuItem)
                        For k = 0 To SubItem.DropDownItems.Count - 1
                            sTmp = RTrim(SubItem.DropDownItems(k).Text)
                            sTrans = g_oTranslator.GetText(sTmp)
                            If sTrans = "" Then
                                sTrans = sTmp
                            End If
                            SubItem.DropDownItems(k).Text = sTrans
                        Next

                    Next
                Next
            ElseIf TypeOf Oct Is Button Or TypeOf Oct Is Label _
            Or TypeOf Oct Is GroupBox Or TypeOf Oct Is CheckBox Then
                Dim sTmp As String = RTrim(Oct.Text)
                Dim sTrans As String = g_oTranslator.GetText(sTmp)
                If sTrans = "" Then
                    sTrans = sTmp
                End If
                Oct.Text = sTrans

            End If
        Next

    End Sub

    ''' <summary>
    ''' Closes without writing the INI file, so edits are discarded.
    ''' </summary>
    Private Sub Button1_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles Button1.Click
        Me.Close()
    End Sub

    ''' <summary>
    ''' Reloading the file means keys this form does not edit are saved back as they are currently
    ''' stored.
    ''' </summary>
    Private Sub Button2_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles Button2.Click
        '------------------------------------------------------
        Dim oIniFile = New IniFile
        Dim sTokens As String
        Dim sValues As String
        Dim lCouner, lWrittenStrings, lNoneBlankValues As Int32
        oIniFile.Load(sIniFilePath)
        ToolDiameter = ValReplaceComma(TextBox1.Text).ToString
        XtoAAxisDistance = ValReplaceComma(TextBox4.Text).ToString
        RotationStep = ValReplaceComma(TextBox2.Text).ToString
        oIniFile.SetKeyValue("Parameters", "TOOL_DIAMETER", ReplaceComma(ToolDiameter.ToString))
        oIniFile.SetKeyValue("Parameters", "AXIS_DISTANCE", ReplaceComma(XtoAAxisDistance.ToString))
        oIniFile.SetKeyValue("Parameters", "ROTATION_STEP", ReplaceComma(RotationStep.ToString))
        sTokens = ""
        lNoneBlankValues = 0
        ' Rows are read in display order, so the saved list keeps the grid's order; three rows
        ' with the middle one blank give two tokens joined by a single underscore.
        For lCouner = 1 To DataGridView1.Rows.Count
            sValues = Trim((DataGridView1.Rows(lCouner - 1).Cells(0).Value))
            If sValues <> "" Then
                lNoneBlankValues = lNoneBlankValues + 1
                sValues = ReplaceComma(sValues)
                ' The first kept value starts the string, so no leading underscore appears and the
                ' result matches the split done on load.
                If lNoneBlankValues = 1 Then
                    sTokens = sValues
                Else
                    sTokens = sTokens + "_" + sValues
                End If

            End If
        Next
        ' An all-blank grid writes an empty key, which the load path treats as no steps.
        oIniFile.SetKeyValue("Parameters", "APPROACHING_STEPS", sTokens)
        oIniFile.Save(sIniFilePath)

        Me.Close()
    End Sub
End Class
