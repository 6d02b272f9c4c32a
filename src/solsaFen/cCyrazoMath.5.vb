Imports System.Math

Namespace solsaFen
Partial Public Class cCyrazoMath

    Function RegularPolygonArea(ByRef R As Double, ByRef nSides As Integer) As Double
        'ouput is area of regular polygon inscribed in circle of radius R
        'nSides - a side count

        On Error GoTo ErrorHandler
        ' Fewer than three sides returns 0 rather than raising.
        If nSides < 3 Then Return 0

        Dim iAngle As Double
        Dim iR As Double = R
        iAngle = 2 * pi / nSides
        ' Worked: nSides = 4 and R = 1 give 4 * 0.5 * sin(90°) = 2.
        RegularPolygonArea = nSides * (iR ^ 2 / 2) * Math.Sin(iAngle)

        Exit Function
ErrorHandler:
        ' Resume Next carries on after the failing statement, so the function still returns
        ' whatever was already set.
        ShowErrorMessage(Err.Description, "Function RegularPolygonArea", "cMath.vb")
        Resume Next

    End Function
    Function CirclePerimeter(ByRef R As Double) As Double

        On Error GoTo ErrorHandler
        Dim iR As Double = R

        CirclePerimeter = 2 * pi * iR
        Exit Function

ErrorHandler:
        ShowErrorMessage(Err.Description, "Function CirclePerimeter", "cMath.vb")
        Resume Next
    End Function
    Function CircleArea(ByRef R As Double) As Double

        On Error GoTo ErrorHandler
        Dim iR As Double = R

        CircleArea = pi * iR ^ 2
        Exit Function

ErrorHandler:
        ShowErrorMessage(Err.Description, "Function CircleArea", "cMath.vb")
        Resume Next
    End Function
    Function TransformVertices(ByRef mat2d As Double(,), ByRef xV() As Double, ByRef yV() As Double) As Boolean
        ' this function transform vertices according to given mat2dixx

        On Error GoTo ErrorHandler
        ' This replaces the handler above, so errors return False without a message.
        On Error GoTo ErrHandl

        Dim i As Integer

        ' Both arrays must share an upper bound, and index 0 is never transformed.
        If UboundDblX(xV) <> UboundDblX(yV) Then Return False


        For i = 1 To UboundDblX(xV)
            Transform2xy(xV(i), yV(i), mat2d)
        Next i

        Return True

ErrHandl:
        Return False
ErrorHandler:
        ShowErrorMessage(Err.Description, "Function TransformVertices", "cMath.vb")
        Resume Next
    End Function
    Private Sub Dejikena(ByRef ss As String)

        On Error GoTo ErrorHandler

        ss = RTrim(ss)
        Exit Sub

ErrorHandler:
        ShowErrorMessage(Err.Description, "Sub Dejikena", "cMath.vb")
        Resume Next

    End Sub

    Private Sub CheckClosedVertex(ByRef VertexSel As String)
        ' this sub check cosed vertex

        On Error GoTo ErrorHandler

        Dim rb As Double
        Dim firstStr As String
        Dim LastStr As String
        Dim fSame As Double
        Dim Xb1 As Double
        Dim Yb1 As Double
        Dim Xb2 As Double
        Dim Yb2 As Double

        ' An empty string is left as it is.
        If VertexSel = "" Then Exit Sub

        ' The first and last 16 characters, one vertex each, are compared. A last vertex equal to
        ' the first is dropped once.
        firstStr = Left(VertexSel, 16)
        LastStr = Right(VertexSel, 16)

        If firstStr = LastStr Then
            VertexSel = Mid(VertexSel, 1, Len(VertexSel) - 16)
            firstStr = ""
            LastStr = ""
            Exit Sub
        End If

        'this is endeded BUT WITh with SAMEE POINTS (ETS VREDIIIEEE!!!)


        rb = 1
        ' When the text differs, both ends are decoded and compared with FnSamePoint, so ends it
        ' treats as the same point are dropped too.
        Rcvs(Xb1, firstStr, rb)
        Rcvs(Yb1, firstStr, rb)
        firstStr = ""
        rb = 1
        Rcvs(Xb2, LastStr, rb)
        Rcvs(Yb2, LastStr, rb)
        LastStr = ""
        fSame = FnSamePoint(Xb1, Yb1, Xb2, Yb2)
        If fSame = 1 Then
            VertexSel = Mid(VertexSel, 1, Len(VertexSel) - 16)
        End If

        Exit Sub

ErrorHandler:
        ShowErrorMessage(Err.Description, "Sub CheckClosedVertex", "cMath.vb")
        Resume Next
    End Sub

    Private Sub MakeVertexStr(ByRef xV() As Double, ByRef yV() As Double, ByRef VertexSel As String)
        ' this sub make string from array verices
        On Error GoTo ErrorHandler
        Dim i As Integer
        ' This replaces the handler above, so on error the result is an empty string.
        On Error GoTo ErrorHandl

        VertexSel = ""
        For i = 1 To UboundDblX(xV)
            VertexSel = VertexSel & MKD(xV(i)) & MKD(yV(i))
        Next i

        Exit Sub

