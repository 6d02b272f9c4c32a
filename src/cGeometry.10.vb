' Finds where a polyline meets an arc, ellipse, spline, line or another polyline, and spaces
' marked points along a line, arc or ellipse. Each intersect routine splits the polyline into
' consecutive two-vertex segments, passes each to a single-segment intersection routine, and
' appends accepted points to a growing ByRef array. The return value is that array's upper index,
' or -1 with the array left as Nothing. The spacing routines pick a travel direction from SidePt
' and fill parallel point and angle arrays. Every routine reports a runtime error through
' ShowErrorMessage and then resumes at the statement after the one that failed, so a partly filled
' result can come back.
Imports System.Math

Partial Class cGeometry

    ''' <summary>
    ''' Segment i runs from Vertex(i-1) to Vertex(i), so a polyline with fewer than two vertices
    ''' gives no segments and returns -1.
    ''' </summary>
    Private Function PolyLineArcIntersect(ByRef MyPolyLine As CadPolyLine, ByRef MyArc As CadArc,
ByRef iPoints() As CadPoint) As Int16
        On Error GoTo Err_
        Dim i As Int16, J As Int16, n As Int16, t() As CadPoint, TmpLine As New CadLine, M As Int16, nIntersection As Int16
        ' Clearing the output first means that a call with no accepted point hands back Nothing,
        ' matching the -1 return.
        iPoints = Nothing
        For i = 1 To UBound(MyPolyLine.Vertex)
            TmpLine.P1 = MyPolyLine.Vertex(i - 1)
            TmpLine.P2 = MyPolyLine.Vertex(i)
            ' n is the upper index of t, so a result of -1 skips the inner loop entirely.
            n = LineArcIntersect(TmpLine, MyArc, t)
            For M = 0 To n
                ' A candidate is kept only if LineArcIntersect gave it a blue or red layer colour,
                ' or if it comes from the first or last segment; those end segments then face the
                ' distance tests below.
                If t(M).Layer.Color = ColorTranslator.ToOle(Color.Blue) Or t(M).Layer.Color = ColorTranslator.ToOle(Color.Red) Or i = 1 Or i =
UBound(MyPolyLine.Vertex) Then
                    If i = 1 Then
                        ' On the first segment, a point closer to Vertex(1) than to Vertex(0) is
                        ' dropped, e.g. with Vertex(0)=(0,0), Vertex(1)=(10,0): (3,0) is 3 vs 7
                        ' and kept, (8,0) is 8 vs 2 and skipped, (-5,0) is 5 vs 15 and kept.
                        If PtLen(MyPolyLine.Vertex(0), t(M)) > PtLen(MyPolyLine.Vertex(1), t(M)) Then GoTo Label1
                    End If
                    If i = UBound(MyPolyLine.Vertex) Then
                        ' The mirror test for the last segment drops points closer to the
                        ' second-to-last vertex than to the last one.
                        If PtLen(MyPolyLine.Vertex(i), t(M)) > PtLen(MyPolyLine.Vertex(i - 1), t(M)) Then GoTo Label1
                    End If
                    ' The array grows by one slot per accepted point, so its length always equals
                    ' nIntersection.
                    ReDim Preserve iPoints(nIntersection)
                    iPoints(nIntersection) = t(M)
                    nIntersection += 1
                End If
Label1:
            Next M
        Next i
        ' Returning the count minus one gives callers an upper index to loop to, as this code does
        ' with n from the single-segment routines.
        PolyLineArcIntersect = nIntersection - 1
        Exit Function
