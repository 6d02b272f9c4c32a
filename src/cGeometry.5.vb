' Editing and measuring routines for the cGeometry drawing model: corner trimming of intersecting
' selections, dividing an entity into evenly spaced points, drawing arcs on a PictureBox,
' measuring and walking along ellipses, and exploding curves into lines or points. The editing
' routines read and write the shared Geometry arrays (Lines, Arcs, Ellipses, Splines, PolyLines,
' Points) through a SelSet's Type string and Index. Any step that removes or appends entities must
' therefore keep the other selections' indexes in step. Every routine traps errors with On Error
' and Resume Next, so a failing statement is skipped and the routine carries on.
Option Strict Off
Option Explicit On

Imports Microsoft.VisualBasic.Compatibility
Imports System.Math

Imports devDept.Eyeshot
Imports devDept.Eyeshot.Entities
Imports devDept.Geometry
Imports devDept.Graphics

Partial Friend Class cGeometry

#Region "CornerGroup"

    ''' <summary>
    ''' Trims every pair of selections back to their shared corner. For each pair (j, k) it
    ''' intersects the two entities and handles each intersection point whose layer colour is blue.
    ''' Each entity is relimited at that point from whichever of its endpoints lies closest to it.
    ''' </summary>
    Private Sub CornerGroup(ByRef MyGeo As Geometry, ByRef MySel() As SelSet)
        On Error GoTo ErrorHandler

        Dim i, j, k, m As Short
        Dim EndPts1(), EndPts2() As CadPoint
        Dim IntPts() As CadPoint
        Dim ClosestPt1, ClosestPt2 As Short
        Dim tmpSel(1) As SelSet

        For j = 0 To UBound(MySel) - 1
            For k = j + 1 To UBound(MySel)
                ' Endpoints are fetched again for every pair, so a selection already trimmed in an
                ' earlier pair is measured at its new ends.
                Call GeoSelEndPoints(MyGeo, MySel(j), EndPts1)
                Call GeoSelEndPoints(MyGeo, MySel(k), EndPts2)
                If GeoIntersect(MyGeo, MySel(j), MySel(k), IntPts) >= 0 Then
                    For i = 0 To UBound(IntPts)
                        ClosestPt1 = ClosestPoint(IntPts(i), EndPts1)
                        ClosestPt2 = ClosestPoint(IntPts(i), EndPts2)
                        If IntPts(i).Layer.Color = ColorTranslator.ToOle(Color.Blue) Then

                            ' Before a spline is relimited, spline selections with a higher index
                            ' are shifted down by one. This keeps them pointing at the same
                            ' entities when the spline array loses one slot below them.
                            If MySel(j).Type = "Spline" Then
                                For m = 0 To UBound(MySel)
                                    If MySel(m).Type = "Spline" And MySel(m).Index > MySel(j).Index Then
                                        MySel(m).Index -= 1
                                    End If
                                Next m
                            End If
                            RelimitSelection(MyGeo, MySel(j), ClosestPt1, IntPts(i))
                            ' When the start endpoint (index 0) of a polyline is the one
                            ' relimited, higher polyline selections drop by one. This selection is
                            ' then pointed at the last polyline, keeping the indexes aligned when
                            ' the trimmed polyline ends up at the end of the array.
                            If ClosestPt1 = 0 And MySel(j).Type = "PolyLine" Then
                                For m = 0 To UBound(MySel)
                                    If MySel(m).Type = "PolyLine" And MySel(m).Index > MySel(j).Index Then
                                        MySel(m).Index -= 1
                                    End If
                                Next m
                                MySel(j).Index = UBound(MyGeo.PolyLines)
                            End If

                            ' The same index bookkeeping is repeated for the second member of the
                            ' pair.
                            If MySel(k).Type = "Spline" Then
                                For m = 0 To UBound(MySel)
                                    If MySel(m).Type = "Spline" And MySel(m).Index > MySel(k).Index Then
                                        MySel(m).Index -= 1
                                    End If
                                Next m
                            End If
                            RelimitSelection(MyGeo, MySel(k), ClosestPt2, IntPts(i))
                            If ClosestPt2 = 0 And MySel(k).Type = "PolyLine" Then
                                For m = 0 To UBound(MySel)
                                    If MySel(m).Type = "PolyLine" And MySel(m).Index > MySel(k).Index Then
                                        MySel(m).Index -= 1
                                    End If
                                Next m
                                MySel(k).Index = UBound(MyGeo.PolyLines)
                            End If

                        End If
                    Next
                End If
            Next k
        Next j

        Exit Sub
ErrorHandler:
        ShowErrorMessage(Err.Description, "Sub CornerGroup", "cGeometry.vb")
        Resume Next
    End Sub

#End Region

#Region "cPtLine"

    ''' <summary>
    ''' Builds a CadLine whose P1 and P2 are the two given points.
    ''' </summary>
    Private Function cPtLine(ByRef PtA As CadPoint, ByRef PtB As CadPoint) As CadLine
        On Error GoTo ErrorHandler

        cPtLine.P1 = PtA
        cPtLine.P2 = PtB

        Exit Function
