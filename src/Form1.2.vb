' Handles keyboard, mouse-wheel and startup events for the main form and passes them to
' viewportLayout1, which holds the drawing state. The key handlers share the viewport's
' AltKeyPressed and ControlKeyPressed flags. They set these flags before calling DoKeyDown and
' clear them when the key code comes back as zero. The two wheel handlers zoom the viewport, and
' Shift alone doubles or halves the step. Form1_Load restores the window placement from the ini
' file, translates captions through pInitMenus, hands TextBox1, Label1 and Button1 to the
' viewport, and then sets up the viewport around opening the last file.
Option Strict Off
Option Explicit On

Imports devDept.Geometry
Imports devDept.Graphics
Imports devDept.Eyeshot
Imports devDept.Eyeshot.Entities
Imports devDept.Eyeshot.Translators
Imports System
Imports System.Drawing.Pen
Imports System.Collections.Generic
Imports System.Windows.Forms

Partial Public Class Form1
    Inherits System.Windows.Forms.Form

    'Print Preview variables


    'ShowTooltip options

    '---------------------------------------------------------------------------------------------
    Private Sub Button1_KeyPress(ByVal sender As Object, ByVal e As KeyPressEventArgs) Handles Button1.KeyPress
        ' Any runtime error jumps to errHandler, which reports it. Resume Next then continues with
        ' the statement after the one that failed, so the handler never stops partway through.
        On Error GoTo errHandler

        Dim KeyAscii As Integer
        KeyAscii = AscW(e.KeyChar)
        ' The Alt and Control flags are copied from the oMouseButton1 helper before dispatch, so
        ' DoKeyDown and the viewport see the modifier state as of this key press.
        viewportLayout1.AltKeyPressed = oMouseButton1.KeyAlt
        viewportLayout1.ControlKeyPressed = oMouseButton1.KeyControl

        ' KeyAscii is a character code compared against Keys values. Enter (13) and Escape (27)
        ' match the carriage-return and escape characters, so those two cases fire for the keys
        ' themselves.
        Select Case KeyAscii
            Case System.Windows.Forms.Keys.Enter
                viewportLayout1.ExecuteTextBoxCommand()
            Case System.Windows.Forms.Keys.Escape
                viewportLayout1.Escape_Pressed()
                viewportLayout1.CancelTextBoxes()
            Case System.Windows.Forms.Keys.F8
                ' Character code 119 is a typed letter here, not the F8 key.
                Exit Sub
            Case Else
                ' Any other character goes to DoKeyDown with the current modifier flags. KeyAscii
                ' reads 0 afterwards when the typed character was NUL, or when DoKeyDown cleared
                ' it through its argument. Only then is the key swallowed and both modifier flags
                ' reset.
                Call DoKeyDown(KeyAscii, viewportLayout1.AltKeyPressed, viewportLayout1.ControlKeyPressed)
                If KeyAscii = 0 Then
                    ' keydown event is going to be fired.
                    e.Handled = True
                    ' Setting KeyChar to NUL as well as Handled keeps the character from being
                    ' typed into Button1.
                    e.KeyChar = Chr(0)
                    viewportLayout1.ControlKeyPressed = False
                    viewportLayout1.AltKeyPressed = False
                End If
        End Select

        Exit Sub

