' Geometry helpers: a 2D angle between two lines, a 3D plane through three points, where a line
' meets two planes, a 2x2 linear solver, tolerance tests, coordinate ordering, quadratic roots,
' byte packing of doubles and a point-in-polygon test. The plane routines share the form a*x + b*y
' + c*z + d = 0, and IntersecLineAnd2Planes calls Solve2x2 for its reduced systems. PointInVertex
' runs a chain: CheckOutMinMax, then CheckIntersec with SwapSingle and Swap, then InterSectLines
' and CheckIfSame with FindMaxMinXY, then CheckAkra. FnZero and FnZeroS scale the shared
' g_PRECISION tolerance. Every routine's handler shows the error and resumes at the next
' statement.
Option Strict Off
Option Explicit On
Imports Microsoft.VisualBasic.Compatibility

Namespace solsaFen
Partial Public Class cCyrazoMath

    ''' <summary>
    ''' Gives the angle in degrees between lines A and B at their crossing, for the sector that
    ''' holds point p; ok is set to 1 only when an angle was produced.
    ''' </summary>
    Public Sub Angle2Lines(ByVal px As Double, ByVal py As Double, ByVal xa1 As Double, ByVal ya1 As Double, ByVal xa2 As Double, ByVal ya2 As Double, ByVal xb1 As Double, ByVal yb1 As Double, ByVal xb2 As Double, ByVal yb2 As Double, ByRef Angle As Double, ByRef ok As Double)
        On Error GoTo ErrorHandler

        Dim RealAng1, RealAng2, DeltaAngle As Double
        Dim startx, starty, endx, endy As Double
        Dim xi, yi, AnglePoint, AngleS, AngleE, d As Double
        Dim Insec As Short

        Call FindRealAngle(xa1, ya1, xa2, ya2, RealAng1)
        Call FindRealAngle(xb1, yb1, xb2, yb2, RealAng2)
        ' Lines whose direction angles match within FnZero tolerance are parallel, so ok stays 0
        ' and Angle is left untouched.
        ok = 0 : DeltaAngle = RealAng1 - RealAng2
        If FnZero(DeltaAngle) = 1 Then Exit Sub
        Insec = 0
        Call InterSectLines(xa1, ya1, xa2, ya2, xb1, yb1, xb2, yb2, xi, yi, Insec)
        If Insec = 0 Then Exit Sub

        ' Each ray starts from the crossing and goes toward an endpoint that differs from it; if
        ' the first endpoint sits on the crossing, the other one is used so that the ray's angle
        ' is defined.
        startx = xa1 : starty = ya1
        If FnSamePoint(xa1, ya1, xi, yi) = 1 Then startx = xa2 : starty = ya2
        endx = xb1 : endy = yb1
        If FnSamePoint(xb1, yb1, xi, yi) = 1 Then endx = xb2 : endy = yb2
        Call FindRealAngle(startx, starty, xi, yi, AngleS)
        Call FindRealAngle(endx, endy, xi, yi, AngleE)
        Call FindRealAngle(px, py, xi, yi, AnglePoint)

        ' After ordering, the sector from AngleS to AngleE is the one without the 0/360 wrap. For
        ' example, with AngleS 30 and AngleE 120, a point at 200 lies outside it, so Angle = 360 -
        ' 90 = 270.
        If AngleS > AngleE Then Call Swap(AngleS, AngleE)
        ok = 1
        If AnglePoint >= AngleS And AnglePoint <= AngleE Then
            Angle = AngleE - AngleS
        Else
            Angle = 360 - (AngleE - AngleS)
        End If
        Call Distance(px, py, xi, yi, d)
        'Find the startshape
        xa1 = xi + FnCos(AngleS) * d : ya1 = yi + FnSin(AngleS) * d
        xa2 = xi + FnCos(AngleE) * d : ya2 = yi + FnSin(AngleE) * d 'Find the end shape
        xb1 = xi : yb1 = yi : xb2 = d     'Find the center d=radius
        Exit Sub

