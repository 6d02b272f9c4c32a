Imports VB6 = Microsoft.VisualBasic.Compatibility.VB6

Module modKey1

   Private Const c_CompanyName As String = "Weldelia Software"

   Public g_Win64_Program As Boolean = ((System.Environment.GetEnvironmentVariable("PROCESSOR_ARCHITECTURE") = "AMD64")) ' program is running in win64

   Public g_Win64_Machine As Boolean = ((System.Environment.GetEnvironmentVariable("PROCESSOR_ARCHITECTURE", EnvironmentVariableTarget.Machine) = "AMD64")) ' machine is win64

   Private Function sCreate(ByRef aa As Integer) As String
      'Createing a unique serial number for a client based on its reference number
      Dim sNr1 As String
      Dim sNr2 As String
      Dim sNr3 As String
      Dim sBehov As String
      Dim s4 As Short
      Dim S As String
      If aa = 0 Or aa > 32000 Then Exit Function
      s4 = 4
      S = Hex(Math.Abs(31678 - aa + (aa Mod 9) * (aa Mod 2)) + Math.Pow(aa, (aa Mod 2)))
      sNr1 = LeftDigit(s4, S)
      s4 = 4
      S = Hex(Math.Abs(aa + 15978 - (aa Mod 9) * 10) - Math.Pow(aa, (aa Mod 2)))
      sNr2 = fReverseStr(LeftDigit(s4, S))
      s4 = 4
      S = Hex(61999 - aa)
      'aa is used to create the 3th and 4th number of the serial code
      sNr3 = fReverseStr(LeftDigit(s4, S))
      'based on aa a control number is made
      sBehov = DigitSum(sNr1) & Mid(sNr3, 4, 1) & DigitSum(sNr3) & Mid(sNr1, 2, 1)
      'secret number
      sCreate = sNr1 & "-" & sNr2 & "-" & sNr3 & "-" & sBehov
   End Function

   Private Function DigitSumX(ByRef S As String) As Integer
      Dim sA As String
      Dim l As Short
      Dim sTmp As String
      Dim n As Integer
      DigitSumX = -1
      sA = Trim(S)
      If Len(sA) = 0 Then Exit Function
      If Len(sA) = 1 Then
         DigitSumX = Val(sA)
         Exit Function
      End If
      Do While Len(sA) > 1
         n = 0
         'it adds its digit numbers togheter
         For l = 1 To Len(sA)
            sTmp = Mid(sA, l, 1)
            If Val(sTmp) = 0 And Len(Trim(sTmp)) <> 0 Then ' it converts the ASC character into numeric value
               n = n + l * Asc(sTmp) Mod 255
            Else
               n = n + l * Val(sTmp) Mod 255
            End If
         Next l
         sA = Format(n)
      Loop
      DigitSumX = Val(sA)
   End Function

   Private Function Digit(ByRef iDig As Short, ByRef s1 As String) As String
      'if s1 is longer than iDig, s1 is truncated to the rightmost iDig characters
      'if s1 is shorher, zero is added to the right side of the string
      Dim sTmp As String
      sTmp = s1
      If Len(sTmp) > iDig Then
         sTmp = Right(sTmp, iDig)
      ElseIf Len(sTmp) < iDig Then
         sTmp = sTmp & New String("0", iDig - Len(sTmp))
      End If
      Digit = sTmp
   End Function

   Private Function LeftDigit(ByRef iDig As Short, ByRef s1 As String) As String
      'if s1 is longer than iDig, s1 is truncated to the leftmost iDig characters
      'if s1 is shorher, zero is added to the left side of the string
      Dim sTmp As String
      sTmp = s1
      If Len(sTmp) < iDig Then
         sTmp = New String("0", iDig - Len(sTmp)) & sTmp
      ElseIf Len(sTmp) > iDig Then
         sTmp = Mid(s1, 1, iDig)
      End If
      LeftDigit = sTmp

   End Function

   Private Function DigitSum(ByRef S As String) As Integer
      Dim sA As String
      Dim l As Short
      Dim sTmp As String
      Dim n As Integer
      DigitSum = -1
      sA = Trim(S)
      If Len(sA) = 0 Then Exit Function
      If Len(sA) = 1 Then
         DigitSum = Val(sA)
         Exit Function
      End If
      Do While Len(sA) > 1
         n = 0
         'it adds its digit numbers togheter
         For l = 1 To Len(sA)
            sTmp = Mid(sA, l, 1)
            If Val(sTmp) = 0 And Len(Trim(sTmp)) <> 0 Then ' it converts the ASC character into numeric value
               n = n + Asc(sTmp)
            Else
               n = n + Val(sTmp)
            End If
         Next l
         sA = Format(n)
      Loop
      DigitSum = Val(sA)
   End Function

   Private Function FnrHex(ByRef int1 As Integer) As Single
      If int1 < 0 Then
         Return (65536 + int1)
      Else
         Return (int1)
      End If
   End Function
   Private Function fReverseStr(ByRef sTmp As String) As String
      ' returns its reversed (mirror image) string
      Dim J As Short
      Dim sTmp1 As String
      For J = (Len(sTmp)) To 1 Step -1
         sTmp1 = sTmp1 & Mid(sTmp, J, 1)
      Next J
      fReverseStr = sTmp1
   End Function

   Private Function GetSNNumbers(ByRef sSN As String, ByRef n1 As Integer, ByRef n2 As Integer) As Boolean
      'Get the unique integer numbers from a serial number
      Dim sCU As String
      Dim D1 As Integer
      Dim D2 As Integer
      Dim D3 As Integer
      Dim D4 As Integer
      Dim iSum As Integer
      Dim iSeed As Integer
      iSeed = g_SN_Seed_No
      sCU = UCase(c_CompanyName)
      Replacement(sCU, " ", "") 'delete spaces
      Replacement(sCU, "-", "")
      Replacement(sCU, ".", "")
      Replacement(sCU, ",", "")
      Replacement(sCU, "_", "")
      sCU = Trim(sCU) ' only upper case names, numbers, + - _ . and spaces are allowed in the company name
      If sCU = "" Then Exit Function
      iSum = DigitSumX(sCU) * DigitSum(sCU) + DigitSum(sSN) / 2
      D4 = FnrHex(Val("&H" & fReverseStr(Mid(sSN, 1, 4))))
      D3 = FnrHex(Val("&H" & fReverseStr(Mid(sSN, 6, 4))))
      D2 = FnrHex(Val("&H" & fReverseStr(Mid(sSN, 11, 4))))
      D1 = FnrHex(Val("&H" & fReverseStr(Mid(sSN, 16, 4))))
      n1 = (D4 Mod 256) + (D3 Mod 128) + (D2 Mod 64) + (D1 Mod 32)
      n1 = n1 + (D4 Mod 3) * (D3 Mod 4) + (D2 Mod 5) * (D1 Mod 6)
      n1 = D4 + Math.Sqrt(n1) * 12 + 45 + Math.Pow(iSum Mod 500, 2) - iSum - iSeed
      n2 = (D1 Mod 256) + (D2 Mod 128) + (D3 Mod 64) + (D4 Mod 32)
      n2 = n2 + (D1 Mod 3) * (D2 Mod 4) + (D3 Mod 5) * (D4 Mod 9)
      n2 = D3 + Math.Sqrt(n1) * 21 + 54 + Math.Pow(iSum Mod 600, 2) - iSum + iSeed
      n1 = 2 * Val(fReverseStr(Format(n1))) / 3 + iSeed ' value between 0 - 32768 for password generation
      n2 = 4 * Val(fReverseStr(Format(n2))) / 5 + iSeed
      If Len(Format(n2)) > 4 Then
      Else
         n2 = -(n2 + D4)
      End If
      If Len(Format(n1)) > 4 Then
      Else
         n1 = -(n1 + D3)
      End If
      GetSNNumbers = True
   End Function


   Function IsValidSN(sSN As String) As Boolean
      'checking the validity of a serial number
      Dim p1 As String
      Dim p2 As String
      Dim b1 As Integer
      Dim a1 As Integer
      Dim Nr2 As Integer
      Dim Nr3 As Integer
      If Len(sSN) <> 29 Then Exit Function ' not a valid serial number
      If Mid(sSN, 5, 1) <> "-" Then Exit Function
      If Mid(sSN, Len(sSN) - 4, 1) <> "-" Then Exit Function
      p1 = Strings.Left(sSN, 4)
      p2 = Strings.Right(sSN, 4)
      'delete the two ends (incl the dashes)
      sSN = Mid(sSN, 6, 19)
      Nr3 = 64000 - FnrHex(Val("&H" & fReverseStr(Mid(sSN, 11, 4)))) ' this number is to control its reversibility also
      'check the dashes
      If Mid(sSN, 5, 1) <> "-" Then Exit Function
      If Mid(sSN, 10, 1) <> "-" Then Exit Function
      If Mid(sSN, 15, 1) <> "-" Then Exit Function
      'check the secret numbers
      If Mid(sSN, 2, 1) <> Mid(sSN, 19, 1) Then Exit Function
      If Mid(sSN, 14, 1) <> Mid(sSN, 17, 1) Then Exit Function
      If Mid(sSN, 16, 1) <> DigitSum(Mid(sSN, 1, 4)) Then Exit Function
      If Mid(sSN, 18, 1) <> DigitSum(Mid(sSN, 11, 4)) Then Exit Function
      Nr2 = 64000 - FnrHex(Val("&H" & fReverseStr(Mid(sSN, 11, 4))))
      ' if the string is shorter than 4 digits, it is converted to a 4 digit string by adding 0 to its left side
      ' to this string it adds a hex number to check its reversibility
      If Mid(sSN, 1, 4) <> LeftDigit(4, Hex(Math.Abs(32000 - Nr2 + (Nr2 Mod 9) * (Nr2 Mod 2)) + Math.Pow(Nr2, (Nr2 Mod 2)))) Then Exit Function
      If Mid(sSN, 6, 4) <> fReverseStr(LeftDigit(4, Hex(Math.Abs(Nr2 + 16000 - (Nr2 Mod 9) * 10) - Math.Pow(Nr2, (Nr2 Mod 2))))) Then Exit Function
      If Not GetSNNumbers(sSN, a1, b1) Then Exit Function
      If p1 <> LeftDigit(4, Hex(Math.Abs(a1 + Nr3))) Or p2 <> LeftDigit(4, Hex(Math.Abs(b1 + Nr3))) Then Exit Function
      Return True
   End Function

   Public Function AddOnMD5(ByRef S As String) As String
      'calculating the MD5 code for a string
      Dim sA As String
      Dim sB As String
      Dim oMD5 As New clsMD5
      sA = oMD5.CalculateMD5(S)
      sB = sA & "SALT_PLACEHOLDER"
      sA = oMD5.CalculateMD5(sB)
      AddOnMD5 = sA
      oMD5 = Nothing
   End Function

   Private Function myFitemThesi1(ByRef sPath As String, ByRef sLockDate As String) As Integer
      '/////////////////////////////////////////////////
      'It returns the position of the register date of the program, the date itself in sLockDate
      'If there is no such a date found, it is 0

      Dim sEnd As String
      Dim sTheFile As String
      Dim n As Integer
      Dim nTheFile As Integer

      sEnd = "@@@@"
      sTheFile = New String(Chr(0), 5000)
      nTheFile = FreeFile()
      FileOpen(nTheFile, sPath, OpenMode.Binary, OpenAccess.Read, OpenShare.Shared)
      FileGet(nTheFile, sTheFile, 1)
      FileClose(nTheFile)

      n = InStr(sTheFile, sEnd)
      If n > 0 Then
         myFitemThesi1 = n + 4
         sLockDate = Mid(sTheFile, n + 4, 8)
      End If

   End Function


   Private Function pDecryptDate(ByRef sDate As String) As String
      'the string sDate is encrypted as
      ' the code of the letter is replaced by a number
      ' and this number is added to 48 - 65
      Dim s As Short
      Dim s0 As Short
      Dim sA As String
      Dim i As Short
      Dim n As Short
      If sDate = "" Then Exit Function
      s = Asc("A")
      s0 = Asc("0")
      For i = 1 To 8
         n = Asc(Mid(sDate, i, 1))
         sA = sA & Chr(s0 + n - s)
      Next
      sDate = Val(sA) - 13912215
      pDecryptDate = sDate
   End Function

   Public Function GenerateRandomID() As String
      'generate a random string
      Dim sBehov As String
      Dim xRnd As New Random()
      Dim sbRandomString As New System.Text.StringBuilder()
      Const sValidCharacters As String = "ABCDEFGHIJKLMNOPQRSTUVWXYZ0123456789"
      For x As Integer = 1 To 8
         Dim i_pos As Integer = xRnd.[Next](0, 35)
         sbRandomString.Append(sValidCharacters.Substring(i_pos, 1))
      Next
      sBehov = sbRandomString.ToString()
      Return sBehov
   End Function

   Public Function NotDEMOMode() As Boolean

      On Error Resume Next 'if error continue with the next instruction
      Dim sSN As String
      Dim sNr3 As String
      Dim n1 As Integer
      Dim n2 As Integer


      Dim oFile As New cIni

      Dim sA As String

      'The serial number saved in the local machine
      sA = g_ValidationFile
      'Requesting the Serial Number from the registration file
      sSN = GetSerialNumber(sA)
      sNr3 = ""

      oFile.IniRegister(g_sIniFilePath, "", 0)
      oFile.SetSection("Main")

      sNr3 = oFile.GetString("SerialNumber", "")
      g_MachineID = oFile.GetString("ID", "")

      If g_MachineID = "" Then
         g_MachineID = GenerateRandomID()
         g_U = Global.EdgeGrinding.modKey.SHA512String(Global.EdgeGrinding.modKey.GetPCInfoKey() & g_MachineID)
         oFile.PutString("ID", g_MachineID)
      End If

      If sNr3 = "DEMO" Then sNr3 = "" 'it is not allowed to save DEMO as serial number to the registry file

      'changing the multiuseful registration file to the one bound to the computer
      If sNr3 <> "" Then oFile.PutString("SerialNumber", "")

      sA = oFile.GetString("OffLine", "0")
      If sA = "1" Then
         g_OffLineKey = True
      Else
         g_OffLineKey = False
      End If
      oFile.IniFlushCache()

      If sSN = "" Then sSN = sNr3 'taking over the serial number from the registry file
      If sSN <> "" Then
         If IsValidSN(sSN) Then ' the serial number is structurally OK
            If GetSNNumbers(Mid(sSN, 6, 19), n1, n2) Then
               g_SerialNumber = sSN
               Return True
            End If
         End If
      End If

      Return False

   End Function


End Module
