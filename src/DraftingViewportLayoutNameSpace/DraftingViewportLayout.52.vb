' Builds one drafting page in the viewport: a sheet frame, a title block and a revisions table
' sized for one of two sheet formats, a hidden-line projection of the current model scaled into
' the page's drawing area, optional chained and overall dimensions, the stored drawing texts and
' an optional projection symbol. The model is first exported as a hidden-line view to a temporary
' DXF file while the second drawing is shown. The first drawing is then shown again and the frame
' drawn, after which the DXF lines are read back, fitted into the drawing area and the file
' deleted. Frame, tables and geometry are offset by the page origin x0, y0, and x0 is advanced on
' exit so a following call lays its page beside this one. Stored texts and their positions come
' from shared arrays indexed by the drawing's slot in the DRAWING_NAME list.
Imports devDept.Eyeshot.Entities
Imports devDept.Geometry
Imports devDept.Eyeshot
Imports devDept.Eyeshot.Translators

Namespace DraftingViewportLayoutNameSpace
Partial Friend Class DraftingViewportLayout
    Inherits ViewportLayout

#Region "CREATE_PAGE"
    ''' <summary>
    ''' sheetsize 1 gives an 11 x 8.5 ANSI A page and 2 a 17 x 11 ANSI B page; projection 1 or 2
    ''' picks which symbol is drawn and any other value draws none; bDimensionsON adds dimensions to
    ''' the projected geometry; x0 and y0 are read as the page origin and x0 is written back
    ''' advanced by one sheet width.
    ''' </summary>
    Private Sub CreatePage(ByVal sID As String, ByRef x0 As Double, ByRef y0 As Double, _
                           ByVal sheetsize As Integer, ByVal projection As Integer, _
                           ByVal bDimensionsON As Boolean)

        Dim nCount As Integer
        'Para indicar el tipo de proyeccion.
        '           0 - Sin simbolo de proyeccion
        '           1 - Primer angulo
        '           2 - Tercer angulo
        Dim fWidth As Double, fHeight As Double, fMargin As Double, nPoints As Integer, nCoordinates As Integer
        ' x, y and z are filled from index 1 with index 0 left unused, first for the frame
        ' vertices and later for the end points of the DXF lines; pt is a 0-based copy of the
        ' frame vertices.
        Dim x() As Double, y() As Double, z() As Double, pline As LinearPath, pt() As Point3D
        'Variable para obtener la cadena de texto DESCRIPTION, REVISIONS, etc.
        Dim myTranslator As cTranslator = g_oTranslator
        Dim szRevisions As String
        Dim szRev As String
        Dim szRevDescription As String
        Dim szRevDate As String
        Dim szRevApproved As String
        Dim szDescription As String
        Dim szProperty As String
        Dim szTolerance As String
        Dim szDrawingNo As String
        Dim szRevision As String
        Dim sFile As String
        'Variables para el caso de las dimensiones
        Dim fLinearScale As Double
        Dim fDimHeight As Double
        Dim pt1 As Point3D
        Dim ptl1 As Point3D
        Dim ent1 As Entities.Entity, pline1 As Line
        Dim minx As Double, miny As Double, maxx As Double, maxy As Double, dx As Double, dy As Double, delta As Double
        Dim fScaleX As Double, fScaleY As Double, fScale As Double, nOffsetX As Double, nOffsetY As Double
        Dim trf As Transformation, iColor As Color
        Dim pt2 As Point3D, pln As Plane
        Dim dimX As Entities.LinearDim, dimY As Entities.LinearDim
        Dim iLines As Integer
        ' no is the slot of sID in the drawing list and indexes every stored text array printed
        ' near the end.
        Dim no As Long              'Variable usada para chequear si coincide la llave del archivo DRAWINGS.dta
        Dim vnd As Boolean

        Dim vertices() As Double
        'Variables for Drawing out
        Dim layerstr As String
        Dim vwsettings As HiddenLinesViewSettings, hvview As HiddenLinesView
        Dim nConv As Integer  'Precision de las dimensiones
        Const Zero As Double = 0.001  'Value of zero; used to filter

        'Variables used in the drawing box
        Dim width1, height1 As Double   'full drawing sheet
        Dim hmargin, wmargin As Double
        Dim fOriginX, fOriginY As Double   'Origen del area de la grafica
        Dim fh, fw As Double, fDimGap As Double

        ' Widths in sheet inches of the four revisions-table columns; they add up to 5.5, which is
        ' the table width on both sheet formats.
        Dim myRevision, myRevDescription, myRevDate, myRevApproved As Double
        Dim symPos_X, symPos_Y, symPos_R As Double
        Dim newPt As Point3D
        Dim aLine As Entities.Line
        Dim Rayo As Double
        Dim pt3 As Point3D
        Dim pcenter As Point3D
        Dim CircleL As Double


        'Para obtener los textos de "DESCRIPTION", "REVISIONS", etc.
        szRevisions = myTranslator.GetText("REVISIONS")
        ' Each heading label is looked up by key in the shared translator before any drawing
        ' starts.
        szRev = g_oTranslator.GetText("REV_REV")
        szRevDescription = g_oTranslator.GetText("REV_DESCRIPTION")
        szRevDate = g_oTranslator.GetText("REV_DATE")
        szRevApproved = g_oTranslator.GetText("REV_APPROVED")
        szDescription = g_oTranslator.GetText("DESCRIPTION")
        szProperty = g_oTranslator.GetText("PROPERTY_NAME")
        szTolerance = g_oTranslator.GetText("TOLERANCE")
        szDrawingNo = g_oTranslator.GetText("DRAWING_NO")
        szRevision = g_oTranslator.GetText("REV")

        'Definir parametros para ajustar texto y dimensiones
        fDimHeight = 0.1
        ' fDimHeight 0.1 is the full text height in sheet inches and title-block labels use half
        ' of it; fLinearScale is passed as the last LinearDim constructor argument, which sets the
        ' dimension text size.
        fLinearScale = 0.05

        ' nConv 3 is the decimals used to round the millimetre value shown in brackets; each
        ' dimension's own Precision is one less, so 2.
        nConv = 3
        pt1 = Nothing
        ptl1 = Nothing
        ent1 = Nothing
        ' trf starts empty and becomes a uniform scaling about the origin only once the fit scale
        ' is known; geometry and dimensions both go through it so they stay registered with each
        ' other.
        trf = New Transformation()
        iColor = Color.Black

        ' Every entity of this page is added to the layer at index ModGeneral.m_2DLayer,
        ' referenced by its name.
        layerstr = Me.Layers(ModGeneral.m_2DLayer).Name

        ' From here on any run-time error jumps to EH, which reports it and resumes at the
        ' statement after the failing one, so the rest of the page is still built.
        On Error GoTo EH

        ' The wait cursor stays on through the export and drawing and is set back to the default
        ' just before the normal exit.
        Me.Cursor = Cursors.WaitCursor
        Cursor.Show()

        'Obtener las coordenadas para los textos del drawing de acuerdo al formato requerido
        Call GetDrawingTextsPos(sheetsize, x0, y0)

        'Desaparecer el drawing en pantalla
        DoShowDrawing(eTwoDrawing.eSecondDrawing)

        'Obtener el nombre del archivo temporal que contendra la grafica
        sFile = GetTempFile("", "")
        'Cambiarle la extension
        Mid(sFile, Len(sFile) - 2, 3) = "DXF"

        'Generar la grafica para el plano a traves de eyeshot.
        'Eliminar el archivo temporal que se genero para obtener el nombre 
        'del archivo temporal y para definir la extension del archivo.
        DeleteFile(sFile)
        ' sFile is a fresh temporary name with its last three characters replaced by DXF and the
        ' placeholder file deleted, so the exporter writes a new file at that path; the view
        ' settings are taken from this viewport while the second drawing is shown and before any
        ' frame entity exists.
        vwsettings = New HiddenLinesViewSettings(Me)
        ' Keeping entity colour and line weight carries them into the DXF; only Line entities are
        ' read back from it later.
        vwsettings.KeepEntityColor = True
        vwsettings.KeepEntityLineWeight = True
        hvview = New HiddenLinesViewOnFileAutodesk(vwsettings, sFile, CType(3, WriteAutodesk.versionType), True)
        ' DoWork runs the export synchronously, so the file exists before the first drawing is
        ' shown again and before it is read back further down.
        DoWork(hvview)

        'Hacer que aparezca el contenido del plano
        DoShowDrawing(eTwoDrawing.eFirstDrawing)

        'Dibujar el recuadro para el drawing.
        fMargin = 0.25
        'Definir el área máxima que ocupara el drawing.
        If sheetsize = 1 Then
            'ANSI A
            fWidth = 11
            ' ANSI A: the drawing area is 10.5 wide (sheet width minus both margins) and 5.8 high,
            ' starting 1.25 above the sheet edge so it clears the title block strips.
            fHeight = 8.5
            wmargin = fWidth - 2 * fMargin
            hmargin = 5.8
            fOriginX = fMargin
            fOriginY = 1.25
        ElseIf sheetsize = 2 Then
            'ANSI B
            fWidth = 17
            ' ANSI B: the area is 16.5 by 9.3, starting 1.45 above the sheet edge; for any other
            ' sheetsize all these stay 0 and the wmargin > 0 check later skips placing the
            ' geometry.
            fHeight = 11
            wmargin = fWidth - 2 * fMargin
            hmargin = 9.3
            fOriginX = fMargin
            fOriginY = 1.45
        End If
        'Incluir el cuadro para borde y textos
        fDimGap = 0.25
        ' delta shrinks the drawing area by 10% on every side, leaving room for dimensions and
        ' borders around the part.
        delta = 0.1
        'Fijar nuevo margen porque se dejara una area para textos y bordes
        fOriginX = fOriginX + delta * wmargin
        ' The origin shifts use the full area size, so they must run before the width and height
        ' are reduced; for ANSI A this gives origin (1.3, 1.83) and an area of 8.4 x 4.64.
        fOriginY = fOriginY + delta * hmargin
        wmargin = (1 - 2 * delta) * wmargin
        hmargin = (1 - 2 * delta) * hmargin


        ' From here fWidth and fHeight are the inner frame size, 10.5 x 8 on ANSI A and 16.5 x
        ' 10.5 on ANSI B; the frame, title block, revisions table and the final x0 advance all use
        ' these reduced values.
        fWidth = fWidth - 2 * fMargin
        fHeight = fHeight - 2 * fMargin

        ' The box vertices come back 1-based with their count from UboundDblX; they are copied
        ' into pt shifted by the page origin.
        Call oMath.GetBoxVertices(fMargin, fMargin, fWidth, fHeight, x, y, z)
        nPoints = UboundDblX(x)
        ReDim pt(nPoints - 1)
        For nCount = 1 To nPoints
            pt(nCount - 1) = New Point3D(x(nCount) + x0, y(nCount) + y0, z(nCount))
        Next
        ' Segments join each vertex to the next, pt(0) to pt(nPoints - 1); no extra segment is
        ' added from the last vertex back to the first.
        For nCount = 1 To nPoints - 1
            aLine = New Line(pt(nCount - 1), pt(nCount))
            aLine.LineWeight = 1.5F
            aLine.LineWeightMethod = colorMethodType.byLayer
            Me.Entities.Add(aLine, layerstr)
        Next

        'Dibujar las lineas que servirán de soporte para los textos 
        'REVISION DESCRIPTION DATE APPROVED y PROPERTY NAME DRAWING No.

        'Definir las coordenadas
        'Linea en la parte inferior 
        width1 = fMargin + fWidth
        ' The title strips span the whole inner width on ANSI A, from 0.25 to 10.75, and only the
        ' right-most 11 inches on ANSI B, from 0.25 + 16.5 - 11 = 5.75 to 16.75; width1 holds that
        ' right border.
        If sheetsize = 1 Then
            symPos_X = fMargin
        Else
            symPos_X = fMargin + fWidth - 11
        End If
        symPos_Y = fMargin
        fh = 0.4

        aLine = New Line(New Point3D(symPos_X + x0, symPos_Y + fh + y0, 0), _
                         New Point3D(width1 + x0, symPos_Y + fh + y0, 0))
        aLine.LineWeight = 1
        aLine.LineWeightMethod = colorMethodType.byLayer
        Me.Entities.Add(aLine, layerstr)

        aLine = New Line(New Point3D(symPos_X + x0, symPos_Y + fh + y0, 0), _
                         New Point3D(symPos_X + x0, symPos_Y + y0, 0))
        aLine.LineWeight = 1
        aLine.LineWeightMethod = colorMethodType.byLayer
        Me.Entities.Add(aLine, layerstr)

        aLine = New Line(New Point3D(width1 - 5 + x0, symPos_Y + y0, 0), _
                         New Point3D(width1 - 5 + x0, symPos_Y + fh + y0, 0))
        aLine.LineWeight = 1
        aLine.LineWeightMethod = colorMethodType.byLayer
        Me.Entities.Add(aLine, layerstr)

        aLine = New Line(New Point3D(width1 - 2.25 + x0, symPos_Y + y0, 0), _
                         New Point3D(width1 - 2.25 + x0, symPos_Y + fh + y0, 0))
        aLine.LineWeight = 1
        aLine.LineWeightMethod = colorMethodType.byLayer
        Me.Entities.Add(aLine, layerstr)

        aLine = New Line(New Point3D(width1 - 1.5 + x0, symPos_Y + y0, 0), _
                         New Point3D(width1 - 1.5 + x0, symPos_Y + fh + y0, 0))
        Me.Entities.Add(aLine, layerstr)

        'Linea intermedia
        symPos_Y = symPos_Y + fh
        fh = 0.6
        aLine = New Line(New Point3D(symPos_X + x0, symPos_Y + fh + y0, 0), _
                         New Point3D(width1 + x0, symPos_Y + fh + y0, 0))
        aLine.LineWeight = 1
        aLine.LineWeightMethod = colorMethodType.byLayer
        Me.Entities.Add(aLine, layerstr)

        aLine = New Line(New Point3D(symPos_X + x0, symPos_Y + fh + y0, 0), _
                         New Point3D(symPos_X + x0, symPos_Y + y0, 0))
        aLine.LineWeight = 1
        aLine.LineWeightMethod = colorMethodType.byLayer
        Me.Entities.Add(aLine, layerstr)

        aLine = New Line(New Point3D(width1 - 5 + x0, symPos_Y + y0, 0), _
                         New Point3D(width1 - 5 + x0, symPos_Y + fh + y0, 0))
        aLine.LineWeight = 1
        aLine.LineWeightMethod = colorMethodType.byLayer
        Me.Entities.Add(aLine, layerstr)

        aLine = New Line(New Point3D(width1 - 1 + x0, symPos_Y + y0, 0), _
                         New Point3D(width1 - 1 + x0, symPos_Y + fh + y0, 0))
        aLine.LineWeight = 1
        aLine.LineWeightMethod = colorMethodType.byLayer
        Me.Entities.Add(aLine, layerstr)


        'Textos relativos a la "DESCRIPTION"
        pt2 = New Point3D
        ' Labels are set 0.1 below the top of their strip at half text height, 0.05; the leading
        ' space pads them from the cell's left line. DESCRIPTION goes at the top-left of the
        ' middle strip and PROPERTY NAME at the top-left of the bottom strip.
        pt2.X = symPos_X + x0
        pt2.Y = symPos_Y + fh + y0 - fDimHeight
        Dim oText As New devDept.Eyeshot.Entities.Text(Plane.XY, pt2, " " & szDescription, fDimHeight / 2)
        Me.Entities.Add(oText, layerstr, iColor)

        'Textos relativos a la "PROPERTY NAME"
        pt2 = New Point3D
        pt2.X = symPos_X + x0
        pt2.Y = symPos_Y + y0 - fDimHeight
        Dim oText1 As New devDept.Eyeshot.Entities.Text(Plane.XY, pt2, " " & szProperty, fDimHeight / 2)
        Me.Entities.Add(oText1, layerstr, iColor)

        'Textos relativos a la "DRAWING No."
        pt2 = New Point3D
        ' DRAWING No. and TOLERANCE sit 5.5 in from the strip's left edge on ANSI A and 6 in on
        ' ANSI B, one in each strip, so on ANSI A they fall at x0 + 5.75.
        If sheetsize = 1 Then
            '  ANSI A
            pt2.X = symPos_X + x0 + 5.5
        Else
            '  ANSI B
            pt2.X = symPos_X + x0 + 6
        End If
        pt2.Y = symPos_Y + fh + y0 - fDimHeight
        Dim oText2 As New devDept.Eyeshot.Entities.Text(Plane.XY, pt2, " " & szDrawingNo, fDimHeight / 2)
        Me.Entities.Add(oText2, layerstr, iColor)

        'Textos relativos a la "TOLERANCE"
        pt2 = New Point3D
        If sheetsize = 1 Then
            '  ANSI A
            pt2.X = symPos_X + x0 + 5.5
        Else
            '  ANSI B
            pt2.X = symPos_X + x0 + 6
        End If
        pt2.Y = symPos_Y + y0 - fDimHeight
        Dim oText3 As New devDept.Eyeshot.Entities.Text(Plane.XY, pt2, " " & szTolerance, fDimHeight / 2)
        Me.Entities.Add(oText3, layerstr, iColor)

        'Textos relativos a la "REV"
        pt2 = New Point3D
        ' REV sits a further 4 inches right, in full-height text 0.3 below the top of the middle
        ' strip.
        If sheetsize = 1 Then
            '  ANSI A
            pt2.X = symPos_X + x0 + 5.5 + 4
        Else
            '  ANSI B
            pt2.X = symPos_X + x0 + 6 + 4
        End If
        pt2.Y = symPos_Y + fh + y0 - 3 * fDimHeight
        Dim oText4 As New devDept.Eyeshot.Entities.Text(Plane.XY, pt2, " " & szRevision, fDimHeight)
        Me.Entities.Add(oText4, layerstr, iColor)

        'Textos relativos a REVISIONS

        'Definir las lineas
        'Variables
        myRevision = 0.5
        myRevDescription = 3.0
        myRevDate = 1.0
        myRevApproved = 1.0
        ' symPos_R accumulates the column widths to give each divider's distance from the table's
        ' left edge.
        symPos_R = 0

        ' ANSI A puts the table at the top right: x from 5.25 to 10.75 and height1 = 8 - 1.2 =
        ' 6.8, so row lines fall at y0 + 7.05, 7.45, 7.85, 8.05 and 8.25, the last on the top
        ' border. ANSI B puts it at the bottom left.
        If sheetsize = 1 Then
            '  ANSI A
            width1 = fWidth + fMargin
            symPos_X = fMargin + 5
            symPos_Y = fMargin
            height1 = fHeight - 1.2
        Else
            '  ANSI B
            width1 = symPos_X
            symPos_X = fMargin
            symPos_Y = fMargin
            height1 = 0
        End If


        ' The base line is drawn only on ANSI A; on ANSI B height1 is 0 and it would fall on the
        ' frame's bottom edge at 0.25.
        If sheetsize = 1 Then
            '  ANSI A
            fh = height1
            aLine = New Line(New Point3D(symPos_X + x0, symPos_Y + fh + y0, 0), _
                             New Point3D(width1 + x0, symPos_Y + fh + y0, 0))
            aLine.LineWeight = 1
            aLine.LineWeightMethod = colorMethodType.byLayer
            Me.Entities.Add(aLine, layerstr)
        End If

        ' Rows from the base: two entry rows 0.4 high, a 0.2 heading row and a 0.2 title row at
        ' the top.
        fh = height1 + 0.4
        aLine = New Line(New Point3D(symPos_X + x0, symPos_Y + fh + y0, 0), _
                         New Point3D(width1 + x0, symPos_Y + fh + y0, 0))
        aLine.LineWeight = 1
        aLine.LineWeightMethod = colorMethodType.byLayer
        Me.Entities.Add(aLine, layerstr)

        fh = height1 + 0.8
        aLine = New Line(New Point3D(symPos_X + x0, symPos_Y + fh + y0, 0), _
                         New Point3D(width1 + x0, symPos_Y + fh + y0, 0))
        aLine.LineWeight = 1
        aLine.LineWeightMethod = colorMethodType.byLayer
        Me.Entities.Add(aLine, layerstr)

        fh = height1 + 1.0
        aLine = New Line(New Point3D(symPos_X + x0, symPos_Y + fh + y0, 0), _
                         New Point3D(width1 + x0, symPos_Y + fh + y0, 0))
        aLine.LineWeight = 1
        aLine.LineWeightMethod = colorMethodType.byLayer
        Me.Entities.Add(aLine, layerstr)

        fh = height1 + 1.2
        aLine = New Line(New Point3D(symPos_X + x0, symPos_Y + fh + y0, 0), _
                         New Point3D(width1 + x0, symPos_Y + fh + y0, 0))
        aLine.LineWeight = 1
        aLine.LineWeightMethod = colorMethodType.byLayer
        Me.Entities.Add(aLine, layerstr)

        ' The table's left edge runs from the top row line down to the base.
        aLine = New Line(New Point3D(symPos_X + x0, symPos_Y + fh + y0, 0), _
                         New Point3D(symPos_X + x0, symPos_Y + height1 + y0, 0))
        aLine.LineWeight = 1
        aLine.LineWeightMethod = colorMethodType.byLayer
        Me.Entities.Add(aLine, layerstr)

        ' The dividers at 0.5, 3.5 and 4.5 stop 0.2 below the top so the title row stays one cell;
        ' the last one, at 5.5, runs the full height along the right edge (10.75 on ANSI A, 5.75
        ' on ANSI B).
        symPos_R = symPos_R + myRevision
        aLine = New Line(New Point3D(symPos_X + x0 + symPos_R, symPos_Y + fh + y0 - 0.2, 0), _
                         New Point3D(symPos_X + x0 + symPos_R, symPos_Y + height1 + y0, 0))
        aLine.LineWeight = 1
        aLine.LineWeightMethod = colorMethodType.byLayer
        Me.Entities.Add(aLine, layerstr)

        symPos_R = symPos_R + myRevDescription
        aLine = New Line(New Point3D(symPos_X + x0 + symPos_R, symPos_Y + fh + y0 - 0.2, 0), _
                         New Point3D(symPos_X + x0 + symPos_R, symPos_Y + height1 + y0, 0))
        aLine.LineWeight = 1
        aLine.LineWeightMethod = colorMethodType.byLayer
        Me.Entities.Add(aLine, layerstr)

        symPos_R = symPos_R + myRevDate
        aLine = New Line(New Point3D(symPos_X + x0 + symPos_R, symPos_Y + fh + y0 - 0.2, 0), _
                         New Point3D(symPos_X + x0 + symPos_R, symPos_Y + height1 + y0, 0))
        aLine.LineWeight = 1
        aLine.LineWeightMethod = colorMethodType.byLayer
        Me.Entities.Add(aLine, layerstr)

        symPos_R = symPos_R + myRevApproved
        aLine = New Line(New Point3D(symPos_X + x0 + symPos_R, symPos_Y + fh + y0, 0), _
                         New Point3D(symPos_X + x0 + symPos_R, symPos_Y + height1 + y0, 0))
        aLine.LineWeight = 1
        aLine.LineWeightMethod = colorMethodType.byLayer
        Me.Entities.Add(aLine, layerstr)


        'Textos relativos a la "REVISIONS"
        newPt = New Point3D
        ' The title is centred on 2.75, half the 5.5 table width. Its Y is measured from y0 +
        ' height1 without symPos_Y, giving y0 + 8.1 on ANSI A (inside the 8.05–8.25 title row) and
        ' y0 + 1.3 on ANSI B (inside 1.25–1.45).
        newPt.X = symPos_X + x0 + symPos_R / 2
        newPt.Y = height1 + 1.2 + fDimHeight + y0
        Dim oText5 As New devDept.Eyeshot.Entities.Text(Plane.XY, newPt, " " & szRevisions, fDimHeight)
        Me.Entities.Add(oText5, layerstr, iColor)

        'Textos relativos a la "REV"
        newPt = New Point3D
        newPt.X = symPos_X + x0
        ' Column headings sit at y0 + height1 + 1.1, inside the heading row (7.85–8.05 on ANSI A),
        ' each at the cumulative offset of its column.
        newPt.Y = height1 + 1 + fDimHeight + y0
        Dim oText6 As New devDept.Eyeshot.Entities.Text(Plane.XY, newPt, " " & szRev, fDimHeight)
        Me.Entities.Add(oText6, layerstr, iColor)

        'Textos relativos a la "REVISION DESCRIPTION"
        newPt = New Point3D
        newPt.X = symPos_X + x0 + myRevision
        newPt.Y = height1 + 1 + fDimHeight + y0
        Dim oText7 As New devDept.Eyeshot.Entities.Text(Plane.XY, newPt, " " & szRevDescription, fDimHeight)
        Me.Entities.Add(oText7, layerstr, iColor)

        'Textos relativos a la "REVISION DATE"
        newPt = New Point3D
        newPt.X = symPos_X + x0 + myRevision + myRevDescription
        newPt.Y = height1 + 1 + fDimHeight + y0
        Dim oText8 As New devDept.Eyeshot.Entities.Text(Plane.XY, newPt, " " & szRevDate, fDimHeight)
        Me.Entities.Add(oText8, layerstr, iColor)

        'Textos relativos a la "REVISION APPROVED"
        newPt = New Point3D
        newPt.X = symPos_X + x0 + myRevision + myRevDescription + myRevDate
        newPt.Y = height1 + 1 + fDimHeight + y0
        Dim oText9 As New devDept.Eyeshot.Entities.Text(Plane.XY, newPt, " " & szRevApproved, fDimHeight)
        Me.Entities.Add(oText9, layerstr, iColor)


        'Leer la grafica generada y ubicarla en el plano
        If IsFile(sFile) Then
            ' If the export left no file, the whole placement and dimension block is skipped and
            ' the page still gets its stored texts and symbol.
            Dim ReadDXFfile As New ReadAutodesk(sFile, Nothing)
            ReadDXFfile.DoWork()
            ' The arrays hold two points per entity from index 1, enough if every entity is a
            ' line; non-line entities are neither collected nor drawn.
            ReDim x(2 * ReadDXFfile.Entities.Count)
            ReDim y(2 * ReadDXFfile.Entities.Count)
            ReDim z(2 * ReadDXFfile.Entities.Count)
            nPoints = 0
            nCoordinates = 0
            For nCount = 1 To ReadDXFfile.Entities.Count
                ent1 = ReadDXFfile.Entities(nCount - 1)
                If TypeOf ent1 Is Entities.Line Then
                    iLines = iLines + 1
                    pline1 = ent1
                    nPoints = nPoints + 1
                    x(nPoints) = pline1.StartPoint.X
                    y(nPoints) = pline1.StartPoint.Y
                    z(nPoints) = pline1.StartPoint.Z
                    nPoints = nPoints + 1
                    x(nPoints) = pline1.EndPoint.X
                    y(nPoints) = pline1.EndPoint.Y
                    z(nPoints) = pline1.EndPoint.Z

                    pt1 = pline1.StartPoint
                    ptl1 = pline1.EndPoint

                    ' nCoordinates counts lines read; the first line seeds the bounds, and both
                    ' end points of each line widen them.
                    nCoordinates = nCoordinates + 1
                    'Encontrar el punto mas arriba y mas abajo; el punto mas a la derecha y el mas a la izquierda
                    If nCoordinates = 1 Then
                        minx = pt1.X
                        maxx = pt1.X
                        miny = pt1.Y
                        maxy = pt1.Y
                    End If
                    If minx > pt1.X Then
                        minx = pt1.X
                    End If
                    If maxx < pt1.X Then
                        maxx = pt1.X
                    End If
                    If miny > pt1.Y Then
                        miny = pt1.Y
                    End If
                    If maxy < pt1.Y Then
                        maxy = pt1.Y
                    End If
                    If minx > ptl1.X Then
                        minx = ptl1.X
                    End If
                    If maxx < ptl1.X Then
                        maxx = ptl1.X
                    End If
                    If miny > ptl1.Y Then
                        miny = ptl1.Y
                    End If
                    If maxy < ptl1.Y Then
                        maxy = ptl1.Y
                    End If
                End If
            Next

            dx = maxx - minx
            dy = maxy - miny
            'Proteger ante posibles cambios abruptos de escala 
            If dx = 0 Then
                dx = 1
                minx = minx - 0.5
                maxx = maxx + 0.5
            End If
            If dy = 0 Then
                dy = 1
                miny = miny - 0.5
                maxy = maxy + 0.5
            End If

            ' Geometry is placed only when at least one line was read and the sheet size produced
            ' a positive drawing area.
            If iLines > 0 And wmargin > 0 And hmargin > 0 Then
                fScaleX = wmargin / dx
                fScaleY = hmargin / dy

                ' The smaller scale wins so both directions fit. Example on ANSI A with a 4 x 2
                ' part: 8.4 / 4 = 2.1 against 4.64 / 2 = 2.32 gives 2.1, then offsets 0 and (4.64
                ' - 4.2) / 2 = 0.22 centre it vertically.
                If fScaleX < fScaleY Then
                    fScale = fScaleX
                Else
                    fScale = fScaleY
                End If
                nOffsetX = (wmargin - fScale * dx) / 2
                nOffsetY = (hmargin - fScale * dy) / 2
                ' Points are first shifted so the bounding box's min corner is at the origin, then
                ' scaled about the origin, then moved to the area origin plus centring offset plus
                ' page origin; the point (minx + 4, miny + 2) lands at (x0 + 9.7, y0 + 6.25) in
                ' the example.
                trf.Scaling(New Point3D(0, 0, 0), fScale)

                For nCount = 1 To ReadDXFfile.Entities.Count
                    ent1 = ReadDXFfile.Entities(nCount - 1)
                    If TypeOf ent1 Is Line Then
                        pline1 = ent1
                        ' Clones are transformed so the entities read from the DXF are left as
                        ' they were.
                        pt1 = pline1.StartPoint.Clone()
                        ptl1 = pline1.EndPoint.Clone()

                        pt1.X -= minx
                        pt1.Y -= miny
                        ptl1.X -= minx
                        ptl1.Y -= miny

                        pt1.TransformBy(trf)
                        ptl1.TransformBy(trf)

                        pt1.X = pt1.X + fOriginX + nOffsetX + x0
                        pt1.Y = pt1.Y + fOriginY + nOffsetY + y0
                        ptl1.X = ptl1.X + fOriginX + nOffsetX + x0
                        ptl1.Y = ptl1.Y + fOriginY + nOffsetY + y0

                        Me.Entities.Add(New devDept.Eyeshot.Entities.Line(pt1, ptl1), _
                        layerstr, iColor)
                    End If
                Next

                If bDimensionsON Then
                    'Redefinicion del arreglo (x,y,z) a los puntos realmente necesarios
                    ReDim Preserve x(nPoints), y(nPoints), z(nPoints)
                    'Llamar a la funcion de intercambio implementada en la rutina ModGeneral
                    'Ordenar arreglos x,y,z
                    nPoints = UBound(x)
                    ' x, y and z are each sorted ascending on their own, so the pairing of
                    ' coordinates is lost; only the distinct levels matter for dimensioning.
                    ' Values within 0.001 of zero are snapped to 0 as each place is settled,
                    ' except the last element, which the outer loop never visits.
                    For nCount = 1 To nPoints - 1
                        For k As Integer = nCount + 1 To nPoints
                            If x(k) < x(nCount) Then
                                Swap(x(k), x(nCount))
                            End If
                        Next
                        If Math.Abs(x(nCount)) < Zero Then
                            x(nCount) = 0
                        End If
                    Next
                    nPoints = UBound(y)
                    For nCount = 1 To nPoints - 1
                        For k As Integer = nCount + 1 To nPoints
                            If y(k) < y(nCount) Then
                                Swap(y(k), y(nCount))
                            End If
                        Next
                        If Math.Abs(y(nCount)) < Zero Then
                            y(nCount) = 0
                        End If
                    Next
                    nPoints = UBound(z)
                    For nCount = 1 To nPoints - 1
                        For k As Integer = nCount + 1 To nPoints
                            If z(k) < z(nCount) Then
                                Swap(z(k), z(nCount))
                            End If
                        Next
                        If Math.Abs(z(nCount)) < Zero Then
                            z(nCount) = 0
                        End If
                    Next

                    'Borrar los puntos iguales.
                    ReDim vertices(nPoints)
                    ' On the sorted list only exact repeats are dropped, keeping the first of each
                    ' run: 0, 0, 1.5, 1.5, 3 becomes 0, 1.5, 3. Index 0 of the result stays
                    ' unused.
                    nCoordinates = 1
                    vertices(nCoordinates) = x(1)
                    For nCount = 2 To nPoints
                        If Not x(nCount) = x(nCount - 1) Then
                            nCoordinates = nCoordinates + 1
                            vertices(nCoordinates) = x(nCount)
                        End If
                    Next
                    ReDim Preserve vertices(nCoordinates)
                    x = vertices
                    ReDim vertices(nPoints)
                    nCoordinates = 1
                    vertices(nCoordinates) = y(1)
                    For nCount = 2 To nPoints
                        If Not y(nCount) = y(nCount - 1) Then
                            nCoordinates = nCoordinates + 1
                            vertices(nCoordinates) = y(nCount)
                        End If
                    Next
                    ReDim Preserve vertices(nCoordinates)
                    y = vertices
                    ReDim vertices(nPoints)
                    nCoordinates = 1
                    vertices(nCoordinates) = z(1)
                    For nCount = 2 To nPoints
                        If Not z(nCount) = z(nCount - 1) Then
                            nCoordinates = nCoordinates + 1
                            vertices(nCoordinates) = z(nCount)
                        End If
                    Next
                    ReDim Preserve vertices(nCoordinates)
                    z = vertices
                    'Obtener el valor del numero de puntos iniciales
                    nPoints = UBound(y)

                    'Plano rotado para las dimensiones en Y
                    pln = Plane.XY
                    ' The vertical dimensions use the XY plane rotated 90 degrees about Z so each
                    ' LinearDim measures along Y.
                    pln.Rotate(oMath.DegreesToRadians(90), Vector3D.AxisZ)

                    'Definir la mayor distancia en Y para 
                    'permitir dibujar las dimensiones en X
                    'posterior al dibujo de las dimensiones en Y
                    fw = 0
                    'Dimensiones en Y
                    'Dibujar las dimensiones. Primero en Y
                    'Dimension interna de Y
                    iLines = 0
                    ' One chained dimension per pair of neighbouring Y levels, built at minx and
                    ' then moved 0.125 (half of fDimGap) left of the part on the sheet. dx is
                    ' reused for the millimetre value: 0.75 in becomes 19.05, shown as [19.05].
                    ' Pairs that round to within 0.001 are skipped.
                    For nCount = 1 To nPoints - 1
                        pline1 = New Line(New Point3D(minx, y(nCount), 0), _
                                          New Point3D(minx, y(nCount + 1), 0))
                        dx = Math.Abs(Math.Round(((y(nCount + 1) - y(nCount)) * 25.4), nConv))
                        If Math.Abs(dx) > Zero Then
                            iLines = iLines + 1
                            pt1 = pline1.StartPoint.Clone()
                            pt2 = pline1.EndPoint.Clone()
                            pt1.X = pt1.X - minx
                            pt1.Y = pt1.Y - miny
                            pt2.X = pt2.X - minx
                            pt2.Y = pt2.Y - miny
                            pt1.TransformBy(trf)
                            pt2.TransformBy(trf)
                            pt1.X = pt1.X + fOriginX + nOffsetX + x0 - 0.5 * fDimGap
                            pt1.Y = pt1.Y + fOriginY + nOffsetY + y0
                            ' fw keeps the highest sheet Y of any chained Y dimension end, which
                            ' is the top of the placed part; the X dimensions are stacked above
                            ' it.
                            If pt1.Y > fw Then
                                fw = pt1.Y
                            End If
                            pt2.X = pt2.X + fOriginX + nOffsetX + x0 - 0.5 * fDimGap
                            pt2.Y = pt2.Y + fOriginY + nOffsetY + y0
                            If pt2.Y > fw Then
                                fw = pt2.Y
                            End If
                            pline1 = New Line(pt1, pt2)
                            dimY = New LinearDim(pln, pline1.StartPoint, pline1.EndPoint, pline1.MidPoint, fLinearScale)
                            With dimY
                                .Precision = nConv - 1
                                .TextSuffix = "[" & dx & "]"
                                ' LinearScale 1 / fScale makes the dimension report model length
                                ' although it is drawn scaled: at scale 2.1 a 1.575-inch sheet
                                ' span reads 0.75.
                                .LinearScale = 1 / fScale
                            End With
                            Me.Entities.Add(dimY, layerstr, iColor)
                        End If
                    Next
                    'Dimensión general de Y
                    pline1 = New Line(New Point3D(minx, y(1), 0), _
                                      New Point3D(minx, y(nPoints), 0))
                    ' The overall Y dimension sits a full fDimGap, 0.25, left of the part and is
                    ' added only when more than one chained segment was drawn, since with one it
                    ' would repeat that segment.
                    dx = Math.Abs(Math.Round(((y(nPoints) - y(1)) * 25.4), nConv))
                    'Proteger en el caso que solo dibuje una linea
                    If Math.Abs(dx) > Zero And iLines > 1 Then
                        pt1 = pline1.StartPoint.Clone()
                        pt2 = pline1.EndPoint.Clone()
                        pt1.X = pt1.X - minx
                        pt1.Y = pt1.Y - miny
                        pt2.X = pt2.X - minx
                        pt2.Y = pt2.Y - miny
                        pt1.TransformBy(trf)
                        pt2.TransformBy(trf)
                        pt1.X = pt1.X + fOriginX + nOffsetX + x0 - fDimGap
                        pt1.Y = pt1.Y + fOriginY + nOffsetY + y0
                        pt2.X = pt2.X + fOriginX + nOffsetX + x0 - fDimGap
                        pt2.Y = pt2.Y + fOriginY + nOffsetY + y0

                        pline1 = New Line(pt1, pt2)
                        dimY = New LinearDim(pln, pline1.StartPoint, pline1.EndPoint, pline1.MidPoint, fLinearScale)
                        With dimY
                            .Precision = nConv - 1
                            .TextSuffix = "[" & dx & "]"
                            .LinearScale = 1 / fScale
                        End With
                        Me.Entities.Add(dimY, layerstr, iColor)
                    End If

                    'Dimensiones en X
                    'Dibujar las dimensiones. Ahora en X
                    nPoints = UBound(x)
                    'Definir la orientacion del plano para las dimesniones en X  
                    pln = Plane.XY
                    'Dimension interna o general de X
                    iLines = 0
                    ' Horizontal dimensions use the plain XY plane; chained ones sit at fw + 0.125
                    ' and the overall one at fw + 0.25. If no chained Y dimension was drawn, fw
                    ' stays 0 and these land at absolute sheet Y 0.125 and 0.25.
                    For nCount = 1 To nPoints - 1
                        pline1 = New Line(New Point3D(x(nCount), miny, 0), _
                                          New Point3D(x(nCount + 1), miny, 0))
                        dx = Math.Abs(Math.Round(((x(nCount + 1) - x(nCount)) * 25.4), nConv))
                        If Math.Abs(dx) > Zero Then
                            iLines = iLines + 1
                            pt1 = pline1.StartPoint.Clone()
                            pt2 = pline1.EndPoint.Clone()
                            pt1.X = pt1.X - minx
                            pt1.Y = pt1.Y - miny
                            pt2.X = pt2.X - minx
                            pt2.Y = pt2.Y - miny
                            pt1.TransformBy(trf)
                            pt2.TransformBy(trf)
                            pt1.X = pt1.X + fOriginX + nOffsetX + x0

                            'Ubicar las dimensiones fuera de la pieza
                            pt1.Y = fw + 0.5 * fDimGap

                            pt2.X = pt2.X + fOriginX + nOffsetX + x0

                            'Ubicar las dimensiones fuera de la pieza
                            pt2.Y = fw + 0.5 * fDimGap

                            pline1 = New Line(pt1, pt2)
                            dimX = New LinearDim(pln, pline1.StartPoint, pline1.EndPoint, pline1.MidPoint, fLinearScale)
                            With dimX
                                .Precision = nConv - 1
                                .TextSuffix = "[" & dx & "]"
                                .LinearScale = 1 / fScale
                            End With
                            Me.Entities.Add(dimX, layerstr, iColor)
                        End If
                    Next
                    'Dimensión general de X
                    pline1 = New Line(New Point3D(x(1), miny, 0), _
                                      New Point3D(x(nPoints), miny, 0))
                    dx = Math.Abs(Math.Round(((x(nPoints) - x(1)) * 25.4), nConv))
                    'Proteger en el caso que solo dibuje una linea
                    If Math.Abs(dx) > Zero And iLines > 1 Then
                        pt1 = pline1.StartPoint.Clone()
                        pt2 = pline1.EndPoint.Clone()
                        pt1.X = pt1.X - minx
                        pt1.Y = pt1.Y - miny
                        pt2.X = pt2.X - minx
                        pt2.Y = pt2.Y - miny
                        pt1.TransformBy(trf)
                        pt2.TransformBy(trf)
                        pt1.X = pt1.X + fOriginX + nOffsetX + x0

                        'Ubicar la dimension general debajo de la cota del link
                        pt1.Y = fw + fDimGap

                        pt2.X = pt2.X + fOriginX + nOffsetX + x0

                        'Ubicar la dimension general debajo de la cota del link
                        pt2.Y = fw + fDimGap

                        pline1 = New Line(pt1, pt2)
                        dimX = New LinearDim(pln, pline1.StartPoint, pline1.EndPoint, pline1.MidPoint, fLinearScale)
                        With dimX
                            .Precision = nConv - 1
                            .TextSuffix = "[" & dx & "]"
                            .LinearScale = 1 / fScale
                        End With
                        Me.Entities.Add(dimX, layerstr, iColor)
                    End If
                End If

            End If
            ' The temporary DXF is removed only after its lines and dimensions have been placed.
            DeleteFile(sFile)
        End If
        'Textos relativos al DRAWING No.
        'Buscar el numero correspondiente al archivo sID y si no
        'esta contenido en la lista de drawings agregarlo y obtener su
        'numero correspondiente.
        no = 0
        ' The drawing's slot is the first index from 1 to MAX_DRAWINGS whose stored name equals
        ' sID.
        For nCount = 1 To MAX_DRAWINGS
            If DRAWING_NAME(nCount) = sID Then
                no = nCount
                Exit For
            End If
        Next
        ' An unknown sID is written at index MAX_DRAWINGS as it stands after IncDrawingData
        ' returns, and that index becomes its slot.
        If (no = 0) Then
            IncDrawingData()
            DRAWING_NAME(MAX_DRAWINGS) = sID
            no = MAX_DRAWINGS
        End If
        ' vnd is passed as True to every PrintText call below.
        vnd = True

        ' Each stored text for this drawing's slot is printed at its own pair of stored positions;
        ' these positions are passed as they are, without adding x0 or y0.
        PrintText(REV_REV_1(no), REV_REV_1_P1, REV_REV_1_P2, layerstr, iColor, vnd)
        PrintText(REV_DESCRIPTION_1(no), REV_DESCRIPTION_1_P1, REV_DESCRIPTION_1_P2, layerstr, iColor, vnd)
        PrintText(REV_DATE_1(no), REV_DATE_1_P1, REV_DATE_1_P2, layerstr, iColor, vnd)
        PrintText(REV_APPROVED_1(no), REV_APPROVED_1_P1, REV_APPROVED_1_P2, layerstr, iColor, vnd)
        PrintText(REV_REV_2(no), REV_REV_2_P1, REV_REV_2_P2, layerstr, iColor, vnd)
        PrintText(REV_DESCRIPTION_2(no), REV_DESCRIPTION_2_P1, REV_DESCRIPTION_2_P2, layerstr, iColor, vnd)
        PrintText(REV_DATE_2(no), REV_DATE_2_P1, REV_DATE_2_P2, layerstr, iColor, vnd)
        PrintText(REV_APPROVED_2(no), REV_APPROVED_2_P1, REV_APPROVED_2_P2, layerstr, iColor, vnd)
        PrintText(DESCRIPTION(no), DESCRIPTION_P1, DESCRIPTION_P2, layerstr, iColor, vnd)
        PrintText(PROPERTY_NAME(no), PROPERTY_NAME_P1, PROPERTY_NAME_P2, layerstr, iColor, vnd)
        PrintText(DRAWING_NO(no), DRAWING_NO_P1, DRAWING_NO_P2, layerstr, iColor, vnd)
        PrintText(TOLERANCE(no), TOLERANCE_P1, TOLERANCE_P2, layerstr, iColor, vnd)
        PrintText(REV(no), REVISIONS_P1, REVISIONS_P2, layerstr, iColor, vnd)

        'Textos relativos al SHEET No.
        PrintText(SHEET_NO(no), SHEET_NO_P1, SHEET_NO_P2, layerstr, iColor, vnd)

        ' Rayo 0.3 is the symbol's height; CircleL is the tolerance passed to each circle's Regen.
        Rayo = 0.3
        CircleL = 0.0001
        ' Projection 1: a trapezoid on the left whose short side at SYMBOL_P1.X spans 0.25 to 0.75
        ' of Rayo and whose tall side at SYMBOL_P1.X + Rayo spans the full height, plus circles of
        ' radius 0.15 and 0.075 centred 0.15 left of SYMBOL_P2.X.
        If projection = 1 Then
            pt1 = New Point3D(SYMBOL_P1.X, SYMBOL_P1.Y + Rayo * 0.25, 0)
            ptl1 = New Point3D(SYMBOL_P1.X, SYMBOL_P1.Y + Rayo * 0.75, 0)

            pt2 = New Point3D(SYMBOL_P1.X + Rayo, SYMBOL_P1.Y + Rayo, 0)
            pt3 = New Point3D(SYMBOL_P1.X + Rayo, SYMBOL_P1.Y, 0)

            Me.Entities.Add(New Line(pt1, ptl1), layerstr, iColor)
            Me.Entities.Add(New Line(ptl1, pt2), layerstr, iColor)
            Me.Entities.Add(New Line(pt2, pt3), layerstr, iColor)
            Me.Entities.Add(New Line(pt3, pt1), layerstr, iColor)

            'Circulos concentricos del simbolo
            pcenter = New Point3D(SYMBOL_P2.X - Rayo * 0.5, SYMBOL_P1.Y + Rayo * 0.5, 0)
            Dim circle1 As New Circle(pcenter, Rayo * 0.5)
            circle1.Regen(CircleL)
            Me.Entities.Add(circle1, layerstr, iColor)
            circle1 = New Circle(pcenter, Rayo * 0.25)
            circle1.Regen(CircleL)
            Me.Entities.Add(circle1, layerstr, iColor)
            'Para la vista del frente
            pt1 = New Point3D(SYMBOL_P1.X, SYMBOL_P1.Y + Rayo * 0.5, 0)
            ' The horizontal centre line crosses the whole symbol from SYMBOL_P1.X to SYMBOL_P2.X
            ' at mid height.
            ptl1 = New Point3D(SYMBOL_P2.X, SYMBOL_P1.Y + Rayo * 0.5, 0)
            Me.Entities.Add(New Line(pt1, ptl1), layerstr, iColor)
            'Para la vista leteral derecha
            pt1 = New Point3D(SYMBOL_P2.X - Rayo * 0.5, SYMBOL_P1.Y, 0)
            ptl1 = New Point3D(SYMBOL_P2.X - Rayo * 0.5, SYMBOL_P2.Y, 0)
            Me.Entities.Add(New Line(pt1, ptl1), layerstr, iColor)

        ElseIf projection = 2 Then
            ' Projection 2 mirrors the layout: circles centred 0.15 right of SYMBOL_P1.X and a
            ' trapezoid from SYMBOL_P1.X + 0.35 to SYMBOL_P2.X, with its vertical centre line
            ' through the circles.
            pcenter = New Point3D(SYMBOL_P1.X + Rayo * 0.5, SYMBOL_P1.Y + Rayo * 0.5, 0)
            Dim circle1 As New Circle(pcenter, Rayo * 0.5)
            circle1.Regen(CircleL)
            Me.Entities.Add(circle1, layerstr, iColor)
            circle1 = New Circle(pcenter, Rayo * 0.25)
            circle1.Regen(CircleL)
            Me.Entities.Add(circle1, layerstr, iColor)


            'Proyeccion en el tercer angulo
            'Rectangulo SYMBOL
            pt1 = New Point3D(SYMBOL_P1.X + 0.35, SYMBOL_P1.Y + Rayo * 0.25, 0)
            ptl1 = New Point3D(SYMBOL_P1.X + 0.35, SYMBOL_P1.Y + Rayo * 0.75, 0)

            pt2 = New Point3D(SYMBOL_P2.X, SYMBOL_P1.Y + Rayo, 0)
            pt3 = New Point3D(SYMBOL_P2.X, SYMBOL_P1.Y, 0)

            Me.Entities.Add(New Line(pt1, ptl1), layerstr, iColor)
            Me.Entities.Add(New Line(ptl1, pt2), layerstr, iColor)
            Me.Entities.Add(New Line(pt2, pt3), layerstr, iColor)
            Me.Entities.Add(New Line(pt3, pt1), layerstr, iColor)

            'Para la leyenda lateral izquierda
            pt1 = New Point3D(SYMBOL_P1.X, SYMBOL_P1.Y + Rayo * 0.5, 0)
            ptl1 = New Point3D(SYMBOL_P2.X, SYMBOL_P1.Y + Rayo * 0.5, 0)
            Me.Entities.Add(New Line(pt1, ptl1), layerstr, iColor)
            'Para la leyenda frontal inferior
            pt1 = New Point3D(SYMBOL_P1.X + Rayo * 0.5, SYMBOL_P1.Y, 0)
            ptl1 = New Point3D(SYMBOL_P1.X + Rayo * 0.5, SYMBOL_P2.Y, 0)
            Me.Entities.Add(New Line(pt1, ptl1), layerstr, iColor)

        End If

        'Corregir posicion de x0 para crear dos drawings diferentes          
        x0 = x0 + fWidth + 2 * fMargin

        'Mostrar el drawing en pantalla
        Me.Cursor = Cursors.Default
        ' x0 has just been advanced by the full sheet width, 10.5 + 2 x 0.25 = 11 on ANSI A and 17
        ' on ANSI B, so a second call starts its page right beside this one; y0 is left as it is.
        Cursor.Show()
        Exit Sub
EH:
        ' The error is reported with the method and file names, then Resume Next returns to the
        ' statement after the one that failed, so a page can finish partly built.
        ShowErrorMessage(Err.Description, "Sub CreatePage", "DraftingViewportLayout.vb")
        Resume Next
    End Sub
#End Region


End Class
End Namespace
