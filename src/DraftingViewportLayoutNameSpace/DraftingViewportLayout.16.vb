' Implements solid Boolean commands (subtract, intersect, union, merge-all) on entities of the
' current layer. Each method gathers selected or selectable Solid, Mesh or PlanarSurface entities
' into a Solid array, converting each, and runs the matching Solid Boolean. When there is a
' result, it brackets the edit with PushUndo and PushLast, adds the results on m_CurrentLayer in
' m_CurrentSolidColor and sets bIsChanged. The subtract, intersect and union commands then delete
' the still-selected inputs, so entities that were not used are deselected first.
Imports devDept.Eyeshot
Imports devDept.Eyeshot.Entities
Imports devDept.Geometry
Imports devDept.Graphics

Namespace DraftingViewportLayoutNameSpace
Partial Friend Class DraftingViewportLayout
    Inherits ViewportLayout

    ''' <summary>
    ''' 差集
    ''' </summary>
    Public Function DoSubtract() As Boolean
        Dim e As Entity
        Dim ret As Boolean
        Dim m, n, iBase, iTool As Integer
        m = SelectedNumber()
        If m <> 2 Then Return False
        ' From here on, a runtime error moves on to the next statement, so a conversion that
        ' throws leaves its array slot Nothing instead of ending the method.
        On Error Resume Next
        Dim solids() As Solid = Nothing
        m = 0
        n = 0
        ' n counts entities from 1, so n - 1 is the zero-based position compared with
        ' LastSelectedEntity; solids is filled from index 1, leaving index 0 unused.
        For Each e In Me.Entities
            n = n + 1
            Dim oldLayerName As String
            oldLayerName = GetLayerName(e)
            If e.Selected And oldLayerName = m_CurrentLayer Then
                If TypeOf e Is Solid Then
                    m = m + 1
                    ReDim Preserve solids(m)
                    solids(m) = CType(e, Solid).ConvertToMesh(True).ConvertToSolid
                    ' The entity selected last becomes the tool and the other the base. For
                    ' example, if entities at positions 2 and 5 are selected and
                    ' LastSelectedEntity is 5, solids(1) is the base and solids(2) the tool,
                    ' giving solids(1) minus solids(2).
                    If n - 1 <> LastSelectedEntity Then
                        iBase = m
                    Else
                        iTool = m
                    End If
                ElseIf TypeOf e Is Mesh Then
                    m = m + 1
                    ReDim Preserve solids(m)
                    solids(m) = CType(CType(e, Mesh).ConvertToSolid, Solid).Clone
                    If n - 1 <> LastSelectedEntity Then
                        iBase = m
                    Else
                        iTool = m
                    End If
                ElseIf TypeOf e Is PlanarSurface Then
                    m = m + 1
                    ReDim Preserve solids(m)
                    solids(m) = CType(CType(e, Surface).ConvertToSolid(0.001, 0), Solid).Clone
                    If n - 1 <> LastSelectedEntity Then
                        iBase = m
                    Else
                        iTool = m
                    End If
                End If
            Else
                ' Selected entities on other layers are deselected so that DeleteSelectedEntities
                ' below does not remove them.
                e.Selected = False
            End If
        Next
        If m > 1 Then
            Dim diffSolids() As Solid
            diffSolids = Solid.Difference(solids(iBase), solids(iTool), 0.01)
            If diffSolids IsNot Nothing Then
                ' Length is converted to Boolean here, so any non-zero count adds every resulting
                ' piece.
                If diffSolids.Length Then
                    PushUndo()
                    Me.Entities.AddRange(diffSolids, m_CurrentLayer, m_CurrentSolidColor)
                    Me.DeleteSelectedEntities()
                    Me.Entities.Regen()
                    Me.Invalidate()
                    ret = True
                    bIsChanged = True
                    PushLast()
                End If
            End If
        End If
        Return ret
    End Function
    ''' <summary>
    ''' 交集
    ''' </summary>
    Public Function DoIntersect() As Boolean
        Dim e As Entity
        Dim ret As Boolean
        Dim m, n As Integer
        m = SelectedNumber()
        If m <> 2 Then Return False
        On Error Resume Next
        Dim solids() As Solid = Nothing
        m = 0
        n = 0
        ' Unlike DoSubtract, a Solid is cloned directly rather than round-tripped through a mesh.
        ReDim solids(0)
        For Each e In Me.Entities
            n = n + 1
            Dim oldLayerName As String
            oldLayerName = GetLayerName(e)
            If e.Selected And oldLayerName = m_CurrentLayer Then
                If TypeOf e Is Solid Then
                    m = m + 1
                    ReDim Preserve solids(m)
                    solids(m) = CType(e, Solid).Clone
                ElseIf TypeOf e Is Mesh Then
                    m = m + 1
                    ReDim Preserve solids(m)
                    solids(m) = CType(CType(e, Mesh).ConvertToSolid, Solid).Clone
                ElseIf TypeOf e Is PlanarSurface Then
                    m = m + 1
                    ReDim Preserve solids(m)
                    solids(m) = CType(CType(e, Surface).ConvertToSolid(0.001, 0), Solid).Clone
                End If
            Else
                e.Selected = False
            End If
            ' Collection stops at the second solid, so entities after it keep their selection
            ' state. Order does not matter here because intersection is symmetric.
            If m = 2 Then Exit For
        Next
        If m > 1 Then
            ' The undo snapshot is pushed before the intersection is known to produce anything.
            PushUndo()
            Dim diffSolids() As Solid
            diffSolids = Solid.Intersection(solids(1), solids(2), 0)
            If diffSolids IsNot Nothing AndAlso diffSolids.Length > 0 Then
                ' Only the first resulting solid is added, even if the intersection yields several
                ' pieces.
                Me.Entities.Add(diffSolids(0), m_CurrentLayer, m_CurrentSolidColor)
                Me.DeleteSelectedEntities()
                Me.Entities.Regen()
                Me.Invalidate()
                ret = True
                bIsChanged = True
                PushLast()
            End If
        End If
        Return ret
    End Function

    ''' <summary>
    ''' 合并
    ''' </summary>
    Public Function DoUnion() As Boolean
        Dim e As Entity
        Dim ret As Boolean
        Dim n As Integer
        n = SelectedNumber()
        ' Any number of selected entities above one is accepted. The array here is zero-based,
        ' unlike the 1-based arrays in the two methods above.
        If n <= 1 Then Return False
        On Error Resume Next
        Dim solids() As Solid = Nothing
        n = 0
        For Each e In Me.Entities
            Dim oldLayerName As String
            oldLayerName = GetLayerName(e)
            If e.Selected And oldLayerName = m_CurrentLayer Then
                If TypeOf e Is Solid Then
                    n = n + 1
                    ReDim Preserve solids(n - 1)
                    solids(n - 1) = CType(e, Solid).ConvertToMesh(True).ConvertToSolid
                    e.Selected = True
                ElseIf TypeOf e Is Mesh Then
                    n = n + 1
                    ReDim Preserve solids(n - 1)
                    solids(n - 1) = CType(CType(e, Mesh).ConvertToSolid, Solid).Clone
                    e.Selected = True
                Else
                    ' Selected entities of other types, including planar surfaces, are deselected
                    ' and so survive the delete below.
                    e.Selected = False
                End If
            Else
                e.Selected = False
            End If
        Next
        If n > 1 Then
            Dim diffSolids() As Solid
            ' All collected solids are combined in one call rather than pairwise.
            diffSolids = Solid.Union(solids)
            If diffSolids IsNot Nothing AndAlso diffSolids.Length > 0 Then
                ' ret is still False at this point, so PushUndo always runs once before the
                ' results are added.
                If ret = False Then
                    PushUndo()
                End If
                Dim cnt As Integer = diffSolids.Count
                For i As Integer = 1 To cnt
                    ' Each result is regenerated before it is added to the entity list.
                    diffSolids(i - 1).Regen(0)
                    Me.Entities.Add(diffSolids(i - 1), m_CurrentLayer, m_CurrentSolidColor)
                Next
                Me.DeleteSelectedEntities()
                Me.Entities.Regen()
                Me.Invalidate()
                ret = True
                bIsChanged = True
                PushLast()
            End If
        End If
        Return ret
    End Function
    ''' <summary>
    ''' 全部融合
    ''' </summary>
    Public Function DoUnionAll() As Boolean
        Dim e As Entity
        Dim m, n As Integer
        Dim ret As Boolean
        Dim srcEntities() As Entity = Nothing
        On Error Resume Next
        Dim cnt, selCount As Integer
        Dim solids() As Solid = Nothing
        ' This command ignores the user's selection and works on every selectable entity on the
        ' current layer.
        ClearAllSelection()
        cnt = 0
        For Each e In Me.Entities
            Dim oldLayerName As String
            oldLayerName = GetLayerName(e)
            If e.Selectable And oldLayerName = m_CurrentLayer Then
                selCount += 1
                If TypeOf e.EntityData Is CustomData Then
                    Dim cData As CustomData = CType(e.EntityData, CustomData)
                    ' Entities whose CustomData equals ToDeleteDataString are left out of the
                    ' merge.
                    If cData.Data = ToDeleteDataString Then
                        Continue For
                    End If
                End If
                If TypeOf e Is Solid Then
                    cnt += 1
                    ReDim Preserve solids(cnt - 1)
                    ReDim Preserve srcEntities(cnt - 1)
                    solids(cnt - 1) = CType(CType(e, Solid).ConvertToMesh(True).ConvertToSolid, Solid).Clone
                    ' srcEntities keeps the live entity beside each converted solid, so a merge
                    ' can remove the right originals.
                    srcEntities(cnt - 1) = e
                ElseIf TypeOf e Is Mesh Then
                    cnt += 1
                    ReDim Preserve solids(cnt - 1)
                    ReDim Preserve srcEntities(cnt - 1)
                    solids(cnt - 1) = CType(CType(e, Mesh).ConvertToSolid, Solid).Clone
                    srcEntities(cnt - 1) = e
                End If
            End If
        Next
        If cnt > 1 Then
            ' This is a pairwise merge in which a merged solid stays in slot m and keeps absorbing
            ' later solids. For example, with A, B and C where A touches B and B touches C, A and
            ' B merge into AB at slot 1 and slot 2 is cleared. Then AB and C merge into ABC, and m
            ' = 2 is skipped because its slot is Nothing.
            For m = 1 To cnt - 1
                For n = m + 1 To cnt
                    If solids(m - 1) Is Nothing OrElse solids(n - 1) Is Nothing Then Continue For
                    Dim diffSolids() As Solid
                    diffSolids = Solid.Union(solids(m - 1), solids(n - 1), 0)
                    If diffSolids IsNot Nothing Then
                        ' Only a union that comes back as exactly one solid counts as a merge; any
                        ' other count leaves both inputs in place.
                        If diffSolids.Length = 1 Then
                            If ret = False Then
                                ' The undo snapshot is taken once, before the first merge.
                                PushUndo()
                            End If
                            Me.Entities.AddRange(diffSolids, m_CurrentLayer, m_CurrentSolidColor)
                            Me.Entities.Remove(srcEntities(m - 1))
                            Me.Entities.Remove(srcEntities(n - 1))
                            solids(m - 1) = diffSolids(0)
                            ' The merged entity replaces the source at slot m, so a later merge
                            ' removes it from Entities instead of leaving a stale piece behind.
                            srcEntities(m - 1) = diffSolids(0)
                            solids(n - 1) = Nothing
                            ret = True
                        End If
                    End If
                Next
            Next
            ' Regeneration, redraw and the closing PushLast happen only if at least one merge took
            ' place.
            If ret Then
                Me.Entities.Regen()
                Me.Invalidate()
                bIsChanged = True
                PushLast()
            End If
        End If
        Return ret
    End Function
End Class

End Namespace
