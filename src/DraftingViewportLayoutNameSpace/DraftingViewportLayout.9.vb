' Drafting-viewport routines that cycle the selection mode, turn the picked points in points into
' lines, rectangles and arcs, build straight or tapered extrusion solids from a profile, and move
' the sketch plane onto a picked face. The selection routines share state only through flags such
' as ActionMode, CommandSelectByPick, CommandSelectEdge, CommandSelectFace and
' CommandSelectEdgeOrFace, so each ToggleSelect call reads the flags left by the previous one to
' choose the next mode. Drawing routines move between world and working-plane coordinates with
' GetWorkingPlanePoint and GetRealPlanePoint, add entities on the current layer and color, and
' clear points afterwards. FixExtrudeSign settles the sign of an extrusion depth from the cursor,
' ExtrudeBase turns ExtrudeZ and an optional taper angle into a solid, and CreateTaper assembles
' the tapered solid face by face. Routines with a PROC_ERR handler report the error through
' ShowErrorMessage and resume at the next statement instead of stopping.
Option Strict Off
Option Explicit On

Imports devDept.Graphics
Imports devDept.Eyeshot
Imports devDept.Eyeshot.Entities
Imports devDept.Geometry
Imports Microsoft.VisualBasic.Compatibility
Imports devDept.Eyeshot.Translators

Namespace DraftingViewportLayoutNameSpace
Partial Friend Class DraftingViewportLayout
	Inherits devDept.Eyeshot.ViewportLayout
	
    ''' <summary>
    ''' Advances the selection mode one step per call, and the ElseIf order decides which flag wins
    ''' when several are set. Returns True when a mode change was handled or a 2D transform is under
    ''' way. Returns False when the edge-or-face option is on, a 2D entity is being drawn, or no
    ''' selection flag is set.
    ''' </summary>
    Public Function ToggleSelect() As Boolean
        ' Any runtime error is reported and execution resumes at the statement after the failing
        ' one, so the remaining steps still run.
        On Error GoTo PROC_ERR

        If OptionSelectEdgeOrFaceON Then Exit Function
        If IsTransforming2dEntity() Then Return True
        If IsDrawing2DEntity() Then Return False

        ' And binds tighter than Or, so this reads as ActionMode = SelectByPick Or
        ' (OptionSelectEdgeOrFaceON And Not CommandSelectEdgeOrFace).
        If ActionMode = actionType.SelectByPick Or OptionSelectEdgeOrFaceON And CommandSelectEdgeOrFace = False Then
            ToggleSelect = True

            AltKeyPressed = False

            Entities.ClearSelection()
            If OptionSelectEdgeOrFaceON = False Then
                select_select_edge()
            Else
                select_select_edge_or_face()
            End If
            CommandSelectByPick = False
            SetMouseCursor()

        ElseIf CommandSelectByPick = True Then

            ' A pending pick request, raised by the face branch below, becomes the actual
            ' SelectByPick action mode here.
            ToggleSelect = True
            AltKeyPressed = False
            CommandSelectByPick = False
            ActionMode = actionType.SelectByPick
            SetMouseCursor()

        ElseIf CommandSelectFace Or OptionSelectEdgeOrFaceON And CommandSelectEdgeOrFace Then
            ' Face mode is tested ahead of edge mode because select_select_face raises
            ' CommandSelectFace without itself lowering CommandSelectEdge.
            ToggleSelect = True

            AltKeyPressed = False

            EndTextBoxes()
            ClearAll()
            ' The hover buffers and their counters are reset together, so the counts stay in step
            ' with the emptied lists.
            If OptionSelectEdgeOrFaceON Then
                EdgeLines.Clear()
                EdgeArc.Clear()
                FaceLines.Clear()
                NearsetFaceLines.Clear()
                EdgeLineCnt = 0
                FaceLineCnt = 0
            End If
            ' Pick mode is not entered directly. Only CommandSelectByPick is raised, and the next
            ' call takes the branch above, which sets ActionMode.
            ActionMode = actionType.None
            CommandSelectByPick = True
            SetMouseCursor()

        ElseIf CommandSelectEdge Then
            ToggleSelect = True
            AltKeyPressed = False

            ' Edge mode moves on to face mode.
            select_select_face()
            CommandSelectByPick = False
            SetMouseCursor()
        Else
            ToggleSelect = False
        End If
        Exit Function