errHandler:
        Call ShowErrorMessage(Err.Description, "Sub Button1_KeyPress", "Form1.vb")
        Resume Next
    End Sub
    Private Sub TextBox1_KeyUp(ByVal sender As Object, ByVal e As KeyEventArgs) Handles TextBox1.KeyUp
        On Error GoTo errHandler

        Dim KeyCode As Integer
        KeyCode = e.KeyCode

        ' Only Control on its own counts. Ctrl+Shift or Ctrl+Alt leaves the flag False, because
        ' Modifiers must equal Keys.Control exactly.
        viewportLayout1.ControlKeyPressed = (e.Modifiers = Keys.Control)

        ' While Alt is flagged, any key release swaps the input boxes instead of being processed.
        ' The Alt flag is cleared so the swap happens once, and focus goes back to TextBox1.
        If viewportLayout1.AltKeyPressed = True Then ' CHANGE TEXT BOXES from DIAMETER to CIRCUNFERENCE
            e.Handled = True
            e.SuppressKeyPress = True
            viewportLayout1.AltKeyPressed = False
            viewportLayout1.SwapTextBoxes()
            TextBox1.Focus()
            Exit Sub
        End If

        Select Case KeyCode

            Case System.Windows.Forms.Keys.Escape
                viewportLayout1.Escape_Pressed()
                viewportLayout1.CancelTextBoxes()
            Case Else

                ' DoKeyDown receives the key code with the flags. A code of 0 afterwards swallows
                ' the key and resets both flags.
                Call DoKeyDown(KeyCode, viewportLayout1.AltKeyPressed, viewportLayout1.ControlKeyPressed)
                If KeyCode = 0 Then
                    ' keydown event is going to be fired.
                    e.Handled = True
                    e.SuppressKeyPress = True
                    viewportLayout1.ControlKeyPressed = False
                    viewportLayout1.AltKeyPressed = False
                End If
        End Select
        ' Control is cleared on every key release that gets this far, so the flag set above lasts
        ' only through this event's DoKeyDown call.
        If viewportLayout1.ControlKeyPressed Then
            viewportLayout1.ControlKeyPressed = False
        End If
        Exit Sub

errHandler:
        Call ShowErrorMessage(Err.Description, "Sub TextBox1_KeyUp", "Form1.vb")
        Resume Next
    End Sub
    Private Sub TextBox1_MouseWheel(ByVal sender As Object, ByVal e As System.Windows.Forms.MouseEventArgs) Handles TextBox1.MouseWheel

        ' Errors are ignored silently here: a failing zoom call just moves on to the next
        ' statement.
        On Error Resume Next
        ' The step is reset to ZoomAmountDefault on every wheel notch, so Shift doubles or halves
        ' the default, not the previous step. For example, with a default of 40, Shift+wheel up
        ' zooms in by 80 and Shift+wheel down zooms out by 20, while any other modifier mix uses
        ' 40. The 10000 ceiling and the floor of 1 only matter for extreme defaults.
        ZoomAmount = ZoomAmountDefault

        If e.Delta > 0 Then
            ' Shift must be the only modifier. The And operands are not short-circuited, so all
            ' three modifier queries run every time.
            If oMouseTextBox1.KeyShift() = True And oMouseTextBox1.KeyControl() = False And oMouseTextBox1.KeyAlt() = False Then
                ZoomAmount *= 2
                If ZoomAmount > 10000 Then
                    ZoomAmount = 10000
                End If
            Else
                ZoomAmount = ZoomAmountDefault
            End If

            ' Highlights are cleared before zooming. ZoomInOutOn is True only while ZoomIn runs
            ' and is lowered again before Invalidate requests the repaint.
            viewportLayout1.DeHighlightAll()
            viewportLayout1.ZoomInOutOn = True
            viewportLayout1.ZoomIn(ZoomAmount)
            viewportLayout1.ZoomInOutOn = False
            viewportLayout1.Invalidate()
        Else

            If oMouseTextBox1.KeyShift() = True And oMouseTextBox1.KeyControl() = False And oMouseTextBox1.KeyAlt() = False Then
                ZoomAmount = ZoomAmount / 2
                If ZoomAmount < 1 Then
                    ZoomAmount = 1
                End If
            Else
                ZoomAmount = ZoomAmountDefault
            End If

            viewportLayout1.DeHighlightAll()
            viewportLayout1.ZoomInOutOn = True
            ' The same bracketing applies to ZoomOut: the flag is raised just for the call.
            viewportLayout1.ZoomOut(ZoomAmount)
            viewportLayout1.ZoomInOutOn = False
            viewportLayout1.Invalidate()
        End If
    End Sub

    'BUTTON1
    Private Sub Button1_KeyUp(ByVal sender As Object, ByVal e As System.Windows.Forms.KeyEventArgs) Handles Button1.KeyUp
        ' Only Escape is acted on when a key is released over Button1. Enter and other characters
        ' for Button1 are processed in Button1_KeyPress.
        On Error GoTo errHandler

        If e.KeyCode = Keys.Escape Then
            viewportLayout1.Escape_Pressed()
            viewportLayout1.CancelTextBoxes()
        End If
        Exit Sub

