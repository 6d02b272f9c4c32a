Imports System.IO
Imports System.Reflection
Imports devDept.Eyeshot.Entities

Public Class GCodeTests

    ' Two concentric circles about (50, 20): radius 100 is machined, radius 30 gives the centre.
    Private Const CirclePairDxf As String = "0|SECTION|2|ENTITIES|0|CIRCLE|8|0|10|50|20|20|30|0|40|100|0|CIRCLE|8|0|10|50|20|20|30|0|40|30|0|ENDSEC|0|EOF"

    ' A 400 x 300 rectangle with corners rounded by 25 (one LWPOLYLINE with bulges) around a
    ' 100 x 60 rectangle of four LINEs whose centre (200, 150) is the centre of rotation.
    Private Const RoundedRectDxf As String = "0|SECTION|2|ENTITIES|0|LWPOLYLINE|8|0|90|8|70|1" &
        "|10|25|20|0|10|375|20|0|42|0.414213562|10|400|20|25|10|400|20|275|42|0.414213562|10|375|20|300|10|25|20|300|42|0.414213562|10|0|20|275|10|0|20|25|42|0.414213562" &
        "|0|LINE|8|0|10|150|20|120|11|250|21|120|0|LINE|8|0|10|250|20|120|11|250|21|180|0|LINE|8|0|10|250|20|180|11|150|21|180|0|LINE|8|0|10|150|20|180|11|150|21|120|0|ENDSEC|0|EOF"

    ''' <summary>
    ''' Writes the DXF (codes and values separated by "|") and reads it into the viewport as File >
    ''' Open and Simulate_GCODE do.
    ''' </summary>
    Private Shared Sub ImportDxf(ByVal frm As Form1, ByVal sDxf As String)
        Dim sFile As String = Path.Combine(sAppDataDir, "part.dxf")
        File.WriteAllText(sFile, sDxf.Replace("|", vbCrLf) & vbCrLf)
        OpenDxf(frm, sFile)
    End Sub

    ''' <summary>
    ''' Create_GCODE after its file dialog: the parameters from the settings ini, then CreateGCode.
    ''' </summary>
    Private Shared Function CreateFromIni(ByVal frm As Form1, ByVal sNcFile As String, ByRef sError As String) As Boolean
        Dim oIni As New IniFile
        Dim token() As String = Nothing
        Dim n As Integer, i As Integer, i1 As Integer
        oIni.Load(sIniFilePath, False)
        Dim rotationStep As Double = ValReplaceComma(oIni.GetKeyValue("Parameters", "ROTATION_STEP"))
        If rotationStep = 0 Then rotationStep = 0.5
        n = GetToken(Trim(oIni.GetKeyValue("Parameters", "APPROACHING_STEPS")), token, "_")
        Dim steps(n) As Double
        For i = 1 To n
            If Val(Trim(token(i))) <> 0 Then i1 += 1 : steps(i1) = Val(ReplaceComma(Trim(token(i))))
        Next
        ReDim Preserve steps(i1)
        Return frm.viewportLayout1.CreateGCode(rotationStep, i1, steps, ValReplaceComma(oIni.GetKeyValue("Parameters", "TOOL_DIAMETER")),
                                               ValReplaceComma(oIni.GetKeyValue("Parameters", "AXIS_DISTANCE")), True, sNcFile, sError)
    End Function

    Private Shared Sub SetParameter(ByVal sKey As String, ByVal sValue As String)
        Dim oIni As New IniFile
        oIni.Load(sIniFilePath, False)
        oIni.SetKeyValue("Parameters", sKey, sValue)
        oIni.Save(sIniFilePath)
    End Sub

    ''' <summary>The X values, rounded, of the move lines that end at A = a, in file order.</summary>
    Private Shared Function XsAt(ByVal lines() As String, ByVal a As Integer) As Integer()
        Return lines.Where(Function(l) l.EndsWith(" A" & a & " ")).Select(Function(l) CInt(Math.Round(Val(Mid(l, InStr(l, "X") + 1))))).ToArray()
    End Function

    ''' <summary>Writes a drawing and its program (with the given ROTATION_STEP) for the simulation tests.</summary>
    Private Shared Function MakeProgram(ByVal frm As Form1, ByVal sStep As String) As String
        Dim sNc As String = Path.Combine(sAppDataDir, "part.NC")
        SetParameter("ROTATION_STEP", sStep)
        ImportDxf(frm, CirclePairDxf)
        Assert.True(CreateFromIni(frm, sNc, ""))
        ImportDxf(frm, CirclePairDxf)
        Return sNc
    End Function

    ' Create G-code on a DXF-read pair of closed outlines writes the program over a full turn
    ' and leaves the tool and approach paths, moved to the A axis, in the drawing.
    <Fact>
    Public Sub CreateGCodeWritesProgramOverFullTurn()
        Dim frm As Form1 = StartProgram()
        Try
            Dim sNc As String = Path.Combine(sAppDataDir, "part.NC")
            Dim sError As String = ""
            SetParameter("ROTATION_STEP", "2")
            ImportDxf(frm, CirclePairDxf)

            Assert.True(CreateFromIni(frm, sNc, sError), sError)

            Dim lines() As String = File.ReadAllLines(sNc)
            Dim moves = lines.Where(Function(l) l.StartsWith("G01 X")).ToList()
            Assert.Equal({"G90", "G21"}, lines.Take(2).ToArray())
            Assert.StartsWith("G00 X427", lines(2))
            Assert.EndsWith(" A0 ", lines(2))
            Assert.Equal(180, moves.Count)
            Assert.EndsWith(" A360 ", moves.Last())
            ' Radius 100 plus the tool radius 75 at every angle: X = 602 - 175.
            Assert.All(moves, Sub(l) Assert.InRange(Val(Mid(l, 6)), 426.9, 427.1))
            Assert.Equal({"G00 X0 A0 ", "M30", "(602)", "(150)"}, lines.Skip(lines.Length - 4).ToArray())

            Dim paths = frm.viewportLayout1.Entities.OfType(Of LinearPath)().ToList()
            Assert.Equal(2, frm.viewportLayout1.Entities.Count)
            Assert.Equal(2, paths.Count)
            Assert.All(paths, Sub(p) Assert.Equal(Color.Red.ToArgb(), p.Color.ToArgb()))
            Assert.InRange(paths(0).Vertices.Max(Function(v) v.X), 701.9, 702.1)
        Finally
            frm.Close()
        End Try
    End Sub

    ' KERF hands the outline to DoKerf.exe, which offsets it by the tool radius plus what is left
    ' of the approach steps: with steps 5 and 3 the rounds run at 75 + 8, 75 + 3 and 75.
    <Fact>
    Public Sub KerfOffsetsOutlineForEachApproachRound()
        Dim frm As Form1 = StartProgram()
        Try
            Dim sNc As String = Path.Combine(sAppDataDir, "part.NC")
            Dim sError As String = ""
            SetParameter("APPROACHING_STEPS", "5_3")
            ImportDxf(frm, RoundedRectDxf)

            Assert.True(CreateFromIni(frm, sNc, sError), sError)

            Dim lines() As String = File.ReadAllLines(sNc)
            ' At A 0 the ray meets the left side (200 from the centre), at A 90 the bottom (150);
            ' each round closes at its own first X, then the next round starts at the same A; the
            ' program ends with the return to X0 A0.
            Assert.Equal({602 - 283, 0}, XsAt(lines, 0))
            Assert.Equal({602 - 233}, XsAt(lines, 90))
            Assert.Equal({602 - 283, 602 - 278}, XsAt(lines, 360))
            Assert.Equal({602 - 228}, XsAt(lines, 450))
            Assert.Equal({602 - 278, 602 - 275}, XsAt(lines, 720))
            Assert.Equal({602 - 225}, XsAt(lines, 810))
            Assert.Equal(3 * 360 + 2, lines.Count(Function(l) l.StartsWith("G01")))
        Finally
            frm.Close()
        End Try
    End Sub

    ' The rules CreateGCode checks before and while it writes: exactly two outlines, the centre
    ' inside the machined one, and approach steps that fit between tool and axis.
    <Fact>
    Public Sub CreateGCodeRefusesWrongDrawingsAndSteps()
        Dim frm As Form1 = StartProgram()
        Try
            Dim sNc As String = Path.Combine(sAppDataDir, "part.NC")
            Dim sError As String = ""

            ImportDxf(frm, CirclePairDxf.Replace("0|ENDSEC", "0|CIRCLE|8|0|10|50|20|20|30|0|40|10|0|ENDSEC"))
            Assert.False(CreateFromIni(frm, sNc, sError))
            Assert.Equal("It contains more than two shapes", sError)

            ImportDxf(frm, CirclePairDxf.Replace("10|50|20|20|30|0|40|30", "10|300|20|20|30|0|40|30"))
            Assert.False(CreateFromIni(frm, sNc, sError))
            Assert.Equal("Wrong center position", sError)

            SetParameter("APPROACHING_STEPS", "500_30")
            ImportDxf(frm, CirclePairDxf)
            Assert.False(CreateFromIni(frm, sNc, sError))
            Assert.Equal("Too many approach rounds or big approach steps", sError)
        Finally
            frm.Close()
        End Try
    End Sub

    ' Simulate reads the program back over its drawing and plays every move: the part ends
    ' centred on the A axis (602, 0) and the tool markers are gone.
    <Fact>
    Public Sub SimulateGCodePlaysProgramToTheEnd()
        Dim frm As Form1 = StartProgram()
        Try
            Dim sNc As String = MakeProgram(frm, "10")
            Dim sError As String = "x"

            Assert.True(frm.viewportLayout1.SimulateGCode(sNc, sError))

            Assert.Equal("", sError)
            Dim circles = frm.viewportLayout1.Entities.OfType(Of Circle)().ToList()
            Assert.Equal(2, frm.viewportLayout1.Entities.Count)
            Assert.Equal(2, circles.Count)
            Assert.All(circles, Sub(c) Assert.Equal(602, c.Center.X, 3))
            Assert.All(circles, Sub(c) Assert.Equal(0, c.Center.Y, 3))
        Finally
            frm.Close()
        End Try
    End Sub

    ' ButtonStop during the run sets bSimulateStop; the run ends at the next step and
    ' clears the drawing.
    <Fact>
    Public Sub SimulateGCodeStopsOnStopButton()
        Dim frm As Form1 = StartProgram()
        Dim tmr As New Timer With {.Interval = 300}
        Try
            Dim sNc As String = MakeProgram(frm, "1")
            Dim sError As String = ""
            AddHandler tmr.Tick, Sub()
                                     tmr.Stop()
                                     GetType(Form1).GetMethod("ButtonStop_MouseClick", BindingFlags.NonPublic Or BindingFlags.Instance).Invoke(frm, {frm.ButtonStop, Nothing})
                                 End Sub
            tmr.Start()

            Assert.True(frm.viewportLayout1.SimulateGCode(sNc, sError))

            Assert.Equal(0, frm.viewportLayout1.Entities.Count)
            Assert.False(frm.viewportLayout1.bSimulateStop)
        Finally
            tmr.Dispose()
            frm.Close()
        End Try
    End Sub

    ' Simulate needs the drawing to hold the two outlines; a program without moves plays nothing
    ' and leaves the drawing where it was put.
    <Fact>
    Public Sub SimulateGCodeRefusesOtherThanTwoShapesAndSkipsEmptyProgram()
        Dim frm As Form1 = StartProgram()
        Try
            Dim sNc As String = MakeProgram(frm, "10")
            Dim sError As String = ""

            ImportDxf(frm, CirclePairDxf.Replace("0|ENDSEC", "0|CIRCLE|8|0|10|50|20|20|30|0|40|10|0|ENDSEC"))
            Assert.False(frm.viewportLayout1.SimulateGCode(sNc, sError))
            Assert.Equal("It contains more than two shapes", sError)

            File.WriteAllLines(sNc, {"G90", "G21", "M30", "(602)", "(150)"})
            ImportDxf(frm, CirclePairDxf)
            Assert.True(frm.viewportLayout1.SimulateGCode(sNc, sError))
            Assert.Equal(2, frm.viewportLayout1.Entities.Count)
            Assert.All(frm.viewportLayout1.Entities.OfType(Of Circle)(), Sub(c) Assert.Equal(602, c.Center.X, 3))
        Finally
            frm.Close()
        End Try
    End Sub

    ' FindShapes rests on PointInPolygon to place points in outlines: in a C-shaped outline the
    ' notch is outside (decided by LibApi's polygon region), the back and the arms are inside.
    <Fact>
    Public Sub PointInPolygonFollowsConcaveOutline()
        Dim oMath As New solsaFen.cCyrazoMath
        Dim xV() As Double = {0, 0, 30, 30, 10, 10, 30, 30, 0}
        Dim yV() As Double = {0, 0, 0, 10, 10, 20, 20, 30, 30}

        Assert.False(oMath.PointInPolygon(20, 15, xV, yV))
        Assert.False(oMath.PointInPolygon(11, 19, xV, yV))
        Assert.True(oMath.PointInPolygon(5, 15, xV, yV))
        Assert.True(oMath.PointInPolygon(20, 5, xV, yV))
        Assert.True(oMath.PointInPolygon(25, 25, xV, yV))
    End Sub

End Class
