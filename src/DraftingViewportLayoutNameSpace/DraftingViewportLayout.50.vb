' Answers measurement queries about what the user has selected on the current layer of this
' drafting viewport: volume, mass, surface or enclosed area, circle or arc diameter, and the angle
' between two lines. It also turns the view to face a selected face or edge plane, and builds a
' small axis triad for an assembly transform. The measuring methods share one filter: an entity
' counts only when it is selected and GetLayerName returns m_CurrentLayer. The angle path runs
' from GetAngle to GetAngleBetweenLines. That path briefly replaces the shared mPlane, restores it
' afterward, and leaves its drawn arc in AngleArc. Every method except ViewAtSelectedFace uses the
' same handler: it calls ShowErrorMessage, and Resume Next carries on at the statement after the
' one that failed.
Imports devDept.Eyeshot
Imports devDept.Eyeshot.Entities
Imports devDept.Geometry

Imports System.Collections.Generic

Namespace DraftingViewportLayoutNameSpace
Partial Friend Class DraftingViewportLayout
    Inherits ViewportLayout

    'Plane for working use

    'mouse position

    Public Function GetVolume() As Double
        ' Returns the absolute enclosed volume of every selected face entity on the current layer,
        ' or 0 when none contributes.
        On Error GoTo Catch_Renamed
        ' we need to create a new Mass Properties object
        Dim myMP As VolumeProperties = New VolumeProperties()
        Dim myMassCount As Integer = 0
        Dim myVol As Double = 0.0
        ' We need to fill it with the triangles of the meshes of selected solids
        Dim oEnt As Entity
        Dim myLayerName As String
        Dim vX As Double
        Dim vY As Double
        Dim vZ As Double
        Dim vXX As Double
        Dim vYY As Double
        Dim vZZ As Double
        Dim vXY As Double
        Dim vZX As Double
        Dim vYZ As Double
        Dim lMomentOfInertiaAboutPoint As MomentOfInertia
        Dim lMomentOfInertiaAboutCentroid As MomentOfInertia

        Dim i As Integer
        ' All selected meshes go into one VolumeProperties, so the volume is computed over their
        ' combined triangles rather than per entity.
        For i = 0 To Entities.Count - 1
            oEnt = Entities(i)
            myLayerName = GetLayerName(oEnt)
            If oEnt.Selected And myLayerName = m_CurrentLayer Then
                If TypeOf oEnt Is IFace Then
                    Dim oShell As IFace = oEnt
                    Dim oMesh = oShell.GetPolygonMeshes
                    For Each mesh In oMesh
                        myMP.Add(mesh.Vertices, mesh.Triangles)
                    Next
                End If
                myMassCount += 1
            End If
        Next
        ' Results are read only when Centroid is set; otherwise myVol stays at 0 and the function
        ' returns 0.
        If Not IsNothing(myMP.Centroid) Then
            ' GetResults also fills the centroid and inertia outputs, but only the volume is used
            ' afterward.
            myMP.GetResults(myMP.Volume, myMP.Centroid, vX, vY, vZ, vXX, vYY, vZZ, vXY, vZX, vYZ, lMomentOfInertiaAboutPoint, lMomentOfInertiaAboutCentroid)
            myVol += myMP.Volume
        End If
        ' Negative totals are clamped to zero and the result passes through Math.Abs, so the
        ' caller never sees a negative volume.
        If myVol < 0 Then myVol = 0
        ' Return the total volume
        GetVolume = Math.Abs(myVol)
        Exit Function
