' Keeps a 2D drawing layer inside an Eyeshot viewport layout, along with clipboard handling for a
' label and a text box and a temporary trim trail drawn over the view. PrintText places text,
' sizing it with GetTextSize, which measures the text's outline polylines. ClearDrawingText,
' ClearDrawings and HasDrawing each scan the entity list for entities whose layer name matches
' that of Layers(m_2DLayer), and DoShowDrawing swaps which of the 2D and 3D layers is visible.
' ClipboardCopy and ClipboardCut copy the number that follows " = ", and AddTrimVisualEffect
' collects trail points that DrawTrimVisualEffect draws with OpenGL until KillTrimVisualEffect
' clears them.
Imports devDept
Imports devDept.Eyeshot
Imports devDept.Eyeshot.Entities
Imports devDept.Geometry
Imports devDept.Graphics
Imports OpenGL

Namespace DraftingViewportLayoutNameSpace
Partial Friend Class DraftingViewportLayout
    Inherits devDept.Eyeshot.ViewportLayout


    ''' <summary>
    ''' Deletes the Text entities on the 2D layer whose insertion point InPoints accepts for p1 and
    ''' p2; other entity types on that layer are kept. Selection is cleared first so that
    ''' DeleteSelected removes only what this pass marks.
    ''' </summary>
    Private Sub ClearDrawingText(ByVal p1 As Point3D, ByVal p2 As Point3D)
        Dim sLayerName As String
        Dim lItem As Entity
        Dim sName As String
        Dim dX As Double
        Dim dY As Double
        Dim lItems As Integer

        On Error GoTo ERR_

        sName = Layers(m_2DLayer).Name

        lItems = 0
        Entities.ClearSelection()
        For Each lItem In Entities
            ' Lets pending window messages run on each entity during the scan.
            Application.DoEvents()

            sLayerName = GetLayerName(lItem)
            If sLayerName = sName Then
                If TypeOf lItem Is Eyeshot.Entities.Text Then
                    With CType(lItem, Eyeshot.Entities.Text)
                        If InPoints(.InsertionPoint.X, .InsertionPoint.Y, p1, p2) Then
                            lItems = lItems + 1
                            lItem.Selected = True
                        End If
                    End With
                End If
            End If
        Next

        ' A nonzero count converts to True, so deletion and redraw happen only when at least one
        ' text matched.
        If lItems Then
            Entities.DeleteSelected()
            Invalidate()
        End If

        Exit Sub
ERR_:
        ' Resume Next continues with the statement after the failing one, so an error on one
        ' entity does not end the scan.
        ShowErrorMessage(Err.Description, "Sub ClearDrawingText", "DraftingViewportLayout.vb")
        Resume Next
    End Sub


    ''' <summary>
    ''' Adds sText as a Text entity on sLayerName in MyColor at p1 with height 0.15; when bCenter is
    ''' set, it first shrinks the height until the text fits the box from p1 to p2 and then centres
    ''' it.
    ''' </summary>
    Private Sub PrintText(ByVal sText As String, ByVal p1 As devDept.Geometry.Point3D, ByVal p2 As devDept.Geometry.Point3D, ByVal sLayerName As String, ByVal MyColor As System.Drawing.Color, ByVal bCenter As Boolean)
        Dim p As Point3D
        Dim mItem As Eyeshot.Entities.Text
        Dim dX As Double
        Dim dY As Double
        Dim dTx As Double
        Dim dTy As Double
        Dim lTextHeight As Double = 0.15
        Dim lCont As Integer

        On Error GoTo ERR_

        ' Empty text adds nothing.
        If Len(sText) = 0 Then Exit Sub

        Dim xAux As Double
        Dim yAux As Double
        p = New Point3D()
        p.X = p1.X
        p.Y = p1.Y
        If bCenter Then

            ' Each pass builds a trial text and measures it. If it fits, half the leftover space
            ' is added to p1, e.g. a box 4 wide with text 3 wide gives p.X = p1.X + 0.5. If it is
            ' too wide, the height is scaled by dTx/dX with a 0.98 margin, e.g. box 2, text 2.5
            ' gives 0.15 × 0.8 × 0.98 = 0.1176. Width is checked before height.
            Do

                mItem = New Eyeshot.Entities.Text(Plane.XY, p, sText, lTextHeight)
                GetTextSize(mItem, dX, dY)
                dTx = Math.Abs(p1.X - p2.X)
                dTy = Math.Abs(p1.Y - p2.Y)
                If dTx - dX >= 0 And dTy - dY >= 0 Then
                    p.X = p1.X + (dTx - dX) / 2
                    p.Y = p1.Y + (dTy - dY) / 2
                    Exit Do
                ElseIf dTx - dX < 0 Then
                    p.X = p1.X
                    p.Y = p1.Y
                    lTextHeight = lTextHeight * (dTx / dX) * 0.98
                    lCont = lCont + 1
                    ' lCont reaches 6 after six shrink passes, which ends the loop even if the
                    ' text still does not fit.
                    If lCont > 5 Then Exit Do
                ElseIf dTy - dY < 0 Then
                    p.X = p1.X
                    p.Y = p1.Y
                    lTextHeight = lTextHeight * (dTy / dY) * 0.98
                    lCont = lCont + 1
                    If lCont > 5 Then Exit Do
                Else
                    Exit Do
                End If

            Loop
        End If

        ' The entity is rebuilt from the final point and height; when the loop gave up, it sits at
        ' p1 with the last reduced height.
        mItem = New Eyeshot.Entities.Text(Plane.XY, p, sText, lTextHeight)
        Entities.Add(mItem, sLayerName, MyColor)

        Exit Sub
