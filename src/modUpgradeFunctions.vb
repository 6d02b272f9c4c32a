' Supplies drawing, address, string, cursor and resource helpers that let code written in VB6
' style run on Windows Forms and GDI+. The PictureBox_ drawing routines share one pattern: draw on
' the control's current Image, or on a new bitmap of its client size when it has none, then assign
' that bitmap back to the control. VarPtr, StrPtr and CopyMemory work with 32-bit Integer
' addresses that a native routine reports, and the array overloads of VarPtr add a fixed stride
' for each element type. Every routine outside the PictureBox_ group has an On Error handler that
' passes the error text to ShowErrorMessage and resumes at the next statement, so a failing
' function often returns its type's default value instead of raising.
Imports System.IO
Imports System.Text
Imports System.Runtime.InteropServices
Imports System.Drawing.Drawing2D
Imports System.Drawing.Imaging


''' <summary>
''' Unqualified calls to InStr, StrConv or VarPtr elsewhere in the project resolve to these members,
''' which is why the wrappers below name Microsoft.VisualBasic explicitly when they need the library
''' version.
''' </summary>
Module modUpgradeFunctions


    ''' <summary>
    ''' Matches one bound of an OLE SAFEARRAY: the element count, then the lower bound.
    ''' </summary>
    Public Structure SAFEARRAYBOUND
        Dim cElements As Integer
        Dim lLbound As Integer
    End Structure


#Region "Copimemory"
    ''' <summary>
    ''' Native copy routines that take raw destination and source addresses and a byte count. The
    ''' public CopyMemory wrappers forward Integer addresses to them.
    ''' </summary>
    Private Declare Sub avCopyMemory Lib "avaxgrph" Alias "avCopyMemory" (ByVal pDst As IntPtr, ByVal pSrc As IntPtr, ByRef ByteLen As Integer)
    Private Declare Sub avCopyMemory2 Lib "avaxgrph" Alias "avCopyMemory2" (ByVal pDst As IntPtr, ByVal pSrc As IntPtr, ByRef ByteLen As Integer)
    Private Declare Sub avCopyMemory4 Lib "avaxgrph" Alias "avCopyMemory4" (ByVal pDst As IntPtr, ByVal pSrc As IntPtr, ByRef ByteLen As Integer)
#End Region


#Region "Varptr"
    ''' <summary>
    ''' Overloads of one native entry point. Each returns the address of the variable passed by
    ''' reference, and the public VarPtr wrappers add element offsets for arrays.
    ''' </summary>
    Private Declare Function avVarPtr Lib "avaxgrph" Alias "avVarPtr" (ByRef pVar As Byte) As Integer
    Private Declare Function avVarPtr Lib "avaxgrph" Alias "avVarPtr" (ByRef pVar As Int16) As Integer
    Private Declare Function avVarPtr Lib "avaxgrph" Alias "avVarPtr" (ByRef pVar As Int32) As Integer
    Private Declare Function avVarPtr Lib "avaxgrph" Alias "avVarPtr" (ByRef pVar As Single) As Integer
    Private Declare Function avVarPtr Lib "avaxgrph" Alias "avVarPtr" (ByRef pVar As Double) As Integer
    Private Declare Function avVarPtr Lib "avaxgrph" Alias "avVarPtr" (ByRef pVar As METARECORD) As Integer
    Private Declare Function avVarPtr Lib "avaxgrph" Alias "avVarPtr" (ByRef pVar As IHDR) As Integer
    Private Declare Function avVarPtr Lib "avaxgrph" Alias "avVarPtr" (ByRef pVar As SAFEARRAY1D) As Integer
    Private Declare Function avVarPtr Lib "avaxgrph" Alias "avVarPtr" (ByRef pVar As RGBQUAD) As Integer
    Private Declare Function avVarPtr Lib "avaxgrph" Alias "avVarPtr" (ByRef pVar As RGBTriple) As Integer
    Private Declare Function avVarPtr Lib "avaxgrph" Alias "avVarPtr" (ByRef pVar As SAFEARRAY60D) As Integer
    Private Declare Function avVarPtr Lib "avaxgrph" Alias "avVarPtr" (ByRef pVar As METAFILEHEADER) As Integer
    Private Declare Function avVarPtr Lib "avaxgrph" Alias "avVarPtr" (ByRef pVar As METAHEADER) As Integer
    Private Declare Function avVarPtr Lib "avaxgrph" Alias "avVarPtr" (ByRef pVar As WordBytes) As Integer
    Private Declare Function avVarPtr Lib "avaxgrph" Alias "avVarPtr" (ByRef pVar As WordWrapper) As Integer
    Private Declare Function avVarPtr Lib "avaxgrph" Alias "avVarPtr" (ByRef pVar As DWordBytes) As Integer
    Private Declare Function avVarPtr Lib "avaxgrph" Alias "avVarPtr" (ByRef pVar As DWordWrapper) As Integer
    Private Declare Function avVarPtr Lib "avaxgrph" Alias "avVarPtr" (ByRef pVar As COLORREF) As Integer
#End Region