ErrorHandler:
        Call ShowErrorMessage(Err.Description, "Sub Angle2Lines", "cMath.vb")
        Resume Next
    End Sub

    ''' <summary>
    ''' Gets the plane normal (a, b, c) from sums over the triangle's edges, then d from the first
    ''' point. For example, (0,0,0), (1,0,0), (0,1,0) gives a = 0, b = 0, c = 1 and d = 0, which is
    ''' the plane z = 0.
    ''' </summary>
    Public Sub PlaneEquation(ByVal x1 As Double, ByVal y1 As Double, ByVal z1 As Double, ByVal x2 As Double, ByVal y2 As Double, ByVal z2 As Double, ByVal x3 As Double, ByVal y3 As Double, ByVal z3 As Double, ByRef a As Double, ByRef b As Double, ByRef c As Double, ByRef d As Double)
        On Error GoTo ErrorHandler

        Dim div As Double

        a = (y1 - y2) * (z1 + z2) + (y2 - y3) * (z2 + z3) + (y3 - y1) * (z3 + z1)
        b = (z1 - z2) * (x1 + x2) + (z2 - z3) * (x2 + x3) + (z3 - z1) * (x3 + x1)
        c = (x1 - x2) * (y1 + y2) + (x2 - x3) * (y2 + y3) + (x3 - x1) * (y3 + y1)

        ' "a = 0 = False" means a <> 0. The divisor is the first of a or b that is nonzero and no
        ' larger in magnitude than the other two, otherwise c. For example, (2, 0, 4) takes c = 4
        ' and becomes (0.5, 0, 1).
        If a = 0 = False And Math.Abs(a) <= Math.Abs(b) And Math.Abs(a) <= Math.Abs(c) Then
            div = a
        ElseIf b = 0 = False And Math.Abs(b) <= Math.Abs(a) And Math.Abs(b) <= Math.Abs(c) Then
            div = b
        Else
            div = c
        End If
        If div = 0 = False Then
            a = a / div : b = b / div : c = c / div
        End If

        d = -(a * x1 + b * y1 + c * z1)

        Exit Sub

ErrorHandler:
        Call ShowErrorMessage(Err.Description, "Sub PlaneEquation", "cMath.vb")
        Resume Next
    End Sub

    ''' <summary>
    ''' Cramer's rule on 1-based rows 1..2, with column 3 holding the right-hand side. For example,
    ''' x+y=3 and x-y=1 give D = -2, nominator1 = -4 and nominator2 = -2, so x(1) = 2 and x(2) = 1.
    ''' </summary>
    Public Sub Solve2x2(ByRef a(,) As Double, ByRef x() As Double, ByRef nosolve As Short)
        On Error GoTo ErrorHandler

        nosolve = 0
        Dim D, nominator1, nominator2 As Double

        D = a(1, 1) * a(2, 2) - a(2, 1) * a(1, 2)
        ' A zero determinant means there is no unique solution; x is left unchanged and nosolve =
        ' 1.
        If D = 0 Then nosolve = 1 : Exit Sub

        nominator1 = a(1, 3) * a(2, 2) - a(2, 3) * a(1, 2)
        nominator2 = a(1, 1) * a(2, 3) - a(2, 1) * a(1, 3)

        x(1) = nominator1 / D
        x(2) = nominator2 / D

        Exit Sub

ErrorHandler:
        Call ShowErrorMessage(Err.Description, "Sub Solve2x2", "cMath.vb")
        Resume Next
    End Sub

    ''' <summary>
    ''' Finds where the line through (x1,y1,z1)-(x2,y2,z2) meets the planes A1..D1 and A2..D2 and
    ''' returns the point in Xc, Yc, zc. okd becomes 1 only on a path that reaches FoundPoint.
    ''' </summary>
    Public Sub IntersecLineAnd2Planes(ByRef A1 As Double, ByRef B1 As Double, ByRef c1 As Double, ByRef D1 As Double, ByRef A2 As Double, ByRef B2 As Double, ByRef c2 As Double, ByRef D2 As Double, ByRef x1 As Double, ByRef y1 As Double, ByRef z1 As Double, ByRef x2 As Double, ByRef y2 As Double, ByRef z2 As Double, ByRef Xc As Double, ByRef Yc As Double, ByRef zc As Double, ByRef okd As Short)
        On Error GoTo ErrorHandler

        Dim xLine, lam, dif, zk1, zk2 As Double
        Dim Solve(2, 3), sol(2), c, d As Double
        Dim nosolve As Short

        okd = 0

        ' d, c and xLine are the line's direction along x, y and z.
        d = x2 - x1 : c = y2 - y1 : xLine = z2 - z1
        ' When the line runs parallel to an axis, two coordinates are fixed, and only plane 2 is
        ' solved for the third. This needs that plane's coefficient to be nonzero.
        If FnZeroS(xLine) = 1 And FnZeroS(c) = 1 And FnZeroS(A2) = 0 Then
            zc = z1 : Yc = y1 : Xc = -(B2 * Yc + c2 * zc + D2) / A2 : GoTo FoundPoint
        End If
        If FnZeroS(d) = 1 And FnZeroS(xLine) = 1 And FnZeroS(B2) = 0 Then
            Xc = x1 : zc = z1 : Yc = -(c2 * zc + A2 * Xc + D2) / B2 : GoTo FoundPoint
        End If
        If FnZeroS(d) = 1 And FnZeroS(c) = 1 And FnZeroS(c2) = 0 Then
            Xc = x1 : Yc = y1 : zc = -(B2 * Yc + A2 * Xc + D2) / c2 : GoTo FoundPoint
        End If

        ' With one direction component near zero, that coordinate is fixed at the first point's
        ' value, and both planes are solved as a 2x2 system in the other two.
        If FnZeroS(xLine) = 1 Then
            zc = z1
            Solve(1, 1) = A1 : Solve(1, 2) = B1 : Solve(1, 3) = -(c1 * zc + D1)
            Solve(2, 1) = A2 : Solve(2, 2) = B2 : Solve(2, 3) = -(c2 * zc + D2)
            Call Solve2x2(Solve, sol, nosolve)
            If nosolve = 1 Then GoTo ExitI
            Xc = sol(1) : Yc = sol(2)
            GoTo FoundPoint
        End If

        If FnZeroS(d) = 1 Then
            Xc = x1
            Solve(1, 1) = B1 : Solve(1, 2) = c1 : Solve(1, 3) = -(A1 * Xc + D1)
            Solve(2, 1) = B2 : Solve(2, 2) = c2 : Solve(2, 3) = -(A2 * Xc + D2)
            Call Solve2x2(Solve, sol, nosolve)
            If nosolve = 1 Then GoTo ExitI
            Yc = sol(1) : zc = sol(2)
            GoTo FoundPoint
        End If

        If FnZeroS(c) = 1 Then
            Yc = y1
            Solve(1, 1) = A1 : Solve(1, 2) = c1 : Solve(1, 3) = -(B1 * Yc + D1)
            Solve(2, 1) = A2 : Solve(2, 2) = c2 : Solve(2, 3) = -(B2 * Yc + D2)
            Call Solve2x2(Solve, sol, nosolve)
            If nosolve = 1 Then GoTo ExitI
            Xc = sol(1) : zc = sol(2)
            GoTo FoundPoint
        End If

        ' By this point all three direction components are non-negligible, so dividing by d and by
        ' xLine is defined.
        If FnZeroS(d) = 0 Then
            ' lam is dz/dx, so z = z1 + (x - x1)*lam. Putting this into each plane leaves a system
            ' in x and y only.
            lam = xLine / d
            Solve(1, 1) = A1 + c1 * lam
            Solve(1, 2) = B1
            Solve(1, 3) = -(c1 * (z1 - x1 * lam) + D1)
            Solve(2, 1) = A2 + c2 * lam
            Solve(2, 2) = B2
            Solve(2, 3) = -(c2 * (z2 - x2 * lam) + D2)
            Call Solve2x2(Solve, sol, nosolve)
            If nosolve = 1 Then GoTo ExitI
            Xc = sol(1) : Yc = sol(2)
            ' z is computed again from both endpoints; if the two results differ by 0.0005 or
            ' more, the solved x does not fit the line and no point is reported.
            zk1 = (Xc - x1) * lam + z1
            zk2 = (Xc - x2) * lam + z2
            dif = zk1 - zk2
            If FnZeroM1(dif) = 0 Then GoTo ExitI
            zc = zk1
            ' The parameter along x must equal the parameter along z within 0.0005; otherwise the
            ' function exits without a point.
            dif = (Xc - x1) / d - (zc - z1) / xLine
            If FnZeroM1(dif) = 0 Then GoTo ExitI
            GoTo FoundPoint
        End If

        If FnZeroS(c) = 0 Then
            lam = xLine / c
            Solve(1, 1) = A1
            Solve(1, 2) = B1 + c1 * lam
            Solve(1, 3) = -(c1 * (z1 - y1 * lam) + D1)
            Solve(2, 1) = A2
            Solve(2, 2) = B2 + c2 * lam
            Solve(2, 3) = -(c2 * (z2 - y2 * lam) + D2)
            Call Solve2x2(Solve, sol, nosolve)
            If nosolve = 1 Then GoTo ExitI
            Xc = sol(1) : Yc = sol(2)
            zk1 = (Xc - y1) * lam + z1
            zk2 = (Xc - y2) * lam + z2
            dif = zk1 - zk2
            If FnZeroM1(dif) = 0 Then GoTo ExitI
            zc = zk1
            dif = (Yc - y1) / c - (zc - z1) / xLine
            If FnZeroM1(dif) = 0 Then GoTo ExitI
        Else
            GoTo ExitI
        End If

FoundPoint:
        okd = 1
' Both the success path and the failure paths pass through here, so the work arrays are always
' released.
ExitI:  Erase Solve, sol
        Exit Sub

ErrorHandler:
        Call ShowErrorMessage(Err.Description, "Sub IntersecLineAnd2Planes", "cMath.vb")
        Resume Next
    End Sub

    ''' <summary>
    ''' Exchanges two values passed as Object; the typed callers pass Double, Short or Integer
    ''' variables by reference.
    ''' </summary>
    Private Sub Swap(ByRef a As Object, ByRef b As Object)

        On Error GoTo ErrorHandler
        Dim c As Object

        c = b
        b = a
        a = c

        Exit Sub

ErrorHandler:
        Call ShowErrorMessage(Err.Description, "Sub Swap", "cMath.vb")
        Resume Next
    End Sub

    ''' <summary>
    ''' Returns 1 when a is within g_PRECISION of zero and 0 otherwise, as a Double and not a
    ''' Boolean.
    ''' </summary>
    Public Function FnZero(ByRef a As Double) As Double
        On Error GoTo ErrorHandler 'All function must have that error handler
        If Math.Abs(a) < g_PRECISION Then
            FnZero = 1
        Else
            FnZero = 0
        End If
        Exit Function

ErrorHandler:
        Call ShowErrorMessage(Err.Description, "Function FnZero", "cMath.vb")
        Resume Next
    End Function

    ''' <summary>
    ''' A stricter test that uses one hundredth of g_PRECISION. IntersecLineAnd2Planes uses it to
    ''' choose its branches.
    ''' </summary>
    Public Function FnZeroS(ByRef a As Double) As Double
        On Error GoTo ErrorHandler 'All function must have that error handler

        If Math.Abs(a) < g_PRECISION / 100 Then FnZeroS = 1 Else FnZeroS = 0

        Exit Function

ErrorHandler:
        Call ShowErrorMessage(Err.Description, "Function FnZeroS", "cMath.vb")
        Resume Next
    End Function

    ''' <summary>
    ''' Uses a fixed tolerance of 0.0005 that does not depend on g_PRECISION. The line-plane check
    ''' uses it to compare z values.
    ''' </summary>
    Public Function FnZeroM1(ByRef a As Object) As Object
        On Error GoTo ErrorHandler 'All function must have that error handler

        If System.Math.Abs(a) < 0.0005 Then FnZeroM1 = 1 Else FnZeroM1 = 0

        Exit Function

ErrorHandler:
        Call ShowErrorMessage(Err.Description, "Function FnZeroM1", "cMath.vb")
        Resume Next
    End Function

    Public Function GetDistance(ByVal x1 As Double, ByVal y1 As Double, ByVal x2 As Double, ByVal y2 As Double) As Double
        On Error GoTo ErrorHandler 'All function must have that error handler

        ' Euclidean distance; for example, (0,0) to (3,4) gives 5.
        GetDistance = Math.Sqrt((x1 - x2) ^ 2 + (y1 - y2) ^ 2)

        Exit Function

ErrorHandler:
        Call ShowErrorMessage(Err.Description, "Function GetDistance", "cMath.vb")
        Resume Next
    End Function

    Public Function FnSame3DPoint(ByRef xa1 As Double, ByRef ya1 As Double, ByRef za1 As Double, ByRef xb1 As Double, ByRef yb1 As Double, ByRef zb1 As Double) As Double
        On Error GoTo ErrorHandler 'All function must have that error handler
        Dim k As Double
        k = xa1 - xb1
        ' Points match when every coordinate difference passes FnZero, so the tolerance applies to
        ' each axis and not to the distance.
        If FnZero(k) = 1 And FnZero(ya1 - yb1) = 1 And FnZero(za1 - zb1) = 1 Then FnSame3DPoint = 1 Else FnSame3DPoint = 0
        Exit Function

ErrorHandler:
        Call ShowErrorMessage(Err.Description, "Function FnSame3DPoint", "cMath.vb")
        Resume Next
    End Function

    Public Function FnSamePoint(ByRef xa1 As Double, ByRef ya1 As Double, ByRef xb1 As Double, ByRef yb1 As Double) As Double
        On Error GoTo ErrorHandler 'All function must have that error handler
        Dim k As Double
        k = xa1 - xb1
        If FnZero(k) = 1 And FnZero(ya1 - yb1) = 1 Then FnSamePoint = 1 Else FnSamePoint = 0
        Exit Function

ErrorHandler:
        Call ShowErrorMessage(Err.Description, "Function FnSamePoint", "cMath.vb")
        Resume Next
    End Function

    ''' <summary>
    ''' Copies the last four arguments into the first four.
    ''' </summary>
    Private Sub Equal4Single(ByRef pmnx1 As Double, ByRef pmny1 As Double, ByRef pmxx1 As Double, ByRef pmxy1 As Double, ByRef pmnx As Double, ByRef pmny As Double, ByRef pmxx As Double, ByRef pmxy As Double)

        On Error GoTo ErrorHandler

        pmnx1 = pmnx : pmny1 = pmny : pmxx1 = pmxx : pmxy1 = pmxy

        Exit Sub

