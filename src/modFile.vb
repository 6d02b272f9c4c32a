Option Strict Off
Option Explicit On

Imports System.IO
Imports System.Runtime.InteropServices
Imports System.Collections.Generic

Module modFile

    Private Declare Function GetDiskFreeSpace Lib "kernel32" Alias "GetDiskFreeSpaceA" _
        (ByVal lpRootPathName As String, _
         ByRef lpSectorsPerCluster As Integer, _
         ByRef lpBytesPerSector As Integer, _
         ByRef lpNumberOfFreeClusters As Integer, _
         ByRef lpTotalNumberOfClusters As Integer) As Integer

    Private Const FILE_ATTRIBUTE_ARCHIVE As Short = &H20
    Private Const FILE_ATTRIBUTE_COMPRESSED As Short = &H800
    Private Const FILE_ATTRIBUTE_DIRECTORY As Short = &H10
    Private Const FILE_ATTRIBUTE_HIDDEN As Short = &H2
    Private Const FILE_ATTRIBUTE_NORMAL As Short = &H80
    Private Const FILE_ATTRIBUTE_READONLY As Short = &H1
    Private Const FILE_ATTRIBUTE_SYSTEM As Short = &H4

    Public Declare Function GetShortPathName Lib "kernel32" Alias "GetShortPathNameA" _
        (ByVal lpszLongPath As String, _
         <MarshalAs(UnmanagedType.VBByRefStr)> ByRef lpszShortPath As String, _
         ByVal cchBuffer As Integer) As Integer

    Public Declare Function GetTempFileName Lib "kernel32" Alias "GetTempFileNameA" _
        (<MarshalAs(UnmanagedType.VBByRefStr)> ByRef DirName As String, _
         <MarshalAs(UnmanagedType.VBByRefStr)> ByRef Prefix As String, _
         ByVal Unique As Integer, _
         <MarshalAs(UnmanagedType.VBByRefStr)> ByRef TempFile As String) As Integer

    Public Declare Function GetModuleHandle Lib "kernel32" Alias "GetModuleHandle" (<MarshalAs(UnmanagedType.VBByRefStr)> ByRef ApplicationFileName As String) As Integer
    Private Declare Function SetFileAttributes Lib "kernel32.dll" Alias "SetFileAttributesA" (<MarshalAs(UnmanagedType.VBByRefStr)> ByRef lpFileName As String, ByVal dwFileAttributes As Integer) As Integer
    Private Declare Function GetFileAttributes Lib "kernel32.dll" Alias "GetFileAttributesA" (<MarshalAs(UnmanagedType.VBByRefStr)> ByRef lpFileName As String) As Integer
    Private Latos As Single
    Private headh() As Short

    '*******************************************************************************
    ' Description
    '           Delete all files with specific pattern
    ' Parameters
    '           sPath -> Path
    '           sPattern -> File pattern
    ' Returns
    '           -
    '
    ' Created & Last Modified
    '            20110225
    '
    '*******************************************************************************
    Public Sub DeleteFiles(ByVal sPath As String, ByVal sPattern As String)
        Dim files() As String
        Dim Item As String
        Dim fzi As String
        ' GetFiles has no handler, so a missing folder throws to the caller. Delete failures are
        ' swallowed per file so one locked file doesn't stop the rest.
        files = Directory.GetFiles(sPath, sPattern, SearchOption.TopDirectoryOnly)
        For Each fzi In files
            Item = fzi
            Try
                File.Delete(Item)
            Catch
            End Try
        Next

    End Sub
    '*******************************************************************************
    ' Description
    '           Get file attribute
    ' Parameters
    '           FullFilePath -> Full file path
    ' Returns
    '           Windows file attribute
    '
    ' Created & Last Modified
    '            20110812
    '
    '*******************************************************************************
    Public Function GetFileAttr(ByVal FullFilePath As String) As Short
        On Error Resume Next
        ' For a missing file the API returns -1, which this passes back unchanged.
        GetFileAttr = GetFileAttributes(FullFilePath)
    End Function
    '*******************************************************************************
    ' Description
    '           Check if file exists
    ' Parameters
    '           sFile -> Full file path
    ' Returns
    '           0 if the file exists
    '           1 if the file does not exist
    '
    ' Created & Last Modified
    '            20110805
    '
    '*******************************************************************************
    Public Function FnExist(ByRef sFile As String) As Single
        ' The second statement replaces the first handler, so any error here returns 1 (not found)
        ' without a message.
        On Error GoTo LetsGo
        On Error GoTo Nai
        ' A folder ending in "\NUL" or a wildcard pattern is no file itself, so these go on to
        ' their own tests below.
        If Not IsFile(sFile) And InStr(UCase(sFile), "\NUL") <= 1 And InStr(sFile, "*.") = 0 Then
            FnExist = 1
            Exit Function
        End If
        If InStr(UCase(sFile), "\NUL") > 1 Then
            ' Drops the last four characters, the "\NUL" device suffix, to test the folder in
            ' front of it.
            If isDirectory(Mid(sFile, 1, Len(sFile) - 4)) Then
                FnExist = 0
            Else
                FnExist = 1
            End If
        ElseIf InStr(sFile, "*.") <> 0 Then
            ' With a wildcard, Dir returns the first matching name, or an empty string when none
            ' matches.
            If Len(Dir(sFile)) <> 0 Then
                FnExist = 0
            Else
                FnExist = 1
            End If
        Else
            Dim t As Integer
            t = GetAttr(sFile)
            If t = 0 Then
                FnExist = 0
            End If
        End If
        Exit Function
