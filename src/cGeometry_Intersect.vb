' Geometry helpers for a CAD model: intersecting two arcs, testing whether a selection rectangle
' touches lines, arcs, ellipses or polylines, and splitting entities stored in a Geometry at a
' given point. ArcArcIntersect fills a CadPoint array, returns its upper bound (-1 for none) and
' encodes each point's status in its layer color. The box tests read results from the
' Line…Intersect routines the same way and count only Blue points as hits. The Break routines
' append a copy of an entity to its Geometry array, then trim the original and the copy so they
' meet at the break point. Most routines report errors through ShowErrorMessage and resume at the
' next statement.
Imports System.Math

Partial Class cGeometry

    ''' <summary>
    ''' Intersects the full circles underlying two arcs, then colors each point by whether it also
    ''' lies within the arcs' angle ranges. Returns 0 for one point, 1 for two, and -1 with iPoints
    ''' left Nothing when the circles are concentric, too far apart or nested.
    ''' </summary>
    Private Function ArcArcIntersect(ByRef ArcA As CadArc, ByRef ArcB As CadArc, ByRef iPoints() As CadPoint) As Short
        On Error GoTo ErrorHandler
        ' Clearing iPoints first means every early -1 return leaves the caller with no stale
        ' points.
        iPoints = Nothing
        Dim CCDist As Double
        Dim R1 As Double
        Dim z As Double
        Dim X3 As Double
        Dim Y3 As Double
        Dim i As Short

        ' Distance between the centers. It is the divisor in every later step, so the zero case is
        ' rejected right after.
        CCDist = Sqrt((ArcB.Center.Y - (ArcA.Center.Y)) ^ 2 + (ArcB.Center.X - (ArcA.Center.X)) ^ 2)

        If CCDist = 0 Then Return -1

        'Too far
        If ArcA.Radius + ArcB.Radius < CCDist Then Return -1
        'B inside A
        If CCDist + ArcB.Radius < ArcA.Radius Then Return -1
        'A inside B
        If CCDist + ArcA.Radius < ArcB.Radius Then Return -1
        ' z is the distance from A's center, along the center line, to the chord through the
        ' intersection points. Example: A at (0,0) r 5 and B at (8,0) r 5 give CCDist 8 and z =
        ' (25 - 25 + 64) / 16 = 4.
        z = (ArcA.Radius ^ 2 - ArcB.Radius ^ 2 + CCDist ^ 2) / (2 * CCDist)
        ' R1 is half the chord length, sqrt(25 - 16) = 3 in the example. Abs keeps tiny negative
        ' rounding results near tangency from reaching Sqrt.
        R1 = Abs(ArcA.Radius ^ 2 - z ^ 2)
        R1 = Sqrt(R1)
        ' (X3, Y3) is the foot of the chord on the center line, (4, 0) in the example.
        X3 = ArcA.Center.X + z * ((ArcB.Center.X - (ArcA.Center.X)) / CCDist)
        Y3 = ArcA.Center.Y + z * ((ArcB.Center.Y - (ArcA.Center.Y)) / CCDist)
        ' Tangent
        If ArcA.Radius = Abs(z) Then
            ReDim iPoints(0)
            iPoints(0).X = X3 + R1 * (ArcB.Center.Y - (ArcA.Center.Y)) / CCDist
            iPoints(0).Y = Y3 - R1 * (ArcB.Center.X - (ArcA.Center.X)) / CCDist
            iPoints(0).Layer.Width = 3
            iPoints(0).Layer.Color = ColorTranslator.ToOle(Color.Blue)
        Else
            ' The two points are offset by R1 along the perpendicular to the center line: (4, -3)
            ' and (4, 3) in the example.
            ReDim iPoints(1)
            iPoints(0).X = X3 + R1 * (ArcB.Center.Y - (ArcA.Center.Y)) / CCDist
            iPoints(0).Y = Y3 - R1 * (ArcB.Center.X - (ArcA.Center.X)) / CCDist
            iPoints(1).X = X3 - R1 * (ArcB.Center.Y - (ArcA.Center.Y)) / CCDist
            iPoints(1).Y = Y3 + R1 * (ArcB.Center.X - (ArcA.Center.X)) / CCDist
            iPoints(0).Layer.Width = 3
            iPoints(1).Layer.Width = 3
            iPoints(0).Layer.Color = ColorTranslator.ToOle(Color.Blue)
            iPoints(1).Layer.Color = ColorTranslator.ToOle(Color.Blue)
        End If
        ' The return value is the upper bound, not the count, so callers loop from 0 to the
        ' result.
        ArcArcIntersect = UBound(iPoints)
        Dim dSP As Double
        ' Points outside A's angle range turn Lime. Starting from Blue, the two passes leave Blue
        ' for points on both arcs, Lime for points outside exactly one arc and Red for points
        ' outside both.
        For i = 0 To UBound(iPoints)
            dSP = ArcPtAngle(ArcA, iPoints(i))
            If Not InsideAngles(dSP, ArcA.Angle1, ArcA.Angle2) Then iPoints(i).Layer.Color = ColorTranslator.ToOle(Color.Lime)
        Next i
        For i = 0 To UBound(iPoints)
            dSP = ArcPtAngle(ArcB, iPoints(i))
            If Not InsideAngles(dSP, ArcB.Angle1, ArcB.Angle2) Then
                ' A point still Blue here was on A, so missing only B makes it Lime. A point
                ' already Lime missed both arcs and becomes Red.
                If Not iPoints(i).Layer.Color = ColorTranslator.ToOle(Color.Blue) Then
                    iPoints(i).Layer.Color = ColorTranslator.ToOle(Color.Red)
                Else
                    iPoints(i).Layer.Color = ColorTranslator.ToOle(Color.Lime)
                End If
            End If
        Next i
        Exit Function
ErrorHandler:
        ShowErrorMessage(Err.Description, "Function ArcArcIntersect", "cGeometry.vb")
        Resume Next
    End Function

    ''' <summary>
    ''' Arc length from the angular span in degrees. When Angle1 &gt; Angle2 the arc runs through 0,
    ''' so 360 is added: Angle1 300 and Angle2 60 give a span of 120 and a length of 120 / 360 * 2 *
    ''' Pi * Radius.
    ''' </summary>
    Private Function ArcLen(ByRef MyArc As CadArc) As Double
        On Error GoTo ErrorHandler
        If MyArc.Angle1 > MyArc.Angle2 Then
            ArcLen = (MyArc.Angle2 + 360 - MyArc.Angle1) / 360 * 2 * Pi * MyArc.Radius
        Else
            ArcLen = (MyArc.Angle2 - MyArc.Angle1) / 360 * 2 * Pi * MyArc.Radius
        End If
        Exit Function