ErrorHandler:
        Call ShowErrorMessage(Err.Description, "Sub Equal4Single", "cMath.vb")
        Resume Next
    End Sub

    ''' <summary>
    ''' Orders two corners so that xx1 &lt;= xx2 and yy1 &lt;= yy2. For example, (5,1)-(2,4) becomes
    ''' (2,1)-(5,4). The checks are separate, so x and y may each be swapped on their own.
    ''' </summary>
    Public Sub SwapSingle(ByRef xx1 As Double, ByRef yy1 As Double, ByRef xx2 As Double, ByRef yy2 As Double)

        On Error GoTo ErrorHandler

        If xx1 > xx2 Then Call Swap(xx1, xx2)
        If yy1 > yy2 Then Call Swap(yy1, yy2)

        Exit Sub

ErrorHandler:
        Call ShowErrorMessage(Err.Description, "Sub SwapSingle", "cMath.vb")
        Resume Next
    End Sub

    Public Sub SwapShort(ByRef xx1 As Short, ByRef yy1 As Short, ByRef xx2 As Short, ByRef yy2 As Short)

        On Error GoTo ErrorHandler

        If xx1 > xx2 Then Call Swap(xx1, xx2)
        If yy1 > yy2 Then Call Swap(yy1, yy2)

        Exit Sub

