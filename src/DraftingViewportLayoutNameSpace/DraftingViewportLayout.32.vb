' Trims a circle in the drafting viewport at a picked point. It collects every point where the
' circle crosses other Line, LinearPath, Arc, Circle and Ellipse entities in the working plane. It
' orders those crossings by how close their direction from the center is to the pick's direction,
' then builds an arc between two chosen crossings on the side of their chord away from the pick.
' Crossings are found in working-plane coordinates and mapped back to real coordinates only to
' build arcs and preview segments. In highlight mode nothing is added, and the arc or the whole
' circle goes into the shared TrimLineSeg and TrimLineColor arrays for drawing.
Imports devDept.Eyeshot.Entities
Imports devDept.Geometry

Imports EdgeGrinding.avDrafting

Namespace DraftingViewportLayoutNameSpace
Partial Friend Class DraftingViewportLayout
    Inherits devDept.Eyeshot.ViewportLayout

    ''' <summary>
    ''' mP is the pick and Center the circle's center, both in working-plane coordinates, since they
    ''' are compared directly with points passed through GetWorkingPlanePoint. With bHighlight False
    ''' the resulting arc is added to the drawing; with it True only preview segments are filled. It
    ''' returns False only when the arc cannot be built or its radius strays too far, and True
    ''' otherwise, including when no crossings are found.
    ''' </summary>
    Private Function TrimCircle(ByVal mP As Point3D, ByVal Center As Point3D, ByVal Radius As Double, ByVal bHighlight As Boolean) As Boolean
        Dim pnt1 As New Point3D
        Dim pnt2 As New Point3D
        Dim ent As Entity
        Dim nEntity As Integer
        Dim strLayer As String
        Dim nCount As Long = 0
        Dim pnt3 As New Point3D
        Dim pnt4 As New Point3D
        Dim pntA2 As New Point3D
        Dim pntA3 As New Point3D

        Dim X() As Double
        Dim Y() As Double
        Dim Sign1 As Double
        Dim Sign2 As Double
        Dim StartAngleT() As Double
        Dim DistT() As Double
        Dim cgLine As Line
        Dim cgLinPath As LinearPath
        Dim cgArc As Arc
        Dim pnt5 As Point3D

        Dim Xint() As Double = Nothing
        Dim Yint() As Double = Nothing
        Dim sSign3() As Double = Nothing

        Dim ElemX() As Double = Nothing
        Dim ElemY() As Double = Nothing
        Dim ElemZ() As Double = Nothing

        Dim i, j As Integer

        Dim bSelected As Boolean

        Dim Arc1 As Arc

        Dim Val1 As Integer

        Dim Angle As Double
        Dim dblOnLine As Double
        Dim TMpX3 As Double
        Dim TMpY3 As Double
        Dim c1 As Circle
        Dim pnta1 As Point3D
        Dim pntA4 As Point3D
        Dim pntA5 As Point3D
        Dim dblRad As Double
        Dim E1 As Ellipse
        Dim dblRad1 As Double
        Dim dblRad2 As Double

        ' With this handler, any runtime error below moves on to the next statement instead of
        ' leaving the function, so a failing geometry call leaves its output arrays or variables
        ' as they were.
        On Error Resume Next

        ' The crossing arrays are kept in step, with slot 0 unused; crossing k lives at index k
        ' for k from 1 to nCount.
        ReDim Preserve Xint(0)
        ReDim Preserve Yint(0)

        ReDim Preserve sSign3(0)

        ReDim Preserve DistT(0)

        ReDim Preserve StartAngleT(0)

        ' Angle is the pick's direction, measured with the same argument order used for each
        ' crossing's StartAngleT, so the later angular comparison compares like with like.
        oMath.LineInclination(mP.X, mP.Y, Center.X, Center.Y, Angle)
        ' sSign3 records the side of the line from the center through the pick on which each
        ' crossing lies.
        pntA2 = Center
        pntA3 = mP

        ' Each entity is tested against the circle, and new crossings are appended to the parallel
        ' arrays together with their side, their distance to the pick and their direction from the
        ' center.
        For nEntity = 0 To Entities.Count - 1
            ent = Entities(nEntity)
            strLayer = GetLayerName(ent)
            ' Entities that are selected, selectable and on the current layer are never used as
            ' cutting edges.
            If ent.Selected = True And ent.Selectable And strLayer = m_CurrentLayer Then
                Continue For
            End If

            ' HighlightSelectable is treated as a 1-based entity index. In highlight mode only
            ' that entity is excluded; otherwise every selected entity is excluded.
            If bHighlight = True Then
                If nEntity = HighlightSelectable - 1 Then
                    bSelected = True
                Else
                    bSelected = False
                End If
            Else
                bSelected = ent.Selected
            End If
            If bSelected = False Then
                If TypeOf (ent) Is Line Then
                    cgLine = CType(ent, Line)
                    ' Lines outside the working plane and zero-length lines give no crossings; a
                    ' zero-length line would have no direction to intersect.
                    If LineInPlane(mPlane, cgLine) = False Then
                        Continue For
                    End If
                    If cgLine.StartPoint = cgLine.EndPoint Then Continue For
                    pnt1 = GetWorkingPlanePoint(cgLine.StartPoint)
                    pnt2 = GetWorkingPlanePoint(cgLine.EndPoint)
                    ' The intersection is taken against the full line through the two points, so
                    ' CheckPointOnLine then keeps only crossings that lie on the segment itself.
                    Val1 = oGeometry.LineToEllipseIntersection(pnt1.X, pnt1.Y, pnt2.X, pnt2.Y, Center.X, Center.Y, Radius, Radius, 0, True, X, Y)
                    If Val1 Then
                        For i = 1 To Val1
                            dblOnLine = 0
                            oMath.CheckPointOnLine(pnt1.X, pnt1.Y, pnt2.X, pnt2.Y, X(i), Y(i), dblOnLine)
                            If dblOnLine <> 0 Then
                                If PointExists(X(i), Y(i), Xint, Yint) = False Then
                                    nCount = nCount + 1
                                    ReDim Preserve Xint(nCount)
                                    ReDim Preserve Yint(nCount)
                                    ReDim Preserve sSign3(nCount)
                                    ReDim Preserve DistT(nCount)
                                    ReDim Preserve StartAngleT(nCount)
                                    Xint(nCount) = X(i)
                                    Yint(nCount) = Y(i)
                                    sSign3(nCount) = oMath.GetSign(pntA2.X, pntA2.Y, pntA3.X, pntA3.Y, Xint(nCount), Yint(nCount))
                                    oMath.Distance(mP.X, mP.Y, Xint(nCount), Yint(nCount), DistT(nCount))
                                    oMath.LineInclination(Xint(nCount), Yint(nCount), Center.X, Center.Y, StartAngleT(nCount))
                                End If
                            End If
                        Next i
                    End If
                ElseIf TypeOf (ent) Is LinearPath Then
                    cgLinPath = CType(ent, LinearPath)
                    ' Each pair of consecutive vertices is one segment. The first vertex found
                    ' outside the working plane ends the scan of this path, so later segments are
                    ' not tested. Crossings here are taken as returned, without the on-segment
                    ' check used for single lines.
                    For j = 1 To (cgLinPath.Vertices.Count - 1)
                        If PointInPlane(mPlane, cgLinPath.Vertices(j - 1)) = False Then Exit For
                        pnt1 = GetWorkingPlanePoint(cgLinPath.Vertices(j - 1))
                        pnt2 = GetWorkingPlanePoint(cgLinPath.Vertices(j))
                        Val1 = oGeometry.LineToEllipseIntersection(pnt1.X, pnt1.Y, pnt2.X, pnt2.Y, Center.X, Center.Y, Radius, Radius, 0, True, X, Y)
                        If Val1 Then
                            For i = 1 To Val1
                                If PointExists(X(i), Y(i), Xint, Yint) = False Then
                                    nCount = nCount + 1
                                    ReDim Preserve Xint(nCount)
                                    ReDim Preserve Yint(nCount)
                                    ReDim Preserve sSign3(nCount)
                                    ReDim Preserve DistT(nCount)
                                    ReDim Preserve StartAngleT(nCount)
                                    Xint(nCount) = X(i)
                                    Yint(nCount) = Y(i)
                                    sSign3(nCount) = oMath.GetSign(pntA2.X, pntA2.Y, pntA3.X, pntA3.Y, Xint(nCount), Yint(nCount))
                                    oMath.Distance(mP.X, mP.Y, Xint(nCount), Yint(nCount), DistT(nCount))
                                    oMath.LineInclination(Xint(nCount), Yint(nCount), Center.X, Center.Y, StartAngleT(nCount))
                                End If
                            Next i
                        End If
                    Next j
                ElseIf TypeOf (ent) Is Arc Then
                    cgArc = CType(ent, Arc)
                    ' The arc is intersected as its full circle, and CheckPointOnArc then keeps
                    ' only crossings inside the arc's span from start to end.
                    If PointInPlane(mPlane, cgArc.StartPoint) = False Then Continue For
                    If PointInPlane(mPlane, cgArc.Center) = False Then Continue For
                    pnt1 = GetWorkingPlanePoint(cgArc.StartPoint)
                    pnt2 = GetWorkingPlanePoint(cgArc.EndPoint)
                    Dim cen As Point3D
                    cen = GetWorkingPlanePoint(cgArc.Center)
                    Dim Rad As Double = cgArc.Radius
                    Val1 = oGeometry.EllipseToEllipseIntersection(Center.X, Center.Y, Radius, Radius, 0, cen.X, cen.Y, Rad, Rad, 0, X, Y)
                    If Val1 Then
                        For i = 1 To Val1
                            If PointExists(X(i), Y(i), Xint, Yint) = False Then
                                If oMath.CheckPointOnArc(cen.X, cen.Y, pnt1.X, pnt1.Y, pnt2.X, pnt2.Y, X(i), Y(i)) Then
                                    nCount = nCount + 1
                                    ReDim Preserve Xint(nCount)
                                    ReDim Preserve Yint(nCount)
                                    ReDim Preserve sSign3(nCount)

                                    ReDim Preserve DistT(nCount)

                                    ReDim Preserve StartAngleT(nCount)
                                    Xint(nCount) = X(i)
                                    Yint(nCount) = Y(i)
                                    sSign3(nCount) = oMath.GetSign(pntA2.X, pntA2.Y, pntA3.X, pntA3.Y, Xint(nCount), Yint(nCount))
                                    oMath.Distance(mP.X, mP.Y, Xint(nCount), Yint(nCount), DistT(nCount))
                                    oMath.LineInclination(Xint(nCount), Yint(nCount), Center.X, Center.Y, StartAngleT(nCount))
                                End If
                            End If
                        Next
                    End If
                ElseIf TypeOf (ent) Is Circle Then
                    c1 = CType(ent, Circle)
                    If PointInPlane(mPlane, c1.StartPoint) = False Then Continue For
                    If PointInPlane(mPlane, c1.Center) = False Then Continue For
                    pnta1 = GetWorkingPlanePoint(c1.StartPoint)
                    pntA4 = GetWorkingPlanePoint(c1.EndPoint)
                    pntA5 = GetWorkingPlanePoint(c1.Center)
                    dblRad = c1.Radius
                    ' A whole circle has no span to test, so every new crossing of the two circles
                    ' is kept.
                    Val1 = oGeometry.EllipseToEllipseIntersection(Center.X, Center.Y, Radius, Radius, 0, pntA5.X, pntA5.Y, dblRad, dblRad, 0, X, Y)
                    If Val1 Then
                        For i = 1 To Val1
                            If PointExists(X(i), Y(i), Xint, Yint) = False Then

                                nCount = nCount + 1
                                ReDim Preserve Xint(nCount)
                                ReDim Preserve Yint(nCount)
                                ReDim Preserve sSign3(nCount)

                                ReDim Preserve DistT(nCount)

                                ReDim Preserve StartAngleT(nCount)
                                Xint(nCount) = X(i)
                                Yint(nCount) = Y(i)
                                sSign3(nCount) = oMath.GetSign(pntA2.X, pntA2.Y, pntA3.X, pntA3.Y, Xint(nCount), Yint(nCount))
                                oMath.Distance(mP.X, mP.Y, Xint(nCount), Yint(nCount), DistT(nCount))
                                oMath.LineInclination(Xint(nCount), Yint(nCount), Center.X, Center.Y, StartAngleT(nCount))
                            End If
                        Next
                    End If
                ElseIf TypeOf (ent) Is Ellipse Then
                    E1 = CType(ent, Ellipse)
                    If PointInPlane(mPlane, E1.StartPoint) = False Then Continue For
                    If PointInPlane(mPlane, E1.Center) = False Then Continue For
                    pnta1 = GetWorkingPlanePoint(E1.StartPoint)
                    pntA4 = GetWorkingPlanePoint(E1.EndPoint)
                    pntA5 = GetWorkingPlanePoint(E1.Center)
                    dblRad1 = E1.RadiusX
                    dblRad2 = E1.RadiusY
                    ' The ellipse is passed with its X and Y radii and a rotation of 0, and every
                    ' new crossing is kept.
                    Val1 = oGeometry.EllipseToEllipseIntersection(Center.X, Center.Y, Radius, Radius, 0, pntA5.X, pntA5.Y, dblRad1, dblRad2, 0, X, Y)
                    If Val1 Then
                        For i = 1 To Val1
                            If PointExists(X(i), Y(i), Xint, Yint) = False Then

                                nCount = nCount + 1
                                ReDim Preserve Xint(nCount)
                                ReDim Preserve Yint(nCount)
                                ReDim Preserve sSign3(nCount)

                                ReDim Preserve DistT(nCount)

                                ReDim Preserve StartAngleT(nCount)
                                Xint(nCount) = X(i)
                                Yint(nCount) = Y(i)
                                sSign3(nCount) = oMath.GetSign(pntA2.X, pntA2.Y, pntA3.X, pntA3.Y, Xint(nCount), Yint(nCount))
                                oMath.Distance(mP.X, mP.Y, Xint(nCount), Yint(nCount), DistT(nCount))
                                oMath.LineInclination(Xint(nCount), Yint(nCount), Center.X, Center.Y, StartAngleT(nCount))
                            End If
                        Next
                    End If
                End If
            End If

        Next
        ' Any earlier preview is cleared only when crossings exist. With none, the old preview
        ' stays unless the whole-circle branch at the end replaces it.
        If Not nCount = 0 Then
            TrimLineSeg = Nothing
            TrimLineColor = Nothing
        End If
        ' An exchange sort puts the crossing closest in angle to the pick first. Every parallel
        ' array is swapped together so index k still describes one crossing. For example, if
        ' AngleDif gives 40 for crossing 1 and 10 for crossing 2, they swap and the crossing at 10
        ' becomes crossing 1.
        For i = 1 To nCount - 1
            For j = i + 1 To nCount
                If oMath.AngleDif(Angle, StartAngleT(i)) > oMath.AngleDif(Angle, StartAngleT(j)) Then
                    Swap(StartAngleT(i), StartAngleT(j))
                    Swap(Xint(i), Xint(j))
                    Swap(Yint(i), Yint(j))
                    Swap(DistT(i), DistT(j))
                    Swap(sSign3(i), sSign3(j))
                End If
            Next
        Next
        ' At least two crossings are needed to bound an arc. With fewer, control falls through to
        ' the whole-circle preview.
        If nCount >= 2 Then

            Dim pnt9 As New Point3D
            Dim pnt10 As New Point3D
            Dim pnt11 As New Point3D
            Dim pnt12 As New Point3D
            Dim pnt13 As New Point3D
            Dim pnt14 As New Point3D
            ' Index1 is the first later crossing more than 0.5 away from crossing 1 in X or Y and
            ' on the other side of the line from the center through the pick.
            ' This keeps near-duplicates from giving a zero-length arc. For example, (10, 0) and
            ' (10.3, 0.2) differ by only 0.3 and 0.2, so that point is passed over. If no point
            ' qualifies, Index1 stays 2.
            Dim Index1 As Integer = 2
            If nCount > 2 Then
                For i = 2 To nCount Step 1
                    If (System.Math.Abs(Xint(1) - Xint(i)) > 0.5 Or _
                       System.Math.Abs(Yint(1) - Yint(i)) > 0.5) And _
                       sSign3(i) <> sSign3(1) Then
                        Index1 = i
                        Exit For
                    End If
                Next
            End If
            ' pnt10 is the center in real coordinates, and pnt11 and pnt12 are the two chosen
            ' crossings.
            pnt10 = GetRealPlanePoint(New Point3D(Center.X, Center.Y))
            pnt11 = GetRealPlanePoint(New Point3D(Xint(1), Yint(1)))
            pnt12 = GetRealPlanePoint(New Point3D(Xint(Index1), Yint(Index1)))
            ' TMpX3, TMpY3 is the point on the circle in the pick's direction. Sign1 records which
            ' side of the chord between the two crossings it lies on, and that side is treated as
            ' the picked part.
            oMath.PolarPoint(pnt10.X, pnt10.Y, Radius, Angle, TMpX3, TMpY3)
            Sign1 = oMath.GetSign(pnt11.X, pnt11.Y, pnt12.X, pnt12.Y, TMpX3, TMpY3)

            ' The arc is built only when the two crossings are not the same point. If they
            ' coincide, control skips to the whole-circle preview.
            If oMath.FnSamePoint(Xint(1), Yint(1), Xint(Index1), Yint(Index1)) = 0 Then
                pnt11 = New Point3D(Xint(1), Yint(1))
                pnt12 = New Point3D(Xint(Index1), Yint(Index1))

                ' The arc is made in mPlane from the center to crossing 1 and then to crossing
                ' Index1, with all three points mapped to real coordinates first.
                cgArc = New Arc(mPlane, CType(GetRealPlanePoint(Center), Point2D), CType(GetRealPlanePoint(pnt11), Point2D), CType(GetRealPlanePoint(pnt12), Point2D))
                cgArc.Regen(0.01)
                ' If building the arc failed, the function gives up and returns False without
                ' adding anything.
                If cgArc Is Nothing Then
                    Return False
                End If
                ' The arc's midpoint stands for the whole arc when deciding which side of the
                ' chord it covers.
                pnt5 = New Point3D(cgArc.MidPoint.X, cgArc.MidPoint.Y)
                ' pnt11 and pnt12 were reset to working coordinates to build the arc. They are
                ' mapped to real coordinates again so Sign2 is measured in the same space as
                ' Sign1.
                pnt11 = GetRealPlanePoint(New Point3D(Xint(1), Yint(1)))
                pnt12 = GetRealPlanePoint(New Point3D(Xint(Index1), Yint(Index1)))
                Sign2 = oMath.GetSign(pnt11.X, pnt11.Y, pnt12.X, pnt12.Y, pnt5.X, pnt5.Y)

                ' Differing signs mean this arc lies away from the pick's side of the chord, so it
                ' is the part kept.
                If Sign1 <> Sign2 Then
                    If bHighlight = False Then
                        AddAndRefresh(cgArc, m_CurrentLayer, m_CurrentColor)
                        Me.Invalidate()
                    Else
                        ' The preview walks the arc from its end to its start with 60 as the
                        ' vertex argument. Each pair of consecutive vertices becomes one
                        ' real-plane segment in TrimColor.
                        oMath.GetArcVertices(GetWorkingPlanePoint(cgArc.EndPoint).X, _
                                             GetWorkingPlanePoint(cgArc.EndPoint).Y, _
                                             GetWorkingPlanePoint(cgArc.StartPoint).X, _
                                             GetWorkingPlanePoint(cgArc.StartPoint).Y, _
                                             GetWorkingPlanePoint(cgArc.Center).X, _
                                             GetWorkingPlanePoint(cgArc.Center).Y, _
                                             60, _
                                             ElemX, _
                                             ElemY, _
                                             ElemZ, _
                                             True)
                        ReDim TrimLineSeg(UboundDblX(ElemX) - 2)
                        ReDim TrimLineColor(UboundDblX(ElemX) - 2)
                        For i = 1 To UboundDblX(ElemX) - 2
                            TrimLineSeg(i - 1) = LineToSegment(GetRealPlanePoint(New Point3D(ElemX(i), ElemY(i), ElemZ(i))), GetRealPlanePoint(New Point3D(ElemX(i + 1), ElemY(i + 1), ElemZ(i + 1))))
                            TrimLineColor(i - 1) = TrimColor
                        Next
                    End If
                ElseIf oMath.FnSamePoint(Xint(1), Yint(1), Xint(Index1), Yint(Index1)) = 0 Then
                    ' Here Sign1 equals Sign2, so the first arc covers the picked side. The arc is
                    ' rebuilt with the two crossings in the opposite order so that it covers the
                    ' other side of the chord.
                    pnt11 = New Point3D(Xint(1), Yint(1))
                    pnt12 = New Point3D(Xint(Index1), Yint(Index1))
                    Arc1 = New Arc(mPlane, CType(GetRealPlanePoint(Center), Point2D), CType(GetRealPlanePoint(pnt12), Point2D), CType(GetRealPlanePoint(pnt11), Point2D))
                    Arc1.Regen(0.01)
                    ' An arc whose radius differs from the circle's by more than 1 is rejected.
                    ' For example, with Radius 50, an Arc1 radius of 51.5 gives a difference of
                    ' 1.5, and the function returns False with nothing added.
                    If Math.Abs(Radius - Arc1.Radius) > 1 Then Return False
                    If Arc1 Is Nothing Then Return False
                    If bHighlight = False Then
                        ' The kept arc goes onto the current layer in the current color, and
                        ' Invalidate asks the viewport to repaint.
                        AddAndRefresh(Arc1, m_CurrentLayer, m_CurrentColor)
                        Me.Invalidate()
                    Else
                        oMath.GetArcVertices(GetWorkingPlanePoint(Arc1.EndPoint).X, _
                                             GetWorkingPlanePoint(Arc1.EndPoint).Y, _
                                             GetWorkingPlanePoint(Arc1.StartPoint).X, _
                                             GetWorkingPlanePoint(Arc1.StartPoint).Y, _
                                             GetWorkingPlanePoint(Arc1.Center).X, _
                                             GetWorkingPlanePoint(Arc1.Center).Y, _
                                             60, _
                                             ElemX, _
                                             ElemY, _
                                             ElemZ, _
                                             True)
                        ReDim TrimLineSeg(UboundDblX(ElemX) - 2)
                        ReDim TrimLineColor(UboundDblX(ElemX) - 2)
                        For i = 1 To UboundDblX(ElemX) - 2
                            TrimLineSeg(i - 1) = LineToSegment(GetRealPlanePoint(New Point3D(ElemX(i), ElemY(i), ElemZ(i))), GetRealPlanePoint(New Point3D(ElemX(i + 1), ElemY(i + 1), ElemZ(i + 1))))
                            TrimLineColor(i - 1) = TrimColor
                        Next
                    End If
                End If
                ' Once the two crossings differ, the function returns True here, whether an arc
                ' was added or only previewed.
                Return True
            End If
        End If

        ' This branch is reached when there are fewer than two crossings or the two chosen
        ' crossings coincide. In highlight mode, with an entity to highlight, the whole circle is
        ' previewed using nVert vertices in TrimColor.
        If Not HighlightSelectable = 0 Then
            If bHighlight = True Then
                oMath.GetEllipseVertices(Center.X, Center.Y, Radius, Radius, nVert, ElemX, ElemY, ElemZ)
                ReDim TrimLineSeg(UboundDblX(ElemX) - 2)
                ReDim TrimLineColor(UboundDblX(ElemX) - 2)
                For i = 1 To UboundDblX(ElemX) - 2
                    TrimLineSeg(i - 1) = LineToSegment(GetRealPlanePoint(New Point3D(ElemX(i), ElemY(i), ElemZ(i))), GetRealPlanePoint(New Point3D(ElemX(i + 1), ElemY(i + 1), ElemZ(i + 1))))
                    TrimLineColor(i - 1) = TrimColor
                Next
            End If
        End If
        ' Reaching this line means no arc was built, and True is still returned.
        Return True


    End Function


End Class


End Namespace
