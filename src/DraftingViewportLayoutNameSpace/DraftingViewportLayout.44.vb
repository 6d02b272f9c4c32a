' Keeps crash-recovery, undo and redo snapshots of the drawing as files in the application data
' folder, and measures or aligns the selected entities. Every snapshot is made the same way:
' helper geometry from RemoveQuadPlane and RemoveArrowAxis is taken out, the viewport is written
' with MODWriter, and the helpers are put back. A restore clears materials, entities and other
' state, then reads a file back with MODReader. Undo and redo restores first save the current
' state to the opposite stack, so they can undo each other. GetAlignMinMax fills the shared Align*
' extents, and Align2D then uses them.
Option Strict Off
Option Explicit On

Imports devDept.Eyeshot
Imports devDept.Eyeshot.Entities
Imports devDept.Geometry

Namespace DraftingViewportLayoutNameSpace
Partial Friend Class DraftingViewportLayout
	Inherits ViewportLayout

    Public Sub OpenLastFile()
        On Error GoTo ErrorHandler

        ' With auto-save off there is no last-session file to trust, so neither the last file nor
        ' the undo snapshot is opened.
        If Not bAutoSave Then
            Exit Sub
        End If

        ' The last-session snapshot wins over the undo snapshot; the undo file is only used when
        ' no last file exists.
        If IsFile(LastFile()) Then
            PopLast()

            'REBUILD
            Entities.Regen()
            ' Regen rebuilds the loaded entities' graphics before the refresh and zoom, so the fit
            ' uses the restored geometry.
            Refresh()
            ZoomFit()

            Me.Invalidate()
        Else
            If IsFile(UndoFile()) Then
                ' OPEN UNDO
                PopUndo()
            End If
        End If

        Exit Sub
ErrorHandler:
        ' As in every handler here, the error is reported and Resume Next carries on at the
        ' statement after the failing one, so the rest of the routine still runs.
        Call ShowErrorMessage(Err.Description, "Sub OpenLastFile", _
                                    "DraftingViewportLayout.vb")
        Resume Next

    End Sub

    Public Sub DeleteLastFile()
        On Error GoTo ErrorHandler

        ' Both the snapshot and its companion file holding the drawing's file name are removed, so
        ' PopLast cannot later restore a stale name.
        DeleteFile(LastFile())
        DeleteFile(LastInfoFile())

        Exit Sub
ErrorHandler:
        Call ShowErrorMessage(Err.Description, "Sub DeleteLastFile", _
                                    "DraftingViewportLayout.vb")
        Resume Next
    End Sub

    Public Sub ClearUndoRedo()
        On Error GoTo ErrorHandler

        ' The stack is cleared along with the files, so an undo or redo after this finds nothing
        ' to restore.
        DeleteFile(UndoFile())
        DeleteFile(RedoFile())

        m_oUndoRedo.UndoClear()
        m_oUndoRedo.RedoClear()

        Exit Sub
ErrorHandler:
        Call ShowErrorMessage(Err.Description, "Sub ClearUndoRedo", _
                                    "DraftingViewportLayout.vb")
        Resume Next
    End Sub

    Public Function LastFile() As String
        On Error GoTo ErrorHandler

        ' All snapshot names are fixed and share one folder, so each call with the same
        ' sAppDataDir reuses and overwrites the same file.
        LastFile = NormalizePath(sAppDataDir) & "last.tmp"

        Exit Function
ErrorHandler:
        Call ShowErrorMessage(Err.Description, "Function LastFile", _
                                    "DraftingViewportLayout.vb")
        Resume Next
    End Function

    Public Function LastInfoFile() As String
        On Error GoTo ErrorHandler

        LastInfoFile = NormalizePath(sAppDataDir) & "lastInfo.tmp"

        Exit Function
ErrorHandler:
        Call ShowErrorMessage(Err.Description, "Function LastInfoFile", _
                                    "DraftingViewportLayout.vb")
        Resume Next
    End Function

    Public Function UndoFile() As String
        On Error GoTo ErrorHandler

        UndoFile = NormalizePath(sAppDataDir) & "undo.tmp"

        Exit Function
ErrorHandler:
        Call ShowErrorMessage(Err.Description, "Function UndoFile", _
                                    "DraftingViewportLayout.vb")
        Resume Next
    End Function

    Public Function RedoFile() As String
        On Error GoTo ErrorHandler

        RedoFile = NormalizePath(sAppDataDir) & "redo.tmp"

        Exit Function
