' Provides plane-geometry helpers for polygons given either as 1-based parallel Double arrays or
' as a packed string of 16-character records, each holding x then y written with MKD and read back
' with CVD. The main paths are a horizontal-ray point-in-polygon test, outcode line clipping
' against a rectangle (PsaCodes classifies endpoints, PsaMake moves them, PsalidisiLine loops the
' two, LineInBox and ClipLine wrap them), shoelace centroid and area, perimeter, and self-crossing
' checks. Every routine traps errors, reports them through ShowErrorMessage and resumes at the
' next statement, so a failed step leaves later results built from whatever values were already
' set.
Imports EdgeGrinding.solsaFen
Imports System
Imports System.Math
Imports System.Runtime.InteropServices


Namespace solsaFen
Partial Public Class cCyrazoMath

    REM ***** Sub and Functions ******

    Private Function PointInVertexArr(ByRef x As Double, ByRef y As Double, ByRef xV() As Double, ByRef yV() As Double, ByRef xMin As Double, ByRef yMin As Double, ByRef xMax As Double, ByRef yMax As Double) As Boolean
        'check if point (x,y) is in the vertex
        On Error GoTo err_
        ' Omokia(side, n, k) holds the ray crossings: side 1 holds crossings left of the point
        ' (counted by klab), side 2 those right of it (counted by firstkoumi), and k = 1 and 2
        ' hold x and y.
        Dim vertexes As Integer, row As Short, col As Integer, x1 As Double, y1 As Double, tomesns As Short, x2 As Double, y2 As Double, klab As Short, okumzo As Short, xa As Double, ya As Double, tomi As Short
        Dim xb As Double, yb As Double, columns As Short, sa1 As Short, lastline As Short, xMin1 As Double, yMin1 As Double, xMax1 As Double, yMax1 As Double, firstkoumi As Short
        Dim close1 As Short, close2 As Short, cx As Short, okoum As Short, Omokia(,,) As Double, j1 As Short, xc As Double, yc As Double, YesNoLine As Short, inLine As Boolean = False
        Dim okin As Short = 0, retmark As Short

        ' Arrays are read from index 1, and UboundDblX gives 0 for an unallocated array, so fewer
        ' than two vertices returns False.
        vertexes = UboundDblX(xV)
        If vertexes <= 1 Then Exit Function

        ' A last vertex that repeats the first is dropped, so the wrap-around edge below does not
        ' become a zero-length edge.
        If xV(1) = xV(vertexes) And yV(1) = yV(vertexes) Then vertexes = vertexes - 1
        If vertexes <= 1 Then Exit Function
        ' A flat bounding box, or a point that CheckOutMinMax places outside the given box,
        ' returns the default False without scanning edges.
        If xMin = xMax Or yMin = yMax Then Exit Function
        If CheckOutMinMax(x, y, xMin, yMin, xMax, yMax) Then Exit Function

        ' The test ray is a horizontal segment through the point that runs 10 units past the given
        ' x bounds on both sides; crossings are later split by which side of x they fall on.
        xa = xMin - 10 : ya = y : xb = xMax + 10 : yb = y
        ' okumzo = 1 sends both the nextend1 and done1 paths on to finish, which turns okin into
        ' the result.
        okumzo = 1
        GoTo scan
finish:
        If okin = 1 Then PointInVertexArr = True : Exit Function
        PointInVertexArr = False : Exit Function
scan:
        ' Omokia gets one slot per edge on each side, because each edge stores at most one
        ' crossing.
        klab = 0 : firstkoumi = 0 : columns = 1 : row = 2 : ReDim Omokia(2, vertexes, 2)

        ' Each edge runs from vertex col to col + 1, and the last vertex wraps back to vertex 1.
        For col = 1 To vertexes
            x1 = xV(col)
            y1 = yV(col)
            If col <> vertexes Then
                x2 = xV(col + 1)
                y2 = yV(col + 1)
            Else
                x2 = xV(1)
                y2 = yV(1)
            End If

            ' A point lying on a vertical or horizontal edge, or on a vertex, counts as inside and
            ' returns True at once. FnZero returning 1 is used here as the equality test.
            If FnZero(x1 - x2) = 1 Then
                If FnZero(x1 - x) = 1 And FnZero(x2 - x) = 1 And pBetween(y, y1, y2) Then
                    PointInVertexArr = True
                    Exit Function
                End If
            End If
            If FnZero(y1 - y2) = 1 Then
                If FnZero(y1 - y) = 1 And FnZero(y2 - y) = 1 And pBetween(x, x1, x2) Then
                    PointInVertexArr = True
                    Exit Function
                End If
            End If

            If FnSamePoint(x, y, x1, y1) = 1 Or FnSamePoint(x, y, x2, y2) = 1 Then
                PointInVertexArr = True
                Exit Function
            End If

            ' A crossing is recorded only when CheckIntersec sets sa1 to 1 and InterSectLines
            ' reports YesNoLine = 2 with the crossing in xc, yc.
            CheckIntersec(x1, y1, x2, y2, xa, ya, xb, yb, sa1)
            If sa1 = 1 Then
                InterSectLines(x1, y1, x2, y2, xa, ya, xb, yb, xc, yc, YesNoLine)
                If YesNoLine = 2 Then
                    ' A crossing with xc equal to x goes to the left side; the boundary checks
                    ' above have already returned for a point on an edge.
                    If xc > x Then
                        ' CheckIfSame updates the side's count through tomi, and lastline counts
                        ' crossings stored on both sides. xMin1..yMax1 is the box of those
                        ' crossings.
                        tomi = firstkoumi : okoum = row : Call CheckIfSame(tomi, xc, yc, x1, y1, x2, y2, Omokia, cx, okoum, lastline, xMin1, yMin1, xMax1, yMax1) : firstkoumi = tomi
                    Else
                        tomi = klab : okoum = columns : Call CheckIfSame(tomi, xc, yc, x1, y1, x2, y2, Omokia, cx, okoum, lastline, xMin1, yMin1, xMax1, yMax1) : klab = tomi
                    End If
                End If
            End If

        Next
        ' The right side is checked first. Example: for the square (0,0),(4,0),(4,4),(0,4) and the
        ' point (1,2), the right side holds (4,2) and the left holds (0,2), so both counts are 1.
        tomi = firstkoumi : okoum = row : tomesns = 4
        GoTo checkTomi
