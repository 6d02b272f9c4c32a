' Provides degree-based trigonometry, point-on-line and point-on-arc tests, fillet and trim of
' line pairs by moving segment endpoints, and homogeneous 2D and 3D transformation matrices. The
' matrices are 1-based arrays used with row vectors: a point [x, y, 1] is multiplied on the left,
' so translation sits in the last row and the leftmost factor of a product is applied first.
' MATmul writes each product into the shared Reslt array, and MATputRes copies it into a target
' and erases it, so every MATmul must be followed by MATputRes before the next one. Every routine
' traps errors by showing a message and resuming at the next statement, so a failure leaves
' outputs partly computed instead of raising.
Imports EdgeGrinding.avGuiUti
Imports EdgeGrinding.ModGeneral
Imports EdgeGrinding.solsaFen.cTime

Imports devDept.Eyeshot
Imports devDept.Geometry
Imports devDept.Eyeshot.Entities

Namespace solsaFen
Partial Public Class cCyrazoMath

    ' *****************************************************************************
    '                           Vars for geometries processing 
    ''' <summary>
    ''' Slightly shorter than Math.PI, so results such as FnCos(90) come out near zero rather than
    ''' exactly zero.
    ''' </summary>
    Private Const pi As Double = 3.14159265358979

    ' *****************************************************************************
    '						Functions 2008
    ' *****************************************************************************
    ' *****************************************************************************

    ' *****************************************************************************
    'returns true & result in x1,y1,x2,y2 if 2 lines can be filleted correctly
    'etx1,ety1 or  etx2,ety2 are extention points (non null) of the lines not in trim mode
    Public Function FilletLines(ByRef x11 As Double, ByRef y11 As Double, ByRef x12 As Double, ByRef y12 As Double, ByRef etx1 As Double, ByRef ety1 As Double, _
                                ByRef x21 As Double, ByRef y21 As Double, ByRef x22 As Double, ByRef y22 As Double, ByRef etx2 As Double, ByRef ety2 As Double) As Boolean
' Moves one endpoint of each line onto their crossing point so the two segments meet there. A line
' whose segment does not contain the crossing is extended with its nearer endpoint. A line whose
' segment already contains it is trimmed, and etx/ety pick which part is kept. Returns False and
' leaves the lines unchanged when InterSection reports res = 0 or any value other than 1.
Dim x0 As Double, y0 As Double
Dim res As Short
Dim d1 As Double, d2 As Double
On Error GoTo LINVALID
	InterSection(x11, y11, x12, y12, x21, y21, x22, y22, _
				 x0, y0, res)
	If res = 0 Then    'parallele alles
		FilletLines = False
	ElseIf res = 1 Then					'non parallele
			d1 = 0.0d
			d2 = 0.0d
			Dim om As Double = 1.0d
			' x0 and y0 are passed in parentheses so VB hands over copies; CheckPointOnLine may
			' snap its point to an endpoint, and that snap must not alter the crossing used for
			' the second line.
			CheckPointOnLine(x11, y11, x12, y12, (x0), (y0), d1)
			CheckPointOnLine(x21, y21, x22, y22, (x0), (y0), d2)
			'correct points
			If d1 = 0.0d Then
				' d1 is still 0 when CheckPointOnLine did not count the crossing as lying on
				' segment 1, so the segment must grow to reach it.
				ExtendLineToPoint(x11, y11, x12, y12, x0, y0)
			Else
			om = 0.0d
			' With mth = 0, TrimLineToPoint keeps the part of the line that lies on the side of
			' the extension point.
			TrimLineToPoint(om, etx1, ety1, x11, y11, x12, y12, x0, y0)
			End If
			If d2 = 0.0d Then
				ExtendLineToPoint(x21, y21, x22, y22, x0, y0)
			Else
			om = 0.0d
			TrimLineToPoint(om, etx2, ety2, x21, y21, x22, y22, x0, y0)
			End If
			FilletLines = True
		Else
			FilletLines = False
	End If
EXITSUB:
Exit Function
LINVALID:
    ShowErrorMessage(Err.Description, "Function FilletLines", "cMath.vb")
    Resume Next
End Function

' *****************************************************************************
'will put the x0,y0 = x2,y2. (angle & dist between 2pts)
Public Sub OffsetLinePoint(ByRef x1 As Double, ByRef y1 As Double, ByRef x2 As Double, ByRef y2 As Double, ByRef OffsetD As Double, _
                           ByRef x1dist As Double, ByRef y1dist As Double, ByRef x1d As Double, ByRef y1d As Double)
' Builds an offset vector of length-based components for the line x1,y1-x2,y2 that points toward
' the side where x1dist,y1dist lies. ParallelFromDistance supplies non-negative component sizes.
' The signs come from comparing the reference point with x0,y0, the point filled by
' VertFromPointToLine.
Dim x0 As Double, y0 As Double
Dim xOffs As Double, yOffs As Double
On Error GoTo LINVALID
	ParallelFromDistance(x1, y1, x2, y2, OffsetD, xOffs, yOffs)
	VertFromPointToLine(x1dist, y1dist, x1, y1, x2, y2, x0, y0)
	x1d = x1dist - x0
	y1d = y1dist - y0
	' Sign returns 0 when the reference point lies on the line in that axis, so that component of
	' the offset becomes 0.
	x1d = System.Math.Sign(x1d) * xOffs
    y1d = System.Math.Sign(y1d) * yOffs
EXITSUB:
Exit Sub
LINVALID:
    ShowErrorMessage(Err.Description, "Sub OffsetLinePoint", "cMath.vb")
    Resume Next
End Sub

'trim the trim line using an extend line, return pts px1,py1
'returns true if lines are not parralel
Public Function TrimLines(ByRef wx1 As Double, ByRef wy1 As Double, ByRef wx2 As Double, ByRef wy2 As Double, ByRef x1 As Double, ByRef y1 As Double, _
                                  ByRef x2 As Double, ByRef y2 As Double, ByRef px1 As Double, ByRef py1 As Double) As Boolean