ErrorHandler:
        Call ShowErrorMessage(Err.Description, "Sub SwapShort", "cMath.vb")
        Resume Next
    End Sub

    Public Sub SwapInteger(ByRef xx1 As Integer, ByRef yy1 As Integer, ByRef xx2 As Integer, ByRef yy2 As Integer)

        On Error GoTo ErrorHandler

        If xx1 > xx2 Then Call Swap(xx1, xx2)
        If yy1 > yy2 Then Call Swap(yy1, yy2)

        Exit Sub

ErrorHandler:
        Call ShowErrorMessage(Err.Description, "Sub SwapInteger", "cMath.vb")
        Resume Next
    End Sub

    ''' <summary>
    ''' Real roots of a*y^2 + b*y + c = 0. For example, a=1, b=-3, c=2 gives d = 1, y1 = 2 and y2 =
    ''' 1. SolveDn = 0 when a = 0 or the discriminant is negative, and y1 and y2 are then left
    ''' unchanged.
    ''' </summary>
    Private Sub SolveSystem2(ByRef a As Double, ByRef b As Double, ByRef c As Double, ByRef y1 As Double, ByRef y2 As Double, ByRef SolveDn As Short)
        On Error GoTo ErrorHandler

        SolveDn = 1
        Dim d As Double

        d = b ^ 2 - 4 * a * c
        If a = 0 Or d < 0 Then SolveDn = 0 : Exit Sub
        y1 = (-b + Math.Sqrt(d)) / (2 * a)
        y2 = (-b - Math.Sqrt(d)) / (2 * a)

        Exit Sub

ErrorHandler:
        Call ShowErrorMessage(Err.Description, "Sub SolveSystem2", "cMath.vb")
        Resume Next
    End Sub

    Public Function MKD(ByVal Value As Double) As String
        ' convert Double value to a string
        On Error GoTo ErrorHandler

        Dim hGlobal As System.Runtime.InteropServices.GCHandle
        Dim address As IntPtr
        Dim buffer(7) As Byte

        ' The boxed Double is pinned so that its 8 raw bytes can be copied out by address. The
        ' bytes are then decoded with the system default encoding.
        hGlobal = System.Runtime.InteropServices.GCHandle.Alloc(Value, System.Runtime.InteropServices.GCHandleType.Pinned)
        address = hGlobal.AddrOfPinnedObject()
        Runtime.InteropServices.Marshal.Copy(address, buffer, 0, 8)
        hGlobal.Free()

        Return System.Text.Encoding.Default.GetString(buffer)

ErrorHandler:
        Call ShowErrorMessage(Err.Description, "Function MKD", "cMath.vb")
        Resume Next
    End Function

    ''' <summary>
    ''' Reverses MKD. It writes the first 8 bytes that the default encoding produces for the string
    ''' into a pinned boxed Double. The round trip holds only when that encoding maps each of the 8
    ''' bytes to one character and back.
    ''' </summary>
    Public Function CVD(ByVal Value As String) As Double
        ' convert a string into a Double value

        On Error GoTo ErrorHandler

        Dim hGlobal As System.Runtime.InteropServices.GCHandle
        Dim address As IntPtr
        Dim buffer() As Byte
        Dim result As Object

        result = 0.0#
        hGlobal = System.Runtime.InteropServices.GCHandle.Alloc(result, System.Runtime.InteropServices.GCHandleType.Pinned)
        address = hGlobal.AddrOfPinnedObject()
        buffer = System.Text.Encoding.Default.GetBytes(Value)
        ' A string that encodes to fewer than 8 bytes makes this copy raise an error, which goes
        ' to the handler below.
        Runtime.InteropServices.Marshal.Copy(buffer, 0, address, 8)
        hGlobal.Free()

        Return result

