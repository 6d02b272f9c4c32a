' Snaps a picked point to a tangent on an arc, circle or ellipse, applies typed rotation or
' translation values to the object manipulator, starts a face extrusion, toggles picked edges, and
' builds solids and planar surfaces from curves. Tangent snapping and the manipulator routines
' read state shared across the class: the points list, xNear/yNear with the counter iNearCnt, the
' TextBoxValues array and the manipulator's base transformation. Both manipulator routines end by
' closing text boxes through a branch chosen by CommandManipulatePlane. ExtrudeSelectedFace swaps
' the grid plane, keeping the old one in mBakPlane, and then sets CommandExtrudeSolid and opens
' the text boxes. The extrusion and surface helpers put the outer curve at index 0 and any holes
' after it.
Imports System.Math
Imports devDept
Imports devDept.Eyeshot
Imports devDept.Eyeshot.Entities
Imports devDept.Geometry
Imports devDept.Graphics

Namespace DraftingViewportLayoutNameSpace
Partial Friend Class DraftingViewportLayout
    Inherits devDept.Eyeshot.ViewportLayout

    'Object Manipulator

    Public Sub DoTangent()
        ' Any runtime error jumps to the handler, which reports it and resumes at the statement
        ' after the one that failed.
        On Error GoTo Error_Renamed

        Dim mycount As Integer = points.Count
        ' With no picked points there is nothing to snap.
        If mycount = 0 Then Exit Sub

        Dim mymousePixelCoordinates As System.Drawing.Point
        Dim mypickedPoint As Point3D
        Dim radius1 As Double
        Dim radius2 As Double

        ' Only the last picked point is replaced. current is cloned so that converting it to
        ' working-plane coordinates leaves the shared value untouched.
        Dim myprepoint As Point3D = points.Item(mycount - 1)
        Dim mycurrent As Point3D = current.Clone

        ' The last point's screen position is the pick location. Y is flipped because the mouse
        ' origin is at the top. For example, a height of 600 and p.Y of 100 give a mouse Y of 500.
        Dim p As Point2D = WorldToScreen(myprepoint)
        mymousePixelCoordinates.X = p.X
        mymousePixelCoordinates.Y = Me.Height - p.Y

        ' -1 means nothing lies under that position, and the point is left as it was.
        Dim entUnderMouse As Integer = Get2DEntityUnderMouseCursor(mymousePixelCoordinates)
        Dim Entity As Entity
        Dim cent As Point3D = Nothing
        Dim StPoint As Point3D
        Dim EnPoint As Point3D
        Dim myangle As Double
        Dim PlanarArc As Boolean = False
        Dim xTangent As Double
        Dim yTangent As Double
        Dim Quad As Short
        If entUnderMouse <> -1 Then
            Entity = Entities(entUnderMouse)
            If TypeOf Entity Is Arc Then
                Dim Arc As Arc = Entity
                ' Centre, ends and both points are moved into working-plane coordinates so the
                ' tangent math can use X and Y only. The result goes back through
                ' GetRealPlanePoint with Z set to 0.
                cent = GetWorkingPlanePoint(Arc.Center)
                StPoint = GetWorkingPlanePoint(Arc.StartPoint)
                EnPoint = GetWorkingPlanePoint(Arc.EndPoint)

                ' When start and end coincide (a result of 1), the arc counts as closed and the
                ' on-arc test below is bypassed.
                If oMath.FnSame3DPoint(Arc.StartPoint.X, Arc.StartPoint.Y, Arc.StartPoint.Z,
                                       Arc.EndPoint.X, Arc.EndPoint.Y, Arc.EndPoint.Z) = 1 Then
                    PlanarArc = True
                End If
                radius1 = Arc.Radius
                mypickedPoint = GetWorkingPlanePoint(myprepoint)
                mycurrent = GetWorkingPlanePoint(mycurrent)

                ' iNearCnt counts snaps. Only the first one seeds xNear/yNear from the current
                ' point; later ones pass the last accepted tangent as the near reference.
                iNearCnt = iNearCnt + 1

                If iNearCnt = 1 Then
                    xNear = mycurrent.X
                    yNear = mycurrent.Y
                End If
                ' The arc radius is passed twice, giving equal semi-axes. A Quad of 0 is treated
                ' as no result and leaves the point unchanged.
                oMath.TangentFromPointToCircleAndNearToPoint(mycurrent.X, mycurrent.Y, cent.X, cent.Y, radius1, radius1,
                                                             xNear, yNear, xTangent, yTangent, Quad)


                If Quad <> 0 Then
                    ' A tangent point is accepted only if it lies within the arc's span, unless
                    ' the arc is closed.
                    If oMath.CheckPointOnArc(cent.X, cent.Y, StPoint.X, StPoint.Y, EnPoint.X, EnPoint.Y, xTangent,
                                             yTangent) _
                        Or PlanarArc Then
                        xNear = xTangent
                        yNear = yTangent
                        points.Item(mycount - 1) = GetRealPlanePoint(New Point3D(xTangent, yTangent, 0))
                    End If
                End If
            ElseIf TypeOf Entity Is Circle Then
                Dim Circle As Circle = Entity
                cent = GetWorkingPlanePoint(Circle.Center)
                radius1 = Circle.Radius
                mypickedPoint = GetWorkingPlanePoint(myprepoint)
                mycurrent = GetWorkingPlanePoint(mycurrent)

                iNearCnt = iNearCnt + 1

                If iNearCnt = 1 Then
                    xNear = mycurrent.X
                    yNear = mycurrent.Y
                End If
                oMath.TangentFromPointToCircleAndNearToPoint(mycurrent.X, mycurrent.Y, cent.X, cent.Y, radius1, radius1,
                                                             xNear, yNear, xTangent, yTangent, Quad)


                If Quad <> 0 Then
                    xNear = xTangent
                    yNear = yTangent
                    points.Item(mycount - 1) = GetRealPlanePoint(New Point3D(xTangent, yTangent, 0))
                End If
            ElseIf TypeOf Entity Is Ellipse Then
                Dim Ellipse As Ellipse = Entity
                cent = GetWorkingPlanePoint(Ellipse.Center)
                ' The two ellipse radii go to the same tangent routine that circles use with equal
                ' radii.
                radius1 = Ellipse.RadiusX
                radius2 = Ellipse.RadiusY

                mypickedPoint = GetWorkingPlanePoint(myprepoint)
                mycurrent = GetWorkingPlanePoint(mycurrent)

                iNearCnt = iNearCnt + 1

                If iNearCnt = 1 Then
                    xNear = mycurrent.X
                    yNear = mycurrent.Y
                End If
                oMath.TangentFromPointToCircleAndNearToPoint(mycurrent.X, mycurrent.Y, cent.X, cent.Y, radius1, radius2,
                                                             xNear, yNear, xTangent, yTangent, Quad)


                If Quad <> 0 Then
                    xNear = xTangent
                    yNear = yTangent
                    points.Item(mycount - 1) = GetRealPlanePoint(New Point3D(xTangent, yTangent, 0))
                End If
            End If
        End If
        Exit Sub