Catch_Renamed:
        Call ShowErrorMessage(Err.Description, "Function GetVolume", "DraftingViewportLayout.vb")
        Resume Next
    End Function


    ''' <summary>
    ''' Returns twice the radius of the first selected circle or arc on the current layer, or 0 when
    ''' there is none.
    ''' </summary>
    Public Function GetDiameter() As Double

        On Error GoTo Catch_Renamed

        Dim W As Boolean


        Dim oEnt As Entity
        Dim myLayerName As String
        Dim k As Integer
        Dim Radius As Double
        Dim diametro As Double
        For k = 0 To Entities.Count - 1
            oEnt = Entities(k)
            myLayerName = GetLayerName(oEnt)
            If oEnt.Selected And myLayerName = m_CurrentLayer Then
                ' Once a diameter has been found, every later selected entity on the layer, of any
                ' type, is deselected and skipped, so only one measured object stays selected.
                If W Then
                    oEnt.Selected = False
                    Continue For
                End If
                If TypeOf oEnt Is Circle Then
                    Dim myCircle As Circle = CType(oEnt, Circle)
                    Dim myCenter As Point3D = myCircle.Center
                    Radius = myCircle.Radius
                    ' For example, a radius of 12.5 gives a diameter of 25.
                    diametro = (Radius * 2)
                    W = True
                ElseIf TypeOf oEnt Is Arc Then
                    Dim myArc As Arc = CType(oEnt, Arc)
                    Radius = myArc.Radius
                    diametro = (Radius * 2)
                    W = True
                End If
            End If
        Next
        If W Then
            GetDiameter = diametro
            Exit Function
        End If
        GetDiameter = 0

        Exit Function