afterRight:
        close1 = okin
        ' An even right-side count skips the left side; nextend1 then reaches finish with okin =
        ' 0, which gives False.
        If okin = 0 Then GoTo nextend1
        tomi = klab : okoum = columns : tomesns = 5
        GoTo checkTomi
afterLeft:
        close2 = okin
        okin = 0
        ' The point is inside only when both sides have an odd count that passed the yMin/yMax
        ' filter in checkTomi.
        If close1 = 1 And close2 = 1 Then okin = 1
        If okin = 1 Then
            ' With more than one stored crossing, the point must also pass CheckOutMinMax against
            ' the box of the crossings. In the square example that box runs from (0,2) to (4,2).
            If lastline > 1 Then
                If CheckOutMinMax(x, y, xMin1, yMin1, xMax1, yMax1) Then okin = 0
            End If
        End If
        ' retmark = 6 makes nextend1 erase Omokia and then go through done1 to finish.
        retmark = 6
        GoTo nextend1
done1:
        If okumzo = 1 Then GoTo finish
nextend1:
        Erase Omokia
        If retmark = 6 Then GoTo done1
        If okumzo = 1 Then GoTo finish
' Shared check for one side of the ray. tomesns tells it where to return: 4 goes to afterRight, 5
' to afterLeft. It leaves okin = 0 when the side's count is even, or when it is odd and every stored
' crossing has y equal to yMin or yMax. When the count is even, or 1 in that case, it goes straight
' to the False exit.
checkTomi:
        okin = 0
        If tomi Mod 2 = 0 Then GoTo nextend1
        If tomi Then
            If tomi Mod 2 = 1 Then
                If Omokia(okoum, 1, 2) = yMax Or Omokia(okoum, 1, 2) = yMin Then
                    If tomi = 1 Then GoTo nextend1
                    ' Example: tomi = 3 with every stored y equal to yMax keeps okin = 0, so that
                    ' side fails. If any of the three differs, control falls to nextend and okin
                    ' becomes 1.
                    For j1 = 2 To tomi
                        If Omokia(okoum, j1, 2) <> yMax And Omokia(okoum, j1, 2) <> yMin Then GoTo nextend
                    Next j1
                    Select Case tomesns
                        Case 4
                            GoTo afterRight
                        Case 5
                            GoTo afterLeft
                    End Select
                End If
            End If
        End If
nextend:
        okin = 1
        Select Case tomesns
            Case 4
                GoTo afterRight
            Case 5
                GoTo afterLeft
        End Select
        Exit Function
err_:
        ' Resume Next continues after the failing statement, so the scan goes on with whatever
        ' values it already has.
        ShowErrorMessage(Err.Description, "Function PointInVertexArr", "cMath.vb")
        Resume Next
    End Function

    ''' <summary>
    ''' Appends (xn, yn) to slab now1 of tomes, except when the ray passes through an edge end
    ''' already stored on that side. This way a vertex shared by two consecutive edges is counted
    ''' once. Example: if the ray hits vertex (4,2), the first edge stores it and the next edge
    ''' finds it and returns without counting.
    ''' </summary>
    Private Sub CheckIfSame(ByRef coun As Short, ByRef xn As Double, ByRef yn As Double, ByRef xa1 As Double, ByRef ya1 As Double,
    ByRef xa2 As Double, ByRef ya2 As Double, ByRef tomes(,,) As Double, ByRef j As Short, ByRef now1 As Short, ByRef first As Short,
                            ByRef xMinTomi As Double, ByRef yMinTomi As Double, ByRef xMaxTomi As Double, ByRef yMaxTomi As Double)

        'check if (xn,yn) exists in this line and if exists do not store it else add it
        'not need to initialize mins and maxs returned here
        On Error GoTo err_
        ' The first crossing on a side is always stored, because the duplicate search runs only
        ' when coun is nonzero.
        If coun Then
            If (FnSamePoint(xn, yn, xa1, ya1) = 1) Or (FnSamePoint(xn, yn, xa2, ya2) = 1) Then
                ' The search goes from the newest entry back and reuses the caller's j as its loop
                ' variable.
                For j = coun To 1 Step -1
                    If FnSamePoint(xn, yn, tomes(now1, j, 1), tomes(now1, j, 2)) = 1 Then Exit Sub
                Next
            End If
        End If
        coun = coun + 1
        tomes(now1, coun, 1) = xn
        tomes(now1, coun, 2) = yn
        ' first is shared by both sides and counts only stored crossings. At 1 it starts the
        ' crossing box, and after that FindMaxMinXY widens it.
        first = first + 1
        If first = 1 Then
            xMinTomi = xn : xMaxTomi = xn : yMinTomi = yn : yMaxTomi = yn
        Else
            Call FindMaxMinXY(xn, yn, xMaxTomi, xMinTomi, yMaxTomi, yMinTomi)
        End If
        Exit Sub
