' Draws interactive drafting feedback on an Eyeshot viewport layout and finds object snaps, all
' with immediate-mode OpenGL calls that need a current GL context. The shared fields points,
' mouseLocation and mPlane tie the pieces together: snap candidates are collected from a face
' outline or from the points already placed, IsCloserToModelVertex picks one within m_SnapDistance
' screen pixels of the mouse, and DisplaySnappedVertex draws its marker and records it in
' SingleSnapPoint, SnapArcRadius and SnapLineLength. Screen positions are compared in bottom-up
' pixel coordinates, so every mouse Y is flipped with Me.Height - Y. Each method traps errors with
' On Error and Resume Next, so a failing statement is reported and execution continues at the next
' one.
Imports System
Imports System.Collections.Generic
Imports System.ComponentModel

Imports System.Drawing
Imports System.Drawing.Drawing2D

Imports Microsoft.VisualBasic

Imports System.IO.Stream

Imports devDept.Geometry
Imports devDept.Graphics

Imports devDept.Eyeshot
Imports devDept.Eyeshot.Entities
Imports devDept.Eyeshot.Labels
Imports devDept.Eyeshot.Translators
Imports devDept.Eyeshot.Control

Imports System.Data
Imports System.Data.Odbc
Imports System.Data.OleDb
Imports System.Data.SqlClient
Imports EdgeGrinding.solsaFen.avConstants
Imports EdgeGrinding.solsaFen

Imports System.Runtime.InteropServices
Imports System.Windows.Forms


Imports SysColors = System.Drawing.SystemColors

Imports OpenGL
Imports OpenGL.gl

Namespace DraftingViewportLayoutNameSpace
Partial Friend Class DraftingViewportLayout
    Inherits ViewportLayout


    Private Sub DrawInteractiveCurve()
        On Error GoTo ErrHandler

        ' Works on a copy, so the rubber-band point added below never enters the committed points
        ' list.
        Dim newPoints As New List(Of Point3D)(points)

        ' Index 0 makes the cursor snap onto the first placed point, letting the preview close
        ' back onto its start.
        Dim snappedPoint As Point3D = GetSnappedPoint(mouseLocation, mPlane, points, 0)

        newPoints.Add(snappedPoint)
        ' With at least two committed points the preview has three or more points and is drawn as
        ' a cubic spline. With one committed point it is a straight two-vertex strip. With none,
        ' the strip has a single vertex and draws nothing.
        If points.Count > 1 Then
            Dim splineCurve As Curve = Curve.CubicSplineInterpolation(CType(newPoints, IList(Of Point3D)), False)
            Me.Draw(splineCurve)
        Else
            gl.Begin(gl.GL_LINE_STRIP)
            For i As Integer = 0 To newPoints.Count - 1
                ' The strip vertices are converted to screen space first, so DrawGL receives pixel
                ' positions rather than model coordinates.
                Me.DrawGL(Me.WorldToScreen(newPoints(i)))
            Next
            gl.End()
        End If

        Exit Sub
ErrHandler:
        ShowErrorMessage(Err.Description, "Sub DrawInteractiveCurve", "Drawing.vb")
        Resume Next
    End Sub

    Private Function GetSnappedPoint(ByVal mousePos As System.Drawing.Point, ByVal targetPlane As Plane, ByVal pts As IList(Of Point3D), ByVal indexToCompare As Integer) As Point3D
        On Error GoTo ErrHandler
        ' Returns a clone of pts(indexToCompare) when the cursor is under 10 pixels from it on
        ' screen. The caller then gets exactly that vertex rather than a nearby plane point.
        ' Otherwise the mouse ray is projected onto targetPlane.
        If pts.Count > 0 Then
            Dim PrevPoint As Point3D = pts(indexToCompare)
            Dim PrevPointScreen As Point3D = Me.WorldToScreen(PrevPoint)

            ' Flips Y from the top-down WinForms origin to the bottom-up origin used by
            ' WorldToScreen.
            Dim mousePoint2D As New Point2D(mousePos.X, Me.Height - mousePos.Y)

            If Point2D.Distance(mousePoint2D, PrevPointScreen) < 10 Then
                Return CType(PrevPoint.Clone(), Point3D)
            End If
        End If

        Dim planePoint As Point3D = Nothing
        ' planePoint receives the projected point through the ByRef argument.
        Me.ScreenToPlane(mousePos, targetPlane, planePoint)

        Return planePoint

