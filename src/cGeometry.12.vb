Imports System.Math

Partial Class cGeometry

#Region "DRAWING ROUTINES"

    Private Sub DrawCadPoint(ByRef Canvas As PictureBox, ByRef MyPoint As CadPoint, Optional ByVal Mode As Short = 13, Optional ByVal Color As Integer = -1, Optional ByVal Width As Short = 0)
        On Error GoTo ErrorHandler

        ' -1 and 0 are the "not given" defaults; the point's layer then supplies colour and width.
        If Color = -1 Then Color = ColorTranslator.FromOle(MyPoint.Layer.Color).ToArgb()
        If Width = 0 Then Width = MyPoint.Layer.Width

        ' Y is negated because the canvas Y axis points down; CInt rounds halves to the nearest
        ' even integer.
        PictureBox_PSet(Canvas, Drawing.Color.FromArgb(Color), CInt(MyPoint.X), CInt(-MyPoint.Y))

        Exit Sub
ErrorHandler:
        ShowErrorMessage(Err.Description, "Sub DrawCadPoint", "cGeometry.vb")
        Resume Next
    End Sub

    Private Sub DrawPointArray(ByRef Canvas As PictureBox, ByRef pts() As CadPoint, Optional ByVal Mode As Short = 13, Optional ByVal Color As Integer = -1, Optional ByVal Width As Short = 0)
        On Error GoTo L1
        Dim cnt As Short
        ' From here an error jumps to L0 and ends the loop without a message. cnt is Short, so
        ' arrays past 32767 points overflow and also end at L0.
        On Error GoTo L0
        For cnt = 0 To UBound(pts)
            Call DrawCadPoint(Canvas, pts(cnt), Mode, Color, Width)
        Next cnt
L0:     Exit Sub
L1:     ShowErrorMessage(Err.Description, "Sub DrawPointArray", "cGeometry.vb")
        Resume Next
    End Sub

    Private Sub ZZ_OLD_DrawCadEllipse(ByRef Canvas As PictureBox, ByRef MyEllipse As CadEllipse, Optional ByRef Mode As Short = 13, Optional ByRef Color As Integer = -1)
        On Error GoTo ErrorHandler
        Exit Sub
ErrorHandler:
        ShowErrorMessage(Err.Description, "Sub ZZ_OLD_DrawCadEllipse", "cGeometry.vb")
        Resume Next
    End Sub

#End Region

    Private Function DelaunayCenter(ByRef P1 As CadPoint, ByRef P2 As CadPoint, ByRef P3 As CadPoint, ByRef CenterPoint As CadPoint) As Short
        On Error GoTo ErrorHandler
        'Finds the center of the circle crossing the 3 points, as the intersection
        'of the perpendicular bisectors of the triangle sides.

        Dim SideA As CadLine
        Dim SideB As CadLine
        Dim SideC As CadLine
        Dim BisectorA As CadLine, BisectorB As CadLine, BisectorC As CadLine
        Dim Pts() As CadPoint

        SideA.P1 = P1
        SideA.P2 = P2
        SideB.P1 = P2
        SideB.P2 = P3
        SideC.P1 = P3
        SideC.P2 = P1

        ' With Extend, each bisector runs 50 either side of its side's midpoint, 100 long in
        ' total.
        BisectorA = cAngLine(cAngle(SideA) + 90, MidPoint(SideA), 50, True)
        BisectorB = cAngLine(cAngle(SideB) + 90, MidPoint(SideB), 50, True)
        BisectorC = cAngLine(cAngle(SideC) + 90, MidPoint(SideC), 50, True)

        DelaunayCenter = LineLineIntersect(BisectorA, BisectorB, Pts)
        ' If Pts comes back without elements (the bisectors are parallel when the three points are
        ' collinear), Pts(0) fails and Resume Next leaves CenterPoint unchanged.
        CenterPoint = Pts(0)

        Exit Function
ErrorHandler:
        Resume Next
    End Function

    Private Function cAngLine(ByRef Angle As Double, ByRef pt As CadPoint, ByRef h As Double, Optional ByRef Extend As Boolean = False) As CadLine
        On Error GoTo ErrorHandler
        'Creates a line starting at pt, with h length and Angle angle (in degrees).
        'If Extend is True, the line is extended by h on the other side of pt.

        cAngLine.P1 = pt
        If Extend Then
            cAngLine.P1.X = -h * Cos(Angle * Pi / 180) + pt.X
            cAngLine.P1.Y = -h * Sin(Angle * Pi / 180) + pt.Y
        End If
        cAngLine.P2.X = h * Cos(Angle * Pi / 180) + pt.X
        cAngLine.P2.Y = h * Sin(Angle * Pi / 180) + pt.Y

        Exit Function
