' Supports picking the model edge nearest the mouse in a drafting viewport, recognising arcs made
' of short segments, merging face outlines, and finding the entity that owns an edge.
' FindClosestEdge and FindClosestEdgeInList project edge endpoints to screen pixels and keep the
' segment closest to the mouse. They share the ByRef minDist with their caller, so repeated calls
' over several entities keep only the overall winner. Each winner is written to the EdgeLine and
' EdgeEntity fields. The list variant also gathers neighbouring short segments into EdgeArc and
' keeps them only when DetectArc fits a circle through them. Most routines send errors to
' ShowErrorMessage and then Resume Next, so a failing statement is skipped and the method carries
' on.
Imports devDept.Eyeshot
Imports devDept.Eyeshot.Entities
Imports devDept.Graphics
Imports devDept.Geometry

Imports System
Imports System.Collections.Generic
Imports System.Math
Imports Microsoft.VisualBasic.Compatibility
Imports System.ComponentModel
Imports System.Runtime.InteropServices

Namespace DraftingViewportLayoutNameSpace

	Partial Friend Class DraftingViewportLayout
        Inherits Devdept.Eyeshot.ViewportLayout

        ''' <summary>
        ''' Only effect is to set the stored mouseLocation to (-1, -1); no screen pixel has negative
        ''' coordinates, so readers of mouseLocation see a position outside the client area.
        ''' </summary>
        Public Sub HideMouse()
            On Error GoTo PROC_ERR

            mouseLocation.X = -1
            mouseLocation.Y = -1

PROC_EXIT:
            Exit Sub