errHandler:
        Call ShowErrorMessage(Err.Description, "Sub Button1_KeyUp", "Form1.vb")
        Resume Next
    End Sub
    Private Sub Button1_MouseWheel(ByVal sender As Object, ByVal e As System.Windows.Forms.MouseEventArgs) Handles Button1.MouseWheel

        On Error Resume Next
        ' This is the same zoom logic as TextBox1_MouseWheel, except that the Shift, Control and
        ' Alt state is read from oMouseButton1 instead of oMouseTextBox1.
        ZoomAmount = ZoomAmountDefault

        If e.Delta > 0 Then
            If oMouseButton1.KeyShift() = True And oMouseButton1.KeyControl() = False And oMouseButton1.KeyAlt() = False Then
                ZoomAmount *= 2
                If ZoomAmount > 10000 Then
                    ZoomAmount = 10000
                End If
            Else
                ZoomAmount = ZoomAmountDefault
            End If

            viewportLayout1.DeHighlightAll()
            viewportLayout1.ZoomInOutOn = True
            viewportLayout1.ZoomIn(ZoomAmount)
            viewportLayout1.ZoomInOutOn = False
            viewportLayout1.Invalidate()
        Else

            If oMouseButton1.KeyShift() = True And oMouseButton1.KeyControl() = False And oMouseButton1.KeyAlt() = False Then
                ZoomAmount = ZoomAmount / 2
                If ZoomAmount < 1 Then
                    ZoomAmount = 1
                End If
            Else
                ZoomAmount = ZoomAmountDefault
            End If

            viewportLayout1.DeHighlightAll()
            viewportLayout1.ZoomInOutOn = True
            viewportLayout1.ZoomOut(ZoomAmount)
            viewportLayout1.ZoomInOutOn = False
            viewportLayout1.Invalidate()
        End If
    End Sub

    'FORM1
    '----------------------------------------------------------------

    Private Sub SelectToolStripMenuItem_Click(ByVal sender As Object, ByVal e As System.EventArgs)
        ' Each menu click handler below only pauses the viewport's text-box input. They differ
        ' only in the name passed to ShowErrorMessage.
        On Error GoTo errHandler
        viewportLayout1.PauseTextBoxes()
        Exit Sub

errHandler:
        Call ShowErrorMessage(Err.Description, "Sub SelectToolStripMenuItem_Click", "Form1.vb")
        Resume Next
    End Sub

    Private Sub ViewToolStripMenuItem_Click(ByVal sender As Object, ByVal e As System.EventArgs)
        On Error GoTo errHandler
        viewportLayout1.PauseTextBoxes()
        Exit Sub

errHandler:
        Call ShowErrorMessage(Err.Description, "Sub ViewToolStripMenuItem_Click", "Form1.vb")
        Resume Next
    End Sub

    Private Sub DToolsToolStripMenuItem_Click(ByVal sender As Object, ByVal e As System.EventArgs)
        On Error GoTo errHandler
        viewportLayout1.PauseTextBoxes()
        Exit Sub

