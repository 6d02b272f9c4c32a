' Places evenly spaced points along CAD entities and draws ellipses and text onto a PictureBox.
' SpaceSelection picks the spacing routine by entity type. Splines are first turned into
' polylines, so both splines and polylines end up in SpacePolyLine. The resulting points and
' directions are then either appended to the geometry or used to move and rotate a selection point
' by point. The drawing routines negate Y before plotting, so world Y grows upward while screen Y
' grows downward. Each routine's error handler resumes at the statement after the one that failed,
' so a fault skips that one step and execution continues.
Option Explicit On

Imports System.Drawing

Partial Class cGeometry

    ''' <summary>
    ''' Fills sPoints with up to Count points spaced Dist apart, starting at StartPt and following
    ''' the polyline's segments. sAngles gets the direction in degrees used to place each point.
    ''' SidePt picks the walking direction. If the polyline runs out before Count points are placed,
    ''' the remaining points continue in a straight line past its end.
    ''' </summary>
    Private Sub SpacePolyLine(ByRef MyPoly As CadPolyLine, ByRef StartPt As CadPoint, ByRef Dist As Double, ByRef Count As Short, ByRef SidePt As CadPoint, ByRef sPoints() As CadPoint, ByRef sAngles() As Double)

        On Error GoTo ErrHandler

        Dim i As Short
        Dim j As Short
        Dim LineRef As Double
        Dim OfsRef As Double
        Dim Offset As Short
        Dim MyLine As CadLine
        Dim CountPts As Short
        Dim LineLen As Double
        Dim RefPt As CadPoint
        Dim RevOffset As Double
        'Cancella le precedenti spaziature esistenti
        Erase sPoints
        Erase sAngles
        '**************************************************
        MyLine = New CadLine
        'Cerca su quale segmento della polilinea si trova il punto di partenza
        For i = 1 To UBound(MyPoly.Vertex)
            MyLine.P1 = MyPoly.Vertex(i - 1)
            MyLine.P2 = MyPoly.Vertex(i)
            If PtInLine(MyLine, StartPt) = True Then
                Exit For
            End If
        Next i
        '**************************************
        LineRef = cAngle(MyLine)
        ' The difference is folded into -180..180. For example, a segment angle of 10 and a SidePt
        ' angle of 350 give -340, which becomes 20.
        OfsRef = LineRef - PtPtAngle(StartPt, SidePt)
        If OfsRef > 180 Then OfsRef -= 360
        If OfsRef < -180 Then OfsRef += 360
        ' Offset is 1 when SidePt lies less than 90 degrees either side of the segment direction,
        ' otherwise -1. With a segment angle of 0, a SidePt at 30 degrees gives 1 (forward) and
        ' one at 150 gives -1 (backward).
        If OfsRef >= 0 Then
            Offset = IIf(OfsRef >= 90, -1, 1)
        Else
            Offset = IIf(OfsRef <= -90, -1, 1)
        End If
        RefPt = StartPt
        ' The first point is StartPt itself. Its angle is the cAngle of the found segment, set
        ' before the branch is chosen, so both directions store the same value here.
        ReDim Preserve sPoints(CountPts)
        sPoints(CountPts) = StartPt
        sPoints(CountPts).Layer.Color = ColorTranslator.ToOle(Drawing.Color.Blue)
        sPoints(CountPts).Layer.Width = 3
        ReDim Preserve sAngles(CountPts)
        sAngles(CountPts) = LineRef
        CountPts += 1
        If Offset > 0 Then
            'Verso orario------
            Do While LineLen + Dist < PtLen(StartPt, MyPoly.Vertex(i)) And CountPts <= Count - 1
                ReDim Preserve sPoints(CountPts)
                sPoints(CountPts).Layer.Color = ColorTranslator.ToOle(Drawing.Color.Blue)
                sPoints(CountPts).Layer.Width = 3
                sPoints(CountPts).X = RefPt.X + Math.Cos(LineRef * Pi / 180) * Dist
                sPoints(CountPts).Y = RefPt.Y + Math.Sin(LineRef * Pi / 180) * Dist
                LineLen += Dist
                RefPt = sPoints(CountPts)
                ReDim Preserve sAngles(CountPts)
                sAngles(CountPts) = LineRef
                CountPts += 1
            Loop
            '************************************************
            RevOffset = Dist - PtLen(RefPt, MyPoly.Vertex(i))
            For j = i To UBound(MyPoly.Vertex) - 1
                LineRef = PtPtAngle(MyPoly.Vertex(j), MyPoly.Vertex(j + 1))
                ' A segment longer than the carried offset receives a point at RevOffset from its
                ' start, followed by further points every Dist.
                If RevOffset < PtLen(MyPoly.Vertex(j), MyPoly.Vertex(j + 1)) And CountPts <= Count - 1 Then
                    RefPt = MyPoly.Vertex(j)
                    ReDim Preserve sPoints(CountPts)
                    sPoints(CountPts).Layer.Color = ColorTranslator.ToOle(Drawing.Color.Blue)
                    sPoints(CountPts).Layer.Width = 3
                    sPoints(CountPts).X = RefPt.X + Math.Cos(LineRef * Pi / 180) * RevOffset
                    sPoints(CountPts).Y = RefPt.Y + Math.Sin(LineRef * Pi / 180) * RevOffset
                    LineLen += Dist
                    RefPt = sPoints(CountPts)
                    ReDim Preserve sAngles(CountPts)
                    sAngles(CountPts) = LineRef
                    CountPts += 1
                    ' Stops once the point left before Vertex(j + 1) is Dist or less away. With a
                    ' 25-long segment and RevOffset 6, points land at 6 and 16, then the 9
                    ' remaining give a new RevOffset of 1.
                    Do While PtLen(RefPt, MyPoly.Vertex(j + 1)) > Dist And CountPts <= Count - 1
                        ReDim Preserve sPoints(CountPts)
                        sPoints(CountPts).Layer.Color = ColorTranslator.ToOle(Drawing.Color.Blue)
                        sPoints(CountPts).Layer.Width = 3
                        sPoints(CountPts).X = RefPt.X + Math.Cos(LineRef * Pi / 180) * Dist
                        sPoints(CountPts).Y = RefPt.Y + Math.Sin(LineRef * Pi / 180) * Dist
                        LineLen += Dist
                        RefPt = sPoints(CountPts)
                        ReDim Preserve sAngles(CountPts)
                        sAngles(CountPts) = LineRef
                        CountPts += 1
                    Loop
                    RevOffset = Dist - PtLen(RefPt, MyPoly.Vertex(j + 1))
                Else
                    ' A segment shorter than the carried offset gets no point; its length is
                    ' subtracted from the offset, which carries to the next segment. With
                    ' RevOffset 6 and a 5-long segment, 1 is carried.
                    RevOffset -= PtLen(MyPoly.Vertex(j), MyPoly.Vertex(j + 1))
                    RefPt = MyPoly.Vertex(j + 1)
                End If
            Next j
            '*************************************************
            RefPt = MyPoly.Vertex(j)
            ' Any leftover offset places one point beyond the last vertex, continuing the
            ' direction of the last segment.
            If RevOffset >= 0 And CountPts <= Count - 1 Then
                ReDim Preserve sPoints(CountPts)
                sPoints(CountPts).Layer.Color = ColorTranslator.ToOle(Drawing.Color.Blue)
                sPoints(CountPts).Layer.Width = 3
                sPoints(CountPts).X = RefPt.X + Math.Cos(LineRef * Pi / 180) * RevOffset
                sPoints(CountPts).Y = RefPt.Y + Math.Sin(LineRef * Pi / 180) * RevOffset
                LineLen += Dist
                RefPt = sPoints(CountPts)
                ReDim Preserve sAngles(CountPts)
                sAngles(CountPts) = LineRef
                CountPts += 1
            End If
            ' Pads up to Count points by extending straight along the last direction; j and
            ' CountPts start equal and advance together, so both index the same slot.
            For j = CountPts To Count - 1
                ReDim Preserve sPoints(j)
                sPoints(CountPts).Layer.Color = ColorTranslator.ToOle(Drawing.Color.Blue)
                sPoints(CountPts).Layer.Width = 3
                sPoints(CountPts).X = RefPt.X + Math.Cos(LineRef * Pi / 180) * Dist
                sPoints(CountPts).Y = RefPt.Y + Math.Sin(LineRef * Pi / 180) * Dist
                LineLen += Dist
                RefPt = sPoints(CountPts)
                ReDim Preserve sAngles(CountPts)
                sAngles(CountPts) = LineRef
                CountPts += 1
            Next j
        Else
            'Verso antiorario------
            LineRef = PtPtAngle(MyPoly.Vertex(i), MyPoly.Vertex(i - 1))
            Do While LineLen + Dist < PtLen(StartPt, MyPoly.Vertex(i - 1)) And CountPts <= Count - 1
                ReDim Preserve sPoints(CountPts)
                sPoints(CountPts).Layer.Color = ColorTranslator.ToOle(Drawing.Color.Blue)
                sPoints(CountPts).Layer.Width = 3
                sPoints(CountPts).X = RefPt.X + Math.Cos(LineRef * Pi / 180) * Dist
                sPoints(CountPts).Y = RefPt.Y + Math.Sin(LineRef * Pi / 180) * Dist
                LineLen += Dist
                RefPt = sPoints(CountPts)
                ReDim Preserve sAngles(CountPts)
                sAngles(CountPts) = LineRef
                CountPts += 1
            Loop
            RevOffset = Dist - PtLen(RefPt, MyPoly.Vertex(i - 1))
            ' Mirror of the forward walk, going from vertex i - 1 back toward vertex 0 along segments
            ' j to j - 1.
            For j = i - 1 To 1 Step -1
                LineRef = PtPtAngle(MyPoly.Vertex(j), MyPoly.Vertex(j - 1))
                If RevOffset < PtLen(MyPoly.Vertex(j), MyPoly.Vertex(j - 1)) And CountPts <= Count - 1 Then
                    RefPt = MyPoly.Vertex(j)
                    ReDim Preserve sPoints(CountPts)
                    sPoints(CountPts).Layer.Color = ColorTranslator.ToOle(Drawing.Color.Blue)
                    sPoints(CountPts).Layer.Width = 3
                    sPoints(CountPts).X = RefPt.X + Math.Cos(LineRef * Pi / 180) * RevOffset
                    sPoints(CountPts).Y = RefPt.Y + Math.Sin(LineRef * Pi / 180) * RevOffset
                    LineLen += Dist
                    RefPt = sPoints(CountPts)
                    ReDim Preserve sAngles(CountPts)
                    sAngles(CountPts) = LineRef
                    CountPts += 1
                    Do While PtLen(RefPt, MyPoly.Vertex(j - 1)) > Dist And CountPts <= Count - 1
                        ReDim Preserve sPoints(CountPts)
                        sPoints(CountPts).Layer.Color = ColorTranslator.ToOle(Drawing.Color.Blue)
                        sPoints(CountPts).Layer.Width = 3
                        sPoints(CountPts).X = RefPt.X + Math.Cos(LineRef * Pi / 180) * Dist
                        sPoints(CountPts).Y = RefPt.Y + Math.Sin(LineRef * Pi / 180) * Dist
                        LineLen += Dist
                        RefPt = sPoints(CountPts)
                        ReDim Preserve sAngles(CountPts)
                        sAngles(CountPts) = LineRef
                        CountPts += 1
                    Loop
                    RevOffset = Dist - PtLen(RefPt, MyPoly.Vertex(j - 1))
                Else
                    RevOffset -= PtLen(MyPoly.Vertex(j), MyPoly.Vertex(j - 1))
                    RefPt = MyPoly.Vertex(j - 1)
                End If
            Next j
            '*************************************************
            RefPt = MyPoly.Vertex(0)
            '*************************************************
            If RevOffset >= 0 And CountPts <= Count - 1 Then
                ReDim Preserve sPoints(CountPts)
                sPoints(CountPts).Layer.Color = ColorTranslator.ToOle(Drawing.Color.Blue)
                sPoints(CountPts).Layer.Width = 3
                sPoints(CountPts).X = RefPt.X + Math.Cos(LineRef * Pi / 180) * RevOffset
                sPoints(CountPts).Y = RefPt.Y + Math.Sin(LineRef * Pi / 180) * RevOffset
                LineLen += Dist
                RefPt = sPoints(CountPts)
                ReDim Preserve sAngles(CountPts)
                sAngles(CountPts) = LineRef
                CountPts += 1
            End If
            ' Same straight padding as the forward branch, here leading away from Vertex(0).
            For j = CountPts To Count - 1
                ReDim Preserve sPoints(j)
                sPoints(CountPts).Layer.Color = ColorTranslator.ToOle(Drawing.Color.Blue)
                sPoints(CountPts).Layer.Width = 3
                sPoints(CountPts).X = RefPt.X + Math.Cos(LineRef * Pi / 180) * Dist
                sPoints(CountPts).Y = RefPt.Y + Math.Sin(LineRef * Pi / 180) * Dist
                LineLen += Dist
                RefPt = sPoints(CountPts)
                ReDim Preserve sAngles(CountPts)
                sAngles(CountPts) = LineRef
                CountPts += 1
            Next j
        End If
        Exit Sub

