Imports devDept.Eyeshot
Imports devDept.Geometry
Imports OpenGL

Namespace DraftingViewportLayoutNameSpace
Partial Friend Class DraftingViewportLayout
    Inherits ViewportLayout

#Region "Snapping types"
    ''' <summary>
    ''' A snap candidate: the position plus the kind of snap that produced it. ArcRadius and
    ''' SnapLength stay 0 unless the producer fills them (circle/arc centres, line ends).
    ''' </summary>
    Public Class SnapPoint
        Inherits Point3D

        Public Type As objectSnapType
        Public ArcRadius As Double
        Public SnapLength As Double

        Public Sub New(ByVal Position As Point3D, ByVal SnapType As objectSnapType)
            MyBase.New(Position.X, Position.Y, Position.Z)
            Type = SnapType
        End Sub
    End Class

    ''' <summary>
    ''' Screen position in pixels, laid out as the Win32 POINT filled by GetCursorPos.
    ''' </summary>
    Public Structure point
        Public x As Int32
        Public y As Int32
    End Structure
#End Region

#Region "Find Shapes types"
    ''' <summary>
    ''' Kind of a selected item in FindShapes. 0 is left for entities of no listed kind.
    ''' </summary>
    Public Enum ItemType
        Line_i = 1
        Point_i = 2
        Polyline_i = 3
        Ellipse_i = 4
    End Enum

    ''' <summary>
    ''' A plain X, Y, Z triple; being a value type, it exists as soon as its record does.
    ''' </summary>
    Public Structure dPoint
        Dim X As Double
        Dim Y As Double
        Dim Z As Double
    End Structure

    ''' <summary>
    ''' One chain of open entities in FindShapes. The arrays are 1-based; entHandles holds indexes
    ''' into the entity list, and bChangeDirection(k) = True means entity k is walked end to start.
    ''' P1 and P2 are the free ends of the chain and Points its vertex count.
    ''' </summary>
    Public Structure dObject
        Dim entHandles() As Integer
        Dim ArcRadius() As Double
        Dim bChangeDirection() As Boolean
        Dim P1 As dPoint
        Dim P2 As dPoint
        Dim Points As Integer
        Dim bExist As Boolean
    End Structure

    ''' <summary>
    ''' An arc edge of an outline: from P1 to P2 about ArcCenter with radius ArcRadius.
    ''' </summary>
    Public Structure ArcObject
        Dim ArcCenter As dPoint
        Dim ArcRadius As Double
        Dim P1 As dPoint
        Dim P2 As dPoint
    End Structure
#End Region

#Region "Toolbar, align and drawing constants"
    ''' <summary>
    ''' Values kept in ToolbarButtonPressed. The mouse handlers store 1 or the toolbar button count
    ''' there, so tbObjectSnaps lies outside that range.
    ''' </summary>
    Public Enum enumToolbarButton
        tbNone = 0
        tbObjectSnaps = -1
    End Enum

    ''' <summary>
    ''' Bit flags for AlignItems. Center is horizontal centring, Middle vertical centring; the named
    ''' positions combine one flag of each direction.
    ''' </summary>
    <Flags()>
    Public Enum AlignConstants
        None_a = 0
        Left_a = 1
        Right_a = 2
        Top_a = 4
        Bottom_a = 8
        Center_a = 16
        Middle_a = 32
        TOP_LEFT = Top_a Or Left_a
        TOP_MIDDLE = Top_a Or Center_a
        TOP_RIGHT = Top_a Or Right_a
        RIGHT_MIDDLE = Right_a Or Middle_a
        BOTTOM_RIGHT = Bottom_a Or Right_a
        BOTTOM_MIDDLE = Bottom_a Or Center_a
        BOTTOM_LEFT = Bottom_a Or Left_a
        LEFT_MIDDLE = Left_a Or Middle_a
        CENTER = Center_a Or Middle_a
    End Enum

    ''' <summary>
    ''' Argument of DoShowDrawing: the first shows the drawing layer, the second the 3D model.
    ''' </summary>
    Public Enum eTwoDrawing
        eFirstDrawing = 1
        eSecondDrawing = 2
    End Enum
#End Region

    ''' <summary>
    ''' Indexes into Entities of the entities seen inside selectionBox (pixels, top-left origin) of
    ''' the viewport; Nothing or an empty array when there are none.
    ''' </summary>
    Private Function GetVisibleEntitiesFromBackBuffer1(ByVal oViewport As Viewport, ByVal selectionBox As System.Drawing.Rectangle, ByVal bFlag As Boolean) As Integer()
        Return MyBase.GetAllVisibleEntities(selectionBox, bFlag)
    End Function

