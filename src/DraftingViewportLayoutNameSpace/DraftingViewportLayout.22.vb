' Part of a drafting viewport layout built on the Eyeshot ViewportLayout that gathers hover edges,
' draws temporary extrusion previews, labels the active drawing command and holds a grid-drawing
' routine. GetAllEdges reads the entity under the cursor into SolidEdgesLines and fills the
' parallel screen arrays ux1, uy1, ux2, uy2, uDist and uArc, giving up as soon as the mouse moves
' or a navigation action starts. ExtrudeDrawOverlay rebuilds preview solids or surfaces from
' MyShapePoints and MyParent whenever the extrusion values change. Every preview entity it adds
' has its Entities index appended to itemsToDelete, so EraseItemsToDelete can remove the previous
' preview first. OpenPathDrawOverlay marks the two ends of an open path in the same way.
Imports System.Windows.Forms
Imports devDept.Eyeshot
Imports devDept.Eyeshot.Control
Imports devDept.Eyeshot.Entities
Imports devDept.Graphics
Imports devDept.Geometry
Imports Microsoft.VisualBasic.Compatibility
Imports System
Imports System.Object
Imports System.Data.OleDb
Imports System.Security.Permissions
Imports System.ComponentModel
Imports System.Math

Namespace DraftingViewportLayoutNameSpace

    Partial Friend Class DraftingViewportLayout
        Inherits devDept.Eyeshot.ViewportLayout

