' Handles selection-driven commands and on-screen numeric entry for an Eyeshot drafting viewport
' derived from ViewportLayout. The constructor wires the object manipulator's mouse events. A
' selection change is routed to whichever command flag is set: it either shows a measurement in
' Label1 or runs an edit wrapped in PushUndo and PushLast. StartTextBoxes decides how many entry
' boxes to show from the active command, the points already picked and DialogID, and SwapTextBoxes
' switches between alternate entry modes by ending and restarting those boxes. Most state lives in
' shared flags, so the order in which points, DialogID and command flags are set before these
' calls decides which branch runs.
Imports System.Windows.Forms
Imports devDept.Eyeshot
Imports devDept.Eyeshot.Entities
Imports devDept.Geometry
Imports devDept.Graphics
Imports System.Math
Imports System.Drawing
Imports devDept.Eyeshot.Translators
Imports System.Drawing.Drawing2D
Imports System.Drawing.Imaging
Imports devDept.Eyeshot.Toolbox

Namespace DraftingViewportLayoutNameSpace
Partial Friend Class DraftingViewportLayout
    Inherits ViewportLayout


#Region "GLOBAL DECLARATIONS"
    Public dimTextHeight As Double = 2.5
    Friend OptionOpposite As Double = 1
    Friend OptionOriginSymbolON As Boolean = True
    Friend OptionNewSketchWithObjectManipulator As Boolean = False
    Dim OptionContinuousSelectionON As Boolean = True
    Dim OptionSelectEdgeOrFaceON As Boolean = True
    Friend OptionCoordinateInfoON As Boolean = True
    Dim OptionExtrudeTaperON As Boolean = True
    Dim m_TextFont As Drawing.Font = New System.Drawing.Font("Tahoma", 8.25!)
    Friend KeepOriginal As Boolean = False
    Dim TextHeight As Double = 0.2
    Dim TextAngle As Double = 0.0
    Friend bQuadPlaneOn As Boolean = False
    ''' <summary>
    ''' Starts at -1, a value outside any valid index into Entities.
    ''' </summary>
    Dim Entity3DIndexUnderCursor As Integer = -1
    Dim BakEntity3DIndexUnderCursor As Integer = -1
    Dim HighlightSelectable As Integer = 0
    Dim HighlightColor As Color = Color.Blue
    Dim EdgeLinesColor As Color = Color.Red
    Dim ErrorColor As Color = Color.Red
    Dim ArcFilletRadius As Double = 10.0
    Friend prevArcFilletRadius As Double = 0
    Dim ChamferDist As Double = 10.0
    Friend prevChamferDist As Double = 0
    Dim dArrayX As Integer = 2
    Dim dArrayY As Integer = 2 'note CommandArrayX and CommandArrayY are now booleans
    Friend ArrayCnt As Integer = 0
    Dim ScaleFactor As Double = 1.0
    Dim dRotAngle As Double = 90.0 'used with polar array
    Dim ExtrudeSurfDist As Double = 10.0
    Dim ExtrudeZ As Double = 10.0
    Dim TaperAngle As Double = 0
    Dim OldTaperAngle As Double = 0
    Dim RevolveStartAngle As Double = 0
    Dim OldRevolveStartAngle As Double = Double.MinValue
    Dim RevolveIncrement As Double = 360.0
    Dim OldExtrudeSurfDist As Double = 0
    Dim OldExtrudeZ As Double = 0
    ''' <summary>
    ''' Cleared by StartTextBoxes each time an extrude or revolve profile is gathered from the
    ''' selection.
    ''' </summary>
    Dim Points2D As New List(Of Point3D)
    Dim RevolveSlices As Integer = 60
    Dim OldRevolveSlices As Integer = 0
    Dim xTop As Long = 15
    Dim yTop As Long = -4


#Region "InfoDisplay window"
    Dim oGeometry As New cGeometry
    Friend points As New List(Of Point3D)()
    Friend WorldXYPlane As Plane 'created from the Design class
    Dim activeOperationLabel As String = ""
    Dim rmb As String = ""
    Dim InfoColor As Color = Color.Magenta
#End Region

    ''' <summary>
    ''' These are standard .NET numeric format strings: 7.456 formats as "7" with f0 and as "7.46"
    ''' with f2.
    ''' </summary>
    Dim sF0 As String = "f0" 'string used in Ucase$(Format$(obj.count/num, f0$)) function to display integer
    Dim sF2 As String = "f2" ' same as above but to display real numbers

    'declare global variables data common to most Eyeshot Viewports edge grinding sketch program

#Region "Declarations for Object Manipulators and Tooltips"
    Dim tip As New ToolTip()

    Dim oMouse1 As New cMouse
    Dim selectedEntity As Entity
    Dim selectedPoint As Integer 'what control point was selected

#End Region

#Region "Hide/Show"
    ''' <summary>
    ''' Declared without New, so it stays Nothing until something assigns it.
    ''' </summary>
    Dim HideSelect As List(Of Entity())

