' Builds hatch lines for a polygon, classifies how two polygons relate, and converts and adjusts
' points. GetHatchBlockLines turns coordinate arrays into a vertex string with MakeVertexStr and
' hands it to MakeHatch. MakeHatch sweeps parallel lines across the polygon's bounding box,
' filters them through ChecKOkMask and passes each kept line to DoHatch. DoHatch cuts the line at
' the polygon edges and appends the pieces through PutHatch. The output arrays and the running
' segment count are passed ByRef down this whole chain, so every step adds to the same buffers.
' ComparePolygons first runs mCompareCrossPolygons and only then mComparePolygons.
Option Strict Off
Option Explicit On

Imports devDept.Geometry
Imports devDept.Eyeshot

Namespace solsaFen
Partial Public Class cCyrazoMath

    ''' <summary>
    ''' Length in characters of one vertex record in a vertex string: MakeHatch divides the string
    ''' length by it to count vertices.
    ''' </summary>
    Private Const VertRec As Short = 16

    ''' <summary>
    ''' Cuts one sweep line (sx1,sy1)-(sx2,sy2) against the box pmnx..pmxy and the polygon's recs
    ''' edges, then appends the chosen pieces to the output arrays. brdpoi is 0 only on the first
    ''' line that survives clipping, so border lines are added at most once per sweep. OsX chooses
    ''' whether crossings are sorted by x (1) or by y (0). Hin = 1 keeps inside pieces and Hin = 0
    ''' keeps outside pieces.
    ''' </summary>
    Private Sub DoHatch(ByRef brdpoi As Short, ByRef OsX As Short, ByRef Hin As Short, ByRef Hbrd As Short,
                        ByRef sx1 As Double, ByRef sy1 As Double, ByRef sx2 As Double, ByRef sy2 As Double,
                        ByRef pmnx As Double, ByRef pmny As Double, ByRef pmxx As Double, ByRef pmxy As Double,
                        ByRef VertexSel As String, ByRef VertRec As Short, ByRef recs As Short,
                        ByRef lHatchCnt As Integer, ByRef xV1() As Double, ByRef yV1() As Double,
                        ByRef xV2() As Double, ByRef yV2() As Double, ByRef ok As Double)
        On Error GoTo error_handler

        Dim hdxm As Double
        Dim solHat As Short
        Dim solMit As Short
        Dim y1 As Double
        Dim j As Short
        Dim y2 As Double
        Dim x1 As Double
        Dim x2 As Double
        Dim k As Double
        Dim mit As Double
        Dim i As Double
        Dim zx As Double
        Dim c1x As Double
        Dim c1y As Double
        Dim c2x As Double
        Dim c2y As Double
        Dim okx As Short
        Dim lthink1 As Integer
        Dim hx1 As Double
        Dim hy1 As Double
        Dim hx2 As Double
        Dim hy2 As Double

        ' Current upper bound of the output arrays, handed to PutHatch so it grows them only once
        ' the count passes it.
        lthink1 = UboundDblX(xV1)
        hdxm = 0.0#

        ' The start point of the line is held in y1/y2 and the end point in x1/x2, and the rest of
        ' the method reads them that way.
        Equal4Single(y1, y2, x1, x2, sx1, sy1, sx2, sy2)

        solHat = 0
        solMit = 0
        ' Clips the line to the bounding box. When okx comes back as 2 the line is dropped,
        ' nothing is added, and brdpoi stays unchanged.
        PsalidisiLine(solHat, solMit, pmnx, pmny, pmxx, pmxy, y1, y2, x1, x2, okx)
        If okx = 2 Then
            Exit Sub
        End If
        ' Hbrd 1 or 3 adds the four bounding-box edges as hatch segments, built from the box
        ' corners in the order left, top, right, bottom.
        If (Hbrd = 1 Or Hbrd = 3) And brdpoi = 0 Then
            Equal4Single(hx1, hy1, hx2, hy2, pmnx, pmny, pmxx, pmxy)
            Equal4Single(c1x, c1y, c2x, c2y, hx1, hy1, hx1, hy2)
            PutHatch(c1x, c1y, c2x, c2y, lHatchCnt, lthink1, xV1, yV1, xV2, yV2)
            Equal4Single(c1x, c1y, c2x, c2y, hx1, hy2, hx2, hy2)
            PutHatch(c1x, c1y, c2x, c2y, lHatchCnt, lthink1, xV1, yV1, xV2, yV2)
            Equal4Single(c1x, c1y, c2x, c2y, hx2, hy2, hx2, hy1)
            PutHatch(c1x, c1y, c2x, c2y, lHatchCnt, lthink1, xV1, yV1, xV2, yV2)
            Equal4Single(c1x, c1y, c2x, c2y, hx2, hy1, hx1, hy1)
            PutHatch(c1x, c1y, c2x, c2y, lHatchCnt, lthink1, xV1, yV1, xV2, yV2)
        End If
        zx = 0.0#
        i = 0.0#
        k = 0.0#
        ' One slot per polygon edge, indexed from 1, since each edge gives at most one crossing.
        Dim snmx1(recs + 1) As Double
        Dim snmy1(recs + 1) As Double
        Dim mkx As Short
        For mkx = 1 To recs
            Dim vx1 As Double
            Dim vy1 As Double
            Dim vx2 As Double
            Dim vy2 As Double
            GiveMeVline(VertexSel, recs, mkx, vx1, vy1, vx2, vy2)
            Dim tx As Double
            Dim ty As Short
            ' ty = 2 marks an accepted crossing of the sweep line with edge mkx, at (tx, zx).
            InterSectLines(y1, y2, x1, x2, vx1, vy1, vx2, vy2, tx, zx, ty)
            ' Any Hbrd above 1 also copies each polygon edge into the output, but only on the
            ' first surviving line.
            If Hbrd > 1 And brdpoi = 0 Then
                Equal4Single(c1x, c1y, c2x, c2y, vx1, vy1, vx2, vy2)
                PutHatch(c1x, c1y, c2x, c2y, lHatchCnt, lthink1, xV1, yV1, xV2, yV2)
            End If
            If ty = 2 Then
                i = i + 1
                snmx1(i) = tx
                snmy1(i) = zx
            End If
        Next mkx
        ' Marks the border as done, so later lines from the same MakeHatch call skip both border
        ' blocks.
        brdpoi = brdpoi + 1
        ' j is the index of the first piece to emit: 1 starts at the first crossing (inside
        ' pieces), 0 starts at the line's own start point (outside pieces).
        If Hin = 1 Then
            j = 1
        Else
            j = 0
        End If
check_count:
        ' Exchange sort of the crossings along the line: by x for sloped lines and by y for
        ' vertical ones, where every x is the same.
        If i > 1 Then
            Dim tkb As Double
            tkb = i - 1
            k = 1
            While k <= tkb
                Dim tkk As Double = k + 1
                Dim tP As Double
                tP = i
                For mit = tkk To tP
                    If (OsX = 1 And snmx1(k) > snmx1(mit)) Or (OsX = 0 And snmy1(k) > snmy1(mit)) Then
                        Swap(snmx1(k), snmx1(mit))
                        Swap(snmy1(k), snmy1(mit))
                    End If
                Next mit
                k = k + 1
            End While
            Dim Ti2 As Double
            Ti2 = i - 1
            k = 1
            ' Removes a crossing that coincides with the one before it, for example where the line
            ' passes through a vertex shared by two edges. The duplicate is rotated to the end and
            ' i is reduced.
            Do While k <= Ti2
                If FnSamePoint(snmx1(k), snmy1(k), snmx1(k + 1), snmy1(k + 1)) = 1 Then
                    Dim Tt1 As Double
                    Tt1 = i - 1
                    Dim K1 As Double
                    K1 = k + 1
                    For mit = K1 To Tt1
                        Swap(snmx1(mit), snmx1(mit + 1))
                        Swap(snmy1(mit), snmy1(mit + 1))
                    Next mit
                    i = i - 1
                End If
                k = k + 1
            Loop
            ' With one crossing or none left, the jump back fails the i > 1 test and falls to the
            ' Hin = 0 branch.
            If i <= 1 Then GoTo check_count
            Dim Ti As Double
            Ti = j
            k = Ti
            ' Emits every other piece. For example, with i = 4 and Hin = 1 it adds p1-p2 and
            ' p3-p4. With Hin = 0 it adds start-p1, p2-p3 and p4-end, where k = i uses the line's
            ' end point.
            While k <= i
                If k = 0 Then
                    c1x = y1
                    c1y = y2
                    c2x = snmx1(k + 1)
                    c2y = snmy1(k + 1)
                ElseIf k = i Then
                    c1x = snmx1(k)
                    c1y = snmy1(k)
                    c2x = x1
                    c2y = x2
                Else
                    c1x = snmx1(k)
                    c1y = snmy1(k)
                    c2x = snmx1(k + 1)
                    c2y = snmy1(k + 1)
                End If
                PutHatch(c1x, c1y, c2x, c2y, lHatchCnt, lthink1, xV1, yV1, xV2, yV2)
                k = k + 2
            End While
        ElseIf Hin = 0 Then
            ' With fewer than two distinct crossings and outside mode, the whole clipped line is
            ' kept. In inside mode nothing is added.
            c1x = y1
            c1y = y2
            c2x = x1
            c2y = x2
            PutHatch(c1x, c1y, c2x, c2y, lHatchCnt, lthink1, xV1, yV1, xV2, yV2)
        End If
        Erase snmx1
        Erase snmy1
        Exit Sub
error_handler:
        ' Resume Next continues with the statement after the failing one, so a fault in one step
        ' does not stop the rest of the line.
        ShowErrorMessage(Err.Description, "Sub DoHatch", "cMath.vb")
        Resume Next
    End Sub

    ''' <summary>
    ''' Appends one segment at index lHatchCnt + 1 of the four parallel arrays, leaving index 0
    ''' unused. When the count passes ubXY the arrays grow by one element, and ubXY is updated for
    ''' the next call.
    ''' </summary>
    Private Sub PutHatch(ByRef xh1 As Double, ByRef yh1 As Double, ByRef xh2 As Double, ByRef yh2 As Double, ByRef lHatchCnt As Integer, ByRef ubXY As Integer, ByRef xV1() As Double, ByRef yV1() As Double, ByRef xV2() As Double, ByRef yV2() As Double)
        On Error GoTo error_handler

        ' Zero-length segments are skipped and do not advance the count.
        If xh1 = xh2 And yh1 = yh2 Then Exit Sub
        lHatchCnt = lHatchCnt + 1
        If lHatchCnt > ubXY Then
            ReDim Preserve xV1(lHatchCnt)
            ReDim Preserve yV1(lHatchCnt)
            ReDim Preserve xV2(lHatchCnt)
            ReDim Preserve yV2(lHatchCnt)
            ubXY = lHatchCnt
        End If

        xV1(lHatchCnt) = xh1
        yV1(lHatchCnt) = yh1
        xV2(lHatchCnt) = xh2
        yV2(lHatchCnt) = yh2
        Exit Sub