Nai:
        FnExist = 1
        Exit Function
LetsGo:
        ShowErrorMessage(Err.Description, "Function FnExist", "modFile.vb")
        Resume Next
    End Function
    '*******************************************************************************
    ' Description
    '           Convert long file name to short
    ' Parameters
    '           sFileName -> Full file path
    ' Returns
    '           Short File name 
    '
    ' Created & Last Modified
    '            20110805
    '
    '*******************************************************************************
    Public Function FShortPathName(ByRef sFileName As String) As String
        On Error GoTo Nai
        Dim X1 As Integer
        Dim t As String

        t = Space(1024)
        X1 = GetShortPathName(sFileName, t, 1024)
        ' The API returns the length written into the 1024-character buffer. A result of 0 gives
        ' an empty string.
        FShortPathName = Left(t, X1)
        Exit Function
Nai:
        ShowErrorMessage(Err.Description, "Function FShortPathName", "modFile.vb")
        Resume Next
    End Function

    '*******************************************************************************
    ' Description
    '           Check if file is file
    ' Parameters
    '           sFile -> File to check
    ' Returns
    '           True or False
    ' Created & Last Modified
    '            20110331
    '*******************************************************************************
    Public Function IsFile(ByRef sFile As String) As Boolean
        On Error GoTo Nai
        IsFile = File.Exists(sFile)
        Exit Function
Nai:
        ShowErrorMessage(Err.Description, "Function IsFile", "modFile.vb")
        Resume Next
    End Function
    '*******************************************************************************
    ' Description
    '           Check if folder is folder
    ' Parameters
    '           myDir -> Folder to check
    ' Returns
    '           True or False
    ' Created & Last Modified
    '            20110331
    '*******************************************************************************
    Public Function isDirectory(ByRef myDir As String) As Boolean
        On Error GoTo Nai
        Dim tDir As String
        tDir = Trim(myDir)
        ' A blank or empty name returns False.
        If Len(tDir) = 0 Then
            Exit Function
        End If
        If tDir = "\" Then
            ' A lone "\" is taken as the root of the current drive, such as "C:\".
            tDir = Mid(CurDir, 1, 3)
        End If
        If Right(tDir, 1) = "\" Then
            tDir = Mid(tDir, 1, Len(tDir) - 1)
        End If

        isDirectory = False

        If Len(tDir) = 0 Then Exit Function

        ' From here an error means "not a folder" and returns False without showing a message.
        On Error GoTo OhOh
        If (Directory.Exists(tDir)) Then
            isDirectory = True
        End If

        Exit Function
