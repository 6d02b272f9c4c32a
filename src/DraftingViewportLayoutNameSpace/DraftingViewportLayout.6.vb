' Handles mouse movement in the drafting viewport by running each event through a chain of mode
' checks. Zooming, hovering over the toolbar or view cube, zoom and rotate actions, and pressed
' toolbar or view-cube buttons all hand the event straight to the base handler. Every other event
' first refreshes hover state: drawing-text tooltips, the highlighted selectable, the 3D entity
' under the cursor, face and edge overlays, and trim or split highlights. It then bends
' mouseLocation to a typed angle or length, or to a Ctrl ortho direction. Next it performs
' move-by-mouse dragging, edge picking, object-snap gathering, measurement labels and the offset
' preview, and finally repaints. Shared fields such as points, mPlane, mouseLocation,
' Entity3DIndexUnderCursor, nearestEdge, FaceV and snapPoints carry state between this handler and
' the rest of the class, and each Exit Sub is preceded by a call to the base OnMouseMove.
Imports System.Collections.Generic
Imports devDept
Imports devDept.Eyeshot.Translators
Imports devDept.Graphics
Imports devDept.Geometry
Imports devDept.Eyeshot
Imports devDept.Eyeshot.Entities
Imports devDept.Eyeshot.Control
Imports EdgeGrinding.avUtils
Imports EdgeGrinding.avWinForms
Imports EdgeGrinding.avCircle

