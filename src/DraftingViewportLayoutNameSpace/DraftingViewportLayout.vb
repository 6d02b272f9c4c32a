' Tracks which drawing, editing, measuring and dialog command is active through a large set of
' flags, and keeps scratch state for those commands, in a partial viewport class. The dimension
' preview routines read either the first two entries of points or the entity at selEntityIndex,
' together with the cursor point current. They draw extension and dimension lines through
' WorldToScreen and DrawGL, then print the measured value next to the mouse. Along the way they
' set extPt1, extPt2 and drawingPlane, which keep their values after the preview. Init resets the
' view, grid, drawing plane and layers, finding or creating the PRODUCTION_DRAWING layer. Every
' routine reports errors through ShowErrorMessage and resumes at the next statement, so a failing
' step does not stop the rest.
Imports Microsoft.VisualBasic.FileIO.FileSystem
Imports devDept.Eyeshot
Imports devDept.Eyeshot.Entities
Imports devDept.Geometry
Imports devDept.Graphics
Imports OpenGL
Imports devDept.Geometry.Utility
Imports ModGeneral.cGeneral
Imports ModExtraData.cExtraData
Imports conn
Imports frmDialog

Namespace DraftingViewportLayoutNameSpace
Partial Friend Class DraftingViewportLayout
    Inherits ViewportLayout
    ''' <summary>
    ''' Win32 call that writes the cursor's screen position into lpPoint, passed by reference; it
    ''' returns nonzero on success.
    ''' </summary>
    Declare Auto Function GetCursorPos Lib "User32.dll" (ByRef lpPoint As point) As Int32

    ''' <summary>
    ''' drawingDiametricDim also switches the label in DrawInteractiveDiametricDim from a radius to
    ''' a diameter.
    ''' </summary>
    Public drawingLinearDim As Boolean, drawingAlignedDim As Boolean, drawingRadialDim As Boolean, drawingDiametricDim As Boolean, drawingAngularDim As Boolean
    Public CommandDelete As Boolean, CommandDeleteFace As Boolean, CommandHide As Boolean, CommandTrim As Boolean, CommandSplit As Boolean, CommandMirror As Boolean
    Public CommandRevolveLine As Short
    Public CommandMove As Boolean, CommandCopy As Boolean, CommandScale As Boolean, CommandRotate As Boolean, CommandRectArray As Boolean, CommandPolarArray As Boolean
    Public CommandCoordinates As Boolean, CommandFillet As Boolean, CommandExtend As Boolean, CommandArcFillet As Boolean, CommandChamfer As Boolean, CommandOffset As Boolean
    Public CommandExtrudeSolid As Boolean
    Public OptionBothSides As Boolean, OptionRemoveMaterial As Boolean, OptionUseRemoveMaterial As Boolean
    Public PressPullOn As Boolean, bNoPositionMark As Boolean
    Public CommandSurfacePatch As Boolean, CommandSolidsToSurface As Boolean, CommandExtrudeSurface As Boolean, CommandRevolveSolid As Boolean, CommandRevolveSurface As Boolean
    Public CommandFillet3D As Boolean, CommandChamfer3D As Boolean, CommandSplitFace As Boolean, CommandProjectFace As Boolean, CommandSectionByPlane As Boolean
    Public CommandSection As Boolean, CommandSplitbyPlane As Boolean, CommandProjectEntities As Boolean
    Public CommandLength As Boolean, CommandArea As Boolean, CommandVolume As Boolean, CommandMass As Boolean, CommandDiameter As Boolean, CommandAngle As Boolean, CommandInfo As Boolean
    Public CommandSelectEdge As Boolean, CommandSelectFace As Boolean, CommandSelectEdgeOrFace As Boolean, CommandPickPoint As Boolean, CommandSelectNewSketch As Boolean
    Public CommandAssembly1 As Boolean, CommandAssembly2 As Boolean, CommandGetDatum As Boolean
    Public CommandSelectNewOffsetAngleSketch As Long
    Public OptionExtrudeface As Boolean, CommandRemoveHoles As Boolean, CommandRemoveAllHoles As Boolean, CommandObjectManipulator As Boolean, CommandDuplicate As Boolean
    Public Command3DMirror As Boolean, CommandPedit As Boolean, CommandExplode As Boolean, CommandData As Boolean
    Public CommandUnion As Boolean, CommandSubtract As Boolean, CommandIntersect As Boolean, CommandMoveByMouse As Boolean, ControlIsPressed As Boolean
    Public Command2DAlign As String
    Public ToolbarButtonPressed As Integer, ViewCubeIconPressed As Integer
    Public OnToolbarButton As Boolean, OnViewCubeIcon As Boolean, CommandSpread As Boolean, CommandSelectUCSOrigin As Boolean, CommandManipulatePlane As Boolean
    Public CommandDeleteTriangles As Boolean, CommandMoveRotateOrigin As Boolean, CommandText As Boolean, CommandViewFace As Boolean
    ''' <summary>
    ''' Backing field for CommandSelectByPick; the setter only changes it while sOptionsDirectory is
    ''' non-empty.
    ''' </summary>
    Dim m_CommandSelectByPick As Boolean
    Public Dialog_ArcFilletRadius As Boolean, Dialog_ChamferDist As Boolean, Dialog_FaceFilletRadius As Boolean, Dialog_EdgeFilletRadius As Boolean
    Public Dialog_FaceChamferDist As Boolean, Dialog_EdgeChamferDist As Boolean, Dialog_SetData As Boolean

    Public SetDataString As String

    Dim initialLocation As System.Drawing.Point
    Dim currentLocation As System.Drawing.Point
    Public AltKeyPressed As Boolean, ControlKeyPressed As Boolean

    Public MyViewType As devDept.Eyeshot.viewType
    Public MyProjectionMode As projectionType
    Public mPlaneQuad As Entity
    Public ArrowEntU As Entity
    Public ArrowEntV As Entity
    Dim ObjectManipulateSolid As Solid
    Dim ObjectManipulatePlane As Plane
    Dim ExtrudefaceLinearPath() As LinearPath, ExtrudefaceLinearPathEnt() As Entity
    Dim mBakPlane As Plane
    Public LastClick As Point3D, LastMouseClick As System.Drawing.Point, LastSelectedEntity As Integer
    Public FacePoints() As Point3D
    Dim BakColor As Color
    Dim MyGridColor As System.Drawing.Color, MyGridColorBorder As System.Drawing.Color
    Public m_oUndoRedo As cUndoRedo
    Public PolarArrayRadius As Double
    Public ArrayAngle As Double
    Dim SelectedCenterX As Double, SelectedCenterY As Double
    Dim xNear As Double, yNear As Double, iNearCnt As Long, bDontDoTangent As Boolean
    Dim RevolveLine As Line
    Dim ItemsToDelete() As Integer
    Dim MyShapePoints() As Object
    Dim MyEntN() As Object
    Dim MyParent() As Integer
    Dim sMessages() As String
    Public DialogId As Integer

    Dim entityIndex As Integer
    Dim moveFrom As Point3D
    Const pi As Double = 3.14159265358979
    Public mPlane As Plane
    Public current As Point3D
    Dim lSelectedCount As Integer
    Public mouseLocation As System.Drawing.Point, SelectMouseLocation As System.Drawing.Point
    Dim selEntityIndex As Integer
    Dim selEntity As Entity
    Dim drawingPlane As Plane
    ''' <summary>
    ''' The linear and aligned previews overwrite extPt1 and extPt2 on every call, so after a
    ''' preview they hold the last extension line ends.
    ''' </summary>
    Dim extPt1 As Point3D, extPt2 As Point3D, planePoint As Point3D
    Dim OffsetEntities() As Entity, ExtendEntities() As Entity, ExtendEntitiesIndex() As Integer
    Const ExtrudeSolidTextBoxes As Integer = 2
    Const ExtrudeSolidNoFirstTextBox As Boolean = True
    Const DontDrawGridOn As Boolean = True
    Dim arcSpanAngle As Double
    Dim bDrag As Boolean, bObjectManipulatorDrag As Boolean
    Dim DragStartPoint As Point3D
    Dim DragStartScreenPoint As System.Drawing.Point
    Const bTrimLikePaint As Boolean = True
    Public AngleArc As Arc
    Public DistanceLines() As Line
    Public CoordinatePoint As Point3D
    Public ZoomInOutOn As Boolean, OverlayOn As Boolean, PauseOverlay As Boolean
    Public TextBox1 As TextBox
    Public Button1 As Button
    Public Label1 As Label, Label2 As Label
    ''' <summary>
    ''' Backing field for bIsChanged, which reads and writes it with no side effects.
    ''' </summary>
    Dim m_bIsChanged As Boolean
    Const MinSelectEdgeDist As Double = 10.0
    Const MinArcEdgeLength As Double = 10.0
    Public nearestEdge As Segment2D
    Public SelectedFaceEntity As Entity, EdgeEntity As Entity
    Public EdgeLine As Line
    Public EdgeLineCnt As Integer
    Dim ux1() As Double, uy1() As Double, ux2() As Double, uy2() As Double
    Dim uArc() As Integer
    Dim uDist() As Double
    Public SelectedFaceV As List(Of Point3D())
    Public FaceEntityIndexes() As Entity
    Public FaceV As List(Of Point3D())
    Public FaceLineCnt As Integer
    Public FacePlane As Plane
    Public m_FaceS() As Integer, m_FaceP() As Integer, m_FaceF() As Integer
    Dim bObjectManipulatorMouseUp As Boolean, bObjectManipulatorMouseDown As Boolean
    Dim ObjectManipulatorPosition As Point3D, ObjectManipulatorOriginPosition As Point3D
    Dim ObjectManipulatorTransformationBase As Transformation, ObjectManipulatorTransformation As Transformation
    Dim ObjectManipulatoractionType As devDept.Eyeshot.ObjectManipulator.actionType
    Dim ObjectManipulatoractionAxis As Vector3D
    Dim ObjectManipulatorCenterP1 As Point3D
    Dim BakObjectManipulatorMatrix(,) As Double
    Dim BackUpPlane As Plane
    Dim Bak_UCS_X1 As Double, Bak_UCS_Y1 As Double, Bak_UCS_Z1 As Double, Bak_UCS_X2 As Double, Bak_UCS_Y2 As Double, Bak_UCS_Z2 As Double
    Dim Bak_U_Sign As Double, Bak_V_Sign As Double
    Dim SectionSolid As Solid
    Dim SectionPlane As Plane
    Dim LastTransformation As Transformation
    Dim SelectedEntitiesIndexes() As Integer
    Dim SelectedEntitiesColors() As Color
    Dim snapPoints() As SnapPoint
    Dim snap As SnapPoint
    Dim IsTransparent() As Boolean, IsNotVisible() As Boolean, IsNotSelectable() As Boolean
    Dim PushCount As Integer
    Dim SplitLineSeg() As Segment2D
    Dim SplitLineColor() As Color
    Dim SplitEntityRealColor As Color
    Dim SplitFirstEntity As Entity, SplitSecondEntity As Entity
    Dim SplitPoint As Point3D
    Dim SplitSnapType As objectSnapType
    Dim SplitPolylineEdge1 As Integer, SplitPolylineEdge2 As Integer
    Dim TrimLineSeg() As Segment2D
    Dim TrimLineColor() As Color
    Dim TrimEntityRealColor As Color
    Public bPauseTextBoxes As Boolean
    Const bNoButtonOK As Boolean = True
    Public bPauseUndo As Boolean, bAutoSave As Boolean
    Public AlignXmin As Double, AlignYmin As Double, AlignZmin As Double, AlignXmax As Double, AlignYmax As Double, AlignZmax As Double
    Public drawingImportPoint As Boolean, drawingExportPoint As Boolean
    Public ImportFile As String
    Public ExportFile As String
    Public ImportFilterIndex As Integer, ExportFilterIndex As Integer
    Public UCS_ON As Boolean
    Public UCS_X1 As Double
    Public UCS_Y1 As Double
    Public UCS_Z1 As Double
    Public UCS_Y2 As Double
    Public UCS_Z2 As Double
    Dim axisp1 As Point3D, axisp2 As Point3D
    Dim AssembleEntity As Entity
    Dim DatumPlane As Plane
    Dim DatumAxisines As List(Of Line)
    Public bSimulateStop As Boolean
    Public DrawingPoints As Boolean, DrawingEllipse As Boolean, DrawingEllipticalArc As Boolean, DrawingLine As Boolean, Drawing3DLine As Boolean
    Public DrawingRectangle As Boolean, DrawingCurve As Boolean, DrawingCircle As Boolean, DrawingArc As Boolean, DrawingArcStartEndRadius As Boolean
    Public DrawingPolyLine As Boolean, DrawingDistance As Boolean
    Public TextBoxMaxIndex As Long, TextBoxCurrentIndex As Long
    Public TextBoxValues() As String
    Public TextBoxIsVisible() As Boolean
    Public ObjectManipulatorLine As Boolean, ObjectManipulatorArc As Boolean
    Public HidenEntitiesVertices As List(Of LinearPath)
    Dim SingleSnapPoint As Point3D
    Dim SnapArcRadius As Double, SnapLineLength As Double
    Dim m_objectSnapEnabled As Boolean, m_gridSnapEnabled As Boolean, m_waitingForSelection As Boolean
    Public HolesSnapPoints() As SnapPoint
    Public bSnap3D As Boolean
    Const snapSymbolSize As Integer = 12
    Dim rgbValues1() As Byte
    Dim stride1 As Integer, bpp1 As Integer

    ''' <summary>
    ''' Previews a horizontal or vertical dimension between the first two picked points, with the
    ''' cursor deciding the orientation and the offset; it does nothing until two points exist.
    ''' </summary>
    Private Sub DrawInteractiveLinearDim()

        On Error GoTo err_

        If points.Count < 2 Then Exit Sub

        ' True when the cursor lies right of both points or left of both, in which case the
        ' vertical (Y) distance is measured. Example: points (0,0) and (10,5) with the cursor at
        ' (15,2) give extension ends (15+h/2,0) and (15+h/2,5), where h is dimTextHeight, and the
        ' label "L 5.000".
        Dim longDirection As Boolean = CBool((current.X > points(0).X AndAlso current.X > points(1).X) OrElse (current.X < points(0).X AndAlso current.X < points(1).X))

        'Plane to draw the dimension on.
        Dim planeVector As Vector3D
        If longDirection Then
            planeVector = Vector3D.AxisY
            extPt1 = New Point3D(current.X, points(0).Y)
            extPt2 = New Point3D(current.X, points(1).Y)
            ' Extension lines reach half a dimTextHeight beyond the cursor, on the side away from
            ' the points.
            If current.X > points(0).X AndAlso current.X > points(1).X Then
                extPt1.X += dimTextHeight / 2 : extPt2.X += dimTextHeight / 2
            Else
                extPt1.X -= dimTextHeight / 2 : extPt2.X -= dimTextHeight / 2
            End If
        Else
            ' Cursor between the two X values: the horizontal distance is measured. With the same
            ' points and the cursor at (4,8), the ends are (0,8+h/2) and (10,8+h/2) and the label
            ' reads "L 10.000".
            planeVector = Vector3D.AxisX
            extPt1 = New Point3D(points(0).X, current.Y)
            extPt2 = New Point3D(points(1).X, current.Y)
            If current.Y > points(0).Y AndAlso current.Y > points(1).Y Then
                extPt1.Y += dimTextHeight / 2 : extPt2.Y += dimTextHeight / 2
            Else
                extPt1.Y -= dimTextHeight / 2 : extPt2.Y -= dimTextHeight / 2
            End If
        End If
        ' AxisZ crossed with the plane vector gives an in-plane perpendicular: AxisX yields AxisY,
        ' and AxisY yields the negative X axis.
        Dim upVector As Vector3D = Vector3D.Cross(Vector3D.AxisZ, planeVector)

        'Extension Lines
        gl.Begin(PrimitiveType.Lines)
        DrawGL(WorldToScreen(points(0)))
        DrawGL(WorldToScreen(extPt1))
        gl.[End]()

        gl.Begin(PrimitiveType.Lines)
        DrawGL(WorldToScreen(points(1)))
        DrawGL(WorldToScreen(extPt2))
        gl.[End]()

        'Dimension Line
        Dim s0 As New Segment3D(points(0), extPt1)
        ' Each extension line runs as a segment from its picked point to its overshooting end.
        Dim s1 As New Segment3D(points(1), extPt2)

        ' Projecting current onto both segments places the dimension line level with the cursor,
        ' short of the overshoot.
        Dim pt0 As Point3D = current.ProjectTo(s0)
        Dim pt1 As Point3D = current.ProjectTo(s1)

        gl.Begin(PrimitiveType.Lines)
        DrawGL(WorldToScreen(pt0))
        DrawGL(WorldToScreen(pt1))
        gl.[End]()

        ' The plane is anchored at the first point and kept in the field for use after the
        ' preview.
        drawingPlane = New Plane(points(0), planeVector, upVector)

        ' Color logic operations are turned off so the label is written in plain black rather than
        ' combined with the pixels already drawn.
        gl.Disable(glEnable.ColorLogicOp)
        Dim txt As String = "L " + extPt1.DistanceTo(extPt2).ToString("f3")
        ' The label sits at the mouse X; the mouse Y is converted to a distance from the control's
        ' bottom edge and raised by magnetRange.
        DrawText(mouseLocation.X, Height - mouseLocation.Y + magnetRange, txt, m_TextFont, Color.Black, ContentAlignment.BottomLeft)

        Exit Sub
' Resume Next continues with the statement after the one that failed, so the preview keeps going
' after a reported error.
err_:
        ShowErrorMessage(Err.Description, "Sub DrawInteractiveLinearDim", "Dimensioning.vb")
        Resume Next
    End Sub
    ''' <summary>
    ''' Each overload emits one vertex, so it only has effect between a Begin and its matching End.
    ''' </summary>
    Public Sub DrawGL(ByVal P As Point3D)
        gl.Vertex3d(P.X, P.Y, P.Z)
    End Sub
    Public Sub DrawGL(ByVal P As Point2D)
        gl.Vertex2d(P.X, P.Y)
    End Sub

    ''' <summary>
    ''' Previews a dimension parallel to the line through the first two points, offset toward the
    ''' cursor.
    ''' </summary>
    Private Sub DrawInteractiveAlignedDim()

        On Error GoTo err_

        If points.Count < 2 Then Exit Sub
        Dim p0 As Point3D = points(0), p1 As Point3D = points(1)
        ' If p1 lies left of or below p0 the two are exchanged through Swap; for example
        ' (0,5),(10,0) becomes (10,0),(0,5).
        If p1.X < p0.X OrElse p1.Y < p0.Y Then Swap(p0, p1)
        'Plane to draw the dimension on.
        Dim planeVector As New Vector3D(p0, p1)
        Dim upVector As Vector3D = Vector3D.Cross(Vector3D.AxisZ, planeVector)

        drawingPlane = New Plane(p0, planeVector, upVector)

        Dim v0 As New Vector2D(p0, p1)
        Dim v1 As New Vector2D(p0, current)
        ' +1 or -1 depending on which side of p0→p1 the cursor lies; it is 0 on the line itself,
        ' which collapses the offsets onto p0 and p1.
        Dim sign As Double = Math.Sign(Vector2D.SignedAngleBetween(v0, v1))

        Dim s As New Segment2D(p0, p1)
        ' Distance from the cursor to the measured segment, used as the offset of the dimension
        ' line.
        Dim d As Double = current.DistanceTo(s)

        ' Both ends shift by the same vector, so the label equals |p0p1|; for p0 (0,0) and p1
        ' (3,4) it reads "L 5.000" wherever the cursor is.
        extPt1 = p0 + sign * drawingPlane.AxisY * (d + dimTextHeight / 2)
        extPt2 = p1 + sign * drawingPlane.AxisY * (d + dimTextHeight / 2)

        ' The dimension line sits at distance d, half a dimTextHeight inside the extension ends.
        Dim pt1 As Point3D = p0 + sign * drawingPlane.AxisY * d
        Dim pt2 As Point3D = p1 + sign * drawingPlane.AxisY * d

        'Extension Lines
        gl.Begin(PrimitiveType.Lines)
        DrawGL(WorldToScreen(p0))
        DrawGL(WorldToScreen(extPt1))
        gl.[End]()

        gl.Begin(PrimitiveType.Lines)
        DrawGL(WorldToScreen(p1))
        DrawGL(WorldToScreen(extPt2))
        gl.[End]()

        'Dimension Line
        gl.Begin(PrimitiveType.Lines)
        DrawGL(WorldToScreen(pt1))
        DrawGL(WorldToScreen(pt2))
        gl.[End]()

        gl.Disable(glEnable.ColorLogicOp)
        Dim txt As String = "L " + extPt1.DistanceTo(extPt2).ToString("f3")
        DrawText(mouseLocation.X, Height - mouseLocation.Y + magnetRange, txt, m_TextFont, Color.Black, ContentAlignment.BottomLeft)

        Exit Sub
