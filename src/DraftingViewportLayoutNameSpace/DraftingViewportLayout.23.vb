' Draws screen-space OpenGL overlays for this viewport and measures how far the object manipulator
' has moved or turned. The face routines fit a plane to the first vertex loop of a picked face and
' pass it to GetLinearPathsByPlane. CreateFaceLines stores the resulting segments in MyFaceLines
' and FaceLineCnt, while DrawFaceVOverlay draws them straight away. The rotation and translation
' functions compare ObjectManipulatorTransformationBase with ObjectManipulator.Transformation to
' give a signed angle or distance along ObjectManipulatoractionAxis, and the arc and line overlays
' show that same comparison in axis colours. Every drawn vertex is projected with WorldToScreen
' and emitted as a 2D point.
Imports devDept.Eyeshot
Imports devDept.Geometry
Imports devDept.Graphics
Imports devDept.Eyeshot.Control
Imports devDept.Eyeshot.Entities
Imports devDept.Eyeshot.Translators
Imports devDept.DxfReader
Imports devDept.Serialization
Imports devDept.Units
Imports devDept.Eyeshot.Environments
Imports devDept.Eyeshot.Collections
Imports devDept.Data
Imports devDept.NurbsEditor
Imports devDept.Eyeshot.Translators.ModelExchangeSettings
Imports devDept.Geometry.BoundingBox
Imports Microsoft.VisualBasic.ApplicationServices
Imports System.Math
Imports Microsoft.VisualBasic.Compatibility.VB6
Imports System.Collections.Generic
Imports OpenGL
Imports System.Net.Sockets
Imports System.Net

Namespace DraftingViewportLayoutNameSpace
Partial Friend Class DraftingViewportLayout
    Inherits devDept.Eyeshot.ViewportLayout

    ''' <summary>
    ''' Rebuilds MyFaceLines from the section paths of the face plane and returns that plane, or
    ''' Nothing on every early exit.
    ''' </summary>
    Private Function CreateFaceLines(MyFaceV As List(Of Point3D()), MyFaceLines As List(Of Line), mouseLoc As System.Drawing.Point) As devDept.Geometry.Plane
        ' An error jumps to the label, where Resume Next carries on with the statement after the
        ' one that failed, so a bad step is skipped instead of ending the function.
        On Error GoTo MyLabelError
        Dim I As Integer, J As Integer
        Dim MyLinearPaths() As LinearPath
        Dim MyVertices() As Point3D
        Dim FacePlane As devDept.Geometry.Plane = Nothing
        Dim MyEntity As Solid = Nothing, Vn As Point3D()
        Dim IntersPt As devDept.Geometry.Point2D = Nothing
        ' Runs only while a face or edge-or-face selection command is active; this test comes
        ' before the Clear, so otherwise MyFaceLines and FaceLineCnt keep their old contents.
        If CommandSelectFace = False And CommandSelectEdgeOrFace = False Then Exit Function
        ' The list is cleared before the input is checked, so any later early exit leaves it empty
        ' with a count of zero.
        MyFaceLines.Clear()
        FaceLineCnt = 0

        If MyFaceV Is Nothing Then Exit Function
        If MyFaceV.Count = 0 Then Exit Function
        ' Only the first vertex loop decides the plane; any further loops in MyFaceV are ignored.
        Vn = MyFaceV(0)
        If Vn.Length < 3 Then Exit Function
        FacePlane = New Plane
        FacePlane.CreateFromPoints(Vn(0), Vn(1), Vn(2))

        ' If the first three vertices are collinear, Vn(0) and Vn(1) stay fixed and each later
        ' vertex is tried as the third point; if Vn(0) and Vn(1) coincide, no choice can help and
        ' the function returns Nothing.
        If FacePlane.IsValid = False Then
            For I = 3 To Vn.Length - 1
                FacePlane.CreateFromPoints(Vn(0), Vn(1), Vn(I))
                If FacePlane.IsValid = True Then Exit For
            Next
            If FacePlane.IsValid = False Then Exit Function
        End If

        ' MyEntity is still Nothing when it is passed here.
        MyLinearPaths = GetLinearPathsByPlane(MyEntity, FacePlane, False, mouseLoc, True)

        ' The path at index 0 is never turned into lines, so a result holding a single path leaves
        ' MyFaceLines empty.
        If MyLinearPaths.Length > 1 Then
            For I = 1 To UBound(MyLinearPaths)
                MyVertices = Nothing
                MyVertices = MyLinearPaths(I).Vertices
                If MyVertices IsNot Nothing Then
                    ' Each consecutive vertex pair becomes one Line, so a path of n vertices adds
                    ' n-1 lines, and FaceLineCnt is raised once for each.
                    For J = 1 To MyVertices.Length - 1
                        MyFaceLines.Add(New Line(MyVertices(J - 1), MyVertices(J)))
                        FaceLineCnt += 1
                    Next
                End If
            Next I
        End If
        Return FacePlane
