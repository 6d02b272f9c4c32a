' Geometry helpers for the cGeometry class. They measure points and lines, find angles in degrees,
' translate and rotate each kind of CAD entity, and move the ends of entities stored in a
' Geometry. The Move and Rotate functions for whole entities take each point in turn and pass it
' through MovePoint or RotatePoint. The angle functions build on CSlope and on the quadrant logic
' in cAngle. The Relimit routines edit a Geometry's arrays in place through ByRef. RelimitSpline
' turns a spline into a polyline and then hands it to RelimitPolyLine, which tests its segments
' with PtInLine. Every routine traps errors with On Error GoTo and resumes at the statement after
' the one that failed.
Option Strict Off
Option Explicit On
Partial Friend Class cGeometry
	
    ''' <summary>
    ''' Averages the two endpoints' coordinates, so (0,0)-(4,2) gives (2,1). Only X and Y are set,
    ''' and the other fields of the returned point keep their defaults.
    ''' </summary>
    Private Function MidPoint(ByRef L1 As CadLine) As CadPoint
        On Error GoTo ErrHandler
        MidPoint.X = (L1.P1.X + L1.P2.X) / 2
        MidPoint.Y = (L1.P1.Y + L1.P2.Y) / 2
        
        Exit Function
ErrHandler:
        ' ShowErrorMessage reports the error, and then Resume Next carries on with the statement
        ' after the one that failed. The caller gets whatever was assigned before the failure
        ' instead of an exception. Most routines below close the same way.
        ShowErrorMessage(Err.Description, "Function MidPoint", "cGeometry.vb")
        Resume Next
    End Function
	
    ''' <summary>
    ''' Shifts the angle by one turn at most, so only inputs from -360 to 720 land in the 0 to 360
    ''' range. 370 becomes 10 and -30 becomes 330, but 730 becomes 370. Exactly 0 and 360 are
    ''' returned unchanged.
    ''' </summary>
    Private Function dAngle(ByRef Angle As Double) As Double
        On Error GoTo ErrHandler
        
        If Angle > 360 Then
            dAngle = Angle - 360
        ElseIf Angle < 0 Then 
            dAngle = Angle + 360
        Else
            dAngle = Angle
        End If
        
        Exit Function
ErrHandler:
        ShowErrorMessage(Err.Description, "Function dAngle", "cGeometry.vb")
        Resume Next
    End Function
	
    Private Function cHyp(ByRef x1 As Double, ByRef Y1 As Double) As Double
        On Error GoTo ErrHandler
        ' Length of the vector (x1, Y1) from the origin, so (3, 4) gives 5.
        cHyp = Math.Sqrt(x1 * x1 + Y1 * Y1)
        
        Exit Function
ErrHandler:
        ShowErrorMessage(Err.Description, "Function cHyp", "cGeometry.vb")
        Resume Next
    End Function
	
    Private Function MoveArc(ByRef MyArc As CadArc, ByRef dX As Double, ByRef dY As Double) As CadArc
        On Error GoTo ErrHandler
        ' Starts from the input's fields and replaces only the center. A pure translation leaves
        ' radius and start and end angles as they were.
        MoveArc = MyArc
        MoveArc.Center = MovePoint(MyArc.Center, dX, dY)
        
        Exit Function
ErrHandler:
        ShowErrorMessage(Err.Description, "Function MoveArc", "cGeometry.vb")
        Resume Next
    End Function
	
    Private Function MoveText(ByRef MyText As CadText, ByRef dX As Double, ByRef dY As Double) As CadText
        On Error GoTo ErrHandler
        MoveText = MyText
        ' Only the insertion point is offset. The text angle and other fields carry over as they
        ' were.
        MoveText.Start = MovePoint(MyText.Start, dX, dY)
        
        Exit Function
ErrHandler:
        ShowErrorMessage(Err.Description, "Function MoveText", "cGeometry.vb")
        Resume Next
    End Function
	
    Private Function MoveEllipse(ByRef MyEllipse As CadEllipse, ByRef dX As Double, ByRef dY As Double) As CadEllipse
        On Error GoTo ErrHandler
        MoveEllipse = MyEllipse
        ' Both foci and P1 get the same offset, so the ellipse keeps its size and orientation.
        MoveEllipse.F1 = MovePoint(MyEllipse.F1, dX, dY)
        MoveEllipse.F2 = MovePoint(MyEllipse.F2, dX, dY)
        MoveEllipse.P1 = MovePoint(MyEllipse.P1, dX, dY)
        
        Exit Function
ErrHandler:
        ShowErrorMessage(Err.Description, "Function MoveEllipse", "cGeometry.vb")
        Resume Next
    End Function
	
    Private Function MoveSpline(ByRef MySPline As CadSpline, ByRef dX As Double, ByRef dY As Double) As CadSpline
        On Error GoTo ErrHandler
        
        Dim a As Short
        
        MoveSpline = MySPline
        ' Every vertex from index 0 to UBound gets the same offset. The Short counter limits
        ' indexes to 32767.
        For a = 0 To UBound(MySPline.Vertex)
            MoveSpline.Vertex(a) = MovePoint(MySPline.Vertex(a), dX, dY)
        Next a
        
        Exit Function
ErrHandler:
        ShowErrorMessage(Err.Description, "Function MoveSpline", "cGeometry.vb")
        Resume Next
    End Function
	
    Private Function MovePolyLine(ByRef MyPolyLine As CadPolyLine, ByRef dX As Double, ByRef dY As Double) As CadPolyLine
        On Error GoTo ErrHandler
        
        Dim a As Short
        
        MovePolyLine = MyPolyLine
        ' Same per-vertex offset as MoveSpline, applied to the polyline's vertex array.
        For a = 0 To UBound(MyPolyLine.Vertex)
            MovePolyLine.Vertex(a) = MovePoint(MyPolyLine.Vertex(a), dX, dY)
        Next a
        
        Exit Function
ErrHandler:
        ShowErrorMessage(Err.Description, "Function MovePolyLine", "cGeometry.vb")
        Resume Next
    End Function
	
    Private Function MoveLine(ByRef MyLine As CadLine, ByRef dX As Double, ByRef dY As Double) As CadLine
        On Error GoTo ErrHandler
        ' Both endpoints are offset, so length and angle are unchanged.
        MoveLine = MyLine
        MoveLine.P1 = MovePoint(MyLine.P1, dX, dY)
        MoveLine.P2 = MovePoint(MyLine.P2, dX, dY)
        
        Exit Function
ErrHandler:
        ShowErrorMessage(Err.Description, "Function MoveLine", "cGeometry.vb")
        Resume Next
    End Function
	
    Private Function MovePoint(ByRef MyPoint As CadPoint, ByRef dX As Double, ByRef dY As Double) As CadPoint
        On Error GoTo ErrHandler
        ' Assigning the input first carries its other fields, such as Layer, into the result. Only
        ' X and Y are then offset.
        MovePoint = MyPoint
        MovePoint.X = MyPoint.X + dX
        MovePoint.Y = MyPoint.Y + dY
        
        Exit Function
ErrHandler:
        ShowErrorMessage(Err.Description, "Function MovePoint", "cGeometry.vb")
        Resume Next
    End Function
	
    Private Function MoveFace(ByRef MyFace As CadFace, ByRef dX As Double, ByRef dY As Double) As CadFace
        On Error GoTo ErrHandler
        MoveFace = MyFace
        ' Exactly the vertices at indices 0, 1 and 2 are offset.
        MoveFace.Vertex(0) = MovePoint(MyFace.Vertex(0), dX, dY)
        MoveFace.Vertex(1) = MovePoint(MyFace.Vertex(1), dX, dY)
        MoveFace.Vertex(2) = MovePoint(MyFace.Vertex(2), dX, dY)
        
        Exit Function
ErrHandler:
        ShowErrorMessage(Err.Description, "Function MoveFace", "cGeometry.vb")
        Resume Next
    End Function
	
    ''' <summary>
    ''' Returns a line that starts at the midpoint of MyLine, points 90 degrees counterclockwise
    ''' from it, and is half its length.
    ''' </summary>
    Private Function PerpLineCenter(ByRef MyLine As CadLine) As CadLine
        On Error GoTo ErrHandler
        Dim dX As Double
        Dim dY As Double
        
        'this is already centered
        PerpLineCenter.P1.X = (MyLine.P1.X + MyLine.P2.X) / 2
        PerpLineCenter.P1.Y = (MyLine.P1.Y + MyLine.P2.Y) / 2
        
        'get the delta
        dX = PerpLineCenter.P1.X - MyLine.P1.X
        ' (dX, dY) is half of the original direction vector, from P1 to the midpoint.
        dY = PerpLineCenter.P1.Y - MyLine.P1.Y
        
        ' Adding (-dY, dX) rotates that half vector a quarter turn counterclockwise. For
        ' (0,0)-(4,0) the midpoint is (2,0) and the delta is (2,0), so P2 is (2,2).
        PerpLineCenter.P2.X = PerpLineCenter.P1.X - dY
        PerpLineCenter.P2.Y = PerpLineCenter.P1.Y + dX
        
        Exit Function
ErrHandler:
        ShowErrorMessage(Err.Description, "Function PerpLineCenter", "cGeometry.vb")
        Resume Next
    End Function
	
    ''' <summary>
    ''' Angle in degrees of the vector (x1, Y1). Points on an axis are settled first so that Y1 / x1
    ''' is never divided by zero. The origin itself returns 90.
    ''' </summary>
    Private Function PtAng(ByRef x1 As Double, ByRef Y1 As Double) As Double
        On Error GoTo ErrHandler
        
        If x1 = 0 Then
            If Y1 >= 0 Then
                PtAng = 90
            Else
                PtAng = 270
            End If
            Exit Function
        ElseIf Y1 = 0 Then 
            If x1 >= 0 Then
                PtAng = 0
            Else
                PtAng = 180
            End If
            Exit Function
        End If
        
        ' Atan only yields -90 to 90, so the steps below move the result into the correct
        ' quadrant. Tracing (-1,1): -45, then 315, then 495 because x1 < 0, then 135. Tracing
        ' (-1,-1): 45, then 225. Tracing (1,-1): -45, then 315.
        PtAng = Math.Atan(Y1 / x1)
        PtAng = PtAng * 180 / Pi
        If PtAng < 0 Then PtAng = PtAng + 360
        If PtAng > 360 Then PtAng = PtAng - 360
        If x1 < 0 Then PtAng = PtAng + 180
        If Y1 < 0 And PtAng < 90 Then PtAng = PtAng + 180
        If PtAng < 0 Then PtAng = PtAng + 360
        If PtAng > 360 Then PtAng = PtAng - 360
        
        Exit Function
ErrHandler:
        ShowErrorMessage(Err.Description, "Function PtAng", "cGeometry.vb")
        Resume Next
    End Function
	
    ''' <summary>
    ''' Direction in degrees from P1 to P2. Vertical and horizontal lines are settled exactly before
    ''' any slope is taken. Two identical points fall into the vertical branch and give 270, because
    ''' Y is not less.
    ''' </summary>
    Private Function cAngle(ByRef MyLine As CadLine) As Double
        On Error GoTo ErrHandler
        
        If MyLine.P1.X = MyLine.P2.X Then
            If MyLine.P1.Y < MyLine.P2.Y Then
                cAngle = 90
            Else
                cAngle = 270
            End If
            Exit Function
        ElseIf MyLine.P1.Y = MyLine.P2.Y Then 
            If MyLine.P1.X < MyLine.P2.X Then
                cAngle = 0
            Else
                cAngle = 180
            End If
            Exit Function
        End If
        
        ' Tracing P1 (0,0) to P2 (-1,1): the slope is -1, Atan gives -45, that becomes 315, adding
        ' 180 for the leftward run gives 495, and the wrap gives 135. To P2 (-1,-1) the slope is
        ' 1, giving 45 and then 225.
        cAngle = Math.Atan(CSlope(MyLine))
        cAngle = cAngle * 180 / Pi
        If cAngle < 0 Then cAngle = cAngle + 360
        If MyLine.P1.X > MyLine.P2.X And cAngle <> 180 Then cAngle = cAngle + 180
        If MyLine.P1.Y > MyLine.P2.Y And cAngle = 90 Then cAngle = cAngle + 180
        If cAngle > 360 Then cAngle = cAngle - 360
        
        Exit Function
