' Provides cGeometry's helpers for rotating coordinates about the origin, scaling entities,
' deleting list entries, writing a drawing to a text file and finding which entity lies under a
' picked point. The Scale functions all go through ScalePoint, and each copies its input entity
' first so the layer and other fields carry over unchanged. The type strings "Point", "Line",
' "Arc" and so on are shared: SaveGeo writes them as record tags, RemoveGeo switches on them and
' the selection routine stores them in SelSet.Type. An emptied entity list is set to Nothing.
' SaveGeo and the selection routine set Pc to -1 in their error handlers so that a failed UBound
' leaves the following loop with nothing to do. Errors in the rotate and scale functions are
' reported through ShowErrorMessage, and execution resumes at the following statement.
Imports System.Math

Partial Friend Class cGeometry

    ''' <summary>
    ''' Works in polar form: the value from cHyp is multiplied by the cosine of PtAng's value plus
    ''' Angle, with the degree sum turned into radians by Pi / 180. For example a summed angle of 90
    ''' gives Cos(Pi / 2), so the rotated X is about 0.
    ''' </summary>
    Private Function RotX(ByRef x1 As Double, ByRef y1 As Double, ByRef Angle As Double) As Double
        ' On error the message is shown and Resume Next skips past the assignment to Exit
        ' Function, so the function returns 0.
        On Error GoTo MyErrorHandler

        ' ***************************************************************************************************************
        ' * OBJECTIVE:            Find the X coordinate of a rotated point (x1,y1) at Angle degrees about the origin
        ' *
        ' * INPUT PARAMETERS:     x1            X coordinate of original point
        ' *                       y1            Y coordinate of original point
        ' *                       Angle         Rotation angle
        ' *
        ' * RETURN:               Returns the X coordinate of the rotated point (x1,y1) at Angle degrees about the origin
        ' ***************************************************************************************************************

        RotX = cHyp(x1, y1) * Cos((PtAng(x1, y1) + Angle) * Pi / 180)

        Exit Function

MyErrorHandler:
        ShowErrorMessage(Err.Description, "Function RotX", "cGeometry.vb")
        Resume Next
    End Function

    ''' <summary>
    ''' Same polar form as RotX but with Sin, so RotX and RotY together give the rotated point; a
    ''' summed angle of 90 gives Sin(Pi / 2) = 1, putting the whole magnitude on Y.
    ''' </summary>
    Private Function RotY(ByRef x1 As Double, ByRef y1 As Double, ByRef Angle As Double) As Double
        On Error GoTo MyErrorHandler

        ' ***************************************************************************************************************
        ' * OBJECTIVE:            Find the Y coordinate of a rotated point (x1,y1) at Angle degrees about the origin
        ' *
        ' * INPUT PARAMETERS:     x1            X coordinate of original point
        ' *                       y1            Y coordinate of original point
        ' *                       Angle         Rotation angle
        ' *
        ' * RETURN:               Returns the Y coordinate of the rotated point (x1,y1) at Angle degrees about the origin
        ' ***************************************************************************************************************

        RotY = cHyp(x1, y1) * Sin((PtAng(x1, y1) + Angle) * Pi / 180)

        Exit Function

MyErrorHandler:
        ShowErrorMessage(Err.Description, "Function RotY", "cGeometry.vb")
        Resume Next
    End Function

    ''' <summary>
    ''' Writes a tagged text file with WriteLine, which puts each call on its own line with strings
    ''' quoted and values separated by commas. The layout is a "Zoom" tag and the four coordinates
    ''' of zLine, then for each geometry a "GEO" tag, its Name and its array index. One tag line and
    ''' one data line per entity follow, in the fixed order points, lines, arcs, ellipses, splines,
    ''' polylines, faces, text, inserts. A reader has to follow the same order and field lists.
    ''' </summary>
    Private Sub SaveGeo(ByRef zLine As CadLine, ByRef MyGeo() As Geometry, ByRef FName As String)
        On Error GoTo MyErrorHandler

        ' ***************************************************************************************************************
        ' * OBJECTIVE:            Save geometry into specified file
        ' *
        ' * INPUT PARAMETERS:     FName         File name with path
        ' ***************************************************************************************************************

        Dim FileNum As Short
        Dim i As Short, j As Short, Pc As Short, a As Short

        ' FreeFile supplies an unused file number; OpenMode.Output creates the file or replaces an
        ' existing one.
        FileNum = FreeFile()
        FileOpen(FileNum, FName, OpenMode.Output)

        ' Save zoom parameter
        WriteLine(FileNum, "Zoom")
        WriteLine(FileNum, zLine.P1.X, zLine.P1.Y, zLine.P2.X, zLine.P2.Y)

        For j = 0 To UBound(MyGeo)
            WriteLine(FileNum, "GEO")
            WriteLine(FileNum, MyGeo(j).Name)
            ' The geometry's position in MyGeo is saved as well as its name.
            WriteLine(FileNum, j)

            ' Save points
            Pc = UBound(MyGeo(j).Points)
            ' When the UBound above raises error 9 (subscript out of range), the handler sets Pc
            ' to -1 and resumes here, so this loop runs zero times and saving moves on to the next
            ' list; every list below relies on the same path.
            For i = 0 To Pc
                WriteLine(FileNum, "Point")
                With MyGeo(j).Points(i)
                    ' Each point record holds X, Y and the layer's colour, style and width; line,
                    ' arc and ellipse records end with the same three layer fields.
                    WriteLine(FileNum, .X, .Y, .Layer.Color, .Layer.style, .Layer.Width)
                End With
            Next i

            ' Save lines
            Pc = UBound(MyGeo(j).Lines)
            For i = 0 To Pc
                WriteLine(FileNum, "Line")
                With MyGeo(j).Lines(i)
                    WriteLine(FileNum, .P1.X, .P1.Y, .P2.X, .P2.Y, .Layer.Color, .Layer.style, .Layer.Width)
                End With
            Next i

            ' Save arcs
            Pc = UBound(MyGeo(j).Arcs)
            For i = 0 To Pc
                WriteLine(FileNum, "Arc")
                With MyGeo(j).Arcs(i)
                    WriteLine(FileNum, .Center.X, .Center.Y, .Radius, .Angle1, .Angle2, .Layer.Color, .Layer.style, .Layer.Width)
                End With
            Next i

            ' Save ellipses
            Pc = UBound(MyGeo(j).Ellipses)
            For i = 0 To Pc
                WriteLine(FileNum, "Ellipse")
                With MyGeo(j).Ellipses(i)
                    ' Ellipse records hold F1, F2, P1, both angles and NumPoints before the layer
                    ' fields, twelve values in all.
                    WriteLine(FileNum, .F1.X, .F1.Y, .F2.X, .F2.Y, .P1.X, .P1.Y, .Angle1, .Angle2, .NumPoints, .Layer.Color, .Layer.style, .Layer.Width)
                End With
            Next i

            ' Save splines
            Pc = UBound(MyGeo(j).Splines)
            For i = 0 To Pc
                WriteLine(FileNum, "Spline")
                With MyGeo(j).Splines(i)
                    ' The header carries UBound(.Vertex), the last index rather than the count, so
                    ' a spline of 4 vertices writes 3 here and then 4 X,Y lines; a reader must
                    ' loop from 0 to the stored value inclusive.
                    WriteLine(FileNum, UBound(.Vertex), .Layer.Color, .Layer.style, .Layer.Width)

                    For a = 0 To UBound(.Vertex)
                        With .Vertex(a)
                            WriteLine(FileNum, .X, .Y)
                        End With
                    Next a
                End With
            Next i

            ' Save polylines
            Pc = UBound(MyGeo(j).PolyLines)
            For i = 0 To Pc
                WriteLine(FileNum, "PolyLine")
                With MyGeo(j).PolyLines(i)
                    ' Polylines use the same header-then-vertices layout as splines.
                    WriteLine(FileNum, UBound(.Vertex), .Layer.Color, .Layer.style, .Layer.Width)

                    For a = 0 To UBound(.Vertex)
                        With .Vertex(a)
                            WriteLine(FileNum, .X, .Y)
                        End With
                    Next a
                End With
            Next i

            ' Save faces
            Pc = UBound(MyGeo(j).Faces)
            For i = 0 To Pc
                WriteLine(FileNum, "Face")
                With MyGeo(j).Faces(i)
                    ' Faces are written with exactly three vertices, indices 0 to 2, so no count
                    ' is stored before them.
                    WriteLine(FileNum, .Layer.Color, .Layer.style, .Layer.Width)

                    For a = 0 To 2
                        With .Vertex(a)
                            WriteLine(FileNum, .X, .Y)
                        End With
                    Next a
                End With
            Next i

            ' Save text
            Pc = UBound(MyGeo(j).Text)
            For i = 0 To Pc
                WriteLine(FileNum, "Text")
                With MyGeo(j).Text(i)
                    ' Text records end with the font name, the string and the colour; unlike the
                    ' other entity records, no style or width is written.
                    WriteLine(FileNum, .Start.X, .Start.Y, .Angle, .Length, .Size, .Layer.FontName, .Text, .Layer.Color)
                End With
            Next i

            ' Save insert
            Pc = UBound(MyGeo(j).Inserts)
            For i = 0 To Pc
                WriteLine(FileNum, "Insert")
                With MyGeo(j).Inserts(i)
                    ' Insert records carry no layer fields: only the name, base point, both scale
                    ' factors and the angle.
                    WriteLine(FileNum, .Name, .Base.X, .Base.Y, .ScaleX, .ScaleY, .Angle)
                End With
            Next i
        Next j

        ' Reached only after every geometry is written; the error path below closes the file on
        ' its own.
        FileClose(FileNum)
        Exit Sub

