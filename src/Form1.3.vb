' Handles the form's file loading, printing, view and sketch-plane commands by driving
' viewportLayout1 and keeping the menu check flags in step with it. file_open picks a load path
' from the dialog's filter index: a native read, a STEP read that converts solids to meshes, or an
' import. Except for STEP, it then resets the view to top with the quad plane and UCS axes.
' Printing starts in file_print, which either starts the hidden-lines worker hdlView1 or opens a
' preview; printDocument1_PrintPage then lays out the page top-down, passing a running nextY
' through PrintPageVector or PrintPageRaster, and both frame their view with DrawViewFrame. The
' sketch commands choose a working plane from the edge, entity or face selection in a fixed
' priority order, and fall back to face picking or the object manipulator. Most routines trap
' errors with On Error, report them through ShowErrorMessage and resume at the next statement.
Imports System.Collections.Generic
Imports devDept.Eyeshot
Imports devDept.Graphics
Imports devDept.Eyeshot.Entities
Imports devDept.Eyeshot.Translators
Imports devDept.Geometry
Imports devDept.Eyeshot.Control
Imports System.Runtime.InteropServices
Imports System.Security
Imports devDept.Serialization

Imports devDept.CommonControls

Imports EdgeGrinding.DraftingViewportLayoutNameSpace


Partial Public Class Form1
    Inherits System.Windows.Forms.Form

#Region " Windows Form Designer generated code "

#End Region

#Region " Code "

    'Pens

    Private Sub file_open()
        ' On any error the handler reports it and Resume Next continues with the statement after
        ' the one that failed, so one failed step does not stop the remaining reset and view
        ' steps.
        On Error GoTo ErrorHandler

        Dim DoCancel As Boolean
        Dim openDXF As New OpenFileDialog
        Dim strFilter As String

        strFilter = "DXF files|*.DXF"

        With openDXF
            .Filter = strFilter
            .Multiselect = False
            .AddExtension = True
            .CheckFileExists = True
            .CheckPathExists = True
            If .ShowDialog = DialogResult.OK Then

                ' Each case below does its own save prompt; DoCancel is filled ByRef by
                ' AskForSave, and a cancel leaves the current model untouched by returning before
                ' anything is read.
                Select Case .FilterIndex

                    Case 2
                        ' The prompt comes before any clearing, so unsaved work can still be saved
                        ' from the current scene.
                        If viewportLayout1.bIsChanged = True Then
                            AskForSave(DoCancel)
                            If DoCancel = True Then Exit Sub
                        End If

                        ' The layout is emptied fully (entities, materials, undo history, hidden
                        ' vertices, last-file record) before reading, so nothing from the previous
                        ' model mixes into the one being loaded.
                        viewportLayout1.ClearAll()
                        viewportLayout1.Materials.Clear()
                        viewportLayout1.Entities.Clear()
                        viewportLayout1.DisableSelection()

                        viewportLayout1.ClearUndoRedo()

                        viewportLayout1.HidenEntitiesVertices = Nothing

                        viewportLayout1.DeleteLastFile()

                        ' The flag is reset before the read, so the freshly loaded model starts
                        ' out as unmodified.
                        viewportLayout1.bIsChanged = False

                        Dim reader As MODReader = New MODReader(.FileName)
                        reader.ReadMOD(viewportLayout1, True)

                        viewportLayout1.ClearSectionEntities()

                        ' Only this path records the file name as the current document; the title
                        ' bar shows it after the application name.
                        g_CurrentFileName = .FileName

                        MyBase.Text = sAppName & " - " & g_CurrentFileName


                    Case 7 'STEP
                        Application.DoEvents()

                        viewportLayout1.ClearAllSelection()

                        If viewportLayout1.bIsChanged = True Then
                            AskForSave(DoCancel)
                            If DoCancel = True Then Exit Sub
                        End If

                        ' ReadSTEP runs synchronously through DoWork here, so its Entities and Log
                        ' can be read right after.
                        Dim readSTEP As ReadSTEP = New ReadSTEP(.FileName, False)
                        readSTEP.DoWork()
                        Dim logString As String = readSTEP.Log.ToString()
                        If Not (readSTEP.Entities Is Nothing) Then
                            For Each ent As Entity In readSTEP.Entities
                                ' Solid3D entities are tessellated and rebuilt as Solid meshes
                                ' before being added; if the conversion gives Nothing, that entity
                                ' is skipped. Color method and color are copied over so the mesh
                                ' looks like its source. All other entity types are added
                                ' unchanged.
                                If TypeOf ent Is Solid3D Then
                                    Dim solid As Solid3D = CType(ent, Solid3D)
                                    Dim msh As Solid = solid.ConvertToMesh(0.001, 1, CType(5, Mesh.natureType), True).ConvertToSolid()
                                    If Not (msh Is Nothing) Then
                                        msh.ColorMethod = ent.ColorMethod
                                        msh.Color = ent.Color
                                        viewportLayout1.Entities.Add(msh)
                                    End If
                                Else
                                    viewportLayout1.Entities.Add(ent)
                                End If
                            Next ent
                            viewportLayout1.ZoomFit()

                            viewportLayout1.Invalidate()
                        Else
                            ' When the reader returns no entity list, its log explains why; an
                            ' empty log is replaced by a fixed message so the box is never blank.
                            If logString = "" Then logString = "No entities found"
                            MsgBox(logString)
                        End If

                        ' The STEP path returns here, so the Init, top view and quad-plane steps
                        ' after the Select are skipped and the camera stays where ZoomFit left it.
                        Exit Sub

                    Case Else
                        Application.DoEvents()

                        viewportLayout1.EndTextBoxes()
                        viewportLayout1.ClearAll()
                        viewportLayout1.DisableSelection()

                        viewportLayout1.ImportFile = .FileName
                        viewportLayout1.ImportFilterIndex = 3 'set Alibre Design format as default in the dialog box

                        If viewportLayout1.bIsChanged = True Then
                            AskForSave(DoCancel)
                            If DoCancel = True Then Exit Sub
                        End If

                        Application.DoEvents()

                        ' Clearing the variable does not end the With block, which keeps its own
                        ' reference to the dialog.
                        openDXF = Nothing

                        ' The import is placed at the origin with criteria 1, and the layout is
                        ' cleared right after DoImport returns.
                        viewportLayout1.drawingImportPoint = True
                        Dim importPoint As New Point3D(0, 0, 0)
                        Dim criteria As Integer = 1
                        viewportLayout1.DoImport(True, importPoint, criteria)
                        viewportLayout1.ClearAll()


                        MyBase.Focus()

                        ' An import does not become the current document: the file name is emptied
                        ' and the title shows only the application name.
                        g_CurrentFileName = ""

                        MyBase.Text = sAppName

                End Select

                ' Shared tail for the native-read and import paths: reinitialise the layout, mark
                ' the XY plane as checked and the face plane as unchecked in the menu, and switch
                ' to a top view.
                viewportLayout1.Init()
                XYChecked = True
                FaceChecked = False
                MenuCheck("view_plane_xy", XYChecked)
                MenuCheck("view_plane_by_face", FaceChecked)
                viewportLayout1.SetView(viewType.Top, True, viewportLayout1.AnimateCamera)
                viewportLayout1.DrawUCSAxes()

                Application.DoEvents()
                viewportLayout1.ClearAllSelection()

                ' The quad plane is added after selection is cleared, and the UCS axes are drawn
                ' again afterwards before a final repaint.
                viewportLayout1.AddQuadPlane()
                viewportLayout1.DrawUCSAxes()
                viewportLayout1.Invalidate()
            End If
        End With

        Exit Sub

