' Plane-geometry helpers on Double coordinates: polygon orientation, rounding to a number of
' decimal places, line coefficients, line and segment intersection, tangent and quadrant points on
' a circle, the circle through three points, the perpendicular foot and the midpoint, and
' extending one segment to meet another. Most routines return results through ByRef parameters and
' Short status codes rather than return values. Several of them swap the caller's ByRef
' coordinates for the duration of a calculation and swap them back before leaving. LineABC feeds
' InterSectLinesX and LineEquation; LineEquation feeds InterSection, which InterSectLines,
' ExtendLineToLine and ExtendLines build on. Every routine traps runtime errors, reports them
' through ShowErrorMessage and then uses Resume Next, so execution continues at the statement
' after the one that failed.
Namespace solsaFen
Partial Public Class cCyrazoMath
    Dim Reslt(,) As Double

	''' <summary>
	''' CheckSameLineOrientationClockWise
	''' </summary>
	Public Function IsClockwise(xV() As Double, yV() As Double) As Boolean
		On Error GoTo L0
		Dim i As Long, bf As Double
		Dim ssum As Double, x1 As Double, y1 As Double, x2 As Double, y2 As Double
		Dim n As Long, icrl As Long, nxt As Long
		' Vertices are read from index 1 up to the value returned by UboundDblX, so index 0 is
		' ignored; fewer than 3 vertices returns False.
		i = UboundDblX(xV)
		If i < 3 Then Return False
		ssum = 0
		For icrl = 1 To i
			' The last vertex wraps to vertex 1 so that the closing edge is counted.
			If icrl <> i Then nxt = icrl + 1 Else nxt = 1
			x1 = xV(icrl) : y1 = yV(icrl) : x2 = xV(nxt) : y2 = yV(nxt)
			' The sum of (x2-x1)(y2+y1) over all edges is the negated, doubled shoelace area. For
			' the square (0,0),(0,1),(1,1),(1,0) the edge terms are 0, 2, 0 and 0, so the sum is 2
			' and the result is True, which is clockwise with the y axis pointing up.
			bf = (x2 - x1) * (y2 + y1)
			ssum = ssum + bf
		Next
		' A zero sum, for a degenerate polygon with no area, also counts as clockwise.
		If ssum >= 0 Then IsClockwise = True Else IsClockwise = False
		Exit Function
L0:
		ShowErrorMessage(Err.Description, "Function IsClockwise", "cMath.vb")
		Resume Next
	End Function

	''' <summary>
	''' Rounds a positive bs to akr1 decimal places by scaling by 10^akr1, rounding with strogS and
	''' scaling back; zero and negative values are returned unchanged. For example, 2.346 with akr1
	''' = 2 becomes 234.6, then 235, then 2.35.
	''' </summary>
	Private Sub strogilS(ByRef bs As Double, ByRef akr1 As Double)
		On Error GoTo L0
		Dim nx As Double
		If bs > 0 Then
			If akr1 <> 0 Then
				nx = 10 ^ akr1
				bs = bs * nx
				strogS(bs)
				bs = bs / nx
			Else
				strogS(bs)
			End If
		End If
		Exit Sub
L0:
		ShowErrorMessage(Err.Description, "Sub strogilS", "cMath.vb")
		Resume Next
	End Sub

	Private Sub strogS(ByRef k As Double)
		On Error GoTo L0
		Dim ostak As Short
		If k > 0 Then
			' CInt rounds half to even, so an exact fraction of .5 gives 0 and is dropped, while
			' fractions above .5 give 1 and round up.
			ostak = CInt(k - Int(k))
			k = Int(k) + ostak
		End If
		Exit Sub
L0:
		ShowErrorMessage(Err.Description, "Sub strogS", "cMath.vb")
		Resume Next
	End Sub

	Private Sub Strog(ByRef k As Double)
		On Error GoTo L0
		Dim ostak As Short, znak As Double
		' Rounding is done on the magnitude and the sign is restored afterwards, so negative
		' values round symmetrically with positive ones; for 0, Math.Sign returns 0 and k stays 0.
		znak = Math.Sign(k)
		k = k * znak
		ostak = CInt(k - Int(k))
		k = Int(k) + ostak
		k = k * znak
		Exit Sub
