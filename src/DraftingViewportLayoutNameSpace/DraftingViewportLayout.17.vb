' Flattens selected 3D bodies into planar line outlines, joins selected profiles, and thins point
' lists in a drafting viewport. DoSpread turns each selected Surface, Mesh or Solid on the current
' layer into a triangle mesh and rotates every triangle into mPlane. It then lays neighbouring
' triangles edge to edge and adds only the unshared edges as lines on the current layer. DoPedit
' checks the selection count, hands fixed tolerances to Pedit and then sets the CommandPedit and
' CommandSelectByPick flags. CleanSmallSegments rewrites parallel coordinate arrays in place,
' dropping points that sit too close to the point before them in XY.
#Region "Imports"
Imports System.ComponentModel
Imports System.Linq

Imports devDept.Geometry
Imports devDept.Graphics
Imports devDept.Eyeshot
Imports devDept.Eyeshot.Entities
Imports devDept.Eyeshot.Control
Imports devDept.Eyeshot.Translators

Imports ModGeneral

Imports EdgeGrinding.general
Imports EdgeGrinding.avRTL
Imports EdgeGrinding.ralnenia

Imports EdgeGrinding.solsaFen
#End Region ' Imports

Namespace DraftingViewportLayoutNameSpace
Partial Friend Class DraftingViewportLayout
    Inherits ViewportLayout

#Region "Variables"
#End Region

#Region "Methods"