ErrorHandler:
        ShowErrorMessage(Err.Description, "Sub file_open", "Form1.vb")
        Resume Next
    End Sub

    Private Sub ReadSTL(ByVal p1 As String)
        On Error GoTo ErrorHandler

        Exit Sub

ErrorHandler:
        ShowErrorMessage(Err.Description, "Sub ReadSTL", "Form1.vb")
        Resume Next
    End Sub

    Private Sub ReadSTL(ByVal viewportLayout As ViewportLayout)
        On Error GoTo ErrorHandler

        Exit Sub

ErrorHandler:
        ShowErrorMessage(Err.Description, "Sub ReadSTL", "Form1.vb")
        Resume Next
    End Sub

    Private Sub viewportLayout1_WorkCompleted(ByVal sender As Object, ByVal e As WorkCompletedEventArgs) Handles viewportLayout1.WorkCompleted
        On Error GoTo ErrorHandler


        ' Work units finish here after running through StartWork; the type of the unit decides
        ' what follows.
        If TypeOf e.WorkUnit Is ReadFileAsync Then
            Dim r As ReadFileAsync = CType(e.WorkUnit, ReadFileAsync)
            ' Async is turned off so the read entities are already in the scene when ZoomFit runs
            ' on the next line.
            Dim regenOpt As RegenOptions = New RegenOptions()
            regenOpt.Async = False
            r.AddToScene(viewportLayout1, regenOpt, False, Nothing)
            ' Marking the layout as changed makes a later close or open ask to save the loaded
            ' data.
            viewportLayout1.bIsChanged = True 'force the save work
            viewportLayout1.ZoomFit()

        ElseIf TypeOf e.WorkUnit Is Regeneration Then

            ' Bounding boxes are updated first so ZoomFit frames the regenerated geometry rather
            ' than stale extents.
            viewportLayout1.Entities.UpdateBoundingBox()
            viewportLayout1.ZoomFit()

        End If

        Exit Sub

