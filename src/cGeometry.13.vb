' Finds where pairs of drawing entities (line with arc, line with ellipse, arc with ellipse, line
' with line) cross, plus two small helpers for an angle at a vertex and a range test. Each
' intersect routine moves the second shape's geometry into a frame centred on the arc or ellipse,
' solves the closed-form equations there, maps the roots back and fills the ByRef iPoints array.
' Each one returns the upper index of iPoints, or -1 with iPoints left as Nothing when nothing is
' found. Every found point gets width 3 and a colour that records whether it lies within each
' entity's bounded extent.
Partial Class cGeometry
#Region "Intersect"
    ''' <summary>
    ''' Returns 0 for a single (tangent) point, 1 for two points, or -1 when the infinite line
    ''' misses the circle. Colours: Blue means on both the segment and the arc span. Red means off
    ''' the arc span only. Yellow means off the segment only. Lime means off both.
    ''' </summary>
    Private Function LineArcIntersect(ByRef MyLine As CadLine,
                                      ByRef MyArc As CadArc,
                                      ByRef iPoints() As CadPoint) As Short

        'Intersect Line with Arc
        'If there are no intersections Return -1

        On Error GoTo Err_Renamed
        ' Cleared first so callers see Nothing whenever the function returns -1.
        iPoints = Nothing

        Dim M, Q, A As Double
        Dim I As Short
        Dim MyAngle1, MyAngle2 As Double
        Dim trLine As New CadLine 'translated line
        Dim X, Y, X2, Y2 As Double

        'translate line to origin
        trLine = MoveLine(MyLine, -MyArc.Center.X, -MyArc.Center.Y)
        'line equation is y=mx+q
        M = CSlope(trLine)
        Q = trLine.P1.Y - M * trLine.P1.X
        ' A is the radius. The roots below solve x^2+y^2=A^2 with y=Mx+Q. Abs under the square
        ' root keeps a negative discriminant from raising an error; such misses are caught by the
        ' distance check further down.
        A = MyArc.Radius

        'Solve equations
        X = (-(Math.Sqrt(Math.Abs(A ^ 2 * (M ^ 2 + 1) - Q ^ 2)) + Q * M)) / (M ^ 2 + 1)
        Y = M * X + Q
        X2 = ((Math.Sqrt(Math.Abs(A ^ 2 * (M ^ 2 + 1) - Q ^ 2)) - Q * M)) / (M ^ 2 + 1)
        Y2 = M * X2 + Q

        'If only one intersection point found
        If X = X2 And Y = Y2 Then
            ' Only an exact floating-point match of both roots counts as tangent, so near-tangent
            ' lines still produce two almost equal points.
            ReDim iPoints(0)
            iPoints(0).X = X + MyArc.Center.X
            iPoints(0).Y = Y + MyArc.Center.Y
            iPoints(0).Layer.Color = ColorTranslator.ToOle(Color.Blue)
            iPoints(0).Layer.Width = 3
            LineArcIntersect = 0
        Else
            ' Both roots are shifted back by the arc centre to return to drawing coordinates.
            ReDim iPoints(1)
            iPoints(0).X = X + MyArc.Center.X
            iPoints(0).Y = Y + MyArc.Center.Y
            iPoints(0).Layer.Color = ColorTranslator.ToOle(Color.Blue)
            iPoints(0).Layer.Width = 3
            iPoints(1).X = X2 + MyArc.Center.X
            iPoints(1).Y = Y2 + MyArc.Center.Y
            iPoints(1).Layer.Color = ColorTranslator.ToOle(Color.Blue)
            iPoints(1).Layer.Width = 3
            LineArcIntersect = 1
        End If

        'check if intersection points are inside the circle
        For I = 0 To UBound(iPoints)
            ' Example: radius 5 at the origin with line y=6 gives a discriminant of 25-36=-11. Abs
            ' makes the roots (±3.317, 6), which lie about 6.86 from the centre, more than 0.0005
            ' beyond the radius, so the result is -1. With y=3 the roots (±4, 3) sit exactly on
            ' the circle and pass.
            If PtLen(iPoints(I), MyArc.Center) - A > 0.0005 Then
                iPoints = Nothing
                Return -1
            End If
        Next

        'Get angle1 and 2
        MyAngle1 = MyArc.Angle1
        MyAngle2 = MyArc.Angle2

        'Check if angle2 > angle1
        If MyAngle2 < MyAngle1 Then
            ' Unwraps a span that crosses 0 degrees. For example, 300 to 30 becomes 300 to 390, so
            ' the range passed to InsideAngles is increasing.
            MyAngle2 += 360
        End If

        For I = 0 To UBound(iPoints)
            Dim tmpangle As Double = PtPtAngle(MyArc.Center, iPoints(I))
            'Compare angle
            If InsideAngles(tmpangle, MyAngle1, MyAngle2) = False Then
                ' The arc-span test runs before the segment test. The segment test then reads the
                ' colour to tell Yellow (only off the line) from Lime (off both).
                iPoints(I).Layer.Color = ColorTranslator.ToOle(Color.Red)
            End If
            If PtInLine(MyLine, iPoints(I)) = False Then
                If iPoints(I).Layer.Color = ColorTranslator.ToOle(Color.Blue) Then
                    iPoints(I).Layer.Color = ColorTranslator.ToOle(Color.Yellow)
                Else
                    iPoints(I).Layer.Color = ColorTranslator.ToOle(Color.Lime)
                End If
            End If

        Next

        ' Returning here keeps execution from falling into the error label.
        Return LineArcIntersect
Err_Renamed:
        ShowErrorMessage(Err.Description, "Function LineArcIntersect", "cGeometry.vb")
        ' Resume Next continues after the failing statement, so a partly filled iPoints can still
        ' be returned.
        Resume Next
    End Function


    ''' <summary>
    ''' The ellipse is described by foci F1, F2 and a point P1 on it. The line is brought into the
    ''' ellipse's axis-aligned frame and intersected there. Returns 0 or 1 as the upper index, or
    ''' -1. Colours follow the same order as LineArcIntersect, with the segment test done by
    ''' PtInLine.
    ''' </summary>
    Private Function LineEllipseIntersect(ByRef MyLine As CadLine,
                                          ByRef MyEllipse As CadEllipse,
                                          ByRef iPoints() As CadPoint) As Short

        Dim Index As Short
        iPoints = Nothing

        Dim MyAxis, mFocal As Double
        Dim MyAngle1, MyAngle2 As Double
        Dim MyRadiusX, MyRadiusY As Double
        Dim cy, ca, elRotation As Double
        Dim X, Y, X2, Y2 As Double
        Dim trLine As New CadLine
        Dim trPoint As New CadPoint
        Dim MiL, Qi As Double
        Dim pLine As Boolean

        On Error GoTo Err_Renamed

        MyAngle1 = MyEllipse.Angle1
        MyAngle2 = MyEllipse.Angle2
        If MyAngle2 < MyAngle1 Then MyAngle2 += 360

        'Get semiAxis
        mFocal = PtLen(MyEllipse.F1, MyEllipse.F2)
        ' Sum of distances from any ellipse point to both foci equals the full major axis 2a.
        ' MyRadiusX below is therefore a.
        MyAxis = PtLen(MyEllipse.F1, MyEllipse.P1) + PtLen(MyEllipse.F2, MyEllipse.P1)

        'Get semiradius
        MyRadiusX = MyAxis / 2
        ' b = sqrt(a^2 - c^2), where c is half the focal distance. For example, a=5 and foci 8
        ' apart give b=3.
        MyRadiusY = Math.Sqrt((MyAxis / 2) ^ 2 - (mFocal / 2) ^ 2)
        cy = (MyEllipse.F1.X + MyEllipse.F2.X) / 2
        ca = (MyEllipse.F1.Y + MyEllipse.F2.Y) / 2

        'Get rotation
        elRotation = PtPtAngle(MyEllipse.F1, MyEllipse.F2)
        ' Coincident foci make a circle, where the F1 to F2 angle has no meaning, so rotation is
        ' forced to 0.
        If MyEllipse.F1.X = MyEllipse.F2.X And MyEllipse.F1.Y = MyEllipse.F2.Y Then elRotation = 0

        'Rotate and translate line
        trLine = MyLine
        ' The line is rotated about the ellipse centre by the negative axis angle, then shifted by
        ' the negative centre, so the ellipse becomes x^2/a^2 + y^2/b^2 = 1 at the origin.
        If elRotation <> 0 Then trLine = RotateLine(MyLine, EllipseCenter(MyEllipse), -elRotation)

        'Translate line to origin
        trLine = MoveLine(trLine, -cy, -ca)

        'Check if line is parallel to Y axis
        'line equation is y=mx+q
        MiL = CSlope(trLine)
        Qi = trLine.P1.Y - MiL * trLine.P1.X
        ' A line that is vertical in the local frame has no usable y=mx+q form, so pLine switches
        ' to the alternate branch.
        If Math.Abs(cAngle(trLine) - 90) < 0.001 Or Math.Abs(cAngle(trLine) - 270) < 0.001 Then
            pLine = True
        End If
        ' Also flags a line perpendicular to the major axis, using exact equality of the angle
        ' difference.
        If Math.Abs(elRotation - cAngle(MyLine)) = 90 Or Math.Abs(elRotation - cAngle(MyLine)) = 270 Then
            pLine = True
        End If
        'get intersection for x
        If pLine = False Then
            ' First root of the line substituted into the ellipse: x = (-a^2*m*q -
            ' a*b*sqrt(a^2*m^2 + b^2 - q^2)) / (a^2*m^2 + b^2).
            X = -(MyRadiusX * (MyRadiusY * Math.Sqrt(Math.Abs(MyRadiusX ^ 2 * MiL ^ 2 + _
                 MyRadiusY ^ 2 - Qi ^ 2)) + MyRadiusX * Qi * MiL)) / (MyRadiusX ^ 2 * MiL ^ 2 + _
                 MyRadiusY ^ 2)
            Y = MiL * X + Qi
        Else
            X = trLine.P1.X
            Y = MyRadiusY * (MyRadiusY * Qi - MyRadiusX * MiL * Math.Sqrt(Math.Abs(MyRadiusX ^ 2 * MiL ^ 2 + _
                 MyRadiusY ^ 2 - Qi ^ 2))) / (MyRadiusX ^ 2 * MiL ^ 2 + MyRadiusY ^ 2)
        End If
        'rotate and translate back point
        trPoint.Layer.Width = 3
        trPoint.Layer.Color = ColorTranslator.ToOle(Color.Blue)
        trPoint.X = RotX(X, Y, elRotation) + cy
        trPoint.Y = RotY(X, Y, elRotation) + ca
        ' A root counts as on the ellipse only if its focal-distance sum matches MyAxis when both
        ' are formatted to three decimals. If the first root fails, the function returns -1
        ' without evaluating the second.
        If NumberToString(PtLen(trPoint, MyEllipse.F1) + PtLen(trPoint, MyEllipse.F2), "0.000") = NumberToString(MyAxis, "0.000") Then
            ReDim iPoints(Index)
            iPoints(Index) = trPoint
            'Is the point inside angles?
            Dim tmpangle As Double = EllipseAngle(PtPtAngle(EllipseCenter(MyEllipse), trPoint), MyEllipse)
            If (InsideAngles(tmpangle, MyAngle1, MyAngle2) = False) Then
                iPoints(Index).Layer.Color = ColorTranslator.ToOle(Color.Red)
            End If
            ' Tests the point against the original, unrotated segment, since trPoint is already
            ' back in drawing coordinates.
            If PtInLine(MyLine, trPoint) = False Then
                If iPoints(Index).Layer.Color = ColorTranslator.ToOle(Color.Blue) Then
                    iPoints(Index).Layer.Color = ColorTranslator.ToOle(Color.Yellow)
                Else
                    iPoints(Index).Layer.Color = ColorTranslator.ToOle(Color.Lime)
                End If
            End If
            Index += 1
        Else
            Return -1
        End If

        'Get intersection for x
        If pLine = False Then
            X2 = (MyRadiusX * (MyRadiusY * Math.Sqrt(Math.Abs(MyRadiusX ^ 2 * MiL ^ 2 + _
                 MyRadiusY ^ 2 - Qi ^ 2)) - MyRadiusX * Qi * MiL)) / (MyRadiusX ^ 2 * MiL ^ 2 + _
                 MyRadiusY ^ 2)
            Y2 = MiL * X2 + Qi
        Else
            X2 = trLine.P1.X
            Y2 = (-MyRadiusY * (MyRadiusY * Qi - MyRadiusX * MiL * Math.Sqrt(Math.Abs(MyRadiusX ^ 2 * MiL ^ 2 + _
                 MyRadiusY ^ 2 - Qi ^ 2)))) / (MyRadiusX ^ 2 * MiL ^ 2 + MyRadiusY ^ 2)
        End If
        'rotate and translate back
        trPoint.X = RotX(X2, Y2, elRotation) + cy
        trPoint.Y = RotY(X2, Y2, elRotation) + ca
        'if 2 points are different
        If X <> X2 Or Y <> Y2 Then
            ' The second root is added whenever its local coordinates differ from the first; equal
            ' roots mean a tangent and leave a single point.
            ReDim Preserve iPoints(Index)
            iPoints(Index) = trPoint
            'Is the point inside angles?
            Dim tmpangle As Double = EllipseAngle(PtPtAngle(EllipseCenter(MyEllipse), trPoint), MyEllipse)
            If (InsideAngles(tmpangle, MyAngle1, MyAngle2) = False) Then
                iPoints(Index).Layer.Color = ColorTranslator.ToOle(Color.Red)
            End If
            If PtInLine(MyLine, trPoint) = False Then
                If iPoints(Index).Layer.Color = ColorTranslator.ToOle(Color.Blue) Then
                    iPoints(Index).Layer.Color = ColorTranslator.ToOle(Color.Yellow)
                Else
                    iPoints(Index).Layer.Color = ColorTranslator.ToOle(Color.Lime)
                End If
            End If
            Index += 1
        End If
        ' Index counts stored points, so Index - 1 is the upper bound of iPoints.
        Return Index - 1
Err_Renamed:
        ' No message is shown here; execution resumes silently at the next statement.
        Resume Next
    End Function


    ''' <summary>
    ''' Intersects an arc with an ellipse given by foci and a point on it, working in the ellipse's
    ''' local frame. Can store up to four symmetric points and return up to 3. The second colour
    ''' test checks the arc's angular span instead of a segment.
    ''' </summary>
    Private Function ZZ_MATH_ArcEllipseIntersect(ByRef MyArc As CadArc,
                                                 ByRef MyEllipse As CadEllipse,
                                                 ByRef iPoints() As CadPoint) As Short

        On Error GoTo Err_Renamed
        iPoints = Nothing
        Dim MyAxis, mFocal As Double
        Dim MyAngle1, MyAngle2 As Double
        Dim MyRadiusX, MyRadiusY As Double
        Dim cy, ca, elRotation As Double
        Dim R As Double
        Dim X, Y, X2, Y2 As Double
        Dim Index As Short
        Dim trArc As New CadArc
        Dim ArcAngle1, ArcAngle2 As Double

        MyAngle1 = MyEllipse.Angle1
        MyAngle2 = MyEllipse.Angle2
        If MyAngle2 < MyAngle1 Then MyAngle2 += 360
        'Get semiAxis
        mFocal = PtLen(MyEllipse.F1, MyEllipse.F2)
        MyAxis = PtLen(MyEllipse.F1, MyEllipse.P1) + PtLen(MyEllipse.F2, MyEllipse.P1)
        'Get semiradius
        MyRadiusX = MyAxis / 2
        MyRadiusY = Math.Sqrt((MyAxis / 2) ^ 2 - (mFocal / 2) ^ 2)
        cy = (MyEllipse.F1.X + MyEllipse.F2.X) / 2
        ca = (MyEllipse.F1.Y + MyEllipse.F2.Y) / 2
        'Get rotation
        elRotation = PtPtAngle(MyEllipse.F1, MyEllipse.F2)
        If MyEllipse.F1.X = MyEllipse.F2.X And MyEllipse.F1.Y = MyEllipse.F2.Y Then elRotation = 0

        'Rotate and translate arc
        trArc = RotateArc(MyArc, EllipseCenter(MyEllipse), -elRotation)
        trArc = MoveArc(trArc, -cy, -ca)
        ' The root formula treats the arc as a circle of radius R centred on the ellipse centre;
        ' only trArc's radius enters it. Example: a=5, b=3, R=4 gives X = 5*sqrt(7)/4 ≈ 3.307 and
        ' Y = sqrt(16 - 10.9375) = 2.25, which satisfies both curves.
        R = trArc.Radius
        ' Arc angles come from the original arc because the colour test measures angles from
        ' MyArc.Center in drawing coordinates.
        ArcAngle1 = MyArc.Angle1
        ArcAngle2 = MyArc.Angle2
        If ArcAngle2 < ArcAngle1 Then ArcAngle2 += 360

        'Get intersection for x
        X = ((MyRadiusX * Math.Sqrt(Math.Abs(R ^ 2 - (MyRadiusY) ^ 2))) / Math.Sqrt(Math.Abs(MyRadiusX ^ 2 - MyRadiusY ^ 2)))
        ' Y is the positive root; the mirrored points on the -Y side of the ellipse frame are
        ' added below.
        Y = Math.Sqrt(Math.Abs(R ^ 2 - (X ^ 2)))

        'rotate and translate back point
        Dim trPoint As New CadPoint
        trPoint.Layer.Width = 3
        trPoint.Layer.Color = ColorTranslator.ToOle(Color.Blue)
        trPoint.X = RotX(X, Y, elRotation) + cy
        trPoint.Y = RotY(X, Y, elRotation) + ca
        ' Same three-decimal focal-sum test as for lines. It catches R outside the range b to a,
        ' where Abs hid an imaginary root.
        If NumberToString(PtLen(trPoint, MyEllipse.F1) + PtLen(trPoint, MyEllipse.F2), "0.000") = NumberToString(MyAxis, "0.000") Then
            ReDim iPoints(Index)
            iPoints(Index) = trPoint
            'Is the point inside angles?
            Dim tmpangle As Double = EllipseAngle(PtPtAngle(EllipseCenter(MyEllipse), trPoint), MyEllipse)
            If (InsideAngles(tmpangle, MyAngle1, MyAngle2) = False) Then
                iPoints(Index).Layer.Color = ColorTranslator.ToOle(Color.Red)
            End If
            If InsideAngles(PtPtAngle(MyArc.Center, trPoint), ArcAngle1, ArcAngle2) = False Then
                If iPoints(Index).Layer.Color = ColorTranslator.ToOle(Color.Blue) Then
                    iPoints(Index).Layer.Color = ColorTranslator.ToOle(Color.Yellow)
                Else
                    iPoints(Index).Layer.Color = ColorTranslator.ToOle(Color.Lime)
                End If
            End If
            Index += 1
        Else
            Return -1
        End If

        'Get intersection for x
        X2 = -((MyRadiusX * Math.Sqrt(Math.Abs(R ^ 2 - (MyRadiusY) ^ 2))) / Math.Sqrt(Math.Abs(MyRadiusX ^ 2 - MyRadiusY ^ 2)))
        ' X2 is -X and Y2 is computed from X, so Y2 always equals Y. The two points differ unless
        ' X is 0.
        Y2 = Math.Sqrt(Math.Abs(R ^ 2 - (X ^ 2)))
        'rotate and translate back
        trPoint.X = RotX(X2, Y2, elRotation) + cy
        trPoint.Y = RotY(X2, Y2, elRotation) + ca
        'if 2 points are different
        If X <> X2 Or Y <> Y2 Then
            ReDim Preserve iPoints(Index)
            iPoints(Index) = trPoint
            'Is the point inside angles?
            Dim tmpangle As Double = EllipseAngle(PtPtAngle(EllipseCenter(MyEllipse), trPoint), MyEllipse)
            If (InsideAngles(tmpangle, MyAngle1, MyAngle2) = False) Then
                iPoints(Index).Layer.Color = ColorTranslator.ToOle(Color.Red)
            End If
            If InsideAngles(PtPtAngle(MyArc.Center, trPoint), ArcAngle1, ArcAngle2) = False Then
                If iPoints(Index).Layer.Color = ColorTranslator.ToOle(Color.Blue) Then
                    iPoints(Index).Layer.Color = ColorTranslator.ToOle(Color.Yellow)
                Else
                    iPoints(Index).Layer.Color = ColorTranslator.ToOle(Color.Lime)
                End If
            End If
            Index += 1
        End If
        'Mirror points on the -Y side
        If Y <> 0 Then
            ' When Y is not 0, the points below the major axis are added: one per distinct X. With
            ' the example above this gives four points and a return value of 3.
            For Each mX As Double In If(X <> X2, New Double() {X, X2}, New Double() {X})
                trPoint.X = RotX(mX, -Y, elRotation) + cy
                trPoint.Y = RotY(mX, -Y, elRotation) + ca
                ReDim Preserve iPoints(Index)
                iPoints(Index) = trPoint
                'Is the point inside angles?
                Dim mAngle As Double = EllipseAngle(PtPtAngle(EllipseCenter(MyEllipse), trPoint), MyEllipse)
                If (InsideAngles(mAngle, MyAngle1, MyAngle2) = False) Then
                    iPoints(Index).Layer.Color = ColorTranslator.ToOle(Color.Red)
                End If
                If InsideAngles(PtPtAngle(MyArc.Center, trPoint), ArcAngle1, ArcAngle2) = False Then
                    If iPoints(Index).Layer.Color = ColorTranslator.ToOle(Color.Blue) Then
                        iPoints(Index).Layer.Color = ColorTranslator.ToOle(Color.Yellow)
                    Else
                        iPoints(Index).Layer.Color = ColorTranslator.ToOle(Color.Lime)
                    End If
                End If
                Index += 1
            Next
        End If
        Return Index - 1
