' Keeps the title-block data for a set of drawing sheets in parallel module-level arrays, writes
' it into an open file as a length-prefixed XML record, and reads it back. It also works out which
' sheet and which editable text box lie under a click position. SaveExtraData builds the XML in a
' temp file and copies it into the given file number. LoadExtraData reverses this and rebuilds the
' arrays through ClearDrawingsData and AddDrawing. GetDrawingPage picks the sheet under a point,
' GetDrawingTextID recomputes that sheet's boxes via GetDrawingTextsPos and tests them with
' InPoints, and GetDrawingText or GetDrawingTextTooltip then edits or describes the chosen field.
' Every caller shares the same global arrays, count, sheet size and box points, so pcr_sheetsize
' must be set before any hit testing.
Imports System.IO
Imports System.Xml
Imports devDept.Geometry

Module ModExtraData

''' <summary>
''' Sheet size code; the shown branches handle 1 (A4 horizontal) and 2 (A3 horizontal). Any other
''' value leaves sheet width and height at zero, so GetDrawingPage finds no sheet and
''' GetDrawingTextsPos moves no boxes.
''' </summary>
Public pcr_sheetsize As Integer
''' <summary>
''' Only saved and restored in this module, as the first child of Drawing_Data.
''' </summary>
Public pcr_projection As Integer

''' <summary>
''' View flags set to True by LoadExtraData when a drawing with the matching name is read; nothing
''' in this module sets them back to False, including ClearDrawingsData.
''' </summary>
Public pcd_front As Boolean
Public pcd_top As Boolean
Public pcd_bottom As Boolean
Public pcd_left_side As Boolean
Public pcd_right_side As Boolean
Public pcd_rear As Boolean
Public pcd_isometric As Boolean

