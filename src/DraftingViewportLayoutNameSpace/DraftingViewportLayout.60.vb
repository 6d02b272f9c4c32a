Imports devDept.Eyeshot
Imports devDept.Eyeshot.Entities
Imports devDept.Geometry
Imports EdgeGrinding.solsaFen

Namespace DraftingViewportLayoutNameSpace

	Partial Friend Class DraftingViewportLayout

		Inherits ViewportLayout


#Region " Snapping "

		Private Function FindPerpendiculars(ByVal MousePoint As Point3D, ByVal MyLine As Line, ByVal SnapType As objectSnapType) As SnapPoint()

			On Error GoTo PROC_ERR

			' *****************************************************
			' FIND PERPENDICULARS BETWEEN A LINE AND THE LAST SEGMENT OF THE ELASTIC
			' *****************************************************

			Dim nc As Integer

			Dim LastSegmentStartPoint As Point3D

			Dim StartPoint As Point3D 'start point
			Dim EndPoint As Point3D 'end point
			Dim SecondPoint As Point3D 'point

			Dim cp() As SnapPoint = Nothing


			FindPerpendiculars = Nothing

			nc = 0

			LastSegmentStartPoint = New Point3D()

			StartPoint = New Point3D()
			EndPoint = New Point3D()
			SecondPoint = New Point3D()

			' All three points are projected into the working plane so the 2D math can be applied.
			' The result is mapped back at the return.
			SecondPoint = GetWorkingPlanePoint(MousePoint)
			StartPoint = GetWorkingPlanePoint(MyLine.StartPoint)
			EndPoint = GetWorkingPlanePoint(MyLine.EndPoint)

			' This finds the foot of the perpendicular from the mouse point onto the line through
			' the two end points.
			oMath.VertFromPointToLine(SecondPoint.X, SecondPoint.Y, StartPoint.X, StartPoint.Y, EndPoint.X, EndPoint.Y, LastSegmentStartPoint.X, LastSegmentStartPoint.Y)

			' The function always returns exactly one snap point, the foot of the perpendicular.
			ReDim cp(nc)
			cp(nc) = New SnapPoint(GetRealPlanePoint(LastSegmentStartPoint), SnapType)

			Return cp