ERR_:
        ShowErrorMessage(Err.Description, "Sub PrintText", "DraftingViewportLayout.vb")
        Resume Next
    End Sub


    ''' <summary>
    ''' Returns the text's width and height through dx and dy as the bounding box of every vertex of
    ''' the polylines that ConvertToLinearPaths produces at tolerance 0.01, covering both the flat
    ''' and the nested arrays. It has no error handler of its own, so errors reach the caller's On
    ''' Error handler.
    ''' </summary>
    Private Sub GetTextSize(ByVal Ent As Entities.Entity, ByRef dx As Double, ByRef dy As Double)
        Dim mText As Entities.Text
        Dim Pnts() As Entities.LinearPath = Nothing
        Dim Pnts2()() As Entities.LinearPath = Nothing

        ' The extremes start at opposite limits so the first vertex sets both bounds; with no
        ' vertices, the result is negative infinity.
        Dim X1 As Double = Double.MaxValue
        Dim X2 As Double = Double.MinValue
        Dim Y1 As Double = Double.MaxValue
        Dim Y2 As Double = Double.MinValue

        Dim l As Integer
        Dim i As Integer
        Dim p As Integer

        mText = CType(Ent, Entities.Text)
        mText.ConvertToLinearPaths(0.01, Me, Pnts, Pnts2)
        mText.Selected = True
        For l = 0 To Pnts.Count - 1
            For i = 1 To Pnts(l).Vertices.Length
                If Pnts(l).Vertices(i - 1).X < X1 Then X1 = Pnts(l).Vertices(i - 1).X
                If Pnts(l).Vertices(i - 1).X > X2 Then X2 = Pnts(l).Vertices(i - 1).X
                If Pnts(l).Vertices(i - 1).Y < Y1 Then Y1 = Pnts(l).Vertices(i - 1).Y
                If Pnts(l).Vertices(i - 1).Y > Y2 Then Y2 = Pnts(l).Vertices(i - 1).Y
            Next i
        Next l

        For i = 0 To Pnts2.Count - 1
            For p = 0 To Pnts2(i).Count - 1
                For l = 1 To Pnts2(i)(p).Vertices.Length
                    If Pnts2(i)(p).Vertices(l - 1).X < X1 Then X1 = Pnts2(i)(p).Vertices(l - 1).X
                    If Pnts2(i)(p).Vertices(l - 1).X > X2 Then X2 = Pnts2(i)(p).Vertices(l - 1).X
                    If Pnts2(i)(p).Vertices(l - 1).Y < Y1 Then Y1 = Pnts2(i)(p).Vertices(l - 1).Y
                    If Pnts2(i)(p).Vertices(l - 1).Y > Y2 Then Y2 = Pnts2(i)(p).Vertices(l - 1).Y
                Next l
            Next p
        Next i

        dx = X2 - X1
        dy = Y2 - Y1

    End Sub

    ''' <summary>
    ''' Reports whether the 2D layer is visible; if reading it fails, Resume Next leaves the default
    ''' False as the result.
    ''' </summary>
    Public Function IsDrawing2DON() As Boolean

        On Error Resume Next

        Return Layers(m_2DLayer).Visible

    End Function


    ''' <summary>
    ''' Show = 1 switches to the top view with only the 2D layer visible, and any other value
    ''' restores MyViewType with only the 3D layer visible. m_CurrentLayer takes the upper-cased
    ''' name of the shown layer. Entities are regenerated after the visibility change and the view
    ''' is zoomed to fit afterwards.
    ''' </summary>
    Public Sub DoShowDrawing(ByVal Show As Short)

        On Error GoTo ERR_

        If Show = 1 Then
            ShowDrawing = True
        Else
            ShowDrawing = False
        End If

        If ShowDrawing Then
            SetView(viewType.Top, False, False)
            Invalidate()
            Layers(m_3DLayer).Visible = False
            Layers(m_2DLayer).Visible = True

            m_CurrentLayer = UCase(Layers(m_2DLayer).Name)

            Entities.Regen()
            Invalidate()

        Else
            SetView(MyViewType, False, False)
            Invalidate()
            Layers(m_3DLayer).Visible = True
            Layers(m_2DLayer).Visible = False

            m_CurrentLayer = UCase(Layers(m_3DLayer).Name)

            Entities.Regen()
            Invalidate()
        End If

        ZoomFit()

        Invalidate()

        ' Resets the cursor and empties the tooltip whichever mode was chosen.
        Me.Cursor = Cursors.Default

        tip.SetToolTip(Me, "")


        Exit Sub
