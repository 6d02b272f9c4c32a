' The partial viewport class picks a face of the solid under the mouse, and uses recorded face
' picks to delete faces from solids or split solids by a plane. It also saves and restores the
' working plane, and snaps the object manipulator to a snap point. FindClosestFace projects each
' face of the entity under the cursor to screen coordinates and keeps the face whose centre is
' nearest the cursor. It stores that face's outline in FaceV and its entity in FaceEntityIndexes.
' DoDeleteSelectedFace and DoSplitByFace read the parallel face index arrays m_FaceS, m_FaceP and
' m_FaceF and the shared FacePlane, and only change entities on the current layer. Each edit call
' takes one PushUndo before its first change and one PushLast after it, and its On Error handlers
' skip any failing statement instead of raising.
Namespace DraftingViewportLayoutNameSpace
    Partial Friend Class DraftingViewportLayout
        Inherits devDept.Eyeshot.ViewportLayout

#Region "Public Utility"
        ''' <summary>
        ''' Returns True when the mouse point lies inside the outer outline of some face of the
        ''' entity under the cursor, outside all of that face's holes. bDontAdd = True records the
        ''' face without clearing the selection or adding a highlight outline. bCheckMouse = True
        ''' abandons the scan when the middle button or a right button without Control is down, when
        ''' zoom is on, or when the cursor has moved more than 3 pixels.
        ''' </summary>
        Private Function FindClosestFace(ByVal MousePt As System.Drawing.Point, ByVal bDontAdd As Boolean, ByVal bCheckMouse As Boolean) As Boolean

            Dim Pline2 As New devDept.Eyeshot.Entities.LinearPath(New devDept.Geometry.Point3D() {})
            Dim pointInside As Boolean = False
            Dim DfirstCandidate As Double = Double.MaxValue
            Dim P As New devDept.Geometry.Point3D()
            Dim TriangleIndex As Integer
            Dim SolidTemp As devDept.Eyeshot.Entities.Solid
            Dim i As Integer
            'bounding box
            Dim VX1, VY1, VX2, VY2 As Double
            'face center
            Dim CX, CY As Double
            'dist bewteen two pts
            Dim iDist As Double
            'face border
            Dim Xboundary() As Double = Nothing
            Dim Yboundary() As Double = Nothing
            Dim Zboundary() As Double = Nothing
            'portions
            Dim pl As Integer
            Dim bInsideHole As Boolean
            Dim P1 As New point
            Dim P2 As New point


            ' With Resume Next, a failing conversion or projection does not end the method, so the
            ' result reflects whatever faces were reached.
            On Error Resume Next

            ' P1 holds the cursor position at the start of the scan, and each later P2 reading is
            ' measured against it.
            If bCheckMouse Then GetCursorPos(P1)

            Dim Points() As devDept.Geometry.Point3D
            Dim Poly() As devDept.Eyeshot.Entities.LinearPath

            ' Local copy of the Control state, cleared once the first face is accepted, so a
            ' single call appends at most one new slot to the face lists.
            Dim bControlIsPressed As Boolean = Me.ControlIsPressed

            'reset 
            'momentary faces - no selecting possible
            If Entity3DIndexUnderCursor = -1 Then
                ' When no entity index is already held in Entity3DIndexUnderCursor, the base hit
                ' test picks the entity; otherwise that index is reused.
                entityIndex = MyBase.GetEntityUnderMouseCursor(MousePt, True)
            Else
                'momentary faces - no selecting possible
                entityIndex = Entity3DIndexUnderCursor
            End If

            If entityIndex <> -1 And entityIndex < MyBase.Entities.Count Then
                'Entity exist - clicked
                Dim ent As devDept.Eyeshot.Entities.Entity
                ent = MyBase.Entities(entityIndex)

                ' Face work only starts when the base triangle search reports a hit on the entity.
                If MyBase.FindClosestTriangle(ent, MousePt, P, TriangleIndex) > 0 Then
                    'object clicked
                    If TypeOf ent Is devDept.Eyeshot.Entities.Mesh Then
                        Dim MyMesh As devDept.Eyeshot.Entities.Mesh = ent
                        SolidTemp = MyMesh.ConvertToSolid
                    ElseIf TypeOf ent Is devDept.Eyeshot.Entities.Solid Then
                        SolidTemp = ent
                    ElseIf TypeOf ent Is devDept.Eyeshot.Entities.PlanarSurface Then
                        Dim MyPlanar As devDept.Eyeshot.Entities.PlanarSurface = ent
                        SolidTemp = MyPlanar.ConvertToSolid()
                    Else
                        Return False
                    End If

                    'check portions
                    If Not SolidTemp Is Nothing Then
                        'portions
                        pl = 0
                        ' pl counts portions in step with the For Each so that
                        ' SolidTemp.Portions(pl) indexes the same portion.
                        For Each Portion As devDept.Eyeshot.Entities.Solid.Portion In SolidTemp.Portions

                            If bCheckMouse Then
                                If (IsButtonDownMiddle() Or (IsButtonDownRight() And Not ModifierKeys = Keys.Control)) Or ZoomInOutOn Then
                                    Exit For
                                End If
                                GetCursorPos(P2)
                                'only face from one position if no selector changed -  in 3 PIXELS
                                If Math.Abs(P2.x - P1.x) > 3 Or Math.Abs(P2.y - P1.y) > 3 Then
                                    Exit For
                                End If
                            End If

                            ' Fresh containers for each portion; GetFace fills Pline2 with the
                            ' face's outer boundary and Poly with its hole boundaries.
                            Pline2 = New devDept.Eyeshot.Entities.LinearPath(New devDept.Geometry.Point3D() {})
                            Poly = New devDept.Eyeshot.Entities.LinearPath(0) {}
                            'portion faces
                            For f = 0 To SolidTemp.Portions(pl).Faces.Length - 1

                                bInsideHole = False
                                SolidTemp.Portions(pl).GetFace(f, Pline2, Poly)

                                'face holes
                                If Poly IsNot Nothing Then
                                    For i = 0 To Poly.Length - 1

                                        If bCheckMouse Then
                                            If (IsButtonDownMiddle() Or (IsButtonDownRight() And Not ModifierKeys = Keys.Control)) Or ZoomInOutOn Then
                                                Exit For
                                            End If
                                            GetCursorPos(P2)
                                            'only face from one position if no selector changed -  in 3 PIXELS
                                            If Math.Abs(P2.x - P1.x) > 3 Or Math.Abs(P2.y - P1.y) > 3 Then
                                                Exit For
                                            End If
                                        End If

                                        'create boundary of lower and upper - fast check if point is inside
                                        GetLinearPathXYToScreen(Poly(i), Xboundary, Yboundary)
                                        oMath.VerticesBorder(Xboundary, Yboundary, VX1, VY1, VX2, VY2)
                                        For pnt = 0 To Poly(i).Vertices.Length - 1
                                            If oMath.PointInVertices(MousePt.X, MyBase.Height - MousePt.Y, Xboundary, Yboundary, VX1, VY1, VX2, VY2) Then
                                                'inside a hole - skip this face
                                                bInsideHole = True
                                                Exit For
                                            End If
                                        Next
                                        ' Once any hole contains the cursor, the remaining holes
                                        ' are skipped and the face is rejected.
                                        If bInsideHole Then Exit For

                                    Next
                                End If

                                ' The outer outline is tested only when the cursor is not inside
                                ' one of the face's holes.
                                If Not bInsideHole AndAlso Pline2 IsNot Nothing Then
                                    'outer border of the face
                                    GetLinearPathXYToScreen(Pline2, Xboundary, Yboundary)
                                    If oMath.PointInVertices(MousePt.X, MyBase.Height - MousePt.Y, Xboundary, Yboundary, 0, 0, 0, 0) Then
                                        'inside polygon - no holes
                                        oMath.VerticesCenter(Xboundary, Yboundary, CX, CY)
                                        'check distance to CurrentMouse
                                        oMath.Distance(MousePt.X, MyBase.Height - MousePt.Y, CX, CY, iDist)
                                        ' DfirstCandidate starts at Double.MaxValue, so the first
                                        ' face that contains the cursor is always accepted.
                                        If DfirstCandidate > iDist Then
                                            DfirstCandidate = iDist
                                            ReDim Points(Pline2.Vertices.Length - 1)
                                            Points = Pline2.Vertices
                                            ' On the first accepted face of this call, a new
                                            ' selection is started unless Control was held and
                                            ' FaceV exists. Starting anew deletes the selected
                                            ' entities (unless bDontAdd), resets FaceV and makes
                                            ' FaceEntityIndexes one slot long. Appending grows
                                            ' FaceEntityIndexes by one slot instead.
                                            If Not pointInside Then
                                                If (FaceV Is Nothing Or Not bControlIsPressed) Then
                                                    Me.ControlIsPressed = False
                                                    If Not bDontAdd Then
                                                        DeleteSelectedEntities()
                                                    End If
                                                    FaceV.Clear()
                                                    FaceV = New List(Of devDept.Geometry.Point3D())
                                                    'selected faces
                                                    FaceEntityIndexes = New devDept.Eyeshot.Entities.Entity(0) {}

                                                Else
                                                    ReDim Preserve FaceEntityIndexes(UBound(FaceEntityIndexes) + 1)

                                                End If
                                                FaceV.Add(Points)
                                            End If
                                            ' Closer faces found later in the same call overwrite
                                            ' the last slot, so FaceV and FaceEntityIndexes stay
                                            ' the same length.
                                            FaceV(FaceV.Count - 1) = Points
                                            FaceEntityIndexes(UBound(FaceEntityIndexes)) = ent
                                            bControlIsPressed = False
                                            pointInside = True
                                        End If
                                    End If
                                End If
                            Next
                            pl += 1
                        Next
                        ' After all portions are scanned, the winning outline is added as a
                        ' selected LinearPath on the current layer and colour, which draws the
                        ' picked face.
                        If pointInside Then
                            Me.ControlIsPressed = False
                            'momentary face
                            Points = FaceV(FaceV.Count - 1)
                            If Not bDontAdd Then
                                Dim l As New devDept.Eyeshot.Entities.LinearPath(Points)
                                l.LineWeight = m_CurrentLineWeight
                                l.LineWeightMethod = devDept.Eyeshot.Entities.colorMethodType.byLayer
                                MyBase.Entities.Add(l, ModGeneral.m_CurrentLayer, ModGeneral.m_CurrentColor)
                                MyBase.Entities(MyBase.Entities.Count - 1).Selected = True
                                MyBase.Invalidate()
                            End If
                        End If
                    End If

                End If
            End If
            ' The Control state is consumed on every path that reaches the end, so the next pick
            ' starts a new selection unless Control is set again.
            Me.ControlIsPressed = False

            Return pointInside
        End Function
        ''' <summary>
        ''' Returns the entity's layer name in upper case, or "" when it has no name. "DEFAULT" is
        ''' returned when reading the name raises, for example on a Nothing entity. Callers compare
        ''' the result directly with m_CurrentLayer.
        ''' </summary>
        Private Function GetLayerName(ByVal ent As devDept.Eyeshot.Entities.Entity) As String
            'function returns the name of the layer the entity belongs to

            On Error GoTo Add0

            If ent.LayerName Is Nothing Then
                Return ""
            Else
                Return UCase(ent.LayerName)
            End If
            Exit Function