PROC_ERR:

			ShowErrorMessage(Err.Description, "Function FindPerpendiculars", "Snapping.vb")

			' Execution continues with the statement after the one that failed, so an error shows
			' a message without ending the snap search.
			Resume Next

		End Function 'FindPerpendiculars

		Private Function FindIntersections(ByVal MyStartPoint As Point3D, ByVal MyEndPoint As Point3D, ByVal MyCenter As Point3D, _
		  ByVal MyRadiusX As Double, ByVal MyRadiusY As Double, ByVal resEntities() As Integer) As SnapPoint()

			' This is a local flag, so every call starts False and one split may be recorded per
			' call.
			Dim SplitTestOnce As Boolean

			On Error GoTo PROC_ERR

			Dim ic As Integer
			Dim ne As Integer


			Dim SecondPoint As Point3D
			Dim LineStartPoint As New Point3D()
			Dim LineEndPoint As New Point3D()

			Dim Temp As New Point3D()
			Dim ChosenHotPoint As SnapPoint = Nothing
			Dim Points() As SnapPoint = Nothing
			Dim ElemPoints() As SnapPoint = Nothing
			Dim ArcVertX() As Double = Nothing
			Dim ArcVertY() As Double = Nothing
			Dim ArcVertZ() As Double = Nothing

			FindIntersections = Nothing


			ne = resEntities.Length
			Points = Nothing


			' ADDED TO AVOID THAT IF THERE IS MORE THAN ONE IDENTICAL INTERSECTION of other curves
			' SOMETHING LIKE ' LINE - CIRCLE OR LINE - LINEAR PATH - in these cases you split AND MOVE TO NEXT miter
			' we can't have several splits for the same miter
			SplitLineSeg = Nothing
			SplitLineColor = Nothing

			' The elastic's centre is projected once and shared by every intersection test below.
			SecondPoint = GetWorkingPlanePoint(MyCenter)


			For item As Integer = 0 To ne - 1
				' Indices at or beyond the entity count are skipped instead of raising an error.
				If resEntities(item) < Entities.Count Then
					If TypeOf Entities(resEntities(item)) Is Line Then

						Dim En As Line = CType(Entities(resEntities(item)), Line)
						Dim LineIntX() As Double = Nothing
						Dim LineIntY() As Double = Nothing
						LineStartPoint = GetWorkingPlanePoint(En.StartPoint)
						LineEndPoint = GetWorkingPlanePoint(En.EndPoint)
						' this is executed for lines
						Dim nl As Long = oGeometry.LineToEllipseIntersection(LineStartPoint.X, LineStartPoint.Y, _
																			 LineEndPoint.X, LineEndPoint.Y, _
																			 SecondPoint.X, SecondPoint.Y, MyRadiusX, MyRadiusY, 0, True, LineIntX, LineIntY)
						' Intersection arrays are read from index 1. When nl is 0 the loop does
						' not run and this line adds no point.
						For k As Long = 1 To nl

							Temp = New Point3D(LineIntX(k), LineIntY(k), 0)

							' we control that snap point is not the same as hot point
							' in this case it could be due to some inaccuracy on double length
							ElemPoints = {New SnapPoint(GetRealPlanePoint(Temp), objectSnapType.Intersection)}

							If IsCloserToModelVertex(ElemPoints, ChosenHotPoint) Then


								' ic counts the accepted points, so each one is appended to the
								' result.
								ReDim Preserve Points(ic)

								Points(ic) = New SnapPoint(GetRealPlanePoint(Temp), objectSnapType.Intersection)
								ic += 1

								' Only the first accepted intersection starts a split. GoTo
								' PROC_SPLIT leaves every loop at once, so later entities are not
								' checked.
								If CommandSplit = True And SplitTestOnce = False Then
									SplitSecondEntity = Entities(resEntities(item))
									SplitPoint = GetRealPlanePoint(Temp)
									ReDim SplitLineSeg(0)
									ReDim SplitLineColor(0)
									SplitLineSeg(0) = LineToSegment(GetRealPlanePoint(LineStartPoint), GetRealPlanePoint(LineEndPoint))
									SplitLineColor(0) = SplitColor
									SplitTestOnce = True
									GoTo PROC_SPLIT
								End If
							End If
						Next

					ElseIf TypeOf Entities(resEntities(item)) Is LinearPath Then
						Dim En As LinearPath = CType(Entities(resEntities(item)), LinearPath)

						' Each pair of consecutive vertices forms one segment. A path with fewer
						' than two vertices yields no segment.
						For i As Integer = 1 To En.Vertices.Count - 1
							Dim LinearP As Line
							Dim LineIntX() As Double = Nothing
							Dim LineIntY() As Double = Nothing
							LinearP = New Line(En.Vertices(i - 1), En.Vertices(i))
							LineStartPoint = GetWorkingPlanePoint(LinearP.StartPoint)
							LineEndPoint = GetWorkingPlanePoint(LinearP.EndPoint)
							' this is executed for linear paths
							Dim nl As Long = oGeometry.LineToEllipseIntersection(LineStartPoint.X, LineStartPoint.Y, LineEndPoint.X, LineEndPoint.Y,
																				 SecondPoint.X, SecondPoint.Y, MyRadiusX, MyRadiusY, 0, True, LineIntX, LineIntY)
							For k As Long = 1 To nl
								Temp = New Point3D(LineIntX(k), LineIntY(k), 0)
								' we control that snap point is not the same as hot point
								' in this case it could be due to some inaccuracy on double length
								ElemPoints = {New SnapPoint(GetRealPlanePoint(Temp), objectSnapType.Intersection)}

								If IsCloserToModelVertex(ElemPoints, ChosenHotPoint) Then


									ReDim Preserve Points(ic)

									Points(ic) = New SnapPoint(GetRealPlanePoint(Temp), objectSnapType.Intersection)
									ic += 1


									If CommandSplit = True And SplitTestOnce = False Then
										SplitSecondEntity = Entities(resEntities(item))
										SplitPoint = GetRealPlanePoint(Temp)
										ReDim SplitLineSeg(0)
										ReDim SplitLineColor(0)
										SplitLineSeg(0) = LineToSegment(GetRealPlanePoint(LineStartPoint), GetRealPlanePoint(LineEndPoint))
										SplitLineColor(0) = SplitColor
										SplitTestOnce = True
										GoTo PROC_SPLIT
									End If
									' After the first accepted point on this segment, the
									' remaining crossings on it are skipped and the next segment
									' is tested.
									Exit For
								End If
							Next
						Next


					ElseIf TypeOf Entities(resEntities(item)) Is Arc Then

						Dim oPoly As Arc = Entities(resEntities(item)).Clone()

						' arc needs to be polyline linear path or as such

						Dim StartP As Point3D = GetWorkingPlanePoint(oPoly.StartPoint)
						Dim EndP As Point3D = GetWorkingPlanePoint(oPoly.EndPoint)
						Dim CenterP As Point3D = GetWorkingPlanePoint(oPoly.Center)
						' Angle holds the arc radius and is passed below as both semi-axes, so the
						' arc is treated as a full circle.
						Dim Angle As Double = oPoly.Radius
						Dim ArcIntX() As Double = Nothing
						Dim ArcIntY() As Double = Nothing

						' this is executed for arcs
						' tag 3 is center
						' here we exclude the case in which the curves are concentric because
						' otherwise could generate the perpendicular not on the curve but on
						' the whole circle therefore it's wrong

						If Not (CenterP.X = SecondPoint.X And CenterP.Y = SecondPoint.Y) And Not (Angle = MyRadiusX) And Not (Angle = MyRadiusY) Then

							' Both shapes are passed with rotation 0, so each is taken as
							' axis-aligned in the working plane.
							Dim nl As Long = oGeometry.EllipseToEllipseIntersection(CenterP.X, CenterP.Y, Angle, Angle, 0, _
																	 SecondPoint.X, SecondPoint.Y, MyRadiusX, MyRadiusY, 0, ArcIntX, ArcIntY)

							' but the intersection might be out of the arc
							' we could constrain control the intersection point to not be
							' out of the arc but as we would like ellipse elliptic arc circle intersection we don't constrain
							' it in this way - meaning that if the snap is on that
							' part of object that's on the elastic line, although not in the arc,
							' if you select it then you are moving the other object
							' but it's still on the line hence is fine to split

							For k As Long = 1 To nl
								Temp = New Point3D(ArcIntX(k), ArcIntY(k), 0)

								ElemPoints = {New SnapPoint(GetRealPlanePoint(Temp), objectSnapType.Intersection)}


								' in order to snap correctly to the end of the last linear path that has been selected we need this control
								If IsCloserToModelVertex(ElemPoints, ChosenHotPoint) Then

									ReDim Preserve Points(ic)

									Points(ic) = New SnapPoint(GetRealPlanePoint(Temp), objectSnapType.Intersection)
									ic += 1

									If CommandSplit = True And SplitTestOnce = False Then


										SplitSecondEntity = Entities(resEntities(item))
										SplitPoint = GetRealPlanePoint(Temp)


										' The arc is approximated with nVert vertices in the
										' working plane to draw the highlight of the entity being
										' split.
										oMath.GetArcVertices(StartP.X, StartP.Y, EndP.X, EndP.Y, CenterP.X, CenterP.Y, nVert, ArcVertX, ArcVertY, ArcVertZ, True)

										ReDim SplitLineSeg(UboundDblX(ArcVertX) - 1)
										ReDim SplitLineColor(UboundDblX(ArcVertX) - 1)

										' Each segment joins vertex i to vertex i + 1, starting
										' from index 1.
										For i As Integer = 1 To UboundDblX(ArcVertX) - 2
											SplitLineSeg(i - 1) = LineToSegment(GetRealPlanePoint(New Point3D(ArcVertX(i), ArcVertY(i), ArcVertZ(i))), GetRealPlanePoint(New Point3D(ArcVertX(i + 1), ArcVertY(i + 1), ArcVertZ(i + 1))))
											SplitLineColor(i - 1) = SplitColor
										Next i
										SplitTestOnce = True
										GoTo PROC_SPLIT
									End If
								End If

							Next

						End If

					ElseIf TypeOf Entities(resEntities(item)) Is Ellipse Then


						Dim CollectionPoint As New List(Of SnapPoint)

						Dim oEllipse As Ellipse = CType(Entities(resEntities(item)), Ellipse)

						' circle needs to be polyline linear path or as such

						Dim StartP As Point3D = GetWorkingPlanePoint(oEllipse.StartPoint)
						Dim EndP As Point3D = GetWorkingPlanePoint(oEllipse.EndPoint)
						Dim CenterP As Point3D = GetWorkingPlanePoint(oEllipse.Center)
						Dim Angle As Double = oEllipse.RadiusX
						Dim Angle2 As Double = oEllipse.RadiusY
						Dim CirclIntX() As Double = Nothing
						Dim CirclIntY() As Double = Nothing

						If Not (CenterP.X = SecondPoint.X And CenterP.Y = SecondPoint.Y) And Not (Angle = MyRadiusX) And Not (Angle2 = MyRadiusY) Then

							Dim nl As Long = oGeometry.EllipseToEllipseIntersection(CenterP.X, CenterP.Y, Angle, Angle2, 0, _
																	 SecondPoint.X, SecondPoint.Y, MyRadiusX, MyRadiusY, 0, CirclIntX, CirclIntY)

							For k As Long = 1 To nl
								Temp = New Point3D(CirclIntX(k), CirclIntY(k), 0)

								ElemPoints = {New SnapPoint(GetRealPlanePoint(Temp), objectSnapType.Intersection)}

								If IsCloserToModelVertex(ElemPoints, ChosenHotPoint) Then

									ReDim Preserve Points(ic)

									Points(ic) = New SnapPoint(GetRealPlanePoint(Temp), objectSnapType.Intersection)
									ic += 1

									If CommandSplit = True And SplitTestOnce = False Then

										SplitSecondEntity = Entities(resEntities(item))
										SplitPoint = GetRealPlanePoint(Temp)

										oMath.GetEllipseVertices(CenterP.X, CenterP.Y, Angle, Angle2, nVert, ArcVertX, ArcVertY, ArcVertZ)

										ReDim SplitLineSeg(UboundDblX(ArcVertX) - 1)
										ReDim SplitLineColor(UboundDblX(ArcVertX) - 1)

										For i As Integer = 1 To UboundDblX(ArcVertX) - 2
											SplitLineSeg(i - 1) = LineToSegment(GetRealPlanePoint(New Point3D(ArcVertX(i), ArcVertY(i), ArcVertZ(i))), GetRealPlanePoint(New Point3D(ArcVertX(i + 1), ArcVertY(i + 1), ArcVertZ(i + 1))))
											SplitLineColor(i - 1) = SplitColor
										Next i
										SplitTestOnce = True
										GoTo PROC_SPLIT
									End If
								End If
							Next

						End If


					ElseIf TypeOf Entities(resEntities(item)) Is Circle Then


						Dim CollectionPoint As New List(Of SnapPoint)

						Dim oCircle As Circle = CType(Entities(resEntities(item)), Circle)

						' circle needs to be polyline linear path or as such

						Dim StartP As Point3D = GetWorkingPlanePoint(oCircle.StartPoint)
						Dim EndP As Point3D = GetWorkingPlanePoint(oCircle.EndPoint)
						Dim CenterP As Point3D = GetWorkingPlanePoint(oCircle.Center)
						Dim Angle As Double = oCircle.Radius
						Dim CirclIntX() As Double = Nothing
						Dim CirclIntY() As Double = Nothing

						If Not (CenterP.X = SecondPoint.X And CenterP.Y = SecondPoint.Y) And Not (Angle = MyRadiusX) And Not (Angle = MyRadiusY) Then

							Dim nl As Long = oGeometry.EllipseToEllipseIntersection(CenterP.X, CenterP.Y, Angle, Angle, 0, _
																	 SecondPoint.X, SecondPoint.Y, MyRadiusX, MyRadiusY, 0, CirclIntX, CirclIntY)

							For k As Long = 1 To nl
								Temp = New Point3D(CirclIntX(k), CirclIntY(k), 0)

								ElemPoints = {New SnapPoint(GetRealPlanePoint(Temp), objectSnapType.Intersection)}

								If IsCloserToModelVertex(ElemPoints, ChosenHotPoint) Then


									ReDim Preserve Points(ic)

									Points(ic) = New SnapPoint(GetRealPlanePoint(Temp), objectSnapType.Intersection)
									ic += 1

									If CommandSplit = True And SplitTestOnce = False Then


										SplitSecondEntity = Entities(resEntities(item))
										SplitPoint = GetRealPlanePoint(Temp)


										' For a circle the whole outline is highlighted, not only
										' the part near the split point.
										oMath.GetCircleVertices(CenterP.X, CenterP.Y, Angle, nVert, ArcVertX, ArcVertY, ArcVertZ)

										ReDim SplitLineSeg(UboundDblX(ArcVertX) - 1)
										ReDim SplitLineColor(UboundDblX(ArcVertX) - 1)

										For i As Integer = 1 To UboundDblX(ArcVertX) - 2
											SplitLineSeg(i - 1) = LineToSegment(GetRealPlanePoint(New Point3D(ArcVertX(i), ArcVertY(i), ArcVertZ(i))), GetRealPlanePoint(New Point3D(ArcVertX(i + 1), ArcVertY(i + 1), ArcVertZ(i + 1))))
											SplitLineColor(i - 1) = SplitColor
										Next i
										SplitTestOnce = True
										GoTo PROC_SPLIT
									End If
								End If

							Next

						End If


					ElseIf TypeOf Entities(resEntities(item)) Is Curve Then

						Dim MyCurve As Curve = CType(Entities(resEntities(item)), Curve)

						Dim CollectionPoint As New List(Of SnapPoint)

						For i As Integer = 1 To MyCurve.Vertices.Count - 1

							Dim LinearP As Line
							Dim LineIntX() As Double = Nothing
							Dim LineIntY() As Double = Nothing
							LinearP = New Line(MyCurve.Vertices(i - 1), MyCurve.Vertices(i))
							LineStartPoint = GetWorkingPlanePoint(LinearP.StartPoint)
							LineEndPoint = GetWorkingPlanePoint(LinearP.EndPoint)
							' this is executed for polycurves
							Dim nl As Long = oGeometry.LineToEllipseIntersection(LineStartPoint.X, LineStartPoint.Y, LineEndPoint.X, LineEndPoint.Y,
																				 SecondPoint.X, SecondPoint.Y, MyRadiusX, MyRadiusY, 0, True, LineIntX, LineIntY)
							For k As Long = 1 To nl
								Temp = New Point3D(LineIntX(k), LineIntY(k), 0)

								ElemPoints = {New SnapPoint(GetRealPlanePoint(Temp), objectSnapType.Intersection)}

								If IsCloserToModelVertex(ElemPoints, ChosenHotPoint) Then


									ReDim Preserve Points(ic)

									Points(ic) = New SnapPoint(GetRealPlanePoint(Temp), objectSnapType.Intersection)
									ic += 1


									If CommandSplit = True And SplitTestOnce = False Then
										SplitSecondEntity = Entities(resEntities(item))
										SplitPoint = GetRealPlanePoint(Temp)
										ReDim SplitLineSeg(0)
										ReDim SplitLineColor(0)
										SplitLineSeg(0) = LineToSegment(GetRealPlanePoint(LineStartPoint), GetRealPlanePoint(LineEndPoint))
										SplitLineColor(0) = SplitColor
										SplitTestOnce = True
										GoTo PROC_SPLIT
									End If
								End If
							Next
						Next


					End If
				End If
			Next

