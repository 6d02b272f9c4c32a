' Finds where a spline crosses a line, arc, ellipse or another spline, tests whether a spline
' reaches into a selection box, and draws lines, three-sided faces and polylines onto a
' PictureBox. Each spline routine approximates the curve by straight chords and passes every chord
' to LineLineIntersect, LineArcIntersect or LineEllipseIntersect. A hit is kept only when the
' colour left on the returned point's layer is an accepted value, or, in some routines, when the
' chord lies at an end of the curve. The ZZ_OLD_ routines build chords by weighting vertices with
' sBlend at steps of 0.025 in t, while the others take chord points from SplinePoints.
' Intersection functions grow iPoints one slot per kept hit and return its upper bound, -1 when
' none.
Option Strict Off
Option Explicit On
Imports VB = Microsoft.VisualBasic
Partial Friend Class cGeometry

    ''' <summary>
    ''' Chord approximation of the spline built locally: about forty samples in t plus one closing
    ''' chord to the last vertex, each chord tested against MyLine.
    ''' </summary>
    Private Function ZZ_OLD_SplineLineIntersect(ByRef MySPline As CadSpline, ByRef MyLine As CadLine, ByRef iPoints() As CadPoint) As Short

        On Error GoTo ErrorHandler

        Dim j As Short
        Dim t As Double, i As Double, X As Double, Y As Double
        Dim Blend As Double, [step] As Double
        Dim n As Short, nSpline As Short
        Dim MyTempLine As CadLine
        Dim MyTempPoint() As CadPoint = Nothing

        ' Cleared first so a caller that gets -1 back also sees no stale points from an earlier
        ' call.
        iPoints = Nothing

        ' The first chord runs from vertex 0 to the sample at t = 0, and each later chord starts
        ' where the previous one ended.
        MyTempLine.P1 = MySPline.Vertex(0)
        nSpline = UBound(MySPline.Vertex)
        [step] = 0.025
        ' t is accumulated in floating point by 0.025, so the last sampled t may fall just short
        ' of 1; the closing chord after the loop still ends exactly on the last vertex.
        For t = 0 To 1 Step [step]
            X = 0 : Y = 0
            ' Each sample point is the sum of every vertex weighted by sBlend(i, nSpline, t).
            For i = 0 To nSpline
                Blend = sBlend(i, nSpline, t)
                X = X + MySPline.Vertex(i).X * Blend
                Y = Y + MySPline.Vertex(i).Y * Blend
            Next i
            MyTempLine.P2.X = X
            MyTempLine.P2.Y = Y
            If LineLineIntersect(MyLine, MyTempLine, MyTempPoint) = 0 Then
                ' The layer colour of the intersection point serves as the acceptance test: Lime
                ' or Blue hits are kept. j is 0 on the first sample and 1 on the second, so the
                ' chord ending at t = 0.025 keeps its hit whatever the colour.
                If MyTempPoint(0).Layer.Color = ColorTranslator.ToOle(Color.Lime) Or MyTempPoint(0).Layer.Color = ColorTranslator.ToOle(Color.Blue) Or j = 1 Then
                    ' Grows the array by one slot while keeping earlier hits, so index n is valid
                    ' before it is written.
                    ReDim Preserve iPoints(n)
                    iPoints(n) = MyTempPoint(0)
                    n += 1
                End If
            End If
            j += 1
            MyTempLine.P1 = MyTempLine.P2
        Next t
        MyTempLine.P2 = MySPline.Vertex(nSpline)
        ' The closing chord keeps any hit that returns 0, with no colour test.
        If LineLineIntersect(MyLine, MyTempLine, MyTempPoint) = 0 Then
            ReDim Preserve iPoints(n)
            iPoints(n) = MyTempPoint(0)
            n += 1
        End If
        ' Upper bound rather than count: three hits return 2, none return -1 with iPoints still
        ' Nothing.
        ZZ_OLD_SplineLineIntersect = n - 1

        Exit Function

