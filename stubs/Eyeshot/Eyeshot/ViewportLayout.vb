' Stand-in for devDept.Eyeshot, written from the program's callers (EdgeGrinding): the viewport control.
' It shows the scene in plan view (looking down the Z axis at the XY plane): world <-> screen transform,
' zoom and pan, GDI+ wireframe painting, and mouse selection. Rendering and 3D views are not there.

Imports System.Windows.Forms
Imports devDept.Geometry
Imports devDept.Graphics
Imports devDept.Eyeshot.Entities

Namespace devDept.Eyeshot

    Partial Public Class ViewportLayout
        Inherits UserControl

        ''' <summary>Event data of SelectionChanged.</summary>
        Public Class SelectionChangedEventArgs
            Inherits EventArgs

            Public Sub New()
            End Sub
        End Class

        Public Event SelectionChanged(ByVal sender As Object, ByVal e As SelectionChangedEventArgs)
        Public Event WorkCompleted(ByVal sender As Object, ByVal e As WorkCompletedEventArgs)

        Private ReadOnly m_Entities As New EntityList
        Private ReadOnly m_Layers As New LayerKeyedCollection
        Private ReadOnly m_Blocks As New BlockKeyedCollection
        Private ReadOnly m_Materials As New MaterialKeyedCollection
        Private ReadOnly m_Viewports As New List(Of Viewport)
        Private ReadOnly m_Grid As New Grid
        Private ReadOnly m_OriginSymbol As New OriginSymbol
        Private ReadOnly m_CoordinateSystemIcon As New CoordinateSystemIcon
        Private ReadOnly m_Background As New BackgroundSettings
        Private ReadOnly m_Rendered As New RenderedSettings
        Private ReadOnly m_Rotate As New RotateSettings
        Private ReadOnly m_Pan As New PanSettings
        Private ReadOnly m_ShortcutKeys As New ShortcutKeysSettings
        Private ReadOnly m_ObjectManipulator As ObjectManipulator

        Private m_ActionMode As actionType = actionType.None
        Private m_DisplayMode As displayType = displayType.Wireframe
        Private m_PickBoxSize As Integer = 8
        Private m_SelectionColor As Color = Color.FromArgb(255, 140, 0)

        ' The plan view: world point shown at the centre of the control and pixels per world unit.
        Private m_CenterX As Double = 0
        Private m_CenterY As Double = 0
        Private m_Scale As Double = 1
        ' ZoomFit asked while the control had no size; done at the next resize or paint.
        Private m_FitPending As Boolean

        Public Sub New()
            MyBase.New()
            SetStyle(ControlStyles.UserPaint Or ControlStyles.AllPaintingInWmPaint Or ControlStyles.OptimizedDoubleBuffer Or
                     ControlStyles.ResizeRedraw Or ControlStyles.Selectable, True)
            m_Viewports.Add(New Viewport(Me))
            m_Layers.Add(New Layer("Default", Color.Black, True))
            m_ObjectManipulator = New ObjectManipulator(Me)
            m_Background.StyleMode = backgroundStyleType.LinearGradient
            m_Background.TopColor = Color.FromArgb(102, 163, 210)
            m_Background.BottomColor = Color.WhiteSmoke
        End Sub

#Region "Scene and settings"

        Public ReadOnly Property Entities As EntityList
            Get
                Return m_Entities
            End Get
        End Property

        Public ReadOnly Property Layers As LayerKeyedCollection
            Get
                Return m_Layers
            End Get
        End Property

        Public ReadOnly Property Blocks As BlockKeyedCollection
            Get
                Return m_Blocks
            End Get
        End Property

        Public ReadOnly Property Materials As MaterialKeyedCollection
            Get
                Return m_Materials
            End Get
        End Property

        Public ReadOnly Property Viewports As List(Of Viewport)
            Get
                ' A viewport put into the list (e.g. a clone) becomes one of this control's.
                For Each v As Viewport In m_Viewports
                    If v IsNot Nothing AndAlso v.Owner Is Nothing Then v.Owner = Me
                Next
                Return m_Viewports
            End Get
        End Property

        Public Property ActiveViewport As Integer = 0

        Public ReadOnly Property Camera As Camera
            Get
                Return Viewports(0).Camera
            End Get
        End Property

        Public ReadOnly Property ToolBar As ToolBar
            Get
                Return Viewports(0).ToolBar
            End Get
        End Property

        Public ReadOnly Property ViewCubeIcon As ViewCubeIcon
            Get
                Return Viewports(0).ViewCubeIcon
            End Get
        End Property

        Public ReadOnly Property Grid As Grid
            Get
                Return m_Grid
            End Get
        End Property

        Public ReadOnly Property OriginSymbol As OriginSymbol
            Get
                Return m_OriginSymbol
            End Get
        End Property

        Public ReadOnly Property CoordinateSystemIcon As CoordinateSystemIcon
            Get
                Return m_CoordinateSystemIcon
            End Get
        End Property

        Public ReadOnly Property Background As BackgroundSettings
            Get
                Return m_Background
            End Get
        End Property

        Public ReadOnly Property Rendered As RenderedSettings
            Get
                Return m_Rendered
            End Get
        End Property

        Public ReadOnly Property Rotate As RotateSettings
            Get
                Return m_Rotate
            End Get
        End Property

        Public ReadOnly Property Pan As PanSettings
            Get
                Return m_Pan
            End Get
        End Property

        Public ReadOnly Property ShortcutKeys As ShortcutKeysSettings
            Get
                Return m_ShortcutKeys
            End Get
        End Property

        Public ReadOnly Property ObjectManipulator As ObjectManipulator
            Get
                Return m_ObjectManipulator
            End Get
        End Property

        Public Property ActionMode As actionType
            Get
                Return m_ActionMode
            End Get
            Set(ByVal value As actionType)
                If value <> m_ActionMode Then CancelMouseAction()
                m_ActionMode = value
            End Set
        End Property

        Public Property DisplayMode As displayType
            Get
                Return m_DisplayMode
            End Get
            Set(ByVal value As displayType)
                m_DisplayMode = value
            End Set
        End Property

        ''' <summary>Side in pixels of the square around the cursor that picks an entity.</summary>
        Public Property PickBoxSize As Integer
            Get
                Return m_PickBoxSize
            End Get
            Set(ByVal value As Integer)
                m_PickBoxSize = value
            End Set
        End Property

        Public Property SelectionColor As Color
            Get
                Return m_SelectionColor
            End Get
            Set(ByVal value As Color)
                m_SelectionColor = value
            End Set
        End Property

        Public Property AnimateCamera As Boolean

        ''' <summary>Work runs synchronously in the stand-in, so the control is never busy.</summary>
        Public ReadOnly Property IsBusy As Boolean
            Get
                Return False
            End Get
        End Property

        ''' <summary>No licence is needed by the stand-in.</summary>
        Public Sub Unlock(ByVal serialNumber As String)
        End Sub

        ''' <summary>Empties the scene: entities and blocks.</summary>
        Public Sub Clear()
            m_Entities.Clear()
            m_Blocks.Clear()
        End Sub

        ''' <summary>Nothing to compile: the stand-in paints its user interface with GDI+ each time.</summary>
        Public Sub CompileUserInterfaceElements()
        End Sub

        ''' <summary>Printing needs the renderer; the stand-in shows no preview.</summary>
        Public Sub PrintPreview(ByVal pageSize As Size, ByVal landscape As Boolean)
        End Sub

#End Region

#Region "Work units"

        ''' <summary>Runs the work now, tells it it is done, then raises WorkCompleted.</summary>
        Public Sub StartWork(ByVal workUnit As WorkUnit)
            If workUnit Is Nothing Then Return
            workUnit.DoWork()
            workUnit.WorkCompleted(Me)
            RaiseEvent WorkCompleted(Me, New WorkCompletedEventArgs(workUnit))
        End Sub

        ''' <summary>Runs the work now and tells it it is done, without raising WorkCompleted.</summary>
        Protected Sub DoWork(ByVal workUnit As WorkUnit)
            If workUnit Is Nothing Then Return
            workUnit.DoWork()
            workUnit.WorkCompleted(Me)
        End Sub

#End Region

#Region "Plan view transform"

        ''' <summary>Screen position (pixels, Y from the bottom of the control as the program expects) of a world point.</summary>
        Public Function WorldToScreen(ByVal point As Point3D) As Point3D
            Return WorldToScreen(point.X, point.Y, point.Z)
        End Function

        Public Function WorldToScreen(ByVal x As Double, ByVal y As Double, ByVal z As Double) As Point3D
            Dim v As PlanView = CurrentView()
            Dim sx As Double, sy As Double
            v.ToScreen(x, y, sx, sy)
            Return New Point3D(sx, v.Height - sy, 0)
        End Function

        ''' <summary>The point of the plane under the screen point (pixels, Y from the top). Looks down the Z axis;
        ''' a plane parallel to Z gets the orthogonal projection of the point on XY.</summary>
        Public Function ScreenToPlane(ByVal mousePosition As System.Drawing.Point, ByVal plane As Plane, ByRef point As Point3D) As Boolean
            Dim ox As Double = 0, oy As Double = 0, oz As Double = 0
            Dim nx As Double = 0, ny As Double = 0, nz As Double = 1
            If plane IsNot Nothing Then
                Dim o As Point3D = plane.Origin
                Dim n As Vector3D = plane.AxisZ
                If o IsNot Nothing Then ox = o.X : oy = o.Y : oz = o.Z
                If n IsNot Nothing Then nx = n.X : ny = n.Y : nz = n.Z
            End If
            point = PointOnPlaneUnder(mousePosition, ox, oy, oz, nx, ny, nz)
            Return True
        End Function

        ''' <summary>As above, for the plane with equation X·x + Y·y + Z·z + W = 0.</summary>
        Public Function ScreenToPlane(ByVal mousePosition As System.Drawing.Point, ByVal planeEquation As Point4D, ByRef point As Point3D) As Boolean
            Dim nx As Double = 0, ny As Double = 0, nz As Double = 1, d As Double = 0
            If planeEquation IsNot Nothing Then nx = planeEquation.X : ny = planeEquation.Y : nz = planeEquation.Z : d = planeEquation.W
            Dim len2 As Double = nx * nx + ny * ny + nz * nz
            If len2 = 0 Then nx = 0 : ny = 0 : nz = 1 : d = 0 : len2 = 1
            point = PointOnPlaneUnder(mousePosition, -d * nx / len2, -d * ny / len2, -d * nz / len2, nx, ny, nz)
            Return True
        End Function

        Private Function PointOnPlaneUnder(ByVal mousePosition As System.Drawing.Point, ByVal ox As Double, ByVal oy As Double, ByVal oz As Double,
                                           ByVal nx As Double, ByVal ny As Double, ByVal nz As Double) As Point3D
            Dim wx As Double, wy As Double
            CurrentView().ToWorld(mousePosition.X, mousePosition.Y, wx, wy)
            Dim len As Double = Math.Sqrt(nx * nx + ny * ny + nz * nz)
            If len = 0 Then Return New Point3D(wx, wy, oz)
            nx /= len : ny /= len : nz /= len
            If Math.Abs(nz) > 0.000001 Then
                Return New Point3D(wx, wy, oz - (nx * (wx - ox) + ny * (wy - oy)) / nz)
            End If
            Dim dist As Double = nx * (wx - ox) + ny * (wy - oy) + nz * (0 - oz)
            Return New Point3D(wx - dist * nx, wy - dist * ny, 0 - dist * nz)
        End Function

        ''' <summary>The current plan view of the control.</summary>
        Friend Function CurrentView() As PlanView
            Return New PlanView(ClientSize.Width, ClientSize.Height, m_Scale, m_CenterX, m_CenterY)
        End Function

        ''' <summary>Zooms in around the centre of the control; amount is a percentage.</summary>
        Public Sub ZoomIn(ByVal amount As Integer)
            ZoomAt(New PointF(ClientSize.Width / 2.0F, ClientSize.Height / 2.0F), 1 + Math.Abs(amount) / 100.0)
            Invalidate()
        End Sub

        ''' <summary>Zooms out around the centre of the control; amount is a percentage.</summary>
        Public Sub ZoomOut(ByVal amount As Integer)
            ZoomAt(New PointF(ClientSize.Width / 2.0F, ClientSize.Height / 2.0F), 1 / (1 + Math.Abs(amount) / 100.0))
            Invalidate()
        End Sub

        ''' <summary>Scales the view by factor keeping the world point under the screen point where it is.</summary>
        Friend Sub ZoomAt(ByVal screenPoint As PointF, ByVal factor As Double)
            If factor <= 0 OrElse Double.IsNaN(factor) OrElse Double.IsInfinity(factor) Then Return
            Dim wx As Double, wy As Double
            CurrentView().ToWorld(screenPoint.X, screenPoint.Y, wx, wy)
            Dim s As Double = m_Scale * factor
            If s < 0.000000001 OrElse s > 1000000000.0 Then Return
            m_Scale = s
            m_CenterX = wx - (screenPoint.X - ClientSize.Width / 2.0) / m_Scale
            m_CenterY = wy + (screenPoint.Y - ClientSize.Height / 2.0) / m_Scale
        End Sub

        ''' <summary>Moves the view by the given screen offset (pixels, Y down).</summary>
        Friend Sub PanBy(ByVal dx As Double, ByVal dy As Double)
            m_CenterX -= dx / m_Scale
            m_CenterY += dy / m_Scale
        End Sub

        ''' <summary>Fits the extents of the visible entities in the control.</summary>
        Public Sub ZoomFit()
            If ClientSize.Width <= 0 OrElse ClientSize.Height <= 0 Then
                m_FitPending = True
                Return
            End If
            m_FitPending = False
            Dim bMin As Point3D = Nothing, bMax As Point3D = Nothing
            If Not GetExtents(bMin, bMax, False) Then Return
            FitWorldRectangle(bMin.X, bMin.Y, bMax.X, bMax.Y, 0.9)
            Invalidate()
        End Sub

        ''' <summary>Fits the screen rectangle between the two points (pixels, Y from the top) in the control.</summary>
        Public Sub ZoomWindow(ByVal p1 As System.Drawing.Point, ByVal p2 As System.Drawing.Point)
            If p1.X = p2.X OrElse p1.Y = p2.Y Then Return
            Dim v As PlanView = CurrentView()
            Dim x1 As Double, y1 As Double, x2 As Double, y2 As Double
            v.ToWorld(p1.X, p1.Y, x1, y1)
            v.ToWorld(p2.X, p2.Y, x2, y2)
            FitWorldRectangle(Math.Min(x1, x2), Math.Min(y1, y2), Math.Max(x1, x2), Math.Max(y1, y2), 1.0)
            Invalidate()
        End Sub

        Private Sub FitWorldRectangle(ByVal minX As Double, ByVal minY As Double, ByVal maxX As Double, ByVal maxY As Double, ByVal fill As Double)
            Dim w As Integer = ClientSize.Width, h As Integer = ClientSize.Height
            If w <= 0 OrElse h <= 0 Then Return
            m_CenterX = (minX + maxX) / 2
            m_CenterY = (minY + maxY) / 2
            Dim dx As Double = maxX - minX, dy As Double = maxY - minY
            Dim s As Double = Double.MaxValue
            If dx > 0 Then s = Math.Min(s, w * fill / dx)
            If dy > 0 Then s = Math.Min(s, h * fill / dy)
            If s <> Double.MaxValue AndAlso s > 0.000000001 AndAlso s < 1000000000.0 Then m_Scale = s
        End Sub

        ''' <summary>The stand-in keeps the plan view; zoomFit fits the scene.</summary>
        Public Sub SetView(ByVal view As viewType, ByVal zoomFit As Boolean, ByVal animate As Boolean)
            If zoomFit Then Me.ZoomFit()
            Invalidate()
        End Sub

        Public Sub SetView(ByVal direction As Vector3D, ByVal zoomFit As Boolean, ByVal margin As Integer, ByVal animate As Boolean)
            If zoomFit Then Me.ZoomFit()
            Invalidate()
        End Sub

        ''' <summary>The plan view never rotates.</summary>
        Protected Sub RotateCamera(ByVal mousePosition As System.Drawing.Point)
        End Sub

        Protected Overrides Sub OnResize(ByVal e As EventArgs)
            MyBase.OnResize(e)
            If m_FitPending AndAlso ClientSize.Width > 0 AndAlso ClientSize.Height > 0 Then ZoomFit()
        End Sub

