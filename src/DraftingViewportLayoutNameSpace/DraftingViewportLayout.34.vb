' Implements trimming for a line that lies under the cursor in the working plane, and converts a
' pixel count into a world distance on that plane. TrimLine finds where the picked line a–b is cut
' by the other Line, LinearPath, Arc, Circle and Ellipse entities. It picks the nearest cut on
' each side of the click. It then writes the piece to remove into the shared
' TrimLineSeg/TrimLineColor arrays and can add the kept pieces as new lines. In highlight mode the
' same call only fills TrimLineSeg and adds nothing, so it can serve as a preview before a trim
' that passes bAdd. Both functions read the shared mPlane, and TrimLine also reads mouseLocation,
' m_CurrentLayer and HighlightSelectable.
Imports devDept.Graphics
Imports devDept.Geometry
Imports devDept.Eyeshot
Imports devDept.Eyeshot.Entities
Imports devDept.Eyeshot.Control
Imports devDept.Eyeshot.Labels
Imports devDept.Eyeshot.Translators
Imports devDept.Serialization



Namespace DraftingViewportLayoutNameSpace
Partial Friend Class DraftingViewportLayout
    Inherits ViewportLayout

    ''' <summary>
    ''' Returns False when a–b is not under the cursor or no cut applies; otherwise returns True.
    ''' The kept pieces are added only when bAdd is True, bHighlight is False and the piece has
    ''' non-zero length. a, b and mP are treated as working-plane coordinates, because they are
    ''' intersected directly with points passed through GetWorkingPlanePoint.
    ''' </summary>
    Private Function TrimLine( _
                        ByVal mP As Point3D, _
                        ByVal a As Point3D, _
                        ByVal b As Point3D, _
                        bAdd As Boolean, bHighlight As Boolean _
                        ) As Boolean

        Dim p1 As New Point3D
        Dim p2 As New Point3D
        Dim xInter As Double
        Dim yInter As Double
        Dim Flag As Short
        Dim mIntersection As New Point3D
        Dim InterCount As Long
        ' Parallel arrays of accepted cut points, used from index 1 up to InterCount; index 0 is
        ' never filled because InterCount is incremented before each store.
        Dim InterX() As Double = Nothing
        Dim InterY() As Double = Nothing
        Dim InterSign() As Double = Nothing
        Dim InterDistance() As Double = Nothing

        Dim locSign1 As Double
        Dim locSign2 As Double
        Dim i As Integer

        Dim a0 As Double
        Dim pClick As New Point3D
        Dim p3 As New Point3D
        Dim p4 As New Point3D
        Dim angle1 As Double
        Dim angle2 As Double
        Dim p5 As New Point3D
        Dim p6 As New Point3D
        Dim y1 As Double
        Dim y2 As Double
        Dim InterMIN As Long
        Dim Dmin As Double
        Dim InterMAX As Long
        Dim DMAX As Double

        Dim nInt As Integer
        Dim c As Short
        Dim XX() As Double = Nothing
        Dim YY() As Double = Nothing
        Dim myP As New Point3D

        ' True when the current entity must be left out of the cut search.
        Dim bSelect As Boolean


        ' Any runtime error inside this function makes execution continue with the following
        ' statement instead of stopping the trim.
        On Error Resume Next

        If Not LineUnderCursor(mouseLocation, mPlane, a.X, a.Y, b.X, b.Y) Then
            TrimLine = False
            Exit Function
        End If
        ' Find the angle of the selected line.
        oMath.LineInclination(a.X, a.Y, b.X, b.Y, angle1)

        ' Find where we're clicking.
        pClick.X = mP.X
        pClick.Y = mP.Y

        ' Make a line PERPENDICULAR to the selected
        ' line at this point. Find two points on
        ' this perpendicular line.
        oMath.PolarPoint(pClick.X, pClick.Y, 100, angle1 + 90, p3.X, p3.Y)

        ' Calc the sign of the others respect the perpendicular
        locSign1 = oMath.GetSign(pClick.X, pClick.Y, p3.X, p3.Y, a.X, a.Y)
        ' locSign1 and locSign2 are the side values of a and b. Each cut point gets the same kind
        ' of value, so comparing it with these tells which end it lies towards.
        locSign2 = oMath.GetSign(pClick.X, pClick.Y, p3.X, p3.Y, b.X, b.Y)
        '--------------------------------------------------------------
        For i = 0 To Entities.Count - 1

            ' Find the angle of the current line.
            Dim yox As Entity = Entities(i)

            Dim lCurrentLayerName As String = GetLayerName(yox)
            ' Entities that are selected, selectable and on the current layer never act as cutting
            ' edges.
            If (yox.Selected And yox.Selectable And lCurrentLayerName = m_CurrentLayer) Then
                GoTo SkipNext
            End If

            ' In highlight mode only the entity at index HighlightSelectable - 1 is excluded.
            ' Otherwise every selected entity is excluded.
            If bHighlight Then
                If i = HighlightSelectable - 1 Then
                    bSelect = True
                Else
                    bSelect = False
                End If
            Else
                bSelect = yox.Selected
            End If

            If Not bSelect Then
                If TypeOf (yox) Is Line Then
                    Dim linex As Line = yox
                    If Not LineInPlane(mPlane, linex) Then
                        GoTo SkipNext
                    End If
                    ' A zero-length line cannot be intersected, so it is skipped.
                    If linex.StartPoint = linex.EndPoint Then
                        GoTo SkipNext
                    End If
                    p1 = GetWorkingPlanePoint(linex.StartPoint)
                    p2 = GetWorkingPlanePoint(linex.EndPoint)

                    Flag = 0
                    ' Only Flag = 2 from InterSectLines is accepted as a usable crossing; any
                    ' other flag value adds nothing.
                    oMath.InterSectLines(a.X, a.Y, b.X, b.Y, p1.X, p1.Y, p2.X, p2.Y, xInter, yInter, Flag)
                    If Flag = 2 Then
                        mIntersection = New Point3D(xInter, yInter, 0)
                        ' A crossing that falls exactly on a or b is ignored, so an entity that
                        ' only touches an end of the picked line does not count as a cut.
                        If a <> mIntersection And b <> mIntersection Then
                            ' PointExists stops a point shared by several entities, such as a
                            ' common vertex, from being counted twice.
                            If Not PointExists(xInter, yInter, InterX, InterY) Then
                                InterCount += 1
                                ReDim Preserve InterX(InterCount)
                                ReDim Preserve InterY(InterCount)
                                ReDim Preserve InterSign(InterCount)
                                ReDim Preserve InterDistance(InterCount)
                                InterX(InterCount) = xInter
                                InterY(InterCount) = yInter
                                ' Each accepted point stores its side of the perpendicular and its
                                ' distance from the click. Both values drive the choice of nearest
                                ' cuts below.
                                InterSign(InterCount) = oMath.GetSign(pClick.X, pClick.Y, p3.X, p3.Y, InterX(InterCount), InterY(InterCount))
                                oMath.Distance(mP.X, mP.Y, InterX(InterCount), InterY(InterCount), InterDistance(InterCount))
                            End If
                        End If
                    End If
                ElseIf TypeOf (yox) Is LinearPath Then
                    Dim linex As LinearPath = yox
                    ' Each consecutive vertex pair of the path is treated as a straight segment.
                    For k = 1 To linex.Vertices.Count - 1
                        ' When a start vertex is off the plane, the remaining segments of this
                        ' path are skipped, but the entity loop continues.
                        If Not PointInPlane(mPlane, linex.Vertices(k - 1)) Then
                            Exit For
                        End If
                        p1 = GetWorkingPlanePoint(linex.Vertices(k - 1))
                        p2 = GetWorkingPlanePoint(linex.Vertices(k))

                        Flag = 0
                        oMath.InterSectLines(a.X, a.Y, b.X, b.Y, p1.X, p1.Y, p2.X, p2.Y, xInter, yInter, Flag)
                        If Flag = 2 Then
                            mIntersection = New Point3D(xInter, yInter, 0)
                            If a <> mIntersection And b <> mIntersection Then
                                If Not PointExists(xInter, yInter, InterX, InterY) Then
                                    InterCount += 1
                                    ReDim Preserve InterX(InterCount)
                                    ReDim Preserve InterY(InterCount)
                                    ReDim Preserve InterSign(InterCount)
                                    ReDim Preserve InterDistance(InterCount)
                                    InterX(InterCount) = xInter
                                    InterY(InterCount) = yInter
                                    InterSign(InterCount) = oMath.GetSign(pClick.X, pClick.Y, p3.X, p3.Y, InterX(InterCount), InterY(InterCount))
                                    oMath.Distance(mP.X, mP.Y, InterX(InterCount), InterY(InterCount), InterDistance(InterCount))
                                End If
                            End If
                        End If

                    Next

                ElseIf TypeOf (yox) Is Arc Then

                    Dim arcx As Arc = yox

                    ' The arc is used only when its center and start point lie in the working
                    ' plane.
                    If Not PointInPlane(mPlane, arcx.Center) Then
                        GoTo SkipNext
                    End If
                    If Not PointInPlane(mPlane, arcx.StartPoint) Then
                        GoTo SkipNext
                    End If

                    p5 = GetWorkingPlanePoint(arcx.StartPoint)
                    p6 = GetWorkingPlanePoint(arcx.EndPoint)
                    Dim arcCenter As Point3D = GetWorkingPlanePoint(arcx.Center)
                    Dim arcRadius As Double = arcx.Radius

                    ' The arc is intersected as an ellipse with equal radii, and the results are
                    ' read from XX/YY at indexes 1 through nInt.
                    nInt = oGeometry.LineToEllipseIntersection(a.X, a.Y, b.X, b.Y, _
                                                            arcCenter.X, arcCenter.Y, arcRadius, arcRadius, 0, False, XX, YY)
                    For c = 1 To nInt
                        a0 = 0
                        oMath.CheckPointOnLine(a.X, a.Y, b.X, b.Y, XX(c), YY(c), a0)
                        ' a0 = 1 keeps only points that CheckPointOnLine reports on the picked
                        ' segment. CheckPointOnArc then keeps only points inside the arc's sweep
                        ' from p5 to p6.
                        If a0 = 1 Then
                            'se il punto di intersezione è nell'arco allora verificabile

                            If oMath.CheckPointOnArc(arcCenter.X, arcCenter.Y, p5.X, p5.Y, p6.X, p6.Y, XX(c), YY(c)) Then
                                If Not PointExists(XX(c), YY(c), InterX, InterY) Then
                                    InterCount += 1
                                    ReDim Preserve InterX(InterCount)
                                    ReDim Preserve InterY(InterCount)
                                    ReDim Preserve InterSign(InterCount)
                                    ReDim Preserve InterDistance(InterCount)
                                    InterX(InterCount) = XX(c)
                                    InterY(InterCount) = YY(c)
                                    InterSign(InterCount) = oMath.GetSign(pClick.X, pClick.Y, p3.X, p3.Y, InterX(InterCount), InterY(InterCount))
                                    oMath.Distance(mP.X, mP.Y, InterX(InterCount), InterY(InterCount), InterDistance(InterCount))

                                End If

                            End If
                        End If
                    Next

                ElseIf TypeOf (yox) Is Circle Then

                    Dim circleX As Circle = yox
                    If Not PointInPlane(mPlane, circleX.Center) Then
                        GoTo SkipNext
                    End If
                    If Not PointInPlane(mPlane, circleX.StartPoint) Then
                        GoTo SkipNext
                    End If

                    Dim circle1 As Point3D = GetWorkingPlanePoint(circleX.StartPoint)
                    Dim circle2 As Point3D = GetWorkingPlanePoint(circleX.EndPoint)
                    Dim circleCenter As Point3D = GetWorkingPlanePoint(circleX.Center)
                    Dim circleRadius As Double = circleX.Radius


                    ' A circle uses the same routine, but with True in place of the arc's False.
                    ' No sweep check follows, so every on-segment point counts.
                    nInt = oGeometry.LineToEllipseIntersection(a.X, a.Y, b.X, b.Y, _
                                                            circleCenter.X, circleCenter.Y, circleRadius, circleRadius, _
                                                            0, True, XX, YY)
                    For c = 1 To nInt
                        a0 = 0
                        oMath.CheckPointOnLine(a.X, a.Y, b.X, b.Y, XX(c), YY(c), a0)

                        If a0 = 1 Then
                            If Not PointExists(XX(c), YY(c), InterX, InterY) Then
                                InterCount += 1
                                ReDim Preserve InterX(InterCount)
                                ReDim Preserve InterY(InterCount)
                                ReDim Preserve InterSign(InterCount)
                                ReDim Preserve InterDistance(InterCount)

                                InterX(InterCount) = XX(c)
                                InterY(InterCount) = YY(c)
                                InterSign(InterCount) = oMath.GetSign(pClick.X, pClick.Y, p3.X, p3.Y, InterX(InterCount), InterY(InterCount))
                                oMath.Distance(mP.X, mP.Y, InterX(InterCount), InterY(InterCount), InterDistance(InterCount))
                            End If
                        End If
                    Next

                ElseIf TypeOf (yox) Is Ellipse Then

                    ' The ellipse is cut through its vertex polyline, segment by segment, like a
                    ' LinearPath.
                    Dim elecx As Ellipse = yox

                    If Not PointInPlane(mPlane, elecx.Center) Then
                        GoTo SkipNext
                    End If
                    If Not PointInPlane(mPlane, elecx.StartPoint) Then
                        GoTo SkipNext
                    End If
                    For k = 1 To elecx.Vertices.Count - 1

                        If Not PointInPlane(mPlane, elecx.Vertices(k - 1)) Then
                            Exit For
                        End If
                        p1 = GetWorkingPlanePoint(elecx.Vertices(k - 1))
                        p2 = GetWorkingPlanePoint(elecx.Vertices(k))

                        Flag = 0
                        oMath.InterSectLines(a.X, a.Y, b.X, b.Y, p1.X, p1.Y, p2.X, p2.Y, xInter, yInter, Flag)

                        If Flag = 2 Then
                            mIntersection = New Point3D(xInter, yInter, 0)
                            If a <> mIntersection And b <> mIntersection Then
                                If Not PointExists(xInter, yInter, InterX, InterY) Then
                                    InterCount += 1
                                    ReDim Preserve InterX(InterCount)
                                    ReDim Preserve InterY(InterCount)
                                    ReDim Preserve InterSign(InterCount)
                                    ReDim Preserve InterDistance(InterCount)
                                    InterX(InterCount) = xInter
                                    InterY(InterCount) = yInter
                                    InterSign(InterCount) = oMath.GetSign(pClick.X, pClick.Y, p3.X, p3.Y, InterX(InterCount), InterY(InterCount))
                                    oMath.Distance(mP.X, mP.Y, InterX(InterCount), InterY(InterCount), InterDistance(InterCount))
                                End If
                            End If
                        End If

                    Next
                End If

            End If