#Region "gdi32"
    ''' <summary>
    ''' The GDI calls DrawStretchBlt makes on device contexts and bitmaps.
    ''' </summary>
    Private Declare Function CreateCompatibleDC Lib "gdi32" Alias "CreateCompatibleDC" (ByVal hdc As IntPtr) As IntPtr
    Private Declare Function CreateCompatibleBitmap Lib "gdi32" Alias "CreateCompatibleBitmap" (ByVal hdc As IntPtr, ByVal nWidth As Integer, ByVal nHeight As Integer) As IntPtr
    Private Declare Function SelectObject Lib "gdi32" Alias "SelectObject" (ByVal hdc As IntPtr, ByVal hObject As IntPtr) As IntPtr
    Private Declare Function BitBlt Lib "gdi32" Alias "BitBlt" (ByVal hDestDC As IntPtr, ByVal x As Integer, ByVal y As Integer, ByVal nWidth As Integer, ByVal nHeight As Integer, ByVal hSrcDC As IntPtr, ByVal xSrc As Integer, ByVal ySrc As Integer, ByVal dwRop As Integer) As Boolean
    Private Declare Function StretchBlt Lib "gdi32" Alias "StretchBlt" (ByVal hdc As IntPtr, ByVal x As Integer, ByVal y As Integer, ByVal nWidth As Integer, ByVal nHeight As Integer, ByVal hSrcDC As IntPtr, ByVal xSrc As Integer, ByVal ySrc As Integer, ByVal nSrcWidth As Integer, ByVal nSrcHeight As Integer, ByVal dwRop As Integer) As Boolean
    ''' <summary>
    ''' Releases the GDI bitmaps that DrawStretchBlt creates. Each bitmap is first deselected from
    ''' its DC.
    ''' </summary>
    Private Declare Function DeleteObject Lib "gdi32" Alias "DeleteObject" (ByVal hObject As IntPtr) As Boolean
    Private Declare Function DeleteDC Lib "gdi32" Alias "DeleteDC" (ByVal hdc As IntPtr) As Boolean
#End Region


    ''' <summary>
    ''' Values equal the VB6 StrConv constants. Only StrConv2 branches on them, and the two StrConv
    ''' overloads give the same result whichever value is passed.
    ''' </summary>
    Public Enum Vb6StrConv
        vbUnicode = 64
        vbFromUnicode = 128
    End Enum

    ''' <summary>
    ''' Values equal the VB6 MousePointer codes, so stored integers map onto Windows Forms cursors
    ''' through GetCursorFromMousePointer and GetMousePointerFromCursor.
    ''' </summary>
    Public Enum MousePointerConstants
        vbArrow = 1
        vbArrowHourglass = 13
        vbArrowQuestion = 14
        vbCrosshair = 2
        vbCustom = 99
        vbDefault = 0
        vbHourglass = 11
        vbIbeam = 3
        vbIconPointer = 4
        vbNoDrop = 12
        vbSizeAll = 15
        vbSizeNESW = 6
        vbSizeNS = 7
        vbSizeNWSE = 8
        vbSizePointer = 5
        vbSizeWE = 9
        vbUpArrow = 10
    End Enum

    ' DashStyles
    Public Enum DrawStyleConstants
        vbDash = 1
        vbDashDot = 3
        vbDashDotDot = 4
        vbDot = 2
        vbInsideSolid = 6
        ''' <summary>
        ''' pGetDrawStyle turns vbInvisible into a solid dash style, so a pen built from this code
        ''' still draws.
        ''' </summary>
        vbInvisible = 5
        vbSolid = 0
    End Enum

    ''' <summary>
    ''' Stored in red, green, blue order, three bytes for each value.
    ''' </summary>
    Public Structure RGBTriple
        Dim Red As Byte
        Dim Green As Byte
        Dim Blue As Byte
    End Structure

    ''' <summary>
    ''' WordBytes and WordWrapper are two views of a 16-bit value, its two bytes or the whole Int16.
    ''' Both have avVarPtr overloads, so their addresses can be handed to CopyMemory.
    ''' </summary>
    Public Structure WordBytes
        Dim byte1 As Byte
        Dim byte2 As Byte
    End Structure

    Public Structure WordWrapper
        Dim Value As Int16
    End Structure

    ''' <summary>
    ''' The 32-bit counterpart of WordBytes and WordWrapper: four separate bytes, or one Int32.
    ''' </summary>
    Public Structure DWordBytes
        Dim byte1 As Byte, byte2 As Byte, byte3 As Byte, byte4 As Byte
    End Structure

    Public Structure DWordWrapper
        Dim Value As Int32
    End Structure

    ''' <summary>
    ''' Three bytes only, which is why VarPtr on a COLORREF array steps 3 bytes per element.
    ''' </summary>
    Public Structure COLORREF
        Dim RED_VALUE As Byte
        Dim GREEN_VALUE As Byte
        Dim BLUE_VALUE As Byte
    End Structure

    ''' <summary>
    ''' rdParm stays Nothing until Initialize runs. VBFixedArray(1) declares bounds 0 to 1, so
    ''' Initialize creates two Short parameters.
    ''' </summary>
    Public Structure METARECORD
        Dim rdSize As Integer
        Dim rdFunction As Short
        <VBFixedArray(1)> Public rdParm() As Short

        Public Sub Initialize()
            ReDim rdParm(1)
        End Sub
    End Structure

    ''' <summary>
    ''' Header fields follow the OLE SAFEARRAY order. Bounds is Nothing until Initialize gives it
    ''' its single element.
    ''' </summary>
    Public Structure SAFEARRAY1D
        Dim cDims As Short
        Dim fFeatures As Short
        Dim cbElements As Integer
        Dim cLocks As Integer
        Dim pvData As Integer
        <VBFixedArray(0)> Public Bounds() As SAFEARRAYBOUND

        Public Sub Initialize()
            ReDim Bounds(0)
        End Sub
    End Structure
    ''' <summary>
    ''' Same header with 60 bounds. Initialize must run before Bounds is indexed, and it gives
    ''' indices 0 to 59.
    ''' </summary>
    Public Structure SAFEARRAY60D
        Dim cDims As Short
        Dim fFeatures As Short
        Dim cbElements As Integer
        Dim cLocks As Integer
        Dim pvData As Integer
        <VBFixedArray(59)> Public Bounds() As SAFEARRAYBOUND

        Public Sub Initialize()
            ReDim Bounds(59)
        End Sub
    End Structure

    ''' <summary>
    ''' Blue comes first, as in a Windows DIB color-table entry. At four bytes, VarPtr on an RGBQUAD
    ''' array steps 4 bytes per element.
    ''' </summary>
    Public Structure RGBQUAD
        Dim rgbBlue As Byte
        Dim rgbGreen As Byte
        Dim rgbRed As Byte
        Dim rgbReserved As Byte
    End Structure

    ''' <summary>
    ''' A rectangle with 16-bit edges, as in the placeable metafile header.
    ''' </summary>
    Public Structure RECTS
        Dim Left As Short
        Dim Top As Short
        Dim Right As Short
        Dim Bottom As Short
    End Structure

    ''' <summary>
    ''' Fields follow the order of the placeable metafile header: key, handle, bounding box as
    ''' RECTS, units per inch, reserved value, then checksum.
    ''' </summary>
    Public Structure METAFILEHEADER
        Dim Key As Integer
        Dim hMF As Int16
        Dim bbox As RECTS
        Dim inch As Int16
        Dim Reserved As Integer
        Dim checksum As Int16
    End Structure
    ''' <summary>
    ''' Fields of a PNG IHDR chunk in chunk order: width and height, then five one-byte settings.
    ''' </summary>
    Public Structure IHDR
        Dim Width As Integer
        Dim Height As Integer
        Dim BitDepth As Byte
        Dim ColorType As Byte
        Dim Compression As Byte
        Dim Filter As Byte
        Dim Interlacing As Byte
    End Structure

    ''' <summary>
    ''' Fields of the standard Windows metafile header. In that format mtSize and mtMaxRecord count
    ''' 16-bit words, not bytes.
    ''' </summary>
    Public Structure METAHEADER
        Dim mtType As Short
        Dim mtHeaderSize As Short
        Dim mtVersion As Short
        Dim mtSize As Integer
        Dim mtNoObjects As Short
        Dim mtMaxRecord As Integer
        Dim mtNoParameters As Short
    End Structure

    Public Structure POINTAPI
        Dim X As Integer
        Dim Y As Integer
    End Structure



    ''' <summary>
    ''' The raster operation that DrawStretchBlt passes to every BitBlt and StretchBlt call.
    ''' </summary>
    Public Const vbSrcCopy As Integer = &HCC0020
    Public Const vbCopyPen As Integer = 13
    Public Const vbMaskPen As Integer = 9
    Public Const vbMergePen As Integer = 15
    Public Const vbNotXorPen As Integer = 10
    Public Const vbUser As Integer = 0
    Public Const vbSrcAnd = &H8800C6
    ''' <summary>
    ''' Used only by PictureBox_DrawArc, to turn angles in radians into the degrees that GDI+
    ''' expects.
    ''' </summary>
    Private Const Pi As Double = 3.14159265358979
    Public Const vbCFBitmap As Integer = 2
    Public Const vbCFMetafile As Integer = 3
    Public Const vbCustom As Integer = 99
    Public Const BoldChr As Int16 = &HF       ' FormatChr bold (value=15)
    Public Const ExpChr As Int16 = &H14       ' FormatChr expanded text (value=20)
    Public MBF_Format As Boolean
    Public Latos As Single

    ''' <summary>
    ''' Draws in place on the control's existing Image, or on a new bitmap of the client size when
    ''' there is none. drawStyle takes the DrawStyleConstants codes, which pGetDrawStyle turns into
    ''' a DashStyle.
    ''' </summary>
    Public Sub PictureBox_DrawLine(ByVal PictureBox1 As PictureBox, ByVal clr As Color, ByVal drawStyle As Integer, ByVal width As Single, ByVal X1 As Single, ByVal Y1 As Single, ByVal X2 As Single, ByVal Y2 As Single)
        Dim g As Graphics = Nothing
        Dim bmp As Bitmap = Nothing
        Dim pn As Pen = Nothing

        Try
            pn = New Pen(clr, width)
            pn.DashStyle = pGetDrawStyle(drawStyle)
            If PictureBox1.Image Is Nothing Then
                bmp = New Bitmap(PictureBox1.ClientRectangle.Width, PictureBox1.ClientRectangle.Height)
            Else
                ' An Image that is not a Bitmap fails this conversion. Graphics.FromImage also
                ' fails on indexed pixel formats, and both failures end in the Catch.
                bmp = PictureBox1.Image
            End If
            g = Graphics.FromImage(bmp)
            g.DrawLine(pn, X1, Y1, X2, Y2)
            ' This makes a newly created bitmap the control's image. For an existing image it
            ' assigns the same object again.
            PictureBox1.Image = bmp
        Catch ex As Exception
            ' The error is shown in a message box and swallowed, so the caller never sees an
            ' exception.
            MsgBox(ex.Message, MsgBoxStyle.Critical)
        Finally
            ' Pen and Graphics are released on both paths. bmp is not disposed because the control
            ' holds it as its Image.
            If pn IsNot Nothing Then
                pn.Dispose()
            End If
            If g IsNot Nothing Then
                g.Dispose()
            End If
        End Try
    End Sub

    ''' <summary>
    ''' X, Y is the centre and R the radius, so the bounding square starts at (X-R, Y-R) with side
    ''' 2R. GDI+ measures angles clockwise on screen, so the code negates the start angle and
    ''' reverses the sweep to draw counterclockwise from start to end.
    ''' </summary>
    Public Sub PictureBox_DrawArc(ByVal PictureBox1 As PictureBox, ByVal clr As Color, ByVal drawStyle As Integer, ByVal width As Single, ByVal X As Single, ByVal Y As Single, ByVal R As Single, ByVal startAngle As Single, ByVal endAngle As Single)
        Dim g As Graphics = Nothing
        Dim bmp As Bitmap = Nothing
        Dim pn As Pen = Nothing

        Try
            pn = New Pen(clr, width)
            pn.DashStyle = pGetDrawStyle(drawStyle)
            If PictureBox1.Image Is Nothing Then
                bmp = New Bitmap(PictureBox1.ClientRectangle.Width, PictureBox1.ClientRectangle.Height)
            Else
                bmp = PictureBox1.Image
            End If
            g = Graphics.FromImage(bmp)
            ' Example: startAngle π/2 and endAngle π become 90 and 180 degrees. DrawArc then
            ' starts at -90, straight up on screen, and sweeps -90 counterclockwise to end at the
            ' left side.
            startAngle = startAngle * 180 / Pi
            endAngle = endAngle * 180 / Pi
            g.DrawArc(pn, X - R, Y - R, 2 * R, 2 * R, -startAngle, startAngle - endAngle)
            PictureBox1.Image = bmp
        Catch ex As Exception
            MsgBox(ex.Message, MsgBoxStyle.Critical)
        Finally
            If pn IsNot Nothing Then
                pn.Dispose()
            End If
            If g IsNot Nothing Then
                g.Dispose()
            End If
        End Try
        End Sub

    ''' <summary>
    ''' Sets one pixel on the current or new bitmap. Coordinates outside the bitmap, an image that
    ''' is not a Bitmap, or an indexed pixel format raise an exception that ends in the message box.
    ''' </summary>
    Public Sub PictureBox_PSet(ByVal PictureBox1 As PictureBox, ByVal clr As Color, ByVal X As Integer, ByVal Y As Integer)
        Try
            Dim bmp As Bitmap
            If PictureBox1.Image Is Nothing Then
                bmp = New Bitmap(PictureBox1.ClientRectangle.Width, PictureBox1.ClientRectangle.Height)
            Else
                bmp = PictureBox1.Image
            End If

            bmp.SetPixel(X, Y, clr)
            PictureBox1.Image = bmp
        Catch ex As Exception
            MsgBox(ex.Message, MsgBoxStyle.Critical)
        End Try
    End Sub

    ''' <summary>
    ''' Draws text with its top-left corner at X, Y. The font is created in Regular style with
    ''' fontSize in points and disposed after each call.
    ''' </summary>
    Public Sub PictureBox_Print(ByVal PictureBox1 As PictureBox, ByVal text As String, ByVal fontName As String, ByVal fontSize As Single, ByVal clr As Color, ByVal X As Single, ByVal Y As Single)
        Dim g As Graphics = Nothing
        Dim bmp As Bitmap = Nothing
        Dim myfont As Font = Nothing
        Dim mybrush As SolidBrush = Nothing

        Try
            If PictureBox1.Image Is Nothing Then 'Nothing in the picturebox, need a bitmap
                bmp = New Bitmap(PictureBox1.ClientRectangle.Width, PictureBox1.ClientRectangle.Height)
            Else 'something in the picturebox, use it
                bmp = PictureBox1.Image
            End If
            g = Graphics.FromImage(bmp)

            ' If fontName is not installed, the GDI+ Font constructor substitutes a default family
            ' instead of failing.
            myfont = New Font(fontName, fontSize)
            mybrush = New SolidBrush(clr)

            g.DrawString(text, myfont, mybrush, X, Y)
            PictureBox1.Image = bmp
        Catch ex As Exception
            MsgBox(ex.Message, MsgBoxStyle.Critical)
        Finally
            If myfont IsNot Nothing Then
                myfont.Dispose()
            End If
            If mybrush IsNot Nothing Then
                mybrush.Dispose()
            End If
            If g IsNot Nothing Then
                g.Dispose()
            End If
        End Try
    End Sub

    ''' <summary>
    ''' Measures the text without drawing it. When the control has no image, a temporary bitmap
    ''' exists only to get a Graphics. Returns 0 after showing the message if measuring fails.
    ''' </summary>
    Public Function PictureBox_TextWidth(ByVal PictureBox1 As PictureBox, ByVal text As String, ByVal fontName As String, ByVal fontSize As Single) As Single
        Dim g As Graphics = Nothing
        Dim bmp As Bitmap = Nothing
        Dim myfont As Font = Nothing

        Try
            If PictureBox1.Image Is Nothing Then
                bmp = New Bitmap(PictureBox1.ClientRectangle.Width, PictureBox1.ClientRectangle.Height)
            Else
                bmp = PictureBox1.Image
            End If
            g = Graphics.FromImage(bmp)
            myfont = New Font(fontName, fontSize)
            ' The width is in the Graphics' page unit, pixels by default. MeasureString includes a
            ' little padding around the text.
            Return g.MeasureString(text, myfont).Width
        Catch ex As Exception
            MsgBox(ex.Message, MsgBoxStyle.Critical)
            Return 0
        Finally
            If myfont IsNot Nothing Then
                myfont.Dispose()
            End If
            ' The identity check keeps the control's own image alive. Only the temporary bitmap
            ' created above fails it and is disposed.
            If bmp IsNot Nothing AndAlso bmp IsNot PictureBox1.Image Then
                bmp.Dispose()
            End If
            If g IsNot Nothing Then
                g.Dispose()
            End If
        End Try
    End Function

    ''' <summary>
    ''' Restituisce un oggetto Graphics inizializzato al riempimento con backColor del controllo PictureBox1.
    ''' </summary>
    ''' <param name="PictureBox1"></param>
    ''' <param name="backColor"></param>
    ''' <returns></returns>
    Public Function GetGraphicsFromPictureBox(ByRef PictureBox1 As PictureBox, backColor As Color) As Graphics
        ' Replaces the control's image with a new bitmap of its full Width and Height, not the
        ' client area the drawing routines use. It paints the bitmap backColor and returns a
        ' Graphics on it, which the caller must dispose.
        On Error GoTo L0
        PictureBox1.Image = New Bitmap(PictureBox1.Width, PictureBox1.Height)
        Dim g As Graphics = Graphics.FromImage(PictureBox1.Image)
        Dim br As New SolidBrush(backColor)
        g.FillRectangle(br, New RectangleF(0, 0, PictureBox1.Width, PictureBox1.Height))
        ' The pen is 1% of the control width, so a 300-pixel-wide control gets a 3-pixel pen.
        ' Outset alignment puts the stroke outside the rectangle, whose edges lie on the bitmap
        ' border.
        Dim pn As New Pen(backColor, PictureBox1.Width / 100)
        pn.Alignment = Drawing2D.PenAlignment.Outset
        g.DrawRectangle(pn, New Rectangle(0, 0, PictureBox1.Width, PictureBox1.Height))
        br.Dispose()
        pn.Dispose()
        Return g
' Reached only on error. Resume Next then continues with the statement after the one that failed.
L0:
        ShowErrorMessage(Err.Description, "Function GetGraphicsFromPictureBox", "modUpgradeFunctions.vb")
        Resume Next
    End Function

    ''' <summary>
    ''' Load image file in stream 
    ''' </summary>
    Public Sub LoadImageFromFile(ByVal imageFile As String, ByRef img As Image)
        ' Returns the image through img. Icons go through Icon.ToBitmap. Any other file is first
        ' read fully into a byte array, so the file is closed before decoding starts.
        On Error GoTo L0

        ' ToUpper makes the test case-insensitive, so ".ico" and ".Ico" both take the icon path.
        If Path.GetExtension(imageFile).ToUpper = ".ICO" Then
            Dim ico As New Icon(imageFile)
            img = ico.ToBitmap
            ico.Dispose()
        Else
            Dim imgbytes() As Byte = pGetData(imageFile)
            ' The two True arguments turn on embedded color management and validation of the image
            ' data. new Bitmap(srcImg) then copies the pixels, so the result no longer depends on
            ' the MemoryStream.
            Dim srcImg As Image = Image.FromStream(New MemoryStream(imgbytes), True, True)
            img = New Bitmap(srcImg)
            srcImg.Dispose()
        End If

        Exit Sub
