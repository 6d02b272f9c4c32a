' Computes a kerf offset of a closed polygon by running an external DoKerf.exe over temporary text
' files, and draws rubber-band previews for the interactive line, rectangle, circle, arc and
' ellipse tools. KERF writes the vertices, scaled to integers, to an input file, waits for the
' program to finish, then reads the offset polygon back and fixes its winding by InOut. The
' preview methods share the class state points (picked vertices), current (cursor point),
' mouseLocation, mPlane and drawingPlane. Each preview draws the picked points as a GL line strip,
' then a segment or sampled curve toward current. Curves are drawn by Draw, which samples 101
' points along each curve.
#Region "Imports"

Imports devDept.Eyeshot
Imports devDept.Eyeshot.Control
Imports devDept.Eyeshot.Entities
Imports devDept.Eyeshot.Translators

Imports devDept.Geometry
Imports devDept.Graphics

Imports OpenGL

#End Region 'Imports

Namespace DraftingViewportLayoutNameSpace

    Partial Friend Class DraftingViewportLayout
        Inherits ViewportLayout

#Region "Members"

#End Region 'Members

#Region "Methods"

#Region "Private"

#Region "Kerf"

        ''' <summary>
        ''' Arrays are 1-based: index 0 is never read or written and only vertices 1..UBound are
        ''' used. InOut = 1 sends a negative distance and forces counterclockwise output; InOut = 2
        ''' sends a positive one and forces clockwise output. Returns True only when at least one
        ''' offset point was read back. newZv is returned all zeros. On Error Resume Next means a
        ''' failed step is skipped rather than ending the function.
        ''' </summary>
        Private Function KERF(ByVal InOut As Int16, ByVal mDistance As Double, ByVal xV As Double(), ByVal yV As Double(), ByVal zV As Double(), ByRef newXv As Double(), ByRef newYv As Double(), ByRef newZv As Double()) As Boolean
            On Error Resume Next

            ' Coordinates are shipped as integers scaled by 10^3, so three decimals survive the
            ' round trip; the program is also told LONG_DISTANCES - 1, i.e. 2.
            Const LONG_DISTANCES As Double = 3

            ReDim newXv(0)
            ReDim newYv(0)
            ReDim newZv(0)

            Dim KERF_STEM As String = "~ed"

            Dim command As String

            Dim exe As String = App_Path() & "DoKerf.exe"

            If Not IsFile(exe) Then Return False

            ' A random suffix keeps the three temp names of one call distinct from other calls
            ' sharing the temp directory.
            Dim id As String = GenerateRandomID()
            Dim infile As String = GetTempDir() & KERF_STEM & "_in_" & id & ".tmp"
            AddToTempFiles(infile)
            Dim outfile As String = GetTempDir() & KERF_STEM & "_out_" & id & ".tmp"
            AddToTempFiles(outfile)
            Dim outSVGfile As String = GetTempDir() & KERF_STEM & "_out_svg_" & id & ".tmp"
            AddToTempFiles(outSVGfile)
            command = " """ & infile & """ """ & outfile & """ """ & outSVGfile & """"
            ' Clearing stale files first matters: the IsFile(outfile) check below would otherwise
            ' accept output left by an earlier run.
            DeleteFile(infile)
            DeleteFile(outfile)
            DeleteFile(outSVGfile)

            Dim LongDistances As Double = LONG_DISTANCES
            Dim Quote As Double = 10 ^ LongDistances
            Dim s As String = "JTROUND"
            ' Example: mDistance 0.25 gives Int(250) = 250, so InOut = 1 yields "JTROUND
            ' ETCLOSEDPOLYGON 0 2 -250" followed by the three quoted paths.
            If InOut = 1 Then
                command = s & " ETCLOSEDPOLYGON 0 " & Trim(Str(LongDistances - 1)) & " -" & Trim(Str(Int(mDistance * Quote))) & command
            Else
                command = s & " ETCLOSEDPOLYGON 0 " & Trim(Str(LongDistances - 1)) & " " & Trim(Str(Int(mDistance * Quote))) & command
            End If

            Dim minXabs As Double, minYabs As Double
            Dim xa As Double, ya As Double

            ' Vertices are written relative to minXabs/minYabs from VerticesBorder and the same
            ' shift is added back when reading, so the output lands in the input's coordinate
            ' frame.
            oMath.VerticesBorder(xV, yV, minXabs, minYabs, xa, ya)

            Dim file As Integer
            Dim i As Integer
            file = FreeFile()
            FileOpen(file, infile, OpenMode.Output)
            ' Input format: a first line "1", then the vertex count, then one "x,y" integer pair
            ' per line.
            PrintLine(file, "1")
            Dim FirstPointOfClosedPolyline As Integer = UBound(xV)
            PrintLine(file, Trim(Str(FirstPointOfClosedPolyline)))
            For i = 1 To FirstPointOfClosedPolyline
                ' Example: x = 12.3456 with minXabs = 10 gives Int(2345.6) = 2345; reading back
                ' adds 10 + 2345/1000 = 12.345, so anything past three decimals is dropped.
                PrintLine(file, FormatNumberLong(Int((xV(i) - minXabs) * Quote)) & _
                    "," & _
                    FormatNumberLong(Int((yV(i) - minYabs) * Quote)))
            Next i
            FileClose(file)

            ' The third argument makes Shell wait for DoKerf.exe to exit, so the output file is
            ' complete before it is read.
            Shell("""" & exe & """ " & command, AppWinStyle.MinimizedFocus, True)

            KERF = False

            If IsFile(outfile) Then
                file = FreeFile()
                FileOpen(file, outfile, OpenMode.Input)
                Dim s1 As String
                ' The first output line is skipped; the second holds the point count np used to
                ' size the arrays.
                s1 = LineInput(file)
                s1 = LineInput(file)
                Dim np As Integer
                np = Val(s1)
                Dim tokens() As String = Nothing
                Dim newIndex As Integer
                ReDim newXv(np)
                ReDim newYv(np)
                ReDim newZv(np)
                ' Lines that are empty or do not split into exactly two comma tokens are skipped,
                ' so newIndex can end below np; the arrays are trimmed to newIndex afterwards.
                For i = 1 To np
                    If Not EOF(file) Then
                        s1 = LineInput(file)
                        If s1 <> vbNullString Then
                            If GetToken(s1, tokens, ",") = 2 Then
                                newIndex = newIndex + 1
                                newXv(newIndex) = minXabs + Val(tokens(1)) / Quote
                                newYv(newIndex) = minYabs + Val(tokens(2)) / Quote
                            End If
                        End If
                    End If
                Next i
                FileClose(file)
                ReDim Preserve newXv(newIndex)
                ReDim Preserve newYv(newIndex)
                ReDim Preserve newZv(newIndex)
                ' Winding is normalized after reading, so callers get a known orientation whatever
                ' order the external program returns.
                If InOut = 1 Then
                    If IsClockwise(newXv, newYv) Then
                        Call ReverceVerticesRes(newXv, newYv, newZv)
                    End If
                ElseIf InOut = 2 Then
                    If Not IsClockwise(newXv, newYv) Then
                        Call ReverceVerticesRes(newXv, newYv, newZv)
                    End If
                End If
                If newIndex <> 0 Then KERF = True
            End If

        End Function

        ''' <summary>
        ''' Produces an integer string for the kerf input file. Zero is handled separately because
        ''' the "#" custom format renders 0 as an empty string.
        ''' </summary>
        Private Function FormatNumberLong(ByVal a As Single) As String
            On Error Resume Next

            Dim outStr As String

            If a = 0 Then
                outStr = "0"
            Else
                outStr = Format(a, "##########")
                ' Commas are turned into dots, and a leading "." or "-." gets a zero inserted, so
                ' the text never starts with a bare separator.
                Call Replacement(outStr, ",", ".")
                If Mid(outStr, 1, 1) = "." Then outStr = "0" & outStr
                If Len(outStr) > 2 Then
                    If Mid(outStr, 1, 2) = "-." Then outStr = "-0." & Mid(outStr, 3)
                End If
            End If

            FormatNumberLong = outStr

        End Function

        ''' <summary>
        ''' Reverses vertices 1..NV in place of the caller's arrays; index 0 of the new arrays stays
        ''' 0. With NV = 0 there is nothing to reverse and the arrays are left untouched.
        ''' </summary>
        Private Sub ReverceVerticesRes(ByRef xV As Double(), ByRef yV As Double(), ByRef zV As Double())

            On Error Resume Next
            Dim NV As Integer
            NV = UBound(xV)
            If NV = 0 Then Exit Sub
            Dim I As Integer
            Dim indx As Integer

            Dim revX(NV), revY(NV), revZ(NV) As Double
            indx = 0
            For I = NV To 1 Step -1
                indx = indx + 1
                revX(indx) = xV(I)
                revY(indx) = yV(I)
                revZ(indx) = zV(I)
            Next I
            xV = revX
            yV = revY
            zV = revZ
        End Sub

        ''' <summary>
        ''' Returns 8 characters drawn from the 36 uppercase letters and digits, used only to make
        ''' temp file names distinct.
        ''' </summary>
        Private Function GenerateRandomID() As String
            Dim allowableChars As String = "ABCDEFGHIJKLMNOPQRSTUVWXYZ0123456789"
            Dim r As New Random
            Dim sb As New System.Text.StringBuilder()
            For i As Integer = 1 To 8
                Dim idx As Integer = r.Next(0, allowableChars.Length)
                sb.Append(allowableChars.Substring(idx, 1))
            Next
            Return sb.ToString()
        End Function

#End Region 'Kerf

#Region "Interactive drawings"

        ''' <summary>
        ''' Mode 3 of gl.Begin is GL_LINE_STRIP, so the vertices are joined in order after
        ''' conversion to screen coordinates. Like the other previews, the error handler shows a
        ''' message and Resume Next continues after the failing statement, so gl.End can still run.
        ''' </summary>
        Private Sub DrawInteractivePolyline(ByVal lp As LinearPath)
            On Error GoTo Err_

            gl.Begin(3)

            For i = 0 To lp.Vertices.Length - 1
                DrawGL(WorldToScreen(lp.Vertices(i)))
            Next

            gl.End()

            Exit Sub

