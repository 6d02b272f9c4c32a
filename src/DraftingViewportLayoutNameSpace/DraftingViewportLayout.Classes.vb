' Copies the selected entities on the current layer into a rectangular grid, and finds and applies
' split points on drawing entities. DoRectArray takes its grid step from the X and Y extents of a
' reference line. Points, lines, arcs, circles, ellipses and linear paths are rebuilt at each
' offset, while curves, solids, surfaces and meshes are cloned and translated. The split code
' keeps its state in shared fields: SplitLineSeg, SplitLineColor, SplitPoint, SplitSnapType, the
' two split entities and their polyline edge numbers. GetHighlightSplited passes the hovered
' entity to DoSplit, which only previews and draws with HighlightSplitLines; called with no
' entity, DoSplit uses the first selected one and performs the split, with undo snapshots around
' the change.
Imports devDept.Eyeshot
Imports devDept.Eyeshot.Entities
Imports devDept.Eyeshot.Translators
Imports devDept.Geometry
Imports devDept.Graphics
Imports devDept.Serialization
Imports OpenGL
Namespace DraftingViewportLayoutNameSpace
Partial Friend Class DraftingViewportLayout : Inherits ViewportLayout


#Region "Private Methods"

    ''' <summary>
    ''' Builds an ArrayX by ArrayY grid in which cell (1,1) is the original, so only the other cells
    ''' get copies. For example, a reference line from (0,0) to (10,5) with ArrayX = 3 and ArrayY =
    ''' 2 gives a = 10 and b = 5. That yields five copies with offsets (10,0), (20,0), (0,5), (10,5)
    ''' and (20,5), each component then multiplied by the DirX and DirY signs.
    ''' </summary>
    Private Sub DoRectArray(ByVal RectArrayLine As Line, ByVal ArrayX As Integer, ByVal ArrayY As Integer)
        On Error GoTo ErrHandler
        Dim tP1, tP2, cP3 As New Point3D
        Dim t1 As New Point3D
        Dim Q() As Point3D
        Dim I, J, PtCount As Integer
        Dim chartype As Short = 0
        Dim a, b As Double
        Dim i1 As Integer = 0
        Dim j1 As Integer = 0
        Dim DirX, DirY As Double
        DirX = 1.0 : DirY = 1.0
        Dim TempPath As LinearPath
        Dim TempX, TempY, TempZ As Double
        Dim TempP As Point3D
        Dim TempTran As New Transformation
        ' The plane origin mapped to real coordinates; the clone branches subtract it so that only
        ' the offset, not the origin, becomes the translation.
        Dim TempOrg As Point3D = GetRealPlanePoint(New Point3D(0.0, 0.0, 0.0))
        ' A zero count becomes 1 so that axis still has its one original cell. A negative count
        ' makes the For loops below run zero times, and ArrayX = ArrayY = 1 produces no copies at
        ' all.
        If ArrayX = 0 Then ArrayX = 1
        If ArrayY = 0 Then ArrayY = 1
        ' The step sizes are the raw X and Y differences of the line's stored points, so they are
        ' never negative; a purely horizontal line gives b = 0, which stacks every row on the
        ' first.
        a = Math.Abs(RectArrayLine.StartPoint.X - RectArrayLine.EndPoint.X)
        b = Math.Abs(RectArrayLine.StartPoint.Y - RectArrayLine.EndPoint.Y)

        Dim Angle As Double
        oMath.LineInclination(RectArrayLine.EndPoint.X, RectArrayLine.EndPoint.Y, RectArrayLine.StartPoint.X, RectArrayLine.StartPoint.Y, Angle)


        ' The quadrant of Angle picks the direction signs: (0,90] gives +X +Y, (90,180] gives −X
        ' +Y, (180,270] gives −X −Y, and anything else, including exactly 0, gives +X −Y.
        If Angle > 0 And Angle <= 90 Then
            DirX = 1.0 : DirY = 1.0
        ElseIf Angle > 90 And Angle <= 180 Then
            DirX = -1.0 : DirY = 1.0
        ElseIf Angle > 180 And Angle <= 270 Then
            DirX = -1.0 : DirY = -1.0
        Else
            DirX = 1.0 : DirY = -1.0
        End If


        ' One undo snapshot covers the whole array, and bPauseUndo stays True until every copy has
        ' been added.
        PushUndo()
        bPauseUndo = True
        ' The loop bound is evaluated once when the loop starts, so the loop only walks the
        ' entities present at that moment.
        For I = 0 To Entities.Count - 1
            Dim e As Entity = Entities.Item(I)
            Dim tempColor As Color = e.Color
            Dim entLayer As String = Me.GetLayerName(e)
            ' Only selected entities on the current layer are arrayed; each copy keeps its
            ' source's layer name and colour.
            If e.Selected And entLayer = m_CurrentLayer Then
                If TypeOf e Is Entities.Point Then
                    Dim P As Entities.Point = CType(e, Entities.Point)
                    For i1 = 1 To ArrayX
                        For j1 = 1 To ArrayY
                            ' The (1,1) cell is the source entity itself, so nothing is added for
                            ' it.
                            If i1 = 1 And j1 = 1 Then
                            Else
                                ' Offsets are applied in working-plane coordinates, and the result
                                ' is mapped back with GetRealPlanePoint before the new entity is
                                ' built.
                                tP1 = New Point3D : tP1 = GetWorkingPlanePoint(P.StartPoint)
                                tP1.X = tP1.X + DirX * a * (i1 - 1) : tP1.Y = tP1.Y + DirY * b * (j1 - 1)
                                AddAndRefresh(New Entities.Point(GetRealPlanePoint(tP1)), entLayer, tempColor)
                            End If
                        Next
                    Next
                ElseIf TypeOf e Is Line Then
                    Dim L As Line = CType(e, Line)
                    For i1 = 1 To ArrayX
                        For j1 = 1 To ArrayY
                            If i1 = 1 And j1 = 1 Then
                            Else
                                tP1 = New Point3D : tP2 = New Point3D
                                tP1 = GetWorkingPlanePoint(L.StartPoint) : tP2 = GetWorkingPlanePoint(L.EndPoint)
                                tP1.X = tP1.X + DirX * a * (i1 - 1) : tP1.Y = tP1.Y + DirY * b * (j1 - 1)
                                tP2.X = tP2.X + DirX * a * (i1 - 1) : tP2.Y = tP2.Y + DirY * b * (j1 - 1)
                                AddAndRefresh(GetRealPlaneLine(New Line(tP1, tP2)), entLayer, tempColor)
                            End If
                        Next
                    Next
                ElseIf TypeOf e Is Arc Then
                    Dim Arc As Arc = CType(e, Arc)
                    Dim P1 As Point3D = Arc.StartPoint
                    Dim P2 As Point3D = Arc.EndPoint
                    Dim P3 As Point3D = Arc.Center
                    Dim r As Double = Arc.Radius
                    tP1 = New Point3D : tP1.X = P3.X : tP1.Y = P3.Y
                    For i1 = 1 To ArrayX
                        For j1 = 1 To ArrayY
                            If i1 = 1 And j1 = 1 Then
                            Else
                                tP1 = New Point3D : tP2 = New Point3D : cP3 = New Point3D
                                tP1 = GetWorkingPlanePoint(P1) : tP2 = GetWorkingPlanePoint(P2) : cP3 = GetWorkingPlanePoint(P3)
                                tP1.X = tP1.X + DirX * a * (i1 - 1) : tP1.Y = tP1.Y + DirY * b * (j1 - 1)
                                tP2.X = tP2.X + DirX * a * (i1 - 1) : tP2.Y = tP2.Y + DirY * b * (j1 - 1)
                                cP3.X = cP3.X + DirX * a * (i1 - 1) : cP3.Y = cP3.Y + DirY * b * (j1 - 1)
                                ' The arc is rebuilt from its shifted centre, start and end points
                                ' mapped back to real coordinates, then regenerated with tolerance
                                ' 0.01 before it is added.
                                Dim arc1 As New Arc(GetRealPlanePoint(cP3), GetRealPlanePoint(tP1), GetRealPlanePoint(tP2))
                                arc1.Regen(0.01)
                                AddAndRefresh(arc1, entLayer, tempColor)
                            End If
                        Next
                    Next
                ElseIf TypeOf e Is Circle Then
                    Dim Circle As Circle = CType(e, Circle)
                    Dim P1 As Point3D = Circle.Center
                    Dim r As Double = Circle.Radius
                    For i1 = 1 To ArrayX
                        For j1 = 1 To ArrayY
                            If i1 = 1 And j1 = 1 Then
                            Else
                                tP1 = New Point3D : tP1 = GetWorkingPlanePoint(P1)
                                tP1.X = tP1.X + DirX * a * (i1 - 1) : tP1.Y = tP1.Y + DirY * b * (j1 - 1)
                                ' The copy is built on mPlane with the source radius; the regen
                                ' tolerance scales with size, so r = 72 gives 72 / 720 = 0.1.
                                Dim Circle1 As New Circle(mPlane, GetRealPlanePoint(tP1), r)
                                Circle1.Regen(r / 720)
                                AddAndRefresh(Circle1, entLayer, tempColor)
                            End If
                        Next
                    Next

                ElseIf TypeOf e Is Ellipse Then
                    Dim Ellipse As Ellipse = CType(e, Ellipse)
                    Dim P1 As Point3D = Ellipse.Center
                    Dim ra As Double = Ellipse.RadiusX
                    Dim rb As Double = Ellipse.RadiusY
                    For i1 = 1 To ArrayX
                        For j1 = 1 To ArrayY
                            If i1 = 1 And j1 = 1 Then
                            Else
                                tP1 = New Point3D : tP1 = GetWorkingPlanePoint(P1)
                                tP1.X = tP1.X + DirX * a * (i1 - 1) : tP1.Y = tP1.Y + DirY * b * (j1 - 1)
                                ' The ellipse copy is rebuilt on mPlane from only the shifted
                                ' centre and the two source radii.
                                Dim ell1 As New Ellipse(mPlane, GetRealPlanePoint(tP1), ra, rb)
                                ell1.Regen(0.01)
                                AddAndRefresh(ell1, entLayer, tempColor)
                            End If
                        Next
                    Next


                ElseIf TypeOf e Is LinearPath Then
                    Dim LinePath As LinearPath = CType(e, LinearPath)
                    PtCount = LinePath.Vertices.Count
                    For i1 = 1 To ArrayX
                        For j1 = 1 To ArrayY

                            If i1 = 1 And j1 = 1 Then
                            Else

                                ' Q is reallocated for every copy, so each new LinearPath gets its
                                ' own vertex array.
                                ReDim Q(PtCount - 1)
                                For J = 1 To PtCount
                                    t1 = New Point3D : t1 = GetWorkingPlanePoint(LinePath.Vertices(J - 1))
                                    t1.X = t1.X + DirX * a * (i1 - 1) : t1.Y = t1.Y + DirY * b * (j1 - 1)
                                    ' Only X and Y of the shifted working-plane point are copied
                                    ' into Q, so every vertex has working-plane Z of 0 before it
                                    ' is mapped back.
                                    Q(J - 1) = New Point3D : Q(J - 1).X = t1.X : Q(J - 1).Y = t1.Y
                                    Q(J - 1) = GetRealPlanePoint(Q(J - 1))
                                Next
                                TempPath = New LinearPath(Q)
                                AddAndRefresh(TempPath, entLayer, tempColor)
                            End If
                        Next
                    Next
                ElseIf TypeOf e Is Curve Then
                    For i1 = 1 To ArrayX
                        For j1 = 1 To ArrayY
                            If i1 = 1 And j1 = 1 Then
                            Else
                                ' Curves keep their full shape by cloning the source and moving
                                ' the clone, instead of rebuilding it from a few points.
                                Dim CloneP As Curve = CType(e, Curve).Clone

                                ' The offset vector is mapped through the plane and the mapped
                                ' plane origin is subtracted before it becomes the translation.
                                ' The single TempTran is reset by each Translation call.
                                TempX = DirX * a * (i1 - 1) : TempY = DirY * b * (j1 - 1) : TempZ = 0.0
                                TempP = GetRealPlanePoint(New Point3D(TempX, TempY, TempZ))
                                TempTran.Translation(TempP.X - TempOrg.X, TempP.Y - TempOrg.Y, TempP.Z - TempOrg.Z)
                                CloneP.TransformBy(TempTran)

                                ' These clones go straight into Entities rather than through
                                ' AddAndRefresh; the single Invalidate after the loop redraws
                                ' them.
                                Entities.Add(CloneP, entLayer, tempColor)

                            End If
                        Next
                    Next

                ElseIf TypeOf e Is CompositeCurve Then
                    ' Same clone-and-translate steps as the Curve branch, reusing the one TempTran
                    ' object.
                    For i1 = 1 To ArrayX
                        For j1 = 1 To ArrayY
                            If i1 = 1 And j1 = 1 Then
                            Else
                                Dim CloneP As CompositeCurve = CType(e, CompositeCurve).Clone

                                TempX = DirX * a * (i1 - 1) : TempY = DirY * b * (j1 - 1) : TempZ = 0.0
                                TempP = GetRealPlanePoint(New Point3D(TempX, TempY, TempZ))
                                TempTran.Translation(TempP.X - TempOrg.X, TempP.Y - TempOrg.Y, TempP.Z - TempOrg.Z)
                                CloneP.TransformBy(TempTran)

                                Entities.Add(CloneP, entLayer, tempColor)

                            End If
                        Next
                    Next

                ElseIf TypeOf e Is Solid Then
                    ' Solids follow the same clone, map-offset and translate pattern.
                    For i1 = 1 To ArrayX
                        For j1 = 1 To ArrayY
                            If i1 = 1 And j1 = 1 Then
                            Else
                                Dim CloneP As Solid = CType(e, Solid).Clone

                                TempX = DirX * a * (i1 - 1) : TempY = DirY * b * (j1 - 1) : TempZ = 0.0
                                TempP = GetRealPlanePoint(New Point3D(TempX, TempY, TempZ))
                                TempTran.Translation(TempP.X - TempOrg.X, TempP.Y - TempOrg.Y, TempP.Z - TempOrg.Z)
                                CloneP.TransformBy(TempTran)

                                Entities.Add(CloneP, entLayer, tempColor)

                            End If
                        Next
                    Next
                ElseIf TypeOf e Is Solid3D Then
                    ' Solid3D entities are copied the same way, with the offset translation built
                    ' relative to TempOrg.
                    For i1 = 1 To ArrayX
                        For j1 = 1 To ArrayY
                            If i1 = 1 And j1 = 1 Then
                            Else
                                Dim CloneP As Solid3D = CType(e, Solid3D).Clone

                                TempX = DirX * a * (i1 - 1) : TempY = DirY * b * (j1 - 1) : TempZ = 0.0
                                TempP = GetRealPlanePoint(New Point3D(TempX, TempY, TempZ))
                                TempTran.Translation(TempP.X - TempOrg.X, TempP.Y - TempOrg.Y, TempP.Z - TempOrg.Z)
                                CloneP.TransformBy(TempTran)

                                Entities.Add(CloneP, entLayer, tempColor)

                            End If
                        Next
                    Next

                ElseIf TypeOf e Is Surface Then
                    ' Surfaces are cloned and translated like the other non-rebuilt types.
                    For i1 = 1 To ArrayX
                        For j1 = 1 To ArrayY
                            If i1 = 1 And j1 = 1 Then
                            Else
                                Dim CloneP As Surface = CType(e, Surface).Clone

                                TempX = DirX * a * (i1 - 1) : TempY = DirY * b * (j1 - 1) : TempZ = 0.0
                                TempP = GetRealPlanePoint(New Point3D(TempX, TempY, TempZ))
                                TempTran.Translation(TempP.X - TempOrg.X, TempP.Y - TempOrg.Y, TempP.Z - TempOrg.Z)
                                CloneP.TransformBy(TempTran)

                                Entities.Add(CloneP, entLayer, tempColor)

                            End If
                        Next
                    Next

                ElseIf TypeOf e Is Mesh Then
                    ' Meshes are cloned and translated like the other non-rebuilt types.
                    For i1 = 1 To ArrayX
                        For j1 = 1 To ArrayY
                            If i1 = 1 And j1 = 1 Then
                            Else
                                Dim CloneP As Mesh = CType(e, Mesh).Clone

                                TempX = DirX * a * (i1 - 1) : TempY = DirY * b * (j1 - 1) : TempZ = 0.0
                                TempP = GetRealPlanePoint(New Point3D(TempX, TempY, TempZ))
                                TempTran.Translation(TempP.X - TempOrg.X, TempP.Y - TempOrg.Y, TempP.Z - TempOrg.Z)
                                CloneP.TransformBy(TempTran)

                                Entities.Add(CloneP, entLayer, tempColor)

                            End If
                        Next
                    Next

                Else
                    ' A selected entity of any other type gets no copies and is deselected
                    ' instead.
                    e.Selected = False

                End If
            End If
        Next

        ' One redraw covers all added copies; bPauseUndo is cleared only here.
        Invalidate()
        bPauseUndo = False
        Exit Sub
