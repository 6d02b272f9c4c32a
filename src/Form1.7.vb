' Menu and toolbar handlers on the main form that drive the CAD viewport control viewportLayout1.
' They cover selection modes, 2D edits (copy, explode, pedit, project, align), 3D face edits, DXF
' saving, and G-code creation and simulation from ini-file parameters. Most handlers follow one
' pattern: call EndTextBoxes and ClearAll to drop any pending input, then either act at once on
' the current selection or arm a Command* flag so the viewport finishes the operation after the
' user picks something. The handlers share state through the viewport (SelectedNumber, FaceV,
' EdgeLines, Command2DAlign, bIsChanged) and through the globals g_CurrentFileName and g_DemoMode.
' Errors go to ShowErrorMessage and then Resume Next, so a failing call is reported and the
' routine carries on with the next statement.
Imports devDept.CommandLineParser
Imports devDept.Eyeshot
Imports devDept.Eyeshot.Entities
Imports devDept
Imports devDept.Eyeshot.Camera
Imports devDept.Eyeshot.Translators
Imports devDept.Geometry
Imports System.Math
Imports System.Data.SQLite
Partial Public Class Form1
    Inherits System.Windows.Forms.Form

    'vars


    'end vars

    Private Sub p_3d_tools_revolve_surface_cut()
        On Error GoTo ErrorHandler


        viewportLayout1.EndTextBoxes()
        viewportLayout1.ClearAll()

        If viewportLayout1.SelectedNumber = 0 Then
            viewportLayout1.SelectAll2D()
        Else
            viewportLayout1.DeSelectAll3D()
        End If

        ' SelectedNumber is read again after the selection change, so the revolve is armed only if
        ' something is still selected. If the count is zero, the routine ends with nothing armed.
        If viewportLayout1.SelectedNumber <> 0 Then
            viewportLayout1.DisableSelection()
            ' The revolve settings are set before StartTextBoxes, so the input boxes open with the
            ' command and both material-removal options already in place.
            viewportLayout1.CommandRevolveLine = 2
            viewportLayout1.OptionRemoveMaterial = True
            viewportLayout1.OptionUseRemoveMaterial = True
            viewportLayout1.StartTextBoxes()
        End If


        Exit Sub
ErrorHandler:
        ShowErrorMessage(Err.Description, "Sub p_3d_tools_revolve_surface_cut", "Form1.vb")
        Resume Next
    End Sub

    ''' <summary>
    ''' Passes straight through to the viewport routine of the same name; the only added behaviour
    ''' is the error reporting.
    ''' </summary>
    Private Sub select_select_edge()
        On Error GoTo ErrorHandler

        viewportLayout1.select_select_edge()

        Exit Sub
ErrorHandler:
        ShowErrorMessage(Err.Description, "Sub select_select_edge", "Form1.vb")
        Resume Next
    End Sub

    Private Sub select_select_face()
        On Error GoTo ErrorHandler

        viewportLayout1.select_select_face()

        Exit Sub
ErrorHandler:
        ShowErrorMessage(Err.Description, "Sub select_select_face", "Form1.vb")
        Resume Next
    End Sub

    ''' <summary>
    ''' Clears the selection without calling EndTextBoxes or ClearAll, so any command that is in
    ''' progress stays armed.
    ''' </summary>
    Private Sub select_unselect()
        On Error GoTo ErrorHandler

        viewportLayout1.Entities.ClearSelection()
        ' Invalidate asks the viewport to repaint, so the cleared highlight shows at once rather
        ' than on the next unrelated redraw.
        viewportLayout1.Invalidate()

        Exit Sub
ErrorHandler:
        ShowErrorMessage(Err.Description, "Sub select_unselect", "Form1.vb")
        Resume Next
    End Sub

    ''' <summary>
    ''' Selects every entity in two steps: ClearSelection leaves nothing selected, then
    ''' InvertSelection flips each entity's state, which selects all of them. For example, with 5
    ''' entities and 2 selected, the clear gives 0 and the invert gives 5.
    ''' </summary>
    Private Sub select_select_all()
        On Error GoTo ErrorHandler

        ' Pending text-box input and command state are cleared first, so the new full selection
        ' does not feed a half-finished command.
        viewportLayout1.EndTextBoxes()
        viewportLayout1.ClearAll()
        viewportLayout1.Entities.ClearSelection()
        viewportLayout1.Entities.InvertSelection()
        viewportLayout1.Invalidate()

        Exit Sub
ErrorHandler:
        ShowErrorMessage(Err.Description, "Sub select_select_all", "Form1.vb")
        Resume Next
    End Sub

    ''' <summary>
    ''' Flips the selected state of each entity and leaves pending text boxes and commands alone.
    ''' With 5 entities and 2 selected, 3 end up selected.
    ''' </summary>
    Private Sub select_invert_selection()
        On Error GoTo ErrorHandler

        viewportLayout1.Entities.InvertSelection()
        viewportLayout1.Invalidate()

        Exit Sub
ErrorHandler:
        ShowErrorMessage(Err.Description, "Sub select_invert_selection", "Form1.vb")
        Resume Next
    End Sub

    ''' <summary>
    ''' Ends any text-box input and arms pick selection; the viewport handles the pick itself.
    ''' </summary>
    Private Sub select_by_pick()
        On Error GoTo ErrorHandler

        viewportLayout1.EndTextBoxes()
        viewportLayout1.CommandSelectByPick = True
        Exit Sub
