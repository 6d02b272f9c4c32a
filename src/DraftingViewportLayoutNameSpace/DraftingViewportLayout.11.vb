' Converts selected drawing entities on the current layer into new geometry inside the drafting
' viewport. DoProjectEntities flattens each selected entity onto mPlane and adds the result as new
' points or polylines. DoLoft builds a lofted surface from two or more selected profile curves and
' removes those profiles. GetSweepRail joins the selected open curves into one composite rail.
' Each public routine follows the same order: PushUndo once before the first change, then Regen,
' Invalidate, setting bIsChanged, PushLast, and finally ClearAll to reset selection state.
Imports devDept.Graphics
Imports devDept.Eyeshot
Imports devDept.Eyeshot.Entities
Imports devDept.Geometry
Imports System.ComponentModel

Namespace DraftingViewportLayoutNameSpace
    Partial Friend Class DraftingViewportLayout
        Inherits ViewportLayout

        ''' <summary>
        ''' Each projected entity is added to the current layer with the current colour; the source
        ''' entity is left in place and only deselected. Curved and solid entities come back as
        ''' polylines built from their vertices, so the result is a faceted approximation.
        ''' </summary>
        Public Sub DoProjectEntities()
            ' Any failing statement is skipped and execution goes on with the next one, so a bad
            ' entity yields a partial or missing projection instead of stopping the whole pass.
            On Error Resume Next

            Dim h1, i1 As Integer
            Dim l_LinearPath, l_TempEntity As LinearPath
            ' nUndoCount counts every entity added. Only its first increment triggers PushUndo, so
            ' the whole projection is a single undo step.
            Dim nUndoCount, k As Integer
            nUndoCount = 0

            Entities.Regen()
            Me.Refresh()
            Me.Invalidate()

            Me.Cursor = Cursors.WaitCursor
            Application.DoEvents()


' Each branch below ends with GoTo L0, which restarts the For Each from the first entity once
' Entities has been changed. Deselecting the source just before the jump keeps it from matching
' again, so the restarts stop once no selected entity on the current layer remains to convert.
L0:         For Each l_Entity As Entity In Entities
                Dim l_LayerName As String = GetLayerName(l_Entity)

                If l_Entity.Selected And l_LayerName = m_CurrentLayer Then
                    Me.Cursor = Cursors.WaitCursor


                    ' TypeOf is also true for derived types, so an entity that passes several of
                    ' these checks takes the first matching branch.
                    If TypeOf l_Entity Is Entities.Point Then

                        nUndoCount += 1
                        If nUndoCount = 1 Then PushUndo()
                        Dim pA, pB As Entities.Point

                        ' Project gives the point's coordinates within mPlane and PointAt turns
                        ' them back into a 3D point on the plane, which drops the component along
                        ' the plane normal. The same pair of calls flattens every vertex in the
                        ' branches below.
                        pA = New Entities.Point(mPlane.PointAt(mPlane.Project(CType(l_Entity, Entities.Point).StartPoint)))
                        Entities.Add(pA, m_CurrentLayer, m_CurrentColor)

                        l_Entity.Selected = False
                        Me.Invalidate()
                        GoTo L0

                    ElseIf TypeOf l_Entity Is Line Then

                        nUndoCount += 1
                        If nUndoCount = 1 Then PushUndo()
                        Dim pL As Line
                        pL = New Line(mPlane.PointAt(mPlane.Project(CType(l_Entity, Line).StartPoint)), mPlane.PointAt(mPlane.Project(CType(l_Entity, Line).EndPoint)))

                        pL.LineWeight = m_CurrentLineWeight
                        ' The line weight is stored on the entity, but LineWeightMethod is set to
                        ' byLayer, so the layer's weight is the one drawn.
                        pL.LineWeightMethod = colorMethodType.byLayer

                        Entities.Add(pL, m_CurrentLayer, m_CurrentColor)
                        l_Entity.Selected = False
                        Me.Invalidate()
                        GoTo L0

                    ElseIf TypeOf l_Entity Is LinearPath Then
                        ' The new path is sized to match the source's vertex count and then filled
                        ' index by index, so the copy has exactly one projected vertex per
                        ' original vertex.
                        l_LinearPath = New LinearPath(New Point3D() {})

                        Dim l_OLinearPath As LinearPath
                        l_OLinearPath = CType(l_Entity, LinearPath)
                        l_LinearPath.Vertices = New Point3D(l_OLinearPath.Vertices.Length - 1) {}
                        Dim nln As Integer
                        nln = l_OLinearPath.Vertices.Length
                        For h1 = 1 To nln
                            l_LinearPath.Vertices(h1 - 1) = mPlane.PointAt(mPlane.Project(l_OLinearPath.Vertices(h1 - 1)))
                        Next
                        nUndoCount += 1
                        If nUndoCount = 1 Then PushUndo()

                        l_LinearPath.LineWeight = m_CurrentLineWeight
                        l_LinearPath.LineWeightMethod = colorMethodType.byLayer
                        Entities.Add(l_LinearPath, m_CurrentLayer, m_CurrentColor)

                        l_Entity.Selected = False

                        Me.Invalidate()
                        GoTo L0

                    ElseIf TypeOf l_Entity Is Arc Then
                        l_LinearPath = New LinearPath(New Point3D() {})

                        ' The arc's Vertices are wrapped in a temporary LinearPath so it can be
                        ' flattened in the same way as a polyline.
                        l_TempEntity = New LinearPath(CType(l_Entity, Arc).Vertices)

                        l_LinearPath.Vertices = New Point3D(l_TempEntity.Vertices.Length - 1) {}

                        Dim nln As Integer
                        nln = l_TempEntity.Vertices.Length
                        For h1 = 1 To nln
                            l_LinearPath.Vertices(h1 - 1) = mPlane.PointAt(mPlane.Project(l_TempEntity.Vertices(h1 - 1)))
                        Next
                        nUndoCount += 1
                        If nUndoCount = 1 Then PushUndo()

                        l_LinearPath.LineWeight = m_CurrentLineWeight
                        l_LinearPath.LineWeightMethod = colorMethodType.byLayer
                        Entities.Add(l_LinearPath, m_CurrentLayer, m_CurrentColor)
                        l_Entity.Selected = False
                        Me.Invalidate()
                        GoTo L0

                    ElseIf TypeOf l_Entity Is Circle Then
                        l_LinearPath = New LinearPath(New Point3D() {})

                        l_TempEntity = New LinearPath(CType(l_Entity, Circle).Vertices)
                        l_LinearPath.Vertices = New Point3D(l_TempEntity.Vertices.Length - 1) {}

                        Dim nln As Integer
                        nln = l_TempEntity.Vertices.Length
                        For h1 = 1 To nln
                            l_LinearPath.Vertices(h1 - 1) = mPlane.PointAt(mPlane.Project(l_TempEntity.Vertices(h1 - 1)))
                        Next
                        nUndoCount += 1
                        If nUndoCount = 1 Then PushUndo()

                        l_LinearPath.LineWeight = m_CurrentLineWeight
                        l_LinearPath.LineWeightMethod = colorMethodType.byLayer
                        Entities.Add(l_LinearPath, m_CurrentLayer, m_CurrentColor)
                        l_Entity.Selected = False
                        Me.Invalidate()
                        GoTo L0

                    ElseIf TypeOf l_Entity Is Ellipse Then
                        ' Ellipse, Curve and CompositeCurve go through the same steps as Arc and
                        ' Circle, using their Vertices as the polyline to flatten.
                        l_LinearPath = New LinearPath(New Point3D() {})
                        l_TempEntity = New LinearPath(CType(l_Entity, Ellipse).Vertices)
                        l_LinearPath.Vertices = New Point3D(l_TempEntity.Vertices.Length - 1) {}

                        For h1 = 1 To l_TempEntity.Vertices.Length
                            l_LinearPath.Vertices(h1 - 1) = mPlane.PointAt(mPlane.Project(l_TempEntity.Vertices(h1 - 1)))
                        Next
                        nUndoCount += 1
                        If nUndoCount = 1 Then PushUndo()

                        l_LinearPath.LineWeight = m_CurrentLineWeight
                        l_LinearPath.LineWeightMethod = colorMethodType.byLayer
                        Entities.Add(l_LinearPath, m_CurrentLayer, m_CurrentColor)
                        l_Entity.Selected = False
                        Me.Invalidate()
                        GoTo L0
                    ElseIf TypeOf l_Entity Is Curve Then
                        l_LinearPath = New LinearPath(New Point3D() {})
                        l_TempEntity = New LinearPath(CType(l_Entity, Curve).Vertices)
                        l_LinearPath.Vertices = New Point3D(l_TempEntity.Vertices.Length - 1) {}

                        For h1 = 1 To l_TempEntity.Vertices.Length
                            l_LinearPath.Vertices(h1 - 1) = mPlane.PointAt(mPlane.Project(l_TempEntity.Vertices(h1 - 1)))
                        Next
                        nUndoCount += 1
                        If nUndoCount = 1 Then PushUndo()

                        l_LinearPath.LineWeight = m_CurrentLineWeight
                        l_LinearPath.LineWeightMethod = colorMethodType.byLayer
                        Entities.Add(l_LinearPath, m_CurrentLayer, m_CurrentColor)

                        l_Entity.Selected = False
                        Me.Invalidate()
                        GoTo L0
                    ElseIf TypeOf l_Entity Is CompositeCurve Then
                        l_LinearPath = New LinearPath(New Point3D() {})
                        l_TempEntity = New LinearPath(CType(l_Entity, CompositeCurve).Vertices)
                        l_LinearPath.Vertices = New Point3D(l_TempEntity.Vertices.Length - 1) {}

                        Dim nln As Integer
                        nln = l_TempEntity.Vertices.Length
                        For h1 = 1 To nln
                            l_LinearPath.Vertices(h1 - 1) = mPlane.PointAt(mPlane.Project(l_TempEntity.Vertices(h1 - 1)))
                        Next
                        nUndoCount += 1
                        If nUndoCount = 1 Then PushUndo()

                        l_LinearPath.LineWeight = m_CurrentLineWeight
                        l_LinearPath.LineWeightMethod = colorMethodType.byLayer
                        Entities.Add(l_LinearPath, m_CurrentLayer, m_CurrentColor)

                        l_Entity.Selected = False
                        Me.Invalidate()
                        GoTo L0
                    Else
                        ' Any entity that matched none of the curve types ends up here. Solids,
                        ' meshes and planar surfaces become a Solid whose faces are projected. Any
                        ' other type leaves l_Solid as Nothing, so the entity stays selected and
                        ' the loop simply moves on.
                        Dim l_Solid As Solid = Nothing

                        If TypeOf l_Entity Is Solid Then
                            l_Solid = CType(CType(l_Entity, Solid).Clone, Solid)
                        ElseIf TypeOf l_Entity Is Mesh Then
                            ' Meshes and planar surfaces are converted to a Solid first, so the
                            ' face walk below can handle all three kinds the same way.
                            l_Solid = CType(CType(l_Entity, Mesh).ConvertToSolid.Clone, Solid)
                        ElseIf TypeOf l_Entity Is PlanarSurface Then
                            l_Solid = CType(CType(l_Entity, Surface).ConvertToSolid(0.001, 0.0).Clone, Solid)
                        End If

                        If Not IsNothing(l_Solid) Then

                            For Each aP As Solid.Portion In l_Solid.Portions
                                ' Faces are visited by index because GetFace takes a face index.
                                ' Count is taken through LINQ on the Faces enumeration.
                                For [iF] As Integer = 0 To System.Linq.Enumerable.Count(aP.Faces) - 1
                                    l_TempEntity = New LinearPath(New Point3D() {})
                                    Dim sloop(0) As LinearPath

                                    ' GetFace fills l_TempEntity with one boundary path for the
                                    ' face and sloop with any further loops. Each of these is
                                    ' projected and added as its own polyline.
                                    aP.GetFace([iF], l_TempEntity, sloop)
                                    If l_TempEntity IsNot Nothing Then
                                        l_LinearPath = New LinearPath(New Point3D() {})

                                        l_LinearPath.Vertices = New Point3D(l_TempEntity.Vertices.Length - 1) {}

                                        Dim nln As Integer
                                        nln = l_TempEntity.Vertices.Length
                                        For h1 = 1 To nln
                                            l_LinearPath.Vertices(h1 - 1) = mPlane.PointAt(mPlane.Project(l_TempEntity.Vertices(h1 - 1)))
                                        Next
                                        nUndoCount += 1
                                        If nUndoCount = 1 Then PushUndo()

                                        l_LinearPath.LineWeight = m_CurrentLineWeight
                                        l_LinearPath.LineWeightMethod = colorMethodType.byLayer
                                        Entities.Add(l_LinearPath, m_CurrentLayer, m_CurrentColor)
                                    End If

                                    If Not sloop Is Nothing Then
                                        For k = 0 To sloop.Length - 1
                                            l_LinearPath = New LinearPath(New Point3D() {})
                                            l_LinearPath.Vertices = New Point3D(sloop(k).Vertices.Length - 1) {}

                                            Dim nln As Integer
                                            nln = sloop(k).Vertices.Length
                                            For h1 = 1 To nln
                                                l_LinearPath.Vertices(h1 - 1) = mPlane.PointAt(mPlane.Project(sloop(k).Vertices(h1 - 1)))
                                            Next
                                            nUndoCount += 1
                                            If nUndoCount = 1 Then PushUndo()

                                            l_LinearPath.LineWeight = m_CurrentLineWeight
                                            l_LinearPath.LineWeightMethod = colorMethodType.byLayer
                                            Entities.Add(l_LinearPath, m_CurrentLayer, m_CurrentColor)

                                        Next
                                    End If
                                Next
                            Next

                            ' The solid is deselected only after every face of every portion has
                            ' been added. It is then treated like the curve cases and the scan
                            ' restarts.
                            l_Entity.Selected = False
                            Me.Invalidate()
                            GoTo L0
                        End If
                    End If
                    'end of category projections
                End If
            Next


            ' nUndoCount is an Integer used as a condition, so any non-zero count counts as true.
            ' When nothing was projected, no regen or PushLast happens.
            If nUndoCount Then
                Entities.Regen()
                Me.Invalidate()
                bIsChanged = True
                PushLast()
            End If

            ' ClearAll runs whether or not anything was projected, so the user always leaves this
            ' command with its working state reset.
            ClearAll()
            Me.Cursor = Cursors.Default 'set back cursor


        End Sub

        ''' <summary>
        ''' Each selected profile on the current layer becomes a point list and then a
        ''' CompositeCurve via Get3DCompositeCurve. Selected entities of any other type are
        ''' deselected. With two or more profiles, Surface.Loft builds the surfaces; these are added
        ''' with the solid colour and the source profiles are removed.
        ''' </summary>
        Public Sub DoLoft()
            On Error GoTo L0

            Dim l_nIndexes() As Integer = Nothing
            Dim l_LinearPath As LinearPath = Nothing
            Dim l_CompositeCurve As CompositeCurve = Nothing
            Dim l_iCurve As List(Of ICurve) = Nothing
            Dim l_3dPOints As List(Of Point3D) = Nothing

            ' This replaces the earlier handler, so from here on a failing statement is skipped
            ' rather than jumping to L0.
            On Error Resume Next

            l_iCurve = New List(Of ICurve)()
            ' Slot 0 of l_nIndexes is a placeholder. Real positions are stored from slot 1 upward,
            ' which is why the removal loop stops at 1.
            ReDim Preserve l_nIndexes(0)

            Dim j, k, nIndex As Integer
            nIndex = 0
            For Each l_Entity As Entity In Entities
                ' nIndex counts every entity, selected or not, so nIndex - 1 is the zero-based
                ' position of the current entity in Entities.
                nIndex += 1
                Dim l_LayerName As String = GetLayerName(l_Entity)

                If l_Entity.Selected And l_LayerName = m_CurrentLayer Then

                    l_LinearPath = Nothing

                    If TypeOf l_Entity Is LinearPath Then
                        l_LinearPath = CType(CType(l_Entity, LinearPath).Clone, LinearPath)
                    ElseIf TypeOf l_Entity Is Circle Then
                        l_LinearPath = New LinearPath(New Point3D() {})
                        ' Circle, Ellipse, Curve and CompositeCurve all contribute their Vertices
                        ' as the profile's points.
                        l_LinearPath.Vertices = CType(l_Entity, Circle).Vertices
                    ElseIf TypeOf l_Entity Is Ellipse Then
                        l_LinearPath = New LinearPath(New Point3D() {})
                        l_LinearPath.Vertices = CType(l_Entity, Ellipse).Vertices
                    ElseIf TypeOf l_Entity Is Curve Then
                        l_LinearPath = New LinearPath(New Point3D() {})
                        l_LinearPath.Vertices = CType(l_Entity, Curve).Vertices
                    ElseIf TypeOf l_Entity Is CompositeCurve Then
                        l_LinearPath = New LinearPath(New Point3D() {})
                        l_LinearPath.Vertices = CType(l_Entity, CompositeCurve).Vertices
                    ElseIf TypeOf l_Entity Is Line Then
                        ' A line becomes a two-vertex path, start point then end point, so it can
                        ' serve as a straight profile.
                        Dim l_Line As Line = CType(CType(l_Entity, Line).Clone, Line)
                        l_LinearPath = New LinearPath(New Point3D() {})
                        l_LinearPath.Vertices = New Point3D(1) {}
                        l_LinearPath.Vertices(0) = l_Line.StartPoint
                        l_LinearPath.Vertices(1) = l_Line.EndPoint
                    End If
                    If Not IsNothing(l_LinearPath) Then
                        l_3dPOints = New List(Of Point3D)()
                        For k = 1 To l_LinearPath.Vertices.Length
                            l_3dPOints.Add(l_LinearPath.Vertices(k - 1))
                        Next
                        ' The array grows by one for each accepted profile, so it always holds one
                        ' placeholder plus one position per curve in l_iCurve.
                        ReDim Preserve l_nIndexes(UBound(l_nIndexes) + 1)
                        l_nIndexes(UBound(l_nIndexes)) = nIndex - 1
                        l_CompositeCurve = Get3DCompositeCurve(l_3dPOints)
                        l_iCurve.Add(l_CompositeCurve)
                    Else
                        l_Entity.Selected = False
                    End If
                End If

            Next

            ' A loft needs at least two profiles. With fewer, the selection is cleared and nothing
            ' is added.
            If l_iCurve.Count < 2 Then
                ClearAllSelection()
                GoTo L1
            End If

            Me.Cursor = Cursors.WaitCursor

            ' Profiles are passed in the order the entities appear in Entities, which sets the
            ' order in which the loft passes through them.
            Dim l_oFeatures As Surface() = Surface.Loft(l_iCurve, 1)
            Me.Cursor = Cursors.Default

            If l_oFeatures IsNot Nothing Then
                If l_oFeatures.Length > 0 Then

                    PushUndo()

                    ' The new surfaces are appended after all the existing entities, so the
                    ' positions saved in l_nIndexes still point at the original profiles.
                    Entities.AddRange(l_oFeatures, m_CurrentLayer, m_CurrentSolidColor)

                    If Not l_nIndexes Is Nothing Then
                        ' Removing from the highest saved position down keeps lower positions
                        ' valid. For example, with profiles at positions 2 and 5 the array is {0,
                        ' 2, 5}; position 5 is removed first and position 2 is unaffected.
                        For j = UBound(l_nIndexes) To 1 Step -1
                            Entities.Remove(Entities(l_nIndexes(j)))
                        Next
                        l_nIndexes = Nothing
                    End If


                    Entities.Regen()
                    Me.Invalidate()
                    bIsChanged = True
                    PushLast()
                End If
            Else
                ' A Nothing result from Loft is reported by showing whatever error description is
                ' pending.
                MsgBox(Err.Description)
            End If

L1:

            l_nIndexes = Nothing
            ClearAll()
            Exit Sub
' Shows the error through ShowErrorMessage and then continues at the statement after the one that
' failed.
L0:
            ShowErrorMessage(Err.Description, "Sub DoLoft", "DraftingViewportLayout.vb")
            Resume Next

        End Sub

        ''' <summary>
        ''' Builds a single rail curve. Selected lines and open arcs are added directly as segments.
        ''' The last selected open LinearPath, CompositeCurve or Curve is taken as a polyline and
        ''' split into straight segments, which are appended after them.
        ''' </summary>
        Private Function GetSweepRail() As CompositeCurve

            On Error GoTo L0
            Dim l_Points() As Point3D
            Dim l_ICurveR() As ICurve = Nothing
            Dim l_LinearPathR As LinearPath = Nothing

            Dim nRailCount As Integer
            For Each l_Entity As Entity In Entities
                Dim l_LayerName As String = GetLayerName(l_Entity)

                If l_Entity.Selected And l_LayerName = m_CurrentLayer Then
                    ' Lines are cloned before they are added, while arcs further down are added as
                    ' the existing entity objects themselves.
                    If TypeOf l_Entity Is Line Then
                        Dim l_Line As Line = CType(CType(l_Entity, Line).Clone, Line)
                        nRailCount += 1
                        ReDim Preserve l_ICurveR(nRailCount - 1)
                        l_ICurveR(nRailCount - 1) = l_Line
                    ElseIf TypeOf l_Entity Is LinearPath Then
                        Dim l_LinearPath As LinearPath = CType(CType(l_Entity, LinearPath).Clone, LinearPath)
                        ' Closed polylines and curves are ignored, so only open shapes can act as
                        ' the polyline part of the rail.
                        If Not l_LinearPath.IsClosed Then
                            ' Each qualifying path overwrites l_LinearPathR, so when several are
                            ' selected only the last one in entity order is used.
                            l_LinearPathR = l_LinearPath
                        End If
                    ElseIf TypeOf l_Entity Is Arc Then
                        Dim l_Arc As Arc = CType(l_Entity, Arc)
                        If Not l_Arc.IsClosed Then
                            nRailCount += 1
                            ReDim Preserve l_ICurveR(nRailCount - 1)
                            l_ICurveR(nRailCount - 1) = l_Arc
                        End If
                    ElseIf TypeOf l_Entity Is CompositeCurve Then
                        Dim l_CompositeCurve7 As CompositeCurve = CType(CType(l_Entity, CompositeCurve).Clone, CompositeCurve)
                        If Not l_CompositeCurve7.IsClosed Then
                            ' The curve is sampled at a spacing of 0.1 along its length, turning
                            ' it into a polyline whose vertices become the rail segments.
                            l_Points = l_CompositeCurve7.GetPointsByLength(0.1)
                            l_LinearPathR = New LinearPath(l_Points)
                        End If
                    ElseIf TypeOf l_Entity Is Curve Then
                        Dim l_Curve As Curve = CType(CType(l_Entity, Curve).Clone, Curve)
                        If Not l_Curve.IsClosed Then
                            l_Points = l_Curve.GetPointsByLength(0.1)
                            l_LinearPathR = New LinearPath(l_Points)
                        End If
                    End If
                End If
            Next
            Dim i As Integer
            Dim l_Line2 As Line
            If l_LinearPathR IsNot Nothing Then
                ' A polyline with n vertices has n - 1 segments, so the array needs nRailCount + n
                ' - 1 slots, which means an upper bound of nRailCount + n - 2. For example, 2
                ' lines plus a 4-vertex path give an upper bound of 4, which is 5 slots.
                ReDim Preserve l_ICurveR(nRailCount + l_LinearPathR.Vertices.Count - 2)

                ' Consecutive vertices i - 1 and i form each segment, in path order, after any
                ' lines and arcs already collected.
                For i = 1 To l_LinearPathR.Vertices.Count - 1
                    nRailCount += 1
                    l_Line2 = New Line(l_LinearPathR.Vertices(i - 1), l_LinearPathR.Vertices(i))
                    l_ICurveR(nRailCount - 1) = l_Line2
                Next
            End If
            ' The composite curve keeps the order of l_ICurveR: lines and arcs in entity order,
            ' followed by the polyline segments.
            GetSweepRail = New CompositeCurve(l_ICurveR)
            Exit Function
' Reports the error and resumes at the statement after the failing one, so the function can still
' reach the composite-curve construction.
L0:
            ShowErrorMessage(Err.Description, "Sub GetSweepRail", "DraftingViewportLayout.vb")
            Resume Next

        End Function


    End Class
End Namespace
