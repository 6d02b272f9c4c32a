' Stand-in for devDept.Eyeshot, written from the program's callers (EdgeGrinding): the analytic curves Line, Circle, Arc, Ellipse and EllipticalArc.

Imports devDept.Geometry

Namespace devDept.Eyeshot.Entities

    ''' <summary>A straight segment. Its Vertices are { StartPoint, EndPoint }; the parameter runs over the length.</summary>
    Public Class Line
        Inherits Entity
        Implements ICurve

        Public Sub New()
            m_Vertices = New Point3D() {New Point3D(0, 0, 0), New Point3D(0, 0, 0)}
        End Sub

        Public Sub New(startPoint As Point3D, endPoint As Point3D)
            m_Vertices = New Point3D() {EntGeom.Copy(startPoint), EntGeom.Copy(endPoint)}
        End Sub

        Public Sub New(x1 As Double, y1 As Double, z1 As Double, x2 As Double, y2 As Double, z2 As Double)
            m_Vertices = New Point3D() {New Point3D(x1, y1, z1), New Point3D(x2, y2, z2)}
        End Sub

        ''' <summary>The segment from (x1, y1) to (x2, y2) in the plane's own coordinates.</summary>
        Public Sub New(plane As Plane, x1 As Double, y1 As Double, x2 As Double, y2 As Double)
            m_Vertices = New Point3D() {plane.PointAt(x1, y1), plane.PointAt(x2, y2)}
        End Sub

        Public Property StartPoint As Point3D Implements ICurve.StartPoint
            Get
                Return m_Vertices(0)
            End Get
            Set(value As Point3D)
                m_Vertices(0) = value
            End Set
        End Property

        Public Property EndPoint As Point3D Implements ICurve.EndPoint
            Get
                Return m_Vertices(m_Vertices.Length - 1)
            End Get
            Set(value As Point3D)
                m_Vertices(m_Vertices.Length - 1) = value
            End Set
        End Property

        Public ReadOnly Property MidPoint As Point3D
            Get
                Return EntGeom.Lerp(StartPoint, EndPoint, 0.5)
            End Get
        End Property

        Public Function Length() As Double Implements ICurve.Length
            Return EntGeom.Dist(StartPoint, EndPoint)
        End Function

        Public ReadOnly Property Domain As Interval Implements ICurve.Domain
            Get
                Return New Interval(0, Length())
            End Get
        End Property

        Public ReadOnly Property IsClosed As Boolean Implements ICurve.IsClosed
            Get
                Return False
            End Get
        End Property

        ''' <summary>The point at distance t from the start (t in Domain).</summary>
        Public Function PointAt(t As Double) As Point3D Implements ICurve.PointAt
            Dim l As Double = Length()
            If l = 0 Then Return EntGeom.Copy(StartPoint)
            Return EntGeom.Lerp(StartPoint, EndPoint, t / l)
        End Function

        ''' <summary>The unit direction from start to end.</summary>
        Public Function TangentAt(t As Double) As Vector3D Implements ICurve.TangentAt
            Return EntGeom.Unit(EntGeom.Vec(StartPoint, EndPoint))
        End Function

        Public Function IsPlanar(tolerance As Double, ByRef plane As Plane) As Boolean Implements ICurve.IsPlanar
            Return EntGeom.FitPlane(m_Vertices, tolerance, plane)
        End Function

        ''' <summary>Solid modelling: not available in the stand-in (Nothing).</summary>
        Public Function ExtrudeAsSolid(amount As Vector3D, tolerance As Double) As Solid Implements ICurve.ExtrudeAsSolid
            Return Nothing
        End Function

        Public Function GetPointsByLength(stepLength As Double) As Point3D() Implements ICurve.GetPointsByLength
            Return EntGeom.PointsByLength(m_Vertices, stepLength)
        End Function

        Public Sub Reverse() Implements ICurve.Reverse
            Array.Reverse(m_Vertices)
        End Sub

        Public Overrides Sub TransformBy(transformation As Transformation) Implements ICurve.TransformBy
            m_Vertices = EntGeom.TransformedPoints(m_Vertices, transformation)
        End Sub

        Public Shadows Function Clone() As Line
            Return DirectCast(CloneCore(), Line)
        End Function

        Protected Friend Overrides Function CloneCore() As Entity
            Dim c As New Line(StartPoint, EndPoint)
            CopyAttributesTo(c)
            Return c
        End Function

    End Class

    ''' <summary>
    ''' A full circle: centre = Plane.Origin, the point at parameter t (radians) is
    ''' Center + Radius·(cos t·AxisX + sin t·AxisY). Vertices are the chords made by Regen.
    ''' </summary>
    Public Class Circle
        Inherits PlanarEntity
        Implements ICurve

        Protected m_Radius As Double
        Protected m_T0 As Double = 0
        Protected m_T1 As Double = EntGeom.TwoPi
        Protected m_ChordalError As Double = EntGeom.DefaultChordalError

        Protected Sub New()
        End Sub

        Public Sub New(plane As Plane, center As Point3D, radius As Double)
            m_Plane = EntGeom.Frame(center, plane.AxisX, plane.AxisY)
            m_Radius = radius
        End Sub

        ''' <summary>A circle parallel to the XY plane.</summary>
        Public Sub New(center As Point3D, radius As Double)
            m_Plane = EntGeom.Frame(center, Vector3D.AxisX, Vector3D.AxisY)
            m_Radius = radius
        End Sub

        Public Overrides Property Plane As Plane
            Get
                Return m_Plane
            End Get
            Set(value As Plane)
                m_Plane = value
                m_Vertices = Nothing
            End Set
        End Property

        Public Property Center As Point3D
            Get
                Return m_Plane.Origin
            End Get
            Set(value As Point3D)
                m_Plane.Origin = EntGeom.Copy(value)
                m_Vertices = Nothing
            End Set
        End Property

        Public Property Radius As Double
            Get
                Return m_Radius
            End Get
            Set(value As Double)
                m_Radius = value
                m_Vertices = Nothing
            End Set
        End Property

        Public ReadOnly Property Diameter As Double
            Get
                Return 2.0 * m_Radius
            End Get
        End Property

        Public ReadOnly Property Domain As Interval Implements ICurve.Domain
            Get
                Return New Interval(m_T0, m_T1)
            End Get
        End Property

        Public ReadOnly Property StartPoint As Point3D Implements ICurve.StartPoint
            Get
                Return PointAt(m_T0)
            End Get
        End Property

        Public ReadOnly Property EndPoint As Point3D Implements ICurve.EndPoint
            Get
                Return PointAt(m_T1)
            End Get
        End Property

        Public Overridable ReadOnly Property IsClosed As Boolean Implements ICurve.IsClosed
            Get
                Return True
            End Get
        End Property

        Public Function Length() As Double Implements ICurve.Length
            Return Math.Abs(m_Radius) * (m_T1 - m_T0)
        End Function

        Public Function PointAt(t As Double) As Point3D Implements ICurve.PointAt
            Dim c As Double = m_Radius * Math.Cos(t), s As Double = m_Radius * Math.Sin(t)
            Dim o As Point3D = m_Plane.Origin, ax As Vector3D = m_Plane.AxisX, ay As Vector3D = m_Plane.AxisY
            Return New Point3D(o.X + c * ax.X + s * ay.X, o.Y + c * ax.Y + s * ay.Y, o.Z + c * ax.Z + s * ay.Z)
        End Function

        ''' <summary>Unit tangent in the direction of increasing parameter.</summary>
        Public Function TangentAt(t As Double) As Vector3D Implements ICurve.TangentAt
            Dim c As Double = Math.Cos(t), s As Double = Math.Sin(t)
            Dim ax As Vector3D = m_Plane.AxisX, ay As Vector3D = m_Plane.AxisY
            Return New Vector3D(-s * ax.X + c * ay.X, -s * ax.Y + c * ay.Y, -s * ax.Z + c * ay.Z)
        End Function

        Public Function IsPlanar(tolerance As Double, ByRef plane As Plane) As Boolean Implements ICurve.IsPlanar
            plane = m_Plane.Clone()
            Return True
        End Function

        ''' <summary>Solid modelling: not available in the stand-in (Nothing).</summary>
        Public Function ExtrudeAsSolid(amount As Vector3D, tolerance As Double) As Solid Implements ICurve.ExtrudeAsSolid
            Return Nothing
        End Function

        ''' <summary>Points every stepLength of arc length from the start; the end point is the last one.</summary>
        Public Function GetPointsByLength(stepLength As Double) As Point3D() Implements ICurve.GetPointsByLength
            Dim res As New List(Of Point3D)
            Dim l As Double = Length()
            res.Add(StartPoint)
            If stepLength > 0 AndAlso l > 0 AndAlso m_Radius <> 0 Then
                Dim s As Double = stepLength
                While s < l - stepLength * 0.000001
                    res.Add(PointAt(m_T0 + s / Math.Abs(m_Radius)))
                    s += stepLength
                End While
            End If
            res.Add(EndPoint)
            Return res.ToArray()
        End Function

        ''' <summary>Runs the curve the other way (the plane's AxisY and normal flip, the parameters change sign).</summary>
        Public Sub Reverse() Implements ICurve.Reverse
            Dim ay As Vector3D = m_Plane.AxisY
            m_Plane = EntGeom.Frame(m_Plane.Origin, m_Plane.AxisX, New Vector3D(-ay.X, -ay.Y, -ay.Z))
            Dim t0 As Double = m_T0
            m_T0 = -m_T1
            m_T1 = -t0
            m_Vertices = Nothing
        End Sub

        Public Overrides Property Vertices As Point3D()
            Get
                If m_Vertices Is Nothing Then Regen(m_ChordalError)
                Return m_Vertices
            End Get
            Set(value As Point3D())
                m_Vertices = value
            End Set
        End Property

        Public Overrides Sub Regen(chordalError As Double)
            If chordalError > 0 Then m_ChordalError = chordalError
            Dim n As Integer = EntGeom.ArcSegments(Math.Abs(m_Radius), m_T1 - m_T0, m_ChordalError)
            Dim pts(n) As Point3D
            For i As Integer = 0 To n
                pts(i) = PointAt(m_T0 + (m_T1 - m_T0) * i / n)
            Next
            m_Vertices = pts
        End Sub

        Public Overrides Sub TransformBy(transformation As Transformation) Implements ICurve.TransformBy
            m_Radius = m_Radius * EntGeom.ScaleAlong(m_Plane.AxisX, transformation)
            m_Plane = EntGeom.TransformedPlane(m_Plane, transformation)
            m_Vertices = Nothing
        End Sub

        Friend Overrides Function GetWireframe() As List(Of Point3D())
            Return New List(Of Point3D()) From {Vertices}
        End Function

        ''' <summary>The ends and the points where the curve is furthest along X, Y and Z (the exact box).</summary>
        Friend Overrides Function GetBoxPoints() As IEnumerable(Of Point3D)
            Return EntGeom.ConicBoxPoints(AddressOf PointAt, m_Plane, m_Radius, m_Radius, m_T0, m_T1)
        End Function

        Public Shadows Function Clone() As Circle
            Return DirectCast(CloneCore(), Circle)
        End Function

        Protected Friend Overrides Function CloneCore() As Entity
            Dim c As Circle = DirectCast(MemberwiseClone(), Circle)
            c.m_Plane = m_Plane.Clone()
            c.m_Vertices = Nothing
            CopyAttributesTo(c)
            Return c
        End Function

    End Class

    ''' <summary>
    ''' A circular arc: a Circle whose parameter runs from Domain.t0 to Domain.t1 (radians, t1 &gt; t0),
    ''' counter-clockwise about the plane's normal.
    ''' </summary>
    Public Class Arc
        Inherits Circle

        ''' <summary>The arc of the given radius about center, from startAngle to endAngle (radians, from the plane's AxisX, counter-clockwise).</summary>
        Public Sub New(plane As Plane, center As Point3D, radius As Double, startAngle As Double, endAngle As Double)
            m_Plane = EntGeom.Frame(center, plane.AxisX, plane.AxisY)
            m_Radius = radius
            SetAngles(startAngle, endAngle)
        End Sub

        ''' <summary>The arc about center from startPoint counter-clockwise (about the plane's normal) to the direction of endPoint; the points are projected on the plane.</summary>
        Public Sub New(plane As Plane, center As Point3D, startPoint As Point3D, endPoint As Point3D)
            Me.New(plane, plane.Project(center), plane.Project(startPoint), plane.Project(endPoint))
            ' Keep the centre's own height over the plane.
            Dim h As Double = EntGeom.Dot(EntGeom.Vec(plane.Origin, center), plane.AxisZ)
            m_Plane.Origin = EntGeom.Along(m_Plane.Origin, plane.AxisZ, h)
        End Sub

        ''' <summary>The same with centre, start and end in the plane's own coordinates.</summary>
        Public Sub New(plane As Plane, center As Point2D, startPoint As Point2D, endPoint As Point2D)
            m_Plane = EntGeom.Frame(plane.PointAt(center), plane.AxisX, plane.AxisY)
            m_Radius = Math.Sqrt((startPoint.X - center.X) ^ 2 + (startPoint.Y - center.Y) ^ 2)
            SetAngles(Math.Atan2(startPoint.Y - center.Y, startPoint.X - center.X),
                      Math.Atan2(endPoint.Y - center.Y, endPoint.X - center.X))
        End Sub

        ''' <summary>
        ''' The arc about center from startPoint counter-clockwise to the direction of endPoint. It turns
        ''' about the world axis (+Z, +X or +Y) square to the three points when they lie in such a plane,
        ''' otherwise about their own normal (then the arc is shorter than a half turn).
        ''' </summary>
        Public Sub New(center As Point3D, startPoint As Point3D, endPoint As Point3D)
            Dim n As Vector3D = EntGeom.Cross(EntGeom.Vec(center, startPoint), EntGeom.Vec(center, endPoint))
            Dim ln As Double = EntGeom.Norm(n)
            Dim normal As Vector3D
            If ln < 0.000000000001 * Math.Max(1.0, EntGeom.Dist(center, startPoint) ^ 2) Then
                normal = New Vector3D(0, 0, 1)
            Else
                n = EntGeom.Unit(n)
                If Math.Abs(n.Z) > 0.999999 Then
                    normal = New Vector3D(0, 0, 1)
                ElseIf Math.Abs(n.X) > 0.999999 Then
                    normal = New Vector3D(1, 0, 0)
                ElseIf Math.Abs(n.Y) > 0.999999 Then
                    normal = New Vector3D(0, 1, 0)
                Else
                    normal = n
                End If
            End If
            InitCenterStartEnd(center, startPoint, endPoint, normal)
        End Sub

        ''' <summary>The arc through three points, from first through second to third.</summary>
        Public Sub New(first As Point3D, second As Point3D, third As Point3D, throughPoints As Boolean)
            Dim a As Vector3D = EntGeom.Vec(first, second), b As Vector3D = EntGeom.Vec(first, third)
            Dim n As Vector3D = EntGeom.Cross(a, b)
            Dim nn As Double = EntGeom.Dot(n, n)
            If nn = 0 Then
                ' In line: no circle passes through them; keep a flat arc on the chord.
                m_Plane = EntGeom.Frame(EntGeom.Lerp(first, third, 0.5), Vector3D.AxisX, Vector3D.AxisY)
                m_Radius = EntGeom.Dist(first, third) / 2
                Dim tA As Double = Math.Atan2(first.Y - m_Plane.Origin.Y, first.X - m_Plane.Origin.X)
                SetAngles(tA, tA + Math.PI)
                Exit Sub
            End If
            ' Circumcentre: first + (|a|²(b×n) + |b|²(n×a)) / (2|n|²)
            Dim bxn As Vector3D = EntGeom.Cross(b, n), nxa As Vector3D = EntGeom.Cross(n, a)
            Dim aa As Double = EntGeom.Dot(a, a), bb As Double = EntGeom.Dot(b, b)
            Dim c As New Point3D(first.X + (aa * bxn.X + bb * nxa.X) / (2 * nn),
                                 first.Y + (aa * bxn.Y + bb * nxa.Y) / (2 * nn),
                                 first.Z + (aa * bxn.Z + bb * nxa.Z) / (2 * nn))
            ' Going first → second → third turns about n, so the arc is counter-clockwise about n.
            InitCenterStartEnd(c, first, third, EntGeom.Unit(n))
        End Sub

        Private Sub InitCenterStartEnd(center As Point3D, startPoint As Point3D, endPoint As Point3D, normal As Vector3D)
            Dim u As Vector3D = EntGeom.Vec(center, startPoint)
            ' Put the start direction into the plane square to the normal.
            Dim d As Double = EntGeom.Dot(u, normal)
            u = New Vector3D(u.X - d * normal.X, u.Y - d * normal.Y, u.Z - d * normal.Z)
            m_Radius = EntGeom.Norm(u)
            Dim ax As Vector3D
            If m_Radius = 0 Then
                ax = New Plane(center, normal).AxisX
            Else
                ax = EntGeom.Unit(u)
            End If
            Dim ay As Vector3D = EntGeom.Cross(normal, ax)
            m_Plane = EntGeom.Frame(center, ax, ay)
            Dim w As Vector3D = EntGeom.Vec(center, endPoint)
            SetAngles(0, Math.Atan2(EntGeom.Dot(w, m_Plane.AxisY), EntGeom.Dot(w, m_Plane.AxisX)))
        End Sub

        ''' <summary>Sets the domain; the end is moved by whole turns to lie above the start (at most one turn on).</summary>
        Private Sub SetAngles(startAngle As Double, endAngle As Double)
            Dim t1 As Double = endAngle
            While t1 <= startAngle + 0.000000000001
                t1 += EntGeom.TwoPi
            End While
            While t1 - startAngle > EntGeom.TwoPi + 0.000000000001
                t1 -= EntGeom.TwoPi
            End While
            m_T0 = startAngle
            m_T1 = t1
            m_Vertices = Nothing
        End Sub

        Public Overrides ReadOnly Property IsClosed As Boolean
            Get
                Return False
            End Get
        End Property

        ''' <summary>The swept angle in degrees.</summary>
        Public ReadOnly Property AngleInDegrees As Double
            Get
                Return (m_T1 - m_T0) * 180.0 / Math.PI
            End Get
        End Property

        Public ReadOnly Property MidPoint As Point3D
            Get
                Return PointAt((m_T0 + m_T1) / 2)
            End Get
        End Property

        Public Shadows Function Clone() As Arc
            Return DirectCast(CloneCore(), Arc)
        End Function

    End Class

    ''' <summary>
    ''' A full ellipse: the point at parameter t is Center + RadiusX·cos t·AxisX + RadiusY·sin t·AxisY
    ''' of its plane (whose origin is the centre).
    ''' </summary>
    Public Class Ellipse
        Inherits PlanarEntity
        Implements ICurve

        Protected m_RadiusX As Double
        Protected m_RadiusY As Double
        Protected m_T0 As Double = 0
        Protected m_T1 As Double = EntGeom.TwoPi
        Protected m_ChordalError As Double = EntGeom.DefaultChordalError

        Protected Sub New()
        End Sub

        Public Sub New(plane As Plane, center As Point3D, radiusX As Double, radiusY As Double)
            m_Plane = EntGeom.Frame(center, plane.AxisX, plane.AxisY)
            m_RadiusX = radiusX
            m_RadiusY = radiusY
        End Sub

        Public Overrides Property Plane As Plane
            Get
                Return m_Plane
            End Get
            Set(value As Plane)
                m_Plane = value
                m_Vertices = Nothing
            End Set
        End Property

        Public Property Center As Point3D
            Get
                Return m_Plane.Origin
            End Get
            Set(value As Point3D)
                m_Plane.Origin = EntGeom.Copy(value)
                m_Vertices = Nothing
            End Set
        End Property

        Public Property RadiusX As Double
            Get
                Return m_RadiusX
            End Get
            Set(value As Double)
                m_RadiusX = value
                m_Vertices = Nothing
            End Set
        End Property

        Public Property RadiusY As Double
            Get
                Return m_RadiusY
            End Get
            Set(value As Double)
                m_RadiusY = value
                m_Vertices = Nothing
            End Set
        End Property

        Public ReadOnly Property Domain As Interval Implements ICurve.Domain
            Get
                Return New Interval(m_T0, m_T1)
            End Get
        End Property

        Public ReadOnly Property StartPoint As Point3D Implements ICurve.StartPoint
            Get
                Return PointAt(m_T0)
            End Get
        End Property

        Public ReadOnly Property EndPoint As Point3D Implements ICurve.EndPoint
            Get
                Return PointAt(m_T1)
            End Get
        End Property

        Public Overridable ReadOnly Property IsClosed As Boolean Implements ICurve.IsClosed
            Get
                Return True
            End Get
        End Property

        Public Function PointAt(t As Double) As Point3D Implements ICurve.PointAt
            Dim c As Double = m_RadiusX * Math.Cos(t), s As Double = m_RadiusY * Math.Sin(t)
            Dim o As Point3D = m_Plane.Origin, ax As Vector3D = m_Plane.AxisX, ay As Vector3D = m_Plane.AxisY
            Return New Point3D(o.X + c * ax.X + s * ay.X, o.Y + c * ax.Y + s * ay.Y, o.Z + c * ax.Z + s * ay.Z)
        End Function

        Public Function TangentAt(t As Double) As Vector3D Implements ICurve.TangentAt
            Dim c As Double = m_RadiusY * Math.Cos(t), s As Double = -m_RadiusX * Math.Sin(t)
            Dim ax As Vector3D = m_Plane.AxisX, ay As Vector3D = m_Plane.AxisY
            Return EntGeom.Unit(New Vector3D(s * ax.X + c * ay.X, s * ax.Y + c * ay.Y, s * ax.Z + c * ay.Z))
        End Function

        ''' <summary>Arc length between two parameters (composite Simpson rule).</summary>
        Friend Function LengthBetween(t0 As Double, t1 As Double) As Double
            Dim n As Integer = 512
            Dim h As Double = (t1 - t0) / n
            Dim s As Double = Speed(t0) + Speed(t1)
            For i As Integer = 1 To n - 1
                s += If(i Mod 2 = 1, 4.0, 2.0) * Speed(t0 + i * h)
            Next
            Return Math.Abs(s * h / 3.0)
        End Function

        Private Function Speed(t As Double) As Double
            Dim a As Double = m_RadiusX * Math.Sin(t), b As Double = m_RadiusY * Math.Cos(t)
            Return Math.Sqrt(a * a + b * b)
        End Function

        Public Function Length() As Double Implements ICurve.Length
            Return LengthBetween(m_T0, m_T1)
        End Function

        Public Function IsPlanar(tolerance As Double, ByRef plane As Plane) As Boolean Implements ICurve.IsPlanar
            plane = m_Plane.Clone()
            Return True
        End Function

        ''' <summary>Solid modelling: not available in the stand-in (Nothing).</summary>
        Public Function ExtrudeAsSolid(amount As Vector3D, tolerance As Double) As Solid Implements ICurve.ExtrudeAsSolid
            Return Nothing
        End Function

        Public Function GetPointsByLength(stepLength As Double) As Point3D() Implements ICurve.GetPointsByLength
            Dim dense As New List(Of Point3D)
            Dim n As Integer = 4096
            For i As Integer = 0 To n
                dense.Add(PointAt(m_T0 + (m_T1 - m_T0) * i / n))
            Next
            Return EntGeom.PointsByLength(dense, stepLength)
        End Function

        Public Sub Reverse() Implements ICurve.Reverse
            Dim ay As Vector3D = m_Plane.AxisY
            m_Plane = EntGeom.Frame(m_Plane.Origin, m_Plane.AxisX, New Vector3D(-ay.X, -ay.Y, -ay.Z))
            Dim t0 As Double = m_T0
            m_T0 = -m_T1
            m_T1 = -t0
            m_Vertices = Nothing
        End Sub

        Public Overrides Property Vertices As Point3D()
            Get
                If m_Vertices Is Nothing Then Regen(m_ChordalError)
                Return m_Vertices
            End Get
            Set(value As Point3D())
                m_Vertices = value
            End Set
        End Property

        Public Overrides Sub Regen(chordalError As Double)
            If chordalError > 0 Then m_ChordalError = chordalError
            ' The sharpest bend of an ellipse has the radius b²/a; chords sized for it hold everywhere.
            Dim a As Double = Math.Max(Math.Abs(m_RadiusX), Math.Abs(m_RadiusY))
            Dim b As Double = Math.Min(Math.Abs(m_RadiusX), Math.Abs(m_RadiusY))
            Dim r As Double = If(a > 0, Math.Max(b * b / a, b * 0.25), 0)
            Dim n As Integer = EntGeom.ArcSegments(r, m_T1 - m_T0, m_ChordalError)
            Dim pts(n) As Point3D
            For i As Integer = 0 To n
                pts(i) = PointAt(m_T0 + (m_T1 - m_T0) * i / n)
            Next
            m_Vertices = pts
        End Sub

        Public Overrides Sub TransformBy(transformation As Transformation) Implements ICurve.TransformBy
            m_RadiusX = m_RadiusX * EntGeom.ScaleAlong(m_Plane.AxisX, transformation)
            m_RadiusY = m_RadiusY * EntGeom.ScaleAlong(m_Plane.AxisY, transformation)
            m_Plane = EntGeom.TransformedPlane(m_Plane, transformation)
            m_Vertices = Nothing
        End Sub

        Friend Overrides Function GetWireframe() As List(Of Point3D())
            Return New List(Of Point3D()) From {Vertices}
        End Function

        ''' <summary>The ends and the points where the curve is furthest along X, Y and Z (the exact box).</summary>
        Friend Overrides Function GetBoxPoints() As IEnumerable(Of Point3D)
            Return EntGeom.ConicBoxPoints(AddressOf PointAt, m_Plane, m_RadiusX, m_RadiusY, m_T0, m_T1)
        End Function

        Protected Friend Overrides Function CloneCore() As Entity
            Dim c As Ellipse = DirectCast(MemberwiseClone(), Ellipse)
            c.m_Plane = m_Plane.Clone()
            c.m_Vertices = Nothing
            CopyAttributesTo(c)
            Return c
        End Function

    End Class

    ''' <summary>A part of an ellipse, from Domain.t0 to Domain.t1 (parametric angles, radians).</summary>
    Public Class EllipticalArc
        Inherits Ellipse

        ''' <summary>
        ''' The part between the parametric angles startAngle and endAngle (radians from the plane's AxisX);
        ''' the arc covers the angles between the two whichever is larger (a negative span runs clockwise).
        ''' </summary>
        Public Sub New(plane As Plane, center As Point3D, radiusX As Double, radiusY As Double, startAngle As Double, endAngle As Double, sense As Boolean)
            MyBase.New(plane, center, radiusX, radiusY)
            If endAngle < startAngle Then
                ' Run from startAngle clockwise: the same points as counter-clockwise about the flipped normal.
                FlipFrame()
                m_T0 = -startAngle
                m_T1 = -endAngle
            Else
                m_T0 = startAngle
                m_T1 = endAngle
            End If
        End Sub

        ''' <summary>
        ''' The part from the direction of startPoint to the direction of endPoint (seen from the centre),
        ''' counter-clockwise about the plane's normal when sense is True, clockwise when False.
        ''' </summary>
        Public Sub New(plane As Plane, center As Point3D, radiusX As Double, radiusY As Double, startPoint As Point3D, endPoint As Point3D, sense As Boolean)
            MyBase.New(plane, center, radiusX, radiusY)
            If Not sense Then FlipFrame()
            Dim a0 As Double = ParamOf(startPoint), a1 As Double = ParamOf(endPoint)
            While a1 <= a0 + 0.000000000001
                a1 += EntGeom.TwoPi
            End While
            m_T0 = a0
            m_T1 = a1
        End Sub

        Private Sub FlipFrame()
            Dim ay As Vector3D = m_Plane.AxisY
            m_Plane = EntGeom.Frame(m_Plane.Origin, m_Plane.AxisX, New Vector3D(-ay.X, -ay.Y, -ay.Z))
        End Sub

        ''' <summary>The parametric angle of the ellipse point in the direction of p.</summary>
        Private Function ParamOf(p As Point3D) As Double
            Dim w As Vector3D = EntGeom.Vec(m_Plane.Origin, p)
            Dim u As Double = EntGeom.Dot(w, m_Plane.AxisX), v As Double = EntGeom.Dot(w, m_Plane.AxisY)
            If m_RadiusX = 0 OrElse m_RadiusY = 0 Then Return Math.Atan2(v, u)
            Return Math.Atan2(v / m_RadiusY, u / m_RadiusX)
        End Function

        Public Overrides ReadOnly Property IsClosed As Boolean
            Get
                Return False
            End Get
        End Property

    End Class

End Namespace