L0:
		ShowErrorMessage(Err.Description, "Sub Strog", "cMath.vb")
		Resume Next
	End Sub

	''' <summary>
	''' Signed version of strogilS: -1.26 with akrv1 = 1 gives a magnitude of 1.26, scaled to 12.6,
	''' rounded to 13, then 1.3, and finally -1.3.
	''' </summary>
	Private Sub Strogil(ByRef bs As Double, ByRef akrv1 As Double)
		On Error GoTo L0
		Dim nx As Double, bs1 As Double, znak As Double
		znak = Math.Sign(bs)
		bs = bs * znak
		If akrv1 <> 0 Then
			nx = 10 ^ akrv1
			bs1 = bs * nx
			Strog(bs1)
			bs = bs1 / nx
		Else
			Strog(bs)
		End If
		bs = bs * znak
		Exit Sub
L0:
		ShowErrorMessage(Err.Description, "Sub Strogil", "cMath.vb")
		Resume Next
	End Sub

	''' <summary>
	''' Rounds a positive bs up to akrv1 decimal places. For example, 2.01 with akrv1 = 1 becomes
	''' 20.1, then 21, then 2.1; values that are not positive are left as they are.
	''' </summary>
	Private Sub StrogilUp(ByRef bs As Double, ByRef akrv1 As Double)
		On Error GoTo L0
		Dim nx As Double
		If bs > 0 Then
			If akrv1 <> 0 Then
				nx = 10 ^ akrv1
				bs = bs * nx
				StrogUp(bs)
				bs = bs / nx
			Else
				StrogUp(bs)
			End If
		End If
		Exit Sub
L0:
		ShowErrorMessage(Err.Description, "Sub StrogilUp", "cMath.vb")
		Resume Next
	End Sub

	Private Sub StrogUp(ByRef k As Double)
		On Error GoTo L0
		If k > 0 Then
			If k > Int(k) Then k = Int(k) + 1
		End If
		Exit Sub