#Region "Sub"

        Private Sub GetAllEdges()
            Dim pntLast As point, pntCur As point
            ' Any runtime error shows a message and then resumes at the statement after the
            ' failing one, so the routine keeps going instead of stopping.
            On Error GoTo Err
            Dim ent As Entity
            Dim sol As Solid, msh As Mesh

            Dim Point3D_1 As Point3D, Point3D_2 As Point3D
            Dim Point2D_1 As Point2D, Point2D_2 As Point2D

            Dim i As Integer, j As Boolean
            Dim sngDoubleValue As Double

            ' Tolerance in world units: two consecutive short edges whose lengths differ by more
            ' than this go into different groups.
            sngDoubleValue = 1.0
            ent = Entities(Entity3DIndexUnderCursor)

            ' Clearing first means the list only ever holds edges of the entity now under the
            ' cursor, or nothing after an abort.
            SolidEdgesLines.Clear()

            ' The starting cursor position is the reference for every later check. If the cursor
            ' drifts more than 3 pixels in X or Y during the scan, the work is abandoned and the
            ' list is left empty.
            GetCursorPos(pntLast)

            If TypeOf ent Is Solid Then
                sol = ent
                For Each prt As Solid.Portion In sol.Portions
                    For Each ln As IndexLine In prt.Edges
                        ' The scan also stops on a middle press, a right press without Ctrl, an
                        ' active zoom or an active overlay. This keeps a slow scan of a large
                        ' solid from running during navigation.
                        If IsButtonDownMiddle() Or (IsButtonDownRight() And ModifierKeys <> Keys.Control) Or ZoomInOutOn Or OverlayOn = True Then
                            SolidEdgesLines.Clear()
                            Exit Sub
                        Else
                            GetCursorPos(pntCur)
                            If Abs(pntCur.x - pntLast.x) > 3 Or Abs(pntCur.y - pntLast.y) > 3 Then
                                SolidEdgesLines.Clear()
                                Exit Sub
                            Else
                                ' Each IndexLine edge holds two indices into the portion's vertex
                                ' array, and these are turned into a world-space Line.
                                Point3D_1 = prt.Vertices(ln.V1)
                                Point3D_2 = prt.Vertices(ln.V2)
                                SolidEdgesLines.Add(New Line(Point3D_1, Point3D_2))
                            End If
                        End If
                    Next
                Next
            Else
                ' A mesh is used as it is; surfaces are first turned into a plain mesh by
                ' ConvertToMesh.
                If TypeOf ent Is Mesh Then
                    msh = ent
                Else
                    If TypeOf ent Is Surface Then
                        msh = DirectCast(ent, Surface).ConvertToMesh(0.01, 2, Mesh.natureType.Plain)
                    Else
                        If TypeOf ent Is PlanarSurface Then
                            msh = DirectCast(ent, Surface).ConvertToMesh(0.01, 2, Mesh.natureType.Plain)
                        Else
                            ' Any other entity type leaves SolidEdgesLines empty and leaves the
                            ' screen arrays as they were.
                            Exit Sub
                        End If
                    End If
                End If
                For Each ln As IndexLine In msh.Edges
                    If IsButtonDownMiddle() Or (IsButtonDownRight() And ModifierKeys <> Keys.Control) Or ZoomInOutOn Or OverlayOn = True Then
                        SolidEdgesLines.Clear()
                        Exit Sub
                    Else
                        GetCursorPos(pntCur)
                        If Abs(pntCur.x - pntLast.x) > 3 Or Abs(pntCur.y - pntLast.y) > 3 Then
                            SolidEdgesLines.Clear()
                            Exit Sub
                        Else
                            Point3D_1 = msh.Vertices(ln.V1)
                            Point3D_2 = msh.Vertices(ln.V2)
                            SolidEdgesLines.Add(New Line(Point3D_1, Point3D_2))
                        End If
                    End If
                Next
            End If

            ' The arrays are sized to Count so that 1-based indices 1 to Count line up with list
            ' items 0 to Count-1; slot 0 is not used.
            ReDim ux1(SolidEdgesLines.Count), uy1(SolidEdgesLines.Count), ux2(SolidEdgesLines.Count), uy2(SolidEdgesLines.Count), uArc(SolidEdgesLines.Count), uDist(SolidEdgesLines.Count)

            If SolidEdgesLines.Count <> 0 Then
                ' i is the running group number written to uArc. j records that the previous edge
                ' opened a new group or was the first edge, so the next edge is not compared
                ' against it.
                i = 1 : j = True

                For x As Integer = 1 To SolidEdgesLines.Count
                    If IsButtonDownMiddle() Or (IsButtonDownRight() And ModifierKeys <> Keys.Control) Or ZoomInOutOn Or OverlayOn = True Then
                        SolidEdgesLines.Clear()
                        Exit Sub
                    Else
                        GetCursorPos(pntCur)
                        If Abs(pntCur.x - pntLast.x) > 3 Or Abs(pntCur.y - pntLast.y) > 3 Then
                            SolidEdgesLines.Clear()
                            Exit Sub
                        Else
                            ' Edge x of the arrays comes from list item x-1 because the loop is
                            ' 1-based.
                            Point3D_1 = SolidEdgesLines.Item(x - 1).StartPoint
                            Point3D_2 = SolidEdgesLines.Item(x - 1).EndPoint
                            ' uDist keeps the world length of the edge, while the ux/uy arrays
                            ' keep the screen endpoints from WorldToScreen.
                            uDist(x) = Point3D_1.DistanceTo(Point3D_2)
                            Point2D_1 = WorldToScreen(Point3D_1)
                            Point2D_2 = WorldToScreen(Point3D_2)
                            ux1(x) = Point2D_1.X
                            uy1(x) = Point2D_1.Y
                            ux2(x) = Point2D_2.X
                            uy2(x) = Point2D_2.Y

                            ' Grouping rule: an edge longer than 10 always starts a new group. A
                            ' short edge right after a group start joins that group. Any other
                            ' short edge joins only if its length is within sngDoubleValue of the
                            ' previous edge and it shares an endpoint with the previous edge or
                            ' the first edge. Example: lengths 12, 0.5 and 0.5 in a chain give i=2
                            ' at x=1, then uArc=2 for x=2 (j was True) and 2 for x=3 (same length,
                            ' shared endpoint).
                            If uDist(x) > 10 Then
                                i = i + 1
                                j = True
                            Else
                                If Not j And x > 1 Then
                                    If Abs(uDist(x) - uDist(x - 1)) > sngDoubleValue Then
                                        i = i + 1
                                        j = True
                                    Else
                                        ' Item x-2 is the edge before the current one, and item 0
                                        ' is the first edge; the first edge lets a closed chain
                                        ' join back up with its start. Endpoints are compared with
                                        ' the Point3D = operator.
                                        If SolidEdgesLines.Item(x - 2).StartPoint = Point3D_1 Or SolidEdgesLines.Item(x - 2).EndPoint = Point3D_1 Or SolidEdgesLines.Item(x - 2).StartPoint = Point3D_2 Or SolidEdgesLines.Item(x - 2).EndPoint = Point3D_2 Or (SolidEdgesLines.Item(0).StartPoint = Point3D_1 Or SolidEdgesLines.Item(0).EndPoint = Point3D_1 Or SolidEdgesLines.Item(0).StartPoint = Point3D_2 Or SolidEdgesLines.Item(0).EndPoint = Point3D_2) Then
                                            j = False
                                        Else
                                            i = i + 1
                                            j = True
                                        End If
                                    End If
                                Else
                                    j = False
                                End If
                            End If
                            uArc(x) = i
                        End If
                    End If
                Next
            End If

            ' Exit Sub keeps normal flow from running into the error handler below.
            Exit Sub
