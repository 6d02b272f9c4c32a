' Copies, mirrors, moves and rotates the selected entities of the drafting viewport on the current
' layer. Each command builds two descriptions of one motion: a 2D matrix in working-plane
' coordinates for the planar entity types, and an Eyeshot Transformation in real coordinates for
' all other types. Both go to Tranform2DSelectedObjects, which adds transformed copies. Move and
' rotate then delete the originals unless KeepOriginal is set, and copy reselects the new entities
' for the next placement. Each command calls PushUndo once, then holds bPauseUndo True while the
' copies are added.
Imports devDept.Eyeshot
Imports devDept.Eyeshot.Entities
Imports devDept.Graphics
Imports devDept.Geometry
Imports EdgeGrinding.solsaFen
Imports System.Collections.Generic


Namespace DraftingViewportLayoutNameSpace
Partial Friend Class DraftingViewportLayout
    Inherits devDept.Eyeshot.ViewportLayout
    ''' <summary>
    ''' Adds a transformed copy of every selected entity on the current layer and never touches the
    ''' originals. Returns True if at least one copy was added and none failed. Planar types are rebuilt from
    ''' working-plane points through mat2d. All other types are cloned and moved with
    ''' MyTransformation in real coordinates, so both arguments must describe the same motion.
    ''' </summary>
    Private Function Tranform2DSelectedObjects(mat2d(,) As Double, ByVal MyTransformation As Transformation) As Boolean
        ' When a step fails, the handler reports it, sets HadError and resumes at the next
        ' statement, so the remaining selected entities are still copied and only the return value
        ' shows the failure.
        On Error GoTo PROC_ERR
        Dim Transformed As Boolean = False
        Dim HadError As Boolean = False
        Dim P1 As New Point3D
        Dim P2 As New Point3D
        Dim Vertexr As New Point3D
        Dim Vertexx As New Point3D
        Dim i As Int32
        Dim MyLine As Line
        Dim MyPoint As Entities.Point
        Dim vertices() As Point3D
        Dim VerticesCount As Int32
        Dim lwt As Short = 0
        For EntityIndex As Integer = 0 To Me.Entities.Count - 1
            Dim ent As Entity = Me.Entities(EntityIndex)
            Dim LayerName As String = GetLayerName(ent)
            ' Selected entities on other layers are skipped, so the layer being edited bounds the
            ' whole operation.
            If ent.Selected = True And LayerName = m_CurrentLayer Then
                If TypeOf ent Is Entities.Point Then
                    MyPoint = CType(ent, Entities.Point)
                    ' A point keeps the Z it has in working-plane coordinates; only X and Y pass
                    ' through mat2d.
                    P1 = New Point3D : P1 = GetWorkingPlanePoint(MyPoint.StartPoint)
                    oMath.Transform2xy(P1.X, P1.Y, mat2d)
                    Me.AddAndRefresh(New Entities.Point(GetRealPlanePoint(P1)), m_CurrentLayer, m_CurrentColor)
                    Transformed = True
                ElseIf TypeOf ent Is Line Then
                    MyLine = CType(ent, Line)
                    P1 = New Point3D : P2 = New Point3D
                    P1 = GetWorkingPlanePoint(MyLine.StartPoint)
                    P2 = GetWorkingPlanePoint(MyLine.EndPoint)
                    oMath.Transform2xy(P1.X, P1.Y, mat2d)
                    oMath.Transform2xy(P2.X, P2.Y, mat2d)
                    Me.AddAndRefresh(New Line(GetRealPlanePoint(P1), GetRealPlanePoint(P2)), m_CurrentLayer, m_CurrentColor)
                    Transformed = True
                ElseIf TypeOf ent Is Arc Then
                    Dim MyArc As Arc = CType(ent, Arc)
                    ' Start, mid and end points are all taken into the working plane so the copy
                    ' can be checked against the transformed midpoint below.
                    Dim ArcPlanePoint1 As Point3D = GetWorkingPlanePoint(MyArc.StartPoint)
                    Dim ArcPlanePoint2 As Point3D = GetWorkingPlanePoint(MyArc.MidPoint)
                    Dim ArcPlanePoint3 As Point3D = GetWorkingPlanePoint(MyArc.EndPoint)
                    Dim ArcplaneCenterPoint As Point3D = GetWorkingPlanePoint(MyArc.Center)
                    Dim Arcplaneradius As Double = MyArc.Radius
                    P1 = New Point3D
                    P1.X = ArcplaneCenterPoint.X
                    P1.Y = ArcplaneCenterPoint.Y
                    oMath.Transform2xy(P1.X, P1.Y, mat2d)
                    oMath.Transform2xy(ArcPlanePoint1.X, ArcPlanePoint1.Y, mat2d)
                    oMath.Transform2xy(ArcPlanePoint3.X, ArcPlanePoint3.Y, mat2d)
                    oMath.Transform2xy(ArcPlanePoint2.X, ArcPlanePoint2.Y, mat2d)
                    ' The constructor takes center, start and end, so it alone cannot show which
                    ' of the two spans between start and end is meant.
                    Dim NewArc As New Arc(GetRealPlanePoint(P1), GetRealPlanePoint(ArcPlanePoint1), GetRealPlanePoint(ArcPlanePoint3))
                    ' The transformed original midpoint decides between the two spans. When
                    ' FnSamePoint gives 0, the arc is rebuilt with start and end swapped, which
                    ' gives the complementary span on the same circle. A mirror reverses the
                    ' winding, so the first span can be the wrong one.
                    Dim D1 As Double = oMath.FnSamePoint(NewArc.MidPoint.X, NewArc.MidPoint.Y, ArcPlanePoint2.X, ArcPlanePoint2.Y)
                    If D1 = 0 Then
                        NewArc = New Arc(GetRealPlanePoint(P1), GetRealPlanePoint(ArcPlanePoint3), GetRealPlanePoint(ArcPlanePoint1))
                    End If
                    ' Regenerates the tessellation with a chord tolerance of 0.01 before the arc
                    ' is displayed.
                    NewArc.Regen(0.01)
                    Me.AddAndRefresh(NewArc, m_CurrentLayer, m_CurrentColor)
                    Transformed = True
                ElseIf TypeOf ent Is Circle Then
                    Dim Mycircle As Circle = CType(ent, Circle)
                    Dim circleplanePoint As Point3D = GetWorkingPlanePoint(Mycircle.Center)
                    Dim circlePlaneRadius As Double = Mycircle.Radius
                    P1 = New Point3D
                    P1.X = circleplanePoint.X
                    P1.Y = circleplanePoint.Y
                    oMath.Transform2xy(P1.X, P1.Y, mat2d)
                    ' Only the center moves; the original radius is kept. The circle is built in
                    ' mPlane, the working plane, whatever plane the source circle lay in.
                    Dim NewCircle As New Circle(mPlane, GetRealPlanePoint(P1), circlePlaneRadius)
                    ' The tolerance scales with size: a radius of 72 gives 72 / 720 = 0.1.
                    NewCircle.Regen(circlePlaneRadius / 720)
                    Me.AddAndRefresh(NewCircle, m_CurrentLayer, m_CurrentColor)
                    Transformed = True
                ElseIf TypeOf ent Is Ellipse Then
                    Dim MyEllipse As Ellipse = CType(ent, Ellipse)
                    Dim EllipsePlanePoint As Point3D = GetWorkingPlanePoint(MyEllipse.Center)
                    Dim EellipsePlaneRadiusX As Double = MyEllipse.RadiusX
                    Dim EellipsePlaneRadiusY As Double = MyEllipse.RadiusY
                    P1 = New Point3D
                    P1.X = EllipsePlanePoint.X
                    P1.Y = EllipsePlanePoint.Y
                    oMath.Transform2xy(P1.X, P1.Y, mat2d)
                    ' The copy is the original moved with MyTransformation, so its axes turn with it.
                    Dim NewEllipse As Ellipse = CType(MyEllipse.Clone, Ellipse)
                    NewEllipse.TransformBy(MyTransformation)
                    ' The clone inherits Selected from the original, so the flag is cleared here.
                    NewEllipse.Selected = False
                    NewEllipse.Regen(0.01)
                    Me.AddAndRefresh(NewEllipse, m_CurrentLayer, m_CurrentColor)
                    Transformed = True
                ElseIf TypeOf ent Is LinearPath Then
                    Dim MyLinearPath As LinearPath = CType(ent, LinearPath)
                    VerticesCount = MyLinearPath.Vertices.Count
                    ' The array holds one slot per source vertex, indexed from 0 while the loop
                    ' counts from 1.
                    ReDim vertices(VerticesCount - 1)
                    Dim NewCurve As LinearPath
                    For i = 1 To VerticesCount
                        P1 = New Point3D
                        P1 = GetWorkingPlanePoint(MyLinearPath.Vertices(i - 1))
                        oMath.Transform2xy(P1.X, P1.Y, mat2d)
                        ' A fresh point with only X and Y set has Z = 0, so every copied vertex is
                        ' put back onto the working plane.
                        vertices(i - 1) = New Point3D
                        vertices(i - 1).X = P1.X
                        vertices(i - 1).Y = P1.Y
                        vertices(i - 1) = GetRealPlanePoint(vertices(i - 1))
                    Next i
                    NewCurve = New LinearPath(vertices)
                    Me.AddAndRefresh(NewCurve, m_CurrentLayer, m_CurrentColor)
                    Transformed = True
                ElseIf TypeOf ent Is Curve Then
                    Dim MyCurve As Curve = CType(ent, Curve)
                    ' A closed curve's last vertex repeats its first, so it is left out and
                    ' restored after the loop. For example, 5 vertices give 4 transformed points
                    ' and a fifth copied from index 0.
                    If MyCurve.IsClosed = True Then
                        VerticesCount = MyCurve.Vertices.Count - 1
                    Else
                        VerticesCount = MyCurve.Vertices.Count
                    End If
                    ReDim vertices(VerticesCount - 1)
                    Dim NewCurve As LinearPath
                    For i = 1 To VerticesCount
                        P1 = GetWorkingPlanePoint(MyCurve.Vertices(i - 1))
                        ' P2 is read from the next vertex, clamped to the last index, but it is
                        ' not used to build the copy.
                        P2 = GetWorkingPlanePoint(MyCurve.Vertices(Math.Min(i, MyCurve.Vertices.Count - 1)))
                        oMath.Transform2xy(P1.X, P1.Y, mat2d)
                        vertices(i - 1) = New Point3D
                        vertices(i - 1).X = P1.X
                        vertices(i - 1).Y = P1.Y
                        vertices(i - 1) = GetRealPlanePoint(vertices(i - 1))
                    Next i
                    If MyCurve.IsClosed = True Then
                        ReDim Preserve vertices(VerticesCount)
                        vertices(VerticesCount) = New Point3D
                        ' The closing vertex is taken from the already transformed first vertex,
                        ' so the copy closes exactly with no rounding gap.
                        vertices(VerticesCount) = vertices(0)
                    End If
                    ' The result is a LinearPath through the curve's vertices, so the copy is a
                    ' polyline, not a smooth curve.
                    NewCurve = New LinearPath(vertices)
                    Me.AddAndRefresh(NewCurve, m_CurrentLayer, m_CurrentColor)
                    Transformed = True
                ElseIf TypeOf ent Is CompositeCurve Then
                    Dim MyCurve As CompositeCurve = CType(ent, CompositeCurve)
                    ' The same vertex handling as Curve, applied to composite curves; the copy is
                    ' also a LinearPath.
                    If MyCurve.IsClosed = True Then
                        VerticesCount = MyCurve.Vertices.Count - 1
                    Else
                        VerticesCount = MyCurve.Vertices.Count
                    End If
                    ReDim vertices(VerticesCount - 1)
                    Dim NewCurve As LinearPath
                    For i = 1 To VerticesCount
                        P1 = GetWorkingPlanePoint(MyCurve.Vertices(i - 1))
                        P2 = GetWorkingPlanePoint(MyCurve.Vertices(Math.Min(i, MyCurve.Vertices.Count - 1)))
                        oMath.Transform2xy(P1.X, P1.Y, mat2d)
                        vertices(i - 1) = New Point3D
                        vertices(i - 1).X = P1.X
                        vertices(i - 1).Y = P1.Y
                        vertices(i - 1) = GetRealPlanePoint(vertices(i - 1))
                    Next i
                    If MyCurve.IsClosed = True Then
                        ReDim Preserve vertices(VerticesCount)
                        vertices(VerticesCount) = New Point3D
                        vertices(VerticesCount) = vertices(0)
                    End If
                    NewCurve = New LinearPath(vertices)
                    Me.AddAndRefresh(NewCurve, m_CurrentLayer, m_CurrentColor)
                    Transformed = True
                Else
                    ' Types without a planar rebuild are cloned and moved by MyTransformation, so
                    ' mat2d plays no part for them.
                    Dim CopyEnt As Entity = CType(ent.Clone, Entity)
                    CopyEnt.TransformBy(MyTransformation)
                    ' Meshes, solids and surfaces get the current solid colour; every other type
                    ' gets the drawing colour.
                    If TypeOf ent Is Mesh Or TypeOf ent Is Solid Or TypeOf ent Is Solid3D Or TypeOf ent Is Surface Then
                        Me.AddAndRefresh(CopyEnt, m_CurrentLayer, m_CurrentSolidColor)
                    Else
                        Me.AddAndRefresh(CopyEnt, m_CurrentLayer, m_CurrentColor)
                    End If
                    Transformed = True
                End If
            End If
        Next EntityIndex
        ' The result is True only if something was copied and the handler never ran.
        Tranform2DSelectedObjects = Transformed And Not HadError
        Exit Function