errHandler:
        Call ShowErrorMessage(Err.Description, "Sub DToolsToolStripMenuItem_Click", "Form1.vb")
        Resume Next
    End Sub

    Private Sub DEditingToolsToolStripMenuItem2_Click(ByVal sender As Object, ByVal e As System.EventArgs)
        On Error GoTo errHandler
        viewportLayout1.PauseTextBoxes()
        Exit Sub

errHandler:
        Call ShowErrorMessage(Err.Description, "Sub DEditingToolsToolStripMenuItem2_Click", "Form1.vb")
        Resume Next
    End Sub

    Private Sub InformationToolStripMenuItem_Click(ByVal sender As Object, ByVal e As System.EventArgs)
        On Error GoTo errHandler
        viewportLayout1.PauseTextBoxes()
        Exit Sub

errHandler:
        Call ShowErrorMessage(Err.Description, "Sub InformationToolStripMenuItem_Click", "Form1.vb")
        Resume Next
    End Sub

    Private Sub EditToolStripMenuItem_Click(ByVal sender As Object, ByVal e As System.EventArgs)
        On Error GoTo errHandler
        viewportLayout1.PauseTextBoxes()
        Exit Sub

errHandler:
        Call ShowErrorMessage(Err.Description, "Sub EditToolStripMenuItem_Click", "Form1.vb")
        Resume Next
    End Sub

    Private Sub FileToolStripMenuItem_Click(ByVal sender As Object, ByVal e As System.EventArgs)
        On Error GoTo errHandler
        viewportLayout1.PauseTextBoxes()
        Exit Sub

errHandler:
        Call ShowErrorMessage(Err.Description, "Sub FileToolStripMenuItem_Click", "Form1.vb")
        Resume Next
    End Sub

    Private Sub SnapToolStripMenuItem_Click(ByVal sender As Object, ByVal e As System.EventArgs)
        On Error GoTo errHandler
        viewportLayout1.PauseTextBoxes()
        Exit Sub

errHandler:
        Call ShowErrorMessage(Err.Description, "Sub SnapToolStripMenuItem_Click", "Form1.vb")
        Resume Next
    End Sub

    Private Sub DEditingToolsToolStripMenuItem1_Click(ByVal sender As Object, ByVal e As System.EventArgs)
        On Error GoTo errHandler
        viewportLayout1.PauseTextBoxes()
        Exit Sub

errHandler:
        Call ShowErrorMessage(Err.Description, "Sub DEditingToolsToolStripMenuItem1_Click", "Form1.vb")
        Resume Next
    End Sub
    Private Sub Form1_KeyPress(ByVal sender As Object, ByVal e As KeyPressEventArgs) Handles Me.KeyPress
        On Error GoTo errHandler

        Dim KeyAscii As Integer
        KeyAscii = AscW(e.KeyChar)

        If KeyAscii = Keys.Escape Then
            ' When ButtonStop is shown, Escape also raises bSimulateStop. This happens regardless
            ' of the drawing handling that follows.
            If ButtonStop.Visible = True Then viewportLayout1.bSimulateStop = True
            ' Escape cancels outright when no points are picked, or when neither a 2D draw nor a
            ' 2D transform is in progress. If the object manipulator command is active, the backup
            ' plane is restored first. Then the command is escaped and the picked points cleared.
            ' Or and And do not short-circuit, so all three checks run every time.
            If viewportLayout1.points.Count = 0 Or (viewportLayout1.IsDrawing2DEntity() = False And viewportLayout1.IsTransforming2dEntity() = False) Then
                If viewportLayout1.CommandObjectManipulator Then
                    viewportLayout1.RestoreBackUpPlane()
                End If
                viewportLayout1.Escape_Pressed()
                viewportLayout1.ClearAll()
            Else
                ' Otherwise Escape finishes a polyline: with two or more picked points, the
                ' segments are committed through AddLines before clearing. With a single point, or
                ' when the entity in progress is not a polyline, Escape does nothing here.
                If viewportLayout1.points.Count > 1 And viewportLayout1.DrawingPolyLine Then

                    viewportLayout1.AddLines()
                    viewportLayout1.ClearAll()

                End If
            End If
        ElseIf KeyAscii = Keys.Enter Then
            ' Enter hands completion of the current step to the viewport.
            viewportLayout1.Enter_Pressed()
            KeyAscii = 0
        End If

        Exit Sub