err_:
        ShowErrorMessage(Err.Description, "Sub CheckIfSame", "cMath.vb")
        Resume Next
    End Sub

    ''' <summary>
    ''' Builds the bounding box of the packed vertex string, then lets PointInVertex set okin for
    ''' the point.
    ''' </summary>
    Private Sub CheckIfPointInPolygon(ByRef x As Double, ByRef y As Double, ByRef VertexSel As String, ByRef okin As Short)
        Dim xMin As Double, yMin As Double, xMax As Double, yMax As Double

        On Error GoTo err_
        Call FindVertexMinMax(VertexSel, xMin, yMin, xMax, yMax)
        PointInVertex(x, y, VertexSel, xMin, yMin, xMax, yMax, okin)
        Exit Sub
err_:
        ShowErrorMessage(Err.Description, "Sub CheckIfPointInPolygon", "cMath.vb")
        Resume Next
    End Sub

    Private Sub PsaCodes(ByRef mnx As Double, ByRef mny As Double, ByRef mxx As Double, ByRef mxy As Double, ByRef c As Short, ByRef x As Double, ByRef y As Double)
        'check from where point is in compares to min max point
        On Error GoTo err_

        ' Bits: 1 is left of mnx, 4 is right of mxx, 2 is below mny, and 8 is above mxy. The
        ' comparisons are strict, so a point on the border gets 0. Example: box 0..4 and the point
        ' (-1,5) give 1 Or 8 = 9.
        c = 0
        If x < mnx Then
            c = c Or 1
        Else
            If x > mxx Then c = c Or 4
        End If
        If y < mny Then
            c = c Or 2
        Else
            If y > mxy Then c = c Or 8
        End If
        Exit Sub
err_:
        ShowErrorMessage(Err.Description, "Sub PsaCodes", "cMath.vb")
        Resume Next
    End Sub

    Private Sub PsaMake(ByRef mnx As Double, ByRef mny As Double, ByRef mxx As Double, ByRef mxy As Double, ByRef c As Short, ByRef rx1 As Double, ByRef ry1 As Double, ByRef rx2 As Double, ByRef ry2 As Double)
        'bring outside points to at least minmax
        On Error GoTo err_

        Dim dx As Double, dy As Double
        ' Only the first endpoint moves, onto the border line of one set bit, checked in the order
        ' left, bottom, right, top. A zero dx or dy leaves it unmoved, which avoids dividing by
        ' zero.
        If (c = 0) Then Exit Sub
        dx = rx2 - rx1
        dy = ry2 - ry1
        If (c And 1) Then
            ' Example: box 0..4, p1 = (-2,1), p2 = (2,3), so dx = 4 and dy = 2. Then ry1 = 1 + 2 *
            ' (0 - (-2)) / 4 = 2 and rx1 = 0, which moves p1 to (0,2).
            If dx Then ry1 = ry1 + dy * (mnx - rx1) / dx : rx1 = mnx
        Else
            If (c And 2) Then
                If dy Then rx1 = rx1 + dx * (mny - ry1) / dy : ry1 = mny
            Else
                If (c And 4) Then
                    If dx Then ry1 = ry1 + dy * (mxx - rx1) / dx : rx1 = mxx
                Else
                    If (c And 8) Then
                        If dy Then rx1 = rx1 + dx * (mxy - ry1) / dy : ry1 = mxy
                    End If
                End If
            End If
        End If
        Exit Sub
err_:
        ShowErrorMessage(Err.Description, "Sub PsaMake", "cMath.vb")
        Resume Next
    End Sub

    Private Sub PsalidisiLine(ByRef nowsct As Short, ByRef inWin As Short, ByRef mnx As Double, ByRef mny As Double, ByRef mxx As Double, ByRef mxy As Double, ByRef x1 As Double, ByRef y1 As Double, ByRef x2 As Double, ByRef y2 As Double, ByRef ok As Short)
        Dim c1 As Short, c2 As Short

        On Error GoTo err_
        ' ok results: 1 means the segment is clipped inside the box, 2 means it is rejected, and 3
        ' means nowsct is nonzero and an endpoint is already inside. With inWin = 1, any endpoint
        ' outside gives 2 without clipping.
        ok = 0
        Do While (ok = 0)
            Call PsaCodes(mnx, mny, mxx, mxy, c1, x1, y1)
            Call PsaCodes(mnx, mny, mxx, mxy, c2, x2, y2)
            If inWin = 1 And (c1 <> 0 Or c2 <> 0) Then ok = 2 : Exit Do ' Not inside Window
            If (c1 = 0 Or c2 = 0) And nowsct <> 0 Then ok = 3 : Exit Do ' crosses X-Axis on its way
            If (c1 Or c2) = 0 Then ok = 1 : Exit Do ' completely inside the window
            ' When both codes share an outside bit, the segment lies entirely beyond one border.
            If (c1 And c2) Then ok = 2 : Exit Do ' completely outside the window
            ' p1 is moved first. p2 is moved, with the argument order swapped, only once p1 was
            ' already inside when the codes were taken, and the loop then takes fresh codes.
            Call PsaMake(mnx, mny, mxx, mxy, c1, x1, y1, x2, y2)
            If (c1 = 0) Then Call PsaMake(mnx, mny, mxx, mxy, c2, x2, y2, x1, y1)
        Loop
        Exit Sub