ErrorHandler:
        Call ShowErrorMessage(Err.Description, "Function CVD", "cMath.vb")
        Resume Next
    End Function

    ''' <summary>
    ''' Widens a running max/min pair with one value; the caller must seed amaxx and aminx before
    ''' the first call.
    ''' </summary>
    Private Sub FindMaxMin(ByRef ax1 As Double, ByRef amaxx As Double, ByRef aminx As Double)

        On Error GoTo ErrorHandler

        If ax1 > amaxx Then amaxx = ax1
        If ax1 < aminx Then aminx = ax1

        Exit Sub

ErrorHandler:
        Call ShowErrorMessage(Err.Description, "Sub FindMaxMin", "cMath.vb")
        Resume Next
    End Sub

    Private Sub FindMaxMinXY(ByRef sx1 As Double, ByRef sy1 As Double, ByRef MaxPx As Double, ByRef MinPx As Double, ByRef MaxPy As Double, ByRef MinPy As Double)

        On Error GoTo ErrorHandler

        Call FindMaxMin(sx1, MaxPx, MinPx)
        Call FindMaxMin(sy1, MaxPy, MinPy)

        Exit Sub

ErrorHandler:
        Call ShowErrorMessage(Err.Description, "Sub FindMaxMinXY", "cMath.vb")
        Resume Next
    End Sub

    ''' <summary>
    ''' Reads four 4-byte Single values from character positions 1, 5, 9 and 13 of Plane, each
    ''' decoded through the default encoding, and widens them to Double.
    ''' </summary>
    Private Sub GetFourCvd(ByRef Plane As String, ByRef va1 As Double, ByRef vb1 As Double, ByRef vc1 As Double, ByRef vd1 As Double)

        On Error GoTo ErrorHandler

        va1 = System.BitConverter.ToSingle(System.Text.Encoding.Default.GetBytes(Mid(Plane, 1, 4)), 0)
        vb1 = System.BitConverter.ToSingle(System.Text.Encoding.Default.GetBytes(Mid(Plane, 5, 4)), 0)
        vc1 = System.BitConverter.ToSingle(System.Text.Encoding.Default.GetBytes(Mid(Plane, 9, 4)), 0)
        vd1 = System.BitConverter.ToSingle(System.Text.Encoding.Default.GetBytes(Mid(Plane, 13, 4)), 0)

        Exit Sub

