' Takes the values typed into the coordinate text boxes and hands them to whichever drawing or
' modelling command is active. The branch is picked by an ordered ElseIf chain over the viewport's
' command flags, DialogId and how many points are already in the shared points list. Each branch
' parses TextBoxValues with ValReplaceComma and turns the values into points, distances, angles or
' counts, mapping UCS entries through U_Sign, V_Sign and GetRealPlanePoint. It then adds entities,
' calls a Do… operation, or stores a point in points for a later entry. PushUndo is taken before
' entities change and PushLast after the larger operations, and most branches end with ClearAll,
' ClearPoints or EndTextBoxes, often followed by StartTextBoxes for the next entry. Branches are
' tested in order, so a flag combination that matches an earlier condition never reaches a later
' one.
Option Strict Off
Option Explicit On

Imports devDept.Eyeshot.Entities
Imports devDept.Geometry
Imports devDept.Graphics
Imports devDept.Eyeshot.Control
Imports devDept.Eyeshot

Namespace DraftingViewportLayoutNameSpace

Partial Class DraftingViewportLayout
    Inherits devDept.Eyeshot.ViewportLayout

    ''' <summary>
    ''' Called once per committed entry. The same command, such as a line, arc or move, passes
    ''' through different branches on its first and later entries, because several conditions also
    ''' test points.Count; a new branch must be placed in the chain so that no earlier condition
    ''' already catches its flag combination.
    ''' </summary>
    Sub ExecuteTextBoxCommand()
        Dim PlanePoint As Point3D
        Dim I As Integer, j As Integer
        Dim PolarAngle As Double = 0
        Dim RPPAngle As Double = 0
        Dim RPPRadius As Double = 0
        Dim dLineAngle As Double = 0
        Dim dStartRadius As Double = 0
        Dim OffsetDist As Double = 0
        Dim Revolve As Boolean
        Dim vnList() As Integer, pList As List(Of Point3D)
        Dim wPlane As Point3D
        ' With On Error Resume Next, a runtime error inside any branch carries on with the next
        ' statement instead of leaving the method. The closing lines that blank TextBox1 and call
        ' SetFocusToMe are therefore still reached unless a branch leaves through Exit Sub.
        On Error Resume Next

        ' Fillet-radius dialog. A non-zero radius runs an arc fillet and switches the command back
        ' to point picking. A radius of zero runs DoFillet(False) instead and switches to pick
        ' selection.
        If Dialog_ArcFilletRadius Then
            ' When the stored value for box 1 is still empty, the live TextBox1 text is used
            ' instead; the same fallback opens each of the dialog branches below.
            If TextBoxValues(1) = "" Then
                TextBoxValues(1) = TextBox1.text
            End If

            ArcFilletRadius = ValReplaceComma(TextBoxValues(1))
            ' prevArcFilletRadius keeps whatever was entered, zero included, so the remembered
            ' value can be zero.
            prevArcFilletRadius = ArcFilletRadius
            If Not ArcFilletRadius = 0 Then
                DoArcFillet(ArcFilletRadius)
                CommandArcFillet = False
                CommandPickPoint = True
                DisableSelection()

            Else
                ' One undo snapshot is pushed before the zero-radius fillet, and bPauseUndo is
                ' held True only for the duration of DoFillet and set back to False straight after
                ' it.
                PushUndo()

                bPauseUndo = True
                DoFillet(False)
                bPauseUndo = False
                CommandFillet = False
                CommandSelectByPick = True
            End If

            ' ClearAll runs on both the arc-fillet path and the plain-fillet path.
            ClearAll()
        ElseIf Dialog_FaceFilletRadius Then
            ' Face fillet: the radius goes straight to DoFilletFace with no zero check, then all
            ' state is cleared.
            If TextBoxValues(1) = "" Then
                TextBoxValues(1) = TextBox1.text
            End If

            ArcFilletRadius = ValReplaceComma(TextBoxValues(1))
            prevArcFilletRadius = ArcFilletRadius
            DoFilletFace(ArcFilletRadius)
            ClearAll()

        ElseIf Dialog_EdgeFilletRadius Then
            ' Edge fillet: same handling as the face fillet, routed to DoFilletEdges.
            If TextBoxValues(1) = "" Then
                TextBoxValues(1) = TextBox1.text
            End If

            ArcFilletRadius = ValReplaceComma(TextBoxValues(1))
            prevArcFilletRadius = ArcFilletRadius
            DoFilletEdges(ArcFilletRadius)
            ClearAll()

        ElseIf Dialog_ChamferDist Then
            ' Chamfer dialog. The distance is remembered even when it is zero, but DoChamfer runs
            ' only for a non-zero value. The command returns to point picking either way.
            If TextBoxValues(1) = "" Then
                TextBoxValues(1) = TextBox1.text
            End If

            ChamferDist = ValReplaceComma(TextBoxValues(1))
            prevChamferDist = ChamferDist

            ' A zero distance skips DoChamfer, yet the flags below are still reset, so entering 0
            ' ends the chamfer without changing geometry.
            If Not ChamferDist = 0 Then
                DoChamfer(ChamferDist)
            End If
            CommandChamfer = False
            CommandPickPoint = True
            DisableSelection()
            ClearAll()

        ElseIf Dialog_FaceChamferDist Then
            ' Face chamfer passes the distance on unchecked, so zero also reaches DoChamferFace.
            If TextBoxValues(1) = "" Then
                TextBoxValues(1) = TextBox1.text
            End If

            ChamferDist = ValReplaceComma(TextBoxValues(1))
            prevChamferDist = ChamferDist
            DoChamferFace(ChamferDist)
            ClearAll()

        ElseIf Dialog_EdgeChamferDist Then
            ' Edge chamfer mirrors the face chamfer, routed to DoChamferEdges.
            If TextBoxValues(1) = "" Then
                TextBoxValues(1) = TextBox1.text
            End If

            ChamferDist = ValReplaceComma(TextBoxValues(1))
            prevChamferDist = ChamferDist
            DoChamferEdges(ChamferDist)
            ClearAll()

        ElseIf Dialog_SetData Then
            ' SetData receives the raw text of box 1, unparsed.
            If TextBoxValues(1) = "" Then
                TextBoxValues(1) = TextBox1.text
            End If

            Dim txt As String
            txt = TextBoxValues(1)
            SetData(txt)
            ClearAll()

        ElseIf DrawingPoints Then
            ' Point entry. With CommandMoveRotateOrigin the boxes hold X, Y and an angle for
            ' moving and then rotating the UCS origin. Otherwise they hold X, Y and Z for a new
            ' point entity.
            If CommandMoveRotateOrigin Then
                Dim mP As New Point3D(0, 0, 0)
                mP.X = ValReplaceComma(TextBoxValues(1))
                mP.Y = ValReplaceComma(TextBoxValues(2))
                RPPAngle = ValReplaceComma(TextBoxValues(3))
                ' Z is forced to 0 and X and Y are divided by U_Sign and V_Sign before
                ' GetRealPlanePoint maps them; for example, if U_Sign were -1, an entry of 5 would
                ' become -5. The origin is set before the rotation is applied.
                mP.Z = 0
                mP.X /= U_Sign
                mP.Y /= V_Sign
                PlanePoint = GetRealPlanePoint(mP)
                EndTextBoxes()

                SetNewUCSOrigin(PlanePoint)
                RotateOrigin(RPPAngle)
                ClearAll()

            Else
                PlanePoint = New Point3D(0, 0, 0)
                PlanePoint.X = ValReplaceComma(TextBoxValues(1))
                PlanePoint.Y = ValReplaceComma(TextBoxValues(2))
                PlanePoint.Z = ValReplaceComma(TextBoxValues(3))

                Dim mPoint As New devDept.Eyeshot.Entities.Point(PlanePoint)
                PushUndo()
                AddAndRefresh(mPoint, m_CurrentLayer, m_CurrentColor)

                ' Boxes 1 to TextBoxMaxIndex - 1 are blanked so the next point starts empty.
                ' NextTextBox then keeps the point command running for another entry instead of
                ' ending it.
                For I = 1 To TextBoxMaxIndex - 1
                    TextBoxValues(I) = ""
                Next
                NextTextBox()
            End If

        ElseIf UCS_ON And CommandSelectUCSOrigin Then
            ' UCS origin pick: uses the same UCS mapping as the move-rotate case, with Z at 0 and
            ' no angle.
            Dim wPlanePoint = New Point3D(0, 0, 0)
            wPlanePoint.X = ValReplaceComma(TextBoxValues(1))
            wPlanePoint.Y = ValReplaceComma(TextBoxValues(2))
            wPlanePoint.Z = 0
            wPlanePoint.X /= U_Sign
            wPlanePoint.Y /= V_Sign
            PlanePoint = GetRealPlanePoint(wPlanePoint)
            EndTextBoxes()

            SetNewUCSOrigin(PlanePoint)
            ClearAll()

        ElseIf drawingImportPoint Then
            ' Import insertion point. Without a UCS the three boxes are X, Y and Z, used as typed.
            ' With a UCS, X and Y go through the UCS mapping from a Z of 0, and box 3 is read as
            ' ImportTimes instead.
            Dim wPlanePoint = New Point3D(0, 0, 0)
            wPlanePoint.X = ValReplaceComma(TextBoxValues(1))
            wPlanePoint.Y = ValReplaceComma(TextBoxValues(2))

            ' Under a UCS, ImportTimes is the only value passed from box 3. Without a UCS it keeps
            ' whatever value it already held.
            If Not UCS_ON Then
                wPlanePoint.Z = ValReplaceComma(TextBoxValues(3))

            Else
                wPlanePoint.X /= U_Sign
                wPlanePoint.Y /= V_Sign
                wPlanePoint = GetRealPlanePoint(wPlanePoint)
                ImportTimes = ValReplaceComma(TextBoxValues(3))
            End If

            DoImport(False, wPlanePoint, ImportTimes)

            For I = 1 To TextBoxMaxIndex - 1
                TextBoxValues(I) = ""
            Next

            EndTextBoxes()
            ClearAll()

        ElseIf drawingExportPoint Then
            ' Export point: the UCS mapping is applied whether or not UCS_ON is set, and Z is
            ' always 0 before mapping.
            Dim wPlanePoint = New Point3D(0, 0, 0)
            wPlanePoint.X = ValReplaceComma(TextBoxValues(1))
            wPlanePoint.Y = ValReplaceComma(TextBoxValues(2))
            wPlanePoint.Z = 0
            wPlanePoint.X /= U_Sign
            wPlanePoint.Y /= V_Sign
            wPlanePoint = GetRealPlanePoint(wPlanePoint)
            DoExport(wPlanePoint)

            For I = 1 To TextBoxMaxIndex - 1
                TextBoxValues(I) = ""
            Next

            EndTextBoxes()
            ClearAll()

        ElseIf DrawingPolyLine And DialogId = 1 Then
            ' Polyline with DialogId 1: an absolute X, Y, Z vertex is appended. The text boxes are
            ' restarted, so vertices keep collecting in points until the polyline is finished
            ' elsewhere.
            PlanePoint = New Point3D(0, 0, 0)

            PlanePoint.X = ValReplaceComma(TextBoxValues(1))
            PlanePoint.Y = ValReplaceComma(TextBoxValues(2))
            PlanePoint.Z = ValReplaceComma(TextBoxValues(3))
            points.Add(PlanePoint)
            EndTextBoxes()
            StartTextBoxes()

        ElseIf DrawingPolyLine And DialogId = 2 Then
            ' Polyline with DialogId 2: box 1 is an angle and box 2 a distance, placing the next
            ' vertex relative to the last one in points. On XY, YZ or ZX, the matching pair of
            ' coordinates goes to oMath.PolarPoint, and the last two arguments are the PlanePoint
            ' coordinates it fills, so the third stays 0. Relies on points already holding a
            ' vertex.
            PlanePoint = New Point3D(0, 0, 0)
            PolarAngle = ValReplaceComma(TextBoxValues(1))
            RPPRadius = ValReplaceComma(TextBoxValues(2))
            If mPlane = Plane.XY Then
                oMath.PolarPoint(points(points.Count() - 1).X, points(points.Count() - 1).Y,
                                 RPPRadius, PolarAngle, PlanePoint.X, PlanePoint.Y)

            ElseIf mPlane = Plane.YZ Then
                oMath.PolarPoint(points(points.Count() - 1).Y, points(points.Count() - 1).Z,
                                 RPPRadius, PolarAngle, PlanePoint.Y, PlanePoint.Z)

            ElseIf mPlane = Plane.ZX Then
                oMath.PolarPoint(points(points.Count() - 1).X, points(points.Count() - 1).Z,
                                 RPPRadius, PolarAngle, PlanePoint.X, PlanePoint.Z)

            Else
                ' For any other plane, the last vertex is first converted with
                ' GetWorkingPlanePoint, and the new vertex is stored in those working-plane
                ' coordinates without mapping back.
                wPlane = GetWorkingPlanePoint(points(points.Count() - 1))
                oMath.PolarPoint(wPlane.X, wPlane.Y, RPPRadius, PolarAngle, PlanePoint.X, PlanePoint.Y)
            End If

            points.Add(PlanePoint)
            EndTextBoxes()
            StartTextBoxes()

        ElseIf CommandAssembly1 Then
            ' The assembly and datum commands run once and clear their own flag, so the next entry
            ' falls through to other branches.
            CreateAssembly(1)
            CommandAssembly1 = False

        ElseIf CommandAssembly2 Then
            CreateAssembly(2)
            CommandAssembly2 = False

        ElseIf CommandGetDatum Then
            CreateDatum()
            CommandGetDatum = False

        ElseIf ObjectManipulatorLine And CommandObjectManipulator Then
            ' With the line manipulator active, the entry translates the selection and then
            ' re-places the manipulator origin.
            ObjectManipulatorTranslateSelected()
            SetObjectManipulatorOriginPosition()

        ElseIf _
            (UCS_ON And Not ObjectManipulatorArc) And
            ((DrawingLine And points.Count = 0) Or ((DrawingCircle Or CommandPolarArray) And points.Count = 0) Or
             ((DrawingRectangle Or CommandMove Or CommandCopy) And points.Count = 0) Or (DrawingArc And points.Count = 0) Or
             (CommandText And points.Count = 0) Or (DrawingArcStartEndRadius And points.Count = 0) Or (CommandRectArray And points.Count = 0) Or
             (DrawingPolyLine And points.Count = 0 And DialogId = 0) Or ((CommandMirror Or CommandRevolveLine <> 0) And points.Count = 0) Or
             ((CommandExtrudeSolid Or CommandExtrudeSurface) And points.Count = 0) Or (CommandRevolveSurface And points.Count = 0) Or
             (CommandRotate And points.Count = 0) Or ((DialogId = 1) And CommandSelectNewOffsetAngleSketch <> 2)) Then
            ' First point of most 2D commands while a UCS is on and the arc manipulator is off. X
            ' and Y are divided by U_Sign and V_Sign, Z is forced to 0, and GetRealPlanePoint maps
            ' the point before it is appended. DialogId 1 also matches here at any point count,
            ' except while CommandSelectNewOffsetAngleSketch is 2; that case is left to the next
            ' branch.
            PlanePoint = New Point3D(0, 0, 0)
            PlanePoint.X = ValReplaceComma(TextBoxValues(1))
            PlanePoint.Y = ValReplaceComma(TextBoxValues(2))
            PlanePoint.Z = 0
            PlanePoint.X /= U_Sign
            PlanePoint.Y /= V_Sign
            PlanePoint = GetRealPlanePoint(PlanePoint)
            points.Add(PlanePoint)

            ' With DialogId 1 the new point closes a line from the previous one, so points must
            ' already hold an entry. The line is added under a fresh undo snapshot and the points
            ' are cleared.
            If DialogId = 1 Then
                PushUndo()
                Dim mLine As New devDept.Eyeshot.Entities.Line(points(points.Count() - 2), points(points.Count() - 1))
                AddAndRefresh(mLine, m_CurrentLayer, m_CurrentColor)
                ClearPoints()
            End If

            ' Resetting DialogId to 0 keeps the next entry out of the DialogId 1 and DialogId 2
            ' branches.
            DialogId = 0

            ' For a polar array, PolarArrayRadius is the distance from the point just entered to
            ' the centre of the selection's 2D bounding box, mapped through GetRealPlanePoint; for
            ' example, minX 2 and maxX 10 give a centre X of 6. A radius of 0 later keeps the
            ' polar-array branch from running.
            If CommandPolarArray Then
                Dim minX, minY, maxX, maxY As Double
                GetSelected2DBorder(minX, minY, maxX, maxY)
                SelectedCenterX = minX + (maxX - minX) / 2
                SelectedCenterY = minY + (maxY - minY) / 2
                PolarArrayRadius = GetRealPlanePoint(New Point3D(SelectedCenterX, SelectedCenterY, 0)).DistanceTo(points(0))
                Invalidate()
            End If

            EndTextBoxes()
            StartTextBoxes()
        ElseIf _
            (Not UCS_ON) And
            ((DrawingLine And points.Count = 0) Or ((DrawingCircle Or CommandPolarArray) And points.Count = 0) Or
             ((DrawingRectangle Or CommandMove Or CommandCopy) And points.Count = 0) Or (DrawingArc And points.Count = 0) Or
             (CommandText And points.Count = 0) Or (DrawingArcStartEndRadius And points.Count = 0) Or (CommandRectArray And points.Count = 0) Or
             (DrawingPolyLine And points.Count = 0 And DialogId = 0) Or ((CommandMirror Or CommandRevolveLine <> 0) And points.Count = 0) Or
             ((CommandExtrudeSolid Or CommandExtrudeSurface) And points.Count = 0) Or (CommandRevolveSurface And points.Count = 0) Or
             (CommandRotate And points.Count = 0) Or (DialogId = 1)) Or (CommandSelectNewOffsetAngleSketch = 2) Or
                                                                        (Drawing3DLine And Not ObjectManipulatorArc) Then
            ' Non-UCS first points. Two cases also match with a UCS on, because they sit outside
            ' the Not UCS_ON group: CommandSelectNewOffsetAngleSketch = 2, and Drawing3DLine
            ' without the arc manipulator.
            If CommandSelectNewOffsetAngleSketch = 2 Then
                Dim A As Double, B As Double, C As Double, D As Double
                ' In the offset-angle sketch mode, DialogId 1 fills A, B and C from the three
                ' boxes with D at 0, while DialogId 2 fills only D from box 1. Any other DialogId
                ' leaves all four at their default of 0.
                If DialogId = 1 Then
                    A = ValReplaceComma(TextBoxValues(1))
                    B = ValReplaceComma(TextBoxValues(2))
                    C = ValReplaceComma(TextBoxValues(3))
                    D = 0
                ElseIf DialogId = 2 Then
                    D = ValReplaceComma(TextBoxValues(1))
                    A = 0
                    B = 0
                    C = 0
                End If

                EndTextBoxes()

                ' EndTextBoxes has already run. Only a True result clears state and selection,
                ' rotates the camera at mouseLocation, zooms to fit and redraws; a False result
                ' leaves the rest as it is.
                If SetPlaneByFace(A, B, C, D) Then
                    ClearAll()
                    ClearAllSelection()
                    RotateCamera(mouseLocation)
                    ZoomFit()
                    Invalidate()
                End If

            Else
                ' DialogId 1 without a UCS: a full X, Y, Z point closes a line from the previous
                ' point, after which points is cleared.
                If DialogId = 1 Then
                    PlanePoint = New Point3D(0, 0, 0)
                    PlanePoint.X = ValReplaceComma(TextBoxValues(1))
                    PlanePoint.Y = ValReplaceComma(TextBoxValues(2))
                    PlanePoint.Z = ValReplaceComma(TextBoxValues(3))
                    points.Add(PlanePoint)
                    PushUndo()
                    Dim mLine As New devDept.Eyeshot.Entities.Line(points(points.Count() - 2), points(points.Count() - 1))
                    AddAndRefresh(mLine, m_CurrentLayer, m_CurrentColor)
                    ClearPoints()
                ElseIf Drawing3DLine Then
                    ' 3D line: each entry appends an X, Y, Z point, and a line is created once
                    ' exactly two points are present; points is then cleared for the next line.
                    PlanePoint = New Point3D(0, 0, 0)
                    PlanePoint.X = ValReplaceComma(TextBoxValues(1))
                    PlanePoint.Y = ValReplaceComma(TextBoxValues(2))
                    PlanePoint.Z = ValReplaceComma(TextBoxValues(3))
                    points.Add(PlanePoint)

                    ' With the line manipulator active, the point translates the selection
                    ' instead. Exit Sub here also skips blanking TextBox1 and the SetFocusToMe
                    ' call at the end.
                    If ObjectManipulatorLine Then
                        ObjectManipulatorTranslateSelected()
                        DialogId = 0
                        Exit Sub
                    End If

                    If points.Count = 2 Then
                        Dim mLine As New devDept.Eyeshot.Entities.Line(points(points.Count() - 2), points(points.Count() - 1))
                        PushUndo()
                        AddAndRefresh(mLine, m_CurrentLayer, m_CurrentColor)
                        ClearPoints()
                    End If
                End If

                ' DialogId is reset and the boxes restarted on every non-sketch path of this
                ' branch.
                DialogId = 0
                EndTextBoxes()
                StartTextBoxes()
            End If

        ElseIf CommandText And points.Count = 1 Then
            ' Text placement once the insertion point is in points(0): box 1 is the string, box 2
            ' the height and box 3 the angle in degrees. Nothing is added when the height is zero
            ' or the string is empty, and the text boxes then stay open.
            Dim txt As String
            txt = TextBoxValues(1)
            TextHeight = ValReplaceComma(TextBoxValues(2))
            TextAngle = ValReplaceComma(TextBoxValues(3))

            If Not TextHeight = 0 And txt <> "" Then
                Dim Man_Text As New Text(mPlane, points(0), txt, TextHeight)

                ' A non-zero angle rotates the text about Plane.XY.AxisZ through the insertion
                ' point, whatever mPlane is; for example, 90 becomes about 1.5708 radians.
                If Not TextAngle = 0 Then
                    Dim T As New Transformation()
                    T.Rotation(oMath.DegreesToRadians(TextAngle), Plane.XY.AxisZ, points(0))
                    Man_Text.TransformBy(T)
                End If

                ' PushUndo runs before the add and PushLast after the clean-up, so this text is
                ' the only change between them.
                PushUndo()
                Entities.Add(Man_Text, m_CurrentLayer, m_CurrentColor)
                bIsChanged = True
                ClearAll()
                ClearPoints()
                Invalidate()
                EndTextBoxes()
                PushLast()
            End If

        ElseIf (CommandRevolveLine <> 0) And points.Count = 1 Then
            ' Revolve axis. From the first axis point, an angle in box 1 and a length in box 2
            ' give the second point, computed in working-plane X and Y. RevolveLine keeps the
            ' resulting line, whose start and direction later drive RevolveAsSolid and
            ' RevolveAsSurface.
            PlanePoint = New Point3D(0, 0, 0)
            PolarAngle = ValReplaceComma(TextBoxValues(1))
            RPPRadius = ValReplaceComma(TextBoxValues(2))
            points(0) = GetWorkingPlanePoint(points(0))
            points(1) = GetWorkingPlanePoint(points(1))
            oMath.PolarPoint(points(0).X, points(0).Y, RPPRadius, PolarAngle, PlanePoint.X, PlanePoint.Y)
            points.Add(PlanePoint)

            RevolveLine = New Line(points(0), points(1))

            ' A value of 1 hands over to the solid revolve and 2 to the surface revolve; their
            ' parameters are read on the following entry.
            If CommandRevolveLine = 1 Then
                CommandRevolveSolid = True
                SetView(MyViewType, False, AnimateCamera)

            ElseIf CommandRevolveLine = 2 Then
                CommandRevolveSurface = True
                SetView(MyViewType, False, AnimateCamera)
            End If

            ' Resetting CommandRevolveLine to 0 stops both this branch and the first-point
            ' branches that test CommandRevolveLine <> 0 from catching the next entry.
            CommandRevolveLine = 0
            ClearPoints()
            Invalidate()
            EndTextBoxes()
            StartTextBoxes()

        ElseIf CommandMirror And points.Count = 1 Then
            ' Mirror uses the same polar construction as the revolve axis. The line from points(0)
            ' to the computed point is passed to DoMirror, and selection and points are then
            ' cleared.
            PlanePoint = New Point3D(0, 0, 0)
            PolarAngle = ValReplaceComma(TextBoxValues(1))
            RPPRadius = ValReplaceComma(TextBoxValues(2))
            points(0) = GetWorkingPlanePoint(points(0))
            points(1) = GetWorkingPlanePoint(points(1))
            oMath.PolarPoint(points(0).X, points(0).Y, RPPRadius, PolarAngle, PlanePoint.X, PlanePoint.Y)
            points.Add(PlanePoint)
            Dim mLine As New Line(points(0), points(1))

            DoMirror(mLine)
            ClearAllSelection()
            ClearPoints()
            Invalidate()
            EndTextBoxes()

        ElseIf ObjectManipulatorArc Or (DrawingPolyLine And points.Count >= 1) Or ((DrawingLine Or Drawing3DLine) And points.Count = 1) Or
               (DrawingArc And points.Count = 1) Or (DrawingArcStartEndRadius And points.Count = 1) Or DialogId = 2 Then
            ' Second and later points entered as an angle (box 1) and a distance (box 2) from the
            ' last point in points. This serves lines, 3D lines, polylines, arcs, any DialogId 2
            ' entry, and every entry while the arc manipulator is active.
            PlanePoint = New Point3D(0, 0, 0)
            PolarAngle = ValReplaceComma(TextBoxValues(1))
            RPPRadius = ValReplaceComma(TextBoxValues(2))

            ' Under a UCS only the distance is divided by U_Sign; for example, if U_Sign were -1,
            ' a distance of 4 would become -4. The angle is left unchanged.
            If UCS_ON Then
                RPPRadius /= U_Sign
            End If

            If mPlane = Plane.XY Then
                oMath.PolarPoint(points(points.Count() - 1).X, points(points.Count() - 1).Y, RPPRadius, PolarAngle, PlanePoint.X,
                                 PlanePoint.Y)

            ElseIf mPlane = Plane.YZ Then
                oMath.PolarPoint(points(points.Count() - 1).Y, points(points.Count() - 1).Z, RPPRadius, PolarAngle, PlanePoint.Y,
                                 PlanePoint.Z)

            ElseIf mPlane = Plane.ZX Then
                oMath.PolarPoint(points(points.Count() - 1).X, points(points.Count() - 1).Z, RPPRadius, PolarAngle, PlanePoint.X,
                                 PlanePoint.Z)

            Else
                ' On any other plane, the polar step is done in working-plane coordinates and the
                ' result mapped back with GetRealPlanePoint, so points stays in real coordinates
                ' here.
                wPlane = GetWorkingPlanePoint(points(points.Count() - 1))
                oMath.PolarPoint(wPlane.X, wPlane.Y, RPPRadius, PolarAngle, PlanePoint.X, PlanePoint.Y)
                PlanePoint = GetRealPlanePoint(PlanePoint)
            End If

            points.Add(PlanePoint)

            ' Lines are built from the last two points and points is then cleared. Polyline and
            ' arc entries keep their points, so a second arc point moves the next entry into the
            ' branch that needs two points.
            If DrawingLine Or (Drawing3DLine And Not ObjectManipulatorArc) Then
                If ObjectManipulatorLine Then
                    ObjectManipulatorTranslateSelected()
                    Exit Sub
                End If

                Dim mLine As New devDept.Eyeshot.Entities.Line(points(points.Count() - 2), points(points.Count() - 1))
                PushUndo()
                AddAndRefresh(mLine, m_CurrentLayer, m_CurrentColor)
                ClearPoints()

            ElseIf DrawingArc And ObjectManipulatorArc Then
                ' With the arc manipulator, the raw text of box 1 is passed to rotate the
                ' selection. Exit Sub skips the DialogId reset and the final TextBox1 clean-up.
                ObjectManipulatorRotateSelected(TextBoxValues(1))
                SetObjectManipulatorOriginPosition()
                Exit Sub
            End If

            DialogId = 0
            EndTextBoxes()
            StartTextBoxes()

        ElseIf DrawingArcStartEndRadius And points.Count = 2 Then
            ' Start-end-radius arc with both end points set: box 1 is the radius, passed to
            ' AddArcStartEndRadius together with current.
            dStartRadius = ValReplaceComma(TextBoxValues(1))
            AddArcStartEndRadius(current, dStartRadius)

        ElseIf DrawingArc And points.Count = 2 Then
            ' Third arc entry, with points(0) and points(1) already set. The radius is the
            ' distance between them, dLineAngle comes from LineInclination over the same pair, and
            ' box 1 is the sweep in degrees. The arc runs from dLineAngle to dLineAngle +
            ' PolarAngle around points(0); for example, 30 and 45 give 30 to 75 degrees, converted
            ' to radians.
            PlanePoint = New Point3D(0, 0, 0)
            PolarAngle = ValReplaceComma(TextBoxValues(1))

            If mPlane = Plane.XY Then
                oMath.LineInclination(points(1).X, points(1).Y, points(0).X, points(0).Y, dLineAngle)
                oMath.Distance(points(1).X, points(1).Y, points(0).X, points(0).Y, RPPRadius)
                oMath.PolarPoint(points(0).X, points(0).Y, RPPRadius, PolarAngle, PlanePoint.X, PlanePoint.Y)

            ElseIf mPlane = Plane.YZ Then
                oMath.LineInclination(points(1).Y, points(1).Z, points(0).Y, points(0).Z, dLineAngle)
                oMath.Distance(points(1).Y, points(1).Z, points(0).Y, points(0).Z, RPPRadius)
                oMath.PolarPoint(points(0).Y, points(0).Z, RPPRadius, PolarAngle, PlanePoint.Y, PlanePoint.Z)

            ElseIf mPlane = Plane.ZX Then
                oMath.LineInclination(points(1).X, points(1).Z, points(0).X, points(0).Z, dLineAngle)
                oMath.Distance(points(1).X, points(1).Z, points(0).X, points(0).Z, RPPRadius)
                oMath.PolarPoint(points(0).X, points(0).Z, RPPRadius, PolarAngle, PlanePoint.X, PlanePoint.Z)

                ' On ZX the start angle is shifted by 90 and the sweep negated after PlanePoint
                ' has been computed, so only the arc's angles change; for example, 30 and 45
                ' become an arc from 120 to 75 degrees.
                dLineAngle = dLineAngle + 90
                PolarAngle = -PolarAngle
            Else
                Dim wpPlane1 As Point3D = points(1)
                Dim wpPlane0 As Point3D = points(0)
                wpPlane1 = GetWorkingPlanePoint(wpPlane1)
                wpPlane0 = GetWorkingPlanePoint(wpPlane0)
                oMath.LineInclination(wpPlane1.X, wpPlane1.Y, wpPlane0.X, wpPlane0.Y, dLineAngle)
                oMath.Distance(wpPlane1.X, wpPlane1.Y, wpPlane0.X, wpPlane0.Y, RPPRadius)
                oMath.PolarPoint(wpPlane0.X, wpPlane0.Y, RPPRadius, PolarAngle, PlanePoint.X, PlanePoint.Y)
            End If

            points.Add(PlanePoint)

            ' With the arc manipulator, the three points only drive a rotation of the selection,
            ' and no arc entity is created.
            If ObjectManipulatorArc Then
                ObjectManipulatorRotateSelected(TextBoxValues(1))
                SetObjectManipulatorOriginPosition()
            Else
                Dim arc1 As New Arc(mPlane, points(0), RPPRadius, oMath.DegreesToRadians(dLineAngle),
                                    oMath.DegreesToRadians(dLineAngle + PolarAngle))
                ' The arc is regenerated with a fixed tolerance of 0.01 before AddAndRefresh.
                arc1.Regen(0.01)
                AddAndRefresh(arc1, m_CurrentLayer, m_CurrentColor)
                ClearPoints()
                EndTextBoxes()
                StartTextBoxes()
            End If

        ElseIf DrawingCircle And points.Count = 1 Then
            ' Box 1 is read as a diameter and halved, so 10 gives a circle of radius 5,
            ' regenerated with a tolerance of radius / 720, about 0.0069.
            PlanePoint = New Point3D(0, 0, 0)
            dStartRadius = ValReplaceComma(TextBoxValues(1)) / 2


            Dim arc1 As New Circle(mPlane, points(0), dStartRadius)
            arc1.Regen(dStartRadius / 720)

            PushUndo()
            AddAndRefresh(arc1, m_CurrentLayer, m_CurrentColor)
            ClearPoints()
            EndTextBoxes()
            StartTextBoxes()

        ElseIf CommandPolarArray And points.Count = 1 And Not PolarArrayRadius = 0.0 Then
            ' Polar array around the entered point: box 1 is the count and box 2 the total angle,
            ' and the circle uses the radius found when the first point was entered. The
            ' selection's bounding-box centre is recomputed here and passed as the rotation
            ' centre.
            PlanePoint = New Point3D(0, 0, 0)
            ArrayAngle = ValReplaceComma(TextBoxValues(2))
            Dim arc1 As New Circle(mPlane, points(0), PolarArrayRadius)
            arc1.Regen(PolarArrayRadius / 720)
            ArrayCnt = ValReplaceComma(TextBoxValues(1))
            Dim minX, minY, maxX, maxY As Double
            GetSelected2DBorder(minX, minY, maxX, maxY)
            SelectedCenterX = minX + (maxX - minX) / 2
            SelectedCenterY = minY + (maxY - minY) / 2

            If Not ArrayCnt = 0 Then
                ' A partial sweep divides the angle by ArrayCnt - 1, while a full 360 divides by
                ' ArrayCnt. For example, 180 and 4 pass a step of 60, and 360 and 4 pass a step of
                ' 90.
                If ArrayAngle <> 360.0# Then
                    DoPolarArray(arc1, ArrayAngle / (ArrayCnt - 1), ArrayCnt, SelectedCenterX, SelectedCenterY)
                Else
                    DoPolarArray(arc1, ArrayAngle / ArrayCnt, ArrayCnt, SelectedCenterX, SelectedCenterY)
                End If
            Else
                ' A count of 0 skips the division and passes the angle itself as the step.
                DoPolarArray(arc1, ArrayAngle, ArrayCnt, SelectedCenterX, SelectedCenterY)
            End If

            ClearAllSelection()
            ClearPoints()
            Invalidate()
            EndTextBoxes()

        ElseIf CommandExtrudeSurface And (points.Count <> 0 Or 0 <> 0) Then
            ' Surface extrusion of every shape in MyShapePoints, indexed from 1, by the distance
            ' in box 1. A distance of zero leaves everything untouched, including the text boxes.
            Dim dLineExtrusionIncrement As Double = 1
            Dim bRefreshActiveViewport As Boolean
            ExtrudeSurfDist = ValReplaceComma(TextBoxValues(1))

            If Not ExtrudeSurfDist = 0 Then
                EraseItemsToDelete()
                PushUndo()

                For I = 1 To UBound(MyShapePoints)
                    pList = MyShapePoints(I)
                    Dim ICurve As CompositeCurve = GetCompositeCurve(pList, mPlane)

                    ' Shapes with no composite curve, or with a single point, are skipped without
                    ' being deselected.
                    If ICurve IsNot Nothing And pList.Count > 1 Then
                        ' BOTH SIDES
                        If OptionBothSides Then
                            ' Both sides: the profile is moved back by the distance and extruded
                            ' by twice that. For example, 5 gives a shift of -5 and an extrusion
                            ' of 10, so the result straddles the original profile.
                            dLineExtrusionIncrement = 2
                            ICurve.Translate(GetRealVector(0, 0, -ExtrudeSurfDist))
                        End If

                        Dim NewSolidf As Solid = Nothing

                        ' On XY, YZ and ZX the extrusion runs along world Z, X and Y respectively.
                        ' Any other plane asks GetRealVector for the working-plane Z direction.
                        If mPlane = Plane.XY Then
                            NewSolidf = SolidExtrudeOpen(ICurve, 1, New Vector3D(0, 0, dLineExtrusionIncrement * ExtrudeSurfDist),
                                                         False)
                        ElseIf mPlane = Plane.YZ Then
                            NewSolidf = SolidExtrudeOpen(ICurve, 1, New Vector3D(dLineExtrusionIncrement * ExtrudeSurfDist, 0, 0), False)
                        ElseIf mPlane = Plane.ZX Then
                            NewSolidf = SolidExtrudeOpen(ICurve, 1, New Vector3D(0, dLineExtrusionIncrement * ExtrudeSurfDist, 0), False)
                        Else
                            NewSolidf = SolidExtrudeOpen(ICurve, 1, GetRealVector(0, 0, dLineExtrusionIncrement * ExtrudeSurfDist), False)
                        End If

                        ' When SolidExtrudeOpen returns Nothing, a single planar face is built
                        ' from the shape's first and last points: first, last, last raised, first
                        ' raised, and first again to close the path. For example, ends (0,0,0) and
                        ' (10,0,0) with a distance of 5 on XY give a rectangle up to Z = 5.
                        ' Interior points are not used.
                        If NewSolidf Is Nothing Then
                            j = pList.Count
                            Dim pList1 = New List(Of Point3D)

                            pList1.Add(pList(0).Clone())
                            pList1.Add(pList(j - 1).Clone())
                            pList1.Add(pList(j - 1).Clone())

                            If mPlane = Plane.XY Then
                                pList1(pList1.Count - 1).Z = pList1(pList1.Count - 1).Z + dLineExtrusionIncrement * ExtrudeSurfDist

                            ElseIf mPlane = Plane.YZ Then
                                pList1(pList1.Count - 1).X = pList1(pList1.Count - 1).X + dLineExtrusionIncrement * ExtrudeSurfDist

                            ElseIf mPlane = Plane.ZX Then
                                pList1(pList1.Count - 1).Y = pList1(pList1.Count - 1).Y + dLineExtrusionIncrement * ExtrudeSurfDist
                            Else
                                ' For other planes the raise is done by translating a temporary
                                ' Point entity with GetRealVector and copying its StartPoint back
                                ' into the list.
                                Dim mP1 As New devDept.Eyeshot.Entities.Point(pList1(pList1.Count - 1))
                                mP1.Translate(GetRealVector(0, 0, dLineExtrusionIncrement * ExtrudeSurfDist))
                                pList1(pList1.Count - 1).X = mP1.StartPoint.X
                                pList1(pList1.Count - 1).Y = mP1.StartPoint.Y
                                pList1(pList1.Count - 1).Z = mP1.StartPoint.Z
                            End If

                            pList1.Add(pList(0).Clone())

                            If mPlane = Plane.XY Then
                                pList1(pList1.Count - 1).Z = pList1(pList1.Count - 1).Z + dLineExtrusionIncrement * ExtrudeSurfDist

                            ElseIf mPlane = Plane.YZ Then
                                pList1(pList1.Count - 1).X = pList1(pList1.Count - 1).X + dLineExtrusionIncrement * ExtrudeSurfDist

                            ElseIf mPlane = Plane.ZX Then
                                pList1(pList1.Count - 1).Y = pList1(pList1.Count - 1).Y + dLineExtrusionIncrement * ExtrudeSurfDist
                            Else
                                Dim mP1 As New devDept.Eyeshot.Entities.Point(pList1(pList1.Count - 1))
                                mP1.Translate(GetRealVector(0, 0, dLineExtrusionIncrement * ExtrudeSurfDist))
                                pList1(pList1.Count - 1).X = mP1.StartPoint.X
                                pList1(pList1.Count - 1).Y = mP1.StartPoint.Y
                                pList1(pList1.Count - 1).Z = mP1.StartPoint.Z
                            End If

                            pList1.Add(pList(0).Clone())

                            Dim mLinearPath As New devDept.Eyeshot.Entities.LinearPath(pList1)
                            Dim Surf1 As devDept.Eyeshot.Entities.Surface = SurfaceCreatePlanar(mLinearPath)

                            Surf1.LineWeight = m_CurrentLineWeight
                            Surf1.LineWeightMethod = colorMethodType.byLayer

                            ' The face is built at full doubled height first and then moved back
                            ' by the distance, matching the shift applied to the curve for the
                            ' solid path.
                            If OptionBothSides Then
                                dLineExtrusionIncrement = 2
                                Surf1.Translate(GetRealVector(0, 0, -ExtrudeSurfDist))
                            End If

                            Entities.Add(Surf1, m_CurrentLayer, m_CurrentSolidColor)
                            bIsChanged = True
                            bRefreshActiveViewport = True
                        ElseIf NewSolidf IsNot Nothing Then
                            NewSolidf.LineWeight = m_CurrentLineWeight
                            NewSolidf.LineWeightMethod = colorMethodType.byLayer
                            Entities.Add(NewSolidf, m_CurrentLayer, m_CurrentSolidColor)
                            bIsChanged = True
                            bRefreshActiveViewport = True
                        End If
                    End If
                Next

                ' Only when something was added are the selected source entities deleted and
                ' PushLast taken. Otherwise state is just cleared, and the undo snapshot pushed at
                ' the start stays in place.
                If bRefreshActiveViewport Then
                    DeleteSelectedEntities()
                    ClearAll()
                    Invalidate()
                    EndTextBoxes()
                    PushLast()
                Else
                    ClearAll()
                End If
            End If

        ElseIf CommandExtrudeSolid And (points.Count <> 0 Or 0 <> 0) Then
            ' Solid extrusion: box 1 is the height and, with taper enabled, box 2 is the taper
            ' angle. MyParent, cloned into pList2, gives for each shape the index of another shape
            ' it belongs under, with 0 for a top-level shape.
            Dim ICurve As New List(Of ICurve)
            Dim ICurve2 As CompositeCurve
            Dim TheEntities(0) As Entity
            Dim newSolid As Solid
            Dim pList1 As List(Of Point3D)
            Dim step1 As Integer
            Dim pIndx As Integer
            Dim pList2() As Integer
            Dim pClosed() As Boolean

            ExtrudeZ = ValReplaceComma(TextBoxValues(1))

            If OptionExtrudeTaperON Then
                TaperAngle = ValReplaceComma(TextBoxValues(2))
            Else
                TaperAngle = 0
            End If


            If Not ExtrudeZ = 0 Then
                EraseItemsToDelete()
                PushUndo()
                pList2 = CType(MyParent.Clone(), Integer())
                ReDim pClosed(UBound(MyShapePoints))


                For I = 1 To UBound(MyShapePoints)
                    vnList = CType(MyEntN(I), Integer())
                    pList = MyShapePoints(I)
                    pIndx = 0

                    ICurve.Clear()

                    ' Only closed top-level shapes are extruded. Closed shapes whose pList2 entry
                    ' names this shape are collected as inner curves for SolidExtrudeClose, and
                    ' pClosed marks them.
                    If IsClosed(pList) And pList.Count > 0 Then
                        If pList2(I) = 0 Then
                            If Not pClosed(I) Then
                                For j = 1 To UBound(MyShapePoints)
                                    If Not I = j Then
                                        If pList2(j) = I Then
                                            pList1 = MyShapePoints(j)

                                            If IsClosed(pList1) And pList1.Count > 0 Then
                                                ICurve2 = GetCompositeCurve(pList1, mPlane)

                                                If OptionBothSides Then
                                                    ICurve2.Translate(GetRealVector(0, 0, -ExtrudeZ))
                                                End If

                                                ICurve.Add(ICurve2)
                                                pIndx = pIndx + 1
                                            End If

                                            pClosed(j) = True
                                        End If
                                    End If
                                Next

                                ' With no inner curves, the shape goes through ExtrudeBase with
                                ' the taper angle, which fills TheEntities; every filled entry is
                                ' added.
                                If pIndx = 0 Then
                                    ExtrudeBase(pList, TaperAngle, TheEntities)
                                End If

                                If pIndx = 0 And TheEntities(0) IsNot Nothing Then
                                    TheEntities(0).LineWeight = m_CurrentLineWeight
                                    TheEntities(0).LineWeightMethod = colorMethodType.byLayer

                                    ' In press-pull mode, a new solid is added as an entity only
                                    ' when RemoveMaterial returns False for it.
                                    If PressPullOn Then
                                        step1 = TheEntities.Count() - 1

                                        For j = 0 To step1
                                            If Not RemoveMaterial(TheEntities(j)) Then
                                                Entities.Add(TheEntities(j), m_CurrentLayer, m_CurrentSolidColor)
                                            End If
                                        Next
                                    Else
                                        step1 = TheEntities.Count() - 1

                                        For j = 0 To step1
                                            Entities.Add(TheEntities(j), m_CurrentLayer, m_CurrentSolidColor)
                                        Next
                                    End If

                                    bIsChanged = True
                                Else
                                    ICurve2 = GetCompositeCurve(pList, mPlane)

                                    ' Both sides moves the outer curve back by the height and
                                    ' extrudes twice the height, and the inner curves were moved
                                    ' the same way when they were collected. For example, a height
                                    ' of 8 gives a shift of -8 and an extrusion of 16.
                                    If OptionBothSides Then
                                        ICurve2.Translate(GetRealVector(0, 0, -ExtrudeZ))
                                        newSolid = SolidExtrudeClose(ICurve2, ICurve, GetRealVector(0, 0, 2 * ExtrudeZ))
                                    Else
                                        newSolid = SolidExtrudeClose(ICurve2, ICurve, GetRealVector(0, 0, ExtrudeZ))
                                    End If

                                    If newSolid IsNot Nothing Then
                                        newSolid.LineWeight = m_CurrentLineWeight
                                        newSolid.LineWeightMethod = colorMethodType.byLayer

                                        If PressPullOn Then
                                            If Not RemoveMaterial(newSolid) Then
                                                Entities.Add(newSolid, m_CurrentLayer, m_CurrentSolidColor)
                                            End If
                                        Else
                                            Entities.Add(newSolid, m_CurrentLayer, m_CurrentSolidColor)
                                        End If

                                        bIsChanged = True
                                    End If
                                End If
                            End If
                        End If
                    Else
                        ' Extrude found Open
                        Dim jy As Integer = UBound(vnList)

                        ' Open shapes have their source entities, listed in MyEntN from index 1,
                        ' deselected, so DeleteSelectedEntities below keeps them while the
                        ' extruded profiles are removed.
                        For j = 1 To jy
                            Entities(vnList(j)).Selected = False
                        Next
                    End If
                Next

                ' The flag is cleared, the remaining selection deleted and PushLast taken.
                ' DoUnionAll runs last, and only when g_AutoUnion is set.
                CommandExtrudeSolid = False
                DeleteSelectedEntities()
                ClearAll()
                Invalidate()
                EndTextBoxes()
                PushLast()

                If g_AutoUnion Then
                    DoUnionAll()
                End If
            End If

        ElseIf CommandRevolveSolid Then
            ' Solid revolve about RevolveLine: box 1 is the slice count, box 2 the start angle and
            ' box 3 the sweep in degrees. Zero slices or a zero sweep does nothing.
            Dim bProcessed As Boolean
            Dim RevolveCompositeCurve As CompositeCurve
            RevolveSlices = ValReplaceComma(TextBoxValues(1))
            RevolveStartAngle = ValReplaceComma(TextBoxValues(2))
            RevolveIncrement = ValReplaceComma(TextBoxValues(3))

            If Not RevolveSlices = 0 And Not RevolveIncrement = 0 Then
                If Not RevolveLine Is Nothing Then
                    EraseItemsToDelete()
                    PushUndo()

                    For I = 1 To UBound(MyShapePoints)
                        bProcessed = False
                        vnList = CType(MyEntN(I), Integer())
                        pList = MyShapePoints(I)

                        If IsClosed(pList) And pList.Count > 0 Then
                            RevolveCompositeCurve = GetCompositeCurve(pList, mPlane)

                            If Not RevolveCompositeCurve Is Nothing Then
                                If RevolveCompositeCurve.IsClosed And Not RevolveSlices = 0 Then
                                    Dim RevolveMaxAngle As Double = RevolveStartAngle + RevolveIncrement
                                    Dim newRevSolid As Solid

                                    ' The end angle is capped at 360 and turned back into a sweep.
                                    ' For example, a start of 300 with an increment of 120 gives
                                    ' 420, capped to 360, so a sweep of 60 is passed.
                                    If RevolveMaxAngle > 360 Then
                                        RevolveMaxAngle = 360
                                    End If

                                    RevolveMaxAngle = RevolveMaxAngle - RevolveStartAngle

                                    newRevSolid =
                                        RevolveCompositeCurve.RevolveAsSolid(
                                            oMath.DegreesToRadians(RevolveStartAngle), oMath.DegreesToRadians(RevolveMaxAngle),
                                            New Vector3D(RevolveLine.StartPoint, RevolveLine.EndPoint), RevolveLine.StartPoint,
                                            RevolveSlices, 1)

                                    If newRevSolid IsNot Nothing Then
                                        newRevSolid.LineWeight = m_CurrentLineWeight
                                        newRevSolid.LineWeightMethod = colorMethodType.byLayer

                                        If PressPullOn Then
                                            If Not RemoveMaterial(newRevSolid) Then
                                                Entities.Add(newRevSolid, m_CurrentLayer, m_CurrentSolidColor)
                                            End If
                                        Else
                                            Entities.Add(newRevSolid, m_CurrentLayer, m_CurrentSolidColor)
                                        End If

                                        bIsChanged = True
                                        bProcessed = True
                                    End If
                                End If
                            End If
                        End If

                        ' Shapes that produced no solid are deselected, so their source entities
                        ' survive DeleteSelectedEntities while revolved profiles are removed.
                        If Not bProcessed Then
                            For j = 1 To UBound(vnList)
                                Entities(vnList(j)).Selected = False
                            Next
                        End If
                    Next

                    ClearAll()
                    DeleteSelectedEntities()
                    Invalidate()
                    EndTextBoxes()
                    PushLast()

                    If g_AutoUnion Then
                        DoUnionAll()
                    End If
                End If
            End If

        ElseIf CommandRevolveSurface And points.Count <> 0 And Not RevolveLine Is Nothing Then
            ' Surface revolve: box 1 is the start angle and box 2 the sweep, capped the same way
            ' to end at 360. Every shape is tried, open or closed, and every non-null surface
            ' returned is added.
            Dim Regions() As Surface
            Dim RevolveCompositeCurve As CompositeCurve
            RevolveStartAngle = ValReplaceComma(TextBoxValues(1))
            RevolveIncrement = ValReplaceComma(TextBoxValues(2))

            If Not RevolveIncrement = 0 Then
                EraseItemsToDelete()
                PushUndo()

                For I = 1 To UBound(MyShapePoints)
                    Revolve = False
                    vnList = CType(MyEntN(I), Integer())
                    pList = MyShapePoints(I)
                    RevolveCompositeCurve = GetCompositeCurve(pList, mPlane)

                    If Not RevolveCompositeCurve Is Nothing Then
                        Dim RevolveMaxAngle As Double = RevolveStartAngle + RevolveIncrement
                        If RevolveMaxAngle > 360 Then RevolveMaxAngle = 360
                        RevolveMaxAngle = RevolveMaxAngle - RevolveStartAngle

                        Regions =
                            RevolveCompositeCurve.RevolveAsSurface(
                                oMath.DegreesToRadians(RevolveStartAngle), oMath.DegreesToRadians(RevolveMaxAngle), RevolveLine)

                        ' bIsChanged is set whenever an array comes back. Revolve, by contrast,
                        ' records whether any surface was actually added, which drives the
                        ' deselect step below.
                        If Not Regions Is Nothing Then
                            For Each NewSurface In Regions
                                If Not NewSurface Is Nothing Then
                                    Dim NewEntity As Entity = NewSurface
                                    NewEntity.LineWeight = m_CurrentLineWeight
                                    NewEntity.LineWeightMethod = colorMethodType.byLayer
                                    Entities.Add(NewEntity, m_CurrentLayer, m_CurrentSolidColor)
                                    Revolve = True
                                End If
                            Next

                            bIsChanged = True
                        End If
                    End If

                    If Not Revolve Then
                        For j = 1 To UBound(vnList)
                            Entities(vnList(j)).Selected = False
                        Next
                    End If
                Next

                DeleteSelectedEntities()
                ClearAll()
                Invalidate()
                EndTextBoxes()
                CommandRevolveSurface = False
                PushLast()
            End If

        ElseIf CommandRotate And points.Count = 1 Then
            ' Rotation by box 1 degrees about the first point, converted to working-plane
            ' coordinates first.
            dRotAngle = ValReplaceComma(TextBoxValues(1))
            points(0) = GetWorkingPlanePoint(points(0))
            DoRotate(points(0), dRotAngle)
            ClearAllSelection()
            ClearPoints()
            Invalidate()
            EndTextBoxes()

        ElseIf CommandScale And points.Count = 0 Then
            ' Scaling about the centre of the selected objects. A factor of zero does nothing and
            ' leaves the boxes open.
            ScaleFactor = ValReplaceComma(TextBoxValues(1))

            If Not ScaleFactor = 0 Then
                Dim dObjectsCenterPoint As Point3D
                dObjectsCenterPoint = GetSelectedObjectsCenter()
                DoScale(dObjectsCenterPoint, ScaleFactor)
                ClearAllSelection()
                ClearPoints()
                Invalidate()
                EndTextBoxes()
            End If

        ElseIf (CommandMove Or CommandCopy) And points.Count = 1 Then
            ' Move or copy. Boxes 1 and 2 are a displacement added to the working-plane base
            ' point, divided by U_Sign and V_Sign under a UCS, and the base-to-target line is
            ' passed on. Copy leaves the selection, points and boxes as they are, while Move
            ' clears them.
            PlanePoint = New Point3D(0, 0, 0)
            points(0) = GetWorkingPlanePoint(points(0))
            points(1) = GetWorkingPlanePoint(points(1))

            Dim dX As Double = ValReplaceComma(TextBoxValues(1))
            Dim dY As Double = ValReplaceComma(TextBoxValues(2))

            If UCS_ON Then
                dX /= U_Sign
                dY /= V_Sign
            End If

            PlanePoint.X = points(0).X + dX
            PlanePoint.Y = points(0).Y + dY
            points.Add(PlanePoint)

            Dim mLine As New devDept.Eyeshot.Entities.Line(points(0), points(1))

            If CommandCopy Then
                DoCopy(mLine)
            Else
                DoMove(mLine)
                ClearAllSelection()
                EndTextBoxes()
                ClearPoints()
                Invalidate()
            End If

        ElseIf DrawingRectangle And points.Count = 1 Then
            ' Rectangle from the first corner plus a width and height mapped onto the plane's
            ' axes.
            PlanePoint = New Point3D(0, 0, 0)

            Dim dX As Double = ValReplaceComma(TextBoxValues(1))
            Dim dY As Double = ValReplaceComma(TextBoxValues(2))

            If UCS_ON Then
                dX /= U_Sign
                dY /= V_Sign
            End If

            If mPlane = Plane.XY Then
                PlanePoint.X = points(0).X + dX
                PlanePoint.Y = points(0).Y + dY

            ElseIf mPlane = Plane.YZ Then
                ' On YZ, width goes to Y and height to Z; for example, corner (0,1,2) with 3 and 4
                ' gives (0,4,6). On ZX they go to X and Z.
                PlanePoint.Y = points(0).Y + dX
                PlanePoint.Z = points(0).Z + dY

            ElseIf mPlane = Plane.ZX Then
                PlanePoint.X = points(0).X + dX
                PlanePoint.Z = points(0).Z + dY
            Else
                ' On other planes the first corner is converted to working-plane coordinates
                ' before the offset is added.
                points(0) = GetWorkingPlanePoint(points(0))
                PlanePoint.X = points(0).X + dX
                PlanePoint.Y = points(0).Y + dY
            End If

            points.Add(PlanePoint)
            AddRectangle()
            ClearPoints()

            EndTextBoxes()
            StartTextBoxes()

        ElseIf CommandArcFillet Then
            ' Fillet entered without the dialog. In 3D mode a non-zero radius runs DoFillet3D. In
            ' 2D mode zero means DoFillet(False) under one undo snapshot, and any other radius
            ' means an arc fillet.
            ClearPoints()
            ArcFilletRadius = ValReplaceComma(TextBoxValues(1))
            prevArcFilletRadius = ArcFilletRadius
            EndTextBoxes()

            If CommandFillet3D Then
                If Not ArcFilletRadius = 0 Then
                    EraseItemsToDelete()
                    DoFillet3D()
                End If

                ClearAll()
                EndTextBoxes()
                ClearAll()
                ' CommandSelectEdge and CommandFillet3D are set last, after the clearing calls,
                ' and stay True for the next edge pick.
                DisableSelection()
                CommandSelectEdge = True
                CommandFillet3D = True

            Else
                If ArcFilletRadius = 0 Then
                    PushUndo()
                    bPauseUndo = True
                    DoFillet(False)
                    bPauseUndo = False
                    CommandSelectByPick = True
                Else
                    DoArcFillet(ArcFilletRadius)
                    DisableSelection()
                End If
            End If

        ElseIf CommandChamfer Then
            ' Chamfer entered without the dialog: the same 3D and 2D split as the fillet. A zero
            ' distance in 2D only clears the selection.
            ClearPoints()
            ChamferDist = ValReplaceComma(TextBoxValues(1))
            prevChamferDist = ChamferDist
            EndTextBoxes()

            If CommandChamfer3D Then
                If Not ChamferDist = 0 Then
                    EraseItemsToDelete()
                    DoChamfer3D()
                End If
                ClearAll()
                EndTextBoxes()
                ClearAll()
                DisableSelection()
                CommandSelectEdge = True
                CommandChamfer3D = True

            Else
                If Not ChamferDist = 0 Then
                    DoChamfer(ChamferDist)

                Else
                    Entities.ClearSelection()
                End If
            End If

            DisableSelection()

        ElseIf CommandOffset Then
            ' Offset of the selection by the distance in box 1. Nothing happens when no entity is
            ' selected.
            OffsetDist = ValReplaceComma(TextBoxValues(1))
            lSelectedCount = SelectedNumber()

            If lSelectedCount > 0 Then
                GetOffset(current, OffsetDist)

                ' A Nothing array is replaced by one holding only index 0, so a UBound of 0 means
                ' no offsets came back; results start at index 1.
                If OffsetEntities Is Nothing Then
                    ReDim OffsetEntities(0)
                End If

                If UBound(OffsetEntities) <> 0 Then
                    PushUndo()

                    bPauseUndo = True

                    For I = 1 To UBound(OffsetEntities)
                        AddAndRefresh(OffsetEntities(I), m_CurrentLayer, m_CurrentColor)
                        Invalidate()
                    Next

                    bPauseUndo = False
                    ClearAllSelection()
                    ClearPoints()
                    current = Nothing
                    ReDim OffsetEntities(0)
                    CommandSelectByPick = True

                    ' EndTextBoxes is followed by setting CommandOffset back to True and calling
                    ' StartTextBoxes, so the offset command stays open for another entry.
                    EndTextBoxes()
                    CommandOffset = True
                    StartTextBoxes()
                End If
            End If

        ElseIf (CommandRectArray And points.Count = 1) Then
            ' Rectangular array. Boxes 1 and 2 are the spacing, divided by U_Sign and V_Sign under
            ' a UCS, and boxes 3 and 4 are the counts. The spacing line is passed in working-plane
            ' coordinates.
            PlanePoint = New Point3D(0, 0, 0)
            Dim dX As Double = ValReplaceComma(TextBoxValues(1))
            Dim dY As Double = ValReplaceComma(TextBoxValues(2))

            If UCS_ON Then
                dX /= U_Sign
                dY /= V_Sign
            End If

            dArrayX = ValReplaceComma(TextBoxValues(3))
            dArrayY = ValReplaceComma(TextBoxValues(4))
            PlanePoint.X = points(0).X + dX
            PlanePoint.Y = points(0).Y + dY
            points.Add(PlanePoint)
            Dim mLine As New Line(GetWorkingPlanePoint(points(0)), GetWorkingPlanePoint(points(1)))
            DoRectArray(mLine, dArrayX, dArrayY)
            ClearAllSelection()
            ClearPoints()
            Invalidate()
            EndTextBoxes()

        End If

        ' Every path that does not leave through Exit Sub ends by blanking TextBox1 and returning
        ' focus to the viewport.
        TextBox1.Text = ""
        SetFocusToMe()
    End Sub

End Class

End Namespace