MyErrorHandler:
        ' Error 9 (subscript out of range) is treated as an empty list: Pc becomes -1 and Resume
        ' Next continues with the loop that follows. Any other error is reported, the file is
        ' closed and the sub returns, leaving on disk whatever was already written.
        If Err.Number <> 9 Then
            ShowErrorMessage(Err.Description, "Sub SaveGeo", "cGeometry.vb")
            FileClose(FileNum)
            Exit Sub
        End If
        Pc = -1
        Resume Next
    End Sub

    ''' <summary>
    ''' Copies the whole line first so its layer and any other fields are kept, then replaces both
    ''' endpoints through ScalePoint. Scaling is about the origin, so a line from (1,1) to (3,2)
    ''' scaled by 2 and 0.5 becomes (2,0.5) to (6,1).
    ''' </summary>
    Private Function ScaleLine(ByRef MyLine As CadLine, ByRef ScaleX As Double, ByRef ScaleY As Double) As CadLine
        On Error GoTo MyErrorHandler

        ' ***************************************************************************************************************
        ' * OBJECTIVE:            Scale line
        ' *
        ' * INPUT PARAMETERS:     MyLine        Line to scale
        ' *                       ScaleX        X scaling factor
        ' *                       ScaleY        Y scaling factor
        ' *
        ' * RETURN:               Scaled line
        ' ***************************************************************************************************************

        ScaleLine = MyLine

        ScaleLine.P1 = ScalePoint(MyLine.P1, ScaleX, ScaleY)
        ScaleLine.P2 = ScalePoint(MyLine.P2, ScaleX, ScaleY)

        Exit Function

MyErrorHandler:
        ShowErrorMessage(Err.Description, "Function ScaleLine", "cGeometry.vb")
        Resume Next
    End Function

    ''' <summary>
    ''' Same copy-then-rescale pattern as ScaleLine over the three fixed vertex indices; if a vertex
    ''' index raises an error, it is reported and Resume Next moves on to the next vertex.
    ''' </summary>
    Private Function ScaleFace(ByRef MyFace As CadFace, ByRef ScaleX As Double, ByRef ScaleY As Double) As CadFace
        On Error GoTo MyErrorHandler

        ' ***************************************************************************************************************
        ' * OBJECTIVE:            Scale face
        ' *
        ' * INPUT PARAMETERS:     MyFace        Face to scale
        ' *                       ScaleX        X scaling factor
        ' *                       ScaleY        Y scaling factor
        ' *
        ' * RETURN:               Scaled face
        ' ***************************************************************************************************************

        ScaleFace = MyFace

        ScaleFace.Vertex(0) = ScalePoint(MyFace.Vertex(0), ScaleX, ScaleY)
        ScaleFace.Vertex(1) = ScalePoint(MyFace.Vertex(1), ScaleX, ScaleY)
        ScaleFace.Vertex(2) = ScalePoint(MyFace.Vertex(2), ScaleX, ScaleY)

        Exit Function

MyErrorHandler:
        ShowErrorMessage(Err.Description, "Function ScaleFace", "cGeometry.vb")
        Resume Next
    End Function

    ''' <summary>
    ''' Scales every vertex from index 0 to UBound, keeping the vertex count and the copied layer
    ''' fields unchanged.
    ''' </summary>
    Private Function ScalePolyLine(ByRef MyPolyLine As CadPolyLine, ByRef ScaleX As Double, ByRef ScaleY As Double) As CadPolyLine
        On Error GoTo MyErrorHandler

        ' ***************************************************************************************************************
        ' * OBJECTIVE:            Scale polyline
        ' *
        ' * INPUT PARAMETERS:     MyPolyLine    Polyline to scale
        ' *                       ScaleX        X scaling factor
        ' *                       ScaleY        Y scaling factor
        ' *
        ' * RETURN:               Scaled polyline
        ' ***************************************************************************************************************

        Dim i As Short

        ScalePolyLine = MyPolyLine

        For i = 0 To UBound(MyPolyLine.Vertex)
            ScalePolyLine.Vertex(i) = ScalePoint(MyPolyLine.Vertex(i), ScaleX, ScaleY)
        Next i

        Exit Function

MyErrorHandler:
        ShowErrorMessage(Err.Description, "Function ScalePolyLine", "cGeometry.vb")
        Resume Next
    End Function

    ''' <summary>
    ''' Only the start point is scaled; Size, Length and Angle keep their copied values. With
    ''' unequal factors the start point therefore moves while the text's own dimensions stay the
    ''' same.
    ''' </summary>
    Private Function ScaleText(ByRef MyText As CadText, ByRef ScaleX As Double, ByRef ScaleY As Double) As CadText
        On Error GoTo MyErrorHandler

        ' ***************************************************************************************************************
        ' * OBJECTIVE:            Scale text
        ' *
        ' * INPUT PARAMETERS:     MyText        Text to scale
        ' *                       ScaleX        X scaling factor
        ' *                       ScaleY        Y scaling factor
        ' *
        ' * RETURN:               Scaled text
        ' ***************************************************************************************************************

        ScaleText = MyText
        ScaleText.Start = ScalePoint(MyText.Start, ScaleX, ScaleY)

        Exit Function

