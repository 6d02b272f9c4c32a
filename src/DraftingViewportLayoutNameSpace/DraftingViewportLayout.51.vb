' Places assembly and datum frames from the object manipulator's current transformation, moves or
' copies an entity between two assembly frames, and builds a multi-view drawing. CreateAssembly
' and CreateDatum each turn the manipulator transformation into a plane plus short axis lines,
' then reset the manipulator flags. DoAssemble needs both assembly planes and a picked entity. It
' rotates that entity from frame 2 onto frame 1 between PushUndo and PushLast. GenarateDrawing
' checks its options, asks before overwriting, clears old drawings and creates one page per chosen
' view while undo is paused.
Imports EdgeGrinding.DraftingViewportLayoutNameSpace.DraftingViewportLayout
Imports devDept.Eyeshot
Imports devDept.Eyeshot.Entities
Imports devDept.Geometry
Imports devDept.Graphics
Imports System.ComponentModel
Imports System.Drawing
Imports System.Math
Imports System.Runtime.InteropServices

Namespace DraftingViewportLayoutNameSpace
Partial Friend Class DraftingViewportLayout
    Inherits devDept.Eyeshot.ViewportLayout

    'Tool Bar

    'Assemble

    'Datum

    'Working Plane

    Private Sub CreateAssembly(ByVal id As Integer)
        ' With Resume Next, a failing statement is reported through ShowErrorMessage and the
        ' routine carries on with the following statement instead of stopping.
        On Error GoTo ErrHnd
        Const ERROR_AREA As String = "Sub CreateAssembly"

        Dim P As Point3D = Nothing
        Dim PP As Point3D = New Point3D(0, 0, 0)

        'create assemby 
        EndTextBoxes()
        ' Only frames 1 and 2 exist, so any other id returns here, after the text boxes have
        ' already been ended.
        If id <> 1 And id <> 2 Then Exit Sub
        ' A new default plane moved by the manipulator transformation takes on the manipulator's
        ' current origin and orientation.
        AssemblePlane(id) = New Plane
        AssemblePlane(id).TransformBy(ObjectManipulatorTransformation10)
        CreateAssembleAxis(id, ObjectManipulatorTransformation10)
        'create assembly entity
        If id = 2 Then
            ' For frame 2, the world origin is moved by the same transformation to find the frame
            ' origin, which is projected to the screen to pick the entity lying there.
            PP.TransformBy(ObjectManipulatorTransformation10)
            Dim ScreenP As Point3D = WorldToScreen(PP)
            Dim pt As Drawing.Point
            pt.X = CInt(ScreenP.X)                                          'Replace the entity with the closest one
            ' The mouse Y axis runs downward, so the projected Y is flipped against the control
            ' height; for example, Height 600 and ScreenP.Y 150 give pt.Y 450.
            pt.Y = CInt(Height - ScreenP.Y)
            Dim entIndex As Integer = GetEntityUnderMouseCursor(pt, True)
            ' An index of -1 or one past the list clears AssembleEntity, which later makes
            ' DoAssemble return False.
            If entIndex >= 0 And entIndex < Entities.Count Then
                AssembleEntity = Entities(entIndex)
            Else
                AssembleEntity = Nothing
            End If
        End If

        CancelObjectManipulator()
        CommandObjectManipulator = False
        ObjectManipulatorLine = False
        ObjectManipulatorArc = False
        ObjectManipulatorEndTextBoxes()
        Invalidate()
        Exit Sub