Err_:
        ShowErrorMessage(Err.Description, "Function PolyLineArcIntersect", "cGeometry.vb")
        Resume Next
    End Function

    ''' <summary>
    ''' Uses the same segment loop, colour filter and end-segment distance tests as the arc version,
    ''' but with LineEllipseIntersect.
    ''' </summary>
    Private Function PolyLineEllipseIntersect(ByRef MyPolyLine As CadPolyLine, ByRef MyEllipse As CadEllipse,
ByRef iPoints() As CadPoint) As Int16
        On Error GoTo Err_
        Dim i As Int16, J As Int16, n As Int16, t() As CadPoint, TmpLine As New CadLine, M As Int16
        Dim nIntersection As Int16

        iPoints = Nothing

        For i = 1 To UBound(MyPolyLine.Vertex)
            TmpLine.P1 = MyPolyLine.Vertex(i - 1)
            TmpLine.P2 = MyPolyLine.Vertex(i)
            n = LineEllipseIntersect(TmpLine, MyEllipse, t)
            For M = 0 To n
                If t(M).Layer.Color = ColorTranslator.ToOle(Color.Blue) Or t(M).Layer.Color = ColorTranslator.ToOle(Color.Red) Or i = 1 Or i =
UBound(MyPolyLine.Vertex) Then
                    If i = 1 Then
                        If PtLen(MyPolyLine.Vertex(0), t(M)) > PtLen(MyPolyLine.Vertex(1), t(M)) Then GoTo Label1
                    End If
                    If i = UBound(MyPolyLine.Vertex) Then
                        If PtLen(MyPolyLine.Vertex(i), t(M)) > PtLen(MyPolyLine.Vertex(i - 1), t(M)) Then GoTo Label1
                    End If
                    ReDim Preserve iPoints(nIntersection)
                    iPoints(nIntersection) = t(M)
                    nIntersection += 1
                End If
Label1:
            Next M
        Next i

        PolyLineEllipseIntersect = nIntersection - 1
        Exit Function
Err_:
        ShowErrorMessage(Err.Description, "Function PolyLineEllipseIntersect", "cGeometry.vb")
        Resume Next
    End Function

    Private Function PolyLineSplineIntersect(ByRef MyPolyLine As CadPolyLine, ByRef MySPline As CadSpline,
ByRef iPoints() As CadPoint) As Int16
        On Error GoTo Err_
        Dim i As Int16, J As Int16, n As Int16, t() As CadPoint, TmpLine As New CadLine, M As Int16
        Dim nIntersection As Int16

        iPoints = Nothing

        For i = 1 To UBound(MyPolyLine.Vertex)

            TmpLine.P1 = MyPolyLine.Vertex(i - 1)
            TmpLine.P2 = MyPolyLine.Vertex(i)
            ' Every point from SplineLineIntersect is appended as it is, with no colour or
            ' end-segment filter.
            n = SplineLineIntersect(MySPline, TmpLine, t)
            For M = 0 To n
                ReDim Preserve iPoints(nIntersection)
                iPoints(nIntersection) = t(M)
                nIntersection += 1
            Next M
        Next i
        PolyLineSplineIntersect = nIntersection - 1
        Exit Function
Err_:
        ShowErrorMessage(Err.Description, "Function PolyLineSplineIntersect", "cGeometry.vb")
        Resume Next
    End Function

    Private Function PolyLineLineIntersect(ByRef MyPolyLine As CadPolyLine, ByRef MyLine As CadLine,
ByRef iPoints() As CadPoint) As Int16

        On Error GoTo Err_
        Dim i As Int16, J As Int16, n As Int16, t() As CadPoint, TmpLine As New CadLine
        Dim nIntersection As Int16
        iPoints = Nothing

        For i = 1 To UBound(MyPolyLine.Vertex)

            TmpLine.P1 = MyPolyLine.Vertex(i - 1)
            TmpLine.P2 = MyPolyLine.Vertex(i)
            n = LineLineIntersect(TmpLine, MyLine, t)
            ' Only a result of exactly one point (upper index 0) is considered; any other return
            ' from LineLineIntersect adds nothing for this segment.
            If n = 0 Then
                ' The colour and end-segment rules match the arc and ellipse versions; t(0) is the
                ' single candidate.
                If t(0).Layer.Color = ColorTranslator.ToOle(Color.Red) Or t(0).Layer.Color = ColorTranslator.ToOle(Color.Blue) Or i =