ErrorHandler:
        ShowErrorMessage(Err.Description, "Function cAngLine", "cGeometry.vb")
        Resume Next
    End Function

    Private Function cAngPt(ByRef Angle As Double, ByRef pt As CadPoint, ByRef h As Double) As CadPoint
        On Error GoTo ErrorHandler
        'Calculates the point located at h distance and Angle angle from pt.
        'Angle is in degrees

        cAngPt.X = h * Cos(Angle * Pi / 180) + pt.X
        cAngPt.Y = h * Sin(Angle * Pi / 180) + pt.Y

        Exit Function
ErrorHandler:
        ShowErrorMessage(Err.Description, "Function cAngPt", "cGeometry.vb")
        Resume Next
    End Function

    ''' <summary>
    ''' Gives the same result as cAngPt. E.g. Angle 90, h 10, pt (1,2) gives (1,12), up to the
    ''' rounding of Cos 90.
    ''' </summary>
    Private Function AnglePt(ByRef Angle As Double, ByRef pt As CadPoint, ByRef h As Double) As CadPoint
        On Error GoTo ErrorHandler
        'Shortcut function for more clear code. Calculates the point located at h distance and Angle angle from pt.
        'Angle is in degrees

        AnglePt.X = h * Cos(Angle * Pi / 180) + pt.X
        AnglePt.Y = h * Sin(Angle * Pi / 180) + pt.Y

        Exit Function
ErrorHandler:
        ShowErrorMessage(Err.Description, "Function AnglePt", "cGeometry.vb")
        Resume Next
    End Function

    Private Sub RadiusSelection(ByRef MyGeo As Geometry, ByRef SelA As SelSet, ByRef EndA As Short, ByRef SelB As SelSet, ByRef EndB As Short, ByRef MovePt As CadPoint, ByRef rad As Double)
        On Error GoTo ErrorHandler
        'Creates a fillet between the line in SelA(EndA) and the Line in SelB(EndB)
        'The fillet radius is Rad.
        'The Point clicked to locate the fillet is in MovePt

        Dim delta As Double, h As Double, a As Double, b As Double
        Dim i As Short
        Dim Pts() As CadPoint

        'Store the angles of the lines (y vs. x)
        a = cAngle(MyGeo.Lines(SelA.Index))
        b = cAngle(MyGeo.Lines(SelB.Index))
        '  From here on, we consider only the Angle subtended to the fillet region,
        '  so, from one line, we measure the angle start
        '  to the end of the arc. If EndA = 1, it means that the fillet region Angle is the
        '  line Angle plus 180 degrees.
        If EndA = 1 Then
            ' EndA = 1 means the fillet leaves from the other end, so the direction is turned 180
            ' degrees and normalised by dAngle.
            a = dAngle(a + 180)
        End If
        If EndB = 1 Then
            b = dAngle(b + 180)
        End If
        '  b is the Angle subtended of the fillet region, from one line to the other.
        '  b will always be a "negative" Angle, from start line to end line.
        '  If this convention is not respected we simply swap the line
        '  End, line begin, and arc regions. If we swap the regions,  b remains a "negative" Angle.
        '  a always will be positive.
        If (b < a Xor Abs(b - a) > 180) Then
            Call Swap(a, b)
            ' Index and end are swapped together so each end value stays with its own line.
            Call Swap(SelA.Index, SelB.Index)
            Call Swap(EndA, EndB)
        End If
        '  delta is the half of b
        delta = (b - a) / 2
        '  Calculates the distance between the apex of b, and the arc center.
        h = rad / Sin(delta * Pi / 180)
        i = UBound(MyGeo.Arcs) + 1
        ReDim Preserve MyGeo.Arcs(i)
        ' The centre is measured from MovePt, so MovePt acts as the apex where the two lines meet.
        MyGeo.Arcs(i).Center = AnglePt(a + delta, MovePt, h)
        MyGeo.Arcs(i).Radius = rad
        ' These ends lie 90 degrees either side of the bisector; the RelimitArc calls below then
        ' relimit ends 1 and 0 at the trim points.
        MyGeo.Arcs(i).Angle1 = a + delta + 90
        MyGeo.Arcs(i).Angle2 = a + delta - 90
        ' The arc takes the layer of line A as it stands after any swap.
        MyGeo.Arcs(i).Layer = MyGeo.Lines(SelA.Index).Layer

        'The lines must be trimmed
        Call LineArcIntersect(MyGeo.Lines(SelA.Index), MyGeo.Arcs(i), Pts)
        ' Only the first intersection, Pts(0), is used; arc end 1 is tied to line A and arc end 0
        ' to line B.
        Call RelimitLine(MyGeo, SelA.Index, EndA, Pts(0))
        Call RelimitArc(MyGeo, i, 1, Pts(0))

        Call LineArcIntersect(MyGeo.Lines(SelB.Index), MyGeo.Arcs(i), Pts)
        Call RelimitLine(MyGeo, SelB.Index, EndB, Pts(0))
        Call RelimitArc(MyGeo, i, 0, Pts(0))

        Exit Sub