ErrHandler:
        ShowErrorMessage(Err.Description, "Function GetSnappedPoint", "Drawing.vb")
        Resume Next
    End Function

    Public Function IsPolygonClosed() As Boolean
        On Error GoTo ErrHandler

        ' Only tested while a curve or polyline is being drawn and at least one point exists. The
        ' 10 threshold applies to the model-space DistanceTo between the first point and current,
        ' not to screen pixels as in GetSnappedPoint.
        If points.Count > 0 AndAlso (DrawingCurve OrElse DrawingPolyLine) Then
            If points(0).DistanceTo(current) < 10 Then
                Return (True)
            End If
        End If

        Return False

ErrHandler:
        ShowErrorMessage(Err.Description, "Function IsPolygonClosed", "Drawing.vb")
        Resume Next
    End Function

    Public Sub DrawSelectionMark(ByVal current As System.Drawing.Point)
        On Error GoTo ErrHandler
        ' Builds a square PickBoxSize pixels wide, centred on the cursor. With PickBoxSize 10,
        ' cursor (100, 50) and Height 400, the centre is (100, 350) and the corners span X 95..105
        ' and Y 345..355.
        Dim PickBox As Double = PickBoxSize ''is pixels
        Dim X1 As Double = (current.X + PickBox / 2)
        Dim Y1 As Double = (Me.Height - current.Y) + PickBox / 2
        Dim X2 As Double = (current.X - PickBox / 2)
        Dim Y2 As Double = (Me.Height - current.Y) - PickBox / 2
        Dim p1 As New devDept.Geometry.Point2D(X2, Y1)
        Dim p2 As New devDept.Geometry.Point2D(X1, Y1)
        Dim p3 As New devDept.Geometry.Point2D(X1, Y2)
        Dim p4 As New devDept.Geometry.Point2D(X2, Y2)


        ' Each edge is sent as its own vertex pair: bottom, right, top, then left. No colour is
        ' set here, so the current GL colour is used.
        gl.Begin(gl.GL_LINES)

        DrawGL(p4)
        DrawGL(p3)

        DrawGL(p3)
        DrawGL(p2)

        DrawGL(p2)
        DrawGL(p1)


        DrawGL(p1)
        DrawGL(p4)

        gl.End()

        ' Restores the default width so later drawing is not affected by whatever width was
        ' active.
        gl.LineWidth(1.0F)
        Exit Sub