L0:
		ShowErrorMessage(Err.Description, "Sub StrogUp", "cMath.vb")
		Resume Next
	End Sub

	''' <summary>
	''' Produces a*x + b*y + c = 0 for the line through both points, with a = y1-y2, b = x2-x1 and c
	''' = -x1*a - y1*b. For (0,0) and (2,2) this gives -2x + 2y = 0. Two identical points give a = b
	''' = c = 0.
	''' </summary>
	Private Sub LineABC(ByVal x1 As Double, ByVal y1 As Double, ByVal x2 As Double, ByVal y2 As Double, ByRef a As Double, ByRef b As Double, ByRef c As Double)
		On Error GoTo L0
		Dim u As Double, v As Double, w As Double, k As Double
		u = x1 : v = y1 : w = x2 : k = y2
		a = v - k : b = w - u
		c = -u * a - v * b
		Exit Sub
L0:
		ShowErrorMessage(Err.Description, "Sub LineABC", "cMath.vb")
		Resume Next
	End Sub

	''' <summary>
	''' Ans codes: -1 means the lines coincide or the second segment is a single point, 0 means
	''' parallel, 3 means the crossing lies within both segments' bounding boxes (5 if it exactly
	''' equals an endpoint), 1 means the first box only, 2 means the second box only, and 4 means
	''' neither. Box tests allow a tolerance of 0.01.
	''' </summary>
	Public Sub InterSectLinesX(ByRef x1 As Double, ByRef y1 As Double,
					  ByRef x2 As Double, ByRef y2 As Double,
					  ByRef x3 As Double, ByRef y3 As Double,
					  ByRef x4 As Double, ByRef y4 As Double,
					  ByRef xin As Double, ByRef yin As Double,
					  ByRef Ans As Short)
		On Error GoTo L0
		Dim af As Double, bf As Double, cf As Double, a As Double
		Dim bt As Double, ct As Double, Xf As Double, yf As Double, Znf As Double
		Dim onLine1 As Short, onLine2 As Short
		Call LineABC(x1, y1, x2, y2, af, bf, cf)
		Call LineABC(x3, y3, x4, y4, a, bt, ct)
		If (Math.Abs(af - a) < 0.01) And (Math.Abs(bf - bt) < 0.01) And (Math.Abs(cf - ct) < 0.01) Then
			Ans = -1 : Exit Sub
		End If
		' a = 0 and bt = 0 can only happen when (x3,y3) equals (x4,y4).
		If a = 0 And bt = 0 Then
			Ans = -1 : Exit Sub
		End If
		' The proportional-coefficient test for identical lines picks ratios whose denominators
		' are non-zero: a, then bt, then ct.
		If a = 0 Then
			If af = 0 And Math.Abs(bf / bt - cf / ct) < 0.0001 Then
				Ans = -1 : Exit Sub
			End If
		Else
			If bt = 0 Then
				If bf = 0 And Math.Abs(af / a - cf / ct) < 0.0001 Then
					Ans = -1 : Exit Sub
				End If
			Else
				If ct = 0 Then
					If cf = 0 And Math.Abs(af / a - bf / bt) < 0.0001 Then
						Ans = -1 : Exit Sub
					End If
				Else
					If Math.Abs(af / a - bf / bt) < 0.0001 And Math.Abs(af / a - cf / ct) < 0.0001 Then
						Ans = -1 : Exit Sub
					End If
				End If
			End If
		End If
		onLine1 = 0 : onLine2 = 0 : Ans = 0
		xin = 0 : yin = 0
		Znf = af * bt - a * bf
		' When the determinant is near zero the lines are treated as parallel, and the routine
		' returns Ans = 0 with xin and yin left at 0.
		If Math.Abs(Znf) < 0.01 Then Ans = 0 : Exit Sub
		' Cramer's rule. For (0,0)-(2,2) against (0,2)-(2,0) the coefficients are (-2,2,0) and
		' (2,2,-4), so Znf = -8, which gives xin = 1 and yin = 1; the point lies inside both
		' boxes, so Ans = 3.
		xin = -(cf * bt - ct * bf) / Znf
		yin = -(af * ct - a * cf) / Znf
		' The scratch variables are reused for the first segment's box: after the swaps below, Xf
		' and yf hold the minimum and maximum x, and Znf and a hold the minimum and maximum y.
		Xf = x1 : yf = x2 : Znf = y1 : a = y2
		If Znf >= a Then a = y1 : Znf = y2
		If Xf >= yf Then yf = x1 : Xf = x2
		If (xin >= Xf And xin <= yf) Or Math.Abs(xin - Xf) <= 0.01 Or Math.Abs(xin - yf) <= 0.01 Then
			If (yin >= Znf And yin <= a) Or Math.Abs(yin - Znf) <= 0.01 Or Math.Abs(yin - a) < 0.01 Then onLine1 = -1
		End If
		Xf = x3 : yf = x4 : Znf = y3 : a = y4
		If Znf >= a Then a = y3 : Znf = y4
		If Xf >= yf Then yf = x3 : Xf = x4
		If (xin >= Xf And xin <= yf) Or Math.Abs(xin - Xf) <= 0.01 Or Math.Abs(xin - yf) < 0.01 Then
			If (yin >= Znf And yin <= a) Or Math.Abs(yin - Znf) <= 0.01 Or Math.Abs(yin - a) < 0.01 Then onLine2 = -1
		End If
		If onLine1 * onLine2 <> 0 Then
			Ans = 3
			If xin = x1 And yin = y1 Or xin = x2 And yin = y2 Or xin = x3 And yin = y3 Or xin = x4 And yin = y4 Then
				Ans = 5
			End If
		ElseIf onLine1 <> 0 Then
			Ans = 1
		ElseIf onLine2 <> 0 Then
			Ans = 2
		Else
			Ans = 4
		End If
		Exit Sub
L0:
		ShowErrorMessage(Err.Description, "Sub InterSectLinesX", "cMath.vb")
		Resume Next
	End Sub

	''' <summary>
	''' Works only when aR equals bR, that is, for a circle centred at (x0,y0) with radius aR;
	''' otherwise tangDn stays 0. A point inside the circle also gives 0, and a point on the circle
	''' is returned itself with tangDn = 1. On input, NewX and NewY are a reference point, and of
	''' the two tangent points the one nearer to it is returned.
	''' </summary>
	Public Sub TangentFromPointToCircle(ByRef x As Double, ByRef y As Double,
							  ByRef x0 As Double, ByRef y0 As Double, ByRef aR As Double,
							  ByRef bR As Double, ByRef NewX As Double,
							  ByRef NewY As Double, ByRef tangDn As Short)
		On Error GoTo L0
		Dim am As Double, a As Double, th As Double, thb As Double, tht As Double, ln1 As Double
		Dim xa As Double, ya As Double, xb As Double, yb As Double, dist1 As Double, dist2 As Double
		Dim delta As Double, altcr As Double, xv1 As Double, xv2 As Double, yv1 As Double, yv2 As Double
		Dim axr As Double, ax2 As Double, ayr As Double, ay2 As Double, dist3 As Double, dist4 As Double
		tangDn = 0
		ln1 = aR - bR
		If FnZero(ln1) = 0 Then Exit Sub
		a = aR
		Call Distance(x, y, x0, y0, am)
		If am < a Then Exit Sub
		ln1 = am - a
		If FnZero(ln1) = 1 Then
			NewX = x : NewY = y : tangDn = 1
			Exit Sub
		End If
		altcr = 0
		ln1 = x - x0
		' When x equals x0, the divisions by th below would be by zero, so x and y are exchanged
		' in both the point and the centre. The results are exchanged back, and because the
		' parameters are ByRef the caller's values are restored at the end.
		If FnZero(ln1) = 1 Then altcr = 1
		If altcr = 1 Then
			Swap(x, y) : Swap(x0, y0)
		End If
		xa = x0 : ya = y0
		xv1 = a : xb = x : yb = y
		yv1 = yb - ya : th = xb - xa : thb = xb * xa : tht = yb * ya
		delta = (yv1 / th) ^ 2 + 1
		' A tangent point T lies on the polar line (T-C)·(P-C) = a², that is, Tx*th + Ty*yv1 =
		' dist1. Substituting Tx from this line into the circle equation gives a quadratic in Ty
		' with coefficients delta, xv2 and dist2.
		dist1 = (xv1 ^ 2 + thb - xa ^ 2 + tht - ya ^ 2)
		xv2 = -2 * yv1 * dist1 / (th ^ 2)
		xv2 = xv2 + (2 * xa * yv1 / th) - 2 * (ya)
		dist2 = (dist1 / th) ^ 2 + xa ^ 2 + ya ^ 2 - (xv1 ^ 2)
		dist2 = dist2 - 2 * xa * (xv1 ^ 2 + thb - xa ^ 2 + tht - ya ^ 2) / th
		Call SolveSystem2(delta, xv2, dist2, ayr, axr, tangDn)
		If tangDn = 1 Then
			' ayr and axr are used as the two y values, and each one is turned into an x through
			' the polar line.
			ax2 = (xv1 ^ 2 + thb - xa ^ 2 - ayr * yv1 + tht - ya ^ 2) / th
			ay2 = (xv1 ^ 2 + thb - xa ^ 2 - axr * yv1 + tht - ya ^ 2) / th
			If altcr = 1 Then
				Swap(ax2, ayr)
				Swap(ay2, axr)
			End If
			xa = ax2 : ya = ayr : xb = ay2 : yb = axr
			Call Distance(NewX, NewY, xa, ya, dist3)
			Call Distance(NewX, NewY, xb, yb, dist4)
			NewX = xa : NewY = ya
			If dist4 < dist3 Then NewX = xb : NewY = yb
		End If
		If altcr = 1 Then
			Swap(x, y) : Swap(x0, y0)
		End If
		Exit Sub
L0:
		ShowErrorMessage(Err.Description, "Sub TangentFromPointToCircle", "cMath.vb")
		Resume Next
	End Sub

	''' <summary>
	''' Same calculation as TangentFromPointToCircle, except that the tangent point is chosen by
	''' distance to (xNear,yNear), so NewX and NewY are used only as outputs.
	''' </summary>
	Public Sub TangentFromPointToCircleAndNearToPoint(ByRef x As Double, ByRef y As Double,
						  ByRef x0 As Double, ByRef y0 As Double, ByRef aR As Double,
						  ByRef bR As Double, ByRef xNear As Double, ByRef yNear As Double,
						  ByRef NewX As Double, ByRef NewY As Double, ByRef tangDn As Short)
		On Error GoTo L0
		Dim am As Double, a As Double, th As Double, thb As Double, tht As Double, ln1 As Double
		Dim xa As Double, ya As Double, xb As Double, yb As Double, dist1 As Double, dist2 As Double
		Dim delta As Double, altcr As Double, xv1 As Double, xv2 As Double, yv1 As Double, yv2 As Double
		Dim axr As Double, ax2 As Double, ayr As Double, ay2 As Double, dist3 As Double, dist4 As Double
		tangDn = 0
		ln1 = aR - bR
		If FnZero(ln1) = 0 Then Exit Sub
		a = aR
		Call Distance(x, y, x0, y0, am)
		If am < a Then Exit Sub
		ln1 = am - a
		If FnZero(ln1) = 1 Then
			NewX = x : NewY = y : tangDn = 1
			Exit Sub
		End If
		altcr = 0
		ln1 = x - x0
		If FnZero(ln1) = 1 Then altcr = 1
		If altcr = 1 Then
			Swap(x, y) : Swap(x0, y0)
		End If
		xa = x0 : ya = y0
		xv1 = a : xb = x : yb = y
		yv1 = yb - ya : th = xb - xa : thb = xb * xa : tht = yb * ya
		delta = (yv1 / th) ^ 2 + 1
		dist1 = (xv1 ^ 2 + thb - xa ^ 2 + tht - ya ^ 2)
		xv2 = -2 * yv1 * dist1 / (th ^ 2)
		xv2 = xv2 + (2 * xa * yv1 / th) - 2 * (ya)
		dist2 = (dist1 / th) ^ 2 + xa ^ 2 + ya ^ 2 - (xv1 ^ 2)
		dist2 = dist2 - 2 * xa * (xv1 ^ 2 + thb - xa ^ 2 + tht - ya ^ 2) / th
		Call SolveSystem2(delta, xv2, dist2, ayr, axr, tangDn)
		If tangDn = 1 Then
			ax2 = (xv1 ^ 2 + thb - xa ^ 2 - ayr * yv1 + tht - ya ^ 2) / th
			ay2 = (xv1 ^ 2 + thb - xa ^ 2 - axr * yv1 + tht - ya ^ 2) / th
			If altcr = 1 Then
				Swap(ax2, ayr)
				Swap(ay2, axr)
			End If
			xa = ax2 : ya = ayr : xb = ay2 : yb = axr
			Call Distance(xNear, yNear, xa, ya, dist3)
			Call Distance(xNear, yNear, xb, yb, dist4)
			NewX = xa : NewY = ya
			If dist4 < dist3 Then NewX = xb : NewY = yb
		End If
		If altcr = 1 Then
			Swap(x, y) : Swap(x0, y0)
		End If
		Exit Sub
L0:
		ShowErrorMessage(Err.Description, "Sub TangentFromPointToCircleAndNearToPoint", "cMath.vb")
		Resume Next
	End Sub

	''' <summary>
	''' Works only when aR equals bR, and exits when NewX,NewY coincides with the centre. Of the
	''' four quadrant points (left, right, below and above the centre at distance aR) it returns the
	''' one nearest NewX,NewY. For centre (0,0), aR = 2 and point (1,3), the result is (0,2).
	''' </summary>
	Public Sub QuadrantFromPointToEllipse(ByRef x As Double, ByRef y As Double,
							  ByRef x0 As Double, ByRef y0 As Double, ByRef aR As Double,
							  ByRef bR As Double, ByRef NewX As Double,
							  ByRef NewY As Double, ByRef QuadDn As Short)
		On Error GoTo L0
		Dim a As Double, p As Double, i As Short, m As Short
		Dim xat() As Double, yat() As Double, lat() As Double
		QuadDn = 0
		a = aR - bR
		If FnZero(a) = 0 Or FnSamePoint(NewX, NewY, x0, y0) = 1 Then Exit Sub
		a = aR
		ReDim xat(4), yat(4), lat(4)
		xat(1) = x0 - a : yat(1) = y0
		xat(2) = x0 + a : yat(2) = y0
		xat(3) = x0 : yat(3) = y0 - a
		xat(4) = x0 : yat(4) = y0 + a
		For i = 1 To 4
			Call Distance(NewX, NewY, xat(i), yat(i), lat(i))
		Next
		m = 0 : p = lat(1)
		For i = 1 To 4
			' Because the comparison is <=, a tie goes to the later quadrant point.
			If lat(i) <= p Then m = i : p = lat(i)
		Next
		If m <> 0 Then
			QuadDn = 1
			NewX = xat(m) : NewY = yat(m)
		End If
		Erase xat, yat, lat
		Exit Sub
