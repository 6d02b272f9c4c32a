' Routes user input on the main drawing form to its viewport: menu clicks are forwarded to command
' routines, key events are filtered and passed to DoKeyDown, and dropped files are loaded into
' viewportLayout1. An embedded WebBrowser page serves as a menu. MenuCheckAll copies the form's
' snap, view and projection state into that page's checkboxes and radios, and MoveMenu keeps the
' page pinned to the viewport's top-right corner. The key handlers share one convention: DoKeyDown
' receives a code, and if the code is zero afterwards the event is swallowed and the viewport's
' Alt and Control flags are reset. A file drop picks a loader by extension and, if there are
' unsaved changes, asks to save first. It then waits for loading, zooms to fit and redraws.
Imports devDept.Geometry
Imports devDept.Eyeshot
Imports devDept.Eyeshot.Entities
Imports devDept.Graphics
Imports devDept.Serialization
Imports devDept.Eyeshot.Translators
Imports devDept.Eyeshot.Control
Imports System.ComponentModel
Imports System.IO
Imports System.Threading
Imports System.Data.SQLite
Imports System.Runtime.InteropServices
Imports System.Math

Partial Public Class Form1
    Inherits System.Windows.Forms.Form

#Region "Menu Buttons"


#Region "Menu Checks"

    ''' <summary>
    ''' Sets or clears the checked attribute of one element in the menu page, looked up by its id.
    ''' On Error Resume Next ignores a missing document or any scripting failure, so callers never
    ''' see an exception, and an unknown id leaves the page unchanged.
    ''' </summary>
    Private Sub MenuCheck(ByVal id As String, ByVal bCheck As Boolean)
        Dim nElement As HtmlElement
        On Error Resume Next
        With WebBrowser1.Document
            nElement = .GetElementById(id)
            If nElement IsNot Nothing Then
                ' Unchecking writes an empty value instead of removing the attribute, while a True
                ' flag writes "checked".
                If bCheck = False Then
                    nElement.SetAttribute("checked", "")
                Else
                    nElement.SetAttribute("checked", "checked")
                End If
            End If
        End With
    End Sub

    ''' <summary>
    ''' Selects a radio input by invoking its click member, where MenuCheck sets the checked
    ''' attribute instead. Errors and unknown ids are ignored in the same way.
    ''' </summary>
    Private Sub RadioCheck(ByVal id As String)
        Dim nElement As HtmlElement
        On Error Resume Next
        With WebBrowser1.Document
            nElement = .GetElementById(id)
            If nElement IsNot Nothing Then
                nElement.InvokeMember("click")
            End If
        End With
    End Sub

    ''' <summary>
    ''' Places the menu browser 5 pixels in from the viewport's right edge and 5 from its top.
    ''' Example: a viewport width of 1000 and a browser width of 220 give Left = 1000 - 220 - 5 =
    ''' 775. Errors are swallowed, so calling this before either control is laid out raises nothing.
    ''' </summary>
    Private Sub MoveMenu()
        On Error Resume Next
        WebBrowser1.Left = viewportLayout1.Width - WebBrowser1.Width - 5
        WebBrowser1.Top = 5
    End Sub 'MoveMenu

    ''' <summary>
    ''' Writes every snap, view and projection flag held by the form into the menu page so the page
    ''' matches the current state. The error handler reports a failure and then resumes at the next
    ''' statement, so one failing call does not stop the ones after it.
    ''' </summary>
    Private Sub MenuCheckAll()
        On Error GoTo ErrHandler

        MenuCheck("snap_point", pointRadioButtonChecked)
        MenuCheck("snap_quadrant", quadRadioButtonChecked)
        MenuCheck("snap_end", endRadioButtonChecked)
        MenuCheck("snap_tangent", TangentChecked)
        MenuCheck("snap_intersection", IntersectionChecked)
        MenuCheck("snap_perpendicular", PerpendicularChecked)
        MenuCheck("snap_mid", midRadioButtonChecked)
        MenuCheck("snap_cen", cenRadioButtonChecked)
        MenuCheck("snap_object_snap", objectSnapCheckBoxChecked)
        MenuCheck("snap_grid_snap", gridSnapCheckBoxChecked)
        MenuCheck("view_grid", GridChecked)
        MenuCheck("view_origin", OriginChecked)
        MenuCheck("view_wireframe", WireframeChecked)
        MenuCheck("view_plane_xy", XYChecked)
        MenuCheck("view_plane_yz", YZChecked)
        MenuCheck("view_plane_zx", ZXChecked)
        MenuCheck("view_plane_by_face", FaceChecked)

        ' Each pcd_ flag goes to the checkbox whose id has exactly the same name.
        MenuCheck("pcd_front", pcd_front)
        MenuCheck("pcd_top", pcd_top)
        MenuCheck("pcd_bottom", pcd_bottom)
        MenuCheck("pcd_left_side", pcd_left_side)
        MenuCheck("pcd_right_side", pcd_right_side)
        MenuCheck("pcd_rear", pcd_rear)
        MenuCheck("pcd_isometric", pcd_isometric)

        ' Sheet size and projection are stored as numeric codes. The values 1 and 2 click the
        ' matching radio button; any other value clicks neither, so the page keeps whatever it
        ' showed before.
        If pcr_sheetsize = 1 Then
            RadioCheck("pcr_small")
        ElseIf pcr_sheetsize = 2 Then
            RadioCheck("pcr_large")
        End If

        If pcr_projection = 1 Then
            RadioCheck("pcr_first")
        ElseIf pcr_projection = 2 Then
            RadioCheck("pcr_third")
        End If
        ' Exit Sub keeps the normal path from falling into the error handler below.
        Exit Sub
ErrHandler:
        ShowErrorMessage(Err.Description, "Sub MenuCheckAll", "Form1.vb")
        Resume Next
    End Sub

#End Region

    ''' <summary>
    ''' Handles raw keys in the viewport. F2 and F1 are served directly here; every other key code
    ''' goes to DoKeyDown along with the viewport's current Alt and Control flags.
    ''' </summary>
    Private Sub viewportLayout1_KeyDown(ByVal sender As Object, ByVal e As System.Windows.Forms.KeyEventArgs) Handles viewportLayout1.KeyDown
        If e.KeyCode = Keys.F2 Then
            viewportLayout1.ToggleQuadPlane()
            e.Handled = True
        ElseIf e.KeyCode = Keys.F1 Then
            ' F1 is not marked handled, unlike F2, so the key continues through normal processing
            ' after Help returns.
            viewportLayout1.Help()
        Else
            Dim KeyCodeLong As Integer
            ' The key code is copied into a local because the event's KeyCode is read-only; the
            ' local's value can then be checked after DoKeyDown.
            KeyCodeLong = e.KeyCode
            DoKeyDown(KeyCodeLong, viewportLayout1.AltKeyPressed, viewportLayout1.ControlKeyPressed)
            ' A zero code after DoKeyDown means the key was consumed. The event is marked handled,
            ' SuppressKeyPress stops the matching KeyPress from being raised, and both modifier
            ' flags are cleared so they do not carry over to the next key.
            If KeyCodeLong = 0 Then
                e.Handled = True
                e.SuppressKeyPress = True
                viewportLayout1.ControlKeyPressed = False
                viewportLayout1.AltKeyPressed = False
            End If
        End If

    End Sub 'viewportLayout1_KeyDown

    ''' <summary>
    ''' Handles typed characters. The value passed on comes from AscW, so it is a character code,
    ''' not a Keys value; on this path DoKeyDown receives character codes.
    ''' </summary>
    Private Sub viewportLayout1_KeyPress(ByVal sender As Object, ByVal e As System.Windows.Forms.KeyPressEventArgs) Handles viewportLayout1.KeyPress
        'Hace que glcontrol acepte los cursores "key down" y "key up"

        On Error GoTo ErrHandler

        ' The modifier flags are refreshed from oMouseViewportLayout1 before any dispatch, so what
        ' is passed below comes from that object rather than from this event.
        viewportLayout1.AltKeyPressed = oMouseViewportLayout1.KeyAlt
        viewportLayout1.ControlKeyPressed = oMouseViewportLayout1.KeyControl

        Dim KeyCodeLong As Integer
        KeyCodeLong = AscW(e.KeyChar)

        ' Keys constants are compared here with character codes. Enter (13) and Escape (27) equal
        ' the carriage-return and escape characters, so these two cases fire on the real keys.
        Select Case KeyCodeLong
            Case System.Windows.Forms.Keys.Enter
                ' Enter first confirms the current input and then validates any values typed into
                ' the viewport text boxes.
                viewportLayout1.Enter_Pressed()
                KeyCodeLong = 0
                viewportLayout1.ValidateTextBoxValues()
            Case System.Windows.Forms.Keys.Escape
                ' Escape first aborts the current operation and then discards any pending text-box
                ' input.
                viewportLayout1.Escape_Pressed()
                viewportLayout1.CancelTextBoxes()
            ' Character codes 8 (Keys.Back) and 46 (Keys.Delete) return here without reaching
            ' DoKeyDown.
            Case Keys.Delete, Keys.Back
                Exit Sub
            Case Keys.F8
                ' Character code 119 is a typed letter here, not the F8 key.
                Exit Sub
            Case Else
                DoKeyDown(KeyCodeLong, viewportLayout1.AltKeyPressed, viewportLayout1.ControlKeyPressed)
                ' When DoKeyDown leaves zero, the character is dropped by setting Handled and
                ' replacing KeyChar with the null character. The modifier flags are then reset, as
                ' in the KeyDown handlers.
                If KeyCodeLong = 0 Then
                    e.Handled = True
                    e.KeyChar = Chr(0)
                    viewportLayout1.ControlKeyPressed = False
                    viewportLayout1.AltKeyPressed = False
                End If
        End Select

        Exit Sub
' Any error is reported with the routine's name, and execution resumes at the following statement.
ErrHandler:
        ShowErrorMessage(Err.Description, "Sub viewportLayout1_KeyPress", "Form1.vb")
        Resume Next

    End Sub 'viewportLayout1_KeyPress

    ''' <summary>
    ''' Gives Button1 the same key handling as the viewport, so keys pressed while the button has
    ''' focus still drive drawing commands.
    ''' </summary>
    Private Sub Button1_KeyDown(ByVal sender As Object, ByVal e As System.Windows.Forms.KeyEventArgs) Handles Button1.KeyDown
        'Hace que glcontrol acepte los cursores "key down" y "key up"


        On Error GoTo ErrHandler

        ' F2 and F1 are handled exactly as in viewportLayout1_KeyDown.
        If e.KeyCode = Keys.F2 Then
            viewportLayout1.ToggleQuadPlane()
            e.Handled = True
        ElseIf e.KeyCode = Keys.F1 Then
            viewportLayout1.Help()
        Else
            ' Modifiers is tested for equality, so a flag is True only when that key is the sole
            ' modifier. Example: Control Or Alt leaves both flags False, and Control Or Shift
            ' leaves ControlKeyPressed False.
            viewportLayout1.AltKeyPressed = (e.Modifiers = Keys.Alt)
            viewportLayout1.ControlKeyPressed = (e.Modifiers = Keys.Control)

            Dim KeyCodeLong As Integer
            KeyCodeLong = e.KeyCode

            DoKeyDown(KeyCodeLong, viewportLayout1.AltKeyPressed, viewportLayout1.ControlKeyPressed)

            ' This follows the same zero-means-consumed convention as viewportLayout1_KeyDown.
            If KeyCodeLong = 0 Then
                e.Handled = True
                e.SuppressKeyPress = True
                viewportLayout1.ControlKeyPressed = False
                viewportLayout1.AltKeyPressed = False
            End If

        End If

        Exit Sub
ErrHandler:
        ShowErrorMessage(Err.Description, "Sub Button1_KeyDown", "Form1.vb")
        Resume Next

    End Sub

    ''' <summary>
    ''' Accepts a drag only when it carries a file list. Any other data gets no effect, so no
    ''' DragDrop is raised for it.
    ''' </summary>
    Private Sub viewportLayout1_DragEnter(ByVal sender As Object, ByVal e As System.Windows.Forms.DragEventArgs) Handles viewportLayout1.DragEnter

        If e.Data.GetDataPresent(DataFormats.FileDrop) Then
            e.Effect = DragDropEffects.Copy
        Else
            e.Effect = DragDropEffects.None
        End If

    End Sub 'viewportLayout1_DragEnter

    ''' <summary>
    ''' Loads a dropped file into the viewport, choosing the loader from the file's extension. If
    ''' the user cancels the save prompt, the whole handler stops at once and leaves the current
    ''' model as it is.
    ''' </summary>
    Private Sub viewportLayout1_DragDrop(ByVal sender As Object, ByVal e As System.Windows.Forms.DragEventArgs) Handles viewportLayout1.DragDrop


        ' Handle FileDrop data.
        Dim Cancel As Boolean
        If e.Data.GetDataPresent(DataFormats.FileDrop) Then

            ' Assign the files to an array.
            Focus()
            viewportLayout1.ClearAll()
            ' GetData returns an Object, so it is cast to String(), because FileDrop data is an
            ' array of full paths.
            Dim myFiles() As String = CType(e.Data.GetData(DataFormats.FileDrop), String())
            ' Loop through the array and add the files to the list.
            For Each sFile As String In myFiles

                Dim MyFileExts As String
                ' The extension is upper-cased and its leading dot removed. A drop of "Part.step"
                ' yields "STEP"; a file with no extension yields an empty string, which falls to
                ' Case Else.
                MyFileExts = UCase(My.Computer.FileSystem.GetFileInfo(sFile).Extension)
                If Mid(MyFileExts, 1, 1) = "." Then MyFileExts = Mid(MyFileExts, 2)
                ' MOD, STP/STEP and EYE each have their own loader; every other extension goes
                ' through the generic import path in Case Else.
                Select Case MyFileExts
                    Case "MOD"

                        ' If some file has been already opened and modified we ask if user wants to save it
                        If viewportLayout1.bIsChanged Then

                            ' The method 'AskForSave' will also save the file if necessary
                            Call AskForSave(Cancel)

                            ' If Cancel is True it means that user has clicked the [Cancel] button in the 'Save it?' dialog and so 
                            ' we do not want to open another file
                            If (Cancel) Then
                                ' This Exit Sub leaves the entire handler, not just this case, so
                                ' nothing after it is cleared or loaded.
                                Exit Sub
                            End If
                        End If
                        ' Before a MOD file is read, the model is reset in full: materials,
                        ' entities, selection, undo history and the last-file record are all
                        ' cleared, so the new file does not mix with the old one.
                        viewportLayout1.ClearAll()

                        viewportLayout1.Materials.Clear()
                        viewportLayout1.Entities.Clear()


                        viewportLayout1.DisableSelection()

                        viewportLayout1.ClearUndoRedo()

                        ' The eyeshot VertexArrays created at the opening time must be disposed here
                        viewportLayout1.HidenEntitiesVertices = Nothing

                        viewportLayout1.DeleteLastFile()

                        ' The changed flag is cleared before reading, so the freshly loaded file
                        ' starts out unmodified.
                        viewportLayout1.bIsChanged = False

                        ' Create the MODReader object
                        Dim rm As New MODReader(sFile)

                        ' Read the file
                        rm.ReadMOD(viewportLayout1, True)

                        viewportLayout1.ClearSectionEntities()

                        ' Store the opened filename
                        g_CurrentFileName = sFile
                        ' Only MOD loads record the dropped path as the current file and show it
                        ' in the title; the STEP and generic import paths clear the name instead.
                        Me.Text = sAppName & " - " & g_CurrentFileName

                        ' The file might take a while to read so we wait for the read process to complete
                        viewportLayout1.WaitBusy(30000)

                        viewportLayout1.ClearAll()


                        ' Zoom fit
                        viewportLayout1.ZoomFit()
                        viewportLayout1.Invalidate()


                    ' Unlike the MOD path, this path first clears the selection and never calls
                    ' Entities.Clear, so the converted entities are added to the viewport's
                    ' existing entity list.
                    Case "STP", "STEP"
                        ' If some file has been already opened and modified we ask if user wants to save it
                        viewportLayout1.ClearAllSelection()


                        If viewportLayout1.bIsChanged Then

                            ' The method 'AskForSave' will also save the file if necessary
                            Call AskForSave(Cancel)

                            ' If Cancel is True it means that user has clicked the [Cancel] button in the 'Save it?' dialog and so 
                            ' we do not want to open another file
                            If (Cancel) Then
                                Exit Sub
                            End If
                        End If


                        ' Create the STEP reader object
                        Dim rs As New ReadSTEP(sFile, False)
                        ' DoWork is called directly rather than posted with StartWork, so the read
                        ' runs on this thread and has finished before the log is read.
                        rs.DoWork()
                        ' The reader's log is captured up front and is shown only when no entity
                        ' list comes back.
                        Dim sLog As String = rs.Log.ToString

                        ' Loop all reading entities and convert every Solid3D to Solid using smoothing angle.
                        ' by default Solid3D are of facetted type
                        If (Not rs.Entities Is Nothing) Then
                            For Each ent As Entity In rs.Entities
                                If TypeOf ent Is Solid3D Then
                                    Dim s3 As Solid3D = ent

                                    ' Each Solid3D is tessellated and rebuilt as a Solid. If the
                                    ' rebuild returns Nothing, that entity is skipped, so one
                                    ' failed conversion drops only that solid and the loop
                                    ' continues.
                                    Dim s As Solid = s3.ConvertToMesh(0.001, 1, CType(5, Mesh.natureType), True).ConvertToSolid()

                                    If s IsNot Nothing Then
                                        ' Assign the color method and color inherited from the original solid
                                        s.ColorMethod = ent.ColorMethod
                                        s.Color = ent.Color
                                        viewportLayout1.Entities.Add(s)
                                    End If
                                Else
                                    ' Entities that are not Solid3D are added unchanged.
                                    viewportLayout1.Entities.Add(ent)
                                End If
                            Next
                            viewportLayout1.ZoomFit()
                            viewportLayout1.Invalidate()
                        Else
                            If sLog = "" Then
                                sLog = "No entities found"
                            End If
                            MsgBox(sLog)
                        End If
                        ' Whether or not anything loaded, the model is marked unchanged and the
                        ' current file name is cleared, so the title shows only the application
                        ' name.
                        viewportLayout1.bIsChanged = False
                        g_CurrentFileName = ""
                        Me.Text = sAppName
                        viewportLayout1.WaitBusy(30000)
                        viewportLayout1.ClearAll()
                        ' Zoom fit
                        viewportLayout1.ZoomFit()
                        viewportLayout1.Invalidate()

                    Case "EYE"

                        ' If some file has been already opened and modified we ask if user wants to save it
                        If viewportLayout1.bIsChanged Then

                            ' The method 'AskForSave' will also save the file if necessary
                            Call AskForSave(Cancel)

                            ' If Cancel is True it means that user has clicked the [Cancel] button in the 'Save it?' dialog and so 
                            ' we do not want to open another file
                            If (Cancel) Then
                                Exit Sub
                            End If
                        End If

                        Dim readContentType As contentType

                        ' Read both geometry and tessellation
                        readContentType = contentType.GeometryAndTessellation

                        ' Create the Eyeshot reader object
                        Dim rr As New ReadFile(sFile, readContentType)

                        ' Post the work. Jobs will be executed in a separate thread and the control will return immediately 
                        viewportLayout1.StartWork(rr)

                        ' The view is set right after the work is posted, while the read may still
                        ' be running in the background.
                        viewportLayout1.SetView(CType(8, viewType), True, viewportLayout1.AnimateCamera)

                        ' The eye file might take a while to read so we wait for the read process to complete
                        viewportLayout1.WaitBusy(30000)
                        ' These steps run after WaitBusy, so zoom-to-fit measures the loaded
                        ' geometry rather than a partly read model.
                        viewportLayout1.ClearAll()

                        ' Zoom fit
                        viewportLayout1.ZoomFit()
                        viewportLayout1.Invalidate()
                        ' Here bIsChanged is cleared only after the wait, whereas the MOD path
                        ' clears it before reading.
                        viewportLayout1.bIsChanged = False
                    Case Else

                        ' If some file has been already opened and modified we ask if user wants to save it
                        If viewportLayout1.bIsChanged Then

                            ' The method 'AskForSave' will also save the file if necessary
                            Call AskForSave(Cancel)

                            ' If Cancel is True it means that user has clicked the [Cancel] button in the 'Save it?' dialog and so 
                            ' we do not want to open another file
                            If (Cancel) Then
                                Exit Sub
                            End If
                        End If

                        ' The generic path ends any active text-box input and disables selection
                        ' before importing.
                        viewportLayout1.EndTextBoxes()
                        viewportLayout1.ClearAll()

                        viewportLayout1.DisableSelection()

                        ' Select the ImportFilterIndex according to the extension
                        Select Case MyFileExts

                            Case "MOD"
                                viewportLayout1.ImportFilterIndex = 1
                            Case "STL"
                                viewportLayout1.ImportFilterIndex = 2
                            Case "DXF"
                                viewportLayout1.ImportFilterIndex = 3
                            Case "DWG"
                                viewportLayout1.ImportFilterIndex = 4
                            Case "XML"
                                viewportLayout1.ImportFilterIndex = 5
                            Case "IGES"
                                viewportLayout1.ImportFilterIndex = 6
                            Case "STEP"
                                viewportLayout1.ImportFilterIndex = 7
                            Case "STP"
                                viewportLayout1.ImportFilterIndex = 8
                            Case "IFC"
                                viewportLayout1.ImportFilterIndex = 9
                            Case "IFCZIP"
                                viewportLayout1.ImportFilterIndex = 10
                            Case "ASC"
                                viewportLayout1.ImportFilterIndex = 11
                            Case "OBJ"
                                viewportLayout1.ImportFilterIndex = 12
                            Case "LAS"
                                viewportLayout1.ImportFilterIndex = 13
                            Case "3DS"
                                viewportLayout1.ImportFilterIndex = 14
                            Case "EYE"
                                viewportLayout1.ImportFilterIndex = 15

                        End Select

                        viewportLayout1.ImportFile = sFile

                        viewportLayout1.drawingImportPoint = False
                        Dim dwgPoint As New Point3D(0, 0, 0)
                        Dim Scale As Integer
                        Scale = 1

                        'We are going to the drawing origen
                        viewportLayout1.PauseOverlay = True
                        ' The overlay stays paused from just before DoImport until after the wait,
                        ' zoom and redraw, and is resumed only at the end of this case.
                        viewportLayout1.DoImport(True, dwgPoint, Scale)

                        ' The files might take a while to read so we wait for the read process to complete
                        viewportLayout1.WaitBusy(30000)

                        viewportLayout1.ClearAll()

                        ' Zoom fit
                        viewportLayout1.ZoomFit()
                        viewportLayout1.Invalidate()

                        ' As in the STEP path, the import is not tied to a file name: bIsChanged
                        ' is cleared and the title is reset to the application name.
                        viewportLayout1.bIsChanged = False

                        viewportLayout1.PauseOverlay = False

                        g_CurrentFileName = ""
                        Me.Text = sAppName

                End Select
                ' Exit For ends the loop after the first path, so when several files are dropped
                ' only the first one is loaded.
                Exit For
            Next

        End If

    End Sub 'viewportLayout1_DragDrop

