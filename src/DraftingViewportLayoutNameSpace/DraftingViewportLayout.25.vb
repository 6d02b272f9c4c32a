' Builds offset copies of the selected drawing entities on the current layer, and collects
' selected lines for extending. Results go into the shared arrays OffsetEntities, ExtendEntities
' and ExtendEntitiesIndex, each filled from index 1. GetOffset first tries whole closed shapes
' from GetSelectedShapes and retries with a coarser g_PRECISION while open shapes remain;
' otherwise it offsets each selected entity by itself. Geometry is worked in working-plane
' coordinates from GetWorkingPlanePoint, shifted in X and Y, then mapped back to the drawing
' through GetRealPlanePoint, whose mapping depends on mPlane. GetOffsetDistance turns the current
' mouse location into a distance from a picked point.
Imports devDept.Geometry
Imports devDept.Eyeshot
Imports devDept.Eyeshot.Entities
Imports devDept.Eyeshot.Translators
Imports devDept.Graphics
Imports System.ComponentModel
Imports EdgeGrinding.ModGeneral
Imports EdgeGrinding.modFile
Imports EdgeGrinding.DraftingViewportLayoutNameSpace

Namespace DraftingViewportLayoutNameSpace
Partial Friend Class DraftingViewportLayout
    Inherits ViewportLayout
#Region "Offset"
    ''' <summary>
    ''' Fills OffsetEntities with offsets of the selection at OffsetDistance, on the side of the
    ''' picked point mP1, and reports through its Boolean result whether it produced them.
    ''' </summary>
    Public Function GetOffset(ByVal mP1 As Point3D, ByVal OffsetDistance As Double) As Boolean
        On Error GoTo ErrorHandler
        Dim mPa As Point3D = New Point3D
        Dim mPb As Point3D = New Point3D
        Dim mLine As Line
        Dim mCount As Long
        Dim i As Long

        Dim mOffsetLine As LinearPath

        mCount = 0
        ' A zero distance returns False at once, before g_PRECISION is saved or changed.
        If OffsetDistance = 0 Then
            Return False
        End If
        GetOffset = False
        Dim mEval As Boolean
        Dim mClosed As Boolean
        Dim mS As Point3D
        Dim mDx As Double
        Dim mDy As Double
        Dim mAngle As Double
        Dim mX As Double
        Dim mY As Double
        Dim mTempPrecision As Double
        ' g_PRECISION is saved here and written back at Finish, because the retry below multiplies
        ' it by 10.
        mTempPrecision = g_PRECISION
        ' Only passes 1 and 2 do work, so at most the original precision and ten times it are
        ' tried. Reaching pass 3 jumps to Finish with the result still False.
        For i = 1 To 3
            Select Case i
                Case Is < 3
                    mCount = 0
                    ' Each pass restarts the count and result array, so entities built in a pass
                    ' that asks for a retry are dropped.
                    ReDim OffsetEntities(0)
                    mS = GetWorkingPlanePoint(mP1)
                    ReDim MyShapePoints(0)
                    ReDim MyEntN(0)
                    ReDim MyParent(0)
                    ' MyShapePoints, MyEntN and MyParent are filled in parallel from index 1; slot
                    ' 0 is left unused.
                    Dim mNShapes As Long = GetSelectedShapes(MyShapePoints, MyEntN, MyParent)
                    If mNShapes > 0 Then
                        Dim mCurrShape As List(Of Point3D)
                        For j As Integer = 1 To UBound(MyShapePoints)
                            mCurrShape = MyShapePoints(j)
                            ' A closed shape is offset as one polyline, and only a non-Nothing
                            ' result is appended.
                            If IsClosed(mCurrShape) Then
                                Dim mPolyline As LinearPath = New LinearPath(mCurrShape)
                                mOffsetLine = GetPolylineOffset(mP1, OffsetDistance, mPolyline.Vertices)
                                If Not mOffsetLine Is Nothing Then
                                    mCount = mCount + 1
                                    ReDim Preserve OffsetEntities(mCount)
                                    OffsetEntities(mCount) = mOffsetLine
                                End If
                            End If
                        Next j
                        mEval = False
                        EraseItemsToDelete()
                        ReDim ItemsToDelete(0)

                        ' Second sweep over the same shapes to find open ones after the closed
                        ' ones have been offset.
                        For j As Integer = 1 To UBound(MyShapePoints)
                            mCurrShape = MyShapePoints(j)
                            mClosed = IsClosed(mCurrShape)
                            If Not mClosed And mCurrShape.Count > 1 Then
                                ' An open shape with two or more points is drawn as an overlay and
                                ' marks the pass for retry. The exception is when CommandOffset is
                                ' set and no closed shape gave an offset: then a two-point shape
                                ' sends control to the per-entity scan, and a longer one is
                                ' skipped.
                                If Not ((mCount = 0) And (CommandOffset)) Then
                                    OpenPathDrawOverlay(mCurrShape)
                                    mEval = True
                                Else
                                    If mCurrShape.Count = 2 Then GoTo GetSelection
                                End If
                            End If
                        Next j
                        If mEval Then
                            ' After WAIT(2000) the overlay is erased and the next pass runs with
                            ' g_PRECISION ten times larger; for example, 0.001 becomes 0.01.
                            WAIT(2000)
                            EraseItemsToDelete()
                            Erase ItemsToDelete
                            g_PRECISION = g_PRECISION * 10
                        Else
                            ' No open shape was flagged, so the closed-shape results stand and the
                            ' loop ends.
                            Exit For
                        End If
                    Else
                        ' With no shapes found, every selected entity is handled one by one
                        ' instead.
                        GoTo GetSelection
                    End If
                Case Else
                    GoTo Finish
            End Select
        Next
        ' Any closed-shape offset ends the function here with True; with none, control falls into
        ' the per-entity scan.
        If mCount <> 0 Then
            GetOffset = True
            GoTo Finish
        End If
