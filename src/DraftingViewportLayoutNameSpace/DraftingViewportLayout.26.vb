' Works on the Eyeshot entity list of a drafting viewport. It maps points, lines and vectors
' between world axes and the working plane held in mPlane. It hides selected solids while
' collecting their outline paths into HidenEntitiesVertices, saves and reapplies per-entity
' transparency, visibility and selectability, and clears section results. It also cuts one solid
' out of the current layer's meshes and solids. Most methods choose entities by m_CurrentLayer
' plus either the selection or the alpha m_TransparentA. PushTransparent must run before
' PopTransparent, and DoShowAll undoes DoHide and the last section by way of ClearLastSection and
' ClearSectionEntities.
Imports devDept.Eyeshot
Imports devDept.Eyeshot.Entities

Imports devDept.Graphics

Imports devDept.Geometry
Imports EdgeGrinding.solsaFen
Namespace DraftingViewportLayoutNameSpace
Partial Friend Class DraftingViewportLayout
    Inherits devDept.Eyeshot.ViewportLayout

    '********************************************************************************************
    Public Function GetSelectedObjectsCenter() As devDept.Geometry.Point3D

        ' On any error the message is shown and execution resumes at the statement after the
        ' failing one, so a partly built result can still be returned; every method with this
        ' handler behaves the same way.
        On Error GoTo ErrHandler

        Dim MyCenter As New Point3D
        Dim SelectionMin As New Point3D

        ' Starting at Point3D.MaxValue lets every smaller coordinate replace it; with no selected
        ' entity on the current layer the result stays at Point3D.MaxValue.
        SelectionMin = Point3D.MaxValue

        Dim i As Integer
        For i = 0 To Me.Entities.Count - 1
            Dim e As devDept.Eyeshot.Entities.Entity = Me.Entities(i)
            Dim LayerName As String = GetLayerName(e)
            ' The result is the per-axis minimum of the BoxMin corners of selected entities on the
            ' current layer, not their midpoint. For example, boxes with minima (1,5,0) and
            ' (3,2,-1) give (1,2,-1), and each axis is taken independently.
            If (e.Selected) And (LayerName = m_CurrentLayer) Then
                If SelectionMin.X > e.BoxMin.X Then
                    SelectionMin.X = e.BoxMin.X
                End If
                If SelectionMin.Y > e.BoxMin.Y Then
                    SelectionMin.Y = e.BoxMin.Y
                End If
                If SelectionMin.Z > e.BoxMin.Z Then
                    SelectionMin.Z = e.BoxMin.Z
                End If

            End If
        Next

        ' Copies the coordinates into a new point instead of returning SelectionMin itself.
        MyCenter.X = SelectionMin.X
        MyCenter.Y = SelectionMin.Y
        MyCenter.Z = SelectionMin.Z

        GetSelectedObjectsCenter = MyCenter

        Exit Function
ErrHandler:
        ShowErrorMessage(Err.Description, "Function GetSelectedObjectsCenter", "DraftingViewportLayout.vb")
        Resume Next
    End Function

    '***************************************************************************************
    Private Function GetWorkingPlanePoint(ByVal MyPoint As Geometry.Point3D) As devDept.Geometry.Point3D

        On Error GoTo ErrHandler

        Dim ReturnPoint As Point3D = New Point3D
        ' XY returns a copy unchanged. YZ and ZX are cyclic swaps of the axes, so with YZ the
        ' point (1,2,3) becomes (2,3,1) and with ZX it becomes (3,1,2). The in-plane coordinates
        ' thus always land in X and Y.
        If mPlane = Geometry.Plane.XY Then
            ReturnPoint = MyPoint.Clone
        ElseIf mPlane = Geometry.Plane.YZ Then
            ReturnPoint.X = MyPoint.Y
            ReturnPoint.Y = MyPoint.Z
            ReturnPoint.Z = MyPoint.X
        ElseIf mPlane = Geometry.Plane.ZX Then
            ReturnPoint.X = MyPoint.Z
            ReturnPoint.Y = MyPoint.X
            ReturnPoint.Z = MyPoint.Y
        Else
            ' Any other plane is handled by a rotation built from mPlane to the XY plane and
            ' applied to a copy, so the caller's point is not changed.
            ReturnPoint = MyPoint.Clone
            Dim TempTransformation As New Transformation
            TempTransformation.Rotation(mPlane, Geometry.Plane.XY)
            ReturnPoint.TransformBy(TempTransformation)
        End If

        GetWorkingPlanePoint = ReturnPoint

        Exit Function