ErrorHandler:
        ShowErrorMessage(Err.Description, "Function ArcLen", "cGeometry.vb")
        Resume Next
    End Function

    ''' <summary>
    ''' Returns the point at MyAngle degrees on the arc's circle, Blue when the angle falls in the
    ''' arc's range and Red otherwise.
    ''' </summary>
    Private Function ArcPt(ByRef MyArc As CadArc, ByRef MyAngle As Double) As CadPoint
        On Error GoTo ErrorHandler
        ArcPt.X = MyArc.Center.X + MyArc.Radius * Cos(MyAngle * Pi / 180)
        ArcPt.Y = MyArc.Center.Y + MyArc.Radius * Sin(MyAngle * Pi / 180)
        ArcPt.Layer.Color = ColorTranslator.ToOle(Color.Blue)
        ArcPt.Layer.Width = 3
        Dim a1 As Double
        Dim a2 As Double
        a1 = MyArc.Angle1
        a2 = MyArc.Angle2

        ' A wrapping arc is unrolled so that a2 >= a1. For an arc from 300 to 60 the range becomes
        ' 300..420, so MyAngle 30 falls below a1 and is marked Red, while 390 stays Blue.
        If a2 < a1 Then a2 = a2 + 360
        If MyAngle < a1 Then
            If a2 > a1 Then
                ArcPt.Layer.Color = ColorTranslator.ToOle(Color.Red)
            Else
                If MyAngle > a2 Then ArcPt.Layer.Color = ColorTranslator.ToOle(Color.Red)
            End If
        Else
            If MyAngle > a1 And MyAngle > a2 And a2 > a1 Then ArcPt.Layer.Color = ColorTranslator.ToOle(Color.Red)
        End If
        Exit Function
