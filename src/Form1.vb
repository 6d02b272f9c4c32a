' Main window logic for a CAD drawing editor. It unlocks the viewport control and asks whether to
' save unsaved changes before closing. After closing it writes the window bounds to an INI file
' and clears temporary state. It also routes keyboard input to viewport commands. Key presses on
' the form and on TextBox1 all go through DoKeyDown, which takes the key code by reference and
' sets it to 0 when it has acted, so the caller knows to mark the event handled and reset the
' viewport's Alt and Control flags. Every handler uses On Error with Resume Next, so a failing
' step is reported through ShowErrorMessage and the handler carries on with the next line.
Imports System.IO
Imports devDept.CadImport
Imports devDept.Eyeshot
Imports devDept.Eyeshot.Control
Imports devDept.Eyeshot.Translators
Imports devDept.Eyeshot.Entities
Imports devDept.Geometry
Imports devDept.Graphics
Imports System.Drawing.Printing
Imports devDept.CadImport.Exchange

<Global.Microsoft.VisualBasic.CompilerServices.DesignerGenerated()> _
Partial Public Class Form1
    Inherits System.Windows.Forms.Form

    Private sAppName As String
    Private secondViewport As Viewport
    Private hdlView1 As MyHiddenLinesViewPrint
    Private hdlView2 As MyHiddenLinesViewPrint
    Private PenEdge As Pen
    Private PenSilho As Pen
    Private PenWire As Pen

    Private PrintMode As Short

    Private XYChecked As Boolean
    Private YZChecked As Boolean
    Private ZXChecked As Boolean
    Private FaceChecked As Boolean

    Private WireframeChecked As Boolean

    Private pointRadioButtonChecked As Boolean
    Private quadRadioButtonChecked As Boolean
    Private endRadioButtonChecked As Boolean
    Private TangentChecked As Boolean
    Private IntersectionChecked As Boolean
    Private PerpendicularChecked As Boolean
    Private midRadioButtonChecked As Boolean
    Private cenRadioButtonChecked As Boolean

    Private objectSnapCheckBoxChecked As Boolean

    Private OriginChecked As Boolean

    Private gridSnapCheckBoxChecked As Boolean
    Private GridChecked As Boolean

    Private ZoomAmount As Integer
    Private ZoomAmountDefault As Integer = 10

    ''' <summary>
    ''' oMouseTextBox1 supplies the Alt and Control state read in TextBox1_KeyPress, because
    ''' KeyPressEventArgs carries no modifier keys.
    ''' </summary>
    Private oMouseViewportLayout1 As New cMouse
    Private oMouseTextBox1 As New cMouse
    Private oMouseButton1 As New cMouse

    Private screenWidth As Integer
    Private screenHeight As Integer

    ''' <summary>
    ''' These bounds are written to the INI file when the form closes while not in the Normal state,
    ''' because the live Left, Top, Width and Height then describe the maximized or minimized
    ''' window.
    ''' </summary>
    Private tmpFormLeft As Integer
    Private tmpFormTop As Integer
    Private tmpFormWidth As Integer
    Private tmpFormHeight As Integer

    Dim vSketch As Vector3D = Nothing

    'Comando necessario per Progettazione Windows Form.
    Private components As System.ComponentModel.IContainer

    Friend WithEvents OpenFileDialog1 As System.Windows.Forms.OpenFileDialog
    Friend WithEvents PrintDocument1 As System.Drawing.Printing.PrintDocument
    Friend WithEvents SaveFileDialog1 As System.Windows.Forms.SaveFileDialog
    Friend WithEvents CREATEGCODEToolStripMenuItem As System.Windows.Forms.ToolStripMenuItem
    Friend WithEvents ToolStripMenuItem1 As System.Windows.Forms.ToolStripSeparator
    Friend WithEvents SIMULATEGCODEToolStripMenuItem As System.Windows.Forms.ToolStripMenuItem
    Friend WithEvents ToolStripMenuItem2 As System.Windows.Forms.ToolStripSeparator
    Friend WithEvents EXITToolStripMenuItem As System.Windows.Forms.ToolStripMenuItem
    Friend WithEvents ACTIVATATIONToolStripMenuItem As System.Windows.Forms.ToolStripMenuItem
    Friend WithEvents ToolStripMenuItem3 As System.Windows.Forms.ToolStripSeparator

    Public Sub New()

        ' È la chiamata richiesta da Progettazione Windows Form.
        InitializeComponent()

        ' Unlock must come after InitializeComponent, because viewportLayout1 is created there.
        viewportLayout1.Unlock("YOUR-EYESHOT-LICENSE-KEY")

        ' Aggiungere il codice di inizializzazione dopo la chiamata di InitializeComponent().
    End Sub

    ''' <summary>
    ''' Runs only after FormClosing has let the close go ahead. Undo/redo data and the last
    ''' temporary file are released first, then the window settings are saved, and the program's
    ''' temp files are deleted last.
    ''' </summary>
    Private Sub Form1_FormClosed(ByVal sender As Object, ByVal e As System.Windows.Forms.FormClosedEventArgs) Handles Me.FormClosed

        On Error GoTo ErrorHandler

        'libera la memoria usata dalle varie routine di serizializzazione
        viewportLayout1.ClearUndoRedo()

        viewportLayout1.HidenEntitiesVertices = Nothing


        'cancella eventuale ultimo file usato
        viewportLayout1.DeleteLastFile()

        ' libero risorse
        oMath = Nothing
        g_oTranslator = Nothing

        oMouseViewportLayout1 = Nothing
        oMouseTextBox1 = Nothing
        oMouseButton1 = Nothing

        Dim oIniFile As New IniFile

        Call oIniFile.Load(sIniFilePath, False)

        'Main form settings
        If Me.WindowState = FormWindowState.Normal Then
            oIniFile.SetKeyValue("Main", "Left", Me.Left.ToString)
            oIniFile.SetKeyValue("Main", "Top", Me.Top.ToString)
            oIniFile.SetKeyValue("Main", "Width", Me.Width.ToString)
            oIniFile.SetKeyValue("Main", "Height", Me.Height.ToString)
            ' Stores the name of the WindowState value, such as Normal or Maximized, rather than a
            ' True/False flag.
            oIniFile.SetKeyValue("Main", "Maximized", Me.WindowState.ToString)
        Else
            oIniFile.SetKeyValue("Main", "Left", tmpFormLeft.ToString)
            oIniFile.SetKeyValue("Main", "Top", tmpFormTop.ToString)
            oIniFile.SetKeyValue("Main", "Width", tmpFormWidth.ToString)
            oIniFile.SetKeyValue("Main", "Height", tmpFormHeight.ToString)
            oIniFile.SetKeyValue("Main", "Maximized", Me.WindowState.ToString)
        End If

        oIniFile.Save(sIniFilePath)

        DeleteProgamTempFiles()

        Exit Sub

