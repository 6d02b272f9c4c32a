' Menu and toolbar commands of the main form drive the shared viewportLayout1 control, and Label1
' shows angle and info results. Most handlers end any active text boxes and call ClearAll, then
' branch on the current selection. With entities selected they act at once, often after PushUndo.
' With nothing selected they set a Command flag and a selection mode so the viewport finishes the
' command once the user picks. View toggles keep a Checked field in step with the menu check mark
' and the matching viewport property. Every handler reports errors through ShowErrorMessage and
' then carries on, so a failed step does not stop the statements after it.
Imports devDept.Eyeshot
Imports devDept.Graphics
Imports devDept.Geometry
Imports devDept.Eyeshot.Entities


Partial Public Class Form1
    Inherits System.Windows.Forms.Form

#Region "Fields"
    'View options

#End Region

#Region "Methods"
    ''' <summary>
    ''' Has three cases: exactly two edge lines already picked gives the angle at once; nothing
    ''' selected arms the angle command and waits for a pick; any other selection clears and reads
    ''' the angle from the viewport.
    ''' </summary>
    Private Sub information_angle()
        ' On any error the handler shows a message, and Resume Next continues with the statement
        ' after the one that failed, so the label and command flags may still be set.
        On Error GoTo Err_Handler
        Dim P_Array(2) As devDept.Eyeshot.Entities.Line
        viewportLayout1.EndTextBoxes()
        ' Only a count of exactly two triggers the direct angle; one or three picked edges fall
        ' through to the selection-count branches below.
        If viewportLayout1.EdgeLineCnt = 2 Then 'We want to find the angle between two lines
            P_Array(1) = viewportLayout1.EdgeLines(0)
            P_Array(2) = viewportLayout1.EdgeLines(1)
            'Give info to Angle command
            'Draw Angle between these two lines
            viewportLayout1.CommandAngle = True 'ANGLE command data to draw the angle
            ' The label text is the translated word, the text " = ", then the formatted angle.
            Label1.Visible = True 'Display value of angle
            Label1.Text = g_oTranslator.GetText("ANGLE") & " = " & FormatNumberToString(viewportLayout1.GetAngle)
            ' Edge selection stays on so the user can go on picking edges for the next
            ' measurement.
            viewportLayout1.CommandSelectEdge = True
        Else
            ' When nothing is selected yet, the label shows only the caption with no value, and
            ' pick selection waits for the user's input.
            If viewportLayout1.SelectedNumber = 0 Then


                viewportLayout1.ClearAll()
                viewportLayout1.CommandAngle = True
                Label1.Visible = True
                Label1.Text = g_oTranslator.GetText("ANGLE") & " = "
                viewportLayout1.CommandSelectByPick = True

            Else
                'We want to find the angle between two edges of a face
                viewportLayout1.ClearAll()
                ' The angle command is set again after ClearAll, so it stays armed whatever
                ' ClearAll resets.
                viewportLayout1.CommandAngle = True
                Label1.Visible = True
                'Display value of angle
                Label1.Text = g_oTranslator.GetText("ANGLE") & " = " & FormatNumberToString(viewportLayout1.GetAngle)
                viewportLayout1.CommandSelectByPick = True

            End If
        End If
        Exit Sub
Err_Handler:
        ShowErrorMessage(Err.Description, "Sub information_angle", "Form1.vb")
        Resume Next
    End Sub

    ''' <summary>
    ''' With coordinate info switched on, the whole call is passed to information_coordinates;
    ''' otherwise the label gets the viewport's info text for picked edges, a face, or the current
    ''' selection.
    ''' </summary>
    Private Sub information_info()
        On Error GoTo Err_Handler
        Dim IsThisAFace As Boolean = False
        viewportLayout1.EndTextBoxes()
        If viewportLayout1.OptionCoordinateInfoON Then
            ' Returns straight after delegating, so none of the selection-flag resets at the end
            ' of info mode run in this case.
            information_coordinates()
        Else 'Info Mode
            'let's see if it's a face
            If viewportLayout1.Entities.Count = 0 Then
                ' An empty model leaves at once, so the label and all command flags keep their
                ' earlier state.
                Exit Sub
            End If
            ' A face counts only when FaceV exists, holds at least one item, and no edge lines are
            ' picked; picked edges take priority over a face.
            If (Not viewportLayout1.FaceV Is Nothing) Then
                If viewportLayout1.FaceV.Count <> 0 Then
                    If viewportLayout1.EdgeLineCnt = 0 Then
                        IsThisAFace = True
                    End If
                End If
            End If
            ' Picked edges and a face both show info without ClearAll, so the current picks stay
            ' in place while GetInfo reads them.
            If viewportLayout1.EdgeLineCnt > 0 Then 'Show info for all of the selected lines
                Label1.Text = viewportLayout1.GetInfo
                Label1.Visible = True
                viewportLayout1.CommandInfo = True
                viewportLayout1.CommandSelectByPick = True
            Else
                If IsThisAFace Then
                    Label1.Text = viewportLayout1.GetInfo
                    Label1.Visible = True
                    viewportLayout1.CommandInfo = True
                    viewportLayout1.CommandSelectByPick = True
                Else
                    ' With no selection the label is shown empty rather than hidden, and the info
                    ' command waits for a pick.
                    If viewportLayout1.SelectedNumber = 0 Then
                        'Hide info
                        'If the user hasn't had time with info command to select entity and the text remained? Hide it - we don't want to give him wrong
                        'information 
                        viewportLayout1.ClearAll()
                        Label1.Visible = True
                        Label1.Text = ""
                        viewportLayout1.CommandInfo = True
                        viewportLayout1.CommandSelectByPick = True
                    Else
                        'After line is selected, it's information can be announced
                        viewportLayout1.ClearAll()
                        ' ClearAll runs before GetInfo here, so the info text is read after that
                        ' reset rather than before it.
                        viewportLayout1.CommandInfo = True
                        Label1.Visible = True
                        Label1.Text = viewportLayout1.GetInfo
                        viewportLayout1.CommandSelectByPick = True
                    End If
                End If
            End If
            ' Every info-mode path that passes the empty-model check ends with edge, face and
            ' edge-or-face selection switched off.
            viewportLayout1.CommandSelectEdge = False
            viewportLayout1.CommandSelectFace = False
            viewportLayout1.CommandSelectEdgeOrFace = False
        End If
        Exit Sub
