' Stand-in for devDept.Eyeshot, written from the program's callers (EdgeGrinding): internal mesh helpers (primitive meshes, plane sections, feature edges, faces of polyhedra, polygon triangulation).

Imports devDept.Geometry

Namespace devDept.Eyeshot.Entities

    ''' <summary>
    ''' Builds meshes and mesh-derived geometry from plain vertex and triangle arrays. Weld merges
    ''' vertices that share a position after rounding to a grid scaled by the bounding box;
    ''' FeatureEdges, Chain and BuildPortion use it to find shared edges and end points. Section
    ''' intersects each triangle with a plane and passes the resulting segments to Chain, which
    ''' joins them into polylines. Revolve and Tube build meshes from rings of vertices.
    ''' BuildPortion flood-fills neighbouring coplanar triangles into faces and links each face's
    ''' boundary loops into face, cycle and edge records, putting the largest loop first.
    ''' FaceTriangulator projects a polygon's loops onto a plane, bridges each hole to the outer
    ''' boundary starting with the rightmost, and then clips ears, keeping the winding of the given
    ''' outer loop.
    ''' </summary>
    Friend Module MeshTools

        ''' <summary>Index of the first vertex at each position (vertices at the same place count as one).</summary>
        Friend Function Weld(vertices As Point3D(), ByRef canonical As Integer()) As Integer
            Dim n As Integer = If(vertices Is Nothing, 0, vertices.Length)
            ReDim canonical(n - 1)
            Dim mn As Point3D = Nothing, mx As Point3D = Nothing
            EntGeom.Box(vertices, mn, mx)
            Dim size As Double = If(mn Is Nothing, 1.0, Math.Max(1.0, EntGeom.Dist(mn, mx)))
            Dim q As Double = size * 0.000000001
            Dim map As New Dictionary(Of String, Integer)
            Dim count As Integer = 0
            For i As Integer = 0 To n - 1
                Dim p As Point3D = vertices(i)
                If p Is Nothing Then canonical(i) = i : Continue For
                Dim key As String = Math.Round(p.X / q).ToString() & "|" & Math.Round(p.Y / q).ToString() & "|" & Math.Round(p.Z / q).ToString()
                Dim j As Integer
                If map.TryGetValue(key, j) Then
                    canonical(i) = j
                Else
                    map.Add(key, i)
                    canonical(i) = i
                    count += 1
                End If
            Next
            Return count
        End Function

        Private Function EdgeKey(a As Integer, b As Integer) As Long
            Return CLng(Math.Min(a, b)) * &H100000000L + Math.Max(a, b)
        End Function

        Friend Function TriNormal(vertices As Point3D(), t As IndexTriangle) As Vector3D
            Dim a As Point3D = vertices(t.V1), b As Point3D = vertices(t.V2), c As Point3D = vertices(t.V3)
            Return EntGeom.Cross(EntGeom.Vec(a, b), EntGeom.Vec(a, c))
        End Function

        ''' <summary>Boundary edges and edges where neighbouring triangles meet at more than 20 degrees.</summary>
        Friend Function FeatureEdges(vertices As Point3D(), triangles As IndexTriangle()) As IList(Of IndexLine)
            Dim res As New List(Of IndexLine)
            If vertices Is Nothing OrElse triangles Is Nothing Then Return res
            Dim canon As Integer() = Nothing
            Weld(vertices, canon)
            Dim edges As New Dictionary(Of Long, List(Of Integer))
            Dim firstPair As New Dictionary(Of Long, IndexLine)
            For ti As Integer = 0 To triangles.Length - 1
                Dim t As IndexTriangle = triangles(ti)
                If t Is Nothing Then Continue For
                Dim v As Integer() = {t.V1, t.V2, t.V3}
                For k As Integer = 0 To 2
                    Dim a As Integer = v(k), b As Integer = v((k + 1) Mod 3)
                    Dim key As Long = EdgeKey(canon(a), canon(b))
                    Dim l As List(Of Integer) = Nothing
                    If Not edges.TryGetValue(key, l) Then
                        l = New List(Of Integer)
                        edges.Add(key, l)
                        firstPair.Add(key, New IndexLine(a, b))
                    End If
                    l.Add(ti)
                Next
            Next
            Dim cosLimit As Double = Math.Cos(20.0 * Math.PI / 180.0)
            For Each kv As KeyValuePair(Of Long, List(Of Integer)) In edges
                Dim keep As Boolean
                If kv.Value.Count <> 2 Then
                    keep = True
                Else
                    Dim n1 As Vector3D = EntGeom.Unit(TriNormal(vertices, triangles(kv.Value(0))))
                    Dim n2 As Vector3D = EntGeom.Unit(TriNormal(vertices, triangles(kv.Value(1))))
                    keep = EntGeom.Dot(n1, n2) < cosLimit
                End If
                If keep Then res.Add(firstPair(kv.Key))
            Next
            Return res
        End Function

        ''' <summary>The polylines where the plane a·x + b·y + c·z + w = 0 cuts the triangles.</summary>
        Friend Function Section(vertices As Point3D(), triangles As IndexTriangle(), eq As Point4D) As ICurve()
            Dim segs As New List(Of Point3D())
            If vertices Is Nothing OrElse triangles Is Nothing OrElse eq Is Nothing Then Return New ICurve() {}
            Dim d(vertices.Length - 1) As Double
            For i As Integer = 0 To vertices.Length - 1
                Dim p As Point3D = vertices(i)
                If p IsNot Nothing Then d(i) = eq.X * p.X + eq.Y * p.Y + eq.Z * p.Z + eq.W
            Next
            For Each t As IndexTriangle In triangles
                If t Is Nothing Then Continue For
                Dim v As Integer() = {t.V1, t.V2, t.V3}
                Dim hits As New List(Of Point3D)
                For k As Integer = 0 To 2
                    Dim a As Integer = v(k), b As Integer = v((k + 1) Mod 3)
                    ' A vertex on the plane counts as lying on the positive side.
                    Dim sa As Boolean = d(a) >= 0, sb As Boolean = d(b) >= 0
                    If sa <> sb Then
                        Dim f As Double = d(a) / (d(a) - d(b))
                        hits.Add(EntGeom.Lerp(vertices(a), vertices(b), f))
                    End If
                Next
                If hits.Count = 2 AndAlso EntGeom.Dist(hits(0), hits(1)) > 0 Then segs.Add(hits.ToArray())
            Next
            Dim res As New List(Of ICurve)
            For Each pl As List(Of Point3D) In Chain(segs)
                res.Add(New LinearPath(pl.ToArray()))
            Next
            Return res.ToArray()
        End Function

        ''' <summary>Joins segments sharing end points into polylines.</summary>
        Friend Function Chain(segs As List(Of Point3D())) As List(Of List(Of Point3D))
            Dim res As New List(Of List(Of Point3D))
            If segs.Count = 0 Then Return res
            Dim all As New List(Of Point3D)
            For Each s As Point3D() In segs
                all.Add(s(0)) : all.Add(s(1))
            Next
            Dim canon As Integer() = Nothing
            Weld(all.ToArray(), canon)
            Dim at As New Dictionary(Of Integer, List(Of Integer))
            For i As Integer = 0 To segs.Count - 1
                For k As Integer = 0 To 1
                    Dim key As Integer = canon(2 * i + k)
                    Dim l As List(Of Integer) = Nothing
                    If Not at.TryGetValue(key, l) Then l = New List(Of Integer) : at.Add(key, l)
                    l.Add(i)
                Next
            Next
            Dim used(segs.Count - 1) As Boolean
            For s0 As Integer = 0 To segs.Count - 1
                If used(s0) Then Continue For
                used(s0) = True
                Dim ends As New LinkedList(Of Integer)
                ends.AddLast(canon(2 * s0))
                ends.AddLast(canon(2 * s0 + 1))
                ' Grow at the back, then at the front.
                For side As Integer = 0 To 1
                    Do
                        Dim tip As Integer = If(side = 0, ends.Last.Value, ends.First.Value)
                        Dim nextSeg As Integer = -1
                        For Each c As Integer In at(tip)
                            If Not used(c) Then nextSeg = c : Exit For
                        Next
                        If nextSeg < 0 Then Exit Do
                        used(nextSeg) = True
                        Dim other As Integer = If(canon(2 * nextSeg) = tip, canon(2 * nextSeg + 1), canon(2 * nextSeg))
                        If side = 0 Then ends.AddLast(other) Else ends.AddFirst(other)
                    Loop
                Next
                Dim pts As New List(Of Point3D)
                For Each c As Integer In ends
                    pts.Add(EntGeom.Copy(all(c)))
                Next
                res.Add(pts)
            Next
            Return res
        End Function

        ''' <summary>The surface swept by a profile (x = distance from the Z axis, y = height) turned once about Z.</summary>
        Friend Function Revolve(profile As Point2D(), slices As Integer) As Mesh
            slices = Math.Max(3, slices)
            Dim verts As New List(Of Point3D)
            Dim rings As New List(Of Integer())
            For Each pr As Point2D In profile
                Dim ring(slices - 1) As Integer
                If Math.Abs(pr.X) < 0.000000000001 Then
                    Dim idx As Integer = verts.Count
                    verts.Add(New Point3D(0, 0, pr.Y))
                    For j As Integer = 0 To slices - 1
                        ring(j) = idx
                    Next
                Else
                    For j As Integer = 0 To slices - 1
                        Dim a As Double = EntGeom.TwoPi * j / slices
                        ring(j) = verts.Count
                        verts.Add(New Point3D(pr.X * Math.Cos(a), pr.X * Math.Sin(a), pr.Y))
                    Next
                End If
                rings.Add(ring)
            Next
            Dim tris As New List(Of IndexTriangle)
            For i As Integer = 0 To rings.Count - 2
                Dim r0 As Integer() = rings(i), r1 As Integer() = rings(i + 1)
                For j As Integer = 0 To slices - 1
                    Dim j1 As Integer = (j + 1) Mod slices
                    If r0(j) <> r0(j1) Then tris.Add(New IndexTriangle(r0(j), r0(j1), r1(j1)))
                    If r1(j) <> r1(j1) Then tris.Add(New IndexTriangle(r0(j), r1(j1), r1(j)))
                Next
            Next
            Return New Mesh(verts.ToArray(), tris.ToArray())
        End Function

        ''' <summary>A tube of the given radius round the path p(t), t from t0 to t1.</summary>
        Friend Function Tube(path As Func(Of Double, Point3D), t0 As Double, t1 As Double, radius As Double, nPath As Integer, nSides As Integer, closedPath As Boolean, capped As Boolean) As Mesh
            Dim verts As New List(Of Point3D)
            Dim rings As New List(Of Integer())
            Dim nRings As Integer = If(closedPath, nPath, nPath + 1)
            Dim prevN As Vector3D = Nothing
            For i As Integer = 0 To nRings - 1
                Dim t As Double = t0 + (t1 - t0) * i / nPath
                Dim h As Double = (t1 - t0) / nPath / 10.0
                Dim c As Point3D = path(t)
                Dim tan As Vector3D = EntGeom.Unit(EntGeom.Vec(path(t - h), path(t + h)))
                ' Carry the previous side direction along (square to the tangent) so the rings do not twist.
                Dim nrm As Vector3D
                If prevN Is Nothing Then
                    Dim guess As Vector3D = If(Math.Abs(tan.Z) < 0.9, New Vector3D(0, 0, 1), New Vector3D(1, 0, 0))
                    nrm = EntGeom.Unit(EntGeom.Cross(EntGeom.Cross(tan, guess), tan))
                Else
                    Dim dd As Double = EntGeom.Dot(prevN, tan)
                    nrm = EntGeom.Unit(New Vector3D(prevN.X - dd * tan.X, prevN.Y - dd * tan.Y, prevN.Z - dd * tan.Z))
                End If
                prevN = nrm
                Dim bin As Vector3D = EntGeom.Cross(tan, nrm)
                Dim ring(nSides - 1) As Integer
                For j As Integer = 0 To nSides - 1
                    Dim a As Double = EntGeom.TwoPi * j / nSides
                    Dim ca As Double = radius * Math.Cos(a), sa As Double = radius * Math.Sin(a)
                    ring(j) = verts.Count
                    verts.Add(New Point3D(c.X + ca * nrm.X + sa * bin.X, c.Y + ca * nrm.Y + sa * bin.Y, c.Z + ca * nrm.Z + sa * bin.Z))
                Next
                rings.Add(ring)
            Next
            Dim tris As New List(Of IndexTriangle)
            Dim last As Integer = If(closedPath, rings.Count, rings.Count - 1)
            For i As Integer = 0 To last - 1
                Dim r0 As Integer() = rings(i), r1 As Integer() = rings((i + 1) Mod rings.Count)
                For j As Integer = 0 To nSides - 1
                    Dim j1 As Integer = (j + 1) Mod nSides
                    tris.Add(New IndexTriangle(r0(j), r0(j1), r1(j1)))
                    tris.Add(New IndexTriangle(r0(j), r1(j1), r1(j)))
                Next
            Next
            If capped AndAlso Not closedPath Then
                For Each k As Integer In New Integer() {0, rings.Count - 1}
                    Dim r As Integer() = rings(k)
                    Dim c As Point3D = path(If(k = 0, t0, t1))
                    Dim ci As Integer = verts.Count
                    verts.Add(EntGeom.Copy(c))
                    For j As Integer = 0 To nSides - 1
                        Dim j1 As Integer = (j + 1) Mod nSides
                        If k = 0 Then tris.Add(New IndexTriangle(ci, r(j1), r(j))) Else tris.Add(New IndexTriangle(ci, r(j), r(j1)))
                    Next
                Next
            End If
            Return New Mesh(verts.ToArray(), tris.ToArray())
        End Function

        ''' <summary>
        ''' The boundary form of a triangle mesh: neighbouring triangles in one plane make one face; each face's
        ''' boundary is chained into contours (the largest is the outer one).
        ''' </summary>
        Friend Function BuildPortion(vertices As Point3D(), triangles As IndexTriangle()) As Solid.Portion
            Dim canon As Integer() = Nothing
            Weld(vertices, canon)
            ' Compact the welded vertices.
            Dim newIndex As New Dictionary(Of Integer, Integer)
            Dim verts As New List(Of Point3D)
            For i As Integer = 0 To vertices.Length - 1
                If vertices(i) Is Nothing Then Continue For
                If canon(i) = i Then
                    newIndex.Add(i, verts.Count)
                    verts.Add(EntGeom.Copy(vertices(i)))
                End If
            Next
            Dim tris As New List(Of Integer())
            Dim normals As New List(Of Vector3D)
            For Each t As IndexTriangle In triangles
                If t Is Nothing Then Continue For
                Dim a As Integer = newIndex(canon(t.V1)), b As Integer = newIndex(canon(t.V2)), c As Integer = newIndex(canon(t.V3))
                If a = b OrElse b = c OrElse a = c Then Continue For
                Dim n As Vector3D = EntGeom.Cross(EntGeom.Vec(verts(a), verts(b)), EntGeom.Vec(verts(a), verts(c)))
                If EntGeom.Norm(n) = 0 Then Continue For
                tris.Add(New Integer() {a, b, c})
                normals.Add(EntGeom.Unit(n))
            Next
            ' Triangles by edge.
            Dim byEdge As New Dictionary(Of Long, List(Of Integer))
            For ti As Integer = 0 To tris.Count - 1
                For k As Integer = 0 To 2
                    Dim key As Long = EdgeKey(tris(ti)(k), tris(ti)((k + 1) Mod 3))
                    Dim l As List(Of Integer) = Nothing
                    If Not byEdge.TryGetValue(key, l) Then l = New List(Of Integer) : byEdge.Add(key, l)
                    l.Add(ti)
                Next
            Next
            ' Faces: flood fill over edges between triangles of one plane.
            Dim faceOf(tris.Count - 1) As Integer
            For i As Integer = 0 To faceOf.Length - 1
                faceOf(i) = -1
            Next
            Dim faceCount As Integer = 0
            Dim mn As Point3D = Nothing, mx As Point3D = Nothing
            EntGeom.Box(verts, mn, mx)
            Dim planeTol As Double = If(mn Is Nothing, 0.000001, Math.Max(0.000001, EntGeom.Dist(mn, mx) * 0.0000001))
            For s As Integer = 0 To tris.Count - 1
                If faceOf(s) >= 0 Then Continue For
                faceOf(s) = faceCount
                Dim stack As New Stack(Of Integer)
                stack.Push(s)
                Dim n0 As Vector3D = normals(s), p0 As Point3D = verts(tris(s)(0))
                While stack.Count > 0
                    Dim ti As Integer = stack.Pop()
                    For k As Integer = 0 To 2
                        Dim l As List(Of Integer) = byEdge(EdgeKey(tris(ti)(k), tris(ti)((k + 1) Mod 3)))
                        If l.Count <> 2 Then Continue For
                        For Each tj As Integer In l
                            If faceOf(tj) >= 0 Then Continue For
                            If EntGeom.Dot(normals(tj), n0) < 0.99999999 Then Continue For
                            Dim off As Double = 0
                            For Each vi As Integer In tris(tj)
                                off = Math.Max(off, Math.Abs(EntGeom.Dot(EntGeom.Vec(p0, verts(vi)), n0)))
                            Next
                            If off > planeTol Then Continue For
                            faceOf(tj) = faceOf(s)
                            stack.Push(tj)
                        Next
                    Next
                End While
                faceCount += 1
            Next
            ' Boundary half-edges of every face.
            Dim portion As New Solid.Portion()
            portion.Vertices = verts.ToArray()
            Dim faces As New List(Of Solid.Face)
            Dim cycles As New List(Of Solid.Cycle)
            Dim edgeDatas As New List(Of Solid.EdgeData)
            Dim faceNormal(faceCount - 1) As Vector3D
            Dim halfEdges(faceCount - 1) As List(Of Integer())
            For f As Integer = 0 To faceCount - 1
                halfEdges(f) = New List(Of Integer())
            Next
            For ti As Integer = 0 To tris.Count - 1
                Dim f As Integer = faceOf(ti)
                faceNormal(f) = normals(ti)
                For k As Integer = 0 To 2
                    Dim a As Integer = tris(ti)(k), b As Integer = tris(ti)((k + 1) Mod 3)
                    Dim l As List(Of Integer) = byEdge(EdgeKey(a, b))
                    Dim inner As Boolean = False
                    Dim otherFace As Integer = -1
                    For Each tj As Integer In l
                        If tj = ti Then Continue For
                        If faceOf(tj) = f Then inner = True Else otherFace = faceOf(tj)
                    Next
                    If Not inner Then halfEdges(f).Add(New Integer() {a, b, otherFace})
                Next
            Next
            For f As Integer = 0 To faceCount - 1
                ' Chain the face's boundary into loops.
                Dim fromVertex As New Dictionary(Of Integer, List(Of Integer))
                For h As Integer = 0 To halfEdges(f).Count - 1
                    Dim l As List(Of Integer) = Nothing
                    If Not fromVertex.TryGetValue(halfEdges(f)(h)(0), l) Then l = New List(Of Integer) : fromVertex.Add(halfEdges(f)(h)(0), l)
                    l.Add(h)
                Next
                Dim used(halfEdges(f).Count - 1) As Boolean
                Dim loops As New List(Of List(Of Integer))
                For h0 As Integer = 0 To halfEdges(f).Count - 1
                    If used(h0) Then Continue For
                    Dim lp As New List(Of Integer)
                    Dim h As Integer = h0
                    Do
                        used(h) = True
                        lp.Add(h)
                        Dim nextH As Integer = -1
                        For Each c As Integer In fromVertex(halfEdges(f)(h)(1))
                            If Not used(c) Then nextH = c : Exit For
                        Next
                        If nextH < 0 Then Exit Do
                        h = nextH
                    Loop
                    loops.Add(lp)
                Next
                ' Outer loop first: the largest area.
                Dim n As Vector3D = faceNormal(f)
                loops.Sort(Function(x, y) LoopArea(verts, halfEdges(f), y, n).CompareTo(LoopArea(verts, halfEdges(f), x, n)))
                Dim face As New Solid.Face With {.FaceLabel = f, .FirstContour = cycles.Count}
                faces.Add(face)
                For li As Integer = 0 To loops.Count - 1
                    Dim cyc As New Solid.Cycle With {.FirstEdge = edgeDatas.Count, .NextContour = If(li < loops.Count - 1, cycles.Count + 1, -1)}
                    cycles.Add(cyc)
                    Dim baseIndex As Integer = edgeDatas.Count
                    Dim cnt As Integer = loops(li).Count
                    For k As Integer = 0 To cnt - 1
                        Dim he As Integer() = halfEdges(f)(loops(li)(k))
                        Dim ed As New Solid.EdgeData With {.BeginVertex = he(0), .EndVertex = he(1),
                            .NextEdge = baseIndex + (k + 1) Mod cnt, .PreviousEdge = baseIndex + (k + cnt - 1) Mod cnt,
                            .NextFace = f, .PreviousFace = he(2)}
                        edgeDatas.Add(ed)
                    Next
                Next
            Next
            ' Angles between the faces on either side of each edge.
            For Each ed As Solid.EdgeData In edgeDatas
                If ed.PreviousFace >= 0 Then
                    Dim c As Double = Math.Max(-1.0, Math.Min(1.0, EntGeom.Dot(faceNormal(ed.NextFace), faceNormal(ed.PreviousFace))))
                    ed.Angle = Math.Acos(c)
                    ed.Type = If(ed.Angle > 0.000001, 1, 0)
                Else
                    ed.Type = 1
                End If
            Next
            portion.Faces = faces.ToArray()
            portion.Cycles = cycles.ToArray()
            portion.EdgeDatas = edgeDatas.ToArray()
            Return portion
        End Function

        Private Function LoopArea(verts As List(Of Point3D), halfEdges As List(Of Integer()), lp As List(Of Integer), n As Vector3D) As Double
            Dim sx As Double = 0, sy As Double = 0, sz As Double = 0
            For Each h As Integer In lp
                Dim a As Point3D = verts(halfEdges(h)(0)), b As Point3D = verts(halfEdges(h)(1))
                Dim c As Vector3D = EntGeom.Cross(a, b)
                sx += c.X : sy += c.Y : sz += c.Z
            Next
            Return Math.Abs(sx * n.X + sy * n.Y + sz * n.Z) / 2
        End Function

    End Module

    ''' <summary>Triangulation of a plane polygon with holes (holes bridged to the outer boundary, then ear clipping).</summary>
    Friend Module FaceTriangulator

        ''' <summary>Triangulates loops of points (first outer, then holes); the vertices used are appended to verts.</summary>
        Friend Function Triangulate(pl As Plane, loops As List(Of List(Of Point3D)), verts As List(Of Point3D)) As List(Of IndexTriangle)
            Dim idxLoops As New List(Of List(Of Integer))
            For Each lp As List(Of Point3D) In loops
                Dim pts As New List(Of Point3D)(lp)
                If pts.Count > 1 AndAlso EntGeom.Dist(pts(0), pts(pts.Count - 1)) <= 0.000000001 Then pts.RemoveAt(pts.Count - 1)
                If pts.Count < 3 Then Continue For
                Dim il As New List(Of Integer)
                For Each p As Point3D In pts
                    il.Add(verts.Count)
                    verts.Add(EntGeom.Copy(p))
                Next
                idxLoops.Add(il)
            Next
            If idxLoops.Count = 0 Then Return New List(Of IndexTriangle)
            Return TriangulateIndexed(pl, verts, idxLoops)
        End Function

        Private Function Area2(pts As List(Of Point2D), idx As List(Of Integer)) As Double
            Dim a As Double = 0
            For i As Integer = 0 To idx.Count - 1
                Dim p As Point2D = pts(idx(i)), q As Point2D = pts(idx((i + 1) Mod idx.Count))
                a += p.X * q.Y - q.X * p.Y
            Next
            Return a
        End Function

        ''' <summary>Triangulates loops of vertex indices (first outer, then holes) lying in plane pl.</summary>
        Friend Function TriangulateIndexed(pl As Plane, vertices As IList(Of Point3D), loops As List(Of List(Of Integer))) As List(Of IndexTriangle)
            Dim res As New List(Of IndexTriangle)
            ' 2D positions, by a local numbering.
            Dim pts As New List(Of Point2D)
            Dim globalOf As New List(Of Integer)
            Dim local As New List(Of List(Of Integer))
            For Each lp As List(Of Integer) In loops
                Dim l As New List(Of Integer)
                For Each g As Integer In lp
                    l.Add(pts.Count)
                    pts.Add(pl.Project(vertices(g)))
                    globalOf.Add(g)
                Next
                local.Add(l)
            Next
            ' Outer counter-clockwise, holes clockwise.
            Dim reversedOuter As Boolean = Area2(pts, local(0)) < 0
            If reversedOuter Then local(0).Reverse()
            For h As Integer = 1 To local.Count - 1
                If Area2(pts, local(h)) > 0 Then local(h).Reverse()
            Next
            Dim poly As New List(Of Integer)(local(0))
            ' Bridge holes, rightmost first.
            Dim holes As New List(Of List(Of Integer))
            For h As Integer = 1 To local.Count - 1
                holes.Add(local(h))
            Next
            holes.Sort(Function(a, b) MaxX(pts, b).CompareTo(MaxX(pts, a)))
            For hi As Integer = 0 To holes.Count - 1
                Dim hole As List(Of Integer) = holes(hi)
                Dim m As Integer = 0
                For k As Integer = 1 To hole.Count - 1
                    If pts(hole(k)).X > pts(hole(m)).X Then m = k
                Next
                Dim pm As Point2D = pts(hole(m))
                ' The nearest polygon vertex that can be joined to pm without crossing any edge.
                Dim best As Integer = -1
                Dim bestD As Double = Double.MaxValue
                For k As Integer = 0 To poly.Count - 1
                    Dim pv As Point2D = pts(poly(k))
                    Dim dd As Double = (pv.X - pm.X) ^ 2 + (pv.Y - pm.Y) ^ 2
                    If dd >= bestD Then Continue For
                    If CrossesAny(pts, poly, pm, pv) Then Continue For
                    Dim crosses As Boolean = False
                    For hj As Integer = hi To holes.Count - 1
                        If CrossesAny(pts, holes(hj), pm, pv) Then crosses = True : Exit For
                    Next
                    If crosses Then Continue For
                    best = k
                    bestD = dd
                Next
                If best < 0 Then Continue For
                Dim merged As New List(Of Integer)
                For k As Integer = 0 To best
                    merged.Add(poly(k))
                Next
                For k As Integer = 0 To hole.Count
                    merged.Add(hole((m + k) Mod hole.Count))
                Next
                For k As Integer = best To poly.Count - 1
                    merged.Add(poly(k))
                Next
                poly = merged
            Next
            ' Ear clipping.
            Dim guard As Integer = 0
            While poly.Count > 3 AndAlso guard < 100000
                guard += 1
                Dim found As Boolean = False
                For i As Integer = 0 To poly.Count - 1
                    Dim ia As Integer = poly((i + poly.Count - 1) Mod poly.Count), ib As Integer = poly(i), ic As Integer = poly((i + 1) Mod poly.Count)
                    If Cross(pts(ia), pts(ib), pts(ic)) <= 0 Then Continue For
                    Dim inside As Boolean = False
                    For Each j As Integer In poly
                        If j = ia OrElse j = ib OrElse j = ic Then Continue For
                        If Same(pts(j), pts(ia)) OrElse Same(pts(j), pts(ib)) OrElse Same(pts(j), pts(ic)) Then Continue For
                        If InTriangle(pts(j), pts(ia), pts(ib), pts(ic)) Then inside = True : Exit For
                    Next
                    If inside Then Continue For
                    AddTri(res, globalOf, ia, ib, ic, reversedOuter)
                    poly.RemoveAt(i)
                    found = True
                    Exit For
                Next
                If Not found Then
                    ' Left with a degenerate (or self-touching) remainder: drop a flat corner or cut a fan.
                    Dim removed As Boolean = False
                    For i As Integer = 0 To poly.Count - 1
                        Dim ia As Integer = poly((i + poly.Count - 1) Mod poly.Count), ib As Integer = poly(i), ic As Integer = poly((i + 1) Mod poly.Count)
                        If Math.Abs(Cross(pts(ia), pts(ib), pts(ic))) < 0.000000000001 Then poly.RemoveAt(i) : removed = True : Exit For
                    Next
                    If Not removed Then
                        For i As Integer = 1 To poly.Count - 2
                            AddTri(res, globalOf, poly(0), poly(i), poly(i + 1), reversedOuter)
                        Next
                        poly.Clear()
                    End If
                End If
            End While
            If poly.Count = 3 AndAlso Math.Abs(Cross(pts(poly(0)), pts(poly(1)), pts(poly(2)))) > 0 Then AddTri(res, globalOf, poly(0), poly(1), poly(2), reversedOuter)
            Return res
        End Function

        Private Sub AddTri(res As List(Of IndexTriangle), globalOf As List(Of Integer), a As Integer, b As Integer, c As Integer, reversedOuter As Boolean)
            ' Keep the winding of the given outer loop.
            If reversedOuter Then
                res.Add(New IndexTriangle(globalOf(a), globalOf(c), globalOf(b)))
            Else
                res.Add(New IndexTriangle(globalOf(a), globalOf(b), globalOf(c)))
            End If
        End Sub

        Private Function MaxX(pts As List(Of Point2D), l As List(Of Integer)) As Double
            Dim m As Double = Double.MinValue
            For Each i As Integer In l
                m = Math.Max(m, pts(i).X)
            Next
            Return m
        End Function

        Private Function Same(a As Point2D, b As Point2D) As Boolean
            Return a.X = b.X AndAlso a.Y = b.Y
        End Function

        Private Function Cross(a As Point2D, b As Point2D, c As Point2D) As Double
            Return (b.X - a.X) * (c.Y - a.Y) - (b.Y - a.Y) * (c.X - a.X)
        End Function

        Private Function OnSegment(a As Point2D, p As Point2D, q As Point2D) As Boolean
            Dim lx As Double = q.X - p.X, ly As Double = q.Y - p.Y
            Dim l2 As Double = lx * lx + ly * ly
            If l2 = 0 Then Return False
            If Math.Abs(Cross(p, q, a)) > 0.000000001 * l2 Then Return False
            Dim t As Double = ((a.X - p.X) * lx + (a.Y - p.Y) * ly) / l2
            Return t > 0 AndAlso t < 1
        End Function

        Private Function InTriangle(p As Point2D, a As Point2D, b As Point2D, c As Point2D) As Boolean
            Return Cross(a, b, p) >= 0 AndAlso Cross(b, c, p) >= 0 AndAlso Cross(c, a, p) >= 0
        End Function

        ''' <summary>True when segment p–q properly crosses an edge of the loop (edges touching p or q do not count).</summary>
        Private Function CrossesAny(pts As List(Of Point2D), lp As List(Of Integer), p As Point2D, q As Point2D) As Boolean
            For k As Integer = 0 To lp.Count - 1
                Dim a As Point2D = pts(lp(k)), b As Point2D = pts(lp((k + 1) Mod lp.Count))
                If Same(a, p) OrElse Same(a, q) OrElse Same(b, p) OrElse Same(b, q) Then Continue For
                ' A vertex lying on the segment blocks it too.
                If OnSegment(a, p, q) Then Return True
                Dim d1 As Double = Cross(p, q, a), d2 As Double = Cross(p, q, b)
                Dim d3 As Double = Cross(a, b, p), d4 As Double = Cross(a, b, q)
                If ((d1 > 0 AndAlso d2 < 0) OrElse (d1 < 0 AndAlso d2 > 0)) AndAlso ((d3 > 0 AndAlso d4 < 0) OrElse (d3 < 0 AndAlso d4 > 0)) Then Return True
            Next
            Return False
        End Function

    End Module

End Namespace
