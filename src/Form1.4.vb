' Menu handlers on Form1 drive the viewportLayout1 control in three ways. The 2D and 3D drafting
' and editing subs put the viewport into a mode by setting its command or drawing flags, in a
' fixed order after clearing the current edit and selection. The snap subs flip Boolean fields on
' the form, mirror them into the menu with MenuCheck, and copy them into the viewport's snap
' settings. Eight of these fields act as one radio group for the active object snap. The solid
' subs read values from a modal dialog, build an Eyeshot Mesh and add it to the viewport on the
' current layer and solid colour, calling PushUndo first and then setting bIsChanged.
Imports System.Data.SQLite
Imports devDept.Eyeshot
Imports devDept.Eyeshot.Entities
Imports devDept.Eyeshot.Translators
Imports devDept.Geometry

Partial Public Class Form1
    Inherits System.Windows.Forms.Form

#Region ""

#Region "Menu_2d_Text"
    'text
    Private Sub p_2d_text()
        ' Each sub with an errHandler label passes Err.Description and its own name to
        ' ShowErrorMessage. Resume Next then continues at the statement after the one that failed.
        ' For example, if ClearAllSelection raises an error here, DisableSelection, CommandText
        ' and StartTextBoxes still run after the message.
        On Error GoTo errHandler

        ' Any edit in progress is cancelled, and selection is cleared and disabled, before the new
        ' mode flag is set. Every 2D drafting sub below keeps this order.
        edit_cancel()
        viewportLayout1.ClearAllSelection()
        viewportLayout1.DisableSelection()
        ' Unlike the drafting subs below, text entry does not call ChangeView before disabling
        ' selection.
        viewportLayout1.CommandText = True
        viewportLayout1.StartTextBoxes()

        Exit Sub
errHandler:
        ' The two string arguments are labels for the message only. They do not change how the
        ' handler resumes.
        ShowErrorMessage(Err.Description, "Sub p_2d_text", "Form1.vb")
        Resume Next
    End Sub
#End Region

#Region "Menu_2d_move"
    Private Sub p_2d_Move_origin()
        On Error GoTo errHandler
        edit_cancel()
        viewportLayout1.ClearAllSelection()
        viewportLayout1.DisableSelection()
        ' Moving the origin sets two flags together, DrawingPoints and CommandMoveRotateOrigin.
        ' Clearing only one of them elsewhere leaves the viewport with a different flag
        ' combination than this sub sets.
        viewportLayout1.DrawingPoints = True
        viewportLayout1.CommandMoveRotateOrigin = True
        viewportLayout1.StartTextBoxes()

        Exit Sub
errHandler:
        ShowErrorMessage(Err.Description, "Sub p_2d_Move_origin", "Form1.vb")
        Resume Next
    End Sub
#End Region

