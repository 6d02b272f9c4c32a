' Groups the drawing's entities into geometry for later steps: one method builds a plane from the
' selected entities on the current layer, and the other splits entities into shapes and puts them
' in order. GetSelectedEntitiesPlane gathers vertex coordinates into 1-based parallel X, Y and Z
' arrays until it has a closed set of at least three points, then builds a Plane from three of
' them. GetSelectedShapes gets shapes from FindShapes and, once, removes the entities of duplicate
' shapes inside an undo step before searching again. It then works out each closed shape's nesting
' depth, smallest enclosing parent and vertex order, and returns the points mapped through
' GetRealPlanePoint. Both methods report errors through ShowErrorMessage and then carry on at the
' statement after the one that failed.
Imports devDept
Imports devDept.Eyeshot
Imports devDept.Geometry
Imports devDept.Graphics
Imports devDept.Eyeshot.Entities
Imports EdgeGrinding.Entity

Namespace DraftingViewportLayoutNameSpace


    Partial Class DraftingViewportLayout
        Inherits ViewportLayout

        ''' <summary>
        ''' Returns True after the first entity that leaves more than two collected points marked as
        ''' closed, with SelPlane and point3da filled from those points. Returns False when no
        ''' entity does, and in that case neither ByRef argument is assigned.
        ''' </summary>
        Public Function GetSelectedEntitiesPlane(ByRef SelPlane As Plane, ByRef point3da As Point3D()) As Boolean
            ' The three arrays are indexed together and read from index 1 upward. Lines and Points
            ' add to them across entities, while every other curve type replaces their contents
            ' with its own vertices.
            Dim SelPointArrayX() As Double
            Dim SelPointArrayY() As Double
            Dim SelPointArrayZ() As Double
            Dim k As Integer
            '¼öÁ¤
            On Error GoTo ErrorHandler

            ' ClosedShello is reset for each entity, but the arrays persist, so endpoints from
            ' several selected lines build up into one set.
            For i = 0 To Entities.Count - 1
                Dim ClosedShello As Boolean = False
                Dim ent As Entities.Entity = Entities(i)
                Dim EntityLayerName As String = GetLayerName(ent)
                ' Only selected entities whose layer name from GetLayerName equals m_CurrentLayer
                ' add points.
                If ent.Selected = True And EntityLayerName = m_CurrentLayer Then
                    If TypeOf ent Is Entities.Line Then
                        Dim Lineo As Entities.Line = CType(ent, Entities.Line)
                        'À¯´ÏÅ©ÇÑ Á¡Ã³¸®
                        For k = 1 To UboundDblX(SelPointArrayX)
                            If New Geometry.Point3D(SelPointArrayX(k), SelPointArrayY(k), SelPointArrayZ(k)) = Lineo.StartPoint Then GoTo Line_StartPoint_Duplicated
                        Next
                        ' All three arrays grow by one together, because each point is read back
                        ' by the same index from each of them.
                        ReDim Preserve SelPointArrayX(UboundDblX(SelPointArrayX) + 1)
                        ReDim Preserve SelPointArrayY(UboundDblX(SelPointArrayY) + 1)
                        ReDim Preserve SelPointArrayZ(UboundDblX(SelPointArrayZ) + 1)
                        SelPointArrayX(UboundDblX(SelPointArrayX)) = Lineo.StartPoint.X
                        SelPointArrayY(UboundDblX(SelPointArrayY)) = Lineo.StartPoint.Y
                        SelPointArrayZ(UboundDblX(SelPointArrayZ)) = Lineo.StartPoint.Z

Line_StartPoint_Duplicated:
                        For k = 1 To UboundDblX(SelPointArrayX)
                            If New Geometry.Point3D(SelPointArrayX(k), SelPointArrayY(k), SelPointArrayZ(k)) = Lineo.EndPoint Then GoTo Line_EndPoint_Duplicated
                        Next
                        ReDim Preserve SelPointArrayX(UboundDblX(SelPointArrayX) + 1)
                        ReDim Preserve SelPointArrayY(UboundDblX(SelPointArrayY) + 1)
                        ReDim Preserve SelPointArrayZ(UboundDblX(SelPointArrayZ) + 1)
                        SelPointArrayX(UboundDblX(SelPointArrayX)) = Lineo.EndPoint.X
                        SelPointArrayY(UboundDblX(SelPointArrayY)) = Lineo.EndPoint.Y
                        SelPointArrayZ(UboundDblX(SelPointArrayZ)) = Lineo.EndPoint.Z

Line_EndPoint_Duplicated:
                        ' Three unique line endpoints count as a closed set. For example, lines
                        ' (0,0)-(5,0) and (5,0)-(5,3) leave the points (0,0), (5,0) and (5,3).
                        If UboundDblX(SelPointArrayX) >= 3 Then ClosedShello = True

                    ElseIf TypeOf ent Is Entities.Point Then
                        Dim oPoint As Entities.Point = CType(ent, Entities.Point)
                        'À¯´ÏÅ©ÇÑ Á¡Ã³¸®
                        For k = 1 To UboundDblX(SelPointArrayX)
                            If New Geometry.Point3D(SelPointArrayX(k), SelPointArrayY(k), SelPointArrayZ(k)) = oPoint.StartPoint Then GoTo oPoint_StartPoint_Duplicated
                        Next
                        ReDim Preserve SelPointArrayX(UboundDblX(SelPointArrayX) + 1)
                        ReDim Preserve SelPointArrayY(UboundDblX(SelPointArrayY) + 1)
                        ReDim Preserve SelPointArrayZ(UboundDblX(SelPointArrayZ) + 1)
                        SelPointArrayX(UboundDblX(SelPointArrayX)) = oPoint.StartPoint.X
                        SelPointArrayY(UboundDblX(SelPointArrayY)) = oPoint.StartPoint.Y
                        SelPointArrayZ(UboundDblX(SelPointArrayZ)) = oPoint.StartPoint.Z
oPoint_StartPoint_Duplicated:
                        If UboundDblX(SelPointArrayX) >= 3 Then ClosedShello = True

                    ElseIf TypeOf ent Is Entities.LinearPath Then
                        Dim LinearPathEntity As Entities.LinearPath = CType(ent, Entities.LinearPath)
                        ' An empty LinearPath jumps past the plane check to the next entity and
                        ' leaves the arrays as they were.
                        If LinearPathEntity.Vertices.Count = 0 Then GoTo LinearPath_Duplicated
                        ' ReDim without Preserve drops any points gathered from earlier lines.
                        ' Vertex j-1 is stored at index j, so slot 0 stays unused.
                        ReDim SelPointArrayX(LinearPathEntity.Vertices.Count)
                        ReDim SelPointArrayY(LinearPathEntity.Vertices.Count)
                        ReDim SelPointArrayZ(LinearPathEntity.Vertices.Count)
                        For j = 1 To LinearPathEntity.Vertices.Count
                            SelPointArrayX(j) = LinearPathEntity.Vertices(j - 1).X
                            SelPointArrayY(j) = LinearPathEntity.Vertices(j - 1).Y
                            SelPointArrayZ(j) = LinearPathEntity.Vertices(j - 1).Z
                        Next
                        ' The path counts as closed when its first and last vertices match in X
                        ' and Y; Z is not compared.
                        If SelPointArrayX(1) = SelPointArrayX(UboundDblX(SelPointArrayX)) And SelPointArrayY(1) = SelPointArrayY(UboundDblX(SelPointArrayY)) Then ClosedShello = True

                    ElseIf TypeOf ent Is Entities.EllipticalArc Then
                        Dim EllipticalArcEntity As Entities.EllipticalArc = CType(ent, Entities.EllipticalArc)
                        Dim StartPoint As Point3D = EllipticalArcEntity.StartPoint
                        Dim EndPoint As Point3D = EllipticalArcEntity.EndPoint
                        ReDim SelPointArrayX(EllipticalArcEntity.Vertices.Count)
                        ReDim SelPointArrayY(EllipticalArcEntity.Vertices.Count)
                        ReDim SelPointArrayZ(EllipticalArcEntity.Vertices.Count)
                        For j = 1 To EllipticalArcEntity.Vertices.Count
                            SelPointArrayX(j) = EllipticalArcEntity.Vertices(j - 1).X
                            SelPointArrayY(j) = EllipticalArcEntity.Vertices(j - 1).Y
                            SelPointArrayZ(j) = EllipticalArcEntity.Vertices(j - 1).Z
                        Next
                        If SelPointArrayX(1) = SelPointArrayX(UboundDblX(SelPointArrayX)) And SelPointArrayY(1) = SelPointArrayY(UboundDblX(SelPointArrayY)) Then ClosedShello = True

                    ElseIf TypeOf ent Is Entities.Curve Then
                        Dim CurveEntity As Entities.Curve = CType(ent, Entities.Curve)
                        Dim StartPoint As Point3D = CurveEntity.StartPoint
                        Dim EndPoint As Point3D = CurveEntity.EndPoint
                        ReDim SelPointArrayX(CurveEntity.Vertices.Count)
                        ReDim SelPointArrayY(CurveEntity.Vertices.Count)
                        ReDim SelPointArrayZ(CurveEntity.Vertices.Count)
                        For j = 1 To CurveEntity.Vertices.Count
                            SelPointArrayX(j) = CurveEntity.Vertices(j - 1).X
                            SelPointArrayY(j) = CurveEntity.Vertices(j - 1).Y
                            SelPointArrayZ(j) = CurveEntity.Vertices(j - 1).Z
                        Next
                        If SelPointArrayX(1) = SelPointArrayX(UboundDblX(SelPointArrayX)) And SelPointArrayY(1) = SelPointArrayY(UboundDblX(SelPointArrayY)) Then ClosedShello = True

                    ElseIf TypeOf ent Is Entities.CompositeCurve Then
                        Dim CompositeCurveEntity As Entities.CompositeCurve = CType(ent, Entities.CompositeCurve)
                        Dim StartPoint As Point3D = CompositeCurveEntity.StartPoint
                        Dim EndPoint As Point3D = CompositeCurveEntity.EndPoint
                        ReDim SelPointArrayX(CompositeCurveEntity.Vertices.Count)
                        ReDim SelPointArrayY(CompositeCurveEntity.Vertices.Count)
                        ReDim SelPointArrayZ(CompositeCurveEntity.Vertices.Count)
                        For j = 1 To CompositeCurveEntity.Vertices.Count
                            SelPointArrayX(j) = CompositeCurveEntity.Vertices(j - 1).X
                            SelPointArrayY(j) = CompositeCurveEntity.Vertices(j - 1).Y
                            SelPointArrayZ(j) = CompositeCurveEntity.Vertices(j - 1).Z
                        Next
                        If SelPointArrayX(1) = SelPointArrayX(UboundDblX(SelPointArrayX)) And SelPointArrayY(1) = SelPointArrayY(UboundDblX(SelPointArrayY)) Then ClosedShello = True

                    ElseIf TypeOf ent Is Entities.Arc Then '¿ø È£
                        Dim ArcEntity As Arc = CType(ent, Arc)
                        Dim StartPoint As Point3D = ArcEntity.StartPoint
                        Dim EndPoint As Point3D = ArcEntity.EndPoint
                        Dim Center As Point3D = ArcEntity.Center
                        Dim Radius As Double = ArcEntity.Radius
                        ReDim SelPointArrayX(ArcEntity.Vertices.Count)
                        ReDim SelPointArrayY(ArcEntity.Vertices.Count)
                        ReDim SelPointArrayZ(ArcEntity.Vertices.Count)
                        For j = 1 To ArcEntity.Vertices.Count
                            SelPointArrayX(j) = ArcEntity.Vertices(j - 1).X
                            SelPointArrayY(j) = ArcEntity.Vertices(j - 1).Y
                            SelPointArrayZ(j) = ArcEntity.Vertices(j - 1).Z
                        Next
                        ' An Arc counts as closed by the same first-and-last X and Y test used for
                        ' the other curve types.
                        If SelPointArrayX(1) = SelPointArrayX(UboundDblX(SelPointArrayX)) And SelPointArrayY(1) = SelPointArrayY(UboundDblX(SelPointArrayY)) Then ClosedShello = True
                    ElseIf TypeOf ent Is Entities.Circle Then
                        Dim CircleEntity As Circle = CType(ent, Circle)
                        Dim Center As Point3D = CircleEntity.Center
                        Dim Radius As Double = CircleEntity.Radius
                        ReDim SelPointArrayX(CircleEntity.Vertices.Count)
                        ReDim SelPointArrayY(CircleEntity.Vertices.Count)
                        ReDim SelPointArrayZ(CircleEntity.Vertices.Count)
                        For j = 1 To CircleEntity.Vertices.Count
                            SelPointArrayX(j) = CircleEntity.Vertices(j - 1).X
                            SelPointArrayY(j) = CircleEntity.Vertices(j - 1).Y
                            SelPointArrayZ(j) = CircleEntity.Vertices(j - 1).Z
                        Next
                        ' A Circle is always treated as closed, whatever its vertices are.
                        ClosedShello = True

                    ElseIf TypeOf ent Is Entities.Ellipse Then
                        Dim ellipseEntity As Entities.Ellipse = CType(ent, Entities.Ellipse)
                        Dim pCenter As Point3D = ellipseEntity.Center
                        Dim rx As Double = ellipseEntity.RadiusX
                        Dim ry As Double = ellipseEntity.RadiusY
                        ReDim SelPointArrayX(ellipseEntity.Vertices.Count)
                        ReDim SelPointArrayY(ellipseEntity.Vertices.Count)
                        ReDim SelPointArrayZ(ellipseEntity.Vertices.Count)
                        For j = 1 To ellipseEntity.Vertices.Count
                            SelPointArrayX(j) = ellipseEntity.Vertices(j - 1).X
                            SelPointArrayY(j) = ellipseEntity.Vertices(j - 1).Y
                            SelPointArrayZ(j) = ellipseEntity.Vertices(j - 1).Z
                        Next
                        ' An Ellipse is likewise always treated as closed.
                        ClosedShello = True

                    End If
                    'Àå¿øÇüÀÌ¸é

                End If

                ' This test runs after every entity, including ones that were skipped, so the
                ' arrays built up so far can finish the method here.
                If UboundDblX(SelPointArrayX) > 2 And ClosedShello = True Then
                    ' All collected points are copied into the zero-based point3da for the caller,
                    ' not just the three used for the plane.
                    ReDim point3da(UboundDblX(SelPointArrayX) - 1)
                    For j = 1 To UboundDblX(SelPointArrayX)
                        point3da(j - 1) = New Geometry.Point3D(SelPointArrayX(j), SelPointArrayY(j), SelPointArrayZ(j))
                    Next
                    Dim countD As Integer
                    ' Checks the pairs (0,1), (0,2) and (1,2) of the first three points for a pair
                    ' that shares exactly two coordinates. For points (0,0,0), (1,1,0) and
                    ' (1,2,0), only pair (1,2) shares both X and Z, so k becomes 0.
                    For kkk = 0 To 1
                        For jj = kkk + 1 To 2
                            countD = 0
                            If point3da(kkk).X = point3da(jj).X Then countD += +1
                            If point3da(kkk).Y = point3da(jj).Y Then countD += +1
                            If point3da(kkk).Z = point3da(jj).Z Then countD += +1
                            If countD = 2 Then
                                ' k is the remaining point of the three. Because jj always exceeds
                                ' kkk, only the first half of each Or can ever match.
                                If kkk = 0 And jj = 1 Or kkk = 1 And jj = 0 Then
                                    k = 2
                                ElseIf kkk = 1 And jj = 2 Or kkk = 2 And jj = 1 Then
                                    k = 0
                                ElseIf kkk = 0 And jj = 2 Or kkk = 2 And jj = 0 Then
                                    k = 1
                                End If
                                ' The matched pair goes first and the remaining point last. For
                                ' the example above, the plane is built from (1,1,0), (1,2,0) and
                                ' (0,0,0).
                                SelPlane = New Plane(point3da(kkk), point3da(jj), point3da(k))
                                GoTo SetPlaneSuccess
                            End If
                        Next
                    Next
                    ' Used when no pair shares exactly two coordinates; the first three points go
                    ' in their stored order.
                    SelPlane = New Plane(point3da(0), point3da(1), point3da(2))
SetPlaneSuccess:
                    Return True
                End If

' Jump target for an empty LinearPath, so the plane check is skipped for that entity.
LinearPath_Duplicated:

            Next i
            GetSelectedEntitiesPlane = False
            Exit Function


' Resume Next continues at the statement after the one that failed, so an error inside the loops
' does not end the method; it goes on with whatever state the arrays are in.
ErrorHandler:
            ShowErrorMessage(Err.Description, "Function GetSelectedEntitiesPlane", "DraftingViewportLayout.vb")
            Resume Next
        End Function

        ''' <summary>
        ''' Returns the number of shapes found, or 0 if there are none. ClosedShapePoints(i) holds a
        ''' List of Point3D, h(i) an Integer array of entity indices from index 1, and Parent(i) the
        ''' index of the smallest enclosing shape or 0. All of these are 1-based, with slot 0
        ''' unused.
        ''' </summary>
        Private Function GetSelectedShapes(ByRef ClosedShapePoints() As Object, ByRef h() As Object, ByRef Parent() As Integer) As Long
            '¼öÁ¤
            On Error GoTo ErrorHandler

            Dim ArrayX() As Double
            Dim ArrayY() As Double
            Dim ArrayZ() As Double
            Dim _ArrayX() As Double
            Dim _ArrayY() As Double
            Dim _ArrayZ() As Double
            Dim i As Integer
            Dim j As Integer
            Dim k As Integer
            ' CLev(i) counts how many closed shapes fully contain shape i.
            Dim CLev() As Integer
            Dim Shapes() As Integer = Nothing
            Dim EtilityArray(,) As Object = Nothing
            Dim IsClosedShape() As Boolean = Nothing

            '¼öÁ¤
            Dim Entity_Index() As Integer = Nothing
            ' Counts passes through the search, so the duplicate removal can happen only on the
            ' first pass.
            Dim CountEnt As Integer = 0


' Re-entry point after the removal; every array below is rebuilt from a new FindShapes result.
Repeat_Delete_Dup_vShapeEntity:
            CountEnt = CountEnt + 1


            'Shape¸¦ »õ·Î ãÀ¸¸é¼­ ¸¹ÀÌ ¿øÀ» ½çÁÖ¸é µ¿ÀÏÇÑ EntityÀÇ Shape¸¦ Ã£°í ÇÊ¿ä¾ø´Â°ÍÀ» Áö¿î´Ù
            Dim vShapeData As Integer = FindShapes(Entities, 2, 0, 0, Entity_Index, Shapes, EtilityArray, IsClosedShape, False)

            ' With no shapes, the ByRef arrays are left exactly as the caller passed them.
            If vShapeData = 0 Then
                GetSelectedShapes = 0
                Exit Function
            End If
            ReDim ClosedShapePoints(vShapeData)
            ReDim h(vShapeData)
            ReDim Parent(vShapeData)
            ReDim CLev(vShapeData)

            '¼öÁ¤
            Dim Area(vShapeData) As Double
            Dim CenterX(vShapeData) As Double
            Dim CenterY(vShapeData) As Double


            For i = 1 To vShapeData
                ' Rows 13, 14 and 15 of EtilityArray hold a shape's X, Y and Z vertex arrays. A
                ' value of 0 in row 16 is treated as a closed shape throughout this method.
                ArrayX = EtilityArray(13, i)
                ArrayY = EtilityArray(14, i)

                ' Only closed shapes get an area and centre, so open shapes keep 0 for both.
                If EtilityArray(16, i) = 0 Then
                    oMath.VerticesArea(ArrayX, ArrayY, Area(i))
                    oMath.VerticesCenter(ArrayX, ArrayY, CenterX(i), CenterY(i))
                End If
            Next

            '¼öÁ¤
            Dim NumberOfDuplicatedShape As Integer = 0
            Dim ArrayIndex() As Integer
            ReDim ArrayIndex(0)

            ' Shapes i and j count as duplicates when their areas and centres agree within 0.001
            ' and every vertex matches in X and Y within 0.001, in the same order and from the
            ' same start. Open shapes all share area and centre 0, so they are compared on their
            ' vertices alone.
            For i = 1 To vShapeData - 1
                For j = i + 1 To vShapeData
                    If Math.Abs(Area(i) - Area(j)) < 0.001 And Math.Abs(CenterX(i) - CenterX(j)) < 0.001 And Math.Abs(CenterY(i) - CenterY(j)) < 0.001 Then
                        ArrayX = EtilityArray(13, i)
                        _ArrayX = EtilityArray(13, j)
                        If UboundDblX(ArrayX) = UboundDblX(_ArrayX) Then
                            ArrayY = EtilityArray(14, i)
                            _ArrayY = EtilityArray(14, j)
                            Dim bSameShapeX As Boolean = True
                            For k = 1 To UboundDblX(ArrayX)
                                If Not (Math.Abs(ArrayX(k) - _ArrayX(k)) < 0.001 And Math.Abs(ArrayY(k) - _ArrayY(k)) < 0.001) Then
                                    bSameShapeX = False
                                    Exit For
                                End If
                            Next
                            If bSameShapeX = True Then
                                NumberOfDuplicatedShape = NumberOfDuplicatedShape + 1
                                ' Entry k of Shapes gives the shape index for Entity_Index(k).
                                ' Only the entities of the later shape j are gathered, so the
                                ' first copy stays. The same entity can be gathered more than
                                ' once, which the Contains check below handles.
                                For k = 1 To UBound(Entity_Index)
                                    If Shapes(k) = j Then
                                        ReDim Preserve ArrayIndex(UBound(ArrayIndex) + 1)
                                        ArrayIndex(UBound(ArrayIndex)) = Entity_Index(k)
                                    End If
                                Next
                            End If
                        End If
                    End If
                Next
            Next

            ' Removal happens on the first pass only, so a second pass that still finds duplicates
            ' goes on with them in place.
            If NumberOfDuplicatedShape <> 0 And CountEnt = 1 Then
                'Áßº¹ ShapeµéÀÇ Entity Áß¿¡¼­ ¿ø·¡ ¼±ÅÃµÇ¾ú´ø Entity°¡ ¸¹À¸¸é À­± ½Å±Ô·Î »ý¼ºµÈ ¼±ÅÃµÈ и 
                'Áßº¹µÈ ¼±ÅÃÇÑ°Í ¸ÕÀú Áö¿ì¸é ¿ø·¡ ¼±ÅÃÇÑ °ÍÀÌ ÃÑµµ¸é ¼±ÅÃÇÏÁö ¾ÊÀº°Í¸¸ ³²°Ô µÇ´Ù.
                PushUndo()
                ' Entity references are gathered before anything is removed, because the indices
                ' in ArrayIndex refer to positions that would shift once removal starts.
                Dim RemoveList As New List(Of Entities.Entity)
                For i = 1 To UBound(ArrayIndex)
                    If Not RemoveList.Contains(Entities.Item(ArrayIndex(i))) Then RemoveList.Add(Entities.Item(ArrayIndex(i)))
                Next
                For Each RemoveEnt As Entities.Entity In RemoveList
                    RemoveEnt.Selected = False
                    Entities.Remove(RemoveEnt)
                Next
                ' PushUndo before and PushLast after bracket the removals.
                PushLast()
                bIsChanged = True
                ' Searches again, because the removed entities change the shape list and its
                ' indices.
                GoTo Repeat_Delete_Dup_vShapeEntity
            End If


            For i = 1 To vShapeData
                ArrayX = EtilityArray(13, i)
                ArrayY = EtilityArray(14, i)
                ArrayZ = EtilityArray(15, i)

                Dim countD As Integer

                '¼öÁ¤
                Dim CX, CY, RX, RY As Double
                ' The bounds CX, CY, RX and RY are taken from shape i and passed to each
                ' PointInVertices test against it.
                oMath.VerticesBorder(ArrayX, ArrayY, CX, CY, RX, RY)

                If EtilityArray(16, i) = 0 Then

                    ' Shape j is inside shape i only when every one of j's vertices tests inside
                    ' i. Parent keeps the container with the smallest area. For nested squares of
                    ' area 100, 50 and 10, the innermost gets CLev 2 and the area-50 square as its
                    ' parent.
                    For j = 1 To vShapeData
                        If j <> i Then
                            countD = 0
                            _ArrayX = EtilityArray(13, j)
                            _ArrayY = EtilityArray(14, j)
                            _ArrayZ = EtilityArray(15, j)

                            For k = 1 To UBound(_ArrayX)
                                If oMath.PointInVertices(_ArrayX(k), _ArrayY(k), ArrayX, ArrayY, CX, CY, RX, RY) Then
                                    countD = countD + 1
                                End If
                            Next
                            If countD = UBound(_ArrayX) Then
                                CLev(j) = CLev(j) + 1
                                If Parent(j) = 0 Then     '»õ·Î Ã£ÀºÅ©±â°¡ ÀÌÀü Parent Å©±â º¸´Ù ¸ÕÀú ¹ß°ßµÇ¸é..È¥¶õ¹æÁöÀ§ÇÔ
                                    Parent(j) = i
                                ElseIf Area(Parent(j)) > Area(i) Then
                                    Parent(j) = i
                                End If
                            End If
                        End If
                    Next j
                End If
                '¼öÁ¤
                ArrayIndex = New Integer(0) {}
                ' Collects the entity indices belonging to shape i from index 1 upward, giving the
                ' caller the entities that make up each shape.
                For k = 1 To UBound(Entity_Index)
                    If Shapes(k) = i Then
                        ReDim Preserve ArrayIndex(UBound(ArrayIndex) + 1)
                        ArrayIndex(UBound(ArrayIndex)) = Entity_Index(k)
                    End If
                Next
                h(i) = ArrayIndex
            Next i

            For i = 1 To vShapeData
                ArrayX = EtilityArray(13, i)
                ArrayY = EtilityArray(14, i)
                ArrayZ = EtilityArray(15, i)

                '¼öÁ¤
                Dim _SelectedShapeX As New List(Of Geometry.Point3D)
                Dim iA As Geometry.Point3D


                If EtilityArray(16, i) = 0 Then
                    ' At odd depth, ReverceVerticesX is called when IsClockwise is True; at even
                    ' depth, it is called when IsClockwise is False. So an outer boundary and a
                    ' shape nested inside a hole are handled one way, and a hole the other.
                    If CLev(i) Mod 2 = 1 Then  '±êÀÌ È¦¼ö¸é

                        '¸¸¾à ctw¸é ccw·Î ¹Ù²ãÁØ´Ù
                        If oMath.IsClockwise(ArrayX, ArrayY) = True Then
                            ReverceVerticesX(ArrayX, ArrayY, ArrayZ)
                        End If
                    Else '±êÀÌ Â¦¼ö¸é(È¦¼ö°¡ ¾Æ´Ï¸é)
                        '¼öÁ¤
                        Parent(i) = 0
                        If oMath.IsClockwise(ArrayX, ArrayY) = False Then ReverceVerticesX(ArrayX, ArrayY, ArrayZ)
                    End If
                End If

                '¼öÁ¤
                _SelectedShapeX.Clear()
                ' Each vertex, with its Z taken from row 15, passes through GetRealPlanePoint
                ' before being stored.
                For k = 1 To UBound(ArrayX)
                    iA = New Geometry.Point3D
                    iA.X = ArrayX(k)
                    iA.Y = ArrayY(k)
                    iA.Z = ArrayZ(k)
                    _SelectedShapeX.Add(GetRealPlanePoint(iA))
                Next


                If EtilityArray(16, i) = 0 Then  'Closed ShapeÀÎ°æ¿ì¿¡´Â
                    '¼öÁ¤
                    If Not IsClosed(_SelectedShapeX) Then

                        '¼öÁ¤
                        iA = New Geometry.Point3D
                        iA.X = ArrayX(1)
                        iA.Y = ArrayY(1)
                        iA.Z = ArrayZ(1)
                        iA = GetRealPlanePoint(iA)
                        _SelectedShapeX.Add(iA)
                    End If
                End If

                ClosedShapePoints(i) = _SelectedShapeX
            Next

            ' The count equals the highest valid index in ClosedShapePoints, h and Parent.
            GetSelectedShapes = vShapeData


            Exit Function
ErrorHandler:
            ShowErrorMessage(Err.Description, "Function GetSelectedShapes", "DraftingViewportLayout.vb")
            Resume Next
        End Function


    End Class


End Namespace