err_:
        ShowErrorMessage(Err.Description, "Sub DrawInteractiveAlignedDim", "Dimensioning.vb")
        Resume Next
    End Sub

    ''' <summary>
    ''' Handles only circle entities: marks the center and draws a line from it to the cursor. The
    ''' label is a radius, or a diameter when drawingDiametricDim is set.
    ''' </summary>
    Private Sub DrawInteractiveDiametricDim()
        On Error GoTo err_
        ' -1 means no entity is selected, so nothing is drawn.
        If selEntityIndex = -1 Then Exit Sub
        Dim entity As Entities.Entity = Entities(selEntityIndex)
        If TypeOf entity Is Entities.Circle Then
            Dim circle As Entities.Circle = TryCast(entity, Entities.Circle)

            'Dimension line
            DrawPositionMark(circle.Center)
            gl.Begin(PrimitiveType.Lines)
            DrawGL(WorldToScreen(circle.Center))
            DrawGL(WorldToScreen(current))
            gl.[End]()

            gl.Disable(glEnable.ColorLogicOp)
            Dim txt As String = "R" + circle.Radius.ToString("f3")
            ' For radius 2.5 the label is "R2.500" by default, or "Ø5.000" for a diametric
            ' dimension.
            If drawingDiametricDim Then txt = "Ø" + circle.Diameter.ToString("f3")
            DrawText(mouseLocation.X, Height - mouseLocation.Y + magnetRange, txt, m_TextFont, Color.Black, ContentAlignment.BottomLeft)
        End If

        Exit Sub
