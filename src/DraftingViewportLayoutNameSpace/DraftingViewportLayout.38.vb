' Gathers geometry from selected entities, computes simple 2D points, reports which drawing and
' editing command flags are set, and resets the viewport to its idle state. Most of the class
' state is a large set of Boolean command flags plus working collections such as Points2D, points
' and ItemsToDelete. ClearAll is the central reset: it finishes pending work through ApplySection,
' EraseItemsToDelete and ClearPoints before it clears the flags, then restores a selection mode
' and the cursor. Most methods trap errors with On Error GoTo L0, report them through
' ShowErrorMessage and then Resume Next, so execution continues with the statement after the
' failing one.
Imports devDept.Eyeshot
Imports devDept.Eyeshot.Entities
Imports devDept.Geometry
Imports devDept.Graphics
Imports System.Drawing.Drawing2D
Imports System.Drawing.Imaging
Imports System.Math
Imports System.Drawing
Imports System.Windows.Forms

Imports Microsoft.VisualBasic
Imports System.ComponentModel
Imports Microsoft.VisualBasic.Compatibility
Imports devDept.Data
Imports System.Runtime.InteropServices
Imports System.Timers
Namespace DraftingViewportLayoutNameSpace
Partial Friend Class DraftingViewportLayout
    Inherits ViewportLayout

    ''' <summary>
    ''' Fills Points2D with copies of the vertices of every selected entity on the current layer and
    ''' returns how many points it collected. A Line adds its start and end points, and a LinearPath
    ''' adds every vertex in order. A Circle or Ellipse adds sampled points along its outline,
    ''' followed by the first sample again.
    ''' </summary>
    Private Function GetSelectedPoints() As Long

        On Error GoTo L0

        Dim P3D As Point3D
        Dim P3D1 As Point3D
        Dim LST As New List(Of Point3D)
        ' Cleared first so the returned count covers only the entities seen in this call.
        Points2D.Clear()

        Dim Line As Entities.Line

        For i As Integer = 0 To Entities.Count - 1

            Dim En As Entity = Entities(i)
            Dim LName As String = GetLayerName(En)
            ' Both conditions must hold, so a selected entity on another layer is ignored. Entity
            ' types other than the four handled below add nothing.
            If En.Selected And LName = ModGeneral.m_CurrentLayer Then
                If TypeOf En Is Line Then
                    ' New Point3D objects receive the coordinates one by one, so the entries in
                    ' Points2D are separate objects from the entity's own points.
                    P3D = New Point3D
                    P3D1 = New Point3D
                    Line = DirectCast(En, Line)

                    P3D.X = Line.StartPoint.X
                    P3D.Y = Line.StartPoint.Y
                    P3D.Z = Line.StartPoint.Z
                    Points2D.Add(P3D)

                    P3D1.X = Line.EndPoint.X
                    P3D1.Y = Line.EndPoint.Y
                    P3D1.Z = Line.EndPoint.Z
                    Points2D.Add(P3D1)

                ElseIf TypeOf En Is LinearPath Then
                    Dim PL As LinearPath = DirectCast(En, LinearPath)
                    Dim n As Integer = PL.Vertices.Count
                    ' The loop counts from 1, so the vertex index is ii - 1. An empty path adds
                    ' nothing.
                    For ii As Integer = 1 To n
                        P3D = New Point3D
                        P3D.X = PL.Vertices(ii - 1).X
                        P3D.Y = PL.Vertices(ii - 1).Y
                        P3D.Z = PL.Vertices(ii - 1).Z
                        Points2D.Add(P3D)
                    Next
                ElseIf TypeOf En Is Circle Then
                    Dim CIR As Circle = DirectCast(En, Circle)
                    Dim Centr As Point3D = CIR.Center
                    Dim Rad As Double = CIR.Radius
                    ' The sampling step is one fiftieth of the radius, so the number of samples
                    ' stays about 100π ≈ 314 whatever the size. For example, radius 10 gives a
                    ' step of 0.2 over a circumference of about 62.8.
                    Dim P() As Point3D = CIR.GetPointsByLength(CIR.Radius / 50)
                    If P.Count > 0 Then
                        Dim n As Integer = P.Count
                        For iii As Integer = 1 To n
                            P3D = New Point3D
                            P3D.X = P(iii - 1).X
                            P3D.Y = P(iii - 1).Y
                            P3D.Z = P(iii - 1).Z
                            Points2D.Add(P3D)
                        Next
                        ' Repeating the first sample closes the loop, so the point sequence ends
                        ' where it started.
                        P3D = New Point3D
                        P3D.X = P(0).X
                        P3D.Y = P(0).Y
                        P3D.Z = P(0).Z
                        Points2D.Add(P3D)
                    End If
                ElseIf TypeOf En Is Ellipse Then
                    Dim ELL As Ellipse = DirectCast(En, Ellipse)
                    Dim Centr As Point3D = ELL.Center
                    Dim RadX As Double = ELL.RadiusX
                    Dim RadY As Double = ELL.RadiusY
                    ' The step is taken from RadiusX only. For example, RadiusX 20 gives a step of
                    ' 0.4 whatever RadiusY is.
                    Dim P() As Point3D = ELL.GetPointsByLength(ELL.RadiusX / 50)
                    If P.Count > 0 Then
                        Dim n As Integer = P.Count
                        For iii As Integer = 1 To n
                            P3D = New Point3D
                            P3D.X = P(iii - 1).X
                            P3D.Y = P(iii - 1).Y
                            P3D.Z = P(iii - 1).Z
                            Points2D.Add(P3D)
                        Next
                        P3D = New Point3D
                        P3D.X = P(0).X
                        P3D.Y = P(0).Y
                        P3D.Z = P(0).Z
                        Points2D.Add(P3D)
                    End If
                End If
            End If
        Next
        GetSelectedPoints = Points2D.Count
        Exit Function
