' Adds solid-editing commands to the drafting viewport: a chamfer cut along a solid edge, fillets
' at every corner of selected closed 2D shapes, and fillets along a set of solid edges. The
' commands draw temporary selected lines, read them back through GetSelectedShapes and then delete
' them, so the current selection is part of the data flow. DoFilletEdges fixes a working plane and
' a polygon of edge start points, then calls DoFillet3D once per edge after setting the shared
' EdgeEntity and EdgeLine fields. DoChamfer3D reads those same fields and restores mPlane before
' it returns. Undo is bracketed by PushUndo, the bPauseUndo flag and PushLast. Errors go to
' ShowErrorMessage, and execution then resumes at the next statement.
Option Explicit On
Option Strict On

Imports devDept.Eyeshot
Imports devDept.Eyeshot.Entities
Imports devDept.Geometry
Imports devDept.Graphics
Imports EdgeGrinding.ModGeneral
Imports EdgeGrinding.FunctionsSurfa
Imports EdgeGrinding.FunctionsShapes
Imports EdgeGrinding.FunctionsProfile
Imports System.ComponentModel

Namespace DraftingViewportLayoutNameSpace
    Partial Class DraftingViewportLayout
        Inherits ViewportLayout

        ''' <summary>
        ''' Cuts a chamfer at the start of EdgeLine on the solid or mesh in EdgeEntity. xV and yV
        ''' hold a polygon in working-plane coordinates, and n is taken from UboundDblX(xV). When n
        ''' is zero there is no polygon: all four quadrant chords are drawn, forming a diamond
        ''' around the edge start. Otherwise the first quadrant whose corner point lies inside the
        ''' polygon gives a single closed triangle.
        ''' </summary>
        Private Sub DoChamfer3D(ByVal xV() As Double, yV() As Double)
            On Error GoTo ErrHandle

            Dim BackupPlane As Plane
            Dim RefPoint As Point3D
            Dim ln1 As Line = Nothing
            Dim ln2 As Line = Nothing
            Dim arc1 As Arc = Nothing

            Dim arc2 As Arc = Nothing
            Dim arc3 As Arc = Nothing
            Dim arc4 As Arc = Nothing

            Dim myline1 As Line = Nothing
            Dim myline2 As Line = Nothing
            Dim myline3 As Line = Nothing
            Dim myline4 As Line = Nothing
            Dim n As Integer = UboundDblX(xV)

            If EdgeLine Is Nothing Then Exit Sub
            Dim oEdgeSolid As Solid = Nothing
            ' A mesh is converted to a solid so the Boolean operations below can use it; any other
            ' entity type leaves oEdgeSolid empty and the sub exits.
            If TypeOf EdgeEntity Is Solid Then
                oEdgeSolid = CType(EdgeEntity, Solid)

            Else
                If TypeOf EdgeEntity Is Entities.Mesh Then

                    Dim oMesh As Entities.Mesh = CType(EdgeEntity, Entities.Mesh)
                    oEdgeSolid = oMesh.ConvertToSolid()
                End If
            End If

            If oEdgeSolid Is Nothing Then Exit Sub


            ' The undo snapshot is taken before any temporary lines are added.
            PushUndo()


            Dim oCompoisteCurve As New CompositeCurve(EdgeLine)


            ' This plane sits at the edge start, with its normal along the start tangent, so it is
            ' the cross-section plane of the edge. It replaces mPlane only when n is zero;
            ' otherwise the mPlane already set by the caller is used.
            Dim oNewPlane As New Plane(oCompoisteCurve.CurveList(0).StartPoint, oCompoisteCurve.CurveList(0).TangentAt(0))

            BackupPlane = Me.mPlane
            If n = 0 Then mPlane = oNewPlane

            Dim EdgeLine1 As Line = Nothing
            Dim EdgeLine2 As Line = Nothing
            Dim EdgeLine3 As Line = Nothing

            ' Quadrant 1 uses the corner at (-d,-d) from the start point, where d is ChamferDist.
            ' With d = 2, arc1 has its center at (-2,-2) and radius 2, and runs from 0° to 90°, so
            ' it goes from (0,-2) to (-2,0).
            RefPoint = GetWorkingPlanePoint(oCompoisteCurve.StartPoint)

            RefPoint.X -= ChamferDist

            RefPoint.Y -= ChamferDist
            ' With a polygon, a corner outside it skips this quadrant and tries the next one.
            If Not n = 0 Then If Not oMath.PointInVertices(RefPoint.X, RefPoint.Y, xV, yV, 0, 0, 0, 0) Then GoTo Nr2

            RefPoint = GetRealPlanePoint(RefPoint)
            arc1 = New Arc(Me.mPlane, RefPoint, ChamferDist, oMath.DegreesToRadians(0), oMath.DegreesToRadians(90))
            arc1.Regen(0.01)
            ' Builds a closed triangle: start, then arc start, then arc end, then back to start.
            ' The GoTo Nr6 means only this quadrant is used.
            If n <> 0 Then
                EdgeLine1 = New Line(oCompoisteCurve.StartPoint, arc1.StartPoint)

                EdgeLine1.Selected = True

                Me.Entities.Add(EdgeLine1, m_CurrentLayer, m_CurrentSolidColor)

                EdgeLine3 = New Line(arc1.StartPoint, arc1.EndPoint)
                EdgeLine3.Selected = True
                Me.Entities.Add(EdgeLine3, m_CurrentLayer, m_CurrentSolidColor)

                EdgeLine2 = New Line(arc1.EndPoint, oCompoisteCurve.StartPoint)
                EdgeLine2.Selected = True
                Me.Entities.Add(EdgeLine2, m_CurrentLayer, m_CurrentSolidColor)
                GoTo Nr6
            Else
                ' With no polygon, only the chord is added, and control falls through to the other
                ' quadrants. The four chords (0,-d)–(-d,0), (-d,0)–(0,d), (0,d)–(d,0) and
                ' (d,0)–(0,-d) then form one closed diamond.
                EdgeLine3 = New Line(arc1.StartPoint, arc1.EndPoint)
                EdgeLine3.Selected = True
                Me.Entities.Add(EdgeLine3, m_CurrentLayer, m_CurrentSolidColor)

            End If
Nr2:
            RefPoint = GetWorkingPlanePoint(oCompoisteCurve.StartPoint)

            RefPoint.X -= ChamferDist
            RefPoint.Y += ChamferDist
            If Not n = 0 Then If Not oMath.PointInVertices(RefPoint.X, RefPoint.Y, xV, yV, 0, 0, 0, 0) Then GoTo Nr3
            RefPoint = GetRealPlanePoint(RefPoint)
            ' The corner is at (-d,+d); an arc from 270° to 360° runs from (-d,0) to (0,d).
            arc2 = New Arc(Me.mPlane, RefPoint, ChamferDist, oMath.DegreesToRadians(270), oMath.DegreesToRadians(360))
            arc2.Regen(0.01)
            If Not n = 0 Then
                EdgeLine1 = New Line(oCompoisteCurve.StartPoint, arc2.StartPoint)

                EdgeLine1.Selected = True

                Me.Entities.Add(EdgeLine1, m_CurrentLayer, m_CurrentSolidColor)

                myline4 = New Line(arc2.StartPoint, arc2.EndPoint)
                myline4.Selected = True
                Me.Entities.Add(myline4, m_CurrentLayer, m_CurrentSolidColor)

                EdgeLine2 = New Line(arc2.EndPoint, oCompoisteCurve.StartPoint)
                EdgeLine2.Selected = True
                Me.Entities.Add(EdgeLine2, m_CurrentLayer, m_CurrentSolidColor)
                GoTo Nr6
            Else
                myline4 = New Line(arc2.StartPoint, arc2.EndPoint)
                myline4.Selected = True
                Me.Entities.Add(myline4, m_CurrentLayer, m_CurrentSolidColor)
            End If
Nr3:
            RefPoint = GetWorkingPlanePoint(oCompoisteCurve.StartPoint)

            RefPoint.X += ChamferDist
            RefPoint.Y += ChamferDist
            If Not n = 0 Then If Not oMath.PointInVertices(RefPoint.X, RefPoint.Y, xV, yV, 0, 0, 0, 0) Then GoTo Nr4
            RefPoint = GetRealPlanePoint(RefPoint)
            ' The corner is at (d,d); an arc from 180° to 270° runs from (0,d) to (d,0).
            arc3 = New Arc(Me.mPlane, RefPoint, ChamferDist, oMath.DegreesToRadians(180), oMath.DegreesToRadians(270))
            arc3.Regen(0.01)
            If Not n = 0 Then
                EdgeLine1 = New Line(oCompoisteCurve.StartPoint, arc3.StartPoint)

                EdgeLine1.Selected = True

                Me.Entities.Add(EdgeLine1, m_CurrentLayer, m_CurrentSolidColor)

                myline3 = New Line(arc3.StartPoint, arc3.EndPoint)
                myline3.Selected = True
                Me.Entities.Add(myline3, m_CurrentLayer, m_CurrentSolidColor)

                EdgeLine2 = New Line(arc3.EndPoint, oCompoisteCurve.StartPoint)
                EdgeLine2.Selected = True
                Me.Entities.Add(EdgeLine2, m_CurrentLayer, m_CurrentSolidColor)
                GoTo Nr6
            Else
                myline3 = New Line(arc3.StartPoint, arc3.EndPoint)
                myline3.Selected = True
                Me.Entities.Add(myline3, m_CurrentLayer, m_CurrentSolidColor)

            End If
Nr4:
            ' The Do block runs exactly once. The corner is at (d,-d); an arc from 90° to 180°
            ' runs from (d,0) to (0,-d), which closes the diamond.
            Do
                RefPoint = GetWorkingPlanePoint(oCompoisteCurve.StartPoint)

                RefPoint.X += ChamferDist
                RefPoint.Y -= ChamferDist
                If Not n = 0 Then If Not oMath.PointInVertices(RefPoint.X, RefPoint.Y, xV, yV, 0, 0, 0, 0) Then GoTo Nr6
                RefPoint = GetRealPlanePoint(RefPoint)
                arc4 = New Arc(Me.mPlane, RefPoint, ChamferDist, (oMath.DegreesToRadians(90)), (oMath.DegreesToRadians(180)))
                arc4.Regen(0.01)
                Exit Do
            Loop
            If Not n = 0 Then
                EdgeLine1 = New Line(oCompoisteCurve.StartPoint, arc4.StartPoint)

                EdgeLine1.Selected = True

                Me.Entities.Add(EdgeLine1, m_CurrentLayer, m_CurrentSolidColor)

                myline2 = New Line(arc4.StartPoint, arc4.EndPoint)
                myline2.Selected = True
                Me.Entities.Add(myline2, m_CurrentLayer, m_CurrentSolidColor)
                ' Chamfer 3D
                EdgeLine2 = New Line(arc4.EndPoint, oCompoisteCurve.StartPoint)
                EdgeLine2.Selected = True

                Me.Entities.Add(EdgeLine2, m_CurrentLayer, m_CurrentSolidColor)

            Else
                myline2 = New Line(arc4.StartPoint, arc4.EndPoint)
                myline2.Selected = True
                Me.Entities.Add(myline2, m_CurrentLayer, m_CurrentSolidColor)
            End If

Nr6:
            ' The temporary lines are still selected, so GetSelectedShapes (1-based) returns them.
            ' The first closed shape becomes the cutting profile in mPlane.
            Dim MyScreenPoints As New List(Of Point3D)

            ReDim MyShapePoints(0)
            ReDim MyEntN(0)
            ReDim MyParent(0)
            Dim oProfile As CompositeCurve = Nothing

            If GetSelectedShapes(MyShapePoints, MyEntN, MyParent) > 0 Then
                For I As Integer = 1 To UBound(MyShapePoints)
                    MyScreenPoints = CType(MyShapePoints(I), List(Of Point3D))


                    If IsClosed(MyScreenPoints) Then

                        oProfile = GetCompositeCurve(MyScreenPoints, Me.mPlane)
                        Exit For
                    End If
                Next I
            End If

            ' Removes the temporary lines whether or not a closed profile was found.
            DeleteSelectedEntities()

            If Not oProfile Is Nothing Then
                Dim PathLength As Double = EdgeLine.Length

                ' Delete shape that was used for the chamfer creation.
                Dim oSolid As Solid = Nothing
                Dim dLngth As Double = 1.0

                Dim xDir As Double = 0.0
                Dim yDir As Double = 0.0
                ' The extrusion depth is the edge length times dLngth (1.0), applied along the
                ' working-plane normal. For example, a 50-unit edge gives a 50-unit prism.
                Dim zDir As Double = dLngth * PathLength
                '' select Extrusion vector
                Dim oVector As Vector3D = GetRealVector(xDir, yDir, zDir)

                Dim oDeleteSolid As Solid = SolidExtrudeClose(oProfile, Nothing, oVector)

                Dim bIntersect As Boolean
                ' With a polygon, the intersection test chooses between subtracting and uniting.
                ' With no polygon, the prism is always subtracted.
                If Not n = 0 Then
                    bIntersect = Solid.Intersection(oEdgeSolid, oDeleteSolid) IsNot Nothing
                Else
                    bIntersect = True
                End If

                If bIntersect Then
                    ' Break apart solid
                    Dim myDiff() As Solid = Solid.Difference(oEdgeSolid, oDeleteSolid)
                    If Not myDiff Is Nothing Then

                        Me.Entities.Remove(EdgeEntity)
                        myDiff(0).ColorMethod = colorMethodType.byLayer

                        Me.Entities.Add(myDiff(0), m_CurrentLayer, m_CurrentSolidColor)
                        ' The newly added solid becomes SelectedFaceEntity, so a following call
                        ' can work on the result.
                        SelectedFaceEntity = Me.Entities(Entities.Count - 1)

                        Me.Entities.Regen()

                        bIsChanged = True
                    End If
                Else

                    ' When the prism does not touch the solid, the two are united instead. Every
                    ' resulting solid is added with the current layer and color.
                    Dim myUn() As Solid = Nothing

                    ReDim myUn(1)
                    myUn(0) = oEdgeSolid
                    myUn(1) = oDeleteSolid

                    Dim myUnion() As Solid = Solid.Union(myUn)
                    If Not myUnion Is Nothing Then
                        Me.Entities.Remove(EdgeEntity)

                        Dim myColl = myUnion.Count
                        Dim myCounter As Integer
                        For myCounter = 1 To myColl
                            ' Break apart solid

                            myUnion(myCounter - 1).ColorMethod = colorMethodType.byLayer
                            myUnion(myCounter - 1).Color = m_CurrentSolidColor
                            Me.Entities.Add(myUnion(myCounter - 1), m_CurrentLayer, m_CurrentSolidColor)

                        Next
                        SelectedFaceEntity = Me.Entities(Entities.Count - 1)

                        Me.Entities.Regen()

                        bIsChanged = True
                    End If

                End If
            End If
            ' Restores the plane that was saved before the quadrant work.
            mPlane = BackupPlane
            Me.Invalidate()

            Exit Sub
' Reports the error, then Resume Next continues after the failing statement, so the plane restore
' and redraw still run.
ErrHandle:
            ShowErrorMessage(Err.Description, "Sub DoChamfer3D", "DraftingViewportLayout.vb")
            Resume Next
        End Sub
        ''' <summary>
        ''' Fillets every corner of each selected closed shape with FilletRadius. Each shape is
        ''' split into segment lines. Each neighbouring pair is passed through
        ''' DoArcFilletTwoEntities, and the trimmed lines feed back into the list, so every line
        ''' ends up trimmed at both ends.
        ''' </summary>
        Public Sub DoFilletArcManyEntities(ByVal FilletRadius As Double)
            On Error Resume Next
            Dim I As Integer
            Dim J As Integer
            Dim myLinearPath As LinearPath

            Dim myCounterUndo As Integer = 0
            Dim oSolid As Solid = Nothing
            Dim ln1 As Line
            Dim MyVertices() As Point3D
            Dim Index1 As Long, Index2 As Long
            ' A zero radius leaves everything untouched, with no undo entry.
            If FilletRadius = 0 Then Exit Sub
            On Error GoTo ErrHandle


            Dim MyScreenPoints As New List(Of Point3D)

            ReDim MyShapePoints(0)
            ReDim MyEntN(0)
            ReDim MyParent(0)

            Dim oProfile As CompositeCurve = Nothing
            Dim oLinesList As New List(Of Line)
            Dim bPaused As Boolean = bPauseUndo
            If GetSelectedShapes(MyShapePoints, MyEntN, MyParent) > 0 Then
                For I = 1 To UBound(MyShapePoints)
                    oLinesList.Clear()
                    MyScreenPoints = CType(MyShapePoints(I), List(Of Point3D))


                    ' Segment J runs from vertex J-1 to vertex J. For example, a closed square
                    ' with 5 vertices, where the last equals the first, gives 4 lines.
                    If IsClosed(MyScreenPoints) Then
                        myLinearPath = New LinearPath(MyScreenPoints)

                        MyVertices = myLinearPath.Vertices
                        For J = 1 To MyVertices.Length - 1

                            Index2 = J + 1
                            ln1 = New Line(myLinearPath.Vertices(J - 1), myLinearPath.Vertices(CInt(Index2 - 1)))


                            oLinesList.Add(ln1)
                        Next
                    End If

                    ' A shape that gave no lines, such as an open one, is skipped.
                    If oLinesList Is Nothing Then GoTo Nr0
                    If oLinesList.Count = 0 Then GoTo Nr0
                    ' Cycle the edges to make ISO

                    For Index1 = 1 To oLinesList.Count

                        ' On the first corner across all shapes, undo is pushed once and then
                        ' paused, and the selected source shapes are deleted.
                        myCounterUndo = myCounterUndo + 1
                        If myCounterUndo = 1 Then
                            PushUndo()
                            bPauseUndo = True
                            DeleteSelectedEntities() ' Delete shape that was used ' for the chamfer creation.
                        End If


                        Dim Line1 As Line = Nothing
                        Dim Line2 As Line = Nothing

                        Line1 = CType(oLinesList(CInt(Index1 - 1)).Clone, Line)
                        ' Pairs wrap around the shape. With 4 lines the pairs are (0,1), (1,2),
                        ' (2,3) and (3,0).
                        If Index1 = oLinesList.Count Then
                            Index2 = 0

                        Else
                            Index2 = Index1
                        End If

                        Line2 = CType(oLinesList(CInt(Index2)).Clone, Line)


                        ' DoArcFilletTwoEntities works on the selection, so only the two cloned
                        ' lines are left selected.
                        ClearAllSelection()


                        Line1.Selected = True
                        Me.Entities.Add(Line1)

                        Line2.Selected = True
                        Me.Entities.Add(Line2)

                        ' Do Fillet 3D
                        DoArcFilletTwoEntities(FilletRadius)

                        Dim nCount As Integer = Entities.Count
                        For X = nCount - 1 To nCount - 3 Step -1
                            Dim oEnt As Entity = Me.Entities(X)
                            If TypeOf oEnt Is Line Then
                                If X = nCount - 3 Then
                                    oLinesList(CInt(Index1 - 1)) = CType(oEnt, Line)
                                Else
                                    If X = nCount - 1 Then
                                        oLinesList(CInt(Index2)) = CType(oEnt, Line)
                                    End If
                                End If
                                Me.Entities.Remove(oEnt)

                            End If
                        Next
                    Next
                    ' The final trimmed lines are added only after all corners of the shape are
                    ' done.
                    For Index1 = 1 To oLinesList.Count
                        Me.Entities.Add(CType(oLinesList(CInt(Index1 - 1)).Clone, Line))
                    Next
Nr0:
                Next
            End If
            ' The undo flag is restored, the view refreshed and PushLast called only if at least
            ' one corner was processed. ClearAll runs in every case.
            If (Not myCounterUndo = 0) Then
                bPauseUndo = bPaused
                Me.Entities.Regen()

                Me.Invalidate()
                bIsChanged = True
                PushLast()
            End If
            ClearAll()

            Exit Sub
ErrHandle:
            ShowErrorMessage(Err.Description, "Sub DoFilletArcManyEntities", "DraftingViewportLayout.vb")
            Resume Next
        End Sub
        ''' <summary>
        ''' Fillets each line in EdgeLines on the solid that owns the first edge, by calling
        ''' DoFillet3D once per edge. A zero radius or an empty EdgeLines exits at once.
        ''' </summary>
        Public Sub DoFilletEdges(ByVal FilletArc As Double)

            On Error GoTo ErrHandle
            If FilletArc = 0 Then Exit Sub
            Dim I As Integer
            Dim bPaused As Boolean = bPauseUndo
            If EdgeLines Is Nothing Then Exit Sub

            Dim oPlane As Plane
            Dim oSolid As Solid = Nothing


            oPlane = New Plane()

            ' The plane passes through the first edge's ends and the last edge's start. If those
            ' points are collinear, the last edge's end is tried instead. If both fail, the sub
            ' exits before undo is touched.
            oPlane.CreateFromPoints(EdgeLines(0).StartPoint, EdgeLines(0).EndPoint, EdgeLines(EdgeLines.Count - 1).StartPoint)
            If Not oPlane.IsValid Then
                oPlane.CreateFromPoints(EdgeLines(0).StartPoint, EdgeLines(0).EndPoint, EdgeLines(EdgeLines.Count - 1).EndPoint)
            End If

            If Not oPlane.IsValid Then
                Exit Sub
            End If


            GetLinearPathsByPlane(oSolid, oPlane, False, Nothing, False)

            EraseItemsToDelete()

            ' bPauseUndo is held True for the per-edge loop and restored to its earlier value at
            ' the end.
            PushUndo()
            ' Push Undo sub
            bPauseUndo = True
            ' If no solid owns the first edge, the loop is skipped, but the redraw and PushLast
            ' below still run.
            SelectedFaceEntity = GetSolidByEdgeLine(EdgeLines(0))

            If Not SelectedFaceEntity Is Nothing Then
                If EdgeLines.Count <> 0 Then

                    Dim RefPoint As Point3D = New Point3D(0, 0, 0), xV() As Double, yV() As Double
                    Dim oSelectedPlane, BackupPlane As Plane

                    ' mPlane becomes the cross-section plane at the first edge's start, with its
                    ' normal along that edge's tangent.
                    oSelectedPlane = New Plane(EdgeLines(0).StartPoint, EdgeLines(0).TangentAt(0))
                    BackupPlane = Me.mPlane

                    Dim dummyPath As New LinearPath(New Point3D() {})

                    mPlane = oSelectedPlane
                    ' The arrays are filled 1-based at I+1, with index 0 left unused; for example,
                    ' 3 edges fill indices 1 to 3.
                    ReDim xV(EdgeLines.Count)

                    ReDim yV(EdgeLines.Count)
                    For I = 0 To EdgeLines.Count - 1

                        RefPoint = GetWorkingPlanePoint(EdgeLines(I).StartPoint)
                        oSelectedPlane = New Plane(EdgeLines(I).StartPoint, EdgeLines(I).TangentAt(0))
                        ' If any edge's start-tangent plane differs from the first edge's plane,
                        ' the arrays shrink to a single element and filling stops. DoFillet3D then
                        ' gets no polygon.
                        If oSelectedPlane.Equation <> Me.mPlane.Equation Then
                            ReDim xV(0)
                            ReDim yV(0)
                            Exit For
                        End If

                        xV(I + 1) = RefPoint.X
                        yV(I + 1) = RefPoint.Y
                    Next
                    For I = 0 To EdgeLines.Count - 1
                        ' Reassigned on each pass, so every call uses SelectedFaceEntity as it
                        ' stands after the previous call.
                        EdgeEntity = SelectedFaceEntity

                        EdgeLine = CType(EdgeLines(I).Clone, Line)

                        DoFillet3D(xV, yV)


                    Next

                    ' Restores the plane saved before the loop.
                    mPlane = BackupPlane
                End If
            End If


            Me.Invalidate()
            bIsChanged = True
            PushLast()
            ClearAll()


            ' Restored after PushLast, so the pause covers the whole command.
            bPauseUndo = bPaused

            Exit Sub
' Reports the error, then resumes at the next statement.
ErrHandle:
            ShowErrorMessage(Err.Description, "Sub DoFilletEdges", "DraftingViewportLayout.vb")
            Resume Next

        End Sub
    End Class
End Namespace