err_:
        ShowErrorMessage(Err.Description, "Sub DrawInteractiveDiametricDim", "Dimensioning.vb")
        Resume Next
    End Sub

    ''' <summary>
    ''' Handles only arc entities, drawing a center mark and a line to the cursor. The label is the
    ''' arc's domain length converted to degrees; a domain from 0 to π/2 reads "A 90.000°".
    ''' </summary>
    Private Sub DrawInteractiveAngularDim()
        On Error GoTo err_
        If selEntityIndex = -1 Then Exit Sub
        Dim entity As Entities.Entity = Entities(selEntityIndex)
        If TypeOf entity Is Entities.Arc Then
            Dim arc As Entities.Arc = TryCast(entity, Entities.Arc)

            'Dimension line
            DrawPositionMark(arc.Center)
            gl.Begin(PrimitiveType.Lines)
            DrawGL(WorldToScreen(arc.Center))
            DrawGL(WorldToScreen(current))
            gl.[End]()

            gl.Disable(glEnable.ColorLogicOp)
            Dim txt As String = "A " & RadToDeg(arc.Domain.Length).ToString("f3") + "°"
            DrawText(mouseLocation.X, Height - mouseLocation.Y + magnetRange, txt, m_TextFont, Color.Black, ContentAlignment.BottomLeft)
        End If

        Exit Sub