ErrorHandler:
        Call ShowErrorMessage(Err.Description, "Function RedoFile", _
                                    "DraftingViewportLayout.vb")
        Resume Next
    End Function

    Public Sub PushUndo()
        On Error GoTo ErrorHandler

        ' The highlight is removed before the early exit, so it is cleared even while undo
        ' recording is paused.
        DeHighlightSelectable()

        If bPauseUndo Then Exit Sub

        ' The helper plane and axis arrows are removed before saving, so they are not stored in
        ' the snapshot as drawing entities.
        RemoveQuadPlane()
        RemoveArrowAxis()

        Dim on_Writer As New MODWriter(UndoFile())
        on_Writer.SaveViewport(Me, False)
        ' The snapshot is written to UndoFile() before the push, so the stack receives a complete
        ' file.
        m_oUndoRedo.UndoPush("", UndoFile())

        ' The helpers are removed a second time before AddQuadPlane and DrawUCSAxes, so only one
        ' set exists once they are redrawn.
        RemoveQuadPlane()
        RemoveArrowAxis()
        AddQuadPlane()
        DrawUCSAxes()

        Exit Sub
ErrorHandler:
        Call ShowErrorMessage(Err.Description, "Sub PushUndo", _
                                    "DraftingViewportLayout.vb")
        Resume Next
    End Sub

    Public Sub PushRedo()
        On Error GoTo ErrorHandler

        RemoveQuadPlane()
        RemoveArrowAxis()
        DeHighlightSelectable()

        ' Redo snapshots go to their own file, so a pending undo snapshot is not overwritten.
        Dim on_Writer As New MODWriter(RedoFile)
        on_Writer.SaveViewport(Me, False)
        m_oUndoRedo.RedoPush("", RedoFile)

        RemoveQuadPlane()
        RemoveArrowAxis()
        AddQuadPlane()
        DrawUCSAxes()

        Exit Sub
ErrorHandler:
        Call ShowErrorMessage(Err.Description, "Sub PushRedo", _
                                    "DraftingViewportLayout.vb")
        Resume Next
    End Sub

    Public Sub PopUndo()
        On Error GoTo ErrorHandler

        DeHighlightSelectable()

        RemoveQuadPlane()
        RemoveArrowAxis()

        ' The file check after the pop decides whether anything is restored: with no file at
        ' UndoFile(), the model is left as it is.
        m_oUndoRedo.UndoPop("", UndoFile())
        If IsFile(UndoFile()) Then
            ' The current state goes onto the redo stack before the model is cleared, so the undo
            ' can itself be undone.
            PushRedo()
            Dim on_Reader As New MODReader(UndoFile())
            Materials.Clear()
            Entities.Clear()
            ClearAll()
            on_Reader.ReadMOD(Me, True)
            Invalidate()
            ' The file is deleted after loading, so the next IsFile check reflects only the next
            ' pop.
            DeleteFile(UndoFile())
            bIsChanged = True
        End If

        ' These helpers run whether or not a snapshot was loaded, so the plane and axes are always
        ' redrawn once.
        RemoveQuadPlane()
        RemoveArrowAxis()
        AddQuadPlane()
        DrawUCSAxes()
        Exit Sub
ErrorHandler:
        Call ShowErrorMessage(Err.Description, "Sub PopUndo", _
                                    "DraftingViewportLayout.vb")
        Resume Next
    End Sub

    Public Sub PopRedo()
        On Error GoTo ErrorHandler

        DeHighlightSelectable()
        RemoveQuadPlane()
        RemoveArrowAxis()

        m_oUndoRedo.RedoPop("", RedoFile())
        If IsFile(RedoFile()) Then
            ' The current state is saved as an undo step before the redo state replaces it;
            ' PushUndo returns without saving while bPauseUndo is set.
            PushUndo()
            Dim on_Reader As New MODReader(RedoFile())
            Materials.Clear()
            Entities.Clear()
            ClearAll()
            on_Reader.ReadMOD(Me, True)
            Invalidate()
            bIsChanged = True
            DeleteFile(RedoFile())
        End If

        RemoveQuadPlane()
        RemoveArrowAxis()
        AddQuadPlane()
        DrawUCSAxes()

        Exit Sub
