' Drafting edit operations for the viewport: splitting an entity at a point, previewing and
' running trims, and drawing fillet and chamfer overlays in OpenGL. The trim path starts with
' GetHighlightTrimed, which runs DoTrim on a clone of the highlighted entity so TrimLineSeg and
' TrimLineColor can hold a preview. HighlightTrimLines then draws those arrays, and
' TrimHighlighted applies the trim with undo steps and clears them again. HighlightSelectable is
' shared by all of these as a 1-based entity index where 0 means nothing is highlighted.
' SplitEntity and DrawFilletChamferedOverlay work on their own; they read only the entity
' collection and the current plane and line weight.
Imports devDept.Eyeshot
Imports devDept.Geometry
Imports devDept.Eyeshot.Entities
Imports devDept.Eyeshot.Control
Imports OpenGL
Imports devDept.Graphics

Namespace DraftingViewportLayoutNameSpace
    Partial Friend Class DraftingViewportLayout
        Inherits devDept.Eyeshot.ViewportLayout

#Region "Drafing"

        ''' <summary>
        ''' Adds the split pieces of a line, polyline, arc or circle to Entities and returns True;
        ''' the source entity itself is left in the collection. The pieces keep the source color and
        ''' layer but take m_CurrentLineWeight with a by-entity line weight method. It returns
        ''' False, with nothing added, for an unsupported type, a null input, or a split point on an
        ''' endpoint.
        ''' </summary>
        Private Function SplitEntity(ent As Entity, MySplitPoint As Point3D, SplitPolylineEdge As Integer) As Boolean
            ' On an error the message is shown and Resume Next continues at the statement after
            ' the one that failed.
            On Error GoTo hell

            If ent Is Nothing Then Return False
            If MySplitPoint Is Nothing Then Return False

            Dim SplitAngleOrigin As Double
            Dim SplitAngleEnd As Double
            Dim AddedColor As Color
            AddedColor = ent.Color
            Dim AddedLayerName As String
            AddedLayerName = GetLayerName(ent)

            Dim op As Integer
            Dim nl As Line
            Dim na As Arc
            Dim DrawLine As Line

            If TypeOf ent Is Line Then
                Dim MyLine As Line
                MyLine = ent

                ' A split at either end would give a zero-length piece, so it is rejected.
                If IsSamePoint3d(MyLine.StartPoint, MySplitPoint) Then Return False
                If IsSamePoint3d(MyLine.EndPoint, MySplitPoint) Then Return False

                nl = New Line(MyLine.StartPoint, MySplitPoint)
                nl.LineWeight = m_CurrentLineWeight
                nl.LineWeightMethod = colorMethodType.byEntity
                Entities.Add(nl, AddedLayerName, AddedColor)

                nl = New Line(MySplitPoint, MyLine.EndPoint)
                nl.LineWeight = m_CurrentLineWeight
                nl.LineWeightMethod = colorMethodType.byEntity
                Entities.Add(nl, AddedLayerName, AddedColor)

            ElseIf TypeOf ent Is LinearPath Then

                ' SplitPolylineEdge is a 1-based edge number: edge op runs from Vertices(op - 1)
                ' to Vertices(op), so 0 never matches an edge.
                If SplitPolylineEdge = 0 Then Return False

                Dim MyPolyline As LinearPath
                MyPolyline = ent

                ' This pass rejects the split before anything is added, so a split point on an
                ' endpoint of the chosen edge never leaves a half-built polyline behind.
                For op = 1 To MyPolyline.Vertices.Count - 1
                    If SplitPolylineEdge = op And (MyPolyline.Vertices(op - 1) = MySplitPoint Or MyPolyline.Vertices(op) = MySplitPoint) Then Return False
                Next op

                ' Every edge becomes a separate Line. Only the chosen edge is cut in two; for
                ' example, 4 vertices with edge 2 give 4 lines: edge 1, two halves of edge 2, and
                ' edge 3.
                For op = 1 To MyPolyline.Vertices.Count - 1
                    Dim DrwLine As Line
                    DrwLine = New Line(MyPolyline.Vertices(op - 1), MyPolyline.Vertices(op))

                    If SplitPolylineEdge = op Then

                        If DrwLine.StartPoint = MySplitPoint Then Return False
                        If DrwLine.EndPoint = MySplitPoint Then Return False

                        DrawLine = New Line(DrwLine.StartPoint, MySplitPoint)
                        DrawLine.LineWeight = m_CurrentLineWeight
                        DrawLine.LineWeightMethod = colorMethodType.byEntity
                        Entities.Add(DrawLine, AddedLayerName, AddedColor)

                        DrawLine = New Line(MySplitPoint, DrwLine.EndPoint)
                        DrawLine.LineWeight = m_CurrentLineWeight
                        DrawLine.LineWeightMethod = colorMethodType.byEntity
                        Entities.Add(DrawLine, AddedLayerName, AddedColor)

                    Else
                        DrawLine = DrwLine
                        DrawLine.LineWeight = m_CurrentLineWeight
                        DrawLine.LineWeightMethod = colorMethodType.byEntity
                        Entities.Add(DrawLine, AddedLayerName, AddedColor)
                    End If

                Next op

            ElseIf TypeOf ent Is Arc Then
                Dim MyArc As Arc
                MyArc = ent

                If IsSamePoint3d(MyArc.StartPoint, MySplitPoint) Then Return False
                If IsSamePoint3d(MyArc.EndPoint, MySplitPoint) Then Return False

                Dim CenterPoint As Point3D
                Dim MyStartPoint As Point3D
                Dim MyEndPoint As Point3D
                Dim MySplitPoint2 As Point3D

                ' The center and the points are projected into the working plane first, so the
                ' angles come only from their X and Y.
                CenterPoint = GetWorkingPlanePoint(MyArc.Center)
                MyStartPoint = GetWorkingPlanePoint(MyArc.StartPoint)

                ' LineInclination gives the direction from the center to the point as degrees,
                ' which DegreesToRadians later converts. This first piece runs from the start
                ' angle to the split angle.
                oMath.LineInclination(MyStartPoint.X, MyStartPoint.Y, CenterPoint.X, CenterPoint.Y, SplitAngleOrigin)
                MySplitPoint2 = GetWorkingPlanePoint(MySplitPoint)
                oMath.LineInclination(MySplitPoint2.X, MySplitPoint2.Y, CenterPoint.X, CenterPoint.Y, SplitAngleEnd)
                ' Keeps the start angle below the split angle across the 0/360 seam. For example,
                ' a start of 350 and a split of 10 become -10 to 10.
                If SplitAngleOrigin > SplitAngleEnd Then SplitAngleOrigin = SplitAngleOrigin - 360.0#

                ' The new arc is built on mPlane with the original center and radius, and
                ' regenerated with a tolerance of 0.01 before it is added.
                na = New Arc(mPlane, MyArc.Center, MyArc.Radius, oMath.DegreesToRadians(SplitAngleOrigin), oMath.DegreesToRadians(SplitAngleEnd))
                na.Regen(0.01)
                na.LineWeight = m_CurrentLineWeight
                na.LineWeightMethod = colorMethodType.byEntity
                Entities.Add(na, AddedLayerName, AddedColor)

                MyEndPoint = GetWorkingPlanePoint(MyArc.EndPoint)
                ' The second piece runs from the split angle to the end angle.
                oMath.LineInclination(MyEndPoint.X, MyEndPoint.Y, CenterPoint.X, CenterPoint.Y, SplitAngleOrigin)
                MySplitPoint2 = GetWorkingPlanePoint(MySplitPoint)
                oMath.LineInclination(MySplitPoint2.X, MySplitPoint2.Y, CenterPoint.X, CenterPoint.Y, SplitAngleEnd)
                ' Lifts the end angle above the split angle when it wraps. For example, a split of
                ' 200 and an end of 5 give an arc from 200 to 365.
                If SplitAngleOrigin < SplitAngleEnd Then SplitAngleOrigin = SplitAngleOrigin + 360.0#

                na = New Arc(mPlane, MyArc.Center, MyArc.Radius, oMath.DegreesToRadians(SplitAngleEnd), oMath.DegreesToRadians(SplitAngleOrigin))
                na.Regen(0.01)
                na.LineWeight = m_CurrentLineWeight
                na.LineWeightMethod = colorMethodType.byEntity
                Entities.Add(na, AddedLayerName, AddedColor)


            ElseIf TypeOf ent Is Circle Then

                Dim MyCircle As Circle
                MyCircle = ent

                Dim CenterPoint As Point3D
                Dim MySplitPoint2 As Point3D

                ' A circle has no endpoints, so no split point is rejected here.
                MySplitPoint2 = GetWorkingPlanePoint(MySplitPoint)
                CenterPoint = GetWorkingPlanePoint(MyCircle.Center)
                oMath.LineInclination(MySplitPoint2.X, MySplitPoint2.Y, CenterPoint.X, CenterPoint.Y, SplitAngleOrigin)

                ' The circle becomes one full-turn arc that starts and ends at the split angle. A
                ' split at 30 gives 30 to 390, so its endpoints fall on the split point.
                na = New Arc(mPlane, MyCircle.Center, MyCircle.Radius, oMath.DegreesToRadians(SplitAngleOrigin), oMath.DegreesToRadians(SplitAngleOrigin + 360.0#))
                na.Regen(0.01)
                na.LineWeight = m_CurrentLineWeight
                na.LineWeightMethod = colorMethodType.byEntity
                Entities.Add(na, AddedLayerName, AddedColor)

            Else
                Return False
            End If
            Return True
hell:
            ShowErrorMessage(Err.Description, "Function SplitEntity", "DraftingViewportLayout.vb")
            Resume Next
        End Function

        ''' <summary>
        ''' Draws the trim preview built by DoTrim as 2-pixel GL lines, one per TrimLineSeg entry,
        ''' colored by the TrimLineColor entry at the same index. Only X and Y are sent.
        ''' </summary>
        Public Sub HighlightTrimLines()
            ' With Resume Next, a failing statement inside the loop is skipped and drawing goes
            ' on.
            On Error Resume Next
            Dim i As Integer

            ' Both operands of And are evaluated. Once TrimHighlighted or GetHighlightTrimed sets
            ' TrimLineSeg to Nothing, nothing is drawn.
            If Me.CommandTrim And TrimLineSeg IsNot Nothing Then
                For i = 0 To TrimLineSeg.Length - 1
                    gl.Color3ub(TrimLineColor(i).R, TrimLineColor(i).G, TrimLineColor(i).B)
                    gl.LineWidth(2.0!)
                    gl.Begin(OpenGL.Gl_.GL_LINES)
                    gl.Vertex2d(TrimLineSeg(i).P0.X, TrimLineSeg(i).P0.Y)
                    gl.Vertex2d(TrimLineSeg(i).P1.X, TrimLineSeg(i).P1.Y)
                    gl.End()
                Next i
            End If
        End Sub

        ''' <summary>
        ''' Recolors the highlighted entity in TrimColor, storing its previous color in BakColor
        ''' first, and asks for a repaint.
        ''' </summary>
        Public Sub HighlightTrimed()
            On Error GoTo hell
            If Me.HighlightSelectable > 0 Then
                ' HighlightSelectable is 1-based, so the entity index is one less and must fall
                ' inside the collection.
                If Me.HighlightSelectable - 1 < Me.Entities.Count Then
                    Dim e As Entity = Me.Entities(Me.HighlightSelectable - 1)
                    Me.BakColor = e.Color
                    e.ColorMethod = colorMethodType.byEntity
                    e.Color = Me.TrimColor
                    Me.Invalidate()
                End If

            End If
            Exit Sub
hell:
            ShowErrorMessage(Err.Description, "Sub HighlightTrimed", "DraftingViewportLayout.vb")
            Resume Next
        End Sub
        ''' <summary>
        ''' Draws a red outline of the two entities closest to the mouse while a fillet or chamfer
        ''' command is active. It draws nothing while TextBox1 is shown or while any entity is
        ''' already selected.
        ''' </summary>
        Private Sub DrawFilletChamferedOverlay(mouseLoc As System.Drawing.Point)
            On Error GoTo hell

            If Me.TextBox1.Visible = True Then Exit Sub
            If Me.SelectedNumber <> 0 Then Exit Sub

            Dim PointIndex As Integer

            If Me.CommandArcFillet = True Or Me.CommandChamfer = True Then

                ' TrimEntitySeg is filled from index 1, and index 0 is never drawn.
                Dim TrimEntitySeg() As Segment2D
                ReDim TrimEntitySeg(0)
                Dim SegmentCount As Integer
                SegmentCount = 0

                Dim SelectedEntity1Index As Integer
                Dim SelectedEntity2Index As Integer
                Dim TheEntity1 As Entity
                Dim TheEntity2 As Entity

                ' Only Line and Arc pairs produce segments. Any other pair leaves SegmentCount at
                ' 0, so the GL block below draws nothing.
                If Me.SelectClosestTwoEntities(mouseLoc, SelectedEntity1Index, SelectedEntity2Index) = True Then

                    TheEntity1 = Entities(SelectedEntity1Index)
                    TheEntity2 = Entities(SelectedEntity2Index)

                    Dim TrimLine1 As Line
                    Dim TrimLine2 As Line
                    Dim TrimArc1 As Arc
                    Dim TrimArc2 As Arc


                    If TypeOf TheEntity1 Is Line And TypeOf TheEntity2 Is Line Then
                        TrimLine1 = TheEntity1
                        TrimLine2 = TheEntity2
                        SegmentCount = 2
                        ReDim TrimEntitySeg(SegmentCount)

                        TrimEntitySeg(1) = Me.LineToSegment(TrimLine1.StartPoint, TrimLine1.EndPoint)
                        TrimEntitySeg(2) = Me.LineToSegment(TrimLine2.StartPoint, TrimLine2.EndPoint)

                    ElseIf TypeOf TheEntity1 Is Line And TypeOf TheEntity2 Is Arc Then

                        TrimLine1 = TheEntity1
                        TrimArc1 = TheEntity2

                        ' A tessellated arc becomes a chain of segments between consecutive
                        ' vertices. The array gets spare room and is shrunk afterwards. For
                        ' example, 9 vertices plus the line give 1 + 8 = 9 segments.
                        If TrimArc1.Vertices IsNot Nothing Then
                            SegmentCount = TrimArc1.Vertices.Length + 5
                            ReDim TrimEntitySeg(SegmentCount)
                            SegmentCount = 1.0
                            TrimEntitySeg(1) = Me.LineToSegment(TrimLine1.StartPoint, TrimLine1.EndPoint)
                            For PointIndex = 1 To TrimArc1.Vertices.Length - 1
                                SegmentCount = SegmentCount + 1
                                TrimEntitySeg(SegmentCount) = Me.LineToSegment(TrimArc1.Vertices(PointIndex - 1), TrimArc1.Vertices(PointIndex))
                            Next PointIndex
                            ReDim Preserve TrimEntitySeg(SegmentCount)
                        Else
                            SegmentCount = 2
                            ReDim TrimEntitySeg(SegmentCount)
                            TrimEntitySeg(1) = Me.LineToSegment(TrimLine1.StartPoint, TrimLine1.EndPoint)
                            TrimEntitySeg(2) = Me.LineToSegment(TrimArc1.StartPoint, TrimArc1.EndPoint)
                        End If


                    ElseIf TypeOf TheEntity1 Is Arc And TypeOf TheEntity2 Is Line Then
                        TrimLine1 = TheEntity2
                        TrimArc1 = TheEntity1

                        If TrimArc1.Vertices IsNot Nothing Then
                            SegmentCount = TrimArc1.Vertices.Length + 5
                            ReDim TrimEntitySeg(SegmentCount)
                            SegmentCount = 1.0
                            TrimEntitySeg(1) = Me.LineToSegment(TrimLine1.StartPoint, TrimLine1.EndPoint)
                            For PointIndex = 1 To TrimArc1.Vertices.Length - 1
                                SegmentCount = SegmentCount + 1
                                TrimEntitySeg(SegmentCount) = Me.LineToSegment(TrimArc1.Vertices(PointIndex - 1), TrimArc1.Vertices(PointIndex))
                            Next
                            ReDim Preserve TrimEntitySeg(SegmentCount)
                        Else
                            SegmentCount = 2
                            ReDim TrimEntitySeg(SegmentCount)
                            TrimEntitySeg(1) = Me.LineToSegment(TrimLine1.StartPoint, TrimLine1.EndPoint)
                            TrimEntitySeg(2) = Me.LineToSegment(TrimArc1.StartPoint, TrimArc1.EndPoint)
                        End If

                    ElseIf TypeOf TheEntity1 Is Arc And TypeOf TheEntity2 Is Arc Then
                        TrimArc1 = TheEntity1
                        TrimArc2 = TheEntity2

                        ' Both arcs must be tessellated for the chain form; otherwise each arc
                        ' falls back to its chord.
                        If TrimArc1.Vertices IsNot Nothing And TrimArc2.Vertices IsNot Nothing Then
                            SegmentCount = TrimArc2.Vertices.Length + TrimArc1.Vertices.Length + 5
                            ReDim TrimEntitySeg(SegmentCount)
                            SegmentCount = 0
                            For PointIndex = 1 To TrimArc1.Vertices.Length - 1
                                SegmentCount = SegmentCount + 1
                                TrimEntitySeg(SegmentCount) = Me.LineToSegment(TrimArc1.Vertices(PointIndex - 1), TrimArc1.Vertices(PointIndex))
                            Next

                            For PointIndex = 1 To TrimArc2.Vertices.Length - 1
                                SegmentCount = SegmentCount + 1
                                TrimEntitySeg(SegmentCount) = Me.LineToSegment(TrimArc2.Vertices(PointIndex - 1), TrimArc2.Vertices(PointIndex))
                            Next

                            ReDim Preserve TrimEntitySeg(SegmentCount)
                        Else
                            SegmentCount = 2
                            ReDim TrimEntitySeg(SegmentCount)

                            TrimEntitySeg(1) = Me.LineToSegment(TrimArc1.StartPoint, TrimArc1.EndPoint)
                            TrimEntitySeg(2) = Me.LineToSegment(TrimArc2.StartPoint, TrimArc2.EndPoint)

                        End If

                    End If


                    gl.Color3ub(255, 0, 0)
                    gl.LineWidth(2.0!)
                    gl.Begin(OpenGL.Gl_.GL_LINES)
                    ' Every segment sits between one GL_LINES Begin/End pair, as two 2D vertices.
                    For PointIndex = 1 To SegmentCount
                        gl.Vertex2d(TrimEntitySeg(PointIndex).P0.X, TrimEntitySeg(PointIndex).P0.Y)
                        gl.Vertex2d(TrimEntitySeg(PointIndex).P1.X, TrimEntitySeg(PointIndex).P1.Y)
                    Next
                    gl.End()
                End If

            End If
            Exit Sub