errHandler:
        Call ShowErrorMessage(Err.Description, "Sub Form1_KeyPress", "Form1.vb")
        Resume Next
    End Sub

    Private Sub Form1_KeyUp(ByVal sender As Object, ByVal e As KeyEventArgs) Handles Me.KeyUp
        On Error GoTo errHandler

        ' A key released while Alt is held latches AltKeyPressed. The flag stays set unless
        ' DoKeyDown leaves KeyCode at 0 below.
        If e.Modifiers = Keys.Alt Then
            viewportLayout1.AltKeyPressed = True
        End If

        ' With Alt latched and any of the four toggle options active, the key is marked handled
        ' and its key press suppressed. It is still passed to DoKeyDown below.
        If viewportLayout1.AltKeyPressed = True Then
            If viewportLayout1.ToggleKeepOriginal = True Then
                e.Handled = True
                e.SuppressKeyPress = True
            ElseIf viewportLayout1.ToggleSelect = True Then
                e.Handled = True
                e.SuppressKeyPress = True
            ElseIf viewportLayout1.ToggleArray = True Then
                e.Handled = True
                e.SuppressKeyPress = True
            ElseIf viewportLayout1.ToggleBothSidesExtrude = True Then
                e.Handled = True
                e.SuppressKeyPress = True

            End If
        End If
        Dim KeyCode As Integer
        KeyCode = e.KeyCode

        If viewportLayout1.ControlKeyPressed = True Then
            If viewportLayout1.CommandExtrudeSolid = True Or viewportLayout1.CommandExtrudeSurface = True Then
                ' Ctrl during an extrude command flips the sign of OptionOpposite before DoKeyDown
                ' sees the key. For example, 1 becomes -1 and returns to 1 on the next such
                ' release.
                viewportLayout1.OptionOpposite = -(viewportLayout1.OptionOpposite)
            End If
        End If
        DoKeyDown(KeyCode, viewportLayout1.AltKeyPressed, viewportLayout1.ControlKeyPressed)
        ' KeyCode reads 0 only for a key event with no key code, or when DoKeyDown cleared it. In
        ' that case the key is swallowed and both modifier flags are reset.
        If KeyCode = 0 Then
            ' keydown event is going to be fired.
            e.Handled = True
            e.SuppressKeyPress = True

            viewportLayout1.ControlKeyPressed = False
            viewportLayout1.AltKeyPressed = False
        End If

        Exit Sub