OhOh:

        isDirectory = False
        Exit Function
Nai:
        ShowErrorMessage(Err.Description, "Function isDirectory", "modFile.vb")
        Resume Next
    End Function
    '*******************************************************************************
    ' Description
    '           Check if file exists
    ' Parameters
    '           fl -> File to check
    ' Returns
    '           0 if file exists
    '
    ' Created & Last Modified
    '            20110521
    '
    '*******************************************************************************
    Public Sub ExistFile(ByRef fl As String)
        On Error GoTo Exista
        ' Latos keeps the last result: 0 when the file exists, 1 when it does not.
        Latos = FnExist(fl)
        Exit Sub
Exista:
        ShowErrorMessage(Err.Description, "Sub ExistFile", "modFile.vb")
        Resume Next
    End Sub
    '*******************************************************************************
    ' Description
    '           Get file size
    ' Parameters
    '           fil -> File to check
    '           fs -> Returns file size
    ' Returns
    '           -
    '
    ' Created & Last Modified
    '            20110531
    '
    '*******************************************************************************
    Public Sub FileSize(ByRef fil As String, ByRef fs As Object)
        On Error GoTo Nai

        If IsFile(fil) Then
            ' FileLen gives the size in bytes. A path that isn't an existing file sets fs to 0.
            fs = FileLen(fil)
        Else
            fs = 0
        End If
        Exit Sub
Nai:
        ShowErrorMessage(Err.Description, "Sub FileSize", "modFile.vb")
        Resume Next

    End Sub
    '**Description********************************************************************************
    'Gets Extension of a given file
    'Parameters :sFile(String) The File
    'Returns:
    'Last Change: 20101103
    '***********************************************************************************************
    Public Function GetFileExt(ByVal sFile As String) As String
        On Error GoTo Nai
        Dim Pos As Integer
        Dim st As String
        If sFile = "" Then
            GetFileExt = ""
            Exit Function
        End If
        st = sFile
        ' Keeps the text after the last dot. A name without a dot is returned whole, and a
        ' trailing dot gives an empty string.
        Pos = InStr(st, ".")
        While Pos > 0
            st = Mid(st, Pos + 1)
            Pos = InStr(st, ".")
        End While
        GetFileExt = st
        Exit Function
Nai:
        ShowErrorMessage(Err.Description, "Function GetFileExt", "modFile.vb")
        Resume Next
    End Function
    '**Description********************************************************************************
    'Renames all files of given path and file type,to sinother file type
    'Parameters :sMyPath(String) Path 
    '            sFrom(String) The  file type
    '            sTo(String) the new file type
    'Returns:
    'Last Change: 20100522
    '***********************************************************************************************
    Public Sub RenameFilesAllToAll(ByRef sMyPath As String, ByRef sFrom As String, ByRef sTo As String)
        On Error Resume Next
        Dim sFileDef As String
        Dim tDPath As String

        ' sMyPath is joined here without a separator, so it needs its trailing backslash. The new
        ' name comes from sTrimExt3, which only strips a three-character sFrom.
        tDPath = sMyPath & "*." & sFrom
        sFileDef = Dir(tDPath)
        Do Until Len(sFileDef) = 0
            tDPath = sMyPath & sFileDef
            If IsFile(tDPath) Then
                ' Under Resume Next a rename that fails, for example because the target name
                ' exists, is skipped and the loop carries on.
                Rename(NormalizePath(sMyPath) & sFileDef, sTrimExt3(sMyPath & sFileDef) & "." & sTo)
            End If
            sFileDef = Dir()
        Loop
    End Sub
    '**Description********************************************************************************
    'Trim file extension from the end
    'Parameters : sFile(String)
    'Returns:sFile(String)
    'Last Change: 20100603
    '***********************************************************************************************
    Public Function sTrimExt3(ByRef sFile As String) As String
        On Error GoTo Nai
        Dim i16 As Short
        Dim tFile As String
        Dim tFilT As String
        i16 = 3
        tFilT = Trim(sFile)
        sTrimExt3 = tFilT
        If InStr(tFilT, ".") = 0 Then
            Exit Function
        End If
        ' The name must keep more than one character before the dot. "ab.stp" becomes "ab", but
        ' "a.stp" is returned unchanged.
        If Len(tFilT) - i16 - 1 <= 1 Then Exit Function
        ' Only a three-character extension is stripped. "part.step" is returned trimmed but
        ' otherwise unchanged.
        If Mid(tFilT, Len(tFilT) - i16, 1) <> "." Then Exit Function
        tFile = Mid(tFilT, 1, Len(tFilT) - i16 - 1)
        sTrimExt3 = tFile
        Exit Function