Err_:
            Call ShowErrorMessage(Err.Description, "Sub DrawInteractivePolyline", "Drawing.vb")
            Resume Next

        End Sub

        ''' <summary>
        ''' Draws the picked points as a strip, then a rubber-band segment from the last picked
        ''' point to the cursor. The rubber band appears only with no active view action, with the
        ''' mouse off the toolbar and at least one picked point.
        ''' </summary>
        Private Sub DrawInteractiveLines()
            On Error GoTo Err_

            Dim lp As LinearPath

            lp = New LinearPath(points)

            gl.Begin(3)

            For i = 0 To lp.Vertices.Length - 1
                DrawGL(WorldToScreen(lp.Vertices(i)))
            Next

            gl.End()

            If ActionMode = actionType.None Then
                If Not ToolBar.Contains(mouseLocation) Then
                    If lp.Vertices.Length > 0 Then
                        gl.Begin(3)

                        DrawGL(WorldToScreen(lp.Vertices(lp.Vertices.Length - 1)))
                        DrawGL(WorldToScreen(current))

                        gl.End()
                    End If
                End If
            End If

            Exit Sub

Err_:
            Call ShowErrorMessage(Err.Description, "Sub DrawInteractiveLines", "Drawing.vb")
            Resume Next

        End Sub

        ''' <summary>
        ''' The rubber band here is a diameter: R is the distance from the last picked point to the
        ''' cursor, and the drawn segment runs from the cursor to a point R away from the last
        ''' point.
        ''' </summary>
        Private Sub DrawInteractiveDiameter()
            On Error GoTo Err_

            Dim lp As LinearPath
            lp = New LinearPath(points)

            gl.Begin(3)

            For i = 0 To lp.Vertices.Length - 1
                DrawGL(WorldToScreen(lp.Vertices(i)))
            Next

            gl.End()

            If ActionMode = actionType.None Then
                If Not ToolBar.Contains(mouseLocation) Then
                    If lp.Vertices.Length > 0 Then
                        ' Distance and inclination are measured in working-plane coordinates, and
                        ' the computed end is mapped back with GetRealPlanePoint before drawing.
                        Dim PtZ As Point3D = GetWorkingPlanePoint(lp.Vertices(lp.Vertices.Length - 1))
                        Dim currentZ As Point3D = GetWorkingPlanePoint(current)

                        Dim R As Double = PtZ.DistanceTo(currentZ)

                        Dim ang As Double
                        oMath.LineInclination(currentZ.X, currentZ.Y, PtZ.X, PtZ.Y, ang)

                        Dim xv As Double, yv As Double

                        ' The inclination is turned by 180 before PolarPoint places the point R
                        ' away from PtZ.
                        ang = ang - 180
                        oMath.PolarPoint(PtZ.X, PtZ.Y, R, ang, xv, yv)

                        Dim diameterStartPoint As Point3D = GetRealPlanePoint(New Point3D(xv, yv, 0))
                        gl.Begin(3)

                        DrawGL(WorldToScreen(diameterStartPoint))
                        DrawGL(WorldToScreen(current))

                        gl.End()
                    End If
                End If
            End If

            Exit Sub

