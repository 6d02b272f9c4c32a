' Holds program-wide state (drawing colours and layers, precision, translator, file and database
' paths) and general helpers: palette loading with a 16-colour default, array-bound queries that
' tolerate failure, delimiter tokenising, zero padding and escaping text to numeric character
' references. Most helpers trap errors and hand them to ShowErrorMessage, which writes to the file
' built by ErrorFile from sAppDataDir, so that directory should be set before errors can be
' logged.
Option Strict On
Option Explicit On

Imports System.Runtime.InteropServices

Imports EdgeGrinding.solsaFen
Imports System.Text
Module ModGeneral

#Region "Declarations"
    Public g_CurrentFileName As String
    Public sAppDataDir As String
    Public sIniFilePath As String

    Public oMath As cCyrazoMath
    Public sOptionsDirectory As String
    Public sCompanyName As String

    Public m_CurrentColor As Color
    Public m_CurrentSolidColor As Color
    ''' <summary>
    ''' Alpha value 16 out of 255, so colours built with it are almost fully transparent.
    ''' </summary>
    Public m_TransparentA As Integer = 16
    ''' <summary>
    ''' Beige at alpha 64; it is typed Object, so callers must cast it back to Color.
    ''' </summary>
    Public m_PlaneColor As Object = Color.FromArgb(64, Color.Beige)
    Public m_CurrentLayer As String
    Public m_3DLayer As Integer
    Public m_2DLayer As Integer
    Public m_CurrentLineWeight As Single
    Public g_PRECISION As Double
    Public fProgramIsTerminating As Boolean
    Public g_AutoUnion As Boolean
    Public g_Language As String
    Public g_oTranslator As cTranslator
    Public g_MENU_WIDTH As Integer = 260
    Public g_MENU_HEIGHT As Integer = 260

    Public Const ArcSegmentPrecision As Double = 1.0# / 100

    Public Const CircleSegments As Double = 720

    ''' <summary>
    ''' Used as the upper bound of the default palette (indexes 0 to 15, 16 colours); the maximum
    ''' plus one, 256, caps how many colours a palette file may supply.
    ''' </summary>
    Public Const c_MinCyrazoColors As Short = 15
    Public Const c_MaxCyrazoColors As Short = 255

    Public ToDeleteDataString As String = "@@@ToDelete@@@"
    Public DBFile As String = AppDomain.CurrentDomain.BaseDirectory & "Data.db3"
    Public EmptyDBFile As String = AppDomain.CurrentDomain.BaseDirectory & "Empty.db3"
#End Region

    ''' <summary>
    ''' Returns 15, the highest index, not the count of 16; any earlier contents of the array are
    ''' discarded by the ReDim.
    ''' </summary>
    Function GetDefaultColors(ByRef RGBColors() As Integer) As Integer
        On Error GoTo Err_Renamed

        Dim c_MaxColors As Integer = c_MinCyrazoColors
        ReDim RGBColors(c_MaxColors)
        RGBColors(0) = RGB(255, 255, 255)
        RGBColors(1) = RGB(255, 0, 0)
        RGBColors(2) = RGB(255, 255, 0)
        RGBColors(3) = RGB(0, 255, 0)
        RGBColors(4) = RGB(0, 255, 255)
        RGBColors(5) = RGB(0, 0, 255)
        RGBColors(6) = RGB(255, 0, 255)
        RGBColors(7) = RGB(0, 0, 0)
        RGBColors(8) = RGB(128, 128, 128)
        RGBColors(9) = RGB(192, 192, 192)
        RGBColors(10) = RGB(76, 0, 0)
        RGBColors(11) = RGB(76, 19, 0)
        RGBColors(12) = RGB(76, 38, 0)
        RGBColors(13) = RGB(76, 57, 0)
        RGBColors(14) = RGB(76, 76, 0)
        RGBColors(15) = RGB(57, 76, 0)

        GetDefaultColors = c_MaxColors

        Exit Function