PROC_ERR:
        Call ShowErrorMessage(Err.Description, "Function Tranform2DSelectedObjects", "DraftingViewportLayout.vb")
        HadError = True
        Resume Next
    End Function
    Private Sub DoMirror(ByVal MirrorLine As Line)
        On Error GoTo PROC_ERR
        Dim MoveTransformation As New Transformation
        Dim MirrorVector As New Vector3D
        Dim Lwt As Short = 0
        PushUndo()
        ' The real-coordinate mirror line drives the Transformation, while the line as passed
        ' supplies the working-plane endpoints for mat2d.
        Dim LocalMirrorLine As Line = GetRealPlaneLine(CType(MirrorLine.Clone, Line))
        bPauseUndo = True
        Dim mat2d(3, 3) As Double
        oMath.MATidn(mat2d)
        ' Lwt is passed as 0 to the matrix builder, which composes the mirror onto the identity
        ' set by MATidn.
        oMath.Mirror2dMat(MirrorLine.StartPoint.X, MirrorLine.StartPoint.Y, MirrorLine.EndPoint.X, MirrorLine.EndPoint.Y, Lwt, mat2d)
        Dim MirrorDirection As Vector3D = New Vector3D(LocalMirrorLine.StartPoint, LocalMirrorLine.EndPoint)
        ' The plane contains the mirror line and the working-plane normal, so reflecting across it
        ' flips points within the working plane about that line.
        Dim P1 As New Plane(LocalMirrorLine.StartPoint, MirrorDirection, mPlane.AxisZ)
        MoveTransformation.Mirror(P1)
        ' Mirror never deletes the source entities, and the result is ignored, so the mirrored
        ' copies are added beside them.
        Tranform2DSelectedObjects(mat2d, MoveTransformation)
        bPauseUndo = False
        Exit Sub