#End Region

#Region "ActiveObjsVariables"
    Friend EdgeLines As New List(Of Line)
    Dim EdgeArc As New List(Of Line)
    Dim SolidEdgesLines As New List(Of Line)
    Dim NearsetFaceLines As New List(Of Line)
    Dim FaceLines As New List(Of Line)

#End Region

#Region "SolidVariables"
    Dim SectionSolidIndex As Integer = -1
    Dim currentlySnapping As Boolean = False

#Region "Splitting"
    Dim SplitColor As Color = Color.Green
#End Region

#Region "Trimming"

    Dim TrimColor As Color = Color.Red
#End Region

    Dim ImportTimes As Integer = 1 'for importing - number of times to import the same file

#Region "UCSvariables"
    Dim CopyOffset As Double = 0.0 'for copy command
    Dim UCS_X2 As Double = 20.0
    Dim U_Sign As Double = 1, V_Sign As Double = 1
#End Region

#Region "AssemblePlaneVariables"
    ''' <summary>
    ''' An upper bound of 2 gives three planes, indexed 0 to 2.
    ''' </summary>
    Dim AssemblePlane(2) As Plane 'dimension plane array used to assemble the 3 orthogonal drawings onto 3 planes
    ''' <summary>
    ''' Three list slots, each Nothing until a List is assigned to it.
    ''' </summary>
    Dim AxisLines(2) As List(Of Line) 'dimision list of lines array to draw the axis lines between assembly planes
#End Region


#Region "ManageLayers"
    Friend ShowDrawing As Boolean = False
#End Region

#Region "Trimming/OffsetVariables"
    'trim visual effect variables and properties
    Dim TrimVisualEffectPoints As New List(Of Point3D)
    Dim TrimVisualEffectColor As Color = Color.Purple