Err:
            ShowErrorMessage(Err.Description, "Sub GetAllEdges", "DraftingViewportLayout.vb")
            Resume Next
        End Sub

        '############################################################################
        '############################################################################
        '############################################################################

        Private Sub OpenPathDrawOverlay(ByVal kPoints2D As List(Of Point3D))

            On Error GoTo Err

            ' The marker radius is one fifth of the pick box, turned from pixels into world units,
            ' so the marker keeps the same screen size at any zoom.
            Dim pointsize As Double = PixelsToWorld(MyBase.PickBoxSize / 5)
            Dim pointCircle As Circle

            ' The first point and the last point of the path each get a circle in ErrorColor on
            ' the current layer and plane. The list needs at least one point; with a single point
            ' both circles fall on the same spot.
            pointCircle = New Circle(mPlane, kPoints2D.Item(0), pointsize)
            ' The regeneration tolerance scales with the radius, so small markers still come out
            ' round.
            pointCircle.Regen(pointsize / 720)
            pointCircle.LineWeight = 5
            MyBase.Entities.Add(pointCircle, m_CurrentLayer, ErrorColor)

            ' itemsToDelete grows by one slot per marker. Entities.Count - 1 is the index of the
            ' circle just added, which lets the next preview pass erase it.
            ReDim Preserve itemsToDelete(UBound(itemsToDelete) + 1)
            itemsToDelete(UBound(itemsToDelete)) = MyBase.Entities.Count - 1

            pointCircle = New Circle(mPlane, kPoints2D.Item(kPoints2D.Count - 1), pointsize)
            pointCircle.Regen(pointsize / 720)
            pointCircle.LineWeight = 5
            MyBase.Entities.Add(pointCircle, m_CurrentLayer, ErrorColor)

            ReDim Preserve itemsToDelete(UBound(itemsToDelete) + 1)
            itemsToDelete(UBound(itemsToDelete)) = MyBase.Entities.Count - 1

            ' Invalidate asks for a repaint so the markers show up right away.
            MyBase.Invalidate()

            Exit Sub
Err:
            ShowErrorMessage(Err.Description, "Sub OpenPathDrawOverlay", "DraftingViewportLayout.vb")
            Resume Next
        End Sub
#End Region

