' Stand-in for devDept.Eyeshot, written from the program's callers (EdgeGrinding): the viewport's settings objects.

Imports System.Windows.Forms
Imports devDept.Geometry
Imports devDept.Eyeshot.Entities

Namespace devDept.Eyeshot

    ''' <summary>A mouse button together with the modifier keys that must be held with it.</summary>
    Public Class MouseButton
        Private m_Button As MouseButtons
        Private m_ModifierKeys As Keys

        Public Sub New(ByVal button As MouseButtons, ByVal modifierKeys As Keys)
            m_Button = button
            m_ModifierKeys = modifierKeys
        End Sub

        Friend ReadOnly Property Button As MouseButtons
            Get
                Return m_Button
            End Get
        End Property

        Friend ReadOnly Property ModifierKeys As Keys
            Get
                Return m_ModifierKeys
            End Get
        End Property

        ''' <summary>True when the button with exactly these modifiers was pressed.</summary>
        Friend Function Matches(ByVal button As MouseButtons, ByVal modifiers As Keys) As Boolean
            Return button = m_Button AndAlso (modifiers And Keys.Modifiers) = (m_ModifierKeys And Keys.Modifiers)
        End Function
    End Class

    ''' <summary>Which mouse button pans the view.</summary>
    Public Class PanSettings
        Public Property MouseButton As MouseButton = New MouseButton(MouseButtons.Middle, Keys.None)
    End Class

    ''' <summary>Which mouse button rotates the view (the plan view of the stand-in never rotates).</summary>
    Public Class RotateSettings
        Public Property MouseButton As MouseButton
    End Class

    ''' <summary>Keys that zoom and pan the view.</summary>
    Public Class ShortcutKeysSettings
        Public Property ZoomIn As Keys = Keys.None
        Public Property ZoomOut As Keys = Keys.None
        Public Property PanUp As Keys = Keys.None
        Public Property PanDown As Keys = Keys.None
        Public Property PanLeft As Keys = Keys.None
        Public Property PanRight As Keys = Keys.None
    End Class

    Public Class RenderedSettings
        Public Property ShadowMode As shadowType = shadowType.None
    End Class

    ''' <summary>The grid drawn on a plane of the scene.</summary>
    Public Class Grid
        Public Property Visible As Boolean = False
        Public Property Plane As Plane
        Public Property [Step] As Double = 10
        Public Property MajorLinesEvery As Integer = 10
        Public Property LineColor As Color = Color.FromArgb(220, 220, 220)
        Public Property MajorLineColor As Color = Color.FromArgb(190, 190, 190)
        Public Property ColorAxisX As Color = Color.FromArgb(200, 120, 120)
        Public Property ColorAxisY As Color = Color.FromArgb(120, 200, 120)
    End Class

    ''' <summary>The symbol drawn at the origin of the scene.</summary>
    Public Class OriginSymbol
        Public Property Visible As Boolean = True
        Public Property Transformation As Transformation
    End Class

    ''' <summary>The small axes icon in the corner of the viewport, made of entities.</summary>
    Public Class CoordinateSystemIcon
        Private ReadOnly m_Entities As New EntityList

        Public Sub New()
            ' X, Y and Z axes of unit length.
            m_Entities.Add(New Line(New Point3D(0, 0, 0), New Point3D(1, 0, 0)), Color.Red)
            m_Entities.Add(New Line(New Point3D(0, 0, 0), New Point3D(0, 1, 0)), Color.Green)
            m_Entities.Add(New Line(New Point3D(0, 0, 0), New Point3D(0, 0, 1)), Color.Blue)
        End Sub

        Friend Property Visible As Boolean = True

        Public ReadOnly Property Entities As EntityList
            Get
                Return m_Entities
            End Get
        End Property
    End Class

    ''' <summary>A camera of a viewport (data only: the stand-in shows the plan view).</summary>
    Public Class Camera
        Friend Sub New()
            Target = New Point3D(0, 0, 0)
        End Sub

        Public Sub New(ByVal target As Point3D, ByVal distance As Double, ByVal rotation As Quaternion, ByVal projectionMode As projectionType, ByVal fieldOfView As Double, ByVal zoomFactor As Double)
            Me.Target = target
            Me.Distance = distance
            Me.Rotation = rotation
            Me.ProjectionMode = projectionMode
            Me.FieldOfView = fieldOfView
            Me.ZoomFactor = zoomFactor
        End Sub

        Friend Property Target As Point3D
        Friend Property Distance As Double = 100
        Public Property Rotation As Quaternion
        Public Property ProjectionMode As projectionType = projectionType.Orthographic
        Friend Property FieldOfView As Double = 50
        Friend Property ZoomFactor As Double = 1

        ''' <summary>Moves the camera target.</summary>
        Public Sub Move(ByVal dx As Double, ByVal dy As Double, ByVal dz As Double)
            If Target Is Nothing Then Target = New Point3D(0, 0, 0)
            Target = New Point3D(Target.X + dx, Target.Y + dy, Target.Z + dz)
        End Sub

        Friend Function Clone() As Camera
            Dim c As Camera = CType(MemberwiseClone(), Camera)
            If Target IsNot Nothing Then c.Target = New Point3D(Target.X, Target.Y, Target.Z)
            Return c
        End Function
    End Class

    ''' <summary>A button of a viewport toolbar.</summary>
    Public Class ToolBarButton
        Private ReadOnly m_Owner As ToolBar
        Private ReadOnly m_Name As String
        Friend ReadOnly Action As actionType
        Friend ReadOnly IsHome As Boolean

        Friend Sub New(ByVal owner As ToolBar, ByVal name As String, ByVal action As actionType, ByVal isHome As Boolean)
            m_Owner = owner
            m_Name = name
            Me.Action = action
            Me.IsHome = isHome
        End Sub

        Friend ReadOnly Property Name As String
            Get
                Return m_Name
            End Get
        End Property

        ''' <summary>True when the screen point (top-down pixels) is on this button of a visible toolbar.</summary>
        Public Function Contains(ByVal location As System.Drawing.Point) As Boolean
            If m_Owner Is Nothing OrElse Not m_Owner.Visible Then Return False
            Return Bounds.Contains(location)
        End Function

        Friend ReadOnly Property Bounds As Rectangle
            Get
                Dim i As Integer = m_Owner.Buttons.IndexOf(Me)
                Dim r As Rectangle = m_Owner.Bounds
                Return New Rectangle(r.X + i * ToolBar.ButtonSize, r.Y, ToolBar.ButtonSize, ToolBar.ButtonSize)
            End Get
        End Property
    End Class

    ''' <summary>The toolbar of a viewport: zoom window, pan and (last) home buttons along the top edge.</summary>
    Public Class ToolBar
        Friend Const ButtonSize As Integer = 28
        Private ReadOnly m_Buttons As New List(Of ToolBarButton)
        Friend ViewportSize As Size

        Friend Sub New()
            m_Buttons.Add(New ToolBarButton(Me, "Zoom window", actionType.ZoomWindow, False))
            m_Buttons.Add(New ToolBarButton(Me, "Pan", actionType.Pan, False))
            m_Buttons.Add(New ToolBarButton(Me, "Home", actionType.None, True))
        End Sub

        Public Property Visible As Boolean = True

        Public ReadOnly Property Buttons As List(Of ToolBarButton)
            Get
                Return m_Buttons
            End Get
        End Property

        ''' <summary>True when the screen point (top-down pixels) is on a visible toolbar.</summary>
        Public Function Contains(ByVal location As System.Drawing.Point) As Boolean
            If Not Visible Then Return False
            Return Bounds.Contains(location)
        End Function

        Friend ReadOnly Property Bounds As Rectangle
            Get
                Dim w As Integer = m_Buttons.Count * ButtonSize
                Return New Rectangle((ViewportSize.Width - w) \ 2, 4, w, ButtonSize)
            End Get
        End Property
    End Class

    ''' <summary>The view cube in the top right corner of a viewport.</summary>
    Public Class ViewCubeIcon
        Friend Const IconSize As Integer = 60
        Friend ViewportSize As Size

        Public Property Visible As Boolean = True

        ''' <summary>True when the screen point (top-down pixels) is on the visible icon.</summary>
        Public Function Contains(ByVal location As System.Drawing.Point) As Boolean
            If Not Visible Then Return False
            Return Bounds.Contains(location)
        End Function

        Friend ReadOnly Property Bounds As Rectangle
            Get
                Return New Rectangle(ViewportSize.Width - IconSize - 8, 8, IconSize, IconSize)
            End Get
        End Property
    End Class

    ''' <summary>One viewport of the layout (the stand-in has one, covering the whole control).</summary>
    Public Class Viewport
        Friend Owner As ViewportLayout
        Private m_Location As System.Drawing.Point
        Private m_Size As Size
        Private m_Camera As New Camera
        Private m_ToolBar As New ToolBar
        Private m_ViewCubeIcon As New ViewCubeIcon

        Friend Sub New()
        End Sub

        Friend Sub New(ByVal owner As ViewportLayout)
            Me.Owner = owner
        End Sub

        Public Property Camera As Camera
            Get
                Return m_Camera
            End Get
            Set(ByVal value As Camera)
                m_Camera = value
            End Set
        End Property

        Public Property Location As System.Drawing.Point
            Get
                Return m_Location
            End Get
            Set(ByVal value As System.Drawing.Point)
                m_Location = value
            End Set
        End Property

        ''' <summary>The viewport size; for the layout's own viewport it is the control's client size.</summary>
        Public Property Size As Size
            Get
                If Owner IsNot Nothing Then Return Owner.ClientSize
                Return m_Size
            End Get
            Set(ByVal value As Size)
                m_Size = value
            End Set
        End Property

        Public ReadOnly Property ToolBar As ToolBar
            Get
                m_ToolBar.ViewportSize = Size
                Return m_ToolBar
            End Get
        End Property

        Public ReadOnly Property ViewCubeIcon As ViewCubeIcon
            Get
                m_ViewCubeIcon.ViewportSize = Size
                Return m_ViewCubeIcon
            End Get
        End Property

        ''' <summary>The screen rectangle of the given viewport.</summary>
        Public Function GetBounds(ByVal viewport As Viewport) As Rectangle
            If viewport Is Nothing Then viewport = Me
            Return New Rectangle(viewport.Location, viewport.Size)
        End Function

        ''' <summary>A copy of this viewport, detached from the layout.</summary>
        Public Function Clone() As Viewport
            Dim v As New Viewport
            v.m_Location = m_Location
            v.m_Size = Size
            v.m_Camera = If(m_Camera Is Nothing, Nothing, m_Camera.Clone())
            v.m_ToolBar.Visible = m_ToolBar.Visible
            v.m_ViewCubeIcon.Visible = m_ViewCubeIcon.Visible
            Return v
        End Function
    End Class

    ''' <summary>What the control hands to DrawOverlay: the surface being painted.</summary>
    Public Class DrawSceneParams
        Private ReadOnly m_Graphics As System.Drawing.Graphics

        Friend Sub New(ByVal graphics As System.Drawing.Graphics)
            m_Graphics = graphics
        End Sub

        Friend ReadOnly Property Graphics As System.Drawing.Graphics
            Get
                Return m_Graphics
            End Get
        End Property
    End Class

End Namespace