Err_:
            Call ShowErrorMessage(Err.Description, "Sub DrawInteractiveDiameter", "Drawing.vb")
            Resume Next

        End Sub

        ''' <summary>
        ''' Previews an axis-aligned rectangle whose opposite corners are the last picked point
        ''' (Pt1) and the cursor (Pt2), on the current plane.
        ''' </summary>
        Private Sub DrawInteractiveRectangle(ByVal points1 As List(Of Point3D))
            On Error GoTo Err_

            Dim lp As LinearPath
            lp = New LinearPath(points1)

            Dim Pt1 As Point3D = New Point3D
            Dim Pt2 As Point3D = New Point3D

            gl.Begin(3)

            For i = 0 To lp.Vertices.Length - 1
                DrawGL(WorldToScreen(lp.Vertices(i)))
            Next

            gl.End()

            If ActionMode = actionType.None Then
                If Not ToolBar.Contains(mouseLocation) Then
                    If lp.Vertices.Length > 0 Then

                        Pt1 = lp.Vertices(lp.Vertices.Length - 1)
                        Pt2 = current

                        Dim P1 As Point3D = New Point3D
                        Dim P2 As Point3D = New Point3D
                        Dim P3 As Point3D = New Point3D
                        Dim P4 As Point3D = New Point3D

                        ' In XY all corners take Pt1.Z. Example: Pt1 = (0,0,5), Pt2 = (4,3,9)
                        ' gives (0,0,5), (4,0,5), (4,3,5), (0,3,5).
                        If mPlane = Plane.XY Then
                            P1.X = Pt1.X
                            P1.Y = Pt1.Y
                            P1.Z = Pt1.Z

                            P2.X = Pt2.X
                            P2.Y = Pt1.Y
                            P2.Z = Pt1.Z

                            P3.X = Pt2.X
                            P3.Y = Pt2.Y
                            P3.Z = Pt1.Z

                            P4.X = Pt1.X
                            P4.Y = Pt2.Y
                            P4.Z = Pt1.Z
                        ElseIf mPlane = Plane.YZ Then
                            P1.Y = Pt1.Y
                            P1.Z = Pt1.Z
                            P1.X = Pt1.X

                            P2.Y = Pt2.Y
                            P2.Z = Pt1.Z
                            P2.X = Pt1.X

                            P3.Y = Pt2.Y
                            P3.Z = Pt2.Z
                            P3.X = Pt1.X

                            P4.Y = Pt1.Y
                            P4.Z = Pt2.Z
                            P4.X = Pt1.X
                        ElseIf mPlane = Plane.ZX Then
                            P1.Z = Pt1.Z
                            P1.X = Pt1.X
                            P1.Y = Pt1.Y

                            P2.Z = Pt2.Z
                            P2.X = Pt1.X
                            P2.Y = Pt1.Y

                            P3.Z = Pt2.Z
                            P3.X = Pt2.X
                            P3.Y = Pt1.Y

                            P4.Z = Pt1.Z
                            P4.X = Pt2.X
                            P4.Y = Pt1.Y
                        Else
                            Pt1 = GetWorkingPlanePoint(Pt1)
                            Pt2 = GetWorkingPlanePoint(Pt2)

                            P1.X = Pt1.X
                            P1.Y = Pt1.Y
                            P1.Z = Pt1.Z

                            P2.X = Pt2.X
                            P2.Y = Pt1.Y
                            P2.Z = Pt1.Z

                            P3.X = Pt2.X
                            P3.Y = Pt2.Y
                            P3.Z = Pt1.Z

                            P4.X = Pt1.X
                            P4.Y = Pt2.Y
                            P4.Z = Pt1.Z

                            P1 = GetRealPlanePoint(P1)
                            P2 = GetRealPlanePoint(P2)
                            P3 = GetRealPlanePoint(P3)
                            P4 = GetRealPlanePoint(P4)
                        End If

                        ' Each side is drawn as its own two-point strip, which closes the loop
                        ' P1-P2-P3-P4-P1.
                        gl.Begin(3)
                        DrawGL(WorldToScreen(P1))
                        DrawGL(WorldToScreen(P2))
                        gl.End()

                        gl.Begin(3)
                        DrawGL(WorldToScreen(P2))
                        DrawGL(WorldToScreen(P3))
                        gl.End()

                        gl.Begin(3)
                        DrawGL(WorldToScreen(P3))
                        DrawGL(WorldToScreen(P4))
                        gl.End()

                        gl.Begin(3)
                        DrawGL(WorldToScreen(P4))
                        DrawGL(WorldToScreen(P1))
                        gl.End()
                    End If
                End If
            End If

            Exit Sub