Err_Handler:
        ShowErrorMessage(Err.Description, "Sub information_info", "Form1.vb")
        Resume Next
    End Sub

    ''' <summary>
    ''' Opens the splash form as a modeless window owned by this form, so the main window stays
    ''' usable while it is shown.
    ''' </summary>
    Private Sub information_about()
        On Error GoTo Err_Handler
        Dim target As New SplashForm
        target.Show(Me)
        Exit Sub
Err_Handler:
        ShowErrorMessage(Err.Description, "Sub information_about", "Form1.vb")
        Resume Next
    End Sub

    ''' <summary>
    ''' Wraps Delete so the menu path gets its own error caption.
    ''' </summary>
    Private Sub edit_delete()
        On Error GoTo Err_Handler
        Delete()
        Exit Sub
Err_Handler:
        ShowErrorMessage(Err.Description, "Sub edit_delete", "Form1.vb")
        Resume Next
    End Sub

    ''' <summary>
    ''' Acts only when TextBoxMaxIndex is 0; any other value makes the call do nothing at all.
    ''' </summary>
    Private Sub Delete()
        On Error Resume Next

        On Error GoTo Err_Handler
        If viewportLayout1.TextBoxMaxIndex = 0 Then
            viewportLayout1.EndTextBoxes()
            ' With nothing selected, the delete command is armed and runs once the user picks
            ' entities.
            If viewportLayout1.SelectedNumber = 0 Then


                viewportLayout1.ClearAll()
                viewportLayout1.CommandDelete = True
            Else
                viewportLayout1.ClearAll()
                ' The undo snapshot is pushed before the deletion, so undo brings back the
                ' entities as they were before this delete.
                viewportLayout1.PushUndo()
                ' Marks the document as modified after the deletion.
                viewportLayout1.bIsChanged = True
                viewportLayout1.DeleteSelectedEntities()
                viewportLayout1.Invalidate()
                ' The delete flag is cleared after a direct delete so a later pick does not delete
                ' again.
                viewportLayout1.CommandDelete = False
                viewportLayout1.PushLast()
            End If
        End If
        Exit Sub
Err_Handler:
        ShowErrorMessage(Err.Description, "Sub Delete", "Form1.vb")
        Resume Next
    End Sub

    Private Sub edit_copy()
        On Error GoTo Err_Handler
        ' Copies only the current selection; nothing is removed from the model.
        viewportLayout1.Entities.CopySelection()
        Exit Sub
Err_Handler:
        ShowErrorMessage(Err.Description, "Sub edit_copy", "Form1.vb")
        Resume Next
    End Sub

    ''' <summary>
    ''' Errors are silently skipped here, with no message; after the paste the view zooms to fit all
    ''' entities.
    ''' </summary>
    Private Sub edit_paste()
        On Error Resume Next
        viewportLayout1.Entities.Paste()
        viewportLayout1.ZoomFit()
        viewportLayout1.Invalidate()
    End Sub

    Private Sub edit_cut()
        On Error GoTo Err_Handler
        ' Cutting removes the selection from the model, so a redraw follows to show the change.
        viewportLayout1.Entities.CutSelection()
        viewportLayout1.Invalidate()
        Exit Sub
Err_Handler:
        ShowErrorMessage(Err.Description, "Sub edit_cut", "Form1.vb")
        Resume Next
    End Sub

    ''' <summary>
    ''' Ends text input and clears the viewport state, then redraws so the cancelled command leaves
    ''' no trace on screen.
    ''' </summary>
    Private Sub edit_cancel()
        On Error GoTo Err_Handler
        viewportLayout1.EndTextBoxes()
        viewportLayout1.ClearAll()
        viewportLayout1.Invalidate()
        Exit Sub