1 Or i = UBound(MyPolyLine.Vertex) Then
                    If i = 1 Then
                        If PtLen(MyPolyLine.Vertex(0), t(0)) > PtLen(MyPolyLine.Vertex(1), t(0)) Then GoTo Label1
                    End If
                    If i = UBound(MyPolyLine.Vertex) Then
                        If PtLen(MyPolyLine.Vertex(i), t(0)) > PtLen(MyPolyLine.Vertex(i - 1), t(0)) Then GoTo Label1
                    End If
                    ReDim Preserve iPoints(nIntersection)
                    iPoints(nIntersection) = t(0)
                    nIntersection += 1
                End If
Label1:
            End If
        Next i

        PolyLineLineIntersect = nIntersection - 1
        Exit Function
Err_:
        ShowErrorMessage(Err.Description, "Function PolyLineLineIntersect", "cGeometry.vb")
        Resume Next
    End Function

    ''' <summary>
    ''' Runs two passes: each segment of A against the whole of B, then each segment of B against
    ''' the whole of A. The passes apply the end-segment rules to different polylines, and no
    ''' duplicates are removed, so one crossing can appear twice.
    ''' </summary>
    Private Function PolyLinePolyLineIntersect(ByRef PolyLineA As CadPolyLine, ByRef PolyLineB As CadPolyLine,
ByRef iPoints() As CadPoint) As Int16

        On Error GoTo Err_
        Dim i As Int16, J As Int16, n As Int16, t() As CadPoint, LineA As New CadLine, LineB As New CadLine, M As Int16
        Dim nIntersection As Int16
        iPoints = Nothing

        For i = 1 To UBound(PolyLineA.Vertex)

            LineA.P1 = PolyLineA.Vertex(i - 1)
            LineA.P2 = PolyLineA.Vertex(i)
            n = PolyLineLineIntersect(PolyLineB, LineA, t)
            ' A negative n means t came back as Nothing, so UBound(t) must not be reached.
            If n < 0 Then GoTo Label1
            ' PolyLineLineIntersect sized t to exactly n+1 entries, so UBound(t) equals n here.
            For M = 0 To UBound(t)
                ReDim Preserve iPoints(nIntersection)
                iPoints(nIntersection) = t(M)
                nIntersection += 1
            Next M
Label1:
        Next i

        For i = 1 To UBound(PolyLineB.Vertex)

            LineB.P1 = PolyLineB.Vertex(i - 1)
            LineB.P2 = PolyLineB.Vertex(i)
            n = PolyLineLineIntersect(PolyLineA, LineB, t)
            If n < 0 Then GoTo Label2
            For M = 0 To UBound(t)
                ReDim Preserve iPoints(nIntersection)
                iPoints(nIntersection) = t(M)
                nIntersection += 1
            Next M
Label2:
        Next i
        PolyLinePolyLineIntersect = nIntersection - 1
        Exit Function
Err_:
        ShowErrorMessage(Err.Description, "Function PolyLinePolyLineIntersect", "cGeometry.vb")
        Resume Next
    End Function

    ''' <summary>
    ''' Returns a line with P1 and P2 swapped and the same layer.
    ''' </summary>
    Private Function RevLine(ByRef MyLine As CadLine) As CadLine
        On Error GoTo Err_
        RevLine.P1 = MyLine.P2
        RevLine.P2 = MyLine.P1
        RevLine.Layer = MyLine.Layer
        Exit Function
Err_:
        ShowErrorMessage(Err.Description, "Function RevLine", "cGeometry.vb")
        Resume Next
    End Function

    ''' <summary>
    ''' X is untyped, so Math.Sign is bound at run time; the result is -1, 0 or 1, returned as
    ''' Object.
    ''' </summary>
    Private Function SIGN(ByRef X) As Object
        On Error GoTo Err_
        SIGN = Math.Sign(X)
        Exit Function
