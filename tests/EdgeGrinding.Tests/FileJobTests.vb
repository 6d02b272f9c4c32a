Imports System.Drawing.Printing
Imports System.Globalization
Imports System.IO
Imports System.Reflection
Imports devDept.Eyeshot.Entities
Imports devDept.Geometry

''' <summary>
''' File jobs: open a DXF, drop a file, save, print preview, exit, and the restore of the last
''' session. The dialogs above them (file dialogs, AskForSave) are not opened: the tests set the
''' state the dialog would leave and call what the handler calls next.
''' </summary>
Public Class FileJobTests

    ' Two lines, an arc, a circle and a closed LWPOLYLINE whose first segment bulges (a half circle).
    Private Const SampleDxf As String =
        "0|SECTION|2|ENTITIES|" &
        "0|LINE|8|EDGES|10|0|20|0|30|0|11|100|21|0|31|0|" &
        "0|LINE|8|EDGES|10|100|20|0|30|0|11|100|21|50|31|0|" &
        "0|ARC|8|ARCS|10|50|20|50|30|0|40|25|50|0|51|90|" &
        "0|CIRCLE|8|HOLES|10|30|20|20|30|0|40|10|" &
        "0|LWPOLYLINE|8|OUTLINE|90|3|70|1|10|200|20|0|42|1|10|260|20|0|10|260|20|40|" &
        "0|ENDSEC|0|EOF"

    ' What the sample gives: the bulge becomes an arc about (230,0) of radius 30.
    Private Shared ReadOnly SampleEntities As String() = {
        "Arc C(230,0,0) R30 (200,0,0)-(260,0,0)",
        "Arc C(50,50,0) R25 (75,50,0)-(50,75,0)",
        "Circle C(30,20,0) R10",
        "Line (0,0,0)-(100,0,0)",
        "Line (100,0,0)-(100,50,0)",
        "Line (260,0,0)-(260,40,0)",
        "Line (260,40,0)-(200,0,0)"}

    ' The sample's entities, all moved to the current layer as DoImport does.
    Private Shared Function Sample() As String()
        Return SampleEntities.Select(Function(s) s & " on " & UCase(m_CurrentLayer)).ToArray()
    End Function

    ' File > Open of a DXF (file_open, Case Else, below the dialog).
    <Fact>
    Public Sub OpenDxfReplacesTheDrawingWithItsEntitiesOnTheCurrentLayer()
        Dim frm As Form1 = StartProgram()
        Try
            frm.viewportLayout1.Entities.Add(New Line(-5, -5, 0, -1, -1, 0))
            Assert.True(OpenDxf(frm, WriteSample("open.dxf")))

            Assert.Equal(Sample(), Describe(frm))
            For Each ent As Entity In DrawingEntities(frm)
                Assert.Equal(colorMethodType.byLayer, ent.ColorMethod)
            Next
            Assert.Equal("", g_CurrentFileName)
        Finally
            CloseUnchanged(frm)
        End Try
    End Sub

    ' Ctrl+S (DoKeyDown) with a current file writes it with MODWriter; dropping the .MOD
    ' reads it back and makes it the current file.
    <Fact>
    Public Sub SavedModDroppedBackGivesTheSameDrawing()
        Dim frm As Form1 = StartProgram()
        Try
            OpenDxf(frm, WriteSample("mod.dxf"))
            Dim sMod As String = Path.Combine(sAppDataDir, "part.MOD")
            ' A save that cannot write the file leaves the drawing marked as changed.
            g_CurrentFileName = Path.Combine(sAppDataDir, "missing", "part.MOD")
            frm.viewportLayout1.bIsChanged = True
            CallPrivate(frm, "DoKeyDown", CInt(Keys.S), False, True)
            Assert.True(frm.viewportLayout1.bIsChanged)

            g_CurrentFileName = sMod
            CallPrivate(frm, "DoKeyDown", CInt(Keys.S), False, True)
            Assert.True(File.Exists(sMod))
            Assert.False(frm.viewportLayout1.bIsChanged)

            frm.viewportLayout1.Entities.Clear()
            g_CurrentFileName = ""
            Drop(frm, sMod)

            Assert.Equal(Sample(), Describe(frm))
            Assert.Equal(sMod, g_CurrentFileName)
        Finally
            CloseUnchanged(frm)
        End Try
    End Sub

    ' A dropped .XML (the file XmlWriter writes) is read through XmlReader and is not kept as
    ' the current file.
    <Fact>
    Public Sub DroppedXmlGivesTheDrawingBack()
        Dim frm As Form1 = StartProgram()
        Try
            OpenDxf(frm, WriteSample("xml.dxf"))
            Dim sXml As String = Path.Combine(sAppDataDir, "part.XML")
            Dim writer As New XmlWriter(sXml)
            writer.SaveViewport(frm.viewportLayout1, False)
            frm.viewportLayout1.Entities.Clear()
            g_CurrentFileName = Path.Combine(sAppDataDir, "other.MOD")

            Drop(frm, sXml)

            Assert.Equal(Sample(), Describe(frm))
            Assert.Equal("", g_CurrentFileName)
        Finally
            CloseUnchanged(frm)
        End Try
    End Sub

    ' Save without a current file: SaveAs writes the DXF (DoExport below the dialog), and opening it
    ' again gives the same drawing.
    <Fact>
    Public Sub SaveAsDxfThenOpenKeepsTheDrawing()
        Dim frm As Form1 = StartProgram()
        Try
            OpenDxf(frm, WriteSample("export.dxf"))
            Dim sOut As String = Path.Combine(sAppDataDir, "saved.DXF")
            ' What SaveAs sets once its dialog returns a name (its Case Else).
            frm.viewportLayout1.ExportFile = sOut
            frm.viewportLayout1.ExportFilterIndex = 2
            Assert.True(frm.viewportLayout1.DoExport(New Point3D(0, 0, 0)))

            Assert.True(OpenDxf(frm, sOut))
            Assert.Equal(Sample(), Describe(frm))

            ' File > Export with a picked export point: the point becomes the file's origin and
            ' the drawing itself stays put.
            frm.viewportLayout1.ExportFile = sOut
            frm.viewportLayout1.ExportFilterIndex = 2
            Assert.True(frm.viewportLayout1.DoExport(New Point3D(100, 50, 0)))
            Assert.Equal(Sample(), Describe(frm))
            Assert.True(OpenDxf(frm, sOut))
            Assert.Contains("Line (-100,-50,0)-(0,-50,0) on " & UCase(m_CurrentLayer), Describe(frm))
        Finally
            CloseUnchanged(frm)
        End Try
    End Sub

    ' A dropped file of an extension no reader knows leaves the drawing as it is, also after a
    ' DXF was opened.
    <Fact>
    Public Sub DropOfAnUnknownExtensionChangesNothing()
        Dim frm As Form1 = StartProgram()
        Try
            OpenDxf(frm, WriteSample("before.dxf"))
            Dim sFile As String = Path.Combine(sAppDataDir, "notes.xyz")
            File.WriteAllText(sFile, "not a drawing")

            Drop(frm, sFile)

            Assert.Equal(Sample(), Describe(frm))
        Finally
            CloseUnchanged(frm)
        End Try
    End Sub

    ' The page of Ctrl+P's preview (printDocument1_PrintPage, PrintMode 1) holds the viewport's
    ' picture of the drawing.
    <Fact>
    Public Sub PrintPreviewPageShowsTheDrawing()
        Dim frm As Form1 = StartProgram()
        Try
            Dim emptyPage As Bitmap = PreviewPage(frm)
            OpenDxf(frm, WriteSample("print.dxf"))
            Dim drawingPage As Bitmap = PreviewPage(frm)

            Assert.True(CountDifferentPixels(emptyPage, drawingPage) > 100)
        Finally
            CloseUnchanged(frm)
        End Try
    End Sub

    ' Exit writes the window's place and size to the ini, removes last.tmp, and the next start
    ' opens the window there.
    <Fact>
    Public Sub ExitSavesTheWindowGeometryAndTheNextStartUsesIt()
        Dim frm As Form1 = StartProgram()
        frm.WindowState = FormWindowState.Normal
        frm.Bounds = New Rectangle(37, 45, 700, 500)
        frm.viewportLayout1.PushLast()
        Assert.True(File.Exists(frm.viewportLayout1.LastFile()))
        Dim sLast As String = frm.viewportLayout1.LastFile()

        frm.viewportLayout1.bIsChanged = False
        frm.Close()

        Dim oIni As New IniFile
        oIni.Load(sIniFilePath)
        Assert.Equal("37", oIni.GetKeyValue("Main", "Left"))
        Assert.Equal("45", oIni.GetKeyValue("Main", "Top"))
        Assert.Equal("700", oIni.GetKeyValue("Main", "Width"))
        Assert.Equal("500", oIni.GetKeyValue("Main", "Height"))
        Assert.Equal("Normal", oIni.GetKeyValue("Main", "Maximized"))
        Assert.False(File.Exists(sLast))

        Dim frm2 As Form1 = StartAgain()
        Try
            Assert.Equal(New Rectangle(37, 45, 700, 500), frm2.Bounds)
        Finally
            CloseUnchanged(frm2)
        End Try
    End Sub

    ' A start that finds last.tmp (no Exit before) reads the drawing and the current file
    ' back.
    <Fact>
    Public Sub StartAfterACrashRestoresTheLastDrawing()
        Dim frm As Form1 = StartProgram()
        OpenDxf(frm, WriteSample("crash.dxf"))
        g_CurrentFileName = Path.Combine(sAppDataDir, "part.MOD")
        frm.viewportLayout1.PushLast()
        ' The program dies: no Exit, so last.tmp stays.
        frm.Dispose()
        g_CurrentFileName = ""

        Dim frm2 As Form1 = StartAgain()
        Try
            Assert.Equal(Sample(), Describe(frm2))
            Assert.Equal(Path.Combine(sAppDataDir, "part.MOD"), g_CurrentFileName)
        Finally
            CloseUnchanged(frm2)
        End Try
    End Sub

    ' modFile's lock test: when the copy aside cannot be made, the original is not deleted. Here
    ' a folder takes the copy's name, with a folder of the file's own name inside for Mono, which
    ' copies into a folder.
    <Fact>
    Public Sub LockTestKeepsTheFileWhenItsCopyFails()
        Dim sFile As String = Path.Combine(NewSettingsFolder(), "part.dxf")
        File.WriteAllText(sFile, "data")
        Directory.CreateDirectory(Path.Combine(sFile & "~1", "part.dxf"))
        ProgramIsRunning(sFile)
        Assert.Equal("data", File.ReadAllText(sFile))
    End Sub

    ' FnExist with a wildcard pattern looks for a matching file.
    <Fact>
    Public Sub FnExistMatchesAWildcardPattern()
        Dim sDir As String = NewSettingsFolder()
        Assert.Equal(0.0F, FnExist(Path.Combine(sDir, "*.ini")))
        Assert.Equal(1.0F, FnExist(Path.Combine(sDir, "*.dxf")))
    End Sub

    ' CorrectSTEPFile sorts the data section by entity number and keeps an entity that runs over
    ' several lines together.
    <Fact>
    Public Sub CorrectSTEPFileKeepsContinuationLinesWithTheirEntity()
        Dim sFile As String = Path.Combine(NewSettingsFolder(), "part.stp")
        File.WriteAllLines(sFile, {"ISO-10303-21;", "DATA;", "#10=CARTESIAN_POINT('',", "(1.,2.,3.));", "#2=DIRECTION('',(0.,0.,1.));", "ENDSEC;", "END-ISO-10303-21;"})
        CorrectSTEPFile(sFile)
        Assert.Equal({"ISO-10303-21;", "DATA;", "#2=DIRECTION('',(0.,0.,1.));", "#10=CARTESIAN_POINT('',", "(1.,2.,3.));", "ENDSEC;", "END-ISO-10303-21;"}, File.ReadAllLines(sFile))
    End Sub

#Region "Helpers"

    Private Shared Function WriteSample(ByVal sName As String) As String
        Dim sFile As String = Path.Combine(sAppDataDir, sName)
        File.WriteAllText(sFile, SampleDxf.Replace("|", vbCrLf) & vbCrLf)
        Return sFile
    End Function

    Private Shared Sub Drop(ByVal frm As Form1, ByVal sFile As String)
        Dim data As New DataObject(DataFormats.FileDrop, New String() {sFile})
        Dim args As New DragEventArgs(data, 0, 0, 0, DragDropEffects.Copy, DragDropEffects.Copy)
        CallPrivate(frm, "viewportLayout1_DragDrop", frm.viewportLayout1, args)
    End Sub

    Private Shared Sub CallPrivate(ByVal frm As Form1, ByVal sName As String, ByVal ParamArray args As Object())
        GetType(Form1).GetMethod(sName, BindingFlags.Instance Or BindingFlags.NonPublic).Invoke(frm, args)
    End Sub

    ''' <summary>
    ''' A page at 100 dpi as PrintDocument1 hands it to its PrintPage handler with OriginAtMargins
    ''' (Print's preview asks a printer for it, and this machine has none).
    ''' </summary>
    Private Shared Function PreviewPage(ByVal frm As Form1) As Bitmap
        Dim page As New Bitmap(850, 1100)
        Using g As Graphics = Graphics.FromImage(page)
            g.Clear(Color.White)
            g.TranslateTransform(100, 100)
            Dim args As New PrintPageEventArgs(g, New Rectangle(100, 100, 650, 900), New Rectangle(0, 0, 850, 1100), Nothing)
            CallPrivate(frm, "printDocument1_PrintPage", frm.PrintDocument1, args)
        End Using
        Return page
    End Function

    Private Shared Function CountDifferentPixels(ByVal a As Bitmap, ByVal b As Bitmap) As Integer
        Dim n As Integer
        For x As Integer = 0 To Math.Min(a.Width, b.Width) - 1 Step 2
            For y As Integer = 0 To Math.Min(a.Height, b.Height) - 1 Step 2
                If a.GetPixel(x, y).ToArgb() <> b.GetPixel(x, y).ToArgb() Then n += 1
            Next
        Next
        Return n
    End Function

    ''' <summary>Form1 again on the same settings folder, after what StartupModule.Main sets first.</summary>
    Private Shared Function StartAgain() As Form1
        oMath = New solsaFen.cCyrazoMath
        g_oTranslator = New cTranslator
        g_oTranslator.Initialize(g_Language)
        Dim frm As New Form1
        frm.Show()
        Application.DoEvents()
        Return frm
    End Function

    ''' <summary>The drawing's own entities (not the quad plane or UCS axes), without the helper layers.</summary>
    Private Shared Function DrawingEntities(ByVal frm As Form1) As List(Of Entity)
        Dim list As New List(Of Entity)
        For Each ent As Entity In frm.viewportLayout1.Entities
            If TypeOf ent Is Line OrElse TypeOf ent Is Circle OrElse TypeOf ent Is LinearPath Then
                If ent.Selectable Then list.Add(ent)
            End If
        Next
        Return list
    End Function

    Private Shared Function Describe(ByVal frm As Form1) As String()
        Dim lines As New List(Of String)
        For Each ent As Entity In DrawingEntities(frm)
            If TypeOf ent Is Arc Then
                Dim a As Arc = CType(ent, Arc)
                lines.Add("Arc C" & P(a.Center) & " R" & N(a.Radius) & " " & P(a.StartPoint) & "-" & P(a.EndPoint))
            ElseIf TypeOf ent Is Circle Then
                Dim c As Circle = CType(ent, Circle)
                lines.Add("Circle C" & P(c.Center) & " R" & N(c.Radius))
            ElseIf TypeOf ent Is Line Then
                Dim l As Line = CType(ent, Line)
                lines.Add("Line " & P(l.StartPoint) & "-" & P(l.EndPoint))
            Else
                lines.Add(ent.GetType().Name)
            End If
            lines(lines.Count - 1) &= " on " & ent.LayerName
        Next
        lines.Sort(StringComparer.Ordinal)
        Return lines.ToArray()
    End Function

    Private Shared Function P(ByVal pt As Point3D) As String
        Return "(" & N(pt.X) & "," & N(pt.Y) & "," & N(pt.Z) & ")"
    End Function

    Private Shared Function N(ByVal d As Double) As String
        Dim r As Double = Math.Round(d, 6)
        If r = 0 Then r = 0
        Return r.ToString("0.######", CultureInfo.InvariantCulture)
    End Function

#End Region

End Class