error_handler:
        ShowErrorMessage(Err.Description, "Sub PutHatch", "cMath.vb")
        Resume Next
    End Sub

    'MAKE HATCH
    Private Function MakeHatch(ByRef VertexSel As String, ByRef Hdist As Double, ByRef theta As Double, ByRef Hin As Short,
                               ByRef Hbrd As Short, ByRef HMask As String, ByRef xV1() As Double, ByRef yV1() As Double,
                               ByRef zV1() As Double, ByRef xV2() As Double, ByRef yV2() As Double, ByRef zV2() As Double,
                               ByRef ok As Double) As Integer

        ' Produces the hatch for a vertex string and returns the number of segments. The segment
        ' endpoints go into 1-based arrays, and the z arrays are filled with zeros. Hdist is the
        ' perpendicular spacing between lines, and theta is their angle, normalised here against
        ' 90 and 180.
        On Error GoTo error_handler
        Dim t As Short
        Dim n1 As Double
        Dim n2 As Double
        Dim n3 As Double
        Dim n4 As Double

        ' Resets the outputs so that every early exit still returns arrays of one element and a
        ' count of 0.
        ReDim xV1(0)
        ReDim yV1(0)
        ReDim zV1(0)
        ReDim xV2(0)
        ReDim yV2(0)
        ReDim zV2(0)

        MakeHatch = 0
        Dim sum As Integer
        sum = 0
        ok = 0
        If VertexSel = "" Then GoTo exit_function
        Dim xls As Double
        Dim ynews() As Double
        Dim ymnew() As Double
        Dim ll As Short
        Dim ic1 As Short
        Dim ic As Short
        Dim vrec As Short
        Dim ast As Short
        Dim b1 As Double
        Dim b2 As Double
        Dim b3 As Double
        Dim b4 As Double
        Dim Dista As Double
        Dim bfine As Double
        Dim bf As Double
        Dim b5 As Double
        Dim b6 As Double
        Dim b7 As Double
        Dim b8 As Double
        Dim theta1 As Double
        Dim fok As Boolean
        fok = False
        ' Number of 16-character vertex records. At least three are needed to form an area.
        vrec = Len(VertexSel) / VertRec
        If vrec < 3 Then GoTo exit_function
        ' A closing record that repeats the first one is not counted as a separate vertex.
        If Left(VertexSel, 16) = Right(VertexSel, 16) Then vrec = vrec - 1
        If vrec < 3 Then GoTo exit_function
        Dejikena(HMask)
        ' A mask containing anything other than '0' or '1' is discarded, and an empty mask lets
        ' every line through.
        If Not HMask = "" Then
            ll = Len(HMask)
            For ic = 1 To ll
                If Not Mid(HMask, ic, 1) = "1" And Not Mid(HMask, ic, 1) = "0" Then
                    HMask = ""
                    Exit For
                End If
            Next ic
        End If
        ll = Len(HMask)
        ic1 = 0
        ' n1..n4 serve both as the clip box (b1..b4, left unchanged from here on) and as the
        ' starting line coordinates (b5..b8).
        FindVertexMinMax(VertexSel, n1, n2, n3, n4)
        Equal4Single(b1, b2, b3, b4, n1, n2, n3, n4)
        Equal4Single(b5, b6, b7, b8, n1, n2, n3, n4)
        theta1 = theta
        ast = 0
        ' Folds the angle by 180 and then into a range around zero. For example, 135 becomes -45,
        ' and 270 becomes 90, which is the vertical case.
        If theta1 >= 180 Then theta1 = theta1 - 180
        If theta1 > 90 Then theta1 = theta1 - 180
        ' Vertical lines: x steps from n1 to n3 by Hdist, and each line spans the box height,
        ' keeping the initial b6 = n2 and b8 = n4. ic = 0 sorts crossings by y.
        If theta1 = 90 Or FnZero(theta1 - 90) = 1 Then
            bfine = Hdist
            xls = Int((n3 - n1) / bfine)
            ' More than 1200 lines aborts the hatch and returns 0.
            If xls > 1200 Then GoTo exit_function
            ReDim ynews(xls)
            ReDim ymnew(xls)
            For b5 = n1 To n3 Step bfine
                b7 = b5
                ic = 0
                ChecKOkMask(t, ll, ic1, HMask)
                If t = 1 Then
                    DoHatch(ast, ic, Hin, Hbrd, b5, b6, b7, b8, b1, b2, b3, b4, VertexSel, VertRec,
                        vrec, sum, xV1, yV1, xV2, yV2, ok)
                End If
            Next b5
        Else
            If Not FnCos(theta1) = 0 Then
                ' bf is the rise of a sloped line across the box width. For example, a width of 10
                ' at 30 degrees gives about 5.77.
                bf = (n3 - n1) * FnSin(theta1) / FnCos(theta1)
                bf = Math.Abs(bf)

                ' Vertical gap between neighbouring lines that keeps the perpendicular spacing
                ' Hdist. For example, Hdist 1 at 30 degrees gives about 1.155.
                Dista = Hdist / FnCos(theta1)
                Dista = Math.Abs(Dista)
                ' Lowering the start by bf makes lines that begin below the box still sweep over
                ' its lower corner. The clip box keeps the original n2 in b2.
                n2 = n2 - bf
                xls = Int((n4 - n2) / Dista)
                If xls > 1200 Then GoTo exit_function
                ReDim ynews(xls)
                ReDim ymnew(xls)
                For b6 = n2 To n4 Step Dista
                    ' Each line runs from (n1, b6) to (n3, b6 + bf), rising to the right.
                    b8 = b6 + bf
                    ic = 1
                    ' For a negative angle the end heights are swapped so the line falls to the
                    ' right. They are swapped back after DoHatch, because b6 is the loop variable.
                    If theta1 < 0 Then Swap(b6, b8)
                    ChecKOkMask(t, ll, ic1, HMask)
                    If t = 1 Then
                        DoHatch(ast, ic, Hin, Hbrd, b5, b6, b7, b8, b1, b2, b3, b4, VertexSel, VertRec,
                            vrec, sum, xV1, yV1, xV2, yV2, ok)
                    End If
                    If theta1 < 0 Then Swap(b6, b8)
                Next b6
            End If
        End If