ErrorHandler:
        ShowErrorMessage(Err.Description, "Function cPtLine", "cGeometry.vb")
        Resume Next
    End Function

#End Region

#Region "Direction"

    ''' <summary>
    ''' Returns 1 when P1 to P3 turns counterclockwise about the circle through all three points,
    ''' and -1 otherwise. When DelaunayCenter reports -1 (no centre found), the function exits with
    ''' the default 0. Example: with the centre at the origin, P1 at 10° and P3 at 80°, the
    ''' difference is 70 &gt; 0, so the result is 1.
    ''' </summary>
    Private Function Direction(ByRef P1 As CadPoint, ByRef P2 As CadPoint, ByRef P3 As CadPoint) As Short
        On Error GoTo ErrorHandler

        'Determines if 3 points are clockwise or counterclockwise from center
        Dim OutCenter As New CadPoint

        'Find Center of circle containing these 3 points
        If DelaunayCenter(P1, P2, P3, OutCenter) = -1 Then Exit Function

        'Check for counterclockwise angle
        If (PtPtAngle(OutCenter, P3) - PtPtAngle(OutCenter, P1)) > 0 Then
            Direction = 1 ' CounterClockwise
        Else
            Direction = -1  'Clockwise
        End If

        Exit Function
ErrorHandler:
        ShowErrorMessage(Err.Description, "Function Direction", "cGeometry.vb")
        Resume Next
        Exit Function
    End Function

#End Region

#Region "DivideSelection"

    ''' <summary>
    ''' Splits one selected entity into Count equal lengths and appends the division points to
    ''' MyGeo.Points. Each Space* call gets the start point, the spacing (length / Count), Count + 1
    ''' points, and a point just past the start. For a line that point is the far end P2. Example: a
    ''' line of length 10 with Count 4 gives spacing 2.5 and 5 points.
    ''' </summary>
    Private Sub DivideSelection(ByRef MyGeo As Geometry, ByRef MySel As SelSet, ByRef Count As Short)
        On Error GoTo ErrorHandler

        Dim i As Short
        Dim InPts() As CadPoint = Nothing
        Dim MyErr() As Double = Nothing

        i = MySel.Index

        Select Case MySel.Type

            Case "Line"

                Call SpaceLine(MyGeo.Lines(i), MyGeo.Lines(i).P1, LineLen(MyGeo.Lines(i)) / Count, Count + 1, MyGeo.Lines(i).P2, InPts, MyErr)

            Case "Arc"

                Call SpaceArc(MyGeo.Arcs(i), ArcPt(MyGeo.Arcs(i), MyGeo.Arcs(i).Angle1), ArcLen(MyGeo.Arcs(i)) / Count, Count + 1, ArcPt(MyGeo.Arcs(i), MyGeo.Arcs(i).Angle1 + 1), InPts, MyErr)

            Case "Ellipse"

                ' divided by length
                Call SpaceEllipse(MyGeo.Ellipses(i), EllipsePt(MyGeo.Ellipses(i), MyGeo.Ellipses(i).Angle1), EllipseLen(MyGeo.Ellipses(i)) / Count, Count + 1, EllipsePt(MyGeo.Ellipses(i), MyGeo.Ellipses(i).Angle1 + 1), InPts, MyErr)

            Case "Spline"

                Call SpaceSpline(MyGeo.Splines(i), MyGeo.Splines(i).Vertex(0), SplineLen(MyGeo.Splines(i)) / Count, Count + 1, SplineToPolyLine(MyGeo.Splines(i)).Vertex(1), InPts, MyErr)

            Case "PolyLine"

                Call SpacePolyLine(MyGeo.PolyLines(i), MyGeo.PolyLines(i).Vertex(0), PolyLineLen(MyGeo.PolyLines(i)) / Count, Count + 1, MyGeo.PolyLines(i).Vertex(1), InPts, MyErr)

        End Select

        ' If Type matches none of the cases, InPts is still Nothing when passed to AddPoints.
        Call AddPoints(InPts, MyGeo.Points)

        Exit Sub
