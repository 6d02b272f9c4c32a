Imports Microsoft.VisualBasic.Compatibility
Imports devDept.Serialization
Imports devDept
Imports devDept.Eyeshot
Imports devDept.Eyeshot.Entities
Imports devDept.Geometry
Imports devDept.Graphics
Imports devDept.Eyeshot.Translators
Imports System.Drawing
Imports System.Windows.Forms
Imports System.Math
Namespace DraftingViewportLayoutNameSpace
Partial Friend Class DraftingViewportLayout
    Inherits ViewportLayout

    'UCS Point coordinates (in real space)

    'screen parallel to X is always horizontal: direction of U/V axes if positive or negative
    'screen parallel to Y is always vertical: direction of U/V axes if positive or negative

#Region "EXPORT FILE"
    ''' <summary>
    ''' Returns False when no format is chosen; filter indexes 1 to 7 select STL, DXF, DWG, XML,
    ''' IGES, STEP and the Eyeshot file format.
    ''' </summary>
    Public Function DoExport(ExportPoint As Point3D) As Boolean
        Dim translator As WriteAutodesk.versionType = CType(3, WriteAutodesk.versionType)

        Dim exportSelected As Boolean = False

        ' Cleared first so the export point pick mode ends even when no format is chosen.
        drawingExportPoint = False

        If ExportFilterIndex = 0 Then
            DoExport = False
            Exit Function
        Else
            Dim t As New Transformation()
            t.Translation(-ExportPoint.X, -ExportPoint.Y, -ExportPoint.Z)

            ' Any selected entity switches every writer to exporting the selection only.
            For Each en As Entity In Me.Entities
                If en.Selected Then
                    exportSelected = True
                    Exit For
                End If
            Next
            ' The helper geometry is taken out so the writers do not save it with the drawing.
            RemoveQuadPlane()
            RemoveArrowAxis()
            Invalidate()

            ' The drawing is moved so the export point lies at the origin of the written file, and
            ' moved back once the writers are done.
            For Each en As Entity In Me.Entities
                en.TransformBy(t)
            Next

            ' With Resume Next a failing writer continues at the following statement, so the quad
            ' plane and UCS axes removed above are always put back.
            On Error GoTo ErrorTrap
            Select Case ExportFilterIndex
                Case 1
                    Dim w As New WriteSTL(New WriteParams(Me, exportSelected), ExportFile, True)
                    w.DoWork()
                Case 2
                    Dim w As New WriteAutodesk(New WriteParamsWithTextStyles(Me, exportSelected), ExportFile, translator, 0.1) With {.Format = WriteAutodesk.formatType.ASCIIDXF}
                    w.DoWork()
                Case 3
                    Dim w As New WriteAutodesk(New WriteParamsWithTextStyles(Me, exportSelected), ExportFile, translator, 0.1) With {.Format = WriteAutodesk.formatType.BinaryDWG}
                    w.DoWork()
                Case 4
                    Invalidate()
                    Dim xml As New XmlWriter(ExportFile)
                    xml.SaveViewport(Me, exportSelected)
                Case 5
                    Dim w As New WriteIGES(New WriteParams(Me, exportSelected), ExportFile)
                    w.DoWork()
                Case 6
                    ' This replaces meshes and solids on the current layer with planar surfaces in
                    ' the drawing itself, not only in the exported file.
                    ConvertToSurfaces()
                    Dim w As New WriteSTEP(New WriteParams(Me, exportSelected), ExportFile)
                    w.DoWork()
                Case 7
                    Dim fileContentType As contentType = contentType.GeometryAndTessellation
                    Dim w As New WriteFile(New WriteFileParams(Me, fileContentType, CType(CByte(exportSelected), serializationType)), ExportFile)
                    StartWork(w)
            End Select
            WaitBusy(30000)
            t.Translation(ExportPoint.X, ExportPoint.Y, ExportPoint.Z)
            For Each en As Entity In Me.Entities
                en.TransformBy(t)
            Next
            Me.Entities.Regen()
            AddQuadPlane()
            DrawUCSAxes()
            Invalidate()
            DoExport = True

            Exit Function
        End If