exit_function:
        ' Trims the outputs to the final count. zV1 and zV2 are reallocated rather than preserved,
        ' so they hold zeros.
        MakeHatch = sum
        ReDim Preserve xV1(sum)
        ReDim Preserve yV1(sum)
        ReDim zV1(sum)
        ReDim Preserve xV2(sum)
        ReDim Preserve yV2(sum)
        ReDim zV2(sum)
        Exit Function
error_handler:
        ShowErrorMessage(Err.Description, "Function MakeHatch", "cMath.vb")
        Resume Next
    End Function
    Private Sub ChecKOkMask(ByRef OkMask As Short, ByRef LeMask As Short, ByRef MaskCnt As Short, ByRef HMask As String)
        On Error GoTo error_handler

        OkMask = 0
        If LeMask = 0 Then
            OkMask = 1
            Exit Sub
        End If
        MaskCnt = MaskCnt + 1
        If MaskCnt > LeMask Then
            MaskCnt = 1
        End If
        If Mid(HMask, MaskCnt, 1) = "1" Then
            OkMask = 1
            Exit Sub
        End If
        Exit Sub
error_handler:
        ShowErrorMessage(Err.Description, "Sub ChecKOkMask", "cMath.vb")
        Resume Next

    End Sub

    ''' <summary>
    ''' Hatches the polygon given by xV/yV and returns the segment count through x1..z2. It returns
    ''' 0 when MakeVertexStr yields no string or when MakeHatch leaves its ok flag non-zero.
    ''' </summary>
    Public Function GetHatchBlockLines(ByRef xV() As Double, ByRef yV() As Double, ByRef Hdist As Double, ByRef Angle As Double, ByRef Hin As Short, ByRef Hbrd As Short, ByRef HMask As String, ByRef x1() As Double, ByRef y1() As Double, ByRef z1() As Double, ByRef x2() As Double, ByRef y2() As Double, ByRef z2() As Double) As Integer
        On Error GoTo error_handler

        Dim vStr As String
        Dim tHat As Integer
        Dim okb As Double

        GetHatchBlockLines = 0
        vStr = ""
        MakeVertexStr(xV, yV, vStr)
        If Not vStr = "" Then
            tHat = MakeHatch(vStr, Hdist, Angle, Hin, Hbrd, HMask, x1, y1, z1, x2, y2, z2, okb)
            If okb = 0 Then
                GetHatchBlockLines = tHat
            Else
                GetHatchBlockLines = 0
            End If
        End If
        Exit Function
