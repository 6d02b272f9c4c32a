' Selection-editing routines that work on SelSet references, each a type string plus an index into
' the matching array of a Geometry. They draw a highlighted selection, collect intersection points
' between selected entities, move or copy entities, and trim (relimit) them. RelimitGroup drives
' the trimming: it builds a temporary line, uses GeoIntersect and GeoSelEndPoints to choose which
' end of each selected entity to cut, and passes the result to RelimitSelection, which dispatches
' by type. Because a SelSet holds only a type and an index, any step that adds, removes or
' converts entities must adjust the indices in other SelSets. Each routine traps its own errors
' instead of raising them to the caller.
Option Explicit On
Imports System.Math
Imports System.Windows.Forms
Imports System.Drawing
Imports VB = Microsoft.VisualBasic

Partial Friend Class cGeometry
    ''' <summary>
    ''' Fixed colour used by ShowSelection for inserts, whatever colour the caller asks for.
    ''' </summary>
    Const vbPink As Integer = &H7F7FFF

    ''' <summary>
    ''' Trims each entity in MySel against tSel, using MPt as the pick point. A temporary line runs
    ''' from MPt to each end of the entity. An end counts when that line crosses tSel at a blue
    ''' point. With one such end, that end is trimmed. With two, the end nearer MPt is trimmed. With
    ''' none, or more than two, the entity is left alone. tSel and later MySel entries are ByRef so
    ''' their indices can be corrected as entities change.
    ''' </summary>
    Private Sub RelimitGroup(ByRef MyGeo As Geometry, ByRef MySel() As SelSet, ByRef tSel As SelSet, ByRef MPt As CadPoint)
        On Error GoTo EarlyExit
        Dim i As Short, j As Short, k As Short, l As Short, m As Short
        Dim SelPts() As CadPoint = Nothing
        Dim tPts() As CadPoint
        Dim GeoBnd() As CadPoint
        Dim tSelBnd As SelSet
        Dim tIntersect() As CadPoint
        Dim EndNum As Short
        Dim Ends() As Short
        Dim PlNum As Short
        Dim EndPt As Short

        'Create a line from the next MySel end to the relimitpoint

        Dim ptNum As Short = UBound(MyGeo.Lines) + 1

        ' The temporary line is appended so it can be used through an ordinary SelSet (tSelBnd).
        ' Only P1 is fixed here; P2 is reset for every end tested.
        ReDim Preserve MyGeo.Lines(ptNum)
        MyGeo.Lines(ptNum).P1 = MPt
        tSelBnd.Type = "Line"
        tSelBnd.Index = ptNum

        'Intersect the new line with each line in MySel other than tSel
        'If it intersects then relimit the MySel to the intersection closest
        'to the relimit point

        For i = 0 To UBound(MySel)
            'Next find the intersection of each MySel line with the
            'primary line to relimit. Then find the intersections of
            'the two other lines that exist at the intersection
            'If the intersection is closer to the first line. Relimt
            SelPts = Nothing
            ' GeoIntersect returns the upper index of the points it found, or a negative value
            ' when there are none. Entities that never meet tSel are skipped.
            If GeoIntersect(MyGeo, MySel(i), tSel, SelPts) >= 0 Then

                'Next make a line from each end of MySel(i) to MPt

                tPts = Nothing
                ' tPts receives the end points of MySel(i). Its index j is the end number later
                ' passed to RelimitSelection.
                GeoSelEndPoints(MyGeo, MySel(i), tPts)

                'Now intersect each of these ends with the tSelBnd and see which way converges most
                Dim tIntersects As Short = 0
                ' tElem lists, in test order, the end numbers whose line from MPt meets tSel at a
                ' blue point. tIntersects counts them.
                Dim tElem() As Short = Nothing

                EndNum = UBound(tPts)
                For j = 0 To EndNum
                    MyGeo.Lines(ptNum).P2 = tPts(j)
                    GeoBnd = Nothing
                    If GeoIntersect(MyGeo, tSelBnd, tSel, GeoBnd) >= 0 Then
                        Dim Upper As Short = UBound(GeoBnd)
                        For k = 0 To Upper
                            ' Exit For records each end at most once, even if several blue points
                            ' lie on the same crossing.
                            If GeoBnd(k).Layer.Color = ColorTranslator.ToOle(Color.Blue) Then
                                ReDim Preserve tElem(tIntersects)
                                tElem(tIntersects) = j
                                tIntersects += 1

                                Exit For

                            End If
                        Next k
                    End If
                Next j

                ' EndPt defaults to 0, so the first intersection point is used when none has the
                ' colour searched for below.
                EndPt = 0
                If tIntersects = 1 Then

                    ' The scan picks the last blue intersection between MySel(i) and tSel as the
                    ' point to trim to.
                    PlNum = UBound(SelPts)
                    For j = 0 To PlNum
                        If SelPts(j).Layer.Color = ColorTranslator.ToOle(Color.Blue) Then
                            EndPt = j
                        End If
                    Next j

                    ' When a spline is relimited, it becomes a polyline. Spline indices above
                    ' MySel(i).Index are decremented in tSel and in the later selections, so they
                    ' still name the same splines after the spline array loses one entry.
                    If MySel(i).Type = "Spline" Then
                        If tSel.Type = "Spline" And MySel(i).Index < tSel.Index Then
                            tSel.Index = tSel.Index - 1
                        End If
                        For j = i + 1 To UBound(MySel)
                            If MySel(j).Type = "Spline" And MySel(i).Index < MySel(j).Index Then
                                MySel(j).Index = MySel(j).Index - 1
                            End If
                        Next j
                    End If
                    ' The same index correction is applied to polylines, but only when the kept
                    ' end number is 0.
                    If tElem(0) = 0 And MySel(i).Type = "PolyLine" Then
                        If tSel.Type = "PolyLine" And MySel(i).Index < tSel.Index Then
                            tSel.Index = tSel.Index - 1
                        End If
                        For j = i + 1 To UBound(MySel)
                            If tElem(0) = 0 And MySel(j).Type = "PolyLine" And MySel(i).Index < MySel(j).Index Then
                                MySel(j).Index = MySel(j).Index - 1
                            End If
                        Next j
                    End If
                    ' tElem(0) is the only qualifying end, and SelPts(EndPt) is the new end
                    ' position. MySel(i) may come back retyped as a PolyLine.
                    RelimitSelection(MyGeo, MySel(i), tElem(0), SelPts(EndPt))

                ElseIf tIntersects = 2 Then

                    ' The end nearer the pick point is trimmed. For example, with distances of 3
                    ' to tPts(tElem(0)) and 5 to tPts(tElem(1)), EndNum is tElem(0). On a tie,
                    ' tElem(1) is used. EndNum is reused here as a plain end index.
                    If PtLen(MPt, tPts(tElem(0))) < PtLen(MPt, tPts(tElem(1))) Then
                        EndNum = tElem(0)
                    Else
                        EndNum = tElem(1)
                    End If

                    ' The trim point depends on tSel's type. Red points are used for line-like
                    ' boundaries and yellow points for arc and ellipse boundaries. Lime points are
                    ' also accepted when the trimmed entity is itself an Arc or Ellipse. In every
                    ' case the last match wins.
                    PlNum = UBound(SelPts)
                    For j = 0 To PlNum
                        Select Case tSel.Type
                            Case "Line", "Spline", "PolyLine"
                                If SelPts(j).Layer.Color = ColorTranslator.ToOle(Color.Red) Then
                                    EndPt = j
                                End If
                            Case "Arc", "Ellipse"
                                If SelPts(j).Layer.Color = ColorTranslator.ToOle(Color.Yellow) Then
                                    EndPt = j
                                End If
                                'Check for yellow or lime point and center point of arcs and ellipses
                                If (SelPts(j).Layer.Color = ColorTranslator.ToOle(Color.Yellow) Or SelPts(j).Layer.Color = ColorTranslator.ToOle(Color.Lime)) And (MySel(i).Type = "Arc" Or MySel(i).Type = "Ellipse") Then
                                    EndPt = j
                                End If
                        End Select
                    Next j

                    ' Only the spline index correction is applied in this branch. Polyline indices
                    ' are not adjusted.
                    If MySel(i).Type = "Spline" Then
                        If tSel.Type = "Spline" And MySel(i).Index < tSel.Index Then
                            tSel.Index = tSel.Index - 1
                        End If
                        For j = i + 1 To UBound(MySel)
                            If MySel(j).Type = "Spline" And MySel(i).Index < MySel(j).Index Then
                                MySel(j).Index = MySel(j).Index - 1
                            End If
                        Next j
                    End If
                    ' This call trims MySel(i) at end EndNum to SelPts(EndPt). After the loop, the
                    ' temporary line at ptNum is removed.
                    RelimitSelection(MyGeo, MySel(i), EndNum, SelPts(EndPt))

                End If
            End If
        Next i

        'Next delete the extra line
        RemoveGeo(MyGeo, "Line", ptNum)
        Exit Sub
