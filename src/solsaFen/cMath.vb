' Snaps points to a grid, walks parallel coordinate arrays of line segments (clip search, chaining
' into a path, bounding box, nearest segment to a point), inverts a square matrix in place,
' intersects two 3D segments and offsets a polygon. Segment arrays are read from index 1 up to the
' count from UboundDblX, and one line's coordinates sit at the same index across the x1, y1, x2,
' y2 arrays. pIntersect3DLines takes its distances along each segment from KA and KB, and
' CopyInOut uses PointInPolygon to pick the side of each offset point. Most functions send runtime
' errors to ShowErrorMessage and then Resume Next, so the failing statement is skipped and
' execution carries on with whatever values were already set.
Imports System.Math
Namespace solsaFen
Partial Public Class cCyrazoMath

    ''' <summary>
    ''' Moves xNew and yNew in place to the nearest multiple of GridMdx and GridMdy and returns True
    ''' when at least one of them changed. A value already on the grid is left untouched and does
    ''' not count as a change.
    ''' </summary>
    Private Function DoStrogXY(ByRef xNew As Double, ByRef yNew As Double, ByRef GridMdx As Double, ByRef GridMdy As Double) As Boolean
        On Error GoTo ErrH
        Dim x1 As Double, x2 As Double, y1 As Double, y2 As Double
        Dim count As Short
        count = 0
        ' Int floors, so x1 and x2 bracket the value even when it is negative. Example: xNew = 7
        ' with step 5 gives 5 and 10, and 7 moves to 5. With xNew = -7 the candidates are -10 and
        ' -5, and -5 is nearer. A value exactly halfway, such as 7.5, goes to the upper candidate
        ' because the test is strict.
        x1 = Int(xNew / GridMdx) * GridMdx
        x2 = Int(xNew / GridMdx) * GridMdx + GridMdx

        If xNew <> x1 And xNew <> x2 Then
            If Abs(xNew - x1) < Abs(xNew - x2) Then
                xNew = x1
            Else
                xNew = x2
            End If
            count = count + 1
        End If

        y1 = Int(yNew / GridMdy) * GridMdy
        y2 = Int(yNew / GridMdy) * GridMdy + GridMdy

        If yNew <> y1 And yNew <> y2 Then
            If Abs(yNew - y1) < Abs(yNew - y2) Then
                yNew = y1
            Else
                yNew = y2
            End If
            count = count + 1
        End If

        If count <> 0 Then
            DoStrogXY = True
        Else
            DoStrogXY = False
        End If
        Exit Function
' Resume Next returns to the statement after the failing one, so the function can still finish
' with partly snapped values.
ErrH:
        Call ShowErrorMessage(Err.Description, "Function DoStrogXY", "cMath.vb")
        Resume Next
    End Function


    '/********************************************************************************************************************
    '   TYPE :   Function of class cMath
    '
    '   PARAMETERS :
    '       CLIP WINDOW (double):   eSelX1m, eSelY1m: First point
    '                               eSelX2m, eSelY2m: Second point
    '       VERTICES OF LINES TO CLIP (array of double):   UX1: X of first point of lines to clip
    '                                       UY1: Y of first point of lines to clip
    '                                       UX2: X of second point of lines to clip
    '                                       UY2: Y of second point of lines to clip
    '       lFoundClipLine (integer): index of the last found line, the search starts after it
    '       finWin (logic): passed to ClipLine / LineInBox
    '       DoClip (logic): True to clip the lines, False to only check if they are in the window
    '   PURPOSE :                            DESCRIPTION : Find the next line of the array that is clipped by the window
    '
    '   RETURNS :   True if a line was found, its index in lFoundClipLine
    '
    '   CALLED FUNCTIONS :   ClipLine, LineInBox
    '
    ' *********************************************************************************************************************/
    Public Function ClipArrayLines(eselx1m As Double, esely1m As Double, eselx2m As Double, esely2m As Double,
                                         ByRef ux1() As Double, ByRef uy1() As Double, ByRef ux2() As Double, ByRef uy2() As Double,
                                         Optional ByRef lFoundClipLine As Integer = Nothing,
                                         Optional ByRef finWin As Boolean = Nothing,
                                         Optional ByRef DoClip As Boolean = True) As Boolean

        On Error GoTo ErrH
        Dim x1 As Double, x2 As Double, y1 As Double, y2 As Double
        Dim ll As Integer, cnt As Integer
        Dim i As Integer, hasClipLine As Boolean
        ll = UboundDblX(ux1)
        If lFoundClipLine < 0 Then lFoundClipLine = 0
        If lFoundClipLine >= ll Then
            ClipArrayLines = False
        Else
            ' The scan resumes after the line reported by the previous call, so a caller can pass
            ' lFoundClipLine back unchanged to step through every qualifying line in turn.
            For i = lFoundClipLine + 1 To ll
                ' The coordinates are copied into locals, so any change ClipLine or LineInBox
                ' makes to x1, y1, x2, y2 stays here and never reaches the arrays.
                x1 = ux1(i)  'Assign values to x1, x2, y1, y2: coordinates of lines to clip
                y1 = uy1(i)
                x2 = ux2(i)
                y2 = uy2(i)

                ' With finWin False, the first line that passes the check is reported at once.
                ' With finWin True nothing is reported inside the loop: the first failing line
                ' ends the call with False, and only a run in which every remaining line passes
                ' reaches the code after the loop.
                If DoClip Then
                    If ClipLine(eselx1m, esely1m, eselx2m, esely2m, x1, y1, x2, y2, finWin) Then
                        'clipped line totally in window (finWin = True) Executing task for
                        'the current line
                        If Not finWin Then
                            lFoundClipLine = i
                            ClipArrayLines = True
                            Exit Function
                        End If
                    Else
                        'clipped line not totally in window Do nothing
                        If finWin Then Exit Function
                    End If
                Else
                    'DoClip = False. Check if line is in window
                    If LineInBox(eselx1m, esely1m, eselx2m, esely2m, x1, y1, x2, y2, finWin) Then
                        'line totally inside the box
                        If Not finWin Then
                            lFoundClipLine = i
                            ClipArrayLines = True
                            Exit Function
                        End If
                    Else
                        'clipped line not totally in window Do nothing
                        If finWin Then Exit Function
                    End If
                End If
            Next i
            ' The loop finished without returning early. With finWin set, every remaining line
            ' passed, so the last index is stored and True returned. With finWin clear, no line
            ' passed and the result stays False.
            If finWin Then
                lFoundClipLine = ll
                ClipArrayLines = True
            End If

        End If
        Exit Function
ErrH:
        Call ShowErrorMessage(Err.Description, "Function ClipArrayLines", "cMath.vb")
        Resume Next
    End Function

    ''' <summary>
    ''' Returns which end of line a matches either end of line b by IsSamePoint: 1 for a's first
    ''' point, 2 for its second, 0 when none does. b's first point is tried before its second, so a
    ''' line a that is b reversed gives 2.
    ''' </summary>
    Private Function HasSamelPoint(ByRef xa1 As Double, ByRef ya1 As Double, ByRef xa2 As Double, ByRef ya2 As Double,
                                         ByRef xb1 As Double, ByRef yb1 As Double, ByRef xb2 As Double, ByRef yb2 As Double) As Integer
        On Error GoTo ErrH
        If IsSamePoint(xa1, ya1, xb1, yb1) Then
            HasSamelPoint = 1
            Exit Function
        End If
        If IsSamePoint(xa2, ya2, xb1, yb1) Then
            HasSamelPoint = 2
            Exit Function
        End If

        If IsSamePoint(xa1, ya1, xb2, yb2) Then
            HasSamelPoint = 1
            Exit Function
        End If

        If IsSamePoint(xa2, ya2, xb2, yb2) Then
            HasSamelPoint = 2
            Exit Function
        End If
        HasSamelPoint = 0
        Exit Function