errHandler:
        Call ShowErrorMessage(Err.Description, "Sub Form1_KeyUp", "Form1.vb")
        Resume Next
    End Sub
    Private Sub Form1_Load(ByVal sender As Object, ByVal e As System.EventArgs) Handles MyBase.Load
        On Error GoTo errHandler

        ' The form is not hidden while it is set up: under Mono, showing it again inside Load never
        ' returns, and the Me.Visible = True at the end is then a no-op.
        ButtonStop.Visible = False
        WebBrowser1.Visible = False

        ' The primary screen's size is used to judge whether the saved window position is still on
        ' screen.
        screenWidth = System.Windows.Forms.Screen.PrimaryScreen.Bounds.Width
        screenHeight = System.Windows.Forms.Screen.PrimaryScreen.Bounds.Height

        ' Without the ini file, the designer's placement and size are kept.
        If IsFile(sIniFilePath) Then

            Dim oIniFile As Object
            oIniFile = New IniFile
            Call oIniFile.Load(sIniFilePath)

            ' Val returns 0 for a missing or non-numeric value. A missing Width or Height
            ' therefore keeps the designer size, and a missing Left or Top means the screen
            ' corner.
            tmpFormLeft = Val(oIniFile.GetKeyValue("Main", "Left"))
            tmpFormTop = Val(oIniFile.GetKeyValue("Main", "Top"))
            tmpFormWidth = Val(oIniFile.GetKeyValue("Main", "Width"))
            tmpFormHeight = Val(oIniFile.GetKeyValue("Main", "Height"))

            ' A saved corner within 200 pixels of the right or bottom screen edge, or past it, is
            ' treated as off screen. For example, on a 1920x1080 screen a saved Top of 950 gives
            ' 1150 > 1080. The window is then moved to 0,0, resized if a size was saved, and
            ' maximized.
            If ((tmpFormTop + 200) > screenHeight Or (tmpFormLeft + 200) > screenWidth) Then
                tmpFormLeft = 0
                tmpFormTop = 0
                Me.Location = New Drawing.Point(tmpFormLeft, tmpFormTop)
                If tmpFormWidth <> 0 And tmpFormHeight <> 0 Then
                    Me.Size = New Size(tmpFormWidth, tmpFormHeight)
                End If

                Me.WindowState = FormWindowState.Maximized
            Else
                ' Only the exact value Normal restores an unmaximized window. Any other value,
                ' including a missing key, applies the saved bounds and then maximizes, so those
                ' bounds become the restore size.
                If oIniFile.GetKeyValue("Main", "Maximized") = "Normal" Then
                    Me.Location = New Drawing.Point(tmpFormLeft, tmpFormTop)
                    If tmpFormWidth <> 0 And tmpFormHeight <> 0 Then
                        Me.Size = New Size(tmpFormWidth, tmpFormHeight)
                    End If
                Else
                    Me.Location = New Drawing.Point(tmpFormLeft, tmpFormTop)
                    If tmpFormWidth <> 0 And tmpFormHeight <> 0 Then
                        Me.Size = New Size(tmpFormWidth, tmpFormHeight)
                    End If
                    Me.WindowState = FormWindowState.Maximized
                End If
            End If
        End If

        ' Captions are translated before any other control setup.
        pInitMenus()

        OriginChecked = False
        viewportLayout1.OriginSymbol.Visible = OriginChecked


        g_AutoUnion = True
        GridChecked = True
        viewportLayout1.Grid.Visible = GridChecked
        viewportLayout1.Viewports(0).ToolBar.Visible = True

        ' The three input controls are hidden and parked just past the form's right edge. They are
        ' then handed to the viewport, which afterwards refers to these same controls.
        TextBox1.Visible = False
        TextBox1.Left = Me.Width + 100
        Label1.Visible = False
        Label1.Left = Me.Width + 100
        Button1.Visible = False
        Button1.Left = Me.Width + 100
        viewportLayout1.TextBox1 = TextBox1
        viewportLayout1.TextBox1.Visible = False
        viewportLayout1.Button1 = Button1
        viewportLayout1.Button1.Visible = False
        viewportLayout1.Label1 = Label1
        viewportLayout1.Label1.Visible = False
        Call DeleteErrorFile()
        g_PRECISION = 0.1
        viewportLayout1.bAutoSave = True
        viewportLayout1.UCS_ON = True
        ' Init runs here and again after the last file is opened and the view is set. The camera
        ' projection is taken from MyProjectionMode after this first call.
        viewportLayout1.Init()
        viewportLayout1.Camera.ProjectionMode = viewportLayout1.MyProjectionMode

        sAppName = My.Application.Info.Title

        Me.Text = sAppName

        ' The silhouette pen is 3 pixels wide and the edge and wire pens are 1. All three get
        ' round start, end and dash caps.
        PenSilho = New System.Drawing.Pen(Color.Black, 3)
        PenEdge = New System.Drawing.Pen(Color.Black, 1)
        PenWire = New System.Drawing.Pen(Color.Black, 1)

        PenEdge.SetLineCap(Drawing2D.LineCap.Round, Drawing2D.LineCap.Round, Drawing2D.DashCap.Round)
        PenSilho.SetLineCap(Drawing2D.LineCap.Round, Drawing2D.LineCap.Round, Drawing2D.DashCap.Round)
        PenWire.SetLineCap(Drawing2D.LineCap.Round, Drawing2D.LineCap.Round, Drawing2D.DashCap.Round)


        'Print Preview
        PrintMode = 1


        ' Page Up and Page Down zoom, and the arrow keys pan, through the viewport's shortcut-key
        ' settings.
        viewportLayout1.ShortcutKeys.ZoomIn = Keys.PageUp
        viewportLayout1.ShortcutKeys.ZoomOut = Keys.PageDown
        viewportLayout1.ShortcutKeys.PanDown = Keys.Down
        viewportLayout1.ShortcutKeys.PanUp = Keys.Up
        viewportLayout1.ShortcutKeys.PanRight = Keys.Right
        viewportLayout1.ShortcutKeys.PanLeft = Keys.Left


        'All ShowTooltip options
        pointRadioButtonChecked = True
        quadRadioButtonChecked = True
        endRadioButtonChecked = True
        TangentChecked = True
        IntersectionChecked = True
        PerpendicularChecked = True
        midRadioButtonChecked = True
        cenRadioButtonChecked = True
        objectSnapCheckBoxChecked = True

        viewportLayout1.objectSnapEnabled = True
        gridSnapCheckBoxChecked = False
        GridChecked = True
        OriginChecked = True
        Dim matName As String
        Dim matNameSper As String
        matName = "Concrete"
        matNameSper = "Blue steel"
        m_CurrentColor = Color.FromArgb(25, 25, 25)
        m_CurrentSolidColor = Color.FromArgb(128, 128, 128)
        m_CurrentLineWeight = 1.5
        ' Both named materials are registered before OpenLastFile runs.
        viewportLayout1.Materials.Add(matName, New Material(m_CurrentSolidColor, Color.LightGray, Color.FromArgb(31, 31, 31), 0.05, 0, Nothing, Nothing))
        viewportLayout1.Materials.Add(matNameSper, New Material(Color.RoyalBlue))
        ' The undo/redo object is created before the file is opened, and ClearUndoRedo runs right
        ' after the load.
        viewportLayout1.m_oUndoRedo = New cUndoRedo

        viewportLayout1.OpenLastFile()


        ' The title shows the file name only when OpenLastFile leaves g_CurrentFileName non-empty.
        If g_CurrentFileName <> "" Then
            Me.Text = sAppName & " - " & g_CurrentFileName
        End If

        viewportLayout1.ClearUndoRedo()
        XYChecked = True
        WireframeChecked = False
        viewportLayout1.DisplayMode = 2
        viewportLayout1.InitObjectManipulator()
        viewportLayout1.SetView(CType(4, viewType), False, False)
        viewportLayout1.Init()
        viewportLayout1.PickBoxSize = 14
        ' ClearAll drops any picked points before the quad plane and UCS axes are drawn.
        viewportLayout1.ClearAll()
        viewportLayout1.AddQuadPlane()
        viewportLayout1.DrawUCSAxes()

        ' These settings override the earlier ones: the origin symbol and grid end up hidden, even
        ' though OriginChecked and GridChecked were set True above and GridChecked stays True.
        OriginChecked = False
        viewportLayout1.OriginSymbol.Visible = OriginChecked
        viewportLayout1.Grid.Visible = False
        viewportLayout1.ViewCubeIcon.Visible = False
        viewportLayout1.Rendered.ShadowMode = shadowType.None
        ' Removes the last entity of the coordinate-system icon. If the list is empty, the index
        ' is -1, and the resulting error is reported through errHandler and skipped.
        viewportLayout1.CoordinateSystemIcon.Entities.Remove(viewportLayout1.CoordinateSystemIcon.Entities(viewportLayout1.CoordinateSystemIcon.Entities.Count - 1))
        ' After this, no mouse button is bound to rotation.
        viewportLayout1.Rotate.MouseButton = Nothing
        ' Runs after all the origin, grid, view cube and icon changes above, and before Invalidate
        ' requests the repaint.
        viewportLayout1.CompileUserInterfaceElements()

        viewportLayout1.Invalidate()

        EmptyDBFile = App_Path() & "\OPT\Empty.db3"
        Me.Visible = True

        Exit Sub

