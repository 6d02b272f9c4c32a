Imports System.Reflection
Imports devDept.Geometry
Imports devDept.Eyeshot.Entities

' Edit, View, Select and Information menus, keys, typed values and the mouse in the viewport.
Public Class ViewportJobTests

    ' Puts entities on the current layer, as the program's drawing commands do, and fits them in the view.
    Private Shared Sub AddToDrawing(ByVal frm As Form1, ByVal ParamArray ents As Entity())
        For Each ent As Entity In ents
            frm.viewportLayout1.Entities.Add(ent, ModGeneral.m_CurrentLayer)
        Next
        frm.viewportLayout1.ZoomFit()
    End Sub

    Private Shared Function Rectangle(ByVal x As Double, ByVal y As Double, ByVal w As Double, ByVal h As Double) As LinearPath
        Return New LinearPath({New Point3D(x, y, 0), New Point3D(x + w, y, 0), New Point3D(x + w, y + h, 0), New Point3D(x, y + h, 0), New Point3D(x, y, 0)})
    End Function

    Private Shared Function SelectedCount(ByVal frm As Form1) As Integer
        Return frm.viewportLayout1.Entities.Where(Function(ent) ent.Selected).Count()
    End Function

    ' Raises a control's key or mouse event as Windows Forms does.
    Private Shared Sub Raise(ByVal ctl As Control, ByVal method As String, ByVal args As EventArgs)
        ctl.GetType().GetMethod(method, BindingFlags.Instance Or BindingFlags.NonPublic, Nothing, {args.GetType()}, Nothing).Invoke(ctl, {args})
        Application.DoEvents()
    End Sub

    Private Shared Sub Press(ByVal frm As Form1, ByVal key As Keys)
        Raise(frm, "OnKeyDown", New KeyEventArgs(key))
    End Sub

    ' A value in TextBox1, then Enter there (TextBox1_KeyPress). Form1_KeyDown is not raised: with KeyPreview it ends the
    ' F3 pick at any key but F1-F3, so the value is put in the box as a whole.
    Private Shared Sub Type(ByVal frm As Form1, ByVal text As String)
        frm.TextBox1.Text = text
        Raise(frm.TextBox1, "OnKeyPress", New KeyPressEventArgs(ChrW(13)))
    End Sub

    Private Shared Sub Click(ByVal frm As Form1, ByVal at As Drawing.Point, Optional ByVal button As MouseButtons = MouseButtons.Left)
        Raise(frm.viewportLayout1, "OnMouseMove", New MouseEventArgs(MouseButtons.None, 0, at.X, at.Y, 0))
        Raise(frm.viewportLayout1, "OnMouseDown", New MouseEventArgs(button, 1, at.X, at.Y, 0))
        Raise(frm.viewportLayout1, "OnMouseUp", New MouseEventArgs(button, 1, at.X, at.Y, 0))
    End Sub

    ' A left drag. The program tells a drag from a click with user32 (IsDragging: GetCursorPos and
    ' GetAsyncKeyState), which throws under Mono and leaves bDrag as it was; bDrag is set as Windows would report it.
    Private Shared Sub Drag(ByVal frm As Form1, ByVal a As Drawing.Point, ByVal b As Drawing.Point)
        Dim v As Control = frm.viewportLayout1
        v.GetType().GetField("bDrag", BindingFlags.Instance Or BindingFlags.NonPublic).SetValue(v, True)
        Raise(v, "OnMouseDown", New MouseEventArgs(MouseButtons.Left, 1, a.X, a.Y, 0))
        Raise(v, "OnMouseMove", New MouseEventArgs(MouseButtons.Left, 0, b.X, b.Y, 0))
        Raise(v, "OnMouseUp", New MouseEventArgs(MouseButtons.Left, 1, b.X, b.Y, 0))
    End Sub

    ' Screen point (pixels, Y from the top) of a world point.
    Private Shared Function Screen(ByVal frm As Form1, ByVal x As Double, ByVal y As Double) As Drawing.Point
        Dim p As Point3D = frm.viewportLayout1.WorldToScreen(New Point3D(x, y, 0))
        Return New Drawing.Point(CInt(p.X), CInt(frm.viewportLayout1.Height - p.Y))
    End Function

    ' The viewport's FindIntersections of the given form: (elastic line, entity indexes) or
    ' (arc start, arc end, centre, radius X, radius Y, entity indexes).
    Private Shared Function FindIntersections(ByVal frm As Form1, ByVal ParamArray args As Object()) As Object
        Dim v As Object = frm.viewportLayout1
        Return v.GetType().GetMethods(BindingFlags.Instance Or BindingFlags.NonPublic).First(
            Function(m) m.Name = "FindIntersections" AndAlso m.GetParameters().Length = args.Length).Invoke(v, args)
    End Function

    Private Shared Function PixelsPerUnit(ByVal frm As Form1) As Double
        Return frm.viewportLayout1.WorldToScreen(1, 0, 0).X - frm.viewportLayout1.WorldToScreen(0, 0, 0).X
    End Function

    ' Delete takes both entities away, Undo brings them back, Redo takes them away again.
    <Fact>
    Public Sub DeleteUndoRedo()
        Dim frm As Form1 = StartProgram()
        Try
            AddToDrawing(frm, New Line(0, 0, 0, 10, 0, 0), New Line(0, 0, 0, 0, 10, 0))
            frm.SELECTALLToolStripMenuItem.PerformClick()
            frm.DELETEToolStripMenuItem.PerformClick()
            Assert.Equal(0, frm.viewportLayout1.Entities.Count)
            frm.UNDOToolStripMenuItem.PerformClick()
            Assert.Equal(2, frm.viewportLayout1.Entities.Count)
            frm.REDOToolStripMenuItem.PerformClick()
            Assert.Equal(0, frm.viewportLayout1.Entities.Count)
        Finally
            CloseUnchanged(frm)
        End Try
    End Sub

    ' Delete with nothing selected waits for a pick, and the picked entity goes; the Delete key does the same as the menu.
    <Fact>
    Public Sub DeleteWithoutSelectionWaitsForPick()
        Dim frm As Form1 = StartProgram()
        Try
            AddToDrawing(frm, New Line(0, 0, 0, 100, 0, 0), New Line(0, 50, 0, 100, 50, 0))
            Press(frm, Keys.Delete)
            Assert.Equal(2, frm.viewportLayout1.Entities.Count)
            frm.DELETEToolStripMenuItem.PerformClick()
            Click(frm, Screen(frm, 50, 50))
            Assert.Equal(1, frm.viewportLayout1.Entities.Count)
            Assert.Equal(0.0, CType(frm.viewportLayout1.Entities(0), Line).StartPoint.Y)
        Finally
            CloseUnchanged(frm)
        End Try
    End Sub

    ' Cut takes the selection away, Paste brings it back, Copy and Paste doubles it.
    <Fact>
    Public Sub CutCopyPaste()
        Dim frm As Form1 = StartProgram()
        Try
            Dim a As New Line(0, 0, 0, 10, 0, 0)
            AddToDrawing(frm, a, New Line(0, 5, 0, 10, 5, 0))
            a.Selected = True
            frm.CUTToolStripMenuItem.PerformClick()
            Assert.Equal(1, frm.viewportLayout1.Entities.Count)
            frm.PASTEToolStripMenuItem.PerformClick()
            Assert.Equal(2, frm.viewportLayout1.Entities.Count)
            frm.SELECTALLToolStripMenuItem.PerformClick()
            frm.COPYToolStripMenuItem.PerformClick()
            frm.PASTEToolStripMenuItem.PerformClick()
            Assert.Equal(4, frm.viewportLayout1.Entities.Count)
        Finally
            CloseUnchanged(frm)
        End Try
    End Sub

    ' Select All then Invert Selection leaves nothing selected.
    <Fact>
    Public Sub SelectAllThenInvertSelectsNone()
        Dim frm As Form1 = StartProgram()
        Try
            AddToDrawing(frm, New Line(0, 0, 0, 10, 0, 0), New Circle(New Point3D(5, 5, 0), 2))
            frm.SELECTALLToolStripMenuItem.PerformClick()
            Assert.Equal(2, SelectedCount(frm))
            frm.INVERTSELECTIONToolStripMenuItem.PerformClick()
            Assert.Equal(0, SelectedCount(frm))
        Finally
            CloseUnchanged(frm)
        End Try
    End Sub

    ' By Box Enclosed takes the entity wholly inside the dragged box, not the one crossing it, even when
    ' the box is dragged to the left; SelectionChanged is raised.
    <Fact>
    Public Sub BoxEnclosedTakesOnlyWhollyInside()
        Dim frm As Form1 = StartProgram()
        Try
            Dim inside As Entity = Rectangle(10, 10, 10, 10)
            Dim crossing As Entity = New Line(30, 15, 0, 60, 15, 0)
            Dim changes As Integer = 0
            AddToDrawing(frm, inside, crossing, New Line(0, 100, 0, 100, 100, 0))
            AddHandler frm.viewportLayout1.SelectionChanged, Sub(s, e) changes += 1
            ' Pick selection off, as an earlier box drag leaves it; with it on, the program's OnMouseDown turns any drag into plain SelectByBox.
            frm.viewportLayout1.DisableSelection()
            frm.BYBOXENCLOSEDToolStripMenuItem.PerformClick()
            Drag(frm, Screen(frm, 40, 25), Screen(frm, 5, 5))
            Assert.True(inside.Selected)
            Assert.False(crossing.Selected)
            Assert.Equal(1, changes)
        Finally
            CloseUnchanged(frm)
        End Try
    End Sub

    ' Zoom Fit then Zoom In enlarges the view by the code's step (10%); Zoom Out takes it back.
    <Fact>
    Public Sub ZoomFitThenZoomIn()
        Dim frm As Form1 = StartProgram()
        Try
            AddToDrawing(frm, New Line(0, 0, 0, 100, 0, 0), New Line(0, 0, 0, 0, 50, 0))
            frm.ZOOMFITToolStripMenuItem.PerformClick()
            Dim fitted As Double = PixelsPerUnit(frm)
            frm.ZOOMINToolStripMenuItem.PerformClick()
            Assert.Equal(1.1, PixelsPerUnit(frm) / fitted, 6)
            frm.ZOOMOUTToolStripMenuItem.PerformClick()
            Assert.Equal(1.0, PixelsPerUnit(frm) / fitted, 6)
        Finally
            CloseUnchanged(frm)
        End Try
    End Sub

    ' Zoom Window: the dragged rectangle fills the view.
    <Fact>
    Public Sub ZoomWindowFillsTheView()
        Dim frm As Form1 = StartProgram()
        Try
            AddToDrawing(frm, New Line(0, 0, 0, 100, 0, 0), New Line(0, 0, 0, 0, 100, 0))
            frm.ZOOMWINDOWToolStripMenuItem.PerformClick()
            Drag(frm, Screen(frm, 40, 40), Screen(frm, 60, 60))
            Dim v As Control = frm.viewportLayout1
            Assert.InRange(PixelsPerUnit(frm) * 20 / Math.Min(v.Width, v.Height), 0.98, 1.02)
            Assert.InRange(Screen(frm, 50, 50).X, v.Width \ 2 - 2, v.Width \ 2 + 2)
            Assert.InRange(Screen(frm, 50, 50).Y, v.Height \ 2 - 2, v.Height \ 2 + 2)
        Finally
            CloseUnchanged(frm)
        End Try
    End Sub

    ' Length, Area and Diameter of the selection are shown in Label1; Ctrl+C copies the number.
    <Fact>
    Public Sub LengthAreaDiameterOfSelection()
        Dim frm As Form1 = StartProgram()
        Try
            Dim triangle As New LinearPath({New Point3D(0, 0, 0), New Point3D(3, 0, 0), New Point3D(3, 4, 0), New Point3D(0, 0, 0)})
            Dim rect As LinearPath = Rectangle(20, 0, 10, 20)
            Dim circle As New Circle(New Point3D(50, 0, 0), 7)
            AddToDrawing(frm, triangle, rect, circle)

            triangle.Selected = True
            frm.LENGTHToolStripMenuItem.PerformClick()
            Assert.Equal("LENGTH = 12", frm.Label1.Text.ToUpper())
            Press(frm, Keys.Control Or Keys.C)
            Assert.Equal("12", Clipboard.GetText())

            frm.viewportLayout1.Entities.ClearSelection()
            rect.Selected = True
            frm.AREAToolStripMenuItem.PerformClick()
            Assert.Equal("AREA = 200", frm.Label1.Text.ToUpper())

            frm.viewportLayout1.Entities.ClearSelection()
            circle.Selected = True
            frm.DIAMETERToolStripMenuItem.PerformClick()
            Assert.Equal("Diameter = 14", frm.Label1.Text)
        Finally
            CloseUnchanged(frm)
        End Try
    End Sub

    ' With nothing selected, Length waits for a pick and Distance for two picked points.
    <Fact>
    Public Sub LengthAndDistanceOfPicks()
        Dim frm As Form1 = StartProgram()
        Try
            AddToDrawing(frm, New Line(0, 0, 0, 100, 0, 0), New Line(0, 80, 0, 100, 80, 0))
            frm.LENGTHToolStripMenuItem.PerformClick()
            Click(frm, Screen(frm, 50, 0))
            Assert.Equal("LENGTH = 100", frm.Label1.Text.ToUpper())

            frm.DISTANCEToolStripMenuItem.PerformClick()
            Click(frm, Screen(frm, 0, 0))
            Click(frm, Screen(frm, 100, 80))
            Dim lines As String() = frm.Label1.Text.ToUpper().Split({vbCrLf}, StringSplitOptions.None)
            Assert.StartsWith("DISTANCE = 128.06", lines(0))
            Assert.Equal("100", lines(1).Substring(lines(1).IndexOf("= ") + 2))
            Assert.Equal("80", lines(2).Substring(lines(2).IndexOf("= ") + 2))
        Finally
            CloseUnchanged(frm)
        End Try
    End Sub

    ' F3 then "10*2" and "5" typed in TextBox1 (Enter after each) move the UCS origin to (20, 5).
    <Fact>
    Public Sub UcsOriginFromTypedValues()
        Dim frm As Form1 = StartProgram()
        Try
            Press(frm, Keys.F3)
            Type(frm, "10*2")
            Type(frm, "5")
            Assert.Equal(20.0, frm.viewportLayout1.UCS_X1, 6)
            Assert.Equal(5.0, frm.viewportLayout1.UCS_Y1, 6)
        Finally
            CloseUnchanged(frm)
        End Try
    End Sub

    ' A malformed entry is refused with the calculator's message and counts for nothing; Esc ends the origin pick.
    <Fact>
    Public Sub MalformedEntryRefusedAndEscCancels()
        Dim frm As Form1 = StartProgram()
        Dim messages As New List(Of String)
        Dim closer As New Timer With {.Interval = 100}
        AddHandler closer.Tick, Sub()
                                    For Each f As Form In Application.OpenForms.Cast(Of Form).ToArray()
                                        If f IsNot frm Then messages.Add(String.Join(" ", f.Controls.Cast(Of Control).Select(Function(c) c.Text))) : f.Close()
                                    Next
                                End Sub
        Try
            closer.Start()
            Press(frm, Keys.F3)
            Type(frm, "10*")
            Type(frm, "7")
            Type(frm, "3")
            Assert.Equal(1, messages.Count)
            Assert.Equal(7.0, frm.viewportLayout1.UCS_X1, 6)
            Assert.Equal(3.0, frm.viewportLayout1.UCS_Y1, 6)

            Press(frm, Keys.F3)
            Press(frm, Keys.Escape)
            Assert.False(frm.viewportLayout1.CommandSelectUCSOrigin)
            Assert.False(frm.TextBox1.Visible)
        Finally
            closer.Stop()
            CloseUnchanged(frm)
        End Try
    End Sub

    ' Intersection snaps: a circle elastic keeps every crossing near the cursor, so the one under
    ' it is there to win; a line elastic offers none where it crosses only the missing part of an
    ' arc's circle.
    <Fact>
    Public Sub IntersectionSnapsKeepEachCrossingOnTheCurves()
        Dim frm As Form1 = StartProgram()
        Try
            AddToDrawing(frm, New Line(30, 0, 0, 30, 60, 0), New Line(0, 40.5, 0, 60, 40.5, 0), New Arc(Plane.XY, New Point3D(0, 0, 0), 50, 0, Math.PI / 2))
            frm.viewportLayout1.mouseLocation = Screen(frm, 30, 40)
            Dim found As Point3D() = FindIntersections(frm, Nothing, Nothing, New Point3D(0, 0, 0), 50.0, 50.0, New Integer() {0, 1})
            Assert.Contains(found, Function(p) Math.Abs(p.X - 30) < 0.001 AndAlso Math.Abs(p.Y - 40) < 0.001)

            frm.viewportLayout1.mouseLocation = Screen(frm, -30, 40)
            Assert.Null(FindIntersections(frm, New Line(-30, 0, 0, -30, 60, 0), New Integer() {2}))
        Finally
            CloseUnchanged(frm)
        End Try
    End Sub

    ' Trim of a selected surface that the plane does not cut leaves the surface in the drawing.
    <Fact>
    Public Sub TrimOfASurfaceThatFailsKeepsIt()
        Dim frm As Form1 = StartProgram()
        Try
            Dim s As New Surface()
            AddToDrawing(frm, s, New Line(0, 0, 0, 10, 0, 0))
            s.Selected = True
            frm.viewportLayout1.DoTrim(New Point3D(5, 0, 0), Plane.XY, Nothing)
            Assert.Contains(s, frm.viewportLayout1.Entities)
        Finally
            CloseUnchanged(frm)
        End Try
    End Sub

    ' A click picks the entity under the cursor, a right click clears the selection.
    <Fact>
    Public Sub ClickPicksRightClickClears()
        Dim frm As Form1 = StartProgram()
        Try
            Dim a As New Line(0, 0, 0, 100, 0, 0)
            AddToDrawing(frm, a, New Line(0, 50, 0, 100, 50, 0))
            Click(frm, Screen(frm, 30, 0))
            Assert.True(a.Selected)
            Assert.Equal(1, SelectedCount(frm))
            Click(frm, Screen(frm, 30, 25), MouseButtons.Right)
            Assert.Equal(0, SelectedCount(frm))
        Finally
            CloseUnchanged(frm)
        End Try
    End Sub

End Class