ErrorHandler:
        ShowErrorMessage(Err.Description, "Sub DivideSelection", "cGeometry.vb")
        Resume Next
    End Sub

#End Region

#Region "DrawCadArc"

    ''' <summary>
    ''' Draws an arc whose angles are in degrees, converting them to radians for PictureBox_DrawArc.
    ''' Y is negated for the canvas. A Color of -1 or a Width of 0 falls back to the arc's layer
    ''' values. Because MyArc is ByRef, the angle standardisation below is written back to the
    ''' caller's arc.
    ''' </summary>
    Private Sub DrawCadArc(ByRef Canvas As PictureBox, ByRef MyArc As CadArc, Optional ByVal Mode As Short = 13, Optional ByVal Color As Integer = -1, Optional ByVal Width As Short = 0)
        On Error GoTo ErrorHandler

        Dim sAngle As Double
        Dim dummyAngle As Double

        ' Standardize Angles
        MyArc.Angle1 = dAngle(MyArc.Angle1)
        MyArc.Angle2 = dAngle(MyArc.Angle2)

        If Width = 0 Then Width = MyArc.Layer.Width
        If Color = -1 Then Color = MyArc.Layer.Color

        Dim drawingColor As System.Drawing.Color = System.Drawing.ColorTranslator.FromOle(Color)

        ' Angle1 > Angle2 means the arc crosses 0°, so it is drawn in two parts: Angle1 up to 2π,
        ' then 0 up to Angle2.
        If MyArc.Angle1 > MyArc.Angle2 Then
            PictureBox_DrawArc(Canvas, drawingColor, MyArc.Layer.Style, Width, CSng(MyArc.Center.X), CSng(-MyArc.Center.Y), CSng(MyArc.Radius), CSng(MyArc.Angle1 * Pi / 180), CSng(6.2831855))
            If (MyArc.Angle1 <> 360) Then PictureBox_DrawArc(Canvas, drawingColor, MyArc.Layer.Style, Width, CSng(MyArc.Center.X), CSng(-MyArc.Center.Y), CSng(MyArc.Radius), CSng(MyArc.Angle1 * Pi / 180), CSng(6.2831855))
            If (MyArc.Angle2 <> 0) Then PictureBox_DrawArc(Canvas, drawingColor, MyArc.Layer.Style, Width, CSng(MyArc.Center.X), CSng(-MyArc.Center.Y), CSng(MyArc.Radius), CSng(0), CSng(MyArc.Angle2 * Pi / 180))
        Else
            ' The loop draws the arc in pieces of sAngle degrees, and the last call closes the gap
            ' to Angle2. Example: Angle1 30, Angle2 120 gives a span of 90 and sAngle = 90/π ≈
            ' 28.65. The loop draws 30→58.65→87.30→115.95, then the final piece covers 115.95→120.
            sAngle = CDbl(IIf((MyArc.Angle2 - MyArc.Angle1) / Pi > 0.1, (MyArc.Angle2 - MyArc.Angle1) / Pi, Pi))
            For dummyAngle = MyArc.Angle1 To MyArc.Angle2 - sAngle Step sAngle
                PictureBox_DrawArc(Canvas, drawingColor, MyArc.Layer.Style, Width, CSng(MyArc.Center.X), CSng(-MyArc.Center.Y), CSng(MyArc.Radius), CSng(dummyAngle * Pi / 180), CSng((dummyAngle + sAngle) * Pi / 180))

            Next dummyAngle
            PictureBox_DrawArc(Canvas, drawingColor, MyArc.Layer.Style, Width, CSng(MyArc.Center.X), CSng(-MyArc.Center.Y), CSng(MyArc.Radius), CSng(dummyAngle * Pi / 180), CSng(MyArc.Angle2 * Pi / 180))
        End If

        Exit Sub