' After the message, Resume Next continues at the statement after the failing one, so the
' remaining copies are still attempted and bPauseUndo still gets reset.
ErrHandler:
        Call ShowErrorMessage(Err.Description, "Sub DoRectArray", "DraftingViewportLayout.vb")
        Resume Next
    End Sub

#End Region

#Region "Splited"


    ''' <summary>
    ''' Draws the split preview in immediate-mode OpenGL, only while CommandSplit is True. Segment i
    ''' is drawn in SplitLineColor(i), so the colour array must have an entry for every segment.
    ''' Under On Error Resume Next, a failing statement is skipped and drawing continues.
    ''' </summary>
    Public Sub HighlightSplitLines()
        On Error Resume Next
        If CommandSplit = True Then
            If SplitLineSeg IsNot Nothing Then
                Dim i As Integer
                For i = 0 To SplitLineSeg.Length - 1
                    gl.Color3ub(SplitLineColor(i).R, SplitLineColor(i).G, SplitLineColor(i).B)
                    gl.LineWidth(2.0)
                    gl.Begin(BeginMode.GL_LINES)
                    gl.Vertex2d(SplitLineSeg(i).P0.X, SplitLineSeg(i).P0.Y)
                    gl.Vertex2d(SplitLineSeg(i).P1.X, SplitLineSeg(i).P1.Y)
                    gl.End()
                Next

                If SplitPoint IsNot Nothing Then
                    ' The split point is converted to screen coordinates for the markers; an
                    ' intersection snap gets both a circle and a cross, and any other snap gets
                    ' only the cross.
                    Dim p As Point2D = WorldToScreen(SplitPoint)
                    If SplitSnapType = objectSnapType.Intersection Then
                        DrawCircle(New System.Drawing.Point(CInt(p.X), CInt(p.Y)))
                    End If
                    DrawCross(New System.Drawing.Point(CInt(p.X), CInt(p.Y)))
                End If
            End If
        End If
    End Sub

    ''' <summary>
    ''' Runs the split preview for the entity under the mouse.
    ''' </summary>
    Private Sub GetHighlightSplited(ByVal mouseLoc As System.Drawing.Point)
        On Error GoTo ErrHandler
        If Entities.Count = 0 Then Return
        ' During a drag, all preview state is cleared, so nothing from an earlier hover stays
        ' highlighted.
        If bDrag = True Then
            SplitLineSeg = Nothing
            SplitLineColor = Nothing
            SplitFirstEntity = Nothing
            SplitSecondEntity = Nothing
            Return
        End If
        ' HighlightSelectable is treated as one-based: 0 or less means nothing is hovered, and a
        ' value of 3 selects Entities(2).
        If HighlightSelectable > 0 Then
            Dim e As Entity
            Dim index = HighlightSelectable - 1
            If index < Entities.Count Then
                e = Entities(index)
                ' Only lines, linear paths, circles, arcs and curves can be split; other hovered
                ' types leave the previous preview state untouched.
                If TypeOf e Is Line Or TypeOf e Is LinearPath Or TypeOf e Is Circle Or TypeOf e Is Arc Or TypeOf e Is Curve Then
                    ScreenToPlane(mouseLoc, mPlane, current)
                    ' The mouse position is stored because DoSplit's snap search reads
                    ' Me.mouseLocation, not the projected point.
                    Me.mouseLocation = mouseLoc
                    DoSplit(current, mPlane, e)
                End If
            End If
        Else
            SplitLineSeg = Nothing
            SplitLineColor = Nothing
            SplitFirstEntity = Nothing
            SplitSecondEntity = Nothing
        End If
        Exit Sub
