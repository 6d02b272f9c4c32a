' Implements the trim and extend drawing commands of this viewport. DoTrim finds a target entity,
' which is either the one passed in or the first selected entity on the current layer. It checks
' that the entity's geometry lies in the working plane, converts its points into working-plane
' coordinates and passes them to TrimLine, TrimArc or TrimCircle. Ellipses, linear paths and
' curves are first split into straight segments. DoExtend walks the selected lines on the current
' layer, tries to stretch each ExtendEntities entry to meet them, adds the lengthened copies and
' then deletes the originals. The bIsProcessing flag keeps DoTrim from running twice at once, and
' it is cleared just before DoTrim calls itself on a newly selected segment.
Option Strict Off
Option Explicit On

Imports devDept.Eyeshot
Imports devDept.Geometry
Imports devDept.Eyeshot.Entities
Imports EdgeGrinding.solsaFen


Namespace DraftingViewportLayoutNameSpace
Friend Partial Class DraftingViewportLayout
    Inherits ViewportLayout
    ''' <summary>
    ''' True while DoTrim runs, so that a second call made before the first finishes returns at
    ''' once. It is reset at FunctionExit and just before each recursive call.
    ''' </summary>
    Private bIsProcessing As Boolean


#Region "Trim"

    ''' <summary>
    ''' Builds a square pick window around the mouse, reaching twice PickBoxSize on each side. It
    ''' projects the two corners onto MyPlane, maps them into working-plane coordinates and asks
    ''' oMath.LineInBox whether the segment (x1,y1)-(x2,y2) meets that window. For example, with
    ''' PickBoxSize 3 and the mouse at (100,50), the screen corners are (94,44) and (106,56).
    ''' </summary>
    Private Function LineUnderCursor(ByVal mouseLoc As System.Drawing.Point, ByVal MyPlane As devDept.Geometry.Plane, ByVal x1 As Double, ByVal y1 As Double, ByVal x2 As Double, ByVal y2 As Double) As Boolean
        Dim pt1 As System.Drawing.Point, pt2 As System.Drawing.Point
        On Error GoTo ErrorHandler
        Dim ptA As Point3D = Nothing, ptB As Point3D = Nothing
        pt1.X = mouseLoc.X - Me.PickBoxSize * 2
        pt1.Y = mouseLoc.Y - Me.PickBoxSize * 2
        pt2.X = mouseLoc.X + Me.PickBoxSize * 2
        pt2.Y = mouseLoc.Y + Me.PickBoxSize * 2
        Me.ScreenToPlane(pt1, MyPlane, ptA)
        Me.ScreenToPlane(pt2, MyPlane, ptB)

        ' Callers pass segment ends that have already gone through GetWorkingPlanePoint, so the
        ' corners are converted the same way to keep both in one coordinate system.
        ptA = Me.GetWorkingPlanePoint(ptA)
        ptB = Me.GetWorkingPlanePoint(ptB)

        ' Only the X and Y coordinates are compared, so the hit test is two-dimensional within the
        ' working plane.
        If oMath.LineInBox(ptA.X, ptA.Y, ptB.X, ptB.Y, x1, y1, x2, y2, False) Then
            Return True
        Else
            Return False
        End If

        Exit Function