' Per-entity scan, which relies on mS set in the first pass. The TypeOf tests run in order and the
' first match wins, so a type that fits several branches takes the earliest.
GetSelection:

        For e As Integer = 0 To MyBase.Entities.Count - 1
            Dim MyEntity As Entity = MyBase.Entities(e)
            Dim mLayer As String = GetLayerName(MyEntity)
            If MyEntity.Selected = True And mLayer = m_CurrentLayer Then
                If TypeOf MyEntity Is Line Then
                    mPa = New Point3D
                    mPb = New Point3D
                    mLine = CType(MyEntity, Line)
                    mPa = GetWorkingPlanePoint(mLine.StartPoint)
                    mPb = GetWorkingPlanePoint(mLine.EndPoint)
                    ' OffsetLinePoint returns through mDx and mDy a shift computed from the
                    ' segment, the distance and the side point mS. Both ends move by it, so the
                    ' new line keeps its direction and length.
                    oMath.OffsetLinePoint(mPa.X, mPa.Y, mPb.X, mPb.Y, OffsetDistance, mS.X, mS.Y, mDx, mDy)
                    mPa.X = mPa.X + mDx
                    mPa.Y = mPa.Y + mDy
                    mPb.X = mPb.X + mDx
                    mPb.Y = mPb.Y + mDy
                    mCount = mCount + 1
                    ReDim Preserve OffsetEntities(mCount)
                    OffsetEntities(mCount) = GetRealPlaneLine(New Line(mPa, mPb))
                ElseIf TypeOf MyEntity Is LinearPath Then
                    Dim mPoly As LinearPath = CType(MyEntity, LinearPath)
                    mOffsetLine = GetPolylineOffset(mP1, OffsetDistance, mPoly.Vertices)
                    If Not mOffsetLine Is Nothing Then
                        mCount = mCount + 1
                        ReDim Preserve OffsetEntities(mCount)
                        OffsetEntities(mCount) = mOffsetLine
                    Else
                        For j As Long = 1 To mPoly.Vertices.Count - 1
                            mPa = New Point3D
                            mPb = New Point3D
                            mPa = GetWorkingPlanePoint(mPoly.Vertices(j - 1))
                            mPb = GetWorkingPlanePoint(mPoly.Vertices(j))
                            oMath.OffsetLinePoint(mPa.X, mPa.Y, mPb.X, mPb.Y, OffsetDistance, mS.X, mS.Y, mDx, mDy)
                            mPa.X = mPa.X + mDx
                            mPa.Y = mPa.Y + mDy
                            mPb.X = mPb.X + mDx
                            mPb.Y = mPb.Y + mDy
                            mCount = mCount + 1
                            ReDim Preserve OffsetEntities(mCount)
                            OffsetEntities(mCount) = GetRealPlaneLine(New Line(mPa, mPb))
                        Next
                    End If
                ElseIf TypeOf MyEntity Is Arc Then
                    Dim mArc As Arc = CType(MyEntity, Arc)
                    Dim mPt1 As Point3D = GetWorkingPlanePoint(mArc.StartPoint)
                    Dim mPt2 As Point3D = GetWorkingPlanePoint(mArc.EndPoint)
                    Dim mCenter As Point3D = GetWorkingPlanePoint(mArc.Center)
                    Dim mRadius As Double = mArc.Radius
                    Dim mDs As Double = oMath.GetDistance(mS.X, mS.Y, mCenter.X, mCenter.Y)
                    ' The pick point decides the side: inside the circle the radius shrinks,
                    ' outside it grows. With radius 10 and offset 2, a pick 5 from the centre
                    ' gives 8, and a pick 15 away gives 12.
                    If mDs < mRadius Then
                        mRadius = mRadius - OffsetDistance
                    Else
                        mRadius = mRadius + OffsetDistance
                    End If

                    ' Each end point is placed again at the new radius from the centre, at the
                    ' angle LineInclination gives for that end's line to the centre.
                    oMath.LineInclination(mPt1.X, mPt1.Y, mCenter.X, mCenter.Y, mAngle)
                    oMath.PolarPoint(mCenter.X, mCenter.Y, mRadius, mAngle, mX, mY)
                    mPt1.X = mX
                    mPt1.Y = mY
                    oMath.LineInclination(mPt2.X, mPt2.Y, mCenter.X, mCenter.Y, mAngle)
                    oMath.PolarPoint(mCenter.X, mCenter.Y, mRadius, mAngle, mX, mY)
                    mPt2.X = mX
                    mPt2.Y = mY
                    mCount = mCount + 1
                    ReDim Preserve OffsetEntities(mCount)
                    ' The arc is rebuilt in mPlane from the mapped centre, start and end, then
                    ' regenerated at a fixed tolerance of 0.01.
                    OffsetEntities(mCount) = New Arc(mPlane, GetRealPlanePoint(mCenter), GetRealPlanePoint(mPt1), GetRealPlanePoint(mPt2))
                    OffsetEntities(mCount).Regen(0.01)
                ElseIf TypeOf MyEntity Is Circle Then
                    Dim mCircle As Circle = CType(MyEntity, Circle)
                    Dim mCenter As Point3D = GetWorkingPlanePoint(mCircle.Center)
                    Dim mRadius As Double = mCircle.Radius
                    Dim mDs As Double = oMath.GetDistance(mS.X, mS.Y, mCenter.X, mCenter.Y)
                    ' Same inside/outside rule as the arc. If the offset exceeds an inner radius,
                    ' Math.Abs turns the negative result positive: radius 3, offset 5, picked
                    ' inside gives -2, which becomes 2.
                    If mDs < mRadius Then
                        mRadius = mRadius - OffsetDistance
                    Else
                        mRadius = mRadius + OffsetDistance
                    End If
                    mCount = mCount + 1
                    ReDim Preserve OffsetEntities(mCount)
                    OffsetEntities(mCount) = New Circle(mPlane, GetRealPlanePoint(mCenter), Math.Abs(mRadius))
                    ' The regeneration tolerance scales with size; a radius of 72 gives 0.1.
                    OffsetEntities(mCount).Regen(Math.Abs(mRadius) / 720)
                ElseIf TypeOf MyEntity Is Ellipse Then
                    Dim mEllipse As Ellipse = CType(MyEntity, Ellipse)
                    Dim mCenter As Point3D = GetWorkingPlanePoint(mEllipse.Center)
                    Dim mRadiusX As Double = mEllipse.RadiusX
                    Dim mRadiusY As Double = mEllipse.RadiusY
                    Dim mDs As Double = oMath.GetDistance(mS.X, mS.Y, mCenter.X, mCenter.Y)
                    ' Each radius is tested against the same centre distance on its own. With
                    ' RadiusX 10, RadiusY 4, offset 2 and a pick 6 away, RadiusX becomes 8 and
                    ' RadiusY becomes 6.
                    If mDs < mRadiusX Then
                        mRadiusX = mRadiusX - OffsetDistance
                    Else
                        mRadiusX = mRadiusX + OffsetDistance
                    End If
                    If mDs < mRadiusY Then
                        mRadiusY = mRadiusY - OffsetDistance
                    Else
                        mRadiusY = mRadiusY + OffsetDistance
                    End If
                    mCount = mCount + 1
                    ReDim Preserve OffsetEntities(mCount)
                    OffsetEntities(mCount) = New Ellipse(mPlane, GetRealPlanePoint(mCenter), Math.Abs(mRadiusX), Math.Abs(mRadiusY))
                    OffsetEntities(mCount).Regen(0.01)
                ElseIf TypeOf MyEntity Is Curve Then
                    Dim mCurve As Curve = CType(MyEntity, Curve)
                    ' Curve and CompositeCurve use their Vertices the same way as LinearPath,
                    ' including the segment-by-segment fallback.
                    mOffsetLine = GetPolylineOffset(mP1, OffsetDistance, mCurve.Vertices)
                    If Not mOffsetLine Is Nothing Then
                        mCount = mCount + 1
                        ReDim Preserve OffsetEntities(mCount)
                        OffsetEntities(mCount) = mOffsetLine
                    Else
                        For j As Long = 1 To mCurve.Vertices.Count - 1
                            mPa = New Point3D
                            mPb = New Point3D
                            mPa = GetWorkingPlanePoint(mCurve.Vertices(j - 1))
                            mPb = GetWorkingPlanePoint(mCurve.Vertices(j))
                            oMath.OffsetLinePoint(mPa.X, mPa.Y, mPb.X, mPb.Y, OffsetDistance, mS.X, mS.Y, mDx, mDy)
                            mPa.X = mPa.X + mDx
                            mPa.Y = mPa.Y + mDy
                            mPb.X = mPb.X + mDx
                            mPb.Y = mPb.Y + mDy
                            mCount = mCount + 1
                            ReDim Preserve OffsetEntities(mCount)
                            OffsetEntities(mCount) = GetRealPlaneLine(New Line(mPa, mPb))
                        Next
                    End If
                ElseIf TypeOf MyEntity Is CompositeCurve Then
                    Dim mCurve As CompositeCurve = CType(MyEntity, CompositeCurve)
                    mOffsetLine = GetPolylineOffset(mP1, OffsetDistance, mCurve.Vertices)
                    If Not mOffsetLine Is Nothing Then
                        mCount = mCount + 1
                        ReDim Preserve OffsetEntities(mCount)
                        OffsetEntities(mCount) = mOffsetLine
                    Else
                        For j As Long = 1 To mCurve.Vertices.Count - 1
                            mPa = New Point3D
                            mPb = New Point3D
                            mPa = GetWorkingPlanePoint(mCurve.Vertices(j - 1))
                            mPb = GetWorkingPlanePoint(mCurve.Vertices(j))
                            oMath.OffsetLinePoint(mPa.X, mPa.Y, mPb.X, mPb.Y, OffsetDistance, mS.X, mS.Y, mDx, mDy)
                            mPa.X = mPa.X + mDx
                            mPa.Y = mPa.Y + mDy
                            mPb.X = mPb.X + mDx
                            mPb.Y = mPb.Y + mDy
                            mCount = mCount + 1
                            ReDim Preserve OffsetEntities(mCount)
                            OffsetEntities(mCount) = GetRealPlaneLine(New Line(mPa, mPb))
                        Next
                    End If
                End If
            End If
        Next
        ' The scan returns True even when no selected entity matched and mCount stayed 0.
        GetOffset = True
