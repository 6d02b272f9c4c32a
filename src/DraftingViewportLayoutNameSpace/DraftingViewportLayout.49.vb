' Edits and measures what the drafting viewport shows. It deletes mesh triangles picked by a click
' or a short drag, finds the center or the screen box of a planar face, recovers a face plane, and
' builds a text readout of area, length, diameter, coordinates or volume for the current
' selection. The face routines share the FacePlane, FaceV, SelectedFaceV and EdgeLineCnt state and
' call GetLinearPathsByPlane, whose result they read from index 1 upward. Several methods swap
' mPlane for a face plane so that GetWorkingPlanePoint maps 3D points into that plane's 2D
' coordinates, then restore it. Triangle edits replace the picked entity with a new Mesh,
' regenerate and redraw, set bIsChanged and call PushLast.
Imports devDept.Eyeshot
Imports devDept.Geometry
Imports devDept.Graphics
Imports Eyeshot = devDept.Eyeshot
Imports Geometry = devDept.Geometry
Imports Graphics = devDept.Graphics
Imports EyeshotControl = devDept.Eyeshot.Control
Imports devDept.Eyeshot.Entities
Imports devDept.Eyeshot.Translators
Imports System
Imports System.Math
Imports System.Drawing.Color
Imports System.Collections.Generic
Imports System.ComponentModel
Imports System.Security.Permissions
Imports System.Windows.Forms