PROC_ERR:
        Call ShowErrorMessage(Err.Description, "Function ToggleSelect", "DraftingViewportLayout.vb")
        Resume Next

    End Function

    ''' <summary>
    ''' Prepares edge picking by ending text input, clearing temporary state and disabling normal
    ''' selection. It then raises CommandSelectEdge, which ToggleSelect reads to move on to face
    ''' mode next.
    ''' </summary>
    Sub select_select_edge()
        On Error GoTo PROC_ERR

        EndTextBoxes()
        ClearAll()
        DisableSelection()
        CommandSelectEdgeOrFace = False
        CommandSelectEdge = True
        Exit Sub
PROC_ERR:
        Call ShowErrorMessage(Err.Description, "Sub select_select_edge", "DraftingViewportLayout.vb")
        Resume Next

    End Sub

    ''' <summary>
    ''' Uses the same preparation as select_select_edge, plus clearing the selection and redrawing
    ''' so highlights vanish at once. CommandSelectEdge is left as it was.
    ''' </summary>
    Sub select_select_face()
        On Error GoTo PROC_ERR


        EndTextBoxes()
        ClearAll()
        DisableSelection()

        Entities.ClearSelection()
        Invalidate()

        CommandSelectEdgeOrFace = False
        CommandSelectFace = True

        Exit Sub
PROC_ERR:
        Call ShowErrorMessage(Err.Description, "Sub select_select_face", "DraftingViewportLayout.vb")
        Resume Next

    End Sub


    ''' <summary>
    ''' Enters combined edge-or-face picking. Unlike the other two setters it skips
    ''' DisableSelection, and it lowers CommandSelectByPick, CommandSelectFace and
    ''' CommandSelectEdge, so CommandSelectEdgeOrFace is the only one of these selection flags left
    ''' raised.
    ''' </summary>
    Sub select_select_edge_or_face()
        On Error GoTo PROC_ERR

        EndTextBoxes()
        ClearAll()

        Entities.ClearSelection()
        CommandSelectByPick = False
        CommandSelectEdgeOrFace = True
        CommandSelectFace = False
        CommandSelectEdge = False
        Invalidate()
        Exit Sub
PROC_ERR:
        Call ShowErrorMessage(Err.Description, "Sub select_select_edge_or_face", "DraftingViewportLayout.vb")
        Resume Next

    End Sub


    ''' <summary>
    ''' Builds an arc whose ends are the first two picked points and whose radius is dRadius. The
    ''' centre must lie dRadius from both ends, and MyCurrent chooses between the two candidate
    ''' centres.
    ''' </summary>
    Private Sub AddArcStartEndRadius(ByVal MyCurrent As Point3D, ByVal dRadius As Double)
        On Error GoTo PROC_ERR

        Dim MyPoint1 As Point3D
        Dim MyPoint2 As Point3D
        Dim MyPoint3 As Point3D = Nothing

        Dim MyPointX() As Double = Nothing
        Dim MyPointY() As Double = Nothing

        Dim intCnt As Integer
        Dim MyCurrent2 As Point3D
        Dim MyVertices(1) As Point3D

        ' Both endpoints are needed; with fewer points nothing is drawn.
        If points.Count < 2 Then Exit Sub

        MyPoint1 = GetWorkingPlanePoint(points(0))
        MyPoint2 = GetWorkingPlanePoint(points(1))
        MyCurrent2 = GetWorkingPlanePoint(MyCurrent)

        ' Circles of radius dRadius centred on each endpoint meet at the possible arc centres, and
        ' the result arrays are read from index 1. When the ends are more than 2*dRadius apart the
        ' circles do not meet and no arc is made.
        intCnt = oGeometry.EllipseToEllipseIntersection(MyPoint1.X, MyPoint1.Y, dRadius, dRadius, 0, MyPoint2.X, MyPoint2.Y, dRadius, dRadius, 0, MyPointX, MyPointY)
        If intCnt > 0 Then
            If intCnt = 2 Then
                MyVertices(0) = New Point3D(MyPointX(1), MyPointY(1), 0.0)
                MyVertices(1) = New Point3D(MyPointX(2), MyPointY(2), 0.0)

                ' For example, ends (0,0) and (10,0) with radius 13 give centres (5,12) and
                ' (5,-12). A cursor at (5,3) is 9 from the first and 15 from the second, so (5,12)
                ' is kept.
                If MyVertices(0).DistanceTo(MyCurrent2) < MyVertices(1).DistanceTo(MyCurrent2) Then
                    MyPoint3 = MyVertices(0)
                Else
                    MyPoint3 = MyVertices(1)
                End If
            Else
                MyVertices(0) = New Point3D(MyPointX(1), MyPointY(1), 0.0)
                MyPoint3 = MyVertices(0)
            End If

            ' The centre and both ends are mapped back to world coordinates before the arc is
            ' built on mPlane, and Regen tessellates it with a 0.01 tolerance.
            Dim oArc As Arc = New Arc(mPlane, GetRealPlanePoint(MyPoint3), GetRealPlanePoint(MyPoint1), GetRealPlanePoint(MyPoint2))
            oArc.Regen(0.01)


            ' While the object manipulator drives the arc, the computed arc is not added. The
            ' manipulator rotation and origin are updated instead, and points is kept.
            If ObjectManipulatorArc Then
                ObjectManipulatorRotateSelected("")
                SetObjectManipulatorOriginPosition()

            Else

                AddAndRefresh(oArc, m_CurrentLayer, m_CurrentColor)
                ' After adding, points is cleared and the text boxes are restarted, so the next
                ' arc starts from fresh input.
                ClearPoints()
                EndTextBoxes()
                StartTextBoxes()

            End If
        End If


        Exit Sub