ErrorHandler:
        ' An empty Arcs array makes UBound fail; i is still 0 then and the handler resumes at the
        ' ReDim, so the first fillet goes into Arcs(0). A later error keeps i on the new arc.
        Resume Next
    End Sub

    Private Function ZZ_nonAng_EllipseAngle(ByRef MyAngle As Double, ByRef MyEllipse As CadEllipse) As Double
        On Error GoTo ErrorHandler
        'Returns the angle of the ellipse point located at MyAngle (form 0 to 360 deg).
        'MyAngle is the angle of the bounding rectangle or circle containing the ellipse.
        '               / |  A
        '              /  |
        '             /   |Pt2
        '            /    |
        '           /     |
        '          /Pt1 __| +A
        '   o-----(    ----0-------o  x
        '          \     +I/
        '           \     /
        '            \   /
        '             \ /
        '              V
        '
        'Pt2 is the intersection of a line that crosses the A1 point from several A2 angle with
        'the bounding rectangle/circle.
        'Centered in O, it Is the bounding circle of any orientation.

        Dim Ca As Double 'Big Semiaxis of the ellipse
        Dim Cb As Double 'Sum of the distances from the foci to a point of the ellipse
        Dim D As Double  'Sum of the semiaxes (Distances F1 to center O, F2 to center O)
        Dim d1 As Double
        Dim CentroX As Double
        Dim CentroY As Double
        Dim SlopeDt As Double
        Dim EllipseAngle2 As Double
        Dim TempLine As CadLine
        Dim TempValue As Double, TempValuey As Double
        Dim TempValueNY As Double

        D = PtLen(MyEllipse.F1, MyEllipse.F2)
        Cb = PtLen(MyEllipse.F1, MyEllipse.P1) + PtLen(MyEllipse.F2, MyEllipse.P1)
        Ca = Cb / 2
        d1 = Sqrt(((Cb / 2) ^ 2) - ((D / 2) ^ 2))
        CentroX = (MyEllipse.F1.X + MyEllipse.F2.X) / 2
        CentroY = (MyEllipse.F1.Y + MyEllipse.F2.Y) / 2
        EllipseAngle2 = PtPtAngle(MyEllipse.F1, MyEllipse.F2)

        '  Finds the point and the angle in the ellipse system of coordinates
        TempLine = cAngLine(MyAngle, EllipseCenter(MyEllipse), Cb)
        TempLine = RotateLine(TempLine, EllipseCenter(MyEllipse), -EllipseAngle2)

        TempLine = MoveLine(TempLine, -CentroX, -CentroY)

        SlopeDt = CSlope(TempLine)
        TempValue = TempLine.P1.Y - (SlopeDt * TempLine.P1.X)

        If (MyAngle <= 180) Then
            TempValuey = (Ca * (d1 * Sqrt(Abs((Ca ^ 2) * (SlopeDt ^ 2) + (d1 ^ 2) - (TempValue ^ 2))) - (Ca * TempValue * SlopeDt))) / (((Ca ^ 2) * (SlopeDt ^ 2)) + (d1 ^ 2))
            TempValueNY = ((SlopeDt * TempValuey) + TempValue)
            If MyAngle <= 90 Then
                ' Maps TempValuey linearly onto a quarter turn: Ca gives 0 and 0 gives 90.
                ZZ_nonAng_EllipseAngle = ((Ca - TempValuey) / (4 * Ca)) * 360
            Else
                ZZ_nonAng_EllipseAngle = ((Ca + TempValuey) / (4 * Ca)) * 360
            End If
        Else
            TempValuey = (-(Ca * (d1 * Sqrt(Abs(((Ca ^ 2) * (SlopeDt ^ 2)) + (d1 ^ 2) - (TempValue ^ 2))) + (Ca * TempValue * SlopeDt))) / (((Ca ^ 2) * (SlopeDt ^ 2)) + (d1 ^ 2)))
            TempValueNY = ((SlopeDt * TempValuey) + TempValue)
            If MyAngle <= 270 Then
                ZZ_nonAng_EllipseAngle = (((3 * Ca) + TempValuey) / (4 * Ca)) * 360
            Else
                ZZ_nonAng_EllipseAngle = (((3 * Ca) - TempValuey) / (4 * Ca)) * 360
            End If
        End If

        Exit Function