Err_Renamed:
        ShowErrorMessage(Err.Description, "Function GetDefaultColors", "ModGeneral.vb")

        Resume Next
    End Function

    ''' <summary>
    ''' The first line must be CYRAZO-PAL or JASC-PAL, compared trimmed and case-insensitively.
    ''' The second line is skipped and the third holds the colour count, followed by R G B triples.
    ''' </summary>
    Function ReadPalFile(ByRef sPalFile As String, ByRef lPal() As Integer) As Boolean
        On Error GoTo Err_Message
        On Error GoTo Err_Renamed
        Dim fs As Short
        Dim s As String

        Dim iii As Short
        Dim ColR As Short
        Dim ColG As Short
        Dim ColB As Short
        Dim lCol As Integer

        If Not IsFile(sPalFile) Then
            ReadPalFile = False
            Exit Function
        End If

        ' FreeFile returns an unused file number; it is kept in fs so the error path can close the
        ' file.
        fs = CShort(FreeFile())
        FileOpen(fs, sPalFile, OpenMode.Input)
        s = LineInput(fs)
        If UCase(Trim(s)) <> "CYRAZO-PAL" And UCase(Trim(s)) <> "JASC-PAL" Then
            FileClose(fs)
            ReadPalFile = False
            Exit Function
        End If
        ' The first read skips the second line; the second read loads the third line, whose
        ' numeric value is the colour count.
        s = LineInput(fs)
        s = LineInput(fs)
        Dim lColors As Integer
        ' Val yields 0 for text that does not start with a number, which makes the count too small
        ' and leads to the default branch.
        lColors = CInt(Val(s))
        If lColors > c_MaxCyrazoColors + 1 Then lColors = c_MaxCyrazoColors + 1

        ' Short palettes keep the 16-entry default array and overwrite only its first entries;
        ' with 3 colours, indexes 0 to 2 come from the file and 3 to 15 keep their defaults, and
        ' with 0 the loop does not run.
        If lColors < c_MinCyrazoColors + 1 Then
            GetDefaultColors(lPal)
            For iii = 0 To CShort(lColors - 1)
                Input(fs, ColR)
                Input(fs, ColG)
                Input(fs, ColB)
                lPal(iii) = RGB(ColR, ColG, ColB)
            Next
        Else
            ' Sixteen or more colours size the array exactly; with 40 colours, indexes 0 to 39 are
            ' filled from the file.
            ReDim lPal(lColors - 1)
            For iii = 0 To CShort(lColors - 1)
                Input(fs, ColR)
                Input(fs, ColG)
                Input(fs, ColB)
                lCol = RGB(ColR, ColG, ColB)
                lPal(iii) = lCol
            Next
        End If

        ReadPalFile = True

        FileClose(fs)
        Exit Function

' The second On Error GoTo replaces the first, so read errors land here: the file is closed and
' the caller sees False.
Err_Renamed:
        If fs <> 0 Then FileClose(fs)
        ReadPalFile = False
        Exit Function

Err_Message:
        ShowErrorMessage(Err.Description, "Function ReadPalFile", "ModGeneral.vb")

        Resume Next
    End Function

    '------------------------------------

    Function App_Path() As String
        On Error GoTo Err_Renamed
        Dim s As String

        s = AppDomain.CurrentDomain.BaseDirectory
        ' Guarantees a trailing backslash so callers can append a file name directly.
        If Right(s, 1) <> "\" Then s = s & "\"

        App_Path = s

        Exit Function

Err_Renamed:
        ShowErrorMessage(Err.Description, "Function App_Path", "ModGeneral.vb")

        Resume Next
    End Function

    '-----------------------------------------
    Function Replace(ByVal sString As String, ByVal sFrom As String, ByVal sTo As String) As Object
        On Error GoTo Err_Renamed

        ' sString is a ByVal copy, so the result is whatever Replacement leaves in this local and
        ' the caller's string is untouched.
        Replacement(sString, sFrom, sTo)

        Replace = sString

        Exit Function