ErrHnd:
        Call ShowErrorMessage(Err.Description, ERROR_AREA, "DraftingViewportLayout.vb")
        Resume Next
    End Sub
    Public Function DoAssemble(ByVal bCopy As Boolean) As Boolean
        On Error GoTo ErrHnd
        Const ERROR_AREA As String = "Function DoAssemble"
        Dim T As Transformation = New Transformation
        Dim ent As Entity
        Dim plt As Plane
        Dim lns As List(Of Line)

        ' All three pieces of state must already be set by CreateAssembly, or nothing is changed
        ' and False is returned.
        If AssemblePlane(1) Is Nothing Then
            Return False
        End If
        If AssemblePlane(2) Is Nothing Then
            Return False
        End If
        If AssembleEntity Is Nothing Then
            Return False
        End If

        PushUndo()
        ' The rotation maps plane 2 onto plane 1, so the entity picked at frame 2 lands aligned
        ' with frame 1.
        T.Rotation(AssemblePlane(2), AssemblePlane(1))
        If Not bCopy Then
            AssembleEntity.TransformBy(T)
        Else
            ' The clone is taken before the move, so the copy stays at frame 2 while the original
            ' moves to frame 1. The copy then becomes AssembleEntity for another placement.
            ent = AssembleEntity.Clone
            AssembleEntity.TransformBy(T)
            Entities.Add(ent)
            AssembleEntity = Entities(Entities.Count - 1)
        End If
        Entities.Regen()
        Invalidate()
        bIsChanged = True
        PushLast()
        If Not bCopy Then
            ' Without copy mode both frames are discarded. In copy mode frame 2, its axis lines
            ' and the entity survive ClearAll, so only frame 1 has to be picked again.
            ClearAll()
        Else
            'keep assembly axis
            plt = AssemblePlane(2)
            ent = AssembleEntity
            lns = AxisLines(2)
            ClearAll()
            AssemblePlane(2) = plt
            AssembleEntity = ent
            AxisLines(2) = lns
            Invalidate()
        End If
        Return True
ErrHnd:
        Call ShowErrorMessage(Err.Description, ERROR_AREA, "DraftingViewportLayout.vb")
        Resume Next
    End Function
    Private Sub CreateDatumAxis(ByVal MyTransformation As Transformation)
        On Error GoTo ErrHnd
        Const ERROR_AREA As String = "Sub CreateDatumAxis"
        Dim L As devDept.Eyeshot.Entities.Line = Nothing

        ' Each call replaces the previous axes with three lines, each 20 units long, along local
        ' X, Y and Z, moved into the manipulator's pose.
        DatumAxisines = New List(Of devDept.Eyeshot.Entities.Line)
        DatumAxisines.Clear()

        'X Axis
        L = New devDept.Eyeshot.Entities.Line(New Point3D(0, 0, 0), New Point3D(20, 0, 0))
        L.TransformBy(MyTransformation)
        DatumAxisines.Add(L)

        'Y axis
        L = New devDept.Eyeshot.Entities.Line(New Point3D(0, 0, 0), New Point3D(0, 20, 0))
        L.TransformBy(MyTransformation)
        DatumAxisines.Add(L)

        'Z axis
        L = New devDept.Eyeshot.Entities.Line(New Point3D(0, 0, 0), New Point3D(0, 0, 20))
        L.TransformBy(MyTransformation)
        DatumAxisines.Add(L)

        Exit Sub
ErrHnd:
        Call ShowErrorMessage(Err.Description, ERROR_AREA, "DraftingViewportLayout.vb")
        Resume Next

    End Sub
    Private Sub CreateDatum()
        On Error GoTo ErrHnd
        Const ERROR_AREA As String = "Sub CreateDatum"
        Dim P As Point3D = Nothing
        Dim PP As Point3D = New Point3D(0, 0, 0)

        'create datum
        EndTextBoxes()
        ' The datum plane takes its pose from the manipulator transformation in the same way as an
        ' assembly plane.
        DatumPlane = New Plane
        DatumPlane.TransformBy(ObjectManipulatorTransformation10)
        CreateDatumAxis(ObjectManipulatorTransformation10)

        CancelObjectManipulator()
        CommandObjectManipulator = False
        ObjectManipulatorLine = False
        ObjectManipulatorArc = False
        ObjectManipulatorEndTextBoxes()
        Invalidate()
        Exit Sub
