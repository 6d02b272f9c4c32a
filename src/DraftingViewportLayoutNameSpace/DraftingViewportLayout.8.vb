' Draws the per-frame screen-space overlay for a drafting viewport built on the Eyeshot
' ViewportLayout, using direct OpenGL calls chosen by whichever command flags are active.
' DrawOverlay is guarded by PauseOverlay and OverlayOn and converts the mouse position into the
' plane point current. It then draws plane and selection highlights, snap lines, XOR rubber-band
' previews and revolve previews, placing the temporary preview entities in ItemsToDelete, before
' handing over to the base overlay. Smaller helpers transform the working plane and UCS points,
' read mouse button state through oMouse1, detect drags by sampling the cursor twice, clear hover
' indices on invalidation and toggle command options.
Imports System
Imports devDept.Eyeshot
Imports devDept.Eyeshot.Entities
Imports devDept.Geometry
Imports devDept.Graphics
Imports EdgeGrinding.ModGeneral
Imports EdgeGrinding.ModTrim
Imports System.Windows.Forms

Namespace DraftingViewportLayoutNameSpace

    Partial Friend Class DraftingViewportLayout
        Inherits ViewportLayout

        '''<summary>
        '''Allows drawing objects not subjected to the 3d transformations and redraw them into the screen.
        '''</summary>
        Protected Overrides Sub DrawOverlay(ByVal myParams As DrawSceneParams)

            ' i is reused as a 1-based loop counter by several of the loops below.
            Dim i As Integer
            Dim EntN() As Integer

            '*****************************
            Dim MyPoints As New List(Of Point3D)
            Dim MyPoints2 As New List(Of Point3D)
            Dim boLD As Long = 0
            Dim Solid As Entities.Solid
            Dim oEnt As Entities.Entity


            Dim Pt1 As Point3D
            Dim Pt2 As Point3D
            Dim MySegment As Segment2D = Nothing
            Dim MyPt1 As Point3D = Nothing
            Dim MyPt2 As Point3D = Nothing
            Dim MyPt3 As Point3D = Nothing
            Dim MyPt4 As Point3D = Nothing

            Dim MyOriginalPt1 As New Point3D
            Dim MyOriginalPt2 As New Point3D
            Dim MyOriginalPt3 As New Point3D
            Dim MyOriginalPt4 As New Point3D

            Dim oScreenGr As Point2D = Nothing
            Dim oScreenGr2 As Point2D = Nothing
            Dim oScreenGr3 As Point2D = Nothing
            Dim oScreenGr4 As Point2D = Nothing

            ' Any runtime error jumps to L2, which reports it and resumes at the statement after
            ' the failing one, so one bad entity does not abort the whole overlay pass.
            On Error GoTo L2

            ' Prevent Overlay() to be called if the dimension window is showing
            If PauseOverlay = True Then
                ' Returning here happens before OverlayOn is set, so while paused the base
                ' DrawOverlay is skipped as well.
                Return
            End If


            ' Prevent recursive redrawing from Overlay() ; Call is done at beginning in DrawOverlay	
            If OverlayOn = True Then Exit Sub	' we are in the process of drawing the overlay	
            ' OverlayOn stays set until just after the base call at the end. Any new exit path
            ' added between here and that reset must also clear it, or every later call would stop
            ' at the check above.
            OverlayOn = True

            Dim bPauseOverlay As Boolean = False


            If bPauseOverlay = True Then GoTo end_of_overlay_section

            ' The UCS axes are drawn first, so everything drawn afterwards in this pass lands on
            ' top of them.
            If UCS_ON Then DrawUCSAxes()


            ' Manipulate-plane and 3D mirror show the working plane mPlane; the section command
            ' instead shows SectionPlane together with the cut.
            If CommandManipulatePlane = True Or Command3DMirror = True Then
                DrawPlane(mPlane)
            ElseIf CommandSection Then
                DrawPlane(SectionPlane)
                DrawSolidSection()
            End If

            ' A mouse location of (-1,-1) is treated as no cursor position. Both jumps skip all
            ' cursor-dependent drawing but still reach the base overlay call and the OverlayOn
            ' reset.
            If mouseLocation.X = -1 And mouseLocation.Y = -1 Then
                GoTo bPauseOverlay
            ElseIf IsButtonDownMiddle = True Then
                DeHighlightSelectable()
                GoTo bPauseOverlay
            End If

            ' Convert current screen position to model space location
            ScreenToPlane(mouseLocation, mPlane, current)

            ' Extend highlights its candidate entities in the selection colour at width 2. Only
            ' Line entities are drawn, and their segment endpoints go to Vertex2d unchanged,
            ' without the WorldToScreen step used elsewhere in this method.
            If CommandExtend Then
                ' The loop starts at index 1, so element 0 of ExtendEntities is never drawn.
                Dim MyUBound As Integer = UBound(ExtendEntitiesIndex)
                For i = 1 To MyUBound
                    oEnt = ExtendEntities(i)
                    If TypeOf (oEnt) Is Line Then
                        Dim oLine As Line = oEnt
                        Pt1 = oLine.StartPoint
                        Pt2 = oLine.EndPoint
                        MySegment = LineToSegment(Pt1, Pt2)
                        OpenGL.gl.Color3ub(SelectionColor.R, SelectionColor.G, SelectionColor.B)
                        OpenGL.gl.LineWidth(2)

                        OpenGL.gl.Begin(OpenGL.glBEGINMODE.LINES)
                        OpenGL.gl.Vertex2d(MySegment.P0.X, MySegment.P0.Y)
                        OpenGL.gl.Vertex2d(MySegment.P1.X, MySegment.P1.Y)
                        OpenGL.gl.End()
                    End If
                Next
            End If

            ' Draw trim line visual effect
            If CommandTrim = True And boLD = 0 Then Call DrawTrimVisualEffect()

            ' Trim and split highlighting are exclusive: when both commands are on with segments
            ' set, only the trim lines are highlighted.
            If CommandTrim = True And TrimLineSeg IsNot Nothing Then
                HighlightTrimLines()

            ElseIf CommandSplit = True And SplitLineSeg IsNot Nothing Then
                HighlightSplitLines()
            End If


            ' highlight face and interactive face command
            If (CommandSelectFace = True And If(CommandViewFace = False, True, False)) Or CommandSelectEdgeOrFace = True Then
                ' The face overlay needs face selection without face view, or edge-or-face
                ' selection, and then also a non-null, non-empty FaceV.
                If FaceV IsNot Nothing Then
                    If FaceV.Count <> 0 Then
                        DrawFaceVOverlay(New System.Drawing.Point(0, 0), FaceV, SelectionColor)
                    End If
                End If
            End If

            ' fillet edge preview
            If CommandArcFillet Or CommandChamfer Then
                DrawFilletChamferedOverlay(mouseLocation)
            End If

            ' These edge, axis and face helpers are called on every pass that gets this far,
            ' whatever the active command.
            DrawOverlayEdgeLines()

            DrawOverlayNearestEdge()

            DrawOverlayAssembleAxisLines()

            DrawOverlayDatumAxisLines()

            DrawOverlayNearsetFaceLines()

            ' Face lines are left out while CommandViewFace is set.
            If CommandViewFace = False Then DrawOverlayFaceLines()

            '*********************************************************************
            If DrawingDistance = True Then
                ' DistanceLines is 0-based; the loop runs i from 1 to Length and reads i-1, so
                ' each line adds two screen vertices to one LINES batch. For three lines that is
                ' six vertices between Begin and End.
                If DistanceLines IsNot Nothing Then
                    OpenGL.gl.Color3ub(InfoColor.R, InfoColor.G, InfoColor.B)
                    OpenGL.gl.LineWidth(2)
                    OpenGL.gl.Begin(OpenGL.glBEGINMODE.LINES)

                    For i = 1 To DistanceLines.Length
                        oScreenGr = WorldToScreen(DistanceLines(i - 1).StartPoint)
                        oScreenGr2 = WorldToScreen(DistanceLines(i - 1).EndPoint)
                        OpenGL.gl.Vertex2d(oScreenGr.X, oScreenGr.Y)
                        OpenGL.gl.Vertex2d(oScreenGr2.X, oScreenGr2.Y)
                    Next
                    OpenGL.gl.End()
                End If
            ElseIf CommandAngle = True Then
                ' The angle measurement arc is drawn through Draw in the info colour at width 2.
                If AngleArc IsNot Nothing Then
                    OpenGL.gl.Color3ub(InfoColor.R, InfoColor.G, InfoColor.B)
                    OpenGL.gl.LineWidth(2)
                    Draw(AngleArc)
                End If


            ElseIf CommandCoordinates = True Then
                If CoordinatePoint IsNot Nothing Then

                    OpenGL.gl.Color3ub(InfoColor.R, InfoColor.G, InfoColor.B)
                    DrawPositionMark(CoordinatePoint)

                End If

            End If

            ' A non-empty Command2DAlign draws the alignment bounds as a red rectangle. Axis
            ' mapping depends on the plane: on XY the Align X/Y go to X/Y, on YZ to Y/Z, and on ZX
            ' Align Y goes to X and Align X to Z. For example, on ZX with X 0..10 and Y 0..5, the
            ' corners are (0,0,0), (5,0,0), (5,0,10) and (0,0,10).
            If Command2DAlign <> "" Then
                ' Is compares references, so a plane that only equals Plane.XY but is a different
                ' object takes the general branch.
                If mPlane Is Plane.XY Then
                    MyPt1 = New Point3D(AlignXmin, AlignYmin, 0)
                    MyPt2 = New Point3D(AlignXmin, AlignYmax, 0)
                    MyPt3 = New Point3D(AlignXmax, AlignYmax, 0)
                    MyPt4 = New Point3D(AlignXmax, AlignYmin, 0)
                ElseIf mPlane Is Plane.YZ Then
                    MyPt1 = New Point3D(0, AlignXmin, AlignYmin)
                    MyPt2 = New Point3D(0, AlignXmin, AlignYmax)
                    MyPt3 = New Point3D(0, AlignXmax, AlignYmax)
                    MyPt4 = New Point3D(0, AlignXmax, AlignYmin)
                ElseIf mPlane Is Plane.ZX Then
                    MyPt1 = New Point3D(AlignYmin, 0, AlignXmin)
                    MyPt2 = New Point3D(AlignYmax, 0, AlignXmin)
                    MyPt3 = New Point3D(AlignYmax, 0, AlignXmax)
                    MyPt4 = New Point3D(AlignYmin, 0, AlignXmax)
                Else
                    ' For any other plane, the two corners are mapped through GetWorkingPlanePoint
                    ' and the rectangle is built from their X and Y, using the first point's Z
                    ' throughout. For example, (1,2,z1) and (4,6,z2) give (1,2,z1), (4,2,z1),
                    ' (4,6,z1) and (1,6,z1), which then pass through GetRealPlanePoint.
                    MyPt1 = New Point3D(AlignXmin, AlignYmin, AlignZmin)
                    MyPt2 = New Point3D(AlignXmax, AlignYmax, AlignZmax)
                    MyPt1 = GetWorkingPlanePoint(MyPt1)
                    MyPt2 = GetWorkingPlanePoint(MyPt2)

                    MyOriginalPt1.X = MyPt1.X
                    MyOriginalPt1.Y = MyPt1.Y
                    MyOriginalPt1.Z = MyPt1.Z

                    MyOriginalPt2.X = MyPt2.X
                    MyOriginalPt2.Y = MyPt1.Y
                    MyOriginalPt2.Z = MyPt1.Z

                    MyOriginalPt3.X = MyPt2.X
                    MyOriginalPt3.Y = MyPt2.Y
                    MyOriginalPt3.Z = MyPt1.Z

                    MyOriginalPt4.X = MyPt1.X
                    MyOriginalPt4.Y = MyPt2.Y
                    MyOriginalPt4.Z = MyPt1.Z

                    MyPt1 = GetRealPlanePoint(MyOriginalPt1)
                    MyPt2 = GetRealPlanePoint(MyOriginalPt2)
                    MyPt3 = GetRealPlanePoint(MyOriginalPt3)
                    MyPt4 = GetRealPlanePoint(MyOriginalPt4)

                End If

                ' Convert working plane Points to screen coordinates
                oScreenGr = WorldToScreen(MyPt1)
                oScreenGr2 = WorldToScreen(MyPt2)
                oScreenGr3 = WorldToScreen(MyPt3)
                oScreenGr4 = WorldToScreen(MyPt4)

                ' draw rectangle
                OpenGL.gl.Color3ub(255, 0, 0)
                OpenGL.gl.LineWidth(2)
                ' GL_LINES takes vertex pairs, so each corner is emitted twice to close the
                ' outline as four separate segments.
                OpenGL.gl.Begin(OpenGL.glBEGINMODE.LINES)

                OpenGL.gl.Vertex2d(oScreenGr.X, oScreenGr.Y)
                OpenGL.gl.Vertex2d(oScreenGr2.X, oScreenGr2.Y)

                OpenGL.gl.Vertex2d(oScreenGr2.X, oScreenGr2.Y)
                OpenGL.gl.Vertex2d(oScreenGr3.X, oScreenGr3.Y)

                OpenGL.gl.Vertex2d(oScreenGr3.X, oScreenGr3.Y)
                OpenGL.gl.Vertex2d(oScreenGr4.X, oScreenGr4.Y)

                OpenGL.gl.Vertex2d(oScreenGr4.X, oScreenGr4.Y)
                OpenGL.gl.Vertex2d(oScreenGr.X, oScreenGr.Y)

                OpenGL.gl.End()

            End If

            ' currentlySnapping is reset on every pass and only set when snapping is enabled and a
            ' model vertex is closer. It later suppresses the position mark.
            currentlySnapping = False
            If objectSnapEnabled Then

                ' SingleSnapPoint is cleared on each pass while object snapping is on.
                SingleSnapPoint = Nothing

                ' After this check, snap is used as the snapped model point.
                If IsCloserToModelVertex(snapPoints, snap) Then

                    ' snap to existing model vertex
                    currentlySnapping = True

                    ' object Manipulator angle snap line if any axis


                    If CommandObjectManipulator Then

                        ' Rotate snap lines are only drawn for the object manipulator's rotate
                        ' action. Elements 1 and 2 of the returned array are drawn as two segments
                        ' in one batch; element 0 is not drawn.
                        If ObjectManipulatoractionType = ObjectManipulator.actionType.Rotate Then

                            Dim oLine() As Line = Nothing

                            Dim MySnapPoint As Point3D = Nothing
                            MySnapPoint = New Point3D(snap.X, snap.Y, snap.Z)


                            If GetObjectManipulatorRotateSnapLines(MySnapPoint, oLine) = True Then

                                OpenGL.gl.Color3ub(InfoColor.R, InfoColor.G, InfoColor.B)
                                OpenGL.gl.LineWidth(2)

                                OpenGL.gl.Begin(OpenGL.glBEGINMODE.LINES)

                                oScreenGr = WorldToScreen(oLine(1).StartPoint)

                                oScreenGr2 = WorldToScreen(oLine(1).EndPoint)

                                OpenGL.gl.Vertex2d(oScreenGr.X, oScreenGr.Y)
                                OpenGL.gl.Vertex2d(oScreenGr2.X, oScreenGr2.Y)

                                oScreenGr = WorldToScreen(oLine(2).StartPoint)

                                oScreenGr2 = WorldToScreen(oLine(2).EndPoint)

                                OpenGL.gl.Vertex2d(oScreenGr.X, oScreenGr.Y)
                                OpenGL.gl.Vertex2d(oScreenGr2.X, oScreenGr2.Y)

                                OpenGL.gl.End()

                            End If

                        End If
                    End If
                End If
            End If

            ' draw interactive

            If CommandObjectManipulator And Command3DMirror = False Then

                ' The manipulator line preview takes precedence; the arc preview is drawn only
                ' during a rotate action.
                If ObjectManipulatorLine = True Then
                    DrawOverlayObjectManipulatorLine()
                ElseIf ObjectManipulatorArc = True And ObjectManipulatoractionType = ObjectManipulator.actionType.Rotate Then
                    DrawOverlayObjectManipulatorArc()
                End If

            End If


            OpenGL.gl.LineWidth(1)
            ' XOR with white inverts the pixels underneath, so drawing the same rubber-band shape
            ' twice restores the image. That is why the previews below use this mode.
            OpenGL.gl.Enable(OpenGL.glCONSTANTS.GL_COLOR_LOGIC_OP)
            OpenGL.gl.LogicOp(OpenGL.glCONSTANTS.GL_XOR)
            OpenGL.gl.Color3ub(255, 255, 255)


            OpenGL.gl.Disable(OpenGL.glCONSTANTS.GL_DEPTH_TEST) ' ' Othewise XOR lines will draw only ONCE

            ' Draw a visual clue of the selection

            If ToolbarButtonPressed = 0 And ViewCubeIconPressed = 0 And bNoPositionMark = False Then

                ' The cursor position mark needs the toolbar and view cube not pressed, no
                ' snapping, no pending selection, no action mode, no pick or edge/face selection
                ' and no object manipulator.
                If Not currentlySnapping AndAlso Not waitingForSelection Then

                    If ActionMode = actionType.None And CommandSelectByPick = False And CommandSelectEdgeOrFace = False Then
                        ' Position Mark
                        If Not CommandObjectManipulator Then DrawPositionMark(current)
                    End If
                End If

            End If
            ' All of these commands share the rubber-band line preview. The chain is ElseIf, so at
            ' most one interactive preview is drawn per pass, and the first matching flag wins.
            If DrawingLine = True Or Drawing3DLine = True Or CommandMirror = True Or CommandRevolveLine Or CommandMove Or CommandCopy Or CommandRotate Or CommandRectArray Or DrawingPolyLine = True Or DrawingDistance = True Or CommandExtrudeSolid = True Or CommandRevolveSurface Or CommandExtrudeSurface Or CommandRevolveSolid Then

                If Not CommandObjectManipulator Then DrawInteractiveLines()

            ElseIf DrawingRectangle = True AndAlso Points.Count > 0 Then

                ' The rectangle preview needs at least one picked point in Points.
                DrawInteractiveRectangle(Points)

            ElseIf CommandPolarArray AndAlso Points.Count = 1 Then

                ' The polar array circle is previewed only while exactly one point has been
                ' picked, using PolarArrayRadius.
                DrawInteractiveCircle(PolarArrayRadius)

            ElseIf DrawingCircle = True AndAlso Points.Count > 0 Then
                ' Circle and arc previews are also suppressed while the cursor is over the ToolBar
                ' rectangle.
                If ActionMode = actionType.None And CommandSelectByPick = False And CommandSelectEdgeOrFace = False AndAlso Not ToolBar.Contains(mouseLocation) Then
                    DrawInteractiveCircle()
                End If

            ElseIf DrawingArcStartEndRadius = True AndAlso Points.Count > 0 Then
                If ActionMode = actionType.None And CommandSelectByPick = False And CommandSelectEdgeOrFace = False AndAlso Not ToolBar.Contains(mouseLocation) Then
                    DrawInteractiveArcStartEndRadius()
                End If

            ElseIf DrawingArc = True AndAlso Points.Count > 0 Then
                If ActionMode = actionType.None And CommandSelectByPick = False And CommandSelectEdgeOrFace = False AndAlso Not ToolBar.Contains(mouseLocation) Then
                    If Not ObjectManipulatorArc Then DrawInteractiveArc()
                End If

            ElseIf DrawingEllipse = True AndAlso Points.Count > 0 Then

                DrawInteractiveEllipse()

            ElseIf DrawingEllipticalArc = True AndAlso Points.Count > 0 Then

                DrawInteractiveEllipticalArc()

            ElseIf DrawingCurve = True Then

                DrawInteractiveCurve()

            ElseIf drawingLinearDim Then

                DrawInteractiveLinearDim()

            ElseIf drawingAlignedDim Then

                DrawInteractiveAlignedDim()

            ElseIf drawingRadialDim OrElse drawingDiametricDim Then

                ' While waiting for an arc or circle pick, a selection mark and a prompt are
                ' drawn. The logic op is disabled around DrawText so the text is drawn in normal
                ' black, then re-enabled for the XOR dimension preview.
                If waitingForSelection Then

                    DrawSelectionMark(mouseLocation)
                    OpenGL.gl.Disable(OpenGL.glCONSTANTS.GL_COLOR_LOGIC_OP)

                    ' Height minus the mouse Y turns the top-down window coordinate into a
                    ' bottom-up one, raised by magnetRange. For example, with Height 600, Y 100
                    ' and magnetRange 10, the text sits at 510.
                    DrawText(mouseLocation.X, Height - mouseLocation.Y + magnetRange, "Select Arc or Circle", m_TextFont, System.Drawing.Color.Black, System.Drawing.ContentAlignment.BottomLeft)

                    OpenGL.gl.Enable(OpenGL.glCONSTANTS.GL_COLOR_LOGIC_OP)

                End If

                ' Radial and diametric dimensions both use the diametric preview routine.
                DrawInteractiveDiametricDim()
            ElseIf drawingAngularDim Then
                If waitingForSelection Then

                    DrawSelectionMark(mouseLocation)
                    OpenGL.gl.Disable(OpenGL.glCONSTANTS.GL_COLOR_LOGIC_OP)

                    DrawText(mouseLocation.X, Height - mouseLocation.Y + magnetRange, "Select Arc", m_TextFont, System.Drawing.Color.Black, System.Drawing.ContentAlignment.BottomLeft)

                    OpenGL.gl.Enable(OpenGL.glCONSTANTS.GL_COLOR_LOGIC_OP)

                End If

                DrawInteractiveAngularDim()

            End If

            ' XOR ends here, so everything drawn after this line, including the revolve previews,
            ' is drawn normally.
            OpenGL.gl.Disable(OpenGL.glCONSTANTS.GL_COLOR_LOGIC_OP)

            ' ExtrudeDrawOverlay runs on every pass as the condition. When it returns True, none
            ' of the following branches run.
            If ExtrudeDrawOverlay() Then

            ElseIf CommandRevolveSolid Then

                ' Text boxes are placed at the snapped vertex when snapping finds one, otherwise
                ' at current; the same pattern repeats in the branches below.
                If objectSnapEnabled = True Then
                    If IsCloserToModelVertex(snapPoints, snap) Then
                        ShowTextBoxes(mouseLocation, snap)
                    Else
                        ShowTextBoxes(mouseLocation, current)
                    End If
                Else
                    ShowTextBoxes(mouseLocation, current)
                End If

                ' The solid revolve preview is rebuilt only when the slice count is non-zero and
                ' differs from the last build, and an axis line exists, so it is not regenerated
                ' on every frame.
                If RevolveSlices <> 0 And RevolveSlices <> OldRevolveSlices And RevolveLine IsNot Nothing Then

                    ' The previous preview entities are removed and ItemsToDelete restarts as a
                    ' one-element array. Slot 0 stays unused and new indices are appended from 1.
                    EraseItemsToDelete()
                    ItemsToDelete = New Integer(0) {}

                    ' MyShapePoints and MyEntN are walked from index 1, in step.
                    For i = 1 To UBound(MyShapePoints)
                        EntN = MyEntN(i)
                        MyPoints = MyShapePoints(i)
                        ' Closed, non-empty profiles become revolved solids; open profiles with at
                        ' least two points are drawn as an open-path overlay instead.
                        Dim bClosed As Boolean = IsClosed(MyPoints)

                        If bClosed = True And MyPoints.Count > 0 Then
                            Dim myCurve As Entities.CompositeCurve

                            myCurve = GetCompositeCurve(MyPoints, mPlane)

                            If myCurve IsNot Nothing And RevolveIncrement <> 0 Then

                                If myCurve.IsClosed = True Then

                                    Dim incr As Double
                                    ' The end angle is clamped at 360 and turned back into a
                                    ' sweep. For example, start 300 with increment 90 gives 390,
                                    ' clamped to 360, so the sweep is 60 degrees.
                                    incr = RevolveStartAngle + RevolveIncrement
                                    If incr > 360 Then incr = 360
                                    incr = incr - RevolveStartAngle

                                    ' Angles are converted to radians; the axis runs from the
                                    ' start to the end of RevolveLine and passes through its start
                                    ' point.
                                    Solid = myCurve.RevolveAsSolid(oMath.DegreesToRadians(RevolveStartAngle), oMath.DegreesToRadians(incr), New Vector3D(RevolveLine.StartPoint, RevolveLine.EndPoint), RevolveLine.StartPoint, RevolveSlices)

                                    If Solid IsNot Nothing Then
                                        Solid.LineWeight = m_CurrentLineWeight
                                        Solid.LineWeightMethod = colorMethodType.byLayer
                                        Me.Entities.Add(Solid, m_CurrentLayer, m_CurrentSolidColor)
                                        ' The preview's index is taken as Count - 1 right after
                                        ' Add, which is the position of the entity just appended.
                                        ReDim Preserve ItemsToDelete(UBound(ItemsToDelete) + 1)
                                        ItemsToDelete(UBound(ItemsToDelete)) = Me.Entities.Count - 1

                                    End If

                                End If

                            End If
                        ElseIf bClosed = False Then
                            If MyPoints.Count > 1 Then
                                OpenPathDrawOverlay(MyPoints)
                            End If

                        End If
                    Next


                    ' Storing the slice count after the loop makes later passes skip the rebuild
                    ' until RevolveSlices changes again.
                    OldRevolveSlices = RevolveSlices

                    Call SetFocusToMe()

                End If

            ElseIf CommandRevolveSurface And Points.Count <> 0 And RevolveLine IsNot Nothing Then
                ' Surface Revolve End param

                Dim myRevolved(0) As Entity

                If objectSnapEnabled = True Then
                    If IsCloserToModelVertex(snapPoints, snap) Then
                        ShowTextBoxes(mouseLocation, snap)
                    Else
                        ShowTextBoxes(mouseLocation, current)
                    End If
                Else
                    ShowTextBoxes(mouseLocation, current)
                End If

                ' The first picked point follows the cursor on every pass.
                Points(0) = current


                ' The surface preview is rebuilt only when the start angle has changed. Unlike the
                ' solid branch, each profile is revolved whether or not it is closed, and
                ' Invalidate requests a repaint.
                If OldRevolveStartAngle <> RevolveStartAngle Then

                    EraseItemsToDelete()
                    ItemsToDelete = New Integer(0) {}
                    For i = 1 To UBound(MyShapePoints)
                        EntN = MyEntN(i)
                        MyPoints = MyShapePoints(i)
                        Dim myCurve As Entities.CompositeCurve

                        myCurve = GetCompositeCurve(MyPoints, mPlane)

                        If myCurve IsNot Nothing And RevolveIncrement <> 0 Then

                            Dim incr As Double
                            incr = RevolveStartAngle + RevolveIncrement
                            If incr > 360 Then incr = 360
                            incr = incr - RevolveStartAngle

                            Dim MySurface() As Surface
                            ' RevolveAsSurface returns an array; null elements are skipped, and
                            ' each of the others becomes a tracked preview entity.
                            MySurface = myCurve.RevolveAsSurface(oMath.DegreesToRadians(RevolveStartAngle), oMath.DegreesToRadians(incr), RevolveLine)

                            If MySurface IsNot Nothing Then
                                For Each oItem As Entity In MySurface

                                    If oItem IsNot Nothing Then
                                        ' Here the array grows before Add, and the index is
                                        ' written once Add has appended the entity.
                                        ReDim Preserve ItemsToDelete(UBound(ItemsToDelete) + 1)
                                        oItem.LineWeight = m_CurrentLineWeight
                                        oItem.LineWeightMethod = colorMethodType.byLayer
                                        Me.Entities.Add(oItem, m_CurrentLayer, m_CurrentSolidColor)
                                        ItemsToDelete(UBound(ItemsToDelete)) = Me.Entities.Count - 1

                                    End If

                                Next

                            End If

                        End If
                    Next


                    OldRevolveStartAngle = RevolveStartAngle
                    Me.Invalidate()
                    Call SetFocusToMe()

                End If

            ElseIf CommandOffset Then


                ' With objects already selected, offset clears the action mode and shows the mark
                ' and text boxes. With none, it switches to pick selection and hides TextBox1 and
                ' Button1.
                lSelectedCount = SelectedNumber()

                If lSelectedCount > 0 Then

                    ActionMode = actionType.None

                    DrawPositionMark(current)

                    If objectSnapEnabled = True Then
                        If IsCloserToModelVertex(snapPoints, snap) Then
                            ShowTextBoxes(mouseLocation, snap)
                        Else
                            ShowTextBoxes(mouseLocation, current)
                        End If
                    Else
                        ShowTextBoxes(mouseLocation, current)
                    End If

                Else
                    CommandSelectByPick = True
                    TextBox1.Visible = False
                    Button1.Visible = False
                End If

            ElseIf CommandText = True Then

                If objectSnapEnabled = True Then
                    If IsCloserToModelVertex(snapPoints, snap) Then
                        ShowTextBoxes(mouseLocation, snap)
                    Else
                        ShowTextBoxes(mouseLocation, current)
                    End If
                Else
                    ShowTextBoxes(mouseLocation, current)
                End If

            Else

                ' For measurement and info commands, Label1 follows the cursor, shifted by twice
                ' xTop horizontally and by yTop vertically.
                If (CommandLength Or CommandArea Or CommandVolume Or CommandMass Or CommandDiameter Or CommandAngle Or CommandCoordinates Or DrawingDistance Or CommandInfo) Then

                    Label1.Left = CType(mouseLocation.X + (2 * xTop), Integer)
                    Label1.Top = CType(mouseLocation.Y + yTop, Integer)

                End If

                ' Text boxes are not shown while any dimension is being drawn.
                If drawingDiametricDim = False AndAlso drawingAlignedDim = False AndAlso drawingLinearDim = False AndAlso drawingRadialDim = False AndAlso drawingAngularDim = False Then

                    If ActionMode = actionType.None And CommandSelectByPick = False And CommandSelectEdgeOrFace = False Then

                        ' For an elliptical arc, the text boxes stop once three points are picked.
                        If DrawingEllipticalArc = False OrElse Points.Count < 3 Then

                            Dim sMySelectString As String = ""

                            If DrawingCurve = True OrElse DrawingPolyLine = True OrElse DrawingPoints = True OrElse drawingImportPoint = True OrElse drawingExportPoint = True OrElse CommandSelectUCSOrigin Then

                                sMySelectString = rmb

                            Else
                                sMySelectString = ""

                            End If


                            If objectSnapEnabled = True Then
                                If IsCloserToModelVertex(snapPoints, snap) Then
                                    ShowTextBoxes(mouseLocation, snap)
                                Else
                                    ShowTextBoxes(mouseLocation, current)
                                End If
                            Else
                                ShowTextBoxes(mouseLocation, current)
                            End If

                        End If

                    End If

                End If

            End If


            ' The object manipulator is drawn last among this method's own items, before the base
            ' overlay.
            DrawOverlayObjectManipulator()

' Both labels fall through to the base overlay call and the OverlayOn reset, so every early jump
' still completes the pass.
end_of_overlay_section:

bPauseOverlay:


            ' The base DrawOverlay draws Eyeshot's own overlay items after the custom drawing
            ' above.
            MyBase.DrawOverlay(myParams)

            OverlayOn = False


            ' Exit Sub keeps normal flow from entering the error handler below.
            Exit Sub
L2:

            ' Resume Next continues at the statement after the one that failed, so the pass still
            ' reaches the OverlayOn reset.
            ShowErrorMessage(Err.Description, "Sub DrawOverlay", "DraftingViewportLayout.vb")
            Resume Next

        End Sub

        ''' <summary>
        ''' Transforms the working plane and the two UCS points, which are stored as separate X/Y/Z
        ''' doubles, then refreshes the plane display, UCS axes and grid plane. A null
        ''' transformation returns without changes.
        ''' </summary>
        Private Sub TranformCurrentPlane(MyTransformation As Transformation)
            On Error GoTo L2
            If MyTransformation Is Nothing Then Exit Sub

            mPlane.TransformBy(MyTransformation)

            ' Each UCS point is rebuilt as a Point3D, transformed and written back component by
            ' component.
            Dim MyPoint As New Point3D(UCS_X1, UCS_Y1, UCS_Z1)
            MyPoint.TransformBy(MyTransformation)
            UCS_X1 = MyPoint.X
            UCS_Y1 = MyPoint.Y
            UCS_Z1 = MyPoint.Z
            MyPoint = New Point3D(UCS_X2, UCS_Y2, UCS_Z2)
            MyPoint.TransformBy(MyTransformation)
            UCS_X2 = MyPoint.X
            UCS_Y2 = MyPoint.Y
            UCS_Z2 = MyPoint.Z

            ' aggiornamento del grid plane
            mPlane.Origin = New Point3D(UCS_X1, UCS_Y1, UCS_Z1)

            ' AddQuadPlane() routine will update The Grid
            ' x qualche motivo non aggiorna immediatamente
            AddQuadPlane()

            ' to update the UCS Axis
            DrawUCSAxes()

            ' workaround
            SetGridPlane(mPlane)
            Dim bRedrawGrid As Boolean = False
            If bRedrawGrid = True Then DrawGrid()

            Exit Sub