ErrorHandler:
        Resume Next
    End Sub

#End Region

#Region "EllipseLen"

    ''' <summary>
    ''' Approximates the length of the ellipse arc from Angle1 to Angle2 by summing chords between
    ''' NumPoints + 1 sampled points. It returns 0 if the step or the semi-major axis is zero.
    ''' </summary>
    Private Function EllipseLen(ByRef MyEllipse As CadEllipse) As Double
        On Error GoTo ErrorHandler

        Dim SemiMajor, SemiMinor, CurAngle, Rotation, AngleStep, RadAngle, sAngle, eAngle, PtX, PtY, CenterX, CenterY, AxisSum, FocalDist As Double
        Dim Started As Boolean
        Dim Segment As New CadLine

        sAngle = MyEllipse.Angle1
        eAngle = MyEllipse.Angle2
        ' An end angle below the start wraps by 360°, so 300° to 60° is walked as 300° to 420°.
        If eAngle < sAngle Then eAngle += 360

        AngleStep = (eAngle - sAngle) / MyEllipse.NumPoints
        ' A zero step would also make the For loop below never advance.
        If AngleStep = 0 Then Exit Function

        CenterX = (MyEllipse.F1.X + MyEllipse.F2.X) / 2
        CenterY = (MyEllipse.F1.Y + MyEllipse.F2.Y) / 2
        Rotation = PtPtAngle(MyEllipse.F1, MyEllipse.F2) * Pi / 180
        FocalDist = PtLen(MyEllipse.F1, MyEllipse.F2)
        ' F1 and F2 are the foci and P1 lies on the ellipse, so the sum of P1's distances to the
        ' foci is the major axis. Example: foci (-3,0), (3,0) and P1 (5,0) give AxisSum 10,
        ' SemiMajor 5 and SemiMinor √(25−9) = 4.
        AxisSum = PtLen(MyEllipse.F1, MyEllipse.P1) + PtLen(MyEllipse.F2, MyEllipse.P1)
        SemiMajor = AxisSum / 2
        SemiMinor = Sqrt((AxisSum / 2) ^ 2 - (FocalDist / 2) ^ 2)
        If SemiMajor = 0 Then Exit Function

        For CurAngle = sAngle To eAngle Step AngleStep
            RadAngle = CurAngle * Pi / 180
            ' Points are taken relative to the centre, which leaves chord lengths unchanged. Atan
            ' only covers ±90°, so the Sign of the cosine flips the point into the left half.
            PtX = Cos(Atan(SemiMinor * Tan(RadAngle) / SemiMajor) + Rotation) * Sqrt((SemiMajor ^ 2 - SemiMinor ^ 2) * Cos(RadAngle) ^ 2 + SemiMinor ^ 2) * Sign(SemiMajor * Cos(RadAngle))
            PtY = Sin(Atan(SemiMinor * Tan(RadAngle) / SemiMajor) + Rotation) * Sqrt((SemiMajor ^ 2 - SemiMinor ^ 2) * Cos(RadAngle) ^ 2 + SemiMinor ^ 2) * Sign(SemiMajor * Cos(RadAngle))
            Segment.P2.X = PtX
            Segment.P2.Y = PtY
            ' The first sample only seeds Segment.P1; lengths are added from the second sample on.
            If Started Then EllipseLen += LineLen(Segment)
            Started = True
            Segment.P1 = Segment.P2
        Next CurAngle

        ' After the loop, CurAngle − AngleStep is the last sampled angle. If floating-point
        ' stepping stopped short of eAngle, one more chord to the exact end is added.
        If CurAngle - AngleStep < eAngle Then
            RadAngle = eAngle * Pi / 180
            PtX = Cos(Atan(SemiMinor * Tan(RadAngle) / SemiMajor) + Rotation) * Sqrt((SemiMajor ^ 2 - SemiMinor ^ 2) * Cos(RadAngle) ^ 2 + SemiMinor ^ 2) * Sign(SemiMajor * Cos(RadAngle))
            PtY = Sin(Atan(SemiMinor * Tan(RadAngle) / SemiMajor) + Rotation) * Sqrt((SemiMajor ^ 2 - SemiMinor ^ 2) * Cos(RadAngle) ^ 2 + SemiMinor ^ 2) * Sign(SemiMajor * Cos(RadAngle))
            Segment.P2.X = PtX
            Segment.P2.Y = PtY
            EllipseLen += LineLen(Segment)
        End If

        Exit Function
