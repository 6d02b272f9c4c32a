' Wires Form1's 2D and 3D editing, drawing, assembly and measurement actions to viewportLayout1 by
' setting its command flags and calling its operations. Most handlers first close open input boxes
' with EndTextBoxes and reset pending state with ClearAll, then branch on SelectedNumber. With
' nothing selected they turn on pick selection and arm a command flag, so the viewport finishes
' the command once the user picks. With a selection they run the operation at once or open input
' boxes with StartTextBoxes. Measurement handlers also write a translated caption, and the value
' when one exists, into Label1.
Imports EdgeGrinding.ModExtraData
Imports devDept.Eyeshot
Imports devDept.Eyeshot.Entities
Imports devDept.Graphics
Imports devDept.Geometry
Imports EdgeGrinding.modCalc
Imports EdgeGrinding.ModGeneral
Imports EdgeGrinding.cCustomer
Imports EdgeGrinding.cSale


Partial Public Class Form1
	Inherits System.Windows.Forms.Form

#Region " 2D EDITING TOOLS "
	''' <summary>
	''' Both branches arm the same three flags. Only with a selection does GetEntitiesToExtend
	''' capture the selected entities first, and that must happen before ClearSelection empties the
	''' selection that later picks start from.
	''' </summary>
	Private Sub p_2d_editing_tools_extend()

		On Error GoTo err_handler
		viewportLayout1.EndTextBoxes()
		If viewportLayout1.SelectedNumber <> 0 Then
			viewportLayout1.GetEntitiesToExtend()
			viewportLayout1.Entities.ClearSelection()
			viewportLayout1.CommandExtend = True
			viewportLayout1.CommandSelectByPick = True
			viewportLayout1.CommandSelectEdgeOrFace = False
		Else
			viewportLayout1.CommandExtend = True
			viewportLayout1.CommandSelectByPick = True
			viewportLayout1.CommandSelectEdgeOrFace = False
		End If

		Exit Sub
err_handler:
		ShowErrorMessage(Err.Description, "Sub p_2d_editing_tools_extend", "Form1.vb")
		' Resume Next continues at the statement after the one that failed, so after the message
		' the remaining assignments still run until Exit Sub; every handler with err_handler
		' behaves this way.
		Resume Next

	End Sub

	Private Sub p_2d_editing_tools_offset()

		On Error GoTo err_handler

		' These are the starting distance and point handed to GetOffset; when GetOffset returns
		' False the viewport is cleared and the Sub leaves without opening the input boxes.
		Dim d_offset_dist As Double = 10
		Dim pOffsetPoint As New Point3D(0.0, 0.0, 0.0)

		viewportLayout1.EndTextBoxes()
		' A nonzero count converts to True, so any selection takes this branch; later handlers use
		' the same idiom with SelectedNumber().
		If viewportLayout1.SelectedNumber Then
			viewportLayout1.CommandOffset = True
			If viewportLayout1.GetOffset(pOffsetPoint, d_offset_dist) = False Then
				viewportLayout1.ClearAll()
				Exit Sub
			End If
		Else
			viewportLayout1.CommandSelectByPick = True
			viewportLayout1.CommandSelectEdgeOrFace = False
			viewportLayout1.CommandOffset = True
		End If

		' Reached from both branches unless GetOffset failed, so the offset input boxes open
		' whether or not entities were already selected.
		viewportLayout1.StartTextBoxes()

		Exit Sub
err_handler:
		ShowErrorMessage(Err.Description, "Sub p_2d_editing_tools_offset", "Form1.vb")
		Resume Next

	End Sub

	Private Sub p_2d_editing_tools_mirror()

		On Error GoTo err_handler

		viewportLayout1.EndTextBoxes()
		' With nothing selected this handler does nothing beyond closing input boxes, and so do
		' the array, move and rotate handlers. DisableSelection stops further clicks from changing
		' the selection while the command collects its input.
		If viewportLayout1.SelectedNumber() Then
			viewportLayout1.ClearAll()
			viewportLayout1.DisableSelection()
			viewportLayout1.CommandMirror = True
			viewportLayout1.StartTextBoxes()
		End If

		Exit Sub
err_handler:
		ShowErrorMessage(Err.Description, "Sub p_2d_editing_tools_mirror", "Form1.vb")
		Resume Next

	End Sub

	Private Sub p_2d_editing_tools_rectangular_arrays()

		On Error GoTo err_handler

		viewportLayout1.EndTextBoxes()
		If viewportLayout1.SelectedNumber() Then
			viewportLayout1.ClearAll()
			viewportLayout1.DisableSelection()
			viewportLayout1.CommandRectArray = True
			viewportLayout1.StartTextBoxes()
		End If

		Exit Sub
err_handler:
		ShowErrorMessage(Err.Description, "Sub p_2d_editing_tools_rectangular_arrays", "Form1.vb")
		Resume Next

	End Sub

	Private Sub p_2d_editing_tools_polar_arrays()

		On Error GoTo err_handler

		viewportLayout1.EndTextBoxes()
		If viewportLayout1.SelectedNumber() Then
			viewportLayout1.ClearAll()
			viewportLayout1.DisableSelection()
			viewportLayout1.CommandPolarArray = True
			' Radius, angle and count are zeroed before the input boxes open, so each polar array
			' starts from zero values instead of those left by an earlier run.
			viewportLayout1.PolarArrayRadius = 0.0
			viewportLayout1.ArrayAngle = 0.0
			viewportLayout1.ArrayCnt = 0
			viewportLayout1.StartTextBoxes()
		End If

		Exit Sub
err_handler:
		ShowErrorMessage(Err.Description, "Sub p_2d_editing_tools_polar_arrays", "Form1.vb")
		Resume Next

	End Sub

	Private Sub p_2d_editing_tools_move()

		On Error GoTo err_handler

		viewportLayout1.EndTextBoxes()
		If viewportLayout1.SelectedNumber() Then
			viewportLayout1.ClearAll()
			viewportLayout1.DisableSelection()
			' KeepOriginal is set to False here and in rotate, while mirror and the array commands
			' leave it as it was.
			viewportLayout1.KeepOriginal = False
			viewportLayout1.CommandMove = True
			viewportLayout1.StartTextBoxes()
		End If

		Exit Sub
err_handler:
		ShowErrorMessage(Err.Description, "Sub p_2d_editing_tools_move", "Form1.vb")
		Resume Next

	End Sub

	Private Sub p_2d_editing_tools_rotate()

		On Error GoTo err_handler

		viewportLayout1.EndTextBoxes()
		If viewportLayout1.SelectedNumber() Then
			viewportLayout1.ClearAll()
			viewportLayout1.DisableSelection()
			viewportLayout1.KeepOriginal = False
			viewportLayout1.CommandRotate = True
			viewportLayout1.StartTextBoxes()
		End If

		Exit Sub
err_handler:
		ShowErrorMessage(Err.Description, "Sub p_2d_editing_tools_rotate", "Form1.vb")
		Resume Next

	End Sub

#End Region

#Region " 3D EDITING TOOLS "
	Private Sub p_3d_editing_tools_remove_holes()

		On Error GoTo err_handler

		viewportLayout1.EndTextBoxes()
		viewportLayout1.ClearAll()

		' The whole action runs only when TextBoxMaxIndex is 0; otherwise the Sub returns without
		' changing any command flag.
		If viewportLayout1.TextBoxMaxIndex = 0 Then
			viewportLayout1.EndTextBoxes()

			' With no selection the command is armed for picking. With a selection RemoveHoles
			' runs immediately and the flag is cleared, so the command does not stay armed
			' afterwards.
			If viewportLayout1.SelectedNumber() = 0 Then
				viewportLayout1.CommandRemoveHoles = True
				viewportLayout1.CommandSelectByPick = True
				viewportLayout1.CommandSelectEdgeOrFace = False
			Else
				viewportLayout1.RemoveHoles()
				viewportLayout1.CommandRemoveHoles = False
			End If
		End If
		Exit Sub
err_handler:
		ShowErrorMessage(Err.Description, "Sub p_3d_editing_tools_remove_holes", "Form1.vb")
		Resume Next

	End Sub

	Private Sub p_3d_editing_tools_union()

		'* Union Solids *
		On Error GoTo err_handler

		viewportLayout1.EndTextBoxes()
		viewportLayout1.ClearAll()

		' The Boolean operation runs straight after its flag is set and needs an existing
		' selection; with none nothing is armed. Subtract and intersect below follow the same
		' pattern.
		If viewportLayout1.SelectedNumber() <> 0 Then
			viewportLayout1.DisableSelection()
			viewportLayout1.CommandUnion = True
			viewportLayout1.DoUnion()
		End If
		Exit Sub
err_handler:
		ShowErrorMessage(Err.Description, "Sub p_3d_editing_tools_union", "Form1.vb")
		Resume Next

	End Sub

	Private Sub p_3d_editing_tools_subtract()

		'* Subtract 2 Solids *
		On Error GoTo err_handler

		viewportLayout1.EndTextBoxes()
		viewportLayout1.ClearAll()
		If viewportLayout1.SelectedNumber() <> 0 Then
			viewportLayout1.DisableSelection()
			viewportLayout1.CommandSubtract = True
			viewportLayout1.DoSubtract()
		End If
		Exit Sub
err_handler:
		ShowErrorMessage(Err.Description, "Sub p_3d_editing_tools_subtract", "Form1.vb")
		Resume Next

	End Sub

	Private Sub p_3d_editing_tools_intersect()

		'* Intersect 2 Solids *
		On Error GoTo err_handler

		viewportLayout1.EndTextBoxes()
		viewportLayout1.ClearAll()
		If viewportLayout1.SelectedNumber() <> 0 Then
			viewportLayout1.DisableSelection()
			viewportLayout1.CommandIntersect = True
			viewportLayout1.DoIntersect()
		End If
		Exit Sub
err_handler:
		ShowErrorMessage(Err.Description, "Sub p_3d_editing_tools_intersect", "Form1.vb")
		Resume Next

	End Sub

	Private Sub p_3d_editing_tools_align_3d()

		On Error GoTo err_handler

		viewportLayout1.EndTextBoxes()
		' Align3D runs on the current state before ClearAll resets it, so the order of these two
		' calls matters.
		viewportLayout1.Align3D()
		viewportLayout1.ClearAll()
		Exit Sub
err_handler:
		ShowErrorMessage(Err.Description, "Sub p_3d_editing_tools_align_3d", "Form1.vb")
		Resume Next

	End Sub

	Private Sub p_3d_editing_tools_object_manipulator()

		On Error GoTo err_handler

		' Me.Focus brings keyboard focus back to the form. InitObjectManipulator is called before
		' the flag in both branches; with a selection, ActionMode is reset to None and
		' ObjectManipulate starts on the selected entities at once.
		viewportLayout1.ClearAll()
		viewportLayout1.KeepOriginal = False
		viewportLayout1.EndTextBoxes()
		Me.Focus()

		If viewportLayout1.SelectedNumber() = 0 Then
			viewportLayout1.CommandSelectByPick = True
			viewportLayout1.CommandSelectEdgeOrFace = False
			viewportLayout1.InitObjectManipulator()
			viewportLayout1.CommandObjectManipulator = True
		Else
			viewportLayout1.DisableSelection()
			viewportLayout1.ActionMode = actionType.None
			viewportLayout1.InitObjectManipulator()
			viewportLayout1.CommandObjectManipulator = True
			viewportLayout1.ObjectManipulate()
		End If
		Exit Sub
err_handler:
		ShowErrorMessage(Err.Description, "Sub p_3d_editing_tools_object_manipulator", "Form1.vb")
		Resume Next

	End Sub

	Private Sub p_3d_editing_tools_move_by_mouse()

		On Error GoTo err_handler

		viewportLayout1.EndTextBoxes()
		viewportLayout1.ClearAll()
		viewportLayout1.DisableSelection()
		' Unlike most handlers this one arms the command without checking SelectedNumber.
		viewportLayout1.CommandMoveByMouse = True

		Exit Sub
err_handler:
		ShowErrorMessage(Err.Description, "Sub p_3d_editing_tools_move_by_mouse", "Form1.vb")
		Resume Next

	End Sub

	Private Sub p_3d_editing_tools_mirror()

		On Error GoTo err_handler

		viewportLayout1.EndTextBoxes()
		viewportLayout1.ClearAll()

		' With nothing selected the mirror waits for a pick; with a selection the command moves
		' straight to choosing the mirror plane.
		If viewportLayout1.SelectedNumber() = 0 Then
			viewportLayout1.CommandSelectByPick = True
			viewportLayout1.CommandSelectEdgeOrFace = False
			viewportLayout1.Command3DMirror = True
		Else
			viewportLayout1.Command3DMirror = True
			viewportLayout1.Select3DMirrorPlane()
		End If

		Exit Sub
err_handler:
		ShowErrorMessage(Err.Description, "Sub p_3d_editing_tools_mirror", "Form1.vb")
		Resume Next

	End Sub

	Private Sub p_3d_editing_tools_duplicate()

		On Error GoTo err_handler

		viewportLayout1.EndTextBoxes()
		viewportLayout1.ClearAll()

		' With nothing selected duplication waits for a pick; with a selection DoDuplicate runs
		' immediately.
		If viewportLayout1.SelectedNumber() = 0 Then
			viewportLayout1.CommandSelectByPick = True
			viewportLayout1.CommandSelectEdgeOrFace = False
			viewportLayout1.CommandDuplicate = True
		Else
			viewportLayout1.CommandDuplicate = True
			viewportLayout1.DoDuplicate()
		End If

		Exit Sub
err_handler:
		ShowErrorMessage(Err.Description, "Sub p_3d_editing_tools_duplicate", "Form1.vb")
		Resume Next

	End Sub

	Private Sub p_3d_editing_tools_modify_extruded()
		Dim ans As Boolean

		On Error GoTo err_handler

		ans = False
		' ans becomes True only when FaceV exists and its Count is nonzero. In that case the first
		' entry of FaceEntityIndexes is extruded along FacePlane, and an empty index array does
		' nothing. Otherwise the viewport is reset and armed to select a face for extrusion, with
		' PushUndo called as face picking starts.
		If viewportLayout1.FaceV IsNot Nothing Then
			If viewportLayout1.FaceV.Count Then ans = True
		End If
		viewportLayout1.EndTextBoxes()
		If ans Then
			If viewportLayout1.FaceEntityIndexes.Length > 0 Then
				viewportLayout1.ExtrudeSelectedFace(viewportLayout1.FaceEntityIndexes(0), viewportLayout1.FacePlane)
			End If
		Else
			viewportLayout1.ClearAll()
			viewportLayout1.DisableSelection()
			viewportLayout1.Entities.ClearSelection()
			viewportLayout1.Invalidate()

			viewportLayout1.CommandSelectFace = True
			viewportLayout1.CommandSelectNewOffsetAngleSketch = 0
			viewportLayout1.OptionExtrudeface = True
			viewportLayout1.PushUndo()
		End If

		Exit Sub
err_handler:
		ShowErrorMessage(Err.Description, "Sub p_3d_editing_tools_modify_extruded", "Form1.vb")
		Resume Next

	End Sub

	Private Sub p_3d_editing_tools_fillet_edges()
		Dim ans As Boolean

		' ans is set before On Error so it is False even if reading FaceV fails early.
		ans = False
		On Error GoTo err_handler

		viewportLayout1.EndTextBoxes()
		' Three cases: faces in FaceV with EdgeLineCnt 0 open the face radius input; EdgeLineCnt
		' above 1 opens the edge radius input; anything else restarts edge picking. For example,
		' two faces and 0 edge lines give the face input, 3 edge lines give the edge input, and
		' exactly 1 edge line restarts picking.
		If viewportLayout1.FaceV IsNot Nothing Then
			If viewportLayout1.FaceV.Count Then
				If viewportLayout1.EdgeLineCnt = 0 Then ans = True
			End If
		End If

		If ans Then
			viewportLayout1.CommandSelectFace = False
			viewportLayout1.CommandSelectEdge = False
			viewportLayout1.Dialog_FaceFilletRadius = True
			viewportLayout1.StartTextBoxes()
		Else
			If viewportLayout1.EdgeLineCnt > 1 Then
				viewportLayout1.CommandSelectFace = False
				viewportLayout1.CommandSelectEdge = False
				viewportLayout1.Dialog_EdgeFilletRadius = True
				viewportLayout1.StartTextBoxes()
			Else
				viewportLayout1.ClearAll()
				viewportLayout1.DisableSelection()
				viewportLayout1.CommandSelectEdge = True
				viewportLayout1.CommandFillet3D = True
			End If
		End If

		Exit Sub
err_handler:
		ShowErrorMessage(Err.Description, "Sub p_3d_editing_tools_fillet_edges", "Form1.vb")
		Resume Next

	End Sub

	Private Sub p_3d_editing_tools_chamfer_egdes()
		Dim ans As Boolean

		ans = False
		On Error GoTo err_handler

		viewportLayout1.EndTextBoxes()
		' Same three-way choice as fillet, opening chamfer distance inputs instead of radius
		' inputs.
		If viewportLayout1.FaceV IsNot Nothing Then
			If viewportLayout1.FaceV.Count Then
				If viewportLayout1.EdgeLineCnt = 0 Then ans = True
			End If
		End If

		If ans Then
			viewportLayout1.CommandSelectFace = False
			viewportLayout1.CommandSelectEdge = False
			viewportLayout1.Dialog_FaceChamferDist = True
			viewportLayout1.StartTextBoxes()
		Else
			If viewportLayout1.EdgeLineCnt > 1 Then
				viewportLayout1.CommandSelectFace = False
				viewportLayout1.CommandSelectEdge = False
				viewportLayout1.Dialog_EdgeChamferDist = True
				viewportLayout1.StartTextBoxes()
			Else
				viewportLayout1.ClearAll()
				viewportLayout1.DisableSelection()
				viewportLayout1.CommandSelectEdge = True
				viewportLayout1.CommandChamfer3D = True
			End If
		End If

		Exit Sub
err_handler:
		ShowErrorMessage(Err.Description, "Sub p_3d_editing_tools_chamfer_egdes", "Form1.vb")
		Resume Next

	End Sub

	Private Sub p_3d_editing_tools_split_by_plane()
		' Resume Next covers only the FaceV check, so an error there leaves ans False; error
		' handling then switches to err_handler for the rest.
		On Error Resume Next

		Dim ans As Boolean

		ans = False
		If viewportLayout1.FaceV IsNot Nothing Then
			If viewportLayout1.FaceV.Count Then ans = True
		End If


		On Error GoTo err_handler

		If viewportLayout1.TextBoxMaxIndex = 0 Then
			viewportLayout1.EndTextBoxes()


			' Faces in FaceV split by face. Otherwise a selection is split by mPlane at once, and
			' with no selection the split command waits for a pick.
			If ans Then
				viewportLayout1.DoSplitByFace()
				viewportLayout1.ClearAll()
			Else
				If Not viewportLayout1.SelectedNumber() = 0 Then
					viewportLayout1.CommandSplitbyPlane = True
					viewportLayout1.DoSplitByPlane(viewportLayout1.mPlane)
				Else
					viewportLayout1.EndTextBoxes()
					viewportLayout1.ClearAll()
					viewportLayout1.CommandSelectByPick = True
					viewportLayout1.CommandSelectEdgeOrFace = False
					viewportLayout1.CommandSplitbyPlane = True
				End If
			End If
		End If
		Exit Sub
err_handler:
		ShowErrorMessage(Err.Description, "Sub p_3d_editing_tools_split_by_plane", "Form1.vb")
		Resume Next

	End Sub

	Private Sub p_3d_editing_tools_section_by_plane()

		On Error GoTo err_handler

		viewportLayout1.EndTextBoxes()
		viewportLayout1.ClearAll()

		' A selection starts DoSectionByPlane at once; without one the command waits for a pick.
		If viewportLayout1.SelectedNumber() Then
			viewportLayout1.CommandSectionByPlane = True
			viewportLayout1.DoSectionByPlane()
		Else
			viewportLayout1.CommandSelectByPick = True
			viewportLayout1.CommandSelectEdgeOrFace = False
			viewportLayout1.CommandSectionByPlane = True
		End If

		Exit Sub
err_handler:
		ShowErrorMessage(Err.Description, "Sub p_3d_editing_tools_section_by_plane", "Form1.vb")
		Resume Next

	End Sub

	Private Sub p_3d_editing_tools_section()

		On Error GoTo err_handler

		viewportLayout1.EndTextBoxes()
		' PushUndo comes before ClearAll and ClearLastSection, so it is called while the previous
		' section still exists.
		viewportLayout1.PushUndo()
		viewportLayout1.ClearAll()
		viewportLayout1.ClearLastSection()

		If viewportLayout1.SelectedNumber() Then
			viewportLayout1.CommandSection = True
			viewportLayout1.DoSelectSectionSolid()
		Else
			viewportLayout1.CommandSelectByPick = True
			viewportLayout1.CommandSelectEdgeOrFace = False
			viewportLayout1.CommandSection = True
		End If

		Exit Sub
err_handler:
		ShowErrorMessage(Err.Description, "Sub p_3d_editing_tools_section", "Form1.vb")
		Resume Next

	End Sub

#End Region

#Region " DRAWING "

	Private Sub p_drawing_select_datum()

		' CommandGetDatum, CommandAssembly1 and CommandAssembly2 are set here and in both orient
		' handlers so that exactly one of them is True before ObjectManipulate. When the drawing
		' is shown, this handler only calls p_drawing_show with 0.
		If viewportLayout1.ShowDrawing = False Then
			viewportLayout1.InitObjectManipulator()
			viewportLayout1.CommandObjectManipulator = True
			viewportLayout1.Entities.ClearSelection()
			viewportLayout1.CommandGetDatum = True
			viewportLayout1.CommandAssembly1 = False
			viewportLayout1.CommandAssembly2 = False
			viewportLayout1.ObjectManipulate()
		Else
			p_drawing_show(0)
		End If

	End Sub

	Private Sub p_drawing_generate_drawing()

		viewportLayout1.ClearAll()

		' GetDrawingData runs first; the next call reads sheet size, projection and the seven view
		' settings from ModExtraData.
		GetDrawingData()

		viewportLayout1.GenarateDrawing(ModExtraData.pcr_sheetsize, ModExtraData.pcr_projection, ModExtraData.pcd_front, ModExtraData.pcd_top, ModExtraData.pcd_bottom, ModExtraData.pcd_left_side, ModExtraData.pcd_right_side, ModExtraData.pcd_rear, ModExtraData.pcd_isometric)

	End Sub

	Private Sub p_drawing_show(ByVal Show As Short)

		viewportLayout1.DoShowDrawing(Show)

	End Sub

#End Region

#Region " ASSEMBLY PRODUCTS "

	Private Sub p_assembly_import()

		file_import()

	End Sub

	Private Sub p_assembly_orient_1()

		viewportLayout1.InitObjectManipulator()
		viewportLayout1.CommandObjectManipulator = True
		viewportLayout1.Entities.ClearSelection()
		viewportLayout1.CommandAssembly1 = True
		viewportLayout1.CommandAssembly2 = False
		viewportLayout1.CommandGetDatum = False
		viewportLayout1.ObjectManipulate()

	End Sub

	Private Sub p_assembly_orient_2()

		viewportLayout1.InitObjectManipulator()
		viewportLayout1.CommandObjectManipulator = True
		viewportLayout1.Entities.ClearSelection()
		viewportLayout1.CommandAssembly1 = False
		viewportLayout1.CommandAssembly2 = True
		viewportLayout1.CommandGetDatum = False
		viewportLayout1.ObjectManipulate()

	End Sub

	Private Sub p_assembly_move()

		' DoAssemble is called with False here and True in p_assembly_copy; that argument is the
		' only difference between the two actions.
		viewportLayout1.DoAssemble(False)

	End Sub

	Private Sub p_assembly_copy()

		viewportLayout1.DoAssemble(True)

	End Sub

#End Region

#Region " INFORMATION "
	Private Sub information_coordinates()

		On Error GoTo err_handler

		viewportLayout1.ClearAll()
		viewportLayout1.ClearAllSelection()
		viewportLayout1.DisableSelection()
		viewportLayout1.CommandCoordinates = True
		' Snapping is turned on and Label1 shows the translated U, V and W captions on three lines
		' with empty values.
		viewportLayout1.bSnap3D = True
		Label1.Visible = True
		Label1.Text = g_oTranslator.GetText("U") & " = " & vbCrLf & g_oTranslator.GetText("V") & " = " & vbCrLf & g_oTranslator.GetText("W") & " = "
		Exit Sub
err_handler:
		ShowErrorMessage(Err.Description, "Sub information_coordinates", "Form1.vb")
		Resume Next

	End Sub

	Private Sub information_distance()

		On Error GoTo err_handler

		Dim cLines() As Line
		Dim nAngle As Double
		Dim nCompAngle As Double
		Dim tStr As String
		Dim temp, temp2 As Object

		' The angle path applies only to exactly two selected entities, and a zero angle converts
		' to False and falls through to plain distance mode. The complement is 360 minus the
		' angle. If Swap exchanges its arguments, nAngle ends as the smaller: 300 gives 60 < 300,
		' so the label shows 60 / 300, while 90 gives 270 and stays 90 / 270.
		If viewportLayout1.SelectedNumber() = 2 Then
			nAngle = viewportLayout1.GetAngle(cLines)
			If nAngle Then
				nCompAngle = 360 - nAngle
				If nCompAngle < nAngle Then
					temp = nCompAngle : temp2 = nAngle
					Swap(temp, temp2)
					nAngle = temp2 : nCompAngle = temp
				End If
				Dim sAngles As String = FormatNumberToString(nAngle) & " / " & FormatNumberToString(nCompAngle)
				tStr = g_oTranslator.GetText("LENGTH") & " = " & FormatNumberToString(viewportLayout1.GetLength) & vbCrLf & g_oTranslator.GetText("ANGLE") & " = " & sAngles
				viewportLayout1.ClearAll()
				viewportLayout1.ClearAllSelection()
				viewportLayout1.DisableSelection()
				Label1.Visible = True
				Label1.Text = tStr
				viewportLayout1.DrawingDistance = True
				viewportLayout1.bSnap3D = True
				' The lines from GetAngle are handed to the viewport along with DrawingDistance.
				viewportLayout1.DistanceLines = cLines
				Exit Sub
			End If
		End If

		' Any other selection count, or a zero angle, ends here: distance mode with four empty
		' captions, and DistanceLines set to Nothing.
		viewportLayout1.ClearAll()
		viewportLayout1.ClearAllSelection()
		viewportLayout1.DisableSelection()
		viewportLayout1.DrawingDistance = True
		viewportLayout1.bSnap3D = True
		Label1.Visible = True
		Label1.Text = g_oTranslator.GetText("DISTANCE") & " = " & vbCrLf & g_oTranslator.GetText("DELTA_X") & " = " &
			vbCrLf & g_oTranslator.GetText("DELTA_Y") & " = " & vbCrLf & g_oTranslator.GetText("DELTA_Z") & " = "
		viewportLayout1.DistanceLines = Nothing

		Exit Sub
err_handler:
		ShowErrorMessage(Err.Description, "Sub information_distance", "Form1.vb")
		Resume Next

	End Sub

	Private Sub information_lenght()

		On Error GoTo err_handler

		viewportLayout1.ClearAll()
		viewportLayout1.EndTextBoxes()

		' Both branches set the same flags; only the label differs, and with a selection it
		' includes the result of GetLength. The area, volume and mass handlers follow the same
		' pattern, and the last two also set CommandSelectEdgeOrFace to False.
		If viewportLayout1.SelectedNumber() = 0 Then
			viewportLayout1.CommandLength = True
			Label1.Visible = True
			Label1.Text = g_oTranslator.GetText("LENGTH") & " = "
			viewportLayout1.CommandSelectByPick = True
		Else
			viewportLayout1.CommandLength = True
			Label1.Visible = True
			Label1.Text = g_oTranslator.GetText("LENGTH") & " = " & FormatNumberToString(viewportLayout1.GetLength)
			viewportLayout1.CommandSelectByPick = True
		End If

		Exit Sub
err_handler:
		ShowErrorMessage(Err.Description, "Sub information_lenght", "Form1.vb")
		Resume Next

	End Sub

	Private Sub information_area()

		On Error GoTo err_handler

		viewportLayout1.ClearAll()
		viewportLayout1.EndTextBoxes()

		If viewportLayout1.SelectedNumber() = 0 Then
			viewportLayout1.CommandArea = True
			Label1.Visible = True
			Label1.Text = g_oTranslator.GetText("AREA") & " = "
			viewportLayout1.CommandSelectByPick = True
		Else
			viewportLayout1.CommandArea = True
			Label1.Visible = True
			Label1.Text = g_oTranslator.GetText("AREA") & " = " & FormatNumberToString(viewportLayout1.GetArea)
			viewportLayout1.CommandSelectByPick = True
		End If

		Exit Sub
err_handler:
		ShowErrorMessage(Err.Description, "Sub information_area", "Form1.vb")
		Resume Next

	End Sub

	Private Sub information_volume()

		On Error GoTo err_handler

		viewportLayout1.ClearAll()
		viewportLayout1.EndTextBoxes()

		If viewportLayout1.SelectedNumber() = 0 Then
			viewportLayout1.CommandVolume = True
			Label1.Visible = True
			Label1.Text = g_oTranslator.GetText("VOLUME") & " = "
			viewportLayout1.CommandSelectByPick = True
			viewportLayout1.CommandSelectEdgeOrFace = False
		Else
			viewportLayout1.CommandVolume = True
			Label1.Visible = True
			Label1.Text = g_oTranslator.GetText("VOLUME") & " = " & FormatNumberToString(viewportLayout1.GetVolume)
			viewportLayout1.CommandSelectByPick = True
			viewportLayout1.CommandSelectEdgeOrFace = False
		End If

		Exit Sub
err_handler:
		ShowErrorMessage(Err.Description, "Sub information_volume", "Form1.vb")
		Resume Next

	End Sub

	Private Sub information_mass()

		On Error GoTo err_handler

		viewportLayout1.ClearAll()
		viewportLayout1.EndTextBoxes()

		If viewportLayout1.SelectedNumber() = 0 Then
			viewportLayout1.CommandMass = True
			Label1.Visible = True
			Label1.Text = g_oTranslator.GetText("MASS") & " = "
			viewportLayout1.CommandSelectByPick = True
			viewportLayout1.CommandSelectEdgeOrFace = False
		Else
			viewportLayout1.CommandMass = True
			Label1.Visible = True
			Label1.Text = g_oTranslator.GetText("MASS") & " = " & FormatNumberToString(viewportLayout1.GetMass)
			viewportLayout1.CommandSelectByPick = True
			viewportLayout1.CommandSelectEdgeOrFace = False
		End If

		Exit Sub
err_handler:
		ShowErrorMessage(Err.Description, "Sub information_mass", "Form1.vb")
		Resume Next

	End Sub

	Private Sub information_entity_data()

		On Error GoTo err_handler

		viewportLayout1.EndTextBoxes()
		viewportLayout1.ClearAll()

		' With a selection, the string from GetSelectedEntityData is placed in SetDataString and
		' the data input boxes open; without one, the command waits for a pick.
		If viewportLayout1.SelectedNumber() = 0 Then
			viewportLayout1.CommandSelectByPick = True
			viewportLayout1.CommandSelectEdgeOrFace = False
			viewportLayout1.CommandData = True
		Else
			viewportLayout1.CommandData = True
			viewportLayout1.Dialog_SetData = True
			viewportLayout1.SetDataString = viewportLayout1.GetSelectedEntityData()
			viewportLayout1.StartTextBoxes()
		End If

		Exit Sub
err_handler:
		ShowErrorMessage(Err.Description, "Sub information_entity_data", "Form1.vb")
		Resume Next

	End Sub

	Private Sub information_diameter()

		On Error GoTo err_handler

		viewportLayout1.ClearAll()
		viewportLayout1.EndTextBoxes()

		If viewportLayout1.SelectedNumber() = 0 Then
			viewportLayout1.CommandDiameter = True
			Label1.Visible = True
			' This caption is a literal string, unlike the other measurement captions, which come
			' from g_oTranslator.
			Label1.Text = "Diameter = "
			viewportLayout1.CommandSelectByPick = True
		Else
			viewportLayout1.CommandDiameter = True
			Label1.Visible = True
			Label1.Text = "Diameter = " & FormatNumberToString(viewportLayout1.GetDiameter)
			viewportLayout1.CommandSelectByPick = True
		End If

		Exit Sub
err_handler:
		ShowErrorMessage(Err.Description, "Sub information_diameter", "Form1.vb")
		Resume Next

	End Sub

#End Region

End Class