ErrorHandler:
        Call ShowErrorMessage(Err.Description, "Sub PopRedo", _
                                    "DraftingViewportLayout.vb")
        Resume Next
    End Sub

    ''' <summary>
    ''' Rebuilds an entity by round-tripping it through a temporary file, which gives a freshly read
    ''' copy in this viewport.
    ''' </summary>
    Private Function RebuildEntity(ByVal ent As Entity) As Entity
        On Error GoTo ErrorHandler
        Dim sFile As String = NormalizePath(sAppDataDir) & "Rebuild.tmp"
        Dim on_Writer As MODWriter
        on_Writer = New MODWriter(sFile)
        on_Writer.SaveEntity(ent)
        Dim on_Reader As New MODReader(sFile)
        ' Reading does not clear the model first, so the copy is added to the existing entities.
        on_Reader.ReadMOD(Me, True)

        Invalidate()

        DeleteFile(sFile)

        ' The result is taken as the last entity in the list, which relies on ReadMOD appending
        ' what it reads.
        RebuildEntity = Entities(Entities.Count - 1)

        Exit Function
ErrorHandler:
        Call ShowErrorMessage(Err.Description, "Function RebuildEntity", _
                                    "DraftingViewportLayout.vb")
        Resume Next
    End Function


    Public Sub PushLast()
        On Error GoTo ErrorHandler

        DeHighlightSelectable()
        ' Paused undo also suppresses the last-session snapshot, and auto-save must be on for one
        ' to be written.
        If bPauseUndo Then Exit Sub

        If Not bAutoSave Then Exit Sub

        RemoveQuadPlane()
        RemoveArrowAxis()

        Dim on_Writer As New MODWriter(LastFile)
        on_Writer.SaveViewport(Me, False)

        Dim sInfoFile As String = LastInfoFile()
        Dim nFree As Integer
        ' The drawing's name goes in a separate info file; an empty name writes nothing, leaving
        ' any earlier info file as it is.
        If g_CurrentFileName <> "" Then
            nFree = FreeFile()
            FileOpen(nFree, sInfoFile, OpenMode.Output)
            PrintLine(nFree, g_CurrentFileName)
            FileClose(nFree)
        End If

        RemoveQuadPlane()
        RemoveArrowAxis()
        AddQuadPlane()
        DrawUCSAxes()

        Exit Sub