Add0:
            GetLayerName = "DEFAULT"
        End Function
        ''' <summary>
        ''' Removes the recorded faces from their solids. Each affected entity on the current layer
        ''' becomes a Solid, and each face not listed is rebuilt as a planar surface and
        ''' tessellated. All kept faces from all affected entities are merged into one new solid,
        ''' which replaces those entities. If no face is kept, the entity itself is deleted. Returns
        ''' True when something was replaced or deleted.
        ''' </summary>
        Public Function DoDeleteSelectedFace() As Boolean
            Dim facefound As Boolean
            Dim LayerName As String
            Dim i As Integer
            Dim bInitUndo As Boolean = False
            Dim Face As devDept.Eyeshot.Entities.Surface
            Dim SW As Integer
            Dim ei As Integer
            Dim SolidTemp As devDept.Eyeshot.Entities.Solid
            Dim SolidFaceObStore() As devDept.Eyeshot.Entities.Mesh = Nothing
            Dim polyline As devDept.Eyeshot.Entities.LinearPath = Nothing
            Dim Toolpoly() As devDept.Eyeshot.Entities.LinearPath
            Dim pl As Integer
            Dim Ps As Integer
            Dim SF As Integer = -1
            Dim Mesh As devDept.Eyeshot.Entities.Mesh
            Dim facenum As Integer
            Dim j As Integer
            Dim sfac As Integer
            Dim curEnt As devDept.Eyeshot.Entities.Entity = Nothing
            Dim DeleteByFaceFound As Boolean
            Dim fEntityIndex() As devDept.Eyeshot.Entities.Entity = Nothing
            Dim SolidResult As New devDept.Eyeshot.Entities.Solid


            If FaceEntityIndexes.Length = 0 Then Return False

            ' Any runtime error resumes at the statement after the one that failed, via SkipThis.
            On Error GoTo SkipThis

            ' The face arrays are read from index 1 to UBound, so an upper bound of 0 means no
            ' faces are recorded.
            sfac = UBound(m_FaceS)

            If sfac = 0 Then
                Dim SelectedPlane As devDept.Geometry.Plane = Nothing
                Dim SelectedPoints() As devDept.Geometry.Point3D = Nothing

                ' When no faces are recorded, GetSelectedFacePlane is asked to fill m_FaceS; its
                ' plane and point outputs are not needed here.
                Call GetSelectedFacePlane(SelectedPlane, SelectedPoints)

                sfac = UBound(m_FaceS)
            End If

            If FaceV.Count = 0 Or sfac = 0 Then Return False

            SW = 0
            ' facenum is an entity index and is matched against the entity numbers stored in
            ' m_FaceS.
            For facenum = 0 To MyBase.Entities.Count - 1

                DeleteByFaceFound = False

                For j = 1 To sfac
                    If m_FaceS(j) = facenum Then
                        DeleteByFaceFound = True
                        Exit For
                    End If
                Next j

                LayerName = GetLayerName(MyBase.Entities(facenum))

                If DeleteByFaceFound = True And LayerName = m_CurrentLayer Then
                    curEnt = MyBase.Entities(facenum)
                    If curEnt Is Nothing Then Continue For

                    'create solid
                    If TypeOf curEnt Is devDept.Eyeshot.Entities.Mesh Then
                        Mesh = curEnt
                        SolidTemp = Mesh.ConvertToSolid.Clone
                    ElseIf TypeOf curEnt Is devDept.Eyeshot.Entities.Solid Then
                        SolidTemp = CType(curEnt, devDept.Eyeshot.Entities.Solid).Clone
                    ElseIf TypeOf curEnt Is devDept.Eyeshot.Entities.Surface Then
                        SolidTemp = CType(curEnt, devDept.Eyeshot.Entities.Surface).ConvertToSolid
                    ElseIf TypeOf curEnt Is devDept.Eyeshot.Entities.PlanarSurface Then
                        SolidTemp = CType(curEnt, devDept.Eyeshot.Entities.PlanarSurface).ConvertToSolid
                    Else
                        Continue For
                    End If

                    If Not SolidTemp Is Nothing Then
                        facefound = False
                        SolidResult = New devDept.Eyeshot.Entities.Solid

                        ' Starts at -1 and is incremented at the top of each portion, so the first
                        ' portion is 0, matching the numbering in m_FaceP.
                        pl = -1

                        For Each Portion As devDept.Eyeshot.Entities.Solid.Portion In SolidTemp.Portions

                            pl += 1
                            ' SF counts the faces kept in the current portion minus one; it is
                            ' reset per portion and read after the loops at the fallback branch.
                            SF = -1
                            For Ps = 0 To Portion.Faces.Length - 1
                                DeleteByFaceFound = False
                                For j = 1 To sfac
                                    ' A face is dropped only when entity, portion and face numbers
                                    ' all match the same entry j of the three parallel arrays.
                                    If m_FaceS(j) = facenum And m_FaceP(j) = pl And m_FaceF(j) = Ps Then
                                        DeleteByFaceFound = True
                                        Exit For
                                    End If
                                Next j

                                If DeleteByFaceFound = True Then
                                    ' Only one undo snapshot is pushed per call, before the first
                                    ' face is dropped.
                                    If bInitUndo = False Then
                                        PushUndo()
                                    End If
                                    'face to be removed
                                    bInitUndo = True
                                    facefound = True
                                Else
                                    SF += 1
                                    polyline = New devDept.Eyeshot.Entities.LinearPath(New devDept.Geometry.Point3D() {})
                                    Toolpoly = New devDept.Eyeshot.Entities.LinearPath(0) {}
                                    Portion.GetFace(Ps, polyline, Toolpoly)
                                    Face = Nothing
                                    'create the plane
                                    If Not Toolpoly Is Nothing Then
                                        ' Only the first hole slot is examined: if it holds a
                                        ' path, all holes are passed to the planar surface;
                                        ' otherwise the face is built from its outline alone. The
                                        ' loop always exits after that first element.
                                        For i = 0 To Toolpoly.Length - 1
                                            If Not Toolpoly(i) Is Nothing Then
                                                'face with holes
                                                Face = SurfaceCreatePlanar(polyline, Toolpoly)
                                            Else
                                                Face = SurfaceCreatePlanar(polyline)
                                            End If
                                            Exit For
                                        Next i
                                    Else
                                        ' No holes
                                        Face = SurfaceCreatePlanar(polyline)
                                    End If
                                    'create meshface
                                    If Not Face Is Nothing Then
                                        ' The kept-face store grows one slot at a time and is
                                        ' shared across all entities, so the merge below combines
                                        ' faces from every affected entity.
                                        If SolidFaceObStore Is Nothing Then
                                            ReDim SolidFaceObStore(0)
                                        Else
                                            ReDim Preserve SolidFaceObStore(SolidFaceObStore.Length)
                                        End If
                                        SolidFaceObStore(SolidFaceObStore.Length - 1) = New devDept.Eyeshot.Entities.Mesh
                                        ' The rebuilt planar face is tessellated into a smooth
                                        ' mesh with the given tolerances and replaces the slot
                                        ' just added.
                                        SolidFaceObStore(SolidFaceObStore.Length - 1) = Face.ConvertToMesh(0.01, 1.0#, devDept.Eyeshot.Entities.Mesh.natureType.Smooth)
                                    End If

                                End If

                            Next Ps
                        Next

                        ' Only entities that lost a face while some kept-face mesh exists are
                        ' queued for removal in fEntityIndex; SW is their count.
                        If facefound = True And Not SolidFaceObStore Is Nothing Then

                            SW += 1
                            'collect the objects
                            ReDim Preserve fEntityIndex(SW - 1)
                            fEntityIndex(SW - 1) = curEnt

                        End If
                    End If
                End If
            Next

            ' Merge path: all kept faces are combined into one mesh, converted to a Solid and
            ' added on the current layer with the solid colour, and the queued source entities are
            ' removed. If the conversion yields nothing, no entity is touched and the call returns
            ' False.
            If bInitUndo = True And Not SolidFaceObStore Is Nothing Then
                SolidResult = Nothing
                SolidResult = (MergeMeshes(SolidFaceObStore)).ConvertToSolid
                If Not SolidResult Is Nothing Then

                    For ei = 1 To SW
                        MyBase.Entities.Remove(fEntityIndex(ei - 1))
                    Next

                    MyBase.Entities.Add(SolidResult, ModGeneral.m_CurrentLayer, ModGeneral.m_CurrentSolidColor)
                    MyBase.Invalidate()
                    bIsChanged = True
                    PushLast()
                    bInitUndo = True
                Else
                    bInitUndo = False
                End If

            Else
                ' Fallback when no kept face was stored at all. Example: all six faces of a box
                ' are recorded, so no face is rebuilt, SF stays -1 and the last processed entity
                ' is deleted through the selection.
                If bInitUndo = True And SF <= 0 And Not curEnt Is Nothing Then
                    'selected entity delete
                    curEnt.Selected = True
                    MyBase.Entities.DeleteSelected()
                    MyBase.Invalidate()
                    bIsChanged = True
                    PushLast()
                Else
                    bInitUndo = False
                End If
            End If

            DoDeleteSelectedFace = bInitUndo
            Exit Function

SkipThis:
            Resume Next

        End Function
        ''' <summary>
        ''' Concatenates several meshes into one by appending vertex arrays and shifting each
        ''' triangle's indices by the number of vertices collected before it. No triangles are
        ''' welded or merged. An empty input gives Nothing, and a single mesh is returned as the
        ''' same instance.
        ''' </summary>
        Private Function MergeMeshes(ByVal MyMesh1() As devDept.Eyeshot.Entities.Mesh) As devDept.Eyeshot.Entities.Mesh
            'merge meshes into one mesh for futher operations
            Dim MyCVerticle() As devDept.Geometry.Point3D = Nothing
            Dim MyCTriangle() As devDept.Geometry.IndexTriangle = Nothing
            Dim TP As Integer = MyMesh1.Length
            Dim Mcount As Integer
            Dim i As Integer
            Dim m As Integer
            Dim TCount As Integer
            Dim FinalMesh As devDept.Eyeshot.Entities.Mesh

            On Error Resume Next

            Select Case TP
                Case 0
                    Return Nothing
                Case 1
                    Return MyMesh1(0)
            End Select

            For m = 0 To TP - 1
                'treljanje coorinat
                Mcount = MyCVerticle.Count
                ReDim Preserve MyCVerticle(Mcount + MyMesh1(m).Vertices.Length - 1)

                For i = 0 To MyMesh1(m).Vertices.Length - 1
                    MyCVerticle(Mcount + i) = MyMesh1(m).Vertices(i)
                Next
                ' update triangulation
                TCount = MyCTriangle.Count
                ReDim Preserve MyCTriangle(TCount + MyMesh1(m).Triangles.Length - 1)

                For i = 0 To MyMesh1(m).Triangles.Length - 1
                    MyCTriangle(TCount + i) = New devDept.Geometry.IndexTriangle()
                    MyCTriangle(TCount + i).V1 = MyMesh1(m).Triangles(i).V1 + Mcount
                    MyCTriangle(TCount + i).V2 = MyMesh1(m).Triangles(i).V2 + Mcount
                    MyCTriangle(TCount + i).V3 = MyMesh1(m).Triangles(i).V3 + Mcount
                Next i
            Next

            ' create a new mesh
            FinalMesh = New devDept.Eyeshot.Entities.Mesh(MyCVerticle.Count, MyCTriangle.Count, CType(5, devDept.Eyeshot.Entities.Mesh.natureType))
            FinalMesh.Vertices = MyCVerticle
            FinalMesh.Triangles = MyCTriangle

            Return FinalMesh

        End Function
        ''' <summary>
        ''' Splits every selected Mesh or Solid on the current layer by MyPlane. On success, the
        ''' upper and lower pieces are added on the current layer with the solid colour and the
        ''' original entity is removed. The loop runs from the last index down, so appended pieces
        ''' and removals only shift indices that have already been visited. Returns True if any
        ''' entity was split.
        ''' </summary>
        Public Function DoSplitByPlane(ByVal MyPlane As devDept.Geometry.Plane) As Boolean
            Dim Mesh As devDept.Eyeshot.Entities.Mesh
            Dim SolidTemp As devDept.Eyeshot.Entities.Solid = Nothing
            Dim LayerName As String
            Dim ent As devDept.Eyeshot.Entities.Entity
            Dim bAdded As Boolean = False
            Dim bSelected As Boolean
            Dim facenum As Integer
            Dim ResultAdd As Integer = -1
            Dim UpperSolid() As devDept.Eyeshot.Entities.Solid = Nothing
            Dim LowerSolid() As devDept.Eyeshot.Entities.Solid = Nothing

            ' The split is applied only while the split-by-plane command is active.
            If Not CommandSplitbyPlane Then Return False

            On Error GoTo SkipThis

            For facenum = MyBase.Entities.Count - 1 To 0 Step -1
                bSelected = MyBase.Entities(facenum).Selected
                If bSelected = False Then Continue For
                ent = MyBase.Entities(facenum)

                LayerName = GetLayerName(ent)

                If Not LayerName = m_CurrentLayer Then Continue For
                If ent Is Nothing Then Continue For

                If TypeOf ent Is devDept.Eyeshot.Entities.Mesh Then
                    Mesh = ent
                    SolidTemp = Mesh.ConvertToSolid.Clone
                ElseIf TypeOf ent Is devDept.Eyeshot.Entities.Solid Then
                    SolidTemp = CType(ent, devDept.Eyeshot.Entities.Solid).Clone
                Else
                    Continue For
                End If

                If Not SolidTemp Is Nothing Then

                    UpperSolid = Nothing
                    LowerSolid = Nothing

                    ' Entities change only when SplitBy reports success; otherwise the original is
                    ' left in place.
                    If SolidTemp.SplitBy(MyPlane, UpperSolid, LowerSolid) Then

                        'register undo
                        If Not bAdded Then PushUndo()

                        bAdded = True


                        If Not UpperSolid Is Nothing Then
                            MyBase.Entities.AddRange(UpperSolid, ModGeneral.m_CurrentLayer, ModGeneral.m_CurrentSolidColor)
                        End If

                        If Not LowerSolid Is Nothing Then
                            MyBase.Entities.AddRange(LowerSolid, ModGeneral.m_CurrentLayer, ModGeneral.m_CurrentSolidColor)
                        End If

                        'remove original layer from list
                        MyBase.Entities.Remove(ent)
                    End If
                End If
            Next

            ' History, the changed flag and the redraw are updated only when at least one entity
            ' was split.
            If bAdded = True Then
                PushLast()
                bIsChanged = True
                MyBase.Invalidate()
            End If

            DoSplitByPlane = bAdded
            Exit Function