ErrorHandler:
        ShowErrorMessage(Err.Description, "Sub WorkCompleted", "Form1.vb")
        Resume Next
    End Sub

    Private Sub file_print()
        On Error GoTo ErrorHandler

        ' The clone's camera is placed at (320, 0, 160) with a 90-degree rotation about Z and a
        ' perspective projection; print mode 1 then shifts it by 50 in X and Y.
        secondViewport = CType(viewportLayout1.Viewports(0).Clone(), Viewport)
        secondViewport.Camera = New Camera(New Point3D(320, 0, 160), 600, New Quaternion(Vector3D.AxisZ, 90), projectionType.Perspective, 50, 1)

        ' creating the worker object that will draw the hidden lines view.
        If PrintMode = 0 Then
            ' Mode 0 prints vector hidden lines: the worker is built from the first viewport with
            ' pens PenSilho, PenEdge and PenWire, and runs as a work unit. PrintPageVector later
            ' reads hdlView1, so it must exist before a vector page is printed.
            hdlView1 = New MyHiddenLinesViewPrint(New HiddenLinesViewSettings(viewportLayout1.Viewports(0), viewportLayout1, 0.1, True, PenSilho, PenEdge, PenWire, False))
            viewportLayout1.StartWork(hdlView1)
        ElseIf PrintMode = 1 Then
            secondViewport.Camera.Move(50, 50, 0)
            Me.Print()
        End If

        Exit Sub

ErrorHandler:
        ShowErrorMessage(Err.Description, "Sub file_print", "Form1.vb")
        Resume Next
    End Sub

    ''' <summary>
    ''' Shows a preview of PrintDocument1; the preview raises PrintPage to render each page. Any
    ''' exception from the dialog is shown as a message box and not rethrown.
    ''' </summary>
    Public Sub Print()
        Dim dlg As New PrintPreviewDialog()
        dlg.Document = PrintDocument1
        ' With the origin at the margins, page coordinates start at the margin's top-left corner,
        ' which is why PrintPage sets the printable rectangle's X and Y to zero.
        PrintDocument1.OriginAtMargins = True

        Try
            dlg.ShowDialog()
        Catch ex As Exception
            MessageBox.Show(ex.Message)
        End Try
    End Sub

    Private Sub printDocument1_PrintPage(ByVal sender As Object, ByVal e As System.Drawing.Printing.PrintPageEventArgs) Handles PrintDocument1.PrintPage

        On Error GoTo ErrorHandler

        ' Rectangle printable area
        Dim printable As RectangleF = e.MarginBounds
        printable.X = 0
        printable.Y = 0

        ' Main Title
        Dim verticalOffset As Integer = 0
        Dim str As String = "Printing"
        Dim fnt As New Font(Me.Font.FontFamily, 30, FontStyle.Regular)
        Dim stringSize As SizeF = e.Graphics.MeasureString(str, fnt)
        ' verticalOffset is still 0 here, so nextY starts at printable.Top; the title height plus
        ' 20, and then the subtitle height plus 60, are added below it.
        Dim nextY As Single = printable.Top + verticalOffset \ 2

        verticalOffset = 60
        nextY += stringSize.Height + 20

        ' Subtitle
        Dim subtitleFont As Font
        subtitleFont = New Font(Me.Font.FontFamily, 12, FontStyle.Regular)
        str = "This sample demonstrates how to draw different views of the same model in the proper page area."
        stringSize = e.Graphics.MeasureString(str, subtitleFont)
        nextY += stringSize.Height + verticalOffset

        ' The frame for each view sits this many units outside the drawing rectangle on every
        ' side.
        Dim marginFromBorder As Integer = 5

        ' Drawing coordinates of views with the same scale and no space between them
        If PrintMode = 0 Then
            ' nextY is passed ByRef, and each printer adds 200 (its view height) to it so any
            ' later content starts below the view.
            PrintPageVector(sender, e, nextY, verticalOffset, printable, marginFromBorder)
        Else
            PrintPageRaster(sender, e, nextY, verticalOffset, printable, marginFromBorder)
        End If

        ' some help text
        Dim helpFont As Font = New Font(Me.Font.FontFamily, 20, FontStyle.Bold)
        str = "Window opening details"
        Dim helpTextSize As SizeF = e.Graphics.MeasureString(str, helpFont)

        ' other details
        nextY += 2 * (marginFromBorder + verticalOffset)
        str = "Lorem ipsum dolor sit amet, consectetur adipisicing elit, sed do eiusmod tempor incididunt ut labore et dolore magna aliqua. Ut enim ad minim veniam, quis nostrud exercitation ullamco laboris nisi ut aliquip ex ea commodo consequat. Duis aute irure dolor in reprehenderit in voluptate velit esse cillum dolore eu fugiat nulla pariatur. Excepteur sint occaecat cupidatat non proident, sunt in culpa qui officia deserunt mollit anim id est laborum."
        ' The three fonts created in this routine are released here; if an earlier step fails,
        ' Resume Next still reaches these lines.
        fnt.Dispose()
        subtitleFont.Dispose()
        helpFont.Dispose()

        Exit Sub