ErrorHandl:
        VertexSel = ""
        Exit Sub
ErrorHandler:
        ShowErrorMessage(Err.Description, "Sub MakeVertexStr", "cMath.vb")
        Resume Next
    End Sub

    Function PointInVertices(ByVal x As Double, ByVal y As Double, ByVal xV() As Double, ByVal yV() As Double,
                                Optional ByVal Minx As Double = 0, Optional ByVal Miny As Double = 0,
                                    Optional ByVal Maxx As Double = 0, Optional ByVal Maxy As Double = 0) As Boolean
        ' this function return true if point in 
        ' explode polyline figure to array of points
        On Error GoTo ErrorHandler

        ' All-zero default bounds, or any box with Maxx = Minx and Miny = Maxy, make the bounds be
        ' computed here. Passing real bounds skips that scan.
        If Maxx = Minx And Miny = Maxy Then
            FindVertexMinMaxArr(xV, yV, Minx, Miny, Maxx, Maxy)
        End If

        PointInVertices = PointInVertexArr(x, y, xV, yV, Minx, Miny, Maxx, Maxy)


        Exit Function

ErrorHandler:
        ShowErrorMessage(Err.Description, "Function PointInVertices", "cMath.vb")
        Resume Next
    End Function

    ' +++ VB2005-obsolete
    Function VerticesArea(ByVal xV() As Double, ByVal yV() As Double, ByRef Area As Double) As Boolean
        ' this function return 0 if not closed figure of vertices
        ' return area if closed figure and area
        ' and return 1 if close figuire and area
        On Error GoTo ErrorHandler
        ' This replaces the handler above, so errors return False silently.
        On Error GoTo HandlLbl

        Dim Acc As Double
        Dim Centx As Double
        Dim fClosed As Double
        Dim Centy As Double
        ' Area is zeroed first, so mismatched arrays report zero area.
        Area = 0
        If UboundDblX(xV) <> UboundDblX(yV) Then VerticesArea = False : Exit Function


        Acc = 5

        CentroidAndAreaArr(xV, yV, Centx, Centy, Area, fClosed)
        strogilS(Area, Acc)
        ' Area is returned in either case, but the result is True only when CentroidAndAreaArr
        ' reports a closed outline.
        If fClosed = 1 Then
            VerticesArea = True
        End If

        Exit Function
HandlLbl:
        VerticesArea = False
        Exit Function
ErrorHandler:
        ShowErrorMessage(Err.Description, "Function VerticesArea", "cMath.vb")
        Resume Next

    End Function
    ' +++ VB2005-obsolete
    Function VerticesPerimeter(ByRef xV() As Double, ByRef yV() As Double, ByRef Perimeter As Double) As Boolean
        ' this function return 0 if not closed figure of vertices
        ' return area if closed figure and area
        On Error GoTo ErrorHandler
        On Error GoTo HandlLbl

        Dim i As Integer
        Dim d As Double
        Dim lnDist As Double

        Perimeter = 0
        If UboundDblX(xV) <> UboundDblX(yV) Then VerticesPerimeter = False : Exit Function

        ' The last pass measures from vertex n-1 back to vertex 1 instead of to vertex n. For a
        ' closed outline that is the same edge. Worked: a 2 by 3 box from GetBoxVertices sums 3 +
        ' 2 + 3 + 2 = 10.
        For i = 1 To UboundDblX(xV) - 1
            d = 0
            If i <> UboundDblX(xV) - 1 Then
                d = DistanceX(xV(i), yV(i), xV(i + 1), yV(i + 1))
            Else
                If FnSamePoint(xV(i), yV(i), xV(1), yV(1)) = 0 Then
                    d = DistanceX(xV(i), yV(i), xV(1), yV(1))
                End If
            End If
            lnDist = lnDist + d
        Next i
        Perimeter = lnDist
        VerticesPerimeter = True

        Exit Function
HandlLbl:
        VerticesPerimeter = False
        Exit Function
ErrorHandler:
        ShowErrorMessage(Err.Description, "Function VerticesPerimeter", "cMath.vb")
        Resume Next
    End Function
    ' +++ VB2005-obsolete
    Function VerticesBorder(ByRef xV() As Double, ByRef yV() As Double, _
                                  ByRef Minx As Double, ByRef Miny As Double, _
                                  ByRef Maxx As Double, ByRef Maxy As Double) As Boolean
        ' this function return 0 vice verca versva
        ' explode polyline figure to array of points

        On Error GoTo ErrorHandler

        ' Mismatched arrays leave the bounds untouched.
        If UboundDblX(xV) <> UboundDblX(yV) Then Exit Function

        FindVertexMinMaxArr(xV, yV, Minx, Miny, Maxx, Maxy)
        VerticesBorder = True

        Exit Function