#Region "Menu_2d_drafting"

    ''' <summary>
    ''' All 2D drafting subs from here to the dimension subs run the same steps: edit_cancel,
    ''' ClearAllSelection, ChangeView, DisableSelection, then one drawing flag. ChangeView always
    ''' sits between clearing and disabling selection.
    ''' </summary>
    Private Sub p_2d_drafting_rectangle()
        On Error GoTo errHandler
        edit_cancel()
        viewportLayout1.ClearAllSelection()
        ChangeView()
        viewportLayout1.DisableSelection()
        viewportLayout1.DrawingRectangle = True
        ' StartTextBoxes is called last by rectangle, single line, points, polyline, circle and
        ' arc. The spline, ellipse, elliptical arc and dimension subs return without calling it.
        viewportLayout1.StartTextBoxes()
        Exit Sub
errHandler:
        ShowErrorMessage(Err.Description, "Sub p_2d_drafting_rectangle", "Form1.vb")
        Resume Next
    End Sub

    Private Sub p_2d_drafting_single_line()
        On Error GoTo errHandler
        edit_cancel()
        viewportLayout1.ClearAllSelection()
        ChangeView()
        viewportLayout1.DisableSelection()
        viewportLayout1.DrawingLine = True
        viewportLayout1.StartTextBoxes()
        Exit Sub
errHandler:
        ShowErrorMessage(Err.Description, "Sub p_2d_drafting_single_line", "Form1.vb")
        Resume Next
    End Sub

    Private Sub p_2d_drafting_points()
        On Error GoTo errHandler
        edit_cancel()
        viewportLayout1.ClearAllSelection()
        ChangeView()
        viewportLayout1.DisableSelection()
        ' The points mode sets the same DrawingPoints flag used by the origin move. Here
        ' CommandMoveRotateOrigin is left untouched, and ChangeView runs first.
        viewportLayout1.DrawingPoints = True
        viewportLayout1.StartTextBoxes()
        Exit Sub
errHandler:
        ShowErrorMessage(Err.Description, "Sub p_2d_drafting_points", "Form1.vb")
        Resume Next
    End Sub

    Private Sub p_2d_drafting_polyline()
        On Error GoTo errHandler
        edit_cancel()
        viewportLayout1.ClearAllSelection()
        ChangeView()
        viewportLayout1.DisableSelection()
        viewportLayout1.DrawingPolyLine = True
        viewportLayout1.StartTextBoxes()
        Exit Sub
errHandler:
        ShowErrorMessage(Err.Description, "Sub p_2d_drafting_polyline", "Form1.vb")
        Resume Next
    End Sub

    Private Sub p_2d_drafting_circle()
        On Error GoTo errHandler
        edit_cancel()
        viewportLayout1.ClearAllSelection()
        ChangeView()
        viewportLayout1.DisableSelection()
        viewportLayout1.DrawingCircle = True
        viewportLayout1.StartTextBoxes()
        Exit Sub
errHandler:
        ShowErrorMessage(Err.Description, "Sub p_2d_drafting_circle", "Form1.vb")
        Resume Next
    End Sub

    Private Sub p_2d_drafting_arc()
        On Error GoTo errHandler
        edit_cancel()
        viewportLayout1.ClearAllSelection()
        ChangeView()
        viewportLayout1.DisableSelection()
        viewportLayout1.DrawingArc = True
        viewportLayout1.StartTextBoxes()
        Exit Sub
errHandler:
        ShowErrorMessage(Err.Description, "Sub p_2d_drafting_arc", "Form1.vb")
        Resume Next
    End Sub

    ''' <summary>
    ''' Spline drafting ends right after setting DrawingCurve. No text boxes are started, unlike the
    ''' line, circle and arc subs above.
    ''' </summary>
    Private Sub p_2d_drafting_spline()
        On Error GoTo errHandler
        edit_cancel()
        viewportLayout1.ClearAllSelection()
        ChangeView()
        viewportLayout1.DisableSelection()
        viewportLayout1.DrawingCurve = True
        Exit Sub
errHandler:
        ShowErrorMessage(Err.Description, "Sub p_2d_drafting_spline", "Form1.vb")
        Resume Next
    End Sub

    Private Sub p_2d_drafting_elipse()
        On Error GoTo errHandler
        edit_cancel()
        viewportLayout1.ClearAllSelection()
        ChangeView()
        viewportLayout1.DisableSelection()
        ' The ellipse and elliptical-arc subs differ only in the flag set, DrawingEllipse versus
        ' DrawingEllipticalArc.
        viewportLayout1.DrawingEllipse = True
        Exit Sub
errHandler:
        ShowErrorMessage(Err.Description, "Sub p_2d_drafting_elipse", "Form1.vb")
        Resume Next
    End Sub

    Private Sub p_2d_drafting_elipticalarc()
        On Error GoTo errHandler
        edit_cancel()
        viewportLayout1.ClearAllSelection()
        ChangeView()
        viewportLayout1.DisableSelection()
        viewportLayout1.DrawingEllipticalArc = True
        Exit Sub
errHandler:
        ShowErrorMessage(Err.Description, "Sub p_2d_drafting_elipticalarc", "Form1.vb")
        Resume Next
    End Sub

    Private Sub p_2d_drafting_dimensions_linear()
        On Error GoTo errHandler
        edit_cancel()
        viewportLayout1.ClearAllSelection()
        ChangeView()
        viewportLayout1.DisableSelection()
        ' The dimension flags are lower-camel-case members of the viewport (drawingLinearDim and
        ' the like), unlike the Drawing… flags used for geometry.
        viewportLayout1.drawingLinearDim = True
        Exit Sub
errHandler:
        ShowErrorMessage(Err.Description, "Sub p_2d_drafting_dimensions_linear", "Form1.vb")
        Resume Next
    End Sub

    Private Sub p_2d_drafting_dimensions_aligned()
        On Error GoTo errHandler
        edit_cancel()
        viewportLayout1.ClearAllSelection()
        ChangeView()
        viewportLayout1.DisableSelection()
        viewportLayout1.drawingAlignedDim = True
        Exit Sub
errHandler:
        ShowErrorMessage(Err.Description, "Sub p_2d_drafting_dimensions_aligned", "Form1.vb")
        Resume Next
    End Sub

    Private Sub p_2d_drafting_dimensions_radial()
        On Error GoTo errHandler
        edit_cancel()
        viewportLayout1.ClearAllSelection()
        ChangeView()
        viewportLayout1.DisableSelection()
        ' Radial, diametric and angular dimensions also set waitingForSelection and hide the
        ' pointer. Linear and aligned dimensions do neither.
        viewportLayout1.drawingRadialDim = True
        viewportLayout1.waitingForSelection = True
        ' Windows counts calls to Cursor.Hide and Cursor.Show. Each Hide made here needs a
        ' matching Show before the pointer reappears over the form.
        System.Windows.Forms.Cursor.Hide()
        Exit Sub
errHandler:
        ShowErrorMessage(Err.Description, "Sub p_2d_drafting_dimensions_radial", "Form1.vb")
        Resume Next
    End Sub

    Private Sub p_2d_drafting_dimensions_diametric()
        On Error GoTo errHandler
        edit_cancel()
        viewportLayout1.ClearAllSelection()
        ChangeView()
        viewportLayout1.DisableSelection()
        ' Same steps as the radial dimension, with drawingDiametricDim as the mode flag.
        viewportLayout1.drawingDiametricDim = True
        viewportLayout1.waitingForSelection = True
        System.Windows.Forms.Cursor.Hide()
        Exit Sub
errHandler:
        ShowErrorMessage(Err.Description, "Sub p_2d_drafting_dimensions_diametric", "Form1.vb")
        Resume Next
    End Sub

    Private Sub p_2d_drafting_dimensions_angular()
        On Error GoTo errHandler
        edit_cancel()
        viewportLayout1.ClearAllSelection()
        ChangeView()
        viewportLayout1.DisableSelection()
        ' Same steps as the radial dimension, with drawingAngularDim as the mode flag.
        viewportLayout1.drawingAngularDim = True
        viewportLayout1.waitingForSelection = True
        System.Windows.Forms.Cursor.Hide()
        Exit Sub
errHandler:
        ShowErrorMessage(Err.Description, "Sub p_2d_drafting_dimensions_angular", "Form1.vb")
        Resume Next
    End Sub

#End Region

#Region "Menu_Snap"
    ''' <summary>
    ''' This is a plain on/off toggle, separate from the radio group of snap types below.
    ''' </summary>
    Private Sub snap_object_snap()
        On Error GoTo errHandler
        ' The field is flipped first, so MenuCheck and the viewport both receive the new value.
        ' For example, a field that was False becomes True, the menu item is checked, and
        ' objectSnapEnabled is set to True.
        objectSnapCheckBoxChecked = Not objectSnapCheckBoxChecked
        MenuCheck("snap_object_snap", objectSnapCheckBoxChecked)
        ' Both branches copy the field's value, so after a normal run objectSnapEnabled equals
        ' objectSnapCheckBoxChecked.
        If objectSnapCheckBoxChecked = True Then
            viewportLayout1.objectSnapEnabled = True
        Else
            viewportLayout1.objectSnapEnabled = False
        End If
        Exit Sub