ErrorTrap:
        MsgBox("Export error:" & vbCrLf & Err.Description)
        Resume Next
    End Function
    'Convert all Mesh and solid to solid surface and delete solid body
    Public Sub ConvertToSurfaces()
        Dim xSolid As Solid, xMesh As Mesh
        Dim cSurface As PlanarSurface
        Dim cLinearPath As New LinearPath(New devDept.Geometry.Point3D() {})
        On Error Resume Next
        Dim paths() As LinearPath
        Dim i As Integer, j As Integer, n As Integer
        Dim ItemsToDelete(Entities.Count) As Integer
        Dim bEntityFound As Boolean
        Dim entC As Entity, strLayerName As String

        ' The upper bound is read once when the loop starts, so planar surfaces appended inside
        ' the loop are never visited and the original indexes stay valid.
        For i = 1 To Entities.Count
            bEntityFound = False
            entC = Entities(i - 1)
            strLayerName = GetLayerName(entC)
            If entC.Selectable = True And strLayerName = m_CurrentLayer Then
                ' Reset so an entity that is neither a mesh nor a solid is not converted using the
                ' previous entity's solid.
                xSolid = Nothing
                If TypeOf entC Is Mesh Then
                    xMesh = CType(entC, Mesh)
                    xSolid = xMesh.ConvertToSolid()
                ElseIf TypeOf entC Is Solid Then
                    xSolid = CType(entC, Solid)
                End If

                If Not xSolid Is Nothing Then
                    For Each p In xSolid.Portions
                        For j = 0 To p.Faces.Length - 1
                            ' Both outputs are reset for every face so a face that yields no
                            ' outline cannot reuse the loop or holes of the previous face.
                            cLinearPath = Nothing
                            ReDim paths(0)
                            p.GetFace(j, cLinearPath, paths)

                            If Not cLinearPath Is Nothing Then

                                cSurface = SurfaceCreatePlanar(cLinearPath, paths)
                                If Not cSurface Is Nothing Then
                                    Entities.Add(cSurface, m_CurrentLayer, m_CurrentSolidColor)
                                    bEntityFound = True
                                End If
                            End If
                        Next
                    Next
                    ' An entity is deleted only when at least one surface replaced it; one with no
                    ' usable face stays in the drawing.
                    If bEntityFound = True Then
                        n = n + 1
                        ItemsToDelete(n) = i - 1
                    End If
                End If
            End If
        Next

        If n <> 0 Then
            ' Deletion waits until after the loop and goes through the selection so no index
            ' shifts while scanning; clearing first keeps entities the user had selected from
            ' being deleted too. Example: if entities 2 and 4 were converted, n = 2,
            ' ItemsToDelete(1) = 2 and ItemsToDelete(2) = 4.
            Entities.ClearSelection()
            For i = 1 To n
                Entities(ItemsToDelete(i)).Selected = True
            Next
            Entities.DeleteSelected()
            Invalidate()
        End If
    End Sub
#End Region