err_:
        ShowErrorMessage(Err.Description, "Sub PsalidisiLine", "cMath.vb")
        Resume Next
    End Sub

    Public Function LineInBox(ByVal Minx As Double, ByVal Miny As Double, ByVal Maxx As Double, ByVal Maxy As Double,
                      ByVal x1 As Double, ByVal y1 As Double, ByVal x2 As Double, ByVal y2 As Double, Optional ByRef finWin As Boolean = False) As Boolean
        Dim c1 As Short, c2 As Short
        On Error GoTo err_
        ' Returns a test on endpoint codes only, with no clipping. When finWin is True, both ends
        ' must be inside. Otherwise False comes only when both ends share an outside bit.
        Call SwapSingle(Minx, Miny, Maxx, Maxy)
        Call PsaCodes(Minx, Miny, Maxx, Maxy, c1, x1, y1)
        Call PsaCodes(Minx, Miny, Maxx, Maxy, c2, x2, y2)
        If finWin = True Then
            If (c1 Or c2) Then LineInBox = False Else LineInBox = True
        Else
            ' True here does not prove the segment touches the box. Example: box 0..4 and the
            ' segment (-2,3) to (1,6) give codes 1 and 8, which share no bit, yet the line y = x +
            ' 5 misses the box.
            If (c1 And c2) Then LineInBox = False Else LineInBox = True
        End If
        Exit Function
err_:
        ShowErrorMessage(Err.Description, "Function LineInBox", "cMath.vb")
        Resume Next
    End Function

    Public Function ClipLine(ByVal Minx As Double, ByVal Miny As Double, ByVal Maxx As Double, ByVal Maxy As Double,
    ByRef x1 As Double, ByRef y1 As Double, ByRef x2 As Double, ByRef y2 As Double, Optional ByRef finWin As Boolean = False) As Boolean

        On Error GoTo err_
        Dim ok As Short
        Call SwapSingle(Minx, Miny, Maxx, Maxy)
        ' nowsct is fixed at 0, so PsalidisiLine never returns 3 from here.
        Dim nowsctIn As Short = 0
        Dim finwinIn As Short
        ok = 0
        If finWin Then
            finwinIn = 1
        Else
            finwinIn = 0
        End If
        ' x1, y1, x2, y2 are ByRef and are overwritten with the clipped endpoints.
        Call PsalidisiLine(nowsctIn, finwinIn, Minx, Miny, Maxx, Maxy, x1, y1, x2, y2, ok)
        ' Only ok = 2, a rejected segment, gives False.
        If ok <> 2 Then ClipLine = True Else ClipLine = False : Exit Function
        Exit Function
err_:
        ShowErrorMessage(Err.Description, "Function ClipLine", "cMath.vb")
        Resume Next
    End Function

    Private Function UboundLngX(ByRef a() As Integer) As Integer
        'return the upper bound of a one dimension integer array
        On Error GoTo err_
        ' This second On Error replaces the first. An unallocated array makes UBound throw, and
        ' zero_ turns that into 0 instead of reporting it. Since callers start at index 1, 0 also
        ' means no usable elements.
        On Error GoTo zero_
        UboundLngX = UBound(a)
        Exit Function
zero_:
        UboundLngX = 0
        Exit Function
err_:
        ShowErrorMessage(Err.Description, "Function UboundLngX", "cMath.vb")
        Resume Next
    End Function

    Private Function UboundDblX(ByRef a() As Double) As Integer
        'return the upper bound of a one dimension double array
        On Error GoTo err_
        ' The later On Error handler is the active one, so an unallocated array returns 0 without
        ' a message.
        On Error GoTo zero_
        UboundDblX = UBound(a)
        Exit Function
zero_:
        UboundDblX = 0
        Exit Function
err_:
        ShowErrorMessage(Err.Description, "Function UboundDblX", "cMath.vb")
        Resume Next
    End Function

    Private Function UboundStrX(ByRef sArray() As String) As Short
        'return the upper bound of a one dimension string array
        On Error GoTo err_
        ' As in the two functions above, an UBound failure returns 0 through zero_.
        On Error GoTo zero_
        UboundStrX = UBound(sArray)
        Exit Function
zero_:
        UboundStrX = 0
        Exit Function
