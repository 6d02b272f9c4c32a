' Draws screen-space overlay lines and labels with immediate-mode OpenGL, and provides 2D drafting
' helpers that act on the entities of m_CurrentLayer. Most overlay routines take cached
' world-space line collections, project each end through WorldToScreen, and emit one GL_LINES pair
' per segment. The nearest-edge routine instead draws its stored points directly, then reuses the
' edge-arc routine in the highlight colour. The manipulator routine writes live translate, scale
' or rotate readouts into Label2 near the mouse. The entity helpers select, deselect, count or
' merge curves, and GetPolylineOffset maps vertices into working-plane coordinates, offsets them
' through oMath and maps the result back.
Imports OpenGL

Namespace DraftingViewportLayoutNameSpace
Partial Friend Class DraftingViewportLayout
    Inherits devDept.Eyeshot.ViewportLayout

#Region "Overlay"

    ''' <summary>
    ''' Colours are set by position in DatumAxisines: index 0 is red, 1 is green and 2 is blue.
    ''' Later indices make no colour call, so they keep whatever colour is current, blue after index
    ''' 2. With On Error Resume Next, a failing statement is skipped and drawing continues with the
    ''' next one.
    ''' </summary>
    Private Sub DrawOverlayDatumAxisLines()
        Dim StartPoint As devDept.Geometry.Point2D = Nothing
        Dim EndPoint As devDept.Geometry.Point2D = Nothing
        Dim TransformedStartPoint As devDept.Geometry.Point2D = Nothing
        Dim TransformedEndPoint As devDept.Geometry.Point2D = Nothing
        Dim colorp As devDept.Graphics.ColorBGRA
        Dim i As Integer
        'Drawing axis line 
        On Error Resume Next

        ' The datum overlay is suppressed entirely while ShowDrawing is True.
        If ShowDrawing = True Then Exit Sub

        If DatumAxisines Is Nothing = False Then

            For i = 0 To DatumAxisines.Count - 1

                If i = 0 Then
                    gl.Color3ub(Color.Red.R, Color.Red.G, Color.Red.B)
                ElseIf i = 1 Then
                    gl.Color3ub(Color.Green.R, Color.Green.G, Color.Green.B)
                ElseIf i = 2 Then
                    gl.Color3ub(Color.Blue.R, Color.Blue.G, Color.Blue.B)
                End If

                gl.LineWidth(3)

                ' Each segment gets its own Begin/End pair, so one failed projection affects only
                ' that segment's vertices.
                gl.Begin(OpenGL.gl.LINES)
                StartPoint = WorldToScreen(DatumAxisines.Item(i).StartPoint)
                EndPoint = WorldToScreen(DatumAxisines.Item(i).EndPoint)
                gl.Vertex2d(StartPoint.X, StartPoint.Y)
                gl.Vertex2d(EndPoint.X, EndPoint.Y)
                gl.End()
                ' Every datum line gets the translated DATUM_PLANE caption, placed 10 units along
                ' screen Y from the projected start point.
                DrawText(StartPoint.X, StartPoint.Y + 10, g_oTranslator.GetText("DATUM_PLANE"), m_TextFont, Color.Yellow, ContentAlignment.BottomLeft)

            Next
        End If

    End Sub
    ''' <summary>
    ''' Only AxisLines(1) and AxisLines(2) are visited; any other index is never drawn. Within each
    ''' set, lines use the same red/green/blue order as the datum axes.
    ''' </summary>
    Private Sub DrawOverlayAssembleAxisLines()
        Dim StartPoint As devDept.Geometry.Point2D = Nothing
        Dim EndPoint As devDept.Geometry.Point2D = Nothing
        Dim TransformedStartPoint As devDept.Geometry.Point2D = Nothing
        Dim TransformedEndPoint As devDept.Geometry.Point2D = Nothing
        Dim colorp As devDept.Graphics.ColorBGRA
        Dim i, j As Integer
        'Drawing axis line 
        On Error Resume Next

        For i = 1 To 2

            If AxisLines(i) Is Nothing = False Then

                For j = 0 To AxisLines(i).Count - 1

                    If j = 0 Then
                        gl.Color3ub(Color.Red.R, Color.Red.G, Color.Red.B)
                    ElseIf j = 1 Then
                        gl.Color3ub(Color.Green.R, Color.Green.G, Color.Green.B)
                    ElseIf j = 2 Then
                        gl.Color3ub(Color.Blue.R, Color.Blue.G, Color.Blue.B)
                    End If

                    gl.LineWidth(3)

                    gl.Begin(OpenGL.gl.LINES)
                    StartPoint = WorldToScreen(AxisLines(i).Item(j).StartPoint)
                    EndPoint = WorldToScreen(AxisLines(i).Item(j).EndPoint)
                    gl.Vertex2d(StartPoint.X, StartPoint.Y)
                    gl.Vertex2d(EndPoint.X, EndPoint.Y)
                    gl.End()


                    ' Only the first line of each set is labelled, with the set number. Str(1)
                    ' yields " 1" with a leading sign space, and Trim reduces it to "1".
                    If j = 0 Then DrawText(StartPoint.X, StartPoint.Y + 10, Trim(Str(i)), m_TextFont, Color.Yellow, ContentAlignment.BottomLeft)
                Next
            End If
        Next
    End Sub
    ''' <summary>
    ''' Draws every EdgeArc segment in the caller's colour at width 2, projecting both ends through
    ''' WorldToScreen. DrawOverlayNearestEdge calls it with HighlightColor.
    ''' </summary>
    Private Sub DrawOverlayEdgeArc(ByVal MyColor As Color)
        Dim StartPoint As devDept.Geometry.Point2D = Nothing
        Dim EndPoint As devDept.Geometry.Point2D = Nothing
        Dim TransformedStartPoint As devDept.Geometry.Point2D = Nothing
        Dim TransformedEndPoint As devDept.Geometry.Point2D = Nothing
        Dim colorp As devDept.Graphics.ColorBGRA
        Dim i As Integer
        On Error Resume Next

        If EdgeArc Is Nothing = False Then
            For i = 0 To EdgeArc.Count - 1

                gl.Color3ub(MyColor.R, MyColor.G, MyColor.B)
                gl.LineWidth(2)

                gl.Begin(OpenGL.gl.LINES)
                StartPoint = WorldToScreen(EdgeArc.Item(i).StartPoint)
                EndPoint = WorldToScreen(EdgeArc.Item(i).EndPoint)
                gl.Vertex2d(StartPoint.X, StartPoint.Y)
                gl.Vertex2d(EndPoint.X, EndPoint.Y)
                gl.End()

            Next
        End If
    End Sub
    Private Sub DrawOverlayNearestEdge()
        Dim colorp As devDept.Graphics.ColorBGRA
        Dim i As Integer
        On Error Resume Next

        ' Highlighting happens only while an edge-selection or edge-or-face selection command is
        ' active.
        If CommandSelectEdge = True Or CommandSelectEdgeOrFace = True Then

            If nearestEdge Is Nothing = False Then

                gl.Color3ub(HighlightColor.R, HighlightColor.G, HighlightColor.B)
                gl.LineWidth(2)

                gl.Begin(OpenGL.gl.LINES)
                ' Unlike the other overlay routines, nearestEdge.P0 and P1 go to Vertex2d without
                ' passing through WorldToScreen.
                gl.Vertex2d(nearestEdge.P0.X, nearestEdge.P0.Y)
                gl.Vertex2d(nearestEdge.P1.X, nearestEdge.P1.Y)
                gl.End()

                ' Whenever a nearest edge is drawn, the EdgeArc segments are also drawn in the
                ' same highlight colour.
                DrawOverlayEdgeArc(HighlightColor)

            End If
        End If

    End Sub
    ''' <summary>
    ''' Draws the NearsetFaceLines segments in HighlightColor at width 2. DrawOverlayFaceLines does
    ''' the same for FaceLines but in SelectionColor.
    ''' </summary>
    Private Sub DrawOverlayNearsetFaceLines()
        Dim StartPoint As devDept.Geometry.Point2D = Nothing
        Dim EndPoint As devDept.Geometry.Point2D = Nothing
        Dim TransformedStartPoint As devDept.Geometry.Point2D = Nothing
        Dim TransformedEndPoint As devDept.Geometry.Point2D = Nothing
        Dim colorp As devDept.Graphics.ColorBGRA
        Dim i As Integer
        On Error Resume Next

        If NearsetFaceLines Is Nothing = False Then
            For i = 0 To NearsetFaceLines.Count - 1

                gl.Color3ub(HighlightColor.R, HighlightColor.G, HighlightColor.B)
                gl.LineWidth(2)

                gl.Begin(OpenGL.gl.LINES)
                StartPoint = WorldToScreen(NearsetFaceLines.Item(i).StartPoint)
                EndPoint = WorldToScreen(NearsetFaceLines.Item(i).EndPoint)
                gl.Vertex2d(StartPoint.X, StartPoint.Y)
                gl.Vertex2d(EndPoint.X, EndPoint.Y)
                gl.End()

            Next
        End If
    End Sub
    Private Sub DrawOverlayFaceLines()
        Dim StartPoint As devDept.Geometry.Point2D = Nothing
        Dim EndPoint As devDept.Geometry.Point2D = Nothing
        Dim TransformedStartPoint As devDept.Geometry.Point2D = Nothing
        Dim TransformedEndPoint As devDept.Geometry.Point2D = Nothing
        Dim colorp As devDept.Graphics.ColorBGRA
        Dim i As Integer
        On Error Resume Next

        If FaceLines Is Nothing = False Then
            For i = 0 To FaceLines.Count - 1

                gl.Color3ub(SelectionColor.R, SelectionColor.G, SelectionColor.B)
                gl.LineWidth(2)

                gl.Begin(OpenGL.gl.LINES)
                StartPoint = WorldToScreen(FaceLines.Item(i).StartPoint)
                EndPoint = WorldToScreen(FaceLines.Item(i).EndPoint)
                gl.Vertex2d(StartPoint.X, StartPoint.Y)
                gl.Vertex2d(EndPoint.X, EndPoint.Y)
                gl.End()

            Next
        End If
    End Sub
    Private Sub DrawOverlayObjectManipulator()
        Dim strformat As String = sF2
        Dim LabelOffset As Double = 100
        Dim LabelOffsetY As Double = 30
        ' Busy is Static, so it is shared across calls; a call made while a previous one is still
        ' running returns at once without touching the label.
        Static Busy As Boolean

        If Busy = True Then
            Exit Sub
        Else
            Busy = True
        End If

        If CommandObjectManipulator = True Then
            If bObjectManipulatorDrag = True Then

                ' Places the label 100 units right of and 30 units below the mouse, so a mouse at
                ' (400, 250) puts it at (500, 280).
                Label2.Left = mouseLocation.X + LabelOffset
                Label2.Top = mouseLocation.Y + LabelOffsetY

                If ObjectManipulatoractionType = devDept.Eyeshot.ObjectManipulator.actionType.Translate Then

                    Dim DstX As Double
                    Dim DstY As Double
                    Dim DstZ As Double
                    Dim unitX As Double
                    Dim unitY As Double
                    Dim unitZ As Double
                    DecomposeObjectManipulatorMatrix(Me.ObjectManipulator.Transformation, unitX, unitY, unitZ, DstX, DstY, DstZ)

                    ' Shows displacement relative to ObjectManipulatorOriginPosition, not absolute
                    ' position. For example, DstX 125.5 with an origin X of 100 is shown as DX =
                    ' 25.5, formatted with sF2.
                    DstX -= ObjectManipulatorOriginPosition.X
                    DstY -= ObjectManipulatorOriginPosition.Y
                    DstZ -= ObjectManipulatorOriginPosition.Z

                    Label2.Text = Convert.ToString("DX = " & DstX.ToString(strformat) & " / DY = " & DstY.ToString(strformat) & " / DZ = " & DstZ.ToString(strformat))

                ElseIf ObjectManipulatoractionType = devDept.Eyeshot.ObjectManipulator.actionType.Scale Then

                    ' A scale drag reports one distance, labelled by the active axis. If the axis
                    ' matches none of X, Y or Z, sText stays empty and the label is cleared.
                    Dim Distance As Double = GetAxisTransformationTranslation()
                    Dim sText As String = ""

                    If ObjectManipulatoractionAxis = devDept.Geometry.Vector3D.AxisX Then

                        sText = sText & "DX = " & Distance.ToString(strformat)

                    ElseIf ObjectManipulatoractionAxis = devDept.Geometry.Vector3D.AxisY Then

                        sText = sText & "DY = " & Distance.ToString(strformat)

                    ElseIf ObjectManipulatoractionAxis = devDept.Geometry.Vector3D.AxisZ Then

                        sText = sText & "DZ = " & Distance.ToString(strformat)
                    End If

                    Label2.Text = sText

                ElseIf ObjectManipulatoractionType = devDept.Eyeshot.ObjectManipulator.actionType.Rotate Then

                    ' If the rotation axis matches none of X, Y or Z, no branch runs and the label
                    ' keeps its previous text.
                    Dim Angle As Double = GetAxisTransformationRotation()


                    If ObjectManipulatoractionAxis = devDept.Geometry.Vector3D.AxisX Then

                        Label2.Text = Convert.ToString("Angle X = " & Angle.ToString(strformat))

                    ElseIf ObjectManipulatoractionAxis = devDept.Geometry.Vector3D.AxisY Then

                        Label2.Text = Convert.ToString("Angle Y = " & Angle.ToString(strformat))

                    ElseIf ObjectManipulatoractionAxis = devDept.Geometry.Vector3D.AxisZ Then

                        Label2.Text = Convert.ToString("Angle Z = " & Angle.ToString(strformat))
                    End If

                End If

                ' Refresh repaints the label immediately rather than waiting for the next paint
                ' cycle.
                Label2.Refresh()

            End If

        End If

        Busy = False

    End Sub