hell:
            ShowErrorMessage(Err.Description, "Sub DrawFilletChamferedOverlay", "DraftingViewportLayout.vb")
            Resume Next

        End Sub

        ''' <summary>
        ''' Applies the trim to the highlighted entity and returns True. It returns False when
        ''' nothing valid is highlighted, or when a call is already running.
        ''' </summary>
        Private Function TrimHighlighted() As Boolean

            Dim Value As Integer = Me.HighlightSelectable
            ' The Static flag lives across calls. Setting it on entry makes a re-entrant call, for
            ' example from the Refresh below, return False at once. It is cleared before each
            ' return.
            Static w As Boolean
            Dim r As Boolean = False

            If w Then Return False

            w = True

            If Value > 0 Then
                If Value - 1 < Me.Entities.Count Then
                    ' The preview is first rebuilt for the highlighted entity and painted before
                    ' the real trim begins.
                    Me.DoTrim(Me.current, mPlane, Me.Entities(Value - 1))
                    Me.HighlightTrimLines()
                    Me.Invalidate()
                    Me.Refresh()
                    If Value > 0 Then
                        Me.Entities(Value - 1).Selected = True
                    End If
                    ' The undo state is pushed before the second DoTrim call, and that call runs
                    ' with bPauseUndo set.
                    Me.PushUndo()
                    Me.bPauseUndo = True
                    Me.DoTrim(Me.current, mPlane, Nothing)
                    Me.bPauseUndo = False
                    Me.CommandSelectByPick = True
                    ' Clears the selection and preview state afterwards, so HighlightTrimLines
                    ' stops drawing and a later hover starts fresh. ClearAll runs only if the trim
                    ' leaves the collection empty.
                    Me.Entities.ClearSelection()
                    Me.Entities.Regen()
                    Me.PushLast()
                    If Me.Entities.Count = 0 Then Me.ClearAll()
                    Me.TrimLineSeg = Nothing
                    Me.TrimLineColor = Nothing
                    w = False
                    Return True
                End If

            End If

            w = False
            Return False

        End Function

        ''' <summary>
        ''' Rebuilds the trim preview for the entity under the mouse on each call. It passes DoTrim
        ''' a clone, so the drawing's own entity is not touched during the preview.
        ''' </summary>
        Private Sub GetHighlightTrimed(mouseLoc As System.Drawing.Point)
            On Error GoTo hell
            Dim hidePreview As Boolean

            ' hidePreview is set to False here and never changed, so the drag branch below depends
            ' on that value.
            hidePreview = False

            If Me.Entities.Count = 0 Then
                Exit Sub
            End If

            If Me.bDrag = True And hidePreview = True Then
                Me.TrimLineSeg = Nothing
                Me.TrimLineColor = Nothing
                Exit Sub
            End If

            If Me.HighlightSelectable > 0 Then


                Dim index As Integer = Me.HighlightSelectable - 1
                If index < Me.Entities.Count Then
                    Dim e0 As Entity = CType(Me.Entities(index).Clone, Entity)

                    ' Only these curve and surface types get a preview. For any other type the
                    ' previous TrimLineSeg is left as it is.
                    If TypeOf e0 Is Line Or
                                TypeOf e0 Is LinearPath Or
                                TypeOf e0 Is Circle Or
                                TypeOf e0 Is Ellipse Or
                                TypeOf e0 Is Arc Or
                                TypeOf e0 Is Curve Or
                                TypeOf e0 Is Surface Then

                        ' The mouse position is projected onto mPlane into current, and
                        ' mouseLocation is updated before DoTrim reads them.
                        Me.ScreenToPlane(mouseLoc, mPlane, current)
                        mouseLocation = mouseLoc
                        Me.DoTrim(Me.current, mPlane, e0)
                    End If
                End If

            Else
                ' With no highlighted entity the preview arrays are dropped, so HighlightTrimLines
                ' draws nothing.
                Me.TrimLineSeg = Nothing
                Me.TrimLineColor = Nothing
            End If
            Exit Sub
hell:
            ShowErrorMessage(Err.Description, "Sub GetHighlightTrimed", "DraftingViewportLayout.vb")
            Resume Next
        End Sub
        '************************************************
        '**                                            **
        '**     Comprueba si existe el Punto           **
        '**            el vector (xn(),yn()            **
        '**     Devuelve TRUE si est dentro           **
        '**                                            **
        '************************************************
        Private Function PointExists(x As Double, y As Double, ByVal xn() As Double, ByVal yn() As Double) As Boolean
            ' Compares the point with entries 1 to UBound(xn) of the paired arrays, so entry 0 is
            ' never checked. It returns True on the first entry FnSamePoint scores as 1, and
            ' otherwise False, the default of the function value. Errors, such as yn being shorter
            ' than xn, are skipped by Resume Next.
            On Error Resume Next
            Dim I As Integer
            For I = 1 To UBound(xn)
                If oMath.FnSamePoint(x, y, xn(I), yn(I)) = 1.0# Then Return True
            Next
            Exit Function
        End Function
#End Region
    End Class
End Namespace