PROC_ERR:
            Call ShowErrorMessage(Err.Description, "Sub HideMouse", "DraftingViewportLayout.vb")
            Resume Next
        End Sub

        ''' <summary>
        ''' The order is AddQuadPlane, then DrawUCSAxes only while mBakPlane is Nothing, then
        ''' assigning the new grid plane last; the two helper calls therefore run while Grid.Plane
        ''' still holds the previous plane.
        ''' </summary>
        Public Sub SetGridPlane(aPlane As Devdept.Geometry.Plane)
            On Error GoTo PROC_ERR

            AddQuadPlane()
            If mBakPlane Is Nothing Then DrawUCSAxes()
            Grid.Plane = aPlane

PROC_EXIT:
            Exit Sub
PROC_ERR:
            Call ShowErrorMessage(Err.Description, "Sub SetGridPlane", "DraftingViewportLayout.vb")
            Resume Next
        End Sub


        ''' <summary>
        ''' Scans an indexed edge list, measuring in screen pixels, and replaces minDist,
        ''' nearestEdge and Length only when an edge lies strictly closer than the incoming minDist.
        ''' The caller must seed minDist, for example with a pick radius or a large value, and can
        ''' chain calls across entities.
        ''' </summary>
        Private Sub FindClosestEdge(ByVal mousePos As Point2D,
                                    ByVal Ent As Entity,
                                    ByVal edges As IList(Of Devdept.Geometry.IndexLine),
                                    ByVal vertices As IList(Of Devdept.Geometry.Point3D),
                                    ByRef minDist As Double,
                                    ByRef nearestEdge As Segment2D,
                                    ByRef Length As Double)

            On Error GoTo PROC_ERR

            Dim MinVStart As Devdept.Geometry.Point3D = Nothing
            Dim MinVEnd As Devdept.Geometry.Point3D = Nothing
            ' A Nothing edge list leaves every ByRef output and the EdgeLine and EdgeEntity fields
            ' unchanged.
            If edges Is Nothing Then Exit Sub
            Dim Found As Boolean = False

            For Each pLink As Devdept.Geometry.IndexLine In edges

                Dim start As Devdept.Geometry.Point3D = vertices(pLink.V1)
                Dim finish As Devdept.Geometry.Point3D = vertices(pLink.V2)

                Dim pStart As Devdept.Geometry.Point2D = WorldToScreen(start)
                Dim pFinish As Devdept.Geometry.Point2D = WorldToScreen(finish)

                ' Cheap bounding-box reject with a 10 pixel margin: And binds tighter than Or, so
                ' an edge is skipped when the mouse is more than 10 pixels past both endpoints on
                ' the same side. Example: endpoints at X 100 and 120 and mouse at X 135 are
                ' skipped, since 135 > 110 and 135 > 130.
                If mousePos.X > pStart.X + 10 And mousePos.X > pFinish.X + 10 Or
                   mousePos.X < pStart.X - 10 And mousePos.X < pFinish.X - 10 Then Continue For

                If mousePos.Y > pStart.Y + 10 And mousePos.Y > pFinish.Y + 10 Or
                   mousePos.Y < pStart.Y - 10 And mousePos.Y < pFinish.Y - 10 Then Continue For

                Dim segScr2D As New Segment2D(pStart, pFinish)
                ' ClosestPointTo gives the segment parameter of the foot of the perpendicular;
                ' only values from 0 to 1 fall inside the segment. Example: segment
                ' (100,50)-(120,50) and mouse (105,52) give 0.25, point (105,50), distance 2.
                Dim position As Double = segScr2D.ClosestPointTo(mousePos)

                If position >= 0 And position <= 1 Then
                    Dim dist As Double = Point2D.[Distance](mousePos, segScr2D.PointAt(position))

                    ' The test is strict, so on a tie the edge found first keeps the win.
                    If dist < minDist Then
                        Found = True
                        MinVStart = start
                        MinVEnd = finish
                        EdgeEntity = Ent
                        minDist = dist
                        nearestEdge = segScr2D
                    End If
                End If
            Next
            ' EdgeLine is rebuilt from the world-space endpoints, so Length is in model units
            ' while minDist stays in pixels.
            If Found = True Then
                EdgeLine = New Devdept.Eyeshot.Entities.Line(MinVStart, MinVEnd)
                Length = EdgeLine.Length()
            End If

PROC_EXIT:
            Exit Sub
PROC_ERR:
            Call ShowErrorMessage(Err.Description, "Sub FindClosestEdge", "DraftingViewportLayout.vb")
            Resume Next
        End Sub

        ''' <summary>
        ''' Variant that tests the segments in SolidEdgesLines against the parallel arrays ux1, uy1,
        ''' ux2, uy2, uArc and uDist. Those arrays run from 1 to EndLoop while SolidEdgesLines is
        ''' zero based, hence the cnt - 1 offsets.
        ''' </summary>
        Private Sub FindClosestEdgeInList(ByVal mousePos As Point2D,
                                    ByVal Ent As Entity,
                                    ByRef minDist As Double,
                                    ByRef nearestEdge As Segment2D,
                                    ByRef Length As Double)

            On Error GoTo PROC_ERR

            Dim MinVStart As Devdept.Geometry.Point3D = Nothing
            Dim MinVEnd As Devdept.Geometry.Point3D = Nothing
            Dim Found As Boolean = False
            Dim OldCursor As New point
            Dim NewCursor As New point

            Dim MinX As Double, MinY As Double, MaxX As Double, MaxY As Double
            Dim bInBox As Boolean
            Dim EndLoop As Integer = UboundDblX(ux1)
            Dim MyEdge As Line
            Dim TestVectorStart As Devdept.Geometry.Point3D, TestVectorEnd As Devdept.Geometry.Point3D
            Dim TestSegment2D As Segment2D
            Dim Position As Double, ClickDist As Double
            Dim PrevArcIndex As Integer
            Dim TestArcPoint As Devdept.Geometry.Point3D = Nothing, TestArcRadius As Double

            ' With no segments or an empty ux1, nothing is changed; EdgeArc is not cleared on this
            ' path either.
            If SolidEdgesLines.Count = 0 Or EndLoop = 0 Then Exit Sub

            ' Pick box of 10 pixels on every side of the mouse, handed to oMath.LineInBox as a
            ' first filter before the exact distance test.
            MinX = mousePos.X - 10
            MinY = mousePos.Y - 10
            MaxX = mousePos.X + 10
            MaxY = mousePos.Y + 10
            Found = False

            ' The starting cursor position is kept so the scan can stop as soon as the user moves
            ' or pans.
            GetCursorPos(OldCursor)

            For cnt As Integer = 1 To EndLoop

                ' The loop ends early on the middle button, on the right button without Ctrl
                ' alone, during zoom, or once the cursor has moved more than 3 pixels on either
                ' axis; the best hit found so far is kept.
                If (IsButtonDownMiddle() Or (IsButtonDownRight() And Control.ModifierKeys <> Keys.Control)) Or ZoomInOutOn Then Exit For
                GetCursorPos(NewCursor)
                If Math.Abs(NewCursor.x - OldCursor.x) > 3 Or Math.Abs(NewCursor.y - OldCursor.y) > 3 Then Exit For

                If oMath.LineInBox(MinX, MinY, MaxX, MaxY, ux1(cnt), uy1(cnt), ux2(cnt), uy2(cnt), bInBox) Then
                    TestVectorStart = SolidEdgesLines(cnt - 1).StartPoint
                    TestVectorEnd = SolidEdgesLines(cnt - 1).EndPoint
                    Dim pStart As Devdept.Geometry.Point2D = WorldToScreen(TestVectorStart)
                    Dim pFinish As Devdept.Geometry.Point2D = WorldToScreen(TestVectorEnd)
                    TestSegment2D = New Segment2D(pStart, pFinish)
                    Position = TestSegment2D.ClosestPointTo(mousePos)

                    If (Position >= 0 And Position <= 1) Then

                        ClickDist = Point2D.Distance(mousePos, TestSegment2D.PointAt(Position))
                        If ClickDist < minDist Then
                            Found = True
                            MinVStart = TestVectorStart
                            MinVEnd = TestVectorEnd
                            minDist = ClickDist
                            nearestEdge = TestSegment2D
                            EdgeEntity = Ent
                            ' The winner's uArc value is stored so the later pass can gather the
                            ' segments that carry the same value.
                            PrevArcIndex = uArc(cnt)
                        End If
                    End If
                End If
            Next
            ' EdgeArc is emptied on every call that gets past the precondition, so an arc from an
            ' earlier pick never survives a new one.
            EdgeArc.Clear()
            If Found = True Then
                EdgeLine = New Devdept.Eyeshot.Entities.Line(MinVStart, MinVEnd)
                Length = EdgeLine.Length()
                ' Only a winning edge shorter than 10 model units starts arc gathering. Every
                ' entry with uDist below 10 and the winner's uArc value is added; the first entry
                ' with uDist of 10 or more after something was gathered ends the pass.
                If Length < 10 Then
                    For cnt As Integer = 1 To EndLoop
                        If uDist(cnt) < 10 Then
                            If PrevArcIndex = uArc(cnt) Then
                                TestVectorStart = SolidEdgesLines(cnt - 1).StartPoint
                                TestVectorEnd = SolidEdgesLines(cnt - 1).EndPoint
                                MyEdge = New Devdept.Eyeshot.Entities.Line(TestVectorStart, TestVectorEnd)
                                EdgeArc.Add(MyEdge)
                            End If
                        Else
                            If EdgeArc.Count <> 0 Then Exit For
                        End If
                    Next
                End If
            End If
            Dim bFound As Boolean = True
            ' At least 6 segments are needed; when DetectArc confirms a circle the method returns
            ' with EdgeArc still filled, and in every other case EdgeArc is emptied.
            If EdgeArc.Count >= 6 Then
                If DetectArc(EdgeArc, TestArcPoint, TestArcRadius) Then Exit Sub
            End If
            EdgeArc.Clear()

