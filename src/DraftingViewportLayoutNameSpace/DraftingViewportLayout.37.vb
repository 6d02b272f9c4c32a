' Turns point lists and selected drawing entities into Eyeshot curves, planar surfaces and boxes
' for the drafting viewport. Point lists become composite curves of consecutive line segments,
' either flattened onto a principal plane or kept in 3D, and IsClosed checks whether such a list
' ends where it starts. Selected lines, linear paths and arcs on the current layer are gathered
' into one composite curve. EdgesToSurface and GetSelectedEdgesPlane both take their plane from
' the first and last entries of EdgeLines, while GetSelectedFacePlane uses FacePlane. Methods that
' add entities wrap the change in PushUndo and PushLast and set bIsChanged.
Imports devDept.Graphics
Imports devDept.Eyeshot
Imports devDept.Eyeshot.Entities
Imports devDept.Geometry
Imports Devdept.Eyeshot.Translators

Imports EdgeGrinding.General.ModFunctions
Imports EdgeGrinding.ModGeneral
Imports System.ComponentModel

Namespace DraftingViewportLayoutNameSpace
Partial Friend Class DraftingViewportLayout
    Inherits ViewportLayout

#Region "Edit Arc"
    ''' <summary>
    ''' Builds one line segment per consecutive pair of points, so n points give n-1 segments; fewer
    ''' than two points returns Nothing. For XY, YZ and ZX the two in-plane coordinates are read
    ''' straight from the points, so (1,2,3) to (4,5,6) on YZ becomes the plane line (2,3) to (5,6).
    ''' </summary>
    Private Function GetCompositeCurve(ByVal pPoints2D As System.Collections.Generic.List(Of Point3D), ByVal curvePlane As Plane) As CompositeCurve
        On Error GoTo ErrorHandler

        Dim curves As New List(Of ICurve)
        If (pPoints2D.Count > 1) Then
            For i = 1 To pPoints2D.Count - 1
                Dim p1 As Point3D = New Point3D
                p1.X = pPoints2D(i - 1).X
                p1.Y = pPoints2D(i - 1).Y
                p1.Z = pPoints2D(i - 1).Z
                Dim p2 As Point3D = New Point3D
                p2.X = pPoints2D(i).X
                p2.Y = pPoints2D(i).Y
                p2.Z = pPoints2D(i).Z
                If curvePlane = Plane.XY Then
                    Dim segment = New Line(p1, p2)
                    curves.Add(New Line(curvePlane, segment.StartPoint.X, segment.StartPoint.Y, segment.EndPoint.X, segment.EndPoint.Y))
                ElseIf curvePlane = Plane.YZ Then
                    Dim segment = New Line(p1, p2)
                    curves.Add(New Line(curvePlane, segment.StartPoint.Y, segment.StartPoint.Z, segment.EndPoint.Y, segment.EndPoint.Z))
                ElseIf curvePlane = Plane.ZX Then
                    Dim segment = New Line(p1, p2)
                    curves.Add(New Line(curvePlane, segment.StartPoint.Z, segment.StartPoint.X, segment.EndPoint.Z, segment.EndPoint.X))
                Else
                    ' Any other plane first maps both points through GetWorkingPlanePoint and then
                    ' uses their X and Y as the in-plane coordinates.
                    Dim plane_point1 As Point3D = GetWorkingPlanePoint(p1)
                    Dim plane_point2 As Point3D = GetWorkingPlanePoint(p2)
                    Dim segment = New Line(plane_point1, plane_point2)
                    curves.Add(New Line(curvePlane, segment.StartPoint.X, segment.StartPoint.Y, segment.EndPoint.X, segment.EndPoint.Y))
                End If
            Next
            Return New devDept.Eyeshot.Entities.CompositeCurve(curves)
        Else
            Return Nothing
        End If
        Exit Function
' The error is reported and execution resumes at the statement after the one that failed, so the
' function can still return a partly built curve or Nothing.
ErrorHandler:
        ShowErrorMessage(Err.Description, "Function GetCompositeCurve", "DraftingViewportLayout.vb")
        Resume Next
    End Function

    ''' <summary>
    ''' Same pairing of consecutive points as GetCompositeCurve, but every segment keeps its full X,
    ''' Y and Z, so the result can leave any single plane.
    ''' </summary>
    Private Function Get3DCompositeCurve(ByVal pPoints3D As System.Collections.Generic.List(Of Point3D)) As CompositeCurve
        On Error GoTo ErrorHandler

        Dim curves As New List(Of ICurve)
        curves.Clear()

        If (pPoints3D.Count > 1) Then
            For i = 1 To pPoints3D.Count - 1
                Dim p1 As Point3D = New Point3D
                p1.X = pPoints3D(i - 1).X
                p1.Y = pPoints3D(i - 1).Y
                p1.Z = pPoints3D(i - 1).Z
                Dim p2 As Point3D = New Point3D
                p2.X = pPoints3D(i).X
                p2.Y = pPoints3D(i).Y
                p2.Z = pPoints3D(i).Z

                Dim segment = New Line(p1, p2)
                curves.Add(New Line(segment.StartPoint.X, segment.StartPoint.Y, segment.StartPoint.Z, segment.EndPoint.X, segment.EndPoint.Y, segment.EndPoint.Z))
            Next
            Return New devDept.Eyeshot.Entities.CompositeCurve(curves)
        Else
            Return Nothing
        End If
        Exit Function
ErrorHandler:
        ShowErrorMessage(Err.Description, "Function Get3DCompositeCurve", "DraftingViewportLayout.vb")
        Resume Next
    End Function

    ''' <summary>
    ''' Compares copies of the first and last points, so [A, B, C, A] is closed; lists with zero or
    ''' one point always count as open.
    ''' </summary>
    Private Function IsClosed(ByVal pPoints2D As System.Collections.Generic.List(Of Point3D)) As Boolean
        On Error GoTo ErrorHandler
        Dim curvesCount As Int64 = pPoints2D.Count()
        If curvesCount > 1 Then
            Dim p1 As Point3D = New Point3D
            Dim p2 As Point3D = New Point3D
            p1.X = pPoints2D(0).X
            p1.Y = pPoints2D(0).Y
            p1.Z = pPoints2D(0).Z
            p2.X = pPoints2D(pPoints2D.Count - 1).X
            p2.Y = pPoints2D(pPoints2D.Count - 1).Y
            p2.Z = pPoints2D(pPoints2D.Count - 1).Z
            If p1 = p2 Then
                Return True
            Else
                Return False
            End If
        Else
            Return False
        End If
        Exit Function
ErrorHandler:
        ShowErrorMessage(Err.Description, "Function IsClosed", "DraftingViewportLayout.vb")
        Resume Next
    End Function

    ''' <summary>
    ''' Walks every entity in the viewport and keeps only the selected ones on m_CurrentLayer, in
    ''' entity order, not in connection order. The result is a CompositeCurve even when nothing
    ''' matched.
    ''' </summary>
    Private Function GetSelectedCompositeCurve(ByVal curvePlane As Plane) As CompositeCurve
        On Error GoTo ErrorHandler

        Dim curves As New List(Of ICurve)

        For i = 0 To Me.Entities.Count - 1
            Dim curve = Entities(i)
            Dim strCurveLayerName As String = GetLayerName(curve)
            If (curve.Selected = True And strCurveLayerName = m_CurrentLayer) Then
                If TypeOf curve Is Line Then
                    Dim selLine As Line = DirectCast(curve, Line)
                    ' Lines are re-created in curvePlane from the matching coordinate pair; on any
                    ' other plane the line is dropped.
                    If curvePlane = Plane.XY Then
                        curves.Add(New Line(curvePlane, selLine.StartPoint.X, selLine.StartPoint.Y, selLine.EndPoint.X, selLine.EndPoint.Y))
                    ElseIf curvePlane = Plane.YZ Then
                        curves.Add(New Line(curvePlane, selLine.StartPoint.Y, selLine.StartPoint.Z, selLine.EndPoint.Y, selLine.EndPoint.Z))
                    ElseIf curvePlane = Plane.ZX Then
                        curves.Add(New Line(curvePlane, selLine.StartPoint.Z, selLine.StartPoint.X, selLine.EndPoint.Z, selLine.EndPoint.X))
                    End If
                ElseIf TypeOf curve Is LinearPath Then
                    Dim linPath As LinearPath = DirectCast(curve, LinearPath)
                    ' A linear path with k vertices contributes k-1 segments, projected with the
                    ' same plane rules as a single line.
                    For pointIndex = 1 To linPath.Vertices.Count() - 1
                        Dim p1 As Point3D = New Point3D
                        p1.X = linPath.Vertices(pointIndex - 1).X
                        p1.Y = linPath.Vertices(pointIndex - 1).Y
                        p1.Z = linPath.Vertices(pointIndex - 1).Z
                        Dim p2 As Point3D = New Point3D
                        p2.X = linPath.Vertices(pointIndex).X
                        p2.Y = linPath.Vertices(pointIndex).Y
                        p2.Z = linPath.Vertices(pointIndex).Z
                        Dim segment = New Line(p1, p2)
                        If curvePlane = Plane.XY Then
                            curves.Add(New Line(curvePlane, segment.StartPoint.X, segment.StartPoint.Y, segment.EndPoint.X, segment.EndPoint.Y))
                        ElseIf curvePlane = Plane.YZ Then
                            curves.Add(New Line(curvePlane, segment.StartPoint.Y, segment.StartPoint.Z, segment.EndPoint.Y, segment.EndPoint.Z))
                        ElseIf curvePlane = Plane.ZX Then
                            curves.Add(New Line(curvePlane, segment.StartPoint.Z, segment.StartPoint.X, segment.EndPoint.Z, segment.EndPoint.X))
                        End If
                    Next
                ElseIf TypeOf curve Is devDept.Eyeshot.Entities.Arc Then
                    ' Arcs are cloned unchanged and are not projected onto curvePlane like the
                    ' lines are.
                    Dim selArc As devDept.Eyeshot.Entities.Arc = DirectCast(curve, devDept.Eyeshot.Entities.Arc)
                    Dim cloned As devDept.Eyeshot.Entities.Arc = selArc.Clone
                    curves.Add(cloned)
                End If
            End If
        Next
        Return New CompositeCurve(curves)
        Exit Function
