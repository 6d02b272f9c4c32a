' Stand-in for devDept.Eyeshot, written from the program's callers (points and vectors of devDept.Geometry).

Namespace devDept.Geometry

    ''' <summary>A point in the plane (also the base of Point3D, so 3D points pass where 2D ones are asked for).</summary>
    Public Class Point2D

        Public X As Double
        Public Y As Double

        Public Sub New()
        End Sub

        Public Sub New(x As Double, y As Double)
            Me.X = x
            Me.Y = y
        End Sub

        Public Shared Function Distance(p1 As Point2D, p2 As Point2D) As Double
            Dim dx As Double = p2.X - p1.X
            Dim dy As Double = p2.Y - p1.Y
            Return Math.Sqrt(dx * dx + dy * dy)
        End Function

        Public Function DistanceTo(other As Point2D) As Double
            Return Distance(Me, other)
        End Function

        ''' <summary>Distance in the XY plane to the nearest point of the segment (ends included).</summary>
        Public Function DistanceTo(segment As Segment2D) As Double
            Dim t As Double = segment.ClosestPointTo(Me)
            If t < 0 Then t = 0
            If t > 1 Then t = 1
            Return Distance(Me, segment.PointAt(t))
        End Function

        Public Overrides Function ToString() As String
            Return X.ToString() & ", " & Y.ToString()
        End Function

        Public Shared Operator =(p1 As Point2D, p2 As Point2D) As Boolean
            If p1 Is Nothing OrElse p2 Is Nothing Then Return p1 Is Nothing AndAlso p2 Is Nothing
            Return p1.X = p2.X AndAlso p1.Y = p2.Y
        End Operator

        Public Shared Operator <>(p1 As Point2D, p2 As Point2D) As Boolean
            Return Not (p1 = p2)
        End Operator

    End Class

    ''' <summary>A point in space.</summary>
    Public Class Point3D
        Inherits Point2D

        Public Z As Double

        Public Sub New()
        End Sub

        Public Sub New(x As Double, y As Double)
            MyBase.New(x, y)
        End Sub

        Public Sub New(x As Double, y As Double, z As Double)
            MyBase.New(x, y)
            Me.Z = z
        End Sub

        ''' <summary>A point with every coordinate at Double.MaxValue (start value of a running minimum).</summary>
        Public Shared ReadOnly Property MaxValue As Point3D
            Get
                Return New Point3D(Double.MaxValue, Double.MaxValue, Double.MaxValue)
            End Get
        End Property

        ''' <summary>A point with every coordinate at Double.MinValue (start value of a running maximum).</summary>
        Public Shared ReadOnly Property MinValue As Point3D
            Get
                Return New Point3D(Double.MinValue, Double.MinValue, Double.MinValue)
            End Get
        End Property

        Public Overridable Function Clone() As Point3D
            Return New Point3D(X, Y, Z)
        End Function

        Public Overloads Function DistanceTo(other As Point3D) As Double
            Dim dx As Double = other.X - X
            Dim dy As Double = other.Y - Y
            Dim dz As Double = other.Z - Z
            Return Math.Sqrt(dx * dx + dy * dy + dz * dz)
        End Function

        ''' <summary>Angle (radians) of this point seen from the origin above the XY plane.</summary>
        Public ReadOnly Property AngleFromXY As Double
            Get
                Return Math.Atan2(Z, Math.Sqrt(X * X + Y * Y))
            End Get
        End Property

        ''' <summary>Foot of the perpendicular from this point on the line through the segment.</summary>
        Public Function ProjectTo(segment As Segment3D) As Point3D
            Dim a As Point3D = segment.P0
            Dim b As Point3D = segment.P1
            Dim dx As Double = b.X - a.X, dy As Double = b.Y - a.Y, dz As Double = b.Z - a.Z
            Dim len2 As Double = dx * dx + dy * dy + dz * dz
            If len2 = 0 Then Return New Point3D(a.X, a.Y, a.Z)
            Dim t As Double = ((X - a.X) * dx + (Y - a.Y) * dy + (Z - a.Z) * dz) / len2
            Return New Point3D(a.X + t * dx, a.Y + t * dy, a.Z + t * dz)
        End Function

        ''' <summary>Moves this point by the transformation (in place).</summary>
        Public Overridable Sub TransformBy(transformation As Transformation)
            Dim m As Double(,) = transformation.Matrix
            Dim x0 As Double = X, y0 As Double = Y, z0 As Double = Z
            Dim nx As Double = m(0, 0) * x0 + m(0, 1) * y0 + m(0, 2) * z0 + m(0, 3)
            Dim ny As Double = m(1, 0) * x0 + m(1, 1) * y0 + m(1, 2) * z0 + m(1, 3)
            Dim nz As Double = m(2, 0) * x0 + m(2, 1) * y0 + m(2, 2) * z0 + m(2, 3)
            Dim w As Double = m(3, 0) * x0 + m(3, 1) * y0 + m(3, 2) * z0 + m(3, 3)
            If w <> 0 AndAlso w <> 1 Then
                nx /= w : ny /= w : nz /= w
            End If
            X = nx : Y = ny : Z = nz
        End Sub

        Public Overrides Function ToString() As String
            Return X.ToString() & ", " & Y.ToString() & ", " & Z.ToString()
        End Function

        Public Overloads Shared Operator =(p1 As Point3D, p2 As Point3D) As Boolean
            If p1 Is Nothing OrElse p2 Is Nothing Then Return p1 Is Nothing AndAlso p2 Is Nothing
            Return p1.X = p2.X AndAlso p1.Y = p2.Y AndAlso p1.Z = p2.Z
        End Operator

        Public Overloads Shared Operator <>(p1 As Point3D, p2 As Point3D) As Boolean
            Return Not (p1 = p2)
        End Operator

        Public Shared Operator +(p1 As Point3D, p2 As Point3D) As Point3D
            Return New Point3D(p1.X + p2.X, p1.Y + p2.Y, p1.Z + p2.Z)
        End Operator

        ''' <summary>Point minus point is the vector from p2 to p1.</summary>
        Public Shared Operator -(p1 As Point3D, p2 As Point3D) As Vector3D
            Return New Vector3D(p1.X - p2.X, p1.Y - p2.Y, p1.Z - p2.Z)
        End Operator

        ''' <summary>Point minus vector is a point.</summary>
        Public Shared Operator -(p As Point3D, v As Vector3D) As Point3D
            Return New Point3D(p.X - v.X, p.Y - v.Y, p.Z - v.Z)
        End Operator

        Public Shared Operator *(p As Point3D, d As Double) As Point3D
            Return New Point3D(p.X * d, p.Y * d, p.Z * d)
        End Operator

        Public Shared Operator *(d As Double, p As Point3D) As Point3D
            Return New Point3D(p.X * d, p.Y * d, p.Z * d)
        End Operator

        Public Shared Operator /(p As Point3D, d As Double) As Point3D
            Return New Point3D(p.X / d, p.Y / d, p.Z / d)
        End Operator

    End Class

    ''' <summary>A homogeneous point (also a plane equation a, b, c, d as X, Y, Z, W).</summary>
    Public Class Point4D
        Inherits Point3D

        Public Property W As Double

        Public Sub New()
        End Sub

        Public Sub New(x As Double, y As Double, z As Double, w As Double)
            MyBase.New(x, y, z)
            Me.W = w
        End Sub

        Public Overrides Function Clone() As Point3D
            Return New Point4D(X, Y, Z, W)
        End Function

        Public Overloads Shared Operator =(p1 As Point4D, p2 As Point4D) As Boolean
            If p1 Is Nothing OrElse p2 Is Nothing Then Return p1 Is Nothing AndAlso p2 Is Nothing
            Return p1.X = p2.X AndAlso p1.Y = p2.Y AndAlso p1.Z = p2.Z AndAlso p1.W = p2.W
        End Operator

        Public Overloads Shared Operator <>(p1 As Point4D, p2 As Point4D) As Boolean
            Return Not (p1 = p2)
        End Operator

        Public Overrides Function ToString() As String
            Return MyBase.ToString() & ", " & W.ToString()
        End Function

    End Class

    ''' <summary>A vector in the plane.</summary>
    Public Class Vector2D
        Inherits Point2D

        Public Sub New()
        End Sub

        Public Sub New(x As Double, y As Double)
            MyBase.New(x, y)
        End Sub

        ''' <summary>The vector from p1 to p2 (only X and Y are used).</summary>
        Public Sub New(p1 As Point2D, p2 As Point2D)
            MyBase.New(p2.X - p1.X, p2.Y - p1.Y)
        End Sub

        ''' <summary>
        ''' Length is Friend in this stub, so it is visible only inside this assembly; in Eyeshot,
        ''' Vector2D.Length is a public property.
        ''' </summary>
        Friend ReadOnly Property Length As Double
            Get
                Return Math.Sqrt(X * X + Y * Y)
            End Get
        End Property

        Public Sub Normalize()
            Dim l As Double = Length
            If l = 0 Then Exit Sub
            X /= l
            Y /= l
        End Sub

        ''' <summary>Angle (radians, -PI..PI) that turns v1 onto v2; positive counter-clockwise.</summary>
        Public Shared Function SignedAngleBetween(v1 As Vector2D, v2 As Vector2D) As Double
            Dim cross As Double = v1.X * v2.Y - v1.Y * v2.X
            Dim dot As Double = v1.X * v2.X + v1.Y * v2.Y
            Return Math.Atan2(cross, dot)
        End Function

    End Class

    ''' <summary>A vector in space. TransformBy ignores the translation part of a transformation.</summary>
    Public Class Vector3D
        Inherits Point3D

        Public Sub New()
        End Sub

        Public Sub New(x As Double, y As Double)
            MyBase.New(x, y, 0)
        End Sub

        Public Sub New(x As Double, y As Double, z As Double)
            MyBase.New(x, y, z)
        End Sub

        ''' <summary>The vector from p1 to p2.</summary>
        Public Sub New(p1 As Point3D, p2 As Point3D)
            MyBase.New(p2.X - p1.X, p2.Y - p1.Y, p2.Z - p1.Z)
        End Sub

        Public Shared ReadOnly Property AxisX As Vector3D
            Get
                Return New Vector3D(1, 0, 0)
            End Get
        End Property

        Public Shared ReadOnly Property AxisY As Vector3D
            Get
                Return New Vector3D(0, 1, 0)
            End Get
        End Property

        Public Shared ReadOnly Property AxisZ As Vector3D
            Get
                Return New Vector3D(0, 0, 1)
            End Get
        End Property

        ''' <summary>
        ''' Length is Friend in this stub, unlike Eyeshot, where Vector3D.Length is a public
        ''' property that code outside the assembly can read.
        ''' </summary>
        Friend ReadOnly Property Length As Double
            Get
                Return Math.Sqrt(X * X + Y * Y + Z * Z)
            End Get
        End Property

        Public Sub Normalize()
            Dim l As Double = Length
            If l = 0 Then Exit Sub
            X /= l
            Y /= l
            Z /= l
        End Sub

        Public Shared Function Cross(v1 As Vector3D, v2 As Vector3D) As Vector3D
            Return New Vector3D(v1.Y * v2.Z - v1.Z * v2.Y,
                                v1.Z * v2.X - v1.X * v2.Z,
                                v1.X * v2.Y - v1.Y * v2.X)
        End Function

        ''' <summary>
        ''' Dot is Friend in this stub, unlike Eyeshot, where Vector3D.Dot(v1, v2) is a public
        ''' shared method.
        ''' </summary>
        Friend Shared Function Dot(v1 As Vector3D, v2 As Vector3D) As Double
            Return v1.X * v2.X + v1.Y * v2.Y + v1.Z * v2.Z
        End Function

        ''' <summary>p1 - p2 as a vector.</summary>
        Public Shared Function Subtract(p1 As Point3D, p2 As Point3D) As Vector3D
            Return New Vector3D(p1.X - p2.X, p1.Y - p2.Y, p1.Z - p2.Z)
        End Function

        Public Overrides Function Clone() As Point3D
            Return New Vector3D(X, Y, Z)
        End Function

        ''' <summary>Turns/scales this vector in place; translation does not move a vector.</summary>
        Public Overrides Sub TransformBy(transformation As Transformation)
            Dim m As Double(,) = transformation.Matrix
            Dim x0 As Double = X, y0 As Double = Y, z0 As Double = Z
            X = m(0, 0) * x0 + m(0, 1) * y0 + m(0, 2) * z0
            Y = m(1, 0) * x0 + m(1, 1) * y0 + m(1, 2) * z0
            Z = m(2, 0) * x0 + m(2, 1) * y0 + m(2, 2) * z0
        End Sub

        Friend Function Normalized() As Vector3D
            Dim v As New Vector3D(X, Y, Z)
            v.Normalize()
            Return v
        End Function

        Public Overloads Shared Operator +(v1 As Vector3D, v2 As Vector3D) As Vector3D
            Return New Vector3D(v1.X + v2.X, v1.Y + v2.Y, v1.Z + v2.Z)
        End Operator

        Public Overloads Shared Operator -(v1 As Vector3D, v2 As Vector3D) As Vector3D
            Return New Vector3D(v1.X - v2.X, v1.Y - v2.Y, v1.Z - v2.Z)
        End Operator

        Public Overloads Shared Operator -(v As Vector3D) As Vector3D
            Return New Vector3D(-v.X, -v.Y, -v.Z)
        End Operator

        Public Overloads Shared Operator *(v As Vector3D, d As Double) As Vector3D
            Return New Vector3D(v.X * d, v.Y * d, v.Z * d)
        End Operator

        Public Overloads Shared Operator *(d As Double, v As Vector3D) As Vector3D
            Return New Vector3D(v.X * d, v.Y * d, v.Z * d)
        End Operator

        Public Overloads Shared Operator /(v As Vector3D, d As Double) As Vector3D
            Return New Vector3D(v.X / d, v.Y / d, v.Z / d)
        End Operator

    End Class

End Namespace