Err_Handler:
        ShowErrorMessage(Err.Description, "Sub edit_cancel", "Form1.vb")
        Resume Next
    End Sub

    ''' <summary>
    ''' Unlike Delete, ClearAll runs before the text-box check, so it runs even when text boxes are
    ''' active and nothing is hidden.
    ''' </summary>
    Private Sub edit_hide()


        On Error GoTo Err_Handler

        viewportLayout1.ClearAll()
        If viewportLayout1.TextBoxMaxIndex = 0 Then
            viewportLayout1.EndTextBoxes()
            ' Nothing selected arms the hide command with pick selection, and edge-or-face picking
            ' is turned off so picks select whole entities.
            If viewportLayout1.SelectedNumber = 0 Then


                viewportLayout1.CommandHide = True
                viewportLayout1.CommandSelectByPick = True
                viewportLayout1.CommandSelectEdgeOrFace = False
            Else
                ' Undo is pushed before DoHide so the hide can be reversed.
                viewportLayout1.PushUndo()
                viewportLayout1.DoHide()
                viewportLayout1.CommandHide = False
            End If
        End If
        Exit Sub
Err_Handler:
        ShowErrorMessage(Err.Description, "Sub edit_hide", "Form1.vb")
        Resume Next
    End Sub

    ''' <summary>
    ''' Shows all hidden entities whatever TextBoxMaxIndex is; text boxes are ended only when that
    ''' index is 0. No undo step is pushed.
    ''' </summary>
    Private Sub edit_show_all()

        On Error GoTo Err_Handler
        viewportLayout1.ClearAll()
        If viewportLayout1.TextBoxMaxIndex = 0 Then
            viewportLayout1.EndTextBoxes()
        End If
        viewportLayout1.DoShowAll()
        Exit Sub
Err_Handler:
        ShowErrorMessage(Err.Description, "Sub edit_show_all", "Form1.vb")
        Resume Next
    End Sub

    Private Sub edit_undo()
        On Error GoTo Err_Handler
        ' Selection is cleared before undo and redo, so no selection refers to entities that the
        ' restored state may replace.
        viewportLayout1.ClearAllSelection()
        viewportLayout1.PopUndo()
        viewportLayout1.Invalidate()
        Exit Sub
Err_Handler:
        ShowErrorMessage(Err.Description, "Sub edit_undo", "Form1.vb")
        Resume Next
    End Sub

    Private Sub edit_redo()
        On Error GoTo Err_Handler
        'edit_redo
        viewportLayout1.ClearAllSelection()
        viewportLayout1.PopRedo()
        viewportLayout1.Invalidate()
        Exit Sub
Err_Handler:
        ShowErrorMessage(Err.Description, "Sub edit_redo", "Form1.vb")
        Resume Next
    End Sub

    ''' <summary>
    ''' The field is flipped first, so the menu check and grid visibility both get the new value;
    ''' two calls return to the start state.
    ''' </summary>
    Private Sub view_grid()
        On Error GoTo Err_Handler
        'view_grid
        GridChecked = Not GridChecked
        MenuCheck("view_grid", GridChecked)
        viewportLayout1.Grid.Visible = GridChecked
        viewportLayout1.Invalidate()
        Exit Sub