ErrorHandler:
        ShowErrorMessage(Err.Description, "Function GetSelectedCompositeCurve", "DraftingViewportLayout.vb")
        Resume Next
    End Function

    ''' <summary>
    ''' Builds an axis-aligned box mesh around the given mesh: with min (1,2,3) and max (4,6,8) the
    ''' box is 3 by 4 by 5, created at the origin and then moved by the min corner to (1,2,3).
    ''' </summary>
    Private Sub AddBoundingBox(ByVal myMesh As devDept.Eyeshot.Entities.Mesh)
        Dim ptMin As Point3D = Nothing, ptMax As Point3D = Nothing
        GetMeshBox(myMesh, ptMin, ptMax)
        Dim boxMesh = devDept.Eyeshot.Entities.Mesh.CreateBox(CDbl(ptMax.X - ptMin.X), CDbl(ptMax.Y - ptMin.Y), CDbl(ptMax.Z - ptMin.Z))
        boxMesh.Translate(ptMin.X, ptMin.Y, ptMin.Z)

        Dim boxSolid = boxMesh.ConvertToSolid
        ' The undo snapshot is taken before the box is added, and PushLast after it, so one undo
        ' step removes the box.
        PushUndo()
        boxMesh.LineWeight = m_CurrentLineWeight
        boxMesh.LineWeightMethod = colorMethodType.byLayer
        Me.Entities.Add((boxMesh), m_CurrentLayer, m_CurrentSolidColor)
        bIsChanged = True
        PushLast()
    End Sub