#Region "IMPORT FILE"
    Private Function getReader(fileName As String) As ReadFileAsync
        fileName = LCase(fileName)
        ' Matching is case-insensitive and on the name ending only; an unknown extension returns
        ' Nothing.
        If fileName.EndsWith("asc") Then
            Return New ReadASC(fileName)
        ElseIf fileName.EndsWith("stl") Then
            Return New ReadSTL(fileName)
        ElseIf fileName.EndsWith("obj") Then
            Return New ReadOBJ(fileName)
        ElseIf fileName.EndsWith("las") Then
            Return New ReadLAS(fileName)
        ElseIf fileName.EndsWith("3ds") Then
            Return New Read3DS(fileName)
        ElseIf fileName.EndsWith("igs") Then
            Return New ReadIGES(fileName)
        ElseIf fileName.EndsWith("iges") Then
            Return New ReadIGES(fileName)
        ElseIf fileName.EndsWith("stp") Then
            Return New ReadSTEP(fileName)
        ElseIf fileName.EndsWith("step") Then
            Return New ReadSTEP(fileName)
        ElseIf fileName.EndsWith("ifc") Then
            Return New ReadIFC(fileName)
        ElseIf fileName.EndsWith("ifczip") Then
            Return New ReadIFC(fileName)
        End If

        Return Nothing
    End Function
    ''' <summary>
    ''' With bOpen the file replaces the drawing; otherwise it is added, moved to ImportPoint and,
    ''' for Times above 1, passed to DoRectArray.
    ''' </summary>
    Public Function DoImport(ByVal bOpen As Boolean, ImportPoint As Point3D, ByVal Times As Integer) As Boolean
        On Error GoTo ErrorTrap
        Dim bImported As Boolean
        Dim ec As Integer
        Dim t As New Transformation()

        Dim firstPoint As Point3D = Nothing, secondPoint As Point3D = Nothing
        Dim MaxX As Double, MaxY As Double, MaxZ As Double
        Dim CopyPoint As Point3D

        ' Zero or negative counts are treated as a single copy.
        If Times <= 0 Then Times = 1

        ' Cleared so that only the newly imported entities get selected for the bounding box.
        Me.Entities.ClearSelection()
        drawingImportPoint = False
        If ImportFilterIndex = 0 Then
            DoImport = False
            Exit Function
        End If

        If Not IsFile(ImportFile) Then
            DoImport = False
            Exit Function
        End If

        If FileLen(ImportFile) = 0 Then
            DoImport = False
            Exit Function
        End If

        If Not bOpen Then
            ' Undo is pushed only after the file checks above, so every PushUndo here is matched
            ' by PushLast at ExitImport, which also runs when nothing was imported.
            PushUndo()
            RemoveQuadPlane()
            RemoveArrowAxis()
        Else
            Me.Clear()
            Me.Materials.Clear()
            Me.Entities.Clear()
        End If
        ' Entities at index lastItem and above are the ones this import added; the loops below use
        ' ec - 1 with ec starting at lastItem + 1 to reach exactly those.
        Dim lastItem As Integer = Me.Entities.Count

        ' Filter indexes differ from DoExport: 3 and 4 both go to ReadAutodesk, 7 and 8 to
        ' ReadSTEP, and anything else is chosen by extension.
        Select Case ImportFilterIndex
            Case 1
                Dim app As New MODReader(ImportFile)
                app.ReadMOD(Me, True)
                ClearSectionEntities()
            Case 2
                Dim w As New ReadSTL(ImportFile)
                w.DoWork()
                w.AddToScene(Me)
            Case 3, 4
                Dim w As New ReadAutodesk(ImportFile, Nothing, False)
                w.DoWork()
                w.AddToScene(Me)
            Case 5
                Dim xml As New XmlReader(ImportFile)
                xml.ReadXML(Me)
            Case 6
                Dim w As New ReadIGES(ImportFile)
                w.DoWork()
                w.AddToScene(Me)
            Case 7, 8
                Dim w As New ReadSTEP(ImportFile)
                w.DoWork()
                w.AddToScene(Me)
            Case Else
                If LCase(ImportFile).EndsWith("eye") Then
                    Dim fileContentType As contentType = contentType.GeometryAndTessellation
                    Dim w As New ReadFile(ImportFile, fileContentType)
                    StartWork(w)
                    SetView(viewType.Trimetric, True, AnimateCamera)
                Else
                    If bOpen Then Me.Clear()
                    Dim app As ReadFileAsync = Nothing
                    app = getReader(ImportFile)

                    StartWork(DirectCast(app, WorkUnit))
                    SetView(viewType.Trimetric, True, AnimateCamera)
                    ' This reader path skips layer, colour and placement handling and goes
                    ' straight to the zoom and undo step.
                    GoTo ExitImport
                End If
        End Select
        ' The readers may still be working; wait up to 30 seconds so the entity count below
        ' includes what they added.
        WaitBusy(30000)
        Me.Entities.Regen()
        Invalidate()

        ' Nothing was added: bImported stays False and placement is skipped.
        If Me.Entities.Count = lastItem Then
            GoTo ExitImport
        End If

        If Not bOpen Then
            For ec = lastItem + 1 To Me.Entities.Count
                Me.Entities(ec - 1).Selected = True
                Me.Entities(ec - 1).LayerName = UCase(m_CurrentLayer)
            Next
            GetSelectedEntitiesBox(firstPoint, secondPoint, MaxX, MaxY, MaxZ)
            ' Moves the lower corner of the imported box onto ImportPoint. Example: corner (5, 2,
            ' 0) and ImportPoint (100, 50, 0) give a shift of (95, 48, 0).
            t.Translation(ImportPoint.X - firstPoint.X, ImportPoint.Y - firstPoint.Y, ImportPoint.Z - firstPoint.Z)

            Me.Entities.ClearSelection()
            For ec = lastItem + 1 To Me.Entities.Count
                Me.Entities(ec - 1).TransformBy(t)
                Me.Entities(ec - 1).ColorMethod = colorMethodType.byLayer
                Me.Entities(ec - 1).Color = Color.Black
            Next
            Me.Entities.Regen()
            Invalidate()

            If Times > 1 Then
                ' Make a line and call for array points

                For ec = lastItem + 1 To Me.Entities.Count
                    Me.Entities(ec - 1).Selected = True
                Next
                CopyPoint = GetWorkingPlanePoint(ImportPoint).Clone
                ' The array line is 1.05 times MaxX long along X; MaxX = 40 gives 42.
                CopyPoint.X = CopyPoint.X + 1.05 * MaxX
                Dim tmpLine As New Line(GetWorkingPlanePoint(ImportPoint), CopyPoint)
                ' bPauseUndo is held True only around DoRectArray.
                bPauseUndo = True
                DoRectArray(tmpLine, Times, 1)
                Me.Entities.ClearSelection()
                ZoomFit()
                Invalidate()
                bPauseUndo = False
            End If
            bIsChanged = True
        Else
            For ec = lastItem + 1 To Me.Entities.Count
                Me.Entities(ec - 1).LayerName = UCase(m_CurrentLayer)
                Me.Entities(ec - 1).ColorMethod = colorMethodType.byLayer
                Me.Entities(ec - 1).Color = Color.Black
            Next
        End If
        bImported = True