errHandler:
        ShowErrorMessage(Err.Description, "Sub snap_object_snap", "Form1.vb")
        Resume Next
    End Sub

    Private Sub snap_grid_snap()
        On Error GoTo errHandler
        ' Grid snap follows the same flip, menu, viewport order as object snap, using
        ' gridSnapCheckBoxChecked and gridSnapEnabled.
        gridSnapCheckBoxChecked = Not gridSnapCheckBoxChecked
        MenuCheck("snap_grid_snap", gridSnapCheckBoxChecked)
        If gridSnapCheckBoxChecked = True Then
            viewportLayout1.gridSnapEnabled = True
        Else
            viewportLayout1.gridSnapEnabled = False
        End If
        Exit Sub

errHandler:
        ShowErrorMessage(Err.Description, "Sub snap_grid_snap", "Form1.vb")
        Resume Next

    End Sub

    ''' <summary>
    ''' Eight fields form one group: point, quadrant, mid, cen, end, tangent, intersection and
    ''' perpendicular. Each of the eight subs flips its own field and clears the other seven, so
    ''' after any of them at most one field is True.
    ''' </summary>
    Private Sub snap_point()
        On Error GoTo errHandler
        pointRadioButtonChecked = Not pointRadioButtonChecked
        MenuCheck("snap_point", pointRadioButtonChecked)
        ' activeObjectSnap is written only when the field turns on. Example: the first call sets
        ' pointRadioButtonChecked True and activeObjectSnap to Point. A second call sets the field
        ' False and unchecks the menu, but activeObjectSnap stays Point.
        If pointRadioButtonChecked = True Then
            viewportLayout1.activeObjectSnap = objectSnapType.Point
        End If

        ' The seven other fields and their menu items are cleared whether this one turned on or
        ' off. Turning the point snap off therefore leaves every item in the group unchecked.
        quadRadioButtonChecked = False
        MenuCheck("snap_quadrant", quadRadioButtonChecked)
        midRadioButtonChecked = False
        MenuCheck("snap_mid", midRadioButtonChecked)

        cenRadioButtonChecked = False
        MenuCheck("snap_cen", cenRadioButtonChecked)

        endRadioButtonChecked = False
        MenuCheck("snap_end", endRadioButtonChecked)

        TangentChecked = False
        MenuCheck("snap_tangent", TangentChecked)
        IntersectionChecked = False
        MenuCheck("snap_intersection", IntersectionChecked)
        PerpendicularChecked = False
        MenuCheck("snap_perpendicular", PerpendicularChecked)

        Exit Sub

errHandler:
        ShowErrorMessage(Err.Description, "Sub snap_point", "Form1.vb")
        Resume Next
    End Sub

    Private Sub snap_quadrant()
        On Error GoTo errHandler
        quadRadioButtonChecked = Not quadRadioButtonChecked
        MenuCheck("snap_quadrant", quadRadioButtonChecked)
        If quadRadioButtonChecked = True Then
            ' The snap_quadrant menu item maps to objectSnapType.Quad.
            viewportLayout1.activeObjectSnap = objectSnapType.Quad

        End If

        ' The clearing list here has the same seven entries as in snap_point, with point taking
        ' quadrant's place.
        pointRadioButtonChecked = False
        MenuCheck("snap_point", pointRadioButtonChecked)
        midRadioButtonChecked = False
        MenuCheck("snap_mid", midRadioButtonChecked)

        cenRadioButtonChecked = False
        MenuCheck("snap_cen", cenRadioButtonChecked)

        endRadioButtonChecked = False
        MenuCheck("snap_end", endRadioButtonChecked)

        TangentChecked = False
        MenuCheck("snap_tangent", TangentChecked)
        IntersectionChecked = False
        MenuCheck("snap_intersection", IntersectionChecked)
        PerpendicularChecked = False
        MenuCheck("snap_perpendicular", PerpendicularChecked)
        Exit Sub
errHandler:
        ShowErrorMessage(Err.Description, "Sub snap_quadrant", "Form1.vb")
        Resume Next
    End Sub

    Private Sub snap_end()
        On Error GoTo errHandler
        endRadioButtonChecked = Not endRadioButtonChecked
        MenuCheck("snap_end", endRadioButtonChecked)
        If endRadioButtonChecked = True Then
            ' The snap_end menu item maps to objectSnapType.EndPoint.
            viewportLayout1.activeObjectSnap = objectSnapType.EndPoint

        End If

        pointRadioButtonChecked = False
        MenuCheck("snap_point", pointRadioButtonChecked)

        quadRadioButtonChecked = False
        MenuCheck("snap_quadrant", quadRadioButtonChecked)
        midRadioButtonChecked = False
        MenuCheck("snap_mid", midRadioButtonChecked)

        cenRadioButtonChecked = False
        MenuCheck("snap_cen", cenRadioButtonChecked)

        TangentChecked = False
        MenuCheck("snap_tangent", TangentChecked)
        IntersectionChecked = False
        MenuCheck("snap_intersection", IntersectionChecked)
        PerpendicularChecked = False
        MenuCheck("snap_perpendicular", PerpendicularChecked)
        Exit Sub
errHandler:
        ShowErrorMessage(Err.Description, "Sub snap_end", "Form1.vb")
        Resume Next
    End Sub

    Private Sub snap_mid()
        On Error GoTo errHandler
        midRadioButtonChecked = Not midRadioButtonChecked
        MenuCheck("snap_mid", midRadioButtonChecked)
        If midRadioButtonChecked = True Then
            ' The snap_mid menu item maps to objectSnapType.Mid.
            viewportLayout1.activeObjectSnap = objectSnapType.Mid

        End If

        pointRadioButtonChecked = False
        MenuCheck("snap_point", pointRadioButtonChecked)
        quadRadioButtonChecked = False
        MenuCheck("snap_quadrant", quadRadioButtonChecked)

        cenRadioButtonChecked = False
        MenuCheck("snap_cen", cenRadioButtonChecked)

        endRadioButtonChecked = False
        MenuCheck("snap_end", endRadioButtonChecked)

        TangentChecked = False
        MenuCheck("snap_tangent", TangentChecked)
        IntersectionChecked = False
        MenuCheck("snap_intersection", IntersectionChecked)
        PerpendicularChecked = False
        MenuCheck("snap_perpendicular", PerpendicularChecked)
        Exit Sub
errHandler:
        ShowErrorMessage(Err.Description, "Sub snap_mid", "Form1.vb")
        Resume Next
    End Sub

    Private Sub snap_cen()
        On Error GoTo errHandler
        cenRadioButtonChecked = Not cenRadioButtonChecked
        MenuCheck("snap_cen", cenRadioButtonChecked)
        If cenRadioButtonChecked = True Then
            ' The snap_cen menu item maps to objectSnapType.Center.
            viewportLayout1.activeObjectSnap = objectSnapType.Center

        End If

        pointRadioButtonChecked = False
        MenuCheck("snap_point", pointRadioButtonChecked)
        quadRadioButtonChecked = False
        MenuCheck("snap_quadrant", quadRadioButtonChecked)
        midRadioButtonChecked = False
        MenuCheck("snap_mid", midRadioButtonChecked)

        endRadioButtonChecked = False
        MenuCheck("snap_end", endRadioButtonChecked)

        TangentChecked = False
        MenuCheck("snap_tangent", TangentChecked)
        IntersectionChecked = False
        MenuCheck("snap_intersection", IntersectionChecked)
        PerpendicularChecked = False
        MenuCheck("snap_perpendicular", PerpendicularChecked)
        Exit Sub
errHandler:
        ShowErrorMessage(Err.Description, "Sub snap_cen", "Form1.vb")
        Resume Next
    End Sub
#End Region

#Region "7 Menu_3d_Draft"
    ''' <summary>
    ''' The 3D line mode also sets bSnap3D and, unlike the 2D drafting subs, does not call
    ''' ChangeView.
    ''' </summary>
    Private Sub p_3d_drafting_line()
        On Error GoTo errHandler
        edit_cancel()
        viewportLayout1.ClearAllSelection()
        viewportLayout1.DisableSelection()
        viewportLayout1.Drawing3DLine = True
        viewportLayout1.bSnap3D = True
        viewportLayout1.StartTextBoxes()
        Exit Sub
errHandler:
        ShowErrorMessage(Err.Description, "Sub p_3d_drafting_line", "Form1.vb")
        Resume Next
    End Sub


    Private Sub p_3d_tools_align_edges()
        On Error GoTo errHandler

        ' Text boxes are ended before the count check, so they close even when no alignment
        ' follows.
        viewportLayout1.EndTextBoxes()
        ' DoAlignEdges runs only when EdgeLineCnt is exactly 4. Any other count, such as 3 or 5,
        ' leaves the sub after EndTextBoxes with nothing else done.
        If viewportLayout1.EdgeLineCnt = 4 Then
            viewportLayout1.DoAlignEdges()
        End If
        Exit Sub
errHandler:
        ShowErrorMessage(Err.Description, "Sub p_3d_tools_align_edges", "Form1.vb")
        Resume Next
    End Sub

    Private Sub p_3d_drafting_box()
        Dim frmResult As New FormBox
        ' On Error GoTo comes after New FormBox, so a failure while creating the dialog
        ' goes to the caller. A later failure, in CreateBox, PushUndo or Entities.Add, shows a
        ' message and skips the remaining steps. The other solid subs below use On Error Resume
        ' Next, so their failures show no message.
        On Error GoTo errHandler
        ' ShowDialog is modal, so Frm_OK and the parameter properties are read only after the
        ' dialog closes.
        frmResult.ShowDialog(Me)
        If frmResult.Frm_OK = True Then
            Dim m_Param1 As Double = frmResult.Frm_Param1
            Dim m_Param2 As Double = frmResult.Frm_Param2
            Dim m_Param3 As Double = frmResult.Frm_Param3
            ' The three dialog values are passed to CreateBox in the order Frm_Param1, Frm_Param2,
            ' Frm_Param3.
            Dim m_Entity As Mesh = Mesh.CreateBox(m_Param1, m_Param2, m_Param3)
            m_Entity.Translate(0, 0, 0)
            ' In every solid sub PushUndo is called before Entities.Add, and bIsChanged is set
            ' after it.
            viewportLayout1.PushUndo()
            ' The new mesh takes the form's current layer and solid colour fields, so it is added
            ' with whatever those fields hold when OK is pressed.
            viewportLayout1.Entities.Add(m_Entity, m_CurrentLayer, m_CurrentSolidColor)
            viewportLayout1.bIsChanged = True
        End If
        ' Dispose is reached on the normal path here and in the handler below. The handler has no
        ' Resume, so the sub ends after disposing.
        frmResult.Dispose()
        Exit Sub
errHandler:
        ShowErrorMessage(Err.Description, "Sub p_3d_drafting_box", "Form1.vb")
        frmResult.Dispose()
    End Sub

    Private Sub p_3d_drafting_cone()
        Dim frmResult As New FormCone
        ' Under On Error Resume Next any statement that raises is skipped and the next one runs.
        ' Dispose at the end is therefore reached whatever fails in between.
        On Error Resume Next
        frmResult.ShowDialog(Me)
        If frmResult.Frm_OK = True Then
            Dim m_Param1 As Double = frmResult.Frm_Param1
            Dim m_Param2 As Double = frmResult.Frm_Param2
            Dim m_Param3 As Double = frmResult.Frm_Param3
            Dim m_Param4 As Double = frmResult.Frm_Param4
            ' CInt rounds the Double segment count to the nearest Integer, with halves going to
            ' the even value: 7.4 gives 7, 2.5 gives 2 and 3.5 gives 4. A value outside the
            ' Integer range raises an overflow, which Resume Next skips.
            Dim m_Entity As Mesh = Mesh.CreateCone(m_Param1, m_Param2, m_Param3,
                                                                CInt(m_Param4))
            m_Entity.Translate(0, 0, 0)
            viewportLayout1.PushUndo()
            viewportLayout1.Entities.Add(m_Entity, m_CurrentLayer, m_CurrentSolidColor)
            viewportLayout1.bIsChanged = True
        End If
        frmResult.Dispose()
    End Sub

    Private Sub p_3d_drafting_torus()
        Dim frmResult As New FormTorus
        On Error Resume Next
        frmResult.ShowDialog(Me)
        If frmResult.Frm_OK = True Then
            Dim m_Param1 As Double = frmResult.Frm_Param1
            Dim m_Param2 As Double = frmResult.Frm_Param2
            ' The torus dialog supplies its last two values as Integers, so no CInt conversion is
            ' needed here, unlike the cone.
            Dim m_Param3 As Integer = frmResult.Frm_Param3
            Dim m_Param4 As Integer = frmResult.Frm_Param4
            Dim m_Entity As Mesh = Mesh.CreateTorus(m_Param1, m_Param2, m_Param3,
                                                         m_Param4)
            m_Entity.Translate(0, 0, 0)
            viewportLayout1.PushUndo()
            viewportLayout1.Entities.Add(m_Entity, m_CurrentLayer, m_CurrentSolidColor)
            viewportLayout1.bIsChanged = True
        End If
        frmResult.Dispose()
    End Sub

    ' 3D - spring
    Private Sub p_3d_drafting_spring()
        Dim frmResult As New FormSpring
        On Error Resume Next
        frmResult.ShowDialog(Me)
        If frmResult.Frm_OK = True Then
            Dim m_Param1 As Double = frmResult.Frm_Param1
            Dim m_Param2 As Double = frmResult.Frm_Param2
            Dim m_Param3 As Integer = frmResult.Frm_Param3
            Dim m_Param4 As Integer = frmResult.Frm_Param4
            Dim m_Param5 As Double = frmResult.Frm_Param5
            Dim m_Param6 As Double = frmResult.Frm_Param6
            Dim m_Param7 As Boolean
            ' m_Param7 ends up holding the same Boolean as Frm_Param7. It is passed as the last
            ' argument to CreateSpring.
            If frmResult.Frm_Param7 = True Then
                m_Param7 = True
            Else
                m_Param7 = False
            End If

            ' CreateSpring receives two Doubles, two Integers, two more Doubles and the Boolean,
            ' in dialog order Frm_Param1 to Frm_Param7.
            Dim m_Entity As Mesh = Mesh.CreateSpring(m_Param1, m_Param2, m_Param3,
                                                         m_Param4, m_Param5, m_Param6, m_Param7)
            m_Entity.Translate(0, 0, 0)
            viewportLayout1.PushUndo()
            viewportLayout1.Entities.Add(m_Entity, m_CurrentLayer, m_CurrentSolidColor)
            viewportLayout1.bIsChanged = True
        End If
        frmResult.Dispose()
    End Sub

    Private Sub p_3d_drafting_spread()
        On Error GoTo errHandler
        viewportLayout1.EndTextBoxes()
        ' SelectedNumber is read after this ClearAll, so the branch depends on the selection count
        ' as it stands after that call.
        viewportLayout1.ClearAll()
        ' With entities already selected, the spread runs at once and ClearAll is called again
        ' afterwards. With none selected, the sub only turns on pick selection, restricts it from
        ' edges or faces, and sets CommandSpread.
        If viewportLayout1.SelectedNumber <> 0 Then
            viewportLayout1.DisableSelection()
            viewportLayout1.DoSpread()
            viewportLayout1.ClearAll()
        Else
            viewportLayout1.CommandSelectByPick = True
            viewportLayout1.CommandSelectEdgeOrFace = False
            viewportLayout1.CommandSpread = True
        End If

        Exit Sub
errHandler:
        ShowErrorMessage(Err.Description, "Sub p_3d_drafting_spread", "Form1.vb")
        Resume Next
    End Sub

    Private Sub p_3d_drafting_sphere()
        Dim frmResult As New FormSphere
        On Error Resume Next
        frmResult.ShowDialog(Me)
        If frmResult.Frm_OK = True Then
            Dim m_Param1 As Double = frmResult.Frm_Param1
            Dim m_Param2 As Double = frmResult.Frm_Param2
            Dim m_Param3 As Double = frmResult.Frm_Param3
            ' Both Frm_Param2 and Frm_Param3 go through CInt, so a value such as 16.5 becomes 16
            ' and 17.5 becomes 18. natureType.RichPlain is also passed to CreateArrow.
            Dim m_Entity As Mesh = Mesh.CreateSphere(m_Param1, CInt(m_Param2), CInt(m_Param3),
                                                                Mesh.natureType.RichPlain)
            m_Entity.Translate(0, 0, 0)
            viewportLayout1.PushUndo()
            viewportLayout1.Entities.Add(m_Entity, m_CurrentLayer, m_CurrentSolidColor)
            viewportLayout1.bIsChanged = True
        End If
        frmResult.Dispose()
    End Sub

    Private Sub p_3d_drafting_arrow()
        Dim frmResult As New FormArrow
        On Error Resume Next
        frmResult.ShowDialog(Me)
        If frmResult.Frm_OK = True Then
            Dim m_Param1 As Double = frmResult.Frm_Param1
            Dim m_Param2 As Double = frmResult.Frm_Param2
            Dim m_Param3 As Double = frmResult.Frm_Param3
            Dim m_Param4 As Double = frmResult.Frm_Param4
            Dim m_Param5 As Integer = frmResult.Frm_Param5
            ' The fifth arrow value is already an Integer. The first four Doubles are passed
            ' unchanged with RichPlain.
            Dim m_Entity As Mesh = Mesh.CreateArrow(m_Param1, m_Param2, m_Param3,
                                                                m_Param4, m_Param5, Mesh.natureType.RichPlain)
            m_Entity.Translate(0, 0, 0)
            viewportLayout1.PushUndo()
            viewportLayout1.Entities.Add(m_Entity, m_CurrentLayer, m_CurrentSolidColor)
            viewportLayout1.bIsChanged = True
        End If
        frmResult.Dispose()
    End Sub

    Private Sub p_3d_drafting_cylinder()
        Dim frmResult As New FormCylinder
        On Error Resume Next
        frmResult.ShowDialog(Me)
        If frmResult.Frm_OK = True Then
            Dim m_Param1 As Double = frmResult.Frm_Param1
            Dim m_Param2 As Double = frmResult.Frm_Param2
            Dim m_Param3 As Double = frmResult.Frm_Param3

            ' Only the third cylinder value is converted with CInt; the first two are passed as
            ' Doubles.
            Dim m_Entity As Mesh = Mesh.CreateCylinder(m_Param1, m_Param2, CInt(m_Param3))
            m_Entity.Translate(0, 0, 0)
            viewportLayout1.PushUndo()
            viewportLayout1.Entities.Add(m_Entity, m_CurrentLayer, m_CurrentSolidColor)
            viewportLayout1.bIsChanged = True
        End If
        frmResult.Dispose()
    End Sub

#End Region

#Region "Menu_Snap"
    ''' <summary>
    ''' Perpendicular belongs to the same radio group of eight, though it sits in a separate region.
    ''' It maps to objectSnapType.Perpendicular.
    ''' </summary>
    Private Sub snap_perpendicular()
        On Error GoTo errHandler
        PerpendicularChecked = Not PerpendicularChecked
        MenuCheck("snap_perpendicular", PerpendicularChecked)
        If PerpendicularChecked = True Then
            viewportLayout1.activeObjectSnap = objectSnapType.Perpendicular


        End If

        pointRadioButtonChecked = False
        MenuCheck("snap_point", pointRadioButtonChecked)
        quadRadioButtonChecked = False
        MenuCheck("snap_quadrant", quadRadioButtonChecked)
        midRadioButtonChecked = False
        MenuCheck("snap_mid", midRadioButtonChecked)
        cenRadioButtonChecked = False
        MenuCheck("snap_cen", cenRadioButtonChecked)
        endRadioButtonChecked = False
        MenuCheck("snap_end", endRadioButtonChecked)
        TangentChecked = False
        MenuCheck("snap_tangent", TangentChecked)
        IntersectionChecked = False
        MenuCheck("snap_intersection", IntersectionChecked)

        Exit Sub
errHandler:
        ShowErrorMessage(Err.Description, "Sub snap_perpendicular", "Form1.vb")
        Resume Next
    End Sub

    ''' <summary>
    ''' Intersection follows the same group rule, mapping to objectSnapType.Intersection and
    ''' clearing the other seven fields.
    ''' </summary>
    Private Sub snap_intersection()
        On Error GoTo errHandler
        IntersectionChecked = Not IntersectionChecked
        MenuCheck("snap_intersection", IntersectionChecked)
        If IntersectionChecked = True Then
            viewportLayout1.activeObjectSnap = objectSnapType.Intersection

        End If

        pointRadioButtonChecked = False
        MenuCheck("snap_point", pointRadioButtonChecked)
        quadRadioButtonChecked = False
        MenuCheck("snap_quadrant", quadRadioButtonChecked)
        midRadioButtonChecked = False
        MenuCheck("snap_mid", midRadioButtonChecked)
        cenRadioButtonChecked = False
        MenuCheck("snap_cen", cenRadioButtonChecked)
        endRadioButtonChecked = False
        MenuCheck("snap_end", endRadioButtonChecked)
        TangentChecked = False
        MenuCheck("snap_tangent", TangentChecked)

        PerpendicularChecked = False
        MenuCheck("snap_perpendicular", PerpendicularChecked)

        Exit Sub
errHandler:
        ShowErrorMessage(Err.Description, "Sub snap_intersection", "Form1.vb")
        Resume Next
    End Sub

    ''' <summary>
    ''' Tangent closes the group: it maps to objectSnapType.Tangent and clears point, quadrant, mid,
    ''' cen, end, intersection and perpendicular.
    ''' </summary>
    Private Sub snap_tangent()
        On Error GoTo errHandler
        TangentChecked = Not TangentChecked
        MenuCheck("snap_tangent", TangentChecked)
        If TangentChecked = True Then
            viewportLayout1.activeObjectSnap = objectSnapType.Tangent

        End If
        pointRadioButtonChecked = False
        MenuCheck("snap_point", pointRadioButtonChecked)
        quadRadioButtonChecked = False
        MenuCheck("snap_quadrant", quadRadioButtonChecked)
        midRadioButtonChecked = False
        MenuCheck("snap_mid", midRadioButtonChecked)
        cenRadioButtonChecked = False
        MenuCheck("snap_cen", cenRadioButtonChecked)
        endRadioButtonChecked = False
        MenuCheck("snap_end", endRadioButtonChecked)
        IntersectionChecked = False
        MenuCheck("snap_intersection", IntersectionChecked)

        PerpendicularChecked = False
        MenuCheck("snap_perpendicular", PerpendicularChecked)

        Exit Sub
errHandler:
        ShowErrorMessage(Err.Description, "Sub snap_tangent", "Form1.vb")
        Resume Next
    End Sub
#End Region

#Region "2D edit tools"
    Private Sub p_2d_editing_tools_arc_fillet()
        On Error GoTo errHandler
        viewportLayout1.ClearAll()
        viewportLayout1.EndTextBoxes()
        ' The branch decides how the radius is given. With nothing selected, the tool starts in
        ' point-pick mode. With a selection, the radius dialog flag is set and text boxes are
        ' started instead.
        If viewportLayout1.SelectedNumber = 0 Then
            viewportLayout1.CommandArcFillet = True
            ' The previous radius is set to 0 only on the pick path. Starting from a selection
            ' keeps whatever prevArcFilletRadius held.
            viewportLayout1.prevArcFilletRadius = 0 ' reset value
            viewportLayout1.CommandPickPoint = True
            viewportLayout1.DisableSelection()
        Else
            ' This is a second ClearAll, run after EndTextBoxes, before the dialog flag is raised.
            viewportLayout1.ClearAll()

            viewportLayout1.Dialog_ArcFilletRadius = True
            viewportLayout1.StartTextBoxes()
        End If
        Exit Sub
errHandler:
        ShowErrorMessage(Err.Description, "Sub p_2d_editing_tools_arc_fillet", "Form1.vb")
        Resume Next
    End Sub

    Private Sub p_2d_editing_tools_chamfer()
        On Error GoTo errHandler
        viewportLayout1.ClearAll()
        viewportLayout1.EndTextBoxes()
        If viewportLayout1.SelectedNumber = 0 Then
            viewportLayout1.CommandChamfer = True
            ' Chamfer mirrors the arc fillet. The pick path sets prevChamferDist to 0, while the
            ' selection path raises Dialog_ChamferDist.
            viewportLayout1.prevChamferDist = 0 ' reset value
            viewportLayout1.CommandPickPoint = True
            viewportLayout1.DisableSelection()
        Else
            viewportLayout1.ClearAll()

            viewportLayout1.Dialog_ChamferDist = True
            viewportLayout1.StartTextBoxes()
        End If
        Exit Sub
errHandler:
        ShowErrorMessage(Err.Description, "Sub p_2d_editing_tools_chamfer", "Form1.vb")
        Resume Next
    End Sub

    Private Sub p_2d_editing_tools_scale()
        On Error GoTo errHandler
        viewportLayout1.EndTextBoxes()
        ' Scaling starts only with a selection. With SelectedNumber equal to 0 the sub does
        ' nothing beyond ending text boxes.
        If viewportLayout1.SelectedNumber <> 0 Then
            viewportLayout1.ClearAll()
            viewportLayout1.DisableSelection()
            viewportLayout1.CommandScale = True
            viewportLayout1.StartTextBoxes()
        End If
        Exit Sub
errHandler:
        ShowErrorMessage(Err.Description, "Sub p_2d_editing_tools_scale", "Form1.vb")
        Resume Next
    End Sub

    Private Sub p_2d_editing_tools_fillet()
        On Error GoTo errHandler
        viewportLayout1.EndTextBoxes()
        ' With nothing selected, only the fillet command and pick selection are turned on. With a
        ' selection, the fillet is applied at once.
        If viewportLayout1.SelectedNumber = 0 Then
            viewportLayout1.CommandFillet = True
            viewportLayout1.CommandSelectByPick = True
        Else
            viewportLayout1.PushUndo()
            ' bPauseUndo is held True only around DoFillet, after PushUndo has already run.
            viewportLayout1.bPauseUndo = True
            ' If DoFillet raises, the handler shows the message and Resume Next continues at the
            ' next line. bPauseUndo is therefore still set back to False.
            viewportLayout1.DoFillet(False)
            viewportLayout1.bPauseUndo = False
            viewportLayout1.CommandFillet = False
            viewportLayout1.CommandSelectByPick = True
        End If

        Exit Sub
errHandler:
        ShowErrorMessage(Err.Description, "Sub p_2d_editing_tools_fillet", "Form1.vb")
        Resume Next
    End Sub

    Private Sub p_2d_editing_tools_trim()
        On Error GoTo errHandler
        viewportLayout1.EndTextBoxes()
        If viewportLayout1.SelectedNumber <> 0 Then
            ' An existing selection is cleared rather than used, so trim always starts from pick
            ' selection regardless of what was selected.
            viewportLayout1.ClearAllSelection()
        End If

        viewportLayout1.ClearAll()
        ' Trim turns on the trim command with pick selection and sets CommandSelectEdgeOrFace to
        ' False.
        viewportLayout1.CommandTrim = True
        viewportLayout1.CommandSelectByPick = True
        viewportLayout1.CommandSelectEdgeOrFace = False
        Exit Sub
errHandler:
        ShowErrorMessage(Err.Description, "Sub p_2d_editing_tools_trim", "Form1.vb")
        Resume Next
    End Sub

    Private Sub p_2d_editing_tools_split()
        On Error GoTo errHandler
        viewportLayout1.EndTextBoxes()
        If viewportLayout1.SelectedNumber <> 0 Then
            viewportLayout1.ClearAllSelection()
        End If

        viewportLayout1.ClearAll()
        ' Split runs the same steps as trim, with CommandSplit in place of CommandTrim.
        viewportLayout1.CommandSplit = True
        viewportLayout1.CommandSelectByPick = True
        viewportLayout1.CommandSelectEdgeOrFace = False
        Exit Sub
errHandler:
        ShowErrorMessage(Err.Description, "Sub p_2d_editing_tools_split", "Form1.vb")
        Resume Next
    End Sub

#End Region

#End Region

End Class