Err_Renamed:
        ShowErrorMessage(Err.Description, "Function Replace", "ModGeneral.vb")

        Resume Next
    End Function

    '-----------------------------------------

    Function UboundDblX(ByRef a() As Double) As Integer
        On Error GoTo Err_Message
        On Error GoTo Err_Renamed

        ' UBound on an unallocated array raises an error, which the handler turns into 0, so an
        ' unallocated array and a one-element array give the same answer.
        UboundDblX = UBound(a)

        Exit Function

Err_Renamed:
        UboundDblX = 0
        Exit Function

Err_Message:
        ShowErrorMessage(Err.Description, "Function UboundDblX", "ModGeneral.vb")

        Resume Next
    End Function

    '-----------------------------------------

    Function UboundLngX(ByRef a() As Integer) As Integer
        On Error GoTo Err_Message
        On Error GoTo Err_Renamed

        UboundLngX = UBound(a)

        Exit Function

Err_Renamed:
        UboundLngX = 0
        Exit Function

Err_Message:
        ShowErrorMessage(Err.Description, "Function UboundLngX", "ModGeneral.vb")

        Resume Next
    End Function

    '-------------------------------------------------------

    Sub Swap(ByRef a As Object, ByRef B As Object)
        On Error GoTo Err_Renamed
        Dim t As Object

        t = B
        B = a
        a = t
        Exit Sub

Err_Renamed:
        ShowErrorMessage(Err.Description, "Sub Swap", "ModGeneral.vb")

        Resume Next
    End Sub


    '----------------------------------------------
    Sub DeleteErrorFile()
        DeleteFile(ErrorFile())
    End Sub

    '----------------------------------------------

    Function ErrorFile() As String
        On Error GoTo Err_Renamed
        Dim s As String

        ' Every error shares this one file name, so only one error record exists at a time.
        s = NormalizePath(sAppDataDir) & "error.tmp"
        ErrorFile = s

        Exit Function