ErrorHandler:
        ShowErrorMessage(Err.Description, "Function ArcPt", "cGeometry.vb")
        Resume Next
    End Function

    ''' <summary>
    ''' Angle from the arc's center to MyPoint, as cAngle measures it for the line from center to
    ''' point. ArcArcIntersect compares the result with Angle1 and Angle2.
    ''' </summary>
    Private Function ArcPtAngle(ByRef MyArc As CadArc, ByRef MyPoint As CadPoint)
        On Error GoTo ErrorHandler
        Dim MyLine As New CadLine
        MyLine.P1 = MyArc.Center
        MyLine.P2 = MyPoint
        ArcPtAngle = cAngle(MyLine)
        Exit Function
ErrorHandler:
        ShowErrorMessage(Err.Description, "Function ArcPtAngle", "cGeometry.vb")
        Resume Next
    End Function

    ''' <summary>
    ''' Builds a circular ellipse: both foci sit at the arc's center and P1 lies one radius to the
    ''' right of it.
    ''' </summary>
    Private Function ArcToEllipse(ByRef MyArc As CadArc) As CadEllipse
        On Error GoTo ErrorHandler

        ArcToEllipse.F1 = MyArc.Center
        ArcToEllipse.F2 = MyArc.Center
        ArcToEllipse.P1.X = MyArc.Center.X + MyArc.Radius
        ArcToEllipse.P1.Y = MyArc.Center.Y
        ' A full circle keeps 0..360 unchanged. Any other arc has its angles converted by
        ' EllipseAngle, which is passed the partly built ellipse, so the foci and P1 must be set
        ' first.
        If MyArc.Angle1 = 0 And MyArc.Angle2 = 360 Then
            ArcToEllipse.Angle1 = 0
            ArcToEllipse.Angle2 = 360
        Else
            ArcToEllipse.Angle1 = EllipseAngle(MyArc.Angle1, ArcToEllipse)
            ArcToEllipse.Angle2 = EllipseAngle(MyArc.Angle2, ArcToEllipse)
        End If
        ArcToEllipse.NumPoints = 32
        ArcToEllipse.Layer = MyArc.Layer

        Exit Function
ErrorHandler:
        ShowErrorMessage(Err.Description, "Function ArcToEllipse", "cGeometry.vb")
        Resume Next
    End Function

    ''' <summary>
    ''' Arcsine in radians, computed as atan(x / sqrt(1 - x²)). At x = 1 the divisor is 0, the
    ''' Double division gives +Infinity and Atan returns Pi / 2. For |x| &gt; 1 the square root is
    ''' NaN.
    ''' </summary>
    Private Function ASIN(ByRef X As Double)
        On Error GoTo ErrorHandler
        ASIN = Math.Atan(X / Sqrt(-X * X + 1))
        Exit Function
ErrorHandler:
        ShowErrorMessage(Err.Description, "Function ASIN", "cGeometry.vb")
        Resume Next
    End Function

    ''' <summary>
    ''' Wrapper over Math.Atan that routes errors to ShowErrorMessage. The result is in radians.
    ''' </summary>
    Private Function ATAN(ByRef X As Double)
        On Error GoTo ErrorHandler
        ATAN = Math.Atan(X)
        Exit Function