#End Region

    Friend activeObjectSnap As objectSnapType = objectSnapType.All 'the kind of object snap
    ''' <summary>
    ''' Initialised from snapSymbolSize, so the snap distance starts equal to the symbol size.
    ''' </summary>
    Dim m_SnapDistance As Double = snapSymbolSize 'the size of the snap symbol

#End Region
#End Region

#Region "CODE"

#Region "METHODS"
    ''' <summary>
    ''' Registers the four object manipulator mouse handlers and starts sketching on the world XY
    ''' plane.
    ''' </summary>
    Public Sub New()

        On Error GoTo errHandler

        AddHandler ObjectManipulator.MouseOver, AddressOf OnObjectManipulatorMouseOver
        AddHandler ObjectManipulator.MouseDown, AddressOf OnObjectManipulatorMouseDown
        AddHandler ObjectManipulator.MouseUp, AddressOf OnObjectManipulatorMouseUp
        AddHandler ObjectManipulator.MouseDrag, AddressOf OnObjectManipulatorMouseDrag

        ' mPlane is the plane later passed to DoTrim, so it starts as Plane.XY.
        mPlane = Plane.XY

        Exit Sub

' The error is reported and Resume Next continues with the statement after the one that failed, so
' construction is not aborted.
errHandler:
        ShowErrorMessage(Err.Description, "Sub New", "DraftingViewportLayout.vb")
        Resume Next
    End Sub

    ''' <summary>
    ''' Dispatches on the active command flag whenever the selection changes. With something
    ''' selected, it measures, hides, aligns, pedits or explodes. With nothing selected, it only
    ''' refreshes the angle readout or clears the info label.
    ''' </summary>
    Private Sub DraftingViewportLayout_SelectionChanged(sender As Object, e As EventArgs) Handles MyBase.SelectionChanged
        Dim AllowTrimSelectByPick As Boolean = False

        On Error GoTo errHandler

        ' lSelectedCount is shared state; the branches below and the later steps all test this
        ' snapshot.
        lSelectedCount = SelectedNumber()
        If lSelectedCount > 0 Then

            ' The first selection made in edge-or-face mode ends that mode. The face line buffers
            ' and counter are emptied, and ordinary pick selection is turned back on.
            If CommandSelectEdgeOrFace Then
                CommandSelectEdgeOrFace = False
                nearestEdge = Nothing
                FaceLines.Clear()
                NearsetFaceLines.Clear()
                FaceLineCnt = 0
                CommandSelectByPick = True
            End If

            ' Only the first matching command flag in this chain writes Label1, so exactly one
            ' measurement is shown per selection change.
            If CommandArea Then
                Label1.Text = g_oTranslator.GetText("AREA") & " = " & FormatNumberToString(GetArea())
            ElseIf CommandLength Then
                Label1.Text = g_oTranslator.GetText("LENGTH") & " = " & FormatNumberToString(GetLength())
            ElseIf CommandVolume Then
                Label1.Text = g_oTranslator.GetText("VOLUME") & " = " & FormatNumberToString(GetVolume())
            ElseIf CommandMass Then
                Label1.Text = g_oTranslator.GetText("MASS") & " = " & FormatNumberToString(GetMass())
            ElseIf CommandDiameter Then
                Label1.Text = g_oTranslator.GetText("DIAMETER") & " = " & FormatNumberToString(GetDiameter())
            ElseIf CommandAngle Then
                Dim newText As String = g_oTranslator.GetText("ANGLE") & " = " & FormatNumberToString(GetAngle())
                ' Label1 is reassigned only when the formatted angle differs from the text already
                ' shown.
                If Not (Label1.Text = newText) Then
                    Label1.Text = newText
                End If
            ElseIf CommandDeleteTriangles Then
                ClearAllSelection()
            ElseIf CommandInfo Then
                Label1.Text = GetInfo()
            ElseIf CommandHide Then
                If lSelectedCount >= 1 Then
                    ' The undo snapshot is taken before hiding. bPauseUndo stays True while DoHide
                    ' runs and is cleared afterwards.
                    PushUndo()
                    bPauseUndo = True
                    Invalidate() 'This is necessary because the Trace Entities() function calls the selection changed event without and invalidate
                    DoHide()
                    CommandSelectByPick = True
                End If
                ' bPauseUndo is cleared even when the branch above is skipped, so it is never left
                ' True after a hide.
                bPauseUndo = False
            ElseIf CommandTrim And AllowTrimSelectByPick Then  'select the part to be trimed
                If lSelectedCount > 1 Then
                    TrimLineSeg = Nothing
                    TrimLineColor = Nothing
                    Dim TrimPosition As Point3D
                    'in order to use trim selecttion by pick you must use a line to select THEN first and second ent are selected automatically
                    If DragStartPoint <> current Then
                        'if selection by window, use the mid point of selection as first entity point, and act as a line was drawned
                        TrimPosition = (New Line(DragStartPoint, current)).MidPoint
                    Else 'if selection by point
                        TrimPosition = current
                    End If

                    Dim EntityList(lSelectedCount) As Entity
                    Dim TrimCounter As Long = 0
                    Dim Entity3D As Entity

                    For index = 0 To Entities.Count - 1
                        Entity3D = Entities(index)
                        Dim sLayerName As String = GetLayerName(Entity3D)
                        If Entity3D.Selected And sLayerName = ModGeneral.m_CurrentLayer Then
                            TrimCounter = TrimCounter + 1
                            EntityList(TrimCounter) = Entity3D
                            If lSelectedCount = TrimCounter Then Exit For
                        End If
                    Next index
                    Entities.ClearSelection()


                    If TrimCounter <> 0 Then
                        PushUndo()
                        bPauseUndo = True
                        For i As Integer = 1 To TrimCounter Step 1
                            Entity3D = EntityList(i)
                            Entity3D.Selected = True 'only first entity will be trimmed
                            DoTrim(TrimPosition, mPlane, Nothing) 'make a pick at TrimPosition on the first entity and the second entity will be automatically selected by proximity
                            Me.Invalidate()
                        Next i
                        Entities.ClearSelection()
                        Entities.Regen()
                        bPauseUndo = False
                        PushLast()
                        If Entities.Count = 0 Then
                            ClearAll() 'in case something goes wrong
                        End If
                    End If
                    CommandSelectByPick = True
                ElseIf lSelectedCount = 1 Then
                    PushUndo()
                    bPauseUndo = True
                    DoTrim(current, mPlane, Nothing) 'make a pick at TrimPosition on the first entity and the second entity will be automatically selected by proximity
                    bPauseUndo = False
                    CommandSelectByPick = True
                    Entities.ClearSelection()
                    Entities.Regen()
                    PushLast()
                    If Entities.Count = 0 Then
                        ClearAll() 'in case something goes wrong
                    End If
                End If
            Else
                ' A non-empty Command2DAlign string selects the alignment mode. An undo snapshot
                ' is pushed first, and pick selection is re-enabled afterwards.
                If Command2DAlign <> "" Then
                    PushUndo()
                    Align2D(Command2DAlign)
                    CommandSelectByPick = True
                ElseIf CommandPedit And lSelectedCount > 1 Then
                    'at this point command button has been clicked and an object selected
                    Dim PeditClosed As Boolean = False
                    Dim PeditFilled As Boolean = False
                    ' Pedit runs only with more than one entity selected, and both the closed and
                    ' filled options are passed as False.
                    DoPedit(PeditClosed, PeditFilled)
                ElseIf CommandExplode Then
                    DoExplode()
                End If
            End If

        Else

            ' With an empty selection, the angle can still be shown when at least two edge lines
            ' have been collected, since GetAngle then has edges rather than selected entities to
            ' work on.
            If CommandAngle Then
                ' EdgeLineCnt counts the picked edges; with fewer than two, the previous label
                ' text is kept.
                If EdgeLineCnt >= 2 Then
                    Dim newText As String = g_oTranslator.GetText("ANGLE") & " = " & FormatNumberToString(GetAngle())
                    If Not (Label1.Text = newText) Then
                        Label1.Text = newText
                    End If
                End If
            ElseIf CommandInfo Then
                Label1.Text = ""
            End If

            If CommandTrim And AllowTrimSelectByPick Then
                TrimLineSeg = Nothing
                TrimLineColor = Nothing
                CommandSelectByPick = True
            End If
        End If


        ' Both the selected and the empty-selection paths end by restoring the default cursor.
        Cursor = System.Windows.Forms.Cursors.Default
        Exit Sub