ErrorHandler:
        ShowErrorMessage(Err.Description, "Sub printDocument1_PrintPage", "Form1.vb")
        Resume Next
    End Sub


    Private Sub PrintPageVector(ByVal sender As Object, ByVal e As System.Drawing.Printing.PrintPageEventArgs, ByRef nextY As Single, ByVal verticalOffset As Integer, ByVal printable As RectangleF, ByVal marginFromBorder As Integer)
        On Error GoTo ErrorHandler

        ' The view box spans the printable width less 20 and is 200 units tall at the current
        ' nextY. PrintRect is set before the frame and the worker output are drawn, so both use
        ' the same box.
        hdlView1.PrintRect = New RectangleF(printable.Left, nextY, printable.Width - 20, 200)
        DrawViewFrame(e.Graphics, "First View", hdlView1.PrintRect, marginFromBorder)
        ' The hidden-lines worker draws its result into PrintRect on the page graphics.
        hdlView1.Print(e)
        nextY += 200

        Exit Sub

ErrorHandler:
        ShowErrorMessage(Err.Description, "Sub PrintPageVector", "Form1.vb")
        Resume Next
    End Sub


    Private Sub PrintPageRaster(ByVal sender As Object, ByVal e As System.Drawing.Printing.PrintPageEventArgs, ByRef nextY As Single, ByVal verticalOffset As Integer, ByVal printable As RectangleF, ByVal marginFromBorder As Integer)
        On Error GoTo ErrorHandler

        Dim firstRect As RectangleF = New RectangleF(printable.Left, nextY, printable.Width - 20, 200)
        ' making bitmap images better by asking for more pixels
        Dim firstImage As Bitmap = viewportLayout1.RenderToBitmap(New Size(CInt(firstRect.Width) * 4, CInt(firstRect.Height) * 4))
        Dim firstScaledSize As Size
        ScaleImageSizeToPrintRect(firstRect, firstImage.Size, firstScaledSize)
        DrawViewFrame(e.Graphics, "First View", firstRect, marginFromBorder)

        ' Bicubic interpolation applies to the downscale in DrawImage; the scaled image is centred
        ' in the box by splitting the unused width and height equally on both sides.
        e.Graphics.InterpolationMode = System.Drawing.Drawing2D.InterpolationMode.HighQualityBicubic
        e.Graphics.DrawImage(firstImage, CInt(firstRect.Left + (firstRect.Width - firstScaledSize.Width) / 2), CInt(firstRect.Top + (firstRect.Height - firstScaledSize.Height) / 2), firstScaledSize.Width, firstScaledSize.Height)
        ' The rendered bitmap is disposed as soon as it has been drawn onto the page.
        firstImage.Dispose()
        nextY += 200

        Dim viewport As Viewport = viewportLayout1.Viewports(0)
        viewportLayout1.Viewports(0) = viewport
        viewportLayout1.Refresh()

        Exit Sub

ErrorHandler:
        ShowErrorMessage(Err.Description, "Sub PrintPageRaster", "Form1.vb")
        Resume Next
    End Sub

    ' Scales image to fit that to the output rectangle (printer rectangle)
    ' Preserves image aspect ratio.
    Private Sub ScaleImageSizeToPrintRect(ByVal printRect As RectangleF, ByVal imageSize As Size, ByRef scaledSize As Size)
        On Error GoTo ErrorHandler

        Dim w As Double
        Dim h As Double
        ' A zero image width makes this division fail, and the handler then reports and resumes.
        Dim m As Double = printRect.Width / imageSize.Width
        w = imageSize.Width * m
        h = imageSize.Height * m
        If h > printRect.Height Then
            m = printRect.Height / h
            w *= m
            h *= m
        End If
        scaledSize = New Size(CInt(Math.Truncate(w)), CInt(Math.Truncate(h)))

        Exit Sub

ErrorHandler:
        ShowErrorMessage(Err.Description, "Sub ScaleImageSizeToPrintRect", "Form1.vb")
        Resume Next
    End Sub

    ' Draws top label and a square for the three view
    Private Sub DrawViewFrame(ByVal graphics As Graphics, ByVal title As String, ByVal printRect As RectangleF, ByVal marginFromBorder As Integer)
        On Error GoTo ErrorHandler

        ' Draw rectangle area with some white space around
        Dim sq As Rectangle = New Rectangle(CInt(printRect.X - marginFromBorder), CInt(printRect.Y - marginFromBorder), CInt(printRect.Width + 2 * marginFromBorder), CInt(printRect.Height + 2 * marginFromBorder))
        Dim titleSize As SizeF = graphics.MeasureString(title, Me.Font)

        ' Draw view title
        graphics.DrawString(title, Me.Font, Brushes.Black, CSng(sq.Left + sq.Width / 2 - titleSize.Width / 2), sq.Top - titleSize.Height)
        ' Draw shadow
        graphics.FillRectangle(Brushes.LightGray, sq.Left + 10, sq.Top + 10, sq.Width, sq.Height)
        ' Fill area with while color to hide possible grid patterns.
        graphics.FillRectangle(Brushes.White, sq)
        ' Draw border
        Dim pen As Pen = New Pen(Color.Gray, 1)
        graphics.DrawRectangle(pen, sq)
        pen.Dispose()

        Exit Sub

