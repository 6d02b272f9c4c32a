' Geometry helpers: corner rounding, rotation of a point about one axis, cyclic shifts of vertex
' arrays, and 4x4 homogeneous matrices. RoundAngle relies on GetAngleRoundCentrerPoint, which
' offsets both corner edges by the radius and intersects them to find the arc centre. The matrix
' builders fill 4x4 arrays and chain MATmul with MATputRes, passing a done flag through each step,
' while TransForm3xyz applies such a matrix to one point as a row vector and divides by the
' homogeneous weight. Vertex and matrix arrays are read from index 1. The constructor gives the
' shared g_PRECISION a default.
Option Strict Off
Option Explicit On

Imports System.Math

Namespace solsaFen
    Partial Public Class cCyrazoMath

        ''' <summary>
        ''' None_p is 0, the value of an unset variable of this type; the results start at 1.
        ''' </summary>
        Public Enum CyrazoPolygonsComp
            None_p = 0
            In_p = 1
            Out_p = 2
            Cross_p = 3
            ExtContact_p = 4
        End Enum

        ''' <summary>
        ''' Reads the corner as three vertices: index 1 is the start, 2 the corner itself and 3 the
        ''' end. On success the output arrays hold, from 1 to 5, the start, the two points where the
        ''' arc meets the edges, the arc centre and the end, with z kept only for the two endpoints.
        ''' </summary>
        Public Function RoundAngle(ByVal Radius As Double, ByVal xV() As Double, ByVal yV() As Double, ByVal zV() As Double, ByRef xVNew() As Double, ByRef yVNew() As Double, ByRef zVNew() As Double, ByRef Swap As Boolean) As Boolean
            On Error GoTo err_RoundAngle

            Dim x1 As Double, y1 As Double, z1 As Double
            Dim x2 As Double, y2 As Double, z2 As Double
            Dim x3 As Double, y3 As Double, z3 As Double
            Dim xc As Double, yc As Double
            Dim x1new As Double, y1new As Double, x2new As Double, y2new As Double
            Dim Cnt As Long

            Cnt = 32 'Arc's element count

            x1 = xV(1)
            y1 = yV(1)
            z1 = zV(1)
            x2 = xV(2)
            y2 = yV(2)
            z2 = zV(2)
            x3 = xV(3)
            y3 = yV(3)
            z3 = zV(3)

            'Calccult arc's Centrer point
            If GetAngleRoundCentrerPoint(x1, y1, x2, y2, x3, y3, Radius, xc, yc) = True Then
                ' The points VertFromPointToLine returns for the centre against the first and the
                ' second edge become entries 2 and 3.
                VertFromPointToLine(xc, yc, x1, y1, x2, y2, x1new, y1new)
                VertFromPointToLine(xc, yc, x2, y2, x3, y3, x2new, y2new)

                ReDim xVNew(5)
                ReDim yVNew(5)
                ReDim zVNew(5)
                xVNew(1) = x1
                yVNew(1) = y1
                zVNew(1) = z1

                xVNew(2) = x1new
                yVNew(2) = y1new
                zVNew(2) = 0

                xVNew(3) = x2new
                yVNew(3) = y2new
                zVNew(3) = 0
                'Arc's centrer
                xVNew(4) = xc
                yVNew(4) = yc
                zVNew(4) = 0
                'End point
                xVNew(5) = x3
                yVNew(5) = y3
                zVNew(5) = z3

                ' Swap is only ever set to True here, never cleared, so the caller must reset it
                ' before each call.
                If IsClockwise(xV, yV) = False Then
                    Swap = True
                End If

                RoundAngle = True
                Exit Function
            End If
            ' False means no centre was found, and the output arrays are left as passed in.
            RoundAngle = False
            Exit Function