Err_:
            Call ShowErrorMessage(Err.Description, "Sub DrawInteractiveRectangle", "Drawing.vb")
            Resume Next

        End Sub

        ''' <summary>
        ''' Previews a circle centred on the first picked point through the cursor. Radii of 0.001
        ''' or less are skipped so a near-zero circle is not built. Regen uses a tolerance of R/720,
        ''' so it scales with the circle's size.
        ''' </summary>
        Private Sub DrawInteractiveCircle()
            On Error GoTo Err_

            Dim R As Double = points(0).DistanceTo(current)

            If R <= 0.001 Then Exit Sub

            drawingPlane = mPlane
            DrawPositionMark(points(0))

            Dim theCircle As Circle = New Circle(drawingPlane, points(0), R)
            theCircle.Regen(R / 720)
            Draw(theCircle)

            Exit Sub

Err_:
            Call ShowErrorMessage(Err.Description, "Sub DrawInteractiveCircle", "Drawing.vb")
            Resume Next

        End Sub

        ''' <summary>
        ''' Same preview as the parameterless overload, but with the radius given by the caller
        ''' instead of taken from the cursor distance.
        ''' </summary>
        Private Sub DrawInteractiveCircle(ByVal R As Double)
            On Error GoTo Err_

            If R <= 0.001 Then Exit Sub

            drawingPlane = mPlane
            DrawPositionMark(points(0))

            Dim theCircle As Circle = New Circle(drawingPlane, points(0), R)
            theCircle.Regen(R / 720)
            Draw(theCircle)

            Exit Sub

Err_:
            Call ShowErrorMessage(Err.Description, "Sub DrawInteractiveCircle(R)", "Drawing.vb")
            Resume Next

        End Sub

        ''' <summary>
        ''' Builds a plane at points(0) whose X axis points toward [next] and whose Y axis is the
        ''' world Z axis crossed with that direction, both normalized.
        ''' </summary>
        Private Function GetPlane(ByVal [next] As Point3D) As Plane
            On Error GoTo Err_

            Dim v1 As Vector3D = New Vector3D(points(0), [next])
            v1.Normalize()
            Dim v2 As Vector3D = Vector3D.Cross(Vector3D.AxisZ, v1)
            v2.Normalize()
            Dim pl As Plane = New Plane(points(0), v1, v2)
            GetPlane = pl

            Exit Function

Err_:
            Call ShowErrorMessage(Err.Description, "Function GetPlane", "Drawing.vb")
            Resume Next

        End Function

        ''' <summary>
        ''' Previews a three-point arc. After the picked-point strip, GL_LINES joins the first
        ''' picked point to the cursor. Once two points are picked and lie more than 0.001 apart,
        ''' the arc through points(0), points(1) and the cursor is drawn in working-plane
        ''' coordinates.
        ''' </summary>
        Private Sub DrawInteractiveArc()
            On Error GoTo Err_

            Dim lp As LinearPath = New LinearPath(points)

            Dim R As Double

            gl.Begin(3)
            For i = 0 To lp.Vertices.Length - 1
                DrawGL(WorldToScreen(lp.Vertices(i)))
            Next

            gl.End()

            If ActionMode = actionType.None Then
                If Not ToolBar.Contains(mouseLocation) Then
                    If lp.Vertices.Length > 0 Then
                        gl.Begin(gl.LINES)
                        DrawGL(WorldToScreen(lp.Vertices(0)))
                        DrawGL(WorldToScreen(current))
                        gl.End()

                        If points.Count = 2 Then
                            R = points(0).DistanceTo(points(1))

                            If R > 0.001 Then
                                drawingPlane = mPlane

                                Dim pt1 As Point2D = GetWorkingPlanePoint(points(0))
                                Dim pt2 As Point2D = GetWorkingPlanePoint(points(1))
                                Dim pt3 As Point2D = GetWorkingPlanePoint(current)
                                Dim theArc As Arc = New Arc(drawingPlane, pt1, pt2, pt3)
                                Me.Draw(theArc)

                            End If
                        End If
                    End If
                End If
            End If

            Exit Sub

Err_:
            Call ShowErrorMessage(Err.Description, "Sub DrawInteractiveArc", "Drawing.vb")
            Resume Next

        End Sub

        ''' <summary>
        ''' Previews an arc from two picked endpoints and a radius. R is the distance from the
        ''' second endpoint to the cursor, and the arc's centre is where circles of radius R around
        ''' both endpoints meet.
        ''' </summary>
        Private Sub DrawInteractiveArcStartEndRadius()
            On Error GoTo Err_

            Dim lp As LinearPath = New LinearPath(points)

            Dim C1 As Point3D
            Dim C2 As Point3D
            Dim C3 As Point3D

            Dim Xint As Double()
            Dim Yint As Double()
            Dim np As Integer
            Dim P1 As Point3D
            Dim P21(1) As Point3D
            Dim R As Double = 0

            gl.Begin(3)

            For i = 0 To lp.Vertices.Length - 1
                DrawGL(WorldToScreen(lp.Vertices(i)))
            Next

            gl.End()

            If ActionMode = actionType.None Then
                If Not ToolBar.Contains(mouseLocation) Then

                    If lp.Vertices.Length > 0 Then

                        gl.Begin(1)
                        DrawGL(WorldToScreen(lp.Vertices(0)))
                        DrawGL(WorldToScreen(current))
                        gl.End()

                        If points.Count > 1 Then
                            R = points(1).DistanceTo(current)
                        End If

                        If R > 0.001 Then
                            C1 = GetWorkingPlanePoint(points(0))
                            C2 = GetWorkingPlanePoint(points(1))
                            C3 = GetWorkingPlanePoint(current)
                            ' Both "ellipses" have equal axes R, so this is a circle-circle
                            ' intersection. Results are read from index 1 in Xint/Yint, and when
                            ' np = 0 nothing is drawn.
                            np = oGeometry.EllipseToEllipseIntersection(C1.X, C1.Y, R, R, 0, C2.X, C2.Y, R, R, 0, Xint, Yint)
                            If np > 0 Then
                                If np = 2 Then
                                    P21(0) = New Point3D(Xint(1), Yint(1), 0)
                                    P21(1) = New Point3D(Xint(2), Yint(2), 0)
                                    ' Of two candidate centres, the one nearer the cursor wins.
                                    ' Example: endpoints (0,0) and (2,0) with R = √2 give (1,1)
                                    ' and (1,-1); a cursor at (1,3) picks (1,1).
                                    If P21(0).DistanceTo(C3) < P21(1).DistanceTo(C3) Then
                                        P1 = P21(0)
                                    Else
                                        P1 = P21(1)
                                    End If
                                Else
                                    P21(0) = New Point3D(Xint(1), Yint(1), 0)
                                    P1 = P21(0)
                                End If
                                ' P1 is passed before the two endpoints, so the computed
                                ' intersection serves as the arc centre and C1 and C2 as its ends,
                                ' all mapped back from working-plane coordinates.
                                Dim theArc As Arc = New Arc(mPlane, GetRealPlanePoint(P1), GetRealPlanePoint(C1), GetRealPlanePoint(C2))
                                Me.Draw(theArc)
                            End If
                        End If

                    End If
                End If
            End If

            Exit Sub