ErrorHandler:
        ShowErrorMessage(Err.Description, "Function VerticesBorder", "cMath.vb")
        Resume Next

    End Function
    ' +++ VB2005-obsolete
    Function VerticesCenter(ByRef xV() As Double, ByRef yV() As Double, _
                                  ByRef Xc As Double, ByRef Yc As Double) As Boolean
        ' this function return True if if its ellipse
        ' explode polyline figure to array of points

        On Error GoTo ErrorHandler
        On Error GoTo HandlLbl

        Dim Acc As Double
        Dim d As Double
        Dim fClosed As Double

        If UboundDblX(xV) <> UboundDblX(yV) Then VerticesCenter = False : Exit Function

        fClosed = 0
        Xc = 0
        Yc = 0
        CentroidAndAreaArr(xV, yV, Xc, Yc, d, fClosed)

        Acc = 5
        strogilS(Xc, Acc)
        strogilS(Yc, Acc)

        If fClosed = 1 Then
            VerticesCenter = True
        End If

        Exit Function
HandlLbl:
        VerticesCenter = False
        Exit Function
ErrorHandler:
        ShowErrorMessage(Err.Description, "Function VerticesCenter", "cMath.vb")
        Resume Next
    End Function
    Function CrossVertices(ByRef xV() As Double, ByRef yV() As Double) As Boolean
        ' this function return 1 if has colinear edge
        ' explode polyline figure to array of points

        On Error GoTo ErrorHandler

        CrossVertices = CheckCrossVertexArr(xV, yV)

        Exit Function

ErrorHandler:
        ShowErrorMessage(Err.Description, "Function CrossVertices", "cMath.vb")
        Resume Next
    End Function
    Function GetEllipseVertices(ByRef fx As Double, ByRef fy As Double, ByRef aR As Double, ByRef bR As Double, _
                                    ByRef nVert As Integer, ByRef xV() As Double, _
                                     ByRef yV() As Double, ByRef zV() As Double) As Boolean
        ' this function return double array with it center
        ' xV,yV and array dimension nVert + 1 

        On Error GoTo ErrorHandler
        On Error GoTo ErrHandl

        Dim n As Integer
        Dim cosA As Double
        Dim sinA As Double
        Dim sinA_cosB As Double
        Dim SinB_cosA As Double

        ' ellipse has minimum 4 vertices
        If nVert < 4 Or aR = 0 Or bR = 0 Then
            GetEllipseVertices = False
            Exit Function
        End If
        ' nVert is ByRef, so the caller's count grows by one. The arrays run 0 to nVert, and index
        ' 0 is unused.
        nVert = nVert + 1

        ReDim xV(nVert)
        ReDim yV(nVert)
        ReDim zV(nVert)

        ' form polyline

        'angle step
        Dim AngleStep As Double
        ' Worked: nVert = 5 on entry becomes 6, and the step is 360 / 4 = 90. Indices 1 to 5 get
        ' angles 0, 90, 180, 270 and 360, and index 6 copies index 1.
        AngleStep = 360 / (nVert - 1 - 1)
        ' sinA,cosA - calculate SinA and cosA
        cosA = FnCos(AngleStep)
        sinA = FnSin(AngleStep)
        ' Scaling the rotation by a/b and b/a keeps each step on the ellipse: (a cos t, b sin t)
        ' goes to (a cos(t+s), b sin(t+s)). Each point is built from the previous one, so rounding
        ' builds up around the loop.
        sinA_cosB = aR / bR * sinA
        SinB_cosA = bR / aR * sinA

        Dim x0, y0 As Double
        Dim x As Double
        Dim Y As Double
        Dim xi As Double
        Dim yi As Double
        Dim BulgeX As Double

        x0 = aR
        y0 = 0
        For n = 2 To nVert
            x = x0 * cosA - sinA_cosB * y0
            Y = SinB_cosA * x0 + y0 * cosA
            BulgeX = 0

            xi = x0 + fx
            yi = y0 + fy
            x = x + fx
            Y = Y + fy

            If n > 1 Then

                xV(n - 1) = xi
                yV(n - 1) = yi

            End If
            x0 = x
            y0 = Y

        Next n

        xV(nVert) = xV(1)
        yV(nVert) = yV(1)

        GetEllipseVertices = True
        Exit Function

ErrHandl:
        GetEllipseVertices = False
        Exit Function