#Region "Snap markers"
    ' Markers drawn by DisplaySnappedVertex around a snapped point in screen pixels, the same
    ' 6-pixel half-size as DrawCross and DrawCircle. Each outline closes by repeating its first
    ' vertex in the line strip.

    ''' <summary>
    ''' End point: a 12-pixel square.
    ''' </summary>
    Public Sub DrawQuad(ByVal onScreen As System.Drawing.Point)
        On Error GoTo PROC_ERR
        DrawMarker(onScreen, New Double() {-6, -6, 6, -6, 6, 6, -6, 6})
        Exit Sub
PROC_ERR:
        ShowErrorMessage(Err.Description, "Sub DrawQuad", "Snapping.vb")
        Resume Next
    End Sub

    ''' <summary>
    ''' Mid point: a triangle standing on its base.
    ''' </summary>
    Public Sub DrawTriangle(ByVal onScreen As System.Drawing.Point)
        On Error GoTo PROC_ERR
        DrawMarker(onScreen, New Double() {-6, -6, 6, -6, 0, 6})
        Exit Sub
PROC_ERR:
        ShowErrorMessage(Err.Description, "Sub DrawTriangle", "Snapping.vb")
        Resume Next
    End Sub

    ''' <summary>
    ''' Perpendicular and tangent: a right triangle with one vertical and one horizontal side.
    ''' </summary>
    Public Sub DrawVerticalTriangle(ByVal onScreen As System.Drawing.Point)
        On Error GoTo PROC_ERR
        DrawMarker(onScreen, New Double() {-6, -6, 6, -6, -6, 6})
        Exit Sub
PROC_ERR:
        ShowErrorMessage(Err.Description, "Sub DrawVerticalTriangle", "Snapping.vb")
        Resume Next
    End Sub

    ''' <summary>
    ''' Quadrant point: a rhombus with its corners on the axes.
    ''' </summary>
    Public Sub DrawRhombus(ByVal onScreen As System.Drawing.Point)
        On Error GoTo PROC_ERR
        DrawMarker(onScreen, New Double() {0, 6, 6, 0, 0, -6, -6, 0})
        Exit Sub
PROC_ERR:
        ShowErrorMessage(Err.Description, "Sub DrawRhombus", "Snapping.vb")
        Resume Next
    End Sub

    ' Offsets come in x, y pairs from onScreen.
    Private Sub DrawMarker(ByVal onScreen As System.Drawing.Point, ByVal Offsets() As Double)
        gl.Begin(gl.LINE_STRIP)
        For i As Integer = 0 To Offsets.Length - 1 Step 2
            DrawGL(New Point2D(onScreen.X + Offsets(i), onScreen.Y + Offsets(i + 1)))
        Next
        DrawGL(New Point2D(onScreen.X + Offsets(0), onScreen.Y + Offsets(1)))
        gl.End()
    End Sub
#End Region

#Region "View rotation"
    ' Total turn given by the Alt+arrow keys, as a unit quaternion (W, X, Y, Z).
    Dim m_ViewTurnW As Double = 1.0, m_ViewTurnX As Double, m_ViewTurnY As Double, m_ViewTurnZ As Double

    ''' <summary>
    ''' Alt+arrow keys: turn the view by Degrees about the view's horizontal axis (up, down) or its
    ''' vertical axis (right, left). The turns add up and the camera of the active viewport takes
    ''' the total.
    ''' </summary>
    Public Sub RotateUp(ByVal Degrees As Double)
        TurnView(1, 0, Degrees)
    End Sub

    Public Sub RotateDown(ByVal Degrees As Double)
        TurnView(1, 0, -Degrees)
    End Sub

    Public Sub RotateRight(ByVal Degrees As Double)
        TurnView(0, 1, Degrees)
    End Sub

    Public Sub RotateLeft(ByVal Degrees As Double)
        TurnView(0, 1, -Degrees)
    End Sub

    Private Sub TurnView(ByVal ax As Double, ByVal ay As Double, ByVal Degrees As Double)
        On Error GoTo ErrHandler
        Dim h As Double = Degrees * Math.PI / 360.0
        Dim rw As Double = Math.Cos(h), rx As Double = ax * Math.Sin(h), ry As Double = ay * Math.Sin(h)
        ' Product total * step, so each step turns about the axes of the view as it already is.
        Dim w As Double = m_ViewTurnW * rw - m_ViewTurnX * rx - m_ViewTurnY * ry
        Dim x As Double = m_ViewTurnW * rx + m_ViewTurnX * rw - m_ViewTurnZ * ry
        Dim y As Double = m_ViewTurnW * ry + m_ViewTurnY * rw + m_ViewTurnZ * rx
        Dim z As Double = m_ViewTurnX * ry - m_ViewTurnY * rx + m_ViewTurnZ * rw
        m_ViewTurnW = w : m_ViewTurnX = x : m_ViewTurnY = y : m_ViewTurnZ = z

        Dim s As Double = Math.Sqrt(x * x + y * y + z * z)
        If s < 0.000000000001 Then
            Viewports(ActiveViewport).Camera.Rotation = New Quaternion(Vector3D.AxisZ, 0)
        Else
            Viewports(ActiveViewport).Camera.Rotation = New Quaternion(New Vector3D(x / s, y / s, z / s), 2 * Math.Atan2(s, w) * 180.0 / Math.PI)
        End If
        Exit Sub
ErrHandler:
        ShowErrorMessage(Err.Description, "Sub TurnView", "DraftingViewportLayout.vb")
        Resume Next
    End Sub
#End Region

End Class
End Namespace