Error_Renamed:
        ShowErrorMessage(Err.Description, "Sub DoTangent", "DraftingViewportLayout.vb")
        Resume Next
    End Sub
    ''' <summary>
    ''' The 0-based 4x4 matrix is copied into a 1-based array for oMath.DecomposeMatrix. Row and
    ''' column 0 of myTransf stay unused.
    ''' </summary>
    Private Sub DecomposeTransformationMatrix(ByVal MyTransformation As Transformation,
                                              ByRef thetaX As Double, ByRef thetaY As Double, ByRef thetaZ As Double,
                                              ByRef dx As Double, ByRef dy As Double, ByRef dz As Double)

        Dim aTransf(,) As Double = MyTransformation.Matrix
        Dim i, j As Short
        Dim myTransf(4, 4) As Double

        For i = 1 To 4
            For j = 1 To 4
                myTransf(i, j) = aTransf(i - 1, j - 1)
            Next
        Next

        oMath.DecomposeMatrix(myTransf, thetaX, thetaY, thetaZ, dx, dy, dz)

    End Sub
    ''' <summary>
    ''' Forwards unchanged to DecomposeTransformationMatrix.
    ''' </summary>
    Private Sub DecomposeObjectManipulatorMatrix(ByVal MyTransformation As Transformation,
                                                 ByRef thetaX As Double, ByRef thetaY As Double, ByRef thetaZ As Double,
                                                 ByRef dx As Double, ByRef dy As Double, ByRef dz As Double)
        DecomposeTransformationMatrix(MyTransformation, thetaX, thetaY, thetaZ, dx, dy, dz)

    End Sub

    ''' <summary>
    ''' Clears any existing selection and then selects only entities on m_CurrentLayer. With 10
    ''' entities, 3 of them on that layer, the result is 3.
    ''' </summary>
    Public Function SelectAll() As Integer

        Entities.ClearSelection()

        Dim TotalSelected As Integer = 0

        For i As Integer = 0 To Entities.Count - 1
            Dim ent As Entity = Entities(i)
            Dim LayName As String = GetLayerName(ent)
            If LayName = m_CurrentLayer Then
                ent.Selected = True
                TotalSelected = TotalSelected + 1
            End If
        Next

        Invalidate()

        Return TotalSelected

    End Function

    ''' <summary>
    ''' sAngle is in degrees, and ValReplaceComma reads it so a comma is accepted too.
    ''' </summary>
    Public Sub ObjectManipulatorRotateSelected(ByVal sAngle As String)
        Dim myTransformationMatrix(,) As Double
        Dim myAngle As Double
        Dim myRotationtransformation As Transformation = New Transformation()

        On Error GoTo Err_Renamed
        If ObjectManipulator Is Nothing Then Exit Sub

        myTransformationMatrix = CType(ObjectManipulator.Transformation.Matrix.Clone(), Double(,))

        If sAngle <> "" Then
            myAngle = ValReplaceComma(sAngle)
            ' The rotation is rebuilt only when the typed angle differs from the current axis
            ' rotation by more than 0.01. It is composed with the base transformation, so the
            ' angle is absolute from the base rather than added to the current pose.
            If Abs(myAngle - GetAxisTransformationRotation()) > 0.01 Then
                myRotationtransformation.Rotation(oMath.DegreesToRadians(myAngle), ObjectManipulatoractionAxis, New Point3D(0, 0, 0))
                ObjectManipulator.Transformation = ObjectManipulatorTransformationBase * myRotationtransformation
            End If
        Else
            ' An empty angle writes back the copy taken above, so the manipulator keeps its
            ' current matrix.
            ObjectManipulator.Transformation.Matrix = myTransformationMatrix
        End If

        ' Plane manipulation clears the picked points and the general text boxes; otherwise only
        ' the manipulator's text boxes are closed.
        If CommandManipulatePlane Then
            ClearPoints()
            EndTextBoxes()
        Else
            ObjectManipulatorEndTextBoxes()
        End If

        Exit Sub