#End Region

    End Class

    ''' <summary>A plan view: control size, pixels per world unit and the world point at the centre.</summary>
    Friend Structure PlanView
        Public ReadOnly Width As Integer
        Public ReadOnly Height As Integer
        Public ReadOnly Scale As Double
        Public ReadOnly CenterX As Double
        Public ReadOnly CenterY As Double

        Public Sub New(ByVal width As Integer, ByVal height As Integer, ByVal scale As Double, ByVal centerX As Double, ByVal centerY As Double)
            Me.Width = width
            Me.Height = height
            Me.Scale = scale
            Me.CenterX = centerX
            Me.CenterY = centerY
        End Sub

        ''' <summary>Screen point (pixels, Y from the top) of a world XY position.</summary>
        Public Function ToScreen(ByVal x As Double, ByVal y As Double) As PointF
            Return New PointF(CSng(Width / 2.0 + (x - CenterX) * Scale), CSng(Height / 2.0 - (y - CenterY) * Scale))
        End Function

        Public Sub ToScreen(ByVal x As Double, ByVal y As Double, ByRef sx As Double, ByRef sy As Double)
            sx = Width / 2.0 + (x - CenterX) * Scale
            sy = Height / 2.0 - (y - CenterY) * Scale
        End Sub

        ''' <summary>World XY position of a screen point (pixels, Y from the top).</summary>
        Public Sub ToWorld(ByVal sx As Double, ByVal sy As Double, ByRef x As Double, ByRef y As Double)
            x = CenterX + (sx - Width / 2.0) / Scale
            y = CenterY - (sy - Height / 2.0) / Scale
        End Sub
    End Structure

End Namespace
