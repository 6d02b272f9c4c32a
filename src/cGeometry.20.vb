Option Strict Off
Option Explicit On

Imports System.Math

Partial Friend Class cGeometry

    ''' <summary>
    ''' True when the line touches the box SelLine (its diagonal): an end point inside or on the box,
    ''' or a crossing with one of its sides. The caller's box is not changed.
    ''' </summary>
    Private Function LineInBox(ByRef SelLine As CadLine, ByRef MyLine As CadLine) As Boolean
        On Error GoTo ErrHandler

        Dim Box As CadLine = SelLine

        ' PtInBox needs P1 as the low corner and P2 as the high corner.
        If Box.P1.X > Box.P2.X Then Swap(Box.P1.X, Box.P2.X)
        If Box.P1.Y > Box.P2.Y Then Swap(Box.P1.Y, Box.P2.Y)

        If PtInBox(Box, MyLine.P1) Or PtInBox(Box, MyLine.P2) Then
            LineInBox = True
        ElseIf BoxLineIntersect(Box, MyLine) Then
            LineInBox = True
        End If

        Exit Function
ErrHandler:
        ShowErrorMessage(Err.Description, "Function LineInBox", "cGeometry.vb")
        Resume Next
    End Function

    ''' <summary>
    ''' The polyline takes the arc's layer, and its vertices run from Angle1 to Angle2
    ''' counter-clockwise in degrees, at most 5° apart; the first and last vertices are the arc's end
    ''' points.
    ''' </summary>
    Private Function ArcToPolyLine(ByRef MyArc As CadArc) As CadPolyLine
        On Error GoTo ErrHandler

        Dim i As Short
        Dim Count As Short
        Dim a1 As Double
        Dim a2 As Double
        Dim Ang As Double

        ArcToPolyLine.Layer = MyArc.Layer
        a1 = MyArc.Angle1
        a2 = MyArc.Angle2
        ' For example, Angle1 = 350 and Angle2 = 10 become a span of 350 to 370.
        If a2 <= a1 Then a2 = a2 + 360
        Count = CShort(Ceiling((a2 - a1) / 5))
        If Count < 1 Then Count = 1

        ReDim ArcToPolyLine.Vertex(Count)
        For i = 0 To Count
            Ang = (a1 + (a2 - a1) * i / Count) * Pi / 180
            ArcToPolyLine.Vertex(i).X = MyArc.Center.X + MyArc.Radius * Cos(Ang)
            ArcToPolyLine.Vertex(i).Y = MyArc.Center.Y + MyArc.Radius * Sin(Ang)
        Next i

        Exit Function
ErrHandler:
        ShowErrorMessage(Err.Description, "Function ArcToPolyLine", "cGeometry.vb")
        Resume Next
    End Function

    ''' <summary>
    ''' Turns a DXF colour number (AutoCAD colour index) into an OLE colour. 1 to 9 are the standard
    ''' colours (7 is drawn black); 10 to 249 run round the hue circle in 15° steps, ten shades each,
    ''' even numbers full colour and odd numbers paler, darker every two numbers; 250 to 255 are
    ''' greys. 0 (by block), 256 (by layer) and anything else give black.
    ''' </summary>
    Private Function ConvColor(ByRef AciColor As Short) As Integer
        On Error GoTo ErrHandler

        Dim Levels() As Integer = {255, 165, 127, 76, 38}
        Dim Hue As Double
        Dim Level As Double
        Dim Sat As Double
        Dim r As Double, g As Double, b As Double
        Dim f As Double
        Dim Sector As Integer

        Select Case AciColor
            Case 1 : Return ColorTranslator.ToOle(Color.FromArgb(255, 0, 0))
            Case 2 : Return ColorTranslator.ToOle(Color.FromArgb(255, 255, 0))
            Case 3 : Return ColorTranslator.ToOle(Color.FromArgb(0, 255, 0))
            Case 4 : Return ColorTranslator.ToOle(Color.FromArgb(0, 255, 255))
            Case 5 : Return ColorTranslator.ToOle(Color.FromArgb(0, 0, 255))
            Case 6 : Return ColorTranslator.ToOle(Color.FromArgb(255, 0, 255))
            Case 8 : Return ColorTranslator.ToOle(Color.FromArgb(128, 128, 128))
            Case 9 : Return ColorTranslator.ToOle(Color.FromArgb(192, 192, 192))
            Case 10 To 249
                Hue = ((AciColor \ 10) - 1) * 15
                Level = Levels((AciColor Mod 10) \ 2) / 255
                ' Odd numbers are the paler shade of the same hue.
                If AciColor Mod 2 = 0 Then Sat = 1 Else Sat = 0.5
                Sector = CInt(Int(Hue / 60)) Mod 6
                f = Hue / 60 - Int(Hue / 60)
                Select Case Sector
                    Case 0 : r = 1 : g = f : b = 0
                    Case 1 : r = 1 - f : g = 1 : b = 0
                    Case 2 : r = 0 : g = 1 : b = f
                    Case 3 : r = 0 : g = 1 - f : b = 1
                    Case 4 : r = f : g = 0 : b = 1
                    Case Else : r = 1 : g = 0 : b = 1 - f
                End Select
                ' Desaturate towards white, then scale to the shade's brightness.
                r = (1 - Sat + Sat * r) * Level
                g = (1 - Sat + Sat * g) * Level
                b = (1 - Sat + Sat * b) * Level
                Return ColorTranslator.ToOle(Color.FromArgb(CInt(r * 255), CInt(g * 255), CInt(b * 255)))
            Case 250 To 255
                Level = Min(255, 51 + (AciColor - 250) * 41)
                Return ColorTranslator.ToOle(Color.FromArgb(CInt(Level), CInt(Level), CInt(Level)))
            Case Else
                Return ColorTranslator.ToOle(Color.Black)
        End Select

        Exit Function
ErrHandler:
        ShowErrorMessage(Err.Description, "Function ConvColor", "cGeometry.vb")
        Resume Next
    End Function

    ''' <summary>
    ''' Adds the elements of Source(0), the placed block that CreateInsertGeo builds, to the end of
    ''' the element lists of Dest(0), the drawing.
    ''' </summary>
    Private Sub AddGeo(ByRef Source() As Geometry, ByRef Dest() As Geometry)
        On Error GoTo ErrHandler

        AddPoints(Source(0).Points, Dest(0).Points)
        AddLines(Source(0).Lines, Dest(0).Lines)
        AddArcs(Source(0).Arcs, Dest(0).Arcs)
        AddEllipses(Source(0).Ellipses, Dest(0).Ellipses)
        AddSplines(Source(0).Splines, Dest(0).Splines)
        AddPolyLines(Source(0).PolyLines, Dest(0).PolyLines)
        AddText(Source(0).Text, Dest(0).Text)
        AddInserts(Source(0).Inserts, Dest(0).Inserts)
        AddFaces(Source(0).Faces, Dest(0).Faces)

        Exit Sub
ErrHandler:
        ShowErrorMessage(Err.Description, "Sub AddGeo", "cGeometry.vb")
        Resume Next
    End Sub

End Class