ExitImport:
        ZoomFit()
        Invalidate()
        If Not bOpen Then
            PushLast()
            AddQuadPlane()
            DrawUCSAxes()
        End If
        DoImport = bImported

        Exit Function

ErrorTrap:
        If bOpen Then
            MsgBox("Open error:" & vbCrLf & Err.Description)
        Else
            MsgBox("Import error:" & vbCrLf & Err.Description)
        End If

        Resume Next
    End Function
#End Region
    Public Sub WaitBusy(mSec As Single)
        Dim starttime As Single, waittime As Single, t As Single
        t = mSec / 1000.0
        starttime = DateAndTime.Timer
        waittime = starttime + t
        ' DoEvents lets the UI and the background work keep running while waiting; the loop ends
        ' when the viewport is no longer busy or the time is up. DateAndTime.Timer counts seconds
        ' since midnight, hence the 86400 correction.
        Do While Me.IsBusy
            Windows.Forms.Application.DoEvents()
            If starttime > DateAndTime.Timer Then
                waittime = waittime - 86400
                starttime = starttime - 86400
            End If
            If waittime > DateAndTime.Timer Then
            Else
                Exit Do
            End If
        Loop
    End Sub
    Public Sub CopyIn()
        On Error GoTo ErrorTrap
        EndTextBoxes()
        ClearAll()
        If SelectedNumber() = 0 Then
            Exit Sub
        End If

        Dim answer As String = InputBox(g_oTranslator.GetText("COPY_IN_OFFSET") & " = ", g_oTranslator.GetText("COPY_IN"), CopyOffset)

        ' Cancel returns an empty string, which leaves the previous offset unchanged.
        If answer = "" Then
            Exit Sub
        End If
        ' ReplaceComma runs first so a decimal comma is accepted; the value stays in CopyOffset as
        ' the default for the next prompt, shared with CopyOut.
        CopyOffset = Val(ReplaceComma(answer))

        ' Method 1 is passed for the inner copy; CopyOut passes 2.
        Dim meth As Short = 1

        CopyInOut(CopyOffset, meth)

        Exit Sub
ErrorTrap:
        ShowErrorMessage(Err.Description, "Sub CopyIn", "DraftingViewportLayout.vb")
        Resume Next
    End Sub
    Public Sub CopyOut()
        On Error GoTo ErrorTrap
        EndTextBoxes()
        ClearAll()
        If SelectedNumber() = 0 Then
            Exit Sub
        End If

        Dim answer As String = InputBox(g_oTranslator.GetText("COPY_OUT_OFFSET") & " = ", g_oTranslator.GetText("COPY_OUT"), CopyOffset)

        If answer = "" Then
            Exit Sub
        End If
        CopyOffset = Val(ReplaceComma(answer))

        Dim meth As Short = 2

        CopyInOut(CopyOffset, meth)

        Exit Sub
