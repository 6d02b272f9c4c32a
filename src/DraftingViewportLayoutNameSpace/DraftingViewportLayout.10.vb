' Commands of the drafting viewport that edit 3D geometry: turning a fixture mesh onto a model
' face, interactive sectioning of a solid with the object manipulator, cutting selected solids by
' the working plane into lines, turning picked faces or selected shapes into planar surfaces, and
' projecting faces and edges onto the working plane. Shared state ties them together: FaceV holds
' picked face points, mPlane is the working plane, and DoSelectSectionSolid fills SectionSolid,
' SectionSolidIndex and SectionPlane that DrawSolidSection reads on each redraw. Each editing
' command calls PushUndo before its first change and, when something was added, sets bIsChanged
' and calls PushLast. Most commands finish with ClearAll.
Imports EdgeGrinding.solsaFen
Imports devDept.Eyeshot
Imports devDept.Graphics
Imports devDept.Geometry
Imports devDept.Eyeshot.Entities
Imports EdgeGrinding.myColor
Imports EdgeGrinding.SketchUtils

Namespace DraftingViewportLayoutNameSpace

    Partial Friend Class DraftingViewportLayout
        Inherits ViewportLayout

        ''' <summary>
        ''' Returns True only when exactly two faces are picked and the second face's mesh has been
        ''' rotated onto the first face's plane and added back; every early exit leaves the default
        ''' False.
        ''' </summary>
        Public Function Align3D() As Boolean

            ' After an error the message is shown and Resume Next continues with the statement
            ' after the failing one, so the rest of the routine still runs.
            On Error GoTo LocalError

            Dim Index As Integer = SelectedNumber()

            If FaceV Is Nothing Then Exit Function
            If FaceV.Count < 2 Then Exit Function

            ' This local array shadows the class-level mPlane working plane, which this routine
            ' leaves unchanged.
            Dim mPlane(1) As Plane
            Dim mFace() As Point3D
            ' Slot 0 stays empty; the first qualifying entity goes into slot 1 and the second into
            ' slot 2.
            Dim myMesh(2) As Mesh

            If FaceV.Count = 2 Then

                Index = 0
                ' FaceEntityIndexes(i) is the entity that owns the picked face FaceV(i); only
                ' Solid and Mesh entities advance Index.
                For i = 0 To FaceEntityIndexes.Length - 1
                    Dim subEnt As Entity = FaceEntityIndexes(i)
                    mFace = FaceV(i)
                    If TypeOf subEnt Is Solid Then
                        Index += 1
                        myMesh(Index) = DirectCast(subEnt, Solid).ConvertToMesh
                    ElseIf TypeOf subEnt Is Mesh Then
                        Index += 1
                        myMesh(Index) = DirectCast(subEnt, Mesh)
                    End If

                    ' The plane for each face is built from its first three picked points, so
                    ' mPlane(0) belongs to the model and mPlane(1) to the fixture.
                    mPlane(Index - 1) = New Plane
                    mPlane(Index - 1).CreateFromPoints(mFace(0), mFace(1), mFace(2))

                    ' Only the second entity is left selected, so the DeleteSelectedEntities call
                    ' below acts on the fixture and not on the model.
                    If Index = 2 Then
                        subEnt.Selected = True
                    Else
                        subEnt.Selected = False
                    End If

                    If Index = 2 Then Exit For
                Next

                ' Fewer than two Solid or Mesh owners among the picked faces means there is
                ' nothing to align.
                If Index <> 2 Then Exit Function

                Dim MyMeshModel As Mesh = myMesh(1)
                Dim MyMeshPartFixture As Mesh = myMesh(2)
                ' A model with fewer than four vertices is skipped.
                If MyMeshModel.Vertices.Length - 4 < 0 Then Exit Function

                PushUndo()
                ' The target plane is the one built from the model's picked face, and the source
                ' plane the one built from the fixture's picked face.
                Dim mPart1 As Plane = mPlane(0)
                Dim mPart2 As Plane = mPlane(1)

                Dim t As New Transformation
                ' The rotation maps the fixture's face plane onto the model's face plane, bringing
                ' the picked fixture face onto the picked model face.
                t.Rotation(mPart2, mPart1)

                MyMeshPartFixture.TransformBy(t)

                ' The transformed fixture is added as a clone with the current line weight, layer
                ' and solid colour before the selected original is deleted.
                Dim MyEntity As Entity = MyMeshPartFixture.Clone
                MyEntity.LineWeight = m_CurrentLineWeight
                MyEntity.LineWeightMethod = colorMethodType.byEntity
                Entities.Add(MyEntity, m_CurrentLayer, m_CurrentSolidColor)
                DeleteSelectedEntities()
                FaceV.Clear()
                Invalidate()

                Align3D = True

                bIsChanged = True
                PushLast()

            End If

            Exit Function
LocalError:
            ShowErrorMessage(Err.Description, "Function Align3D", "DraftingViewportLayout.vb")
            Resume Next

        End Function

        ''' <summary>
        ''' Classifies the segment from pt2 to pt1 as mostly horizontal (2) or mostly vertical (1)
        ''' in the working plane's own two axes. Reversing a segment adds 180 degrees and lands in a
        ''' band with the same result, so point order does not matter.
        ''' </summary>
        Private Function GetOrthoDirectionWorld(ByVal pt1 As Point3D, ByVal pt2 As Point3D) As Integer

            On Error GoTo LocalError
            Dim mAngle As Double

            ' Standard planes read the matching pair of world coordinates; any other plane first
            ' maps both points into working-plane coordinates through GetWorkingPlanePoint.
            If mPlane = Plane.XY Then
                oMath.LineInclination(pt2.X, pt2.Y, pt1.X, pt1.Y, mAngle)
            ElseIf mPlane = Plane.YZ Then
                oMath.LineInclination(pt2.Y, pt2.Z, pt1.Y, pt1.Z, mAngle)
            ElseIf mPlane = Plane.ZX Then
                oMath.LineInclination(pt2.X, pt2.Z, pt1.X, pt1.Z, mAngle)
            Else
                Dim rpt1 As Point3D = GetWorkingPlanePoint(pt2)
                Dim rpt2 As Point3D = GetWorkingPlanePoint(pt1)
                oMath.LineInclination(rpt1.X, rpt1.Y, rpt2.X, rpt2.Y, mAngle)
            End If

            ' Each band spans 90 degrees around an axis: 30 or 200 degrees gives 2, 100 or 300
            ' gives 1; exactly 45 gives 1 and exactly 135 gives 2.
            If mAngle >= 315 Or mAngle < 45 Then
                GetOrthoDirectionWorld = 2
            ElseIf mAngle >= 45 And mAngle < 135 Then
                GetOrthoDirectionWorld = 1
            ElseIf mAngle >= 135 And mAngle < 225 Then
                GetOrthoDirectionWorld = 2
            Else
                GetOrthoDirectionWorld = 1
            End If

            Exit Function