ErrHandler:
        ShowErrorMessage(Err.Description, "Function GetWorkingPlanePoint", "DraftingViewportLayout.vb")
        Resume Next
    End Function

    '**************************************************************************************
    'get the object coord respect visualization plane
    Private Sub GetWorkingPlaneXYZ(ByRef x As Double, ByRef y As Double, ByRef z As Double)

        On Error GoTo ErrHandler

        ' The ByRef parameters are packed into a point, mapped into working-plane coordinates, and
        ' written back into the caller's variables.
        Dim MyPoint As New Point3D(x, y, z)

        MyPoint = GetWorkingPlanePoint(MyPoint)

        x = MyPoint.X
        y = MyPoint.Y
        z = MyPoint.Z

        Exit Sub
ErrHandler:
        ShowErrorMessage(Err.Description, "Sub GetWorkingPlaneXYZ", "DraftingViewportLayout.vb")
        Resume Next
    End Sub

    '**************************************************************************************
    Private Sub GetRealPlaneXYZ(ByRef x As Double, ByRef y As Double, ByRef z As Double)
        On Error GoTo ErrHandler
        ' The mirror of GetWorkingPlaneXYZ: it maps through GetRealPlanePoint and overwrites the
        ' caller's three variables.
        Dim MyPoint As New Point3D(x, y, z)

        MyPoint = GetRealPlanePoint(MyPoint)

        x = MyPoint.X
        y = MyPoint.Y
        z = MyPoint.Z

        Exit Sub
ErrHandler:
        ShowErrorMessage(Err.Description, "Sub GetRealPlaneXYZ", "DraftingViewportLayout.vb")
        Resume Next

    End Sub

    '**************************************************************************************
    Public Function GetRealVector(ByVal x As Double, ByVal y As Double, ByVal z As Double) As devDept.Geometry.Vector3D

        On Error GoTo ErrHandler

        Dim MyPoint1, MyPoint2 As Point3D
        ' Both the origin and the tip are mapped and the vector is taken between them. Any offset
        ' the mapping adds to both points therefore cancels, and only the direction and length
        ' survive.
        MyPoint1 = New Point3D(0, 0, 0)
        MyPoint2 = New Point3D(x, y, z)
        MyPoint1 = GetRealPlanePoint(MyPoint1)
        MyPoint2 = GetRealPlanePoint(MyPoint2)
        GetRealVector = New devDept.Geometry.Vector3D(MyPoint1, MyPoint2)

        Exit Function
ErrHandler:
        ShowErrorMessage(Err.Description, "Function GetRealVector", "DraftingViewportLayout.vb")
        Resume Next
    End Function

    '**************************************************************************************
    Private Function GetWorkingPlaneLine(ByVal MyLine As Eyeshot.Entities.Line) As Eyeshot.Entities.Line

        On Error GoTo ErrHandler

        Dim p1 As devDept.Geometry.Point3D
        Dim p2 As devDept.Geometry.Point3D

        ' Each endpoint goes through the same mapping as a single point, and a new Line is built,
        ' so the input line is left as it was.
        p1 = GetWorkingPlanePoint(MyLine.StartPoint)
        p2 = GetWorkingPlanePoint(MyLine.EndPoint)

        GetWorkingPlaneLine = New Eyeshot.Entities.Line(p1, p2)

        Exit Function
