' Stand-in for devDept.Eyeshot, written from the program's callers (transformations of devDept.Geometry).

Namespace devDept.Geometry

    ''' <summary>
    ''' A 4x4 matrix acting on column vectors: p' = M·p, translation in Matrix(0..2, 3).
    ''' a * b applies b first, then a. The Translation/Rotation/Scaling/Mirror methods replace the matrix.
    ''' </summary>
    Public Class Transformation

        Private _m As Double(,)

        Public Sub New()
            _m = IdentityMatrix()
        End Sub

        Friend Sub New(m As Double(,))
            _m = m
        End Sub

        Friend Shared Function IdentityMatrix() As Double(,)
            Dim m(3, 3) As Double
            m(0, 0) = 1 : m(1, 1) = 1 : m(2, 2) = 1 : m(3, 3) = 1
            Return m
        End Function

        ''' <summary>The 4x4 array itself (row, column), not a copy.</summary>
        Public Property Matrix As Double(,)
            Get
                Return _m
            End Get
            Set(value As Double(,))
                _m = value
            End Set
        End Property

        Public Function Clone() As Transformation
            Return New Transformation(CType(_m.Clone(), Double(,)))
        End Function

        Friend Sub Identity()
            _m = IdentityMatrix()
        End Sub

        Public Sub Translation(dx As Double, dy As Double, dz As Double)
            _m = IdentityMatrix()
            _m(0, 3) = dx
            _m(1, 3) = dy
            _m(2, 3) = dz
        End Sub

        Public Sub Translation(v As Vector3D)
            Translation(v.X, v.Y, v.Z)
        End Sub

        ''' <summary>Rotation by angle (radians, counter-clockwise looking down the axis) about an axis through the world origin.</summary>
        Public Sub Rotation(angle As Double, axis As Vector3D)
            Dim u As New Vector3D(axis.X, axis.Y, axis.Z)
            u.Normalize()
            Dim c As Double = Math.Cos(angle)
            Dim s As Double = Math.Sin(angle)
            Dim t As Double = 1 - c
            Dim x As Double = u.X, y As Double = u.Y, z As Double = u.Z
            _m = IdentityMatrix()
            _m(0, 0) = t * x * x + c : _m(0, 1) = t * x * y - s * z : _m(0, 2) = t * x * z + s * y
            _m(1, 0) = t * x * y + s * z : _m(1, 1) = t * y * y + c : _m(1, 2) = t * y * z - s * x
            _m(2, 0) = t * x * z - s * y : _m(2, 1) = t * y * z + s * x : _m(2, 2) = t * z * z + c
        End Sub

        ''' <summary>Rotation by angle (radians) about an axis through center.</summary>
        Public Sub Rotation(angle As Double, axis As Vector3D, center As Point3D)
            Rotation(angle, axis)
            ' p' = R(p - c) + c  =>  translation part c - R·c
            Dim cx As Double = center.X, cy As Double = center.Y, cz As Double = center.Z
            _m(0, 3) = cx - (_m(0, 0) * cx + _m(0, 1) * cy + _m(0, 2) * cz)
            _m(1, 3) = cy - (_m(1, 0) * cx + _m(1, 1) * cy + _m(1, 2) * cz)
            _m(2, 3) = cz - (_m(2, 0) * cx + _m(2, 1) * cy + _m(2, 2) * cz)
        End Sub

        ''' <summary>Moves the frame of plane fromPlane onto the frame of plane toPlane (origin onto origin, axes onto axes).</summary>
        Public Sub Rotation(fromPlane As Plane, toPlane As Plane)
            Dim f As Double(,) = FrameMatrix(fromPlane)
            Dim g As Double(,) = FrameMatrix(toPlane)
            _m = Multiply(g, InvertMatrix(f))
        End Sub

        Private Shared Function FrameMatrix(p As Plane) As Double(,)
            Dim m As Double(,) = IdentityMatrix()
            Dim axes As Vector3D() = {p.AxisX, p.AxisY, p.AxisZ}
            For j As Integer = 0 To 2
                m(0, j) = axes(j).X
                m(1, j) = axes(j).Y
                m(2, j) = axes(j).Z
            Next
            m(0, 3) = p.Origin.X
            m(1, 3) = p.Origin.Y
            m(2, 3) = p.Origin.Z
            Return m
        End Function

        ''' <summary>Uniform scaling by factor about center.</summary>
        Public Sub Scaling(center As Point3D, factor As Double)
            _m = IdentityMatrix()
            _m(0, 0) = factor : _m(1, 1) = factor : _m(2, 2) = factor
            _m(0, 3) = center.X * (1 - factor)
            _m(1, 3) = center.Y * (1 - factor)
            _m(2, 3) = center.Z * (1 - factor)
        End Sub

        ''' <summary>Reflection in the plane: p' = p - 2·((p - o)·n)·n.</summary>
        Public Sub Mirror(plane As Plane)
            Dim n As Vector3D = plane.AxisZ
            Dim o As Point3D = plane.Origin
            Dim nv As Double() = {n.X, n.Y, n.Z}
            Dim d As Double = n.X * o.X + n.Y * o.Y + n.Z * o.Z
            _m = IdentityMatrix()
            For i As Integer = 0 To 2
                For j As Integer = 0 To 2
                    _m(i, j) -= 2 * nv(i) * nv(j)
                Next
                _m(i, 3) = 2 * d * nv(i)
            Next
        End Sub

        ''' <summary>Replaces the matrix with its inverse (unchanged when singular).</summary>
        Public Sub Invert()
            Dim inv As Double(,) = InvertMatrix(_m)
            If inv IsNot Nothing Then _m = inv
        End Sub

        Friend Shared Function Multiply(a As Double(,), b As Double(,)) As Double(,)
            Dim r(3, 3) As Double
            For i As Integer = 0 To 3
                For j As Integer = 0 To 3
                    Dim s As Double = 0
                    For k As Integer = 0 To 3
                        s += a(i, k) * b(k, j)
                    Next
                    r(i, j) = s
                Next
            Next
            Return r
        End Function

        ''' <summary>Gauss-Jordan inverse with partial pivoting; Nothing when singular.</summary>
        Friend Shared Function InvertMatrix(m As Double(,)) As Double(,)
            Dim a(3, 7) As Double
            For i As Integer = 0 To 3
                For j As Integer = 0 To 3
                    a(i, j) = m(i, j)
                Next
                a(i, i + 4) = 1
            Next
            For col As Integer = 0 To 3
                Dim piv As Integer = col
                For r As Integer = col + 1 To 3
                    If Math.Abs(a(r, col)) > Math.Abs(a(piv, col)) Then piv = r
                Next
                If Math.Abs(a(piv, col)) < 1.0E-300 Then Return Nothing
                If piv <> col Then
                    For j As Integer = 0 To 7
                        Dim tmp As Double = a(col, j) : a(col, j) = a(piv, j) : a(piv, j) = tmp
                    Next
                End If
                Dim p As Double = a(col, col)
                For j As Integer = 0 To 7
                    a(col, j) /= p
                Next
                For r As Integer = 0 To 3
                    If r <> col AndAlso a(r, col) <> 0 Then
                        Dim f As Double = a(r, col)
                        For j As Integer = 0 To 7
                            a(r, j) -= f * a(col, j)
                        Next
                    End If
                Next
            Next
            Dim inv(3, 3) As Double
            For i As Integer = 0 To 3
                For j As Integer = 0 To 3
                    inv(i, j) = a(i, j + 4)
                Next
            Next
            Return inv
        End Function

        ''' <summary>a * b: b is applied first, then a.</summary>
        Public Shared Operator *(a As Transformation, b As Transformation) As Transformation
            Return New Transformation(Multiply(a._m, b._m))
        End Operator

    End Class

    Public Class Translation
        Inherits Transformation

        Public Sub New(dx As Double, dy As Double, dz As Double)
            MyBase.Translation(dx, dy, dz)
        End Sub

    End Class

    Public Class Rotation
        Inherits Transformation

        ''' <summary>Rotation by angle (radians) about an axis through the world origin.</summary>
        Public Sub New(angle As Double, axis As Vector3D)
            MyBase.Rotation(angle, axis)
        End Sub

    End Class

    Public Class Mirror
        Inherits Transformation

        Public Sub New(plane As Plane)
            MyBase.Mirror(plane)
        End Sub

    End Class

    ''' <summary>A rotation as a unit quaternion, made from an axis and an angle in degrees.</summary>
    Public Class Quaternion

        Friend ReadOnly X As Double
        Friend ReadOnly Y As Double
        Friend ReadOnly Z As Double
        Friend ReadOnly W As Double

        Public Sub New(axis As Vector3D, angleInDegrees As Double)
            Dim u As New Vector3D(axis.X, axis.Y, axis.Z)
            u.Normalize()
            Dim half As Double = angleInDegrees * Math.PI / 360.0
            Dim s As Double = Math.Sin(half)
            X = u.X * s
            Y = u.Y * s
            Z = u.Z * s
            W = Math.Cos(half)
        End Sub

    End Class

End Namespace