ErrHandler:
        ShowErrorMessage(Err.Description, "Sub DrawSelectionMark", "Drawing.vb")
        Resume Next
    End Sub

    ' Draws position mark.
    Private Sub DrawPositionMark(ByVal current As Point3D)
        On Error GoTo ErrHandler
        Dim EndP1 As devDept.Geometry.Point2D
        Dim EndP2 As devDept.Geometry.Point2D
        Dim EndP3 As devDept.Geometry.Point2D
        Dim EndP4 As devDept.Geometry.Point2D

        Dim m_PositionMarkSize As Double = 2.0
        ' SnapToGrid may move current onto the grid. A successful snap is signalled by a
        ' 4-pixel-wide cross.
        If gridSnapEnabled Then
            If SnapToGrid(current) Then
                gl.LineWidth(4.0F)
            End If
        End If

        ' Is compares references, so only the shared Plane.XY, YZ and ZX instances take these
        ' axis-aligned branches. Any other plane, even one equal in value, uses the working-plane
        ' transform in the Else branch.
        If mPlane Is Plane.XY Then
            EndP1 = WorldToScreen(current.X - m_PositionMarkSize, current.Y, current.Z)
            EndP2 = WorldToScreen(current.X + m_PositionMarkSize, current.Y, current.Z)
        ElseIf mPlane Is Plane.YZ Then
            EndP1 = WorldToScreen(current.X, current.Y - m_PositionMarkSize, current.Z)
            EndP2 = WorldToScreen(current.X, current.Y + m_PositionMarkSize, current.Z)
        ElseIf mPlane Is Plane.ZX Then
            EndP1 = WorldToScreen(current.X, current.Y, current.Z - m_PositionMarkSize)
            EndP2 = WorldToScreen(current.X, current.Y, current.Z + m_PositionMarkSize)
        Else
            ' For a general plane, the point is moved into working-plane coordinates, offset along
            ' that plane's X (and Y below), then mapped back. This makes the cross arms follow the
            ' plane's own axes.
            Dim WorkP1 As Point3D = GetWorkingPlanePoint(current)
            WorkP1.X = WorkP1.X - m_PositionMarkSize
            WorkP1 = GetRealPlanePoint(WorkP1)

            EndP1 = WorldToScreen(WorkP1)

            Dim WorkP2 As Point3D = GetWorkingPlanePoint(current)
            WorkP2.X = WorkP2.X + m_PositionMarkSize
            WorkP2 = GetRealPlanePoint(WorkP2)

            EndP2 = WorldToScreen(WorkP2)
        End If

        ' Second arm: the plane's other in-plane axis. XY uses Y, YZ uses Z and ZX uses X.
        If mPlane Is Plane.XY Then
            EndP3 = WorldToScreen(current.X, current.Y - m_PositionMarkSize, current.Z)
            EndP4 = WorldToScreen(current.X, current.Y + m_PositionMarkSize, current.Z)
        ElseIf mPlane Is Plane.YZ Then
            EndP3 = WorldToScreen(current.X, current.Y, current.Z - m_PositionMarkSize)
            EndP4 = WorldToScreen(current.X, current.Y, current.Z + m_PositionMarkSize)
        ElseIf mPlane Is Plane.ZX Then
            EndP3 = WorldToScreen(current.X - m_PositionMarkSize, current.Y, current.Z)
            EndP4 = WorldToScreen(current.X + m_PositionMarkSize, current.Y, current.Z)
        Else
            Dim WorkP1 As Point3D = GetWorkingPlanePoint(current)
            WorkP1.Y = WorkP1.Y - m_PositionMarkSize
            WorkP1 = GetRealPlanePoint(WorkP1)

            EndP3 = WorldToScreen(WorkP1)

            Dim WorkP2 As Point3D = GetWorkingPlanePoint(current)
            WorkP2.Y = WorkP2.Y + m_PositionMarkSize
            WorkP2 = GetRealPlanePoint(WorkP2)

            EndP4 = WorldToScreen(WorkP2)
        End If

        ' The 2-unit world offsets above only give the arm directions. Each end is re-placed Size
        ' pixels from the screen centre along the line through it and the centre, so the cross
        ' keeps a fixed on-screen size at any zoom.
        Dim Size As Double = 10.0
        Dim screenCentre As Point2D = WorldToScreen(current)

        Dim L1 As Double
        oMath.LineInclination(EndP1.X, EndP1.Y, screenCentre.X, screenCentre.Y, L1)
        oMath.PolarPoint(screenCentre.X, screenCentre.Y, Size, L1, EndP1.X, EndP1.Y)

        oMath.LineInclination(EndP2.X, EndP2.Y, screenCentre.X, screenCentre.Y, L1)
        oMath.PolarPoint(screenCentre.X, screenCentre.Y, Size, L1, EndP2.X, EndP2.Y)

        oMath.LineInclination(EndP3.X, EndP3.Y, screenCentre.X, screenCentre.Y, L1)
        oMath.PolarPoint(screenCentre.X, screenCentre.Y, Size, L1, EndP3.X, EndP3.Y)

        oMath.LineInclination(EndP4.X, EndP4.Y, screenCentre.X, screenCentre.Y, L1)
        oMath.PolarPoint(screenCentre.X, screenCentre.Y, Size, L1, EndP4.X, EndP4.Y)

        ' EndP1-EndP2 and EndP3-EndP4 form the two crossing segments.
        gl.Begin(gl.GL_LINES)
        DrawGL(EndP1)
        DrawGL(EndP2)
        DrawGL(EndP3)
        DrawGL(EndP4)
        gl.End()
        gl.LineWidth(1.0F)
        Exit Sub
