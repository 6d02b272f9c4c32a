' Works on a Geometry collection whose entities are addressed by SelSet selections made of a Type
' string and an Index. GeoSelEditPoints gathers the grip points of one selected entity and styles
' them for display, and ClosestPoint then picks which of those grips lies nearest a picked point.
' DrawCadGeo renders every entity list of one Geometry in an array through the per-type draw
' routines. GeoIntersect hands a pair of selections to the intersection routine for that type
' pair, such as EllipseEllipseIntersect, which walks one ellipse as chords and colors each result
' by whether it falls inside each ellipse's angle range. EllipseToPolyLine samples an ellipse, or
' the part between its two angles, into polyline vertices.
Imports System.Math
Imports devDept.Eyeshot

Partial Friend Class cGeometry
    Inherits Object

    ''' <summary>
    ''' Fills ePoints with the editable points of the entity named by MySel, styled for display; the
    ''' output length depends on the type, and a type not listed here leaves ePoints erased.
    ''' </summary>
    Private Sub GeoSelEditPoints(ByRef MyGeo As Geometry, ByRef MySel As SelSet, ByRef ePoints() As CadPoint)

        'draw points of the selected edit and toolsets
        'checked
        On Error GoTo ErrHandler

        Dim Index As Short
        Dim Size As Short
        Erase ePoints
        ' Index is read against whichever list matches MySel.Type, so the same number means a
        ' different entity for each type.
        Index = MySel.Index
        Select Case MySel.Type
            Case "Point"
                ReDim ePoints(0)
                ePoints(0) = MyGeo.Points(Index)
            Case "Line"
                ReDim ePoints(1)
                ePoints(0) = MyGeo.Lines(Index).P1
                ePoints(1) = MyGeo.Lines(Index).P2
            Case "Arc"
                ReDim ePoints(2)
                ePoints(0) = MyGeo.Arcs(Index).Center
                ' An arc yields its center plus the two end points found by evaluating ArcPt at
                ' Angle1 and Angle2.
                ePoints(1) = ArcPt(MyGeo.Arcs(Index), MyGeo.Arcs(Index).Angle1)
                ePoints(2) = ArcPt(MyGeo.Arcs(Index), MyGeo.Arcs(Index).Angle2)
            Case "Ellipse"
                ' An ellipse yields five grips: both foci, the point P1 that fixes its size, and
                ' the end points at Angle1 and Angle2.
                ReDim ePoints(4)
                ePoints(0) = MyGeo.Ellipses(Index).F1
                ePoints(1) = MyGeo.Ellipses(Index).F2
                ePoints(2) = MyGeo.Ellipses(Index).P1
                ePoints(3) = EllipsePt(MyGeo.Ellipses(Index), MyGeo.Ellipses(Index).Angle1)
                ePoints(4) = EllipsePt(MyGeo.Ellipses(Index), MyGeo.Ellipses(Index).Angle2)
            Case "Spline"
                ' Sized to the vertex array's upper bound so every vertex becomes a grip in the
                ' same order.
                ReDim ePoints(UBound(MyGeo.Splines(Index).Vertex, 1))
                For Size = 0 To UBound(MyGeo.Splines(Index).Vertex, 1)
                    ePoints(Size) = MyGeo.Splines(Index).Vertex(Size)
                Next Size
            Case "PolyLine"
                ReDim ePoints(UBound(MyGeo.PolyLines(Index).Vertex, 1))
                For Size = 0 To UBound(MyGeo.PolyLines(Index).Vertex, 1)
                    ePoints(Size) = MyGeo.PolyLines(Index).Vertex(Size)
                Next Size
            Case "Text"
                ReDim ePoints(0)
                ePoints(0) = MyGeo.Text(Index).Start
            Case "Insert"
                ReDim ePoints(0)
                ePoints(0) = MyGeo.Inserts(Index).Base
        End Select
        ' Every collected point gets the OLE value of cyan, style 0 and width 3, whatever its
        ' entity type.
        For Size = 0 To UBound(ePoints, 1)
            ePoints(Size).Layer.Color = System.Drawing.ColorTranslator.ToOle(Drawing.Color.Cyan)
            ePoints(Size).Layer.style = 0
            ePoints(Size).Layer.Width = 3
        Next Size

        Exit Sub