Namespace DraftingViewportLayoutNameSpace
Partial Friend Class DraftingViewportLayout
    Inherits Eyeshot.ViewportLayout

    ''' <summary>
    ''' Order matters here: early exits come before any hover or snap work, so cheap cases such as
    ''' toolbar and view-cube hovering never touch entity picking, and every exit still lets the
    ''' base control see the event.
    ''' </summary>
    Protected Overrides Sub OnMouseMove(ByVal e As MouseEventArgs)
        Dim dAngle As Double, dLength As Double

        Dim bNewMeshSelect As Boolean = True
        Dim sLabel1Text As String
        Dim UCS_point As New Geometry.Point3D
        ' While zoom in/out is active, the base control gets the event and no drafting,
        ' highlighting or snapping work runs.
        If ZoomInOutOn Then
            MyBase.OnMouseMove(e)
            Exit Sub
        End If
        ' currentLocation keeps the raw cursor for hit tests, while mouseLocation below may later
        ' be moved onto a typed angle, length or ortho direction.
        currentLocation = e.Location

        Dim ptWP As Point3D, ptStart As Point3D, pt2 As Point3D

        Dim iDrawingPage As Int64 = 0
        Dim sDrawingTextID As String = ""
        Dim sToolTip As String = ""
        Dim pt3Min As Point3D = Nothing
        Dim pt3Max As Point3D = Nothing
        Dim sLabel2Text As String = ""

        Dim pt2Data As Point3D = Nothing

        ' In 2D drawing mode, the cursor is projected onto mPlane and tested against the drawing
        ' pages and their text items to pick the cursor and tooltip.
        If Me.IsDrawing2DON() Then

            ' The raw cursor position of this event is used for the drawing text hit test.
            MyBase.ScreenToPlane(currentLocation, mPlane, pt2Data)


            ' A page number of zero means the point lies on no page, because the Int64 is tested
            ' directly as a Boolean on the next line.
            iDrawingPage = ModExtraData.GetDrawingPage(pt2Data.X, pt2Data.Y)


            If iDrawingPage Then
                ' An empty ID means no text item lies under the cursor, and the tooltip is then
                ' cleared along with the hand cursor.
                sDrawingTextID = ModExtraData.GetDrawingTextID(iDrawingPage, pt2Data.X, pt2Data.Y, pt3Min, pt3Max)
                If Len(sDrawingTextID) <> 0 Then
                    ' Set the cursor to a hand 
                    sToolTip = ModExtraData.GetDrawingTextTooltip(iDrawingPage, sDrawingTextID)
                    Me.Cursor = Cursors.Hand
                    tip.SetToolTip(Me, sToolTip)
                Else
                    Me.Cursor = Cursors.Default
                    tip.SetToolTip(Me, "")
                End If
            Else
                Me.Cursor = Cursors.Default
            End If

        End If

        ' The drag flag is reset on every move and set again only while the manipulator command is
        ' active and the left button is held; Label2 is shown empty as the place for drag
        ' feedback.
        bObjectManipulatorDrag = False
        If CommandObjectManipulator Then
            If e.Button = MouseButtons.Left Then
                bObjectManipulatorDrag = True
                Label2.Text = ""
                Label2.Visible = True
            Else
                If Label2.Visible Then Label2.Visible = False
            End If
        End If

        ' Left-button dragging in the delete-triangles command with no Eyeshot action only marks
        ' bDrag and lets the base control process the move, skipping all hover and snap logic.
        If CommandDeleteTriangles And e.Button = MouseButtons.Left And ActionMode = Eyeshot.actionType.None Then
            bDrag = True
            MyBase.OnMouseMove(e)
            Exit Sub
        End If
        ' Tangent detection runs only while a line or polyline has exactly one placed point; in
        ' every other state the near counter and the suppress flag are reset, so the next first
        ' segment starts fresh.
        If DrawingLine Or Drawing3DLine Or DrawingPolyLine Then
            If points.Count = 1 Then
                If Not bDontDoTangent Then DoTangent()
            Else
                iNearCnt = 0
                bDontDoTangent = False
            End If

        Else
            iNearCnt = 0
            bDontDoTangent = False
        End If

        ' SetMouseCursor is called only on the move that leaves the toolbar, because
        ' OnToolbarButton is still True from the previous event at that point.
        If ToolBar.Contains(e.Location) Then
            Me.Cursor = Cursors.Default
            OnToolbarButton = True
            MyBase.OnMouseMove(e)
            Exit Sub
        Else
            If OnToolbarButton Then
                SetMouseCursor()
            End If
            OnToolbarButton = False
        End If


        ' The view cube uses the same enter and leave pattern as the toolbar, restoring the
        ' command cursor only on the transition out.
        If Viewports(0).ViewCubeIcon.Contains(e.Location) Then
            OnViewCubeIcon = True
            Me.Cursor = Cursors.Default
            MyBase.OnMouseMove(e)
            Exit Sub
        Else
            If OnViewCubeIcon Then
                SetMouseCursor()
            End If
            OnViewCubeIcon = False
        End If


        ' During zoom-window, zoom and rotate actions the base control owns the mouse, so no
        ' highlighting or snapping is done.
        If ActionMode = Eyeshot.actionType.ZoomWindow Or ActionMode = Eyeshot.actionType.Zoom Or
                ActionMode = Eyeshot.actionType.Rotate Then
            MyBase.OnMouseMove(e)
            Exit Sub
        End If

        ' Pressed toolbar or view-cube buttons also hand the event to the base control before any
        ' drafting state changes.
        If ToolbarButtonPressed Or ViewCubeIconPressed Then
            MyBase.OnMouseMove(e)
            Exit Sub
        End If


        ResumeTextBoxes()
        mouseLocation = e.Location


        ' These three action modes have already returned above, so this block runs for every event
        ' that reaches it.
        If Not (ActionMode = Eyeshot.actionType.ZoomWindow Or ActionMode = Eyeshot.actionType.Zoom Or
            ActionMode = Eyeshot.actionType.Rotate) Then

            ' Don't do during rotations
            GetHighlightSelectable(mouseLocation)

            ' The entity under the cursor is looked up only when no selectable is highlighted. An
            ' index at or beyond Entities.Count becomes -1, and GetAllEdges runs only when the
            ' entity changes to a valid one: moving from entity 3 to 5 rebuilds the edges, while
            ' staying on 5 does not.
            If CommandSelectFace Or CommandSelectEdge Or CommandSelectEdgeOrFace Then
                ' only mesh with HighlightSeletable
                ' This will get the entity index under 3D mouse cursor
                If HighlightSelectable = 0 Then

                    BakEntity3DIndexUnderCursor = Entity3DIndexUnderCursor
                    Entity3DIndexUnderCursor = Get3DEntityUnderMouseCursor(currentLocation)
                    If Entity3DIndexUnderCursor >= Entities.Count Then Entity3DIndexUnderCursor = -1
                    If BakEntity3DIndexUnderCursor <> Entity3DIndexUnderCursor And Entity3DIndexUnderCursor <> -1 Then
                        GetAllEdges()
                    End If
                Else
                    ' HighlightSelectable is one-based, hence the -1. In edge-or-face mode a
                    ' highlighted 3D entity is dropped once the cursor is over no 3D entity.
                    Entity3DIndexUnderCursor = -1
                    If CommandSelectEdgeOrFace Then
                        If Get3DEntityUnderMouseCursor(currentLocation) = -1 And HighlightSelectable > 0 Then
                            If Is3Dentity(HighlightSelectable - 1) Then
                                DeHighlightSelectable()
                            End If
                        End If
                    End If
                End If
            Else
                Entity3DIndexUnderCursor = -1
            End If

            ' Without an entity under the cursor, the stored edge and face lines are cleared, so
            ' no stale overlay remains.
            If Entity3DIndexUnderCursor = -1 Then
                nearestEdge = Nothing
                NearsetFaceLines.Clear()
            End If
        End If

        ' While the left button is held in the trim command, the trim visual effect follows the
        ' raw cursor.
        If bNewMeshSelect And CommandTrim Then
            If e.Button = MouseButtons.Left Then
                AddTrimVisualEffect(currentLocation)
            End If
        End If

        ' With the left button down and a trim already highlighted, only the trim highlight is
        ' refreshed before returning. Without the button, pick-mode trimming refreshes the
        ' highlight as long as no toolbar button is pressed.
        If CommandTrim Then
            If e.Button = MouseButtons.Left And True Then
                ' If nearestTrimis not nothing and selectEntity=true in vpMouseDown() then trim nearesttrim and exit
                If TrimHighlighted() Then
                    mouseLocation = e.Location
                    GetHighlightTrimed(mouseLocation)
                    MyBase.OnMouseMove(e)
                    Exit Sub
                End If
            Else
                If CommandSelectByPick And ToolbarButtonPressed = 0 Then
                    mouseLocation = e.Location
                    GetHighlightTrimed(mouseLocation)
                End If
            End If
        Else
            ' The split command mirrors the pick-mode trim highlighting, but only when trim is not
            ' active.
            If CommandSplit Then
                If CommandSelectByPick And ToolbarButtonPressed = 0 Then
                    mouseLocation = e.Location
                    GetHighlightSplited(mouseLocation)
                End If
            End If

        End If

        ' When FindClosestFace returns False, the current FaceV is drawn. When it returns True
        ' with several polygons, FaceV is backed up, cleared, searched again and drawn, and the
        ' backup is then restored, so the stored FaceV is unchanged by the redraw. A single
        ' polygon instead builds NearsetFaceLines and clears nearestEdge.
        If (CommandSelectFace Or CommandSelectEdgeOrFace) And Entity3DIndexUnderCursor <> -1 Then
            ' entity index could change
            If Entity3DIndexUnderCursor < Entities.Count Then
                If FindClosestFace(mouseLocation, True, True) = False Then
                    DrawFaceVOverlay(mouseLocation, FaceV, SelectionColor)
                Else
                    If FaceV IsNot Nothing Then
                        If FaceV.Count > 1 Then
                            Dim fv2 As New List(Of Point3D())(FaceV)
                            FaceV.Clear()
                            FindClosestFace(mouseLocation, True, True)
                            DrawFaceVOverlay(mouseLocation, FaceV, SelectionColor)

                            FaceV = fv2
                        Else
                            Dim fv As List(Of Point3D()) = FaceV
                            nearestEdge = Nothing
                            CreateFaceLines(FaceV, NearsetFaceLines, mouseLocation)
                            FaceV = fv  ' dont make nearsetfacelines hightlighed        
                        End If

                        ' In edge-or-face mode a face hit takes priority, so any nearest edge is
                        ' dropped.
                        If CommandSelectEdgeOrFace And True Then
                            nearestEdge = Nothing
                        End If
                    End If
                End If

            End If
        End If


        ' Double.MaxValue marks "no typed value"; the branches below test against it to choose
        ' angle, length, Ctrl ortho or the free cursor.
        Dim dAngleText As Double = Double.MaxValue
        Dim dLengthText As Double = Double.MaxValue

        If points.Count > 0 Then
            ' Typed values are read from TextBoxValues(1) only when input boxes exist and box 1 is
            ' not the current one, and the label in sMessages(1) decides whether the value is an
            ' angle or a length.
            If TextBoxMaxIndex <> 0 And
                    TextBoxCurrentIndex <> 1 Then
                If sMessages(1) = g_oTranslator.GetText("ANGLE") & " = " And Not CommandPolarArray Then
                    dAngleText = ValReplaceComma(TextBoxValues(1))
                    ' With a UCS whose U_Sign is -1, the typed angle is turned by 180 and wrapped:
                    ' a typed 270 becomes 450 and then 90.
                    If UCS_ON And U_Sign = -1 Then
                        dAngleText = dAngleText + 180
                        If dAngleText >= 360 Then
                            dAngleText -= 360
                        End If

                    End If
                End If

                If sMessages(1) = g_oTranslator.GetText("LENGTH") & " = " Then
                    dLengthText = ValReplaceComma(TextBoxValues(1))
                    If UCS_ON Then
                        ' A typed length is divided by U_Sign, so with U_Sign = -1 a typed 25
                        ' becomes -25.
                        dLengthText = dLengthText / U_Sign
                    End If
                End If
            End If

            ' The angle constraint keeps the cursor's distance from the last point and forces the
            ' typed direction. For example, last point (0,0) and cursor (3,4) give dLength 5, and
            ' PolarPoint then places a point 5 units from (0,0) along the typed angle.
            If dAngleText <> Double.MaxValue Then

                MyBase.ScreenToPlane(mouseLocation, mPlane, UCS_point)

                If mPlane Is Plane.XY Then
                    oMath.Distance(points(points.Count - 1).X, points(points.Count - 1).Y, UCS_point.X, UCS_point.Y, dLength)
                    oMath.PolarPoint(points(points.Count - 1).X, points(points.Count - 1).Y, dLength, dAngleText, UCS_point.X, UCS_point.Y)
                Else
                    If mPlane Is Plane.YZ Then
                        oMath.Distance(points(points.Count - 1).Y, points(points.Count - 1).Z, UCS_point.Y, UCS_point.Z, dLength)
                        oMath.PolarPoint(points(points.Count - 1).Y, points(points.Count - 1).Z, dLength, dAngleText, UCS_point.Y, UCS_point.Z)
                    Else
                        If mPlane Is Plane.ZX Then
                            oMath.Distance(points(points.Count - 1).X, points(points.Count - 1).Z, UCS_point.X, UCS_point.Z, dLength)
                            oMath.PolarPoint(points(points.Count - 1).X, points(points.Count - 1).Z, dLength, dAngleText, UCS_point.X, UCS_point.Z)
                        Else
                            ' For a plane other than XY, YZ or ZX, both points are converted to
                            ' working-plane coordinates, the 2D polar point is built there with Z
                            ' set to 0, and the result is mapped back to the real plane.
                            ptWP = UCS_point
                            ptStart = points(points.Count - 1)
                            ptWP = GetWorkingPlanePoint(ptWP)
                            ptStart = GetWorkingPlanePoint(ptStart)
                            oMath.Distance(ptWP.X, ptWP.Y, ptStart.X, ptStart.Y, dLength)
                            oMath.PolarPoint(ptStart.X, ptStart.Y, dLength, dAngleText, UCS_point.X, UCS_point.Y)
                            UCS_point.Z = 0
                            UCS_point = GetRealPlanePoint(UCS_point)
                        End If
                    End If
                End If


                ' WorldToScreen gives Y measured from the bottom, so Height - Y converts it back
                ' to window coordinates, the same flip used for the edge-picking screen point
                ' further down.
                pt2 = WorldToScreen(UCS_point)
                mouseLocation.X = pt2.X
                mouseLocation.Y = Height - pt2.Y   ' 20160721

            Else
                ' The length constraint sets only the first axis of the plane to the last point
                ' plus the length: a last X of 10 and a typed 25 give X 35, while the other
                ' coordinate keeps the cursor value.
                If dLengthText <> Double.MaxValue Then
                    MyBase.ScreenToPlane(mouseLocation, mPlane, UCS_point)
                    If mPlane Is Plane.XY Then
                        UCS_point.X = points(points.Count - 1).X + dLengthText
                    Else
                        If mPlane Is Plane.YZ Then
                            UCS_point.Y = points(points.Count - 1).Y + dLengthText
                        Else
                            If mPlane Is Plane.ZX Then
                                UCS_point.Z = points(points.Count - 1).Z + dLengthText
                            Else
                                ptWP = GetWorkingPlanePoint(UCS_point)
                                ptStart = GetWorkingPlanePoint(points(points.Count - 1))

                                ptWP.X = ptStart.X + dLengthText
                                ptWP.Z = 0
                                UCS_point = GetRealPlanePoint(ptWP)
                            End If
                        End If
                    End If

                    pt2 = WorldToScreen(UCS_point)
                    mouseLocation.X = pt2.X
                    mouseLocation.Y = Height - pt2.Y

                Else
                    ' Holding exactly Ctrl (not during extrusion) snaps to ortho. A direction of 1
                    ' copies the last point's first coordinate, giving a line along the second
                    ' axis, although ZX copies X. Any other direction copies the second coordinate
                    ' (Z for ZX).
                    If Control.ModifierKeys = Keys.Control And points.Count > 0 And
                        Not CommandExtrudeSolid And Not CommandExtrudeSurface Then

                        MyBase.ScreenToPlane(mouseLocation, mPlane, UCS_point)
                        If GetOrthoDirectionWorld(points(points.Count - 1), UCS_point) = 1 Then
                            If mPlane Is Plane.XY Then
                                UCS_point.X = points(points.Count - 1).X
                            Else
                                If mPlane Is Plane.YZ Then
                                    UCS_point.Y = points(points.Count - 1).Y
                                Else
                                    If mPlane Is Plane.ZX Then

                                        UCS_point.X = points(points.Count - 1).X
                                    Else


                                        ptWP = GetWorkingPlanePoint(points(points.Count - 1))
                                        pt2 = GetWorkingPlanePoint(UCS_point)
                                        pt2.X = ptWP.X
                                        UCS_point = GetRealPlanePoint(pt2)
                                    End If
                                End If
                            End If
                        Else
                            If mPlane Is Plane.XY Then
                                UCS_point.Y = points(points.Count - 1).Y
                            Else
                                If mPlane Is Plane.YZ Then
                                    UCS_point.Z = points(points.Count - 1).Z
                                Else
                                    If mPlane Is Plane.ZX Then
                                        UCS_point.Z = points(points.Count - 1).Z
                                    Else


                                        ptWP = GetWorkingPlanePoint(points(points.Count - 1))
                                        pt2 = GetWorkingPlanePoint(UCS_point)
                                        pt2.Y = ptWP.Y
                                        UCS_point = GetRealPlanePoint(pt2)
                                    End If
                                End If
                            End If
                        End If
                        ' The inclination of the ortho-locked segment is measured, and the point
                        ' is then rebuilt through the same distance and PolarPoint path used for
                        ' typed angles.
                        If mPlane Is Plane.XY Then
                            oMath.LineInclination(UCS_point.X, UCS_point.Y, points(points.Count - 1).X, points(points.Count - 1).Y, dAngleText)
                        Else
                            If mPlane Is Plane.YZ Then
                                oMath.LineInclination(UCS_point.Y, UCS_point.Z, points(points.Count - 1).Y, points(points.Count - 1).Z, dAngleText)
                            Else
                                If mPlane Is Plane.ZX Then
                                    oMath.LineInclination(UCS_point.X, UCS_point.Z, points(points.Count - 1).X, points(points.Count - 1).Z, dAngleText)
                                Else
                                    ptWP = UCS_point
                                    ptStart = points(points.Count - 1)
                                    ptWP = GetWorkingPlanePoint(ptWP)
                                    ptStart = GetWorkingPlanePoint(ptStart)
                                    oMath.LineInclination(ptWP.X, ptWP.Y, ptStart.X, ptStart.Y, dAngleText)
                                End If
                            End If
                        End If
                        If mPlane Is Plane.XY Then
                            oMath.Distance(points(points.Count - 1).X, points(points.Count - 1).Y, UCS_point.X, UCS_point.Y, dLength)
                            oMath.PolarPoint(points(points.Count - 1).X, points(points.Count - 1).Y, dLength, dAngleText, UCS_point.X, UCS_point.Y)
                        Else
                            If mPlane Is Plane.YZ Then
                                oMath.Distance(points(points.Count - 1).Y, points(points.Count - 1).Z, UCS_point.Y, UCS_point.Z, dLength)
                                oMath.PolarPoint(points(points.Count - 1).Y, points(points.Count - 1).Z, dLength, dAngleText, UCS_point.Y, UCS_point.Z)
                            Else
                                If mPlane Is Plane.ZX Then
                                    oMath.Distance(points(points.Count - 1).X, points(points.Count - 1).Z, UCS_point.X, UCS_point.Z, dLength)
                                    oMath.PolarPoint(points(points.Count - 1).X, points(points.Count - 1).Z, dLength, dAngleText, UCS_point.X, UCS_point.Z)
                                Else
                                    ptWP = UCS_point
                                    ptStart = points(points.Count - 1)
                                    ptWP = GetWorkingPlanePoint(ptWP)
                                    ptStart = GetWorkingPlanePoint(ptStart)
                                    oMath.Distance(ptWP.X, ptWP.Y, ptStart.X, ptStart.Y, dLength)
                                    oMath.PolarPoint(ptStart.X, ptStart.Y, dLength, dAngleText, UCS_point.X, UCS_point.Y)
                                    UCS_point.Z = 0
                                    UCS_point = GetRealPlanePoint(UCS_point)
                                End If
                            End If
                        End If

                        pt2 = WorldToScreen(UCS_point)
                        mouseLocation.X = pt2.X
                        mouseLocation.Y = Height - pt2.Y
                    End If
                End If
            End If
        End If

        ' Nothing or world
        Dim ptUCS As New Geometry.Point3D
        ' ptUCS carries only the last point's X and Y, with Z left at its default. It is Nothing
        ' when there are no points or the last point is Nothing, and it is passed to
        ' GetSnapPoints.
        If points.Count > 0 Then
            If points(points.Count - 1) IsNot Nothing Then
                ptUCS.X = points(points.Count - 1).X
                ptUCS.Y = points(points.Count - 1).Y
            Else
                ptUCS = Nothing
            End If
        Else
            ptUCS = Nothing
        End If

        ' Each move translates the entity by the delta from moveFrom to the new plane point and
        ' then advances moveFrom, so only the incremental step is applied: moveFrom (0,0,0) and
        ' point (2,1,0) translate by (2,1,0), and the next delta starts from (2,1,0). This branch
        ' skips snapping, labels and the repaint below.
        If CommandMoveByMouse Then
            If entityIndex <> -1 And entityIndex < Entities.Count AndAlso e.Button = MouseButtons.Left Then
                If moveFrom IsNot Nothing Then
                    Dim oEnt As Entity = Entities(entityIndex)
                    Dim point As Point3D = Nothing
                    MyBase.ScreenToPlane(mouseLocation, mPlane, point)
                    Dim moveTo As Vector3D = Vector3D.Subtract(point, moveFrom)

                    oEnt.Translate(moveTo)
                    Entities.Regen()
                    Me.Invalidate()

                    moveFrom = point
                End If
            End If
        Else
            ' Edge picking works in screen pixels with Y flipped. Precomputed SolidEdgesLines are
            ' searched directly; otherwise the edges come from solid portions or a mesh, and
            ' surfaces are converted to a mesh with tolerance 0.01 on every event.
            If (CommandSelectEdge Or CommandSelectEdgeOrFace) And Entity3DIndexUnderCursor <> -1 And Entity3DIndexUnderCursor < Entities.Count Then
                Dim seglineOld As Segment2D
                seglineOld = nearestEdge
                Dim ptScreen As Point2D = New Point2D(e.X, Height - e.Y)
                Dim distMin As Double = Double.MaxValue
                Dim ss As Solid
                Dim m As Mesh

                Dim ent As Entity = Entities(Entity3DIndexUnderCursor)
                If SolidEdgesLines.Count <> 0 Then
                    FindClosestEdgeInList(ptScreen, ent, distMin, nearestEdge, dAngle)
                Else
                    If TypeOf ent Is Solid Then
                        ss = CType(ent, Solid)

                        For Each p As Solid.Portion In ss.Portions
                            FindClosestEdge(ptScreen, ent, p.Edges, p.Vertices, distMin, nearestEdge, dAngle)
                        Next
                    ElseIf TypeOf ent Is Mesh Then
                        m = CType(ent, Mesh)
                        FindClosestEdge(ptScreen, ent, m.Edges, m.Vertices, distMin, nearestEdge, dAngle)
                    ElseIf TypeOf ent Is Surface Then
                        Dim s1 As Surface = CType(ent, Surface)
                        m = s1.ConvertToMesh(0.01, 2, Mesh.natureType.Smooth, False)
                        FindClosestEdge(ptScreen, ent, m.Edges, m.Vertices, distMin, nearestEdge, dAngle)
                    ElseIf TypeOf ent Is PlanarSurface Then
                        Dim p As PlanarSurface
                        p = CType(ent, PlanarSurface)
                        m = p.ConvertToMesh(0.01, 2, Mesh.natureType.Smooth, False)
                        FindClosestEdge(ptScreen, ent, m.Edges, m.Vertices, distMin, nearestEdge, dAngle)
                    End If
                End If

                ' The pick radius is 10 pixels. A larger distance drops the edge, and a smaller
                ' one repaints only if the edge changed; at exactly 10 neither branch runs and
                ' nearestEdge is kept.
                If distMin > 10 And nearestEdge IsNot Nothing Then
                    nearestEdge = Nothing
                    Me.Invalidate()
                Else
                    If distMin < 10 And Different(seglineOld, nearestEdge) Then Me.Invalidate()
                End If

                ' In edge-or-face mode a found edge wins over face lines, which are cleared.
                If CommandSelectEdgeOrFace Then
                    If nearestEdge IsNot Nothing Then
                        NearsetFaceLines.Clear()
                        Me.Invalidate()
                    End If
                End If

                ' Unless the angle command is active, edge picking finishes the event here; the
                ' angle command goes on to update its label.
                If CommandAngle Then
                Else
                    MyBase.OnMouseMove(e)
                    Exit Sub
                End If
            End If  ' not = -1

            ' Snapping is disabled only when Shift is the sole modifier; Shift combined with Ctrl
            ' leaves it enabled.
            If Control.ModifierKeys = Keys.Shift Then
                objectSnapEnabled = False
            Else
                objectSnapEnabled = True
            End If
            If objectSnapEnabled Then
                ' Selection modes use no snap points, so the array is cleared.
                If CommandSelectByPick Or CommandSelectFace Or CommandSelectEdge Or ActionMode = Eyeshot.actionType.SelectVisibleByPick Then
                    snapPoints = Nothing
                Else

                    SingleSnapPoint = Nothing
                    ' DRAFTING OBJECT SNAP is active?
                    If (IsDrawing2DEntity() Or IsTransforming2dEntity()) And activeObjectSnap <> 0 Then

                        ' An empty array lets the Get* routines below append to it.
                        ReDim snapPoints(-1)

                        ' The All snap type gathers points from four sources, while a single type
                        ' uses only GetSnapPoints.
                        If activeObjectSnap = objectSnapType.All Then
                            GetSnapPoints(activeObjectSnap, mouseLocation, ptUCS, snapPoints, True)
                            GetSnapPointsCenters(mouseLocation, snapPoints, True)
                            GetSnapPointsNotActiveYetPoints(mouseLocation, snapPoints)
                            GetSnapPointsOnPlaneFace(mouseLocation, snapPoints, True)
                        Else
                            GetSnapPoints(activeObjectSnap, mouseLocation, ptUCS, snapPoints, True)
                        End If

                        ' With a UCS active, its origin is appended as a point snap: ReDim
                        ' Preserve to index n gives length n+1, so the new slot is index n, the
                        ' old count.
                        If UCS_ON Then
                            Dim iSnapCount As Integer = snapPoints.Length
                            If iSnapCount = 0 Then
                                ReDim snapPoints(0)
                            Else
                                ReDim Preserve snapPoints(iSnapCount)
                            End If

                            snapPoints(iSnapCount) = New SnapPoint(New Point3D(UCS_X1, UCS_Y1, UCS_Z1), objectSnapType.Point)
                        End If

                    Else
                        snapPoints = Nothing

                    End If
                End If
            End If


            ' tagg519
            lSelectedCount = SelectedNumber()
            ' offsetDist starts at 0.0 on every event, so GetOffsetDistance is called each time
            ' the offset preview runs.
            Dim offsetDist As Double = 0.0
            ' end tagg519

            If lSelectedCount = 0 Then
                ' With nothing selected, the label shows the prompt of the first active measuring
                ' command in this order, and the info command shows GetInfo.
                If CommandLength Then
                    Label1.Text = g_oTranslator.GetText("LENGTH") & " = "
                Else
                    If CommandArea Then
                        Label1.Text = g_oTranslator.GetText("AREA") & " = "
                    Else
                        If CommandVolume Then
                            Label1.Text = g_oTranslator.GetText("VOLUME") & " = "
                        Else
                            If CommandMass Then
                                Label1.Text = g_oTranslator.GetText("MASS") & " = "
                            Else
                                If CommandDiameter Then
                                    Label1.Text = g_oTranslator.GetText("DIAMETER") & " = "
                                Else    ' tagg75
                                    If CommandInfo Then
                                        Label1.Text = GetInfo()
                                    End If ' tagg120
                                End If
                            End If
                        End If
                    End If
                End If
            End If
            ' The angle is measured when at least two entities are selected or at least two edge
            ' lines exist; otherwise AngleArc is cleared and only the prompt is shown.
            If CommandAngle Then
                If lSelectedCount >= 2 Then
                    sLabel1Text = g_oTranslator.GetText("ANGLE") & " = " & modCalc.FormatNumberToString(GetAngle())
                Else
                    If EdgeLineCnt >= 2 Then
                        sLabel1Text = g_oTranslator.GetText("ANGLE") & " = " & modCalc.FormatNumberToString(GetAngle())
                        If Label1.Text <> sLabel1Text Then
                            Label1.Text = sLabel1Text
                        End If
                    Else
                        AngleArc = Nothing
                        sLabel1Text = g_oTranslator.GetText("ANGLE") & " = "
                    End If
                End If

                If Label1.Text <> sLabel1Text Then Label1.Text = sLabel1Text

                ' Once the angle command reaches here, edge-or-face picking is switched off and
                ' replaced by plain pick selection.
                If CommandSelectEdgeOrFace Then
                    CommandSelectEdgeOrFace = False
                    CommandSelectFace = False
                    CommandSelectEdge = False
                    CommandSelectByPick = True
                End If

            End If

            ' The offset preview projects the cursor into current, derives the distance from it
            ' and builds the offset.
            If CommandOffset And lSelectedCount > 0 Then
                MyBase.ScreenToPlane(mouseLocation, mPlane, current)
                If offsetDist = 0.0 Then offsetDist = GetOffsetDistance(current)

                GetOffset(current, offsetDist)
            End If

            ' Outside the offset command, the repaint below happens only when current is set, no
            ' Eyeshot action runs and the cursor is not over the toolbar.
            If CommandOffset = False Then
                If Not (current IsNot Nothing AndAlso ActionMode = Eyeshot.actionType.None) OrElse ToolBar.Contains(mouseLocation) Then
                    MyBase.OnMouseMove(e)
                    Exit Sub
                End If
            End If

            ' Errors from this point on are ignored, so a failure in drawing the back buffer or
            ' swapping does not stop the event from reaching the base control.
            On Error Resume Next
            PaintBackBuffer()
            SwapBuffers()
        End If  ' moveByMouse command

        ' The base handler runs last on the normal path, after all overlays and the cursor
        ' position have been updated.
        MyBase.OnMouseMove(e)

    End Sub

End Class

End Namespace
