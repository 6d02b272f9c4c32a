' Stand-in for devDept.Eyeshot, written from the program's callers (EdgeGrinding): painting of the viewport control
' (GDI+ wireframe of the entities in plan view, then the program's DrawOverlay).

Imports System.Drawing.Drawing2D
Imports System.Windows.Forms
Imports devDept.Geometry
Imports devDept.Graphics
Imports devDept.Eyeshot.Entities

Namespace devDept.Eyeshot

    Partial Public Class ViewportLayout

        ' The Graphics being painted while DrawOverlay runs (DrawText draws on it).
        Private m_PaintGraphics As System.Drawing.Graphics

        Protected Overrides Sub OnPaintBackground(ByVal e As PaintEventArgs)
            ' The whole client area is painted in OnPaint.
        End Sub

        Protected Overrides Sub OnPaint(ByVal e As PaintEventArgs)
            If m_FitPending AndAlso ClientSize.Width > 0 AndAlso ClientSize.Height > 0 Then ZoomFit()
            Dim g As System.Drawing.Graphics = e.Graphics
            ' Only a top plan view is drawn: each entity's wireframe is projected onto X and Y and
            ' Z is dropped, whereas Eyeshot renders the scene in 3D through its graphics renderer
            ' under the current camera.
            Dim view As PlanView = CurrentView()
            PaintScene(g, view, True)
            m_PaintGraphics = g
            Try
                DrawOverlay(New DrawSceneParams(g))
            Finally
                m_PaintGraphics = Nothing
            End Try
            MyBase.OnPaint(e)
        End Sub

        ''' <summary>Draws on top of the scene. The base draws the selection box or polygon being dragged.</summary>
        Protected Overridable Sub DrawOverlay(ByVal myParams As DrawSceneParams)
            Dim g As System.Drawing.Graphics = If(myParams Is Nothing, Nothing, myParams.Graphics)
            If g Is Nothing Then g = m_PaintGraphics
            If g Is Nothing Then Return
            DrawMouseActionFeedback(g)
        End Sub

        ''' <summary>Writes text on the picture being painted; (x, y) is in pixels with Y from the bottom of the control,
        ''' and alignment tells which point of the text sits there.</summary>
        Protected Sub DrawText(ByVal x As Double, ByVal y As Double, ByVal text As String, ByVal font As Font, ByVal color As Color, ByVal alignment As ContentAlignment)
            Dim g As System.Drawing.Graphics = m_PaintGraphics
            If g Is Nothing OrElse text Is Nothing Then Return
            If font Is Nothing Then font = Me.Font
            Dim size As SizeF = g.MeasureString(text, font)
            Dim left As Double = x
            Dim top As Double = ClientSize.Height - y
            Select Case alignment
                Case ContentAlignment.TopCenter, ContentAlignment.MiddleCenter, ContentAlignment.BottomCenter
                    left -= size.Width / 2
                Case ContentAlignment.TopRight, ContentAlignment.MiddleRight, ContentAlignment.BottomRight
                    left -= size.Width
            End Select
            Select Case alignment
                Case ContentAlignment.MiddleLeft, ContentAlignment.MiddleCenter, ContentAlignment.MiddleRight
                    top -= size.Height / 2
                Case ContentAlignment.BottomLeft, ContentAlignment.BottomCenter, ContentAlignment.BottomRight
                    top -= size.Height
            End Select
            Using b As New SolidBrush(color)
                g.DrawString(text, font, b, CSng(left), CSng(top))
            End Using
        End Sub

        ''' <summary>The stand-in paints straight on the control (double-buffered by WinForms): the scene and
        ''' DrawOverlay are painted again...</summary>
        Protected Sub PaintBackBuffer()
            Invalidate()
        End Sub

        ''' <summary>...and shown now.</summary>
        Protected Sub SwapBuffers()
            Update()
        End Sub

        ''' <summary>A picture of the scene (background and wireframe) of the given size, showing what the control shows.</summary>
        Public Function RenderToBitmap(ByVal size As Size) As Bitmap
            Dim w As Integer = Math.Max(1, size.Width), h As Integer = Math.Max(1, size.Height)
            Dim k As Double = 1
            If ClientSize.Width > 0 AndAlso ClientSize.Height > 0 Then k = Math.Min(w / CDbl(ClientSize.Width), h / CDbl(ClientSize.Height))
            If k <= 0 Then k = 1
            Dim view As New PlanView(w, h, m_Scale * k, m_CenterX, m_CenterY)
            Dim bmp As New Bitmap(w, h)
            Using g As System.Drawing.Graphics = System.Drawing.Graphics.FromImage(bmp)
                PaintScene(g, view, False)
            End Using
            Return bmp
        End Function

        ''' <summary>Paints background, grid, entities and (for the control) its symbols and toolbar.</summary>
        Private Sub PaintScene(ByVal g As System.Drawing.Graphics, ByVal view As PlanView, ByVal withUserInterface As Boolean)
            PaintBackground(g, view)
            g.SmoothingMode = SmoothingMode.AntiAlias
            If m_Grid.Visible Then PaintGrid(g, view)
            ' Unselected first, so the selected entities are drawn on top.
            For pass As Integer = 0 To 1
                For Each ent As Entity In m_Entities
                    If ent Is Nothing OrElse (ent.Selected <> (pass = 1)) OrElse Not IsShown(ent) Then Continue For
                    PaintEntity(g, view, ent)
                Next
            Next
            If withUserInterface Then
                If m_OriginSymbol.Visible Then PaintOriginSymbol(g, view)
                If m_ObjectManipulator.Visible Then PaintObjectManipulator(g, view)
                If m_CoordinateSystemIcon.Visible Then PaintCoordinateSystemIcon(g, view)
                ' The tool bar buttons are drawn as plain boxes with text labels, not with the
                ' icons Eyeshot shows on them.
                PaintToolBar(g)
                ' The view cube is a single flat box labelled TOP; in Eyeshot it is a 3D cube that
                ' turns with the camera and can be clicked to change the view.
                PaintViewCube(g)
            End If
            g.SmoothingMode = SmoothingMode.Default
        End Sub

        Private Sub PaintBackground(ByVal g As System.Drawing.Graphics, ByVal view As PlanView)
            Dim r As New Rectangle(0, 0, Math.Max(1, view.Width), Math.Max(1, view.Height))
            g.Clear(Color.White)
            Dim top As Color = m_Background.TopColor
            Dim bottom As Color = m_Background.BottomColor
            If m_Background.StyleMode = backgroundStyleType.LinearGradient Then
                If top.A = 0 Then top = Color.White
                If bottom.A = 0 Then bottom = top
                Using b As New LinearGradientBrush(r, top, bottom, LinearGradientMode.Vertical)
                    g.FillRectangle(b, r)
                End Using
            ElseIf top.A <> 0 Then
                Using b As New SolidBrush(top)
                    g.FillRectangle(b, r)
                End Using
            End If
        End Sub

        Private Sub PaintGrid(ByVal g As System.Drawing.Graphics, ByVal view As PlanView)
            Dim stepW As Double = m_Grid.Step
            If stepW <= 0 Then Return
            Dim every As Integer = Math.Max(1, m_Grid.MajorLinesEvery)
            Dim x0 As Double, y0 As Double, x1 As Double, y1 As Double
            view.ToWorld(0, view.Height, x0, y0)
            view.ToWorld(view.Width, 0, x1, y1)
            Dim minorVisible As Boolean = stepW * view.Scale >= 5
            Dim majorStep As Double = stepW * every
            If Not minorVisible AndAlso majorStep * view.Scale < 5 Then Return
            Dim i0 As Long = CLng(Math.Floor(x0 / stepW)), i1 As Long = CLng(Math.Ceiling(x1 / stepW))
            Dim j0 As Long = CLng(Math.Floor(y0 / stepW)), j1 As Long = CLng(Math.Ceiling(y1 / stepW))
            If i1 - i0 > 100000 OrElse j1 - j0 > 100000 Then Return
            Using minor As New Pen(m_Grid.LineColor), major As New Pen(m_Grid.MajorLineColor),
                  axisX As New Pen(m_Grid.ColorAxisX), axisY As New Pen(m_Grid.ColorAxisY)
                For i As Long = i0 To i1
                    Dim isMajor As Boolean = (i Mod every) = 0
                    If Not isMajor AndAlso Not minorVisible Then Continue For
                    Dim p As PointF = view.ToScreen(i * stepW, 0)
                    g.DrawLine(If(i = 0, axisY, If(isMajor, major, minor)), p.X, 0, p.X, view.Height)
                Next
                For j As Long = j0 To j1
                    Dim isMajor As Boolean = (j Mod every) = 0
                    If Not isMajor AndAlso Not minorVisible Then Continue For
                    Dim p As PointF = view.ToScreen(0, j * stepW)
                    g.DrawLine(If(j = 0, axisX, If(isMajor, major, minor)), 0, p.Y, view.Width, p.Y)
                Next
            End Using
        End Sub

        Private Sub PaintEntity(ByVal g As System.Drawing.Graphics, ByVal view As PlanView, ByVal ent As Entity)
            Dim wire As List(Of Point3D()) = WireframeOf(ent)
            If wire Is Nothing Then Return
            Dim c As Color = EntityColor(ent)
            Using pen As New Pen(c, If(ent.Selected, 2.0F, 1.0F))
                For Each poly As Point3D() In wire
                    If poly Is Nothing OrElse poly.Length = 0 Then Continue For
                    Dim pts As PointF() = ToScreen(view, poly)
                    If pts.Length = 1 Then
                        Dim p As PointF = pts(0)
                        g.DrawLine(pen, p.X - 3, p.Y, p.X + 3, p.Y)
                        g.DrawLine(pen, p.X, p.Y - 3, p.X, p.Y + 3)
                    Else
                        g.DrawLines(pen, pts)
                    End If
                Next
            End Using
        End Sub

        Private Shared Function ToScreen(ByVal view As PlanView, ByVal poly As Point3D()) As PointF()
            Dim pts As New List(Of PointF)(poly.Length)
            For Each p As Point3D In poly
                If p Is Nothing Then Continue For
                Dim s As PointF = view.ToScreen(p.X, p.Y)
                ' Keeps GDI+ away from coordinates it cannot draw.
                s.X = CSng(Math.Max(-1000000.0, Math.Min(1000000.0, s.X)))
                s.Y = CSng(Math.Max(-1000000.0, Math.Min(1000000.0, s.Y)))
                pts.Add(s)
            Next
            Return pts.ToArray()
        End Function

        ''' <summary>The colour an entity is drawn with: the selection colour, its layer's or its own.</summary>
        Private Function EntityColor(ByVal ent As Entity) As Color
            If ent.Selected Then Return m_SelectionColor
            If ent.ColorMethod = colorMethodType.byLayer Then
                Dim i As Integer = m_Layers.IndexOfName(ent.LayerName)
                If i >= 0 Then Return m_Layers(i).Color
            End If
            Return ent.Color
        End Function

        Private Sub PaintOriginSymbol(ByVal g As System.Drawing.Graphics, ByVal view As PlanView)
            Dim ox As Double = 0, oy As Double = 0
            Dim t As Transformation = m_OriginSymbol.Transformation
            If t IsNot Nothing AndAlso t.Matrix IsNot Nothing Then ox = t.Matrix(0, 3) : oy = t.Matrix(1, 3)
            PaintAxes(g, view.ToScreen(ox, oy), 30)
        End Sub

        Private Sub PaintObjectManipulator(ByVal g As System.Drawing.Graphics, ByVal view As PlanView)
            Dim p As Point3D = m_ObjectManipulator.Position
            If p Is Nothing Then Return
            PaintAxes(g, view.ToScreen(p.X, p.Y), Math.Max(20, m_ObjectManipulator.Size * 4))
        End Sub

        Private Shared Sub PaintAxes(ByVal g As System.Drawing.Graphics, ByVal o As PointF, ByVal length As Single)
            Using px As New Pen(Color.Red, 2), py As New Pen(Color.Green, 2)
                g.DrawLine(px, o.X, o.Y, o.X + length, o.Y)
                g.DrawLine(py, o.X, o.Y, o.X, o.Y - length)
            End Using
        End Sub

        Private Sub PaintCoordinateSystemIcon(ByVal g As System.Drawing.Graphics, ByVal view As PlanView)
            Dim ox As Single = 30, oy As Single = view.Height - 30
            Const size As Single = 25
            For Each ent As Entity In m_CoordinateSystemIcon.Entities
                If ent Is Nothing Then Continue For
                Dim wire As List(Of Point3D()) = WireframeOf(ent)
                If wire Is Nothing Then Continue For
                Using pen As New Pen(ent.Color, 2)
                    For Each poly As Point3D() In wire
                        If poly Is Nothing OrElse poly.Length < 2 Then Continue For
                        Dim pts(poly.Length - 1) As PointF
                        For i As Integer = 0 To poly.Length - 1
                            pts(i) = New PointF(CSng(ox + poly(i).X * size), CSng(oy - poly(i).Y * size))
                        Next
                        g.DrawLines(pen, pts)
                    Next
                End Using
            Next
        End Sub

        Private Sub PaintToolBar(ByVal g As System.Drawing.Graphics)
            Dim tb As ToolBar = ToolBar
            If Not tb.Visible Then Return
            Using back As New SolidBrush(Color.FromArgb(200, 245, 245, 245)), border As New Pen(Color.Gray),
                  f As New Font(FontFamily.GenericSansSerif, 7.0F), textBrush As New SolidBrush(Color.Black)
                For Each b As ToolBarButton In tb.Buttons
                    Dim r As Rectangle = b.Bounds
                    g.FillRectangle(back, r)
                    g.DrawRectangle(border, r)
                    Dim label As String = If(b.IsHome, "Home", If(b.Action = actionType.ZoomWindow, "Zoom", "Pan"))
                    Dim s As SizeF = g.MeasureString(label, f)
                    g.DrawString(label, f, textBrush, r.X + (r.Width - s.Width) / 2, r.Y + (r.Height - s.Height) / 2)
                Next
            End Using
        End Sub

        Private Sub PaintViewCube(ByVal g As System.Drawing.Graphics)
            Dim vc As ViewCubeIcon = ViewCubeIcon
            If Not vc.Visible Then Return
            Dim r As Rectangle = vc.Bounds
            Using back As New SolidBrush(Color.FromArgb(200, 235, 235, 235)), border As New Pen(Color.Gray),
                  f As New Font(FontFamily.GenericSansSerif, 8.0F), textBrush As New SolidBrush(Color.Black)
                g.FillRectangle(back, r)
                g.DrawRectangle(border, r)
                Dim s As SizeF = g.MeasureString("TOP", f)
                g.DrawString("TOP", f, textBrush, r.X + (r.Width - s.Width) / 2, r.Y + (r.Height - s.Height) / 2)
            End Using
        End Sub

    End Class

End Namespace
