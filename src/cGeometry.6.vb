' Helpers for cGeometry that find the start, middle and end points of one selected entity, turn a
' spline into a polyline, convert between twips and pixels at the current DPI, size and centre a
' PictureBox on a twip window, and pick the entity under a clicked point. SelectFromPoint builds a
' small box around the click and tests it against each entity list in a fixed order, taking the
' first hit. RadiusGroup turns a mixed selection into line selections by exploding the other
' entities, then rounds every accepted line-line intersection. Most routines share the Geometry
' arrays and SelSet records, and treat blue-colored intersection points as hits.
Option Strict Off
Option Explicit On
Imports VB = Microsoft.VisualBasic
Imports System.Math
Imports devDept.Eyeshot.Entities 'make life easier
Imports devDept.Graphics         'make life easier
Imports devDept.Geometry
Imports devDept.Eyeshot
Imports devDept
Partial Class cGeometry


    ''' <summary>
    ''' 1440 twips make one inch, so dividing by the graphics DPI gives twips per pixel, e.g. 15 at
    ''' 96 DPI.
    ''' </summary>
    Private Const TWIPS_PER_INCH As Single = 1440

    ''' <summary>
    ''' Fills dPoints with the start, middle and end of the selected entity by asking the matching
    ''' Space routine for numDivs + 1 points spaced at half the entity length. For a line of length
    ''' 10 the spacing is 5 and the points fall at 0, 5 and 10 from P1. The last point argument is
    ''' P2 for lines, the point one degree past Angle1 for arcs and ellipses, and the second vertex
    ''' for splines and polylines. An insert yields only its base point. Any error is reported and
    ''' execution resumes at the next line.
    ''' </summary>
    Private Sub GeoSelEndMidPoints(ByRef MyGeo As Geometry, ByRef MySel As SelSet, ByRef dPoints() As CadPoint)
        On Error GoTo PROC_ERR

        Dim xTemp() As Double = Nothing, increment As Double, numDivs As Short = 2, Start As Short

        Start = MySel.Index
        With MySel
            Select Case .Type
                Case "Line"
                    SpaceLine(MyGeo.Lines(Start), MyGeo.Lines(Start).P1, LineLen(MyGeo.Lines(Start)) / numDivs, numDivs + 1, MyGeo.Lines(Start).P2, dPoints, xTemp)
                Case "Arc"
                    SpaceArc(MyGeo.Arcs(Start), ArcPt(MyGeo.Arcs(Start), MyGeo.Arcs(Start).Angle1), _
                        ArcLen(MyGeo.Arcs(Start)) / numDivs, numDivs + 1, ArcPt(MyGeo.Arcs(Start), MyGeo.Arcs(Start).Angle1 + 1), dPoints, xTemp)
                Case "Ellipse"
                    SpaceEllipse(MyGeo.Ellipses(Start), EllipsePt(MyGeo.Ellipses(Start), MyGeo.Ellipses(Start).Angle1), _
                        EllipseLen(MyGeo.Ellipses(Start)) / numDivs, numDivs + 1, EllipsePt(MyGeo.Ellipses(Start), MyGeo.Ellipses(Start).Angle1 + 1), dPoints, xTemp)
                Case "Spline"
                    SpaceSpline(MyGeo.Splines(Start), MyGeo.Splines(Start).Vertex(0), SplineLen(MyGeo.Splines(Start)) / numDivs, numDivs + 1, SplineToPolyLine(MyGeo.Splines(Start)).Vertex(1), dPoints, xTemp)
                Case "PolyLine"
                    SpacePolyLine(MyGeo.PolyLines(Start), MyGeo.PolyLines(Start).Vertex(0), PolyLineLen(MyGeo.PolyLines(Start)) / numDivs, numDivs + 1, MyGeo.PolyLines(Start).Vertex(1), dPoints, xTemp)
                Case "Insert"
                    ' Inserts have no length, so the single result is the base point, marked blue
                    ' with width 3.
                    ReDim dPoints(0)
                    dPoints(0) = MyGeo.Inserts(MySel.Index).Base
                    dPoints(0).Layer.Color = ColorTranslator.ToOle(Color.Blue)
                    dPoints(0).Layer.Width = 3
            End Select
        End With