' Cuts line x1,y1-x2,y2 at its crossing with line wx1..wy2. TrimLineToPoint only reads px1,py1, as
' its reference point, and writes the result into x1..y2. The function returns True only when
' InterSectLines reports res = 2 and the crossing does not coincide with an endpoint of the line
' being cut.
Dim px As Double, py As Double
Dim res As Short
On Error GoTo LINVALID
	InterSectLines(wx1, wy1, wx2, wy2, x1, y1, x2, y2, px, py, res)
	If res = 2 Then
	'make num and check if finite
		Dim num As Double = CDbl(x1 - px)
		' FnZero is compared with 1 to detect a zero difference; d2 and d4 are each true only when
		' both coordinates match, i.e. the crossing equals x1,y1 or x2,y2.
		Dim d1 As Boolean = (FnZero(num) = 1.0d)
		num = y1 - py
		Dim d2 As Boolean = d1 And (FnZero(num) = 1.0d)
		num = x2 - px
		Dim d3 As Boolean = (FnZero(num) = 1.0d)
		num = y2 - py
		Dim d4 As Boolean = d3 And (FnZero(num) = 1.0d)
		If d2 Or d4 Then    'infinite solution
			TrimLines = False
			Exit Function
		End If

		Dim om As Double = 1.0d
		' mth = 1 inverts the choice made in FilletLines: the endpoint replaced is the one on the
		' opposite side from the reference point.
		TrimLineToPoint(om, px1, py1, x1, y1, x2, y2, px, py)
        TrimLines = True
	Else
        TrimLines = False
	End If

Exit Function
LINVALID:
    ShowErrorMessage(Err.Description, "Function TrimLines", "cMath.vb")
    Resume Next

End Function
' *****************************************************************************
'check if x0,y0 are between x1,y1 x2,y2 return in xn,yn the nearest point to x2,y2
Private Sub ExtendLineToPoint(ByRef x1 As Double, ByRef y1 As Double, ByRef x2 As Double, ByRef y2 As Double, ByRef xn As Double, ByRef yn As Double)
' Replaces whichever endpoint is closer to xn,yn. Example: p1 (0,0), p2 (10,0), xn,yn (12,0) gives
' distances 12 and 2; since 2 is not greater than 12, p2 becomes (12,0) and the segment grows to
' (0,0)-(12,0). When both distances are equal, p2 is replaced.
Dim DX23 As Double, DXn3 As Double
On Error GoTo LINVALID
	Distance(x1, y1, xn, yn, DX23)
	Distance(x2, y2, xn, yn, DXn3)
	If DXn3 > DX23 Then 'x1,y1 near to xn,yn
		x1 = xn
		y1 = yn
	Else
		x2 = xn
		y2 = yn
	End If
Exit Sub
LINVALID:
    ShowErrorMessage(Err.Description, "Sub ExtendLineToPoint", "cMath.vb")
    Resume Next
End Sub
' *****************************************************************************
'x1,y1 x2,y2 are always the fixed point in troughline
'etx1,ety1 extend from x1,y1 / if not null
'xn,yn trimm line to this point
'if mth = 0.0 x2,y2 is the trimmm point
'if mth = 1.0 x1,y1 is the trimm point
Private Sub TrimLineToPoint(ByRef mth As Double, ByRef etx1 As Double, ByRef ety1 As Double, ByRef x1 As Double, ByRef y1 As Double, ByRef x2 As Double, ByRef y2 As Double, _
                            ByRef xn As Double, ByRef yn As Double)
' Both distances are measured from x1,y1, so the test asks whether the reference point etx1,ety1
' lies farther out than the cut point xn,yn. Example with mth = 0: p1 (0,0), p2 (10,0), cut (4,0),
' reference (8,0) gives 8 > 4, so p1 becomes (4,0) and (4,0)-(10,0) is kept. A reference at (2,0)
' gives 2 < 4, so p2 moves and (0,0)-(4,0) is kept.
Dim xp1 As Double, yp1 As Double
Dim xp2 As Double, yp2 As Double
Dim dx2n As Double, dxp1n As Double
Dim dxp2n As Double
On Error GoTo LINVALID
    Distance(x1, y1, xn, yn, dx2n)
	'direct distance  between extend line pt and trimm point
	Distance(x1, y1, etx1, ety1, dxp1n)
	If mth = 0.0d Then 'x1 fix point
		If dxp1n > dx2n Then         'extend point behind the fix point >> the trim point is the x2,y2 point
                x1 = xn
                y1 = yn
		Else		  'extend point before the trim point
            x2 = xn
            y2 = yn
		End If
	Else                                'x1 is the trimm point
		' With mth = 1 the same comparison replaces the opposite endpoint from the mth = 0 case.
		If dxp1n > dx2n Then   'and x1,y1 extend pt - the trim pt is in the extend line 
            x2 = xn
            y2 = yn
		Else                           'x1,y1 extend pt, equal or before
            x1 = xn
            y1 = yn
		End If
	End If
Exit Sub
LINVALID:
    ShowErrorMessage(Err.Description, "Sub TrimLineToPoint", "cMath.vb")
    Resume Next
End Sub
' *****************************************************************************

