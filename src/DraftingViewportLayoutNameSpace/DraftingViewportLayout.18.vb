' Editing commands for the drafting viewport: joining selected shapes into LinearPath entities,
' exploding multi-vertex entities into single Line segments, and mirroring selected entities
' across a plane, plus a pair of helpers that record selected entities and later restore them.
' Each edit is wrapped in PushUndo and PushLast for undo, and ClearAll runs at the end. New
' entities go on m_CurrentLayer with m_CurrentColor and m_CurrentLineWeight. Errors are reported
' through ShowErrorMessage and Resume Next, so execution carries on after the failing statement.
' Select3DMirrorPlane saves the plane and starts the object manipulator before Do3DMirror uses
' mPlane, and Do3DMirror then restores the saved plane.
#Region "Imports"

Imports devDept.Eyeshot
Imports devDept.Eyeshot.Entities
Imports devDept.Graphics
Imports devDept.Geometry
Imports devDept.Eyeshot.Control
Imports System.Runtime.InteropServices
Imports ErrorLog
#End Region 'Imports

Namespace DraftingViewportLayoutNameSpace
Partial Friend Class DraftingViewportLayout
    Inherits ViewportLayout

#Region "Global Variables"

#Region "Forms and Objects"

#End Region 'Forms and Object

#Region "Variables"

#End Region 'Variables

#End Region 'Global Variables

#Region "Private Functions  & Subs"

#End Region 'Private Functions  & Subs

#Region "Public Function  & subs"