Err_:
        ShowErrorMessage(Err.Description, "Function SIGN", "cGeometry.vb")
        Resume Next
    End Function

    ''' <summary>
    ''' Places Count points Dist apart along the ellipse, each found from the one before, so the
    ''' distances chain rather than being measured from StartPt.
    ''' </summary>
    Private Sub SpaceEllipse(ByRef MyEllipse As CadEllipse, ByRef StartPt As CadPoint, ByRef Dist As Double,
ByRef Count As Int16, ByRef SidePt As CadPoint, ByRef sPoints() As CadPoint, ByRef sAngles() As Double)
        On Error GoTo Err_
        Dim i As Int16, t As Double, SpaceAngle As Double, CurrAngle As Double, rAngle As Double
        Dim DeltaAngle As Double, Turn As Int16, TmpAngle As Int16, Pt1 As CadPoint, Pt2 As CadPoint, TmpLine As CadLine
        sPoints = Nothing
        sAngles = Nothing
        TmpLine = cAngLine(90 + EllipsePtAngle(MyEllipse, StartPt), StartPt, 1, True)
        CurrAngle = cAngle(TmpLine)
        ' The difference between the tangent-based angle and the direction to SidePt is wrapped
        ' into -180..180; e.g. 350 minus 10 gives 340, which becomes -20.
        DeltaAngle = CurrAngle - PtPtAngle(StartPt, SidePt)
        If DeltaAngle > 180 Then DeltaAngle -= 360
        If DeltaAngle < -180 Then DeltaAngle += 360
        TmpAngle = PtPtAngle(MyEllipse.F1, MyEllipse.F2)
        If DeltaAngle >= 0 Then
            ' Turn is +1 when SidePt lies within 90 degrees of CurrAngle and -1 otherwise, so -20
            ' gives +1 and 150 gives -1.
            Turn = IIf(DeltaAngle > 90, -1, 1)
        Else
            Turn = IIf(DeltaAngle < -90, -1, +1)
        End If
        ' TmpAngle is an Int16, so the focus-to-focus angle is rounded to a whole number before
        ' this range test, which reverses Turn.
        If TmpAngle >= 90 And TmpAngle <= 270 Then Turn = Turn * -1

        t = EllipsePtAngle(MyEllipse, StartPt)
        ' Point 0 is always created, even when Count is zero or negative, unlike SpaceArc and
        ' SpaceLine, which then return Nothing.
        ReDim Preserve sPoints(0)
        sPoints(0) = EllipsePt(MyEllipse, t)
        sPoints(0).Layer.Color = ColorTranslator.ToOle(Color.Blue)
        sPoints(0).Layer.Width = 3
        ReDim Preserve sAngles(0)
        sAngles(0) = EllipseAngle(t, MyEllipse)
        For i = 1 To (Count - 1)
            ReDim Preserve sPoints(i)
            sPoints(i) = EllipseLenPt(MyEllipse, t, Dist, Turn)
            sPoints(i).Layer.Color = ColorTranslator.ToOle(Color.Blue)
            sPoints(i).Layer.Width = 3
            ReDim Preserve sAngles(i)
            sAngles(i) = EllipseAngle(EllipsePtAngle(MyEllipse, sPoints(i)), MyEllipse)
            ' t advances to the parameter of the point just placed, so the next EllipseLenPt step
            ' starts from it.
            t = EllipsePtAngle(MyEllipse, sPoints(i))
        Next i
        Exit Sub