ErrorHandler:
        ShowErrorMessage(Err.Description, "Sub select_by_pick", "Form1.vb")
        Resume Next
    End Sub

    ''' <summary>
    ''' Sets the viewport action mode by casting the raw value 7 to actionType, then calls
    ''' DisableSelection after the mode has been set.
    ''' </summary>
    Private Sub select_by_box()
        On Error GoTo ErrorHandler

        viewportLayout1.EndTextBoxes()
        viewportLayout1.ActionMode = CType(7, devDept.Eyeshot.actionType)
        viewportLayout1.DisableSelection()
        Exit Sub
ErrorHandler:
        ShowErrorMessage(Err.Description, "Sub select_by_box", "Form1.vb")
        Resume Next
    End Sub

    ''' <summary>
    ''' Same pattern as select_by_box with action-mode value 8, but without the DisableSelection
    ''' call.
    ''' </summary>
    Private Sub select_by_poly()
        On Error GoTo ErrorHandler

        viewportLayout1.EndTextBoxes()
        viewportLayout1.ActionMode = CType(8, devDept.Eyeshot.actionType)
        Exit Sub
ErrorHandler:
        ShowErrorMessage(Err.Description, "Sub select_by_poly", "Form1.vb")
        Resume Next
    End Sub

    ''' <summary>
    ''' Sets action-mode value 13 directly. It does not call EndTextBoxes first, so any open text
    ''' boxes stay as they are.
    ''' </summary>
    Private Sub select_by_box_enclosed()
        On Error GoTo ErrorHandler

        viewportLayout1.ActionMode = CType(13, devDept.Eyeshot.actionType)
        Exit Sub
ErrorHandler:
        ShowErrorMessage(Err.Description, "Sub select_by_box_enclosed", "Form1.vb")
        Resume Next
    End Sub

    ''' <summary>
    ''' Sets action-mode value 14 directly and, like select_by_box_enclosed, leaves any open text
    ''' boxes untouched.
    ''' </summary>
    Private Sub select_by_poly_enclosed()
        On Error GoTo ErrorHandler

        viewportLayout1.ActionMode = CType(14, devDept.Eyeshot.actionType)
        Exit Sub
ErrorHandler:
        ShowErrorMessage(Err.Description, "Sub select_by_poly_enclosed", "Form1.vb")
        Resume Next
    End Sub

    ''' <summary>
    ''' Delegates to the viewport's CopyIn; no selection check or state reset happens here.
    ''' </summary>
    Private Sub p_2d_editing_tools_copy_in()
        On Error GoTo ErrorHandler

        viewportLayout1.CopyIn()

        Exit Sub
ErrorHandler:
        ShowErrorMessage(Err.Description, "Sub p_2d_editing_tools_copy_in", "Form1.vb")
        Resume Next
    End Sub

    Private Sub p_2d_editing_tools_copy_out()
        On Error GoTo ErrorHandler

        viewportLayout1.CopyOut()

        Exit Sub
ErrorHandler:
        ShowErrorMessage(Err.Description, "Sub p_2d_editing_tools_copy_out", "Form1.vb")
        Resume Next
    End Sub

    ''' <summary>
    ''' Arms the copy command only when something is selected. With an empty selection, only
    ''' EndTextBoxes runs and nothing else changes.
    ''' </summary>
    Private Sub p_2d_editing_tools_copy()
        On Error GoTo ErrorHandler


        viewportLayout1.EndTextBoxes()
        If viewportLayout1.SelectedNumber <> 0 Then
            viewportLayout1.ClearAll()
            ' ClearAll and DisableSelection run before CommandCopy is set, so old command state is
            ' gone and picking is off while the copy's text boxes take input.
            viewportLayout1.DisableSelection()
            viewportLayout1.CommandCopy = True
            viewportLayout1.StartTextBoxes()
        End If
        Exit Sub
ErrorHandler:
        ShowErrorMessage(Err.Description, "Sub p_2d_editing_tools_copy", "Form1.vb")
        Resume Next
    End Sub

    ''' <summary>
    ''' Explodes the selection. If nothing is selected, pick mode and the explode flag are both
    ''' armed so the viewport can finish after the user picks; otherwise DoExplode runs at once on
    ''' the current selection.
    ''' </summary>
    Private Sub p_2d_editing_tools_explode()
        On Error GoTo ErrorHandler

        viewportLayout1.EndTextBoxes()
        viewportLayout1.ClearAll()

        If viewportLayout1.SelectedNumber = 0 Then
            viewportLayout1.CommandSelectByPick = True
            viewportLayout1.CommandExplode = True
        Else
            ' CommandExplode is set even on the immediate path, so DoExplode sees the same flag
            ' state as the pick-driven path.
            viewportLayout1.CommandExplode = True
            viewportLayout1.DoExplode()
        End If

        Exit Sub