ErrorHandler:
        ShowErrorMessage(Err.Description, "Sub DrawViewFrame", "Form1.vb")
        Resume Next
    End Sub

    Private Sub file_page_setup()
        On Error GoTo ErrorHandler

        Dim pageSetupDialog1 As PageSetupDialog = New PageSetupDialog()

        pageSetupDialog1.Document = PrintDocument1
        pageSetupDialog1.AllowMargins = True

        ' The dialog edits the page settings on the document passed in, and OK writes that
        ' document back to PrintDocument1.
        If pageSetupDialog1.ShowDialog() = DialogResult.OK Then PrintDocument1 = pageSetupDialog1.Document

        Exit Sub

ErrorHandler:
        ShowErrorMessage(Err.Description, "Sub file_page_setup", "Form1.vb")
        Resume Next
    End Sub


    Public Shared Sub SetBackgroundStyleAndColor(ByVal viewportLayout As ViewportLayout)
        On Error GoTo ErrorHandler

        ' Display mode 4 gets a solid background and returns early, so
        ' CompileUserInterfaceElements runs only for the gradient branch.
        Select Case viewportLayout.DisplayMode
            Case CType(4, displayType)
                viewportLayout.Background.StyleMode = backgroundStyleType.Solid
                viewportLayout.Background.TopColor = Color.FromArgb(210, 208, 185)
                Exit Sub
        End Select

        ' Every other display mode uses a vertical gradient from the top color down to WhiteSmoke.
        viewportLayout.Background.StyleMode = backgroundStyleType.LinearGradient
        viewportLayout.Background.BottomColor = Color.WhiteSmoke
        viewportLayout.Background.TopColor = Color.FromArgb(102, 163, 210)

        viewportLayout.CompileUserInterfaceElements()

        Exit Sub

ErrorHandler:
        ShowErrorMessage(Err.Description, "Sub SetBackgroundStyleAndColor", "Form1.vb")
        Resume Next
    End Sub

    Private Sub ChangeView()
        On Error GoTo ErrorHandler

        ' All four plane check flags and their menu items are cleared first; the branch below then
        ' checks exactly one.
        XYChecked = False
        MenuCheck("view_plane_xy", XYChecked)
        YZChecked = False
        MenuCheck("view_plane_yz", YZChecked)
        ZXChecked = False
        MenuCheck("view_plane_zx", ZXChecked)
        FaceChecked = False
        MenuCheck("view_plane_by_face", FaceChecked)

        ' Is compares references, so a branch matches only when mPlane is the same object as the
        ' shared Plane.XY, Plane.YZ or Plane.ZX. Any other plane, including a copy with the same
        ' values, goes to the face branch.
        If viewportLayout1.mPlane Is Plane.XY Then
            XYChecked = True
            MenuCheck("view_plane_xy", XYChecked)
            viewportLayout1.SetView(viewType.Top, False, True)
        ElseIf viewportLayout1.mPlane Is Plane.YZ Then
            YZChecked = True
            MenuCheck("view_plane_yz", YZChecked)
            viewportLayout1.SetView(viewType.Right, False, True)
        ElseIf viewportLayout1.mPlane Is Plane.ZX Then
            ZXChecked = True
            MenuCheck("view_plane_zx", ZXChecked)
            viewportLayout1.SetView(viewType.Front, False, True)
        Else

            FaceChecked = True

            ' For a face plane the view changes only while UCS_ON is off; with the UCS on, the
            ' camera is left as it is and only the menu check changes.
            If viewportLayout1.UCS_ON = False Then
                viewportLayout1.SetView(viewportLayout1.MyViewType, False, True)
            End If

            MenuCheck("view_plane_by_face", FaceChecked)
        End If
        LibApi.Sleep(30)


        viewportLayout1.Focus()
        Exit Sub