Namespace DraftingViewportLayoutNameSpace
Partial Friend Class DraftingViewportLayout
    Inherits Eyeshot.ViewportLayout

    ''' <summary>
    ''' Deletes every triangle found under a grid of screen samples spanning the drag from
    ''' initialLocation1 to currentLocation1, all on the first selectable solid or mesh that is hit.
    ''' </summary>
    Private Sub DoDeleteManyTriangles(ByVal initialLocation1 As System.Drawing.Point, ByVal currentLocation1 As System.Drawing.Point)
        Dim pt As System.Drawing.Point
        Dim ix, iy, stepX, stepY, startX, startY, endX, endY As Integer
        ' The drag offset decides the sampled area; after clamping, the grid can reach at most 50
        ' pixels from the start point along each axis.
        Dim dx As Integer = currentLocation1.X - initialLocation1.X
        Dim dy As Integer = currentLocation1.Y - initialLocation1.Y
        Dim triIndices() As Integer = Nothing
        Dim triCount As Integer = 0
        Dim oMesh As Mesh = Nothing
        Dim oEntity As Entity = Nothing
        ' On any error the message is shown and execution resumes at the next statement, so the
        ' wait cursor can still be reset at the end.
        On Error GoTo L0
        Me.Cursor = Cursors.WaitCursor
        If dx > 50 Then
            dx = 50
        End If
        If dx < -50 Then
            dx = -50
        End If
        If dy > 50 Then
            dy = 50
        End If
        If dy < -50 Then
            dy = -50
        End If
        ' By default the loops run from the start point toward a positive offset, sampling every 5
        ' pixels.
        startX = 0
        startY = 0
        endX = dx
        endY = dy
        stepX = 5
        stepY = 5
        ' A negative offset is turned into an ascending range, because the loops step by +5. For
        ' example, dx = 120 and dy = -30 give x 0..50 and y -30..0, which is 11 by 7 = 77 samples.
        If dx < 0 Then
            startX = dx
            endX = 0
        End If
        If dy < 0 Then
            startY = dy
            endY = 0
        End If
        If dx > 50 Then
            dx = 50
        End If
        If dx < -50 Then
            dx = -50
        End If
        If dy > 50 Then
            dy = 50
        End If
        If dy < -50 Then
            dy = -50
        End If
        For ix = startX To endX Step stepX
            For iy = startY To endY Step stepY
                pt.X = initialLocation1.X + ix
                pt.Y = initialLocation1.Y + iy
                ' Each sample is picked independently, so one drag can hit several entities; the
                ' code only collects triangles from the first one accepted.
                Dim entIndex As Integer = MyBase.GetEntityUnderMouseCursor(pt, True)
                If entIndex <> -1 Then
                    Dim ent As Entity = MyBase.Entities(entIndex)
                    Dim closestPt As Point3D = Nothing
                    Dim triIndex As Integer
                    ' FindClosestTriangle gives the index of the triangle under the sample; a
                    ' result of zero or less means nothing usable was hit at this pixel.
                    If MyBase.FindClosestTriangle(CType(ent, IFace), pt, closestPt, triIndex) > 0 Then
                        Dim hitMesh As Mesh = Nothing
                        ' A Solid is converted to a mesh so that triIndex refers to the same
                        ' triangle list that is rebuilt below; any other entity type leaves
                        ' hitMesh empty.
                        If TypeOf ent Is Solid Then
                            hitMesh = CType(CType(ent, Solid).ConvertToMesh(True).Clone(), Mesh)
                        ElseIf TypeOf ent Is Mesh Then
                            hitMesh = CType(CType(ent, Mesh).Clone(), Mesh)
                        End If
                        ' Entities that cannot be selected are never edited, even when a triangle
                        ' was found on them.
                        If Not ent.Selectable Then
                            hitMesh = Nothing
                        End If
                        If hitMesh IsNot Nothing Then
                            ' The first accepted entity becomes the edit target, and its mesh copy
                            ' supplies the vertices and triangles for the rebuild.
                            If oEntity Is Nothing Then
                                oEntity = ent
                                oMesh = hitMesh
                            End If
                            ' Triangle indices are kept only for the target entity and without
                            ' duplicates. The search starts at 1 because slot 0 of triIndices is
                            ' never filled. Duplicates must be kept out because the new triangle
                            ' array is sized Triangles.Length - triCount.
                            If ent Is oEntity AndAlso (triIndices Is Nothing OrElse Array.IndexOf(triIndices, triIndex, 1) < 0) Then
                                triCount += 1
                                ' The list is 1-based: after n unique hits, triIndices has n + 1
                                ' slots and indices 1..n hold triangle numbers.
                                ReDim Preserve triIndices(triCount)
                                triIndices(triCount) = triIndex
                            End If
                        End If
                    End If
                End If
            Next
        Next
        ' When no triangle was collected, the scene is left untouched and only the cursor is
        ' reset.
        If triCount <> 0 Then
            ' The new mesh keeps every vertex but has triCount fewer triangles. Vertices left
            ' unused by the removed triangles stay in the vertex array.
            Dim newMesh As New Mesh(oMesh.Vertices.Length, oMesh.Triangles.Length - triCount, CType(5, Mesh.natureType))
            newMesh.Vertices = oMesh.Vertices
            Dim newTriangles(oMesh.Triangles.Length - triCount - 1) As IndexTriangle
            Dim newIndex As Integer = -1
            ' The flags turn the collected indices into an O(1) lookup for the copy loop. For
            ' example, with 10 triangles and hits {2, 7}, the copy keeps 8 triangles in their
            ' original order.
            Dim isDeleted(oMesh.Triangles.Count() - 1) As Boolean
            Dim iDel As Integer
            For iDel = 1 To triCount
                isDeleted(triIndices(iDel)) = True
            Next
            ' Each surviving triangle is copied as a new SmoothTriangle with the same three vertex
            ' indices, so the vertex numbering stays valid against the shared vertex array.
            For iTri As Integer = 0 To oMesh.Triangles.Count() - 1
                If Not isDeleted(iTri) Then
                    newIndex += 1
                    newTriangles(newIndex) = New SmoothTriangle(oMesh.Triangles(iTri).V1, oMesh.Triangles(iTri).V2, oMesh.Triangles(iTri).V3)
                End If
            Next
            newMesh.Triangles = newTriangles
            ' The original entity is replaced, not modified. The new mesh takes the current layer
            ' and the current solid color, not those of the entity it replaces.
            MyBase.Entities.Remove(oEntity)
            MyBase.Entities.Add(newMesh, ModGeneral.m_CurrentLayer, ModGeneral.m_CurrentSolidColor)
            MyBase.Entities.Regen()
            MyBase.Invalidate()
            bIsChanged = True
            ' The undo point is pushed only after the scene has actually changed.
            PushLast()
        End If
        Me.Cursor = Cursors.Default
        Exit Sub