ErrorHandler:
        Call ShowErrorMessage(Err.Description, "Sub PushLast", _
                                    "DraftingViewportLayout.vb")
        Resume Next
    End Sub

    Public Sub PopLast()
        On Error GoTo ErrorHandler

        If Not bAutoSave Then Exit Sub

        DeHighlightSelectable()

        If IsFile(LastFile()) Then
            ' OPEN Last

            Dim on_Reader As New MODReader(LastFile())
            ' The model is cleared first, because ReadMOD adds to whatever is already loaded.
            Materials.Clear()
            Entities.Clear()
            ClearAll()
            on_Reader.ReadMOD(Me, True)
            Invalidate()
            bIsChanged = True
            Dim sFile As String = LastInfoFile()
            If IsFile(sFile) Then
                ' FileLen is used as a truth value here, so a zero-length info file skips the read
                ' and leaves g_CurrentFileName unchanged.
                If FileLen(sFile) Then
                    Dim nFree As Integer = FreeFile()
                    FileOpen(nFree, sFile, OpenMode.Input)
                    g_CurrentFileName = LineInput(nFree)
                    Replacement(g_CurrentFileName, """", "")
                    ' This exact text is not kept as a file name and becomes an empty name.
                    If g_CurrentFileName = "#ERROR 448#" Then g_CurrentFileName = ""
                    FileClose(nFree)
                End If
            End If
        End If

        Exit Sub
ErrorHandler:
        Call ShowErrorMessage(Err.Description, "Sub PopLast", _
                                    "DraftingViewportLayout.vb")
        Resume Next
    End Sub

    ''' <summary>
    ''' Returns True when at least one selected entity lies on the current layer, otherwise False,
    ''' and leaves the combined extents in the Align* fields.
    ''' </summary>
    Public Function GetAlignMinMax() As Boolean
        On Error GoTo ErrorHandler

        Dim PtMin As New Point3D
        Dim PtMax As New Point3D

        ' Starting from the largest minimum and the smallest maximum lets the first compared value
        ' set both bounds.
        PtMin = Point3D.MaxValue
        PtMax = Point3D.MinValue

        AlignXmin = PtMin.X
        AlignYmin = PtMin.Y
        AlignZmin = PtMin.Z
        AlignXmax = PtMax.X
        AlignYmax = PtMax.Y
        AlignZmax = PtMax.Z
        Dim ax1 As Double
        Dim ay1 As Double
        Dim i As Integer
        For i = 0 To Entities.Count - 1
            Dim ent As Entity = Entities(i)
            Dim EntLayer As String = GetLayerName(ent)
            If ent.Selected And EntLayer = m_CurrentLayer Then
                ' In a drawing plane the two in-plane axes are mapped onto AlignX and AlignY; for
                ' YZ, a box from (1,2,3) to (4,5,6) gives X 2 to 5 and Y 3 to 6, and Z stays
                ' untouched.
                If mPlane = Plane.XY Then
                    ax1 = ent.BoxMin.X
                    ay1 = ent.BoxMin.Y
                    FindMaxMin(ax1, AlignXmax, AlignXmin)
                    FindMaxMin(ay1, AlignYmax, AlignYmin)
                    ax1 = ent.BoxMax.X
                    ay1 = ent.BoxMax.Y
                    FindMaxMin(ax1, AlignXmax, AlignXmin)
                    FindMaxMin(ay1, AlignYmax, AlignYmin)
                ElseIf mPlane = Plane.YZ Then
                    ax1 = ent.BoxMin.Y
                    ay1 = ent.BoxMin.Z
                    FindMaxMin(ax1, AlignXmax, AlignXmin)
                    FindMaxMin(ay1, AlignYmax, AlignYmin)
                    ax1 = ent.BoxMax.Y
                    ay1 = ent.BoxMax.Z
                    FindMaxMin(ax1, AlignXmax, AlignXmin)
                    FindMaxMin(ay1, AlignYmax, AlignYmin)
                ElseIf mPlane = Plane.ZX Then
                    ax1 = ent.BoxMin.Z
                    ay1 = ent.BoxMin.X
                    FindMaxMin(ax1, AlignXmax, AlignXmin)
                    FindMaxMin(ay1, AlignYmax, AlignYmin)
                    ax1 = ent.BoxMax.Z
                    ay1 = ent.BoxMax.X
                    FindMaxMin(ax1, AlignXmax, AlignXmin)
                    FindMaxMin(ay1, AlignYmax, AlignYmin)
                Else
                    ' Outside the three planes the full 3D extents come from the entity's
                    ' vertices, or from its box when it has none.
                    ComputeBoundingBox(ent, PtMin, PtMax)

                    FindMaxMin(PtMin.X, AlignXmax, AlignXmin)
                    FindMaxMin(PtMin.Y, AlignYmax, AlignYmin)
                    FindMaxMin(PtMin.Z, AlignZmax, AlignZmin)
                    FindMaxMin(PtMax.X, AlignXmax, AlignXmin)
                    FindMaxMin(PtMax.Y, AlignYmax, AlignYmin)
                    FindMaxMin(PtMax.Z, AlignZmax, AlignZmin)
                End If
                GetAlignMinMax = True
            End If
        Next
        Exit Function
ErrorHandler:
        Call ShowErrorMessage(Err.Description, "Function GetAlignMinMax", _
                                    "DraftingViewportLayout.vb")
        Resume Next
    End Function

    ''' <summary>
    ''' Orders each coordinate pair so that the first is not greater than the second; for example
    ''' xx1=5 and xx2=2 become 2 and 5.
    ''' </summary>
    Public Sub SwapDouble(ByRef xx1 As Double, ByRef yy1 As Double, ByRef zz1 As Double, _
                                        ByRef xx2 As Double, ByRef yy2 As Double, ByRef zz2 As Double)
        On Error GoTo ErrorHandler

        Dim ax1, ax2 As Object
        If xx1 > xx2 Then
            ax1 = xx1
            ax2 = xx2
            ' The values go through Object temporaries because Swap works on those; the swapped
            ' values are then written back into the ByRef arguments.
            Swap(ax1, ax2)
            xx2 = ax2
            xx1 = ax1
        End If
        If yy1 > yy2 Then
            ax2 = yy1
            ax1 = yy2
            Swap(ax2, ax1)
            yy2 = ax1
            yy1 = ax2
        End If
        If zz1 > zz2 Then
            ax1 = zz1
            ax2 = zz2
            Swap(ax1, ax2)
            zz2 = ax2
            zz1 = ax1
        End If

        Exit Sub
ErrorHandler:
        Call ShowErrorMessage(Err.Description, "Sub SwapDouble", _
                                    "DraftingViewportLayout.vb")
        Resume Next
    End Sub

    ''' <summary>
    ''' Widens a running range by one value; both tests are independent, so from MaxValue and
    ''' MinValue a first value of 3 makes both bounds 3.
    ''' </summary>
    Public Sub FindMaxMin(ByVal ax1 As Double, ByRef amaxx As Double, ByRef aminx As Double)
        On Error GoTo ErrorHandler

        If ax1 > amaxx Then amaxx = ax1
        If ax1 < aminx Then aminx = ax1
        Exit Sub
ErrorHandler:
        Resume Next
    End Sub

    ''' <summary>
    ''' Maps an alignment name, in any letter case, to AlignConstants and aligns using the Align*
    ''' fields, which GetAlignMinMax must have filled first.
    ''' </summary>
    Public Function Align2D(ByVal s2DAlign As String) As Boolean
        On Error GoTo ErrorHandler
        Dim typAlign As AlignConstants

        Select Case LCase(s2DAlign)
            Case "top_middle"
                typAlign = AlignConstants.TOP_MIDDLE
            Case "top_right"
                typAlign = AlignConstants.TOP_RIGHT
            Case "right_middle"
                typAlign = AlignConstants.RIGHT_MIDDLE
            Case "bottom_right"
                typAlign = AlignConstants.BOTTOM_RIGHT
            Case "bottom_middle"
                typAlign = AlignConstants.BOTTOM_MIDDLE
            Case "bottom_left"
                typAlign = AlignConstants.BOTTOM_LEFT
            Case "left_middle"
                typAlign = AlignConstants.LEFT_MIDDLE
            Case "top_left"
                typAlign = AlignConstants.TOP_LEFT
            Case "center"
                typAlign = AlignConstants.CENTER
            Case Else
                ' An unknown name returns False and aligns nothing.
                Exit Function
        End Select

        Align2D = AlignItems(AlignXmin, AlignYmin, AlignZmin, AlignXmax, AlignYmax, AlignZmax, typAlign)
        Exit Function
ErrorHandler:
        Call ShowErrorMessage(Err.Description, "Function Align2D", _
                                    "DraftingViewportLayout.vb")
        Resume Next
    End Function

    ''' <summary>
    ''' Always returns True; On Error Resume Next lets any failure pass and keeps whatever bounds
    ''' were reached.
    ''' </summary>
    Private Function ComputeBoundingBox(ByVal ent As Entity, ByRef BoxMIN As Point3D, _
                                                            ByRef BoxMAX As Point3D) As Boolean

        On Error Resume Next

        BoxMIN = Point3D.MaxValue
        BoxMAX = Point3D.MinValue

        Dim iVert As Integer
        ' Entities without a vertex list fall back to their BoxMin and BoxMax corners.
        If ent.Vertices Is Nothing Then
            FindMaxMin(ent.BoxMin.X, BoxMAX.X, BoxMIN.X)
            FindMaxMin(ent.BoxMax.X, BoxMAX.X, BoxMIN.X)

            FindMaxMin(ent.BoxMin.Y, BoxMAX.Y, BoxMIN.Y)
            FindMaxMin(ent.BoxMax.Y, BoxMAX.Y, BoxMIN.Y)

            FindMaxMin(ent.BoxMin.Z, BoxMAX.Z, BoxMIN.Z)
            FindMaxMin(ent.BoxMax.Z, BoxMAX.Z, BoxMIN.Z)

        Else
            Dim NO_OF_VERTEXES_1 As Integer = _
            ent.Vertices.Count

            ' The loop counts from 1, so each vertex is read at iVert - 1; an empty list leaves
            ' both bounds at their starting extremes.
            For iVert = 1 To NO_OF_VERTEXES_1

                FindMaxMin(ent.Vertices(iVert - 1).X, BoxMAX.X, BoxMIN.X)

                FindMaxMin(ent.Vertices(iVert - 1).Y, BoxMAX.Y, BoxMIN.Y)

                FindMaxMin(ent.Vertices(iVert - 1).Z, BoxMAX.Z, BoxMIN.Z)

            Next
        End If

        Return True

    End Function
End Class
End Namespace