ErrHandler:
        ShowErrorMessage(Err.Description, "Function GetWorkingPlaneLine", "DraftingViewportLayout.vb")
        Resume Next
    End Function

    Private Function GetVectorTransformation(ByVal p1 As devDept.Geometry.Point3D, _
                                      ByVal p2 As devDept.Geometry.Point3D) As devDept.Geometry.Transformation
        '***************************************************************************************
        Dim LastPlane As Geometry.Plane = mPlane
        ' mPlane is switched in turn to XY, YZ and ZX so that GetWorkingPlanePoint projects p1 and
        ' p2 into each plane. It is put back to LastPlane before returning, and callers rely on
        ' that restore.
        mPlane = Geometry.Plane.XY

        Dim Angle As Single
        Dim MyTransformation, MyTransformation1, MyTransformation2 As Geometry.Transformation

        Dim mp1 As devDept.Geometry.Point3D
        Dim mp2 As devDept.Geometry.Point3D

        mp1 = GetWorkingPlanePoint(p1)
        mp2 = GetWorkingPlanePoint(p2)
        ' Angle is filled by LineInclination from the projected endpoints, in X/Y order of the
        ' working plane. It is then converted with DegreesToRadians to build a rotation about Z.
        oMath.LineInclination(mp2.X, mp2.Y, mp1.X, mp1.Y, Angle)
        MyTransformation = New Geometry.Transformation
        MyTransformation.Rotation(oMath.DegreesToRadians(Angle), Geometry.Vector3D.AxisZ)

        mPlane = Geometry.Plane.YZ
        mp1 = GetWorkingPlanePoint(p1)
        mp2 = GetWorkingPlanePoint(p2)
        ' In YZ the working X and Y hold world Y and Z, so this inclination drives a rotation
        ' about the X axis.
        oMath.LineInclination(mp2.X, mp2.Y, mp1.X, mp1.Y, Angle)
        MyTransformation1 = New Geometry.Transformation
        MyTransformation1.Rotation(oMath.DegreesToRadians(Angle), Geometry.Vector3D.AxisX)

        mPlane = Geometry.Plane.ZX
        mp1 = GetWorkingPlanePoint(p1)
        mp2 = GetWorkingPlanePoint(p2)
        ' In ZX the working X and Y hold world Z and X. The angle is offset by 90 degrees before
        ' it becomes a rotation about the Y axis.
        oMath.LineInclination(mp2.X, mp2.Y, mp1.X, mp1.Y, Angle)
        MyTransformation2 = New Geometry.Transformation
        MyTransformation2.Rotation(oMath.DegreesToRadians(Angle - 90), Geometry.Vector3D.AxisY)

        mPlane = LastPlane
        ' The three rotations are combined in the order Z, X, Y. Transformation products are not
        ' commutative, so changing this order gives a different result.
        Return MyTransformation * MyTransformation1 * MyTransformation2

    End Function

    Private Sub SaveHiddenEntitiesVertices(ByVal MySolid As Eyeshot.Entities.Solid, ByVal MySectionPlane As Geometry.Plane)
        Dim SolidFace As New Eyeshot.Entities.LinearPath
        Dim FaceContourArray() As Eyeshot.Entities.LinearPath
        Dim PortionIndex As Integer, FaceIndex As Integer
        Dim CollIndex As Integer, ArrayIndex As Integer
        ' Paths with more than this many vertices are not stored; this limit applies to each
        ' contour and to each face path.
        Const RARELYVISIBLE As Integer = 50
        '****************************************************
        On Error GoTo ErrHandler
        '****************************************************
        'save objects vertices 
        '****************************************************
        If Not MySolid Is Nothing Then

            PortionIndex = 0
            ' PortionIndex advances with the For Each, so MySolid.Portions(PortionIndex) is always
            ' the portion currently being enumerated.
            For Each currentPortion As Eyeshot.Entities.Solid.Portion In MySolid.Portions

                SolidFace = New devDept.Eyeshot.Entities.LinearPath()
                ReDim FaceContourArray(0)

                For FaceIndex = 0 To MySolid.Portions(PortionIndex).Faces.Length - 1

                    ' GetFace fills SolidFace and FaceContourArray for this face. Each qualifying
                    ' path is appended to HidenEntitiesVertices, which is created on first use.
                    MySolid.Portions(PortionIndex).GetFace(FaceIndex, SolidFace, FaceContourArray)

                    If HidenEntitiesVertices Is Nothing Then
                        HidenEntitiesVertices = New List(Of Entities.LinearPath)
                    End If

                    'Contour
                    If Not FaceContourArray Is Nothing Then
                        For CollIndex = 0 To FaceContourArray.Length - 1
                            If FaceContourArray(CollIndex).Vertices.Count > RARELYVISIBLE Then
                                'not saved
                            Else
                                ' Only contours of at most RARELYVISIBLE vertices are kept; for
                                ' example, a 40-vertex contour is stored and a 60-vertex one is
                                ' skipped.
                                HidenEntitiesVertices.Add(FaceContourArray(CollIndex))
                            End If
                        Next
                    End If

                    'Section Face
                    If Not SolidFace Is Nothing Then
                        'not saved
                        If SolidFace.Vertices.Count > RARELYVISIBLE Then
                        Else
                            HidenEntitiesVertices.Add(SolidFace)
                        End If
                    End If
                Next
                PortionIndex = PortionIndex + 1
            Next
            '***********************************************************
            'determine section entities and save vertices
            '***********************************************************
            If (MySectionPlane) Is Nothing Then
            Else
                Dim SolidMesh As Entities.Mesh
                SolidMesh = MySolid.ConvertToMesh(True).Clone()
                ' With a section plane, the solid is converted to a mesh copy and cut with the
                ' plane equation, and every resulting curve is appended. DoHide passes Nothing, so
                ' this branch runs only for callers that supply a plane.
                Dim MySectionCurves() As Entities.ICurve = SolidMesh.Section(MySectionPlane.Equation)
                Dim Temp As devDept.Eyeshot.Entities.Entity
                For Each Temp In MySectionCurves
                    HidenEntitiesVertices.Add(Temp)
                Next
            End If
        End If
        Exit Sub