PROC_EXIT:
        Return

PROC_ERR:
        ShowErrorMessage(Err.Description, "Sub GeoSelEndMidPoints", "cGeometry.vb")
        Resume Next

    End Sub

    ''' <summary>
    ''' Samples the spline into points with SplinePoints, then copies them in order into the vertex
    ''' array of the returned polyline, which takes the spline's layer.
    ''' </summary>
    Private Function SplineToPolyLine(ByRef MySPline As CadSpline) As CadPolyLine
        On Error GoTo PROC_ERR

        Dim dPoints() As CadPoint = Nothing, iCount As Short

        SplinePoints(MySPline, dPoints)

        SplineToPolyLine.Layer = MySPline.Layer
        ReDim Preserve SplineToPolyLine.Vertex(UBound(dPoints))
        For iCount = 0 To UBound(dPoints)
            SplineToPolyLine.Vertex(iCount) = dPoints(iCount)
        Next iCount

PROC_EXIT:
        Exit Function

PROC_ERR:
        ShowErrorMessage(Err.Description, "Function SplineToPolyLine", "cGeometry.vb")
        Resume Next

    End Function

    ''' <summary>
    ''' Starts at the first endpoint of the first entity and moves a very long horizontal probe line
    ''' up and down, then a vertical one left and right, one unit per step. Each probe stops at the
    ''' first position where SelectFromBox selects nothing. With an empty selection it leaves at
    ''' once.
    ''' </summary>
    Private Function ZZZ_OLD_GetExtents(ByRef MyGeo() As Geometry, ByRef GNum As Short)
        'locates a starting point and expands out from it until the geometry is completely surrounded
        On Error GoTo PROC_ERR

        Dim SelS() As SelSet = Nothing, SelH() As SelSet = Nothing, MyPt() As CadPoint = Nothing
        Dim SelH1 As SelSet, MySLine As New CadLine, Increment As Double = 10000000
        Dim X As Double = 1

        SelectAllGeo(SelS, MyGeo(GNum))
        ' isSelected is False when SelectAllGeo left SelS unallocated, so there is no starting
        ' point to probe from.
        If Not isSelected(SelS) Then Exit Function

        SelH1 = SelS(0)
        GeoSelEndPoints(MyGeo(GNum), SelH1, MyPt)

        'find upper left hand corner of geometry
        MySLine.P1.X = -1.0E+10
        MySLine.P2.X = 1.0E+10
        MySLine.P1.Y = MyPt(0).Y
        MySLine.P2.Y = MyPt(0).Y
        Call SelectFromBox(MySLine, MyGeo, GNum, SelH)
        While isSelected(SelH)
            MySLine.P1.Y -= X
            MySLine.P2.Y = MySLine.P1.Y
            Call SelectFromBox(MySLine, MyGeo, GNum, SelH)
        End While

        MySLine.P1.X = -1.0E+10
        MySLine.P2.X = 1.0E+10
        MySLine.P1.Y = MyPt(0).Y
        MySLine.P2.Y = MyPt(0).Y
        Call SelectFromBox(MySLine, MyGeo, GNum, SelH)
        While isSelected(SelH)
            MySLine.P1.Y += X
            MySLine.P2.Y = MySLine.P1.Y
            Call SelectFromBox(MySLine, MyGeo, GNum, SelH)
        End While

        'find far left corner of geometry
        MySLine.P1.Y = -1.0E+10
        MySLine.P2.Y = 1.0E+10
        MySLine.P1.X = MyPt(0).X
        MySLine.P2.X = MyPt(0).X
        Call SelectFromBox(MySLine, MyGeo, GNum, SelH)
        While isSelected(SelH)
            MySLine.P1.X += X
            MySLine.P2.X = MySLine.P1.X
            Call SelectFromBox(MySLine, MyGeo, GNum, SelH)
        End While

        MySLine.P1.Y = -1.0E+10
        MySLine.P2.Y = 1.0E+10
        MySLine.P1.X = MyPt(0).X
        MySLine.P2.X = MyPt(0).X
        Call SelectFromBox(MySLine, MyGeo, GNum, SelH)
        While isSelected(SelH)
            MySLine.P1.X -= X
            MySLine.P2.X = MySLine.P1.X
            Call SelectFromBox(MySLine, MyGeo, GNum, SelH)
        End While