ErrorHandler:
        ShowErrorMessage(Err.Description, "Function ZZ_nonAng_EllipseAngle", "cGeometry.vb")
        Resume Next
    End Function

    ''' <summary>
    ''' Turns a polar angle round the centre into the parametric angle of the ellipse point in that
    ''' direction, in degrees from 0 to 360 measured from the F1-F2 axis.
    ''' </summary>
    Private Function EllipseAngle(ByRef MyAngle As Double, ByRef MyEllipse As CadEllipse) As Double
        On Error GoTo ErrorHandler
        'Returns the angle of the ellipse point located at MyAngle (form 0 to 360 deg).
        'MyAngle is the angle of the bounding rectangle or circle containing the ellipse.
        '               / |  A
        '              /  |
        '             /   |Pt2
        '            /    |
        '           /     |
        '          /Pt1 __| +A
        '   o-----(    ----0-------o  x
        '          \     +I/
        '           \     /
        '            \   /
        '             \ /
        '              V
        '
        'Pt2 is the intersection of a line that crosses the A1 point from several A2 angle with
        'the bounding rectangle/circle.
        'Centered in O, it Is the bounding circle of any orientation.

        Dim Ca As Double 'Big Semiaxis of the ellipse
        Dim Cb As Double 'Sum of the distances from the foci to a point of the ellipse
        Dim D As Double  'Sum of the semiaxes (Distances F1 to center O, F2 to center O)
        Dim d1 As Double
        Dim SlopeEl As Double 'Angle of the line in the Ellipse system of coordinate (radians)
        Dim CentroX As Double
        Dim CentroY As Double
        Dim EllipseAngle2 As Double

        'Getting the Ellipse Information
        '               F1|
        '               / |  C
        '              /  |
        '             /   |E
        '            /    |
        '           /     |
        '          / F  __| D
        '   o-----(    ----0---------o
        '          \   F2
        '           \     /
        '            \   /
        '             \ /
        '              V
        '
        '
        '  D is the distance between the foci F1 and F2
        D = PtLen(MyEllipse.F1, MyEllipse.F2)
        '  Cb is the sum of the distance the foci to a point in the ellipse curve
        Cb = PtLen(MyEllipse.F1, MyEllipse.P1) + PtLen(MyEllipse.F2, MyEllipse.P1)

        '  Ca is the semi-axis mayor (From the center 0, to a max. distance.)
        Ca = Cb / 2

        '  d1 is the semi-axis menor (From the center 0, to a min. distance.)
        d1 = Sqrt(((Cb / 2) ^ 2) - ((D / 2) ^ 2))

        ' With foci (-3,0) and (3,0) and P1 at (5,0), the lines above give D 6, Cb 10, Ca 5 and d1
        ' 4; the centre is the foci midpoint (0,0).
        CentroX = (MyEllipse.F1.X + MyEllipse.F2.X) / 2
        CentroY = (MyEllipse.F1.Y + MyEllipse.F2.Y) / 2

        EllipseAngle2 = PtPtAngle(MyEllipse.F1, MyEllipse.F2)

        ' The angle is taken from the major axis in radians; one 2*Pi step brings inputs down to
        ' -360 degrees into 0 to 2*Pi.
        SlopeEl = (MyAngle - EllipseAngle2) * Pi / 180
        If SlopeEl < 0 Then
            SlopeEl = SlopeEl + (Pi * 2)
        End If

        ' The parametric angle t has tan t = Ca tan(theta) / d1; Atan returns -90 to 90 degrees,
        ' so each branch adds back its half-turn. E.g. Ca 5, d1 4, theta 45 degrees gives t 51.34
        ' degrees.
        If SlopeEl < (Pi / 2) Then
            EllipseAngle = Atan(Ca * Tan(SlopeEl) / d1)
        ElseIf SlopeEl >= (Pi / 2) And SlopeEl < (3 * Pi / 2) Then
            EllipseAngle = Atan(Ca * Tan(SlopeEl) / d1) + Pi
        ElseIf SlopeEl >= (3 * Pi / 2) Then
            EllipseAngle = Atan(Ca * Tan(SlopeEl) / d1) + (2 * Pi)
        End If

        If EllipseAngle < 0 Then EllipseAngle = EllipseAngle + (Pi * 2)

        EllipseAngle = (EllipseAngle) * 180 / Pi

        Exit Function
ErrorHandler:
        ShowErrorMessage(Err.Description, "Function EllipseAngle", "cGeometry.vb")
        Resume Next
    End Function

    Private Function EllipseArcIntersect(ByRef MyEllipse As CadEllipse, ByRef MyArc As CadArc, ByRef iPoints() As CadPoint) As Short
        On Error GoTo ErrorHandler
        'Function to find the intersection between an arc and an Ellipse.
        'It returns a list of found points (up to 2), else returns -1.

        'Make the input argument an ellipse
        Dim MyArcAsEllipse As CadEllipse
        ' The arc is handled as an ellipse so the ellipse-ellipse routine does the work; its
        ' return value and iPoints pass straight through.
        MyArcAsEllipse = ArcToEllipse(MyArc)

        EllipseArcIntersect = EllipseEllipseIntersect(MyEllipse, MyArcAsEllipse, iPoints)

        Exit Function
ErrorHandler:
        ShowErrorMessage(Err.Description, "Function EllipseArcIntersect", "cGeometry.vb")
        Resume Next
    End Function

    Private Function EllipseCenter(ByRef MyEllipse As CadEllipse) As CadPoint
        On Error GoTo ErrorHandler
        'calculates the center point of the ellipse
        EllipseCenter.X = (MyEllipse.F1.X + MyEllipse.F2.X) / 2
        EllipseCenter.Y = (MyEllipse.F1.Y + MyEllipse.F2.Y) / 2

        Exit Function