''' <summary>
''' Count of drawings and also the highest used index. Every array below has MAX_DRAWINGS + 1 slots
''' and slot 0 stays empty, so drawing i lives at index i for i from 1 to MAX_DRAWINGS.
''' </summary>
Public MAX_DRAWINGS As Long
''' <summary>
''' Parallel arrays with one entry per drawing; the same index in each describes one sheet, so all
''' of them must be resized together, as ClearDrawingsData and IncDrawingData do.
''' </summary>
Public DRAWING_NAME() As String
Public REV_REV_1() As String
Public REV_DESCRIPTION_1() As String
Public REV_DATE_1() As String
Public REV_APPROVED_1() As String
Public REV_REV_2() As String
Public REV_DESCRIPTION_2() As String
Public REV_DATE_2() As String
Public REV_APPROVED_2() As String
Public DESCRIPTION() As String
Public PROPERTY_NAME() As String
Public TOLERANCE() As String
Public DRAWING_NO() As String
Public REV() As String
Public SHEET_NO() As String
''' <summary>
''' Lower-left (P1) and upper-right (P2) corners of each title-block text box in drawing
''' coordinates. They are Nothing until GetDrawingTextsPos runs, then hold the boxes of whichever
''' sheet was computed last.
''' </summary>
Public REV_REV_1_P1 As Point3D = Nothing
Public REV_REV_1_P2 As Point3D = Nothing
Public REV_DESCRIPTION_1_P1 As Point3D = Nothing
Public REV_DESCRIPTION_1_P2 As Point3D = Nothing
Public REV_DATE_1_P1 As Point3D = Nothing
Public REV_DATE_1_P2 As Point3D = Nothing
Public REV_APPROVED_1_P1 As Point3D = Nothing
Public REV_APPROVED_1_P2 As Point3D = Nothing
Public REV_REV_2_P1 As Point3D = Nothing
Public REV_REV_2_P2 As Point3D = Nothing
Public REV_DESCRIPTION_2_P1 As Point3D = Nothing
Public REV_DESCRIPTION_2_P2 As Point3D = Nothing
Public REV_DATE_2_P1 As Point3D = Nothing
Public REV_DATE_2_P2 As Point3D = Nothing
Public REV_APPROVED_2_P1 As Point3D = Nothing
Public REV_APPROVED_2_P2 As Point3D = Nothing
Public DESCRIPTION_P1 As Point3D = Nothing
Public DESCRIPTION_P2 As Point3D = Nothing
Public PROPERTY_NAME_P1 As Point3D = Nothing
Public PROPERTY_NAME_P2 As Point3D = Nothing
Public DRAWING_NO_P1 As Point3D = Nothing
Public DRAWING_NO_P2 As Point3D = Nothing
Public TOLERANCE_P1 As Point3D = Nothing
Public TOLERANCE_P2 As Point3D = Nothing
Public REVISIONS_P1 As Point3D = Nothing
Public REVISIONS_P2 As Point3D = Nothing
Public SHEET_NO_P1 As Point3D = Nothing
Public SHEET_NO_P2 As Point3D = Nothing
Public SYMBOL_P1 As Point3D = Nothing
Public SYMBOL_P2 As Point3D = Nothing


''' <summary>
''' Resets to zero drawings; each array is reallocated with a single unused slot 0, discarding all
''' old entries.
''' </summary>
Public Sub ClearDrawingsData()

    MAX_DRAWINGS = 0
    ReDim DRAWING_NAME(MAX_DRAWINGS)
    ReDim REV_REV_1(MAX_DRAWINGS)
    ReDim REV_DESCRIPTION_1(MAX_DRAWINGS)
    ReDim REV_DATE_1(MAX_DRAWINGS)
    ReDim REV_APPROVED_1(MAX_DRAWINGS)
    ReDim REV_REV_2(MAX_DRAWINGS)
    ReDim REV_DESCRIPTION_2(MAX_DRAWINGS)
    ReDim REV_DATE_2(MAX_DRAWINGS)
    ReDim REV_APPROVED_2(MAX_DRAWINGS)
    ReDim DESCRIPTION(MAX_DRAWINGS)
    ReDim PROPERTY_NAME(MAX_DRAWINGS)
    ReDim TOLERANCE(MAX_DRAWINGS)
    ReDim DRAWING_NO(MAX_DRAWINGS)
    ReDim REV(MAX_DRAWINGS)
    ReDim SHEET_NO(MAX_DRAWINGS)

End Sub

''' <summary>
''' Reads the record SaveExtraData wrote at the current position of file number iFr: an Integer
''' length followed by that many characters of XML. A file number of 0 returns at once, and at end
''' of file nothing is read and all state stays as it was.
''' </summary>
Sub LoadExtraData(ByVal iFr As Integer)

    If iFr = 0 Then Exit Sub
    ' Any error jumps to L15, which only closes and deletes the temp file. Sheets added before the error stay
    ' loaded, and pcr_projection and pcr_sheetsize keep their old values.
    On Error GoTo L15
    If EOF(iFr) Then Exit Sub

    ' The XML text is copied to a temp file so XmlDocument can load it from a FileStream; the temp
    ' file is removed at L15 on both the normal path and the error path.
    Dim sTempFile As String = GetTempFile("", "")
    Dim iTempFr As Integer = FreeFile()
    FileOpen(iTempFr, sTempFile, OpenMode.Binary)
    Dim lLength As Integer
    FileGet(iFr, lLength)
    ' Space makes a buffer of lLength characters; FileGet on a string in binary mode reads as much
    ' as the string's current length, so the length prefix alone decides how much of iFr is
    ' consumed.
    Dim tmp As String = Space(lLength)
    FileGet(iFr, tmp)
    FilePut(iTempFr, tmp)
    FileClose(iTempFr)

    Dim oXMLDocument As XmlDocument = New XmlDocument
    ' With no resolver, no external DTDs or entities are fetched while the document loads.
    oXMLDocument.XmlResolver = Nothing
    Dim oFileStream As New FileStream(sTempFile, FileMode.Open, FileAccess.Read)
    oXMLDocument.Load(oFileStream)
    oFileStream.Close()

    'Drawings read
    Dim xRoleList = oXMLDocument.GetElementsByTagName("Drawing")
    Dim LI As Integer
    Dim ID As String
    ' Existing drawings are discarded only after the XML has loaded, so a record that fails to
    ' parse leaves the previous sheets in place.
    ClearDrawingsData()
    MAX_DRAWINGS = 0
    For LI = 0 To xRoleList.Count - 1
        ' Children are read by position in the order SaveExtraData writes them: 0 is the id, 1 the
        ' name, 2 to 9 the two revision rows, and 10 to 15 the title fields. XmlDocument drops the
        ' indentation whitespace by default, so Item(n) is the n-th element. A Drawing element
        ' with fewer than 16 children raises an error and jumps to L15.
        ID = xRoleList(LI).ChildNodes.Item(0).InnerText.Trim
        Dim Name As String = xRoleList(LI).ChildNodes.Item(1).InnerText.Trim
        ' The drawing name is matched without regard to case; a name not listed here changes no
        ' flag, but the drawing is still added below.
        Select Case LCase(Name)
            Case "pcd_front" : pcd_front = True
            Case "pcd_top" : pcd_top = True
            Case "pcd_bottom" : pcd_bottom = True
            Case "pcd_left_side" : pcd_left_side = True
            Case "pcd_right_side" : pcd_right_side = True
            Case "pcd_rear" : pcd_rear = True
            Case "pcd_isometric" : pcd_isometric = True
        End Select

        Dim sREV_REV_1 As String = xRoleList(LI).ChildNodes.Item(2).InnerText.Trim
        Dim sREV_DESCRIPTION_1 As String = xRoleList(LI).ChildNodes.Item(3).InnerText.Trim
        Dim sREV_DATE_1 As String = xRoleList(LI).ChildNodes.Item(4).InnerText.Trim
        Dim sREV_APPROVED_1 As String = xRoleList(LI).ChildNodes.Item(5).InnerText.Trim
        Dim sREV_REV_2 As String = xRoleList(LI).ChildNodes.Item(6).InnerText.Trim
        Dim sREV_DESCRIPTION_2 As String = xRoleList(LI).ChildNodes.Item(7).InnerText.Trim
        Dim sREV_DATE_2 As String = xRoleList(LI).ChildNodes.Item(8).InnerText.Trim
        Dim sREV_APPROVED_2 As String = xRoleList(LI).ChildNodes.Item(9).InnerText.Trim
        Dim sDESCRIPTION As String = xRoleList(LI).ChildNodes.Item(10).InnerText.Trim
        Dim sPROPERTY_NAME As String = xRoleList(LI).ChildNodes.Item(11).InnerText.Trim
        Dim sTOLERANCE As String = xRoleList(LI).ChildNodes.Item(12).InnerText.Trim
        Dim sDRAWING_NO As String = xRoleList(LI).ChildNodes.Item(13).InnerText.Trim
        Dim sREV As String = xRoleList(LI).ChildNodes.Item(14).InnerText.Trim
        Dim sSHEET_NO As String = xRoleList(LI).ChildNodes.Item(15).InnerText.Trim

        ' Drawings are appended in document order, so the first Drawing element becomes index 1
        ' whatever its stored id.
        AddDrawing(Name, sREV_REV_1, sREV_DESCRIPTION_1, sREV_DATE_1, sREV_APPROVED_1,
                   sREV_REV_2, sREV_DESCRIPTION_2, sREV_DATE_2, sREV_APPROVED_2,
                   sDESCRIPTION, sPROPERTY_NAME, sTOLERANCE, sDRAWING_NO, sREV, sSHEET_NO)
    Next LI

    ' Only the first Drawing_Data element is used; if the document has none, indexing it raises an
    ' error and the L15 path runs.
    xRoleList = oXMLDocument.GetElementsByTagName("Drawing_Data")
    LI = 0
    ' Val reads the leading number from the text and gives 0 when there is none.
    pcr_projection = Val(xRoleList(LI).ChildNodes.Item(0).InnerText.Trim)
    pcr_sheetsize = Val(xRoleList(LI).ChildNodes.Item(1).InnerText.Trim)

