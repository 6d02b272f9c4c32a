' Handles one mouse click in the drafting viewport as a single dispatcher driven by the command
' flags, counters and point list held by the class. The click is first projected onto mPlane into
' current, and a hit on text inside a 2D drawing page is rewritten and returns early. After drag,
' toolbar and view-cube filtering, a left click with no action mode does one of three things: it
' finishes a pending dialog value, drives a face, edge or pick step, or adjusts current by typed
' angle or length, Ctrl-ortho or snap and appends it to points. A second chain then acts once
' points holds the count the active drawing mode needs. Other left clicks select entities and run
' selection-based commands, while a right click finishes a polyline or spline and resets points,
' current and selection.
Imports devDept.Eyeshot.Entities
Imports devDept.Eyeshot
Imports devDept.Geometry
Imports devDept.Graphics

Namespace DraftingViewportLayoutNameSpace


    Partial Friend Class DraftingViewportLayout
        Inherits ViewportLayout

        ''' <summary>
        ''' Reads only e.Location and e.Button from the event; everything else comes from class
        ''' fields such as current, points, mPlane, TextBoxValues and the many Command and Drawing
        ''' flags. Many branches exit early and leave points as they are, so the next click
        ''' continues the same multi-click command. Branches that finish a command usually clear
        ''' points and text boxes so the following click starts a fresh input.
        ''' </summary>
        Private Sub pMouseClick(ByVal e As MouseEventArgs)
            Dim i As Integer
            Dim segHit As Integer
            Dim entHit As Integer
            ' Radius derived from two clicked points: the circle uses the centre to second click,
            ' and the start-end-radius arc uses the second to third click.
            Dim cR As Double
            Dim bTrim As Boolean = True
            Dim bMess As Boolean = False
            ' Arc radius found by the snap branch for the coordinates command; zero means no
            ' radius was found, and the report at the end then falls back to myLineLen.
            Dim drd As Double = 0.0
            Dim Offs As Double
            Dim J As Integer
            ' Entity indices that belong to one shape, taken from MyEntN(J) and walked from index
            ' 1; they are deselected when that shape yields nothing.
            Dim SolsN() As Integer
            Dim myPolyLine As List(Of Point3D) = New List(Of Point3D)
            Dim myOnHoles As List(Of Point3D) = New List(Of Point3D)
            Dim P0 As Point3D
            Dim P1 As Point3D
            Dim P2 As Point3D
            Dim xtrZ As Double
            Dim xtrY As Double
            Dim xtrX As Double
            Dim myCylinderVector As Vector3D
            Dim selPoint As Point3D
            Dim bOK As Boolean = False
            Dim MyArcAng As Double
            ' Snapped line length used by the coordinates report; it is read only when drd stayed
            ' zero.
            Dim myLineLen As Double = 0.0

            Dim eX As Double
            Dim eY As Double

            Dim AX As Double
            Dim AY As Double
            Dim BX As Double
            Dim BY As Double

            Dim lastAngle As Double
            Dim startangle As Double

            Dim p1Arc As Point2D
            Dim p2Arc As Point2D
            Dim p3Arc As Point2D
            Dim pEll As Plane

            Dim n As Point3D

            Dim Fix_Text As String
            Dim cInfo As String = ""
            Dim AngleText As String

            Dim xUnit As Double
            Dim yUnit As Double
            Dim zUnit As Double
            Dim ofDist As Double

            ' Identifier of the drawing page under the click; zero means no page was hit, and the
            ' text edit path is skipped.
            Dim SelEntID As Long = 0
            Dim TextID As String = ""
            Dim TextPoint1 As Point3D = Nothing
            Dim TextPoint2 As Point3D = Nothing

            ' Holds the location of the previous click, captured before LastMouseClick is
            ' overwritten, so the face and edge dialogs below can put it back.
            Dim LastLoc As System.Drawing.Point


            ' With On Error Resume Next, any runtime error in a called routine skips to the next
            ' statement, so a failing step does not abort the handler. Later steps then run with
            ' whatever values were left, for example Nothing from a failed conversion.
            On Error Resume Next

            ' Projects the screen location onto the active plane mPlane and writes the result into
            ' current; the revolve, extrude, split and trim branches repeat this before they use
            ' current.
            ScreenToPlane(e.Location, mPlane, current)

            If IsDrawing2DON() Then

                ' Only runs in 2D drawing mode; the page is looked up from the X and Y of the
                ' projected click.
                SelEntID = GetDrawingPage(current.X, current.Y)

                If SelEntID <> 0 Then

                    ' TextPoint1 and TextPoint2 are passed by reference and come back as the
                    ' corners of the text found at the click; they are reused for clearing and
                    ' reprinting.
                    TextID = GetDrawingTextID(SelEntID, current.X, current.Y, TextPoint1, TextPoint2)
                    ' Len returns an Integer, which converts to True when it is nonzero, so only a
                    ' non-empty text identifier enters the edit path.
                    If Len(TextID) Then


                        ClearAll()

                        ' PushUndo here and PushLast at the end of the block bracket the edit, the
                        ' same pairing this handler uses around its other model changes.
                        PushUndo()

                        ' The text is read before ClearDrawingText runs on the same two corners,
                        ' so its content is kept while the area is wiped and then printed again.
                        Fix_Text = GetDrawingText(SelEntID, TextID)

                        Dim layerName As String = Layers(m_2DLayer).Name
                        Dim textColor As System.Drawing.Color = System.Drawing.Color.Black

                        ClearDrawingText(TextPoint1, TextPoint2)


                        Dim isImport As Boolean = True
                        ' Prints the saved text back between the same two corners, on the layer at
                        ' index m_2DLayer and in black, with the import flag set.
                        PrintText(Fix_Text, TextPoint1, TextPoint2, layerName, textColor, isImport)
                        bIsChanged = True

                        ClearAll()
                        Me.Invalidate()

                        EndTextBoxes()

                        PushLast()

                        ' Returns so that none of the command handling below also reacts to this
                        ' click.
                        Exit Sub


                    End If

                End If


            End If

            ' bTrim starts True, so this removes the trim preview whenever the trim command is
            ' active, before the click is processed.
            If bTrim = True And CommandTrim = True Then
                KillTrimVisualEffect()
            End If

            'last selected point
            LastClick = current

            'last click location
            LastLoc = LastMouseClick
            ' LastLoc keeps the previous click location before LastMouseClick takes the current
            ' one; the face and edge fillet and chamfer dialogs restore it later.
            LastMouseClick = e.Location


            ' A click that ends a drag only clears the flag; no command or selection logic runs
            ' for it.
            If bDrag = True Then
                bDrag = False

            Else

                ' Left-click filtering: a pending toolbar or view-cube press consumes the click,
                ' so it never reaches the dispatch below.
                If e.Button = Windows.Forms.MouseButtons.Left Then

                    ' ToolbarButtonPressed is an enum that is tested as a Boolean here, so any
                    ' value other than zero (tbNone) counts as pressed.
                    If ToolbarButtonPressed Then

                        ' The object-snaps button keeps its pressed state, and the click is simply
                        ' ignored.
                        If ToolbarButtonPressed = enumToolbarButton.tbObjectSnaps Then
                            Exit Sub
                        Else
                            ' Any other toolbar button is released, and the input text boxes are
                            ' brought back before returning.
                            ToolbarButtonPressed = enumToolbarButton.tbNone
                            ResumeTextBoxes()
                            Exit Sub
                        End If

                    ElseIf ViewCubeIconPressed Then
                        ' A view-cube press is consumed the same way; the toolbar state is reset
                        ' to tbNone.
                        ToolbarButtonPressed = enumToolbarButton.tbNone
                        Exit Sub
                    End If


                ElseIf e.Button = Windows.Forms.MouseButtons.Right Then


                    ' Right clicks during zoom-window, zoom or pan are left alone here; otherwise
                    ' a pending toolbar, view-cube or section state cancels everything.
                    If Not (ActionMode = actionType.ZoomWindow Or ActionMode = actionType.Zoom Or ActionMode = actionType.Pan) Then
                        If ToolbarButtonPressed <> enumToolbarButton.tbNone Or ViewCubeIconPressed <> 0 Or CommandSection Then
                            ClearAll()
                            Exit Sub
                        End If
                    End If

                End If

' Re-entry point: the edge-or-face logic near the end jumps back here after switching to edge or
' face mode, so the same click is dispatched again under the new mode.
TryAgain:

                ' Main drawing dispatch. It needs no action mode, no pick selection, no
                ' edge-or-face mode and a left button; every other case goes to the selection
                ' branch further down.
                If ActionMode = actionType.None And CommandSelectByPick = False And CommandSelectEdgeOrFace = False AndAlso e.Button = Windows.Forms.MouseButtons.Left Then

                    ' Each pending Dialog_ flag means the click confirms a typed value; the value
                    ' is read from TextBoxValues(1) and the matching operation runs.
                    If Dialog_ArcFilletRadius Then

                        ' If the stored value is empty, the raw text of TextBox1 is used instead;
                        ' this pattern repeats in every dialog branch below.
                        If TextBoxValues(1) = "" Then
                            TextBoxValues(1) = TextBox1.Text
                        End If
                        ' The entered radius is also kept in prevArcFilletRadius, which the other
                        ' branches reuse as the previous radius.
                        ArcFilletRadius = ValReplaceComma(TextBoxValues(1))
                        prevArcFilletRadius = ArcFilletRadius
                        ' A nonzero radius makes a rounded arc fillet and moves to point picking;
                        ' a zero radius makes a sharp corner fillet instead and returns to pick
                        ' selection.
                        If ArcFilletRadius <> 0.0 Then
                            DoArcFillet(ArcFilletRadius)
                            CommandArcFillet = False
                            CommandPickPoint = True
                            DisableSelection()
                        Else
                            ' bPauseUndo is held True only while DoFillet runs, and PushUndo comes
                            ' first; the same bracket appears around every plain fillet in this
                            ' handler.
                            PushUndo()
                            bPauseUndo = True
                            DoFillet(False)
                            bPauseUndo = False
                            CommandFillet = False
                            CommandSelectByPick = True
                        End If

                        ClearAll()


                    ElseIf Dialog_FaceFilletRadius Then


                        If TextBoxValues(1) = "" Then
                            TextBoxValues(1) = TextBox1.Text
                        End If
                        ArcFilletRadius = ValReplaceComma(TextBoxValues(1))
                        prevArcFilletRadius = ArcFilletRadius

                        ' Puts back the previous click location, so DoFilletFace sees the click
                        ' that picked the face rather than this confirming click.
                        LastMouseClick = LastLoc

                        DoFilletFace(ArcFilletRadius)

                        ClearAll()

                    ElseIf Dialog_EdgeFilletRadius Then


                        ' The edge fillet follows the same steps as the face fillet: read the
                        ' value, store it as previous, restore the last click, then apply.
                        If TextBoxValues(1) = "" Then
                            TextBoxValues(1) = TextBox1.Text
                        End If
                        ArcFilletRadius = ValReplaceComma(TextBoxValues(1))
                        prevArcFilletRadius = ArcFilletRadius

                        LastMouseClick = LastLoc

                        DoFilletEdges(ArcFilletRadius)

                        ClearAll()

                    ElseIf Dialog_ChamferDist Then

                        ' A zero chamfer distance skips DoChamfer, but the command still ends and
                        ' picking resumes, so entering 0 cancels the chamfer.
                        If TextBoxValues(1) = "" Then
                            TextBoxValues(1) = TextBox1.Text
                        End If
                        ChamferDist = ValReplaceComma(TextBoxValues(1))
                        prevChamferDist = ChamferDist
                        If ChamferDist <> 0 Then
                            DoChamfer(ChamferDist)
                        End If

                        CommandChamfer = False

                        CommandPickPoint = True
                        DisableSelection()

                        ClearAll()

                    ElseIf Dialog_FaceChamferDist Then
                        ' Face chamfer: reads the distance, restores the previous click location
                        ' for DoChamferFace, then clears.
                        If TextBoxValues(1) = "" Then
                            TextBoxValues(1) = TextBox1.Text
                        End If
                        ChamferDist = ValReplaceComma(TextBoxValues(1))
                        prevChamferDist = ChamferDist

                        LastMouseClick = LastLoc

                        DoChamferFace(ChamferDist)

                        ClearAll()
                    ElseIf Dialog_EdgeChamferDist Then
                        ' Edge chamfer follows the same steps as the face chamfer, using
                        ' DoChamferEdges.
                        If TextBoxValues(1) = "" Then
                            TextBoxValues(1) = TextBox1.Text
                        End If
                        ChamferDist = ValReplaceComma(TextBoxValues(1))
                        prevChamferDist = ChamferDist

                        LastMouseClick = LastLoc

                        DoChamferEdges(ChamferDist)

                        ClearAll()
                    ElseIf Dialog_SetData Then

                        ' The data string is passed as entered, with no number conversion; the
                        ' fallback to TextBox1.Text still applies when it is empty.
                        If TextBoxValues(1) = "" Then
                            TextBoxValues(1) = TextBox1.Text
                        End If
                        Dim SDString As String = TextBoxValues(1)
                        SetData(SDString)

                        ClearAll()
                    ElseIf CommandFillet3D And CommandArcFillet = False Then


                        ' First stage of the 3D fillet: the edge under the cursor is added, then
                        ' the command switches to radius entry by setting CommandArcFillet, which
                        ' also sends later clicks to the pick-point branch.
                        If CommandSelectEdge Then

                            AddEdgeLine()

                            CommandArcFillet = True
                            CommandSelectEdge = False

                            StartTextBoxes()
                        End If

                    ElseIf CommandChamfer3D And CommandChamfer = False Then

                        ' First stage of the 3D chamfer: adds the edge and sets CommandChamfer;
                        ' prevChamferDist is reset to 0, so no earlier distance carries over.
                        If CommandSelectEdge Then

                            AddEdgeLine()

                            CommandChamfer = True
                            prevChamferDist = 0

                            CommandSelectEdge = False

                            StartTextBoxes()
                        End If

                    ElseIf CommandPickPoint Or CommandFillet3D Or CommandChamfer3D Then

                        ' Choosing a UCS origin: a snap point, when present, overrides the
                        ' projected click, and it is copied into current coordinate by coordinate.
                        If CommandSelectUCSOrigin = True And UCS_ON = True Then
                            EndTextBoxes()

                            If objectSnapEnabled Then
                                If SingleSnapPoint IsNot Nothing Then
                                    current.X = SingleSnapPoint.X
                                    current.Y = SingleSnapPoint.Y
                                    current.Z = SingleSnapPoint.Z

                                End If
                            End If

                            SetNewUCSOrigin(current)

                            ClearAll()

                            Exit Sub

                        ElseIf CommandArcFillet Or CommandChamfer Then
                            ' TextBoxMaxIndex = 0 means no entry boxes are open yet: this click
                            ' picks the two entities nearest the cursor and opens the boxes, and
                            ' the next click reads the value.
                            If TextBoxMaxIndex = 0 Then
                                ' On success, entHit and segHit are indices into Entities for the
                                ' two entities to fillet or chamfer; both are marked selected.
                                If SelectClosestTwoEntities(e.Location, entHit, segHit) Then

                                    Entities(entHit).Selected = True
                                    Entities(segHit).Selected = True

                                    Me.Invalidate()

                                    EndTextBoxes()

                                    ClearPoints()

                                    ' The click position is kept as the only point, after
                                    ' ClearPoints, for use while the value is being typed.
                                    points.Add(current)

                                    Me.Invalidate()

                                    StartTextBoxes()
                                End If
                            Else
                                ' Second click: the typed value goes into the radius or the
                                ' distance, depending on which command is active, and the point
                                ' list is emptied.
                                If TextBoxValues(1) = "" Then
                                    TextBoxValues(1) = TextBox1.Text
                                End If

                                ClearPoints()

                                If CommandArcFillet = True Then
                                    ArcFilletRadius = ValReplaceComma(TextBoxValues(1))
                                    prevArcFilletRadius = ArcFilletRadius
                                ElseIf CommandChamfer = True Then

                                    ChamferDist = ValReplaceComma(TextBoxValues(1))
                                    prevChamferDist = ChamferDist
                                End If

                                EndTextBoxes()

                                ' 3D variants apply only when the value is nonzero; a Double
                                ' converts to False only at 0.0. Afterwards the command goes back
                                ' to edge selection, so several edges can be processed in a row.
                                If CommandFillet3D Then

                                    If ArcFilletRadius Then
                                        EraseItemsToDelete()
                                        DoFillet3D()
                                    End If

                                    ClearAll()
                                    EndTextBoxes()
                                    ClearAll()
                                    DisableSelection()

                                    ' Back to edge picking for the next 3D fillet:
                                    ' CommandSelectEdge is set again and CommandFillet3D stays
                                    ' True.
                                    CommandSelectEdge = True

                                    CommandFillet3D = True

                                ElseIf CommandChamfer3D Then

                                    If ChamferDist Then
                                        EraseItemsToDelete()
                                        DoChamfer3D()
                                    End If

                                    ClearAll()
                                    EndTextBoxes()
                                    ClearAll()
                                    DisableSelection()

                                    CommandSelectEdge = True

                                    CommandChamfer3D = True

                                ElseIf CommandArcFillet Then

                                    ' The 2D fillet uses the same rule as the dialog branch:
                                    ' radius 0 gives a sharp corner, and any other value gives an
                                    ' arc.
                                    If ArcFilletRadius = 0.0 Then
                                        PushUndo()
                                        bPauseUndo = True
                                        DoFillet(False)
                                        bPauseUndo = False
                                        CommandSelectByPick = True
                                    Else
                                        DoArcFillet(ArcFilletRadius)
                                        DisableSelection()

                                    End If

                                ElseIf CommandChamfer Then

                                    ' A nonzero chamfer distance is applied; a zero distance only
                                    ' clears the selection, and selection is disabled in both
                                    ' cases.
                                    If ChamferDist Then

                                        DoChamfer(ChamferDist)
                                    Else
                                        Entities.ClearSelection()

                                    End If


                                    DisableSelection()

                                End If

                                Me.Invalidate()

                                SetFocusToMe()

                            End If

                            Exit Sub
                        End If

                    ElseIf CommandSelectFace Then

                        ' With the manipulator active, this click either applies the face
                        ' extrusion or, when that option is off, deletes the selected entities and
                        ' closes the manipulator.
                        If CommandObjectManipulator Then
                            If OptionExtrudeFace Then 'select extrude option

                                PushUndo()

                                ' Walks the entities stored in FaceEntityIndexes and uses the
                                ' first one that yields a solid; meshes go through ConvertToSolid,
                                ' and other types are skipped.
                                For i = 0 To FaceEntityIndexes.Length - 1

                                    Dim myEnt As Entity = FaceEntityIndexes(i)

                                    If Not IsNothing(myEnt) Then

                                        If TypeOf myEnt Is Mesh Then

                                            Dim msh As Mesh = CType(myEnt, Mesh)

                                            ' A mesh is converted to a solid first; if that fails
                                            ' or yields Nothing, the next entry is tried.
                                            ObjectManipulateSolid = Nothing
                                            ObjectManipulateSolid = msh.ConvertToSolid

                                        ElseIf TypeOf myEnt Is Solid Then

                                            ' A Solid is used directly as the target; it is not
                                            ' converted or copied.
                                            ObjectManipulateSolid = myEnt

                                        Else

                                            Continue For

                                        End If


                                        If Not IsNothing(ObjectManipulateSolid) Then

                                            ExtrudeSelectedFace(ObjectManipulateSolid, ObjectManipulatePlane)
                                            ' Only one face extrusion happens per click: the loop
                                            ' stops after the first solid is found.
                                            Exit For


                                        Else
                                            Continue For

                                        End If
                                    End If

                                Next

                            Else
                                DeleteSelectedEntities()
                                CancelObjectManipulator()

                                CommandObjectManipulator = False
                            End If

                        Else

                            ' Without the manipulator, pending temporary items are erased unless
                            ' the click is part of a face extrusion.
                            If Not OptionExtrudeFace Then
                                EraseItemsToDelete()
                            End If

                        End If

                        If Not OptionExtrudeFace And Not CommandSelectNewSketch Then
                            If FaceV IsNot Nothing Then
                                ' Builds the boundary lines of the current face in FaceV and
                                ' stores the plane that CreateFaceLines returns.
                                FacePlane = CreateFaceLines(FaceV, FaceLines, Nothing)

                                ' When the combined edge-or-face option is on and the click found
                                ' neither a face nor any nearby face lines, the handler falls back
                                ' to edge-or-face mode and clears all face data.
                                If OptionSelectEdgeOrFaceON And CommandSelectFace = True And FaceV.Count = 0 And NearsetFaceLines.Count = 0 Then
                                    CommandSelectEdgeOrFace = True

                                    nearestEdge = Nothing

                                    FaceLines.Clear()
                                    NearsetFaceLines.Clear()
                                    FaceLineCnt = 0
                                End If
                            End If
                        End If

                        ' FindClosestFace decides whether the click hit a face; the branches below
                        ' apply the active face command to it.
                        If FindClosestFace(e.Location, CommandSelectFace, False) Then


                            If OptionExtrudeFace Then

                                ' Starts the manipulator on the face and records its starting
                                ' transformation in ObjectManipulatorTransformation.
                                CommandObjectManipulator = True
                                ObjectManipulate()
                                ObjectManipulatorTransformation = ObjectManipulator.Transformation
                            ElseIf CommandDeleteFace Then
                                ' After deleting the face, both face flags are set again, so the
                                ' next click can delete another face.
                                DoDeleteSelectedFace()
                                ClearAll()
                                CommandSelectFace = True
                                CommandDeleteFace = True
                            ElseIf CommandSelectNewSketch Then
                                ' The new-sketch path needs a face: it returns when FaceV is
                                ' missing, or when face selection is off while FaceV still holds
                                ' data.
                                If FaceV Is Nothing Then
                                    Exit Sub
                                ElseIf CommandSelectFace = False And FaceV.Count <> 0 Then
                                    Exit Sub
                                End If

                                ' State 1 opens the offset entry boxes with DialogId 1 and moves
                                ' to state 2; the next click confirms the values in the branch
                                ' that checks CommandSelectNewOffsetAngleSketch = 2.
                                If CommandSelectNewOffsetAngleSketch = 1 Then 'From Face Offset

                                    DialogId = 1

                                    CommandSelectFace = False

                                    CommandSelectNewOffsetAngleSketch = 2

                                    EndTextBoxes()

                                    StartTextBoxes()
                                    Exit Sub
                                ElseIf CommandSelectNewOffsetAngleSketch = 0 Then
                                    ' State 0 places the sketch plane on the face directly, with
                                    ' zero unit values and zero offset.
                                    xUnit = 0.0
                                    yUnit = 0.0
                                    zUnit = 0.0
                                    ofDist = 0.0
                                    ' The empty Then part means nothing happens when
                                    ' SetPlaneByFace returns False; on True the view is reset,
                                    ' fitted and redrawn, and pNewOffsetAngleSketch runs.
                                    If Not SetPlaneByFace(xUnit, yUnit, zUnit, ofDist) Then
                                    Else
                                        ClearAll()
                                        ClearAllSelection()
                                        ZoomFit()
                                        Me.Invalidate()

                                        pNewOffsetAngleSketch()

                                    End If
                                End If
                            ElseIf CommandViewFace Then
                                ' Stores the picked face for ViewAtSelectedFace, then clears the
                                ' edge and face highlights.
                                SelectedFaceV = FaceV
                                ViewAtSelectedFace()

                                ClearSelectedEdgesAndFaces()

                            End If

                        End If

                        Exit Sub
                    ElseIf CommandSelectEdge Then

                        ' In edge-selection mode each click adds the edge at the cursor and
                        ' returns; no point is stored.
                        AddEdgeLine()

                        Exit Sub
                    End If




                    ' Once a first point exists, current may be corrected before it is stored: by
                    ' a typed angle, by a typed length, or by Ctrl-ortho, in that order of
                    ' priority.
                    If Me.points.Count > 0 Then

                        ' Double.MaxValue marks "not entered", so the later checks can tell a
                        ' typed 0 apart from no input at all.
                        Dim AngularSize As Double = Double.MaxValue
                        Dim LengthSize As Double = Double.MaxValue
                        Dim Angle As Double

                        ' Typed values are read only when entry boxes are open and the focus is
                        ' not on box 1; the prompt text in sMessages(1) shows whether box 1 holds
                        ' an angle or a length.
                        If TextBoxMaxIndex <> 0 And TextBoxCurrentIndex <> 1 Then
                            If sMessages(1) = g_oTranslator.GetText("ANGLE") & " = " And CommandPolarArray = False Then

                                AngularSize = ValReplaceComma(TextBoxValues(1))

                            End If

                            ' A typed length is divided by U_Sign while a UCS is on, the same
                            ' scaling the angle path applies.
                            If sMessages(1) = g_oTranslator.GetText("LENGTH") & " = " Then

                                LengthSize = ValReplaceComma(TextBoxValues(1))

                                If UCS_ON Then
                                    LengthSize = LengthSize / U_Sign
                                End If


                            End If

                        End If

                        ' Angle input: the value oMath.Distance writes into Angle, for the last
                        ' point to the cursor, is passed with AngularSize to oMath.PolarPoint.
                        ' PolarPoint then rewrites the cursor coordinates in place, measured from
                        ' the last point.
                        If AngularSize <> Double.MaxValue And Me.points.Count > 0 Then

                            If mPlane Is Plane.XY Then
                                ' On XY the X and Y pair is used; the YZ and ZX branches below do
                                ' the same with their own two coordinates.
                                oMath.Distance(points(Me.points.Count - 1).X, points(Me.points.Count - 1).Y, current.X, current.Y, Angle)
                                If UCS_ON Then
                                    Angle = Angle / U_Sign
                                End If

                                oMath.PolarPoint(Me.points(Me.points.Count - 1).X, Me.points(Me.points.Count - 1).Y, Angle, AngularSize, current.X, current.Y)


                            ElseIf mPlane Is Plane.YZ Then
                                oMath.Distance(points(Me.points.Count - 1).Y, points(Me.points.Count - 1).Z, current.Y, current.Z, Angle)

                                If UCS_ON Then
                                    Angle = Angle / U_Sign
                                End If

                                oMath.PolarPoint(Me.points(Me.points.Count - 1).Y, Me.points(Me.points.Count - 1).Z, Angle, AngularSize, current.Y, current.Z)


                            ElseIf mPlane Is Plane.ZX Then
                                oMath.Distance(points(Me.points.Count - 1).X, points(Me.points.Count - 1).Z, current.X, current.Z, Angle)

                                If UCS_ON Then
                                    Angle = Angle / U_Sign
                                End If

                                oMath.PolarPoint(Me.points(Me.points.Count - 1).X, Me.points(Me.points.Count - 1).Z, Angle, AngularSize, current.X, current.Z)


                            Else

                                ' For a plane that is not one of the three standard ones, both
                                ' points are first mapped into working-plane coordinates, so the
                                ' same 2D calculation can run on X and Y.
                                n = Me.current
                                P1 = Me.points(Me.points.Count - 1)

                                n = GetWorkingPlanePoint(n)
                                P1 = GetWorkingPlanePoint(P1)


                                oMath.Distance(n.X, n.Y, P1.X, P1.Y, Angle)

                                If UCS_ON Then
                                    Angle = Angle / U_Sign
                                End If

                                oMath.PolarPoint(P1.X, P1.Y, Angle, AngularSize, n.X, n.Y)

                                ' The working-plane Z is set to 0 before mapping back, so the
                                ' corrected point lies on the working plane.
                                n.Z = 0.0
                                Me.current = GetRealPlanePoint(n)

                            End If

                        ElseIf LengthSize <> Double.MaxValue And points.Count > 0 Then


                            ' Length input shifts only the first axis of the plane from the last
                            ' point: X on XY, Y on YZ, Z on ZX. For example, a last X of 10 and a
                            ' length of 5 give X = 15, and the other coordinates of the cursor are
                            ' kept.
                            If mPlane Is Plane.XY Then
                                current.X = points(points.Count - 1).X + LengthSize
                            ElseIf mPlane Is Plane.YZ Then
                                current.Y = points(points.Count - 1).Y + LengthSize
                            ElseIf mPlane Is Plane.ZX Then
                                current.Z = points(points.Count - 1).Z + LengthSize
                            Else

                                n = GetWorkingPlanePoint(current)
                                P1 = GetWorkingPlanePoint(points(points.Count - 1))

                                ' On a working plane the shift is applied to its X axis, and Z is
                                ' flattened to 0 before mapping back to real coordinates.
                                n.X = P1.X + LengthSize

                                n.Z = 0.0
                                current = GetRealPlanePoint(n)

                            End If

                        ElseIf ModifierKeys = Keys.Control And Not (CommandExtrudeSolid Or CommandExtrudeSurface) Then

                            ' Ctrl-ortho locks one coordinate to the last point. When
                            ' GetOrthoDirectionWorld returns 1, the first coordinate is copied (X
                            ' on XY and ZX, Y on YZ); otherwise the second one is (Y on XY, Z on
                            ' YZ and ZX).
                            If GetOrthoDirectionWorld(Me.points(Me.points.Count - 1), Me.current) = 1 Then

                                If mPlane Is Plane.XY Then
                                    current.X = points(points.Count - 1).X
                                ElseIf mPlane Is Plane.YZ Then
                                    current.Y = points(points.Count - 1).Y
                                ElseIf mPlane Is Plane.ZX Then
                                    current.X = points(points.Count - 1).X
                                Else                ' non orthto plane
                                    ' Working-plane ortho: the cursor is moved into plane
                                    ' coordinates, its X is replaced by the last point's X, and it
                                    ' is mapped back.
                                    P0 = GetWorkingPlanePoint(Me.points(Me.points.Count - 1))
                                    n = GetWorkingPlanePoint(current)
                                    n.X = P0.X
                                    current = GetRealPlanePoint(n)
                                End If


                            Else

                                If mPlane Is Plane.XY Then
                                    current.Y = points(points.Count - 1).Y
                                ElseIf mPlane Is Plane.YZ Then
                                    current.Z = points(points.Count - 1).Z
                                ElseIf mPlane Is Plane.ZX Then
                                    current.Z = points(points.Count - 1).Z
                                Else                ' non orthto plane
                                    P0 = GetWorkingPlanePoint(Me.points(Me.points.Count - 1))
                                    n = GetWorkingPlanePoint(current)
                                    n.Y = P0.Y
                                    current = GetRealPlanePoint(n)
                                End If

                            End If


                        End If
                    End If


                    ' Text takes two clicks: the first stores the insertion point and opens the
                    ' entry boxes, and the second reads text, height and angle and creates the
                    ' entity.
                    If CommandText Then

                        If points.Count = 0 Then
                            ' When a snap point exists it is stored instead of the projected
                            ' click, the same preference the general snap branch uses.
                            If objectSnapEnabled Then
                                If SingleSnapPoint IsNot Nothing Then
                                    points.Add(SingleSnapPoint)
                                Else
                                    points.Add(current)
                                End If
                            Else
                                points.Add(current)
                            End If

                            EndTextBoxes()
                            StartTextBoxes()
                            Exit Sub
                        ElseIf points.Count = 1 Then


                            ' A missing text value triggers ValidateTextBoxValues before it is
                            ' read; missing height or angle values keep the current TextHeight and
                            ' TextAngle.
                            If TextBoxValues(1) Is Nothing Then
                                ValidateTextBoxValues()
                            End If

                            Fix_Text = TextBoxValues(1)

                            If TextBoxValues(2) IsNot Nothing Then
                                TextHeight = ValReplaceComma(TextBoxValues(2))
                            End If

                            If TextBoxValues(3) IsNot Nothing Then
                                TextAngle = ValReplaceComma(TextBoxValues(3))
                            End If

                            ' An empty string or a zero height creates nothing, but the branch
                            ' still returns and keeps the insertion point, so the next click tries
                            ' again.
                            If TextHeight <> 0 And Fix_Text <> "" Then
                                Dim mText As Text
                                mText = New Text(mPlane, Me.points(0), Fix_Text, Me.TextHeight)

                                If TextAngle <> 0 Then
                                    Dim trAngle As New Transformation
                                    ' The angle is converted from degrees to radians and the text
                                    ' is rotated around the world Z axis through the insertion
                                    ' point; a TextAngle of 90 gives a rotation of π/2.
                                    trAngle.Rotation(oMath.DegreesToRadians(TextAngle), Plane.XY.AxisZ, Me.points(0))
                                    mText.TransformBy(trAngle)
                                End If

                                PushUndo()

                                Me.Entities.Add(mText, m_CurrentLayer, m_CurrentColor)

                                bIsChanged = True

                                ClearAll()
                                ClearPoints()
                                Me.Invalidate()

                                EndTextBoxes()

                                PushLast()
                            End If

                            ' Returns after either click, so text input never reaches the general
                            ' point handling below.
                            Exit Sub
                        End If

                    End If

                    ' Point capture: a snap point takes priority over the grid, and the grid over
                    ' the plain cursor. Revolve, extrude, offset and sketch confirmation take the
                    ' click before the plain cursor case.
                    If objectSnapEnabled AndAlso SingleSnapPoint IsNot Nothing Then
                        points.Add(SingleSnapPoint)
                        ' bDontDoTangent is set whenever a snap point is stored.
                        bDontDoTangent = True
                        If CommandCoordinates = True Then
                            If points.Count = 1 Then
                                ' For the coordinates command on its first point, the snapped arc
                                ' radius is used if there is one; otherwise the radius is looked
                                ' up from face arcs near current.
                                drd = SnapArcRadius
                                If drd = 0 Then
                                    Dim myPaths As LinearPath() = GetLinearPathsByPlane(Nothing, mPlane, False, Nothing, True)
                                    drd = GetFaceArcRadius(myPaths, current)
                                End If

                                ' SnapArcRadius and SnapLineLength are reset after being read, so
                                ' values from this click do not carry into the next one.
                                SnapArcRadius = 0.0

                                If drd = 0 Then
                                    myLineLen = SnapLineLength
                                End If

                                SnapLineLength = 0

                            End If
                        End If
                    ElseIf gridSnapEnabled Then

                        ' The grid snap changes current itself, and the snapped value is what gets
                        ' stored.
                        SnapToGrid(current)
                        points.Add(current)

                    ElseIf CommandRevolveSolid And RevolveLine IsNot Nothing Then 'Revolved Solid from Shape
                        ' Revolved solid: each closed shape in MyShapePoints is revolved around
                        ' RevolveLine, and the source entities of shapes that fail are deselected.
                        ScreenToPlane(e.Location, mPlane, current)
                        EraseItemsToDelete()

                        PushUndo()

                        ' MyShapePoints and MyEntN are read from index 1, so index 0 is never
                        ' used.
                        For J = 1 To UBound(MyShapePoints)
                            bOK = False
                            ' SolsN lists the entities this shape came from; they stay selected
                            ' only when a solid is produced, so the DeleteSelectedEntities call
                            ' after the loop acts on them only in that case.
                            SolsN = MyEntN(J)
                            myPolyLine = (MyShapePoints(J))
                            If IsClosed(myPolyLine) = True And myPolyLine.Count > 0 Then

                                Dim mCompo As CompositeCurve = GetCompositeCurve(myPolyLine, mPlane)

                                ' A solid needs a closed composite curve and nonzero RevolveSlices
                                ' and RevolveIncrement.
                                If mCompo.IsClosed = True And RevolveSlices <> 0 Then
                                    If mCompo.IsClosed = True And RevolveSlices <> 0 And RevolveIncrement <> 0 Then
                                        EraseItemsToDelete()

                                        Dim asolid As Solid

                                        ' The end angle is capped at 360 and the start is then
                                        ' subtracted, giving the sweep. For example, start 300 and
                                        ' increment 120 give 420, which is capped to 360, for a
                                        ' 60° sweep; start 30 and increment 90 give a 90° sweep.
                                        Dim ArcSpanAnglex As Double = RevolveStartAngle + RevolveIncrement

                                        If ArcSpanAnglex > 360.0 Then
                                            ArcSpanAnglex = 360.0
                                        End If

                                        ArcSpanAnglex = ArcSpanAnglex - RevolveStartAngle


                                        ' The axis direction runs from the start point of
                                        ' RevolveLine to its end point, the axis passes through
                                        ' its start point, and RevolveSlices sets the subdivision.
                                        asolid = mCompo.RevolveAsSolid(oMath.DegreesToRadians(RevolveStartAngle), oMath.DegreesToRadians(ArcSpanAnglex), New Vector3D(RevolveLine.StartPoint, RevolveLine.EndPoint), RevolveLine.StartPoint, RevolveSlices, 1.0)

                                        If asolid IsNot Nothing Then


                                            asolid.LineWeight = m_CurrentLineWeight
                                            asolid.LineWeightMethod = colorMethodType.byLayer

                                            ' With PressPullOn, RemoveMaterial is tried first and
                                            ' the solid is added as a new entity only when it
                                            ' returns False.
                                            If PressPullOn Then
                                                If RemoveMaterial(asolid) = True Then
                                                    'nothing
                                                Else
                                                    Me.Entities.Add(asolid, m_CurrentLayer, m_CurrentSolidColor)
                                                End If
                                            Else
                                                Me.Entities.Add(asolid, m_CurrentLayer, m_CurrentSolidColor)
                                            End If

                                            bIsChanged = True

                                            bOK = True

                                        End If

                                    End If

                                End If
                            End If

                            ' bOK is reset for each shape, so only the sources of shapes that
                            ' failed here lose their selection.
                            If bOK = False Then
                                For i = 1 To UBound(SolsN)
                                    Me.Entities(SolsN(i)).Selected = False
                                Next i
                            End If
                        Next J

                        ' Clearing comes first, then the remaining selected sources are deleted;
                        ' the auto-union runs last, on the model that now holds the new solids.
                        ClearAll()
                        DeleteSelectedEntities()
                        Me.Invalidate()

                        EndTextBoxes()
                        PushLast()

                        If g_AutoUnion Then DoUnionAll()


                    ElseIf CommandRevolveSurface And points.Count <> 0 And RevolveLine IsNot Nothing Then
                        ' Revolved surface: same loop over shapes, but open curves are accepted;
                        ' RevolveAsSurface may return several patches, and each one that is not
                        ' Nothing is added.
                        ScreenToPlane(e.Location, mPlane, current)
                        EraseItemsToDelete()

                        PushUndo()

                        For J = 1 To UBound(MyShapePoints)
                            bOK = False
                            SolsN = MyEntN(J)
                            myPolyLine = (MyShapePoints(J))

                            Dim mCompo As CompositeCurve = GetCompositeCurve(myPolyLine, mPlane)

                            ' Only the increment is checked here; the same capped-sweep rule as
                            ' for the solid applies, for example start 300 and increment 120 give
                            ' a 60° sweep.
                            If mCompo IsNot Nothing And RevolveIncrement <> 0 Then

                                Dim ArcSpanAnglex As Double = RevolveStartAngle + RevolveIncrement

                                If ArcSpanAnglex > 360.0 Then
                                    ArcSpanAnglex = 360.0
                                End If

                                ArcSpanAnglex = ArcSpanAnglex - RevolveStartAngle

                                Dim surfX() As Surface = mCompo.RevolveAsSurface(oMath.DegreesToRadians(RevolveStartAngle), oMath.DegreesToRadians(ArcSpanAnglex), RevolveLine)

                                If surfX IsNot Nothing Then

                                    For Each surf As Surface In surfX

                                        If surf IsNot Nothing Then

                                            surf.LineWeight = m_CurrentLineWeight
                                            surf.LineWeightMethod = colorMethodType.byLayer
                                            Me.Entities.Add(surf, m_CurrentLayer, m_CurrentSolidColor)
                                            bOK = True

                                        End If

                                    Next

                                    bIsChanged = True

                                End If

                                ' A shape whose call produced no surfaces, or that had no curve or
                                ' a zero increment, keeps its source entities by deselecting them.
                                If bOK = False Then
                                    For i = 1 To UBound(SolsN)
                                        Me.Entities(SolsN(i)).Selected = False
                                    Next i
                                End If

                            Else
                                For i = 1 To UBound(SolsN)
                                    Me.Entities(SolsN(i)).Selected = False
                                Next i

                            End If


                        Next J

                        DeleteSelectedEntities()
                        Me.Invalidate()
                        EndTextBoxes()
                        ClearAll()
                        PushLast()

                    ElseIf CommandExtrudeSurface And points.Count <> 0 Then


                        ' Extruded surface: each shape is extruded open by ExtrudeSurfDist along
                        ' the plane normal; a single segment, or a failed extrusion, becomes a
                        ' flat four-sided surface instead.
                        ScreenToPlane(e.Location, mPlane, current)
                        EraseItemsToDelete()

                        PushUndo()

                        ' Multiplier for the extrusion length: 1 normally, 2 when extruding to
                        ' both sides.
                        Dim BothSides As Double = 1.0

                        Dim solidX As Solid

                        For J = 1 To UBound(MyShapePoints)

                            SolsN = MyEntN(J)
                            myPolyLine = (MyShapePoints(J))

                            Dim mCompo As CompositeCurve = GetCompositeCurve(myPolyLine, mPlane)

                            If mCompo IsNot Nothing And myPolyLine.Count > 1 Then

                                ' For both sides the curve is first moved by -ExtrudeSurfDist and
                                ' then extruded by twice that length. With a distance of 10 it
                                ' starts at -10 and ends at +10.
                                If OptionBothSides Then
                                    BothSides = 2.0
                                    xtrX = 0.0
                                    xtrY = 0.0
                                    xtrZ = -ExtrudeSurfDist
                                    myCylinderVector = GetRealVector(xtrX, xtrY, xtrZ)

                                    mCompo.Translate(myCylinderVector)

                                End If

                                solidX = Nothing


                                ' Only paths with more than two points go through
                                ' SolidExtrudeOpen; with exactly two points solidX stays Nothing
                                ' and the planar fallback below is used.
                                If myPolyLine.Count > 2 Then


                                    If mPlane Is Plane.XY Then
                                        solidX = SolidExtrudeOpen(mCompo, 1.0, New Vector3D(0, 0, BothSides * ExtrudeSurfDist), False)
                                    ElseIf mPlane Is Plane.YZ Then
                                        solidX = SolidExtrudeOpen(mCompo, 1.0, New Vector3D(BothSides * ExtrudeSurfDist, 0, 0), False)
                                    ElseIf mPlane Is Plane.ZX Then
                                        solidX = SolidExtrudeOpen(mCompo, 1.0, New Vector3D(0, BothSides * ExtrudeSurfDist, 0), False)
                                    Else

                                        xtrX = 0.0
                                        xtrY = 0.0
                                        xtrZ = BothSides * ExtrudeSurfDist

                                        myCylinderVector = GetRealVector(xtrX, xtrY, xtrZ)

                                        solidX = SolidExtrudeOpen(mCompo, 1.0, myCylinderVector, False)

                                    End If

                                End If


                                ' Fallback quad from the first and last path points: first, last,
                                ' last raised, first raised, first again. For example, (0,0,0) to
                                ' (5,0,0) on XY with distance 3 gives (0,0,0), (5,0,0), (5,0,3),
                                ' (0,0,3), (0,0,0).
                                If solidX Is Nothing Then

                                    Dim cnt As Integer = myPolyLine.Count
                                    myOnHoles.Clear()
                                    ' Clones are stored, so raising the copied corners changes
                                    ' only the quad and leaves the points of myPolyLine as they
                                    ' were.
                                    myOnHoles.Add(myPolyLine(0).Clone)
                                    myOnHoles.Add(myPolyLine(cnt - 1).Clone)

                                    ' Second copy of the last point, raised along the plane normal
                                    ' by BothSides times ExtrudeSurfDist.
                                    myOnHoles.Add(myPolyLine(cnt - 1).Clone)
                                    If mPlane Is Plane.XY Then
                                        myOnHoles(myOnHoles.Count - 1).Z = myOnHoles(myOnHoles.Count - 1).Z + BothSides * ExtrudeSurfDist
                                    ElseIf mPlane Is Plane.YZ Then
                                        myOnHoles(myOnHoles.Count - 1).X = myOnHoles(myOnHoles.Count - 1).X + BothSides * ExtrudeSurfDist
                                    ElseIf mPlane Is Plane.ZX Then
                                        myOnHoles(myOnHoles.Count - 1).Y = myOnHoles(myOnHoles.Count - 1).Y + BothSides * ExtrudeSurfDist
                                    Else
                                        ' On a working plane the corner is wrapped in a Point
                                        ' entity, moved by the real-space normal vector, and its
                                        ' new coordinates are copied back.
                                        Dim PtX As New devDept.Eyeshot.Entities.Point(myOnHoles(myOnHoles.Count - 1))
                                        xtrX = 0.0
                                        xtrY = 0.0
                                        xtrZ = BothSides * ExtrudeSurfDist
                                        myCylinderVector = GetRealVector(xtrX, xtrY, xtrZ)
                                        PtX.Translate(myCylinderVector)
                                        myOnHoles(myOnHoles.Count - 1).X = PtX.StartPoint.X
                                        myOnHoles(myOnHoles.Count - 1).Y = PtX.StartPoint.Y
                                        myOnHoles(myOnHoles.Count - 1).Z = PtX.StartPoint.Z

                                    End If

                                    ' Copy of the first point, raised the same way, closing the
                                    ' far side of the quad.
                                    myOnHoles.Add(myPolyLine(0).Clone)
                                    If mPlane Is Plane.XY Then
                                        myOnHoles(myOnHoles.Count - 1).Z = myOnHoles(myOnHoles.Count - 1).Z + BothSides * ExtrudeSurfDist
                                    ElseIf mPlane Is Plane.YZ Then
                                        myOnHoles(myOnHoles.Count - 1).X = myOnHoles(myOnHoles.Count - 1).X + BothSides * ExtrudeSurfDist
                                    ElseIf mPlane Is Plane.ZX Then
                                        myOnHoles(myOnHoles.Count - 1).Y = myOnHoles(myOnHoles.Count - 1).Y + BothSides * ExtrudeSurfDist
                                    Else
                                        Dim PtX As New devDept.Eyeshot.Entities.Point(myOnHoles(myOnHoles.Count - 1))
                                        xtrX = 0.0
                                        xtrY = 0.0
                                        xtrZ = BothSides * ExtrudeSurfDist
                                        myCylinderVector = GetRealVector(xtrX, xtrY, xtrZ)
                                        PtX.Translate(myCylinderVector)
                                        myOnHoles(myOnHoles.Count - 1).X = PtX.StartPoint.X
                                        myOnHoles(myOnHoles.Count - 1).Y = PtX.StartPoint.Y
                                        myOnHoles(myOnHoles.Count - 1).Z = PtX.StartPoint.Z

                                    End If

                                    ' Repeating the first point closes the path before
                                    ' SurfaceCreatePlanar builds the face.
                                    myOnHoles.Add(myPolyLine(0).Clone)
                                    Dim myLPth As LinearPath = New LinearPath(myOnHoles)

                                    Dim myPlanarSurface As Surface = SurfaceCreatePlanar(myLPth)
                                    myPlanarSurface.LineWeight = m_CurrentLineWeight
                                    myPlanarSurface.LineWeightMethod = colorMethodType.byLayer

                                    ' myPolyLine was never shifted, unlike mCompo, so for both
                                    ' sides the quad is moved by -ExtrudeSurfDist here; with
                                    ' BothSides at 2 it then spans from -d to +d.
                                    If OptionBothSides Then
                                        BothSides = 2.0
                                        xtrX = 0.0
                                        xtrY = 0.0
                                        xtrZ = -ExtrudeSurfDist
                                        myCylinderVector = GetRealVector(xtrX, xtrY, xtrZ)

                                        myPlanarSurface.Translate(myCylinderVector)

                                    End If

                                    Me.Entities.Add(myPlanarSurface, m_CurrentLayer, m_CurrentSolidColor)
                                    bIsChanged = True
                                    bOK = True

                                Else


                                    If solidX IsNot Nothing Then


                                        solidX.LineWeight = m_CurrentLineWeight
                                        solidX.LineWeightMethod = colorMethodType.byLayer
                                        Me.Entities.Add(solidX, m_CurrentLayer, m_CurrentSolidColor)
                                        bIsChanged = True

                                        bOK = True
                                    Else

                                        For i = 1 To UBound(SolsN)
                                            Me.Entities(SolsN(i)).Selected = False
                                        Next i
                                    End If

                                End If
                            End If

                        Next J

                        ' Source deletion, redraw and PushLast happen only when something was
                        ' created; ClearAll runs in either case.
                        If bOK Then
                            DeleteSelectedEntities()
                            Me.Invalidate()
                            EndTextBoxes()
                            PushLast()
                        End If
                        ClearAll()

                    ElseIf (CommandExtrudeSolid And points.Count <> 0 Or CommandExtrudeSolid And bMess) Then


                        ' Extruded solid: outer loops become solids, and loops whose parent index
                        ' points to them are cut out as holes.
                        Dim myEnts(0) As Entity
                        Dim MyParentCtr() As Integer
                        Dim Parentx() As Boolean
                        Dim myShapeLine As List(Of Point3D)
                        Dim myHoles As New List(Of ICurve)
                        ScreenToPlane(e.Location, mPlane, current)

                        ' If no height is set, one is asked for with InputBox; cancelling gives an
                        ' empty string, Val turns it into 0, and nothing is extruded.
                        If ExtrudeZ = 0 Then
                            ExtrudeZ = Val(ReplaceComma(InputBox(g_oTranslator.GetText("EXTRUDE_HEIGHT") & " = ", g_oTranslator.GetText("EXTRUDE_SOLID"), ExtrudeZ)))
                        End If

                        If Not ExtrudeZ = 0 Then

                            EraseItemsToDelete()

                            PushUndo()
                            ' Works on a copy of MyParent. An entry of 0 marks a top-level
                            ' outline, and an entry equal to J marks a loop inside outline J.
                            MyParentCtr = MyParent.Clone


                            ' Parentx marks loops already taken as holes; it is sized to match
                            ' MyShapePoints and indexed from 1.
                            ReDim Parentx(UBound(MyShapePoints))

                            For J = 1 To UBound(MyShapePoints)

                                SolsN = MyEntN(J)
                                myShapeLine = (MyShapePoints(J))

                                Dim ChildCnt As Integer = 0

                                myHoles.Clear()
                                If IsClosed(myShapeLine) = True And myShapeLine.Count > 0 Then


                                    ' Only top-level closed outlines are extruded; loops that are
                                    ' holes are reached only through their parent.
                                    If MyParentCtr(J) = 0 Then

                                        If Parentx(J) = False Then

                                            For i = 1 To UBound(MyShapePoints)

                                                If J <> i Then
                                                    ' Every closed child of outline J becomes a hole
                                                    ' curve, shifted by -ExtrudeZ for both sides so it
                                                    ' lines up with the shifted outer curve.
                                                    If MyParentCtr(i) = J Then
                                                        myPolyLine = (MyShapePoints(i))

                                                        If IsClosed(myPolyLine) = True And myPolyLine.Count > 0 Then
                                                            Dim mCompo As CompositeCurve = GetCompositeCurve(myPolyLine, mPlane)


                                                            If OptionBothSides Then

                                                                xtrX = 0.0
                                                                xtrY = 0.0
                                                                xtrZ = -ExtrudeZ
                                                                myCylinderVector = GetRealVector(xtrX, xtrY, xtrZ)

                                                                mCompo.Translate(myCylinderVector)

                                                            End If

                                                            myHoles.Add(mCompo)

                                                            ChildCnt += 1
                                                        End If

                                                        Parentx(i) = True
                                                    End If
                                                End If
                                            Next

                                            ' An outline without holes goes through ExtrudeBase
                                            ' with TaperAngle, which fills myEnts; outlines with
                                            ' holes skip it.
                                            If ChildCnt = 0 Then

                                                ExtrudeBase(myShapeLine, TaperAngle, myEnts)

                                            End If


                                            ' If ExtrudeBase gave an entity, all of myEnts are
                                            ' added, or passed to RemoveMaterial under
                                            ' PressPullOn. Otherwise the outline is rebuilt as a
                                            ' composite curve and extruded with its holes, so a
                                            ' failed plain extrusion still gets the composite
                                            ' path, with no holes.
                                            If ChildCnt = 0 And myEnts(0) IsNot Nothing Then

                                                myEnts(0).LineWeight = m_CurrentLineWeight
                                                myEnts(0).LineWeightMethod = colorMethodType.byLayer

                                                If PressPullOn Then
                                                    For i = 0 To myEnts.Count - 1
                                                        If RemoveMaterial(myEnts(i)) = True Then
                                                            'nothing
                                                        Else
                                                            Me.Entities.Add(myEnts(i), m_CurrentLayer, m_CurrentSolidColor)
                                                        End If
                                                    Next
                                                Else
                                                    For i = 0 To myEnts.Count - 1
                                                        Me.Entities.Add(myEnts(i), m_CurrentLayer, m_CurrentSolidColor)
                                                    Next
                                                End If
                                                bIsChanged = True

                                            Else


                                                Dim mCompo As CompositeCurve = GetCompositeCurve(myShapeLine, mPlane)

                                                ' Both sides: the outline is moved by -ExtrudeZ and
                                                ' extruded by twice ExtrudeZ; a height of 5 gives a
                                                ' solid from -5 to +5.
                                                If OptionBothSides Then

                                                    xtrX = 0.0
                                                    xtrY = 0.0
                                                    xtrZ = -ExtrudeZ
                                                    myCylinderVector = GetRealVector(xtrX, xtrY, xtrZ)

                                                    mCompo.Translate(myCylinderVector)
                                                    xtrX = 0.0
                                                    xtrY = 0.0
                                                    xtrZ = (2.0 * ExtrudeZ)
                                                    myCylinderVector = GetRealVector(xtrX, xtrY, xtrZ)

                                                    Dim solidX As Solid

                                                    solidX = SolidExtrudeClose(mCompo, myHoles, myCylinderVector)
                                                    If solidX IsNot Nothing Then

                                                        solidX.LineWeight = m_CurrentLineWeight
                                                        solidX.LineWeightMethod = colorMethodType.byLayer
                                                        If PressPullOn Then
                                                            If RemoveMaterial(solidX) = True Then
                                                                'nothing
                                                            Else
                                                                Me.Entities.Add(solidX, m_CurrentLayer, m_CurrentSolidColor)
                                                            End If
                                                        Else
                                                            Me.Entities.Add(solidX, m_CurrentLayer, m_CurrentSolidColor)
                                                        End If


                                                        bIsChanged = True


                                                    End If
                                                Else
                                                    ' One side: extrudes by ExtrudeZ along the
                                                    ' real-space plane normal.
                                                    xtrX = 0.0
                                                    xtrY = 0.0
                                                    xtrZ = ExtrudeZ
                                                    myCylinderVector = GetRealVector(xtrX, xtrY, xtrZ)

                                                    Dim solidX As Solid

                                                    solidX = SolidExtrudeClose(mCompo, myHoles, myCylinderVector)

                                                    If solidX IsNot Nothing Then

                                                        solidX.LineWeight = m_CurrentLineWeight
                                                        solidX.LineWeightMethod = colorMethodType.byLayer
                                                        If PressPullOn Then
                                                            If RemoveMaterial(solidX) = True Then
                                                                'nothing
                                                            Else
                                                                Me.Entities.Add(solidX, m_CurrentLayer, m_CurrentSolidColor)
                                                            End If
                                                        Else

                                                            Me.Entities.Add(solidX, m_CurrentLayer, m_CurrentSolidColor)
                                                        End If


                                                        bIsChanged = True
                                                    End If
                                                End If

                                            End If


                                        End If
                                    End If


                                Else
                                    ' Open or empty shapes keep their source entities by
                                    ' deselecting them before the deletion below.
                                    For i = 1 To UBound(SolsN)
                                        Me.Entities(SolsN(i)).Selected = False
                                    Next i
                                End If


                            Next J

                            ' Deletes the sources that stay selected, then records the state and
                            ' optionally unions all solids.
                            DeleteSelectedEntities()

                            ClearAll()

                            Me.Invalidate()

                            EndTextBoxes()

                            PushLast()

                            If g_AutoUnion Then DoUnionAll()

                        End If


                        ' ClearAll runs even when the height was 0 and nothing was extruded.
                        ClearAll()


                    ElseIf CommandOffset Then

                        ' Offset: the first click with a selection and no computed result works
                        ' out the offset distance from the click and fills OffsetEntities.
                        lSelectedCount = SelectedNumber()

                        ' OffsetEntities is read from index 1, so UBound = 0 means no offset
                        ' result yet.
                        If UBound(OffsetEntities) = 0 And lSelectedCount > 0 Then


                            ScreenToPlane(e.Location, mPlane, current)

                            Offs = GetOffsetDistance(current)
                            GetOffset(current, Offs)

                        End If

                        If Not lSelectedCount = 0 Then
                            If OffsetEntities Is Nothing Then
                                ReDim OffsetEntities(0)
                            End If

                            ' When results exist, each one is added under a single undo bracket;
                            ' the array is then reset to one empty slot, and the command stays
                            ' active for another pick.
                            If CommandOffset And (UBound(OffsetEntities) <> 0) Then
                                PushUndo()
                                bPauseUndo = True
                                For i = 1 To UBound(OffsetEntities)
                                    AddAndRefresh(OffsetEntities(i), m_CurrentLayer, m_CurrentColor)
                                    Me.Invalidate()
                                Next i
                                bPauseUndo = False
                                ClearAllSelection()
                                ClearPoints()
                                ' current is cleared here together with the points and selection.
                                current = Nothing
                                ReDim OffsetEntities(0)

                                CommandSelectByPick = True
                                CommandOffset = True
                                EndTextBoxes()
                                StartTextBoxes()
                            End If
                        End If

                    ElseIf CommandSelectNewOffsetAngleSketch = 2 Then


                        ' Confirms the sketch plane entry from state 2, with slots 1 to 3 used and
                        ' slot 0 ignored.
                        Dim tmpValues(3) As String

                        ' DialogId 1 reads three unit values; any blank box falls back to the
                        ' matching coordinate of current, and the offset is zero.
                        If DialogId = 1 Then

                            If TextBoxValues(1) <> "" Then
                                tmpValues(1) = TextBoxValues(1)

                            Else
                                tmpValues(1) = (current.X).ToString
                            End If


                            If TextBoxValues(2) <> "" Then
                                tmpValues(2) = TextBoxValues(2)

                            Else
                                tmpValues(2) = (current.Y).ToString
                            End If

                            If TextBoxValues(3) <> "" Then
                                tmpValues(3) = TextBoxValues(3)

                            Else
                                tmpValues(3) = (current.Z).ToString
                            End If

                            xUnit = ValReplaceComma(tmpValues(1))
                            yUnit = ValReplaceComma(tmpValues(2))
                            zUnit = ValReplaceComma(tmpValues(3))

                            ofDist = 0.0

                        ElseIf DialogId = 2 Then

                            ' DialogId 2 reads only an offset distance, falling back to current.X
                            ' when blank, and zeroes the unit values.
                            If TextBoxValues(1) <> "" Then
                                tmpValues(1) = TextBoxValues(1)

                            Else
                                tmpValues(1) = (current.X).ToString
                            End If

                            ofDist = ValReplaceComma(tmpValues(1))

                            xUnit = 0.0
                            yUnit = 0.0
                            zUnit = 0.0

                        End If

                        EndTextBoxes()

                        ' As in state 0, an empty Then part means nothing happens when the plane
                        ' cannot be set; on success the camera is turned toward the click and the
                        ' view is fitted.
                        If Not SetPlaneByFace(xUnit, yUnit, zUnit, ofDist) Then
                        Else
                            ClearAll()
                            ClearAllSelection()
                            RotateCamera(e.Location)
                            ZoomFit()
                            Me.Invalidate()

                        End If


                    ElseIf Not current Is Nothing And Not CommandObjectManipulator Then
                        ' Plain case: the projected click is appended and the entry boxes are
                        ' restarted for the next coordinate.
                        points.Add(current)

                        If points.Count > 0 Then
                            EndTextBoxes()
                            StartTextBoxes()
                        End If


                    Else
                        ' When no branch applies (current is Nothing or the manipulator is
                        ' active), the base mouse-down handling runs and this handler returns.
                        MyBase.OnMouseDown(e)
                        Exit Sub

                    End If


                    ' Second chain: each drawing or edit mode acts once points reaches the count
                    ' it needs; smaller counts only restart the entry boxes.
                    If DrawingPoints Then    'set point location

                        If CommandMoveRotateOrigin Then

                            ' Moving or rotating the origin: DialogId 1 sets a new UCS origin,
                            ' using a snap point when present, and DialogId 2 rotates the origin
                            ' by the value typed in box 1.
                            If DialogId = 1 Then
                                EndTextBoxes()

                                If objectSnapEnabled Then
                                    If SingleSnapPoint IsNot Nothing Then
                                        current.X = SingleSnapPoint.X
                                        current.Y = SingleSnapPoint.Y
                                        current.Z = SingleSnapPoint.Z

                                    End If
                                End If

                                SetNewUCSOrigin(current)

                                ClearAll()

                            ElseIf DialogId = 2 Then


                                Dim myValue2 As Double

                                myValue2 = ValReplaceComma(TextBoxValues(1))
                                EndTextBoxes()

                                RotateOrigin(myValue2)

                                ClearAll()
                            End If

                        Else

                            ' Plain point mode adds a Point entity at current, whether or not a
                            ' snap point was the one appended to points.
                            Dim pt1 As New devDept.Eyeshot.Entities.Point(current)
                            AddAndRefresh(pt1, m_CurrentLayer, m_CurrentColor)

                        End If


                    ElseIf drawingImportPoint And TextBoxMaxIndex <> 0 Then    'set file import point

                        EndTextBoxes()

                        Dim PtImp As Point3D

                        ' Import and export use the snap field, not SingleSnapPoint, when object
                        ' snap is on, and otherwise the projected click.
                        PtImp = current

                        If objectSnapEnabled Then
                            If snap IsNot Nothing Then
                                PtImp = snap
                            End If
                        End If


                        ' Imports at the chosen point, passing ImportTimes, then clears the stored
                        ' points.
                        DoImport(False, PtImp, ImportTimes)

                        ClearPoints()

                        ClearAll()

                    ElseIf drawingExportPoint And TextBoxMaxIndex <> 0 Then    'set file export point

                        EndTextBoxes()

                        Dim PtExp As Point3D

                        PtExp = current

                        If objectSnapEnabled Then
                            If snap IsNot Nothing Then
                                PtExp = snap
                            End If
                        End If


                        ' Export uses the same point choice as import and then clears the stored
                        ' points.
                        DoExport(PtExp)

                        ClearPoints()

                        ClearAll()


                    ElseIf CommandRevolveLine <> 0 AndAlso points.Count = 2 Then

                        ' Two points define the revolve axis. Mode 1 enables the revolved solid
                        ' and mode 2 the revolved surface, so the next click is handled by the
                        ' revolve branches above.
                        RevolveLine = New Line(points(0), points(1))

                        If CommandRevolveLine = 1 Then
                            CommandRevolveSolid = True
                            SetView(MyViewType, False, AnimateCamera)

                        ElseIf CommandRevolveLine = 2 Then
                            CommandRevolveSurface = True
                            SetView(MyViewType, False, AnimateCamera)

                        End If

                        ' The axis mode is reset to 0, so the points that follow are taken as
                        ' shape input and not as a new axis.
                        CommandRevolveLine = 0

                        ClearPoints()
                        Me.Invalidate()

                        EndTextBoxes()

                        StartTextBoxes()


                    ElseIf CommandMirror AndAlso points.Count = 2 Then  'Mirror 2DObject

                        ' The mirror line goes through the two clicks, converted into
                        ' working-plane coordinates before DoMirror uses it.
                        Dim mirLine As New Line(points(0), points(1))
                        mirLine = GetWorkingPlaneLine(mirLine)
                        DoMirror(mirLine)

                        ClearAllSelection()
                        ClearPoints()
                        Me.Invalidate()
                        EndTextBoxes()

                    ElseIf (CommandMove Or CommandCopy) AndAlso points.Count = 1 Then

                        ' Move, copy and rotate need a second click, so the first one only
                        ' restarts the entry boxes.
                        EndTextBoxes()
                        StartTextBoxes()

                    ElseIf CommandMove AndAlso points.Count = 2 Then

                        ' Both points are converted in place to working-plane coordinates, and the
                        ' line between them is the displacement passed to DoMove.
                        points(0) = GetWorkingPlanePoint(points(0))
                        points(1) = GetWorkingPlanePoint(points(1))


                        Dim moveLine As New Line(points(0), points(1))
                        DoMove(moveLine)

                        ClearAllSelection()
                        ClearPoints()
                        Me.Invalidate()
                        EndTextBoxes()

                    ElseIf CommandCopy AndAlso points.Count = 2 Then
                        ' Copy builds the same working-plane displacement line; unlike move, it
                        ' leaves the selection and points untouched afterwards.
                        points(0) = GetWorkingPlanePoint(points(0))
                        points(1) = GetWorkingPlanePoint(points(1))


                        Dim copyLine As New Line(points(0), points(1))
                        DoCopy(copyLine)

                    ElseIf CommandScale Then  ' scale 2DObject

                        ' Scaling ignores the clicked points: a nonzero ScaleFactor is applied
                        ' about the centre of the selected objects.
                        If Not ScaleFactor = 0 Then


                            selPoint = GetSelectedObjectsCenter()
                            DoScale(selPoint, ScaleFactor)

                            ClearAllSelection()
                            ClearPoints()
                            Me.Invalidate()
                            EndTextBoxes()
                        End If


                    ElseIf CommandRotate AndAlso points.Count = 1 Then
                        EndTextBoxes()
                        StartTextBoxes()

                    ElseIf CommandRotate AndAlso points.Count = 2 Then

                        ' Rotation uses only the first click, converted to working-plane
                        ' coordinates, as the pivot, and the angle from dRotAngle; the second
                        ' click just triggers it.
                        points(0) = GetWorkingPlanePoint(points(0))

                        DoRotate(points(0), dRotAngle)

                        ClearAllSelection()
                        ClearPoints()

                        Me.Invalidate()

                        EndTextBoxes()

                    ElseIf CommandRectArray And points.Count = 1 Then
                        EndTextBoxes()
                        StartTextBoxes()

                    ElseIf CommandRectArray And points.Count = 2 Then
                        ' The rectangular array takes its reference line from the two clicks in
                        ' working-plane coordinates, with dArrayX and dArrayY as the other inputs.
                        Dim rectArrayLine As New Line(GetWorkingPlanePoint(points(0)), GetWorkingPlanePoint(points(1)))
                        DoRectArray(rectArrayLine, dArrayX, dArrayY)

                        ClearAllSelection()
                        ClearPoints()
                        Me.Invalidate()
                        EndTextBoxes()

                    ElseIf CommandPolarArray And points.Count = 1 And PolarArrayRadius = 0.0 Then
                        ' First polar array click: the radius is the distance from the centre of
                        ' the selection's 2D bounds to the clicked centre point.
                        GetSelected2DBorder(AX, AY, BX, BY)

                        ' Midpoint of the bounds in working-plane coordinates; for example AX = 2
                        ' and BX = 10 give 6.
                        SelectedCenterX = AX + ((BX - AX) / 2.0)
                        SelectedCenterY = AY + ((BY - AY) / 2.0)
                        ' The centre is mapped back to real space, with working-plane Z at 0,
                        ' before the distance is measured.
                        PolarArrayRadius = GetRealPlanePoint(New Point3D(SelectedCenterX, SelectedCenterY, 0)).DistanceTo(points(0))

                        Me.Invalidate()

                        EndTextBoxes()
                        StartTextBoxes()
                    ElseIf CommandPolarArray And (points.Count > 0) And Not PolarArrayRadius = 0.0 Then

                        ' The array circle is centred on the first click; its regen tolerance
                        ' grows with the radius, for example 36 / 720 = 0.05.
                        Dim mCircle As New Circle(mPlane, points(0), PolarArrayRadius)
                        mCircle.Regen(PolarArrayRadius / 720.0)

                        GetSelected2DBorder(AX, AY, BX, BY)

                        SelectedCenterX = AX + ((BX - AX) / 2.0)
                        SelectedCenterY = AY + ((BY - AY) / 2.0)

                        ' A nonzero ArrayCnt converts to True; with a count of 0 the angle is
                        ' passed unchanged.
                        If ArrayCnt Then


                            ' A partial span divides by count - 1, so the first and last copies
                            ' land on its ends: 180° with 5 copies gives 45° steps. A full 360°
                            ' divides by the count, 72° for 5, so the last step does not reach
                            ' 360, which would coincide with 0.
                            If Not ArrayAngle = 360.0 Then
                                DoPolarArray(mCircle, (ArrayAngle / (ArrayCnt - 1)), ArrayCnt, SelectedCenterX, SelectedCenterY)
                            Else
                                DoPolarArray(mCircle, (ArrayAngle / ArrayCnt), ArrayCnt, SelectedCenterX, SelectedCenterY)
                            End If

                        Else
                            DoPolarArray(mCircle, ArrayAngle, ArrayCnt, SelectedCenterX, SelectedCenterY)

                        End If

                        ClearAllSelection()
                        ClearPoints()
                        Me.Invalidate()
                        EndTextBoxes()

                    ElseIf CommandCoordinates AndAlso points.Count = 1 Then

                        Dim tmPoint As Point3D


                        ' Coordinates report: the picked point is kept in CoordinatePoint and
                        ' shown as U, V and W in working-plane coordinates.
                        CoordinatePoint = points(0)

                        tmPoint = GetWorkingPlanePoint(points(0))

                        cInfo = g_oTranslator.GetText("U") & " = " & _
                                FormatNumberToString(tmPoint.X) & vbCrLf & _
                               g_oTranslator.GetText("V") & " = " & _
                               FormatNumberToString(tmPoint.Y) & vbCrLf & _
                               g_oTranslator.GetText("W") & " = " & _
                               FormatNumberToString(tmPoint.Z)

                        ' A snapped arc radius adds a diameter of 2 × drd rounded to 5 places, so
                        ' drd = 2.5 shows 5. Without a radius, a snapped line length is shown
                        ' instead.
                        If Not drd = 0 Then

                            cInfo &= vbCrLf & _
                                     g_oTranslator.GetText("DIAMETER") & " = " & _
                                     FormatNumberToString(Math.Round(2 * drd, 5))

                        ElseIf Not myLineLen = 0 Then
                            cInfo &= vbCrLf & _
                                     g_oTranslator.GetText("LENGTH") & " = " & _
                                     FormatNumberToString(Math.Round(myLineLen, 5))

                        End If

                        Label1.Text = cInfo
                        ClearPoints()

                    ElseIf DrawingDistance AndAlso points.Count = 1 Then

                        ' After the first distance point, the label lists the field names without
                        ' values, and the previous measurement line is dropped.
                        Label1.Text = g_oTranslator.GetText("DISTANCE") & " = " & vbCrLf & _
                                 g_oTranslator.GetText("DELTA_X") & " = " & vbCrLf & _
                                 g_oTranslator.GetText("DELTA_Y") & " = " & vbCrLf & _
                                 g_oTranslator.GetText("DELTA_Z") & " = "

                        DistanceLines = Nothing

                    ElseIf DrawingDistance AndAlso points.Count = 2 Then

                        ' Second point: one measurement line is kept, and the label shows the 3D
                        ' distance and the deltas. For example, (1,2,3) to (4,6,3) gives 5, with
                        ' deltas 3, 4 and 0.
                        ReDim DistanceLines(0)
                        DistanceLines(0) = New Line(points(0), points(1))


                        Label1.Text = g_oTranslator.GetText("DISTANCE") & " = " & FormatNumberToString(oMath.GetDistance3D(points(0).X, points(0).Y, points(0).Z, points(1).X, points(1).Y, points(1).Z)) & vbCrLf & _
                                 g_oTranslator.GetText("DELTA_X") & " = " & FormatNumberToString(points(1).X - points(0).X) & vbCrLf & _
                                 g_oTranslator.GetText("DELTA_Y") & " = " & FormatNumberToString(points(1).Y - points(0).Y) & vbCrLf & _
                                 g_oTranslator.GetText("DELTA_Z") & " = " & FormatNumberToString(points(1).Z - points(0).Z)

                        ClearPoints()


                    ElseIf (DrawingLine Or Drawing3DLine) And points.Count = 1 Then

                        EndTextBoxes()
                        StartTextBoxes()


                    ElseIf DrawingPolyLine And points.Count = 1 Then

                        EndTextBoxes()
                        StartTextBoxes()

                    ElseIf (DrawingLine Or Drawing3DLine) And points.Count = 2 Then


                        ' A line is added from the two clicks and the points are cleared, so each
                        ' line is a new pair of clicks.
                        Dim l As New Line(points(0), points(1))
                        AddAndRefresh(l, m_CurrentLayer, m_CurrentColor)

                        ClearPoints()


                        StartTextBoxes()

                    ElseIf DrawingRectangle And points.Count = 1 Then

                        EndTextBoxes()
                        StartTextBoxes()


                    ElseIf DrawingRectangle And points.Count = 2 Then

                        ' The rectangle is built in working-plane coordinates from two opposite
                        ' corners; all four corners take Z from the first click.
                        Dim Corner0, Corner1, Corner2, Corner3 As Point3D

                        Corner0 = New Point3D
                        Corner1 = New Point3D
                        Corner2 = New Point3D
                        Corner3 = New Point3D


                        points(0) = GetWorkingPlanePoint(points(0))

                        points(1) = GetWorkingPlanePoint(points(1))


                        ' Corners go round in order: (x0,y0), (x1,y0), (x1,y1), (x0,y1). For
                        ' example, (1,2) and (4,6) give (1,2), (4,2), (4,6), (1,6).
                        Corner0.X = points(0).X
                        Corner0.Y = points(0).Y
                        Corner0.Z = points(0).Z
                        Corner1.X = points(1).X
                        Corner1.Y = points(0).Y
                        Corner1.Z = points(0).Z
                        Corner2.X = points(1).X
                        Corner2.Y = points(1).Y
                        Corner2.Z = points(0).Z
                        Corner3.X = points(0).X
                        Corner3.Y = points(1).Y
                        Corner3.Z = points(0).Z

                        ClearPoints()

                        ' Each corner is mapped back to real space, and the first is repeated as a
                        ' fifth point, so the loop below can close the outline.
                        points.Add(GetRealPlanePoint(Corner0))
                        points.Add(GetRealPlanePoint(Corner1))
                        points.Add(GetRealPlanePoint(Corner2))
                        points.Add(GetRealPlanePoint(Corner3))
                        points.Add(GetRealPlanePoint(Corner0))

                        PushUndo()

                        bPauseUndo = True

                        ' Four edges join points i-1 and i, all under one undo bracket.
                        For i = 1 To 4

                            Dim l As New Line(points(i - 1), points(i))
                            AddAndRefresh(l, m_CurrentLayer, m_CurrentColor)

                        Next i

                        bPauseUndo = False

                        ClearPoints()

                        EndTextBoxes()
                        StartTextBoxes()

                    ElseIf DrawingCircle And points.Count = 1 Then
                        EndTextBoxes()
                        StartTextBoxes()
                    ElseIf DrawingCircle And points.Count = 2 Then
                        ' Radius from centre to second click; (0,0) and (3,4) give 5 and a regen
                        ' tolerance of 5 / 720.
                        cR = points(0).DistanceTo(points(1))

                        Dim c As Circle
                        c = New Circle(mPlane, points(0), cR)
                        c.Regen(cR / 720.0)

                        AddAndRefresh(c, m_CurrentLayer, m_CurrentColor)

                        ClearPoints()

                        EndTextBoxes()
                        StartTextBoxes()

                    ElseIf DrawingArcStartEndRadius And points.Count = 2 Then

                        EndTextBoxes()
                        StartTextBoxes()
                    ElseIf DrawingArcStartEndRadius And points.Count = 3 Then
                        ' The third click sets the radius as its distance from the second point,
                        ' and the arc is then built from current with that radius.
                        cR = points(1).DistanceTo(points(2))


                        AddArcStartEndRadius(current, cR)


                    ElseIf DrawingArc And points.Count = 2 Then
                        EndTextBoxes()
                        StartTextBoxes()


                    ElseIf DrawingArc And points.Count = 3 Then
                        If mPlane Is Plane.XY Then
                            oMath.Distance(points(1).X, points(1).Y, points(0).X, points(0).Y, cR)
                            oMath.LineInclination(points(1).X, points(1).Y, points(0).X, points(0).Y, lastAngle)
                            oMath.LineInclination(points(2).X, points(2).Y, points(0).X, points(0).Y, startangle)
                        ElseIf mPlane Is Plane.YZ Then
                            oMath.Distance(points(1).Y, points(1).Z, points(0).Y, points(0).Z, cR)
                            oMath.LineInclination(points(1).Y, points(1).Z, points(0).Y, points(0).Z, lastAngle)
                            oMath.LineInclination(points(2).Y, points(2).Z, points(0).Y, points(0).Z, startangle)
                        ElseIf mPlane Is Plane.ZX Then
                            oMath.Distance(points(1).X, points(1).Z, points(0).X, points(0).Z, cR)
                            oMath.LineInclination(points(1).X, points(1).Z, points(0).X, points(0).Z, lastAngle)
                            oMath.LineInclination(points(2).X, points(2).Z, points(0).X, points(0).Z, startangle)
                        Else

                            P0 = GetWorkingPlanePoint(points(1))
                            P1 = GetWorkingPlanePoint(points(0))
                            P2 = GetWorkingPlanePoint(points(2))
                            oMath.Distance(P0.X, P0.Y, P1.X, P1.Y, cR)
                            oMath.LineInclination(P0.X, P0.Y, P1.X, P1.Y, lastAngle)
                            oMath.LineInclination(P2.X, P2.Y, P1.X, P1.Y, startangle)

                        End If

                        MyArcAng = oMath.AngleDif(lastAngle, startangle)

                        Dim xA(3) As Double
                        Dim yB(3) As Double

                        If mPlane Is Plane.XY Then
                            xA(1) = points(0).X
                            yB(1) = points(0).Y

                            xA(2) = points(1).X
                            yB(2) = points(1).Y

                            xA(3) = points(2).X
                            yB(3) = points(2).Y

                        ElseIf mPlane Is Plane.YZ Then
                            xA(1) = points(0).Y
                            yB(1) = points(0).Z

                            xA(2) = points(1).Y
                            yB(2) = points(1).Z

                            xA(3) = points(2).Y
                            yB(3) = points(2).Z

                        ElseIf mPlane Is Plane.ZX Then
                            xA(1) = points(0).X
                            yB(1) = points(0).Z

                            xA(2) = points(1).X
                            yB(2) = points(1).Z

                            xA(3) = points(2).X
                            yB(3) = points(2).Z

                            lastAngle += 90.0
                            MyArcAng = -MyArcAng

                        Else
                            P0 = GetWorkingPlanePoint(points(1))
                            P1 = GetWorkingPlanePoint(points(0))
                            P2 = GetWorkingPlanePoint(points(2))

                            xA(1) = P1.X
                            yB(1) = P1.Y

                            xA(2) = P0.X
                            yB(2) = P0.Y

                            xA(3) = P2.X
                            yB(3) = P2.Y
                        End If


                        If oMath.IsClockwise(xA, yB) Then MyArcAng = -MyArcAng

                        ' The arc is drawn through the three clicks in working-plane coordinates,
                        ' in click order, with a regen tolerance of 0.01.
                        p1Arc = GetWorkingPlanePoint(points(0))
                        p2Arc = GetWorkingPlanePoint(points(1))
                        p3Arc = GetWorkingPlanePoint(points(2))


                        Dim myArc As New Arc(mPlane, p1Arc, p2Arc, p3Arc)
                        myArc.Regen(0.01)

                        ' While the manipulator arc flag is on, the arc is built but not added,
                        ' and the points are kept.
                        If Not ObjectManipulatorArc Then
                            AddAndRefresh(myArc, m_CurrentLayer, m_CurrentColor)
                            ClearPoints()

                            EndTextBoxes()
                            StartTextBoxes()

                        End If

                    ElseIf DrawingEllipse And points.Count = 3 Then

                        pEll = mPlane

                        p1Arc = GetWorkingPlanePoint(points(0))
                        p2Arc = GetWorkingPlanePoint(points(1))
                        p3Arc = GetWorkingPlanePoint(points(2))

                        ' The ellipse centre is the first click, the radius along the first axis
                        ' is the distance to the second click, and the other radius is the
                        ' distance from the third click to that axis segment. For example, centre
                        ' (0,0), (5,0) and (2,3) give 5 and 3.
                        eX = p1Arc.DistanceTo(p2Arc)
                        eY = p3Arc.DistanceTo(New Segment2D(p1Arc, p2Arc))

                        Dim myEllipse As New Ellipse(pEll, points(0), eX, eY)
                        myEllipse.Regen(0.01)

                        AddAndRefresh(myEllipse, m_CurrentLayer, m_CurrentColor)
                        ClearPoints()

                    ElseIf DrawingEllipticalArc And points.Count = 4 Then
                        ' The elliptical arc sizes its radii like the ellipse, on 2D points
                        ' obtained through CType; the span comes from arcSpanAngle, starting at
                        ' angle 0.
                        eX = points(0).DistanceTo(points(1))
                        eY = CType(points(2), Point2D).DistanceTo(New Segment2D(CType(points(0), Point2D), CType(points(1), Point2D)))


                        pEll = mPlane

                        Dim myEllipArc As New EllipticalArc(pEll, points(0), eX, eY, 0, arcSpanAngle, True)
                        AddAndRefresh(myEllipArc, m_CurrentLayer, m_CurrentColor)

                        ClearPoints()

                    ElseIf drawingLinearDim And points.Count = 3 Then

                        ' The linear dimension takes its offset from current rather than
                        ' points(2), so with snapping it follows the projected click and not the
                        ' snapped point.
                        Dim myDim As New LinearDim(mPlane, points(0), points(1), current, Me.dimTextHeight)

                        AddAndRefresh(myDim, m_CurrentLayer, m_CurrentColor)

                        ClearPoints()

                    ElseIf drawingAlignedDim And points.Count = 3 Then

                        ' The aligned dimension uses the same three inputs, but on drawingPlane
                        ' instead of mPlane.
                        Dim myDim As New LinearDim(drawingPlane, points(0), points(1), current, Me.dimTextHeight)

                        AddAndRefresh(myDim, m_CurrentLayer, m_CurrentColor)

                        ClearPoints()
                    ElseIf (drawingRadialDim Or drawingDiametricDim) And points.Count = 2 Then

                        ' Radial and diametric dimensions need a circle in selEntity, and the last
                        ' click places the text; the mode flag is cleared, so each command creates
                        ' one dimension.
                        If TypeOf selEntity Is Circle Then
                            Dim circ As Circle = TryCast(selEntity, Circle)

                            Dim radDim As Dimension

                            If drawingRadialDim Then
                                radDim = New RadialDim(circ, points(points.Count - 1), Me.dimTextHeight)

                                AddAndRefresh(radDim, m_CurrentLayer, m_CurrentColor)

                                drawingRadialDim = False

                            Else ' drawingDiametricDim = True
                                radDim = New DiametricDim(circ, points(points.Count - 1), Me.dimTextHeight)

                                AddAndRefresh(radDim, m_CurrentLayer, m_CurrentColor)

                                drawingDiametricDim = False

                            End If

                        End If

                    ElseIf drawingAngularDim And points.Count = 2 Then
                        ' The angular dimension needs an arc in selEntity and measures between its
                        ' start and end points on the arc's own plane; the last click places it,
                        ' and a degree sign is appended.
                        If TypeOf selEntity Is Arc Then
                            Dim arc As Arc = TryCast(selEntity, Arc)
                            Dim angDim As New AngularDim(arc.Plane, arc.StartPoint, arc.EndPoint, points(points.Count - 1), Me.dimTextHeight)
                            angDim.TextSuffix = "°"
                            AddAndRefresh(angDim, m_CurrentLayer, m_CurrentColor)
                            drawingAngularDim = False
                        End If

                    End If

                ElseIf e.Button = Windows.Forms.MouseButtons.Left Then

                    ' Selection branch: projecting a face takes the click first and returns.
                    If CommandProjectFace And CommandSelectFace Then
                        DoProjectFace(e.Location)
                        Exit Sub
                    End If

                    lSelectedCount = SelectedNumber()

                    ' Measurement commands always select by picking, and so does continuous
                    ' selection once something is selected.
                    If CommandLength Or CommandArea Or CommandVolume Or CommandMass Or CommandDiameter Or CommandAngle Or CommandInfo Then
                        CommandSelectByPick = True
                    ElseIf IsContinuousSelectionON() And lSelectedCount <> 0 Then
                        CommandSelectByPick = True
                    End If

                    ' VB evaluates Not, then And, then Or, so this reads: (pick selection and no
                    ' toolbar button and (no manipulator or (nothing selected and not
                    ' continuous))) or continuous selection. Continuous selection alone therefore
                    ' always picks.
                    If CommandSelectByPick And ToolbarButtonPressed = enumToolbarButton.tbNone And (Not CommandObjectManipulator Or lSelectedCount = 0 And Not IsContinuousSelectionON()) Or IsContinuousSelectionON() Then
                        SelectEntity(e.Location)
                        lSelectedCount = SelectedNumber()
                    End If

                    ' In edge-or-face mode, a real selection ends that mode; otherwise a nearby
                    ' edge of nonzero length, or nearby face lines, switches to edge or face mode
                    ' and the click is re-dispatched.
                    If CommandSelectEdgeOrFace Then

                        If lSelectedCount <> 0 Then
                            CommandSelectEdgeOrFace = False
                            nearestEdge = Nothing
                            FaceLines.Clear()
                            NearsetFaceLines.Clear()
                            FaceLineCnt = 0
                            CommandSelectByPick = True

                        ElseIf nearestEdge IsNot Nothing Then
                            If nearestEdge.Length <> 0 Then
                                CommandSelectEdge = True
                                CommandSelectEdgeOrFace = False
                                ' CommandSelectEdgeOrFace is cleared before the jump, so on the
                                ' second pass this block is skipped.
                                GoTo TryAgain
                            End If

                        ElseIf NearsetFaceLines IsNot Nothing Then
                            If NearsetFaceLines.Count <> 0 Then
                                CommandSelectFace = True
                                CommandSelectEdgeOrFace = False
                                GoTo TryAgain
                            End If
                        End If

                    ElseIf lSelectedCount = 0 Then

                        ' An empty pick with the option on puts the handler into edge-or-face
                        ' mode, and it turns off pick, edge and face selection.
                        If OptionSelectEdgeOrFaceON Then
                            CommandSelectEdgeOrFace = True
                            CommandSelectFace = False
                            CommandSelectEdge = False
                            CommandSelectByPick = False
                        End If

                        If CommandAngle Then
                            ' Angle measurement needs at least two edge lines before a value is
                            ' shown; the label is written only when its text changes.
                            If Not EdgeLineCnt < 2 Then
                                AngleText = g_oTranslator.GetText("ANGLE") & " = " & FormatNumberToString(GetAngle())
                                If Label1.Text <> AngleText Then
                                    Label1.Text = AngleText
                                End If
                            End If
                        ElseIf CommandInfo Then
                            Label1.Text = ""
                        End If

                    End If

                    ' With a selection, exactly one of these commands runs, in the order listed;
                    ' split, trim and some others also require a given selection count.
                    If lSelectedCount <> 0 Then

                        If CommandSplitFace Then
                            DoSplitFace(e.Location)
                        ElseIf CommandSplitbyPlane Then
                            DoSplitByPlane(mPlane)
                        ElseIf CommandSectionByPlane Then
                            DoSectionByPlane()
                        ElseIf CommandProjectEntities Then
                            DoProjectEntities()
                        ElseIf Command2DAlign <> "" Then
                            PushUndo()
                            Align2D(Command2DAlign)
                            CommandSelectByPick = True
                        ElseIf CommandDelete Then
                            PushUndo()
                            DeleteSelectedEntities()
                            Me.Invalidate()
                            bIsChanged = True
                            PushLast()
                        ElseIf CommandHide Then
                            PushUndo()
                            DoHide()
                            Me.Invalidate()
                            CommandSelectByPick = True
                        ElseIf CommandSolidsToSurface Then
                            DoSolidsToSurface()
                            CommandSelectByPick = True
                        ElseIf CommandRemoveAllHoles Then
                            RemoveAllHoles()
                            CommandSelectByPick = True
                        ElseIf CommandRemoveHoles Then
                            RemoveHoles()
                            CommandSelectByPick = True
                        ElseIf CommandSplit And lSelectedCount = 1 Then
                            ' Split and trim store the click location in mouseLocation and
                            ' recompute current from it before acting at that spot.
                            mouseLocation = e.Location
                            ScreenToPlane(e.Location, mPlane, current)
                            DoSplit(current, mPlane, Nothing)
                            ClearAll()
                            Me.Invalidate()
                            CommandSelectByPick = True
                            CommandSplit = True
                            CommandSelectEdgeOrFace = False
                            Exit Sub
                        ElseIf CommandTrim And lSelectedCount > 0 Then
                            mouseLocation = e.Location
                            ScreenToPlane(e.Location, mPlane, current)
                            ' Trim runs under one undo bracket, then regenerates all entities and
                            ' keeps trim active; an empty model afterwards triggers ClearAll.
                            PushUndo()
                            bPauseUndo = True
                            DoTrim(current, mPlane, Nothing)
                            Me.Entities.Regen()
                            bPauseUndo = False
                            PushLast()
                            CommandSelectByPick = True
                            CommandSelectEdgeOrFace = False
                            If Me.Entities.Count = 0 Then
                                ClearAll()
                            End If
                            Exit Sub
                        ElseIf CommandFillet And lSelectedCount = 2 Then
                            PushUndo()
                            bPauseUndo = True
                            DoFillet(False)
                            bPauseUndo = False
                            CommandSelectByPick = True
                        ElseIf CommandArcFillet And lSelectedCount = 2 Then
                            ' The radius is asked for with InputBox, prefilled with the previous
                            ' value, and a value of 0 gives a sharp fillet, as in the dialog path.
                            ArcFilletRadius = ValReplaceComma(InputBox(g_oTranslator.GetText("ARC_FILLET_RADIUS") & " = ", g_oTranslator.GetText("ARC_FILLET"), ArcFilletRadius))
                            If ArcFilletRadius = 0.0 Then
                                PushUndo()
                                bPauseUndo = True
                                DoFillet(False)
                                bPauseUndo = False
                                CommandSelectByPick = True
                            Else
                                DoArcFillet(ArcFilletRadius)
                                DisableSelection()
                            End If
                            ClearAll()
                        ElseIf CommandChamfer And lSelectedCount = 2 Then
                            ' The chamfer distance is asked for the same way; a distance of 0
                            ' skips the chamfer, but picking resumes either way.
                            ChamferDist = ValReplaceComma(InputBox(g_oTranslator.GetText("CHAMFER_DISTANCE") & " = ", g_oTranslator.GetText("CHAMFER"), ChamferDist))
                            If ChamferDist <> 0 Then
                                DoChamfer(ChamferDist)
                            End If
                            CommandSelectByPick = True
                            ClearAll()
                        ElseIf CommandArea Then
                            Label1.Text = g_oTranslator.GetText("AREA") & " = " & FormatNumberToString(GetArea())
                        ElseIf CommandLength Then
                            Label1.Text = g_oTranslator.GetText("LENGTH") & " = " & FormatNumberToString(GetLength())
                        ElseIf CommandVolume And lSelectedCount > 0 Then
                            Label1.Text = g_oTranslator.GetText("VOLUME") & " = " & FormatNumberToString(GetVolume())
                        ElseIf CommandMass Then
                            Label1.Text = g_oTranslator.GetText("MASS") & " = " & FormatNumberToString(GetMass())
                        ElseIf CommandDiameter Then
                            Label1.Text = g_oTranslator.GetText("DIAMETER") & " = " & FormatNumberToString(GetDiameter())
                        ElseIf CommandAngle Then
                            AngleText = g_oTranslator.GetText("ANGLE") & " = " & FormatNumberToString(GetAngle())
                            If Label1.Text <> AngleText Then
                                Label1.Text = AngleText
                            End If
                        ElseIf CommandInfo Then
                            Label1.Text = GetInfo()
                        ElseIf CommandObjectManipulator And lSelectedCount > 0 Then
                            CancelObjectManipulator()
                            ObjectManipulate()
                        ElseIf CommandDuplicate And lSelectedCount > 0 Then
                            DoDuplicate()
                        ElseIf Command3DMirror And lSelectedCount > 0 Then
                            Select3DMirrorPlane()
                        ElseIf CommandExplode And lSelectedCount > 0 Then
                            DoExplode()
                        ElseIf CommandData And lSelectedCount > 0 Then
                            ' The data command loads the selected entity's data and opens the
                            ' entry boxes; the next confirming click runs the Dialog_SetData
                            ' branch.
                            Dialog_SetData = True
                            SetDataString = GetSelectedEntityData()
                            StartTextBoxes()
                        ElseIf CommandUnion And lSelectedCount > 0 Then
                            DoUnion()
                        ElseIf CommandSubtract And lSelectedCount > 0 Then
                            DoSubtract()
                        ElseIf CommandIntersect And lSelectedCount > 0 Then
                            DoIntersect()
                        ElseIf CommandSpread And lSelectedCount > 0 Then
                            DoSpread()
                        End If

                    Else

                        ' With nothing selected, the measurement labels show only their prompts;
                        ' angle keeps its value while at least two edge lines exist, and otherwise
                        ' drops AngleArc.
                        If CommandLength Then
                            Label1.Text = g_oTranslator.GetText("LENGTH") & " = "
                        ElseIf CommandArea Then
                            Label1.Text = g_oTranslator.GetText("AREA") & " = "
                        ElseIf CommandVolume Then
                            Label1.Text = g_oTranslator.GetText("VOLUME") & " = "
                        ElseIf CommandMass Then
                            Label1.Text = g_oTranslator.GetText("MASS") & " = "
                        ElseIf CommandDiameter Then
                            Label1.Text = g_oTranslator.GetText("DIAMETER") & " = "
                        ElseIf CommandAngle Then
                            If Not EdgeLineCnt < 2 Then
                                AngleText = g_oTranslator.GetText("ANGLE") & " = " & FormatNumberToString(GetAngle())
                                If Label1.Text <> AngleText Then
                                    Label1.Text = AngleText
                                End If
                            Else
                                AngleArc = Nothing
                                AngleText = g_oTranslator.GetText("ANGLE") & " = "
                            End If
                        ElseIf CommandInfo Then
                            Label1.Text = GetInfo()
                        End If

                    End If

                    ' In section mode each left click picks the solid to section and returns
                    ' before the offset and extend handling.
                    If CommandSection Then
                        DoSelectSectionSolid()
                        Exit Sub
                    End If

                    ' OffsetEntities and ExtendEntities are created with one unused slot 0 when
                    ' missing, so the UBound checks below can run.
                    If OffsetEntities Is Nothing Then
                        ReDim OffsetEntities(0)
                    End If

                    If ExtendEntities Is Nothing Then
                        ReDim ExtendEntities(0)
                        ReDim ExtendEntitiesIndex(0)
                    End If

                    ' Pending offset results are added on this click, the array is reset, and the
                    ' offset command stays active.
                    If CommandOffset And UBound(OffsetEntities) <> 0 Then
                        For i = 1 To UBound(OffsetEntities)
                            AddAndRefresh(OffsetEntities(i), m_CurrentLayer, m_CurrentColor)
                            Me.Invalidate()
                        Next i
                        ClearAllSelection()
                        ClearPoints()
                        current = Nothing
                        ReDim OffsetEntities(0)
                        CommandSelectByPick = True
                        CommandOffset = True
                    ElseIf CommandExtend And lSelectedCount > 0 Then
                        lSelectedCount = SelectedNumber()
                        ' Extend is a two-step pick: the first collects entities into
                        ' ExtendEntities and clears the selection, and a later pick with entities
                        ' collected runs DoExtend and resets both arrays.
                        If UBound(ExtendEntities) > 0 Then
                            DoExtend()
                            ReDim ExtendEntities(0)
                            ReDim ExtendEntitiesIndex(0)
                        Else
                            GetEntitiesToExtend()
                            Me.Entities.ClearSelection()
                            ' Length > 1 means at least one entity beyond slot 0 was collected, so
                            ' picking continues.
                            If ExtendEntities.Length > 1 Then
                                CommandSelectByPick = True
                            End If
                        End If
                    ElseIf CommandOffset Then
                        DisableSelection()
                    End If

                ElseIf e.Button = Windows.Forms.MouseButtons.Right Then

                    ' Right click finishes the current input: point mode ends, a polyline is
                    ' committed, or a spline is created, and then points, current and selection
                    ' are reset.
                    lSelectedCount = SelectedNumber()
                    ScreenToPlane(e.Location, mPlane, current)

                    If DrawingPoints Then
                        ClearPoints()
                        DrawingPoints = False
                    ElseIf DrawingPolyLine Then
                        PushUndo()
                        bPauseUndo = True
                        Dim polyLineSegment As Line
                        ' A polyline of n points becomes n - 1 lines under one undo bracket; with
                        ' a single point the loop adds nothing.
                        For i = 1 To points.Count - 1
                            polyLineSegment = New Line(points(i - 1), points(i))
                            AddAndRefresh(polyLineSegment, m_CurrentLayer, m_CurrentColor)
                        Next i
                        bPauseUndo = False
                        DrawingPolyLine = False
                    ElseIf DrawingCurve Then
                        ' The spline is a cubic interpolation through all stored points, created
                        ' open because the closed flag is False.
                        Dim splineCurve As Curve = Curve.CubicSplineInterpolation(points, False)
                        AddAndRefresh(splineCurve, m_CurrentLayer, m_CurrentColor)
                        DrawingCurve = False
                    End If

                    ' Selection is cleared in both cases; with the manipulator active, the
                    ' manipulator is also cancelled after a full ClearAll.
                    If Not CommandObjectManipulator Then
                        ClearAllSelection()
                    Else
                        ClearAllSelection()
                        ClearAll()
                        CancelObjectManipulator()
                    End If

                    ' Points and current are cleared last, so the next click starts new input.
                    ClearPoints()
                    current = Nothing
                    Me.Invalidate()

                End If
            End If

        End Sub


    End Class

End Namespace
