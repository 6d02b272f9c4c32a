Option Strict Off
Option Explicit On

Imports VB = Microsoft.VisualBasic
Imports devDept
Imports devDept.Eyeshot
Imports devDept.Eyeshot.Entities
Imports devDept.Geometry
Imports devDept.Graphics

Partial Friend Class cGeometry

    Private Sub ZZ_OLD_SplinePoints(ByRef MySPline As CadSpline, ByRef sPoints() As CadPoint)
        'Performs the actual spline calculation for points
        'The points contained within sPoints() do NOT include the initial point
        'They DO include the last point of the spline
        'So a line between the Sol point and then sPoints(0) should be drawn for the first segment of the spline

        On Error GoTo ErrHandler
        Dim i As Short
        Dim j As Short
        Dim u As Double
        Dim P1, P2, P3, P4 As CadPoint
        Dim A0 As Double, A1 As Double, A2 As Double, A3 As Double
        Dim B0 As Double, B1 As Double, B2 As Double, B3 As Double
        Dim K As Short
        Dim N As Short

        ' The caller's array is replaced, not appended to.
        sPoints = Nothing
        N = UBound(MySPline.Vertex)
        ' A one-vertex spline returns that vertex alone. This also keeps u = i / N from dividing
        ' by zero.
        If N = 0 Then
            ReDim sPoints(0)
            sPoints(0) = MySPline.Vertex(0)
            Exit Sub
        End If

        P2 = MySPline.Vertex(0)
        ' Running K from -3 to N clamps both ends. For K = -3 and -2 all four control points are
        ' Vertex(0), so every sample there equals Vertex(0). For K = N all four are Vertex(N).
        For K = -3 To N
            If K >= 0 Then
                P2 = MySPline.Vertex(K)
            End If

            If K + 1 <= N And K + 1 >= 0 Then
                P3 = MySPline.Vertex(K + 1)
            Else
                P3 = P2
            End If

            If K + 2 <= N And K + 1 >= 0 Then
                P1 = MySPline.Vertex(K + 2)
            Else
                P1 = P3
            End If

            If K + 3 <= N And K + 1 >= 0 Then
                P4 = MySPline.Vertex(K + 3)
            Else
                P4 = P1
            End If

            ' P2, P3, P1, P4 are four consecutive control points in that order. These are the
            ' uniform cubic B-spline coefficients for one segment, evaluated for u from 0 to 1.
            A0 = (P2.X + 4.0# * P3.X + P1.X) / 6.0#
            B0 = (P2.Y + 4.0# * P3.Y + P1.Y) / 6.0#
            A1 = (P1.X - P2.X) / 2.0#
            B1 = (P1.Y - P2.Y) / 2.0#
            A2 = (P2.X - 2.0# * P3.X + P1.X) / 2.0#
            B2 = (P2.Y - 2.0# * P3.Y + P1.Y) / 2.0#
            A3 = (-P2.X + 3.0# * (P3.X - P1.X) + P4.X) / 6.0#
            B3 = (-P2.Y + 3.0# * (P3.Y - P1.Y) + P4.Y) / 6.0#

            ' Each of the N + 4 segments is sampled N + 1 times. For example, N = 3 gives 7
            ' segments of 4 samples, which is 28 samples before duplicates are dropped. j is a
            ' Short, so the kept points must stay under 32768.
            For i = 0 To N
                ReDim Preserve sPoints(j)
                u = i / N
                sPoints(j).X = ((A3 * u + A2) * u + A1) * u + A0
                sPoints(j).Y = ((B3 * u + B2) * u + B1) * u + B0
                ' j only advances when X or Y differs from the previous kept point. Otherwise
                ' the next sample reuses the same slot.
                If j = 0 Then j = j + 1 Else If sPoints(j).X <> sPoints(j - 1).X Or sPoints(j).Y <> sPoints(j - 1).Y Then j = j + 1
            Next i
        Next K
        ' The last ReDim may have left an unaccepted sample at the end. Trimming to j - 1 drops
        ' it, and the end is then set exactly on Vertex(N).
        ReDim Preserve sPoints(j - 1)
        sPoints(j - 1) = MySPline.Vertex(N)

        Exit Sub

ErrHandler:
        ShowErrorMessage(Err.Description, "Sub ZZ_OLD_SplinePoints", "cGeometry.vb")
        Resume Next

    End Sub

    Private Function kVal(ByRef Data() As KeySet, ByRef Key As String) As Object

        'Returns a Value from a dynamic array of variabletype KeySet()
        'Given a specific Key
        'Returns 0 if Key not found

        On Error GoTo ErrHandler

        Dim i As Short
        For i = 0 To UBound(Data)
            ' The first matching key wins.
            If Data(i).Key = Key Then
                kVal = Data(i).Value
                Exit Function
            End If
        Next
        ' A stored 0 cannot be told apart from a missing key.
        kVal = CType(0, Object)

        Exit Function

ErrHandler:
        ShowErrorMessage(Err.Description, "Function kVal", "cGeometry.vb")
        Resume Next
    End Function
    Private Function PtLine(ByRef PtA As CadPoint, ByRef PtB As CadPoint) As CadLine

        On Error GoTo ErrHandler

        PtLine.P1 = PtA 'Remember - Structure copies not by reference
        PtLine.P2 = PtB

        Exit Function

ErrHandler:
        ShowErrorMessage(Err.Description, "Function PtLine", "cGeometry.vb")
        Resume Next

    End Function
    Private Function RotateInsert(ByRef MyInsert As CadInsert, ByRef Pivot As CadPoint, ByRef Angle As Double) As CadInsert

        'Rotate an insert about a point.  Angle is assumed to be in degrees

        On Error GoTo ErrHandler

        RotateInsert = MyInsert                         'Structure copy, not by reference
        ' The insert's own angle and its base turn by the same Angle, so orientation and position
        ' stay consistent.
        RotateInsert.Angle = MyInsert.Angle + Angle     'Rotate the angle
        RotateInsert.Base = RotatePoint(MyInsert.Base, Pivot, Angle)

        Exit Function

ErrHandler:
        ShowErrorMessage(Err.Description, "Function RotateInsert", "cGeometry.vb")
        Resume Next

    End Function
    Private Function ScaleInsert(ByRef MyInsert As CadInsert, ByRef ScaleX As Double, ByRef ScaleY As Double) As CadInsert

        On Error GoTo ErrHandler

        ScaleInsert = MyInsert 'Copy structure (not by reference)

        'Assume that nothing will change to the Angle property
        'Scale the insert
        ScaleInsert.ScaleX = MyInsert.ScaleX * ScaleX
        ' Factors multiply the existing scale, so scaling by 2 and then 3 leaves 6.
        ScaleInsert.ScaleY = MyInsert.ScaleY * ScaleY

        'Now scale the insertion base around the centroid
        ScaleInsert.Base = ScalePoint(MyInsert.Base, ScaleX, ScaleY)

        Exit Function

ErrHandler:
        ShowErrorMessage(Err.Description, "Function ScaleInsert", "cGeometry.vb")
        Resume Next

    End Function

    Private Function SearchSection(ByRef sArray() As String, ByRef Start As Integer, ByRef Value As String) As Integer

        'Searches the array from 'Start', looking for a match with 'Value'
        On Error GoTo ErrHandler

        Dim i As Integer

        For i = Start To UBound(sArray)
            If sArray(i) = Value Then
                SearchSection = i
                Exit Function
            End If
        Next

        ' This is also returned when Start is past the end of the array.
        SearchSection = -1

        Exit Function

ErrHandler:
        ShowErrorMessage(Err.Description, "Function SearchSection", "cGeometry.vb")
        Resume Next

    End Function
    Private Function FindStart(ByRef sArray() As String, ByRef Start As Integer, ByRef Version As String) As Object

        On Error GoTo ErrHandler

        Dim i As Integer

        Select Case Version
            Case "AC1012", "AC1013", "AC1014"
                'DXF Release 13, 14
                i = SearchSection(sArray, Start, "100") + 1 'Find the next 100 hex code
                i = SearchSection(sArray, i, "100") + 2
                FindStart = i
                Exit Function
        End Select

        ' The result is the index of the first group code 10 line, not its value, or -1 if there
        ' is none. It is returned as a boxed Integer.
        For i = Start To UBound(sArray)
            If sArray(i) = "10" Then
                FindStart = i
                Exit Function
            End If
        Next

        FindStart = -1

        Exit Function

ErrHandler:
        ShowErrorMessage(Err.Description, "Function FindStart", "cGeometry.vb")
        Resume Next

    End Function
    Private Function IsDXFCommand(ByRef InText As String) As Object

        On Error GoTo ErrHandler

        ' The match ignores case. The result is a boxed Boolean.
        Select Case UCase(InText)
            Case "POINT", "LINE", "VERTEX", "POLYLINE", "CIRCLE", "ARC", "ELLIPSE", "TEXT", "INSERT", "DIMENSION", "SPLINE", "MTEXT"
                IsDXFCommand = CType(True, Object)
            Case Else
                IsDXFCommand = CType(False, Object)
        End Select

        Exit Function

ErrHandler:
        ShowErrorMessage(Err.Description, "Function IsDXFCommand", "cGeometry.vb")
        Resume Next

    End Function
    Private Function GetSection(ByRef FileNum As Short, ByRef Start As String, ByRef Finish As String, ByRef EndString As String, ByRef sArray() As String) As Boolean

        'Pulls a section from a file - ignores blank lines
        'Saves all the lines between Start and Finish into sArray
        'Terminates if EndString is found - returns false 

        On Error GoTo ErrHandler

        Dim i As Integer
        Dim ThisLine As String

        ReDim sArray(0)

        ThisLine = ""
        'Find the starting point
        Do While ThisLine <> Start And Not EOF(FileNum)
            ThisLine = LineInput(FileNum)
            ' Lines are trimmed and upper-cased, so Start, Finish and EndString only match when
            ' given in upper case.
            ThisLine = UCase(Trim(ThisLine))

            ' EndString is only checked while looking for Start. Once Start is found, reading goes
            ' on until Finish.
            If ThisLine = EndString Then
                GetSection = False
                Exit Function
            End If
        Loop

        Do While ThisLine <> Finish And Not EOF(FileNum)
            ThisLine = LineInput(FileNum)
            ThisLine = UCase(Trim(ThisLine))
            ' Neither Start nor Finish is stored. A section with no lines still returns one
            ' element, so UBound 0 does not tell an empty section from a one-line one.
            If ThisLine <> Finish Then 'Don't store Finish as part of the array
                'Add the value to the string array
                ReDim Preserve sArray(i)
                sArray(i) = ThisLine
                i = i + 1
            End If
        Loop

        GetSection = (ThisLine = Finish)

        Exit Function

ErrHandler:
        ShowErrorMessage(Err.Description, "Function GetSection", "cGeometry.vb")
        Resume Next

    End Function

    Private Sub FindCommand(ByRef FileNum As Short, ByRef Command As String)

        'Go to the specified command in the DXF file 
        'Typically used to move quickly to the entity we want

        On Error GoTo ErrHandler

        Dim ThisLine As String

        ThisLine = ""
        ' Case and surrounding spaces are ignored. The file is left positioned on the line after
        ' the match.
        Do While UCase(Trim(ThisLine)) <> UCase(Command) And Not EOF(FileNum)
            ThisLine = LineInput(FileNum)
        Loop

        Exit Sub

ErrHandler:
        ShowErrorMessage(Err.Description, "Sub FindCommand", "cGeometry.vb")
        Resume Next

    End Sub

    Private Sub SelectAllGeo(ByRef MySel() As SelSet, ByRef MyGeo As Geometry)

        'Selects the entire geometry object.
        'Ignores SelectionSet.Regions

        On Error GoTo ErrHandler

        Dim i As Short, N As Short, Last As Short

        ' The result holds only this geometry, ordered Points, Lines, Arcs, Ellipses, Splines,
        ' PolyLines, Text, Inserts. Index is the position within that shape's own array. If every
        ' array is empty, MySel stays Nothing.
        MySel = Nothing

        Last = UBound(MyGeo.Points)
        For i = 0 To Last
            ReDim Preserve MySel(N)
            MySel(N).Type = "Point"
            MySel(N).Index = i
            N = N + 1
        Next

        Last = UBound(MyGeo.Lines)
        For i = 0 To Last
            ReDim Preserve MySel(N)
            MySel(N).Type = "Line"
            MySel(N).Index = i
            N = N + 1
        Next

        Last = UBound(MyGeo.Arcs)
        For i = 0 To Last
            ReDim Preserve MySel(N)
            MySel(N).Type = "Arc"
            MySel(N).Index = i
            N = N + 1
        Next

        Last = UBound(MyGeo.Ellipses)
        For i = 0 To Last
            ReDim Preserve MySel(N)
            MySel(N).Type = "Ellipse"
            MySel(N).Index = i
            N = N + 1
        Next

        Last = UBound(MyGeo.Splines)
        For i = 0 To Last
            ReDim Preserve MySel(N)
            MySel(N).Type = "Spline"
            MySel(N).Index = i
            N = N + 1
        Next

        Last = UBound(MyGeo.PolyLines)
        For i = 0 To Last
            ReDim Preserve MySel(N)
            MySel(N).Type = "PolyLine"
            MySel(N).Index = i
            N = N + 1
        Next

        Last = UBound(MyGeo.Text)
        For i = 0 To Last
            ReDim Preserve MySel(N)
            MySel(N).Type = "Text"
            MySel(N).Index = i
            N = N + 1
        Next

        Last = UBound(MyGeo.Inserts)
        For i = 0 To Last
            ReDim Preserve MySel(N)
            MySel(N).Type = "Insert"
            MySel(N).Index = i
            N = N + 1
        Next

        Exit Sub
ErrHandler:
        ' UBound on an empty shape array raises an error. Resume Next then continues at the For
        ' with Last = -1, so that shape type is skipped.
        Last = -1

        Resume Next
    End Sub
    Private Sub AddPoints(ByRef Source() As CadPoint, ByRef Dest() As CadPoint)

        'Adds Source() to the end of Dest()

        On Error GoTo ErrHandler

        Dim i As Short, N As Short, Last As Short

        N = UBound(Source)
        Last = N
        N = UBound(Dest)
        N = N + 1
        For i = 0 To Last
            ReDim Preserve Dest(N)
            Dest(N) = Source(i)
            N = N + 1
        Next

        Exit Sub

ErrHandler:
        ' If Source is empty, UBound raises and Last becomes -1, so nothing is appended. If Dest
        ' is empty, N becomes -1 and then 0, so copying starts at index 0. For example, Dest with
        ' 3 items plus Source with 2 gives Dest(0 To 4).
        N = -1

        Resume Next
    End Sub
    Private Sub AddInserts(ByRef Source() As CadInsert, ByRef Dest() As CadInsert)

        'Adds Source() to the end of Dest()

        On Error GoTo ErrHandler

        Dim i As Short, N As Short, Last As Short

        N = UBound(Source)
        Last = N
        N = UBound(Dest)
        N = N + 1
        For i = 0 To Last
            ReDim Preserve Dest(N)
            Dest(N) = Source(i)
            N = N + 1
        Next

        Exit Sub

ErrHandler:
        ' Empty Source or Dest is handled the same way as in AddPoints.
        N = -1

        Resume Next
    End Sub
    Private Sub AddFaces(ByRef Source() As CadFace, ByRef Dest() As CadFace)

        'Adds Source() to the end of Dest()

        On Error GoTo ErrHandler

        Dim i As Short, N As Short, Last As Short

        N = UBound(Source)
        Last = N
        N = UBound(Dest)
        N = N + 1
        For i = 0 To Last
            ReDim Preserve Dest(N)
            Dest(N) = Source(i)
            N = N + 1
        Next

        Exit Sub

ErrHandler:
        ' Empty Source or Dest is handled the same way as in AddPoints.
        N = -1

        Resume Next
    End Sub
    Private Sub AddArcs(ByRef Source() As CadArc, ByRef Dest() As CadArc)

        'Adds Source() to the end of Dest()

        On Error GoTo ErrHandler

        Dim i As Short, N As Short, Last As Short

        N = UBound(Source)
        Last = N
        N = UBound(Dest)
        N = N + 1
        For i = 0 To Last
            ReDim Preserve Dest(N)
            Dest(N) = Source(i)
            N = N + 1
        Next

        Exit Sub

ErrHandler:
        ' Empty Source or Dest is handled the same way as in AddPoints.
        N = -1

        Resume Next
    End Sub
    Private Sub AddSelection(ByRef Source() As SelSet, ByRef Dest() As SelSet)

        'Adds Source() to the end of Dest()

        On Error GoTo ErrHandler

        Dim i As Short, j As Short, N As Short, Last As Short

        N = UBound(Source)
        Last = N
        N = UBound(Dest)
        N = N + 1
        For i = 0 To Last
            ReDim Preserve Dest(N)
            Dest(N) = Source(i)
            N = N + 1
        Next

        'Prevent duplicate selections, without disturbing selection order
        N = UBound(Dest)
        For i = 0 To N - 1
            For j = i + 1 To N
                ' The first occurrence is kept and later ones are marked BLANK, so length and
                ' order do not change. Duplicates already present in Dest before the append are
                ' marked too.
                If Dest(i).Type = Dest(j).Type And Dest(i).Index = Dest(j).Index Then Dest(j).Type = "BLANK"
            Next
        Next

        Exit Sub

ErrHandler:
        ' Empty Source or Dest is handled the same way as in AddPoints.
        N = -1

        Resume Next
    End Sub

    Private Sub AddLines(ByRef Source() As CadLine, ByRef Dest() As CadLine)

        'Adds Source() to the end of Dest()

        On Error GoTo ErrHandler

        Dim i As Short, N As Short, Last As Short

        N = UBound(Source)
        Last = N
        N = UBound(Dest)
        N = N + 1
        For i = 0 To Last
            ReDim Preserve Dest(N)
            Dest(N) = Source(i)
            N = N + 1
        Next

        Exit Sub

ErrHandler:
        N = -1

        Resume Next
    End Sub
    Private Sub AddEllipses(ByRef Source() As CadEllipse, ByRef Dest() As CadEllipse)

        'Adds Source() to the end of Dest()

        On Error GoTo ErrHandler

        Dim i As Short, N As Short, Last As Short

        N = UBound(Source)
        Last = N
        N = UBound(Dest)
        N = N + 1
        For i = 0 To Last
            ReDim Preserve Dest(N)
            Dest(N) = Source(i)
            N = N + 1
        Next

        Exit Sub

ErrHandler:
        N = -1

        Resume Next
    End Sub
    Private Sub AddSplines(ByRef Source() As CadSpline, ByRef Dest() As CadSpline)

        'Adds Source() to the end of Dest()

        On Error GoTo ErrHandler

        Dim i As Short, N As Short, Last As Short

        N = UBound(Source)
        Last = N
        N = UBound(Dest)
        N = N + 1
        For i = 0 To Last
            ReDim Preserve Dest(N)
            Dest(N) = Source(i)
            N = N + 1
        Next

        Exit Sub

ErrHandler:
        N = -1

        Resume Next
    End Sub
    Private Sub AddPolyLines(ByRef Source() As CadPolyLine, ByRef Dest() As CadPolyLine)

        'Adds Source() to the end of Dest()

        On Error GoTo ErrHandler

        Dim i As Short, N As Short, Last As Short

        N = UBound(Source)
        Last = N
        N = UBound(Dest)
        N = N + 1
        For i = 0 To Last
            ReDim Preserve Dest(N)
            Dest(N) = Source(i)
            N = N + 1
        Next

        Exit Sub

ErrHandler:
        N = -1

        Resume Next
    End Sub
    Private Sub AddText(ByRef Source() As CadText, ByRef Dest() As CadText)

        'Adds Source() to the end of Dest()

        On Error GoTo ErrHandler

        Dim i As Short, N As Short, Last As Short

        N = UBound(Source)
        Last = N
        N = UBound(Dest)
        N = N + 1
        For i = 0 To Last
            ReDim Preserve Dest(N)
            Dest(N) = Source(i)
            N = N + 1
        Next

        Exit Sub

ErrHandler:
        N = -1

        Resume Next
    End Sub

End Class