#End Region

    ''' <summary>
    ''' The menu handlers from here on are thin wrappers. Each forwards the click to one command
    ''' routine with a matching name, which holds the actual logic.
    ''' </summary>
    Private Sub NEWToolStripMenuItem_Click(ByVal sender As Object, ByVal e As System.EventArgs)
        file_new()
    End Sub

    Private Sub OPENToolStripMenuItem_Click(ByVal sender As Object, ByVal e As System.EventArgs) Handles OPENToolStripMenuItem.Click
        file_open()
    End Sub

    Private Sub SAVEToolStripMenuItem_Click(ByVal sender As Object, ByVal e As System.EventArgs)
        file_save()
    End Sub

    Private Sub SAVEASToolStripMenuItem_Click(ByVal sender As Object, ByVal e As System.EventArgs)
        file_save_as()
    End Sub

    Private Sub IMPORTToolStripMenuItem_Click(ByVal sender As System.Object, ByVal e As System.EventArgs)
        file_import()
    End Sub

    Private Sub EXPORTToolStripMenuItem_Click(ByVal sender As System.Object, ByVal e As System.EventArgs)
        file_export()
    End Sub

    Private Sub PAGESETUPToolStripMenuItem_Click(ByVal sender As System.Object, ByVal e As System.EventArgs)
        file_page_setup()
    End Sub

    Private Sub PRINTToolStripMenuItem_Click(ByVal sender As System.Object, ByVal e As System.EventArgs)
        file_print()
    End Sub

    Private Sub PRINTPREVIEWToolStripMenuItem_Click(ByVal sender As System.Object, ByVal e As System.EventArgs)
        file_print_preview()
    End Sub

    ''' <summary>
    ''' Any error raised while the form closes is reported, and execution resumes so this handler
    ''' still returns normally.
    ''' </summary>
    Private Sub ExitToolStripMenuItem_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles EXITToolStripMenuItem.Click
        On Error GoTo ErrHandler
        Me.Close()
        Exit Sub
