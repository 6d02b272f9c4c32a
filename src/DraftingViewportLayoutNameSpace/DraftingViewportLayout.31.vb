' Trims a circular arc of the drafting viewport against the other entities in the working plane.
' TrimArc intersects the arc's circle with each line, linear-path segment, arc, circle and
' ellipse, keeping only the hits that lie on the arc. It orders those hits by angle around the
' centre. It then uses the picked point to choose which piece lies between neighbouring hits or an
' end, and builds the remaining arc or arcs. The same pass either adds those arcs to the drawing
' or fills the TrimLineSeg and TrimLineColor preview arrays, depending on bHighlight.
Imports devDept
Imports devDept.Eyeshot
Imports devDept.Eyeshot.Entities
Imports devDept.Geometry
Imports devDept.Graphics
Namespace DraftingViewportLayoutNameSpace

Partial Friend Class DraftingViewportLayout
    Inherits devDept.Eyeshot.ViewportLayout

    ''' <summary>
    ''' a and b are the arc's start and end, mP is the picked point, and all three plus Center are
    ''' in working-plane X/Y. Returns False when mP falls in no trimmable span or a rebuilt arc's
    ''' radius drifts by more than 1. Otherwise returns True, including when no intersection is
    ''' found.
    ''' </summary>
    Private Function TrimArc(ByVal mP As Geometry.Point3D, ByVal a As Geometry.Point3D, ByVal b As Geometry.Point3D, _
                            ByVal Center As Geometry.Point3D, ByVal Radius As Double, ByVal bHighlight As Boolean) As Boolean

        Dim mP1, mP2 As New Geometry.Point3D
        Dim mp1p2 As New Geometry.Point3D

        Dim iCount As Long
        Dim dbtemp As Double
        ' Hit coordinates are stored 1-based in dblx/dbly, with index 0 unused, and grown one slot
        ' at a time with ReDim Preserve as iCount rises.
        Dim dblx(), dbly() As Double
        Dim dblIntX(), dblIntY() As Double
        ' KX1/KY1/KZ1 receive the polyline vertices from oMath.GetArcVertices when a preview of an
        ' arc has to be drawn.
        Dim KX1(), KY1(), KZ1() As Double

        Dim pTemp As New Geometry.Point3D

        Dim AngToX1 As Double
        Dim AngToX2 As Double
        Dim AngToMP As Double

        ' Runtime errors do not abort the trim; execution carries on with the next statement, so
        ' later steps can run on whatever values were left in place.
        On Error Resume Next
        Dim I As Integer
        Dim u As Integer
        Dim v As Integer
        Dim J As Integer
        Dim m As Integer
        Dim iVal As Integer

        Dim bPtonLine As Boolean

        Dim EndAng As Double
        Dim SRAng As Double

        ' Each point's inclination as seen from Center gives the angular positions of the arc ends
        ' and of the pick, later compared with the hit angles.
        oMath.LineInclination(a.X, a.Y, Center.X, Center.Y, AngToX1)
        oMath.LineInclination(b.X, b.Y, Center.X, Center.Y, AngToX2)
        oMath.LineInclination(mP.X, mP.Y, Center.X, Center.Y, AngToMP)
        oMath.LineInclination(a.X, a.Y, b.X, b.Y, SRAng)


        Dim sPath As Entities.Arc
        Dim cen As Geometry.Point3D
        Dim Rad As Double

        ' Every entity in the viewport is tested, and all hits that qualify are pooled into
        ' dblx/dbly regardless of which entity produced them.
        For I = 0 To Entities.Count - 1
            Dim en As Entities.Entity = Entities(I)

            Dim layer_name As String = GetLayerName(en)

            ' Entities that are selected, selectable and on the current layer take no part as
            ' cutting edges.
            If en.Selected = True And en.Selectable = True And layer_name = m_CurrentLayer Then
                Continue For
            End If

            ' In preview mode only the entity at HighlightSelectable - 1 is excluded; in commit
            ' mode every selected entity is excluded.
            If bHighlight = True Then
                If I = HighlightSelectable - 1 Then
                    bPtonLine = True
                Else
                    bPtonLine = False
                End If
            Else
                bPtonLine = en.Selected
            End If

            If bPtonLine = True Then
                Continue For
            End If

            If TypeOf en Is Entities.Line Then
                Dim l As Entities.Line = en

                ' Both ends must lie in mPlane, so a line that leaves the working plane never cuts
                ' the arc.
                If PointInPlane(Me.mPlane, l.StartPoint) = False Then Continue For
                If PointInPlane(Me.mPlane, l.EndPoint) = False Then Continue For

                If l.StartPoint = l.EndPoint Then Continue For

                ' Zero-length lines are dropped twice: by exact equality and by oMath's tolerance
                ' test.
                If oMath.FnSame3DPoint(l.StartPoint.X, l.StartPoint.Y, l.StartPoint.Z, l.EndPoint.X, l.EndPoint.Y, l.EndPoint.Z) = 1 Then
                    Continue For
                End If

                mP1 = GetWorkingPlanePoint(l.StartPoint)
                mP2 = GetWorkingPlanePoint(l.EndPoint)

                ' The circle is passed as an ellipse with equal radii and rotation 0, and the hits
                ' come back 1-based in dblIntX/dblIntY with iVal as their count.
                iVal = oGeometry.LineToEllipseIntersection(mP1.X, mP1.Y, _
                                                mP2.X, mP2.Y, _
                                                Center.X, Center.Y, Radius, Radius, 0, True, _
                                                dblIntX, dblIntY)



                If iVal <> 0 Then
                    For u = 1 To iVal
                        ' A hit must lie on the a-to-b arc and also within the finite segment,
                        ' because the intersection routine receives only the segment's two points.
                        If oMath.CheckPointOnArc(Center.X, Center.Y, a.X, a.Y, b.X, b.Y, dblIntX(u), dblIntY(u)) = True Then
                            dbtemp = 0
                            oMath.CheckPointOnLine(mP1.X, mP1.Y, _
                                                  mP2.X, mP2.Y, _
                                                  dblIntX(u), _
                                                  dblIntY(u), _
                                                  dbtemp)




                            ' CheckPointOnLine reports through dbtemp, and only a value of 1
                            ' accepts the hit.
                            If dbtemp = 1 Then

                                iCount = iCount + 1

                                ReDim Preserve dblx(iCount)
                                ReDim Preserve dbly(iCount)
                                dblx(iCount) = dblIntX(u)
                                dbly(iCount) = dblIntY(u)
                            End If
                        End If
                    Next
                End If

            ElseIf TypeOf en Is Entities.LinearPath Then
                Dim lp As Entities.LinearPath = en
                Dim maxC As Integer
                maxC = lp.Vertices.Count - 1

                ' Each pair of consecutive vertices is treated as one segment. The first vertex
                ' found outside mPlane stops the rest of the path, while earlier segments still
                ' count.
                For J = 1 To maxC
                    If PointInPlane(mPlane, lp.Vertices(J - 1)) = False Then
                        Exit For
                    End If

                    mP1 = GetWorkingPlanePoint(lp.Vertices(J - 1))
                    mP2 = GetWorkingPlanePoint(lp.Vertices(J))

                    iVal = oGeometry.LineToEllipseIntersection(mP1.X, mP1.Y, _
                                               mP2.X, mP2.Y, _
                                               Center.X, Center.Y, Radius, Radius, 0, True, _
                                               dblIntX, dblIntY)


                    ' When iVal is 0 this loop does nothing, so no separate check is needed here.
                    For u = 1 To iVal
                        If oMath.CheckPointOnArc(Center.X, Center.Y, a.X, a.Y, b.X, b.Y, dblIntX(u), dblIntY(u)) = True Then

                            dbtemp = 0
                            oMath.CheckPointOnLine(mP1.X, mP1.Y, _
                                                  mP2.X, mP2.Y, _
                                                  dblIntX(u), _
                                                  dblIntY(u), _
                                                  dbtemp)
                            If dbtemp = 1 Then

                                iCount = iCount + 1

                                ReDim Preserve dblx(iCount)
                                ReDim Preserve dbly(iCount)
                                dblx(iCount) = dblIntX(u)
                                dbly(iCount) = dblIntY(u)

                            End If
                        End If
                    Next

                Next

            ElseIf TypeOf en Is Entities.Arc Then
                Dim arc As Entities.Arc = en

                If PointInPlane(Me.mPlane, arc.StartPoint) = False Then
                    Continue For
                End If

                If PointInPlane(Me.mPlane, arc.Center) = False Then
                    Continue For
                End If

                Dim mSP As Geometry.Point3D = GetWorkingPlanePoint(arc.StartPoint)
                Dim mEP As Geometry.Point3D = GetWorkingPlanePoint(arc.EndPoint)
                Dim mOc As Geometry.Point3D = GetWorkingPlanePoint(arc.Center)
                Dim mOR As Double = arc.Radius

                Dim p1 As Double
                Dim p2 As Double

                ' Arcs are intersected as full circles, then filtered below against both arcs'
                ' spans.
                iVal = oGeometry.EllipseToEllipseIntersection(Center.X, Center.Y, Radius, Radius, 0, _
                                                              mOc.X, mOc.Y, mOR, mOR, 0, dblIntX, dblIntY)

                ' Results with more than two intersections are ignored for this entity.
                If iVal > 2 Then
                    Continue For
                End If

                For u = 1 To iVal
                    ' A hit counts only if it lies on the arc being trimmed and on the cutting arc
                    ' between its own start and end.
                    If oMath.CheckPointOnArc(Center.X, Center.Y, a.X, a.Y, b.X, b.Y, dblIntX(u), dblIntY(u)) = True And _
                       oMath.CheckPointOnArc(mOc.X, mOc.Y, mSP.X, mSP.Y, mEP.X, mEP.Y, dblIntX(u), dblIntY(u)) = True Then
                        iCount = iCount + 1

                        ReDim Preserve dblx(iCount)
                        ReDim Preserve dbly(iCount)
                        dblx(iCount) = dblIntX(u)
                        dbly(iCount) = dblIntY(u)
                    End If
                Next

            ElseIf TypeOf en Is Entities.Circle Then
                Dim Circle As Entities.Circle = en

                If PointInPlane(Me.mPlane, Circle.StartPoint) = False Then
                    Continue For
                End If

                If PointInPlane(Me.mPlane, Circle.Center) = False Then
                    Continue For
                End If

                Dim mSP As Geometry.Point3D = GetWorkingPlanePoint(Circle.StartPoint)
                Dim mEP As Geometry.Point3D = GetWorkingPlanePoint(Circle.EndPoint)
                Dim mOc As Geometry.Point3D = GetWorkingPlanePoint(Circle.Center)
                Dim mOR As Double = Circle.Radius

                Dim p1 As Double
                Dim p2 As Double

                iVal = oGeometry.EllipseToEllipseIntersection(Center.X, Center.Y, Radius, Radius, 0, _
                                                              mOc.X, mOc.Y, mOR, mOR, 0, dblIntX, dblIntY)

                If iVal > 2 Then
                    Continue For
                End If

                For u = 1 To iVal
                    ' A circle has no span of its own, so only the trimmed arc's span is checked.
                    If oMath.CheckPointOnArc(Center.X, Center.Y, a.X, a.Y, b.X, b.Y, dblIntX(u), dblIntY(u)) = True Then
                        iCount = iCount + 1

                        ReDim Preserve dblx(iCount)
                        ReDim Preserve dbly(iCount)
                        dblx(iCount) = dblIntX(u)
                        dbly(iCount) = dblIntY(u)
                    End If
                Next

            ElseIf TypeOf en Is Entities.Ellipse Then
                Dim Ellipse As Entities.Ellipse = en

                If PointInPlane(Me.mPlane, Ellipse.StartPoint) = False Then
                    Continue For
                End If

                If PointInPlane(Me.mPlane, Ellipse.Center) = False Then
                    Continue For
                End If

                Dim mSP As Geometry.Point3D = GetWorkingPlanePoint(Ellipse.StartPoint)
                Dim mEP As Geometry.Point3D = GetWorkingPlanePoint(Ellipse.EndPoint)
                Dim mOc As Geometry.Point3D = GetWorkingPlanePoint(Ellipse.Center)
                Dim mORx As Double = Ellipse.RadiusX
                Dim mORy As Double = Ellipse.RadiusY

                Dim p1 As Double
                Dim p2 As Double

                ' The ellipse is passed with its X and Y radii and rotation 0, so its axes are
                ' taken as aligned with the working-plane axes.
                iVal = oGeometry.EllipseToEllipseIntersection(Center.X, Center.Y, Radius, Radius, 0, _
                                                              mOc.X, mOc.Y, mORx, mORy, 0, dblIntX, dblIntY)

                If iVal > 2 Then
                    Continue For
                End If

                For u = 1 To iVal
                    If oMath.CheckPointOnArc(Center.X, Center.Y, a.X, a.Y, b.X, b.Y, dblIntX(u), dblIntY(u)) = True Then
                        iCount = iCount + 1

                        ReDim Preserve dblx(iCount)
                        ReDim Preserve dbly(iCount)
                        dblx(iCount) = dblIntX(u)
                        dbly(iCount) = dblIntY(u)
                    End If
                Next
            End If

        Next

        Dim iAng() As Double
        Dim p As Integer
        Dim k As Integer
        Dim n As Integer
        Dim aL1 As Boolean


        ' Any hit at all switches to splitting the arc. The old preview is cleared first so that
        ' stale segments are not shown when no case below rebuilds them.
        If iCount <> 0 Then
            Me.TrimLineSeg = Nothing
            Me.TrimLineColor = Nothing

            HighlightTrimed()

            ReDim iAng(iCount)

            ' The hit angles are measured the same way as AngToX1, AngToX2 and AngToMP, so all of
            ' them can be compared directly.
            For k = 1 To iCount
                oMath.LineInclination(dblx(k), dbly(k), Center.X, Center.Y, iAng(k))
            Next

            ' When the arc runs through 0°, angles past the end are shifted down by 360 to make
            ' the span continuous. Example: a=300, b=60, mP=350, hits at 20 and 330 become
            ' AngToX1=-60, mP=-10, hits -30 and 20. After sorting, mP lies between the two hits.
            If AngToX1 > AngToX2 Then
                AngToX1 = -(360 - AngToX1)

                If AngToMP > AngToX2 Then
                    AngToMP = -(360 - AngToMP)
                End If

                For k = 1 To iCount
                    If iAng(k) > AngToX2 Then
                        iAng(k) = -(360 - iAng(k))
                    End If
                Next
            End If

            ' Exchange sort by angle that swaps dblx/dbly in step, so index 1 is the hit nearest a
            ' and index iCount is the hit nearest b.
            For k = 1 To iCount - 1
                For p = k + 1 To iCount
                    If iAng(p) < iAng(k) Then
                        Swap(iAng(k), iAng(p))
                        Swap(dblx(k), dblx(p))
                        Swap(dbly(k), dbly(p))
                    End If
                Next p
            Next k

            ' aL1 stays False unless one of the three span cases below matches mP.
            aL1 = False

            ' Example with a=0, b=180 and hits at 60 and 120: mP=30 falls before the first hit, so
            ' that piece is removed and the arc from 60 to b remains.
            If AngToMP >= AngToX1 And AngToMP <= iAng(1) Then

                pTemp.X = dblx(1)
                pTemp.Y = dbly(1)
                pTemp.Z = 0
                ' When the first hit coincides with b, no remainder is built, yet the call still
                ' reports success.
                If SamePoint3D(pTemp, b) = False Then
                    ' The new arc is built in real-plane coordinates from centre, start and end,
                    ' with the start taken from the first hit.
                    Dim ar As Entities.Arc = New Entities.Arc(GetRealPlanePoint(Center), _
                                                              GetRealPlanePoint(pTemp), _
                                                              GetRealPlanePoint(b))
                    ar.Regen(0.01)
                    ' After regeneration, a radius that differs from the requested one by more
                    ' than 1 aborts the whole trim with False, before anything is added or
                    ' previewed.
                    If Math.Abs(Radius - ar.Radius) > 1 Then
                        TrimArc = False
                        Exit Function
                    End If

                    ' Commit mode adds the arc on the current layer and colour; preview mode only
                    ' tessellates it into TrimLineSeg.
                    If bHighlight = False Then
                        AddAndRefresh(ar, m_CurrentLayer, m_CurrentColor)
                    Else
                        Dim pst, ped, pMPt As Geometry.Point3D
                        Dim rad1 As Double
                        ' The remaining arc is sampled into KX1/KY1/KZ1 using its own
                        ' working-plane start, end and centre.
                        Call oMath.GetArcVertices(GetWorkingPlanePoint(ar.StartPoint).X, GetWorkingPlanePoint(ar.StartPoint).Y, GetWorkingPlanePoint(ar.EndPoint).X, GetWorkingPlanePoint(ar.EndPoint).Y, GetWorkingPlanePoint(ar.Center).X, GetWorkingPlanePoint(ar.Center).Y, 60, KX1, KY1, KZ1, True)


                        ' One preview segment joins vertex u to vertex u+1, starting from index 1,
                        ' so the arrays hold UboundDblX(KX1) - 1 entries.
                        ReDim TrimLineSeg(UboundDblX(KX1) - 2)
                        ReDim TrimLineColor(UboundDblX(KX1) - 2)

                        For u = 1 To UboundDblX(KX1) - 2
                            TrimLineSeg(u - 1) = LineToSegment(GetRealPlanePoint(New Geometry.Point3D(KX1(u), KY1(u), KZ1(u))), GetRealPlanePoint(New Geometry.Point3D(KX1(u + 1), KY1(u + 1), KZ1(u + 1))))
                            TrimLineColor(u - 1) = Me.TrimEntityRealColor
                        Next

                    End If
                End If

                aL1 = True
                GoTo ByJumpingTrue

            ElseIf (AngToMP > iAng(iCount)) And (AngToMP <= AngToX2) Then
                pTemp.X = dblx(iCount)
                pTemp.Y = dbly(iCount)
                pTemp.Z = 0

                ' Nothing is built if the last hit coincides with either end of the arc.
                If SamePoint3D(pTemp, b) = False And SamePoint3D(a, pTemp) = False Then
                    Dim ar As Entities.Arc = New Entities.Arc(GetRealPlanePoint(Center), _
                                                               GetRealPlanePoint(a), _
                                                               GetRealPlanePoint(pTemp))
                    ar.Regen(0.01)
                    If Math.Abs(Radius - ar.Radius) > 1 Then
                        TrimArc = False
                        Exit Function
                    End If

                    If bHighlight = False Then

                        AddAndRefresh(ar, m_CurrentLayer, m_CurrentColor)
                    Else
                        Dim pst, ped, pMPt As Geometry.Point3D
                        Dim rad1 As Double
                        Call oMath.GetArcVertices(GetWorkingPlanePoint(ar.StartPoint).X, GetWorkingPlanePoint(ar.StartPoint).Y, GetWorkingPlanePoint(ar.EndPoint).X, GetWorkingPlanePoint(ar.EndPoint).Y, GetWorkingPlanePoint(ar.Center).X, GetWorkingPlanePoint(ar.Center).Y, 60, KX1, KY1, KZ1, True)


                        ReDim TrimLineSeg(UboundDblX(KX1) - 2)
                        ReDim TrimLineColor(UboundDblX(KX1) - 2)

                        For u = 1 To UboundDblX(KX1) - 2
                            TrimLineSeg(u - 1) = LineToSegment(GetRealPlanePoint(New Geometry.Point3D(KX1(u), KY1(u), KZ1(u))), GetRealPlanePoint(New Geometry.Point3D(KX1(u + 1), KY1(u + 1), KZ1(u + 1))))
                            TrimLineColor(u - 1) = Me.TrimEntityRealColor
                        Next

                    End If

                End If

                aL1 = True

                GoTo ByJumpingTrue

            ElseIf iCount > 1 And (AngToMP > iAng(1) And AngToMP <= iAng(iCount)) Then
                For u = 1 To iCount - 1
                    ' Only the first pair of neighbouring hits that brackets mP is used, and the
                    ' method then returns.
                    If AngToMP > iAng(u) And AngToMP <= iAng(u + 1) Then
                        pTemp.X = dblx(u)
                        pTemp.Y = dbly(u)
                        pTemp.Z = 0

                        ' The left remainder is skipped when the lower hit is a itself.
                        If SamePoint3D(pTemp, a) = False Then
                            Dim ar As Entities.Arc = New Entities.Arc(GetRealPlanePoint(Center), _
                                                                        GetRealPlanePoint(a), GetRealPlanePoint(pTemp))

                            ar.Regen(0.01)
                            If Math.Abs(Radius - ar.Radius) > 1 Then
                                TrimArc = False
                                Exit Function
                            End If

                            If bHighlight = False Then
                                AddAndRefresh(ar, m_CurrentLayer, m_CurrentColor)
                            Else
                                Dim pst, ped, pMPt As Geometry.Point3D
                                Dim rad1 As Double
                                Call oMath.GetArcVertices(GetWorkingPlanePoint(ar.StartPoint).X, GetWorkingPlanePoint(ar.StartPoint).Y, GetWorkingPlanePoint(ar.EndPoint).X, GetWorkingPlanePoint(ar.EndPoint).Y, GetWorkingPlanePoint(ar.Center).X, GetWorkingPlanePoint(ar.Center).Y, 60, KX1, KY1, KZ1, True)


                                ReDim TrimLineSeg(UboundDblX(KX1) - 2)
                                ReDim TrimLineColor(UboundDblX(KX1) - 2)
                                ' m records how many preview segments the left piece filled, so
                                ' the right piece is appended after them; m stays 0 if the left
                                ' piece was skipped.
                                m = UboundDblX(KX1) - 1

                                For v = 1 To UboundDblX(KX1) - 2
                                    TrimLineSeg(v - 1) = LineToSegment(GetRealPlanePoint(New Geometry.Point3D(KX1(v), KY1(v), KZ1(v))), GetRealPlanePoint(New Geometry.Point3D(KX1(v + 1), KY1(v + 1), KZ1(v + 1))))
                                    TrimLineColor(v - 1) = Me.TrimEntityRealColor
                                Next

                            End If
                        End If

                        pTemp.X = dblx(u + 1)
                        pTemp.Y = dbly(u + 1)
                        pTemp.Z = 0

                        ' The right remainder is skipped when the upper hit is b itself.
                        If SamePoint3D(pTemp, b) = False Then
                            Dim ar As Entities.Arc = New Entities.Arc(GetRealPlanePoint(Center), _
                                                                            GetRealPlanePoint(pTemp), GetRealPlanePoint(b))
                            ar.Regen(0.01)
                            If Math.Abs(Radius - ar.Radius) > 1 Then
                                TrimArc = False
                                Exit Function
                            End If

                            If bHighlight = False Then
                                AddAndRefresh(ar, m_CurrentLayer, m_CurrentColor)
                            Else
                                Dim pst, ped, pMPt As Geometry.Point3D
                                Dim rad1 As Double
                                Call oMath.GetArcVertices(GetWorkingPlanePoint(ar.StartPoint).X, GetWorkingPlanePoint(ar.StartPoint).Y, GetWorkingPlanePoint(ar.EndPoint).X, GetWorkingPlanePoint(ar.EndPoint).Y, GetWorkingPlanePoint(ar.Center).X, GetWorkingPlanePoint(ar.Center).Y, 60, KX1, KY1, KZ1, True)


                                ' ReDim Preserve keeps the left piece's segments while the array
                                ' grows for the right piece's segments.
                                ReDim Preserve TrimLineSeg(m + UboundDblX(KX1) - 2)
                                ReDim Preserve TrimLineColor(m + UboundDblX(KX1) - 2)

                                For v = 1 To UboundDblX(KX1) - 2
                                    TrimLineSeg(m + v - 1) = LineToSegment(GetRealPlanePoint(New Geometry.Point3D(KX1(v), KY1(v), KZ1(v))), GetRealPlanePoint(New Geometry.Point3D(KX1(v + 1), KY1(v + 1), KZ1(v + 1))))
                                    TrimLineColor(m + v - 1) = Me.TrimEntityRealColor
                                Next

                            End If
                        End If

                        aL1 = True
                        GoTo ByJumpingTrue
                    End If
                Next

            End If