ErrorHandler:
        ShowErrorMessage(Err.Description, "Function ZZ_OLD_SplineLineIntersect", "cGeometry.vb")
        ' Resume Next carries on at the statement after the failing one, so a failed step is
        ' reported and the loop keeps going.
        Resume Next

    End Function

    ''' <summary>
    ''' Same line test as above, but the chord points come from SplinePoints, so the chord count is
    ''' set there rather than by a fixed t step.
    ''' </summary>
    Private Function SplineLineIntersect(ByRef MySPline As CadSpline, ByRef MyLine As CadLine, ByRef iPoints() As CadPoint) As Short

        On Error GoTo ErrorHandler

        Dim i As Short, J As Short
        Dim MyTempLine As CadLine
        Dim MyTempPoint() As CadPoint = Nothing
        Dim MyTempPoint2() As CadPoint = Nothing

        iPoints = Nothing

        ' MyTempPoint2 is read as an ordered chain; consecutive entries form the chords.
        SplinePoints(MySPline, MyTempPoint2)

        MyTempLine.P1 = MyTempPoint2(0)
        For J = 1 To UBound(MyTempPoint2)
            MyTempLine.P2 = MyTempPoint2(J)
            ' Any non-negative return counts as a candidate here, whereas the older routine
            ' accepted only 0.
            If LineLineIntersect(MyLine, MyTempLine, MyTempPoint) >= 0 Then
                ' The first and last chords keep any hit; e.g. with five spline points (upper
                ' bound 4) chords J = 1 and J = 4 skip the colour test while J = 2 and J = 3 need
                ' Lime or Blue.
                If MyTempPoint(0).Layer.Color = ColorTranslator.ToOle(Color.Lime) Or MyTempPoint(0).Layer.Color = ColorTranslator.ToOle(Color.Blue) Or J = 1 Or J = UBound(MyTempPoint2) Then
                    ReDim Preserve iPoints(i)
                    iPoints(i) = MyTempPoint(0)
                    i += 1
                End If
            End If
            MyTempLine.P1 = MyTempLine.P2
        Next J

        ' Returns the upper bound of iPoints, -1 when no hit was kept.
        SplineLineIntersect = i - 1

        Exit Function