ErrHandler:
        ShowErrorMessage(Err.Description, "Function cAngle", "cGeometry.vb")
        Resume Next
    End Function
	
    ''' <summary>
    ''' Follows the same steps as cAngle but skips the final wrap. Lines running right to left can
    ''' therefore return 360 to 540: (0,0) to (-1,1) gives 495 here where cAngle gives 135.
    ''' </summary>
    Private Function TrueAngle(ByRef MyLine As CadLine) As Double
        On Error GoTo ErrHandler
        
        If MyLine.P1.X = MyLine.P2.X Then
            If MyLine.P1.Y < MyLine.P2.Y Then
                TrueAngle = 90
            Else
                TrueAngle = 270
            End If
            Exit Function
        ElseIf MyLine.P1.Y = MyLine.P2.Y Then 
            If MyLine.P1.X < MyLine.P2.X Then
                TrueAngle = 0
            Else
                TrueAngle = 180
            End If
            Exit Function
        End If
        
        TrueAngle = Math.Atan(CSlope(MyLine))
        TrueAngle = TrueAngle * 180 / Pi
        If TrueAngle < 0 Then TrueAngle = TrueAngle + 360
        If MyLine.P1.X > MyLine.P2.X And TrueAngle <> 180 Then TrueAngle = TrueAngle + 180
        If MyLine.P1.Y > MyLine.P2.Y And TrueAngle = 90 Then TrueAngle = TrueAngle + 180
        
        Exit Function