ErrorHandler:
        ShowErrorMessage(Err.Description, "Sub p_2d_editing_tools_explode", "Form1.vb")
        Resume Next
    End Sub

    ''' <summary>
    ''' Same two-way flow as explode: arm pick plus CommandPedit when nothing is selected, or run
    ''' DoPedit at once on the selection.
    ''' </summary>
    Private Sub p_2d_editing_tools_pedit()
        On Error GoTo ErrorHandler

        Dim b1 As Boolean
        Dim b2 As Boolean

        b1 = False
        b2 = False

        viewportLayout1.EndTextBoxes()
        viewportLayout1.ClearAll()

        If viewportLayout1.SelectedNumber = 0 Then
            viewportLayout1.CommandSelectByPick = True
            viewportLayout1.CommandPedit = True
        Else
            viewportLayout1.CommandPedit = True
            ' b1 and b2 both start False when passed to DoPedit; this routine never reads them
            ' afterwards.
            viewportLayout1.DoPedit(b1, b2)
        End If

        Exit Sub
ErrorHandler:
        ShowErrorMessage(Err.Description, "Sub p_2d_editing_tools_pedit", "Form1.vb")
        Resume Next
    End Sub

    ''' <summary>
    ''' Projects geometry onto a face, trying sources in a fixed priority: stored edge lines first,
    ''' then selected faces, then selected entities. If none of these exist, it arms face selection
    ''' so the projection runs after a face is picked.
    ''' </summary>
    Private Sub p_2d_editing_tools_project()
        ' Uses On Error Resume Next with no handler, so any failing call here is skipped silently
        ' rather than reported through ShowErrorMessage.
        On Error Resume Next

        Dim b1 As Boolean
        Dim iLoop As Integer
        Dim oLine As devDept.Eyeshot.Entities.Line

        b1 = False
        ' b1 records whether any faces are currently selected. The check is made before
        ' EndTextBoxes runs and is guarded against FaceV being Nothing.
        If Not viewportLayout1.FaceV Is Nothing Then
            If viewportLayout1.FaceV.Count <> 0 Then
                b1 = True
            End If
        End If

        viewportLayout1.EndTextBoxes()

        ' When EdgeLineCnt is nonzero but EdgeLines is Nothing, neither the edge path nor any of
        ' the fallback branches runs, and the routine does nothing more.
        If viewportLayout1.EdgeLineCnt <> 0 Then
            If Not viewportLayout1.EdgeLines Is Nothing Then
                viewportLayout1.EraseItemsToDelete()
                ' PushUndo is taken after pending deletions are erased but before any edge is
                ' projected, so one undo step reverses the whole batch of projections.
                viewportLayout1.PushUndo()
                For iLoop = 0 To viewportLayout1.EdgeLines.Count - 1
                    ' Each edge line is cloned, and DoProjectEdge receives the clone rather than
                    ' the stored edge line.
                    oLine = viewportLayout1.EdgeLines(iLoop).Clone
                    viewportLayout1.DoProjectEdge(oLine)
                Next
                Me.Invalidate()
                ' Marks the drawing as changed, then PushLast runs after the batch, and ClearAll
                ' drops the edge-line state used as this call's input.
                viewportLayout1.bIsChanged = True
                viewportLayout1.PushLast()
                viewportLayout1.ClearAll()
            End If
        Else
            If b1 = True Then
                viewportLayout1.CommandProjectFace = True
                ' DoProjectFace receives the last mouse click position, so the result depends on
                ' where the user clicked most recently.
                viewportLayout1.DoProjectFace(viewportLayout1.LastMouseClick)
                viewportLayout1.ClearAll()
            Else
                If viewportLayout1.SelectedNumber <> 0 Then
                    viewportLayout1.ClearAll()
                    viewportLayout1.CommandProjectEntities = True
                    viewportLayout1.DoProjectEntities()
                Else
                    viewportLayout1.ClearAll()
                    ' With no edges, faces or selection available, both flags are armed so that
                    ' picking a face completes the projection later.
                    viewportLayout1.CommandSelectFace = True
                    viewportLayout1.CommandProjectFace = True
                End If
            End If
        End If
    End Sub

    ''' <summary>
    ''' Deletes selected faces, or arms face selection when none are selected. When TextBoxMaxIndex
    ''' is nonzero, it does nothing at all.
    ''' </summary>
    Private Sub p_3d_editing_tools_delete_face()
        ' The face check runs under Resume Next, so a problem reading FaceV leaves b1 False
        ' instead of jumping to the handler. The later On Error GoTo then switches back to
        ' reported errors.
        On Error Resume Next

        Dim b1 As Boolean
        b1 = False
        If Not viewportLayout1.FaceV Is Nothing Then
            If viewportLayout1.FaceV.Count <> 0 Then
                b1 = True
            End If
        End If


        On Error GoTo ErrorHandler

        If viewportLayout1.TextBoxMaxIndex <> 0 Then

        Else
            viewportLayout1.EndTextBoxes()
            If b1 = True Then
                ' The immediate path deletes the faces and then calls ClearAll. The deferred path
                ' arms CommandSelectFace and CommandDeleteFace together, so the delete happens
                ' once a face is picked.
                viewportLayout1.DoDeleteSelectedFace()
                viewportLayout1.ClearAll()
            Else
                viewportLayout1.CommandSelectFace = True
                viewportLayout1.CommandDeleteFace = True
            End If
        End If

        Exit Sub
ErrorHandler:
        ShowErrorMessage(Err.Description, "Sub p_3d_editing_tools_delete_face", "Form1.vb")
        Resume Next
    End Sub

    ''' <summary>
    ''' Splits selected faces at the last mouse click, or arms face selection plus the split command
    ''' when no faces are selected. Like the project routine, it uses Resume Next throughout, so
    ''' errors are not reported.
    ''' </summary>
    Private Sub p_3d_editing_tools_split_face()
        On Error Resume Next
        Dim b1 As Boolean
        b1 = False
        If Not viewportLayout1.FaceV Is Nothing Then
            If viewportLayout1.FaceV.Count <> 0 Then
                b1 = True
            End If
        End If

        viewportLayout1.EndTextBoxes()
        If b1 = True Then
            ' Pending deletions are erased before the split. Unlike delete-face, no ClearAll
            ' follows, so face and command state are left as DoSplitFace leaves them.
            viewportLayout1.EraseItemsToDelete()
            viewportLayout1.CommandSplitFace = True
            viewportLayout1.DoSplitFace(viewportLayout1.LastMouseClick)
        Else
            viewportLayout1.CommandSelectFace = True
            viewportLayout1.CommandSplitFace = True
        End If
    End Sub

    ''' <summary>
    ''' Alignment works in two stages. A first call with a selection and no pending align has
    ''' GetAlignMinMax measure the selection; on success it clears the selection, arms pick mode and
    ''' stores the anchor name in Command2DAlign. A later call with an empty selection and an align
    ''' already pending only changes the anchor name, so the user can switch anchors before picking.
    ''' </summary>
    Private Sub p_2d_editing_tools_align_top_left()
        On Error GoTo ErrorHandler

        ' A call with a selection while an align is already pending does nothing. A call with no
        ' selection and no pending align also does nothing.
        If viewportLayout1.SelectedNumber <> 0 Then
            If viewportLayout1.Command2DAlign = "" Then

                viewportLayout1.EndTextBoxes()
                viewportLayout1.ClearAll()
                viewportLayout1.ClearAlign()

                ' If GetAlignMinMax returns False, the selection is cleared and Command2DAlign
                ' stays empty, so no alignment is armed.
                If viewportLayout1.GetAlignMinMax() = True Then

                    viewportLayout1.ClearAllSelection()
                    viewportLayout1.CommandSelectByPick = True
                    viewportLayout1.Command2DAlign = "top_left"
                Else
                    viewportLayout1.ClearAllSelection()

                End If

            End If
        Else
            If viewportLayout1.Command2DAlign <> "" Then
                viewportLayout1.Command2DAlign = "top_left"
            End If
        End If

        Exit Sub