err_:
        ShowErrorMessage(Err.Description, "Function UboundStrX", "cMath.vb")
        Resume Next
    End Function

    Private Sub FindVertexMinMax(ByRef VertexSel As String, ByRef mnx As Double, ByRef mny As Double, ByRef mxx As Double,
                                         ByRef mxy As Double)
        'find maximum X,maximum Y,minimum X, Minimum Y
        On Error GoTo err_
        Dim i As Short, recs As Short, st1 As String, x1 As Double, y1 As Double, prwto As Boolean = False
        mnx = 0 : mny = 0 : mxx = 0 : mxy = 0
        ' Each 16-character record holds x in characters 1 to 8 and y in 9 to 16. An empty string
        ' gives no records and leaves all four bounds at 0.
        recs = Len(VertexSel) / 16
        For i = 1 To recs
            st1 = Mid$(VertexSel, (i - 1) * 16 + 1, 16) : x1 = CVD(Mid$(st1, 1, 8)) : y1 = CVD(Mid$(st1, 9, 8)) : st1 = ""
            ' The bounds start at the first vertex, so a polygon lying away from the origin is not
            ' pulled toward 0.
            If i = 1 Then
                mxx = x1 : mnx = x1 : mxy = y1 : mny = y1
            End If
            Call FindMaxMinXY(x1, y1, mxx, mnx, mxy, mny)
        Next
        Call SwapSingle(mnx, mny, mxx, mxy)
        Exit Sub
err_:
        ShowErrorMessage(Err.Description, "Sub FindVertexMinMax", "cMath.vb")
        Resume Next
    End Sub

    Private Function FindVertexMinMaxArr(ByRef xV() As Double, ByRef yV() As Double, ByRef mnx As Double, ByRef mny As Double,
                         ByRef mxx As Double, ByRef mxy As Double) As Boolean
        'find maximum X,maximum Y,minimum X, Minimum Y
        Dim i As Integer, vertexes As Integer
        On Error GoTo err_
        vertexes = UboundDblX(xV)
        ' No elements returns False and leaves the four outputs unchanged. yV is read at the same
        ' indices as xV.
        If vertexes = 0 Then Exit Function
        mxx = xV(1) : mnx = xV(1) : mxy = yV(1) : mny = yV(1)
        For i = 1 To vertexes
            Call FindMaxMinXY(xV(i), yV(i), mxx, mnx, mxy, mny)
        Next
        Call SwapSingle(mnx, mny, mxx, mxy)
        FindVertexMinMaxArr = True
        Exit Function
err_:
        ShowErrorMessage(Err.Description, "Function FindVertexMinMaxArr", "cMath.vb")
        Resume Next
    End Function

    Private Sub VetrexRadiate(ByRef VertexSel As String, ByRef ok As Double)
        'change the vertexes to parat
        On Error GoTo err_

        Dim i As Short, dx1 As Double, zc1 As Double, embado1 As Double, meat As Double, N1 As String, prwto As Boolean = False
        ok = 0
        ' CentroidAndArea returns the centroid x in zc1 and the centroid y in dx1.
        Call CentroidAndArea(VertexSel, zc1, dx1, embado1, ok)
        If ok = 1 Then
            N1 = ""
            meat = 0
            ' Each new 48-character record holds six doubles: centroid x, centroid y, 0, then the
            ' vertex's x, y and 0. VertexSel is replaced only when the centroid was computed.
            Dim st1 As String = MKD(zc1) & MKD(dx1) & MKD(meat)
            Dim recs As Short = Len(VertexSel) / 16
            For i = 1 To recs
                N1 = N1 & st1 & Mid$(VertexSel, (i - 1) * 16 + 1, 16) & MKD(meat)
            Next
            VertexSel = N1 : N1 = "" : st1 = ""
        End If
        Exit Sub
err_:
        ShowErrorMessage(Err.Description, "Sub VetrexRadiate", "cMath.vb")
        Resume Next
    End Sub

    Private Sub GiveMeVertex(ByRef VertexSel As String, ByRef recs As Short, ByRef i As Short,
                            ByRef xb1 As Double, ByRef yb1 As Double)
        Dim hi As Short, st1 As String
        On Error GoTo err_
        hi = 0
        ' An index past recs leaves xb1 and yb1 unchanged.
        hi = hi Or If(((i) > (recs)), 1, 0)
        If hi <> 0 Then Exit Sub
        st1 = Mid$(VertexSel, (i - 1) * 16 + 1, 16)
        xb1 = CVD(Mid$(st1, 1, 8))
        yb1 = CVD(Mid$(st1, 9, 8))
        st1 = ""
        Exit Sub
err_:
        ShowErrorMessage(Err.Description, "Sub GiveMeVertex", "cMath.vb")
        Resume Next
    End Sub

    Private Sub GiveMeVline(ByRef VertexSel As String, ByRef recs As Short, ByRef i As Short,
        ByRef xb1 As Double, ByRef yb1 As Double, ByRef xb2 As Double, ByRef yb2 As Double)
        Dim st1 As String, k As Short
        On Error GoTo err_
        st1 = Mid$(VertexSel, (i - 1) * 16 + 1, 16)
        xb1 = CVD(Mid$(st1, 1, 8)) : yb1 = CVD(Mid$(st1, 9, 8))
        ' Edge i runs from record i to record i + 1, and the last record wraps to the first. With
        ' a single record, both ends are that one point.
        If i = recs Then k = 1 Else k = i + 1
        If recs > 1 Then st1 = Mid$(VertexSel, ((k) - 1) * 16 + 1, 16) : xb2 = CVD(Mid$(st1, 1, 8)) : yb2 = CVD(Mid$(st1, 9, 8)) Else xb2 = xb1 : yb2 = yb1
        st1 = ""
        Exit Sub