ErrH:
        Call ShowErrorMessage(Err.Description, "Function HasSamelPoint", "cMath.vb")
        Resume Next
    End Function

    '/********************************************************************************************************************
    '   TYPE :   Function of class cMath
    '
    '   PARAMETERS :
    '       LINES TO SORT (array of double):    x1()
    '                                           y1()
    '                                           z1()
    '                                           x2()
    '                                           y2()
    '                                           z2()
    '   PURPOSE :                            DESCRIPTION : sort array of lines so that next line starts with point of end of lines
    '
    '   CALLED FUNCTIONS :   HasSamelPoint, Swap
    '
    ' *********************************************************************************************************************/
    Public Function SortArrayLines(ByRef x1() As Double, ByRef y1() As Double, ByRef z1() As Double,
                                   ByRef x2() As Double, ByRef y2() As Double, ByRef z2() As Double) As Boolean
        On Error GoTo ErrH
        Dim llCount As Integer, lli As Integer, llj As Integer
        Dim retVal As Integer

        llCount = UboundDblX(x1)
        If llCount = 0 Then Return False
        If llCount = 1 Then Return True

        ' llj is the last line already placed in the chain. Each pass looks through the later
        ' lines for one sharing a point with either end of line llj, brings it to llj+1 with the
        ' shared point first, and advances llj. The first pass with no match ends the sort, so
        ' lines after a gap stay where they are and True is still returned.
        llj = 1
        While True
            lli = llj + 1
            While lli <= llCount
                retVal = HasSamelPoint(x1(lli), y1(lli), x2(lli), y2(lli), x1(llj), y1(llj), x2(llj), y2(llj))
                If retVal <> 0 Then
                    ' A line that touches by its second point is flipped, whether it is moved or
                    ' already sits at llj+1.
                    If lli <> llj + 1 Then ' means that lines are not in correct sequence =>move them 
                        ' A line touching by its first point is exchanged whole with the one at
                        ' llj+1, and both keep their direction.
                        If retVal = 1 Then
                            Swap(x1(lli), x1(llj + 1))
                            Swap(y1(lli), y1(llj + 1))
                            Swap(z1(lli), z1(llj + 1))

                            Swap(x2(lli), x2(llj + 1))
                            Swap(y2(lli), y2(llj + 1))
                            Swap(z2(lli), z2(llj + 1))
                        Else 'line lli must be flip line and line lli+1 
                            ' Crossing start and end during the swap puts line lli at llj+1
                            ' reversed, so its shared point becomes the start. The line that sat
                            ' at llj+1 moves to lli, also reversed.
                            Swap(x1(lli), x2(llj + 1))
                            Swap(y1(lli), y2(llj + 1))
                            Swap(z1(lli), z2(llj + 1))

                            Swap(x2(lli), x1(llj + 1))
                            Swap(y2(lli), y1(llj + 1))
                            Swap(z2(lli), z1(llj + 1))
                        End If
                    ElseIf retVal = 2 Then
                        Swap(x1(lli), x2(lli))
                        Swap(y1(lli), y2(lli))
                        Swap(z1(lli), z2(lli))
                    End If
                    llj = llj + 1
                    ' GoTo Lb1 skips the Exit While and restarts the outer loop with the new llj.
                    ' llj grows on each match, so the loop ends once no line lies past it.
                    GoTo Lb1
                End If
                lli = lli + 1
            End While
            ' No later line touches line llj, so the chain ends here.
            Exit While