Err_Handler:
        ShowErrorMessage(Err.Description, "Sub view_grid", "Form1.vb")
        Resume Next
    End Sub

    ''' <summary>
    ''' Same toggle pattern as the grid, applied to the origin symbol.
    ''' </summary>
    Private Sub view_origin()
        On Error GoTo Err_Handler
        ' view_origin
        OriginChecked = Not OriginChecked
        MenuCheck("view_origin", OriginChecked)
        viewportLayout1.OriginSymbol.Visible = OriginChecked
        viewportLayout1.Invalidate()
        Exit Sub
Err_Handler:
        ShowErrorMessage(Err.Description, "Sub view_origin", "Form1.vb")
        Resume Next
    End Sub

    Private Sub view_zoom_in()
        ' Errors are skipped silently; ZoomAmount is reset to its default on every call, so each
        ' click zooms by the same step.
        On Error Resume Next
        'zoom in
        ZoomAmount = ZoomAmountDefault
        viewportLayout1.DeHighlightAll()
        ' ZoomInOutOn is true only for the length of the zoom call and is set back to false right
        ' after.
        viewportLayout1.ZoomInOutOn = True
        viewportLayout1.ZoomIn(ZoomAmount)
        viewportLayout1.ZoomInOutOn = False
        viewportLayout1.Invalidate()
    End Sub

    Private Sub view_zoom_out()
        ' Mirror of zoom in, with the same default step and flag bracketing around ZoomOut.
        On Error Resume Next
        'zoom out
        ZoomAmount = ZoomAmountDefault
        viewportLayout1.DeHighlightAll()
        viewportLayout1.ZoomInOutOn = True
        viewportLayout1.ZoomOut(ZoomAmount)
        viewportLayout1.ZoomInOutOn = False
        viewportLayout1.Invalidate()
    End Sub

    Private Sub view_zoom_fit()
        On Error GoTo Err_Handler
        ' Skips fitting when there are at most two entities, UCS is on and the origin symbol
        ' option is off. For example, two entities with UCS on and the symbol off exit here. All
        ' three operands are evaluated, since And does not short-circuit.
        If viewportLayout1.Entities.Count <= 2 And viewportLayout1.UCS_ON And Not viewportLayout1.OptionOriginSymbolON Then
            Exit Sub
        End If
        viewportLayout1.ZoomFit()
        ' After the fit, text boxes are paused and the UCS axes redrawn, so they match the new
        ' zoom.
        viewportLayout1.PauseTextBoxes()
        viewportLayout1.DrawUCSAxes()
        viewportLayout1.Invalidate()
        Exit Sub
Err_Handler:
        ShowErrorMessage(Err.Description, "Sub view_zoom_fit", "Form1.vb")
        Resume Next
    End Sub

    Private Sub view_pan()
        ' The pan, zoom-window and rotate handlers follow one pattern: set the mouse action mode,
        ' set ToolbarButtonPressed to 1, pause text boxes and redraw.
        On Error GoTo Err_Handler
        'view_pan 
        viewportLayout1.ActionMode = devDept.Eyeshot.actionType.Pan
        viewportLayout1.ToolbarButtonPressed = 1
        viewportLayout1.PauseTextBoxes()
        viewportLayout1.Invalidate()
        Exit Sub
Err_Handler:
        ShowErrorMessage(Err.Description, "Sub view_pan", "Form1.vb")
        Resume Next
    End Sub

    Private Sub view_zoom_window()
        On Error GoTo Err_Handler
        viewportLayout1.ActionMode = devDept.Eyeshot.actionType.ZoomWindow
        viewportLayout1.ToolbarButtonPressed = 1
        viewportLayout1.PauseTextBoxes()
        viewportLayout1.Invalidate()
        Exit Sub
Err_Handler:
        ShowErrorMessage(Err.Description, "Sub view_zoom_window", "Form1.vb")
        Resume Next
    End Sub

    Private Sub view_rotate()
        On Error GoTo Err_Handler
        'view_rotate
        viewportLayout1.ActionMode = devDept.Eyeshot.actionType.Rotate
        viewportLayout1.ToolbarButtonPressed = 1
        viewportLayout1.PauseTextBoxes()
        viewportLayout1.Invalidate()
        Exit Sub
Err_Handler:
        ShowErrorMessage(Err.Description, "Sub view_rotate", "Form1.vb")
        Resume Next
    End Sub

    Private Sub view_plane_xy()
        ' Each plane handler passes Nothing as the second argument to SetNewPlane and then calls
        ' ChangeView to show the new plane.
        On Error GoTo Err_Handler
        viewportLayout1.SetNewPlane(devDept.Geometry.Plane.XY, Nothing)
        ChangeView()
        Exit Sub
Err_Handler:
        ShowErrorMessage(Err.Description, "Sub view_plane_xy", "Form1.vb")
        Resume Next
    End Sub

    Private Sub view_plane_yz()
        On Error GoTo Err_Handler
        viewportLayout1.SetNewPlane(devDept.Geometry.Plane.YZ, Nothing)
        ChangeView()
        Exit Sub
Err_Handler:
        ShowErrorMessage(Err.Description, "Sub view_plane_yz", "Form1.vb")
        Resume Next
    End Sub

    Private Sub view_plane_zx()
        On Error GoTo Err_Handler
        viewportLayout1.SetNewPlane(devDept.Geometry.Plane.ZX, Nothing)
        ChangeView()
        Exit Sub
Err_Handler:
        ShowErrorMessage(Err.Description, "Sub view_plane_zx", "Form1.vb")
        Resume Next
    End Sub

    ''' <summary>
    ''' Only the value 1 selects wireframe; any other value, such as 0 or 2, selects rendered
    ''' display.
    ''' </summary>
    Private Sub view_wireframe(ByVal [on1] As Integer)
        On Error GoTo Err_Handler
        If [on1] = 1 Then
            WireframeChecked = True
        Else
            WireframeChecked = False
        End If
        ' The menu check is updated before the display mode, both from the same flag.
        MenuCheck("view_wireframe", WireframeChecked)

        If WireframeChecked Then
            viewportLayout1.DisplayMode = devDept.Eyeshot.displayType.Wireframe
        Else
            viewportLayout1.DisplayMode = devDept.Eyeshot.displayType.Rendered
        End If
        viewportLayout1.Invalidate()
        Exit Sub
Err_Handler:
        ShowErrorMessage(Err.Description, "Sub view_wireframe", "Form1.vb")
        Resume Next
    End Sub

    ''' <summary>
    ''' Loads the 16 custom colours from the ini file into the colour dialog, and on confirm saves
    ''' them back and applies the chosen colour.
    ''' </summary>
    Private Sub set_color()
        On Error GoTo Err_Handler
        Dim i As Integer
        Dim oIniFile As New IniFile
        oIniFile.Load(sIniFilePath, False)
        Dim iIniColorArray(15) As Integer

        For i = 0 To 15
            ' Keys are CustomColor0 to CustomColor15 in section CustomColors. Val reads the
            ' leading number of the text, so "12ab" gives 12 and "abc" gives 0; CInt then turns
            ' that into an Integer.
            iIniColorArray(i) = CInt(Val(oIniFile.GetKeyValue("CustomColors", "CustomColor" & i.ToString)))
        Next
        ColorDialog1.CustomColors = iIniColorArray


        ' Any result other than Cancel counts as confirmed; on Cancel the ini file is not written
        ' and no colour is applied.
        If ColorDialog1.ShowDialog <> Windows.Forms.DialogResult.Cancel Then
            For i = 0 To 15
                ' Writes back all 16 entries from the dialog, so custom colours the user defined
                ' persist to the next session.
                oIniFile.SetKeyValue("CustomColors", "CustomColor" & i.ToString, ColorDialog1.CustomColors(i).ToString)
            Next
            oIniFile.Save(sIniFilePath)
            viewportLayout1.DoSetColor(ColorDialog1.Color)
        End If
        Exit Sub
Err_Handler:
        ShowErrorMessage(Err.Description, "Sub set_color", "Form1.vb")
        Resume Next
    End Sub

    ''' <summary>
    ''' Returns True only when the plane given by four values from FormPlane is set; it returns
    ''' False early with no entities, with no FaceV list, or when face selection is off while FaceV
    ''' holds items.
    ''' </summary>
    Private Function view_plane_by_face() As Boolean

        On Error GoTo Err_Handler
        Dim oFrm As FormPlane

        If viewportLayout1.Entities.Count = 0 Then Return False


        If viewportLayout1.FaceV Is Nothing Then Return False

        ' FaceV is known to be non-null here, so reading its Count is fine even though And
        ' evaluates both sides.
        If Not viewportLayout1.CommandSelectFace And viewportLayout1.FaceV.Count <> 0 Then
            Return False
        End If
        Dim X As Double
        Dim Y As Double
        Dim z As Double
        Dim W As Double


        ' FormPlane is shown modally, so the values are read only after the user closes it.
        oFrm = New FormPlane
        oFrm.ShowDialog(Me)
        If oFrm.Frm_OK Then
            ' Selection is disabled only when the dialog is confirmed, before the four plane
            ' values are copied out.
            viewportLayout1.DisableSelection()
            X = oFrm.Frm_Param1
            Y = oFrm.Frm_Param2
            z = oFrm.Frm_Param3
            W = oFrm.Frm_Param4
        End If
        ' The form is disposed after its values have been copied into locals.
        oFrm.Dispose()


        ' On success the view is changed first, then both command state and selection are cleared
        ' before returning True.
        If viewportLayout1.SetPlaneByFace(X, Y, z, W) Then
            ChangeView()
            viewportLayout1.ClearAll()
            viewportLayout1.ClearAllSelection()
            Return True
        End If

        Return False