ErrorHandler:
        ShowErrorMessage(Err.Description, "Function GetEllipseVertices", "cMath.vb")
        Resume Next
    End Function
    Function GetCircleVertices(ByRef fx As Double, ByRef fy As Double, ByRef R As Double, _
                                        ByRef nVert As Integer, ByRef xV() As Double, _
                                        ByRef yV() As Double, ByRef zV() As Double) As Boolean
        ' this function return double array with it center
        ' xV,yV and array dimension nVert + 1 
        On Error GoTo ErrorHandler

        ' circle has minimum 3 vertices + 1
        If R = 0 Then
            GetCircleVertices = False
            Exit Function
        End If
        GetCircleVertices = GetEllipseVertices(fx, fy, R, R, nVert, xV, yV, zV)
        Exit Function

ErrorHandler:
        ShowErrorMessage(Err.Description, "Function GetCircleVertices", "cMath.vb")
        Resume Next
    End Function
    Function GetBoxVertices(ByRef x0 As Double, ByRef y0 As Double, _
                     ByRef Width As Double, ByRef Height As Double, _
                       ByRef xV() As Double, ByRef yV() As Double, _
                           ByRef zV() As Double) As Boolean
        On Error GoTo ErrorHandler

        If Width = 0 Or Height = 0 Then
            GetBoxVertices = False
            Exit Function
        End If
        ' Indices 1 to 5 trace the corners from (x0, y0) up, right and down, and index 5 repeats
        ' index 1 to close the box. Index 0 is unused. Negative Width or Height is accepted; only
        ' zero is rejected.
        ReDim xV(5)
        ReDim yV(5)
        ReDim zV(5)

        xV(1) = x0
        yV(1) = y0

        xV(2) = x0
        yV(2) = y0 + Height

        xV(3) = x0 + Width
        yV(3) = y0 + Height

        xV(4) = x0 + Width
        yV(4) = y0

        xV(5) = x0
        yV(5) = y0

        GetBoxVertices = True

        Exit Function

ErrorHandler:
        ShowErrorMessage(Err.Description, "Function GetBoxVertices", "cMath.vb")
        Resume Next

    End Function
    Function GetRegularPolygonVertices(ByRef fx As Double, ByRef fy As Double, ByRef R As Double, _
                                        ByRef nVert As Integer, ByRef xV() As Double, _
                                        ByRef yV() As Double, ByRef zV() As Double) As Boolean
        ' this function return double array with it center
        ' xV,yV and array dimension nVert + 1
        On Error GoTo ErrorHandler

        ' regular polygon has minimum 3 vertices
        If nVert < 3 Or R = 0 Then
            GetRegularPolygonVertices = False
            Exit Function
        End If
        ' Unlike the ellipse, nVert is not changed here. Vertices go to 1..nVert, index nVert + 1
        ' repeats index 1, and index 0 is unused.
        ReDim xV(0 To nVert + 1)
        ReDim yV(0 To nVert + 1)
        ReDim zV(0 To nVert + 1)

        Dim i As Integer
        Dim cLength As Integer
        Dim cos1 As Double
        Dim sin1 As Double

        Dim AngleStep As Double
        ' Worked: nVert = 4 and R = 1 at the origin give (1,0), (0,1), (-1,0), (0,-1), then (1,0)
        ' again.
        AngleStep = 360 / nVert
        cos1 = FnCosD(AngleStep)
        sin1 = FnSinD(AngleStep)

        Dim x0, y0 As Double
        x0 = R
        y0 = 0
        cLength = nVert + 1

        Dim x As Double
        Dim Y As Double
        Dim xi As Double
        Dim yi As Double

        For i = 2 To cLength
            x = cos1 * x0 - sin1 * y0
            Y = sin1 * x0 + cos1 * y0
            xi = x0 + fx
            yi = y0 + fy
            x = x + fx
            Y = Y + fy
            xV(i - 1) = xi
            yV(i - 1) = yi
            x0 = x
            y0 = Y

        Next i

        xV(nVert + 1) = xV(1)
        yV(nVert + 1) = yV(1)

        GetRegularPolygonVertices = True
        Exit Function

ErrHandl:
        GetRegularPolygonVertices = False
        Exit Function