#End Region
    ''' <summary>
    ''' Merges the selected curves on the current layer into one CompositeCurve and adds it through
    ''' AddAndRefresh. Existing CompositeCurves are left untouched.
    ''' </summary>
    Public Sub CreateCompositeCurve()
        On Error GoTo PROC_ERR
        Dim oCompositeCurve As devDept.Eyeshot.Entities.CompositeCurve
        Dim CurveCollection As New List(Of devDept.Eyeshot.Entities.ICurve)
        Dim sLayername As String = ""

        ' The loop runs backwards so that RemoveAt(i) shifts only entities already visited. Curves
        ' therefore enter CurveCollection in reverse entity order.
        For i = Me.Entities.Count - 1 To 0 Step -1
            Dim e As devDept.Eyeshot.Entities.Entity = Me.Entities(i)
            sLayername = GetLayerName(e)
            If sLayername = m_CurrentLayer Then
                If e.Selected Then
                    If TypeOf e Is devDept.Eyeshot.Entities.ICurve Then
                        If Not TypeOf e Is devDept.Eyeshot.Entities.CompositeCurve Then
                            CurveCollection.Add(e)
                            Me.Entities.RemoveAt(i)
                        End If
                    End If
                End If
            End If

        Next
        ' No composite is built when nothing qualified, so an empty selection leaves Entities
        ' unchanged.
        If CurveCollection.Count > 0 Then
            oCompositeCurve = New devDept.Eyeshot.Entities.CompositeCurve(CurveCollection)
            AddAndRefresh(oCompositeCurve, m_CurrentLayer, m_CurrentSolidColor)
        End If
        Exit Sub