ErrorHandler:
        ShowErrorMessage(Err.Description, "Function EllipseCenter", "cGeometry.vb")
        Resume Next
    End Function

    ''' <summary>
    ''' Each ellipse is walked as a chain of short chords, and every chord of A is tested against
    ''' every chord of B, about 100 by 100 pairs per call. Returns the last index filled in iPoints,
    ''' or -1 with iPoints Nothing when none.
    ''' </summary>
    Private Function ZZ_OLD_EllipseEllipseIntersect(ByRef EllipseA As CadEllipse, ByRef EllipseB As CadEllipse, ByRef iPoints() As CadPoint) As Short
        On Error GoTo ErrorHandler
        'Function to find the intersection between two ellipses.
        ' It returns the index of the last found point in iPoints, else returns -1.

        Dim i As Short

        Dim Ca As Double, Cb As Double, D As Double, d1 As Double, SemiD1 As Double
        Dim SemiCb As Double
        Dim CentroX As Double
        Dim CentroY As Double

        Dim CA_Pts() As CadPoint     'Points found by the lines intersection

        Dim PointAngle As Double

        iPoints = Nothing

        'Getting the Ellipse Information
        '               F1|
        '               / |  Cb
        '              /  |
        '             /   |a1
        '            /    |
        '           /    SemiD1
        '          /F   __| d1
        '   o-----(    D    0---------o
        '          \   F2
        '           \     /
        '            \   /
        '             \ /
        '              V
        '
        'Distance between the foci
        D = PtLen(EllipseA.F1, EllipseA.F2)
        'Distance between the foci and a point in the Ellipse
        Cb = PtLen(EllipseA.F1, EllipseA.P1) + PtLen(EllipseA.F2, EllipseA.P1)
        'Distance semi-axe big
        Ca = Cb / 2
        'Distance semi-axe small
        d1 = Sqrt((Cb / 2) ^ 2 - (D / 2) ^ 2)
        CentroX = (EllipseA.F1.X + EllipseA.F2.X) / 2
        CentroY = (EllipseA.F1.Y + EllipseA.F2.Y) / 2
        PointAngle = PtPtAngle(EllipseA.F1, EllipseA.F2)


        Dim ENcentroX As Double
        Dim ENcentroY As Double
        Dim EllipseAngleB As Double
        Dim FociDistB As Double, SumDistB As Double
        Dim SSy As Double
        Dim SSx As Double
        Dim dist As Double, delta As Double, Angle As Short
        Dim distB As Double, deltaB As Double, Angb As Short

        Dim ELA3 As CadLine
        ELA3 = New CadLine

        Dim ELB3 As CadLine
        ELB3 = New CadLine

        Dim t1x As Double
        Dim t1y As Double

        'B ELLIPSE PARAMETERS
        'F1| B   ^
        ' / |  Cb |
        '/  |     |
        'E  |    SSy
        '  F  __| H
        ' C     0---------o
        '  F2        SSx
        '   D
        '   \     /      v
        '    \   /
        '     \ /
        FociDistB = PtLen(EllipseB.F1, EllipseB.F2)
        SumDistB = PtLen(EllipseB.F1, EllipseB.P1) + PtLen(EllipseB.F2, EllipseB.P1)
        SemiCb = SumDistB / 2
        SemiD1 = Sqrt((SumDistB / 2) ^ 2 - (FociDistB / 2) ^ 2)
        ENcentroX = (EllipseB.F1.X + EllipseB.F2.X) / 2
        ENcentroY = (EllipseB.F1.Y + EllipseB.F2.Y) / 2
        EllipseAngleB = PtPtAngle(EllipseB.F1, EllipseB.F2)

        ' The chain starts at the major-axis vertex (Ca, 0), rotated by the axis angle and moved
        ' to the centre.
        ELA3.P1.X = RotX(Ca, 0, PointAngle) + CentroX
        ELA3.P1.Y = RotY(Ca, 0, PointAngle) + CentroY

        delta = 0
        Do

            If (delta >= 0 And delta < 0.5) Or (delta >= 1 And delta < 1.5) Then
                Angle = 1
            Else
                Angle = -1
            End If

            ' delta 0 to 0.5 walks x linearly from Ca to -Ca on the upper half, and 0.5 to 1 back
            ' to Ca on the lower half, so chords are evenly spaced in x, not in angle. E.g. delta
            ' 0.25 gives x 0.
            If Angle > 0 Then
                dist = Ca - 4 * Ca * delta
            Else
                dist = -Ca + 4 * Ca * (delta - 0.5)
            End If
            SSx = dist
            SSy = Sqrt((d1 ^ 2) * (1 - (dist ^ 2) / (Ca ^ 2))) * Angle

            ELA3.P2.X = RotX(SSx, SSy, PointAngle) + CentroX
            ELA3.P2.Y = RotY(SSx, SSy, PointAngle) + CentroY

            ELB3.P1.X = RotX(SemiCb, 0, EllipseAngleB) + ENcentroX
            ELB3.P1.Y = RotY(SemiCb, 0, EllipseAngleB) + ENcentroY

            deltaB = 0
            Do

                If (deltaB >= 0 And deltaB < 0.5) Or (deltaB >= 1 And deltaB < 1.5) Then
                    Angb = 1
                Else
                    Angb = -1
                End If

                If Angb > 0 Then
                    distB = SemiCb - 4 * SemiCb * deltaB
                Else
                    distB = -SemiCb + 4 * SemiCb * (deltaB - 0.5)
                End If
                t1x = distB
                t1y = Sqrt((SemiD1 ^ 2) * (1 - (distB ^ 2) / (SemiCb ^ 2))) * Angb

                ELB3.P2.X = RotX(t1x, t1y, EllipseAngleB) + ENcentroX
                ELB3.P2.Y = RotY(t1x, t1y, EllipseAngleB) + ENcentroY
                '  Lines A and B intersection

                If LineLineIntersect(ELA3, ELB3, CA_Pts) = 0 Then
                    ' Only intersections that LineLineIntersect returns with a Blue layer colour
                    ' are collected.
                    If (CA_Pts(0).Layer.Color = ColorTranslator.ToOle(Color.Blue)) Then
                        ReDim Preserve iPoints(i)
                        iPoints(i) = CA_Pts(0)
                        i = i + 1
                    End If
                End If
                ' Each new chord starts at the previous end, so the chain stays continuous.
                ELB3.P1 = ELB3.P2

                deltaB = deltaB + 0.01
            Loop While deltaB <= 1
            ELA3.P1 = ELA3.P2

            delta = delta + 0.01
        Loop While delta <= 1

        ZZ_OLD_EllipseEllipseIntersect = i - 1

        Exit Function
ErrorHandler:
        MsgBox(Err.Number & " - " & Err.Description)
        Application.DoEvents()
        Resume Next
    End Function

    ''' <summary>
    ''' SelLine is read as a box with P1 at the low X and Y corner and P2 at the high one.
    ''' </summary>
    Private Function EllipseInBox(ByRef SelLine As CadLine, ByRef MyEllipse As CadEllipse) As Boolean
        On Error GoTo ErrorHandler
        'Checks if at least a part of the ellipse is contained in the rectangle;
        'to do this it tests just some points in the circle corresponding to the corners of the
        'ellipse bounding box.
        Dim TestPoint As CadPoint
        ' Samples the ellipse at parametric 45, 135, 225 and 315 degrees. Only a blue sample, one
        ' inside Angle1 to Angle2, lying past the box edges tested for its quadrant returns False;
        ' otherwise the result is True.
        TestPoint = EllipsePt(MyEllipse, 45)
        If (TestPoint.Layer.Color = ColorTranslator.ToOle(Color.Blue) And _
            (TestPoint.X > SelLine.P2.X Or TestPoint.Y < SelLine.P1.Y)) Then
            Return False
        End If

        TestPoint = EllipsePt(MyEllipse, 135)
        If (TestPoint.Layer.Color = ColorTranslator.ToOle(Color.Blue) And _
            (TestPoint.X < SelLine.P1.X Or TestPoint.Y < SelLine.P1.Y)) Then
            Return False
        End If

        TestPoint = EllipsePt(MyEllipse, 225)
        If (TestPoint.Layer.Color = ColorTranslator.ToOle(Color.Blue) And _
            (TestPoint.X < SelLine.P1.X Or TestPoint.Y > SelLine.P2.Y)) Then
            Return False
        End If

        TestPoint = EllipsePt(MyEllipse, 315)
        If (TestPoint.Layer.Color = ColorTranslator.ToOle(Color.Blue) And _
            (TestPoint.X > SelLine.P2.X Or TestPoint.Y > SelLine.P2.Y)) Then
            Return False
        End If

        Return True

