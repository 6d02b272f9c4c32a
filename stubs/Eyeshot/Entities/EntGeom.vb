' Stand-in for devDept.Eyeshot, written from the program's callers (EdgeGrinding): internal geometry helpers of the entities.

Imports devDept.Geometry

Namespace devDept.Eyeshot.Entities

    ''' <summary>Compares by reference (for sets of point objects).</summary>
    Friend NotInheritable Class RefComparer
        Implements IEqualityComparer(Of Object)

        Public Shadows Function Equals(x As Object, y As Object) As Boolean Implements IEqualityComparer(Of Object).Equals
            Return Object.ReferenceEquals(x, y)
        End Function

        Public Shadows Function GetHashCode(obj As Object) As Integer Implements IEqualityComparer(Of Object).GetHashCode
            Return System.Runtime.CompilerServices.RuntimeHelpers.GetHashCode(obj)
        End Function
    End Class

    Friend Module EntGeom

        Friend Const DefaultChordalError As Double = 0.01
        Friend Const TwoPi As Double = 2.0 * Math.PI

        Friend Function P(x As Double, y As Double, z As Double) As Point3D
            Return New Point3D(x, y, z)
        End Function

        Friend Function Copy(pt As Point3D) As Point3D
            If pt Is Nothing Then Return Nothing
            Return New Point3D(pt.X, pt.Y, pt.Z)
        End Function

        Friend Function CopyAll(pts As IEnumerable(Of Point3D)) As Point3D()
            If pts Is Nothing Then Return Nothing
            Dim l As New List(Of Point3D)
            For Each q As Point3D In pts
                l.Add(Copy(q))
            Next
            Return l.ToArray()
        End Function

        Friend Function Vec(a As Point3D, b As Point3D) As Vector3D
            Return New Vector3D(b.X - a.X, b.Y - a.Y, b.Z - a.Z)
        End Function

        Friend Function Dot(a As Point3D, b As Point3D) As Double
            Return a.X * b.X + a.Y * b.Y + a.Z * b.Z
        End Function

        Friend Function Norm(a As Point3D) As Double
            Return Math.Sqrt(a.X * a.X + a.Y * a.Y + a.Z * a.Z)
        End Function

        Friend Function Unit(a As Point3D) As Vector3D
            Dim l As Double = Norm(a)
            If l = 0 Then Return New Vector3D(0, 0, 0)
            Return New Vector3D(a.X / l, a.Y / l, a.Z / l)
        End Function

        Friend Function Cross(a As Point3D, b As Point3D) As Vector3D
            Return New Vector3D(a.Y * b.Z - a.Z * b.Y, a.Z * b.X - a.X * b.Z, a.X * b.Y - a.Y * b.X)
        End Function

        Friend Function Dist(a As Point3D, b As Point3D) As Double
            Dim dx As Double = b.X - a.X, dy As Double = b.Y - a.Y, dz As Double = b.Z - a.Z
            Return Math.Sqrt(dx * dx + dy * dy + dz * dz)
        End Function

        ''' <summary>a + s·v.</summary>
        Friend Function Along(a As Point3D, v As Point3D, s As Double) As Point3D
            Return New Point3D(a.X + s * v.X, a.Y + s * v.Y, a.Z + s * v.Z)
        End Function

        Friend Function Lerp(a As Point3D, b As Point3D, t As Double) As Point3D
            Return New Point3D(a.X + t * (b.X - a.X), a.Y + t * (b.Y - a.Y), a.Z + t * (b.Z - a.Z))
        End Function

        ''' <summary>The transformed copy of a point.</summary>
        Friend Function Transformed(pt As Point3D, t As Transformation) As Point3D
            If pt Is Nothing Then Return Nothing
            Dim q As New Point3D(pt.X, pt.Y, pt.Z)
            q.TransformBy(t)
            Return q
        End Function

        ''' <summary>The transformed copy of a direction (translation ignored).</summary>
        Friend Function TransformedVector(v As Point3D, t As Transformation) As Vector3D
            Dim q As New Vector3D(v.X, v.Y, v.Z)
            q.TransformBy(t)
            Return q
        End Function

        ''' <summary>
        ''' A new array of the transformed copies of the points (a point object repeated in the array is moved
        ''' once; arrays and points shared with other owners are left alone).
        ''' </summary>
        Friend Function TransformedPoints(pts As Point3D(), t As Transformation) As Point3D()
            If pts Is Nothing OrElse t Is Nothing Then Return pts
            Dim res(pts.Length - 1) As Point3D
            Dim done As New Dictionary(Of Object, Point3D)(New RefComparer())
            For i As Integer = 0 To pts.Length - 1
                Dim q As Point3D = pts(i)
                If q Is Nothing Then Continue For
                Dim r As Point3D = Nothing
                If Not done.TryGetValue(q, r) Then
                    r = Transformed(q, t)
                    done.Add(q, r)
                End If
                res(i) = r
            Next
            Return res
        End Function

        ''' <summary>A copy of the plane moved by the transformation.</summary>
        Friend Function TransformedPlane(pl As Plane, t As Transformation) As Plane
            Dim q As Plane = pl.Clone()
            q.TransformBy(t)
            Return q
        End Function

        ''' <summary>How much the transformation stretches a length lying along direction v.</summary>
        Friend Function ScaleAlong(v As Point3D, t As Transformation) As Double
            Dim u As Vector3D = Unit(v)
            Dim q As Vector3D = TransformedVector(u, t)
            Return Norm(q)
        End Function

        ''' <summary>A plane through origin with the given in-plane axes (copied).</summary>
        Friend Function Frame(origin As Point3D, ax As Point3D, ay As Point3D) As Plane
            Return New Plane(Copy(origin), New Vector3D(ax.X, ax.Y, ax.Z), New Vector3D(ay.X, ay.Y, ay.Z))
        End Function

        Friend Sub Box(pts As IEnumerable(Of Point3D), ByRef mn As Point3D, ByRef mx As Point3D)
            mn = Nothing : mx = Nothing
            If pts Is Nothing Then Exit Sub
            Dim x0 As Double = Double.MaxValue, y0 As Double = Double.MaxValue, z0 As Double = Double.MaxValue
            Dim x1 As Double = Double.MinValue, y1 As Double = Double.MinValue, z1 As Double = Double.MinValue
            Dim any As Boolean = False
            For Each q As Point3D In pts
                If q Is Nothing Then Continue For
                any = True
                If q.X < x0 Then x0 = q.X
                If q.Y < y0 Then y0 = q.Y
                If q.Z < z0 Then z0 = q.Z
                If q.X > x1 Then x1 = q.X
                If q.Y > y1 Then y1 = q.Y
                If q.Z > z1 Then z1 = q.Z
            Next
            If Not any Then Exit Sub
            mn = New Point3D(x0, y0, z0)
            mx = New Point3D(x1, y1, z1)
        End Sub

        ''' <summary>Number of chords for an arc of the given radius and sweep so that no chord is further than tol from the arc.</summary>
        Friend Function ArcSegments(radius As Double, sweep As Double, tol As Double) As Integer
            sweep = Math.Abs(sweep)
            If tol <= 0 OrElse Double.IsNaN(tol) Then tol = DefaultChordalError
            Dim n As Integer
            If radius <= 0 OrElse tol >= radius Then
                n = CInt(Math.Ceiling(sweep / (Math.PI / 2)))
            Else
                Dim stepAngle As Double = 2.0 * Math.Acos(1.0 - tol / radius)
                n = CInt(Math.Min(Math.Ceiling(sweep / stepAngle), 100000.0))
            End If
            Dim minN As Integer = Math.Max(2, CInt(Math.Ceiling(sweep / (Math.PI / 8))))
            If n < minN Then n = minN
            If n > 4096 Then n = 4096
            Return n
        End Function

        ''' <summary>Total length of a polyline.</summary>
        Friend Function PolyLength(pts As IList(Of Point3D)) As Double
            Dim s As Double = 0
            If pts Is Nothing Then Return 0
            For i As Integer = 1 To pts.Count - 1
                If pts(i - 1) IsNot Nothing AndAlso pts(i) IsNot Nothing Then s += Dist(pts(i - 1), pts(i))
            Next
            Return s
        End Function

        ''' <summary>Points along a polyline every stepLength of arc length, from its start; its end point is always the last one.</summary>
        Friend Function PointsByLength(pts As IList(Of Point3D), stepLength As Double) As Point3D()
            Dim res As New List(Of Point3D)
            If pts Is Nothing OrElse pts.Count = 0 Then Return res.ToArray()
            res.Add(Copy(pts(0)))
            Dim total As Double = PolyLength(pts)
            If stepLength <= 0 OrElse total = 0 Then
                If pts.Count > 1 Then res.Add(Copy(pts(pts.Count - 1)))
                Return res.ToArray()
            End If
            Dim nextAt As Double = stepLength
            Dim acc As Double = 0
            For i As Integer = 1 To pts.Count - 1
                Dim a As Point3D = pts(i - 1), b As Point3D = pts(i)
                Dim l As Double = Dist(a, b)
                While l > 0 AndAlso nextAt <= acc + l AndAlso nextAt < total - stepLength * 0.000001
                    res.Add(Lerp(a, b, (nextAt - acc) / l))
                    nextAt += stepLength
                End While
                acc += l
            Next
            res.Add(Copy(pts(pts.Count - 1)))
            Return res.ToArray()
        End Function

        ''' <summary>The point at arc length s along a polyline (clamped to its ends).</summary>
        Friend Function PointAtLength(pts As IList(Of Point3D), s As Double) As Point3D
            If pts Is Nothing OrElse pts.Count = 0 Then Return Nothing
            If s <= 0 Then Return Copy(pts(0))
            Dim acc As Double = 0
            For i As Integer = 1 To pts.Count - 1
                Dim l As Double = Dist(pts(i - 1), pts(i))
                If acc + l >= s AndAlso l > 0 Then Return Lerp(pts(i - 1), pts(i), (s - acc) / l)
                acc += l
            Next
            Return Copy(pts(pts.Count - 1))
        End Function

        ''' <summary>The unit direction of the polyline at arc length s.</summary>
        Friend Function TangentAtLength(pts As IList(Of Point3D), s As Double) As Vector3D
            If pts Is Nothing OrElse pts.Count < 2 Then Return New Vector3D(0, 0, 0)
            Dim acc As Double = 0
            For i As Integer = 1 To pts.Count - 1
                Dim l As Double = Dist(pts(i - 1), pts(i))
                If l > 0 AndAlso (acc + l >= s OrElse i = pts.Count - 1) Then Return Unit(Vec(pts(i - 1), pts(i)))
                acc += l
            Next
            Return New Vector3D(0, 0, 0)
        End Function

        ''' <summary>
        ''' True when all points lie within tolerance of one plane; that plane (origin at the first point,
        ''' normal by Newell's method, or any plane through a straight run of points) is returned in pl.
        ''' </summary>
        Friend Function FitPlane(pts As IList(Of Point3D), tolerance As Double, ByRef pl As Plane) As Boolean
            pl = Nothing
            If pts Is Nothing OrElse pts.Count = 0 Then Return False
            Dim nx As Double = 0, ny As Double = 0, nz As Double = 0
            Dim n As Integer = pts.Count
            For i As Integer = 0 To n - 1
                Dim a As Point3D = pts(i), b As Point3D = pts((i + 1) Mod n)
                nx += (a.Y - b.Y) * (a.Z + b.Z)
                ny += (a.Z - b.Z) * (a.X + b.X)
                nz += (a.X - b.X) * (a.Y + b.Y)
            Next
            Dim nv As New Vector3D(nx, ny, nz)
            If Norm(nv) < 0.000000000001 Then
                ' In line (or a single point): take the plane of the line and any square direction.
                Dim dir As Vector3D = Nothing
                For i As Integer = 1 To n - 1
                    If Dist(pts(0), pts(i)) > 0 Then dir = Unit(Vec(pts(0), pts(i))) : Exit For
                Next
                If dir Is Nothing Then
                    pl = New Plane(Copy(pts(0)), Vector3D.AxisZ)
                    Return True
                End If
                Dim other As Vector3D = If(Math.Abs(dir.Z) < 0.9, Vector3D.AxisZ, Vector3D.AxisX)
                Dim nn As Vector3D = Cross(dir, other)
                pl = New Plane(Copy(pts(0)), dir, Cross(nn, dir))
                Return True
            End If
            nv = Unit(nv)
            If Math.Abs(nv.Z) > 0.999999999 Then nv = New Vector3D(0, 0, 1)
            pl = New Plane(Copy(pts(0)), nv)
            For Each q As Point3D In pts
                If Math.Abs(Dot(Vec(pts(0), q), nv)) > tolerance Then Return False
            Next
            Return True
        End Function

        ''' <summary>
        ''' For C + a·cos t·X + b·sin t·Y, t from t0 to t1: the two ends and the points of the range where a
        ''' world coordinate is largest or smallest (t = atan2(b·Y_k, a·X_k) and that plus a half turn).
        ''' </summary>
        Friend Function ConicBoxPoints(pointAt As Func(Of Double, Point3D), pl As Plane, a As Double, b As Double, t0 As Double, t1 As Double) As List(Of Point3D)
            Dim l As New List(Of Point3D) From {pointAt(t0), pointAt(t1)}
            Dim ax As Vector3D = pl.AxisX, ay As Vector3D = pl.AxisY
            Dim cx As Double() = {ax.X, ax.Y, ax.Z}, cy As Double() = {ay.X, ay.Y, ay.Z}
            For k As Integer = 0 To 2
                Dim t As Double = Math.Atan2(b * cy(k), a * cx(k))
                For Each u As Double In New Double() {t, t + Math.PI}
                    ' Bring u into [t0, t0 + 2π).
                    Dim v As Double = u - TwoPi * Math.Floor((u - t0) / TwoPi)
                    If v <= t1 Then l.Add(pointAt(v))
                Next
            Next
            Return l
        End Function

        ''' <summary>Reverses an array in place and returns it.</summary>
        Friend Function Reversed(Of T)(a As T()) As T()
            If a IsNot Nothing Then Array.Reverse(a)
            Return a
        End Function

    End Module

End Namespace
