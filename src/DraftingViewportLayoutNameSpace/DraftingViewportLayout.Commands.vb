' Turns the current layer's selected drawing entities into 3D geometry. It sweeps a closed section
' along a rail into a solid or into planar surfaces, breaks solids, meshes and planar surfaces
' into one planar surface per face, and fills closed outlines with planar surfaces, using closed
' child outlines as holes. The commands talk to each other through the selection. Each one
' deselects what must survive, then calls DeleteSelectedEntities to remove the source geometry,
' and brackets its changes with PushUndo and PushLast. DoSweep's uncapped mode relies on this: it
' leaves only the new solid selected, then calls DoSolidsToSurface.
Imports System.Math
Imports devDept.Eyeshot
Imports devDept.Geometry
Imports devDept.Eyeshot.Entities
Imports System.ComponentModel

Imports devDept.Eyeshot.Translators

Namespace DraftingViewportLayoutNameSpace

    Partial Friend Class DraftingViewportLayout
        Inherits ViewportLayout

        ''' <summary>
        ''' SeepType 1 sweeps with end caps. SeepType 2 sweeps without caps and then converts the
        ''' solid into planar surfaces. Any other value leaves SweepCaps at its default False and
        ''' keeps the uncapped solid as it is.
        ''' </summary>
        Public Sub DoSweep(SeepType As Integer)
            On Error GoTo ERH
            Dim RevPlane As Boolean
            Dim SolidPlane As Plane = Nothing
            Dim ShapeLine As LinearPath = Nothing
            Dim RailLine As LinearPath = Nothing
            Dim MyEnt As Circle
            Dim MyElip As Ellipse
            Dim Points() As Point3D
            Dim Region1 As CompositeCurve = Nothing
            Dim Region2 As Entity = Nothing
            Dim MyPoints As List(Of Point3D) = Nothing
            Dim TryCount As Integer
            Dim I As Integer
            Dim MyEntItem1 As Entity = Nothing
            Dim MyEntItem2 As Entity = Nothing
            Dim Ok As Boolean
            Dim IsError As Boolean
            Dim SweepCaps As Boolean
            Dim PrevPause As Boolean

            Dim MyErr As String = ""
            ' From here a failing statement is skipped rather than jumping to ERH, which is what
            ' lets the sweep loop read Solid.Sweep's failure text from Err.Description.
            On Error Resume Next
            PushUndo()
            ' The previous bPauseUndo value is saved so it can be restored at the end, and the
            ' flag stays True for the whole command.
            PrevPause = bPauseUndo
            bPauseUndo = True

            ' First pass: find the cross section among selected entities on the current layer. A
            ' circle or ellipse is taken at once. A linear path, curve or composite curve is used
            ' only if it is closed; an open one resets RailLine so it cannot be mistaken for a
            ' section later.
            For Each ent As Entity In Me.Entities
                Dim layer As String = GetLayerName(ent)
                If ent.Selected And layer = m_CurrentLayer Then
                    If TypeOf ent Is LinearPath Then
                        RailLine = CType(CType(ent, LinearPath).Clone, LinearPath)
                    ElseIf TypeOf ent Is Circle Then ' circle would be cross section and first picked for a profile rail
                        Region2 = CType(CType(ent, Circle).Clone, Entity)
                        MyEnt = CType(CType(ent, Circle).Clone, Circle)
                        ' Sampling at a spacing of one hundredth of the radius gives many points;
                        ' for radius 10 the spacing is 0.1. The second point, the centre and the
                        ' point about halfway around then span the circle's own plane.
                        Points = MyEnt.GetPointsByLength(MyEnt.Radius / 100)
                        SolidPlane = New Plane(Points(1), MyEnt.Center, Points(Points.Length / 2))
                        ' Deselecting the section keeps it out of DeleteSelectedEntities before
                        ' the rail is added; MyEntItem1 keeps it so it can be deleted after a
                        ' successful sweep.
                        ent.Selected = False
                        MyEntItem1 = ent
                        Exit For

                    ElseIf TypeOf ent Is Ellipse Then ' Ellipse would be cross section and first picked for a profile rail
                        Region2 = CType(CType(ent, Ellipse).Clone, Entity)
                        MyElip = CType(CType(ent, Ellipse).Clone, Ellipse)
                        Points = MyElip.GetPointsByLength(MyElip.RadiusX / 100)
                        SolidPlane = New Plane(Points(1), MyElip.Center, Points(Points.Length / 2))
                        ent.Selected = False
                        MyEntItem1 = ent
                        Exit For

                    ElseIf TypeOf ent Is Curve Then
                        ' Curve vertices are copied into an empty LinearPath so the closure test
                        ' and the point list below work the same as for a polyline.
                        RailLine = New LinearPath(New Point3D() {})
                        CType(RailLine, Entity).Vertices = CType(ent, Curve).Vertices
                    ElseIf TypeOf ent Is CompositeCurve Then
                        RailLine = New LinearPath(New Point3D() {})
                        CType(RailLine, Entity).Vertices = CType(ent, CompositeCurve).Vertices
                    End If
                    If Not RailLine Is Nothing Then
                        If RailLine.IsClosed = True Then
                            MyPoints = New List(Of Point3D)()
                            MyPoints.Clear()
                            For I = 1 To CType(RailLine, Entity).Vertices.Length
                                MyPoints.Add(CType(RailLine, Entity).Vertices(I - 1))
                            Next I
                            ' Create a 3D composite curve from the array of points
                            Region2 = Get3DCompositeCurve(MyPoints)
                            ' The section plane is built from the first three vertices, so a
                            ' closed section here needs at least three points.
                            SolidPlane = New Plane(MyPoints(0), MyPoints(1), MyPoints(2))
                            ent.Selected = False
                            MyEntItem1 = ent
                            Exit For
                        Else
                            RailLine = Nothing
                        End If
                    End If
                End If
            Next


            Ok = True
            IsError = True

            ' With no section found, DoPedit is given the selection, and if it returns False the
            ' view is refreshed before the selection is scanned again.
            If Region2 Is Nothing Then
                If Not DoPedit(Ok, IsError) Then
                    Invalidate()
                End If
            End If

            ' Second pass accepts only closed paths as the section; circles and ellipses are not
            ' looked for again.
            If Region2 Is Nothing Then
                For Each ent As Entity In Me.Entities
                    Dim layer As String = GetLayerName(ent)
                    If ent.Selected And layer = m_CurrentLayer Then
                        If TypeOf ent Is LinearPath Then
                            RailLine = CType(CType(ent, LinearPath).Clone, LinearPath)
                        ElseIf TypeOf ent Is Curve Then
                            RailLine = New LinearPath(New Point3D() {})
                            CType(RailLine, Entity).Vertices = CType(ent, Curve).Vertices
                        ElseIf TypeOf ent Is CompositeCurve Then
                            RailLine = New LinearPath(New Point3D() {})
                            CType(RailLine, Entity).Vertices = CType(ent, CompositeCurve).Vertices
                        End If
                        If Not RailLine Is Nothing Then
                            If RailLine.IsClosed = True Then
                                MyPoints = New List(Of Point3D)()
                                MyPoints.Clear()
                                For I = 1 To CType(RailLine, Entity).Vertices.Length
                                    MyPoints.Add(CType(RailLine, Entity).Vertices(I - 1))
                                Next I
                                ' Create a 3D composite curve from the array of points
                                Region2 = Get3DCompositeCurve(MyPoints)
                                SolidPlane = New Plane(MyPoints(0), MyPoints(1), MyPoints(2))
                                ent.Selected = False
                                MyEntItem1 = ent
                                Exit For
                            Else
                                RailLine = Nothing
                            End If
                        End If
                    End If
                Next
            End If

            If Not Region2 Is Nothing Then
                Invalidate()
                ' GetSweepRail supplies the rail; if it returns Nothing the sweep loop never runs
                ' and the drawing stays as it is apart from the undo push.
                Region1 = GetSweepRail()

                If Not Region1 Is Nothing Then
                    ' Everything still selected is deleted before the rail is added. The new rail
                    ' is then read back as the last entity (MyEntItem2) so it can be removed once
                    ' the sweep succeeds.
                    DeleteSelectedEntities()
                    Region1.LineWeight = m_CurrentLineWeight
                    Region1.LineWeightMethod = colorMethodType.byLayer
                    Me.Entities.Add(Region1, m_CurrentLayer, m_CurrentColor)
                    MyEntItem2 = Me.Entities(Me.Entities.Count - 1)
                End If


                ' At most two sweep attempts are made: the first one, and one retry with the rail
                ' reversed when the failure text says the start point is off the section plane.
                Do While Not (Region1 Is Nothing)
                    Me.Cursor = Cursors.WaitCursor

                    ' Only on the first attempt, a rail whose start is not on the section plane is
                    ' reversed up front. For example, a rail running from A, off the plane, to B,
                    ' on the plane, is swept from B instead.
                    If Not SolidPlane Is Nothing And TryCount = 0 Then
                        If SolidPlane.IsValid Then
                            If Not PointInPlane(SolidPlane, Region1.StartPoint) Then
                                Region1.Reverse() ' Reverse the rail so that the start point lies in the solid plane
                            End If
                        End If
                    End If

                    RevPlane = False
                    If SeepType = 1 Then
                        SweepCaps = True
                    ElseIf SeepType = 2 Then
                        SweepCaps = False
                    End If
                    Dim SweepSolid As Solid = Solid.Sweep(Region1, Region2, 0.01, SweepCaps)
                    MyErr = Err.Description
                    Me.Cursor = Cursors.Default
                    If Not SweepSolid Is Nothing Then
                        ' For the uncapped mode only the new solid is selected, because
                        ' DoSolidsToSurface converts and deletes every selected solid on the
                        ' current layer.
                        If SeepType = 2 Then
                            Entities.ClearSelection()
                            SweepSolid.Selected = True
                        End If

                        Entities.Add(SweepSolid, m_CurrentLayer, m_CurrentSolidColor)
                        If SeepType = 2 Then
                            ' Add a surface
                            Call DoSolidsToSurface()
                        End If
                        ' The section and the rail are reselected and deleted together, leaving
                        ' only the swept result.
                        Entities.ClearSelection()
                        MyEntItem1.Selected = True
                        MyEntItem2.Selected = True
                        DeleteSelectedEntities()
                        Entities.Regen()
                        Invalidate()
                        bIsChanged = True

                        PushLast()
                        ' RevPlane is reused as the success flag that ends the loop.
                        RevPlane = True
                    End If
                    ' On failure, an empty error text just ends the loop. The start-point message
                    ' earns one retry with the rail reversed, while a repeat of that message or
                    ' any other error restores the state with PopUndo and shows the message.
                    If Not RevPlane Then
                        If MyErr = "" Then
                            Exit Do
                        ElseIf InStr(MyErr, "start point must lie on the section plane") Then
                            TryCount = TryCount + 1
                            If TryCount = 1 Then
                                Region1.Reverse() ' Reverse the rail so that the start point lies in the solid plane
                            Else
                                PopUndo()
                                MsgBox(MyErr)
                                Exit Do
                            End If
                        Else
                            PopUndo()
                            MsgBox(MyErr)
                            Exit Do
                        End If
                    Else
                        Exit Do
                    End If
                Loop
            End If
            ' The saved pause state and the normal cursor are restored on every path that reaches
            ' here.
            bPauseUndo = PrevPause
            Me.Cursor = Cursors.Default
            Exit Sub
ERH:
            Call ShowErrorMessage(Err.Description, "Sub DoSweep", "DraftingViewportLayout.vb")
            Resume Next


        End Sub


        ''' <summary>
        ''' Each selected Solid, Mesh or PlanarSurface on the current layer becomes one planar
        ''' surface per face. Every other entity is deselected so it survives the final
        ''' DeleteSelectedEntities, and the sources that did produce faces stay selected and are
        ''' deleted.
        ''' </summary>
        Public Sub DoSolidsToSurface()
            On Error Resume Next
            Dim MyFound As Boolean
            Dim MyCount As Integer = 0
            Dim cloneSolid As Solid
            ' New surfaces are collected here and added only after the loop, because adding to
            ' Me.Entities while it is being enumerated would change the collection in use.
            Dim newSurfs As New List(Of Surface)

            For Each ent As Entity In Me.Entities
                Dim layer As String = GetLayerName(ent)
                If ent.Selected And layer = m_CurrentLayer Then
                    cloneSolid = Nothing

                    If TypeOf ent Is Solid Then
                        cloneSolid = CType(CType(ent, Solid).Clone, Solid)
                    ElseIf TypeOf ent Is Mesh Then
                        cloneSolid = CType(CType(ent, Mesh).ConvertToSolid().Clone, Solid)
                    ElseIf TypeOf ent Is PlanarSurface Then
                        ' A planar surface is first converted into a solid so its faces can be
                        ' walked the same way as a real solid's.
                        cloneSolid = CType(CType(ent, Surface).ConvertToSolid(0.001, 0), Solid).Clone
                    End If

                    If Not cloneSolid Is Nothing Then


                        ' split face into polygon
                        MyFound = False
                        For Each p As Solid.Portion In cloneSolid.Portions

                            Dim MyCnt As Integer = CInt(p.Faces.Count)
                            For I As Integer = 0 To MyCnt - 1
                                ' For Each face must return a polygon
                                Dim pa As New LinearPath(New Point3D() {})
                                Dim paInner(0) As LinearPath
                                ' GetFace is given the outer boundary path and the array for inner
                                ' loops for face I; both go to SurfaceCreatePlanar so holes in the
                                ' face carry over.
                                p.GetFace(I, pa, paInner)

                                ' Add to entities
                                Dim tmpsurf As Surface = SurfaceCreatePlanar(pa, paInner)
                                If Not tmpsurf Is Nothing Then
                                    MyFound = True
                                    MyCount = MyCount + 1
                                    ' The undo state is pushed only when the first face succeeds,
                                    ' so a call that finds nothing to convert leaves the undo
                                    ' stack untouched.
                                    If MyCount = 1 Then PushUndo()
                                    newSurfs.Add(tmpsurf)
                                End If

                            Next I
                        Next
                        ' A source that yielded no planar face is deselected so it is not deleted.
                        If MyFound = False Then
                            ent.Selected = False
                        End If
                    Else
                        ent.Selected = False
                    End If

                Else
                    ent.Selected = False
                End If
            Next

            ' For a selected cube solid, six faces give six surfaces here and the cube itself is
            ' deleted.
            If MyCount <> 0 Then
                For Each s As Surface In newSurfs
                    Me.Entities.Add(s, m_CurrentLayer, m_CurrentSolidColor)
                Next
                DeleteSelectedEntities()
                Entities.Regen()
                Invalidate()
                bIsChanged = True
                PushLast()
            End If
        End Sub
        ''' <summary>
        ''' Runs only while CommandSurfacePatch is set and clears it first. GetSelectedShapes fills
        ''' the shared arrays from index 1 up: point lists in MyShapePoints, entity index arrays in
        ''' MyEntN, and in MyParent the index of the enclosing shape, or 0 for a top-level one.
        ''' </summary>
        Public Sub SurfacePatch()
            On Error GoTo ERH
            Dim MyPoints As New List(Of Point3D)
            Dim MyPoints2 As New List(Of Point3D)
            Dim MyEnt(0) As Entity
            Dim MyParentCheck() As Integer
            Dim MySkip() As Boolean
            Dim MyCurves As New List(Of ICurve)

            ReDim MyShapePoints(0)
            ReDim MyEntN(0)
            ReDim MyParent(0)
            If CommandSurfacePatch = True Then
                CommandSurfacePatch = False
                ' get all composite curves that are closed, if the curve is a child and the surface has a hole then use it to create a hole in the surface
                If GetSelectedShapes(MyShapePoints, MyEntN, MyParent) > 0 Then
                    EraseItemsToDelete()
                    PushUndo()
                    MyParentCheck = MyParent.Clone()
                    ' MySkip marks shapes that were used as holes of a parent.
                    ReDim MySkip(UBound(MyShapePoints))
                    For I As Integer = 1 To UBound(MyShapePoints)
                        Dim J As Integer
                        Dim MyItem() As Integer = CType(MyEntN(I), Integer())
                        MyPoints2 = CType(MyShapePoints(I), List(Of Point3D))
                        J = 0
                        MyCurves.Clear()
                        ' Open or empty shapes have their entities deselected so they are kept,
                        ' not deleted.
                        If IsClosed(MyPoints2) And MyPoints2.Count > 0 Then
                            If MyParentCheck(I) = 0 Then
                                If MySkip(I) = False Then    ' was one of the children
                                    ' Is it a parent to any other items
                                    For K As Integer = 1 To UBound(MyShapePoints)
                                        If K <> I Then
                                            If MyParentCheck(K) = I Then
                                                ' Might be a composite curve as a child to a surface
                                                MyPoints = CType(MyShapePoints(K), List(Of Point3D))
                                                If IsClosed(MyPoints) And MyPoints.Count > 0 Then
                                                    MyCurves.Add(CType(GetCompositeCurve(MyPoints, mPlane), ICurve))
                                                    J = J + 1
                                                End If
                                                MySkip(K) = True
                                            End If
                                        End If
                                    Next

                                    ' Without holes, the outline is closed explicitly when its
                                    ' last point differs exactly from its first. A square A, B, C,
                                    ' D becomes A, B, C, D, A before the planar surface is built.
                                    If J = 0 Then
                                        If MyPoints2(0).X <> MyPoints2(MyPoints2.Count - 1).X Or
                                                 MyPoints2(0).Y <> MyPoints2(MyPoints2.Count - 1).Y Or
                                                 MyPoints2(0).Z <> MyPoints2(MyPoints2.Count - 1).Z Then
                                            MyPoints2.Add(MyPoints2(0))
                                        End If
                                        Dim MyPath As New LinearPath(MyPoints2)
                                        Dim tmpSurf As Surface = SurfaceCreatePlanar(MyPath)
                                        If Not tmpSurf Is Nothing Then
                                            tmpSurf.LineWeight = m_CurrentLineWeight
                                            tmpSurf.LineWeightMethod = colorMethodType.byLayer
                                            Entities.Add(tmpSurf, m_CurrentLayer, m_CurrentSolidColor)
                                            bIsChanged = True
                                        Else
                                            ' If no planar surface can be built, the outline's
                                            ' entities are deselected so the outline itself is
                                            ' kept.
                                            For J = 1 To UBound(MyItem)
                                                Entities(MyItem(J)).Selected = False
                                            Next J
                                        End If
                                    Else
                                        ' Same explicit closing as above, but the child curves are
                                        ' passed as holes to the planar surface.
                                        If MyPoints2(0).X <> MyPoints2(MyPoints2.Count - 1).X Or
                                             MyPoints2(0).Y <> MyPoints2(MyPoints2.Count - 1).Y Or
                                             MyPoints2(0).Z <> MyPoints2(MyPoints2.Count - 1).Z Then
                                            MyPoints2.Add(MyPoints2(0))
                                        End If
                                        Dim MyPath As New LinearPath(MyPoints2)
                                        Dim tmpSurf As Surface = SurfaceCreatePlanar(MyPath, MyCurves)
                                        If Not tmpSurf Is Nothing Then
                                            tmpSurf.LineWeight = m_CurrentLineWeight
                                            tmpSurf.LineWeightMethod = colorMethodType.byLayer
                                            Entities.Add(tmpSurf, m_CurrentLayer, m_CurrentSolidColor)
                                        End If
                                    End If
                                End If
                            End If
                        Else
                            For J = 1 To UBound(MyItem)
                                Entities(MyItem(J)).Selected = False
                            Next J
                        End If
                    Next
                    ' Outlines that were turned into surfaces are still selected, and so are their
                    ' closed child shapes, so this removes them together.
                    DeleteSelectedEntities()
                    PushLast()
                    Invalidate()
                End If
                ' ClearAll runs whether or not any shapes were found.
                ClearAll()
            End If
            Exit Sub
ERH:
            Call ShowErrorMessage(Err.Description, "Sub SurfacePatch", "DraftingViewportLayout.vb")
            Resume Next
        End Sub
        ''' <summary>
        ''' Calls the overload with a single zero entry in each of the left and right distance
        ''' arrays.
        ''' </summary>
        Private Sub DoChamfer3D()
            Dim MyLeftDist() As Double = {0}
            Dim MyRightDist() As Double = {0}
            DoChamfer3D(MyLeftDist, MyRightDist)
        End Sub

    End Class

End Namespace