PROC_SPLIT:

			' This block runs only after a branch has filled SplitLineSeg and SplitLineColor, so
			' SplitLineSeg.Length below never reads Nothing.
			If CommandSplit = True And SplitTestOnce = True Then


				Dim StartP As Point3D
				Dim EndP As Point3D

				' With both end points given, the elastic is an arc around MyCenter and only that
				' arc is outlined. Otherwise the whole ellipse is outlined.
				If Not (MyStartPoint Is Nothing) And Not (MyEndPoint Is Nothing) Then

					StartP = GetWorkingPlanePoint(MyStartPoint)
					EndP = GetWorkingPlanePoint(MyEndPoint)

					' this is executed for arcs
					oMath.GetArcVertices(StartP.X, StartP.Y, EndP.X, EndP.Y, SecondPoint.X, SecondPoint.Y, nVert, ArcVertX, ArcVertY, ArcVertZ, True)
				Else
					'We need to split also another entity
					oMath.GetEllipseVertices(SecondPoint.X, SecondPoint.Y, MyRadiusX, MyRadiusY, nVert, ArcVertX, ArcVertY, ArcVertZ)
				End If


				' ic now holds how many highlight segments were stored for the hit entity, so it
				' works as the append offset.
				ic = SplitLineSeg.Length
				' Grows both arrays so the elastic's own outline follows the segments already kept
				' for the hit entity. The loop below adds UboundDblX(ArcVertX) - 2 segments at
				' indices ic onward. For example, with ic = 1 and UboundDblX giving 37, the new
				' upper bound is 1 + 37 - 3 = 35, and 35 segments fill indices 1 to 35.
				ReDim Preserve SplitLineSeg(ic + UboundDblX(ArcVertX) - 2 - 1)
				ReDim Preserve SplitLineColor(ic + UboundDblX(ArcVertX) - 2 - 1)


				For i As Integer = 1 To UboundDblX(ArcVertX) - 2
					SplitLineSeg(ic + i - 1) = LineToSegment(GetRealPlanePoint(New Point3D(ArcVertX(i), ArcVertY(i), ArcVertZ(i))), GetRealPlanePoint(New Point3D(ArcVertX(i + 1), ArcVertY(i + 1), ArcVertZ(i + 1))))
					SplitLineColor(ic + i - 1) = SplitColor
				Next i

			End If
			Return Points

PROC_ERR:

			ShowErrorMessage(Err.Description, "Function FindIntersections - Arc / Circle / Ellipse", "Snapping.vb")

			' After the message, execution continues with the next statement, so the points found
			' so far can still be returned.
			Resume Next

		End Function 'FindIntersections


#End Region ' Snapping 

	End Class 'DraftingViewportLayout

End Namespace