ErrHandler:
        ShowErrorMessage(Err.Description, "Function TrueAngle", "cGeometry.vb")
        Resume Next
    End Function
	
    Private Function PtPtAngle(ByRef P1 As CadPoint, ByRef P2 As CadPoint) As Double
        On Error GoTo ErrHandler
        
        Dim Tmp As CadLine
        
        ' Wraps the two points in a temporary line so that cAngle's rules give the direction from
        ' P1 to P2.
        Tmp.P1 = P1
        Tmp.P2 = P2
        PtPtAngle = cAngle(Tmp)
        
        Exit Function
ErrHandler:
        ShowErrorMessage(Err.Description, "Function PtPtAngle", "cGeometry.vb")
        Resume Next
    End Function
	
    Private Function CSlope(ByRef MyLine As CadLine) As Double
        On Error GoTo ErrHandler
        
        ' A run under 0.001 in X counts as vertical and returns ±3.2E+13, positive when Y rises
        ' from P1 to P2. Atan of that is close to ±90 degrees, so callers such as cAngle avoid a
        ' near-zero division.
        If Math.Abs(MyLine.P1.X - MyLine.P2.X) < 0.001 Then
            If MyLine.P1.Y < MyLine.P2.Y Then
                CSlope = 3.2E+13
            Else
                CSlope = -3.2E+13
            End If
        Else
            CSlope = (MyLine.P2.Y - MyLine.P1.Y) / (MyLine.P2.X - MyLine.P1.X)
        End If
        
        Exit Function