' Resume Next continues at the statement after the one that failed, so the walk goes on after the
' message is shown.
ErrHandler:
        ShowErrorMessage(Err.Description, "Sub SpacePolyLine", "cGeometry.vb")
        Resume Next
    End Sub

    ''' <summary>
    ''' Computes spaced points on the selected entity. Without Group, it appends them to
    ''' MyGeo.Points. With Group, it moves the selection MySel to each point in turn, and with
    ''' Contour it also rotates it to follow the entity's direction. PivotPt is ByRef and ends at
    ''' the last point used.
    ''' </summary>
    Private Sub SpaceSelection(ByRef MyGeo As Geometry, ByRef SpaceSel As SelSet, ByRef StartPt As CadPoint, ByRef Dist As Double, ByRef Count As Short, ByRef SidePt As CadPoint, ByRef Group As Boolean, ByRef PivotPt As CadPoint, ByRef MySel() As SelSet, ByRef Contour As Boolean)
        ' Inserisce dei punti equidistanziati su ogni entita selezionata
        Dim sPoints() As CadPoint
        Dim sAngles() As Double
        On Error GoTo ErrHandler
        Dim i As Short
        Dim j As Short
        Dim Offset As Double
        Dim k As Short
        ' The Type string selects the routine. Every routine fills the same local sPoints and
        ' sAngles arrays.
        Select Case SpaceSel.Type
            Case "Line"
                SpaceLine(MyGeo.Lines(SpaceSel.Index), StartPt, Dist, Count, SidePt, sPoints, sAngles)
            Case "Arc"
                SpaceArc(MyGeo.Arcs(SpaceSel.Index), StartPt, Dist, Count, SidePt, sPoints, sAngles)
            Case "Ellipse"
                SpaceEllipse(MyGeo.Ellipses(SpaceSel.Index), StartPt, Dist, Count, SidePt, sPoints, sAngles)
            Case "Spline"
                SpaceSpline(MyGeo.Splines(SpaceSel.Index), StartPt, Dist, Count, SidePt, sPoints, sAngles)
            Case "PolyLine"
                SpacePolyLine(MyGeo.PolyLines(SpaceSel.Index), StartPt, Dist, Count, SidePt, sPoints, sAngles)
        End Select
        If Not Group Then
            ' When MyGeo.Points is still empty, UBound raises an error; the handler sets k to 0
            ' and resumes, so the appending starts at index 0.
            k = UBound(MyGeo.Points) + 1
            For i = 0 To UBound(sPoints)
                ReDim Preserve MyGeo.Points(k)
                MyGeo.Points(k) = sPoints(i)
                k += 1
            Next i
        Else
            ' If the first spaced point coincides with the pivot, it is skipped, because moving by
            ' a zero offset would duplicate the selection in place.
            If sPoints(0).X = PivotPt.X And sPoints(0).Y = PivotPt.Y Then
                j = 1
            Else
                j = 0
            End If
            For i = j To UBound(sPoints)
                ' Each move is relative to the previous point. With PivotPt (0,0) and points
                ' (0,0), (10,0), (20,0), j is 1 and the selection moves by (10,0) twice.
                MoveSelection(MyGeo, MySel, sPoints(i).X - PivotPt.X, sPoints(i).Y - PivotPt.Y, True)
                PivotPt = sPoints(i)
                ' When i is 0, sAngles(-1) raises an error; the handler sets Offset to 0 and
                ' resumes, so the first rotation uses the absolute angle sAngles(0).
                Offset = sAngles(i - 1)
                If Contour Then
                    ' Later rotations use only the change in direction since the previous point,
                    ' applied about the new point.
                    RotateSelection(MyGeo, MySel, sAngles(i) - Offset, sPoints(i), False)
                End If
            Next i
        End If
        Exit Sub