errHandler:
        ShowErrorMessage(Err.Description, "Sub DraftingViewportLayout_SelectionChanged", "DraftingViewportLayout.vb")
        Resume Next
    End Sub

    ''' <summary>
    ''' Recolours only entities that are selected and lie on ModGeneral.m_CurrentLayer, deselecting
    ''' each one as it is changed. For example, with three entities selected and one of them on
    ''' another layer, two are recoloured and the third stays selected with its old colour.
    ''' </summary>
    Public Sub DoSetColor(color As Color)
        'undo stack
        PushUndo()

        Dim Count As Integer

        For Each Entity3D In Entities
            Dim sLayerName As String = GetLayerName(Entity3D)
            ' Entities on other layers are skipped even when selected.
            If Entity3D.Selected = True And sLayerName = ModGeneral.m_CurrentLayer Then
                Count += 1
                Entity3D.Color = color
                Entity3D.Selected = False
            End If
        Next
        'undo stack
        If Count Then PushLast()
        Invalidate()

    End Sub 'DoSetColor()


#Region "TextControls"
    ''' <summary>
    ''' Switches the current numeric entry mode and rebuilds the boxes by calling EndTextBoxes, then
    ''' StartTextBoxes. Line-type commands flip DialogID between 1 and 2. The arc commands flip
    ''' between the three-point arc and the start-end-radius arc.
    ''' </summary>
    Public Sub SwapTextBoxes()

        On Error GoTo Errorhandler
        If (DrawingLine Or Drawing3DLine Or DrawingPolyLine Or CommandSelectNewOffsetAngleSketch = 2) And Not ObjectManipulatorLine Then
            ' Swapping is ignored while no box is active (TextBoxCurrentIndex = 0). It is also
            ' ignored before a first point exists, unless the offset angle sketch is in its second
            ' stage.
            If TextBoxCurrentIndex <> 0 And (points.Count > 0 Or CommandSelectNewOffsetAngleSketch = 2) Then
                ' The caption of the first box shows which mode is active. An X or U caption
                ' switches to DialogID 2, and an ANGLE caption switches to DialogID 1.
                If sMessages(1) = g_oTranslator.GetText("X") & " = " Or sMessages(1) = g_oTranslator.GetText("U") & " = " Then
                    DialogID = 2
                ElseIf sMessages(1) = g_oTranslator.GetText("ANGLE") & " = " Then
                    DialogID = 1
                End If
                ' EndTextBoxes must run first so StartTextBoxes can rebuild the boxes from the new
                ' DialogID.
                EndTextBoxes()
                StartTextBoxes()
            End If
        ElseIf DrawingArc And Not ObjectManipulatorArc Then
            ' The two arc flags are set opposite to each other, so the restart below takes the
            ' start-end-radius branch of StartTextBoxes.
            DrawingArc = False
            DrawingArcStartEndRadius = True
            EndTextBoxes()
            StartTextBoxes()
        ElseIf DrawingArcStartEndRadius Then
            DrawingArc = True
            DrawingArcStartEndRadius = False
            EndTextBoxes()
            StartTextBoxes()
        End If

        Exit Sub