L0:
        ShowErrorMessage(Err.Description, "Function GetSelectedPoints", "DraftingViewportLayout.vb")
        ' After the message, execution resumes at the next statement, so the loop can carry on and
        ' the function still returns a count.
        Resume Next

    End Function

    ''' <summary>
    ''' Averages only X and Y and builds the result with the two-argument constructor, so the Z
    ''' values of the inputs play no part. For example, (0,0) and (4,2) give (2,1).
    ''' </summary>
    Public Function LineMidpoint(ByVal A As Point3D, ByVal B As Point3D) As Point3D

        On Error GoTo L0

        Dim P3Dk As New Point3D((A.X + B.X) / 2, (A.Y + B.Y) / 2)
        LineMidpoint = P3Dk
        Exit Function
L0:
        ShowErrorMessage(Err.Description, "Function LineMidpoint", "DraftingViewportLayout.vb")
        Resume Next
    End Function
    ''' <summary>
    ''' Intersects the infinite lines through A-B and C-D in the XY plane. No check is made that the
    ''' point lies on either segment. For example, A(0,0) B(2,2) C(0,2) D(2,0) give xm1=2, xm2=2,
    ''' ym1=-2, ym2=2, then m=8/8=1 and g=1, so the result is (1,1).
    ''' </summary>
    Public Function GetIntersectionPoint(ByVal A As Point3D, ByVal B As Point3D, ByVal C As Point3D, ByVal D As Point3D) As Point3D

        On Error GoTo L0
        Dim xm1 As Double = B.Y - A.Y
        Dim xm2 As Double = B.X - A.X
        Dim ym1 As Double = D.Y - C.Y
        Dim ym2 As Double = D.X - C.X

        ' When the lines share an endpoint, a copy of that point is returned directly and the
        ' formula is skipped.
        If A = C Then Return C.Clone()
        If B = C Then Return C.Clone()
        If A = D Then Return D.Clone()
        If B = D Then Return D.Clone()

        ' The first test rules out parallel lines, whose slopes are equal. The second rules out a
        ' vertical A-B, which would divide by zero at the next step. A vertical C-D still works:
        ' ym2=0 makes m reduce to C.X. In the excluded cases execution reaches Exit Function and
        ' no point is assigned.
        If xm1 * ym2 <> ym1 * xm2 And xm2 <> 0 Then
            Dim P As New Point3D
            ' This is the x where A.Y + (xm1/xm2)(x-A.X) equals C.Y + (ym1/ym2)(x-C.X), with both
            ' sides multiplied by xm2*ym2.
            Dim m As Double = (C.Y - A.Y) * xm2 * ym2 + xm1 * ym2 * A.X - ym1 * xm2 * C.X
            m = m / (xm1 * ym2 - ym1 * xm2)
            ' The y value comes from putting x into the equation of line A-B.
            Dim g As Double = A.Y + (xm1 / xm2) * (m - A.X)
            P = New Point3D(m, g)
            Return P
        End If
        Exit Function
L0:
        ShowErrorMessage(Err.Description, "Function GetIntersectionPoint", "DraftingViewportLayout.vb")
        Resume Next

    End Function

    ''' <summary>
    ''' Clears the selection first and then runs the full reset in ClearAll.
    ''' </summary>
    Public Sub ClearAllSelection()

        On Error GoTo L0

        Me.Entities.ClearSelection()
        ClearAll()
        Exit Sub
