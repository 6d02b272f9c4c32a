' Finds where a line crosses a chosen set of drawing entities so those points can be offered as
' intersection snaps, and draws small on-screen snap markers. When CommandSplit is on,
' FindIntersections also records the entity to split, the split point and a preview outline in the
' shared SplitSecondEntity, SplitPoint, SplitPolylineEdge2, SplitLineSeg and SplitLineColor
' fields. All intersection math runs on working-plane coordinates from GetWorkingPlanePoint, and
' hits are mapped back to model space with GetRealPlanePoint. FindTangents builds its result on
' FindCircleCircleIntersections, using the right angle at a tangent point.
Imports System.Collections.Generic
Imports devDept.Eyeshot
Imports devDept.Eyeshot.Entities
Imports devDept.Eyeshot.Translators
Imports devDept.Geometry
Imports devDept.Graphics
Imports devDept.Serialization
Imports System.Math
Imports OpenGL
Imports System.Drawing
Imports System.Windows.Forms

Namespace DraftingViewportLayoutNameSpace
	Partial Friend Class DraftingViewportLayout
		Inherits ViewportLayout

#Region " Const "
#End Region

#Region " Private Variables "
#End Region

		''' <summary>
		''' resEntities holds indexes into Entities, and indexes past the end are skipped. The
		''' returned array holds only the hits of the last entity that produced any, because each
		''' such entity replaces allintersections. With no indexes, or no hits, it returns Nothing.
		''' </summary>
		Private Function FindIntersections(ByVal MyLine As Line, ByVal resEntities() As Integer) As SnapPoint()
			On Error GoTo PROC_ERR
			Dim i As Integer
			Dim iCnt As Integer
			Dim iCnt2 As Integer, nLast2 As Integer

			Dim oPoint As New Point3D
			Dim iEntity As Integer
			Dim Pt1 As New Point3D
			Dim Pt2 As New Point3D
			Dim Pt3 As New Point3D
			Dim Pt4 As New Point3D

			Dim bLine As Boolean, tmpLine As Line
			Dim Pt5 As Point3D
			Dim oSnapPoint As SnapPoint = Nothing
			Dim allintersections() As SnapPoint = Nothing
			Dim allintersections2() As SnapPoint = Nothing
			Dim dblX() As Double = Nothing
			Dim dblY() As Double = Nothing, dblZ() As Double = Nothing

			allintersections = Nothing

			nLast2 = resEntities.Length

			' The split preview is cleared first, so a caller sees SplitLineSeg as Nothing unless
			' this call finds a split target.
			SplitLineSeg = Nothing
			SplitLineColor = Nothing

			If nLast2 = 0 Then Exit Function

			' The probe line's plane points are computed once here; the Line, LinearPath and Curve
			' branches read them from Pt3 and Pt4.
			Pt3 = GetWorkingPlanePoint(MyLine.StartPoint)
			Pt4 = GetWorkingPlanePoint(MyLine.EndPoint)

			For iCnt2 = 0 To nLast2 - 1
				' Skipping out-of-range indexes keeps the Entities lookup from failing when the
				' collection has shrunk.
				If resEntities(iCnt2) >= Entities.Count Then Continue For
				Dim oEntity As Entity = Entities(resEntities(iCnt2))

				' The first matching branch wins, so Curve is tested last and an entity that also
				' matches an earlier type is handled by that earlier branch.
				If TypeOf oEntity Is Line Then
					Dim tmpLine2 As Line = DirectCast(oEntity.Clone(), Line)
					Pt1 = GetWorkingPlanePoint(tmpLine2.StartPoint)
					Pt2 = GetWorkingPlanePoint(tmpLine2.EndPoint)

					If oMath.InterSectLines(Pt1.X, Pt1.Y, Pt2.X, Pt2.Y, Pt3.X, Pt3.Y, Pt4.X, Pt4.Y, oPoint.X, oPoint.Y, iEntity) Then
						IsCloserToModelVertex(allintersections, oSnapPoint)
						' Each line hit replaces the array with one point, dropping hits gathered
						' from earlier entities.
						ReDim allintersections(0)

						allintersections(0) = New SnapPoint(GetRealPlanePoint(oPoint), objectSnapType.Intersection)

						' bLine marks that a split target is already chosen, so only the first
						' qualifying entity becomes the split target.
						If CommandSplit And Not bLine Then
							' A line that shares an endpoint with the probe line in either
							' direction is not taken as a split target, because touching at a
							' shared end is not a crossing to split at.
							If MyLine.StartPoint <> tmpLine2.StartPoint And MyLine.EndPoint <> tmpLine2.EndPoint Then
								If MyLine.EndPoint <> tmpLine2.StartPoint And MyLine.StartPoint <> tmpLine2.EndPoint Then
									' The split is accepted only when IsCloserToModelVertex
									' approves the new hit, and the outer loop then stops at once.
									If IsCloserToModelVertex(allintersections, oSnapPoint) Then
										SplitSecondEntity = oEntity
										SplitPoint = GetRealPlanePoint(oPoint)
										ReDim SplitLineSeg(0), SplitLineColor(0)
										SplitLineSeg(0) = LineToSegment(GetRealPlanePoint(Pt1), GetRealPlanePoint(Pt2))
										SplitLineColor(0) = SplitColor
										bLine = True
										Exit For
									End If
								End If
							End If
						End If

					End If
				ElseIf TypeOf oEntity Is LinearPath Then
					' Each polyline edge is tested as its own line from vertex i-1 to vertex i, so
					' a path with n vertices gives n-1 edges.
					Dim lnpath As LinearPath = DirectCast(oEntity, LinearPath)
					Dim allpointsx As New List(Of SnapPoint)
					For i = 1 To lnpath.Vertices.Count - 1
						tmpLine = New Line(lnpath.Vertices(i - 1), lnpath.Vertices(i))
						' Edges joined to the probe line at an endpoint are skipped, as in the
						' Line branch.
						If MyLine.StartPoint <> tmpLine.StartPoint And MyLine.EndPoint <> tmpLine.EndPoint Then
							If MyLine.EndPoint <> tmpLine.StartPoint And MyLine.StartPoint <> tmpLine.EndPoint Then
								Pt1 = GetWorkingPlanePoint(tmpLine.StartPoint)
								Pt2 = GetWorkingPlanePoint(tmpLine.EndPoint)

								If oMath.InterSectLines(Pt1.X, Pt1.Y, Pt2.X, Pt2.Y, Pt3.X, Pt3.Y, Pt4.X, Pt4.Y, oPoint.X, oPoint.Y, iEntity) Then
									allintersections2 = {New SnapPoint(GetRealPlanePoint(oPoint), objectSnapType.Intersection)}
									If IsCloserToModelVertex(allintersections2, oSnapPoint) Then
										allpointsx.Add(New SnapPoint(GetRealPlanePoint(oPoint), objectSnapType.Intersection))
										' SplitPolylineEdge2 stores the 1-based edge number, which
										' is also the index of that edge's end vertex. For
										' example, a hit on the third edge stores 3, the edge from
										' vertex 2 to vertex 3. Only the first approved edge
										' counts, because the inner loop stops there.
										SplitPolylineEdge2 = i
										Exit For
									End If
								End If
							End If
						End If
					Next i
					If allpointsx.Count > 0 Then allintersections = allpointsx.ToArray
					If CommandSplit And Not bLine And allpointsx.Count > 0 Then
						If IsCloserToModelVertex(allintersections, oSnapPoint) Then
							SplitSecondEntity = oEntity
							SplitPoint = GetRealPlanePoint(oPoint)
							' The preview holds one segment per edge, so a path with 5 vertices
							' gives indexes 0 to 3.
							ReDim SplitLineSeg(lnpath.Vertices.Count - 2)
							ReDim SplitLineColor(lnpath.Vertices.Count - 2)
							For iCnt = 1 To lnpath.Vertices.Count - 1
								tmpLine = New Line(lnpath.Vertices(iCnt - 1), lnpath.Vertices(iCnt))
								SplitLineSeg(iCnt - 1) = LineToSegment(tmpLine.StartPoint, tmpLine.EndPoint)
								SplitLineColor(iCnt - 1) = SplitColor
							Next iCnt
							bLine = True
							Exit For
						End If
					End If
				ElseIf TypeOf oEntity Is Arc Then
					Dim allpointsx As New List(Of SnapPoint)
					Dim dblX2() As Double = Nothing, dblY2() As Double = Nothing
					Dim nX As Long

					Dim tmpArc As Arc = DirectCast(oEntity, Arc)
					Pt1 = GetWorkingPlanePoint(tmpArc.StartPoint)
					Pt2 = GetWorkingPlanePoint(tmpArc.EndPoint)
					Pt5 = GetWorkingPlanePoint(tmpArc.Center)

					' get the interSection points
					Pt3 = GetWorkingPlanePoint(MyLine.StartPoint)
					Pt4 = GetWorkingPlanePoint(MyLine.EndPoint)

					' An arc is treated as an ellipse with equal radii. The results are read from
					' index 1 to nX, and only those on the arc itself are kept.
					nX = oGeometry.LineToEllipseIntersection(Pt3.X, Pt3.Y, Pt4.X, Pt4.Y, Pt5.X, Pt5.Y, tmpArc.Radius, tmpArc.Radius, 0, True, dblX2, dblY2)
					' Results are read from index 1 to nX. A line can cross a full circle up to
					' twice, and CheckPointOnArc then drops the points that fall outside the arc's
					' sweep.
					If nX <> 0 Then
						For i = 1 To nX
							If Not oMath.CheckPointOnArc(Pt5.X, Pt5.Y, Pt1.X, Pt1.Y, Pt2.X, Pt2.Y, dblX2(i), dblY2(i)) Then Continue For
							oPoint = New Point3D(dblX2(i), dblY2(i), 0)
							allpointsx.Add(New SnapPoint(GetRealPlanePoint(oPoint), objectSnapType.Intersection))
							allintersections2 = allpointsx.ToArray

							' Each candidate is checked together with the arc hits kept so far,
							' because allintersections2 is rebuilt from the whole list before the
							' check.
							If CommandSplit And Not bLine Then
								If IsCloserToModelVertex(allintersections2, oSnapPoint) Then
									SplitSecondEntity = oEntity
									SplitPoint = GetRealPlanePoint(oPoint)

									' The arc is rebuilt as nVert points in working-plane space.
									' Each preview segment joins neighbouring points, read from
									' index 1, and is mapped back to model space.
									oMath.GetArcVertices(Pt1.X, Pt1.Y, Pt2.X, Pt2.Y, Pt5.X, Pt5.Y, nVert, dblX, dblY, dblZ, True)

									ReDim SplitLineSeg(UboundDblX(dblX) - 1)
									ReDim SplitLineColor(UboundDblX(dblX) - 1)
									For iCnt = 1 To UboundDblX(dblX) - 2
										SplitLineSeg(iCnt - 1) = LineToSegment(GetRealPlanePoint(New Point3D(dblX(iCnt), dblY(iCnt), dblZ(iCnt))), GetRealPlanePoint(New Point3D(dblX(iCnt + 1), dblY(iCnt + 1), dblZ(iCnt + 1))))
										SplitLineColor(iCnt - 1) = SplitColor
									Next iCnt
									bLine = True
									allintersections = allpointsx.ToArray
									Exit For
								End If
							End If
						Next i
						If allpointsx.Count > 0 Then allintersections = allpointsx.ToArray
						If bLine Then Exit For
					End If
				ElseIf TypeOf oEntity Is Ellipse Then
					Dim allpointsx As New List(Of SnapPoint)
					Dim dblX2() As Double = Nothing, dblY2() As Double = Nothing
					Dim nX As Long

					Dim tmpArc As Ellipse = DirectCast(oEntity, Ellipse)
					Pt1 = GetWorkingPlanePoint(tmpArc.StartPoint)
					Pt2 = GetWorkingPlanePoint(tmpArc.EndPoint)
					Pt5 = GetWorkingPlanePoint(tmpArc.Center)

					Dim rx As Double = tmpArc.RadiusX
					Dim ry As Double = tmpArc.RadiusY

					' get the interSection points
					Pt3 = GetWorkingPlanePoint(MyLine.StartPoint)
					Pt4 = GetWorkingPlanePoint(MyLine.EndPoint)

					nX = oGeometry.LineToEllipseIntersection(Pt3.X, Pt3.Y, Pt4.X, Pt4.Y, Pt5.X, Pt5.Y, rx, ry, 0, True, dblX2, dblY2)
					If nX <> 0 Then
						For i = 1 To nX
							oPoint = New Point3D(dblX2(i), dblY2(i), 0)
							allpointsx.Add(New SnapPoint(GetRealPlanePoint(oPoint), objectSnapType.Intersection))
							allintersections2 = allpointsx.ToArray

							If CommandSplit And Not bLine Then
								If IsCloserToModelVertex(allintersections2, oSnapPoint) Then
									SplitSecondEntity = oEntity
									SplitPoint = GetRealPlanePoint(oPoint)

									' The preview outlines the full ellipse from its center and
									' both radii, not just the span from StartPoint to EndPoint.
									oMath.GetEllipseVertices(Pt5.X, Pt5.Y, rx, ry, nVert, dblX, dblY, dblZ)

									ReDim SplitLineSeg(UboundDblX(dblX) - 1)
									ReDim SplitLineColor(UboundDblX(dblX) - 1)

									For iCnt = 1 To UboundDblX(dblX) - 2
										SplitLineSeg(iCnt - 1) = LineToSegment(GetRealPlanePoint(New Point3D(dblX(iCnt), dblY(iCnt), dblZ(iCnt))), GetRealPlanePoint(New Point3D(dblX(iCnt + 1), dblY(iCnt + 1), dblZ(iCnt + 1))))
										SplitLineColor(iCnt - 1) = SplitColor
									Next iCnt
									bLine = True
									allintersections = allpointsx.ToArray
									Exit For
								End If
							End If
						Next i
						' This assignment runs whenever nX is non-zero, so any ellipse with hits
						' replaces the results of earlier entities.
						allintersections = allpointsx.ToArray
						If bLine Then Exit For
					End If
				ElseIf TypeOf oEntity Is Circle Then
					Dim allpointsx As New List(Of SnapPoint)
					Dim dblX2() As Double = Nothing, dblY2() As Double = Nothing
					Dim nX As Long

					Dim tmpArc As Circle = DirectCast(oEntity, Circle)
					Pt1 = GetWorkingPlanePoint(tmpArc.StartPoint)
					Pt2 = GetWorkingPlanePoint(tmpArc.EndPoint)
					Pt5 = GetWorkingPlanePoint(tmpArc.Center)

					Dim rc As Double = tmpArc.Radius

					' get the interSection points
					Pt3 = GetWorkingPlanePoint(MyLine.StartPoint)
					Pt4 = GetWorkingPlanePoint(MyLine.EndPoint)

					nX = oGeometry.LineToEllipseIntersection(Pt3.X, Pt3.Y, Pt4.X, Pt4.Y, Pt5.X, Pt5.Y, rc, rc, 0, True, dblX2, dblY2)
					If nX <> 0 Then
						For i = 1 To nX
							oPoint = New Point3D(dblX2(i), dblY2(i), 0)
							allpointsx.Add(New SnapPoint(GetRealPlanePoint(oPoint), objectSnapType.Intersection))

							If CommandSplit And Not bLine Then
								' Here each hit is checked alone, not with the circle's earlier
								' hits as in the Arc and Ellipse branches.
								allintersections2 = {New SnapPoint(GetRealPlanePoint(oPoint), objectSnapType.Intersection)}
								If IsCloserToModelVertex(allintersections2, oSnapPoint) Then
									SplitSecondEntity = oEntity
									SplitPoint = GetRealPlanePoint(oPoint)

									oMath.GetCircleVertices(Pt5.X, Pt5.Y, rc, nVert, dblX, dblY, dblZ)

									ReDim SplitLineSeg(UboundDblX(dblX) - 1)
									ReDim SplitLineColor(UboundDblX(dblX) - 1)

									For iCnt = 1 To UboundDblX(dblX) - 2
										SplitLineSeg(iCnt - 1) = LineToSegment(GetRealPlanePoint(New Point3D(dblX(iCnt), dblY(iCnt), dblZ(iCnt))), GetRealPlanePoint(New Point3D(dblX(iCnt + 1), dblY(iCnt + 1), dblZ(iCnt + 1))))
										SplitLineColor(iCnt - 1) = SplitColor
									Next iCnt
									bLine = True
									allintersections = allpointsx.ToArray
									Exit For
								End If
							End If
						Next i
						allintersections = allpointsx.ToArray
						If bLine Then Exit For
					End If
				ElseIf TypeOf oEntity Is Curve Then
					' Curves are tested as the straight pieces between their stored vertices, so a
					' hit is exact only as far as those pieces follow the curve.
					Dim tmpCurve As Curve = DirectCast(oEntity, Curve)
					Dim allpointsx As New List(Of SnapPoint)

					For i = 1 To tmpCurve.Vertices.Count - 1
						Dim tmpLine2 As New Line(tmpCurve.Vertices(i - 1), tmpCurve.Vertices(i))

						Pt1 = GetWorkingPlanePoint(tmpLine2.StartPoint)
						Pt2 = GetWorkingPlanePoint(tmpLine2.EndPoint)

						If oMath.InterSectLines(Pt1.X, Pt1.Y, Pt2.X, Pt2.Y, Pt3.X, Pt3.Y, Pt4.X, Pt4.Y, oPoint.X, oPoint.Y, iEntity) Then
							allpointsx.Add(New SnapPoint(GetRealPlanePoint(oPoint), objectSnapType.Intersection))
						End If
					Next i
					If allpointsx.Count > 0 Then allintersections = allpointsx.ToArray

					' All of the curve's hits are passed together to IsCloserToModelVertex, and
					' SplitPoint takes the last value written to oPoint in the edge loop.
					If CommandSplit And Not bLine And allpointsx.Count > 0 Then
						If IsCloserToModelVertex(allintersections, oSnapPoint) Then
							SplitSecondEntity = oEntity
							SplitPoint = GetRealPlanePoint(oPoint)
							' The preview copies every curve piece, so a curve with 10 vertices
							' gives 9 segments.
							ReDim SplitLineSeg(tmpCurve.Vertices.Count - 2)
							ReDim SplitLineColor(tmpCurve.Vertices.Count - 2)

							For i = 1 To tmpCurve.Vertices.Count - 1
								Dim tmpLine2 As New Line(tmpCurve.Vertices(i - 1), tmpCurve.Vertices(i))

								Pt1 = GetWorkingPlanePoint(tmpLine2.StartPoint)
								Pt2 = GetWorkingPlanePoint(tmpLine2.EndPoint)

								SplitLineSeg(i - 1) = LineToSegment(GetRealPlanePoint(Pt1), GetRealPlanePoint(Pt2))
								SplitLineColor(i - 1) = SplitColor
							Next i
							bLine = True
							Exit For
						End If
					End If
				End If
			Next iCnt2

			' Once a target is found, the probe line itself is added as the last preview segment.
			' For example, a 4-edge polyline preview grows from 4 to 5 segments.
			If CommandSplit And bLine Then
				iCnt = SplitLineSeg.Length + 1
				ReDim Preserve SplitLineSeg(iCnt - 1)
				ReDim Preserve SplitLineColor(iCnt - 1)
				SplitLineSeg(iCnt - 1) = LineToSegment(MyLine.StartPoint, MyLine.EndPoint)
				SplitLineColor(iCnt - 1) = SplitColor
			End If

			FindIntersections = allintersections
			Exit Function

' After an error is shown, Resume Next carries on at the next statement, so the function can
' return partial results instead of stopping.
PROC_ERR:
			ShowErrorMessage(Err.Description, "Function FindIntersections - Line", "Snapping.vb")
			Resume Next
		End Function

		''' <summary>
		''' Returns False and sets both points to (-1, -1) when external_point lies strictly inside
		''' the circle. Otherwise it returns True and leaves the two tangent points in pt1 and pt2.
		''' </summary>
		Private Function FindTangents(ByVal center As Point3D, radius As Single, ByVal external_point As Point3D, ByRef pt1 As Point3D, ByRef pt2 As Point3D) As Boolean
			' Find the distance.
			Dim dx As Double = center.X - external_point.X
			Dim dy As Double = center.Y - external_point.Y
			Dim dist_squared As Double = dx * dx + dy * dy

			' See if the point is inside the circle.
			If dist_squared < radius * radius Then
				pt1 = New Point3D(-1, -1)
				pt2 = New Point3D(-1, -1)
				Return False
			End If

			' dist is the tangent length from the Pythagorean rule, since the radius and the
			' tangent meet at a right angle. For center (0,0), radius 3 and point (5,0), dist is
			' sqrt(25 - 9) = 4.
			Dim dist As Double = Sqrt(dist_squared - radius * radius)
			' Each tangent point lies on both the given circle and a circle of radius dist around
			' the external point. In the example above, these circles meet at (1.8, 2.4) and (1.8,
			' -2.4). A point exactly on the circle gives dist 0, and both outputs become that
			' point. Values pass through Single, so results carry Single precision.
			Call FindCircleCircleIntersections(CSng(center.X), CSng(center.Y), radius, CSng(external_point.X), CSng(external_point.Y), CSng(dist), pt1, pt2)

			Return True
		End Function

		''' <summary>
		''' Returns how many points the two circles share (0, 1 or 2) and writes them to
		''' intersection1 and intersection2. Both are set to NaN points when the count is 0.
		''' </summary>
		Private Function FindCircleCircleIntersections(ByVal cx0 As Single, ByVal cy0 As Single, ByVal radius0 As Single, ByVal cx1 As Single, ByVal cy1 As Single, ByVal radius1 As Single, ByRef intersection1 As Point3D, ByRef intersection2 As Point3D) As Integer
			' Find the distance between the centers.
			Dim dx As Single = cx0 - cx1
			Dim dy As Single = cy0 - cy1
			Dim dist As Double = Sqrt(dx * dx + dy * dy)

			' See if the circles intersect.
			If dist > radius0 + radius1 Then
				intersection1 = New Point3D(Double.NaN, Double.NaN)
				intersection2 = New Point3D(Double.NaN, Double.NaN)
				Return 0
			End If
			If dist < Abs(radius0 - radius1) Then
				intersection1 = New Point3D(Double.NaN, Double.NaN)
				intersection2 = New Point3D(Double.NaN, Double.NaN)
				Return 0

			End If
			If dist = 0 AndAlso radius0 = radius1 Then
				intersection1 = New Point3D(Double.NaN, Double.NaN)
				intersection2 = New Point3D(Double.NaN, Double.NaN)
				Return 0
			End If

			' Find a and h.
			Dim a As Double = (radius0 * radius0 - radius1 * radius1 + dist * dist) / (2 * dist)
			' h is half the chord length. In that example it is sqrt(9 - 3.24) = 2.4.
			Dim h As Double = Sqrt(radius0 * radius0 - a * a)

			' Find P2.
			Dim cx2 As Double = cx0 + a * (cx1 - cx0) / dist
			Dim cy2 As Double = cy0 + a * (cy1 - cy0) / dist

			' Get the points P3.
			intersection1 = New Point3D(CSng(cx2 + h * (cy1 - cy0) / dist), CSng(cy2 - h * (cx1 - cx0) / dist))
			intersection2 = New Point3D(CSng(cx2 - h * (cy1 - cy0) / dist), CSng(cy2 + h * (cx1 - cx0) / dist))

			' See if we have 1 or 2 intersections.
			If dist = radius0 + radius1 Then Return 1
			Return 2

		End Function

		''' <summary>
		''' Draws an X marker of two GL line segments, each 12 pixels on a side, centered on
		''' onScreen. For (100, 50), the segments run from (94, 44) to (106, 56) and from (94, 56)
		''' to (106, 44).
		''' </summary>
		Public Sub DrawCross(ByVal onScreen As System.Drawing.Point)
			On Error GoTo PROC_ERR
			Dim aaaValue As Double = onScreen.X + 6
			Dim bbbValue As Double = onScreen.Y + 6

			Dim cccValue As Double = onScreen.X - 6
			Dim dddValue As Double = onScreen.Y - 6

			Dim Pt1 As New Point2D(cccValue, bbbValue)
			Dim Pt2 As New Point2D(aaaValue, bbbValue)
			Dim Pt3 As New Point2D(aaaValue, dddValue)
			Dim Pt4 As New Point2D(cccValue, dddValue)

			' gl.LINES joins vertices in pairs, so this call order gives the two diagonals: Pt4
			' with Pt2, then Pt1 with Pt3.
			gl.Begin(gl.LINES)

			DrawGL(Pt4)
			DrawGL(Pt2)
			DrawGL(Pt1)
			DrawGL(Pt3)

			gl.End()
			Exit Sub