ErrorHandler:
        ShowErrorMessage(Err.Description, "Sub p_2d_editing_tools_align_top_left", "Form1.vb")
        Resume Next
    End Sub

    ''' <summary>
    ''' Same two-stage flow as p_2d_editing_tools_align_top_left, using the anchor string
    ''' "top_middle".
    ''' </summary>
    Private Sub p_2d_editing_tools_align_top_middle()
        On Error GoTo ErrorHandler

        If viewportLayout1.SelectedNumber <> 0 Then
            If viewportLayout1.Command2DAlign = "" Then

                viewportLayout1.EndTextBoxes()
                viewportLayout1.ClearAll()
                viewportLayout1.ClearAlign()

                If viewportLayout1.GetAlignMinMax() = True Then

                    viewportLayout1.ClearAllSelection()
                    viewportLayout1.CommandSelectByPick = True
                    viewportLayout1.Command2DAlign = "top_middle"
                Else
                    viewportLayout1.ClearAllSelection()

                End If

            End If
        Else
            If viewportLayout1.Command2DAlign <> "" Then
                viewportLayout1.Command2DAlign = "top_middle"
            End If
        End If

        Exit Sub
ErrorHandler:
        ShowErrorMessage(Err.Description, "Sub p_2d_editing_tools_align_top_middle", "Form1.vb")
        Resume Next
    End Sub

    ''' <summary>
    ''' Same two-stage flow as p_2d_editing_tools_align_top_left, using the anchor string
    ''' "top_right".
    ''' </summary>
    Private Sub p_2d_editing_tools_align_top_right()
        On Error GoTo ErrorHandler

        If viewportLayout1.SelectedNumber <> 0 Then
            If viewportLayout1.Command2DAlign = "" Then

                viewportLayout1.EndTextBoxes()
                viewportLayout1.ClearAll()
                viewportLayout1.ClearAlign()

                If viewportLayout1.GetAlignMinMax() = True Then

                    viewportLayout1.ClearAllSelection()
                    viewportLayout1.CommandSelectByPick = True
                    viewportLayout1.Command2DAlign = "top_right"
                Else
                    viewportLayout1.ClearAllSelection()

                End If

            End If
        Else
            If viewportLayout1.Command2DAlign <> "" Then
                viewportLayout1.Command2DAlign = "top_right"
            End If
        End If

        Exit Sub