ErrorTrap:
        ShowErrorMessage(Err.Description, "Sub CopyOut", "DraftingViewportLayout.vb")
        Resume Next
    End Sub
    Private Function CopyInOut(ByVal CopyOffset As Double, ByVal meth As Short) As Boolean
        On Error GoTo ErrorTrap
        Dim MyPoints As New List(Of Point3D)
        Dim mpX() As Double, mpY() As Double, mpZ() As Double
        Dim X() As Double, Y() As Double, Z() As Double
        Dim i, j As Integer
        Dim myPath As LinearPath
        Dim NewPoint As Boolean = False
        Dim dummyPoint As New Point3D

        ' check for 0 offset
        If CopyOffset = 0 Then
            CopyInOut = False
            Exit Function
        End If

        ' Deleting variables
        Erase ItemsToDelete
        Points2D.Clear()
        ReDim MyShapePoints(0), MyEntN(0), MyParent(0)
        ReDim mpX(0), mpY(0), mpZ(0)
        ReDim X(0), Y(0), Z(0)

        ' Save original coords
        If GetSelectedShapes(MyShapePoints, MyEntN, MyParent) > 0 Then
            PushUndo()
            For j = 1 To UBound(MyShapePoints)
                MyPoints = MyShapePoints(j)

                ' Only closed outlines are offset; open ones are left alone.
                If IsClosed(MyPoints) And MyPoints.Count > 0 Then
                    ' The arrays are 1-based: mpX(1 To Count - 1) takes points 0 to Count - 2,
                    ' leaving out the last point. Example: a closed square stored as 5 points
                    ' fills mpX(1) to mpX(4).
                    i = MyPoints.Count - 1
                    ReDim mpX(i), mpY(i), mpZ(i)
                    For i = 1 To MyPoints.Count - 1
                        mpX(i) = MyPoints(i - 1).X
                        mpY(i) = MyPoints(i - 1).Y
                        mpZ(i) = MyPoints(i - 1).Z

                        dummyPoint = New Point3D()
                        dummyPoint.X = mpX(i)
                        dummyPoint.Y = mpY(i)
                        dummyPoint.Z = mpZ(i)

                        ' The offset is computed in working plane coordinates and converted back
                        ' with GetRealPlanePoint, so it follows the UCS rather than the world
                        ' axes.
                        dummyPoint = GetWorkingPlanePoint(dummyPoint)
                        mpX(i) = dummyPoint.X
                        mpY(i) = dummyPoint.Y
                        mpZ(i) = dummyPoint.Z

                    Next
                    ' compute copy in out
                    If oMath.CopyInOut(CopyOffset, meth, mpX, mpY, mpZ, X, Y, Z) Then
                        NewPoint = True
                        MyPoints.Clear()
                        For i = 1 To UBound(X)
                            dummyPoint = New Point3D()
                            dummyPoint.X = X(i)
                            dummyPoint.Y = Y(i)
                            dummyPoint.Z = Z(i)

                            dummyPoint = GetRealPlanePoint(dummyPoint)
                            MyPoints.Add(dummyPoint)
                        Next
                        ' Add first point to close the pline
                        MyPoints.Add(MyPoints(0))
                        myPath = New LinearPath(MyPoints)
                        myPath.LineWeight = m_CurrentLineWeight
                        myPath.LineWeightMethod = colorMethodType.byLayer
                        Entities.Add(myPath, m_CurrentLayer, m_CurrentColor)
                        Invalidate()
                        bIsChanged = True
                    End If

                End If
            Next
            If Not NewPoint Then PushLast()
        Else
            ClearAll()
        End If

        If NewPoint Then
            Entities.ClearSelection()
            Invalidate()
            PushLast()
        End If


        CopyInOut = NewPoint
        Exit Function