' Reached both after normal completion and from any error above.
L15:
    If oFileStream IsNot Nothing Then oFileStream.Close()
    If iTempFr <> 0 Then FileClose(iTempFr)
    Call DeleteFile(sTempFile)

End Sub

''' <summary>
''' Grows every parallel array by one slot and keeps existing entries; MAX_DRAWINGS is raised first
''' so it names the new last index.
''' </summary>
Sub IncDrawingData()
    MAX_DRAWINGS = MAX_DRAWINGS + 1
    ReDim Preserve DRAWING_NAME(MAX_DRAWINGS)
    ReDim Preserve REV_REV_1(MAX_DRAWINGS)
    ReDim Preserve REV_DESCRIPTION_1(MAX_DRAWINGS)
    ReDim Preserve REV_DATE_1(MAX_DRAWINGS)
    ReDim Preserve REV_APPROVED_1(MAX_DRAWINGS)
    ReDim Preserve REV_REV_2(MAX_DRAWINGS)
    ReDim Preserve REV_DESCRIPTION_2(MAX_DRAWINGS)
    ReDim Preserve REV_DATE_2(MAX_DRAWINGS)
    ReDim Preserve REV_APPROVED_2(MAX_DRAWINGS)
    ReDim Preserve DESCRIPTION(MAX_DRAWINGS)
    ReDim Preserve PROPERTY_NAME(MAX_DRAWINGS)
    ReDim Preserve TOLERANCE(MAX_DRAWINGS)
    ReDim Preserve DRAWING_NO(MAX_DRAWINGS)
    ReDim Preserve REV(MAX_DRAWINGS)
    ReDim Preserve SHEET_NO(MAX_DRAWINGS)
End Sub

''' <summary>
''' Appends one drawing at the new last index. Example: with MAX_DRAWINGS = 2, IncDrawingData makes
''' it 3 and resizes the arrays to four slots (0 to 3), and the arguments fill index 3.
''' </summary>
Public Sub AddDrawing(ByVal sName As String, ByVal sREV_REV_1 As String, ByVal sREV_DESCRIPTION_1 As String, ByVal sREV_DATE_1 As String,
                      ByVal sREV_APPROVED_1 As String, ByVal sREV_REV_2 As String, ByVal sREV_DESCRIPTION_2 As String, ByVal sREV_DATE_2 As String,
                      ByVal sREV_APPROVED_2 As String, ByVal sDESCRIPTION As String, ByVal sPROPERTY_NAME As String, ByVal sTOLERANCE As String,
                      ByVal sDRAWING_NO As String, ByVal sREV As String, ByVal sSHEET_NO As String)
    
    IncDrawingData()
    DRAWING_NAME(MAX_DRAWINGS) = sName
    REV_REV_1(MAX_DRAWINGS) = sREV_REV_1
    REV_DESCRIPTION_1(MAX_DRAWINGS) = sREV_DESCRIPTION_1
    REV_DATE_1(MAX_DRAWINGS) = sREV_DATE_1
    REV_APPROVED_1(MAX_DRAWINGS) = sREV_APPROVED_1
    REV_REV_2(MAX_DRAWINGS) = sREV_REV_2
    REV_DESCRIPTION_2(MAX_DRAWINGS) = sREV_DESCRIPTION_2
    REV_DATE_2(MAX_DRAWINGS) = sREV_DATE_2
    REV_APPROVED_2(MAX_DRAWINGS) = sREV_APPROVED_2
    DESCRIPTION(MAX_DRAWINGS) = sDESCRIPTION
    PROPERTY_NAME(MAX_DRAWINGS) = sPROPERTY_NAME
    TOLERANCE(MAX_DRAWINGS) = sTOLERANCE
    DRAWING_NO(MAX_DRAWINGS) = sDRAWING_NO
    REV(MAX_DRAWINGS) = sREV
    SHEET_NO(MAX_DRAWINGS) = sSHEET_NO

End Sub