L0:
        ModGeneral.ShowErrorMessage(Err.Description, "Sub DoDeleteManyTriangles", "DraftingViewportLayout.vb")
        Resume Next
    End Sub

    ''' <summary>
    ''' Single-click form of triangle deletion: removes the one triangle under mLocation from the
    ''' picked selectable solid or mesh, using the same rebuild as the drag version.
    ''' </summary>
    Private Sub DoDeleteTriangle(ByVal mLocation As System.Drawing.Point)
        On Error GoTo L0
        Dim oMesh As Mesh
        Dim entIndex As Integer = MyBase.GetEntityUnderMouseCursor(mLocation, True)
        If entIndex <> -1 Then
            Dim ent As Entity = MyBase.Entities(entIndex)
            Dim closestPt As Point3D = Nothing
            Dim triIndex As Integer
            ' The hit test runs at the click point itself, and nothing happens unless a triangle
            ' index is found there.
            If MyBase.FindClosestTriangle(CType(ent, IFace), mLocation, closestPt, triIndex) > 0 Then
                oMesh = Nothing
                ' As in the drag version, a Solid is first converted to a mesh copy, so the
                ' replacement is always a Mesh even when the source was a Solid.
                If TypeOf ent Is Solid Then
                    oMesh = CType(CType(ent, Solid).ConvertToMesh(True).Clone(), Mesh)
                ElseIf TypeOf ent Is Mesh Then
                    oMesh = CType(CType(ent, Mesh).Clone(), Mesh)
                End If
                If Not ent.Selectable Then
                    oMesh = Nothing
                End If
                If oMesh IsNot Nothing Then
                    ' The triangle count drops by exactly one because exactly one index is
                    ' skipped. The array bound Length - 2 gives Length - 1 slots.
                    Dim newMesh As New Mesh(oMesh.Vertices.Length, oMesh.Triangles.Length - 1, CType(5, Mesh.natureType))
                    newMesh.Vertices = oMesh.Vertices
                    Dim newTriangles(oMesh.Triangles.Length - 2) As IndexTriangle
                    Dim newIndex As Integer = -1
                    For iTri As Integer = 0 To oMesh.Triangles.Count() - 1
                        If iTri <> triIndex Then
                            newIndex += 1
                            newTriangles(newIndex) = New SmoothTriangle(oMesh.Triangles(iTri).V1, oMesh.Triangles(iTri).V2, oMesh.Triangles(iTri).V3)
                        End If
                    Next
                    newMesh.Triangles = newTriangles
                    ' The hit entity is swapped for the rebuilt mesh on the current layer and in
                    ' the current solid color, then the view is regenerated and an undo point is
                    ' pushed.
                    MyBase.Entities.Remove(ent)
                    MyBase.Entities.Add(newMesh, ModGeneral.m_CurrentLayer, ModGeneral.m_CurrentSolidColor)
                    MyBase.Entities.Regen()
                    MyBase.Invalidate()
                    bIsChanged = True
                    PushLast()
                End If
            End If
        End If
        Exit Sub