ErrorHandler:
        ShowErrorMessage(Err.Description, "Function EllipseLen", "cGeometry.vb")
        Resume Next
    End Function

#End Region

#Region "EllipseLenPt"

    ''' <summary>
    ''' Walks along the ellipse from sAngle (degrees) in steps of 0.001 radian times Side, summing
    ''' chord lengths. It returns the first sampled point at which the total would reach Dist, so it
    ''' may overshoot by up to one chord. If Dist ≤ 0, the loop never runs and the default CadPoint
    ''' is returned.
    ''' </summary>
    Private Function EllipseLenPt(ByRef MyEllipse As CadEllipse, ByRef sAngle As Double, ByRef Dist As Double, ByRef Side As Short) As CadPoint
        On Error GoTo ErrorHandler

        Dim TotalLen As Double
        Dim SemiMajor, SemiMinor, Rotation, RadAngle, CenterX, CenterY, AxisSum, FocalDist As Double
        Dim Segment As New CadLine

        CenterX = (MyEllipse.F1.X + MyEllipse.F2.X) / 2
        CenterY = (MyEllipse.F1.Y + MyEllipse.F2.Y) / 2
        Rotation = PtPtAngle(MyEllipse.F1, MyEllipse.F2) * Pi / 180
        FocalDist = PtLen(MyEllipse.F1, MyEllipse.F2)
        AxisSum = PtLen(MyEllipse.F1, MyEllipse.P1) + PtLen(MyEllipse.F2, MyEllipse.P1)
        SemiMajor = AxisSum / 2
        SemiMinor = Sqrt((AxisSum / 2) ^ 2 - (FocalDist / 2) ^ 2)
        If SemiMajor = 0 Then Exit Function

        RadAngle = sAngle * Pi / 180
        Segment.P1.X = Cos(Atan(SemiMinor * Tan(RadAngle) / SemiMajor) + Rotation) * Sqrt((SemiMajor ^ 2 - SemiMinor ^ 2) * Cos(RadAngle) ^ 2 + SemiMinor ^ 2) * Sign(SemiMajor * Cos(RadAngle)) + CenterX
        Segment.P1.Y = Sin(Atan(SemiMinor * Tan(RadAngle) / SemiMajor) + Rotation) * Sqrt((SemiMajor ^ 2 - SemiMinor ^ 2) * Cos(RadAngle) ^ 2 + SemiMinor ^ 2) * Sign(SemiMajor * Cos(RadAngle)) + CenterY

        ' On the first pass P2 equals P1 (same angle), so a zero-length chord is added before the
        ' angle starts to advance.
        Do While TotalLen < Dist
            Segment.P2.X = Cos(Atan(SemiMinor * Tan(RadAngle) / SemiMajor) + Rotation) * Sqrt((SemiMajor ^ 2 - SemiMinor ^ 2) * Cos(RadAngle) ^ 2 + SemiMinor ^ 2) * Sign(SemiMajor * Cos(RadAngle)) + CenterX
            Segment.P2.Y = Sin(Atan(SemiMinor * Tan(RadAngle) / SemiMajor) + Rotation) * Sqrt((SemiMajor ^ 2 - SemiMinor ^ 2) * Cos(RadAngle) ^ 2 + SemiMinor ^ 2) * Sign(SemiMajor * Cos(RadAngle)) + CenterY
            Dim SegLen As Double = LineLen(Segment)
            If TotalLen + SegLen < Dist Then
                TotalLen += SegLen
                Segment.P1 = Segment.P2
                RadAngle += 0.001 * Side
            Else
                EllipseLenPt = Segment.P2
                Exit Do
            End If
        Loop

        Exit Function