' Every successful case jumps here with aL1 True. If mP fell outside all three cases, aL1 is still
' False.
ByJumpingTrue:
            TrimArc = aL1
            Exit Function

        End If

        ' With no hits, nothing cuts the arc. In preview mode the whole a-to-b arc is outlined,
        ' but only when HighlightSelectable is non-zero.
        If (Me.HighlightSelectable <> 0) Then
            If bHighlight = True Then
                oMath.GetArcVertices(a.X, a.Y, b.X, b.Y, Center.X, Center.Y, 60, KX1, KY1, KZ1, True)

                ReDim Me.TrimLineSeg(UboundDblX(KX1) - 2)
                ReDim Me.TrimLineColor(UboundDblX(KX1) - 2)

                For u = 1 To UboundDblX(KX1) - 2
                    Me.TrimLineSeg(u - 1) = LineToSegment(GetRealPlanePoint(New Geometry.Point3D(KX1(u), KY1(u), KZ1(u))), GetRealPlanePoint(New Geometry.Point3D(KX1(u + 1), KY1(u + 1), KZ1(u + 1))))

                    ' This whole-arc preview uses TrimColor, while split previews use
                    ' TrimEntityRealColor.
                    Me.TrimLineColor(u - 1) = Me.TrimColor
                Next
            End If
        End If

        ' With no hits nothing is created, and the call still reports success.
        TrimArc = True

    End Function


End Class
End Namespace