ErrHandler:
        ' Unlike the other methods, errors here are skipped silently with no message, and
        ' execution continues at the next statement.
        Resume Next
    End Sub

    Public Sub ClearLastSection()

        ' A SectionSolidIndex of -1 means no section is active, so there is nothing to undo.
        If SectionSolidIndex = -1 Then Exit Sub

        ' The bound check protects against the entity list having shrunk since the index was
        ' stored. The section solid is made visible, fully opaque (alpha 255 with its RGB kept)
        ' and selectable again.
        If SectionSolidIndex < Me.Entities.Count Then
            Me.Entities(SectionSolidIndex).Visible = True
            Dim actualColor As Color = Me.Entities(SectionSolidIndex).Color
            Me.Entities(SectionSolidIndex).Color = Color.FromArgb(255, actualColor.R, actualColor.G, actualColor.B)
            Me.Entities(SectionSolidIndex).Selectable = True
        End If

        ' The generated section entities are removed before the section state is reset, so later
        ' calls start from an empty section.
        ClearSectionEntities()

        SectionSolidIndex = -1
        SectionSolid = Nothing
        LastTransformation = Nothing
        SectionPlane = Nothing

    End Sub

    Public Sub ClearSectionEntities()
        '********************************************************************************
        Dim MustBeDeleted As Boolean
        '********************************************************************************
        On Error GoTo ErrHandler

        ' The selection is cleared first because DeleteSelected removes every selected entity.
        ' Only the entities marked below may be selected at that point.
        Me.Entities.ClearSelection()
        For i As Integer = 0 To Me.Entities.Count - 1
            Dim e As devDept.Eyeshot.Entities.Entity = Me.Entities(i)
            If TypeOf e.EntityData Is CustomData Then
                Dim MyData As CustomData = e.EntityData
                Dim TempData As String = MyData.Data
                '*************************************************
                'delete HiddenEntitiesVertices
                '*************************************************
                If TempData = ToDeleteDataString Then
                    MustBeDeleted = True
                    e.Selectable = True
                    e.Selected = True
                End If
            End If

        Next
        ' Regen and Invalidate run only when at least one entity was marked, so a call with
        ' nothing to delete does not redraw.
        If MustBeDeleted Then
            Me.Entities.DeleteSelected()
            Me.Entities.Regen(Nothing)
            Me.Invalidate()
        End If
        Exit Sub