ErrHandler:
        ShowErrorMessage(Err.Description, "Sub ExitToolStripMenuItem_Click", "Form1.vb")
        Resume Next
    End Sub

    Private Sub UNDOToolStripMenuItem_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles UNDOToolStripMenuItem.Click
        edit_undo()
    End Sub

    Private Sub REDOToolStripMenuItem_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles REDOToolStripMenuItem.Click
        edit_redo()
    End Sub

    Private Sub COPYToolStripMenuItem_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles COPYToolStripMenuItem.Click
        edit_copy()
    End Sub

    Private Sub PASTEToolStripMenuItem_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles PASTEToolStripMenuItem.Click
        edit_paste()
    End Sub

    Private Sub CUTToolStripMenuItem_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles CUTToolStripMenuItem.Click
        edit_cut()
    End Sub

    Private Sub DELETEToolStripMenuItem_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles DELETEToolStripMenuItem.Click
        edit_delete()
    End Sub

    Private Sub CANCELToolStripMenuItem_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles CANCELToolStripMenuItem.Click
        edit_cancel()
    End Sub

    Private Sub ZOOMINToolStripMenuItem_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles ZOOMINToolStripMenuItem.Click
        view_zoom_in()
    End Sub

    Private Sub ZOOMOUTToolStripMenuItem_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles ZOOMOUTToolStripMenuItem.Click
        view_zoom_out()
    End Sub

    Private Sub ZOOMWINDOWToolStripMenuItem_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles ZOOMWINDOWToolStripMenuItem.Click
        view_zoom_window()
    End Sub

    Private Sub ZOOMFITToolStripMenuItem_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles ZOOMFITToolStripMenuItem.Click
        view_zoom_fit()
    End Sub

    Private Sub PANToolStripMenuItem_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles PANToolStripMenuItem.Click
        view_pan()
    End Sub

    Private Sub GRIDToolStripMenuItem_Click(ByVal sender As System.Object, ByVal e As System.EventArgs)
        view_grid()
    End Sub

    Private Sub ORIGINToolStripMenuItem_Click(ByVal sender As System.Object, ByVal e As System.EventArgs)
        view_origin()
    End Sub

    Private Sub SELECTALLToolStripMenuItem_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles SELECTALLToolStripMenuItem.Click
        select_select_all()
    End Sub

    Private Sub UNSELECTToolStripMenuItem_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles UNSELECTToolStripMenuItem.Click
        select_unselect()
    End Sub

    Private Sub INVERTSELECTIONToolStripMenuItem_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles INVERTSELECTIONToolStripMenuItem.Click
        select_invert_selection()
    End Sub

    Private Sub BYPICKToolStripMenuItem_Click(ByVal sender As System.Object, ByVal e As System.EventArgs)
        select_by_pick()
    End Sub

    Private Sub BYBOXToolStripMenuItem_Click(ByVal sender As System.Object, ByVal e As System.EventArgs)
        select_by_box()
    End Sub

    Private Sub BYPOLYToolStripMenuItem_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles BYPOLYToolStripMenuItem.Click
        select_by_poly()
    End Sub

    Private Sub BYBOXENCLOSEDToolStripMenuItem_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles BYBOXENCLOSEDToolStripMenuItem.Click
        select_by_box_enclosed()
    End Sub

    Private Sub BYPOLYENCLOSEDToolStripMenuItem_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles BYPOLYENCLOSEDToolStripMenuItem.Click
        select_by_poly_enclosed()
    End Sub

    Private Sub ENDToolStripMenuItem_Click(ByVal sender As System.Object, ByVal e As System.EventArgs)
        snap_end()
    End Sub

    Private Sub MIDToolStripMenuItem_Click(ByVal sender As System.Object, ByVal e As System.EventArgs)
        snap_mid()
    End Sub

    Private Sub CENTERToolStripMenuItem_Click(ByVal sender As System.Object, ByVal e As System.EventArgs)
        snap_cen()
    End Sub

    Private Sub POINTToolStripMenuItem_Click(ByVal sender As System.Object, ByVal e As System.EventArgs)
        snap_point()
    End Sub

    Private Sub QUADRANTToolStripMenuItem_Click(ByVal sender As System.Object, ByVal e As System.EventArgs)
        snap_quadrant()
    End Sub

    Private Sub TANGENTToolStripMenuItem_Click(ByVal sender As System.Object, ByVal e As System.EventArgs)
        snap_tangent()
    End Sub

    Private Sub INTERSECTIONToolStripMenuItem_Click(ByVal sender As System.Object, ByVal e As System.EventArgs)
        snap_intersection()
    End Sub

    Private Sub PERPENDICULARToolStripMenuItem_Click(ByVal sender As System.Object, ByVal e As System.EventArgs)
        snap_perpendicular()
    End Sub

    Private Sub POINTSToolStripMenuItem_Click(ByVal sender As System.Object, ByVal e As System.EventArgs)
        p_2d_drafting_points()
    End Sub

    Private Sub POLYLINEToolStripMenuItem_Click(ByVal sender As System.Object, ByVal e As System.EventArgs)
        p_2d_drafting_polyline()
    End Sub

    Private Sub SINGLELINEToolStripMenuItem_Click(ByVal sender As System.Object, ByVal e As System.EventArgs)
        p_2d_drafting_single_line()
    End Sub

    Private Sub RECTANGLEToolStripMenuItem_Click(ByVal sender As System.Object, ByVal e As System.EventArgs)
        p_2d_drafting_rectangle()
    End Sub

    Private Sub CIRCLEToolStripMenuItem_Click(ByVal sender As System.Object, ByVal e As System.EventArgs)
        p_2d_drafting_circle()
    End Sub

    Private Sub ARCToolStripMenuItem_Click(ByVal sender As System.Object, ByVal e As System.EventArgs)
        p_2d_drafting_arc()
    End Sub

    Private Sub SPLINEToolStripMenuItem_Click(ByVal sender As System.Object, ByVal e As System.EventArgs)
        p_2d_drafting_spline()
    End Sub

    Private Sub ELLIPSEToolStripMenuItem_Click(ByVal sender As System.Object, ByVal e As System.EventArgs)
        p_2d_drafting_elipse()
    End Sub

    Private Sub ELLIPTICALARCToolStripMenuItem_Click(ByVal sender As System.Object, ByVal e As System.EventArgs)
        p_2d_drafting_elipticalarc()
    End Sub

    Private Sub TEXTToolStripMenuItem_Click(ByVal sender As System.Object, ByVal e As System.EventArgs)
        p_2d_text()
    End Sub

    Private Sub LINEARToolStripMenuItem_Click(ByVal sender As System.Object, ByVal e As System.EventArgs)
        p_2d_drafting_dimensions_linear()
    End Sub

    Private Sub ALIGNEDToolStripMenuItem_Click(ByVal sender As System.Object, ByVal e As System.EventArgs)
        p_2d_drafting_dimensions_aligned()
    End Sub

    Private Sub RADIALToolStripMenuItem_Click(ByVal sender As System.Object, ByVal e As System.EventArgs)
        p_2d_drafting_dimensions_radial()
    End Sub

    Private Sub DIAMETRICToolStripMenuItem_Click(ByVal sender As System.Object, ByVal e As System.EventArgs)
        p_2d_drafting_dimensions_diametric()
    End Sub

    Private Sub ANGULARToolStripMenuItem_Click(ByVal sender As System.Object, ByVal e As System.EventArgs)
        p_2d_drafting_dimensions_angular()
    End Sub

    Private Sub TRIMToolStripMenuItem_Click(ByVal sender As System.Object, ByVal e As System.EventArgs)
        p_2d_editing_tools_trim()
    End Sub

    Private Sub FILLETToolStripMenuItem_Click(ByVal sender As System.Object, ByVal e As System.EventArgs)
        p_2d_editing_tools_fillet()
    End Sub

    Private Sub EXTENDToolStripMenuItem_Click(ByVal sender As System.Object, ByVal e As System.EventArgs)
        p_2d_editing_tools_extend()
    End Sub

    Private Sub ARCFILLETToolStripMenuItem_Click(ByVal sender As System.Object, ByVal e As System.EventArgs)
        p_2d_editing_tools_arc_fillet()
    End Sub

    Private Sub CHAMFERToolStripMenuItem_Click(ByVal sender As System.Object, ByVal e As System.EventArgs)
        p_2d_editing_tools_chamfer()
    End Sub

    Private Sub OFFSETToolStripMenuItem_Click(ByVal sender As System.Object, ByVal e As System.EventArgs)
        p_2d_editing_tools_offset()
    End Sub

    Private Sub RECTANGULARARRAYSToolStripMenuItem_Click(ByVal sender As System.Object, ByVal e As System.EventArgs)
        p_2d_editing_tools_rectangular_arrays()
    End Sub

    Private Sub POLARARRAYSToolStripMenuItem_Click(ByVal sender As System.Object, ByVal e As System.EventArgs)
        p_2d_editing_tools_polar_arrays()
    End Sub

    Private Sub MIRRORToolStripMenuItem_Click(ByVal sender As System.Object, ByVal e As System.EventArgs)
        p_2d_editing_tools_mirror()
    End Sub

    Private Sub MOVEToolStripMenuItem_Click(ByVal sender As System.Object, ByVal e As System.EventArgs)
        p_2d_editing_tools_move()
    End Sub

    Private Sub SCALEToolStripMenuItem_Click(ByVal sender As System.Object, ByVal e As System.EventArgs)
        p_2d_editing_tools_scale()
    End Sub

    Private Sub ROTATEToolStripMenuItem_Click(ByVal sender As System.Object, ByVal e As System.EventArgs)
        p_2d_editing_tools_rotate()
    End Sub

    Private Sub TOPLEFTToolStripMenuItem_Click(ByVal sender As System.Object, ByVal e As System.EventArgs)
        p_2d_editing_tools_align_top_left()
    End Sub

    Private Sub TOPMIDDLEToolStripMenuItem_Click(ByVal sender As System.Object, ByVal e As System.EventArgs)
        p_2d_editing_tools_align_top_middle()
    End Sub

    Private Sub TOPRIGHTToolStripMenuItem_Click(ByVal sender As System.Object, ByVal e As System.EventArgs)
        p_2d_editing_tools_align_top_right()
    End Sub

    Private Sub LEFTMIDDLEToolStripMenuItem_Click(ByVal sender As System.Object, ByVal e As System.EventArgs)
        p_2d_editing_tools_align_left_middle()
    End Sub

    Private Sub CENTERToolStripMenuItem1_Click(ByVal sender As System.Object, ByVal e As System.EventArgs)
        p_2d_editing_tools_align_center()
    End Sub

    Private Sub RIGHTMIDDLEToolStripMenuItem_Click(ByVal sender As System.Object, ByVal e As System.EventArgs)
        p_2d_editing_tools_align_right_middle()
    End Sub

    Private Sub BOTTOMLEFTToolStripMenuItem_Click(ByVal sender As System.Object, ByVal e As System.EventArgs)
        p_2d_editing_tools_align_bottom_left()
    End Sub

    Private Sub BOTTOMMIDDLEToolStripMenuItem_Click(ByVal sender As System.Object, ByVal e As System.EventArgs)
        p_2d_editing_tools_align_bottom_middle()
    End Sub

    Private Sub BOTTOMRIGHTToolStripMenuItem_Click(ByVal sender As System.Object, ByVal e As System.EventArgs)
        p_2d_editing_tools_align_bottom_right()
    End Sub

    Private Sub COPYToolStripMenuItem1_Click(ByVal sender As System.Object, ByVal e As System.EventArgs)
        p_2d_editing_tools_copy()
    End Sub

    Private Sub COPYINToolStripMenuItem_Click(ByVal sender As System.Object, ByVal e As System.EventArgs)
        p_2d_editing_tools_copy_in()
    End Sub

    Private Sub COPYOUTToolStripMenuItem_Click(ByVal sender As System.Object, ByVal e As System.EventArgs)
        p_2d_editing_tools_copy_out()
    End Sub

    Private Sub EXPLODEToolStripMenuItem_Click(ByVal sender As System.Object, ByVal e As System.EventArgs)
        p_2d_editing_tools_explode()
    End Sub

    Private Sub MERGELINESToolStripMenuItem_Click(ByVal sender As System.Object, ByVal e As System.EventArgs)
        p_2d_editing_tools_pedit()
    End Sub

    Private Sub SETCOLORToolStripMenuItem_Click(ByVal sender As System.Object, ByVal e As System.EventArgs)
        set_color()
    End Sub

    Private Sub DISTANCEToolStripMenuItem_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles DISTANCEToolStripMenuItem.Click
        information_distance()

    End Sub

    ''' <summary>
    ''' Opens FormTOPO as a modal dialog. The call blocks until the dialog closes, and the reference
    ''' is then set to Nothing.
    ''' </summary>
    Private Sub GOOGLEToolStripMenuItem_Click(sender As System.Object, e As System.EventArgs)
        Dim child As New FormTOPO
        child.ShowDialog()
        child = Nothing
    End Sub

    Private Sub LENGTHToolStripMenuItem_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles LENGTHToolStripMenuItem.Click
        information_lenght()
    End Sub

    ''' <summary>
    ''' The About dialog, and the parameters dialog below it, follow the same modal pattern:
    ''' ShowDialog blocks until the dialog closes, and the local is then set to Nothing.
    ''' </summary>
    Private Sub ABOUTToolStripMenuItem_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles ABOUTToolStripMenuItem.Click
        Dim BoxAbout As New frmAbout
        BoxAbout.ShowDialog()
        BoxAbout = Nothing
    End Sub

    Private Sub PARAMETERSToolStripMenuItem_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles PARAMETERSToolStripMenuItem.Click
        Dim parameterform As New frmParameters
        parameterform.ShowDialog()
        parameterform = Nothing
    End Sub

    Private Sub SIMULATEGCODEToolStripMenuItem_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles SIMULATEGCODEToolStripMenuItem.Click
        Simulate_GCODE()
    End Sub

    Private Sub ACTIVATATIONToolStripMenuItem_Click(sender As System.Object, e As System.EventArgs) Handles ACTIVATATIONToolStripMenuItem.Click
        ActivateProgram()
    End Sub

    Private Sub viewportLayout1_SelectionChanged(ByVal sender As Object, ByVal e As devDept.Eyeshot.ViewportLayout.SelectionChangedEventArgs) Handles viewportLayout1.SelectionChanged

    End Sub

    Private Sub CREATEGCODEToolStripMenuItem_Click(sender As System.Object, e As System.EventArgs) Handles CREATEGCODEToolStripMenuItem.Click
        Create_GCODE()
    End Sub

    Private Sub AREAToolStripMenuItem_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles AREAToolStripMenuItem.Click
        information_area()
    End Sub

    Private Sub DIAMETERToolStripMenuItem_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles DIAMETERToolStripMenuItem.Click
        information_diameter()
    End Sub


    Private Sub ENTITYDATAToolStripMenuItem_Click(sender As System.Object, e As System.EventArgs)
        information_entity_data()
    End Sub

    Private Sub MOVEORIGINToolStripMenuItem_Click(sender As System.Object, e As System.EventArgs)
        p_2d_Move_origin()
    End Sub

    ''' <summary>
    ''' This only raises the viewport's bSimulateStop flag; the click itself halts nothing here.
    ''' </summary>
    Private Sub ButtonStop_MouseClick(ByVal sender As System.Object, ByVal e As System.Windows.Forms.MouseEventArgs) Handles ButtonStop.MouseClick
        viewportLayout1.bSimulateStop = True
    End Sub

    'Form overrides dispose to clean up the component list.
    <System.Diagnostics.DebuggerNonUserCode()> _
    Protected Overrides Sub Dispose(ByVal disposing As Boolean)
        ' Designer components are disposed only when disposing is True. The base Dispose runs in
        ' Finally, so it executes even if disposing the components throws.
        Try
            If disposing AndAlso components IsNot Nothing Then
                components.Dispose()
            End If
        Finally
            MyBase.Dispose(disposing)
        End Try
    End Sub

    'Required by the Windows Form Designer

End Class