ErrorHandler:
        ShowErrorMessage(Err.Description, "Function GetRegularPolygonVertices", "cMath.vb")
        Resume Next

    End Function
    ' +++ VB2005-obsolete
    Function GetArcVertices(ByRef x1 As Double, ByRef y1 As Double, _
                            ByRef x2 As Double, ByRef y2 As Double, _
                            ByRef xc1 As Double, ByRef yc1 As Double, _
                            ByRef nVert As Integer, ByRef xV() As Double, _
                            ByRef yV() As Double, ByRef zV() As Double, _
                            Optional ByRef fClosed As Boolean = True _
                            ) As Boolean
        ' this function return double array with it center
        ' xV,yV and array dimension nVert + 1
        On Error GoTo ErrorHandler
        On Error GoTo ErHandl

        If nVert < 3 Then
            GetArcVertices = False : Exit Function
        End If

        Dim Ar1 As Double
        Dim Ar2 As Double

        Dim R1 As Double

        Dim Ac As Double

        ' The radius is taken from the start point only; the end point's distance to the centre is
        ' not used.
        Distance(x1, y1, xc1, yc1, R1)
        If R1 = 0 Then GetArcVertices = False : Exit Function

        FindRealAngle(x1, y1, xc1, yc1, Ar1)
        FindRealAngle(x2, y2, xc1, yc1, Ar2)
        ' Start and end at the same angle mean a full circle, and nVert then grows by one inside
        ' GetCircleVertices.
        If Abs(Ar1 - Ar2) < 0.00001 Then
            ' circle
            GetArcVertices = GetCircleVertices(xc1, yc1, R1, nVert, xV, yV, zV)
            Exit Function
        End If


        ' make control Point to third points of arc
        ' xm,ym - control points of arc
        If fClosed = True Then
            ' nVert is ByRef, so with fClosed the caller's count grows by one to hold the closing
            ' point.
            nVert = nVert + 1
        End If
        ReDim xV(nVert)
        ReDim yV(nVert)
        ReDim zV(nVert)

        ' The middle angle becomes the third point that tells Arc3Points which side of the circle
        ' to draw. When Ar1 >= Ar2 it is shifted by 180: Ar1 = 350 and Ar2 = 10 give 10 + 170 +
        ' 180 = 360, which lies between them through 0. Ar1 = 30 and Ar2 = 90 give 60.
        If Ar1 < Ar2 Then
            Ac = Ar1 + (Ar2 - Ar1) / 2
        Else
            Ac = Ar2 + (Ar1 - Ar2) / 2 + 180
        End If
        Dim xm, ym As Double
        xm = xc1 + FnCos(Ac) * R1
        ym = yc1 + FnSin(Ac) * R1
        Dim zm As Double
        zm = 0

        GetArcVertices = GetArc(x1, y1, 0, x2, y2, 0, xc1, yc1, 0, xm, ym, zm, nVert, xV, yV, zV, fClosed)
        Exit Function
ErHandl:
        GetArcVertices = False
        Exit Function
ErrorHandler:
        ShowErrorMessage(Err.Description, "Function GetArcVertices", "cMath.vb")
        Resume Next
    End Function

    ' +++ VB2005-obsolete
    Private Function GetArc(ByRef x1 As Double, ByRef y1 As Double, ByRef z1 As Double, _
                            ByRef x2 As Double, ByRef y2 As Double, ByRef z2 As Double, _
                            ByRef xc1 As Double, ByRef yc1 As Double, ByRef zc1 As Double, _
                            ByRef xr1 As Double, ByRef yr1 As Double, ByRef zr1 As Double, _
                            ByRef nVert As Integer, ByRef xV() As Double, _
                            ByRef yV() As Double, ByRef zV() As Double, _
                            ByRef fClosed As Boolean _
                            ) As Boolean
        Dim ArcPoints As Double
        Dim R As Double

        On Error GoTo ErrorHandler

        GetArc = False
        ' The point count comes from the array size set by the caller, which is nVert.
        ArcPoints = UboundDblX(xV)
        If ArcPoints < 3 Then Exit Function

        Distance(x1, y1, xc1, yc1, R)

        GetArc = Arc3Points(xc1, yc1, zc1, R, x1, y1, x2, y2, xr1, yr1, ArcPoints, xV, yV, zV, fClosed)
        Exit Function