err_RoundAngle:
            Call ShowErrorMessage(Err.Description, "Function RoundAngle", "cMath.vb")
            Resume Next
        End Function

        Public Function GetAngleRoundCentrerPoint(ByVal x1 As Double, ByVal y1 As Double, ByVal xAngle As Double, ByVal yAngle As Double, ByVal x2 As Double, ByVal y2 As Double, ByVal Radius As Double, ByRef xc As Double, ByRef yc As Double) As Boolean
            On Error GoTo err_GetAngleRoundCentrerPoint

            Dim dx As Double, dy As Double
            Dim xcL As Double, ycL As Double
            Dim x1Off As Double, y1Off As Double, x2Off As Double, y2Off As Double
            Dim x3Off As Double, y3Off As Double, x4Off As Double, y4Off As Double
            Dim Noi As Integer

            ' The midpoint of the two outer points lies inside the corner's angle and tells
            ' OffsetLinePoint which side of each edge to offset toward; only x and y take part.
            Call LineCenter(x1, y1, x2, y2, xcL, ycL)

            ' Each edge is moved by Radius toward that side; dx and dy are the shift, applied to
            ' both of its end points.
            Call OffsetLinePoint(x1, y1, xAngle, yAngle, Radius, xcL, ycL, dx, dy)
            x1Off = x1 + dx
            y1Off = y1 + dy
            x2Off = xAngle + dx
            y2Off = yAngle + dy

            Call OffsetLinePoint(xAngle, yAngle, x2, y2, Radius, xcL, ycL, dx, dy)
            x3Off = xAngle + dx
            y3Off = yAngle + dy
            x4Off = x2 + dx
            y4Off = y2 + dy

            ' The two moved edges cross at the point Radius away from both edges, which is the arc
            ' centre; the result of InterSectLines becomes the return value.
            GetAngleRoundCentrerPoint = InterSectLines(x1Off, y1Off, x2Off, y2Off, x3Off, y3Off, x4Off, y4Off, xc, yc, Noi)

            Exit Function
err_GetAngleRoundCentrerPoint:
            Call ShowErrorMessage(Err.Description, "Function GetAngleRoundCentrerPoint", "cMath.vb")
            Resume Next
        End Function

        Public Sub DecomposeMatrix(ByVal Matrix4x4(,) As Double, ByRef thetaX As Double, ByRef thetaY As Double, ByRef thetaZ As Double, ByRef dx As Double, ByRef dy As Double, ByRef dz As Double)
            On Error GoTo err_DecomposeMatrix

            Dim m As Integer, n As Integer

            m = UBound(Matrix4x4, 1)
            n = UBound(Matrix4x4, 2)
            ' Both upper bounds must be 4, as the matrix is read with indices 1 to 4; any other
            ' shape returns with the outputs unchanged.
            If m <> n Or m <> 4 Then
                Exit Sub
            End If

            ' Asin gives -PI/2 to PI/2, so the Else branches run only at exactly those limits,
            ' where the Y and Z rotations cannot be told apart and thetaY is fixed at 0. An
            ' element outside -1 to 1 makes Asin return NaN; every comparison with NaN fails, so
            ' that case takes the last branch too.
            thetaX = Math.Asin(Matrix4x4(3, 2))
            If thetaX < PI / 2.0# Then
                If thetaX > -PI / 2.0# Then
                    thetaZ = Math.Atan2(-Matrix4x4(1, 2), Matrix4x4(2, 2))
                    thetaY = Math.Atan2(-Matrix4x4(3, 1), Matrix4x4(3, 3))
                Else
                    thetaZ = -Math.Atan2(Matrix4x4(1, 3), Matrix4x4(1, 1))
                    thetaY = 0.0#
                End If
            Else
                thetaZ = Math.Atan2(Matrix4x4(1, 3), Matrix4x4(1, 1))
                thetaY = 0.0#
            End If

            ' Angles leave in degrees, while the translation is read from column 4 of rows 1 to 3.
            thetaX = RadiansToDegrees(thetaX)
            thetaY = RadiansToDegrees(thetaY)
            thetaZ = RadiansToDegrees(thetaZ)

            dx = Matrix4x4(1, 4)
            dy = Matrix4x4(2, 4)
            dz = Matrix4x4(3, 4)

            Exit Sub