ErrorHandler:
        ' Resume Next continues with the statement after the one that failed, so the function
        ' carries on after the message is shown.
        ShowErrorMessage(Err.Description, "Function LineUnderCursor", "DraftingViewportLayout.vb")
        Resume Next
    End Function
    ''' <summary>
    ''' Trims one entity at the point mP1. With ent1 Nothing, it uses the first selected entity on
    ''' the current layer and deletes the selection after a successful trim. With ent1 supplied,
    ''' bTrimAllEntites is set, the selection is left alone, and the flag is forwarded to the trim
    ''' helpers. The plane argument is used only by the surface branch and by the recursive calls.
    ''' </summary>
    Public Sub DoTrim(ByVal mP1 As Point3D, ByVal plane As Plane, ByVal ent1 As Entity)
        On Error GoTo ErrorHandler
        Dim P2 As New Point3D
        Dim P3 As New Point3D
        Dim tmpPoint1 As New Point3D
        Dim tmpPoint2 As New Point3D
        Dim tmpPoint As New Point3D
        Dim i As Integer
        Dim LineEntity1 As Line
        Dim MyLineTrimInt() As Line
        Dim MyLineTrimUnderCursor() As Boolean
        Dim NumOfPts As Integer
        Dim bIsIntesected As Boolean = False
        Dim t As Single
        Dim MyEntity As Entity = Nothing
        Dim bTrimAllEntites As Boolean = False

        ' Returns before touching the flag, so the outer call still owns resetting it.
        If bIsProcessing Then Exit Sub

        bIsProcessing = True

        ' The pick point is converted once; the TrimLine, TrimArc and TrimCircle calls below all
        ' receive this working-plane point.
        tmpPoint = GetWorkingPlanePoint(mP1)

        ' Only the first selected entity on the current layer is taken; any other selected
        ' entities are not trimmed.
        If ent1 Is Nothing Then
            For i = 0 To Me.Entities.Count - 1
                MyEntity = Me.Entities(i)
                Dim lay_name As String = GetLayerName(MyEntity)
                If MyEntity.Selected And lay_name = m_CurrentLayer Then
                    ent1 = MyEntity
                    Exit For
                End If
            Next i
        Else
            ' Marks that the caller chose the entity. This flag turns off the single-entity
            ' shortcut and the deletion of the selection in every branch.
            bTrimAllEntites = True
        End If

        If ent1 Is Nothing Then
            'no entity found to trim
        Else
            ' Stores the target's colour in the shared field before any branch runs.
            TrimEntityRealColor = ent1.Color
            If TypeOf (ent1) Is Line Then
                'Handle LINES
                If Me.Entities.Count = 1 And bTrimAllEntites = False Then
                    ' When the drawing holds only this one entity and it came from the selection,
                    ' nothing can bound the trim, so the entity is deleted outright. Every branch
                    ' below opens with the same shortcut.
                    Me.DeleteSelectedEntities()
                    Me.bIsChanged = True
                Else
                    LineEntity1 = CType(ent1, Line)
                    ' A line that does not lie in the working plane ends the command; the jump to
                    ' FunctionExit still clears bIsProcessing.
                    If Not LineInPlane(Me.mPlane, LineEntity1) Then GoTo FunctionExit
                    tmpPoint1 = Me.GetWorkingPlanePoint(LineEntity1.StartPoint())
                    tmpPoint2 = Me.GetWorkingPlanePoint(LineEntity1.EndPoint())
                    ' The fourth argument is True here, but False when TrimLine is applied to the
                    ' segments of ellipses, paths and curves.
                    If TrimLine(tmpPoint, tmpPoint1, tmpPoint2, True, bTrimAllEntites) Then
                        If bTrimAllEntites = False Then
                            Me.DeleteSelectedEntities()
                        End If
                    End If
                End If
            ElseIf TypeOf (ent1) Is Arc Then
                'Handle ARCS
                If Me.Entities.Count = 1 And bTrimAllEntites = False Then
                    Me.DeleteSelectedEntities()
                    Me.bIsChanged = True
                Else
                    Dim MyArc As Arc = CType(ent1, Arc)
                    Dim P As Point3D = MyArc.StartPoint()
                    Dim EndP As Point3D = MyArc.EndPoint()
                    Dim CenterP As Point3D = MyArc.Center
                    Dim R1 As Double = MyArc.Radius()
                    Dim CenterWP As New Point3D
                    ' The start point, end point and centre must all lie in the working plane; if
                    ' any one is off the plane, the command ends.
                    If PointInPlane(Me.mPlane, P) = False Then GoTo FunctionExit
                    If PointInPlane(Me.mPlane, EndP) = False Then GoTo FunctionExit
                    If PointInPlane(Me.mPlane, CenterP) = False Then GoTo FunctionExit
                    tmpPoint1 = Me.GetWorkingPlanePoint(P)
                    tmpPoint2 = Me.GetWorkingPlanePoint(EndP)
                    CenterWP = Me.GetWorkingPlanePoint(CenterP)
                    ' TrimArc receives the working-plane endpoints and centre together with the
                    ' arc's own radius.
                    If TrimArc(tmpPoint, tmpPoint1, tmpPoint2, CenterWP, R1, bTrimAllEntites) Then
                        If bTrimAllEntites = False Then
                            Me.DeleteSelectedEntities()
                        End If
                    End If
                End If
            ElseIf TypeOf (ent1) Is Circle Then
                'Handle CIRCLES
                If Me.Entities.Count = 1 And bTrimAllEntites = False Then
                    Me.DeleteSelectedEntities()
                    Me.bIsChanged = True
                Else
                    Dim MyEntity1 As Circle = CType(ent1, Circle)
                    Dim EntCenter As Point3D = MyEntity1.Center
                    Dim R1 As Double = MyEntity1.Radius
                    Dim CenterWP As New Point3D
                    ' Only the start point and the centre are checked against the plane, as a
                    ' circle has no separate end point.
                    If PointInPlane(Me.mPlane, MyEntity1.StartPoint) = False Then GoTo FunctionExit
                    If PointInPlane(Me.mPlane, MyEntity1.Center) = False Then GoTo FunctionExit
                    CenterWP = Me.GetWorkingPlanePoint(EntCenter)
                    If TrimCircle(tmpPoint, CenterWP, R1, bTrimAllEntites) Then
                        If bTrimAllEntites = False Then
                            Me.DeleteSelectedEntities()
                        End If
                    End If
                End If
            ElseIf TypeOf (ent1) Is Ellipse Then
                'Handle ELLIPSES
                If Me.Entities.Count = 1 And bTrimAllEntites = False Then
                    Me.DeleteSelectedEntities()
                    Me.bIsChanged = True
                Else
                    Dim MyEllipse As Ellipse = CType(ent1, Ellipse)
                    If PointInPlane(Me.mPlane, MyEllipse.StartPoint) = False Then GoTo FunctionExit
                    If PointInPlane(Me.mPlane, MyEllipse.Center) = False Then GoTo FunctionExit
                    bIsIntesected = False
                    ' NumOfPts is the number of segments between consecutive vertices. Both arrays
                    ' get NumOfPts+1 slots, and slot 0 stays unused because the loops start at 1.
                    ' For 5 vertices, segments 1 to 4 join vertices 0-1, 1-2, 2-3 and 3-4.
                    NumOfPts = MyEllipse.Vertices.Count - 1
                    ReDim MyLineTrimUnderCursor(NumOfPts)
                    ReDim MyLineTrimInt(NumOfPts)
                    ' First pass: it stops at the first segment for which TrimLine returns True.
                    ' Each segment's start vertex is checked against the plane before it is
                    ' tested.
                    For i = 1 To NumOfPts
                        If PointInPlane(Me.mPlane, MyEllipse.Vertices(i - 1)) = False Then GoTo FunctionExit
                        tmpPoint1 = Me.GetWorkingPlanePoint(MyEllipse.Vertices(i - 1))
                        tmpPoint2 = Me.GetWorkingPlanePoint(MyEllipse.Vertices(i))
                        If TrimLine(tmpPoint, tmpPoint1, tmpPoint2, False, bTrimAllEntites) Then
                            bIsIntesected = True
                            Exit For
                        End If
                    Next i

                    ' Second pass: every segment is rebuilt as its own Line. Segments that cross
                    ' the pick window around the current mouse location, not around mP1, are
                    ' flagged.
                    If bIsIntesected Then
                        For i = 1 To NumOfPts
                            tmpPoint1 = New Point3D()
                            tmpPoint2 = New Point3D()
                            tmpPoint1 = Me.GetWorkingPlanePoint(MyEllipse.Vertices(i - 1))
                            tmpPoint2 = Me.GetWorkingPlanePoint(MyEllipse.Vertices(i))
                            MyLineTrimInt(i) = New Line(tmpPoint1, tmpPoint2)
                            If LineUnderCursor(Me.mouseLocation, Me.mPlane, tmpPoint1.X, tmpPoint1.Y, tmpPoint2.X, tmpPoint2.Y) Then
                                MyLineTrimUnderCursor(i) = True
                            End If
                        Next i

                        ' From the selection: the ellipse is replaced by its segments, and the
                        ' first segment under the cursor is selected. Here t serves only as a
                        ' found-one flag.
                        If bTrimAllEntites = False Then
                            Me.DeleteSelectedEntities()
                            t = 0
                            For i = 1 To NumOfPts
                                AddAndRefresh(GetRealPlaneLine(MyLineTrimInt(i)), m_CurrentLayer, m_CurrentColor)
                                If MyLineTrimUnderCursor(i) And t = 0 Then
                                    Me.Entities(Me.Entities.Count - 1).Selected = True
                                    t = 1
                                End If
                            Next i
                            Me.Invalidate()

                            ' Clearing the guard lets the recursive call run. With ent1 Nothing,
                            ' it picks up the freshly selected segment on the current layer and
                            ' trims it through the Line branch.
                            If t = 1 Then
                                bIsProcessing = False
                                DoTrim(mP1, plane, Nothing)
                            End If
                        Else
                            ' Caller-supplied entity: the ellipse stays whole, and TrimLine is
                            ' retried only on the segments under the cursor, stopping at the first
                            ' one that returns True.
                            For i = 1 To NumOfPts
                                If MyLineTrimUnderCursor(i) Then
                                    tmpPoint1 = Me.GetWorkingPlanePoint(MyEllipse.Vertices(i - 1))
                                    tmpPoint2 = Me.GetWorkingPlanePoint(MyEllipse.Vertices(i))
                                    If TrimLine(tmpPoint, tmpPoint1, tmpPoint2, False, bTrimAllEntites) Then
                                        bIsIntesected = True
                                        Exit For
                                    End If
                                End If
                            Next i
                        End If

                    End If

                End If
            ElseIf TypeOf (ent1) Is LinearPath Then
                'Handle LINEARPATHS
                If Me.Entities.Count = 1 And bTrimAllEntites = False Then
                    Me.DeleteSelectedEntities()
                    Me.bIsChanged = True
                Else
                    ' Same two-pass segment handling as the ellipse branch, but over the path's
                    ' vertices. There is no separate start or centre check; only each segment's
                    ' start vertex is tested against the plane.
                    Dim MyPath As LinearPath = CType(ent1, LinearPath)
                    bIsIntesected = False
                    NumOfPts = MyPath.Vertices.Count - 1
                    ReDim MyLineTrimUnderCursor(NumOfPts)
                    ReDim MyLineTrimInt(NumOfPts)
                    For i = 1 To NumOfPts
                        If PointInPlane(Me.mPlane, MyPath.Vertices(i - 1)) = False Then GoTo FunctionExit
                        tmpPoint1 = Me.GetWorkingPlanePoint(MyPath.Vertices(i - 1))
                        tmpPoint2 = Me.GetWorkingPlanePoint(MyPath.Vertices(i))
                        If TrimLine(tmpPoint, tmpPoint1, tmpPoint2, False, bTrimAllEntites) Then
                            bIsIntesected = True
                            Exit For
                        End If
                    Next i

                    If bIsIntesected Then
                        For i = 1 To NumOfPts
                            tmpPoint1 = New Point3D()
                            tmpPoint2 = New Point3D()
                            tmpPoint1 = Me.GetWorkingPlanePoint(MyPath.Vertices(i - 1))
                            tmpPoint2 = Me.GetWorkingPlanePoint(MyPath.Vertices(i))
                            MyLineTrimInt(i) = New Line(tmpPoint1, tmpPoint2)
                            If LineUnderCursor(Me.mouseLocation, Me.mPlane, tmpPoint1.X, tmpPoint1.Y, tmpPoint2.X, tmpPoint2.Y) Then
                                MyLineTrimUnderCursor(i) = True
                            End If
                        Next i

                        ' The path is replaced by its segments and the first one under the cursor
                        ' is selected, so the recursive call below trims just that segment.
                        If bTrimAllEntites = False Then
                            Me.DeleteSelectedEntities()
                            t = 0
                            For i = 1 To NumOfPts
                                AddAndRefresh(GetRealPlaneLine(MyLineTrimInt(i)), m_CurrentLayer, m_CurrentColor)
                                If MyLineTrimUnderCursor(i) And t = 0 Then
                                    Me.Entities(Me.Entities.Count - 1).Selected = True
                                    t = 1
                                End If
                            Next i
                            Me.Invalidate()

                            If t = 1 Then
                                bIsProcessing = False
                                ' The guard was cleared on the line above, so this nested DoTrim
                                ' trims the selected segment as a Line.
                                DoTrim(mP1, plane, Nothing)
                            End If
                        Else
                            ' The path itself is kept; only the segments flagged under the cursor
                            ' are passed to TrimLine.
                            For i = 1 To NumOfPts
                                If MyLineTrimUnderCursor(i) Then
                                    tmpPoint1 = Me.GetWorkingPlanePoint(MyPath.Vertices(i - 1))
                                    tmpPoint2 = Me.GetWorkingPlanePoint(MyPath.Vertices(i))
                                    If TrimLine(tmpPoint, tmpPoint1, tmpPoint2, False, bTrimAllEntites) Then
                                        bIsIntesected = True
                                        Exit For
                                    End If
                                End If
                            Next i
                        End If

                    End If

                End If
            ElseIf TypeOf (ent1) Is Curve Then
                'Handle CURVES
                If Me.Entities.Count = 1 And bTrimAllEntites = False Then
                    Me.DeleteSelectedEntities()
                    Me.bIsChanged = True
                Else
                    ' Curves are handled through their Vertices in the same way as paths, so the
                    ' trim works on straight segments between those vertices.
                    Dim MyCurve As Curve = CType(ent1, Curve)
                    bIsIntesected = False
                    NumOfPts = MyCurve.Vertices.Count - 1
                    ReDim MyLineTrimUnderCursor(NumOfPts)
                    ReDim MyLineTrimInt(NumOfPts)
                    For i = 1 To NumOfPts
                        If PointInPlane(Me.mPlane, MyCurve.Vertices(i - 1)) = False Then GoTo FunctionExit
                        tmpPoint1 = Me.GetWorkingPlanePoint(MyCurve.Vertices(i - 1))
                        tmpPoint2 = Me.GetWorkingPlanePoint(MyCurve.Vertices(i))
                        If TrimLine(tmpPoint, tmpPoint1, tmpPoint2, False, bTrimAllEntites) Then
                            bIsIntesected = True
                            Exit For
                        End If
                    Next i

                    If bIsIntesected Then
                        For i = 1 To NumOfPts
                            tmpPoint1 = New Point3D()
                            tmpPoint2 = New Point3D()
                            tmpPoint1 = Me.GetWorkingPlanePoint(MyCurve.Vertices(i - 1))
                            tmpPoint2 = Me.GetWorkingPlanePoint(MyCurve.Vertices(i))
                            MyLineTrimInt(i) = New Line(tmpPoint1, tmpPoint2)
                            If LineUnderCursor(Me.mouseLocation, Me.mPlane, tmpPoint1.X, tmpPoint1.Y, tmpPoint2.X, tmpPoint2.Y) Then
                                MyLineTrimUnderCursor(i) = True
                            End If
                        Next i

                        If bTrimAllEntites = False Then
                            Me.DeleteSelectedEntities()
                            t = 0
                            For i = 1 To NumOfPts
                                AddAndRefresh(GetRealPlaneLine(MyLineTrimInt(i)), m_CurrentLayer, m_CurrentColor)
                                If MyLineTrimUnderCursor(i) And t = 0 Then
                                    Me.Entities(Me.Entities.Count - 1).Selected = True
                                    t = 1
                                End If
                            Next i
                            Me.Invalidate()

                            If t = 1 Then
                                bIsProcessing = False
                                ' As in the other segment branches, the nested call trims the
                                ' segment that was just selected.
                                DoTrim(mP1, plane, Nothing)
                            End If
                        Else
                            For i = 1 To NumOfPts
                                If MyLineTrimUnderCursor(i) Then
                                    tmpPoint1 = Me.GetWorkingPlanePoint(MyCurve.Vertices(i - 1))
                                    tmpPoint2 = Me.GetWorkingPlanePoint(MyCurve.Vertices(i))
                                    If TrimLine(tmpPoint, tmpPoint1, tmpPoint2, False, bTrimAllEntites) Then
                                        bIsIntesected = True
                                        Exit For
                                    End If
                                End If
                            Next i
                        End If

                    End If

                End If
            ElseIf TypeOf (ent1) Is Surface Then
                If Me.Entities.Count = 1 And bTrimAllEntites = False Then
                    Me.DeleteSelectedEntities()
                    Me.bIsChanged = True
                Else
                    ' The list s is handed to Surface.Trim, and whatever it holds afterwards is
                    ' added to Entities.
                    Dim s As New List(Of Surface)
                    ' The clone, not ent1, is passed to Surface.Trim, and ent1 is removed from
                    ' Entities below when the trim succeeds.
                    Dim surf As Surface = DirectCast(ent1.Clone, Surface)
                    ' Only a surface taken from the selection is trimmed; a surface passed in by
                    ' the caller is left unchanged.
                    If bTrimAllEntites = False Then
                        s.Add(surf)
                        ' Tolerance in model units, passed straight to Surface.Trim.
                        Dim tolerance As Double = 0.001
                        Dim trimResult As ssiFailureType = Surface.Trim(s, plane, tolerance)
                        ' Trimmed pieces replace the original surface only for this result
                        ' value; otherwise the surface stays as it is.
                        If trimResult = CType(2, ssiFailureType) Then
                            Me.Entities.AddRange(s)
                            Me.bIsChanged = True
                            Me.Entities.Remove(ent1)
                        End If
                        Me.Invalidate()

                        ' Called whether or not the trim took effect.
                        Me.PushLast()
                    End If
                End If
            Else
                ' When the target came from the selection, MyEntity still refers to it, so an
                ' unsupported type is simply deselected. When the entity was passed in, MyEntity
                ' is Nothing and nothing changes.
                If MyEntity IsNot Nothing Then MyEntity.Selected = False
            End If
        End If