ErrorTrap:
        ShowErrorMessage(Err.Description, "Function CopyInOut", "DraftingViewportLayout.vb")
        Resume Next
    End Function

    Public Sub InitUCS()
        On Error GoTo ErrorTrap
        If UCS_ON Then
            ' these should be the bottom left corner and any other point of the working plane
            ' in NEMUS 3D it is X=20 Y=0 Z=0
            UCS_X1 = 0 : UCS_Y1 = 0 : UCS_Z1 = 0
            ' The second point lies 20 units along X from the origin and fixes the X axis
            ' direction.
            UCS_X2 = 20 : UCS_Y2 = 0 : UCS_Z2 = 0

            'screen parallel to X is always horizontal: direction of U/V axes if positive or negative
            U_Sign = 1
            'screen parallel to Y is always vertical: direction of U/V axes if positive or negative
            V_Sign = 1

            mPlane.Origin = New Point3D(UCS_X1, UCS_Y1, UCS_Z1)

            DrawUCSAxes()
        End If

        Exit Sub
ErrorTrap:
        ShowErrorMessage(Err.Description, "Sub InitUCS", "DraftingViewportLayout.vb")
        Resume Next
    End Sub

    ''' <summary>
    ''' Rotates the UCS X axis about the UCS origin by RotateAngle degrees; a zero angle returns
    ''' without redrawing.
    ''' </summary>
    Private Sub RotateOrigin(ByVal RotateAngle As Double)
        On Error GoTo ErrorTrap
        Dim OriginScreen As Point3D = Nothing, XPointScreen As Point3D = Nothing, XPointReal As Point3D = Nothing
        Dim XAxisAngle As Double = 0#

        ' should avoid error on window size
        ' after moving NEMUS 3D window - points are in wrong place !

        If RotateAngle = 0 Then
            ' nothing to rotate
            Exit Sub
        End If

        ' in NEMUS 3D on the screen parallel to X axis there is always X direction screen,
        ' instead on the screen parallel to Y axis there is always Y screen direction.
        ' For that reason changing from X or Y screen on X or Y real absolute coordinates we
        ' have the following formulas for U/V coordinates system:
        ' U = X * u_sign   ('u_sign = +1.0 or -1.0)
        ' V = Y * v_sign   ('v_sign = +1.0 or -1.0)
        ' Absolute to screens coordinates translate function:
        OriginScreen = GetWorkingPlanePoint(New Point3D(UCS_X1, UCS_Y1, UCS_Z1))
        XPointScreen = GetWorkingPlanePoint(New Point3D(UCS_X2, UCS_Y2, UCS_Z2))

        oMath.LineInclination(XPointScreen.X, XPointScreen.Y, OriginScreen.X, OriginScreen.Y, XAxisAngle)

        ' RotateAngle is added to the current screen angle of the X axis; the new X point is then
        ' placed 20 units from the origin at that angle.
        XAxisAngle = XAxisAngle + RotateAngle

        '20 is an exaggerate value: maybe an higher value for unit_lenght is correct

        oMath.PolarPoint(OriginScreen.X, OriginScreen.Y, 20, XAxisAngle, XPointScreen.X, XPointScreen.Y)

        XPointReal = GetRealPlanePoint(New Point3D(XPointScreen.X, XPointScreen.Y, XPointScreen.Z))
        UCS_X2 = XPointReal.X
        UCS_Y2 = XPointReal.Y
        UCS_Z2 = XPointReal.Z
        ' Note: mplane has the entire plane rotated around mplane.axisz and
        ' after the axis  x and y remain the original respect to the plane
        ' see the help system in order to avoid any error

        Dim TransMatrix As New Transformation
        ' Set rotation matrix - from degrees to radians
        TransMatrix.Rotation(oMath.DegreesToRadians(XAxisAngle), mPlane.AxisZ)

        mPlane.TransformBy(TransMatrix)
        ' The origin is set again after the transform so the rotation about AxisZ cannot move it
        ' away from UCS point 1.
        mPlane.Origin = New Point3D(UCS_X1, UCS_Y1, UCS_Z1)

        DrawUCSAxes()
        RemoveQuadPlane()
        AddQuadPlane()
        Invalidate()
        Exit Sub