error_handler:
        ShowErrorMessage(Err.Description, "Function GetHatchBlockLines", "cMath.vb")
        Resume Next
    End Function


    ''' <summary>
    ''' Classifies xV1 against xMainV by counting its points that fall inside the main polygon: all
    ''' inside gives In_p, all outside gives Out_p, and a mix gives Cross_p. It returns False, with
    ''' None_p, when CrossVertices reports the main outline, or when the main outline has fewer than
    ''' 4 entries or xV1 and yV1 differ in length.
    ''' </summary>
    Private Function mComparePolygons(ByRef xMainV() As Double, ByRef yMainV() As Double,
                                      ByRef xV1() As Double, ByRef yV1() As Double,
                                      ByRef iAns As CyrazoPolygonsComp) As Boolean

        On Error GoTo error_report

        ' This second handler replaces the first, so a runtime error makes the function return
        ' False instead of reporting.
        On Error GoTo error_handler

        iAns = CyrazoPolygonsComp.None_p

        If CrossVertices(xMainV, yMainV) Then Exit Function

        Dim n As Integer
        Dim m As Integer
        Dim nMain As Integer
        Dim nn As Integer
        Dim nOut As Integer

        nMain = UboundDblX(xMainV)
        If nMain < 4 Then Exit Function

        nn = UboundDblX(xV1)
        If Not UboundDblX(yV1) = nn Then Exit Function

        Dim xmin As Double
        Dim xmax As Double
        Dim ymin As Double
        Dim ymax As Double

        n = 0

        FindVertexMinMaxArr(xMainV, yMainV, xmin, xmax, ymin, ymax)

        For m = 1 To nn
            If PointInVertexArr(xV1(m), yV1(m), xMainV, yMainV, xmin, xmax, ymin, ymax) Then
                n = n + 1
            Else
                nOut = nOut + 1
            End If
        Next m

        ' With an empty xV1, n and nn are both 0, so the result is In_p.
        If n = nn Then
            iAns = CyrazoPolygonsComp.In_p
        ElseIf nOut = nn Then
            iAns = CyrazoPolygonsComp.Out_p
        Else
            iAns = CyrazoPolygonsComp.Cross_p
        End If

        mComparePolygons = True

        Exit Function