err_:
        ShowErrorMessage(Err.Description, "Sub GiveMeVline", "cMath.vb")
        Resume Next
    End Sub

    Private Sub LengthVertex(ByRef VertexSel As String, ByRef Mhkos As Double, ByRef ok As Double)
        'calculate parater
        On Error GoTo err_
        ok = 0
        Dim i As Short, zb1 As Double, kb1 As Short, kb2 As Double, ab1 As Double, recs As Short, ab2 As Double, mikos As Double, prwto As Boolean = False
        Mhkos = 0
        If VertexSel = "" Then Exit Sub
        recs = Len(VertexSel) / 16
        Mhkos = 0
        ' A single record gives length 0 with ok left at 0.
        If recs = 1 Then Exit Sub
        i = recs
        ' Two records give one edge, not the segment there and back. Three or more include the
        ' closing edge. Example: (0,0),(3,0),(0,4) gives 3 + 5 + 4 = 12, while (0,0),(3,4) alone
        ' gives 5.
        If i <= 2 Then i = i - 1
        For kb1 = 1 To i
            Call GiveMeVline(VertexSel, recs, kb1, zb1, ab1, kb2, ab2)
            Call Distance(zb1, ab1, kb2, ab2, mikos) : Mhkos = Mhkos + mikos
        Next
        ok = 1
        Exit Sub
err_:
        ShowErrorMessage(Err.Description, "Sub LengthVertex", "cMath.vb")
        Resume Next
    End Sub

    Private Sub CheckCrossVertex(ByRef recs As Short, ByRef VertexSel As String, ByRef CrossOk As Short)
        'check if exist lines in vertex that they cross each other
        Dim j As Short, m As Short, xc As Double, yc As Double, xa1 As Double, ya1 As Double, xb2 As Double, xa2 As Double, ya2 As Double, okv As Short, yb2 As Double, yb1 As Double, xb1 As Double
        On Error GoTo err_
        CrossOk = 0
        ' Every pair of edges is compared, the wrap-around edge included, since GiveMeVline closes
        ' the ring.
        For j = 1 To recs - 1
            Call GiveMeVline(VertexSel, recs, j, xa1, ya1, xa2, ya2)
            For m = j + 1 To recs
                Call GiveMeVline(VertexSel, recs, m, xb1, yb1, xb2, yb2) : okv = 0
                InterSectLines(xa1, ya1, xa2, ya2, xb1, yb1, xb2, yb2, xc, yc, okv)
                If okv = 2 Then
                    ' Meeting at a point that is an end of both edges, as adjacent edges do, is
                    ' not a crossing. An intersection at the end of only one edge still sets
                    ' CrossOk to 1.
                    If ((FnZero(xc - xb1) = 1 And FnZero(yc - yb1) = 1) Or (FnZero(xc - xb2) = 1 And FnZero(yc - yb2) = 1)) And ((FnZero(xc - xa1) = 1 And FnZero(yc - ya1) = 1) Or (FnZero(xc - xa2) = 1 And FnZero(yc - ya2) = 1)) Then
                    Else
                        CrossOk = 1 : Exit Sub
                    End If
                End If
            Next
        Next
        Exit Sub
err_:
        ShowErrorMessage(Err.Description, "Sub CheckCrossVertex", "cMath.vb")
        Resume Next
    End Sub

    Private Function CheckCrossVertexArr(ByRef xV() As Double, ByRef yV() As Double) As Boolean
        'check if exist lines in vertex that they cross each other
        Dim i As Integer, j As Integer, xa1 As Double, ya1 As Double, xb1 As Double, xb2 As Double, xa2 As Double, ya2 As Double, yb2 As Double, yb1 As Double, vertexes As Integer
        On Error GoTo err_
        vertexes = UboundDblX(xV)
        ' Fewer than three vertices returns False, and yV with a different upper bound than xV
        ' returns True.
        If vertexes < 3 Then CheckCrossVertexArr = False : Exit Function
        If Not (UboundDblX(yV) = vertexes) Then CheckCrossVertexArr = True : Exit Function
        ' Only the open chain of edges i to i + 1 is tested, with no edge from the last vertex
        ' back to the first. Adjacent pairs are included, and ClearInterSectLines excuses their
        ' shared vertex.
        For i = 1 To vertexes - 2
            xa1 = xV(i) : ya1 = yV(i) : xa2 = xV(i + 1) : ya2 = yV(i + 1)
            For j = i + 1 To vertexes - 1
                xb1 = xV(j) : yb1 = yV(j) : xb2 = xV(j + 1) : yb2 = yV(j + 1)
                If ClearInterSectLines(xa1, ya1, xa2, ya2, xb1, yb1, xb2, yb2) Then CheckCrossVertexArr = True : Exit Function
            Next
        Next
        Exit Function