#End Region

    ''' <summary>
    ''' Finds closed shapes among EdgeLines, converts each into a closed linear path and adds a
    ''' planar surface for every path that SurfaceCreatePlanar accepts. Returns True only when at
    ''' least one surface was added.
    ''' </summary>
    Public Function EdgesToSurface() As Boolean
        Dim polygons() As Integer = Nothing
        Dim lettura As Object(,) = Nothing
        Dim isValid() As Boolean = Nothing
        Dim firstvertex() As Integer = Nothing
        Dim nshapes, i As Integer
        Dim xa() As Double = Nothing, ya() As Double = Nothing, za() As Double = Nothing
        Dim point3da() As Point3D
        Dim precision As Double = 0.01

        Dim arrayIndex As Integer = 0
        Dim linPath(arrayIndex) As LinearPath
        On Error GoTo ErrorHandler
        If Not IsNothing(EdgeLines) Then
            Dim tmpPlane As Plane
            Dim plane1 As New Plane
            ' The plane runs through both ends of the first edge and the start of the last; if
            ' those are collinear the end of the last edge is tried instead.
            plane1.CreateFromPoints(EdgeLines(0).StartPoint, EdgeLines(0).EndPoint, EdgeLines(EdgeLines.Count - 1).StartPoint)
            'If it's still invalid the user probably selected entities on an inclined plane
            If Not plane1.IsValid Then
                plane1.CreateFromPoints(EdgeLines(0).StartPoint, EdgeLines(0).EndPoint, EdgeLines(EdgeLines.Count - 1).EndPoint)
            End If

            If Not plane1.IsValid Then Return False

            ' mPlane is swapped for the edge plane while shapes are found and their points
            ' converted, and restored right after the loop.
            tmpPlane = mPlane
            mPlane = plane1
            Dim editEntities As New EntityList
            editEntities.Clear()
            editEntities.ClearSelection()
            Dim cnt As Int32 = EdgeLines.Count
            For i = 1 To cnt
                Dim link As Entity = EdgeLines(i - 1)
                link.Selected = True
                editEntities.Add(link)
            Next

            ' Every edge is selected and passed to FindShapes, which fills lettura per shape; rows
            ' 13, 14 and 15 hold the X, Y and Z arrays and row 16 is a flag.
            nshapes = FindShapes(editEntities, 2, 0.0, 0.0, firstvertex, polygons, lettura, isValid, False)
            editEntities.ClearSelection()
            editEntities.Clear()
            editEntities = Nothing

            ClearAll()
            If nshapes <> 0 Then
                For i = 1 To nshapes
                    xa = lettura(13, i)
                    ya = lettura(14, i)
                    za = lettura(15, i)

                    ' Only shapes whose row-16 flag is 0 are turned into paths.
                    If lettura(16, i) = 0 Then
                        ' The coordinate arrays are read from index 1, so with UBound 4 the points
                        ' fill slots 0 to 3 and slot 4 repeats slot 0, giving a closed path of
                        ' five vertices.
                        ReDim point3da(UBound(xa))
                        For t As Integer = 1 To UBound(xa)
                            point3da(t - 1) = GetRealPlanePoint(New Point3D(xa(t), ya(t), za(t)))
                        Next t
                        point3da(UBound(xa)) = point3da(0)

                        ' linPath slot 0 is never filled; paths are stored from index 1, which is
                        ' why the next loop runs from 1 to arrayIndex.
                        arrayIndex = arrayIndex + 1
                        ReDim Preserve linPath(arrayIndex)
                        linPath(arrayIndex) = New LinearPath(point3da)
                    End If
                Next i
            End If
            mPlane = tmpPlane

            Dim nSurfaces As Integer = 0
            If arrayIndex <> 0 Then
                For i = 1 To arrayIndex
                    Dim M As Surface = SurfaceCreatePlanar(linPath(i))
                    If M IsNot Nothing Then
                        nSurfaces += 1
                        ' PushUndo runs only before the first surface that is actually created, so
                        ' all surfaces from one call share a single undo step.
                        If nSurfaces = 1 Then PushUndo()
                        M.LineWeight = m_CurrentLineWeight
                        M.LineWeightMethod = colorMethodType.byLayer
                        Entities.Add((M), m_CurrentLayer, m_CurrentSolidColor)
                    End If
                Next i
                ' A nonzero count is read as True here.
                If nSurfaces Then
                    bIsChanged = True
                    PushLast()
                    Return True
                End If
            End If

        End If

        Return False

        Exit Function
ErrorHandler:
        ShowErrorMessage(Err.Description, "Function GetSelectedEdgesPlane", "DraftingViewportLayout.vb")
        Resume Next
    End Function
    ''' <summary>
    ''' Derives the plane of EdgeLines in the same way as EdgesToSurface and returns it through
    ''' SelPlane. Unlike EdgesToSurface it also requires at least one edge.
    ''' </summary>
    Public Function GetSelectedEdgesPlane(ByRef SelPlane As Plane, ByRef point3da() As Point3D) As Boolean
        Dim mySolid As Solid = Nothing
        Dim linEntities() As LinearPath
        On Error GoTo ErrorHandler
        If Not IsNothing(EdgeLines) Then
            If EdgeLines.Count > 0 Then
                Dim edgePlane As New Plane
                edgePlane.CreateFromPoints(EdgeLines(0).StartPoint, EdgeLines(0).EndPoint, EdgeLines(EdgeLines.Count - 1).StartPoint)
                'If it's still invalid the user probably selected entities on an inclined plane
                If Not edgePlane.IsValid Then
                    edgePlane.CreateFromPoints(EdgeLines(0).StartPoint, EdgeLines(0).EndPoint, EdgeLines(EdgeLines.Count - 1).EndPoint)
                End If

                If Not edgePlane.IsValid Then Return False
                SelPlane = edgePlane
                linEntities = GetLinearPathsByPlane(Nothing, edgePlane, False, Nothing, False)
                ' Only element 1 of the returned paths is used, matching the 1-based path arrays
                ' elsewhere in this class; otherwise point3da is left as it was.
                If linEntities.Length > 1 Then
                    point3da = linEntities(1).Vertices
                End If
                ' True means a valid plane was found, even when no path vertices were returned.
                Return True

            End If
        End If
        Return False
        Exit Function
ErrorHandler:
        ShowErrorMessage(Err.Description, "Function GetSelectedEdgesPlane", "DraftingViewportLayout.vb")
        Resume Next
    End Function
    ''' <summary>
    ''' Uses FacePlane instead of the edges, with the same path lookup and the same rule that True
    ''' does not promise that point3da was filled.
    ''' </summary>
    Public Function GetSelectedFacePlane(ByRef SelPlane As Plane, ByRef point3da() As Point3D) As Boolean
        Dim linEntities() As LinearPath
        On Error GoTo ErrorHandler
        If Me.FacePlane IsNot Nothing Then
            Dim selectedPlane As Plane = FacePlane
            SelPlane = FacePlane
            linEntities = GetLinearPathsByPlane(Nothing, selectedPlane, False, Nothing, False)
            If linEntities.Length > 1 Then
                point3da = linEntities(1).Vertices
            End If
            Return True
        Else
            Return False
        End If
        Exit Function
ErrorHandler:
        ShowErrorMessage(Err.Description, "Function GetSelectedFacePlane", "DraftingViewportLayout.vb")
        Resume Next
    End Function
End Class
End Namespace
