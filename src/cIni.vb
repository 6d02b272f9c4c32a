Option Strict Off
Option Explicit On
Imports VB = Microsoft.VisualBasic
Partial Class cIni

   Private Declare Auto Function GetPrivateProfileString Lib "kernel32" Alias "GetPrivateProfileString" (ByVal lpAppName As String, ByVal lpKeyName As String, ByVal lpDefault As String, ByVal lpReturnedString As System.Text.StringBuilder, ByVal nSize As Int32, ByVal lpFileName As String) As Int32
   ''' <summary>
   ''' Passing 0 as the key sends a null key, so the API fills the buffer with every key name in the
   ''' section, each null-terminated, with an extra null at the end.
   ''' </summary>
   Private Declare Auto Function GetPrivateProfileString Lib "kernel32" Alias "GetPrivateProfileString" (ByVal lpAppName As String, ByVal lpKeyName As Int32, ByVal lpDefault As String, ByVal lpReturnedString As String, ByVal nSize As Int32, ByVal lpFileName As String) As Int32
   Private Declare Function GetPrivateProfileSection Lib "kernel32" Alias "GetPrivateProfileSectionA" (ByVal lpAppName As String, ByVal lpReturnedString As String, ByVal nSize As Int32, ByVal lpFileName As String) As Object
   Private Declare Function GetProfileString Lib "kernel32" Alias "GetProfileStringA" (ByVal lpAppName As String, ByVal lpKeyName As String, ByVal lpDefault As String, ByVal lpReturnedString As String, ByVal nSize As Int32) As Int32

   ''' <summary>
   ''' Both section and key are passed as 0 (null), so the API returns every section name in the
   ''' file as a null-separated list.
   ''' </summary>
   Private Declare Function GetPrivateProfileStringSections Lib "kernel32" Alias "GetPrivateProfileStringA" (ByVal lpApplicationName As Int32, ByVal lpszKey As Int32, ByVal lpszDefault As String, ByVal lpszReturnBuffer As String, ByVal cchReturnBuffer As Int32, ByVal lpszFile As String) As Int32
   Private Declare Function WritePrivateProfileString Lib "kernel32" Alias "WritePrivateProfileStringA" (ByVal lpAppName As String, ByVal lpKeyName As String, ByVal lpString As String, ByVal lpFileName As String) As Boolean
   ''' <summary>
   ''' Passing 0 as the value sends a null string, which makes the API remove the key instead of
   ''' writing it.
   ''' </summary>
   Private Declare Function WritePrivateProfileStringDelEntry Lib "kernel32" Alias "WritePrivateProfileStringA" (ByVal lpApplicationName As String, ByVal lpKeyName As String, ByVal lpValue As Int32, ByVal lpFileName As String) As Int32
   ''' <summary>
   ''' A null key makes the API remove the whole section with all its entries.
   ''' </summary>
   Private Declare Function WritePrivateProfileStringDelSect Lib "kernel32" Alias "WritePrivateProfileStringA" (ByVal lpApplicationName As String, ByVal lpKey As Int32, ByVal lpValue As Int32, ByVal lpFileName As String) As Int32
   Private Declare Function WritePrivateProfileSection Lib "kernel32" Alias "WritePrivateProfileSectionA" (ByVal lpApplicationName As String, ByVal lpString As String, ByVal lpFileName As String) As Int32
   Private Declare Function WritePrivateProfileSection Lib "kernel32" Alias "WritePrivateProfileSectionA" (ByVal lpApplicationName As Int32, ByVal lpString As Int32, ByVal lpFileName As Int32) As Int32
   Private Declare Function WriteProfileString Lib "kernel32" Alias "WriteProfileStringA" (ByVal lpszSection As String, ByVal lpszKeyName As String, ByVal lpszString As String) As Int32
   Private Declare Function SendMessageString Lib "user32" Alias "SendMessageA" (ByVal hwnd As Int32, ByVal wMsg As Int32, ByVal wParam As Short, ByVal lpStr As String) As Int32
   Private Declare Function GetWindowsDirectory Lib "kernel32" Alias "GetWindowsDirectoryA" (ByVal lpBuffer As String, ByVal nSize As Int32) As Int32

   ''' <summary>
   ''' Broadcast after WIN.INI writes so that running programs can reload their settings.
   ''' </summary>
   Private Const WM_WININICHANGE As Int32 = &H1A
   Private Const HWND_BROADCAST As Int32 = &HFFFF

   ' Property-like variables
   Dim m_CurSectionName As String ' the section within the INI file/search within the UserProfile
   Dim m_CurIniFileName As String ' specifies inifile for this object

   Dim m_CurWinSection As String ' the section within the WIN.INI file

   Private Const BUFF_SIZE As Short = 8192S
   Dim m_BufferSize As Short

   ''' <summary>
   ''' Only -1 counts as selected: the guards test "Not flag", and Not -1 is 0 while Not of any
   ''' other value is non-zero. Keep these flags at -1 or 0.
   ''' </summary>
   Dim m_WinInitFlag As Short ' -1=win section sel/0=n/a
   Dim m_PrivInitFlag As Short ' -1=private section sel/0=nosel


   ''' <summary>
   ''' Returns the upper-cased name after the last backslash, or after a leading drive such as "C:".
   ''' With BaseOnly set, everything from the first dot is dropped: "C:\Dir\Win.Ini" gives "WIN",
   ''' "a.b.ini" gives "A".
   ''' </summary>
   Private Function ExtractName(ByRef sSpecIn As String, ByRef BaseOnly As Boolean) As String
      '//returns the filename of sSpec,
      '//*including* the extension if specified as BaseOnly
      On Error Resume Next
      Dim s As String
      Dim i As Short
      Dim l As Short

      If InStr(sSpecIn, "\") Then ' extract fname
         l = Len(sSpecIn)
         For i = l To 1 Step -1
            If Mid(sSpecIn, i, 1) = "\" Then
               s = Mid(sSpecIn, i + 1)
               Exit For
            End If
         Next
      Else
         If InStr(sSpecIn, ":") = 2 Then
            s = Mid(sSpecIn, 3)
         Else
            s = sSpecIn
         End If
      End If

      If BaseOnly Then
         i = InStr(s, ".")
         If i Then s = Left(s, i - 1)
      End If

      ExtractName = UCase(s)

   End Function

   ''' <summary>
   ''' Returns the upper-cased folder part, always ending in a backslash: "C:\Dir\x.ini" gives
   ''' "C:\DIR\". With no backslash it falls back to that drive's current folder, or else the
   ''' process's current folder.
   ''' </summary>
   Private Function ExtractPath(ByRef sSpecIn As String) As String
      '//returns the Path of sSpec
      '//Path always has a backslash appended on return
      On Error Resume Next
      Dim i As Short
      Dim s As String

      If InStr(sSpecIn, "\") Then
         For i = Len(sSpecIn) To 1 Step -1
            If Mid(sSpecIn, i, 1) = "\" Then
               s = Left(sSpecIn, i)
               Exit For
            End If
         Next
      Else
         If InStr(sSpecIn, ":") = 2 Then
            s = CurDir(sSpecIn)
            ' Under On Error Resume Next a failing CurDir leaves s empty, so this falls back to
            ' the current folder.
            If Len(s) = 0 Then s = CurDir
         Else
            s = CurDir
         End If
      End If

      If Right(s, 1) <> "\" Then s = s & "\"

      ExtractPath = UCase(s)

   End Function

   Public Function IsWinIni(ByRef FileName As String) As Boolean
      ' Compares the base name only, ignoring case and folder, so any file named WIN with any
      ' extension counts.
      IsWinIni = (ExtractName(FileName, True) = "WIN")
   End Function

   Public Sub ClearEntry(ByRef sEntryName As String)

      ' clears/empties the entry; setting to default behavior
      ' NOTE: if a default value is specified in code,
      '       using a command line parm will not take effect in the IDE.
      '       To fix, edit the INI file and set the entry equal to <empty>

      If Not m_PrivInitFlag Then IniNotReg() : Exit Sub

      ' Writing "" keeps the key with an empty value; DeleteEntry removes the key itself.
      WritePrivateProfileString(m_CurSectionName, sEntryName, "", m_CurIniFileName)

   End Sub

   Public Sub DeleteEntry(ByRef sEntryName As String)
      ' removes sEntryName from the current section;
      If Not m_PrivInitFlag Then IniNotReg() : Exit Sub
      Call WritePrivateProfileStringDelEntry(m_CurSectionName, sEntryName, 0, m_CurIniFileName)

   End Sub

   Public Sub DeleteSection()
      ' removes current section
      If Not m_PrivInitFlag Then IniNotReg() : Exit Sub
      ' The section is gone, so the flag is cleared; later calls need SetSection or IniRegister
      ' first.
      Call WritePrivateProfileStringDelSect(m_CurSectionName, 0, 0, m_CurIniFileName)
      m_CurSectionName = ""
      ' must set flags to reflect the change
      m_PrivInitFlag = 0
   End Sub

   Public Sub DeleteSectEntries()
      ' removes all entries in the current section of a .Ini file
      Dim sEntName As String
      Dim lPairCount As Short
      Dim lPairIdx As Short
      Dim sTableOfPairs(,) As String

      If Not m_PrivInitFlag Then IniNotReg() : Exit Sub

      ' Names are taken from row 0 of the table. The table is filled before any delete, so
      ' removing entries does not upset the loop. The section header itself stays.
      lPairCount = GetSectEntriesEx(sTableOfPairs)
      If lPairCount > 0 Then
         For lPairIdx = 0 To lPairCount - 1S
            sEntName = sTableOfPairs(0, lPairIdx)
            Call DeleteEntry(sEntName)
         Next
      End If
   End Sub

   Public Function GetSectEntries() As String
      Dim rc As Short
      Dim sBuff As String
      Dim Buff As String = Space(8192)
      Dim nNullOfs As Short

      If Not m_PrivInitFlag Then IniNotReg() : Exit Function

      ' get data of all entries in the current section
      rc = GetPrivateProfileString(m_CurSectionName, 0, "", Buff, 8192, m_CurIniFileName)

      ' buffer, as filled by the API, consists of null-separated lines;
      ' a line w/o content signifies the end of the buffer.
      sBuff = Buff.ToString

      nNullOfs = rc
      ' rc counts the characters before the final terminator; keeping rc + 1 keeps the null that
      ' closes the last name.
      GetSectEntries = VB.Left(sBuff, nNullOfs + 1)

   End Function

   ''' <summary>
   ''' Splits the null-separated entry names of the current section into sTable and returns the
   ''' count: sTable(0, i) is the name and sTable(1, i) its value. With no entries sTable is left as
   ''' passed in and 0 is returned.
   ''' </summary>
   Function GetSectEntriesEx(ByRef sTable(,) As String) As Short
      Dim sAllNames As String
      Dim sNames() As String
      Dim nNull As Short
      Dim ix As Short

      If Not m_PrivInitFlag Then IniNotReg() : Exit Function

      sAllNames = GetSectEntries()
      ix = 0

      Do While Len(sAllNames) > 0
         If Asc(sAllNames) = 0 Then Exit Do
         nNull = InStr(sAllNames, Chr(0))
         If nNull = 0 Then nNull = Len(sAllNames) + 1
         ReDim Preserve sNames(ix)
         sNames(ix) = Left(sAllNames, nNull - 1)
         sAllNames = Mid(sAllNames, nNull + 1)
         ix = ix + 1S
      Loop

      If ix = 0 Then
         GetSectEntriesEx = 0
         Exit Function
      End If

      ReDim sTable(1, ix - 1)
      For nNull = 0 To ix - 1S
         sTable(0, nNull) = sNames(nNull)
         sTable(1, nNull) = GetString(sNames(nNull), "")
      Next

      GetSectEntriesEx = ix

   End Function

   ''' <summary>
   ''' Splits the null-separated section list into sTable and returns the count. With no sections
   ''' sTable is left as passed in and 0 is returned.
   ''' </summary>
   Function GetSectionsEx(ByRef sTable() As String) As Short
      Dim sAllNames As String
      Dim nCount As Short
      Dim nNull As Short
      Dim ix As Short

      sAllNames = GetSections()
      If Len(sAllNames) = 0 Then
         GetSectionsEx = 0
         Exit Function
      End If

      ix = 0

      ' Asc fails on an empty string; the length check above and the exit below keep the loop from
      ' reaching one.
      Do While Asc(sAllNames) <> 0
         ReDim Preserve sTable(ix)
         nNull = InStr(sAllNames, Chr(0))
         sTable(ix) = Left(sAllNames, nNull - 1)
         sAllNames = Mid(sAllNames, nNull + 1)
         ix = ix + 1
         ' Stop once only the closing terminator, or nothing, is left.
         If (sAllNames = Chr(0)) Or (Len(sAllNames) = 0) Then Exit Do
      Loop

      GetSectionsEx = ix

   End Function

   Public Function GetString(ByRef sEntryName As String, ByVal sDefaultValue As String) As String
      Dim nRtnSize As Short
      Dim s As String
      Dim Buff As System.Text.StringBuilder

      If Not m_PrivInitFlag Then IniNotReg() : Exit Function

      ' The API copies at most Capacity - 1 characters, so longer values come back shortened.
      ' nRtnSize is the number copied.
      Buff = New System.Text.StringBuilder(255)
      nRtnSize = GetPrivateProfileString(m_CurSectionName, sEntryName, sDefaultValue, Buff, Buff.Capacity, m_CurIniFileName)
      s = Buff.ToString

      ' A missing entry already comes back as the default, so zero here means the value or the
      ' default is empty.
      If nRtnSize Then
         GetString = VB.Left(s, nRtnSize)
      Else
         GetString = ""
      End If

   End Function

   ''' <summary>
   ''' Every call writes, so an entry missing from the file is created with the default value.
   ''' </summary>
   Public Function GetSetString(ByRef sEntryName As String, ByVal sDefaultValue As String) As String
      ' Special wrapper for GETSTRING followed by PUTSTRING
      '       Used to guarantee that entry will exist in the Ini file
      Dim nRtnSize As Short
      Dim Buff As System.Text.StringBuilder
      Dim s As String

      If Not m_PrivInitFlag Then IniNotReg() : Exit Function

      Buff = New System.Text.StringBuilder(255)
      nRtnSize = GetPrivateProfileString(m_CurSectionName, sEntryName, sDefaultValue, Buff, Buff.Capacity, m_CurIniFileName)
      s = Buff.ToString

      If nRtnSize Then
         GetSetString = VB.Left(s, nRtnSize)
         Call PutString(sEntryName, VB.Left(s, nRtnSize))
      Else
         Call PutString(sEntryName, sDefaultValue)
         GetSetString = sDefaultValue
      End If

   End Function

   Public Sub IniFlushCache()

      If Not m_PrivInitFlag Then IniNotReg() : Exit Sub

      ' Null section, key and value make the API flush its cached copy of the file to disk.
      Call WritePrivateProfileString(Nothing, Nothing, Nothing, m_CurIniFileName)

   End Sub

   Private Sub IniNotReg()
      MsgBox("Προσοχή! Κάποιες παράμετροι πρόσβασης δεν έχουν οριστεί σωστά.", MsgBoxStyle.Critical, "Σφάλμα εγγραφής σε αρχείο INI")
   End Sub

   ''' <summary>
   ''' No check is made that the file exists; the flag is set regardless. BufferSize is stored only
   ''' when positive.
   ''' </summary>
   Public Sub IniRegister(ByRef sIniFileName As String, Optional ByRef sSectionName As String = "", Optional ByRef BufferSize As Short = 0)

      ' Registers both the ini file, and optionally a section within a given inifile
      m_CurSectionName = Trim(sSectionName)
      m_CurIniFileName = Trim(sIniFileName)

      ' -1 is the only value the guards accept as registered.
      m_PrivInitFlag = -1  ' Assume yes, Initialized OK

      If BufferSize > 0 Then m_BufferSize = BufferSize

   End Sub

   Public Function CreateSection(ByRef sSectionName As String) As Boolean

      If (Not m_PrivInitFlag) And (Trim(m_CurIniFileName) = "") Then
         IniNotReg()
         Exit Function
      End If

      ' uses the current SectionName
      SetSection(sSectionName)

      ' An existing section returns True without writing anything.
      If (SectExist() = False) Then
         ' create the desired section
         CreateSection = WritePrivateProfileSection(sSectionName, "", m_CurIniFileName)
      Else
         CreateSection = True
      End If

   End Function

   Public Sub SetSection(ByRef sSectionName As String)

      If (Not m_PrivInitFlag) And (Trim(m_CurIniFileName) = "") Then
         IniNotReg()
         Exit Sub
      End If

      m_CurSectionName = Trim(sSectionName)
      ' Selecting a section also restores the flag cleared by DeleteSection.
      m_PrivInitFlag = -1

   End Sub

   Public Sub IniWrite(ByRef SectionName As String, ByRef IniFileName As String, ByRef EntryName As String, ByVal NewVal As String)
      Dim rc As Boolean

      'Writes a value to a section of the passed INI file

      rc = WritePrivateProfileString(SectionName, EntryName, NewVal, IniFileName)

   End Sub

   Public Function PutString(ByRef sEntryName As String, ByVal sValue As String) As Short

      If Not m_PrivInitFlag Then IniNotReg() : Exit Function

      ' The Boolean result becomes -1 for success and 0 for failure.
      PutString = WritePrivateProfileString(m_CurSectionName, sEntryName, sValue, m_CurIniFileName)

   End Function

   Public Function PutValue(ByRef sEntryName As String, ByVal Value As Object) As Short
      ' returns -1 for success, 0 on failure -- same as PutString
      Dim sValue As String

      If Not m_PrivInitFlag Then IniNotReg() : Exit Function

      Select Case VarType(Value)
         Case VariantType.String
            sValue = CStr(Value)
         ' Integer here is the 32-bit type. Str adds a leading space for positive numbers and
         ' always uses "." as decimal mark, for example 3.5 gives "3.5".
         Case VariantType.Short, VariantType.Integer, VariantType.Single, VariantType.Double
            sValue = Trim(Str(Value))
         Case VariantType.Date
            ' Short Date follows the current culture, so reading it back with CDate depends on the
            ' same culture.
            sValue = Format(Value, "Short Date")
         Case VariantType.Boolean
            ' Convert to Fortran style Logical
            If Value = True Then
               ' Read back by GetValue, where only "0" is False.
               sValue = "1"
            Else
               sValue = "0"
            End If
         ' Other types such as Long, Decimal or Byte are not written and the call returns 0.
         Case Else
            Exit Function
      End Select

      PutValue = WritePrivateProfileString(m_CurSectionName, sEntryName, sValue, m_CurIniFileName)

   End Function

   ''' <summary>
   ''' The value is read as text and converted to iVarType. Every numeric case returns the Double
   ''' from Val, whatever the requested type.
   ''' </summary>
   Public Function GetValue(ByRef sEntryName As String, ByVal sDefaultValue As String, ByRef iVarType As VariantType) As Object
      Dim Buff As System.Text.StringBuilder
      Dim s As String
      Dim nRtnSize As Short
      Dim va() As Object ' variant variant
      Dim mxitm As Short ' maximum # of items in varray upon call/return

      If Not m_PrivInitFlag Then IniNotReg() : Exit Function

      Buff = New System.Text.StringBuilder(255)
      nRtnSize = GetPrivateProfileString(m_CurSectionName, sEntryName, sDefaultValue, Buff, Buff.Capacity, m_CurIniFileName)
      s = Buff.ToString

      If nRtnSize Then
         s = VB.Left(s, nRtnSize)
      Else
         s = ""
      End If

      Select Case iVarType

         Case VariantType.String ' string
            GetValue = s

         Case VariantType.Short ' integer
            ' Val reads the leading number using "." and stops at the first other character:
            ' "12abc" gives 12, "" gives 0.
            GetValue = Val(s)

         Case VariantType.Single ' float
            GetValue = Val(s)

         Case VariantType.Double ' double
            GetValue = Val(s)

         Case VariantType.Integer ' long
            GetValue = Val(s)

         Case VariantType.Date ' date
            ' An empty or unparsable value raises an exception here; there is no fallback value.
            GetValue = CDate(s)

         Case VariantType.Boolean ' logical
            ' Anything other than exactly "0", including "" or "False", becomes True.
            If s = "0" Then
               GetValue = False
            Else
               GetValue = True
            End If

         Case VariantType.Array
            ' An empty value returns Nothing, not an empty array.
            If Len(s) = 0 Then Exit Function
            ' Splits on commas: "1,2,3" gives three strings and "a,,b" keeps the empty middle
            ' item.
            va = ATokenC(s, ",", mxitm)
            GetValue = va
            ' With no comma the result is a one-element Object array holding the whole value.
            If mxitm = 1S Then GetValue = New Object() {s}

         Case Else
            GetValue = s

      End Select

   End Function


   ''' <summary>
   ''' The value read, or the default, is written back before converting, so the entry always exists
   ''' afterwards.
   ''' </summary>
   Public Function GetSetValue(ByRef sEntryName As String, ByVal sDefaultValue As String, ByRef iVarType As VariantType) As Object
      ' Special wrapper for GETVALUE followed by PUTVALUE
      '       Used to guarantee that entry will exist in the Ini file
      '       Also, mods to output need to be placed into iVarType

      Dim Buff As System.Text.StringBuilder
      Dim s As String
      Dim nRtnSize As Short
      Dim va() As Object ' variant variant
      Dim mxitm As Short ' maximum # of items in varray upon call/return
      Dim f As Single
      Dim d As Double

      If Not m_PrivInitFlag Then IniNotReg() : Exit Function

      Buff = New System.Text.StringBuilder(255)
      nRtnSize = GetPrivateProfileString(m_CurSectionName, sEntryName, sDefaultValue, Buff, Buff.Capacity, m_CurIniFileName)
      s = Buff.ToString

      If nRtnSize Then
         s = VB.Left(s, nRtnSize)
         Call PutString(sEntryName, s)
      Else
         s = sDefaultValue
         Call PutString(sEntryName, s)
      End If

      Select Case iVarType

         Case VariantType.String ' string
            GetSetValue = s

         Case VariantType.Short ' integer
            ' CIntX yields 0 when the text is not a number or does not fit a Short, for example
            ' "40000".
            GetSetValue = CIntX(s)

         Case VariantType.Single ' float
            ' Text with a dot goes through Val, which ignores the culture. Other text is converted
            ' by CSngX using the current culture: "42" gives 42, invalid text gives 0.
            If InStr(s, ".") Then ' ASCII float w/decimal
               f = Val(s)
               GetSetValue = f
            Else ' scaled integer
               GetSetValue = CSngX(s)
            End If

         Case VariantType.Double ' double
            If InStr(s, ".") Then ' ASCII float w/decimal
               d = Val(s)
               GetSetValue = d
            Else ' scaled integer
               GetSetValue = CDblx(s)
            End If

         Case VariantType.Integer ' long
            GetSetValue = CLngX(s)

         Case VariantType.Date ' date
            GetSetValue = CDate(s)

         Case VariantType.Boolean ' logical
            If s = "0" Then
               GetSetValue = False
            Else
               GetSetValue = True
            End If

         Case VariantType.Array
            If Len(s) = 0 Then Exit Function
            va = ATokenC(s, ",", mxitm)
            GetSetValue = va
            If mxitm = 1S Then GetSetValue = New Object() {s}

         Case Else
            GetSetValue = s

      End Select

   End Function

   Public Function SectExist() As Boolean
      Dim s As String

      s = GetSections()
      If Len(s) = 0 Then
         SectExist = False
         Exit Function
      End If
      ' A leading null gives the first name the same delimiters as the rest. Matching "\0NAME\0"
      ' finds whole names only, ignoring case, so "AXES" does not match "AXES2".
      s = Chr(0) & UCase(s)
      If InStr(s, Chr(0) & UCase(m_CurSectionName) & Chr(0)) Then
         SectExist = True
      Else
         SectExist = False
      End If

   End Function

   ''' <summary>
   ''' Everything from the first ";" is cut and the rest trimmed: "  [Fonts] ; note" gives
   ''' "[Fonts]".
   ''' </summary>
   Private Function StripComment(ByVal StrIn As String) As String
      Dim ofs As Short

      'returns the part of the string before any comment char.
      'also trims trailing and leading whitespaces.
      'it does not address comments in quoted parts of the string.
      ofs = InStr(StrIn, ";")
      If ofs = 1S Then
         StripComment = ""
         Exit Function
      End If

      If ofs > 1S Then StrIn = Left(StrIn, ofs - 1S)
      StripComment = Trim(StrIn)
   End Function

   Public Sub WinClearEntry(ByRef sEntryName As String)

      ' clears/empties the entry; setting to default behavior
      ' NOTE: if a default value is specified in code,
      '       using a command line parm will not take effect in the IDE.
      '       To fix, edit the WIN.INI file and set the entry equal to <empty>

      If Not m_WinInitFlag Then WinIniNotReg() : Exit Sub

      Call WriteProfileString(m_CurWinSection, sEntryName, "")
      Call WinIniChanged()

   End Sub

   Public Sub WinDeleteEntry(ByRef sEntryName As String)
      ' removes sEntryName from the current section;
      If Not m_WinInitFlag Then WinIniNotReg() : Exit Sub
      ' With no folder in the name the API uses the WIN.INI in the Windows directory.
      Call WritePrivateProfileStringDelEntry(m_CurWinSection, sEntryName, 0, "WIN.INI")
      Call WinIniChanged()

   End Sub

   Public Sub WinDeleteSection()
      ' removes current section
      If Not m_WinInitFlag Then WinIniNotReg() : Exit Sub
      Call WritePrivateProfileStringDelSect(m_CurWinSection, 0, 0, "WIN.INI")
      m_CurWinSection = ""
      m_WinInitFlag = 0
      Call WinIniChanged()
   End Sub

   Public Function WinGetSectEntries() As String
      Dim rc As Short
      Dim s As String

      If Not m_WinInitFlag Then WinIniNotReg() : Exit Function

      s = Space(8192)

      rc = GetProfileString(m_CurWinSection, Nothing, "", s, Len(s))

      WinGetSectEntries = VB.Left(s, rc + 1)

   End Function

   ''' <summary>
   ''' Reads the file text directly. A line counts as a section only if it starts with "[" and its
   ''' first "]" is its last character.
   ''' </summary>
   Function WinGetSections() As String
      ' similar to GetSections; returns a null delimited string,
      ' ending with a double null.
      Dim sBuf As String
      Dim sPath As String
      Dim nBytes As Short
      Dim fNum As Short
      Dim s As String
      Dim rc As Short
      Dim ofs As Short
      Dim sAll As String

      ' need to find win.ini path
      sBuf = New String(Chr(0), 255)
      ' nBytes is the path length without the terminator.
      nBytes = GetWindowsDirectory(sBuf, 255)
      sPath = VB.Left(sBuf, nBytes) & "\Win.Ini"
      fNum = FreeFile()
      FileOpen(fNum, sPath, OpenMode.Input)

      Do Until EOF(fNum)
         sBuf = LineInput(fNum)
         sBuf = StripComment(sBuf)

         If InStr(sBuf, "[") = 1 And InStr(sBuf, "]") = Len(sBuf) Then

            sAll &= Mid(sBuf, 2, Len(sBuf) - 2) & Chr(0)

         End If

      Loop

      FileClose(fNum)

      If Len(sAll) Then
         ' Same layout as GetSections: names each followed by a null, then one more null. No
         ' sections gives two nulls, so Asc in the Ex functions never sees an empty string.
         Return sAll & Chr(0)
      End If

      Return New String(Chr(0), 2)
   End Function

   Function WinGetSectionsEx(ByRef sTable() As String) As Short
      ' same as GetSectionsEx, except it derives section names
      ' from WinGetSections.
      Dim sAllNames As String
      Dim nCount As Short
      Dim nNull As Short
      Dim ix As Short

      sAllNames = WinGetSections()
      If Len(sAllNames) = 0 Then
         WinGetSectionsEx = 0
         Exit Function
      End If

      ix = 0

      Do While Asc(sAllNames) <> 0
         ReDim Preserve sTable(ix)
         nNull = InStr(sAllNames, vbNullChar)
         sTable(ix) = Left(sAllNames, nNull - 1)
         sAllNames = Mid(sAllNames, nNull + 1)
         ix = ix + 1S
         If (sAllNames = Chr(0)) Or (Len(sAllNames) = 0) Then Exit Do
      Loop

      WinGetSectionsEx = ix

   End Function


   Public Function WinGetString(ByRef sEntryName As String, ByVal sDefaultValue As String) As String
      ' similar to GetString, except for WIN.INI
      Dim nRtnSize As Short
      Dim s As String

      If Not m_WinInitFlag Then WinIniNotReg() : Exit Function
      s = Space(255)
      nRtnSize = GetProfileString(m_CurWinSection, sEntryName, sDefaultValue, s, Len(s))
      If nRtnSize Then
         WinGetString = Left(s, nRtnSize)
      End If

   End Function

   Private Sub WinIniChanged()
      ' notifies other running apps that win.ini changed
      Dim rc As Integer
      ' The section name goes with the message so that windows can limit what they reload.
      ' SendMessage returns only after every top-level window has handled it.
      rc = SendMessageString(HWND_BROADCAST, WM_WININICHANGE, 0, m_CurWinSection)

   End Sub

   Public Sub WinIniFlushCache()
      ' clears win.ini cache

      Call WriteProfileString(Nothing, Nothing, Nothing)

   End Sub

   Private Sub WinIniNotReg()
      MsgBox("[Section] Not Registered in Win.Ini!", MsgBoxStyle.Critical, "IniFile Logic Error")
   End Sub

   Public Sub WinIniRegister(ByRef sSectionName As String)
      ' Registers a WIN.INI section
      m_CurWinSection = Trim(sSectionName)
      m_WinInitFlag = -1
   End Sub

   Public Function WinPutString(ByRef sEntryName As String, ByVal sValue As String) As Short
      ' replaces PutProfileString of ini

      If Not m_WinInitFlag Then WinIniNotReg() : Exit Function
      WinPutString = WriteProfileString(m_CurWinSection, sEntryName, sValue)
      Call WinIniChanged()

   End Function


   ''' <summary>
   ''' True and False assigned to a Short become -1 and 0.
   ''' </summary>
   Public Function WinSectExist() As Short
      ' returns -1 if the current window.ini section exists,
      ' otherwise FALSE (0)
      ' uses m_CurWinSection instance var
      Dim s As String

      s = WinGetSections()
      If Len(s) = 0 Then
         WinSectExist = False
         Exit Function
      End If

      s = Chr(0) & UCase(s)
      If InStr(s, Chr(0) & UCase(m_CurWinSection) & Chr(0)) Then
         WinSectExist = True
      Else
         WinSectExist = False
      End If

   End Function

   ''' <summary>
   ''' Returns the names each followed by a null, for example "A\0B\0". A file with no sections, or
   ''' none found, gives two nulls instead of an empty string. Names past 8192 characters are lost.
   ''' </summary>
   Public Function GetSections() As String
      Dim rc As Integer
      Dim s As String
      Dim lpszKey As Integer
      Dim lpszDefault As String

      s = New String(Chr(0), 8192)
      rc = GetPrivateProfileStringSections(0, 0, "", s, Len(s), m_CurIniFileName)

      If rc > 0 Then
         Return Left(s, rc)
      End If

      Return New String(Chr(0), 2)

   End Function


   Private Sub Class_Initialize_Renamed()
      ' &H2000 is 8192, the same as BUFF_SIZE.
      m_BufferSize = (&H2000S)
   End Sub

   Public Sub New()
      MyBase.New()
      Class_Initialize_Renamed()
   End Sub



   ''' <summary>
   ''' Ignores the registered file, section and flags; everything comes from the arguments, so no
   ''' registration warning is ever shown.
   ''' </summary>
   Public Function GetQuickString(ByRef sCurIniFileName As String, ByRef sCurSectionName As String, ByRef sEntryName As String, ByVal sDefaultValue As String) As String
      ' --------------------------------------------------------------------------------
      ' Module     : cIni Class API wrapper *without* Class Dependency
      '            : By passing in the IniFileName and SectionName at call time,
      '            : you skip class initialization at the cost of not being able
      '            : to support the instancing property (a performance loss)
      '            : and of constant object DEFAULT values (causes runtime errors
      '            : in the forms loading each cClass object).
      '            : So use this only when class instancing is not neccessary ...
      ' Created    : 10/18/96
      ' --------------------------------------------------------------------------------
      Dim rc As Short
      Dim sTheData As String
      Dim sBuff As String
      Dim Buff As System.Text.StringBuilder

      Buff = New System.Text.StringBuilder(255)
      rc = GetPrivateProfileString(sCurSectionName, sEntryName, sDefaultValue, Buff, Buff.Capacity, sCurIniFileName)
      sTheData = Buff.ToString
      ' strip off null-termination to just return one item
      If rc Then
         GetQuickString = Left(sTheData, rc)
      Else
         GetQuickString = "" ' up to .ini programmer!  (caller)
      End If
   End Function

   Public Function PutQuickString(ByRef sCurIniFileName As String, ByRef sCurSectionName As String, ByRef sEntryName As String, ByVal sValue As String) As Boolean
      ' --------------------------------------------------------------------------------
      ' Module     : cIni Class API wrapper *without* Class Dependency
      '            : By passing in the IniFileName and SectionName at call time,
      '            : you skip class initialization at the cost of not being able
      '            : to support the instancing property (a performance loss)
      '            : and of constant object DEFAULT values (causes runtime errors
      '            : in the forms loading each cClass object).
      '            : So use this only when class instancing is not neccessary ...
      ' Created    : 10/18/96
      ' --------------------------------------------------------------------------------
      Dim rc As Integer
      rc = WritePrivateProfileString(sCurSectionName, sEntryName, sValue, sCurIniFileName)
      PutQuickString = rc

   End Function

   Public Function PutQuickSection(ByRef sCurIniFileName As String, ByRef sCurSectionName As String, ByRef sEntries As String) As Boolean
      ' --------------------------------------------------------------------------------
      ' Module     : cIni Class API wrapper *without* Class Dependency
      '            : By passing in the IniFileName and SectionName at call time,
      '            : you skip class initialization at the cost of not being able
      '            : to support the instancing property (a performance loss)
      '            : and of constant object DEFAULT values (causes runtime errors
      '            : in the forms loading each cClass object).
      '            : So use this only when class instancing is not neccessary ...
      ' Created    : 10/18/96
      ' --------------------------------------------------------------------------------
      Dim rc As Integer
      ' sEntries holds "key=value" items separated by nulls. The API replaces the section's whole
      ' content with them and creates the section if it is missing.
      rc = WritePrivateProfileSection(sCurSectionName, sEntries, sCurIniFileName)
      If rc Then
         PutQuickSection = True
      Else
         PutQuickSection = False
      End If

   End Function

   ''' <summary>
   ''' Rows lie along the second dimension; iPos picks the first index to compare. Returns -1 when
   ''' nothing matches.
   ''' </summary>
   Private Function AScan2(ByRef aArray As Object, ByRef var As Object, ByRef iPos As Short, Optional ByRef iStart As Short = 0S, Optional ByRef fTextCompare As Boolean = True) As Integer
      '/*
      ' * AScan2(aArray,var, iPos, iStart, fTextCompare)
      ' *
      ' * Searches an aranged array and returns the horizontal array row
      ' * if it finds the passed variable within a Two Dimensional Array
      ' *
      ' * INPUT :
      ' *   aArray         - Two Dimensional Array Variable
      ' *   var            - variable in which to search
      ' *   iPos           - array index of the array to search within
      ' *   iStart         - optional array starting point for the search (default = 0)
      ' *   fTextCompare   - optional TRUE = text compare (case does not matter); FALSE = binary compare
      ' *                    default = true for a VariantType.String variable
      ' *
      ' * OUTPUT:
      ' *   Function Result is found row.  Returns -1 if input var not found
      ' *
      ' */
      Dim i As Integer

      AScan2 = -1

      For i = iStart To UBound(aArray, 2)
         ' Text comparison applies only to string values; other types use "=".
         If fTextCompare And VarType(var) = VariantType.String Then
            If StrComp(aArray(iPos, i), var, vbTextCompare) = 0 Then
               AScan2 = i
               Exit For
            End If
         Else
            If aArray(iPos, i) = var Then
               AScan2 = i
               Exit For
            End If
         End If
      Next
   End Function

   ''' <summary>
   ''' occurs is 1-based: ("a,b,c", 2, ",") gives "b". A source with no delimiter gives "" even for
   ''' occurs 1, and an index past the last item gives "" through the Catch.
   ''' </summary>
   Private Function TokenC(ByVal src As String, ByVal occurs As Short, ByVal delim As String) As String
      '/*
      ' * Tokenize a string of a known degree of occurence.
      ' *
      ' * TokenC(src,occurs,delimiter)
      ' *
      ' * src = data source to be evaluated
      ' * occurs = integer number indicating the occurence desired
      ' * delim = string token delimiter
      ' *
      ' * Results : Token "Occurence" as string indicated or null if error or no match is found.
      ' *           Not case sensitive
      ' *
      ' */

      Dim Buffer() As String

      Try
         If src.IndexOf(delim) < 0 Then
            Return String.Empty
         Else
            If occurs < 1 Then
               Return String.Empty
            End If
         End If

         Buffer = Split(src, delim)

         If occurs > src.Length Then
            Return String.Empty
         End If

         TokenC = Buffer(occurs - 1)

      Catch e As Exception
         TokenC = String.Empty
      End Try

   End Function

   Private Function ATokenC(ByVal src As String, ByVal delim As String, ByRef maxItems As Integer) As String()
      '/*
      ' * Tokenize all items and return an array with them.
      ' * Speed enhacement by using Split method.
      ' */

      ATokenC = Split(src, delim)
      ' An empty source still gives one empty item, so maxItems is never 0.
      maxItems = ATokenC.Length

   End Function

   ''' <summary>
   ''' Only the first character of delim is used. Copies at most presults.Length items into the
   ''' caller's array and returns the highest index filled: 5 items into a 3-slot array fill 3 and
   ''' return 2.
   ''' </summary>
   Private Function ATokenRefC(ByVal src As String, ByVal delim As String, ByVal presults() As String) As Short
      '/*
      ' * Tokenize all items and return an array with them.
      ' * AtokenRefC modified to allow function caller to control sizing of
      ' *            of receiving array by reference.
      ' * Speed enhacement by using Split method.
      ' */
      Dim ix As Integer

      Dim Buffer() As String ' variant variant

      Buffer = src.Split(CChar(delim))

      For ix = 0 To Buffer.Length - 1S
         If ix <= presults.Length - 1S Then
            presults(ix) = Buffer(ix)
         Else
            ATokenRefC = presults.Length - 1S
            Exit Function
         End If
      Next

      ATokenRefC = Buffer.Length - 1S

   End Function

   ''' <summary>
   ''' A failed conversion jumps to the handler, which resumes past it with r still 0, so invalid
   ''' input gives 0.0. The conversion from text follows the current culture.
   ''' </summary>
   Private Function CDblx(ByRef var1 As Object) As Double
      '/*
      ' * CDblx(var1)
      ' *
      ' * Returns variable as a double precision floating point
      ' * or zero (0.0#) if the conversion is invalid. Windows Version.
      ' *
      ' * INPUT  : var1 - variant variable to convert
      ' * OUTPUT : returns d.p. float or 0
      ' *
      ' */

      On Error GoTo CdblError
      Dim r As Double

      r = var1
      CDblx = r
      Exit Function
CdblError:
      Resume Next
   End Function

   ''' <summary>
   ''' Like CDblx: invalid or out-of-range input gives 0.
   ''' </summary>
   Private Function CLngX(ByRef var1 As Object) As Integer
      '/*
      ' * CLngX(var1)
      ' *
      ' * Returns variable as a long integer
      ' * or zero (0&) if the conversion is invalid. Windows Version
      ' *
      ' * INPUT  : var1 - variant variable to convert
      ' * OUTPUT : returns long or 0&
      ' *
      ' */

      On Error GoTo CLngxer
      Dim r As Integer

      r = var1
      CLngX = r
      Exit Function
CLngxer:
      Resume Next
   End Function

   ''' <summary>
   ''' Like CDblx: invalid input gives 0.
   ''' </summary>
   Private Function CSngX(ByRef var1 As Object) As Single
      '/*
      ' * CSngX(var1)
      ' *
      ' * Returns variable as a single precision floating point
      ' * or zero (0.0!) if the conversion is invalid. Windows Version
      ' *
      ' * INPUT  : var1 - variant variable to convert
      ' * OUTPUT : returns single or 0.0!
      ' *
      ' */

      On Error GoTo CsnglError
      Dim r As Single

      r = var1
      CSngX = r
      Exit Function
CsnglError:
      Resume Next
   End Function

   ''' <summary>
   ''' Like CDblx: invalid input, or a value outside the Short range, gives 0.
   ''' </summary>
   Private Function CIntX(ByRef var1 As Object) As Short
      '/*
      ' * CIntX(var1)
      ' *
      ' * Returns variable as an integer
      ' * or zero (0%) if the conversion is invalid.
      ' *
      ' * INPUT  : var1 - variant variable to convert
      ' * OUTPUT : returns short or 0%
      ' *
      ' */

      On Error GoTo CIntxer
      Dim r As Short

      r = var1
      CIntX = r
      Exit Function
CIntxer:
      Resume Next
   End Function
End Class