Lb1:        'continue
        End While
        Return True

ErrH:
        Call ShowErrorMessage(Err.Description, "Function SortArrayLines", "cMath.vb")
        Resume Next
    End Function

    Public Function GetArrayLinesBorder(ByRef x1() As Double, ByRef y1() As Double, ByRef z1() As Double,
                                        ByRef x2() As Double, ByRef y2() As Double, ByRef z2() As Double,
                                        ByRef xMin As Double, ByRef yMin As Double, ByRef zMin As Double,
                                        ByRef xMax As Double, ByRef yMax As Double, ByRef zMax As Double) As Boolean
        On Error GoTo ErrH
        Dim llCount As Integer
        Dim lli As Integer
        llCount = UboundDblX(x1)
        ' With no lines the result is False and the bound outputs keep whatever the caller passed
        ' in.
        If llCount = 0 Then Return False
        GetArrayLinesBorder = True
        ' Only X and Y bounds are computed, and the Z outputs are never written. A single line
        ' returns the extents of that line.
        If llCount < 1 Then Exit Function
        For lli = 1 To llCount
            If lli = 1 Then
                xMin = x1(lli) : yMin = y1(lli)
                xMax = x1(lli) : yMax = y1(lli)

            End If
            If x1(lli) < xMin Then xMin = x1(lli)
            If y1(lli) < yMin Then yMin = y1(lli)
            If x1(lli) > xMax Then xMax = x1(lli)
            If y1(lli) > yMax Then yMax = y1(lli)
            If x2(lli) < xMin Then xMin = x2(lli)
            If y2(lli) < yMin Then yMin = y2(lli)
            If x2(lli) > xMax Then xMax = x2(lli)
            If y2(lli) > yMax Then yMax = y2(lli)
        Next
        Exit Function