PROC_ERR:
        Call ShowErrorMessage(Err.Description, "Sub DoMirror", "DraftingViewportLayout.vb")
        Resume Next
    End Sub
    Private Sub DoMove(ByVal MoveLine As Line)
        On Error GoTo PROC_ERR
        Dim MoveTransformation As New Transformation
        Dim MoveVectorX As Double
        Dim MoveVectorY As Double
        Dim MoveVectorZ As Double
        Dim Lwt As Short = 0
        PushUndo()
        bPauseUndo = True
        ' The first displacement is in working-plane coordinates and feeds mat2d. For example, a
        ' line from (0,0) to (10,5) gives a translation of (10,5).
        MoveVectorX = MoveLine.EndPoint.X - MoveLine.StartPoint.X
        MoveVectorY = MoveLine.EndPoint.Y - MoveLine.StartPoint.Y
        MoveVectorZ = MoveLine.EndPoint.Z - MoveLine.StartPoint.Z
        Dim mat2d(3, 3) As Double
        oMath.MATidn(mat2d)
        oMath.Move2dMat(MoveVectorX, MoveVectorY, Lwt, mat2d)
        Dim LocalMoveLine As Line = CType(MoveLine.Clone, Line)
        LocalMoveLine = GetRealPlaneLine(LocalMoveLine)
        ' The same line taken to real coordinates gives the displacement for the Transformation,
        ' so both arguments describe one motion.
        MoveVectorX = LocalMoveLine.EndPoint.X - LocalMoveLine.StartPoint.X
        MoveVectorY = LocalMoveLine.EndPoint.Y - LocalMoveLine.StartPoint.Y
        MoveVectorZ = LocalMoveLine.EndPoint.Z - LocalMoveLine.StartPoint.Z
        MoveTransformation.Translation(MoveVectorX, MoveVectorY, MoveVectorZ)
        ' A move is a copy followed by deleting the originals, which stay selected. They are
        ' deleted only if every copy succeeded, so a failed move leaves them in place.
        If Tranform2DSelectedObjects(mat2d, MoveTransformation) = True Then
            If KeepOriginal = False Then
                Call DeleteSelectedEntities()
            Else
                ' With KeepOriginal the originals stay, and the viewport goes back to pick
                ' selection with the Alt state cleared.
                AltKeyPressed = False
                Me.CommandSelectByPick = True
            End If
        End If
        bPauseUndo = False
        Exit Sub