' If any curves were already removed, the handler puts them back by appending them to the end of
' Entities, not at their old positions, then clears the list and repaints. With nothing collected,
' Resume Next continues after the failing statement.
PROC_ERR:
        ShowErrorMessage(Err.Description, "Sub CreateCompositeCurve", "DraftingViewportLayout.vb")
        If CurveCollection.Count > 0 Then
            For Each c As devDept.Eyeshot.Entities.ICurve In CurveCollection
                Me.Entities.Add(DirectCast(c, devDept.Eyeshot.Entities.Entity))
            Next
            CurveCollection.Clear()
            Me.Invalidate()
            Exit Sub
        End If
        Resume Next
    End Sub
    ''' <summary>
    ''' Clears the whole selection across all layers first. It then selects selectable Line,
    ''' LinearPath, Arc, Circle, Ellipse, Curve and CompositeCurve entities on the current layer,
    ''' and returns how many it selected. Points are not selected.
    ''' </summary>
    Public Function SelectAll2D() As Integer
        On Error GoTo PROC_ERR
        SelectAll2D = 0
        Dim count As Integer
        Dim sLayername As String = ""
        Me.Entities.ClearSelection()

        For i = 0 To Me.Entities.Count - 1
            Dim e As devDept.Eyeshot.Entities.Entity = Me.Entities(i)
            sLayername = GetLayerName(e)
            If e.Selectable = True Then
                If sLayername = m_CurrentLayer Then
                    If TypeOf e Is devDept.Eyeshot.Entities.Line Then
                        e.Selected = True : count += 1
                    ElseIf TypeOf e Is devDept.Eyeshot.Entities.LinearPath Then
                        e.Selected = True : count += 1
                    ElseIf TypeOf e Is devDept.Eyeshot.Entities.Arc Then
                        e.Selected = True : count += 1
                    ElseIf TypeOf e Is devDept.Eyeshot.Entities.Circle Then
                        e.Selected = True : count += 1
                    ElseIf TypeOf e Is devDept.Eyeshot.Entities.Ellipse Then
                        e.Selected = True : count += 1
                    ElseIf TypeOf e Is devDept.Eyeshot.Entities.Curve Then
                        e.Selected = True : count += 1
                    ElseIf TypeOf e Is devDept.Eyeshot.Entities.CompositeCurve Then
                        e.Selected = True : count += 1
                    End If

                End If
            End If
        Next

        Me.Invalidate()
        SelectAll2D = count
        Exit Function
' After an error, Resume Next carries on with the following statement, so one bad entity does not
' stop the loop.
PROC_ERR:
        ShowErrorMessage(Err.Description, "Function SelectAll2D", "DraftingViewportLayout.vb")
        Resume Next
    End Function
    ''' <summary>
    ''' Returns True at the first current-layer entity that is not a Point or one of the curve types
    ''' listed below; an empty layer or an all-2D layer gives False. Entities on other layers are
    ''' ignored.
    ''' </summary>
    Public Function Has3DEntities() As Boolean
        On Error GoTo PROC_ERR
        Dim sLayername As String = ""

        For i = 0 To Me.Entities.Count - 1
            Dim e As devDept.Eyeshot.Entities.Entity = Me.Entities(i)
            sLayername = GetLayerName(e)
            If sLayername = m_CurrentLayer Then
                ' The empty branches mark the 2D types, which are skipped; only the Else branch
                ' counts as 3D.
                If TypeOf e Is devDept.Eyeshot.Entities.Point Then
                ElseIf TypeOf e Is devDept.Eyeshot.Entities.Line Then
                ElseIf TypeOf e Is devDept.Eyeshot.Entities.LinearPath Then
                ElseIf TypeOf e Is devDept.Eyeshot.Entities.Arc Then
                ElseIf TypeOf e Is devDept.Eyeshot.Entities.Circle Then
                ElseIf TypeOf e Is devDept.Eyeshot.Entities.Ellipse Then
                ElseIf TypeOf e Is devDept.Eyeshot.Entities.Curve Then
                ElseIf TypeOf e Is devDept.Eyeshot.Entities.CompositeCurve Then
                Else
                    Return True
                End If
            End If
        Next
        Return False
