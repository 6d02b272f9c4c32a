' Turns two closed outlines in the drawing into a two-axis G-code program of linear X moves and
' rotary A moves, written to a text file. CreateGCode selects the curve entities and reads them as
' shapes through GetSelectedShapes into the class arrays MyShapePoints, MyEntN and MyParent. It
' then picks a center point, shifts the whole drawing so that point becomes the origin, and reads
' the shapes again. For each approach round it offsets the cut outline through KERF and casts a
' ray from the origin at every angle step. Each hit distance becomes an X position, and
' PointInLinearPath first checks that the origin lies inside the outline.
Option Strict Off
Option Explicit On

Imports devDept.Eyeshot
Imports devDept.Eyeshot.Entities
Imports devDept.Geometry

Namespace DraftingViewportLayoutNameSpace
Partial Friend Class DraftingViewportLayout
    Inherits ViewportLayout


    ''' <summary>
    ''' Returns True once the whole file is written. On failure it returns False and sets sError to
    ''' a Greek or English message, chosen by g_Language. APPROACH_STEP is read from index 1 to
    ''' APPROACH_Rounds, so it needs at least that upper bound. The drawing is left changed in both
    ''' cases: entities are moved and deleted.
    ''' </summary>
    Public Function CreateGCode(ByVal AngleStep As Double, ByVal APPROACH_Rounds As Integer, ByVal APPROACH_STEP() As Double, _
                                ByVal XAxisDiameter As Double, ByVal XtoAAxisDistance As Double, _
                                ByVal bContinueAngle As Boolean, ByVal sGcodeFile As String, ByRef sError As String) As Boolean

        Dim ApproachStart As Double = 0.0
        Dim VerticesXCentered() As Double = Nothing
        Dim VerticesYCentered() As Double = Nothing
        Dim VerticesZCentered() As Double = Nothing
        Dim MySig As Boolean
        Dim PolarX As Double
        Dim PolarY As Double
        Dim A1 As Double
        Dim B1 As Double
        Dim C1 As Double
        Dim LinePnt1 As Point3D
        Dim LinePnt2 As Point3D
        Dim p1 As Double
        Dim p2 As Double
        Dim PX1 As Double
        Dim PY1 As Double
        Dim MyDIst As Double
        Dim GCodeFileNumber As Integer
        Dim RoundNumber As Integer
        Dim RegenMode As Short
        Dim bRegen As Boolean = False
        Dim MyXAxisX As Double
        Dim MyMaxY As Double
        Dim MyMinY As Double
        Dim MyCenterX As Double
        Dim MyCenterY As Double
        Dim MyBorderMinX As Double
        Dim MyBorderMinY As Double
        Dim MyBorderMaxX As Double
        Dim MyBorderMaxY As Double
        ' Set to True only here and cleared on first use, so only the first move of the whole
        ' program is a rapid G00. The first moves of later rounds and shapes are written as G01.
        Dim bCondinueOneRound As Boolean = True
        Dim MyApproachY As Double
        Dim sGcode As String = ""
        Dim MyCheckPath As New LinearPath(New Point3D() {})
        Dim MyApproachPath As New LinearPath(New Point3D() {})
        Dim MyGCodePath As New LinearPath(New Point3D() {})
        ' Any runtime error jumps to ErrL, which copies the error text to sError and closes the
        ' file if it is open.
        On Error GoTo ErrL

        ClearAll()

        Dim i As Integer
        Dim k As Integer
        Dim MySum As Double
        Dim MyApproachPos() As Double
        ' Slots 0 to APPROACH_Rounds. Slot 0 is never assigned and stays 0.0, so the last round
        ' cuts with no extra offset.
        ReDim MyApproachPos(APPROACH_Rounds)
        For i = 1 To APPROACH_Rounds
            MySum += APPROACH_STEP(i)
        Next i
        ' The combined approach must fit in the gap between the rotary axis and the edge of the
        ' X-axis tool. For example, a distance of 100 and a diameter of 10 allow a sum of up to
        ' 95.
        If MySum > XtoAAxisDistance - XAxisDiameter / 2 Then
            If g_Language = "GRE" Then
                sError = "Λάθος προσέγγισης"
            Else
                sError = "Too many approach rounds or big approach steps"
            End If
            Return False
        End If
        Dim MySum2 As Integer = 0
        MyApproachPos(APPROACH_Rounds) = MySum
        ' Fills the slots from the top down, subtracting step 1 first. With steps 0.5, 0.3, 0.2
        ' the sum is 1.0, and slots 3, 2, 1, 0 become 1.0, 0.5, 0.2, 0. The gaps between rounds
        ' are therefore step 1, then step 2, then step 3.
        For i = APPROACH_Rounds - 1 To 1 Step -1
            MySum2 = MySum2 + 1
            MyApproachPos(i) = MyApproachPos(i + 1) - APPROACH_STEP(MySum2)
        Next i
        ' This check runs after the approach check. A zero AngleStep would otherwise make the
        ' angle loop run forever.
        If XAxisDiameter = 0 Or XtoAAxisDistance = 0 Or AngleStep = 0 Then
            If g_Language = "GRE" Then
                sError = "Λάθος παραμέτροι"
            Else
                sError = "Parameters error"
            End If
            Return False
        End If
        Dim NuOfEnt As Integer = Entities.Count
        ' Only circles, arcs, linear paths and lines are selected, because GetSelectedShapes works
        ' on the current selection.
        For Each En As Entity In Entities
            If TypeOf En Is Circle Then
                En.Selected = True
            ElseIf TypeOf En Is Arc Then
                En.Selected = True
            ElseIf TypeOf En Is LinearPath Then
                En.Selected = True
            ElseIf TypeOf En Is Line Then
                En.Selected = True
            End If
        Next
        Dim IntersectionLine1() As Double = Nothing
        Dim IntersectionLine2() As Double = Nothing
        Dim IntersectionLine3() As Double = Nothing
        Dim AppX() As Double = Nothing
        Dim AppY() As Double = Nothing
        Dim AppZ() As Double = Nothing
        Dim bMyLineIsClosed As Boolean = False
        Dim MyEntIndexes() As Integer
        Dim MyPnts2D As New List(Of Point3D)
        Dim MyPnts3D As New List(Of Point3D)
        ' Clears class state left from an earlier run before shapes are read again into the class
        ' arrays.
        ItemsToDelete = Nothing
        OldExtrudeSurfDist = 0.0
        ExtrudeSurfDist = 0.0
        ClearPoints()
        Points2D.Clear()
        ReDim MyShapePoints(0)
        ReDim MyEntN(0)
        ReDim MyParent(0)
        ' The returned arrays are read from index 1 upward, and slot 0 is never used. MyParent
        ' supplies the flags that decide which shape is cut.
        Dim MyTotalShapes As Integer = GetSelectedShapes(MyShapePoints, MyEntN, MyParent)
        MyXAxisX = XAxisDiameter / 2
        '****************************Vertices Orientation********************************************
        If MyTotalShapes > 0 Then
            ' Any count other than exactly two is rejected, including a single shape.
            If MyTotalShapes <> 2 Then
                If g_Language = "GRE" Then
                    sError = "Σφάλμα: Δεν έχει δύο σχήματα"
                Else
                    sError = "It contains more than two shapes"
                End If
                If GCodeFileNumber <> 0 Then
                    FileClose(GCodeFileNumber)
                    GCodeFileNumber = 0
                End If
                Return False
            Else
                ' A copy, so the flags can be changed here without changing MyParent. Later, only
                ' shapes whose flag is 0 produce tool moves; every other shape is just kept for
                ' display.
                Dim MyCopy() As Integer = MyParent.Clone
                Dim t As Integer
                Dim AreaTemp() As Double
                Dim CenterXTemp() As Double
                Dim CenterYTemp() As Double
                ReDim AreaTemp(UBound(MyShapePoints))
                ReDim CenterXTemp(UBound(MyShapePoints))
                ReDim CenterYTemp(UBound(MyShapePoints))
                ' Computes the area and center of each closed shape. It stops at the first one
                ' flagged 1 and uses its center.
                For t = 1 To UBound(MyShapePoints)
                    MyEntIndexes = MyEntN(t)
                    MyPnts2D = MyShapePoints(t)
                    bMyLineIsClosed = IsClosed(MyPnts2D)
                    If bMyLineIsClosed And MyPnts2D.Count > 0 Then
                        ReDim VerticesXCentered(MyPnts2D.Count)
                        ReDim VerticesYCentered(MyPnts2D.Count)
                        For k = 1 To MyPnts2D.Count
                            VerticesXCentered(k) = MyPnts2D(k - 1).X
                            VerticesYCentered(k) = MyPnts2D(k - 1).Y
                        Next k
                        ' The vertex arrays are 1-based with slot 0 left empty, matching the
                        ' layout the oMath routines are called with throughout this file.
                        oMath.VerticesArea(VerticesXCentered, VerticesYCentered, AreaTemp(t))
                        oMath.VerticesCenter(VerticesXCentered, VerticesYCentered, CenterXTemp(t), CenterYTemp(t))
                        If MyCopy(t) = 1 Then
                            MyCenterX = CenterXTemp(t)
                            MyCenterY = CenterYTemp(t)
                            MySig = True
                            Exit For
                        End If
                    End If
                Next t
                ' When no shape is flagged 1, the smaller of the two shapes gives the center.
                ' Equal areas, or shapes that are not closed and so have zero area, leave MySig
                ' False and end with "No center found".
                If Not MySig Then
                    If UBound(MyShapePoints) = 2 Then
                        If AreaTemp(2) < AreaTemp(1) Then
                            MyCenterX = CenterXTemp(2)
                            MyCenterY = CenterYTemp(2)
                            MyCopy(2) = 1
                            MySig = True
                        ElseIf AreaTemp(2) > AreaTemp(1) Then
                            MyCenterX = CenterXTemp(1)
                            MyCenterY = CenterYTemp(1)
                            ' Flags shape 1 as 2, so it is treated as non-cut and shape 2 is cut,
                            ' if its inherited flag is 0.
                            MyCopy(1) = 2
                            MySig = True
                        End If
                    End If
                    If Not MySig Then
                        If g_Language = "GRE" Then
                            sError = "Σφάλμα: Δεν βρέθηκε κέντρο"
                        Else
                            sError = "No center found"
                        End If
                        If GCodeFileNumber <> 0 Then
                            FileClose(GCodeFileNumber)
                            GCodeFileNumber = 0
                        End If
                        Return False
                    End If
                End If
                '***Translate To Center
                ClearAllSelection()
                Dim trans As New Transformation
                ' Moves every entity by minus the center, so all later geometry is measured from
                ' the origin, which acts as the rotary axis.
                trans.Translation(-MyCenterX, -MyCenterY, 0.0)
                For Each en As Entity In Entities
                    en.TransformBy(trans)
                Next
                Invalidate()
                Entities.Regen(Nothing)
                ' The drawing is now centered, so the later subtractions of MyCenterX and
                ' MyCenterY change nothing.
                MyCenterX = 0
                MyCenterY = 0
                For Each En As Entity In Entities
                    If TypeOf En Is Circle Then
                        En.Selected = True
                    ElseIf TypeOf En Is Arc Then
                        En.Selected = True
                    ElseIf TypeOf En Is LinearPath Then
                        En.Selected = True
                    ElseIf TypeOf En Is Line Then
                        En.Selected = True
                    End If
                Next
                ' Reads the shapes again in the shifted coordinates. The MyCopy flags computed
                ' earlier are reused against this new list by index.
                MyTotalShapes = GetSelectedShapes(MyShapePoints, MyEntN, MyParent)
                Entities.ClearSelection()
                Dim MyLine As Line = Nothing
                Dim MyLine2 As Line = Nothing
                ' Two temporary axis lines make ZoomFit frame the area out to 1.5 ×
                ' XtoAAxisDistance along X. They are deleted right after the zoom.
                MyLine = New Line(New Point3D(0, 0, 0), New Point3D(1.5 * XtoAAxisDistance, 0, 0))
                Entities.Add(MyLine, System.Drawing.Color.Black)
                MyLine2 = New Line(New Point3D(XtoAAxisDistance, -XtoAAxisDistance * 0.75, 0), New Point3D(XtoAAxisDistance, XtoAAxisDistance * 0.75, 0))
                Entities.Add(MyLine2, System.Drawing.Color.Black)
                ZoomFit()
                MyLine.Selected = True
                MyLine2.Selected = True
                DeleteSelectedEntities()
                ' Backup of the shape list. Each round starts from a fresh copy of it.
                Dim MyShapePointsbAck() As Object = MyShapePoints.Clone
                GCodeFileNumber = FreeFile()
                FileOpen(GCodeFileNumber, sGcodeFile, OpenMode.Output)
                ' G90 sets absolute positioning and G21 sets millimetre units, so every X and A
                ' value that follows is absolute.
                PrintLine(GCodeFileNumber, "G90")
                PrintLine(GCodeFileNumber, "G21")
                ' Runs APPROACH_Rounds + 1 rounds, from the largest offset down to none.
                ' RoundNumber counts 1, 2, … and is used for the continuous A angle.
                For j As Integer = APPROACH_Rounds + 1 To 1 Step -1
                    RoundNumber = RoundNumber + 1
                    MyShapePoints = MyShapePointsbAck.Clone
                    For t = 1 To UBound(MyShapePoints)
                        MyEntIndexes = MyEntN(t)
                        MyPnts2D = MyShapePoints(t)
                        bMyLineIsClosed = IsClosed(MyPnts2D)
                        If bMyLineIsClosed And MyPnts2D.Count > 0 Then
                            If MyCopy(t) = 0 Then
                                ReDim VerticesXCentered(MyPnts2D.Count)
                                ReDim VerticesYCentered(MyPnts2D.Count)
                                ' Only resized, so every Z is 0.0 unless KERF supplies values.
                                ReDim VerticesZCentered(MyPnts2D.Count)
                                For k = 1 To MyPnts2D.Count
                                    VerticesXCentered(k) = MyPnts2D(k - 1).X
                                    VerticesYCentered(k) = MyPnts2D(k - 1).Y
                                Next k
                                ' Unoffset outline kept for the final display. It is rebuilt every
                                ' round, so the last round's copy remains.
                                MyGCodePath = New LinearPath(New Point3D() {})
                                ReDim MyGCodePath.Vertices(MyPnts2D.Count - 1)
                                For k = 1 To MyPnts2D.Count
                                    MyGCodePath.Vertices(k - 1) = New Point3D(VerticesXCentered(k), VerticesYCentered(k), VerticesZCentered(k))
                                Next k
                                Dim OutX() As Double = Nothing
                                Dim OutY() As Double = Nothing
                                Dim OutZ() As Double = Nothing
                                Dim KerfOnly As Short = 2
                                ' The offset is the tool radius plus this round's approach. With
                                ' radius 5 and slots 1.0, 0.5, 0.2, 0, the rounds use 6.0, 5.5,
                                ' 5.2, then 5.0.
                                Dim KerfLevel As Double = MyXAxisX + MyApproachPos(j - 1)
                                ' On success the offset points replace the vertex arrays used for
                                ' the bounding box and the ray tests. On failure the unoffset
                                ' outline is used instead.
                                If KERF(KerfOnly, KerfLevel, VerticesXCentered, VerticesYCentered, VerticesZCentered, OutX, OutY, OutZ) Then
                                    MyPnts3D.Clear()
                                    For k = 1 To UBound(OutX)
                                        MyPnts3D.Add(New Point3D(OutX(k), OutY(k), OutZ(k)))
                                    Next k
                                    VerticesXCentered = OutX
                                    VerticesYCentered = OutY
                                    VerticesZCentered = OutZ
                                Else
                                    MyPnts3D = New List(Of Point3D)(MyPnts2D)
                                End If
                                oMath.VerticesBorder(VerticesXCentered, VerticesYCentered, MyBorderMinX, MyBorderMinY, MyBorderMaxX, MyBorderMaxY)
                                MyBorderMinX -= MyCenterX
                                MyBorderMinY -= MyCenterY
                                MyBorderMaxX -= MyCenterX
                                MyBorderMaxY -= MyCenterY
                                Dim TestPnts() As Point3D = Nothing
                                Dim bIsTestPath As Boolean
                                Dim TestPath As New LinearPath(New Point3D() {})
                                ReDim TestPnts(MyPnts3D.Count - 1)
                                For k = 1 To MyPnts3D.Count
                                    TestPnts(k - 1) = New Point3D(MyPnts3D(k - 1).X - MyCenterX, MyPnts3D(k - 1).Y - MyCenterY, MyPnts3D(k - 1).Z)
                                Next k
                                MyCheckPath.Vertices = TestPnts
                                ' The rays start at the origin, so the origin must lie inside the
                                ' outline. Otherwise a ray might miss it or hit it on the wrong
                                ' side.
                                If PointInLinearPath(MyCheckPath, 0, 0, bIsTestPath, bMyLineIsClosed) Then
                                    Dim MyMaxAngle As Double = 180
                                    Dim MyStep As Double = AngleStep
                                    ' Steps from 0 up to and including 360 when the step divides
                                    ' evenly. With a step of 90 the angles are 0, 90, 180, 270,
                                    ' 360. The 360 pass is skipped by the check further down, and
                                    ' the closing move after the loop takes its place.
                                    For MyAngle As Double = 0 To 360 Step MyStep
                                        ' Each ray runs from the origin at 180 degrees plus the
                                        ' current angle. Its length is the sum of the X and Y
                                        ' extents of the outline's bounding box.
                                        oMath.PolarPoint(0, 0, Math.Abs(MyBorderMaxX - MyBorderMinX) + Math.Abs(MyBorderMaxY - MyBorderMinY), MyMaxAngle + MyAngle, PolarX, PolarY)
                                        ' A1·x + B1·y + C1 is the line through the origin and the
                                        ' far ray point. Its sign tells which side of the ray an
                                        ' outline vertex lies on.
                                        oMath.LineEquation(0, 0, PolarX, PolarY, A1, B1, C1)
                                        MyDIst = 0
                                        ' Walks the outline edges and wraps the last vertex back
                                        ' to the first. The first edge that meets the ray, in
                                        ' vertex order, gives the distance.
                                        For iVert As Integer = 1 To MyCheckPath.Vertices.Count
                                            LinePnt1 = New Point3D(MyCheckPath.Vertices(iVert - 1).X, MyCheckPath.Vertices(iVert - 1).Y, ApproachStart)
                                            If iVert = MyCheckPath.Vertices.Count Then
                                                LinePnt2 = New Point3D(MyCheckPath.Vertices(0).X, MyCheckPath.Vertices(0).Y, ApproachStart)
                                            Else
                                                LinePnt2 = New Point3D(MyCheckPath.Vertices(iVert).X, MyCheckPath.Vertices(iVert).Y, ApproachStart)
                                            End If
                                            p1 = A1 * LinePnt1.X + B1 * LinePnt1.Y + C1
                                            p2 = A1 * LinePnt2.X + B1 * LinePnt2.Y + C1
                                            ' A vertex lying on the ray's line counts only if its
                                            ' dot product with the ray direction is positive. This
                                            ' rejects the opposite half of the line.
                                            If oMath.FnZero(p1) = 1 AndAlso LinePnt1.X * PolarX + LinePnt1.Y * PolarY > 0 Then
                                                PX1 = LinePnt1.X
                                                PY1 = LinePnt1.Y
                                                oMath.Distance(0, 0, PX1, PY1, MyDIst)
                                                If bRegen Then
                                                    Entities.Add(New Line(New Point3D(MyCenterX, MyCenterY, 0), New Point3D(MyCenterX + PX1, MyCenterY + PY1, 0)))
                                                End If
                                                Exit For
                                            ElseIf oMath.FnZero(p2) = 1 AndAlso LinePnt2.X * PolarX + LinePnt2.Y * PolarY > 0 Then
                                                PX1 = LinePnt2.X
                                                PY1 = LinePnt2.Y
                                                oMath.Distance(0, 0, PX1, PY1, MyDIst)
                                                If bRegen Then
                                                    Entities.Add(New Line(New Point3D(MyCenterX, MyCenterY, 0), New Point3D(MyCenterX + PX1, MyCenterY + PY1, 0)))
                                                End If
                                                Exit For
                                            ElseIf Math.Sign(p1) <> Math.Sign(p2) Then
                                                RegenMode = 0
                                                If oMath.InterSectLines(0, 0, PolarX, PolarY, LinePnt1.X, LinePnt1.Y, LinePnt2.X, LinePnt2.Y, PX1, PY1, RegenMode) Then
                                                    If RegenMode = 2 Then
                                                        If bRegen Then
                                                            Entities.Add(New Line(New Point3D(MyCenterX, MyCenterY, 0), New Point3D(MyCenterX + PX1, MyCenterY + PY1, 0)))
                                                        End If
                                                        oMath.Distance(0, 0, PX1, PY1, MyDIst)
                                                        Exit For
                                                    End If
                                                End If
                                            End If
                                        Next iVert
                                        ' A distance of zero, whether there was no hit or the hit
                                        ' is at the origin itself, draws the failed ray for
                                        ' inspection and aborts.
                                        If MyDIst = 0 Then
                                            If g_Language = "GRE" Then
                                                sError = "Σφάλμα: Δεν βρέθηκε τομή με το σχήμα"
                                            Else
                                                sError = "No intersection found"
                                            End If
                                            Entities.Add(New Line(New Point3D(MyCenterX, MyCenterY, 0), New Point3D(MyCenterX + PolarX, MyCenterY + PolarY, 0)))
                                            Invalidate()
                                            If GCodeFileNumber <> 0 Then
                                                FileClose(GCodeFileNumber)
                                                GCodeFileNumber = 0
                                            End If
                                            Return False
                                        End If
                                        ' X position is the axis distance minus the part radius at
                                        ' this angle. For example, 100 − 30 gives X70.
                                        Dim MyXPos As Double = XtoAAxisDistance - MyDIst
                                        Dim MyXPos2 As Double = 0.0
                                        ' The X at angle 0 is stored here so the closing move of
                                        ' the round can return to it.
                                        If MyAngle = 0 Then
                                            MyMaxY = MyDIst
                                            MyMinY = XtoAAxisDistance - MyDIst
                                            MyApproachY = MyXPos
                                        End If
                                        If MyAngle <> 360 Then
                                            ' The first move of the program is a rapid G00 to the
                                            ' start point. All later moves are G01 feed moves.
                                            If bCondinueOneRound Then
                                                bCondinueOneRound = False
                                                MyApproachY = MyXPos
                                                ' X must stay between 0 and XtoAAxisDistance −
                                                ' XAxisDiameter/2. With 100 and 10 the valid range
                                                ' is 0 to 95, and anything outside it aborts as
                                                ' "Very big part".
                                                If MyXPos > XtoAAxisDistance - XAxisDiameter / 2 Or MyXPos < 0 Then
                                                    If g_Language = "GRE" Then
                                                        sError = "Σφάλμα: Πολυ μεγάλο σχήμα"
                                                    Else
                                                        sError = "Very big part"
                                                    End If
                                                    If GCodeFileNumber <> 0 Then
                                                        FileClose(GCodeFileNumber)
                                                        GCodeFileNumber = 0
                                                    End If
                                                    Return False
                                                End If
                                                Dim MyAPos As Double
                                                If bContinueAngle Then
                                                    ' In continuous mode the A angle keeps growing
                                                    ' across rounds, so round 2 at 90° gives A450.
                                                    ' Otherwise A restarts at 0 each round.
                                                    MyAPos = (RoundNumber - 1) * 360 + MyAngle
                                                Else
                                                    MyAPos = MyAngle
                                                End If
                                                ' Rounded to 4 decimals. Str always uses a period as
                                                ' the decimal mark and adds a leading space for
                                                ' positive numbers, which Trim removes.
                                                sGcode = "G00 X" & Trim(Str(Math.Round(MyXPos, 4))) & " A" & Trim(Str(Math.Round(MyAPos, 4))) & " "
                                                PrintLine(GCodeFileNumber, sGcode)
                                            Else
                                                If MyXPos > XtoAAxisDistance - XAxisDiameter / 2 Or MyXPos < 0 Then
                                                    If g_Language = "GRE" Then
                                                        sError = "Σφάλμα: Πολυ μεγάλο σχήμα"
                                                    Else
                                                        sError = "Very big part"
                                                    End If
                                                    If GCodeFileNumber <> 0 Then
                                                        FileClose(GCodeFileNumber)
                                                        GCodeFileNumber = 0
                                                    End If
                                                    Return False
                                                End If
                                                Dim MyAPos As Double
                                                If bContinueAngle Then
                                                    MyAPos = (RoundNumber - 1) * 360 + MyAngle
                                                Else
                                                    MyAPos = MyAngle
                                                End If
                                                sGcode = "G01 X" & Trim(Str(Math.Round(MyXPos, 4))) & " A" & Trim(Str(Math.Round(MyAPos, 4))) & " "
                                                PrintLine(GCodeFileNumber, sGcode)
                                            End If
                                        End If
                                    Next MyAngle
                                    ' Closes the round at the angle-0 X position. In continuous
                                    ' mode this is at A = RoundNumber × 360, so round 1 ends at
                                    ' A360, the value round 2 starts from.
                                    Dim ApproachAngle As Double
                                    If bContinueAngle Then
                                        ApproachAngle = RoundNumber * 360
                                    Else
                                        ApproachAngle = 0.0
                                    End If
                                    PrintLine(GCodeFileNumber, "G01 X" & Trim(Str(Math.Round(MyApproachY, 4))) & " A" & Trim(Str(Math.Round(ApproachAngle, 4))) & " ")
                                Else
                                    If g_Language = "GRE" Then
                                        sError = "Σφάλμα: Το κέντρο είναι εκτός σχήματος"
                                    Else
                                        sError = "Wrong center position"
                                    End If
                                    If GCodeFileNumber <> 0 Then
                                        FileClose(GCodeFileNumber)
                                        GCodeFileNumber = 0
                                    End If
                                    Return False
                                End If
                            Else
                                ' A non-cut shape is only copied into MyApproachPath for display,
                                ' with Z left at 0.0.
                                ReDim VerticesXCentered(MyPnts2D.Count)
                                ReDim VerticesYCentered(MyPnts2D.Count)
                                ReDim VerticesZCentered(MyPnts2D.Count)
                                For k = 1 To MyPnts2D.Count
                                    VerticesXCentered(k) = MyPnts2D(k - 1).X
                                    VerticesYCentered(k) = MyPnts2D(k - 1).Y
                                Next k
                                MyApproachPath = New LinearPath(New Point3D() {})
                                ReDim MyApproachPath.Vertices(MyPnts2D.Count - 1)
                                For k = 1 To MyPnts2D.Count
                                    MyApproachPath.Vertices(k - 1) = New Point3D(VerticesXCentered(k), VerticesYCentered(k), VerticesZCentered(k))
                                Next k
                            End If
                        End If
                    Next t
                Next j
            End If
        Else
            ' No selected shapes: the view is cleared and the call fails.
            ClearAll()
            If g_Language = "GRE" Then
                sError = "Σφάλμα: Δεν βρέθηκαν σχήματα"
            Else
                sError = "No shapes found"
            End If
            If GCodeFileNumber <> 0 Then
                FileClose(GCodeFileNumber)
                GCodeFileNumber = 0
            End If
            Return False
        End If
        If GCodeFileNumber <> 0 Then
            ' Rapids back to X0 A0, then M30 ends the program. The two parenthesised lines are
            ' G-code comments recording the axis distance and the tool diameter.
            PrintLine(GCodeFileNumber, "G00 X0 A0 ")
            PrintLine(GCodeFileNumber, "M30")
            PrintLine(GCodeFileNumber, "(" & Trim(Str(XtoAAxisDistance)) & ")")
            PrintLine(GCodeFileNumber, "(" & Trim(Str(XAxisDiameter)) & ")")
            FileClose(GCodeFileNumber)
            GCodeFileNumber = 0
        End If
        Entities.ClearSelection()
        ' Clears the drawing so that only the two result paths remain.
        For Each En As Entity In Entities
            En.Selected = True
        Next
        DeleteSelectedEntities()
        ' Shifts both display paths by XtoAAxisDistance along X, placing the outline center at
        ' (XtoAAxisDistance, 0).
        MyGCodePath.TransformBy(New Translation(XtoAAxisDistance, 0, 0))
        MyApproachPath.TransformBy(New Translation(XtoAAxisDistance, 0, 0))
        Entities.Add(MyGCodePath, System.Drawing.Color.Red)
        Entities.Add(MyApproachPath, System.Drawing.Color.Red)
        ZoomFit()
        Invalidate()
        CreateGCode = True
        Exit Function