Nai:
        ShowErrorMessage(Err.Description, "Function sTrimExt3", "modFile.vb")
        Resume Next
    End Function

    '*******************************************************************************
    ' Description
    '           Check if program is running
    ' Parameters
    '           FullFilePath -> Full file path
    ' Returns
    '           0 if the file is Not locked, Or DOES Not Exist
    '           1 if the file is locked For read or write
    '
    ' Created & Last Modified
    '            20110521
    '
    '*******************************************************************************
    Public Function ProgramIsRunning(ByRef FullFilePath As String) As Boolean

        On Error Resume Next


        ' A missing file reports False, the same as an unlocked one.
        If Not IsFile(FullFilePath) Then Exit Function
        ' Clears any earlier error so only a failure of the copy or delete below is counted.
        Err.Clear()
        ' Lock test: copy the file aside, then try to delete the original. Error 75 means it is
        ' held open. The original is deleted only once the copy exists.
        FileCopy(FullFilePath, FullFilePath & "~1")
        If Err.Number = 0 Then Kill(FullFilePath)

        If Err.Number = 75 Then
            ProgramIsRunning = True
            Kill(FullFilePath & "~1")

        Else
            ' Once the delete succeeded, the copy is renamed back to put the file in place again,
            ' with its name and contents. Where the original still stands, because the copy or
            ' the delete failed, the copy is removed instead.
            Rename(FullFilePath & "~1", FullFilePath)
            If IsFile(FullFilePath) Then Kill(FullFilePath & "~1")

        End If
    End Function

    '**Description********************************************************************************
    'Copy all file types from on path to another
    'Parameters :sMyPath(String)
    '            sDest(String)
    '            sFrom(String)
    'Returns:
    'Last Change: 20100715
    '***********************************************************************************************
    Public Sub CopyFilesAllToDest(ByRef sMyPath As String, ByRef sDest As String, ByRef sFrom As String)
        On Error Resume Next
        Dim sFileDef As String
        Dim sFile As String

        sFile = NormalizePath(sMyPath) & "*." & sFrom
        sFileDef = Dir(sFile)
        Do Until Len(sFileDef) = 0
            sFile = NormalizePath(sMyPath) & sFileDef
            If IsFile(sFile) Then
                ' FileCopy overwrites an existing file of the same name in sDest. Failures are
                ' skipped under Resume Next.
                FileCopy(NormalizePath(sMyPath) & sFileDef, NormalizePath(sDest) & sFileDef)
            End If
            sFileDef = Dir()
        Loop

    End Sub


    '**Description********************************************************************************
    'Normalized Path, if Path not free adds \ char
    'Parameters :sFile(String)
    'Returns:NormalizedPath(String)
    'Last Change: 20101104
    '***********************************************************************************************

    Public Function NormalizePath(ByRef sPath As String) As String
        On Error GoTo Nai
        NormalizePath = sPath
        ' An empty path stays empty rather than becoming "\", so joining it with a name gives a
        ' bare relative name.
        If Len(sPath) = 0 Then Exit Function
        If Right(sPath, 1) <> "\" Then
            NormalizePath = sPath & "\"
        End If
        Exit Function