Err_Renamed:
        ShowErrorMessage(Err.Description, "Function ZZ_MATH_ArcEllipseIntersect", "cGeometry.vb")
        Resume Next
    End Function

    ''' <summary>
    ''' Intersects the two infinite lines, returning 0 with one point or -1 when they are parallel.
    ''' The colour records which segments actually contain the point.
    ''' </summary>
    Private Function LineLineIntersect(ByRef Line1 As CadLine,
                                       ByRef Line2 As CadLine,
                                       ByRef iPoints() As CadPoint) As Short

        On Error GoTo Err_Renamed

        Dim v1(2) As CadPoint
        Dim det, gi1, gi2 As Double
        Dim iType As Short
        Dim isThere As Boolean

        ' v1(0) runs from Line2.P1 to Line1.P1, and v1(1) and v1(2) are the direction vectors of
        ' the two lines.
        iPoints = Nothing

        '//Get vector for point line1 -> line 2
        v1(0).X = Line1.P1.X - Line2.P1.X
        v1(0).Y = Line1.P1.Y - Line2.P1.Y
        v1(1).X = Line1.P2.X - Line1.P1.X
        v1(1).Y = Line1.P2.Y - Line1.P1.Y
        v1(2).X = Line2.P2.X - Line2.P1.X
        v1(2).Y = Line2.P2.Y - Line2.P1.Y

        ' Stays -1 unless a determinant is found, which selects the -1 result below.
        iType = -1
        ' Cross product of the two directions. It is zero for parallel or collinear lines, and
        ' those return -1.
        det = v1(2).Y * v1(1).X - v1(2).X * v1(1).Y
        '//If determinante <> 0 Then two lines intercept
        isThere = det <> 0

        If isThere Then
            ReDim iPoints(0)
            ' gi1 and gi2 are the parameters along Line1 and Line2 where the lines meet. Example:
            ' (0,0)-(2,0) against (1,-1)-(1,1) gives det 4, gi1 = 2/4 = 0.5 and gi2 = 0.5, so the
            ' point is (1,0).
            gi1 = (v1(2).X * v1(0).Y - v1(2).Y * v1(0).X) / det
            gi2 = (v1(1).X * v1(0).Y - v1(1).Y * v1(0).X) / det
            ' Bit 1 is set when the point lies within segment 1 and bit 2 when it lies within
            ' segment 2. Both IIf branches are evaluated either way.
            iType = CShort(IIf(IsBetween(gi1, 0.0, 1.0, True), 1, 0) Or IIf(IsBetween(gi2, 0.0, 1.0, True), 2, 0))
            'intersection point
            iPoints(0).X = Line1.P1.X + gi1 * v1(1).X
            iPoints(0).Y = Line1.P1.Y + gi1 * v1(1).Y
        End If
        ' 3 gives Blue for on both segments, 1 gives Red for on Line1 only, 2 gives Lime for on
        ' Line2 only, and 0 gives Yellow for on neither.
        Select Case iType
            Case -1
                LineLineIntersect = -1
            Case 0
                iPoints(0).Layer.Color = ColorTranslator.ToOle(Color.Yellow)
                iPoints(0).Layer.Width = 3
                LineLineIntersect = 0
            Case 1
                iPoints(0).Layer.Color = ColorTranslator.ToOle(Color.Red)
                iPoints(0).Layer.Width = 3
                LineLineIntersect = 0
            Case 2
                iPoints(0).Layer.Color = ColorTranslator.ToOle(Color.Lime)
                iPoints(0).Layer.Width = 3
                LineLineIntersect = 0
            Case 3
                iPoints(0).Layer.Color = ColorTranslator.ToOle(Color.Blue)
                iPoints(0).Layer.Width = 3
                LineLineIntersect = 0
        End Select
        Return LineLineIntersect