L0:
        ShowErrorMessage(Err.Description, "Sub LoadImageFromFile", "modUpgradeFunctions.vb")
        Resume Next
    End Sub

    ''' <summary>
    ''' Reads the whole file into one array. ReadBytes takes an Integer count, so fs.Length is
    ''' narrowed, and a file longer than Integer.MaxValue bytes fails at that conversion and goes to
    ''' the handler.
    ''' </summary>
    Private Function pGetData(ByVal filePath As String) As Byte()
        On Error GoTo L0
        Dim fs As New FileStream(filePath, FileMode.Open, FileAccess.Read)
        Dim br As New BinaryReader(fs)
        Dim b() As Byte = br.ReadBytes(fs.Length)
        br.Close()
        fs.Close()
        Return b
L0:
        ShowErrorMessage(Err.Description, "Function pGetData", "modUpgradeFunctions.vb")
        Resume Next
    End Function

    ''' <summary>
    ''' Gives the control a blank bitmap of its full size. A new Bitmap is 32bpp ARGB with every
    ''' pixel zero, so it starts fully transparent. A zero Width or Height makes the constructor
    ''' throw, which goes to the handler.
    ''' </summary>
    Public Sub InitPictureboxImage(ByVal PictureBox1 As PictureBox)
        On Error GoTo L0
        Dim bmp As Bitmap = New Bitmap(PictureBox1.Width, PictureBox1.Height)
        PictureBox1.Image = bmp
        Exit Sub
