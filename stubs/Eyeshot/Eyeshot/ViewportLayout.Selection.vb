' Stand-in for devDept.Eyeshot, written from the program's callers (EdgeGrinding): picking and selection in the
' viewport control's plan view (by the entities' wireframe in screen pixels).

Imports devDept.Geometry
Imports devDept.Eyeshot.Entities

Namespace devDept.Eyeshot

    Partial Public Class ViewportLayout

        ''' <summary>The entity's wireframe polylines in world coordinates, or Nothing when it has none.</summary>
        Friend Shared Function WireframeOf(ByVal ent As Entity) As List(Of Point3D())
            Dim wire As List(Of Point3D()) = Nothing
            Try
                wire = ent.GetWireframe()
            Catch ex As Exception
                wire = Nothing
            End Try
            Return wire
        End Function

        ''' <summary>True when the entity and its layer are visible.</summary>
        Friend Function IsShown(ByVal ent As Entity) As Boolean
            If ent Is Nothing OrElse Not ent.Visible Then Return False
            Dim i As Integer = m_Layers.IndexOfName(ent.LayerName)
            If i >= 0 AndAlso Not m_Layers(i).Visible Then Return False
            Return True
        End Function

        ''' <summary>Extents of the visible entities (or only of the selected ones). False when there is nothing.</summary>
        Friend Function GetExtents(ByRef boxMin As Point3D, ByRef boxMax As Point3D, ByVal selectedOnly As Boolean) As Boolean
            Dim minX As Double = Double.MaxValue, minY As Double = Double.MaxValue, minZ As Double = Double.MaxValue
            Dim maxX As Double = Double.MinValue, maxY As Double = Double.MinValue, maxZ As Double = Double.MinValue
            Dim found As Boolean = False
            For Each ent As Entity In m_Entities
                If Not IsShown(ent) Then Continue For
                If selectedOnly AndAlso Not ent.Selected Then Continue For
                For Each p As Point3D In EntityPoints(ent)
                    If Double.IsNaN(p.X) OrElse Double.IsNaN(p.Y) OrElse Double.IsInfinity(p.X) OrElse Double.IsInfinity(p.Y) Then Continue For
                    found = True
                    minX = Math.Min(minX, p.X) : minY = Math.Min(minY, p.Y) : minZ = Math.Min(minZ, p.Z)
                    maxX = Math.Max(maxX, p.X) : maxY = Math.Max(maxY, p.Y) : maxZ = Math.Max(maxZ, p.Z)
                Next
            Next
            If Not found Then Return False
            boxMin = New Point3D(minX, minY, minZ)
            boxMax = New Point3D(maxX, maxY, maxZ)
            Return True
        End Function

        ''' <summary>The wireframe points of an entity; an entity without wireframe gives its bounding box corners.</summary>
        Private Shared Function EntityPoints(ByVal ent As Entity) As List(Of Point3D)
            Dim pts As New List(Of Point3D)
            Dim wire As List(Of Point3D()) = WireframeOf(ent)
            If wire IsNot Nothing Then
                For Each poly As Point3D() In wire
                    If poly Is Nothing Then Continue For
                    For Each p As Point3D In poly
                        If p IsNot Nothing Then pts.Add(p)
                    Next
                Next
            End If
            If pts.Count = 0 Then
                Dim bMin As Point3D = Nothing, bMax As Point3D = Nothing
                Try
                    bMin = ent.BoxMin
                    bMax = ent.BoxMax
                Catch ex As Exception
                End Try
                If bMin IsNot Nothing AndAlso bMax IsNot Nothing AndAlso bMin.X <= bMax.X AndAlso bMin.Y <= bMax.Y Then
                    pts.Add(bMin)
                    pts.Add(bMax)
                End If
            End If
            Return pts
        End Function

        ''' <summary>An entity as seen on the screen: its polylines in pixels (Y from the top), or the rectangle of its
        ''' bounding box when it has no wireframe.</summary>
        Private Class ScreenShape
            Public Polylines As New List(Of PointF())
            Public Box As RectangleF
            Public HasBox As Boolean
        End Class

        Private Shared Function ShapeOf(ByVal view As PlanView, ByVal ent As Entity) As ScreenShape
            Dim shape As New ScreenShape
            Dim wire As List(Of Point3D()) = WireframeOf(ent)
            If wire IsNot Nothing Then
                For Each poly As Point3D() In wire
                    If poly Is Nothing OrElse poly.Length = 0 Then Continue For
                    Dim pts As New List(Of PointF)
                    For Each p As Point3D In poly
                        ' Picking also drops Z and works on the plan view only, while Eyeshot
                        ' picks entities in whatever 3D view the camera shows.
                        If p IsNot Nothing Then pts.Add(view.ToScreen(p.X, p.Y))
                    Next
                    If pts.Count > 0 Then shape.Polylines.Add(pts.ToArray())
                Next
            End If
            If shape.Polylines.Count = 0 Then
                Dim pts As List(Of Point3D) = EntityPoints(ent)
                If pts.Count = 2 Then
                    Dim a As PointF = view.ToScreen(pts(0).X, pts(0).Y)
                    Dim b As PointF = view.ToScreen(pts(1).X, pts(1).Y)
                    shape.Box = RectangleF.FromLTRB(Math.Min(a.X, b.X), Math.Min(a.Y, b.Y), Math.Max(a.X, b.X), Math.Max(a.Y, b.Y))
                    shape.HasBox = True
                End If
            End If
            Return shape
        End Function

        ''' <summary>Index of the entity nearest to the screen point (pixels, Y from the top) within half the pick box, or -1.</summary>
        Public Function GetEntityUnderMouseCursor(ByVal mousePosition As System.Drawing.Point, ByVal selectableOnly As Boolean) As Integer
            Dim view As PlanView = CurrentView()
            Dim limit As Double = Math.Max(2.0, m_PickBoxSize / 2.0)
            Dim best As Integer = -1
            Dim bestDistance As Double = Double.MaxValue
            Dim p As New PointF(mousePosition.X, mousePosition.Y)
            For i As Integer = 0 To m_Entities.Count - 1
                Dim ent As Entity = m_Entities(i)
                If Not IsShown(ent) Then Continue For
                If selectableOnly AndAlso Not ent.Selectable Then Continue For
                Dim d As Double = DistanceTo(ShapeOf(view, ent), p, limit)
                If d <= limit AndAlso d < bestDistance Then
                    best = i
                    bestDistance = d
                End If
            Next
            Return best
        End Function

        ''' <summary>Indexes of the visible entities touching the screen rectangle (pixels, Y from the top), nearest to its centre first.</summary>
        Public Function GetAllVisibleEntities(ByVal rectangle As Rectangle, ByVal selectableOnly As Boolean) As Integer()
            Dim view As PlanView = CurrentView()
            Dim r As New RectangleF(rectangle.X, rectangle.Y, rectangle.Width, rectangle.Height)
            Dim center As New PointF(r.X + r.Width / 2, r.Y + r.Height / 2)
            Dim hits As New List(Of KeyValuePair(Of Double, Integer))
            For i As Integer = 0 To m_Entities.Count - 1
                Dim ent As Entity = m_Entities(i)
                If Not IsShown(ent) Then Continue For
                If selectableOnly AndAlso Not ent.Selectable Then Continue For
                Dim shape As ScreenShape = ShapeOf(view, ent)
                If Crosses(shape, r) Then hits.Add(New KeyValuePair(Of Double, Integer)(DistanceTo(shape, center, Double.MaxValue), i))
            Next
            Return hits.OrderBy(Function(h) h.Key).ThenBy(Function(h) h.Value).Select(Function(h) h.Value).ToArray()
        End Function

        ''' <summary>Triangle picking needs the renderer's depth; the stand-in finds none (0).</summary>
        Public Function FindClosestTriangle(ByVal entity As Object, ByVal mousePosition As System.Drawing.Point, ByRef closestPoint As Point3D, ByRef triangleIndex As Integer) As Integer
            Return 0
        End Function

        ''' <summary>Selects the entities in (enclosed) or touching (crossing) the screen rectangle. True when any changed.</summary>
        Friend Function SelectByRectangle(ByVal r As RectangleF, ByVal enclosed As Boolean) As Boolean
            Dim view As PlanView = CurrentView()
            Dim changed As Boolean = False
            For Each ent As Entity In m_Entities
                If Not IsShown(ent) OrElse Not ent.Selectable OrElse ent.Selected Then Continue For
                Dim shape As ScreenShape = ShapeOf(view, ent)
                Dim hit As Boolean
                If enclosed Then
                    hit = Inside(shape, Function(q As PointF) r.Contains(q))
                Else
                    hit = Crosses(shape, r)
                End If
                If hit Then
                    ent.Selected = True
                    changed = True
                End If
            Next
            Return changed
        End Function

        ''' <summary>Selects the entities in (enclosed) or touching (crossing) the screen polygon. True when any changed.</summary>
        Friend Function SelectByPolygon(ByVal polygon As List(Of PointF), ByVal enclosed As Boolean) As Boolean
            If polygon Is Nothing OrElse polygon.Count < 3 Then Return False
            Dim view As PlanView = CurrentView()
            Dim changed As Boolean = False
            For Each ent As Entity In m_Entities
                If Not IsShown(ent) OrElse Not ent.Selectable OrElse ent.Selected Then Continue For
                Dim shape As ScreenShape = ShapeOf(view, ent)
                Dim hit As Boolean
                If enclosed Then
                    hit = Inside(shape, Function(q As PointF) PointInPolygon(q, polygon))
                Else
                    hit = CrossesPolygon(shape, polygon)
                End If
                If hit Then
                    ent.Selected = True
                    changed = True
                End If
            Next
            Return changed
        End Function

        ''' <summary>Toggles the selection of the entity under the screen point. True when there was one.</summary>
        Friend Function PickAt(ByVal location As System.Drawing.Point) As Boolean
            Dim i As Integer = GetEntityUnderMouseCursor(location, True)
            If i < 0 Then Return False
            m_Entities(i).Selected = Not m_Entities(i).Selected
            Return True
        End Function

#Region "Screen geometry"

        Private Shared Function Inside(ByVal shape As ScreenShape, ByVal contains As Func(Of PointF, Boolean)) As Boolean
            Dim any As Boolean = False
            For Each poly As PointF() In shape.Polylines
                For Each q As PointF In poly
                    If Not contains(q) Then Return False
                    any = True
                Next
            Next
            If shape.HasBox Then
                Dim b As RectangleF = shape.Box
                For Each q As PointF In {New PointF(b.Left, b.Top), New PointF(b.Right, b.Top), New PointF(b.Right, b.Bottom), New PointF(b.Left, b.Bottom)}
                    If Not contains(q) Then Return False
                Next
                any = True
            End If
            Return any
        End Function

        Private Shared Function Crosses(ByVal shape As ScreenShape, ByVal r As RectangleF) As Boolean
            For Each poly As PointF() In shape.Polylines
                If poly.Length = 1 Then
                    If RectContains(r, poly(0)) Then Return True
                    Continue For
                End If
                For i As Integer = 0 To poly.Length - 2
                    If SegmentTouchesRect(poly(i), poly(i + 1), r) Then Return True
                Next
            Next
            If shape.HasBox Then
                If shape.Box.IntersectsWith(r) OrElse r.Contains(shape.Box) OrElse shape.Box.Contains(r) Then Return True
                ' A zero-width rectangle (flat box) still counts when it lies in r.
                If RectContains(r, New PointF(shape.Box.X, shape.Box.Y)) Then Return True
            End If
            Return False
        End Function

        Private Shared Function CrossesPolygon(ByVal shape As ScreenShape, ByVal polygon As List(Of PointF)) As Boolean
            Dim corners As New List(Of PointF())(shape.Polylines)
            If shape.HasBox Then
                Dim b As RectangleF = shape.Box
                corners.Add({New PointF(b.Left, b.Top), New PointF(b.Right, b.Top), New PointF(b.Right, b.Bottom), New PointF(b.Left, b.Bottom), New PointF(b.Left, b.Top)})
                If PointInRectF(polygon(0), b) Then Return True
            End If
            For Each poly As PointF() In corners
                For i As Integer = 0 To poly.Length - 1
                    If PointInPolygon(poly(i), polygon) Then Return True
                    If i < poly.Length - 1 Then
                        For j As Integer = 0 To polygon.Count - 1
                            If SegmentsIntersect(poly(i), poly(i + 1), polygon(j), polygon((j + 1) Mod polygon.Count)) Then Return True
                        Next
                    End If
                Next
            Next
            Return False
        End Function

        Private Shared Function PointInRectF(ByVal p As PointF, ByVal r As RectangleF) As Boolean
            Return p.X >= r.Left AndAlso p.X <= r.Right AndAlso p.Y >= r.Top AndAlso p.Y <= r.Bottom
        End Function

        Private Shared Function RectContains(ByVal r As RectangleF, ByVal p As PointF) As Boolean
            Return PointInRectF(p, r)
        End Function

        ''' <summary>Smallest distance in pixels from p to the shape (0 inside a bounding box); stops early under limit.</summary>
        Private Shared Function DistanceTo(ByVal shape As ScreenShape, ByVal p As PointF, ByVal limit As Double) As Double
            Dim best As Double = Double.MaxValue
            For Each poly As PointF() In shape.Polylines
                If poly.Length = 1 Then
                    best = Math.Min(best, Distance(p, poly(0)))
                Else
                    For i As Integer = 0 To poly.Length - 2
                        best = Math.Min(best, SegmentDistance(p, poly(i), poly(i + 1)))
                    Next
                End If
            Next
            If shape.HasBox Then
                Dim b As RectangleF = shape.Box
                Dim dx As Double = Math.Max(0, Math.Max(b.Left - p.X, p.X - b.Right))
                Dim dy As Double = Math.Max(0, Math.Max(b.Top - p.Y, p.Y - b.Bottom))
                Dim d As Double = Math.Sqrt(dx * dx + dy * dy)
                ' Inside the box counts as at the edge of the pick box, so a nearby curve wins.
                If d = 0 AndAlso limit <> Double.MaxValue Then d = limit
                best = Math.Min(best, d)
            End If
            Return best
        End Function

        Private Shared Function Distance(ByVal a As PointF, ByVal b As PointF) As Double
            Dim dx As Double = a.X - b.X, dy As Double = a.Y - b.Y
            Return Math.Sqrt(dx * dx + dy * dy)
        End Function

        Private Shared Function SegmentDistance(ByVal p As PointF, ByVal a As PointF, ByVal b As PointF) As Double
            Dim vx As Double = b.X - a.X, vy As Double = b.Y - a.Y
            Dim len2 As Double = vx * vx + vy * vy
            If len2 = 0 Then Return Distance(p, a)
            Dim t As Double = ((p.X - a.X) * vx + (p.Y - a.Y) * vy) / len2
            t = Math.Max(0, Math.Min(1, t))
            Dim cx As Double = a.X + t * vx - p.X, cy As Double = a.Y + t * vy - p.Y
            Return Math.Sqrt(cx * cx + cy * cy)
        End Function

        ''' <summary>True when the segment has a point in the rectangle (Liang-Barsky clipping).</summary>
        Private Shared Function SegmentTouchesRect(ByVal a As PointF, ByVal b As PointF, ByVal r As RectangleF) As Boolean
            Dim t0 As Double = 0, t1 As Double = 1
            Dim dx As Double = b.X - a.X, dy As Double = b.Y - a.Y
            Dim ps As Double() = {-dx, dx, -dy, dy}
            Dim qs As Double() = {a.X - r.Left, r.Right - a.X, a.Y - r.Top, r.Bottom - a.Y}
            For k As Integer = 0 To 3
                If ps(k) = 0 Then
                    If qs(k) < 0 Then Return False
                Else
                    Dim t As Double = qs(k) / ps(k)
                    If ps(k) < 0 Then
                        If t > t1 Then Return False
                        If t > t0 Then t0 = t
                    Else
                        If t < t0 Then Return False
                        If t < t1 Then t1 = t
                    End If
                End If
            Next
            Return True
        End Function

        Private Shared Function PointInPolygon(ByVal p As PointF, ByVal polygon As List(Of PointF)) As Boolean
            Dim inside As Boolean = False
            Dim j As Integer = polygon.Count - 1
            For i As Integer = 0 To polygon.Count - 1
                Dim pi As PointF = polygon(i), pj As PointF = polygon(j)
                If ((pi.Y > p.Y) <> (pj.Y > p.Y)) AndAlso (p.X < (pj.X - pi.X) * (p.Y - pi.Y) / (pj.Y - pi.Y) + pi.X) Then inside = Not inside
                j = i
            Next
            Return inside
        End Function

        Private Shared Function SegmentsIntersect(ByVal a As PointF, ByVal b As PointF, ByVal c As PointF, ByVal d As PointF) As Boolean
            Dim d1 As Double = Cross(c, d, a), d2 As Double = Cross(c, d, b)
            Dim d3 As Double = Cross(a, b, c), d4 As Double = Cross(a, b, d)
            If ((d1 > 0 AndAlso d2 < 0) OrElse (d1 < 0 AndAlso d2 > 0)) AndAlso ((d3 > 0 AndAlso d4 < 0) OrElse (d3 < 0 AndAlso d4 > 0)) Then Return True
            If d1 = 0 AndAlso OnSegment(c, d, a) Then Return True
            If d2 = 0 AndAlso OnSegment(c, d, b) Then Return True
            If d3 = 0 AndAlso OnSegment(a, b, c) Then Return True
            If d4 = 0 AndAlso OnSegment(a, b, d) Then Return True
            Return False
        End Function

        Private Shared Function Cross(ByVal o As PointF, ByVal a As PointF, ByVal b As PointF) As Double
            Return CDbl(a.X - o.X) * (b.Y - o.Y) - CDbl(a.Y - o.Y) * (b.X - o.X)
        End Function

        Private Shared Function OnSegment(ByVal a As PointF, ByVal b As PointF, ByVal p As PointF) As Boolean
            Return Math.Min(a.X, b.X) <= p.X AndAlso p.X <= Math.Max(a.X, b.X) AndAlso Math.Min(a.Y, b.Y) <= p.Y AndAlso p.Y <= Math.Max(a.Y, b.Y)
        End Function

#End Region

    End Class

End Namespace