#Region "Eyeshot Peditp.frm"

    ''' <summary>
    ''' FindShapes groups the entities into numbered shapes. Each shape is either rebuilt as its own
    ''' closed path (flag 0) or greedily chained with later shapes whose endpoints lie within
    ''' MinGapDistance (flag 1). Every chain becomes one LinearPath and the source entities are
    ''' removed. Returns True once at least one path has been added.
    ''' </summary>
    Public Function Pedit(ByVal MinGapDistance As Double, ByVal MinSegmentLength As Double, ByVal bSelectResult As Boolean, ByVal bOnlyClosed As Boolean) As Boolean
        On Error GoTo HandleERR
        '***************************************************
        '-----------------PEDIT JOIN--------------------
        'Desciption:Join selected entities in one Polyline
        'Parameters:MinGapDistance    :Gap between entities
        'Return    :true if one Polyline is generated
        '****************************************************
        'Function Code:
        Dim intHandle() As Integer = Nothing 'Handles random arrays
        Dim PolylineNum As Integer 'polyleneNum = number of Polylines
        Pedit = False
        ' PolyData rows 13, 14 and 15 hold 1-based coordinate arrays per shape, and row 16 holds
        ' its flag. Verts(j) is the shape number of entity slot j, and intHandle(j) is that
        ' entity's index in Entities.
        Dim PolyData(,) As Object = Nothing
        Dim Selected() As Boolean = Nothing
        Dim X() As Double, Y() As Double, X_() As Double, Y_() As Double, Z() As Double, Z_() As Double
        Dim m As Integer, Ind As Integer, i As Integer, k As Integer, J As Integer, r As Integer, Rep As Integer, p As Integer
        Dim Dist As Double, Dist1 As Double
        Dim tSelected() As Boolean
        Dim tmpVector As Point3D = Nothing
        Dim Verts() As Integer = Nothing
        Dim minDist As Double
        Dim bDoContinue As Boolean
        Dim bInvList As Boolean
        ' Slot 0 stays 0 as a placeholder. Queued indices start at slot 1, and the removal loop at
        ' the end stops at slot 1.
        Dim IndexArr(0) As Integer

        ' The value 2 is handed to FindShapes, and the variable is then overwritten with the
        ' number of shapes it returns.
        PolylineNum = 2
        PolylineNum = FindShapes(Entities, PolylineNum, 0.0, 0.0, intHandle, Verts, PolyData, Selected, False)
        If PolylineNum = 0 Then Exit Function
        PushUndo()
        ' tSelected (1-based) marks shapes already emitted or absorbed into a chain. Because
        ' chains only scan shapes m > k, an absorbed shape is skipped when the loop later reaches
        ' it.
        ReDim tSelected(PolylineNum)
        For k = 1 To PolylineNum
            If tSelected(k) = False Then '-----------------Treat Polyline untreated--------------
                X = PolyData(13, k)
                Y = PolyData(14, k)
                Z = PolyData(15, k)

                ' In closed-only mode, flag-1 shapes are not joined: their source entities are
                ' reselected and left in place. Nothing can absorb them, since every flag-1 shape
                ' takes this branch in this mode and flag-0 shapes never join.
                If bOnlyClosed = True And PolyData(16, k) = 1 Then
                    For j = 1 To UBound(Verts)
                        If Verts(j) = k Then
                            Entities(intHandle(j)).Selected = True
                        End If
                    Next
                ElseIf PolyData(16, k) = 0 Then '--Polyline---------------------------
                    tSelected(k) = True
                    ' Closes the outline by repeating the first point when the first and last
                    ' points differ in X or Y. Z is not compared.
                    If X(1) <> X(UBound(X)) Or Y(1) <> Y(UBound(Y)) Then
                        ReDim Preserve X(UBound(X) + 1)
                        ReDim Preserve Y(UBound(Y) + 1)
                        ReDim Preserve Z(UBound(Z) + 1)
                        X(UBound(X)) = X(1)
                        Y(UBound(Y)) = Y(1)
                        Z(UBound(Z)) = Z(1)
                    End If
                    'Delete Zero Length segments
                    CleanSmallSegments(X, Y, Z, MinSegmentLength)

                    Dim TmpPoint3D As New List(Of Point3D)
                    TmpPoint3D.Clear()
                    For i = 1 To UBound(X)
                        tmpVector = New Point3D
                        tmpVector.X = X(i)
                        tmpVector.Y = Y(i)
                        tmpVector.Z = Z(i)
                        TmpPoint3D.Add(GetRealPlanePoint(tmpVector))
                    Next
                    ' After cleaning and plane mapping the path may no longer end on its start, so
                    ' the first point is appended again if IsClosed reports it open.
                    If Not IsClosed(TmpPoint3D) Then
                        tmpVector = New Point3D
                        tmpVector.X = X(1)
                        tmpVector.Y = Y(1)
                        tmpVector.Z = Z(1)
                        tmpVector = GetRealPlanePoint(tmpVector)
                        TmpPoint3D.Add(tmpVector)
                    End If
                    Dim ln As New LinearPath(TmpPoint3D)
                    ln.LineWeight = m_CurrentLineWeight
                    ln.LineWeightMethod = colorMethodType.byEntity
                    ' Without bOnlyClosed the whole selection is deleted once, before the first
                    ' path is added, since Pedit becomes True right after. With it, the source
                    ' entities of each shape k are deselected and their indices are queued in
                    ' IndexArr for removal at the end.
                    If Not Pedit Then
                        If bOnlyClosed = False Then DeleteSelectedEntities()
                    End If
                    ' The source entities are deselected here so DeleteSelectedEntities cannot
                    ' take them. They are removed by index at the end instead.
                    If bOnlyClosed = True Then 'Pedit Join Closed Objects Only
                            For j = 1 To UBound(Verts)
                                If Verts(j) = k Then
                                    Entities(intHandle(j)).Selected = False
                                    ReDim Preserve IndexArr(UBound(IndexArr) + 1)
                                    IndexArr(UBound(IndexArr)) = intHandle(j)
                                End If
                            Next
                    End If
                    ln.Selected = bSelectResult
                    ' New paths are appended after the existing entities, so the indices queued in
                    ' IndexArr still refer to the source entities.
                    Entities.Add(ln, m_CurrentLayer, m_CurrentColor)
                    Pedit = True 'return of the function
                ElseIf k <> PolylineNum Then
                    ' Each pass absorbs at most one untreated flag-1 shape whose endpoint lies
                    ' nearest to either end of the current chain. Passes repeat until no endpoint
                    ' is within the gap.
                    Do While True
                        Dist = 0.0
                        Dist1 = 0.0
                        Ind = 0
                        ' Starting at MinGapDistance means only strictly smaller gaps qualify, so
                        ' with a gap of 0.0 nothing is ever joined.
                        minDist = MinGapDistance
                        bDoContinue = False
                        bInvList = False
                        For m = k + 1 To PolylineNum
                            If tSelected(m) = False Then ' if not yet joint
                                X_ = PolyData(13, m) 'Vector containg X coordinates of the Polyline m
                                Y_ = PolyData(14, m) 'Vector containg Y coordinates of the Polyline m
                                Z_ = PolyData(15, m) 'Vector containg Z coordinates of the Polyline m
                                If PolyData(16, m) = 1 Then '-------Check if this element is a polyline or entity !
                                    ' Four endpoint pairs are tested, using X and Y only:
                                    ' start-start prepends reversed, start-end prepends as is,
                                    ' end-start appends as is, and end-end appends reversed. A
                                    ' later test replaces an earlier one only when its distance is
                                    ' strictly smaller.
                                    oMath.Distance(X(1), Y(1), X_(1), Y_(1), Dist)
                                    If minDist > Dist Then
                                        minDist = Dist
                                        Ind = m
                                        bDoContinue = True
                                        bInvList = True
                                    End If
                                    oMath.Distance(X(1), Y(1), X_(UboundDblX(X_)), Y_(UboundDblX(Y_)), Dist1)
                                    If minDist > Dist1 Then
                                        minDist = Dist1
                                        Ind = m
                                        bDoContinue = True
                                        bInvList = False
                                    End If
                                    oMath.Distance(X(UboundDblX(X)), Y(UboundDblX(Y)), X_(1), Y_(1), Dist)
                                    If minDist > Dist Then
                                        minDist = Dist
                                        Ind = m
                                        bDoContinue = False
                                        bInvList = False
                                    End If
                                    oMath.Distance(X(UboundDblX(X)), Y(UboundDblX(Y)), X_(UboundDblX(X_)), Y_(UboundDblX(Y_)), Dist1)
                                    If minDist > Dist1 Then
                                        minDist = Dist1
                                        Ind = m
                                        bDoContinue = False
                                        bInvList = True
                                    End If
                                End If 'PolyData(16, m) = 1 Then
                            End If 'tSelected(m) = False Then
                        Next m

                        ' For example, a chain (0,0)-(10,0) and a candidate (10.05,0)-(20,0) with
                        ' a gap of 0.1: only end-start gives 0.05, which is below 0.1, so the
                        ' candidate is appended unreversed and X becomes 0, 10, 10.05, 20.
                        If Ind <> 0 Then
                            If bDoContinue Then
                                'sort PointList
                                Dim TmpDataXt() As Double
                                Dim TmpDataYt() As Double
                                Dim TmpDataZt() As Double
                                ' Prepend case: the current chain is saved, the arrays are reset
                                ' to slot 0, the candidate is copied in, and the saved chain
                                ' follows it. Both touching endpoints are kept.
                                TmpDataXt = X
                                TmpDataYt = Y
                                TmpDataZt = Z
                                ReDim X(0)
                                ReDim Y(0)
                                ReDim Z(0)
                                X_ = PolyData(13, Ind)
                                Y_ = PolyData(14, Ind)
                                Z_ = PolyData(15, Ind)
                                p = UboundDblX(X)
                                ReDim Preserve X(p + UboundDblX(X_))
                                ReDim Preserve Y(p + UboundDblX(Y_))
                                ReDim Preserve Z(p + UboundDblX(Z_))
                                ' When reversed, the candidate is copied from its last point back
                                ' to its first, so the endpoint nearest the chain lands next to
                                ' it.
                                If Not bInvList Then
                                    For r = 1 To UboundDblX(X_)
                                        p += 1
                                        X(p) = X_(r)
                                        Y(p) = Y_(r)
                                        Z(p) = Z_(r)
                                    Next r
                                Else
                                    For r = UboundDblX(X_) To 1 Step -1
                                        p += 1
                                        X(p) = X_(r)
                                        Y(p) = Y_(r)
                                        Z(p) = Z_(r)
                                    Next r
                                End If
                                '----Add End List
                                p = UboundDblX(X)
                                ReDim Preserve X(p + UboundDblX(TmpDataXt))
                                ReDim Preserve Y(p + UboundDblX(TmpDataYt))
                                ReDim Preserve Z(p + UboundDblX(TmpDataZt))
                                For Rep = 1 To UboundDblX(TmpDataXt)
                                    p += 1
                                    X(p) = TmpDataXt(Rep)
                                    Y(p) = TmpDataYt(Rep)
                                    Z(p) = TmpDataZt(Rep)
                                Next Rep
                                ' Marking the absorbed shape keeps later passes and later values
                                ' of k from using it again.
                                tSelected(Ind) = True
                            Else
                                X_ = PolyData(13, Ind)
                                Y_ = PolyData(14, Ind)
                                Z_ = PolyData(15, Ind)
                                p = UboundDblX(X)
                                ReDim Preserve X(p + UboundDblX(X_))
                                ReDim Preserve Y(p + UboundDblX(Y_))
                                ReDim Preserve Z(p + UboundDblX(Z_))
                                If Not bInvList Then
                                    For r = 1 To UboundDblX(X_)
                                        p += 1
                                        X(p) = X_(r)
                                        Y(p) = Y_(r)
                                        Z(p) = Z_(r)
                                    Next r  ' r
                                Else
                                    For r = UboundDblX(X_) To 1 Step -1
                                        p += 1
                                        X(p) = X_(r)
                                        Y(p) = Y_(r)
                                        Z(p) = Z_(r)
                                    Next r  ' r
                                End If
                                tSelected(Ind) = True
                            End If
                        Else
                            ' No untreated flag-1 shape lies within the gap of either end, so the
                            ' chain is complete.
                            Exit Do
                        End If
                    Loop

                    'Delete Zero Lenght segments
                    CleanSmallSegments(X, Y, Z, MinSegmentLength)
                    ' The joined chain is emitted as an open path; unlike flag-0 shapes, no
                    ' closing point is added.
                    tSelected(k) = True
                    Dim TmpPoint3D As New List(Of Point3D)
                    TmpPoint3D.Clear()
                    For p = 1 To UBound(X) '------Convert Polyline to Line
                        tmpVector = New Point3D
                        tmpVector.X = X(p)
                        tmpVector.Y = Y(p)
                        tmpVector.Z = Z(p)
                        TmpPoint3D.Add(GetRealPlanePoint(tmpVector))
                    Next
                    Dim ln As New LinearPath(TmpPoint3D)
                    ln.LineWeight = m_CurrentLineWeight
                    ln.LineWeightMethod = colorMethodType.byEntity
                    ' Here queuing for removal happens only while Pedit is still False. For flag-1
                    ' shapes this branch is reached only with bOnlyClosed False.
                    If Not Pedit Then
                        If bOnlyClosed = False Then DeleteSelectedEntities()
                        If bOnlyClosed = True Then
                            For j = 1 To UBound(Verts)
                                If Verts(j) = k Then
                                    Entities(intHandle(j)).Selected = False
                                    ReDim Preserve IndexArr(UBound(IndexArr) + 1)
                                    IndexArr(UBound(IndexArr)) = intHandle(j)
                                End If
                            Next j
                        End If
                    End If  '5
                    ln.Selected = bSelectResult
                    Entities.Add(ln, m_CurrentLayer, m_CurrentColor)
                    Pedit = True 'return of the function
                Else
                    ' The last shape has no later shapes to join with, so it is cleaned and
                    ' emitted on its own as an open path.
                    CleanSmallSegments(X, Y, Z, MinSegmentLength)
                    tSelected(k) = True
                    Dim TmpPoint3D As New List(Of Point3D)
                    TmpPoint3D.Clear()
                    For p = 1 To UBound(X) '------Convert Polyline to Line
                        tmpVector = New Point3D
                        tmpVector.X = X(p)
                        tmpVector.Y = Y(p)
                        tmpVector.Z = Z(p)
                        TmpPoint3D.Add(GetRealPlanePoint(tmpVector))
                    Next

                    Dim ln As New LinearPath(TmpPoint3D)
                    ln.LineWeight = m_CurrentLineWeight
                    ln.LineWeightMethod = colorMethodType.byEntity
                    If Not Pedit Then
                        If bOnlyClosed = False Then DeleteSelectedEntities()
                        If bOnlyClosed = True Then
                            For j = 1 To UBound(Verts)
                                If Verts(j) = k Then
                                    Entities(intHandle(j)).Selected = False
                                    ReDim Preserve IndexArr(UBound(IndexArr) + 1)
                                    IndexArr(UBound(IndexArr)) = intHandle(j)
                                End If
                            Next j
                        End If
                    End If  '5
                    ln.Selected = bSelectResult
                    Entities.Add(ln, m_CurrentLayer, m_CurrentColor)
                    Pedit = True 'return of the function
                End If
            End If
        Next k

        ' Removing from the highest index down keeps the lower queued indices pointing at the same
        ' entities. The placeholder in slot 0 is never used as an index.
        Array.Sort(IndexArr)
        For j = UBound(IndexArr) To 1 Step -1
            Entities.Remove(Entities(IndexArr(j)))
        Next
        ' PushUndo ran whenever FindShapes found a shape, but PushLast runs only when a path was
        ' actually added.
        If Pedit Then 'if some joints have been executed
            bIsChanged = True
            PushLast()
        End If
        ClearAll()
        Exit Function