PROC_ERR:
        Call ShowErrorMessage(Err.Description, "Sub DoMove", "DraftingViewportLayout.vb")
        Resume Next
    End Sub
    ''' <summary>
    ''' Adds an untransformed clone of each selected entity on the current layer. Unlike the
    ''' transform path, each clone keeps its original's layer and colour. The result is True if at
    ''' least one clone was added. The error handler resumes without changing the result.
    ''' </summary>
    Private Function DuplicateSelected() As Boolean
        Dim ent As Entity
        On Error GoTo PROC_ERR
        Dim Duplicated As Boolean = False
        For i As Integer = 0 To Me.Entities.Count - 1
            Dim MyEntity As Entity = Me.Entities(i)
            Dim LayerName As String = GetLayerName(MyEntity)
            If MyEntity.Selected = True And LayerName = m_CurrentLayer Then
                ent = CType(MyEntity.Clone, Entity)
                AddAndRefresh(ent, LayerName, MyEntity.Color)
                Duplicated = True
            End If
        Next i
        DuplicateSelected = Duplicated
        Exit Function
PROC_ERR:
        Call ShowErrorMessage(Err.Description, "Function DuplicateSelected", "DraftingViewportLayout.vb")
        Resume Next
    End Function
    Private Sub DoCopy(ByVal MoveLine As Line)
        On Error GoTo PROC_ERR
        Dim MoveTransformation As New Transformation
        Dim MoveVectorX As Double
        Dim MoveVectorY As Double
        Dim MoveVectorZ As Double
        Dim Lwt As Short = 0
        PushUndo()
        bPauseUndo = True
        MoveVectorX = MoveLine.EndPoint.X - MoveLine.StartPoint.X
        MoveVectorY = MoveLine.EndPoint.Y - MoveLine.StartPoint.Y
        MoveVectorZ = MoveLine.EndPoint.Z - MoveLine.StartPoint.Z
        Dim mat2d(3, 3) As Double
        oMath.MATidn(mat2d)
        oMath.Move2dMat(MoveVectorX, MoveVectorY, Lwt, mat2d)
        Dim LocalMoveLine As Line = CType(MoveLine.Clone, Line)
        LocalMoveLine = GetRealPlaneLine(LocalMoveLine)
        MoveVectorX = LocalMoveLine.EndPoint.X - LocalMoveLine.StartPoint.X
        MoveVectorY = LocalMoveLine.EndPoint.Y - LocalMoveLine.StartPoint.Y
        MoveVectorZ = LocalMoveLine.EndPoint.Z - LocalMoveLine.StartPoint.Z
        MoveTransformation.Translation(MoveVectorX, MoveVectorY, MoveVectorZ)
        ' The copies are detected by the change in entity count, so the transform's return value
        ' is not needed here.
        Dim OriginCount As Integer = Me.Entities.Count
        Tranform2DSelectedObjects(mat2d, MoveTransformation)
        If OriginCount <> Me.Entities.Count Then
            ClearAllSelection()
            Invalidate()
            ' This loop relies on the new entities being appended, which places them at indexes
            ' OriginCount and above. Only those on the current layer are reselected.
            For i As Integer = OriginCount To Me.Entities.Count - 1
                Dim MyEntity As Entity = Me.Entities(i)
                Dim LayerName As String = GetLayerName(MyEntity)
                If LayerName = m_CurrentLayer Then
                    MyEntity.Selected = True
                End If
            Next i

            ClearPoints()
            Invalidate()
            EndTextBoxes()
            ' The command state is reset, then CommandCopy is set again and points is seeded with
            ' the real end of the move line, so the next copy step starts from where this one
            ' ended.
            ClearAll()
            CommandCopy = True
            ClearPoints()
            points.Add(LocalMoveLine.EndPoint)
            StartTextBoxes()
            ' Selection is disabled so the next click places another copy instead of changing the
            ' selection.
            DisableSelection()
        Else
            ' When nothing was added, the copy command is ended and the selection and entered
            ' points are cleared.
            ClearAllSelection()
            ClearAll()
            ClearPoints()
            EndTextBoxes()
        End If

        bPauseUndo = False
        Exit Sub
PROC_ERR:
        Call ShowErrorMessage(Err.Description, "Sub DoCopy", "DraftingViewportLayout.vb")
        Resume Next
    End Sub
    Private Sub DoRotate(ByVal RotPoint As Point3D, ByVal Angle As Double)
        On Error GoTo PROC_ERR
        Dim MoveTransformation As New Transformation
        Dim MoveVector As New Vector3D
        Dim Lwt As Short = 0
        PushUndo()
        bPauseUndo = True
        Dim mat2d(3, 3) As Double
        oMath.MATidn(mat2d)
        ' Angle is in degrees: Rot2dMat uses it directly, while the Transformation converts it to
        ' radians first. The pivot is in working-plane coordinates.
        oMath.Rot2dMat(Angle, RotPoint.X, RotPoint.Y, Lwt, mat2d)
        Dim LocalMoveLine As Point3D = CType(RotPoint.Clone, Point3D)
        LocalMoveLine = GetRealPlanePoint(LocalMoveLine)
        MoveVector = New Vector3D(LocalMoveLine.X, LocalMoveLine.Y)
        ' The 3D rotation turns about the working-plane normal through the pivot in real
        ' coordinates. This matches the 2D rotation about the same point, for example 90 degrees
        ' about (5,5).
        MoveTransformation.Rotation(oMath.DegreesToRadians(Angle), mPlane.AxisZ, LocalMoveLine)
        ' As in DoMove, the originals are deleted only when every rotated copy succeeded and
        ' KeepOriginal is off.
        If Tranform2DSelectedObjects(mat2d, MoveTransformation) = True Then
            If KeepOriginal = False Then
                Call DeleteSelectedEntities()
            Else
                AltKeyPressed = False
                Me.CommandSelectByPick = True
            End If
        End If
        bPauseUndo = False
        Exit Sub
PROC_ERR:
        Call ShowErrorMessage(Err.Description, "Sub DoRotate", "DraftingViewportLayout.vb")
        Resume Next
    End Sub
End Class
End Namespace