Err_Handler:
        ShowErrorMessage(Err.Description, "Function view_plane_by_face", "Form1.vb")
        Resume Next
    End Function

    Private Sub view_zoom_face()
        On Error GoTo Err_Handler
        Dim bNoSelectedFaceV As Boolean = False
        ' OrElse short-circuits, so Count is not read when SelectedFaceV is Nothing; both a
        ' missing and an empty list count as no selected face.
        bNoSelectedFaceV = viewportLayout1.SelectedFaceV Is Nothing OrElse viewportLayout1.SelectedFaceV.Count = 0
        If Not viewportLayout1.FaceV Is Nothing And bNoSelectedFaceV Then
            ' With no face selected explicitly, the faces in FaceV are used as the selection,
            ' provided FaceV and FaceLineCnt are non-zero and edge-or-face picking is off.
            If viewportLayout1.FaceV.Count <> 0 And viewportLayout1.FaceLineCnt <> 0 And Not viewportLayout1.CommandSelectEdgeOrFace Then
                viewportLayout1.SelectedFaceV = viewportLayout1.FaceV
            End If
        End If
        ' If ViewAtSelectedFace returns True, the picked edges and faces are cleared; if it
        ' returns False, p_2d_view_sketch runs instead.
        If viewportLayout1.ViewAtSelectedFace Then
            viewportLayout1.ClearSelectedEdgesAndFaces()
        Else
            p_2d_view_sketch()
        End If
        Exit Sub
Err_Handler:
        ShowErrorMessage(Err.Description, "Sub view_zoom_face", "Form1.vb")
        Resume Next
    End Sub

    ''' <summary>
    ''' All six extrude handlers share one flow: with nothing selected, all 2D entities are
    ''' selected; otherwise 3D entities are removed from the selection. If anything remains, the
    ''' extrude command starts with text boxes for input; if the selection ends up empty, nothing
    ''' starts.
    ''' </summary>
    Private Sub p_3d_tools_extrude_solid_both_sides()
        On Error GoTo Err_Handler
        'p_3d_tools_extrude_solid_both_sides
        viewportLayout1.EndTextBoxes()
        viewportLayout1.ClearAll()

        If viewportLayout1.SelectedNumber = 0 Then
            viewportLayout1.SelectAll2D()

        Else
            viewportLayout1.DeSelectAll3D()
        End If
        If viewportLayout1.SelectedNumber <> 0 Then
            viewportLayout1.DisableSelection()
            ' Both-sides variants do not touch OptionRemoveMaterial or OptionUseRemoveMaterial, so
            ' those keep whatever values an earlier command left.
            viewportLayout1.CommandExtrudeSolid = True
            ' OptionOpposite is set to 1 in every extrude variant.
            viewportLayout1.OptionOpposite = 1
            viewportLayout1.OptionBothSides = True
            ' SetView is called with the current view type and its animate setting before the UCS
            ' axes and text boxes are started.
            viewportLayout1.SetView(viewportLayout1.MyViewType, True, viewportLayout1.AnimateCamera)
            viewportLayout1.DrawUCSAxes()
            viewportLayout1.StartTextBoxes()
        End If
        Exit Sub