Err_:
            Call ShowErrorMessage(Err.Description, "Sub DrawInteractiveArcStartEndRadius", "Drawing.vb")
            Resume Next

        End Sub

        ''' <summary>
        ''' Previews an ellipse centred on the first picked point. A is the distance to the second
        ''' point, and B is the cursor's distance from the segment joining them. With only the
        ''' centre picked, it draws a guide line to the cursor instead.
        ''' </summary>
        Private Sub DrawInteractiveEllipse()
            On Error GoTo Err_

            ' Once an elliptical arc has three points, DrawInteractiveEllipticalArc draws the arc
            ' sweep instead, so the plain ellipse preview stops here.
            If (DrawingEllipticalArc = True AndAlso points.Count > 2) Then Exit Sub
            If points.Count = 1 Then
                gl.Begin(1)

                DrawGL(WorldToScreen(points(0)))
                DrawGL(WorldToScreen(current))

                gl.End()
            End If

            If points.Count < 2 Then Exit Sub

            Dim A As Double
            Dim B As Double

            Dim pt1 As Point2D = GetWorkingPlanePoint(points(0))
            Dim pt2 As Point2D = GetWorkingPlanePoint(points(1))
            Dim pt3 As Point2D = GetWorkingPlanePoint(current)

            ' A and B come from working-plane coordinates. Both must exceed 0.001 before an
            ' Ellipse is built on drawingPlane at points(0).
            A = pt1.DistanceTo(pt2)
            B = pt3.DistanceTo(New Segment2D(pt1, pt2))

            If A > 0.001 And B > 0.001 Then

                drawingPlane = mPlane
                DrawPositionMark(points(0))

                Dim theEllipse As Ellipse = New Ellipse(drawingPlane, points(0), A, B)
                Me.Draw(theEllipse)

            End If

            Exit Sub

Err_:
            Call ShowErrorMessage(Err.Description, "Sub DrawInteractiveEllipse", "Drawing.vb")
            Resume Next

        End Sub

        ''' <summary>
        ''' Samples the curve at 101 evenly spaced normalized parameters, 0, 0.01 … 1, through its
        ''' Domain and joins them as one screen-space line strip. Circles, arcs and ellipses in this
        ''' file are all previewed this way.
        ''' </summary>
        Private Sub Draw(ByVal theCurve As ICurve)
            On Error GoTo Err_

            Dim i As Integer

            gl.Begin(3)
            For i = 0 To 100
                DrawGL(WorldToScreen(theCurve.PointAt(theCurve.Domain.ParameterAt(i / 100))))
            Next
            gl.End()

            Exit Sub