#Region "SpreadLine"
    ''' <summary>
    ''' Returns True when at least one selected Surface, Mesh or Solid on the current layer was
    ''' processed. It returns False when nothing qualified or a statement failed. Selected entities
    ''' on other layers or of other types are deselected as a side effect.
    ''' </summary>
    Public Function DoSpread() As Boolean

        Dim oEntity As Entity
        Dim SpreadLayerName As String

        Dim NumProfSel As Integer

        ' SelectedNumber is only the first gate. NumProfSel is reset below and recounted over the
        ' qualifying types only, and that second count decides the result.
        NumProfSel = SelectedNumber()

        If NumProfSel < 1 Then
            DoSpread = False
            Exit Function
        End If

        Dim oPath As New devDept.Eyeshot.Entities.LinearPath(New devDept.Geometry.Point3D(-1) {})
        Dim oPathMain(0) As devDept.Eyeshot.Entities.LinearPath
        Dim oPathArr() As devDept.Eyeshot.Entities.LinearPath = Nothing
        Dim oPathUsedArr() As devDept.Eyeshot.Entities.LinearPath = Nothing
        Dim oLineArr() As devDept.Eyeshot.Entities.Line = Nothing
        Dim SegmentAlreadyDone() As Boolean
        Dim oSingleSegment As devDept.Eyeshot.Entities.Line = Nothing

        ' From here on, a failing statement ends the function, which then reports failure.
        On Error GoTo L0
        Dim oSolid As devDept.Eyeshot.Entities.Solid = Nothing

        NumProfSel = 0
        Dim bIsNoSelectedOnLayer As Boolean = False
        Dim IndexMain, IndexSec, N, i, j As Integer

        ' The loop walks a snapshot because lines are added to Entities inside it, and enumerating
        ' the live collection while adding to it would break the iteration.
        For Each oEntity In Entities.ToArray()
            oSolid = Nothing
            SpreadLayerName = GetLayerName(oEntity)
            ' Only selected entities on ModGeneral.m_CurrentLayer are candidates. Everything else,
            ' including selected entities of other types, gets its selection cleared.
            If oEntity.Selected And SpreadLayerName = ModGeneral.m_CurrentLayer Then
                If TypeOf oEntity Is devDept.Eyeshot.Entities.Surface Then
                    NumProfSel = NumProfSel + 1
                    ' Surfaces and meshes are first turned into a solid so that every accepted
                    ' type reaches the same ConvertToMesh path below.
                    oSolid = DirectCast(oEntity, Surface).ConvertToSolid(0.05, 0)
                Else
                    If TypeOf oEntity Is devDept.Eyeshot.Entities.Mesh Then
                        NumProfSel = NumProfSel + 1
                        oSolid = DirectCast(oEntity, Mesh).ConvertToSolid
                    Else
                        If TypeOf oEntity Is devDept.Eyeshot.Entities.Solid Then
                            NumProfSel = NumProfSel + 1
                            oSolid = DirectCast(oEntity, Solid)
                        Else
                            oEntity.Selected = False
                        End If
                    End If
                End If
            Else
                oEntity.Selected = False
            End If
            If Not oSolid Is Nothing Then
                Dim oMesh As devDept.Eyeshot.Entities.Mesh = oSolid.ConvertToMesh(True)
                Dim oPoint3Ds() As devDept.Geometry.Point3D

                Dim oTripla() As devDept.Geometry.IndexTriangle
                ReDim oTripla(oMesh.Triangles.Count - 1)
                oTripla = oMesh.Triangles

                ReDim oPathArr(oTripla.Count - 1)

                ' Each mesh triangle becomes a closed four-point LinearPath with its first vertex
                ' repeated. oTripla keeps the shared vertex indices that later show which
                ' triangles touch.
                For IndexMain = 0 To oTripla.Count - 1
                    ReDim oPoint3Ds(3)
                    oPoint3Ds(0) = oMesh.Vertices(oTripla(IndexMain).V1)
                    oPoint3Ds(1) = oMesh.Vertices(oTripla(IndexMain).V2)
                    oPoint3Ds(2) = oMesh.Vertices(oTripla(IndexMain).V3)
                    oPoint3Ds(3) = oMesh.Vertices(oTripla(IndexMain).V1)
                    oPathArr(IndexMain) = New devDept.Eyeshot.Entities.LinearPath(oPoint3Ds).Clone()
                Next

                Dim V1 As New devDept.Geometry.Vector3D
                Dim Ind As Int16 = 0
                Dim P1 As devDept.Geometry.Point3D = Nothing
                Dim P2 As devDept.Geometry.Point3D = Nothing
                Dim NumPointInCommon As Integer
                Dim TriangleDir As Boolean
                Dim tempi, tempj As Integer
                Dim arrIndex_I(3) As Integer
                Dim arrIndex_J(3) As Integer
                Dim arrIndexEqual_I(3) As Integer
                Dim arrIndexEqual_J(3) As Integer
                Dim K1 As Integer
                Dim TriangleAlreadyDone() As Boolean

                ReDim oPathUsedArr(oTripla.Count - 1)
                ReDim TriangleAlreadyDone(oTripla.Count - 1)

                Dim swx As Integer

                Dim p1I, p2I As Integer

                ' Each triangle is rotated into mPlane on its own, so after this loop all
                ' triangles lie in that plane but are not yet joined. The placement step below
                ' measures only their X and Y.
                For IndexMain = 0 To oTripla.Count - 1
                    Dim MyPlaneI As devDept.Geometry. _
                    Plane = Nothing
                    For p1I = 0 To 1
                        swx = p1I + 1
                        For p2I = swx To 2
                            ' Two vertices that match exactly, with no tolerance, in two of their
                            ' three coordinates form an edge parallel to a coordinate axis. The
                            ' first such edge found is used to build the triangle's plane.
                            NumPointInCommon = 0
                            If (oPathArr(IndexMain).Vertices(p1I).X = oPathArr(IndexMain).Vertices(p2I).X) Then
                                NumPointInCommon = NumPointInCommon + 1
                            End If
                            If (oPathArr(IndexMain).Vertices(p1I).Y = oPathArr(IndexMain).Vertices(p2I).Y) Then
                                NumPointInCommon = NumPointInCommon + 1
                            End If
                            If (oPathArr(IndexMain).Vertices(p1I).Z = oPathArr(IndexMain).Vertices(p2I).Z) Then
                                NumPointInCommon = NumPointInCommon + 1
                            End If
                            If (NumPointInCommon) = 2 Then
                                Dim is0 As Integer
                                ' is0 is the index of the remaining vertex: the pair 0,1 gives 2,
                                ' the pair 1,2 gives 0 and the pair 0,2 gives 1.
                                If (p1I = 0 And p2I = 1) Or (p1I = 1 And p2I = 0) Then
                                    is0 = 2
                                Else
                                    If (p1I = 1 And p2I = 2) Or (p1I = 2 And p2I = 1) Then
                                        is0 = 0
                                    Else
                                        If (p1I = 0 And p2I = 2) Or (p1I = 2 And p2I = 0) Then
                                            is0 = 1
                                        End If
                                    End If
                                End If

                                MyPlaneI = New devDept.Geometry.Plane(oPathArr(IndexMain).Vertices(p1I), oPathArr(IndexMain).Vertices(p2I), oPathArr(IndexMain).Vertices(is0))
                                Exit For
                            End If
                        Next p2I
                        If Not MyPlaneI Is Nothing Then
                            Exit For
                        End If
                    Next p1I

                    ' When no edge is axis-parallel, the plane is built from the vertices in their
                    ' stored order.
                    If MyPlaneI Is Nothing Then
                        MyPlaneI = New devDept.Geometry. _
                        Plane(oPathArr(IndexMain).Vertices(0), oPathArr(IndexMain).Vertices(1), oPathArr(IndexMain).Vertices(2))
                    End If

                    Dim oTrans2 As New devDept.Geometry.Transformation
                    oTrans2.Rotation(MyPlaneI, mPlane)
                    oPathArr(IndexMain).TransformBy(oTrans2)
                Next IndexMain

                ' Triangle 0 is placed unchanged as the seed. A main index extends the pattern
                ' only if that triangle has already been placed, and each newly placed triangle
                ' overwrites its oPathArr entry so that later neighbours attach to its placed
                ' coordinates. Triangles never reached keep TriangleAlreadyDone False and are left
                ' out of the output.
                For IndexMain = 0 To oTripla.Count - 1
                    If IndexMain = 0 Then
                        oPathUsedArr(IndexMain) = New devDept.Eyeshot.Entities.LinearPath(New devDept.Geometry.Point3D(-1) {})
                        oPathUsedArr(IndexMain) = CType(oPathArr(IndexMain).Clone(), devDept.Eyeshot.Entities.LinearPath)
                        TriangleAlreadyDone(IndexMain) = True
                    End If
                    For IndexSec = 0 To oTripla.Count - 1
                        If (IndexMain <> IndexSec) And (TriangleAlreadyDone(IndexSec) = False) And TriangleAlreadyDone(IndexMain) Then

                            TriangleDir = False
                            arrIndex_I(1) = oTripla(IndexMain).V1
                            arrIndex_I(2) = oTripla(IndexMain).V2
                            arrIndex_I(3) = oTripla(IndexMain).V3
                            arrIndex_J(1) = oTripla(IndexSec).V1
                            arrIndex_J(2) = oTripla(IndexSec).V2
                            arrIndex_J(3) = oTripla(IndexSec).V3
                            ' Triangles are compared by mesh vertex index, not by coordinates, and
                            ' the arrIndex arrays are used 1-based with slot 0 unused. Example:
                            ' main (5,8,9) and second (9,5,12) give K1 = 2, equal_I = (1,3) and
                            ' equal_J = (2,1).
                            K1 = 0
                            For tempi = 1 To 3
                                For tempj = 1 To 3
                                    If arrIndex_I(tempi) = arrIndex_J(tempj) Then
                                        K1 = K1 + 1
                                        arrIndexEqual_I(K1) = tempi
                                        arrIndexEqual_J(K1) = tempj
                                        If K1 = 2 Then
                                            Exit For
                                        End If
                                    End If
                                Next tempj
                                If K1 = 2 Then
                                    Exit For
                                End If
                            Next tempi
                            ' Only triangles that share a full edge, meaning two vertex indices,
                            ' are placed. The third entry of each triple is the one position not
                            ' listed in the first two. In the example this gives P1x=0, P2x=2,
                            ' P3x=1 and P1y=1, P2y=0, P3y=2.
                            If K1 = 2 Then
                                Dim P1x, P2x, P3x As Integer
                                P1x = arrIndexEqual_I(1) - 1
                                P2x = arrIndexEqual_I(2) - 1
                                If arrIndexEqual_I(1) = 1 And arrIndexEqual_I(2) = 2 Then
                                    arrIndexEqual_I(3) = 3
                                End If
                                If arrIndexEqual_I(1) = 2 And arrIndexEqual_I(2) = 1 Then
                                    arrIndexEqual_I(3) = 3
                                End If
                                If arrIndexEqual_I(1) = 1 And arrIndexEqual_I(2) = 3 Then
                                    arrIndexEqual_I(3) = 2
                                End If
                                If arrIndexEqual_I(1) = 3 And arrIndexEqual_I(2) = 1 Then
                                    arrIndexEqual_I(3) = 2
                                End If
                                If arrIndexEqual_I(1) = 2 And arrIndexEqual_I(2) = 3 Then
                                    arrIndexEqual_I(3) = 1
                                End If
                                If arrIndexEqual_I(1) = 3 And arrIndexEqual_I(2) = 2 Then
                                    arrIndexEqual_I(3) = 1
                                End If
                                P3x = arrIndexEqual_I(3) - 1

                                Dim P1y, P2y, P3y As Integer
                                P1y = arrIndexEqual_J(1) - 1
                                P2y = arrIndexEqual_J(2) - 1
                                If arrIndexEqual_J(1) = 1 And arrIndexEqual_J(2) = 2 Then
                                    arrIndexEqual_J(3) = 3
                                End If
                                If arrIndexEqual_J(1) = 2 And arrIndexEqual_J(2) = 1 Then
                                    arrIndexEqual_J(3) = 3
                                End If
                                If arrIndexEqual_J(1) = 1 And arrIndexEqual_J(2) = 3 Then
                                    arrIndexEqual_J(3) = 2
                                End If
                                If arrIndexEqual_J(1) = 3 And arrIndexEqual_J(2) = 1 Then
                                    arrIndexEqual_J(3) = 2
                                End If
                                If arrIndexEqual_J(1) = 2 And arrIndexEqual_J(2) = 3 Then
                                    arrIndexEqual_J(3) = 1
                                End If
                                If arrIndexEqual_J(1) = 3 And arrIndexEqual_J(2) = 2 Then
                                    arrIndexEqual_J(3) = 1
                                End If
                                P3y = arrIndexEqual_J(3) - 1
                                ' Swapping both pairs together keeps each x index paired with its
                                ' y index; it only changes which shared vertex acts as the pivot
                                ' P2. In the example (P1y<P2y) is False and (P1x<P2x) is True, so
                                ' no swap happens.
                                If (P1y < P2y) = (P1x < P2x) Then
                                    Swap(P1y, P2y)
                                    Swap(P1x, P2x)
                                End If
                                ' The new triangle keeps the second triangle's vertex order, and
                                ' its two shared slots take the main triangle's placed
                                ' coordinates. In the example, Pts(1) gets main vertex 0 and
                                ' Pts(0) gets main vertex 2.
                                Dim Pts(3) As Point3D
                                Pts(P1y) = oPathArr(IndexMain).Vertices(P1x)
                                Pts(P2y) = oPathArr(IndexMain).Vertices(P2x)
                                Dim alC As Double
                                ' alC is the inclination of the placed shared edge, measured from
                                ' the pivot P2 toward P1.
                                oMath.LineInclination(Pts(P2y).X, Pts(P2y).Y, Pts(P1y).X, Pts(P1y).Y, alC)
                                Dim MainAngle As Double
                                Dim yy As Double
                                ' MainAngle comes from the second triangle's own P1, P2 and P3 in
                                ' its rotated but unplaced coordinates. Subtracting it from alC
                                ' gives the direction from the pivot to the third vertex.
                                MainAngle = oMath.Angle3Points(oPathArr(IndexSec).Vertices(P1y).X, oPathArr(IndexSec).Vertices(P1y).Y, oPathArr(IndexSec).Vertices(P2y).X, oPathArr(IndexSec).Vertices(P2y).Y, oPathArr(IndexSec).Vertices(P3y).X, oPathArr(IndexSec).Vertices(P3y).Y)

                                MainAngle = alC - MainAngle

                                ' yy keeps the second triangle's original distance from P3 to P2,
                                ' so the placed triangle keeps that side length.
                                oMath.Distance(oPathArr(IndexSec).Vertices(P3y).X, oPathArr(IndexSec).Vertices(P3y).Y, oPathArr(IndexSec).Vertices(P2y).X, oPathArr(IndexSec).Vertices(P2y).Y, yy)
                                Pts(P3y) = New Point3D
                                oMath.PolarPoint(Pts(P2y).X, Pts(P2y).Y, yy, MainAngle, Pts(P3y).X, Pts(P3y).Y)
                                ' Pts(3) repeats Pts(0) to close the path, as with the triangles
                                ' built above.
                                Pts(3) = Pts(0)
                                oPathUsedArr(IndexSec) = New devDept.Eyeshot.Entities. _
                                    LinearPath(Pts)
                                ' Storing the placed copy back into oPathArr is what lets a later
                                ' pass use this triangle as the main one.
                                oPathArr(IndexSec) = CType(oPathUsedArr(IndexSec).Clone(), devDept.Eyeshot.Entities.LinearPath)
                                TriangleAlreadyDone(IndexSec) = True

                            End If
                        End If
                    Next IndexSec
                Next IndexMain
                ' Each placed triangle contributes three edges, so three slots per triangle bound
                ' the unique-edge list. N counts the slots in use and restarts for each solid.
                ReDim oLineArr((oTripla.Count * 3) - 1)
                ReDim SegmentAlreadyDone((oTripla.Count * 3) - 1)
                N = 0
                Dim alreadyfind As Boolean
                For IndexMain = 0 To oTripla.Count - 1
                    If TriangleAlreadyDone(IndexMain) Then
                        For i = 0 To oPathUsedArr(IndexMain).Vertices.Length - 2
                            oSingleSegment = New devDept.Eyeshot.Entities.Line(oPathUsedArr(IndexMain).Vertices(i), oPathUsedArr(IndexMain).Vertices(i + 1))
                            alreadyfind = False
                            ' An edge that is already stored, in either direction, marks the
                            ' stored copy as shared instead of being added again. A match means
                            ' oMath.FnSame3DPoint returns 1 for both endpoints.
                            For j = 1 To N
                                If (oMath.FnSame3DPoint(oSingleSegment.StartPoint.X, oSingleSegment.StartPoint.Y, oSingleSegment.StartPoint.Z, oLineArr(j - 1).StartPoint.X, oLineArr(j - 1).StartPoint.Y, oLineArr(j - 1).StartPoint.Z) = 1) And (oMath.FnSame3DPoint(oSingleSegment.EndPoint.X, oSingleSegment.EndPoint.Y, oSingleSegment.EndPoint.Z, oLineArr(j - 1).EndPoint.X, oLineArr(j - 1).EndPoint.Y, oLineArr(j - 1).EndPoint.Z) = 1) Then
                                    alreadyfind = True
                                    SegmentAlreadyDone(j - 1) = True
                                    Exit For
                                End If
                                If (oMath.FnSame3DPoint(oSingleSegment.EndPoint.X, oSingleSegment.EndPoint.Y, oSingleSegment.EndPoint.Z, oLineArr(j - 1).StartPoint.X, oLineArr(j - 1).StartPoint.Y, oLineArr(j - 1).StartPoint.Z) = 1) And (oMath.FnSame3DPoint(oSingleSegment.StartPoint.X, oSingleSegment.StartPoint.Y, oSingleSegment.StartPoint.Z, oLineArr(j - 1).EndPoint.X, oLineArr(j - 1).EndPoint.Y, oLineArr(j - 1).EndPoint.Z) = 1) Then
                                    alreadyfind = True
                                    SegmentAlreadyDone(j - 1) = True
                                    Exit For
                                End If
                            Next j
                            If alreadyfind = False Then
                                N = N + 1
                                oLineArr(N - 1) = oSingleSegment
                            End If
                        Next i
                    End If
                Next

                ' Only edges that were never matched a second time, that is edges used by a single
                ' placed triangle, are added. The output is therefore the outline of the unfolded
                ' pattern without the inner shared edges.
                For IndexMain = 0 To N - 1
                    If SegmentAlreadyDone(IndexMain) = False Then
                        ' bIsNoSelectedOnLayer is declared outside the entity loop, so PushUndo
                        ' runs and bIsChanged is set once per call. This happens just before the
                        ' first line is added, even when several solids are spread.
                        If Not bIsNoSelectedOnLayer Then
                            PushUndo()
                            bIsChanged = True

                            bIsNoSelectedOnLayer = True
                        End If
                        MyBase.Entities.Add(oLineArr(IndexMain), ModGeneral.m_CurrentLayer, ModGeneral.m_CurrentColor)
                    End If
                Next

            End If
        Next oEntity

        ' NumProfSel here counts only the qualifying selected entities, not the SelectedNumber
        ' value.
        DoSpread = (NumProfSel > 0)
        Exit Function
' Reached on any runtime error after On Error GoTo. Lines already added stay in the layout.
L0:
        ShowErrorMessage(Err.Description, "Function DoSpread", "DraftingViewportLayout.vb")
        DoSpread = False

    End Function
#End Region 'SpreadLine

    ''' <summary>
    ''' Needs at least two selected entities. It returns Pedit's result, using an arc tolerance of
    ''' 100 and a line tolerance of 0.01, and sets CommandPedit and CommandSelectByPick after the
    ''' call whatever Pedit returns.
    ''' </summary>
    Public Function DoPedit(bSelectResult As Boolean, bOnlyClosed As Boolean) As Boolean

        On Error GoTo L0
        Dim anArcTol As Double
        Dim aaLineTol As Double
        Dim NumProfSel As Integer
        NumProfSel = SelectedNumber()

        If NumProfSel <= 1 Then
            DoPedit = False
            Exit Function
        End If

        anArcTol = 100
        aaLineTol = 0.01
        DoPedit = Pedit(anArcTol, aaLineTol, bSelectResult, bOnlyClosed)

        CommandPedit = True
        CommandSelectByPick = True
        Exit Function