ErrHandler:
        ShowErrorMessage(Err.Description, "Sub ClearSectionEntities", "DraftingViewportLayout.vb")
        Resume Next

    End Sub

    '********************************************************************************

    '********************************************************************************
    Public Sub PushTransparent()
        '********************************************************************************
        Dim Temp As Eyeshot.Entities.Entity
        Dim TempColor As Color
        '********************************************************************************
        On Error GoTo ErrHandler
        '********************************************************************************
        PushCount = Me.Entities.Count
        ' An empty entity list leaves the three flag arrays as Nothing and PushCount as 0.
        If PushCount = 0 Then
            IsTransparent = Nothing
            IsNotVisible = Nothing
            IsNotSelectable = Nothing
        Else
            ' One flag per entity index is kept in each array; the arrays must stay index-aligned
            ' with Me.Entities for PopTransparent.
            ReDim IsTransparent(PushCount - 1)
            ReDim IsNotVisible(PushCount - 1)
            ReDim IsNotSelectable(PushCount - 1)

            For i = 0 To PushCount - 1
                Temp = Me.Entities(i)
                ' Entities painted with m_PlaneColor are skipped and keep all flags False. A
                ' transparent state is recorded only when the alpha equals m_TransparentA exactly.
                If Temp.Color <> CType(m_PlaneColor, Color) Then
                    TempColor = Temp.Color
                    If TempColor.A = m_TransparentA Then IsTransparent(i) = True
                    If Not Temp.Visible Then IsNotVisible(i) = True
                    If Not Temp.Selectable Then IsNotSelectable(i) = True
                End If
            Next
        End If

        Exit Sub
ErrHandler:
        ShowErrorMessage(Err.Description, "Sub PushTransparent", "DraftingViewportLayout.vb")
        Resume Next

    End Sub

    '********************************************************************************
    Public Sub PopTransparent()
        '********************************************************************************
        Dim Temp As Eyeshot.Entities.Entity
        Dim ExistChanges As Boolean			'denote Changes after that PushTransparent To rebuild last situation
        '********************************************************************************
        On Error GoTo ErrHandler
        '********************************************************************************
        If PushCount <> Me.Entities.Count Then
            ' entities may have been added or deleted, so do not restore
        Else
            For i = 0 To PushCount - 1
                Temp = Me.Entities(i)
                ' Only recorded states are reapplied: alpha m_TransparentA with the current RGB,
                ' hidden, or unselectable. An entity that was opaque at push time is left as it is
                ' now.
                If IsTransparent(i) Then
                    Temp.Color = Color.FromArgb(m_TransparentA, Temp.Color.R, Temp.Color.G, Temp.Color.B)
                    ExistChanges = True
                End If
                If IsNotVisible(i) Then
                    Temp.Visible = False
                    ExistChanges = True
                End If
                If IsNotSelectable(i) Then
                    Temp.Selectable = False
                    ExistChanges = True
                End If
            Next
        End If
        ' The snapshot is discarded whether or not it was applied, so each PushTransparent serves
        ' one PopTransparent only.
        IsTransparent = Nothing
        IsNotVisible = Nothing
        IsNotSelectable = Nothing
        PushCount = 0
        If ExistChanges Then
            Me.Invalidate()
        End If

        Exit Sub