ErrorHandler:
        ShowErrorMessage(Err.Description, "Function SplineLineIntersect", "cGeometry.vb")
        Resume Next

    End Function

    ''' <summary>
    ''' True as soon as one end vertex or one sampled point lies inside the box given by SelLine.
    ''' </summary>
    Private Function ZZ_OLD_SplineInBox(ByRef MySPline As CadSpline, ByRef SelLine As CadLine) As Boolean

        On Error GoTo ErrorHandler

        Dim t As Double, i As Double, X As Double, Y As Double
        Dim Blend As Double, [step] As Double
        Dim n As Short, nSpline As Short
        Dim Pp As CadPoint

        nSpline = UBound(MySPline.Vertex)
        ' The two end vertices are tested first so a spline anchored in the box returns without
        ' evaluating any samples.
        If PtInBox(SelLine, MySPline.Vertex(0)) = True Then
            ZZ_OLD_SplineInBox = True
            Exit Function
        End If
        If PtInBox(SelLine, MySPline.Vertex(nSpline)) = True Then
            ZZ_OLD_SplineInBox = True
            Exit Function
        End If
        [step] = 0.025
        ' The same forty-odd samples as the chord routines are tested one by one, stopping at the
        ' first point inside the box.
        For t = 0 To 1 Step [step]
            X = 0 : Y = 0
            For i = 0 To nSpline
                Blend = sBlend(i, nSpline, t)
                X = X + MySPline.Vertex(i).X * Blend
                Y = Y + MySPline.Vertex(i).Y * Blend
            Next i
            Pp.X = X
            Pp.Y = Y
            If PtInBox(SelLine, Pp) = True Then
                ZZ_OLD_SplineInBox = True
                Exit Function
            End If
        Next t
        ZZ_OLD_SplineInBox = False

        Exit Function

ErrorHandler:
        ShowErrorMessage(Err.Description, "Function ZZ_OLD_SplineInBox", "cGeometry.vb")
        Resume Next

    End Function

    ''' <summary>
    ''' True as soon as any point from SplinePoints lies in the box; chords between points are not
    ''' tested, so a curve whose points all fall outside the box returns False.
    ''' </summary>
    Private Function SplineInBox(ByRef MySPline As CadSpline, ByRef SelLine As CadLine) As Boolean

        On Error GoTo ErrorHandler

        Dim i As Short
        Dim n As Short
        Dim Pp() As CadPoint = Nothing

        SplinePoints(MySPline, Pp)
        ' Points are scanned in order from index 0, so the loop exits on the earliest point
        ' inside.
        For i = 0 To UBound(Pp)
            If (PtInBox(SelLine, Pp(i)) = True) Then
                SplineInBox = True
                Exit Function
            End If
        Next i
        SplineInBox = False

        Exit Function

ErrorHandler:
        ShowErrorMessage(Err.Description, "Function SplineInBox", "cGeometry.vb")
        Resume Next

    End Function

    ''' <summary>
    ''' Compares every sampled chord of SplineA with every sampled chord of SplineB, including each
    ''' spline's closing chord, keeping only Blue hits.
    ''' </summary>
    Private Function ZZ_OLD_SplineSplineIntersect(ByRef SplineA As CadSpline, ByRef SplineB As CadSpline, ByRef iPoints() As CadPoint) As Short

        On Error GoTo ErrorHandler

        Dim n As Short
        Dim i As Double, j As Double
        Dim t As Double, t2 As Double, X As Double, Y As Double
        Dim Blend As Double, [step] As Double, nSpline As Short
        Dim Blend2 As Double, step2 As Double, nSpline2 As Short
        Dim MySplineLine As CadLine
        Dim MySplineLine2 As CadLine
        Dim MyTempPoint() As CadPoint = Nothing

        iPoints = Nothing

        MySplineLine.P1 = SplineA.Vertex(0)
        nSpline = UBound(SplineA.Vertex)
        [step] = 0.025
        For t = 0 To 1 Step [step]
            X = 0 : Y = 0
            For i = 0 To nSpline
                Blend = sBlend(i, nSpline, t)
                X = X + SplineA.Vertex(i).X * Blend
                Y = Y + SplineA.Vertex(i).Y * Blend
            Next i

            MySplineLine.P2.X = X
            MySplineLine.P2.Y = Y

            ' SplineB is re-sampled from vertex 0 for every chord of SplineA, so its chord chain
            ' restarts each time.
            MySplineLine2.P1 = SplineB.Vertex(0)
            nSpline2 = UBound(SplineB.Vertex)
            step2 = 0.025
            For t2 = 0 To 1 Step step2
                X = 0 : Y = 0
                For j = 0 To nSpline2
                    Blend2 = sBlend(j, nSpline2, t2)
                    X = X + SplineB.Vertex(j).X * Blend2
                    Y = Y + SplineB.Vertex(j).Y * Blend2
                Next j
                MySplineLine2.P2.X = X
                MySplineLine2.P2.Y = Y

                If LineLineIntersect(MySplineLine, MySplineLine2, MyTempPoint) = 0 Then
                    If MyTempPoint(0).Layer.Color = ColorTranslator.ToOle(Color.Blue) Then
                        ReDim Preserve iPoints(n)
                        iPoints(n) = MyTempPoint(0)
                        n += 1
                    End If
                End If

                MySplineLine2.P1 = MySplineLine2.P2
            Next t2
            ' Closing chord of SplineB for the current SplineA chord.
            MySplineLine2.P2 = SplineB.Vertex(nSpline2)
            If LineLineIntersect(MySplineLine, MySplineLine2, MyTempPoint) = 0 Then
                If MyTempPoint(0).Layer.Color = ColorTranslator.ToOle(Color.Blue) Then
                    ReDim Preserve iPoints(n)
                    iPoints(n) = MyTempPoint(0)
                    n += 1
                End If
            End If

            MySplineLine.P1 = MySplineLine.P2
        Next t
        ' Closing chord of SplineA; the block below repeats the SplineB sweep for this last chord.
        MySplineLine.P2 = SplineA.Vertex(nSpline)

        MySplineLine2.P1 = SplineB.Vertex(0)
        nSpline2 = UBound(SplineB.Vertex)
        step2 = 0.025
        For t2 = 0 To 1 Step step2
            X = 0 : Y = 0
            For j = 0 To nSpline2
                Blend2 = sBlend(j, nSpline2, t2)
                X = X + SplineB.Vertex(j).X * Blend2
                Y = Y + SplineB.Vertex(j).Y * Blend2
            Next j

            MySplineLine2.P2.X = X
            MySplineLine2.P2.Y = Y

            If LineLineIntersect(MySplineLine, MySplineLine2, MyTempPoint) = 0 Then
                If MyTempPoint(0).Layer.Color = ColorTranslator.ToOle(Color.Blue) Then
                    ReDim Preserve iPoints(n)
                    iPoints(n) = MyTempPoint(0)
                    n += 1
                End If
            End If

            MySplineLine2.P1 = MySplineLine2.P2
        Next t2
        MySplineLine2.P2 = SplineB.Vertex(nSpline2)
        If LineLineIntersect(MySplineLine, MySplineLine2, MyTempPoint) = 0 Then
            If MyTempPoint(0).Layer.Color = ColorTranslator.ToOle(Color.Blue) Then
                ReDim Preserve iPoints(n)
                iPoints(n) = MyTempPoint(0)
                n += 1
            End If
        End If

        ZZ_OLD_SplineSplineIntersect = n - 1

        Exit Function

ErrorHandler:
        ShowErrorMessage(Err.Description, "Function ZZ_OLD_SplineSplineIntersect", "cGeometry.vb")
        Resume Next

    End Function

    ''' <summary>
    ''' Every chord from SplinePoints of SplineA is tested against every chord of SplineB, so m and
    ''' k points give (m - 1) × (k - 1) chord pairs.
    ''' </summary>
    Private Function SplineSplineIntersect(ByRef SplineA As CadSpline, ByRef SplineB As CadSpline, ByRef iPoints() As CadPoint) As Short

        On Error GoTo ErrorHandler

        Dim n As Short
        Dim i As Short
        Dim j As Short
        Dim MySplineLine As CadLine
        Dim MySplineLine2 As CadLine
        Dim MyTempPoint() As CadPoint = Nothing
        Dim MyPoint2() As CadPoint = Nothing
        Dim MyPoint() As CadPoint = Nothing

        iPoints = Nothing

        ' Both point chains are built once up front, so the nested loops below only pair up stored
        ' points.
        SplinePoints(SplineA, MyPoint)
        SplinePoints(SplineB, MyPoint2)

        MySplineLine.P1 = MyPoint(0)
        For i = 1 To UBound(MyPoint)
            MySplineLine.P2 = MyPoint(i)

            MySplineLine2.P1 = MyPoint2(0)
            For j = 1 To UBound(MyPoint2)
                MySplineLine2.P2 = MyPoint2(j)
                If LineLineIntersect(MySplineLine, MySplineLine2, MyTempPoint) >= 0 Then
                    ' Only Blue hits are kept, with no end-chord exception, unlike the line, arc
                    ' and ellipse routines.
                    If (MyTempPoint(0).Layer.Color = ColorTranslator.ToOle(Color.Blue)) Then
                        ReDim Preserve iPoints(n)
                        iPoints(n) = MyTempPoint(0)
                        n += 1
                    End If
                End If
                ' Advances the inner chord along SplineB; the outer chord advances after the inner
                ' loop finishes.
                MySplineLine2.P1 = MySplineLine2.P2
            Next j

            MySplineLine.P1 = MySplineLine.P2
        Next i

        SplineSplineIntersect = n - 1

        Exit Function

ErrorHandler:
        ShowErrorMessage(Err.Description, "Function SplineSplineIntersect", "cGeometry.vb")
        Resume Next

    End Function

    ''' <summary>
    ''' Sampled-chord version of the arc test; each chord can yield several points from
    ''' LineArcIntersect.
    ''' </summary>
    Private Function ZZ_OLD_SplineArcIntersect(ByRef MySPline As CadSpline, ByRef MyArc As CadArc, ByRef iPoints() As CadPoint) As Short

        On Error GoTo ErrorHandler

        Dim k As Short, j As Short
        Dim t As Double, i As Double, X As Double, Y As Double
        Dim Blend As Double, [step] As Double
        Dim n As Short, nSpline As Short
        Dim MyTempLine As CadLine
        Dim MyTempPoint() As CadPoint = Nothing
        Dim z As Short

        iPoints = Nothing

        MyTempLine.P1 = MySPline.Vertex(0)
        nSpline = UBound(MySPline.Vertex)
        [step] = 0.025
        For t = 0 To 1 Step [step]
            X = 0 : Y = 0
            For i = 0 To nSpline
                Blend = sBlend(i, nSpline, t)
                X = X + MySPline.Vertex(i).X * Blend
                Y = Y + MySPline.Vertex(i).Y * Blend
            Next i
            MyTempLine.P2.X = X
            MyTempLine.P2.Y = Y
            ' z is the upper index of MyTempPoint, so -1 skips the loop below and 1 walks two
            ' points.
            z = LineArcIntersect(MyTempLine, MyArc, MyTempPoint)
            For k = 0 To z
                ' Blue or Red hits are kept, and on the chord where j is 1 every hit is kept.
                If MyTempPoint(k).Layer.Color = ColorTranslator.ToOle(Color.Blue) Or MyTempPoint(k).Layer.Color = ColorTranslator.ToOle(Color.Red) Or j = 1 Then
                    ReDim Preserve iPoints(n)
                    iPoints(n) = MyTempPoint(k)
                    n += 1
                End If
            Next k
            j += 1
            MyTempLine.P1 = MyTempLine.P2
        Next t
        MyTempLine.P2 = MySPline.Vertex(nSpline)
        z = LineArcIntersect(MyTempLine, MyArc, MyTempPoint)
        ' Every hit on the closing chord to the last vertex is kept without a colour test.
        For k = 0 To z
            ReDim Preserve iPoints(n)
            iPoints(n) = MyTempPoint(k)
            n += 1
        Next k
        ZZ_OLD_SplineArcIntersect = n - 1

        Exit Function

ErrorHandler:
        ShowErrorMessage(Err.Description, "Function ZZ_OLD_SplineArcIntersect", "cGeometry.vb")
        Resume Next

    End Function

    ''' <summary>
    ''' Arc test over the chords from SplinePoints, keeping every point LineArcIntersect returns for
    ''' each chord that passes the filter.
    ''' </summary>
    Private Function SplineArcIntersect(ByRef MySPline As CadSpline, ByRef MyArc As CadArc, ByRef iPoints() As CadPoint) As Short

        On Error GoTo ErrorHandler

        Dim i As Short
        Dim n As Short
        Dim MyTempLine As CadLine
        Dim MyTempPoint() As CadPoint = Nothing
        Dim z As Short
        Dim J As Short
        Dim MyPoint() As CadPoint = Nothing

        iPoints = Nothing

        SplinePoints(MySPline, MyPoint)

        MyTempLine.P1 = MyPoint(0)
        For J = 1 To UBound(MyPoint)
            MyTempLine.P2 = MyPoint(J)
            z = LineArcIntersect(MyTempLine, MyArc, MyTempPoint)
            For i = 0 To z
                ' Blue or Red points are kept on every chord; on the first and last chords all
                ' points are kept.
                If MyTempPoint(i).Layer.Color = ColorTranslator.ToOle(Color.Blue) Or MyTempPoint(i).Layer.Color = ColorTranslator.ToOle(Color.Red) Or J = 1 Or J = UBound(MyPoint) Then
                    ReDim Preserve iPoints(n)
                    iPoints(n) = MyTempPoint(i)
                    n += 1
                End If
            Next i
            MyTempLine.P1 = MyTempLine.P2
        Next J

        ' Upper bound of iPoints across all chords, -1 when none.
        SplineArcIntersect = n - 1

        Exit Function

ErrorHandler:
        ShowErrorMessage(Err.Description, "Function SplineArcIntersect", "cGeometry.vb")
        Resume Next

    End Function

    ''' <summary>
    ''' Sampled-chord version of the ellipse test, with the same acceptance rules as
    ''' ZZ_OLD_SplineArcIntersect.
    ''' </summary>
    Private Function ZZ_OLD_SplineEllipseIntersect(ByRef MySPline As CadSpline, ByRef MyEllipse As CadEllipse, ByRef iPoints() As CadPoint) As Short

        On Error GoTo ErrorHandler

        Dim k As Short, j As Short
        Dim t As Double, i As Double, X As Double, Y As Double
        Dim Blend As Double, [step] As Double
        Dim n As Short, nSpline As Short
        Dim MyTempLine As CadLine
        Dim MyTempPoint() As CadPoint = Nothing
        Dim z As Short

        iPoints = Nothing

        MyTempLine.P1 = MySPline.Vertex(0)
        nSpline = UBound(MySPline.Vertex)
        [step] = 0.025
        For t = 0 To 1 Step [step]
            X = 0 : Y = 0
            For i = 0 To nSpline
                Blend = sBlend(i, nSpline, t)
                X = X + MySPline.Vertex(i).X * Blend
                Y = Y + MySPline.Vertex(i).Y * Blend
            Next i
            MyTempLine.P2.X = X
            MyTempLine.P2.Y = Y
            ' z is the upper index of the points LineEllipseIntersect put in MyTempPoint.
            z = LineEllipseIntersect(MyTempLine, MyEllipse, MyTempPoint)
            For k = 0 To z
                If MyTempPoint(k).Layer.Color = ColorTranslator.ToOle(Color.Blue) Or MyTempPoint(k).Layer.Color = ColorTranslator.ToOle(Color.Red) Or j = 1 Then
                    ReDim Preserve iPoints(n)
                    iPoints(n) = MyTempPoint(k)
                    n += 1
                End If
            Next k
            j += 1
            MyTempLine.P1 = MyTempLine.P2
        Next t
        MyTempLine.P2 = MySPline.Vertex(nSpline)
        z = LineEllipseIntersect(MyTempLine, MyEllipse, MyTempPoint)
        For k = 0 To z
            ReDim Preserve iPoints(n)
            iPoints(n) = MyTempPoint(k)
            n += 1
        Next k
        ZZ_OLD_SplineEllipseIntersect = n - 1

        Exit Function

ErrorHandler:
        ShowErrorMessage(Err.Description, "Function ZZ_OLD_SplineEllipseIntersect", "cGeometry.vb")
        Resume Next

    End Function

    ''' <summary>
    ''' Ellipse test over the chords from SplinePoints, using the same Blue or Red rule and
    ''' end-chord exception as SplineArcIntersect.
    ''' </summary>
    Private Function SplineEllipseIntersect(ByRef MySPline As CadSpline, ByRef MyEllipse As CadEllipse, ByRef iPoints() As CadPoint) As Short

        On Error GoTo ErrorHandler

        Dim i As Short
        Dim n As Short
        Dim MyTempLine As CadLine
        Dim MyTempPoint() As CadPoint = Nothing
        Dim z As Short
        Dim j As Short
        Dim MyPoint() As CadPoint = Nothing

        iPoints = Nothing

        SplinePoints(MySPline, MyPoint)

        MyTempLine.P1 = MyPoint(0)
        For j = 1 To UBound(MyPoint)
            MyTempLine.P2 = MyPoint(j)
            z = LineEllipseIntersect(MyTempLine, MyEllipse, MyTempPoint)
            For i = 0 To z
                ' Points on the first and last chords pass regardless of colour.
                If MyTempPoint(i).Layer.Color = ColorTranslator.ToOle(Color.Blue) Or MyTempPoint(i).Layer.Color = ColorTranslator.ToOle(Color.Red) Or j = 1 Or j = UBound(MyPoint) Then
                    ReDim Preserve iPoints(n)
                    iPoints(n) = MyTempPoint(i)
                    n += 1
                End If
            Next i
            MyTempLine.P1 = MyTempLine.P2
        Next j

        SplineEllipseIntersect = n - 1

        Exit Function

ErrorHandler:
        ShowErrorMessage(Err.Description, "Function SplineEllipseIntersect", "cGeometry.vb")
        Resume Next

    End Function

    ''' <summary>
    ''' Exchanges two values through ByRef Object parameters; the temp copy is needed because a is
    ''' overwritten before B receives its old value.
    ''' </summary>
    Private Sub Swap(ByRef a As Object, ByRef B As Object)

        On Error GoTo ErrorHandler

        Dim temp As Object

        temp = a
        a = B
        B = temp

        Exit Sub

ErrorHandler:
        ShowErrorMessage(Err.Description, "Sub Swap", "cGeometry.vb")
        Resume Next

    End Sub

    ''' <summary>
    ''' Draws one line segment with the layer's style, taking width and colour from the layer unless
    ''' the caller overrides them.
    ''' </summary>
    Private Sub DrawCadLine(ByRef Canvas As PictureBox, ByRef MyLine As CadLine, Optional ByVal Mode As Short = 13, Optional ByVal Color As Integer = -1, Optional ByVal Width As Short = 0)

        On Error GoTo ErrorHandler

        ' A width of 0 means use the layer width.
        If Width = 0 Then Width = MyLine.Layer.Width
        ' -1 is the "use the layer colour" sentinel; the layer stores an OLE colour, converted
        ' here to ARGB. Since opaque white is also -1 in ARGB, passing it falls back to the layer
        ' colour.
        If Color = -1 Then Color = ColorTranslator.FromOle(MyLine.Layer.Color).ToArgb()
        ' Y values are negated before drawing, flipping the drawing's Y axis relative to the
        ' canvas.
        PictureBox_DrawLine(Canvas, System.Drawing.Color.FromArgb(Color), MyLine.Layer.style, Width, MyLine.P1.X, -MyLine.P1.Y, MyLine.P2.X, -MyLine.P2.Y)

        Exit Sub

ErrorHandler:
        ShowErrorMessage(Err.Description, "Sub DrawCadLine", "cGeometry.vb")
        Resume Next

    End Sub

    ''' <summary>
    ''' Draws the outline of a face as a closed triangle through vertices 0, 1 and 2, so Vertex must
    ''' hold at least three entries.
    ''' </summary>
    Private Sub DrawCadFace(ByRef Canvas As PictureBox, ByRef MyFace As CadFace, Optional ByVal Mode As Short = 13, Optional ByVal Color As Integer = -1, Optional ByVal Width As Short = 0)

        On Error GoTo ErrorHandler

        If Width = 0 Then Width = MyFace.Layer.Width
        If Color = -1 Then Color = ColorTranslator.FromOle(MyFace.Layer.Color).ToArgb()
        PictureBox_DrawLine(Canvas, System.Drawing.Color.FromArgb(Color), MyFace.Layer.style, Width, MyFace.Vertex(0).X, -MyFace.Vertex(0).Y, MyFace.Vertex(1).X, -MyFace.Vertex(1).Y)
        PictureBox_DrawLine(Canvas, System.Drawing.Color.FromArgb(Color), MyFace.Layer.style, Width, MyFace.Vertex(1).X, -MyFace.Vertex(1).Y, MyFace.Vertex(2).X, -MyFace.Vertex(2).Y)
        ' This third edge returns to vertex 0 to close the outline.
        PictureBox_DrawLine(Canvas, System.Drawing.Color.FromArgb(Color), MyFace.Layer.style, Width, MyFace.Vertex(2).X, -MyFace.Vertex(2).Y, MyFace.Vertex(0).X, -MyFace.Vertex(0).Y)

        Exit Sub

ErrorHandler:
        ShowErrorMessage(Err.Description, "Sub DrawCadFace", "cGeometry.vb")
        Resume Next

    End Sub

    ''' <summary>
    ''' Draws an open polyline through the vertices in order, with no segment back to the first
    ''' vertex.
    ''' </summary>
    Private Sub DrawCadPolyLine(ByRef Canvas As PictureBox, ByRef MyPolyLine As CadPolyLine, Optional ByVal Mode As Short = 13, Optional ByVal Color As Integer = -1, Optional ByVal Width As Short = 0)

        On Error GoTo ErrorHandler

        Dim i As Short

        If Width = 0 Then Width = MyPolyLine.Layer.Width
        If Color = -1 Then Color = ColorTranslator.FromOle(MyPolyLine.Layer.Color).ToArgb()
        ' The first vertex is plotted as a point, so a polyline with a single vertex still shows
        ' on the canvas.
        PictureBox_PSet(Canvas, System.Drawing.Color.FromArgb(Color), MyPolyLine.Vertex(0).X, -MyPolyLine.Vertex(0).Y)
        ' Each segment joins vertex i - 1 to vertex i; with only one vertex the loop does not run.
        For i = 1 To UBound(MyPolyLine.Vertex)
            PictureBox_DrawLine(Canvas, System.Drawing.Color.FromArgb(Color), MyPolyLine.Layer.style, Width, MyPolyLine.Vertex(i - 1).X, -MyPolyLine.Vertex(i - 1).Y, MyPolyLine.Vertex(i).X, -MyPolyLine.Vertex(i).Y)
        Next i

        Exit Sub

ErrorHandler:
        ShowErrorMessage(Err.Description, "Sub DrawCadPolyLine", "cGeometry.vb")
        Resume Next

    End Sub
End Class