Nai:
        ShowErrorMessage(Err.Description, "Function NormalizePath", "modFile.vb")
        Resume Next
    End Function

    Public Function DeNormalizePath(ByRef sPath As String) As String
        On Error GoTo Nai
        DeNormalizePath = sPath
        ' An empty path is returned as is. Only one trailing backslash is removed.
        If Len(sPath) = 0 Then Exit Function
        If Right(sPath, 1) = "\" Then
            DeNormalizePath = Mid(sPath, 1, Len(sPath) - 1)
        End If
        Exit Function
Nai:
        ShowErrorMessage(Err.Description, "Function DeNormalizePath", "modFile.vb")
        Resume Next
    End Function
    '**Description********************************************************************************
    'Puts in the file the data returned from DIR function. Returns the number of files/dirs exists in given path
    'Parameters :sMyPath(String) Path to locate files
    '            sTmpFile(String) File to write
    'Returns:iCounter(Integer) .. The number of files or directories exists in given path
    'Last Change: 20101104
    '***********************************************************************************************
    Public Function DirToFile(ByRef sMyPath As String, ByRef sTmpFile As String) As Integer
        On Error GoTo Nai
        Dim sFileDef As String
        Dim iFr As Short
        Dim iCounter As Integer

        iFr = FreeFile()
        ' Output mode overwrites sTmpFile, so the file holds only this listing.
        FileOpen(iFr, sTmpFile, OpenMode.Output)

        ' sMyPath is a Dir pattern. Without attribute flags Dir lists files only, so folders are
        ' not counted.
        sFileDef = Dir(sMyPath)
        Do Until Len(sFileDef) = 0
            iCounter = iCounter + 1
            PrintLine(iFr, sFileDef)
            sFileDef = Dir()
        Loop
        FileClose(iFr)
        DirToFile = iCounter
        Exit Function
Nai:
        ShowErrorMessage(Err.Description, "Function DirToFile", "modFile.vb")
        Resume Next
    End Function

    '**Description********************************************************************************
    'Remove a directory
    'Parameters :sDir(STring) The directory to remove
    'Returns:
    'Last Change: 20101104
    '***********************************************************************************************
    Public Sub RemoveDirectory(ByRef sDir As String)
        ' An empty name is ignored. RmDir fails silently on a folder that still has content.
        If Len(sDir) = 0 Then Exit Sub
        On Error Resume Next
        RmDir(sDir)
    End Sub
    '**Description********************************************************************************
    'Create a Directory
    'Parameters:MyDir(String) ,The Directory Path to create
    'Returns:True or False if the job works or not
    'Last Change: 20100128
    '***********************************************************************************************
    Public Function MakeDirectory(ByRef myDir As String) As Boolean
        On Error Resume Next
        Dim tDir As String
        tDir = Trim(myDir)
        If Right(tDir, 1) = "\" Then
            tDir = Mid(tDir, 1, Len(tDir) - 1)
        End If
        MkDir(tDir)
        ' The result comes from checking the folder afterwards, so a folder that already existed
        ' returns True even though MkDir failed.
        MakeDirectory = isDirectory(tDir)
    End Function


    '***DESCRIPTION******************************************************************
    '**Returns the smaller free number for a file to open/save a file
    '****************************************************************************
    '**end DESCRIPTION**************************************************************
    Public Sub FileFree(ByRef iFr As Short)
        On Error GoTo Nai
        iFr = FreeFile()
        Exit Sub
Nai:
        ShowErrorMessage(Err.Description, "Sub FileFree", "modFile.vb")
        Resume Next
    End Sub
    '***Description******************************************************************
    'deletes a file
    'Parameters : sFile(String)
    'Returns:
    'Last Change:
    '**end Description**************************************************************
    Public Sub DeleteFile(ByRef sFile As String)
        On Error Resume Next

        ' Errors, including a missing file, are ignored.
        Kill(sFile)
    End Sub
    '***Description******************************************************************
    'Returns the upper bound of an array
    'Parameters : a() as String
    'Returns:
    'Last Change:
    '**end Description**************************************************************
    Public Function UboundStrX(ByRef a() As String) As Integer
        On Error GoTo LetsGo
        On Error GoTo Nai
        ' An unallocated array makes UBound fail and returns 0 here. So 0 means either "empty" or
        ' "one element".
        UboundStrX = UBound(a)
        Exit Function