ErrorHandler:
        ShowErrorMessage(Err.Description, "Function EllipseLenPt", "cGeometry.vb")
        Resume Next
    End Function

#End Region

#Region "ExplodePolyline"

    Private Sub ExplodePolyline(ByRef MyGeo As Geometry, ByRef SelNum As Short)
        On Error GoTo ErrorHandler

        Dim i As Short
        Dim NewIndex As Short = UBound(MyGeo.Lines) + 1

        ReDim Preserve MyGeo.Lines(NewIndex + UBound(MyGeo.PolyLines(SelNum).Vertex) - 1)

        For i = 0 To UBound(MyGeo.PolyLines(SelNum).Vertex) - 1
            MyGeo.Lines(i + NewIndex).P1 = MyGeo.PolyLines(SelNum).Vertex(i)
            MyGeo.Lines(i + NewIndex).P2 = MyGeo.PolyLines(SelNum).Vertex(i + 1)
            MyGeo.Lines(i + NewIndex).Layer = MyGeo.PolyLines(SelNum).Layer
        Next i

        RemoveGeo(MyGeo, "PolyLine", SelNum)

        Exit Sub
ErrorHandler:
        ' If Lines has no bounds yet, UBound raises, NewIndex stays 0 and Resume Next continues,
        ' so the new lines start at index 0.
        NewIndex = 0
        Resume Next
    End Sub

#End Region

#Region "ExplodeSpline"

    ''' <summary>
    ''' Converts the spline to a polyline first, then adds one line per consecutive vertex pair on
    ''' the spline's layer before removing the spline.
    ''' </summary>
    Private Sub ExplodeSpline(ByRef MyGeo As Geometry, ByRef SelNum As Short)
        On Error GoTo ErrorHandler

        Dim i, NewIndex As Short
        Dim TmpPoly As CadPolyLine = SplineToPolyLine(MyGeo.Splines(SelNum))

        NewIndex = UBound(MyGeo.Lines) + 1
        ReDim Preserve MyGeo.Lines(NewIndex + UBound(TmpPoly.Vertex) - 1)

        For i = 0 To UBound(TmpPoly.Vertex) - 1
            MyGeo.Lines(i + NewIndex).P1 = TmpPoly.Vertex(i)
            MyGeo.Lines(i + NewIndex).P2 = TmpPoly.Vertex(i + 1)
            MyGeo.Lines(i + NewIndex).Layer = MyGeo.Splines(SelNum).Layer
        Next i

        RemoveGeo(MyGeo, "Spline", SelNum)

        Exit Sub
ErrorHandler:
        NewIndex = 0
        Resume Next
    End Sub

#End Region