ErrorHandler:
        ShowErrorMessage(Err.Description, "Function ATAN", "cGeometry.vb")
        Resume Next
    End Function

    ''' <summary>
    ''' SelLine is taken as the diagonal of an axis-aligned box, and each of the box's four edges is
    ''' tested against MyLine. Only edge crossings count, so this code performs no containment test.
    ''' Returns True on the first edge whose first reported point is Blue.
    ''' </summary>
    Private Function BoxLineIntersect(ByRef SelLine As CadLine, ByRef MyLine As CadLine) As Boolean
        On Error GoTo ErrorHandler
        Dim iPoints() As CadPoint = Nothing

        ' First edge: the vertical side from P1 to (P1.X, P2.Y).
        Dim BoxLine As New CadLine
        BoxLine.P1 = SelLine.P1
        BoxLine.P2.X = SelLine.P1.X
        BoxLine.P2.Y = SelLine.P2.Y
        If LineLineIntersect(BoxLine, MyLine, iPoints) <> -1 Then
            If iPoints(0).Layer.Color = ColorTranslator.ToOle(Color.Blue) Then
                Return True
            End If
        End If

        ' Second edge: the horizontal side from P1 to (P2.X, P1.Y).
        BoxLine.P1 = SelLine.P1
        BoxLine.P2.Y = SelLine.P1.Y
        BoxLine.P2.X = SelLine.P2.X
        If LineLineIntersect(BoxLine, MyLine, iPoints) <> -1 Then
            If iPoints(0).Layer.Color = ColorTranslator.ToOle(Color.Blue) Then
                Return True
            End If
        End If

        ' Third and fourth edges start from the opposite corner P2 and close the rectangle.
        BoxLine.P1 = SelLine.P2
        BoxLine.P2.X = SelLine.P1.X
        BoxLine.P2.Y = SelLine.P2.Y
        If LineLineIntersect(BoxLine, MyLine, iPoints) <> -1 Then
            If iPoints(0).Layer.Color = ColorTranslator.ToOle(Color.Blue) Then
                Return True
            End If
        End If

        BoxLine.P1 = SelLine.P2
        BoxLine.P2.Y = SelLine.P1.Y
        BoxLine.P2.X = SelLine.P2.X
        If LineLineIntersect(BoxLine, MyLine, iPoints) <> -1 Then
            If iPoints(0).Layer.Color = ColorTranslator.ToOle(Color.Blue) Then
                Return True
            End If
        End If
        Return False
ErrorHandler:
        ShowErrorMessage(Err.Description, "Function BoxLineIntersect", "cGeometry.vb")
        Resume Next
    End Function

    ''' <summary>
    ''' Same four box edges as BoxLineIntersect, tested against an arc. Any of the returned points
    ''' being Blue counts as a hit.
    ''' </summary>
    Private Function BoxArcIntersect(ByRef SelLine As CadLine, ByRef MyArc As CadArc) As Boolean
        On Error GoTo ErrorHandler
        Dim iPoints() As CadPoint = Nothing

        Dim BoxLine As New CadLine
        Dim j As Short
        Dim i As Short
        BoxLine.P1 = SelLine.P1
        BoxLine.P2.X = SelLine.P1.X
        BoxLine.P2.Y = SelLine.P2.Y
        j = LineArcIntersect(BoxLine, MyArc, iPoints)
        ' When LineArcIntersect returns -1 the loop runs zero times, so an empty iPoints is never
        ' indexed.
        For i = 0 To j
            If iPoints(i).Layer.Color = ColorTranslator.ToOle(Color.Blue) Then
                Return True
            End If
        Next i

        BoxLine.P1 = SelLine.P1
        BoxLine.P2.Y = SelLine.P1.Y
        BoxLine.P2.X = SelLine.P2.X
        j = LineArcIntersect(BoxLine, MyArc, iPoints)
        For i = 0 To j
            If iPoints(i).Layer.Color = ColorTranslator.ToOle(Color.Blue) Then
                Return True
            End If
        Next i

        BoxLine.P1 = SelLine.P2
        BoxLine.P2.X = SelLine.P1.X
        BoxLine.P2.Y = SelLine.P2.Y
        j = LineArcIntersect(BoxLine, MyArc, iPoints)
        For i = 0 To j
            If iPoints(i).Layer.Color = ColorTranslator.ToOle(Color.Blue) Then
                Return True
            End If
        Next i

        BoxLine.P1 = SelLine.P2
        BoxLine.P2.Y = SelLine.P1.Y
        BoxLine.P2.X = SelLine.P2.X
        j = LineArcIntersect(BoxLine, MyArc, iPoints)
        For i = 0 To j
            If iPoints(i).Layer.Color = ColorTranslator.ToOle(Color.Blue) Then
                Return True
            End If
        Next i

        Return False
ErrorHandler:
        ShowErrorMessage(Err.Description, "Function BoxArcIntersect", "cGeometry.vb")
        Resume Next
    End Function

    ''' <summary>
    ''' Same box-edge test, against an ellipse through LineEllipseIntersect.
    ''' </summary>
    Private Function BoxEllipseIntersect(ByRef SelLine As CadLine, ByRef MyEllipse As CadEllipse) As Boolean
        On Error GoTo ErrorHandler
        Dim iPoints() As CadPoint = Nothing

        Dim BoxLine As New CadLine
        Dim j As Short
        Dim i As Short
        BoxLine.P1 = SelLine.P1
        BoxLine.P2.X = SelLine.P1.X
        BoxLine.P2.Y = SelLine.P2.Y
        j = LineEllipseIntersect(BoxLine, MyEllipse, iPoints)
        For i = 0 To j
            If iPoints(i).Layer.Color = ColorTranslator.ToOle(Color.Blue) Then
                Return True
            End If
        Next i

        BoxLine.P1 = SelLine.P1
        BoxLine.P2.Y = SelLine.P1.Y
        BoxLine.P2.X = SelLine.P2.X
        j = LineEllipseIntersect(BoxLine, MyEllipse, iPoints)
        For i = 0 To j
            If iPoints(i).Layer.Color = ColorTranslator.ToOle(Color.Blue) Then
                Return True
            End If
        Next i

        BoxLine.P1 = SelLine.P2
        BoxLine.P2.X = SelLine.P1.X
        BoxLine.P2.Y = SelLine.P2.Y
        j = LineEllipseIntersect(BoxLine, MyEllipse, iPoints)
        For i = 0 To j
            If iPoints(i).Layer.Color = ColorTranslator.ToOle(Color.Blue) Then
                Return True
            End If
        Next i

        BoxLine.P1 = SelLine.P2
        BoxLine.P2.Y = SelLine.P1.Y
        BoxLine.P2.X = SelLine.P2.X
        j = LineEllipseIntersect(BoxLine, MyEllipse, iPoints)
        For i = 0 To j
            If iPoints(i).Layer.Color = ColorTranslator.ToOle(Color.Blue) Then
                Return True
            End If
        Next i

        Return False