ErrorHandler:
        ShowErrorMessage(Err.Description, "Function GetArc", "cMath.vb")
        Resume Next
    End Function

    Private Function Arc3Points(ByRef Xc As Double, ByRef Yc As Double, ByRef zc As Double, ByRef R As Double, _
                                ByRef Startx As Double, ByRef Starty As Double, _
                                ByRef Endx As Double, ByRef Endy As Double, _
                                ByRef NewX As Double, ByRef newY As Double, ByRef ArcPoints As Double, _
                                ByRef xV() As Double, ByRef yV() As Double, ByRef zV() As Double, _
                                ByRef fClosed As Boolean) As Boolean
        ' R < 1  здесь хранится максимальное кол-во точек дуги
        ' Startx или Starty - не равны нулю
        ' NewX - координатa Х третьей точки

        Dim z1 As Double
        Dim z2 As Double
        Dim xs As Double
        Dim ys As Double

        On Error GoTo ErrorHandler
        Dim xOld As Double
        Dim yOld As Double
        xOld = Startx
        yOld = Starty

        Dim i1 As Short
        Dim ss As Double
        Dim AngleStep As Double
        Dim Ak As Double
        Dim AngleStart As Double
        Dim AngleEnd As Double
        Dim Angle0 As Double
        Dim i As Double
        Dim iCnt As Short
        Dim iCntn As Short
        Dim ArcStepsd As Double

        ArcStepsd = ArcPoints
        If ArcStepsd <= 1 Then
            Exit Function
        End If

        'угол начального сегмента
        FindRealAngle(Startx, Starty, Xc, Yc, AngleStart)
        'угол конечного сегмента
        FindRealAngle(Endx, Endy, Xc, Yc, AngleEnd)

        'угол точкb newx
        FindRealAngle(NewX, newY, Xc, Yc, Angle0)

        ' дуга существует или нет
        If AngleStart > AngleEnd Then
            i1 = 1
        Else
            i1 = 0
        End If

        ' Start and end at the same angle give no arc, and the result stays False.
        If AngleStart = AngleEnd Then
            Exit Function
        End If

        ' возможно startx,starty,endx,endy перепутаны
        If i1 = 1 Then
            'swap startx,endx,starty,endy,anglestart,angleend
            Swap(Startx, Endx)
            Swap(Starty, Endy)
            Swap(AngleStart, AngleEnd)
        End If

        ' проверка на оборот через 360 градусов
        If Angle0 > AngleEnd Or Angle0 < AngleStart Then
            'swap startx,endx,starty,endy,anglestart,angleend
            Swap(Startx, Endx)
            Swap(Starty, Endy)
            Swap(AngleStart, AngleEnd)
            AngleEnd = 360 + AngleEnd

            If i1 = 1 Then
                i1 = 0
            Else
                i1 = 1
            End If
        End If

        ' шаг приращения угла
        If fClosed Then
            ' AngleStep is the number of steps in a full turn at this spacing, and Ak is the angle
            ' per step. A 90 degree span with 10 closed points gives 360 / 90 * 9 = 36 and Ak = 10
            ' degrees.
            AngleStep = 360 / (AngleEnd - AngleStart) * (ArcStepsd - 1)
        Else
            AngleStep = 360 / (AngleEnd - AngleStart) * ArcStepsd
        End If
        ' если разрешение больше 0.1 градуса, то результат в два раза больше
        If AngleStep > 3600 Then AngleStep = 2 * ArcPoints

        ' Above 3600 steps per turn, which is under 0.1 degree each, the count is replaced by
        ' twice ArcPoints before Ak is derived.
        Ak = 360 / AngleStep


        z1 = zc
        z2 = zc

        xs = 0
        ys = 0
        iCnt = 0
        iCntn = 0

        For i = AngleStart To AngleEnd Step Ak
            iCntn = iCntn + 1

            ss = i
            ' округление угла до 360 градусов
            If ss > 360 Then ss = ss - 360

            xs = Xc + R * FnCos(ss)
            ys = Yc + R * FnSin(ss)


            ' при первом проходе здесь определяются
            ' Startx и Starty
            If iCntn = 2 Then
                ' On the second pass, the point about to be written becomes the exact start
                ' coordinates rather than the computed one.
                xOld = Startx
                yOld = Starty
            End If

            ' Points are written one pass late, using the previous xs and ys. An exact repeat of
            ' the previous point is skipped once one point has been written.
            If iCntn > 1 Then

                ' точки отсекаем
                If xOld = xs And yOld = ys And iCnt <> 0 Then
                Else

                    Inc_iCnt(iCnt, ArcStepsd, xV, yV, zV)
                    xV(iCnt) = xOld
                    yV(iCnt) = yOld

                End If


            End If

            xOld = xs
            yOld = ys

        Next i
        If ArcStepsd >= 1 Then
            ' Index 1 is set to the exact start point.
            xV(1) = Startx
            yV(1) = Starty
        End If

        ' проверка на последнюю точку
        If xV(iCnt) <> Endx Or yV(iCnt) <> Endy Then
            Inc_iCnt(iCnt, ArcStepsd, xV, yV, zV)
            xV(iCnt) = Endx
            yV(iCnt) = Endy
        End If

        If fClosed Then
            Inc_iCnt(iCnt, ArcStepsd, xV, yV, zV)
            xV(iCnt) = Startx
            yV(iCnt) = Starty
        End If

        ' The arrays are cut to the points actually written, since Inc_iCnt may have grown them
        ' past ArcPoints.
        ReDim Preserve xV(iCnt)
        ReDim Preserve yV(iCnt)
        ReDim Preserve zV(iCnt)

        ' Startx through Endy are ByRef, so every swap above reaches the caller's variables. i1
        ' flips on each swap, so an odd count is undone here and the caller gets its ends back in
        ' their first order.
        If i1 = 1 Then
            'swap startx,endx,starty,endy
            Swap(Startx, Endx)
            Swap(Starty, Endy)
        End If
        If iCnt Then
            Arc3Points = True
        End If

        Exit Function

