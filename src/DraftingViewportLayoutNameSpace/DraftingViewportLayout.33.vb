' Trims an ellipse against the rest of the drawing: it collects the points where the ellipse meets
' unselected lines, polylines, arcs, circles and ellipses, then builds an elliptical arc between
' two of those points. Geometry is compared in working-plane coordinates from GetWorkingPlanePoint
' and mapped back through GetRealPlanePoint before it becomes an entity or a screen segment. In
' highlight mode the result only fills the shared TrimLineSeg and TrimLineColor arrays, using
' LineToSegment for screen coordinates. Otherwise the arc is added to the current layer. Option
' Strict Off allows the implicit Entity casts and the numeric tests such as If n Then.
Option Strict Off

Imports System.Data.SQLite
Imports devDept.Eyeshot.Translators
Imports devDept.Geometry
Imports devDept.Eyeshot
Imports devDept.Eyeshot.Entities
Imports devDept.Serialization
Imports devDept.Graphics
Imports System.Windows.Forms
Imports System.Drawing
Imports System.Math
Imports EdgeGrinding.solsaFen

Namespace DraftingViewportLayoutNameSpace

Partial Friend Class DraftingViewportLayout
    Inherits ViewportLayout

    ''' <summary>
    ''' Number of vertices used for the full-ellipse preview when fewer than two intersections are
    ''' found; the arc previews use 60 instead.
    ''' </summary>
    Private Const nVert As Integer = 36

    ''' <summary>
    ''' Center and the radii are in working-plane coordinates, and the ellipse is treated as
    ''' unrotated (rotation 0 in every intersection call). mP only feeds the per-point distance.
    ''' With bHighlight True the entity at index HighlightSelectable - 1 is the one treated as
    ''' selected, and only preview segments are produced; with bHighlight False an arc entity is
    ''' added. Both branches of the final test return True.
    ''' </summary>
    Private Function TrimEllipse(ByVal mP As devDept.Geometry.Point3D, ByVal Center As devDept.Geometry.Point3D,
                                 ByVal RadiusX As Double, ByVal RadiusY As Double, ByVal bHighlight As Boolean) As Boolean
        Dim pt1 As New devDept.Geometry.Point3D
        Dim pt2 As New devDept.Geometry.Point3D
        Dim ptLine1 As New devDept.Geometry.Point3D
        Dim ptLine2 As New devDept.Geometry.Point3D

        Dim n As Long
        Dim Xint() As Double
        Dim Yint() As Double
        Dim LineSide() As Double
        Dim Dist() As Double

        Dim iInt As Integer
        Dim tmp As devDept.Eyeshot.Entities.EllipticalArc

        Dim Xint1 As Double()
        Dim Yint1 As Double()
        Dim XInt2 As Double()
        Dim YInt2 As Double()

        Dim n1 As Integer
        Dim A As Integer
        Dim bSelected As Boolean

        Dim P() As Double

        ' Any runtime error, such as indexing an intersection array the helper left empty, skips
        ' only the failing statement and execution continues.
        On Error Resume Next

        ' Slot 0 is a placeholder so the collected points are 1-based; n counts them, and the
        ' first point found goes to index 1.
        ReDim Preserve Xint(0)
        ReDim Preserve Yint(0)
        ReDim Preserve LineSide(0)
        ReDim Preserve Dist(0)

        Dim nEnt As Integer
        ' Upper index of the loop; an empty Entities collection gives -1, so the loop body never
        ' runs and n stays 0.
        nEnt = Entities.Count - 1

        Dim iEnt As Integer
        Dim oEnt As devDept.Eyeshot.Entities.Entity

        Dim EntLayer As String

        For iEnt = 0 To nEnt

            oEnt = Entities.Item(iEnt)
            EntLayer = GetLayerName(oEnt)

            ' Entities that are selected, selectable and on the current layer are never
            ' intersected, whatever the highlight state.
            If oEnt.Selected And oEnt.Selectable _
                  And EntLayer = m_CurrentLayer Then

                GoTo Skip

            End If

            ' In highlight mode only the entity whose 1-based index equals HighlightSelectable
            ' counts as selected; its own geometry is then left out of the intersection search.
            If bHighlight Then

                If iEnt = HighlightSelectable - 1 Then

                    bSelected = True

                Else

                    bSelected = False

                End If

            Else

                bSelected = oEnt.Selected

            End If

            If Not bSelected Then

                If TypeOf oEnt Is devDept.Eyeshot.Entities.Line Then

                    Dim oLine As devDept.Eyeshot.Entities.Line = oEnt

                    ' Both endpoints must lie in mPlane; a line leaving the plane contributes no
                    ' points.
                    If PointInPlane(mPlane, oLine.StartPoint) = False Then GoTo Skip
                    If PointInPlane(mPlane, oLine.EndPoint) = False Then GoTo Skip

                    ' A zero-length line has no direction, so it is skipped before the
                    ' intersection call.
                    If oLine.StartPoint = oLine.EndPoint Then GoTo Skip

                    pt1 = GetWorkingPlanePoint(oLine.StartPoint)
                    pt2 = GetWorkingPlanePoint(oLine.EndPoint)

                    ' Intersection is done in 2D on the working-plane X and Y values, with the
                    ' ellipse rotation fixed at 0.
                    n1 = oGeometry.LineToEllipseIntersection(pt1.X, pt1.Y, pt2.X, pt2.Y,
                        Center.X, Center.Y, RadiusX, RadiusY, 0.0#, True, Xint1, Yint1)

                    ' Only results with exactly two points are used, so a tangent touch (one
                    ' point) or a miss adds nothing.
                    If n1 = 2 Then

                        For A = 1 To n1

                            Dim PointOnSegment As Double

                            PointOnSegment = 0.0#

                            ' The line helper returns points on the infinite line;
                            ' CheckPointOnLine sets PointOnSegment nonzero only when the point
                            ' lies between pt1 and pt2.
                            Call oMath.CheckPointOnLine(pt1.X, pt1.Y, pt2.X, pt2.Y, Xint1(A), Yint1(A), PointOnSegment)

                            If PointOnSegment <> 0 Then

                                ' PointExists stops a point shared by two entities, such as a
                                ' corner where two lines meet, from being counted twice.
                                If Not PointExists(Xint1(A), Yint1(A), Xint, Yint) Then

                                    ' Each ReDim Preserve grows all four parallel arrays by one so
                                    ' index n stays aligned across them.
                                    n = n + 1

                                    ReDim Preserve Xint(n)
                                    ReDim Preserve Yint(n)
                                    ReDim Preserve LineSide(n)
                                    ReDim Preserve Dist(n)
                                    Xint(n) = Xint1(A)
                                    Yint(n) = Yint1(A)
                                    LineSide(n) = oMath.GetSign(ptLine1.X, ptLine1.Y, ptLine2.X, ptLine2.Y, Xint(n), Yint(n))
                                    Call oMath.Distance(mP.X, mP.Y, Xint(n), Yint(n), Dist(n))

                                End If

                            End If

                        Next A

                    End If

                ElseIf TypeOf oEnt Is devDept.Eyeshot.Entities.LinearPath Then

                    Dim oLp As devDept.Eyeshot.Entities.LinearPath = oEnt
                    Dim nSeg As Integer

                    nSeg = oLp.Vertices.Count - 1

                    Dim iSeg As Integer

                    For iSeg = 1 To nSeg

                        ' The first vertex found outside mPlane ends the walk along the polyline,
                        ' so later segments are not tested even if they return to the plane.
                        If PointInPlane(mPlane, oLp.Vertices(iSeg - 1)) = False Then Exit For

                        pt1 = GetWorkingPlanePoint(oLp.Vertices(iSeg - 1))
                        pt2 = GetWorkingPlanePoint(oLp.Vertices(iSeg))

                        n1 = oGeometry.LineToEllipseIntersection(pt1.X, pt1.Y, pt2.X, pt2.Y,
                            Center.X, Center.Y, RadiusX, RadiusY, 0.0#, True, Xint1, Yint1)

                        If n1 = 2 Then

                            For A = 1 To n1

                                If Not PointExists(Xint1(A), Yint1(A), Xint, Yint) Then

                                    n = n + 1

                                    ReDim Preserve Xint(n)
                                    ReDim Preserve Yint(n)
                                    ReDim Preserve LineSide(n)
                                    ReDim Preserve Dist(n)
                                    Xint(n) = Xint1(A)
                                    Yint(n) = Yint1(A)
                                    LineSide(n) = oMath.GetSign(ptLine1.X, ptLine1.Y, ptLine2.X, ptLine2.Y, Xint(n), Yint(n))
                                    Call oMath.Distance(mP.X, mP.Y, Xint(n), Yint(n), Dist(n))

                                End If

                            Next A

                        End If

                    Next iSeg

                ElseIf TypeOf oEnt Is devDept.Eyeshot.Entities.Arc Then

                    ' The arc is intersected as a full circle (equal radii), then CheckPointOnArc
                    ' keeps only points between its start and end points.
                    Dim oArc As devDept.Eyeshot.Entities.Arc = oEnt

                    If PointInPlane(mPlane, oArc.StartPoint) = False Then GoTo Skip
                    If PointInPlane(mPlane, oArc.Center) = False Then GoTo Skip

                    Dim pt3 As Point3D
                    Dim pt4 As Point3D
                    Dim pt5 As Point3D
                    Dim rad As Double

                    pt3 = GetWorkingPlanePoint(oArc.StartPoint)
                    pt4 = GetWorkingPlanePoint(oArc.EndPoint)
                    pt5 = GetWorkingPlanePoint(oArc.Center)
                    rad = oArc.Radius

                    ' An arc or circle is passed as an ellipse whose two radii are both rad.
                    n1 = oGeometry.EllipseToEllipseIntersection(Center.X, Center.Y, RadiusX, RadiusY, 0.0#,
                                    pt5.X, pt5.Y, rad, rad, 0.0#, Xint1, Yint1)

                    If n1 = 2 Then

                        For A = 1 To n1

                            If Not PointExists(Xint1(A), Yint1(A), Xint, Yint) Then

                                If oMath.CheckPointOnArc(pt5.X, pt5.Y, pt3.X, pt3.Y, pt4.X, pt4.Y,
                                                         Xint1(A), Yint1(A)) Then

                                    n = n + 1

                                    ReDim Preserve Xint(n)
                                    ReDim Preserve Yint(n)
                                    ReDim Preserve LineSide(n)
                                    ReDim Preserve Dist(n)
                                    Xint(n) = Xint1(A)
                                    Yint(n) = Yint1(A)
                                    LineSide(n) = oMath.GetSign(ptLine1.X, ptLine1.Y, ptLine2.X, ptLine2.Y, Xint(n), Yint(n))
                                    Call oMath.Distance(mP.X, mP.Y, Xint(n), Yint(n), Dist(n))

                                End If

                            End If

                        Next A

                    End If

                ElseIf TypeOf oEnt Is devDept.Eyeshot.Entities.Circle Then

                    ' A circle is closed, so unlike the arc branch every intersection point is
                    ' kept without an on-arc test.
                    Dim oCircle As devDept.Eyeshot.Entities.Circle = oEnt

                    If PointInPlane(mPlane, oCircle.StartPoint) = False Then GoTo Skip
                    If PointInPlane(mPlane, oCircle.Center) = False Then GoTo Skip

                    Dim pt3 As Point3D
                    Dim pt4 As Point3D
                    Dim pt5 As Point3D
                    Dim rad As Double

                    pt3 = GetWorkingPlanePoint(oCircle.StartPoint)
                    pt4 = GetWorkingPlanePoint(oCircle.EndPoint)
                    pt5 = GetWorkingPlanePoint(oCircle.Center)
                    rad = oCircle.Radius

                    n1 = oGeometry.EllipseToEllipseIntersection(Center.X, Center.Y, RadiusX, RadiusY, 0.0#,
                                    pt5.X, pt5.Y, rad, rad, 0.0#, Xint1, Yint1)

                    If n1 = 2 Then

                        For A = 1 To n1

                            If Not PointExists(Xint1(A), Yint1(A), Xint, Yint) Then

                                n = n + 1

                                ReDim Preserve Xint(n)
                                ReDim Preserve Yint(n)
                                ReDim Preserve LineSide(n)
                                ReDim Preserve Dist(n)
                                Xint(n) = Xint1(A)
                                Yint(n) = Yint1(A)
                                LineSide(n) = oMath.GetSign(ptLine1.X, ptLine1.Y, ptLine2.X, ptLine2.Y, Xint(n), Yint(n))
                                Call oMath.Distance(mP.X, mP.Y, Xint(n), Yint(n), Dist(n))

                            End If

                        Next A

                    End If

                ElseIf TypeOf oEnt Is devDept.Eyeshot.Entities.Ellipse Then

                    ' The other ellipse's own rotation is not passed on; both ellipses are
                    ' intersected with rotation 0.
                    Dim oEl As devDept.Eyeshot.Entities.Ellipse = oEnt

                    If PointInPlane(mPlane, oEl.StartPoint) = False Then GoTo Skip
                    If PointInPlane(mPlane, oEl.Center) = False Then GoTo Skip

                    Dim pt3 As Point3D
                    Dim pt4 As Point3D
                    Dim pt5 As Point3D
                    Dim radX As Double
                    Dim radY As Double

                    pt3 = GetWorkingPlanePoint(oEl.StartPoint)
                    pt4 = GetWorkingPlanePoint(oEl.EndPoint)
                    pt5 = GetWorkingPlanePoint(oEl.Center)
                    radX = oEl.RadiusX
                    radY = oEl.RadiusY

                    n1 = oGeometry.EllipseToEllipseIntersection(Center.X, Center.Y, RadiusX, RadiusY, 0.0#,
                                    pt5.X, pt5.Y, radX, radY, 0.0#, Xint1, Yint1)

                    If n1 = 2 Then

                        For A = 1 To n1

                            If Not PointExists(Xint1(A), Yint1(A), Xint, Yint) Then

                                n = n + 1

                                ReDim Preserve Xint(n)
                                ReDim Preserve Yint(n)
                                ReDim Preserve LineSide(n)
                                ReDim Preserve Dist(n)
                                Xint(n) = Xint1(A)
                                Yint(n) = Yint1(A)
                                LineSide(n) = oMath.GetSign(ptLine1.X, ptLine1.Y, ptLine2.X, ptLine2.Y, Xint(n), Yint(n))
                                Call oMath.Distance(mP.X, mP.Y, Xint(n), Yint(n), Dist(n))

                            End If

                        Next A

                    End If

                End If

            End If

Skip:
        Next iEnt

        ' Any intersection at all clears the previous preview arrays before they are rebuilt
        ' below.
        If n Then

            TrimLineSeg = Nothing
            TrimLineColor = Nothing

        End If

        ' At least two points are needed to bound an arc; with fewer, control goes to the
        ' full-ellipse preview branch.
        If n >= 2 Then

            ' Point 1 is always one end; the other end defaults to point 2 and moves to the first
            ' later point that differs from point 1 by more than 0.5 in X or Y.
            iInt = 2

            If n > 2 Then

                For A = 2 To n

                    ' Example with points (0,0), (0.2,0.1), (5,3): at A = 2 both differences are
                    ' at most 0.5, at A = 3 the X difference is 5, so iInt = 3. If no later point
                    ' differs that much, iInt stays 2.
                    If Abs(Xint(1) - Xint(A)) > 0.5 Or Abs(Yint(1) - Yint(A)) > 0.5 Then iInt = A : Exit For

                Next A

            End If

            pt1 = New devDept.Geometry.Point3D(Xint(1), Yint(1))
            pt2 = New devDept.Geometry.Point3D(Xint(iInt), Yint(iInt))

            ' Built from working-plane values; tmp itself is never added to Entities.
            tmp = New devDept.Eyeshot.Entities.EllipticalArc(drawingPlane, Center, RadiusX, RadiusY, pt1, pt2, False)

            If Not bHighlight Then

                ' Outside highlight mode this step only requests a repaint; the entity is added
                ' from tmp2 below.
                Call Invalidate()

            Else

                ' The arc is sampled with 60 vertices between the working-plane end and start
                ' points around its centre; P receives the third coordinate for each vertex.
                Call oMath.GetArcVertices(GetWorkingPlanePoint(tmp.EndPoint).X,
                                          GetWorkingPlanePoint(tmp.EndPoint).Y,
                                          GetWorkingPlanePoint(tmp.StartPoint).X,
                                          GetWorkingPlanePoint(tmp.StartPoint).Y,
                                          GetWorkingPlanePoint(tmp.Center).X,
                                          GetWorkingPlanePoint(tmp.Center).Y,
                                          60, XInt2, YInt2, P, True)

                ' Both arrays are sized from the vertex upper bound given by UboundDblX; segment A
                ' - 1 joins vertices A and A + 1, mapped to the real plane and then to screen
                ' space.
                ReDim TrimLineSeg(UboundDblX(XInt2) - 2)
                ReDim TrimLineColor(UboundDblX(XInt2) - 2)

                For A = 1 To UboundDblX(XInt2) - 2
                    ' get vertices for each side 
                    TrimLineSeg(A - 1) = LineToSegment(GetRealPlanePoint(New Point3D(XInt2(A), YInt2(A), P(A))), GetRealPlanePoint(New Point3D(XInt2(A + 1), YInt2(A + 1), P(A + 1))))

                    TrimLineColor(A - 1) = TrimColor

                Next A

            End If

            pt1 = New devDept.Geometry.Point3D(Xint(1), Yint(1))
            pt2 = New devDept.Geometry.Point3D(Xint(iInt), Yint(iInt))

            Dim tmp2 As devDept.Eyeshot.Entities.EllipticalArc
            ' This second arc uses real-plane points, while tmp was built from working-plane
            ' points. Outside highlight mode only this arc is added.
            tmp2 = New devDept.Eyeshot.Entities.EllipticalArc(drawingPlane, GetRealPlanePoint(Center), RadiusX, RadiusY, GetRealPlanePoint(pt1), GetRealPlanePoint(pt2), False)

            If Not bHighlight Then

                AddAndRefresh(tmp2, m_CurrentLayer, m_CurrentColor)
                Call Invalidate()

            Else

                ' In highlight mode the preview is rebuilt from tmp2, overwriting the arrays just
                ' filled from tmp, so the last preview shown comes from the real-plane arc.
                Call oMath.GetArcVertices(GetWorkingPlanePoint(tmp2.EndPoint).X,
                                          GetWorkingPlanePoint(tmp2.EndPoint).Y,
                                          GetWorkingPlanePoint(tmp2.StartPoint).X,
                                          GetWorkingPlanePoint(tmp2.StartPoint).Y,
                                          GetWorkingPlanePoint(tmp2.Center).X,
                                          GetWorkingPlanePoint(tmp2.Center).Y,
                                          60, XInt2, YInt2, P, True)

                ReDim TrimLineSeg(UboundDblX(XInt2) - 2)
                ReDim TrimLineColor(UboundDblX(XInt2) - 2)

                For A = 1 To UboundDblX(XInt2) - 2
                    ' get vertices for each side 
                    TrimLineSeg(A - 1) = LineToSegment(GetRealPlanePoint(New Point3D(XInt2(A), YInt2(A), P(A))), GetRealPlanePoint(New Point3D(XInt2(A + 1), YInt2(A + 1), P(A + 1))))

                    TrimLineColor(A - 1) = TrimColor

                Next A

            End If

            Return True

        Else

            ' Fewer than two intersections: when an entity is highlighted and bHighlight is set,
            ' the whole ellipse is previewed instead of an arc.
            If HighlightSelectable Then

                If bHighlight Then

                    ' The full ellipse is sampled with nVert (36) vertices; the segments are built
                    ' the same way as for the arc previews.
                    Call oMath.GetEllipseVertices(Center.X, Center.Y, RadiusX, RadiusY, nVert, XInt2, YInt2, P)

                    ReDim TrimLineSeg(UboundDblX(XInt2) - 2)
                    ReDim TrimLineColor(UboundDblX(XInt2) - 2)

                    For A = 1 To UboundDblX(XInt2) - 2

                        ' get vertices for each side 
                        TrimLineSeg(A - 1) = LineToSegment(GetRealPlanePoint(New Point3D(XInt2(A), YInt2(A), P(A))), GetRealPlanePoint(New Point3D(XInt2(A + 1), YInt2(A + 1), P(A + 1))))

                        TrimLineColor(A - 1) = TrimColor

                    Next A

                End If

            End If

            Return True

        End If

    End Function

    ''' <summary>
    ''' Projects two world points to screen pixels with WorldToScreen and returns the 2D segment
    ''' between them, the form stored in TrimLineSeg.
    ''' </summary>
    Private Function LineToSegment(ByVal pt1 As Point3D, ByVal pt2 As Point3D) As devDept.Geometry.Segment2D

        On Error GoTo Err_LineToSegment

        Dim oPt1 As devDept.Geometry.Point2D
        Dim oPt2 As devDept.Geometry.Point2D

        oPt1 = WorldToScreen(pt1)
        oPt2 = WorldToScreen(pt2)

        LineToSegment = New Segment2D(oPt1, oPt2)

        Exit Function

Err_LineToSegment:

        ' Errors are reported through ShowErrorMessage and Resume Next continues after the failing
        ' statement, so the function can still return a segment.
        ShowErrorMessage(Err.Description, "Function LineToSegment", "DraftingViewportLayout.vb")

        Resume Next

    End Function

End Class
End Namespace
