' Routes keyboard and mouse input for a drafting viewport through the application's command flags
' before handing it on to the Eyeshot base viewport layout. Key handlers turn Ctrl+C/V/X into
' clipboard commands and Enter/Escape into command steps. OnMouseDown decides from the toolbar,
' the view cube and the Command* flags whether a press starts a box selection, a pan or a pick
' passed to pMouseClick, and OnMouseUp completes that gesture. Press and release share
' initialLocation, currentLocation, bDrag, ToolbarButtonPressed and the points list, so what a
' press sets is read by the matching release. A double-click commits a pending object manipulator
' through ApplyObjectManipulator.
Imports EdgeGrinding.ModGeneral
Imports System.Math
Imports devDept.Geometry
Imports devDept.Eyeshot
Imports devDept.Graphics
Imports devDept.Eyeshot.Entities



Namespace DraftingViewportLayoutNameSpace
Partial Friend Class DraftingViewportLayout

    Inherits ViewportLayout


    Protected Overrides Sub OnKeyUp(ByVal e As KeyEventArgs)
        On Error GoTo errHandler

        MyBase.OnKeyUp(e)
        Exit Sub
' Resume Next continues with the statement after the failing one, so a failure inside the base
' call is reported once and the handler then leaves through Exit Sub.
errHandler:     ShowErrorMessage(Err.Description, "Sub OnKeyUp", "DraftingViewportLayout.vb")

        Resume Next
    End Sub

    Protected Overrides Sub OnKeyDown(e As KeyEventArgs)
        On Error GoTo errHandler

        ' ControlIsPressed is refreshed on every key down, and it is cleared again once a
        ' clipboard shortcut has consumed the key.
        ControlIsPressed = e.Control
        If ControlIsPressed = True Then
            Select Case e.KeyCode
                Case Keys.C
                    ' SuppressKeyPress keeps the letter from reaching OnKeyPress, so the shortcut
                    ' is not also handled as a typed character.
                    e.SuppressKeyPress = True
                    ControlIsPressed = False
                    ClipboardCopy()
                Case Keys.V
                    e.SuppressKeyPress = True
                    ControlIsPressed = False
                    ClipboardPaste()
                Case Keys.X
                    e.SuppressKeyPress = True
                    ControlIsPressed = False
                    ClipboardCut()
            End Select
        End If
        ' The base class still receives every key down, including the ones handled as shortcuts
        ' above.
        MyBase.OnKeyDown(e)
        Exit Sub
errHandler:     ShowErrorMessage(Err.Description, "Sub OnKeyDown", "DraftingViewportLayout.vb")

        Resume Next
    End Sub
    Protected Overrides Sub OnKeyPress(ByVal e As KeyPressEventArgs)

        On Error GoTo errHandler

        ' After Enter or Escape is handled, KeyChar is set to ChrW(0) so the base handler does not
        ' act on the character a second time.
        If e.KeyChar = ControlChars.Cr Then
            Enter_Pressed()
            e.KeyChar = ChrW(0)
        ElseIf e.KeyChar = ChrW(Keys.Escape) Then
            Escape_Pressed()
            e.KeyChar = ChrW(0)
            ' Escape also empties the collected points and repaints the view, which abandons
            ' whatever the current command had gathered.
            ClearPoints()
            Invalidate()
        End If

        MyBase.OnKeyPress(e)
        Exit Sub
