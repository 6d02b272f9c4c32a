' Reads a text file of machine motion commands and animates them on the drafting viewport.
' SimulateGCode works in two phases. First it parses the whole file: an M30 line starts a
' centering step that reads an offset (Buff) and a diameter (D) from the lines after it, and each
' G0/G1 line appends its X and A values to step arrays. Then it replays those steps, rotating the
' drawing about (Buff, 0) and redrawing a marker overlay each time; the class-level flag
' bSimulateStop can end the replay early. AddRectangle1 turns the two corners held in the shared
' points list into four lines.
Option Strict Off
Option Explicit On
Imports VB = Microsoft.VisualBasic
Imports devDept.Eyeshot.Entities
Imports devDept.Geometry
Imports devDept.Graphics
Imports devDept.Eyeshot.Translators
Imports System.Math
Imports devDept.Eyeshot.Labels
Imports devDept.Serialization
Imports devDept.Eyeshot.Control

Namespace DraftingViewportLayoutNameSpace
Partial Friend Class DraftingViewportLayout
    Inherits devDept.Eyeshot.ViewportLayout

    ''' <summary>
    ''' Returns False with sError set when centering cannot pick exactly one center, and True
    ''' otherwise. Any exception while reading closes the file and is rethrown. All steps are parsed
    ''' before anything is drawn.
    ''' </summary>
    Public Function SimulateGCode(ByVal sFile As String, ByRef sError As String) As Boolean
        Dim sLine As String
        Dim bCode As Boolean
        Dim i As Integer
        Dim j As Integer
        Dim k As Integer
        Dim MyDX() As Double
        Dim MyDA() As Double
        Dim myX As Double
        Dim mya As Double
        Dim myN As Integer
        Dim Buff As Double
        Dim D As Double
        Dim j1 As Integer
        Dim LineX1 As devDept.Eyeshot.Entities.Text
        Dim LineBD1커서 As devDept.Eyeshot.Entities.Text
        Dim sngCenterX As Double
        Dim sngCenterY As Double
        Dim MyShapeNo As Integer
        Dim MyPoints As New List(Of Point3D)

        Dim sngArea() As Double
        Dim sngX() As Double
        Dim sngY() As Double
        Dim sngCX() As Double
        Dim sngCY() As Double
        Dim bFound As Boolean
        Dim bClosed As Boolean
        Dim EntN() As Integer

        ' Clears any earlier stop request. The shape arrays are reset to a single element because
        ' index 0 is never used; the shape loops below start at 1.
        bSimulateStop = False
        ReDim MyShapePoints(0)
        ReDim MyEntN(0)
        ReDim MyParent(0)

        myN = FreeFile()
        FileOpen(myN, sFile, OpenMode.Input)
        Try
        While (Not EOF(myN))
            sLine = LineInput(myN)
            ' Uppercasing makes command matching case-insensitive. The added space lets a bare
            ' "G1" still match "G1 ", and it gives the value parsers below a terminating
            ' character.
            sLine = UCase(sLine) & " "
            bCode = False
            If Mid(sLine, 1, 3) = "M30" Then
                If Not EOF(myN) Then
                    sLine = LineInput(myN)
                    ' The line after M30 is read raw, without uppercasing or padding, and its
                    ' first and last characters are dropped. For example, "B100;" gives "100", so
                    ' Buff is 100. Max(0, ...) keeps Mid valid for lines shorter than two
                    ' characters.
                    Buff = Val(Mid(sLine, 2, Max(0, Len(sLine) - 2)))
                    sngCenterX = 0
                    sngCenterY = 0

                    ' Selects every circle, arc, linear path and line so that GetSelectedShapes
                    ' groups them into shapes.
                    For Each ent In Entities
                        If TypeOf ent Is devDept.Eyeshot.Entities.Circle Then
                            ent.Selected = True
                        ElseIf TypeOf ent Is devDept.Eyeshot.Entities.Arc Then
                            ent.Selected = True
                        ElseIf TypeOf ent Is devDept.Eyeshot.Entities.LinearPath Then
                            ent.Selected = True
                        ElseIf TypeOf ent Is devDept.Eyeshot.Entities.Line Then
                            ent.Selected = True
                        End If
                    Next

                    MyShapeNo = GetSelectedShapes(MyShapePoints, MyEntN, MyParent)
                    If MyShapeNo > 0 Then
                        ' Only exactly two shapes are accepted. Any other positive count closes
                        ' the file and fails.
                        If MyShapeNo <> 2 Then
                            sError = "It contains more than two shapes"
                            FileClose(myN)
                            Return False
                        End If
                        Dim OriginalParent() As Integer
                        ' The parent marks are cloned so the fallback below can change them
                        ' without touching MyParent.
                        OriginalParent = CType(MyParent.Clone(), Integer())


                        ReDim sngArea(UBound(MyShapePoints))
                        ReDim sngCX(UBound(MyShapePoints))
                        ReDim sngCY(UBound(MyShapePoints))
                        ' Area and center are computed only for closed shapes. The loop stops at
                        ' the first closed shape whose parent mark is 1 and uses its center.
                        For i = 1 To UBound(MyShapePoints)
                            EntN = CType(MyEntN(i), Integer())
                            MyPoints = CType(MyShapePoints(i), List(Of Point3D))
                            bClosed = IsClosed(MyPoints)

                            If bClosed And MyPoints.Count > 0 Then

                                ' The coordinate arrays are 1-based: points go into indices 1 to
                                ' Count, and index 0 stays 0. The results are then read back from
                                ' sngArea(i), sngCX(i) and sngCY(i).
                                ReDim sngX(MyPoints.Count)
                                ReDim sngY(MyPoints.Count)
                                j1 = MyPoints.Count
                                For j = 1 To j1
                                    sngX(j) = MyPoints(j - 1).X
                                    sngY(j) = MyPoints(j - 1).Y
                                Next


                                oMath.VerticesArea(sngX, sngY, sngArea(i))
                                oMath.VerticesCenter(sngX, sngY, sngCX(i), sngCY(i))
                                If OriginalParent(i) = 1 Then
                                    sngCenterX = sngCX(i)
                                    sngCenterY = sngCY(i)
                                    bFound = True
                                    Exit For
                                End If
                            End If
                        Next

                        ' Fallback: the shape with the smaller area supplies the center. For
                        ' example, areas 400 and 50 pick shape 2. Equal areas leave bFound False,
                        ' and the method fails with "No center found".
                        If Not bFound Then
                            If UBound(MyShapePoints) = 2 Then
                                If sngArea(2) < sngArea(1) Then
                                    sngCenterX = sngCX(2)
                                    sngCenterY = sngCY(2)
                                    OriginalParent(2) = 1
                                    bFound = True
                                ElseIf sngArea(2) > sngArea(1) Then
                                    sngCenterX = sngCX(1)
                                    sngCenterY = sngCY(1)
                                    OriginalParent(1) = 2
                                    bFound = True
                                End If
                            End If
                            If Not bFound Then
                                sError = "No center found"
                                If myN <> 0 Then FileClose(myN)
                                Return False
                            End If
                        End If

                        Call ClearAllSelection()

                        Dim oFinalTransf As New Transformation()
                        ' Moves the chosen center onto (Buff, 0), which becomes the rotation
                        ' pivot. For example, a center at (30, 20) with Buff 100 shifts everything
                        ' by (70, -20).
                        oFinalTransf.Translation(-sngCenterX + Buff, -sngCenterY, 0)
                        For Each oElem In Entities
                            oElem.TransformBy(oFinalTransf)
                        Next
                        Invalidate()
                        Entities.Regen()
                    Else
                        Call ClearAllSelection()
                    End If
                End If
                ' The next line holds the diameter D, parsed the same way as Buff. That line then
                ' falls through to the motion check below.
                If Not EOF(myN) Then
                    sLine = LineInput(myN)
                    D = Val(Mid(sLine, 2, Max(0, Len(sLine) - 2)))
                End If
            End If


            ' Both the two-digit and the one-digit forms are accepted. The trailing space keeps
            ' codes such as G10 from matching.
            If Mid(sLine, 1, 4) = "G01 " Or Mid(sLine, 1, 4) = "G00 " Then
                bCode = True
            ElseIf Mid(sLine, 1, 3) = "G1 " Or Mid(sLine, 1, 3) = "G0 " Then
                bCode = True
            End If

            ' Each motion line adds step k and first copies the previous X and A, so an axis
            ' missing from the line keeps its last value. Step 0 stays at zero.
            If bCode Then
                k = k + 1
                ReDim Preserve MyDX(k)
                ReDim Preserve MyDA(k)
                MyDX(k) = MyDX(k - 1)
                MyDA(k) = MyDA(k - 1)
                ' The X value runs up to the next A or to the end of the line. Val stops at the
                ' first non-numeric character, so words after the value are ignored. For example,
                ' "G01 X12.5 A90 " gives 12.5.
                i = InStr(sLine, "X")
                If i <> 0 Then
                    j = InStr(i + 1, sLine, "A")
                    If j = 0 Then j = Len(sLine)

                    myX = Val(Mid(sLine, i + 1, j - i - 1))
                    ReDim Preserve MyDX(k)
                    MyDX(k) = myX
                End If

                ' Mirrors the X parsing. For example, "G1 A45 X3 " gives A = 45.
                i = InStr(sLine, "A")
                If i <> 0 Then
                    j = InStr(i + 1, sLine, "X")
                    If j = 0 Then j = Len(sLine)

                    mya = Val(Mid(sLine, i + 1, j - i - 1))
                    ReDim Preserve MyDA(k)
                    MyDA(k) = mya
                End If

            End If
        End While
        Catch
            FileClose(myN)
            Throw
        End Try
        FileClose(myN)

        ' Draws a preview circle and axis lines scaled by Buff so that ZoomFit frames the working
        ' area. The lines are then deleted; the circle stays until the first step removes it.
        Dim Cr1 As devDept.Eyeshot.Entities.Circle = Nothing
        Dim LineX As devDept.Eyeshot.Entities.Line = Nothing
        Dim LineY As devDept.Eyeshot.Entities.Line = Nothing
        LineBD1커서 = Nothing
        LineX1 = Nothing
        Cr1 = New devDept.Eyeshot.Entities.Circle(New Point3D(0, 0, 0), D / 2)
        Call Entities.Add(Cr1, Color.Black)
        LineX = New devDept.Eyeshot.Entities.Line(New Point3D(0, 0, 0), New Point3D(Buff * 1.5, 0, 0))
        Call Entities.Add(LineX, Color.Black)
        LineY = New devDept.Eyeshot.Entities.Line(New Point3D(Buff, -Buff * 0.75, 0), New Point3D(Buff, Buff * 0.75, 0))
        Call Entities.Add(LineY, Color.Black)
        ZoomFit()
        LineX.Selected = True
        LineY.Selected = True
        DeleteSelectedEntities()


        ' For each step: pause, delete the previous overlay, rotate the remaining entities by the
        ' change in A, then draw a new overlay at the current X.
        For i = 1 To k
            ' bSimulateStop is checked before each step, so a stop takes effect between steps.
            If bSimulateStop Then
                Exit For
            End If
            WAIT(5)
            Dim bDelete As Boolean = False
            If Cr1 IsNot Nothing Then
                Cr1.Selected = True
                bDelete = True
            End If
            If LineX IsNot Nothing Then
                LineX.Selected = True
                bDelete = True
            End If
            If LineY IsNot Nothing Then
                LineY.Selected = True
                bDelete = True
            End If
            If LineBD1커서 IsNot Nothing Then
                LineBD1커서.Selected = True
                bDelete = True
            End If
            If LineX1 IsNot Nothing Then
                LineX1.Selected = True
                bDelete = True
            End If
            If bDelete Then
                Call DeleteSelectedEntities()
            End If

            Dim oFinalTransf As New Transformation()
            ' The overlay is deleted before this rotation, so only the drawing turns. The angle is
            ' the negative of the A change: A going from 10 to 40 rotates by -30 degrees about
            ' (Buff, 0).
            oFinalTransf.Rotation(oMath.DegreesToRadians(-(MyDA(i) - MyDA(i - 1))), Vector3D.AxisZ, New Point3D(Buff, 0, 0))
            For Each oElem In Entities
                oElem.TransformBy(oFinalTransf)
            Next

            Cr1 = New devDept.Eyeshot.Entities.Circle(New Point3D(MyDX(i), 0, 0), D / 2)
            Call Entities.Add(Cr1, Color.Black)
            LineX = New devDept.Eyeshot.Entities.Line(New Point3D(0, 0, 0), New Point3D(Buff, 0, 0))
            Call Entities.Add(LineX, Color.Black)
            LineY = New devDept.Eyeshot.Entities.Line(New Point3D(MyDX(i), -D / 20, 0), New Point3D(MyDX(i), D / 20, 0))
            Call Entities.Add(LineY, Color.Black)
            ' Label size and placement scale with D. For D = 50, the text is 5 high, sits at y = 5
            ' and starts about 16.7 left of X. Chr(176) adds the degree sign to the A label.
            LineBD1커서 = New devDept.Eyeshot.Entities.Text(New Point3D(MyDX(i) - D / 3, D / 10, 0), "X=" & Trim(Str(MyDX(i))), D / 10)
            Call Entities.Add(LineBD1커서, Color.Black)
            LineX1 = New devDept.Eyeshot.Entities.Text(New Point3D(Buff, D / 10, 0), "A=" & Trim(Str(MyDA(i))) & Chr(176), D / 10)
            Call Entities.Add(LineX1, Color.Black)

            Entities.Regen()
            Invalidate()

        Next i
        ' Removes the last overlay after the loop. If the replay was stopped, every entity is
        ' cleared afterwards.
        Dim bDelete0 As Boolean = False
        If Cr1 IsNot Nothing Then
            Cr1.Selected = True
            bDelete0 = True
        End If
        If LineX IsNot Nothing Then
            LineX.Selected = True
            bDelete0 = True
        End If
        If LineY IsNot Nothing Then
            LineY.Selected = True
            bDelete0 = True
        End If
        If LineBD1커서 IsNot Nothing Then
            LineBD1커서.Selected = True
            bDelete0 = True
        End If
        If LineX1 IsNot Nothing Then
            LineX1.Selected = True
            bDelete0 = True
        End If
        If bDelete0 Then
            Call DeleteSelectedEntities()
        End If
        If bSimulateStop Then
            Call Entities.Clear()
        End If
        Invalidate()

        ' A successful run leaves sError empty and resets the stop flag for the next call.
        sError = ""
        bSimulateStop = False
        Return True

    End Function
    Private Sub AddRectangle1()

        Dim pt1 As New Point3D
        Dim pt2 As New Point3D
        Dim pt3 As New Point3D
        Dim pt4 As New Point3D

        pt1.X = points.Item(0).X
        pt1.Y = points.Item(0).Y
        pt1.Z = points.Item(0).Z

        pt2.X = points.Item(1).X
        pt2.Y = points.Item(0).Y
        pt2.Z = points.Item(0).Z

        pt3.X = points.Item(1).X
        pt3.Y = points.Item(1).Y
        pt3.Z = points.Item(0).Z

        pt4.X = points.Item(0).X
        pt4.Y = points.Item(1).Y
        pt4.Z = points.Item(0).Z

        ClearPoints()
        points.Add(pt1)
        points.Add(pt2)
        points.Add(pt3)
        points.Add(pt4)
        points.Add(pt1)
        Dim ln As devDept.Eyeshot.Entities.Line
        For sngIndex As Integer = 1 To 4
            ln = New devDept.Eyeshot.Entities.Line(points.Item(sngIndex - 1), points.Item(sngIndex))
            Call Entities.Add(ln, m_CurrentLayer, m_CurrentColor)
        Next
    End Sub


End Class
End Namespace