ErrH:
        Call ShowErrorMessage(Err.Description, "Function GetArrayLinesBorder", "cMath.vb")
        Resume Next
    End Function
    ''' <summary>
    ''' Returns the index of the line whose point xs, ys (computed by VertFromPointToLine from the
    ''' point and that line) is accepted by CheckPointOnLine and lies nearest to (x, y). Returns 0
    ''' when there are no lines or none is accepted.
    ''' </summary>
    Public Function GetNearestArrayLineFromPoint(ByRef ax1() As Double, ByRef ay1() As Double, ByRef ax2() As Double, ByRef ay2() As Double,
                                                 ByRef x As Double, ByRef y As Double) As Integer
        On Error GoTo ErrH

        Dim lli As Integer
        Dim bFirst As Boolean
        Dim rez As Double
        Dim xs As Double, ys As Double
        Dim ux1 As Double, uy1 As Double, ux2 As Double, uy2 As Double
        Dim onLine As Double
        Dim llCount As Integer
        Dim dst As Double


        llCount = UboundDblX(ax1)
        If llCount = 0 Then Return 0
        For lli = 1 To llCount
            ux1 = ax1(lli)
            uy1 = ay1(lli)
            ux2 = ax2(lli)
            uy2 = ay2(lli)
            VertFromPointToLine(x, y, ux1, uy1, ux2, uy2, xs, ys)
            ' onLine is reset before each check so a result from an earlier line cannot carry
            ' over. A line whose computed point is rejected is skipped and can never be chosen.
            onLine = 0 : CheckPointOnLine(ux1, uy1, ux2, uy2, xs, ys, onLine)
            If onLine = 0 Then Continue For
            Distance(x, y, xs, ys, dst)
            ' The first accepted line seeds rez. After that only a strictly smaller distance
            ' replaces it, so on a tie the lower index wins.
            If Not bFirst Then
                rez = dst
                GetNearestArrayLineFromPoint = lli
                bFirst = True
            End If
            If rez > dst Then
                rez = dst
                GetNearestArrayLineFromPoint = lli
            End If

        Next


        Exit Function
ErrH:
        Call ShowErrorMessage(Err.Description, "Function GetNearestArrayLineFromPoint", "cMath.vb")
        Resume Next
    End Function
    ''' <summary>
    ''' Inverts a square matrix in place by Gauss-Jordan exchange steps over indices 1 to n, without
    ''' row exchanges; row and column 0 are never touched. Returns False for a non-square matrix, or
    ''' when a pivot is zero at its turn, in which case the original values are restored from M2.
    ''' </summary>
    Public Function InvertMatrix(ByRef Mat(,) As Double) As Boolean

        On Error GoTo ErrH
        Dim i As Short
        Dim j As Short
        Dim q As Short
        Dim n As Short
        Dim M2(,) As Double
        n = UBound(Mat, 1)
        If UBound(Mat, 2) <> n Then InvertMatrix = False : Exit Function

        ReDim M2(n, n)
        M2 = CType(Mat.Clone, Double(,))
        ' From here any runtime error also restores the saved copy and returns False instead of
        ' being reported.
        On Error GoTo ErrRoutine


        ' Example with [[1,2],[3,4]]: pivot 1 leaves row 1 as (1,2), sets Mat(2,2) = 4 - 2*3 = -2
        ' and Mat(2,1) = -3. Pivot -2 then gives Mat(2,1) = 1.5, Mat(1,1) = 1 - 1.5*2 = -2,
        ' Mat(1,2) = 1 and Mat(2,2) = -0.5, which is the inverse [[-2,1],[1.5,-0.5]].
        For i = 1 To n
            ' Pivots come only from the diagonal, in order. A zero there, as in [[0,1],[1,0]],
            ' takes the restore path.
            If Mat(i, i) = 0 Then GoTo ErrRoutine
            For j = 1 To n
                If j <> i Then
                    Mat(i, j) = Mat(i, j) / Mat(i, i)
                End If
            Next j
            For q = 1 To n
                If q <> i Then
                    For j = 1 To n
                        If j <> i Then
                            Mat(q, j) = Mat(q, j) - Mat(i, j) * Mat(q, i)
                        End If
                    Next j
                End If
            Next q
            ' Column i is rewritten only after the elimination above has used its old values as
            ' multipliers. Doing it earlier would corrupt that update.
            For q = 1 To n
                If q <> i Then
                    Mat(q, i) = -Mat(q, i) / Mat(i, i)
                End If
            Next q
            ' The steps above read the pivot before it is replaced by its reciprocal, so this step
            ' must stay last.
            Mat(i, i) = 1 / Mat(i, i)
        Next i
        InvertMatrix = True
        Exit Function
ErrRoutine:
        Mat = M2
        InvertMatrix = False
        Exit Function
ErrH:
        Call ShowErrorMessage(Err.Description, "Function InvertMatrix", "cMath.vb")
        Resume Next
    End Function


    '/********************************************************************************************************************
    '   TYPE :   Function of class cMath
    '
    '   PARAMETERS :
    '       ax1, ay1, az1   Double  first point of first line
    '       ax2, ay2, az2   Double  second point of first line
    '       ax3, ay3, az3   Double  first point of second line
    '       ax4, ay4, az4   Double  second point of second line
    '
    '   CALLED BY :    pIntersect3DLines
    '
    ' *********************************************************************************************************************/
    Private Function KA(ax1 As Double, ay1 As Double, az1 As Double,
                        ax2 As Double, ay2 As Double, az2 As Double,
                        ax3 As Double, ay3 As Double, az3 As Double,
                        ax4 As Double, ay4 As Double, az4 As Double) As Double
        ' The repeated term ax1*(ax3-ax4)+ax2*(-ax3+ax4)+... is the dot product (p1-p2)·(p3-p4),
        ' and ax1^2+ax2*ax3-ax1*(ax2+ax3)+... is (p1-p2)·(p1-p3). The final factor, 4 minus 4
        ' times that first dot squared over both squared lengths, is four times one minus the
        ' squared cosine between the directions. It reaches zero for parallel lines, and a
        ' zero-length line also divides by zero.
        On Error GoTo ErrH

        ' pIntersect3DLines uses this as the distance from p1 along the first line. Example:
        ' (0,0,0)-(2,0,0) against (1,-1,0)-(1,1,0) has a cross dot of 0 and (p1-p2)·(p1-p3) = 2,
        ' so KA = 2/2 = 1, the distance to (1,0,0).
        KA = (Math.Pow(ax1, 2.0#) + ax2 * ax3 - ax1 * (ax2 + ax3) + Math.Pow(ay1, 2.0#) - ay1 * ay2 - ay1 * ay3 + ay2 * ay3 + Math.Pow(az1, 2.0#) - az1 * az2 - az1 * az3 + az2 * az3) / Math.Sqrt(Math.Pow(ax1 - ax2, 2.0#) + Math.Pow(ay1 - ay2, 2.0#) + Math.Pow(az1 - az2, 2.0#)) + (ax1 * (ax3 - ax4) + ax2 * (-ax3 + ax4) + ay1 * ay3 - ay2 * ay3 - ay1 * ay4 + ay2 * ay4 + az1 * az3 - az2 * az3 - az1 * az4 + az2 * az4) * (4.0# * (Math.Pow(ax1, 2.0#) + ax2 * ax3 - ax1 * (ax2 + ax3) + Math.Pow(ay1, 2.0#) - ay1 * ay2 - ay1 * ay3 + ay2 * ay3 + Math.Pow(az1, 2.0#) - az1 * az2 - az1 * az3 + az2 * az3) * (ax1 * (ax3 - ax4) + ax2 * (-ax3 + ax4) + ay1 * ay3 - ay2 * ay3 - ay1 * ay4 + ay2 * ay4 + az1 * az3 - az2 * az3 - az1 * az4 + az2 * az4) / ((Math.Pow(ax1 - ax2, 2.0#) + Math.Pow(ay1 - ay2, 2.0#) + Math.Pow(az1 - az2, 2.0#)) * Math.Sqrt(Math.Pow(ax3 - ax4, 2.0#) + Math.Pow(ay3 - ay4, 2.0#) + Math.Pow(az3 - az4, 2.0#))) + 4.0# * (Math.Pow(ax3, 2.0#) - ax3 * ax4 + ax1 * (-ax3 + ax4) - ay1 * ay3 + Math.Pow(ay3, 2.0#) + ay1 * ay4 - ay3 * ay4 - az1 * az3 + Math.Pow(az3, 2.0#) + az1 * az4 - az3 * az4) / Math.Sqrt(Math.Pow(ax3 - ax4, 2.0#) + Math.Pow(ay3 - ay4, 2.0#) + Math.Pow(az3 - az4, 2.0#))) / (Math.Sqrt(Math.Pow(ax1 - ax2, 2.0#) + Math.Pow(ay1 - ay2, 2.0#) + Math.Pow(az1 - az2, 2.0#)) * Math.Sqrt(Math.Pow(ax3 - ax4, 2.0#) + Math.Pow(ay3 - ay4, 2.0#) + Math.Pow(az3 - az4, 2.0#)) * (4.0# - 4.0# * Math.Pow(ax1 * (ax3 - ax4) + ax2 * (-ax3 + ax4) + ay1 * ay3 - ay2 * ay3 - ay1 * ay4 + ay2 * ay4 + az1 * az3 - az2 * az3 - az1 * az4 + az2 * az4, 2.0#) / ((Math.Pow(ax1 - ax2, 2.0#) + Math.Pow(ay1 - ay2, 2.0#) + Math.Pow(az1 - az2, 2.0#)) * (Math.Pow(ax3 - ax4, 2.0#) + Math.Pow(ay3 - ay4, 2.0#) + Math.Pow(az3 - az4, 2.0#)))))

        Exit Function
ErrH:
        Call ShowErrorMessage(Err.Description, "Function KA", "cMath.vb")
        Resume Next
    End Function

    '/********************************************************************************************************************
    '   TYPE :   Function of class cMath
    '
    '   PARAMETERS :
    '       ax1, ay1, az1   Double  first point of first line
    '       ax2, ay2, az2   Double  second point of first line
    '       ax3, ay3, az3   Double  first point of second line
    '       ax4, ay4, az4   Double  second point of second line
    '
    '   CALLED BY :    pIntersect3DLines
    '
    ' *********************************************************************************************************************/
    Private Function KB(ax1 As Double, ay1 As Double, az1 As Double,
                        ax2 As Double, ay2 As Double, az2 As Double,
                        ax3 As Double, ay3 As Double, az3 As Double,
                        ax4 As Double, ay4 As Double, az4 As Double) As Double
        On Error GoTo ErrH

        ' Uses KA's terms plus (p3-p4)·(p3-p1), written as ax3^2-ax3*ax4+ax1*(-ax3+ax4)+..., and
        ' serves as the distance from p3 along the second line. For the example in KA the
        ' numerator is 4*(0,-2,0)·(1,-1,0)/2 = 4 and the denominator is 4, giving 1, again the
        ' distance to (1,0,0).
        KB = (4.0# * (Math.Pow(ax1, 2.0#) + ax2 * ax3 - ax1 * (ax2 + ax3) + Math.Pow(ay1, 2.0#) - ay1 * ay2 - ay1 * ay3 + ay2 * ay3 + Math.Pow(az1, 2.0#) - az1 * az2 - az1 * az3 + az2 * az3) * (ax1 * (ax3 - ax4) + ax2 * (-ax3 + ax4) + ay1 * ay3 - ay2 * ay3 - ay1 * ay4 + ay2 * ay4 + az1 * az3 - az2 * az3 - az1 * az4 + az2 * az4) / ((Math.Pow(ax1 - ax2, 2.0#) + Math.Pow(ay1 - ay2, 2.0#) + Math.Pow(az1 - az2, 2.0#)) * Math.Sqrt(Math.Pow(ax3 - ax4, 2.0#) + Math.Pow(ay3 - ay4, 2.0#) + Math.Pow(az3 - az4, 2.0#))) + 4.0# * (Math.Pow(ax3, 2.0#) - ax3 * ax4 + ax1 * (-ax3 + ax4) - ay1 * ay3 + Math.Pow(ay3, 2.0#) + ay1 * ay4 - ay3 * ay4 - az1 * az3 + Math.Pow(az3, 2.0#) + az1 * az4 - az3 * az4) / Math.Sqrt(Math.Pow(ax3 - ax4, 2.0#) + Math.Pow(ay3 - ay4, 2.0#) + Math.Pow(az3 - az4, 2.0#))) / (4.0# - 4.0# * Math.Pow(ax1 * (ax3 - ax4) + ax2 * (-ax3 + ax4) + ay1 * ay3 - ay2 * ay3 - ay1 * ay4 + ay2 * ay4 + az1 * az3 - az2 * az3 - az1 * az4 + az2 * az4, 2.0#) / ((Math.Pow(ax1 - ax2, 2.0#) + Math.Pow(ay1 - ay2, 2.0#) + Math.Pow(az1 - az2, 2.0#)) * (Math.Pow(ax3 - ax4, 2.0#) + Math.Pow(ay3 - ay4, 2.0#) + Math.Pow(az3 - az4, 2.0#))))

        Exit Function
ErrH:
        Call ShowErrorMessage(Err.Description, "Function KB", "cMath.vb")
        Resume Next
    End Function

    '/********************************************************************************************************************
    '   TYPE :   Function of class cMath
    '
    '   PARAMETERS :
    '       p1()   Double
    '       p2()   Double
    '       p3()   Double
    '       p4()   Double        
    '        tolerance (float)
    '
    '   PURPOSE : check if 2 3D lines are intersecting (return points of intersection or no points)
    '
    '   RETURNS : array of intersecting point or array with one empty point
    '
    '   CALLED FUNCTIONS :   KA, KB
    '
    '               NOTES    : if lines are touching at their end points that last points are not returned
    '
    ' *********************************************************************************************************************/
    Private Function pIntersect3DLines(p1() As Double, p2() As Double, p3() As Double, p4() As Double, toler As Double) As Double()

        On Error GoTo ErrH

        Dim ax1 As Double : Dim ay1 As Double : Dim az1 As Double
        Dim ax2 As Double : Dim ay2 As Double : Dim az2 As Double
        Dim ax3 As Double : Dim ay3 As Double : Dim az3 As Double
        Dim ax4 As Double : Dim ay4 As Double : Dim az4 As Double
        Dim d01 As Double : Dim d02 As Double : Dim d03 As Double
        Dim d04 As Double : Dim d12 As Double : Dim d34 As Double
        Dim dist1 As Double : Dim dist2 As Double

        Dim px As Double : Dim py As Double : Dim pz As Double
        Dim bl1 As Boolean
        Dim bl2 As Boolean
        Dim ix As Long
        Dim LineDist As Double
        Dim lPt1() As Double
        Dim lPt2() As Double
        Dim rez() As Double
        ReDim lPt1(2)
        ReDim lPt2(2)
        ' rez starts with a single element, and callers tell the outcomes apart by its upper
        ' bound: 0 for no intersection, 2 for one point, 5 for two points.
        ReDim rez(0)
        pIntersect3DLines = rez

        ax1 = p1(0)
        ay1 = p1(1)
        az1 = p1(2)
        ax2 = p2(0)
        ay2 = p2(1)
        az2 = p2(2)
        ax3 = p3(0)
        ay3 = p3(1)
        az3 = p3(2)
        ax4 = p4(0)
        ay4 = p4(1)
        az4 = p4(2)
        ' d01 + d02 equals LineDist only when p3 lies on segment p1-p2, by the triangle
        ' inequality. d03 + d04 does the same for p4.
        d01 = Sqrt((ax1 - ax3) ^ 2 + (ay1 - ay3) ^ 2 + (az1 - az3) ^ 2)
        d02 = Sqrt((ax3 - ax2) ^ 2 + (ay3 - ay2) ^ 2 + (az3 - az2) ^ 2)
        d03 = Sqrt((ax1 - ax4) ^ 2 + (ay1 - ay4) ^ 2 + (az1 - az4) ^ 2)
        d04 = Sqrt((ax4 - ax2) ^ 2 + (ay4 - ay2) ^ 2 + (az4 - az2) ^ 2)
        LineDist = Sqrt((ax2 - ax1) ^ 2 + (ay2 - ay1) ^ 2 + (az2 - az1) ^ 2)
        d34 = Sqrt((ax4 - ax3) ^ 2 + (ay4 - ay3) ^ 2 + (az4 - az3) ^ 2)

        Dim bPoint1 As Boolean
        Dim bPoint2 As Boolean
        bPoint1 = False : bPoint2 = False
        ' An end of the second segment lying on the first is returned directly, and both ends give
        ' six values, as with collinear overlapping segments. In that case the closed-form test
        ' below is skipped.
        If Abs(d01 + d02 - LineDist) < toler Then
            bPoint1 = True
            ' ReDim Preserve creates a new array, so the function result must be assigned again
            ' after filling it.
            ReDim Preserve rez(2)
            rez(0) = ax3 : rez(1) = ay3 : rez(2) = az3
            pIntersect3DLines = rez
        End If
        If Abs(d03 + d04 - LineDist) < toler Then
            If Not bPoint1 Then
                ReDim Preserve rez(2)
                rez(0) = ax4 : rez(1) = ay4 : rez(2) = az4
            Else
                ReDim Preserve rez(5)
                rez(3) = ax4 : rez(4) = ay4 : rez(5) = az4
            End If
            bPoint2 = True
            pIntersect3DLines = rez
        End If
        If bPoint2 Or bPoint1 Then Exit Function

        ' When the KA or KB denominator is exactly zero, Double division gives infinity or NaN
        ' rather than an error. Either value fails the range checks or makes distP NaN, so the
        ' one-element result comes back.
        dist1 = KA(ax1, ay1, az1, ax2, ay2, az2, ax3, ay3, az3, ax4, ay4, az4)
        dist2 = KB(ax1, ay1, az1, ax2, ay2, az2, ax3, ay3, az3, ax4, ay4, az4)

        ' dist1 must lie inside the first segment by more than toler at both ends, while dist2 may
        ' overshoot either end of the second segment by up to toler.
        If dist1 < toler Or dist1 > (LineDist - toler) Then
            Exit Function
        End If
        If dist2 < -toler Or dist2 > d34 + toler Then
            Exit Function
        End If

        ' Each candidate point is moved along its segment's unit direction by dist1 or dist2, and
        ' their midpoint is returned only when they are within toler of each other. In the KA
        ' example both points are (1,0,0), and so is the result.
        lPt1(0) = ax1 + (ax2 - ax1) / LineDist * dist1
        lPt1(1) = ay1 + (ay2 - ay1) / LineDist * dist1
        lPt1(2) = az1 + (az2 - az1) / LineDist * dist1

        lPt2(0) = ax3 + (ax4 - ax3) / d34 * dist2
        lPt2(1) = ay3 + (ay4 - ay3) / d34 * dist2
        lPt2(2) = az3 + (az4 - az3) / d34 * dist2
        Dim distP As Double

        distP = (Sqrt(Pow(lPt1(0) - lPt2(0), 2.0#) + Pow(lPt1(1) - lPt2(1), 2.0#) + Pow(lPt1(2) - lPt2(2), 2.0#)))

        If distP < toler Then
            ReDim rez(2)
            For ix = 0 To 2
                rez(ix) = (lPt1(ix) + lPt2(ix)) / 2.0#
            Next
            pIntersect3DLines = rez
            Exit Function
        End If


        Exit Function
ErrH:
        Call ShowErrorMessage(Err.Description, "Function pIntersect3DLines", "cMath.vb")
        Resume Next
    End Function
    ''' <summary>
    ''' Builds an offset copy of the closed polygon xV, yV. Each corner is moved OffsetDist divided
    ''' by FnSin of half the corner's angle gap, in the middle direction between its two edge
    ''' angles, and InOut picks the side: 1 keeps points inside, 2 outside, and any other value
    ''' never flips. Slot i of the result holds the moved vertex after i.
    ''' </summary>
    Public Function CopyInOut(ByRef OffsetDist As Double, ByRef InOut As Short, ByVal xV() As Double, ByVal yV() As Double, ByVal zV() As Double,
                 ByRef xV1() As Double, ByRef yV1() As Double, ByRef zV1() As Double) As Boolean

        On Error GoTo ErrH
        Dim ang1 As Double, ang2 As Double, ang3 As Double, ang4 As Double
        Dim ax As Double, ay As Double, axa As Double, aya As Double
        Dim x0 As Double, y0 As Double, x1 As Double, y1 As Double, x2 As Double, y2 As Double
        Dim xx0 As Double, yy0 As Double, xx1 As Double, yy1 As Double, xx2 As Double, yy2 As Double
        Dim x As Object, y As Object
        Dim InArea As Integer
        Dim j As Integer, i As Integer
        Dim i1 As Integer, j1 As Integer, j2 As Integer
        Dim zz As Double, amp1 As Object, amp2 As Double
        Dim ll As Integer
        Dim InOut1 As Short
        Dim ForInOut As Short
        ForInOut = 0
        ll = UboundDblX(xV)
        ' Fewer than three vertices returns False before the outputs are resized.
        If ll < 3 Then CopyInOut = False : Exit Function
        ReDim xV1(ll), yV1(ll), zV1(ll)
        For i = 1 To ll
            xx0 = xV(i) : yy0 = yV(i)
            ' Indices wrap around. With ll = 4, i = 3 uses i1 = 4 and j2 = 1, and i = 4 uses i1 =
            ' 1 and j2 = 2.
            If i = ll Then
                i1 = 1
            Else
                i1 = i + 1
            End If
            xx1 = xV(i1) : yy1 = yV(i1)
            xx2 = xV(i1) : yy2 = yV(i1)
            If i1 = ll Then
                j2 = 1
            Else
                j2 = i1 + 1
            End If
            x2 = xV(j2) : y2 = yV(j2)

            ' ang1 and ang3 are FindRealAngle results for the two edges meeting at vertex i1. They
            ' are ordered and their gap is folded to at most 180. The swap made while folding
            ' makes ang1 the larger, so ang1 plus half the gap crosses 360 and wraps: 10 and 350
            ' fold to a gap of 20 with ang1 = 350, and 350 + 10 wraps to 0.
            FindRealAngle(xx0, yy0, xx1, yy1, ang1)
            FindRealAngle(x2, y2, xx2, yy2, ang3)
            If ang1 > ang3 Then Swap(ang1, ang3)
            ang4 = ang3 - ang1
            If ang4 > 180 Then ang4 = 360 - ang4 : Swap(ang1, ang3)
            zz = ang4 / 2
            ' When FnSin of the half gap is 0 the step length is 0 and the vertex is copied
            ' unmoved.
            If FnSin(zz) <> 0 Then amp1 = OffsetDist / FnSin(zz) Else amp1 = 0
            zz = ang1 + zz
            If zz >= 360 Then zz = zz - 360
            x = xx1 + FnCos(zz) * amp1
            y = yy1 + FnSin(zz) * amp1
            InOut1 = 0
            ' The trial point is tested against the original polygon. If it fell on the unwanted
            ' side it is rebuilt 180 degrees round, on the other side of the vertex.
            If PointInPolygon(x, y, xV, yV) Then InOut1 = 1
            If (InOut1 = 1 And InOut = 2) Or (InOut1 = 0 And InOut = 1) Then
                zz = zz - 180
                If zz < 0 Then zz = 360 + zz
                x = xx1 + FnCos(zz) * amp1
                y = yy1 + FnSin(zz) * amp1
            End If
            xV1(i) = x
            yV1(i) = y
        Next i
        CopyInOut = True
        Exit Function
ErrH:
        Call ShowErrorMessage(Err.Description, "Function CopyInOut", "cMath.vb")
        Resume Next
    End Function

    ''' <summary>
    ''' Shifts coordinates to the bounding-box corner, scales the longer side to 100000 units and
    ''' flips Y. It then builds a GDI polygon region and asks PtInRegion about the rounded point.
    ''' </summary>
    Public Function PointInPolygon(ByVal X As Double, ByVal Y As Double, ByRef xV() As Double, ByRef yV() As Double) As Boolean

        ' Errors here are skipped without a report, and the result defaults to False.
        On Error Resume Next
        ' A one-vertex polygon matches only a point exactly equal to it.
        If UboundDblX(xV) = 1 Then
            If X = xV(1) And Y = yV(1) Then
                PointInPolygon = True
            Else
                PointInPolygon = False
            End If
            Exit Function
        End If

        Dim X1 As Double, Y1 As Double
        Dim x2 As Double, y2 As Double                 'border of the polygon
        Dim xcl1() As Double, ycl1() As Double         'copies of the polygon vertices
        Dim dL As Double, dW As Double                 'length and width of rectangle enclosing the polygon
        Dim rE As Double                               'bigger of dL and dW
        Dim deviceL As Double                          'scale to device units
        Dim points() As POINTAPI
        Dim xPix As Integer, yPix As Integer
        Dim hr As Integer   'handle of the region
        Dim ll As Integer, i As Integer

        If PointInVertices(X, Y, xV, yV, 0, 0, 0, 0) = True Then PointInPolygon = True : Exit Function

        ' Working on clones leaves the caller's arrays unshifted. X and Y are ByVal, so shifting
        ' them below stays local too.
        xcl1 = xV.Clone : ycl1 = yV.Clone : ll = UboundDblX(xcl1)


        VerticesBorder(xcl1, ycl1, X1, Y1, x2, y2)

        dL = x2 - X1 : dW = y2 - Y1
        If dL > dW Then rE = dL Else rE = dW
        ' When all vertices share one point there is no extent to scale, so the result is False.
        If rE = 0 Then Exit Function
        ' Example: a box 50 wide and 20 tall gives rE = 50 and deviceL = 2000, so a point at
        ' (25,10) from the corner maps to (50000, (20-10)*2000 = 20000). CInt rounds that point to
        ' whole units.
        deviceL = 100000 / rE
        For i = 1 To ll
            xcl1(i) = xcl1(i) - X1
            ycl1(i) = ycl1(i) - Y1
        Next i
        X = X - X1
        Y = Y - Y1
        ' A closing vertex that repeats the first is dropped. Fewer than three remaining vertices
        ' return False.
        If xcl1(1) = xcl1(ll) And ycl1(1) = ycl1(ll) Then ll = ll - 1
        If ll < 3 Then Exit Function
        ReDim points(ll - 1)
        For i = 1 To ll
            points(i - 1).X = xcl1(i) * deviceL
            ' The vertices and the test point are flipped the same way, so the flip does not
            ' change the answer.
            points(i - 1).Y = (dW - ycl1(i)) * deviceL
        Next i
        ' Fill mode 2 is WINDING in GDI, so areas covered by overlapping loops of a self-crossing
        ' outline count as inside.
        hr = LibApi.CreatePolygonRgn(points(0), ll, 2)
        xPix = CInt(X * deviceL)
        yPix = CInt((dW - Y) * deviceL)

        If LibApi.PtInRegion(hr, xPix, yPix) Then
            PointInPolygon = True
        End If
        ' The region handle is released on both outcomes.
        LibApi.DeleteObject(hr)


    End Function

    ''' <summary>
    ''' Straight-line distance between two 3D points. For example, (0,0,0) and (1,2,2) give 3.
    ''' </summary>
    Public Function GetDistance3D(x1 As Double, y1 As Double, z1 As Double, x2 As Double, y2 As Double, z2 As Double) As Double
        On Error GoTo ErrH
        Dim dL As Double
        dL = Math.Sqrt(Math.Pow(x1 - x2, 2.0#) + Math.Pow(y1 - y2, 2.0#) + Math.Pow(z1 - z2, 2.0#))
        Return dL
ErrH:
        Call ShowErrorMessage(Err.Description, "Function GetDistance3D", "cMath.vb")
        Resume Next
    End Function

End Class
End Namespace