ErrHandler:
        ShowErrorMessage(Err.Description, "Sub PopTransparent", "DraftingViewportLayout.vb")
        Resume Next

    End Sub

    '********************************************************************************
    Public Sub DoHide()
        '********************************************************************************
        Dim TempLine As New Entities.LinearPath
        Const RARELYVISIBLE As Integer = 50
        Dim i As Integer
        Dim MySolid As Entities.Solid = Nothing
        '********************************************************************************
        On Error GoTo ErrHandler
        '********************************************************************************
        For i = 0 To Me.Entities.Count - 1
            'note array index goes from 0
            Dim e As devDept.Eyeshot.Entities.Entity = Me.Entities(i)

            Dim LayerName As String = GetLayerName(e)
            ' Each selected entity on the current layer is faded to alpha m_TransparentA, made
            ' unselectable and deselected. An entity that is not selected, or is on another layer,
            ' is left untouched.
            If (e.Selected) And (LayerName = m_CurrentLayer) Then
                e.Color = Color.FromArgb(m_TransparentA, e.Color.R, e.Color.G, e.Color.B)
                e.Selectable = False
                e.Selected = False

                If TypeOf e Is Eyeshot.Entities.Mesh Then
                    ' Meshes and solids are turned into a solid whose faces
                    ' SaveHiddenEntitiesVertices then collects. A solid goes through a mesh and
                    ' back first.
                    MySolid = CType(CType(e, Eyeshot.Entities.Mesh).ConvertToSolid().Clone(), Eyeshot.Entities.Solid)
                ElseIf TypeOf e Is Eyeshot.Entities.Solid Then
                    MySolid = CType(e, Entities.Solid).ConvertToMesh(True).ConvertToSolid
                ElseIf TypeOf e Is Eyeshot.Entities.Surface Then
                    If HidenEntitiesVertices Is Nothing Then
                        HidenEntitiesVertices = New List(Of Entities.LinearPath)
                    End If
                    MySolid = Nothing
                    Dim StartMesh As Entities.Surface = e
                    ' A surface stores its vertices directly as one LinearPath when it has no more
                    ' than RARELYVISIBLE of them. MySolid stays Nothing, so the following save
                    ' call adds nothing for it.
                    If StartMesh.Vertices.Count > RARELYVISIBLE Then
                    Else
                        TempLine = New Entities.LinearPath(StartMesh.Vertices)
                        HidenEntitiesVertices.Add(TempLine)
                    End If
                Else
                    MySolid = Nothing
                End If

                ' Nothing is passed as the section plane, so only face and contour paths are
                ' saved, with no section curves.
                SaveHiddenEntitiesVertices(MySolid, Nothing)
            End If
        Next
        ' Redraws once after the whole loop instead of once per entity.
        Me.Invalidate()

        Exit Sub
ErrHandler:
        ShowErrorMessage(Err.Description, "Sub DoHide", "DraftingViewportLayout.vb")
        Resume Next
    End Sub

    '********************************************************************************
    Public Sub DoShowAll()
        '********************************************************************************
        On Error GoTo ErrHandler
        '********************************************************************************
        ClearAll()
        If Not HidenEntitiesVertices Is Nothing Then
            HidenEntitiesVertices.Clear()
        End If

        ClearLastSection()

        For i = 0 To Me.Entities.Count - 1
            'note array index goes from 0
            Dim e As devDept.Eyeshot.Entities.Entity = Me.Entities(i)

            ' Plane-coloured entities are skipped. Any other entity that is hidden or unselectable
            ' becomes visible, selectable and opaque. A visible, selectable but transparent entity
            ' keeps its transparency.
            If e.Color <> CType(m_PlaneColor, Color) Then
                If Not e.Visible Or Not e.Selectable Then
                    e.Visible = True
                    e.Selectable = True
                    e.Color = Color.FromArgb(255, e.Color.R, e.Color.G, e.Color.B)
                End If
            End If
        Next

        ' Regen follows the property changes so that the display reflects the new visibility and
        ' colours.
        Me.Entities.Regen(Nothing)
        Me.Invalidate()

        Exit Sub