ErrHandler:
        ShowErrorMessage(Err.Description, "Sub DrawPositionMark", "Drawing.vb")
        Resume Next
    End Sub

    ''' <summary>
    ''' pt1 and pt2 are used directly against the viewport's pixel bounds, so they are expected in
    ''' bottom-up screen coordinates. The line through them is drawn across the whole active
    ''' viewport.
    ''' </summary>
    Public Sub DrawInfiniteLine(ByVal pt1 As Point3D, ByVal pt2 As Point3D, ByVal Color As Color)
        On Error GoTo ErrHandler
        Dim vp As Viewport = MyBase.Viewports(MyBase.ActiveViewport)
        Dim actSegment As Segment2D = New Segment2D(pt1, pt2)

        ' Location and size of the viewport in screen coordinates

        Dim bounds(3) As Integer

        bounds(0) = vp.Location.X
        ' Converts the viewport's top-left WinForms location into a bottom-up origin. With Height
        ' 600 and a viewport at Y 0 that is 600 high, minY is 0 and maxY is 599.
        bounds(1) = Me.Height - vp.Location.Y - vp.Size.Height
        bounds(2) = vp.Size.Width
        bounds(3) = vp.Size.Height

        Dim minX As Integer = bounds(0)
        Dim maxX As Integer = bounds(0) + bounds(2)
        Dim minY As Integer = bounds(1)
        Dim maxY As Integer = bounds(1) + bounds(3) - 1

        ' points describing our boundaries in screen coordinates

        Dim minXminY As New Point2D(minX, minY)
        Dim maxXminY As New Point2D(maxX, minY)
        Dim minXmaxY As New Point2D(minX, maxY)
        Dim maxXmaxY As New Point2D(maxX, maxY)

        ' segments defining our boundaries in screen coordinates

        Dim segs(3) As Segment2D

        segs(0) = New Segment2D(minXminY, maxXminY) 'bottom seg
        segs(1) = New Segment2D(minXmaxY, maxXmaxY) 'top seg

        segs(2) = New Segment2D(minXminY, minXmaxY) 'left seg
        segs(3) = New Segment2D(maxXminY, maxXmaxY) 'right seg

        Dim intersectionPt1 As Point2D = Nothing
        Dim intersectionPt2 As Point2D = Nothing

        ' First tries to cross the line with the bottom and top edges. If either crossing is
        ' missing, as with a near-horizontal line, it falls back to the left and right edges.
        Segment2D.IntersectionLine(actSegment, segs(0), intersectionPt1)
        Segment2D.IntersectionLine(actSegment, segs(1), intersectionPt2)

        Dim renderLeftRight As Boolean = True

        If (intersectionPt1 = Nothing) Or (intersectionPt2 = Nothing) Then
            renderLeftRight = False

            Segment2D.IntersectionLine(actSegment, segs(2), intersectionPt1)
            Segment2D.IntersectionLine(actSegment, segs(3), intersectionPt2)
        End If

        ' Both crossings must exist. A line that misses the viewport edges draws nothing.
        If intersectionPt1 <> Nothing And intersectionPt2 <> Nothing Then
            ' find lower and upper points

            Dim segFromIntersectionPoints As Segment2D = New Segment2D(intersectionPt1, intersectionPt2)

            Dim lowerPt As Point2D = Nothing
            Dim upperPt As Point2D = Nothing

            ' Orders the two crossings by X, so lowerPt is the left end and upperPt the right end.
            If intersectionPt1.X < intersectionPt2.X Then
                lowerPt = intersectionPt1
                upperPt = intersectionPt2
            Else
                upperPt = intersectionPt1
                lowerPt = intersectionPt2
            End If

            Dim point1 As Point2D = Nothing

            ' Top and bottom crossings can lie beyond the side edges, so the segment between them
            ' is trimmed against the left and right edges. In the fallback case, the side
            ' crossings are trimmed against the bottom and top edges.
            If renderLeftRight Then
                If Segment2D.Intersection(segFromIntersectionPoints, segs(2), point1) Then
                    lowerPt = point1
                End If

                If Segment2D.Intersection(segFromIntersectionPoints, segs(3), point1) Then
                    upperPt = point1
                End If
            Else
                If Segment2D.Intersection(segFromIntersectionPoints, segs(0), point1) Then
                    lowerPt = point1
                End If

                If Segment2D.Intersection(segFromIntersectionPoints, segs(1), point1) Then
                    upperPt = point1
                End If
            End If

            ' Line width 2 is left set after this method returns.
            gl.LineWidth(2.0F)
            gl.Color3ub(Color.R, Color.G, Color.B)
            ' Start drawing
            gl.Begin(gl.GL_LINES)

            Me.DrawGL(lowerPt)
            Me.DrawGL(upperPt)

            gl.End()

        End If


        Exit Sub
ErrHandler:
        ShowErrorMessage(Err.Description, "Sub DrawInfiniteLine", "Drawing.vb")
        Resume Next
    End Sub


    ' Draws line on viewport.
    Private Sub DrawLine(ByVal pt1 As Point3D, ByVal pt2 As Point3D, ByVal Color As Color, ByVal iWidth As Integer)
        On Error GoTo ErrHandler
        ' Width and colour stay in effect after return. Callers that need other settings must set
        ' them again.
        gl.LineWidth(iWidth)
        gl.Color3ub(Color.R, Color.G, Color.B)
        ' Start drawing
        gl.Begin(gl.GL_LINES)

        Me.DrawGL(pt1)
        Me.DrawGL(pt2)


        gl.End()

        Exit Sub
ErrHandler:
        ShowErrorMessage(Err.Description, "Sub DrawLine", "Drawing.vb")
        Resume Next
    End Sub

    ' Normalises a Direction vector.
    Public Sub Normalise(ByRef C As Point3D)
        On Error GoTo ErrHandler
        Dim fNorm As Double
        ' Squared length first. A zero vector is left unchanged instead of being divided by zero.
        fNorm = C.X * C.X + C.Y * C.Y + C.Z * C.Z

        If fNorm = 0 Then Exit Sub

        ' Example: (3, 0, 4) has length 5 and becomes (0.6, 0, 0.8). C is changed in place.
        fNorm = Math.Sqrt(fNorm)
        C.X = C.X / fNorm
        C.Y = C.Y / fNorm
        C.Z = C.Z / fNorm
        Exit Sub
ErrHandler:
        ShowErrorMessage(Err.Description, "Sub Normalise", "Drawing.vb")
        Resume Next
    End Sub


#Region "Snapping"

    Public Property objectSnapEnabled() As Boolean
        Get
            Return m_objectSnapEnabled
        End Get
        Set(ByVal value As Boolean)
            m_objectSnapEnabled = value
        End Set
    End Property

    Public Property gridSnapEnabled() As Boolean
        Get
            Return m_gridSnapEnabled
        End Get
        Set(ByVal value As Boolean)
            m_gridSnapEnabled = value
        End Set
    End Property

    Public Property waitingForSelection() As Boolean
        Get
            Return m_waitingForSelection
        End Get
        Set(ByVal value As Boolean)
            m_waitingForSelection = value
        End Set
    End Property


    ' Determine if we are closer to model vertex other than "Nearest" for specified coordinates of the mouse.
    Private Function IsCloserToModelVertex(ByVal snapPoints() As SnapPoint, ByRef snap As SnapPoint) As Boolean
        ' Chooses the snap candidate nearest the mouse in screen pixels and returns it through
        ' snap. When nearest snapping is on, it runs two passes: all types except Nearest first,
        ' then Nearest points only. Any vertex-type snap within range therefore wins over a
        ' Nearest snap. Example with m_SnapDistance 10: an endpoint at 8 pixels beats a Nearest
        ' point at 3 pixels.
        On Error GoTo ErrHandler
        Dim nearestIndex As Integer = 0
        Dim closestIndex As Integer = 0

        Dim distance As Double = [Double].MaxValue
        snap = Nothing
        Dim currentDistance As Double

        ' A Nothing or empty array returns False with snap left as Nothing.
        If snapPoints IsNot Nothing AndAlso snapPoints.Length > 0 Then

            Dim screenPt As Point3D
            Dim mousePoint As Point2D
            Dim counter As Integer = 0

            For Each pt As SnapPoint In snapPoints

                If pt IsNot Nothing Then

                    ' Both branches measure the projected screen distance to the flipped mouse
                    ' position. The 3D branch projects a fresh copy of the point's coordinates.
                    If bSnap3D = False Then
                        screenPt = MyBase.WorldToScreen(pt)
                        mousePoint = New Point2D(mouseLocation.X, Me.Height - mouseLocation.Y)
                        currentDistance = Point2D.Distance(CType(screenPt, Point2D), mousePoint)
                    Else
                        screenPt = New Point3D(pt.X, pt.Y, pt.Z)
                        screenPt = MyBase.WorldToScreen(screenPt)
                        mousePoint = New Point2D(mouseLocation.X, Me.Height - mouseLocation.Y)
                        currentDistance = Point2D.Distance(CType(screenPt, Point2D), mousePoint)
                    End If


                    If currentDistance < distance Then

                        If (IsSnapNearestEnabled()) Then

                            If (snapPoints(counter).Type <> objectSnapType.Nearest) Then

                                closestIndex = counter
                                distance = currentDistance

                            End If

                        Else

                            closestIndex = counter
                            distance = currentDistance

                        End If
                    End If
                End If
                ' counter advances for Nothing entries too, so it stays aligned with the array
                ' index used by GetValue.
                counter += 1
            Next

            ' The best candidate only counts if it is strictly closer than m_SnapDistance pixels.
            ' The marker is drawn as a side effect before returning.
            If distance < m_SnapDistance Then
                snap = DirectCast(snapPoints.GetValue(closestIndex), SnapPoint)
                DisplaySnappedVertex(snap)
                Return True
            End If

            If IsSnapNearestEnabled() Then

                ' Second pass, reached only when the first found nothing in range. It restarts the
                ' search and considers Nearest-type points alone.
                distance = [Double].MaxValue
                currentDistance = 0
                counter = 0
                nearestIndex = 0

                For Each pt As SnapPoint In snapPoints
                    If pt IsNot Nothing Then
                        If bSnap3D = False Then
                            screenPt = MyBase.WorldToScreen(pt)
                            mousePoint = New Point2D(mouseLocation.X, Me.Height - mouseLocation.Y)
                            currentDistance = Point2D.Distance(CType(screenPt, Point2D), mousePoint)
                        Else
                            screenPt = New Point3D(pt.X, pt.Y, pt.Z)
                            screenPt = MyBase.WorldToScreen(screenPt)
                            mousePoint = New Point2D(mouseLocation.X, Me.Height - mouseLocation.Y)
                            currentDistance = Point2D.Distance(CType(screenPt, Point2D), mousePoint)
                        End If

                        If currentDistance < distance Then
                            If snapPoints(counter).Type = objectSnapType.Nearest Then
                                nearestIndex = counter
                                distance = currentDistance
                            End If
                        End If
                    End If

                    counter += 1
                Next

                If distance < m_SnapDistance Then
                    snap = DirectCast(snapPoints.GetValue(nearestIndex), SnapPoint)
                    DisplaySnappedVertex(snap)
                    Return True
                End If
            End If
        End If
        Return False

ErrHandler:
        ShowErrorMessage(Err.Description, "Function IsCloserToModelVertex", "Snapping.vb")
        Resume Next
    End Function

    ' Displays snapped vertex.
    Private Sub DisplaySnappedVertex(ByVal snap As SnapPoint)
        On Error GoTo ErrHandler


        gl.LineWidth(2.0F)
        ' Snap markers are drawn 2 pixels wide in pure blue.
        gl.Color3ub(CByte(0), CByte(0), CByte(255))

        ' Disable the use of z-buffer so that the object snaps are always drawn in front of all the entities
        gl.Disable(gl.GL_DEPTH_TEST)

        ' Get the snapped point and its location in screen coordinates

        Dim snapPosition As Point3D = snap
        If (bSnap3D = False) Then
            ' In 2D mode the snap is projected onto the drawing plane. The marker and the stored
            ' SingleSnapPoint then lie on mPlane even when the source vertex is off the plane.
            snapPosition = mPlane.PointAt(mPlane.Project(snapPosition))
        End If
        Dim location As Point2D = Me.WorldToScreen(snapPosition)
        ' These fields keep the chosen snap's position, arc radius and length for use after the
        ' marker is drawn.
        SingleSnapPoint = snapPosition

        SnapArcRadius = snap.ArcRadius

        SnapLineLength = snap.SnapLength

        ' Each snap type has its own marker shape. Quad and Tangent are drawn 3 pixels wide. Types
        ' not listed draw no marker, but the snap is still recorded above.
        Select Case snap.Type
            Case objectSnapType.Point
                ' Draw cross and circle.
                DrawCircle(New System.Drawing.Point(CInt(location.X), CInt(location.Y)))
                DrawCross(New System.Drawing.Point(CInt(location.X), CInt(location.Y)))
                Exit Select
            Case objectSnapType.Center
                ' Draw circle.
                DrawCircle(New System.Drawing.Point(CInt(location.X), CInt(location.Y)))
                Exit Select
            Case objectSnapType.EndPoint
                ' Draw quad.
                DrawQuad(New System.Drawing.Point(CInt(location.X), CInt(location.Y)))
                Exit Select
            Case objectSnapType.Mid
                ' Draw triangle.
                DrawTriangle(New System.Drawing.Point(CInt(location.X), CInt(location.Y)))
                Exit Select
            Case objectSnapType.Intersection
                ' Draw cross.
                DrawCross(New System.Drawing.Point(CInt(location.X), CInt(location.Y)))
                Exit Select
            Case objectSnapType.Perpendicular
                DrawVerticalTriangle(New System.Drawing.Point(CInt(location.X), CInt(location.Y)))
                Exit Select
            Case objectSnapType.Quad
                gl.LineWidth(3.0F)
                DrawRhombus(New System.Drawing.Point(CInt(location.X), CInt(location.Y)))
                Exit Select
            Case objectSnapType.Tangent
                gl.LineWidth(3.0F)
                DrawVerticalTriangle(New System.Drawing.Point(CInt(location.X), CInt(location.Y)))
                Exit Select
            Case objectSnapType.Nearest
                DrawCross(New System.Drawing.Point(CInt(location.X), CInt(location.Y)))
                Exit Select
        End Select

        ' Only the line width is restored. Depth testing stays disabled after this method returns.
        gl.LineWidth(1.0F)

        Exit Sub
ErrHandler:
        ShowErrorMessage(Err.Description, "Sub DisplaySnappedVertex", "Snapping.vb")
        Resume Next
    End Sub

    Friend Sub AddAndRefresh(ByVal entity As Entity, ByVal LayerName As String, ByVal CurrentColor As Color)
        On Error GoTo ErrHandler
        ' PushUndo runs before the entity is changed or added and PushLast after, so the undo
        ' entries bracket this addition.
        Me.PushUndo()
        If TypeOf entity Is Entities.Point Then
            entity.LineWeightMethod = colorMethodType.byLayer
            entity.LineWeight = 3.0F
        End If

        ' Dimensions get layer and colour set on the entity itself and keep their line weight. All
        ' other entities take m_CurrentLineWeight and are added through the overload that takes
        ' the layer and colour.
        If TypeOf entity Is Dimension Then
            entity.LayerName = LayerName
            entity.Color = CurrentColor
            entity.LineWeightMethod = colorMethodType.byLayer
            MyBase.Entities.Add(entity)
        Else
            entity.LineWeight = m_CurrentLineWeight
            entity.LineWeightMethod = colorMethodType.byLayer
            MyBase.Entities.Add(entity, LayerName, CurrentColor)
        End If

        ' Requests a repaint and marks the drawing as modified.
        MyBase.Invalidate()
        bIsChanged = True
        Me.PushLast()
        Exit Sub
ErrHandler:
        ShowErrorMessage(Err.Description, "Sub AddAndRefresh", "Snapping.vb")
        Resume Next
    End Sub

    ' Snaps current point to grid.
    Private Function SnapToGrid(ByRef ptToSnap As Point3D) As Boolean
        On Error GoTo ErrHandler
        ' Rounds X and Y to the nearest multiple of 10. Z is untouched. Example: (23, 47) becomes
        ' (20, 50), 4.24 away, so it snaps. A point can be at most 5 off on each axis, about 7.07
        ' in total, so any finite input is within the 10 limit.
        Dim gridPoint As New Point2D(Math.Round(ptToSnap.X / 10.0) * 10.0, Math.Round(ptToSnap.Y / 10.0) * 10.0)

        If Point2D.Distance(gridPoint, CType(ptToSnap, Point2D)) < 10 Then
            ptToSnap.X = gridPoint.X
            ptToSnap.Y = gridPoint.Y
            Return True
        End If

        Return False
ErrHandler:
        ShowErrorMessage(Err.Description, "Function SnapToGrid", "Snapping.vb")
        Resume Next
    End Function

    Public Sub GetSnapPointsOnPlaneFace(ByVal mouseLocation As System.Drawing.Point, _
                                 ByRef snapPoints() As SnapPoint, ByVal bCheckMouce As Boolean)
        ' Treats FacePoints as a closed polygon. For every edge it appends an EndPoint snap at the
        ' edge's start vertex and a Mid snap. When drawing has started, it also appends
        ' Perpendicular snaps from the last placed point onto that edge. snapPoints must already
        ' be an array, possibly empty, because its Length is read before appending.
        On Error GoTo ErrHandler
        Dim length As Long
        Dim i As Long
        Dim Count As Integer
        Dim Cccc As Integer

        Dim Ll As Entities.Line
        Dim snapPointsTemp() As SnapPoint = Nothing
        Dim snapPointsTemp1() As SnapPoint = Nothing
        If FacePoints Is Nothing Then
            Return
        Else
            length = FacePoints.Length
        End If
        ' Fewer than two face points give no edges, so nothing is added.
        If length <= 1 Then Return
        Dim pPos As point
        ' The screen cursor position is recorded at the start so the loop can detect movement.
        If bCheckMouce = True Then GetCursorPos(pPos)
        Dim pCur As point
        For i = 0 To length - 1
            If bCheckMouce = True Then

                ' With bCheckMouce set, the scan stops early on a middle-button press or a cursor
                ' move of more than 3 pixels on either axis. Snaps already appended are kept.
                If IsButtonDownMiddle() = True Then
                    Return
                Else
                    GetCursorPos(pCur)
                    If Math.Abs(pCur.x - pPos.x) > 3 Or Math.Abs(pCur.y - pPos.y) > 3 Then
                        Exit For
                    End If
                End If
            End If

            ' Edge from this vertex to the next one
            If i = CInt(length - 1) Then
                Cccc = 0
            Else
                Cccc = i + 1
            End If

            Ll = New Entities.Line(FacePoints(i), FacePoints(Cccc))

            snapPointsTemp = {New SnapPoint(FacePoints(i), objectSnapType.EndPoint), _
                              New SnapPoint(Ll.MidPoint, objectSnapType.Mid)}

            If snapPointsTemp IsNot Nothing AndAlso snapPointsTemp.Length <> 0 Then
                Dim oldCount As Integer = snapPoints.Length
                If oldCount = 0 Then
                    snapPoints = snapPointsTemp
                Else
                    ' Grows the array by the new items and copies them after the old ones. With
                    ' oldCount 4 and two new items, the upper bound becomes 5 and slots 4 and 5
                    ' are filled.
                    ReDim Preserve snapPoints(oldCount - 1 + snapPointsTemp.Length)
                    For Count = 1 To snapPointsTemp.Length
                        snapPoints(oldCount + Count - 1) = snapPointsTemp(Count - 1)
                    Next
                End If
            End If
            If points.Count > 0 Then
                snapPointsTemp = Nothing
                ' Perpendicular feet are measured from the most recently placed point, so they
                ' help draw the next segment at a right angle to the face edge.
                snapPointsTemp1 = FindPerpendiculars(points(points.Count - 1), Ll, objectSnapType.Perpendicular)
                If snapPointsTemp1 IsNot Nothing AndAlso snapPointsTemp1.Length <> 0 Then
                    snapPointsTemp = snapPointsTemp1
                    If snapPointsTemp IsNot Nothing AndAlso snapPointsTemp.Length <> 0 Then
                        Dim oldCount As Integer = snapPoints.Length
                        If oldCount = 0 Then
                            snapPoints = snapPointsTemp
                        Else
                            ReDim Preserve snapPoints(oldCount - 1 + snapPointsTemp.Length)
                            For Count = 1 To snapPointsTemp.Length
                                snapPoints(oldCount + Count - 1) = snapPointsTemp(Count - 1)
                            Next
                        End If
                    End If
                End If
            End If
        Next 'i

        Return
ErrHandler:
        Resume Next
    End Sub

    Public Sub GetSnapPointsNotActiveYetPoints(ByVal mouseLocation As System.Drawing.Point, _
                               ByRef snapPoints() As SnapPoint)
        On Error GoTo ErrHandler
        Dim length As Long
        Dim First As Long
        Dim Count As Integer
        Dim Ll As Entities.Line
        Dim Cp As Point3D = Nothing

        Dim snapPointsTemp() As SnapPoint = Nothing
        ' Test for perpendicular and vertices.

        length = Me.points.Count

        ScreenToPlane(mouseLocation, Me.mPlane, Cp)

        ' Treats the placed points as an open polyline. For each segment it appends the start
        ' point as an EndPoint and the segment middle as a Mid. The last point is not added as an
        ' endpoint. Example: three points give two segments and four snaps. As above, snapPoints
        ' must already be an array.
        If length > 1 Then
            For First = 0 To length - 2
                Ll = New Entities.Line(points(First), points(First + 1))

                snapPointsTemp = {New SnapPoint(points(First), objectSnapType.EndPoint), _
                                  New SnapPoint(Ll.MidPoint, objectSnapType.Mid)}

                If snapPointsTemp IsNot Nothing AndAlso snapPointsTemp.Length <> 0 Then
                    Dim oldCount As Integer = snapPoints.Length
                    If oldCount = 0 Then
                        snapPoints = snapPointsTemp
                    Else
                        ' Same append scheme as in GetSnapPointsOnPlaneFace: the array is grown by
                        ' the new item count and the new items are copied after the old ones.
                        ReDim Preserve snapPoints(oldCount - 1 + snapPointsTemp.Length)
                        For Count = 1 To snapPointsTemp.Length
                            snapPoints(oldCount + Count - 1) = snapPointsTemp(Count - 1)
                        Next
                    End If
                End If
            Next
        End If
        Return
ErrHandler:
        ShowErrorMessage(Err.Description, "Sub GetSnapPointsNotActiveYetPoints", "Snapping.vb")
        Resume Next
    End Sub

#End Region

End Class
End Namespace