errHandler:     ShowErrorMessage(Err.Description, "Sub OnKeyPress", "DraftingViewportLayout.vb")

        Resume Next
    End Sub

    Protected Overrides Sub OnMouseDown(e As MouseEventArgs)
        ' bSelectOnlyFace is always True here, so the trim checks below depend only on
        ' CommandTrim.
        Dim bSelectOnlyFace As Boolean = True

        On Error GoTo errHandler

        ' Both locations start at the press point; OnMouseUp compares them in triangle deletion to
        ' tell a rectangle drag from a single click.
        initialLocation = e.Location
        currentLocation = initialLocation

        If CommandDeleteTriangles = True Then bDrag = False

        ' Middle-button presses go straight to the base class, which handles panning with that
        ' button.
        If e.Button = MouseButtons.Middle Then
            MyBase.OnMouseDown(e)
            Exit Sub
        End If

        ' While a toolbar button or the view cube is active, presses are left to the base class
        ' and none of the command logic below runs.
        If Me.ToolbarButtonPressed <> 0 Or Me.ViewCubeIconPressed <> 0 Then
            MyBase.OnMouseDown(e)  'apply change
            Exit Sub
        End If

        ' The previous hit is kept in BakEntity3DIndexUnderCursor, and an index at or past
        ' Entities.Count is treated as a miss (-1).
        If CommandSelectFace = True Or CommandSelectEdge = True Or CommandSelectEdgeOrFace = True Then
            BakEntity3DIndexUnderCursor = Entity3DIndexUnderCursor
            Entity3DIndexUnderCursor = Get3DEntityUnderMouseCursor(currentLocation)
            If Not (Entity3DIndexUnderCursor < Entities.Count) Then Entity3DIndexUnderCursor = -1

            ' A plain click on empty space during face-only or edge-only selection clears the
            ' selection and falls back to combined face-or-edge selection.
            If Not Control.ModifierKeys = Keys.Control Then
                If Entity3DIndexUnderCursor = -1 Then
                    If CommandSelectFace = True Or CommandSelectEdge = True Then
                        ClearSelectedEdgesAndFaces()
                        Call EraseItemsToDelete()

                        CommandSelectEdgeOrFace = True
                        CommandSelectFace = False
                        CommandSelectEdge = False
                        CommandSelectByPick = False
                        Me.Invalidate()

                    End If
                End If

            End If
        End If

        Call DeHighlightSelectable()

        ' Holding Shift turns off object snapping for this press only; any other press turns it
        ' back on.
        If Control.ModifierKeys = Keys.Shift Then
            objectSnapEnabled = False
        Else
            objectSnapEnabled = True
        End If

        If e.Button = MouseButtons.Left Then

            ' Setting ViewCubeIconPressed to 1 makes the following mouse events skip the command
            ' logic and go to the base class.
            If Viewports(0).ViewCubeIcon.Contains(e.Location) Then
                ToolbarButtonPressed = 0
                ViewCubeIconPressed = 1

                ClearAll()

                MyBase.OnMouseDown(e)  'apply change
                Exit Sub
            End If
        End If

        ' The last toolbar button is treated as the home button, which zooms to fit everything.
        Dim btnHomeCAD As ToolBarButton = Viewports(0).ToolBar.Buttons(Viewports(0).ToolBar.Buttons.Count - 1)

        If e.Button = MouseButtons.Left Then

            If ToolBar.Contains(e.Location) Then
                ViewCubeIconPressed = 0
                If btnHomeCAD.Contains(e.Location) Then
                    PauseTextBoxes()

                    ' ToolbarButtonPressed holds the button count for the home button and 1 for
                    ' any other button; any nonzero value routes later events to the base class.
                    ToolbarButtonPressed = Viewports(0).ToolBar.Buttons.Count
                    ClearAll()
                    Call ZoomFit()
                    Me.Invalidate()

                Else
                    ToolbarButtonPressed = 1
                    PauseTextBoxes()  'Mark 3D
                End If

                MyBase.OnMouseDown(e)  'apply change
                Exit Sub
            End If
        End If

        'save pushed entity
        selEntityIndex = GetEntityUnderMouseCursor(e.Location, True)
        ' selEntity is only replaced on a valid hit, so a click on empty space leaves the previous
        ' entity in place.
        If Not selEntityIndex = -1 And selEntityIndex < Entities.Count Then
            selEntity = Entities(selEntityIndex)
        End If

        waitingForSelection = False

        If e.Button = MouseButtons.Right Then
            ' A right click with no collected points, outside the object manipulator, cancels the
            ' selection and the current command.
            If points.Count = 0 And CommandObjectManipulator = False Then
                Call ClearAllSelection()
                ClearAll()
            End If


        End If

        'mouse move 
        If CommandMoveByMouse = True Then
            ' moveFrom is set to the point on mPlane under the cursor only when the press lands on
            ' an entity.
            entityIndex = GetEntityUnderMouseCursor(e.Location, True)
            If Not entityIndex < 0 Then
                ScreenToPlane(e.Location, mPlane, moveFrom)
            End If
        End If

        If e.Button = MouseButtons.Left Then

            ' Pan modes never start a drag selection.
            If ActionMode = actionType.PanHorizontalVertical Or ActionMode = actionType.PanInPlane Or ActionMode = actionType.PanVertical Then
                bDrag = False

            Else

                ' In these cases bDrag is forced off; in every other case IsDragging decides
                ' whether the press may start a drag.
                If CommandExtend = True And ExtendEntities.Length > 1 Then
                    bDrag = False
                ElseIf Control.ModifierKeys = Keys.Control Then
                    bDrag = False
                ElseIf ObjectManipulatorLine = True Then
                    bDrag = False
                ElseIf bSelectOnlyFace = True And CommandTrim = True Then
                    bDrag = False
                Else
                    bDrag = IsDragging()
                End If

                ' A drag in pick or face-or-edge mode becomes a box selection, except during
                ' triangle deletion, where OnMouseUp handles the rectangle itself.
                If bDrag = True And (CommandSelectByPick = True Or CommandSelectEdgeOrFace = True) And Not (bSelectOnlyFace = True And CommandTrim = True) Then
                    DisableSelection()
                    If Not CommandDeleteTriangles Then ActionMode = actionType.SelectByBox
                Else
                    ' The press only triggers pMouseClick while no points have been collected;
                    ' once points exist, OnMouseUp passes the click on at release instead.
                    If points.Count = 0 Then
                        If Not CommandSelectNewSketch Or CommandSelectNewOffsetAngleSketch = 2 Then
                            If bDrag = False Then
                                ' With the manipulator active and something selected, the click is
                                ' passed on at release instead (see OnMouseUp), so here only the
                                ' line snap can run.
                                If CommandObjectManipulator = False OrElse (CommandObjectManipulator = True AndAlso lSelectedCount = 0) Then
                                    pMouseClick(e)
                                Else
                                    If ObjectManipulatorLine = True Then
                                        ObjectManipulatorSnap()
                                    End If
                                End If
                            End If
                        End If
                    End If

                End If

                ' Trim always falls back to pick selection after a left press.
                If bSelectOnlyFace = True And CommandTrim = True Then
                    CommandSelectByPick = True
                End If

            End If

        ElseIf e.Button = MouseButtons.Right Then
            ' Ctrl+right-drag pans; otherwise the pan binding is put back on the middle button,
            ' which OnMouseUp also does on every release.
            If Control.ModifierKeys = Keys.Control Then
                Pan.MouseButton = New MouseButton(MouseButtons.Right, modifierKeys.Control)
            Else
                Pan.MouseButton = New MouseButton(MouseButtons.Middle, modifierKeys.Control) 'New, Middle is zoom legacy
            End If
        Else
            bDrag = False


        End If

        MyBase.OnMouseDown(e)  'apply change


        Exit Sub