Err_Renamed:
        ShowErrorMessage(Err.Description, "Function LineLineIntersect", "cGeometry.vb")
        Resume Next
    End Function
    ''' <summary>
    ''' Angle at vertex P2, from the ray toward P1 to the ray toward P3, passed through dAngle.
    ''' </summary>
    Private Function TriPtAngle(ByRef P1 As CadPoint,
                              ByRef P2 As CadPoint,
                              ByRef P3 As CadPoint) As Double

        On Error GoTo Err_Renamed

        Dim l1 As New CadLine
        Dim l2 As New CadLine

        l1.P1 = P2
        l1.P2 = P1

        l2.P1 = P2
        l2.P2 = P3

        ' Degenerate inputs are tested in this order and the first match wins. A collapsed ray
        ' falls back to the other ray's own angle. P1 = P3 uses l2's angle instead of the zero
        ' difference.
        If P1.X = P2.X And P1.Y = P2.Y Then
            TriPtAngle = cAngle(l2)
        ElseIf P2.X = P3.X And P2.Y = P3.Y Then
            TriPtAngle = cAngle(l1)
        ElseIf P3.X = P1.X And P3.Y = P1.Y Then
            TriPtAngle = cAngle(l2)
        Else
            ' Example: P1 along +X and P3 along +Y from P2 give 90 - 0 = 90 before dAngle.
            TriPtAngle = cAngle(l2) - cAngle(l1)
        End If

        TriPtAngle = dAngle(TriPtAngle)
        Return TriPtAngle

Err_Renamed:
        ShowErrorMessage(Err.Description, "Function TriPtAngle", "cGeometry.vb")
        Resume Next
    End Function
    ''' <summary>
    ''' Parameters are Object, so comparisons bind at run time on whatever values are passed, such
    ''' as the Doubles from LineLineIntersect.
    ''' </summary>
    Private Function IsBetween(ByVal vTestData As Object,
                         ByVal vLowerBound As Object,
                         ByVal vUpperBound As Object,
                         Optional ByVal bInclusive As Boolean = True) As Boolean

        'Function finds out if the object test data is between vlowerBound and vUpperBound
        'if bInclusve = true then vLowerbound <= vTestData <= vUpperBound
        'else vLowerBound < vTestData < vUpperBound

        Dim vtemp As Object

        On Error GoTo Err_Renamed

        'check if lower and upper are equal
        If vLowerBound = vUpperBound Then
            ' Equal bounds leave the result at its default, False, even when vTestData equals
            ' them.
            Exit Function
        End If

        'check if lower bound is higher than upper bound
        If vLowerBound > vUpperBound Then
            ' Reversed bounds are swapped, so IsBetween(x, 1, 0) tests the same range as
            ' IsBetween(x, 0, 1).
            vtemp = vLowerBound
            vLowerBound = vUpperBound
            vUpperBound = vtemp
        End If
        ' For example, with the range 0 to 1, a value of 1.0 passes when inclusive and fails when
        ' exclusive.
        If bInclusive Then
            'If Inclusive is set to True
            IsBetween = vTestData >= vLowerBound And vTestData <= vUpperBound
        Else
            'If Inclusive is set to False
            IsBetween = vTestData > vLowerBound And vTestData < vUpperBound
        End If
        Exit Function

Err_Renamed:
        ShowErrorMessage(Err.Description, "Function IsBetween", "cGeometry.vb")
        Resume Next
    End Function
#End Region

End Class