LocalError:
            ShowErrorMessage(Err.Description, "Function GetOrthoDirectionWorld", "DraftingViewportLayout.vb")
            Resume Next
        End Function

        ''' <summary>
        ''' True only when both transformations exist and all sixteen matrix entries are exactly
        ''' equal; there is no tolerance, so a tiny numeric difference counts as a change.
        ''' </summary>
        Private Function EqualTransformations(ByVal Trans1 As Transformation, ByVal Trans2 As Transformation) As Boolean
            On Error Resume Next
            If Trans1 Is Nothing Then Exit Function
            If Trans2 Is Nothing Then Exit Function

            Dim t1, t2 As Double(,)
            t1 = Trans1.Matrix
            t2 = Trans2.Matrix
            Dim i, j As Int16
            For i = 1 To 4
                For j = 1 To 4
                    If t1(i - 1, j - 1) <> t2(i - 1, j - 1) Then Exit Function
                Next
            Next
            EqualTransformations = True
        End Function

        ''' <summary>
        ''' Rebuilds the section preview by splitting SectionSolid with the section plane, moved by
        ''' the current manipulator transformation. The kept side is added opaque and selectable,
        ''' the other side transparent and not selectable.
        ''' </summary>
        Public Sub DrawSolidSection()

            On Error GoTo LocalError
            Dim sectionSolids1() As Solid = Nothing
            Dim sectionSolids2() As Solid = Nothing
            If SectionSolidIndex = -1 Then Exit Sub
            If Not CommandSection Then Exit Sub
            If SectionSolid Is Nothing Then Exit Sub
            If SectionPlane Is Nothing Then Exit Sub
            ' A clone is transformed so the stored SectionPlane remains the untouched reference
            ' for every later redraw.
            Dim p1 As Plane = SectionPlane.Clone
            Dim ii As Integer = 0

            If Not ObjectManipulator.Transformation Is Nothing Then

                ' When the manipulator has not moved since the last redraw, the costly split is
                ' skipped.
                If EqualTransformations(LastTransformation, ObjectManipulatorTransformation10()) Then
                    LastTransformation = ObjectManipulatorTransformation10()
                    Exit Sub
                End If

                p1.TransformBy(ObjectManipulatorTransformation10())
                LastTransformation = ObjectManipulatorTransformation10()
            End If

            ' The source entity's colour is used for the opaque part, and a copy of it with alpha
            ' m_TransparentA for the transparent part.
            Dim c0 As Color = Entities(SectionSolidIndex).Color
            Dim mColorTransp As System.Drawing.Color = Color.FromArgb(m_TransparentA, c0.R, c0.G, c0.B)
            If SectionSolid.SplitBy(p1, sectionSolids1, sectionSolids2) Then

                If Not sectionSolids1 Is Nothing Then

                    ' ii makes sure the original is hidden and older section pieces are cleared
                    ' only once, before the first new piece is added, whichever side comes first.
                    ii += 1
                    If ii = 1 Then
                        Entities(SectionSolidIndex).Visible = False
                        ClearSectionEntities()
                    End If

                    Dim k As Integer = 0
                    Dim mEntityCount As Integer
                    Dim mSelectedEntityCount As Integer
                    For k = 1 To sectionSolids1.Length
                        sectionSolids1(k - 1).ColorMethod = colorMethodType.byEntity
                        sectionSolids1(k - 1).Color = c0
                    Next

                    ' Indexes are read before AddRange so the new pieces can be found afterwards:
                    ' with 10 entities the base is 9, and three added solids sit at 10, 11 and 12.
                    mEntityCount = Entities.Count - 1
                    Entities.AddRange(sectionSolids1, m_CurrentLayer, c0)

                    For k = 1 To sectionSolids1.Length
                        mSelectedEntityCount = mEntityCount + k
                        Entities(mSelectedEntityCount).Selectable = True
                        ' The ToDeleteDataString tag marks each piece as a temporary section
                        ' entity.
                        Entities(mSelectedEntityCount).EntityData = New CustomData(ToDeleteDataString)
                    Next

                End If

                If Not sectionSolids2 Is Nothing Then

                    ii += 1
                    If ii = 1 Then
                        Entities(SectionSolidIndex).Visible = False
                        ClearSectionEntities()
                    End If

                    Dim k As Integer = 0
                    Dim mEntityCount As Integer
                    Dim mSelectedEntityCount As Integer
                    For k = 1 To sectionSolids2.Length
                        sectionSolids2(k - 1).ColorMethod = colorMethodType.byEntity
                        sectionSolids2(k - 1).Color = mColorTransp
                    Next

                    mEntityCount = Entities.Count - 1
                    Entities.AddRange(sectionSolids2, m_CurrentLayer, mColorTransp)

                    For k = 1 To sectionSolids2.Length
                        mSelectedEntityCount = mEntityCount + k
                        Entities(mSelectedEntityCount).Selectable = False
                        Entities(mSelectedEntityCount).EntityData = New CustomData(ToDeleteDataString)
                    Next

                End If

            End If

            Exit Sub
LocalError:
            ShowErrorMessage(Err.Description, "Sub DrawSolidSection", "DraftingViewportLayout.vb")
            Resume Next
        End Sub

        ''' <summary>
        ''' Acts as a toggle: if a section solid is already chosen the command is reset, otherwise
        ''' the first selected entity on the current layer that converts to a solid becomes the
        ''' section source.
        ''' </summary>
        Public Sub DoSelectSectionSolid()

            ' Starts at -1 and is raised for every entity, so it ends up as the zero-based
            ' position that DrawSolidSection uses to read the colour and hide the entity.
            Dim mEntityCount As Integer = -1

            On Error Resume Next
            If Not CommandSection Then Exit Sub

            If Not SectionSolidIndex = -1 Then
                ClearAll()
                Exit Sub
            End If

            For Each MyEntity In Entities
                mEntityCount += 1
                Dim LayerName = GetLayerName(MyEntity)
                If MyEntity.Selected And LayerName = m_CurrentLayer Then
                    Cursor = Cursors.WaitCursor
                    Dim mSolid As Solid = Nothing
                    If TypeOf MyEntity Is Solid Then
                        ' Clones are kept so splitting never changes the entity in the drawing.
                        mSolid = DirectCast(MyEntity, Solid).Clone
                    ElseIf TypeOf MyEntity Is Mesh Then
                        mSolid = DirectCast(MyEntity, Mesh).ConvertToSolid.Clone
                    ElseIf TypeOf MyEntity Is PlanarSurface Then
                        mSolid = DirectCast(MyEntity, Surface).ConvertToSolid.Clone
                    End If
                    If Not mSolid Is Nothing Then
                        SectionSolidIndex = mEntityCount
                        SectionSolid = mSolid
                        DisableSelection()
                        ActionMode = actionType.None
                        InitObjectManipulator()
                        CommandObjectManipulator = True
                        ObjectManipulate()

                        Dim MyPoint1 As New Point3D(ObjectManipulator.Position.X, ObjectManipulator.Position.Y, ObjectManipulator.Position.Z)
                        Dim MyPoint2 As Point3D = MyPoint1.Clone
                        MyPoint2.Z = MyPoint2.Z + 1000
                        ' The normal runs from the manipulator position to a point 1000 units
                        ' above it, so the initial section plane is horizontal and passes through
                        ' the manipulator.
                        SectionPlane = New Plane(New Vector3D(MyPoint1, MyPoint2))
                        SectionPlane.Origin = New Point3D(ObjectManipulator.Position.X, ObjectManipulator.Position.Y, ObjectManipulator.Position.Z)
                        Invalidate()
                        Exit Sub
                    Else
                        ' A selected entity that cannot be turned into a solid is deselected and
                        ' the scan goes on.
                        MyEntity.Selected = False
                        Invalidate()
                    End If
                End If
            Next
            ' Reached only when no selected entity qualified.
            ClearAll()
        End Sub

        ''' <summary>
        ''' Returns the midpoint of the bounding box: BoxMin (0,0,0) and BoxMax (10,4,2) give
        ''' (5,2,1).
        ''' </summary>
        Private Function GetEntityCenter(ByVal MyEnt As Entity) As Point3D

            On Error Resume Next
            Return New Point3D(MyEnt.BoxMin.X + (MyEnt.BoxMax.X - MyEnt.BoxMin.X) / 2, _
                        MyEnt.BoxMin.Y + (MyEnt.BoxMax.Y - MyEnt.BoxMin.Y) / 2, _
                        MyEnt.BoxMin.Z + (MyEnt.BoxMax.Z - MyEnt.BoxMin.Z) / 2)
        End Function

        ''' <summary>
        ''' Cuts every selected solid, mesh or planar surface on the current layer with the working
        ''' plane and adds each cut outline as separate Line entities.
        ''' </summary>
        Public Sub DoSectionByPlane()
            Dim LL() As Line
            Dim ii As Integer = 0
            On Error Resume Next
            If Not CommandSectionByPlane Then Exit Sub
            Cursor = System.Windows.Forms.Cursors.WaitCursor
            Application.DoEvents()
            Dim i As Integer
            ' Looping over a copy keeps the lines added inside the loop out of the enumeration.
            For Each MyEntity In Entities.ToArray()
                Dim LayerName = GetLayerName(MyEntity)
                If MyEntity.Selected And LayerName = m_CurrentLayer Then
                    Cursor = Cursors.WaitCursor
                    Dim mSolid As Solid = Nothing
                    If TypeOf MyEntity Is Solid Then
                        mSolid = DirectCast(MyEntity, Solid).Clone
                    ElseIf TypeOf MyEntity Is Mesh Then
                        mSolid = DirectCast(MyEntity, Mesh).ConvertToSolid.Clone
                    ElseIf TypeOf MyEntity Is PlanarSurface Then
                        mSolid = DirectCast(MyEntity, Surface).ConvertToSolid.Clone
                    End If
                    If Not mSolid Is Nothing Then
                        Dim Nmesh As Mesh = mSolid.ConvertToMesh
                        ' Each solid goes through a mesh so Mesh.Section can cut it with the plane
                        ' equation of the working plane.
                        Dim CutCurves() As ICurve = Nmesh.Section(mPlane.Equation, Nothing)

                        For Each cg As Entity In CutCurves
                            ii += 1
                            If ii = 1 Then PushUndo()

                            ' Open outlines are closed by appending the first vertex: an open
                            ' A-B-C-D becomes A-B-C-D-A, which yields four lines instead of three.
                            If cg.Vertices(cg.Vertices.Length - 1) <> cg.Vertices(0) Then
                                ReDim Preserve cg.Vertices(cg.Vertices.Length)
                                cg.Vertices(cg.Vertices.Length - 1) = cg.Vertices(0)
                            End If

                            ' n vertices give n-1 segments, each joining consecutive vertices.
                            ReDim LL(cg.Vertices.Length - 2)
                            For i = 0 To cg.Vertices.Length - 2
                                LL(i) = New Line(cg.Vertices(i), cg.Vertices(i + 1))
                                LL(i).LineWeight = m_CurrentLineWeight
                                LL(i).LineWeightMethod = colorMethodType.byEntity
                            Next
                            Entities.AddRange(LL, m_CurrentLayer, m_CurrentColor)
                        Next

                    End If
                    MyEntity.Selected = False
                    Invalidate()
                End If

            Next

            ' Undo bookkeeping and redraw happen only when at least one cut curve was produced.
            If ii <> 0 Then
                Entities.Regen()
                Invalidate()
                bIsChanged = True
                PushLast()
            End If

            ClearAll()

            Cursor = Cursors.Default
        End Sub

        ''' <summary>
        ''' Builds planar surfaces from the outlines that GetLinearPathsByPlane returns for a plane.
        ''' The plane comes from the selected closed shapes or, failing that, from the first picked
        ''' face.
        ''' </summary>
        Public Sub DoSplitFace(ByVal mouseLoc As System.Drawing.Point)

            Dim bOpen As Boolean
            Dim bClosed As Boolean
            Dim Pts2DLI As New List(Of Point3D)
            Dim AreaTolerance As Double = 0.01
            Dim gPlane As Plane = Nothing
            Dim ModelPoly As Plane = Nothing
            Dim vPoints() As Point3D = Nothing
            Dim FacePoly As Plane = Nothing
            Dim LL() As LinearPath
            Dim ii As Integer = 0
            Dim mSolid As Solid = Nothing
            Dim bShapesDone As Boolean

            On Error Resume Next
            If Not CommandSplitFace Then Exit Sub
            Dim mFaceV As Long

            If Not FaceV Is Nothing Then
                mFaceV = FaceV.Count
            Else
                mFaceV = 0
            End If


            ' The command needs either a plane from the selected entities or at least one picked
            ' face.
            If GetSelectedEntitiesPlane(ModelPoly, vPoints) = False And mFaceV = 0 Then Exit Sub
            If mFaceV <> 0 And Not vPoints Is Nothing Then DeleteSelectedEntities()

            ' The working plane is set to the selected entities' plane for the duration of the
            ' command and restored at DoExit, together with g_PRECISION.
            gPlane = mPlane
            mPlane = ModelPoly

            Dim i As Integer
            Dim g_PRECISION_CPY As Double = g_PRECISION

            ' At most two attempts: if any selected shape is open, it is shown in an overlay for
            ' two seconds and g_PRECISION is raised tenfold before trying again.
            For i = 1 To 2

                EraseItemsToDelete()
                ItemsToDelete = Nothing

                Call Points2D.Clear()
                ReDim MyShapePoints(0)
                ReDim MyEntN(0)
                ReDim MyParent(0)

                ' Shape points start at index 1, so LL(k - 1) holds shape k; with a picked face
                ' this branch is skipped and the face route is used.
                If GetSelectedShapes(MyShapePoints, MyEntN, MyParent) > 0 And mFaceV = 0 Then
                    ReDim ItemsToDelete(0)
                    ReDim LL(UBound(MyShapePoints) - 1)
                    bOpen = False
                    For k = 1 To UBound(MyShapePoints)
                        Pts2DLI = MyShapePoints(k)
                        bClosed = IsClosed(Pts2DLI)
                        If Not bClosed And Pts2DLI.Count > 1 Then
                            OpenPathDrawOverlay(Pts2DLI)
                            bOpen = True
                        End If
                        LL(k - 1) = New LinearPath(Pts2DLI)
                    Next
                    If bOpen Then
                        Call WAIT(2000)
                        EraseItemsToDelete()
                        ItemsToDelete = Nothing
                        g_PRECISION *= 10
                    Else
                        Exit For
                    End If
                Else
                    GoTo GetFacePolygon
                End If

            Next
            ' Shapes still open after the second attempt end the command without changes.
            If bOpen Then GoTo DoExit

            ' The face plane is built from the first three points of the last shape collected in
            ' the loop.
            If Pts2DLI.Count < 3 Then GoTo DoExit
            FacePoly = New Plane
            FacePoly.CreateFromPoints(Pts2DLI(0), Pts2DLI(1), Pts2DLI(2))
            If Not FacePoly.IsValid Then GoTo DoExit
            GoTo Polygon_OK

' Face route: the plane is built from the first three points of the first picked face, and LL
' stays Nothing.
GetFacePolygon:

            If mFaceV = 0 Then GoTo DoExit
            vPoints = FaceV.Item(0)
            If vPoints.Length < 3 Then GoTo DoExit
            FacePoly = New Plane()
            FacePoly.CreateFromPoints(vPoints(0), vPoints(1), vPoints(2))
            If Not FacePoly.IsValid Then GoTo DoExit

Polygon_OK:

            ' Paths returned by GetLinearPathsByPlane are merged when there are more than two;
            ' index 0 is skipped in the loop below.
            Dim CutCurves() As LinearPath = GetLinearPathsByPlane(mSolid, FacePoly, True, mouseLoc, False)
            If CutCurves.Length > 2 Then
                CutCurves = MergeLinearPaths(CutCurves, False)
            End If

            If CutCurves.Length > 1 Then
                For k = 1 To UBound(CutCurves)
                    vPoints = Nothing
                    vPoints = CutCurves(k).Vertices
                    If Not vPoints Is Nothing Then
                        Dim lnP As New LinearPath(New Point3D() {})
                        lnP.Vertices = New Point3D(vPoints.Length - 1) {}
                        For i = 1 To vPoints.Length
                            lnP.Vertices(i - 1) = vPoints(i - 1)
                        Next
                        ' Each copied outline is closed by repeating its first vertex if its ends
                        ' differ.
                        If vPoints(0) <> vPoints(vPoints.Length - 1) Then
                            ReDim Preserve lnP.Vertices(vPoints.Length)
                            lnP.Vertices(vPoints.Length) = vPoints(0)
                        End If

                        ' Only outlines lying in the face plane within AreaTolerance (0.01)
                        ' produce surfaces.
                        If lnP.IsInPlane(FacePoly, AreaTolerance) Then

                            If Not LL Is Nothing Then
                                ' With shapes present, the outline is built together with LL into
                                ' one surface. Then, only once for the whole command, each shape
                                ' also becomes its own planar surface.
                                Dim mSurface As Surface = SurfaceCreatePlanar(lnP, LL)
                                If mSurface IsNot Nothing Then
                                    ii += 1
                                    If ii = 1 Then PushUndo()
                                    mSurface.LineWeight = m_CurrentLineWeight
                                    mSurface.LineWeightMethod = colorMethodType.byEntity
                                    Entities.Add(mSurface, m_CurrentLayer, m_CurrentSolidColor)
                                End If
                                If Not bShapesDone Then
                                    bShapesDone = True
                                    For i = 1 To LL.Length
                                        mSurface = SurfaceCreatePlanar(LL(i - 1))
                                        If mSurface IsNot Nothing Then
                                            ii += 1
                                            If ii = 1 Then PushUndo()
                                            Entities.Add(mSurface, m_CurrentLayer, m_CurrentSolidColor)
                                        End If
                                    Next
                                End If
                            Else
                                Dim mSurface As Surface = SurfaceCreatePlanar(lnP)
                                If mSurface IsNot Nothing Then
                                    ii += 1
                                    If ii = 1 Then PushUndo()
                                    Entities.Add(mSurface, m_CurrentLayer, m_CurrentSolidColor)
                                End If
                            End If
                        End If
                    End If
                Next

            End If

            If ii <> 0 Then
                Entities.Regen()
                Invalidate()
                bIsChanged = True
                PushLast()
            End If

            ' Exits through DoExit skip ClearAll but still restore the working plane and
            ' precision.
            ClearAll()
DoExit:
            mPlane = gPlane
            g_PRECISION = g_PRECISION_CPY
        End Sub

        ''' <summary>
        ''' Projects the outlines that GetLinearPathsByPlane returns for the picked face's plane
        ''' onto the working plane and adds them as LinearPath entities.
        ''' </summary>
        Public Sub DoProjectFace(ByVal mouseLoc As System.Drawing.Point)

            On Error Resume Next
            Dim ii As Integer = 0
            Dim mSolid As Solid = Nothing
            If Not CommandProjectFace Then Exit Sub
            If FaceV Is Nothing Then Exit Sub
            If FaceV.Count = 0 Then Exit Sub

            ' The face plane is used only when FaceLineCnt is at least three.
            If FaceLineCnt >= 3 Then
                Dim gPlane As Plane = FacePlane

                Dim CutCurves() As LinearPath = GetLinearPathsByPlane(mSolid, gPlane, False, mouseLoc, False)
                If CutCurves.Length > 1 Then
                    Dim vPoints() As Point3D
                    Dim i, k As Integer
                    For k = 1 To UBound(CutCurves)
                        vPoints = Nothing
                        vPoints = CutCurves(k).Vertices
                        If Not vPoints Is Nothing Then
                            Dim lnP As New LinearPath(New Point3D() {})
                            lnP.Vertices = New Point3D(vPoints.Length - 1) {}
                            For i = 1 To vPoints.Length
                                ' Project gives the point's coordinates in the working plane and
                                ' PointAt turns them back into a 3D point, which is the orthogonal
                                ' projection onto that plane.
                                lnP.Vertices(i - 1) = mPlane.PointAt(mPlane.Project(vPoints(i - 1)))
                            Next
                            ii += 1
                            If ii = 1 Then PushUndo()
                            lnP.LineWeight = m_CurrentLineWeight
                            lnP.LineWeightMethod = colorMethodType.byEntity
                            Entities.Add(lnP, m_CurrentLayer, m_CurrentColor)
                        End If
                    Next
                End If
            End If

            If ii <> 0 Then
                Entities.Regen()
                Invalidate()
                bIsChanged = True
                PushLast()
            End If

            ClearAll()

        End Sub

        ''' <summary>
        ''' Adds the edge projected onto the working plane as a new Line, projecting each end point
        ''' the same way DoProjectFace does.
        ''' </summary>
        Public Sub DoProjectEdge(ByVal MyLine As Line)

            On Error Resume Next
            If MyLine Is Nothing Then Exit Sub
            Dim ProjectedLine As Line = New Line(mPlane.PointAt(mPlane.Project(MyLine.StartPoint)), mPlane.PointAt(mPlane.Project(MyLine.EndPoint)))
            ProjectedLine.LineWeight = m_CurrentLineWeight
            ProjectedLine.LineWeightMethod = colorMethodType.byEntity
            Entities.Add(ProjectedLine, m_CurrentLayer, m_CurrentColor)

        End Sub

    End Class

End Namespace