' Jump target shared by every skip above, so that an excluded entity moves straight to the next
' index.
SkipNext:

        Next

        '------------------------------------------------------------------------------
        ' Find the InterLines to trim according to the sign and the distance
        If InterCount > 1 Then
            ' Each call replaces the preview arrays with a single element in TrimColor.
            ReDim TrimLineSeg(0)
            ReDim TrimLineColor(0)
            TrimLineColor(0) = TrimColor

            ' Finds the nearest cut on a's side. Because the test is <=, a later point at the same
            ' distance replaces an earlier one. Index 0 means none was found.
            Dim MinPOSDistIndex As Long = 0
            Dim MinPOSDist As Double
            For i = 1 To InterCount
                If InterSign(i) = locSign1 Then
                    If MinPOSDistIndex = 0 Then
                        MinPOSDistIndex = i
                        MinPOSDist = InterDistance(i)
                    End If
                    If InterDistance(i) <= MinPOSDist Then
                        MinPOSDistIndex = i
                        MinPOSDist = InterDistance(i)
                    End If
                End If
            Next

            ' Same search for the nearest cut on b's side.
            Dim MinNEGDistIndex As Long = 0
            Dim MinNEGDist As Double
            For i = 1 To InterCount
                If InterSign(i) = locSign2 Then
                    If MinNEGDistIndex = 0 Then
                        MinNEGDistIndex = i
                        MinNEGDist = InterDistance(i)
                    End If
                    If InterDistance(i) <= MinNEGDist Then
                        MinNEGDistIndex = i
                        MinNEGDist = InterDistance(i)
                    End If
                End If
            Next

            If MinPOSDistIndex = 0 And MinNEGDistIndex = 0 Then
                TrimLine = False
            ElseIf MinPOSDistIndex = 0 And MinNEGDistIndex <> 0 Then
                ' Cuts exist only on b's side, so the part from a to the nearest such cut is
                ' removed and the part from b to it is kept.
                mIntersection.X = InterX(MinNEGDistIndex)
                mIntersection.Y = InterY(MinNEGDistIndex)
                TrimLineSeg(0) = LineToSegment(GetRealPlanePoint(a), GetRealPlanePoint(mIntersection))
                Dim newLine = New Entities.Line(b, mIntersection)
                If bAdd Then
                    newLine = GetRealPlaneLine(newLine)
                    If Not bHighlight And newLine.Length > 0 Then
                        AddAndRefresh(newLine, m_CurrentLayer, m_CurrentColor)
                    End If
                End If
                TrimLine = True
            ElseIf MinPOSDistIndex <> 0 And MinNEGDistIndex = 0 Then
                ' Mirror case: cuts exist only on a's side, so the part from b to the nearest cut
                ' is removed and the part from a to it is kept.
                mIntersection.X = InterX(MinPOSDistIndex)
                mIntersection.Y = InterY(MinPOSDistIndex)
                TrimLineSeg(0) = LineToSegment(GetRealPlanePoint(b), GetRealPlanePoint(mIntersection))
                Dim newLine = New Entities.Line(a, mIntersection)
                If bAdd Then
                    newLine = GetRealPlaneLine(newLine)
                    If Not bHighlight And newLine.Length > 0 Then
                        AddAndRefresh(newLine, m_CurrentLayer, m_CurrentColor)
                    End If
                End If
                TrimLine = True
            Else
                ' Both sides have cuts. The first pass already pairs MinPOSDistIndex with
                ' MinNEGDistIndex, because both start indexes match their signs, so the function
                ' exits there.
                For i = MinPOSDistIndex To InterCount
                    If InterSign(i) = locSign1 Then
                        For c = MinNEGDistIndex To InterCount
                            If InterSign(c) = locSign2 Then
                                myP.X = InterX(i)
                                myP.Y = InterY(i)
                                Dim newLineA = New Entities.Line(a, myP)
                                If bAdd Then
                                    newLineA = GetRealPlaneLine(newLineA)
                                    If Not bHighlight And newLineA.Length > 0 Then
                                        AddAndRefresh(newLineA, m_CurrentLayer, m_CurrentColor)
                                    End If
                                End If

                                p4.X = InterX(c)
                                p4.Y = InterY(c)
                                Dim newLineB = New Entities.Line(b, p4)
                                If bAdd Then
                                    newLineB = GetRealPlaneLine(newLineB)
                                    If Not bHighlight And newLineB.Length > 0 Then
                                        AddAndRefresh(newLineB, m_CurrentLayer, m_CurrentColor)
                                    End If
                                End If
                                ' Example: with a=(0,0), b=(10,0), click (4,0) and cuts at x=1, 2
                                ' and 7, the nearest cuts are x=2 on a's side and x=7 on b's side.
                                ' The code keeps a–(2,0) and (7,0)–b and previews (2,0)–(7,0) for
                                ' removal.
                                TrimLineSeg(0) = LineToSegment(GetRealPlanePoint(myP), GetRealPlanePoint(p4))
                                TrimLine = True
                                Exit Function
                            End If
                        Next
                    End If
                Next
            End If
        ElseIf InterCount = 1 Then
            ' With a single cut there is nothing to pair. The cut's side decides which end is
            ' kept.
            ReDim TrimLineSeg(0)
            ReDim TrimLineColor(0)
            TrimLineColor(0) = TrimColor

            If InterSign(1) = locSign1 Then
                mIntersection.X = InterX(1)
                mIntersection.Y = InterY(1)
                TrimLineSeg(0) = LineToSegment(GetRealPlanePoint(b), GetRealPlanePoint(mIntersection))
                Dim newLine = New Entities.Line(a, mIntersection)
                If bAdd Then
                    newLine = GetRealPlaneLine(newLine)
                    If Not bHighlight And newLine.Length > 0 Then
                        AddAndRefresh(newLine, m_CurrentLayer, m_CurrentColor)
                    End If
                End If
                TrimLine = True
            Else
                ' A cut whose sign does not equal locSign1 is handled as lying on b's side.
                mIntersection.X = InterX(1)
                mIntersection.Y = InterY(1)
                TrimLineSeg(0) = LineToSegment(GetRealPlanePoint(a), GetRealPlanePoint(mIntersection))
                Dim newLine = New Entities.Line(b, mIntersection)
                If bAdd Then
                    newLine = GetRealPlaneLine(newLine)
                    If Not bHighlight And newLine.Length > 0 Then
                        AddAndRefresh(newLine, m_CurrentLayer, m_CurrentColor)
                    End If
                End If
                TrimLine = True
            End If

        Else
            ' With no cuts, highlight mode previews the whole line a–b as the piece to remove.
            ' HighlightSelectable is tested as a Boolean, so only zero selects the other branch.
            If HighlightSelectable Then
                If bHighlight Then
                    ReDim TrimLineSeg(0)
                    ReDim TrimLineColor(0)
                    TrimLineColor(0) = TrimColor
                    TrimLineSeg(0) = LineToSegment(GetRealPlanePoint(a), GetRealPlanePoint(b))
                End If
                ' No new line is added when there are no cuts, even when bAdd is True.
                TrimLine = True
            Else
                TrimLine = True
                Exit Function
            End If

        End If
        '--------------------------------------------------------------

    End Function
    ''' <summary>
    ''' Returns the length on mPlane that spans the given number of screen pixels. It projects two
    ''' screen points Pixels apart vertically at the screen origin and measures the distance between
    ''' them.
    ''' </summary>
    Private Function PixelsToWorld(ByVal Pixels As Integer) As Double
        On Error GoTo ErrorHandler
        Dim pw As Double
        Dim ScreenPoint0 As System.Drawing.Point
        Dim ScreenPoint1 As System.Drawing.Point
        Dim WorkingPlane0 As Point3D = Nothing
        Dim WorkingPlane1 As Point3D = Nothing

        ScreenPoint0.X = 0
        ScreenPoint0.Y = 0
        ScreenPoint1.X = 0
        ScreenPoint1.Y = Pixels

        ' Both screen points are projected onto the same working plane, so the distance is
        ' measured within that plane.
        ScreenToPlane(ScreenPoint0, mPlane, WorkingPlane0)
        ScreenToPlane(ScreenPoint1, mPlane, WorkingPlane1)

        pw = WorkingPlane0.DistanceTo(WorkingPlane1)
        PixelsToWorld = pw
        Exit Function
' The error is reported and execution resumes after the failing statement. If the distance step
' fails, pw is still 0 and the function returns 0.
ErrorHandler:
        ShowErrorMessage(Err.Description, "Function PixelsToWorld", "DraftingViewportLayout.vb")
        Resume Next
    End Function


End Class
End Namespace