PROC_ERR:
        Call ShowErrorMessage(Err.Description, "Sub AddArcStartEndRadius", "DraftingViewportLayout.vb")
        Resume Next

    End Sub

    ''' <summary>
    ''' Turns the picked points into a chain of separate Line entities, one per consecutive pair. So
    ''' n points give n-1 lines, and fewer than two give none.
    ''' </summary>
    Sub AddLines()
        On Error GoTo PROC_ERR


        ' A single PushUndo is taken before the loop, and bPauseUndo stays True for every add and
        ' is lowered afterwards. DrawingPolyLine is then cleared to end polyline input.
        PushUndo()
        bPauseUndo = True

        Dim i As Integer

        For i = 1 To points.Count - 1
            Dim l As Line = New Line(points.Item(i - 1), points.Item(i))
            AddAndRefresh(l, m_CurrentLayer, m_CurrentColor)
        Next
        bPauseUndo = False

        DrawingPolyLine = False
        Exit Sub
PROC_ERR:
        Call ShowErrorMessage(Err.Description, "Sub AddLines", "DraftingViewportLayout.vb")
        Resume Next

    End Sub


    ''' <summary>
    ''' Treats points(0) and points(1) as opposite corners, so at least two points are required. It
    ''' replaces points with the four corners plus the first again, then adds the four sides as
    ''' lines.
    ''' </summary>
    Private Sub AddRectangle()
        On Error GoTo PROC_ERR


        Dim point1 As Point3D = New Point3D
        Dim point2 As Point3D = New Point3D
        Dim point3 As Point3D = New Point3D
        Dim point4 As Point3D = New Point3D


        ' Corners vary on the two in-plane axes and take the remaining coordinate from the first
        ' point. For example, on XY the corners (0,0,0) and (4,3,5) give (0,0,0), (4,0,0), (4,3,0)
        ' and (0,3,0).
        If mPlane = Plane.XY Then
            point1.X = points.Item(0).X
            point1.Y = points.Item(0).Y
            point1.Z = points.Item(0).Z
            point2.X = points.Item(1).X
            point2.Y = points.Item(0).Y
            point2.Z = points.Item(0).Z
            point3.X = points.Item(1).X
            point3.Y = points.Item(1).Y
            point3.Z = points.Item(0).Z
            point4.X = points.Item(0).X
            point4.Y = points.Item(1).Y
            point4.Z = points.Item(0).Z
        ElseIf mPlane = Plane.YZ Then

            ' On YZ the rectangle varies Y first, then Z, and keeps the X of the first point.
            point1.Y = points.Item(0).Y
            point1.Z = points.Item(0).Z
            point1.X = points.Item(0).X
            point2.Y = points.Item(1).Y
            point2.Z = points.Item(0).Z
            point2.X = points.Item(0).X
            point3.Y = points.Item(1).Y
            point3.Z = points.Item(1).Z
            point3.X = points.Item(0).X
            point4.Y = points.Item(0).Y
            point4.Z = points.Item(1).Z
            point4.X = points.Item(0).X

        ElseIf mPlane = Plane.ZX Then
            ' On ZX the rectangle varies Z first, then X, and keeps the Y of the first point.
            point1.Z = points.Item(0).Z
            point1.X = points.Item(0).X
            point1.Y = points.Item(0).Y
            point2.Z = points.Item(1).Z
            point2.X = points.Item(0).X
            point2.Y = points.Item(0).Y
            point3.Z = points.Item(1).Z
            point3.X = points.Item(1).X
            point3.Y = points.Item(0).Y
            point4.Z = points.Item(0).Z
            point4.X = points.Item(1).X
            point4.Y = points.Item(0).Y
        Else
            ' Any other plane takes the X and Y of the two points as in-plane coordinates and then
            ' maps the corners to world with GetRealPlanePoint. The named planes skip that
            ' mapping.
            point1.X = points.Item(0).X
            point1.Y = points.Item(0).Y
            point1.Z = points.Item(0).Z
            point2.X = points.Item(1).X
            point2.Y = points.Item(0).Y
            point2.Z = points.Item(0).Z
            point3.X = points.Item(1).X
            point3.Y = points.Item(1).Y
            point3.Z = points.Item(0).Z
            point4.X = points.Item(0).X
            point4.Y = points.Item(1).Y
            point4.Z = points.Item(0).Z

            point1 = GetRealPlanePoint(point1)
            point2 = GetRealPlanePoint(point2)
            point3 = GetRealPlanePoint(point3)
            point4 = GetRealPlanePoint(point4)
        End If

        ' The fifth point repeats point1, so the loop below closes the rectangle with sides 1 to
        ' 2, 2 to 3, 3 to 4 and 4 to 1.
        ClearPoints()
        points.Add(point1)
        points.Add(point2)
        points.Add(point3)
        points.Add(point4)
        points.Add(point1)

        PushUndo()
        bPauseUndo = True

        Dim i As Integer

        For i = 1 To 4
            Dim l As Line = New Line(points.Item(i - 1), points.Item(i))
            AddAndRefresh(l, m_CurrentLayer, m_CurrentColor)
        Next
        bPauseUndo = False
        Exit Sub
PROC_ERR:
        Call ShowErrorMessage(Err.Description, "Sub AddRectangle", "DraftingViewportLayout.vb")
        Resume Next

    End Sub

    ''' <summary>
    ''' Decides whether pExtrudeZ points along or against the plane normal. It shifts the first
    ''' point of the second shape both ways and keeps the direction whose shifted point lies nearer
    ''' the cursor's perpendicular foot in screen space. The result is then multiplied by
    ''' OptionOpposite.
    ''' </summary>
    Private Function FixExtrudeSign(ByVal MyCurrent As Point3D, ByRef pExtrudeZ As Double) As Boolean
        On Error GoTo PROC_ERR

        Dim ds1 As Double
        Dim ds2 As Double
        Dim ssx As Double
        Dim ssy As Double
        Dim pnts2d() As Point3D
        Dim mypoints As List(Of Point3D) = New List(Of Point3D)

        Dim sin As Point3D = Nothing
        Dim ein As Point3D = Nothing

        Dim extent1pt As Point3D = Nothing
        Dim extentvector As Point3D = Nothing
        Dim Solidtotest As Solid() = Nothing

        Dim startWorkingPoint As Point3D = Nothing
        Dim MyCurrentInWorkingPoint As Point3D = Nothing
        Dim EndWorkingPoint As Point3D = Nothing

        Dim ents(0) As Entity


        ' A single shape or a zero depth gives nothing to decide, and a both-sides extrusion is
        ' symmetric, so in these cases the depth is left unchanged and True is returned.
        If MyShapePoints.Length <= 1 Or pExtrudeZ = 0.0 Then
            FixExtrudeSign = True
            Exit Function
        End If

        If OptionBothSides Then
            FixExtrudeSign = True
            Exit Function
        End If

        ' The test uses shape index 1, which the Length check above guarantees exists; a Nothing
        ' list there returns False.
        mypoints = MyShapePoints(1)

        If mypoints Is Nothing Then
            FixExtrudeSign = False
            Exit Function
        End If

        ReDim pnts2d(mypoints.Count - 1)

        Dim i As Integer
        For i = 1 To mypoints.Count
            pnts2d(i - 1) = mypoints(i - 1)
        Next i

        Dim cnt As Integer
        cnt = pnts2d.Count()

        ' sin keeps the first point's world position, and ein is that same point shifted by
        ' +pExtrudeZ along working-plane Z.
        For i = 1 To cnt
            If i = 1 Then
                sin = pnts2d(i - 1)
            End If

            pnts2d(i - 1) = GetWorkingPlanePoint(pnts2d(i - 1))
            pnts2d(i - 1).Z += pExtrudeZ

            pnts2d(i - 1) = GetRealPlanePoint(pnts2d(i - 1))
            If i = 1 Then
                ein = pnts2d(i - 1)
            End If

        Next i


        ' Both ends are projected to the screen before the cursor is dropped perpendicularly onto
        ' the line between them.
        sin = WorldToScreen(sin)
        ein = WorldToScreen(ein)


        startWorkingPoint = GetWorkingPlanePoint(sin)
        EndWorkingPoint = GetWorkingPlanePoint(ein)
        MyCurrentInWorkingPoint = GetWorkingPlanePoint(MyCurrent)


        ' ssx and ssy receive the foot of the perpendicular from the cursor to the sin–ein line.
        ' ds1 is then the screen distance from the shifted end to that foot.
        oMath.VertFromPointToLine(MyCurrentInWorkingPoint.X, MyCurrentInWorkingPoint.Y, startWorkingPoint.X, startWorkingPoint.Y, EndWorkingPoint.X, EndWorkingPoint.Y, ssx, ssy)

        extent1pt = GetRealPlanePoint(New Point3D(ssx, ssy, 0.0))
        extent1pt = WorldToScreen(extent1pt)

        oMath.Distance(ein.X, ein.Y, extent1pt.X, extent1pt.Y, ds1)

        ' The second pass repeats the projection with the point moved by -pExtrudeZ, giving ds2.
        mypoints = MyShapePoints(1)
        cnt = mypoints.Count
        ReDim pnts2d(cnt - 1)

        For i = 1 To cnt
            pnts2d(i - 1) = mypoints(i - 1)
        Next i

        cnt = pnts2d.Count()
        For i = 1 To cnt
            If i = 1 Then
                sin = pnts2d(i - 1)
            End If
            pnts2d(i - 1) = GetWorkingPlanePoint(pnts2d(i - 1))
            pnts2d(i - 1).Z -= pExtrudeZ
            pnts2d(i - 1) = GetRealPlanePoint(pnts2d(i - 1))
            If i = 1 Then
                ein = pnts2d(i - 1)
            End If

        Next i

        sin = WorldToScreen(sin)
        ein = WorldToScreen(ein)

        startWorkingPoint = GetWorkingPlanePoint(sin)
        EndWorkingPoint = GetWorkingPlanePoint(ein)
        MyCurrentInWorkingPoint = GetWorkingPlanePoint(MyCurrent)


        oMath.VertFromPointToLine(MyCurrentInWorkingPoint.X, MyCurrentInWorkingPoint.Y, startWorkingPoint.X, startWorkingPoint.Y, EndWorkingPoint.X, EndWorkingPoint.Y, ssx, ssy)

        extent1pt = GetRealPlanePoint(New Point3D(ssx, ssy, 0.0))
        extent1pt = WorldToScreen(extent1pt)
        oMath.Distance(ein.X, ein.Y, extent1pt.X, extent1pt.Y, ds2)

        ' The side whose shifted end is nearer the foot wins. For example, ds1 = 40 and ds2 = 10
        ' turn a depth of 5 into -5 before OptionOpposite is applied.
        If ds1 > ds2 Then
            pExtrudeZ = -pExtrudeZ
        End If
        pExtrudeZ *= OptionOpposite
        FixExtrudeSign = True
        Exit Function
PROC_ERR:
        Call ShowErrorMessage(Err.Description, "Function FixExtrudeSign", "DraftingViewportLayout.vb")
        Resume Next

    End Function

    ''' <summary>
    ''' Builds the extrusion solid for profile pPoints2D into shape(0) with depth ExtrudeZ. A
    ''' nonzero TaperAngle gives a tapered solid through CreateTaper, otherwise SolidExtrudeClose
    ''' makes a straight one. In the tapered case with OptionBothSides, a mirrored copy goes into
    ''' shape(1).
    ''' </summary>
    Private Sub ExtrudeBase(ByRef pPoints2D As List(Of Point3D), ByVal TaperAngle As Double, ByRef shape() As Entity)


        Dim xt As Double
        Dim yt As Double
        Dim zt As Double
        Dim vect As Vector3D
        Dim Section1 As CompositeCurve
        Dim Section2 As CompositeCurve = Nothing
        Dim Section3 As CompositeCurve = Nothing
        Dim T As Transformation

        Dim x() As Double
        Dim y() As Double
        Dim z() As Double
        Dim retX() As Double = Nothing
        Dim retY() As Double = Nothing
        Dim retz() As Double = Nothing


        ' Errors are skipped silently here, with no message, unlike the routines that use
        ' PROC_ERR.
        On Error Resume Next

        ' For both sides, the section is first moved back by ExtrudeZ and then extruded by twice
        ' that. For example, ExtrudeZ = 10 places the section at -10 and extrudes 20, so the solid
        ' spans -10 to +10 along the normal.
        If OptionBothSides Then
            Section1 = GetCompositeCurve(pPoints2D, mPlane)


            xt = 0
            yt = 0
            zt = -ExtrudeZ
            vect = GetRealVector(xt, yt, zt)
            Section1.Translate(vect)

            xt = 0
            yt = 0
            zt = 2 * ExtrudeZ
            vect = GetRealVector(xt, yt, zt)
        Else

            xt = 0
            yt = 0
            zt = ExtrudeZ
            vect = GetRealVector(xt, yt, zt)

        End If

        ' The taper path copies the outline into 1-based working-plane arrays with cnt = Count-1,
        ' so the last profile point is not copied. The outline is closed again below by repeating
        ' index 1.
        If TaperAngle <> 0.0 Then
            Section2 = Get3DCompositeCurve(pPoints2D)
            T = New Transformation()
            T.Translation(vect)
            Dim i As Integer
            Dim cnt As Integer = pPoints2D.Count() - 1

            ReDim x(cnt)
            ReDim y(cnt)
            ReDim z(cnt)

            Dim profilePoint As Point3D
            For i = 1 To cnt
                profilePoint = New Point3D

                profilePoint.X = pPoints2D(i - 1).X
                profilePoint.Y = pPoints2D(i - 1).Y
                profilePoint.Z = pPoints2D(i - 1).Z

                profilePoint = GetWorkingPlanePoint(profilePoint)

                x(i) = profilePoint.X
                y(i) = profilePoint.Y
                z(i) = profilePoint.Z
            Next

            Dim Extend As Double
            Dim DisplaceOnX As Short
            Dim CopyRes As Boolean

            ' Extend is the slanted wall length and ds its sideways run, so ds = ExtrudeZ *
            ' tan(TaperAngle). The sign of ds chooses DisplaceOnX 1 or 2, and its magnitude is the
            ' offset passed to CopyInOut.
            Extend = ExtrudeZ / oMath.FnCos(TaperAngle)
            Dim ds As Double
            ds = Extend * oMath.FnSin(TaperAngle)
            If ds > 0 Then
                DisplaceOnX = 1
            Else
                DisplaceOnX = 2

            End If

            ds = Math.Abs(ds)
            CopyRes = oMath.CopyInOut(ds, DisplaceOnX, x, y, z, retX, retY, retz)


            ' An offset outline whose edges cross is rejected, and shape(0) becomes Nothing.
            If oMath.CrossVertices(retX, retY) Then
                CopyRes = False
            End If

            If CopyRes Then
                ' The offset outline is shifted by ShiftVerticesRight, converted to world points,
                ' closed by repeating its first point and then moved by vect to form the top
                ' section.
                oMath.ShiftVerticesRight(retX, retY, retz)

                Dim vects As List(Of Point3D)
                vects = New List(Of Point3D)
                Dim intCnt As Integer
                For intCnt = 1 To cnt
                    profilePoint = New Point3D


                    profilePoint.X = retX(intCnt)
                    profilePoint.Y = retY(intCnt)
                    profilePoint.Z = retz(intCnt)

                    profilePoint = GetRealPlanePoint(profilePoint)

                    vects.Add(profilePoint)

                Next

                profilePoint = New Point3D

                profilePoint.X = retX(1)
                profilePoint.Y = retY(1)
                profilePoint.Z = retz(1)

                profilePoint = GetRealPlanePoint(profilePoint)

                vects.Add(profilePoint)
                Section3 = Get3DCompositeCurve(vects)
                Section3.TransformBy(T)
                ' CreateTaper pairs curve i of the base with curve i of the top, so both sections
                ' must hold the same number of curves.
                shape(0) = CreateTaper(Section2, Section3)


                ' With both sides, the second half is a clone of the tapered solid mirrored
                ' through mPlane, and shape grows to two entries.
                If OptionBothSides Then

                    ReDim Preserve shape(1)
                    shape(1) = shape(0).Clone()


                    T = New Transformation()
                    T.Mirror(mPlane)

                    shape(1).TransformBy(T)

                End If

            Else
                shape(0) = Nothing
            End If
        Else
            ' Without a taper, the both-sides case extrudes the pre-shifted Section1, while the
            ' one-sided case extrudes the raw profile points by vect.
            If OptionBothSides Then
                shape(0) = SolidExtrudeClose(Section1, Nothing, vect)
            Else
                shape(0) = SolidExtrudeClose(pPoints2D, Nothing, vect)
            End If
        End If

    End Sub

    ''' <summary>
    ''' Assembles a closed solid from planar faces: the face bounded by Section1, one four-sided
    ''' face per curve joining it to the same-index curve of Section2, and the face bounded by
    ''' Section2. For example, two square sections of four lines give six faces. Returns Nothing
    ''' when Section1 has no curves.
    ''' </summary>
    Private Function CreateTaper(ByVal Section1 As devDept.Eyeshot.Entities.CompositeCurve, ByVal Section2 As devDept.Eyeshot.Entities.CompositeCurve) As devDept.Eyeshot.Entities.Solid
        On Error Resume Next
        Dim i As Integer
        Dim Surf As Surface

        Dim PortionNurb As Solid.Portion
        Dim PortionContainer As List(Of Solid.Portion) = New List(Of Solid.Portion)()
        Dim intCnt As Integer
        Dim Vertices As List(Of Point3D)
        Dim MyCompositeCurve As CompositeCurve
        Dim brepTyp As Solid.brepType
        Dim PortionNurbList() As Solid.Portion

        intCnt = Section1.CurveList.Count
        If intCnt = 0 Then
            CreateTaper = Nothing
            Exit Function
        End If

        Surf = SurfaceCreatePlanar(Section1)
        ' Each planar surface is converted to a solid and only its first portion is kept as a face
        ' of the result.
        PortionNurb = Surf.ConvertToSolid(0.1, 0.0).Portions(0)
        PortionContainer.Add(PortionNurb)

        For i = 1 To intCnt
            Vertices = New List(Of Point3D)
            ' The order start1, start2, end2, end1, start1 walks around the quad and returns to
            ' its start, so the boundary is closed.
            Vertices.Add(Section1.CurveList(i - 1).StartPoint)
            Vertices.Add(Section2.CurveList(i - 1).StartPoint)
            Vertices.Add(Section2.CurveList(i - 1).EndPoint)
            Vertices.Add(Section1.CurveList(i - 1).EndPoint)
            Vertices.Add(Section1.CurveList(i - 1).StartPoint)

            MyCompositeCurve = Get3DCompositeCurve(Vertices)

            Surf = SurfaceCreatePlanar(MyCompositeCurve)
            PortionNurb = Surf.ConvertToSolid(0.1, 0.0).Portions(0)
            PortionContainer.Add(PortionNurb)
        Next

        Surf = SurfaceCreatePlanar(Section2)
        PortionNurb = Surf.ConvertToSolid(0.1, 0.0).Portions(0)
        PortionContainer.Add(PortionNurb)

        PortionNurbList = PortionContainer.ToArray()

        CreateTaper = New Solid(brepTyp, Nothing, PortionNurbList)

    End Function

    ''' <summary>
    ''' Starts an offset-angle sketch by clearing temporary state and handing the plane to the
    ''' object manipulator. The manipulator is initialised before CommandObjectManipulator is raised
    ''' and ObjectManipulate is started.
    ''' </summary>
    Public Sub pNewOffsetAngleSketch()
        On Error GoTo PROC_ERR

        ClearAll()

        CommandManipulatePlane = True
        InitObjectManipulator()
        CommandObjectManipulator = True
        ObjectManipulate()

        Exit Sub