#Region "ExplodeEllipse"

    ''' <summary>
    ''' Explodes an ellipse through its polyline approximation, in the same way as ExplodeSpline.
    ''' </summary>
    Private Sub ExplodeEllipse(ByRef MyGeo As Geometry, ByRef SelNum As Short)
        On Error GoTo ErrorHandler

        Dim i, NewIndex As Short
        Dim TmpPoly As CadPolyLine = EllipseToPolyLine(MyGeo.Ellipses(SelNum))

        NewIndex = UBound(MyGeo.Lines) + 1
        ReDim Preserve MyGeo.Lines(NewIndex + UBound(TmpPoly.Vertex) - 1)

        For i = 0 To UBound(TmpPoly.Vertex) - 1
            MyGeo.Lines(i + NewIndex).P1 = TmpPoly.Vertex(i)
            MyGeo.Lines(i + NewIndex).P2 = TmpPoly.Vertex(i + 1)
            MyGeo.Lines(i + NewIndex).Layer = MyGeo.Ellipses(SelNum).Layer
        Next i

        RemoveGeo(MyGeo, "Ellipse", SelNum)

        Exit Sub
ErrorHandler:
        NewIndex = 0
        Resume Next
    End Sub

#End Region

#Region "ExplodeArc"

    ''' <summary>
    ''' Explodes an arc through its polyline approximation into lines on the arc's layer, then
    ''' removes the arc.
    ''' </summary>
    Private Sub ExplodeArc(ByRef MyGeo As Geometry, ByRef SelNum As Short)
        On Error GoTo ErrorHandler

        Dim i, NewIndex As Short
        Dim TmpPoly As CadPolyLine = ArcToPolyLine(MyGeo.Arcs(SelNum))

        NewIndex = UBound(MyGeo.Lines) + 1
        ReDim Preserve MyGeo.Lines(NewIndex + UBound(TmpPoly.Vertex) - 1)

        For i = 0 To UBound(TmpPoly.Vertex) - 1
            MyGeo.Lines(i + NewIndex).P1 = TmpPoly.Vertex(i)
            MyGeo.Lines(i + NewIndex).P2 = TmpPoly.Vertex(i + 1)
            MyGeo.Lines(i + NewIndex).Layer = MyGeo.Arcs(SelNum).Layer
        Next i

        RemoveGeo(MyGeo, "Arc", SelNum)

        Exit Sub
ErrorHandler:
        NewIndex = 0
        Resume Next
    End Sub

#End Region

#Region "ExplodeLine"

    ''' <summary>
    ''' Replaces a line with two points at its ends, both on the line's layer.
    ''' </summary>
    Private Sub ExplodeLine(ByRef MyGeo As Geometry, ByRef SelNum As Short)
        On Error GoTo ErrorHandler

        Dim NewIndex As Short = UBound(MyGeo.Points) + 1

        ' The array grows by two, for P1 and P2.
        ReDim Preserve MyGeo.Points(NewIndex + 1)

        MyGeo.Points(NewIndex) = MyGeo.Lines(SelNum).P1
        MyGeo.Points(NewIndex + 1) = MyGeo.Lines(SelNum).P2
        MyGeo.Points(NewIndex).Layer = MyGeo.Lines(SelNum).Layer
        MyGeo.Points(NewIndex + 1).Layer = MyGeo.Lines(SelNum).Layer

        RemoveGeo(MyGeo, "Line", SelNum)

        Exit Sub
ErrorHandler:
        NewIndex = 0
        Resume Next
    End Sub

#End Region

#Region "ExplodeSelection"

    ''' <summary>
    ''' Dispatches on the selection type; any other type, including "Line", leaves the geometry
    ''' unchanged.
    ''' </summary>
    Private Sub ExplodeSelection(ByRef MyGeo As Geometry, ByRef ExSel As SelSet)
        On Error GoTo ErrorHandler

        Select Case ExSel.Type
            Case "Arc"
                ExplodeArc(MyGeo, ExSel.Index)
            Case "Ellipse"
                ExplodeEllipse(MyGeo, ExSel.Index)
            Case "Spline"
                ExplodeSpline(MyGeo, ExSel.Index)
            Case "PolyLine"
                ExplodePolyline(MyGeo, ExSel.Index)
        End Select

        Exit Sub
ErrorHandler:
        ShowErrorMessage(Err.Description, "Sub ExplodeSelection", "cGeometry.vb")
        Resume Next
    End Sub

#End Region

End Class