ErrorHandler:
        ShowErrorMessage(Err.Description, "Sub Form1_FormClosed", "Form1.vb")
        Resume Next

    End Sub

    ''' <summary>
    ''' MyCancel is only ever set to True, and only when the user picks Cancel, so callers must pass
    ''' it in as False. Yes saves before returning and No leaves it False, so the close proceeds.
    ''' With no unsaved changes no prompt appears at all.
    ''' </summary>
    Private Sub AskForSave(ByRef MyCancel As Boolean)
        'chiede se vale la pena salvare il file

        On Error GoTo ErrorHandler

        Dim sTitle As String
        Dim vbRet As DialogResult

        If viewportLayout1.bIsChanged Then

            sTitle = g_CurrentFileName
            ' A drawing that has never been saved has no file name, so the translated untitled
            ' caption is used as the dialog title.
            If sTitle = "" Then
                sTitle = g_oTranslator.GetText("UNTITLED_DRAWING")
            End If

            vbRet = MessageBox.Show(g_oTranslator.GetText("ASK_FOR_SAVE"), sTitle, MessageBoxButtons.YesNoCancel, MessageBoxIcon.Question, MessageBoxDefaultButton.Button1)

            If vbRet = DialogResult.Yes Then
                Savefile()
            ElseIf vbRet = DialogResult.Cancel Then
                MyCancel = True
            End If

        End If

        Exit Sub

ErrorHandler:
        ShowErrorMessage(Err.Description, "Sub AskForSave", "Form1.vb")
        Resume Next

    End Sub

    Private Sub Form1_FormClosing(ByVal sender As Object, ByVal e As System.Windows.Forms.FormClosingEventArgs) Handles Me.FormClosing

        On Error GoTo ErrorHandler

        ' bCancel starts False, so the form closes unless AskForSave reports that Cancel was
        ' chosen.
        Dim bCancel As Boolean

        'chiede se salvare, se c'è un documento aperto e se è cambiato
        AskForSave(bCancel)

        'se l'utente ha premuto il pulsante annulla del messagebox allora annulla!
        e.Cancel = bCancel

        Exit Sub

ErrorHandler:
        ShowErrorMessage(Err.Description, "Sub Form1_FormClosing", "Form1.vb")
        Resume Next

    End Sub

    Private Sub Form1_KeyDown(ByVal sender As Object, ByVal e As System.Windows.Forms.KeyEventArgs) Handles Me.KeyDown


        On Error GoTo ErrorHandler

        ' The Alt and Control flags are only raised here. They are cleared once DoKeyDown reports
        ' that it handled a key.
        If e.Alt Then
            viewportLayout1.AltKeyPressed = True
        End If

        If e.Control Then
            viewportLayout1.ControlKeyPressed = True
        End If

        ' toggle UCS orign position
        If e.KeyCode = Keys.F3 Then

            If viewportLayout1.UCS_ON Then
                If Not viewportLayout1.CommandSelectUCSOrigin And Not viewportLayout1.CommandExtrudeSolid And Not viewportLayout1.CommandExtrudeSurface Then

                    If Not viewportLayout1.IsDrawing2DEntity Then
                        viewportLayout1.ClearAll()
                        viewportLayout1.EndTextBoxes()
                        viewportLayout1.CommandSelectUCSOrigin = True
                        viewportLayout1.CommandPickPoint = True
                        viewportLayout1.DisableSelection()
                        viewportLayout1.StartTextBoxes()
                    End If

                End If
            End If

        ElseIf e.KeyCode = Keys.F2 Then

            ' F2 is marked handled so it goes no further. F1 opens help but leaves the event
            ' unhandled.
            Call viewportLayout1.ToggleQuadPlane()

            e.Handled = True

        ElseIf e.KeyCode = Keys.F1 Then

            viewportLayout1.Help()

        Else

            ' Any other key while the UCS origin is being picked cancels the pick and is not
            ' passed to DoKeyDown. For example, Ctrl+S at that moment does not save.
            If viewportLayout1.CommandSelectUCSOrigin Then
                viewportLayout1.CommandSelectUCSOrigin = False
                viewportLayout1.ClearAll()
                viewportLayout1.EndTextBoxes()
            Else
                'do the default
                Dim iKeyCode As Integer = e.KeyCode
                DoKeyDown(iKeyCode, viewportLayout1.AltKeyPressed, viewportLayout1.ControlKeyPressed)
                If iKeyCode = 0 Then 'tasto elaborato
                    e.Handled = True
                    e.SuppressKeyPress = True
                    viewportLayout1.ControlKeyPressed = False
                    viewportLayout1.AltKeyPressed = False
                End If
            End If
        End If

        Exit Sub

ErrorHandler:
        ShowErrorMessage(Err.Description, "Sub Form1_KeyDown", "Form1.vb")
        Resume Next

    End Sub

    ''' <summary>
    ''' The numbers compared are Keys codes: 119 is F8, and under Control 79, 83, 80, 90, 67, 86, 88
    ''' and 65 are the letters O, S, P, Z, C, V, X and A. TextBox1_KeyPress passes character codes
    ''' through the same checks. Any code that matches nothing is returned unchanged, so the caller
    ''' leaves the event alone.
    ''' </summary>
    Private Sub DoKeyDown(ByRef eKeyCode As Integer, ByVal eAlt As Boolean, ByVal eControl As Boolean)

        On Error GoTo ErrorHandler



        If eKeyCode = 119 Then 'F8 - fit to screen

            Call viewportLayout1.ZoomFit()
            viewportLayout1.Invalidate()

            eKeyCode = 0

        ElseIf eKeyCode = Keys.Up And eAlt Then

            ' Each arrow key with Alt rotates the view by 5 in its direction. Invalidate then
            ' repaints it.
            Call viewportLayout1.RotateUp(5)
            viewportLayout1.Invalidate()

            eKeyCode = 0

        ElseIf eKeyCode = Keys.Down And eAlt Then

            Call viewportLayout1.RotateDown(5)
            viewportLayout1.Invalidate()

            eKeyCode = 0

        ElseIf eKeyCode = Keys.Right And eAlt Then

            Call viewportLayout1.RotateRight(5)
            viewportLayout1.Invalidate()

            eKeyCode = 0

        ElseIf eKeyCode = Keys.Left And eAlt Then

            Call viewportLayout1.RotateLeft(5)
            viewportLayout1.Invalidate()

            eKeyCode = 0

        ElseIf eKeyCode = Keys.Delete Then 'cancella selezione

            ' Delete removes the selection only while the text box is hidden. Otherwise focus
            ' moves to the text box and the code stays non-zero, so the key is not suppressed.
            If TextBox1.Visible = False Then

                Call Delete()

                ' The delete command flag is cleared after deleting, so no delete command is left
                ' pending.
                viewportLayout1.CommandDelete = False

                eKeyCode = 0
            Else
                TextBox1.Focus()
            End If


        ElseIf eControl Then

            If eKeyCode = 79 Then 'open file 
                file_open()
                eKeyCode = 0
            ElseIf eKeyCode = 83 Then 'save
                file_save()
                eKeyCode = 0
            ElseIf eKeyCode = 80 Then 'print
                file_print()
                eKeyCode = 0
            ElseIf eKeyCode = 90 Then 'undo
                edit_undo()
                eKeyCode = 0
            ElseIf eKeyCode = 67 Then 'copy
                viewportLayout1.ClipboardCopy()
                eKeyCode = 0
            ElseIf eKeyCode = 86 Then 'paste 
                viewportLayout1.ClipboardPaste()
                eKeyCode = 0
            ElseIf eKeyCode = 88 Then 'cut
                viewportLayout1.ClipboardCut()
                eKeyCode = 0
            ElseIf eKeyCode = 65 Then 'select all
                select_select_all()
                eKeyCode = 0
            End If

        End If


        Exit Sub

ErrorHandler:
        ShowErrorMessage(Err.Description, "Sub DoKeyDown", "Form1.vb")
        Resume Next

    End Sub

    Private Sub TextBox1_KeyDown(ByVal sender As Object, ByVal e As System.Windows.Forms.KeyEventArgs) Handles TextBox1.KeyDown

        On Error GoTo ErrorHandler

        If e.KeyCode = Keys.F2 Then
            Call viewportLayout1.ToggleQuadPlane()
            e.Handled = True
        ElseIf e.KeyCode = Keys.F1 Then
            viewportLayout1.Help()
        Else
            ' Exact equality means a combination with an extra modifier counts as neither. For
            ' example, Ctrl+Shift+S sets both flags False, so the save shortcut is not triggered.
            viewportLayout1.AltKeyPressed = e.Modifiers = Keys.Alt
            viewportLayout1.ControlKeyPressed = e.Modifiers = Keys.Control

            Dim iKeyCode As Integer = e.KeyCode
            DoKeyDown(iKeyCode, viewportLayout1.AltKeyPressed, viewportLayout1.ControlKeyPressed)
            If iKeyCode = 0 Then 'tasto elaborato
                e.Handled = True
                e.SuppressKeyPress = True
                viewportLayout1.ControlKeyPressed = False
                viewportLayout1.AltKeyPressed = False
            End If

        End If

        Exit Sub

ErrorHandler:
        ShowErrorMessage(Err.Description, "Sub TextBox1_KeyDown", "Form1.vb")
        Resume Next

    End Sub

    Private Sub TextBox1_KeyPress(ByVal sender As Object, ByVal e As System.Windows.Forms.KeyPressEventArgs) Handles TextBox1.KeyPress

        On Error GoTo ErrorHandler

        Dim KeyAscii As Integer

        ' AscW gives the character's code, which DoKeyDown then compares against Keys values.
        KeyAscii = AscW(e.KeyChar)

        viewportLayout1.AltKeyPressed = oMouseTextBox1.KeyAlt
        viewportLayout1.ControlKeyPressed = oMouseTextBox1.KeyControl

        ' Keys.Enter (13) and Keys.Escape (27) equal the carriage-return and escape character
        ' codes. Enter validates the typed values, while Escape stops the current action and
        ' cancels the text boxes.
        If KeyAscii = Keys.Enter Then 'return

            viewportLayout1.ValidateTextBoxValues()

        ElseIf KeyAscii = Keys.Escape Then

            viewportLayout1.Escape_Pressed()
            viewportLayout1.CancelTextBoxes()

        ElseIf KeyAscii = 46 Or KeyAscii = 8 Then 'delete

            Exit Sub

        ElseIf KeyAscii = Keys.F8 Then

            ' Character code 119 is a typed letter here, not the F8 key, so the text box keeps it.
            Exit Sub

        Else

            ' When DoKeyDown acted on the character, KeyChar is replaced with Chr(0) so nothing is
            ' typed into the text box.
            DoKeyDown(KeyAscii, viewportLayout1.AltKeyPressed, viewportLayout1.ControlKeyPressed)
            If KeyAscii = 0 Then 'tasto elaborato
                e.Handled = True
                e.KeyChar = Chr(0)
                viewportLayout1.ControlKeyPressed = False
                viewportLayout1.AltKeyPressed = False
            End If

        End If

        Exit Sub

ErrorHandler:
        ShowErrorMessage(Err.Description, "Sub TextBox1_KeyPress", "Form1.vb")
        Resume Next

    End Sub

    ''' <summary>
    ''' The button runs the text box's pending command through the viewport, as an alternative to
    ''' typing. Any error is reported and the handler then returns.
    ''' </summary>
    Private Sub Button1_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles Button1.Click

        On Error GoTo ErrorHandler

        Call viewportLayout1.ExecuteTextBoxCommand()

        Exit Sub

ErrorHandler:
        ShowErrorMessage(Err.Description, "Sub Button1_Click", "Form1.vb")
        Resume Next

    End Sub

End Class