PROC_ERR:
        Call ShowErrorMessage(Err.Description, "Sub pNewOffsetAngleSketch", "DraftingViewportLayout.vb")
        Resume Next

    End Sub

    ''' <summary>
    ''' Backs up the current plane with GetBackUpPlane, makes SelPlane the sketch plane, then aligns
    ''' the grid to it. Face points, when given, go to FacePoints, and with UCS_ON the origin moves
    ''' to the first point. Without points only the UCS axes are redrawn.
    ''' </summary>
    Public Sub SetNewPlane(ByVal SelPlane As devDept.Geometry.Plane, ByVal point3da() As devDept.Geometry.Point3D)
        On Error GoTo PROC_ERR

        ' A Nothing plane changes nothing, not even the backup.
        If SelPlane Is Nothing Then Exit Sub

        GetBackUpPlane()

        mPlane = SelPlane


        If point3da IsNot Nothing Then
            FacePoints = point3da.Clone

            If UCS_ON Then

                Dim p1 As Point3D
                Dim p2 As Point3D

                If point3da IsNot Nothing Then

                    p1 = point3da(0)
                    ' The UCS axis runs 20 units along world X from the first point. For example,
                    ' (1,2,3) gives the ends (1,2,3) and (21,2,3).
                    p2 = New Point3D(p1.X + 20, p1.Y, p1.Z)

                    UCS_X1 = p1.X
                    UCS_Y1 = p1.Y
                    UCS_Z1 = p1.Z
                    UCS_X2 = p2.X
                    UCS_Y2 = p2.Y
                    UCS_Z2 = p2.Z
                Else
                    UCS_X1 = 0
                    UCS_Y1 = 0
                    UCS_Z1 = 0
                    UCS_X2 = 0
                    UCS_Y2 = 0
                    UCS_Z2 = 0

                End If
                mPlane.Origin = New devDept.Geometry.Point3D(UCS_X1, UCS_Y1, UCS_Z1)

                DrawUCSAxes()


            End If
        Else
            DrawUCSAxes()
        End If

        ' The grid follows mPlane whether or not points were given.
        SetGridPlane(mPlane)

        Exit Sub
PROC_ERR:
        Call ShowErrorMessage(Err.Description, "Sub SetNewPlane", "DraftingViewportLayout.vb")
        Resume Next

    End Sub

    ''' <summary>
    ''' Rebuilds the sketch plane from the first three-point entry in FaceV, but only in face-select
    ''' mode or when CommandSelectNewOffsetAngleSketch is 2. Returns False otherwise, or when FaceV
    ''' is Nothing or empty, and True once SetNewPlane has been called.
    ''' </summary>
    Public Function SetPlaneByFace(ByVal dx As Double, ByVal dy As Double, ByVal dz As Double, ByVal Angle As Double) As Boolean
        On Error GoTo PROC_ERR

        Dim i As Integer
        Dim j As Integer
        Dim k As Integer
        Dim l As Integer

        Dim matchCount As Integer
        Dim helpPlane As devDept.Geometry.Plane
        Dim FaceBoxVertices() As devDept.Geometry.Point3D
        Dim FaceTransformation As devDept.Geometry.Transformation

        FaceTransformation = New devDept.Geometry.Transformation

        If FaceV Is Nothing Then Exit Function

        If CommandSelectFace Or CommandSelectNewOffsetAngleSketch = 2 Then
            If FaceV.Count <> 0 Then

                FaceBoxVertices = FaceV.Item(0)

                ' The offset dx, dy, dz is applied to all three points before the rotation. The
                ' rotation, converted from degrees, then turns the already-moved points about the
                ' world X axis.
                If dx <> 0 Or dy <> 0 Or dz <> 0 Then
                    FaceTransformation = New devDept.Geometry.Transformation()
                    FaceTransformation.Translation(dx, dy, dz)
                    FaceBoxVertices(0).TransformBy(FaceTransformation)
                    FaceBoxVertices(1).TransformBy(FaceTransformation)
                    FaceBoxVertices(2).TransformBy(FaceTransformation)
                End If

                If Angle <> 0 Then
                    FaceTransformation = New devDept.Geometry.Transformation()
                    FaceTransformation.Rotation(oMath.DegreesToRadians(Angle), devDept.Geometry.Plane.XY.AxisX)

                    FaceBoxVertices(0).TransformBy(FaceTransformation)
                    FaceBoxVertices(1).TransformBy(FaceTransformation)
                    FaceBoxVertices(2).TransformBy(FaceTransformation)

                End If


                ' Looks for a pair of points that differ in exactly one coordinate, with exact
                ' comparisons and no tolerance. That pair is passed first and the remaining point
                ' k third. For example, with (0,0,0), (5,5,0), (5,0,0), pair 0,1 matches only Z
                ' while pair 0,2 matches Y and Z, so k = 1 and the order is 0, 2, 1.
                For i = 0 To 1
                    For j = i + 1 To 2

                        matchCount = 0

                        If FaceBoxVertices(i).X = FaceBoxVertices(j).X Then
                            matchCount = matchCount + 1
                        End If

                        If FaceBoxVertices(i).Y = FaceBoxVertices(j).Y Then
                            matchCount = matchCount + 1
                        End If

                        If FaceBoxVertices(i).Z = FaceBoxVertices(j).Z Then
                            matchCount = matchCount + 1
                        End If


                        If matchCount = 2 Then
                            If i = 0 And j = 1 Or i = 1 And j = 0 Then
                                k = 2
                            ElseIf i = 1 And j = 2 Or i = 2 And j = 1 Then
                                k = 0
                            ElseIf i = 0 And j = 2 Or i = 2 And j = 0 Then
                                k = 1
                            End If
                            helpPlane = New devDept.Geometry.Plane(FaceBoxVertices(i), FaceBoxVertices(j), FaceBoxVertices(k))
                            GoTo Skip0
                        End If

                    Next j
                Next i

                ' When no pair differs in exactly one coordinate, the points are used in their
                ' stored order; identical points, which match on all three coordinates, also end
                ' up here.
                helpPlane = New devDept.Geometry.Plane(FaceBoxVertices(0), FaceBoxVertices(1), FaceBoxVertices(2))

Skip0:

                ' SetNewPlane receives the moved points as well, so FacePoints and the UCS origin
                ' follow the offset and rotation.
                Call SetNewPlane(helpPlane, FaceBoxVertices)

                SetPlaneByFace = True

            Else
                SetPlaneByFace = False
            End If
        Else
            SetPlaneByFace = False
        End If

        Exit Function
PROC_ERR:
        Call ShowErrorMessage(Err.Description, "Function SetPlaneByFace", "DraftingViewportLayout.vb")
        Resume Next

    End Function
End Class
End Namespace
