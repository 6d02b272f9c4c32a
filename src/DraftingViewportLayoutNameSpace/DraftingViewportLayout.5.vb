' Drives the Eyeshot ObjectManipulator gizmo in the drafting viewport and handles a few helpers
' for selected entities. ObjectManipulate enables the gizmo with an orientation chosen by the
' active command, then records its base transformation and origin through
' SetObjectManipulatorOriginPosition. The mouse handlers share flags, action type and axis.
' Mouse-down stores the action and axis, drag closes the input text boxes, and mouse-up records
' the origin again and reopens them. Cancel and Init reset that shared state. The entity helpers
' find selected entities, read their common CustomData string, and write a new one with undo.
Imports devDept
Imports devDept.Graphics
Imports devDept.Geometry
Imports devDept.Eyeshot
Imports devDept.Eyeshot.Entities
Imports EdgeGrinding.CADability
Imports EdgeGrinding.modFile


Namespace DraftingViewportLayoutNameSpace
Friend Partial Class DraftingViewportLayout
    Inherits ViewportLayout

    ''' <summary>
    ''' Used in InitObjectManipulator as the gizmo's drawn size.
    ''' </summary>
    Private Const magnetRange As Integer = 10

#Region "ObjectManipulatorSub"

    ''' <summary>
    ''' Builds two reference lines for snapping while rotating. Both start at the transformed gizmo
    ''' origin. Line(1) runs along an in-plane local axis and Line(2) runs to the snap point
    ''' projected onto the rotation plane. Returns False when that plane cannot be formed.
    ''' </summary>
    Private Function GetObjectManipulatorRotateSnapLines(ByVal SnapP As Point3D, ByRef Line() As Entities.Line) As Boolean
        Dim WorkPlane As Plane = Nothing
        Dim BakCurrentPlane As Plane
        Dim CenterP As Point3D
        Dim P1Rotate As Point3D
        Dim P2Rotate As Point3D
        Dim P3Rotate As Point3D
        Dim P2 As Point3D = Nothing
        Dim Transf As New Transformation
        Dim DistPickNew As Double
        Dim SnapPick As Point3D = SnapP.Clone
        P1Rotate = ObjectManipulatorPosition.Clone
        On Error Resume Next

        ' The pick distance becomes the offset along each local axis. For example, a snap at
        ' (10,0,0) with the gizmo at the origin gives helper points 10 units along local X, Y and
        ' Z.
        DistPickNew = SnapPick.DistanceTo(P1Rotate)

        Transf = DirectCast(ObjectManipulator.Transformation.Clone, Transformation)

        P2Rotate = P1Rotate.Clone
        P2Rotate.X = P2Rotate.X + DistPickNew
        P2Rotate.TransformBy(Transf)

        P3Rotate = P1Rotate.Clone
        P3Rotate.Y = P3Rotate.Y + DistPickNew
        P3Rotate.TransformBy(Transf)

        CenterP = P1Rotate.Clone
        CenterP.Z = CenterP.Z + DistPickNew
        CenterP.TransformBy(Transf)

        ' The origin is transformed last because the three helper points above were cloned from it
        ' untransformed. Transforming it earlier would apply the transformation twice to their
        ' offsets.
        P1Rotate.TransformBy(Transf)


        ' Each case picks the plane perpendicular to the rotation axis. AxisX uses the local Y and
        ' Z points with Y as reference, AxisY uses X and Z with Z as reference, and AxisZ uses X
        ' and Y with X as reference.
        Select Case ObjectManipulatoractionAxis
            Case Vector3D.AxisX
                WorkPlane = New Plane(P1Rotate, CenterP, P3Rotate)
                P2 = P3Rotate
            Case Vector3D.AxisY
                WorkPlane = New Plane(P1Rotate, P2Rotate, CenterP)
                P2 = CenterP
            Case Vector3D.AxisZ
                WorkPlane = New Plane(P1Rotate, P2Rotate, P3Rotate)
                P2 = P2Rotate
        End Select

        If WorkPlane.IsValid Then

            Dim P1 As Point3D = P1Rotate.Clone()
            ' The shared drawing plane is swapped only for the projection and restored at once, so
            ' the current drawing plane is unchanged afterwards.
            BakCurrentPlane = mPlane
            mPlane = WorkPlane
            SnapPick = mPlane.PointAt(mPlane.Project(SnapPick))
            mPlane = BakCurrentPlane

            ' Index 0 stays Nothing, and only indices 1 and 2 are filled.
            Line = New Entities.Line(2) {}

            ' Diese Linien kann man dann beim MouseMove berücksichtigen mit Snap zu einer Linie.
            Line(1) = New Entities.Line(P1Rotate, P2)
            Line(2) = New Entities.Line(P1Rotate, SnapPick)
            Return True

        Else
            Return False
        End If


    End Function

    ''' <summary>
    ''' Ends the gizmo's numeric input. It clears picked points, resets action type and axis and the
    ''' arc/line drawing flags, closes the text boxes, hides Label2 and gives focus back to the
    ''' viewport.
    ''' </summary>
    Private Sub ObjectManipulatorEndTextBoxes()
        On Error Resume Next
        ClearPoints()
        ObjectManipulatoractionType = ObjectManipulator.actionType.None
        ObjectManipulatoractionAxis = Nothing
        ObjectManipulatorArc = False
        ObjectManipulatorLine = False
        DrawingArc = False
        Drawing3DLine = False
        EndTextBoxes()
        Label2.Visible = False
        SetFocusToMe()
    End Sub

    ''' <summary>
    ''' Focus errors are ignored, so callers can run this from any state.
    ''' </summary>
    Private Sub SetFocusToMe()
        On Error Resume Next
        Focus()
    End Sub

    ''' <summary>
    ''' Ignored while a toolbar button or the view cube is pressed. It keeps the matrix as it was at
    ''' press time. It also records the action mode and axis, which
    ''' GetObjectManipulatorRotateSnapLines uses to choose its plane.
    ''' </summary>
    Private Sub OnObjectManipulatorMouseDown(sender As Object, args As ObjectManipulator.ObjectManipulatorEventArgs)
        If ToolbarButtonPressed <> 0 Or ViewCubeIconPressed <> 0 Then Exit Sub

        On Error Resume Next
        BakObjectManipulatorMatrix = Me.ObjectManipulator.Transformation.Matrix
        bObjectManipulatorMouseUp = False
        bObjectManipulatorMouseDown = True
        ObjectManipulatorSnap()
        ClearPoints()
        ObjectManipulatoractionType = args.ActionMode
        ObjectManipulatoractionAxis = args.Axis
    End Sub

    ''' <summary>
    ''' Rotation opens arc input, and both translations open line input, all centred on the current
    ''' gizmo position. 3D snap is switched on only for rotation and view translation, and only when
    ''' not dragging. The None action closes everything.
    ''' </summary>
    Private Sub ObjectManipulatorStartTextBoxes()

        Select Case ObjectManipulatoractionType
            Case ObjectManipulator.actionType.Rotate
                If IsDragging() = False Then bSnap3D = True
                DrawingArc = True
                ObjectManipulatorLine = False
                ObjectManipulatorArc = True
                ObjectManipulatorCenterP1 = New Point3D(ObjectManipulator.Position.X, ObjectManipulator.Position.Y, ObjectManipulator.Position.Z)
                StartTextBoxes()
            Case ObjectManipulator.actionType.TranslateOnAxis
                Drawing3DLine = True
                ObjectManipulatorArc = False
                ObjectManipulatorLine = True
                ObjectManipulatorCenterP1 = New Point3D(ObjectManipulator.Position.X, ObjectManipulator.Position.Y, ObjectManipulator.Position.Z)
                StartTextBoxes()
            Case ObjectManipulator.actionType.TranslateOnView
                If IsDragging() = False Then bSnap3D = True
                ObjectManipulatorCenterP1 = New Point3D(ObjectManipulator.Position.X, ObjectManipulator.Position.Y, ObjectManipulator.Position.Z)
                Drawing3DLine = True
                DrawingArc = False
                ObjectManipulatorArc = False
                ObjectManipulatorLine = True
                StartTextBoxes()
            Case ObjectManipulator.actionType.None
                ObjectManipulatorEndTextBoxes()
                EndTextBoxes()
        End Select

    End Sub

    ''' <summary>
    ''' While dragging, the text boxes are closed so typed values cannot conflict with the live
    ''' drag. Errors are reported and execution continues.
    ''' </summary>
    Private Sub OnObjectManipulatorMouseDrag(sender As Object, args As ObjectManipulator.ObjectManipulatorEventArgs)
        On Error GoTo L0
        bObjectManipulatorMouseUp = False
        bObjectManipulatorMouseDown = True
        ObjectManipulatoractionType = args.ActionMode
        bObjectManipulatorDrag = True
        EndTextBoxes()
        Exit Sub