MyLabelError:
        Resume Next
    End Function
    ''' <summary>
    ''' Uses the same plane and path steps as CreateFaceLines but draws the segments in MyColor
    ''' instead of storing them, and it also needs an entity under the cursor.
    ''' </summary>
    Private Sub DrawFaceVOverlay(mouseLoc As System.Drawing.Point, MyFaceV As List(Of Point3D()), ByVal MyColor As Color)
        On Error GoTo MyLabelError

        Dim I As Integer, J As Integer
        Dim MyLinearPaths() As LinearPath
        Dim MyVertices() As Point3D
        Dim FacePlane As devDept.Geometry.Plane = Nothing
        Dim MyEntity As Solid = Nothing, Vn As Point3D()
        Dim IntersPt As devDept.Geometry.Point2D = Nothing
        If CommandSelectFace = False And CommandSelectEdgeOrFace = False Then Exit Sub

        If MyFaceV Is Nothing Then Exit Sub
        If MyFaceV.Count = 0 Then Exit Sub
        Vn = MyFaceV(0)
        If Vn.Length < 3 Then Exit Sub
        FacePlane = New Plane
        FacePlane.CreateFromPoints(Vn(0), Vn(1), Vn(2))

        If FacePlane.IsValid = False Then
            For I = 3 To Vn.Length - 1
                FacePlane.CreateFromPoints(Vn(0), Vn(1), Vn(I))
                If FacePlane.IsValid = True Then Exit For
            Next
        End If

        ' A face whose vertices are all collinear yields no valid plane, so nothing is drawn.
        If FacePlane.IsValid = False Then Exit Sub
        ' An index of -1 means there is no entity under the cursor, so there is nothing to
        ' section.
        If Entity3DIndexUnderCursor = -1 Then Exit Sub
        MyLinearPaths = GetLinearPathsByPlane(MyEntity, FacePlane, False, mouseLoc, True)

        If MyLinearPaths.Length > 1 Then
            For I = 1 To UBound(MyLinearPaths)
                MyVertices = Nothing
                MyVertices = MyLinearPaths(I).Vertices
                If MyVertices IsNot Nothing Then
                    ' J stops at Length-2 so that J+1 stays in range; a path with fewer than two
                    ' vertices draws nothing.
                    For J = 0 To MyVertices.Length - 2
                        ' Colour and width are set again inside the loop, and each segment gets
                        ' its own Begin/End pair.
                        gl.Color3ub(MyColor.R, MyColor.G, MyColor.B)
                        gl.LineWidth(2)
                        gl.Begin(OpenGL.gl.LINES)
                        ' Both ends are projected to screen coordinates because the vertices are
                        ' passed to Vertex2d.
                        IntersPt = WorldToScreen(MyVertices(J))
                        gl.Vertex2d(IntersPt.X, IntersPt.Y)
                        IntersPt = WorldToScreen(MyVertices(J + 1))
                        gl.Vertex2d(IntersPt.X, IntersPt.Y)
                        gl.End()
                    Next
                End If
            Next I
        End If
        Exit Sub
