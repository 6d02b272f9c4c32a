' Stand-in for devDept.Eyeshot, written from the program's callers (the Plane of devDept.Geometry).

Namespace devDept.Geometry

    ''' <summary>
    ''' A plane as a frame: Origin and the unit axes AxisX, AxisY (in the plane) and AxisZ (the normal).
    ''' Plane.XY/YZ/ZX return a new plane on every call, so callers may change what they get.
    ''' </summary>
    Public Class Plane

        Private _origin As Point3D
        Private _axisX As Vector3D
        Private _axisY As Vector3D
        Private _axisZ As Vector3D

        ''' <summary>The XY plane through the world origin.</summary>
        Public Sub New()
            SetFrame(New Point3D(0, 0, 0), Vector3D.AxisX, Vector3D.AxisY, Vector3D.AxisZ)
        End Sub

        ''' <summary>The plane through the world origin with the given normal.</summary>
        Public Sub New(normal As Vector3D)
            Me.New(New Point3D(0, 0, 0), normal)
        End Sub

        ''' <summary>The plane through origin with the given normal; the X axis follows the arbitrary-axis rule.</summary>
        Public Sub New(origin As Point3D, normal As Vector3D)
            Dim n As New Vector3D(normal.X, normal.Y, normal.Z)
            n.Normalize()
            Dim ax As Vector3D
            If Math.Abs(n.X) < 1.0 / 64.0 AndAlso Math.Abs(n.Y) < 1.0 / 64.0 Then
                ax = Vector3D.Cross(Vector3D.AxisY, n)
            Else
                ax = Vector3D.Cross(Vector3D.AxisZ, n)
            End If
            ax.Normalize()
            Dim ay As Vector3D = Vector3D.Cross(n, ax)
            ay.Normalize()
            SetFrame(origin, ax, ay, n)
        End Sub

        ''' <summary>The plane through origin spanned by xAxis and yAxis (yAxis is made square to xAxis).</summary>
        Public Sub New(origin As Point3D, xAxis As Vector3D, yAxis As Vector3D)
            Dim ax As New Vector3D(xAxis.X, xAxis.Y, xAxis.Z)
            ax.Normalize()
            Dim az As Vector3D = Vector3D.Cross(ax, yAxis)
            az.Normalize()
            Dim ay As Vector3D = Vector3D.Cross(az, ax)
            ay.Normalize()
            SetFrame(origin, ax, ay, az)
        End Sub

        ''' <summary>The plane through three points: origin p0, X axis towards p1, p2 on the positive Y side.</summary>
        Public Sub New(p0 As Point3D, p1 As Point3D, p2 As Point3D)
            CreateFromPoints(p0, p1, p2)
        End Sub

        Private Sub SetFrame(origin As Point3D, ax As Vector3D, ay As Vector3D, az As Vector3D)
            _origin = New Point3D(origin.X, origin.Y, origin.Z)
            _axisX = ax
            _axisY = ay
            _axisZ = az
        End Sub

        ''' <summary>Resets this plane to the one through three points (invalid when they are in line).</summary>
        Public Sub CreateFromPoints(p0 As Point3D, p1 As Point3D, p2 As Point3D)
            Dim u As New Vector3D(p0, p1)
            Dim v As New Vector3D(p0, p2)
            Dim n As Vector3D = Vector3D.Cross(u, v)
            u.Normalize()
            n.Normalize()
            Dim ay As Vector3D = Vector3D.Cross(n, u)
            ay.Normalize()
            SetFrame(p0, u, ay, n)
        End Sub

        Public Shared ReadOnly Property XY As Plane
            Get
                Return New Plane(New Point3D(0, 0, 0), Vector3D.AxisX, Vector3D.AxisY)
            End Get
        End Property

        Public Shared ReadOnly Property YZ As Plane
            Get
                Return New Plane(New Point3D(0, 0, 0), Vector3D.AxisY, Vector3D.AxisZ)
            End Get
        End Property

        Public Shared ReadOnly Property ZX As Plane
            Get
                Return New Plane(New Point3D(0, 0, 0), Vector3D.AxisZ, Vector3D.AxisX)
            End Get
        End Property

        Public Property Origin As Point3D
            Get
                Return _origin
            End Get
            Set(value As Point3D)
                _origin = value
            End Set
        End Property

        Public ReadOnly Property AxisX As Vector3D
            Get
                Return _axisX
            End Get
        End Property

        Public ReadOnly Property AxisY As Vector3D
            Get
                Return _axisY
            End Get
        End Property

        ''' <summary>The unit normal.</summary>
        Public ReadOnly Property AxisZ As Vector3D
            Get
                Return _axisZ
            End Get
        End Property

        ''' <summary>a, b, c, d of a·x + b·y + c·z + d = 0 as X, Y, Z, W (a, b, c = the unit normal).</summary>
        Public ReadOnly Property Equation As Point4D
            Get
                Dim n As Vector3D = _axisZ
                Return New Point4D(n.X, n.Y, n.Z, -(n.X * _origin.X + n.Y * _origin.Y + n.Z * _origin.Z))
            End Get
        End Property

        ''' <summary>False when the axes could not be made (e.g. from three points in line).</summary>
        Public Function IsValid() As Boolean
            If _origin Is Nothing OrElse _axisX Is Nothing OrElse _axisY Is Nothing OrElse _axisZ Is Nothing Then Return False
            For Each v As Vector3D In New Vector3D() {_axisX, _axisY, _axisZ}
                If Double.IsNaN(v.X) OrElse Double.IsNaN(v.Y) OrElse Double.IsNaN(v.Z) Then Return False
                If Math.Abs(v.Length - 1.0) > 0.000001 Then Return False
            Next
            Return True
        End Function

        Public Function Clone() As Plane
            Dim p As New Plane()
            p.SetFrame(_origin,
                       New Vector3D(_axisX.X, _axisX.Y, _axisX.Z),
                       New Vector3D(_axisY.X, _axisY.Y, _axisY.Z),
                       New Vector3D(_axisZ.X, _axisZ.Y, _axisZ.Z))
            Return p
        End Function

        ''' <summary>Plane coordinates (along AxisX, AxisY) of the foot of the point on the plane.</summary>
        Public Function Project(p As Point3D) As Point2D
            Dim dx As Double = p.X - _origin.X, dy As Double = p.Y - _origin.Y, dz As Double = p.Z - _origin.Z
            Return New Point2D(dx * _axisX.X + dy * _axisX.Y + dz * _axisX.Z,
                               dx * _axisY.X + dy * _axisY.Y + dz * _axisY.Z)
        End Function

        ''' <summary>The world point at plane coordinates (u, v).</summary>
        Public Function PointAt(uv As Point2D) As Point3D
            Return PointAt(uv.X, uv.Y)
        End Function

        Friend Function PointAt(u As Double, v As Double) As Point3D
            Return New Point3D(_origin.X + u * _axisX.X + v * _axisY.X,
                               _origin.Y + u * _axisX.Y + v * _axisY.Y,
                               _origin.Z + u * _axisX.Z + v * _axisY.Z)
        End Function

        ''' <summary>Signed distance of a point from the plane (positive on the AxisZ side).</summary>
        Friend Function DistanceTo(p As Point3D) As Double
            Return (p.X - _origin.X) * _axisZ.X + (p.Y - _origin.Y) * _axisZ.Y + (p.Z - _origin.Z) * _axisZ.Z
        End Function

        ''' <summary>Turns the axes by angle (radians) about axis through the plane origin.</summary>
        Public Sub Rotate(angle As Double, axis As Vector3D)
            Dim t As New Transformation()
            t.Rotation(angle, axis, _origin)
            TransformBy(t)
        End Sub

        Public Sub TransformBy(transformation As Transformation)
            Dim o As Point3D = _origin.Clone()
            o.TransformBy(transformation)
            Dim ax As New Vector3D(_axisX.X, _axisX.Y, _axisX.Z)
            Dim ay As New Vector3D(_axisY.X, _axisY.Y, _axisY.Z)
            ax.TransformBy(transformation)
            ay.TransformBy(transformation)
            ax.Normalize()
            Dim az As Vector3D = Vector3D.Cross(ax, ay)
            az.Normalize()
            ay = Vector3D.Cross(az, ax)
            ay.Normalize()
            SetFrame(o, ax, ay, az)
        End Sub

        Public Shared Operator =(p1 As Plane, p2 As Plane) As Boolean
            If p1 Is Nothing OrElse p2 Is Nothing Then Return p1 Is Nothing AndAlso p2 Is Nothing
            Return p1._origin = p2._origin AndAlso p1._axisX = p2._axisX AndAlso
                   p1._axisY = p2._axisY AndAlso p1._axisZ = p2._axisZ
        End Operator

        Public Shared Operator <>(p1 As Plane, p2 As Plane) As Boolean
            Return Not (p1 = p2)
        End Operator

    End Class

End Namespace