ErrHnd:
        Call ShowErrorMessage(Err.Description, ERROR_AREA, "DraftingViewportLayout.vb")
        Resume Next
    End Sub
    Public Sub GenarateDrawing(ByVal sheetsize As Integer, ByVal projection As Integer, ByVal front As Boolean,
ByVal top As Boolean,
ByVal bottom As Boolean,
ByVal left_side As Boolean,
ByVal right_side As Boolean,
ByVal rear As Boolean,
ByVal isometric As Boolean)
        On Error GoTo ErrHnd
        Const ERROR_AREA As String = "Sub GenarateDrawing"
        Dim x As Double
        Dim y As Double
        Dim bFirst As Boolean
        Dim n As String
        ' At least one view must be requested, and sheet size and projection only accept 1 or 2;
        ' otherwise nothing is done.
        If Not front And Not top And Not bottom And Not left_side And Not right_side And Not rear And Not isometric Then Exit Sub

        If sheetsize <> 1 And sheetsize <> 2 Then Exit Sub
        If projection <> 1 And projection <> 2 Then Exit Sub
        DoShowDrawing(1)
        'existing drawing, confirm overwrite or not
        If HasDrawing() Then
            Dim filename As String
            filename = g_CurrentFileName
            ' A missing file name becomes an empty caption for the overwrite question.
            If filename Is Nothing Then
                filename = ""
            End If
            If MessageBox.Show(g_oTranslator.GetText("ASK_FOR_OVERWRITE"), filename, MessageBoxButtons.YesNo, MessageBoxIcon.Question, MessageBoxDefaultButton.Button1) = _
                    Windows.Forms.DialogResult.No Then
                ' Answering No leaves the existing drawings untouched.
                Exit Sub
            End If
        End If
        bFirst = True
        mPlane = Plane.XY
        ' One snapshot before clearing, with undo paused during page creation, lets the whole
        ' generation be undone as a single step, closed by PushLast.
        PushUndo()
        bPauseUndo = True
        'delete all drawings
        ClearDrawings()
        'start position
        x = 0.0
        y = 0.0
        ' Each selected view sets MyViewType before its CreatePage call, so the page is built in
        ' that orientation. Pages follow the fixed order front, top, bottom, left, right, rear.
        If front Then
            n = "pcd_front"
            Me.MyViewType = viewType.Front
            CreatePage(n, x, y, sheetsize, projection, bFirst)
        End If
        If top Then
            n = "pcd_top"
            Me.MyViewType = viewType.Top
            CreatePage(n, x, y, sheetsize, projection, bFirst)
        End If
        If bottom Then
            n = "pcd_bottom"
            Me.MyViewType = viewType.Bottom
            CreatePage(n, x, y, sheetsize, projection, bFirst)
        End If
        If left_side Then
            n = "pcd_left_side"
            Me.MyViewType = viewType.Left
            CreatePage(n, x, y, sheetsize, projection, bFirst)
        End If
        If right_side Then
            n = "pcd_right_side"
            Me.MyViewType = viewType.Right
            CreatePage(n, x, y, sheetsize, projection, bFirst)
        End If
        If rear Then
            n = "pcd_rear"
            Me.MyViewType = viewType.Rear
            CreatePage(n, x, y, sheetsize, projection, bFirst)
        End If
        ' Only the orthographic pages are passed bFirst as it starts, True. The isometric page
        ' always gets False.
        bFirst = False
        If isometric Then
            n = "pcd_isometric"
            Me.MyViewType = viewType.Isometric
            CreatePage(n, x, y, sheetsize, projection, bFirst)
        End If
        bPauseUndo = False
        PushLast()
        bIsChanged = True

        ' After generation the view returns to Top and the drawing display is refreshed.
        Me.MyViewType = viewType.Top
        DoShowDrawing(1)
        Invalidate()
        ' Drawing text positions are then computed for the chosen sheet size.
        GetDrawingTextsPos(sheetsize, 0, 0)
        Exit Sub
ErrHnd:
        Call ShowErrorMessage(Err.Description, ERROR_AREA, "DraftingViewportLayout.vb")
        Resume Next
    End Sub

End Class
End Namespace