MyLabelError:
        Resume Next
    End Sub

    ''' <summary>
    ''' Draws each entry of EdgeLines as a screen-space segment of width 2 in EdgeLinesColor; a
    ''' Nothing list draws nothing, and On Error Resume Next skips any statement that fails.
    ''' </summary>
    Private Sub DrawOverlayEdgeLines()
        Dim P1 As devDept.Geometry.Point2D = Nothing
        Dim P2 As devDept.Geometry.Point2D = Nothing
        Dim IntersPt As devDept.Geometry.Point2D = Nothing
        Dim IntersPt2 As devDept.Geometry.Point2D = Nothing
        On Error Resume Next
        If EdgeLines Is Nothing Then Exit Sub
        For I As Integer = 0 To EdgeLines.Count - 1

            gl.Color3ub(EdgeLinesColor.R, EdgeLinesColor.G, EdgeLinesColor.B)
            gl.LineWidth(2)
            gl.Begin(OpenGL.gl.LINES)
            P1 = WorldToScreen(EdgeLines(I).StartPoint)
            P2 = WorldToScreen(EdgeLines(I).EndPoint)
            gl.Vertex2d(P1.X, P1.Y)
            gl.Vertex2d(P2.X, P2.Y)
            gl.End()

        Next
    End Sub
    ''' <summary>
    ''' Draws a line from ObjectManipulatorOriginPosition to the manipulator's current position,
    ''' coloured by the action in progress.
    ''' </summary>
    Private Sub DrawOverlayObjectManipulatorLine()
        On Error Resume Next
        Dim I As Integer
        Dim P1 As devDept.Geometry.Point2D = Nothing
        Dim P2 As devDept.Geometry.Point2D = Nothing
        Dim Col As Color
        ' MoveAxis uses InfoColor, Rotate uses red, green or blue for the X, Y or Z axis, and
        ' Translate draws nothing.
        If ObjectManipulatoractionType = ObjectManipulator.actionType.MoveAxis Then
            Col = InfoColor
        ElseIf ObjectManipulatoractionType = ObjectManipulator.actionType.Rotate Then
            Select Case ObjectManipulatoractionAxis
                Case Vector3D.AxisX
                    Col = Color.Red
                Case Vector3D.AxisY
                    Col = Color.Green
                Case Vector3D.AxisZ
                    Col = Color.Blue
            End Select
        ElseIf ObjectManipulatoractionType = ObjectManipulator.actionType.Translate Then
            Exit Sub
        End If
        gl.Color3ub(Col.R, Col.G, Col.B)
        gl.LineWidth(2)
        gl.Begin(gl.LINES)
        ' The same segment is sent once for each element of the DistanceLines field, all within
        ' one Begin/End pair.
        For I = 1 To DistanceLines.Length
            P1 = WorldToScreen(ObjectManipulatorOriginPosition)
            P2 = WorldToScreen(GetCurrentObjectManipulatorPosition)
            gl.Vertex2d(P1.X, P1.Y)
            gl.Vertex2d(P2.X, P2.Y)
        Next
        gl.End()
    End Sub
    ''' <summary>
    ''' Returns the signed rotation in degrees about ObjectManipulatoractionAxis from the base
    ''' transform to the current one. It compares a geometric arm angle, checked against decomposed
    ''' matrix angles, and normalises the result to (-180, 180].
    ''' </summary>
    Private Function GetAxisTransformationRotation() As Double
        Dim Pos As Point3D = ObjectManipulator.Position.Clone
        Dim T As Transformation, T2 As Transformation, P As Point3D, PX As Point3D, PY As Point3D
        Dim P2 As Point3D, PX2 As Point3D, PY2 As Point3D
        ' Arm length for the test points; it only needs to be nonzero, because the angle between
        ' the arms does not depend on it.
        Dim DIST As Double = 100
        Dim RefP1X As Double, RefP1Y As Double, RefP1Z As Double
        Dim CurrP2X As Double, CurrP2Y As Double, CurrP2Z As Double

        Dim RefXX As Double, RefXY As Double, RefXZ As Double
        Dim RefYX As Double, RefYY As Double, RefYZ As Double
        Dim A As Double, B As Double, C As Double, D As Double, Sn As Double
        Dim PXp As Point3D = Nothing
        Dim PYp As Point3D = Nothing
        Dim PZp As Point3D = Nothing
        Dim CurrP2 As Point3D
        Dim DistanceLines(2) As Line
        Dim T3 As New Transformation

        ' P, PX and PY are Pos offset along X, Y and Z respectively, then moved by the base
        ' transform; PX holds the Y offset and PY the Z offset.
        T = ObjectManipulatorTransformationBase.Clone
        P = Pos.Clone
        P.X = P.X + DIST
        P.TransformBy(T)

        PX = Pos.Clone
        PX.Y = PX.Y + DIST
        PX.TransformBy(T)

        PY = Pos.Clone
        PY.Z = PY.Z + DIST
        PY.TransformBy(T)

        ' The same three offsets are moved by the current transform, so each base/current pair
        ' shows how one arm has turned.
        T2 = ObjectManipulator.Transformation.Clone
        P2 = Pos.Clone
        P2.X = P2.X + DIST
        P2.TransformBy(T2)

        PX2 = Pos.Clone
        PX2.Y = PX2.Y + DIST
        PX2.TransformBy(T2)

        PY2 = Pos.Clone
        PY2.Z = PY2.Z + DIST
        PY2.TransformBy(T2)

        Pos.TransformBy(T)
        Dim CT As New Point3D(0, 0, 0)

        ' The base-transformed origin is the first point of the reference plane used for the sign
        ' test.
        CT.TransformBy(ObjectManipulatorTransformationBase)

        RefP1X = CT.X
        RefP1Y = CT.Y
        RefP1Z = CT.Z

        ' The arm measured is one perpendicular to the rotation axis: the Y arm (PX against PX2)
        ' for X, and the X arm (P against P2) for Y and Z. The angle found at the midpoint is
        ' later multiplied by the plane-side sign.
        Select Case ObjectManipulatoractionAxis
            Case Vector3D.AxisX
                PXp = Pos.Clone
                PYp = PX.Clone
                PZp = PX2.Clone
                DistanceLines(1) = New Line(Pos, PX)
                DistanceLines(2) = New Line(Pos, PX2)

                Dim LL As Line = New Line(PX, PX2)
                Dim IntersPt As Point3D = LL.MidPoint
                GetAxisTransformationRotation = (Val(GetAngleBetweenLines(DistanceLines, IntersPt)))

                ' For X the plane spans the base X and Y directions; the Y arm turning about X
                ' leaves that plane toward +Z or -Z, and that side gives the direction.
                CT = New Point3D(DIST, 0, 0)

                CT.TransformBy(ObjectManipulatorTransformationBase)

                RefXX = CT.X
                RefXY = CT.Y
                RefXZ = CT.Z

                CT = New Point3D(0, DIST, 0)

                CT.TransformBy(ObjectManipulatorTransformationBase)

                RefYX = CT.X
                RefYY = CT.Y
                RefYZ = CT.Z
            Case Vector3D.AxisY
                PXp = Pos.Clone
                PYp = P.Clone
                PZp = P2.Clone
                DistanceLines(1) = New Line(Pos, P)
                DistanceLines(2) = New Line(Pos, P2)

                Dim LL As Line = New Line(P, P2)
                Dim IntersPt As Point3D = LL.MidPoint
                GetAxisTransformationRotation = (Val(GetAngleBetweenLines(DistanceLines, IntersPt)))

                ' For Y the plane spans the base Y and X directions; the X arm turning about Y
                ' leaves it toward +Z or -Z.
                CT = New Point3D(0, DIST, 0)

                CT.TransformBy(ObjectManipulatorTransformationBase)

                RefXX = CT.X
                RefXY = CT.Y
                RefXZ = CT.Z

                CT = New Point3D(DIST, 0, 0)

                CT.TransformBy(ObjectManipulatorTransformationBase)

                RefYX = CT.X
                RefYY = CT.Y
                RefYZ = CT.Z
            Case Vector3D.AxisZ
                PXp = Pos.Clone
                PYp = P.Clone
                PZp = P2.Clone
                DistanceLines(1) = New Line(Pos, P)
                DistanceLines(2) = New Line(Pos, P2)

                Dim LL As Line = New Line(P, P2)
                Dim IntersPt As Point3D = LL.MidPoint
                GetAxisTransformationRotation = (Val(GetAngleBetweenLines(DistanceLines, IntersPt)))

                ' For Z the plane spans the base Z and X directions; the X arm turning about Z
                ' leaves it toward +Y or -Y.
                CT = New Point3D(0, 0, DIST)

                CT.TransformBy(ObjectManipulatorTransformationBase)

                RefXX = CT.X
                RefXY = CT.Y
                RefXZ = CT.Z

                CT = New Point3D(DIST, 0, 0)

                CT.TransformBy(ObjectManipulatorTransformationBase)

                RefYX = CT.X
                RefYY = CT.Y
                RefYZ = CT.Z
        End Select
        ' The end of DistanceLines(2) is the current arm end, the point tested against the plane.
        CurrP2 = DistanceLines(2).EndPoint.Clone

        CurrP2X = CurrP2.X
        CurrP2Y = CurrP2.Y
        CurrP2Z = CurrP2.Z

        oMath.PlaneEquation(RefP1X, RefP1Y, RefP1Z, RefXX, RefXY, RefXZ, RefYX, RefYY, RefYZ, A, B, C, D)

        Sn = Math.Sign(A * CurrP2X + B * CurrP2Y + C * CurrP2Z + D)
        ' A point lying on the plane counts as the positive side, so no rotation keeps a positive
        ' sign.
        If Sn = 0 Then Sn = 1
        GetAxisTransformationRotation = (Sn * GetAxisTransformationRotation)
        Dim Px1 As Double, Py1 As Double, Pz1 As Double, Rx As Double, Ry As Double, Rz As Double
        Dim Rx2 As Double, Ry2 As Double, Rz2 As Double

        ' Per-axis angles of the base and current matrices are compared in degrees; the position
        ' outputs share one set of variables and are not used.
        DecomposeObjectManipulatorMatrix(ObjectManipulatorTransformationBase, Rx, Ry, Rz, Px1, Py1, Pz1)
        DecomposeObjectManipulatorMatrix(ObjectManipulator.Transformation, Rx2, Ry2, Rz2, Px1, Py1, Pz1)
        Dim Val2 As Double
        Select Case ObjectManipulatoractionAxis
            Case Vector3D.AxisX
                Val2 = (Rx2 - Rx)
            Case Vector3D.AxisY
                Val2 = (Ry2 - Ry)
            Case Vector3D.AxisZ
                Val2 = (Rz2 - Rz)
        End Select


        ' If the action-axis difference matches |angle| or 360-|angle| within 0.0001, the
        ' geometric angle stands. Otherwise the X, Y and Z differences are tried in that order,
        ' and the first match replaces the angle with its own sign; if none match, the angle is
        ' left as it is. Example: angle 90 and Val2 -270 match because 360-90 = 270.
        If Math.Abs(Math.Abs(Val2) - Math.Abs(GetAxisTransformationRotation)) < 0.0001 Or Math.Abs(Math.Abs(Val2) - Math.Abs(360 - Math.Abs(GetAxisTransformationRotation))) < 0.0001 Then
        Else
            Val2 = (Rx2 - Rx)
            If Math.Abs(Math.Abs(Val2) - Math.Abs(GetAxisTransformationRotation)) < 0.0001 Or Math.Abs(Math.Abs(Val2) - Math.Abs(360 - Math.Abs(GetAxisTransformationRotation))) < 0.0001 Then
                GetAxisTransformationRotation = (Val2)
            Else
                Val2 = (Ry2 - Ry)
                If Math.Abs(Math.Abs(Val2) - Math.Abs(GetAxisTransformationRotation)) < 0.0001 Or Math.Abs(Math.Abs(Val2) - Math.Abs(360 - Math.Abs(GetAxisTransformationRotation))) < 0.0001 Then
                    GetAxisTransformationRotation = (Val2)
                Else
                    Val2 = (Rz2 - Rz)
                    If Math.Abs(Math.Abs(Val2) - Math.Abs(GetAxisTransformationRotation)) < 0.0001 Or Math.Abs(Math.Abs(Val2) - Math.Abs(360 - Math.Abs(GetAxisTransformationRotation))) < 0.0001 Then
                        GetAxisTransformationRotation = (Val2)
                    Else
                    End If
                End If
            End If
        End If
        ' Check step: the base is rotated by the candidate about the axis through the origin; if
        ' any decomposed angle then differs from the current one by more than 0.01, the
        ' candidate's sign is flipped.
        T3.Rotation(oMath.DegreesToRadians(GetAxisTransformationRotation), ObjectManipulatoractionAxis, New devDept.Geometry.Point3D(0, 0, 0))
        T3 = (ObjectManipulatorTransformationBase * T3)
        DecomposeObjectManipulatorMatrix(T3, Rx, Ry, Rz, Px1, Py1, Pz1)
        If Math.Abs(Rx - Rx2) > 0.01 Or Math.Abs(Ry - Ry2) > 0.01 Or Math.Abs(Rz - Rz2) > 0.01 Then
            GetAxisTransformationRotation = (-GetAxisTransformationRotation)
        End If
        ' Folds values from -360 to 360 into (-180, 180]: 270 gives -90, -30 becomes 330 and then
        ' -30, 180 stays 180, and -180 gives 180.
        If GetAxisTransformationRotation > 360 Then GetAxisTransformationRotation = (GetAxisTransformationRotation - 360)
        If GetAxisTransformationRotation < 0 Then GetAxisTransformationRotation = (GetAxisTransformationRotation + 360)
        If GetAxisTransformationRotation > 180 Then GetAxisTransformationRotation = -(360 - GetAxisTransformationRotation)
    End Function
    ''' <summary>
    ''' Returns the signed distance between the base origin and the current origin. It is positive
    ''' when the current origin lies on the same side of the perpendicular plane as a positive move
    ''' along the action axis would.
    ''' </summary>
    Private Function GetAxisTransformationTranslation() As Double
        Dim RefP1X As Double, RefP1Y As Double, RefP1Z As Double
        Dim CurrP2X As Double, CurrP2Y As Double, CurrP2Z As Double
        Dim RefP2X As Double, RefP2Y As Double, RefP2Z As Double
        Dim RefP3X As Double, RefP3Y As Double, RefP3Z As Double
        Dim A As Double, B As Double, C As Double, D As Double, Sn As Double, Sn2 As Double
        Dim XD As Double, YD As Double, ZD As Double
        Dim RefP As New Point3D(0, 0, 0)
        Dim T2 As Transformation
        RefP.TransformBy(ObjectManipulatorTransformationBase)

        RefP1X = RefP.X
        RefP1Y = RefP.Y
        RefP1Z = RefP.Z
        ' The plane passes through the base origin and through base points 10 units along the two
        ' local axes other than the move axis, so it is perpendicular to the move axis in the base
        ' frame. Sn records which side of it the current origin lies
        ' on.
        Select Case ObjectManipulatoractionAxis
            Case Vector3D.AxisX
                RefP = New Point3D(0, 10, 0)

                RefP.TransformBy(ObjectManipulatorTransformationBase)

                RefP2X = RefP.X
                RefP2Y = RefP.Y
                RefP2Z = RefP.Z
                RefP = New Point3D(0, 0, 10)

                RefP.TransformBy(ObjectManipulatorTransformationBase)

                RefP3X = RefP.X
                RefP3Y = RefP.Y
                RefP3Z = RefP.Z
                RefP = New Point3D(0, 0, 0)

                RefP.TransformBy(ObjectManipulator.Transformation)

                CurrP2X = RefP.X
                CurrP2Y = RefP.Y
                CurrP2Z = RefP.Z
            Case Vector3D.AxisY
                RefP = New Point3D(10, 0, 0)

                RefP.TransformBy(ObjectManipulatorTransformationBase)

                RefP2X = RefP.X
                RefP2Y = RefP.Y
                RefP2Z = RefP.Z
                RefP = New Point3D(0, 0, 10)

                RefP.TransformBy(ObjectManipulatorTransformationBase)

                RefP3X = RefP.X
                RefP3Y = RefP.Y
                RefP3Z = RefP.Z
                RefP = New Point3D(0, 0, 0)

                RefP.TransformBy(ObjectManipulator.Transformation)

                CurrP2X = RefP.X
                CurrP2Y = RefP.Y
                CurrP2Z = RefP.Z
            Case Vector3D.AxisZ
                RefP = New Point3D(10, 0, 0)

                RefP.TransformBy(ObjectManipulatorTransformationBase)

                RefP2X = RefP.X
                RefP2Y = RefP.Y
                RefP2Z = RefP.Z
                RefP = New Point3D(0, 10, 0)

                RefP.TransformBy(ObjectManipulatorTransformationBase)

                RefP3X = RefP.X
                RefP3Y = RefP.Y
                RefP3Z = RefP.Z
                RefP = New Point3D(0, 0, 0)

                RefP.TransformBy(ObjectManipulator.Transformation)

                CurrP2X = RefP.X
                CurrP2Y = RefP.Y
                CurrP2Z = RefP.Z
            ' Any other axis value returns 0 without measuring anything.
            Case Else
                Exit Function
        End Select
        oMath.PlaneEquation(RefP1X, RefP1Y, RefP1Z, RefP2X, RefP2Y, RefP2Z, RefP3X, RefP3Y, RefP3Z, A, B, C, D)

        Sn = Math.Sign(A * CurrP2X + B * CurrP2Y + C * CurrP2Z + D)
        ' A current origin lying on the plane counts as the positive side, matching the tie rule
        ' used for Sn2.
        If Sn = 0 Then Sn = 1
        RefP = New Point3D(0, 0, 0)

        RefP.TransformBy(ObjectManipulatorTransformationBase)

        RefP1X = RefP.X
        RefP1Y = RefP.Y
        RefP1Z = RefP.Z

        RefP = New Point3D(0, 0, 0)

        RefP.TransformBy(ObjectManipulator.Transformation)

        RefP2X = RefP.X
        RefP2Y = RefP.Y
        RefP2Z = RefP.Z

        XD = (RefP2X - RefP1X)
        YD = (RefP2Y - RefP1Y)
        ZD = (RefP2Z - RefP1Z)

        ' The magnitude is the full 3D distance between the origins, so any offset away from the
        ' axis also counts; with an identity base and the current origin at (3,4,0), it is 5.
        GetAxisTransformationTranslation = Math.Sqrt(XD ^ 2 + YD ^ 2 + ZD ^ 2)
        ' This trial transform moves the base by the positive magnitude along its local axis, and
        ' the side its origin lands on marks the positive direction.
        T2 = New Transformation
        Select Case ObjectManipulatoractionAxis
            Case Vector3D.AxisX
                T2.Translation(GetAxisTransformationTranslation, 0, 0)
            Case Vector3D.AxisY
                T2.Translation(0, GetAxisTransformationTranslation, 0)
            Case Vector3D.AxisZ
                T2.Translation(0, 0, GetAxisTransformationTranslation)
        End Select
        T2 = ObjectManipulatorTransformationBase * T2
        RefP = New Point3D(0, 0, 0)

        RefP.TransformBy(T2)

        CurrP2X = RefP.X
        CurrP2Y = RefP.Y
        CurrP2Z = RefP.Z

        Sn2 = Math.Sign(A * CurrP2X + B * CurrP2Y + C * CurrP2Z + D)

        If Sn2 = 0 Then Sn2 = 1
        ' Matching sides keep the value positive, otherwise it is negated. Example: with an
        ' identity base, an X move and the current origin at (-5,0,0), the trial origin is
        ' (5,0,0), on the other side of x=0, so the result is -5. Only sides are compared, so the
        ' sign of the plane coefficients does not matter.
        If Sn = Sn2 Then
        Else
            GetAxisTransformationTranslation = (-GetAxisTransformationTranslation)
        End If
    End Function

    ''' <summary>
    ''' Shows rotation feedback: two arms from the base-transformed Pos to the base and current arm
    ''' ends, plus an Arc between those ends, in the axis colour. The arms match those in
    ''' GetAxisTransformationRotation, but the length here is 25.
    ''' </summary>
    Private Sub DrawOverlayObjectManipulatorArc()
        On Error Resume Next
        Dim Col As Color
        Dim T As Transformation, T2 As Transformation
        Dim Pos As Point3D = ObjectManipulator.Position.Clone
        Dim P As Point3D, PX As Point3D, PY As Point3D
        Dim P2 As Point3D, PX2 As Point3D, PY2 As Point3D
        Dim DIST As Double = 25
        Dim PP As Point2D = Nothing
        Dim PX1 As Point2D = Nothing
        Dim PY1 As Point2D = Nothing
        T = ObjectManipulatorTransformationBase.Clone
        P = Pos.Clone
        P.X = P.X + DIST
        P.TransformBy(T)

        PX = Pos.Clone
        PX.Y = PX.Y + DIST
        PX.TransformBy(T)

        PY = Pos.Clone
        PY.Z = PY.Z + DIST
        PY.TransformBy(T)

        T2 = ObjectManipulator.Transformation.Clone
        P2 = Pos.Clone
        P2.X = P2.X + DIST
        P2.TransformBy(T2)

        PX2 = Pos.Clone
        PX2.Y = PX2.Y + DIST
        PX2.TransformBy(T2)

        PY2 = Pos.Clone
        PY2.Z = PY2.Z + DIST
        PY2.TransformBy(T2)


        Pos.TransformBy(T)

        Select Case ObjectManipulatoractionAxis
            Case Vector3D.AxisX
                ' When FnSame3DPoint returns 1 for the two arm ends, the arm has not moved and
                ' nothing is drawn.
                If oMath.FnSame3DPoint(PX.X, PX.Y, PX.Z, PX2.X, PX2.Y, PX2.Z) = 1 Then Exit Sub
                Col = Color.Red
                gl.Color3ub(Col.R, Col.G, Col.B)
                gl.LineWidth(2)
                ' The four vertices form two LINES segments that both start at the projected Pos.
                gl.Begin(gl.LINES)
                PP = WorldToScreen(Pos)
                PX1 = WorldToScreen(PX)
                PY1 = WorldToScreen(PX2)
                gl.Vertex2d(PP.X, PP.Y)
                gl.Vertex2d(PX1.X, PX1.Y)
                gl.Vertex2d(PP.X, PP.Y)
                gl.Vertex2d(PY1.X, PY1.Y)
                gl.End()
                gl.Color3ub(Col.R, Col.G, Col.B)
                gl.LineWidth(2)
                ' Colour and width are reapplied, and Draw receives an Arc built from the
                ' world-space points rather than screen points.
                Draw(New Arc(Pos, PX, PX2))
            Case Vector3D.AxisY
                ' For Y and Z the X arm (P against P2) is drawn, in green or blue.
                If oMath.FnSame3DPoint(P.X, P.Y, P.Z, P2.X, P2.Y, P2.Z) = 1 Then Exit Sub
                Col = Color.Green

                gl.Color3ub(Col.R, Col.G, Col.B)
                gl.LineWidth(2)
                gl.Begin(gl.LINES)
                PP = WorldToScreen(Pos)
                PX1 = WorldToScreen(P)
                PY1 = WorldToScreen(P2)
                gl.Vertex2d(PP.X, PP.Y)
                gl.Vertex2d(PX1.X, PX1.Y)
                gl.Vertex2d(PP.X, PP.Y)
                gl.Vertex2d(PY1.X, PY1.Y)
                gl.End()
                gl.Color3ub(Col.R, Col.G, Col.B)
                gl.LineWidth(2)

                Draw(New Arc(Pos, P, P2))

            Case Vector3D.AxisZ
                If oMath.FnSame3DPoint(P.X, P.Y, P.Z, P2.X, P2.Y, P2.Z) = 1 Then Exit Sub
                Col = Color.Blue
                gl.Color3ub(Col.R, Col.G, Col.B)
                gl.LineWidth(2)
                gl.Begin(gl.LINES)
                PP = WorldToScreen(Pos)
                PX1 = WorldToScreen(P)
                PY1 = WorldToScreen(P2)
                gl.Vertex2d(PP.X, PP.Y)
                gl.Vertex2d(PX1.X, PX1.Y)
                gl.Vertex2d(PP.X, PP.Y)
                gl.Vertex2d(PY1.X, PY1.Y)
                gl.End()
                gl.Color3ub(Col.R, Col.G, Col.B)
                gl.LineWidth(2)
                Draw(New Arc(Pos, P, P2))
        End Select
    End Sub
End Class
End Namespace
