' Moves drawing geometry inside the Eyeshot viewport layout and prepares vertex lists for it.
' AlignItems clones each selected entity on the current layer and shifts the clone so its bounding
' box meets an edge or centre of a target box in the active working plane. It then erases the
' originals through the shared ItemsToDelete index list. DoAlignEdges takes four picked EdgeLines,
' builds a source and a target plane from them, and rotates the solid owning the first line from
' one plane onto the other, saving undo state first. The remaining helpers work on 1-based
' coordinate arrays whose element 0 is not filled: they reverse vertex order, test winding and arc
' coefficients, and turn six-value segment records into a vertex list.
Imports devDept.Eyeshot
Imports devDept.Graphics
Imports devDept.Eyeshot.Entities
Imports devDept.Geometry
Imports System
Imports System.Math
Imports EdgeGrinding.solsaFen
Imports System.Drawing.Drawing2D
Namespace DraftingViewportLayoutNameSpace

    Partial Friend Class DraftingViewportLayout
        Inherits devDept.Eyeshot.ViewportLayout

#Region "Alignment"

#Region "Loop function"


        Public Function AlignItems(ByVal xMin As Double, ByVal yMin As Double, ByVal zMin As Double, ByVal xMax As Double, ByVal yMax As Double, ByVal zMax As Double, ByVal Align As AlignConstants) As Boolean
            ' Until the alignment flags are validated, any error shows a message and resumes at
            ' the next statement; after the switch to ErrorHandler below, an error instead makes
            ' the function return False without a message.
            On Error GoTo ShowError

            Dim xw1 As Double, yw1 As Double, zw1 As Double
            Dim xw2 As Double, yw2 As Double, zw2 As Double
            Dim wWidth As Double, wHeight As Double, xc As Double, yc As Double
            Dim wDX As Double, wDY As Double
            Dim xcw As Double, ycw As Double
            Dim object2 As Entity = Nothing
            Dim bIsTop As Boolean, bIsBottom As Boolean, bIsLeft As Boolean, bIsRight As Boolean, bIsCenter As Boolean, bIsMiddle As Boolean
            Dim dY As Double, dX As Double
            Dim bAlignPerformed As Boolean = False
            Dim p0 As New Point3D, p1 As New Point3D
            ' SwapDouble receives all six target corner values by reference before the width,
            ' height and centre are taken from them.
            SwapDouble(xMin, yMin, zMin, xMax, yMax, zMax)
            GetWorkingPlaneXYZ(xw1, yw1, zw1)
            GetWorkingPlaneXYZ(xw2, yw2, zw2)
            ' Target box size and centre, e.g. xMin=0, xMax=10, yMin=0, yMax=20 gives xc=5, yc=10.
            wWidth = xMax - xMin
            wHeight = yMax - yMin
            xc = xMin + wWidth / 2
            yc = yMin + wHeight / 2
            ' Align is a bit mask and each flag is tested on its own, so Top with Left, or Center
            ' with Middle, can be combined.
            If (Align And AlignConstants.Top_a) Then bIsTop = True
            If (Align And AlignConstants.Bottom_a) Then bIsBottom = True
            If (Align And AlignConstants.Left_a) Then bIsLeft = True
            If (Align And AlignConstants.Right_a) Then bIsRight = True
            If (Align And AlignConstants.Center_a) Then bIsCenter = True
            If (Align And AlignConstants.Middle_a) Then bIsMiddle = True

            ' Opposite edges on the same axis contradict each other, so the request is refused and
            ' nothing is moved.
            If (bIsLeft And bIsRight) Then
                AlignItems = False
                Exit Function
            End If
            If (bIsTop And bIsBottom) Then
                AlignItems = False
                Exit Function
            End If
            On Error GoTo ErrorHandler

            ' No flags set means there is nothing to align.
            If (Align = AlignConstants.None_a) Then
                AlignItems = False
                Exit Function
            End If
            ' ItemsToDelete is reset to a single slot; indices recorded below start at element 1,
            ' and element 0 is not filled here.
            ReDim ItemsToDelete(0)
            Dim i As Integer
            Dim v1 As Double
            Dim Trans As New Transformation

            ' The loop's upper bound is evaluated once, so clones appended by Entities.Add during
            ' the loop are not revisited.
            For i = 0 To Entities.Count - 1
                Dim selEntity As Entity = Entities(i)
                Dim layer As String = GetLayerName(selEntity)
                ' Only entities that are both selected and on the current layer move; selected
                ' entities on other layers stay where they are.
                If (selEntity.Selected And layer = ModGeneral.m_CurrentLayer) Then

                    ' The original's index is kept so it can be erased after every clone has been
                    ' added, and clones go on the end of the list, so recorded indices keep
                    ' pointing at the originals.
                    ReDim Preserve ItemsToDelete(UBound(ItemsToDelete) + 1)
                    ItemsToDelete(UBound(ItemsToDelete)) = i
                    ' The clone is the one that gets moved and added; the original stays untouched
                    ' until EraseItemsToDelete.
                    object2 = selEntity.Clone

                    ' The entity box is read as horizontal and vertical working-plane coordinates:
                    ' XY uses X and Y, YZ uses Y and Z, ZX uses Z and X.
                    If mPlane = Plane.XY Then
                        xw1 = CType(selEntity.BoxMin, Point2D).X
                        yw1 = CType(selEntity.BoxMin, Point2D).Y
                        xw2 = CType(selEntity.BoxMax, Point2D).X
                        yw2 = CType(selEntity.BoxMax, Point2D).Y
                    ElseIf mPlane = Plane.YZ Then
                        xw1 = CType(selEntity.BoxMin, Point2D).Y
                        yw1 = selEntity.BoxMin.Z
                        xw2 = CType(selEntity.BoxMax, Point2D).Y
                        yw2 = selEntity.BoxMax.Z
                    ElseIf mPlane = Plane.ZX Then
                        xw1 = selEntity.BoxMin.Z
                        yw1 = CType(selEntity.BoxMin, Point2D).X
                        xw2 = selEntity.BoxMax.Z
                        yw2 = CType(selEntity.BoxMax, Point2D).X
                    Else
                        ' For any other plane the clone is rotated into XY and measured there, and
                        ' it is rotated back after translation; Rotation sets Trans afresh on each
                        ' pass.
                        Trans.Rotation(mPlane, Plane.XY)
                        object2.TransformBy(Trans)
                        Me.ComputeBoundingBox(object2, p0, p1)


                        xw1 = CType(p0, Point2D).X
                        yw1 = CType(p0, Point2D).Y
                        zw1 = p0.Z
                        xw2 = CType(p1, Point2D).X
                        yw2 = CType(p1, Point2D).Y

                        zw2 = p1.Z
                    End If

                    ' The entity box corners go through the same SwapDouble step as the target box
                    ' before its size and centre are taken.
                    SwapDouble(xw1, yw1, zw1, xw2, yw2, zw2)
                    wDX = xw2 - xw1
                    wDY = yw2 - yw1
                    xcw = xw1 + wDX / 2
                    ycw = yw1 + wDY / 2
                    ' No movement along the plane normal.
                    v1 = 0

                    ' Example with the target above and an entity box x 2..4, y 3..7 (centre 3,5):
                    ' Top with Left gives dX=0-2=-2 and dY=20-7=13, which puts the entity's
                    ' top-left corner on the target's top-left.
                    If (bIsTop) Then
                        If (bIsLeft) Then
                            dX = xMin - xw1
                            dY = yMax - yw2
                        ElseIf (bIsRight) Then
                            dX = xMax - xw2
                            dY = yMax - yw2
                        Else
                            If (bIsCenter Or bIsMiddle) Then
                                dX = xc - xcw
                                dY = yMax - yw2
                            Else
                                dX = 0
                                dY = yMax - yw2
                            End If
                        End If
                    ElseIf bIsBottom Then
                        ' Bottom matches yw1 to yMin and offers the same horizontal choices as
                        ' Top, e.g. Bottom with Right gives dX=10-4=6 and dY=0-3=-3.
                        If bIsLeft Then
                            dX = xMin - xw1
                            dY = yMin - yw1
                        ElseIf bIsRight Then
                            dX = xMax - xw2
                            dY = yMin - yw1
                        Else
                            If (bIsCenter Or bIsMiddle) Then
                                dX = xc - xcw
                                dY = yMin - yw1
                            Else
                                dX = 0
                                dY = yMin - yw1
                            End If
                        End If
                    Else
                        ' With neither Top nor Bottom, Left or Right fixes X, and Center or Middle
                        ' then centres the entity vertically.
                        If (bIsLeft) Then
                            If (bIsCenter Or bIsMiddle) Then
                                dX = xMin - xw1
                                dY = yc - ycw
                            Else
                                dX = xMin - xw1
                                dY = 0
                            End If
                        ElseIf (bIsRight) Then
                            If (bIsCenter Or bIsMiddle) Then
                                dX = xMax - xw2
                                dY = yc - ycw
                            Else
                                dX = xMax - xw2
                                dY = 0
                            End If
                        Else
                            ' Only Center and Middle remain here; both together give dX=5-3=2 and
                            ' dY=10-5=5, which places the entity's centre on the target's centre.
                            If (bIsCenter And bIsMiddle) Then
                                dX = xc - xcw
                                dY = yc - ycw
                            ElseIf bIsCenter Then
                                dX = xc - xcw
                                dY = 0
                            ElseIf bIsMiddle Then
                                dX = 0
                                dY = yc - ycw
                            End If
                        End If
                    End If

                    ' Maps (dX, dY) back to world axes with the same plane mapping used when
                    ' reading the box: for YZ horizontal is Y and vertical is Z, and for ZX
                    ' horizontal is Z and vertical is X.
                    If mPlane = Plane.XY Then
                        object2.Translate(dX, dY, v1)
                    ElseIf mPlane = Plane.YZ Then
                        object2.Translate(v1, dX, dY)
                    ElseIf mPlane = Plane.ZX Then
                        object2.Translate(dY, v1, dX)
                    Else
                        object2.Translate(dX, dY, v1)
                        ' A fresh transformation rotates from XY back to the working plane,
                        ' undoing the rotation applied before measuring.
                        Trans = New Transformation
                        Trans.Rotation(Plane.XY, mPlane)
                        object2.TransformBy(Trans)
                    End If

                    ' The clone takes the current line weight, colour and layer rather than
                    ' keeping those of the original.
                    object2.LineWeight = m_CurrentLineWeight
                    object2.LineWeightMethod = colorMethodType.byLayer

                    Me.Entities.Add(object2, m_CurrentLayer, m_CurrentColor)
                    Me.Invalidate()

                    bIsChanged = True
                    bAlignPerformed = True

                End If
            Next

            ' Originals are erased only when at least one clone was added, so a call that matched
            ' nothing leaves the drawing unchanged.
            If bAlignPerformed Then
                EraseItemsToDelete()
                PushLast()
            End If

            AlignItems = bAlignPerformed
            Exit Function