L0:
        ShowErrorMessage(Err.Description, "Sub InitPictureboxImage", "modUpgradeFunctions.vb")
        Resume Next
    End Sub

    'Metodo che traduce la funzione WinApi StretchBlt.
    Public Sub DrawStretchBlt(ByVal g As Graphics, bmp As Bitmap, srcRec As Rectangle, ByVal destRec As Rectangle)
        ' Copies srcRec of bmp into destRec on g through GDI. The source is scaled into a memory
        ' bitmap the size of destRec, and that bitmap is then blitted onto g's device context at
        ' destRec's position.
        On Error GoTo L0

        ' While this HDC is held, g must not be used for GDI+ drawing. ReleaseHdc at the end hands
        ' it back.
        Dim dc As IntPtr = g.GetHdc()
        ' GetHbitmap creates a new GDI bitmap that this routine owns, which is why it is deleted
        ' below.
        Dim hbitmap As IntPtr = bmp.GetHbitmap()
        Dim hdcSrc As IntPtr = CreateCompatibleDC(dc)
        Dim hdcDst As IntPtr = CreateCompatibleDC(dc)
        Dim bmpDst As IntPtr = CreateCompatibleBitmap(dc, destRec.Size.Width, destRec.Size.Height)

        Dim hbitmapOld As IntPtr = SelectObject(hdcSrc, hbitmap)
        Dim bmpDstOld As IntPtr = SelectObject(hdcDst, bmpDst)
        ' Only a same-size source takes the plain copy, which starts at 0,0 and ignores srcRec.
        ' Otherwise srcRec is stretched to fill destRec. Example: a 200x100 bmp with srcRec
        ' 0,0,200,100 and a 400x200 destRec is drawn at twice its size.
        If bmp.Size.Equals(destRec.Size) Then
            BitBlt(hdcDst, 0, 0, destRec.Width, destRec.Height, hdcSrc, 0, 0, vbSrcCopy)
        Else
            StretchBlt(hdcDst, 0, 0, destRec.Width,
                             destRec.Height, hdcSrc, srcRec.Left, srcRec.Top, srcRec.Width, srcRec.Height, vbSrcCopy)
        End If

        BitBlt(dc, destRec.X, destRec.Y, destRec.Width, destRec.Height, hdcDst, 0, 0, vbSrcCopy)

        ' restore the old bitmap  
        SelectObject(hdcSrc, hbitmapOld)
        ' The DC's original object is put back before each DeleteObject, because a bitmap still
        ' selected into a DC is not deleted. The DCs are deleted only after both bitmaps.
        DeleteObject(hbitmap)

        SelectObject(hdcDst, bmpDstOld)
        DeleteObject(bmpDst)

        DeleteDC(hdcSrc)
        DeleteDC(hdcDst)
        ' Released last, so g can draw again only once all GDI work is finished.
        g.ReleaseHdc(dc)
        Exit Sub