ErrorHandler:
        ShowErrorMessage(Err.Description, "Sub ChangeView", "Form1.vb")
        Resume Next
    End Sub

    Private Sub viewportLayout1_MouseWheel(ByVal sender As Object, ByVal e As System.Windows.Forms.MouseEventArgs) Handles viewportLayout1.MouseWheel
        ' All errors are ignored here, so a failed zoom step goes on with the next statement.
        On Error Resume Next

        ' The step size is changed only while Shift is held alone (no Ctrl or Alt); any other
        ' wheel move just resets ZoomAmount to its default, removes highlights and repaints.
        If ((oMouseViewportLayout1.KeyShift()) And (Not oMouseViewportLayout1.KeyControl()) And (Not oMouseViewportLayout1.KeyAlt())) Then
            ' A positive Delta zooms in, and the step doubles on each Shift-wheel notch up to a
            ' limit of 10000, e.g. 8000 becomes 16000 and is clamped to 10000. When
            ' TextBoxMaxIndex is not 0 the default step is used.
            If (e.Delta > 0) Then
                '//View Begin

                If viewportLayout1.TextBoxMaxIndex = 0 Then
                    If ((oMouseViewportLayout1.KeyShift()) And (Not oMouseViewportLayout1.KeyControl()) And (Not oMouseViewportLayout1.KeyAlt())) Then
                        ZoomAmount *= 2
                        If ZoomAmount > 10000 Then ZoomAmount = 10000
                    Else
                        ZoomAmount = ZoomAmountDefault
                    End If
                Else
                    ZoomAmount = ZoomAmountDefault
                End If

                viewportLayout1.DeHighlightAll()

                ' ZoomInOutOn is on only around the zoom call itself and is cleared again before
                ' the repaint.
                viewportLayout1.ZoomInOutOn = True

                viewportLayout1.ZoomIn(ZoomAmount)

                viewportLayout1.ZoomInOutOn = False

                viewportLayout1.Invalidate()

                '//View End
            Else
                '//View Down

                If viewportLayout1.TextBoxMaxIndex = 0 Then
                    If ((oMouseViewportLayout1.KeyShift()) And (Not oMouseViewportLayout1.KeyControl()) And (Not oMouseViewportLayout1.KeyAlt())) Then
                        ' Halving goes through CInt, which rounds half to even: 3 becomes 2 and 1
                        ' becomes 0, which is then raised to the lower limit of 1.
                        ZoomAmount = CInt(ZoomAmount / 2)
                        If ZoomAmount < 1 Then ZoomAmount = 1
                    Else
                        ZoomAmount = ZoomAmountDefault
                    End If
                Else
                    ZoomAmount = ZoomAmountDefault
                End If

                viewportLayout1.DeHighlightAll()

                viewportLayout1.ZoomInOutOn = True

                viewportLayout1.ZoomOut(ZoomAmount)

                viewportLayout1.ZoomInOutOn = False

                viewportLayout1.Invalidate()
            End If
        Else
            viewportLayout1.ZoomInOutOn = True
            viewportLayout1.DeHighlightAll()
            ZoomAmount = ZoomAmountDefault
            viewportLayout1.Invalidate()
            viewportLayout1.ZoomInOutOn = False
        End If

    End Sub

    Private Sub viewportLayout1_SelectionChanged(ByVal sender As Object, ByVal e As System.EventArgs) Handles viewportLayout1.SelectionChanged

        On Error GoTo ErrorHandler

        ' This runs only while an extend command is waiting for its first selection. Once
        ' something is selected, the entities to extend are collected, the selection is cleared
        ' and the command moves to pick mode, so this block does not run again for the same
        ' command.
        If viewportLayout1.CommandExtend = True And viewportLayout1.CommandSelectByPick = False Then
            If viewportLayout1.SelectedNumber() <> 0 Then
                viewportLayout1.GetEntitiesToExtend()

                viewportLayout1.Entities.ClearSelection()

                viewportLayout1.CommandExtend = True
                viewportLayout1.CommandSelectByPick = True

            End If
        End If

        Exit Sub

ErrorHandler:
        ShowErrorMessage(Err.Description, "Sub viewportLayout1_SelectionChanged", "Form1.vb")
        Resume Next
    End Sub

    Private Sub Form1_Resize(ByVal sender As Object, ByVal e As System.EventArgs) Handles Me.Resize

        On Error GoTo ErrorHandler

        MoveMenu()

        ' Setting Left past the form's width moves these three controls beyond the right edge of
        ' the form, so resizing keeps them out of view.
        Me.TextBox1.Left = Me.Width + 100
        Me.Label1.Left = Me.Width + 100
        Me.Button1.Left = Me.Width + 100

        Exit Sub