PROC_EXIT:
        Exit Function

PROC_ERR:
        Resume Next

    End Function

    ''' <summary>
    ''' Twips covered by one horizontal pixel; at 96 DPI this is 1440 / 96 = 15.
    ''' </summary>
    Private Function TwipsPerPixelX() As Single

        TwipsPerPixelX = TWIPS_PER_INCH / _graphics.DpiX

    End Function

    ''' <summary>
    ''' Converts twips to pixels with the vertical DPI; 1440 twips at 96 DPI give 96 pixels.
    ''' </summary>
    Private Function TwipsToPixelsY(ByVal twips As Double) As Double
        TwipsToPixelsY = twips * _graphics.DpiY / TWIPS_PER_INCH
    End Function

    Private Function TwipsToPixelsX(ByVal twips As Double) As Double
        TwipsToPixelsX = twips * _graphics.DpiX / TWIPS_PER_INCH
    End Function

    Private Function PixelsToTwipsY(ByVal pixels As Double) As Double
        PixelsToTwipsY = pixels * TWIPS_PER_INCH / _graphics.DpiY
    End Function

    Private Function PixelsToTwipsX(ByVal pixels As Double) As Double
        PixelsToTwipsX = pixels * TWIPS_PER_INCH / _graphics.DpiX
    End Function

    ''' <summary>
    ''' Formats v with sFormat and then turns every comma into a period, so a comma decimal
    ''' separator such as in 1,5 reads as 1.5. Group separators are turned into periods as well.
    ''' </summary>
    Private Function NumberToString(ByVal v As Single, ByVal sFormat As String) As String
        Dim sText As String = v.ToString(sFormat)
        NumberToString = Replace(sText, ",", ".")
    End Function

    ''' <summary>
    ''' Puts zLine in order so P1 is the smaller X and Y, then positions and sizes Canvas from it. A
    ''' window with zero width or height changes nothing. The larger side of the window sets one
    ''' canvas dimension, and the other is scaled from the canvas client size by the canvas
    ''' height-to-width ratio in twips.
    ''' </summary>
    Private Sub Zoom(ByRef zLine As CadLine, ByRef Canvas As PictureBox)
        On Error GoTo PROC_ERR

        If zLine.P2.X < zLine.P1.X Then Swap(zLine.P1.X, zLine.P2.X)
        If zLine.P2.Y < zLine.P1.Y Then Swap(zLine.P1.Y, zLine.P2.Y)
        If zLine.P2.X = zLine.P1.X Then Exit Sub
        If zLine.P2.Y = zLine.P1.Y Then Exit Sub

        ' Y is negated because drawing Y grows upward while control coordinates grow downward, so
        ' the top edge P2.Y becomes the top position.
        Canvas.Location = New Drawing.Point(CInt(zLine.P1.X), CInt(-zLine.P2.Y))
        If Abs(zLine.P2.X - zLine.P1.X) > Abs(zLine.P2.Y - zLine.P1.Y) Then
            Canvas.Size = New Size(CInt(Abs(zLine.P2.X - zLine.P1.X)), CInt(PixelsToTwipsX(Canvas.ClientRectangle.Width) * (PixelsToTwipsY(Canvas.Height) / PixelsToTwipsX(Canvas.Width))))
        Else
            Canvas.Size = New Size(CInt(PixelsToTwipsY(Canvas.ClientRectangle.Height) * PixelsToTwipsX(Canvas.Width) / PixelsToTwipsY(Canvas.Height)), CInt(Abs(zLine.P2.Y - zLine.P1.Y)))
        End If