L0:
        ShowErrorMessage(Err.Description, "Sub DrawStretchBlt", "modUpgradeFunctions.vb")
        Resume Next
    End Sub

    ''' <summary>
    ''' Decodes with Encoding.Default whatever Conversion holds, so vbUnicode and vbFromUnicode give
    ''' the same string.
    ''' </summary>
    Public Function StrConv(ByRef Str() As Byte, ByRef Conversion As Vb6StrConv) As String
        On Error GoTo L0
        Return Encoding.Default().GetString(Str)
Exit Function
L0:
        ShowErrorMessage(Err.Description, "Function StrConv", "modUpgradeFunctions.vb")
        Resume Next
    End Function

    ''' <summary>
    ''' Inverse of the overload above: it encodes with Encoding.Default and also leaves Conversion
    ''' unused.
    ''' </summary>
    Public Function StrConv(ByRef Str As String, ByRef Conversion As Vb6StrConv) As Byte()
        On Error GoTo L0
        Return Encoding.Default().GetBytes(Str)
Exit Function
L0:
        ShowErrorMessage(Err.Description, "Function StrConv", "modUpgradeFunctions.vb")
        Resume Next
    End Function


    ''' <summary>
    ''' Function for conversion between unicode and ascii strings in bytes arrays.
    ''' In input an ascii string in bytes array must be passed. 
    ''' The passed type conversion must be:
    '''    vbUnicode - Converts from the default code page of the system to Unicode. 
    ''' In output an unicode string in bytes array is obtained.
    ''' In input an unicode string in bytes array  must be passed.
    ''' The passed type conversion must be:
    '''    vbFromUnicode - Converts from Unicode to the default code page of the system. 
    ''' In output an ascii string in bytes array is obtained.
    ''' </summary>
    ''' <param name="bytes"></param>
    ''' <param name="Conversion"></param>
    ''' <returns></returns>
    Public Function StrConv2(ByRef bytes() As Byte, ByRef Conversion As Vb6StrConv) As Byte()
        On Error GoTo L0

' Example with vbUnicode: the bytes for "AB" in the default code page decode to "AB" and come back
' as four UTF-16 little-endian bytes, 41 00 42 00. vbFromUnicode reverses this. Any other value
' returns Nothing.
Select Case Conversion
                Case Vb6StrConv.vbUnicode
            Dim s As String = Encoding.Default().GetString(bytes)
            Return Encoding.Unicode.GetBytes(s)
                    Exit Function
                Case Vb6StrConv.vbFromUnicode
            Dim s As String = Encoding.Unicode.GetString(bytes)
            Return Encoding.Default().GetBytes(s)
                    Exit Function
                Case Else
                    Exit Function
            End Select
        Exit Function
L0:
        ShowErrorMessage(Err.Description, "Function StrConv2", "modUpgradeFunctions.vb")
        Resume Next
    End Function

    ''' <summary>
    ''' Addresses are 32-bit Integers of the kind VarPtr and StrPtr return. ByteLen is passed to the
    ''' native routine by reference.
    ''' </summary>
    Public Sub CopyMemory(ByVal pDst As Integer, ByVal pSrc As Integer, ByRef ByteLen As Integer)
        On Error GoTo L0
        avCopyMemory(pDst, pSrc, ByteLen)
Exit Sub
L0:
        ShowErrorMessage(Err.Description, "Sub CopyMemory", "modUpgradeFunctions.vb")
        Resume Next
    End Sub
    ''' <summary>
    ''' Same call shape as CopyMemory, routed to a separate native entry point. CopyMemory4 below
    ''' follows the same pattern.
    ''' </summary>
    Public Sub CopyMemory2(ByVal pDst As Integer, ByVal pSrc As Integer, ByRef ByteLen As Integer)
        On Error GoTo L0
        avCopyMemory2(pDst, pSrc, ByteLen)
Exit Sub
L0:
        ShowErrorMessage(Err.Description, "Sub CopyMemory2", "modUpgradeFunctions.vb")
        Resume Next
    End Sub
    Public Sub CopyMemory4(ByVal pDst As Integer, ByVal pSrc As Integer, ByRef ByteLen As Integer)
        On Error GoTo L0
        avCopyMemory4(pDst, pSrc, ByteLen)
Exit Sub
L0:
        ShowErrorMessage(Err.Description, "Sub CopyMemory4", "modUpgradeFunctions.vb")
        Resume Next
    End Sub


    ''' <summary>
    ''' Returns the address of element 0 plus 3 bytes per COLORREF. pos is zero-based and not
    ''' range-checked, so pos 5 gives base + 15. An empty array fails at pVar(0) and ends in the
    ''' handler.
    ''' </summary>
    Public Function VarPtr(ByRef pVar() As COLORREF, ByVal pos As Integer) As Integer
        On Error GoTo L0
        Return avVarPtr(pVar(0)) + 3 * pos
Exit Function
L0:
        ShowErrorMessage(Err.Description, "Function VarPtr", "modUpgradeFunctions.vb")
        Resume Next
    End Function

    ''' <summary>
    ''' The scalar overloads, here and for the structures further down, return whatever address the
    ''' native routine reports for the variable itself.
    ''' </summary>
    Public Function VarPtr(ByRef pVar As Byte) As Integer
        On Error GoTo L0
        Return avVarPtr(pVar)
        Exit Function
L0:
        ShowErrorMessage(Err.Description, "Function VarPtr", "modUpgradeFunctions.vb")
        Resume Next
    End Function


    ''' <summary>
    ''' Stride of 1 byte, so pos 10 is base + 10.
    ''' </summary>
    Public Function VarPtr(ByRef pVar() As Byte, ByVal pos As Integer) As Integer
        On Error GoTo L0
        Return avVarPtr(pVar(0)) + pos
