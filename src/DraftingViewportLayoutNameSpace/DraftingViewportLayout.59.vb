' Gathers object-snap candidates near the cursor in a drafting viewport and appends them to the
' caller's snapPoints array. GetSnapPoints picks the entity under the cursor with the pick box
' temporarily set to magnetRange. For the requested mode, or the whole mode list, it builds
' SnapPoint arrays according to the entity's type and merges them into a local array; solids,
' meshes and surfaces add face-vertex, edge-midpoint and hole candidates. Paths held in
' HidenEntitiesVertices are scanned next, and the local results are then appended to snapPoints.
' When CommandSplit is set, the same pass fills the Split fields (entity, point, edge and
' highlight segments) and stops the search once a candidate is found.
Imports System.Linq
Imports devDept.Geometry
Imports System.Runtime.InteropServices
Imports devDept.Eyeshot
Imports devDept.Eyeshot.Entities
Imports System.Drawing
Namespace DraftingViewportLayoutNameSpace
Partial Friend Class DraftingViewportLayout

    Inherits ViewportLayout

    ''' <summary>
    ''' snapPoints is ByRef and is extended in place rather than rebuilt, so candidates from earlier
    ''' calls stay in it. ObjectSnap is reused as the loop variable once the mode list is built.
    ''' CurrentPoint is read only by the Tangent cases and may be Nothing, which disables them.
    ''' mouseLoc drives picking and every projection of the cursor onto a plane. bCheckMouce turns
    ''' on the abort checks, which compare the live cursor with the position captured at entry.
    ''' </summary>
    Public Sub GetSnapPoints(ByVal ObjectSnap As objectSnapType, ByVal mouseLoc As System.Drawing.Point, ByVal CurrentPoint As Point3D, ByRef snapPoints() As DraftingViewportLayout.SnapPoint, ByVal bCheckMouce As Boolean)

        ' Any runtime error in the body jumps to err_Renamed, which reports it and resumes at the
        ' statement after the one that failed. A failure inside one branch therefore lets the rest
        ' of the collection run with whatever partial results exist, instead of ending the call.
        On Error GoTo err_Renamed

        ' iPickBox holds the caller's pick-box size. PickBoxSize is widened to magnetRange before
        ' the loop and restored right after the first GetEntityUnderMouseCursor call. As a result,
        ' a second pass of the loop picks with the normal size, not with magnetRange.
        Dim iPickBox As Integer = PickBoxSize

        Dim oSnapPt As SnapPoint = Nothing
        Dim i As Integer, j As Integer, Snaps() As SnapPoint = Nothing, snapModelPoint() As SnapPoint = Nothing
        ' dDelta is the tolerance handed to ConvertToSolid when a Surface is turned into a Solid
        ' for face snapping.
        Dim oPt3D As Point3D = Nothing, nIndex() As Integer, newBasePoint As Point3D, wPlane As Plane = Nothing, wBasePoint As Point3D, dDelta As Double = 0.001
        ' dMdistance starts at Double.MaxValue and is shared by every face, portion, hole and loop
        ' pass of one call. A solid vertex yields candidates only when it is closer to the
        ' projected cursor than every vertex examined before it.
        Dim k As Integer, nFace As Integer, nHole As Integer, mPt As Point3D, oPt As Point3D, mVertex As Point3D = Nothing, dMdistance As Double = Double.MaxValue, oLines() As LinearPath
        Dim oSolid As devDept.Eyeshot.Entities.Solid = Nothing
        Dim lPath As New devDept.Eyeshot.Entities.LinearPath(New Point3D() {}), x As Integer, y As Integer, dDistance As Double
        Dim ctr2Dx As Double, ctr2Dy As Double, dAngle As Double, radX As Double, radY As Double, oCo() As Double = Nothing, oTo() As Double = Nothing, oBe() As Double = Nothing
        Dim oCenter As Point3D = Nothing, oLine As devDept.Eyeshot.Entities.Entity = Nothing, tmpEntityIns As Boolean, nSnapMode As Integer, nV As Integer
        Dim oSnap() As objectSnapType, sArcVertice() As Double = Nothing, sArcAngle() As Double = Nothing, sArcBulge() As Double = Nothing
        Dim oSnapPtP As SnapPoint(), lastSnap As Integer = 0
        ' oPtM is the screen cursor position captured at entry when bCheckMouce is set. oPtR is
        ' re-read during long scans and compared against it.
        Dim oPtM As DraftingViewportLayout.point, oPtR As DraftingViewportLayout.point
        'Ricerca entità in mousePos
        If bCheckMouce Then GetCursorPos(oPtM)
        ' ricerca delle entità vicine al mouse per lo snap in base al tipo di oggetto scelto dall'utente e definizione della snap
        If ObjectSnap = objectSnapType.All Then
            ' The mode list is 1-based: slot 0 stays unused and every per-type loop runs from 1 to
            ' nSnapMode. With All, eight modes fill slots 1 to 8 in this fixed order, and Nearest
            ' becomes slot 9 when it is enabled. The order matters, because later cases read
            ' variables set by earlier ones; for example, the hole Nearest case uses the edge
            ' built by the Mid case that runs before it.
            nSnapMode = 8
            ReDim oSnap(nSnapMode)
            oSnap(1) = objectSnapType.EndPoint
            oSnap(2) = objectSnapType.Mid
            oSnap(3) = objectSnapType.Point
            oSnap(4) = objectSnapType.Center
            oSnap(5) = objectSnapType.Quad
            oSnap(6) = objectSnapType.Tangent
            oSnap(7) = objectSnapType.Intersection
            oSnap(8) = objectSnapType.Perpendicular
            If IsSnapNearestEnabled() Then
                nSnapMode += 1
                ReDim Preserve oSnap(nSnapMode)
                oSnap(nSnapMode) = objectSnapType.Nearest
            End If
        Else
            ' A single requested mode sits in slot 1, so each per-type loop below runs exactly
            ' once.
            nSnapMode = 1
            ReDim oSnap(nSnapMode)
            oSnap(nSnapMode) = ObjectSnap
        End If
        PickBoxSize = magnetRange
        ' snap sui punti
        Dim nChk As Integer = 0, oCurrentEntity As devDept.Eyeshot.Entities.Entity = Nothing, idEntity As Integer, bOldSelectable As Boolean
        ' The loop runs at most twice. When the first pass converted the hit into a Solid,
        ' oCurrentEntity holds that entity and nChk becomes 1. The second pass clears its
        ' Selectable flag only for the duration of the pick, so GetEntityUnderMouseCursor can
        ' return whatever lies behind it, and then restores the previous value. Every other
        ' outcome leaves the loop.
        Do
            If Not oCurrentEntity Is Nothing Then
                bOldSelectable = oCurrentEntity.Selectable
                oCurrentEntity.Selectable = False
            End If
            ' The result is an index into Entities; -1, or any index at or beyond Entities.Count,
            ' is treated as no hit and sends control to dSkipEntityPts.
            idEntity = GetEntityUnderMouseCursor(mouseLoc, True)
            PickBoxSize = iPickBox
            If Not oCurrentEntity Is Nothing Then
                oCurrentEntity.Selectable = bOldSelectable
                ' Clearing oCurrentEntity makes it describe only the current pass, so the test at
                ' the bottom of the loop sees a solid hit from this pass alone.
                oCurrentEntity = Nothing
            End If
            If idEntity <> -1 And idEntity < Entities.Count Then
                Dim oEnt As devDept.Eyeshot.Entities.Entity = Entities(idEntity)
                ' Hitting an unselectable entity ends the call at once. This happens before the
                ' hidden-entity paths are scanned and before anything is appended to snapPoints,
                ' so results from a previous pass are dropped too.
                If oEnt.Selectable = False Then Exit Sub
                ' A Point entity contributes only to the Point mode, with its first vertex as the
                ' candidate.
                If TypeOf oEnt Is devDept.Eyeshot.Entities.Point Then
                    Dim oPtl As devDept.Eyeshot.Entities.Point = oEnt
                    For i = 1 To nSnapMode
                        ObjectSnap = oSnap(i)
                        Snaps = Nothing
                        Select Case ObjectSnap
                            Case objectSnapType.Point
                                Snaps = New SnapPoint() {New SnapPoint(DirectCast(oPtl, devDept.Eyeshot.Entities.Point).Vertices(0), objectSnapType.Point)}
                        End Select
                        If Not Snaps Is Nothing Then
                            If Snaps.Length <> 0 Then
                                ' This append pattern recurs throughout the method. ReDim Preserve
                                ' to upper bound j - 1 + n grows the array from j to j + n
                                ' elements, and the new items are copied into indices j to j + n -
                                ' 1. With 3 existing snaps and 2 new ones, the upper bound becomes
                                ' 4 and the new snaps land at indices 3 and 4.
                                If snapModelPoint Is Nothing Then
                                    snapModelPoint = Snaps
                                Else
                                    j = snapModelPoint.Length
                                    ReDim Preserve snapModelPoint(j - 1 + Snaps.Length)
                                    For k = 1 To Snaps.Length
                                        snapModelPoint(j + k - 1) = Snaps(k - 1)
                                    Next
                                End If
                            End If
                        End If
                    Next
                ElseIf TypeOf oEnt Is devDept.Eyeshot.Entities.Line Then
                    Dim oLn As devDept.Eyeshot.Entities.Line = oEnt
                    For i = 1 To nSnapMode
                        ObjectSnap = oSnap(i)
                        Snaps = Nothing
                        Select Case ObjectSnap
                            Case objectSnapType.EndPoint
                                ' Both ends of the line are EndPoint candidates, start first.
                                Snaps = New SnapPoint() {New SnapPoint(DirectCast(oEnt, devDept.Eyeshot.Entities.Line).StartPoint, objectSnapType.EndPoint), New SnapPoint(DirectCast(oEnt, devDept.Eyeshot.Entities.Line).EndPoint, objectSnapType.EndPoint)}
                            Case objectSnapType.Mid
                                Snaps = New SnapPoint() {New SnapPoint(DirectCast(oEnt, devDept.Eyeshot.Entities.Line).MidPoint, objectSnapType.Mid)}
                                ' SnapLength stores the full line length on the midpoint
                                ' candidate, which is the only element of Snaps here.
                                Snaps(Snaps.Length - 1).SnapLength = DirectCast(oEnt, devDept.Eyeshot.Entities.Line).Length
                            Case objectSnapType.Intersection
                                ' Intersections are searched among the entities drawn inside a 30
                                ' by 30 pixel box centred on mouseLoc, from X - 15 and Y - 15. The
                                ' indices come from the back buffer of a clone of the first
                                ' viewport. FindIntersections is called only when the box yields
                                ' at least two indices.
                                Dim oPtV As Viewport = Viewports(0).Clone()
                                Dim nPtBox As New System.Drawing.Rectangle(mouseLoc.X - 15, mouseLoc.Y - 15, 30, 30)
                                nIndex = GetVisibleEntitiesFromBackBuffer1(oPtV, nPtBox, False)
                                If Not nIndex Is Nothing Then
                                    If nIndex.Length > 1 Then
                                        ' In split mode the hit line is recorded as
                                        ' SplitFirstEntity even before any intersection has been
                                        ' found.
                                        If CommandSplit Then SplitFirstEntity = oEnt
                                        Dim oSnapPunti() As SnapPoint = FindIntersections(oLn, nIndex)
                                        If Not oSnapPunti Is Nothing Then
                                            If oSnapPunti.Length <> 0 Then Snaps = oSnapPunti
                                        End If
                                    End If
                                End If
                            Case objectSnapType.Perpendicular
                                ' The Perpendicular foot is computed from the last entry of
                                ' points, so this mode yields nothing while points is empty.
                                If points.Count > 0 Then
                                    Dim oSnapPerp As SnapPoint() = FindPerpendiculars(points(points.Count - 1), oLn, objectSnapType.Perpendicular)
                                    If Not oSnapPerp Is Nothing Then
                                        If oSnapPerp.Length <> 0 Then Snaps = oSnapPerp
                                    End If
                                End If
                            Case objectSnapType.Nearest
                                ' The cursor is projected onto mPlane into oPt3D, and
                                ' FindPerpendiculars in Nearest mode gives the candidate on the
                                ' line for that point.
                                ScreenToPlane(mouseLoc, mPlane, oPt3D)
                                Dim nSnapLine() As SnapPoint = FindPerpendiculars(oPt3D, oLn, objectSnapType.Nearest)
                                If Not nSnapLine Is Nothing Then
                                    If nSnapLine.Length <> 0 Then
                                        Snaps = nSnapLine
                                        Snaps(Snaps.Length - 1).SnapLength = DirectCast(oEnt, devDept.Eyeshot.Entities.Line).Length
                                        ' In split mode the candidate becomes SplitPoint, and
                                        ' SplitLineSeg and SplitLineColor are reset to a single
                                        ' entry: the whole line in SplitColor.
                                        If CommandSplit Then
                                            SplitFirstEntity = oEnt
                                            SplitPoint = New Point3D(Snaps(0).X, Snaps(0).Y, Snaps(0).Z)
                                            ReDim SplitLineSeg(0), SplitLineColor(0)
                                            SplitLineSeg(0) = LineToSegment(oLn.StartPoint, oLn.EndPoint)
                                            SplitLineColor(0) = SplitColor
                                        End If
                                    End If
                                End If
                        End Select
                        If Not Snaps Is Nothing Then
                            If Snaps.Length <> 0 Then
                                If snapModelPoint Is Nothing Then
                                    snapModelPoint = Snaps
                                Else
                                    j = snapModelPoint.Length
                                    ReDim Preserve snapModelPoint(j - 1 + Snaps.Length)
                                    For k = 1 To Snaps.Length
                                        snapModelPoint(j + k - 1) = Snaps(k - 1)
                                    Next
                                End If
                            End If
                            ' In split mode the first mode that sets Snaps ends the entity search
                            ' and jumps to the hidden-entity scan, so the remaining modes are not
                            ' tried.
                            If CommandSplit Then GoTo dSkipSnap
                        End If
                    Next
                ElseIf TypeOf oEnt Is devDept.Eyeshot.Entities.LinearPath Then
                    Dim oPline As devDept.Eyeshot.Entities.LinearPath = oEnt
                    ' snapList is cleared for every mode, so each mode's array holds only its own
                    ' candidates.
                    Dim snapList As New List(Of SnapPoint)
                    For i = 1 To nSnapMode
                        ObjectSnap = oSnap(i)
                        Snaps = Nothing
                        snapList.Clear()
                        Select Case ObjectSnap
                            Case objectSnapType.EndPoint
                                ' Every polyline vertex is an EndPoint candidate. The loop reuses
                                ' oPt3D as its variable, so afterwards oPt3D holds the last
                                ' vertex.
                                For Each oPt3D In oPline.Vertices
                                    snapList.Add(New SnapPoint(oPt3D, objectSnapType.EndPoint))
                                Next
                                Snaps = snapList.ToArray
                            Case objectSnapType.Mid
                                ' Midpoints come from consecutive vertex pairs, with no closing
                                ' edge. Four vertices give 3 midpoints; a path with one vertex
                                ' gives none.
                                For x = 1 To oPline.Vertices.Count() - 1
                                    oLine = New devDept.Eyeshot.Entities.Line(oPline.Vertices(x - 1), oPline.Vertices(x))
                                    snapList.Add(New SnapPoint(DirectCast(oLine, devDept.Eyeshot.Entities.Line).MidPoint, objectSnapType.Mid))
                                Next
                                Snaps = snapList.ToArray
                            Case objectSnapType.Perpendicular
                                ' Each segment contributes at most one foot: the first element
                                ' FindPerpendiculars returns for it.
                                For x = 1 To oPline.Vertices.Count() - 1
                                    oLine = New devDept.Eyeshot.Entities.Line(oPline.Vertices(x - 1), oPline.Vertices(x))
                                    If points.Count > 0 Then
                                        Dim oSnapPerp As SnapPoint() = FindPerpendiculars(points(points.Count - 1), DirectCast(oLine, devDept.Eyeshot.Entities.Line), objectSnapType.Perpendicular)
                                        If Not oSnapPerp Is Nothing Then
                                            If oSnapPerp.Length <> 0 Then snapList.Add(oSnapPerp(0))
                                        End If
                                    End If
                                Next
                                Snaps = snapList.ToArray
                            Case objectSnapType.Intersection
                                Dim oPtV As Viewport = Viewports(0).Clone()
                                Dim nPtBox As New System.Drawing.Rectangle(mouseLoc.X - 15, mouseLoc.Y - 15, 30, 30), oLn As devDept.Eyeshot.Entities.Line = Nothing
                                nIndex = GetVisibleEntitiesFromBackBuffer1(oPtV, nPtBox, False)
                                If Not nIndex Is Nothing Then
                                    If nIndex.Length > 1 Then
                                        ' Segments are tested in order, and Snaps keeps the result
                                        ' of the latest segment that produced intersections. In
                                        ' split mode the first such segment ends the scan.
                                        For x = 1 To oPline.Vertices.Count() - 1
                                            oLn = New devDept.Eyeshot.Entities.Line(oPline.Vertices(x - 1), oPline.Vertices(x))
                                            Dim oSnapPunti() As SnapPoint = FindIntersections(oLn, nIndex)
                                            If Not oSnapPunti Is Nothing Then
                                                If oSnapPunti.Length <> 0 Then
                                                    Snaps = oSnapPunti
                                                    ' SplitPolylineEdge1 stores x, the 1-based index of
                                                    ' the segment that ends at vertex x. Highlight
                                                    ' entries for every edge are then written starting
                                                    ' at nV, the current last index of SplitLineSeg.
                                                    ' With nV = 0 and 4 vertices, both arrays are
                                                    ' resized to upper bound 2, and edges 1 to 3 fill
                                                    ' slots 0 to 2.
                                                    If CommandSplit Then
                                                        SplitPolylineEdge1 = x
                                                        SplitFirstEntity = oEnt
                                                        SplitPoint = New Point3D(Snaps(0).X, Snaps(0).Y, Snaps(0).Z)
                                                        nV = SplitLineSeg.Length - 1
                                                        ReDim Preserve SplitLineSeg(nV + oPline.Vertices.Count() - 2)
                                                        ReDim Preserve SplitLineColor(nV + oPline.Vertices.Count() - 2)
                                                        For j = 1 To oPline.Vertices.Count() - 1
                                                            oLn = New devDept.Eyeshot.Entities.Line(oPline.Vertices(j - 1), oPline.Vertices(j))
                                                            SplitLineSeg(nV + j - 1) = LineToSegment(oLn.StartPoint, oLn.EndPoint)
                                                            SplitLineColor(nV + j - 1) = SplitColor
                                                        Next
                                                        Exit For
                                                    End If
                                                End If
                                            End If
                                        Next
                                    End If
                                End If
                            Case objectSnapType.Nearest
                                Dim oLn As devDept.Eyeshot.Entities.Line = Nothing
                                ' dNearest keeps the smallest cursor distance seen so far. Outside
                                ' split mode, a segment whose foot is not strictly closer is
                                ' skipped; with feet at distances 5, 2 and 7, Snaps ends up
                                ' holding the second segment's result. In split mode no segment is
                                ' skipped, and the loop stops at the first segment that
                                ' IsCloserToModelVertex accepts, which becomes the split edge.
                                Dim dNearest As Double = Double.MaxValue
                                ScreenToPlane(mouseLoc, mPlane, oPt3D)
                                For x = 1 To oPline.Vertices.Count() - 1
                                    oLn = New devDept.Eyeshot.Entities.Line(oPline.Vertices(x - 1), oPline.Vertices(x))
                                    Dim nSnapLine() As SnapPoint = FindPerpendiculars(oPt3D, oLn, objectSnapType.Nearest)
                                    If Not nSnapLine Is Nothing Then
                                        If nSnapLine.Length <> 0 Then
                                            ' The distance is taken from the first returned
                                            ' candidate to the cursor point projected on mPlane.
                                            dDistance = New Point3D(nSnapLine(0).X, nSnapLine(0).Y, nSnapLine(0).Z).DistanceTo(oPt3D)
                                            If Not CommandSplit And dDistance >= dNearest Then Continue For
                                            dNearest = dDistance
                                            Snaps = nSnapLine

                                            ' Outside split mode the IsCloserToModelVertex result
                                            ' changes nothing here: Snaps is kept either way.
                                            If IsCloserToModelVertex(Snaps, oSnapPt) Then
                                                If CommandSplit Then
                                                    SplitPolylineEdge1 = x
                                                    SplitFirstEntity = oEnt
                                                    SplitPoint = New Point3D(Snaps(0).X, Snaps(0).Y, Snaps(0).Z)
                                                    ReDim SplitLineSeg(0), SplitLineColor(0)
                                                    SplitLineSeg(0) = LineToSegment(oLn.StartPoint, oLn.EndPoint)
                                                    SplitLineColor(0) = SplitColor
                                                    Exit For
                                                End If
                                            End If
                                        End If
                                    End If
                                Next
                        End Select
                        If Not Snaps Is Nothing Then
                            If Snaps.Length <> 0 Then
                                If snapModelPoint Is Nothing Then
                                    snapModelPoint = Snaps
                                Else
                                    j = snapModelPoint.Length
                                    ReDim Preserve snapModelPoint(j - 1 + Snaps.Length)
                                    For k = 1 To Snaps.Length
                                        snapModelPoint(j + k - 1) = Snaps(k - 1)
                                    Next
                                End If
                            End If
                            If CommandSplit Then GoTo dSkipSnap
                        End If
                    Next
                ElseIf TypeOf oEnt Is devDept.Eyeshot.Entities.Arc Then
                    Dim oarc As devDept.Eyeshot.Entities.Arc
                    Dim dCircleRadius As Double
                    ' The arc is cloned, and its start, end and centre are mapped to working-plane
                    ' coordinates. The split-mode vertex generation below uses those mapped
                    ' points.
                    oarc = oEnt.Clone
                    Dim pStart As Point3D = GetWorkingPlanePoint(oarc.StartPoint)
                    Dim pEnd As Point3D = GetWorkingPlanePoint(oarc.EndPoint)
                    Dim pCenter As Point3D = GetWorkingPlanePoint(oarc.Center)
                    dCircleRadius = oarc.Radius
                    For i = 1 To nSnapMode
                        ObjectSnap = oSnap(i)
                        Snaps = Nothing
                        Select Case ObjectSnap
                            Case objectSnapType.Intersection
                                Dim oPtV As Viewport = Viewports(0).Clone()
                                Dim nPtBox As New System.Drawing.Rectangle(mouseLoc.X - 15, mouseLoc.Y - 15, 30, 30)
                                nIndex = GetVisibleEntitiesFromBackBuffer1(oPtV, nPtBox, False)
                                If Not nIndex Is Nothing Then
                                    If nIndex.Length > 1 Then
                                        If CommandSplit Then SplitFirstEntity = oEnt
                                        ' The arc passes its start and end points and gives its
                                        ' radius for both radius arguments. Full circles pass
                                        ' Nothing for the ends, and ellipses pass two different
                                        ' radii.
                                        Dim oSnapPunti() As SnapPoint = FindIntersections(oarc.StartPoint, oarc.EndPoint, oarc.Center, oarc.Radius, oarc.Radius, nIndex)
                                        If Not oSnapPunti Is Nothing Then
                                            If oSnapPunti.Length <> 0 Then Snaps = oSnapPunti
                                        End If
                                    End If
                                End If
                            Case objectSnapType.EndPoint
                                Snaps = New SnapPoint() {New SnapPoint(oarc.StartPoint, objectSnapType.EndPoint), New SnapPoint(oarc.EndPoint, objectSnapType.EndPoint)}
                            Case objectSnapType.Mid
                                Snaps = New SnapPoint() {New SnapPoint(oarc.MidPoint, objectSnapType.Mid)}
                            Case objectSnapType.Center
                                Snaps = New SnapPoint() {New SnapPoint(DirectCast(oEnt, devDept.Eyeshot.Entities.Arc).Center, objectSnapType.Center)}
                            Case objectSnapType.Tangent
                                ' Tangent needs CurrentPoint. Only its X and Y are copied, so the
                                ' new point keeps its default Z, and the radius is narrowed to
                                ' Single for FindTangents. When FindTangents returns True, both
                                ' pt1 and pt2 become candidates.
                                If Not CurrentPoint Is Nothing Then
                                    Dim ptAux As New Point3D, pt1 As New Point3D, pt2 As New Point3D
                                    ptAux.X = CurrentPoint.X : ptAux.Y = CurrentPoint.Y
                                    If FindTangents(DirectCast(oEnt, devDept.Eyeshot.Entities.Arc).Center, CSng(DirectCast(oEnt, devDept.Eyeshot.Entities.Arc).Radius), ptAux, pt1, pt2) = True Then
                                        ReDim Snaps(1)
                                        Snaps(0) = New SnapPoint(pt1, objectSnapType.Tangent)
                                        Snaps(1) = New SnapPoint(pt2, objectSnapType.Tangent)
                                    End If
                                End If
                            Case objectSnapType.Nearest
                                ScreenToPlane(mouseLoc, mPlane, oPt3D)
                                ' Nearest is computed in working-plane coordinates.
                                ' LineInclination fills dAngle from the projected cursor and the
                                ' centre. PolarPoint takes the centre, the arc radius and dAngle,
                                ' and its output coordinates are mapped back through
                                ' GetRealPlanePoint. The candidate is kept only when
                                ' IsCloserToModelVertex accepts it; otherwise Snaps is cleared and
                                ' this mode adds nothing.
                                Dim oArcCenter As Point3D = GetWorkingPlanePoint(oarc.Center)
                                Dim oPtWP As Point3D = GetWorkingPlanePoint(oPt3D)
                                oMath.LineInclination(oPtWP.X, oPtWP.Y, oArcCenter.X, oArcCenter.Y, dAngle)
                                oMath.PolarPoint(oArcCenter.X, oArcCenter.Y, oarc.Radius, dAngle, ctr2Dx, ctr2Dy)
                                oPtWP = GetRealPlanePoint(New Point3D(ctr2Dx, ctr2Dy, 0))
                                Snaps = New SnapPoint() {New SnapPoint(oPtWP, objectSnapType.Nearest)}
                                If IsCloserToModelVertex(Snaps, oSnapPt) Then
                                    If CommandSplit Then
                                        SplitFirstEntity = oEnt
                                        SplitPoint = New Point3D(Snaps(0).X, Snaps(0).Y, Snaps(0).Z)
                                        ' In split mode GetArcVertices builds vertex arrays from
                                        ' the working-plane start, end and centre. Each highlight
                                        ' segment joins the points built from sArcVertice,
                                        ' sArcAngle and sArcBulge at indices j and j + 1, both
                                        ' mapped through GetRealPlanePoint, for j from 1 to
                                        ' UboundDblX(sArcVertice) - 2. The two Split arrays get
                                        ' upper bound UboundDblX(sArcVertice) - 1.
                                        oMath.GetArcVertices(pStart.X, pStart.Y, pEnd.X, pEnd.Y, pCenter.X, pCenter.Y, nVert, sArcVertice, sArcAngle, sArcBulge, True)
                                        ReDim SplitLineSeg(UboundDblX(sArcVertice) - 1), SplitLineColor(UboundDblX(sArcVertice) - 1)
                                        For j = 1 To UboundDblX(sArcVertice) - 2
                                            SplitLineSeg(j - 1) = LineToSegment(GetRealPlanePoint(New Point3D(sArcVertice(j), sArcAngle(j), sArcBulge(j))), GetRealPlanePoint(New Point3D(sArcVertice(j + 1), sArcAngle(j + 1), sArcBulge(j + 1))))
                                            SplitLineColor(j - 1) = SplitColor
                                        Next
                                    End If
                                Else
                                    Snaps = Nothing
                                End If
                        End Select
                        If Not Snaps Is Nothing Then
                            If Snaps.Length <> 0 Then
                                ' ArcRadius is stamped on every candidate the arc produced,
                                ' whatever its mode, before the merge.
                                For j = 1 To Snaps.Length
                                    Snaps(j - 1).ArcRadius = dCircleRadius
                                Next

                                If snapModelPoint Is Nothing Then
                                    snapModelPoint = Snaps
                                Else
                                    j = snapModelPoint.Length
                                    ReDim Preserve snapModelPoint(j - 1 + Snaps.Length)
                                    For k = 1 To Snaps.Length
                                        snapModelPoint(j + k - 1) = Snaps(k - 1)
                                    Next
                                End If
                            End If
                            If CommandSplit Then GoTo dSkipSnap
                        End If
                    Next
                ElseIf TypeOf oEnt Is devDept.Eyeshot.Entities.Circle Then
                    Dim oCircle As devDept.Eyeshot.Entities.Circle
                    oCircle = oEnt
                    Dim pCircStart As Point3D = GetWorkingPlanePoint(oCircle.StartPoint)
                    Dim pCircEnd As Point3D = GetWorkingPlanePoint(oCircle.EndPoint)
                    Dim pCircCenter As Point3D = GetWorkingPlanePoint(oCircle.Center)
                    Dim dCircleRadius As Double = oCircle.Radius
                    For i = 1 To nSnapMode
                        ObjectSnap = oSnap(i)
                        Snaps = Nothing
                        Select Case ObjectSnap
                            Case objectSnapType.Intersection
                                Dim oPtV As Viewport = Viewports(0).Clone()
                                Dim nPtBox As New System.Drawing.Rectangle(mouseLoc.X - 15, mouseLoc.Y - 15, 30, 30)
                                nIndex = GetVisibleEntitiesFromBackBuffer1(oPtV, nPtBox, False)
                                If Not nIndex Is Nothing Then
                                    If nIndex.Length > 1 Then
                                        If CommandSplit Then SplitFirstEntity = oEnt
                                        ' A full circle passes Nothing for both ends and gives its
                                        ' radius for both radius arguments.
                                        Dim oSnapPunti() As SnapPoint = FindIntersections(Nothing, Nothing, oCircle.Center, oCircle.Radius, oCircle.Radius, nIndex)
                                        If Not oSnapPunti Is Nothing Then
                                            If oSnapPunti.Length <> 0 Then Snaps = oSnapPunti
                                        End If
                                    End If
                                End If
                            Case objectSnapType.EndPoint
                                ' For circles, EndPoint also collects the start and end of every
                                ' Line among the entities drawn in the 30 by 30 pixel box around
                                ' the cursor. The circle's own EndPoint comes first, so with two
                                ' such lines the result holds 1 + 4 = 5 candidates.
                                Dim snapLine() As SnapPoint = Nothing
                                Snaps = New SnapPoint() {New SnapPoint(oCircle.EndPoint, objectSnapType.EndPoint)}
                                snapLine = Snaps
                                Dim oPtV As Viewport = Viewports(0).Clone()
                                Dim nPtBox As New System.Drawing.Rectangle(mouseLoc.X - 15, mouseLoc.Y - 15, 30, 30)
                                nIndex = GetVisibleEntitiesFromBackBuffer1(oPtV, nPtBox, False)
                                If Not nIndex Is Nothing Then
                                    For k = 0 To nIndex.Length() - 1
                                        Dim Line As devDept.Eyeshot.Entities.Entity = Entities(nIndex(k))
                                        If TypeOf Line Is devDept.Eyeshot.Entities.Line Then
                                            Dim lineR As devDept.Eyeshot.Entities.Line = Line
                                            Snaps = New SnapPoint() {New SnapPoint(lineR.StartPoint, objectSnapType.EndPoint), New SnapPoint(lineR.EndPoint, objectSnapType.EndPoint)}
                                            If Not Snaps Is Nothing Then
                                                If Snaps.Length <> 0 Then
                                                    If snapLine Is Nothing Then
                                                        snapLine = Snaps
                                                    Else
                                                        j = snapLine.Length
                                                        ReDim Preserve snapLine(j - 1 + Snaps.Length)
                                                        For m = 1 To Snaps.Length
                                                            snapLine(j + m - 1) = Snaps(m - 1)
                                                        Next
                                                    End If
                                                End If
                                            End If
                                        End If
                                    Next
                                End If
                                Snaps = snapLine
                            Case objectSnapType.Mid
                                ' The Mid candidate is the point at the middle of the circle's
                                ' parameter domain.
                                Snaps = New SnapPoint() {New SnapPoint(oCircle.PointAt(oCircle.Domain.Mid), objectSnapType.Mid)}
                            Case objectSnapType.Center
                                Snaps = New SnapPoint() {New SnapPoint(oCircle.Center, objectSnapType.Center)}
                            ' The four quadrant points lie one radius above, right of, below and
                            ' left of the centre. They are built from the centre's X and Y only.
                            Case objectSnapType.Quad
                                Dim pQuad1 As New Point3D(oCircle.Center.X, oCircle.Center.Y + oCircle.Radius)
                                Dim pQuad2 As New Point3D(oCircle.Center.X + oCircle.Radius, oCircle.Center.Y)
                                Dim pQuad3 As New Point3D(oCircle.Center.X, oCircle.Center.Y - oCircle.Radius)
                                Dim pQuad4 As New Point3D(oCircle.Center.X - oCircle.Radius, oCircle.Center.Y)
                                Snaps = New SnapPoint() {New SnapPoint(pQuad1, objectSnapType.Quad), New SnapPoint(pQuad2, objectSnapType.Quad), New SnapPoint(pQuad3, objectSnapType.Quad), New SnapPoint(pQuad4, objectSnapType.Quad)}
                            Case objectSnapType.Tangent
                                If Not CurrentPoint Is Nothing Then
                                    Dim ptAux As New Point3D, pt1 As New Point3D, pt2 As New Point3D
                                    ptAux.X = CurrentPoint.X : ptAux.Y = CurrentPoint.Y
                                    If FindTangents(oCircle.Center, CSng(oCircle.Radius), ptAux, pt1, pt2) = True Then
                                        ReDim Snaps(1)
                                        Snaps(0) = New SnapPoint(pt1, objectSnapType.Tangent)
                                        Snaps(1) = New SnapPoint(pt2, objectSnapType.Tangent)
                                    End If
                                End If
                            Case objectSnapType.Nearest
                                ScreenToPlane(mouseLoc, mPlane, oPt3D)
                                Dim oCircleCenter As Point3D = GetWorkingPlanePoint(oCircle.Center)
                                Dim oPtWP As Point3D = GetWorkingPlanePoint(oPt3D)
                                oMath.LineInclination(oPtWP.X, oPtWP.Y, oCircleCenter.X, oCircleCenter.Y, dAngle)
                                oMath.PolarPoint(oCircleCenter.X, oCircleCenter.Y, oCircle.Radius, dAngle, ctr2Dx, ctr2Dy)
                                oPtWP = GetRealPlanePoint(New Point3D(ctr2Dx, ctr2Dy, 0))
                                Snaps = New SnapPoint() {New SnapPoint(oPtWP, objectSnapType.Nearest)}
                                ' This works like arc Nearest. A candidate that
                                ' IsCloserToModelVertex rejects is dropped, and in split mode the
                                ' highlight segments come from GetCircleVertices applied to the
                                ' working-plane centre and the radius.
                                If IsCloserToModelVertex(Snaps, oSnapPt) Then
                                    If CommandSplit Then
                                        SplitFirstEntity = oEnt
                                        SplitPoint = New Point3D(Snaps(0).X, Snaps(0).Y, Snaps(0).Z)
                                        oMath.GetCircleVertices(pCircCenter.X, pCircCenter.Y, dCircleRadius, nVert, sArcVertice, sArcAngle, sArcBulge)
                                        ReDim SplitLineSeg(UboundDblX(sArcVertice) - 1), SplitLineColor(UboundDblX(sArcVertice) - 1)
                                        For j = 1 To UboundDblX(sArcVertice) - 2
                                            SplitLineSeg(j - 1) = LineToSegment(GetRealPlanePoint(New Point3D(sArcVertice(j), sArcAngle(j), sArcBulge(j))), GetRealPlanePoint(New Point3D(sArcVertice(j + 1), sArcAngle(j + 1), sArcBulge(j + 1))))
                                            SplitLineColor(j - 1) = SplitColor
                                        Next
                                    End If
                                Else
                                    Snaps = Nothing
                                End If
                        End Select
                        If Not Snaps Is Nothing Then
                            If Snaps.Length <> 0 Then
                                For j = 1 To Snaps.Length
                                    Snaps(j - 1).ArcRadius = dCircleRadius
                                Next
                                If snapModelPoint Is Nothing Then
                                    snapModelPoint = Snaps
                                Else
                                    j = snapModelPoint.Length
                                    ReDim Preserve snapModelPoint(j - 1 + Snaps.Length)
                                    For k = 1 To Snaps.Length
                                        snapModelPoint(j + k - 1) = Snaps(k - 1)
                                    Next
                                End If
                            End If
                            If CommandSplit Then GoTo dSkipSnap
                        End If
                    Next
                ElseIf TypeOf oEnt Is devDept.Eyeshot.Entities.Curve Then
                    ' Generic curves offer their start and end points as EndPoint candidates.
                    ' Their Mid candidate is PointAt(0.5), whereas circles and ellipses use
                    ' Domain.Mid.
                    Dim Curve As devDept.Eyeshot.Entities.Curve = oEnt
                    For i = 1 To nSnapMode
                        ObjectSnap = oSnap(i)
                        Snaps = Nothing
                        Select Case ObjectSnap
                            Case objectSnapType.EndPoint
                                Snaps = New SnapPoint() {New SnapPoint(Curve.StartPoint, objectSnapType.EndPoint), New SnapPoint(Curve.EndPoint, objectSnapType.EndPoint)}
                            Case objectSnapType.Mid
                                Snaps = New SnapPoint() {New SnapPoint(Curve.PointAt(0.5), objectSnapType.Mid)}
                        End Select
                        If Not Snaps Is Nothing Then
                            If Snaps.Length <> 0 Then
                                If snapModelPoint Is Nothing Then
                                    snapModelPoint = Snaps
                                Else
                                    j = snapModelPoint.Length
                                    ReDim Preserve snapModelPoint(j - 1 + Snaps.Length)
                                    For k = 1 To Snaps.Length
                                        snapModelPoint(j + k - 1) = Snaps(k - 1)
                                    Next
                                End If
                            End If
                        End If
                    Next
                ElseIf TypeOf oEnt Is devDept.Eyeshot.Entities.EllipticalArc Then
                    ' Elliptical arcs offer their start and end points and a centre read through
                    ' the Ellipse type. Nothing here stops the search in split mode.
                    Dim oarc As devDept.Eyeshot.Entities.EllipticalArc = oEnt
                    For i = 1 To nSnapMode
                        ObjectSnap = oSnap(i)
                        Snaps = Nothing
                        Select Case ObjectSnap
                            Case objectSnapType.EndPoint
                                Snaps = New SnapPoint() {New SnapPoint(oarc.StartPoint, objectSnapType.EndPoint), New SnapPoint(oarc.EndPoint, objectSnapType.EndPoint)}
                            Case objectSnapType.Center
                                Snaps = New SnapPoint() {New SnapPoint(DirectCast(oEnt, devDept.Eyeshot.Entities.Ellipse).Center, objectSnapType.Center)}
                        End Select
                        If Not Snaps Is Nothing Then
                            If Snaps.Length <> 0 Then
                                If snapModelPoint Is Nothing Then
                                    snapModelPoint = Snaps
                                Else
                                    j = snapModelPoint.Length
                                    ReDim Preserve snapModelPoint(j - 1 + Snaps.Length)
                                    For k = 1 To Snaps.Length
                                        snapModelPoint(j + k - 1) = Snaps(k - 1)
                                    Next
                                End If
                            End If
                        End If
                    Next
                ElseIf TypeOf oEnt Is devDept.Eyeshot.Entities.CompositeCurve Then
                    ' Composite curves offer their start and end points and PointAt(0.5) as the
                    ' Mid candidate.
                    Dim oarc As devDept.Eyeshot.Entities.CompositeCurve = oEnt
                    For i = 1 To nSnapMode
                        ObjectSnap = oSnap(i)
                        Snaps = Nothing
                        Select Case ObjectSnap
                            Case objectSnapType.EndPoint
                                Snaps = New SnapPoint() {New SnapPoint(oarc.StartPoint, objectSnapType.EndPoint), New SnapPoint(oarc.EndPoint, objectSnapType.EndPoint)}
                            Case objectSnapType.Mid
                                Snaps = New SnapPoint() {New SnapPoint(oarc.PointAt(0.5), objectSnapType.Mid)}
                        End Select
                        If Not Snaps Is Nothing Then
                            If Snaps.Length <> 0 Then
                                If snapModelPoint Is Nothing Then
                                    snapModelPoint = Snaps
                                Else
                                    j = snapModelPoint.Length
                                    ReDim Preserve snapModelPoint(j - 1 + Snaps.Length)
                                    For k = 1 To Snaps.Length
                                        snapModelPoint(j + k - 1) = Snaps(k - 1)
                                    Next
                                End If
                            End If
                        End If
                    Next
                ElseIf TypeOf oEnt Is devDept.Eyeshot.Entities.Ellipse Then
                    ' Ellipse intersections pass Nothing for the ends, with RadiusX and RadiusY as
                    ' the two radii. EndPoint gives the single EndPoint, and Mid gives the point
                    ' at the middle of the domain.
                    Dim oellip As devDept.Eyeshot.Entities.Ellipse = oEnt
                    For i = 1 To nSnapMode
                        ObjectSnap = oSnap(i)
                        Snaps = Nothing
                        Select Case ObjectSnap
                            Case objectSnapType.Intersection
                                Dim oPtV As Viewport = Viewports(0).Clone()
                                Dim nPtBox As New System.Drawing.Rectangle(mouseLoc.X - 15, mouseLoc.Y - 15, 30, 30)
                                nIndex = GetVisibleEntitiesFromBackBuffer1(oPtV, nPtBox, False)
                                If Not nIndex Is Nothing Then
                                    If nIndex.Length > 1 Then
                                        If CommandSplit Then SplitFirstEntity = oEnt
                                        Dim oSnapPunti() As SnapPoint = FindIntersections(Nothing, Nothing, DirectCast(oEnt, devDept.Eyeshot.Entities.Ellipse).Center, DirectCast(oEnt, devDept.Eyeshot.Entities.Ellipse).RadiusX, DirectCast(oEnt, devDept.Eyeshot.Entities.Ellipse).RadiusY, nIndex)
                                        If Not oSnapPunti Is Nothing Then
                                            If oSnapPunti.Length <> 0 Then Snaps = oSnapPunti
                                        End If
                                    End If
                                End If
                            Case objectSnapType.EndPoint
                                Snaps = New SnapPoint() {New SnapPoint(oellip.EndPoint, objectSnapType.EndPoint)}
                            Case objectSnapType.Mid
                                Snaps = New SnapPoint() {New SnapPoint(oellip.PointAt(oellip.Domain.Mid), objectSnapType.Mid)}
                            Case objectSnapType.Center
                                Snaps = New SnapPoint() {New SnapPoint(DirectCast(oEnt, devDept.Eyeshot.Entities.Ellipse).Center, objectSnapType.Center)}
                        End Select
                        If Not Snaps Is Nothing Then
                            If Snaps.Length <> 0 Then
                                If snapModelPoint Is Nothing Then
                                    snapModelPoint = Snaps
                                Else
                                    j = snapModelPoint.Length
                                    ReDim Preserve snapModelPoint(j - 1 + Snaps.Length)
                                    For k = 1 To Snaps.Length
                                        snapModelPoint(j + k - 1) = Snaps(k - 1)
                                    Next
                                End If
                            End If
                        End If
                    Next
                Else
                    Dim oLn As devDept.Eyeshot.Entities.Line
                    ' Any other entity type is handled through its faces. The cursor is first
                    ' projected onto mPlane, and nothing is done if that projection gives no
                    ' point. Solids are used directly, meshes and surfaces are converted to a
                    ' Solid (surfaces with tolerance dDelta), and any other type leaves oSolid
                    ' Nothing and adds no candidates.
                    ScreenToPlane(mouseLoc, mPlane, mPt)
                    If Not (mPt Is Nothing) Then
                        oSolid = Nothing
                        If TypeOf oEnt Is devDept.Eyeshot.Entities.Solid Then
                            oSolid = oEnt
                        ElseIf TypeOf oEnt Is devDept.Eyeshot.Entities.Mesh Then
                            oSolid = DirectCast(oEnt, devDept.Eyeshot.Entities.Mesh).ConvertToSolid
                        ElseIf TypeOf oEnt Is devDept.Eyeshot.Entities.Surface Then
                            oSolid = DirectCast(oEnt, devDept.Eyeshot.Entities.Surface).ConvertToSolid(dDelta, 0)
                        ElseIf TypeOf oEnt Is devDept.Eyeshot.Entities.PlanarSurface Then
                            oSolid = DirectCast(oEnt, devDept.Eyeshot.Entities.Surface).ConvertToSolid(dDelta, 0)
                        End If
                        If Not (oSolid Is Nothing) Then
                            ' Portions are scanned one at a time. When bCheckMouce is set, the
                            ' scan stops if the middle button is down or if the cursor has moved
                            ' more than 3 pixels on either axis from its position at entry; the
                            ' remaining portions are then abandoned.
                            For Each SolPort As devDept.Eyeshot.Entities.Solid.Portion In oSolid.Portions
                                If bCheckMouce Then
                                    If IsButtonDownMiddle() = True Then
                                        Exit For
                                    End If
                                    GetCursorPos(oPtR)
                                    If Math.Abs(oPtR.x - oPtM.x) > 3 Or Math.Abs(oPtR.y - oPtM.y) > 3 Then Exit For
                                End If
                                For nFace = 0 To SolPort.Faces.Length - 1
                                    ' Without bSnap3D, only faces whose plane equation equals
                                    ' mPlane's are used, with the cursor projected on mPlane. With
                                    ' bSnap3D, the cursor is projected onto each face's own plane,
                                    ' so faces at any angle can snap.
                                    If Not bSnap3D Then
                                        ScreenToPlane(mouseLoc, mPlane, mPt)
                                        If SolPort.GetFacePlane(nFace) <> mPlane.Equation Then
                                            Continue For
                                        End If
                                    Else
                                        ScreenToPlane(mouseLoc, SolPort.GetFacePlane(nFace), mPt)
                                    End If
                                    newBasePoint = Nothing
                                    ' GetFace fills outLp with the outer boundary and inLp with
                                    ' the holes of face nFace.
                                    Dim outLp As devDept.Eyeshot.Entities.LinearPath = Nothing, inLp() As devDept.Eyeshot.Entities.LinearPath = New devDept.Eyeshot.Entities.LinearPath(0) {}
                                    SolPort.GetFace(nFace, outLp, inLp)
                                    If Not outLp Is Nothing Then
                                        ' An outer vertex is used only when it is closer than
                                        ' every vertex seen earlier. oLn is then set to the edge
                                        ' leaving that vertex, wrapping from the last vertex back
                                        ' to the first; with 4 vertices, vertex 3 pairs with
                                        ' vertex 0.
                                        For x = 0 To outLp.Vertices.Length - 1
                                            dDistance = outLp.Vertices(x).DistanceTo(mPt)
                                            If dMdistance > dDistance Then
                                                If x = outLp.Vertices.Length - 1 Then
                                                    oLn = New devDept.Eyeshot.Entities.Line(outLp.Vertices(x), outLp.Vertices(0))
                                                Else
                                                    oLn = New devDept.Eyeshot.Entities.Line(outLp.Vertices(x), outLp.Vertices(x + 1))
                                                End If
                                                dMdistance = dDistance
                                                mVertex = outLp.Vertices(x)
                                                ' Modes are tried in slot order. Once
                                                ' IsCloserToModelVertex accepts a merged array, the
                                                ' remaining modes for this vertex are skipped. In
                                                ' split mode a Nearest hit records the edge and
                                                ' jumps straight to the hidden-entity scan.
                                                If Not mVertex Is Nothing Then
                                                    For i = 1 To nSnapMode
                                                        ObjectSnap = oSnap(i)
                                                        Snaps = Nothing
                                                        Select Case ObjectSnap
                                                            Case objectSnapType.EndPoint
                                                                Snaps = New SnapPoint() {New SnapPoint(mVertex, objectSnapType.EndPoint)}
                                                            Case objectSnapType.Mid
                                                                Snaps = New SnapPoint() {New SnapPoint(oLn.MidPoint, objectSnapType.Mid)}
                                                            Case objectSnapType.Nearest
                                                                ScreenToPlane(mouseLoc, mPlane, oPt3D)
                                                                Dim nSnapLine() As SnapPoint = FindPerpendiculars(oPt3D, oLn, objectSnapType.Nearest)
                                                                If Not nSnapLine Is Nothing Then
                                                                    If nSnapLine.Length <> 0 Then
                                                                        Snaps = nSnapLine

                                                                        If CommandSplit Then
                                                                            SplitFirstEntity = oEnt
                                                                            SplitPoint = New Point3D(Snaps(0).X, Snaps(0).Y, Snaps(0).Z)
                                                                            ReDim SplitLineSeg(0), SplitLineColor(0)
                                                                            SplitLineSeg(0) = LineToSegment(oLn.StartPoint, oLn.EndPoint)
                                                                            SplitLineColor(0) = SplitColor
                                                                            GoTo dSkipSnap
                                                                        End If
                                                                    End If
                                                                End If
                                                        End Select
                                                        If Not Snaps Is Nothing Then
                                                            If Snaps.Length <> 0 Then
                                                                If snapModelPoint Is Nothing Then
                                                                    snapModelPoint = Snaps
                                                                Else
                                                                    j = snapModelPoint.Length
                                                                    ReDim Preserve snapModelPoint(j - 1 + Snaps.Length)
                                                                    For k = 1 To Snaps.Length
                                                                        snapModelPoint(j + k - 1) = Snaps(k - 1)
                                                                    Next
                                                                End If
                                                            End If
                                                            If IsCloserToModelVertex(Snaps, oSnapPt) Then Exit For
                                                        End If
                                                    Next
                                                End If
                                            End If
                                        Next
                                        If Not inLp Is Nothing Then
                                            ' ricerca del foro piu vicino al mouse
                                            HolesSnapPoints = Nothing
                                            If inLp.Length > 0 Then
                                                For nHole = 0 To inLp.Length - 1
                                                    If Not inLp(nHole) Is Nothing Then
                                                        If inLp(nHole).Vertices.Count >= 3 Then
                                                            ' For a hole with at least three vertices, mPlane is
                                                            ' replaced by the plane through its first three
                                                            ' vertices while the hole centre is computed, and it
                                                            ' is restored afterwards. The restore is required
                                                            ' because later ScreenToPlane calls project the
                                                            ' cursor onto mPlane.
                                                            Dim newBaseWorkingPlane As Plane = mPlane
                                                            mPlane = New Plane(inLp(nHole).Vertices(0), inLp(nHole).Vertices(1), inLp(nHole).Vertices(2))
                                                            ' The centre comes from VerticesCenter applied to
                                                            ' the oTo and oBe arrays filled by
                                                            ' GetLinearPathWorkingPlaneXYZ, and is mapped back
                                                            ' with GetRealPlanePoint. A count of zero or less
                                                            ' skips the centre. Without bSnap3D, the centre is
                                                            ' also projected onto the hole's plane.
                                                            If GetLinearPathWorkingPlaneXYZ(inLp(nHole), oTo, oBe, oCo) > 0 Then
                                                                oMath.VerticesCenter(oTo, oBe, ctr2Dx, ctr2Dy)
                                                                oCenter = GetRealPlanePoint(New Point3D(ctr2Dx, ctr2Dy, 0))
                                                                If Not bSnap3D Then
                                                                    oCenter = mPlane.PointAt(mPlane.Project(oCenter))
                                                                End If
                                                                Snaps = New SnapPoint() {New SnapPoint(oCenter, objectSnapType.Center)}
                                                                If Not Snaps Is Nothing Then
                                                                    If HolesSnapPoints Is Nothing Then
                                                                        HolesSnapPoints = Snaps
                                                                    Else
                                                                        j = HolesSnapPoints.Length
                                                                        ReDim Preserve HolesSnapPoints(j - 1 + Snaps.Length)
                                                                        For k = 1 To Snaps.Length
                                                                            HolesSnapPoints(j + k - 1) = Snaps(k - 1)
                                                                        Next
                                                                    End If
                                                                End If
                                                            End If
                                                            mPlane = newBaseWorkingPlane
                                                        End If
                                                        ' ricerca del vertice più vicino alla posizione del mouse
                                                        nV = inLp(nHole).Vertices.Count
                                                        ' Only the first 100 hole vertices are examined,
                                                        ' which bounds the work for holes with many
                                                        ' vertices.
                                                        If nV > 100 Then nV = 100
                                                        If nV > 0 Then
                                                            For y = 1 To nV
                                                                dDistance = inLp(nHole).Vertices(y - 1).DistanceTo(mPt)
                                                                ' A hole vertex is used only when it is closer than
                                                                ' any vertex seen so far, sharing dMdistance with
                                                                ' the outer vertices. The abort checks run before
                                                                ' its candidates are built.
                                                                If dMdistance > dDistance Then
                                                                    dMdistance = dDistance
                                                                    If bCheckMouce Then
                                                                        If IsButtonDownMiddle() = True Then
                                                                            Exit For
                                                                        End If
                                                                        GetCursorPos(oPtR)
                                                                        If Math.Abs(oPtR.x - oPtM.x) > 3 Or Math.Abs(oPtR.y - oPtM.y) > 3 Then Exit For
                                                                    End If
                                                                    For i = 1 To nSnapMode
                                                                        ObjectSnap = oSnap(i)
                                                                        Select Case ObjectSnap
                                                                            Case objectSnapType.EndPoint
                                                                                mVertex = inLp(nHole).Vertices(y - 1)
                                                                                ' Without bSnap3D, the vertex is projected onto
                                                                                ' mPlane, which at this point is the restored
                                                                                ' working plane.
                                                                                If Not bSnap3D Then mVertex = mPlane.PointAt(mPlane.Project(mVertex))
                                                                                Snaps = New SnapPoint() {New SnapPoint(mVertex, objectSnapType.EndPoint)}

                                                                            Case objectSnapType.Mid
                                                                                ' The edge wraps from the last hole vertex to the
                                                                                ' first. Its midpoint is projected onto mPlane when
                                                                                ' bSnap3D is off.
                                                                                If y = inLp(nHole).Vertices.Count() Then
                                                                                    oLn = New devDept.Eyeshot.Entities.Line(inLp(nHole).Vertices(y - 1), inLp(nHole).Vertices(0))
                                                                                Else
                                                                                    oLn = New devDept.Eyeshot.Entities.Line(inLp(nHole).Vertices(y - 1), inLp(nHole).Vertices(y))
                                                                                End If
                                                                                If Not bSnap3D Then
                                                                                    Snaps = New SnapPoint() {New SnapPoint(mPlane.PointAt(mPlane.Project(oLn.MidPoint)), objectSnapType.Mid)}
                                                                                Else
                                                                                    Snaps = New SnapPoint() {New SnapPoint(oLn.MidPoint, objectSnapType.Mid)}
                                                                                End If
                                                                            ' In the All order, Mid runs before Nearest, so the
                                                                            ' oLn used here is the hole edge just built by the
                                                                            ' Mid case.
                                                                            Case objectSnapType.Nearest
                                                                                ScreenToPlane(mouseLoc, mPlane, oPt3D)
                                                                                Dim nSnapLine() As SnapPoint = FindPerpendiculars(oPt3D, oLn, objectSnapType.Nearest)
                                                                                If Not nSnapLine Is Nothing Then
                                                                                    If nSnapLine.Length <> 0 Then
                                                                                        Snaps = nSnapLine
                                                                                        If CommandSplit Then
                                                                                            SplitFirstEntity = oEnt
                                                                                            SplitPoint = New Point3D(Snaps(0).X, Snaps(0).Y, Snaps(0).Z)
                                                                                            ReDim SplitLineSeg(0), SplitLineColor(0)
                                                                                            SplitLineSeg(0) = LineToSegment(oLn.StartPoint, oLn.EndPoint)
                                                                                            SplitLineColor(0) = SplitColor
                                                                                            GoTo dSkipSnap
                                                                                        End If
                                                                                    End If
                                                                                End If
                                                                            Case Else
                                                                                ' Modes that have no meaning for holes clear Snaps,
                                                                                ' so they add nothing for this vertex.
                                                                                Snaps = Nothing
                                                                        End Select
                                                                        If Not Snaps Is Nothing Then
                                                                            If HolesSnapPoints Is Nothing Then
                                                                                HolesSnapPoints = Snaps
                                                                            Else
                                                                                j = HolesSnapPoints.Length
                                                                                ReDim Preserve HolesSnapPoints(j - 1 + Snaps.Length)
                                                                                For k = 1 To Snaps.Length
                                                                                    HolesSnapPoints(j + k - 1) = Snaps(k - 1)
                                                                                Next
                                                                            End If
                                                                            If IsCloserToModelVertex(Snaps, oSnapPt) Then Exit For
                                                                        End If
                                                                    Next
                                                                End If
                                                            Next
                                                        End If
                                                    End If
                                                Next
                                            End If
                                        End If
                                    End If
                                Next
                            Next
                            ' Marking the entity lets the next pass of the loop hide it and pick
                            ' whatever lies behind it.
                            oCurrentEntity = oEnt
                        End If
                    End If
                End If
                ' Hole candidates are appended after the entity's own candidates, and the field is
                ' then cleared so it does not carry into a later pass.
                If Not HolesSnapPoints Is Nothing Then
                    If HolesSnapPoints.Length <> 0 Then
                        If snapModelPoint Is Nothing Then
                            snapModelPoint = HolesSnapPoints
                        Else
                            j = snapModelPoint.Length
                            If j = 0 Then
                                snapModelPoint = HolesSnapPoints
                            Else
                                ReDim Preserve snapModelPoint(j - 1 + HolesSnapPoints.Length)
                                For k = 1 To HolesSnapPoints.Length
                                    snapModelPoint(j + k - 1) = HolesSnapPoints(k - 1)
                                Next
                            End If
                        End If
                        HolesSnapPoints = Nothing
                    End If
                End If
                ' A second pass happens only when this pass converted its hit into a Solid and no
                ' second pass has run yet.
                If Not oCurrentEntity Is Nothing And nChk = 0 Then
                    nChk += 1
                Else
                    Exit Do
                End If
            Else
                GoTo dSkipEntityPts
            End If
        Loop
        GoTo dSkipSnap
dSkipEntityPts:
        ' This is reached when the pick found nothing. Pending hole candidates replace
        ' snapModelPoint instead of being appended to it.
        If Not HolesSnapPoints Is Nothing Then
            snapModelPoint = HolesSnapPoints
        End If
dSkipSnap:
        ' HidenEntitiesVertices holds linear paths whose vertices are offered like polyline snaps:
        ' end points, midpoints, perpendicular feet and nearest points, but no intersections. The
        ' same cursor-moved and middle-button checks can cut this scan short when bCheckMouce is
        ' set.
        If Not HidenEntitiesVertices Is Nothing Then
            For y = 0 To HidenEntitiesVertices.Count - 1
                If bCheckMouce Then
                    If IsButtonDownMiddle() = True Then
                        Exit For
                    End If
                    GetCursorPos(oPtR)
                    If Math.Abs(oPtR.x - oPtM.x) > 3 Or Math.Abs(oPtR.y - oPtM.y) > 3 Then Exit For
                End If
                lPath = HidenEntitiesVertices(y)

                Dim lineEnds As New List(Of SnapPoint)
                For i = 1 To nSnapMode
                    ObjectSnap = oSnap(i)
                    Snaps = Nothing
                    lineEnds.Clear()
                    Select Case ObjectSnap
                        Case objectSnapType.EndPoint
                            For Each oPt3D In lPath.Vertices
                                lineEnds.Add(New SnapPoint(oPt3D, objectSnapType.EndPoint))
                            Next
                            Snaps = lineEnds.ToArray
                        Case objectSnapType.Mid
                            ' Midpoints are taken over consecutive vertex pairs, with no closing
                            ' edge, as for polylines.
                            For x = 1 To lPath.Vertices.Count() - 1
                                oLine = New devDept.Eyeshot.Entities.Line(lPath.Vertices(x - 1), lPath.Vertices(x))
                                lineEnds.Add(New SnapPoint(DirectCast(oLine, devDept.Eyeshot.Entities.Line).MidPoint, objectSnapType.Mid))
                            Next
                            Snaps = lineEnds.ToArray
                        Case objectSnapType.Perpendicular
                            For x = 1 To lPath.Vertices.Count() - 1
                                oLine = New devDept.Eyeshot.Entities.Line(lPath.Vertices(x - 1), lPath.Vertices(x))
                                If points.Count > 0 Then
                                    Dim oSnapPerp As SnapPoint() = FindPerpendiculars(points(points.Count - 1), DirectCast(oLine, devDept.Eyeshot.Entities.Line), objectSnapType.Perpendicular)
                                    If Not oSnapPerp Is Nothing Then
                                        If oSnapPerp.Length <> 0 Then lineEnds.Add(oSnapPerp(0))
                                    End If
                                End If
                            Next
                            Snaps = lineEnds.ToArray
                        Case objectSnapType.Nearest
                            Dim oLn As devDept.Eyeshot.Entities.Line = Nothing
                            Dim dNearest As Double = Double.MaxValue
                            ScreenToPlane(mouseLoc, mPlane, oPt3D)
                            For x = 1 To lPath.Vertices.Count() - 1
                                oLn = New devDept.Eyeshot.Entities.Line(lPath.Vertices(x - 1), lPath.Vertices(x))
                                Dim nSnapLine() As SnapPoint = FindPerpendiculars(oPt3D, oLn, objectSnapType.Nearest)
                                If Not nSnapLine Is Nothing Then
                                    If nSnapLine.Length <> 0 Then
                                        dDistance = New Point3D(nSnapLine(0).X, nSnapLine(0).Y, nSnapLine(0).Z).DistanceTo(oPt3D)
                                        ' The nearest-segment rule is the same as for polylines:
                                        ' outside split mode only strictly closer feet replace
                                        ' Snaps. In split mode the first segment accepted by
                                        ' IsCloserToModelVertex becomes the split edge;
                                        ' SplitFirstEntity is not set here.
                                        If Not CommandSplit And dDistance >= dNearest Then Continue For
                                        dNearest = dDistance
                                        Snaps = nSnapLine

                                        If IsCloserToModelVertex(Snaps, oSnapPt) Then
                                            If CommandSplit Then
                                                SplitPolylineEdge1 = x
                                                SplitPoint = New Point3D(Snaps(0).X, Snaps(0).Y, Snaps(0).Z)
                                                ReDim SplitLineSeg(0), SplitLineColor(0)
                                                SplitLineSeg(0) = LineToSegment(oLn.StartPoint, oLn.EndPoint)
                                                SplitLineColor(0) = SplitColor
                                                Exit For
                                            End If
                                        End If
                                    End If
                                End If
                            Next
                    End Select
                    If Not Snaps Is Nothing Then
                        If Snaps.Length <> 0 Then
                            If snapModelPoint Is Nothing Then
                                snapModelPoint = Snaps
                            Else
                                j = snapModelPoint.Length
                                ReDim Preserve snapModelPoint(j - 1 + Snaps.Length)
                                For k = 1 To Snaps.Length
                                    snapModelPoint(j + k - 1) = Snaps(k - 1)
                                Next
                            End If
                        End If
                        ' In split mode the first mode that sets Snaps ends the whole hidden-path
                        ' scan.
                        If CommandSplit Then GoTo dSkipSnapExit
                    End If
                Next
            Next
        End If
dSkipSnapExit:
        ' When no candidate was found, snapPoints is left exactly as the caller passed it.
        If snapModelPoint Is Nothing Then Exit Sub

        ' Results are appended to snapPoints, which lets candidates accumulate across calls; a
        ' Nothing or empty array is simply replaced by the local one. With 2 existing items and 3
        ' new ones, the upper bound becomes 4 and the new items fill indices 2 to 4.
        If snapModelPoint.Length <> 0 Then
            If snapPoints Is Nothing Then
                snapPoints = snapModelPoint
            Else
                j = snapPoints.Length
                If j = 0 Then
                    snapPoints = snapModelPoint
                Else
                    ReDim Preserve snapPoints(j - 1 + snapModelPoint.Length)
                    For h = 1 To snapModelPoint.Length
                        snapPoints(j + h - 1) = snapModelPoint(h - 1)
                    Next
                End If
            End If
        End If

        Exit Sub
' The handler passes the error description to ShowErrorMessage together with the method and file
' names. Resume Next then continues at the statement after the one that failed.
err_Renamed:
        ShowErrorMessage(Err.Description, "Sub GetSnapPoints", "Snapping.vb")
        Resume Next

    End Sub

    End Class
End Namespace