''' <summary>
''' Writes all drawings and the two sheet settings as XML into a temp file, then copies the file
''' into iFr as an Integer length followed by the text, the layout LoadExtraData expects. File
''' number 0 writes nothing.
''' </summary>
Public Sub SaveExtraData(ByVal iFr As Integer)

    If iFr = 0 Then Exit Sub
    Dim sTempFile As String = GetTempFile("", "")
    Dim oXMLDocument As XmlTextWriter
    ' The XML is written as UTF-8; WriteStartDocument(True) marks the declaration as standalone.
    oXMLDocument = New XmlTextWriter(sTempFile, System.Text.Encoding.UTF8)
    oXMLDocument.WriteStartDocument(True)
    oXMLDocument.Formatting = Formatting.Indented
    oXMLDocument.Indentation = 2

    'Drawings
    oXMLDocument.WriteStartElement("Drawings")
    Dim i As Integer
    ' Index 0 is skipped. With MAX_DRAWINGS = 0 the loop writes no Drawing elements, but
    ' Drawing_Data is still written.
    For i = 1 To MAX_DRAWINGS
        oXMLDocument.WriteStartElement("Drawing")
        oXMLDocument.WriteStartElement("Drawing_id")
        ' The id written is the array index; LoadExtraData reads it back but places each drawing
        ' by document order.
        oXMLDocument.WriteString(i)
        oXMLDocument.WriteEndElement()
        oXMLDocument.WriteStartElement("Drawing_name")
        oXMLDocument.WriteString(DRAWING_NAME(i))
        oXMLDocument.WriteEndElement()
        oXMLDocument.WriteStartElement("REV_REV_1")
        oXMLDocument.WriteString(REV_REV_1(i))
        oXMLDocument.WriteEndElement()
        oXMLDocument.WriteStartElement("REV_DESCRIPTION_1")
        oXMLDocument.WriteString(REV_DESCRIPTION_1(i))
        oXMLDocument.WriteEndElement()
        oXMLDocument.WriteStartElement("REV_DATE_1")
        oXMLDocument.WriteString(REV_DATE_1(i))
        oXMLDocument.WriteEndElement()
        oXMLDocument.WriteStartElement("REV_APPROVED_1")
        oXMLDocument.WriteString(REV_APPROVED_1(i))
        oXMLDocument.WriteEndElement()
        oXMLDocument.WriteStartElement("REV_REV_2")
        oXMLDocument.WriteString(REV_REV_2(i))
        oXMLDocument.WriteEndElement()
        oXMLDocument.WriteStartElement("REV_DESCRIPTION_2")
        oXMLDocument.WriteString(REV_DESCRIPTION_2(i))
        oXMLDocument.WriteEndElement()
        oXMLDocument.WriteStartElement("REV_DATE_2")
        oXMLDocument.WriteString(REV_DATE_2(i))
        oXMLDocument.WriteEndElement()
        oXMLDocument.WriteStartElement("REV_APPROVED_2")
        oXMLDocument.WriteString(REV_APPROVED_2(i))
        oXMLDocument.WriteEndElement()
        oXMLDocument.WriteStartElement("DESCRIPTION")
        oXMLDocument.WriteString(DESCRIPTION(i))
        oXMLDocument.WriteEndElement()
        oXMLDocument.WriteStartElement("PROPERTY_NAME")
        oXMLDocument.WriteString(PROPERTY_NAME(i))
        oXMLDocument.WriteEndElement()
        oXMLDocument.WriteStartElement("TOLERANCE")
        oXMLDocument.WriteString(TOLERANCE(i))
        oXMLDocument.WriteEndElement()
        oXMLDocument.WriteStartElement("DRAWING_NO")
        oXMLDocument.WriteString(DRAWING_NO(i))
        oXMLDocument.WriteEndElement()
        oXMLDocument.WriteStartElement("REV")
        oXMLDocument.WriteString(REV(i))
        oXMLDocument.WriteEndElement()
        oXMLDocument.WriteStartElement("SHEET_NO")
        oXMLDocument.WriteString(SHEET_NO(i))
        oXMLDocument.WriteEndElement()
        oXMLDocument.WriteEndElement()
    Next i

    'Drawings Data
    oXMLDocument.WriteStartElement("Drawing_Data")
    ' The order here is the order LoadExtraData reads: projection at child 0 and sheet size at
    ' child 1.
    oXMLDocument.WriteStartElement("pcr_projection")
    oXMLDocument.WriteString(pcr_projection)
    oXMLDocument.WriteEndElement()
    oXMLDocument.WriteStartElement("pcr_sheetsize")
    oXMLDocument.WriteString(pcr_sheetsize)
    oXMLDocument.WriteEndElement()
    oXMLDocument.WriteEndElement()

    ' Closes the Drawings root, which holds both the Drawing elements and Drawing_Data.
    oXMLDocument.WriteEndElement()

    oXMLDocument.WriteEndDocument()
    ' The writer must be closed before the temp file is reopened, so all buffered text is on disk
    ' and LOF reports the full size.
    oXMLDocument.Close()

    Dim iTempFr As Integer = FreeFile()
    FileOpen(iTempFr, sTempFile, OpenMode.Binary)
    ' The buffer is sized from LOF, the temp file's length in bytes.
    Dim s As String = Space(LOF(iTempFr))
    FileGet(iTempFr, s)
    FileClose(iTempFr)
    Call DeleteFile(sTempFile)

    ' Len returns an Integer, which FilePut writes as four bytes, matching the Integer that
    ' LoadExtraData reads back as the length.
    FilePut(iFr, Len(s))
    FilePut(iFr, s)

End Sub

'PUT ALL TEXTS POSITIONS ON DRAWING (FOR THE PAGE INDEX)
Public Sub GetDrawingTextsPos(ByVal sheetsize As Integer, ByVal x0 As Double, ByVal y0 As Double)
    ' Each box is a fixed offset from the sheet origin (x0, y0), so one table serves every sheet;
    ' GetDrawingTextID passes x0 = (page - 1) * sheet width. Example: A4, page 3 gives x0 = 22, so
    ' the first revision-number box spans x 27.31 to 27.6 and y 7.5 to 7.8. Sizes other than 1 and
    ' 2 leave all points as they were.
    If sheetsize = 1 Then
        'A4 HORIZONTAL
        REV_REV_1_P1 = New Point3D(x0 + 5.31, y0 + 7.5, 0)
        REV_REV_1_P2 = New Point3D(x0 + 5.6, y0 + 7.8, 0)
        REV_DESCRIPTION_1_P1 = New Point3D(x0 + 5.8, y0 + 7.5, 0)
        REV_DESCRIPTION_1_P2 = New Point3D(x0 + 8.7, y0 + 7.8, 0)
        REV_DATE_1_P1 = New Point3D(x0 + 8.8, y0 + 7.5, 0)
        REV_DATE_1_P2 = New Point3D(x0 + 9.7, y0 + 7.8, 0)
        REV_APPROVED_1_P1 = New Point3D(x0 + 9.8, y0 + 7.5, 0)
        REV_APPROVED_1_P2 = New Point3D(x0 + 10.8, y0 + 7.8, 0)

        ' On A4 the second revision row sits 0.4 lower than the first, with nearly the same column
        ' edges.
        REV_REV_2_P1 = New Point3D(x0 + 5.3, y0 + 7.1, 0)
        REV_REV_2_P2 = New Point3D(x0 + 5.6, y0 + 7.4, 0)
        REV_DESCRIPTION_2_P1 = New Point3D(x0 + 5.8, y0 + 7.1, 0)
        REV_DESCRIPTION_2_P2 = New Point3D(x0 + 8.7, y0 + 7.4, 0)
        REV_DATE_2_P1 = New Point3D(x0 + 8.8, y0 + 7.1, 0)
        REV_DATE_2_P2 = New Point3D(x0 + 9.7, y0 + 7.4, 0)
        REV_APPROVED_2_P1 = New Point3D(x0 + 9.8, y0 + 7.1, 0)
        REV_APPROVED_2_P2 = New Point3D(x0 + 10.7, y0 + 7.4, 0)

        DESCRIPTION_P1 = New Point3D(x0 + 0.32, y0 + 0.73, 0)
        DESCRIPTION_P2 = New Point3D(x0 + 5.66, y0 + 1.12, 0)
        PROPERTY_NAME_P1 = New Point3D(x0 + 0.32, y0 + 0.35, 0)
        PROPERTY_NAME_P2 = New Point3D(x0 + 5.66, y0 + 0.53, 0)
        DRAWING_NO_P1 = New Point3D(x0 + 5.84, y0 + 0.73, 0)
        DRAWING_NO_P2 = New Point3D(x0 + 9.6, y0 + 1.12, 0)
        TOLERANCE_P1 = New Point3D(x0 + 5.86, y0 + 0.35, 0)
        TOLERANCE_P2 = New Point3D(x0 + 8.4, y0 + 0.53, 0)
        REVISIONS_P1 = New Point3D(x0 + 10.13, y0 + 0.73, 0)
        REVISIONS_P2 = New Point3D(x0 + 10.7, y0 + 1.11, 0)
        SHEET_NO_P1 = New Point3D(x0 + 9.3, y0 + 0.3, 0)
        SHEET_NO_P2 = New Point3D(x0 + 10.7, y0 + 0.6, 0)
        ' The symbol box is placed here, but GetDrawingTextID does not test it, so a click inside
        ' it returns no ID.
        SYMBOL_P1 = New Point3D(x0 + 8.55, y0 + 0.3, 0)
        SYMBOL_P2 = New Point3D(x0 + 9.19, y0 + 0.6, 0)

    ElseIf sheetsize = 2 Then
        'A3 HORIZONTAL
        REV_REV_1_P1 = New Point3D(x0 + 0.3, y0 + 0.68, 0)
        REV_REV_1_P2 = New Point3D(x0 + 0.69, y0 + 1, 0)
        REV_DESCRIPTION_1_P1 = New Point3D(x0 + 0.8, y0 + 0.68, 0)
        REV_DESCRIPTION_1_P2 = New Point3D(x0 + 3.7, y0 + 1, 0)
        REV_DATE_1_P1 = New Point3D(x0 + 3.8, y0 + 0.68, 0)
        REV_DATE_1_P2 = New Point3D(x0 + 4.68, y0 + 1, 0)
        REV_APPROVED_1_P1 = New Point3D(x0 + 4.8, y0 + 0.68, 0)
        REV_APPROVED_1_P2 = New Point3D(x0 + 5.7, y0 + 1, 0)

        REV_REV_2_P1 = New Point3D(x0 + 0.3, y0 + 0.3, 0)
        REV_REV_2_P2 = New Point3D(x0 + 0.7, y0 + 0.6, 0)
        REV_DESCRIPTION_2_P1 = New Point3D(x0 + 0.8, y0 + 0.3, 0)
        REV_DESCRIPTION_2_P2 = New Point3D(x0 + 3.7, y0 + 0.6, 0)
        REV_DATE_2_P1 = New Point3D(x0 + 3.8, y0 + 0.3, 0)
        REV_DATE_2_P2 = New Point3D(x0 + 4.7, y0 + 0.6, 0)
        REV_APPROVED_2_P1 = New Point3D(x0 + 4.8, y0 + 0.3, 0)
        REV_APPROVED_2_P2 = New Point3D(x0 + 5.7, y0 + 0.6, 0)

        DESCRIPTION_P1 = New Point3D(x0 + 5.8, y0 + 0.68, 0)
        DESCRIPTION_P2 = New Point3D(x0 + 11.7, y0 + 1.1, 0)
        PROPERTY_NAME_P1 = New Point3D(x0 + 5.8, y0 + 0.3, 0)
        PROPERTY_NAME_P2 = New Point3D(x0 + 11.7, y0 + 0.5, 0)
        DRAWING_NO_P1 = New Point3D(x0 + 11.8, y0 + 0.68, 0)
        DRAWING_NO_P2 = New Point3D(x0 + 15.7, y0 + 1.1, 0)
        TOLERANCE_P1 = New Point3D(x0 + 11.8, y0 + 0.3, 0)
        TOLERANCE_P2 = New Point3D(x0 + 14.3, y0 + 0.5, 0)
        REVISIONS_P1 = New Point3D(x0 + 16.0, y0 + 0.68, 0)
        REVISIONS_P2 = New Point3D(x0 + 16.67, y0 + 1.18, 0)
        SHEET_NO_P1 = New Point3D(x0 + 15.3, y0 + 0.3, 0)
        SHEET_NO_P2 = New Point3D(x0 + 16.67, y0 + 0.58, 0)
        SYMBOL_P1 = New Point3D(x0 + 14.56, y0 + 0.3, 0)
        SYMBOL_P2 = New Point3D(x0 + 15.2, y0 + 0.58, 0)
    End If

End Sub

''' <summary>
''' Returns the 1-based sheet under (x, y), with sheets laid side by side from x = 0, each dWidth
''' wide and dHeight tall; 0 means no sheet. Edges are excluded by the strict comparisons. Example:
''' A3 (17 by 11), x = 40, y = 5: sheet 1 spans 0 to 17, sheet 2 17 to 34 and sheet 3 34 to 51, so 3
''' is returned; x = 17 exactly returns 0.
''' </summary>
Public Function GetDrawingPage(ByVal x As Double, ByVal y As Double) As Long

    If MAX_DRAWINGS = 0 Then Return 0

    Dim dWidth As Double
    Dim dHeight As Double
    If pcr_sheetsize = 1 Then
        'A4 HORIZONTAL
        dWidth = 11
        dHeight = 8.5
    ElseIf pcr_sheetsize = 2 Then
        'A3 HORIZONTAL
        dWidth = 17
        dHeight = 11
    End If

    ' An unhandled sheet size leaves dHeight at 0, so this test fails and the result is 0.
    If y > 0 And y < dHeight Then
        Dim i As Long
        For i = 1 To MAX_DRAWINGS
            If x > (i - 1) * dWidth And x < i * dWidth Then Return i
        Next i
    End If

    Return 0

End Function

''' <summary>
''' Inclusive rectangle test. It needs p1 to be the lower-left corner and p2 the upper-right, which
''' is how GetDrawingTextsPos builds every box.
''' </summary>
Public Function InPoints(ByVal x As Double, ByVal y As Double, ByVal p1 As Point3D, ByVal p2 As Point3D) As Boolean

    If x >= p1.X And x <= p2.X Then
        If y >= p1.Y And y <= p2.Y Then
            Return True
        End If
    End If
    Return False

End Function

''' <summary>
''' Finds which title-block field of sheet pPage contains (x, y) and returns its ID, passing the box
''' corners back through P1 and P2. With no match both are set to Nothing and "" is returned. The
''' boxes are recomputed for this page on each call, which overwrites the shared box points.
''' </summary>
Public Function GetDrawingTextID(ByVal pPage As Long, ByVal x As Double, ByVal y As Double, ByRef P1 As Point3D, ByRef P2 As Point3D) As String

    ' With no drawings, the numeric 0 is converted to the string result "0", not "".
    If MAX_DRAWINGS = 0 Then Return 0

    Dim dWidth As Double
    Dim dHeight As Double
    If pcr_sheetsize = 1 Then
        'A4 HORIZONTAL
        dWidth = 11
        dHeight = 8.5
    ElseIf pcr_sheetsize = 2 Then
        'A3 HORIZONTAL
        dWidth = 17
        dHeight = 11
    End If
    ' y0 is 0 because sheets are laid out only along x, as in GetDrawingPage.
    Call GetDrawingTextsPos(pcr_sheetsize, (pPage - 1) * dWidth, 0)

    'Revisions

    If InPoints(x, y, REV_REV_1_P1, REV_REV_1_P2) Then
        P1 = REV_REV_1_P1
        P2 = REV_REV_1_P2
        Return "REV_REV_1"
    ElseIf InPoints(x, y, REV_DESCRIPTION_1_P1, REV_DESCRIPTION_1_P2) Then
        P1 = REV_DESCRIPTION_1_P1
        P2 = REV_DESCRIPTION_1_P2
        Return "REV_DESCRIPTION_1"
    ElseIf InPoints(x, y, REV_DATE_1_P1, REV_DATE_1_P2) Then
        P1 = REV_DATE_1_P1
        P2 = REV_DATE_1_P2
        Return "REV_DATE_1"
    ElseIf InPoints(x, y, REV_APPROVED_1_P1, REV_APPROVED_1_P2) Then
        P1 = REV_APPROVED_1_P1
        P2 = REV_APPROVED_1_P2
        Return "REV_APPROVED_1"

    ElseIf InPoints(x, y, REV_REV_2_P1, REV_REV_2_P2) Then
        P1 = REV_REV_2_P1
        P2 = REV_REV_2_P2
        Return "REV_REV_2"
    ElseIf InPoints(x, y, REV_DESCRIPTION_2_P1, REV_DESCRIPTION_2_P2) Then
        P1 = REV_DESCRIPTION_2_P1
        P2 = REV_DESCRIPTION_2_P2
        Return "REV_DESCRIPTION_2"
    ElseIf InPoints(x, y, REV_DATE_2_P1, REV_DATE_2_P2) Then
        P1 = REV_DATE_2_P1
        P2 = REV_DATE_2_P2
        Return "REV_DATE_2"
    ElseIf InPoints(x, y, REV_APPROVED_2_P1, REV_APPROVED_2_P2) Then
        P1 = REV_APPROVED_2_P1
        P2 = REV_APPROVED_2_P2
        Return "REV_APPROVED_2"

    ElseIf InPoints(x, y, DESCRIPTION_P1, DESCRIPTION_P2) Then
        P1 = DESCRIPTION_P1
        P2 = DESCRIPTION_P2
        Return "DESCRIPTION"
    ElseIf InPoints(x, y, PROPERTY_NAME_P1, PROPERTY_NAME_P2) Then
        P1 = PROPERTY_NAME_P1
        P2 = PROPERTY_NAME_P2
        Return "PROPERTY_NAME"
    ElseIf InPoints(x, y, DRAWING_NO_P1, DRAWING_NO_P2) Then
        P1 = DRAWING_NO_P1
        P2 = DRAWING_NO_P2
        Return "DRAWING_NO"
    ElseIf InPoints(x, y, TOLERANCE_P1, TOLERANCE_P2) Then
        P1 = TOLERANCE_P1
        P2 = TOLERANCE_P2
        Return "TOLERANCE"
    ElseIf InPoints(x, y, REVISIONS_P1, REVISIONS_P2) Then
        P1 = REVISIONS_P1
        P2 = REVISIONS_P2
        Return "REVISIONS"
    ElseIf InPoints(x, y, SHEET_NO_P1, SHEET_NO_P2) Then
        P1 = SHEET_NO_P1
        P2 = SHEET_NO_P2
        Return "SHEET_NO"
    End If

    P1 = Nothing
    P2 = Nothing
    Return ""

