' Cuts fillets along the boundary edges of a picked face of a solid. DoFilletFace reads the
' outline paths lying in the face plane and keeps only the segments that occur once across those
' paths. It draws them as temporary selected lines and regroups them into closed shapes. For each
' edge of each closed shape it sets EdgeEntity and EdgeLine and calls DoFillet3D. DoFillet3D
' builds a closed profile at the edge start, extrudes it along the edge and subtracts it from (or
' unions it with) the solid, then stores the new solid in SelectedFaceEntity so the next edge
' works on the result. Both routines swap mPlane for a while and pass geometry through the current
' selection, which GetSelectedShapes reads and DeleteSelectedEntities clears.
Imports EdgeGrinding.EdgeGrindingAPI
Imports devDept.Eyeshot
Imports devDept.Eyeshot.Entities
Imports devDept.Eyeshot.Translators
Imports devDept.Geometry
Imports devDept.Graphics
Imports System.Data.SQLite
Imports EdgeGrinding.EdgeGrindingNameSpace

Namespace DraftingViewportLayoutNameSpace
    Partial Friend Class DraftingViewportLayout
        Inherits ViewportLayout
#Region "Form Variables"

#End Region

#Region "Face Fillets"


        ''' <summary>
        ''' Needs FaceV to hold at least one item and FaceLineCnt to be three or more; a zero
        ''' FilletDist returns before anything is drawn. Undo, redraw and change-flag work happens
        ''' at the end only if at least one boundary line was added.
        ''' </summary>
        Public Sub DoFilletFace(FilletDist As Double)
            Dim AddOn As Integer = 0
            Dim X As Plane
            Dim curSolid As Solid = Nothing

            If FaceV Is Nothing Then Exit Sub

            If FaceV.Count = 0 Then Exit Sub

            If FilletDist = 0 Then Exit Sub

            ' With Resume Next in the handler, an error shows a message and execution continues
            ' with the statement after the one that failed, rather than leaving the sub.
            On Error GoTo ErrHandler

            Dim i, j As Integer
            Dim li As Line
            Dim tmp As devDept.Eyeshot.Entities.LinearPath

            ' Saved so the undo pause set below can be put back exactly as it was found.
            Dim bIsPausedUndo As Boolean = bPauseUndo

            If Not (FaceLineCnt < 3) Then

                X = FacePlane
                ' The loop below starts at index 1 and skips path 0, so at least two paths are
                ' needed for any work.
                Dim pathsG() As LinearPath = GetLinearPathsByPlane(curSolid, X, False, LastMouseClick, False)

                If pathsG.Length > 1 Then

                    Dim VPts() As Point3D
                    Dim j1, k2 As Long

                    Dim bFnd As Boolean
                    Dim ix As Long
                    Dim BrL(0) As Line
                    Dim BfL(0) As Boolean
                    ix = 0
                    Dim xDl As Line

                    ' Splits every path after the first into its consecutive segments and keeps a
                    ' unique list in BrL; BfL marks a segment that was met again. A segment shared
                    ' by two paths, even in reverse order, is inner geometry, so only segments
                    ' seen once survive as the face outline. Example: paths A-B-C and C-B-D give
                    ' A-B, B-C and B-D, with B-C flagged.
                    For i = 1 To UBound(pathsG)
                        VPts = Nothing
                        VPts = pathsG(i).Vertices
                        If Not VPts Is Nothing Then

                            For j = 1 To VPts.Length - 1
                                k2 = j + 1

                                xDl = New Line(pathsG(i).Vertices(j - 1), pathsG(i).Vertices(k2 - 1))

                                bFnd = False
                                For j1 = 1 To ix
                                    ' And binds tighter than OrElse, so this reads as (same start
                                    ' and same end) or (ends swapped): a reversed copy of a
                                    ' segment also counts as a match.
                                    If oMath.FnSame3DPoint(xDl.StartPoint.X, xDl.StartPoint.Y, xDl.StartPoint.Z, BrL(j1 - 1).StartPoint.X, BrL(j1 - 1).StartPoint.Y, BrL(j1 - 1).StartPoint.Z) = 1 _
                                        And oMath.FnSame3DPoint(xDl.EndPoint.X, xDl.EndPoint.Y, xDl.EndPoint.Z, BrL(j1 - 1).EndPoint.X, BrL(j1 - 1).EndPoint.Y, BrL(j1 - 1).EndPoint.Z) = 1 _
                                        OrElse oMath.FnSame3DPoint(xDl.EndPoint.X, xDl.EndPoint.Y, xDl.EndPoint.Z, BrL(j1 - 1).StartPoint.X, BrL(j1 - 1).StartPoint.Y, BrL(j1 - 1).StartPoint.Z) = 1 _
                                        And oMath.FnSame3DPoint(xDl.StartPoint.X, xDl.StartPoint.Y, xDl.StartPoint.Z, BrL(j1 - 1).EndPoint.X, BrL(j1 - 1).EndPoint.Y, BrL(j1 - 1).EndPoint.Z) = 1 Then
                                        bFnd = True
                                        BfL(j1 - 1) = True
                                        Exit For
                                    End If
                                Next
                                If bFnd = False Then
                                    ix = ix + 1
                                    ' BrL starts with one unused slot while ix is 0; the Preserve
                                    ' resize keeps both arrays at length ix.
                                    ReDim Preserve BrL(0 To ix - 1)
                                    ReDim Preserve BfL(0 To ix - 1)
                                    BrL(ix - 1) = xDl
                                    BfL(ix - 1) = False
                                End If
                            Next
                        End If
                    Next

                    If ix <> 0 Then

                        ' The face plane becomes the working plane while the outline is drawn and
                        ' regrouped, and the previous plane is put back afterwards.
                        Dim tmpP As Plane = mPlane
                        mPlane = X
                        ClearAllSelection()

                        For i = 1 To ix
                            If BfL(i - 1) = False Then
                                AddOn = AddOn + 1
                                ' Only the first added line saves an undo state and sets
                                ' bPauseUndo; the saved flag is restored once the work is done.
                                If AddOn = 1 Then
                                    PushUndo()
                                    bPauseUndo = True

                                End If

                                li = BrL(i - 1)
                                li.LineWeight = m_CurrentLineWeight
                                li.LineWeightMethod = colorMethodType.byLayer
                                ' Lines are left selected because GetSelectedShapes gathers its
                                ' input from the current selection.
                                li.Selected = True
                                [Entities].Add(li, m_CurrentLayer, m_CurrentColor)

                            End If
                        Next

                        If AddOn <> 0 Then

                            Dim CurvGeom As New List(Of Point3D)
                            Dim sC As CompositeCurve = Nothing
                            ReDim MyShapePoints(0)
                            ReDim MyEntN(0)
                            ReDim MyParent(0)

                            Dim edg As List(Of Line) = New List(Of Line)
                            ' Regroups the selected outline lines into point lists; the temporary
                            ' lines are deleted whether or not any shape was found.
                            If GetSelectedShapes(MyShapePoints, MyEntN, MyParent) > 0 Then
                                DeleteSelectedEntities()

                                ' Shape lists are read from index 1, and only closed ones are
                                ' filleted.
                                For i = 1 To UBound(MyShapePoints)
                                    edg.Clear()
                                    'Selection
                                    CurvGeom = MyShapePoints(i)
                                    If IsClosed(CurvGeom) = True Then
                                        tmp = New LinearPath(CurvGeom)

                                        'Define Shape

                                        VPts = tmp.Vertices
                                        ' Rebuilds each outline segment as a Line so that every
                                        ' edge of the closed shape is handed to DoFillet3D in
                                        ' turn.
                                        For j = 1 To VPts.Length - 1
                                            k2 = j + 1
                                            li = New Line(tmp.Vertices(j - 1), tmp.Vertices(k2 - 1))

                                            edg.Add(li)
                                        Next

                                        If Not edg Is Nothing Then
                                            If edg.Count <> 0 Then
                                                ' The solid is looked up from the first edge only
                                                ' and is reused for the whole shape.
                                                SelectedFaceEntity = GetSolidByEdgeLine(edg(0))
                                                If SelectedFaceEntity IsNot Nothing Then
                                                    For j1 = 1 To edg.Count
                                                        ' EdgeEntity is reloaded from SelectedFaceEntity on
                                                        ' each pass because DoFillet3D replaces the solid
                                                        ' and stores the replacement there, so each edge
                                                        ' cuts the result of the previous cut.
                                                        EdgeEntity = SelectedFaceEntity
                                                        EdgeLine = edg(j1 - 1).Clone
                                                        DoFillet3D()
                                                    Next j1
                                                End If
                                            End If
                                        End If
                                    End If
                                Next i
                            Else
                                DeleteSelectedEntities()
                            End If
                        End If
                        mPlane = tmpP
                    End If
                End If
            End If

            ' The undo pause returns to its saved value before PushLast, and the scene is
            ' regenerated and marked changed.
            If AddOn <> 0 Then
                bPauseUndo = bIsPausedUndo
                [Entities].Regen()
                Invalidate()
                bIsChanged = True
                PushLast()
            End If
            ' Runs on every path past the three early exits, even when nothing was added.
            ClearAll()


            Exit Sub
ErrHandler:
            Call ShowErrorMessage(Err.Description, "Sub DoFilletFace", "DraftingViewportLayout.vb")
            Resume Next
        End Sub
        ''' <summary>
        ''' Calls the array overload with one-element coordinate arrays.
        ''' </summary>
        Private Sub DoFillet3D()
            Dim xV(0) As Double
            Dim yV(0) As Double
            DoFillet3D(xV, yV)
        End Sub
        ''' <summary>
        ''' Uses EdgeEntity and EdgeLine as set by the caller, with ArcFilletRadius as the radius.
        ''' xV and yV form a polygon in working-plane coordinates. When their upper bound i is zero,
        ''' all four corner arcs are drawn and the cutter is always subtracted. Otherwise only the
        ''' first arc whose centre lies inside the polygon is used, and a line-arc-line region is
        ''' built.
        ''' </summary>
        Private Sub DoFillet3D(ByVal xV() As Double, ByVal yV() As Double)

            On Error GoTo ErrHandler

            Dim i As Integer = UboundDblX(xV)

            Dim dz, dy, dx As Double
            Dim vec As Vector3D
            Dim bret As Boolean = False
            Dim tmpP As Plane

            Dim I1 As Point3D

            Dim cV As Line = Nothing
            Dim cR1 As Line = Nothing
            Dim Ca1 As Arc = Nothing
            Dim Ca2 As Arc = Nothing
            Dim Ca3 As Arc = Nothing
            Dim Ca4 As Arc = Nothing

            If Not EdgeLine Is Nothing Then
                Dim eS1 As devDept.Eyeshot.Entities.Solid = Nothing
                Dim eS2 As devDept.Eyeshot.Entities.Solid = Nothing
                If TypeOf (EdgeEntity) Is devDept.Eyeshot.Entities.Solid Then
                    eS1 = EdgeEntity
                Else
                    ' A mesh is converted to a solid so the Boolean operations below can use it;
                    ' any other entity type leaves eS1 as Nothing and nothing is done.
                    If TypeOf (EdgeEntity) Is devDept.Eyeshot.Entities.Mesh Then
                        Dim eM As devDept.Eyeshot.Entities.Mesh = EdgeEntity
                        eS1 = eM.ConvertToSolid()
                    End If
                End If

                If Not eS1 Is Nothing Then

                    PushUndo()

                    Dim eL1 As New CompositeCurve(EdgeLine)

                    ' The plane sits at the edge start with the edge tangent as its normal, so the
                    ' profile drawn on it is perpendicular to the edge and its extrusion runs
                    ' along the edge.
                    Dim nplane As New Plane(eL1.CurveList(0).StartPoint, eL1.CurveList(0).TangentAt(0))
                    tmpP = mPlane
                    ' When a polygon is given (i not zero), the current working plane is kept
                    ' instead.
                    If i = 0 Then mPlane = nplane

                    ' The four candidate arc centres are the edge start offset diagonally by the
                    ' radius in plane coordinates: (-r,-r), (-r,+r), (+r,+r) and (+r,-r). Each arc
                    ' is the quarter of its circle nearest the edge start. With r = 2 the arcs run
                    ' (0,-2) to (-2,0), (-2,0) to (0,2), (0,2) to (2,0) and (2,0) to (0,-2), so
                    ' when i is zero they join into one closed concave outline around the start
                    ' point.
                    I1 = GetWorkingPlanePoint(eL1.StartPoint)
                    I1.X = I1.X - ArcFilletRadius
                    I1.Y = I1.Y - ArcFilletRadius
                    If i <> 0 Then
                        ' Skips this corner when its centre falls outside the polygon.
                        If oMath.PointInVertices(I1.X, I1.Y, xV, yV, 0, 0, 0, 0) = False Then GoTo L1
                    End If
                    I1 = GetRealPlanePoint(I1)
                    Ca1 = New Arc(mPlane, I1, ArcFilletRadius, oMath.DegreesToRadians(0), oMath.DegreesToRadians(90))
                    Ca1.Regen(0.01)
                    ' Drawn selected so the shape search at L4 picks it up.
                    Ca1.Selected = True
                    If i <> 0 Then
                        ' Closes the region from the edge start to the arc start, along the arc,
                        ' then from the arc end back to the edge start; the jump to L4 means no
                        ' other corner is tried.
                        cV = New Line(eL1.StartPoint, Ca1.StartPoint)
                        cV.Selected = True
                        [Entities].Add(cV, m_CurrentLayer, m_CurrentSolidColor)
                        [Entities].Add(Ca1, m_CurrentLayer, m_CurrentSolidColor)

                        cR1 = New Line(Ca1.EndPoint, eL1.StartPoint)
                        cR1.Selected = True
                        [Entities].Add(cR1, m_CurrentLayer, m_CurrentSolidColor)
                        GoTo L4
                    Else
                        [Entities].Add(Ca1, m_CurrentLayer, m_CurrentSolidColor)
                    End If
L1:
                    I1 = GetWorkingPlanePoint(eL1.StartPoint)
                    I1.X = I1.X - ArcFilletRadius
                    I1.Y = I1.Y + ArcFilletRadius
                    If i <> 0 Then
                        If oMath.PointInVertices(I1.X, I1.Y, xV, yV, 0, 0, 0, 0) = False Then GoTo L2
                    End If
                    I1 = GetRealPlanePoint(I1)
                    Ca2 = New Arc(mPlane, I1, ArcFilletRadius, oMath.DegreesToRadians(270), oMath.DegreesToRadians(360))
                    Ca2.Regen(0.01)
                    Ca2.Selected = True
                    If i <> 0 Then
                        cV = New Line(eL1.StartPoint, Ca2.StartPoint)
                        cV.Selected = True
                        [Entities].Add(cV, m_CurrentLayer, m_CurrentSolidColor)
                        [Entities].Add(Ca2, m_CurrentLayer, m_CurrentSolidColor)

                        cR1 = New Line(Ca2.EndPoint, eL1.StartPoint)
                        cR1.Selected = True
                        [Entities].Add(cR1, m_CurrentLayer, m_CurrentSolidColor)
                        GoTo L4
                    Else
                        [Entities].Add(Ca2, m_CurrentLayer, m_CurrentSolidColor)
                    End If
L2:
                    I1 = GetWorkingPlanePoint(eL1.StartPoint)
                    I1.X = I1.X + ArcFilletRadius
                    I1.Y = I1.Y + ArcFilletRadius
                    If i <> 0 Then
                        If oMath.PointInVertices(I1.X, I1.Y, xV, yV, 0, 0, 0, 0) = False Then GoTo L3
                    End If
                    I1 = GetRealPlanePoint(I1)
                    Ca3 = New Arc(mPlane, I1, ArcFilletRadius, oMath.DegreesToRadians(180), oMath.DegreesToRadians(270))
                    Ca3.Regen(0.01)
                    Ca3.Selected = True
                    If i <> 0 Then
                        cV = New Line(eL1.StartPoint, Ca3.StartPoint)
                        cV.Selected = True
                        [Entities].Add(cV, m_CurrentLayer, m_CurrentSolidColor)
                        [Entities].Add(Ca3, m_CurrentLayer, m_CurrentSolidColor)

                        cR1 = New Line(Ca3.EndPoint, eL1.StartPoint)
                        cR1.Selected = True
                        [Entities].Add(cR1, m_CurrentLayer, m_CurrentSolidColor)
                        GoTo L4
                    Else
                        [Entities].Add(Ca3, m_CurrentLayer, m_CurrentSolidColor)
                    End If
L3:
                    I1 = GetWorkingPlanePoint(eL1.StartPoint)
                    I1.X = I1.X + ArcFilletRadius
                    I1.Y = I1.Y - ArcFilletRadius
                    If i <> 0 Then
                        If oMath.PointInVertices(I1.X, I1.Y, xV, yV, 0, 0, 0, 0) = False Then GoTo L4
                    End If
                    I1 = GetRealPlanePoint(I1)
                    Ca4 = New Arc(mPlane, I1, ArcFilletRadius, oMath.DegreesToRadians(90), oMath.DegreesToRadians(180))
                    Ca4.Regen(0.01)
                    Ca4.Selected = True
                    If i <> 0 Then
                        cV = New Line(eL1.StartPoint, Ca4.StartPoint)
                        cV.Selected = True
                        [Entities].Add(cV, m_CurrentLayer, m_CurrentSolidColor)
                        [Entities].Add(Ca4, m_CurrentLayer, m_CurrentSolidColor)

                        cR1 = New Line(Ca4.EndPoint, eL1.StartPoint)
                        cR1.Selected = True
                        [Entities].Add(cR1, m_CurrentLayer, m_CurrentSolidColor)
                    Else
                        [Entities].Add(Ca4, m_CurrentLayer, m_CurrentSolidColor)
                    End If
L4:

                    Dim CurvGeom As New List(Of Point3D)
                    ReDim MyShapePoints(0)
                    ReDim MyEntN(0)
                    ReDim MyParent(0)
                    Dim sC As CompositeCurve = Nothing
                    ' Takes the first closed selected shape as the cutter profile, then removes
                    ' all temporary selected entities.
                    If GetSelectedShapes(MyShapePoints, MyEntN, MyParent) > 0 Then
                        For j = 1 To UBound(MyShapePoints)
                            'Selection
                            CurvGeom = MyShapePoints(j)
                            If IsClosed(CurvGeom) = True Then

                                sC = GetCompositeCurve(CurvGeom, mPlane)
                                Exit For

                            End If
                        Next
                    End If
                    DeleteSelectedEntities()

                    If Not sC Is Nothing Then

                        ' The profile is extruded along the plane normal by the full edge length;
                        ' fk = 1 leaves that length unscaled.
                        Dim ed1 As Double = EdgeLine.Length

                        Dim S1 As devDept.Eyeshot.Entities.Solid = Nothing
                        Dim fk As Double = 1
                        dx = 0
                        dy = 0
                        dz = fk * ed1
                        vec = GetRealVector(dx, dy, dz)
                        Dim S2 As devDept.Eyeshot.Entities.Solid = SolidExtrudeClose(sC, Nothing, vec)
                        Dim intsolid() As devDept.Eyeshot.Entities.Solid
                        Dim P1 As devDept.Eyeshot.Entities.Solid = S2
                        Dim bBool As Boolean

                        ' With a polygon, the cutter is subtracted only when it touches the solid;
                        ' if the intersection is Nothing, the two are unioned instead. Without a
                        ' polygon, subtraction is always chosen.
                        If i <> 0 Then
                            intsolid = devDept.Eyeshot.Entities.Solid.Intersection(eS1, P1)
                            If Not intsolid Is Nothing Then
                                bBool = True
                            End If

                        Else
                            bBool = True
                        End If

                        If bBool Then
                            ' The first result of the difference replaces the original entity, and
                            ' the newly added last entity becomes SelectedFaceEntity for the
                            ' caller's next edge.
                            intsolid = devDept.Eyeshot.Entities.Solid.Difference(eS1, P1)
                            If Not intsolid Is Nothing Then
                                [Entities].Remove(EdgeEntity)
                                intsolid(0).ColorMethod = colorMethodType.byLayer
                                [Entities].Add(intsolid(0), m_CurrentLayer, m_CurrentSolidColor)
                                SelectedFaceEntity = [Entities](Entities.Count - 1)
                                [Entities].Regen()
                                bret = True
                            End If
                        Else
                            Dim intsolid1(1) As devDept.Eyeshot.Entities.Solid
                            intsolid1(0) = eS1
                            intsolid1(1) = P1

                            ' Every resulting piece is added in the current solid colour, and
                            ' SelectedFaceEntity ends up as the last piece.
                            intsolid = devDept.Eyeshot.Entities.Solid.Union(intsolid1)
                            If Not intsolid Is Nothing Then
                                [Entities].Remove(EdgeEntity)
                                For k = 1 To intsolid.Count
                                    intsolid(k - 1).ColorMethod = colorMethodType.byLayer
                                    intsolid(k - 1).Color = m_CurrentSolidColor
                                    [Entities].Add(intsolid(k - 1), m_CurrentLayer, m_CurrentSolidColor)
                                Next
                                SelectedFaceEntity = [Entities](Entities.Count - 1)

                                [Entities].Regen()

                                bret = True
                            End If
                        End If

                        ' Restores the working plane saved before the profile was drawn.
                        mPlane = tmpP
                        Invalidate()


                    End If
                End If
            End If
            Exit Sub
ErrHandler:
            Call ShowErrorMessage(Err.Description, "Sub DoFillet3D", "DraftingViewportLayout.vb")
            Resume Next
        End Sub
#End Region


    End Class
End Namespace