PROC_ERR:
			ShowErrorMessage(Err.Description, "Sub DrawCross", "Snapping.vb")
			Resume Next
		End Sub

		''' <summary>
		''' Draws a circle marker of radius 6 around onScreen as a strip of points at each
		''' magnetRange degrees.
		''' </summary>
		Public Sub DrawCircle(ByVal onScreen As System.Drawing.Point)
			On Error GoTo PROC_ERR
			Dim nRad As Double = 6
			Dim aaaValue As Double = 0
			Dim bbbValue As Double = 0

			gl.Begin(gl.LINE_STRIP)

			' magnetRange is the step in degrees and must be positive; with 0 the loop never ends.
			' The 0° vertex is not repeated at the end, so the strip stops at the last step below
			' 360°.
			For nAngle As Integer = 0 To 359 Step magnetRange

				Dim Angle As Double = Utility.DegToRad(nAngle)
				aaaValue = onScreen.X + nRad * Cos(Angle)
				bbbValue = onScreen.Y + nRad * Sin(Angle)

				Dim Pt2 As New Point2D(aaaValue, bbbValue)
				DrawGL(Pt2)
			Next
			gl.End()
			Exit Sub
PROC_ERR:
			ShowErrorMessage(Err.Description, "Sub DrawCircle", "Snapping.vb")
			Resume Next
		End Sub

	End Class
End Namespace
