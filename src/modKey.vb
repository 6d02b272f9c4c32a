' Implements serial-number licensing by binding a serial to this machine and this install. A
' hardware fingerprint is hashed into g_U, and the serial is posted to an activation service with
' a SHA-512 hash that combines the serial, product, fingerprint and secret. The reply's msg hash
' is checked against a locally computed expected value. On success a binary validation file stores
' the reversed serial and a hash over those values plus the installed executable, and
' CheckValidationFile or CheckRegValidationString later recompute it to confirm the install.
' InitProgramID must run first, because every hash reads its globals. Success and failure travel
' as randomized Short values whose bit of value 4 carries the truth, made by BooleanToInteger and
' read by IntegerToBoolean.
Imports System.IO
Imports System.Security.Cryptography
Imports Microsoft.Win32

Module modKey


Public g_RegAppName As String
Public g_SN_Seed_No As Long
Public g_AssemblyName As String
Public g_ProductName As String
Public g_Manufacturer As String
Public g_U As String
Public g_Secret As String
Public g_MachineID As String
Public g_Offline_Activation_Enable As Boolean
Public g_OffLineKey As Boolean
Public g_SerialNumber As String
Public g_StudentEdition As Boolean
Public g_DemoMode As Boolean
Public g_AppDataPath As String
Public g_ValidationFile As String
Public g_sIniFilePath As String
Public g_sfileXMLPath As String




''' <summary>
''' Raises Completed, whose handler below appends transport errors and timeouts to sActivationError,
''' so OnlineActivation sees them after HTTPPost returns.
''' </summary>
Private WithEvents oHTTPPost As New cHTTPPost()

''' <summary>
''' Module-level error accumulator shared by OnlineActivation and the Completed handler; each
''' activation call resets it to Nothing before building new text.
''' </summary>
Dim sActivationError As String


''' <summary>
''' The sProg argument is ignored; the result is just the global demo flag.
''' </summary>
Public Function GetDemoMode(ByVal sProg As String) As Boolean
    On Error Resume Next
    GetDemoMode = g_DemoMode
End Function


''' <summary>
''' Fills the identity globals that every hash in this module reads. g_U is the SHA-512 of the
''' hardware fingerprint, so it changes if the reported board, processor or BIOS values change. With
''' g_RegAppName empty, CreateValidationString hashes only g_AssemblyName.
''' </summary>
Public Sub InitProgramID()
    g_RegAppName = ""
    g_SN_Seed_No = 13
    g_AssemblyName = "EdgeGrinding.exe"
    g_U = SHA512String(GetPCInfoKey())
    g_ProductName = "EdgeGrinding v.1"
    g_Manufacturer = "Weldelia-Software"
    g_Secret = "<LICENSE_SECRET>"
    g_Offline_Activation_Enable = False

End Sub