error_handler:

        mComparePolygons = False
        Exit Function

error_report:
        ShowErrorMessage(Err.Description, "Function mComparePolygons", "cMath.vb")
        Resume Next

    End Function

    ''' <summary>
    ''' Sets Ans to 1 when a segment of the main point list properly crosses a segment of the other.
    ''' Segments join consecutive points, so a closing edge is tested only if the last point repeats
    ''' the first. It returns False when either list has fewer than 3 entries or its x and y lengths
    ''' differ.
    ''' </summary>
    Private Function mCompareCrossPolygons(ByRef xMainV() As Double, ByRef yMainV() As Double,
                                           ByRef xV1() As Double, ByRef yV1() As Double,
                                           ByRef Ans As Short) As Boolean

        On Error GoTo error_handler

        Dim m As Integer
        Dim n As Integer
        Dim nMain As Integer
        Dim nn As Integer
        Dim iAns As Short
        Dim iInt As Short
        Dim x1 As Double
        Dim y1 As Double
        Dim x2 As Double
        Dim y2 As Double
        Dim X3 As Double
        Dim Y3 As Double
        Dim X4 As Double
        Dim Y4 As Double

        Dim xR As Double
        Dim yR As Double

        Ans = 0

        nMain = UboundDblX(xMainV)
        If Not UboundDblX(yMainV) = nMain Or nMain < 3 Then Exit Function
        nn = UboundDblX(xV1)
        If Not UboundDblX(yV1) = nn Or nn < 3 Then Exit Function

        mCompareCrossPolygons = True

        ' Tests every pair of segments. The first proper crossing ends the search.
        For n = 1 To nMain - 1
            x1 = xMainV(n)
            y1 = yMainV(n)
            x2 = xMainV(n + 1)
            y2 = yMainV(n + 1)
            For m = 1 To nn - 1
                X3 = xV1(m)
                Y3 = yV1(m)
                X4 = xV1(m + 1)
                Y4 = yV1(m + 1)
                CheckIntersec(x1, y1, x2, y2, X3, Y3, X4, Y4, iAns)
                If iAns = 1 Then
                    InterSectLines(x1, y1, x2, y2, X3, Y3, X4, Y4, xR, yR, iInt)
                    If iInt = 2 Then
                        ' A crossing at an endpoint of either segment counts as touching, not
                        ' crossing, so polygons that share a vertex are not reported here.
                        If FnSamePoint(xR, yR, x1, y1) = 0 And FnSamePoint(xR, yR, x2, y2) = 0 _
                        And FnSamePoint(xR, yR, X3, Y3) = 0 And FnSamePoint(xR, yR, X4, Y4) = 0 Then
                            Ans = 1
                            Exit Function
                        End If
                    End If
                End If
            Next m
        Next n

        Exit Function