Errorhandler:
        ShowErrorMessage(Err.Description, "Sub SwapTextBoxes", "DraftingViewportLayout.vb")
        Resume Next
    End Sub
#End Region


    ''' <summary>
    ''' Turns off both pick selection and edge-or-face selection while values are typed into the
    ''' boxes.
    ''' </summary>
    Public Sub DisableSelection()
        CommandSelectByPick = False
        CommandSelectEdgeOrFace = False
    End Sub

    ''' <summary>
    ''' Picks how many entry boxes the active command needs and resets the entry state.
    ''' TextBoxMaxIndex is set to the box count, TextBoxCurrentIndex to 1, and TextBoxValues to one
    ''' string per box. The ElseIf chain is tested top to bottom and the first match wins, so the
    ''' fillet, chamfer and set-data dialogs take priority over any drawing state.
    ''' </summary>
    Public Sub StartTextBoxes()

        On Error GoTo errHandler

        ' New Boolean(3) creates four flags, indexes 0 to 3, all False.
        If ObjectManipulatorLine Then TextBoxIsVisible = New Boolean(3) {}
        DisableSelection()
        'define the number of textboxes that will be displayed for the active command
        If Not DrawingLine And Not Drawing3DLine And Not DrawingPolyLine And Not (CommandSelectNewOffsetAngleSketch = 2) And Not DrawingPoints _
          And Not CommandMoveRotateOrigin Then
            DialogID = 0 'sometimes a dialog is left stuck at 1 or 2, so lets start at 0 for the purposes of counting drawing lines or 3d lines.
        End If

        If (Dialog_ArcFilletRadius Or Dialog_FaceFilletRadius Or Dialog_EdgeFilletRadius) Then
            TextBoxMaxIndex = 2
            TextBoxCurrentIndex = 1
            ' The array's upper bound is TextBoxMaxIndex - 1, so with TextBoxMaxIndex = 2 the
            ' array holds two strings, at indexes 0 and 1.
            TextBoxValues = New String((TextBoxMaxIndex - 1)) {}


        ElseIf (Dialog_ChamferDist Or Dialog_FaceChamferDist Or Dialog_EdgeChamferDist) Then
            TextBoxMaxIndex = 2
            TextBoxCurrentIndex = 1
            TextBoxValues = New String((TextBoxMaxIndex - 1)) {}
        ElseIf Dialog_SetData Then
            TextBoxMaxIndex = 2
            TextBoxCurrentIndex = 1
            TextBoxValues = New String((TextBoxMaxIndex - 1)) {}
        ElseIf DrawingPolyLine And DialogID = 2 Then     'DialogID = 2 means second line LENGTH, ANGLE AND ABSOLUTE ANGLE
            TextBoxMaxIndex = 3
            TextBoxCurrentIndex = 1
            TextBoxValues = New String((TextBoxMaxIndex - 1)) {}


        ElseIf UCS_ON And Not CommandObjectManipulator And Not ObjectManipulatorArc And (DrawingPoints Or drawingImportPoint _
                Or drawingExportPoint Or CommandSelectUCSOrigin Or (DrawingLine And points.Count = 0) _
                Or (DrawingCircle Or CommandPolarArray) And points.Count = 0 _
                Or (CommandText And points.Count = 0) _
                Or (DrawingRectangle And points.Count = 0) _
                Or (DrawingArc And points.Count = 0) Or (DrawingArcStartEndRadius And points.Count = 0) _
                Or (DrawingPolyLine And points.Count = 0 And DialogID = 0) _
                Or (CommandRectArray And points.Count = 0) _
                Or (CommandMirror Or CommandRevolveLine) And points.Count = 0 _
                Or (CommandRotate Or CommandCopy Or CommandMove) And points.Count = 0 Or DialogID = 1 And Not (CommandSelectNewOffsetAngleSketch = 2)) Then
            ' For revolve-about-a-line, the selected shapes are checked first. Each open profile
            ' with more than one point is drawn as an overlay and shown briefly, then removed.
            If CommandRevolveLine = 1 Then 'line chosen as axis of revolution
                itemsToDelete = Nothing
                OldExtrudeZ = 0  'this reset the extrude mode manipulator
                OldTaperAngle = 0
                Points2D.Clear()
                ReDim MyShapePoints(0)
                ReDim MyEntN(0)
                ReDim MyParent(0)

                ' MyShapePoints is filled from index 1 upward, and a return value above 0 means at
                ' least one shape was found.
                Dim LastSelectedEntityIndex As Integer = GetSelectedShapes(MyShapePoints, MyEntN, MyParent)
                If LastSelectedEntityIndex > 0 Then
                    Dim bDisplayOverlayProfile As Boolean = False
                    ReDim itemsToDelete(0)
                    Dim TmpSelectedShapePoints As List(Of Point3D)
                    For EntityNumber As Long = 1 To UBound(MyShapePoints) 'For each entity (shape) in the selected entities array
                        TmpSelectedShapePoints = MyShapePoints(EntityNumber)
                        Dim bIsClosed As Boolean = IsClosed(TmpSelectedShapePoints)
                        ' A single point never counts as an open profile, because the check needs
                        ' more than one point.
                        If (Not bIsClosed And TmpSelectedShapePoints.Count > 1) Then
                            OpenPathDrawOverlay(TmpSelectedShapePoints)
                            bDisplayOverlayProfile = True
                        End If
                    Next EntityNumber

                    If bDisplayOverlayProfile Then
                        ' Keeps the overlay on screen for 2000 ms before EraseItemsToDelete
                        ' removes it.
                        Wait(2000)
                        EraseItemsToDelete()
                        itemsToDelete = Nothing
                    End If
                End If
            End If
            ' Three boxes are used when UCS is active. An import point, or moving and rotating the
            ' origin, adds a fourth.
            TextBoxMaxIndex = 3 'example r, w, al with ucs
            If drawingImportPoint Or CommandMoveRotateOrigin Then TextBoxMaxIndex = TextBoxMaxIndex + 1 'example r, w, h, al with ucs
            TextBoxCurrentIndex = 1
            TextBoxValues = New String((TextBoxMaxIndex - 1)) {}


            'text boxes for current command without UCS active
        ElseIf Not UCS_ON And Not ObjectManipulatorArc And (DrawingPoints Or drawingImportPoint _
                Or drawingExportPoint Or CommandSelectUCSOrigin Or (DrawingLine And points.Count = 0) _
                Or (DrawingCircle Or CommandPolarArray) And points.Count = 0 _
                Or (CommandText And points.Count = 0) _
                Or (DrawingRectangle And points.Count = 0) _
                Or (DrawingArc And points.Count = 0) Or (DrawingArcStartEndRadius And points.Count = 0) _
                Or (DrawingPolyLine And points.Count = 0 And DialogID = 0) _
                Or (CommandRectArray And points.Count = 0) _
                Or (CommandMirror Or CommandRevolveLine) And points.Count = 0 _
                Or (CommandRotate Or CommandCopy Or CommandMove) And points.Count = 0 _
                Or DialogID = 1) Or CommandSelectNewOffsetAngleSketch = 2 And DialogID = 1 Or Drawing3DLine Then
            ' Because And binds tighter than Or, Drawing3DLine alone satisfies this condition,
            ' whatever UCS_ON is. A 3D line that missed the UCS branch above therefore still gets
            ' four boxes.
            TextBoxMaxIndex = 4
            TextBoxCurrentIndex = 1
            TextBoxValues = New String((TextBoxMaxIndex - 1)) {}

        ElseIf CommandText And points.Count = 1 Then
            TextBoxMaxIndex = 4
            TextBoxCurrentIndex = 1
            TextBoxValues = New String((TextBoxMaxIndex - 1)) {}

        ElseIf DrawingPolyLine And points.Count >= 1 Or (DrawingLine Or Drawing3DLine) And points.Count = 1 _
                Or (CommandMirror Or CommandRevolveLine) And points.Count = 1 _
                Or DialogID = 2 And Not (CommandSelectNewOffsetAngleSketch = 2) Then
            ' Also reached by any command whose DialogID is 2, except the offset angle sketch.
            TextBoxMaxIndex = 3
            TextBoxCurrentIndex = 1
            TextBoxValues = New String((TextBoxMaxIndex - 1)) {}

        ElseIf DrawingArcStartEndRadius And points.Count = 2 Then
            TextBoxMaxIndex = 2
            TextBoxCurrentIndex = 1
            TextBoxValues = New String((TextBoxMaxIndex - 1)) {}

        ElseIf (DrawingCircle And points.Count = 1) Or (DrawingArc And points.Count = 2) Or ObjectManipulatorArc Then
            TextBoxMaxIndex = 2
            TextBoxCurrentIndex = 1
            TextBoxValues = New String((TextBoxMaxIndex - 1)) {}

        ElseIf CommandPolarArray And points.Count = 1 And PolarArrayRadius <> 0 Then
            TextBoxMaxIndex = 3
            TextBoxCurrentIndex = 1
            TextBoxValues = New String((TextBoxMaxIndex - 1)) {}

        ElseIf (DrawingRectangle Or CommandMove Or CommandCopy) And points.Count = 1 Then
            TextBoxMaxIndex = 3
            TextBoxCurrentIndex = 1
            TextBoxValues = New String((TextBoxMaxIndex - 1)) {}
        ElseIf CommandScale And points.Count = 0 Then
            TextBoxMaxIndex = 2
            TextBoxCurrentIndex = 1
            TextBoxValues = New String((TextBoxMaxIndex - 1)) {}
        ElseIf (CommandRotate And points.Count = 1) Or CommandSelectNewOffsetAngleSketch = 2 And DialogID = 2 Then
            TextBoxMaxIndex = 2
            TextBoxCurrentIndex = 1
            TextBoxValues = New String((TextBoxMaxIndex - 1)) {}

        ElseIf (CommandRevolveSurface Or CommandRevolveSolid) And points.Count = 0 Then
            'note can't use GotFirstClick or PolarArrayRadius 
            ItemsToDelete = Nothing
            ' ReDim (0) empties the shape arrays before they are refilled, leaving only the unused
            ' slot 0.
            ReDim MyShapePoints(0)
            ReDim MyEntN(0)
            ReDim MyParent(0)
            Dim LastSelectedEntityIndex As Integer = GetSelectedShapes(MyShapePoints, MyEntN, MyParent)
            ' If no shape is selected, ClearAll is called and no boxes are set up.
            If LastSelectedEntityIndex > 0 Then
                OldRevolveSlices = 0
                Points2D.Clear()
                If CommandRevolveSurface Then
                    ClearPoints()
                    ' Revolve surface starts with the origin as its first point, so points.Count
                    ' is 1 on later calls.
                    points.Add(New Point3D(0, 0, 0))
                    TextBoxMaxIndex = 3
                    TextBoxCurrentIndex = 1
                    TextBoxValues = New String((TextBoxMaxIndex - 1)) {}
                Else
                    TextBoxMaxIndex = 4
                    TextBoxCurrentIndex = 1
                    TextBoxValues = New String((TextBoxMaxIndex - 1)) {}
                End If
            Else
                ClearAll()
            End If

        ElseIf CommandExtrudeSurface And points.Count = 0 Then
            ItemsToDelete = Nothing
            ' Both distances are zeroed so the next manipulator move starts the extrusion from 0.
            OldExtrudeSurfDist = 0
            ExtrudeSurfDist = 0
            ClearPoints()
            Points2D.Clear()
            'reset Extrude to 0 dist on next mouse move with ObjectManipulator
            ReDim MyShapePoints(0)
            ReDim MyEntN(0)
            ReDim MyParent(0)
            Dim LastSelectedEntityIndex As Integer = GetSelectedShapes(MyShapePoints, MyEntN, MyParent)

            If LastSelectedEntityIndex > 0 Then
                TextBoxMaxIndex = 4
                TextBoxCurrentIndex = 1
                TextBoxValues = New String((TextBoxMaxIndex - 1)) {}

            Else
                ClearAll()
            End If


        ElseIf CommandExtrudeSolid And points.Count = 0 Then
            ' The current precision is saved here and restored at ResetSuccess2 on every exit path
            ' of this branch.
            Dim TmpPrecision As Double = g_PRECISION
            itemsToDelete = Nothing
            ' At most two passes are made. If the first pass finds an open profile, the overlay is
            ' shown and removed, g_PRECISION is multiplied by 10, and the shapes are gathered
            ' again. For example, a precision of 0.001 becomes 0.01 for the second pass.
            For i As Integer = 1 To 2
                OldExtrudeZ = 0   'this reset the extrude mode manipulator
                OldTaperAngle = 0
                Points2D.Clear()
                ReDim MyShapePoints(0)
                ReDim MyEntN(0)
                ReDim MyParent(0)
                Dim LastSelectedEntityIndex As Integer = GetSelectedShapes(MyShapePoints, MyEntN, MyParent)
                If LastSelectedEntityIndex > 0 Then
                    Dim bDisplayOverlayProfile As Boolean = False
                    ReDim itemsToDelete(0)
                    Dim TmpSelectedShapePoints As List(Of Point3D)
                    For EntityNumber As Long = 1 To UBound(MyShapePoints) 'For each entity (shape) in the selected entities array
                        TmpSelectedShapePoints = MyShapePoints(EntityNumber)
                        Dim bIsClosed As Boolean = IsClosed(TmpSelectedShapePoints)
                        If (Not bIsClosed And TmpSelectedShapePoints.Count > 1) Then
                            OpenPathDrawOverlay(TmpSelectedShapePoints)
                            bDisplayOverlayProfile = True
                        End If
                    Next EntityNumber

                    If bDisplayOverlayProfile Then
                        Wait(2000)
                        EraseItemsToDelete()
                        itemsToDelete = Nothing
                        g_PRECISION = g_PRECISION * 10
                    Else
                        ' All profiles are closed, so the branch jumps to set up four boxes and
                        ' skips any further pass.
                        GoTo ProfileReady2
                    End If
                Else
                    ' No shape is selected, so ClearAll is called before the precision is
                    ' restored.
                    GoTo Reset2
                End If
            Next
            ' Reached only when both passes found an open profile; no boxes are set up and
            ' ClearAll is not called.
            GoTo ResetSuccess2