ErrorHandler:
        ShowErrorMessage(Err.Description, "Sub p_2d_editing_tools_align_top_right", "Form1.vb")
        Resume Next
    End Sub

    ''' <summary>
    ''' Same two-stage flow as p_2d_editing_tools_align_top_left, using the anchor string
    ''' "left_middle".
    ''' </summary>
    Private Sub p_2d_editing_tools_align_left_middle()
        On Error GoTo ErrorHandler

        If viewportLayout1.SelectedNumber <> 0 Then
            If viewportLayout1.Command2DAlign = "" Then

                viewportLayout1.EndTextBoxes()
                viewportLayout1.ClearAll()
                viewportLayout1.ClearAlign()

                If viewportLayout1.GetAlignMinMax() = True Then

                    viewportLayout1.ClearAllSelection()
                    viewportLayout1.CommandSelectByPick = True
                    viewportLayout1.Command2DAlign = "left_middle"
                Else
                    viewportLayout1.ClearAllSelection()

                End If

            End If
        Else
            If viewportLayout1.Command2DAlign <> "" Then
                viewportLayout1.Command2DAlign = "left_middle"
            End If
        End If

        Exit Sub
ErrorHandler:
        ShowErrorMessage(Err.Description, "Sub p_2d_editing_tools_align_left_middle", "Form1.vb")
        Resume Next
    End Sub

    ''' <summary>
    ''' Same two-stage flow as p_2d_editing_tools_align_top_left, using the anchor string "center".
    ''' </summary>
    Private Sub p_2d_editing_tools_align_center()
        On Error GoTo ErrorHandler

        If viewportLayout1.SelectedNumber <> 0 Then
            If viewportLayout1.Command2DAlign = "" Then

                viewportLayout1.EndTextBoxes()
                viewportLayout1.ClearAll()
                viewportLayout1.ClearAlign()

                If viewportLayout1.GetAlignMinMax() = True Then

                    viewportLayout1.ClearAllSelection()
                    viewportLayout1.CommandSelectByPick = True
                    viewportLayout1.Command2DAlign = "center"
                Else
                    viewportLayout1.ClearAllSelection()

                End If

            End If
        Else
            If viewportLayout1.Command2DAlign <> "" Then
                viewportLayout1.Command2DAlign = "center"
            End If
        End If

        Exit Sub
ErrorHandler:
        ShowErrorMessage(Err.Description, "Sub p_2d_editing_tools_align_center", "Form1.vb")
        Resume Next
    End Sub

    ''' <summary>
    ''' Same two-stage flow as p_2d_editing_tools_align_top_left, using the anchor string
    ''' "right_middle".
    ''' </summary>
    Private Sub p_2d_editing_tools_align_right_middle()
        On Error GoTo ErrorHandler

        If viewportLayout1.SelectedNumber <> 0 Then
            If viewportLayout1.Command2DAlign = "" Then

                viewportLayout1.EndTextBoxes()
                viewportLayout1.ClearAll()
                viewportLayout1.ClearAlign()

                If viewportLayout1.GetAlignMinMax() = True Then

                    viewportLayout1.ClearAllSelection()
                    viewportLayout1.CommandSelectByPick = True
                    viewportLayout1.Command2DAlign = "right_middle"
                Else
                    viewportLayout1.ClearAllSelection()

                End If

            End If
        Else
            If viewportLayout1.Command2DAlign <> "" Then
                viewportLayout1.Command2DAlign = "right_middle"
            End If
        End If

        Exit Sub
ErrorHandler:
        ShowErrorMessage(Err.Description, "Sub p_2d_editing_tools_align_right_middle", "Form1.vb")
        Resume Next
    End Sub

    ''' <summary>
    ''' Same two-stage flow as p_2d_editing_tools_align_top_left, using the anchor string
    ''' "bottom_left".
    ''' </summary>
    Private Sub p_2d_editing_tools_align_bottom_left()
        On Error GoTo ErrorHandler

        If viewportLayout1.SelectedNumber <> 0 Then
            If viewportLayout1.Command2DAlign = "" Then

                viewportLayout1.EndTextBoxes()
                viewportLayout1.ClearAll()
                viewportLayout1.ClearAlign()

                If viewportLayout1.GetAlignMinMax() = True Then

                    viewportLayout1.ClearAllSelection()
                    viewportLayout1.CommandSelectByPick = True
                    viewportLayout1.Command2DAlign = "bottom_left"
                Else
                    viewportLayout1.ClearAllSelection()

                End If

            End If
        Else
            If viewportLayout1.Command2DAlign <> "" Then
                viewportLayout1.Command2DAlign = "bottom_left"
            End If
        End If

        Exit Sub
ErrorHandler:
        ShowErrorMessage(Err.Description, "Sub p_2d_editing_tools_align_bottom_left", "Form1.vb")
        Resume Next
    End Sub

    ''' <summary>
    ''' Same two-stage flow as p_2d_editing_tools_align_top_left, using the anchor string
    ''' "bottom_middle".
    ''' </summary>
    Private Sub p_2d_editing_tools_align_bottom_middle()
        On Error GoTo ErrorHandler

        If viewportLayout1.SelectedNumber <> 0 Then
            If viewportLayout1.Command2DAlign = "" Then

                viewportLayout1.EndTextBoxes()
                viewportLayout1.ClearAll()
                viewportLayout1.ClearAlign()

                If viewportLayout1.GetAlignMinMax() = True Then

                    viewportLayout1.ClearAllSelection()
                    viewportLayout1.CommandSelectByPick = True
                    viewportLayout1.Command2DAlign = "bottom_middle"
                Else
                    viewportLayout1.ClearAllSelection()

                End If

            End If
        Else
            If viewportLayout1.Command2DAlign <> "" Then
                viewportLayout1.Command2DAlign = "bottom_middle"
            End If
        End If

        Exit Sub
ErrorHandler:
        ShowErrorMessage(Err.Description, "Sub p_2d_editing_tools_align_bottom_middle", "Form1.vb")
        Resume Next
    End Sub

    ''' <summary>
    ''' Same two-stage flow as p_2d_editing_tools_align_top_left, using the anchor string
    ''' "bottom_right".
    ''' </summary>
    Private Sub p_2d_editing_tools_align_bottom_right()
        On Error GoTo ErrorHandler

        If viewportLayout1.SelectedNumber <> 0 Then
            If viewportLayout1.Command2DAlign = "" Then

                viewportLayout1.EndTextBoxes()
                viewportLayout1.ClearAll()
                viewportLayout1.ClearAlign()

                If viewportLayout1.GetAlignMinMax() = True Then

                    viewportLayout1.ClearAllSelection()
                    viewportLayout1.CommandSelectByPick = True
                    viewportLayout1.Command2DAlign = "bottom_right"
                Else
                    viewportLayout1.ClearAllSelection()

                End If

            End If
        Else
            If viewportLayout1.Command2DAlign <> "" Then
                viewportLayout1.Command2DAlign = "bottom_right"
            End If
        End If

        Exit Sub
ErrorHandler:
        ShowErrorMessage(Err.Description, "Sub p_2d_editing_tools_align_bottom_right", "Form1.vb")
        Resume Next
    End Sub

    ''' <summary>
    ''' Shows a message box containing only the routine's own name; it does nothing to the model.
    ''' </summary>
    Private Sub p_3d_assembly_tools_mate_faces()
        On Error GoTo ErrorHandler

        MsgBox("p_3d_assembly_tools_mate_faces")

        Exit Sub