Nai:
        UboundStrX = 0
        Exit Function
LetsGo:
        ShowErrorMessage(Err.Description, "Function UboundStrX", "DraftingViewportLayout.vb")
        Resume Next
    End Function


    <Serializable()>
    Structure CustomData
        Dim Data As String
        Public Sub New(ByVal sData As String)
            Data = sData
        End Sub
    End Structure

    'temporary files mangement for all project
    Dim TempFilePaths As String()

    '*******************************************************************************
    ' Description
    '           Return temporary Filename
    ' Parameters
    '           Prefix -> Prefix of temporary file
    '           PathName -> Full path to create file
    ' Returns
    '           Temporary Filename
    '
    ' Created & Last Modified
    '            20100821
    '
    '*******************************************************************************
    Public Function GetTempFile(Optional ByRef Prefix As String = "", Optional ByRef PathName As String = "") As String
        On Error GoTo Nai
        ' Path.GetTempFileName creates a zero-byte file in the user temp folder and returns its
        ' full name. It is queued for deletion at program exit.
        Dim tmp As String = IO.Path.GetTempFileName
        AddToTempFiles(tmp)
        GetTempFile = tmp
        Exit Function
Nai:
        ShowErrorMessage(Err.Description, "Function GetTempFile", "modFile.vb")
        Resume Next
    End Function

    Public Sub AddToTempFiles(ByVal sFile As String)
        On Error GoTo Nai
        ' The first call sizes the array to 0..1 and stores at index 1, leaving index 0 empty.
        ' Entries therefore always start at index 1.
        ReDim Preserve TempFilePaths(UboundStrX(TempFilePaths) + 1)
        TempFilePaths(UboundStrX(TempFilePaths)) = sFile
        Exit Sub
Nai:
        ShowErrorMessage(Err.Description, "Function GetTempFile", "modFile.vb")
        Resume Next
    End Sub
    '*******************************************************************************
    ' Description
    '           Delete all Temp files
    ' Parameters
    '           -
    ' Returns
    '           -
    '
    ' Created & Last Modified
    '            20110114 when the program exits
    '
    '*******************************************************************************
    Public Sub DeleteProgamTempFiles()
        Dim i As Integer
        On Error Resume Next
        ' Starts at 1 because index 0 is never filled, and an unallocated list gives an upper
        ' bound of 0, so nothing runs.
        For i = 1 To UboundStrX(TempFilePaths)
            modFile.DeleteFile(TempFilePaths(i))
        Next
    End Sub

    Public Function GetTempDir() As String
        On Error GoTo Nai
        GetTempDir = NormalizePath(IO.Path.GetTempPath)
        Exit Function
Nai:
        ShowErrorMessage(Err.Description, "Function GetTempDir", "modFile.vb")
        Resume Next
    End Function

    '**DESCRIPTION********************************************************************************
    'CHANGES ALL POSSIBLE (SZ) STRING WITH (SE) STRING IN A STR(KH) STRING,NO OTHER WAY TO REPLACE MORE THAN ONE CHARACTERS
    'PARAMETERS :KH(STRING)
    '           A1(STRING)
    '           A2(STRING)
    'RETURNS :
    'LAST CHANGE: 20000831
    '**END DESCRIPTION****************************************************************************
    Public Sub AllagiCha(ByRef kh As String, ByRef a1 As String, ByRef a2 As String)
        On Error GoTo Nai
        Dim parous As Integer
        Dim i As Integer
        parous = 1
        i = 1
        Do While parous
            parous = InStr(CSng(i), kh, a1)
            If parous Then
                ' Only the first character of a2 is written, so kh keeps its length. Example:
                ' kh="1,5", a1=",", a2="." gives "1.5".
                Mid(kh, parous, 1) = a2
                ' The search restarts one character past the match, so a replacement equal to a1
                ' cannot loop.
                i = parous + 1
            End If
        Loop
        Exit Sub