Err_Renamed:
        ShowErrorMessage(Err.Description, "Function ErrorFile", "ModGeneral.vb")

        Resume Next
    End Function


    '-----------------------------------------------------

    Sub ShowErrorMessage(ByVal sDescription As String, ByVal sSubName As String, ByVal sModule As String)
        ' Resume Next lets a failed log write pass silently, so reporting an error cannot raise a
        ' new one.
        On Error Resume Next
        Dim ii As Integer
        Dim sFile As String

        ii = FreeFile()
        sFile = ErrorFile()
        ' Output mode truncates the file, leaving only the latest error's description, routine and
        ' module, each written quoted by WriteLine.
        FileOpen(ii, sFile, OpenMode.Output)
        WriteLine(ii, sDescription)
        WriteLine(ii, sSubName)
        WriteLine(ii, sModule)
        FileClose(ii)

        Debug.Print(sDescription & " - " & sSubName & " - " & sModule)
    End Sub

    Function Get_A(ByVal myColor As System.Drawing.Color) As Byte
        Return myColor.A
    End Function

    ''' <summary>
    ''' Tokens go in sArr(1) to sArr(count) and sArr(0) stays unused; the count is returned, and an
    ''' empty input gives 0 with only sArr(0).
    ''' </summary>
    Function GetToken(ByRef sString As String, ByRef sArr() As String, ByRef sDel As String) As Integer
        Dim ii As Integer
        Dim current As Integer
        Dim Stop_Renamed As Integer
        Dim sTmp As String
        Dim lMax As Integer

        If Len(sString) <> 0 Then
            lMax = 50
            ReDim sArr(lMax)

            sTmp = sString

            ' A delimiter is appended unless one is already there, so the final token is also
            ' ended; "a,,b" with "," becomes "a,,b," and yields "a", "" and "b", count 3, while
            ' "a," yields only "a".
            If Right(sTmp, Len(sDel)) <> sDel Then sTmp = sTmp & sDel

            current = 1

            ii = 1
            Do While ii <> 0

                ii = InStr(current, sTmp, sDel)
                If ii <> 0 Then
                    GetToken = GetToken + 1
                    ' Capacity grows in steps of 50, and the ReDim after the loop trims the array
                    ' to exactly the token count.
                    If GetToken > lMax Then
                        lMax = lMax + 50
                        ReDim Preserve sArr(lMax)
                    End If

                    If ii > current Then
                        Stop_Renamed = ii
                        sArr(GetToken) = Mid(sTmp, current, Stop_Renamed - current)
                    Else
                        ' Two adjacent delimiters produce an empty token rather than being merged.
                        sArr(GetToken) = vbNullString
                    End If
                    current = ii + Len(sDel)
                End If
            Loop
            ReDim Preserve sArr(GetToken)
        Else
            ReDim sArr(0)
            GetToken = 0
        End If
    End Function

    ''' <summary>
    ''' Pads on the left with zeros or keeps the leftmost iDig characters: "E9" at 4 gives "00E9",
    ''' while "12345" at 3 gives "123".
    ''' </summary>
    Function LeftDigit(ByVal iDig As Integer, ByVal s1 As String) As String
        Dim s As String
        Dim ss As String
        ss = s1
        If Len(ss) < iDig Then
            s = New String("0"c, iDig - Len(ss))
            ss = s & ss
        ElseIf Len(ss) > iDig Then
            ss = Mid(s1, 1, iDig)
        End If
        LeftDigit = ss
    End Function

    Function sUnicodeText(ByVal sText As String) As String
        'Document in utf historical problems, must save as Ansi
        'convert Latin characters in text
        Dim ss As String
        Dim iii As Integer
        If Len(sText) = 0 Then Return ""
        ' One character outside the allowed set encodes the whole string. Each UTF-16 unit becomes
        ' 8 characters, "&#x" + 4 hex digits + ";", so "é" gives "&#x00E9;". Surrogate pairs are
        ' encoded as two separate units.
        If IsUnicode(sText) Then
            Dim byt() As Byte
            ' This allocation is replaced by the array GetBytes returns on the next line.
            ReDim byt(Len(sText) * 2 - 1)
            byt = System.Text.Encoding.Unicode.GetBytes(sText)
            ss = Space(Len(sText) * 8)
            For iii = 1 To Len(sText)
                ' UTF-16 bytes are little-endian, so the low byte plus 256 times the high byte is
                ' the code unit; "é" is E9 00, giving 233, Hex "E9" and then "00E9".
                Mid(ss, (iii - 1) * 8 + 1, 8) = "&#x" + LeftDigit(4, Hex(CLng(byt(((iii - 1) * 2))) + (CLng(byt(((iii - 1) * 2) + 1)) * 256))) + ";"
            Next
            sUnicodeText = ss
        Else
            ' Text made only of allowed characters is kept, except that "&" becomes "&#38;", which
            ' stops it being read as the start of a reference.
            Replacement(sText, "&", "&#38;")
            sUnicodeText = sText
        End If
    End Function

    ''' <summary>
    ''' Returns True on the first character missing from the allowed set, with carriage return
    ''' exempt; a line feed, apostrophe or semicolon still counts, so text containing CR LF is
    ''' encoded, and an empty string returns False.
    ''' </summary>
    Function IsUnicode(ByVal S As String) As Boolean
        Dim i As Integer
        For i = 1 To Len(S)
            If InStr("abcdefghijklmnopqrstuvwxyzABCDEFGHIJKLMNOPQRSTUVWXYZ0123456789 ,./\[]{}!@#$%^&*()-+=:?""", Mid(S, i, 1)) = 0 Then
                If Mid(S, i, 1) <> vbCr Then
                    Return True
                End If
            End If
        Next i
    End Function

End Module