Err_Renamed:
        ShowErrorMessage(Err.Description, "Sub ObjectManipulatorRotateSelected", "DraftingViewportLayout.vb")
        Resume Next

    End Sub

    Public Sub ObjectManipulatorTranslateSelected()

        On Error GoTo Err_Renamed
        If ObjectManipulator Is Nothing Then Exit Sub

        Dim i As Integer
        Dim x As Double
        Dim y As Double
        Dim z As Double

        ' Entries 1 to 3 of TextBoxValues are the X, Y and Z offsets. Blank or Nothing entries
        ' stay 0. Typed "5", "" and "2" give a translation of (5, 0, 2) applied on top of the base
        ' transformation.
        If Me.ObjectManipulatoractionType = ObjectManipulator.actionType.OM_TRANSLATION Then

            Dim myTranslationtransformation As Transformation = New Transformation()

            For i = 1 To 3
                If Not TextBoxValues(i) Is Nothing Then
                    If TextBoxValues(i) <> "" Then
                        If i = 1 Then x = ValReplaceComma(TextBoxValues(i))
                        If i = 2 Then y = ValReplaceComma(TextBoxValues(i))
                        If i = 3 Then z = ValReplaceComma(TextBoxValues(i))
                    End If
                End If
            Next

            myTranslationtransformation.Translation(x, y, z)
            ObjectManipulator.Transformation = ObjectManipulatorTransformationBase * myTranslationtransformation

        Else

            ' In this branch each typed value goes straight into the translation column (column 3
            ' of rows 0 to 2), offset by the manipulator's origin position. For example, X typed
            ' as 10 with an origin X of 2 gives 12. Blank entries keep the current value.
            Dim myTransformationMatrix(,) As Double
            myTransformationMatrix = CType(ObjectManipulator.Transformation.Matrix.Clone(), Double(,))
            For i = 1 To 3

                If Not TextBoxValues(i) Is Nothing Then
                    If TextBoxValues(i) <> "" Then
                        myTransformationMatrix((i - 1), 3) = ValReplaceComma(TextBoxValues(i))
                        If i = 1 Then myTransformationMatrix((i - 1), 3) = myTransformationMatrix((i - 1), 3) + ObjectManipulatorOriginPosition.X
                        If i = 2 Then myTransformationMatrix((i - 1), 3) = myTransformationMatrix((i - 1), 3) + ObjectManipulatorOriginPosition.Y
                        If i = 3 Then myTransformationMatrix((i - 1), 3) = myTransformationMatrix((i - 1), 3) + ObjectManipulatorOriginPosition.Z
                    End If
                End If

            Next
            ObjectManipulator.Transformation.Matrix = myTransformationMatrix
        End If

        If CommandManipulatePlane Then
            ClearPoints()
            EndTextBoxes()
        Else
            ObjectManipulatorEndTextBoxes()
        End If

        Exit Sub