L0:
        ShowErrorMessage(Err.Description, "Sub ClearAllSelection", "DraftingViewportLayout.vb")
        Resume Next

    End Sub
    ''' <summary>
    ''' ItemsToDelete holds entity indexes in slots 1 to UBound; slot 0 is never read. Walking from
    ''' the last slot down means that, when the stored indexes ascend, each removal leaves the
    ''' indexes still to process pointing at the same entities.
    ''' </summary>
    Public Sub EraseItemsToDelete()

        ' With Resume Next, a removal that fails is skipped silently and the loop moves on.
        On Error Resume Next

        If ItemsToDelete Is Nothing Then Exit Sub
        Dim iidxs As Long
        For iidxs = UBound(ItemsToDelete) To 1 Step -1
            Me.Entities.Remove(Me.Entities(ItemsToDelete(iidxs)))
        Next
        ' Setting the array to Nothing makes a second call return at once.
        ItemsToDelete = Nothing

    End Sub
    ''' <summary>
    ''' Sets all six alignment bounds back to zero.
    ''' </summary>
    Public Sub ClearAlign()

        On Error GoTo L0

        AlignXmin = 0
        AlignYmin = 0
        AlignZmin = 0
        AlignXmax = 0
        AlignYmax = 0
        AlignZmax = 0
        Exit Sub
L0:
        ShowErrorMessage(Err.Description, "Sub ClearAlign", "DraftingViewportLayout.vb")
        Resume Next

    End Sub

    Public Function IsTransforming2dEntity() As Boolean
        'returns TRUE if one of the 2D transformation commands is active

        On Error GoTo L0
        ' True when any one of the five 2D transformation flags is set.
        If CommandMirror Or CommandMove Or CommandRotate Or CommandCopy Or CommandScale Then
            Return True
        Else : Return False
        End If