err_DecomposeMatrix:
            Call ShowErrorMessage(Err.Description, "Function DecomposeMatrix", "cMath.vb")
            Resume Next
        End Sub

        ''' <summary>
        ''' Rotates y and z about the x axis by angle degrees, leaving x alone. Temporaries hold the
        ''' new values because both formulas need the old y and z; at 90 degrees (0, 1, 0) becomes
        ''' (0, 0, 1) up to rounding.
        ''' </summary>
        Public Sub Rotate3DX(ByVal angle As Double, ByRef x As Double, ByRef y As Double, ByRef z As Double)

            Dim x1 As Double, y1 As Double, z1 As Double
            Dim a As Double, cosTh As Double, sinTh As Double

            a = DegreesToRadians(angle)
            cosTh = Cos(a)
            sinTh = Sin(a)
            y1 = y * cosTh - z * sinTh
            z1 = y * sinTh + z * cosTh
            y = y1
            z = z1

        End Sub

        ''' <summary>
        ''' About the y axis: at 90 degrees (1, 0, 0) becomes (0, 0, -1) up to rounding, with y
        ''' unchanged.
        ''' </summary>
        Public Sub Rotate3DY(ByVal angle As Double, ByRef x As Double, ByRef y As Double, ByRef z As Double)

            Dim x1 As Double, y1 As Double, z1 As Double
            Dim a As Double, cosTh As Double, sinTh As Double

            a = DegreesToRadians(angle)
            cosTh = Cos(a)
            sinTh = Sin(a)
            z1 = z * cosTh - x * sinTh
            x1 = z * sinTh + x * cosTh
            x = x1
            z = z1

        End Sub

        ''' <summary>
        ''' About the z axis: at 90 degrees (1, 0, 0) becomes (0, 1, 0) up to rounding, with z
        ''' unchanged.
        ''' </summary>
        Public Sub Rotate3DZ(ByVal angle As Double, ByRef x As Double, ByRef y As Double, ByRef z As Double)
            Dim x1 As Double, y1 As Double, z1 As Double
            Dim a As Double, cosTh As Double, sinTh As Double

            a = DegreesToRadians(angle)
            cosTh = Cos(a)
            sinTh = Sin(a)
            x1 = x * cosTh - y * sinTh
            y1 = x * sinTh + y * cosTh
            x = x1
            y = y1
        End Sub

        Public Function ShiftVerticesLeft(ByRef xV() As Double, ByRef yV() As Double, ByRef zV() As Double) As Boolean
            Dim xVIn As Double, yVIn As Double, zVIn As Double
            Dim i As Integer, n As Integer

            ShiftVerticesLeft = False

            ' The count n comes from UboundDblX(xV) and is used for all three arrays, so yV and zV
            ' need at least as many elements. With n = 3, A, B, C becomes B, C, A; an n of 1 or
            ' less returns False and changes nothing.
            n = UboundDblX(xV)

            If n > 1 Then
                xVIn = xV(1)
                yVIn = yV(1)
                zVIn = zV(1)
                For i = 1 To n - 1
                    xV(i) = xV(i + 1)
                    yV(i) = yV(i + 1)
                    zV(i) = zV(i + 1)
                Next
                xV(n) = xVIn
                yV(n) = yVIn
                zV(n) = zVIn
                ShiftVerticesLeft = True
            End If

        End Function

        Public Function ShiftVerticesRight(ByRef xV() As Double, ByRef yV() As Double, ByRef zV() As Double) As Boolean
            Dim xVIn As Double, yVIn As Double, zVIn As Double
            Dim i As Integer, n As Integer

            ShiftVerticesRight = False

            ' The opposite rotation: with n = 3, A, B, C becomes C, A, B.
            n = UboundDblX(xV)

            If n > 1 Then
                xVIn = xV(n)
                yVIn = yV(n)
                zVIn = zV(n)
                For i = n To 2 Step -1
                    xV(i) = xV(i - 1)
                    yV(i) = yV(i - 1)
                    zV(i) = zV(i - 1)
                Next
                xV(1) = xVIn
                yV(1) = yVIn
                zV(1) = zVIn
                ShiftVerticesRight = True
            End If

        End Function

        Public Sub New()
            ' g_PRECISION is shared beyond this instance; a value already set is kept and only 0
            ' is replaced by 0.01.
            If g_PRECISION = 0 Then
                g_PRECISION = 0.01
            End If
        End Sub

        Public Sub TransForm3xyz(ByRef X As Double, ByRef Y As Double, ByRef z As Double, ByRef mat2(,) As Double)
            ' res is declared 0 to 1 by 0 to 4, but only row 1, columns 1 to 4, carries the point
            ' as the row vector (x, y, z, 1).
            Dim res(1, 4) As Double
            Dim i As Short

            res(1, 1) = X
            res(1, 2) = Y
            res(1, 3) = z
            res(1, 4) = 1 ' homogeneous part equals to 1

            ' MATmul and MATputRes set i; the point is written back only when it ends up 1.
            Call MATmul(res, mat2, i)
            Call MATputRes(res, i)

            If i = 1 Then
                X = res(1, 1)
                Y = res(1, 2)
                z = res(1, 3)
                ' The homogeneous divide: a result of (2, 4, 6, 2) gives (1, 2, 3), and a zero
                ' weight keeps the raw values.
                If res(1, 4) <> 0 Then
                    X = X / res(1, 4)
                    Y = Y / res(1, 4)
                    z = z / res(1, 4)
                End If
            End If

            res = Nothing

        End Sub

        Public Sub oblique(ByRef alpha As Double, ByRef fz As Double, ByRef done As Short, ByRef mat3d(,) As Double)

            ' builds an oblique 3D transformation matrix
            ' <mat3d> is the resulting matrix

            ' public variables used: FnSin, FnCos

            Call MATidn(mat3d)
            mat3d(3, 3) = 1
            ' Under the row-vector use in TransForm3xyz, x gains -fz·FnCos(alpha)·z and y gains
            ' -fz·FnSin(alpha)·z, so depth becomes a slanted offset while z itself is kept.
            mat3d(3, 1) = -fz * FnCos(alpha)
            mat3d(3, 2) = -fz * FnSin(alpha)
            ' done is always 1 here, as this routine has no failing case.
            done = 1

        End Sub

        Public Sub perspective(ByRef l As Double, ByRef M As Double, ByRef n As Double, ByRef alphax As Double, ByRef alphay As Double, ByRef zc As Double, ByRef done As Short, ByRef mat3d(,) As Double)

            '~~~~~~~~~~~~~~ F U N C T I O N   B O D Y ~~~~~~~~~~~~~~~

            ' Computes a perspective matrix considering the viewpoint
            ' at the infinity
            ' <mat3d> is the output matrix

            done = 0

            ' A zero zc would divide by zero in c(3,4), so the routine returns with done 0 and
            ' mat3d untouched.
            If zc = 0.0# Then
                Exit Sub
            End If

            Dim a(4, 4) As Double
            Dim b(4, 4) As Double
            Dim c(4, 4) As Double
            Dim d(4, 4) As Double

            done = 0

            ' set up the matrix working on rotations
            a(1, 1) = FnCos(alphay)
            ' a rotates about the y axis by alphay and b about the x axis by alphax; d is the
            ' identity with l, M and n in row 4, which moves a row-vector point by that offset.
            a(1, 3) = -FnSin(alphay)
            a(2, 2) = 1
            a(3, 1) = FnSin(alphay)
            a(3, 3) = FnCos(alphay)
            a(4, 4) = 1

            b(1, 1) = 1
            b(2, 2) = FnCos(alphax)
            b(2, 3) = FnSin(alphax)
            b(3, 2) = -FnSin(alphax)
            b(3, 3) = FnCos(alphax)
            b(4, 4) = 1

            c(1, 1) = 1
            c(2, 2) = 1
            c(3, 3) = 1
            ' With the point as a row vector, this entry makes the weight 1 - z/zc; for zc = 10 a
            ' point at z = 5 gets weight 0.5, and the divide in TransForm3xyz doubles its x and y.
            c(3, 4) = -1.0# / zc
            c(4, 4) = 1

            Call MATidn(d)

            d(4, 1) = l
            d(4, 2) = M
            d(4, 3) = n

            ' now calculate the result
            Call MATmul(a, b, done)
            ' The product is built as a·b, then ·d, then ·c, each step stored into mat3d through
            ' MATputRes, so a point is rotated first, then moved, then projected; done is passed
            ' along every step.
            Call MATputRes(mat3d, done)

            Call MATmul(mat3d, d, done)
            Call MATputRes(mat3d, done)

            Call MATmul(mat3d, c, done)
            Call MATputRes(mat3d, done)

            a = Nothing
            b = Nothing
            c = Nothing
            d = Nothing
            '~~~~~~~~~~~~~~~ E X I T   P O I N T ~~~~~~~~~~~~~~~~~~~~

        End Sub

        Public Sub axonometric(ByRef alphax As Double, ByRef alphay As Double, ByRef done As Short, ByRef mat3d(,) As Double)

            ' Computes an axonometric matrix;
            ' <mat3d> is the output matrix

            Dim a(4, 4) As Double
            Dim b(4, 4) As Double

            done = 0

            ' set up the matrix working on rotations
            a(1, 1) = FnCos(alphay)
            a(1, 3) = -FnSin(alphay)
            a(2, 2) = 1
            a(3, 1) = FnSin(alphay)
            a(3, 3) = FnCos(alphay)
            a(4, 4) = 1

            b(1, 1) = 1
            b(2, 2) = FnCos(alphax)
            b(2, 3) = FnSin(alphax)
            b(3, 2) = -FnSin(alphax)
            b(3, 3) = FnCos(alphax)
            b(4, 4) = 1

            ' now calculate the result
            Call MATmul(a, b, done)
            ' Only the two rotations, so the result is the rotation part of perspective without
            ' the move or the projection.
            Call MATputRes(mat3d, done)

            a = Nothing
            b = Nothing

        End Sub

    End Class
End Namespace