PROC_EXIT:
        Exit Sub

PROC_ERR:
        Resume Next
    End Sub

    ''' <summary>
    ''' Finds the midpoint of the extents returned by ZZ_OLD_GetExtents and builds a window of the
    ''' canvas client size in twips centred on it, then passes that window to Zoom. With extents
    ''' (0,0)-(100,50) and a 96-pixel client width at 96 DPI, the midpoint is (50,25) and X runs
    ''' from 50 - 720 to 50 + 720.
    ''' </summary>
    Private Sub Center(ByRef MyGeo() As Geometry, ByRef GNum As Short, ByRef zLine As CadLine, ByRef Canvas As PictureBox)
        Dim MidPt As CadPoint
        On Error GoTo PROC_ERR

        Dim MyExt As New CadLine

        MyExt = ZZ_OLD_GetExtents(MyGeo, GNum)
        MidPt.X = MyExt.P1.X + (MyExt.P2.X - MyExt.P1.X) / 2
        MidPt.Y = MyExt.P1.Y + (MyExt.P2.Y - MyExt.P1.Y) / 2
        zLine.P1.X = MidPt.X - PixelsToTwipsX(Canvas.ClientRectangle.Width) / 2
        zLine.P2.X = MidPt.X + PixelsToTwipsX(Canvas.ClientRectangle.Width) / 2
        zLine.P1.Y = MidPt.Y - PixelsToTwipsY(Canvas.ClientRectangle.Height) / 2
        zLine.P2.Y = MidPt.Y + PixelsToTwipsY(Canvas.ClientRectangle.Height) / 2
        Zoom(zLine, Canvas)

PROC_EXIT:
        Exit Sub