ErrorHandler:
            AlignItems = False
            Exit Function
ShowError:
            ' Shows the error and then resumes after the failing statement, so processing carries
            ' on.
            ShowErrorMessage(Err.Description, "Function AlignItems", "DraftingViewportLayout.vb")
            Resume Next
        End Function

        ''' <summary>
        ''' Rotates the solid that owns the first picked edge so that the plane spanned by the first
        ''' two edges lands on the plane spanned by the last two.
        ''' </summary>
        Public Sub DoAlignEdges()
            Dim pln1 As Plane
            Dim Plane2 As Plane
            On Error GoTo ErrorHandler
            If EdgeLines Is Nothing Then Exit Sub
            ' Exactly four picked edges are required: EdgeLines(0) and (1) define the source
            ' plane, and EdgeLines(2) and (3) define the target plane.
            If EdgeLineCnt <> 4 Then
                Exit Sub
            End If

            ' The third plane point must not be an endpoint of EdgeLines(0): if EdgeLines(1)
            ' starts apart from both ends of EdgeLines(0), its start is used and its end becomes
            ' the origin; otherwise its end is used and its start becomes the origin.
            If EdgeLines(1).StartPoint <> EdgeLines(0).StartPoint And EdgeLines(1).StartPoint <> EdgeLines(0).EndPoint Then
                pln1 = New Plane(EdgeLines(0).StartPoint, EdgeLines(0).EndPoint, EdgeLines(1).StartPoint)
                pln1.Origin = EdgeLines(1).EndPoint
            Else
                pln1 = New Plane(EdgeLines(0).StartPoint, EdgeLines(0).EndPoint, EdgeLines(1).EndPoint)
                pln1.Origin = EdgeLines(1).StartPoint
            End If

            ' Same construction for the target plane, built from EdgeLines(2) and (3).
            If EdgeLines(3).StartPoint <> EdgeLines(2).StartPoint And EdgeLines(3).StartPoint <> EdgeLines(2).EndPoint Then
                Plane2 = New Plane(EdgeLines(2).StartPoint, EdgeLines(2).EndPoint, EdgeLines(3).StartPoint)
                Plane2.Origin = EdgeLines(3).EndPoint
            Else
                Plane2 = New Plane(EdgeLines(2).StartPoint, EdgeLines(2).EndPoint, EdgeLines(3).EndPoint)
                Plane2.Origin = EdgeLines(3).StartPoint
            End If


            If pln1 IsNot Nothing And Plane2 IsNot Nothing Then
                Dim Trans As New Transformation
                ' Rotation between two planes maps the frame of pln1 onto that of Plane2.
                Trans.Rotation(pln1, Plane2)
                ' The solid is looked up from EdgeLines(0) before ClearAll and ClearAllSelection
                ' run.
                SelectedFaceEntity = GetSolidByEdgeLine(EdgeLines(0))
                ClearAll()
                ClearAllSelection()

                ' Undo state is pushed before the transform, so the pre-rotation geometry is what
                ' gets saved.
                PushUndo()


                SelectedFaceEntity.TransformBy(Trans)

                ' Regen rebuilds the transformed entity's graphics ahead of the redraw.
                Me.Entities.Regen()
                Me.Invalidate()
                bIsChanged = True
                PushLast()
            End If
            Exit Sub