ErrorTrap:
        ShowErrorMessage(Err.Description, "Sub RotateOrigin", "DraftingViewportLayout.vb")
        Resume Next
    End Sub

    Private Sub SetNewUCSOrigin(ByVal MyPoint As Point3D)
        On Error GoTo ErrorTrap

        ' Find the distance from original origin point to xaxis2 and keep it on the translation

        Dim DistanceX As Double, DistanceY As Double, DistanceZ As Double

        ' The offset from origin to X point is kept so the axis direction and length survive the
        ' move. Example: origin (0, 0, 0), X point (20, 0, 0) and new origin (10, 5, 0) give an X
        ' point of (30, 5, 0).
        DistanceX = UCS_X2 - UCS_X1
        DistanceY = UCS_Y2 - UCS_Y1
        DistanceZ = UCS_Z2 - UCS_Z1
        UCS_X1 = MyPoint.X
        UCS_Y1 = MyPoint.Y
        UCS_Z1 = MyPoint.Z
        UCS_X2 = MyPoint.X + DistanceX
        UCS_Y2 = MyPoint.Y + DistanceY
        UCS_Z2 = MyPoint.Z + DistanceZ

        mPlane.Origin = New Point3D(UCS_X1, UCS_Y1, UCS_Z1)
        DrawUCSAxes()
        RemoveQuadPlane()
        AddQuadPlane()
        Invalidate()

        Exit Sub

ErrorTrap:
        ShowErrorMessage(Err.Description, "Sub SetNewUCSOrigin", "DraftingViewportLayout.vb")
        Resume Next
    End Sub

    ''' <summary>
    ''' Returns the UCS axis length in drawing units and may shrink AxisPixelSize through ByRef. Pix
    ''' is the drawing length of one pixel along the viewport diagonal. Example: Pix = 2 turns 60
    ''' pixels into 15 and returns 30; Pix = 4 gives 7.5, rounded to 8 and raised to 10, returning
    ''' 40. The result never exceeds 50, and a zero-size viewport returns 20.
    ''' </summary>
    Private Function PixelSize(ByRef AxisPixelSize As Long) As Double
        ' this function checks the dimension on the screen of the three axes on the screen
        ' equivalent to 20 mm in real space.
        ' the function returns the pixelsize and if the extension of the UCS axis on the screen
        ' is too short respect to the suggested pixelsize
        ' it changes the pixelsize for UCS decreasing proportionally to
        ' the ratio with respect to a fixed value (=0.5)
        On Error Resume Next
        Dim Pix As Double

        ' Only the first viewport is measured.
        Dim mp2 As Viewport = Viewports(0).Clone()
        Dim dy, dX, R, M1, M2 As Double

        ' available pixels for client area
        dy = mp2.Size().Height
        dX = mp2.Size().Width
        ' at first we have to compute how much is the unit lenght in the real space in millimeters.

        ' Get screen points
        Dim OriginScreen As System.Drawing.Point = New System.Drawing.Point(0, 0), VectorEndScreen As System.Drawing.Point = New System.Drawing.Point(dX, dy)
        Dim OriginReal As Point3D = Nothing, VectorEndReal As Point3D = Nothing

        ScreenToPlane(OriginScreen, mPlane, OriginReal)
        ScreenToPlane(VectorEndScreen, mPlane, VectorEndReal)

        ' compute screen and real diagonals
        ' all on the screen parallel to X has the same dY difference of coordinates
        ' so all the values are always the same
        R = Sqrt(dX ^ 2 + dy ^ 2)       ' diagonal expressed in pixels
        M1 = OriginReal.DistanceTo(VectorEndReal)    ' diagonal expressed in millimeters

        If R <> 0 Then
            Pix = M1 / R                ' pixel size for axis on the screen
            If Pix > 0.5 Then        ' for 2D drawing we need a bit of better resolution
                AxisPixelSize = AxisPixelSize / (Pix / 0.5)    ' decreases axis dimensions: for 800 x 600 screen resolution = 1280*1024 a value of 60 gives 20 mm
                If AxisPixelSize < 10 Then
                    AxisPixelSize = 10    'assume this is the minimum axis dimension for a 13 inches screen
                End If
            End If
            M2 = AxisPixelSize * Pix      ' Unit lenght for the axis is the pixel length for axis on the screen
            If M2 > 50 Then
                M2 = 50 ' decreases this value
            End If
        Else
            M2 = 20    ' set default axis dimension for error
        End If

        PixelSize = M2
    End Function
End Class
End Namespace