ErrorHandler:
        ShowErrorMessage(Err.Description, "Function EllipseInBox", "cGeometry.vb")
        Resume Next

    End Function

    Private Function ZZ_nonang_EllipsePt(ByRef MyEllipse As CadEllipse, ByRef MyAngle As Double) As CadPoint
        On Error GoTo ErrorHandler
        'Calculates the coordinate of a point ot an ellipse located at Myangle from 0 to 360 deg

        Dim Ca As Double, Cb As Double, D As Double, d1 As Double
        Dim CentroX As Double
        Dim CentroY As Double
        Dim EllipseAngle2 As Double
        '
        '              F1|
        '              / |  Cb
        '             /  |
        '            /   |SSy
        '           /    |
        '          /    SemiD1_|
        '         /F__SSX__H
        '   o-----(    D    0---------o
        '          \   F2
        '           \     /
        '            \   /
        '             \ /
        '              V
        '

        Dim StartAngle As Double, EndAngle As Double
        Dim SSx As Double
        Dim SSy As Double
        Dim dist As Double
        Dim delta As Double
        Dim Ang As Short

        If MyAngle >= 360 Then MyAngle = MyAngle - 360

        'This is the distance between the foci
        D = PtLen(MyEllipse.F1, MyEllipse.F2)
        '  Cb is the sum of the distance the foci to a point in the ellipse curve
        Cb = PtLen(MyEllipse.F1, MyEllipse.P1) + PtLen(MyEllipse.F2, MyEllipse.P1)
        Ca = Cb / 2
        d1 = Sqrt(((Cb / 2) ^ 2) - ((D / 2) ^ 2))

        '  Moves the coordinate system to the ellipse center.
        CentroX = (MyEllipse.F1.X + MyEllipse.F2.X) / 2
        CentroY = (MyEllipse.F1.Y + MyEllipse.F2.Y) / 2

        EllipseAngle2 = PtPtAngle(MyEllipse.F1, MyEllipse.F2)

        StartAngle = MyEllipse.Angle1
        EndAngle = MyEllipse.Angle2
        If EndAngle < StartAngle Then EndAngle = EndAngle + 360

        delta = MyAngle / 360
        If (delta >= 0 And delta < 0.5) Or (delta >= 1 And delta < 1.5) Then
            Ang = 1
        Else
            Ang = -1
        End If

        If Ang > 0 Then
            dist = Ca - 4 * Ca * delta
        Else
            dist = -Ca + 4 * Ca * (delta - 0.5)
        End If
        SSx = dist
        SSy = Sqrt((d1 ^ 2) * (1 - (dist ^ 2) / (Ca ^ 2))) * Ang

        Exit Function