Err_:
        ShowErrorMessage(Err.Description, "Sub SpaceEllipse", "cGeometry.vb")
        Resume Next
    End Sub
    ''' <summary>
    ''' Places Count points along the arc at equal angular steps from StartPt's angle, moving in the
    ''' direction chosen by SidePt.
    ''' </summary>
    Private Sub SpaceArc(ByRef MyArc As CadArc, ByRef StartPt As CadPoint, ByRef Dist As Double, ByRef Count As Int16,
ByRef SidePt As CadPoint, ByRef sPoints() As CadPoint, ByRef sAngles() As Double)
        On Error GoTo Err_
        Dim i As Int16, t As Double, SpaceAngle As Double, CurrAngle As Double, rAngle As Double
        Dim DeltaAngle As Double, Turn As Int16, Pt1 As CadPoint, Pt2 As CadPoint, TmpLine As CadLine
        sPoints = Nothing
        sAngles = Nothing

        TmpLine = cAngLine(90 + ArcPtAngle(MyArc, StartPt), StartPt, 1, False)
        CurrAngle = cAngle(TmpLine)
        DeltaAngle = CurrAngle - PtPtAngle(StartPt, SidePt)
        If DeltaAngle > 180 Then DeltaAngle -= 360
        If DeltaAngle < -180 Then DeltaAngle += 360
        If DeltaAngle >= 0 Then
            Turn = IIf(DeltaAngle > 90, -1, 1)
        Else
            Turn = IIf(DeltaAngle < -90, -1, +1)
        End If

        t = ArcPtAngle(MyArc, StartPt)
        ' Converts the chord-free arc length Dist into degrees; e.g. radius 10 and Dist 5 give
        ' 5/62.83*360, about 28.65 degrees per step.
        SpaceAngle = Dist / (2 * Pi * MyArc.Radius) * 360
        For i = 0 To (Count - 1)
            ReDim Preserve sPoints(i)
            sPoints(i) = ArcPt(MyArc, t)
            sPoints(i).Layer.Color = ColorTranslator.ToOle(Color.Blue)
            sPoints(i).Layer.Width = 3
            ReDim Preserve sAngles(i)
            ' The stored angle is the raw running t, which is not wrapped and may go past 360 or
            ' below 0.
            sAngles(i) = t
            t += SpaceAngle * Turn
        Next i
        Exit Sub
Err_:
        ShowErrorMessage(Err.Description, "Sub SpaceArc", "cGeometry.vb")
        Resume Next
    End Sub

    ''' <summary>
    ''' Lays out Count points along MyLine's direction from StartPt, forwards or backwards as SidePt
    ''' decides; every entry in sAngles is the line's own angle.
    ''' </summary>
    Private Sub SpaceLine(ByRef MyLine As CadLine, ByRef StartPt As CadPoint, ByRef Dist As Double,
ByRef Count As Int16, ByRef SidePt As CadPoint, ByRef sPoints() As CadPoint, ByRef sAngles() As Double)
        On Error GoTo Err_
        Dim i As Int16, LineAngle As Double, CurrAngle As Double, DeltaAngle As Double, Turn As Int16
        sPoints = Nothing
        sAngles = Nothing
        LineAngle = cAngle(MyLine)
        CurrAngle = LineAngle
        DeltaAngle = CurrAngle - PtPtAngle(StartPt, SidePt)
        If DeltaAngle > 180 Then DeltaAngle -= 360
        If DeltaAngle < -180 Then DeltaAngle += 360
        If DeltaAngle >= 0 Then
            Turn = IIf(DeltaAngle > 90, -1, 1)
        Else
            Turn = IIf(DeltaAngle < -90, -1, +1)
        End If
        For i = 0 To (Count - 1)
            ReDim Preserve sPoints(i)
            sPoints(i).Layer.Color = ColorTranslator.ToOle(Color.Blue)
            sPoints(i).Layer.Width = 3
            ' Point 0 is StartPt itself, with no projection onto the line; e.g. LineAngle 0, Dist
            ' 2, Turn -1 gives X offsets of 0, -2 and -4.
            sPoints(i).X = StartPt.X + Math.Cos(LineAngle * Pi / 180) * Dist * i * Turn
            sPoints(i).Y = StartPt.Y + Math.Sin(LineAngle * Pi / 180) * Dist * i * Turn
            ReDim Preserve sAngles(i)
            sAngles(i) = LineAngle
        Next i
        Exit Sub
Err_:
        ShowErrorMessage(Err.Description, "Sub SpaceLine", "cGeometry.vb")
        Resume Next
    End Sub
End Class