ErrorHandler:
            ShowErrorMessage(Err.Description, "Sub DoAlignEdges", "DraftingViewportLayout.vb")
            Resume Next
        End Sub

        ''' <summary>
        ''' Passes each x, y and z pair through Swap using Object temporaries, then writes the
        ''' temporaries back to the caller's variables by reference, and returns True.
        ''' </summary>
        Private Function SwapLines(ByRef x1 As Double, ByRef y1 As Double, ByRef z1 As Double, ByRef x2 As Double, ByRef y2 As Double, ByRef z2 As Double) As Boolean

            Dim TempX1 As Object, TempY1 As Object, TempZ1 As Object
            Dim TempX2 As Object, TempY2 As Object, TempZ2 As Object
            On Error GoTo ErrorHandler

            TempX1 = x1
            TempX2 = x2
            Swap(TempX1, TempX2)
            x2 = TempX2
            x1 = TempX1

            TempY1 = y1
            TempY2 = y2
            Swap(TempY1, TempY2)
            y2 = TempY2
            y1 = TempY1

            TempZ1 = z1
            TempZ2 = z2
            Swap(TempZ1, TempZ2)
            z2 = TempZ2
            z1 = TempZ1

            Return True
ErrorHandler:
            ShowErrorMessage(Err.Description, "Function swapLines", "DraftingViewportLayout.vb")
            Resume Next
        End Function