ErrHandler:
        k = 0
        Offset = 0
        Resume Next
    End Sub

    ''' <summary>
    ''' Turns the spline into its polyline approximation and spaces along that, so the spacing
    ''' follows the approximated curve.
    ''' </summary>
    Private Sub SpaceSpline(ByRef MySPline As CadSpline, ByRef StartPt As CadPoint, ByRef Dist As Double, ByRef Count As Short, ByRef SidePt As CadPoint, ByRef sPoints() As CadPoint, ByRef sAngles() As Double)

        On Error GoTo ErrHandler

        Dim MyPolyLine As CadPolyLine
        MyPolyLine = SplineToPolyLine(MySPline)
        SpacePolyLine(MyPolyLine, StartPt, Dist, Count, SidePt, sPoints, sAngles)

        Exit Sub

ErrHandler:
        ShowErrorMessage(Err.Description, "Sub SpaceSpline", "cGeometry.vb")
        Resume Next

    End Sub

    ''' <summary>
    ''' Measures the spline as the length of the same polyline approximation used for spacing.
    ''' </summary>
    Private Function SplineLen(ByRef MySPline As CadSpline) As Double

        On Error GoTo ErrHandler

        Dim MyPolyLine As CadPolyLine
        MyPolyLine = SplineToPolyLine(MySPline)
        SplineLen = PolyLineLen(MyPolyLine)

        Exit Function

ErrHandler:
        ShowErrorMessage(Err.Description, "Function SplineLen", "cGeometry.vb")
        Resume Next

    End Function

    ''' <summary>
    ''' Samples the spline by summing the control vertices, each weighted by sBlend for the current
    ''' parameter, and joins the samples into a polyline that keeps the spline's layer.
    ''' </summary>
    Private Function ZZ_OLD_SplineToPolyLine(ByRef MySPline As CadSpline) As CadPolyLine

        On Error GoTo ErrHandler

        Dim Node As Double
        Dim MaxNode As Short
        Dim j As Short
        Dim k As Double
        Dim Step_Renamed As Double
        Dim PtX As Double
        Dim PtY As Double
        Dim Ktmp As Double

        MaxNode = UBound(MySPline.Vertex)
        Step_Renamed = 0.025
        ' Vertex 0 starts as the first control point, but the first pass of the sampling loop
        ' writes over it, because j is still 0.
        ReDim ZZ_OLD_SplineToPolyLine.Vertex(j)
        ZZ_OLD_SplineToPolyLine.Vertex(j).X = MySPline.Vertex(0).X
        ZZ_OLD_SplineToPolyLine.Vertex(j).Y = MySPline.Vertex(0).Y
        ' The parameter runs from 0 in steps of 0.025. Because the step is accumulated in floating
        ' point, the last sample may fall just short of 1.
        For Node = 0 To 1 Step Step_Renamed
            PtX = 0
            PtY = 0
            For k = 0 To MaxNode
                Ktmp = sBlend(k, MaxNode, Node)
                PtX = PtX + MySPline.Vertex(k).X * Ktmp
                PtY = PtY + MySPline.Vertex(k).Y * Ktmp
            Next
            ReDim Preserve ZZ_OLD_SplineToPolyLine.Vertex(j)
            ZZ_OLD_SplineToPolyLine.Vertex(j).X = PtX
            ZZ_OLD_SplineToPolyLine.Vertex(j).Y = PtY
            j = j + 1
        Next
        ' An extra vertex is appended at the last control point, so the polyline always ends
        ' exactly on it.
        ReDim Preserve ZZ_OLD_SplineToPolyLine.Vertex(j)
        ZZ_OLD_SplineToPolyLine.Vertex(j).X = MySPline.Vertex(MaxNode).X
        ZZ_OLD_SplineToPolyLine.Vertex(j).Y = MySPline.Vertex(MaxNode).Y
        ZZ_OLD_SplineToPolyLine.Layer = MySPline.Layer
        Exit Function

ErrHandler:
        ShowErrorMessage(Err.Description, "Function ZZ_OLD_SplineToPolyLine", "cGeometry.vb")
        Resume Next

    End Function

    ''' <summary>
    ''' Plots an elliptical arc by sweeping a position along the major axis and computing the
    ''' matching height, instead of stepping by angle. Mode is not read.
    ''' </summary>
    Private Sub ZZ_NONANG_DrawCadEllipse(ByRef Canvas As Windows.Forms.PictureBox, ByRef MyEllipse As CadEllipse, Optional ByRef Mode As Short = 13, Optional ByRef Color As Integer = -1)

        On Error GoTo ErrHandler

        Dim Start As Boolean
        Dim MyDist As Double
        Dim e As Double
        Dim PosX As Double
        Dim PosY As Double
        Dim A As Double
        Dim B As Double
        Dim C As Double
        Dim RootDim As Double
        Dim Sign As Short
        Dim Angle1 As Double
        Dim Angle2 As Double
        Dim X0 As Double
        Dim Y0 As Double
        Dim Alfa As Double
        Dim TmpAlfa As Double
        Dim AlfaStart As Double
        Dim AlfaEnd As Double
        Dim RotPtX As Double
        Dim RotPtY As Double

        If Color = -1 Then Color = ColorTranslator.FromOle(MyEllipse.Layer.Color).ToArgb()
        MyDist = PtLen(MyEllipse.F1, MyEllipse.F2)
        ' By the focal definition, the sum of distances from any point on the ellipse to the two
        ' foci is the full major axis. So C is the semi-major axis and B equals the square root of
        ' C squared minus half the focal distance squared.
        A = PtLen(MyEllipse.F1, MyEllipse.P1) + PtLen(MyEllipse.F2, MyEllipse.P1)
        C = A / 2
        B = Math.Sqrt((A / 2) ^ 2 - (MyDist / 2) ^ 2)
        X0 = (MyEllipse.F1.X + MyEllipse.F2.X) / 2
        Y0 = (MyEllipse.F1.Y + MyEllipse.F2.Y) / 2
        Alfa = PtPtAngle(MyEllipse.F1, MyEllipse.F2)
        If C = 0 Then Exit Sub
        Angle1 = MyEllipse.Angle1
        Angle2 = MyEllipse.Angle2
        If Angle2 < Angle1 Then Angle2 += 360
        ' Start and end angles are turned into fractions of a full turn and rounded to three
        ' decimals, then swept in steps of 0.01.
        AlfaStart = Val(NumberToString(Angle1 / 360, "0.000"))
        AlfaEnd = Val(NumberToString(Angle2 / 360, "0.000"))
        For TmpAlfa = AlfaStart To AlfaEnd Step 0.01
            ' Adeguamento terne d'assi di rotazione
            If (TmpAlfa >= 0 And TmpAlfa < 0.5) Or (TmpAlfa >= 1 And TmpAlfa < 1.5) Then
                Sign = +1
            Else
                Sign = -1
            End If
            If TmpAlfa > 1 Then
                e = TmpAlfa - 1
            Else
                e = TmpAlfa
            End If
            ' X moves linearly with the fraction: from C to -C across the first half turn, then
            ' back to C. For example, e = 0.25 gives X = 0 and so Y = B.
            If Sign > 0 Then
                RootDim = C - (4 * C * e)
            Else
                RootDim = -C + (4 * C * (e - 0.5))
            End If
            PosX = RootDim
            ' Y comes from the ellipse equation x²/C² + y²/B² = 1, taking the half chosen by Sign.
            PosY = (Math.Sqrt((B ^ 2) * (1 - ((RootDim ^ 2) / C ^ 2)))) * Sign
            RotPtX = RotX(PosX, PosY, Alfa) + X0
            RotPtY = RotY(PosX, PosY, Alfa) + Y0

            ' The first sample is set with PictureBox_PSet; every sample, including the first, is
            ' then passed to PictureBox_DrawLine.
            If Start = False Then
                PictureBox_PSet(Canvas, Drawing.Color.FromArgb(Color), RotPtX, -RotPtY)
                Start = True
            End If
            PictureBox_DrawLine(Canvas, Drawing.Color.FromArgb(Color), MyEllipse.Layer.style, MyEllipse.Layer.Width, 0, 0, RotPtX, -RotPtY)

        Next TmpAlfa

        Exit Sub

ErrHandler:
        ShowErrorMessage(Err.Description, "Sub ZZ_NONANG_DrawCadEllipse", "cGeometry.vb")
        Resume Next

    End Sub

    ''' <summary>
    ''' Draws an elliptical arc from Angle1 to Angle2 in NumPoints steps. Each step computes a point
    ''' from the parametric angle, rotates it to the focal axis and offsets it from the midpoint
    ''' between the foci.
    ''' </summary>
    Private Sub DrawCadEllipse(ByRef Canvas As Windows.Forms.PictureBox, ByRef MyEllipse As CadEllipse, Optional Mode As Short = 13, Optional Color As Integer = -1, Optional Width As Short = 0)

        On Error GoTo ErrHandler

        Dim Start As Boolean
        Dim i As Double
        Dim a As Double
        Dim b As Double
        Dim e As Double
        Dim TmpAngle As Double
        Dim Angle1 As Double
        Dim Angle2 As Double
        Dim AngleStep As Double
        Dim PosX As Double
        Dim PosY As Double
        Dim X0 As Double
        Dim Y0 As Double
        Dim AngleRot As Double
        Dim DistFocus As Double

        ' Zero width and -1 color fall back to the layer values; the layer's OLE color is
        ' converted to ARGB for Color.FromArgb.
        If Width = 0 Then Width = MyEllipse.Layer.Width
        If Color = -1 Then Color = ColorTranslator.FromOle(MyEllipse.Layer.Color).ToArgb()
        Angle1 = MyEllipse.Angle1
        Angle2 = MyEllipse.Angle2
        If Angle2 < Angle1 Then Angle2 += 360
        ' An end angle below the start is moved up a full turn, so the arc always runs
        ' counterclockwise. Equal angles give a step of 0 and draw nothing.
        AngleStep = (Angle2 - Angle1) / MyEllipse.NumPoints
        If AngleStep = 0 Then Exit Sub
        X0 = (MyEllipse.F1.X + MyEllipse.F2.X) / 2
        Y0 = (MyEllipse.F1.Y + MyEllipse.F2.Y) / 2
        AngleRot = PtPtAngle(MyEllipse.F1, MyEllipse.F2) * Pi / 180
        DistFocus = PtLen(MyEllipse.F1, MyEllipse.F2)
        e = PtLen(MyEllipse.F1, MyEllipse.P1) + PtLen(MyEllipse.F2, MyEllipse.P1)
        a = e / 2              'Raggio maggiore
        ' The major axis comes from the focal-sum property, and b from a and the half distance
        ' between the foci.
        b = Math.Sqrt((e / 2) ^ 2 - (DistFocus / 2) ^ 2) 'Raggio minore
        If a = 0 Then Exit Sub
        For TmpAngle = Angle1 To Angle2 Step AngleStep
            i = TmpAngle * Pi / 180
            ' The radius sqrt((a²-b²)cos²i + b²) equals sqrt(a²cos²i + b²sin²i), and
            ' Atan(b·tan(i)/a) is the polar angle of the point (a·cos i, b·sin i). Atan stays
            ' between -90 and 90 degrees, so the Sign factor flips the vector when cos i is
            ' negative. For example, i = 180 gives angle 0 and radius a, flipped to -a.
            PosX = Math.Cos(Math.Atan(b * Math.Tan(i) / a) + AngleRot) * Math.Sqrt((a ^ 2 - b ^ 2) * Math.Cos(i) ^ 2 + b ^ 2) * Math.Sign(a * Math.Cos(i))
            PosY = Math.Sin(Math.Atan(b * Math.Tan(i) / a) + AngleRot) * Math.Sqrt((a ^ 2 - b ^ 2) * Math.Cos(i) ^ 2 + b ^ 2) * Math.Sign(a * Math.Cos(i))
            If Start = False Then
                PictureBox_PSet(Canvas, Drawing.Color.FromArgb(Color), X0 + PosX, -Y0 - PosY)
                Start = True
            End If
            If Start = True Then
                PictureBox_DrawLine(Canvas, Drawing.Color.FromArgb(Color), MyEllipse.Layer.style, Width, 0, 0, X0 + PosX, -Y0 - PosY)
            End If
        Next TmpAngle

        ' After the loop, TmpAngle is one step past the last drawn angle. If floating-point steps
        ' stopped short of Angle2, one more segment is drawn to the exact end point.
        If TmpAngle - AngleStep < Angle2 Then
            i = Angle2 * Pi / 180
            PosX = Math.Cos(Math.Atan(b * Math.Tan(i) / a) + AngleRot) * Math.Sqrt((a ^ 2 - b ^ 2) * Math.Cos(i) ^ 2 + b ^ 2) * Math.Sign(a * Math.Cos(i))
            PosY = Math.Sin(Math.Atan(b * Math.Tan(i) / a) + AngleRot) * Math.Sqrt((a ^ 2 - b ^ 2) * Math.Cos(i) ^ 2 + b ^ 2) * Math.Sign(a * Math.Cos(i))
            PictureBox_DrawLine(Canvas, Drawing.Color.FromArgb(Color), MyEllipse.Layer.style, Width, 0, 0, X0 + PosX, -Y0 - PosY)
        End If

        Exit Sub