err_:
        ShowErrorMessage(Err.Description, "Function CheckCrossVertexArr", "cMath.vb")
        Resume Next
    End Function

    Private Function ClearInterSectLines(ByRef xa1 As Double, ByRef ya1 As Double, ByRef xa2 As Double, ByRef ya2 As Double,
        ByRef xb1 As Double, ByRef yb1 As Double, ByRef xb2 As Double, ByRef yb2 As Double) As Boolean
        Dim xc As Double, yc As Double, ok As Short = 0
        On Error GoTo err_
        InterSectLines(xa1, ya1, xa2, ya2, xb1, yb1, xb2, yb2, xc, yc, ok)
        ' True only when InterSectLines reports ok = 2 and the point is not at the same time an
        ' end of both segments.
        If ok = 2 Then
            'possible that two lines have common vertix
            If ((FnZero(xc - xb1) = 1 And FnZero(yc - yb1) = 1) Or (FnZero(xc - xb2) = 1 And FnZero(yc - yb2) = 1)) And ((FnZero(xc - xa1) = 1 And FnZero(yc - ya1) = 1) Or (FnZero(xc - xa2) = 1 And FnZero(yc - ya2) = 1)) Then
                ClearInterSectLines = False : Exit Function
            End If
            ClearInterSectLines = True : Exit Function
        End If
        ClearInterSectLines = False : Exit Function
err_:
        ShowErrorMessage(Err.Description, "Function ClearInterSectLines", "cMath.vb")
        Resume Next
    End Function

    Private Sub CentroidAndAreaArr(ByRef xV() As Double, ByRef yV() As Double, ByRef vxc As Double, ByRef vyc As Double, ByRef Embado As Double, ByRef ok As Double)
        'calculate vertex centroid and vertex area
        'for area minus means that vertex is like clockword order anitclockword is plus
        'centroid cannot calculate in area <=0
        Dim k As Integer, vertexes As Integer, x1 As Double, y1 As Double, x2 As Double, y2 As Double, area As Double, asum As Double, vx As Double, vy As Double
        On Error GoTo err_
        ok = 0 : Embado = 0
        vertexes = UboundDblX(xV)
        If vertexes < 3 Then Exit Sub
        area = 0
        'centroid
        If CrossVertices(xV, yV) Then Exit Sub
        vx = 0
        vy = 0
        ' The shoelace sum covers only edges k to k + 1. It includes the closing edge only when
        ' the last vertex repeats the first. Example: (0,0),(2,0),(2,2),(0,2),(0,0) gives a sum of
        ' 8, so area 4 and centroid (1,1).
        For k = 1 To vertexes - 1
            x1 = xV(k)
            y1 = yV(k)
            x2 = xV(k + 1)
            y2 = yV(k + 1)
            asum = (x1 * y2 - x2 * y1)
            area = area + asum
            vx = vx + (x1 + x2) * asum
            vy = vy + (y1 + y2) * asum
        Next
        If area = 0 Then Exit Sub
        ok = 1
        ' Dividing by the signed sum cancels the orientation, so the centroid is the same for
        ' either winding.
        vx = vx / (3 * area)
        vy = vy / (3 * area)
        vxc = vx
        vyc = vy
        'area
        area = area / 2
        Embado = Math.Abs(area)
        Exit Sub
err_:
        ShowErrorMessage(Err.Description, "Sub CentroidAndAreaArr", "cMath.vb")
        Resume Next
    End Sub

    Private Sub CentroidAndArea(ByRef VertexSel As String, ByRef vxc As Double, ByRef vyc As Double, ByRef Embado As Double, ByRef ok As Double)
        'calculate vertex centroid and vertex area
        'for area minus means that vertex is like clockword order anitclockword is plus
        'centroid cannot calculate in area <=0

        On Error GoTo err_
        ok = 0
        Dim ok3 As Short, zc1 As Double, kb1 As Short, dx1 As Double, ab1 As Double, recs As Short, ab2 As Double, sum1 As Double, sums As Double, sumc As Double, cr1 As Double, xa As Double, ya As Double, xb As Double, yb As Double, prwto As Boolean = False
        Embado = 0
        If VertexSel = "" Then Exit Sub
        recs = Len(VertexSel) / 16
        If recs < 3 Then Exit Sub
        'centroid
        sumc = 0
        ' CheckCrossVertex rejects self-crossing rings before any sums are taken.
        If recs < 3 Then Exit Sub
        Call CheckCrossVertex(recs, VertexSel, ok3)
        If (ok3 = 1) Then Exit Sub
        sums = 0
        sum1 = 0
        ' GiveMeVline wraps the last record to the first, so the ring closes without a repeated
        ' vertex. Example: (0,0),(4,0),(0,3) gives cross products 0, 12 and 0, so area 6 and
        ' centroid (48/36, 36/36), which is (4/3, 1).
        For kb1 = 1 To recs
            Call GiveMeVline(VertexSel, recs, kb1, dx1, ab1, zc1, ab2) : xa = dx1 : ya = ab1 : xb = zc1 : yb = ab2
            cr1 = xa * yb - xb * ya 'sum of vertexes cross products
            sumc = sumc + cr1       'sum of triangles area
            sums = sums + (xa + xb) * cr1
            sum1 = sum1 + (ya + yb) * cr1
        Next
        ' A zero signed sum, as for collinear points, leaves ok = 0 and the centroid outputs
        ' unchanged.
        If sumc = 0 Then Exit Sub
        ok = 1
        sums = sums / (3 * sumc)
        sum1 = sum1 / (3 * sumc)
        vxc = sums
        vyc = sum1
        'area
        sumc = sumc / 2
        Embado = Math.Abs(sumc)
        Exit Sub