#End Region

#End Region

#Region "LEnco"
        ''' <summary>
        ''' Reverses 1-based vertex arrays in place, e.g. x = (_, a, b, c) becomes (_, c, b, a);
        ''' each rV value is negated as it moves, while xcV and ycV are carried over unchanged.
        ''' </summary>
        Private Sub ReverceVertices(ByRef xV() As Double, ByRef yV() As Double, ByRef zV() As Double, ByRef rV() As Double, ByRef xcV() As Double, ByRef ycV() As Double)
            Dim i As Integer, j As Integer
            Dim ubxV As Integer


            Dim xv2() As Double, yv2() As Double, zv2() As Double, rv2() As Double
            Dim xcv2() As Double, ycv2() As Double

            On Error GoTo ErrorHandler

            ubxV = UboundDblX(xV)
            ' An upper bound of 0 means there are no vertices, so the arrays are left as they are.
            If ubxV = 0 Then Exit Sub
            ReDim xv2(ubxV), yv2(ubxV), zv2(ubxV), rv2(ubxV), xcv2(ubxV), ycv2(ubxV)

            ' When rV is shorter than xV, rV, xcV and ycV are extended to xV's length so the loop
            ' can read every index; the new slots hold zero.
            If UboundDblX(rV) < UboundDblX(xV) Then
                ReDim Preserve rV(ubxV), xcV(ubxV), ycV(ubxV)
            End If

            j = 0

            For i = ubxV To 1 Step -1
                j = j + 1
                xv2(j) = xV(i)
                yv2(j) = yV(i)
                zv2(j) = zV(i)
                rv2(j) = -rV(i)
                xcv2(j) = xcV(i)
                ycv2(j) = ycV(i)
            Next

            ' The caller's array references are replaced with copies of the reversed arrays, whose
            ' element 0 is zero.
            xV = xv2.Clone
            yV = yv2.Clone
            zV = zv2.Clone
            rV = rv2.Clone
            xcV = xcv2.Clone
            ycV = ycv2.Clone

            Exit Sub