ErrorHandler:
        ShowErrorMessage(Err.Description, "Function ZZ_nonang_EllipsePt", "cGeometry.vb")
        Resume Next

    End Function

    Private Function EllipsePt(ByRef MyEllipse As CadEllipse, ByVal MyAngle As Double) As CadPoint
        On Error GoTo ErrorHandler
        'Calculates the coordinate of a point (cZero) to an ellipse located at Myangle from 0 to 360 deg
        ' Uses the point into the bounding rectangle/circle.
        '
        '              F1|
        '              / |  Cb
        '             /  |
        '            /   |SSy
        '           /    |
        '          /    SemiD1_|         ^ Yellipse
        '         /F__SSX__H            |
        '   o-----(    D    0---------o --> Xellipse
        '          \   F2
        '           \     /
        '            \   /
        '             \ /
        '              V
        '
        Dim Ca As Double    'Semi-axis major
        Dim Cb As Double    'Sum of the distances from the foci to a point of the ellipse
        Dim CentroX As Double   'X coor. of the center of bounding circle
        Dim CentroY As Double   'Y coor.
        Dim D As Double     'total x distance: from foci to foci
        Dim d1 As Double    'Semi-axis minor
        Dim EllipseAngle2 As Double 'Angle of the elliptical coordinate system in the xy cartesian system

        Dim SSx As Double
        Dim SSy As Double

        Dim cX As Double, cY As Double
        Dim StartAngle As Double, EndAngle As Double
        Dim Angle As Double

        ' MyAngle is ByVal, so this single wrap (370 becomes 10, but 730 only 370) does not reach
        ' the caller.
        If MyAngle >= 360 Then MyAngle = MyAngle - 360

        'Getting the Ellipse Information
        '               F1|
        '               / |  Cb
        '              /  |
        '             /   |SSy
        '            /    |
        '           /    SemiD1
        '          /F  __| D1
        '   o-----(    D    0---------o
        '          \   F2
        '           \     /
        '            \   /
        '             \ /
        '              V
        '
        D = PtLen(MyEllipse.F1, MyEllipse.F2)
        Cb = PtLen(MyEllipse.F1, MyEllipse.P1) + PtLen(MyEllipse.F2, MyEllipse.P1)
        Ca = Cb / 2
        d1 = Sqrt((Cb / 2) ^ 2 - (D / 2) ^ 2)

        CentroX = (MyEllipse.F1.X + MyEllipse.F2.X) / 2
        CentroY = (MyEllipse.F1.Y + MyEllipse.F2.Y) / 2
        ' Unlike EllipseAngle, the axis angle is put in radians here because it is added inside
        ' Cos and Sin.
        EllipseAngle2 = PtPtAngle(MyEllipse.F1, MyEllipse.F2) * Pi / 180

        StartAngle = MyEllipse.Angle1
        EndAngle = MyEllipse.Angle2
        ' Unwraps a span that crosses zero, e.g. 300 to 30 becomes 300 to 390.
        If EndAngle < StartAngle Then EndAngle = EndAngle + 360

        Angle = MyAngle * Pi / 180
        '  Figures out the point cZero, given an angle in the ellipse coord. syst.
        SSx = Cos(Math.Atan(d1 * Tan(Angle) / Ca) + EllipseAngle2) * Sqrt((Ca ^ 2 - d1 ^ 2) * Cos(Angle) ^ 2 + d1 ^ 2) * Sign(Ca * Cos(Angle))

        SSy = Sin(Math.Atan(d1 * Tan(Angle) / Ca) + EllipseAngle2) * Sqrt((Ca ^ 2 - d1 ^ 2) * Cos(Angle) ^ 2 + d1 ^ 2) * Sign(Ca * Cos(Angle))


        '  From SSX and SSY to cX and cY.
        '
        cX = SSx + CentroX
        cY = SSy + CentroY

        EllipsePt.X = cX
        EllipsePt.Y = cY

        ' Blue marks a point inside the Angle1 to Angle2 span, red one outside. EllipseInBox and
        ' ZZ_OLD_EllipseEllipseIntersect test for Blue, so the colour acts as a flag.
        EllipsePt.Layer.Color = ColorTranslator.ToOle(Color.Blue)
        EllipsePt.Layer.Width = 3

        If (Not (InsideAngles(MyAngle, StartAngle, EndAngle))) Then
            EllipsePt.Layer.Color = ColorTranslator.ToOle(Color.Red)
        End If

        Exit Function
