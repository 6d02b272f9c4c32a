' Scales the current selection about a base point and measures the selection's 2D extent. Both
' operations act only on entities that are selected and on m_CurrentLayer. DoScale builds one
' scaling transformation and appends a transformed clone of each qualifying entity. It then
' deselects every entity it did not clone and calls DeleteSelectedEntities. GetSelected2DBorder
' applies the same filter and grows a min/max box from points passed through GetWorkingPlanePoint,
' writing the result into its ByRef arguments. Both report errors through ShowErrorMessage and
' then carry on with the following statement.
Imports devDept.Eyeshot
Imports devDept.Eyeshot.Entities
Imports devDept.Geometry
Imports devDept.Graphics

Namespace DraftingViewportLayoutNameSpace
Partial Friend Class DraftingViewportLayout
    Inherits ViewportLayout

#Region " Methods "
#Region " 图元 "
#Region " 缩放图元 "
    ''' <summary>
    ''' 缩放图元
    ''' </summary>
    ''' <param name="ScalePoint">缩放基点</param>
    ''' <param name="ScaleFactor">缩放系数</param>
    ''' <remarks></remarks>
    Private Sub DoScale(ByVal ScalePoint As Point3D, _
     ByVal ScaleFactor As Double)
        ' On any error the handler shows a message and resumes at the statement after the failing
        ' one, so a failure on one entity does not stop the loop.
        On Error GoTo err_Renamed
        Dim k As Integer
        Dim oMCP As Entity
        Dim newLayer As String
        Dim oP As Entities.Point
        Dim oL As Line
        Dim oA As Arc
        Dim oC As Circle
        Dim oE As Ellipse
        Dim oLP As LinearPath
        Dim oCC As Curve
        Dim oCP As CompositeCurve
        Dim oM As Mesh
        Dim oS As Solid
        Dim oSU As Surface
        Dim oXForm As New Transformation
        ' An empty selection returns here, before PushUndo, so no undo entry is recorded for a
        ' scale that does nothing.
        If Me.SelectedNumber = 0 Then Exit Sub
        ' The undo snapshot is taken before any clone is added or original deleted. bPauseUndo is
        ' then raised so the adds and deletes below do not each push their own undo step.
        PushUndo()
        bPauseUndo = True
        ' The transformation is a uniform scale about ScalePoint. For example, base (1,1), factor
        ' 2 maps point (3,1) to (1+2*(3-1), 1+2*(1-1)) = (5,1), while ScalePoint itself stays
        ' fixed.
        oXForm.Scaling(ScalePoint, ScaleFactor)

        ' The upper bound of a VB For loop is evaluated once, so clones appended by Entities.Add
        ' during the loop lie past that bound and are not visited again.
        For k = 0 To Me.Entities.Count - 1
            oMCP = (Me.Entities(k))
            newLayer = GetLayerName(oMCP)
            ' Only entities that are both selected and on the current layer are scaled. Selected
            ' entities of any other type or layer get no scaled copy here and are deselected, so
            ' they are kept.
            If oMCP.Selected = True And newLayer = m_CurrentLayer Then
                ' Branches are tested in order, so an entity matching an earlier type test takes
                ' that branch even if a later test would also match. Each branch clones the
                ' original, transforms the clone and appends it, leaving the original in place for
                ' now.
                If TypeOf oMCP Is Entities.Point Then
                    oP = CType(CType(oMCP, Entities.Point).Clone, Entities.Point)
                    oP.TransformBy(oXForm)
                    ' The clone is added on the current layer with m_CurrentColor, so it takes the
                    ' current drawing colour rather than keeping the original's colour.
                    Me.Entities.Add(oP, m_CurrentLayer, m_CurrentColor)
                ElseIf TypeOf oMCP Is Line Then
                    oL = CType(CType(oMCP, Line).Clone, Line)
                    oL.TransformBy(oXForm)
                    Me.Entities.Add(oL, m_CurrentLayer, m_CurrentColor)
                ElseIf TypeOf oMCP Is Arc Then
                    oA = CType(CType(oMCP, Arc).Clone, Arc)
                    oA.TransformBy(oXForm)
                    Me.Entities.Add(oA, m_CurrentLayer, m_CurrentColor)
                ElseIf TypeOf oMCP Is Circle Then
                    oC = CType(CType(oMCP, Circle).Clone, Circle)
                    oC.TransformBy(oXForm)
                    Me.Entities.Add(oC, m_CurrentLayer, m_CurrentColor)
                ElseIf TypeOf oMCP Is Ellipse Then
                    oE = CType(CType(oMCP, Ellipse).Clone, Ellipse)
                    oE.TransformBy(oXForm)
                    Me.Entities.Add(oE, m_CurrentLayer, m_CurrentColor)
                ElseIf TypeOf oMCP Is LinearPath Then
                    oLP = CType(CType(oMCP, LinearPath).Clone, LinearPath)
                    oLP.TransformBy(oXForm)
                    Me.Entities.Add(oLP, m_CurrentLayer, m_CurrentColor)
                ElseIf TypeOf oMCP Is Curve Then
                    oCC = CType(CType(oMCP, Curve).Clone, Curve)
                    oCC.TransformBy(oXForm)
                    Me.Entities.Add(oCC, m_CurrentLayer, m_CurrentColor)
                ElseIf TypeOf oMCP Is devDept.Eyeshot.Entities.CompositeCurve Then
                    oCP = CType(CType(oMCP, CompositeCurve).Clone, CompositeCurve)
                    oCP.TransformBy(oXForm)
                    Me.Entities.Add(oCP, m_CurrentLayer, m_CurrentColor)
                ElseIf TypeOf oMCP Is Mesh Then
                    oM = CType(CType(oMCP, Mesh).Clone, Mesh)
                    oM.TransformBy(oXForm)
                    ' Mesh, Solid and Surface clones are added with m_CurrentSolidColor instead of
                    ' m_CurrentColor.
                    Me.Entities.Add(oM, m_CurrentLayer, m_CurrentSolidColor)
                ElseIf TypeOf oMCP Is Solid Then
                    oS = CType(CType(oMCP, Solid).Clone, Solid)
                    oS.TransformBy(oXForm)
                    Me.Entities.Add(oS, m_CurrentLayer, m_CurrentSolidColor)
                ElseIf TypeOf oMCP Is Surface Then
                    oSU = CType(CType(oMCP, Surface).Clone, Surface)
                    oSU.TransformBy(oXForm)
                    Me.Entities.Add(oSU, m_CurrentLayer, m_CurrentSolidColor)
                Else
                    oMCP.Selected = False
                End If
            Else
                oMCP.Selected = False
            End If
        Next

        ' By this point every entity that was not cloned has been deselected, so this call targets
        ' the originals that now have scaled copies.
        DeleteSelectedEntities()
        ' The undo pause is lifted only on this path. The early exit above returns before it is
        ' ever set.
        bPauseUndo = False
        Exit Sub