Err_Renamed:
        ShowErrorMessage(Err.Description, "Sub ObjectManipulatorTranslateSelected", "DraftingViewportLayout.vb")
        Resume Next
    End Sub

    ''' <summary>
    ''' A Solid is cloned so the original is not altered. Meshes and surfaces are converted with a
    ''' 0.01 tolerance. Any other type exits before an undo step is recorded.
    ''' </summary>
    Public Sub ExtrudeSelectedFace(ByVal MyEnt As Entity, ByVal MyPlane As Plane)

        Dim entSolid As Solid = Nothing
        If TypeOf MyEnt Is Solid Then
            entSolid = CType(CType(MyEnt, Solid).Clone, Solid)
        ElseIf TypeOf MyEnt Is Mesh Then
            entSolid = CType(MyEnt, Mesh).ConvertToSolid()
        ElseIf TypeOf MyEnt Is Surface Then
            entSolid = CType(MyEnt, Surface).ConvertToSolid(0.01, 0.0)
        ElseIf TypeOf MyEnt Is PlanarSurface Then
            entSolid = CType(MyEnt, PlanarSurface).ConvertToSolid(0.01, 0.0)
        Else
            Exit Sub
        End If

        ' The undo step is pushed before ClearAll, so the state before the extrusion can be
        ' restored.
        PushUndo()  'undo
        bIsChanged = True

        ClearAll()

        ' The paths are read from index 1 upward, so slot 0 of both arrays stays unused. Nothing
        ' entries are skipped and leave the matching entity slot Nothing.
        ExtrudefaceLinearPath = GetLinearPathsByPlane(entSolid, MyPlane, False, New System.Drawing.Point(), False)


        ' The previous plane is kept in mBakPlane before the face plane becomes the working and
        ' grid plane.
        mBakPlane = mPlane
        mPlane = MyPlane
        SetGridPlane(mPlane)


        ReDim ExtrudefaceLinearPathEnt(UBound(ExtrudefaceLinearPath))
        For i As Integer = 1 To UBound(ExtrudefaceLinearPath)
            If Not ExtrudefaceLinearPath(i) Is Nothing Then
                Entities.Add(ExtrudefaceLinearPath(i), m_CurrentLayer, m_CurrentColor)
                ' Each path just added is the last entity. It is stored and selected so the
                ' extrusion works on it.
                ExtrudefaceLinearPathEnt(i) = Entities(Entities.Count - 1)
                Entities(Entities.Count - 1).Selected = True
            End If
        Next
        Invalidate()

        ' The manipulator is cancelled and selection is disabled, so typed input goes to the
        ' extrusion. OptionUseRemoveMaterial is set to False before the command starts.
        CancelObjectManipulator()
        SetFocusToMe()
        DisableSelection()

        OptionUseRemoveMaterial = False
        CommandExtrudeSolid = True

        StartTextBoxes()

    End Sub

    Private Sub AddEdgeLine()
        Dim mycount As Integer = 0
        Dim myLine As Line

        ' Temporary highlight entities from the previous call are erased, and ItemsToDelete is
        ' reset to its single slot 0.
        If EdgeLine Is Nothing Then Exit Sub

        EraseItemsToDelete()
        ReDim ItemsToDelete(0)

        ' When EdgeArc holds lines, each of them is toggled instead of EdgeLine.
        If EdgeArc.Count <> 0 Then
            mycount = EdgeArc.Count
            For i = 1 To mycount
                myLine = EdgeArc.Item(i - 1)
                AddLine1(myLine)
            Next
        Else
            AddLine1(EdgeLine)
        End If
        Invalidate()
    End Sub

    ''' <summary>
    ''' Toggles one edge in EdgeLines. A match in either direction removes it; otherwise the line is
    ''' highlighted and added.
    ''' </summary>
    Private Sub AddLine1(ByVal Line As Line)

        Dim iCnt As Integer = EdgeLines.Count
        Dim i As Integer

        For i = 1 To iCnt
            ' Start and end points are compared in both orders, so a reversed copy of the same
            ' edge also matches.
            If (EdgeLines.Item(i - 1).StartPoint = Line.StartPoint And EdgeLines.Item(i - 1).EndPoint = Line.EndPoint) _
                    Or (EdgeLines.Item(i - 1).StartPoint = Line.EndPoint And EdgeLines.Item(i - 1).EndPoint = Line.StartPoint) _
            Then
                ' Removing during the loop is safe because the sub exits straight after.
                EdgeLines.Remove(EdgeLines.Item(i - 1))
                Invalidate()

                ' Once the last edge is deselected and the edge-or-face option is on, the mode
                ' returns from edge selection to edge-or-face selection.
                If EdgeLines.Count = 0 Then
                    If OptionSelectEdgeOrFaceON Then
                        CommandSelectEdgeOrFace = True
                        CommandSelectEdge = False
                    End If
                End If
                Exit Sub
            End If
        Next
        'Selecting the same edge again removes it from the selection

        Line.Color = Color.Aqua
        Line.LineWeight = 5
        Line.Selected = True

        ' A clone goes into EdgeLines, while the styled original is added to Entities for display.
        EdgeLines.Add(Line.Clone)
        EdgeLineCnt = EdgeLines.Count
        Entities.Add(Line)

        ' The new entity's index is appended so the next AddEdgeLine erases it. Slot 0 keeps its
        ' default, and real indices start at 1.
        ReDim Preserve ItemsToDelete(UBound(ItemsToDelete) + 1)
        ItemsToDelete(UBound(ItemsToDelete)) = Entities.Count - 1

    End Sub

    ''' <summary>
    ''' True only when continuous selection is on and CommandInfo is off.
    ''' </summary>
    Private Function IsContinuousSelectionON() As Boolean
        If OptionContinuousSelectionON = True And CommandInfo = False Then
            Return True
        Else
            Return False
        End If
    End Function

    Private Function SolidExtrudeOpen(ByVal MyCurve As ICurve, ByVal Chordall As Double, ByVal amount As Vector3D, ByVal bClosed As Boolean) As Solid

        ' Errors are ignored, so if a step fails the returned solid may be Nothing.
        On Error Resume Next

        Dim mySolid As Solid

        ' A closed curve is filled as a region on mPlane before extruding, giving a solid body. An
        ' open curve is extruded directly. Both use a 0.001 tolerance.
        If bClosed Then
            Dim myRegion As Region = New Region({MyCurve}, mPlane, False)
            mySolid = myRegion.ExtrudeAsSolid(amount, 0.001)
        Else
            mySolid = MyCurve.ExtrudeAsSolid(amount, 0.001)
        End If

        Return mySolid

    End Function

    ''' <summary>
    ''' Places the outer curve at index 0 and the holes after it. Two holes give an array of three
    ''' curves; a Nothing list gives the outer curve alone.
    ''' </summary>
    Private Function SolidExtrudeClose(ByVal MyCurve As ICurve, ByVal MyHoles As List(Of ICurve), ByVal amount As Vector3D) As Solid

        On Error Resume Next

        Dim MyArea As Double = 1
        Dim i As Integer
        Dim Holescnt As Integer = 0

        If Not MyHoles Is Nothing Then
            Holescnt = MyHoles.Count
        End If

        Dim mycurves(Holescnt) As ICurve
        mycurves(0) = MyCurve
        For i = 1 To Holescnt
            mycurves(i) = MyHoles.Item(i - 1)
        Next

        ' Unlike SolidExtrudeOpen, this region is built with True as its third argument.
        Dim myRegion As Region = New Region(mycurves, mPlane, True)

        Dim mySolid As Solid = myRegion.ExtrudeAsSolid(amount, 0.001)
        Return mySolid

    End Function

    ''' <summary>
    ''' Builds a region from one closed path and converts it to a surface. No plane is passed here,
    ''' unlike the extrusion helpers.
    ''' </summary>
    Private Function SurfaceCreatePlanar(ByVal outer As LinearPath) As Surface
        Dim j As Integer = 0
        Dim InLinerPath As LinearPath() = {outer}
        Dim reg As Region = New Region(InLinerPath)
        Dim mySrf As Surface
        mySrf = reg.ConvertToSurface

        Return mySrf
    End Function
    ''' <summary>
    ''' Same as the LinearPath form, but starting from a composite curve.
    ''' </summary>
    Private Function SurfaceCreatePlanar(ByVal outer As CompositeCurve) As Surface
        Dim reg As Region = New Region(outer)
        Dim mySrf As Surface
        mySrf = reg.ConvertToSurface

        Return mySrf
    End Function

    ''' <summary>
    ''' Array layout matches SolidExtrudeClose: outer curve first, then the holes in list order.
    ''' </summary>
    Private Function SurfaceCreatePlanar(ByVal outer As LinearPath, ByVal MyHoles As List(Of ICurve)) As Surface

        Dim i As Integer
        Dim Holescnt As Integer = 0

        If Not MyHoles Is Nothing Then Holescnt = MyHoles.Count

        Dim mycurves(Holescnt) As ICurve
        mycurves(0) = outer
        For i = 1 To Holescnt
            mycurves(i) = MyHoles.Item(i - 1)
        Next

        Dim reg As Region = New Region(mycurves)
        Dim mySrf As Surface
        mySrf = reg.ConvertToSurface

        Return mySrf
    End Function

    ''' <summary>
    ''' inners.Count is the LINQ count of the array. A Nothing array gives a surface from the outer
    ''' path alone.
    ''' </summary>
    Private Function SurfaceCreatePlanar(ByVal outer As LinearPath, ByVal inners() As LinearPath) As Surface

        Dim i As Integer
        Dim Holescnt As Integer = 0

        If Not inners Is Nothing Then Holescnt = inners.Count

        Dim mycurves(Holescnt) As LinearPath
        mycurves(0) = outer
        For i = 1 To Holescnt
            mycurves(i) = inners(i - 1)
        Next

        Dim reg As Region = New Region(mycurves)
        Dim mySrf As Surface
        mySrf = reg.ConvertToSurface

        Return mySrf
    End Function
End Class
End Namespace