End Function

''' <summary>
''' Opens an InputBox prefilled with the field's current value on sheet pPage, stores the answer in
''' that field and returns it; the dialog title is the translated drawing name. InputBox returns an
''' empty string when cancelled, so cancelling stores an empty value. pPage must be between 1 and
''' MAX_DRAWINGS, as GetDrawingPage returns for a hit.
''' </summary>
Public Function GetDrawingText(ByVal pPage As Long, ByVal sTextID As String) As String

    Dim sText As String = ""
    Dim sCurText As String = ""

    Dim sPrompt As String = g_oTranslator.GetText(DRAWING_NAME(pPage))
    Dim sInput As String

    ' IDs are the strings returned by GetDrawingTextID; the numbered revision rows share one
    ' translation key with " 1" or " 2" appended.
    Select Case sTextID
        Case "REV_REV_1"
            sInput = g_oTranslator.GetText("REV_REV") & " 1"
            sCurText = REV_REV_1(pPage)
            REV_REV_1(pPage) = InputBox(sInput & " = ", sPrompt, sCurText)
            Return REV_REV_1(pPage)

        Case "REV_DESCRIPTION_1"
            sInput = g_oTranslator.GetText("REV_DESCRIPTION") & " 1"
            sCurText = REV_DESCRIPTION_1(pPage)
            REV_DESCRIPTION_1(pPage) = InputBox(sInput & " = ", sPrompt, sCurText)
            Return REV_DESCRIPTION_1(pPage)

        Case "REV_DATE_1"
            sInput = g_oTranslator.GetText("REV_DATE") & " 1"
            sCurText = REV_DATE_1(pPage)
            REV_DATE_1(pPage) = InputBox(sInput & " = ", sPrompt, sCurText)
            Return REV_DATE_1(pPage)

        Case "REV_APPROVED_1"
            sInput = g_oTranslator.GetText("REV_APPROVED") & " 1"
            sCurText = REV_APPROVED_1(pPage)
            REV_APPROVED_1(pPage) = InputBox(sInput & " = ", sPrompt, sCurText)
            Return REV_APPROVED_1(pPage)

        Case "REV_REV_2"
            sInput = g_oTranslator.GetText("REV_REV") & " 2"
            sCurText = REV_REV_2(pPage)
            REV_REV_2(pPage) = InputBox(sInput & " = ", sPrompt, sCurText)
            Return REV_REV_2(pPage)

        Case "REV_DESCRIPTION_2"
            sInput = g_oTranslator.GetText("REV_DESCRIPTION") & " 2"
            sCurText = REV_DESCRIPTION_2(pPage)
            REV_DESCRIPTION_2(pPage) = InputBox(sInput & " = ", sPrompt, sCurText)
            Return REV_DESCRIPTION_2(pPage)

        Case "REV_DATE_2"
            sInput = g_oTranslator.GetText("REV_DATE") & " 2"
            sCurText = REV_DATE_2(pPage)
            REV_DATE_2(pPage) = InputBox(sInput & " = ", sPrompt, sCurText)
            Return REV_DATE_2(pPage)

        Case "REV_APPROVED_2"
            sInput = g_oTranslator.GetText("REV_APPROVED") & " 2"
            sCurText = REV_APPROVED_2(pPage)
            REV_APPROVED_2(pPage) = InputBox(sInput & " = ", sPrompt, sCurText)
            Return REV_APPROVED_2(pPage)

        Case "DESCRIPTION"
            sInput = g_oTranslator.GetText("DESCRIPTION")
            sCurText = DESCRIPTION(pPage)
            DESCRIPTION(pPage) = InputBox(sInput & " = ", sPrompt, sCurText)
            Return DESCRIPTION(pPage)

        Case "PROPERTY_NAME"
            sInput = g_oTranslator.GetText("PROPERTY_NAME")
            sCurText = PROPERTY_NAME(pPage)
            PROPERTY_NAME(pPage) = InputBox(sInput & " = ", sPrompt, sCurText)
            Return PROPERTY_NAME(pPage)

        Case "DRAWING_NO"
            sInput = g_oTranslator.GetText("DRAWING_NO")
            sCurText = DRAWING_NO(pPage)
            DRAWING_NO(pPage) = InputBox(sInput & " = ", sPrompt, sCurText)
            Return DRAWING_NO(pPage)

        Case "TOLERANCE"
            sInput = g_oTranslator.GetText("TOLERANCE")
            sCurText = TOLERANCE(pPage)
            TOLERANCE(pPage) = InputBox(sInput & " = ", sPrompt, sCurText)
            Return TOLERANCE(pPage)

        Case "REVISIONS"
            ' REVISIONS edits the REV array and uses the REV label.
            sInput = g_oTranslator.GetText("REV")
            sCurText = REV(pPage)
            REV(pPage) = InputBox(sInput & " = ", sPrompt, sCurText)
            Return REV(pPage)

        Case "SHEET_NO"
            sInput = g_oTranslator.GetText("SHEET_NO")
            sCurText = SHEET_NO(pPage)
            SHEET_NO(pPage) = InputBox(sInput & " = ", sPrompt, sCurText)
            Return SHEET_NO(pPage)

    End Select


    ' An unknown ID, including "" from a missed click, changes nothing and returns the text
    ' "False".
    Return "False"