L0:
        ShowErrorMessage(Err.Description, "Sub OnObjectManipulatorMouseDrag", "DraftingViewportLayout.vb")
        Resume Next
    End Sub

    ''' <summary>
    ''' Acts only when TextBoxMaxIndex is 0. It then stores the new base transformation and origin,
    ''' clears the drag flag and reopens the text boxes for the next numeric step.
    ''' </summary>
    Private Sub OnObjectManipulatorMouseUp(sender As Object, args As ObjectManipulator.ObjectManipulatorEventArgs)
        If ToolbarButtonPressed <> 0 Or ViewCubeIconPressed <> 0 Then
            Exit Sub
        End If
        If TextBoxMaxIndex = 0 Then
            SetObjectManipulatorOriginPosition()
            bObjectManipulatorMouseUp = True
            bObjectManipulatorMouseDown = False
            ObjectManipulatoractionType = args.ActionMode
            Select Case args.ActionMode
                Case ObjectManipulator.actionType.Rotate
                Case ObjectManipulator.actionType.TranslateOnAxis
                Case ObjectManipulator.actionType.TranslateOnView
                Case ObjectManipulator.actionType.None
            End Select
            bObjectManipulatorDrag = False
            StartTextBoxes()
        End If

    End Sub

    Private Sub OnObjectManipulatorMouseOver(sender As Object, args As ObjectManipulator.ObjectManipulatorEventArgs)
        On Error GoTo L1
        Dim bDisabled As Boolean = True
        Exit Sub