ErrorHandler:
        ShowErrorMessage(Err.Description, "Function Arc3Points", "cMath.vb")
        Resume Next
    End Function
    Private Sub Inc_iCnt(ByRef iCnt As Short, ByRef ArcPoints1 As Double, ByRef xV() As Double, ByRef yV() As Double, ByRef zV() As Double)

        ' save result to array xV(), yV(), zV()
        On Error GoTo ErHandl

        iCnt = iCnt + 1
        ' The arrays grow only when the count passes the current capacity, and the new capacity
        ' goes back through ArcPoints1. iCnt is Short, so more than 32767 points overflow.
        If iCnt > ArcPoints1 Then
            ReDim Preserve xV(iCnt)
            ReDim Preserve yV(iCnt)
            ReDim Preserve zV(iCnt)
            ArcPoints1 = iCnt
        End If
        Exit Sub
ErHandl:
        ShowErrorMessage(Err.Description, "Sub Inc_iCnt", "cMath.vb")
        Resume Next
    End Sub
    ''' <summary>
    ''' Half-angle formula: tan(th1/2) = sqrt((t-b)(t-c) / (t(t-a))), with t the half perimeter.
    ''' Worked: a = 3, b = 4, c = 5 give t = 6 and 2 * 1 / (6 * 3) = 1/9. Its root is 1/3, so th1 =
    ''' 2 * atan(1/3), about 36.87 degrees.
    ''' </summary>
    Private Sub FindA1(ByRef a As Double, ByRef b As Double, ByRef c As Double, ByRef th1 As Double, ByRef problem As Short)
        'Find angle th1 given a, b, and c for a triangle abc
        'Reference angle: Angle th1 lies opposite side a in triangle abc.

        ' test for a zero length side or angle
        On Error GoTo ErHandl

        If a * b * c = 0 Then problem = 1 : Exit Sub

        Dim t As Double
        Dim tc As Double
        Dim I As Double
        t = a + b + c
        t = t / 2
        tc = t * (t - a)
        ' check for isosoles triangle
        If tc = 0 Then problem = 1 : Exit Sub
        I = (t - b) * (t - c) / tc
        If I < 0 Then problem = 1 : Exit Sub
        I = Math.Sqrt(I)
        th1 = FnArcTan(I)
        th1 = th1 * 2
        Exit Sub
ErHandl:
        ShowErrorMessage(Err.Description, "Sub FindA1", "cMath.vb")
        Resume Next

    End Sub
    ''' <summary>
    ''' Trig selects the input: 1 is three sides, 2 is two sides with the enclosed angle in D2, and
    ''' 3 is two angles with the enclosed side. D1, D2 and d3 are ByRef, and modes 2 and 3 overwrite
    ''' them with computed sides that reach the caller's arguments. problem = 1 means the data gave
    ''' no triangle.
    ''' </summary>
    Private Sub SolveAnyTriangle(ByRef Trig As Double, ByRef D1 As Double, ByRef D2 As Double, ByRef d3 As Double, ByRef xV() As Double, ByRef yV() As Double, ByRef zV() As Double, ByRef problem As Short)
        ' define three vertices for triangle
        On Error GoTo ErHandl
        Dim th1 As Double
        ReDim xV(4)
        ReDim yV(4)
        ReDim zV(4)

        problem = 0
        ' test for reasonable triange data.

        If Trig = 1 Then
            ' We know all three sides.
            If D1 < 0 Or D2 < 0 Or d3 < 0 Then problem = 1 : Exit Sub

        ElseIf Trig = 2 Then

            ' We know two sides and the enclosed angle.
            Dim ta As Double
            ' The law of cosines gives the side opposite the angle. The swap then moves it into d3
            ' and puts the second given side in D2.
            ta = D1 ^ 2 + d3 ^ 2 - 2 * D1 * d3 * FnCos(D2)
            'test for reasonable triangle
            If ta < 0 Then problem = 1 : Exit Sub
            D2 = Math.Sqrt(ta)

            'rearrange sides
            Swap(D2, d3)
            ' now do a side angle side solution

        ElseIf Trig = 3 Then

            ' We know two angles and the enclosed side.
            Dim ta As Double
            Dim Bb As Double
            Dim B_Renamed As Double
            Dim c As Double
            Dim a As Double
            a = D2
            B_Renamed = d3
            c = D1
            ' The angles sum to 180, so the third angle follows, and the other sides come from the
            ' law of sines.
            Bb = 180 - c - B_Renamed
            ' check for div by zero
            If FnSin(c) = 0 Or FnSin(Bb) = 0 Then problem = 1 : Exit Sub
            ta = FnSin(Bb) / FnSin(c)

            ta = a / ta

            Dim tb As Double
            tb = ta * FnSin(B_Renamed) / FnSin(c)

            D1 = a
            D2 = ta
            d3 = tb

        Else
            Exit Sub
        End If

        ' ======================================================================
        ' All three sides are known now.
        ' ---------------------------------------------------------
        FindA1(D2, d3, D1, th1, problem)

        If problem = 1 Then Exit Sub

        ' A is placed at the origin and B on the +x axis at D1. C sits at angle th1, the angle at
        ' A opposite D2, at distance d3. Worked: D1 = 4, D2 = 5, d3 = 3 give th1 = 90 and vertices
        ' (0,0), (4,0), (0,3), with index 4 closing back to index 1.
        Dim xA As Double
        Dim yA As Double
        Dim xB As Double
        Dim yB As Double
        Dim xC As Double
        Dim yC As Double
        xA = 0
        yA = 0
        xB = D1
        yB = 0
        xC = xA + FnCos(th1) * d3
        yC = yA + FnSin(th1) * d3

        xV(1) = xA
        yV(1) = yA
        xV(2) = xB
        yV(2) = yB
        xV(3) = xC
        yV(3) = yC
        xV(4) = xA
        yV(4) = yA

        Exit Sub
ErHandl:
        ShowErrorMessage(Err.Description, "Sub SolveAnyTriangle", "cMath.vb")
        Resume Next

    End Sub
    Function GetTriangleVerticesABC(ByRef A1 As Double, ByRef B1 As Double, _
                                    ByRef c1 As Double, ByRef xV() As Double, _
                                    ByRef yV() As Double, ByRef zV() As Double, _
                                    Optional ByRef fClosed As Boolean = True _
                            ) As Boolean
        ' this function return double array with it center
        ' xV,yV and array dimension np1
        On Error GoTo ErrorHandler
        ' The later On Error replaces the first, so any error returns False without a message. A
        ' non-zero problem also leaves the result False.
        On Error GoTo ErHandl

        Dim Trig As Double
        Dim problem As Short

        Trig = 1
        problem = 0
        SolveAnyTriangle(Trig, A1, B1, c1, xV, yV, zV, problem)

        If problem = 0 Then
            GetTriangleVerticesABC = True
        End If
        Exit Function
ErHandl:
        GetTriangleVerticesABC = False
        Exit Function
ErrorHandler:
        ShowErrorMessage(Err.Description, "Function GetTriangleVerticesABC", "cMath.vb")
        Resume Next
    End Function
    Function GetTriangleVerticesAcB(ByRef A1 As Double, ByRef c As Double, _
                                    ByRef B1 As Double, ByRef xV() As Double, _
                                    ByRef yV() As Double, ByRef zV() As Double, _
                                     Optional ByRef fClosed As Boolean = True _
                                  ) As Boolean
        ' this function return double array with it center
        ' xV,yV and array dimension np1
        On Error GoTo ErrorHandler
        On Error GoTo ErHandl

        Dim Trig As Double
        Dim problem As Short

        Trig = 2
        problem = 0
        SolveAnyTriangle(Trig, A1, c, B1, xV, yV, zV, problem)

        If problem = 0 Then
            GetTriangleVerticesAcB = True
        End If
        Exit Function
ErHandl:
        GetTriangleVerticesAcB = False
        Exit Function
ErrorHandler:
        ShowErrorMessage(Err.Description, "Function GetTriangleVerticesAcB", "cMath.vb")
        Resume Next
    End Function
    Function GetTriangleVerticesbAc(ByRef b As Double, ByRef A1 As Double, _
                                    ByRef c As Double, ByRef xV() As Double, _
                                    ByRef yV() As Double, ByRef zV() As Double, _
                                     Optional ByRef fClosed As Boolean = True _
                                   ) As Boolean
        ' this function return double array with it center
        ' xV,yV and array dimension np1
        On Error GoTo ErrorHandler
        On Error GoTo ErHandl

        Dim Trig As Double
        Dim problem As Short

        Trig = 3
        problem = 0
        SolveAnyTriangle(Trig, b, A1, c, xV, yV, zV, problem)

        If problem = 0 Then
            GetTriangleVerticesbAc = True
        End If

        Exit Function
ErHandl:
        GetTriangleVerticesbAc = False
        Exit Function
ErrorHandler:
        ShowErrorMessage(Err.Description, "Function GetTriangleVerticesbAc", "cMath.vb")
        Resume Next

    End Function

    Function IsSamePoint(ByRef xa1 As Double, ByRef ya1 As Double, _
                              ByRef xb1 As Double, ByRef yb1 As Double) As Boolean
        On Error GoTo ErrorHandler
        ' True only when FnSamePoint returns exactly 1.
        If 1 <> FnSamePoint(xa1, ya1, xb1, yb1) Then
            IsSamePoint = False
        Else
            IsSamePoint = True
        End If
        Exit Function
ErrorHandler:
        ShowErrorMessage(Err.Description, "Function IsSamePoint", "cMath.vb")
        Resume Next
    End Function
End Class
End Namespace