' Resume Next continues after the failing statement. An error inside Pedit therefore leaves the
' result False while the command flags are still set.
L0:
        ShowErrorMessage(Err.Description, "Function DoPedit", "DraftingViewportLayout.vb")
        Resume Next

    End Function

    ''' <summary>
    ''' Treats the three arrays as 1-based parallel point lists with slot 0 unused. Only X and Y
    ''' enter the distance test, and Z travels with each kept point. Returns True when the arrays
    ''' were left unchanged or were rewritten, and False when no point survived.
    ''' </summary>
    Private Function CleanSmallSegments(ByRef xResV() As Double, ByRef yResV() As Double, ByRef zResV() As Double, ByVal MinSegmentLength As Double) As Boolean

        On Error GoTo L0
        Dim i, j As Integer
        Dim NumPunti As Integer
        Dim xResV1(), yResV1(), zResV1() As Double
        Dim PointAbused() As Boolean
        Dim IsBiggerDistance As Double

        ' NumPunti is used as the last point index.
        NumPunti = UboundDblX(xResV)
        ' A minimum length of zero, or at most one point, leaves the arrays unchanged.
        If (MinSegmentLength = 0) Or (NumPunti <= 1) Then
            CleanSmallSegments = True
            Exit Function
        End If

        ReDim PointAbused(NumPunti)
        ReDim xResV1(NumPunti)
        ReDim yResV1(NumPunti)
        ReDim zResV1(NumPunti)

        ' Points 1 and 2 are never dropped, because the loop starts at 2 and only ever marks i +
        ' 1. When the gap from point i to i + 1 is below the minimum, point i + 1 is dropped and
        ' point i takes its X and Y but keeps its own Z. The dropped point is skipped as a start,
        ' so the next test begins at i + 2. Example: X values 0, 10, 10.3, 20 with minimum 1 drop
        ' point 3, move point 2 to 10.3 and leave 0, 10.3, 20.
        For i = 2 To NumPunti - 1
            If Not PointAbused(i) Then
                oMath.Distance(xResV(i), yResV(i), xResV(i + 1), yResV(i + 1), IsBiggerDistance)
                If IsBiggerDistance < MinSegmentLength Then
                    PointAbused(i + 1) = True
                    xResV(i) = xResV(i + 1)
                    yResV(i) = yResV(i + 1)
                End If
            End If
        Next i
        ' Kept points are packed into the new arrays from index 1 upward. The arrays are then
        ' trimmed to j before they replace the caller's arrays.
        j = 0
        For i = 1 To NumPunti
            If Not PointAbused(i) Then
                j = j + 1
                xResV1(j) = xResV(i)
                yResV1(j) = yResV(i)
                zResV1(j) = zResV(i)
            End If
        Next i
        If j > 0 Then
            ReDim Preserve xResV1(j)
            ReDim Preserve yResV1(j)
            ReDim Preserve zResV1(j)
            xResV = xResV1
            yResV = yResV1
            zResV = zResV1
            CleanSmallSegments = True
            Exit Function
        End If
        CleanSmallSegments = False
        Exit Function
' Resume Next continues after the failing statement, so a failure during the passes can still
' reach the copy-back and a True result.
L0:
        ShowErrorMessage(Err.Description, "Function CleanSmallSegments", "DraftingViewportLayout.vb")
        Resume Next
    End Function

#End Region ' Methods
End Class
End Namespace