PROC_ERR:
        ShowErrorMessage(Err.Description, "Function Has3DEntities", "DraftingViewportLayout.vb")
        Resume Next
    End Function
    ''' <summary>
    ''' Deselects selectable, selected entities on the current layer that are not Points or one of
    ''' the listed 2D curve types, and returns how many were deselected. Other layers and 2D
    ''' entities keep their selection state.
    ''' </summary>
    Public Function DeSelectAll3D() As Integer
        On Error GoTo PROC_ERR
        DeSelectAll3D = 0
        Dim count As Integer

        For i = 0 To Me.Entities.Count - 1
            Dim e As devDept.Eyeshot.Entities.Entity = Me.Entities(i)
            Dim sLayername As String = ""
            If e.Selectable = True Then
                sLayername = GetLayerName(e)
                If e.Selected = True Then
                    If sLayername = m_CurrentLayer Then
                        If TypeOf e Is devDept.Eyeshot.Entities.Point Then
                        ElseIf TypeOf e Is devDept.Eyeshot.Entities.Line Then
                        ElseIf TypeOf e Is devDept.Eyeshot.Entities.LinearPath Then
                        ElseIf TypeOf e Is devDept.Eyeshot.Entities.Arc Then
                        ElseIf TypeOf e Is devDept.Eyeshot.Entities.Circle Then
                        ElseIf TypeOf e Is devDept.Eyeshot.Entities.Ellipse Then
                        ElseIf TypeOf e Is devDept.Eyeshot.Entities.Curve Then
                        ElseIf TypeOf e Is devDept.Eyeshot.Entities.CompositeCurve Then
                        Else
                            e.Selected = False : count += 1
                        End If
                    End If
                End If
            End If
        Next
        Me.Invalidate()
        DeSelectAll3D = count
        Exit Function
PROC_ERR:
        ShowErrorMessage(Err.Description, "Function DeSelectAll3D", "DraftingViewportLayout.vb")
        Resume Next
    End Function
    ''' <summary>
    ''' Returns the value of ne after it is passed to GetSelectedEntity. ne starts at 0, so the
    ''' result is 0 if that call leaves it unchanged.
    ''' </summary>
    Public Function SelectedNumber() As Integer
        On Error GoTo PROC_ERR
        Dim ne, nl As Integer
        ne = 0 : nl = 0
        GetSelectedEntity(ne)
        SelectedNumber = ne
        Exit Function
PROC_ERR:
        ShowErrorMessage(Err.Description, "Function SelectedNumber", "DraftingViewportLayout.vb")
        Resume Next
    End Function
    ''' <summary>
    ''' Builds an offset copy of a polyline in working-plane coordinates, using mP1 to choose the
    ''' side. The x, y and z arrays are 1-based, so slot 0 is allocated but left at 0. Returns
    ''' Nothing for a zero distance, a self-crossing open path or a failed offset.
    ''' </summary>
    Private Function GetPolylineOffset(ByVal mP1 As devDept.Geometry.Point3D, ByVal OffsetDistance As Double, ByVal Vertices() As devDept.Geometry.Point3D) As devDept.Eyeshot.Entities.LinearPath
        On Error GoTo PROC_ERR
        Dim i As Integer, CrossSect As Integer
        Dim NumberVertices As Integer
        Dim ANZpunkte As Short
        Dim Par As devDept.Geometry.Point3D
        Dim CoOK As Boolean
        Dim x(), y(), z() As Double
        Dim xOffset(), yOffset(), zOffset() As Double
        Dim m As Integer = 0
        Dim oLinearPath As devDept.Eyeshot.Entities.LinearPath
        Dim myVertices() As devDept.Geometry.Point3D
        Dim T1 As devDept.Geometry.Point3D
        If OffsetDistance = 0 Then
            GetPolylineOffset = Nothing
            Exit Function
        End If
        ' Gives the output arrays one element each so that CopyInOut receives allocated arrays.
        ReDim xOffset(0) : ReDim yOffset(0) : ReDim zOffset(0)
        Par = GetWorkingPlanePoint(mP1)
        NumberVertices = Vertices.Count
        ' ReDim x(N) allocates N+1 slots, indices 0 to N, so vertex k of Vertices lands at index
        ' k+1 after projection to the working plane.
        ReDim x(NumberVertices), y(NumberVertices), z(NumberVertices)

        For i = 1 To NumberVertices
            T1 = GetWorkingPlanePoint(Vertices(i - 1))
            x(i) = T1.X
            y(i) = T1.Y
            z(i) = T1.Z
        Next
        ' ANZpunkte is passed to CopyInOut as the side selector: 1 when the pick point lies inside
        ' the polygon, 2 when it lies outside.
        If oMath.PointInPolygon(Par.X, Par.Y, x, y) = True Then
            ANZpunkte = 1
        Else
            ANZpunkte = 2
        End If
        ' A closed path whose last point repeats the first has the duplicate dropped before
        ' offsetting. Only open paths are tested for crossings.
        Dim sameEndPoint As Boolean = oMath.FnSamePoint(x(1), y(1), x(NumberVertices), y(NumberVertices)) = 1
        If sameEndPoint Then
            ReDim Preserve x(NumberVertices - 1), y(NumberVertices - 1), z(NumberVertices - 1)
        ElseIf oMath.CrossVertices(x, y) Then
            GetPolylineOffset = Nothing
            Exit Function
        End If

        CoOK = oMath.CopyInOut(OffsetDistance, ANZpunkte, x, y, z, xOffset, yOffset, zOffset)
        If CoOK = True Then
            ' NumberVertices becomes the upper bound of the offset array, which is also its last
            ' 1-based index.
            NumberVertices = UboundDblX(xOffset)
            If sameEndPoint = True Then
                ' For a closed path, point 1 is appended again to re-close the loop. A four-point
                ' result with upper bound 4 becomes five points, with point 5 equal to point 1.
                NumberVertices = NumberVertices + 1
                ReDim Preserve xOffset(NumberVertices), yOffset(NumberVertices), zOffset(NumberVertices)
                xOffset(NumberVertices) = xOffset(1)
                yOffset(NumberVertices) = yOffset(1)
                zOffset(NumberVertices) = zOffset(1)
            End If
            If sameEndPoint Then
                ReDim myVertices(NumberVertices - 1)
                For i = 1 To NumberVertices
                    Dim myVertex As devDept.Geometry.Point3D = New devDept.Geometry.Point3D(xOffset(i), yOffset(i), zOffset(i))
                    myVertices(i - 1) = GetRealPlanePoint(myVertex)
                Next
            Else
                ReDim myVertices(NumberVertices - 1)
                m = 0
                ' For an open path, the last offset point is placed first, followed by points 1 to
                ' N-1. An upper bound of 4 with points a1 to a4 yields the order a4, a1, a2, a3.
                Dim myVertex As devDept.Geometry.Point3D = New devDept.Geometry.Point3D(xOffset(NumberVertices), yOffset(NumberVertices), zOffset(NumberVertices))
                myVertices(m) = GetRealPlanePoint(myVertex)

                m += 1
                For i = 1 To NumberVertices - 1
                    myVertex = New devDept.Geometry.Point3D(xOffset(i), yOffset(i), zOffset(i))
                    myVertices(m) = GetRealPlanePoint(myVertex)
                    m += 1
                Next
            End If

            ' Every output vertex has been mapped back through GetRealPlanePoint, so the
            ' LinearPath is in real-plane coordinates, not working-plane ones.
            oLinearPath = New devDept.Eyeshot.Entities.LinearPath(myVertices)
            GetPolylineOffset = oLinearPath
        Else
            GetPolylineOffset = Nothing
        End If
        Exit Function
PROC_ERR:
        ShowErrorMessage(Err.Description, "Function GetPolylineOffset", "DraftingViewportLayout.vb")
        Resume Next
    End Function

End Class
End Namespace