ERR_:
        ShowErrorMessage(Err.Description, "Sub DoShowDrawing", "DraftingViewportLayout.vb")
        Resume Next
    End Sub


    ''' <summary>
    ''' Deletes every entity on the 2D layer without calling Invalidate, so the caller decides when
    ''' to redraw.
    ''' </summary>
    Private Sub ClearDrawings()
        Dim sLayerName As String
        Dim lItem As Entity
        Dim sName As String
        Dim lItems As Integer

        On Error GoTo ERR_

        sName = Layers(m_2DLayer).Name

        lItems = 0
        Entities.ClearSelection()
        For Each lItem In Entities
            Application.DoEvents()

            sLayerName = GetLayerName(lItem)
            If sLayerName = sName Then
                lItems = lItems + 1
                lItem.Selected = True
            End If
        Next

        If lItems Then
            Entities.DeleteSelected()
        End If

        Exit Sub
ERR_:
        ShowErrorMessage(Err.Description, "Sub ClearDrawings", "DraftingViewportLayout.vb")
        Resume Next
    End Sub


    ''' <summary>
    ''' Returns True as soon as one entity on the 2D layer is found.
    ''' </summary>
    Private Function HasDrawing() As Boolean
        Dim sLayerName As String
        Dim lItem As Entity
        Dim sName As String

        On Error GoTo ERR_

        sName = Layers(m_2DLayer).Name

        For Each lItem In Entities
            Application.DoEvents()

            sLayerName = GetLayerName(lItem)
            If sLayerName = sName Then
                Return True
            End If
        Next

        ' Reached only when no entity matched.
        HasDrawing = False

        Exit Function
ERR_:
        ShowErrorMessage(Err.Description, "Function HasDrawing", "DraftingViewportLayout.vb")
        Resume Next
    End Function

    ''' <summary>
    ''' Finds sFound in sText and copies the number after it to the clipboard. Val reads only the
    ''' leading numeric part, so "12.5 mm" copies "12.5"; Str$ adds a leading space that Trim
    ''' removes. A zero or non-numeric value is copied as "0". Returns False when sFound is absent
    ''' or nothing follows it.
    ''' </summary>
    Private Function GetClip(ByVal sText As String, ByVal sFound As String) As Boolean
        Dim lPos As Integer
        Dim sMyText As String = ""

        If Len(sText) > 0 Then
            lPos = InStr(sText, sFound)
            If lPos Then
                sText = Mid(sText, lPos + Len(sFound))
                If Len(sText) Then
                    ' Replacement is called with "," and "." before Val, which accepts only a dot
                    ' as the decimal separator.
                    Replacement(sText, ",", ".")
                    If Val(sText) Then
                        sMyText = Trim(Str$(Val(sText)))
                    Else
                        sMyText = "0"
                    End If
                End If
                If Len(sMyText) > 0 Then
                    Clipboard.Clear()
                    Call Clipboard.SetText(sMyText)
                    Return True
                End If
            End If
        End If
        Return False
    End Function

    Public Sub ClipboardCopy()
        Dim lPos As Integer
        Dim sTemp As String = ""
        Dim sText As String = ""

        On Error Resume Next

        ' The label takes priority; the text box is used only when the label is hidden.
        If Label1.Visible Then
            'copiar desde etiqueta
            sText = Label1.Text
            If Len(sText) > 0 Then
                'find 1st &= variable
                If GetClip(sText, g_oTranslator.GetText("ANGLE") & " = ") Then
                    Exit Sub
                End If
                If GetClip(sText, g_oTranslator.GetText("LENGTH") & " = ") Then
                    Exit Sub
                End If
                If GetClip(sText, g_oTranslator.GetText("DISTANCE") & " = ") Then
                    Exit Sub
                End If
                If GetClip(sText, g_oTranslator.GetText("DIAMETER") & " = ") Then
                    Exit Sub
                End If
                If GetClip(sText, g_oTranslator.GetText("AREA") & " = ") Then
                    Exit Sub
                End If
                If GetClip(sText, g_oTranslator.GetText("VOLUME") & " = ") Then
                    Exit Sub
                End If
                If GetClip(sText, g_oTranslator.GetText("MASS") & " = ") Then
                    Exit Sub
                End If

                ' With no known caption, the generic " = " search runs.
                lPos = InStr(sText, " = ")
                If lPos Then
                    'sacar el texto hasta el 1er valor
                    While lPos
                        sTemp = ""
                        sText = Mid(sText, lPos + 3)
                        If Len(sText) Then
                            Replacement(sText, ",", ".")
                            If Val(sText) Then
                                sTemp = Trim(Str$(Val(sText)))
                            Else
                                sTemp = "0"
                            End If
                        End If

                        lPos = InStr(sText, " = ")
                    End While
                    If Len(sTemp) > 0 Then
                        Clipboard.Clear()
                        Call Clipboard.SetText(sTemp)
                    End If
                End If
            End If
        ElseIf TextBox1.Visible Then

            'copiar desde edicion de texto
            sText = TextBox1.SelectedText
            ' The text box selection is copied as it is, without number parsing.
            If Len(sText) Then
                Clipboard.Clear()
                Call Clipboard.SetText(sText)
            End If

        End If

    End Sub

    ''' <summary>
    ''' Replaces the text box selection with the clipboard text and then selects the pasted text;
    ''' after the assignment, the caret sits after the insert, so stepping back by its length
    ''' selects it.
    ''' </summary>
    Public Sub ClipboardPaste()


        Dim sText As String

        On Error Resume Next

        sText = Clipboard.GetText()

        If TextBox1.Visible Then
            TextBox1.SelectedText = sText
            TextBox1.SelectionStart = TextBox1.SelectionStart - Len(sText)
            TextBox1.SelectionLength = Len(sText)
            TextBox1.Focus()
        End If


    End Sub


    ''' <summary>
    ''' Copies only the number after the first " = " in the selection and then removes the
    ''' selection. A zero or non-numeric value leaves both the clipboard and the text unchanged.
    ''' </summary>
    Public Sub ClipboardCut()
        Dim lPos As Integer
        Dim sText As String = ""

        On Error Resume Next

        If TextBox1.Visible Then
            sText = TextBox1.SelectedText
            If Len(sText) Then
                lPos = InStr(sText, " = ")
                If lPos Then
                    sText = Mid(sText, lPos + 3)
                    If Len(sText) Then
                        Replacement(sText, ",", ".")
                        If Val(sText) Then
                            sText = Trim(Str$(Val(sText)))

                            Clipboard.Clear()
                            Call Clipboard.SetText(sText)

                            TextBox1.SelectedText = ""
                        End If
                    End If
                End If
            End If
        End If


    End Sub


    ''' <summary>
    ''' Projects the mouse location onto mPlane, appends the point to the trail and redraws it. A
    ''' point equal to the last one is skipped so that no zero-length segment is added.
    ''' </summary>
    Public Sub AddTrimVisualEffect(currentLocation As System.Drawing.Point)
        On Error GoTo ERR_
        Dim NumPoints As Integer
        Dim pp As Point2D = Nothing
        Dim pp2 As Point2D = Nothing
        Dim lineP As Point3D = Nothing

        Dim bRepeatedPoints As Boolean = False

        ScreenToPlane(currentLocation, mPlane, lineP)

        NumPoints = TrimVisualEffectPoints.Count

        If NumPoints Then
            'comprobar no repetidos
            If lineP = TrimVisualEffectPoints.Item(NumPoints - 1) Then bRepeatedPoints = True
        End If

        If Not bRepeatedPoints Then
            TrimVisualEffectPoints.Add(lineP)
            DrawTrimVisualEffect()
        End If


        Exit Sub