''' <summary>
''' Builds the same form-encoded body that OnlineActivation posts, without sending it. A Nothing
''' serial yields "", and the REQUEST or UNINSTALL prefix makes activation and deactivation hashes
''' differ for the same serial.
''' </summary>
Public Function ActivationKeyString(ByVal sSerialNumber As String, _
    ByVal bDeActivate As Boolean) As String
    Dim sKey As String
    Dim sTmpPost As String
    Dim sHash As String

    sActivationError = Nothing
    If sSerialNumber = Nothing Then Return ""
    If bDeActivate = False Then
        sKey = "REQUEST" + sSerialNumber + g_ProductName + g_U + g_Secret  ' REQUEST
    Else
        sKey = "UNINSTALL" + sSerialNumber + g_ProductName + g_U + g_Secret  ' UNINSTALL
    End If
    sHash = SHA512String(sKey)
    ' Each value is escaped with Uri.EscapeDataString, so characters such as &, = or + inside a
    ' serial cannot split or corrupt the form fields.
    sTmpPost = "sn=" + Uri.EscapeDataString(sSerialNumber) + "&app=" + Uri.EscapeDataString(g_ProductName) + _
        "&u=" + Uri.EscapeDataString(g_U) + "&hash=" + Uri.EscapeDataString(sHash)
    ActivationKeyString = sTmpPost

End Function

''' <summary>
''' Returns the hash the service is expected to send back in msg, prefixed VALID or
''' VALID_DEACTIVATE. OnlineActivation computes the VALID form itself.
''' </summary>
Public Function ActivationKeyStringAns(ByVal sSerialNumber As String, _
    ByVal bDeActivate As Boolean) As String
    Dim sKey As String
    Dim sHash As String


    If bDeActivate = False Then
        sKey = "VALID" + sSerialNumber + g_ProductName + g_U + g_Secret
    Else
        sKey = "VALID_DEACTIVATE" + sSerialNumber + g_ProductName + g_U + g_Secret
    End If
    sHash = SHA512String(sKey)
    ActivationKeyStringAns = sHash

End Function


''' <summary>
''' Posts the request, then pulls status and msg out of the reply by plain string search rather than
''' a JSON parser. The return value is an encoded boolean, and the accumulated error text comes back
''' trimmed through sRetError.
''' </summary>
Public Function OnlineActivation(ByVal sSerialNumber As String, _
    ByVal bDeActivate As Boolean, ByRef sRetError As String) As Short
    Dim vbErr, vbEvent As Object
    Dim ipos1, ipos2 As Integer
    Dim sStatus As String
    Dim sMessage As String
    Dim sHash As String
    Dim sTmpHash As String
    Dim sKey As String
    Dim sTmpPost As String
    Dim sReturn As String

    sActivationError = Nothing

    If sSerialNumber = Nothing Then

        OnlineActivation = CShort(BooleanToInteger(False))
        sActivationError = sActivationError + "No SN "
        GoTo mexit
    End If

    ' The endpoint and the hash prefix are chosen together, so each URL receives the matching
    ' REQUEST or UNINSTALL hash.
    If bDeActivate = False Then
        oHTTPPost.Url = "https://registry.gardosnetwork.example/licenses/activate" ' aktywacja sn 
        sKey = "REQUEST" + sSerialNumber + g_ProductName + g_U + g_Secret  ' REQUEST
    Else
        oHTTPPost.Url = "https://registry.gardosnetwork.example/licenses/deactivate" ' deaktywacja sn
        sKey = "UNINSTALL" + sSerialNumber + g_ProductName + g_U + g_Secret  ' UNINSTALL
    End If
    sTmpHash = SHA512String(sKey)
    sTmpPost = "sn=" + Uri.EscapeDataString(sSerialNumber) + "&app=" + Uri.EscapeDataString(g_ProductName) + _
        "&u=" + Uri.EscapeDataString(g_U) + "&hash=" + Uri.EscapeDataString(sTmpHash)
    oHTTPPost.RequestString = sTmpPost
    ' The reply body is returned as a string, while errors reported through the Completed event
    ' land in sActivationError.
    sReturn = oHTTPPost.HTTPPost(vbEvent, vbErr)
    If bDeActivate = False Then
        sKey = "VALID" + sSerialNumber + g_ProductName + g_U + g_Secret  ' VALID
        sTmpHash = SHA512String(sKey)
    End If

    If sReturn = Nothing Then
        OnlineActivation = CShort(BooleanToInteger(False))
        sActivationError = sActivationError + "No response "
        GoTo mexit

    End If
    ' Example: for a reply of {"status":"success","msg":"ab"}, the 10-character key "status":"
    ' starts at 2. The closing quote is found at 19, and Mid(sReturn, 12, 19-2-10) gives
    ' "success".
    sStatus = """status"":"""
    ipos1 = InStr(sReturn, sStatus)
    If ipos1 = 0 Then
        OnlineActivation = CShort(BooleanToInteger(False))
        sActivationError = sActivationError + "No status "
        GoTo mexit

    End If
    ipos2 = InStr(CSng(ipos1 + Len(sStatus)), sReturn, """")
    If ipos2 = 0 Then
        OnlineActivation = CShort(BooleanToInteger(False))
        sActivationError = sActivationError + "No status "
        GoTo mexit

    End If
    sStatus = Mid(sReturn, ipos1 + Len(sStatus), ipos2 - ipos1 - Len(sStatus))
    sMessage = """msg"":"""
    ipos1 = InStr(sReturn, sMessage)
    ' msg is mandatory only for activation, where it carries the hash to verify. For deactivation
    ' a missing msg does not fail the call.
    If bDeActivate = False Then
        If ipos1 = 0 Then
            OnlineActivation = CShort(BooleanToInteger(False))
            sActivationError = sActivationError + "No message "
            GoTo mexit

        End If
        ipos2 = InStr(CSng(ipos1 + Len(sMessage)), sReturn, """")
        If ipos2 = 0 Then
            OnlineActivation = CShort(BooleanToInteger(False))
            sActivationError = sActivationError + "No message "
            GoTo mexit

        End If
    End If
    sMessage = Mid(sReturn, ipos1 + Len(sMessage), ipos2 - ipos1 - Len(sMessage))

    ' Success needs status "success" plus, for activation, a msg exactly equal to the locally
    ' computed VALID hash. Every other status forwards the server's msg as the error text.
    If sStatus = "success" Then
        If sTmpHash = sMessage Or bDeActivate Then
            OnlineActivation = CShort(BooleanToInteger(True))
            sActivationError = Nothing
        Else
            OnlineActivation = CShort(BooleanToInteger(False))
            sActivationError = sActivationError + "Invalid hash "
        End If
    ElseIf sStatus = "error" Or sStatus = "limited" Then
        OnlineActivation = CShort(BooleanToInteger(False))
        sActivationError = sActivationError + sMessage
    Else
        OnlineActivation = CShort(BooleanToInteger(False))
        sActivationError = sActivationError + sMessage
    End If


' Common exit for every failure branch and for the normal path, where the collected error text is
' handed back.
mexit:
    sRetError = Trim(sActivationError)

    Exit Function

    sActivationError = sActivationError & Err.Description & " "

    Resume Next

End Function
''' <summary>
''' Each character is converted with Asc, so its byte comes from the system ANSI code page and
''' non-ASCII input hashes differently across code pages. An empty string returns "" instead of a
''' digest.
''' </summary>
Public Function SHA512String(ByVal inputString As String) As String
    On Error GoTo mexit
    Dim inputLength As Integer
    Dim inputBytes() As Byte
    Dim i As Integer
    Dim oSHA512Hash As SHA512
    Dim oSHA512Result() As Byte
    Dim oHashBuilder As System.Text.StringBuilder
    Dim z As Integer
    Dim sReturn As String


    inputLength = Len(inputString)
    If inputLength = 0 Then Return ""
    ReDim inputBytes(inputLength - 1)

    For i = 1 To inputLength
        inputBytes(i - 1) = Asc(Mid(inputString, i, 1))
    Next i

    oSHA512Hash = SHA512.Create()
    oSHA512Result = oSHA512Hash.ComputeHash(inputBytes)

    oHashBuilder = New System.Text.StringBuilder()

    ' "x2" gives two lowercase hex digits per byte, so the 64-byte digest becomes a 128-character
    ' string. That is the form compared with the server's msg and stored in the validation file.
    For z = 0 To oSHA512Result.Length - 1
        oHashBuilder.Append(oSHA512Result(z).ToString("x2"))

    Next z

    sReturn = oHashBuilder.ToString()
    SHA512String = sReturn

    Exit Function

mexit:
    Resume Next

End Function


''' <summary>
''' Reads the whole file into memory through the legacy file-number API in read-only binary mode,
''' then hashes it. The result is lowercase hex, like SHA512String.
''' </summary>
Public Function SHA512File(ByVal inputFile As String) As String
    Dim oSHA512Hash As SHA512 = SHA512.Create()
    Dim fnum As Integer
    Dim dataToHash() As Byte = Nothing


    On Error GoTo mexit
    fnum = FreeFile()
    FileOpen(fnum, inputFile, OpenMode.Binary, OpenAccess.Read)
    ' An upper bound of LOF-1 makes the array length equal to the file length, so FileGet fills it
    ' with the entire file.
    ReDim dataToHash(CInt(LOF(fnum) - 1))
    FileGet(fnum, dataToHash)
    FileClose(fnum)

    Dim hash As Byte() = oSHA512Hash.ComputeHash(dataToHash)
    Dim sb As New System.Text.StringBuilder()
    For i As Integer = 0 To hash.Length - 1
        sb.Append(hash(i).ToString("x2"))
    Next


    SHA512File = sb.ToString()

    Exit Function

mexit:
    Resume Next

End Function


''' <summary>
''' Concatenates the baseboard serial, the processor UniqueID and the BIOS serial reported by WMI.
''' Because errors are skipped, an unavailable class or property contributes nothing. If WMI fails
''' entirely the result is "", which makes g_U "" and makes CheckRegValidationString refuse.
''' </summary>
Public Function GetPCInfoKey() As String
    Dim sSerialNumber As String
    Dim oWMI As Object
    Dim vbResponse As Object

    Dim vbTmp

    sSerialNumber = ""
    On Error Resume Next
    oWMI = GetObject("WinMgmts:")

    vbResponse = oWMI.InstancesOf("Win32_BaseBoard")
    For Each vbTmp In vbResponse

        sSerialNumber = sSerialNumber & vbTmp.SerialNumber
    Next

    vbResponse = oWMI.InstancesOf("Win32_Processor")
    For Each vbTmp In vbResponse

        sSerialNumber = sSerialNumber & vbTmp.UniqueID

    Next

    vbResponse = oWMI.InstancesOf("Win32_BIOS")
    For Each vbTmp In vbResponse

        sSerialNumber = sSerialNumber & vbTmp.SerialNumber

    Next

    vbResponse = Nothing

    GetPCInfoKey = sSerialNumber

End Function

''' <summary>
''' Both messages end with a space so that several errors stay separated; OnlineActivation trims the
''' final result.
''' </summary>
Private Sub oHTTPPost_Completed(ByRef sErrorOut As String, ByRef bTimeout As Boolean) Handles oHTTPPost.Completed
    If sErrorOut <> "" Then
        sActivationError = sActivationError & sErrorOut & " "
    End If
    If bTimeout Then
        sActivationError = sActivationError & "Timeout" & " "
    End If
End Sub


''' <summary>
''' Confirms an install recorded under HKLM\SOFTWARE\&lt;manufacturer&gt;\&lt;product&gt;. When the
''' program's bitness differs from a 64-bit machine, the WOW6432Node path is opened explicitly. Any
''' other mismatch leaves the key Nothing and returns false.
''' </summary>
Public Function CheckRegValidationString(ByVal sSerialNumber As String) As Short
    On Error Resume Next
    Dim sVal1, sStr1, sStr2, sStr3, sPath As String
    Dim vbKeyApp As RegistryKey
    Dim fOk As Boolean

    If g_Manufacturer = "" Or g_ProductName = "" Or sSerialNumber = "" Then
        Return CShort(BooleanToInteger(False))

    End If
    If g_Secret = "" Or g_U = "" Then
        Return CShort(BooleanToInteger(False))
    End If

    vbKeyApp = Nothing
    If g_Win64_Program = g_Win64_Machine Then
        sStr2 = "SOFTWARE\" + g_Manufacturer + "\" + g_ProductName
        vbKeyApp = Registry.LocalMachine.OpenSubKey(sStr2, False)
    ElseIf g_Win64_Machine Then
        sStr2 = "SOFTWARE\WOW6432Node\" + g_Manufacturer + "\" + g_ProductName
        vbKeyApp = Registry.LocalMachine.OpenSubKey(sStr2, False)

    End If



    If vbKeyApp Is Nothing Then

        Return CShort(BooleanToInteger(False))

    End If
    sStr1 = vbKeyApp.GetValue("UserName")
    sStr3 = vbKeyApp.GetValue("SerialNumber")
    sVal1 = vbKeyApp.GetValue("Validation")
    sPath = vbKeyApp.GetValue("Path")
    sPath = NormalizePath(sPath)

    vbKeyApp.Close()

    ' The checks run in order: stored serial equals the argument, the Validation value is
    ' non-empty, Path is an existing directory. Only then is the hash recomputed from that path
    ' and compared with the stored one.
    If sSerialNumber <> sStr3 Then
        Return CShort(BooleanToInteger(False))

    End If
    If sVal1 = "" Then
        Return CShort(BooleanToInteger(False))

    End If
    If isDirectory(sPath) = False Then
        Return CShort(BooleanToInteger(False))

    End If

    sStr1 = CreateValidationString(sPath, sSerialNumber)

    If sVal1 <> sStr1 Then
        fOk = False

        CheckRegValidationString = CShort(BooleanToInteger(fOk))
    Else
        fOk = True
        CheckRegValidationString = CShort(BooleanToInteger(fOk))
    End If

End Function
''' <summary>
''' Keeps the characters at odd positions 1, 3, 5… and truncates to the requested length. Example:
''' SmallStr("abcdef", 2) collects "ace" and returns "ac".
''' </summary>
Public Function SmallStr(ByVal sTmp As String, ByVal bytes As Integer) As String
    Dim i As Integer
    Dim bnumber As Integer
    Dim s1 As String


    bnumber = CInt(Len(sTmp) / bytes)
    If bnumber <= 0 Then bnumber = 1
    s1 = ""

    For i = 1 To Len(sTmp) Step 2
        s1 = s1 + Mid(sTmp, i, 1)

    Next i


    SmallStr = Mid(s1, 1, bytes)


End Function
''' <summary>
''' Only the bit with value 4 is tested; every other bit of the Short is random noise from
''' BooleanToInteger.
''' </summary>
Public Function IntegerToBoolean(ByRef iAns As Short) As Boolean
    If (iAns And 4) <> 0 Then
        IntegerToBoolean = True

    Else
        IntegerToBoolean = False
    End If
End Function


''' <summary>
''' Draws a random value from 0 to 32000, seeded from the timer. True forces the bit with value 4
''' on. False flips all bits when that bit is set, which clears it. Example: 5 (binary 101) for
''' False becomes Not 5 = -6, binary …11010, whose value-4 bit is 0.
''' </summary>
Public Function BooleanToInteger(ByRef fOk As Boolean) As Short
    Dim iStart, iStop As Short
    Dim iAns, iMask As Short
    iStart = 0
    iStop = 32000


    Randomize(Math.Round(DateAndTime.Timer, 2))
    iAns = CShort(Int((CShort(iStop - iStart) + 1) * Rnd() + iStart))
    If fOk Then
        iAns = CShort(iAns Or 4)  '0b100 ; iAns = 0xXXXX && 0b100 ;  iAns = NIE ( 0xXXXX && 0b100 )
    Else
        If (iAns And 4) <> 0 Then iAns = CShort(Not iAns)

    End If
    BooleanToInteger = iAns
End Function
''' <summary>
''' Returns "" when the path or serial is empty, or when a needed file or hash is missing. Otherwise
''' it returns SHA-512 of the identity values plus the hash of the optional g_RegAppName file and
''' the hash of g_AssemblyName. Changing any of these invalidates stored validations.
''' </summary>
Public Function CreateValidationString(ByVal sPath As String, ByVal sSerialNumber As String) As String
    Dim sFile As String
    Dim sAssString As String
    Dim sAssStringV As String
    Dim sReturn As String
    Dim sLongString As String
    Dim sTempFile As String
    Dim sDir As String
    Dim sFilename As String

    sAssString = ""
    sAssStringV = ""
    sReturn = ""
    sLongString = ""

    If sPath = "" Then
        Return ""

    End If
    If sSerialNumber = "" Then
        Return ""

    End If
    If g_RegAppName <> "" Then
        sFile = NormalizePath(sPath) + g_RegAppName
        If IsFile(sFile) = False Then
            Return ""
        End If
        If sFile <> "" Then
            sAssString = SHA512File(sFile)

        End If
    End If

    sFile = NormalizePath(sPath) + g_AssemblyName

    sDir = ""
    sFilename = ""
    ' The executable is copied to a temporary file and the copy is hashed, then deleted, so the
    ' running executable itself is never opened for reading.
    sTempFile = GetTempFile(sDir, sFilename)

    FileCopy(sFile, sTempFile)

    If IsFile(sTempFile) = False Then

        Return ""
    End If
    sAssStringV = SHA512File(sTempFile)
    DeleteFile(sTempFile)
    If sAssStringV = "" Then
        Return ""
    End If
    sLongString = "VALIDATION" + sSerialNumber + g_ProductName + g_U + g_Secret _
        + sAssString + sAssStringV

    sReturn = SHA512String(sLongString)
mexit:
    CreateValidationString = sReturn

End Function
''' <summary>
''' File layout: an Integer length, the reversed serial, another Integer length, then the validation
''' hash. Example: serial "AB12" writes 4 and "21BA". If no hash could be made, the file is removed,
''' and the return value reports whether the file exists.
''' </summary>
Public Function CreateValidationFile(ByVal sPath As String, ByVal sSerialNumber As String, ByVal sFile As String) As Short
    Dim sString As String
    Dim sTmpStr As String
    Dim sReturn As String
    Dim iNumber As Integer
    sReturn = ""
    On Error Resume Next

    If sPath = "" Then
        Return CShort(BooleanToInteger(False))

    End If
    If sSerialNumber = "" Then
        Return CShort(BooleanToInteger(False))

    End If
    If sFile = "" Then
        Return CShort(BooleanToInteger(False))

    End If
    DeleteFile(sFile)

    iNumber = FreeFile()

    FileOpen(iNumber, sFile, OpenMode.Binary)
    sTmpStr = fReverseStr(sSerialNumber)

    FilePut(iNumber, Len(sTmpStr))
    If sTmpStr <> "" Then
        FilePut(iNumber, sTmpStr)

    End If
    sString = CreateValidationString(sPath, sSerialNumber)

    FilePut(iNumber, Len(sString))
    If sString <> "" Then
        FilePut(iNumber, sString)

    End If
    FileClose(iNumber)
    If sString = "" Then
        DeleteFile(sFile)

    End If
    CreateValidationFile = CShort(BooleanToInteger(IsFile(sFile)))

End Function
''' <summary>
''' Builds the string back to front one character at a time. Empty input returns Nothing, because s1
''' starts as Nothing.
''' </summary>
Private Function fReverseStr(ByRef sTmp As String) As String
    Dim i, bytes As Integer
    Dim s1 As String
    s1 = Nothing

    bytes = Len(sTmp)

    For i = bytes To 1 Step -1
        s1 = s1 + Mid(sTmp, i, 1)

    Next i

    fReverseStr = s1

End Function
''' <summary>
''' Reads only the first length-prefixed record of a validation file and un-reverses it into the
''' stored serial.
''' </summary>
Public Function GetSerialNumber(ByVal sFile As String) As String
    On Error Resume Next
    Dim ilen As Integer
    Dim sReturn As String
    Dim iNumber As Integer

    If IsFile(sFile) = False Then
        Return ""
    End If
    iNumber = FreeFile()
    FileOpen(iNumber, sFile, OpenMode.Binary)
    FileGet(iNumber, ilen)
    sReturn = Space(ilen)

    FileGet(iNumber, sReturn)
    sReturn = fReverseStr(sReturn)

    FileClose(iNumber)

    GetSerialNumber = sReturn

End Function


''' <summary>
''' Recomputes the expected hash from the current install first, then reads the file in the same
''' order CreateValidationFile wrote it. A serial mismatch fails before the hash record is read.
''' </summary>
Public Function CheckValidationFile(ByVal sPath As String, ByVal sSerialNumber As String, ByVal sFile As String) As Short
    On Error Resume Next
    Dim sString, sTmpString As String
    Dim iNumber As Integer
    Dim ilen As Integer
    If sPath = "" Then
        Return CShort(BooleanToInteger(False))
    End If
    If sSerialNumber = "" Then
        Return CShort(BooleanToInteger(False))
    End If
    If IsFile(sFile) = False Then
        Return CShort(BooleanToInteger(False))
    End If

    sTmpString = CreateValidationString(sPath, sSerialNumber)

    iNumber = FreeFile()
    FileOpen(iNumber, sFile, OpenMode.Binary)
    FileGet(iNumber, ilen)

    sString = Space(ilen)
    FileGet(iNumber, sString)
    sString = fReverseStr(sString)

    If sSerialNumber <> sString Then
        FileClose(iNumber)
        Return CShort(BooleanToInteger(False))
    End If
    FileGet(iNumber, ilen)

    sString = Space(ilen)
    FileGet(iNumber, sString)

    FileClose(iNumber)
    CheckValidationFile = CShort(BooleanToInteger(sString = sTmpString))

End Function


''' <summary>
''' Activates online, and on success writes the validation file for the application's startup folder
''' to g_ValidationFile. Failures show any collected error text in a message box and return an
''' encoded false.
''' </summary>
Public Function ActivateSN(ByVal sSerialNumber As String) As Short
    Dim bDeActivate As Boolean
    Dim sError As String
    Dim sPath As String
    Dim fOk As Boolean

    sError = ""
    sPath = Application.StartupPath

    bDeActivate = False


    fOk = IntegerToBoolean(OnlineActivation(sSerialNumber, bDeActivate, sError))
    If fOk = True Then
        Return CreateValidationFile(sPath, sSerialNumber, g_ValidationFile)
    Else
        If sError <> "" Then
            MsgBox(sError)
        End If
        Return CShort(BooleanToInteger(False))

    End If


End Function
''' <summary>
''' Does nothing in demo mode. A confirmed deactivation deletes the validation file, switches to
''' demo mode and clears the stored serial, so later checks fail until the next activation.
''' </summary>
Public Function DeActivateSN() As Short
    Dim bDeActivate As Boolean
    Dim sError As String
    Dim fOk As Boolean
    Dim sPath As String

    sError = ""
    sPath = Application.StartupPath

    bDeActivate = True


    If g_DemoMode = False Then
        fOk = IntegerToBoolean(OnlineActivation(g_SerialNumber, bDeActivate, sError))
        If fOk = True Then
            DeleteFile(g_ValidationFile)
            g_DemoMode = True
            g_SerialNumber = ""

            Return CShort(BooleanToInteger(True))

        Else
            ' unable to deactivate SN
            If sError <> "" Then MsgBox(sError)

        End If
    End If

    Return CShort(BooleanToInteger(False))

End Function

End Module
