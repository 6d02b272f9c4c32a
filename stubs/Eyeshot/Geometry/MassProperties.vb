' Stand-in for devDept.Eyeshot, written from the program's callers (area and volume properties of devDept.Geometry).

Namespace devDept.Geometry

    ''' <summary>
    ''' Sums areas and their centroid. Add(plane, polygon) adds a closed polygon (signed area by the
    ''' shoelace formula in the plane's coordinates, positive counter-clockwise about AxisZ);
    ''' Add(vertices, triangles) adds every triangle's (unsigned) area.
    ''' Centroid is Nothing while nothing with a non-zero area has been added.
    ''' </summary>
    Public Class AreaProperties

        Private _area As Double
        Private _sx, _sy, _sz As Double

        Public Sub New()
        End Sub

        Public ReadOnly Property Area As Double
            Get
                Return _area
            End Get
        End Property

        Public ReadOnly Property Centroid As Point3D
            Get
                If _area = 0 Then Return Nothing
                Return New Point3D(_sx / _area, _sy / _area, _sz / _area)
            End Get
        End Property

        ''' <summary>Adds the closed polygon (last point may repeat the first) lying in plane.</summary>
        Public Sub Add(plane As Plane, polygon As IList(Of Point3D))
            Dim c As Point3D = Nothing
            Dim a As Double = PolygonArea(plane, polygon, c)
            If a <> 0 Then AddArea(a, c)
        End Sub

        ''' <summary>Adds the area of every triangle of a mesh.</summary>
        Public Sub Add(vertices As IList(Of Point3D), triangles As IList(Of IndexTriangle))
            If vertices Is Nothing OrElse triangles Is Nothing Then Exit Sub
            For Each tri As IndexTriangle In triangles
                Dim p1 As Point3D = vertices(tri.V1), p2 As Point3D = vertices(tri.V2), p3 As Point3D = vertices(tri.V3)
                Dim n As Vector3D = Vector3D.Cross(New Vector3D(p1, p2), New Vector3D(p1, p3))
                Dim a As Double = n.Length / 2
                If a <> 0 Then
                    AddArea(a, New Point3D((p1.X + p2.X + p3.X) / 3, (p1.Y + p2.Y + p3.Y) / 3, (p1.Z + p2.Z + p3.Z) / 3))
                End If
            Next
        End Sub

        ''' <summary>Adds a (signed) area whose centroid is centroid.</summary>
        Friend Sub AddArea(signedArea As Double, centroid As Point3D)
            _area += signedArea
            _sx += signedArea * centroid.X
            _sy += signedArea * centroid.Y
            _sz += signedArea * centroid.Z
        End Sub

        ''' <summary>
        ''' Signed area of a closed polygon measured in plane (positive when it runs counter-clockwise
        ''' seen from the AxisZ side) and, in centroid, its centroid in world coordinates (Nothing when the area is 0).
        ''' </summary>
        Friend Shared Function PolygonArea(plane As Plane, polygon As IList(Of Point3D), ByRef centroid As Point3D) As Double
            centroid = Nothing
            If plane Is Nothing OrElse polygon Is Nothing OrElse polygon.Count < 3 Then Return 0
            Dim pts As New List(Of Point2D)
            For Each p As Point3D In polygon
                pts.Add(plane.Project(p))
            Next
            Dim n As Integer = pts.Count
            If n > 1 AndAlso pts(0).X = pts(n - 1).X AndAlso pts(0).Y = pts(n - 1).Y Then n -= 1
            If n < 3 Then Return 0
            ' Shift to the first point to keep the sums well conditioned.
            Dim ox As Double = pts(0).X, oy As Double = pts(0).Y
            Dim a2 As Double = 0, cx As Double = 0, cy As Double = 0
            For i As Integer = 0 To n - 1
                Dim x0 As Double = pts(i).X - ox, y0 As Double = pts(i).Y - oy
                Dim x1 As Double = pts((i + 1) Mod n).X - ox, y1 As Double = pts((i + 1) Mod n).Y - oy
                Dim cr As Double = x0 * y1 - x1 * y0
                a2 += cr
                cx += (x0 + x1) * cr
                cy += (y0 + y1) * cr
            Next
            If a2 = 0 Then Return 0
            centroid = plane.PointAt(ox + cx / (3 * a2), oy + cy / (3 * a2))
            Return a2 / 2
        End Function

    End Class

    ''' <summary>Moments of inertia about three axes (plain data).</summary>
    Public Structure MomentOfInertia

        Friend Ix As Double
        Friend Iy As Double
        Friend Iz As Double

        Friend Sub New(ix As Double, iy As Double, iz As Double)
            Me.Ix = ix
            Me.Iy = iy
            Me.Iz = iz
        End Sub

    End Structure

    ''' <summary>
    ''' Volume, centroid and volume integrals of closed triangle meshes, summed over the tetrahedra
    ''' each triangle makes with the world origin (triangles wound counter-clockwise seen from outside
    ''' give a positive volume). Centroid is Nothing while the volume is 0.
    ''' </summary>
    Public Class VolumeProperties

        Private _v As Double
        Private _x, _y, _z As Double
        Private _xx, _yy, _zz, _xy, _yz, _zx As Double

        Public Sub New()
        End Sub

        Public ReadOnly Property Volume As Double
            Get
                Return _v
            End Get
        End Property

        Public ReadOnly Property Centroid As Point3D
            Get
                If _v = 0 Then Return Nothing
                Return New Point3D(_x / _v, _y / _v, _z / _v)
            End Get
        End Property

        Public Sub Add(vertices As IList(Of Point3D), triangles As IList(Of IndexTriangle))
            If vertices Is Nothing OrElse triangles Is Nothing Then Exit Sub
            For Each tri As IndexTriangle In triangles
                Dim a As Point3D = vertices(tri.V1), b As Point3D = vertices(tri.V2), c As Point3D = vertices(tri.V3)
                ' Tetrahedron (origin, a, b, c)
                Dim v As Double = (a.X * (b.Y * c.Z - b.Z * c.Y) - a.Y * (b.X * c.Z - b.Z * c.X) + a.Z * (b.X * c.Y - b.Y * c.X)) / 6
                If v = 0 Then Continue For
                Dim sx As Double = a.X + b.X + c.X, sy As Double = a.Y + b.Y + c.Y, sz As Double = a.Z + b.Z + c.Z
                _v += v
                _x += v * sx / 4
                _y += v * sy / 4
                _z += v * sz / 4
                ' Integral of p_i p_j over a tetrahedron with one corner at the origin:
                ' V/20 * (sum over corners of p_i p_j + (sum p_i)(sum p_j))
                _xx += v / 20 * (a.X * a.X + b.X * b.X + c.X * c.X + sx * sx)
                _yy += v / 20 * (a.Y * a.Y + b.Y * b.Y + c.Y * c.Y + sy * sy)
                _zz += v / 20 * (a.Z * a.Z + b.Z * b.Z + c.Z * c.Z + sz * sz)
                _xy += v / 20 * (a.X * a.Y + b.X * b.Y + c.X * c.Y + sx * sy)
                _yz += v / 20 * (a.Y * a.Z + b.Y * b.Z + c.Y * c.Z + sy * sz)
                _zx += v / 20 * (a.Z * a.X + b.Z * b.X + c.Z * c.X + sz * sx)
            Next
        End Sub

        ''' <summary>
        ''' Volume integrals: first moments x, y, z; second moments xx, yy, zz; products xy, zx, yz
        ''' (all about the world origin); moments of inertia (unit density) about the origin and about the centroid.
        ''' </summary>
        Public Sub GetResults(volume As Double, centroid As Point3D,
                              ByRef x As Double, ByRef y As Double, ByRef z As Double,
                              ByRef xx As Double, ByRef yy As Double, ByRef zz As Double,
                              ByRef xy As Double, ByRef zx As Double, ByRef yz As Double,
                              ByRef inertiaAboutPoint As MomentOfInertia, ByRef inertiaAboutCentroid As MomentOfInertia)
            x = _x : y = _y : z = _z
            xx = _xx : yy = _yy : zz = _zz
            xy = _xy : zx = _zx : yz = _yz
            inertiaAboutPoint = New MomentOfInertia(_yy + _zz, _zz + _xx, _xx + _yy)
            If centroid Is Nothing Then
                inertiaAboutCentroid = inertiaAboutPoint
            Else
                ' Parallel axis theorem
                Dim cx As Double = centroid.X, cy As Double = centroid.Y, cz As Double = centroid.Z
                inertiaAboutCentroid = New MomentOfInertia(
                    _yy + _zz - volume * (cy * cy + cz * cz),
                    _zz + _xx - volume * (cz * cz + cx * cx),
                    _xx + _yy - volume * (cx * cx + cy * cy))
            End If
        End Sub

    End Class

End Namespace