L2:

            ShowErrorMessage(Err.Description, "Sub TranformCurrentPlane", "DraftingViewportLayout.vb")
            Resume Next
        End Sub

        ''' <summary>
        ''' Reports a drag when the cursor moves between two samples while the left button is down.
        ''' The wait between samples is 150 ms in pick or edge/face selection and 50 ms otherwise,
        ''' and it blocks the calling thread for that time. For example, (100,200) then (101,200)
        ''' with the left button down returns True.
        ''' </summary>
        Private Function IsDragging() As Boolean

            Dim MyPt1 As New point
            Dim MyPt2 As New point


            GetCursorPos(MyPt1)

            If CommandSelectByPick Or CommandSelectEdgeOrFace Then
                LibApi.Sleep(150)
            Else
                LibApi.Sleep(50)
            End If

            GetCursorPos(MyPt2)

            ' oMouse1.Parent is set to this window's handle before its button state is read; the
            ' button helpers below do the same.
            oMouse1.Parent = Me.Handle.ToInt32

            If Not (MyPt2.x = MyPt1.x And MyPt2.y = MyPt1.y) And oMouse1.ButtonDownLeft = True Then

                ' Starting a drag clears the trim highlight and records where it began, both in
                ' model space (current) and on screen (mouseLocation).
                TrimLineSeg = Nothing
                TrimLineColor = Nothing
                dragStartPoint = current
                DragStartScreenPoint = mouseLocation
                Return True
            Else
                Return False
            End If
        End Function

        ''' <summary>
        ''' Returns oMouse1's left-button state for this window.
        ''' </summary>
        Private Function IsButtonDownLeft() As Boolean

            oMouse1.Parent = Me.Handle.ToInt32
            If oMouse1.ButtonDownLeft = True Then
                Return True
            Else
                Return False
            End If
        End Function

        ''' <summary>
        ''' Returns oMouse1's middle-button state; DrawOverlay uses it to skip cursor drawing.
        ''' </summary>
        Private Function IsButtonDownMiddle() As Boolean

            oMouse1.Parent = Me.Handle.ToInt32
            If oMouse1.ButtonDownMiddle = True Then
                Return True
            Else
                Return False
            End If
        End Function
        '----------------------------------------------------------------------------------

        Private Function IsButtonDownRight() As Boolean

            oMouse1.Parent = Me.Handle.ToInt32
            If oMouse1.ButtonDownRight = True Then
                Return True
            Else
                Return False
            End If
        End Function

        ''' <summary>
        ''' Each invalidation clears both entity-under-cursor indices to -1.
        ''' </summary>
        Private Sub DraftingViewportLayout_Invalidated(sender As Object, e As InvalidateEventArgs) Handles Me.Invalidated
            Entity3DIndexUnderCursor = -1
            BakEntity3DIndexUnderCursor = -1
        End Sub

        Public Function ToggleArray() As Boolean
            On Error GoTo L1
            Dim bFlag As Boolean

            Return False

L1:

            ShowErrorMessage(Err.Description, "Function ToggleArray", "DraftingViewportLayout.vb")
            Resume Next
            Return bFlag

        End Function

        ''' <summary>
        ''' Flips both-sides extrusion only during the extrude surface or solid commands. It then
        ''' clears the stored previous extrude values and redraws the extrude preview; the return
        ''' value tells the caller whether the toggle applied.
        ''' </summary>
        Public Function ToggleBothSidesExtrude() As Boolean
            On Error GoTo L0

            Dim bFlag As Boolean

            If CommandExtrudeSurface = True Or CommandExtrudeSolid = True Then

                If OptionBothSides = True Then
                    OptionBothSides = False

                Else
                    OptionBothSides = True
                End If

                OldExtrudeZ = 0
                OldExtrudeSurfDist = 0

                ExtrudeDrawOverlay()

                bFlag = True
            Else
                bFlag = False
            End If

            Return bFlag
L0:

            ShowErrorMessage(Err.Description, "Function ToggleBothSidesExtrude", "DraftingViewportLayout.vb")
            Resume Next
            Return bFlag

        End Function


        ''' <summary>
        ''' Flips KeepOriginal only during move, rotate or object manipulator commands; it returns
        ''' True when the flag was changed.
        ''' </summary>
        Public Function ToggleKeepOriginal() As Boolean

            If CommandMove Or CommandRotate Or CommandObjectManipulator Then

                KeepOriginal = Not KeepOriginal

                Return True
            Else
                Return False
            End If

        End Function


    End Class

End Namespace
