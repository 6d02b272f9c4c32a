' Stand-in for devDept.Eyeshot, written from the program's callers (EdgeGrinding): the Entity base class, ICurve, IFace and the shared enums.

Imports devDept.Geometry

Namespace devDept.Eyeshot.Entities

    Public Enum colorMethodType
        byLayer = 0
        byEntity = 1
        byParent = 2
    End Enum

    ''' <summary>
    ''' What every drawable object shares: colour, layer, line weight and type, the selection and
    ''' visibility flags, the program's own data, and the geometry hooks (Vertices, TransformBy, Regen,
    ''' bounding box, and the Friend wireframe the viewport paints and selects with).
    ''' </summary>
    Public MustInherit Class Entity

        Public Property Color As Color = Color.Black
        Public Property ColorMethod As colorMethodType = colorMethodType.byLayer
        Public Property LayerName As String = "Default"
        Public Property LineWeight As Single = 1.0F
        Public Property LineWeightMethod As colorMethodType = colorMethodType.byLayer
        Public Property LineTypeMethod As colorMethodType = colorMethodType.byLayer
        Public Property LineTypeName As String = "Continuous"
        Public Property LineTypeScale As Single = 1.0F
        Public Property MaterialName As String = ""
        Public Property Selectable As Boolean = True
        Public Property Selected As Boolean
        Public Property Visible As Boolean = True
        ''' <summary>Whatever the program attaches (a string or its own CustomData object).</summary>
        Public Property EntityData As Object

        Protected m_Vertices As Point3D()

        ''' <summary>The entity's points: the defining points of lines and polylines, the tessellation of curves, the nodes of meshes.</summary>
        Public Overridable Property Vertices As Point3D()
            Get
                Return m_Vertices
            End Get
            Set(value As Point3D())
                m_Vertices = value
            End Set
        End Property

        ''' <summary>A deep copy (same type, same attributes).</summary>
        Public Function Clone() As Object
            Return CloneCore()
        End Function

        ''' <summary>Makes the copy; each kind copies its own geometry, then CopyAttributesTo copies the rest.</summary>
        Protected Friend MustOverride Function CloneCore() As Entity

        Protected Friend Sub CopyAttributesTo(other As Entity)
            other.Color = Color
            other.ColorMethod = ColorMethod
            other.LayerName = LayerName
            other.LineWeight = LineWeight
            other.LineWeightMethod = LineWeightMethod
            other.LineTypeMethod = LineTypeMethod
            other.LineTypeName = LineTypeName
            other.LineTypeScale = LineTypeScale
            other.MaterialName = MaterialName
            other.Selectable = Selectable
            other.Selected = Selected
            other.Visible = Visible
            If TypeOf EntityData Is ICloneable Then
                other.EntityData = DirectCast(EntityData, ICloneable).Clone()
            Else
                other.EntityData = EntityData
            End If
        End Sub

        ''' <summary>Moves/turns/scales/mirrors the entity in place. The default moves every vertex.</summary>
        Public Overridable Sub TransformBy(transformation As Transformation)
            m_Vertices = EntGeom.TransformedPoints(m_Vertices, transformation)
        End Sub

        Public Sub Translate(dx As Double, dy As Double, dz As Double)
            TransformBy(New Translation(dx, dy, dz))
        End Sub

        Public Sub Translate(delta As Vector3D)
            TransformBy(New Translation(delta.X, delta.Y, delta.Z))
        End Sub

        ''' <summary>Rebuilds the tessellation (curves: chords no further than chordalError from the curve).</summary>
        Public Overridable Sub Regen(chordalError As Double)
        End Sub

        ''' <summary>Smallest corner of the axis-aligned box around the entity (Nothing when it has no points).</summary>
        Public ReadOnly Property BoxMin As Point3D
            Get
                Dim mn As Point3D = Nothing, mx As Point3D = Nothing
                EntGeom.Box(GetBoxPoints(), mn, mx)
                Return mn
            End Get
        End Property

        ''' <summary>Largest corner of the axis-aligned box around the entity (Nothing when it has no points).</summary>
        Public ReadOnly Property BoxMax As Point3D
            Get
                Dim mn As Point3D = Nothing, mx As Point3D = Nothing
                EntGeom.Box(GetBoxPoints(), mn, mx)
                Return mx
            End Get
        End Property

        ''' <summary>The points the bounding box is taken over.</summary>
        Friend Overridable Function GetBoxPoints() As IEnumerable(Of Point3D)
            Dim all As New List(Of Point3D)
            For Each pl As Point3D() In GetWireframe()
                If pl IsNot Nothing Then all.AddRange(pl)
            Next
            If all.Count = 0 AndAlso Vertices IsNot Nothing Then all.AddRange(Vertices)
            Return all
        End Function

        ''' <summary>
        ''' World-coordinate polylines that draw the entity in wireframe (the viewport paints, hit-tests
        ''' and fits the view with them). Default: the vertices as one polyline.
        ''' </summary>
        Friend Overridable Function GetWireframe() As List(Of Point3D())
            Dim l As New List(Of Point3D())
            Dim v As Point3D() = Vertices
            If v IsNot Nothing AndAlso v.Length > 0 Then l.Add(v)
            Return l
        End Function

    End Class

    ''' <summary>An entity lying in a plane (circles, ellipses, texts, dimensions, regions).</summary>
    Public MustInherit Class PlanarEntity
        Inherits Entity

        Protected m_Plane As Plane = New Plane()

        Public Overridable Property Plane As Plane
            Get
                Return m_Plane
            End Get
            Set(value As Plane)
                m_Plane = value
            End Set
        End Property

    End Class

    ''' <summary>A curve: the members the program calls through ICurve-typed variables and lists.</summary>
    Public Interface ICurve
        ReadOnly Property StartPoint As Point3D
        ReadOnly Property EndPoint As Point3D
        ReadOnly Property Domain As Interval
        ReadOnly Property IsClosed As Boolean
        Function Length() As Double
        Function PointAt(t As Double) As Point3D
        Function TangentAt(t As Double) As Vector3D
        Function IsPlanar(tolerance As Double, ByRef plane As Plane) As Boolean
        Function ExtrudeAsSolid(amount As Vector3D, tolerance As Double) As Solid
        Function GetPointsByLength(stepLength As Double) As Point3D()
        Sub Reverse()
        Sub TransformBy(transformation As Transformation)
    End Interface

    ''' <summary>A faceted object (meshes, solids, surfaces).</summary>
    Public Interface IFace
        Function GetPolygonMeshes() As Mesh()
    End Interface

End Namespace

Namespace devDept.Eyeshot

    ''' <summary>A regeneration of the entities run as a work unit.</summary>
    Public Class Regeneration
        Inherits WorkUnit
    End Class

    Public Class RegenOptions
        Public Property Async As Boolean = True
    End Class

    ''' <summary>Outcome of a surface/surface intersection.</summary>
    Public Enum ssiFailureType
        Failure = 0
        NoIntersection = 1
        Success = 2
    End Enum

End Namespace