PROC_EXIT:
            Exit Sub
PROC_ERR:
            Call ShowErrorMessage(Err.Description, "Sub FindClosestEdgeInList", "DraftingViewportLayout.vb")
            Resume Next
        End Sub

        ''' <summary>
        ''' Checks whether a chain of lines lies on one circle. It builds the vertex chain, fits a
        ''' plane through three of its vertices, confirms sampled vertices lie in that plane, fits a
        ''' circle in plane coordinates, then requires each sampled vertex to sit within 1.0 of the
        ''' fitted radius.
        ''' </summary>
        Private Function DetectArc(ByVal TestArc As List(Of Line), ByRef ArcCenter As Devdept.Geometry.Point3D, ByRef ArcRadius As Double) As Boolean
            On Error Resume Next

            Dim dInterval As Double = 1.0

            If TestArc.Count < 6 Then Return False

            Dim VerticesList As New List(Of Devdept.Geometry.Point3D)
            VerticesList.Clear()
            ' Vertices are the first start point plus each end point, so 6 lines give 7 vertices,
            ' assuming the lines are chained end to start.
            VerticesList.Add(TestArc(0).StartPoint)
            For cnt As Integer = 1 To TestArc.Count
                VerticesList.Add(TestArc(cnt - 1).EndPoint)
            Next

            Dim nVert As Integer = VerticesList.Count
            If nVert = 0 Then Return False

            ' The three reference vertices are the first, one near the middle and the
            ' second-to-last. nVert / 2 - 1 is a Double that VB rounds to even on conversion: for
            ' 7 vertices, 2.5 becomes index 2.
            Dim pTestPlane As New Devdept.Geometry.Plane(VerticesList(0), VerticesList(nVert / 2 - 1), VerticesList(nVert - 2))
            Dim pOldPlane As Devdept.Geometry.Plane = mPlane

            If Not pTestPlane.IsValid() Then Return False

            Dim iStep As Integer = 0

            ' Up to 100 vertices all are tested; above that about ten evenly spaced samples are
            ' used, for example 250 vertices give a step of 25.
            If nVert > 100 Then
                iStep = CInt(nVert / 10)
            End If

            If iStep <= 0 Then iStep = 1

            Dim bFound As Boolean = False
            Dim bInPlane As Boolean = True

            For cnt As Integer = 1 To nVert Step iStep
                Dim tPoint As Devdept.Geometry.Point3D = VerticesList(cnt - 1)

                Dim bIsPointInPlane As Boolean = PointInPlane(pTestPlane, tPoint)
                If Not bIsPointInPlane Then
                    bInPlane = False
                    Exit For
                End If
            Next

            If bInPlane Then
                ' mPlane is swapped to the test plane while the three points go through
                ' GetWorkingPlanePoint and the center goes through GetRealPlanePoint, and is put
                ' back before returning. No early Return follows the swap, so the restore always
                ' runs.
                mPlane = pTestPlane

                ' Test radius
                Dim pPoint As Point3D = GetWorkingPlanePoint(VerticesList(0))
                Dim x1 As Double = pPoint.X
                Dim y1 As Double = pPoint.Y
                pPoint = GetWorkingPlanePoint(VerticesList(nVert / 2 - 1))
                Dim x2 As Double = pPoint.X
                Dim y2 As Double = pPoint.Y
                pPoint = GetWorkingPlanePoint(VerticesList(nVert - 2))
                Dim x3 As Double = pPoint.X
                Dim y3 As Double = pPoint.Y
                Dim pCentroX As Double
                Dim pCentroY As Double
                Dim raggio As Double = Nothing

                ' The circle is fitted in 2D from the plane X and Y values, and the center is
                ' mapped back through GetRealPlanePoint with Z 0.
                If oMath.CircleFromThreePoints(x1, y1, x2, y2, x3, y3, pCentroX, pCentroY, raggio) Then

                    Dim TestArcpoint As Point3D = GetRealPlanePoint(New Point3D(pCentroX, pCentroY, 0))
                    Dim bRadiusMatches As Boolean = True

                    For cnt As Integer = 1 To nVert Step iStep

                        ' Each sampled vertex is measured in 3D against the fitted radius.
                        ' Example: radius 50 accepts a vertex at distance 50.8 and rejects one at
                        ' 51.2.
                        Dim dDelta As Double = Math.Abs(VerticesList(cnt - 1).DistanceTo(TestArcpoint) - raggio)

                        If dDelta > dInterval Then
                            bRadiusMatches = False
                            Exit For
                        End If

                    Next

                    If bRadiusMatches Then
                        ArcCenter = TestArcpoint
                        ArcRadius = raggio
                        bFound = True
                    End If

                End If
            End If

            ' On failure the outputs are reset to 0 and Nothing, so callers never see a partial
            ' fit.
            If Not bFound Then
                ArcRadius = 0.0
                ArcCenter = Nothing
            End If

            mPlane = pOldPlane

            Return bFound
        End Function

        ''' <summary>
        ''' Returns True when the segments differ, comparing P0 with P0 and P1 with P1 within
        ''' 0.000001 on each axis. A reversed copy of the same segment counts as different, and a
        ''' Nothing argument gives False.
        ''' </summary>
        Private Function Different(ByVal seg1 As Segment2D, ByVal seg2 As Segment2D) As Boolean
            On Error GoTo PROC_ERR

            If seg1 Is Nothing Or seg2 Is Nothing Then Return False

            ' Example: (0,0)-(5,5) against (0,0)-(5,5.0000001) is not different, but against
            ' (5,5)-(0,0) it is.
            Different = Not (Not seg1 Is Nothing And Not seg2 Is Nothing And
                                Abs(seg1.P0.X - seg2.P0.X) < 0.000001 And
                                Abs(seg1.P0.Y - seg2.P0.Y) < 0.000001 And
                                Abs(seg1.P1.X - seg2.P1.X) < 0.000001 And
                                Abs(seg1.P1.Y - seg2.P1.Y) < 0.000001)

PROC_EXIT:
            Exit Function
PROC_ERR:
            Call ShowErrorMessage(Err.Description, "Function Different", "DraftingViewportLayout.vb")
            Resume Next
        End Function

        ''' <summary>
        ''' Returns the index of the first entry in Vertices that matches Vertex according to
        ''' oMath.FnZero on each coordinate difference, or -1 when none does or the array is empty.
        ''' </summary>
        Private Function VertexInVertices(Vertex As Point3D, MinZ As Double, MaxZ As Double, Vertices As Point3D()) As Integer
            On Error GoTo PROC_ERR
            Dim c As Integer
            Dim x1 As Double, y1 As Double, z1 As Double, x2 As Double, y2 As Double, z2 As Double
            For c = 0 To Vertices.Length - 1
                x1 = Vertex.X
                y1 = Vertex.Y
                z1 = Vertex.Z
                x2 = Vertices(c).X
                y2 = Vertices(c).Y
                z2 = Vertices(c).Z

                ' Both Z values are clamped into MinZ to MaxZ before comparing, so points beyond
                ' the same bound match on Z. Example: with MaxZ 10, Z values 12 and 15 both become
                ' 10.
                If z1 > MaxZ Then z1 = MaxZ
                If z2 > MaxZ Then z2 = MaxZ
                If z1 < MinZ Then z1 = MinZ
                If z2 < MinZ Then z2 = MinZ

                If oMath.FnZero(x1 - x2) = 1 And oMath.FnZero(y1 - y2) = 1 And oMath.FnZero(z1 - z2) = 1 Then Return c
            Next
            VertexInVertices = -1
PROC_EXIT:
            Exit Function
PROC_ERR:
            Call ShowErrorMessage(Err.Description, "Function VertexInVertices", "DraftingViewportLayout.vb")
            Resume Next
        End Function

        ''' <summary>
        ''' Compares the stored ObjectManipulatorTransformation with the manipulator's current
        ''' matrix element by element with exact equality, so any change, however small, returns
        ''' False; differing dimensions also return False.
        ''' </summary>
        Private Function CompareManipulatorTransformation() As Boolean

            On Error GoTo PROC_ERR

            Dim Matrix1(,) As Double = ObjectManipulatorTransformation.Matrix
            Dim Matrix2(,) As Double = ObjectManipulator.Transformation.Matrix

            If Not UBound(Matrix1, 1) = UBound(Matrix2, 1) Or Not UBound(Matrix1, 2) = UBound(Matrix2, 2) Then Return False
            For x As Integer = 0 To UBound(Matrix1, 1)
                For y As Integer = 0 To UBound(Matrix1, 2)
                    If Not Matrix1(x, y) = Matrix2(x, y) Then Return False
                Next
            Next
            Return True