' Errors are never passed to the caller: the statement after the failing one runs.
EarlyExit:
        Resume Next

    End Sub

    ''' <summary>
    ''' Highlights one selection from MyGeo(GNum) on Canvas by drawing its entity in MyColor, then
    ''' drawing its edit points on top. The full MyGeo array is passed only for inserts.
    ''' </summary>
    Private Sub ShowSelection(ByRef Canvas As PictureBox, ByRef MyGeo() As Geometry, ByRef GNum As Short, ByRef MySel As SelSet, ByRef MyColor As Integer)
        On Error GoTo EarlyExit
        Dim i As Short

        Dim EdPts() As CadPoint = Nothing

        ' The SelSet type chooses both the Geometry array and the draw routine. An unknown type
        ' draws no entity, but its edit points are still requested.
        Select Case MySel.Type
            Case "Point"
                DrawCadPoint(Canvas, MyGeo(GNum).Points(MySel.Index), 13, MyColor, 0)
            Case "Line"
                DrawCadLine(Canvas, MyGeo(GNum).Lines(MySel.Index), 13, MyColor, 0)
            Case "Arc"
                DrawCadArc(Canvas, MyGeo(GNum).Arcs(MySel.Index), 13, MyColor, 0)
            Case "Ellipse"
                DrawCadEllipse(Canvas, MyGeo(GNum).Ellipses(MySel.Index), 13, MyColor, 0)
            Case "Spline"
                DrawCadSpline(Canvas, MyGeo(GNum).Splines(MySel.Index), 13, MyColor, 0)
            Case "PolyLine"
                DrawCadPolyLine(Canvas, MyGeo(GNum).PolyLines(MySel.Index), 13, MyColor, 0)
            Case "Text"
                DrawCadText(Canvas, MyGeo(GNum).Text(MySel.Index), 13, MyColor)
            Case "Face"
                DrawCadFace(Canvas, MyGeo(GNum).Faces(MySel.Index), 13, MyColor, 0)
            Case "Insert"
                ' Inserts ignore MyColor and are always drawn in vbPink.
                DrawCadInsert(Canvas, MyGeo(GNum).Inserts(MySel.Index), MyGeo, 13, vbPink, 0)
        End Select

        'Add individual points if they exist
        GeoSelEditPoints(MyGeo(GNum), MySel, EdPts)

        ' Edit points are drawn with colour -1 instead of MyColor, so they look different from the
        ' highlighted entity.
        For i = 0 To UBound(EdPts)
            DrawCadPoint(Canvas, EdPts(i), 13, -1, 0)
        Next i
        Exit Sub