MyErrorHandler:
        ShowErrorMessage(Err.Description, "Function ScaleText", "cGeometry.vb")
        Resume Next
    End Function

    ''' <summary>
    ''' Removes one entry by shifting every later entry down one place and then shrinking the array
    ''' by one. For example, with Pc = 3 and Index = 1, entries 2 and 3 move to 1 and 2, and ReDim
    ''' Preserve keeps indices 0 to 2.
    ''' </summary>
    Private Sub RemoveSelection(ByRef MyArray() As SelSet, ByRef Index As Short)
        On Error GoTo MyErrorHandler
        ' This second On Error replaces the first, so an error jumps to ExitPoint and the sub
        ' returns without a message.
        On Error GoTo ExitPoint

        ' ***************************************************************************************************************
        ' * OBJECTIVE:            Remove an element from an array of selected items
        ' *
        ' * INPUT PARAMETERS:     MyArray()     Array
        ' *                       Index         Index of the element to remove
        ' ***************************************************************************************************************

        Dim i As Short, Pc As Short

        Pc = UBound(MyArray)

        ' Index is used as given: a value above Pc skips the shift, but the shrink below still
        ' drops the last entry.
        For i = Index To Pc - 1
            MyArray(i) = MyArray(i + 1)
        Next i

        ' Removing the only entry sets the array to Nothing rather than to an empty array, so
        ' later UBound calls on it fail and code that walks the list must treat that failure as an
        ' empty list.
        If Pc = 0 Then
            MyArray = Nothing
        Else
            ReDim Preserve MyArray(Pc - 1)
        End If

ExitPoint:
        Exit Sub

MyErrorHandler:
        ShowErrorMessage(Err.Description, "Sub RemoveSelection", "cGeometry.vb")
        Resume Next
    End Sub

    ''' <summary>
    ''' Applies the RemoveSelection shift-and-shrink to the entity list named by GeoType. The names
    ''' match the tags SaveGeo writes, but there is no Case for "Face", so a face, like any
    ''' unmatched string, leaves MyGeo unchanged.
    ''' </summary>
    Private Sub RemoveGeo(ByRef MyGeo As Geometry, ByRef GeoType As String, ByRef Index As Short)
        On Error GoTo MyErrorHandler
        ' As in RemoveSelection, this later On Error takes effect, so a failure such as UBound on
        ' a list that is already Nothing exits quietly through ExitPoint.
        On Error GoTo ExitPoint

        ' ***************************************************************************************************************
        ' * OBJECTIVE:            Remove an element from a geometry
        ' *
        ' * INPUT PARAMETERS:     MyGeo         Geometry
        ' *                       Index         Index of the element to remove
        ' *                       GeoType       Type of element to remove
        ' ***************************************************************************************************************

        Dim i As Short, Pc As Short

        Select Case GeoType
            Case "Point"
                Pc = UBound(MyGeo.Points)
                For i = Index To Pc - 1
                    MyGeo.Points(i) = MyGeo.Points(i + 1)
                Next i
                If Pc = 0 Then
                    MyGeo.Points = Nothing
                Else
                    ReDim Preserve MyGeo.Points(Pc - 1)
                End If

            Case "Line"
                Pc = UBound(MyGeo.Lines)
                For i = Index To Pc - 1
                    MyGeo.Lines(i) = MyGeo.Lines(i + 1)
                Next i
                If Pc = 0 Then
                    MyGeo.Lines = Nothing
                Else
                    ReDim Preserve MyGeo.Lines(Pc - 1)
                End If

            Case "Arc"
                Pc = UBound(MyGeo.Arcs)
                For i = Index To Pc - 1
                    MyGeo.Arcs(i) = MyGeo.Arcs(i + 1)
                Next i
                If Pc = 0 Then
                    MyGeo.Arcs = Nothing
                Else
                    ReDim Preserve MyGeo.Arcs(Pc - 1)
                End If

            Case "Ellipse"
                Pc = UBound(MyGeo.Ellipses)
                For i = Index To Pc - 1
                    MyGeo.Ellipses(i) = MyGeo.Ellipses(i + 1)
                Next i
                If Pc = 0 Then
                    MyGeo.Ellipses = Nothing
                Else
                    ReDim Preserve MyGeo.Ellipses(Pc - 1)
                End If

            Case "Spline"
                Pc = UBound(MyGeo.Splines)
                For i = Index To Pc - 1
                    MyGeo.Splines(i) = MyGeo.Splines(i + 1)
                Next i
                If Pc = 0 Then
                    MyGeo.Splines = Nothing
                Else
                    ReDim Preserve MyGeo.Splines(Pc - 1)
                End If

            Case "PolyLine"
                Pc = UBound(MyGeo.PolyLines)
                For i = Index To Pc - 1
                    MyGeo.PolyLines(i) = MyGeo.PolyLines(i + 1)
                Next i
                If Pc = 0 Then
                    MyGeo.PolyLines = Nothing
                Else
                    ReDim Preserve MyGeo.PolyLines(Pc - 1)
                End If

            Case "Text"
                Pc = UBound(MyGeo.Text)
                For i = Index To Pc - 1
                    MyGeo.Text(i) = MyGeo.Text(i + 1)
                Next i
                If Pc = 0 Then
                    MyGeo.Text = Nothing
                Else
                    ReDim Preserve MyGeo.Text(Pc - 1)
                End If

            Case "Insert"
                Pc = UBound(MyGeo.Inserts)
                For i = Index To Pc - 1
                    MyGeo.Inserts(i) = MyGeo.Inserts(i + 1)
                Next i
                If Pc = 0 Then
                    MyGeo.Inserts = Nothing
                Else
                    ReDim Preserve MyGeo.Inserts(Pc - 1)
                End If
        End Select