ERR_:
        ShowErrorMessage(Err.Description, "Sub AddTrimVisualEffect", "DraftingViewportLayout.vb")
        Resume Next
    End Sub

    ''' <summary>
    ''' Draws the trail in screen coordinates as separate line segments, each from point p-1 to
    ''' point p, in TrimVisualEffectColor. Fewer than two points draw nothing.
    ''' </summary>
    Public Sub DrawTrimVisualEffect()
        On Error GoTo ERR_
        Dim p As Integer
        Dim NumPoints As Integer
        Dim pp As Point2D = Nothing
        Dim pp2 As Point2D = Nothing
        Dim lineP As Point3D = Nothing

        NumPoints = TrimVisualEffectPoints.Count
        For p = 1 To NumPoints - 1
            'ir dibujando lineas
            gl.Color3ub(TrimVisualEffectColor.R, TrimVisualEffectColor.G, TrimVisualEffectColor.B)
            gl.LineWidth(1)
            gl.Begin(gl.LINES)

            'dibujo de linea
            pp = WorldToScreen(TrimVisualEffectPoints.Item(p - 1))
            gl.Vertex2d(pp.X, pp.Y)
            pp2 = WorldToScreen(TrimVisualEffectPoints.Item(p))
            gl.Vertex2d(pp2.X, pp2.Y)

            gl.End()
        Next

        Exit Sub
ERR_:
        ShowErrorMessage(Err.Description, "Sub DrawTrimVisualEffect", "DraftingViewportLayout.vb")
        Resume Next
    End Sub

    ''' <summary>
    ''' Empties the trail and invalidates the view so the next repaint no longer shows it; an empty
    ''' trail returns early without a redraw.
    ''' </summary>
    Public Sub KillTrimVisualEffect()
        On Error GoTo ERR_
        Dim NumPoints As Integer

        NumPoints = TrimVisualEffectPoints.Count
        If NumPoints = 0 Then Exit Sub

        TrimVisualEffectPoints.Clear()

        Invalidate()

        Exit Sub
ERR_:
        ShowErrorMessage(Err.Description, "Sub KillTrimVisualEffect", "DraftingViewportLayout.vb")
        Resume Next
    End Sub


    Public Sub Help()


    End Sub

End Class
End Namespace