Exit Function
L0:
        ShowErrorMessage(Err.Description, "Function VarPtr", "modUpgradeFunctions.vb")
        Resume Next
    End Function

    Public Function VarPtr(ByRef pVar As Int16) As Integer
        On Error GoTo L0
        Return avVarPtr(pVar)
Exit Function
L0:
        ShowErrorMessage(Err.Description, "Function VarPtr", "modUpgradeFunctions.vb")
        Resume Next
    End Function

    ''' <summary>
    ''' Stride of 2 bytes per Int16, so pos 4 is base + 8.
    ''' </summary>
    Public Function VarPtr(ByRef pVar() As Int16, ByVal pos As Integer) As Integer
        On Error GoTo L0
        Return avVarPtr(pVar(0)) + 2 * pos
Exit Function
L0:
        ShowErrorMessage(Err.Description, "Function VarPtr", "modUpgradeFunctions.vb")
        Resume Next
    End Function

    Public Function VarPtr(ByRef pVar As Int32) As Integer
        On Error GoTo L0
        Return avVarPtr(pVar)
Exit Function
L0:
        ShowErrorMessage(Err.Description, "Function VarPtr", "modUpgradeFunctions.vb")
        Resume Next
    End Function

    ''' <summary>
    ''' Stride of 4 bytes, so pos 3 lands 12 bytes after element 0. The sum relies on the elements
    ''' being contiguous, as in a one-dimensional .NET array.
    ''' </summary>
    Public Function VarPtr(ByRef pVar() As Int32, ByVal pos As Integer) As Integer
        On Error GoTo L0
        Dim firstaddress As Integer = avVarPtr(pVar(0))
        Return firstaddress + 4 * pos
Exit Function
L0:
        ShowErrorMessage(Err.Description, "Function VarPtr", "modUpgradeFunctions.vb")
        Resume Next
    End Function

    Public Function VarPtr(ByRef pVar As Single) As Integer
        On Error GoTo L0
        Return avVarPtr(pVar)
Exit Function
L0:
        ShowErrorMessage(Err.Description, "Function VarPtr", "modUpgradeFunctions.vb")
        Resume Next
    End Function

    ''' <summary>
    ''' Stride of 4 bytes per Single.
    ''' </summary>
    Public Function VarPtr(ByRef pVar() As Single, ByVal pos As Integer) As Integer
        On Error GoTo L0
        Return avVarPtr(pVar(0)) + 4 * pos
Exit Function
L0:
        ShowErrorMessage(Err.Description, "Function VarPtr", "modUpgradeFunctions.vb")
        Resume Next
    End Function

    Public Function VarPtr(ByRef pVar As Double) As Integer
        On Error GoTo L0
        Return avVarPtr(pVar)
Exit Function
L0:
        ShowErrorMessage(Err.Description, "Function VarPtr", "modUpgradeFunctions.vb")
        Resume Next
    End Function

    ''' <summary>
    ''' Stride of 8 bytes per Double, so pos 2 is base + 16.
    ''' </summary>
    Public Function VarPtr(ByRef pVar() As Double, ByVal pos As Integer) As Integer
        On Error GoTo L0
        Return avVarPtr(pVar(0)) + 8 * pos
Exit Function
L0:
        ShowErrorMessage(Err.Description, "Function VarPtr", "modUpgradeFunctions.vb")
        Resume Next
    End Function

    ''' <summary>
    ''' Stride of 4 bytes, matching the four one-byte fields of RGBQUAD.
    ''' </summary>
    Public Function VarPtr(ByRef pVar() As RGBQUAD, ByVal pos As Integer) As Integer
        On Error GoTo L0
        Return avVarPtr(pVar(0)) + 4 * pos
Exit Function
L0:
        ShowErrorMessage(Err.Description, "Function VarPtr", "modUpgradeFunctions.vb")
        Resume Next
    End Function

    Public Function VarPtr(ByRef pVar As METARECORD) As Integer
        On Error GoTo L0
        Return avVarPtr(pVar)
Exit Function
L0:
        ShowErrorMessage(Err.Description, "Function VarPtr", "modUpgradeFunctions.vb")
        Resume Next
    End Function
    Public Function VarPtr(ByRef pVar As IHDR) As Integer
        On Error GoTo L0
        Return avVarPtr(pVar)
Exit Function
L0:
        ShowErrorMessage(Err.Description, "Function VarPtr", "modUpgradeFunctions.vb")
        Resume Next
    End Function

    Public Function VarPtr(ByRef pVar As SAFEARRAY1D) As Integer
        On Error GoTo L0
        Return avVarPtr(pVar)
Exit Function
L0:
        ShowErrorMessage(Err.Description, "Function VarPtr", "modUpgradeFunctions.vb")
        Resume Next
    End Function

    Public Function VarPtr(ByRef pVar As RGBQUAD) As Integer
        On Error GoTo L0
        Return avVarPtr(pVar)
Exit Function
L0:
        ShowErrorMessage(Err.Description, "Function VarPtr", "modUpgradeFunctions.vb")
        Resume Next
    End Function

    Public Function VarPtr(ByRef pVar As RGBTriple) As Integer
        On Error GoTo L0
        Return avVarPtr(pVar)
Exit Function
L0:
        ShowErrorMessage(Err.Description, "Function VarPtr", "modUpgradeFunctions.vb")
        Resume Next
    End Function

    Public Function VarPtr(ByRef pVar As SAFEARRAY60D) As Integer
        On Error GoTo L0
        Return avVarPtr(pVar)
Exit Function
L0:
        ShowErrorMessage(Err.Description, "Function VarPtr", "modUpgradeFunctions.vb")
        Resume Next
    End Function
    Public Function VarPtr(ByRef pVar As METAFILEHEADER) As Integer
        On Error GoTo L0
        Return avVarPtr(pVar)
Exit Function
L0:
        ShowErrorMessage(Err.Description, "Function VarPtr", "modUpgradeFunctions.vb")
        Resume Next
    End Function

    Public Function VarPtr(ByRef pVar As METAHEADER) As Integer
        On Error GoTo L0
        Return avVarPtr(pVar)
Exit Function
L0:
        ShowErrorMessage(Err.Description, "Function VarPtr", "modUpgradeFunctions.vb")
        Resume Next
    End Function
    Public Function VarPtr(ByRef pVar As WordBytes) As Integer
        On Error GoTo L0
        Return avVarPtr(pVar)