'check if x0,y0 is within arc defined by angles from x1,y1 to x2,y2 with center xc,yc arc always counterclockwise
Public Function CheckPointOnArc(ByVal xc As Double, ByVal yc As Double, ByVal x1 As Double, ByVal y1 As Double, ByVal x2 As Double, ByVal y2 As Double, ByVal x0 As Double, ByVal y0 As Double) As Boolean
' Returns True at once when the point matches either arc endpoint, using FnZeroS. Returns False
' when its distance from the center differs from the radius taken at x1,y1. Otherwise it compares
' the point's polar angle (0 to 360 degrees) against the counterclockwise span from the start
' angle to the end angle.
Dim theta1 As Double, theta2 As Double, theta3 As Double, tr1 As Double, tr2 As Double, r3 As Double, num As Double
On Error GoTo LINVALID
	'if point at ext or center = false end function
	num = CDbl(x1 - x0)
	Dim onX1 As Boolean = (FnZeroS(num) = 1.0d)
	num = CDbl(y1 - y0)
	If onX1 And (FnZeroS(num) = 1.0d) Then
		CheckPointOnArc = True
		Exit Function
	End If
	num = CDbl(x2 - x0)
	Dim onX2 As Boolean = (FnZeroS(num) = 1.0d)
	num = CDbl(y2 - y0)
	If onX2 And (FnZeroS(num) = 1.0d) Then
		CheckPointOnArc = True
		Exit Function
	End If
	Distance(x1, y1, xc, yc, tr1)
	Distance(x0, y0, xc, yc, tr2)
	num = CDbl(tr1 - tr2)
	If FnZero(num) = 0.0d Then
        CheckPointOnArc = False
		Exit Function
	End If
	 'normal circle
	LineInclination(x1, y1, xc, yc, theta1)
	LineInclination(x2, y2, xc, yc, theta2)
	LineInclination(x0, y0, xc, yc, theta3)
	' A start angle larger than the end angle means the arc crosses 0 degrees. Angles above the
	' start are shifted below zero, and the start is shifted too. Example: start 350, end 10,
	' point 355 becomes -5 and lies in (-10, 10), so True. A point at 180 is above 10 and not
	' above 350, so False.
	If theta1 > theta2 Then
		If theta3 > theta1 Then
			theta3 = -(360.0d - theta3)
		ElseIf theta3 > theta2 Then
        CheckPointOnArc = False
		Exit Function
		End If
		theta1 = -(360.0d - theta1)
		If (theta3 > theta1 And theta3 < theta2) Then
            CheckPointOnArc = True
			Exit Function
		End If
	Else
		' The non-wrapping span includes its bounds, while the wrapping span above uses strict
		' bounds; exact endpoints are already caught by the earlier checks.
		If (theta3 >= theta1 And theta3 <= theta2) Then
            CheckPointOnArc = True
			Exit Function
		End If
	End If
CheckPointOnArc = False
Exit Function
LINVALID:
    ShowErrorMessage(Err.Description, "Function CheckPointOnArc", "cMath.vb")
    Resume Next

End Function
'check if x0,y0 is on circle defined by xc,yc R
Public Sub CheckPointOnCircle(ByVal x1 As Double, ByVal y1 As Double, ByVal xc As Double, ByVal yc As Double, ByVal R As Double, ByRef ok As Double)
' Adds 1 to ok, rather than setting it, when the point's distance from xc,yc equals R within
' FnZeroS. The caller must reset ok beforehand. There is no error trap here.
Dim Ra As Double
Dim rvar As Double
	Ra = (x1 - xc) ^ 2 + (y1 - yc) ^ 2
    Ra = System.Math.Sqrt(Ra)
	rvar = Ra - R
	If FnZeroS(rvar) = 1.0d Then
		ok = ok + 1
	End If
End Sub

'check if x0,y0 is in line defined by x1,y1,x2,y2, if x0,y0 is on one of the vertexes replace outthem 
Public Sub CheckPointOnLine(ByRef x1 As Double, ByRef y1 As Double, ByRef x2 As Double, ByRef y2 As Double, ByRef x0 As Double, ByRef y0 As Double, ByRef ok As Double)
' Adds 1 to ok when the point lies on the segment, so callers must start ok at 0. When the point
' matches an endpoint, x0,y0 are overwritten with that endpoint's exact coordinates; callers that
' need the original point pass it in parentheses.
Dim num As Double
Dim x1r As Double, y1r As Double
Dim x2r As Double, y2r As Double
Dim s1 As Double, s2 As Double, s3 As Double
On Error GoTo LINVALID
	x1r = x1
	y1r = y1
	x2r = x2
	y2r = y2
	' SwapSingle works on the copies, so the caller's endpoints are never reordered by this test.
	SwapSingle(x1r, y1r, x2r, y2r)
	' The bounding-box shortcut is used only for axis-parallel segments (x1r = x2r or y1r = y2r);
	' a sloped segment falls through to the distance test below.
	If (x0 >= x1r And x0 <= x2r) And (y0 >= y1r And y0 <= y2r) And (x1r = x2r Or y1r = y2r) Then
		ok = ok + 1.0d
		Exit Sub
	End If
    num = CDbl(x1 - x0)
	Dim onX1 As Boolean = (FnZeroS(num) = 1.0d)
    num = CDbl(y1 - y0)
	If onX1 And (FnZeroS(num) = 1.0d) Then
		ok = ok + 1
		x0 = x1
		y0 = y1
		Exit Sub
	End If
	num = CDbl(x2 - x0)
	Dim onX2 As Boolean = (FnZeroS(num) = 1.0d)
    num = CDbl(y2 - y0)
	If onX2 And (FnZeroS(num) = 1.0d) Then
		ok = ok + 1
		x0 = x2
		y0 = y2
		Exit Sub
	End If
	' The point is on the segment when the two partial distances add up to the full length.
	' Example: (0,0)-(10,0) with point (4,0) gives 10 - 4 - 6 = 0. The point (4,1) gives about 10
	' - 4.123 - 6.083 = -0.206, which counts as off the segment unless FnZeroS accepts that value.
	Distance(x1, y1, x2, y2, s1)
	Distance(x1, y1, x0, y0, s2)
    Distance(x2, y2, x0, y0, s3)
	num = (s1 - s2 - s3)
	If FnZeroS(num) = 1.0d Then
		ok = ok + 1
		Exit Sub
	End If