L0:
        ModGeneral.ShowErrorMessage(Err.Description, "Sub DoDeleteTriangle", "DraftingViewportLayout.vb")
        Resume Next
    End Sub

    ''' <summary>
    ''' Computes the center of a planar polygon. It projects the points into the 2D coordinates of
    ''' the plane through the first three points, lets oMath.VerticesCenter work in 2D, and maps the
    ''' result back to 3D.
    ''' </summary>
    Public Function Vertices3DCenter(ByRef v() As Point3D) As Point3D
        Dim cx, cy As Double
        Dim i, count As Integer
        Dim xs(), ys(), zs() As Double
        Dim newPlane, oldPlane As Plane
        Dim wp() As Point3D
        Dim center As Point3D = Nothing
        On Error GoTo L0
        count = v.Length
        ' At least three points are needed to define the plane; with fewer, the result is Nothing.
        If count < 3 Then
            Return center
        End If
        ' mPlane is saved and swapped so that GetWorkingPlanePoint and GetRealPlanePoint work in
        ' the polygon's own plane; it is restored before returning.
        oldPlane = mPlane
        newPlane = New Plane(v(0), v(1), v(2))
        mPlane = newPlane
        ' xs and ys are filled from index 1, with slot 0 unused, which is the layout
        ' VerticesCenter is given here.
        ReDim wp(count - 1)
        ReDim xs(count)
        ReDim ys(count)
        ReDim zs(count)
        For i = 0 To count - 1
            wp(i) = GetWorkingPlanePoint(v(i))
            xs(i + 1) = wp(i).X
            ys(i + 1) = wp(i).Y
            zs(i + 1) = wp(i).Z
        Next
        ' When VerticesCenter reports failure, center stays Nothing; the 2D result gets Z = 0
        ' because it lies in the plane.
        If ModGeneral.oMath.VerticesCenter(xs, ys, cx, cy) Then
            center = GetRealPlanePoint(New Point3D(cx, cy, 0))
        End If
        ' mPlane must be restored before leaving, or later working-plane conversions in the
        ' viewport would keep using this polygon's plane.
        mPlane = oldPlane
        Vertices3DCenter = center
        Exit Function
L0:
        ModGeneral.ShowErrorMessage(Err.Description, "Function Vertices3DCenter", "DraftingViewportLayout.vb")
        Resume Next
    End Function

    ''' <summary>
    ''' Returns, through pMin and pMax, a screen rectangle with a 10% margin around the outlines of
    ''' the current FacePlane, ready for a zoom-window call. It returns False when there is nothing
    ''' to frame.
    ''' </summary>
    Public Function GetFaceScreenZoomPoints(ByVal MyFaceV() As Point3D, ByRef pMin As System.Drawing.Point, ByRef pMax As System.Drawing.Point) As Boolean
        Dim minX, minY, maxX, maxY As Double
        Dim scrPt As System.Drawing.Point
        Dim i, j As Integer
        Dim xs() As Double = Nothing
        Dim ys() As Double = Nothing
        Dim marginX, marginY As Double
        Dim pt2D As Point2D
        Dim paths() As LinearPath
        Dim oSolid As Solid = Nothing
        Dim mousePt As System.Drawing.Point
        mousePt = New System.Drawing.Point()
        Dim cnt As Integer
        Dim pathV() As Point3D = Nothing
        On Error GoTo L0
        ' Returns early when no face vertices are given or when FacePlane is not a valid plane.
        If MyFaceV.Length = 0 Then
            Return False
        End If
        If Not FacePlane.IsValid() Then
            Return False
        End If
        ' The outlines come from slicing the scene by FacePlane; paths(0) is not read, and real
        ' paths start at index 1.
        paths = GetLinearPathsByPlane(oSolid, FacePlane, False, mousePt, False)
        cnt = 0
        ReDim xs(cnt)
        ReDim ys(cnt)
        ' The xs and ys arrays grow per path before being filled. They are 1-based, with cnt as
        ' the last filled slot.
        If paths.Length > 1 Then
            For i = 1 To UBound(paths, 1)
                pathV = Nothing
                pathV = paths(i).Vertices
                ReDim Preserve xs(ModGeneral.UboundDblX(xs) + pathV.Length - 1)
                ReDim Preserve ys(ModGeneral.UboundDblX(ys) + pathV.Length - 1)
                If pathV IsNot Nothing Then
                    ' Each vertex is taken from index j - 1, so the points projected are vertices
                    ' 0 through Length - 2 of each path.
                    For j = 1 To pathV.Length - 1
                        pt2D = MyBase.WorldToScreen(pathV(j - 1))
                        scrPt.X = CInt(pt2D.X)
                        scrPt.Y = CInt(pt2D.Y)
                        cnt += 1
                        xs(cnt) = scrPt.X
                        ys(cnt) = scrPt.Y
                    Next
                End If
            Next
        End If
        ' VerticesBorder gives the screen extents of the collected points; with no points
        ' collected, the function returns False and leaves pMin and pMax unchanged.
        If cnt <> 0 Then
            ModGeneral.oMath.VerticesBorder(xs, ys, minX, minY, maxX, maxY)
            marginX = 0.1 * (maxX - minX)
            marginY = 0.1 * (maxY - minY)
            ' Y is flipped against the control height. X 100..300, Y 50..150 and height 600 give
            ' margins 20 and 10, pMin = (80, 560) and pMax = (320, 440).
            pMin.X = CInt(minX - marginX)
            pMin.Y = CInt(MyBase.Height - minY + marginY)
            pMax.X = CInt(maxX + marginX)
            pMax.Y = CInt(MyBase.Height - maxY - marginY)
            GetFaceScreenZoomPoints = True
            Exit Function
        End If
        GetFaceScreenZoomPoints = False
        Exit Function