Exit Function
L0:
        ShowErrorMessage(Err.Description, "Function VarPtr", "modUpgradeFunctions.vb")
        Resume Next
    End Function
    Public Function VarPtr(ByRef pVar As WordWrapper) As Integer
        On Error GoTo L0
        Return avVarPtr(pVar)
Exit Function
L0:
        ShowErrorMessage(Err.Description, "Function VarPtr", "modUpgradeFunctions.vb")
        Resume Next
    End Function
    Public Function VarPtr(ByRef pVar As DWordBytes) As Integer
        On Error GoTo L0
        Return avVarPtr(pVar)
Exit Function
L0:
        ShowErrorMessage(Err.Description, "Function VarPtr", "modUpgradeFunctions.vb")
        Resume Next
    End Function
    Public Function VarPtr(ByRef pVar As DWordWrapper) As Integer
        On Error GoTo L0
Return avVarPtr(pVar)
Exit Function
L0:
        ShowErrorMessage(Err.Description, "Function VarPtr", "modUpgradeFunctions.vb")
        Resume Next
    End Function

    ''' <summary>
    ''' Pins the string only long enough to read the address of its first character, then returns
    ''' that address as a 32-bit value.
    ''' </summary>
    Public Function StrPtr(ByRef s As String) As Integer
        On Error GoTo L0
        Dim handle As GCHandle = GCHandle.Alloc(s, GCHandleType.Pinned)
        Dim obj As IntPtr = handle.AddrOfPinnedObject()
        handle.Free()
        Return obj.ToInt32
Exit Function
L0:
        ShowErrorMessage(Err.Description, "Function StrPtr", "modUpgradeFunctions.vb")
        Resume Next
    End Function


    ''' <summary>
    ''' Load res data from resource.
    ''' </summary>
    ''' <param name="ID">Resource ID.</param>
    ''' <param name="resType">Resource type.</param>
    ''' <returns></returns>
    Public Function LoadResData(ByVal ID As String, ByVal resType As String)
        ' With no As clause the function returns Object. The key is resType, an underscore, then
        ' ID, so resType "CUSTOM" with ID "101" looks up "CUSTOM_101". An unknown key returns
        ' Nothing.
        On Error GoTo L0
        Dim rm = New System.Resources.ResourceManager("Cyrazo.Resources", System.Reflection.Assembly.GetExecutingAssembly())
        Return rm.GetObject(resType & "_" & ID)
Exit Function
L0:
        ShowErrorMessage(Err.Description, "Function LoadResData", "modUpgradeFunctions.vb")
        Resume Next
    End Function

    ''' <summary>
    ''' Returns the mouse pointer corresponding to the passed 
    ''' </summary>
    ''' <param name="cur">Mouse cursor object.</param>
    ''' <returns></returns>
    Public Function GetMousePointerFromCursor(ByVal cur As Cursor) As MousePointerConstants
        ' Compares against the shared Cursors instances, and any cursor not listed maps to
        ' vbCustom. WaitCursor always maps to vbHourglass, so vbArrowHourglass comes back as
        ' vbHourglass after a round trip through GetCursorFromMousePointer.
        On Error GoTo L0
Select Case cur
                Case Cursors.Arrow : Return MousePointerConstants.vbArrow
            Case Cursors.WaitCursor : Return MousePointerConstants.vbHourglass
            Case Cursors.Help : Return MousePointerConstants.vbArrowQuestion
            Case Cursors.Cross : Return MousePointerConstants.vbCrosshair
            Case Cursors.Default : Return MousePointerConstants.vbDefault
                Case Cursors.IBeam : Return MousePointerConstants.vbIbeam
                Case Cursors.NoMove2D : Return MousePointerConstants.vbNoDrop
                Case Cursors.SizeAll : Return MousePointerConstants.vbSizeAll
                Case Cursors.SizeNESW : Return MousePointerConstants.vbSizeNESW
                Case Cursors.SizeNS : Return MousePointerConstants.vbSizeNS
                Case Cursors.SizeNWSE : Return MousePointerConstants.vbSizeNWSE
                Case Cursors.SizeWE : Return MousePointerConstants.vbSizeWE
                Case Cursors.UpArrow : Return MousePointerConstants.vbUpArrow
                Case Else : Return MousePointerConstants.vbCustom
            End Select
        Exit Function
L0:
        ShowErrorMessage(Err.Description, "Function GetMousePointerFromCursor", "modUpgradeFunctions.vb")
        Resume Next
    End Function

    ''' <summary>
    ''' Returns the cursor object of the mouse corresponding to the pointer passed 
    ''' </summary>
    ''' <param name="MousePointer">Mouse pointer code.</param>
    ''' <returns></returns>
    Public Function GetCursorFromMousePointer(ByVal MousePointer As Integer) As Cursor
        ' vbCustom, vbIconPointer and vbSizePointer have empty cases, and codes not listed match
        ' no case. All of them fall through to Exit Function and return Nothing. Both hourglass
        ' codes give WaitCursor.
        On Error GoTo L0
Select Case MousePointer
                Case MousePointerConstants.vbArrow : Return Cursors.Arrow
            Case MousePointerConstants.vbHourglass, MousePointerConstants.vbArrowHourglass : Return Cursors.WaitCursor
            Case MousePointerConstants.vbArrowQuestion : Return Cursors.Help
            Case MousePointerConstants.vbCrosshair : Return Cursors.Cross
            Case MousePointerConstants.vbCustom
            Case MousePointerConstants.vbDefault : Return Cursors.Default
            Case MousePointerConstants.vbIbeam : Return Cursors.IBeam
            Case MousePointerConstants.vbIconPointer
            Case MousePointerConstants.vbNoDrop : Return Cursors.NoMove2D
                Case MousePointerConstants.vbSizeAll : Return Cursors.SizeAll
                Case MousePointerConstants.vbSizeNESW : Return Cursors.SizeNESW
                Case MousePointerConstants.vbSizeNS : Return Cursors.SizeNS
                Case MousePointerConstants.vbSizeNWSE : Return Cursors.SizeNWSE
            Case MousePointerConstants.vbSizePointer
                Case MousePointerConstants.vbSizeWE : Return Cursors.SizeWE
                Case MousePointerConstants.vbUpArrow : Return Cursors.UpArrow
            End Select
        Exit Function
L0:
        ShowErrorMessage(Err.Description, "Function GetCursorFromMousePointer", "modUpgradeFunctions.vb")
        Resume Next
    End Function


    ''' <summary>
    ''' A string gives its UTF-16 byte count, so "abc" gives 6. An array gives its element count,
    ''' not a byte count. Anything else goes to Len.
    ''' </summary>
    Public Function LenB(ByVal obj As Object) As Integer
        On Error GoTo L0
        If TypeOf obj Is String Then
            Return System.Text.Encoding.Unicode.GetByteCount(obj)
        ElseIf TypeOf obj Is System.Array Then
            Return CType(obj, Array).Length
        Else
            Return Len(obj)
        End If
        Exit Function