Catch_Renamed:
        Call ShowErrorMessage(Err.Description, "Function GetDiameter", "DraftingViewportLayout.vb")
        Resume Next

    End Function

    ''' <summary>
    ''' Line(1) and Line(2) are the two lines to measure, and index 0 is not read. Returns the angle
    ''' as a string. An empty string means no angle could be measured, and "0" means a zero angle.
    ''' As a side effect, AngleArc is set to the arc that marks the measured angle.
    ''' </summary>
    Public Function GetAngleBetweenLines(ByVal Line() As Line, ByVal MyMousePoint As Point3D) As String
        On Error GoTo Catch_Renamed

        Dim Ip1 As Point3D

        Dim AngleDiff As Double
        Dim IntersectCode As Short


        Dim x1 As Double
        Dim Y1 As Double
        Dim x2 As Double
        Dim Y2 As Double
        Dim x3 As Double
        Dim y3 As Double
        Dim x4 As Double
        Dim y4 As Double

        Dim pointX As Double
        Dim pointY As Double

        Dim ShortX1 As Double
        Dim ShortY1 As Double
        Dim ShortX2 As Double
        Dim ShortY2 As Double

        Dim AngleRad As Double
        Dim W As Double

        Dim Angle As Double

        Dim MyPlane As Plane

        Dim P1 As Point3D = Nothing
        Dim P2 As Point3D = Nothing
        Dim AngleIp As Arc = Nothing

        Dim AtFaceZOffset As Double = 10

        ' mPlane is replaced by the plane of the two lines for the calls below; this saved copy is
        ' put back at Continue_2 on every normal exit path.
        MyPlane = mPlane

        mPlane = New Plane(Line(1).StartPoint, Line(1).EndPoint, Line(2).MidPoint)
        If Not mPlane.IsValid Then mPlane = New Plane(Line(1).StartPoint, Line(1).EndPoint, Line(2).StartPoint)
        If Not mPlane.IsValid Then mPlane = New Plane(Line(1).StartPoint, Line(1).EndPoint, Line(2).EndPoint)

        Angle = 0
        ' With no valid plane, Angle stays 0, which later turns into the empty-string result.
        If Not mPlane.IsValid Then
            GoTo Continue_2
        End If

        ' checking that both lines lie in the plane
        Dim pl As LinearPath = New LinearPath(New Point3D() {})
        pl.Vertices = New Point3D(3) {}
        pl.Vertices(0) = Line(1).StartPoint
        pl.Vertices(1) = Line(1).EndPoint
        pl.Vertices(2) = Line(2).StartPoint
        pl.Vertices(3) = Line(2).EndPoint
        ' All four endpoints must lie within 0.01 of the plane; lines that are not coplanar give
        ' no angle.
        If Not pl.IsInPlane(mPlane, 0.01) Then
            GoTo Continue_2
        End If

        ' AtFaceZOffset becomes the radius of the marker arc. If either line is shorter than 10,
        ' the half length is always raised back to 10 by the clamp below. Otherwise it is the
        ' shorter length divided by 8, with a floor of 10. For example, lengths of 200 and 120
        ' give 15, and lengths of 40 and 60 give 10.
        If Line(1).Length < AtFaceZOffset Then
            AtFaceZOffset = Line(1).Length / 2
        ElseIf Line(2).Length < AtFaceZOffset Then
            AtFaceZOffset = Line(2).Length / 2
        Else
            Dim mH As Double
            If Line(1).Length < Line(2).Length Then
                mH = Line(1).Length
            Else
                mH = Line(2).Length
            End If
            If mH > AtFaceZOffset Then AtFaceZOffset = (mH / 8)
        End If
        If AtFaceZOffset < 10 Then AtFaceZOffset = 10

        Dim MySelectedPoint As Point3D = Line(1).StartPoint
        ' Each endpoint is mapped through GetWorkingPlanePoint, and only its X and Y are used, so
        ' the intersection and angle work is done in 2D.
        MySelectedPoint = GetWorkingPlanePoint(MySelectedPoint)
        x1 = MySelectedPoint.X
        Y1 = MySelectedPoint.Y

        Dim MyLineEndPoint As Point3D = Line(1).EndPoint
        MyLineEndPoint = GetWorkingPlanePoint(MyLineEndPoint)
        x2 = MyLineEndPoint.X
        Y2 = MyLineEndPoint.Y

        Dim MyLineStartPoint As Point3D = Line(2).StartPoint
        MyLineStartPoint = GetWorkingPlanePoint(MyLineStartPoint)
        x3 = MyLineStartPoint.X
        y3 = MyLineStartPoint.Y

        Dim MyLineEndPoint2 As Point3D = Line(2).EndPoint
        MyLineEndPoint2 = GetWorkingPlanePoint(MyLineEndPoint2)
        x4 = MyLineEndPoint2.X
        y4 = MyLineEndPoint2.Y

        ' The rest of the measurement runs only when oMath.InterSectLines reports an intersection
        ' point (pointX, pointY).
        If oMath.InterSectLines(x1, Y1, x2, Y2, x3, y3, x4, y4, pointX, pointY, IntersectCode) Then
            Ip1 = New Point3D(pointX, pointY, 0)
            oMath.Distance(x1, Y1, pointX, pointY, ShortX1)
            oMath.Distance(x2, y2, pointX, pointY, ShortX2)

            ' The endpoint of each line that lies nearer the intersection is replaced by the
            ' intersection point, so each line now runs from the vertex to its far end. The ShortX
            ' variables hold distances here and are reused for coordinates below.
            If ShortX1 < ShortX2 Then
                x1 = pointX
                Y1 = pointY
            Else
                x2 = pointX
                y2 = pointY
            End If

            oMath.Distance(x3, y3, pointX, pointY, ShortX1)
            oMath.Distance(x4, y4, pointX, pointY, ShortX2)

            If ShortX1 < ShortX2 Then
                x3 = pointX
                y3 = pointY
            Else
                x4 = pointX
                y4 = pointY
            End If


            ' For each line, the far end is whichever endpoint oMath.FnSamePoint does not match to
            ' the intersection.
            If oMath.FnSamePoint(x1, Y1, pointX, pointY) = 1 Then
                ShortX1 = x2
                ShortY1 = y2
            Else
                ShortX1 = x1
                ShortY1 = Y1
            End If

            If oMath.FnSamePoint(x3, y3, pointX, pointY) = 1 Then
                ShortX2 = x4
                ShortY2 = y4
            Else
                ShortX2 = x3
                ShortY2 = y3
            End If

            ' P1 and P2 lie on each line's direction at AtFaceZOffset from the intersection; they
            ' become the ends of the marker arc centred on Ip1.
            oMath.LineInclination(ShortX1, ShortY1, pointX, pointY, AngleRad)
            oMath.PolarPoint(pointX, pointY, AtFaceZOffset, AngleRad, ShortX1, ShortY1)
            P1 = New Point3D(ShortX1, ShortY1, 0)
            oMath.LineInclination(ShortX2, ShortY2, pointX, pointY, W)
            oMath.PolarPoint(pointX, pointY, AtFaceZOffset, W, ShortX1, ShortY1)
            P2 = New Point3D(ShortX1, ShortY1, 0)

            ' The points and the line coordinates are swapped together so that the first line
            ' always has the smaller inclination and the arc runs from the lower angle to the
            ' higher.
            If (AngleRad > W) Then
                Swap(P1.X, P2.X)
                Swap(P1.Y, P2.Y)
                Swap(P1.Z, P2.Z)
                Swap(x1, x3)
                Swap(Y1, y3)
                Swap(x2, x4)
                Swap(y2, y4)
            End If

            ' The cursor point comes from the caller when given; otherwise the stored
            ' mouseLocation is projected onto the lines' plane.
            If MyMousePoint Is Nothing Then
                ScreenToPlane(mouseLocation, mPlane, MySelectedPoint)
            Else
                MySelectedPoint = MyMousePoint
            End If

            MySelectedPoint = GetWorkingPlanePoint(MySelectedPoint)

            ' If the cursor does not fall within the arc from P1 to P2 about Ip1, both lines are
            ' swapped. The measured side then follows the cursor, so the user can pick either the
            ' angle or its supplement-side sector.
            If Not oMath.CheckPointOnArc(Ip1.X, Ip1.Y, P1.X, P1.Y, P2.X, P2.Y, MySelectedPoint.X, MySelectedPoint.Y) Then
                Swap(P1.X, P2.X)
                Swap(P1.Y, P2.Y)
                Swap(P1.Z, P2.Z)
                Swap(x1, x3)
                Swap(Y1, y3)
                Swap(x2, x4)
                Swap(y2, y4)
            End If

            If MyMousePoint Is Nothing Then
                ScreenToPlane(mouseLocation, mPlane, MySelectedPoint)
            Else
                MySelectedPoint = MyMousePoint
            End If

            MySelectedPoint = GetWorkingPlanePoint(MySelectedPoint)
            pointX = MySelectedPoint.X
            pointY = MySelectedPoint.Y

            ' oMath.Angle2Lines uses the cursor point and both lines to produce AngleDiff, the
            ' value that is returned, and Angle, which decides below whether an arc is built.
            oMath.Angle2Lines(pointX, pointY, x1, Y1, x2, y2, x3, y3, x4, y4, AngleDiff, Angle)

            If Angle <> 0 Then
                ' The 2D points are mapped back to model space before the arc is built.
                Ip1 = GetRealPlanePoint(Ip1)
                P1 = GetRealPlanePoint(P1)
                P2 = GetRealPlanePoint(P2)

                AngleIp = New Arc(Ip1, P1, P2)

                ' The arc through P1 and P2 about Ip1 may sweep the other way. Depending on
                ' oMath.FnZero of the gap between its sweep and AngleDiff, it is rebuilt through
                ' P2, its own midpoint and P1.
                If oMath.FnZero(AngleIp.AngleInDegrees - AngleDiff) = 0 Then
                    AngleIp = New Arc(P2, AngleIp.MidPoint, P1, True)
                End If

                AngleArc = AngleIp
            End If

        End If

Continue_2:

        mPlane = MyPlane

        ' A zero Angle, including every early jump to Continue_2, forces the empty-string result.
        If Angle = 0 Then AngleDiff = -1

        If AngleDiff = -1 Then
            GetAngleBetweenLines = ""
            Exit Function
        End If

        If AngleDiff = 0 Then
            GetAngleBetweenLines = "0"
            Exit Function
        End If


        GetAngleBetweenLines = FormatNumberToString(AngleDiff)

        Exit Function

Catch_Renamed:
        Call ShowErrorMessage(Err.Description, "Function GetAngleBetweenLines", "DraftingViewportLayout.vb")
        Resume Next
    End Function


    ''' <summary>
    ''' Measures the angle between exactly two lines and returns it as a number, with 0 when no
    ''' angle is available. Lines from EdgeLines take priority over selected entities. When two
    ''' selected lines are used, clones of them are returned through AngleLines.
    ''' </summary>
    Public Function GetAngle(ByRef AngleLines As Line()) As Double

        On Error GoTo Catch_Renamed

        Dim Ang As String
        Dim i As Integer
        Dim j As Integer

        Dim TempAngIdxs(2) As Line


        AngleArc = Nothing

        Ang = ""


        ' When edge lines exist, the first two are used; with only one edge line, nothing is
        ' measured and the result is 0.
        If EdgeLineCnt <> 0 Then
            If Not EdgeLineCnt < 2 Then
                TempAngIdxs(1) = EdgeLines(0)
                TempAngIdxs(2) = EdgeLines(1)
                Ang = GetAngleBetweenLines(TempAngIdxs, Nothing)
            End If
        Else
            For i = 0 To Entities.Count - 1
                Dim oEnt As Entity = Entities(i)

                Dim myLayerName As String = GetLayerName(oEnt)


                If oEnt.Selected And myLayerName = m_CurrentLayer Then
                    If TypeOf oEnt Is Line Then
                        j = j + 1
                        ' Only the first two selected lines are kept, in slots 1 and 2, to match
                        ' the indexing that GetAngleBetweenLines reads.
                        If j <= 2 Then TempAngIdxs(j) = CType(oEnt, Line)
                    Else
                        ' Selected non-line entities on the current layer are deselected, so only
                        ' lines remain selected.
                        oEnt.Selected = False
                    End If
                End If
            Next

            If j = 2 Then
                ' AngleLines is resized to two elements and filled only in this case; on every
                ' other path it keeps its previous contents.
                ReDim AngleLines(1)
                AngleLines(0) = TempAngIdxs(1).Clone()
                AngleLines(1) = TempAngIdxs(2).Clone()
                Ang = GetAngleBetweenLines(TempAngIdxs, Nothing)
            ElseIf j > 2 Then
                ' With more than two lines selected, the whole selection is cleared and the result
                ' is 0.
                Entities.ClearSelection()

            End If
        End If

        Invalidate()
        ' Val turns the empty-string "no angle" result into 0.
        GetAngle = Val(Ang)
        Exit Function