' Reached by normal fall-through and by every GoTo, so the guard is always released here.
FunctionExit:
        bIsProcessing = False
        Exit Sub
ErrorHandler:
        ' Because of Resume Next, DoTrim continues after the failing statement and still ends at
        ' FunctionExit.
        ShowErrorMessage(Err.Description, "Sub DoTrim", "DraftingViewportLayout.vb")
        Resume Next
    End Sub
#End Region


#Region "Extend"
    ''' <summary>
    ''' Lengthens ExtendEntities entries so they meet each selected line on the current layer.
    ''' ExtendEntities and ExtendEntitiesIndex are read from index 1, and ExtendEntitiesIndex(e1) is
    ''' used as the Entities position of ExtendEntities(e1). A length of 1 or less leaves no usable
    ''' entry, so the function returns False.
    ''' </summary>
    Public Function DoExtend() As Boolean
        Dim P2 As New Point3D
        Dim P3 As New Point3D
        Dim tmpPoint1 As New Point3D
        Dim tmpPoint2 As New Point3D
        ' Errors are skipped silently here; unlike DoTrim, no message is shown.
        On Error Resume Next
        If ExtendEntities.Length <= 1 Then Return False

        Dim e1 As Integer
        Dim i As Integer
        Dim MyEntity As Entity
        ' Indexed by e1 in the same way as ExtendEntities, and sized beyond its upper bound so
        ' that every e1 fits.
        Dim bDeleteEntities(ExtendEntities.Length + 1) As Boolean
        ' A single PushUndo is made before any edit, and bPauseUndo is held True until the end of
        ' the function.
        PushUndo()
        bPauseUndo = True
        Dim bIsExtended As Boolean
        For i = 0 To Me.Entities.Count - 1
            MyEntity = Me.Entities(i)
            Dim lay_name As String = GetLayerName(MyEntity)
            If MyEntity.Selected And lay_name = m_CurrentLayer Then
                If TypeOf (MyEntity) Is Line Then
                    Dim LineEntity1 As Line = CType(MyEntity, Line)
                    tmpPoint1 = Me.GetWorkingPlanePoint(LineEntity1.StartPoint())
                    tmpPoint2 = Me.GetWorkingPlanePoint(LineEntity1.EndPoint())
                    For e1 = 1 To UBound(ExtendEntities)
                        ' An entry is never extended against itself: the entry whose Entities
                        ' position equals i is skipped.
                        If Not i = ExtendEntitiesIndex(e1) Then
                            MyEntity = ExtendEntities(e1)
                            If TypeOf (MyEntity) Is Line Then
                                Dim LineEntity2 As Line = CType(MyEntity, Line)
                                P2 = Me.GetWorkingPlanePoint(LineEntity2.StartPoint)
                                P3 = Me.GetWorkingPlanePoint(LineEntity2.EndPoint)
                                ' Both segments are passed as working-plane X and Y values. With
                                ' several selected boundary lines, the same entry can succeed more
                                ' than once, adding a new line each time.
                                Dim ok As Boolean = oMath.ExtendLineToLine(P2.X, P2.Y, P3.X, P3.Y, tmpPoint1.X, tmpPoint1.Y, tmpPoint2.X, tmpPoint2.Y)
                                If ok Then
                                    AddAndRefresh(GetRealPlaneLine(New Line(P2, P3)), m_CurrentLayer, m_CurrentColor)
                                    bDeleteEntities(e1) = True
                                    bIsExtended = True
                                End If
                            End If
                        End If
                    Next e1
                End If
            End If
        Next i
        ' Clearing the selection lets the following loop select exactly the replaced originals
        ' before DeleteSelectedEntities runs.
        Me.Entities.ClearSelection()
        If bIsExtended Then 'If one line is extended DoDelete.
            For e1 = 1 To UBound(ExtendEntitiesIndex)
                ' Entries marked True are the ones with at least one successful extension, so only
                ' those originals are deleted.
                Me.Entities(ExtendEntitiesIndex(e1)).Selected = bDeleteEntities(e1)
            Next e1
            Me.DeleteSelectedEntities()
        End If
        Me.Invalidate()
        ' Undo recording is resumed on every path after the early return check.
        bPauseUndo = False
        Return bIsExtended
    End Function
#End Region

End Class
End Namespace