EarlyExit:
        Resume Next

    End Sub

    ''' <summary>
    ''' Appends to tPoints every intersection between each unordered pair of selected entities. For
    ''' example, three selections give the pairs (0,1), (0,2) and (1,2). When Real is True, only
    ''' points with a blue layer colour are kept. If nothing is appended, tPoints is left as the
    ''' caller passed it.
    ''' </summary>
    Private Sub SelectionIntersect(ByRef MyGeo As Geometry, ByRef MySel() As SelSet, ByRef tPoints() As CadPoint, Optional ByRef Real As Boolean = False)
        Dim CutCnt As Short
        On Error GoTo ErrorExit
        Dim i As Short
        Dim k As Short
        Dim p As Short
        Dim tTops() As CadPoint = Nothing

        ' This handler replaces ErrorExit, so any error in the loops ends the sub quietly and
        ' keeps the points gathered so far.
        On Error GoTo OtherExit

        ' tTops is reused for every pair. Each inner loop reads only up to the upper index that
        ' GeoIntersect returns for that pair, so a negative return adds nothing.
        For i = 0 To UBound(MySel)
            For k = i + 1 To UBound(MySel)
                'Need to allow function to retrun virtual intersection points
                'So need to allow user to input Z plane
                For p = 0 To GeoIntersect(MyGeo, MySel(i), MySel(k), tTops)
                    'Only put into the array if one is on a virtual plane

                    If Real Then
                        If tTops(p).Layer.Color <> ColorTranslator.ToOle(Color.Blue) Then
                            'If Real = False then the point is always added
                            Continue For
                        End If
                    End If

                    ' CutCnt starts at 0, so results overwrite tPoints from index 0 upward. Each
                    ' ReDim Preserve sets the array length to CutCnt + 1.
                    ReDim Preserve tPoints(CutCnt)
                    tPoints(CutCnt) = tTops(p)
                    CutCnt += 1
                Next p
            Next k

        Next i