L0:
        ShowErrorMessage(Err.Description, "Function IsTransforming2dEntity", "DraftingViewportLayout.vb")
        Resume Next

    End Function
    ''' <summary>
    ''' Nearest-point snapping is reported only while a distance or coordinate command is running.
    ''' </summary>
    Public Function IsSnapNearestEnabled() As Boolean
        If Me.DrawingDistance Or CommandCoordinates Then Return True
        Return False
    End Function

    Public Function IsDrawing2DEntity() As Boolean
        'returns TRUE if one of the commands for drawing an entity is active

        On Error GoTo L0

        ' Every matching branch is empty, so Ret stays True when any listed flag is set. Ret turns
        ' False only when none is set. The list also covers non-drawing modes such as the arrays,
        ' coordinates, distance and picking the UCS origin.
        Dim Ret As Boolean = True
        If DrawingPoints Then
        ElseIf drawingImportPoint Then
        ElseIf drawingExportPoint Then
        ElseIf CommandSelectUCSOrigin Then
        ElseIf DrawingLine Then
        ElseIf Drawing3DLine Then
        ElseIf DrawingDistance Then
        ElseIf CommandRectArray Then
        ElseIf DrawingRectangle Then
        ElseIf DrawingEllipse Then
        ElseIf DrawingEllipticalArc Then
        ElseIf DrawingCircle Then
        ElseIf CommandPolarArray Then
        ElseIf DrawingArc Then
        ElseIf DrawingArcStartEndRadius Then
        ElseIf DrawingPolyLine Then
        ElseIf DrawingCurve Then
        ElseIf CommandCoordinates Then
        ElseIf CommandRevolveLine Then
        ElseIf CommandText Then
        Else : Ret = False
        End If
        Return Ret
L0:
        ShowErrorMessage(Err.Description, "Function IsDrawing2DEntity", "DraftingViewportLayout.vb")
        Resume Next

    End Function
    '------------------------------------------
    'Clear points collected during drawing
    '------------------------------------------------------
    Private Sub ClearPoints()

        On Error GoTo L0

        ' Only the drawing point list is cleared here; ClearAll clears Points2D separately.
        points.Clear()
        Exit Sub
L0:
        ShowErrorMessage(Err.Description, "Sub ClearPoints", "DraftingViewportLayout.vb")
        Resume Next

    End Sub
    '-------------------------------
    'Apply volume Section 
    '-------------------------------------------------------
    Private Sub ApplySection()

        ' Any failing step is skipped silently, so the later steps still run.
        On Error Resume Next

        ' The flag is cleared at the start, so later calls do nothing until the command is started
        ' again. ClearAll does not clear CommandSection itself and relies on this method to do it.
        If CommandSection Then
            CommandSection = False
            If SectionSolidIndex <> -1 Then
                Me.Entities(SectionSolidIndex).Selectable = False
                Me.Entities(SectionSolidIndex).Selected = False
                Dim c As Color = Me.Entities(SectionSolidIndex).Color
                ' Only the alpha channel changes, to m_TransparentA; the solid's red, green and
                ' blue values are kept.
                Dim Col As Color = Color.FromArgb(ModGeneral.m_TransparentA, c.R, c.G, c.B)
                Me.Entities(SectionSolidIndex).Color = Col
            End If


            If SectionSolid IsNot Nothing Then
                ' Working on a clone leaves SectionPlane unchanged when the transformation is
                ' applied.
                Dim Pla As Plane = SectionPlane.Clone
                If ObjectManipulator.Transformation IsNot Nothing Then
                    ' When the manipulator holds a transformation, the cloned plane is moved by
                    ' ObjectManipulatorTransformation10 before hidden vertices are saved against
                    ' it.
                    Pla.TransformBy(ObjectManipulatorTransformation10)
                End If
                SaveHiddenEntitiesVertices(SectionSolid, Pla)
            End If
            LastTransformation = Nothing

        End If

    End Sub
    ''' <summary>
    ''' Returns the viewport to its idle state. It first finishes pending work, then clears every
    ''' command flag, option and working collection, and then restores a selection mode, the focus
    ''' and the cursor. Errors are skipped silently.
    ''' </summary>
    Public Sub ClearAll()

        On Error Resume Next

        ' If a toolbar press is pending and ResumeTextBoxes returns True, the action mode becomes
        ' None and the jump to L0 skips the whole reset. Only the cursor is updated, and all
        ' command flags stay as they were.
        If ToolbarButtonPressed Then
            ToolbarButtonPressed = 0
            If ResumeTextBoxes() Then
                MyBase.ActionMode = actionType.None
                GoTo L0
            End If
        ElseIf ViewCubeIconPressed Then
            ViewCubeIconPressed = 0
        End If

        ' Cleans up the extrude-face preview. The grid plane goes back to its backup, only the
        ' temporary entities are selected and deleted, and then their references are released.
        If ExtrudefaceLinearPath IsNot Nothing Then
            If mBakPlane IsNot Nothing Then
                mPlane = mBakPlane
                SetGridPlane(mPlane)
            End If
            Me.Entities.ClearSelection()
            ' The temporary entity array is used from slot 1; slot 0 is skipped.
            For i As Integer = 1 To UBound(ExtrudefaceLinearPathEnt)
                ExtrudefaceLinearPathEnt(i).Selected = True
            Next
            DeleteSelectedEntities()
            ObjectManipulateSolid = Nothing
            ExtrudefaceLinearPathEnt = Nothing
            ExtrudefaceLinearPath = Nothing
            mBakPlane = Nothing
        End If

        ' These run before the flags below are reset. ApplySection finishes a pending section, and
        ' EraseItemsToDelete performs the deferred removals.
        ApplySection()
        DeHighlightSelectable()

        EraseItemsToDelete()

        ClearPoints()

        selEntity = Nothing
        selEntityIndex = -1

        SingleSnapPoint = Nothing

        DrawingArc = False
        DrawingArcStartEndRadius = False
        DrawingCircle = False
        DrawingCurve = False
        DrawingEllipse = False
        DrawingEllipticalArc = False
        bSnap3D = False
        DrawingLine = False
        Drawing3DLine = False
        DrawingRectangle = False
        drawingLinearDim = False
        DrawingPoints = False
        drawingImportPoint = False
        drawingExportPoint = False
        DrawingPolyLine = False
        drawingRadialDim = False
        drawingAlignedDim = False

        ' Checked before the two flags are reset, so an active line or arc manipulator is
        ' cancelled.
        If ObjectManipulatorLine Or ObjectManipulatorArc Then CancelObjectManipulator()
        ObjectManipulatorLine = False
        ObjectManipulatorArc = False

        CommandSolidsToSurface = False
        Command3DMirror = False
        CommandDelete = False
        CommandHide = False
        ' Runs while CommandTrim is still set, before the next line clears it.
        KillTrimVisualEffect()
        CommandTrim = False
        CommandSplit = False
        CommandFillet = False
        CommandExtend = False
        CommandArcFillet = False
        prevArcFilletRadius = 0
        CommandChamfer = False
        prevChamferDist = 0
        CommandOffset = False
        CommandMirror = False
        CommandRevolveLine = False
        CommandMove = False
        CommandCopy = False
        CommandRotate = False
        CommandScale = False
        CommandRectArray = False
        CommandPolarArray = False
        PolarArrayRadius = 0
        ArrayAngle = 0
        ArrayCnt = 0
        CommandExtrudeSolid = False
        CommandExtrudeSurface = False
        CommandSurfacePatch = False
        CommandRevolveSolid = False
        CommandRevolveSurface = False
        RevolveStartAngle = 0
        ' Double.MinValue is a value no real angle equals, whereas the other stored revolve values
        ' are set to 0. The increment goes back to a full 360 degrees.
        OldRevolveStartAngle = Double.MinValue
        RevolveIncrement = 360
        CommandCoordinates = False
        DrawingDistance = False
        CommandLength = False
        Label1.Visible = False
        Label1.Text = ""
        CommandArea = False
        CommandVolume = False
        CommandMass = False
        CommandDiameter = False
        CommandAngle = False
        CommandInfo = False
        CommandSelectEdge = False
        CommandSelectEdgeOrFace = False
        CommandFillet3D = False
        CommandChamfer3D = False
        CommandProjectEntities = False
        CommandProjectFace = False
        CommandSectionByPlane = False
        CommandSplitbyPlane = False
        CommandPickPoint = False

        ' Runs before CommandSplitFace and CommandSelectFace are cleared below, because both are
        ' read here. The selected entities are deleted unless a face split was in progress.
        If CommandSelectFace Then
            If OptionExtrudeface And CommandObjectManipulator Then
                CancelObjectManipulator()
                CommandObjectManipulator = False
                FaceV.Clear()
            End If
            If Not CommandSplitFace Then DeleteSelectedEntities()
        End If

        ' The face lists are cleared whatever the branch above did.
        FaceV.Clear()
        SelectedFaceV.Clear()

        CommandSplitFace = False
        CommandDeleteFace = False
        CommandSelectFace = False
        bObjectManipulatorMouseUp = False
        bObjectManipulatorMouseDown = False

        ' Cancels a manipulator that is still active even when the face-selection branch did not.
        If CommandObjectManipulator Then
            CancelObjectManipulator()
            CommandObjectManipulator = False
        End If

        CommandSelectNewSketch = False
        ' This command state is a number rather than a Boolean. Only the value 2 deletes the
        ' selected entities before the state goes back to 0.
        If CommandSelectNewOffsetAngleSketch = 2 Then DeleteSelectedEntities()
        CommandSelectNewOffsetAngleSketch = 0
        CommandRemoveHoles = False
        CommandRemoveAllHoles = False
        CommandObjectManipulator = False
        CommandDuplicate = False
        CommandData = False
        CommandSpread = False
        CommandUnion = False
        CommandSubtract = False
        CommandIntersect = False
        CommandMoveByMouse = False
        OptionExtrudeface = False
        ControlIsPressed = False
        CommandExplode = False
        CommandPedit = False
        CommandSelectUCSOrigin = False
        CommandManipulatePlane = False
        CommandDeleteTriangles = False
        CommandMoveRotateOrigin = False
        CommandText = False
        OptionRemoveMaterial = False
        OptionUseRemoveMaterial = False
        Command2DAlign = ""

        ' CommandSelectEdgeOrFace was already cleared above, so this mainly depends on the action
        ' mode and CommandSelectByPick. Outside pick-select mode, one default selection command is
        ' switched back on according to OptionSelectEdgeOrFaceON. Otherwise the action mode
        ' becomes None.
        If MyBase.ActionMode <> actionType.SelectVisibleByPick And _
            Not CommandSelectByPick And Not CommandSelectEdgeOrFace Then
            If OptionSelectEdgeOrFaceON Then
                CommandSelectEdgeOrFace = True
            Else : CommandSelectByPick = True
            End If
        Else
            MyBase.ActionMode = actionType.None
        End If

        ItemsToDelete = Nothing
        RevolveLine = Nothing
        OldExtrudeZ = 0
        OldTaperAngle = 0
        OldExtrudeSurfDist = 0
        OldRevolveSlices = 0

        Points2D.Clear()
        ' These become one-slot arrays (index 0 only) rather than Nothing, so UBound on them
        ' returns 0 instead of raising an error.
        OffsetEntities = New Entities.Entity(0) {}
        ExtendEntities = New Entities.Entity(0) {}
        ExtendEntitiesIndex = New Integer(0) {}
        EndTextBoxes()
        ImportFile = ""
        ImportFilterIndex = 0
        ExportFile = ""
        ExportFilterIndex = 0
        DialogId = 0
        TrimLineSeg = Nothing
        TrimLineColor = Nothing
        SplitLineSeg = Nothing
        SplitLineColor = Nothing
        SplitFirstEntity = Nothing
        SplitSecondEntity = Nothing
        SplitPoint = Nothing

        EdgeLines.Clear()
        EdgeArc.Clear()
        FaceLines.Clear()
        NearsetFaceLines.Clear()
        EdgeLineCnt = 0
        FaceLineCnt = 0

        HolesSnapPoints = Nothing
        Entity3DIndexUnderCursor = -1

        AltKeyPressed = False
        ' With nothing selected, edge-or-face selection is set up again; otherwise selection is
        ' disabled.
        If SelectedNumber() = 0 Then
            SetSelectEdgeOrFace()
        Else : DisableSelection()
        End If
        SetMouseCursor()
        KeepOriginal = False
        AngleArc = Nothing
        SetFocusToMe()
        iNearCnt = 0
        bDontDoTangent = False
        bDrag = False
        bObjectManipulatorDrag = False
        Dialog_ArcFilletRadius = False
        Dialog_ChamferDist = False
        Dialog_FaceFilletRadius = False
        Dialog_EdgeFilletRadius = False
        Dialog_FaceChamferDist = False
        Dialog_EdgeChamferDist = False
        Dialog_SetData = False
        DistanceLines = Nothing
        CoordinatePoint = Nothing
        CommandViewFace = False
        ObjectManipulatorCenterP1 = Nothing
        Label2.Visible = False
        ' The import counter starts again at 1, not 0.
        ImportTimes = 1
        CommandAssembly1 = False
        CommandAssembly2 = False
        CommandGetDatum = False
        ' The assembly planes and axis lines use slots 1 and 2.
        AssemblePlane(1) = Nothing
        AssemblePlane(2) = Nothing
        AssembleEntity = Nothing
        AxisLines(1) = Nothing
        AxisLines(2) = Nothing
        DatumPlane = Nothing
        DatumAxisines = Nothing
        Me.OriginSymbol.Visible = False

        ' While a 2D drawing mode is still reported as on, the cursor goes back to default and the
        ' tooltip is emptied.
        If IsDrawing2DON() Then
            Me.Cursor = Cursors.Default
            tip.SetToolTip(Me, "")
        End If

        SelectSelectedEntitiesIndexes(False)

