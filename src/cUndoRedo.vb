''' <summary>
''' Keeps the undo and redo states of the drawing. Each state is a whole-model .MOD file written by
''' MODWriter (PushUndo and PushRedo in DraftingViewportLayout): a push stores the file's bytes, and
''' a pop writes the newest stored state back into the file. When nothing is stored, a pop deletes
''' the file, so the caller, which reads the file only if it exists, leaves the drawing as it is.
''' </summary>
Public Class cUndoRedo

    ''' <summary>
    ''' One stored state: the caller's text and the bytes of the file it handed over.
    ''' </summary>
    Private Structure UndoRedoState
        Dim Data As String
        Dim Bytes() As Byte
    End Structure

    Private m_oUndo As New Stack(Of UndoRedoState)
    Private m_oRedo As New Stack(Of UndoRedoState)

    Public Sub UndoPush(ByVal sData As String, ByVal sFile As String)
        On Error GoTo ErrorHandler

        Push(m_oUndo, sData, sFile)

        Exit Sub
ErrorHandler:
        ShowErrorMessage(Err.Description, "Sub UndoPush", "cUndoRedo.vb")
        Resume Next
    End Sub

    ''' <summary>
    ''' Returns False, and deletes sFile, when there is no undo state.
    ''' </summary>
    Public Function UndoPop(ByRef sData As String, ByVal sFile As String) As Boolean
        On Error GoTo ErrorHandler

        UndoPop = Pop(m_oUndo, sData, sFile)

        Exit Function
ErrorHandler:
        ShowErrorMessage(Err.Description, "Function UndoPop", "cUndoRedo.vb")
        Resume Next
    End Function

    Public Sub RedoPush(ByVal sData As String, ByVal sFile As String)
        On Error GoTo ErrorHandler

        Push(m_oRedo, sData, sFile)

        Exit Sub
ErrorHandler:
        ShowErrorMessage(Err.Description, "Sub RedoPush", "cUndoRedo.vb")
        Resume Next
    End Sub

    ''' <summary>
    ''' Returns False, and deletes sFile, when there is no redo state.
    ''' </summary>
    Public Function RedoPop(ByRef sData As String, ByVal sFile As String) As Boolean
        On Error GoTo ErrorHandler

        RedoPop = Pop(m_oRedo, sData, sFile)

        Exit Function
ErrorHandler:
        ShowErrorMessage(Err.Description, "Function RedoPop", "cUndoRedo.vb")
        Resume Next
    End Function

    Public Sub UndoClear()
        m_oUndo.Clear()
    End Sub

    Public Sub RedoClear()
        m_oRedo.Clear()
    End Sub

    Private Sub Push(ByVal oStack As Stack(Of UndoRedoState), ByVal sData As String, ByVal sFile As String)
        Dim tState As New UndoRedoState

        tState.Data = sData
        ' A missing file is stored as no bytes, and popping it back deletes the file.
        If sFile <> "" AndAlso IO.File.Exists(sFile) Then
            tState.Bytes = IO.File.ReadAllBytes(sFile)
        End If
        oStack.Push(tState)

    End Sub

    Private Function Pop(ByVal oStack As Stack(Of UndoRedoState), ByRef sData As String, ByVal sFile As String) As Boolean
        Dim tState As UndoRedoState

        If oStack.Count = 0 Then
            sData = ""
            If sFile <> "" Then DeleteFile(sFile)
            Return False
        End If

        tState = oStack.Pop()
        sData = tState.Data
        If sFile <> "" Then
            If tState.Bytes Is Nothing Then
                DeleteFile(sFile)
            Else
                IO.File.WriteAllBytes(sFile, tState.Bytes)
            End If
        End If
        Return True

    End Function

End Class