Nai:
        ShowErrorMessage(Err.Description, "Sub AllagiCha", "modFile.vb")
        Resume Next
    End Sub

    'CHANGES the string kwd(to) with the string out (kwd1) or deletes the string out (kwd1)
    '            if passing the code " "
    'PARAMETERS K (String) XARAKTHRES TIS OPOIES THA ALLAKSI MESA STO K
    'PARAMETERS apo (String)me 0,1 h 2 allage , deita contr+v gia ena paradeigma
    'PARAMETERS se (String) 0,1 h 2 xaraktires me ta opoia tha allaksei
    'RETURNS
    'LAST DATE: 19951211

    Public Sub Replacement(ByRef K As String, ByRef apo As String, ByRef se As String)
        On Error GoTo Nai
        Dim pos As Integer
        Dim pos2 As Integer
        Dim Pos1 As Integer
        Dim st As String
        Dim stT As String
        Dim Flag1 As Short

        If Len(K) = 0 Or Len(apo) = 0 Then Exit Sub
        ' A string shorter than the searched text cannot hold it, and an empty K or apo leaves K
        ' untouched.
        If Len(K) < Len(apo) Then Exit Sub
        st = ""
        stT = ""
        Flag1 = 0
        ' Flag1 marks a replacement that contains the searched text. For example, "-" to "--": the
        ' search must skip the inserted text or it would match its own output forever.
        If Len(se) <> 0 Then If InStr(se, apo) <> 0 Then Flag1 = 1
        pos = 1
        Pos1 = 1
        ' Equal lengths with no self-overlap allow overwriting in place. The search resumes just
        ' past each written piece, so text already replaced is not rescanned.
        If Len(se) = Len(apo) And Flag1 = 0 Then
            'The Same Length Simple Replacement
            Do While pos
                pos = InStr(CSng(Pos1), K, apo)
                If pos > 0 Then
                    Mid(K, pos, Len(se)) = se
                    Pos1 = pos + Len(se)
                End If
            Loop
            Exit Sub
        Else
            'String Reconstruction
            Do While pos
                pos = InStr(CSng(Pos1), K, apo)
                If pos > 0 Then
                    If pos > 1 Then
                        st = Left(K, pos - 1)
                    End If
                    pos2 = pos + Len(apo) - 1
                    If pos2 < Len(K) Then
                        stT = Right(K, Len(K) - pos2)
                    End If
                    K = Space(Len(st) + Len(se) + Len(stT))
                    If Len(st) > 0 Then
                        Mid(K, 1, Len(st)) = st
                    End If
                    If Len(se) > 0 Then
                        Mid(K, Len(st) + 1, Len(se)) = se
                    End If
                    If Len(stT) > 0 Then
                        Mid(K, Len(st) + Len(se) + 1, Len(stT)) = stT
                    End If
                    ' Cleared so that a match at position 1, or at the very end, doesn't reuse the
                    ' previous prefix or suffix.
                    st = Nothing
                    stT = Nothing
                    ' When Flag1 is 0, Pos1 stays put and the rebuilt string is searched again
                    ' from the same place. Example: K="1,000", apo=",", se="" gives "1000".
                    If Flag1 = 1 Then
                        Pos1 = pos + Len(se)
                    End If
                End If
            Loop
        End If
        Exit Sub
