' Stand-in for devDept.Eyeshot, written from the program's callers (static helpers of devDept.Geometry).

Namespace devDept.Geometry

    Public Class Utility

        Public Shared Function DegToRad(angleInDegrees As Double) As Double
            Return angleInDegrees * Math.PI / 180.0
        End Function

        Public Shared Function RadToDeg(angleInRadians As Double) As Double
            Return angleInRadians * 180.0 / Math.PI
        End Function

    End Class

    Public Class UtilityEx

        ''' <summary>
        ''' Triangulates a simple planar polygon (ear clipping in the polygon's own plane; a last point equal
        ''' to the first is dropped) into a mesh on the polygon's vertices.
        ''' </summary>
        Public Shared Function Triangulate(polygon As IList(Of Point3D), nature As devDept.Eyeshot.Entities.Mesh.natureType) As devDept.Eyeshot.Entities.Mesh
            Dim pts As New List(Of Point3D)
            If polygon IsNot Nothing Then
                For Each p As Point3D In polygon
                    pts.Add(New Point3D(p.X, p.Y, p.Z))
                Next
            End If
            If pts.Count > 1 AndAlso pts(0) = pts(pts.Count - 1) Then pts.RemoveAt(pts.Count - 1)
            Dim tris As List(Of IndexTriangle) = EarClip(pts)
            ' The nature argument is ignored in this stub, and the mesh always comes from the
            ' plain vertex-and-triangle constructor; Eyeshot's Triangulate builds the mesh with
            ' the nature it is given.
            Return New devDept.Eyeshot.Entities.Mesh(pts.ToArray(), tris.ToArray())
        End Function

        ''' <summary>Ear clipping of a simple polygon in space (projected on its Newell plane); triangles wound like the polygon.</summary>
        Friend Shared Function EarClip(pts As IList(Of Point3D)) As List(Of IndexTriangle)
            Dim result As New List(Of IndexTriangle)
            Dim n As Integer = pts.Count
            If n < 3 Then Return result
            ' Newell normal
            Dim nx As Double = 0, ny As Double = 0, nz As Double = 0
            For i As Integer = 0 To n - 1
                Dim a As Point3D = pts(i), b As Point3D = pts((i + 1) Mod n)
                nx += (a.Y - b.Y) * (a.Z + b.Z)
                ny += (a.Z - b.Z) * (a.X + b.X)
                nz += (a.X - b.X) * (a.Y + b.Y)
            Next
            If nx = 0 AndAlso ny = 0 AndAlso nz = 0 Then Return result
            ' The polygon runs counter-clockwise about its Newell normal in this plane.
            Dim pl As New Plane(pts(0), New Vector3D(nx, ny, nz))
            Dim uv As New List(Of Point2D)
            For Each p As Point3D In pts
                uv.Add(pl.Project(p))
            Next
            Dim idx As New List(Of Integer)
            For i As Integer = 0 To n - 1
                idx.Add(i)
            Next
            Dim guard As Integer = 0
            While idx.Count > 3 AndAlso guard < n * n
                guard += 1
                Dim found As Boolean = False
                For k As Integer = 0 To idx.Count - 1
                    Dim i0 As Integer = idx((k + idx.Count - 1) Mod idx.Count)
                    Dim i1 As Integer = idx(k)
                    Dim i2 As Integer = idx((k + 1) Mod idx.Count)
                    If Cross2(uv(i0), uv(i1), uv(i2)) <= 0 Then Continue For
                    Dim inside As Boolean = False
                    For Each j As Integer In idx
                        If j = i0 OrElse j = i1 OrElse j = i2 Then Continue For
                        If InTriangle(uv(j), uv(i0), uv(i1), uv(i2)) Then inside = True : Exit For
                    Next
                    If inside Then Continue For
                    result.Add(New IndexTriangle(i0, i1, i2))
                    idx.RemoveAt(k)
                    found = True
                    Exit For
                Next
                If Not found Then
                    ' Degenerate rest (collinear or self-touching): fan it.
                    For k As Integer = 1 To idx.Count - 2
                        result.Add(New IndexTriangle(idx(0), idx(k), idx(k + 1)))
                    Next
                    idx.Clear()
                End If
            End While
            If idx.Count = 3 Then result.Add(New IndexTriangle(idx(0), idx(1), idx(2)))
            Return result
        End Function

        Private Shared Function Cross2(a As Point2D, b As Point2D, c As Point2D) As Double
            Return (b.X - a.X) * (c.Y - a.Y) - (b.Y - a.Y) * (c.X - a.X)
        End Function

        Private Shared Function InTriangle(p As Point2D, a As Point2D, b As Point2D, c As Point2D) As Boolean
            Return Cross2(a, b, p) >= 0 AndAlso Cross2(b, c, p) >= 0 AndAlso Cross2(c, a, p) >= 0
        End Function

    End Class

End Namespace