Catch_Renamed:
        Call ShowErrorMessage(Err.Description, "Function GetAngle", "DraftingViewportLayout.vb")
        Resume Next

    End Function
    ''' <summary>
    ''' Same selection and measuring rules as the overload above, without handing back copies of the
    ''' lines.
    ''' </summary>
    Public Function GetAngle() As Double

        On Error GoTo Catch_Renamed

        Dim WAngle As String
        Dim i As Integer
        Dim j As Integer

        Dim TempAngIdxs(2) As Line


        AngleArc = Nothing

        WAngle = ""


        If EdgeLineCnt <> 0 Then
            If Not EdgeLineCnt < 2 Then
                TempAngIdxs(1) = EdgeLines(0)
                TempAngIdxs(2) = EdgeLines(1)
                WAngle = GetAngleBetweenLines(TempAngIdxs, Nothing)
            End If
        Else
            For i = 0 To Entities.Count - 1
                Dim oEnt As Entity = Entities(i)

                Dim myLayerName As String = GetLayerName(oEnt)


                If oEnt.Selected And myLayerName = m_CurrentLayer Then
                    If TypeOf oEnt Is Line Then
                        j = j + 1
                        If j <= 2 Then TempAngIdxs(j) = CType(oEnt, Line)
                    Else
                        oEnt.Selected = False
                    End If
                End If
            Next

            If j = 2 Then
                WAngle = GetAngleBetweenLines(TempAngIdxs, Nothing)
            ElseIf j > 2 Then
                Entities.ClearSelection()

            End If
        End If

        Invalidate()
        GetAngle = Val(WAngle)
        Exit Function