ErrorHandler:
        ShowErrorMessage(Err.Description, "Function EllipsePt", "cGeometry.vb")
        Resume Next
    End Function

    Private Function EllipsePtAngle(ByRef MyEllipse As CadEllipse, ByRef MyPoint As CadPoint) As Double
        On Error GoTo ErrorHandler
        'Creates a line between the ellipse center and MyPoint and then calculates its angle

        Dim TempLine As CadLine

        TempLine = New CadLine

        TempLine.P1.X = (MyEllipse.F1.X + MyEllipse.F2.X) / 2
        TempLine.P1.Y = (MyEllipse.F1.Y + MyEllipse.F2.Y) / 2
        TempLine.P2 = MyPoint

        ' The centre-to-point line gives a polar angle; EllipseAngle turns it into the
        ' axis-relative parametric angle that EllipsePt takes.
        EllipsePtAngle = EllipseAngle(cAngle(TempLine), MyEllipse)

        Exit Function
ErrorHandler:
        ShowErrorMessage(Err.Description, "Function EllipsePtAngle", "cGeometry.vb")
        Resume Next
    End Function

    Private Sub DelaunayArc(ByRef MyPoints() As CadPoint, ByRef MyArc As CadArc)
        On Error GoTo ErrorHandler
        'creates an arc based on 3 points with the "Delaunay" criteria.
        Dim a1 As Double

        ' If DelaunayCenter finds no intersection, MyArc.Center keeps whatever it held before.
        DelaunayCenter(MyPoints(0), MyPoints(1), MyPoints(2), MyArc.Center)

        MyArc.Radius = PtLen(MyArc.Center, MyPoints(0))

        MyArc.Angle1 = ArcPtAngle(MyArc, MyPoints(0))
        MyArc.Angle2 = ArcPtAngle(MyArc, MyPoints(2))

        ' Angle2 is raised past Angle1 so a1 can be compared on one unwrapped range.
        If MyArc.Angle2 < MyArc.Angle1 Then MyArc.Angle2 = MyArc.Angle2 + 360

        a1 = ArcPtAngle(MyArc, MyPoints(1))

        If a1 < MyArc.Angle1 Then a1 = a1 + 360
        ' If the middle point is outside Angle1 to Angle2, the arc must run the other way, so the
        ' ends are swapped. E.g. points at 0, 180 and 90 degrees: 0 to 90 misses 180, so the arc
        ' becomes 90 to 0 through 180. Angles may then exceed 360, or Angle2 may be below Angle1.
        If Not IsBetween(a1, MyArc.Angle1, MyArc.Angle2, True) Then Call Swap(MyArc.Angle1, MyArc.Angle2)

        Exit Sub
ErrorHandler:
        ShowErrorMessage(Err.Description, "Sub DelaunayArc", "cGeometry.vb")
        Resume Next
    End Sub

    Private Function InsideAngles(ByRef MidAng As Double, ByRef a1 As Double, ByRef a2 As Double) As Boolean
        On Error GoTo ErrorHandler
        'Tells if MidAng is contained in either one of the intervals of [a1-a2]
        'or [a1+360 - a2]

        If a2 < a1 Then a2 = a2 + 360
        If MidAng < a1 Then MidAng = MidAng + 360

        InsideAngles = IsBetween(MidAng, a1, a2, True)

        Exit Function
ErrorHandler:
        ShowErrorMessage(Err.Description, "Function InsideAngles", "cGeometry.vb")
        Resume Next
    End Function
End Class