Err_Handler:
        ShowErrorMessage(Err.Description, "Sub p_3d_tools_extrude_solid_both_sides", "Form1.vb")
        Resume Next
    End Sub

    Private Sub p_3d_tools_extrude_solid_add()
        On Error GoTo Err_Handler
        'p_3d_tools_extrude_solid_add
        viewportLayout1.EndTextBoxes()
        viewportLayout1.ClearAll()

        If viewportLayout1.SelectedNumber = 0 Then
            viewportLayout1.SelectAll2D()

        Else
            viewportLayout1.DeSelectAll3D()
        End If
        If viewportLayout1.SelectedNumber <> 0 Then
            viewportLayout1.DisableSelection()
            viewportLayout1.CommandExtrudeSolid = True
            viewportLayout1.OptionOpposite = 1
            viewportLayout1.OptionBothSides = False
            ' Add and cut variants differ only in OptionRemoveMaterial: False for add, True for
            ' cut, with OptionUseRemoveMaterial True in both.
            viewportLayout1.OptionRemoveMaterial = False
            viewportLayout1.OptionUseRemoveMaterial = True
            viewportLayout1.SetView(viewportLayout1.MyViewType, True, viewportLayout1.AnimateCamera)
            viewportLayout1.DrawUCSAxes()
            viewportLayout1.StartTextBoxes()
        End If
        Exit Sub
Err_Handler:
        ShowErrorMessage(Err.Description, "Sub p_3d_tools_extrude_solid_add", "Form1.vb")
        Resume Next
    End Sub

    Private Sub p_3d_tools_extrude_solid_cut()
        On Error GoTo Err_Handler
        viewportLayout1.EndTextBoxes()
        viewportLayout1.ClearAll()

        If viewportLayout1.SelectedNumber = 0 Then
            viewportLayout1.SelectAll2D()

        Else
            viewportLayout1.DeSelectAll3D()
        End If
        If viewportLayout1.SelectedNumber <> 0 Then
            viewportLayout1.DisableSelection()
            viewportLayout1.CommandExtrudeSolid = True
            viewportLayout1.OptionOpposite = 1
            viewportLayout1.OptionBothSides = False
            viewportLayout1.OptionRemoveMaterial = True
            viewportLayout1.OptionUseRemoveMaterial = True
            viewportLayout1.SetView(viewportLayout1.MyViewType, True, viewportLayout1.AnimateCamera)
            viewportLayout1.DrawUCSAxes()
            viewportLayout1.StartTextBoxes()
        End If
        Exit Sub
Err_Handler:
        ShowErrorMessage(Err.Description, "Sub p_3d_tools_extrude_solid_cut", "Form1.vb")
        Resume Next
    End Sub

    Private Sub p_3d_tools_extrude_surface_add()
        On Error GoTo Err_Handler
        'p_3d_tools_extrude_surface_add
        viewportLayout1.EndTextBoxes()
        viewportLayout1.ClearAll()

        If viewportLayout1.SelectedNumber = 0 Then
            viewportLayout1.SelectAll2D()

        Else
            viewportLayout1.DeSelectAll3D()
        End If
        If viewportLayout1.SelectedNumber <> 0 Then
            viewportLayout1.DisableSelection()
            ' The surface variants set CommandExtrudeSurface instead of CommandExtrudeSolid but
            ' use the same option values as the matching solid variants.
            viewportLayout1.CommandExtrudeSurface = True
            viewportLayout1.OptionOpposite = 1
            viewportLayout1.OptionBothSides = False
            viewportLayout1.OptionRemoveMaterial = False
            viewportLayout1.OptionUseRemoveMaterial = True
            viewportLayout1.SetView(viewportLayout1.MyViewType, True, viewportLayout1.AnimateCamera)
            viewportLayout1.DrawUCSAxes()
            viewportLayout1.StartTextBoxes()
        End If
        Exit Sub
Err_Handler:
        ShowErrorMessage(Err.Description, "Sub p_3d_tools_extrude_surface_add", "Form1.vb")
        Resume Next
    End Sub

    Private Sub p_3d_tools_extrude_surface_cut()
        On Error GoTo Err_Handler
        'p_3d_tools_extrude_surface_cut
        viewportLayout1.EndTextBoxes()
        viewportLayout1.ClearAll()

        If viewportLayout1.SelectedNumber = 0 Then
            viewportLayout1.SelectAll2D()

        Else
            viewportLayout1.DeSelectAll3D()
        End If
        If viewportLayout1.SelectedNumber <> 0 Then
            viewportLayout1.DisableSelection()
            viewportLayout1.CommandExtrudeSurface = True
            viewportLayout1.OptionOpposite = 1
            viewportLayout1.OptionBothSides = False
            viewportLayout1.OptionRemoveMaterial = True
            viewportLayout1.OptionUseRemoveMaterial = True
            viewportLayout1.SetView(viewportLayout1.MyViewType, True, viewportLayout1.AnimateCamera)
            viewportLayout1.DrawUCSAxes()
            viewportLayout1.StartTextBoxes()
        End If
        Exit Sub