#Region "Function"

        '############################################################################
        '############################################################################
        '############################################################################

        Private Function GetOperationLabel() As String
            Dim label As String

            ' Flags are tested in a fixed order and the first true one wins; for example, with
            ' both DrawingLine and DrawingCircle set the label is "Line: ". Several edit commands
            ' and the rectangular array share "Line: ", the polar array shares "Circle: ", and no
            ' active flag gives an empty string.
            If DrawingPoints Then
                label = "Points: "
            ElseIf drawingImportPoint Then
                label = "Import Point: "
            ElseIf drawingExportPoint Then
                label = "Export Point: "
            ElseIf DrawingLine Then
                label = "Line: "
            ElseIf Drawing3DLine Then
                label = "3D Line: "
            ElseIf CommandMirror Or CommandMove Or CommandRotate Or CommandCopy Or CommandRevolveLine Then
                label = "Line: "
            ElseIf CommandCoordinates Then
                label = "Coordinates: "
            ElseIf DrawingDistance Then
                label = "Distance: "
            ElseIf CommandRectArray Then
                label = "Line: "
            ElseIf DrawingRectangle Then
                label = "Rectangle: "
            ElseIf DrawingEllipse Then
                label = "Ellipse: "
            ElseIf DrawingEllipticalArc Then
                label = "Elliptical Arc: "
            ElseIf DrawingCircle Then
                label = "Circle: "
            ElseIf CommandPolarArray Then
                label = "Circle: "
            ElseIf DrawingArc Or DrawingArcStartEndRadius Then
                label = "Arc: "
            ElseIf DrawingPolyLine Then
                label = "Polyline: "
            ElseIf DrawingCurve Then
                label = "Spline: "
            ElseIf CommandSelectUCSOrigin Then
                label = "Select origin: "
            ElseIf CommandText Then
                label = "Text: "
            Else
                label = ""
            End If

            Return label
        End Function

        '############################################################################
        '############################################################################
        '############################################################################

        Private Function ExtrudeDrawOverlay() As Boolean

            Dim i As Integer, j As Integer, ent() As Integer
            Dim kPoints2D As New List(Of Point3D), outline As New List(Of Point3D)
            Dim lng As Long = 0
            Dim x As Double, y As Double, z As Double
            Dim vect As Vector3D
            Dim extr_surf As Solid
            Dim segment As Segment2D = Nothing, noPnt As Point3D = Nothing, endPnt As Point3D = Nothing, firstPnt As Point3D = Nothing, lastPnt As Point3D = Nothing
            Dim oPnt1 As New Point3D, oPnt2 As New Point3D, oPnt3 As New Point3D, oPnt4 As New Point3D
            Dim f_P As Point2D = Nothing, l_P As Point2D = Nothing, i_P As Point2D = Nothing, j_P As Point2D = Nothing
            ' Errors in this function jump to a handler that silently resumes at the next
            ' statement.
            On Error GoTo Err

            ' The solid branch runs only while the extrude-solid command is active and at least
            ' one point has been picked. It returns True even when no rebuild happens, so the
            ' caller knows an extrude preview owns the overlay.
            If CBool(CommandExtrudeSolid And points.Count <> 0) Then
                ShowTextBoxes(mouseLocation, current)

                If OptionExtrudeTaperON = True Then
                    ' The taper comes from the third text box only when the taper option is on;
                    ' ValReplaceComma handles the value's decimal format.
                    taperAngle = ValReplaceComma(TextBoxValues(2))
                Else
                    taperAngle = 0
                End If

                ' The preview is rebuilt only when ExtrudeZ is non-zero and either oMath.FnZeroS
                ' of the change from OldExtrudeZ returns 0 or the taper angle changed. OldExtrudeZ
                ' and OldTaperAngle are updated after a rebuild.
                If ExtrudeZ <> 0 And (oMath.FnZeroS(CDbl(ExtrudeZ - OldExtrudeZ)) = 0 Or OldTaperAngle <> taperAngle) Then

                    Dim ents_out() As Entity = {Nothing}
                    Dim prnt() As Integer
                    Dim already_engaged() As Boolean
                    Dim closedConnectedShape As Boolean
                    Dim inner_loop As Integer

                    Dim inner_circles As New List(Of ICurve)
                    Dim ent_crv_outer As CompositeCurve
                    Dim ent_crv_inner As CompositeCurve
                    Dim extruded_solid As Solid

                    ' The old preview is erased, and itemsToDelete is reset to one unused slot so
                    ' new indices are appended from slot 1.
                    EraseItemsToDelete()

                    ReDim itemsToDelete(0)
                    ' prnt(k) gives the parent shape of shape k. Zero marks an outer outline, and
                    ' a value i marks shape k as a loop inside shape i. MyShapePoints is 1-based.
                    prnt = DirectCast(MyParent.Clone(), Integer())
                    ReDim already_engaged(UBound(MyShapePoints))

                    For i = 1 To UBound(MyShapePoints)
                        ent = MyEntN(i)
                        outline = MyShapePoints(i)

                        inner_loop = 0
                        inner_circles.Clear()
                        closedConnectedShape = IsClosed(outline)

                        ' Only closed, non-empty outer outlines are extruded. An open path with
                        ' more than one point gets only endpoint markers, as handled further down.
                        If closedConnectedShape And prnt(i) = 0 And outline.Count > 0 Then
                            If Not already_engaged(i) Then
                                'search possible inner loops
                                For j = 1 To UBound(MyShapePoints)
                                    ' Each closed child of outline i becomes an inner curve, or
                                    ' hole. Children are marked engaged whether or not they are
                                    ' closed.
                                    If Not i = j Then
                                        If prnt(j) = i Then
                                            kPoints2D = MyShapePoints(j)
                                            If IsClosed(kPoints2D) And kPoints2D.Count > 0 Then
                                                ent_crv_inner = GetCompositeCurve(kPoints2D, mPlane)

                                                ' With the both-sides option the hole curve is moved
                                                ' back by ExtrudeZ along the working plane's third
                                                ' axis, as given by GetRealVector, to match the
                                                ' outer curve.
                                                If OptionBothSides = True Then
                                                    x = 0 : y = 0 : z = -ExtrudeZ
                                                    vect = GetRealVector(x, y, z)
                                                    ent_crv_inner.Translate(vect)
                                                End If

                                                inner_circles.Add(ent_crv_inner)
                                                inner_loop = inner_loop + 1
                                            End If
                                            already_engaged(j) = True
                                        End If
                                    End If
                                Next
                                'extrude or solid
                                If inner_loop = 0 Then
                                    ' Without holes ExtrudeBase builds the result into ents_out
                                    ' and applies the taper angle. ents_out(0) stays Nothing if
                                    ' nothing was produced.
                                    ExtrudeBase(outline, taperAngle, ents_out)
                                End If

                                ' Each produced entity gets the current line weight, layer and
                                ' solid color, and its index is recorded for the next erase.
                                If inner_loop = 0 And (Not ents_out(0) Is Nothing) Then
                                    For j = 0 To ents_out.Count - 1
                                        ents_out(j).LineWeight = m_CurrentLineWeight
                                        ents_out(j).LineWeightMethod = colorMethodType.byEntity

                                        MyBase.Entities.Add(ents_out(j), m_CurrentLayer, m_CurrentSolidColor)

                                        ReDim Preserve itemsToDelete(UBound(itemsToDelete) + 1)
                                        itemsToDelete(UBound(itemsToDelete)) = MyBase.Entities.Count - 1
                                    Next
                                    MyBase.Invalidate()
                                Else
                                    ' With holes the outer and inner composite curves go to
                                    ' SolidExtrudeClose; this branch does not apply the taper.
                                    ent_crv_outer = GetCompositeCurve(outline, mPlane)

                                    ' Both sides: the profile is moved back by ExtrudeZ and then
                                    ' extruded by 2*ExtrudeZ. For example, ExtrudeZ = 5 gives a
                                    ' solid from -5 to +5 along the plane's third axis.
                                    If OptionBothSides Then
                                        x = 0 : y = 0 : z = -ExtrudeZ
                                        vect = GetRealVector(x, y, z)
                                        ent_crv_outer.Translate(vect)

                                        x = 0 : y = 0 : z = 2 * ExtrudeZ
                                        vect = GetRealVector(x, y, z)

                                        extruded_solid = SolidExtrudeClose(ent_crv_outer, inner_circles, vect)
                                    Else
                                        x = 0 : y = 0 : z = ExtrudeZ
                                        vect = GetRealVector(x, y, z)
                                        extruded_solid = SolidExtrudeClose(ent_crv_outer, inner_circles, vect)
                                    End If

                                    ' A failed SolidExtrudeClose returns Nothing, and then nothing
                                    ' is added for this outline.
                                    If Not extruded_solid Is Nothing Then
                                        extruded_solid.LineWeight = m_CurrentLineWeight
                                        extruded_solid.LineWeightMethod = colorMethodType.byEntity

                                        MyBase.Entities.Add(extruded_solid, m_CurrentLayer, m_CurrentSolidColor)

                                        ReDim Preserve itemsToDelete(UBound(itemsToDelete) + 1)
                                        itemsToDelete(UBound(itemsToDelete)) = MyBase.Entities.Count - 1

                                        MyBase.Invalidate()
                                    End If
                                End If
                            End If
                        ElseIf Not closedConnectedShape And outline.Count > 1 Then
                            OpenPathDrawOverlay(outline)
                        End If

                    Next
                    OldExtrudeZ = ExtrudeZ
                    OldTaperAngle = TaperAngle
                End If
                Return True
            ElseIf CBool(CommandExtrudeSurface And points.Count <> 0) Then
                ShowTextBoxes(mouseLocation, current)
                If ExtrudeSurfDist <> 0 And oMath.FnZeroS(CDbl(ExtrudeSurfDist - OldExtrudeSurfDist)) = 0 Then

                    Dim n As Double = 1

                    EraseItemsToDelete()
                    ' itemsToDelete is sized to the shape count up front. lng counts the surfaces
                    ' actually added, and the array is trimmed to lng at the end.
                    ReDim itemsToDelete(UBound(MyShapePoints))
                    lng = 0

                    For i = 1 To UBound(MyShapePoints)
                        kPoints2D = MyShapePoints(i)
                        Dim segco As CompositeCurve = GetCompositeCurve(kPoints2D, mPlane)
                        ' Paths need at least two points and a composite curve to be extruded.
                        If Not segco Is Nothing And kPoints2D.Count > 1 Then

                            ' Both sides sets the multiplier n to 2 and moves the curve back by
                            ' ExtrudeSurfDist, so the surface spans -dist to +dist.
                            If OptionBothSides = True Then
                                n = 2
                                x = 0 : y = 0 : z = -ExtrudeSurfDist
                                vect = GetRealVector(x, y, z)
                                segco.Translate(vect)
                            End If

                            extr_surf = Nothing

                            ' Paths with more than two points are extruded along Z for the XY
                            ' plane, X for YZ and Y for ZX. Any other plane uses the vector from
                            ' GetRealVector.
                            If kPoints2D.Count > 2 Then
                                If mPlane = Plane.XY Then
                                    extr_surf = SolidExtrudeOpen(segco, 1, New Vector3D(0, 0, n * ExtrudeSurfDist), False)
                                ElseIf mPlane = Plane.YZ Then
                                    extr_surf = SolidExtrudeOpen(segco, 1, New Vector3D(n * ExtrudeSurfDist, 0, 0), False)
                                ElseIf mPlane = Plane.ZX Then
                                    extr_surf = SolidExtrudeOpen(segco, 1, New Vector3D(0, n * ExtrudeSurfDist, 0), False)
                                Else
                                    x = 0 : y = 0 : z = n * ExtrudeSurfDist
                                    vect = GetRealVector(x, y, z)
                                    extr_surf = SolidExtrudeOpen(segco, 1, vect, False)
                                End If
                            End If

                            ' When the path has only two points, or the extrusion returned
                            ' Nothing, a planar four-sided surface is built instead. For example,
                            ' on XY with points (0,0,0) and (10,0,0) and distance 5, the outline
                            ' is (0,0,0), (10,0,0), (10,0,5), (0,0,5), (0,0,0).
                            If extr_surf Is Nothing Then

                                Dim ln As Integer = kPoints2D.Count

                                outline.Clear()
                                outline.Add(CType(kPoints2D(0).Clone, Point3D))
                                outline.Add(CType(kPoints2D(ln - 1).Clone, Point3D))
                                ' The end point is added a second time so the copy can be offset
                                ' by the extrusion distance.
                                outline.Add(CType(kPoints2D(ln - 1).Clone, Point3D))

                                If mPlane = Plane.XY Then
                                    outline(outline.Count - 1).Z += n * ExtrudeSurfDist
                                ElseIf mPlane = Plane.YZ Then
                                    outline(outline.Count - 1).X += n * ExtrudeSurfDist
                                ElseIf mPlane = Plane.ZX Then
                                    outline(outline.Count - 1).Y += n * ExtrudeSurfDist
                                Else
                                    ' On a custom plane a temporary Point entity is translated by
                                    ' the plane-relative vector, and its coordinates are copied
                                    ' back into the outline.
                                    Dim LineEnt As New Devdept.Eyeshot.Entities.Point(outline(outline.Count - 1))
                                    x = 0 : y = 0 : z = n * ExtrudeSurfDist
                                    vect = GetRealVector(x, y, z)
                                    LineEnt.Translate(vect)

                                    outline(outline.Count - 1).X = LineEnt.StartPoint.X
                                    outline(outline.Count - 1).Y = LineEnt.StartPoint.Y
                                    outline(outline.Count - 1).Z = LineEnt.StartPoint.Z
                                End If
                                outline.Add(CType(kPoints2D(0).Clone, Point3D))

                                If mPlane = Plane.XY Then
                                    outline(outline.Count - 1).Z += n * ExtrudeSurfDist
                                ElseIf mPlane = Plane.YZ Then
                                    outline(outline.Count - 1).X += n * ExtrudeSurfDist
                                ElseIf mPlane = Plane.ZX Then
                                    outline(outline.Count - 1).Y += n * ExtrudeSurfDist
                                Else
                                    Dim LineEnt As New Devdept.Eyeshot.Entities.Point(outline(outline.Count - 1))
                                    x = 0 : y = 0 : z = n * ExtrudeSurfDist
                                    vect = GetRealVector(x, y, z)
                                    LineEnt.Translate(vect)

                                    outline(outline.Count - 1).X = LineEnt.StartPoint.X
                                    outline(outline.Count - 1).Y = LineEnt.StartPoint.Y
                                    outline(outline.Count - 1).Z = LineEnt.StartPoint.Z
                                End If
                                ' Repeating the start point closes the outline for
                                ' SurfaceCreatePlanar.
                                outline.Add(CType(kPoints2D(0).Clone, Point3D))

                                Dim linpath As New LinearPath(outline)
                                Dim ent_Surf As Devdept.Eyeshot.Entities.Surface = SurfaceCreatePlanar(linpath)
                                ent_Surf.LineWeight = m_CurrentLineWeight
                                ent_Surf.LineWeightMethod = colorMethodType.byEntity

                                ' The outline was built from the points before they were moved.
                                ' Moving the finished surface back by ExtrudeSurfDist with n = 2
                                ' centers it, so it runs from -dist to +dist.
                                If OptionBothSides = True Then
                                    n = 2
                                    x = 0 : y = 0 : z = -ExtrudeSurfDist
                                    vect = GetRealVector(x, y, z)
                                    ent_Surf.Translate(vect)
                                End If

                                MyBase.Entities.Add(ent_Surf, m_CurrentLayer, m_CurrentSolidColor)
                                lng = lng + 1
                                ItemsToDelete(lng) = MyBase.Entities.Count - 1

                                MyBase.Invalidate()

                                OldExtrudeSurfDist = ExtrudeSurfDist

                            Else
                                If Not extr_surf Is Nothing Then
                                    lng = lng + 1

                                    extr_surf.LineWeight = m_CurrentLineWeight
                                    extr_surf.LineWeightMethod = colorMethodType.byEntity

                                    MyBase.Entities.Add(extr_surf, m_CurrentLayer, m_CurrentSolidColor)
                                    ItemsToDelete(lng) = MyBase.Entities.Count - 1

                                    MyBase.Invalidate()
                                End If

                                OldExtrudeSurfDist = ExtrudeSurfDist
                            End If
                        End If
                    Next
                    ReDim Preserve itemsToDelete(lng)
                End If
                Return True
            Else
                ' False tells the caller that no extrude command is active.
                Return False
            End If