Finish:
        ' Restores the precision saved at entry, undoing any retry multipliers.
        g_PRECISION = mTempPrecision
        Exit Function
ErrorHandler:
        ' After the message, Resume Next continues at the statement after the one that failed, so
        ' the function goes on with its state as it stood.
        ShowErrorMessage(Err.Description, "Sub GetOffset", "DraftingViewportLayout.vb")
        Resume Next
    End Function
    ''' <summary>
    ''' Collects the selected Line entities on m_CurrentLayer as extend candidates; other entity
    ''' types are ignored.
    ''' </summary>
    Public Sub GetEntitiesToExtend()
        On Error GoTo ErrorHandler
        Dim mPa As Point3D = New Point3D
        Dim mPb As Point3D = New Point3D
        Dim mLine As Line
        Dim mCount As Long

        mCount = 0
        ' Both arrays are reset together and grow in step, so the same index refers to the same
        ' line in each.
        ReDim ExtendEntities(0)
        ReDim ExtendEntitiesIndex(0)
        For i As Integer = 0 To MyBase.Entities.Count - 1
            Dim MyEntity As Entity = MyBase.Entities(i)
            Dim mLayer As String = GetLayerName(MyEntity)
            If MyEntity.Selected = True And mLayer = m_CurrentLayer Then
                If TypeOf MyEntity Is Line Then
                    mPa = New Point3D
                    mPb = New Point3D
                    mLine = CType(MyEntity, Line)
                    mPa = GetWorkingPlanePoint(mLine.StartPoint)
                    mPb = GetWorkingPlanePoint(mLine.EndPoint)
                    mCount = mCount + 1
                    ReDim Preserve ExtendEntities(mCount)
                    ReDim Preserve ExtendEntitiesIndex(mCount)
                    ' The line goes to working-plane coordinates and back, so it is rebuilt from
                    ' mapped end points rather than shared with the drawing.
                    ExtendEntities(mCount) = GetRealPlaneLine(New Line(mPa, mPb))
                    ' Keeps the entity's position in MyBase.Entities so a caller can reach the
                    ' original line from the candidate.
                    ExtendEntitiesIndex(mCount) = i
                End If
            End If
        Next
        Exit Sub