ErrorHandler:
        ShowErrorMessage(Err.Description, "Sub Form1_Resize", "Form1.vb")
        Resume Next
    End Sub

    ''' <summary>
    ''' Adds a mirrored clone of each Surface in the list about the given plane; other entity types
    ''' are left as they are. The count is taken before the loop, so clones added to the list are
    ''' not mirrored again: a list of 3 holding 2 surfaces ends with 5 entries.
    ''' </summary>
    Private Shared Sub Mirror(ByVal entList As IList(Of Entity), ByVal plane As Plane)
        On Error GoTo ErrorHandler

        Dim mirr As Mirror = New Mirror(plane)
        Dim count As Integer = entList.Count
        Dim i As Integer = 0
        Do While i < count

            Dim ent As Entity = entList(i)
            If (TypeOf ent Is Surface) Then
                Dim m As Entity = CType(ent.Clone(), Entity)
                m.TransformBy(mirr)
                entList.Add(m)
            End If

            i = i + 1
        Loop

        Exit Sub

ErrorHandler:
        ShowErrorMessage(Err.Description, "Sub Mirror", "Form1.vb")
        Resume Next
    End Sub

    Private Sub p_2d_drafting_New_Offset_Angle_Sketch()

        On Error GoTo ErrorHandler


        ' The whole offset-angle sketch command runs inside the layout; this handler only adds
        ' error reporting.
        viewportLayout1.pNewOffsetAngleSketch()

        Exit Sub

ErrorHandler:
        ShowErrorMessage(Err.Description, "Sub p_2d_drafting_New_Offset_Angle_Sketch", "Form1.vb")
        Resume Next
    End Sub

    Private Sub p_2d_drafting_New_Offset_Angle_Sketch_Old()

        On Error GoTo ErrorHandler

        Dim bProb As Boolean
        Dim oselplane As Plane
        Dim ic() As Point3D
        Dim oselplaneok As Boolean

        bProb = False
        oselplane = Nothing
        ic = Nothing

        ' Nothing happens on an empty scene. Otherwise the sketch plane comes from the selected
        ' entities, and if there is no usable selection the layout is reset into face-picking mode
        ' for a new sketch with the offset-angle flag set to 1.
        If viewportLayout1.Entities.Count = 0 Then
            Exit Sub
        End If

        viewportLayout1.CommandSelectNewOffsetAngleSketch = 1

        If viewportLayout1.SelectedNumber <> 0 Then
            oselplaneok = viewportLayout1.GetSelectedEntitiesPlane(oselplane, ic)
            If oselplaneok = True Then
                viewportLayout1.SetNewPlane(oselplane, ic)
                viewportLayout1.Entities.ClearSelection()
                viewportLayout1.Invalidate()
            Else
                bProb = True
            End If
        Else
            bProb = True
        End If

        If bProb = True Then
            viewportLayout1.EndTextBoxes()
            viewportLayout1.ClearAll()
            viewportLayout1.DisableSelection()
            viewportLayout1.Entities.ClearSelection()

            viewportLayout1.Invalidate()

            viewportLayout1.CommandSelectNewOffsetAngleSketch = 1
            viewportLayout1.CommandSelectFace = True
            viewportLayout1.CommandSelectNewSketch = True

        End If


        Exit Sub

ErrorHandler:
        ShowErrorMessage(Err.Description, "Sub p_2d_drafting_New_Offset_Angle_Sketch_Old", "Form1.vb")
        Resume Next
    End Sub
    Private Sub p_2d_drafting_new_sketch()

        On Error GoTo ErrorHandler

        Dim bProb As Boolean
        Dim facem As Boolean

        bProb = False
        facem = False
        Dim oselplane As Plane = Nothing
        Dim ic() As Point3D = Nothing
        Dim oselplaneok As Boolean
        Dim quadnum As Int32
        Dim bholeis3Delm As Boolean

        ' The state is read up front: whether any 3D entity exists, and quadnum, which is 1 when
        ' bQuadPlaneOn is set and 0 otherwise, so the fallback test below can compare the entity
        ' count against it.
        bholeis3Delm = viewportLayout1.Has3DEntities()
        quadnum = 0

        If viewportLayout1.bQuadPlaneOn = True Then
            quadnum = 1
        End If

        ' facem is set only when face vertices exist and no edge line is counted, so a face plane
        ' is tried only when there is no edge input.
        If viewportLayout1.FaceV Is Nothing = False Then
            If viewportLayout1.FaceV.Count <> 0 Then
                If viewportLayout1.EdgeLineCnt = 0 Then
                    facem = True
                End If
            End If
        End If

        viewportLayout1.CommandSelectNewOffsetAngleSketch = 0

        ' The plane comes from the first source that applies, in this order: more than one edge
        ' line, then selected entities, then a selected face, then an empty or non-3D scene.
        ' Exactly one edge line does not qualify here and falls through to the entity test.
        If viewportLayout1.EdgeLineCnt > 1 Then
            oselplaneok = viewportLayout1.GetSelectedEdgesPlane(oselplane, ic)
            If oselplaneok = True Then
                viewportLayout1.SetNewPlane(oselplane, ic)
                viewportLayout1.Entities.ClearSelection()

                viewportLayout1.Invalidate()

                ' Each successful branch sets the plane, clears the selection, repaints and then
                ' starts the offset-angle sketch on that plane.
                viewportLayout1.pNewOffsetAngleSketch()

            Else
                bProb = True
            End If
        Else
            If viewportLayout1.SelectedNumber <> 0 Then
                oselplaneok = viewportLayout1.GetSelectedEntitiesPlane(oselplane, ic)
                If oselplaneok = True Then
                    viewportLayout1.SetNewPlane(oselplane, ic)
                    viewportLayout1.Entities.ClearSelection()

                    viewportLayout1.Invalidate()

                    viewportLayout1.pNewOffsetAngleSketch()

                Else
                    bProb = True
                End If
            Else
                If facem = True Then
                    oselplaneok = viewportLayout1.GetSelectedFacePlane(oselplane, ic)
                    If oselplaneok = True Then
                        ' The edge and face pick modes are turned off before the plane is set, so
                        ' the face pick that supplied this plane ends here.
                        viewportLayout1.CommandSelectEdge = False
                        viewportLayout1.CommandSelectFace = False
                        viewportLayout1.CommandSelectEdgeOrFace = False

                        viewportLayout1.SetNewPlane(oselplane, ic)
                        viewportLayout1.Entities.ClearSelection()

                        viewportLayout1.Invalidate()

                        viewportLayout1.pNewOffsetAngleSketch()

                    Else
                        bProb = True
                    End If

                Else


                    ' When the scene holds only quadnum entities, or no 3D entity at all, there is
                    ' nothing to take a plane from. The current plane is then reapplied in an
                    ' axonometric view and the object manipulator is started so the user can place
                    ' the sketch plane by hand.
                    If (viewportLayout1.Entities.Count = quadnum) Or (bholeis3Delm = False) Then
                        viewportLayout1.EndTextBoxes()
                        viewportLayout1.ClearAll()
                        viewportLayout1.DisableSelection()
                        viewportLayout1.Entities.ClearSelection()


                        viewportLayout1.Invalidate()

                        viewportLayout1.CommandSelectNewOffsetAngleSketch = 0
                        viewportLayout1.DisableSelection()

                        viewportLayout1.SetView(viewType.Axonometric, True, viewportLayout1.AnimateCamera)
                        viewportLayout1.SetNewPlane(viewportLayout1.mPlane, Nothing)

                        viewportLayout1.ActionMode = actionType.None
                        viewportLayout1.InitObjectManipulator()
                        viewportLayout1.CommandObjectManipulator = True

                        viewportLayout1.CommandSelectNewSketch = True
                        viewportLayout1.CommandManipulatePlane = True

                        viewportLayout1.ObjectManipulate()
                    Else
                        bProb = True
                    End If


                End If
            End If
        End If

        ' The fallback for a failed plane lookup resets the layout, then either waits for a face
        ' pick or opens the object manipulator, depending on OptionNewSketchWithObjectManipulator.
        If bProb = True Then
            viewportLayout1.EndTextBoxes()
            viewportLayout1.ClearAll()
            viewportLayout1.DisableSelection()
            viewportLayout1.Entities.ClearSelection()


            viewportLayout1.Invalidate()

            viewportLayout1.CommandSelectNewOffsetAngleSketch = 0

            If viewportLayout1.OptionNewSketchWithObjectManipulator = False Then
                viewportLayout1.CommandSelectFace = True
                viewportLayout1.CommandSelectNewSketch = True
            Else
                viewportLayout1.DisableSelection()
                viewportLayout1.ActionMode = actionType.None
                viewportLayout1.InitObjectManipulator()
                viewportLayout1.CommandObjectManipulator = True
                viewportLayout1.CommandSelectNewSketch = True
                viewportLayout1.ObjectManipulate()

            End If

        End If

        Exit Sub

ErrorHandler:
        ShowErrorMessage(Err.Description, "Sub p_2d_drafting_new_sketch", "Form1.vb")
        Resume Next
    End Sub


    Private Sub p_2d_view_sketch()

        On Error GoTo ErrorHandler

        ' The three standard planes map to fixed views (XY to Top, YZ to Right, ZX to Front),
        ' matched by reference as in ChangeView.
        If viewportLayout1.mPlane Is Plane.XY Then
            viewportLayout1.SetView(viewType.Top, True, True)
        ElseIf viewportLayout1.mPlane Is Plane.YZ Then
            viewportLayout1.SetView(viewType.Right, True, True)

        ElseIf viewportLayout1.mPlane Is Plane.ZX Then
            viewportLayout1.SetView(viewType.Front, True, True)

        Else
            If viewportLayout1.UCS_ON = True Then
                ' vSketch keeps the last sketch viewing direction between calls. It is set to the
                ' plane normal when empty or when it differs from that normal; when it equals the
                ' normal, it is turned 180 degrees about the plane's X axis, reversing the
                ' direction.
                If vSketch Is Nothing Then
                    vSketch = viewportLayout1.mPlane.AxisZ
                Else
                    If vSketch = viewportLayout1.mPlane.AxisZ Then
                        Dim tppk As Transformation = New Transformation
                        Dim aa As Double = oMath.DegreesToRadians(180)
                        tppk.Rotation(aa, viewportLayout1.mPlane.AxisX)
                        vSketch.TransformBy(tppk)

                    Else
                        vSketch = viewportLayout1.mPlane.AxisZ
                    End If
                End If
                ' After the camera is aimed along vSketch, the layout repaints and then aligns the
                ' axes with DoAxisParallelize.
                viewportLayout1.SetView(vSketch, True, 10, False)
                viewportLayout1.Invalidate()
                viewportLayout1.DoAxisParallelize()
            Else

                viewportLayout1.SetView(viewportLayout1.MyViewType, False, True)
            End If

        End If

        Exit Sub

ErrorHandler:
        ShowErrorMessage(Err.Description, "Sub p_2d_view_sketch", "Form1.vb")
        Resume Next
    End Sub


#End Region
End Class