ErrorHandler:
            ShowErrorMessage(Err.Description, "Sub ReverceVertices", "DraftingViewportLayout.vb")
            Resume Next
        End Sub

        ''' <summary>
        ''' Same index reversal as ReverceVertices, applied to x, y and z only.
        ''' </summary>
        Private Sub ReverceVerticesX(ByRef xV() As Double, ByRef yV() As Double, ByRef zV() As Double)

            Dim i As Integer, j As Integer
            Dim ubxV As Integer
            Dim xv2() As Double, yv2() As Double, zv2() As Double

            On Error GoTo ErrorHandler

            ubxV = UboundDblX(xV)
            If ubxV = 0 Then Exit Sub
            ReDim xv2(ubxV), yv2(ubxV), zv2(ubxV)

            j = 0

            For i = ubxV To 1 Step -1
                j = j + 1
                xv2(j) = xV(i)
                yv2(j) = yV(i)
                zv2(j) = zV(i)
            Next

            xV = xv2.Clone
            yV = yv2.Clone
            zV = zv2.Clone

            Exit Sub
ErrorHandler:
            ShowErrorMessage(Err.Description, "Sub ReverceVerticesX", "DraftingViewportLayout.vb")
            Resume Next
        End Sub
        ''' <summary>
        ''' Returns False when either |xyz(magnetRange)| and |xyz(14)| or |xyz(11)| and |xyz(13)|
        ''' agree within 0.01, and returns True only when both pairs differ by 0.01 or more.
        ''' </summary>
        Private Function IsTranformedArc(ByRef xyz() As Double) As Boolean

            On Error GoTo ErrorHandler
            If (Abs(Abs(xyz(magnetRange)) - Abs(xyz(14))) < 0.01 Or Abs(Abs(xyz(11)) - Abs(xyz(13))) < 0.01) Then
                Exit Function
            End If

            IsTranformedArc = True
            Exit Function
ErrorHandler:
            ShowErrorMessage(Err.Description, "Function IsTranformedArc", "DraftingViewportLayout.vb")
            Resume Next

        End Function


        ''' <summary>
        ''' Both magnitude pairs must agree within 0.01; then either xyz(11) is nonzero, or xyz(11)
        ''' is exactly 0 with |xyz(magnetRange)| exactly 1 and xyz(magnetRange) different from
        ''' xyz(14), which means opposite signs. Example: xyz(magnetRange)=1, xyz(14)=-1,
        ''' xyz(11)=xyz(13)=0 gives True, but with xyz(14)=1 it gives False.
        ''' </summary>
        Public Function IsMirroredArc(ByRef xyz() As Double) As Boolean
            On Error GoTo ErrorHandler

            If (Abs(Abs(xyz(magnetRange)) - Abs(xyz(14))) < 0.01 And Abs(Abs(xyz(11)) - Abs(xyz(13))) < 0.01 And (Abs(xyz(11)) = 0 And Abs(xyz(magnetRange)) = 1 And xyz(magnetRange) <> xyz(14))) Then
                IsMirroredArc = True
            ElseIf (Abs(Abs(xyz(magnetRange)) - Abs(xyz(14))) < 0.01 And Abs(Abs(xyz(11)) - Abs(xyz(13))) < 0.01 And xyz(11) <> 0) Then
                IsMirroredArc = True
            Else
                IsMirroredArc = False
            End If
            Exit Function

ErrorHandler:
            ShowErrorMessage(Err.Description, "Function IsMirroredArc", "DraftingViewportLayout.vb")
            Resume Next

        End Function
        ''' <summary>
        ''' Sums (x2-x1)*(y2+y1) over every edge of the 1-based polygon, wrapping from the last
        ''' vertex to the first; a sum of zero or more counts as clockwise with y pointing up.
        ''' Example: (0,0),(0,1),(1,1),(1,0) gives 0+2+0+0=2, so True. A repeated closing vertex
        ''' adds a zero-length edge and leaves the sum unchanged.
        ''' </summary>
        Private Function IsClockwise(ByRef xV() As Double, ByRef yV() As Double) As Boolean
            Dim i As Integer, ubxV As Integer, ip1 As Integer
            Dim x2 As Double
            Dim y1 As Double, x1 As Double, y2 As Double, Diff As Double, Summ As Double
            On Error GoTo ErrorHandler
            ubxV = UboundDblX(xV)
            ' Fewer than three vertices cannot enclose an area, so they report False.
            If ubxV < 3 Then
                IsClockwise = False
                Exit Function
            End If
            Summ = 0
            For i = 1 To ubxV
                If i = ubxV Then
                    ip1 = 1
                Else
                    ip1 = i + 1
                End If

                x1 = xV(i)
                y1 = yV(i)
                x2 = xV(ip1)
                y2 = yV(ip1)
                Diff = (x2 - x1) * (y2 + y1)
                Summ = Summ + Diff
            Next
            If Summ >= 0 Then
                IsClockwise = True
            Else
                IsClockwise = False
            End If
            Exit Function
ErrorHandler:
            ShowErrorMessage(Err.Description, "Function IsClockwise", "DraftingViewportLayout.vb")
            Resume Next


        End Function

        ''' <summary>
        ''' Returns 1 when oMath.FnZero returns 1 for both the x and the y difference, and 0
        ''' otherwise; z is not compared.
        ''' </summary>
        Private Function FnSamePoint(ByRef xa1 As Double, ByRef ya1 As Double, ByRef xb1 As Double, ByRef yb1 As Double) As Double
            On Error GoTo ErrorHandler
            If oMath.FnZero(xa1 - xb1) = 1 And oMath.FnZero(ya1 - yb1) = 1 Then
                FnSamePoint = 1
            Else
                FnSamePoint = 0
            End If
            Exit Function
ErrorHandler:
            ShowErrorMessage(Err.Description, "Function FnSamePoint", "DraftingViewportLayout.vb")
            Resume Next
        End Function
        ''' <summary>
        ''' Turns 1-based segment records of six values (start x, y, z, end x, y, z) into 1-based
        ''' vertex arrays; returns True once arrays are built, and False when there are no segments
        ''' or a single segment starts and ends at the same XY point.
        ''' </summary>
        Private Function GetPolyLineV(ByRef bChangeDirection As Boolean, ByRef xyz() As Double, ByRef xV() As Double, ByRef yV() As Double, ByRef zV() As Double) As Boolean
            Dim i As Integer, ubxyz As Integer, nxyz As Integer, ip As Integer

            Dim xyz2() As Double
            On Error GoTo ErrorHandler
            ubxyz = UboundDblX(xyz)

            ' CInt rounds, so a length that is not a multiple of six is counted to the nearest
            ' whole segment.
            nxyz = CInt(ubxyz / 6)

            ' Reversal flips the segment order and swaps each segment's ends, e.g. P->Q, Q->R
            ' becomes R->Q, Q->P, and the caller's xyz is replaced by the reversed copy.
            If (bChangeDirection) Then
                Dim j As Integer
                ReDim xyz2(ubxyz)
                j = 0
                For i = nxyz To 1 Step -1
                    ip = (i - 1) * 6
                    xyz2(j + 1) = xyz(ip + 4)
                    xyz2(j + 2) = xyz(ip + 5)
                    xyz2(j + 3) = xyz(ip + 6)
                    xyz2(j + 4) = xyz(ip + 1)
                    xyz2(j + 5) = xyz(ip + 2)
                    xyz2(j + 6) = xyz(ip + 3)
                    j = j + 6
                Next
                xyz = xyz2.Clone
            End If
            ip = 0
            If nxyz = 0 Then Exit Function

            ' A single segment gives a closed three-vertex list: start, end, start.
            If nxyz = 1 Then
                If FnSamePoint(xyz(1), xyz(2), xyz(4), xyz(5)) = 1 Then Exit Function
                ReDim xV(3), yV(3), zV(3)
                xV(1) = xyz(1)
                yV(1) = xyz(2)
                zV(1) = xyz(3)
                xV(2) = xyz(4)
                yV(2) = xyz(5)
                zV(2) = xyz(6)
                xV(3) = xyz(1)
                yV(3) = xyz(2)
                zV(3) = xyz(3)
            Else
                ' Several segments give nxyz+1 vertices, made of each segment's start and then the
                ' last segment's end; intermediate end points are not read, so consecutive
                ' segments are taken to be joined.
                ReDim xV(nxyz + 1), yV(nxyz + 1), zV(nxyz + 1)
                For i = 1 To nxyz
                    ip = (i - 1) * 6
                    xV(i) = xyz(ip + 1)
                    yV(i) = xyz(ip + 2)
                    zV(i) = xyz(ip + 3)
                    If i = nxyz Then
                        xV(i + 1) = xyz(ip + 4)
                        yV(i + 1) = xyz(ip + 5)
                        zV(i + 1) = xyz(ip + 6)
                    End If
                Next
            End If
            Return True

ErrorHandler:
            ShowErrorMessage(Err.Description, "Function GetPolyLineV", "DraftingViewportLayout.vb")
            Resume Next

        End Function


#End Region
    End Class
End Namespace