Err_Handler:
        ShowErrorMessage(Err.Description, "Sub p_3d_tools_extrude_surface_cut", "Form1.vb")
        Resume Next
    End Sub

    Private Sub p_3d_tools_extrude_surface_both_sides()
        On Error GoTo Err_Handler
        'p_3d_tools_extrude_surface_both_sides
        viewportLayout1.EndTextBoxes()
        viewportLayout1.ClearAll()

        If viewportLayout1.SelectedNumber = 0 Then
            viewportLayout1.SelectAll2D()

        Else
            viewportLayout1.DeSelectAll3D()
        End If
        If viewportLayout1.SelectedNumber <> 0 Then
            viewportLayout1.DisableSelection()
            viewportLayout1.CommandExtrudeSurface = True
            viewportLayout1.OptionOpposite = 1
            viewportLayout1.OptionBothSides = True
            viewportLayout1.SetView(viewportLayout1.MyViewType, True, viewportLayout1.AnimateCamera)
            viewportLayout1.DrawUCSAxes()
            viewportLayout1.StartTextBoxes()
        End If
        Exit Sub
Err_Handler:
        ShowErrorMessage(Err.Description, "Sub p_3d_tools_extrude_surface_both_sides", "Form1.vb")
        Resume Next
    End Sub

    ''' <summary>
    ''' Acts at once on a non-empty selection; with nothing selected it arms the solid-to-surface
    ''' command with whole-entity pick selection.
    ''' </summary>
    Private Sub p_3d_tools_solid_to_surface()
        On Error GoTo Err_Handler
        'p_3d_tools_solid_to_surface
        viewportLayout1.EndTextBoxes()
        viewportLayout1.ClearAll()

        If viewportLayout1.SelectedNumber <> 0 Then


            viewportLayout1.DisableSelection()
            ' Selection is disabled before the conversion and ClearAll follows it, so the command
            ' leaves no pending state.
            viewportLayout1.DoSolidsToSurface()
            viewportLayout1.ClearAll()
        Else
            viewportLayout1.CommandSelectByPick = True
            viewportLayout1.CommandSelectEdgeOrFace = False
            viewportLayout1.CommandSolidsToSurface = True

        End If
        Exit Sub
Err_Handler:
        ShowErrorMessage(Err.Description, "Sub p_3d_tools_solid_to_surface", "Form1.vb")
        Resume Next
    End Sub

    ''' <summary>
    ''' Sweep and loft act only on a non-empty selection; with nothing selected they do nothing and
    ''' no command is armed.
    ''' </summary>
    Private Sub p_3d_tools_sweep_solid()
        On Error GoTo Err_Handler
        viewportLayout1.EndTextBoxes()
        viewportLayout1.ClearAll()

        If viewportLayout1.SelectedNumber <> 0 Then


            ' The solid sweep passes 1 to DoSweep, and the surface sweep passes 2.
            viewportLayout1.DoSweep(1)
        End If
        Exit Sub
Err_Handler:
        ShowErrorMessage(Err.Description, "Sub p_3d_tools_sweep_solid", "Form1.vb")
        Resume Next
    End Sub

    Private Sub p_3d_tools_sweep_surface()
        On Error GoTo Err_Handler
        viewportLayout1.EndTextBoxes()
        viewportLayout1.ClearAll()

        If viewportLayout1.SelectedNumber <> 0 Then
            viewportLayout1.DoSweep(2)
        End If
        Exit Sub
Err_Handler:
        ShowErrorMessage(Err.Description, "Sub p_3d_tools_sweep_surface", "Form1.vb")
        Resume Next
    End Sub

    Private Sub p_3d_tools_loft()
        On Error GoTo Err_Handler
        viewportLayout1.EndTextBoxes()
        viewportLayout1.ClearAll()

        If viewportLayout1.SelectedNumber <> 0 Then
            viewportLayout1.DoLoft()
        End If
        Exit Sub
Err_Handler:
        ShowErrorMessage(Err.Description, "Sub p_3d_tools_loft", "Form1.vb")
        Resume Next
    End Sub

    ''' <summary>
    ''' Calls RemoveAllHoles on a selection, or arms CommandRemoveAllHoles with pick selection when
    ''' nothing is selected; all of it only when TextBoxMaxIndex is 0.
    ''' </summary>
    Private Sub p_3d_tools_surface_to_solid()
        On Error GoTo Err_Handler

        viewportLayout1.EndTextBoxes()
        viewportLayout1.ClearAll()

        If viewportLayout1.TextBoxMaxIndex = 0 Then
            viewportLayout1.EndTextBoxes()
            If viewportLayout1.SelectedNumber = 0 Then


                viewportLayout1.CommandRemoveAllHoles = True
                viewportLayout1.CommandSelectByPick = True
                viewportLayout1.CommandSelectEdgeOrFace = False
            Else
                ' The direct path clears the flag after acting so a later pick does not repeat the
                ' operation.
                viewportLayout1.RemoveAllHoles()
                viewportLayout1.CommandRemoveAllHoles = False
            End If
        End If
        Exit Sub
