' Stand-in for devDept.Eyeshot, written from the program's callers (EdgeGrinding): Point, Quad, BlockReference, Text and the dimensions.

Imports System.Drawing.Drawing2D
Imports devDept.Geometry

Namespace devDept.Eyeshot.Entities

    ''' <summary>A single point; Vertices = { StartPoint }.</summary>
    Public Class Point
        Inherits Entity

        Public Sub New()
            m_Vertices = New Point3D() {New Point3D(0, 0, 0)}
        End Sub

        Public Sub New(position As Point3D)
            m_Vertices = New Point3D() {EntGeom.Copy(position)}
        End Sub

        Public Property StartPoint As Point3D
            Get
                Return m_Vertices(0)
            End Get
            Set(value As Point3D)
                m_Vertices(0) = value
            End Set
        End Property

        Public Shadows Function Clone() As Point
            Return DirectCast(CloneCore(), Point)
        End Function

        Protected Friend Overrides Function CloneCore() As Entity
            Dim c As New Point(StartPoint)
            CopyAttributesTo(c)
            Return c
        End Function

    End Class

    ''' <summary>A four-sided face on four corners (drawn as its closed outline).</summary>
    Public Class Quad
        Inherits Entity

        Public Sub New(p1 As Point3D, p2 As Point3D, p3 As Point3D, p4 As Point3D)
            m_Vertices = New Point3D() {EntGeom.Copy(p1), EntGeom.Copy(p2), EntGeom.Copy(p3), EntGeom.Copy(p4)}
        End Sub

        Friend Overrides Function GetWireframe() As List(Of Point3D())
            Dim v As Point3D() = m_Vertices
            Return New List(Of Point3D()) From {New Point3D() {v(0), v(1), v(2), v(3), v(0)}}
        End Function

        Protected Friend Overrides Function CloneCore() As Entity
            Dim c As New Quad(m_Vertices(0), m_Vertices(1), m_Vertices(2), m_Vertices(3))
            CopyAttributesTo(c)
            Return c
        End Function

    End Class

    ''' <summary>An insertion of a named block (the block's entities live in the viewport's Blocks).</summary>
    Public Class BlockReference
        Inherits Entity

        Public Sub New(blockName As String)
            Me.BlockName = blockName
        End Sub

        Public Property BlockName As String

        Public Property Transformation As Transformation = New Transformation()

        Public Overrides Sub TransformBy(transformation As Transformation)
            Me.Transformation = transformation * Me.Transformation
        End Sub

        Protected Friend Overrides Function CloneCore() As Entity
            Dim c As New BlockReference(BlockName)
            c.Transformation = Transformation.Clone()
            CopyAttributesTo(c)
            Return c
        End Function

    End Class

    ''' <summary>
    ''' A line of text lying in its plane: the plane's origin is the insertion point, its AxisX the
    ''' reading direction. Height is the height of capital letters. Drawn with the outlines of a sans-serif font.
    ''' </summary>
    Public Class Text
        Inherits PlanarEntity

        Public Enum alignmentType As Byte
            BaselineLeft = 0
            BaselineCenter = 1
            BaselineRight = 2
            BottomLeft = 3
            BottomCenter = 4
            BottomRight = 5
            MiddleLeft = 6
            MiddleCenter = 7
            MiddleRight = 8
            TopLeft = 9
            TopCenter = 10
            TopRight = 11
        End Enum

        Protected m_TextString As String = ""
        Protected m_Height As Double = 1.0
        Private m_Alignment As alignmentType = alignmentType.BaselineLeft
        Private m_Backward As Boolean
        Protected m_Outline As List(Of Point3D())

        Protected Sub New()
        End Sub

        Public Sub New(plane As Plane, insertionPoint As Point3D, textString As String, height As Double)
            m_Plane = EntGeom.Frame(insertionPoint, plane.AxisX, plane.AxisY)
            m_TextString = If(textString, "")
            m_Height = height
        End Sub

        Public Sub New(insertionPoint As Point3D, textString As String, height As Double)
            Me.New(New Plane(), insertionPoint, textString, height)
        End Sub

        Public Overrides Property Plane As Plane
            Get
                Return m_Plane
            End Get
            Set(value As Plane)
                m_Plane = value
                m_Outline = Nothing
            End Set
        End Property

        Public Property InsertionPoint As Point3D
            Get
                Return m_Plane.Origin
            End Get
            Set(value As Point3D)
                m_Plane.Origin = EntGeom.Copy(value)
                m_Outline = Nothing
            End Set
        End Property

        Public Overridable Property TextString As String
            Get
                Return m_TextString
            End Get
            Set(value As String)
                m_TextString = If(value, "")
                m_Outline = Nothing
            End Set
        End Property

        Public Property Height As Double
            Get
                Return m_Height
            End Get
            Set(value As Double)
                m_Height = value
                m_Outline = Nothing
            End Set
        End Property

        Public Property Alignment As alignmentType
            Get
                Return m_Alignment
            End Get
            Set(value As alignmentType)
                m_Alignment = value
                m_Outline = Nothing
            End Set
        End Property

        ''' <summary>Mirrored text (read from right to left).</summary>
        Public Property Backward As Boolean
            Get
                Return m_Backward
            End Get
            Set(value As Boolean)
                m_Backward = value
                m_Outline = Nothing
            End Set
        End Property

        Public Overrides Sub TransformBy(transformation As Transformation)
            m_Height = m_Height * EntGeom.ScaleAlong(m_Plane.AxisY, transformation)
            m_Plane = EntGeom.TransformedPlane(m_Plane, transformation)
            m_Outline = Nothing
        End Sub

        Public Overrides Sub Regen(chordalError As Double)
            m_Outline = Nothing
        End Sub

        Public Overrides Property Vertices As Point3D()
            Get
                Dim all As New List(Of Point3D)
                For Each f As Point3D() In GetWireframe()
                    all.AddRange(f)
                Next
                Return all.ToArray()
            End Get
            Set(value As Point3D())
            End Set
        End Property

        ''' <summary>
        ''' The closed outlines of the letters as polylines (chords within tolerance of the glyph curves) in
        ''' linearPaths; nestedPaths holds the same outlines, each letter outline as a group of its own.
        ''' </summary>
        Public Sub ConvertToLinearPaths(tolerance As Double, viewportLayout As ViewportLayout, ByRef linearPaths As LinearPath(), Optional ByRef nestedPaths As LinearPath()() = Nothing)
            ' The viewportLayout argument is ignored in this stub: the loops come from the generic
            ' sans-serif glyphs drawn through a GDI+ path, whereas Eyeshot uses the viewport's own
            ' text rendering to make them.
            Dim loops As List(Of Point3D()) = Outline(tolerance)
            Dim lp As New List(Of LinearPath)
            Dim nested As New List(Of LinearPath())
            For Each l As Point3D() In loops
                Dim p As New LinearPath(EntGeom.CopyAll(l))
                CopyAttributesTo(p)
                p.Selected = False
                lp.Add(p)
                nested.Add(New LinearPath() {p})
            Next
            linearPaths = lp.ToArray()
            nestedPaths = nested.ToArray()
        End Sub

        ''' <summary>The letter outlines, or a box of the text's size when no font outline can be had.</summary>
        Friend Function Outline(tolerance As Double) As List(Of Point3D())
            Dim res As New List(Of Point3D())
            Dim s As String = TextString
            If String.IsNullOrEmpty(s) OrElse m_Height <= 0 Then
                res.Add(New Point3D() {EntGeom.Copy(m_Plane.Origin)})
                Return res
            End If
            Dim local As New List(Of PointF())
            Dim width As Single = 0
            Try
                ' This stub always uses the generic sans-serif family in regular style, whereas
                ' Eyeshot's Text takes its font from its text style.
                Dim ff As FontFamily = FontFamily.GenericSansSerif
                Dim emUnits As Single = ff.GetEmHeight(FontStyle.Regular)
                Dim ascent As Single = ff.GetCellAscent(FontStyle.Regular) / emUnits
                ' Capital letters are about 0.72 em high: size the em so that they are Height high.
                Const em As Single = 100.0F
                Dim scale As Double = m_Height / (0.72 * em)
                Using gp As New GraphicsPath()
                    gp.AddString(s, ff, CInt(FontStyle.Regular), em, New PointF(0, 0), StringFormat.GenericTypographic)
                    Dim flat As Single = CSng(Math.Max(0.01, If(tolerance > 0, tolerance, 0.01) / scale))
                    gp.Flatten(New Matrix(), Math.Min(flat, 1.0F))
                    If gp.PointCount > 0 Then
                        Dim pts As PointF() = gp.PathPoints
                        Dim types As Byte() = gp.PathTypes
                        Dim cur As New List(Of PointF)
                        For i As Integer = 0 To pts.Length - 1
                            Dim t As Byte = CByte(types(i) And &H7)
                            If t = 0 AndAlso cur.Count > 0 Then
                                local.Add(ClosedLoop(cur))
                                cur = New List(Of PointF)
                            End If
                            ' Path units: y down from the top of the line; baseline at ascent·em.
                            cur.Add(New PointF(pts(i).X, ascent * em - pts(i).Y))
                            If (types(i) And &H80) <> 0 Then
                                local.Add(ClosedLoop(cur))
                                cur = New List(Of PointF)
                            End If
                        Next
                        If cur.Count > 0 Then local.Add(ClosedLoop(cur))
                        width = gp.GetBounds().Right
                    End If
                End Using
                If local.Count > 0 Then Return Place(local, width, scale)
            Catch
                local.Clear()
            End Try
            ' No font outline to be had: the box of the text, 0.6 Height wide per character.
            Dim w As Single = CSng(0.6 * 72.0 * s.Length)
            local.Add(New PointF() {New PointF(0, 0), New PointF(w, 0), New PointF(w, 72.0F), New PointF(0, 72.0F), New PointF(0, 0)})
            Return Place(local, w, m_Height / 72.0)
        End Function

        Private Shared Function ClosedLoop(cur As List(Of PointF)) As PointF()
            If cur.Count > 1 AndAlso (cur(0).X <> cur(cur.Count - 1).X OrElse cur(0).Y <> cur(cur.Count - 1).Y) Then cur.Add(cur(0))
            Return cur.ToArray()
        End Function

        ''' <summary>Scales the outlines (x along the text, y up from the baseline), aligns them and puts them in the plane.</summary>
        Private Function Place(local As List(Of PointF()), width As Single, scale As Double) As List(Of Point3D())
            Dim res As New List(Of Point3D())
            Dim w As Double = width * scale
            Dim dx As Double = 0, dy As Double = 0
            Select Case m_Alignment
                Case alignmentType.BaselineCenter, alignmentType.BottomCenter, alignmentType.MiddleCenter, alignmentType.TopCenter
                    dx = -w / 2
                Case alignmentType.BaselineRight, alignmentType.BottomRight, alignmentType.MiddleRight, alignmentType.TopRight
                    dx = -w
            End Select
            Select Case m_Alignment
                Case alignmentType.BottomLeft, alignmentType.BottomCenter, alignmentType.BottomRight
                    dy = 0.25 * m_Height
                Case alignmentType.MiddleLeft, alignmentType.MiddleCenter, alignmentType.MiddleRight
                    dy = -m_Height / 2
                Case alignmentType.TopLeft, alignmentType.TopCenter, alignmentType.TopRight
                    dy = -m_Height
            End Select
            For Each l As PointF() In local
                Dim q(l.Length - 1) As Point3D
                For i As Integer = 0 To l.Length - 1
                    Dim u As Double = l(i).X * scale + dx
                    If m_Backward Then u = -u
                    q(i) = m_Plane.PointAt(u, l(i).Y * scale + dy)
                Next
                res.Add(q)
            Next
            If res.Count = 0 Then res.Add(New Point3D() {EntGeom.Copy(m_Plane.Origin)})
            Return res
        End Function

        Friend Overrides Function GetWireframe() As List(Of Point3D())
            If m_Outline Is Nothing Then m_Outline = Outline(m_Height / 50.0)
            Return m_Outline
        End Function

        Protected Friend Overrides Function CloneCore() As Entity
            Dim c As Text = DirectCast(MemberwiseClone(), Text)
            c.m_Plane = m_Plane.Clone()
            c.m_Outline = Nothing
            CopyAttributesTo(c)
            Return c
        End Function

    End Class

    ''' <summary>
    ''' A dimension: a Text whose string is the measured value (times LinearScale, with Precision decimals,
    ''' between TextPrefix and TextSuffix) placed at DimLinePosition, drawn with its lines.
    ''' </summary>
    Public MustInherit Class Dimension
        Inherits Text

        Private m_DimLinePosition As Point3D
        Public Property LinearScale As Double = 1.0
        Public Property Precision As Integer = 2
        Public Property TextPrefix As String = ""
        Public Property TextSuffix As String = ""

        Protected Sub New(plane As Plane, dimLinePosition As Point3D, textHeight As Double)
            m_Plane = EntGeom.Frame(dimLinePosition, plane.AxisX, plane.AxisY)
            m_DimLinePosition = EntGeom.Copy(dimLinePosition)
            m_Height = textHeight
            Alignment = alignmentType.BottomCenter
        End Sub

        Public Property DimLinePosition As Point3D
            Get
                Return m_DimLinePosition
            End Get
            Set(value As Point3D)
                m_DimLinePosition = EntGeom.Copy(value)
                m_Plane.Origin = EntGeom.Copy(value)
                Regen(0)
            End Set
        End Property

        ''' <summary>The measured value before LinearScale.</summary>
        Friend MustOverride Function Measure() As Double

        ''' <summary>The dimension's own lines (extension and dimension lines).</summary>
        Friend MustOverride Function Lines() As List(Of Point3D())

        Public Overrides Property TextString As String
            Get
                If m_TextString <> "" Then Return m_TextString
                Dim p As Integer = Math.Max(0, Math.Min(15, Precision))
                Return TextPrefix & (Measure() * LinearScale).ToString("F" & p.ToString(), Globalization.CultureInfo.InvariantCulture) & TextSuffix
            End Get
            Set(value As String)
                m_TextString = If(value, "")
                Regen(0)
            End Set
        End Property

        Public Overrides Sub TransformBy(transformation As Transformation)
            m_DimLinePosition = EntGeom.Transformed(m_DimLinePosition, transformation)
            TransformPoints(transformation)
            MyBase.TransformBy(transformation)
        End Sub

        ''' <summary>Moves the kind's own defining points.</summary>
        Friend MustOverride Sub TransformPoints(transformation As Transformation)

        Private m_OutlineText As String

        Friend Overrides Function GetWireframe() As List(Of Point3D())
            ' Kept until the dimension moves or its text changes.
            Dim key As String = TextString
            If m_Outline Is Nothing OrElse key <> m_OutlineText Then
                Dim l As New List(Of Point3D())(Lines())
                l.AddRange(Outline(m_Height / 50.0))
                m_Outline = l
                m_OutlineText = key
            End If
            Return m_Outline
        End Function

        Protected Friend Overrides Function CloneCore() As Entity
            Dim c As Dimension = DirectCast(MyBase.CloneCore(), Dimension)
            c.m_DimLinePosition = EntGeom.Copy(m_DimLinePosition)
            CopyPointsTo(c)
            Return c
        End Function

        Friend MustOverride Sub CopyPointsTo(other As Dimension)

    End Class

    ''' <summary>A linear dimension measuring the distance of ExtLine1 and ExtLine2 along the plane's AxisX.</summary>
    Public Class LinearDim
        Inherits Dimension

        Private m_Ext1 As Point3D
        Private m_Ext2 As Point3D

        Public Sub New(plane As Plane, extLine1 As Point3D, extLine2 As Point3D, dimLinePosition As Point3D, textHeight As Double)
            MyBase.New(plane, dimLinePosition, textHeight)
            m_Ext1 = EntGeom.Copy(extLine1)
            m_Ext2 = EntGeom.Copy(extLine2)
        End Sub

        Public ReadOnly Property ExtLine1 As Point3D
            Get
                Return m_Ext1
            End Get
        End Property

        Public ReadOnly Property ExtLine2 As Point3D
            Get
                Return m_Ext2
            End Get
        End Property

        Friend Overrides Function Measure() As Double
            Return Math.Abs(EntGeom.Dot(EntGeom.Vec(m_Ext1, m_Ext2), m_Plane.AxisX))
        End Function

        Friend Overrides Function Lines() As List(Of Point3D())
            ' The dimension line runs along AxisX at the height of DimLinePosition.
            Dim ay As Vector3D = m_Plane.AxisY
            Dim h1 As Double = EntGeom.Dot(EntGeom.Vec(m_Ext1, DimLinePosition), ay)
            Dim h2 As Double = EntGeom.Dot(EntGeom.Vec(m_Ext2, DimLinePosition), ay)
            Dim d1 As Point3D = EntGeom.Along(m_Ext1, ay, h1), d2 As Point3D = EntGeom.Along(m_Ext2, ay, h2)
            Return New List(Of Point3D()) From {New Point3D() {m_Ext1, d1}, New Point3D() {m_Ext2, d2}, New Point3D() {d1, d2}}
        End Function

        Friend Overrides Sub TransformPoints(transformation As Transformation)
            m_Ext1 = EntGeom.Transformed(m_Ext1, transformation)
            m_Ext2 = EntGeom.Transformed(m_Ext2, transformation)
        End Sub

        Friend Overrides Sub CopyPointsTo(other As Dimension)
            Dim o As LinearDim = DirectCast(other, LinearDim)
            o.m_Ext1 = EntGeom.Copy(m_Ext1)
            o.m_Ext2 = EntGeom.Copy(m_Ext2)
        End Sub

    End Class

    ''' <summary>An angular dimension about the plane's origin between the directions of ExtLine1 and ExtLine2 (degrees).</summary>
    Public Class AngularDim
        Inherits Dimension

        Private m_Ext1 As Point3D
        Private m_Ext2 As Point3D
        Private m_Center As Point3D

        Public Sub New(plane As Plane, extLine1 As Point3D, extLine2 As Point3D, dimLinePosition As Point3D, textHeight As Double)
            MyBase.New(plane, dimLinePosition, textHeight)
            m_Center = EntGeom.Copy(plane.Origin)
            m_Ext1 = EntGeom.Copy(extLine1)
            m_Ext2 = EntGeom.Copy(extLine2)
        End Sub

        Public ReadOnly Property ExtLine1 As Point3D
            Get
                Return m_Ext1
            End Get
        End Property

        Public ReadOnly Property ExtLine2 As Point3D
            Get
                Return m_Ext2
            End Get
        End Property

        Private Function Angles(ByRef a1 As Double, ByRef a2 As Double) As Double
            Dim ax As Vector3D = m_Plane.AxisX, ay As Vector3D = m_Plane.AxisY
            Dim v1 As Vector3D = EntGeom.Vec(m_Center, m_Ext1), v2 As Vector3D = EntGeom.Vec(m_Center, m_Ext2)
            a1 = Math.Atan2(EntGeom.Dot(v1, ay), EntGeom.Dot(v1, ax))
            a2 = Math.Atan2(EntGeom.Dot(v2, ay), EntGeom.Dot(v2, ax))
            While a2 <= a1
                a2 += EntGeom.TwoPi
            End While
            Return a2 - a1
        End Function

        Friend Overrides Function Measure() As Double
            Dim a1, a2 As Double
            Return Angles(a1, a2) * 180.0 / Math.PI
        End Function

        Friend Overrides Function Lines() As List(Of Point3D())
            Dim a1, a2 As Double
            Dim sweep As Double = Angles(a1, a2)
            Dim r As Double = EntGeom.Dist(m_Center, DimLinePosition)
            Dim ax As Vector3D = m_Plane.AxisX, ay As Vector3D = m_Plane.AxisY
            Dim n As Integer = EntGeom.ArcSegments(r, sweep, Math.Max(r / 500.0, 0.0001))
            Dim arcPts(n) As Point3D
            For i As Integer = 0 To n
                Dim t As Double = a1 + sweep * i / n
                arcPts(i) = New Point3D(m_Center.X + r * (Math.Cos(t) * ax.X + Math.Sin(t) * ay.X),
                                        m_Center.Y + r * (Math.Cos(t) * ax.Y + Math.Sin(t) * ay.Y),
                                        m_Center.Z + r * (Math.Cos(t) * ax.Z + Math.Sin(t) * ay.Z))
            Next
            Return New List(Of Point3D()) From {New Point3D() {m_Ext1, arcPts(0)}, New Point3D() {m_Ext2, arcPts(n)}, arcPts}
        End Function

        Friend Overrides Sub TransformPoints(transformation As Transformation)
            m_Center = EntGeom.Transformed(m_Center, transformation)
            m_Ext1 = EntGeom.Transformed(m_Ext1, transformation)
            m_Ext2 = EntGeom.Transformed(m_Ext2, transformation)
        End Sub

        Friend Overrides Sub CopyPointsTo(other As Dimension)
            Dim o As AngularDim = DirectCast(other, AngularDim)
            o.m_Center = EntGeom.Copy(m_Center)
            o.m_Ext1 = EntGeom.Copy(m_Ext1)
            o.m_Ext2 = EntGeom.Copy(m_Ext2)
        End Sub

    End Class

    ''' <summary>The radius of a circle, with a leader from the centre through the circle towards DimLinePosition.</summary>
    Public Class RadialDim
        Inherits Dimension

        Protected m_Center As Point3D
        Protected m_Radius As Double

        Public Sub New(circle As Circle, dimLinePosition As Point3D, textHeight As Double)
            MyBase.New(circle.Plane, dimLinePosition, textHeight)
            m_Center = EntGeom.Copy(circle.Center)
            m_Radius = circle.Radius
        End Sub

        Public ReadOnly Property Radius As Double
            Get
                Return m_Radius
            End Get
        End Property

        Friend Overrides Function Measure() As Double
            Return m_Radius
        End Function

        Friend Overrides Function Lines() As List(Of Point3D())
            Dim d As Vector3D = EntGeom.Unit(EntGeom.Vec(m_Center, DimLinePosition))
            Return New List(Of Point3D()) From {New Point3D() {m_Center, EntGeom.Along(m_Center, d, m_Radius), DimLinePosition}}
        End Function

        Friend Overrides Sub TransformPoints(transformation As Transformation)
            Dim rim As Point3D = EntGeom.Transformed(EntGeom.Along(m_Center, m_Plane.AxisX, m_Radius), transformation)
            m_Center = EntGeom.Transformed(m_Center, transformation)
            m_Radius = EntGeom.Dist(m_Center, rim)
        End Sub

        Friend Overrides Sub CopyPointsTo(other As Dimension)
            Dim o As RadialDim = DirectCast(other, RadialDim)
            o.m_Center = EntGeom.Copy(m_Center)
        End Sub

    End Class

    ''' <summary>The diameter of a circle, with a line across the circle through DimLinePosition's direction.</summary>
    Public Class DiametricDim
        Inherits RadialDim

        Public Sub New(circle As Circle, dimLinePosition As Point3D, textHeight As Double)
            MyBase.New(circle, dimLinePosition, textHeight)
        End Sub

        Friend Overrides Function Measure() As Double
            Return 2.0 * m_Radius
        End Function

        Friend Overrides Function Lines() As List(Of Point3D())
            Dim d As Vector3D = EntGeom.Unit(EntGeom.Vec(m_Center, DimLinePosition))
            Return New List(Of Point3D()) From {New Point3D() {EntGeom.Along(m_Center, d, -m_Radius), EntGeom.Along(m_Center, d, m_Radius), DimLinePosition}}
        End Function

    End Class

End Namespace