error_handler:
        ShowErrorMessage(Err.Description, "Function mCompareCrossPolygons", "cMath.vb")
        Resume Next

    End Function

    ''' <summary>
    ''' Full relation test. A proper edge crossing gives Cross_p at once. Otherwise the point count
    ''' from mComparePolygons decides, a mixed count is resolved by where the centre of xV1 lies,
    ''' and an outside result can become ExtContact_p. It returns False when no classification could
    ''' be made.
    ''' </summary>
    Public Function ComparePolygons(ByRef xMainV() As Double, ByRef yMainV() As Double,
                                        ByRef xV1() As Double, ByRef yV1() As Double,
                                        ByRef iAns As CyrazoPolygonsComp) As Boolean

        On Error GoTo error_handler

        Dim bCommon As Boolean
        Dim bCrossAns As Short

        Dim xcen As Double
        Dim ycen As Double
        Dim xmince As Double
        Dim ymince As Double
        Dim xmaxce As Double
        Dim ymaxce As Double
        Dim xmain As Double
        Dim ymain As Double
        Dim xmaxmain As Double
        Dim ymaxmain As Double

        ComparePolygons = False

        If mCompareCrossPolygons(xMainV, yMainV, xV1, yV1, bCrossAns) Then
            If bCrossAns = 1 Then
                iAns = CyrazoPolygonsComp.Cross_p
                ComparePolygons = True
                Exit Function
            End If
        End If

        bCommon = mComparePolygons(xMainV, yMainV, xV1, yV1, iAns)

        If Not bCommon Then Exit Function

        ' A mixed point count without a proper crossing means the outlines only touch, so the
        ' centre of xV1 decides between inside and outside.
        If iAns = CyrazoPolygonsComp.Cross_p Then
            If VerticesCenter(xV1, yV1, xcen, ycen) Then
                If PointInVertices(xcen, ycen, xMainV, yMainV, 0, 0, 0, 0) Then
                    iAns = CyrazoPolygonsComp.In_p
                Else
                    iAns = CyrazoPolygonsComp.Out_p
                End If
            Else
                Exit Function
            End If
        End If

        If iAns = CyrazoPolygonsComp.Out_p Or iAns = CyrazoPolygonsComp.Cross_p Then
            If FindVertexMinMaxArr(xMainV, yMainV, xmain, ymain, xmaxmain, ymaxmain) Then
                If FindVertexMinMaxArr(xV1, yV1, xmince, ymince, xmaxce, ymaxce) Then
                    ' Compares the two FindVertexMinMaxArr results crosswise (main's third value
                    ' against the other's first, fourth against second, and the reverse) with
                    ' exact equality, so bounding boxes sharing a side count as external contact.
                    If xmaxmain = xmince Or ymaxmain = ymince Or xmain = xmaxce Or ymain = ymaxce Then
                        iAns = CyrazoPolygonsComp.ExtContact_p
                    End If
                End If
            End If
        End If

        ComparePolygons = True

        Exit Function