ErrHandler:
        ShowErrorMessage(Err.Description, "Function CSlope", "cGeometry.vb")
        Resume Next
    End Function
	
    Private Function CPtSlope(ByRef PtA As CadPoint, ByRef PtB As CadPoint) As Double
        On Error GoTo ErrHandler
        
        ' Unlike CSlope, only exact X equality counts as vertical. A run of 0.0005 with a rise of
        ' 1 returns a slope of 2000, where CSlope would return 3.2E+13.
        If PtA.X = PtB.X Then
            If PtA.Y < PtB.Y Then
                CPtSlope = 3.2E+13
            Else
                CPtSlope = -3.2E+13
            End If
        Else
            CPtSlope = (PtB.Y - PtA.Y) / (PtB.X - PtA.X)
        End If
        
        Exit Function
        
ErrHandler:
        ShowErrorMessage(Err.Description, "Function CPtSlope", "cGeometry.vb")
        Resume Next
        
    End Function
	
    ''' <summary>
    ''' Writes the end point into X and Y through ByRef, measured from the start (sX, sY). It uses
    ''' either the given Angle or the angle of the current end, and either the given Length or the
    ''' current length. RestrictX pins Y to CurY, and RestrictY pins X to CurX.
    ''' </summary>
    Private Sub DefineLine(ByRef sX As Double, ByRef sY As Double, ByRef X As Double, ByRef Y As Double, ByRef Angle As Double, ByRef Length As Double, ByRef DoAngle As Boolean, ByRef DoLength As Boolean, ByRef RestrictX As Boolean, ByRef RestrictY As Boolean, ByRef CurX As Double, ByRef CurY As Double)
        On Error GoTo ErrHandler
        
        ' calculates end points of line given angle, length, and at least
        ' one end point.
        
        Dim L As Double
        Dim a As Double
        Dim Tmp As CadLine
        
        ' With neither angle nor length locked, only the pinning is applied. Because of the
        ' ElseIf, RestrictX wins when both flags are set.
        If Not DoAngle And Not DoLength Then
            If RestrictX Then
                Y = CurY
            ElseIf RestrictY Then 
                X = CurX
            End If
            Exit Sub
        End If
        
        ' Pinning happens before the angle and length are found, so the pinned coordinate feeds
        ' both the quadrant test and the measured length.
        If RestrictX Then Y = CurY
        If RestrictY Then X = CurX
        
        If DoAngle Then
            ' Angle is mirrored into the quadrant where the current end lies. With 30, an end
            ' up-left of the start gives 150, down-left gives 210 and down-right gives 330. An end
            ' level with the start, or straight above or below it, keeps 30.
            a = Angle
            If X < sX And Y > sY Then a = 180 - a
            If X < sX And Y < sY Then a = 180 + a
            If X > sX And Y < sY Then a = 360 - a
        Else
            Tmp.P1.X = sX
            Tmp.P1.Y = sY
            Tmp.P2.X = X
            Tmp.P2.Y = Y
            a = cAngle(Tmp)
        End If
        If DoLength Then
            L = Length
        Else
            L = Math.Sqrt(((Y - sY) ^ 2) + ((X - sX) ^ 2))
        End If
        ' A pinned coordinate is never overwritten. Example: start (0,0), current end (-5,2),
        ' Angle 30 and Length 10 give a of 150, so X becomes -8.66 and Y becomes 5.
        If Not RestrictY Then X = L * Math.Cos(a * Pi / 180) + sX
        If Not RestrictX Then Y = L * Math.Sin(a * Pi / 180) + sY
        
        Exit Sub
ErrHandler:
        ShowErrorMessage(Err.Description, "Sub DefineLine", "cGeometry.vb")
        Resume Next
    End Sub
	
    Private Function LineLen(ByRef MyLine As CadLine) As Double
        On Error GoTo ErrHandler
        
        ' Euclidean length. PtInLine declares a local of the same name, which hides this function
        ' inside PtInLine.
        LineLen = Math.Sqrt(((MyLine.P2.Y - MyLine.P1.Y) ^ 2) + ((MyLine.P2.X - MyLine.P1.X) ^ 2))
        
        Exit Function
        
ErrHandler:
        ShowErrorMessage(Err.Description, "Function LineLen", "cGeometry.vb")
        Resume Next
        
    End Function
	
    ''' <summary>
    ''' Tests whether the point's angle, from ArcPtAngle, falls between the arc's start and end
    ''' angles, with both ends included. An arc whose Angle2 is below Angle1 passes through 0
    ''' degrees.
    ''' </summary>
    Private Function PtInArc(ByRef MyArc As CadArc, ByRef MyPoint As CadPoint) As Boolean
        On Error GoTo ErrHandler
        
        'z = where point is
        
        Dim Angle1 As Double
        Dim Angle2 As Double
        Dim z As Double
        
        Angle1 = MyArc.Angle1
        Angle2 = MyArc.Angle2
        ' Unwraps a range that passes through 0. For Angle1 300 and Angle2 30, Angle2 becomes 390.
        ' A point at 10 degrees is lifted to 370 and passes, while one at 100 is lifted to 460 and
        ' fails.
        If Angle2 < Angle1 Then Angle2 = Angle2 + 360
        z = ArcPtAngle(MyArc, MyPoint)
        If MyArc.Angle2 < MyArc.Angle1 And z < Angle1 Then z = z + 360
        ' True is the default, and only the outside tests below clear it. For a plain 30 to 90
        ' arc, z of 10 and z of 120 both give False, while 60 gives True.
        PtInArc = True
        If z < Angle1 Then
            If Angle2 > Angle1 Then PtInArc = False : Exit Function
            If z > Angle2 Then PtInArc = False : Exit Function
        Else
            If z > Angle1 And z > Angle2 And Angle2 > Angle1 Then PtInArc = False : Exit Function
        End If
        
        Exit Function
