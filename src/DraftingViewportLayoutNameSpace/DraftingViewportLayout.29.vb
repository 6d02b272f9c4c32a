' Builds a polar array from the selected entities of the current layer. Each entity is copied
' ArrayCnt times, the copies are shifted onto positions spaced ArrayAngle apart around the given
' circle, and then the originals are deleted. Points go through GetWorkingPlanePoint before the
' X/Y offsets are added, and through GetRealPlanePoint before the new entity is built, so all
' offset arithmetic happens in working-plane coordinates. One undo snapshot is pushed before any
' change, and bPauseUndo is held True while AddAndRefresh and DeleteSelectedEntities run. New
' entities take m_CurrentLayer and m_CurrentColor, not the source entity's layer or colour.
Option Strict Off
Option Explicit On

Imports System.Math
Imports devDept.Eyeshot.Entities
Imports Eyeshot = devDept.Eyeshot
Imports Geometry = devDept.Geometry
Imports Graphics = devDept.Graphics

Namespace DraftingViewportLayoutNameSpace
Partial Friend Class DraftingViewportLayout
    Inherits Eyeshot.ViewportLayout

#Region "Private fields"
#End Region

#Region "Methode"
    ' This sub create an array of entities flat around the specified center
    Private Sub DoPolarArray(ByVal PolarCircle As Circle, ByVal ArrayAngle As Double, ByVal ArrayCnt As Integer,
                             ByVal SelectedCenterX As Double, ByVal SelectedCenterY As Double)
        ' Any runtime error jumps to ErrorHandler, which reports it and resumes at the statement
        ' after the one that failed, so one bad entity or copy does not end the whole array.
        On Error GoTo ErrorHandler
        Dim mSP As New Geometry.Point3D
        Dim mEP As New Geometry.Point3D
        Dim mCP As New Geometry.Point3D
        Dim mXY As New Geometry.Point3D
        Dim Quad As Int16
        Dim IterCnt As Integer
        Dim LineArcEntity As Eyeshot.Entities.Line
        Dim vInt() As Geometry.Point3D
        Dim ArrayAngle1 As Double
        Dim Cnt As Integer
        Dim OrgPoint As Geometry.Point3D = GetWorkingPlanePoint(PolarCircle.Center)
        Dim Radius As Double = PolarCircle.Radius
        Dim LinearPath As LinearPath
        Dim Angle As Double = 0
        Dim OrixX As Double = 0
        Dim OrixY As Double = 0
        Dim DistAngle As Double
        'Limit in 360  degree
        If ArrayAngle > 360 Then ArrayAngle = 360
        ' ArrayAngle is the step between neighbouring copies, not the total sweep, and it is
        ' capped at 360 above. A zero step or zero count returns before the undo snapshot, so
        ' nothing changes. A negative count passes these checks, but then every copy loop runs
        ' zero times.
        If ArrayAngle = 0 Then Exit Sub
        If ArrayCnt = 0 Then Exit Sub
        ArrayAngle1 = ArrayAngle
        'Add
        PushUndo()
        ' TopLeft is the selection centre passed in. Angle is the inclination from it to the array
        ' centre as computed by oMath.LineInclination; it becomes the start angle of copy 1 and
        ' the direction handed to PolarPoint.
        Dim TopLeft As New Geometry.Point3D(SelectedCenterX, SelectedCenterY, 0)
        Dim ArrayCenter As Geometry.Point3D = GetWorkingPlanePoint(PolarCircle.Center)
        oMath.LineInclination(TopLeft.X, TopLeft.Y, ArrayCenter.X, ArrayCenter.Y, Angle)
        ' OrixX/OrixY translate the selection centre onto the array centre, and adding them to any
        ' point moves it by the same amount. Example: selection at (0,0), array centre (30,40) and
        ' Radius 20 give Orix (30,40) and DistAngle = 50 - 20 = 30.
        OrixX = ArrayCenter.X - SelectedCenterX
        OrixY = ArrayCenter.Y - SelectedCenterY
        'Distanza Tra Centro array e centro blocco selezionato
        DistAngle = Sqrt(Pow(OrixX, 2) + Pow(OrixY, 2)) - Radius
        ' Set only after PushUndo, so the single snapshot covers the whole array, and held until
        ' every copy is added and the originals are deleted.
        bPauseUndo = True
        Dim OrEntityArray As Boolean = False
        ' The upper bound is fixed when the For starts, so anything appended to Entities during
        ' the loop lies past it and is not visited.
        For Cnt = 0 To Entities.Count - 1
            Dim Entity As Entity = Entities(Cnt)
            Dim layerName As String = GetLayerName(Entity)
            ' Selected entities on other layers are deselected here, so they are neither copied
            ' nor removed by DeleteSelectedEntities at the end.
            If (Entity.Selected) And (layerName <> m_CurrentLayer) Then Entity.Selected = False
            If (Entity.Selected) And (layerName = m_CurrentLayer) Then
                If TypeOf (Entity) Is Eyeshot.Entities.Point Then
                    Dim ThisEntity As Eyeshot.Entities.Point = Entity
                    ' Copy IterCnt uses the angle ArrayAngle*(IterCnt-1)+Angle, so copy 1 sits at
                    ' Angle itself. With ArrayAngle 90 and Angle 10, copies 1..4 use 10, 100, 190
                    ' and 280. Every entity type below applies the same formula and Radius to each
                    ' of its points.
                    For IterCnt = 1 To ArrayCnt
                        mSP = New Geometry.Point3D
                        mSP = GetWorkingPlanePoint(ThisEntity.StartPoint)
                        mSP.X = OrixX + mSP.X + oMath.FnCos(ArrayAngle * (IterCnt - 1) + Angle) * Radius
                        mSP.Y = OrixY + mSP.Y + oMath.FnSin(ArrayAngle * (IterCnt - 1) + Angle) * Radius
                        ' The shifted point, DistAngle and Angle go to oMath.PolarPoint, and its
                        ' result in mXY replaces the point. Every branch repeats this step after
                        ' the cos/sin offset.
                        oMath.PolarPoint(mSP.X, mSP.Y, DistAngle, Angle, mXY.X, mXY.Y)
                        mSP.X = mXY.X
                        mSP.Y = mXY.Y
                        ' Z here is whatever GetWorkingPlanePoint returned, because mSP is that
                        ' point with only X and Y rewritten.
                        AddAndRefresh(New Eyeshot.Entities.Point(GetRealPlanePoint(mSP)), m_CurrentLayer, m_CurrentColor)
                    Next
                    OrEntityArray = True
                ElseIf TypeOf (Entity) Is Eyeshot.Entities.Line Then
                    ' Start and end receive identical offsets, so each copy is the original line
                    ' translated, keeping its length and direction.
                    LineArcEntity = Entity
                    For IterCnt = 1 To ArrayCnt
                        mSP = New Geometry.Point3D
                        mEP = New Geometry.Point3D
                        mSP = GetWorkingPlanePoint(LineArcEntity.StartPoint)
                        mEP = GetWorkingPlanePoint(LineArcEntity.EndPoint)
                        mSP.X = OrixX + mSP.X + oMath.FnCos(ArrayAngle * (IterCnt - 1) + Angle) * Radius
                        mSP.Y = OrixY + mSP.Y + oMath.FnSin(ArrayAngle * (IterCnt - 1) + Angle) * Radius
                        oMath.PolarPoint(mSP.X, mSP.Y, DistAngle, Angle, mXY.X, mXY.Y)
                        mSP.X = mXY.X
                        mSP.Y = mXY.Y
                        mEP.X = OrixX + mEP.X + oMath.FnCos(ArrayAngle * (IterCnt - 1) + Angle) * Radius
                        mEP.Y = OrixY + mEP.Y + oMath.FnSin(ArrayAngle * (IterCnt - 1) + Angle) * Radius
                        oMath.PolarPoint(mEP.X, mEP.Y, DistAngle, Angle, mXY.X, mXY.Y)
                        mEP.X = mXY.X
                        mEP.Y = mXY.Y
                        AddAndRefresh(New Eyeshot.Entities.Line(GetRealPlanePoint(mSP), GetRealPlanePoint(mEP)), m_CurrentLayer, m_CurrentColor)
                    Next
                    OrEntityArray = True
                ElseIf TypeOf (Entity) Is Arc Then
                    ' Start, end and centre all move by the same offset, so each copy keeps the
                    ' source arc's radius and sweep. Only X and Y are copied into the fresh
                    ' points, which leaves Z at a new Point3D's default.
                    Dim ArcEntity As Arc = Entity
                    Dim mStartPoint As Geometry.Point3D = GetWorkingPlanePoint(ArcEntity.StartPoint)
                    Dim mEndPoint As Geometry.Point3D = GetWorkingPlanePoint(ArcEntity.EndPoint)
                    Dim mCenter As Geometry.Point3D = GetWorkingPlanePoint(ArcEntity.Center)
                    Dim mRadius As Double = ArcEntity.Radius
                    mSP = New Geometry.Point3D
                    mSP.X = mCenter.X
                    mSP.Y = mCenter.Y
                    For IterCnt = 1 To ArrayCnt
                        mSP = New Geometry.Point3D
                        mEP = New Geometry.Point3D
                        mCP = New Geometry.Point3D
                        mSP.X = mStartPoint.X
                        mSP.Y = mStartPoint.Y
                        mEP.X = mEndPoint.X
                        mEP.Y = mEndPoint.Y
                        mCP.X = mCenter.X
                        mCP.Y = mCenter.Y
                        ' Move Start
                        mSP.X = OrixX + mSP.X + oMath.FnCos(ArrayAngle * (IterCnt - 1) + Angle) * Radius
                        mSP.Y = OrixY + mSP.Y + oMath.FnSin(ArrayAngle * (IterCnt - 1) + Angle) * Radius
                        oMath.PolarPoint(mSP.X, mSP.Y, DistAngle, Angle, mXY.X, mXY.Y)
                        mSP.X = mXY.X
                        mSP.Y = mXY.Y
                        ' Move End
                        mEP.X = OrixX + mEP.X + oMath.FnCos(ArrayAngle * (IterCnt - 1) + Angle) * Radius
                        mEP.Y = OrixY + mEP.Y + oMath.FnSin(ArrayAngle * (IterCnt - 1) + Angle) * Radius
                        oMath.PolarPoint(mEP.X, mEP.Y, DistAngle, Angle, mXY.X, mXY.Y)
                        mEP.X = mXY.X
                        mEP.Y = mXY.Y
                        ' Move Center
                        mCP.X = OrixX + mCP.X + oMath.FnCos(ArrayAngle * (IterCnt - 1) + Angle) * Radius
                        mCP.Y = OrixY + mCP.Y + oMath.FnSin(ArrayAngle * (IterCnt - 1) + Angle) * Radius
                        oMath.PolarPoint(mCP.X, mCP.Y, DistAngle, Angle, mXY.X, mXY.Y)
                        mCP.X = mXY.X
                        mCP.Y = mXY.Y

                        ' The Arc is rebuilt from centre, start and end in real-plane coordinates,
                        ' then regenerated at a fixed 0.01 tolerance before it is added.
                        Dim retArc As New Eyeshot.Entities.Arc(GetRealPlanePoint(mCP), GetRealPlanePoint(mSP), GetRealPlanePoint(mEP))
                        retArc.Regen(0.01)
                        AddAndRefresh(retArc, m_CurrentLayer, m_CurrentColor)
                    Next
                    OrEntityArray = True
                ElseIf TypeOf (Entity) Is Circle Then
                    ' Only the centre moves; each copy is a new Circle on mPlane with the source
                    ' radius.
                    Dim p As Eyeshot.Entities.Circle = Entity
                    Dim c As Geometry.Point3D = GetWorkingPlanePoint(p.Center)
                    Dim circleRadius As Double = p.Radius
                    For IterCnt = 1 To ArrayCnt
                        mCP = New Geometry.Point3D
                        mCP.X = c.X
                        mCP.Y = c.Y
                        ' Move Center
                        mCP.X = OrixX + mCP.X + oMath.FnCos(ArrayAngle * (IterCnt - 1) + Angle) * Radius
                        mCP.Y = OrixY + mCP.Y + oMath.FnSin(ArrayAngle * (IterCnt - 1) + Angle) * Radius
                        oMath.PolarPoint(mCP.X, mCP.Y, DistAngle, Angle, mXY.X, mXY.Y)
                        mCP.X = mXY.X
                        mCP.Y = mXY.Y
                        Dim nc As New Circle(mPlane, GetRealPlanePoint(mCP), circleRadius)
                        ' The regen tolerance scales with size: radius 36 gives 36/720 = 0.05, and
                        ' radius 7.2 gives 0.01.
                        nc.Regen(circleRadius / 720.0)
                        AddAndRefresh(nc, m_CurrentLayer, m_CurrentColor)
                    Next
                    OrEntityArray = True
                ElseIf TypeOf (Entity) Is Eyeshot.Entities.Ellipse Then
                    ' Each copy is rebuilt on mPlane from the moved centre and the two radii
                    ' RadiusX and RadiusY, then regenerated at 0.01.
                    Dim ell As Eyeshot.Entities.Ellipse = Entity
                    Dim c As Geometry.Point3D = GetWorkingPlanePoint(ell.Center)
                    Dim rX As Double = ell.RadiusX
                    Dim rY As Double = ell.RadiusY
                    For IterCnt = 1 To ArrayCnt
                        mCP = New Geometry.Point3D
                        mCP.X = c.X
                        mCP.Y = c.Y
                        ' Move Center
                        mCP.X = OrixX + mCP.X + oMath.FnCos(ArrayAngle * (IterCnt - 1) + Angle) * Radius
                        mCP.Y = OrixY + mCP.Y + oMath.FnSin(ArrayAngle * (IterCnt - 1) + Angle) * Radius
                        oMath.PolarPoint(mCP.X, mCP.Y, DistAngle, Angle, mXY.X, mXY.Y)
                        mCP.X = mXY.X
                        mCP.Y = mXY.Y
                        Dim ne As New Eyeshot.Entities.Ellipse(mPlane, GetRealPlanePoint(mCP), rX, rY)
                        ne.Regen(0.01)
                        AddAndRefresh(ne, m_CurrentLayer, m_CurrentColor)
                    Next
                    OrEntityArray = True
                ElseIf TypeOf (Entity) Is Eyeshot.Entities.LinearPath Then
                    ' Every vertex gets the same offset for a given copy, and the shifted vertices
                    ' form a new LinearPath with the same vertex count n.
                    Dim lp As Eyeshot.Entities.LinearPath = Entity
                    Dim n = lp.Vertices.Count
                    For IterCnt = 1 To ArrayCnt ' Each selected entity loop for array cnt
                        ' A fresh array is declared on each pass, so no two copies are built from
                        ' the same array.
                        Dim pts(n - 1) As Geometry.Point3D
                        For z = 1 To n
                            mCP = New Geometry.Point3D
                            mCP = GetWorkingPlanePoint(lp.Vertices(z - 1))
                            ' Move Center
                            mCP.X = OrixX + mCP.X + oMath.FnCos(ArrayAngle * (IterCnt - 1) + Angle) * Radius
                            mCP.Y = OrixY + mCP.Y + oMath.FnSin(ArrayAngle * (IterCnt - 1) + Angle) * Radius
                            oMath.PolarPoint(mCP.X, mCP.Y, DistAngle, Angle, mXY.X, mXY.Y)
                            mCP.X = mXY.X
                            mCP.Y = mXY.Y
                            pts(z - 1) = New Geometry.Point3D
                            pts(z - 1).X = mCP.X
                            pts(z - 1).Y = mCP.Y
                            ' Only X and Y of the shifted vertex are kept before it is mapped back
                            ' to the real plane.
                            pts(z - 1) = GetRealPlanePoint(pts(z - 1))
                        Next
                        Dim nlp As New Eyeshot.Entities.LinearPath(pts)
                        AddAndRefresh(nlp, m_CurrentLayer, m_CurrentColor)
                    Next
                    OrEntityArray = True
                ElseIf TypeOf (Entity) Is Eyeshot.Entities.EllipticalArc Then
                    ' The elliptical arc is not rebuilt as an arc: its Vertices are shifted and
                    ' the copy is a LinearPath through them, so it becomes a polyline.
                    Dim ell As Eyeshot.Entities.EllipticalArc = Entity
                    Dim n = ell.Vertices.Count
                    For IterCnt = 1 To ArrayCnt ' Each selected entity loop for array cnt
                        Dim pts(n - 1) As Geometry.Point3D
                        For z = 1 To n
                            mCP = New Geometry.Point3D
                            mCP = GetWorkingPlanePoint(ell.Vertices(z - 1))
                            ' Move Center
                            mCP.X = OrixX + mCP.X + oMath.FnCos(ArrayAngle * (IterCnt - 1) + Angle) * Radius
                            mCP.Y = OrixY + mCP.Y + oMath.FnSin(ArrayAngle * (IterCnt - 1) + Angle) * Radius
                            oMath.PolarPoint(mCP.X, mCP.Y, DistAngle, Angle, mXY.X, mXY.Y)
                            mCP.X = mXY.X
                            mCP.Y = mXY.Y
                            pts(z - 1) = New Geometry.Point3D
                            pts(z - 1).X = mCP.X
                            pts(z - 1).Y = mCP.Y
                            pts(z - 1) = GetRealPlanePoint(pts(z - 1))
                        Next
                        Dim nlp As New LinearPath(pts)
                        AddAndRefresh(nlp, m_CurrentLayer, m_CurrentColor)
                    Next
                    OrEntityArray = True
                ElseIf TypeOf (Entity) Is Eyeshot.Entities.Curve Then
                    ' Curve gets the same handling: the copy is a LinearPath through the shifted
                    ' Vertices rather than a curve of the source type.
                    Dim crv As Eyeshot.Entities.Curve = Entity
                    Dim n = crv.Vertices.Count
                    For IterCnt = 1 To ArrayCnt ' Each selected entity loop for array cnt
                        Dim pts(n - 1) As Geometry.Point3D
                        For z = 1 To n
                            mCP = New Geometry.Point3D
                            mCP = GetWorkingPlanePoint(crv.Vertices(z - 1))
                            ' Move Center
                            mCP.X = OrixX + mCP.X + oMath.FnCos(ArrayAngle * (IterCnt - 1) + Angle) * Radius
                            mCP.Y = OrixY + mCP.Y + oMath.FnSin(ArrayAngle * (IterCnt - 1) + Angle) * Radius
                            oMath.PolarPoint(mCP.X, mCP.Y, DistAngle, Angle, mXY.X, mXY.Y)
                            mCP.X = mXY.X
                            mCP.Y = mXY.Y
                            pts(z - 1) = New Geometry.Point3D
                            pts(z - 1).X = mCP.X
                            pts(z - 1).Y = mCP.Y
                            pts(z - 1) = GetRealPlanePoint(pts(z - 1))
                        Next
                        Dim nlp As New Eyeshot.Entities.LinearPath(pts)
                        AddAndRefresh(nlp, m_CurrentLayer, m_CurrentColor)
                    Next
                    OrEntityArray = True
                ElseIf TypeOf (Entity) Is Eyeshot.Entities.CompositeCurve Then
                    ' CompositeCurve is also copied as a LinearPath through its shifted Vertices,
                    ' so its segment types are not kept.
                    Dim crv As Eyeshot.Entities.CompositeCurve = Entity
                    Dim n = crv.Vertices.Count
                    For IterCnt = 1 To ArrayCnt ' Each selected entity loop for array cnt
                        Dim pts(n - 1) As Geometry.Point3D
                        For z = 1 To n
                            mCP = New Geometry.Point3D
                            mCP = GetWorkingPlanePoint(crv.Vertices(z - 1))
                            ' Move Center
                            mCP.X = OrixX + mCP.X + oMath.FnCos(ArrayAngle * (IterCnt - 1) + Angle) * Radius
                            mCP.Y = OrixY + mCP.Y + oMath.FnSin(ArrayAngle * (IterCnt - 1) + Angle) * Radius
                            oMath.PolarPoint(mCP.X, mCP.Y, DistAngle, Angle, mXY.X, mXY.Y)
                            mCP.X = mXY.X
                            mCP.Y = mXY.Y
                            pts(z - 1) = New Geometry.Point3D
                            pts(z - 1).X = mCP.X
                            pts(z - 1).Y = mCP.Y
                            pts(z - 1) = GetRealPlanePoint(pts(z - 1))
                        Next
                        Dim nlp As New Eyeshot.Entities.LinearPath(pts)
                        AddAndRefresh(nlp, m_CurrentLayer, m_CurrentColor)
                    Next
                    OrEntityArray = True
                Else
                    ' Unhandled types are deselected so the final delete leaves them in place.
                    Entity.Selected = False
                End If
            End If
        Next
        ' Every selected entity that was not arrayed has been deselected above, so this removes
        ' the sources. When nothing was arrayed, the selection is left alone.
        If OrEntityArray Then
            DeleteSelectedEntities()
        End If
        ' Reached on the normal path and also after an error raised earlier in the routine, since
        ' Resume Next carries execution on through the following statements.
        bPauseUndo = False

        Exit Sub
' Reports the error with the routine and file names for context. Resume Next then continues at the
' statement after the failing one, so execution can still reach the loop tail and the cleanup
' below the failure.
ErrorHandler:
        ShowErrorMessage(Err.Description, "Sub DoPolarArray", "DraftingViewportLayout.vb")
        Resume Next

    End Sub
#End Region


End Class
End Namespace