ErrorHandler:
        ShowErrorMessage(Err.Description, "Sub p_3d_assembly_tools_mate_faces", "Form1.vb")
        Resume Next
    End Sub

    ''' <summary>
    ''' Shows a message box containing only the routine's own name; it does nothing to the model.
    ''' </summary>
    Private Sub p_3d_assembly_tools_align_faces()
        On Error GoTo ErrorHandler

        MsgBox("p_3d_assembly_tools_align_faces")

        Exit Sub
ErrorHandler:
        ShowErrorMessage(Err.Description, "Sub p_3d_assembly_tools_align_faces", "Form1.vb")
        Resume Next
    End Sub

    ''' <summary>
    ''' Shows a message box containing only the routine's own name; it does nothing to the model.
    ''' </summary>
    Private Sub p_3d_assembly_tools_align_axes()
        On Error GoTo ErrorHandler

        MsgBox("p_3d_assembly_tools_align_axes")

        Exit Sub
ErrorHandler:
        ShowErrorMessage(Err.Description, "Sub p_3d_assembly_tools_align_axes", "Form1.vb")
        Resume Next
    End Sub

    ''' <summary>
    ''' Saves the drawing after a save dialog. The quad plane and arrow axis are removed while the
    ''' file is written and are drawn again afterwards. FilterIndex chooses between a direct write
    ''' through MODWriter and an export that is deferred until the dialog is gone.
    ''' </summary>
    Private Sub SaveAs()
        Dim b1 As Boolean
        On Error GoTo ErrorHandler

        Dim odlg As System.Windows.Forms.SaveFileDialog
        Dim sFilter As String

        odlg = New System.Windows.Forms.SaveFileDialog
        sFilter = "DXF files|*.DXF"
        odlg.Filter = sFilter
        odlg.AddExtension = True

        If odlg.ShowDialog() = System.Windows.Forms.DialogResult.OK Then
            viewportLayout1.RemoveQuadPlane()
            viewportLayout1.RemoveArrowAxis()

            ' SaveFileDialog.FilterIndex is 1-based, so Case 2 matches the second entry in the
            ' filter string and any other index takes Case Else.
            Select Case odlg.FilterIndex
                Case 2

                    viewportLayout1.RemoveQuadPlane()
                    viewportLayout1.RemoveArrowAxis()
                    ' PushTransparent and PopTransparent bracket the write, so the transparency
                    ' state in effect before saving comes back afterwards.
                    viewportLayout1.PushTransparent()
                    viewportLayout1.DoShowAll()
                    viewportLayout1.DeHighlightSelectable()
                    ' DoEvents lets the viewport process the repaint from DoShowAll and the
                    ' de-highlighting before the file is written.
                    System.Windows.Forms.Application.DoEvents()
                    viewportLayout1.EndTextBoxes()
                    viewportLayout1.ClearAll()

                    Dim writer As MODWriter = New MODWriter(odlg.FileName)
                    writer.SaveViewport(viewportLayout1, False)
                    ' bIsChanged is cleared and the current file name updated only when SaveFailed
                    ' is False. The title bar is rebuilt either way, so after a failure it still
                    ' shows the previous name.
                    If Not writer.SaveFailed Then viewportLayout1.bIsChanged = False
                    viewportLayout1.PopTransparent()
                    viewportLayout1.AddQuadPlane()
                    viewportLayout1.DrawUCSAxes()
                    If Not writer.SaveFailed Then g_CurrentFileName = odlg.FileName
                    Me.Text = sAppName & " - " & g_CurrentFileName

                Case Else

                    viewportLayout1.DoShowAll()
                    viewportLayout1.DeHighlightSelectable()
                    System.Windows.Forms.Application.DoEvents()
                    viewportLayout1.EndTextBoxes()
                    viewportLayout1.ClearAll()
                    viewportLayout1.DisableSelection()

                    ' This branch only records the target and sets b1. The export itself runs
                    ' below, after the dialog is released and DoEvents has run.
                    b1 = True
                    viewportLayout1.ExportFile = odlg.FileName
                    ' DoExport's index 2 is ASCII DXF, the format the dialog offers (its 3 is
                    ' binary DWG).
                    viewportLayout1.ExportFilterIndex = 2
            End Select
            viewportLayout1.AddQuadPlane()
            viewportLayout1.DrawUCSAxes()
        End If
        odlg = Nothing

        System.Windows.Forms.Application.DoEvents()

        If b1 = True Then
            ' The export uses the origin (0, 0, 0) as its reference point, and drawingImportPoint
            ' is set just before DoExport reads it.
            viewportLayout1.drawingImportPoint = True
            Dim point3D1 As New devDept.Geometry.Point3D(0, 0, 0)
            viewportLayout1.DoExport(point3D1)
            viewportLayout1.ClearAll()
            Me.Focus()
        End If


        Exit Sub
ErrorHandler:
        ShowErrorMessage(Err.Description, "Sub SaveAs", "Form1.vb")
        Resume Next
    End Sub

    ''' <summary>
    ''' Runs a G-code simulation. The user picks an NC program and then a DXF drawing; the drawing
    ''' is imported at the origin, and the viewport's SimulateGCode plays the program while a stop
    ''' button is shown. Demo mode ends the routine before any dialog opens.
    ''' </summary>
    Private Sub Simulate_GCODE()
        On Error GoTo ErrorHandler

        If g_DemoMode = True Then
            MsgBox(g_oTranslator.GetText("IS_RUNNING_IN_DEMO_MODE"), MsgBoxStyle.Information, g_oTranslator.GetText("SIMULATE_GCODE"))
            Exit Sub
        End If

        Dim ofdlg As System.Windows.Forms.OpenFileDialog
        Dim sFilter As String
        Dim sFileName As String
        Dim oFile2 As IniFile
        ofdlg = New System.Windows.Forms.OpenFileDialog
        sFilter = "NC files|*.NC"
        sFileName = ""
        oFile2 = New IniFile

        oFile2.Load(sIniFilePath, False)
        ofdlg.Filter = sFilter

        ' The same dialog object is reused for the second prompt with a DXF filter. Cancelling
        ' either prompt skips the import and the simulation, and control goes straight to hiding
        ' the stop button.
        If ofdlg.ShowDialog() = System.Windows.Forms.DialogResult.OK Then
            sFileName = ofdlg.FileName

            ofdlg.Filter = "DXF files|*.DXF"
            If ofdlg.ShowDialog() = System.Windows.Forms.DialogResult.OK Then
                Dim dxfileName As String
                dxfileName = ofdlg.FileName

                viewportLayout1.EndTextBoxes()
                viewportLayout1.ClearAll()
                viewportLayout1.DisableSelection()
                viewportLayout1.ImportFile = dxfileName
                viewportLayout1.ImportFilterIndex = 3
                System.Windows.Forms.Application.DoEvents()
                ofdlg = Nothing
                viewportLayout1.drawingImportPoint = True
                Dim point3D1 As New devDept.Geometry.Point3D(0, 0, 0)
                ' The DXF is imported at the origin after ImportFilterIndex 3 and
                ' drawingImportPoint are set. ClearAll and Me.Focus follow, so keyboard input
                ' returns to the form.
                viewportLayout1.DoImport(True, point3D1, 1)
                viewportLayout1.ClearAll()
                Me.Focus()


                ' The current file name is cleared and the title reset, so the imported drawing is
                ' not tied to any previously saved file.
                g_CurrentFileName = ""
                Me.Text = sAppName
                Dim bRet As Boolean
                Dim sMsg As String
                sMsg = ""
                ' The stop button is positioned and shown before SimulateGCode is called, so it is
                ' on screen while the simulation runs.
                ButtonStop.Text = g_oTranslator.GetText("STOP_SIMULATION")
                ButtonStop.Top = 50
                ButtonStop.Left = 25
                ButtonStop.Height = 25
                ButtonStop.Visible = True
                bRet = viewportLayout1.SimulateGCode(sFileName, sMsg)
                If bRet = False Then
                    ' On failure, SimulateGCode's message in sMsg is shown with style 16 (critical
                    ' icon).
                    MsgBox(sMsg, 16, g_oTranslator.GetText("SIMULATE_GCODE"))
                End If
            End If
        End If
        ' Reached after a completed simulation or a cancelled dialog, so the stop button is hidden
        ' on both paths.
        ButtonStop.Visible = False

        oFile2 = Nothing
        ofdlg = Nothing
        Exit Sub
ErrorHandler:
        ShowErrorMessage(Err.Description, "Sub Simulate_GCODE", "Form1.vb")
        Resume Next
    End Sub

    ''' <summary>
    ''' Writes a G-code file from the drawing using parameters in the ini file: axis distance,
    ''' rotation step, tool diameter, and an underscore-separated list of approach steps. An empty
    ''' drawing ends the routine silently, before the demo-mode check.
    ''' </summary>
    Private Sub Create_GCODE()
        On Error GoTo ErrorHandler
        Dim sFilter As String
        Dim sFileName As String

        ButtonStop.Visible = False

        If viewportLayout1.Entities.Count = 0 Then
            Exit Sub
        End If

        If g_DemoMode = True Then
            MsgBox(g_oTranslator.GetText("IS_RUNNING_IN_DEMO_MODE"), MsgBoxStyle.Information, g_oTranslator.GetText("CREATE_GCODE"))
            Exit Sub
        End If

        Dim ofdlg As System.Windows.Forms.SaveFileDialog
        ofdlg = New System.Windows.Forms.SaveFileDialog
        sFilter = "NC files|*.NC"
        ofdlg.Filter = sFilter
        ofdlg.AddExtension = True

        If ofdlg.ShowDialog() = System.Windows.Forms.DialogResult.OK Then


            Dim oFile2 As New IniFile
            oFile2.Load(sIniFilePath, False)
            Dim axisDistance As Double
            Dim rotationStep As Double
            Dim toolDiam As Double
            ' Each numeric parameter is read through ValReplaceComma, so values stored with a
            ' comma as the decimal separator are read as numbers.
            axisDistance = ValReplaceComma(oFile2.GetKeyValue("Parameters", "AXIS_DISTANCE"))
            rotationStep = ValReplaceComma(oFile2.GetKeyValue("Parameters", "ROTATION_STEP"))
            toolDiam = ValReplaceComma(oFile2.GetKeyValue("Parameters", "TOOL_DIAMETER"))
            Dim approachingSteps As String
            Dim token() As String = Nothing
            approachingSteps = Trim(oFile2.GetKeyValue("Parameters", "APPROACHING_STEPS"))
            ' A blank APPROACHING_STEPS value is written back as an empty key and the ini file
            ' saved, so the key exists in the file for later editing.
            If Trim(approachingSteps) = "" Then
                oFile2.AddSection("Parameters").AddKey("APPROACHING_STEPS").Value = ""
                oFile2.Save(sIniFilePath)
                approachingSteps = ""
            End If

            Dim nToken As Integer
            Dim i As Integer
            Dim i1 As Integer
            ' GetToken splits the list on "_" and returns the token count. The loop below reads
            ' token(1) to token(nToken), so the tokens start at index 1.
            nToken = GetToken(approachingSteps, token, "_")

            Dim apprXValues(nToken) As Double
            i1 = 0
            For i = 1 To nToken
                ' A token is dropped when Val reads it as zero. That covers "0", empty parts and
                ' non-numeric text. A comma is read as the decimal separator, so "0,5" is kept. Example:
                ' "5_0_3" keeps 5 and 3 in apprXValues(1) and apprXValues(2).
                If Val(ReplaceComma(Trim(token(i)))) <> 0 Then
                    i1 = i1 + 1
                    apprXValues(i1) = Val(ReplaceComma(Trim(token(i))))
                End If
            Next
            ' ReDim Preserve cuts the array down to the kept values while keeping the 1-based
            ' layout. For "5_0_3" the array first spans 0..3, then 0..2 with 5 and 3 in slots 1
            ' and 2; index 0 stays 0. nToken becomes the kept count, 2.
            ReDim Preserve apprXValues(i1)
            nToken = i1
            Dim sError As String

            sError = ""
            Dim bEdgeAxis As Boolean

            sFileName = ofdlg.FileName

            bEdgeAxis = True
            ' A rotation step of zero is replaced by 0.5 before the call. bEdgeAxis is always True
            ' here.
            If rotationStep = 0 Then rotationStep = 0.5
            ' CreateGCode reports success by its return value. On failure its text in sError is
            ' shown with style 16 (critical icon); success shows "ok" with style 64 (information
            ' icon).
            If viewportLayout1.CreateGCode(rotationStep, nToken, apprXValues, toolDiam, axisDistance, bEdgeAxis, sFileName, sError) = True Then

                MsgBox("ok", 64, g_oTranslator.GetText("CREATE_GCODE"))
            Else
                MsgBox("Error: " & sError, 16, g_oTranslator.GetText("CREATE_GCODE"))
            End If
        End If

        ofdlg = Nothing
        Exit Sub
ErrorHandler:
        ShowErrorMessage(Err.Description, "Sub Create_GCODE", "Form1.vb")
        Resume Next
    End Sub

    ''' <summary>
    ''' Requests a viewport repaint and then hands the whole save to SaveFile.
    ''' </summary>
    Private Sub save_as()
        On Error GoTo ErrorHandler

        viewportLayout1.Invalidate()
        SaveFile()

        Exit Sub
ErrorHandler:
        ShowErrorMessage(Err.Description, "Sub save_as", "Form1.vb")
        Resume Next
    End Sub


End Class