Err_Handler:
        ShowErrorMessage(Err.Description, "Sub p_3d_tools_surface_to_solid", "Form1.vb")
        Resume Next
    End Sub

    Private Sub p_3d_tools_extrude_surface_patch()
        On Error GoTo Err_Handler
        'p_3d_tools_extrude_surface_patch
        viewportLayout1.EndTextBoxes()
        ' Two or more picked edge lines build a surface straight from the edges. For example, with
        ' 2 edges EdgesToSurface runs; with 0 or 1 the selection path below is taken.
        If viewportLayout1.EdgeLineCnt > 1 Then

            viewportLayout1.EdgesToSurface()
            viewportLayout1.ClearAll()
        Else

            viewportLayout1.ClearAll()

            If viewportLayout1.SelectedNumber = 0 Then
                viewportLayout1.SelectAll2D()

            Else
                viewportLayout1.DeSelectAll3D()
            End If
            If viewportLayout1.SelectedNumber <> 0 Then
                viewportLayout1.DisableSelection()
                ' The patch flag is set before SurfacePatch is called, so the flag is already on
                ' when SurfacePatch runs.
                viewportLayout1.CommandSurfacePatch = True
                viewportLayout1.SurfacePatch()
            End If
        End If
        Exit Sub
Err_Handler:
        ShowErrorMessage(Err.Description, "Sub p_3d_tools_extrude_surface_patch", "Form1.vb")
        Resume Next
    End Sub
    ''' <summary>
    ''' Revolve handlers use the same selection flow as extrude but do not call SetView or
    ''' DrawUCSAxes. CommandRevolveLine is 1 for the solid variants and 2 for the surface variant,
    ''' and add or cut is chosen through OptionRemoveMaterial.
    ''' </summary>
    Private Sub p_3d_tools_revolve_solid_add()
        On Error GoTo Err_Handler
        'p_3d_tools_revolve_solid_add
        viewportLayout1.EndTextBoxes()
        viewportLayout1.ClearAll()

        If viewportLayout1.SelectedNumber = 0 Then
            viewportLayout1.SelectAll2D()

        Else
            viewportLayout1.DeSelectAll3D()
        End If
        If viewportLayout1.SelectedNumber <> 0 Then
            viewportLayout1.DisableSelection()
            viewportLayout1.CommandRevolveLine = 1
            viewportLayout1.OptionRemoveMaterial = False
            viewportLayout1.OptionUseRemoveMaterial = True
            viewportLayout1.StartTextBoxes()
        End If
        Exit Sub
Err_Handler:
        ShowErrorMessage(Err.Description, "Sub p_3d_tools_revolve_solid_add", "Form1.vb")
        Resume Next
    End Sub

    Private Sub p_3d_tools_revolve_solid_cut()
        'p_3d_tools_revolve_solid_cut

        On Error GoTo Err_Handler
        viewportLayout1.EndTextBoxes()
        viewportLayout1.ClearAll()

        If viewportLayout1.SelectedNumber = 0 Then
            viewportLayout1.SelectAll2D()

        Else
            viewportLayout1.DeSelectAll3D()
        End If
        If viewportLayout1.SelectedNumber <> 0 Then
            viewportLayout1.DisableSelection()
            viewportLayout1.CommandRevolveLine = 1
            ' The cut variant is the only revolve handler here that sets OptionRemoveMaterial to
            ' True.
            viewportLayout1.OptionRemoveMaterial = True
            viewportLayout1.OptionUseRemoveMaterial = True
            viewportLayout1.StartTextBoxes()
        End If
        Exit Sub
Err_Handler:
        ShowErrorMessage(Err.Description, "Sub p_3d_tools_revolve_solid_cut", "Form1.vb")
        Resume Next
    End Sub

    Private Sub p_3d_tools_revolve_surface_add()
        On Error GoTo Err_Handler
        'p_3d_tools_revolve_surface_add
        viewportLayout1.EndTextBoxes()
        viewportLayout1.ClearAll()

        If viewportLayout1.SelectedNumber = 0 Then
            viewportLayout1.SelectAll2D()

        Else
            viewportLayout1.DeSelectAll3D()
        End If
        If viewportLayout1.SelectedNumber <> 0 Then
            viewportLayout1.DisableSelection()
            ' The surface revolve sets OptionRemoveMaterial False and OptionUseRemoveMaterial
            ' True, the same as the solid add variant.
            viewportLayout1.CommandRevolveLine = 2
            viewportLayout1.OptionRemoveMaterial = False
            viewportLayout1.OptionUseRemoveMaterial = True
            viewportLayout1.StartTextBoxes()
        End If
        Exit Sub
Err_Handler:
        ShowErrorMessage(Err.Description, "Sub p_3d_tools_revolve_surface_add", "Form1.vb")
        Resume Next
    End Sub

#End Region

End Class
