' Builds a fillet arc of a given radius between exactly two selected lines, arcs or circles on the
' current layer. For line and arc pairs, the selected originals are replaced by trimmed copies
' plus the new arc; for two circles, only the arc is added. The method records one undo snapshot,
' sets bPauseUndo while it edits, and puts the saved flag back on every way out. All geometry is
' worked out on points mapped through GetWorkingPlanePoint, with oMath and oGeometry supplying
' distances, angles, polar points and intersections. Results are mapped back with
' GetRealPlanePoint or GetRealPlaneLine before AddAndRefresh puts them on the current layer and
' colour.
Imports devDept.Eyeshot
Imports devDept.Eyeshot.Entities
Imports devDept.Geometry

Namespace DraftingViewportLayoutNameSpace
Friend Partial Class DraftingViewportLayout
    Inherits devDept.Eyeshot.ViewportLayout

    ''' <summary>
    ''' Takes the requested fillet radius in working-plane units and reads everything else from the
    ''' current selection. The types of the two picked entities choose the branch, and a pair with
    ''' no branch of its own leaves the drawing as DoFillet left it.
    ''' </summary>
    Private Sub DoArcFilletTwoEntities(ByVal ArcFilletRadius As Double)
        Dim i As Integer
        Dim Points(1) As Point3D
        Dim Points2(1) As Point3D
        Dim Points3(1) As Point3D
        Dim PointInt As Point3D = Nothing
        Dim Point1 As Point3D = Nothing
        Dim Point2 As Point3D = Nothing
        Dim Point3 As Point3D = Nothing
        Dim PointAux As Point3D = Nothing
        Dim PolyLine As devDept.Eyeshot.Entities.Line
        Dim Arc As devDept.Eyeshot.Entities.Arc
        Dim X() As Double = Nothing
        Dim Y() As Double = Nothing
        Dim Z() As Double = Nothing
        Dim XA() As Double = Nothing
        Dim YA() As Double = Nothing
        Dim ZA() As Double = Nothing
        Dim Radius As Single
        Dim AuxBoolean As Boolean
        Dim CheckEntitiesTypes() As Entity
        Dim PLine1 As devDept.Eyeshot.Entities.Line
        Dim PLine2 As devDept.Eyeshot.Entities.Line
        Dim Arc1 As devDept.Eyeshot.Entities.Arc
        Dim Arc2 As devDept.Eyeshot.Entities.Arc
        Dim Center1 As Point3D = New Point3D
        Dim RealRadius1 As Double
        Dim Center2 As Point3D = New Point3D
        Dim RealRadius2 As Double
        Dim X1() As Double = Nothing
        Dim Y1() As Double = Nothing
        Dim L1 As Double
        Dim L2 As Double
        Dim AuxX2 As Double
        Dim AuxY2 As Double
        ' With On Error Resume Next a failing call just moves on to the next statement. The
        ' Err.Number tests before DeleteSelectedEntities are what keep the originals in place when
        ' adding a replacement raised an error.
        On Error Resume Next
        i = 0
        ' Slot 0 of CheckEntitiesTypes is never filled. The picked entities go to slots 1 and 2,
        ' so i serves as both the count and the index.
        ReDim CheckEntitiesTypes(i)
        ' The undo snapshot is taken before DoFillet or any other edit runs, so one undo step
        ' covers the whole fillet.
        PushUndo() ' ADD TO UNDO BUFFER
        Dim AuxX As Double
        Dim AuxY As Double
        Dim Index As Integer
        Dim Pline As EntityList
        Dim Circle1 As devDept.Eyeshot.Entities.Circle
        Dim Circle2 As devDept.Eyeshot.Entities.Circle
        ' The caller's bPauseUndo value is kept in TmpbPauseUndo and must be written back before
        ' each Exit Sub and at the end, or undo recording would stay paused after this call.
        Dim TmpbPauseUndo As Boolean = bPauseUndo
        bPauseUndo = True
        ' DoFillet(True) runs on every call, before the radius is checked. With a radius of zero
        ' it is the only effect and the method returns at once.
        DoFillet(True)
        If ArcFilletRadius = 0 Then
            bPauseUndo = TmpbPauseUndo
            Exit Sub
        End If
        ' Counts selected lines, arcs and circles on the current layer in entity order. On a third
        ' match the loop stops with i = 3, so the fillet only proceeds when exactly two entities
        ' qualify; other types and other layers are not counted.
        For j As Integer = 0 To Entities.Count - 1
            If Entities(j).Selected And GetLayerName(Entities(j)) = m_CurrentLayer Then
                If TypeOf Entities(j) Is Line Or TypeOf Entities(j) Is Arc Or TypeOf Entities(j) Is devDept.Eyeshot.Entities.Circle Then
                    i = i + 1
                    If i <= 2 Then
                        ReDim Preserve CheckEntitiesTypes(i)
                        CheckEntitiesTypes(i) = Entities(j)
                    Else
                        Exit For
                    End If
                End If
            End If
        Next j
        If i = 2 Then
            ' Clears any error left from the setup calls, so the later Err.Number tests only see
            ' failures raised while building this fillet.
            Err.Clear()
            If TypeOf CheckEntitiesTypes(1) Is Line And TypeOf CheckEntitiesTypes(2) Is Line Then
                AuxBoolean = False
                PLine1 = CType(CheckEntitiesTypes(1), Line)
                Points(0) = GetWorkingPlanePoint(PLine1.StartPoint)
                Points(1) = GetWorkingPlanePoint(PLine1.EndPoint)
                PLine2 = CType(CheckEntitiesTypes(2), Line)
                Points2(0) = GetWorkingPlanePoint(PLine2.StartPoint)
                Points2(1) = GetWorkingPlanePoint(PLine2.EndPoint)
                ' The two lines must meet at a point where one end of each lies. The intersection
                ' is compared with all four pairings of end points below, and any other case, such
                ' as a crossing in mid-span, ends the method.
                PointInt = GetIntersectionPoint(Points(0), Points(1), Points2(0), Points2(1))
                If PointInt IsNot Nothing Then
                    ' X, Y and Z are 1-based three-point paths: index 1 is the far end of the
                    ' first line, 2 the corner and 3 the far end of the second. Index 0 stays
                    ' unused, and Z(1) and Z(3) stay zero from the ReDim.
                    ReDim X(3)
                    ReDim Y(3)
                    ReDim Z(3)
                    X(2) = PointInt.X
                    Y(2) = PointInt.Y
                    Z(2) = PointInt.Z
                    ' Each arm matches the end of each line that touches the corner; the opposite
                    ' ends become path points 1 and 3.
                    If SamePoint3D(PointInt, Points(0)) And SamePoint3D(PointInt, Points2(0)) Then
                        X(1) = Points(1).X
                        Y(1) = Points(1).Y
                        X(3) = Points2(1).X
                        Y(3) = Points2(1).Y
                    ElseIf SamePoint3D(PointInt, Points(1)) And SamePoint3D(PointInt, Points2(0)) Then
                        X(1) = Points(0).X
                        Y(1) = Points(0).Y
                        X(3) = Points2(1).X
                        Y(3) = Points2(1).Y
                    ElseIf SamePoint3D(PointInt, Points(0)) And SamePoint3D(PointInt, Points2(1)) Then
                        X(1) = Points(1).X
                        Y(1) = Points(1).Y
                        X(3) = Points2(0).X
                        Y(3) = Points2(0).Y
                    ElseIf SamePoint3D(PointInt, Points(1)) And SamePoint3D(PointInt, Points2(1)) Then
                        X(1) = Points(0).X
                        Y(1) = Points(0).Y
                        X(3) = Points2(0).X
                        Y(3) = Points2(0).Y
                    Else
                        bPauseUndo = TmpbPauseUndo
                        Exit Sub
                    End If
                    ' The fillet radius is clamped to the shorter leg so it cannot run past either
                    ' far end. For legs of 10 and 4 and a request of 6, Radius becomes 4 and so
                    ' does ArcFilletRadius.
                    oMath.Distance(X(1), Y(1), X(2), Y(2), L1)
                    oMath.Distance(X(2), Y(2), X(3), Y(3), L2)
                    Radius = L1
                    If Radius > L2 Then Radius = L2
                    If ArcFilletRadius > Radius Then ArcFilletRadius = Radius
                    ' RoundAngle fills XA, YA and ZA with the rounded path and sets AuxBoolean. A
                    ' False return ends the method with only DoFillet's effect left.
                    If Not oMath.RoundAngle(ArcFilletRadius, X, Y, Z, XA, YA, ZA, AuxBoolean) Then
                        bPauseUndo = TmpbPauseUndo
                        Exit Sub
                    End If
                    ' The results are read as follows: XA(1) to XA(2) is the trimmed first leg and
                    ' XA(3) to XA(5) the trimmed second leg. XA(4) is passed first to the Arc
                    ' constructor, in the place the later branches give to a centre. AuxBoolean
                    ' only decides whether the arc's end points come as XA(2), XA(3) or the
                    ' reverse, which flips its direction.
                    If AuxBoolean Then
                        PolyLine = New Line(New Point3D(XA(1), YA(1), ZA(1)), New Point3D(XA(2), YA(2), ZA(2)))
                        ' Lines are built in working-plane coordinates and mapped back as a whole
                        ' with GetRealPlaneLine, while arcs are built from points mapped back one
                        ' by one.
                        AddAndRefresh(GetRealPlaneLine(PolyLine), m_CurrentLayer, m_CurrentColor)
                        Arc = New devDept.Eyeshot.Entities.Arc(GetRealPlanePoint(New Point3D(XA(4), YA(4), ZA(4))), GetRealPlanePoint(New Point3D(XA(2), YA(2), ZA(2))), GetRealPlanePoint(New Point3D(XA(3), YA(3), ZA(3))))
                        Arc.Regen(0.01)
                        If Not Arc Is Nothing Then AddAndRefresh(Arc, m_CurrentLayer, m_CurrentColor)
                        PolyLine = New Line(New Point3D(XA(3), YA(3), ZA(3)), New Point3D(XA(5), YA(5), ZA(5)))
                        AddAndRefresh(GetRealPlaneLine(PolyLine), m_CurrentLayer, m_CurrentColor)
                    Else
                        PolyLine = New Line(New Point3D(XA(1), YA(1), ZA(1)), New Point3D(XA(2), YA(2), ZA(2)))
                        AddAndRefresh(GetRealPlaneLine(PolyLine), m_CurrentLayer, m_CurrentColor)
                        Arc = New devDept.Eyeshot.Entities.Arc(GetRealPlanePoint(New Point3D(XA(4), YA(4), ZA(4))), GetRealPlanePoint(New Point3D(XA(3), YA(3), ZA(3))), GetRealPlanePoint(New Point3D(XA(2), YA(2), ZA(2))))
                        Arc.Regen(0.01)
                        If Not Arc Is Nothing Then AddAndRefresh(Arc, m_CurrentLayer, m_CurrentColor)
                        PolyLine = New Line(New Point3D(XA(3), YA(3), ZA(3)), New Point3D(XA(5), YA(5), ZA(5)))
                        AddAndRefresh(GetRealPlaneLine(PolyLine), m_CurrentLayer, m_CurrentColor)
                    End If
                    ' The selected originals are removed only after their replacements were added
                    ' without an error.
                    If Err.Number = 0 Then DeleteSelectedEntities()
                    Me.Invalidate()
                End If
            Else
                If TypeOf CheckEntitiesTypes(1) Is Line And TypeOf CheckEntitiesTypes(2) Is Arc Or _
                   TypeOf CheckEntitiesTypes(1) Is Arc And TypeOf CheckEntitiesTypes(2) Is Line Then
                    ' Puts the pair in a fixed order, with the line in slot 1 and the arc in slot
                    ' 2, so one code path serves both selection orders.
                    If TypeOf CheckEntitiesTypes(1) Is Arc And TypeOf CheckEntitiesTypes(2) Is Line Then Swap(CheckEntitiesTypes(1), CheckEntitiesTypes(2))
                    AuxBoolean = False
                    PLine1 = CType(CheckEntitiesTypes(1), Line)
                    Points(0) = GetWorkingPlanePoint(PLine1.StartPoint)
                    Points(1) = GetWorkingPlanePoint(PLine1.EndPoint)
                    Arc2 = CType(CheckEntitiesTypes(2), devDept.Eyeshot.Entities.Arc)
                    Points2(0) = GetWorkingPlanePoint(Arc2.StartPoint)
                    Points2(1) = GetWorkingPlanePoint(Arc2.EndPoint)
                    ' The corner is a shared end point if there is one. Otherwise
                    ' GetIntersectionPoint is given the arc's two end points, so it works with the
                    ' arc's chord rather than its curve.
                    If SamePoint3D(Points(0), Points2(0)) Or SamePoint3D(Points(0), Points2(1)) Then
                        PointInt = Points(0)
                    ElseIf SamePoint3D(Points(1), Points2(0)) Or SamePoint3D(Points(1), Points2(1)) Then
                        PointInt = Points(1)
                    Else
                        PointInt = GetIntersectionPoint(Points(0), Points(1), Points2(0), Points2(1))
                    End If
                    If PointInt IsNot Nothing Then
                        Center2 = GetWorkingPlanePoint(Arc2.Center)
                        RealRadius2 = Arc2.Radius
                        ' AuxX, AuxY becomes the foot of the perpendicular from the arc centre to
                        ' the line, and L1 becomes the centre's distance d from the line.
                        oMath.VertFromPointToLine(Center2.X, Center2.Y, Points(0).X, Points(0).Y, Points(1).X, Points(1).Y, AuxX, AuxY)
                        oMath.Distance(Center2.X, Center2.Y, AuxX, AuxY, L1)
                        ' L1 becomes the offset used to place the fillet centre r away from the
                        ' line: r - d when the arc's midpoint lies on the centre's side of the
                        ' line, and r + d otherwise. AuxBoolean records the second case.
                        If oMath.PointsAtSameSide(Center2.X, Center2.Y, GetWorkingPlanePoint(Arc2.MidPoint).X, GetWorkingPlanePoint(Arc2.MidPoint).Y, Points(0).X, Points(0).Y, _
                                                  Points(1).X, Points(1).Y) Then
                            L1 = ArcFilletRadius - L1
                        Else
                            L1 = ArcFilletRadius + L1
                            AuxBoolean = True
                        End If
                        ' A fillet fits only when R - r exceeds that offset; Pythagoras then gives
                        ' how far along the line the fillet's tangent point lies from the foot.
                        ' Example: R = 10, r = 2, d = 3 with the midpoint on the far side gives L1
                        ' = 5 and sqrt(64 - 25) ≈ 6.24. If R - r were 5 or less, nothing past
                        ' DoFillet would happen.
                        If RealRadius2 - ArcFilletRadius > L1 Then
                            L1 = Math.Sqrt((RealRadius2 - ArcFilletRadius) ^ 2 - L1 ^ 2)
                            ' Steps that distance from the foot along the line, in the direction
                            ' LineInclination gives from the corner to the foot; PointAux is the
                            ' resulting tangent point on the line.
                            oMath.LineInclination(PointInt.X, PointInt.Y, AuxX, AuxY, L2)
                            oMath.PolarPoint(AuxX, AuxY, L1, L2, AuxX2, AuxY2)
                            PointAux = New Point3D(AuxX2, AuxY2, 0)
                            ' Turning that direction by -90 degrees and stepping r from the
                            ' tangent point gives a candidate fillet centre in AuxX, AuxY.
                            L2 = L2 - 90
                            oMath.PolarPoint(AuxX2, AuxY2, ArcFilletRadius, L2, AuxX, AuxY)
                            ' Verifica o lado do ponto
                            If oMath.PointsAtSameSide(Center2.X, Center2.Y, AuxX, AuxY, Points(0).X, Points(0).Y, _
                                                      Points(1).X, Points(1).Y) = AuxBoolean Then
                                ' If the candidate falls on the side of the line matching
                                ' AuxBoolean, the opposite normal (L2 + 180) is used instead. From
                                ' here on, AuxBoolean records whether that flip happened.
                                L2 = L2 + 180
                                oMath.PolarPoint(AuxX2, AuxY2, ArcFilletRadius, L2, AuxX, AuxY)
                                AuxBoolean = True
                            Else
                                AuxBoolean = False
                            End If
                            ' Point2 is the fillet centre. Point3 is the point at full radius R
                            ' from the arc centre, in the direction LineInclination gives from the
                            ' fillet centre to the arc centre, and it serves as the tangent point
                            ' on the arc.
                            Point2 = New Point3D(AuxX, AuxY, 0)
                            oMath.LineInclination(AuxX, AuxY, Center2.X, Center2.Y, L2)
                            oMath.PolarPoint(Center2.X, Center2.Y, RealRadius2, L2, AuxX, AuxY)
                            Point3 = New Point3D(AuxX, AuxY, 0)
                            ' On a flip, the two tangent points trade places. This reverses the
                            ' new arc's direction, and it also means that in the trimming below
                            ' Point3 holds the line-side point and PointAux the arc-side point.
                            If AuxBoolean Then
                                Swap(Point3, PointAux)
                            End If
                            ' The fillet arc is built with its centre first, then the two tangent
                            ' points in the order left by the swap above.
                            Arc = New devDept.Eyeshot.Entities.Arc(GetRealPlanePoint(Point2), GetRealPlanePoint(Point3), GetRealPlanePoint(PointAux))
                            If Not Arc Is Nothing Then
                                Arc.Regen(0.01)
                                AddAndRefresh(Arc, m_CurrentLayer, m_CurrentColor)
                                ' Makes Points(0) the line's far end, away from the corner, so the
                                ' trimmed line always runs from there to a tangent point.
                                If SamePoint3D(PointInt, Points(0)) Then Swap(Points(0), Points(1))
                                ' Tira o arco original
                                If oMath.PointsAtSameSide(Center2.X, Center2.Y, GetWorkingPlanePoint(Arc2.MidPoint).X, GetWorkingPlanePoint(Arc2.MidPoint).Y, Points(0).X, Points(0).Y, _
                                                          Points(1).X, Points(1).Y) Then
                                    ' The trimmed line ends at the line-side tangent point. The
                                    ' remaining piece of the original arc runs either from that
                                    ' tangent point to the arc's end point or from its start point
                                    ' to the tangent point, chosen by AuxBoolean.
                                    If AuxBoolean Then
                                        PolyLine = New Line(GetRealPlanePoint(Points(0)), GetRealPlanePoint(Point3))
                                        AddAndRefresh(PolyLine, m_CurrentLayer, m_CurrentColor)
                                        Arc = New devDept.Eyeshot.Entities.Arc(GetRealPlanePoint(Center2), GetRealPlanePoint(PointAux), GetRealPlanePoint(Points2(1)))
                                        Arc.Regen(0.01)
                                        If Not Arc Is Nothing Then AddAndRefresh(Arc, m_CurrentLayer, m_CurrentColor)
                                    Else
                                        PolyLine = New Line(GetRealPlanePoint(Points(0)), GetRealPlanePoint(PointAux))
                                        AddAndRefresh(PolyLine, m_CurrentLayer, m_CurrentColor)
                                        Arc = New devDept.Eyeshot.Entities.Arc(GetRealPlanePoint(Center2), GetRealPlanePoint(Points2(0)), GetRealPlanePoint(Point3))
                                        Arc.Regen(0.01)
                                        If Not Arc Is Nothing Then AddAndRefresh(Arc, m_CurrentLayer, m_CurrentColor)
                                    End If
                                Else
                                    If AuxBoolean Then
                                        PolyLine = New Line(GetRealPlanePoint(Points(0)), GetRealPlanePoint(Point3))
                                        AddAndRefresh(PolyLine, m_CurrentLayer, m_CurrentColor)
                                        Arc = New devDept.Eyeshot.Entities.Arc(GetRealPlanePoint(Center2), GetRealPlanePoint(PointAux), GetRealPlanePoint(Points2(1)))
                                        Arc.Regen(0.01)
                                        If Not Arc Is Nothing Then AddAndRefresh(Arc, m_CurrentLayer, m_CurrentColor)
                                    Else
                                        PolyLine = New Line(GetRealPlanePoint(Points(0)), GetRealPlanePoint(PointAux))
                                        AddAndRefresh(PolyLine, m_CurrentLayer, m_CurrentColor)
                                        Arc = New devDept.Eyeshot.Entities.Arc(GetRealPlanePoint(Center2), GetRealPlanePoint(Points2(0)), GetRealPlanePoint(Point3))
                                        Arc.Regen(0.01)
                                        If Not Arc Is Nothing Then AddAndRefresh(Arc, m_CurrentLayer, m_CurrentColor)
                                    End If
                                End If
                                ' As in the line-line case, the originals are deleted only if no
                                ' error was raised while their replacements were added.
                                If Err.Number = 0 Then DeleteSelectedEntities()
                                Me.Invalidate()
                            End If
                        End If
                    End If
                Else
                    If TypeOf CheckEntitiesTypes(1) Is Arc And TypeOf CheckEntitiesTypes(2) Is Arc Then
                        AuxBoolean = False
                        Arc1 = CType(CheckEntitiesTypes(1), devDept.Eyeshot.Entities.Arc)
                        Points(0) = GetWorkingPlanePoint(Arc1.StartPoint)
                        Points(1) = GetWorkingPlanePoint(Arc1.EndPoint)
                        Arc2 = CType(CheckEntitiesTypes(2), devDept.Eyeshot.Entities.Arc)
                        Points2(0) = GetWorkingPlanePoint(Arc2.StartPoint)
                        Points2(1) = GetWorkingPlanePoint(Arc2.EndPoint)
                        ' The corner is again a shared end point or, failing that, the crossing of
                        ' the two chords. It is used to pick the far ends and to choose between
                        ' two candidate centres.
                        If SamePoint3D(Points(0), Points2(0)) Or SamePoint3D(Points(0), Points2(1)) Then
                            PointInt = Points(0)
                        ElseIf SamePoint3D(Points(1), Points2(0)) Or SamePoint3D(Points(1), Points2(1)) Then
                            PointInt = Points(1)
                        Else
                            PointInt = GetIntersectionPoint(Points(0), Points(1), Points2(0), Points2(1))
                        End If
                        ' Points3 collects the end of each arc that lies away from the corner:
                        ' Points3(0) from the first arc and Points3(1) from the second.
                        If Not SamePoint3D(PointInt, Points(0)) Then
                            Points3(0) = Points(0)
                        Else
                            Points3(0) = Points(1)
                        End If
                        If Not SamePoint3D(PointInt, Points2(0)) Then
                            Points3(1) = Points2(0)
                        Else
                            Points3(1) = Points2(1)
                        End If
                        If PointInt IsNot Nothing Then
                            Center1 = GetWorkingPlanePoint(Arc1.Center)
                            Center2 = GetWorkingPlanePoint(Arc2.Center)
                            RealRadius1 = Arc1.Radius
                            RealRadius2 = Arc2.Radius
                            ' A fillet radius larger than either arc's radius would give a
                            ' negative offset radius below, so such a request ends the method.
                            If ArcFilletRadius > RealRadius1 Or ArcFilletRadius > RealRadius2 Then
                                bPauseUndo = TmpbPauseUndo
                                Exit Sub
                            End If
                            ' The fillet centre lies r inside both arcs, so it is sought where the
                            ' circles shrunk by r meet. For radii 10 and 8 and r = 2, those are
                            ' circles of 8 and 6 about the same centres. No meeting point ends the
                            ' method; with two, the one nearer the corner is used.
                            Index = oGeometry.EllipseToEllipseIntersection(Center1.X, Center1.Y, RealRadius1 - ArcFilletRadius, RealRadius1 - ArcFilletRadius, 0, Center2.X, Center2.Y, RealRadius2 - ArcFilletRadius, RealRadius2 - ArcFilletRadius, 0, X1, Y1)
                            If Index = 0 Then
                                bPauseUndo = TmpbPauseUndo
                                Exit Sub
                            End If
                            If Index = 2 Then
                                oMath.Distance(PointInt.X, PointInt.Y, X1(1), Y1(1), L1)
                                oMath.Distance(PointInt.X, PointInt.Y, X1(2), Y1(2), L2)
                                If L1 < L2 Then
                                    AuxX = X1(1)
                                    AuxY = Y1(1)
                                Else
                                    AuxX = X1(2)
                                    AuxY = Y1(2)
                                End If
                            Else
                                AuxX = X1(1)
                                AuxY = Y1(1)
                            End If
                            ' Builds a temporary EntityList of working-plane copies of both arcs
                            ' plus the chord joining their far ends, all marked selected. It is
                            ' never added to the drawing; it only serves as the list handed to
                            ' PointInEntitiesList, whose True result is required before anything
                            ' is drawn.
                            Pline = New EntityList
                            Arc = New devDept.Eyeshot.Entities.Arc(GetWorkingPlanePoint(Arc1.Center), Points(0), Points(1))
                            Arc.Regen(0.01)
                            Arc.Selected = True
                            Pline.Add(Arc)
                            Arc = New devDept.Eyeshot.Entities.Arc(GetWorkingPlanePoint(Arc2.Center), Points2(0), Points2(1))
                            Arc.Regen(0.01)
                            Arc.Selected = True
                            Pline.Add(Arc)
                            PolyLine = New Line(Points3(0), Points3(1))
                            PolyLine.Selected = True
                            Pline.Add(PolyLine)
                            If PointInEntitiesList(Pline, AuxX, AuxY) Then
                                ' Point1 is the fillet centre. Point2 and Point3 are the points at
                                ' full radius on each arc's circle, in the direction from the
                                ' fillet centre toward that arc's centre, and they serve as the
                                ' tangent points.
                                Point1 = New Point3D(AuxX, AuxY, 0)
                                oMath.LineInclination(AuxX, AuxY, Center1.X, Center1.Y, L2)
                                oMath.PolarPoint(Center1.X, Center1.Y, RealRadius1, L2, AuxX2, AuxY2)
                                Point2 = New Point3D(AuxX2, AuxY2, 0)
                                oMath.LineInclination(AuxX, AuxY, Center2.X, Center2.Y, L2)
                                oMath.PolarPoint(Center2.X, Center2.Y, RealRadius2, L2, AuxX2, AuxY2)
                                Point3 = New Point3D(AuxX2, AuxY2, 0)
                                ' A trial arc from Point3 to Point2 is measured first. If it is
                                ' longer than π r, more than half a circle of the fillet radius
                                ' (about 6.28 for r = 2), the arc is rebuilt with its end points
                                ' swapped, so the shorter way round is kept.
                                Arc = New devDept.Eyeshot.Entities.Arc(GetRealPlanePoint(Point1), GetRealPlanePoint(Point3), GetRealPlanePoint(Point2))
                                Arc.Regen(0.01)
                                If Arc.Length() > Pi * ArcFilletRadius Then
                                    AuxBoolean = True
                                Else
                                    AuxBoolean = False
                                End If
                                If AuxBoolean Then
                                    Arc = New devDept.Eyeshot.Entities.Arc(GetRealPlanePoint(Point1), GetRealPlanePoint(Point2), GetRealPlanePoint(Point3))
                                    If Not Arc Is Nothing Then
                                        Arc.Regen(0.01)
                                        AddAndRefresh(Arc, m_CurrentLayer, m_CurrentColor)
                                        ' Tira o arco original
                                        Arc = New devDept.Eyeshot.Entities.Arc(GetRealPlanePoint(Center1), GetRealPlanePoint(Points3(0)), GetRealPlanePoint(Point2))
                                        Arc.Regen(0.01)
                                        If Not Arc Is Nothing Then AddAndRefresh(Arc, m_CurrentLayer, m_CurrentColor)
                                        Arc = New devDept.Eyeshot.Entities.Arc(GetRealPlanePoint(Center2), GetRealPlanePoint(Point3), GetRealPlanePoint(Points3(1)))
                                        Arc.Regen(0.01)
                                        If Not Arc Is Nothing Then AddAndRefresh(Arc, m_CurrentLayer, m_CurrentColor)
                                        If Err.Number = 0 Then DeleteSelectedEntities()
                                        Me.Invalidate()
                                    End If ' If Not Arc Is Nothing Then
                                Else
                                    Arc = New devDept.Eyeshot.Entities.Arc(GetRealPlanePoint(Point1), GetRealPlanePoint(Point3), GetRealPlanePoint(Point2))
                                    If Not Arc Is Nothing Then
                                        Arc.Regen(0.01)
                                        AddAndRefresh(Arc, m_CurrentLayer, m_CurrentColor)
                                        ' Tira o arco original
                                        Arc = New devDept.Eyeshot.Entities.Arc(GetRealPlanePoint(Center1), GetRealPlanePoint(Point2), GetRealPlanePoint(Points3(0)))
                                        Arc.Regen(0.01)
                                        If Not Arc Is Nothing Then AddAndRefresh(Arc, m_CurrentLayer, m_CurrentColor)
                                        Arc = New devDept.Eyeshot.Entities.Arc(GetRealPlanePoint(Center2), GetRealPlanePoint(Points3(1)), GetRealPlanePoint(Point3))
                                        Arc.Regen(0.01)
                                        If Not Arc Is Nothing Then AddAndRefresh(Arc, m_CurrentLayer, m_CurrentColor)
                                        If Err.Number = 0 Then DeleteSelectedEntities()
                                        Me.Invalidate()
                                    End If ' If Not Arc Is Nothing Then
                                End If ' If AuxBoolean Then
                            End If ' If PointInEntitiesList(Pline, AuxX, AuxY) Then
                        End If ' PointInt IsNot Nothing
                    Else
                        If TypeOf CheckEntitiesTypes(1) Is devDept.Eyeshot.Entities.Circle And TypeOf CheckEntitiesTypes(2) Is devDept.Eyeshot.Entities.Circle Then
                            ' With no corner to go by, the working-plane point of the last click
                            ' picks between the two possible fillet centres.
                            PointInt = GetWorkingPlanePoint(LastClick)
                            If PointInt IsNot Nothing Then
                                Circle1 = CType(CheckEntitiesTypes(1), devDept.Eyeshot.Entities.Circle)
                                Circle2 = CType(CheckEntitiesTypes(2), devDept.Eyeshot.Entities.Circle)
                                Center1 = GetWorkingPlanePoint(Circle1.Center)
                                Center2 = GetWorkingPlanePoint(Circle2.Center)
                                RealRadius1 = Circle1.Radius
                                RealRadius2 = Circle2.Radius
                                Index = oGeometry.EllipseToEllipseIntersection(Center1.X, Center1.Y, RealRadius1, RealRadius1, 0, Center2.X, Center2.Y, RealRadius2, RealRadius2, 0, X1, Y1)
                                ' Only circles that do not meet get a fillet: if the first
                                ' intersection call finds any point, this branch does nothing
                                ' further.
                                If Index = 0 Then
                                    ' Here the fillet sits outside both circles, so its centre is
                                    ' where the circles grown by r meet. Example: centres 10
                                    ' apart, radii 3 and 4, r = 2; the originals miss (3 + 4 <
                                    ' 10), but the grown circles of 5 and 6 reach 11 and meet
                                    ' twice, and the meeting point nearer the click is used.
                                    Index = oGeometry.EllipseToEllipseIntersection(Center1.X, Center1.Y, RealRadius1 + ArcFilletRadius, RealRadius1 + ArcFilletRadius, 0, Center2.X, Center2.Y, RealRadius2 + ArcFilletRadius, RealRadius2 + ArcFilletRadius, 0, X1, Y1)
                                    If Index = 0 Then
                                        bPauseUndo = TmpbPauseUndo
                                        Exit Sub
                                    End If
                                    If Index = 2 Then
                                        oMath.Distance(PointInt.X, PointInt.Y, X1(1), Y1(1), L1)
                                        oMath.Distance(PointInt.X, PointInt.Y, X1(2), Y1(2), L2)
                                        If L1 < L2 Then
                                            AuxX = X1(1)
                                            AuxY = Y1(1)
                                        Else
                                            AuxX = X1(2)
                                            AuxY = Y1(2)
                                        End If
                                    Else
                                        AuxX = X1(1)
                                        AuxY = Y1(1)
                                    End If
                                    Point1 = New Point3D(AuxX, AuxY, 0)
                                    oMath.LineInclination(AuxX, AuxY, Center1.X, Center1.Y, L2)
                                    oMath.PolarPoint(Center1.X, Center1.Y, RealRadius1, L2, AuxX2, AuxY2)
                                    Point2 = New Point3D(AuxX2, AuxY2, 0)
                                    oMath.LineInclination(AuxX, AuxY, Center2.X, Center2.Y, L2)
                                    oMath.PolarPoint(Center2.X, Center2.Y, RealRadius2, L2, AuxX2, AuxY2)
                                    Point3 = New Point3D(AuxX2, AuxY2, 0)
                                    ' This is the same half-circle test as for two arcs, with the
                                    ' order reversed: the first try runs from Point2 to Point3,
                                    ' and an arc longer than π r is rebuilt from Point3 to Point2.
                                    Arc = New devDept.Eyeshot.Entities.Arc(GetRealPlanePoint(Point1), GetRealPlanePoint(Point2), GetRealPlanePoint(Point3))
                                    If Not Arc Is Nothing Then
                                        Arc.Regen(0.01)
                                        If Arc.Length() > Pi * ArcFilletRadius Then
                                            Arc = New devDept.Eyeshot.Entities.Arc(GetRealPlanePoint(Point1), GetRealPlanePoint(Point3), GetRealPlanePoint(Point2))
                                        End If
                                        If Not Arc Is Nothing Then
                                            Arc.Regen(0.01)
                                            ' Circles are not trimmed: the arc is added, the
                                            ' selection is cleared, and DeleteSelectedEntities is
                                            ' not called, so both circles stay in the drawing.
                                            AddAndRefresh(Arc, m_CurrentLayer, m_CurrentColor)
                                            Entities.ClearSelection()
                                            Me.Invalidate()
                                        End If
                                    End If
                                End If
                            End If
                        Else
                            If TypeOf CheckEntitiesTypes(1) Is Line And TypeOf CheckEntitiesTypes(2) Is devDept.Eyeshot.Entities.Circle Or _
                                TypeOf CheckEntitiesTypes(1) Is devDept.Eyeshot.Entities.Circle And TypeOf CheckEntitiesTypes(2) Is Line Then
                                If TypeOf CheckEntitiesTypes(1) Is devDept.Eyeshot.Entities.Circle And TypeOf CheckEntitiesTypes(2) Is Line Then Swap(CheckEntitiesTypes(1), CheckEntitiesTypes(2))
                                PointInt = GetWorkingPlanePoint(LastClick)
                                If PointInt IsNot Nothing Then
                                    PLine1 = CType(CheckEntitiesTypes(1), Line)
                                    Points(0) = GetWorkingPlanePoint(PLine1.StartPoint)
                                    Points(1) = GetWorkingPlanePoint(PLine1.EndPoint)
                                    PointAux = GetWorkingPlanePoint(PLine1.MidPoint)
                                    Circle2 = CType(CheckEntitiesTypes(2), devDept.Eyeshot.Entities.Circle)
                                    Center2 = GetWorkingPlanePoint(Circle2.Center)
                                    RealRadius2 = Circle2.Radius
                                    Index = oGeometry.LineToEllipseIntersection(Points(0).X, Points(0).Y, Points(1).X, Points(1).Y, _
                                                                            Center2.X, Center2.Y, RealRadius2, RealRadius2, 0, False, X1, Y1)
                                    If Index = 0 Then
                                        bPauseUndo = TmpbPauseUndo
                                        Exit Sub
                                    End If
                                    If Index = 2 Then
                                        oMath.Distance(PointAux.X, PointAux.Y, X1(1), Y1(1), L1)
                                        oMath.Distance(PointAux.X, PointAux.Y, X1(2), Y1(2), L2)
                                        If L1 < L2 Then
                                            AuxX = X1(1)
                                            AuxY = Y1(1)
                                        Else
                                            AuxX = X1(2)
                                            AuxY = Y1(2)
                                        End If
                                    Else
                                        AuxX = X1(1)
                                        AuxY = Y1(1)
                                    End If
                                    oMath.Distance(AuxX, AuxY, Points(0).X, Points(0).Y, L1)
                                    oMath.Distance(AuxX, AuxY, Points(1).X, Points(1).Y, L2)
                                    If L1 < L2 Then
                                        PolyLine = New Line(GetRealPlanePoint(Points(1)), GetRealPlanePoint(New Point3D(AuxX, AuxY, 0)))
                                    Else
                                        PolyLine = New Line(GetRealPlanePoint(Points(0)), GetRealPlanePoint(New Point3D(AuxX, AuxY, 0)))
                                    End If
                                End If
                            End If
                        End If
                    End If ' TypeOf CheckEntitiesTypes(1) Is Arc And TypeOf CheckEntitiesTypes(2) Is Arc
                End If ' TypeOf CheckEntitiesTypes(1) Is Arc And TypeOf CheckEntitiesTypes(2) Is Line Or...
            End If
        End If ' If I = 2 Then
        ' Every path that did not exit early ends here, including a selection of other than two
        ' entities or a pair with no branch, and the saved undo pause flag is put back.
        bPauseUndo = TmpbPauseUndo
    End Sub ''' DESENHA FILETE ENTRE ARCO|CÍRCULO E ARCO|CÍRCULO

End Class
End Namespace
