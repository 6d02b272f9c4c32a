' Runs the dialog that activates or deactivates the product. There are two paths. The online path
' calls ActivateSN and DeActivateSN. The offline path shows a Base64 request code for the user to
' copy and checks the typed answer code locally. On load, the form reads the saved offline flag
' from the ini file, sets texts for demo or activated mode, fills the serial box, and then calls
' DoCheck1 for layout and request code. When an action succeeds, the handlers change the shared
' globals g_DemoMode, g_SerialNumber, g_MachineID and g_U, and SaveKeyStatus writes the offline
' choice back.
Option Strict Off
Option Explicit On

Public Class FrmEnterKey
    Private Sub FrmEnterKey_Load(ByVal eventSender As System.Object, ByVal eventArgs As System.EventArgs) Handles MyBase.Load

        ' The offline checkbox is shown only when g_Offline_Activation_Enable is set, but
        ' GetKeyStatus can still check it from the ini file while it is hidden.
        Check_OFFLINE.Visible = g_Offline_Activation_Enable

        ' Lets FrmEnterKey_KeyPress see Escape before the focused control does.
        Me.KeyPreview = True

        ' διάβασμα από αρχείο ini
        GetKeyStatus()

        ' In demo mode the form offers activation (answer box and OK shown, deactivate hidden).
        ' Otherwise it offers only deactivation through Button1.
        If g_DemoMode = True Then
            Me.Text = g_oTranslator.GetText("ACTIVATE") & " " & g_ProductName
            Button1.Visible = False
            Label_CODE.Text = g_oTranslator.GetText("CODE_ACTIVATE")

            Label_CODE_ANSWER.Text = g_oTranslator.GetText("CODE_ACTIVATE_ANSWER")
            Label1.Text = g_oTranslator.GetText("ACTIVATE_INFO")
            TextBox2.Visible = True
            Label_CODE_ANSWER.Visible = True
            CMD_OK.Visible = True
        Else
            Me.Text = g_oTranslator.GetText("DEACTIVATE") & " " & g_ProductName
            Button1.Visible = True
            Label_CODE.Text = g_oTranslator.GetText("CODE_DEACTIVATE")
            Label_CODE_ANSWER.Text = g_oTranslator.GetText("CODE_DEACTIVATE_ANSWER")
            Label1.Text = g_oTranslator.GetText("DEACTIVATE_INFO")
            TextBox2.Visible = False
            Label_CODE_ANSWER.Visible = False
            CMD_OK.Visible = False

        End If



        ' Assigning the serial raises TXT_SN_TextChanged, which builds the offline request code if
        ' the box is checked. GetKeyStatus has already set the checkbox, so that handler sees the
        ' final state.
        TXT_SN.Text = g_SerialNumber

        ' κείμενα 

        Button1.Text = g_oTranslator.GetText("DEACTIVATE")
        Button2.Text = g_oTranslator.GetText("COPY")

        LAB_REGISTER.Text = g_oTranslator.GetText("WRITE_SN") & " " & g_ProductName
        CMD_OK.Text = g_oTranslator.GetText("ACTIVATE")
        CMD_Cancel.Text = g_oTranslator.GetText("CANCEL")

        Check_OFFLINE.Text = g_oTranslator.GetText("OFFLINE")

        ' CheckedChanged fires only if GetKeyStatus changed the box, and that happened before the
        ' serial was filled. DoCheck1 is therefore run here to set layout and request code for the
        ' final state.
        DoCheck1()

    End Sub

    ''' <summary>
    ''' Uses the expanded layout (form 588 high, GroupBox2 at 104, buttons just under it) only when
    ''' offline and in demo mode. Every other case uses a 175-high form with GroupBox2 at 504, below
    ''' the form's bottom edge, and the buttons at 104. For example, offline and already activated
    ''' gives the collapsed form, where Button1 deactivates with no answer needed.
    ''' </summary>
    Private Sub DoCheck1()
        If Check_OFFLINE.Checked = True Then
            If g_DemoMode = True Then
                Me.Height = 588
                GroupBox2.Top = 104
                Button1.Top = GroupBox2.Top + GroupBox2.Height + 5
                CMD_OK.Top = GroupBox2.Top + GroupBox2.Height + 5
                CMD_Cancel.Top = GroupBox2.Top + GroupBox2.Height + 5
            Else
                Me.Height = 175
                GroupBox2.Top = 504
                Button1.Top = 104
                CMD_OK.Top = 104
                CMD_Cancel.Top = 104
            End If
        Else
            Me.Height = 175
            GroupBox2.Top = 504
            Button1.Top = 104
            CMD_OK.Top = 104
            CMD_Cancel.Top = 104
        End If

        Dim SN As String

        SN = TXT_SN.Text

        ' An empty serial leaves all boxes as they are. An invalid one clears the serial and both
        ' code boxes.
        If SN <> "" Then
            If IsValidSN(SN) = False Then
                TXT_SN.Text = ""
                TextBox1.Text = ""
                TextBox2.Text = ""
            Else
                If Check_OFFLINE.Checked = True Then
                    ' The request comes from ActivationKeyString with True when activated and
                    ' False in demo mode, then is Base64-encoded from UTF-8 bytes. For example, a
                    ' string "ABC" would show as "QUJD".
                    Dim s1 As String = ActivationKeyString(SN, Not g_DemoMode)

                    Dim encoding = New System.Text.UTF8Encoding
                    Dim byteText As Byte() = encoding.GetBytes(s1)
                    s1 = Convert.ToBase64String(byteText)

                    TextBox1.Text = s1
                Else
                    TextBox1.Text = ""
                End If

            End If
        End If
    End Sub

    Private Sub CMD_Cancel_Click(ByVal eventSender As System.Object, ByVal eventArgs As System.EventArgs) Handles CMD_Cancel.Click
        Me.Close()
    End Sub


    Private Sub CMD_OK_Click(ByVal eventSender As System.Object, ByVal eventArgs As System.EventArgs) Handles CMD_OK.Click
        ' Any failing statement is skipped and execution continues with the next one.
        On Error Resume Next

        Dim SN As String

        Dim OFFLINE As Boolean

        SN = Trim(TXT_SN.Text)

        OFFLINE = Check_OFFLINE.Checked


        If SN = "" Then Exit Sub



        If IsValidSN(SN) = False Then

            TXT_SN.Text = ""
            Exit Sub
        End If


        If Check_OFFLINE.Checked = True Then

            Dim s As String
            Dim n As String
            Dim m As String

            ' Replacement is called once each for a space, CR and LF with an empty replacement,
            ' and the result is trimmed before comparison.
            s = TextBox2.Text

            n = " "
            m = ""
            Replacement(s, n, m)

            n = Chr(13)
            m = ""
            Replacement(s, n, m)

            n = Chr(10)
            m = ""
            Replacement(s, n, m)

            s = Trim(s)

            ' An empty answer returns without a message and leaves the form open.
            If s <> "" Then

                Dim t As String
                ' Only an exact match with ActivationKeyStringAns for this serial activates. A
                ' mismatch shows WRONG_ANS and keeps the form open for another try.
                t = ActivationKeyStringAns(SN, False)
                If s = t Then

                    Dim sPath As String
                    sPath = Application.StartupPath

                    Dim publicKey As String
                    publicKey = SN
                    ' The validation file is written in the application's startup folder, built
                    ' from the serial.
                    CreateValidationFile(sPath, publicKey, g_ValidationFile)

                    g_DemoMode = False

                    g_SerialNumber = SN

                    SaveKeyStatus()

                    MsgBox(g_oTranslator.GetText("SUCCESS_ACTIVATE"), MsgBoxStyle.Information, g_ProductName)

                    Me.Close()
                Else
                    MsgBox(g_oTranslator.GetText("WRONG_ANS"), MsgBoxStyle.Critical, g_ProductName)
                End If

            End If

        Else


            Dim s As Short

            ' Online with a serial already stored: the old serial is released first if the user
            ' typed a different one.
            If g_SerialNumber <> "" Then


                ' Example: stored S1, typed S2. First S1 is deactivated (demo mode on success) and
                ' S2 is activated. If S2 fails, ActivateSN(S1) is tried and the box is set back to
                ' S1. With the same serial, only ActivateSN runs.
                If SN <> g_SerialNumber Then
                    s = DeActivateSN()
                    If IntegerToBoolean(s) = True Then
                        g_DemoMode = True
                    End If
                End If


                s = ActivateSN(SN)
                If IntegerToBoolean(s) = True Then

                    g_DemoMode = False

                    g_SerialNumber = SN

                    SaveKeyStatus()

                    MsgBox(g_oTranslator.GetText("SUCCESS_ACTIVATE"), MsgBoxStyle.Information, g_ProductName)

                Else

                    If SN <> g_SerialNumber Then
                        SN = g_SerialNumber
                        s = ActivateSN(SN)
                        If IntegerToBoolean(s) = True Then
                            g_DemoMode = False
                            TXT_SN.Text = g_SerialNumber
                        End If
                    End If


                End If

            Else

                s = ActivateSN(SN)
                If IntegerToBoolean(s) = True Then

                    g_DemoMode = False

                    g_SerialNumber = SN

                    SaveKeyStatus()

                    MsgBox(g_oTranslator.GetText("SUCCESS_ACTIVATE"), MsgBoxStyle.Information, g_ProductName)

                End If

            End If


            ' The online path closes the form whatever the result, unlike the offline path.
            Me.Close()

        End If
    End Sub


    ''' <summary>
    ''' Only the value "1" under OffLine in section Main checks the box. A missing key reads as "0".
    ''' The result is mirrored into g_OffLineKey.
    ''' </summary>
    Private Sub GetKeyStatus()
        ' cIni's kernel32 calls can fail (they don't load under Mono); the box then stays online.
        On Error Resume Next
        Dim str As String


        Dim oIni As New cIni
        oIni.IniRegister(g_sIniFilePath, "", 0)

        '--- Sesion Main

        oIni.SetSection("Main")

        str = oIni.GetString("OffLine", "0")
        If str = "1" Then
            Check_OFFLINE.Checked = True
        Else
            Check_OFFLINE.Checked = False
        End If


        g_OffLineKey = Check_OFFLINE.Checked

    End Sub


    ''' <summary>
    ''' Writes the checkbox as "1" or "0" under the same OffLine key that GetKeyStatus reads.
    ''' </summary>
    Private Sub SaveKeyStatus()
        Dim str As String

        Dim oIni As New cIni
        oIni.IniRegister(g_sIniFilePath, "", 0)

        '--- Sesion Main

        oIni.SetSection("Main")

        If Check_OFFLINE.Checked = True Then
            str = "1"
        Else
            str = "0"
        End If

        oIni.PutString("OffLine", str)

        oIni.IniFlushCache()

    End Sub


    Private Sub FrmEnterKey_KeyPress(ByVal eventSender As System.Object, ByVal eventArgs As System.Windows.Forms.KeyPressEventArgs) Handles MyBase.KeyPress
        ' The Escape character has code 27, the same as Keys.Escape. Zeroing KeyAscii and setting
        ' Handled keeps the keystroke from reaching controls.
        Dim KeyAscii As Short = Asc(eventArgs.KeyChar)
        If KeyAscii = System.Windows.Forms.Keys.Escape Then
            KeyAscii = 0
            Me.Close()
        End If
        eventArgs.KeyChar = Chr(KeyAscii)
        If KeyAscii = 0 Then
            eventArgs.Handled = True
        End If
    End Sub


    ''' <summary>
    ''' Deactivates the product. Offline needs only a valid serial in the box. Online depends on
    ''' DeActivateSN succeeding.
    ''' </summary>
    Private Sub Button1_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles Button1.Click


        Dim offline As Boolean

        Dim sn As String

        offline = Check_OFFLINE.Checked

        sn = TXT_SN.Text

        If offline = True Then

            ' Offline deactivation makes no server call. It deletes the validation file and clears
            ' the stored serial.
            If IsValidSN(sn) = True Then

                ' DEACTIVATE

                DeleteFile(g_ValidationFile)

                g_DemoMode = True
                g_SerialNumber = ""

                SaveKeyStatus()

                Dim Ini As New cIni
                Ini.IniRegister(g_sIniFilePath, "", 0)

                Ini.SetSection("Main")

                ' A new random machine ID replaces the old one. g_U becomes the SHA-512 of the PC
                ' info followed by that ID, and the ID is saved under ID in section Main.
                g_MachineID = GenerateRandomID()
                Dim InfoPC As String = GetPCInfoKey()

                g_U = SHA512String(InfoPC & g_MachineID)
                Ini.PutString("ID", g_MachineID)

                Ini.IniFlushCache()

                MsgBox(g_oTranslator.GetText("SUCCESS_DEACTIVATE"), MsgBoxStyle.Information, g_ProductName)

                ' The form stays open in the expanded layout, with deactivate and Cancel hidden.
                Me.Height = 588
                GroupBox2.Top = 104
                Button1.Top = GroupBox2.Top + GroupBox2.Height + 5
                CMD_OK.Top = GroupBox2.Top + GroupBox2.Height + 5
                CMD_Cancel.Top = GroupBox2.Top + GroupBox2.Height + 5

                Button1.Visible = False
                CMD_Cancel.Visible = False

            End If

        Else


            Dim check As Short

            ' If DeActivateSN fails, nothing changes and the form stays open. On success
            ' g_SerialNumber is left as it was, unlike the offline branch.
            check = DeActivateSN()

            If IntegerToBoolean(check) = True Then

                g_DemoMode = True

                SaveKeyStatus()

                Dim Ini As New cIni
                Ini.IniRegister(g_sIniFilePath, "", 0)

                Ini.SetSection("Main")

                g_MachineID = GenerateRandomID()
                Dim InfoPC As String = GetPCInfoKey()

                g_U = SHA512String(InfoPC & g_MachineID)
                Ini.PutString("ID", g_MachineID)

                Ini.IniFlushCache()

                MsgBox(g_oTranslator.GetText("SUCCESS_DEACTIVATE"), MsgBoxStyle.Information, g_ProductName)

                Me.Close()
            End If

        End If


    End Sub

    ''' <summary>
    ''' Replaces visible texts with translations, using each text as the lookup key.
    ''' </summary>
    Private Sub pInitMenus()

        Dim aControl As System.Windows.Forms.Control

        Dim sTemp, sanswer As String


        ' Only direct children of the form are walked, so controls inside GroupBox2 are not
        ' visited.
        For Each aControl In Controls
            If TypeOf aControl Is MenuStrip Then


                Dim oMenuStrip1 As MenuStrip
                oMenuStrip1 = aControl

                Dim i As Short
                ' Menus are translated three levels deep: top items, their drop-downs, and one
                ' level below.
                For i = 0 To oMenuStrip1.Items.Count - 1


                    Dim oMenuItem As ToolStripMenuItem

                    oMenuItem = oMenuStrip1.Items.Item(i)

                    sTemp = RTrim(oMenuItem.Text)
                    sanswer = g_oTranslator.GetText(sTemp)
                    ' An empty translation keeps the original text, so untranslated keys still
                    ' read sensibly.
                    If sanswer = "" Then sanswer = sTemp
                    oMenuItem.Text = sanswer

                    Dim j As Short
                    For j = 0 To oMenuItem.DropDownItems.Count - 1


                        sTemp = RTrim(oMenuItem.DropDownItems.Item(j).Text)
                        sanswer = g_oTranslator.GetText(sTemp)
                        If sanswer = "" Then sanswer = sTemp
                        oMenuItem.DropDownItems.Item(j).Text = sanswer

                        Dim oMenuItem2 As ToolStripMenuItem
                        oMenuItem2 = oMenuItem.DropDownItems.Item(j)

                        Dim k As Short
                        For k = 0 To oMenuItem2.DropDownItems.Count - 1


                            sTemp = RTrim(oMenuItem2.DropDownItems.Item(k).Text)
                            sanswer = g_oTranslator.GetText(sTemp)
                            If sanswer = "" Then sanswer = sTemp
                            oMenuItem2.DropDownItems.Item(k).Text = sanswer

                        Next k

                    Next j

                Next i

            ElseIf (TypeOf aControl Is Button) Or (TypeOf aControl Is Label) Or (TypeOf aControl Is GroupBox) Or (TypeOf aControl Is CheckBox) Then

                sTemp = RTrim(aControl.Text)
                sanswer = g_oTranslator.GetText(sTemp)
                If sanswer = "" Then sanswer = sTemp
                aControl.Text = sanswer

            End If
        Next aControl

    End Sub

    Private Sub Check_OFFLINE_CheckedChanged(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles Check_OFFLINE.CheckedChanged
        DoCheck1()

    End Sub

    Private Sub TXT_SN_TextChanged(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles TXT_SN.TextChanged
        On Error Resume Next
        ' Acts only in offline mode. Any change to the serial makes a typed answer stale, so
        ' TextBox2 is cleared in both branches.
        If Check_OFFLINE.Checked Then

            If IsValidSN(TXT_SN.Text) = False Then
                TextBox1.Text = ""
                TextBox2.Text = ""
            Else
                If Check_OFFLINE.Checked = True Then
                    Dim s1 As String = ActivationKeyString(TXT_SN.Text, Not g_DemoMode)

                    Dim encoding = New System.Text.UTF8Encoding
                    Dim byteText As Byte() = encoding.GetBytes(s1)
                    s1 = Convert.ToBase64String(byteText)

                    TextBox1.Text = s1
                Else
                    TextBox1.Text = ""
                End If
                TextBox2.Text = ""
            End If
        End If
    End Sub

    Private Sub Button2_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles Button2.Click
        ' Copies the request code only when there is one. Otherwise the clipboard is left
        ' untouched.
        If TextBox1.Text <> "" Then
            Clipboard.Clear()
            Clipboard.SetText(TextBox1.Text)
        End If
    End Sub
End Class