err_:
        ShowErrorMessage(Err.Description, "Sub CentroidAndArea", "cMath.vb")
        Resume Next
    End Sub

    Private Sub Rcvs(ByRef s As Double, ByRef aa As String, ByRef nn As Double)
        On Error GoTo err_
        ' A full 8-character double must fit from position nn. Example: with Len 16, nn = 9 reads
        ' because 16 <= 16, and nn = 17 gives 0.
        If ((nn + 7) <= Len(aa)) Then
            s = CVD(Mid$(aa, nn, 8))
        Else
            s = 0
        End If
        ' nn advances by 8 even past the end, where s becomes 0, so reads that follow keep their
        ' offsets.
        nn = nn + 8
        Exit Sub
err_:
        ShowErrorMessage(Err.Description, "Sub Rcvs", "cMath.vb")
        Resume Next
    End Sub

    Private Function FnMks2(ByRef A1 As Double, ByRef A2 As Double) As String
        'mk8eize 16 bytes gia ena shmeio os string
        On Error GoTo err_
        ' Produces a 16-character point record in the same layout that FindVertexMinMax and
        ' GiveMeVertex read.
        FnMks2 = MKD(A1) & MKD(A2)
        Exit Function
err_:
        ShowErrorMessage(Err.Description, "Function FnMks2", "cMath.vb")
        Resume Next
    End Function

    Private Function FnMks4(ByRef A1 As Double, ByRef A2 As Double, ByRef a3 As Double, ByRef a4 As Double) As String
        'mk8eize 32 bytes gia ena line os string
        On Error GoTo err_
        ' Two point records back to back give the 32-character line record.
        FnMks4 = MKD(A1) & MKD(A2) & MKD(a3) & MKD(a4)
        Exit Function
err_:
        ShowErrorMessage(Err.Description, "Function FnMks4", "cMath.vb")
        Resume Next
    End Function

    Private Sub FastTransForm2xy(ByRef x As Double, ByRef y As Double, ByRef mat2(,) As Double)
        'x|y|1 *t 
        On Error GoTo err_
        Dim X6 As Double, Y6 As Double
        ' Multiplies the row vector (x, y, 1) by rows 1 to 3 and columns 1 to 2 of mat2, with row
        ' 3 as the translation. Example: identity plus (3,1) = 5 and (3,2) = -2 maps (1,1) to
        ' (6,-1).
        X6 = mat2(1, 1) * x : X6 = X6 + mat2(2, 1) * y : X6 = X6 + mat2(3, 1)
        Y6 = mat2(1, 2) * x : Y6 = Y6 + mat2(2, 2) * y : Y6 = Y6 + mat2(3, 2)
        ' The temporaries keep Y6 computed from the original x.
        x = X6 : y = Y6
        Exit Sub
err_:
        ShowErrorMessage(Err.Description, "Sub FastTransForm2xy", "cMath.vb")
        Resume Next
    End Sub

    Public Function EllipsePerimeter(ByRef aR As Double, ByRef bR As Double) As Double
        On Error GoTo err_
        Dim perimeter As Double
        Dim r1 As Double, r2 As Double
        ' Computes pi * (a + b). For a = b = 3 this gives 2 * pi * 3, about 18.85.
        r1 = aR : r2 = bR : perimeter = pi * (r1 + r2)
        EllipsePerimeter = perimeter
        Exit Function
err_:
        ShowErrorMessage(Err.Description, "Function EllipsePerimeter", "cMath.vb")
        Resume Next
    End Function

    Public Function EllipseArea(ByRef aR As Double, ByRef bR As Double) As Double
        On Error GoTo err_
        Dim area As Double
        Dim r1 As Double, r2 As Double
        ' Example: radii 2 and 3 give 6 * pi, about 18.85.
        r1 = aR : r2 = bR : area = pi * r1 * r2
        EllipseArea = area
        Exit Function
err_:
        ShowErrorMessage(Err.Description, "Function EllipseArea", "cMath.vb")
        Resume Next
    End Function


    Public Function RegularPolygonSideLength(ByRef R As Double, ByRef nSides As Integer) As Double
        'enallaktikos regular polygon
        On Error GoTo err_
        ' Fewer than three sides returns the default 0.
        If nSides < 3 Then Exit Function
        Dim sideLength As Double
        Dim r1 As Double, theta As Double
        ' Computes the chord length 2R sin(pi/n) for circumradius R. Example: n = 6 and R = 1 give
        ' 2 * sin(30 degrees) = 1.
        r1 = R : theta = (2 * pi) / (nSides) : sideLength = 2 * r1 * Sin(theta / 2)
        RegularPolygonSideLength = sideLength
        Exit Function
err_:
        ShowErrorMessage(Err.Description, "Function RegularPolygonSideLength", "cMath.vb")
        Resume Next
    End Function

    Public Function RegularPolygonPerimeter(ByRef R As Double, ByRef nSides As Integer) As Double
        'enallaktikos regular polygon
        On Error GoTo err_
        If nSides < 3 Then Exit Function
        Dim perimeter As Double
        Dim r1 As Double, Theta As Double
        ' Computes n times the side length from RegularPolygonSideLength. Example: n = 6 and R = 1
        ' give 6.
        r1 = R : Theta = (2 * pi) / nSides : perimeter = 2 * nSides * r1 * Sin(Theta / 2)
        RegularPolygonPerimeter = perimeter
        Exit Function
err_:
        ShowErrorMessage(Err.Description, "Function RegularPolygonPerimeter", "cMath.vb")
        Resume Next
    End Function

End Class
End Namespace
