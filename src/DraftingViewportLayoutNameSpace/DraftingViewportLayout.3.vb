' Collects the loops of solid faces that lie in a given plane, moves chosen faces of solids by the
' manipulator transform, and picks two nearby lines or arcs near a screen point.
' GetLinearPathsByPlane scans either one solid or the selectable entities on the current layer. It
' converts meshes and planar surfaces to solids, and records the entity, portion and face of each
' outer loop in the shared m_FaceS, m_FaceP and m_FaceF arrays. ExtrudeFaces reads
' FaceEntityIndexes and FaceV, which must already hold entries, and takes an undo snapshot before
' editing. SelectClosestTwoEntities and the merge step in GetLinearPathsByPlane both depend on the
' working plane mPlane.
Imports devDept.Eyeshot.Entities
Imports devDept.Geometry
Imports devDept.Eyeshot

Namespace DraftingViewportLayoutNameSpace
Partial Friend Class DraftingViewportLayout
    Inherits devDept.Eyeshot.ViewportLayout
#Region " GetLinearPaths "



#End Region

    ''' <summary>
    ''' Returns the face loops lying in MyPlane, with results starting at index 1 and slot 0 left
    ''' empty. When bCheckMouse is set, the scan stops early and keeps what it has if the cursor
    ''' moves or a middle or right button or zoom becomes active.
    ''' </summary>
    Private Function GetLinearPathsByPlane(ByVal MySolid As Solid, ByVal MyPlane As Plane, ByVal bOnlyOut As Boolean, Optional ByVal mouseLoc As System.Drawing.Point = Nothing, Optional ByVal bCheckMouse As Boolean = True) As LinearPath()

        Dim cP As New LinearPath({})
        Dim xPlane As Plane
        Dim p2() As LinearPath
        Dim i, j, FaceI, s As Integer
        Dim bInMouse As Boolean
        Dim ll() As LinearPath
        Dim ms As Mesh
        Dim tot As Integer
        ' Distance tolerance passed to IsInPlane when deciding whether a loop lies in MyPlane.
        Const Tolerance As Double = 0.01
        Dim mouseX() As Double = Nothing, mouseY() As Double = Nothing
        Dim k As Integer

        Dim mouse, mouse2 As point
        ' With no mouse checking there is no upper limit on how many paths get merged; with mouse
        ' checking it is lowered to 1000 further down.
        Dim sTot As Integer = Integer.MaxValue

        ReDim ll(0)


        On Error Resume Next
        ' Baseline cursor position; the later checks compare against it so the scan can stop as
        ' soon as the user moves the mouse.
        If bCheckMouse = True Then GetCursorPos(mouse)
        FaceI = 0
        ' The face-origin arrays are reset to a single unused slot, so that recorded faces start
        ' at index 1 in step with FaceI.
        ReDim m_FaceS(0)
        ReDim m_FaceP(0)
        ReDim m_FaceF(0)

        On Error GoTo MyError
        ' A missing plane yields a one-element array holding nothing.
        If MyPlane Is Nothing Then Return ll

        tot = 0
        ' s starts at -1 so that after its increment it equals the zero-based position of the
        ' entity in Entities.
        s = -1
        If MySolid Is Nothing Then
            ' 101 slots are preallocated, and the array only grows with ReDim Preserve once tot
            ' passes 100.
            ReDim ll(100)
            For Each en As Entity In Me.Entities

                If GetLayerName(en) = ModGeneral.m_CurrentLayer Then

                    If bCheckMouse = True Then
                        ' A right-button press does not abort while Ctrl is held; the middle
                        ' button and zooming always abort.
                        If IsButtonDownMiddle() Or (IsButtonDownRight() And Not Control.ModifierKeys = System.Windows.Forms.Keys.Control) Or ZoomInOutOn Then Exit For
                        GetCursorPos(mouse2)
                        ' For example, a move from (200,150) to (204,150) differs by 4 in X, which
                        ' exceeds 3, so the scan ends.
                        If Math.Abs(mouse2.x - mouse.x) > 3 Or Math.Abs(mouse2.y - mouse.y) > 3 Then
                            Exit For
                        End If
                    End If
                    s += 1
                    ' s is counted before the Selectable test so that it stays aligned with entity
                    ' positions even for skipped entities.
                    If Not en.Selectable Then Continue For
                    ' When an entity index under the cursor is known, every other entity is
                    ' skipped.
                    If Not Entity3DIndexUnderCursor = -1 Then
                        If Not Entity3DIndexUnderCursor = s Then
                            Continue For
                        End If
                    End If
                    ' k saves the count before this entity, so its paths can be dropped if none of
                    ' them contain the mouse point.
                    k = tot
                    bInMouse = False
                    MySolid = Nothing

                    If TypeOf en Is Mesh Then
                        ms = CType(en, Mesh)
                        ' Only meshes, solids and planar surfaces are turned into solids; any
                        ' other type leaves MySolid as Nothing and is skipped.
                        MySolid = ms.ConvertToSolid
                    ElseIf TypeOf en Is Solid Then
                        MySolid = CType(en, Solid)
                    ElseIf (TypeOf en Is PlanarSurface) Then
                        MySolid = CType(en, PlanarSurface).ConvertToSolid(0.01)
                    End If

                    If Not MySolid Is Nothing Then
                        Dim p As Integer = -1
                        For Each pp As Solid.Portion In MySolid.Portions
                            If bCheckMouse = True Then
                                If IsButtonDownMiddle() Or (IsButtonDownRight() And Not Control.ModifierKeys = System.Windows.Forms.Keys.Control) Or ZoomInOutOn Then Exit For
                                GetCursorPos(mouse2)
                                If Math.Abs(mouse2.x - mouse.x) > 3 Or Math.Abs(mouse2.y - mouse.y) > 3 Then
                                    Exit For
                                End If
                            End If
                            p = p + 1
                            For i = 0 To pp.Faces.Length - 1
                                cP = Nothing
                                ' GetFace fills cP with the outer loop of face i and p2 with its
                                ' inner loops.
                                p2 = New LinearPath(0) {}

                                ' ''get a face
                                pp.GetFace(i, cP, p2)

                                If Not cP Is Nothing Then
                                    If cP.IsInPlane(MyPlane, Tolerance) Then
                                        ' mouseLoc defaults to an empty Point, so comparing to
                                        ' Nothing also matches a real point at (0,0); in that case
                                        ' every in-plane loop counts as under the mouse.
                                        If mouseLoc = Nothing Then
                                            bInMouse = True
                                        Else
                                            ' The loop is projected to screen coordinates, and the
                                            ' mouse Y is flipped as Height minus Y to match them
                                            ' before the point-in-polygon test.
                                            GetLinearPathXYToScreen(cP, mouseX, mouseY)
                                            If oMath.PointInVertices(mouseLoc.X, Me.Height - mouseLoc.Y, mouseX, mouseY) Then bInMouse = True
                                        End If
                                        tot += 1
                                        If tot > 100 Then
                                            ReDim Preserve ll(tot)
                                        End If
                                        ll(tot) = cP
                                        ' FaceI only counts outer loops, so entries in m_FaceS,
                                        ' m_FaceP and m_FaceF do not line up with ll indices once
                                        ' inner loops are added.
                                        FaceI += 1
                                        ReDim Preserve m_FaceS(FaceI)
                                        ReDim Preserve m_FaceP(FaceI)
                                        ReDim Preserve m_FaceF(FaceI)
                                        m_FaceS(FaceI) = s
                                        m_FaceP(FaceI) = p
                                        m_FaceF(FaceI) = i

                                    End If
                                    ' Inner loops are included only when bOnlyOut is False, and
                                    ' they are never recorded in the face-origin arrays.
                                    If p2 IsNot Nothing And bOnlyOut = False Then
                                        For j = 0 To p2.Length - 1
                                            If bCheckMouse = True Then
                                                If IsButtonDownMiddle() Or (IsButtonDownRight() And Not Control.ModifierKeys = System.Windows.Forms.Keys.Control) Or ZoomInOutOn Then Exit For
                                                GetCursorPos(mouse2)
                                                If Math.Abs(mouse2.x - mouse.x) > 3 Or Math.Abs(mouse2.y - mouse.y) > 3 Then
                                                    Exit For
                                                End If
                                            End If
                                            If p2(j).IsInPlane(MyPlane, Tolerance) Then
                                                If mouseLoc = Nothing Then
                                                    bInMouse = True
                                                Else
                                                    GetLinearPathXYToScreen(p2(j), mouseX, mouseY)
                                                    If oMath.PointInVertices(mouseLoc.X, Me.Height - mouseLoc.Y, mouseX, mouseY) Then bInMouse = True
                                                End If
                                                tot += 1
                                                If tot > 100 Then ReDim Preserve ll(tot)
                                                ll(tot) = p2(j)
                                            End If
                                        Next
                                    End If
                                End If
                            Next
                        Next
                        ' If no loop of this entity contained the mouse, tot falls back to k, and
                        ' the next entity overwrites those slots.
                        If bInMouse = False Then
                            tot = k
                            If tot > 100 Then
                                ReDim Preserve ll(tot)
                            End If
                        Else
                            k = tot
                        End If
                    End If
                End If
            Next
        Else
            ' The single-solid branch does no hit testing and records no face origins, and it
            ' always includes inner loops regardless of bOnlyOut.
            ReDim ll(100)

            For Each pp As Solid.Portion In MySolid.Portions

                '----
                If bCheckMouse = True Then
                    If IsButtonDownMiddle() Or (IsButtonDownRight() And Not Control.ModifierKeys = System.Windows.Forms.Keys.Control) Or ZoomInOutOn Then Exit For
                    GetCursorPos(mouse2)
                    If Math.Abs(mouse2.x - mouse.x) > 3 Or Math.Abs(mouse2.y - mouse.y) > 3 Then
                        Exit For
                    End If
                End If

                '----
                For i = 0 To pp.Faces.Length - 1
                    cP = Nothing
                    p2 = New LinearPath(0) {}
                    ' ''get a face
                    pp.GetFace(i, cP, p2)
                    If Not cP Is Nothing Then
                        If cP.IsInPlane(MyPlane, Tolerance) Then
                            tot = tot + 1
                            If tot > 100 Then
                                ReDim Preserve ll(tot)
                            End If
                            ll(tot) = cP
                        End If
                        If p2 IsNot Nothing Then
                            For j = 0 To p2.Length - 1
                                If p2(j).IsInPlane(MyPlane, Tolerance) Then
                                    tot = tot + 1
                                    If tot > 100 Then
                                        ReDim Preserve ll(tot)
                                    End If
                                    ll(tot) = p2(j)
                                End If
                            Next
                        End If
                    End If
                Next
            Next
        End If

        ' Trims the array to tot plus the unused slot 0.
        ReDim Preserve ll(tot)
        If bCheckMouse = True Then sTot = 1000
        ' At least three elements, meaning two or more paths, are needed before merging. For
        ' example, tot = 1 gives Length 2 and skips it.
        If ll.Length > 2 And ll.Length < sTot Then
            ' mPlane is set to MyPlane for the duration of MergeLinearPaths and restored
            ' afterwards.
            xPlane = mPlane
            mPlane = MyPlane
            ll = MergeLinearPaths(ll, bCheckMouse)
            mPlane = xPlane
        End If
        Return ll

' Any runtime error resumes at the following statement, so a failing step is skipped instead of
' ending the function.
MyError:
        Resume Next
    End Function

    ''' <summary>
    ''' For each entity in FaceEntityIndexes, it finds the faces whose outer vertices all appear in
    ''' that entity's FaceV list and applies ObjectManipulatorTransformation10 to the matching
    ''' vertices. Each changed entity is then replaced with a rebuilt one. It returns True if any
    ''' entity was changed.
    ''' </summary>
    Private Function ExtrudeFaces() As Boolean


        Dim p2() As LinearPath
        Dim i, j As Integer
        Dim cP As New LinearPath({})


        Dim ent As Entity, solid1 As Solid, s1 As Integer
        Dim MyMax, MyMin As Double
        Dim VertexfoundArr() As Boolean
        Dim Vertexfound As Boolean
        Dim bFoundAny As Boolean
        Dim tot As Integer
        Dim AllFacesv As Point3D()
        Dim PrevTot As Integer

        ' Nothing is done unless face entities exist, the manipulator command is active, and
        ' CompareManipulatorTransformation reports False.
        If FaceEntityIndexes.Length = 0 Or Not CommandObjectManipulator Or CompareManipulatorTransformation() Then Exit Function
        On Error GoTo MyError
        If FaceV.Count = 0 Then Exit Function

        ' One undo snapshot is taken before any entity changes; PushLast follows each replacement.
        PushUndo()
        For s1 = 0 To FaceEntityIndexes.Length - 1
            ent = FaceEntityIndexes(s1)
            If ent Is Nothing Then Continue For
            Vertexfound = False

            If TypeOf ent Is Mesh Then
                Dim ms As Mesh = CType(ent, Mesh)
                solid1 = ms.ConvertToSolid
            ElseIf TypeOf ent Is Solid Then
                solid1 = CType(ent, Solid)
            Else
                Continue For
            End If

            If Not solid1 Is Nothing Then


                ' The solid's Z extent is passed to every VertexInVertices lookup together with
                ' the stored vertex list.
                MyMax = solid1.BoxMax.Z
                MyMin = solid1.BoxMin.Z
                AllFacesv = FaceV(s1)
                ' A stored list with fewer than three vertices ends the whole function, so later
                ' entities are not processed.
                If AllFacesv.Length < 3 Then Exit Function

                For Each pp As Solid.Portion In solid1.Portions
                    For i = 0 To pp.Faces.Length - 1
                        cP = Nothing
                        p2 = New LinearPath(0) {}
                        ' ''get a face
                        pp.GetFace(i, cP, p2)

                        If Not cP Is Nothing Then
                            tot = 0
                            For j = 0 To cP.Vertices.Length - 1
                                ' Counts how many outer-loop vertices of this face are found in
                                ' the stored list.
                                Dim res As Integer = VertexInVertices(cP.Vertices(j), MyMin, MyMax, AllFacesv)
                                If Not res = -1 Then
                                    tot = tot + 1
                                End If
                            Next
                            If p2 IsNot Nothing Then


                                ' Only when every outer vertex matched are the inner-loop vertices
                                ' appended, so holes inside a selected face move with it. For
                                ' example, 4 of 4 matches qualifies and 3 of 4 does not.
                                If tot = cP.Vertices.Length Then

                                    For j = 0 To p2.Length - 1
                                        For k = 0 To p2(j).Vertices.Length - 1
                                            PrevTot = AllFacesv.Length
                                            ReDim Preserve AllFacesv(PrevTot)
                                            ReDim Preserve VertexfoundArr(PrevTot)
                                            AllFacesv(AllFacesv.Length - 1) = p2(j).Vertices(k)
                                            ' Appended vertices are clamped so that none lies
                                            ' above the solid's top Z.
                                            If AllFacesv(AllFacesv.Length - 1).Z > solid1.BoxMax.Z Then
                                                AllFacesv(AllFacesv.Length - 1).Z = solid1.BoxMax.Z
                                            End If
                                        Next

                                    Next
                                End If
                            End If
                        End If

                    Next
                Next

                For Each pp As Solid.Portion In solid1.Portions

                    ' The found flags are reset for each portion, so within a portion each stored
                    ' vertex triggers at most one transform.
                    ReDim VertexfoundArr(AllFacesv.Length - 1)

                    For i = 0 To pp.Faces.Length - 1
                        cP = Nothing
                        p2 = New LinearPath(0) {}
                        ' ''get a face
                        pp.GetFace(i, cP, p2)

                        If Not cP Is Nothing Then


                            For j = 0 To cP.Vertices.Length - 1
                                Dim res As Integer = VertexInVertices(cP.Vertices(j), MyMin, MyMax, AllFacesv)
                                If Not res = -1 Then
                                    If VertexfoundArr(res) = False Then
                                        cP.Vertices(j).TransformBy(ObjectManipulatorTransformation10)
                                        VertexfoundArr(res) = True
                                        ' Only outer-loop matches mark the entity as changed;
                                        ' inner-loop matches alone do not trigger a rebuild.
                                        Vertexfound = True
                                    End If
                                End If
                            Next
                            If p2 IsNot Nothing Then
                                For j = 0 To p2.Length - 1
                                    For k = 0 To p2(j).Vertices.Length - 1
                                        Dim res As Integer = VertexInVertices(p2(j).Vertices(k), MyMin, MyMax, AllFacesv)
                                        If Not res = -1 Then
                                            If VertexfoundArr(res) = False Then
                                                p2(j).Vertices(k).TransformBy(ObjectManipulatorTransformation10)
                                                VertexfoundArr(res) = True
                                            End If
                                        End If
                                    Next
                                Next
                            End If
                        End If
                    Next
                Next
                If Vertexfound = True Then
                    bFoundAny = True
                    ' Layer and colour are set from the current settings before the solid is
                    ' rebuilt.
                    solid1.LayerName = UCase(ModGeneral.m_CurrentLayer)
                    solid1.Color = ModGeneral.m_CurrentSolidColor
                    ' The original entity is removed only when the rebuild returns an entity, and
                    ' its slot is cleared so it is not processed again.
                    Dim tEnt As Entity = RebuildEntity(solid1)
                    If Not tEnt Is Nothing Then
                        Me.Entities.Remove(ent)
                        Me.Invalidate()
                        bIsChanged = True
                        PushLast()
                        FaceEntityIndexes(s1) = Nothing
                    End If
                End If
            End If
        Next
        Return bFoundAny
MyError:
        Resume Next
    End Function

    ''' <summary>
    ''' Projects MousePt onto mPlane and gathers lines and arcs on the current layer whose nearest
    ''' endpoint lies within a pick distance. It sorts them by that distance and returns True for
    ''' the first pair, nearest first, whose endpoint chords intersect in the working plane. The
    ''' pair is returned through the ByRef indices, and arcs are tested only by the chord between
    ''' their endpoints.
    ''' </summary>
    Private Function SelectClosestTwoEntities(ByVal MousePt As System.Drawing.Point, _
                                             ByRef EntityIndex1 As Integer, _
                                             ByRef EntityIndex2 As Integer) As Boolean

        Dim en As Entity
        Dim l1 As Line
        Dim dist, dist1, dist2 As Double
        Dim mindistarr() As Double
        Dim i As Integer
        Dim a1, a2 As Arc
        Dim m1 As Integer
        Dim entityIndexArr() As Integer
        Dim j As Integer
        Dim l1v1, l1v2 As New Point3D, l2v1, l2v2 As New Point3D
        Dim intPt As Point3D = Nothing
        Dim intPtx, intPty As Double
        Dim l2 As Line
        Dim p1, p2 As System.Drawing.Point
        Dim m As Double

        On Error Resume Next

        Me.Entities.ClearSelection()
        If Me.Entities.Count = 0 Then Return False
        Me.ScreenToPlane(MousePt, Me.mPlane, intPt)
        Dim Pt As Point3D = Nothing
        Dim ptt As Point3D = Nothing
        ' The pick distance is the diagonal of a box reaching twice PickBoxSize from the mouse on
        ' each side, measured in the working plane. For example, a PickBoxSize of 5 gives corners
        ' 10 pixels off in X and Y.
        p1.X = MousePt.X - Me.PickBoxSize * 2
        p1.Y = MousePt.Y - Me.PickBoxSize * 2
        p2.X = MousePt.X + Me.PickBoxSize * 2
        p2.Y = MousePt.Y + Me.PickBoxSize * 2

        Me.ScreenToPlane(p1, Me.mPlane, Pt)
        Me.ScreenToPlane(p2, Me.mPlane, ptt)
        Pt = GetWorkingPlanePoint(Pt)
        ptt = GetWorkingPlanePoint(ptt)
        m = Math.Abs(Pt.DistanceTo(ptt))
        ' If both corners map to the same point, 8 is used as the pick distance.
        If m = 0 Then m = 8

        m1 = 0
        j = 0
        ' Candidate arrays are 1-based, with m1 counting entries, so they are sized one larger
        ' than the entity count.
        ReDim mindistarr(Me.Entities.Count)
        ReDim entityIndexArr(Me.Entities.Count)
        For Each en In Me.Entities

            If GetLayerName(en) = ModGeneral.m_CurrentLayer Then

                If TypeOf en Is Line Then
                    l1 = CType(en, Line)
                    dist1 = l1.StartPoint.DistanceTo(intPt)
                    dist2 = l1.EndPoint.DistanceTo(intPt)
                    If dist1 < dist2 Then dist = dist1 Else dist = dist2
                    If dist < m Then
                        m1 = m1 + 1
                        ' j counts every entity, including those on other layers, so it can be
                        ' used directly with Entities.Item.
                        entityIndexArr(m1) = j
                        mindistarr(m1) = dist
                    End If
                ElseIf TypeOf en Is Arc Then

                    a1 = CType(en, Arc)
                    dist1 = a1.StartPoint.DistanceTo(intPt)
                    dist2 = a1.EndPoint.DistanceTo(intPt)
                    If dist1 < dist2 Then dist = dist1 Else dist = dist2
                    If dist < m Then
                        m1 = m1 + 1
                        entityIndexArr(m1) = j
                        mindistarr(m1) = dist
                    End If
                End If
            End If
            j = j + 1
        Next

        ' Pairing needs at least two candidates.
        If m1 > 1 Then