ErrorHandler:
        Call ShowErrorMessage(Err.Description, "Sub GetFourCvd", "cMath.vb")
        Resume Next
    End Sub

    ''' <summary>
    ''' Sets okint = 1 when the bounding boxes of the two segments overlap, edges touching included.
    ''' This is a quick filter before the exact intersection.
    ''' </summary>
    Private Sub CheckIntersec(ByRef xa1 As Double, ByRef ya1 As Double, ByRef xa2 As Double, ByRef ya2 As Double, ByRef xb1 As Double, ByRef yb1 As Double, ByRef xb2 As Double, ByRef yb2 As Double, ByRef okint As Short)
        ' If the more 4 cornerpoints every line are the 4 cornerpoints of the Square

        On Error GoTo ErrorHandler

        Dim xc1, yc1, xc2, yc2, xd1, yd1, xd2, yd2 As Double

        okint = 0
        ' The work is done on copies so that ordering the corners does not change the caller's
        ' ByRef arguments.
        xc1 = xa1 : xc2 = xa2 : yc1 = ya1 : yc2 = ya2 : xd1 = xb1 : xd2 = xb2 : yd1 = yb1 : yd2 = yb2
        Call SwapSingle(xc1, yc1, xc2, yc2)
        Call SwapSingle(xd1, yd1, xd2, yd2)

        If xc1 > xd2 Or xc2 < xd1 Then Exit Sub
        If yc1 > yd2 Or yc2 < yd1 Then Exit Sub
        If xd1 > xc2 Or xd2 < xc1 Then Exit Sub
        If yd1 > yc2 Or yd2 < yc1 Then Exit Sub
        okint = 1

        Exit Sub

