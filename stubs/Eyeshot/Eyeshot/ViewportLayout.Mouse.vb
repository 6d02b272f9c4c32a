' Stand-in for devDept.Eyeshot, written from the program's callers (EdgeGrinding): mouse and keyboard handling of the
' viewport control (pan, zoom, zoom window, selection by pick, box and polygon, toolbar, shortcut keys).

Imports System.Drawing.Drawing2D
Imports System.Windows.Forms
Imports devDept.Eyeshot.Entities

Namespace devDept.Eyeshot

    Partial Public Class ViewportLayout

        Private m_DownPoint As System.Drawing.Point
        Private m_CurrentPoint As System.Drawing.Point
        Private m_LastPoint As System.Drawing.Point
        Private m_Panning As Boolean
        Private m_Zooming As Boolean
        Private m_Boxing As Boolean
        Private m_ZoomWindowing As Boolean
        Private m_ToolBarDown As Boolean
        Private ReadOnly m_Polygon As New List(Of PointF)

        ' Pixels the mouse may move between press and release and still count as a click.
        Private Const ClickTolerance As Integer = 3

        Private ReadOnly Property IsPolygonMode As Boolean
            Get
                Return m_ActionMode = actionType.SelectByPolygon OrElse m_ActionMode = actionType.SelectVisibleByPolygon OrElse m_ActionMode = actionType.SelectByPolygonEnclosed
            End Get
        End Property

        Private ReadOnly Property IsPanMode As Boolean
            Get
                Return m_ActionMode = actionType.Pan OrElse m_ActionMode = actionType.PanHorizontalVertical OrElse
                       m_ActionMode = actionType.PanInPlane OrElse m_ActionMode = actionType.PanVertical
            End Get
        End Property

        ''' <summary>Stops any drag in progress (box, zoom window, pan, polygon).</summary>
        Private Sub CancelMouseAction()
            Dim wasActive As Boolean = m_Boxing OrElse m_ZoomWindowing OrElse m_Polygon.Count > 0
            m_Panning = False
            m_Zooming = False
            m_Boxing = False
            m_ZoomWindowing = False
            m_Polygon.Clear()
            If wasActive Then Invalidate()
        End Sub

        Private Sub RaiseSelectionChanged()
            RaiseEvent SelectionChanged(Me, New SelectionChangedEventArgs())
        End Sub

        Protected Overrides Sub OnMouseDown(ByVal e As MouseEventArgs)
            ' A press in the view gives it the keyboard (shortcut keys), as the program puts the focus elsewhere for typed values.
            If Not Focused Then Focus()
            m_DownPoint = e.Location
            m_CurrentPoint = e.Location
            m_LastPoint = e.Location
            m_ToolBarDown = e.Button = MouseButtons.Left AndAlso ToolBar.Contains(e.Location)
            If Not m_ToolBarDown Then
                ' This check reads only the Pan settings and the plain middle button;
                ' Rotate.MouseButton is never read, so no button rotates the view in this stub,
                ' unlike Eyeshot, whose viewport rotates the camera with the button set in its
                ' Rotate settings.
                Dim panButton As Boolean = (m_Pan.MouseButton IsNot Nothing AndAlso m_Pan.MouseButton.Matches(e.Button, Control.ModifierKeys)) OrElse
                                           (e.Button = MouseButtons.Middle AndAlso Control.ModifierKeys = Keys.None)
                If panButton OrElse (e.Button = MouseButtons.Left AndAlso IsPanMode) Then
                    m_Panning = True
                ElseIf e.Button = MouseButtons.Left Then
                    Select Case m_ActionMode
                        Case actionType.SelectByBox, actionType.SelectVisibleByBox, actionType.SelectByBoxEnclosed
                            m_Boxing = True
                        Case actionType.ZoomWindow
                            m_ZoomWindowing = True
                        Case actionType.Zoom
                            m_Zooming = True
                        Case actionType.SelectByPolygon, actionType.SelectVisibleByPolygon, actionType.SelectByPolygonEnclosed
                            m_Polygon.Add(New PointF(e.X, e.Y))
                            Invalidate()
                    End Select
                ElseIf e.Button = MouseButtons.Right AndAlso IsPolygonMode Then
                    FinishPolygon()
                End If
            End If
            MyBase.OnMouseDown(e)
        End Sub

        Protected Overrides Sub OnMouseMove(ByVal e As MouseEventArgs)
            If m_Panning Then
                PanBy(e.X - m_LastPoint.X, e.Y - m_LastPoint.Y)
                Invalidate()
            ElseIf m_Zooming Then
                ZoomAt(New PointF(m_DownPoint.X, m_DownPoint.Y), Math.Pow(1.01, m_LastPoint.Y - e.Y))
                Invalidate()
            ElseIf m_Boxing OrElse m_ZoomWindowing OrElse m_Polygon.Count > 0 Then
                m_CurrentPoint = e.Location
                Invalidate()
            End If
            m_LastPoint = e.Location
            MyBase.OnMouseMove(e)
        End Sub

        Protected Overrides Sub OnMouseUp(ByVal e As MouseEventArgs)
            Dim changed As Boolean = False
            Dim moved As Boolean = Math.Abs(e.X - m_DownPoint.X) > ClickTolerance OrElse Math.Abs(e.Y - m_DownPoint.Y) > ClickTolerance
            If m_ToolBarDown Then
                m_ToolBarDown = False
                If e.Button = MouseButtons.Left Then
                    For Each b As ToolBarButton In ToolBar.Buttons
                        If b.Contains(e.Location) Then
                            If b.IsHome Then
                                ZoomFit()
                            Else
                                ActionMode = b.Action
                            End If
                            Exit For
                        End If
                    Next
                End If
            ElseIf m_ZoomWindowing Then
                m_ZoomWindowing = False
                If moved Then ZoomWindow(m_DownPoint, e.Location)
                Invalidate()
            ElseIf m_Boxing Then
                m_Boxing = False
                If moved Then
                    Dim r As RectangleF = RectangleF.FromLTRB(Math.Min(m_DownPoint.X, e.X), Math.Min(m_DownPoint.Y, e.Y), Math.Max(m_DownPoint.X, e.X), Math.Max(m_DownPoint.Y, e.Y))
                    ' Dragged to the right (or by box enclosed): entities inside; dragged to the left: entities touched.
                    changed = SelectByRectangle(r, e.X >= m_DownPoint.X OrElse m_ActionMode = actionType.SelectByBoxEnclosed)
                Else
                    changed = PickAt(e.Location)
                End If
                Invalidate()
            ElseIf e.Button = MouseButtons.Left AndAlso Not moved AndAlso
                   (m_ActionMode = actionType.SelectByPick OrElse m_ActionMode = actionType.SelectVisibleByPick) Then
                changed = PickAt(e.Location)
                Invalidate()
            End If
            m_Panning = False
            m_Zooming = False
            If changed Then RaiseSelectionChanged()
            MyBase.OnMouseUp(e)
        End Sub

        Protected Overrides Sub OnDoubleClick(ByVal e As EventArgs)
            If IsPolygonMode Then FinishPolygon()
            MyBase.OnDoubleClick(e)
        End Sub

        Protected Overrides Sub OnMouseWheel(ByVal e As MouseEventArgs)
            If e.Delta <> 0 Then
                ZoomAt(New PointF(e.X, e.Y), Math.Pow(1.2, e.Delta / 120.0))
                Invalidate()
            End If
            MyBase.OnMouseWheel(e)
        End Sub

        ''' <summary>Selects by the polygon clicked so far (clockwise or not, inside when drawn left to right), then starts a new one.</summary>
        Private Sub FinishPolygon()
            Dim changed As Boolean = False
            If m_Polygon.Count >= 3 Then
                ' Entities inside when the polygon was started at its leftmost point, otherwise touched.
                Dim enclosed As Boolean = m_Polygon(0).X <= m_Polygon.Min(Function(p) p.X) + ClickTolerance OrElse m_ActionMode = actionType.SelectByPolygonEnclosed
                changed = SelectByPolygon(New List(Of PointF)(m_Polygon), enclosed)
            End If
            m_Polygon.Clear()
            Invalidate()
            If changed Then RaiseSelectionChanged()
        End Sub

        Protected Overrides Function IsInputKey(ByVal keyData As Keys) As Boolean
            Dim k As Keys = keyData And Keys.KeyCode
            Select Case k
                Case Keys.Up, Keys.Down, Keys.Left, Keys.Right, Keys.PageUp, Keys.PageDown
                    Return True
            End Select
            If IsShortcut(keyData) Then Return True
            Return MyBase.IsInputKey(keyData)
        End Function

        Private Function IsShortcut(ByVal keyData As Keys) As Boolean
            For Each s As Keys In {m_ShortcutKeys.ZoomIn, m_ShortcutKeys.ZoomOut, m_ShortcutKeys.PanUp, m_ShortcutKeys.PanDown, m_ShortcutKeys.PanLeft, m_ShortcutKeys.PanRight}
                If s <> Keys.None AndAlso KeyMatches(keyData, s) Then Return True
            Next
            Return False
        End Function

        Private Shared Function KeyMatches(ByVal keyData As Keys, ByVal shortcut As Keys) As Boolean
            If shortcut = Keys.None Then Return False
            If (shortcut And Keys.Modifiers) <> 0 Then Return keyData = shortcut
            Return (keyData And Keys.KeyCode) = shortcut AndAlso (keyData And Keys.Modifiers) = Keys.None
        End Function

        Protected Overrides Sub OnKeyDown(ByVal e As KeyEventArgs)
            If Not e.Handled Then
                Dim panStep As Double = Math.Max(1, Math.Min(ClientSize.Width, ClientSize.Height) / 10.0)
                Dim k As Keys = e.KeyData
                If KeyMatches(k, m_ShortcutKeys.ZoomIn) Then
                    ZoomIn(20)
                ElseIf KeyMatches(k, m_ShortcutKeys.ZoomOut) Then
                    ZoomOut(20)
                ElseIf KeyMatches(k, m_ShortcutKeys.PanUp) Then
                    ' The view moves up: the scene shifts down on the screen.
                    PanBy(0, panStep) : Invalidate()
                ElseIf KeyMatches(k, m_ShortcutKeys.PanDown) Then
                    PanBy(0, -panStep) : Invalidate()
                ElseIf KeyMatches(k, m_ShortcutKeys.PanLeft) Then
                    PanBy(panStep, 0) : Invalidate()
                ElseIf KeyMatches(k, m_ShortcutKeys.PanRight) Then
                    PanBy(-panStep, 0) : Invalidate()
                ElseIf e.KeyCode = Keys.Escape Then
                    CancelMouseAction()
                End If
            End If
            MyBase.OnKeyDown(e)
        End Sub

        ''' <summary>The rubber band of the box, zoom window or polygon being dragged.</summary>
        Private Sub DrawMouseActionFeedback(ByVal g As System.Drawing.Graphics)
            If m_Boxing OrElse m_ZoomWindowing Then
                Dim r As Rectangle = Rectangle.FromLTRB(Math.Min(m_DownPoint.X, m_CurrentPoint.X), Math.Min(m_DownPoint.Y, m_CurrentPoint.Y),
                                                        Math.Max(m_DownPoint.X, m_CurrentPoint.X), Math.Max(m_DownPoint.Y, m_CurrentPoint.Y))
                Using pen As New Pen(Color.Black)
                    ' A crossing box (dragged to the left) is dashed.
                    If m_Boxing AndAlso m_CurrentPoint.X < m_DownPoint.X Then pen.DashStyle = DashStyle.Dash
                    g.DrawRectangle(pen, r)
                End Using
            ElseIf m_Polygon.Count > 0 Then
                Dim pts As New List(Of PointF)(m_Polygon)
                pts.Add(New PointF(m_CurrentPoint.X, m_CurrentPoint.Y))
                pts.Add(m_Polygon(0))
                Using pen As New Pen(Color.Black)
                    pen.DashStyle = DashStyle.Dash
                    g.DrawLines(pen, pts.ToArray())
                End Using
            End If
        End Sub

    End Class

End Namespace