Exit Sub
LINVALID:
    ShowErrorMessage(Err.Description, "Sub CheckPointOnLine", "cMath.vb")
    Resume Next

End Sub

' Scale both axis by a factor sclx,scly
' The surrounding point remains fixed by the scaling procedure 
' px,py are the point coordinates
' mat2d id the result matrix (to be used by Applymat2d)

Public Function Scale2dMat(ByRef sclx As Double, ByRef scly As Double, ByRef px As Double, ByRef py As Double, ByRef done As Short, ByRef mat2d(,) As Double) As Boolean
' The last row holds p*(1 - s), so px,py map onto themselves. Example: sclx 2, px 5 sends x = 5 to
' 10 - 5 = 5 and x = 6 to 12 - 5 = 7. done is set to 1 so the matrix can be chained with MATmul.
On Error GoTo LINVALID
	MATidn(mat2d)
	mat2d(1, 1) = sclx
	mat2d(2, 2) = scly
    mat2d(3, 1) = px * (1.0d - sclx)
	mat2d(3, 2) = py * (1.0d - scly)
	mat2d(3, 3) = 1.0d
	done = 1
	Scale2dMat = True
Exit Function
LINVALID:
    ShowErrorMessage(Err.Description, "Function Scale2dMat", "cMath.vb")
    Resume Next
End Function