L1:
        ShowErrorMessage(Err.Description, "Sub OnObjectManipulatorMouseOver", "DraftingViewportLayout.vb")
        Resume Next
    End Sub


    ''' <summary>
    ''' Flags, the stored transformation, action type and axis are cleared before
    ''' ObjectManipulator.Cancel, so no handler sees a stale mode afterwards.
    ''' </summary>
    Public Sub CancelObjectManipulator()
        On Error GoTo L0
        bObjectManipulatorMouseUp = False
        bObjectManipulatorMouseDown = False
        ObjectManipulator.Transformation = Nothing
        ObjectManipulator.InitialTransformation = Nothing
        ObjectManipulatorTransformation = Nothing
        ObjectManipulatoractionType = ObjectManipulator.actionType.None
        ObjectManipulatoractionAxis = Nothing

        ObjectManipulator.Cancel()
        SetFocusToMe()
        Exit Sub
L0:
        ShowErrorMessage(Err.Description, "Sub CancelObjectManipulator", "DraftingViewportLayout.vb")
        Resume Next
    End Sub

    ''' <summary>
    ''' Sets the gizmo's size, lighting and coordinate-system style, then calls
    ''' CancelObjectManipulator, which also clears the mouse flags and axis.
    ''' </summary>
    Public Sub InitObjectManipulator()
        On Error GoTo L0
        ObjectManipulator.Cancel()
        ObjectManipulator.Size = magnetRange
        ObjectManipulator.Lighting = True
        ObjectManipulator.StyleMode = originSymbolStyleType.CoordinateSystem
        ObjectManipulator.InitialTransformation = Nothing
        ObjectManipulator.Transformation = Nothing
        ObjectManipulatorTransformation = Nothing
        ObjectManipulatoractionType = ObjectManipulator.actionType.None
        CancelObjectManipulator()
        Exit Sub