ErrHandler:
        ShowErrorMessage(Err.Description, "Sub DoShowAll", "DraftingViewportLayout.vb")
        Resume Next
    End Sub

    '*************************************************************************************
    Private Function RemoveMaterial(ByVal InSolid As Eyeshot.Entities.Solid) As Boolean
        '*************************************************************************************
        Dim ResultSolidDifference() As Eyeshot.Entities.Solid = Nothing
        Dim ResultSolidIntersection() As Eyeshot.Entities.Solid = Nothing
        ' Sized to Entities.Count + 1 because slots are filled from index 1. Index 0 is never
        ' used, and at most Count originals can be recorded.
        Dim MySelection(Me.Entities.Count) As Eyeshot.Entities.Entity
        Dim Temp As Eyeshot.Entities.Entity
        Dim TempMesh As Eyeshot.Entities.Mesh
        Dim TempSolid As Eyeshot.Entities.Solid
        Dim MySelectedMesh As Eyeshot.Entities.Solid
        '*************************************************************************************
        On Error GoTo ErrHandler
        '*************************************************************************************
        If (Not OptionRemoveMaterial) And (OptionUseRemoveMaterial) Then
        Else

            ' The cutting tool is rebuilt as a solid through a mesh round trip, and the same tool
            ' is used against every target.
            MySelectedMesh = InSolid.ConvertToMesh(True).ConvertToSolid()
            Dim count As Integer = 0
            ' The For bound is evaluated once, so result solids appended by AddRange during the
            ' loop are not visited again.
            For i = 0 To Me.Entities.Count - 1
                'note array index goes from 0
                Temp = Me.Entities(i)

                Dim LayerName As String = GetLayerName(Temp)

                If Temp.Selectable And (LayerName = m_CurrentLayer) Then
                    '*************************************************
                    'do not delete HiddenEntitiesVertices
                    '*************************************************
                    If TypeOf Temp.EntityData Is CustomData Then
                        Dim MyData As CustomData = Temp.EntityData
                        Dim TempData As String = MyData.Data
                        ' Generated entities marked with ToDeleteDataString are never used as cut
                        ' targets.
                        If TempData = ToDeleteDataString Then
                            Continue For
                        End If
                    End If
                    '*************************************************
                    If TypeOf Temp Is Eyeshot.Entities.Mesh Then
                        TempMesh = CType(Temp, Eyeshot.Entities.Mesh)
                        TempSolid = CType(TempMesh.ConvertToSolid().Clone(), Eyeshot.Entities.Solid)
                    ElseIf TypeOf Temp Is Eyeshot.Entities.Solid Then
                        TempSolid = CType(CType(Temp, Entities.Solid).ConvertToMesh(True).ConvertToSolid().Clone(), Eyeshot.Entities.Solid)
                    Else
                        TempSolid = Nothing
                    End If

                    If TempSolid Is Nothing Then
                    Else
                        Dim Done As Boolean = False
                        ' A non-Nothing difference counts as success. The original is recorded for
                        ' later removal and the pieces are added on the current layer with
                        ' m_CurrentSolidColor.
                        ResultSolidDifference = Eyeshot.Entities.Solid.Difference(Of Eyeshot.Entities.Solid)(TempSolid, MySelectedMesh)
                        If ResultSolidDifference Is Nothing Then
                        Else
                            'delete material working with solid
                            Done = True
                            count = count + 1
                            MySelection(count) = Temp
                            Me.Entities.AddRange(ResultSolidDifference, m_CurrentLayer, m_CurrentSolidColor)
                        End If
                        If Done Then
                        Else
                            'retry with the solid rebuilt from its mesh
                            TempSolid = TempSolid.ConvertToMesh(True).ConvertToSolid()
                            If TempSolid Is Nothing Then
                            Else
                                ResultSolidDifference = Eyeshot.Entities.Solid.Difference(Of Eyeshot.Entities.Solid)(TempSolid, MySelectedMesh)
                                If ResultSolidDifference Is Nothing Then
                                Else
                                    ResultSolidIntersection = Eyeshot.Entities.Solid.Intersection(Of Eyeshot.Entities.Solid)(TempSolid, MySelectedMesh)

                                    If ResultSolidIntersection Is Nothing Then
                                    Else
                                        'add to selection in order to delete after
                                        Done = True
                                        count = count + 1
                                        MySelection(count) = Temp
                                        Me.Entities.AddRange(ResultSolidDifference, m_CurrentLayer, m_CurrentSolidColor)
                                    End If
                                End If
                            End If
                        End If
                    End If
                Else
                    'not in layer
                End If
            Next
            ' The originals are removed only after the loop, so the position-based indexing above
            ' is not disturbed. For example, two cut targets give count 2, remove MySelection(1)
            ' and (2), and return True.
            For i = 1 To count
                Me.Entities.Remove(MySelection(i))
            Next
            Me.Invalidate()
            ' CBool turns any non-zero count into True, so the result shows whether at least one
            ' entity was cut.
            RemoveMaterial = CBool(count)
        End If

        Exit Function
ErrHandler:
        ShowErrorMessage(Err.Description, "Function RemoveMaterial", "DraftingViewportLayout.vb")
        Resume Next

    End Function

End Class
End Namespace
