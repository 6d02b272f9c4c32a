' Handles the main form's file commands (save, save as, print preview, new drawing, DXF import and
' export, colour palette) and the events of the embedded web browser, which acts as a menu and an
' options page. Most commands remove the quad plane and arrow axes from the viewport first and
' re-add them at the end. Import and export don't translate the file here. They store the chosen
' file name and a filter index on the viewport, then set a point flag and start the text boxes. A
' fragment in a navigated browser URL is passed to ProgramMenu as a command, and clicks in a
' loaded page copy checkbox states into the drawing option fields.
Imports devDept.Geometry
Imports devDept.Eyeshot.Translators

Imports System.Drawing.Printing
Imports System.Math
Imports System.Windows.Forms.MouseEventArgs
Imports System.Data.SqlClient

Imports System.Security.Cryptography

Imports System.Web

Partial Public Class Form1
    Inherits System.Windows.Forms.Form

    Public Sub Savefile()
        ' On an error the message is shown and execution resumes at the following statement, so a
        ' failing step still lets the restore calls after it run.
        On Error GoTo er

        ' An empty name means the drawing has never been saved, so the Else branch asks for a name
        ' through SaveAs.
        If g_CurrentFileName <> "" Then
            ' The quad plane and arrow axes are taken out before writing and put back after it.
            viewportLayout1.RemoveQuadPlane()
            viewportLayout1.RemoveArrowAxis()

            ' PushTransparent here is paired with PopTransparent after the write, so the save
            ' happens between a matched pair.
            viewportLayout1.PushTransparent()
            viewportLayout1.DoShowAll()
            viewportLayout1.DeHighlightSelectable()

            ' write m objects
            Dim modWriter As New MODWriter(ModGeneral.g_CurrentFileName)
            modWriter.SaveViewport(viewportLayout1, False)

            ' The changed flag and the title bar are updated only when the writer reports success,
            ' so a failed save leaves the drawing marked as modified.
            If Not modWriter.SaveFailed Then viewportLayout1.bIsChanged = False

            viewportLayout1.PopTransparent()

            viewportLayout1.AddQuadPlane()
            viewportLayout1.DrawUCSAxes()

            If Not modWriter.SaveFailed Then Me.Text = sAppName & " - " & ModGeneral.g_CurrentFileName
        Else
            SaveAs()
        End If

        Exit Sub
er:
        ModGeneral.ShowErrorMessage(Err.Description, "Sub Savefile", "Form1.vb")
        Resume Next
    End Sub
    Private Sub file_save_as()

        On Error GoTo er
        SaveAs()
        Exit Sub
er:
        ModGeneral.ShowErrorMessage(Err.Description, "Sub file_save_as", "Form1.vb")
        Resume Next
    End Sub

    Private Sub file_print_preview()
        On Error GoTo er

        viewportLayout1.RemoveQuadPlane()
        viewportLayout1.RemoveArrowAxis()

        ' The preview is requested at 500 by 400. The plane and axes are re-added once the call
        ' returns.
        viewportLayout1.PrintPreview(New Size(500, 400), False)

        viewportLayout1.AddQuadPlane()
        viewportLayout1.DrawUCSAxes()

        Exit Sub
er:
        ModGeneral.ShowErrorMessage(Err.Description, "Sub file_print_preview", "Form1.vb")
        Resume Next
    End Sub

    ''' <summary>
    ''' Resets the form to an empty drawing unless the user cancels the save prompt.
    ''' </summary>
    Private Sub file_new()
        Dim bCancel As Boolean

        On Error GoTo er

        AskForSave(bCancel)
        ' A cancel from AskForSave leaves the current drawing untouched.
        If bCancel Then Exit Sub

        viewportLayout1.ClearAll()
        viewportLayout1.Entities.Clear()
        viewportLayout1.Materials.Clear()

        viewportLayout1.Invalidate()

        ' clear Undo/Redo collections
        viewportLayout1.ClearUndoRedo()

        ' deleting hiden entities collection
        viewportLayout1.HidenEntitiesVertices = Nothing

        viewportLayout1.DeleteLastFile()

        ' With the name cleared, the next Savefile call goes to SaveAs.
        ModGeneral.g_CurrentFileName = ""
        Me.Text = "3D"


        ' Zero is never set by GetDrawingData, which only writes 1 or 2, so 0 marks sheet size and
        ' projection as not yet chosen.
        ModExtraData.pcr_sheetsize = 0
        ModExtraData.pcr_projection = 0

        viewportLayout1.Init()

        ' The working plane goes back to XY, and the menu check marks are synced with these two
        ' flags.
        XYChecked = True
        FaceChecked = False
        MenuCheck("view_plane_xy", XYChecked)
        MenuCheck("view_plane_by_face", FaceChecked)

        ' The first viewport is set to the form's full width and height, starting at its top-left
        ' corner.
        viewportLayout1.Viewports(0).Location = New System.Drawing.Point(0, 0)
        viewportLayout1.Viewports(0).Size = New System.Drawing.Size(Me.Width, Me.Height)

        viewportLayout1.SetView(viewportLayout1.MyViewType, False, True)

        viewportLayout1.Invalidate()

        ' This is set after all the reset calls above, so the new drawing starts out unmodified.
        viewportLayout1.bIsChanged = False

        viewportLayout1.AddQuadPlane()
        viewportLayout1.DrawUCSAxes()

        Exit Sub
er:
        ModGeneral.ShowErrorMessage(Err.Description, "Sub file_new", "Form1.vb")
        Resume Next
    End Sub

    Private Sub file_import()
        On Error GoTo er

        Dim bExport As Boolean
        Dim allFilters As String = ""

        Dim ofdFiles As New OpenFileDialog()
        allFilters = "DXF files|*.DXF"
        ofdFiles.Filter = allFilters

        ofdFiles.Multiselect = False
        ofdFiles.AddExtension = True
        ofdFiles.CheckFileExists = True
        ofdFiles.CheckPathExists = True

        If ofdFiles.ShowDialog(Me) = Windows.Forms.DialogResult.OK Then
            viewportLayout1.RemoveQuadPlane()
            viewportLayout1.RemoveArrowAxis()

            ' DoEvents lets pending window messages run after the dialog closes and before the
            ' viewport is cleared.
            Application.DoEvents()

            viewportLayout1.EndTextBoxes()
            viewportLayout1.ClearAll()

            viewportLayout1.DisableSelection()

            bExport = True

            ' Only the file name and filter index 3 are stored here; no DXF data is read in this
            ' routine.
            viewportLayout1.ImportFile = ofdFiles.FileName
            viewportLayout1.ImportFilterIndex = 3

            viewportLayout1.AddQuadPlane()
            viewportLayout1.DrawUCSAxes()

        End If
        ofdFiles = Nothing

        Application.DoEvents()

        ' bExport stays False when the dialog is cancelled. The import point and text boxes
        ' therefore start only after a file was chosen, even though the flag's name says export.
        If bExport Then

            viewportLayout1.drawingImportPoint = True
            viewportLayout1.StartTextBoxes()
        End If

        Exit Sub
er:
        ModGeneral.ShowErrorMessage(Err.Description, "Sub file_import", "Form1.vb")
        Resume Next
    End Sub

    Private Sub file_export()
        On Error GoTo er

        Dim saveFiles As New SaveFileDialog
        Dim allFilters As String = ""
        Dim bExport As Boolean

        ' Unlike import, the dialog doesn't require the file to exist, because it names a file to
        ' be written.
        allFilters = "DXF files|*.DXF"
        saveFiles.Filter = allFilters

        saveFiles.AddExtension = True
        saveFiles.CheckPathExists = True


        If saveFiles.ShowDialog() = Windows.Forms.DialogResult.OK Then

            viewportLayout1.DeHighlightSelectable()

            Application.DoEvents()

            viewportLayout1.EndTextBoxes()
            viewportLayout1.ClearAll()

            viewportLayout1.DoShowAll()

            viewportLayout1.DisableSelection()

            bExport = True

            ' The export target and filter index 2 are stored on the viewport; nothing is written
            ' in this routine.
            viewportLayout1.ExportFile = saveFiles.FileName
            viewportLayout1.ExportFilterIndex = 2

        End If
        saveFiles = Nothing

        Application.DoEvents()

        ' Reached only after the user confirmed a file name; a cancelled dialog leaves the
        ' viewport's modes unchanged.
        If bExport Then

            viewportLayout1.drawingExportPoint = True
            viewportLayout1.StartTextBoxes()

        End If

        Exit Sub
er:
        ModGeneral.ShowErrorMessage(Err.Description, "Sub file_export", "Form1.vb")
        Resume Next
    End Sub

    Private Sub file_color_pallete()
        On Error GoTo er
        Dim frmPal As New frmPalette()
        PreparePalette(frmPal)
        frmPal.ShowDialog(Me)
        ' The current colour changes only when the palette dialog reports OK. The form is disposed
        ' either way.
        If frmPal.m_fOk Then
            ' Set the current color
            m_CurrentColor = frmPal.m_ColorPickedClr
        End If
        frmPal.Dispose()
        Exit Sub
er:
        ModGeneral.ShowErrorMessage(Err.Description, "Sub file_color_pallete", "Form1.vb")
        Resume Next
    End Sub

    Private Sub file_save()
        On Error GoTo er

        viewportLayout1.Invalidate()
        ' The viewport is invalidated before saving, and the save itself runs through Savefile.
        SaveFile()
        Exit Sub
er:
        ModGeneral.ShowErrorMessage(Err.Description, "Sub file_save", "Form1.vb")
        Resume Next
    End Sub

    ''' <summary>
    ''' Loads mypal.pal from the options directory into the palette form, if the file can be read.
    ''' </summary>
    Private Sub PreparePalette(ByRef frmPal As frmPalette)
        On Error GoTo er

        Dim szPalName As String = sOptionsDirectory & "mypal.pal"
        Dim iPalArr() As Integer = Nothing

        ' This replaces the earlier handler. Any later error jumps to Fehler and exits silently,
        ' so the er message is not shown from here.
        On Error GoTo Fehler

        If frmPal Is Nothing Then Exit Sub

        ' If ReadPalFile returns False, SetPalette is skipped.
        If ReadPalFile(szPalName, iPalArr) Then
            frmPal.SetPalette(iPalArr)
        End If

Fehler:
        Exit Sub
er:
        ModGeneral.ShowErrorMessage(Err.Description, "Sub PreparePalette", "Form1.vb")
        Resume Next
    End Sub

    Private Sub GetDrawingData()

        ' Errors are skipped, so a missing document or element leaves the matching field
        ' unchanged.
        On Error Resume Next

        Dim Doc As HtmlDocument
        Dim HE As HtmlElement

        Doc = WebBrowser1.Document

        HE = Doc.GetElementById("pcd_front")
        If Not HE Is Nothing Then
            ' Each checkbox is true only when its checked attribute reads "true", compared in
            ' lower case.
            pcd_front = (LCase(HE.GetAttribute("checked")) = "true")
        End If
        HE = Doc.GetElementById("pcd_top")
        If Not HE Is Nothing Then
            pcd_top = (LCase(HE.GetAttribute("checked")) = "true")
        End If
        HE = Doc.GetElementById("pcd_bottom")
        If Not HE Is Nothing Then
            pcd_bottom = (LCase(HE.GetAttribute("checked")) = "true")
        End If
        HE = Doc.GetElementById("pcd_left_side")
        If Not HE Is Nothing Then
            pcd_left_side = (LCase(HE.GetAttribute("checked")) = "true")
        End If
        HE = Doc.GetElementById("pcd_right_side")
        If Not HE Is Nothing Then
            pcd_right_side = (LCase(HE.GetAttribute("checked")) = "true")
        End If
        HE = Doc.GetElementById("pcd_rear")
        If Not HE Is Nothing Then
            pcd_rear = (LCase(HE.GetAttribute("checked")) = "true")
        End If
        HE = Doc.GetElementById("pcd_isometric")
        If Not HE Is Nothing Then
            pcd_isometric = (LCase(HE.GetAttribute("checked")) = "true")
        End If
        ' The radio pairs are read in order. If both of a pair read as checked, the later one
        ' wins, for example large gives 2. If neither does, the field keeps its earlier value.
        HE = Doc.GetElementById("pcr_small")
        If Not HE Is Nothing Then
            If LCase(HE.GetAttribute("checked")) = "true" Then
                pcr_sheetsize = 1
            End If
        End If
        HE = Doc.GetElementById("pcr_large")
        If Not HE Is Nothing Then
            If LCase(HE.GetAttribute("checked")) = "true" Then
                pcr_sheetsize = 2
            End If
        End If
        HE = Doc.GetElementById("pcr_first")
        If Not HE Is Nothing Then
            If LCase(HE.GetAttribute("checked")) = "true" Then
                pcr_projection = 1
            End If
        End If
        HE = Doc.GetElementById("pcr_third")
        If Not HE Is Nothing Then
            If LCase(HE.GetAttribute("checked")) = "true" Then
                pcr_projection = 2
            End If
        End If


    End Sub

    Private Sub WebBrowser1_DocumentCompleted1(ByVal sender As Object, ByVal e As System.Windows.Forms.WebBrowserDocumentCompletedEventArgs) Handles WebBrowser1.DocumentCompleted
        Dim sSheet As String = ""

        MenuCheckAll()

        WebBrowser1.Visible = True

        ' Attaching the handler to the body makes every click in the page re-read all the option
        ' fields.
        WebBrowser1.Document.Body.AttachEventHandler("onclick", AddressOf GetDrawingData)

        sSheet = UCase(e.Url.ToString())

        ' show drawing by value of GotoPoint
        If InStr(sSheet, "3D.HTML") <> Nothing Or InStr(sSheet, "3D2.HTML") <> Nothing Or InStr(sSheet, "ASSEMBLY.HTML") <> 0 Then
            If viewportLayout1.IsDrawing2DON() Then
                p_drawing_show(0)
            End If
        End If

    End Sub

    Private Sub WebBrowser1_Navigated1(ByVal sender As Object, ByVal e As System.Windows.Forms.WebBrowserNavigatedEventArgs) Handles WebBrowser1.Navigated
        On Error GoTo er

        Dim lP As Long
        Dim strPageTarget As String

        ' InStr gives a 1-based position, or 0 when there is no fragment.
        lP = InStr(e.Url.ToString(), "#")
        If lP = Nothing Then Exit Sub

        ' For a URL ending in "#file_new", lP points at the "#", so Mid from lP + 1 yields
        ' "file_new" for ProgramMenu.
        strPageTarget = Mid(e.Url.ToString(), CInt(lP + 1))

        ProgramMenu(strPageTarget)

        Exit Sub
er:
        ModGeneral.ShowErrorMessage(Err.Description, "Sub WebBrowser1_Navigated1", "Form1.vb")
        Resume Next
    End Sub

    Private Sub WebBrowser1_PreviewKeyDown1(ByVal sender As Object, ByVal e As System.Windows.Forms.PreviewKeyDownEventArgs) Handles WebBrowser1.PreviewKeyDown

        On Error GoTo er

        Dim KeyHex As Integer

        KeyHex = CType(e.KeyCode, Integer)

        ' Modifiers is compared for equality, so Ctrl alone or Alt alone sets a flag, and Ctrl+Alt
        ' sets neither. Both flags are only set to True here, never cleared.
        If e.Modifiers = System.Windows.Forms.Keys.Control Then
            viewportLayout1.ControlKeyPressed = True
        End If
        If e.Modifiers = System.Windows.Forms.Keys.Alt Then
            viewportLayout1.AltKeyPressed = True
        End If

        DoKeyDown(KeyHex, viewportLayout1.AltKeyPressed, viewportLayout1.ControlKeyPressed)

        ' With Alt, nothing else happens if ToggleKeepOriginal returns True. Otherwise a False
        ' from ToggleSelect leads to ToggleArray, and a True leads to ToggleBothSidesExtrude.
        If viewportLayout1.AltKeyPressed Then
            If viewportLayout1.ToggleKeepOriginal() Then
            ElseIf Not viewportLayout1.ToggleSelect() Then
                viewportLayout1.ToggleArray()
            Else
                viewportLayout1.ToggleBothSidesExtrude()
            End If
        Else
            If viewportLayout1.ControlKeyPressed Then
                If viewportLayout1.CommandExtrudeSolid Or viewportLayout1.CommandExtrudeSurface Then
                    ' During an extrude command, Ctrl flips the sign, so 1 becomes -1 and pressing
                    ' again restores 1.
                    viewportLayout1.OptionOpposite = -viewportLayout1.OptionOpposite
                End If
            End If
        End If

        Exit Sub
er:
        ModGeneral.ShowErrorMessage(Err.Description, "Sub WebBrowser1_PreviewKeyDown1", "Form1.vb")
        Resume Next

    End Sub

End Class
