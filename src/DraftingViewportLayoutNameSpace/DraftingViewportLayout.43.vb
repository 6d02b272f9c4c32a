' Paints the dynamic-input overlay beside the cursor in the drafting viewport: a column of
' labelled values such as coordinates, angles, lengths, radii and counts that follow the mouse,
' plus one editable TextBox1 and one Button1 that move onto the row being edited. ShowTextBoxes
' tests the active command flags and the number of collected points in a fixed order and handles
' only the first case that matches; each case jumps to EndSub when done. Each value comes from the
' live cursor position unless TextBoxValues already holds text for that row, so typed input
' replaces the tracked value. State is shared with the rest of the class through fields such as
' TextBoxCurrentIndex, TextBoxMaxIndex, TextBoxValues, TextBoxIsVisible and sMessages.
#Region " Imports "

Imports devDept.Eyeshot
Imports devDept.Eyeshot.Entities
Imports devDept.Geometry
Imports devDept.Graphics
Imports Altair = devDept.Eyeshot.Entities
Imports System.Math

#End Region 'Imports

Namespace DraftingViewportLayoutNameSpace
Partial Friend Class DraftingViewportLayout
    Inherits devDept.Eyeshot.ViewportLayout



    ''' <summary>
    ''' Draws the input rows for the current command at mouseLoc (screen pixels) and places the
    ''' single text box or OK button on row TextBoxCurrentIndex; MyCurrent is the cursor in world
    ''' coordinates, used to derive the default values. Row i shows sMessages(i) &amp; sValues(i).
    ''' Index TextBoxMaxIndex is reserved for the OK button, so data rows run from 1 to
    ''' TextBoxMaxIndex - 1. Some cases write results back into class fields (RevolveSlices,
    ''' ExtrudeZ, ExtrudeSurfDist, dRotAngle, ScaleFactor, TextBoxValues), which stay readable after
    ''' the call.
    ''' </summary>
    Public Sub ShowTextBoxes(ByVal mouseLoc As System.Drawing.Point, ByVal MyCurrent As Point3D)
        ' dOk receives the fillet or chamfer distance measured near the end of the method.
        Dim dOk As Double
        ' Filled by DecomposeObjectManipulatorMatrix in the manipulator block; the move components
        ' are then made relative to the manipulator origin.
        Dim dObjMoveX As Double, dObjMoveY As Double, dObjMoveZ As Double
        Dim dObjDirX As Double, dObjDirY As Double, dObjDirZ As Double
        Dim oObjDirZ As Vector3D, oObjMoveZ As Vector3D
        Dim bShortcutInputWantToDrawExtrudeOnZ As Boolean

        ' Re-entrancy guard kept across calls. It is set before any work and cleared only at
        ' EndSub, so a nested call that arrives while this one is still running (for example from
        ' an event raised by Focus or Refresh) returns at once.
        Static bIsExecuting As Boolean
        ' iXOffset holds the extra horizontal button offset in the arc-radius and fillet/chamfer
        ' blocks.
        Dim i As Integer, iXOffset As Long

        ' A runtime error, such as indexing an empty points list or writing past the end of
        ' sValues, goes to ErrHandler. The handler reports it and resumes after the failing
        ' statement, so execution normally still reaches EndSub and clears bIsExecuting.
        On Error GoTo ErrHandler

        ' iX is the horizontal gap in pixels between the cursor and the labels, and iY is the row
        ' spacing: row n (counting from 1) is drawn (n - 1) * iY pixels below row 1.
        Dim iX As Long = 22, iY As Long = 25
        ' Together with TEXTBOX_TOP these give the text box top for row 1 as yTop + mouseLoc.Y +
        ' 1.5 * 25 - 3, that is yTop + mouseLoc.Y + 34.5; each further row adds iY.
        Const TEXTBOX_HEIGHT = 3
        Const TEXTBOX_TOP = 1.5
        Dim sValues() As String
        ' dAngle and dRadius are reused as plain signed offsets in the array, rectangle and move
        ' blocks; dAngOldAnnot is the reference inclination for the arc sweep.
        Dim dAngle As Double, dAngOldAnnot As Double, dAngNewAnnot As Double, dLength As Double, dRadius As Double
        Dim dXWorkPlane As Double, dYWorkPlane As Double

        ' Nothing can be shown without both controls. These exits come before bIsExecuting is set,
        ' so they leave the guard untouched.
        If TextBox1 Is Nothing Then Exit Sub
        If Button1 Is Nothing Then Exit Sub
        If bIsExecuting Then Exit Sub

        bIsExecuting = True
        ' A max index of 0 means no input is wanted, and bPauseTextBoxes suspends the overlay;
        ' both hide the two controls and leave through EndSub so the guard is cleared.
        If TextBoxMaxIndex = 0 Or bPauseTextBoxes Then
            TextBox1.Visible = False
            Button1.Visible = False
            GoTo EndSub
        Else
            ' Focusing the text box on every call keeps keyboard input going to the overlay while
            ' the mouse moves; the blocks below move focus to the button once the last index is
            ' reached.
            TextBox1.Focus()
        End If

        ' sValues gets indices 0 to TextBoxMaxIndex - 1. That covers every data row, because the
        ' last index belongs to the button. With TextBoxMaxIndex = 3, rows 1 and 2 are values and
        ' index 3 is the OK button; index 0 stays unused. sMessages is reallocated to 0..10 on
        ' each call, so labels from the previous command do not carry over.
        ReDim sValues(TextBoxMaxIndex - 1)
        ReDim sMessages(10)

        ' Fillet-radius dialog: a single row whose default is ArcFilletRadius, with the OK button
        ' on index 2. Like every block below, this one ends with GoTo EndSub, so the order of
        ' these If blocks decides which case wins when several flags are set at once.
        If Dialog_ArcFilletRadius Or Dialog_FaceFilletRadius Or Dialog_EdgeFilletRadius Then
            sMessages(1) = ModGeneral.g_oTranslator.GetText("ARC_FILLET_RADIUS") & " = "
            ' A non-empty TextBoxValues entry holds what the user already typed for that row.
            ' Here, and in the other blocks that follow this pattern, it takes precedence over the
            ' computed default.
            If TextBoxValues(1) <> "" Then
                sValues(1) = TextBoxValues(1)
            Else
                ' ArcFilletRadius is formatted with the sF2 format string; sF0 is used further
                ' down for whole-number counts.
                sValues(1) = ArcFilletRadius.ToString(sF2)
            End If
            ' DrawText takes y measured from the bottom of the viewport, so the mouse Y (measured
            ' from the top) is flipped with Height - (...). With Height 600 and the mouse at (100,
            ' 200), the label starts at x 122 and y 375 from the bottom, which is 25 pixels below
            ' the cursor on screen.
            DrawText(mouseLoc.X + iX, Height - (mouseLoc.Y + iY), sMessages(1) & sValues(1), m_TextFont, Color.Black, ContentAlignment.BottomLeft)

            ' When the current index reaches TextBoxMaxIndex, every value row has been visited.
            ' The text box is then hidden and the focused OK button takes over; otherwise the text
            ' box is shown for row TextBoxCurrentIndex.
            If TextBoxCurrentIndex = TextBoxMaxIndex Then
                TextBox1.Visible = False
                Button1.Visible = True
                Button1.Focus()
                Button1.Text = g_oTranslator.GetText("OK")
            Else
                TextBox1.Visible = True
                Button1.Visible = False
                ' The row value is copied into the box only while the box is empty or its text is
                ' still selected, which means the user has not started typing. The text is then
                ' selected again so the next keystroke replaces it. Once the user types,
                ' SelectionLength drops to 0 and the typed text is left alone on later calls.
                If TextBox1.Text = "" Or TextBox1.SelectionLength <> 0 Then
                    TextBox1.Text = sValues(TextBoxCurrentIndex)
                    TextBox1.Focus()
                    TextBox1.SelectionStart = 0
                    TextBox1.SelectionLength = Len(TextBox1.Text)
                End If
            End If

            ' Only the active control is moved. On index 1 the text box goes to the right of the
            ' label, offset by TextLength of that label; on index 2 the button goes one row lower.
            ' With the mouse at x 100 the button's Left is 100 + 44 + 60 = 204.
            Select Case TextBoxCurrentIndex
                Case 1
                    TextBox1.Left = mouseLoc.X + TextLength(sMessages(TextBoxCurrentIndex))
                    TextBox1.Top = yTop + mouseLoc.Y + TEXTBOX_TOP * iY - TEXTBOX_HEIGHT
                Case 2
                    Button1.Left = mouseLoc.X + 2 * iX + 60
                    ' The button's Top is one iY below the text box position for row 1, which puts
                    ' it on the second row.
                    Button1.Top = yTop + mouseLoc.Y + TEXTBOX_TOP * iY - TEXTBOX_HEIGHT + iY
            End Select

            ' The text box is repainted immediately so it keeps pace with the overlay. The repaint
            ' is skipped while the button is active, because the box is hidden then.
            If TextBoxCurrentIndex <> TextBoxMaxIndex Then
                TextBox1.Refresh()
            End If

            GoTo EndSub
        End If

        If Dialog_SetData Then

            ' Custom-data dialog: one free-text row. No value is computed here, so the fallback is
            ' the stored SetDataString, shown without formatting.
            sMessages(1) = ModGeneral.g_oTranslator.GetText("CUSTOM_DATA") & " = "
            If TextBoxValues(1) <> "" Then
                sValues(1) = TextBoxValues(1)
            Else
                sValues(1) = SetDataString
            End If
            DrawText(mouseLoc.X + iX, Height - (mouseLoc.Y + iY), sMessages(1) & sValues(1), m_TextFont, Color.Black, ContentAlignment.BottomLeft)

            If TextBoxCurrentIndex = TextBoxMaxIndex Then
                TextBox1.Visible = False
                Button1.Visible = True
                Button1.Focus()
                Button1.Text = g_oTranslator.GetText(g_oTranslator.GetText("OK"))
            Else

                TextBox1.Visible = True
                Button1.Visible = False
                If TextBox1.Text = "" Or TextBox1.SelectionLength <> 0 Then
                    TextBox1.Text = sValues(TextBoxCurrentIndex)
                    TextBox1.Focus()
                    TextBox1.SelectionStart = 0
                    TextBox1.SelectionLength = Len(TextBox1.Text)
                End If
            End If

            Select Case TextBoxCurrentIndex
                Case 1
                    TextBox1.Left = mouseLoc.X + TextLength(sMessages(TextBoxCurrentIndex))
                    TextBox1.Top = yTop + mouseLoc.Y + TEXTBOX_TOP * iY - TEXTBOX_HEIGHT
                Case 2
                    Button1.Left = mouseLoc.X + 2 * iX + 55
                    Button1.Top = yTop + mouseLoc.Y + TEXTBOX_TOP * iY - TEXTBOX_HEIGHT + iY
            End Select

            If TextBoxCurrentIndex <> TextBoxMaxIndex Then
                TextBox1.Refresh()
            End If

            GoTo EndSub
        End If

        ' Chamfer-distance dialog: one row defaulting to ChamferDist, with the button at index 2
        ' and a 70-pixel extra offset.
        If Dialog_ChamferDist Or Dialog_FaceChamferDist Or Dialog_EdgeChamferDist Then

            sMessages(1) = ModGeneral.g_oTranslator.GetText("CHAMFER_DISTANCE") & " = "
            If TextBoxValues(1) <> "" Then
                sValues(1) = TextBoxValues(1)
            Else
                sValues(1) = ChamferDist.ToString(sF2)
            End If
            DrawText(mouseLoc.X + iX, Height - (mouseLoc.Y + iY), sMessages(1) & sValues(1), m_TextFont, Color.Black, ContentAlignment.BottomLeft)

            If TextBoxCurrentIndex = TextBoxMaxIndex Then
                TextBox1.Visible = False
                Button1.Visible = True
                Button1.Focus()
                Button1.Text = g_oTranslator.GetText(g_oTranslator.GetText("OK"))
            Else

                TextBox1.Visible = True
                Button1.Visible = False
                If TextBox1.Text = "" Or TextBox1.SelectionLength <> 0 Then
                    TextBox1.Text = sValues(TextBoxCurrentIndex)
                    TextBox1.Focus()
                    TextBox1.SelectionStart = 0
                    TextBox1.SelectionLength = Len(TextBox1.Text)
                End If
            End If

            Select Case TextBoxCurrentIndex
                Case 1
                    TextBox1.Left = mouseLoc.X + TextLength(sMessages(TextBoxCurrentIndex))
                    TextBox1.Top = yTop + mouseLoc.Y + TEXTBOX_TOP * iY - TEXTBOX_HEIGHT
                Case 2
                    Button1.Left = mouseLoc.X + 2 * iX + 70
                    Button1.Top = yTop + mouseLoc.Y + TEXTBOX_TOP * iY - TEXTBOX_HEIGHT + iY
            End Select

            If TextBoxCurrentIndex <> TextBoxMaxIndex Then
                TextBox1.Refresh()
            End If

            GoTo EndSub
        End If

        ' UCS coordinate entry. It applies when a user coordinate system is active, no object
        ' manipulator is in use, and a command is waiting for its first point (or DialogId is 1
        ' outside offset-angle sketch mode 2); it then shows the working-plane U and V
        ' coordinates. Because AndAlso binds tighter than OrElse, each term of the long list is
        ' tested on its own. The case CommandSelectNewOffsetAngleSketch = 2 with DialogId 1 is
        ' left to the world-coordinate block further down.
        If (UCS_ON AndAlso Not CommandObjectManipulator AndAlso Not ObjectManipulatorArc) AndAlso _
        ((DrawingPoints OrElse drawingImportPoint OrElse drawingExportPoint OrElse CommandSelectUCSOrigin OrElse _
        (DrawingLine AndAlso points.Count = 0) OrElse ((DrawingCircle OrElse CommandPolarArray) AndAlso points.Count = 0) OrElse _
      (CommandText AndAlso points.Count = 0) OrElse (DrawingRectangle AndAlso points.Count = 0) OrElse _
        (DrawingArc AndAlso points.Count = 0) OrElse (DrawingArcStartEndRadius AndAlso points.Count = 0) OrElse _
          (CommandRectArray AndAlso points.Count = 0) OrElse (DrawingPolyLine AndAlso points.Count = 0 AndAlso DialogId = 0) OrElse _
          ((CommandMirror OrElse CommandRevolveLine) AndAlso points.Count = 0) OrElse _
          (CommandMove AndAlso points.Count = 0) OrElse (CommandCopy AndAlso points.Count = 0) OrElse _
          ((CommandRevolveSurface) AndAlso (points.Count = 0)) OrElse _
          (((CommandExtrudeSolid) OrElse (CommandExtrudeSurface)) AndAlso (points.Count = 0)) AndAlso (True) AndAlso (False) OrElse _
          ((CommandRotate) AndAlso (points.Count = 0)) OrElse _
          ((DialogId = 1) AndAlso CommandSelectNewOffsetAngleSketch <> 2))) Then

            ' A third row is labelled only when importing points (a repeat count) or for
            ' CommandMoveRotateOrigin (an angle); the other commands show U and V alone.
            sMessages(1) = ModGeneral.g_oTranslator.GetText("U") & " = "
            sMessages(2) = ModGeneral.g_oTranslator.GetText("V") & " = "
            If drawingImportPoint Then
                sMessages(3) = ModGeneral.g_oTranslator.GetText("TIMES") & " = "
            ElseIf CommandMoveRotateOrigin Then
                sMessages(3) = ModGeneral.g_oTranslator.GetText("ANGLE") & " = "
            End If

            ' The cursor is converted into working-plane coordinates and each axis is multiplied
            ' by U_Sign or V_Sign. With U_Sign = -1, a point at plane X = 4 is displayed as U =
            ' -4.
            Dim oPoint As Point3D = GetWorkingPlanePoint(MyCurrent)

            oPoint.X *= U_Sign
            oPoint.Y *= V_Sign

            If TextBoxValues(1) <> "" Then
                sValues(1) = TextBoxValues(1)
            Else
                ' Until a U value is typed, the displayed value follows the cursor on every call.
                sValues(1) = oPoint.X.ToString(sF2)
            End If
            DrawText(mouseLoc.X + iX, Height - (mouseLoc.Y + iY), sMessages(1) & sValues(1), m_TextFont, Color.Black, ContentAlignment.BottomLeft)

            If TextBoxValues(2) <> "" Then
                sValues(2) = TextBoxValues(2)
            Else
                sValues(2) = oPoint.Y.ToString(sF2)
            End If

            DrawText(mouseLoc.X + iX, Height - (mouseLoc.Y + iY) - iY, sMessages(2) & sValues(2), m_TextFont, Color.Black, ContentAlignment.BottomLeft)

            ' The third row writes sValues index 3, so in these two modes TextBoxMaxIndex must be
            ' at least 4. ImportTimes is the stored repeat count, and the rotate-origin angle
            ' defaults to 0 rather than to any value derived from the cursor.
            If drawingImportPoint Then
                If TextBoxValues(3) <> "" Then
                    sValues(3) = TextBoxValues(3)
                Else
                    sValues(3) = ImportTimes.ToString(sF2)
                End If
                DrawText(mouseLoc.X + iX, Height - (mouseLoc.Y + iY) - iY * 2, sMessages(3) & sValues(3), m_TextFont, Color.Black, ContentAlignment.BottomLeft)
            ElseIf CommandMoveRotateOrigin Then
                If TextBoxValues(3) <> "" Then
                    sValues(3) = TextBoxValues(3)
                Else
                    sValues(3) = "0"
                End If
                DrawText(mouseLoc.X + iX, Height - (mouseLoc.Y + iY) - iY * 2, sMessages(3) & sValues(3), m_TextFont, Color.Black, ContentAlignment.BottomLeft)
            End If

            If TextBoxCurrentIndex = TextBoxMaxIndex Then
                TextBox1.Visible = False
                Button1.Visible = True
                Button1.Focus()
                Button1.Text = g_oTranslator.GetText(g_oTranslator.GetText("OK"))
            Else
                TextBox1.Visible = True
                Button1.Visible = False
                If TextBox1.Text = "" Or TextBox1.SelectionLength <> 0 Then
                    TextBox1.Text = sValues(TextBoxCurrentIndex)
                    TextBox1.Focus()
                    TextBox1.SelectionStart = 0
                    TextBox1.SelectionLength = Len(TextBox1.Text)
                End If
            End If

            ' With a third row the button sits on index 4. Without it, index 3 is the button; it
            ' is still placed at 3 * iY, leaving one empty row below V.
            If drawingImportPoint OrElse CommandMoveRotateOrigin Then
                Select Case TextBoxCurrentIndex
                    Case 1
                        TextBox1.Left = mouseLoc.X + TextLength(sMessages(TextBoxCurrentIndex))
                        TextBox1.Top = yTop + mouseLoc.Y + TEXTBOX_TOP * iY - TEXTBOX_HEIGHT
                    Case 2
                        TextBox1.Left = mouseLoc.X + TextLength(sMessages(TextBoxCurrentIndex))
                        TextBox1.Top = yTop + mouseLoc.Y + TEXTBOX_TOP * iY - TEXTBOX_HEIGHT + iY
                    Case 3
                        TextBox1.Left = mouseLoc.X + TextLength(sMessages(TextBoxCurrentIndex))
                        ' The row offset grows by iY per index, so index 3 sits 2 * 25 = 50 pixels
                        ' below index 1.
                        TextBox1.Top = yTop + mouseLoc.Y + TEXTBOX_TOP * iY - TEXTBOX_HEIGHT + 2 * iY
                    Case 4
                        Button1.Left = mouseLoc.X + 2 * iX
                        Button1.Top = yTop + mouseLoc.Y + TEXTBOX_TOP * iY - TEXTBOX_HEIGHT + 3 * iY
                End Select
            Else
                Select Case TextBoxCurrentIndex
                    Case 1
                        TextBox1.Left = mouseLoc.X + TextLength(sMessages(TextBoxCurrentIndex))
                        TextBox1.Top = yTop + mouseLoc.Y + TEXTBOX_TOP * iY - TEXTBOX_HEIGHT
                    Case 2
                        TextBox1.Left = mouseLoc.X + TextLength(sMessages(TextBoxCurrentIndex))
                        TextBox1.Top = yTop + mouseLoc.Y + TEXTBOX_TOP * iY - TEXTBOX_HEIGHT + iY
                    Case 3
                        Button1.Left = mouseLoc.X + 2 * iX
                        Button1.Top = yTop + mouseLoc.Y + TEXTBOX_TOP * iY - TEXTBOX_HEIGHT + 3 * iY
                End Select
            End If

            If TextBoxCurrentIndex <> TextBoxMaxIndex Then
                TextBox1.Refresh()
            End If

            GoTo EndSub
        End If

        ' Polyline in DialogId 2: shows the angle and length of the segment from the last
        ' collected point to the cursor. points must hold at least one point, because
        ' points(points.Count - 1) is read even when Ctrl is not held.
        If (DrawingPolyLine AndAlso DialogId = 2) Then

            sMessages(1) = ModGeneral.g_oTranslator.GetText("ANGLE") & " = "
            sMessages(2) = ModGeneral.g_oTranslator.GetText("LENGTH") & " = "

            ' Holding Ctrl alone snaps the cursor so the segment from the last point runs parallel
            ' to one plane axis; the whole ModifierKeys value is compared, so any extra modifier
            ' disables the snap. If GetOrthoDirectionWorld returns 1, the first in-plane
            ' coordinate of the last point is copied (X for XY and ZX, Y for YZ); any other result
            ' copies the second one.
            If System.Windows.Forms.Control.ModifierKeys = Keys.Control AndAlso points.Count > 0 Then

                If GetOrthoDirectionWorld(points(points.Count - 1), MyCurrent) = 1 Then
                    If mPlane = Plane.XY Then
                        MyCurrent.X = points(points.Count - 1).X
                    ElseIf mPlane = Plane.YZ Then
                        MyCurrent.Y = points(points.Count - 1).Y
                    ElseIf mPlane = Plane.ZX Then
                        MyCurrent.X = points(points.Count - 1).X
                    Else
                        ' On a custom working plane, the coordinate is copied in plane coordinates
                        ' and mapped back with GetRealPlanePoint. GetWorkingPlanePoint and
                        ' GetRealPlanePoint are used here as a round trip, so the snap follows the
                        ' plane's own axes.
                        Dim oPointTmp As Point3D = GetWorkingPlanePoint(points(points.Count - 1))
                        Dim oMyCurrentTmp As Point3D = GetWorkingPlanePoint(MyCurrent)
                        oMyCurrentTmp.X = oPointTmp.X
                        MyCurrent = GetRealPlanePoint(oMyCurrentTmp)
                    End If
                Else
                    If mPlane = Plane.XY Then
                        ' Example on XY: last point (0, 0), cursor (5, 1) and a direction other
                        ' than 1 set the cursor to (5, 0), giving a horizontal segment of length
                        ' 5.
                        MyCurrent.Y = points(points.Count - 1).Y
                    ElseIf mPlane = Plane.YZ Then
                        MyCurrent.Z = points(points.Count - 1).Z
                    ElseIf mPlane = Plane.ZX Then
                        MyCurrent.Z = points(points.Count - 1).Z
                    Else
                        Dim oPointTmp As Point3D = GetWorkingPlanePoint(points(points.Count - 1))
                        Dim oMyCurrentTmp As Point3D = GetWorkingPlanePoint(MyCurrent)
                        oMyCurrentTmp.Y = oPointTmp.Y
                        MyCurrent = GetRealPlanePoint(oMyCurrentTmp)
                    End If
                End If

            End If

            ' The inclination and length are taken in the two coordinates of the active plane. For
            ' a custom plane, both points are first converted with GetWorkingPlanePoint so that
            ' the values are measured within that plane.
            If mPlane = Plane.XY Then
                oMath.LineInclination(MyCurrent.X, MyCurrent.Y, points(points.Count - 1).X, points(points.Count - 1).Y, dAngle)
                oMath.Distance(MyCurrent.X, MyCurrent.Y, points(points.Count - 1).X, points(points.Count - 1).Y, dLength)
            ElseIf mPlane = Plane.YZ Then
                oMath.LineInclination(MyCurrent.Y, MyCurrent.Z, points(points.Count - 1).Y, points(points.Count - 1).Z, dAngle)
                oMath.Distance(MyCurrent.Y, MyCurrent.Z, points(points.Count - 1).Y, points(points.Count - 1).Z, dLength)
            ElseIf mPlane = Plane.ZX Then
                oMath.LineInclination(MyCurrent.X, MyCurrent.Z, points(points.Count - 1).X, points(points.Count - 1).Z, dAngle)
                oMath.Distance(MyCurrent.X, MyCurrent.Z, points(points.Count - 1).X, points(points.Count - 1).Z, dLength)
            Else
                Dim oPoint1 As Point3D = MyCurrent
                Dim oPoint2 As Point3D = points(points.Count - 1)
                oPoint1 = GetWorkingPlanePoint(oPoint1)
                oPoint2 = GetWorkingPlanePoint(oPoint2)

                oMath.LineInclination(oPoint1.X, oPoint1.Y, oPoint2.X, oPoint2.Y, dAngle)
                oMath.Distance(oPoint1.X, oPoint1.Y, oPoint2.X, oPoint2.Y, dLength)
            End If

            ' With a flipped U axis the displayed angle is turned by 180 degrees and kept below
            ' 360: 30 becomes 210, and 250 becomes 430 - 360 = 70.
            If UCS_ON And U_Sign = -1 Then
                dAngle += 180
                If dAngle >= 360 Then dAngle -= 360
            End If

            If TextBoxValues(1) <> "" Then
                sValues(1) = TextBoxValues(1)
            Else
                sValues(1) = dAngle.ToString(sF2)
            End If
            DrawText(mouseLoc.X + iX, Height - (mouseLoc.Y + iY), sMessages(1) & sValues(1), m_TextFont, Color.Black, ContentAlignment.BottomLeft)

            If TextBoxValues(2) <> "" Then
                sValues(2) = TextBoxValues(2)
            Else
                sValues(2) = dLength.ToString(sF2)
            End If
            DrawText(mouseLoc.X + iX, Height - (mouseLoc.Y + iY) - iY, sMessages(2) & sValues(2), m_TextFont, Color.Black, ContentAlignment.BottomLeft)

            If TextBoxCurrentIndex = TextBoxMaxIndex Then
                TextBox1.Visible = False
                Button1.Visible = True
                Button1.Focus()
                Button1.Text = g_oTranslator.GetText(g_oTranslator.GetText("OK"))
            Else
                TextBox1.Visible = True
                Button1.Visible = False
                If TextBox1.Text = "" Or TextBox1.SelectionLength <> 0 Then
                    TextBox1.Text = sValues(TextBoxCurrentIndex)
                    TextBox1.Focus()
                    TextBox1.SelectionStart = 0
                    TextBox1.SelectionLength = Len(TextBox1.Text)
                End If
            End If

            ' Two value rows: indices 1 and 2 are the angle and length boxes, and index 3 is the
            ' button on the third row, shifted 15 extra pixels.
            Select Case TextBoxCurrentIndex
                Case 1
                    TextBox1.Left = mouseLoc.X + TextLength(sMessages(TextBoxCurrentIndex))
                    TextBox1.Top = yTop + mouseLoc.Y + TEXTBOX_TOP * iY - TEXTBOX_HEIGHT
                Case 2
                    TextBox1.Left = mouseLoc.X + TextLength(sMessages(TextBoxCurrentIndex))
                    TextBox1.Top = yTop + mouseLoc.Y + TEXTBOX_TOP * iY - TEXTBOX_HEIGHT + iY
                Case 3
                    Button1.Left = mouseLoc.X + 2 * iX + 15
                    Button1.Top = yTop + mouseLoc.Y + TEXTBOX_TOP * iY - TEXTBOX_HEIGHT + 2 * iY
            End Select

            If TextBoxCurrentIndex <> TextBoxMaxIndex Then
                TextBox1.Refresh()
            End If

            GoTo EndSub
        End If

        ' Object manipulator in line mode, reached only while CommandObjectManipulator is set,
        ' which the UCS block above excludes. It shows DX, DY and DZ as the move values returned
        ' by DecomposeObjectManipulatorMatrix minus ObjectManipulatorOriginPosition.
        If ObjectManipulatorLine AndAlso CommandObjectManipulator Then
            Call DecomposeObjectManipulatorMatrix(ObjectManipulator.Transformation, dObjDirX, dObjDirY, dObjDirZ, dObjMoveX, dObjMoveY, dObjMoveZ)
            ' Example: a decomposed move X of 12 with the manipulator origin at X 10 gives DX = 2.
            dObjMoveX = dObjMoveX - ObjectManipulatorOriginPosition.X
            dObjMoveY = dObjMoveY - ObjectManipulatorOriginPosition.Y
            dObjMoveZ = dObjMoveZ - ObjectManipulatorOriginPosition.Z

            sMessages(1) = ModGeneral.g_oTranslator.GetText("DX") & " = "
            sMessages(2) = ModGeneral.g_oTranslator.GetText("DY") & " = "
            sMessages(3) = ModGeneral.g_oTranslator.GetText("DZ") & " = "

            ' With no drag in progress, the three displacements fill any empty TextBoxValues
            ' entries, and those stored strings are shown for as long as they stay set. All three
            ' rows are marked for painting; a row is painted with DrawText only while its
            ' TextBoxIsVisible flag is False.
            If ObjectManipulatoractionType = ObjectManipulator.actionType.None Then
                If TextBoxValues(1) = "" Then TextBoxValues(1) = dObjMoveX.ToString(sF2)
                If TextBoxValues(2) = "" Then TextBoxValues(2) = dObjMoveY.ToString(sF2)
                If TextBoxValues(3) = "" Then TextBoxValues(3) = dObjMoveZ.ToString(sF2)

                For i = 1 To 3
                    TextBoxIsVisible(i) = False
                Next i

                If TextBoxValues(1) <> "" Then
                    sValues(1) = TextBoxValues(1)
                Else
                    sValues(1) = dObjMoveX.ToString(sF2)
                End If
                If TextBoxIsVisible(1) = False Then
                    DrawText(mouseLoc.X + iX, Height - (mouseLoc.Y + iY), sMessages(1) & sValues(1), m_TextFont, Color.Black, ContentAlignment.BottomLeft)
                End If

                If TextBoxValues(2) <> "" Then
                    sValues(2) = TextBoxValues(2)
                Else
                    sValues(2) = dObjMoveY.ToString(sF2)
                End If
                If TextBoxIsVisible(2) = False Then
                    DrawText(mouseLoc.X + iX, Height - (mouseLoc.Y + iY) - iY, sMessages(2) & sValues(2), m_TextFont, Color.Black, ContentAlignment.BottomLeft)
                End If

                If TextBoxValues(3) <> "" Then
                    sValues(3) = TextBoxValues(3)
                Else
                    sValues(3) = dObjMoveZ.ToString(sF2)
                End If
                If TextBoxIsVisible(3) = False Then
                    DrawText(mouseLoc.X + iX, Height - (mouseLoc.Y + iY) - iY * 2, sMessages(3) & sValues(3), m_TextFont, Color.Black, ContentAlignment.BottomLeft)
                End If

            ElseIf ObjectManipulatoractionType = ObjectManipulator.actionType.Translate Then

                ' During a translate drag, every row is first suppressed. Then only the dragged
                ' axis is re-enabled and made the current index, and its displacement comes from
                ' GetAxisTransformationTranslation instead of the decomposed matrix.
                For i = 1 To 3
                    TextBoxIsVisible(i) = True
                Next i

                ' Read once before the Select, so whichever axis is being dragged receives this
                ' translation value.
                Dim dAxisTransformTranslation As Double = GetAxisTransformationTranslation()
                Select Case ObjectManipulatoractionAxis
                    Case Vector3D.AxisX
                        ' The current index is forced to the dragged axis so that the text box,
                        ' positioned below, edits the matching row.
                        TextBoxCurrentIndex = 1
                        TextBoxIsVisible(1) = False
                        dObjMoveX = dAxisTransformTranslation
                        If TextBoxValues(1) = "" Then
                            TextBoxValues(1) = dObjMoveX.ToString(sF2)
                        End If
                    Case Vector3D.AxisY
                        TextBoxCurrentIndex = 2
                        TextBoxIsVisible(2) = False
                        dObjMoveY = dAxisTransformTranslation
                        If TextBoxValues(2) = "" Then
                            TextBoxValues(2) = dObjMoveY.ToString(sF2)
                        End If
                    Case Vector3D.AxisZ
                        TextBoxCurrentIndex = 3
                        TextBoxIsVisible(3) = False
                        dObjMoveZ = dAxisTransformTranslation
                        If TextBoxValues(3) = "" Then
                            TextBoxValues(3) = dObjMoveZ.ToString(sF2)
                        End If
                End Select

                ' In translate mode all three rows are drawn at the first row's height. This works
                ' because at most one of them is enabled, and the text box layout below also keeps
                ' indices 1 to 3 on the first row.
                If TextBoxValues(1) <> "" Then
                    sValues(1) = TextBoxValues(1)
                Else
                    sValues(1) = dObjMoveX.ToString(sF2)
                End If
                If TextBoxIsVisible(1) = False Then
                    DrawText(mouseLoc.X + iX, Height - (mouseLoc.Y + iY), sMessages(1) & sValues(1), m_TextFont, Color.Black, ContentAlignment.BottomLeft)
                End If

                If TextBoxValues(2) <> "" Then
                    sValues(2) = TextBoxValues(2)
                Else
                    sValues(2) = dObjMoveY.ToString(sF2)
                End If
                If TextBoxIsVisible(2) = False Then
                    DrawText(mouseLoc.X + iX, Height - (mouseLoc.Y + iY), sMessages(2) & sValues(2), m_TextFont, Color.Black, ContentAlignment.BottomLeft)
                End If

                If TextBoxValues(3) <> "" Then
                    sValues(3) = TextBoxValues(3)
                Else
                    sValues(3) = dObjMoveZ.ToString(sF2)
                End If
                If TextBoxIsVisible(3) = False Then
                    DrawText(mouseLoc.X + iX, Height - (mouseLoc.Y + iY), sMessages(3) & sValues(3), m_TextFont, Color.Black, ContentAlignment.BottomLeft)
                End If
            End If

            ' This show/hide step runs after the translate branch may have changed the current
            ' index, so the box edits the axis being dragged.
            If TextBoxCurrentIndex = TextBoxMaxIndex Then
                TextBox1.Visible = False
                Button1.Visible = True
                Button1.Focus()
                Button1.Text = g_oTranslator.GetText(g_oTranslator.GetText("OK"))
            Else
                TextBox1.Visible = True
                Button1.Visible = False
                If TextBox1.Text = "" Or TextBox1.SelectionLength <> 0 Then
                    TextBox1.Text = sValues(TextBoxCurrentIndex)
                    TextBox1.Focus()
                    TextBox1.SelectionStart = 0
                    TextBox1.SelectionLength = Len(TextBox1.Text)
                End If
            End If

            ' In idle mode each index has its own row and the button goes on the fourth row.
            ' During a drag, indices 1 to 3 share the first row so the box sits beside the single
            ' painted value.
            If ObjectManipulatoractionType = ObjectManipulator.actionType.None Then
                Select Case TextBoxCurrentIndex
                    Case 1
                        TextBox1.Left = mouseLoc.X + TextLength(sMessages(TextBoxCurrentIndex))
                        TextBox1.Top = yTop + mouseLoc.Y + TEXTBOX_TOP * iY - TEXTBOX_HEIGHT
                    Case 2
                        TextBox1.Left = mouseLoc.X + TextLength(sMessages(TextBoxCurrentIndex))
                        TextBox1.Top = yTop + mouseLoc.Y + TEXTBOX_TOP * iY - TEXTBOX_HEIGHT + iY
                    Case 3
                        TextBox1.Left = mouseLoc.X + TextLength(sMessages(TextBoxCurrentIndex))
                        TextBox1.Top = yTop + mouseLoc.Y + TEXTBOX_TOP * iY - TEXTBOX_HEIGHT + 2 * iY
                    Case 4
                        Button1.Left = mouseLoc.X + 2 * iX + 3
                        Button1.Top = yTop + mouseLoc.Y + TEXTBOX_TOP * iY - TEXTBOX_HEIGHT + 3 * iY
                End Select
            Else
                Select Case TextBoxCurrentIndex
                    Case 1, 2, 3
                        TextBox1.Left = mouseLoc.X + TextLength(sMessages(TextBoxCurrentIndex))
                        TextBox1.Top = yTop + mouseLoc.Y + TEXTBOX_TOP * iY - TEXTBOX_HEIGHT
                    Case 4
                        Button1.Left = mouseLoc.X + 2 * iX + 3
                        Button1.Top = yTop + mouseLoc.Y + TEXTBOX_TOP * iY - TEXTBOX_HEIGHT + 3 * iY
                End Select
            End If

            If TextBoxCurrentIndex <> TextBoxMaxIndex Then
                TextBox1.Refresh()
            End If

            GoTo EndSub
        End If

        ' World-coordinate entry. It is used when no UCS is active, plus two cases that bypass the
        ' UCS test: the offset-angle sketch with DialogId 1, and a 3D line not driven by the arc
        ' manipulator. A line-mode manipulator lands here when CommandObjectManipulator is not
        ' set; otherwise the plain X, Y, Z of the cursor are shown.
        If (Not UCS_ON AndAlso Not ObjectManipulatorArc) AndAlso _
        ((DrawingPoints OrElse drawingImportPoint OrElse drawingExportPoint OrElse CommandSelectUCSOrigin OrElse _
        (DrawingLine AndAlso points.Count = 0) OrElse ((DrawingCircle OrElse CommandPolarArray) AndAlso points.Count = 0) OrElse _
      (CommandText AndAlso points.Count = 0) OrElse (DrawingRectangle AndAlso points.Count = 0) OrElse _
        (DrawingArc AndAlso points.Count = 0) OrElse (DrawingArcStartEndRadius AndAlso points.Count = 0) OrElse _
          (CommandRectArray AndAlso points.Count = 0) OrElse (DrawingPolyLine AndAlso points.Count = 0 AndAlso DialogId = 0) OrElse _
          ((CommandMirror OrElse CommandRevolveLine) AndAlso points.Count = 0) OrElse _
          (CommandMove AndAlso points.Count = 0) OrElse (CommandCopy AndAlso points.Count = 0) OrElse _
          ((CommandRevolveSurface) AndAlso (points.Count = 0)) OrElse _
          (((CommandExtrudeSolid) OrElse (CommandExtrudeSurface)) AndAlso (points.Count = 0)) AndAlso (True = True) AndAlso (False = False) OrElse _
          ((CommandRotate) AndAlso (points.Count = 0)) OrElse _
          (((DialogId = 1))))) OrElse (CommandSelectNewOffsetAngleSketch = 2 AndAlso DialogId = 1) OrElse (Drawing3DLine AndAlso Not ObjectManipulatorArc) Then

            If ObjectManipulatorLine Then
                ' Translation is read straight from the manipulator matrix: element (i - 1, 3) is
                ' the move along axis i, so column 3 of rows 0 to 2 gives DX, DY and DZ.
                Dim currTransf(,) As Double = MyBase.ObjectManipulator.Transformation.Matrix
                sMessages(1) = ModGeneral.g_oTranslator.GetText("DX") & " = "
                sMessages(2) = ModGeneral.g_oTranslator.GetText("DY") & " = "
                sMessages(3) = ModGeneral.g_oTranslator.GetText("DZ") & " = "

                ' Idle manipulator: the current index is forced back to 1 and all rows are
                ' suppressed, so nothing is painted and only the text box, parked further down,
                ' remains.
                If ObjectManipulatoractionType = ObjectManipulator.actionType.None Then
                    TextBoxCurrentIndex = 1
                    For i = 1 To 3
                        TextBoxIsVisible(i) = True
                    Next
                Else
                    ' During a drag, values are refreshed only while no row holds text yet. The
                    ' first axis with a non-zero translation becomes current; if every component
                    ' is 0, nothing changes on this call.
                    Dim isZero As Boolean
                    isZero = True
                    For i = 1 To 3
                        If TextBoxValues(i) <> "" Then
                            isZero = False
                            Exit For
                        End If
                    Next i

                    If isZero Then
                        isZero = False
                        For i = 1 To 3
                            ' A non-zero translation component means the manipulator has actually
                            ' moved along that axis.
                            If currTransf(i - 1, 3) <> 0 Then
                                If ObjectManipulatoractionType <> ObjectManipulator.actionType.None Then
                                    TextBoxCurrentIndex = i
                                End If
                                isZero = True
                                Exit For
                            End If
                        Next i

                        ' Every axis then gets a stored value and a painted row, zero components
                        ' included. An axis whose translation differs from
                        ' BakObjectManipulatorMatrix becomes current; the loop does not stop, so
                        ' when several differ the highest index wins, Z over Y over X. Example:
                        ' translations (0, 5, 0) against a backup of (0, 0, 0) make index 2
                        ' current, DY shows 5, and DX and DZ show 0.
                        If isZero Then
                            For i = 1 To 3
                                If currTransf(i - 1, 3) <> 0 Then
                                    If currTransf(i - 1, 3) <> BakObjectManipulatorMatrix(i - 1, 3) Then
                                        If ObjectManipulatoractionType <> ObjectManipulator.actionType.None Then
                                            TextBoxCurrentIndex = i
                                        End If
                                    End If
                                    TextBoxIsVisible(i) = False
                                    TextBoxValues(i) = currTransf(i - 1, 3).ToString(sF2)
                                Else
                                    TextBoxIsVisible(i) = False
                                    TextBoxValues(i) = 0.ToString(sF2)
                                End If
                            Next i
                        End If
                    End If
                End If

                If TextBoxValues(1) <> "" Then
                    sValues(1) = TextBoxValues(1)
                Else
                    ' Falls back to the matrix translation for any row that still has no stored
                    ' text.
                    sValues(1) = currTransf(0, 3).ToString(sF2)
                End If
                If TextBoxIsVisible(1) = False Then
                    DrawText(mouseLoc.X + iX, Height - (mouseLoc.Y + iY), sMessages(1) & sValues(1), m_TextFont, Color.Black, ContentAlignment.BottomLeft)
                End If

                If TextBoxValues(2) <> "" Then
                    sValues(2) = TextBoxValues(2)
                Else
                    sValues(2) = currTransf(1, 3).ToString(sF2)
                End If
                If TextBoxIsVisible(2) = False Then
                    DrawText(mouseLoc.X + iX, Height - (mouseLoc.Y + iY) - iY, sMessages(2) & sValues(2), m_TextFont, Color.Black, ContentAlignment.BottomLeft)
                End If
                If TextBoxValues(3) <> "" Then
                    sValues(3) = TextBoxValues(3)
                Else
                    sValues(3) = currTransf(2, 3).ToString(sF2)
                End If
                If TextBoxIsVisible(3) = False Then
                    DrawText(mouseLoc.X + iX, Height - (mouseLoc.Y + iY) - iY * 2, sMessages(3) & sValues(3), m_TextFont, Color.Black, ContentAlignment.BottomLeft)
                End If
            Else
                ' Without a manipulator, the three rows are simply the world X, Y and Z of the
                ' cursor, with no UCS signs applied.
                sMessages(1) = ModGeneral.g_oTranslator.GetText("X") & " = "
                sMessages(2) = ModGeneral.g_oTranslator.GetText("Y") & " = "
                sMessages(3) = ModGeneral.g_oTranslator.GetText("Z") & " = "

                If TextBoxValues(1) <> "" Then
                    sValues(1) = TextBoxValues(1)
                Else
                    sValues(1) = MyCurrent.X.ToString(sF2)
                End If
                DrawText(mouseLoc.X + iX, Height - (mouseLoc.Y + iY), sMessages(1) & sValues(1), m_TextFont, Color.Black, ContentAlignment.BottomLeft)

                If TextBoxValues(2) <> "" Then
                    sValues(2) = TextBoxValues(2)
                Else
                    sValues(2) = MyCurrent.Y.ToString(sF2)
                End If
                DrawText(mouseLoc.X + iX, Height - (mouseLoc.Y + iY) - iY, sMessages(2) & sValues(2), m_TextFont, Color.Black, ContentAlignment.BottomLeft)

                If TextBoxValues(3) <> "" Then
                    sValues(3) = TextBoxValues(3)
                Else
                    sValues(3) = MyCurrent.Z.ToString(sF2)
                End If
                DrawText(mouseLoc.X + iX, Height - (mouseLoc.Y + iY) - iY * 2, sMessages(3) & sValues(3), m_TextFont, Color.Black, ContentAlignment.BottomLeft)

            End If

            ' The visibility step runs before the parking step below, so in idle manipulator mode
            ' the text it has just filled is cleared again.
            If TextBoxCurrentIndex = TextBoxMaxIndex Then
                TextBox1.Visible = False
                Button1.Visible = True
                Button1.Focus()
                Button1.Text = g_oTranslator.GetText(g_oTranslator.GetText("OK"))
            Else
                TextBox1.Visible = True
                Button1.Visible = False
                If TextBox1.Text = "" Or TextBox1.SelectionLength <> 0 Then
                    TextBox1.Text = sValues(TextBoxCurrentIndex)
                    TextBox1.Focus()
                    TextBox1.SelectionStart = 0
                    TextBox1.SelectionLength = Len(TextBox1.Text)
                End If
            End If

            ' Whenever the manipulator action type is None, including plain coordinate entry in
            ' this block, the text box is emptied and moved to Left -100, left of the visible
            ' area. Otherwise the box goes to the active row and the button to the fourth row.
            If ObjectManipulatoractionType = ObjectManipulator.actionType.None Then
                TextBox1.Text = ""
                TextBox1.Left = -100
            Else
                Select Case TextBoxCurrentIndex
                    Case 1
                        TextBox1.Left = mouseLoc.X + TextLength(sMessages(TextBoxCurrentIndex))
                        TextBox1.Top = yTop + mouseLoc.Y + TEXTBOX_TOP * iY - TEXTBOX_HEIGHT
                    Case 2
                        TextBox1.Left = mouseLoc.X + TextLength(sMessages(TextBoxCurrentIndex))
                        TextBox1.Top = yTop + mouseLoc.Y + TEXTBOX_TOP * iY - TEXTBOX_HEIGHT + iY
                    Case 3
                        TextBox1.Left = mouseLoc.X + TextLength(sMessages(TextBoxCurrentIndex))
                        TextBox1.Top = yTop + mouseLoc.Y + TEXTBOX_TOP * iY - TEXTBOX_HEIGHT + 2 * iY
                    Case 4
                        ' The button is on the fourth row, 2 * iX = 44 pixels to the right of the
                        ' cursor.
                        Button1.Left = mouseLoc.X + 2 * iX
                        Button1.Top = yTop + mouseLoc.Y + TEXTBOX_TOP * iY - TEXTBOX_HEIGHT + 3 * iY
                End Select
            End If

            If TextBoxCurrentIndex <> TextBoxMaxIndex Then
                TextBox1.Refresh()
            End If

            GoTo EndSub
        End If

        ' Text command after its insertion point: asks for the string, height and angle. The
        ' string row starts empty rather than from a field, while height and angle default to
        ' TextHeight and TextAngle.
        If CommandText AndAlso points.Count = 1 Then

            sMessages(1) = ModGeneral.g_oTranslator.GetText("TEXT") & " : "
            sMessages(2) = ModGeneral.g_oTranslator.GetText("HEIGHT") & " = "
            sMessages(3) = ModGeneral.g_oTranslator.GetText("ANGLE") & " = "

            If TextBoxValues(1) <> "" Then
                sValues(1) = TextBoxValues(1)
            Else
                sValues(1) = ""
            End If
            DrawText(mouseLoc.X + iX, Height - (mouseLoc.Y + iY), sMessages(1) & sValues(1), m_TextFont, Color.Black, ContentAlignment.BottomLeft)

            If TextBoxValues(2) <> "" Then
                sValues(2) = TextBoxValues(2)
            Else
                sValues(2) = TextHeight.ToString(sF2)
            End If
            DrawText(mouseLoc.X + iX, Height - (mouseLoc.Y + iY) - iY, sMessages(2) & sValues(2), m_TextFont, Color.Black, ContentAlignment.BottomLeft)

            If TextBoxValues(3) <> "" Then
                sValues(3) = TextBoxValues(3)
            Else
                sValues(3) = TextAngle.ToString(sF2)
            End If
            DrawText(mouseLoc.X + iX, Height - (mouseLoc.Y + iY) - iY * 2, sMessages(3) & sValues(3), m_TextFont, Color.Black, ContentAlignment.BottomLeft)

            If TextBoxCurrentIndex = TextBoxMaxIndex Then
                TextBox1.Visible = False
                Button1.Visible = True
                Button1.Focus()
                Button1.Text = g_oTranslator.GetText(g_oTranslator.GetText("OK"))
            Else
                TextBox1.Visible = True
                Button1.Visible = False
                If TextBox1.Text = "" Or TextBox1.SelectionLength <> 0 Then
                    TextBox1.Text = sValues(TextBoxCurrentIndex)
                    TextBox1.Focus()
                    TextBox1.SelectionStart = 0
                    TextBox1.SelectionLength = Len(TextBox1.Text)
                End If
            End If

            Select Case TextBoxCurrentIndex
                Case 1
                    TextBox1.Left = mouseLoc.X + TextLength(sMessages(TextBoxCurrentIndex))
                    TextBox1.Top = yTop + mouseLoc.Y + TEXTBOX_TOP * iY - TEXTBOX_HEIGHT
                Case 2
                    TextBox1.Left = mouseLoc.X + TextLength(sMessages(TextBoxCurrentIndex))
                    TextBox1.Top = yTop + mouseLoc.Y + TEXTBOX_TOP * iY - TEXTBOX_HEIGHT + iY
                Case 3
                    TextBox1.Left = mouseLoc.X + TextLength(sMessages(TextBoxCurrentIndex))
                    TextBox1.Top = yTop + mouseLoc.Y + TEXTBOX_TOP * iY - TEXTBOX_HEIGHT + 2 * iY
                Case 4
                    Button1.Left = mouseLoc.X + 2 * iX + 65
                    Button1.Top = yTop + mouseLoc.Y + TEXTBOX_TOP * iY - TEXTBOX_HEIGHT + 3 * iY
            End Select

            If TextBoxCurrentIndex <> TextBoxMaxIndex Then
                TextBox1.Refresh()
            End If

            GoTo EndSub
        End If

        ' Second-point input for lines, polylines, arcs, mirror axes and revolve axes, and for
        ' DialogId 2 outside offset-angle mode 2. It shows the angle and length from the last
        ' collected point to the cursor. For an arc with one point, the second row is labelled as
        ' a radius but still shows that distance. The polyline DialogId 2 case is handled by the
        ' earlier block and never reaches here.
        If Not ObjectManipulatorArc AndAlso _
        ((DrawingPolyLine AndAlso points.Count >= 1) OrElse (DrawingLine AndAlso points.Count = 1) OrElse _
        (DrawingArc AndAlso points.Count = 1) OrElse (DrawingArcStartEndRadius AndAlso points.Count = 1) OrElse _
        ((CommandMirror OrElse CommandRevolveLine) AndAlso points.Count = 1) OrElse (DialogId = 2 AndAlso CommandSelectNewOffsetAngleSketch <> 2)) Then

            sMessages(1) = ModGeneral.g_oTranslator.GetText("ANGLE") & " = "
            sMessages(2) = ModGeneral.g_oTranslator.GetText("LENGTH") & " = "
            If DrawingArc AndAlso points.Count = 1 Then
                sMessages(2) = ModGeneral.g_oTranslator.GetText("RADIUS") & " = "
            End If

            ' Same Ctrl ortho snap as in the polyline dialog: the cursor is aligned with the last
            ' point along one plane axis before the angle and length are measured.
            If System.Windows.Forms.Control.ModifierKeys = Keys.Control AndAlso points.Count > 0 Then

                If GetOrthoDirectionWorld(points(points.Count - 1), MyCurrent) = 1 Then
                    If mPlane = Plane.XY Then
                        MyCurrent.X = points(points.Count - 1).X
                    ElseIf mPlane = Plane.YZ Then
                        MyCurrent.Y = points(points.Count - 1).Y
                    ElseIf mPlane = Plane.ZX Then
                        MyCurrent.X = points(points.Count - 1).X
                    Else
                        Dim oPointTmp As Point3D = GetWorkingPlanePoint(points(points.Count - 1))
                        Dim oMyCurrentTmp As Point3D = GetWorkingPlanePoint(MyCurrent)
                        oMyCurrentTmp.X = oPointTmp.X
                        MyCurrent = GetRealPlanePoint(oMyCurrentTmp)
                    End If
                Else
                    If mPlane = Plane.XY Then
                        MyCurrent.Y = points(points.Count - 1).Y
                    ElseIf mPlane = Plane.YZ Then
                        MyCurrent.Z = points(points.Count - 1).Z
                    ElseIf mPlane = Plane.ZX Then
                        MyCurrent.Z = points(points.Count - 1).Z
                    Else
                        Dim oPointTmp As Point3D = GetWorkingPlanePoint(points(points.Count - 1))
                        Dim oMyCurrentTmp As Point3D = GetWorkingPlanePoint(MyCurrent)
                        oMyCurrentTmp.Y = oPointTmp.Y
                        MyCurrent = GetRealPlanePoint(oMyCurrentTmp)
                    End If
                End If

            End If

            If mPlane = Plane.XY Then

                oMath.LineInclination(MyCurrent.X, MyCurrent.Y, points(points.Count - 1).X, points(points.Count - 1).Y, dAngle)
                oMath.Distance(MyCurrent.X, MyCurrent.Y, points(points.Count - 1).X, points(points.Count - 1).Y, dLength)
            ElseIf mPlane = Plane.YZ Then
                oMath.LineInclination(MyCurrent.Y, MyCurrent.Z, points(points.Count - 1).Y, points(points.Count - 1).Z, dAngle)
                oMath.Distance(MyCurrent.Y, MyCurrent.Z, points(points.Count - 1).Y, points(points.Count - 1).Z, dLength)
            ElseIf mPlane = Plane.ZX Then
                oMath.LineInclination(MyCurrent.X, MyCurrent.Z, points(points.Count - 1).X, points(points.Count - 1).Z, dAngle)
                oMath.Distance(MyCurrent.X, MyCurrent.Z, points(points.Count - 1).X, points(points.Count - 1).Z, dLength)
            Else
                Dim oPoint1 As Point3D = MyCurrent
                Dim oPoint2 As Point3D = points(points.Count - 1)
                oPoint1 = GetWorkingPlanePoint(oPoint1)
                oPoint2 = GetWorkingPlanePoint(oPoint2)

                oMath.LineInclination(oPoint1.X, oPoint1.Y, oPoint2.X, oPoint2.Y, dAngle)
                oMath.Distance(oPoint1.X, oPoint1.Y, oPoint2.X, oPoint2.Y, dLength)
            End If

            ' Same correction for a mirrored U axis as in the polyline case: 350 becomes 530 - 360
            ' = 170.
            If UCS_ON And U_Sign = -1 Then
                dAngle += 180
                If dAngle >= 360 Then dAngle -= 360
            End If

            If TextBoxValues(1) <> "" Then
                sValues(1) = TextBoxValues(1)
            Else
                sValues(1) = dAngle.ToString(sF2)
            End If
            DrawText(mouseLoc.X + iX, Height - (mouseLoc.Y + iY), sMessages(1) & sValues(1), m_TextFont, Color.Black, ContentAlignment.BottomLeft)

            If TextBoxValues(2) <> "" Then
                sValues(2) = TextBoxValues(2)
            Else
                sValues(2) = dLength.ToString(sF2)
            End If
            DrawText(mouseLoc.X + iX, Height - (mouseLoc.Y + iY) - iY, sMessages(2) & sValues(2), m_TextFont, Color.Black, ContentAlignment.BottomLeft)

            If TextBoxCurrentIndex = TextBoxMaxIndex Then
                TextBox1.Visible = False
                Button1.Visible = True
                Button1.Focus()
                Button1.Text = g_oTranslator.GetText(g_oTranslator.GetText("OK"))
            Else
                TextBox1.Visible = True
                Button1.Visible = False
                If TextBox1.Text = "" Or TextBox1.SelectionLength <> 0 Then
                    TextBox1.Text = sValues(TextBoxCurrentIndex)
                    TextBox1.Focus()
                    TextBox1.SelectionStart = 0
                    TextBox1.SelectionLength = Len(TextBox1.Text)
                End If
            End If

            Select Case TextBoxCurrentIndex
                Case 1
                    TextBox1.Left = mouseLoc.X + TextLength(sMessages(TextBoxCurrentIndex))
                    TextBox1.Top = yTop + mouseLoc.Y + TEXTBOX_TOP * iY - TEXTBOX_HEIGHT
                Case 2
                    TextBox1.Left = mouseLoc.X + TextLength(sMessages(TextBoxCurrentIndex))
                    TextBox1.Top = yTop + mouseLoc.Y + TEXTBOX_TOP * iY - TEXTBOX_HEIGHT + iY
                Case 3
                    Button1.Left = mouseLoc.X + 2 * iX + 15
                    Button1.Top = yTop + mouseLoc.Y + TEXTBOX_TOP * iY - TEXTBOX_HEIGHT + 2 * iY
            End Select

            If TextBoxCurrentIndex <> TextBoxMaxIndex Then
                TextBox1.Refresh()
            End If

            GoTo EndSub
        End If

        ' Polar array after the center is picked: item count and angle. This case is shown only
        ' once a non-zero radius exists and the dialog has three indices, two rows plus the
        ' button.
        If CommandPolarArray AndAlso points.Count = 1 AndAlso PolarArrayRadius <> 0 AndAlso TextBoxMaxIndex = 3 Then

            sMessages(1) = ModGeneral.g_oTranslator.GetText("ITEMS") & " = "
            sMessages(2) = ModGeneral.g_oTranslator.GetText("ANGLE") & " = "

            If TextBoxValues(1) <> "" Then
                sValues(1) = TextBoxValues(1)
            Else
                ' ArrayCnt is a count and is printed with sF0; the angle uses sF2.
                sValues(1) = ArrayCnt.ToString(sF0)
            End If
            DrawText(mouseLoc.X + iX, Height - (mouseLoc.Y + iY), sMessages(1) & sValues(1), m_TextFont, Color.Black, ContentAlignment.BottomLeft)

            If TextBoxValues(2) <> "" Then
                sValues(2) = TextBoxValues(2)
            Else
                sValues(2) = ArrayAngle.ToString(sF2)
            End If
            DrawText(mouseLoc.X + iX, Height - (mouseLoc.Y + iY) - iY, sMessages(2) & sValues(2), m_TextFont, Color.Black, ContentAlignment.BottomLeft)

            If TextBoxCurrentIndex = TextBoxMaxIndex Then
                TextBox1.Visible = False
                Button1.Visible = True
                Button1.Focus()
                Button1.Text = g_oTranslator.GetText(g_oTranslator.GetText("OK"))
            Else
                TextBox1.Visible = True
                Button1.Visible = False
                If TextBox1.Text = "" Or TextBox1.SelectionLength <> 0 Then
                    TextBox1.Text = sValues(TextBoxCurrentIndex)
                    TextBox1.Focus()
                    TextBox1.SelectionStart = 0
                    TextBox1.SelectionLength = Len(TextBox1.Text)
                End If
            End If

            Select Case TextBoxCurrentIndex
                Case 1
                    TextBox1.Left = mouseLoc.X + TextLength(sMessages(TextBoxCurrentIndex))
                    TextBox1.Top = yTop + mouseLoc.Y + TEXTBOX_TOP * iY - TEXTBOX_HEIGHT
                Case 2
                    TextBox1.Left = mouseLoc.X + TextLength(sMessages(TextBoxCurrentIndex))
                    TextBox1.Top = yTop + mouseLoc.Y + TEXTBOX_TOP * iY - TEXTBOX_HEIGHT + iY
                Case 3
                    Button1.Left = mouseLoc.X + 2 * iX + 33
                    Button1.Top = yTop + mouseLoc.Y + TEXTBOX_TOP * iY - TEXTBOX_HEIGHT + 2 * iY
                Case 4
                    Button1.Left = mouseLoc.X + 2 * iX + 33
                    Button1.Top = yTop + mouseLoc.Y + TEXTBOX_TOP * iY - TEXTBOX_HEIGHT + 3 * iY
            End Select

            If TextBoxCurrentIndex <> TextBoxMaxIndex Then
                TextBox1.Refresh()
            End If

            GoTo EndSub
        End If

        ' Circle after the center: the cursor's in-plane distance from points(0) is doubled and
        ' shown as a diameter. Center (0, 0) and cursor (3, 4) give a distance of 5 and a
        ' displayed diameter of 10.
        If DrawingCircle AndAlso points.Count = 1 Then

            sMessages(1) = ModGeneral.g_oTranslator.GetText("DIAMETER") & " = "

            If mPlane = Plane.XY Then
                oMath.Distance(MyCurrent.X, MyCurrent.Y, points(0).X, points(0).Y, dRadius)
            ElseIf mPlane = Plane.YZ Then
                oMath.Distance(MyCurrent.Y, MyCurrent.Z, points(0).Y, points(0).Z, dRadius)
            ElseIf mPlane = Plane.ZX Then
                oMath.Distance(MyCurrent.Z, MyCurrent.X, points(0).Z, points(0).X, dRadius)
            Else
                Dim oPoint1 As Point3D = MyCurrent
                Dim oPoint2 As Point3D = points(0)
                oPoint1 = GetWorkingPlanePoint(oPoint1)
                oPoint2 = GetWorkingPlanePoint(oPoint2)

                oMath.Distance(oPoint1.X, oPoint1.Y, oPoint2.X, oPoint2.Y, dRadius)
            End If
            dRadius *= 2

            If TextBoxValues(1) <> "" Then
                sValues(1) = TextBoxValues(1)
            Else
                sValues(1) = dRadius.ToString(sF2)
            End If
            DrawText(mouseLoc.X + iX, Height - (mouseLoc.Y + iY), sMessages(1) & sValues(1), m_TextFont, Color.Black, ContentAlignment.BottomLeft)

            If TextBoxCurrentIndex = TextBoxMaxIndex Then
                TextBox1.Visible = False
                Button1.Visible = True
                Button1.Focus()
                Button1.Text = g_oTranslator.GetText(g_oTranslator.GetText("OK"))
            Else
                TextBox1.Visible = True
                Button1.Visible = False
                If TextBox1.Text = "" Or TextBox1.SelectionLength <> 0 Then
                    TextBox1.Text = sValues(TextBoxCurrentIndex)
                    TextBox1.Focus()
                    TextBox1.SelectionStart = 0
                    TextBox1.SelectionLength = Len(TextBox1.Text)
                End If
            End If

            Select Case TextBoxCurrentIndex
                Case 1
                    TextBox1.Left = mouseLoc.X + TextLength(sMessages(TextBoxCurrentIndex))
                    TextBox1.Top = yTop + mouseLoc.Y + TEXTBOX_TOP * iY - TEXTBOX_HEIGHT
                Case 2
                    Button1.Left = mouseLoc.X + 2 * iX + 33
                    Button1.Top = yTop + mouseLoc.Y + TEXTBOX_TOP * iY - TEXTBOX_HEIGHT + iY
            End Select

            If TextBoxCurrentIndex <> TextBoxMaxIndex Then
                TextBox1.Refresh()
            End If

            GoTo EndSub
        End If

        ' Revolve solid: three rows for slices, start angle and increment. RevolveSlices is
        ' reassigned on every call with the in-plane distance from points(0) to the cursor and
        ' printed with sF0, so it follows the mouse until a value is typed. points must not be
        ' empty here.
        If CommandRevolveSolid Then

            sMessages(1) = ModGeneral.g_oTranslator.GetText("REVOLVE_SLICES") & " = "
            sMessages(2) = ModGeneral.g_oTranslator.GetText("START_ANGLE") & " = "
            sMessages(3) = ModGeneral.g_oTranslator.GetText("INCREMENT") & " = "

            If mPlane = Plane.XY Then
                oMath.Distance(MyCurrent.X, MyCurrent.Y, points(0).X, points(0).Y, RevolveSlices)
            ElseIf mPlane = Plane.YZ Then
                oMath.Distance(MyCurrent.Y, MyCurrent.Z, points(0).Y, points(0).Z, RevolveSlices)
            ElseIf mPlane = Plane.ZX Then
                oMath.Distance(MyCurrent.Z, MyCurrent.X, points(0).Z, points(0).X, RevolveSlices)
            Else
                Dim oPoint1 As Point3D = MyCurrent
                Dim oPoint2 As Point3D = points(0)
                oPoint1 = GetWorkingPlanePoint(oPoint1)
                oPoint2 = GetWorkingPlanePoint(oPoint2)

                oMath.Distance(oPoint1.X, oPoint1.Y, oPoint2.X, oPoint2.Y, RevolveSlices)
            End If

            If TextBoxValues(1) <> "" Then
                sValues(1) = TextBoxValues(1)
            Else
                sValues(1) = RevolveSlices.ToString(sF0)
            End If
            DrawText(mouseLoc.X + iX, Height - (mouseLoc.Y + iY), sMessages(1) & sValues(1), m_TextFont, Color.Black, ContentAlignment.BottomLeft)

            If TextBoxValues(2) <> "" Then
                sValues(2) = TextBoxValues(2)
            Else
                sValues(2) = RevolveStartAngle.ToString(sF2)
            End If
            DrawText(mouseLoc.X + iX, Height - (mouseLoc.Y + iY) - iY, sMessages(2) & sValues(2), m_TextFont, Color.Black, ContentAlignment.BottomLeft)

            If TextBoxValues(3) <> "" Then
                sValues(3) = TextBoxValues(3)
            Else
                sValues(3) = RevolveIncrement.ToString(sF2)
            End If
            DrawText(mouseLoc.X + iX, Height - (mouseLoc.Y + iY) - iY * 2, sMessages(3) & sValues(3), m_TextFont, Color.Black, ContentAlignment.BottomLeft)

            If TextBoxCurrentIndex = TextBoxMaxIndex Then
                TextBox1.Visible = False
                Button1.Visible = True
                Button1.Focus()
                Button1.Text = g_oTranslator.GetText(g_oTranslator.GetText("OK"))
            Else
                TextBox1.Visible = True
                Button1.Visible = False
                If TextBox1.Text = "" Or TextBox1.SelectionLength <> 0 Then
                    TextBox1.Text = sValues(TextBoxCurrentIndex)
                    TextBox1.Focus()
                    TextBox1.SelectionStart = 0
                    TextBox1.SelectionLength = Len(TextBox1.Text)
                End If
            End If

            Select Case TextBoxCurrentIndex
                Case 1
                    TextBox1.Left = mouseLoc.X + TextLength(sMessages(TextBoxCurrentIndex))
                    TextBox1.Top = yTop + mouseLoc.Y + TEXTBOX_TOP * iY - TEXTBOX_HEIGHT
                Case 2
                    TextBox1.Left = mouseLoc.X + TextLength(sMessages(TextBoxCurrentIndex))
                    TextBox1.Top = yTop + mouseLoc.Y + TEXTBOX_TOP * iY - TEXTBOX_HEIGHT + iY
                Case 3
                    TextBox1.Left = mouseLoc.X + TextLength(sMessages(TextBoxCurrentIndex))
                    TextBox1.Top = yTop + mouseLoc.Y + TEXTBOX_TOP * iY - TEXTBOX_HEIGHT + 2 * iY
                Case 4
                    Button1.Left = mouseLoc.X + 2 * iX + 65
                    Button1.Top = yTop + mouseLoc.Y + TEXTBOX_TOP * iY - TEXTBOX_HEIGHT + 3 * iY
            End Select

            If TextBoxCurrentIndex <> TextBoxMaxIndex Then
                TextBox1.Refresh()
            End If

            GoTo EndSub
        End If

        ' Revolve surface after its first point: the start angle and increment come straight from
        ' RevolveStartAngle and RevolveIncrement, with no value derived from the cursor.
        If CommandRevolveSurface AndAlso points.Count = 1 Then

            sMessages(1) = ModGeneral.g_oTranslator.GetText("START_ANGLE") & " = "
            sMessages(2) = ModGeneral.g_oTranslator.GetText("INCREMENT") & " = "

            If TextBoxValues(1) <> "" Then
                sValues(1) = TextBoxValues(1)
            Else
                sValues(1) = RevolveStartAngle.ToString(sF2)
            End If
            DrawText(mouseLoc.X + iX, Height - (mouseLoc.Y + iY), sMessages(1) & sValues(1), m_TextFont, Color.Black, ContentAlignment.BottomLeft)

            If TextBoxValues(2) <> "" Then
                sValues(2) = TextBoxValues(2)
            Else
                sValues(2) = RevolveIncrement.ToString(sF2)
            End If
            DrawText(mouseLoc.X + iX, Height - (mouseLoc.Y + iY) - iY, sMessages(2) & sValues(2), m_TextFont, Color.Black, ContentAlignment.BottomLeft)

            If TextBoxCurrentIndex = TextBoxMaxIndex Then
                TextBox1.Visible = False
                Button1.Visible = True
                Button1.Focus()
                Button1.Text = g_oTranslator.GetText(g_oTranslator.GetText("OK"))
            Else
                TextBox1.Visible = True
                Button1.Visible = False
                If TextBox1.Text = "" Or TextBox1.SelectionLength <> 0 Then
                    TextBox1.Text = sValues(TextBoxCurrentIndex)
                    TextBox1.Focus()
                    TextBox1.SelectionStart = 0
                    TextBox1.SelectionLength = Len(TextBox1.Text)
                End If
            End If

            Select Case TextBoxCurrentIndex
                Case 1
                    TextBox1.Left = mouseLoc.X + TextLength(sMessages(TextBoxCurrentIndex))
                    TextBox1.Top = yTop + mouseLoc.Y + TEXTBOX_TOP * iY - TEXTBOX_HEIGHT
                Case 2
                    TextBox1.Left = mouseLoc.X + TextLength(sMessages(TextBoxCurrentIndex))
                    TextBox1.Top = yTop + mouseLoc.Y + TEXTBOX_TOP * iY - TEXTBOX_HEIGHT + iY
                Case 3
                    Button1.Left = mouseLoc.X + 2 * iX + 65
                    Button1.Top = yTop + mouseLoc.Y + TEXTBOX_TOP * iY - TEXTBOX_HEIGHT + 2 * iY
            End Select

            If TextBoxCurrentIndex <> TextBoxMaxIndex Then
                TextBox1.Refresh()
            End If

            GoTo EndSub
        End If

        ' Surface extrusion after its base point: the in-plane distance from points(0) to the
        ' cursor becomes ExtrudeSurfDist, and its sign is then set from the cursor's direction.
        If ((CommandExtrudeSurface AndAlso points.Count = 1) AndAlso (True) Or False) Then

            sMessages(1) = ModGeneral.g_oTranslator.GetText("EXTRUDE_DISTANCE") & " = "

            If mPlane = Plane.XY Then
                ' Distance does not depend on argument order, so passing Z before X in the ZX case
                ' gives the same value as X before Z.
                oMath.Distance(MyCurrent.X, MyCurrent.Y, points(0).X, points(0).Y, ExtrudeSurfDist)
            ElseIf mPlane = Plane.YZ Then
                oMath.Distance(MyCurrent.Y, MyCurrent.Z, points(0).Y, points(0).Z, ExtrudeSurfDist)
            ElseIf mPlane = Plane.ZX Then
                oMath.Distance(MyCurrent.Z, MyCurrent.X, points(0).Z, points(0).X, ExtrudeSurfDist)
            Else
                Dim oPoint1 As Point3D = MyCurrent
                Dim oPoint2 As Point3D = points(0)
                oPoint1 = GetWorkingPlanePoint(oPoint1)
                oPoint2 = GetWorkingPlanePoint(oPoint2)

                oMath.Distance(oPoint1.X, oPoint1.Y, oPoint2.X, oPoint2.Y, ExtrudeSurfDist)
            End If

            ' The inclination from points(0) to the cursor is stored in the dRotAngle class field
            ' and decides the sign below.
            If mPlane = Plane.XY Then
                oMath.LineInclination(MyCurrent.X, MyCurrent.Y, points(0).X, points(0).Y, dRotAngle)
            ElseIf mPlane = Plane.YZ Then
                oMath.LineInclination(MyCurrent.Y, MyCurrent.Z, points(0).Y, points(0).Z, dRotAngle)
            ElseIf mPlane = Plane.ZX Then
                oMath.LineInclination(MyCurrent.X, MyCurrent.Z, points(0).X, points(0).Z, dRotAngle)
            Else
                Dim oPoint1 As Point3D = MyCurrent
                Dim oPoint2 As Point3D = points(0)
                oPoint1 = GetWorkingPlanePoint(oPoint1)
                oPoint2 = GetWorkingPlanePoint(oPoint2)

                oMath.LineInclination(oPoint1.X, oPoint1.Y, oPoint2.X, oPoint2.Y, dRotAngle)
            End If

            ' On the three principal planes, an inclination from 180 up to (but not including) 360
            ' makes the distance negative. A 5-unit drag at 270 degrees gives -5; at 90 degrees it
            ' gives +5. On a custom plane FixExtrudeSign is tried first, and the angle rule
            ' applies only when it returns False.
            If mPlane = Plane.XY OrElse mPlane = Plane.YZ OrElse mPlane = Plane.ZX Then
                If dRotAngle >= 180 And dRotAngle < 360 Then
                    ExtrudeSurfDist = -ExtrudeSurfDist
                End If
            Else
                If FixExtrudeSign(MyCurrent, ExtrudeSurfDist) = False Then
                    If dRotAngle >= 180 And dRotAngle < 360 Then
                        ExtrudeSurfDist = -ExtrudeSurfDist
                    End If
                End If
            End If

            If TextBoxValues(1) <> "" Then
                sValues(1) = TextBoxValues(1)
            Else
                sValues(1) = ExtrudeSurfDist.ToString(sF2)
            End If

            DrawText(mouseLoc.X + iX, Height - (mouseLoc.Y + iY), sMessages(1) & sValues(1), m_TextFont, Color.Black, ContentAlignment.BottomLeft)

            If TextBoxCurrentIndex = TextBoxMaxIndex Then
                TextBox1.Visible = False
                Button1.Visible = True
                Button1.Focus()
                Button1.Text = g_oTranslator.GetText(g_oTranslator.GetText("OK"))
            Else
                TextBox1.Visible = True
                Button1.Visible = False
                If TextBox1.Text = "" Or TextBox1.SelectionLength <> 0 Then
                    TextBox1.Text = sValues(TextBoxCurrentIndex)
                    TextBox1.Focus()
                    TextBox1.SelectionStart = 0
                    TextBox1.SelectionLength = Len(TextBox1.Text)
                End If

            End If

            Select Case TextBoxCurrentIndex
                Case 1
                    TextBox1.Left = mouseLoc.X + TextLength(sMessages(TextBoxCurrentIndex))
                    TextBox1.Top = yTop + mouseLoc.Y + TEXTBOX_TOP * iY - TEXTBOX_HEIGHT
                Case 2
                    Button1.Left = mouseLoc.X + 2 * iX + 75
                    Button1.Top = yTop + mouseLoc.Y + TEXTBOX_TOP * iY - TEXTBOX_HEIGHT + iY
            End Select

            If TextBoxCurrentIndex <> TextBoxMaxIndex Then
                TextBox1.Refresh()
            End If

            GoTo EndSub
        End If

        ' Extrusion with a typed Z distance: one row showing ExtrudeZ as stored, with no cursor
        ' measurement. Because this block comes before the solid-extrude block, it takes
        ' precedence whenever its flag is set.
        If ((CommandExtrudeSolid OrElse CommandExtrudeSurface) AndAlso bShortcutInputWantToDrawExtrudeOnZ) Then

            sMessages(1) = ModGeneral.g_oTranslator.GetText("EXTRUDE_DISTANCE") & " = "

            If TextBoxValues(1) <> "" Then
                sValues(1) = TextBoxValues(1)
            Else
                sValues(1) = ExtrudeZ.ToString(sF2)
            End If

            DrawText(mouseLoc.X + iX, Height - (mouseLoc.Y + iY), sMessages(1) & sValues(1), m_TextFont, Color.Black, ContentAlignment.BottomLeft)

            If TextBoxCurrentIndex = TextBoxMaxIndex Then
                TextBox1.Visible = False
                Button1.Visible = True
                Button1.Focus()
                Button1.Text = g_oTranslator.GetText(g_oTranslator.GetText("OK"))
            Else
                TextBox1.Visible = True
                Button1.Visible = False
                If TextBox1.Text = "" Or TextBox1.SelectionLength <> 0 Then
                    TextBox1.Text = sValues(TextBoxCurrentIndex)
                    TextBox1.Focus()
                    TextBox1.SelectionStart = 0
                    TextBox1.SelectionLength = Len(TextBox1.Text)
                End If

            End If

            Select Case TextBoxCurrentIndex
                Case 1
                    TextBox1.Left = mouseLoc.X + TextLength(sMessages(TextBoxCurrentIndex))
                    TextBox1.Top = yTop + mouseLoc.Y + TEXTBOX_TOP * iY - TEXTBOX_HEIGHT
                Case 2
                    Button1.Left = mouseLoc.X + 2 * iX + 75
                    Button1.Top = yTop + mouseLoc.Y + TEXTBOX_TOP * iY - TEXTBOX_HEIGHT + iY
            End Select

            If TextBoxCurrentIndex <> TextBoxMaxIndex Then
                TextBox1.Refresh()
            End If

            GoTo EndSub
        End If

        ' Solid extrusion after its base point. It works like the surface case, but the signed
        ' distance goes to ExtrudeZ, and a taper-angle row is added when OptionExtrudeTaperON is
        ' set.
        If ((CommandExtrudeSolid AndAlso points.Count = 1) AndAlso (True) Or False) Then

            sMessages(1) = ModGeneral.g_oTranslator.GetText("EXTRUDE_DISTANCE") & " = "
            If OptionExtrudeTaperON Then
                sMessages(2) = ModGeneral.g_oTranslator.GetText("TAPER_ANGLE") & " = "
            End If

            If mPlane = Plane.XY Then
                oMath.Distance(MyCurrent.X, MyCurrent.Y, points(0).X, points(0).Y, ExtrudeZ)
            ElseIf mPlane = Plane.YZ Then
                oMath.Distance(MyCurrent.Y, MyCurrent.Z, points(0).Y, points(0).Z, ExtrudeZ)
            ElseIf mPlane = Plane.ZX Then
                oMath.Distance(MyCurrent.Z, MyCurrent.X, points(0).Z, points(0).X, ExtrudeZ)
            Else
                Dim oPoint1 As Point3D = MyCurrent
                Dim oPoint2 As Point3D = points(0)
                oPoint1 = GetWorkingPlanePoint(oPoint1)
                oPoint2 = GetWorkingPlanePoint(oPoint2)

                oMath.Distance(oPoint1.X, oPoint1.Y, oPoint2.X, oPoint2.Y, ExtrudeZ)
            End If

            If mPlane = Plane.XY Then
                oMath.LineInclination(MyCurrent.X, MyCurrent.Y, points(0).X, points(0).Y, dRotAngle)
            ElseIf mPlane = Plane.YZ Then
                oMath.LineInclination(MyCurrent.Y, MyCurrent.Z, points(0).Y, points(0).Z, dRotAngle)
            ElseIf mPlane = Plane.ZX Then
                oMath.LineInclination(MyCurrent.X, MyCurrent.Z, points(0).X, points(0).Z, dRotAngle)
            Else
                Dim oPoint1 As Point3D = MyCurrent
                Dim oPoint2 As Point3D = points(0)
                oPoint1 = GetWorkingPlanePoint(oPoint1)
                oPoint2 = GetWorkingPlanePoint(oPoint2)

                oMath.LineInclination(oPoint1.X, oPoint1.Y, oPoint2.X, oPoint2.Y, dRotAngle)
            End If

            If mPlane = Plane.XY OrElse mPlane = Plane.YZ OrElse mPlane = Plane.ZX Then
                If dRotAngle >= 180 And dRotAngle < 360 Then
                    ExtrudeZ = -ExtrudeZ
                End If
            Else
                ' On a custom plane, the angle rule is a fallback used when FixExtrudeSign returns
                ' False.
                If FixExtrudeSign(MyCurrent, ExtrudeZ) = False Then
                    If dRotAngle >= 180 And dRotAngle < 360 Then
                        ExtrudeZ = -ExtrudeZ
                    End If
                End If
            End If
            If TextBoxValues(1) <> "" Then
                sValues(1) = TextBoxValues(1)
            Else
                sValues(1) = ExtrudeZ.ToString(sF2)
            End If
            DrawText(mouseLoc.X + iX, Height - (mouseLoc.Y + iY), sMessages(1) & sValues(1), m_TextFont, Color.Black, ContentAlignment.BottomLeft)

            ' The taper row exists only when taper is on. With taper off, sValues(2) is not
            ' written and the button takes index 2.
            If OptionExtrudeTaperON Then
                If TextBoxValues(2) <> "" Then
                    sValues(2) = TextBoxValues(2)
                Else
                    sValues(2) = TaperAngle.ToString(sF2)
                End If
                DrawText(mouseLoc.X + iX, Height - (mouseLoc.Y + iY) - iY, sMessages(2) & sValues(2), m_TextFont, Color.Black, ContentAlignment.BottomLeft)
            End If

            If TextBoxCurrentIndex = TextBoxMaxIndex Then
                TextBox1.Visible = False
                Button1.Visible = True
                Button1.Focus()
                Button1.Text = g_oTranslator.GetText(g_oTranslator.GetText("OK"))
            Else
                TextBox1.Visible = True
                Button1.Visible = False
                If TextBox1.Text = "" Or TextBox1.SelectionLength <> 0 Then
                    TextBox1.Text = sValues(TextBoxCurrentIndex)
                    TextBox1.Focus()
                    TextBox1.SelectionStart = 0
                    TextBox1.SelectionLength = Len(TextBox1.Text)
                End If

            End If

            ' With taper the indices are distance, taper and button; the button's top uses 3 * iY,
            ' leaving one row of space below the taper row. Without taper, index 2 is the button
            ' on the second row.
            If OptionExtrudeTaperON Then
                Select Case TextBoxCurrentIndex
                    Case 1
                        TextBox1.Left = mouseLoc.X + TextLength(sMessages(TextBoxCurrentIndex))
                        TextBox1.Top = yTop + mouseLoc.Y + TEXTBOX_TOP * iY - TEXTBOX_HEIGHT
                    Case 2
                        TextBox1.Left = mouseLoc.X + TextLength(sMessages(TextBoxCurrentIndex))
                        TextBox1.Top = yTop + mouseLoc.Y + TEXTBOX_TOP * iY - TEXTBOX_HEIGHT + iY
                    Case 3
                        Button1.Left = mouseLoc.X + 2 * iX + 75
                        Button1.Top = yTop + mouseLoc.Y + TEXTBOX_TOP * iY - TEXTBOX_HEIGHT + 3 * iY
                End Select
            Else
                Select Case TextBoxCurrentIndex
                    Case 1
                        TextBox1.Left = mouseLoc.X + TextLength(sMessages(TextBoxCurrentIndex))
                        TextBox1.Top = yTop + mouseLoc.Y + TEXTBOX_TOP * iY - TEXTBOX_HEIGHT
                    Case 2
                        Button1.Left = mouseLoc.X + 2 * iX + 75
                        Button1.Top = yTop + mouseLoc.Y + TEXTBOX_TOP * iY - TEXTBOX_HEIGHT + iY
                End Select
            End If

            If TextBoxCurrentIndex <> TextBoxMaxIndex Then
                TextBox1.Refresh()
            End If

            GoTo EndSub
        End If

        ' Rotation: with a base point, the angle is the inclination from points(0) to the cursor,
        ' stored in the dRotAngle field. The offset-angle sketch case with DialogId 2 and no
        ' single point starts at 0.
        If (CommandRotate AndAlso points.Count = 1) OrElse (CommandSelectNewOffsetAngleSketch = 2 AndAlso DialogId = 2) Then

            sMessages(1) = ModGeneral.g_oTranslator.GetText("ANGLE") & " = "

            If points.Count = 1 Then
                If mPlane = Plane.XY Then
                    oMath.LineInclination(MyCurrent.X, MyCurrent.Y, points(0).X, points(0).Y, dRotAngle)
                ElseIf mPlane = Plane.YZ Then
                    oMath.LineInclination(MyCurrent.Y, MyCurrent.Z, points(0).Y, points(0).Z, dRotAngle)
                ElseIf mPlane = Plane.ZX Then
                    oMath.LineInclination(MyCurrent.X, MyCurrent.Z, points(0).X, points(0).Z, dRotAngle)
                Else
                    Dim oPoint1 As Point3D = MyCurrent
                    Dim oPoint2 As Point3D = points(0)
                    oPoint1 = GetWorkingPlanePoint(oPoint1)
                    oPoint2 = GetWorkingPlanePoint(oPoint2)

                    oMath.LineInclination(oPoint1.X, oPoint1.Y, oPoint2.X, oPoint2.Y, dRotAngle)
                End If
            Else
                dRotAngle = 0
            End If

            If ObjectManipulatorArc Then
                Dim currTransf(,) As Double = MyBase.ObjectManipulator.Transformation.Matrix
            End If

            If TextBoxValues(1) <> "" Then
                sValues(1) = TextBoxValues(1)
            Else
                sValues(1) = dRotAngle.ToString(sF2)
            End If
            DrawText(mouseLoc.X + iX, Height - (mouseLoc.Y + iY), sMessages(1) & sValues(1), m_TextFont, Color.Black, ContentAlignment.BottomLeft)

            If TextBoxCurrentIndex = TextBoxMaxIndex Then
                TextBox1.Visible = False
                Button1.Visible = True
                Button1.Focus()
                Button1.Text = g_oTranslator.GetText(g_oTranslator.GetText("OK"))
            Else
                TextBox1.Visible = True
                Button1.Visible = False
                If TextBox1.Text = "" Or TextBox1.SelectionLength <> 0 Then
                    TextBox1.Text = sValues(TextBoxCurrentIndex)
                    TextBox1.Focus()
                    TextBox1.SelectionStart = 0
                    TextBox1.SelectionLength = Len(TextBox1.Text)
                End If
            End If

            Select Case TextBoxCurrentIndex
                Case 1
                    TextBox1.Left = mouseLoc.X + TextLength(sMessages(TextBoxCurrentIndex))
                    TextBox1.Top = yTop + mouseLoc.Y + TEXTBOX_TOP * iY - TEXTBOX_HEIGHT
                Case 2
                    Button1.Left = mouseLoc.X + 2 * iX + 20
                    Button1.Top = yTop + mouseLoc.Y + TEXTBOX_TOP * iY - TEXTBOX_HEIGHT + iY
            End Select

            If TextBoxCurrentIndex <> TextBoxMaxIndex Then
                TextBox1.Refresh()
            End If

            GoTo EndSub
        End If

        ' Scale with nothing picked: ScaleFactor is reset to 1 on every call, so the default reads
        ' 1 until a value is typed.
        If CommandScale AndAlso points.Count = 0 Then

            sMessages(1) = ModGeneral.g_oTranslator.GetText("SCALE") & " = "

            ScaleFactor = 1

            If TextBoxValues(1) <> "" Then
                sValues(1) = TextBoxValues(1)
            Else
                sValues(1) = ScaleFactor.ToString(sF2)
            End If
            DrawText(mouseLoc.X + iX, Height - (mouseLoc.Y + iY), sMessages(1) & sValues(1), m_TextFont, Color.Black, ContentAlignment.BottomLeft)

            If TextBoxCurrentIndex = TextBoxMaxIndex Then
                TextBox1.Visible = False
                Button1.Visible = True
                Button1.Focus()
                Button1.Text = g_oTranslator.GetText(g_oTranslator.GetText("OK"))
            Else
                TextBox1.Visible = True
                Button1.Visible = False
                If TextBox1.Text = "" Or TextBox1.SelectionLength <> 0 Then
                    TextBox1.Text = sValues(TextBoxCurrentIndex)
                    TextBox1.Focus()
                    TextBox1.SelectionStart = 0
                    TextBox1.SelectionLength = Len(TextBox1.Text)
                End If
            End If

            Select Case TextBoxCurrentIndex
                Case 1
                    TextBox1.Left = mouseLoc.X + TextLength(sMessages(TextBoxCurrentIndex))
                    TextBox1.Top = yTop + mouseLoc.Y + TEXTBOX_TOP * iY - TEXTBOX_HEIGHT
                Case 2
                    Button1.Left = mouseLoc.X + 2 * iX + 20
                    Button1.Top = yTop + mouseLoc.Y + TEXTBOX_TOP * iY - TEXTBOX_HEIGHT + iY
            End Select

            If TextBoxCurrentIndex <> TextBoxMaxIndex Then
                TextBox1.Refresh()
            End If

            GoTo EndSub
        End If

        ' Arc from start, end and radius once both ends exist: the suggested radius is the
        ' in-plane distance from the first end point to the cursor.
        If DrawingArcStartEndRadius AndAlso points.Count = 2 Then

            sMessages(1) = ModGeneral.g_oTranslator.GetText("RADIUS") & " = "

            If mPlane = Plane.XY Then
                oMath.Distance(MyCurrent.X, MyCurrent.Y, points(0).X, points(0).Y, dRadius)
            ElseIf mPlane = Plane.YZ Then
                oMath.Distance(MyCurrent.Y, MyCurrent.Z, points(0).Y, points(0).Z, dRadius)
            ElseIf mPlane = Plane.ZX Then
                oMath.Distance(MyCurrent.Z, MyCurrent.X, points(0).Z, points(0).X, dRadius)
            Else
                Dim oPoint1 As Point3D = MyCurrent
                Dim oPoint2 As Point3D = points(0)
                oPoint1 = GetWorkingPlanePoint(oPoint1)
                oPoint2 = GetWorkingPlanePoint(oPoint2)

                oMath.Distance(oPoint1.X, oPoint1.Y, oPoint2.X, oPoint2.Y, dRadius)
            End If

            If TextBoxValues(1) <> "" Then
                sValues(1) = TextBoxValues(1)
            Else
                sValues(1) = dRadius.ToString(sF2)
            End If
            DrawText(mouseLoc.X + iX, Height - (mouseLoc.Y + iY), sMessages(1) & sValues(1), m_TextFont, Color.Black, ContentAlignment.BottomLeft)

            If TextBoxCurrentIndex = TextBoxMaxIndex Then
                TextBox1.Visible = False
                Button1.Visible = True
                Button1.Focus()
                Button1.Text = g_oTranslator.GetText(g_oTranslator.GetText("OK"))
            Else
                TextBox1.Visible = True
                Button1.Visible = False
                If TextBox1.Text = "" Or TextBox1.SelectionLength <> 0 Then
                    TextBox1.Text = sValues(TextBoxCurrentIndex)
                    TextBox1.Focus()
                    TextBox1.SelectionStart = 0
                    TextBox1.SelectionLength = Len(TextBox1.Text)
                End If

            End If
            ' iXOffset shifts the button 28 pixels past 2 * iX, so its Left is the mouse X plus
            ' 72.
            iXOffset = 28
            Select Case TextBoxCurrentIndex
                Case 1
                    TextBox1.Left = mouseLoc.X + TextLength(sMessages(TextBoxCurrentIndex))
                    TextBox1.Top = yTop + mouseLoc.Y + TEXTBOX_TOP * iY - TEXTBOX_HEIGHT
                Case 2
                    Button1.Left = mouseLoc.X + 2 * iX + iXOffset
                    Button1.Top = yTop + mouseLoc.Y + TEXTBOX_TOP * iY - TEXTBOX_HEIGHT + iY
            End Select

            If TextBoxCurrentIndex <> TextBoxMaxIndex Then
                TextBox1.Refresh()
            End If

            GoTo EndSub
        End If

        ' Arc sweep once the start and second points exist, or a rotate drag of the arc
        ' manipulator. AndAlso binds tighter than OrElse, so the first three tests form one
        ' alternative. The label names the manipulator's drag axis when there is one, and falls
        ' back to the generic ANGLE label otherwise.
        If DrawingArc AndAlso points.Count = 2 AndAlso TextBoxMaxIndex = 2 OrElse (ObjectManipulatorArc AndAlso ObjectManipulatoractionType = ObjectManipulator.actionType.Rotate) Then

            If Not ObjectManipulatoractionAxis Is Nothing Then
                Select Case ObjectManipulatoractionAxis
                    Case Vector3D.AxisX
                        sMessages(1) = ModGeneral.g_oTranslator.GetText("ANGLE_X") & " = "
                    Case Vector3D.AxisY
                        sMessages(1) = ModGeneral.g_oTranslator.GetText("ANGLE_Y") & " = "
                    Case Vector3D.AxisZ
                        sMessages(1) = ModGeneral.g_oTranslator.GetText("ANGLE_Z") & " = "
                End Select
            Else
                sMessages(1) = ModGeneral.g_oTranslator.GetText("ANGLE") & " = "
            End If

            ' Sweep angle: AngleDif of two inclinations, from points(0) to the cursor and from
            ' points(0) to points(1). IsClockwise on the triple (first point, second point,
            ' cursor) then sets the sign, making the angle negative when it returns True.
            If Not ObjectManipulatorArc Then
                ' Inclination of the line that starts from the first point and passes through current center point
                If mPlane = Plane.XY Then
                    oMath.LineInclination(MyCurrent.X, MyCurrent.Y, points(0).X, points(0).Y, dAngle)

                    ' Inclination of the line that starts from the first point and passes through the 2nd arc point (move point)
                    oMath.LineInclination(points(1).X, points(1).Y, points(0).X, points(0).Y, dAngOldAnnot)
                ElseIf mPlane = Plane.YZ Then
                    oMath.LineInclination(MyCurrent.Y, MyCurrent.Z, points(0).Y, points(0).Z, dAngle)

                    ' Inclination of the line that starts from the first point and passes through the 2nd arc point (move point)
                    oMath.LineInclination(points(1).Y, points(1).Z, points(0).Y, points(0).Z, dAngOldAnnot)
                ElseIf mPlane = Plane.ZX Then
                    oMath.LineInclination(MyCurrent.X, MyCurrent.Z, points(0).X, points(0).Z, dAngle)

                    ' Inclination of the line that starts from the first point and passes through the 2nd arc point (move point)
                    oMath.LineInclination(points(1).X, points(1).Z, points(0).X, points(0).Z, dAngOldAnnot)
                Else
                    Dim oPoint1 As Point3D = MyCurrent
                    Dim oPoint2 As Point3D = points(0)
                    oPoint1 = GetWorkingPlanePoint(oPoint1)
                    oPoint2 = GetWorkingPlanePoint(oPoint2)

                    oMath.LineInclination(oPoint1.X, oPoint1.Y, oPoint2.X, oPoint2.Y, dAngle)

                    ' Inclination of the line that starts from the first point and passes through the 2nd arc point (move point)
                    oPoint1 = points(1) : oPoint2 = points(0)
                    oPoint1 = GetWorkingPlanePoint(oPoint1)
                    oPoint2 = GetWorkingPlanePoint(oPoint2)
                    oMath.LineInclination(oPoint1.X, oPoint1.Y, oPoint2.X, oPoint2.Y, dAngOldAnnot)
                End If

                dAngle = oMath.AngleDif(dAngle, dAngOldAnnot)

                ' The three points sit at indices 1 to 3 and index 0 is left at 0. On a custom
                ' plane the points are converted to plane coordinates first, keeping the same
                ' order: first, second, cursor.
                Dim dXVect(3) As Double, dYVect(3) As Double
                If mPlane = Plane.XY Then
                    dXVect(1) = points(0).X : dYVect(1) = points(0).Y
                    dXVect(2) = points(1).X : dYVect(2) = points(1).Y
                    dXVect(3) = MyCurrent.X : dYVect(3) = MyCurrent.Y
                ElseIf mPlane = Plane.YZ Then
                    dXVect(1) = points(0).Y : dYVect(1) = points(0).Z
                    dXVect(2) = points(1).Y : dYVect(2) = points(1).Z
                    dXVect(3) = MyCurrent.Y : dYVect(3) = MyCurrent.Z
                ElseIf mPlane = Plane.ZX Then
                    dXVect(1) = points(0).X : dYVect(1) = points(0).Z
                    dXVect(2) = points(1).X : dYVect(2) = points(1).Z
                    dXVect(3) = MyCurrent.X : dYVect(3) = MyCurrent.Z
                Else
                    Dim oPoint1 As Point3D = points(1)
                    Dim oPoint2 As Point3D = points(0)
                    oPoint1 = GetWorkingPlanePoint(oPoint1)
                    oPoint2 = GetWorkingPlanePoint(oPoint2)
                    dXVect(1) = oPoint2.X : dYVect(1) = oPoint2.Y
                    dXVect(2) = oPoint1.X : dYVect(2) = oPoint1.Y
                    oPoint1 = MyCurrent
                    oPoint1 = GetWorkingPlanePoint(oPoint1)
                    dXVect(3) = oPoint1.X : dYVect(3) = oPoint1.Y
                End If

                If oMath.IsClockwise(dXVect, dYVect) Then dAngle = -dAngle

            Else
                ' A manipulator rotation needs a drag axis; without one the method leaves through
                ' EndSub without drawing. Otherwise the angle comes from
                ' GetAxisTransformationRotation.
                If ObjectManipulatoractionAxis Is Nothing Then GoTo EndSub
                dAngle = GetAxisTransformationRotation()
            End If

            If TextBoxValues(1) <> "" Then
                sValues(1) = TextBoxValues(1)
            Else
                sValues(1) = dAngle.ToString(sF2)
            End If
            DrawText(mouseLoc.X + iX, Height - (mouseLoc.Y + iY), sMessages(1) & sValues(1), m_TextFont, Color.Black, ContentAlignment.BottomLeft)

            If TextBoxCurrentIndex = TextBoxMaxIndex Then
                TextBox1.Visible = False
                Button1.Visible = True
                Button1.Focus()
                Button1.Text = g_oTranslator.GetText(g_oTranslator.GetText("OK"))
            Else
                TextBox1.Visible = True
                Button1.Visible = False
                If TextBox1.Text = "" Or TextBox1.SelectionLength <> 0 Then
                    TextBox1.Text = sValues(TextBoxCurrentIndex)
                    TextBox1.Focus()
                    TextBox1.SelectionStart = 0
                    TextBox1.SelectionLength = Len(TextBox1.Text)
                End If

            End If

            Select Case TextBoxCurrentIndex
                Case 1
                    TextBox1.Left = mouseLoc.X + TextLength(sMessages(TextBoxCurrentIndex))
                    TextBox1.Top = yTop + mouseLoc.Y + TEXTBOX_TOP * iY - TEXTBOX_HEIGHT
                Case 2
                    Button1.Left = mouseLoc.X + 2 * iX + 25
                    Button1.Top = yTop + mouseLoc.Y + TEXTBOX_TOP * iY - TEXTBOX_HEIGHT + iY
            End Select

            If TextBoxCurrentIndex <> TextBoxMaxIndex Then
                TextBox1.Refresh()
            End If

            GoTo EndSub
        End If

        ' Rectangular array after the base point: two spacing rows and two count rows, plus the
        ' button at index 5. Here dAngle and dRadius hold signed offsets from points(0) to the
        ' cursor along the plane's two axes. Labels name U and V under a UCS, the world axes on
        ' principal planes, or 1 and 2 on a custom plane.
        If CommandRectArray AndAlso points.Count = 1 AndAlso TextBoxMaxIndex = 5 Then

            If mPlane = Plane.XY Then
                If UCS_ON Then
                    sMessages(1) = ModGeneral.g_oTranslator.GetText("DISTANCE_U") & " = "
                    sMessages(2) = ModGeneral.g_oTranslator.GetText("DISTANCE_V") & " = "
                    sMessages(3) = ModGeneral.g_oTranslator.GetText("ITEMS_U") & " = "
                    sMessages(4) = ModGeneral.g_oTranslator.GetText("ITEMS_V") & " = "
                Else
                    sMessages(1) = ModGeneral.g_oTranslator.GetText("DISTANCE_X") & " = "
                    sMessages(2) = ModGeneral.g_oTranslator.GetText("DISTANCE_Y") & " = "
                    sMessages(3) = ModGeneral.g_oTranslator.GetText("ITEMS_X") & " = "
                    sMessages(4) = ModGeneral.g_oTranslator.GetText("ITEMS_Y") & " = "
                End If
                ' On XY the offsets are the cursor minus the base in X and Y: base (1, 1) and
                ' cursor (11, 6) give spacings of 10 and 5.
                dAngle = MyCurrent.X - points(0).X
                dRadius = MyCurrent.Y - points(0).Y
            ElseIf mPlane = Plane.YZ Then
                If UCS_ON Then
                    sMessages(1) = ModGeneral.g_oTranslator.GetText("DISTANCE_U") & " = "
                    sMessages(2) = ModGeneral.g_oTranslator.GetText("DISTANCE_V") & " = "
                    sMessages(3) = ModGeneral.g_oTranslator.GetText("ITEMS_U") & " = "
                    sMessages(4) = ModGeneral.g_oTranslator.GetText("ITEMS_V") & " = "
                Else
                    sMessages(1) = ModGeneral.g_oTranslator.GetText("DISTANCE_Y") & " = "
                    sMessages(2) = ModGeneral.g_oTranslator.GetText("DISTANCE_Z") & " = "
                    sMessages(3) = ModGeneral.g_oTranslator.GetText("ITEMS_Y") & " = "
                    sMessages(4) = ModGeneral.g_oTranslator.GetText("ITEMS_Z") & " = "
                End If
                dAngle = MyCurrent.Y - points(0).Y
                dRadius = MyCurrent.Z - points(0).Z
            ElseIf mPlane = Plane.ZX Then
                If UCS_ON Then
                    sMessages(1) = ModGeneral.g_oTranslator.GetText("DISTANCE_U") & " = "
                    sMessages(2) = ModGeneral.g_oTranslator.GetText("DISTANCE_V") & " = "
                    sMessages(3) = ModGeneral.g_oTranslator.GetText("ITEMS_U") & " = "
                    sMessages(4) = ModGeneral.g_oTranslator.GetText("ITEMS_V") & " = "
                Else
                    sMessages(1) = ModGeneral.g_oTranslator.GetText("DISTANCE_Z") & " = "
                    sMessages(2) = ModGeneral.g_oTranslator.GetText("DISTANCE_X") & " = "
                    sMessages(3) = ModGeneral.g_oTranslator.GetText("ITEMS_Z") & " = "
                    sMessages(4) = ModGeneral.g_oTranslator.GetText("ITEMS_X") & " = "
                End If
                dAngle = MyCurrent.X - points(0).X
                dRadius = MyCurrent.Z - points(0).Z
            Else
                If UCS_ON Then
                    sMessages(1) = ModGeneral.g_oTranslator.GetText("DISTANCE_U") & " = "
                    sMessages(2) = ModGeneral.g_oTranslator.GetText("DISTANCE_V") & " = "
                    sMessages(3) = ModGeneral.g_oTranslator.GetText("ITEMS_U") & " = "
                    sMessages(4) = ModGeneral.g_oTranslator.GetText("ITEMS_V") & " = "
                Else
                    sMessages(1) = ModGeneral.g_oTranslator.GetText("DISTANCE_1") & " = "
                    sMessages(2) = ModGeneral.g_oTranslator.GetText("DISTANCE_2") & " = "
                    sMessages(3) = ModGeneral.g_oTranslator.GetText("ITEMS_1") & " = "
                    sMessages(4) = ModGeneral.g_oTranslator.GetText("ITEMS_2") & " = "
                End If

                Dim oPoint1 As Point3D = GetWorkingPlanePoint(MyCurrent)
                Dim oPoint2 As Point3D = GetWorkingPlanePoint(points(0))

                dAngle = oPoint1.X - oPoint2.X
                dRadius = oPoint1.Y - oPoint2.Y
            End If


            If TextBoxValues(1) <> "" Then
                sValues(1) = TextBoxValues(1)
            Else
                sValues(1) = dAngle.ToString(sF2)
            End If
            DrawText(mouseLoc.X + iX, Height - (mouseLoc.Y + iY), sMessages(1) & sValues(1), m_TextFont, Color.Black, ContentAlignment.BottomLeft)

            If TextBoxValues(2) <> "" Then
                sValues(2) = TextBoxValues(2)
            Else
                sValues(2) = dRadius.ToString(sF2)
            End If
            DrawText(mouseLoc.X + iX, Height - (mouseLoc.Y + iY) - iY, sMessages(2) & sValues(2), m_TextFont, Color.Black, ContentAlignment.BottomLeft)

            ' The counts come from dArrayX and dArrayY and are printed with sF0.
            If TextBoxValues(3) <> "" Then
                sValues(3) = TextBoxValues(3)
            Else
                sValues(3) = dArrayX.ToString(sF0)
            End If
            DrawText(mouseLoc.X + iX, Height - (mouseLoc.Y + iY) - iY * 2, sMessages(3) & sValues(3), m_TextFont, Color.Black, ContentAlignment.BottomLeft)

            If TextBoxValues(4) <> "" Then
                sValues(4) = TextBoxValues(4)
            Else
                sValues(4) = dArrayY.ToString(sF0)
            End If
            DrawText(mouseLoc.X + iX, Height - (mouseLoc.Y + iY) - iY * 3, sMessages(4) & sValues(4), m_TextFont, Color.Black, ContentAlignment.BottomLeft)

            If TextBoxCurrentIndex = TextBoxMaxIndex Then
                TextBox1.Visible = False
                Button1.Visible = True
                Button1.Focus()
                Button1.Text = g_oTranslator.GetText(g_oTranslator.GetText("OK"))
            Else
                TextBox1.Visible = True
                Button1.Visible = False
                If TextBox1.Text = "" Or TextBox1.SelectionLength <> 0 Then
                    TextBox1.Text = sValues(TextBoxCurrentIndex)
                    TextBox1.Focus()
                    TextBox1.SelectionStart = 0
                    TextBox1.SelectionLength = Len(TextBox1.Text)
                End If

            End If

            Select Case TextBoxCurrentIndex
                Case 1
                    TextBox1.Left = mouseLoc.X + TextLength(sMessages(TextBoxCurrentIndex))
                    TextBox1.Top = yTop + mouseLoc.Y + TEXTBOX_TOP * iY - TEXTBOX_HEIGHT
                Case 2
                    TextBox1.Left = mouseLoc.X + TextLength(sMessages(TextBoxCurrentIndex))
                    TextBox1.Top = yTop + mouseLoc.Y + TEXTBOX_TOP * iY - TEXTBOX_HEIGHT + iY
                Case 3
                    TextBox1.Left = mouseLoc.X + TextLength(sMessages(TextBoxCurrentIndex))
                    TextBox1.Top = yTop + mouseLoc.Y + TEXTBOX_TOP * iY - TEXTBOX_HEIGHT + 2 * iY
                Case 4
                    TextBox1.Left = mouseLoc.X + TextLength(sMessages(TextBoxCurrentIndex))
                    TextBox1.Top = yTop + mouseLoc.Y + TEXTBOX_TOP * iY - TEXTBOX_HEIGHT + 3 * iY
                Case 5
                    ' The button's Left is 3.2 * 22 = 70.4 pixels from the cursor, on the fifth
                    ' row.
                    Button1.Left = mouseLoc.X + 3.2 * iX
                    Button1.Top = yTop + mouseLoc.Y + TEXTBOX_TOP * iY - TEXTBOX_HEIGHT + 4 * iY
            End Select

            If TextBoxCurrentIndex <> TextBoxMaxIndex Then
                TextBox1.Refresh()
            End If

            GoTo EndSub
        End If

        ' Rectangle after its first corner: length and width are signed offsets to the cursor, so
        ' dragging left or down gives negative values. Corner (2, 3) and cursor (7, 1) on XY give
        ' 5 and -2. Under a UCS they are multiplied by U_Sign and V_Sign.
        If DrawingRectangle AndAlso points.Count = 1 AndAlso TextBoxMaxIndex = 3 Then

            sMessages(1) = ModGeneral.g_oTranslator.GetText("LENGTH") & " = "
            sMessages(2) = ModGeneral.g_oTranslator.GetText("WIDTH") & " = "

            If mPlane = Plane.XY Then
                dAngle = MyCurrent.X - points(0).X
                dRadius = MyCurrent.Y - points(0).Y
            ElseIf mPlane = Plane.YZ Then
                dAngle = MyCurrent.Y - points(0).Y
                dRadius = MyCurrent.Z - points(0).Z
            ElseIf mPlane = Plane.ZX Then
                dAngle = MyCurrent.X - points(0).X
                dRadius = MyCurrent.Z - points(0).Z
            Else
                Dim oPoint1 As Point3D = GetWorkingPlanePoint(MyCurrent)
                Dim oPoint2 As Point3D = GetWorkingPlanePoint(points(0))

                dAngle = oPoint1.X - oPoint2.X
                dRadius = oPoint1.Y - oPoint2.Y
            End If

            If UCS_ON Then
                dAngle *= U_Sign
                dRadius *= V_Sign
            End If

            If TextBoxValues(1) <> "" Then
                sValues(1) = TextBoxValues(1)
            Else
                sValues(1) = dAngle.ToString(sF2)
            End If
            DrawText(mouseLoc.X + iX, Height - (mouseLoc.Y + iY), sMessages(1) & sValues(1), m_TextFont, Color.Black, ContentAlignment.BottomLeft)

            If TextBoxValues(2) <> "" Then
                sValues(2) = TextBoxValues(2)
            Else
                sValues(2) = dRadius.ToString(sF2)
            End If
            DrawText(mouseLoc.X + iX, Height - (mouseLoc.Y + iY) - iY, sMessages(2) & sValues(2), m_TextFont, Color.Black, ContentAlignment.BottomLeft)

            If TextBoxCurrentIndex = TextBoxMaxIndex Then
                TextBox1.Visible = False
                Button1.Visible = True
                Button1.Focus()
                Button1.Text = g_oTranslator.GetText(g_oTranslator.GetText("OK"))
            Else
                TextBox1.Visible = True
                Button1.Visible = False
                If TextBox1.Text = "" Or TextBox1.SelectionLength <> 0 Then
                    TextBox1.Text = sValues(TextBoxCurrentIndex)
                    TextBox1.Focus()
                    TextBox1.SelectionStart = 0
                    TextBox1.SelectionLength = Len(TextBox1.Text)
                End If

            End If

            Select Case TextBoxCurrentIndex
                Case 1
                    TextBox1.Left = mouseLoc.X + TextLength(sMessages(TextBoxCurrentIndex))
                    TextBox1.Top = yTop + mouseLoc.Y + TEXTBOX_TOP * iY - TEXTBOX_HEIGHT
                Case 2
                    TextBox1.Left = mouseLoc.X + TextLength(sMessages(TextBoxCurrentIndex))
                    TextBox1.Top = yTop + mouseLoc.Y + TEXTBOX_TOP * iY - TEXTBOX_HEIGHT + iY
                Case 3
                    ' The button is 2.8 * 22 = 61.6 pixels to the right of the cursor, on the
                    ' third row.
                    Button1.Left = mouseLoc.X + 2.8 * iX
                    Button1.Top = yTop + mouseLoc.Y + TEXTBOX_TOP * iY - TEXTBOX_HEIGHT + 2 * iY
            End Select

            If TextBoxCurrentIndex <> TextBoxMaxIndex Then
                TextBox1.Refresh()
            End If

            GoTo EndSub
        End If

        ' Move or copy after the base point: the same signed offsets as the rectangle, labelled as
        ' distances, without the U_Sign and V_Sign factors.
        If (CommandMove OrElse CommandCopy) AndAlso points.Count = 1 AndAlso TextBoxMaxIndex = 3 Then

            If mPlane = Plane.XY Then
                If UCS_ON Then
                    sMessages(1) = ModGeneral.g_oTranslator.GetText("DISTANCE_U") & " = "
                    sMessages(2) = ModGeneral.g_oTranslator.GetText("DISTANCE_V") & " = "
                Else
                    sMessages(1) = ModGeneral.g_oTranslator.GetText("DISTANCE_X") & " = "
                    sMessages(2) = ModGeneral.g_oTranslator.GetText("DISTANCE_Y") & " = "
                End If

                dAngle = MyCurrent.X - points(0).X
                dRadius = MyCurrent.Y - points(0).Y
            ElseIf mPlane = Plane.YZ Then
                If UCS_ON Then
                    sMessages(1) = ModGeneral.g_oTranslator.GetText("DISTANCE_U") & " = "
                    sMessages(2) = ModGeneral.g_oTranslator.GetText("DISTANCE_V") & " = "
                Else
                    sMessages(1) = ModGeneral.g_oTranslator.GetText("DISTANCE_Y") & " = "
                    sMessages(2) = ModGeneral.g_oTranslator.GetText("DISTANCE_Z") & " = "
                End If

                dAngle = MyCurrent.Y - points(0).Y
                dRadius = MyCurrent.Z - points(0).Z
            ElseIf mPlane = Plane.ZX Then
                If UCS_ON Then
                    sMessages(1) = ModGeneral.g_oTranslator.GetText("DISTANCE_U") & " = "
                    sMessages(2) = ModGeneral.g_oTranslator.GetText("DISTANCE_V") & " = "
                Else
                    sMessages(1) = ModGeneral.g_oTranslator.GetText("DISTANCE_Z") & " = "
                    sMessages(2) = ModGeneral.g_oTranslator.GetText("DISTANCE_X") & " = "
                End If

                dAngle = MyCurrent.X - points(0).X
                dRadius = MyCurrent.Z - points(0).Z
            Else
                If UCS_ON Then
                    sMessages(1) = ModGeneral.g_oTranslator.GetText("DISTANCE_U") & " = "
                    sMessages(2) = ModGeneral.g_oTranslator.GetText("DISTANCE_V") & " = "
                Else
                    sMessages(1) = ModGeneral.g_oTranslator.GetText("DISTANCE_1") & " = "
                    sMessages(2) = ModGeneral.g_oTranslator.GetText("DISTANCE_2") & " = "
                End If

                Dim oPoint1 As Point3D = GetWorkingPlanePoint(MyCurrent)
                Dim oPoint2 As Point3D = GetWorkingPlanePoint(points(0))

                dAngle = oPoint1.X - oPoint2.X
                dRadius = oPoint1.Y - oPoint2.Y
            End If

            If TextBoxValues(1) <> "" Then
                sValues(1) = TextBoxValues(1)
            Else
                sValues(1) = dAngle.ToString(sF2)
            End If
            DrawText(mouseLoc.X + iX, Height - (mouseLoc.Y + iY), sMessages(1) & sValues(1), m_TextFont, Color.Black, ContentAlignment.BottomLeft)

            If TextBoxValues(2) <> "" Then
                sValues(2) = TextBoxValues(2)
            Else
                sValues(2) = dRadius.ToString(sF2)
            End If
            DrawText(mouseLoc.X + iX, Height - (mouseLoc.Y + iY) - iY, sMessages(2) & sValues(2), m_TextFont, Color.Black, ContentAlignment.BottomLeft)


            If TextBoxCurrentIndex = TextBoxMaxIndex Then
                TextBox1.Visible = False
                Button1.Visible = True
                Button1.Focus()
                Button1.Text = g_oTranslator.GetText(g_oTranslator.GetText("OK"))
            Else
                TextBox1.Visible = True
                Button1.Visible = False
                If TextBox1.Text = "" Or TextBox1.SelectionLength <> 0 Then
                    TextBox1.Text = sValues(TextBoxCurrentIndex)
                    TextBox1.Focus()
                    TextBox1.SelectionStart = 0
                    TextBox1.SelectionLength = Len(TextBox1.Text)
                End If

            End If

            Select Case TextBoxCurrentIndex
                Case 1
                    TextBox1.Left = mouseLoc.X + TextLength(sMessages(TextBoxCurrentIndex))
                    TextBox1.Top = yTop + mouseLoc.Y + TEXTBOX_TOP * iY - TEXTBOX_HEIGHT
                Case 2
                    TextBox1.Left = mouseLoc.X + TextLength(sMessages(TextBoxCurrentIndex))
                    TextBox1.Top = yTop + mouseLoc.Y + TEXTBOX_TOP * iY - TEXTBOX_HEIGHT + iY
                Case 3
                    Button1.Left = mouseLoc.X + 3.2 * iX
                    Button1.Top = yTop + mouseLoc.Y + TEXTBOX_TOP * iY - TEXTBOX_HEIGHT + 2 * iY
            End Select

            If TextBoxCurrentIndex <> TextBoxMaxIndex Then
                TextBox1.Refresh()
            End If

            GoTo EndSub
        End If


        ' Fillet or chamfer command: one row holding the in-plane distance from points(0) to the
        ' cursor. A non-zero prevArcFilletRadius or prevChamferDist takes precedence even over
        ' typed text, so the previous value stays on screen. Only when it is 0 do typed text, and
        ' then the live distance, apply.
        If CommandArcFillet OrElse CommandChamfer Then
            If CommandArcFillet Then
                sMessages(1) = ModGeneral.g_oTranslator.GetText("RADIUS") & " = "
            ElseIf CommandChamfer Then
                sMessages(1) = ModGeneral.g_oTranslator.GetText("DISTANCE") & " = "
            End If

            If mPlane = Plane.XY Then
                ' dOk is the distance between points(0) and the cursor, so points must not be
                ' empty.
                oMath.Distance(MyCurrent.X, MyCurrent.Y, points(0).X, points(0).Y, dOk)
            ElseIf mPlane = Plane.YZ Then
                oMath.Distance(MyCurrent.Y, MyCurrent.Z, points(0).Y, points(0).Z, dOk)
            ElseIf mPlane = Plane.ZX Then
                oMath.Distance(MyCurrent.Z, MyCurrent.X, points(0).Z, points(0).X, dOk)
            Else
                Dim oPoint1 As Point3D = MyCurrent
                Dim oPoint2 As Point3D = points(0)
                oPoint1 = GetWorkingPlanePoint(oPoint1)
                oPoint2 = GetWorkingPlanePoint(oPoint2)

                oMath.Distance(oPoint1.X, oPoint1.Y, oPoint2.X, oPoint2.Y, dOk)
            End If

            If CommandArcFillet Then
                If prevArcFilletRadius = 0 Then
                    If TextBoxValues(1) <> "" Then
                        sValues(1) = TextBoxValues(1)
                    Else
                        sValues(1) = dOk.ToString(sF2)
                    End If
                Else
                    sValues(1) = prevArcFilletRadius.ToString(sF2)
                End If
            ElseIf CommandChamfer Then
                If prevChamferDist = 0 Then
                    If TextBoxValues(1) <> "" Then
                        sValues(1) = TextBoxValues(1)
                    Else
                        sValues(1) = dOk.ToString(sF2)
                    End If
                Else
                    sValues(1) = prevChamferDist.ToString(sF2)
                End If
            End If

            DrawText(mouseLoc.X + iX, Height - (mouseLoc.Y + iY), sMessages(1) & sValues(1), m_TextFont, Color.Black, ContentAlignment.BottomLeft)

            If TextBoxCurrentIndex = TextBoxMaxIndex Then
                TextBox1.Visible = False
                Button1.Visible = True
                Button1.Focus()
                Button1.Text = g_oTranslator.GetText(g_oTranslator.GetText("OK"))
            Else
                TextBox1.Visible = True
                Button1.Visible = False
                If TextBox1.Text = "" Or TextBox1.SelectionLength <> 0 Then
                    TextBox1.Text = sValues(TextBoxCurrentIndex)
                    TextBox1.Focus()
                    TextBox1.SelectionStart = 0
                    TextBox1.SelectionLength = Len(TextBox1.Text)
                End If

            End If

            ' The button offset follows the label: 22 extra pixels after the radius label and 33
            ' after the distance label.
            If CommandArcFillet Then
                iXOffset = 22
            Else
                iXOffset = 33
            End If

            Select Case TextBoxCurrentIndex
                Case 1
                    TextBox1.Left = mouseLoc.X + TextLength(sMessages(TextBoxCurrentIndex))
                    TextBox1.Top = yTop + mouseLoc.Y + TEXTBOX_TOP * iY - TEXTBOX_HEIGHT
                Case 2
                    Button1.Left = mouseLoc.X + 2 * iX + iXOffset
                    Button1.Top = yTop + mouseLoc.Y + TEXTBOX_TOP * iY - TEXTBOX_HEIGHT + iY
            End Select

            If TextBoxCurrentIndex <> TextBoxMaxIndex Then
                TextBox1.Refresh()
            End If

            GoTo EndSub
        End If


        ' Offset command with a two-index dialog: GetOffsetDistance measures the suggested
        ' distance for the cursor, shown in one row with the button at index 2.
        If CommandOffset AndAlso TextBoxMaxIndex = 2 Then

            sMessages(1) = ModGeneral.g_oTranslator.GetText("DISTANCE") & " = "
            dLength = GetOffsetDistance(MyCurrent)
            If TextBoxValues(1) <> "" Then
                sValues(1) = TextBoxValues(1)
            Else
                sValues(1) = dLength.ToString(sF2)
            End If
            DrawText(mouseLoc.X + iX, Height - (mouseLoc.Y + iY), sMessages(1) & sValues(1), m_TextFont, Color.Black, ContentAlignment.BottomLeft)

            If TextBoxCurrentIndex = TextBoxMaxIndex Then
                TextBox1.Visible = False
                Button1.Visible = True
                Button1.Focus()
                Button1.Text = g_oTranslator.GetText(g_oTranslator.GetText("OK"))
            Else
                TextBox1.Visible = True
                Button1.Visible = False
                If TextBox1.Text = "" Or TextBox1.SelectionLength <> 0 Then
                    TextBox1.Text = sValues(TextBoxCurrentIndex)
                    TextBox1.Focus()
                    TextBox1.SelectionStart = 0
                    TextBox1.SelectionLength = Len(TextBox1.Text)
                End If

            End If

            Select Case TextBoxCurrentIndex
                Case 1
                    TextBox1.Left = mouseLoc.X + TextLength(sMessages(TextBoxCurrentIndex))
                    TextBox1.Top = yTop + mouseLoc.Y + TEXTBOX_TOP * iY - TEXTBOX_HEIGHT
                Case 2
                    Button1.Left = mouseLoc.X + 2 * iX + 33
                    Button1.Top = yTop + mouseLoc.Y + TEXTBOX_TOP * iY - TEXTBOX_HEIGHT + iY
            End Select

            If TextBoxCurrentIndex <> TextBoxMaxIndex Then
                TextBox1.Refresh()
            End If

            GoTo EndSub
        End If

' Every handled case jumps here, so the guard is cleared whichever block ran. A call that matches
' no case also falls through to this point.
EndSub:
        bIsExecuting = False

        Exit Sub
' Reports the error with the method and file name. Resume Next then continues after the failing
' statement, so the rest of the block still runs and the method normally reaches EndSub.
ErrHandler:
        ShowErrorMessage(Err.Description, "Sub ShowTextBoxes", "DraftingViewportLayout.vb")
        Resume Next
    End Sub

End Class
End Namespace