PROC_ERR:
        ShowErrorMessage(Err.Description, "Sub Center", "cGeometry.vb")
        Resume Next
    End Sub

    ''' <summary>
    ''' UBound raises an error on an array that was never dimensioned, so a selection array left as
    ''' Nothing jumps to Exit_Function and returns False. Any allocated array, even with one
    ''' element, returns True.
    ''' </summary>
    Private Function isSelected(ByRef MySel() As SelSet) As Boolean
        'returns true if something has been selected
        'returns false if nothing has been selected
        On Error GoTo PROC_ERR
        On Error GoTo Exit_Function
        Dim X As Short

        X = UBound(MySel)
        isSelected = True
        Exit Function
Exit_Function:
        isSelected = False
        Exit Function
PROC_ERR:
        ShowErrorMessage(Err.Description, "Function isSelected", "cGeometry.vb")
        Resume Next

    End Function

    ''' <summary>
    ''' Sums the straight distances between consecutive vertices. A polyline with one vertex gives 0
    ''' because the loop runs from 1 to 0.
    ''' </summary>
    Private Function PolyLineLen(ByRef MyPolyLine As CadPolyLine)
        On Error GoTo PROC_ERR
        Dim iCount As Short, Total As Double

        For iCount = 1 To UBound(MyPolyLine.Vertex)
            Total += PtLen(MyPolyLine.Vertex(iCount - 1), MyPolyLine.Vertex(iCount))
        Next iCount

PROC_EXIT:
        PolyLineLen = Total
        Exit Function

PROC_ERR:
        ShowErrorMessage(Err.Description, "Function PolyLineLen", "cGeometry.vb")
        Resume Next
    End Function

    ''' <summary>
    ''' Finds the first entity lying within about one pixel of SelPoint and returns its type and
    ''' index in MySel and the hit point in ActualPoint. The test order is points, lines, arcs,
    ''' ellipses, splines, polylines, text, faces and inserts, so a point wins over a line at the
    ''' same spot. Inserts report a hit without setting ActualPoint.
    ''' </summary>
    Private Function SelectFromPoint(ByRef Canvas As PictureBox, ByRef MyGeo() As Geometry, ByRef GNum As Short, _
                                     ByRef SelPoint As CadPoint, ByRef MySel As SelSet, ByRef ActualPoint As CadPoint) As Boolean
        Dim dX As Double
        Dim dY As Double
        On Error GoTo PROC_ERR
        Dim TempL1(3) As CadLine, j As Short, i As Short, temp As Short, iCount As Short, IPoint() As CadPoint = Nothing
        Dim T As Short, iPt(,) As CadPoint
        Dim MyAng As Double, MyPt As CadPoint, MySLine As CadLine, SelH() As SelSet = Nothing, MyGeo2() As Geometry = Nothing
        Dim STempGeo As CadLine

        ' dX and dY are the twips of one pixel, so the test box reaches one pixel to each side of
        ' the click.
        dX = TwipsPerPixelX()
        dY = PixelsToTwipsY(1)

        'creates a very thin box within which the object must lie
        TempL1(0).P1.X = SelPoint.X - dX
        TempL1(0).P1.Y = SelPoint.Y - dY
        TempL1(0).P2.X = SelPoint.X + dX
        TempL1(0).P2.Y = SelPoint.Y - dY
        TempL1(1).P1.X = SelPoint.X - dX
        TempL1(1).P1.Y = SelPoint.Y + dY
        TempL1(1).P2.X = SelPoint.X + dX
        TempL1(1).P2.Y = SelPoint.Y + dY
        TempL1(2).P1 = TempL1(0).P1
        TempL1(2).P2 = TempL1(1).P1
        TempL1(3).P1 = TempL1(0).P2
        TempL1(3).P2 = TempL1(1).P2

        ' STempGeo runs corner to corner across the box, and PtInBox and LineInBox use it as the
        ' box.
        STempGeo.P1 = TempL1(0).P1
        STempGeo.P2 = TempL1(1).P2

        'check points first
        With MyGeo(GNum)
            i = UBound(MyGeo(GNum).Points)
            For T = 0 To i
                If PtInBox(STempGeo, MyGeo(GNum).Points(T)) Then
                    MySel.Type = "Point"
                    MySel.Index = T
                    ActualPoint = MyGeo(GNum).Points(T)
                    SelectFromPoint = True
                    Exit Function
                End If
            Next T

            'check lines
            i = UBound(MyGeo(GNum).Lines)
            For T = 0 To i
                For iCount = 0 To 3
                    ' Each box edge is intersected with the line. Only intersection points the
                    ' intersect routine colored blue count as hits.
                    If LineLineIntersect(TempL1(iCount), MyGeo(GNum).Lines(T), IPoint) >= 0 Then
                        For temp = 0 To UBound(IPoint)
                            If IPoint(temp).Layer.Color = ColorTranslator.ToOle(Color.Blue) Then
                                MySel.Type = "Line"
                                MySel.Index = T
                                ActualPoint = IPoint(temp)
                                SelectFromPoint = True
                                Exit Function
                            End If
                        Next
                    End If
                Next iCount
            Next T

            'check arcs
            i = UBound(MyGeo(GNum).Arcs)
            For T = 0 To i
                For iCount = 0 To 3
                    If LineArcIntersect(TempL1(iCount), MyGeo(GNum).Arcs(T), IPoint) >= 0 Then
                        For temp = 0 To UBound(IPoint)
                            If IPoint(temp).Layer.Color = ColorTranslator.ToOle(Color.Blue) Then
                                MySel.Type = "Arc"
                                MySel.Index = T
                                ActualPoint = IPoint(temp)
                                SelectFromPoint = True
                                Exit Function
                            End If
                        Next temp
                    End If
                Next iCount
            Next T

            'check ellipses
            i = UBound(MyGeo(GNum).Ellipses)
            For T = 0 To i
                For iCount = 0 To 3
                    If LineEllipseIntersect(TempL1(iCount), MyGeo(GNum).Ellipses(T), IPoint) >= 0 Then
                        For temp = 0 To UBound(IPoint)
                            If IPoint(temp).Layer.Color = ColorTranslator.ToOle(Color.Blue) Then
                                MySel.Type = "Ellipse"
                                MySel.Index = T
                                ActualPoint = IPoint(temp)
                                SelectFromPoint = True
                                Exit Function
                            End If
                        Next temp
                    End If
                Next iCount
            Next T

            'check splines
            i = UBound(MyGeo(GNum).Splines)
            For T = 0 To i
                For iCount = 0 To 3
                    If SplineLineIntersect(MyGeo(GNum).Splines(T), TempL1(iCount), IPoint) >= 0 Then
                        For temp = 0 To UBound(IPoint)
                            If IPoint(temp).Layer.Color = ColorTranslator.ToOle(Color.Blue) Then
                                MySel.Type = "Spline"
                                MySel.Index = T
                                ActualPoint = IPoint(temp)
                                SelectFromPoint = True
                                Exit Function
                            End If
                        Next temp
                    End If
                Next iCount
            Next T

            'check polylines
            i = UBound(MyGeo(GNum).PolyLines)
            For T = 0 To i
                For iCount = 0 To 3
                    If PolyLineLineIntersect(MyGeo(GNum).PolyLines(T), TempL1(iCount), IPoint) >= 0 Then
                        For temp = 0 To UBound(IPoint)
                            If IPoint(temp).Layer.Color = ColorTranslator.ToOle(Color.Blue) Then
                                MySel.Type = "PolyLine"
                                MySel.Index = T
                                ActualPoint = IPoint(temp)
                                SelectFromPoint = True
                                Exit Function
                            End If
                        Next temp
                    End If
                Next iCount
            Next T

            'check text
            i = UBound(MyGeo(GNum).Text)
            For T = 0 To i
                ' Text is treated as a line along its angle from its start for its length, and it
                ' is picked when that line falls in the box.
                MySLine = cAngLine(MyGeo(GNum).Text(T).Angle, MyGeo(GNum).Text(T).Start, MyGeo(GNum).Text(T).Length, False)
                If LineInBox(STempGeo, MySLine) Then
                    MySel.Type = "Text"
                    MySel.Index = T
                    ActualPoint = MyGeo(GNum).Text(T).Start
                    SelectFromPoint = True
                    Exit Function
                End If
            Next T

            'check faces
            i = UBound(MyGeo(GNum).Faces)
            MySLine.P1 = TempL1(0).P1
            MySLine.P2 = TempL1(1).P2
            For T = 0 To i
                ' A face is picked when any of the three edges joining vertices 0, 1 and 2 falls
                ' in the box.
                If LineInBox(MySLine, VLine(MyGeo(GNum).Faces(T).Vertex(0).X, MyGeo(GNum).Faces(T).Vertex(0).Y, MyGeo(GNum).Faces(T).Vertex(1).X, MyGeo(GNum).Faces(T).Vertex(1).Y)) Or _
                    LineInBox(MySLine, VLine(MyGeo(GNum).Faces(T).Vertex(1).X, MyGeo(GNum).Faces(T).Vertex(1).Y, MyGeo(GNum).Faces(T).Vertex(2).X, MyGeo(GNum).Faces(T).Vertex(2).Y)) Or _
                    LineInBox(MySLine, VLine(MyGeo(GNum).Faces(T).Vertex(2).X, MyGeo(GNum).Faces(T).Vertex(2).Y, MyGeo(GNum).Faces(T).Vertex(0).X, MyGeo(GNum).Faces(T).Vertex(0).Y)) Then
                    MySel.Type = "Face"
                    MySel.Index = T
                    ActualPoint = MyGeo(GNum).Faces(T).Vertex(0)
                    SelectFromPoint = True
                    Exit Function
                End If
            Next T

            'check inserts
            i = UBound(.Inserts)
            MySLine.P1 = TempL1(0).P1
            MySLine.P2 = TempL1(1).P2
            For T = 0 To i
                ' Each insert is expanded into a temporary geometry set, MyGeo2, and box-selected
                ' at index 0, so a hit on any part of the insert picks it.
                CreateInsertGeo(MyGeo, .Inserts(T), MyGeo2)
                SelectFromBox(MySLine, MyGeo2, 0, SelH)
                If isSelected(SelH) Then
                    MySel.Type = "Insert"
                    MySel.Index = T
                    SelectFromPoint = True
                    Exit Function
                End If
            Next T

        End With

        SelectFromPoint = False

PROC_EXIT:
        Exit Function

PROC_ERR:
        ' Setting i to -1 lets Resume Next continue into a loop that then runs zero times. This
        ' happens when UBound fails on an entity array that was never allocated, so that entity
        ' type is skipped.
        i = -1
        Resume Next
    End Function

    ''' <summary>
    ''' Rounds every corner where two selected lines meet with radius rad. Non-line selections are
    ''' first exploded into lines appended to MyGeo.Lines. Then every pair of the resulting line
    ''' selections with a blue intersection point is passed to RadiusSelection, together with the
    ''' endpoint of each line closest to that point.
    ''' </summary>
    Private Sub RadiusGroup(ByRef MyGeo As Geometry, ByRef MySel() As SelSet, ByRef rad As Double)
        '////////4/18/02 - modified to be able to round all the interior corners of a shape - needed to get L soft passes
        On Error GoTo PROC_ERR

        Dim SelH() As SelSet = Nothing, iCount As Short, jCount As Short, temp As Short, mcount As Short, counter As Short
        Dim TLen As Short, IPoint() As CadPoint = Nothing, Pt1 As Short, Pt2 As Short, PTemp1() As CadPoint = Nothing
        Dim PTemp2() As CadPoint = Nothing

        '**************************************************
        '1. change any Ellipse, Arc, Polyline, Spline, PolyPolygon, Frame or Rectangle selection to a Line Selection
        '   so all you'll have to worry about is the Line sections
        TLen = UBound(MyGeo.Lines) + 1
        For iCount = 0 To UBound(MySel)
            If MySel(iCount).Type = "Line" Then
                ReDim Preserve SelH(counter)
                SelH(counter) = MySel(iCount)
                counter = counter + 1
            Else
                'explode the selection and add the newly exploded lines to the selection
                ExplodeSelection(MyGeo, MySel(iCount))
                'locate the new lines that we just exploded and add them to the selection
                For jCount = TLen To UBound(MyGeo.Lines)
                    ReDim Preserve SelH(counter)
                    SelH(counter).Type = "Line"
                    SelH(counter).Index = jCount
                    counter = counter + 1
                Next jCount
                TLen = UBound(MyGeo.Lines) + 1
            End If
        Next iCount


        '2. locate all intersecting lines and then add a radius at each of those intersection points
        For iCount = 0 To UBound(SelH)
            ' Every selection is paired with every other in both orders, including itself, and
            ' only intersections reported blue are rounded.
            For jCount = 0 To UBound(SelH)
                If LineLineIntersect(MyGeo.Lines(SelH(iCount).Index), MyGeo.Lines(SelH(jCount).Index), IPoint) >= 0 Then
                    If IPoint(0).Layer.Color = ColorTranslator.ToOle(Color.Blue) Then
                        'selsethandle(sel).data1 is the endpoint outside of the intersection
                        GeoSelEndPoints(MyGeo, SelH(iCount), PTemp1)
                        GeoSelEndPoints(MyGeo, SelH(jCount), PTemp2)
                        ' ClosestPoint chooses which end of each line lies at the corner, so
                        ' RadiusSelection trims the ends that meet at IPoint(0).
                        Pt1 = ClosestPoint(IPoint(0), PTemp1)
                        Pt2 = ClosestPoint(IPoint(0), PTemp2)
                        Call RadiusSelection(MyGeo, SelH(iCount), Pt1, SelH(jCount), Pt2, IPoint(0), rad)
                    End If
                End If
            Next jCount
        Next iCount

PROC_EXIT:
        Exit Sub

PROC_ERR:
        ' On any error TLen is reset to 0 and execution resumes at the next line.
        TLen = 0
        Resume Next
    End Sub
End Class