error_handler:
        ShowErrorMessage(Err.Description, "Function ComparePolygons", "cMath.vb")
        Resume Next

    End Function

    ''' <summary>
    ''' Unpacks a flat 1-based list of x,y,z triples into 1-based point arrays and closes the ring.
    ''' For example, an upper bound of 9 gives 3 points, plus a copy of the first point, so 4
    ''' entries. It fails when the upper bound is 0, is not a multiple of 3, or gives fewer than 3
    ''' points.
    ''' </summary>
    Public Function GetCyrazoShapeVertices(ByRef xyz() As Double, ByRef xV() As Double, ByRef yV() As Double, ByRef zV() As Double) As Boolean


        On Error GoTo error_handler

        Dim n As Short
        Dim nn As Integer
        Dim m As Integer

        GetCyrazoShapeVertices = False

        nn = UboundDblX(xyz)
        If nn = 0 Or nn Mod 3 <> 0 Then Exit Function

        nn = nn / 3

        If nn <= 2 Then Exit Function

        ReDim xV(nn)
        ReDim yV(nn)
        ReDim zV(nn)

        m = 0
        For n = 1 To nn
            m = m + 1
            xV(n) = xyz(m)
            m = m + 1
            yV(n) = xyz(m)
            m = m + 1
            zV(n) = xyz(m)
        Next n

        ' The ring is closed only if the first and last points differ in x and y. z is not
        ' compared.
        If FnSamePoint(xV(1), yV(1), xV(nn), yV(nn)) = 0 Then
            n = nn + 1
            ReDim Preserve xV(n)
            ReDim Preserve yV(n)
            ReDim Preserve zV(n)
            xV(n) = xV(1)
            yV(n) = yV(1)
            zV(n) = zV(1)
        End If

        GetCyrazoShapeVertices = True

        Exit Function