L0:
        ShowErrorMessage(Err.Description, "Sub InitObjectManipulator", "DraftingViewportLayout.vb")
        Resume Next
    End Sub

    ''' <summary>
    ''' Orients and shows the gizmo only when CommandObjectManipulator is set. In every case it then
    ''' stores the position and origin, redraws and returns True. It returns False early only when
    ''' face data is missing or degenerate.
    ''' </summary>
    Public Function ObjectManipulate() As Boolean
        On Error GoTo L0
        Dim bAdded As Boolean = False
        Dim ManipulatorTransf As Transformation
        Dim tmpV As Point3D()
        Dim Pmin As Point3D = Nothing
        Dim Pmax As Point3D = Nothing
        Dim PminX As Double
        Dim PmaxX As Double
        Dim PminY As Double
        If CommandObjectManipulator = True Then
            SetFocusToMe()
            ' Any other running action or pick-selection command is cancelled first, so the gizmo
            ' does not compete with it for mouse input.
            If ActionMode <> actionType.None Or Me.CommandSelectByPick = True Or Me.CommandSelectEdgeOrFace = True Then CancelObjectManipulator() : DisableSelection() : ActionMode = devDept.Eyeshot.actionType.None
            ManipulatorTransf = Nothing
            If Me.CommandSelectFace Then
                If FaceV.Count = 0 Then
                    ObjectManipulate = False
                    Exit Function
                End If
                ' The face plane comes from the first three vertices of the first stored face. It
                ' is accepted only if those points span a valid plane, and the gizmo is then
                ' rotated about Y by the negative tilt from XY.
                tmpV = FaceV.Item(0)
                Dim pl As Entities.LinearPath = New Entities.LinearPath(tmpV)

                If tmpV.Length < 3 Then
                    ObjectManipulate = False
                    Exit Function
                End If

                ObjectManipulatePlane = New Plane
                ObjectManipulatePlane.CreateFromPoints(tmpV(0), tmpV(1), tmpV(2))
                If ObjectManipulatePlane.IsValid Then
                    ManipulatorTransf = New Rotation(-ObjectManipulatePlane.Equation.AngleFromXY, Vector3D.AxisY)
                Else
                    ObjectManipulate = False
                    Exit Function
                End If
            ElseIf Command3DMirror Then
                ' For mirroring, the gizmo sits at the minimum corner of the selection box. The
                ' selection is cleared after the box is measured.
                GetSelectedEntitiesIndexes()
                GetSelectedEntitiesBox(Pmin, Pmax, PminX, PmaxX, PminY)
                Entities.ClearSelection()
                mPlane = New Plane
                ' The three points lie at Pmin.Z with offsets of 100 in Y and X, so the plane is
                ' parallel to world XY. Its origin is then moved to Pmin.
                mPlane.CreateFromPoints(New Point3D(Pmin.X, Pmin.Y + 100, Pmin.Z), New Point3D(Pmin.X, Pmin.Y, Pmin.Z), New Point3D(Pmin.X + 100, Pmin.Y, Pmin.Z))
                mPlane.Origin = Pmin
                ManipulatorTransf = New Transformation
                ManipulatorTransf = GetVectorTransformation(New Point3D(Pmin.X, Pmin.Y, Pmin.Z), New Point3D(Pmin.X + 100, Pmin.Y, Pmin.Z))
            ElseIf Me.CommandSelectNewSketch = True And OptionNewSketchWithObjectManipulator Then
                ManipulatorTransf = New Transformation
                ' A new sketch takes its orientation from the UCS point 1 to point 2 direction and
                ' sits at UCS point 1.
                ManipulatorTransf = GetVectorTransformation(New Point3D(Me.UCS_X1, Me.UCS_Y1, Me.UCS_Z1), New Point3D(Me.UCS_X2, Me.UCS_Y2, Me.UCS_Z2))
            End If

            If Command3DMirror Then
                Me.ObjectManipulator.Enable(ManipulatorTransf, bAdded)
                Me.ObjectManipulator.Position = Pmin
            ElseIf Me.CommandSelectNewSketch = True And OptionNewSketchWithObjectManipulator Then
                Me.ObjectManipulator.Enable(ManipulatorTransf, bAdded)
                Me.ObjectManipulator.Position = New Point3D(Me.UCS_X1, Me.UCS_Y1, Me.UCS_Z1)
            Else
                If Me.CommandManipulatePlane = True Then

                    Me.DrawUCSAxes()
                    bAdded = False
                    ManipulatorTransf = New Transformation
                    ' Maps world XY onto the current drawing plane.
                    ManipulatorTransf.Rotation(Geometry.Plane.XY, mPlane)
                    ' A negative sign flips the gizmo 180 degrees about a local axis. For example,
                    ' U_Sign = -1 turns about Y, which reverses local X and Z, and V_Sign = -1
                    ' turns about X, which reverses Y and Z.
                    If U_Sign = -1 Then
                        Dim TransfU As New Transformation
                        TransfU.Rotation(oMath.DegreesToRadians(180), Vector3D.AxisY)
                        ManipulatorTransf = ManipulatorTransf * TransfU
                    End If
                    If V_Sign = -1 Then
                        Dim TransfV As New Transformation
                        TransfV.Rotation(oMath.DegreesToRadians(180), Vector3D.AxisX)
                        ManipulatorTransf = ManipulatorTransf * TransfV
                    End If
                    Me.ObjectManipulator.Enable(ManipulatorTransf, bAdded)
                    ObjectManipulatorTransformation = Me.ObjectManipulator.Transformation
                Else


                    ' When no special command applies, the gizmo is enabled with bAdded True.
                    bAdded = True
                    Me.ObjectManipulator.Enable(ManipulatorTransf, bAdded)
                    ' For sections, the position from that first enable is kept. The gizmo is then
                    ' reset, the selection cleared and the gizmo re-enabled with False at the
                    ' saved position.
                    If CommandSection = True Then
                        Dim Pos As Point3D = Me.ObjectManipulator.Position.Clone
                        InitObjectManipulator()
                        Entities.ClearSelection()
                        Me.ObjectManipulator.Enable(ManipulatorTransf, False)
                        Me.ObjectManipulator.Position = Pos
                    End If


                End If
            End If

        End If
        'start the positioning of the Origin
        ObjectManipulatorPosition = Me.ObjectManipulator.Position.Clone
        ' Later moves are measured from this recorded base transformation and origin.
        SetObjectManipulatorOriginPosition()
        Me.Invalidate()
        ObjectManipulate = True
        Exit Function
L0:
        ShowErrorMessage(Err.Description, "Function ObjectManipulate", "DraftingViewportLayout.vb")
        Resume Next
    End Function

    ''' <summary>
    ''' Must run after each enable or completed drag so that the base transformation and origin
    ''' match what is on screen.
    ''' </summary>
    Private Sub SetObjectManipulatorOriginPosition()

        ObjectManipulatorTransformationBase = Me.ObjectManipulator.Transformation
        ObjectManipulatorOriginPosition = GetCurrentObjectManipulatorPosition()
        SetFocusToMe()
    End Sub

    Private Function GetCurrentObjectManipulatorPosition() As Point3D
        Dim sx As Double
        Dim sy As Double
        Dim sz As Double
        Dim ux As Double
        Dim uy As Double
        Dim uz As Double

        ' The returned point is built from the last three outputs of
        ' DecomposeObjectManipulatorMatrix.
        DecomposeObjectManipulatorMatrix(Me.ObjectManipulator.Transformation, ux, uy, uz, sx, sy, sz)
        Return New Point3D(sx, sy, sz)
    End Function

    ' returns null if no or more than one entity is selected
    Private Function GetSelectedEntity(ByRef countSelected As Integer) As Entities.Entity
        ' Inside an open block reference, the block's own entities are searched instead of the
        ' model's. countSelected receives the number of selected entities, and the last selected
        ' one in list order is returned. For example, with two selected the count is 2 and the
        ' later entity comes back, so callers check the count for uniqueness.
        On Error GoTo L0

        Dim entityList As IList(Of Entities.Entity) = Me.Entities

        Dim br As BlockReference = Me.Entities.CurrentBlockReference

        If br IsNot Nothing Then

            Dim blk As Block = Me.Blocks(br.BlockName)

            entityList = blk.Entities

        End If

        countSelected = 0
        Dim selectedEntity As Entities.Entity = Nothing

        For Each ent In entityList

            If ent.Selected Then

                countSelected = countSelected + 1

                selectedEntity = ent

            End If

        Next

        GetSelectedEntity = selectedEntity
        Exit Function
L0:
        ShowErrorMessage(Err.Description, "Function GetSelectedEntity", "DraftingViewportLayout.vb")
        Resume Next
    End Function

    ''' <summary>
    ''' Returns the CustomData string shared by the selected entities on the current layer, or an
    ''' empty string when they differ. For example, with A, A, B the third entity compares A with B,
    ''' clears the result and stops. Entities without CustomData keep the previous value, so they do
    ''' not break a match.
    ''' </summary>
    Public Function GetSelectedEntityData() As String
        On Error GoTo L0
        Dim EntityData As String = ""
        Dim EntityDataBak As String = ""
        Dim Layer As String = ""

        For Each ent In Me.Entities
            Layer = GetLayerName(ent)
            If Layer = m_CurrentLayer Then

                If ent.Selected Then
                    If EntityData <> "" Then
                        EntityDataBak = EntityData
                    End If
                    If (TypeOf ent.EntityData Is CustomData) Then
                        Dim CustomData As CustomData = DirectCast(ent.EntityData, CustomData)
                        If CustomData.Data <> "" Then EntityData = CustomData.Data
                    End If
                    If EntityDataBak <> "" Then
                        If EntityDataBak <> EntityData Then
                            EntityData = ""
                            Exit For
                        End If
                    End If
                End If
            End If
        Next
        GetSelectedEntityData = EntityData
        Exit Function
L0:
        ShowErrorMessage(Err.Description, "Function GetSelectedEntityData", "DraftingViewportLayout.vb")
        Resume Next
    End Function

    ''' <summary>
    ''' Writes the right-trimmed text as new CustomData to each selected entity on the current
    ''' layer. Undo is pushed once, before the first change.
    ''' </summary>
    Public Function SetData(ByVal sNewData As String) As Boolean
        On Error GoTo L1
        Dim bFound As Boolean
L0:
        Dim Layer As String
        For Each ent In Me.Entities
            Layer = GetLayerName(ent)
            If Layer = m_CurrentLayer Then
                If ent.Selected Then
                    If bFound = False Then
                        PushUndo()
                    End If
                    Dim CustomData As CustomData = New CustomData(RTrim(sNewData))
                    ent.EntityData = CustomData
                    bFound = True
                    bIsChanged = True
                    ' Deselecting marks the entity as done. The loop then restarts from the
                    ' beginning, and it ends once no selected entity remains on the layer.
                    ent.Selected = False
                    GoTo L0
                End If
            End If
        Next
        ' PushLast is called and CommandData is cleared only if something changed. The return
        ' value tells whether any entity was updated.
        If bFound = True Then
            PushLast()
            CommandData = False
        End If
        SetData = bFound

        Exit Function
L1:
        ShowErrorMessage(Err.Description, "Function SetData", "DraftingViewportLayout.vb")
        Resume Next
    End Function


#End Region
End Class
End Namespace