L0:
		ShowErrorMessage(Err.Description, "Sub QuadrantFromPointToEllipse", "cMath.vb")
		Resume Next
	End Sub

	Public Function CircleFromThreePoints(ByRef x1 As Double, ByRef y1 As Double,
				  ByRef x2 As Double, ByRef y2 As Double,
				  ByRef x3 As Double, ByRef y3 As Double,
				  ByRef Xc As Double, ByRef Yc As Double,
				  ByRef R As Double) As Boolean
		On Error GoTo L1
		CircleFromThreePoints = False
		If FnSamePoint(x1, y1, x2, y2) = 1 Or FnSamePoint(x1, y1, x3, y3) = 1 Or FnSamePoint(x3, y3, x2, y2) = 1 Then
			Exit Function
		End If
		Dim tg As Double, k As Short
		Dim bi As Double, ci As Double, x As Double, z As Double
		Dim it As Double, tq As Double, qz As Double
		tg = x1 - x2
		' Three points sharing one x or one y are collinear, so no circle is returned.
		If FnZero(tg) = 1 And FnZero(x1 - x3) = 1 Or FnZero(y1 - y2) = 1 And FnZero(y1 - y3) = 1 Then Exit Function
		tg = x1 - x2 : k = 0
		' When x1 equals x2 the final divisor 2*(bi-x) would be zero, so point 1 is exchanged with
		' point 3 and the points are restored at L0; by this stage x3 is known to differ.
		If FnZero(tg) = 1 Then k = 1
		If k = 1 Then
			Swap(x1, x3) : Swap(y1, y3)
		End If
		ci = y1 : it = x3 : tq = y3
		bi = x1 : x = x2 : z = y2
		' Subtracting the circle equations pairwise gives two linear equations, and eliminating Xc
		' yields Yc = qz; a zero tg means the points are collinear, and the function returns
		' False. For (0,0), (2,0) and (0,2): qz = 8/8 = 1 and Xc = -4/-4 = 1, so the centre is
		' (1,1) and R = √2.
		qz = (bi ^ 2 - x ^ 2 + ci ^ 2 - z ^ 2) * (it - x)
		qz = qz - (it ^ 2 - x ^ 2 + tq ^ 2 - z ^ 2) * (bi - x)
		tg = 2 * ((ci - z) * (it - x) - (tq - z) * (bi - x))
		If tg <> 0 Then qz = qz / tg Else GoTo L0
		tq = (bi ^ 2 - x ^ 2 + ci ^ 2 - z ^ 2 - 2 * qz * (ci - z))
		tg = 2 * (bi - x)
		If tg <> 0 Then tq = tq / tg Else GoTo L0
		Xc = tq : Yc = qz
		Call Distance(x1, y1, Xc, Yc, R)
		If R <> 0 Then CircleFromThreePoints = True