' Reached only through the On Error handler. It leaves the file closed and returns False.
ErrL:
        sError = Err.Description
        If GCodeFileNumber <> 0 Then
            FileClose(GCodeFileNumber)
            GCodeFileNumber = 0
        End If
        CreateGCode = False
    End Function

    ''' <summary>
    ''' Copies the path into 1-based arrays with slot 0 unused, as the oMath routines are called
    ''' here, and returns whether (x, y) lies inside. The tolerance-like arguments are all passed as
    ''' 0.0.
    ''' </summary>
    Private Function PointInLinearPath(ByVal LinearPath As LinearPath, ByVal x As Double, ByVal y As Double, ByVal bIsClockwise As Boolean, ByVal bIsClosed As Boolean) As Boolean
        Dim VerticesX() As Double
        Dim VerticesY() As Double
        Dim VerticesZ() As Double
        Dim i As Integer
        Dim Cnt As Long
        Cnt = LinearPath.Vertices.Count
        ReDim VerticesX(Cnt)
        ReDim VerticesY(Cnt)
        ReDim VerticesZ(Cnt)
        For i = 1 To Cnt
            VerticesX(i) = LinearPath.Vertices(i - 1).X
            VerticesY(i) = LinearPath.Vertices(i - 1).Y
            VerticesZ(i) = LinearPath.Vertices(i - 1).Z
        Next
        PointInLinearPath = oMath.PointInVertices(x, y, VerticesX, VerticesY, 0.0, 0.0, 0.0, 0.0)
        bIsClockwise = oMath.IsClockwise(VerticesX, VerticesY)
        bIsClosed = oMath.FnSamePoint(VerticesX(1), VerticesY(1), VerticesX(Cnt), VerticesY(Cnt)) = 1
    End Function
    ''' <summary>
    ''' Copies the vertices into 1-based arrays. The function's own return variable is passed as
    ''' VerticesArea's output argument, so the area it writes there becomes the result.
    ''' </summary>
    Private Function GetLinearPathArea(ByVal LinearPath As LinearPath) As Double
        Dim VerticesXCentered() As Double
        Dim VerticesYCentered() As Double
        Dim VerticesZCentered() As Double
        ReDim VerticesXCentered(LinearPath.Vertices.Count)
        ReDim VerticesYCentered(LinearPath.Vertices.Count)
        ReDim VerticesZCentered(LinearPath.Vertices.Count)
        Dim j As Integer
        For j = 1 To LinearPath.Vertices.Count
            VerticesXCentered(j) = LinearPath.Vertices(j - 1).X
            VerticesYCentered(j) = LinearPath.Vertices(j - 1).Y
            VerticesZCentered(j) = LinearPath.Vertices(j - 1).Z
        Next j
        oMath.VerticesArea(VerticesXCentered, VerticesYCentered, GetLinearPathArea)
    End Function
    ''' <summary>
    ''' Midpoint of each axis: min (0, 2, 0) and max (4, 6, 10) give (2, 4, 5).
    ''' </summary>
    Private Function GetBoxCenter(ByVal MyBoxMin As Point3D, ByVal MyBoxMax As Point3D) As Point3D
        Dim MyX As Double = MyBoxMin.X + (MyBoxMax.X - MyBoxMin.X) / 2
        Dim MyY As Double = MyBoxMin.Y + (MyBoxMax.Y - MyBoxMin.Y) / 2
        Dim MyZ As Double = MyBoxMin.Z + (MyBoxMax.Z - MyBoxMin.Z) / 2
        Return New Point3D(MyX, MyY, MyZ)
    End Function
End Class
End Namespace