ErrHandler:
        Call ShowErrorMessage(Err.Description, "Sub GetHighlightSplited", "DraftingViewportLayout.vb")
        Resume Next
    End Sub

    ''' <summary>
    ''' Has two modes set by ent1. With an entity given, bEntity is True, and finding a split point
    ''' only draws the preview and returns. With ent1 Nothing, the first selected entity on the
    ''' current layer is taken and the split is actually performed. If none is selected, it returns
    ''' at once.
    ''' </summary>
    Public Sub DoSplit(ByVal mP1 As Point3D, ByVal plane As Plane, ByVal ent1 As Entity)
        On Error GoTo ErrHandler
        Dim cp As New Point3D, dp2 As New Point3D, tanp As New Point3D, dp As New Point3D
        Dim P As New Point3D
        Dim i As Integer, irit As Boolean = False, ent As Entity = Nothing, bEntity As Boolean = False
        Dim rit As Boolean, ret As Boolean
        P = GetWorkingPlanePoint(mP1)
        Dim searchPt As Point3D
        Dim AllSnapPt() As SnapPoint
        If ent1 Is Nothing Then
            For i = 0 To Entities.Count - 1
                ent = Entities.Item(i)
                Dim entLayer As String = Me.GetLayerName(ent)
                If ent.Selected And entLayer = m_CurrentLayer Then
                    ent1 = ent
                    Exit For
                End If
            Next
        Else
            bEntity = True
        End If
        If ent1 Is Nothing Then
            Return
        End If
        ' Clears state from any earlier call, so a non-Nothing SplitPoint or split entity after
        ' the snap search must come from this call's search.
        SplitFirstEntity = Nothing
        SplitSecondEntity = Nothing
        SplitPolylineEdge1 = 0
        SplitPolylineEdge2 = 0
        ' Keeps the entity's own colour, since the preview may draw it in another colour.
        SplitEntityRealColor = ent1.Color
        searchPt = Nothing

        AllSnapPt = Nothing
        SplitPoint = Nothing

        ' Intersection snaps take priority. Nearest is tried only when the intersection search
        ' returns no points at all; if it returns points but leaves SplitPoint Nothing, the method
        ' returns without trying Nearest.
        SplitSnapType = objectSnapType.Intersection '交点

        GetSnapPoints(SplitSnapType, Me.mouseLocation, searchPt, AllSnapPt, False)

        If AllSnapPt IsNot Nothing Then
            If SplitPoint IsNot Nothing Then
                If bEntity Then
                    HighlightSplitLines()
                    Return
                End If
            Else
                Return
            End If
        Else
            SplitSnapType = objectSnapType.Nearest '最近点
            GetSnapPoints(SplitSnapType, Me.mouseLocation, searchPt, AllSnapPt, False)

            If AllSnapPt IsNot Nothing Then
                If SplitPoint IsNot Nothing Then
                    If bEntity Then
                        HighlightSplitLines()
                        Return
                    End If

                Else
                    Return
                End If
            Else
                Return
            End If
        End If

        ' Commit path: the selection is cleared and an undo snapshot is pushed before any entity
        ' changes.
        Entities.ClearSelection()
        PushUndo()
        If SplitFirstEntity IsNot Nothing Then
            ' The entities split are the ones the snap search stored, which may be one or two, as
            ' at an intersection. The entity picked as ent1 is not split directly.
            rit = SplitEntity(SplitFirstEntity, SplitPoint, SplitPolylineEdge1)
        End If
        If SplitSecondEntity IsNot Nothing Then
            ret = SplitEntity(SplitSecondEntity, SplitPoint, SplitPolylineEdge2)
        End If
        ' Each original is removed only when its own split reported success, and only after both
        ' splits have run.
        If rit Then Entities.Remove(SplitFirstEntity)
        If ret Then Entities.Remove(SplitSecondEntity)
        bIsChanged = True

        Invalidate()
        ' Records the state after the split; together with the PushUndo above, it brackets the
        ' change for undo.
        PushLast()
        SplitFirstEntity = Nothing
        SplitSecondEntity = Nothing

        Exit Sub
' On an error, the message is shown and execution resumes after the failing statement, so the
' remaining steps of the split still run.
ErrHandler:
        Call ShowErrorMessage(Err.Description, "Sub DoSplit", "DraftingViewportLayout.vb")
        Resume Next
    End Sub

#End Region

End Class

End Namespace