''' <summary>
''' Pure translation: the last row holds mvx,mvy, which are added to x and y of a row vector [x, y,
''' 1].
''' </summary>
Public Function Move2dMat(ByRef mvx As Double, ByRef mvy As Double, ByRef done As Short, ByRef mat2d(,) As Double) As Boolean
On Error GoTo LINVALID
	MATidn(mat2d)
	mat2d(3, 1) = mvx
	mat2d(3, 2) = mvy
	done = 1
	Move2dMat = True
Exit Function
LINVALID:
    ShowErrorMessage(Err.Description, "Function Move2dMat", "cMath.vb")
    Resume Next
End Function
'LineMirror  
' Mirror an object around the axis defined by the line mirx1,miry1,mirx2,miry2 
Public Function Mirror2dMat(ByRef mirx1 As Double, ByRef miry1 As Double, ByRef mirx2 As Double, ByRef miry2 As Double, ByRef done As Short, ByRef mat2d(,) As Double) As Boolean
' Builds the reflection as a product of five matrices. The line is moved so that a pivot point on
' it sits at the origin, rotated by angle, reflected by negating one axis, rotated back, and moved
' back. Returns False with mat2d untouched when LineEquation yields m = q = 0 or no pivot can be
' found.
Dim angle As Double
Dim m As Double, q As Double, theta As Double
Dim px As Double, py As Double, rx As Double, ry As Double 'exact intersection point
Dim x1 As Double, y1 As Double, x2 As Double, y2 As Double
Dim xs As Double, ys As Double, res As Short
On Error GoTo L1
	done = 0
	Mirror2dMat = False
Dim mulshmir(3, 3) As Double, muls1(3, 3) As Double, muls2(3, 3) As Double  'mirror matrix & traslation & invtrasl matrixes
Dim mulsrot(3, 3) As Double, mulsrotinv(3, 3) As Double                   ' rotation and counter rotation matrix   
	' The endpoints are ByRef, so near-zero coordinates are also written back as exact 0 to the
	' caller.
	If FnZero(mirx1) = 1.0d Then mirx1 = 0.0d
	If FnZero(miry1) = 1.0d Then miry1 = 0.0d
	If FnZero(mirx2) = 1.0D Then mirx2 = 0.0d
	If FnZero(miry2) = 1.0d Then miry2 = 0.0d
	    MATidn(mulshmir)
	    MATidn(muls1)
	    MATidn(muls2)
	 'get line equation
    	LineEquation(mirx1, miry1, mirx2, miry2, m, q, theta)
		If System.Math.Abs(m) + System.Math.Abs(q) = 0.0d Then GoTo L0 ' illegally have stopped
		If q <> 0.0d Then                                 'get the rotation angle
		angle = -FnArcTan(-m / q)
		Else
		angle = -90.0d
		End If

        ' define point at intersection line x axis (and y axis) for traslate the source matrix in the axis origin
        x1 = 1.0 : y1 = 0.0d : x2 = 2.0d : y2 = 0.0d
	    ' The pivot is the line's crossing with the x axis, given as the line from (1,0) to (2,0).
	    ' If InterSectLines reports res = 0, the y axis is tried instead, and a second res = 0
	    ' aborts.
	    InterSectLines(mirx1, miry1, mirx2, miry2, x1, y1, x2, y2, rx, ry, res)
		If res = 0 Then      'maybe mirror is y axis parallele 
			x1 = 0.0d : y1 = 1.0d : x2 = 0.0d : y2 = 2.0d
	        InterSectLines(mirx1, miry1, mirx2, miry2, x1, y1, x2, y2, rx, ry, res)
            If res = 0 Then GoTo L0
			' Which diagonal entry is negated depends on whether the pivot came from the y axis or
			' the x axis and on whether angle is exactly 0.
			If angle = 0.0d Then mulshmir(2, 2) = -1.0d Else mulshmir(1, 1) = -1.0d
		Else
			If angle = 0.0d Then mulshmir(1, 1) = -1.0d Else mulshmir(2, 2) = -1.0d
		End If
	' traslation to origin half matrix
		muls1(3, 1) = -rx
		muls1(3, 2) = -ry
	' traslation from origin half matrix
		muls2(3, 1) = rx
		muls2(3, 2) = ry
	' the matrix to rotate to horizontal upside position and it's inverse
		mulsrot(1, 1) = FnCos(angle)
		mulsrot(1, 2) = FnSin(angle)
		mulsrot(2, 1) = -FnSin(angle)
		mulsrot(2, 2) = FnCos(angle)
		mulsrot(3, 3) = 1.0d
		mulsrotinv(1, 1) = FnCos(angle)
		mulsrotinv(1, 2) = -FnSin(angle)
		mulsrotinv(2, 1) = FnSin(angle)
		mulsrotinv(2, 2) = FnCos(angle)
		mulsrotinv(3, 3) = 1.0d
		' Each MATmul/MATputRes pair overwrites muls1 with the running product. Because of the
		' row-vector convention, the order is: translate to origin, rotate, reflect, rotate back,
		' translate back. Only the final product is written into mat2d.
		MATmul(muls1, mulsrot, done)
		MATputRes(muls1, done)
		MATmul(muls1, mulshmir, done)
		MATputRes(muls1, done)
		MATmul(muls1, mulsrotinv, done)
		MATputRes(muls1, done)
		MATmul(muls1, muls2, done)
		MATputRes(mat2d, done)
   If done <> 0 Then Mirror2dMat = True
L0:			'ilegal lines
	Erase mulshmir, muls1, mulsrot, muls2, mulsrotinv
	Exit Function
L1:
    ShowErrorMessage(Err.Description, "Function Mirror2dMat", "cMath.vb")
    Resume Next
End Function

'LineRotation  
Public Function Rot2dMat(ByRef theta As Double, ByRef rotx As Double, ByRef roty As Double, ByRef done As Short, ByRef mat2d(,) As Double) As Boolean
' Builds a counterclockwise rotation by theta degrees about rotx,roty. Example: theta 90 about
' (1,0) maps (2,0) to about (1,1), because the last row works out to (1, -1).
On Error GoTo LINVALID
	'set identity matrix
	MATidn(mat2d)
	mat2d(1, 1) = FnCos(theta)
	mat2d(1, 2) = FnSin(theta)
	mat2d(2, 1) = -FnSin(theta)
	mat2d(2, 2) = FnCos(theta)
    ' These terms make rotx,roty map onto itself, because x*cos - y*sin plus this row returns rotx
    ' when x,y = rotx,roty.
    mat2d(3, 1) = -rotx * (FnCos(theta) - 1.0d) + roty * FnSin(theta)
    mat2d(3, 2) = -roty * (FnCos(theta) - 1.0d) - rotx * FnSin(theta)
	mat2d(3, 3) = 1.0d
	done = 1
	Rot2dMat = True
Exit Function
LINVALID:
    ShowErrorMessage(Err.Description, "Function Rot2dMat", "cMath.vb")
    Resume Next
End Function

''' <summary>
''' MATidn sizes the identity from mat3d's own bounds. Row 3 then makes z shift x by -fz*cos(alpha)
''' and y by -fz*sin(alpha). Example: z = 1, fz 0.5, alpha 45 moves x and y by about -0.354 each.
''' </summary>
Public Function Oblique3dMat(ByRef alpha As Double, ByRef fz As Double, ByRef done As Short, ByRef mat3d(,) As Double) As Boolean
On Error GoTo LINVALID
	'set identity matrix
	MATidn(mat3d)
	mat3d(3, 3) = 1.0d
	mat3d(3, 1) = -fz * FnCos(alpha)
	mat3d(3, 2) = -fz * FnSin(alpha)
	done = 1
	Oblique3dMat = True
Exit Function
LINVALID:
    ShowErrorMessage(Err.Description, "Function Oblique3dMat", "cMath.vb")
    Resume Next
End Function

''' <summary>
''' Composes rotation about y, then rotation about x, then translation by l,m,n, then a perspective
''' step, in that order for row vectors. mat3d must have at least 4 rows and columns for the chained
''' MATmul size check to pass.
''' </summary>
Public Function Perspective3dMat(ByRef l As Double, ByRef m As Double, ByRef n As Double, ByRef alphax As Double, ByRef alphay As Double, ByRef zc As Double, ByRef done As Short, ByRef mat3d(,) As Double) As Boolean
On Error GoTo LINVALID
	done = 0
	' zc is a divisor in matPers, so 0 is rejected before any matrix is built.
	If zc = 0.0d Then
    	Perspective3dMat = False
		Exit Function
    End If
Dim matrotay(4, 4) As Double
Dim matrotax(4, 4) As Double
Dim matPers(4, 4) As Double
Dim mattraslation(4, 4) As Double
	done = 0
	matrotay(1, 1) = FnCos(alphay)
	matrotay(1, 3) = -FnSin(alphay)
	matrotay(2, 2) = 1.0
	matrotay(3, 1) = FnSin(alphay)
	matrotay(3, 3) = FnCos(alphay)
	matrotay(4, 4) = 1.0
    matrotax(1, 1) = 1.0
	matrotax(2, 2) = FnCos(alphax)
	matrotax(2, 3) = FnSin(alphax)
	matrotax(3, 2) = -FnSin(alphax)
	matrotax(3, 3) = FnCos(alphax)
	matrotax(4, 4) = 1.0
	matPers(1, 1) = 1.0
	matPers(2, 2) = 1.0
	matPers(3, 3) = 1.0
	' This entry gives the fourth homogeneous coordinate w = 1 - z/zc. The matrix stores this
	' factor and does not divide by it.
	matPers(3, 4) = -1.0d / zc
	matPers(4, 4) = 1.0
	MATidn(mattraslation)
	mattraslation(4, 1) = l
	mattraslation(4, 2) = m
	mattraslation(4, 3) = n
	' Each MATmul is paired with MATputRes into mat3d. If any size check fails, done stays at -1
	' and the function returns False.
	MATmul(matrotay, matrotax, done)
	MATputRes(mat3d, done)
	MATmul(mat3d, mattraslation, done)
	MATputRes(mat3d, done)
	MATmul(mat3d, matPers, done)
	MATputRes(mat3d, done)
	If done <> 0 Then
    Perspective3dMat = True
	Else
    Perspective3dMat = False
	End If
	Erase matrotay, matrotax, matPers, mattraslation
Exit Function
LINVALID:
    ShowErrorMessage(Err.Description, "Function Perspective3dMat", "cMath.vb")
    Resume Next
End Function

''' <summary>
''' Produces only the combined rotation, y first and then x, with no translation or perspective. The
''' local arrays start at zero, so every non-zero entry is set explicitly.
''' </summary>
Public Function Axonometric3dMat(ByRef alphax As Double, ByRef alphay As Double, ByRef done As Short, ByRef mat3d(,) As Double) As Boolean
Dim matrotay(4, 4) As Double
Dim matrotax(4, 4) As Double
On Error GoTo LINVALID
	done = 0
	matrotay(1, 1) = FnCos(alphay)
	matrotay(1, 3) = -FnSin(alphay)
	matrotay(2, 2) = 1.0d
	matrotay(3, 1) = FnSin(alphay)
	matrotay(3, 3) = FnCos(alphay)
	matrotay(4, 4) = 1.0
    matrotax(1, 1) = 1.0
	matrotax(2, 2) = FnCos(alphax)
	matrotax(2, 3) = FnSin(alphax)
	matrotax(3, 2) = -FnSin(alphax)
	matrotax(3, 3) = FnCos(alphax)
	matrotax(4, 4) = 1.0
	MATmul(matrotay, matrotax, done)
	MATputRes(mat3d, done)
	If done <> 0 Then
        Axonometric3dMat = True
	Else
        Axonometric3dMat = False
	End If
	Erase matrotay, matrotax
Exit Function
LINVALID:
    ShowErrorMessage(Err.Description, "Function Axonometric3dMat", "cMath.vb")
    Resume Next
End Function
' *****************************************************************************

' *****************************************************************************
Public Sub Distance(ByRef x1 As Double, ByRef y1 As Double, ByRef x2 As Double, ByRef y2 As Double, ByRef d As Double)
' Euclidean distance written to d; the inputs are ByRef but are not modified.
Dim delx As Double, dely As Double, dTot As Double
On Error GoTo LINVALID
	delx = CDbl(x1 - x2)
	dely = CDbl(y1 - y2)
	dTot = (delx * delx + dely * dely)
    dTot = System.Math.Sqrt(dTot)
	d = dTot
Exit Sub
LINVALID:
    ShowErrorMessage(Err.Description, "Sub Distance", "cMath.vb")
    Resume Next
End Sub

''' <summary>
''' Computes the same distance as Distance, but returns it as a value and works on local copies.
''' </summary>
Private Function DistanceX(ByRef x1 As Double, ByRef y1 As Double, ByRef x2 As Double, ByRef y2 As Double) As Double
Dim dTot As Double
Dim xx1 As Double, yy1 As Double
Dim xx2 As Double, yy2 As Double
On Error GoTo LINVALID
	xx1 = x1
	yy1 = y1
	xx2 = x2
	yy2 = y2
	dTot = System.Math.Sqrt((xx1 - xx2) ^ 2 + (yy1 - yy2) ^ 2)
	DistanceX = dTot
Exit Function
LINVALID:
    ShowErrorMessage(Err.Description, "Function DistanceX", "cMath.vb")
    Resume Next
End Function

' *****************************************************************************
'
'check if x1,y1 x2,y2 belong to same line of offset line (both right) or line over horizontal
'  if yes put in xn,yn the offset
'
Public Sub ParallelFromDistance(ByRef x1 As Double, ByRef y1 As Double, ByRef x2 As Double, ByRef y2 As Double, ByRef OffsetD As Double, ByRef PdistX As Double, ByRef PdistY As Double)
' Gives the x and y sizes of an offset of length OffsetD perpendicular to the line. A vertical
' line puts all of it in PdistX, and a horizontal line puts all of it in PdistY. Otherwise theta
' comes from FnArcTan, so it lies within ±90 degrees.
Dim theta As Double
Dim mm As Double, qq As Double, sc As Double, ceta As Double
Dim num As Double
On Error GoTo LINVALID
	PdistX = 0.0d : PdistY = 0.0d
	num = CDbl(x1 - x2)
    If FnZero(num) = 1.0d Then
		PdistX = OffsetD
		Exit Sub
	End If
	num = CDbl(y1 - y2)
    If FnZero(num) = 1.0d Then
		PdistY = OffsetD
		Exit Sub
	End If
	LineEquation(x1, y1, x2, y2, mm, qq, ceta)
    If System.Math.Abs(mm) + System.Math.Abs(qq) = 0.0d Then Exit Sub
	If qq <> 0.0d Then
        num = -mm / qq
        theta = FnArcTan(num)
	Else
		theta = 90.0d
	End If
    ' The absolute angle makes both parts non-negative for a positive OffsetD; the signs are left
    ' to the caller. Example: theta 30, OffsetD 2 gives PdistX 1 and PdistY about 1.732.
    PdistX = FnSin(System.Math.Abs(theta)) * OffsetD
    PdistY = FnCos(System.Math.Abs(theta)) * OffsetD
Exit Sub
LINVALID:
    ShowErrorMessage(Err.Description, "Sub ParallelFromDistance", "cMath.vb")
    Resume Next
End Sub
' *****************************************************************************

' *****************************************************************************
'returns angle from the line (2 Pts) and center of circle
Private Sub FindRealAngle(ByRef x As Double, ByRef y As Double, ByRef Xc As Double, ByRef Yc As Double, ByRef theta As Double)
' Returns the polar angle of x,y around Xc,Yc in degrees from 0 up to 360, counterclockwise from
' +x. Coincident points give 0, and axis-aligned cases are handled first to avoid dividing by
' zero.
On Error GoTo LINVALID
	If Xc = x And Yc = y Then
		theta = 0.0d
		Exit Sub
	End If
	Dim num As Double
	num = Xc - x
    If FnZero(num) = 1.0d Then
		If Yc < y Then
			theta = 90.0d
		Else
			theta = 270.0d
		End If
		Exit Sub
	End If
	num = Yc - y
    If FnZero(num) = 1.0d Then
		If Xc < x Then
			theta = 0.0d
		Else
			theta = 180.0d
		End If
		Exit Sub
	End If
    ' The arctangent is made positive and then placed by quadrant. Example: point (1,-1) around
    ' (0,0) gives atan(1/-1) = -45, abs 45, right and below, so 315.
    num = CDbl((Yc - y) / (Xc - x))
	theta = FnArcTan(num)
	theta = System.Math.Abs(theta)
	If x >= Xc And y < Yc Then                      '1
		theta = 360.0d - theta
	ElseIf x < Xc And y < Yc Then                   '2
		theta = 180.0d + theta
	ElseIf x < Xc And y >= Yc Then                  '3
		theta = 180.0d - theta
	End If
Exit Sub
LINVALID:
    ShowErrorMessage(Err.Description, "Sub FindRealAngle", "cMath.vb")
    Resume Next
End Sub

' *****************************************************************************
' *****************************************************************************
'                         OBJECT TRANSFORM
' *****************************************************************************
' *****************************************************************************
' *****************************************************************************
'																			*
'               transform a point specified by x,y into x2,y2 using		    *
'				the 2 dim transformation matrix "mat" with column order		*
'																			*
' *****************************************************************************
Public Sub Transform2xy(ByRef x As Double, ByRef y As Double, ByRef mat2(,) As Double)
' Transforms x,y in place by treating it as the row vector [x, y, 1] times mat2. mat2 must have
' upper bound 3 in its first dimension, or MATmul sets done to -1.
Dim x1(1, 3) As Double     'point col vector (need 2 for the matmul)
Dim done As Short
On Error GoTo LINVALID
	x1(1, 1) = x
	x1(1, 2) = y
	x1(1, 3) = 1.0d
	MATmul(x1, mat2, done)
	MATputRes(x1, done)
	' When the multiplication fails, x and y keep their original values.
	If done = 1 Then
        x = x1(1, 1)
        y = x1(1, 2)
	End If
	Erase x1
Exit Sub
LINVALID:
    ShowErrorMessage(Err.Description, "Sub Transform2xy", "cMath.vb")
    Resume Next
End Sub

' *****************************************************************************
'mat solve subs
Public Sub MATmul(ByRef a(,) As Double, ByRef b(,) As Double, ByRef done As Short)
' Multiplies 1-based matrices, ignoring index 0. Only upper bounds are read, so a(1,3) by b(3,3)
' yields a 1x3 product. The result goes into Reslt, not a or b.
Dim i1 As Double, j1 As Double, co1 As Double, co2 As Double, rowb As Double, colb As Double
Dim I As Short, J As Short, K As Short
On Error GoTo LINVALID
	' done = -1 from an earlier size mismatch makes every later MATmul in a chain do nothing.
	If done = -1 Then Exit Sub
	done = 0
	i1 = UBound(a, 1)
	co1 = UBound(a, 2)
	rowb = UBound(b, 1)
	colb = UBound(b, 2)
	' When the inner sizes differ, done becomes -1 and Reslt is left as it was.
	If co1 <> rowb Then
        done = -1
		Exit Sub
	End If
    ' ReDim without Preserve gives a fresh zero-filled Reslt, so the sums below start from 0.
    ReDim Reslt(0 To i1, 0 To colb)
    For I = 1 To i1
        For J = 1 To colb
            For K = 1 To co1
                Reslt(I, J) = Reslt(I, J) + a(I, K) * b(K, J)
            Next
        Next
    Next
    done = 1
Exit Sub
LINVALID:
    ShowErrorMessage(Err.Description, "Sub MATmul", "cMath.vb")
    Resume Next
End Sub
''' <summary>
''' Sets ones on the diagonal and zeros elsewhere over indices 1 to the upper bounds; row and column
''' 0 are left as they were.
''' </summary>
Public Sub MATidn(ByRef a(,) As Double)
Dim arows As Double, acol As Double, I As Short, J As Short
On Error GoTo LINVALID
	arows = UBound(a, 1)
	acol = UBound(a, 2)
    For I = 1 To arows
       For J = 1 To acol
            If I = J Then
				a(I, J) = 1.0d
			Else
				a(I, J) = 0.0d
			End If
        Next
    Next
Exit Sub
LINVALID:
    ShowErrorMessage(Err.Description, "Sub MATidn", "cMath.vb")
    Resume Next
End Sub
''' <summary>
''' Copies Reslt into a only when done is 1; a must be at least as large as Reslt.
''' </summary>
Public Sub MATputRes(ByRef a(,) As Double, ByRef done As Short)
Dim arows As Double, acol As Double, I As Short, J As Short
On Error GoTo LINVALID
	If done = 1 Then
        arows = UBound(Reslt, 1)
        acol = UBound(Reslt, 2)
        For I = 1 To arows
           For J = 1 To acol
						a(I, J) = Reslt(I, J)
		    Next
	    Next
	End If
		' Reslt is erased on every call, even when nothing was copied, so each product can be
		' stored only once.
		Erase Reslt
Exit Sub
LINVALID:
    ShowErrorMessage(Err.Description, "Sub MATputRes", "cMath.vb")
    Resume Next
End Sub
' *****************************************************************************
' *****************************************************************************
'																			*
'																			*
'					GEOMETRY AND NUMERIC CONVERSION FUNCTIONS				*
'																			*
'																			*
' *****************************************************************************
' *****************************************************************************
Public Function FnCos(ByRef a As Double) As Double
' Takes its argument in degrees; the same scaling is used by FnSin, FnTan and the D variants.
On Error GoTo LINVALID
    FnCos = System.Math.Cos(a / 180.0d * pi)
Exit Function
LINVALID:
    ShowErrorMessage(Err.Description, "Function FnCos", "cMath.vb")
    Resume Next
End Function
Public Function FnSin(ByRef a As Double) As Double
On Error GoTo LINVALID
FnSin = System.Math.Sin(a / 180.0d * pi)
Exit Function
LINVALID:
    ShowErrorMessage(Err.Description, "Function FnSin", "cMath.vb")
    Resume Next
End Function
''' <summary>
''' Returns the same value as FnSin.
''' </summary>
Private Function FnSinD(ByRef a As Double) As Double
On Error GoTo LINVALID
FnSinD = System.Math.Sin(a / 180.0d * pi)
Exit Function
LINVALID:
    ShowErrorMessage(Err.Description, "Function FnSinD", "cMath.vb")
    Resume Next
End Function
Private Function FnCosD(ByRef a As Double) As Double
On Error GoTo LINVALID
    FnCosD = System.Math.Cos(a / 180.0d * pi)
Exit Function
LINVALID:
    ShowErrorMessage(Err.Description, "Function FnCosD", "cMath.vb")
    Resume Next
End Function
''' <summary>
''' Returns degrees in the open range -90 to 90, so callers must place the result in the correct
''' quadrant themselves.
''' </summary>
Public Function FnArcTan(ByRef a As Double) As Double
On Error GoTo LINVALID
    FnArcTan = System.Math.Atan(a) * 180.0d / pi
Exit Function
LINVALID:
    ShowErrorMessage(Err.Description, "Function FnArcTan", "cMath.vb")
    Resume Next
End Function
Public Function FnArcSin(ByRef a As Double) As Double
On Error GoTo LINVALID
	Dim AngX As Double  'if 1 or -1 the angle doesn't exist (angle is 90 o - 90)
	' Exactly ±1 would divide by zero below, so it maps directly to ±90. Inputs beyond ±1 return 0
	' instead of failing. Example: 0.5 gives atan(0.5 / 0.866), which is about 30.
	If a = 1.0d Or a = -1.0d Then
		AngX = a * 90.0d
	ElseIf System.Math.Abs(a) < 1.0d Then
        AngX = FnArcTan(a / (System.Math.Sqrt(1.0 - a ^ 2)))
	Else
		AngX = 0.0d
	End If
	FnArcSin = AngX
Exit Function
LINVALID:
    ShowErrorMessage(Err.Description, "Function FnArcSin", "cMath.vb")
    Resume Next
End Function
Public Function FnTan(ByRef a As Double) As Double
On Error GoTo LINVALID
    FnTan = System.Math.Tan(a / 180.0d * pi)
Exit Function
LINVALID:
    ShowErrorMessage(Err.Description, "Function FnTan", "cMath.vb")
    Resume Next
End Function
Public Function DegreesToRadians(ByVal degrees As Double) As Double
    On Error GoTo LINVALID
    ' Zero is returned directly; any other value is scaled with the local pi constant.
    If degrees = 0.0d Then
		DegreesToRadians = 0.0d
        Exit Function
    End If
    DegreesToRadians = (degrees * pi / 180.0d)
EXITSUB:
Exit Function
LINVALID:
    ShowErrorMessage(Err.Description, "Function DegreesToRadians", "cMath.vb")
    Resume Next
End Function
Public Function RadiansToDegrees(ByVal Radians As Double) As Double
On Error GoTo LINVALID
	If Radians = 0.0d Then
		RadiansToDegrees = 0.0d
        Exit Function
	End If
	RadiansToDegrees = (Radians * 180.0d / pi)
EXITSUB:
Exit Function
LINVALID:
    ShowErrorMessage(Err.Description, "Function RadiansToDegrees", "cMath.vb")
    Resume Next
End Function
''' <summary>
''' Delegates to FindRealAngle, so the result is the angle of x,y seen from Xc,Yc, in 0 to 360
''' degrees.
''' </summary>
Public Sub LineInclination(ByRef x As Double, ByRef y As Double, ByRef Xc As Double, ByRef Yc As Double, ByRef Angle As Double)
On Error GoTo LINVALID
	FindRealAngle(x, y, Xc, Yc, Angle)
Exit Sub
LINVALID:
    ShowErrorMessage(Err.Description, "Sub LineInclination", "cMath.vb")
    Resume Next
End Sub
''' <summary>
''' theta1 is the direction from point 1 to the middle point, and theta2 is the direction from the
''' middle point to point 2. The result is the turn between them, so a straight path gives 0.
''' Example: (0,0), (1,0), (2,0) gives 0, while ending at (1,1) gives 90.
''' </summary>
Public Function Angle3Points(x1 As Double, y1 As Double, xm As Double, ym As Double, x2 As Double, y2 As Double) As Double
Dim theta1 As Double, theta2 As Double
On Error GoTo LINVALID
	LineInclination(xm, ym, x1, y1, theta1)
	LineInclination(x2, y2, xm, ym, theta2)
	Angle3Points = AngleDif(theta1, theta2)
Exit Function
LINVALID:
    ShowErrorMessage(Err.Description, "Function Angle3Points", "cMath.vb")
    Resume Next
End Function
Public Function AngleDif(Angle1 As Double, Angle2 As Double) As Double
  On Error GoTo LINVALID
  ' Gives the smaller gap between two angles in 0 to 360, in the range 0 to 180. Example: 350 and
  ' 10 give |340 - 180| = 160, and 180 - 160 = 20.
  AngleDif = 180.0d - System.Math.Abs(System.Math.Abs(Angle1 - Angle2) - 180.0d)
Exit Function
LINVALID:
    ShowErrorMessage(Err.Description, "Function AngleDif", "cMath.vb")
    Resume Next
End Function
' *****************************************************************************


End Class
End Namespace