error_handler:

        ShowErrorMessage(Err.Description, "Function GetCyrazoShapeVertices", "cMath.vb")

        Resume Next
    End Function

    ''' <summary>
    ''' Packs 1-based point arrays back into flat x,y,z triples, dropping a closing point that
    ''' repeats the first. For example, 4 entries with a closed ring give 3 triples and an xyz upper
    ''' bound of 9. It returns False when the three arrays differ in length.
    ''' </summary>
    Public Function SetCyrazoShapeVertices(ByRef xV() As Double, ByRef yV() As Double, ByRef zV() As Double, ByRef xyz() As Double) As Boolean

        On Error GoTo error_handler

        Dim n As Integer
        Dim nn As Integer
        Dim m As Integer

        nn = UboundDblX(xV)
        If Not nn = UboundDblX(yV) Or Not nn = UboundDblX(zV) Then Exit Function

        m = nn * 3

        If FnSamePoint(xV(1), yV(1), xV(nn), yV(nn)) = 1 Then
            m = m - 3
            nn = nn - 1
        End If

        ReDim xyz(m)
        m = 0
        For n = 1 To nn
            xyz(m + 1) = xV(n)
            xyz(m + 2) = yV(n)
            xyz(m + 3) = zV(n)
            m = m + 3
        Next n

        SetCyrazoShapeVertices = True


        Exit Function

error_handler:
        ShowErrorMessage(Err.Description, "Function SetCyrazoShapeVertices", "cMath.vb")
        Resume Next

    End Function
    ''' <summary>
    ''' Reports which side of the line through (x1,y1)-(x2,y2) the point (x,y) lies on, from the
    ''' sign of the line equation Ax + By + c.
    ''' </summary>
    Public Function GetSign(ByVal x1 As Double, ByVal y1 As Double, ByVal x2 As Double, ByVal y2 As Double, ByVal x As Double, ByVal y As Double) As Double

        On Error GoTo error_handler

        Dim A As Double
        Dim B As Double
        Dim c As Double
        Dim n As Double

        LineEquation(x1, y1, x2, y2, A, B, c)

        n = A * x + B * y + c

        ' A point exactly on the line counts as +1.
        If n >= 0 Then
            GetSign = 1
        Else
            GetSign = -1
        End If

        Exit Function
error_handler:

        ShowErrorMessage(Err.Description, "Function GetSign", "cMath.vb")
        Resume Next

    End Function


    ''' <summary>
    ''' Moves Dist from (Xc,Yc) along Angle, in the angle units taken by FnCos and FnSin, which
    ''' MakeHatch uses with angles compared against 90 and 180.
    ''' </summary>
    Public Sub PolarPoint(ByRef Xc As Double, ByRef Yc As Double, ByRef Dist As Double, ByRef Angle As Double, ByRef xNew As Double, ByRef yNew As Double)

        On Error GoTo error_handler

        xNew = Xc + Dist * FnCos(Angle)
        yNew = Yc + Dist * FnSin(Angle)

        Exit Sub
error_handler:

        ShowErrorMessage(Err.Description, "Sub PolarPoint", "cMath.vb")
        Resume Next

    End Sub

    ''' <summary>
    ''' Projects (x,y) onto the horizontal or vertical line through (Xc,Yc), whichever is closer to
    ''' the point's direction. It returns True when the point moved. For example, centre (0,0) and
    ''' point (5,2) give (5,0).
    ''' </summary>
    Public Function OrthoPoint(ByRef Xc As Double, ByRef Yc As Double, ByRef x As Double, ByRef y As Double, ByRef NewX As Double, ByRef NewY As Double) As Boolean

        On Error GoTo error_handler

        Dim dx As Double
        Dim dy As Double

        NewX = x
        NewY = y
        dx = Math.Abs(x - Xc)
        dy = Math.Abs(y - Yc)
        ' When dx equals dy the vertical line wins, so NewX becomes Xc.
        If dx > dy Then
            NewY = Yc
        Else
            NewX = Xc
        End If
        If NewY <> y Or NewX <> x Then
            OrthoPoint = True
        Else
            OrthoPoint = False
        End If

        Exit Function

error_handler:
        ShowErrorMessage(Err.Description, "Function OrthoPoint", "cMath.vb")
        Resume Next

    End Function

    ''' <summary>
    ''' Snaps (x,y) with DoStrogXY using steps SnapMdx and SnapMdy, returning DoStrogXY's result.
    ''' </summary>
    Public Function SnapPoint(ByRef SnapMdx As Double, ByRef SnapMdy As Double, ByRef x As Double, ByRef y As Double, ByRef NewX As Double, ByRef NewY As Double) As Boolean

        On Error GoTo error_handler

        NewX = x
        NewY = y


        ' A zero step on either axis disables snapping, and the point is returned unchanged with
        ' False.
        If SnapMdx * SnapMdy = 0 Then
            SnapPoint = False
            Exit Function
        End If

        SnapPoint = DoStrogXY(NewX, NewY, SnapMdx, SnapMdy)

        Exit Function

error_handler:

        ShowErrorMessage(Err.Description, "Function SnapPoint", "cMath.vb")
        Resume Next

    End Function
End Class
End Namespace