Nai:
        ShowErrorMessage(Err.Description, "Sub Replacement", "modFile.vb")
        Resume Next
    End Sub
    '*******************************************************************************
    ' Description
    '           Stop application for msc sec
    ' Parameters
    '           msec -> msec
    ' Returns
    '           -
    '
    ' Created & Last Modified
    '            20100608
    '
    '*******************************************************************************
    Public Sub WAIT(ByVal msec As Long)
        Dim ek As Single
        Dim en As Single

        On Error Resume Next
        Dim cn As Single

        ' Zero or negative waits return at once without pumping messages.
        If CLng(msec) <= 0 Then
            Exit Sub
        End If

        cn = msec / 1000

        ek = DateAndTime.Timer
        en = ek + cn

        Do While en > DateAndTime.Timer
            ' Window messages keep being processed during the wait, so event handlers can run
            ' before this returns.
            System.Windows.Forms.Application.DoEvents()
            ' Timer counts seconds since midnight. When it wraps, both marks are moved back a day
            ' so the wait still ends on time. Example: start 86399.5 with 1000 ms gives an end of
            ' 86400.5; after midnight they become -0.5 and 0.5.
            If ek > DateAndTime.Timer Then
                en = en - 86400
                ek = ek - 86400
            End If
        Loop

    End Sub
    '*******************************************************************************
    ' Description
    '           Correct step file
    ' Parameters
    '           sFile -> Full file path
    ' Returns
    '           -
    '
    ' Created & Last Modified
    '            20110805
    '
    '*******************************************************************************
    Public Sub CorrectSTEPFile(ByVal sFile As String)
        Dim FrO As Integer
        Dim FrT As Integer
        Dim sLine As String
        Dim iFPos As Integer
        Dim iTPos As Integer
        Dim fnd As Boolean = False
        Dim sTmpFile As String
        FrO = FreeFile()
        FileOpen(FrO, sFile, OpenMode.Input)
        While Not EOF(FrO)
            sLine = LineInput(FrO)
            If (sLine = "DATA;") Then
                fnd = True
                sLine = LineInput(FrO)
                iFPos = Val(Mid(sLine, 2))
            ElseIf (fnd) Then
                If (sLine = "ENDSEC;") Then Exit While
                iTPos = Val(Mid(sLine, 2))
            End If
        End While
        FileClose(FrO)
        fnd = False

        ' Entity lines are keyed by their number, so they come out in ascending numeric order: #2
        ' before #10, which a text sort would not give.
        Dim SortArr As New SortedDictionary(Of Integer, String)
        FrO = FreeFile()
        FileOpen(FrO, sFile, OpenMode.Input)
        sTmpFile = GetTempFile()
        FrT = FreeFile()
        FileOpen(FrT, sTmpFile, OpenMode.Output)
        While Not EOF(FrO)
            sLine = LineInput(FrO)
            If (sLine = "DATA;") Then
                PrintLine(FrT, sLine)
                fnd = True
            ElseIf (fnd) Then
                If (sLine = "ENDSEC;") Then
                    For Each kv As KeyValuePair(Of Integer, String) In SortArr
                        ' Blank lines in the data section get key 0 with an empty value and are
                        ' left out here.
                        If (kv.Value <> "") Then
                            PrintLine(FrT, kv.Value)
                        End If
                    Next
                    PrintLine(FrT, sLine)
                    ' Only the single line after "ENDSEC;" is copied before stopping. Because the
                    ' temp file then replaces the original, any later lines are not kept.
                    sLine = LineInput(FrO)
                    PrintLine(FrT, sLine)
                    Exit While
                End If
                ' For "#12=CARTESIAN_POINT(...)", Mid from the second character gives "12=...",
                ' and Val stops at the "=" and returns 12. A blank line gets key 0, and a line
                ' that does not start with "#" continues the entity before it.
                If Left(sLine, 1) = "#" Or sLine = "" Then
                    iTPos = Val(Mid(sLine, 2))
                Else
                    sLine = SortArr(iTPos) & vbCrLf & sLine
                End If
                ' A repeated entity number keeps only the last line seen with that number. Earlier
                ' lines with the same key are dropped from the output.
                SortArr(iTPos) = sLine
            Else
                PrintLine(FrT, sLine)
            End If
        End While
        FileClose(FrO)
        FileClose(FrT)
        ' The original is overwritten only after both files are closed, so a failure while reading
        ' leaves it unchanged. The temp file is also registered in TempFilePaths.
        FileCopy(sTmpFile, sFile)
        modFile.DeleteFile(sTmpFile)
    End Sub


End Module