Catch_Renamed:
        Call ShowErrorMessage(Err.Description, "Function GetAngle", "DraftingViewportLayout.vb")
        Resume Next

    End Function


    ''' <summary>
    ''' Computed like GetVolume, scaled by myDensity.
    ''' </summary>
    Public Function GetMass() As Double
        On Error GoTo Catch_Renamed
        ' we need to create a new Mass Properties object
        Dim myMP As VolumeProperties = New VolumeProperties()
        Dim myMassCount As Integer = 0
        Dim myVol As Double = 0.0
        ' With the density fixed at 1, the mass is numerically equal to the volume.
        Dim myDensity As Double = 1
        ' We need to fill it with the triangles of the meshes of selected solids
        Dim oEnt As Entity
        Dim myLayerName As String
        Dim vX As Double
        Dim vY As Double
        Dim vZ As Double
        Dim vXX As Double
        Dim vYY As Double
        Dim vZZ As Double
        Dim vXY As Double
        Dim vZX As Double
        Dim vYZ As Double
        Dim lMomentOfInertiaAboutPoint As MomentOfInertia
        Dim lMomentOfInertiaAboutCentroid As MomentOfInertia

        Dim i As Integer
        For i = 0 To Entities.Count - 1
            oEnt = Entities(i)
            myLayerName = GetLayerName(oEnt)
            If oEnt.Selected And myLayerName = m_CurrentLayer Then
                If TypeOf oEnt Is IFace Then
                    Dim oShell As IFace = oEnt
                    Dim oMesh = oShell.GetPolygonMeshes
                    For Each mesh In oMesh
                        myMP.Add(mesh.Vertices, mesh.Triangles)
                    Next
                End If
                myMassCount += 1
            End If
        Next
        If Not IsNothing(myMP.Centroid) Then
            myMP.GetResults(myMP.Volume, myMP.Centroid, vX, vY, vZ, vXX, vYY, vZZ, vXY, vZX, vYZ, lMomentOfInertiaAboutPoint, lMomentOfInertiaAboutCentroid)
            myVol += (myMP.Volume * myDensity)
        End If
        If myVol < 0 Then myVol = 0
        ' Return the total mass
        GetMass = Math.Abs(myVol)
        Exit Function
Catch_Renamed:
        Call ShowErrorMessage(Err.Description, "Function GetMass", "DraftingViewportLayout.vb")
        Resume Next
    End Function


    ''' <summary>
    ''' Returns the summed absolute area. Closed shapes from GetSelectedShapes are used first; only
    ''' when none of them is closed are selected face meshes and closed planar curves on the current
    ''' layer measured instead.
    ''' </summary>
    Public Function GetArea() As Double
        On Error GoTo Catch_Renamed

        Dim myLayerName As String
        Dim i As Integer
        Dim j As Integer

        Dim Y As Boolean

        Dim X() As Double
        Dim myY() As Double
        Dim Z1() As Double

        Dim Ip As New List(Of Point3D)

        Dim MyArea As New AreaProperties()

        Dim myArea1 As Double
        Dim SumArea As Double
        Dim cont As Integer


        Dim oEnt As Entity

        ' The shape buffers are reset to a single element before GetSelectedShapes refills them.
        ReDim MyShapePoints(0)
        ReDim MyEntN(0)
        ReDim MyParent(0)

        If (GetSelectedShapes(MyShapePoints, MyEntN, MyParent) > 0) Then
            Y = False
            ' Shape lists are read from index 1, so slot 0 is never measured.
            For i = 1 To UBound(MyShapePoints)
                Ip = MyShapePoints(i)
                If IsClosed(Ip) Then
                    Dim LinearPathEnt As LinearPath = New LinearPath(Ip)
                    ' Coordinates are copied into arrays filled from index 1, leaving index 0 at
                    ' zero. Only X and Y are passed to oMath.VerticesArea, so the area is taken in
                    ' the XY projection.
                    ReDim X(LinearPathEnt.Vertices.Count)
                    ReDim myY(LinearPathEnt.Vertices.Count)
                    ReDim Z1(LinearPathEnt.Vertices.Count)
                    For j = 1 To LinearPathEnt.Vertices.Count
                        X(j) = LinearPathEnt.Vertices(j - 1).X
                        myY(j) = LinearPathEnt.Vertices(j - 1).Y
                        Z1(j) = LinearPathEnt.Vertices(j - 1).Z
                    Next
                    oMath.VerticesArea(X, myY, myArea1)
                    SumArea += Math.Abs(myArea1)
                    Y = True
                End If
            Next
            ' Any closed shape ends the method here with the shape total.
            If Y Then
                If SumArea < 0 Then SumArea = 0

                GetArea = SumArea
                Exit Function
            End If

        End If

        ' Fallback: each face mesh gets its own AreaProperties, and the absolute areas are summed.
        For i = 0 To Entities.Count - 1
            oEnt = Entities(i)
            myLayerName = GetLayerName(oEnt)
            If oEnt.Selected And myLayerName = m_CurrentLayer Then
                If TypeOf oEnt Is IFace Then
                    Dim oShell As IFace = oEnt
                    Dim oMesh = oShell.GetPolygonMeshes
                    For Each mesh In oMesh
                        Dim MyAreaProperty As New AreaProperties()
                        MyAreaProperty.Add(mesh.Vertices, mesh.Triangles)
                        SumArea += Math.Abs(MyAreaProperty.Area)
                    Next
                ElseIf TypeOf oEnt Is ICurve Then
                    Dim CurveEnt As ICurve = oEnt
                    Dim MyPlane As Plane = Nothing
                    Dim MyAreaProperty As New AreaProperties()
                    ' Curves add area only when they are closed and planar within 0.1. The
                    ' detected plane is then used to measure the enclosed region.
                    If CurveEnt.IsClosed AndAlso CurveEnt.IsPlanar(0.1, MyPlane) Then
                        MyAreaProperty.Add(MyPlane, oEnt.Vertices)
                        SumArea += Math.Abs(MyAreaProperty.Area)
                    End If
                End If
                cont = cont + 1
            End If
        Next
        If SumArea < 0 Then SumArea = 0

        GetArea = SumArea

        Exit Function