' Resume Next continues with the statement after the one that failed, so the loops keep running
' with whatever state they had.
HandleERR:
        ShowErrorMessage(Err.Description, "Function Pedit", "DraftingViewportLayout.vb")
        Resume Next
    End Function
#End Region

#Region "Eyeshot  pExplode.frm"

    ''' <summary>
    ''' Replaces each selected entity with more than two vertices by one Line per consecutive vertex
    ''' pair. If SmallDistance is non-zero, interior vertices are first thinned so that no kept run
    ''' is shorter than SmallDistance. Entities with two or fewer vertices are left as they are.
    ''' </summary>
    Public Function DoExplode(ByVal SmallDistance As Double) As Boolean
        On Error GoTo HandleERR
        Dim bExecuted As Boolean
        Dim en As Devdept.eyeshot.entities.entity
        Dim cont As Integer
        Dim SelNum As Integer
        Dim i As Integer, j As Integer
        Dim lines() As Devdept.Eyeshot.Entities.Line = Nothing
        Dim OldPt As Point3D
        Dim PointNum As Integer
        Dim Dist As Double = 0.0
        OldPt = Nothing
        SelNum = SelectedNumber()
        If SelNum = 0 Then
            DoExplode = False
            Exit Function
        End If
        cont = 0
        For Each en In Entities
            ' Entities that are not exploded are deselected so that DeleteSelectedEntities later
            ' removes only the ones replaced by lines.
            If en.Selected = True Then
                If en.Vertices.Count > 2 Then
                    ' The undo snapshot is taken only once, on the first entity that will really
                    ' be exploded.
                    If bExecuted = False Then
                        PushUndo()
                        bExecuted = True
                    End If
                    If SmallDistance <> 0.0 Then 'Delete segments smaller than SmallDistance
                        Dim tmpPoints(en.Vertices.Count - 1) As Point3D
                        PointNum = 0
                        Dist = 0.0
                        For j = 1 To en.Vertices.Count
                            ' The first and last vertices are always kept. Dist sums the path
                            ' length from the last kept vertex, and an interior vertex is dropped
                            ' while that sum is below SmallDistance. For example, vertices at x =
                            ' 0, 0.2, 0.4 and 5 with SmallDistance 0.5 keep only 0 and 5.
                            If j > 1 And j < en.Vertices.Count Then
                                Dist = Dist + en.Vertices(j - 1).DistanceTo(en.Vertices(j - 2))
                                If Dist < SmallDistance Then GoTo NextPoint
                            End If
                            Dist = 0.0
                            PointNum = PointNum + 1
                            tmpPoints(PointNum - 1) = en.Vertices(j - 1)
NextPoint:
                        Next j
                        ' PointNum is at least 1 because the first vertex is always kept. The
                        ' array is trimmed to the kept count before replacing the vertices.
                        If PointNum > 0 Then
                            ReDim Preserve tmpPoints(PointNum - 1)
                            en.Vertices = tmpPoints
                        End If
                    End If
                    ' The array is grown to make room for this entity's Count - 1 segments. Only
                    ' the first cont entries are read afterwards.
                    ReDim Preserve lines(cont + en.Vertices.Count - 1)
                    For j = 1 To en.Vertices.Count - 1
                        cont = cont + 1
                        lines(cont - 1) = New Line(en.Vertices(j - 1), en.Vertices(j))
                        lines(cont - 1).LineWeight = m_CurrentLineWeight
                        lines(cont - 1).LineWeightMethod = colorMethodType.byEntity
                    Next j
                Else
                    en.Selected = False
                End If
            Else
                en.Selected = False
            End If
        Next
        ' The originals are deleted before the lines are added, so only entities still selected at
        ' this point are removed.
        If bExecuted Then
            bIsChanged = True
            DeleteSelectedEntities()
            For i = 1 To cont
                Entities.Add(lines(i - 1), m_CurrentLayer, m_CurrentColor)
            Next i
            Invalidate()
            PushLast()
        End If
        ClearAll()
        DoExplode = bExecuted
        Exit Function
HandleERR:
        ShowErrorMessage(Err.Description, "Function DoExplode", "DraftingViewportLayout.vb")
        Resume Next
    End Function

#End Region '  Eyeshot  Explode.frm

#Region "Eyeshot  Explode.frm"

    ''' <summary>
    ''' Same explode as the overload above, without thinning, but limited to entities on
    ''' m_CurrentLayer. Selected entities on other layers are deselected and kept.
    ''' </summary>
    Public Function DoExplode() As Boolean
        On Error GoTo HandleERR
        Dim bExecuted As Boolean
        Dim en As Devdept.eyeshot.entities.entity
        Dim cont As Integer
        Dim SelNum As Integer
        Dim i As Integer
        Dim lines() As Devdept.Eyeshot.Entities.Line = Nothing
        SelNum = SelectedNumber()
        If SelNum = 0 Then
            DoExplode = False
            Exit Function
        End If
        For Each en In Entities
            ' Layer membership is checked first, so a selection on another layer is cleared even
            ' when it would otherwise qualify.
            If GetLayerName(en) = m_CurrentLayer Then
                If en.Selected = True Then
                    If en.Vertices.Count > 2 Then
                        If bExecuted = False Then
                            PushUndo()
                            bExecuted = True
                        End If
                        ReDim Preserve lines(cont + en.Vertices.Count - 1)
                        For i = 1 To en.Vertices.Count - 1
                            cont += 1
                            lines(cont - 1) = New Line(en.Vertices(i - 1), en.Vertices(i))
                            lines(cont - 1).LineWeight = m_CurrentLineWeight
                            lines(cont - 1).LineWeightMethod = colorMethodType.byEntity
                        Next
                    Else
                        en.Selected = False
                    End If
                Else
                    en.Selected = False
                End If
            Else
                en.Selected = False
            End If
        Next

        If bExecuted Then
            bIsChanged = True
            DeleteSelectedEntities()
            For i = 1 To cont
                Entities.Add(lines(i - 1), m_CurrentLayer, m_CurrentColor)
            Next i
            Invalidate()
            PushLast()
        End If
        ClearAll()
        DoExplode = bExecuted
        Exit Function
HandleERR:
        ShowErrorMessage(Err.Description, "Function DoExplode", "DraftingViewportLayout.vb")
        Resume Next
    End Function
#End Region

#Region "Viewport Selection"

#Region "SubViewport Selection"
    ''' <summary>
    ''' Prepares the mirror command. It saves the current plane with GetBackUpPlane, turns off
    ''' ordinary selection and starts the object manipulator in new-sketch mode. Do3DMirror later
    ''' calls RestoreBackUpPlane to bring that saved plane back.
    ''' </summary>
    Public Sub Select3DMirrorPlane()
        On Error GoTo HandleERR
        GetBackUpPlane()
        DisableSelection()
        ActionMode = actionType.None
        InitObjectManipulator()
        CommandObjectManipulator = True
        CommandSelectNewSketch = True
        ObjectManipulate()
        Exit Sub