ErrorHandler:
        ShowErrorMessage(Err.Description, "Sub GetEntitiesToExtend", "DraftingViewportLayout.vb")
        Resume Next
    End Sub
    ''' <summary>
    ''' Distance from mP1 to the mouse location projected onto the drawing plane.
    ''' </summary>
    Public Function GetOffsetDistance(ByVal mP1 As Point3D) As Double
        On Error GoTo ErrorHandler
        Dim mPb As Point3D = New Point3D
        ' ScreenToPlane projects SelectMouseLocation onto mPlane and returns the point through
        ' mPb.
        ScreenToPlane(SelectMouseLocation, mPlane, mPb)
        GetOffsetDistance = mP1.DistanceTo(mPb)
        Exit Function
ErrorHandler:
        ShowErrorMessage(Err.Description, "Function GetOffsetDistance", "DraftingViewportLayout.vb")
        Resume Next
    End Function
    ''' <summary>
    ''' Maps a working-plane point back to drawing coordinates by rotating its axes for the active
    ''' plane. For YZ, (1,2,3) becomes (3,1,2); for ZX it becomes (2,3,1).
    ''' </summary>
    Private Function GetRealPlanePoint(ByVal Point1 As Point3D) As Point3D
        On Error GoTo ErrorHandler
        Dim X As Double = Point1.X
        Dim Y As Double = Point1.Y
        Dim Z As Double = Point1.Z
        If mPlane = Plane.XY Then
            ' XY needs no change, but a clone is returned so the caller's point is never the one
            ' handed back.
            GetRealPlanePoint = CType(Point1.Clone, Point3D)
        ElseIf mPlane = Plane.YZ Then
            GetRealPlanePoint = New Point3D(Z, X, Y)
        ElseIf mPlane = Plane.ZX Then
            GetRealPlanePoint = New Point3D(Y, Z, X)
        Else
            GetRealPlanePoint = CType(Point1.Clone, Point3D)
            ' Any other plane is handled with a rotation from XY to mPlane, applied to a clone.
            Dim mTrans As Transformation = New Transformation
            mTrans.Rotation(Plane.XY, mPlane)
            GetRealPlanePoint.TransformBy(mTrans)
        End If
        Exit Function
ErrorHandler:
        ShowErrorMessage(Err.Description, "Function GetRealPlanePoint", "DraftingViewportLayout.vb")
        Resume Next
    End Function
    ''' <summary>
    ''' Maps both end points with GetRealPlanePoint and returns a new Line between them.
    ''' </summary>
    Private Function GetRealPlaneLine(ByVal Line1 As Line) As Line
        On Error GoTo ErrorHandler
        Dim mP1 As Point3D
        Dim mP2 As Point3D
        mP1 = GetRealPlanePoint(Line1.StartPoint)
        mP2 = GetRealPlanePoint(Line1.EndPoint)
        GetRealPlaneLine = New Line(GetRealPlanePoint(Line1.StartPoint), GetRealPlanePoint(Line1.EndPoint))
        Exit Function
ErrorHandler:
        ShowErrorMessage(Err.Description, "Function GetRealPlaneLine", "DraftingViewportLayout.vb")
        Resume Next
    End Function
#End Region
End Class
End Namespace
