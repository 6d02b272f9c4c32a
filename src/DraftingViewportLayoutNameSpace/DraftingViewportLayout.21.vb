' Fills holes in an Eyeshot mesh and picks or hover-highlights entities under the mouse for a
' drafting viewport built on ViewportLayout. For hole filling, vertices that touch only a few
' triangles are chained into loops, each loop is triangulated, and the patches are merged into one
' rebuilt mesh. Picking builds a screen rectangle with GetSelectionBox, gets hit indices from
' GetAllVisibleEntities, and filters them by entity type. SelectEntity and GetHighlightSelectable
' share one filter: a 3D hit is briefly made unselectable so a second pick can find a sketch
' entity near it. Hover state lives in HighlightSelectable (index plus one, zero for none) and
' BakColor, so both routines call DeHighlightSelectable first to restore the last highlighted
' entity.
Imports System.ComponentModel
Imports devDept.Eyeshot
Imports devDept.Eyeshot.Entities
Imports devDept.Eyeshot.Labels
Imports devDept.Geometry
Imports devDept.Graphics
Imports EdgeGrinding.DraftingViewportLayoutNameSpace

Namespace DraftingViewportLayoutNameSpace

Partial Friend Class DraftingViewportLayout
    Inherits ViewportLayout

#Region " Variables "



    'Split Variables

    'Trim Variables

    'UCS Drafting Plane Settings
#End Region

    Function FillMeshHoles(myMesh As Entities.Mesh) As Entities.Mesh

        On Error GoTo Err_
        '******************************************************
        'Hole is defined as a closed set of edges with at least 4 sides
        'Connection is defined by sharing two verteces
        'First find all connected edges to generate the called surfaces
        '******************************************************

        'Collect All vertices form all holes
        Dim ConnectedV As List(Of Point3D())
        Dim HoleV() As Point3D
        Dim NumV As Integer  'Number of Vertices
        Dim NumT As Integer  'Number of Triangles
        Dim i As Integer, j As Integer, k As Integer, l As Integer, n As Integer, m As Integer
        Dim NumLInk() As Integer
        Dim NumHoles As Integer
        Dim Done() As Boolean
        Dim ConnectedID() As Integer
        Dim ConnectedIDs As List(Of Integer())
        Dim ConnectedV_Alternative As Mesh

        ConnectedV = New List(Of Point3D())
        ConnectedIDs = New List(Of Integer())
        NumHoles = 0
        ConnectedV_Alternative = Nothing

        If myMesh.Triangles.Length < 500 Then
            ConnectedV_Alternative = FixMeshVertices(myMesh)
            If ConnectedV_Alternative Is Nothing Then
                Exit Function
            End If
        Else
            ConnectedV_Alternative = myMesh
        End If

        '*******************************************************************
        'Number of vertices and triangles
        NumV = ConnectedV_Alternative.Vertices.Count

        NumT = ConnectedV_Alternative.Triangles.Count
        ' NumLInk(v) counts how many triangles use vertex v, and it is also the last filled column
        ' of LInk for that vertex.
        ReDim NumLInk(NumV - 1)

        ' Row v lists the triangles that use vertex v as 1-based numbers in columns 1 to 20, so 0
        ' marks an empty slot and column 0 is never written. For example, if the first triangle is
        ' (4,7,9), then NumLInk(4)=1 and LInk(4,1)=1. The table assumes that no vertex belongs to
        ' more than 20 triangles.
        Dim LInk(NumV - 1, 20) As Integer
        For j = 1 To NumT
            NumLInk(ConnectedV_Alternative.Triangles(j - 1).V1) = NumLInk(ConnectedV_Alternative.Triangles(j - 1).V1) + 1
            LInk(ConnectedV_Alternative.Triangles(j - 1).V1, NumLInk(ConnectedV_Alternative.Triangles(j - 1).V1)) = j
            NumLInk(ConnectedV_Alternative.Triangles(j - 1).V2) = NumLInk(ConnectedV_Alternative.Triangles(j - 1).V2) + 1
            LInk(ConnectedV_Alternative.Triangles(j - 1).V2, NumLInk(ConnectedV_Alternative.Triangles(j - 1).V2)) = j
            NumLInk(ConnectedV_Alternative.Triangles(j - 1).V3) = NumLInk(ConnectedV_Alternative.Triangles(j - 1).V3) + 1
            LInk(ConnectedV_Alternative.Triangles(j - 1).V3, NumLInk(ConnectedV_Alternative.Triangles(j - 1).V3)) = j
        Next


        '*****************************************************************
        ReDim Done(NumV - 1)