ErrHandler:
        ShowErrorMessage(Err.Description, "Sub GeoSelEditPoints", "cGeometry.vb")
        ' Resume Next carries on at the statement after the failing one, so a bad index is
        ' reported and the remaining steps still run.
        Resume Next

    End Sub

    ''' <summary>
    ''' Returns the index of the point in ePoints nearest SelPoint. DisMin starts at the distance to
    ''' ePoints(0) and moves only on a strictly smaller distance, so a tie keeps the earlier index;
    ''' for distances 5, 3, 3 the result is 1, and if point 0 is nearest the unassigned default 0 is
    ''' returned.
    ''' </summary>
    Private Function ClosestPoint(ByRef SelPoint As CadPoint, ByRef ePoints() As CadPoint) As Short

        'returns the closest point in m index from SelPoint
        'checked
        On Error GoTo ErrHandler

        Dim Size As Short
        Dim DisMin As Double
        DisMin = PtLen(SelPoint, ePoints(0))
        For Size = 0 To UBound(ePoints, 1)
            If PtLen(SelPoint, ePoints(Size)) < DisMin Then
                DisMin = PtLen(SelPoint, ePoints(Size))
                ClosestPoint = Size
            End If
        Next Size

        Exit Function

ErrHandler:
        ShowErrorMessage(Err.Description, "Function ClosestPoint", "cGeometry.vb")
        Resume Next

    End Function

    ''' <summary>
    ''' Draws every entity list of MyGeo(GNum) in a fixed order: points, lines, arcs, ellipses,
    ''' splines, polylines, text, faces, inserts. Mode, Color and Width go through unchanged to each
    ''' per-type routine, with defaults of 13, -1 and 0.
    ''' </summary>
    Private Sub DrawCadGeo(ByRef Canvas As PictureBox, ByRef MyGeo() As Geometry, ByRef GNum As Short, Optional Mode As Short = 13,
                           Optional Color As Integer = -1, Optional Width As Short = 0)

        'draw a geometry object based n the mode
        'mode is default to drawvoronoi if no mode provided
        'draw grind will show the complete grind
        'checked
        On Error GoTo ErrHandler

        Dim Size As Short
        For Size = 0 To UBound(MyGeo(GNum).Points, 1)
            DrawCadPoint(Canvas, MyGeo(GNum).Points(Size), Mode, Color, Width)
        Next Size
        For Size = 0 To UBound(MyGeo(GNum).Lines, 1)
            DrawCadLine(Canvas, MyGeo(GNum).Lines(Size), Mode, Color, Width)
        Next Size
        For Size = 0 To UBound(MyGeo(GNum).Arcs, 1)
            DrawCadArc(Canvas, MyGeo(GNum).Arcs(Size), Mode, Color, Width)
        Next Size
        For Size = 0 To UBound(MyGeo(GNum).Ellipses, 1)
            DrawCadEllipse(Canvas, MyGeo(GNum).Ellipses(Size), Mode, Color, Width)
        Next Size
        For Size = 0 To UBound(MyGeo(GNum).Splines, 1)
            DrawCadSpline(Canvas, MyGeo(GNum).Splines(Size), Mode, Color, Width)
        Next Size
        For Size = 0 To UBound(MyGeo(GNum).PolyLines, 1)
            DrawCadPolyLine(Canvas, MyGeo(GNum).PolyLines(Size), Mode, Color, Width)
        Next Size
        For Size = 0 To UBound(MyGeo(GNum).Text, 1)
            ' Text is drawn without the Width argument.
            DrawCadText(Canvas, MyGeo(GNum).Text(Size), Mode, Color)
        Next Size
        MyGeo(GNum).Faces.Initialize()
        For Size = 0 To UBound(MyGeo(GNum).Faces, 1)
            DrawCadFace(Canvas, MyGeo(GNum).Faces(Size), Mode, Color, Width)
        Next Size
        For Size = 0 To UBound(MyGeo(GNum).Inserts, 1)
            ' Each insert is handed the whole MyGeo array, not only the entry being drawn.
            DrawCadInsert(Canvas, MyGeo(GNum).Inserts(Size), MyGeo, Mode, Color, Width)
        Next Size

        Exit Sub

ErrHandler:
        ' Unlike the other handlers in this class, errors here are resumed without any message.
        Resume Next

    End Sub

    ''' <summary>
    ''' Finds where two ellipses cross by walking MyEllipse as 100 chords of 3.6 degrees and
    ''' intersecting each chord with the full EllipseB. The return value is the upper bound of
    ''' iPoints, so -1 means none. In the result, blue means the point is inside both angle ranges,
    ''' lime means outside exactly one, and red means outside both.
    ''' </summary>
    Private Function EllipseEllipseIntersect(ByRef MyEllipse As CadEllipse, ByRef EllipseB As CadEllipse, ByRef iPoints() As CadPoint) As Short

        'checked
        'find the intersection points between an Ellipse and an Ellipse
        Dim Num As Short
        Erase iPoints
        Dim Angle As Double
        Dim Size As Short
        Dim a As Double
        Dim b As Double
        Dim TiltA As Double
        Dim XC As Double
        Dim YC As Double
        Dim MyLine As New CadLine
        Dim DisFF As Double
        Dim DisFP As Double
        Dim Valid As Short
        Dim ipoints2() As CadPoint = Nothing
        Dim SplinLine2 As New CadLine
        On Error GoTo ErrHandler

        ' The center is the midpoint of the foci and the tilt is the direction from F1 to F2,
        ' converted to radians.
        XC = (MyEllipse.F1.X + MyEllipse.F2.X) / 2
        YC = (MyEllipse.F1.Y + MyEllipse.F2.Y) / 2
        TiltA = PtPtAngle(MyEllipse.F1, MyEllipse.F2) * Pi / 180
        DisFF = PtLen(MyEllipse.F1, MyEllipse.F2)
        ' The sum of P1's distances to the two foci is the major axis 2a; with c being half the
        ' focal distance, b = Sqrt(a^2 - c^2). For a sum of 10 and foci 8 apart, a = 5, c = 4 and
        ' b = 3.
        DisFP = PtLen(MyEllipse.F1, MyEllipse.P1) + PtLen(MyEllipse.F2, MyEllipse.P1)
        a = DisFP / 2
        b = Sqrt((DisFP / 2) ^ 2 - (DisFF / 2) ^ 2)
        With SplinLine2
            ' The point at parameter Angle has radius Sqrt((a^2-b^2)cos^2 + b^2) and polar angle
            ' Atan(b tan/a), rotated by the tilt; Sign(a cos) puts points with a negative cosine
            ' on the far side. Angle is still 0 here, so P1 becomes the center plus a along the
            ' tilt direction.
            .P1.X = Cos(Atan(b * Tan(Angle) / a) + TiltA) * Sqrt(((a ^ 2 - b ^ 2) * Cos(Angle) ^ 2 + b ^ 2)) * Sign(a * Cos(Angle)) + XC
            .P1.Y = Sin(Atan(b * Tan(Angle) / a) + TiltA) * Sqrt(((a ^ 2 - b ^ 2) * Cos(Angle) ^ 2 + b ^ 2)) * Sign(a * Cos(Angle)) + YC
            'intersect against the full ellipse, the angle range is checked afterwards
            Dim FullEllipseB As CadEllipse = EllipseB
            FullEllipseB.Angle1 = 0
            FullEllipseB.Angle2 = 360
            For Angle = 0 * Pi / 180 To 360 * Pi / 180 Step 3.6 * Pi / 180
                .P2.X = Cos(Atan(b * Tan(Angle) / a) + TiltA) * Sqrt(((a ^ 2 - b ^ 2) * Cos(Angle) ^ 2 + b ^ 2)) * Sign(a * Cos(Angle)) + XC
                .P2.Y = Sin(Atan(b * Tan(Angle) / a) + TiltA) * Sqrt(((a ^ 2 - b ^ 2) * Cos(Angle) ^ 2 + b ^ 2)) * Sign(a * Cos(Angle)) + YC
                ' Each chord runs from the previous sample P1 to the new sample P2.
                Valid = LineEllipseIntersect(SplinLine2, FullEllipseB, ipoints2)
                If Valid > 0 Then
                    For Num = 0 To UBound(ipoints2, 1)
                        ' Only points that LineEllipseIntersect colored blue are kept; points with
                        ' any other color are discarded.
                        If ipoints2(Num).Layer.Color = System.Drawing.ColorTranslator.ToOle(Drawing.Color.Blue) Then
                            ' iPoints grows by one slot for each kept point, and Size counts them.
                            ReDim Preserve iPoints(Size)
                            iPoints(Size) = ipoints2(Num)
                            Size += 1
                        End If
                    Next Num
                End If
                ' The chord's end becomes the next chord's start, so the chords chain around the
                ' whole ellipse.
                .P1 = .P2
            Next Angle
        End With
        ' Size - 1 is returned, so the caller gets -1 when nothing was found.
        EllipseEllipseIntersect = CShort(Size - 1)
        If Size = 0 Then Exit Function
        'check for valid intersection point on both lines
        For Num = 0 To UBound(iPoints, 1)
            'check over ellipse
            Angle = EllipsePtAngle(MyEllipse, iPoints(Num))
            ' A point outside MyEllipse's angle range changes from blue to lime.
            If Not InsideAngles(Angle, MyEllipse.Angle1, MyEllipse.Angle2) Then 'mark it as out of range if not
                iPoints(Num).Layer.Color = System.Drawing.ColorTranslator.ToOle(Drawing.Color.Lime)
            End If
        Next Num
        For Num = 0 To UBound(iPoints, 1)
            Angle = EllipsePtAngle(EllipseB, iPoints(Num))
            If Not InsideAngles(Angle, EllipseB.Angle1, EllipseB.Angle2) Then 'mark it as out of range if not
                ' A point that is already lime failed the first range as well, so it turns red; a
                ' point still blue failed only this range and turns lime.
                If Not iPoints(Num).Layer.Color = System.Drawing.ColorTranslator.ToOle(Drawing.Color.Blue) Then
                    iPoints(Num).Layer.Color = System.Drawing.ColorTranslator.ToOle(Drawing.Color.Red)
                Else
                    iPoints(Num).Layer.Color = System.Drawing.ColorTranslator.ToOle(Drawing.Color.Lime)
                End If
            End If
        Next Num

        Exit Function

ErrHandler:
        ' Errors are resumed silently, with no message.
        Resume Next

    End Function

    ''' <summary>
    ''' Returns a polyline whose vertices sample MyEllipse from Angle1 to Angle2 in degrees, using
    ''' NumPoints equal steps plus one closing vertex when the last step falls short of Angle2. It
    ''' uses the same center, tilt, axis and parametric point formulas as EllipseEllipseIntersect.
    ''' </summary>
    Private Function EllipseToPolyLine(ByRef MyEllipse As CadEllipse) As CadPolyLine

        'returns Polylines that is equivalent to the inputed Elllipse
        'also uses equations derived
        'checked
        On Error GoTo ErrHandler

        'these six variables are re-used to save memory
        Dim Index As Short
        ' The polyline takes its layer from the ellipse.
        EllipseToPolyLine.Layer = MyEllipse.Layer
        'stores buffer regions that required in more than one spat of the compuataion for multiple usage or savinf nemory
        Dim EllipseBufferDouble1 As Double 'Angle in degree
        Dim EllipseBufferDouble2 As Double 'Angle in rad
        Dim EllipseBufferDouble3 As Double 'angular difference between iteration
        Dim EllipseBufferDouble4 As Double
        Dim EllipseBufferDouble5 As Double 'semi axis of the elipse
        Dim EllipseBufferDouble6 As Double
        'the equation parameters in ellipse is based on the specific limit of the elipse
        Dim EllipseAngle1 As Double = MyEllipse.Angle1
        Dim EllipseAngle2 As Double = MyEllipse.Angle2
        'since the elipse can be seen as a full circle projected into a line
        'that starts from 0 degree to 360, the EllipseAngle2 must be greater than EllipseAngle1
        If EllipseAngle2 < EllipseAngle1 Then
            ' A range that wraps through 0 is unrolled; for Angle1 = 300 and Angle2 = 60, the end
            ' becomes 420 and the sweep covers 120 degrees.
            EllipseAngle2 = EllipseAngle2 + 360
        End If
        ' This is the angular step; with a sweep of 120 degrees and NumPoints = 12 it comes to 10
        ' degrees.
        EllipseBufferDouble3 = (EllipseAngle2 - EllipseAngle1) / MyEllipse.NumPoints
        Dim PointOffsetX As Double
        Dim PointOffsetY As Double
        Dim EllipseCenterXBuffer As Double = (MyEllipse.F1.X + MyEllipse.F2.X) / 2 'the center of the ellispe
        Dim EllipseCenterYBuffer As Double = (MyEllipse.F1.Y + MyEllipse.F2.Y) / 2
        'the distance defined here is then translated into the elipse
        EllipseBufferDouble4 = PtPtAngle(MyEllipse.F1, MyEllipse.F2) * Pi / 180
        Dim a As Double
        Dim FocalDis As Double = PtLen(MyEllipse.F1, MyEllipse.F2)
        ' At this point a holds the full major axis, the sum of the distances to the foci; it is
        ' halved on the next line.
        a = PtLen(MyEllipse.F1, MyEllipse.P1) + PtLen(MyEllipse.F2, MyEllipse.P1)
        EllipseBufferDouble5 = a / 2
        ' The semi-minor axis is Sqrt(semi-major^2 - (focal distance/2)^2).
        EllipseBufferDouble6 = Sqrt((a / 2) ^ 2 - (FocalDis / 2) ^ 2)
        'calculation of each point on the ellipse according to the angle and angular difference
        For EllipseBufferDouble1 = EllipseAngle1 To EllipseAngle2 Step EllipseBufferDouble3
            'Pi/180 represents change from degree to radian 
            EllipseBufferDouble2 = EllipseBufferDouble1 * Pi / 180
            ' The offset from the center is the radius at the eccentric angle, Sqrt((A^2-B^2)cos^2
            ' + B^2), taken along the direction Atan(B tan/A) plus the tilt. The Sign factor flips
            ' the point when the cosine is negative, because Atan only returns angles between -90
            ' and 90 degrees.
            PointOffsetX = Cos(Atan(EllipseBufferDouble6 * Tan(EllipseBufferDouble2) / EllipseBufferDouble5) + EllipseBufferDouble4) * Sqrt((((EllipseBufferDouble5 ^ 2 - EllipseBufferDouble6 ^ 2) * (Cos(EllipseBufferDouble2) ^ 2)) + (EllipseBufferDouble6 ^ 2))) * Sign(EllipseBufferDouble5 * Cos(EllipseBufferDouble2))
            PointOffsetY = Sin(Atan(EllipseBufferDouble6 * Tan(EllipseBufferDouble2) / EllipseBufferDouble5) + EllipseBufferDouble4) * Sqrt((((EllipseBufferDouble5 ^ 2 - EllipseBufferDouble6 ^ 2) * (Cos(EllipseBufferDouble2) ^ 2)) + (EllipseBufferDouble6 ^ 2))) * Sign(EllipseBufferDouble5 * Cos(EllipseBufferDouble2))
            ' The vertex array grows by one for each sampled angle, keeping the points already
            ' written.
            ReDim Preserve EllipseToPolyLine.Vertex(Index)
            EllipseToPolyLine.Vertex(Index).X = EllipseCenterXBuffer + PointOffsetX
            EllipseToPolyLine.Vertex(Index).Y = EllipseCenterYBuffer + PointOffsetY
            Index += CShort(1)
        Next EllipseBufferDouble1
        ' After the loop, the loop variable minus one step is the last angle that was sampled. If
        ' floating-point stepping stopped short of EllipseAngle2, one more vertex is added exactly
        ' at the end angle so the polyline reaches the ellipse's end point.
        If EllipseBufferDouble1 - EllipseBufferDouble3 < EllipseAngle2 Then
            EllipseBufferDouble2 = EllipseAngle2 * Pi / 180
            PointOffsetX = Cos(Atan(EllipseBufferDouble6 * Tan(EllipseBufferDouble2) / EllipseBufferDouble5) + EllipseBufferDouble4) * Sqrt((((EllipseBufferDouble5 ^ 2 - EllipseBufferDouble6 ^ 2) * (Cos(EllipseBufferDouble2) ^ 2)) + (EllipseBufferDouble6 ^ 2))) * Sign(EllipseBufferDouble5 * Cos(EllipseBufferDouble2))
            PointOffsetY = Sin(Atan(EllipseBufferDouble6 * Tan(EllipseBufferDouble2) / EllipseBufferDouble5) + EllipseBufferDouble4) * Sqrt((((EllipseBufferDouble5 ^ 2 - EllipseBufferDouble6 ^ 2) * (Cos(EllipseBufferDouble2) ^ 2)) + (EllipseBufferDouble6 ^ 2))) * Sign(EllipseBufferDouble5 * Cos(EllipseBufferDouble2))
            ReDim Preserve EllipseToPolyLine.Vertex(Index)
            EllipseToPolyLine.Vertex(Index).X = EllipseCenterXBuffer + PointOffsetX
            EllipseToPolyLine.Vertex(Index).Y = EllipseCenterYBuffer + PointOffsetY
        End If

        Exit Function