err_Renamed:
        ' The message names the routine and file so the user can see where the failure came from.
        ShowErrorMessage(Err.Description, "Sub DoScale", "DraftingViewportLayout.vb")
        ' Resume Next continues after the failing statement. If, for example, one clone fails to
        ' transform, the remaining entities are still processed.
        Resume Next
    End Sub
#End Region

    ''' <summary>
    ''' Computes the XY bounding box of the selected entities on m_CurrentLayer, using each point as
    ''' returned by GetWorkingPlanePoint. The box is written into the four ByRef arguments, which
    ''' are untouched if no qualifying point is found, so callers keep their own initial values in
    ''' that case. Entity types without a branch below, such as meshes or solids, add nothing to the
    ''' box.
    ''' </summary>
    Private Sub GetSelected2DBorder(ByRef xMin As Double, ByRef yMin As Double, ByRef xMax As Double, ByRef yMax As Double)
        ' Errors are reported and skipped, so a failure can leave the box built from only the
        ' points processed so far.
        On Error GoTo err_Renamed
        Dim j As Integer
        Dim k As Integer
        Dim oMCP As Entity
        Dim oP1 As New Point3D
        Dim oP2 As New Point3D
        Dim oP3 As New Point3D
        Dim oP4 As New Point3D
        Dim oP As Entities.Point
        Dim oL As Line
        Dim oA As Arc
        Dim oC As Circle
        Dim oE As Ellipse
        Dim oLP As LinearPath
        Dim oEA As EllipticalArc
        Dim oCC As Curve
        Dim oCP As CompositeCurve
        Dim newLayer As String
        Dim nCount As Short
        Dim nEntity As Integer
        Dim nVertex As Integer

        ' nVertex counts every point fed into the box across all entities. The first point
        ' (nVertex = 1) seeds all four bounds, and later points only widen them.
        nCount = 0
        nEntity = 0
        nVertex = 0
        For k = 0 To Me.Entities.Count - 1
            oMCP = (Me.Entities(k))
            newLayer = GetLayerName(oMCP)
            ' This is the same selection-and-layer filter DoScale uses, so the box matches what
            ' DoScale would scale.
            If oMCP.Selected = True And newLayer = m_CurrentLayer Then
                If TypeOf oMCP Is Entities.Point Then
                    nVertex = nVertex + 1
                    oP = CType(oMCP, Entities.Point)
                    oP1 = New Point3D()
                    ' A Point entity adds its single StartPoint to the box.
                    oP1 = GetWorkingPlanePoint(oP.StartPoint)
                    If nVertex = 1 Then
                        xMin = oP1.X
                        xMax = oP1.X
                        yMin = oP1.Y
                        yMax = oP1.Y
                    Else
                        If xMin > oP1.X Then
                            xMin = oP1.X
                        End If
                        If xMax < oP1.X Then
                            xMax = oP1.X
                        End If
                        If yMin > oP1.Y Then
                            yMin = oP1.Y
                        End If
                        If yMax < oP1.Y Then
                            yMax = oP1.Y
                        End If
                    End If
                ElseIf TypeOf oMCP Is Line Then
                    ' A Line counts as one step of nVertex but contributes both its start and end
                    ' points.
                    nVertex = nVertex + 1
                    oL = CType(oMCP, Line)
                    oP1 = New Point3D()
                    oP2 = New Point3D()
                    oP1 = GetWorkingPlanePoint(oL.StartPoint)
                    oP2 = GetWorkingPlanePoint(oL.EndPoint)
                    ' The first-point seed uses the start point. The comparisons below still run
                    ' afterwards, and they are harmless for the start point and widen the box to
                    ' the end point. For example, a first line from (0,0) to (4,2) seeds (0,0,0,0)
                    ' and then widens to xMax = 4, yMax = 2.
                    If nVertex = 1 Then
                        xMin = oP1.X
                        xMax = oP1.X
                        yMin = oP1.Y
                        yMax = oP1.Y
                    End If
                    If xMin > oP1.X Then
                        xMin = oP1.X
                    End If
                    If xMax < oP1.X Then
                        xMax = oP1.X
                    End If
                    If yMin > oP1.Y Then
                        yMin = oP1.Y
                    End If
                    If yMax < oP1.Y Then
                        yMax = oP1.Y
                    End If
                    ' The end point is compared against the box after the start point. A later
                    ' Point at (-1,3) would then give a final box of xMin = -1, yMin = 0, xMax =
                    ' 4, yMax = 3.
                    If xMin > oP2.X Then
                        xMin = oP2.X
                    End If
                    If xMax < oP2.X Then
                        xMax = oP2.X
                    End If
                    If yMin > oP2.Y Then
                        yMin = oP2.Y
                    End If
                    If yMax < oP2.Y Then
                        yMax = oP2.Y
                    End If
                ElseIf TypeOf oMCP Is Arc Then
                    oA = CType(oMCP, Arc)
                    ' Curved entities contribute the points in their Vertices list rather than an
                    ' analytic extent, so the box is only as tight as those points.
                    nEntity = oA.Vertices.Count
                    ' With an empty Vertices list, For j = 1 To 0 runs zero times and the entity
                    ' leaves the box unchanged. The index j - 1 converts the 1-based loop counter
                    ' to the list's 0-based index.
                    For j = 1 To nEntity
                        nVertex = nVertex + 1
                        oP1 = New Point3D()
                        oP1 = GetWorkingPlanePoint(oA.Vertices(j - 1))
                        If nVertex = 1 Then
                            xMin = oP1.X
                            xMax = oP1.X
                            yMin = oP1.Y
                            yMax = oP1.Y
                        Else
                            If xMin > oP1.X Then
                                xMin = oP1.X
                            End If
                            If xMax < oP1.X Then
                                xMax = oP1.X
                            End If
                            If yMin > oP1.Y Then
                                yMin = oP1.Y
                            End If
                            If yMax < oP1.Y Then
                                yMax = oP1.Y
                            End If
                        End If
                    Next j

                ElseIf TypeOf oMCP Is Circle Then
                    oC = CType(oMCP, Circle)
                    ' Circles take the same vertex-by-vertex path as arcs, each point advancing
                    ' nVertex.
                    nEntity = oC.Vertices.Count
                    For j = 1 To nEntity
                        nVertex = nVertex + 1
                        oP1 = New Point3D()
                        oP1 = GetWorkingPlanePoint(oC.Vertices(j - 1))
                        If nVertex = 1 Then
                            xMin = oP1.X
                            xMax = oP1.X
                            yMin = oP1.Y
                            yMax = oP1.Y
                        Else
                            If xMin > oP1.X Then
                                xMin = oP1.X
                            End If
                            If xMax < oP1.X Then
                                xMax = oP1.X
                            End If
                            If yMin > oP1.Y Then
                                yMin = oP1.Y
                            End If
                            If yMax < oP1.Y Then
                                yMax = oP1.Y
                            End If
                        End If
                    Next j
                ElseIf TypeOf oMCP Is Ellipse Then
                    oE = CType(oMCP, Ellipse)
                    ' Ellipses are handled the same way, and the first vertex seeds the box only
                    ' if no earlier entity has contributed a point.
                    nEntity = oE.Vertices.Count
                    For j = 1 To nEntity
                        nVertex = nVertex + 1
                        oP1 = New Point3D()
                        oP1 = GetWorkingPlanePoint(oE.Vertices(j - 1))
                        If nVertex = 1 Then
                            xMin = oP1.X
                            xMax = oP1.X
                            yMin = oP1.Y
                            yMax = oP1.Y
                        Else
                            If xMin > oP1.X Then
                                xMin = oP1.X
                            End If
                            If xMax < oP1.X Then
                                xMax = oP1.X
                            End If
                            If yMin > oP1.Y Then
                                yMin = oP1.Y
                            End If
                            If yMax < oP1.Y Then
                                yMax = oP1.Y
                            End If
                        End If
                    Next j
                ElseIf TypeOf oMCP Is LinearPath Then
                    oLP = CType(oMCP, LinearPath)
                    ' A LinearPath adds each of its vertices in turn.
                    nEntity = oLP.Vertices.Count
                    For j = 1 To nEntity
                        nVertex = nVertex + 1
                        oP1 = New Point3D()
                        oP1 = GetWorkingPlanePoint(oLP.Vertices(j - 1))
                        If nVertex = 1 Then
                            xMin = oP1.X
                            xMax = oP1.X
                            yMin = oP1.Y
                            yMax = oP1.Y
                        Else
                            If xMin > oP1.X Then
                                xMin = oP1.X
                            End If
                            If xMax < oP1.X Then
                                xMax = oP1.X
                            End If
                            If yMin > oP1.Y Then
                                yMin = oP1.Y
                            End If
                            If yMax < oP1.Y Then
                                yMax = oP1.Y
                            End If
                        End If
                    Next j
                ElseIf TypeOf oMCP Is EllipticalArc Then
                    ' EllipticalArc is tested only after Ellipse, so an entity matching the
                    ' Ellipse test never reaches this branch.
                    oEA = CType(oMCP, EllipticalArc)
                    nEntity = oEA.Vertices.Count
                    For j = 1 To nEntity
                        nVertex = nVertex + 1
                        oP1 = New Point3D()
                        oP1 = GetWorkingPlanePoint(oEA.Vertices(j - 1))
                        If nVertex = 1 Then
                            xMin = oP1.X
                            xMax = oP1.X
                            yMin = oP1.Y
                            yMax = oP1.Y
                        Else
                            If xMin > oP1.X Then
                                xMin = oP1.X
                            End If
                            If xMax < oP1.X Then
                                xMax = oP1.X
                            End If
                            If yMin > oP1.Y Then
                                yMin = oP1.Y
                            End If
                            If yMax < oP1.Y Then
                                yMax = oP1.Y
                            End If
                        End If
                    Next j
                ElseIf TypeOf oMCP Is Curve Then
                    oCC = CType(oMCP, Curve)
                    ' A Curve reaches this branch only if none of the earlier type tests matched
                    ' it.
                    nEntity = oCC.Vertices.Count
                    For j = 1 To nEntity
                        nVertex = nVertex + 1
                        oP1 = New Point3D()
                        oP1 = GetWorkingPlanePoint(oCC.Vertices(j - 1))
                        If nVertex = 1 Then
                            xMin = oP1.X
                            xMax = oP1.X
                            yMin = oP1.Y
                            yMax = oP1.Y
                        Else
                            If xMin > oP1.X Then
                                xMin = oP1.X
                            End If
                            If xMax < oP1.X Then
                                xMax = oP1.X
                            End If
                            If yMin > oP1.Y Then
                                yMin = oP1.Y
                            End If
                            If yMax < oP1.Y Then
                                yMax = oP1.Y
                            End If
                        End If
                    Next j
                ElseIf TypeOf oMCP Is CompositeCurve Then
                    oCP = CType(oMCP, CompositeCurve)
                    ' A CompositeCurve is tested last, so it is measured here only if no earlier
                    ' branch matched it.
                    nEntity = oCP.Vertices.Count
                    For j = 1 To nEntity
                        nVertex = nVertex + 1
                        oP1 = New Point3D()
                        oP1 = GetWorkingPlanePoint(oCP.Vertices(j - 1))
                        If nVertex = 1 Then
                            xMin = oP1.X
                            xMax = oP1.X
                            yMin = oP1.Y
                            yMax = oP1.Y
                        Else
                            If xMin > oP1.X Then
                                xMin = oP1.X
                            End If
                            If xMax < oP1.X Then
                                xMax = oP1.X
                            End If
                            If yMin > oP1.Y Then
                                yMin = oP1.Y
                            End If
                            If yMax < oP1.Y Then
                                yMax = oP1.Y
                            End If
                        End If
                    Next j

                End If
            End If
        Next k
        ' Normal completion leaves here so execution does not fall into the error handler below.
        Exit Sub

err_Renamed:
        ShowErrorMessage(Err.Description, "Sub GetSelected2DBorder", "DraftingViewportLayout.vb")
        ' Execution resumes after the failing statement, so the loop goes on with the remaining
        ' points and entities.
        Resume Next
    End Sub
#End Region
#End Region
End Class
End Namespace