1:
        ' Label 1 gives each new chain fresh arrays and sets l back to 0, and the For loop then
        ' starts again from vertex 0.
        ReDim HoleV(NumV - 1)
        ReDim ConnectedID(NumV - 1)
        l = 0
        For i = 0 To NumV - 1
            If Not Done(i) Then
                ' Only vertices used by 2 to 4 triangles are treated as hole-boundary candidates.
                ' Every other vertex is marked done at once.
                If NumLInk(i) > 1 And NumLInk(i) < 5 Then
2:
                    ' Walks a chain: it records vertex i, then looks for an unvisited candidate k
                    ' that shares a triangle with i. When it finds one, it moves i to k and jumps
                    ' back to label 2 to append it. When no neighbour is found, Exit Do ends the
                    ' chain.
                    Do 'Start Finding connected Verteces
                        l = l + 1
                        HoleV(l - 1) = ConnectedV_Alternative.Vertices(i)
                        ConnectedID(l - 1) = i
                        Done(i) = True
                        For k = 0 To NumV - 1
                            If Not Done(k) Then
                                If Not (i = k) Then
                                    If NumLInk(k) > 1 And NumLInk(k) < 5 Then
                                        ' The two nested loops compare the triangle lists of i and
                                        ' k, and each stops at its first empty (zero) slot. A
                                        ' shared triangle number means the two vertices are joined
                                        ' by that triangle.
                                        For m = 1 To 20 'Only allow 5 connections per each point>> otherwise we have to allowed more points
                                            If LInk(i, m) = 0 Then Exit For
                                            For n = 1 To 20
                                                If LInk(k, n) = 0 Then Exit For
                                                If LInk(i, m) = LInk(k, n) Then
                                                    i = k
                                                    GoTo 2
                                                End If
                                            Next n
                                        Next m
                                    Else
                                        ' A vertex that fails the 2-to-4 test is marked done here,
                                        ' so later scans skip it.
                                        Done(k) = True
                                    End If
                                End If
                            End If
                        Next k
                        Exit Do
                    Loop
                    ' A chain is kept only if it has at least three vertices, enough to form a
                    ' polygon. ConnectedID keeps the original mesh index of each point in HoleV,
                    ' in the same order.
                    If l > 2 Then
                        ReDim Preserve HoleV(l - 1)
                        ReDim Preserve ConnectedID(l - 1)
                        ConnectedV.Add(HoleV)
                        ConnectedIDs.Add(ConnectedID)
                    End If
                    GoTo 1
                Else
                    Done(i) = True
                End If
            End If
        Next
        If l <> 0 Then
            ReDim Preserve HoleV(l - 1)
            ConnectedV.Add(HoleV)

        End If
        'Now Triangulate and ReConstict the new Triangles to the Original Triangle Set
        For j = 0 To ConnectedV.Count - 1
            HoleV = ConnectedV(j)
            ConnectedID = ConnectedIDs(j)
            If HoleV.Count > 2 Then
                Dim Mesh As Mesh
                Dim v1 As Point3D() = Nothing, t1 As IndexTriangle() = Nothing
                ' Each kept loop is triangulated as a flat polygon. If Triangulate returns
                ' Nothing, the loop is skipped and is not counted in NumHoles.
                Mesh = UtilityEx.Triangulate(HoleV, devDept.Eyeshot.Entities.Mesh.natureType.Plain)
                If Not Mesh Is Nothing Then
                    NumHoles = NumHoles + 1

                    ' The counts are read again because the working mesh grows after each filled
                    ' hole. Earlier indices in ConnectedIDs stay valid, since new vertices and
                    ' triangles are only appended after the old ones.
                    NumV = ConnectedV_Alternative.Vertices.Count
                    NumT = ConnectedV_Alternative.Triangles.Count

                    ' The combined arrays hold the old vertices and triangles first and the
                    ' patch's vertices and triangles after them.
                    ReDim v1(NumV + Mesh.Vertices.Count - 1)
                    ReDim t1(NumT + Mesh.Triangles.Count - 1)

                    For i = 1 To NumV
                        v1(i - 1) = New Point3D
                        v1(i - 1) = ConnectedV_Alternative.Vertices(i - 1)
                    Next i

                    For i = 1 To Mesh.Vertices.Count
                        v1(NumV + i - 1) = New Point3D
                        v1(NumV + i - 1) = Mesh.Vertices(i - 1)
                    Next

                    For i = 1 To NumT
                        t1(i - 1) = New IndexTriangle
                        t1(i - 1).V1 = ConnectedV_Alternative.Triangles(i - 1).V1
                        t1(i - 1).V2 = ConnectedV_Alternative.Triangles(i - 1).V2
                        t1(i - 1).V3 = ConnectedV_Alternative.Triangles(i - 1).V3
                    Next


                    ' Patch triangle indices are shifted by NumV to point at the appended copies.
                    ' Any patch vertex whose coordinates exactly equal a hole vertex is then
                    ' remapped to that original index, so the patch shares vertices with the mesh.
                    ' For example, with NumV=100 a patch triangle (0,1,2) becomes (100,101,102).
                    ' If patch vertex 0 equals mesh vertex 37, the triangle becomes (37,101,102).
                    Dim v2, v3, v4 As Integer
                    For i = 1 To Mesh.Triangles.Count
                        v2 = Mesh.Triangles(i - 1).V1 + NumV
                        v3 = Mesh.Triangles(i - 1).V2 + NumV
                        v4 = Mesh.Triangles(i - 1).V3 + NumV
                        For m = 0 To ConnectedID.Count - 1
                            If Mesh.Vertices(Mesh.Triangles(i - 1).V1) = ConnectedV_Alternative.Vertices(ConnectedID(m)) Then
                                v2 = ConnectedID(m)
                            End If
                            If Mesh.Vertices(Mesh.Triangles(i - 1).V2) = ConnectedV_Alternative.Vertices(ConnectedID(m)) Then
                                v3 = ConnectedID(m)
                            End If
                            If Mesh.Vertices(Mesh.Triangles(i - 1).V3) = ConnectedV_Alternative.Vertices(ConnectedID(m)) Then
                                v4 = ConnectedID(m)
                            End If
                        Next m
                        t1(NumT + i - 1) = New IndexTriangle
                        t1(NumT + i - 1).V1 = v2
                        t1(NumT + i - 1).V2 = v3
                        t1(NumT + i - 1).V3 = v4
                    Next i

                    ' The working mesh is replaced by the merged one, which the next hole then
                    ' extends.
                    ConnectedV_Alternative = New Entities.Mesh(v1, t1)
                End If
            End If
        Next

        ' The integer count is tested as a Boolean, so any filled hole leads to smoothing. If no
        ' hole was filled, Exit Function runs and the result stays Nothing.
        If NumHoles Then
            'Now we need to smooth the normals

            Return SmoothMesh(ConnectedV_Alternative)

        End If
        Exit Function

        ClearAll()
        Exit Function