ErrHandler:
        ShowErrorMessage(Err.Description, "Function PtInArc", "cGeometry.vb")
        Resume Next
    End Function
	
    Private Function PtLen(ByRef PtA As CadPoint, ByRef PtB As CadPoint) As Double
        On Error GoTo ErrHandler
        
        ' Distance between the two points, so (1,1) to (4,5) gives 5.
        PtLen = Math.Sqrt(((Math.Abs(PtB.Y - PtA.Y)) ^ 2) + ((Math.Abs(PtB.X - PtA.X)) ^ 2))
        
        Exit Function
        
ErrHandler:
        ShowErrorMessage(Err.Description, "Function PtLen", "cGeometry.vb")
        Resume Next
        
    End Function
	
    Private Function PtInBox(ByRef SelLine As CadLine, ByRef MyPoint As CadPoint) As Boolean
        On Error GoTo ErrHandler
        
        ' The test includes the edges and expects P1 to be the lower-left corner and P2 the
        ' upper-right. With the corners reversed no point passes. Otherwise the result stays at
        ' its False default. For box (0,0)-(10,5), the point (10,5) is True.
        If MyPoint.X >= SelLine.P1.X And MyPoint.X <= SelLine.P2.X And MyPoint.Y >= SelLine.P1.Y And MyPoint.Y <= SelLine.P2.Y Then PtInBox = True
        
        Exit Function
