' Chamfer commands for the drafting viewport, working on 2D line corners, closed contours of
' selected lines, clicked solid edges and solid faces, plus point-in-shape and point-in-plane
' tests. DoChamfer picks a method by how many entities are selected. DoChamferManyEntities breaks
' each closed contour into segments and chamfers every corner through DoChamferTwoEntities.
' DoChamferEdges and DoChamferFace instead set the shared EdgeEntity, EdgeLine and
' SelectedFaceEntity fields before each DoChamfer3D call. While they run they swap mPlane, save
' and restore bPauseUndo, and pair PushUndo with PushLast; errors go to ShowErrorMessage and
' execution resumes.
Imports devDept.Eyeshot
Imports devDept.Eyeshot.Entities
Imports devDept.Geometry
Imports devDept.Eyeshot.Translators
Imports System
Imports System.Drawing
Imports System.Collections.Generic
Imports System.ComponentModel
Imports System.Runtime.InteropServices
Imports EdgeGrinding.DraftingViewportLayoutNameSpace

Namespace DraftingViewportLayoutNameSpace
Partial Friend Class DraftingViewportLayout 
    Inherits ViewportLayout
    ''' <summary>
    ''' Returns True as soon as the point (x, y) lies inside any shape that FindShapes builds from
    ''' the list, and False when no shapes are found or none contains the point. After an error,
    ''' ShowErrorMessage runs and execution continues with the next line.
    ''' </summary>
    Private Function PointInEntitiesList(ByVal EntitiesList As EntityList, ByVal x As Double, ByVal y As Double) As Boolean
        On Error GoTo procError
        Dim shplx(), shply() As Double
        Dim mEntN() As Integer = Nothing
        Dim MyShapePoints(,) As Object = Nothing
        Dim mArea() As Boolean = Nothing
        Dim MyInternal() As Integer = Nothing

        ' The return value is the number of shapes found, and they are indexed from 1. Column i of
        ' MyShapePoints holds that shape's x array in row 13 and its y array in row 14.
        Dim tmpRet1 As Integer = FindShapes(EntitiesList, 2, 0.0, 0.0, MyInternal, mEntN, MyShapePoints, mArea, False)
        If tmpRet1 = 0 Then
            Return False
        End If
        For i = 1 To tmpRet1
            shplx = MyShapePoints(13, i)
            shply = MyShapePoints(14, i)
            If oMath.PointInPolygon(x, y, shplx, shply) Then
                Return True
            End If
        Next
        ' Reaching this line means no polygon matched, so the default False is returned.
        Exit Function
procError:
        ShowErrorMessage(Err.Description, "Function PointInEntitiesList", "DraftingViewportLayout.vb")
        Resume Next
    End Function
    ''' <summary>
    ''' True only when both end points pass PointInPlane; the non-short-circuit And evaluates both
    ''' tests.
    ''' </summary>
    Private Function LineInPlane(ByVal myPlane As Plane, ByVal MyLine As Line) As Boolean
        On Error Resume Next
        LineInPlane = PointInPlane(myPlane, MyLine.StartPoint) And PointInPlane(myPlane, MyLine.EndPoint)
    End Function
    ''' <summary>
    ''' The point is projected onto the plane, the 2D result is turned back into a 3D point, and
    ''' that point is compared with the original within SamePoint3D's tolerance.
    ''' </summary>
    Private Function PointInPlane(ByVal myPlane As Plane, ByVal MyPoint As Point3D) As Boolean
        On Error Resume Next
        Dim ProjPt As Point3D = myPlane.PointAt(myPlane.Project(MyPoint))
        Return SamePoint3D(ProjPt, MyPoint)
    End Function
    ''' <summary>
    ''' Two points match when every coordinate differs by strictly less than 0.1; for example
    ''' (0,0,0) and (0.05,0.09,0) match, but (0,0,0) and (0.1,0,0) do not.
    ''' </summary>
    Private Function SamePoint3D(ByVal a As Point3D, ByVal b As Point3D) As Boolean
        On Error GoTo procError
        If Math.Abs(CType(a, Point2D).X - CType(b, Point2D).X) < 0.1 And _
           Math.Abs(CType(a, Point2D).Y - CType(b, Point2D).Y) < 0.1 And _
            Math.Abs(a.Z - b.Z) < 0.1 Then
            Return True
        Else
            Return False
        End If
        Exit Function
procError:
        ShowErrorMessage(Err.Description, "Function SamePoint3D", "DraftingViewportLayout.vb")
        Resume Next
    End Function
    ''' <summary>
    ''' ChamferDist is only tested for zero here; the per-edge work is done by DoChamfer3D on the
    ''' shared EdgeEntity and EdgeLine fields.
    ''' </summary>
    Public Sub DoChamferEdges(ByVal ChamferDist As Double)
        'chamfer clicked edges
        On Error GoTo procError
        If ChamferDist = 0 Then Exit Sub
        Dim bPause As Boolean = bPauseUndo
        If Not EdgeLines Is Nothing Then
            Dim Sb As Solid = Nothing

            Dim My2DPlane As New Plane
            ' Three points that span the edges' plane are needed. If the last edge's start point
            ' touches the first edge, its end point is used instead, so the third point is not one
            ' of the first two.
            If EdgeLines(EdgeLines.Count - 1).StartPoint = EdgeLines(0).StartPoint OrElse _
                EdgeLines(EdgeLines.Count - 1).StartPoint = EdgeLines(0).EndPoint Then
                My2DPlane.CreateFromPoints(EdgeLines(0).StartPoint, EdgeLines(0).EndPoint, EdgeLines(EdgeLines.Count - 1).EndPoint)
            Else
                My2DPlane.CreateFromPoints(EdgeLines(0).StartPoint, EdgeLines(0).EndPoint, EdgeLines(EdgeLines.Count - 1).StartPoint)
            End If
            ' Collinear edges give an invalid plane, and the method returns before the undo state
            ' or bPauseUndo is touched.
            If My2DPlane.IsValid = False Then Exit Sub
            GetLinearPathsByPlane(Sb, My2DPlane, False, Nothing, False)

            EraseItemsToDelete()
            PushUndo()
            bPauseUndo = True

            ' The solid that owns the first edge is used for every edge in the loop below.
            SelectedFaceEntity = GetSolidByEdgeLine(EdgeLines(0))
            If Not SelectedFaceEntity Is Nothing Then

                Dim xQ() As Double
                Dim yQ() As Double
                Dim MyIPoint As New Point3D(0.0, 0.0, 0.0)
                ' Each working-plane point below depends on mPlane. mPlane is set for now to the
                ' plane through the first edge's start, normal to that edge's tangent.
                Dim tmpPlane As New Plane(EdgeLines(0).StartPoint, EdgeLines(0).TangentAt(0))
                Dim orgPPlane As Plane = mPlane
                Dim Single_old_2D_path As New LinearPath(New Point3D() {})
                mPlane = tmpPlane
                ' Both arrays are 1-based, with slot i+1 holding edge i's start point in
                ' working-plane coordinates, so they need Count+1 entries.
                ReDim xQ(EdgeLines.Count)
                ReDim yQ(EdgeLines.Count)
                For i = 0 To EdgeLines.Count - 1
                    MyIPoint = GetWorkingPlanePoint(EdgeLines(i).StartPoint)

                    tmpPlane = New Plane(EdgeLines(i).StartPoint, EdgeLines(i).TangentAt(0))
                    ' The first edge always matches, because it defined mPlane. If a later edge's
                    ' normal plane differs, both arrays are cut down to one element and
                    ' DoChamfer3D gets no usable points.
                    If CType(tmpPlane.Equation, Point3D) <> CType(mPlane.Equation, Point3D) Then
                        ReDim xQ(0)
                        ReDim yQ(0)
                        Exit For
                    End If

                    xQ(i + 1) = CType(MyIPoint, Point2D).X
                    yQ(i + 1) = CType(MyIPoint, Point2D).Y
                Next

                ' Every edge is cloned into EdgeLine and chamfered against the same solid and the
                ' same xQ/yQ arrays.
                For i = 0 To EdgeLines.Count - 1
                    EdgeEntity = SelectedFaceEntity
                    EdgeLine = EdgeLines(i).Clone()
                    DoChamfer3D(xQ, yQ)
                Next
                ' mPlane is restored even when the solid lookup failed, because that branch is
                ' skipped as a whole.
                mPlane = orgPPlane
            End If
            Invalidate()

            bIsChanged = True
            PushLast()
            ClearAll()
        End If
        bPauseUndo = bPause
        Exit Sub
procError:
        ShowErrorMessage(Err.Description, "Sub DoChamferEdges", "DraftingViewportLayout.vb")
        Resume Next
    End Sub
    ''' <summary>
    ''' Uses the clicked face's plane to find the face outline, adds it as temporary selected lines,
    ''' regroups them into closed shapes, and chamfers each segment on the solid that owns it.
    ''' </summary>
    Public Sub DoChamferFace(ByVal ChamferDist As Double)
        'chamfer face

        Dim i, j As Integer
        Dim ilp As Integer = 0
        Dim MyPlane As Plane
        Dim orgPlane As Plane
        Dim Mylinearpath As LinearPath
        Dim mLinearpaths() As LinearPath
        Dim mSolid As Solid = Nothing

        If FaceV Is Nothing Then Exit Sub
        If FaceV.Count = 0 Then Exit Sub
        If ChamferDist = 0 Then Exit Sub

        On Error GoTo procError
        Dim MyLine As Line
        Dim bPause As Boolean = bPauseUndo
        ' A face bounded by fewer than three lines is skipped; hini only clears the working state.
        If FaceLineCnt < 3 Then GoTo hini
        MyPlane = FacePlane
        ' The paths are 1-based, so a result with one element or less holds no usable path.
        mLinearpaths = GetLinearPathsByPlane(mSolid, MyPlane, False, LastMouseClick, False)

        If mLinearpaths.Length <= 1 Then GoTo hini

        Dim MyLineV() As Point3D
        Dim FoundLine() As Line = New Line(0) {}
        Dim FoundOser() As Boolean = New Boolean(0) {}
        Dim FoundCnt As Long = 0
        Dim L As Long
        Dim lx As Long
        ' Each segment between consecutive vertices is collected once. A segment that appears
        ' again, in either direction, marks the earlier copy as shared in FoundOser.
        For i = 1 To UBound(mLinearpaths)
            MyLineV = Nothing
            MyLineV = mLinearpaths(i).Vertices
            If Not MyLineV Is Nothing Then
                For j = 1 To MyLineV.Length - 1
                    L = j + 1
                    MyLine = New Line(mLinearpaths(i).Vertices(j - 1), mLinearpaths(i).Vertices(L - 1))
                    Dim Mplus As Boolean = False
                    ' FnSame3DPoint returning 1 means the points coincide; both the same-direction
                    ' and reversed matches are checked.
                    For lx = 1 To FoundCnt
                        If oMath.FnSame3DPoint(MyLine.StartPoint.X, MyLine.StartPoint.Y, _
                                               MyLine.StartPoint.Z, FoundLine(lx - 1).StartPoint.X, _
                                               FoundLine(lx - 1).StartPoint.Y, FoundLine(lx - 1).StartPoint.Z) = 1 _
                        And oMath.FnSame3DPoint(MyLine.EndPoint.X, MyLine.EndPoint.Y, _
                                               MyLine.EndPoint.Z, FoundLine(lx - 1).EndPoint.X, _
                                               FoundLine(lx - 1).EndPoint.Y, FoundLine(lx - 1).EndPoint.Z) = 1 Then
                            Mplus = True
                            FoundOser(lx - 1) = True
                            Exit For
                        End If
                        If oMath.FnSame3DPoint(MyLine.EndPoint.X, MyLine.EndPoint.Y, _
                                               MyLine.EndPoint.Z, FoundLine(lx - 1).StartPoint.X, _
                                               FoundLine(lx - 1).StartPoint.Y, FoundLine(lx - 1).StartPoint.Z) = 1 _
                        And oMath.FnSame3DPoint(MyLine.StartPoint.X, MyLine.StartPoint.Y, _
                                               MyLine.StartPoint.Z, FoundLine(lx - 1).EndPoint.X, _
                                               FoundLine(lx - 1).EndPoint.Y, FoundLine(lx - 1).EndPoint.Z) = 1 Then
                            Mplus = True
                            FoundOser(lx - 1) = True
                            Exit For
                        End If
                    Next lx
                    ' FoundLine and FoundOser grow together, so index k of one always describes
                    ' the same segment as index k of the other.
                    If Mplus = False Then
                        FoundCnt = FoundCnt + 1
                        ReDim Preserve FoundLine(FoundCnt - 1)
                        ReDim Preserve FoundOser(FoundCnt - 1)
                        FoundLine(FoundCnt - 1) = MyLine
                        FoundOser(FoundCnt - 1) = False
                    End If
                Next j
            End If
        Next i
        ' Only segments that were never shared are turned into selected lines. For example, two
        ' paths that share one edge, as adjacent squares do, leave the six outer edges.
        If FoundCnt = 0 Then GoTo hini

        orgPlane = mPlane
        mPlane = MyPlane
        ClearAllSelection()
        For i = 1 To FoundCnt
            If FoundOser(i - 1) = False Then
                ilp = ilp + 1
                ' The undo snapshot is taken once, before the first entity is added, so the whole
                ' face chamfer undoes as one step.
                If ilp = 1 Then
                    PushUndo()
                    bPauseUndo = True
                End If
                MyLine = FoundLine(i - 1)
                MyLine.LineWeight = m_CurrentLineWeight
                MyLine.LineWeightMethod = colorMethodType.byLayer
                MyLine.Selected = True
                Entities.Add(MyLine, m_CurrentLayer, m_CurrentColor)

            End If

        Next i
        If ilp = 0 Then
            mPlane = orgPlane
            GoTo hini
        End If

        Dim mShape As New List(Of Point3D)
        ReDim MyShapePoints(0)
        ReDim MyEntN(0)
        ReDim MyParent(0)
        Dim MyC As CompositeCurve = Nothing
        Dim ContLines As New List(Of Line)

        ' GetSelectedShapes chains the temporary selected lines into 1-based point lists; the
        ' lines are then deleted because only their geometry is needed.
        If GetSelectedShapes(MyShapePoints, MyEntN, MyParent) > 0 Then

            DeleteSelectedEntities()
            For F = 1 To UBound(MyShapePoints)
                ContLines.Clear()
                mShape = MyShapePoints(F)

                ' Only closed shapes become segments. An open shape leaves ContLines empty and
                ' jumps to hi, which skips it.
                If IsClosed(mShape) Then
                    Mylinearpath = New LinearPath(mShape)

                    MyLineV = Mylinearpath.Vertices
                    For j = 1 To MyLineV.Length - 1
                        L = j + 1
                        MyLine = New Line(Mylinearpath.Vertices(j - 1), Mylinearpath.Vertices(L - 1))
                        ContLines.Add(MyLine)
                    Next
                End If

                If ContLines Is Nothing OrElse ContLines.Count = 0 Then
                    GoTo hi
                End If
                ' The solid is found from the shape's first segment and then used for all of its
                ' segments.
                SelectedFaceEntity = GetSolidByEdgeLine(ContLines(0))
                If SelectedFaceEntity Is Nothing Then GoTo hi

                For i = 1 To ContLines.Count
                    EdgeEntity = SelectedFaceEntity

                    EdgeLine = ContLines(i - 1).Clone()

                    DoChamfer3D()
                Next i

hi:

Next F

        Else
            DeleteSelectedEntities()

        End If

        ' The face plane was installed only for the chamfer work, so the caller's mPlane is
        ' restored before the final refresh and PushLast.
        mPlane = orgPlane
        If ilp = 0 Then GoTo hini
        bPauseUndo = bPause
        Entities.Regen()
        Invalidate()
        bIsChanged = True
        PushLast()
hini:
        ClearAll()
        Exit Sub
procError:
        ShowErrorMessage(Err.Description, "Sub DoChamferFace", "DraftingViewportLayout.vb")
        Resume Next
    End Sub
    ''' <summary>
    ''' Two selected entities are chamfered directly. More than two need a non-zero distance, and
    ''' fewer than two do nothing.
    ''' </summary>
    Public Sub DoChamfer(ByVal ChamferDist As Double)
        Dim mCNT As Integer = SelectedNumber()
        On Error Resume Next
        If mCNT = 2 Then
            DoChamferTwoEntities(ChamferDist)
        ElseIf mCNT > 2 Then
            If ChamferDist = 0 Then Exit Sub
            DoChamferManyEntities(ChamferDist)
        End If
    End Sub
    ''' <summary>
    ''' Chamfers every corner of each closed contour among the selected lines, pairing each segment
    ''' with the next one and feeding each trimmed result into the next corner.
    ''' </summary>
    Public Sub DoChamferManyEntities(ByVal ChamferDist As Double)
        'chamfer more entities selected
        On Error Resume Next

        Dim F, j As Integer
        Dim ilp As Integer = 0
        Dim mSolid As Solid = Nothing
        If ChamferDist = 0 Then Exit Sub
        On Error GoTo procError
        Dim MyLine As Line
        Dim mShape As New List(Of Point3D)
        ReDim MyShapePoints(0)
        ReDim MyEntN(0)
        ReDim MyParent(0)

        Dim MyC As CompositeCurve = Nothing
        Dim ContLines As New List(Of Line)
        Dim mLineV() As Point3D
        Dim Mylinearpath As LinearPath
        Dim L As Long

        Dim bPause As Boolean = bPauseUndo
        ' MyShapePoints is 1-based; each element is one chained shape.
        If GetSelectedShapes(MyShapePoints, MyEntN, MyParent) > 0 Then

            For F = 1 To UBound(MyShapePoints)
                ContLines.Clear()
                mShape = MyShapePoints(F)

                If IsClosed(mShape) Then
                    Mylinearpath = New LinearPath(mShape)

                    mLineV = Mylinearpath.Vertices
                    For j = 1 To mLineV.Length - 1
                        L = j + 1
                        MyLine = New Line(Mylinearpath.Vertices(j - 1), Mylinearpath.Vertices(L - 1))
                        ContLines.Add(MyLine)
                    Next
                End If

            If ContLines Is Nothing OrElse ContLines.Count = 0 Then
                GoTo hik
            End If
            Dim J2 As Long
            ' Segment J1 is paired with the next segment, and the last one wraps to index 0, so a
            ' 4-sided contour gets four corners: 1-2, 2-3, 3-4 and 4-1.
            For J1 = 1 To ContLines.Count
                ilp = ilp + 1
                If ilp = 1 Then
                    PushUndo()
                    bPauseUndo = True
                    DeleteSelectedEntities()
                End If
                Dim J1Line As Line = Nothing
                Dim J2Line As Line = Nothing
                J1Line = ContLines(J1 - 1).Clone()

                ' J2 is a 0-based index, while J1 is 1-based; so J2 = J1 already points to the
                ' following segment.
                If J1 = ContLines.Count Then
                    J2 = 0
                    J2Line = ContLines(J2).Clone()
                Else
                    J2 = J1
                    J2Line = ContLines(J2).Clone()
                End If

                ClearAllSelection()
                J1Line.Selected = True
                Entities.Add(J1Line)
                J2Line.Selected = True
                Entities.Add(J2Line)

                Dim jj As Integer
                Dim jBase As Integer

                ' DoChamferTwoEntities adds three lines in order: the first trimmed line, the
                ' chamfer, and the second trimmed line. It deletes the two selected clones only if
                ' no error occurred.
                DoChamferTwoEntities(ChamferDist)
                'take the new lines of the current layer back into the contour
                jBase = Entities.Count - 3
                ' The last three entities are checked. The first added line replaces segment J1
                ' and the third replaces segment J2, so the next corner starts from the trimmed
                ' line; only the middle chamfer line stays in Entities.
                For jj = Entities.Count - 1 To jBase Step -1
                    Dim MyEnt As Entity = Entities(jj)
                    If TypeOf MyEnt Is Line And GetLayerName(MyEnt) = m_CurrentLayer Then
                        If jj = jBase Then
                            ContLines(J1 - 1) = MyEnt
                            Entities.Remove(MyEnt)
                        ElseIf jj = jBase + 2 Then
                            ContLines(J2) = MyEnt
                            Entities.Remove(MyEnt)
                        End If
                    End If
                Next
            Next
            ' The trimmed contour segments were kept out of Entities during the loop and are added
            ' back here as clones.
            For j = 1 To ContLines.Count
                Entities.Add(ContLines(j - 1).Clone())
            Next

hik:
Next F

        End If

        ' ilp counts processed segments; zero means nothing was changed, so the undo and refresh
        ' steps are skipped.
        If ilp = 0 Then GoTo hini
        bPauseUndo = bPause
        Entities.Regen()
        Invalidate()
        bIsChanged = True
        PushLast()
hini:

            ClearAll()
            Exit Sub
procError:
            ShowErrorMessage(Err.Description, "Sub DoChamferManyEntities", "DraftingViewportLayout.vb")
            Resume Next
    End Sub
    ''' <summary>
    ''' Chamfers the corner where the first two selected lines on the current layer meet. The
    ''' distance is limited so it cannot be longer than either line's far end.
    ''' </summary>
    Public Sub DoChamferTwoEntities(ByVal ChamferDist As Double)
        'Chamfer two selected entities

        On Error Resume Next

        ' The undo snapshot is taken before any check, so it is pushed even when the chamfer is
        ' abandoned.
        PushUndo()
        Dim bPause As Boolean = bPauseUndo
        bPauseUndo = True
        ' DoFillet(True) runs first, and any error it raises is cleared so it does not block
        ' deleting the originals at the end.
        DoFillet(True)
        Err.Clear()

        Dim mCNT As Integer
        Dim e1x As New Point3D
        Dim e1y As New Point3D
        Dim e2x As New Point3D
        Dim e2y As New Point3D
        Dim SP2 As Point3D = Nothing
        ' Only selected Line entities on the current layer count. A third such line aborts the
        ' whole chamfer.
        For i As Integer = 0 To Entities.Count - 1
            Dim ent As Entity = Entities(i)
            Dim LayerName As String = GetLayerName(ent)
            If ent.Selected = True And LayerName = m_CurrentLayer Then
                If TypeOf ent Is Line Then
                    mCNT = mCNT + 1
                    If mCNT = 1 Then
                        Dim MyLine As Line = ent
                        e1x = GetWorkingPlanePoint(MyLine.StartPoint)
                        e1y = GetWorkingPlanePoint(MyLine.EndPoint)

                    ElseIf mCNT = 2 Then
                        Dim MyLine As Line = ent
                        e2x = GetWorkingPlanePoint(MyLine.StartPoint)
                        e2y = GetWorkingPlanePoint(MyLine.EndPoint)
                        SP2 = GetIntersectionPoint(e1x, e1y, e2x, e2y)
                    Else
                        GoTo hikj
                    End If
                End If
            End If
        Next
        ' Exactly two lines with an intersection point are required. Otherwise execution jumps to
        ' the end, which only restores bPauseUndo.
        If mCNT = 2 Then
            If SP2 Is Nothing Then GoTo hikj
        Else
            GoTo hikj
        End If

        Dim xQ1(3) As Double
        Dim yQ1(3) As Double
        Dim iStartIO(3) As Double
        xQ1(2) = CType(SP2, Point2D).X
        yQ1(2) = CType(SP2, Point2D).Y
        ' The far ends are picked by exact point equality with the intersection. If no combination
        ' matches, points 1 and 3 stay at the origin.
        If SP2 = e1x And SP2 = e2x Then
            xQ1(1) = CType(e1y, Point2D).X
            yQ1(1) = CType(e1y, Point2D).Y

            xQ1(3) = CType(e2y, Point2D).X
            yQ1(3) = CType(e2y, Point2D).Y
        ElseIf SP2 = e1y And SP2 = e2x Then
            xQ1(1) = CType(e1x, Point2D).X
            yQ1(1) = CType(e1x, Point2D).Y

            xQ1(3) = CType(e2y, Point2D).X
            yQ1(3) = CType(e2y, Point2D).Y
        ElseIf SP2 = e1x And SP2 = e2y Then
            xQ1(1) = CType(e1y, Point2D).X
            yQ1(1) = CType(e1y, Point2D).Y

            xQ1(3) = CType(e2x, Point2D).X
            yQ1(3) = CType(e2x, Point2D).Y
        ElseIf SP2 = e1y And SP2 = e2y Then
            xQ1(1) = CType(e1x, Point2D).X
            yQ1(1) = CType(e1x, Point2D).Y

            xQ1(3) = CType(e2x, Point2D).X
            yQ1(3) = CType(e2x, Point2D).Y
        End If

        ' PD1 and PD2 are the lengths from the corner to each far end. The requested distance is
        ' cut to the shorter one, in Single precision; for example, lengths 10 and 4 with a
        ' distance of 5 give 4.
        Dim PD1 As Double
        Dim PD2 As Double
        oMath.Distance(xQ1(1), yQ1(1), xQ1(2), yQ1(2), PD1)
        oMath.Distance(xQ1(2), yQ1(2), xQ1(3), yQ1(3), PD2)
        Dim minDist As Single
        minDist = CSng(PD1)
        If minDist > PD2 Then
            minDist = CSng(PD2)
        End If
        If ChamferDist > minDist Then ChamferDist = minDist
        Dim rVal As Boolean
        Dim xR(), yR(), rR() As Double
        Dim xR0() As Double = Nothing
        Dim yR0() As Double = Nothing
        Dim rR0() As Double = Nothing
        ' RoundAngle fills 1-based result arrays. The lines below join result points 1-2, 2-3 and
        ' 3-5, and point 4 is not used.
        If oMath.RoundAngle(ChamferDist, xQ1, yQ1, iStartIO, xR0, yR0, rR0, rVal) Then

            xR = xR0
            yR = yR0
            rR = rR0

            ' The result points are in working-plane coordinates with Z set to 0; GetRealPlaneLine
            ' maps each line back into model space.
            Dim ln0 As New Line(New Point3D(xR0(1), yR0(1), 0), New Point3D(xR0(2), yR0(2), 0))
            AddAndRefresh(GetRealPlaneLine(ln0), m_CurrentLayer, m_CurrentColor)

            ln0 = New Line(New Point3D(xR0(2), yR0(2), 0), New Point3D(xR0(3), yR0(3), 0))
            AddAndRefresh(GetRealPlaneLine(ln0), m_CurrentLayer, m_CurrentColor)

            ln0 = New Line(New Point3D(xR0(3), yR0(3), 0), New Point3D(xR0(5), yR0(5), 0))
            AddAndRefresh(GetRealPlaneLine(ln0), m_CurrentLayer, m_CurrentColor)


            ' Err was cleared after DoFillet, so the original lines are deleted only if nothing
            ' has failed since then.
            If Err.Number = 0 Then DeleteSelectedEntities()

            Invalidate()
        End If
hikj:
        ' Every exit path reaches this line, so the pause flag saved at the start is always
        ' restored.
        bPauseUndo = bPause
    End Sub


End Class
End Namespace