' The sort restarts after every swap, giving ascending distance. For example, 3,1,2 becomes 1,3,2,
' then after a restart 1,2,3.
sort:
            For i = 1 To m1 - 1
                For j = i + 1 To m1
                    If mindistarr(i) > mindistarr(j) Then
                        Swap(mindistarr(i), mindistarr(j))
                        Swap(entityIndexArr(i), entityIndexArr(j))
                        GoTo sort
                    End If
                Next
            Next

            ' Pairs are tried in sorted order, so the nearest intersecting pair wins. EntityIndex1
            ' and EntityIndex2 keep the last pair tried even when the function returns False.
            For i = 1 To m1 - 1
                EntityIndex1 = entityIndexArr(i)
                If TypeOf Me.Entities.Item(EntityIndex1) Is Line Then
                    l1 = CType(Me.Entities.Item(EntityIndex1), Line)
                    For j = i + 1 To m1
                        Dim intFlag As Integer = 0
                        EntityIndex2 = entityIndexArr(j)
                        If TypeOf Me.Entities.Item(EntityIndex2) Is Line Then
                            l2 = CType(Me.Entities.Item(EntityIndex2), Line)
                            l1v1 = GetWorkingPlanePoint(l1.StartPoint)
                            l1v2 = GetWorkingPlanePoint(l1.EndPoint)
                            l2v1 = GetWorkingPlanePoint(l2.StartPoint)
                            l2v2 = GetWorkingPlanePoint(l2.EndPoint)
                            ' Only the True or False result is used; the intersection coordinates
                            ' and flag are discarded.
                            If oMath.InterSectLines(l1v1.X, l1v1.Y, l1v2.X, l1v2.Y, l2v1.X, l2v1.Y, l2v2.X, l2v2.Y, intPtx, intPty, intFlag) Then

                                Return True
                            End If

                        ElseIf TypeOf Me.Entities.Item(EntityIndex2) Is Arc Then
                            a2 = CType(Me.Entities.Item(EntityIndex2), Arc)
                            l1v1 = GetWorkingPlanePoint(l1.StartPoint)
                            l1v2 = GetWorkingPlanePoint(l1.EndPoint)
                            l2v1 = GetWorkingPlanePoint(a2.StartPoint)
                            l2v2 = GetWorkingPlanePoint(a2.EndPoint)
                            If oMath.InterSectLines(l1v1.X, l1v1.Y, l1v2.X, l1v2.Y, l2v1.X, l2v1.Y, l2v2.X, l2v2.Y, intPtx, intPty, intFlag) Then

                                Return True
                            End If

                        End If
                    Next
                ElseIf TypeOf Me.Entities.Item(EntityIndex1) Is Arc Then
                    a1 = CType(Me.Entities.Item(EntityIndex1), Arc)
                    For j = i + 1 To m1
                        Dim intFlag As Integer = 0
                        EntityIndex2 = entityIndexArr(j)
                        If TypeOf Me.Entities.Item(EntityIndex2) Is Line Then
                            l2 = CType(Me.Entities.Item(EntityIndex2), Line)
                            l1v1 = GetWorkingPlanePoint(a1.StartPoint)
                            l1v2 = GetWorkingPlanePoint(a1.EndPoint)
                            l2v1 = GetWorkingPlanePoint(l2.StartPoint)
                            l2v2 = GetWorkingPlanePoint(l2.EndPoint)

                            If oMath.InterSectLines(l1v1.X, l1v1.Y, l1v2.X, l1v2.Y, l2v1.X, l2v1.Y, l2v2.X, l2v2.Y, intPtx, intPty, intFlag) Then

                                Return True
                            End If
                        ElseIf TypeOf Me.Entities.Item(EntityIndex2) Is Arc Then
                            a2 = CType(Me.Entities.Item(EntityIndex2), Arc)
                            l1v1 = GetWorkingPlanePoint(a1.StartPoint)
                            l1v2 = GetWorkingPlanePoint(a1.EndPoint)
                            l2v1 = GetWorkingPlanePoint(a2.StartPoint)
                            l2v2 = GetWorkingPlanePoint(a2.EndPoint)
                            If oMath.InterSectLines(l1v1.X, l1v1.Y, l1v2.X, l1v2.Y, l2v1.X, l2v1.Y, l2v2.X, l2v2.Y, intPtx, intPty, intFlag) Then

                                Return True
                            End If

                        End If
                    Next
                End If
            Next

        End If
        ' Reached when there are fewer than two candidates or no pair of chords intersects.
        Return False
    End Function


End Class
End Namespace