err_:
        ShowErrorMessage(Err.Description, "Sub DrawInteractiveAngularDim", "Dimensioning.vb")
        Resume Next
    End Sub

    ''' <summary>
    ''' Reading returns the stored flag. Writing is ignored while sOptionsDirectory is empty;
    ''' otherwise it stores the value, resets ActionMode to None and sets the default cursor in both
    ''' branches.
    ''' </summary>
    Public Property CommandSelectByPick() As Boolean
        Get
            Return m_CommandSelectByPick
        End Get
        Set(ByVal value As Boolean)
            ' Any error inside the setter is skipped silently.
            On Error Resume Next
            If Len(sOptionsDirectory) = 0 Then Exit Property
            m_CommandSelectByPick = value
            ActionMode = actionType.None
            If value Then
                Me.Cursor = Cursors.Default
            Else
                Me.Cursor = Cursors.Default
            End If
        End Set
    End Property

    Public Property bIsChanged() As Boolean
        Get
            Return m_bIsChanged
        End Get
        Set(ByVal value As Boolean)
            m_bIsChanged = value
        End Set
    End Property

    ''' <summary>
    ''' Resets the viewport to its starting state and ensures the two layers this class uses exist.
    ''' </summary>
    Public Sub Init()
        Dim Layer2DFound As Boolean
        On Error GoTo err_

        ' The view type and projection are stored in fields here, not applied to the viewport.
        ShowDrawing = False
        MyViewType = viewType.Isometric
        MyProjectionMode = projectionType.Perspective

        bNoPositionMark = True
        PressPullOn = True
        ' ClearAll runs before the grid, plane and layer setup, so those settings are applied
        ' after the clear.
        ClearAll()

        ' The grid starts hidden with a step of 1.0.
        Grid.Visible = False
        Grid.Step = 1.0
        Grid.MajorLinesEvery = 0
        ' RGB returns an OLE color integer, hence ColorTranslator.FromOle; alpha 127 makes the
        ' color half transparent.
        MyGridColor = Color.FromArgb(127, ColorTranslator.FromOle(RGB(216, 232, 237)))
        MyGridColorBorder = Color.FromArgb(127, ColorTranslator.FromOle(RGB(77, 180, 214)))
        ' Grid lines, major lines and both axes all get the same color, so the axes do not stand
        ' out.
        Grid.LineColor = MyGridColor
        Grid.MajorLineColor = MyGridColor
        Grid.ColorAxisX = MyGridColor
        Grid.ColorAxisY = MyGridColor

        ' The drawing plane starts as XY at the world origin and becomes the grid plane before
        ' InitUCS runs.
        mPlane = Plane.XY
        mPlane.Origin = New Point3D(0, 0, 0)
        SetGridPlane(mPlane)
        InitUCS()

        FacePoints = Nothing

        ' The 3D layer index stays at 0; the 2D index is replaced once the named layer is found or
        ' created.
        m_3DLayer = 0
        m_2DLayer = 0
        Dim i As Integer

        'Set "PRODUCTION_DRAWING" Layer
        Dim l2DLayerName As String = "PRODUCTION_DRAWING"
        ' Loops i from 1, so Layers is read at i-1 and the first matching name wins.
        For i = 1 To Layers.Count
            If Layers(i - 1).Name = l2DLayerName Then
                m_2DLayer = i - 1
                Layer2DFound = True
                Exit For
            End If
        Next
        ' When no layer has the name, a new one is appended and its index is Layers.Count - 1.
        If Not Layer2DFound Then Dim oLayer As New Layer(l2DLayerName, Color.Black, False) : Layers.Add(oLayer) : m_2DLayer = Layers.Count - 1
        ' Only the 3D layer is shown, and m_CurrentLayer takes its name in upper case.
        Layers(m_3DLayer).Visible = True : Layers(m_2DLayer).Visible = False : m_CurrentLayer = UCase(Layers(m_3DLayer).Name)

        'Load Current_View, Top Drawing
        If pcr_sheetsize = 0 And pcr_projection = 0 Then

            pcr_sheetsize = 1
            pcr_projection = 1
            pcd_front = False
            ' Of the view flags, only the top view is enabled before ClearDrawingsData runs.
            pcd_top = True
            pcd_bottom = False
            pcd_left_side = False
            pcd_right_side = False
            pcd_rear = False
            pcd_isometric = False
            ClearDrawingsData()

        End If

        Exit Sub
' Errors are reported and Init carries on with the next statement, so later setup still runs.
err_:
        ShowErrorMessage(Err.Description, "Sub Init", "DraftingViewportLayout.vb")
        Resume Next
    End Sub
End Class

End Namespace