errHandler:
        Call ShowErrorMessage(Err.Description, "Sub Form1_Load", "Form1.vb")
        Resume Next
    End Sub


    Private Sub pInitMenus()
        ' Errors are skipped statement by statement. A menu entry that is not a ToolStripMenuItem,
        ' such as a separator, fails the implicit cast, and each following statement that uses it
        ' fails and is skipped too.
        On Error Resume Next
        'Does the object contain a MenuStrip?
        Dim ctl As Control
        Dim Return_txt As String

        ' Only direct children of the form are visited. Controls placed inside panels or group
        ' boxes are not translated here.
        For Each ctl In Me.Controls
            If TypeOf ctl Is MenuStrip Then
                Dim ms As MenuStrip
                'Set the variable ms equal to the current control
                ms = CType(ctl, MenuStrip)
                'Loop through items in the menustrip


                For i As Short = 0 To ms.Items.Count - 1

                    Dim msMenuItem As ToolStripMenuItem = ms.Items(i)


                    Dim stringKeyValue As String
                    ' Text is trimmed of trailing spaces before lookup. An empty translation falls
                    ' back to the trimmed original, so trailing spaces are lost either way.
                    Return_txt = RTrim(msMenuItem.Text)
                    stringKeyValue = g_oTranslator.GetText(Return_txt) 'extract from txt
                    If stringKeyValue = "" Then stringKeyValue = Return_txt

                    msMenuItem.Text = stringKeyValue

                    'does item have subitems if so loop through for dropdown items
                    For j As Short = 0 To msMenuItem.DropDownItems.Count - 1

                        ' Menus are translated three levels deep: top items, their drop-down
                        ' items, and those items' own drop-downs.
                        Return_txt = RTrim(msMenuItem.DropDownItems(j).Text)
                        stringKeyValue = g_oTranslator.GetText(Return_txt) 'extract from txt
                        If stringKeyValue = "" Then stringKeyValue = Return_txt

                        msMenuItem.DropDownItems(j).Text = stringKeyValue
                        Dim msMenu As ToolStripMenuItem = CType(msMenuItem.DropDownItems(j), ToolStripMenuItem)

                        For k As Short = 0 To msMenu.DropDownItems.Count - 1

                            Return_txt = RTrim(msMenu.DropDownItems(k).Text)
                            stringKeyValue = g_oTranslator.GetText(Return_txt) 'extract from txt
                            If stringKeyValue = "" Then stringKeyValue = Return_txt
                            msMenu.DropDownItems(k).Text = stringKeyValue
                        Next k
                    Next j

                Next i
            ElseIf TypeOf ctl Is Button Or TypeOf ctl Is Label Or TypeOf ctl Is GroupBox Or TypeOf ctl Is CheckBox Then
                ' Buttons, labels, group boxes and check boxes get the same lookup, falling back
                ' to their own trimmed text.
                Dim stringKeyValue As String
                Return_txt = RTrim(ctl.Text)
                stringKeyValue = g_oTranslator.GetText(Return_txt) 'extract from txt
                If stringKeyValue = "" Then stringKeyValue = Return_txt
                ctl.Text = stringKeyValue
            End If

        Next ctl
    End Sub


End Class