SkipThis:
            Resume Next

        End Function
        ''' <summary>
        ''' Like DoSplitByPlane, but it cuts with the shared FacePlane. Its targets are the entities
        ''' whose numbers appear in m_FaceS rather than the selected ones. Backward iteration keeps
        ''' those recorded numbers valid for indices not yet visited after a removal.
        ''' </summary>
        Public Function DoSplitByFace() As Boolean
            Dim Mesh As devDept.Eyeshot.Entities.Mesh
            Dim LayerName As String
            Dim SplitByFaceFound As Boolean
            Dim j As Integer
            Dim bAdded As Boolean = False
            Dim facenum As Integer
            Dim ResultAdd As Integer = -1
            Dim SolidTemp As devDept.Eyeshot.Entities.Solid = Nothing
            Dim UpperSolid() As devDept.Eyeshot.Entities.Solid = Nothing
            Dim LowerSolid() As devDept.Eyeshot.Entities.Solid = Nothing
            Dim sfac As Integer
            Dim curEnt As devDept.Eyeshot.Entities.Entity = Nothing


            If FaceEntityIndexes.Length = 0 Then Return False


            On Error GoTo SkipThis

            sfac = UBound(m_FaceS)
            ' Unlike DoDeleteSelectedFace, this method does not ask GetSelectedFacePlane to fill
            ' m_FaceS; with no recorded faces it simply returns False.
            If sfac = 0 Then Return False

            For facenum = MyBase.Entities.Count - 1 To 0 Step -1

                SplitByFaceFound = False

                For j = 1 To sfac
                    If m_FaceS(j) = facenum Then
                        SplitByFaceFound = True
                        Exit For
                    End If
                Next j

                LayerName = GetLayerName(MyBase.Entities(facenum))

                If SplitByFaceFound = True And LayerName = m_CurrentLayer Then
                    curEnt = MyBase.Entities(facenum)
                    If curEnt Is Nothing Then Continue For

                    If TypeOf curEnt Is devDept.Eyeshot.Entities.Mesh Then
                        Mesh = curEnt
                        SolidTemp = Mesh.ConvertToSolid.Clone
                    ElseIf TypeOf curEnt Is devDept.Eyeshot.Entities.Solid Then
                        SolidTemp = CType(curEnt, devDept.Eyeshot.Entities.Solid).Clone
                    Else
                        Continue For
                    End If

                    If Not SolidTemp Is Nothing Then

                        UpperSolid = Nothing
                        LowerSolid = Nothing

                        If SolidTemp.SplitBy(FacePlane, UpperSolid, LowerSolid) Then

                            'register undo
                            If Not bAdded Then PushUndo()

                            bAdded = True

                            If Not UpperSolid Is Nothing Then
                                MyBase.Entities.AddRange(UpperSolid, ModGeneral.m_CurrentLayer, ModGeneral.m_CurrentSolidColor)
                            End If

                            If Not LowerSolid Is Nothing Then
                                MyBase.Entities.AddRange(LowerSolid, ModGeneral.m_CurrentLayer, ModGeneral.m_CurrentSolidColor)
                            End If

                            'remove original layer from list
                            MyBase.Entities.Remove(curEnt)
                        End If
                    End If
                End If
            Next

            If bAdded = True Then
                PushLast()
                bIsChanged = True
                MyBase.Invalidate()
            End If

            DoSplitByFace = bAdded
            Exit Function

SkipThis:
            Resume Next
        End Function
#End Region
#Region "Backup Plane"

        ''' <summary>
        ''' Saves a clone of the working plane, the UCS axis end coordinates and the U/V sign flags
        ''' into the Bak_ fields for RestoreBackUpPlane. Cloning keeps later changes to mPlane from
        ''' altering the backup.
        ''' </summary>
        Public Sub GetBackUpPlane()

            BackUpPlane = mPlane.Clone()
            Bak_UCS_X1 = UCS_X1
            Bak_UCS_Y1 = UCS_Y1
            Bak_UCS_Z1 = UCS_Z1
            Bak_UCS_X2 = UCS_X2
            Bak_UCS_Y2 = UCS_Y2
            Bak_UCS_Z2 = UCS_Z2
            Bak_U_Sign = U_Sign
            Bak_V_Sign = V_Sign

        End Sub
        ''' <summary>
        ''' Requires a prior GetBackUpPlane call, because BackUpPlane is cloned here without a
        ''' handler. Cloning again lets the same backup be restored repeatedly, and SetGridPlane
        ''' reapplies the restored plane to the grid.
        ''' </summary>
        Public Sub RestoreBackUpPlane()
            mPlane = BackUpPlane.Clone()
            UCS_X1 = Bak_UCS_X1
            UCS_Y1 = Bak_UCS_Y1
            UCS_Z1 = Bak_UCS_Z1
            UCS_X2 = Bak_UCS_X2
            UCS_Y2 = Bak_UCS_Y2
            UCS_Z2 = Bak_UCS_Z2
            U_Sign = Bak_U_Sign
            V_Sign = Bak_V_Sign
            SetGridPlane(mPlane)

        End Sub
#End Region
#Region "Object Manipulator"

        ''' <summary>
        ''' When object snap is enabled and a snap point exists, updates the manipulator's
        ''' transformation so it lands on the snap. Action type 0 moves the centre fully onto the
        ''' point, type 1 moves only along the action axis, and type 2 rotates by the angle between
        ''' snap lines. Returns True only when the transformation was changed; every other path
        ''' returns the default False.
        ''' </summary>
        Private Function ObjectManipulatorSnap() As Boolean
            Dim dx As Double
            Dim dy As Double
            Dim dz As Double
            Dim VectorsCenter As devDept.Geometry.Point3D
            Dim Move As New devDept.Geometry.Transformation()
            Dim MoveMan As devDept.Geometry.Transformation
            Dim SnapLines() As devDept.Eyeshot.Entities.Line = Nothing

            On Error Resume Next
            If snap Is Nothing Then Return False

            If Me.objectSnapEnabled = True Then

                dx = 0
                dy = 0
                dz = 0

                Dim snapPositionPt As New devDept.Geometry.Point3D(snap.X, snap.Y, snap.Z)

                If ObjectManipulatoractionType = 0 Or ObjectManipulatoractionType = 1 Then

                    'move or rotate
                    VectorsCenter = Me.ObjectManipulator.Position.Clone()
                    Move = Me.ObjectManipulator.Transformation.Clone()
                    VectorsCenter.TransformBy(Move)

                    If ObjectManipulatoractionType = 0 Then
                        'move
                        dx = snapPositionPt.X - VectorsCenter.X
                        dy = snapPositionPt.Y - VectorsCenter.Y
                        dz = snapPositionPt.Z - VectorsCenter.Z
                    Else
                        ' Only the component along the action axis is kept; with the same points
                        ' and the X axis, the translation is (3,0,0).
                        Select Case ObjectManipulatoractionAxis
                            Case devDept.Geometry.Vector3D.AxisX
                                dx = snapPositionPt.X - VectorsCenter.X
                            Case devDept.Geometry.Vector3D.AxisY
                                dy = snapPositionPt.Y - VectorsCenter.Y
                            Case devDept.Geometry.Vector3D.AxisZ
                                dz = snapPositionPt.Z - VectorsCenter.Z
                        End Select
                    End If

                    MoveMan = New devDept.Geometry.Transformation()
                    MoveMan.Translation(dx, dy, dz)

                    ' The translation is composed on the left of the current transformation, so it
                    ' is applied after it, in world coordinates. The field copies and
                    ' SetObjectManipulatorOriginPosition then follow the new pose.
                    Move = MoveMan * Move
                    Me.ObjectManipulator.Transformation = Move
                    ObjectManipulatorTransformation = Me.ObjectManipulator.Transformation
                    ObjectManipulatorPosition = Me.ObjectManipulator.Position.Clone
                    SetObjectManipulatorOriginPosition()
                    Return True

                ElseIf ObjectManipulatoractionType = 2 Then

                    'rotate direct angles

                    If GetObjectManipulatorRotateSnapLines(snapPositionPt, SnapLines) Then

                        Dim strAngle1 As String
                        Dim iAngle1 As Double
                        Dim SnapLines2() As devDept.Eyeshot.Entities.Line = Nothing

                        ' The angle text has its comma replaced and is parsed, then folded into
                        ' the range -180 to 180. Examples: 400 becomes 40, 270 becomes -90, and
                        ' -30 becomes 330 and then -30.
                        strAngle1 = ReplaceComma(GetAngleBetweenLines(SnapLines, Nothing))
                        If Not strAngle1 = "" Then
                            'in degree +/- return
                            iAngle1 = ValReplaceComma(strAngle1)
                            If iAngle1 > 360 Then iAngle1 -= 360
                            If iAngle1 < 0 Then iAngle1 += 360
                            If iAngle1 > 180 Then iAngle1 = -(360 - iAngle1)

                            'rotate new lines
                            Move = Me.ObjectManipulator.Transformation.Clone()
                            MoveMan = New devDept.Geometry.Transformation()
                            MoveMan.Rotation(oMath.DegreesToRadians(iAngle1), ObjectManipulatoractionAxis, New devDept.Geometry.Point3D(0, 0, 0))
                            ReDim SnapLines2(2)

                            SnapLines2(1) = SnapLines(1).Clone
                            SnapLines2(2) = SnapLines(2).Clone

                            Call SnapLines2(1).TransformBy(MoveMan)

                            Dim Angle2 As Double = Val(ReplaceComma(GetAngleBetweenLines(SnapLines2, Nothing)))

                            ' When oMath.FnZero reports 0 for the trial result, the rotation is
                            ' rebuilt with the opposite sign of iAngle1.
                            If (oMath.FnZero(Angle2) = 0) Then
                                MoveMan = New devDept.Geometry.Transformation()
                                MoveMan.Rotation(oMath.DegreesToRadians(-iAngle1), ObjectManipulatoractionAxis, New devDept.Geometry.Point3D(0, 0, 0))
                            End If

                            ' The rotation is composed on the right, so it acts about the origin
                            ' of the manipulator's own frame before its current transformation.
                            Move *= MoveMan
                            Me.ObjectManipulator.Transformation = Move
                            ObjectManipulatorTransformation = Me.ObjectManipulator.Transformation
                            ObjectManipulatorPosition = Me.ObjectManipulator.Position.Clone
                            SetObjectManipulatorOriginPosition()
                            Return True
                        End If
                    End If

                End If

            End If

        End Function
#End Region

    End Class
End Namespace