ErrHandler:
        ShowErrorMessage(Err.Description, "Function PtInBox", "cGeometry.vb")
        Resume Next
    End Function
	
    ''' <summary>
    ''' A point that exactly matches either endpoint returns True before any other test runs.
    ''' </summary>
    Private Function PtInLine(ByRef MyLine As CadLine, ByRef MyPoint As CadPoint) As Boolean
        On Error GoTo ErrHandler
        
        Dim ang As Double
        Dim CrossLen As Double
        Dim LineLen As Double
        Dim RayLen As Double
        ' Intersect holds the larger of the point's distances to P1 and to P2, and the result is
        ' True only when that distance is shorter than the line. For line (0,0)-(10,0), point
        ' (5,0) gives 5, which is under 10, so True. Point (12,0) gives 12, so False.
        Dim Intersect As Double
        Dim Pts() As CadPoint
        Dim IntCnt As Short
        Dim CrossLine As CadLine
        
        'will do a check on the end points
        'and to do that to need to find out if the point
        'line up.
        
        If MyLine.P1.X = MyPoint.X And MyLine.P1.Y = MyPoint.Y Then
            PtInLine = True
            Exit Function
        ElseIf MyLine.P2.X = MyPoint.X And MyLine.P2.Y = MyPoint.Y Then 
            PtInLine = True
            Exit Function
        End If
        
        'calculate what the angle is 90 degrees on the the origional angle
        ang = cAngle(MyLine) + 90
        'form a line for that perpendicular angle with the point as the center
        CrossLine = cAngLine(ang, MyPoint, 0.0005, True)
        'see if the origional line crosses the new perpendicular line we formed
        IntCnt = LineLineIntersect(MyLine, CrossLine, Pts)
        'check if we need to flag the line to be deleted as a dead line
        If IntCnt <> -1 Then
            ' When LineLineIntersect reports a crossing, the first crossing point's layer color is
            ' compared with the OLE value of Blue. Any other color returns at once with False. A
            ' count of -1 skips this test and goes on to the distance check.
            If Pts(0).Layer.Color <> System.Drawing.ColorTranslator.ToOle(System.Drawing.Color.Blue) Then
                
                'this line is already flagged to be delete because it
                'as a dead line, don't flag it again
                Exit Function
            End If
        End If
        
        'find out how long the orignal line is
        LineLen = Math.Sqrt(((MyLine.P2.Y - MyLine.P1.Y) ^ 2) + ((MyLine.P2.X - MyLine.P1.X) ^ 2))
        'find out how far the new line is to the ray that we check for the origional line ends
        RayLen = Math.Sqrt(((MyLine.P2.Y - MyPoint.Y) ^ 2) + ((MyLine.P2.X - MyPoint.X) ^ 2))
        'find find out how far the perpendicular line to center on the line ends
        'in other word the distance from the the end of the line we do puck and center
        'to find the perpendicular point
        CrossLen = Math.Sqrt(((MyPoint.Y - MyLine.P1.Y) ^ 2) + ((MyPoint.X - MyLine.P1.X) ^ 2))
        'see what is a longer line the cross or the one to the origional line end
        'we are checking for after the line has gone very tiny because it intersected
        'a neigbor line (other side)
        Intersect = CDbl(IIf(RayLen > CrossLen, RayLen, CrossLen))
        'if the perpendicular line to center on the line that is very short is short than the origional
        'line then part of the origional line is inside another line
        'so we mark it to be removed
        If Intersect < LineLen Then PtInLine = True
        
        Exit Function
ErrHandler:
        ShowErrorMessage(Err.Description, "Function PtInLine", "cGeometry.vb")
        Resume Next
    End Function
	
    ''' <summary>
    ''' MyAngle is passed ByVal, so normalising it here does not change the caller's value.
    ''' </summary>
    Private Function QuadrantFix(ByVal MyAngle As Double) As Double
        On Error GoTo ErrHandler
        
        Dim TestResult As Double
        
        'convert to a circle
        MyAngle = dAngle(MyAngle)
        
        'this to fix quadrant issues
        TestResult = Val(NumberToString(Math.Sin(MyAngle * Pi / 180), "0.000"))
        
        'check if vertical or horizontal line
        If TestResult = 0 Then
            ' The sine is rounded to three decimals through the "0.000" format. Angles within
            ' about 0.03 degrees of 0, 180 or 360 return -1. Angles from about 88.2 to 91.8
            ' degrees round to 1.000 and return -2.
            QuadrantFix = -1
            Exit Function
        ElseIf TestResult = 1 Then 
            QuadrantFix = -2
            Exit Function
        End If
        
        ' Returns the base angle of the open quadrant, so 135 gives 90. Exactly 270 has a sine of
        ' -1, matches none of these tests and returns the default of 0.
        If MyAngle > 0 And MyAngle < 90 Then
            QuadrantFix = 0
        ElseIf MyAngle > 90 And MyAngle < 180 Then 
            QuadrantFix = 90
        ElseIf MyAngle > 180 And MyAngle < 270 Then 
            QuadrantFix = 180
        ElseIf MyAngle > 270 And MyAngle < 360 Then 
            QuadrantFix = 270
        End If
        
        Exit Function
ErrHandler:
        ShowErrorMessage(Err.Description, "Function QuadrantFix", "cGeometry.vb")
        Resume Next
    End Function
	
    ''' <summary>
    ''' EndNum 0 replaces P1, 1 replaces P2, and any other value leaves the line as it was. In the
    ''' Relimit subs the parameter MovePoint hides the MovePoint function.
    ''' </summary>
    Private Sub RelimitLine(ByRef MyGeo As Geometry, ByRef SelNum As Short, ByRef EndNum As Short, ByRef MovePoint As CadPoint)
        On Error GoTo ErrHandler
        
        Select Case EndNum
            Case 0 : MyGeo.Lines(SelNum).P1 = MovePoint
            Case 1 : MyGeo.Lines(SelNum).P2 = MovePoint
        End Select
        Exit Sub
ErrHandler:
        ShowErrorMessage(Err.Description, "Sub RelimitLine", "cGeometry.vb")
        Resume Next
    End Sub
	
    Private Sub RelimitPoint(ByRef MyGeo As Geometry, ByRef SelNum As Short, ByRef EndNum As Short, ByRef MovePoint As CadPoint)
        On Error GoTo ErrHandler
        
        ' EndNum is not used here. Only X and Y are copied, so the stored point keeps its other
        ' fields.
        MyGeo.Points(SelNum).X = MovePoint.X
        MyGeo.Points(SelNum).Y = MovePoint.Y
        Exit Sub
ErrHandler:
        ShowErrorMessage(Err.Description, "Sub RelimitPoint", "cGeometry.vb")
        Resume Next
    End Sub
	
    Private Sub RelimitArc(ByRef MyGeo As Geometry, ByRef SelNum As Short, ByRef EndNum As Short, ByRef MovePoint As CadPoint)
        On Error GoTo ErrHandler
        
        ' The chosen end angle becomes the angle that ArcPtAngle gives for MovePoint. Center and
        ' radius are untouched, so the point need not lie on the arc.
        Select Case EndNum
            Case 0 : MyGeo.Arcs(SelNum).Angle1 = ArcPtAngle(MyGeo.Arcs(SelNum), MovePoint)
            Case 1 : MyGeo.Arcs(SelNum).Angle2 = ArcPtAngle(MyGeo.Arcs(SelNum), MovePoint)
        End Select
        Exit Sub