ErrorHandler:
        ShowErrorMessage(Err.Description, "Function BoxEllipseIntersect", "cGeometry.vb")
        Resume Next
    End Function

    ''' <summary>
    ''' Tests each segment between consecutive vertices with BoxLineIntersect and stops at the first
    ''' hit. With fewer than two vertices the loop does not run and the default False is returned.
    ''' </summary>
    Private Function BoxPolyLineIntersect(ByRef SelLine As CadLine, ByRef MyPolyLine As CadPolyLine) As Boolean
        On Error GoTo ErrorHandler
        Dim c As Short
        Dim PL As New CadLine
        For c = 1 To UBound(MyPolyLine.Vertex)
            PL.P1 = MyPolyLine.Vertex(c - 1)
            PL.P2 = MyPolyLine.Vertex(c)
            If BoxLineIntersect(SelLine, PL) Then Return True
        Next c
        Exit Function
ErrorHandler:
        ShowErrorMessage(Err.Description, "Function BoxPolyLineIntersect", "cGeometry.vb")
        Resume Next
    End Function

    ''' <summary>
    ''' Splits a line at bPt. The original keeps its start and ends at bPt, and a copy appended at
    ''' the end of Lines runs from bPt to the old end. Example: (0,0)-(10,0) broken at (4,0) leaves
    ''' (0,0)-(4,0) in place and adds (4,0)-(10,0).
    ''' </summary>
    Private Sub BreakLine(ByRef MyGeo As Geometry, ByRef LineNum As Short, ByRef bPt As CadPoint)
        On Error GoTo ErrorHandler
        Dim b As Short
        b = UBound(MyGeo.Lines) + 1
        ReDim Preserve MyGeo.Lines(b)
        MyGeo.Lines(b) = MyGeo.Lines(LineNum)
        MyGeo.Lines(LineNum).P2 = bPt
        MyGeo.Lines(b).P1 = bPt
        Debug.Print(CStr(bPt.X))
        Debug.Print(CStr(bPt.Y))
        Exit Sub
ErrorHandler:
        ShowErrorMessage(Err.Description, "Sub BreakLine", "cGeometry.vb")
        Resume Next
    End Sub

    ''' <summary>
    ''' Splits an arc at the angle from its center to bPt. The original ends at that angle, and a
    ''' copy appended to Arcs starts there.
    ''' </summary>
    Private Sub BreakArc(ByRef MyGeo As Geometry, ByRef ArcNum As Short, ByRef bPt As CadPoint)
        On Error GoTo ErrorHandler
        Dim newA As Short
        Dim a As Double
        a = PtPtAngle(MyGeo.Arcs(ArcNum).Center, bPt)
        ' A full circle has no ends, so its seam is first moved to a + 180, opposite the break
        ' point, which makes the two pieces meet at both a and the seam.
        If MyGeo.Arcs(ArcNum).Angle2 - MyGeo.Arcs(ArcNum).Angle1 = 360 Then
            MyGeo.Arcs(ArcNum).Angle1 = dAngle(a + 180)
            MyGeo.Arcs(ArcNum).Angle2 = dAngle(a + 180 + 360)
        End If
        newA = UBound(MyGeo.Arcs) + 1
        ReDim Preserve MyGeo.Arcs(newA)
        MyGeo.Arcs(newA) = MyGeo.Arcs(ArcNum)
        MyGeo.Arcs(ArcNum).Angle2 = a
        MyGeo.Arcs(newA).Angle1 = a
        Exit Sub
ErrorHandler:
        ShowErrorMessage(Err.Description, "Sub BreakArc", "cGeometry.vb")
        Resume Next
    End Sub

    ''' <summary>
    ''' Same split as BreakArc, but the polar angle about the ellipse center is converted with
    ''' EllipseAngle before it is used as a start or end angle.
    ''' </summary>
    Private Sub BreakEllipse(ByRef MyGeo As Geometry, ByRef EllipseNum As Short, ByRef bPt As CadPoint)
        On Error GoTo ErrorHandler
        Dim newA As Short
        Dim a As Double
        a = PtPtAngle(EllipseCenter(MyGeo.Ellipses(EllipseNum)), bPt)
        a = EllipseAngle(a, MyGeo.Ellipses(EllipseNum))
        If MyGeo.Ellipses(EllipseNum).Angle2 - MyGeo.Ellipses(EllipseNum).Angle1 = 360 Then
            MyGeo.Ellipses(EllipseNum).Angle1 = dAngle(a + 180)
            MyGeo.Ellipses(EllipseNum).Angle2 = dAngle(a + 180 + 360)
        End If
        newA = UBound(MyGeo.Ellipses) + 1
        ReDim Preserve MyGeo.Ellipses(newA)
        MyGeo.Ellipses(newA) = MyGeo.Ellipses(EllipseNum)
        MyGeo.Ellipses(EllipseNum).Angle2 = a
        MyGeo.Ellipses(newA).Angle1 = a
        Exit Sub
ErrorHandler:
        ShowErrorMessage(Err.Description, "Sub BreakEllipse", "cGeometry.vb")
        Resume Next
    End Sub

    ''' <summary>
    ''' Converts the spline to a polyline, replaces the spline with it in MyGeo, and breaks that
    ''' polyline. The conversion runs before RemoveGeo because it reads MyGeo.Splines(SplineNum).
    ''' </summary>
    Private Sub BreakSpline(ByRef MyGeo As Geometry, ByRef SplineNum As Short, ByRef bPt As CadPoint)
        On Error GoTo ErrorHandler
        Dim MyPL As CadPolyLine
        MyPL = SplineToPolyLine(MyGeo.Splines(SplineNum))
        RemoveGeo(MyGeo, "Spline", SplineNum)
        Dim newA As Short
        newA = UBound(MyGeo.PolyLines) + 1
        ReDim Preserve MyGeo.PolyLines(newA)
        MyGeo.PolyLines(newA) = MyPL
        BreakPolyLine(MyGeo, newA, bPt)
ErrorHandler:
        newA = 0
        Resume Next
    End Sub

    ''' <summary>
    ''' Splits a polyline at bPt, which must lie on one of its segments. The original keeps the
    ''' vertices up to that segment and ends at bPt. A copy appended to PolyLines starts at bPt and
    ''' holds the rest. Example: (0,0),(10,0),(10,10) broken at (5,0) gives (0,0),(5,0) and
    ''' (5,0),(10,0),(10,10).
    ''' </summary>
    Private Sub BreakPolyLine(ByRef MyGeo As Geometry, ByRef PolyLineNum As Short, ByRef bPt As CadPoint)
        On Error GoTo ErrorHandler
        Dim PtCnt As Short
        Dim FirstPt As Short
        Dim OldPtFound As Boolean
        Dim PL As New CadLine
        Dim NewA As Short
        Dim MyPL As CadPolyLine
        NewA = UBound(MyGeo.PolyLines) + 1
        ReDim Preserve MyGeo.PolyLines(NewA)
        MyGeo.PolyLines(NewA) = MyGeo.PolyLines(PolyLineNum)
        ' MyPL holds the pre-split vertex list, which the loop reads while both polylines are
        ' resized.
        MyPL = MyGeo.PolyLines(PolyLineNum)
        PL.P1 = MyPL.Vertex(0)
        ' The original is cut back to its first vertex and regrown one vertex at a time until the
        ' break segment is found.
        ReDim Preserve MyGeo.PolyLines(PolyLineNum).Vertex(0)
        ReDim Preserve MyGeo.PolyLines(NewA).Vertex(1)
        MyGeo.PolyLines(PolyLineNum).Vertex(0) = MyPL.Vertex(0)
        For PtCnt = 1 To UBound(MyPL.Vertex)
            PL.P2 = MyPL.Vertex(PtCnt)
            If Not OldPtFound Then
                ReDim Preserve MyGeo.PolyLines(PolyLineNum).Vertex(PtCnt)
                MyGeo.PolyLines(PolyLineNum).Vertex(PtCnt) = MyPL.Vertex(PtCnt)
            Else
                ' After the break, vertices go into the copy shifted by FirstPt, the index of the
                ' break segment's start, so the copy's index 1 is the segment's far end.
                ReDim Preserve MyGeo.PolyLines(NewA).Vertex(PtCnt - FirstPt)
                MyGeo.PolyLines(NewA).Vertex(PtCnt - FirstPt) = MyPL.Vertex(PtCnt)
            End If
            ' Only the first segment containing bPt is used. If no segment contains it, the
            ' original is rebuilt unchanged and the copy keeps only its first two vertices.
            If PtInLine(PL, bPt) And Not OldPtFound Then
                MyGeo.PolyLines(PolyLineNum).Vertex(PtCnt) = bPt
                MyGeo.PolyLines(NewA).Vertex(0) = bPt
                MyGeo.PolyLines(NewA).Vertex(1) = MyPL.Vertex(PtCnt)
                FirstPt = PtCnt - 1
                OldPtFound = True
            End If
            PL.P1 = PL.P2
        Next PtCnt

        Exit Sub
ErrorHandler:
        ShowErrorMessage(Err.Description, "Sub BreakPolyLine", "cGeometry.vb")
        Resume Next
    End Sub

    ''' <summary>
    ''' For a closed arc, one spanning 360 degrees or 0, moves the start to the angle toward MPt,
    ''' keeping a full 360 span. MyArc is changed in place. Returns True only then.
    ''' </summary>
    Private Function CheckArcStart(ByRef MyArc As CadArc, ByRef MPt As CadPoint) As Boolean
        On Error GoTo ErrorHandler
        Dim a As Double
        If MyArc.Angle2 - MyArc.Angle1 = 360 Or MyArc.Angle2 - MyArc.Angle1 = 0 Then
            a = PtPtAngle(MyArc.Center, MPt)
            MyArc.Angle1 = a
            MyArc.Angle2 = a + 360
            CheckArcStart = True
        End If
        Exit Function
ErrorHandler:
        ShowErrorMessage(Err.Description, "Function CheckArcStart", "cGeometry.vb")
        Resume Next
    End Function

    ''' <summary>
    ''' The same restart as CheckArcStart for a closed ellipse, measured from the ellipse center.
    ''' </summary>
    Private Function CheckEllipseStart(ByRef MyEllipse As CadEllipse, ByRef MPt As CadPoint) As Boolean
        On Error GoTo ErrorHandler
        Dim a As Double
        If MyEllipse.Angle2 - MyEllipse.Angle1 = 360 Or MyEllipse.Angle2 - MyEllipse.Angle1 = 0 Then
            a = PtPtAngle(EllipseCenter(MyEllipse), MPt)
            MyEllipse.Angle1 = a
            MyEllipse.Angle2 = a + 360
            CheckEllipseStart = True
        End If
        Exit Function
ErrorHandler:
        ShowErrorMessage(Err.Description, "Function CheckEllipseStart", "cGeometry.vb")
        Resume Next
    End Function

    ''' <summary>
    ''' Releases the caller's whole Geometry array, because the parameter is ByRef.
    ''' </summary>
    Private Sub ClearGeo(ByRef MyGeo() As Geometry)
        On Error GoTo ErrorHandler
        MyGeo = Nothing
        Exit Sub
ErrorHandler:
        ShowErrorMessage(Err.Description, "Sub ClearGeo", "cGeometry.vb")
        Resume Next
    End Sub
End Class