HandleERR:
        ShowErrorMessage(Err.Description, "sub Select3DMirrorPlane", "DraftingViewportLayout.vb")
        Resume Next
    End Sub
#End Region

#Region "Subviewport Selection"

    ''' <summary>
    ''' Records the index and original colour of each selected entity on the current layer, then
    ''' repaints it with SelectionColor. The arrays are 1-based with slot 0 unused, so with no such
    ''' entity their upper bound is 0.
    ''' </summary>
    Private Sub GetSelectedEntitiesIndexes()
        ReDim SelectedEntitiesIndexes(Entities.Count)
        ReDim SelectedEntitiesColors(Entities.Count)
        Dim k As Integer
        ' The stored values are positions in Entities, so no entity may be added or removed before
        ' SelectSelectedEntitiesIndexes reads them back.
        For i As Integer = 0 To Entities.Count - 1
            If Entities(i).Selected And GetLayerName(Entities(i)) = m_CurrentLayer Then
                k += 1
                SelectedEntitiesIndexes(k) = i
                SelectedEntitiesColors(k) = Entities(i).Color
                Entities(i).ColorMethod = colorMethodType.byEntity
                Entities(i).Color = SelectionColor
            End If
        Next
        ' The arrays were sized for every entity and are trimmed here to the k entries actually
        ' filled.
        ReDim Preserve SelectedEntitiesIndexes(k)
        ReDim Preserve SelectedEntitiesColors(k)
    End Sub

    ''' <summary>
    ''' Undoes GetSelectedEntitiesIndexes: restores each recorded colour, sets selection to bSelect,
    ''' then drops both arrays so a second call does nothing.
    ''' </summary>
    Private Sub SelectSelectedEntitiesIndexes(ByVal bSelect As Boolean)
        On Error Resume Next
        ' An upper bound of 0 means nothing was recorded, and the arrays are left untouched.
        If UBound(SelectedEntitiesIndexes) > 0 Then
            For i As Integer = 1 To UBound(SelectedEntitiesIndexes)
                Entities(SelectedEntitiesIndexes(i)).Color = SelectedEntitiesColors(i)
                Entities(SelectedEntitiesIndexes(i)).Selected = bSelect
            Next
            SelectedEntitiesIndexes = Nothing
            SelectedEntitiesColors = Nothing
        End If
    End Sub

#End Region '------SubViewport selection

#End Region 'Viewport Selection

#Region "Eyeshot 3DMirror.frm"
    ''' <summary>
    ''' Adds a mirrored clone of each selected entity on the current layer, reflected through
    ''' mPlane, and deselects the original so only the copies stay selected. The originals are kept.
    ''' Errors are reported and skipped, so the result is True even then.
    ''' </summary>
    Public Function Do3DMirror() As Boolean
        On Error GoTo HandleError
        Dim en As Integer
        Dim cEntity As devDept.Eyeshot.Entities.Entity
        PushUndo()
        ' bPauseUndo is held True while entities are added, between the PushUndo and PushLast that
        ' bracket the whole mirror.
        bPauseUndo = True
        Dim myMirror As New Mirror(mPlane)
        ' The For bound is evaluated once, so the clones appended inside the loop are not visited
        ' and mirrored again.
        For en = 0 To Entities.Count - 1
            If Entities(en).Selected = True And GetLayerName(Entities(en)) = m_CurrentLayer Then
                cEntity = Entities(en).Clone
                cEntity.TransformBy(myMirror)
                Entities.Add(cEntity)
                Entities(en).Selected = False
            End If
        Next
        bPauseUndo = False
        PushLast()
        ' Brings back the plane saved by Select3DMirrorPlane once the mirrored copies exist.
        RestoreBackUpPlane()
        ClearAll()
        '----initialize
        Do3DMirror = True
        Exit Function
HandleError:
        ShowErrorMessage(Err.Description, "Function Do3DMirror", "DraftingViewportLayout.vb")
        Resume Next
    End Function

#End Region 'Eyeshot 3DMirror.frm

#End Region 'Public Functions & Subs

End Class 'DraftingViewportlayout
End Namespace