' Both the normal path and the toolbar shortcut end here, so the cursor is always reset.
L0:
        SetMouseCursor()

    End Sub
    ''' <summary>
    ''' Checks the command flags one by one and returns True at the first one that is set.
    ''' CommandSection and CommandSelectByPick are not checked. CommandSelectEdgeOrFace is checked,
    ''' so after ClearAll re-enables it, this function returns True.
    ''' </summary>
    Public Function CommandIsActive() As Boolean

        On Error Resume Next

        If DrawingArc Then
            Return True
        End If

        If DrawingArcStartEndRadius Then
            Return True
        End If

        If DrawingCircle Then
            Return True
        End If

        If DrawingCurve Then
            Return True
        End If

        If DrawingEllipse Then
            Return True
        End If

        If DrawingEllipticalArc Then
            Return True
        End If

        If DrawingLine Then
            Return True
        End If

        If Drawing3DLine Then
            Return True
        End If
        If DrawingRectangle Then
            Return True
        End If

        If drawingLinearDim Then
            Return True
        End If

        If DrawingPoints Then
            Return True
        End If

        If drawingImportPoint Then
            Return True
        End If

        If drawingExportPoint Then
            Return True
        End If

        If DrawingPolyLine Then
            Return True
        End If

        If drawingRadialDim Then
            Return True
        End If

        If drawingAlignedDim Then
            Return True
        End If

        If ObjectManipulatorLine Then
            Return True
        End If

        If ObjectManipulatorArc Then
            Return True
        End If

        If CommandSolidsToSurface Then
            Return True
        End If

        If Command3DMirror Then
            Return True
        End If

        If CommandDelete Then
            Return True
        End If

        If CommandHide Then
            Return True
        End If

        If CommandTrim Then
            Return True
        End If

        If CommandSplit Then
            Return True
        End If

        If CommandFillet Then
            Return True
        End If

        If CommandExtend Then
            Return True
        End If

        If CommandArcFillet Then
            Return True
        End If

        If CommandChamfer Then
            Return True
        End If

        If CommandOffset Then
            Return True
        End If

        If CommandMirror Then
            Return True
        End If

        If CommandRevolveLine Then
            Return True
        End If

        If CommandMove Then
            Return True
        End If

        If CommandCopy Then
            Return True
        End If

        If CommandRotate Then
            Return True
        End If

        If CommandScale Then
            Return True
        End If

        If CommandRectArray Then
            Return True
        End If

        If CommandPolarArray Then
            Return True
        End If

        If CommandExtrudeSolid Then
            Return True
        End If

        If CommandExtrudeSurface Then
            Return True
        End If

        If CommandSurfacePatch Then
            Return True
        End If

        If CommandRevolveSolid Then
            Return True
        End If

        If CommandRevolveSurface Then
            Return True
        End If

        If CommandCoordinates Then
            Return True
        End If

        If DrawingDistance Then
            Return True
        End If

        If CommandLength Then
            Return True
        End If

        If CommandArea Then
            Return True
        End If

        If CommandVolume Then
            Return True
        End If

        If CommandMass Then
            Return True
        End If

        If CommandDiameter Then
            Return True
        End If

        If CommandAngle Then
            Return True
        End If

        If CommandInfo Then
            Return True
        End If

        If CommandSelectEdge Then
            Return True
        End If
        If CommandSelectEdgeOrFace Then

            Return True
        End If

        If CommandFillet3D Then
            Return True
        End If

        If CommandChamfer3D Then
            Return True
        End If

        If CommandProjectEntities Then
            Return True
        End If

        If CommandProjectFace Then
            Return True
        End If

        If CommandSectionByPlane Then
            Return True
        End If

        If CommandSplitbyPlane Then
            Return True
        End If

        If CommandPickPoint Then
            Return True
        End If

        If CommandSplitFace Then
            Return True
        End If

        If CommandDeleteFace Then
            Return True
        End If

        If CommandSelectFace Then
            Return True
        End If

        ' This numeric state counts as active for any nonzero value, such as 1 or 2.
        If CommandSelectNewOffsetAngleSketch Then
            Return True
        End If

        If CommandRemoveHoles Then
            Return True
        End If

        If CommandRemoveAllHoles Then
            Return True
        End If

        If CommandObjectManipulator Then
            Return True
        End If

        If CommandDuplicate Then
            Return True
        End If

        If CommandData Then
            Return True
        End If

        If CommandSpread Then
            Return True
        End If

        If CommandUnion Then
            Return True
        End If

        If CommandSubtract Then
            Return True
        End If

        If CommandIntersect Then
            Return True
        End If

        If CommandMoveByMouse Then
            Return True
        End If

        If CommandExplode Then
            Return True
        End If

        If CommandPedit Then
            Return True
        End If

        If CommandSelectUCSOrigin Then
            Return True
        End If

        If CommandManipulatePlane Then
            Return True
        End If

        If CommandDeleteTriangles Then
            Return True
        End If

        If CommandMoveRotateOrigin Then
            Return True
        End If

        If CommandText Then
            Return True
        End If

        If CommandViewFace Then
            Return True
        End If

        If CommandAssembly1 Then
            Return True
        End If

        If CommandAssembly2 Then
            Return True
        End If

        If CommandGetDatum Then
            Return True
        End If

        ' Reached only when no listed flag is set.
        Return False

    End Function
    ''' <summary>
    ''' Restores the default cursor and makes sure it is shown, except during zoom-window, rotate or
    ''' pan, whose navigation cursors are left alone.
    ''' </summary>
    Private Sub SetMouseCursor()

        On Error GoTo L0
        If MyBase.ActionMode <> actionType.ZoomWindow And _
            MyBase.ActionMode <> actionType.Rotate And _
            MyBase.ActionMode <> actionType.Pan Then
            Me.Cursor = Cursors.Default
            Cursor.Show()
        End If
        Exit Sub
L0:
        ShowErrorMessage(Err.Description, "Sub SetMouseCursor", "DraftingViewportLayout.vb")
        Resume Next

    End Sub

End Class
End Namespace