Err_:
            Call ShowErrorMessage(Err.Description, "Sub Draw", "Drawing.vb")
            Resume Next

        End Sub

        ''' <summary>
        ''' With three or fewer points it first reuses the ellipse preview. With exactly three, it
        ''' also shows the sweep from the major-axis point to the cursor as an elliptical arc. The
        ''' result is stored in the shared field arcSpanAngle.
        ''' </summary>
        Private Sub DrawInteractiveEllipticalArc()
            On Error GoTo Err_

            Dim A As Double
            Dim B As Double

            Dim centre As Point3D = points(0)

            If Not points.Count > 3 Then
                DrawInteractiveEllipse()
            End If

            ' current is recomputed from mouseLocation on mPlane, so the sweep below uses the
            ' cursor's projection onto the drawing plane.
            ScreenToPlane(mouseLocation, mPlane, current)

            If points.Count = 3 Then
                gl.Begin(1)

                DrawGL(WorldToScreen(centre))
                DrawGL(WorldToScreen(points(1)))

                gl.End()

                gl.Begin(1)

                DrawGL(WorldToScreen(centre))
                DrawGL(WorldToScreen(current))

                gl.End()

                A = centre.DistanceTo(points(1))
                ' B is the third point's distance from the centre–major-axis segment, matching how
                ' DrawInteractiveEllipse derived the minor axis.
                B = points(2).DistanceTo(New Segment2D(centre, points(1)))

                If A > 0.001 AndAlso B > 0.001 Then

                    DrawPositionMark(points(0))

                    drawingPlane = mPlane

                    Dim m_points1toCentre As Vector2D = New Vector2D(centre, points(1))
                    Dim curr As Point2D = centre
                    m_points1toCentre.Normalize()
                    Dim v As Vector2D = New Vector2D(curr, current)
                    v.Normalize()


                    ' The signed angle between the centre-to-axis direction and the
                    ' centre-to-cursor direction sets the sweep from 0. Spans of 0.001 or less in
                    ' magnitude are not drawn.
                    arcSpanAngle = Vector2D.SignedAngleBetween(m_points1toCentre, v)
                    If Math.Abs(arcSpanAngle) > 0.001 Then

                        Dim theEllipticalArc As EllipticalArc = New EllipticalArc(drawingPlane, centre, A, B, 0, arcSpanAngle, True)
                        Draw(theEllipticalArc)

                    End If
                End If
            End If

            Exit Sub

Err_:
            Call ShowErrorMessage(Err.Description, "Sub DrawInteractiveEllipticalArc", "Drawing.vb")
            Resume Next

        End Sub

#End Region 'Interactive drawings

#End Region 'Private

#End Region 'Methods

    End Class

End Namespace