PROC_EXIT:
            Exit Function
PROC_ERR:
            Call ShowErrorMessage(Err.Description, "Function CompareManipulatorTransformation", "DraftingViewportLayout.vb")
            Resume Next
        End Function

        ''' <summary>
        ''' Merges face outlines into closed paths. Segments shared by two or more input paths are
        ''' dropped, the remaining ones are chained by FindShapes, and each qualifying chain becomes
        ''' a closed LinearPath. Input and output use slot 0 as an unused placeholder.
        ''' </summary>
        Private Function MergeLinearPaths(ByVal MyLinearPaths As LinearPath(), ByVal bCheckMouse As Boolean) As LinearPath()

            On Error Resume Next

            Dim c, cc, Index, nPortions, c1 As Integer
            Dim bFound As Boolean
            Dim tArr() As Integer = Nothing, tVar(,) As Object = Nothing, tIntersecting() As Boolean = Nothing, tIndex() As Integer = Nothing
            Dim tPointX() As Double, tPointY() As Double, tPointZ() As Double, vPoint() As Devdept.Geometry.Point3D = Nothing
            Dim OldCursor As New point
            Dim NewCursor As New point
            Dim NewEl As EntityList = Nothing
            Dim RealMyLinearPaths() As LinearPath
            Dim counter As Integer = 0
            Dim NewIndex As Integer

            If bCheckMouse Then GetCursorPos(OldCursor)
            ' A two-element array holds a single path at index 1, so there is nothing to merge and
            ' it is returned unchanged.
            If MyLinearPaths.Length = 2 Then Return MyLinearPaths
            Index = 0
            Dim LinePath(Index) As Devdept.Eyeshot.Entities.Line
            Dim LineAppeared(Index) As Integer

            For c = 1 To MyLinearPaths.Length - 1
                For cc = 1 To MyLinearPaths(c).Vertices.Length - 1
                    If bCheckMouse Then
                        ' Exit For here leaves only the inner vertex loop; the outer loop moves on
                        ' to the next path and checks the mouse again.
                        If (IsButtonDownMiddle() Or (IsButtonDownRight() And Control.ModifierKeys <> Keys.Control)) Or ZoomInOutOn Then Exit For
                        GetCursorPos(NewCursor)
                        If Math.Abs(NewCursor.x - OldCursor.x) > 3 Or Math.Abs(NewCursor.y - OldCursor.y) > 3 Then Exit For
                    End If
                    bFound = False
                    ' A segment matches an existing one in either direction, so A-B and B-A are
                    ' counted as the same line.
                    For c1 = 1 To Index
                        If LinePath(c1).StartPoint = MyLinearPaths(c).Vertices(cc - 1) And LinePath(c1).EndPoint = MyLinearPaths(c).Vertices(cc) Then
                            LineAppeared(c1) = LineAppeared(c1) + 1
                            bFound = True
                            Exit For
                        ElseIf LinePath(c1).StartPoint = MyLinearPaths(c).Vertices(cc) And LinePath(c1).EndPoint = MyLinearPaths(c).Vertices(cc - 1) Then
                            LineAppeared(c1) = LineAppeared(c1) + 1
                            bFound = True
                            Exit For
                        End If
                    Next
                    If Not bFound Then
                        Index = Index + 1
                        ReDim Preserve LinePath(Index)
                        ReDim Preserve LineAppeared(Index)
                        LinePath(Index) = New Devdept.Eyeshot.Entities.Line(MyLinearPaths(c).Vertices(cc - 1), MyLinearPaths(c).Vertices(cc))
                        LineAppeared(Index) = 1
                    End If
                Next
            Next
            NewEl = New EntityList()
            NewEl.Clear()
            NewEl.ClearSelection()

            ' Only segments seen exactly once survive. Example: two squares sharing one side give
            ' 8 segments, the shared one counted twice, so 6 remain and form the combined outline.
            For c = 1 To Index
                If LineAppeared(c) = 1 Then
                    LinePath(c).Selected = True
                    NewEl.Add(LinePath(c))
                End If
            Next

            ' When FindShapes reports no portions, the original input is returned unchanged.
            nPortions = FindShapes(NewEl, 2, 0, 0, tIndex, tArr, tVar, tIntersecting, False)

            NewEl.Clear()
            NewEl = Nothing
            If nPortions = 0 Then
                Return MyLinearPaths
            End If

            ' counter compacts the result: only portions that pass the tests take slots from 1
            ' upward, and the array is trimmed to counter afterwards. When none pass, the result
            ' holds only the empty slot 0.
            ReDim RealMyLinearPaths(nPortions)
            For NewIndex = 1 To nPortions
                If bCheckMouse Then
                    If (IsButtonDownMiddle() Or (IsButtonDownRight() And Control.ModifierKeys <> Keys.Control)) Or ZoomInOutOn Then Exit For
                    GetCursorPos(NewCursor)
                    If Math.Abs(NewCursor.x - OldCursor.x) > 3 Or Math.Abs(NewCursor.y - OldCursor.y) > 3 Then Exit For
                End If
                tPointX = tVar(13, NewIndex)
                tPointY = tVar(14, NewIndex)
                tPointZ = tVar(15, NewIndex)
                ' Rows 13 to 15 of tVar supply the X, Y and Z arrays; only portions whose row 16
                ' value is 0 and that have more than two points are kept.
                If tVar(16, NewIndex) = 0 Then
                    If UBound(tPointX, 1) > 2 Then
                        counter = counter + 1
                        ' When the last point already repeats the first in X and Y, the points are
                        ' copied as they are; otherwise one slot is added and filled with the
                        ' first point, so every output path is closed.
                        If tPointX(UBound(tPointX, 1)) = tPointX(1) And tPointY(UBound(tPointY, 1)) = tPointY(1) Then
                            ReDim vPoint(UBound(tPointX, 1) - 1)
                            For c = 1 To UBound(tPointX, 1)
                                vPoint(c - 1) = GetRealPlanePoint(New Devdept.Geometry.Point3D(tPointX(c), tPointY(c), tPointZ(c)))
                            Next
                        Else
                            ReDim vPoint(UBound(tPointX, 1))
                            For c = 1 To UBound(tPointX, 1)
                                vPoint(c - 1) = GetRealPlanePoint(New Devdept.Geometry.Point3D(tPointX(c), tPointY(c), tPointZ(c)))
                            Next
                            vPoint(UBound(tPointX, 1)) = vPoint(0)
                        End If
                        RealMyLinearPaths(counter) = New LinearPath(vPoint)
                    End If
                End If
            Next

            ReDim Preserve RealMyLinearPaths(counter)

            Return RealMyLinearPaths

            Resume Next
        End Function

        ''' <summary>
        ''' Returns the first entity on the current layer whose solid form has a face outline edge
        ''' equal to MyEdgeLine in either direction, or Nothing. The entity itself is returned even
        ''' when a mesh was converted to a solid for the test.
        ''' </summary>
        Private Function GetSolidByEdgeLine(ByVal MyEdgeLine As Line) As Entity
            Dim MyLinearPath As LinearPath = New LinearPath(New Devdept.Geometry.Point3D() {})
            Dim MyLinearPaths() As LinearPath
            Dim MyEntity As Entity
            Dim MyMesh As Mesh
            Dim MySolid As Solid
            Dim nFace As Integer
            Dim closingIndex As Integer = Nothing
            Dim MyLine As Line = Nothing

            Dim dInterval As Double = 0.01

            On Error GoTo PROC_ERR

            For Each elem As Entity In Me.Entities

                Dim ElementLayer = GetLayerName(elem)

                ' Entities on other layers are never examined.
                If ElementLayer = ModGeneral.m_CurrentLayer Then


                    MySolid = Nothing

                    MyEntity = elem
                    If TypeOf MyEntity Is Mesh Then
                        MyMesh = DirectCast(MyEntity, Mesh)
                        ' A mesh is converted to a new Solid on every call, which costs time for
                        ' large meshes.
                        MySolid = MyMesh.ConvertToSolid()
                    Else
                        If TypeOf MyEntity Is Solid Then MySolid = DirectCast(MyEntity, Solid)
                    End If
                    If Not MySolid Is Nothing Then

                        For Each p As Solid.Portion In MySolid.Portions

                            For nFace = 0 To p.Faces.Length - 1

                                MyLinearPath = Nothing
                                MyLinearPaths = New LinearPath(0) {}
                                ' Only the LinearPath from the first output argument is walked;
                                ' the paths in MyLinearPaths are not examined.
                                p.GetFace(nFace, MyLinearPath, MyLinearPaths)
                                If Not MyLinearPath Is Nothing Then
                                    ' Consecutive vertex pairs form the tested edges; an outline
                                    ' of n vertices yields n - 1 edges.
                                    For c As Integer = 1 To MyLinearPath.Vertices.Count - 1
                                        closingIndex = c + 1
                                        MyLine = New Line(MyLinearPath.Vertices(c - 1), MyLinearPath.Vertices(closingIndex - 1))
                                        ' The forward and the reversed match both return the
                                        ' owning entity, so edge direction does not matter.
                                        If oMath.FnSame3DPoint(MyLine.StartPoint.X, MyLine.StartPoint.Y, MyLine.StartPoint.Z, MyEdgeLine.StartPoint.X, MyEdgeLine.StartPoint.Y, MyEdgeLine.StartPoint.Z) = 1 And oMath.FnSame3DPoint(MyLine.EndPoint.X, MyLine.EndPoint.Y, MyLine.EndPoint.Z, MyEdgeLine.EndPoint.X, MyEdgeLine.EndPoint.Y, MyEdgeLine.EndPoint.Z) = 1 Then Return elem
                                        If oMath.FnSame3DPoint(MyLine.EndPoint.X, MyLine.EndPoint.Y, MyLine.EndPoint.Z, MyEdgeLine.StartPoint.X, MyEdgeLine.StartPoint.Y, MyEdgeLine.StartPoint.Z) = 1 And oMath.FnSame3DPoint(MyLine.StartPoint.X, MyLine.StartPoint.Y, MyLine.StartPoint.Z, MyEdgeLine.EndPoint.X, MyEdgeLine.EndPoint.Y, MyEdgeLine.EndPoint.Z) = 1 Then Return elem
                                    Next
                                End If
                            Next
                        Next


                    End If
                End If
            Next

            ' Nothing means no face on the current layer has this edge; errors are skipped
            ' silently here, with no message.
            Return Nothing

PROC_EXIT:
            Exit Function
PROC_ERR:
            Resume Next
        End Function

	End Class

End Namespace