L0:
		If k = 1 Then
			Swap(x1, x3) : Swap(y1, y3)
		End If
		Exit Function
L1:
		ShowErrorMessage(Err.Description, "Function CircleFromThreePoints", "cMath.vb")
		Resume Next
	End Function

	Public Function PointsAtSameSide(ByRef xtest1 As Double, ByRef ytest1 As Double,
				  ByRef xtest2 As Double, ByRef ytest2 As Double,
				  ByRef x1 As Double, ByRef y1 As Double,
				  ByRef x2 As Double, ByRef y2 As Double) As Boolean
		On Error GoTo L0
		' Returns True when GetSign gives the same value for both test points against the line
		' through (x1,y1) and (x2,y2).
		If GetSign(xtest1, ytest1, x1, y1, x2, y2) = GetSign(xtest2, ytest2, x1, y1, x2, y2) Then
			Return True
		Else
			Return False
		End If
		Exit Function
L0:
		ShowErrorMessage(Err.Description, "Function PointsAtSameSide", "cMath.vb")
		Resume Next
	End Function

	''' <summary>
	''' Returns the foot of the perpendicular from (x0,y0) onto the infinite line through the two
	''' points. Coincident points, vertical lines and horizontal lines are handled directly. For
	''' example, the line (0,0)-(2,2) with the point (2,0) gives c1 = 1, d1 = 1 and c2 = 2, so xp =
	''' 1 and yp = 1.
	''' </summary>
	Public Sub VertFromPointToLine(ByRef x0 As Double, ByRef y0 As Double,
								   ByRef x1 As Double, ByRef y1 As Double,
								   ByRef x2 As Double, ByRef y2 As Double,
								   ByRef xp As Double, ByRef yp As Double)
		On Error GoTo L0
		Dim x As Double, y As Double, x11 As Double, y11 As Double, x22 As Double, y22 As Double
		Dim a As Double, c As Double, aa As Double, bb As Double
		Dim d1 As Double, a1 As Double, b1 As Double, c1 As Double, c2 As Double, c3 As Double
		If x1 = x2 And y1 = y2 Then
			xp = x1 : yp = y1
			Exit Sub
		End If
		If FnZero(x1 - x2) = 1 Then
			xp = x1 : yp = y0
			Exit Sub
		End If
		If FnZero(y1 - y2) = 1 Then
			xp = x0 : yp = y1
			Exit Sub
		End If
		x = x0 : y = y0 : x11 = x1 : y11 = y1 : x22 = x2 : y22 = y2
		a = y22 * x11 - y11 * x22
		aa = y11 - y22
		bb = x11 - x22
		c1 = aa / bb
		a1 = a / bb
		b1 = a / aa
		d1 = bb / aa
		c2 = b1 + c1 * y + x
		c = -c2 / (d1 ^ 2 + 1) + c1 * y + x
		c3 = c2 / (d1 + c1)
		xp = c : yp = c3
		Exit Sub