errHandler:     ShowErrorMessage(Err.Description, "Sub OnMouseDown", "DraftingViewportLayout.vb")
        Resume Next
    End Sub

    ''' <summary>
    ''' Commits the object manipulator according to the active command; the assembly and datum
    ''' branches exit before CancelObjectManipulator and ClearAll run, while every other branch ends
    ''' the manipulator and clears the command.
    ''' </summary>
    Private Sub ApplyObjectManipulator()
        If CommandObjectManipulator = True Then
            If Command3DMirror = True Then
                Call SelectSelectedEntitiesIndexes(True)  'backup first to be removed later after command is canceled
                Call TranformCurrentPlane(ObjectManipulatorTransformation10())
                Do3DMirror()
            ElseIf CommandManipulatePlane = True Or (CommandSelectNewSketch = True And OptionNewSketchWithObjectManipulator = True) Then
                Call TranformCurrentPlane(ObjectManipulatorTransformation10())
            ElseIf CommandAssembly1 = True Then
                Call CreateAssembly(1)
                CommandAssembly1 = False
                Exit Sub
            ElseIf CommandAssembly2 = True Then
                Call CreateAssembly(2)
                CommandAssembly2 = False
                Exit Sub
            ElseIf CommandGetDatum = True Then
                Call CreateDatum()
                CommandGetDatum = False
                Exit Sub
            Else
                ' The undo snapshot is taken before any duplication or transform, so a single undo
                ' reverts the whole operation.
                Call PushUndo()
                If KeepOriginal = True Then
                    Call DuplicateSelected()
                End If
                ObjectManipulator.Apply()
                Call ClearAllSelection()
                Call Entities.Regen()
                bIsChanged = True
            End If

            ' The manipulator is cancelled before its flag is cleared, then the command state is
            ' cleared and the view repainted.
            CancelObjectManipulator()
            CommandObjectManipulator = False

            Call ClearAll()
            Invalidate()
        End If

    End Sub

    Protected Overrides Sub OnDoubleClick(ByVal e As EventArgs)
        On Error GoTo errHandler
        Dim args As MouseEventArgs = DirectCast(e, MouseEventArgs)
        ' Right-button double-clicks are ignored entirely, including by the base class.
        If args.Button = MouseButtons.Right Then Exit Sub

        If Me.ToolbarButtonPressed <> 0 Or Me.ViewCubeIconPressed <> 0 Then
            MyBase.OnDoubleClick(e)
            Exit Sub
        End If

        ' A double-click commits a pending manipulation unless face selection is active.
        If Not CommandSelectFace Then
            If CommandObjectManipulator Then
                ApplyObjectManipulator()
            End If
        End If

        MyBase.OnDoubleClick(e)
        Exit Sub

errHandler:
        ShowErrorMessage(Err.Description, "Sub OnDoubleClick", "DraftingViewportLayout.vb")

        Resume Next
    End Sub

    Protected Overrides Sub OnMouseClick(ByVal e As MouseEventArgs)

        If e.Button = MouseButtons.Left Then

            If CommandObjectManipulator = True Then
                ' TextBoxMaxIndex 0 means no input boxes are shown yet, so the first left click
                ' shows them and the next one ends them.
                If TextBoxMaxIndex = 0 Then
                    Call ObjectManipulatorStartTextBoxes()
                    bObjectManipulatorDrag = False
                Else
                    Call ObjectManipulatorEndTextBoxes()
                End If
            End If

            MyBase.OnMouseClick(e)
        Else
            ' Only left clicks reach the base click handler.
            Exit Sub

        End If
    End Sub
    ' ********************************************************************** OnMouseUp ************************************************

    Protected Overrides Sub OnMouseUp(e As MouseEventArgs)
        Dim bSelectOnlyFace As Boolean = True

        ' Any failing statement is reported and then skipped, so the base handler and the pan reset
        ' below always run.
        On Error GoTo errHandler

        ' The trim highlight is removed on every release, whatever the button.
        If bSelectOnlyFace = True And CommandTrim = True Then
            Call KillTrimVisualEffect()
        End If

        If e.Button = MouseButtons.Middle Then
            ' A middle release ends any pan mode, so the next left press is not treated as a pan.
            If ActionMode = actionType.PanHorizontalVertical Or ActionMode = actionType.PanInPlane Or ActionMode = actionType.PanVertical Then
                ActionMode = actionType.None
            End If

        Else
            If Me.ToolbarButtonPressed <> 0 Then
                If e.Button = MouseButtons.Right Then
                    ClearAll()
                End If

                MyBase.OnMouseUp(e)  'apply change
                Exit Sub
            End If

            'assure while mouse move is ready for selection
            Call DeHighlightSelectable()

            ' ******************************************  CommandDeleteTriangles

            If CommandDeleteTriangles Then
                If e.Button = MouseButtons.Left And ActionMode = actionType.None Then
                    ' A drag whose end point differs from the press point deletes triangles inside
                    ' that rectangle; otherwise only the triangle under the release point is
                    ' deleted.
                    If bDrag = True And initialLocation <> currentLocation Then
                        DoDeleteManyTriangles(initialLocation, currentLocation)
                    Else
                        DoDeleteTriangle(e.Location)
                    End If
                End If
                ' Resetting currentLocation and bDrag makes the next release count as a click
                ' unless a new drag occurs.
                currentLocation = initialLocation
                bDrag = False
            Else

                Dim point As Point3D = Nothing

                If e.Button = MouseButtons.Left Then
                    If Viewports(0).ViewCubeIcon.Contains(e.Location) Then
                        ToolbarButtonPressed = 0
                        ViewCubeIconPressed = 1

                        ClearAll()

                        MyBase.OnMouseUp(e)  'apply change
                        Exit Sub
                    End If
                End If

                ' The same home-button and toolbar handling as in OnMouseDown, repeated so the
                ' release is also consumed by the toolbar.
                Dim btnHomeCAD As ToolBarButton = Viewports(0).ToolBar.Buttons(Viewports(0).ToolBar.Buttons.Count - 1)

                If e.Button = MouseButtons.Left Then

                    If ToolBar.Contains(e.Location) Then
                        ViewCubeIconPressed = 0
                        If btnHomeCAD.Contains(e.Location) Then
                            PauseTextBoxes()

                            ToolbarButtonPressed = Viewports(0).ToolBar.Buttons.Count
                            ClearAll()
                            Call ZoomFit()
                            Me.Invalidate()

                        Else
                            ToolbarButtonPressed = 1
                            PauseTextBoxes()    'Mark 3D
                        End If

                        MyBase.OnMouseUp(e)  'apply change
                        Exit Sub
                    End If
                End If

                If ToolbarButtonPressed = 0 Then

                    ' Right-click priority: section mode clears everything, an idle state drops
                    ' the selection, and an active text-box step clears the command.
                    If e.Button = MouseButtons.Right Then
                        If CommandSection = True Then
                            ClearAll()
                        ElseIf points.Count = 0 And CommandObjectManipulator = False Then
                            'finish the whole command first, then & only then get out of it.
                            Call ClearAllSelection()
                        ElseIf TextBoxCurrentIndex <> 0 And Not DrawingPolyLine And Not CommandObjectManipulator Then
                            If CommandCopy = True Then Call ClearAllSelection()
                            ClearAll()
                        End If
                    End If
                End If

                ' cancel if clicked point is the same as last one
                If points.Count <> 0 Then
                    ' A release on the last collected point, or on the current snap point when it
                    ' equals that point, skips pMouseClick, so the same point is not added twice.
                    ScreenToPlane(e.Location, mPlane, point)
                    If point = points(points.Count - 1) Or SingleSnapPoint = points(points.Count - 1) Then
                        GoTo L0
                    End If
                End If


                ' Ending a box selection clears bDrag and passes no click on.
                If bDrag = True And CommandSelectByPick = False And CommandSelectEdgeOrFace = False And ActionMode = actionType.SelectByBox Then
                    bDrag = False
                ElseIf bObjectManipulatorMouseUp = False And bObjectManipulatorMouseDown = False Then
                    If CommandObjectManipulator = True And (lSelectedCount <> 0) Then
                        pMouseClick(e)
                    Else
                        ' And binds tighter than Or, so this reads: points exist, or face
                        ' selection is active without face viewing, or the offset-angle sketch
                        ' step is 2.
                        If points.Count <> 0 Or CommandSelectFace And CommandViewFace = False Or CommandSelectNewOffsetAngleSketch = 2 Then
                            pMouseClick(e)
                        End If
                    End If
                End If
            End If
        End If
' Every path lands here, so the cursor is refreshed and the base class sees the release.
L0:
        SetMouseCursor()

        MyBase.OnMouseUp(e)

        'reset
        Pan.MouseButton = New MouseButton(MouseButtons.Middle, modifierKeys.Control)

        Exit Sub
errHandler:     ShowErrorMessage(Err.Description, "Sub OnMouseUp", "DraftingViewportLayout.vb")

        Resume Next
    End Sub

End Class
End Namespace