ErrHandler:
        ShowErrorMessage(Err.Description, "Function EllipseToPolyLine", "cGeometry.vb")
        Resume Next

    End Function

    ''' <summary>
    ''' Picks the intersection routine for the type pair of SelA and SelB and returns that routine's
    ''' result, with iPoints filled by the callee. Each routine takes its arguments in a fixed
    ''' order, whatever the order of the selections, so Line then Spline passes the spline first.
    ''' </summary>
    Private Function GeoIntersect(ByRef MyGeo As Geometry, ByRef SelA As SelSet, ByRef SelB As SelSet, ByRef iPoints() As CadPoint) As Short

        'Find the intersections of lines, arcs, ellipses, splines, and pilylines
        'returns the number of intersection points between two objects
        'if they are only touching tangentally then it will return 0 since the lines do not properly cross
        'checked
        On Error GoTo ErrHandler

        Select Case SelA.Type
            Case "Line"
                Select Case SelB.Type
                    Case "Line"
                        GeoIntersect = LineLineIntersect(MyGeo.Lines(SelA.Index), MyGeo.Lines(SelB.Index), iPoints)
                    Case "Arc"
                        GeoIntersect = LineArcIntersect(MyGeo.Lines(SelA.Index), MyGeo.Arcs(SelB.Index), iPoints)
                    Case "Ellipse"
                        GeoIntersect = LineEllipseIntersect(MyGeo.Lines(SelA.Index), MyGeo.Ellipses(SelB.Index), iPoints)
                    Case "Spline"
                        GeoIntersect = SplineLineIntersect(MyGeo.Splines(SelB.Index), MyGeo.Lines(SelA.Index), iPoints)
                    Case "PolyLine"
                        GeoIntersect = PolyLineLineIntersect(MyGeo.PolyLines(SelB.Index), MyGeo.Lines(SelA.Index), iPoints)
                End Select
            Case "Arc"
                Select Case SelB.Type
                    Case "Line"
                        GeoIntersect = LineArcIntersect(MyGeo.Lines(SelB.Index), MyGeo.Arcs(SelA.Index), iPoints)
                    Case "Arc"
                        GeoIntersect = ArcArcIntersect(MyGeo.Arcs(SelA.Index), MyGeo.Arcs(SelB.Index), iPoints)
                    Case "Ellipse"
                        GeoIntersect = EllipseArcIntersect(MyGeo.Ellipses(SelB.Index), MyGeo.Arcs(SelA.Index), iPoints)
                    Case "Spline"
                        GeoIntersect = SplineArcIntersect(MyGeo.Splines(SelB.Index), MyGeo.Arcs(SelA.Index), iPoints)
                    Case "PolyLine"
                        GeoIntersect = PolyLineArcIntersect(MyGeo.PolyLines(SelB.Index), MyGeo.Arcs(SelA.Index), iPoints)
                End Select
            Case "Ellipse"
                Select Case SelB.Type
                    Case "Line"
                        GeoIntersect = LineEllipseIntersect(MyGeo.Lines(SelB.Index), MyGeo.Ellipses(SelA.Index), iPoints)
                    Case "Arc"
                        GeoIntersect = EllipseArcIntersect(MyGeo.Ellipses(SelA.Index), MyGeo.Arcs(SelB.Index), iPoints)
                    Case "Ellipse"
                        ' For two ellipses, SelB's ellipse is the one walked as chords and SelA's
                        ' is the target.
                        GeoIntersect = EllipseEllipseIntersect(MyGeo.Ellipses(SelB.Index), MyGeo.Ellipses(SelA.Index), iPoints)
                    Case "Spline"
                        GeoIntersect = SplineEllipseIntersect(MyGeo.Splines(SelB.Index), MyGeo.Ellipses(SelA.Index), iPoints)
                    Case "PolyLine"
                        GeoIntersect = PolyLineEllipseIntersect(MyGeo.PolyLines(SelB.Index), MyGeo.Ellipses(SelA.Index), iPoints)
                End Select
            Case "Spline"
                Select Case SelB.Type
                    Case "Line"
                        GeoIntersect = SplineLineIntersect(MyGeo.Splines(SelA.Index), MyGeo.Lines(SelB.Index), iPoints)
                    Case "Arc"
                        GeoIntersect = SplineArcIntersect(MyGeo.Splines(SelA.Index), MyGeo.Arcs(SelB.Index), iPoints)
                    Case "Ellipse"
                        GeoIntersect = SplineEllipseIntersect(MyGeo.Splines(SelA.Index), MyGeo.Ellipses(SelB.Index), iPoints)
                    Case "Spline"
                        GeoIntersect = SplineSplineIntersect(MyGeo.Splines(SelA.Index), MyGeo.Splines(SelB.Index), iPoints)
                    Case "PolyLine"
                        GeoIntersect = PolyLineSplineIntersect(MyGeo.PolyLines(SelB.Index), MyGeo.Splines(SelA.Index), iPoints)
                End Select
            Case "PolyLine"
                Select Case SelB.Type
                    Case "Line"
                        GeoIntersect = PolyLineLineIntersect(MyGeo.PolyLines(SelA.Index), MyGeo.Lines(SelB.Index), iPoints)
                    Case "Arc"
                        GeoIntersect = PolyLineArcIntersect(MyGeo.PolyLines(SelA.Index), MyGeo.Arcs(SelB.Index), iPoints)
                    Case "Ellipse"
                        GeoIntersect = PolyLineEllipseIntersect(MyGeo.PolyLines(SelA.Index), MyGeo.Ellipses(SelB.Index), iPoints)
                    Case "Spline"
                        GeoIntersect = PolyLineSplineIntersect(MyGeo.PolyLines(SelA.Index), MyGeo.Splines(SelB.Index), iPoints)
                    Case "PolyLine"
                        GeoIntersect = PolyLinePolyLineIntersect(MyGeo.PolyLines(SelA.Index), MyGeo.PolyLines(SelB.Index), iPoints)
                End Select
            ' A SelA type with no branch here, such as Point, Text or Insert, returns -1; a SelB
            ' type with no branch under a listed SelA leaves the default return value of 0.
            Case Else
                GeoIntersect = -1
        End Select

        Exit Function

ErrHandler:
        ShowErrorMessage(Err.Description, "Function GeoIntersect", "cGeometry.vb")
        Resume Next

    End Function

End Class