End Function

''' <summary>
''' Builds hover text for a field: the translated drawing name, a line break, then the field label
''' from the same keys GetDrawingText uses. Unknown or empty IDs give "", and no field is edited.
''' </summary>
Public Function GetDrawingTextTooltip(ByVal pPage As Long, ByVal sTextID As String) As String

    Dim sText As String = ""
    Dim sCurText As String = ""

    Dim sPrompt As String = g_oTranslator.GetText(DRAWING_NAME(pPage))
    Dim sInput As String

    Select Case sTextID
        Case "REV_REV_1"
            sInput = g_oTranslator.GetText("REV_REV") & " 1"

        Case "REV_DESCRIPTION_1"
            sInput = g_oTranslator.GetText("REV_DESCRIPTION") & " 1"

        Case "REV_DATE_1"
            sInput = g_oTranslator.GetText("REV_DATE") & " 1"

        Case "REV_APPROVED_1"
            sInput = g_oTranslator.GetText("REV_APPROVED") & " 1"

        Case "REV_REV_2"
            sInput = g_oTranslator.GetText("REV_REV") & " 2"

        Case "REV_DESCRIPTION_2"
            sInput = g_oTranslator.GetText("REV_DESCRIPTION") & " 2"

        Case "REV_DATE_2"
            sInput = g_oTranslator.GetText("REV_DATE") & " 2"

        Case "REV_APPROVED_2"
            sInput = g_oTranslator.GetText("REV_APPROVED") & " 2"

        Case "DESCRIPTION"
            sInput = g_oTranslator.GetText("DESCRIPTION")

        Case "PROPERTY_NAME"
            sInput = g_oTranslator.GetText("PROPERTY_NAME")

        Case "DRAWING_NO"
            sInput = g_oTranslator.GetText("DRAWING_NO")

        Case "TOLERANCE"
            sInput = g_oTranslator.GetText("TOLERANCE")

        Case "REVISIONS"
            sInput = g_oTranslator.GetText("REV")

        Case "SHEET_NO"
            sInput = g_oTranslator.GetText("SHEET_NO")

        Case Else
            sInput = ""

    End Select

    If sInput <> "" Then
        Return sPrompt & vbCrLf & sInput
    Else : Return ""
    End If

End Function


End Module