OtherExit:
        Exit Sub
ErrorExit:
        ShowErrorMessage(Err.Description, "Sub SelectionIntersect", "cGeometry.vb")
        Resume Next
    End Sub

    ''' <summary>
    ''' Moves every selected entity by dX, dY. When Copy is True, the moved entity is appended to
    ''' its array and the original stays where it was. When Copy is False, the entity is replaced in
    ''' place. Afterwards each SelSet points at the moved entity.
    ''' </summary>
    Private Sub MoveSelection(ByRef MyGeo As Geometry, ByRef MySel() As SelSet, ByRef dX As Double, ByRef dY As Double, ByRef Copy As Boolean)
        On Error GoTo OtherExit
        ' This handler replaces OtherExit. Errors are reported and execution continues. A normal
        ' finish falls through to OtherExit, which writes Err.Description to the console and
        ' exits.
        On Error GoTo ErrorExit
        Dim i As Short
        Dim j As Short
        Dim k As Short

        ' j is the source index and k is the target index. k stays equal to j unless a copy slot
        ' is appended. For example, with Lines(0 To 4) and a Line selection at index 2 under Copy,
        ' k becomes 5 and Lines(5) holds the moved copy. A type string not listed below keeps its
        ' index.
        For i = 0 To UBound(MySel)
            j = MySel(i).Index
            k = j
            Select Case MySel(i).Type
                Case "Point"
                    If Copy Then
                        k = UBound(MyGeo.Points) + 1
                        ReDim Preserve MyGeo.Points(k)
                    End If
                    MyGeo.Points(k) = MovePoint(MyGeo.Points(j), dX, dY)
                Case "Line"
                    If Copy Then
                        k = UBound(MyGeo.Lines) + 1
                        ReDim Preserve MyGeo.Lines(k)
                    End If
                    MyGeo.Lines(k) = MoveLine(MyGeo.Lines(j), dX, dY)
                Case "Arc"
                    If Copy Then
                        k = UBound(MyGeo.Arcs) + 1
                        ReDim Preserve MyGeo.Arcs(k)
                    End If
                    MyGeo.Arcs(k) = MoveArc(MyGeo.Arcs(j), dX, dY)
                Case "Ellipse"
                    If Copy Then
                        k = UBound(MyGeo.Ellipses) + 1
                        ReDim Preserve MyGeo.Ellipses(k)
                    End If
                    MyGeo.Ellipses(k) = MoveEllipse(MyGeo.Ellipses(j), dX, dY)
                Case "Spline"
                    If Copy Then
                        k = UBound(MyGeo.Splines) + 1
                        ReDim Preserve MyGeo.Splines(k)
                    End If
                    MyGeo.Splines(k) = MoveSpline(MyGeo.Splines(j), dX, dY)
                Case "PolyLine"
                    If Copy Then
                        k = UBound(MyGeo.PolyLines) + 1
                        ReDim Preserve MyGeo.PolyLines(k)
                    End If
                    MyGeo.PolyLines(k) = MovePolyLine(MyGeo.PolyLines(j), dX, dY)
                Case "Text"
                    If Copy Then
                        k = UBound(MyGeo.Text) + 1
                        ReDim Preserve MyGeo.Text(k)
                    End If
                    MyGeo.Text(k) = MoveText(MyGeo.Text(j), dX, dY)
                Case "Insert"
                    If Copy Then
                        k = UBound(MyGeo.Inserts) + 1
                        ReDim Preserve MyGeo.Inserts(k)
                    End If
                    MyGeo.Inserts(k) = MoveInsert(MyGeo.Inserts(j), dX, dY)
                Case "Face"
                    If Copy Then
                        k = UBound(MyGeo.Faces) + 1
                        ReDim Preserve MyGeo.Faces(k)
                    End If
                    MyGeo.Faces(k) = MoveFace(MyGeo.Faces(j), dX, dY)
            End Select

            'Reset SelSet index to new item
            MySel(i).Index = k
        Next i
OtherExit:
        Console.WriteLine(Err.Description)
        Exit Sub
ErrorExit:
        ShowErrorMessage(Err.Description, "Sub MoveSelection", "cGeometry.vb")
        Resume Next
    End Sub
    ''' <summary>
    ''' Trims one selected entity at end EndNum to MPt, dispatching on the selection type. Point,
    ''' Text, Insert and Face selections are left unchanged. rSel is ByRef because a spline
    ''' selection is rewritten.
    ''' </summary>
    Private Sub RelimitSelection(ByRef MyGeo As Geometry, ByRef rSel As SelSet, ByRef EndNum As Short, ByRef MPt As CadPoint)
        On Error GoTo ErrorExit
        Select Case rSel.Type
            Case "Line"
                RelimitLine(MyGeo, rSel.Index, EndNum, MPt)
            Case "Arc"
                RelimitArc(MyGeo, rSel.Index, EndNum, MPt)
            Case "Ellipse"
                RelimitEllipse(MyGeo, rSel.Index, EndNum, MPt)
            Case "Spline"
                'Make the PolyLine out of the spline then grind as a polyline
                RelimitSpline(MyGeo, rSel.Index, EndNum, MPt)
                ' After RelimitSpline, the selection is retyped to PolyLine and pointed at the
                ' last polyline. This relies on RelimitSpline appending its polyline at the end of
                ' MyGeo.PolyLines.
                rSel.Type = "PolyLine"
                rSel.Index = UBound(MyGeo.PolyLines)
            Case "PolyLine"
                RelimitPolyLine(MyGeo, rSel.Index, EndNum, MPt)
        End Select

        Exit Sub
ErrorExit:
        ShowErrorMessage(Err.Description, "Sub RelimitSelection", "cGeometry.vb")
        Resume Next
    End Sub

End Class