Catch_Renamed:
        Call ShowErrorMessage(Err.Description, "Function GetArea", "DraftingViewportLayout.vb")
        Resume Next
    End Function

    ''' <summary>
    ''' Turns the view to look along the normal of the selected face or, failing that, of the
    ''' selected edges. Returns whether a plane was found. ClearAll runs in both cases.
    ''' </summary>
    Public Function ViewAtSelectedFace() As Boolean
        Dim PlanePoints() As Point3D = Nothing
        ' GetFacePlane also returns the face's points in PlanePoints, which are used below for
        ' zooming.
        Dim myPlane As Plane = GetFacePlane(PlanePoints)

        Dim VectorAxis As Vector3D

        Dim MyLinePoints As Point3D() = Nothing

        Dim result As Boolean = False

        EndTextBoxes()

        If Not myPlane Is Nothing Then
            If myPlane.IsValid Then
                result = True
            End If
        End If

        If Not result Then
            ' The edge fallback does not fill PlanePoints, so no zoom is applied when the plane
            ' comes from edges.
            If GetSelectedEdgesPlane(myPlane, MyLinePoints) Then
                result = True
            End If
        End If

        If result Then
            VectorAxis = myPlane.AxisZ

            ' The view direction is the plane's Z axis.
            SetView(VectorAxis, True, magnetRange, False)
            Invalidate()

            Dim point1, Point2 As System.Drawing.Point

            If Not PlanePoints Is Nothing Then
                ' The view zooms to the face only when GetFaceScreenZoomPoints finds screen
                ' corners for it.
                If Me.GetFaceScreenZoomPoints(PlanePoints, point1, Point2) Then
                    ZoomWindow(point1, Point2)
                End If
            End If

            ' The face highlight state is reset after the view change, so the face is no longer
            ' drawn as selected.
            FaceV.Clear()
            SelectedFaceV.Clear()

            FaceV = New List(Of Point3D())
            Invalidate()
            ReDim FaceEntityIndexes(0)
        End If

        ClearAll()

        Return result
    End Function

    ''' <summary>
    ''' Replaces AxisLines(id) with three lines of length 20 along X, Y and Z from the origin, each
    ''' moved by MyTransformation. For example, a pure translation by (5, 0, 0) gives an X axis from
    ''' (5, 0, 0) to (25, 0, 0). AxisLines must already have an element at id.
    ''' </summary>
    Private Sub CreateAssembleAxis(id As Integer, MyTransformation As Transformation)
        On Error GoTo Catch_Renamed
        Dim Line As Line = Nothing
        AxisLines(id) = New List(Of Line)
        AxisLines(id).Clear()
        Line = New Line(New Point3D(0, 0, 0), New Point3D(20, 0, 0))
        Line.TransformBy(MyTransformation)
        AxisLines(id).Add(Line)
        Line = New Line(New Point3D(0, 0, 0), New Point3D(0, 20, 0))
        Line.TransformBy(MyTransformation)
        AxisLines(id).Add(Line)
        Line = New Line(New Point3D(0, 0, 0), New Point3D(0, 0, 20))
        Line.TransformBy(MyTransformation)
        AxisLines(id).Add(Line)
        Exit Sub
Catch_Renamed:
        Call ShowErrorMessage(Err.Description, "Sub CreateAssembleAxis", "DraftingViewportLayout.vb")
        Resume Next
    End Sub
End Class
End Namespace