L0:
        ModGeneral.ShowErrorMessage(Err.Description, "Function GetFaceScreenZoomPoints", "DraftingViewportLayout.vb")
        Resume Next
    End Function

    ''' <summary>
    ''' Returns the plane of the face of interest and sets MyFaceV to that face's outline. It uses
    ''' the first selected face when one exists, otherwise the current FacePlane slice.
    ''' </summary>
    Public Function GetFacePlane(ByRef MyFaceV() As Point3D) As Plane
        Dim bSelected As Boolean
        Dim selCount As Long
        Dim oPlane As Plane = Nothing
        Dim i As Integer
        Dim paths() As LinearPath
        Dim oSolid As Solid = Nothing
        ' The selected-face branch applies only when no edge lines are picked and SelectedFaceV
        ' has at least one entry.
        If EdgeLineCnt = 0 Then
            If SelectedFaceV IsNot Nothing Then
                If SelectedFaceV.Count <> 0 Then
                    bSelected = True
                    selCount = SelectedFaceV.Count
                End If
            End If
        End If
        If bSelected Then
            If selCount <> 0 Then
                ' The plane comes from the first three points of the first selected face. Fewer
                ' than three points, or collinear points that make the plane invalid, give
                ' Nothing.
                MyFaceV = SelectedFaceV(0)
                If Not (MyFaceV.Length < 3) Then
                    oPlane = New Plane()
                    oPlane.CreateFromPoints(MyFaceV(0), MyFaceV(1), MyFaceV(2))
                    If Not oPlane.IsValid() Then
                        oPlane = Nothing
                    End If
                End If
            End If
        Else
            ' Without a face plane and at least one stored face, no plane can be derived.
            If FacePlane Is Nothing Then
                Return Nothing
            End If
            If FaceV Is Nothing Then
                Return Nothing
            End If
            If FaceV.Count = 0 Then
                Return Nothing
            End If
            ' If the slice yields no paths, or only paths with two or fewer vertices, FacePlane
            ' itself is returned and the face state is kept.
            oPlane = FacePlane
            paths = GetLinearPathsByPlane(oSolid, oPlane, False, New System.Drawing.Point(), False)
            ' The first path from index 1 with more than two vertices defines the result. If such
            ' a path gives an invalid plane, oPlane becomes Nothing and the search moves on, so
            ' Nothing is returned when no later path succeeds.
            If paths.Length > 1 Then
                Dim pathV() As Point3D
                For i = 1 To UBound(paths, 1)
                    pathV = Nothing
                    pathV = paths(i).Vertices
                    If pathV IsNot Nothing Then
                        If pathV.Count() > 2 Then
                            oPlane = New Plane()
                            oPlane.CreateFromPoints(pathV(0), pathV(1), pathV(2))
                            If oPlane.IsValid() Then
                                ' On success the face state is consumed: FacePlane, FaceLineCnt
                                ' and FaceV are cleared, so a second call without a new face pick
                                ' returns Nothing.
                                MyFaceV = pathV
                                FacePlane = Nothing
                                FaceLineCnt = 0
                                FaceV.Clear()
                                Exit For
                            End If
                            oPlane = Nothing
                        End If
                    End If
                Next
            End If
        End If
        Return oPlane
    End Function

    ''' <summary>
    ''' Builds the localized readout for the status display. It is picked in this order: the area of
    ''' the first stored face, else the summed length of picked edge lines, else a value for the
    ''' selected entities on the current layer.
    ''' </summary>
    Public Function GetInfo() As String
        Dim faceCount As Long
        Dim totalLength As Double
        On Error GoTo L1
        Dim sInfo As String = ""
        Dim infoType As Integer = 0
        Dim selIndices() As Integer
        Dim selCount As Integer = 0
        Dim oPoint As Point3D = Nothing
        Dim bFace As Boolean = False
        Dim faceVertices() As Point3D
        Dim oPlane As Plane
        Dim paths() As LinearPath
        Dim oSolid As Solid = Nothing
        Dim mousePt As System.Drawing.Point
        mousePt = New System.Drawing.Point()
        Dim pathV() As Point3D = Nothing
        ' selIndices is 1-based like the other arrays here; slot 0 stays unused and selCount is
        ' its last filled index.
        ReDim selIndices(0)
        ' Face mode requires no picked edge lines and a non-empty FaceV.
        If EdgeLineCnt = 0 Then
            If FaceV IsNot Nothing Then
                If FaceV.Count <> 0 Then
                    bFace = True
                    faceCount = FaceV.Count
                End If
            End If
        End If
        Dim area As Double
        Dim areas() As Double
        Dim maxArea As Double
        Dim xs(), ys(), zs() As Double
        Dim i, j As Integer
        Dim wp As Point3D
        Dim oldPlane As Plane
        ' Face area is taken from the slice of the scene by the face's plane, not from FaceV(0)
        ' itself.
        If bFace Then
            If faceCount <> 0 Then
                faceVertices = FaceV(0)
                If Not (faceVertices.Length < 3) Then
                    oPlane = New Plane()
                    oPlane.CreateFromPoints(faceVertices(0), faceVertices(1), faceVertices(2))
                    If oPlane.IsValid() Then
                        paths = GetLinearPathsByPlane(oSolid, oPlane, True, mousePt, False)
                        ' When there are two or more real paths after index 0, they are merged
                        ' before the areas are measured.
                        If paths.Length > 2 Then
                            paths = MergeLinearPaths(paths, False)
                        End If
                        If paths.Length > 1 Then
                            area = 0
                            maxArea = 0
                            ' The areas array is indexed like paths, so areas(i) belongs to
                            ' paths(i).
                            ReDim areas(UBound(paths, 1))
                            For i = 1 To UBound(paths, 1)
                                pathV = Nothing
                                pathV = paths(i).Vertices
                                ReDim xs(pathV.Count())
                                ReDim ys(pathV.Count())
                                ReDim zs(pathV.Count())
                                ' mPlane is swapped per path so GetWorkingPlanePoint yields
                                ' in-plane 2D coordinates for VerticesArea, and restored right
                                ' after.
                                oldPlane = mPlane
                                mPlane = oPlane
                                For j = 1 To pathV.Count()
                                    wp = GetWorkingPlanePoint(pathV(j - 1))
                                    xs(j) = wp.X
                                    ys(j) = wp.Y
                                    zs(j) = wp.Z
                                Next
                                ModGeneral.oMath.VerticesArea(xs, ys, areas(i))
                                If maxArea < areas(i) Then
                                    maxArea = areas(i)
                                End If
                                mPlane = oldPlane
                            Next
                            ' The reported area is the largest single path area, not a sum. For
                            ' example, paths of area 100 and 16 report 100.
                            area = maxArea
                            sInfo = ModGeneral.g_oTranslator.GetText("AREA") & " = " & modCalc.FormatNumberToString(area)
                        End If
                    End If
                End If
            End If
        Else
            ' Edge mode sums the lengths of the first EdgeLineCnt entries of EdgeLines, which are
            ' read as 0-based.
            If EdgeLineCnt > 0 Then
                Dim oLine As devDept.Eyeshot.Entities.Line
                For i = 1 To EdgeLineCnt
                    oLine = EdgeLines(i - 1)
                    totalLength += oLine.Length()
                Next
                sInfo = ModGeneral.g_oTranslator.GetText("LENGTH") & " = " & modCalc.FormatNumberToString(totalLength)
            Else
                ' Only entities that are both selected and on the current layer are classified;
                ' infoType records the kind found: 1 curves, 2 circle, 3 arc, 4 point, 5 face
                ' entity.
                For i = 0 To MyBase.Entities.Count - 1
                    Dim ent As Entity = MyBase.Entities(i)
                    Dim layerName As String = GetLayerName(ent)
                    If ent.Selected And layerName = ModGeneral.m_CurrentLayer Then
                        ' A point ends the scan at once. Its readout takes U and V from the
                        ' point's X and Y, and W from points(0).Z.
                        If TypeOf ent Is devDept.Eyeshot.Entities.Point Then
                            Dim oEntPoint As devDept.Eyeshot.Entities.Point = CType(ent, devDept.Eyeshot.Entities.Point)
                            oPoint = oEntPoint.Vertices(0)
                            sInfo = ModGeneral.g_oTranslator.GetText("U") & " = " & modCalc.FormatNumberToString(oPoint.X) & vbCrLf & _
                                ModGeneral.g_oTranslator.GetText("V") & " = " & modCalc.FormatNumberToString(oPoint.Y) & vbCrLf & _
                                ModGeneral.g_oTranslator.GetText("W") & " = " & modCalc.FormatNumberToString(points(0).Z)
                            infoType = 4
                            selCount += 1
                            ReDim Preserve selIndices(selCount)
                            selIndices(selCount) = i
                            Exit For
                        End If
                        ' Line-like entities can be collected together as type 1; a line-like
                        ' entity found after another type ends the scan.
                        If TypeOf ent Is devDept.Eyeshot.Entities.Line Or TypeOf ent Is LinearPath Or TypeOf ent Is Ellipse Or TypeOf ent Is Curve Then
                            If infoType = 0 Then
                                infoType = 1
                            Else
                                If Not (infoType = 1) Then
                                    Exit For
                                End If
                            End If
                            selCount += 1
                            ReDim Preserve selIndices(selCount)
                            selIndices(selCount) = i
                        Else
                            ' A circle, an arc or a face entity ends the scan at once, so only
                            ' that one entity is kept, together with any line-like entities
                            ' collected before it.
                            If TypeOf ent Is Circle Then
                                infoType = 2
                                selCount += 1
                                ReDim Preserve selIndices(selCount)
                                selIndices(selCount) = i
                                Exit For
                            End If
                            If TypeOf ent Is Arc Then
                                infoType = 3
                                selCount += 1
                                ReDim Preserve selIndices(selCount)
                                selIndices(selCount) = i
                                Exit For
                            End If
                            If TypeOf ent Is IFace Then
                                infoType = 5
                                selCount += 1
                                ReDim Preserve selIndices(selCount)
                                selIndices(selCount) = i
                                Exit For
                            End If
                        End If
                    End If
                Next
                ' The selection is narrowed to the classified entities before measuring, so
                ' GetLength, which reads the current selection, sees only them.
                If infoType <> 0 Then
                    MyBase.Entities.ClearSelection()
                    For i = 1 To selCount
                        MyBase.Entities(selIndices(i)).Selected = True
                    Next
                    ' Types 2 and 3 share the diameter readout. Type 4 rebuilds the same text as
                    ' the point branch, guarded against a missing point.
                    Select Case infoType
                        Case 1
                            sInfo = ModGeneral.g_oTranslator.GetText("LENGTH") & " = " & modCalc.FormatNumberToString(GetLength())
                        Case 2, 3
                            sInfo = ModGeneral.g_oTranslator.GetText("DIAMETER") & " = " & modCalc.FormatNumberToString(GetDiameter())
                        Case 4
                            If oPoint IsNot Nothing Then
                                sInfo = ModGeneral.g_oTranslator.GetText("U") & " = " & modCalc.FormatNumberToString(oPoint.X) & vbCrLf & _
                                    ModGeneral.g_oTranslator.GetText("V") & " = " & modCalc.FormatNumberToString(oPoint.Y) & vbCrLf & _
                                    ModGeneral.g_oTranslator.GetText("W") & " = " & modCalc.FormatNumberToString(points(0).Z)
                            End If
                        Case 5
                            sInfo = ModGeneral.g_oTranslator.GetText("VOLUME") & " = " & modCalc.FormatNumberToString(GetVolume())
                    End Select
                End If
            End If
        End If
        GetInfo = sInfo
        Exit Function
L1:
        ModGeneral.ShowErrorMessage(Err.Description, "Function GetInfo", "DraftingViewportLayout.vb")
        Resume Next
    End Function

    ''' <summary>
    ''' Sums the lengths of the selected entities on the current layer; for solids and meshes it
    ''' adds the length of the edge that FindClosestEdge reports near the mouse.
    ''' </summary>
    Public Function GetLength() As Double
        Dim p1, p2 As Point3D
        Dim k As Long
        Dim totalLength As Double
        Dim minDist As Double = Double.MaxValue
        ' The mouse position is converted to client coordinates with Y measured from the bottom,
        ' for example Y = 100 in a 600-pixel control becomes 500, which is the form passed to
        ' FindClosestEdge.
        Dim mousePt As New Point2D(MyBase.PointToClient(MousePosition).X, MyBase.Height - MyBase.PointToClient(MousePosition).Y)
        ' Errors are skipped statement by statement, so an entity whose length fails does not stop
        ' the sum.
        On Error Resume Next
        Dim edgeLength As Double
        For i As Integer = 0 To MyBase.Entities.Count - 1
            Dim ent As Entity = MyBase.Entities(i)
            Dim layerName As String = GetLayerName(ent)
            If ent.Selected And layerName = ModGeneral.m_CurrentLayer Then
                ' Each branch uses the entity's own Length where available; the If/ElseIf order
                ' decides which branch a given entity takes.
                If TypeOf ent Is devDept.Eyeshot.Entities.Line Then
                    Dim oLine As devDept.Eyeshot.Entities.Line = CType(ent, devDept.Eyeshot.Entities.Line)
                    totalLength += oLine.Length()
                ElseIf TypeOf ent Is LinearPath Then
                    Dim oPath As LinearPath = CType(ent, LinearPath)
                    For k = 1 To oPath.Vertices.Count() - 1
                        ' Segments count in 3D: (0,0,0) to (3,4,12) adds
                        ' 13.
                        p1 = New Point3D()
                        p1.X = oPath.Vertices(CInt(k - 1)).X
                        p1.Y = oPath.Vertices(CInt(k - 1)).Y
                        p1.Z = oPath.Vertices(CInt(k - 1)).Z
                        p2 = New Point3D()
                        p2.X = oPath.Vertices(CInt(k)).X
                        p2.Y = oPath.Vertices(CInt(k)).Y
                        p2.Z = oPath.Vertices(CInt(k)).Z
                        Dim oSegLine As New devDept.Eyeshot.Entities.Line(p1, p2)
                        totalLength += oSegLine.Length()
                    Next
                ElseIf TypeOf ent Is Arc Then
                    Dim oArc As Arc = CType(ent, Arc)
                    ' The arc's length is taken from a clone, so nothing is called on the scene's
                    ' own arc object.
                    Dim oArcCopy As Arc = CType(oArc.Clone(), Arc)
                    totalLength += oArcCopy.Length()
                ElseIf TypeOf ent Is Circle Then
                    Dim oCircle As Circle = CType(ent, Circle)
                    totalLength += oCircle.Length()
                ElseIf TypeOf ent Is Ellipse Then
                    Dim oEllipse As Ellipse = CType(ent, Ellipse)
                    totalLength += oEllipse.Length()
                ElseIf TypeOf ent Is Curve Then
                    Dim oCurve As Curve = CType(ent, Curve)
                    totalLength += oCurve.Length()
                ElseIf TypeOf ent Is CompositeCurve Then
                    Dim oComposite As CompositeCurve = CType(ent, CompositeCurve)
                    totalLength += oComposite.Length()
                Else
                    ' Solids are searched portion by portion. The same minDist, nearestEdge and
                    ' edgeLength variables are passed for every portion and every solid or mesh,
                    ' and minDist starts at Double.MaxValue.
                    If TypeOf ent Is Solid Then
                        Dim oSolid As Solid = CType(ent, Solid)
                        For Each oPortion As Solid.Portion In oSolid.Portions
                            FindClosestEdge(mousePt, ent, oPortion.Edges, oPortion.Vertices, minDist, nearestEdge, edgeLength)
                        Next
                    ElseIf TypeOf ent Is Mesh Then
                        Dim oMesh As Mesh = CType(ent, Mesh)
                        FindClosestEdge(mousePt, ent, oMesh.Edges, oMesh.Vertices, minDist, nearestEdge, edgeLength)
                    End If
                    ' edgeLength is added only when FindClosestEdge has set nearestEdge.
                    If nearestEdge IsNot Nothing Then
                        totalLength += edgeLength
                    End If
                End If
            End If
        Next
        ' With nothing selected on the current layer, the result is 0.
        Return totalLength
    End Function

End Class
End Namespace