Err_:
        ' Resume Next carries on with the statement after the one that failed, so the function can
        ' continue with partly built arrays.
        ShowErrorMessage(Err.Description, "Function FillMeshHoles", "DraftingViewportLayout.vb")
        Resume Next
    End Function

    ''' <summary>
    ''' Sets every entity's Color to Beige and then invalidates the view so it redraws.
    ''' </summary>
    Private Sub ResetEntityColor()
        '***********************************************************************************
        'Set all entities to Beige
        On Error GoTo Err_

        If Not (CType(Me.Entities, EyeshotCollection(Of Entity)) Is Nothing) Then
            Dim Item As Entity
            For Each Item In CType(Me.Entities, EyeshotCollection(Of Entity))
                Item.Color = Color.Beige

            Next Item
        End If
        Me.Invalidate()
        Exit Sub

Err_:
        ShowErrorMessage(Err.Description, "Sub ResetEntityColor", "DraftingViewportLayout.vb")
        Resume Next
    End Sub

    Private Function IsClosedPoints(ByVal P As List(Of Point3D)) As Boolean
        On Error GoTo Err_

        Dim n As Long

        n = P.Count
        If n > 1 Then
            ' A list counts as closed only if it has at least two points and its first and last
            ' points match exactly in X, Y and Z, with no tolerance. Empty and single-point lists
            ' return False.
            If P(0).X = P(n - 1).X And P(0).Y = P(n - 1).Y And P(0).Z = P(n - 1).Z Then IsClosedPoints = True : Exit Function
        End If
        IsClosedPoints = False

        Exit Function

Err_:
        ShowErrorMessage(Err.Description, "Function IsClosedPoints", "DraftingViewportLayout.vb")
        Resume Next
    End Function

    Public Sub DeHighlightSelectable()
        On Error GoTo Err_

        ' HighlightSelectable holds the entity index plus one, so 0 means nothing is highlighted.
        ' The bounds check skips a stale index that no longer fits the collection.
        If HighlightSelectable > 0 Then
            If HighlightSelectable - 1 < CType(Me.Entities, EyeshotCollection(Of Entity)).Count Then
                Dim ent As Entity = CType(Me.Entities, EyeshotDisposableCollection(Of Entity)).Item(HighlightSelectable - 1)
                ent.ColorMethod = colorMethodType.byEntity
                ' If the saved colour is itself the highlight colour, black is used instead, so
                ' the entity does not keep looking highlighted.
                If BakColor = HighlightColor Then BakColor = Color.Black
                ent.Color = BakColor
                Me.Invalidate()
                ' The marker is reset only after a colour was actually restored. If the index is
                ' stale, the marker is left as it is.
                HighlightSelectable = 0
            End If
        End If
        Exit Sub

Err_:
        ShowErrorMessage(Err.Description, "Sub DeHighlightSelectable", "DraftingViewportLayout.vb")
        Resume Next
    End Sub

    Public Function IsVisiblePlane() As Boolean

        ' Returns False at once when the UCS plane is off. Otherwise it tests whether the midpoint
        ' of the UCS line segment is visible on screen.
        If Not UCS_ON Then Return False

        Dim line As New Line(New Point3D(UCS_X1, UCS_Y1, UCS_Z1), New Point3D(UCS_X2, UCS_Y2, UCS_Z2))
        Dim mPoint As Point3D = line.MidPoint
        Dim mP As New Entities.Point(mPoint)
        Dim mLoc As Point3D = WorldToScreen(mPoint)
        Dim selectionBox As Rectangle
        ' The Point3D overload builds the box from the projected point's X and Y: 20 by 20 pixels
        ' normally, or 6 by 6 while trimming.
        GetSelectionBox(mLoc, selectionBox)
        ' A temporary point entity is added so it can take part in the visible-entity query. It is
        ' removed again before the method returns.
        Me.Entities.Add(mP)
        Dim foundIndex() As Integer = Me.GetAllVisibleEntities(selectionBox, True)
        Me.Entities.Remove(mP)
        ' The point sat at the last index before it was removed, so the hits are scanned from the end.
        ' Finding it means the plane's midpoint is not hidden at its own screen position.
        For i As Integer = foundIndex.Length To 1 Step -1
            If foundIndex(i - 1) = Me.Entities.Count Then
                Return True
            End If
        Next i
        Return False
    End Function

    Private Function Get3DEntityUnderMouseCursor(ByVal mouseLoc As System.Drawing.Point) As Integer
        On Error GoTo Err_

        Dim selectBox As Rectangle

        GetSelectionBox(mouseLoc, selectBox)
        ' Only the first hit is examined, because every branch of the loop returns. The result is
        ' that hit's index if it is a Solid, Mesh or Surface, and -1 otherwise.
        Dim foundIndex() As Integer = Me.GetAllVisibleEntities(selectBox, True)
        If Not (foundIndex Is Nothing) Then
            If foundIndex.Length <> 0 Then
                For i As Integer = 1 To foundIndex.Length
                    If TypeOf CType(Me.Entities, EyeshotDisposableCollection(Of Entity)).Item(foundIndex(i - 1)) Is Solid Then
                        Return foundIndex(i - 1)
                    ElseIf TypeOf CType(Me.Entities, EyeshotDisposableCollection(Of Entity)).Item(foundIndex(i - 1)) Is Mesh Then
                        Return foundIndex(i - 1)
                    ElseIf TypeOf CType(Me.Entities, EyeshotDisposableCollection(Of Entity)).Item(foundIndex(i - 1)) Is Surface Then
                        Return foundIndex(i - 1)
                    Else
                        Return -1
                    End If
                Next i
            Else
                Get3DEntityUnderMouseCursor = -1
                Exit Function
            End If
        Else
            ' A Nothing or empty hit list also gives -1.
            Get3DEntityUnderMouseCursor = -1
            Exit Function
        End If
        Exit Function

Err_:
        ShowErrorMessage(Err.Description, "Function Get3DEntityUnderMouseCursor", "DraftingViewportLayout.vb")
        Resume Next
    End Function

    Private Overloads Sub GetSelectionBox(ByVal mouseLoc As System.Drawing.Point, ByRef selectionBox As Rectangle)
        If Not CommandTrim Then
            ' The box is 20 by 20 pixels but is offset by magnetRange, so it is centred on the
            ' cursor only when magnetRange is 10. In trim mode the box is a 6 by 6 square centred
            ' on the cursor.
            selectionBox = New Rectangle(mouseLoc.X - magnetRange, mouseLoc.Y - magnetRange, 20, 20)
        Else
            selectionBox = New Rectangle(mouseLoc.X - 3, mouseLoc.Y - 3, 6, 6)
        End If
    End Sub
    Private Overloads Sub GetSelectionBox(ByVal mouseLoc As Point3D, ByRef selectionBox As Rectangle)
        If Not CommandTrim Then
            selectionBox = New Rectangle(mouseLoc.X - 10, mouseLoc.Y - 10, 20, 20)
        Else
            selectionBox = New Rectangle(mouseLoc.X - 3, mouseLoc.Y - 3, 6, 6)
        End If
    End Sub

    Private Function Get2DEntityUnderMouseCursor(ByVal mouseLoc As System.Drawing.Point) As Integer
        On Error GoTo Err_

        Dim selectBox As Rectangle

        GetSelectionBox(mouseLoc, selectBox)
        ' Returns the first hit that is not a solid, mesh or surface type. The empty branches skip
        ' those types.
        Dim foundIndex() As Integer = Me.GetAllVisibleEntities(selectBox, True)
        If Not (foundIndex Is Nothing) Then
            If foundIndex.Length <> 0 Then
                For i As Integer = 1 To foundIndex.Length
                    If TypeOf CType(Me.Entities, EyeshotDisposableCollection(Of Entity)).Item(foundIndex(i - 1)) Is Solid Then
                    ElseIf TypeOf CType(Me.Entities, EyeshotDisposableCollection(Of Entity)).Item(foundIndex(i - 1)) Is Solid3D Then
                    ElseIf TypeOf CType(Me.Entities, EyeshotDisposableCollection(Of Entity)).Item(foundIndex(i - 1)) Is Mesh Then
                    ElseIf TypeOf CType(Me.Entities, EyeshotDisposableCollection(Of Entity)).Item(foundIndex(i - 1)) Is Surface Then
                    ElseIf TypeOf CType(Me.Entities, EyeshotDisposableCollection(Of Entity)).Item(foundIndex(i - 1)) Is PlanarSurface Then
                    Else
                        Return foundIndex(i - 1)
                    End If
                Next i
                ' If every hit is a 3D type, a single hit is returned as it is. With several hits,
                ' the choice is left to the base class's GetEntityUnderMouseCursor.
                If foundIndex.Length = 1 Then
                    Return foundIndex(0)
                Else
                    Get2DEntityUnderMouseCursor = MyBase.GetEntityUnderMouseCursor(mouseLoc, True)
                    Exit Function
                End If
            Else
                ' No hits, or a Nothing result, gives -1.
                Get2DEntityUnderMouseCursor = -1
                Exit Function
            End If
        Else
            Get2DEntityUnderMouseCursor = -1
            Exit Function
        End If
        Exit Function

Err_:
        ShowErrorMessage(Err.Description, "Function Get2DEntityUnderMouseCursor", "DraftingViewportLayout.vb")
        Resume Next
    End Function

    Private Sub DrawMouseSelectBox(ByVal mouseLoc As System.Drawing.Point)
        '***************************************************************************
        'Generating a small Rectangular Box around current mouse location
        '***************************************************************************
        Dim Pt1 As System.Drawing.Point
        Dim pt2 As System.Drawing.Point
        Dim pt3 As System.Drawing.Point
        Dim pt4 As System.Drawing.Point

        Dim Pt1a As Point3D = Nothing
        Dim pt2a As Point3D = Nothing
        Dim pt3a As Point3D = Nothing
        Dim pt4a As Point3D = Nothing
        Dim Line As Entities.Line

        ' The corners form a square with half-size magnetRange around the cursor, in screen
        ' pixels. Each corner is then projected onto mPlane to get world coordinates.
        Pt1.X = mouseLoc.X - magnetRange
        Pt1.Y = mouseLoc.Y - magnetRange

        pt2.X = mouseLoc.X - magnetRange
        pt2.Y = mouseLoc.Y + magnetRange

        pt3.X = mouseLoc.X + magnetRange
        pt3.Y = mouseLoc.Y + magnetRange

        pt4.X = mouseLoc.X + magnetRange
        pt4.Y = mouseLoc.Y - magnetRange

        Me.ScreenToPlane(Pt1, mPlane, Pt1a)

        Me.ScreenToPlane(pt2, mPlane, pt2a)

        Me.ScreenToPlane(pt3, mPlane, pt3a)

        Me.ScreenToPlane(pt4, mPlane, pt4a)

        Line = New Entities.Line(Pt1a, pt2a)
        ' The four red lines are added to the entity collection and stay there, because this
        ' method does not remove them. Each call adds four more entities.
        Me.Entities.Add(Line, Color.Red)

        Line = New Entities.Line(pt2a, pt3a)
        Me.Entities.Add(Line, Color.Red)

        Line = New Entities.Line(pt3a, pt4a)
        Me.Entities.Add(Line, Color.Red)

        Line = New Entities.Line(pt4a, Pt1a)
        Me.Entities.Add(Line, Color.Red)
        Me.Invalidate()
    End Sub

    Private Function GetEntitiesUnderMouseCursorArea(ByVal MouseStartPoint As System.Drawing.Point, ByVal MouseEndPoint As System.Drawing.Point) As Integer()
        '****************************************************************************
        'Added on 5/11/10
        '****************************************************************************

        On Error GoTo Err_

        Dim x1 As Integer, x2 As Integer, y1 As Single, y2 As Integer
        x1 = MouseStartPoint.X : y1 = MouseStartPoint.Y
        x2 = MouseEndPoint.X : y2 = MouseEndPoint.Y

        'resets the direction of line to start from left to right
        oMath.SwapInteger(x1, y1, x2, y2)

        ' Creates the selection rectangle.
        Dim selectionBox As Rectangle
        ' Absolute differences keep the width and height non-negative whichever way the mouse was
        ' dragged.
        selectionBox = New Rectangle(x1, y1, Math.Abs(x2 - x1), Math.Abs(y2 - y1))
        Return MyBase.GetAllVisibleEntities(selectionBox, True)

Err_:
        ShowErrorMessage(Err.Description, "Function GetEntitiesUnderMouseCursorArea", "DraftingViewportLayout.vb")
        Resume Next
    End Function

    Public Function SelectEntity(ByVal mouseLoc As System.Drawing.Point) As Boolean
        On Error GoTo Err_

        Dim currIndex As Integer
        Dim currEntity As Entity
        Dim z As Integer
        Dim selectable As Boolean

        ' Any hover highlight is restored first, so a selected entity does not keep the highlight
        ' colour or overwrite BakColor.
        DeHighlightSelectable()

        ' Picking only runs in pick mode or edge/face mode. In any other mode the function returns
        ' False and changes nothing.
        If CommandSelectByPick Or CommandSelectEdgeOrFace Then
            ' we search for the first visible entity
            currIndex = Get2DEntityUnderMouseCursor(mouseLoc)
            SelectMouseLocation = mouseLoc
            If currIndex <> -1 And currIndex < CType(Me.Entities, EyeshotCollection(Of Entity)).Count Then
                ' we check if the entity under the mouse cursor is a sketch entity, not a 3D entity
                If Is3Dentity(currIndex) Then
                    ' A 3D entity tagged with CustomData whose Data equals ToDeleteDataString
                    ' cannot be picked, and neither can any 3D entity while CommandAngle is set.
                    If TypeOf CType(Me.Entities, EyeshotDisposableCollection(Of Entity)).Item(currIndex).EntityData Is CustomData Then
                        Dim CusData As CustomData = CType(CType(Me.Entities, EyeshotDisposableCollection(Of Entity)).Item(currIndex).EntityData, CustomData)
                        Select Case CusData.Data
                            Case ToDeleteDataString
                                Return False
                        End Select
                    End If
                    If CommandAngle Then Return False
                    ' This is an exact comparison, so Alt counts only when it is pressed alone.
                    ' For example, Alt with Ctrl does not count. With Alt alone, the 3D entity
                    ' itself can be selected.
                    If Not Control.ModifierKeys = Keys.Alt Then
                        'second check
                        selectable = CType(Me.Entities, EyeshotDisposableCollection(Of Entity)).Item(currIndex).Selectable
                        ' The 3D hit is made unselectable only for the second query, and its
                        ' original flag is put back right after. This lets the query return a
                        ' different entity near the cursor.
                        CType(Me.Entities, EyeshotDisposableCollection(Of Entity)).Item(currIndex).Selectable = False
                        z = Get2DEntityUnderMouseCursor(mouseLoc)
                        CType(Me.Entities, EyeshotDisposableCollection(Of Entity)).Item(currIndex).Selectable = selectable
                        ' In edge/face mode the pick is abandoned when the second query finds
                        ' nothing or finds another 3D entity. Otherwise the entity found by the
                        ' second query replaces the first hit.
                        If z <> -1 And z < CType(Me.Entities, EyeshotCollection(Of Entity)).Count Then
                            'Cancel Face selection, only select edges if far away
                            If Is3Dentity(z) And Not Control.ModifierKeys = Keys.Alt Then
                                If CommandSelectEdgeOrFace Then Return False
                            End If
                            currIndex = z
                        Else
                            If CommandSelectEdgeOrFace Then Return False
                        End If
                    End If
                End If
                ' we store the selected entity to do something
                currEntity = CType(Me.Entities, EyeshotDisposableCollection(Of Entity)).Item(currIndex)
                ' LastSelectedEntity records the index of the picked entity, even when the click
                ' turns its selection off.
                LastSelectedEntity = currIndex

                ' we check if it is already selected to toggle it 
                If (Control.ModifierKeys = Keys.Control Or IsContinuousSelectionON) And currEntity.Selected Then
                    'Modifierkey is ON>>keeps the selected shapes>>otherwise turn off
                    currEntity.Selected = False
                Else
                    If (Control.ModifierKeys = Keys.Control Or IsContinuousSelectionON) And Not currEntity.Selected Then
                        currEntity.Selected = True
                        ClearSelectedEdgesAndFaces()

                    Else    'start over new selection
                        Me.Entities.ClearSelection()
                        SetSelectEdgeOrFace()
                        currEntity.Selected = True
                        ClearSelectedEdgesAndFaces()
                    End If
                End If

            Else
                ' Clicking where nothing is picked clears the whole selection, and the function
                ' still returns True.
                Me.Entities.ClearSelection()
                SetSelectEdgeOrFace()
            End If
            Invalidate()
            Return True
        End If
        Return False

Err_:
        ShowErrorMessage(Err.Description, "Function SelectEntity", "DraftingViewportLayout.vb")
        Resume Next
    End Function

    Sub ClearSelectedEdgesAndFaces()
        ' Resume Next lets each reset run even if an earlier collection raises an error, for
        ' example because it is Nothing.
        On Error Resume Next

        nearestEdge = Nothing
        EdgeLines.Clear()
        FaceLines.Clear()
        NearsetFaceLines.Clear()
        EdgeLineCnt = Nothing
        FaceLineCnt = Nothing
        FaceV.Clear()
        SelectedFaceV.Clear()
    End Sub


    Sub DeHighlightAll()
        On Error Resume Next
        ' Clears hover previews and any highlight colour. Trim preview state is cleared when
        ' trimming and split preview state when splitting, with trim checked first.
        nearestEdge = Nothing
        NearsetFaceLines.Clear()
        SelectedFaceV.Clear()
        DeHighlightSelectable()
        If CommandTrim Then
            TrimLineSeg = Nothing
            TrimLineColor = Nothing
        ElseIf CommandSplit Then
            SplitLineSeg = Nothing
            SplitLineColor = Nothing
            SplitFirstEntity = Nothing
            SplitSecondEntity = Nothing
        End If
    End Sub

    Private Sub SetSelectEdgeOrFace()

        ' When the option is on, the combined edge/face mode is switched on and the face-only,
        ' edge-only and pick modes are switched off. A later SelectEntity call still passes its
        ' mode test because CommandSelectEdgeOrFace stays set.
        If OptionSelectEdgeOrFaceON Then
            CommandSelectEdgeOrFace = True
            CommandSelectFace = False
            CommandSelectEdge = False
            CommandSelectByPick = False
            ClearSelectedEdgesAndFaces()
        End If
    End Sub


    Private Function Is3Dentity(ByVal entityIndex As Integer) As Boolean

        ' A valid index counts as 3D when the entity is a Solid, Mesh, Surface or PlanarSurface.
        ' An index of -1 or one past the end returns False.
        If Not entityIndex = -1 And entityIndex < CType(Me.Entities, EyeshotCollection(Of Entity)).Count Then
            If TypeOf CType(Me.Entities, EyeshotDisposableCollection(Of Entity)).Item(entityIndex) Is Solid Then
                Return True
            ElseIf TypeOf CType(Me.Entities, EyeshotDisposableCollection(Of Entity)).Item(entityIndex) Is Mesh Then
                Return True
            ElseIf TypeOf CType(Me.Entities, EyeshotDisposableCollection(Of Entity)).Item(entityIndex) Is Surface Then
                Return True
            ElseIf TypeOf CType(Me.Entities, EyeshotDisposableCollection(Of Entity)).Item(entityIndex) Is PlanarSurface Then
                Return True
            End If
        End If
        Return False
    End Function

    Public Sub GetHighlightSelectable(ByVal mouseLoc As System.Drawing.Point)
        '***********************************************************************************
        'Enabled HilightSelectEdgeOrFace only after MouseCilck to before MouseUp
        'Disable HilightSelectEdgeOrFace during Drag
        'mouseLoc is the mouse current pixel location
        '***********************************************************************************
        Dim update As Boolean
        Dim currIndex As Integer
        Dim currEntity As Entity
        Dim z As Integer
        Dim selectable As Boolean

        On Error GoTo Err_

        ' bypass is always True, so hover runs whenever no drag is in progress, and also during a
        ' drag while trimming.
        Dim bypass As Boolean = True

        DeHighlightSelectable()     'Restore last entity to original color

        If Not bDrag Or (bypass And CommandTrim) Then
            If CommandSelectByPick Or CommandSelectEdgeOrFace Then
                ' we search for the first visible entity
                currIndex = Get2DEntityUnderMouseCursor(mouseLoc)

                If Not currIndex = -1 And currIndex < CType(Me.Entities, EyeshotCollection(Of Entity)).Count Then
                    ' we check if the entity under the mouse cursor is a sketch entity, not a 3D entity
                    If Is3Dentity(currIndex) Then
                        ' The same filter as SelectEntity is used here, but each refusal just
                        ' returns and leaves nothing highlighted.
                        If TypeOf CType(Me.Entities, EyeshotDisposableCollection(Of Entity)).Item(currIndex).EntityData Is CustomData Then
                            Dim CusData As CustomData = CType(CType(Me.Entities, EyeshotDisposableCollection(Of Entity)).Item(currIndex).EntityData, CustomData)
                            Select Case CusData.Data
                                Case ToDeleteDataString
                                    Return
                            End Select

                        End If
                        If CommandAngle Then Return
                        If Not Control.ModifierKeys = Keys.Alt Then
                            'second check
                            selectable = CType(Me.Entities, EyeshotDisposableCollection(Of Entity)).Item(currIndex).Selectable
                            CType(Me.Entities, EyeshotDisposableCollection(Of Entity)).Item(currIndex).Selectable = False
                            z = Get2DEntityUnderMouseCursor(mouseLoc)
                            CType(Me.Entities, EyeshotDisposableCollection(Of Entity)).Item(currIndex).Selectable = selectable
                            If Not z = -1 And z < CType(Me.Entities, EyeshotCollection(Of Entity)).Count Then
                                'Cancel Face selection, only select edges if far away
                                If Is3Dentity(z) And Not Control.ModifierKeys = Keys.Alt Then
                                    If CommandSelectEdgeOrFace Then Return
                                End If
                                currIndex = z
                            Else
                                If CommandSelectEdgeOrFace Then Return
                            End If
                        End If
                    End If
                    ' we store the selected entity to do something
                    currEntity = CType(Me.Entities, EyeshotDisposableCollection(Of Entity)).Item(currIndex)
                    ' Entities whose alpha equals m_TransparentA, or whose colour equals the plane
                    ' colour, are never highlighted.
                    If ModGeneral.Get_A(currEntity.Color) = m_TransparentA Or currEntity.Color = CType(m_PlaneColor, Color) Then Return

                    ' Only unselected entities are tracked. The index is stored plus one, and the
                    ' current colour is saved so DeHighlightSelectable can restore it.
                    If Not currEntity.Selected Then
                        HighlightSelectable = currIndex + 1

                        BakColor = currEntity.Color

                        ' In edge/face mode, any nearest-edge or face preview is cleared, and the
                        ' flag is set so the view is redrawn.
                        If CommandSelectEdgeOrFace Then
                            If Not (nearestEdge Is Nothing) Then
                                nearestEdge = Nothing
                                update = True
                            End If

                            If Me.NearsetFaceLines.Count Then
                                NearsetFaceLines.Clear()
                                update = True
                            End If
                        End If
                        ' In trim or split mode the colour is left unchanged, but the entity is
                        ' still recorded. A later DeHighlightSelectable then simply writes back
                        ' the same colour.
                        If Not CommandTrim And Not CommandSplit Then
                            currEntity.ColorMethod = colorMethodType.byEntity
                            currEntity.Color = HighlightColor
                            update = True
                        End If

                        ' The view is invalidated only when a preview was cleared or the colour
                        ' changed.
                        If update Then Me.Invalidate()
                    End If
                End If
            End If
        End If
        Exit Sub

Err_:
        ShowErrorMessage(Err.Description, "Sub GetHighlightSelectable", "DraftingViewportLayout.vb")
        Resume Next

    End Sub

End Class

End Namespace