L0:
        ShowErrorMessage(Err.Description, "Function LenB", "modUpgradeFunctions.vb")
        Resume Next
    End Function

    ''' <summary>
    ''' CInt rounds halves to even, so Start 2.5 searches from position 2 and 3.5 from position 4.
    ''' Positions are 1-based, 0 means not found, and a Start below 1 raises an error inside InStr.
    ''' </summary>
    Public Function InStr(ByVal Start As Single, ByVal String1 As String, ByVal String2 As String) As Integer
        On Error GoTo L0
        ' The qualifier is needed because an unqualified InStr here would resolve to this module's
        ' own overloads.
        Return Microsoft.VisualBasic.InStr(CInt(Start), String1, String2)
Exit Function
L0:
        ShowErrorMessage(Err.Description, "Function InStr", "modUpgradeFunctions.vb")
        Resume Next
    End Function

    ''' <summary>
    ''' Start is converted from Single to Integer when it is passed. Compare selects binary or text
    ''' comparison.
    ''' </summary>
    Public Function InStr(ByVal Start As Single, ByVal String1 As String, ByVal String2 As String, ByVal Compare As CompareMethod) As Integer
        On Error GoTo L0
        Return Microsoft.VisualBasic.InStr(Start, String1, String2, Compare)
Exit Function
L0:
        ShowErrorMessage(Err.Description, "Function InStr", "modUpgradeFunctions.vb")
        Resume Next
    End Function

    ''' <summary>
    ''' Searches from position 1 with binary comparison, the library default.
    ''' </summary>
    Public Function InStr(ByVal String1 As String, ByVal String2 As String) As Integer
        On Error GoTo L0
        Return Microsoft.VisualBasic.InStr(String1, String2)
Exit Function
L0:
        ShowErrorMessage(Err.Description, "Function InStr", "modUpgradeFunctions.vb")
        Resume Next
    End Function

    Public Function InStr(ByVal String1 As String, ByVal String2 As String, ByVal Compare As CompareMethod) As Integer
        On Error GoTo L0
        Return Microsoft.VisualBasic.InStr(String1, String2, Compare)
Exit Function
L0:
        ShowErrorMessage(Err.Description, "Function InStr", "modUpgradeFunctions.vb")
        Resume Next
    End Function

    ''' <summary>
    ''' Linear search over the installed encoders for an exact MIME match such as "image/png".
    ''' Returns Nothing when none matches.
    ''' </summary>
    Public Function GetEncoderInfo(ByVal mimeType As String) As ImageCodecInfo
        On Error GoTo L0
        Dim j As Integer
        Dim encoders() As ImageCodecInfo
        encoders = ImageCodecInfo.GetImageEncoders
        For j = 0 To encoders.Length - 1
            If encoders(j).MimeType = mimeType Then
                Return encoders(j)
            End If
        Next j
        Return Nothing
Exit Function
L0:
        ShowErrorMessage(Err.Description, "Function GetEncoderInfo", "modUpgradeFunctions.vb")
        Resume Next
    End Function


    ''' <summary>
    ''' Delegates to ValReplaceComma. If the call fails, the message is shown and the function
    ''' returns 0.
    ''' </summary>
    Public Function ValFromXML(ByVal sValue As String) As Double
        On Error GoTo L0
        Return ValReplaceComma(sValue)
Exit Function
L0:
        ShowErrorMessage(Err.Description, "Function ValFromXML", "modUpgradeFunctions.vb")
        Resume Next
    End Function

    ''' <summary>
    ''' dValue.ToString() follows the current culture, so the text handed to ReplaceComma may use a
    ''' comma as its decimal separator.
    ''' </summary>
    Public Function ValToXML(ByVal dValue As Single) As String
        On Error GoTo L0
        Return ReplaceComma(dValue.ToString())
Exit Function
L0:
        ShowErrorMessage(Err.Description, "Function ValToXML", "modUpgradeFunctions.vb")
        Resume Next
    End Function

    ''' <summary>
    ''' Style flags are Or-ed onto Regular, which is zero, so bold plus italic gives Bold Or Italic,
    ''' value 3. nSize is in points, and charset becomes the GDI character set.
    ''' </summary>
    Public Function GetFont(ByVal name As String, ByVal nSize As Single, ByVal bold As Boolean, ByVal italic As Boolean, ByVal underline As Boolean, ByVal strikeout As Boolean, ByVal charset As Byte) As Font
        On Error GoTo L0
        Dim myFontStyle As FontStyle = Nothing
        Dim resultFont As Font

        myFontStyle = FontStyle.Regular
        If bold Then myFontStyle = myFontStyle Or FontStyle.Bold
        If italic Then myFontStyle = myFontStyle Or FontStyle.Italic
        If underline Then myFontStyle = myFontStyle Or FontStyle.Underline
        If strikeout Then myFontStyle = myFontStyle Or FontStyle.Strikeout
        resultFont = New Font(name, nSize, myFontStyle, GraphicsUnit.Point, charset)
        Return resultFont
Exit Function
L0:
        ShowErrorMessage(Err.Description, "Function GetFont", "modUpgradeFunctions.vb")
        Resume Next
    End Function

    ''' <summary>
    ''' Matches the DrawStyleConstants codes by number. Codes 0, 5 and 6 give Solid. An unlisted
    ''' code leaves the Select and returns the DashStyle default, which is also Solid.
    ''' </summary>
    Private Function pGetDrawStyle(ByVal drawStyle As Integer) As DashStyle
        On Error GoTo L0
Select Case drawStyle
                Case 1 : Return DashStyle.Dash
                Case 3 : Return DashStyle.DashDot
                Case 4 : Return DashStyle.DashDotDot
                Case 2 : Return DashStyle.Dot
            Case DrawStyleConstants.vbSolid, 6 : Return DashStyle.Solid
            Case 5 : Return DashStyle.Solid
            End Select
        Exit Function
L0:
        ShowErrorMessage(Err.Description, "Function pGetDrawStyle", "modUpgradeFunctions.vb")
        Resume Next
    End Function

    ''' <summary>
    ''' Clamps byteLen to what remains after pos. With Len 10 and pos 4, byteLen 8 gives 6 and
    ''' byteLen 3 gives 3. A pos past the end gives a negative result.
    ''' </summary>
    Private Function pGetLength(ByVal obj As Object, ByVal pos As Integer, ByVal byteLen As Integer) As Integer
        On Error GoTo L0
        If Len(obj) - pos < byteLen Then
            Return Len(obj) - pos
        Else
            Return byteLen
        End If
Exit Function
L0:
        ShowErrorMessage(Err.Description, "Function pGetLength", "modUpgradeFunctions.vb")
        Resume Next
    End Function

End Module
