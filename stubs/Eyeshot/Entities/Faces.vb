' Stand-in for devDept.Eyeshot, written from the program's callers (EdgeGrinding): the faceted and surface entities Region, Surface, PlanarSurface, Mesh, Solid and Solid3D.

Imports devDept.Geometry
Imports devDept.Graphics

Namespace devDept.Eyeshot.Entities

    ''' <summary>A plane area bounded by closed curves: the first is the outer boundary, the others are holes.</summary>
    Public Class Region
        Inherits PlanarEntity

        Private ReadOnly m_Contours As New List(Of ICurve)

        Public Sub New(ParamArray contours As ICurve())
            Me.New(contours, Nothing, True)
        End Sub

        ''' <summary>The region of the contours lying in plane (when plane is Nothing, the plane of the first contour).</summary>
        Public Sub New(contours As ICurve(), plane As Plane, sense As Boolean)
            If contours IsNot Nothing Then
                For Each c As ICurve In contours
                    If c IsNot Nothing Then m_Contours.Add(c)
                Next
            End If
            If plane IsNot Nothing Then
                m_Plane = plane.Clone()
            ElseIf m_Contours.Count > 0 Then
                Dim pl As Plane = Nothing
                EntGeom.FitPlane(ContourPoints(m_Contours(0)), 0.001, pl)
                If pl IsNot Nothing Then m_Plane = pl
            End If
        End Sub

        Public ReadOnly Property ContourList As List(Of ICurve)
            Get
                Return m_Contours
            End Get
        End Property

        Friend Shared Function ContourPoints(c As ICurve) As List(Of Point3D)
            Dim l As New List(Of Point3D)
            Dim e As Entity = TryCast(c, Entity)
            If e IsNot Nothing AndAlso e.Vertices IsNot Nothing Then l.AddRange(e.Vertices)
            Return l
        End Function

        ''' <summary>Solid modelling: not available in the stand-in (Nothing).</summary>
        Public Function ExtrudeAsSolid(amount As Vector3D, tolerance As Double) As Solid
            Return Nothing
        End Function

        ''' <summary>The flat surface of the region: a bilinear patch over its extent in the plane, with the region triangulated.</summary>
        Public Function ConvertToSurface() As Surface
            If m_Contours.Count = 0 Then Return Nothing
            Dim loops As New List(Of List(Of Point3D))
            For Each c As ICurve In m_Contours
                Dim pts As List(Of Point3D) = ContourPoints(c)
                If pts.Count >= 3 Then loops.Add(pts)
            Next
            If loops.Count = 0 Then Return Nothing
            Dim verts As New List(Of Point3D)
            Dim tris As List(Of IndexTriangle) = FaceTriangulator.Triangulate(m_Plane, loops, verts)
            If tris Is Nothing OrElse tris.Count = 0 Then Return Nothing
            Dim s As New PlanarSurface(m_Plane, verts.ToArray(), tris.ToArray())
            CopyAttributesTo(s)
            s.Selected = False
            Return s
        End Function

        Public Overrides Sub TransformBy(transformation As Transformation)
            For Each c As ICurve In m_Contours
                c.TransformBy(transformation)
            Next
            m_Plane = EntGeom.TransformedPlane(m_Plane, transformation)
        End Sub

        Friend Overrides Function GetWireframe() As List(Of Point3D())
            Dim l As New List(Of Point3D())
            For Each c As ICurve In m_Contours
                Dim e As Entity = TryCast(c, Entity)
                If e IsNot Nothing Then l.AddRange(e.GetWireframe())
            Next
            Return l
        End Function

        Protected Friend Overrides Function CloneCore() As Entity
            Dim cs As New List(Of ICurve)
            For Each c As ICurve In m_Contours
                Dim e As Entity = TryCast(c, Entity)
                cs.Add(If(e IsNot Nothing, DirectCast(e.CloneCore(), ICurve), c))
            Next
            Dim r As New Region(cs.ToArray(), m_Plane.Clone(), True)
            CopyAttributesTo(r)
            Return r
        End Function

    End Class

    ''' <summary>
    ''' A NURBS surface (DegreeU/V, KnotVectorU/V, ControlPoints) carried with its triangulation (Vertices, Triangles).
    ''' Surface modelling (loft, trim, thickening) needs a geometry kernel and gives nothing here.
    ''' </summary>
    Public Class Surface
        Inherits Entity
        Implements IFace

        Protected m_Triangles As IndexTriangle() = New IndexTriangle() {}

        Public Sub New()
            m_Vertices = New Point3D() {}
        End Sub

        Public Property DegreeU As Integer = 1
        Public Property DegreeV As Integer = 1
        Public Property KnotVectorU As Double() = New Double() {0, 0, 1, 1}
        Public Property KnotVectorV As Double() = New Double() {0, 0, 1, 1}
        Public Property ControlPoints As Point4D(,)

        Public Property Triangles As IndexTriangle()
            Get
                Return m_Triangles
            End Get
            Set(value As IndexTriangle())
                m_Triangles = If(value, New IndexTriangle() {})
            End Set
        End Property

        ''' <summary>Surface modelling: not available in the stand-in (Nothing).</summary>
        Public Shared Function Loft(curves As IList(Of ICurve), Optional degree As Integer = 3) As Surface()
            Return Nothing
        End Function

        ''' <summary>Surface/plane trimming: not available in the stand-in (the list is left as it is).</summary>
        Public Shared Function Trim(surfaces As IList(Of Surface), Optional plane As Plane = Nothing, Optional tolerance As Double = 0) As ssiFailureType
            Return ssiFailureType.Failure
        End Function

        ''' <summary>The triangulation as a mesh (the tolerance arguments do not refine it).</summary>
        Public Function ConvertToMesh(Optional tolerance As Double = 0, Optional maxSubdivisions As Double = 0, Optional nature As Mesh.natureType = Mesh.natureType.Plain, Optional weld As Boolean = False) As Mesh
            If m_Vertices Is Nothing OrElse m_Vertices.Length = 0 OrElse m_Triangles.Length = 0 Then Return Nothing
            Dim m As New Mesh(EntGeom.CopyAll(m_Vertices), CopyTriangles(m_Triangles))
            m.MeshNature = nature
            CopyAttributesTo(m)
            m.Selected = False
            Return m
        End Function

        ''' <summary>Thickening a surface into a solid: not available in the stand-in (Nothing).</summary>
        Public Function ConvertToSolid(Optional tolerance As Double = 0, Optional thickness As Double = 0) As Solid
            Return Nothing
        End Function

        Public Function GetPolygonMeshes() As Mesh() Implements IFace.GetPolygonMeshes
            Dim m As Mesh = ConvertToMesh()
            If m Is Nothing Then Return New Mesh() {}
            Return New Mesh() {m}
        End Function

        Friend Shared Function CopyTriangles(t As IndexTriangle()) As IndexTriangle()
            If t Is Nothing Then Return New IndexTriangle() {}
            Dim r(t.Length - 1) As IndexTriangle
            For i As Integer = 0 To t.Length - 1
                If t(i) IsNot Nothing Then r(i) = New IndexTriangle(t(i).V1, t(i).V2, t(i).V3)
            Next
            Return r
        End Function

        Public Overrides Sub TransformBy(transformation As Transformation)
            m_Vertices = EntGeom.TransformedPoints(m_Vertices, transformation)
            If ControlPoints IsNot Nothing Then
                For i As Integer = 0 To ControlPoints.GetLength(0) - 1
                    For j As Integer = 0 To ControlPoints.GetLength(1) - 1
                        Dim c As Point4D = ControlPoints(i, j)
                        If c Is Nothing Then Continue For
                        Dim q As Point3D = EntGeom.Transformed(New Point3D(c.X, c.Y, c.Z), transformation)
                        ControlPoints(i, j) = New Point4D(q.X, q.Y, q.Z, c.W)
                    Next
                Next
            End If
        End Sub

        Friend Overrides Function GetWireframe() As List(Of Point3D())
            Return New List(Of Point3D())
        End Function

        Public Shadows Function Clone() As Surface
            Return DirectCast(CloneCore(), Surface)
        End Function

        Protected Friend Overrides Function CloneCore() As Entity
            Dim s As Surface = DirectCast(MemberwiseClone(), Surface)
            s.m_Vertices = EntGeom.CopyAll(m_Vertices)
            s.m_Triangles = CopyTriangles(m_Triangles)
            If ControlPoints IsNot Nothing Then
                Dim cp(ControlPoints.GetLength(0) - 1, ControlPoints.GetLength(1) - 1) As Point4D
                For i As Integer = 0 To cp.GetLength(0) - 1
                    For j As Integer = 0 To cp.GetLength(1) - 1
                        Dim c As Point4D = ControlPoints(i, j)
                        If c IsNot Nothing Then cp(i, j) = New Point4D(c.X, c.Y, c.Z, c.W)
                    Next
                Next
                s.ControlPoints = cp
            End If
            If KnotVectorU IsNot Nothing Then s.KnotVectorU = DirectCast(KnotVectorU.Clone(), Double())
            If KnotVectorV IsNot Nothing Then s.KnotVectorV = DirectCast(KnotVectorV.Clone(), Double())
            CopyAttributesTo(s)
            Return s
        End Function

    End Class

    ''' <summary>A flat surface: a degree-1 patch over the extent of its triangles in its plane.</summary>
    Public Class PlanarSurface
        Inherits Surface

        Private m_Plane As Plane

        Friend Sub New(plane As Plane, vertices As Point3D(), triangles As IndexTriangle())
            m_Plane = plane.Clone()
            m_Vertices = vertices
            m_Triangles = triangles
            ' The patch's corners: the extent of the vertices along the plane's axes.
            Dim u0 As Double = Double.MaxValue, v0 As Double = Double.MaxValue, u1 As Double = Double.MinValue, v1 As Double = Double.MinValue
            For Each p As Point3D In vertices
                Dim uv As Point2D = m_Plane.Project(p)
                u0 = Math.Min(u0, uv.X) : v0 = Math.Min(v0, uv.Y)
                u1 = Math.Max(u1, uv.X) : v1 = Math.Max(v1, uv.Y)
            Next
            Dim cp(1, 1) As Point4D
            Dim us As Double() = {u0, u1}, vs As Double() = {v0, v1}
            For i As Integer = 0 To 1
                For j As Integer = 0 To 1
                    Dim q As Point3D = m_Plane.PointAt(us(i), vs(j))
                    cp(i, j) = New Point4D(q.X, q.Y, q.Z, 1.0)
                Next
            Next
            ControlPoints = cp
        End Sub

        Public Overrides Sub TransformBy(transformation As Transformation)
            MyBase.TransformBy(transformation)
            m_Plane = EntGeom.TransformedPlane(m_Plane, transformation)
        End Sub

        Protected Friend Overrides Function CloneCore() As Entity
            Dim s As PlanarSurface = DirectCast(MyBase.CloneCore(), PlanarSurface)
            s.m_Plane = m_Plane.Clone()
            Return s
        End Function

    End Class

    ''' <summary>A triangle mesh: Vertices and Triangles (indices into Vertices).</summary>
    Public Class Mesh
        Inherits Entity
        Implements IFace

        Public Enum natureType
            Plain = 0
            Smooth = 1
            Rich = 2
            RichPlain = 3
            RichSmooth = 4
            Standard = 5
            ColorSmooth = 6
            PerNodeColors = 7
            PerNodeColorsSmooth = 8
            PerPolyColors = 9
            DistinctConvexPolys = 10
        End Enum

        Public Enum edgeStyleType
            None = 0
            Free = 1
            Sharp = 2
            Boundary = 3
        End Enum

        Private m_Triangles As IndexTriangle() = New IndexTriangle() {}

        Public Property MeshNature As natureType = natureType.Plain
        Public Property EdgeStyle As edgeStyleType = edgeStyleType.Sharp
        Public Property TextureCoords As PointF()

        Public Sub New()
            m_Vertices = New Point3D() {}
        End Sub

        ''' <summary>A mesh with room for the given numbers of vertices and triangles (to be filled by the caller).</summary>
        Public Sub New(vertexCount As Integer, triangleCount As Integer, nature As natureType)
            ReDim m_Vertices(Math.Max(0, vertexCount) - 1)
            ReDim m_Triangles(Math.Max(0, triangleCount) - 1)
            MeshNature = nature
        End Sub

        Public Sub New(vertices As IList(Of Point3D), triangles As IList(Of IndexTriangle))
            m_Vertices = If(TryCast(vertices, Point3D()), If(vertices Is Nothing, New Point3D() {}, vertices.ToArray()))
            m_Triangles = If(TryCast(triangles, IndexTriangle()), If(triangles Is Nothing, New IndexTriangle() {}, triangles.ToArray()))
        End Sub

        Public Sub New(vertices As IList(Of Point3D), triangles As IList(Of IndexTriangle), nature As natureType)
            Me.New(vertices, triangles)
            MeshNature = nature
        End Sub

        Public Property Triangles As IndexTriangle()
            Get
                Return m_Triangles
            End Get
            Set(value As IndexTriangle())
                m_Triangles = If(value, New IndexTriangle() {})
            End Set
        End Property

        ''' <summary>The edges worth drawing: boundary edges and the edges between triangles meeting at an angle.</summary>
        Public ReadOnly Property Edges As IList(Of IndexLine)
            Get
                Return MeshTools.FeatureEdges(m_Vertices, m_Triangles)
            End Get
        End Property

        Public Function GetPolygonMeshes() As Mesh() Implements IFace.GetPolygonMeshes
            Return New Mesh() {Me}
        End Function

        ''' <summary>The closed polyhedron of this mesh (its planar faces found from the triangles).</summary>
        Public Function ConvertToSolid() As Solid
            If m_Vertices Is Nothing OrElse m_Triangles Is Nothing OrElse m_Triangles.Length = 0 Then Return Nothing
            Dim p As Solid.Portion = Solid.Portion.FromTriangles(m_Vertices, m_Triangles)
            Dim s As New Solid(Solid.brepType.closed, Nothing, New Solid.Portion() {p})
            CopyAttributesTo(s)
            s.Selected = False
            Return s
        End Function

        ''' <summary>The curves where the plane a·x + b·y + c·z + d = 0 (X, Y, Z, W of the equation) cuts the mesh, as polylines.</summary>
        Public Function Section(planeEquation As Point4D, Optional tolerance As Object = Nothing) As ICurve()
            Return MeshTools.Section(m_Vertices, m_Triangles, planeEquation)
        End Function

        ''' <summary>A box from the origin to (width, depth, height).</summary>
        Public Shared Function CreateBox(width As Double, depth As Double, height As Double) As Mesh
            Dim v As Point3D() = {EntGeom.P(0, 0, 0), EntGeom.P(width, 0, 0), EntGeom.P(width, depth, 0), EntGeom.P(0, depth, 0),
                                  EntGeom.P(0, 0, height), EntGeom.P(width, 0, height), EntGeom.P(width, depth, height), EntGeom.P(0, depth, height)}
            Dim q As Integer(,) = {{0, 3, 2, 1}, {4, 5, 6, 7}, {0, 1, 5, 4}, {1, 2, 6, 5}, {2, 3, 7, 6}, {3, 0, 4, 7}}
            Dim t As New List(Of IndexTriangle)
            For f As Integer = 0 To 5
                t.Add(New IndexTriangle(q(f, 0), q(f, 1), q(f, 2)))
                t.Add(New IndexTriangle(q(f, 0), q(f, 2), q(f, 3)))
            Next
            Return New Mesh(v, t.ToArray())
        End Function

        ''' <summary>A (truncated) cone along +Z from radius bottomRadius at z = 0 to topRadius at z = height, closed at both ends.</summary>
        Public Shared Function CreateCone(bottomRadius As Double, topRadius As Double, height As Double, slices As Integer) As Mesh
            Return MeshTools.Revolve(New Point2D() {New Point2D(0, 0), New Point2D(bottomRadius, 0), New Point2D(topRadius, height), New Point2D(0, height)}, slices)
        End Function

        ''' <summary>A closed cylinder along +Z from z = 0 to z = height.</summary>
        Public Shared Function CreateCylinder(radius As Double, height As Double, slices As Integer) As Mesh
            Return CreateCone(radius, radius, height, slices)
        End Function

        ''' <summary>A sphere about the origin.</summary>
        Public Shared Function CreateSphere(radius As Double, slices As Integer, stacks As Integer, Optional nature As natureType = natureType.Plain) As Mesh
            stacks = Math.Max(2, stacks)
            Dim prof(stacks) As Point2D
            For i As Integer = 0 To stacks
                Dim a As Double = -Math.PI / 2 + Math.PI * i / stacks
                prof(i) = New Point2D(If(i = 0 OrElse i = stacks, 0.0, radius * Math.Cos(a)), radius * Math.Sin(a))
            Next
            Dim m As Mesh = MeshTools.Revolve(prof, slices)
            m.MeshNature = nature
            Return m
        End Function

        ''' <summary>A torus about the Z axis (ring radius majorRadius, tube radius minorRadius).</summary>
        Public Shared Function CreateTorus(majorRadius As Double, minorRadius As Double, slices As Integer, stacks As Integer) As Mesh
            Return MeshTools.Tube(Function(t As Double) EntGeom.P(majorRadius * Math.Cos(t), majorRadius * Math.Sin(t), 0), 0, EntGeom.TwoPi, minorRadius, Math.Max(3, slices), Math.Max(3, stacks), True, False)
        End Function

        ''' <summary>
        ''' A helical spring about the Z axis: coil radius, wire radius, wire sides, segments per turn,
        ''' pitch (rise per turn), number of turns; capped closes the wire ends.
        ''' </summary>
        Public Shared Function CreateSpring(radius As Double, wireRadius As Double, wireSlices As Integer, slicesPerTurn As Integer, pitch As Double, turns As Double, capped As Boolean) As Mesh
            Dim n As Integer = Math.Max(3, CInt(Math.Ceiling(Math.Max(3, slicesPerTurn) * Math.Max(0.01, turns))))
            Return MeshTools.Tube(Function(t As Double) EntGeom.P(radius * Math.Cos(t), radius * Math.Sin(t), pitch * t / EntGeom.TwoPi), 0, EntGeom.TwoPi * turns, wireRadius, n, Math.Max(3, wireSlices), False, capped)
        End Function

        ''' <summary>An arrow along +Z from the origin: a stem (radius, length) and a conical head (radius, length).</summary>
        Public Shared Function CreateArrow(stemRadius As Double, stemLength As Double, headRadius As Double, headLength As Double, slices As Integer, Optional nature As natureType = natureType.Plain) As Mesh
            Dim m As Mesh = MeshTools.Revolve(New Point2D() {New Point2D(0, 0), New Point2D(stemRadius, 0), New Point2D(stemRadius, stemLength),
                                                             New Point2D(headRadius, stemLength), New Point2D(0, stemLength + headLength)}, slices)
            m.MeshNature = nature
            Return m
        End Function

        ''' <summary>The same arrow starting at basePoint and pointing along direction.</summary>
        Public Shared Function CreateArrow(basePoint As Point3D, direction As Vector3D, stemRadius As Double, stemLength As Double, headRadius As Double, headLength As Double, slices As Integer, Optional nature As natureType = natureType.Plain) As Mesh
            Dim m As Mesh = CreateArrow(stemRadius, stemLength, headRadius, headLength, slices, nature)
            Dim d As Vector3D = EntGeom.Unit(direction)
            If EntGeom.Norm(d) > 0 Then
                Dim pl As New Plane(New Point3D(0, 0, 0), d)
                Dim t As New Transformation()
                t.Rotation(New Plane(), pl)
                m.TransformBy(t)
            End If
            m.Translate(basePoint.X, basePoint.Y, basePoint.Z)
            Return m
        End Function

        Friend Overrides Function GetWireframe() As List(Of Point3D())
            Return New List(Of Point3D())
        End Function

        Public Shadows Function Clone() As Mesh
            Return DirectCast(CloneCore(), Mesh)
        End Function

        Protected Friend Overrides Function CloneCore() As Entity
            Dim m As New Mesh(EntGeom.CopyAll(m_Vertices), Surface.CopyTriangles(m_Triangles))
            m.MeshNature = MeshNature
            m.EdgeStyle = EdgeStyle
            If TextureCoords IsNot Nothing Then m.TextureCoords = DirectCast(TextureCoords.Clone(), PointF())
            CopyAttributesTo(m)
            Return m
        End Function

    End Class

    ''' <summary>
    ''' A polyhedral solid in boundary form: Portions (shells), each with Vertices, planar Faces whose
    ''' contours are Cycles of directed EdgeDatas. Solid modelling operations (booleans, sweeps, splits) need a
    ''' geometry kernel and give nothing here.
    ''' </summary>
    Public Class Solid
        Inherits Entity
        Implements IFace

        Public Enum brepType
            closed = 0
            open = 1
        End Enum

        ''' <summary>A face: FaceLabel (the program's label) and FirstContour, the index of its outer cycle.</summary>
        Public Class Face
            Public Property FaceLabel As Integer
            Public Property FirstContour As Integer = -1
        End Class

        ''' <summary>A contour of a face: FirstEdge (an index of EdgeDatas) and NextContour (the next cycle of the same face, -1 at the last).</summary>
        Public Class Cycle
            Public Property FirstEdge As Integer = -1
            Public Property NextContour As Integer = -1
        End Class

        ''' <summary>
        ''' A directed edge of a contour: from BeginVertex to EndVertex; NextEdge/PreviousEdge run round the
        ''' same contour; NextFace is the face it bounds, PreviousFace the face on its other side (-1 when none);
        ''' Angle is the angle between the two faces' normals (radians); Type is 1 for a sharp edge, 0 for a smooth one.
        ''' </summary>
        Public Class EdgeData
            Public Property [Type] As Integer
            Public Property BeginVertex As Integer
            Public Property EndVertex As Integer
            Public Property PreviousEdge As Integer = -1
            Public Property NextEdge As Integer = -1
            Public Property PreviousFace As Integer = -1
            Public Property NextFace As Integer = -1
            Public Property Angle As Double
        End Class

        ''' <summary>One shell of a solid.</summary>
        Public Class Portion
            Public Property Id As Integer
            Public Property Vertices As Point3D()
            Public Property Faces As Face() = New Face() {}
            Public Property Cycles As Cycle() = New Cycle() {}
            Public Property EdgeDatas As EdgeData() = New EdgeData() {}

            ''' <summary>Builds the boundary form of a closed triangle mesh (coplanar neighbouring triangles make one face).</summary>
            Friend Shared Function FromTriangles(vertices As Point3D(), triangles As IndexTriangle()) As Portion
                Return MeshTools.BuildPortion(vertices, triangles)
            End Function

            ''' <summary>The vertex indices round a contour, in order.</summary>
            Friend Function CycleVertices(cycleIndex As Integer) As List(Of Integer)
                Dim l As New List(Of Integer)
                If cycleIndex < 0 OrElse cycleIndex >= Cycles.Length Then Return l
                Dim first As Integer = Cycles(cycleIndex).FirstEdge
                Dim e As Integer = first
                Dim guard As Integer = 0
                While e >= 0 AndAlso e < EdgeDatas.Length AndAlso guard <= EdgeDatas.Length
                    l.Add(EdgeDatas(e).BeginVertex)
                    e = EdgeDatas(e).NextEdge
                    guard += 1
                    If e = first Then Exit While
                End While
                Return l
            End Function

            ''' <summary>The cycle indices of a face, outer first.</summary>
            Friend Function FaceCycles(faceIndex As Integer) As List(Of Integer)
                Dim l As New List(Of Integer)
                If faceIndex < 0 OrElse faceIndex >= Faces.Length Then Return l
                Dim c As Integer = Faces(faceIndex).FirstContour
                While c >= 0 AndAlso c < Cycles.Length AndAlso l.Count <= Cycles.Length
                    l.Add(c)
                    c = Cycles(c).NextContour
                End While
                Return l
            End Function

            Private Function CyclePath(c As Integer) As LinearPath
                Dim idx As List(Of Integer) = CycleVertices(c)
                Dim pts As New List(Of Point3D)
                For Each i As Integer In idx
                    pts.Add(EntGeom.Copy(Vertices(i)))
                Next
                If pts.Count > 0 Then pts.Add(EntGeom.Copy(pts(0)))
                Return New LinearPath(pts)
            End Function

            ''' <summary>The outer contour of face faceIndex and its holes, as closed polylines.</summary>
            Public Sub GetFace(faceIndex As Integer, ByRef outer As LinearPath, ByRef inner As LinearPath())
                Dim cs As List(Of Integer) = FaceCycles(faceIndex)
                outer = Nothing
                Dim holes As New List(Of LinearPath)
                For k As Integer = 0 To cs.Count - 1
                    If k = 0 Then
                        outer = CyclePath(cs(k))
                    Else
                        holes.Add(CyclePath(cs(k)))
                    End If
                Next
                inner = holes.ToArray()
            End Sub

            ''' <summary>The plane of face faceIndex as its equation a·x + b·y + c·z + d = 0 (X, Y, Z, W; outward unit normal).</summary>
            Public Function GetFacePlane(faceIndex As Integer) As Point4D
                Dim cs As List(Of Integer) = FaceCycles(faceIndex)
                If cs.Count = 0 Then Return Nothing
                Dim idx As List(Of Integer) = CycleVertices(cs(0))
                Dim nx As Double = 0, ny As Double = 0, nz As Double = 0
                For i As Integer = 0 To idx.Count - 1
                    Dim a As Point3D = Vertices(idx(i)), b As Point3D = Vertices(idx((i + 1) Mod idx.Count))
                    nx += (a.Y - b.Y) * (a.Z + b.Z)
                    ny += (a.Z - b.Z) * (a.X + b.X)
                    nz += (a.X - b.X) * (a.Y + b.Y)
                Next
                Dim n As Vector3D = EntGeom.Unit(New Vector3D(nx, ny, nz))
                Dim p0 As Point3D = Vertices(idx(0))
                Return New Point4D(n.X, n.Y, n.Z, -(n.X * p0.X + n.Y * p0.Y + n.Z * p0.Z))
            End Function

            ''' <summary>Each edge between two vertices once.</summary>
            Public ReadOnly Property Edges As IList(Of IndexLine)
                Get
                    Dim l As New List(Of IndexLine)
                    Dim seen As New HashSet(Of Long)
                    For Each e As EdgeData In EdgeDatas
                        Dim a As Integer = Math.Min(e.BeginVertex, e.EndVertex), b As Integer = Math.Max(e.BeginVertex, e.EndVertex)
                        If seen.Add(CLng(a) * &H100000000L + b) Then l.Add(New IndexLine(a, b))
                    Next
                    Return l
                End Get
            End Property

            ''' <summary>The faces triangulated (indices into Vertices).</summary>
            Friend Function Triangulate() As List(Of IndexTriangle)
                Dim res As New List(Of IndexTriangle)
                For f As Integer = 0 To Faces.Length - 1
                    Dim loops As New List(Of List(Of Integer))
                    For Each c As Integer In FaceCycles(f)
                        Dim idx As List(Of Integer) = CycleVertices(c)
                        If idx.Count >= 3 Then loops.Add(idx)
                    Next
                    If loops.Count = 0 Then Continue For
                    Dim eq As Point4D = GetFacePlane(f)
                    Dim pl As New Plane(Vertices(loops(0)(0)), New Vector3D(eq.X, eq.Y, eq.Z))
                    res.AddRange(FaceTriangulator.TriangulateIndexed(pl, Vertices, loops))
                Next
                Return res
            End Function

            Friend Function Copy() As Portion
                Dim p As New Portion()
                p.Id = Id
                p.Vertices = EntGeom.CopyAll(Vertices)
                p.Faces = Faces.Select(Function(f) New Face With {.FaceLabel = f.FaceLabel, .FirstContour = f.FirstContour}).ToArray()
                p.Cycles = Cycles.Select(Function(c) New Cycle With {.FirstEdge = c.FirstEdge, .NextContour = c.NextContour}).ToArray()
                p.EdgeDatas = EdgeDatas.Select(Function(e) New EdgeData With {.Type = e.Type, .BeginVertex = e.BeginVertex, .EndVertex = e.EndVertex,
                    .PreviousEdge = e.PreviousEdge, .NextEdge = e.NextEdge, .PreviousFace = e.PreviousFace, .NextFace = e.NextFace, .Angle = e.Angle}).ToArray()
                Return p
            End Function
        End Class

        Private m_Portions As New List(Of Portion)

        Public Property BRepMode As brepType = brepType.closed
        Public Property TextureMapping As TextureMapping

        Public Sub New()
        End Sub

        Public Sub New(type As brepType, textureMapping As TextureMapping, portions As IList(Of Portion))
            BRepMode = type
            Me.TextureMapping = textureMapping
            If portions IsNot Nothing Then
                For Each p As Portion In portions
                    If p IsNot Nothing Then m_Portions.Add(p)
                Next
            End If
        End Sub

        Public ReadOnly Property Portions As List(Of Portion)
            Get
                Return m_Portions
            End Get
        End Property

        Public Overrides Property Vertices As Point3D()
            Get
                Dim all As New List(Of Point3D)
                For Each p As Portion In m_Portions
                    If p.Vertices IsNot Nothing Then all.AddRange(p.Vertices)
                Next
                Return all.ToArray()
            End Get
            Set(value As Point3D())
            End Set
        End Property

        ''' <summary>The faces triangulated into one mesh.</summary>
        Public Function ConvertToMesh(Optional weld As Boolean = False) As Mesh
            Dim verts As New List(Of Point3D)
            Dim tris As New List(Of IndexTriangle)
            For Each p As Portion In m_Portions
                If p.Vertices Is Nothing Then Continue For
                Dim off As Integer = verts.Count
                verts.AddRange(EntGeom.CopyAll(p.Vertices))
                For Each t As IndexTriangle In p.Triangulate()
                    tris.Add(New IndexTriangle(t.V1 + off, t.V2 + off, t.V3 + off))
                Next
            Next
            If tris.Count = 0 Then Return Nothing
            Dim m As New Mesh(verts.ToArray(), tris.ToArray())
            CopyAttributesTo(m)
            m.Selected = False
            Return m
        End Function

        Public Function GetPolygonMeshes() As Mesh() Implements IFace.GetPolygonMeshes
            Dim m As Mesh = ConvertToMesh()
            If m Is Nothing Then Return New Mesh() {}
            Return New Mesh() {m}
        End Function

        ''' <summary>Solid booleans: not available in the stand-in (Nothing).</summary>
        Public Shared Function Difference(a As Solid, b As Solid, Optional tolerance As Double = 0) As Solid()
            Return Nothing
        End Function

        ''' <summary>Solid booleans: not available in the stand-in (Nothing).</summary>
        Public Shared Function Difference(Of T As Solid)(a As T, b As T, Optional tolerance As Double = 0) As T()
            Return Nothing
        End Function

        ''' <summary>Solid booleans: not available in the stand-in (Nothing).</summary>
        Public Shared Function Intersection(a As Solid, b As Solid, Optional tolerance As Double = 0) As Solid()
            Return Nothing
        End Function

        ''' <summary>Solid booleans: not available in the stand-in (Nothing).</summary>
        Public Shared Function Intersection(Of T As Solid)(a As T, b As T, Optional tolerance As Double = 0) As T()
            Return Nothing
        End Function

        ''' <summary>Solid booleans: not available in the stand-in (Nothing).</summary>
        Public Shared Function Union(a As Solid, b As Solid, Optional tolerance As Double = 0) As Solid()
            Return Nothing
        End Function

        ''' <summary>Solid booleans: not available in the stand-in (Nothing).</summary>
        Public Shared Function Union(solids As IList(Of Solid), Optional tolerance As Double = 0) As Solid()
            Return Nothing
        End Function

        ''' <summary>Splitting by a plane: not available in the stand-in (False, no pieces).</summary>
        Public Function SplitBy(plane As Plane, ByRef above As Solid(), ByRef below As Solid()) As Boolean
            above = Nothing
            below = Nothing
            Return False
        End Function

        ''' <summary>Sweeping: not available in the stand-in (Nothing).</summary>
        Public Shared Function Sweep(rail As CompositeCurve, section As Entity, tolerance As Double, caps As Boolean) As Solid
            Return Nothing
        End Function

        Public Overrides Sub TransformBy(transformation As Transformation)
            For Each p As Portion In m_Portions
                p.Vertices = EntGeom.TransformedPoints(p.Vertices, transformation)
            Next
        End Sub

        Friend Overrides Function GetWireframe() As List(Of Point3D())
            Return New List(Of Point3D())
        End Function

        Public Shadows Function Clone() As Solid
            Return DirectCast(CloneCore(), Solid)
        End Function

        Protected Friend Overrides Function CloneCore() As Entity
            Dim s As New Solid(BRepMode, TextureMapping, m_Portions.Select(Function(p) p.Copy()).ToList())
            CopyAttributesTo(s)
            Return s
        End Function

    End Class

    ''' <summary>A solid of a geometry kernel. The stand-in has none to make, so it carries nothing.</summary>
    Public Class Solid3D
        Inherits Entity
        Implements IFace

        Public Function ConvertToMesh(Optional tolerance As Double = 0, Optional maxSubdivisions As Integer = 0, Optional nature As Mesh.natureType = Mesh.natureType.Plain, Optional weld As Boolean = False) As Mesh
            Return Nothing
        End Function

        Public Function GetPolygonMeshes() As Mesh() Implements IFace.GetPolygonMeshes
            Return New Mesh() {}
        End Function

        Friend Overrides Function GetWireframe() As List(Of Point3D())
            Return New List(Of Point3D())
        End Function

        Public Shadows Function Clone() As Solid3D
            Return DirectCast(CloneCore(), Solid3D)
        End Function

        Protected Friend Overrides Function CloneCore() As Entity
            Dim s As New Solid3D()
            CopyAttributesTo(s)
            Return s
        End Function

    End Class

End Namespace