ErrHandler:
        ShowErrorMessage(Err.Description, "Sub DrawCadEllipse", "cGeometry.vb")
        Resume Next

    End Sub

    ''' <summary>
    ''' Prints the text in its layer font and color at its start point, then records the rendered
    ''' width on the text. Mode is not read.
    ''' </summary>
    Private Sub DrawCadText(ByRef Canvas As Windows.Forms.PictureBox, ByRef MyText As CadText, Optional Mode As Short = 13, Optional Color As Integer = -1)

        On Error GoTo ErrHandler

        If Color = -1 Then Color = ColorTranslator.FromOle(MyText.Layer.Color).ToArgb()
        ' MyText is ByRef, so the default font name is written back into the text's layer.
        If MyText.Layer.FontName = "" Then MyText.Layer.FontName = "Arial Black"

        ' Y is negated for screen space, then shifted by Size, placing the print position Size
        ' units above Start on screen.
        PictureBox_Print(Canvas, MyText.Text, MyText.Layer.FontName, MyText.Size, Drawing.Color.FromArgb(Color), MyText.Start.X, -(MyText.Start.Y) - MyText.Size)
        ' The measured width is stored on the text itself, so Length reflects the last draw with
        ' this font and size.
        MyText.Length = PictureBox_TextWidth(Canvas, MyText.Text, MyText.Layer.FontName, MyText.Size)

        Exit Sub

ErrHandler:
        ShowErrorMessage(Err.Description, "Sub DrawCadText", "cGeometry.vb")
        Resume Next

    End Sub

End Class