L0:
		ShowErrorMessage(Err.Description, "Sub VertFromPointToLine", "cMath.vb")
		Resume Next
	End Sub

	Public Sub LineCenter(ByRef x1m As Double, ByRef y1m As Double,
						  ByRef x2m As Double, ByRef y2m As Double,
						  ByRef xb As Double, ByRef yb As Double)
		On Error GoTo L0
		Dim x As Double, y As Double, x2 As Double, y2 As Double
		If x1m = x2m And y1m = y2m Then
			xb = x1m : yb = y1m
			Exit Sub
		End If
		' Local copies are passed to SwapSingle so that the caller's points are never changed; the
		' midpoint does not depend on the order of the two points.
		x = x1m : y = y1m : x2 = x2m : y2 = y2m
		Call SwapSingle(x, y, x2, y2)
		xb = x + (x2 - x) / 2
		yb = y + (y2 - y) / 2
		Exit Sub
L0:
		ShowErrorMessage(Err.Description, "Sub LineCenter", "cMath.vb")
		Resume Next
	End Sub

	''' <summary>
	''' Public access to LineABC; with ByVal inputs the caller's coordinates cannot change.
	''' </summary>
	Public Sub LineEquation(ByVal x1 As Double, ByVal y1 As Double,
							ByVal x2 As Double, ByVal y2 As Double,
							ByRef a As Double, ByRef b As Double, ByRef c As Double)
		On Error GoTo L0
		Dim af As Double, bf As Double, cf As Double
		Call LineABC(x1, y1, x2, y2, af, bf, cf)
		a = af : b = bf : c = cf
		Exit Sub
L0:
		ShowErrorMessage(Err.Description, "Sub LineEquation", "cMath.vb")
		Resume Next
	End Sub

	Public Function InterSectLines(ByVal xa1 As Double, ByVal ya1 As Double,
				   ByVal xa2 As Double, ByVal ya2 As Double,
				   ByVal xb1 As Double, ByVal yb1 As Double,
				   ByVal xb2 As Double, ByVal yb2 As Double,
				   ByRef xn As Double, ByRef yn As Double,
				   ByRef dne As Short) As Boolean
		On Error GoTo L0
		Dim online As Double
		' dne = 0 from InterSection returns False. Otherwise the same online variable collects the
		' results of both CheckPointOnLine calls, and dne is set to 2 only when the total reaches
		' 2.
		Call InterSection(xa1, ya1, xa2, ya2, xb1, yb1, xb2, yb2, xn, yn, dne)
		If dne = 0 Then Return False
		online = 0
		Call CheckPointOnLine(xa1, ya1, xa2, ya2, xn, yn, online)
		Call CheckPointOnLine(xb1, yb1, xb2, yb2, xn, yn, online)
		If online = 2 Then dne = 2
		Return True
L0:
		ShowErrorMessage(Err.Description, "Function InterSectLines", "cMath.vb")
		Resume Next
	End Function

	''' <summary>
	''' dne is 0 when either segment is a single point or the lines are parallel, 2 when the
	''' segments share an endpoint (which is then returned), and 1 otherwise, with the crossing of
	''' the infinite lines returned.
	''' </summary>
	Private Sub InterSection(ByRef xa1 As Double, ByRef ya1 As Double,
							 ByRef xa2 As Double, ByRef ya2 As Double,
							 ByRef xb1 As Double, ByRef yb1 As Double,
							 ByRef xb2 As Double, ByRef yb2 As Double,
							 ByRef xn As Double, ByRef yn As Double,
							 ByRef dne As Short)
		On Error GoTo L0
		Dim ak As Double, bk As Double, ck As Double
		Dim ba As Double, bb As Double, cb As Double, zn As Double
		Dim xt As Double, yt As Double, x1 As Double, x2 As Double, y1 As Double, y2 As Double
		Dim x3 As Double, x4 As Double, y3 As Double, y4 As Double, m As Double
		dne = 0
		Call LineEquation(xa1, ya1, xa2, ya2, ak, bk, ck)
		If Math.Abs(ak) + Math.Abs(bk) = 0 Then Exit Sub
		Call LineEquation(xb1, yb1, xb2, yb2, ba, bb, cb)
		If Math.Abs(ba) + Math.Abs(bb) = 0 Then Exit Sub
		zn = ak * bb - bk * ba
		If FnZeroS(zn) = 1 Then Exit Sub
		If FnZeroS(xa1 - xb1) = 1 And FnZeroS(ya1 - yb1) = 1 Or FnZeroS(xa1 - xb2) = 1 And FnZeroS(ya1 - yb2) = 1 Then
			xn = xa1 : yn = ya1 : dne = 2
			Exit Sub
		End If
		If FnZeroS(xa2 - xb1) = 1 And FnZeroS(ya2 - yb1) = 1 Or FnZeroS(xa2 - xb2) = 1 And FnZeroS(ya2 - yb2) = 1 Then
			xn = xa2 : yn = ya2 : dne = 2
			Exit Sub
		End If
		zn = xa1 - xa2
		' A vertical first segment combined with a horizontal second segment is answered directly
		' with (xa1, yb1), avoiding the general solution; the next block handles the reverse case.
		If FnZeroS(zn) = 1 Then
			zn = yb1 - yb2
			If FnZeroS(zn) = 1 Then
				xn = xa1 : yn = yb1 : dne = 1
				Exit Sub
			End If
		End If
		zn = xb1 - xb2
		If FnZeroS(zn) = 1 Then
			zn = ya1 - ya2
			If FnZeroS(zn) = 1 Then
				xn = xb1 : yn = ya1 : dne = 1
				Exit Sub
			End If
		End If
		' Solves ak*x + bk*y = -ck and ba*x + bb*y = -cb by Cramer's rule. For (0,0)-(2,2) and
		' (0,2)-(2,0) this gives m = -8 and the point (1,1).
		x1 = ak : x2 = ba : y1 = bk : y2 = bb : x3 = -ck : x4 = -cb
		m = x1 * y2 - y1 * x2
		If m = 0 Then Exit Sub
		xt = (y2 * x3 - y1 * x4) / m
		yt = (x1 * x4 - x2 * x3) / m
		xn = xt : yn = yt : dne = 1
		Exit Sub