ErrHandler:
        ShowErrorMessage(Err.Description, "Sub RelimitArc", "cGeometry.vb")
        Resume Next
    End Sub
	
    Private Sub RelimitEllipse(ByRef MyGeo As Geometry, ByRef SelNum As Short, ByRef EndNum As Short, ByRef MovePoint As CadPoint)
        On Error GoTo ErrHandler
        
        ' Same as RelimitArc, but EllipsePtAngle sets the ellipse's start or end angle.
        Select Case EndNum
            Case 0 : MyGeo.Ellipses(SelNum).Angle1 = EllipsePtAngle(MyGeo.Ellipses(SelNum), MovePoint)
            Case 1 : MyGeo.Ellipses(SelNum).Angle2 = EllipsePtAngle(MyGeo.Ellipses(SelNum), MovePoint)
        End Select
        Exit Sub
ErrHandler:
        ShowErrorMessage(Err.Description, "Sub RelimitEllipse", "cGeometry.vb")
        Resume Next
    End Sub
	
    Private Sub RelimitSpline(ByRef MyGeo As Geometry, ByRef SelNum As Short, ByRef EndNum As Short, ByRef MovePoint As CadPoint)
        On Error GoTo ErrHandler
        
        Dim newID As Short
        
        Dim NewPolyLine As CadPolyLine
        
        'convert to polyline
        NewPolyLine = SplineToPolyLine(MyGeo.Splines(SelNum))
        
        'replace the spline with the polyline for proccessing
        RemoveGeo(MyGeo, "Spline", SelNum)
        newID = UBound(MyGeo.PolyLines) + 1
        ReDim Preserve MyGeo.PolyLines(newID)
        MyGeo.PolyLines(newID) = NewPolyLine
        RelimitPolyLine(MyGeo, newID, EndNum, MovePoint)
        
        Exit Sub
ErrHandler:
        ' Unlike the other handlers, this one shows no message. newID is reset to 0, so if the
        ' UBound call is what failed, the polyline is stored at index 0. Any other error is passed
        ' over silently.
        newID = 0
        Resume Next
    End Sub
	
    Private Sub RelimitPolyLine(ByRef MyGeo As Geometry, ByRef SelNum As Short, ByRef EndNum As Short, ByRef MovePoint As CadPoint)
        On Error GoTo ErrHandler
        
        Dim v As Short
        Dim IntDot As Boolean
        Dim Ints() As CadPoint
        Dim Tmp As CadLine
        
        ' Each vertex is paired with the one before it to form a segment, which is why the loop
        ' starts at 1. A polyline with fewer than two vertices checks no segment and falls through
        ' to replacing an end vertex.
        For v = 1 To UBound(MyGeo.PolyLines(SelNum).Vertex)
            Tmp.P1 = MyGeo.PolyLines(SelNum).Vertex(v - 1)
            Tmp.P2 = MyGeo.PolyLines(SelNum).Vertex(v)
            If PtInLine(Tmp, MovePoint) Then IntDot = True : Exit For
        Next v
        
        If IntDot Then
            ' When the point lies on a segment, the polyline is broken there. End 0 then removes
            ' the entry at SelNum, and end 1 removes whatever is last in PolyLines after the
            ' break.
            BreakPolyLine(MyGeo, SelNum, MovePoint)
            Select Case EndNum
                Case 0 : RemoveGeo(MyGeo, "PolyLine", SelNum)
                Case 1 : RemoveGeo(MyGeo, "PolyLine", UBound(MyGeo.PolyLines))
            End Select
        Else
            ' Otherwise the point becomes the new first vertex for end 0, or the new last vertex
            ' for end 1.
            Select Case EndNum
                Case 0 : MyGeo.PolyLines(SelNum).Vertex(0) = MovePoint
                Case 1 : MyGeo.PolyLines(SelNum).Vertex(UBound(MyGeo.PolyLines(SelNum).Vertex)) = MovePoint
            End Select
        End If
        
        Exit Sub
ErrHandler:
        ShowErrorMessage(Err.Description, "Sub RelimitPolyLine", "cGeometry.vb")
        Resume Next
    End Sub
	
    Private Function RotatePoint(ByRef MyPoint As CadPoint, ByRef Pivot As CadPoint, ByRef Angle As Double) As CadPoint
        On Error GoTo ErrHandler
        Dim P As Double
        Dim Q As Double
        
        ' The offsets from the pivot go through RotX and RotY, and the pivot is added back.
        ' Assigning the input first keeps fields other than X and Y.
        RotatePoint = MyPoint
        
        P = MyPoint.X - Pivot.X
        Q = MyPoint.Y - Pivot.Y
        RotatePoint.X = RotX(P, Q, Angle) + Pivot.X
        
        P = MyPoint.X - Pivot.X
        Q = MyPoint.Y - Pivot.Y
        RotatePoint.Y = RotY(P, Q, Angle) + Pivot.Y
        
        Exit Function