ProfileReady2:
            TextBoxMaxIndex = 4
            TextBoxCurrentIndex = 1
            TextBoxValues = New String((TextBoxMaxIndex - 1)) {}
            GoTo ResetSuccess2

Reset2:
            ClearAll()
ResetSuccess2:
            ' Restores the saved precision so the ten-fold value does not outlast this call.
            g_PRECISION = TmpPrecision
        ElseIf CommandRevolveSurface And points.Count = 1 Then
            TextBoxMaxIndex = 3
            TextBoxCurrentIndex = 1
            TextBoxValues = New String((TextBoxMaxIndex - 1)) {}

        ElseIf (CommandExtrudeSolid Or CommandExtrudeSurface) And points.Count = 1 Then
            ' With taper enabled, a third box is added for the taper angle, which gives 3 boxes
            ' instead of 2.
            If OptionExtrudeTaperON Then
                TextBoxMaxIndex = 3
            Else
                TextBoxMaxIndex = 2
            End If
            TextBoxCurrentIndex = 1
            TextBoxValues = New String((TextBoxMaxIndex - 1)) {}
        ElseIf DrawingArc And points.Count = 1 Then
            TextBoxMaxIndex = 3
            TextBoxCurrentIndex = 1
            TextBoxValues = New String((TextBoxMaxIndex - 1)) {}
        ElseIf CommandOffset Then
            TextBoxMaxIndex = 2
            TextBoxCurrentIndex = 1
            TextBoxValues = New String((TextBoxMaxIndex - 1)) {}
        ElseIf CommandArcFillet Then
            TextBoxMaxIndex = 2
            TextBoxCurrentIndex = 1
            TextBoxValues = New String((TextBoxMaxIndex - 1)) {}
        ElseIf CommandChamfer Then
            TextBoxMaxIndex = 2
            TextBoxCurrentIndex = 1
            TextBoxValues = New String((TextBoxMaxIndex - 1)) {}
        ElseIf CommandRectArray And points.Count = 1 Then
            ' Rectangular array uses five boxes once its first point is placed.
            TextBoxMaxIndex = 5
            TextBoxCurrentIndex = 1
            TextBoxValues = New String((TextBoxMaxIndex - 1)) {}
        End If

        Exit Sub

errHandler:
        ShowErrorMessage(Err.Description, "Sub StartTextBoxes", "DraftingViewportLayout.vb")
        Resume Next
    End Sub

#End Region
#End Region

End Class
End Namespace
