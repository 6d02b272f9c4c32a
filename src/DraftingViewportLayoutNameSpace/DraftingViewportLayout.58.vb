Option Strict Off
Option Explicit On

Imports devDept.Eyeshot
Imports devDept.Eyeshot.Entities
Imports devDept.Eyeshot.Translators
Imports devDept.Graphics
Imports devDept.Geometry
Imports devDept.Eyeshot.Control
Imports devDept.Eyeshot.Fonts
Imports System.Runtime.InteropServices.Marshal
Imports System.Data.SQLite
Imports System.Xml.Linq

Namespace DraftingViewportLayoutNameSpace
Partial Class DraftingViewportLayout
	Inherits ViewportLayout

#Region "Variables"

#End Region

#Region "WIN API"


#End Region


	''' <summary>
	''' Appends centre snap points for every selectable entity: circle, ellipse and arc centres, or
	''' the bounding-box centre of a solid, mesh or surface. Points appended before an early exit
	''' are kept.
	''' </summary>
	Public Sub GetSnapPointsCenters(ByVal mouseLocation As System.Drawing.Point, ByRef snapPoints() As SnapPoint, ByVal bCheckMouce As Boolean)
		'Get the center point of an entity's BoundoingBox
		On Error GoTo ErrorHandler
		Dim newSnapPoints() As SnapPoint = Nothing, newSnap As Integer, i As Long, arrayLength As Integer

		Dim bo As Solid
		Dim PlaneToleranceCoeff As Double = 0.001
		Dim mPoint As point, mPoint2 As point


		' This cursor position is the reference for the movement check. A move of more than 3
		' pixels on either axis ends the scan early.
		If bCheckMouce Then GetCursorPos(mPoint2)

		Dim count As Long = Entities.Count

		If count = 0 Then Exit Sub

		For i = 0 To count - 1

			If bCheckMouce Then

				' Se premo il tasto centrale del mouse
				If IsButtonDownMiddle() Then Exit Sub

				'Se muove il mouce esco
				GetCursorPos(mPoint)
				'I use two variable because sometimes when I move the mouse and the zoom does not follow the new cursor position
				If Math.Abs(mPoint.x - mPoint2.x) > 3 Or Math.Abs(mPoint.y - mPoint2.y) > 3 Then Exit For
			End If

			' Reset for each entity so one that yields no point is skipped, rather than re-adding
			' the previous entity's points.
			newSnapPoints = Nothing

			Dim e As Entity = Entities(i)
			If e.Selectable Then
				If TypeOf e Is Circle Then
					Dim c As Circle = CType(e, Circle)
					ReDim newSnapPoints(0)
					newSnapPoints(0) = New SnapPoint(c.Center, objectSnapType.Center)
					newSnapPoints(0).ArcRadius = c.Radius
				ElseIf TypeOf e Is Ellipse Then
					Dim el As Ellipse = CType(e, Ellipse)
					ReDim newSnapPoints(0)
					newSnapPoints(0) = New SnapPoint(el.Center, objectSnapType.Center)
				ElseIf TypeOf e Is Arc Then
					Dim arc As Arc = CType(e, Arc)
					ReDim newSnapPoints(0)
					newSnapPoints(0) = New SnapPoint(arc.Center, objectSnapType.Center)
					newSnapPoints(0).ArcRadius = arc.Radius
				Else

					bo = Nothing

					If TypeOf e Is Solid Then
						bo = CType(e, Solid)
					ElseIf TypeOf e Is Mesh Then
						bo = CType(e, Mesh).ConvertToSolid
					ElseIf TypeOf e Is Surface Then
						bo = CType(e, Surface).ConvertToSolid(PlaneToleranceCoeff, 0.0)
					End If


					If Not bo Is Nothing Then
						' Box midpoint, for example BoxMin (0,0,0) and BoxMax (10,4,2) give
						' (5,2,1).
						Dim SnapPoint3D As Point3D = New Point3D(bo.BoxMin.X + ((bo.BoxMax.X - bo.BoxMin.X) / 2), bo.BoxMin.Y + ((bo.BoxMax.Y - bo.BoxMin.Y) / 2), bo.BoxMin.Z + ((bo.BoxMax.Z - bo.BoxMin.Z) / 2))

						' Determino se dovrei fare uno snap 3D 
						' Oppure lo creo alla distanza dal piano di schizzo
						If bSnap3D Then
							' In 3D mode the true centre is added as Mid and its projection on the
							' sketch plane as Center.
							ReDim newSnapPoints(1)
							newSnapPoints(0) = New SnapPoint(SnapPoint3D, objectSnapType.Mid)
							newSnapPoints(1) = New SnapPoint(mPlane.PointAt(mPlane.Project(SnapPoint3D)), objectSnapType.Center)
						Else
							ReDim newSnapPoints(0)
							newSnapPoints(0) = New SnapPoint(mPlane.PointAt(mPlane.Project(SnapPoint3D)), objectSnapType.Center)
						End If
					End If
				End If
			End If

			If newSnapPoints Is Nothing Then Continue For
			If newSnapPoints.Length = 0 Then Continue For

			arrayLength = snapPoints.Length

			If arrayLength = 0 Then
				snapPoints = newSnapPoints
			Else
				' For example, 3 existing points plus 2 new ones give upper bound 4, and the new
				' points land at indexes 3 and 4.
				ReDim Preserve snapPoints(arrayLength - 1 + newSnapPoints.Length)
				For newSnap = 1 To newSnapPoints.Length
					snapPoints(arrayLength + newSnap - 1) = newSnapPoints(newSnap - 1)
				Next
			End If

		Next

		Exit Sub

' After showing the message, execution resumes at the statement after the failing one, so the scan
' goes on.
ErrorHandler:
		ShowErrorMessage(Err.Description, "Sub GetSnapPointsCenters", "Snapping.vb")
		Resume Next
	End Sub

	''' <summary>
	''' Paths are read from index 1, so index 0 is never examined. Returns the radius of the first
	''' detected arc whose distance from the picked point matches its radius, or 0 if none matches.
	''' </summary>
	Public Function GetFaceArcRadius(ByVal LinearPaths() As LinearPath, ByVal PointOnArc As Point3D) As Double
		On Error GoTo ErrorHandler
		Dim linearPathIndex As Integer, i As Integer
		Dim mLinearPathTmp As New List(Of Line)
		Dim mLine As Line

		Dim mLength As Double
		Dim SnapPoint3D As Point3D = Nothing
		Dim mRadius As Double

		If LinearPaths Is Nothing Then Return 0
		If PointOnArc Is Nothing Then Return 0

		Dim d As Double = 0

		''''''''''''''''''
		For linearPathIndex = 1 To UBound(LinearPaths)

			mLinearPathTmp.Clear()

			' Solo se ha più di due lati
			If LinearPaths(linearPathIndex).Vertices.Length > 4 Then

				For i = 0 To LinearPaths(linearPathIndex).Vertices.Length - 2

					mLine = New Line(LinearPaths(linearPathIndex).Vertices(i), LinearPaths(linearPathIndex).Vertices(i + 1))

					mLength = mLine.Length
					' Segments shorter than 10 are collected as facets of a possible arc. A longer
					' segment closes the current run.
					If mLength < 10 Then
						mLinearPathTmp.Add(mLine)
					Else
						'solo linee a 3d ma considera segmenti
						If mLinearPathTmp.Count <> 0 Then

							'cerco se varie linee formano un arco e mi ritorna il centro
							If DetectArc(mLinearPathTmp, SnapPoint3D, mRadius) Then
								' Calcolare la distanza dal centro dell'arco e il punto pickato

								d = PointOnArc.DistanceTo(SnapPoint3D)
								' For example, a centre distance of 25.3 against radius 25 differs
								' by 0.3, so 25 is returned.
								If Math.Abs(d - mRadius) < 0.5 Then Return mRadius

							End If
						End If

						' The next run starts after the long segment, so arcs on either side of it
						' are never merged.
						mLinearPathTmp.Clear()

					End If

				Next
				'controllo il resto
				If mLinearPathTmp.Count <> 0 Then

					'cerco se varie linee formano un arco e mi ritorna il centro
					If DetectArc(mLinearPathTmp, SnapPoint3D, mRadius) Then
						' Calcolare la distanza dal centro dell'arco e il punto pickato

						d = PointOnArc.DistanceTo(SnapPoint3D)
						If Math.Abs(d - mRadius) < 0.5 Then Return mRadius

					End If

				End If

			End If
		Next

		Return 0

ErrorHandler:
		ShowErrorMessage(Err.Description, "Sub GetFaceArcRadius", "Snapping.vb")
		Resume Next
	End Function

	''' <summary>
	''' Same run splitting as GetFaceArcRadius, but adds one Center snap point for each detected arc
	''' in paths from index 1.
	''' </summary>
	Public Sub GetSnapSolidArcCenters(ByVal LinearPaths() As LinearPath, ByRef snapPoints() As SnapPoint)

		On Error GoTo ErrorHandler
		Dim linearPathIndex As Integer, i As Integer
		Dim mLinearPathTmp As New List(Of Line)
		Dim mLine As Line

		Dim mLength As Double
		Dim SnapPoint3D As Point3D = Nothing
		Dim mRadius As Double

		Dim newSnapPoints() As SnapPoint = Nothing

		If LinearPaths Is Nothing Then Exit Sub

		Dim j As Integer = 0

		For linearPathIndex = 1 To UBound(LinearPaths)

			mLinearPathTmp.Clear()


			If LinearPaths(linearPathIndex).Vertices.Length > 4 Then

				For i = 0 To LinearPaths(linearPathIndex).Vertices.Length - 2

					mLine = New Line(LinearPaths(linearPathIndex).Vertices(i), LinearPaths(linearPathIndex).Vertices(i + 1))

					mLength = mLine.Length
					If mLength < 10 Then
						mLinearPathTmp.Add(mLine)
					Else
						'solo linee a 3d ma considera segmenti
						If mLinearPathTmp.Count <> 0 Then

							'cerco se varie linee formano un arco e mi ritorna il centro
							If DetectArc(mLinearPathTmp, SnapPoint3D, mRadius) Then

								' j counts the points found so far, and the array grows by one for
								' each.
								If j = 0 Then
									ReDim newSnapPoints(0)
								Else
									ReDim Preserve newSnapPoints(j)
								End If
								newSnapPoints(j) = New SnapPoint(SnapPoint3D, objectSnapType.Center)
								j = j + 1

							End If
						End If

						mLinearPathTmp.Clear()

					End If

				Next
				'controllo il resto
				If mLinearPathTmp.Count <> 0 Then

					'cerco se varie linee formano un arco e mi ritorna il centro
					If DetectArc(mLinearPathTmp, SnapPoint3D, mRadius) Then

						If j = 0 Then
							ReDim newSnapPoints(0)
						Else
							ReDim Preserve newSnapPoints(j)
						End If
						newSnapPoints(j) = New SnapPoint(SnapPoint3D, objectSnapType.Center)
						j = j + 1

					End If

				End If

			End If
		Next

		If newSnapPoints Is Nothing Then Exit Sub
		If newSnapPoints.Length = 0 Then Exit Sub

		Dim arrayLength As Integer
		' A target that is Nothing or empty simply takes the new array.
		If snapPoints Is Nothing Then
			snapPoints = newSnapPoints
		Else
			arrayLength = snapPoints.Length
			If arrayLength = 0 Then
				snapPoints = newSnapPoints
			Else
				ReDim Preserve snapPoints(arrayLength - 1 + newSnapPoints.Length)
				For i = 1 To newSnapPoints.Length
					snapPoints(arrayLength + i - 1) = newSnapPoints(i - 1)
				Next
			End If
		End If

		Exit Sub

ErrorHandler:
		ShowErrorMessage(Err.Description, "Sub GetSnapSolidArcCenters", "Snapping.vb")
		Resume Next
	End Sub


End Class
End Namespace