ErrHandler:
        ShowErrorMessage(Err.Description, "Function RotatePoint", "cGeometry.vb")
        Resume Next
    End Function
	
    Private Function RotateLine(ByRef MyLine As CadLine, ByRef Pivot As CadPoint, ByRef Angle As Double) As CadLine
        On Error GoTo ErrHandler
        
        ' Both ends turn about the same pivot by the same angle, so the length is kept.
        RotateLine = MyLine
        RotateLine.P1 = RotatePoint(MyLine.P1, Pivot, Angle)
        RotateLine.P2 = RotatePoint(MyLine.P2, Pivot, Angle)
        
        Exit Function
ErrHandler:
        ShowErrorMessage(Err.Description, "Function RotateLine", "cGeometry.vb")
        Resume Next
    End Function
	
    Private Function RotateFace(ByRef MyFace As CadFace, ByRef Pivot As CadPoint, ByRef Angle As Double) As CadFace
        On Error GoTo ErrHandler
        
        RotateFace = MyFace
        ' Exactly the three vertices at indices 0 to 2 are rotated.
        RotateFace.Vertex(0) = RotatePoint(MyFace.Vertex(0), Pivot, Angle)
        RotateFace.Vertex(1) = RotatePoint(MyFace.Vertex(1), Pivot, Angle)
        RotateFace.Vertex(2) = RotatePoint(MyFace.Vertex(2), Pivot, Angle)
        
        Exit Function
ErrHandler:
        ShowErrorMessage(Err.Description, "Function RotateFace", "cGeometry.vb")
        Resume Next
    End Function
	
    Private Function RotateText(ByRef MyText As CadText, ByRef Pivot As CadPoint, ByRef Angle As Double) As CadText
        On Error GoTo ErrHandler
        
        RotateText = MyText
        RotateText.Start = RotatePoint(MyText.Start, Pivot, Angle)
        ' The text angle is increased without wrapping, so 350 plus 30 leaves 380.
        RotateText.Angle = MyText.Angle + Angle
        
        Exit Function
ErrHandler:
        ShowErrorMessage(Err.Description, "Function RotateText", "cGeometry.vb")
        Resume Next
    End Function
	
    Private Function RotateSpline(ByRef MySPline As CadSpline, ByRef Pivot As CadPoint, ByRef Angle As Double) As CadSpline
        On Error GoTo ErrHandler
        
        Dim a As Short
        
        RotateSpline = MySPline
        ' Every vertex from index 0 to UBound is turned about the same pivot.
        For a = 0 To UBound(MySPline.Vertex)
            RotateSpline.Vertex(a) = RotatePoint(MySPline.Vertex(a), Pivot, Angle)
        Next a
        
        Exit Function
ErrHandler:
        ShowErrorMessage(Err.Description, "Function RotateSpline", "cGeometry.vb")
        Resume Next
    End Function
	
    Private Function RotatePolyLine(ByRef MyPolyLine As CadPolyLine, ByRef Pivot As CadPoint, ByRef Angle As Double) As CadPolyLine
        On Error GoTo ErrHandler
        
        Dim a As Short
        
        RotatePolyLine = MyPolyLine
        ' Same per-vertex rotation as RotateSpline, applied to the polyline's vertices.
        For a = 0 To UBound(MyPolyLine.Vertex)
            RotatePolyLine.Vertex(a) = RotatePoint(MyPolyLine.Vertex(a), Pivot, Angle)
        Next a
        
        Exit Function
ErrHandler:
        ShowErrorMessage(Err.Description, "Function RotatePolyLine", "cGeometry.vb")
        Resume Next
    End Function
	
    Private Function RotateArc(ByRef MyArc As CadArc, ByRef Pivot As CadPoint, ByRef Angle As Double) As CadArc
        On Error GoTo ErrHandler
        
        RotateArc = MyArc
        RotateArc.Center = RotatePoint(MyArc.Center, Pivot, Angle)
        ' The start and end angles turn with the center and are wrapped by dAngle, so 350 plus 30
        ' gives 20.
        RotateArc.Angle1 = dAngle(RotateArc.Angle1 + Angle)
        RotateArc.Angle2 = dAngle(RotateArc.Angle2 + Angle)
        
        Exit Function
ErrHandler:
        ShowErrorMessage(Err.Description, "Function RotateArc", "cGeometry.vb")
        Resume Next
    End Function
	
    Private Function RotateEllipse(ByRef MyEllipse As CadEllipse, ByRef Pivot As CadPoint, ByRef Angle As Double) As CadEllipse
        On Error GoTo ErrHandler
        
        RotateEllipse = MyEllipse
        ' Both foci and P1 are rotated together, so the ellipse keeps its shape.
        RotateEllipse.F1 = RotatePoint(MyEllipse.F1, Pivot, Angle)
        RotateEllipse.F2 = RotatePoint(MyEllipse.F2, Pivot, Angle)
        RotateEllipse.P1 = RotatePoint(MyEllipse.P1, Pivot, Angle)
        
        Exit Function
ErrHandler:
        ShowErrorMessage(Err.Description, "Function RotateEllipse", "cGeometry.vb")
        Resume Next
    End Function
End Class