ExitPoint:
        Exit Sub

MyErrorHandler:
        ShowErrorMessage(Err.Description, "Sub RemoveGeo", "cGeometry.vb")
        Resume Next
    End Sub

    ''' <summary>
    ''' Copies the point so its Layer is kept, then multiplies each coordinate by its own factor
    ''' about the origin; (2,3) with ScaleX 2 and ScaleY 0.5 becomes (4,1.5). Each other Scale
    ''' function in this class builds on this one.
    ''' </summary>
    Private Function ScalePoint(ByRef MyPoint As CadPoint, ByRef ScaleX As Double, ByRef ScaleY As Double) As CadPoint
        On Error GoTo MyErrorHandler

        ' ***************************************************************************************************************
        ' * OBJECTIVE:            Scale point
        ' *
        ' * INPUT PARAMETERS:     MyPoint       Point to scale
        ' *                       ScaleX        X scaling factor
        ' *                       ScaleY        Y scaling factor
        ' *
        ' * RETURN:               Point scaled
        ' ***************************************************************************************************************

        ScalePoint = MyPoint

        ScalePoint.X = MyPoint.X * ScaleX
        ScalePoint.Y = MyPoint.Y * ScaleY

        Exit Function

MyErrorHandler:
        ShowErrorMessage(Err.Description, "Function ScalePoint", "cGeometry.vb")
        Resume Next
    End Function

    ''' <summary>
    ''' Same vertex-by-vertex loop as ScalePolyLine; only the vertices change, and every other
    ''' spline field comes from the copy.
    ''' </summary>
    Private Function ScaleSpline(ByRef MySPline As CadSpline, ByRef ScaleX As Double, ByRef ScaleY As Double) As CadSpline
        On Error GoTo MyErrorHandler

        ' ***************************************************************************************************************
        ' * OBJECTIVE:            Scale spline
        ' *
        ' * INPUT PARAMETERS:     MySPline      Spline to scale
        ' *                       ScaleX        X scaling factor
        ' *                       ScaleY        Y scaling factor
        ' *
        ' * RETURN:               Scaled spline
        ' ***************************************************************************************************************

        Dim i As Short

        ScaleSpline = MySPline

        For i = 0 To UBound(MySPline.Vertex)
            ScaleSpline.Vertex(i) = ScalePoint(MySPline.Vertex(i), ScaleX, ScaleY)
        Next i

        Exit Function

MyErrorHandler:
        ShowErrorMessage(Err.Description, "Function ScaleSpline", "cGeometry.vb")
        Resume Next
    End Function

    ''' <summary>
    ''' Tests the entity lists in a fixed priority order: points, lines, arcs, ellipses, splines,
    ''' polylines, then text. It returns True on the first hit, filling MySel with the type string
    ''' and list index and ActualPoint with the hit position. Faces and inserts are not tested.
    ''' Entities other than points are hit by intersecting them with a full circle of radius SelRad
    ''' centred on SelPoint.
    ''' </summary>
    Private Function ZZ_OLD_SelectFromPoint(ByRef SelRad As Double, ByRef MyGeo As Geometry, ByRef SelPoint As CadPoint, ByRef MySel As SelSet, ByRef ActualPoint As CadPoint) As Boolean
        On Error GoTo MyErrorHandler

        ' ***************************************************************************************************************
        ' * OBJECTIVE:            Select element from a point
        ' *
        ' * INPUT PARAMETERS:     SelRad        Selection radius
        ' *                       MyGeo         Geometry to search
        ' *                       SelPoint      Selection point
        ' *
        ' * RETURN:               Returns True if an item is selected
        ' *                       MySel         Item selected
        ' *                       ActualPoint   Actual point
        ' ***************************************************************************************************************

        Dim counter As Short, Pc As Short, NumInt As Short, IntLen As CadLine
        Dim i As Short, SelArc As CadArc, NewPt() As cGeometry.CadPoint = Nothing

        ' Let's circle
        SelArc.Angle1 = 0
        SelArc.Angle2 = 360
        SelArc.Center = SelPoint
        SelArc.Radius = SelRad

        ' *****************************************************************************
        ' Check points
        '--------------
        With MyGeo
            Pc = UBound(.Points)
            For counter = 0 To Pc
                ' Points use a distance test that is strictly less than the radius, so a point
                ' exactly SelRad away is not picked. ActualPoint then receives the click position,
                ' not the stored point.
                If PtLen(SelPoint, .Points(counter)) < SelArc.Radius Then

                    ' SELECTED THE ACTUAL POINT FRAME
                    ZZ_OLD_SelectFromPoint = True
                    MySel.Type = "Point"
                    MySel.Index = counter
                    ActualPoint = SelPoint
                    Exit Function
                End If
            Next counter
        End With

        ' *****************************************************************************
        ' Check lines
        '-------------
        With MyGeo
            Pc = UBound(.Lines)
            For counter = 0 To Pc

                ' LineArcIntersect fills NewPt and returns NumInt; the loop below runs from 0 to
                ' NumInt inclusive, reading NewPt at each index.
                NumInt = LineArcIntersect(.Lines(counter), SelArc, NewPt)
                For i = 0 To NumInt

                    ' A candidate counts only when its Layer.Color equals the OLE value of
                    ' Color.Blue, which is set by the intersect helper. The same test is repeated
                    ' for every entity kind below.
                    If NewPt(i).Layer.Color = ColorTranslator.ToOle(Color.Blue) Then
                        ZZ_OLD_SelectFromPoint = True
                        MySel.Type = "Line"
                        MySel.Index = counter
                        ActualPoint = NewPt(i)
                        Exit Function
                    End If
                Next i
            Next counter
        End With

        ' *****************************************************************************
        ' Check arcs
        '------------
        With MyGeo
            Pc = UBound(.Arcs)
            For counter = 0 To Pc
                NumInt = ArcArcIntersect(.Arcs(counter), SelArc, NewPt)
                For i = 0 To NumInt
                    If NewPt(i).Layer.Color = ColorTranslator.ToOle(Color.Blue) Then
                        ZZ_OLD_SelectFromPoint = True
                        MySel.Type = "Arc"
                        MySel.Index = counter
                        ActualPoint = NewPt(i)
                        Exit Function
                    End If
                Next i
            Next counter
        End With

        ' *****************************************************************************
        ' Check ellipses
        '----------------
        With MyGeo
            Pc = UBound(.Ellipses)
            For counter = 0 To Pc
                NumInt = EllipseArcIntersect(.Ellipses(counter), SelArc, NewPt)
                For i = 0 To NumInt
                    If NewPt(i).Layer.Color = ColorTranslator.ToOle(Color.Blue) Then
                        ZZ_OLD_SelectFromPoint = True
                        MySel.Type = "Ellipse"
                        MySel.Index = counter
                        ActualPoint = NewPt(i)
                        Exit Function
                    End If
                Next i
            Next counter
        End With

        ' *****************************************************************************
        ' Check splines
        '---------------
        With MyGeo
            Pc = UBound(.Splines)
            For counter = 0 To Pc
                NumInt = SplineArcIntersect(.Splines(counter), SelArc, NewPt)
                For i = 0 To NumInt
                    If NewPt(i).Layer.Color = ColorTranslator.ToOle(Color.Blue) Then
                        ZZ_OLD_SelectFromPoint = True
                        MySel.Type = "Spline"
                        MySel.Index = counter
                        ActualPoint = NewPt(i)
                        Exit Function
                    End If
                Next i
            Next counter
        End With

        ' *****************************************************************************
        ' Check polylines
        '-----------------
        With MyGeo
            Pc = UBound(.PolyLines)
            For counter = 0 To Pc
                NumInt = PolyLineArcIntersect(.PolyLines(counter), SelArc, NewPt)
                For i = 0 To NumInt
                    If NewPt(i).Layer.Color = ColorTranslator.ToOle(Color.Blue) Then
                        ZZ_OLD_SelectFromPoint = True
                        MySel.Type = "PolyLine"
                        MySel.Index = counter
                        ActualPoint = NewPt(i)
                        Exit Function
                    End If
                Next i
            Next counter
        End With

        ' *****************************************************************************
        ' Check text
        '------------
        With MyGeo
            Pc = UBound(.Text)
            For counter = 0 To Pc
                ' For text the circle radius becomes (Size + 1) * 2, so size 3 gives 8. The new
                ' radius stays in SelArc, which affects nothing else only because text is the last
                ' list tested and each text entry sets its own radius.
                SelArc.Radius = (.Text(counter).Size + 1) * 2

                ' Each text is stood in for by a line that cAngLine builds from the text's angle,
                ' start and length, and that line is intersected with the circle.
                IntLen = cAngLine(.Text(counter).Angle, .Text(counter).Start, .Text(counter).Length, False)
                NumInt = LineArcIntersect(IntLen, SelArc, NewPt)

                For i = 0 To NumInt
                    If NewPt(i).Layer.Color = ColorTranslator.ToOle(Color.Blue) Then
                        ZZ_OLD_SelectFromPoint = True
                        MySel.Type = "Text"
                        MySel.Index = counter
                        ActualPoint = NewPt(i)
                        Exit Function
                    End If
                Next i
            Next counter
        End With

        ' Reached when no list produced a hit; NewPt is released before returning False.
        NewPt = Nothing
        ZZ_OLD_SelectFromPoint = False

        Exit Function

MyErrorHandler:
        ' Pc is set to -1 for every error, so a UBound failure on an empty list leaves the
        ' following loop with no passes. Errors other than 9 are also shown in a message box, and
        ' Application.DoEvents processes pending window messages before execution resumes.
        Pc = -1
        If Err.Number <> 9 Then
            MsgBox(Err.Description)
            Application.DoEvents()
        End If
        Resume Next
    End Function


End Class
