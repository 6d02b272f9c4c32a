' Stand-in for devDept.Eyeshot, written from the program's callers (EdgeGrinding): polylines (LinearPath), chains of curves (CompositeCurve) and NURBS curves (Curve).

Imports devDept.Geometry

Namespace devDept.Eyeshot.Entities

    ''' <summary>A polyline through its Vertices (closed when the last vertex repeats the first). The parameter runs over the length.</summary>
    Public Class LinearPath
        Inherits Entity
        Implements ICurve

        Public Sub New()
            m_Vertices = New Point3D() {}
        End Sub

        ''' <summary>A polyline through the points (an array itself becomes Vertices).</summary>
        Public Sub New(points As IEnumerable(Of Point3D))
            If points Is Nothing Then
                m_Vertices = New Point3D() {}
            ElseIf TypeOf points Is Point3D() Then
                m_Vertices = DirectCast(points, Point3D())
            Else
                m_Vertices = points.ToArray()
            End If
        End Sub

        Public Overrides Property Vertices As Point3D()
            Get
                Return m_Vertices
            End Get
            Set(value As Point3D())
                m_Vertices = If(value, New Point3D() {})
            End Set
        End Property

        Public ReadOnly Property StartPoint As Point3D Implements ICurve.StartPoint
            Get
                If m_Vertices.Length = 0 Then Return Nothing
                Return m_Vertices(0)
            End Get
        End Property

        Public ReadOnly Property EndPoint As Point3D Implements ICurve.EndPoint
            Get
                If m_Vertices.Length = 0 Then Return Nothing
                Return m_Vertices(m_Vertices.Length - 1)
            End Get
        End Property

        Public ReadOnly Property IsClosed As Boolean Implements ICurve.IsClosed
            Get
                If m_Vertices.Length < 3 Then Return False
                Return EntGeom.Dist(m_Vertices(0), m_Vertices(m_Vertices.Length - 1)) <= 0.000000001
            End Get
        End Property

        Public Function Length() As Double Implements ICurve.Length
            Return EntGeom.PolyLength(m_Vertices)
        End Function

        Public ReadOnly Property Domain As Interval Implements ICurve.Domain
            Get
                Return New Interval(0, Length())
            End Get
        End Property

        ''' <summary>The point at distance t along the path.</summary>
        Public Function PointAt(t As Double) As Point3D Implements ICurve.PointAt
            Return EntGeom.PointAtLength(m_Vertices, t)
        End Function

        Public Function TangentAt(t As Double) As Vector3D Implements ICurve.TangentAt
            Return EntGeom.TangentAtLength(m_Vertices, t)
        End Function

        Public Function IsPlanar(tolerance As Double, ByRef plane As Plane) As Boolean Implements ICurve.IsPlanar
            Return EntGeom.FitPlane(m_Vertices, tolerance, plane)
        End Function

        ''' <summary>True when every vertex lies within tolerance of the plane.</summary>
        Public Function IsInPlane(plane As Plane, tolerance As Double) As Boolean
            If plane Is Nothing Then Return False
            For Each q As Point3D In m_Vertices
                If q Is Nothing Then Continue For
                If Math.Abs(EntGeom.Dot(EntGeom.Vec(plane.Origin, q), plane.AxisZ)) > tolerance Then Return False
            Next
            Return True
        End Function

        ''' <summary>Solid modelling: not available in the stand-in (Nothing).</summary>
        Public Function ExtrudeAsSolid(amount As Vector3D, tolerance As Double) As Solid Implements ICurve.ExtrudeAsSolid
            ' Every input gives Nothing here, so callers never receive a solid from this stub;
            ' Eyeshot's ExtrudeAsSolid builds a Solid from a closed planar curve.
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

        Public Shadows Function Clone() As LinearPath
            Return DirectCast(CloneCore(), LinearPath)
        End Function

        Protected Friend Overrides Function CloneCore() As Entity
            Dim c As New LinearPath(EntGeom.CopyAll(m_Vertices))
            CopyAttributesTo(c)
            Return c
        End Function

    End Class

    ''' <summary>
    ''' A chain of curves (CurveList) run one after the other. Its parameter is the length along the chain;
    ''' Vertices are the chords of all its curves joined.
    ''' </summary>
    Public Class CompositeCurve
        Inherits Entity
        Implements ICurve

        Private m_CurveList As New List(Of ICurve)
        Private m_ChordalError As Double = EntGeom.DefaultChordalError

        Public Sub New()
        End Sub

        Public Sub New(curves As IEnumerable(Of ICurve))
            If curves IsNot Nothing Then
                For Each c As ICurve In curves
                    If c IsNot Nothing Then m_CurveList.Add(c)
                Next
            End If
        End Sub

        Public Sub New(ParamArray curves As ICurve())
            Me.New(DirectCast(curves, IEnumerable(Of ICurve)))
        End Sub

        Public Property CurveList As List(Of ICurve)
            Get
                Return m_CurveList
            End Get
            Set(value As List(Of ICurve))
                m_CurveList = If(value, New List(Of ICurve))
                m_Vertices = Nothing
            End Set
        End Property

        Public ReadOnly Property StartPoint As Point3D Implements ICurve.StartPoint
            Get
                If m_CurveList.Count = 0 Then Return Nothing
                Return m_CurveList(0).StartPoint
            End Get
        End Property

        Public ReadOnly Property EndPoint As Point3D Implements ICurve.EndPoint
            Get
                If m_CurveList.Count = 0 Then Return Nothing
                Return m_CurveList(m_CurveList.Count - 1).EndPoint
            End Get
        End Property

        Public ReadOnly Property IsClosed As Boolean Implements ICurve.IsClosed
            Get
                If m_CurveList.Count = 0 Then Return False
                If m_CurveList.Count = 1 Then Return m_CurveList(0).IsClosed
                Return EntGeom.Dist(StartPoint, EndPoint) <= 0.000001
            End Get
        End Property

        Public Function Length() As Double Implements ICurve.Length
            Dim s As Double = 0
            For Each c As ICurve In m_CurveList
                s += c.Length()
            Next
            Return s
        End Function

        Public ReadOnly Property Domain As Interval Implements ICurve.Domain
            Get
                Return New Interval(0, Length())
            End Get
        End Property

        ''' <summary>The curve holding length t along the chain and the parameter on it.</summary>
        Private Function Locate(t As Double, ByRef u As Double) As ICurve
            If m_CurveList.Count = 0 Then Return Nothing
            Dim acc As Double = 0
            For i As Integer = 0 To m_CurveList.Count - 1
                Dim c As ICurve = m_CurveList(i)
                Dim l As Double = c.Length()
                If t <= acc + l OrElse i = m_CurveList.Count - 1 Then
                    Dim d As Interval = c.Domain
                    Dim f As Double = If(l > 0, (t - acc) / l, 0)
                    If f < 0 Then f = 0
                    If f > 1 Then f = 1
                    u = d.t0 + f * (d.t1 - d.t0)
                    Return c
                End If
                acc += l
            Next
            Return Nothing
        End Function

        Public Function PointAt(t As Double) As Point3D Implements ICurve.PointAt
            Dim u As Double
            Dim c As ICurve = Locate(t, u)
            If c Is Nothing Then Return Nothing
            Return c.PointAt(u)
        End Function

        Public Function TangentAt(t As Double) As Vector3D Implements ICurve.TangentAt
            Dim u As Double
            Dim c As ICurve = Locate(t, u)
            If c Is Nothing Then Return Nothing
            Return c.TangentAt(u)
        End Function

        Public Function IsPlanar(tolerance As Double, ByRef plane As Plane) As Boolean Implements ICurve.IsPlanar
            Return EntGeom.FitPlane(Vertices, tolerance, plane)
        End Function

        ''' <summary>Solid modelling: not available in the stand-in (Nothing).</summary>
        Public Function ExtrudeAsSolid(amount As Vector3D, tolerance As Double) As Solid Implements ICurve.ExtrudeAsSolid
            ' As with LinearPath, the chain is never extruded here, whereas Eyeshot returns a
            ' Solid for a closed planar composite curve.
            Return Nothing
        End Function

        ''' <summary>Solid modelling: not available in the stand-in (Nothing).</summary>
        Public Function RevolveAsSolid(startAngle As Double, amount As Double, axis As Vector3D, center As Point3D, slices As Integer, Optional tolerance As Double = 0) As Solid
            ' All arguments are ignored and Nothing comes back; Eyeshot's RevolveAsSolid builds a
            ' Solid of revolution about the given axis.
            Return Nothing
        End Function

        ''' <summary>Surface modelling: not available in the stand-in (Nothing).</summary>
        Public Function RevolveAsSurface(startAngle As Double, amount As Double, axis As Line) As Surface()
            ' All arguments are ignored and Nothing comes back; Eyeshot's RevolveAsSurface returns
            ' the revolved surfaces.
            Return Nothing
        End Function

        Public Function GetPointsByLength(stepLength As Double) As Point3D() Implements ICurve.GetPointsByLength
            Return EntGeom.PointsByLength(Vertices, stepLength)
        End Function

        ''' <summary>Runs the chain the other way (the order of the curves and each curve reversed).</summary>
        Public Sub Reverse() Implements ICurve.Reverse
            m_CurveList.Reverse()
            For Each c As ICurve In m_CurveList
                c.Reverse()
            Next
            m_Vertices = Nothing
        End Sub

        Public Overrides Sub TransformBy(transformation As Transformation) Implements ICurve.TransformBy
            For Each c As ICurve In m_CurveList
                c.TransformBy(transformation)
            Next
            m_Vertices = Nothing
        End Sub

        Public Overrides Sub Regen(chordalError As Double)
            If chordalError > 0 Then m_ChordalError = chordalError
            For Each c As ICurve In m_CurveList
                If TypeOf c Is Entity Then DirectCast(c, Entity).Regen(m_ChordalError)
            Next
            m_Vertices = Nothing
        End Sub

        ''' <summary>The Vertices arrays of the curves the joined Vertices were last made from.</summary>
        Private m_Parts As New List(Of Point3D())

        Public Overrides Property Vertices As Point3D()
            Get
                ' Rebuilt whenever a curve of CurveList has other vertices than last time (they may be changed directly).
                Dim parts As New List(Of Point3D())
                For Each c As ICurve In m_CurveList
                    Dim e As Entity = TryCast(c, Entity)
                    If e IsNot Nothing Then parts.Add(e.Vertices)
                Next
                Dim same As Boolean = m_Vertices IsNot Nothing AndAlso parts.Count = m_Parts.Count
                If same Then
                    For i As Integer = 0 To parts.Count - 1
                        If parts(i) IsNot m_Parts(i) Then same = False : Exit For
                    Next
                End If
                If same Then Return m_Vertices
                Dim all As New List(Of Point3D)
                For Each v As Point3D() In parts
                    If v Is Nothing Then Continue For
                    For i As Integer = 0 To v.Length - 1
                        If i = 0 AndAlso all.Count > 0 AndAlso v(0) IsNot Nothing AndAlso EntGeom.Dist(all(all.Count - 1), v(0)) <= 0.000000001 Then Continue For
                        all.Add(v(i))
                    Next
                Next
                m_Parts = parts
                m_Vertices = all.ToArray()
                Return m_Vertices
            End Get
            Set(value As Point3D())
                m_Vertices = value
            End Set
        End Property

        Friend Overrides Function GetWireframe() As List(Of Point3D())
            Dim l As New List(Of Point3D())
            For Each c As ICurve In m_CurveList
                Dim e As Entity = TryCast(c, Entity)
                If e IsNot Nothing Then l.AddRange(e.GetWireframe())
            Next
            Return l
        End Function

        Public Shadows Function Clone() As CompositeCurve
            Return DirectCast(CloneCore(), CompositeCurve)
        End Function

        Protected Friend Overrides Function CloneCore() As Entity
            Dim c As New CompositeCurve()
            For Each cv As ICurve In m_CurveList
                Dim e As Entity = TryCast(cv, Entity)
                If e IsNot Nothing Then
                    c.m_CurveList.Add(DirectCast(e.CloneCore(), ICurve))
                Else
                    c.m_CurveList.Add(cv)
                End If
            Next
            c.m_ChordalError = m_ChordalError
            CopyAttributesTo(c)
            Return c
        End Function

    End Class

    ''' <summary>
    ''' A NURBS curve: Degree, ControlPoints (X, Y, Z with the weight in W) and KnotVector (clamped).
    ''' Its parameter runs over the knots; Vertices are the chords made by Regen.
    ''' </summary>
    Public Class Curve
        Inherits Entity
        Implements ICurve

        Private m_Degree As Integer
        Private m_ControlPoints As Point4D()
        Private m_KnotVector As Double()
        Private m_ChordalError As Double = EntGeom.DefaultChordalError

        ''' <summary>A curve of the given degree on weighted control points and knots (knots count = points + degree + 1).</summary>
        Public Sub New(degree As Integer, knotVector As Double(), controlPoints As Point4D())
            m_Degree = degree
            m_ControlPoints = controlPoints
            m_KnotVector = knotVector
        End Sub

        ''' <summary>A non-rational curve (all weights 1).</summary>
        Public Sub New(degree As Integer, knotVector As Double(), controlPoints As IList(Of Point3D))
            m_Degree = degree
            Dim cp(controlPoints.Count - 1) As Point4D
            For i As Integer = 0 To controlPoints.Count - 1
                cp(i) = New Point4D(controlPoints(i).X, controlPoints(i).Y, controlPoints(i).Z, 1.0)
            Next
            m_ControlPoints = cp
            m_KnotVector = knotVector
        End Sub

        Public ReadOnly Property Degree As Integer
            Get
                Return m_Degree
            End Get
        End Property

        Public ReadOnly Property ControlPoints As Point4D()
            Get
                Return m_ControlPoints
            End Get
        End Property

        Public ReadOnly Property KnotVector As Double()
            Get
                Return m_KnotVector
            End Get
        End Property

        ''' <summary>
        ''' The cubic (or, with fewer points, lower degree) B-spline through the points, with chord-length
        ''' parameters and averaged knots. closed = True adds the first point again at the end.
        ''' </summary>
        Public Shared Function CubicSplineInterpolation(points As IList(Of Point3D), Optional closed As Boolean = False) As Curve
            Dim q As New List(Of Point3D)
            For Each p As Point3D In points
                If p Is Nothing Then Continue For
                If q.Count > 0 AndAlso EntGeom.Dist(q(q.Count - 1), p) = 0 Then Continue For
                q.Add(p)
            Next
            If closed AndAlso q.Count > 2 AndAlso EntGeom.Dist(q(0), q(q.Count - 1)) > 0 Then q.Add(q(0))
            If q.Count = 0 Then Return Nothing
            If q.Count = 1 Then q.Add(q(0))
            Dim n As Integer = q.Count - 1
            Dim p0 As Integer = Math.Min(3, n)
            ' Chord-length parameters.
            Dim u(n) As Double
            Dim total As Double = EntGeom.PolyLength(q)
            For k As Integer = 1 To n
                u(k) = If(total > 0, u(k - 1) + EntGeom.Dist(q(k - 1), q(k)) / total, CDbl(k) / n)
            Next
            u(n) = 1.0
            ' Averaged, clamped knots.
            Dim m As Integer = n + p0 + 1
            Dim knots(m) As Double
            For j As Integer = 0 To p0
                knots(j) = 0.0
                knots(m - j) = 1.0
            Next
            For j As Integer = 1 To n - p0
                Dim s As Double = 0
                For i As Integer = j To j + p0 - 1
                    s += u(i)
                Next
                knots(j + p0) = s / p0
            Next
            ' Collocation matrix and solve for the control points.
            Dim a(n, n) As Double
            Dim bx(n) As Double, by(n) As Double, bz(n) As Double
            For k As Integer = 0 To n
                Dim span As Integer = FindSpan(n, p0, u(k), knots)
                Dim nb As Double() = BasisFuns(span, u(k), p0, knots)
                For i As Integer = 0 To p0
                    a(k, span - p0 + i) = nb(i)
                Next
                bx(k) = q(k).X : by(k) = q(k).Y : bz(k) = q(k).Z
            Next
            If Not Solve(a, bx, by, bz, n + 1) Then Return Nothing
            Dim cp(n) As Point4D
            For i As Integer = 0 To n
                cp(i) = New Point4D(bx(i), by(i), bz(i), 1.0)
            Next
            Return New Curve(p0, knots, cp)
        End Function

        ''' <summary>Gaussian elimination with partial pivoting on three right-hand sides (in place).</summary>
        Private Shared Function Solve(a As Double(,), bx As Double(), by As Double(), bz As Double(), n As Integer) As Boolean
            For col As Integer = 0 To n - 1
                Dim piv As Integer = col
                For r As Integer = col + 1 To n - 1
                    If Math.Abs(a(r, col)) > Math.Abs(a(piv, col)) Then piv = r
                Next
                If Math.Abs(a(piv, col)) < 1.0E-300 Then Return False
                If piv <> col Then
                    For c As Integer = 0 To n - 1
                        Dim tmp As Double = a(col, c) : a(col, c) = a(piv, c) : a(piv, c) = tmp
                    Next
                    Dim t As Double
                    t = bx(col) : bx(col) = bx(piv) : bx(piv) = t
                    t = by(col) : by(col) = by(piv) : by(piv) = t
                    t = bz(col) : bz(col) = bz(piv) : bz(piv) = t
                End If
                For r As Integer = col + 1 To n - 1
                    Dim f As Double = a(r, col) / a(col, col)
                    If f = 0 Then Continue For
                    For c As Integer = col To n - 1
                        a(r, c) -= f * a(col, c)
                    Next
                    bx(r) -= f * bx(col) : by(r) -= f * by(col) : bz(r) -= f * bz(col)
                Next
            Next
            For r As Integer = n - 1 To 0 Step -1
                Dim sx As Double = bx(r), sy As Double = by(r), sz As Double = bz(r)
                For c As Integer = r + 1 To n - 1
                    sx -= a(r, c) * bx(c) : sy -= a(r, c) * by(c) : sz -= a(r, c) * bz(c)
                Next
                bx(r) = sx / a(r, r) : by(r) = sy / a(r, r) : bz(r) = sz / a(r, r)
            Next
            Return True
        End Function

        ''' <summary>The knot span holding u (n = index of the last control point).</summary>
        Friend Shared Function FindSpan(n As Integer, p As Integer, u As Double, knots As Double()) As Integer
            If u >= knots(n + 1) Then Return n
            If u <= knots(p) Then Return p
            Dim low As Integer = p, high As Integer = n + 1
            Dim mid As Integer = (low + high) \ 2
            While u < knots(mid) OrElse u >= knots(mid + 1)
                If u < knots(mid) Then high = mid Else low = mid
                mid = (low + high) \ 2
            End While
            Return mid
        End Function

        ''' <summary>The p+1 non-zero B-spline basis values at u on the given span.</summary>
        Friend Shared Function BasisFuns(span As Integer, u As Double, p As Integer, knots As Double()) As Double()
            Dim nb(p) As Double, left(p) As Double, right(p) As Double
            nb(0) = 1.0
            For j As Integer = 1 To p
                left(j) = u - knots(span + 1 - j)
                right(j) = knots(span + j) - u
                Dim saved As Double = 0.0
                For r As Integer = 0 To j - 1
                    Dim den As Double = right(r + 1) + left(j - r)
                    Dim temp As Double = If(den <> 0, nb(r) / den, 0)
                    nb(r) = saved + right(r + 1) * temp
                    saved = left(j - r) * temp
                Next
                nb(j) = saved
            Next
            Return nb
        End Function

        Private ReadOnly Property LastIndex As Integer
            Get
                Return m_ControlPoints.Length - 1
            End Get
        End Property

        Public ReadOnly Property Domain As Interval Implements ICurve.Domain
            Get
                Return New Interval(m_KnotVector(m_Degree), m_KnotVector(LastIndex + 1))
            End Get
        End Property

        Public Function PointAt(t As Double) As Point3D Implements ICurve.PointAt
            Dim n As Integer = LastIndex, p As Integer = m_Degree
            If t < m_KnotVector(p) Then t = m_KnotVector(p)
            If t > m_KnotVector(n + 1) Then t = m_KnotVector(n + 1)
            Dim span As Integer = FindSpan(n, p, t, m_KnotVector)
            Dim nb As Double() = BasisFuns(span, t, p, m_KnotVector)
            Dim x As Double = 0, y As Double = 0, z As Double = 0, w As Double = 0
            For i As Integer = 0 To p
                Dim c As Point4D = m_ControlPoints(span - p + i)
                Dim wi As Double = If(c.W = 0, 1.0, c.W)
                x += nb(i) * wi * c.X : y += nb(i) * wi * c.Y : z += nb(i) * wi * c.Z : w += nb(i) * wi
            Next
            If w = 0 Then w = 1
            Return New Point3D(x / w, y / w, z / w)
        End Function

        Public Function TangentAt(t As Double) As Vector3D Implements ICurve.TangentAt
            Dim d As Interval = Domain
            Dim h As Double = (d.t1 - d.t0) * 0.000001
            If h = 0 Then Return New Vector3D(0, 0, 0)
            Dim a As Double = Math.Max(d.t0, t - h), b As Double = Math.Min(d.t1, t + h)
            Return EntGeom.Unit(EntGeom.Vec(PointAt(a), PointAt(b)))
        End Function

        Public ReadOnly Property StartPoint As Point3D Implements ICurve.StartPoint
            Get
                Return PointAt(Domain.t0)
            End Get
        End Property

        Public ReadOnly Property EndPoint As Point3D Implements ICurve.EndPoint
            Get
                Return PointAt(Domain.t1)
            End Get
        End Property

        Public ReadOnly Property IsClosed As Boolean Implements ICurve.IsClosed
            Get
                Return EntGeom.Dist(StartPoint, EndPoint) <= 0.000001
            End Get
        End Property

        Private Function Dense() As List(Of Point3D)
            Dim d As Interval = Domain
            Dim spans As Integer = Math.Max(1, LastIndex - m_Degree + 1)
            Dim n As Integer = Math.Min(20000, 64 * spans)
            Dim l As New List(Of Point3D)
            For i As Integer = 0 To n
                l.Add(PointAt(d.t0 + (d.t1 - d.t0) * i / n))
            Next
            Return l
        End Function

        Public Function Length() As Double Implements ICurve.Length
            Return EntGeom.PolyLength(Dense())
        End Function

        Public Function IsPlanar(tolerance As Double, ByRef plane As Plane) As Boolean Implements ICurve.IsPlanar
            Dim pts As New List(Of Point3D)
            For Each c As Point4D In m_ControlPoints
                pts.Add(New Point3D(c.X, c.Y, c.Z))
            Next
            Return EntGeom.FitPlane(pts, tolerance, plane)
        End Function

        ''' <summary>Solid modelling: not available in the stand-in (Nothing).</summary>
        Public Function ExtrudeAsSolid(amount As Vector3D, tolerance As Double) As Solid Implements ICurve.ExtrudeAsSolid
            ' The NURBS curve is never extruded in this stub, whereas Eyeshot builds a Solid for a
            ' closed planar curve.
            Return Nothing
        End Function

        Public Function GetPointsByLength(stepLength As Double) As Point3D() Implements ICurve.GetPointsByLength
            Return EntGeom.PointsByLength(Dense(), stepLength)
        End Function

        ''' <summary>Runs the curve the other way (control points reversed, knots mirrored).</summary>
        Public Sub Reverse() Implements ICurve.Reverse
            Array.Reverse(m_ControlPoints)
            Dim k As Double() = m_KnotVector
            Dim a As Double = k(0), b As Double = k(k.Length - 1)
            Dim nk(k.Length - 1) As Double
            For i As Integer = 0 To k.Length - 1
                nk(i) = a + b - k(k.Length - 1 - i)
            Next
            m_KnotVector = nk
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

        ''' <summary>Chords by halving each knot span until the middle of every chord lies within chordalError of the curve.</summary>
        Public Overrides Sub Regen(chordalError As Double)
            If chordalError > 0 Then m_ChordalError = chordalError
            Dim pts As New List(Of Point3D)
            Dim k As Double() = m_KnotVector
            Dim n As Integer = LastIndex
            pts.Add(PointAt(k(m_Degree)))
            For s As Integer = m_Degree To n
                Dim a As Double = k(s), b As Double = k(s + 1)
                If b <= a Then Continue For
                ' Four starting chords per span so that a chord cannot skip a bend.
                For i As Integer = 0 To 3
                    Subdivide(a + (b - a) * i / 4, a + (b - a) * (i + 1) / 4, pts(pts.Count - 1), PointAt(a + (b - a) * (i + 1) / 4), pts, 0)
                Next
            Next
            m_Vertices = pts.ToArray()
        End Sub

        Private Sub Subdivide(t0 As Double, t1 As Double, p0 As Point3D, p1 As Point3D, pts As List(Of Point3D), depth As Integer)
            Dim tm As Double = (t0 + t1) / 2
            Dim pm As Point3D = PointAt(tm)
            If depth < 12 AndAlso EntGeom.Dist(pm, EntGeom.Lerp(p0, p1, 0.5)) > m_ChordalError Then
                Subdivide(t0, tm, p0, pm, pts, depth + 1)
                Subdivide(tm, t1, pm, p1, pts, depth + 1)
            Else
                pts.Add(p1)
            End If
        End Sub

        Public Overrides Sub TransformBy(transformation As Transformation) Implements ICurve.TransformBy
            For i As Integer = 0 To m_ControlPoints.Length - 1
                Dim c As Point4D = m_ControlPoints(i)
                Dim q As Point3D = EntGeom.Transformed(New Point3D(c.X, c.Y, c.Z), transformation)
                m_ControlPoints(i) = New Point4D(q.X, q.Y, q.Z, c.W)
            Next
            m_Vertices = Nothing
        End Sub

        Friend Overrides Function GetWireframe() As List(Of Point3D())
            Return New List(Of Point3D()) From {Vertices}
        End Function

        Public Shadows Function Clone() As Curve
            Return DirectCast(CloneCore(), Curve)
        End Function

        Protected Friend Overrides Function CloneCore() As Entity
            Dim cp(m_ControlPoints.Length - 1) As Point4D
            For i As Integer = 0 To cp.Length - 1
                Dim c As Point4D = m_ControlPoints(i)
                cp(i) = New Point4D(c.X, c.Y, c.Z, c.W)
            Next
            Dim cv As New Curve(m_Degree, DirectCast(m_KnotVector.Clone(), Double()), cp)
            cv.m_ChordalError = m_ChordalError
            CopyAttributesTo(cv)
            Return cv
        End Function

    End Class

End Namespace