L0:
		ShowErrorMessage(Err.Description, "Sub InterSection", "cMath.vb")
		Resume Next
	End Sub

	Public Function ExtendLineToLine(ByRef x1 As Double, ByRef y1 As Double,
						  ByRef x2 As Double, ByRef y2 As Double, ByRef ix1 As Double, ByRef iy1 As Double, ByRef ix2 As Double, ByRef iy2 As Double) As Boolean
		On Error GoTo L0
		Dim x As Double, y As Double, ix As Double, iy As Double, ds As Short
		Dim afp As Double, bfp As Double
		afp = 0
		bfp = 0
		' When the infinite lines meet, the first segment is passed to ExtendLineToPoint together
		' with the crossing point, and the function returns True.
		If InterSectLines(x1, y1, x2, y2, ix1, iy1, ix2, iy2, ix, iy, ds) Then
			ExtendLineToPoint(x1, y1, x2, y2, ix, iy)
			Return True
		Else
			Return False
		End If
		Exit Function
L0:
		ShowErrorMessage(Err.Description, "Function ExtendLineToLine", "cMath.vb")
		Resume Next
	End Function

	Public Function ExtendLines(ByRef x1 As Double, ByRef y1 As Double,
						  ByRef x2 As Double, ByRef y2 As Double, ByRef ix1 As Double, ByRef iy1 As Double, ByRef ix2 As Double, ByRef iy2 As Double) As Boolean
		On Error GoTo L0
		Dim x As Double, y As Double, ix As Double, iy As Double
		Dim afp As Double, bfp As Double
		Dim ds As Short
		afp = 0
		bfp = 0
		Call InterSection(x1, y1, x2, y2, ix1, iy1, ix2, iy2, ix, iy, ds)
		' Only a computed crossing (ds = 1) continues; parallel or degenerate lines and a shared
		' endpoint return False.
		If ds <> 1 Then Exit Function
		x = ix : y = iy
		' The extension is made only when CheckPointOnLine reports something other than 1 for the
		' first segment and exactly 1 for the second.
		Call CheckPointOnLine(x1, y1, x2, y2, x, y, afp)
		If afp = 1 Then Exit Function
		x = ix : y = iy
		Call CheckPointOnLine(ix1, iy1, ix2, iy2, x, y, bfp)
		If bfp <> 1 Then Exit Function
		ExtendLineToPoint(x1, y1, x2, y2, ix, iy)
		Return True
		Exit Function
L0:
		ShowErrorMessage(Err.Description, "Function ExtendLines", "cMath.vb")
		Resume Next
	End Function

End Class
End Namespace