Err:
            Resume Next
        End Function

        '############################################################################
        '############################################################################
        '############################################################################

#End Region

#Region "grading"
        '############################################################################
        '############################################################################
        '############################################################################

        Private Sub DrawGrid()
            Dim x1 As Double
            Dim y1 As Double
            Dim x2 As Double
            Dim y2 As Double

            'grid (10 rows x 10 cols)
            Dim a1() As Double
            Dim a2() As Double
            Dim a3() As Double = Nothing
            Dim a4() As Double = Nothing
            Dim a5() As Double = Nothing
            Dim a6() As Double = Nothing
            Dim a7() As Double = Nothing
            Dim a8() As Double = Nothing
            Dim cnt As Integer, i As Integer
            Dim segment As Segment2D = Nothing
            Dim PointWork0 As Point3D = Nothing, PointWork1 As Point3D = Nothing, PointWork2 As Point3D = Nothing, PointWork3 As Point3D = Nothing
            Dim PointReal0 As Point3D = Nothing, PointReal1 As Point3D = Nothing, PointReal2 As Point3D = Nothing, PointReal3 As Point3D = Nothing
            Dim f_P As Point3D = Nothing, l_P As Point3D = Nothing
            Dim refPoint As Point3D = Nothing

            Dim ShowGrid As Boolean = True

            Exit Sub

            On Error Resume Next

            ' These values give corner offsets of 0 and 100 from the plane origin, making a 100 by
            ' 100 square in working-plane coordinates.
            x1 = 0.0
            y1 = 100.0
            x2 = 0.0
            y2 = 100

            ' The origin is converted into working-plane coordinates so the corners can be offset
            ' there and turned back into real points with GetRealPlanePoint.
            refPoint = GetWorkingPlanePoint(New Point3D(mPlane.Origin.X, mPlane.Origin.Y, mPlane.Origin.Z))

            PointWork0 = New Point3D(refPoint.X + x1, refPoint.Y + x2, refPoint.Z)
            PointWork1 = New Point3D(refPoint.X + x1, refPoint.Y + y2, refPoint.Z)
            PointWork2 = New Point3D(refPoint.X + y1, refPoint.Y + y2, refPoint.Z)
            PointWork3 = New Point3D(refPoint.X + y1, refPoint.Y + x2, refPoint.Z)

            PointReal0 = GetRealPlanePoint(PointWork0)
            PointReal1 = GetRealPlanePoint(PointWork1)
            PointReal2 = GetRealPlanePoint(PointWork2)
            PointReal3 = GetRealPlanePoint(PointWork3)

            OpenGL.gl.Color3ub(MyGridColor.R, MyGridColor.G, MyGridColor.B)
            OpenGL.gl.LineWidth(1)
            OpenGL.gl.Begin(OpenGL.gl.LINES)

            ' a1 and a2 are 1-based and hold the X and Y of the four corners. GetHatchBlockLines
            ' fills the square with lines spaced dist apart at angle Ang and returns their count,
            ' with start X/Y in a3/a4 and end X/Y in a6/a7.
            ReDim a1(4), a2(4)
            a1(1) = PointWork0.X : a2(1) = PointWork0.Y
            a1(2) = PointWork1.X : a2(2) = PointWork1.Y
            a1(3) = PointWork2.X : a2(3) = PointWork2.Y
            a1(4) = PointWork3.X : a2(4) = PointWork3.Y
            Dim dist As Double = 10
            Dim mode As Short = 1
            Dim txt As String = ""
            Dim txtH As Short = 0
            Dim Ang As Double = 0
            cnt = oMath.GetHatchBlockLines(a1, a2, dist, Ang, mode, txtH, txt, a3, a4, a5, a6, a7, a8)
            For i = 1 To cnt
                f_P = GetRealPlanePoint(New Point3D(a3(i), a4(i), 0))
                l_P = GetRealPlanePoint(New Point3D(a6(i), a7(i), 0))
                ' Each hatch line is mapped back to the real plane and turned into a 2D segment by
                ' LineToSegment, and its endpoints are sent as an OpenGL line pair.
                segment = LineToSegment(f_P, l_P)
                OpenGL.gl.Vertex2d(segment.P0.X, segment.P0.Y)
                OpenGL.gl.Vertex2d(segment.P1.X, segment.P1.Y)
            Next i

            ' A second pass at 90 degrees adds the crossing lines that complete the grid.
            Ang = 90
            cnt = oMath.GetHatchBlockLines(a1, a2, dist, Ang, mode, txtH, txt, a3, a4, a5, a6, a7, a8)
            For i = 1 To cnt
                f_P = GetRealPlanePoint(New Point3D(a3(i), a4(i), 0))
                l_P = GetRealPlanePoint(New Point3D(a6(i), a7(i), 0))
                segment = LineToSegment(f_P, l_P)
                OpenGL.gl.Vertex2d(segment.P0.X, segment.P0.Y)
                OpenGL.gl.Vertex2d(segment.P1.X, segment.P1.Y)
            Next i

            OpenGL.gl.End()

            ' The border is drawn over the grid in its own color with line width 3, one segment
            ' per side, closing from the fourth corner back to the first.
            OpenGL.gl.Color3ub(MyGridColorBorder.R, MyGridColorBorder.G, MyGridColorBorder.B)
            OpenGL.gl.LineWidth(3)
            OpenGL.gl.Begin(OpenGL.gl.LINES)
            segment = LineToSegment(PointReal0, PointReal1)
            OpenGL.gl.Vertex2d(segment.P0.X, segment.P0.Y)
            OpenGL.gl.Vertex2d(segment.P1.X, segment.P1.Y)
            segment = LineToSegment(PointReal1, PointReal2)
            OpenGL.gl.Vertex2d(segment.P0.X, segment.P0.Y)
            OpenGL.gl.Vertex2d(segment.P1.X, segment.P1.Y)
            segment = LineToSegment(PointReal2, PointReal3)
            OpenGL.gl.Vertex2d(segment.P0.X, segment.P0.Y)
            OpenGL.gl.Vertex2d(segment.P1.X, segment.P1.Y)
            segment = LineToSegment(PointReal3, PointReal0)
            OpenGL.gl.Vertex2d(segment.P0.X, segment.P0.Y)
            OpenGL.gl.Vertex2d(segment.P1.X, segment.P1.Y)

            OpenGL.gl.End()
        End Sub

#End Region

    End Class

End Namespace