ErrorHandler:
        Call ShowErrorMessage(Err.Description, "Sub CheckIntersec", "cMath.vb")
        Resume Next
    End Sub

    ''' <summary>
    ''' Returns True when the point lies outside the box by more than the FnZero tolerance on any
    ''' side. A point within tolerance of an edge counts as inside.
    ''' </summary>
    Private Function CheckOutMinMax(ByRef x As Double, ByRef y As Double, ByRef xMin As Double, ByRef yMin As Double, ByRef xMax As Double, ByRef yMax As Double) As Boolean
        On Error GoTo ErrorHandler

        If (x < xMin And FnZero(x - xMin) = 0) Or (x > xMax And FnZero(x - xMax) = 0) Or (y < yMin And FnZero(y - yMin) = 0) Or (y > yMax And FnZero(y - yMax) = 0) Then
            CheckOutMinMax = True
        Else
            Return False
        End If

        Exit Function

ErrorHandler:
        Call ShowErrorMessage(Err.Description, "Function CheckOutMinMax", "cMath.vb")
        Resume Next
    End Function

    ''' <summary>
    ''' Decides whether (x, y) lies inside a polygon stored as 16-character records in VertexSel. A
    ''' horizontal ray through y is cast across the box, and the crossings on each side of x are
    ''' counted.
    ''' </summary>
    Private Sub PointInVertex(ByRef x As Double, ByRef y As Double, ByRef VertexSel As String, ByRef xMin As Double, ByRef yMin As Double, ByRef xMax As Double, ByRef yMax As Double, ByRef okin As Short)

        On Error GoTo ErrorHandler

        okin = 0

        Dim i, zero, One, Two, cr As Short
        Dim West As Short
        Dim nserror As String
        Dim xa, ya, xb, yb, xn, yn, xMinTomi, yMinTomi, xMaxTomi, yMaxTomi As Double
        Dim ccoun, first, PruthoTomi, tempakra As Short
        Dim nimiasCounter As Short
        Dim pl(,,) As Double 'Saves the cut from x - line the shape
        ' West is the number of 16-character records, and the loop below reads one edge per
        ' record.
        West = CShort(Len(VertexSel) / 16)
        If West = 0 Then Exit Sub
        ' A degenerate bounding box, or a point outside it, returns okin = 0 at once.
        If xMin = xMax Or yMin = yMax Then Exit Sub
        If CheckOutMinMax(x, y, xMin, yMin, xMax, yMax) Then Exit Sub
        ' The ray runs 10 units past both x limits so that it crosses every edge that reaches
        ' height y.
        Dim xLine1 As Double = xMin - 10 : Dim yLine1 As Double = y
        Dim xLine2 As Double = xMax + 10 : Dim yLine2 As Double = y
        nimiasCounter = 1

        zero = 0 : PruthoTomi = 0
        One = 1 : Two = 2
        ' pl(slot, n, 1..2) stores the x and y of the n-th crossing. Slot 2 holds crossings to the
        ' right of x and slot 1 those to the left; each edge adds at most one crossing, so West
        ' entries are enough.
        ReDim pl(2, West, 2)
        For i = 1 To West

            nserror = Mid(VertexSel, (i - 1) * 16 + 1, 16)
            Call GiveMeVline(VertexSel, West, i, xa, ya, xb, yb)

            Call CheckIntersec(xa, ya, xb, yb, xLine1, yLine1, xLine2, yLine2, cr)
            If cr = 1 Then
                Call InterSectLines(xa, ya, xb, yb, xLine1, yLine1, xLine2, yLine2, xn, yn, ccoun)
                ' Only an InterSectLines result of 2 is recorded as a crossing.
                If ccoun = 2 Then
                    If xn > x Then
                        Call CheckIfSame(PruthoTomi, xn, yn, xa, ya, xb, yb, cr, pl, Two, first, xMinTomi, yMinTomi, xMaxTomi, yMaxTomi)
                    Else
                        Call CheckIfSame(zero, xn, yn, xa, ya, xb, yb, cr, pl, One, first, xMinTomi, yMinTomi, xMaxTomi, yMaxTomi)
                    End If
                End If
            End If
        Next i

        Dim ok3, ok3f As Short
        Call CheckAkra(okin, PruthoTomi, pl, Two, yMin, yMax, tempakra)
        ok3f = okin
        If okin = 0 Then Erase pl
        Call CheckAkra(okin, zero, pl, One, yMin, yMax, tempakra)
        ok3 = okin

        okin = 0
        ' The point counts as inside only when both the right-hand count and the left-hand count
        ' pass CheckAkra.
        If ok3f = 1 And ok3 = 1 Then okin = 1

        If okin = 1 Then
            ' When more than one crossing was kept, the point must also lie inside the box of the
            ' crossings.
            If first > 1 Then
                If CheckOutMinMax(x, y, xMinTomi, yMinTomi, xMaxTomi, yMaxTomi) Then okin = 0
            End If
        End If

        Erase pl

        If nimiasCounter = 1 Then
            nserror = ""
        End If
        Exit Sub

ErrorHandler:
        Call ShowErrorMessage(Err.Description, "Sub PointInVertex", "cMath.vb")
        Resume Next
    End Sub

    ''' <summary>
    ''' Sets okin = 1 when slot now1 holds an odd number of crossings. The exception is when the
    ''' first crossing's y equals yMin or yMax and every other crossing's y does too; okin then
    ''' stays 0. The loop variable i is ByRef, so the caller's variable ends at the last index
    ''' checked.
    ''' </summary>
    Private Sub CheckAkra(ByRef okin As Short, ByRef coun As Short, ByRef tomes(,,) As Double, ByRef now1 As Short, ByRef yMin As Double, ByRef yMax As Double, ByRef i As Short)
        On Error GoTo ErrorHandler

        okin = 0

        If coun = 0 Then Exit Sub
        If coun Mod 2 = 1 Then
            If tomes(now1, 1, 2) = yMax Or tomes(now1, 1, 2) = yMin Then
                If coun = 1 Then Erase tomes : Exit Sub
                For i = 2 To coun
                    If tomes(now1, i, 2) <> yMax And tomes(now1, i, 2) <> yMin Then GoTo 10
                Next i
                Exit Sub
10:         End If
            okin = 1
        End If

        Exit Sub

ErrorHandler:
        Call ShowErrorMessage(Err.Description, "Sub CheckAkra", "cMath.vb")
        Resume Next
    End Sub

    ''' <summary>
    ''' Adds crossing (xn, yn) to slot now1 and grows the crossing box. When the crossing falls on
    ''' an end of the edge and matches a stored crossing, it is dropped, so a ray through a shared
    ''' vertex counts once.
    ''' </summary>
    Private Sub CheckIfSame(ByRef coun As Short, ByRef xn As Double, ByRef yn As Double, ByRef xa1 As Double, ByRef ya1 As Double, ByRef xa2 As Double, ByRef ya2 As Double, ByVal j As Short, ByRef tomes(,,) As Double, ByRef now1 As Short, ByRef first As Short, ByRef xMinTomi As Double, ByRef yMinTomi As Double, ByRef xMaxTomi As Double, ByRef yMaxTomi As Double)
        On Error GoTo ErrorHandler

        If coun <> 0 Then
            If FnSamePoint(xn, yn, xa1, ya1) = 1 Or FnSamePoint(xn, yn, xa2, ya2) = 1 Then
                For j = coun To 1 Step -1
                    If FnSamePoint(xn, yn, tomes(now1, j, 1), tomes(now1, j, 2)) = 1 Then Exit Sub
                Next j
            End If
        End If

        coun = coun + 1

        tomes(now1, coun, 1) = xn : tomes(now1, coun, 2) = yn

        first = first + 1
        ' The first crossing kept on either side seeds the box; later ones only widen it.
        If first = 1 Then
            xMinTomi = xn : xMaxTomi = xn : yMinTomi = yn : yMaxTomi = yn
        Else
            Call FindMaxMinXY(xn, yn, xMaxTomi, xMinTomi, yMaxTomi, yMinTomi)
        End If

        Exit Sub

ErrorHandler:
        Call ShowErrorMessage(Err.Description, "Sub CheckIfSame", "cMath.vb")
        Resume Next
    End Sub

    ''' <summary>
    ''' True when p lies in the closed range between p1 and p2, in either order, or within FnZero
    ''' tolerance of either end. For example, p1=5, p2=2, p=3 gives True.
    ''' </summary>
    Private Function pBetween(ByRef p As Double, ByRef p1 As Double, ByRef p2 As Double) As Boolean

        On Error GoTo ErrorHandler
        Dim pp1, pp2 As Double
        If p1 < p2 Then
            pp1 = p1 : pp2 = p2
        Else
            pp1 = p2 : pp2 = p1
        End If
        If FnZero(pp1 - p) = 1 Or FnZero(pp2 - p) = 1 Or (p >= pp1 And p <= pp2) Then
            pBetween = True
        Else
            Return False
        End If

        Exit Function

ErrorHandler:
        Call ShowErrorMessage(Err.Description, "Function pBetween", "cMath.vb")
        Resume Next
    End Function

End Class
End Namespace
