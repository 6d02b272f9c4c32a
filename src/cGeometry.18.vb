' Evaluates 2D curves from control points (Bézier, B-spline, natural cubic and tension splines),
' draws CAD splines on a PictureBox, and intersects a line segment with an ellipse. Each curve
' routine takes its sample count from the upper bound of the caller-sized Pc array and fills it
' with points at evenly spaced parameter values. The spline routines get their coefficients from
' Find_CCof or Find_TCof, and both of those solve a tridiagonal system through TRIDAG. Binomial
' weights come either from Prodotto or from Factorial via sFunct and sBlend. Every routine traps
' errors with On Error GoTo, reports them through ShowErrorMessage and resumes at the next
' statement, so a failing step leaves partial results instead of stopping the caller.
Option Strict Off
Option Explicit On

Imports EdgeGrinding.modUpgradeFunctions
Imports devDept.Eyeshot
Imports devDept.Geometry
Imports devDept.Graphics
Imports EdgeGrinding.solsaFen.cCyrazoMath

Partial Friend Class cGeometry

    '*------------------------------------------------------------------------------------------------ 
    Private Sub ZZ_OLD_DrawCadSpline(ByRef Canvas As System.Windows.Forms.PictureBox, _
                                     ByRef MySPline As CadSpline, _
                                     Optional ByVal Mode As Short = 13, _
                                     Optional ByVal Color As Integer = -1, _
                                     Optional ByVal Width As Short = 0)
        'Color = -1: Read COLOR from Layer
        '-------------------------------------------------------------------------------------------------
        On Error GoTo L2
        '-------------------------------------------------------------------------------------------------

        Dim Ki As Double, KK As Double
        Dim BLEND As Double
        Dim n2 As Short
        Dim i As Double
        Dim X As Double, Y As Double
        ' A zero Width and a Color of -1 both mean "take it from the spline's layer". The layer
        ' color is an OLE color and is converted to an ARGB integer so that Color.FromArgb can
        ' rebuild it when drawing.
        If Width = 0 Then Width = MySPline.Layer.Width
        If Color = -1 Then Color = ColorTranslator.FromOle(MySPline.Layer.Color).ToArgb()

        ' n2 is the last vertex index, so the curve degree equals n2. With fewer than three
        ' vertices (n2 < 2) nothing is drawn.
        n2 = UBound(MySPline.Vertex, 1)
        If n2 < 2 Then
            Exit Sub
        End If

        ' A step of 0.025 samples the curve at 40 values of KK, from 0.025 up to 1.
        Ki = 0.025 'K-Incremento
        '
        modUpgradeFunctions.PictureBox_PSet(Canvas, System.Drawing.Color.FromArgb(Color), CInt(MySPline.Vertex(0).X), CInt(-MySPline.Vertex(0).Y))
        For KK = Ki To 1 Step Ki
            X = 0
            Y = 0
            ' The Bézier point at KK is the sum of every vertex weighted by sBlend, and these
            ' weights add up to 1. With n2 = 2 and KK = 0.5 they are 0.25, 0.5 and 0.25, so the
            ' point is 0.25·V0 + 0.5·V1 + 0.25·V2.
            For i = 0 To n2
                BLEND = sBlend(i, n2, KK)
                X = X + MySPline.Vertex(i).X * BLEND
                Y = Y + MySPline.Vertex(i).Y * BLEND
            Next
            modUpgradeFunctions.PictureBox_DrawLine(Canvas, System.Drawing.Color.FromArgb(Color), MySPline.Layer.style, Width, 0, 0, X, -Y)
        Next KK
        ' The last vertex is drawn to explicitly, because adding a 0.025 step in floating point
        ' may end the loop just short of KK = 1.
        modUpgradeFunctions.PictureBox_DrawLine(Canvas, System.Drawing.Color.FromArgb(Color), MySPline.Layer.style, Width, 0, 0, MySPline.Vertex(n2).X, -MySPline.Vertex(n2).Y)
'L2-----------------------------------------------------------------------------------------------
        Exit Sub
L2:
        Call ShowErrorMessage(Err.Description, "Sub ZZ_OLD_DrawCadSpline", "cGeometry.vb")
        ' Resume Next continues at the statement after the one that failed, so once the message is
        ' shown the routine carries on.
        Resume Next
'L2-----------------------------------------------------------------------------------------------
    End Sub
    Private Sub DrawCadSpline(ByRef Canvas As System.Windows.Forms.PictureBox, _
                              ByRef MySPline As CadSpline, _
                              Optional ByVal Mode As Short = 13, _
                              Optional ByVal Color As Integer = -1, _
                              Optional ByVal Width As Short = 0)
        'Color = -1: Read COLOR from Layer
        '-------------------------------------------------------------------------------------------------
        On Error GoTo L0
        '-------------------------------------------------------------------------------------------------

        Dim points() As CadPoint
        Dim i As Short
        '
        If Width = 0 Then Width = MySPline.Layer.Width
        If Color = -1 Then Color = ColorTranslator.FromOle(MySPline.Layer.Color).ToArgb()

        ' SplinePoints fills points with the sampled curve, and each consecutive pair is joined by
        ' a straight segment, giving UBound(points) segments in all.
        Call SplinePoints(MySPline, points)


        ' Starting at 1 pairs each point with its predecessor. If points holds a single point, the
        ' loop does not run.
        For i = 1 To UBound(points)
            modUpgradeFunctions.PictureBox_DrawLine(Canvas, System.Drawing.Color.FromArgb(Color), MySPline.Layer.style, Width, points(i - 1).X, -points(i - 1).Y, points(i).X, -points(i).Y)
        Next i

        'L0-----------------------------------------------------------------------------------------------
        Exit Sub
L0:
        Call ShowErrorMessage(Err.Description, "Sub DrawCadSpline", "cGeometry.vb")
        Resume Next
        'L0-----------------------------------------------------------------------------------------------

    End Sub
    ''' <summary>
    ''' Returns the Bernstein weight C(n,K)·u^K·(1−u)^(n−K) for vertex K of a degree-n curve at u.
    ''' For example, n = 3, K = 1, u = 0.5 gives 3·0.5·0.25 = 0.375. The arguments are untyped, so
    ''' the arithmetic is late-bound.
    ''' </summary>
    Private Function sBlend(ByRef K, ByRef n, ByRef u)
        On Error GoTo L0
        ' Summary BLEND function Sum of Beziers = 1

        sBlend = sFunct(n, K) * u ^ K * (1 - u) ^ (n - K)

        Exit Function
L0:
        Call ShowErrorMessage(Err.Description, "Function sBlend", "cGeometry.vb")
        Resume Next
    End Function
    ''' <summary>
    ''' Recursive factorial that stops at 0 or 1, both of which give 1; Factorial(4) = 4·3·2·1 = 24.
    ''' The recursion ends only when n reaches 0 or 1, so n must be a non-negative whole number.
    ''' </summary>
    Private Function Factorial(ByRef n As Object) As Object
        On Error GoTo L0
        If n = 1 Or n = 0 Then
            Factorial = 1
        Else

            Factorial = n * Factorial(n - 1)
        End If

        Exit Function
L0:
        Call ShowErrorMessage(Err.Description, "Function Factorial", "cGeometry.vb")
        Resume Next
    End Function
    ''' <summary>
    ''' Binomial coefficient n!/(r!(n−r)!), built from three full factorials; for example, sFunct(4,
    ''' 2) = 24/(2·2) = 6.
    ''' </summary>
    Private Function sFunct(ByRef n As Object, ByRef r As Object) As Object
        On Error GoTo L0

        sFunct = Factorial(n) / (Factorial(r) * Factorial(n - r))
        Exit Function
L0:
        Call ShowErrorMessage(Err.Description, "Function sFunct", "cGeometry.vb")
        Resume Next
    End Function
    ''' <summary>
    ''' Samples M+1 points of the Bézier curve defined by Pi, at u = L/M for L = 0..M. Every sample,
    ''' including both ends, is computed from the Bernstein sum.
    ''' </summary>
    Private Sub Bezier_C(ByRef Pi() As CadPoint, ByRef Pc() As CadPoint) ' differisce da: Bezier
        '------------------------------------------------------------------------------------
        ' questa sub. riceve i punti di controllo Pi e calcola i valori di 
        ' Bezier Pc corrispondenti al valore U crescente.
        'This sub receives the given control points Pi and computes the
        ' values of Bezier Pc 
        'accordingly to the increasing parameter u. - VERSIONEEEE 2
        '------------------------------------------------------------------------------------
        On Error GoTo L0
        '------------------------------------------------------------------------------------

        Dim L As Integer, j As Integer
        Dim u As Double
        Dim M As Integer
        Dim n As Integer
        Dim bl As Double

        ' Both counts are upper bounds, so Pi holds n+1 control points (degree n) and Pc receives
        ' M+1 samples. Pc must already be dimensioned by the caller, with M of at least 1.
        n = UBound(Pi, 1) 'n+1 = numero di punti di controllo - number of control points
        M = UBound(Pc, 1) 'numero di punti c. Bez - number of Bezier c. points

        For L = 0 To M
            ' u runs from 0 at L = 0 to exactly 1 at L = M, so the first and last samples fall on
            ' Pi(0) and Pi(n).
            u = L / M
            Pc(L).X = 0
            Pc(L).Y = 0
            ' Prodotto(n, j+1) is n!/j! and Prodotto(n−j, 2) is (n−j)!, so their ratio is the
            ' binomial C(n, j). For n = 3, j = 1 this is (2·3)/2 = 3.
            For j = 0 To n
                '--------------------------------------------------------------
                bl = Prodotto(n, j + 1) * (u ^ j) * ((1 - u) ^ (n - j)) / Prodotto(n - j, 2)
                'bernstein polynomials - funzioni o polinomi di Bernstein
                '--------------------------------------------------------------

                Pc(L).X = Pc(L).X + Pi(j).X * bl
                Pc(L).Y = Pc(L).Y + Pi(j).Y * bl
            Next j
        Next L

        '------------------------------------------------------------------------------------
        Exit Sub
L0:
        Call ShowErrorMessage(Err.Description, "Sub Bezier_C", "cGeometry.vb")
        Resume Next
    End Sub
    ''' <summary>
    ''' Same sampling as Bezier_C, but the endpoints are copied from the control points. Each
    ''' interior weight is built incrementally instead of with powers: bl1 accumulates u^j, while bi
    ''' starts at (1−u)^n and is divided by (1−u) at each step.
    ''' </summary>
    Private Sub Bezier(ByRef Pi() As CadPoint, ByRef Pc() As CadPoint)
        '------------------------------------------------------------------------------------
        ' questa sub. riceve i punti di controllo Pi e calcola i valori di 
        ' Bezier Pc corrispondenti al valore U crescente.
        'This sub receives the given control points Pi and computes the
        ' values of Bezier Pc 
        'accordingly to the increasing parameter u. - VERSIONEEEE 1
        '------------------------------------------------------------------------------------
        On Error GoTo L0
        '------------------------------------------------------------------------------------
        Dim n As Integer, L As Integer, j As Integer
        Dim M As Integer
        Dim bi As Double
        Dim u As Double, bl1 As Double, bl2 As Double, bl As Double

        n = UBound(Pi, 1) 'n-ordine della curva - order of the curve
        M = UBound(Pc, 1) 'numero di punti c. Bez - number of Bezier c. points
        Pc(0).X = Pi(0).X
        Pc(0).Y = Pi(0).Y
        ' evaluates Pc-points
        For L = 1 To M - 1
            u = L / M
            bl1 = 1
            bl2 = 1 - u
            bi = bl2 ^ n
            Pc(L).X = 0
            Pc(L).Y = 0
            For j = 0 To n
                bl = Prodotto(n, j + 1) * bl1 * bi / Prodotto(n - j, 2) 'bernstein polynomials
                Pc(L).X = Pc(L).X + Pi(j).X * bl
                Pc(L).Y = Pc(L).Y + Pi(j).Y * bl
                ' Both factors are updated after use, so term j sees u^j and (1−u)^(n−j). For n =
                ' 2, u = 0.5, bl1 goes 1, 0.5, 0.25 and bi goes 0.25, 0.5, 1; each product is
                ' 0.25, and the binomials 1, 2, 1 give the weights 0.25, 0.5, 0.25.
                bl1 = bl1 * u
                bi = bi / bl2
            Next j
        Next L
        ' The curve passes through the last control point at u = 1, so that point is copied
        ' directly.
        Pc(M).X = Pi(n).X
        Pc(M).Y = Pi(n).Y

        '------------------------------------------------------------------------------------
        Exit Sub
L0:
        Call ShowErrorMessage(Err.Description, "Sub Bezier", "cGeometry.vb")
        Resume Next
    End Sub
    ''' <summary>
    ''' Third variant, which forms the binomial factor inside the Do loop without Prodotto. It
    ''' multiplies by n, n−1, ..., 1 while dividing by j, j−1, ..., 2 and by n−j, ..., 2 in the same
    ''' passes, so the running value stays near its final size instead of passing through large
    ''' factorials.
    ''' </summary>
    Private Sub Bezier_P(ByRef Pi() As CadPoint, ByRef Pc() As CadPoint)
        '------------------------------------------------------------------------------------
        ' questa sub. riceve i punti di controllo Pi e calcola i valori di 
        ' Bezier Pc corrispondenti al valore U crescente.
        'This sub receives the given control points Pi and computes the
        ' values of Bezier Pc 
        'accordingly to the increasing parameter u. - VERSIONEEEE 3
        '------------------------------------------------------------------------------------
        On Error GoTo L0
        '------------------------------------------------------------------------------------
        Dim n As Integer, L As Integer, j As Integer, i As Integer, M As Integer
        Dim u As Double, bi As Double, bix As Double
        Dim bl As Double, bl12 As Integer, nj As Integer

        n = UBound(Pi, 1) 'n-ordine della curva - order of the curve
        M = UBound(Pc, 1) ' numero di punti c. Bez - number of Bezier c. points

        ' evaluates Pc-points
        For L = 0 To M - 1
            u = L / M
            bix = 1
            bi = (1 - u) ^ n
            Pc(L).X = 0
            Pc(L).Y = 0
            For j = 0 To n
                i = n
                bl12 = j
                nj = n - j
                'bernstein polynomials
                bl = bix * bi
                bix = bix * u
                bi = bi / (1 - u)
                ' Trace for n = 2, j = 1: i takes the values 2 then 1, so bl is multiplied by 2
                ' and by 1. bl12 = 1 and nj = 1 never trigger a division, leaving C(2,1) = 2 times
                ' u·(1−u).
                Do Until i < 1
                    bl = bl * i
                    i = i - 1
                    If bl12 > 1 Then
                        bl = bl / bl12
                        bl12 = bl12 - 1
                    End If
                    If nj > 1 Then
                        bl = bl / nj
                        nj = nj - 1
                    End If
                Loop
                Pc(L).X = Pc(L).X + Pi(j).X * bl
                Pc(L).Y = Pc(L).Y + Pi(j).Y * bl
            Next j
        Next L

        Pc(M).X = Pi(n).X
        Pc(M).Y = Pi(n).Y


        '------------------------------------------------------------------------------------
        Exit Sub
L0:
        Call ShowErrorMessage(Err.Description, "Sub Bezier_P", "cGeometry.vb")
        Resume Next
    End Sub
    ''' <summary>
    ''' Product of the integers N1 through N2 as a Double; Prodotto(5, 3) = 3·4·5 = 60 and
    ''' Prodotto(n) = n!. When N1 exceeds N2 the loop is skipped and the result is 1, which is what
    ''' makes 0! and 1! come out as 1 in the Bézier weights.
    ''' </summary>
    Private Function Prodotto(ByVal N2 As Integer, Optional ByVal N1 As Integer = 2) As Double
        On Error GoTo L0
        '----------------------------------------------------------------------------------------
        'questa funzione moltiplica tra di loro numeri interi compresi tra n1 e n2, estremi inclusi

        '' N.B. la funzione non esegue controlli sull'esistenza dei limiti n1 ed n2 del prodotto e sulla loro coerenza.

        'riceve:      N2 = nmero massimo del prodotto, N1= nmero minimo del prodotto (se omesso vale 2)
        'assegna:     il prodotto  N1 * (N1+1) * ...(N2-1)*N2
        '---------------------------------------------------------------------------------------
        Dim pp As Double
        Dim j As Integer

        pp = 1
        For j = N1 To N2
            pp = pp * j
        Next j
        Prodotto = pp
        '----------------------------------------------------------------------------------------

        Exit Function
L0:
        Call ShowErrorMessage(Err.Description, "Function Prodotto", "cGeometry.vb")
        Resume Next
    End Function
    ''' <summary>
    ''' Samples M+1 points of a B-spline of order NK over the control points Pi. Each u = i/M is
    ''' scaled into the knot range 0..n−NK+2, B_Basis returns one weight per control point, and the
    ''' point is the weighted sum of the control points.
    ''' </summary>
    Private Sub B_Spline(ByRef Pi() As CadPoint, ByVal NK As Integer, ByRef Pc() As CadPoint)
        '------------------------------------------------------------------------------------
        ' questa sub. riceve i punti di controllo Pi e calcola i valori
        ' dei punti della B-Spline Pc corrispondentI al valore U crescente.
        'This sub receives the given control points Pi and computes the
        'values of the B-Spline Pc 
        'accordingly to the increasing paramer u.
        '------------------------------------------------------------------------------------
        On Error GoTo L0
        '------------------------------------------------------------------------------------
        Dim M As Integer, i As Integer, L As Integer
        Dim ut As Double, u As Double, eps As Double
        Dim n As Integer
        Dim bn() As Double

        n = UBound(Pi, 1) 'n-ordine della curva - order of the curve
        M = UBound(Pc, 1) 'numero di punti c.Bsp - number of Bspline c. points
        eps = 0.0000001

        ut = n - NK + 2
        ' The first and last samples are pinned to the first and last control points rather than
        ' evaluated.
        Pc(0).X = Pi(0).X
        Pc(0).Y = Pi(0).Y

        For i = 1 To M - 1
            u = i / M
            ' With n = 4 and NK = 3 the knot range is 0..3, so u = 0.5 maps to ut = 1.5.
            ut = u * (n - NK + 2)
            ' When ut comes within eps of n+NK−2, the last control point is taken directly instead
            ' of evaluating the basis.
            If (Math.Abs(ut - (n + NK - 2)) <= eps) Then
                Pc(i).X = Pi(n).X
                Pc(i).Y = Pi(n).Y
            Else
                ' B_Basis resizes bn on every call, and on return bn holds one weight for each
                ' index 0..n.
                B_Basis((n), ut, NK, bn)
                Pc(i).X = 0
                Pc(i).Y = 0
                For L = 0 To n
                    Pc(i).X = Pc(i).X + (bn(L) * Pi(L).X)
                    Pc(i).Y = Pc(i).Y + (bn(L) * Pi(L).Y)
                Next L
            End If
        Next i

        Pc(M).X = Pi(n).X
        Pc(M).Y = Pi(n).Y
        '------------------------------------------------------------------------------------
        Exit Sub
L0:
        Call ShowErrorMessage(Err.Description, "Sub B_Spline", "cGeometry.vb")
        Resume Next
    End Sub
    ''' <summary>
    ''' Evaluates every B-spline basis function of order K at parameter ut with the Cox–de Boor
    ''' recursion, writing one value per control point 0..NPI_1 into bn.
    ''' </summary>
    Private Sub B_Basis(ByVal NPI_1 As Integer, ByVal ut As Double, ByVal K As Integer, ByRef bn() As Double)
        On Error GoTo L0
        '------------------------------------------------------------------------------------
        ' Questa sub. riceve NPI-1 Ordine di funzione di base , il numero K di ND-Knots e
        ' lo Ut definitivo tra 0 e (NPI-1-K+2); restituisce in bn() i K-Elements
        'della nd-Basisfunction.
        'This sub. receives NPI-1-Order NO. of Bsplinefunctions, the number K of NDKnots, the
        'defintive B-splinefunction-Parameter Ut=u*(NPI-1-K+2): 0 < u < 1 in bn() the K elements
        'of the nd-Basisfuncion
        '------------------------------------------------------------------------------------
        Dim NPI As Integer
        Dim j As Integer, k1 As Integer
        Dim u1 As Double, U2 As Double, den As Double, den1 As Double, den2 As Double, den12 As Double
        Dim b0(), U() As Object

        ReDim b0(0 To NPI_1 + 1), bn(0 To NPI_1 + 1), U(0 To NPI_1 + K + 1)
        ' NPI is the last knot index, so U holds NPI_1+K+2 knots.
        NPI = NPI_1 + K + 1
        ' Builds a clamped uniform knot vector: K zeros, then 1, 2, ... for the interior, then the
        ' maximum NPI_1−K+2 repeated. For example, NPI_1 = 3 and K = 3 give 0,0,0,1,2,2,2,2.
        For j = 0 To NPI
            If j < K Then U(j) = 0.0
            If (j >= K) And (j <= NPI_1) Then U(j) = CDbl(j - K + 1)
            If (j > NPI_1) Then U(j) = CDbl(NPI_1 - K + 2)
        Next j
        '
        For j = 0 To NPI_1
            b0(j) = 0.0
            If ((ut >= U(j)) And (ut < U(j + 1))) Then b0(j) = 1.0
            'if ending
            If ((U(j) = 0.0) And (U(j + 1) = 0.0)) Then b0(j) = 0.0
        Next j
        '
        For k1 = 2 To K
            For j = 0 To NPI_1

                u1 = (ut - U(j)) * b0(j)
                den = U(j + k1 - 1) - U(j)
                If den = 0 Then
                    U2 = 0
                Else
                    U2 = u1 / den
                End If
                ' At j = NPI_1, b0(j+1) reads index NPI_1+1, which exists because b0 was
                ' dimensioned one past the last control point.
                den1 = (U(j + k1) - ut) * b0(j + 1)
                den2 = U(j + k1) - U(j + 1)
                If den2 = 0 Then
                    den12 = 0
                Else
                    den12 = den1 / den2
                End If
                bn(j) = U2 + den12
            Next j
            '
            For j = 0 To NPI_1
                b0(j) = bn(j)
            Next j
        Next k1
        '
        '------------------------------------------------------------------------------------
        Exit Sub
L0:
        Call ShowErrorMessage(Err.Description, "Sub B_Basis", "cGeometry.vb")
        Resume Next
    End Sub
    ''' <summary>
    ''' Samples M+1 points of a natural cubic spline that passes through every point of Pi, with the
    ''' points spaced at equal parameter steps of 1/NBI. Find_CCof supplies the per-segment
    ''' coefficients, and each sample evaluates the cubic of the segment it falls in.
    ''' </summary>
    Private Sub C_Spline(ByRef Pi() As CadPoint, ByRef Pc() As CadPoint)
        '------------------------------------------------------------------------------------
        '
        '   Cubic spline approximation
        '------------------------------------------------------------------------------------
        On Error GoTo L0
        '------------------------------------------------------------------------------------
        Dim NBI As Integer, i As Integer
        Dim M As Integer, L As Integer
        Dim u1 As Double, u2 As Double, u As Double
        Dim cof(,) As CadPoint

        NBI = UBound(Pi, 1) 'n-ordine della curva - order of the curve
        M = UBound(Pc, 1) 'numero di punti c.Bsp - number of Bspline c. points

        Call Find_CCof(Pi, NBI + 1, cof)
        Pc(0).X = Pi(0).X
        Pc(0).Y = Pi(0).Y

        For i = 1 To M - 1
            u = i / M
            ' L is the 1-based segment containing u, and u2 is the offset from that segment's
            ' start. For NBI = 4 and u = 0.3, L = 2, u1 = 0.25 and u2 = 0.05, so the point lies on
            ' the cubic from Pi(1) to Pi(2); the clamp keeps L within the NBI segments.
            L = Int(u * NBI) + 1
            If L > NBI Then L = NBI
            u1 = (L - 1) / NBI
            u2 = u - u1
            ' cof(1..4, L) are the constant, linear, quadratic and cubic coefficients in powers of
            ' u2.
            Pc(i).X = cof(4, L).X * (u2 ^ 3) + cof(3, L).X * (u2 ^ 2) + _
            cof(2, L).X * u2 + cof(1, L).X
            Pc(i).Y = cof(4, L).Y * (u2 ^ 3) + cof(3, L).Y * (u2 ^ 2) + _
            cof(2, L).Y * u2 + cof(1, L).Y
        Next i

        Pc(M).X = Pi(NBI).X
        Pc(M).Y = Pi(NBI).Y
        '------------------------------------------------------------------------------------
        Exit Sub
L0:
        Call ShowErrorMessage(Err.Description, "Sub C_Spline", "cGeometry.vb")
        Resume Next
    End Sub
    ''' <summary>
    ''' Like C_Spline, but interpolates Pi with a tension spline whose stiffness is VZ. Find_TCof
    ''' supplies one coefficient per point, and each segment mixes hyperbolic-sine terms with
    ''' straight-line terms.
    ''' </summary>
    Private Sub T_Spline(ByRef Pi() As CadPoint, ByVal VZ As Integer, ByRef Pc() As CadPoint)
        '------------------------------------------------------------------------------------
        '   In questa routine Pi = vertici del poligono Px = punti della spline
        '   VZ = valore sospensivo della tension spline
        '------------------------------------------------------------------------------------
        On Error GoTo L0
        '------------------------------------------------------------------------------------
        Dim NBI As Integer, M As Integer, i As Integer, L As Integer
        Dim e As Double, w As Double, u As Double, u1 As Double
        Dim u2 As Double, d As Double, d1 As Double, d2 As Double
        Dim cof() As CadPoint

        NBI = UBound(Pi, 1) 'n-ordine della curva - order of the curve
        M = UBound(Pc, 1) 'numero di punti c.Bsp - number of Bspline c. points

        w = VZ
        Call Find_TCof(Pi, NBI + 1, cof, w)
        Pc(0).X = Pi(0).X
        Pc(0).Y = Pi(0).Y
        ' e is the parameter length of one segment and u1 = sinh(w·e) is the shared denominator.
        ' u2 = 1/w² requires VZ to be nonzero.
        e = 1 / NBI
        u1 = Sinh(w * e)
        u2 = 1 / w / w
        For i = 1 To M - 1
            u = i / M
            L = Int(u * NBI) + 1
            If L > NBI Then L = NBI
            ' d and u become the distances from the sample to the end and to the start of segment
            ' L. At the segment start (u = 0, d = e) the sinh terms cancel the linear ones and the
            ' result is exactly Pi(L−1); at the end the result is Pi(L).
            d1 = (L - 1) / NBI
            d2 = L / NBI
            d = d2 - u
            u = u - d1
            ' cof(L) and cof(L+1) belong to the segment's start and end points, because Find_TCof
            ' stores the coefficient of point k at index k+1.
            Pc(i).X = cof(L).X * u2 * Sinh(w * d) / u1 + (Pi(L - 1).X - cof(L).X * u2) * d / e
            Pc(i).X = Pc(i).X + cof(L + 1).X * u2 * Sinh(w * u) / u1 + (Pi(L).X - cof(L + 1).X * u2) * u / e
            Pc(i).Y = cof(L).Y * u2 * Sinh(w * d) / u1 + (Pi(L - 1).Y - cof(L).Y * u2) * d / e
            Pc(i).Y = Pc(i).Y + cof(L + 1).Y * u2 * Sinh(w * u) / u1 + (Pi(L).Y - cof(L + 1).Y * u2) * u / e
        Next i

        Pc(M).X = Pi(NBI).X
        Pc(M).Y = Pi(NBI).Y
        '------------------------------------------------------------------------------------
        Exit Sub
L0:
        Call ShowErrorMessage(Err.Description, "Sub T_Spline", "cGeometry.vb")
        Resume Next
        '------------------------------------------------------------------------------------
    End Sub
    ''' <summary>
    ''' Sets up and solves the tridiagonal system for the tension-spline coefficients at the
    ''' interior points. It then stores each one an index higher, with zeros for the first and last
    ''' point.
    ''' </summary>
    Private Sub Find_TCof(ByRef Pi() As CadPoint, ByVal NPI As Integer, ByRef s() As CadPoint, ByVal z As Double)
        '------------------------------------------------------------------------------------
        '
        '   Tension Spline routine
        '------------------------------------------------------------------------------------
        On Error GoTo L0
        '------------------------------------------------------------------------------------
        Dim i As Integer
        Dim z1 As Double, z2 As Double, e As Double, e1 As Double, e2 As Double
        Dim a1(), B1(), C1() As Double, f() As CadPoint

        ReDim s(0 To NPI), f(0 To NPI)
        ReDim a1(0 To NPI), B1(0 To NPI), C1(0 To NPI)

        ' e is the uniform parameter step for NPI points. The three diagonal entries e1, e2 and e1
        ' depend only on the tension z and the step, so every row of the system is the same.
        e = 1 / (NPI - 1)

        z1 = z * e
        e1 = 1 / e - z / Sinh(z1)
        e2 = z * 2 * Cosh(z1) / Sinh(z1) - 2 / e

        For i = 1 To NPI - 2
            a1(i) = e1
            B1(i) = e2
            C1(i) = e1
        Next i

        ' The right side is the second difference of neighboring points, scaled by z²/e.
        z2 = z * z / e
        For i = 1 To NPI - 2
            f(i).X = (Pi(i + 1).X - 2 * Pi(i).X + Pi(i - 1).X) * z2
            f(i).Y = (Pi(i + 1).Y - 2 * Pi(i).Y + Pi(i - 1).Y) * z2
        Next i

        Call TRIDAG(a1, B1, C1, f, s, NPI - 2)
        ' TRIDAG leaves the interior solutions in s(1..NPI−2). This loop moves each one up by one
        ' index, walking from the top down so that no value is overwritten before it is moved,
        ' which puts the coefficient of point k at s(k+1).
        For i = 1 To NPI - 2
            s(NPI - i).X = s(NPI - 1 - i).X
            s(NPI - i).Y = s(NPI - 1 - i).Y
        Next i
        ' Indices 1 and NPI stand for the first and last point, and setting them to 0 is the
        ' natural end condition.
        s(1).X = 0
        s(NPI).X = 0
        s(1).Y = 0
        s(NPI).Y = 0
        '------------------------------------------------------------------------------------
        Exit Sub
L0:
        Call ShowErrorMessage(Err.Description, "Sub Find_TCof", "cGeometry.vb")
        Resume Next
        '------------------------------------------------------------------------------------

    End Sub
    ''' <summary>
    ''' Computes natural cubic spline coefficients for NPI points at uniform spacing. It solves the
    ''' 1-4-1 tridiagonal system for the second derivatives D at the interior points, then turns
    ''' each pair of D values into the four polynomial coefficients of one segment.
    ''' </summary>
    Private Sub Find_CCof(ByRef Pi() As CadPoint, ByVal NPI As Integer, ByRef cof(,) As CadPoint)

        On Error GoTo L0
        '------------------------------------------------------------------------------------
        'Cubic spline  routine
        '------------------------------------------------------------------------------------

        Dim z As Double, i As Integer
        Dim D() As CadPoint, f() As CadPoint
        Dim a1() As Double, B1() As Double, C1() As Double
        ' cof is indexed as (coefficient 1..4, segment 1..NPI−1), and index 0 on both axes is not
        ' used.
        ReDim cof(4, 0 To NPI), D(0 To NPI), f(0 To NPI)
        ReDim a1(0 To NPI), B1(0 To NPI), C1(0 To NPI)
        ' With 4 points, z = 1/3 and a 2×2 system gives the interior second derivatives. With 2
        ' points the system is empty, TRIDAG exits at once, and the segment becomes the straight
        ' line between the points.
        z = 1 / (NPI - 1)
        For i = 1 To NPI - 2
            a1(i) = 1
            B1(i) = 4
            C1(i) = 1
        Next i
        For i = 1 To NPI - 2
            f(i).X = 6 * (Pi(i + 1).X - 2 * Pi(i).X + Pi(i - 1).X) / z / z
            f(i).Y = 6 * (Pi(i + 1).Y - 2 * Pi(i).Y + Pi(i - 1).Y) / z / z
        Next

        Call TRIDAG(a1, B1, C1, f, D, NPI - 2)
        ' This is the same one-index shift as in Find_TCof, so D(k+1) ends up holding the second
        ' derivative at point k, with zeros at both ends.
        For i = 1 To NPI - 2
            D(NPI - i).X = D(NPI - 1 - i).X
            D(NPI - i).Y = D(NPI - 1 - i).Y
        Next i
        D(1).X = 0
        D(NPI).X = 0
        D(1).Y = 0
        D(NPI).Y = 0
        ' Segment i runs from Pi(i−1) to Pi(i) over length z, with value cof1 + cof2·t + cof3·t² +
        ' cof4·t³. cof3 is half the starting second derivative, and cof4 brings the second
        ' derivative to D(i+1) at t = z. cof2 is the chord slope, corrected so that the cubic ends
        ' exactly at Pi(i).
        For i = 1 To NPI - 1
            cof(4, i).X = (D(i + 1).X - D(i).X) / 6 / z
            cof(4, i).Y = (D(i + 1).Y - D(i).Y) / 6 / z
            cof(3, i).X = D(i).X / 2
            cof(3, i).Y = D(i).Y / 2
            cof(2, i).X = (Pi(i).X - Pi(i - 1).X) / z - (2 * D(i).X + D(i + 1).X) * z / 6
            cof(2, i).Y = (Pi(i).Y - Pi(i - 1).Y) / z - (2 * D(i).Y + D(i + 1).Y) * z / 6
            cof(1, i).X = Pi(i - 1).X
            cof(1, i).Y = Pi(i - 1).Y
        Next i

        Exit Sub
L0:
        Call ShowErrorMessage(Err.Description, "Sub Find_CCof", "cGeometry.vb")
        Resume Next
    End Sub
    ''' <summary>
    ''' Solves a tridiagonal system for X and Y together by forward elimination and back
    ''' substitution over rows 1..NPI_2. a is the sub-diagonal, B the diagonal, c the super-diagonal
    ''' and f the right side, and the solution goes into s(1..NPI_2).
    ''' </summary>
    Private Sub TRIDAG(ByRef a() As Double, ByRef B() As Double, ByRef c() As Double, ByRef f() As CadPoint, ByRef s() As CadPoint, ByVal NPI_2 As Integer)
        On Error GoTo L0
        Dim u As Double, i As Integer
        Dim bet() As Object

        ReDim bet(0 To NPI_2)

        ' A zero first pivot, or a zero pivot met later in the loop, ends the sub early, leaving
        ' in s only the rows already written.
        If (B(1) = 0) Then Exit Sub

        ' * * * * * * * * * * * * * * * * * * * *
        ' *   L'algoritmo e tratto dall'omonima  *
        ' *            routine contenuta         *
        ' *      in Numerical Recipes            *
        ' *                 cap. II.7*
        ' * * * * * * * * * * * * * * * * * * * *

        '------------------------------------------------------------------------------------
        u = B(1)
        s(1).X = f(1).X / u
        s(1).Y = f(1).Y / u
        For i = 2 To NPI_2
            ' bet(i) keeps the eliminated super-diagonal factor of the previous row, so that back
            ' substitution can undo it.
            bet(i) = c(i - 1) / u
            u = B(i) - a(i) * bet(i)
            If (u = 0) Then
                Exit Sub
            Else
                s(i).X = (f(i).X - a(i) * s(i - 1).X) / u
                s(i).Y = (f(i).Y - a(i) * s(i - 1).Y) / u
            End If
        Next i
        ' Back substitution runs upward from the second-to-last row, with each row subtracting bet
        ' times the row below it.
        For i = NPI_2 - 1 To 1 Step -1
            s(i).X = s(i).X - bet(i + 1) * s(i + 1).X
            s(i).Y = s(i).Y - bet(i + 1) * s(i + 1).Y
        Next i
        '------------------------------------------------------------------------------------
        Exit Sub
L0:
        Call ShowErrorMessage(Err.Description, "Sub TRIDAG", "cGeometry.vb")
        Resume Next
    End Sub
    ''' <summary>
    ''' Hyperbolic cosine from its exponential definition, used alongside Sinh in the tension-spline
    ''' formulas.
    ''' </summary>
    Private Function Cosh(ByVal z As Double) As Double
        On Error GoTo L0

        Cosh = (Math.Exp(z) + Math.Exp(-z)) / 2
        Exit Function
L0:
        Call ShowErrorMessage(Err.Description, "Function Cosh", "cGeometry.vb")
        Resume Next

    End Function
    ''' <summary>
    ''' Hyperbolic sine from its exponential definition; Sinh(0) is 0.
    ''' </summary>
    Private Function Sinh(ByVal z As Double) As Double
        On Error GoTo L0

        Sinh = (Math.Exp(z) - Math.Exp(-z)) / 2
        Exit Function
L0:
        Call ShowErrorMessage(Err.Description, "Function Sinh", "cGeometry.vb")
        Resume Next
    End Function
    '========================================================================================================  
    Private Function CreateLine(ByVal x1 As Double, ByVal y1 As Double, ByVal x2 As Double, ByVal y2 As Double) As CadLine
        On Error GoTo L0
        '----------------------------------------------------------------------------------------------------
        Dim line1 As New CadLine
        Dim P1 As New CadPoint, P2 As New CadPoint
        '----------------------------------------------------------------------------------------------------
        P1.X = x1 : P1.Y = y1
        P2.X = x2 : P2.Y = y2

        line1.P1 = P1
        line1.P2 = P2

        CreateLine = line1
        '
        '----------------------------------------------------------------------------------------------------
        Exit Function
L0:
        Call ShowErrorMessage(Err.Description, "Function CreateLine", "cGeometry.vb")
        Resume Next
        '----------------------------------------------------------------------------------------------------
    End Function
    ''' <summary>
    ''' Describes an ellipse by its two foci and one point on it. The focal distance is F = √(aR² −
    ''' bR²), the foci lie at the center ± F along X, and P1 is the end of the minor axis above the
    ''' center; for example, aR = 5 and bR = 3 give F = 4 and foci at xc ± 4.
    ''' </summary>
    Private Function CreateEllipse(ByVal xc As Double, ByVal yc As Double, ByVal aR As Double, ByVal bR As Double, ByVal Angle As Double) As CadEllipse
        On Error GoTo L0
        '----------------------------------------------------------------------------------------------------
        Dim EllipseSystem As New CadEllipse
        Dim P_1 As New CadPoint, P_2 As New CadPoint, P_b As New CadPoint
        Dim PC1 As New CadPoint
        Dim F As Double
        '---------------------Focal Distance = E Ellipse-------------------------------------

        EllipseSystem.Angle1 = 0
        EllipseSystem.Angle2 = 360
        EllipseSystem.NumPoints = 32
        ' When bR is equal to or larger than aR, F is 0 and both foci sit on the center.
        If (aR ^ 2 - bR ^ 2) > 0 Then
            F = Math.Sqrt(aR ^ 2 - bR ^ 2)
        Else
            F = 0
        End If
        P_1.X = xc - F : P_1.Y = yc
        P_2.X = xc + F : P_2.Y = yc
        P_b.X = xc : P_b.Y = yc + bR
        ' Rotation about the center is applied only when there is an angle and a nonzero focal
        ' distance, so with F = 0 the point P_b stays unrotated.
        If Angle <> 0 And F <> 0 Then
            PC1.X = xc : PC1.Y = yc
            P_1 = RotatePoint(P_1, PC1, Angle)
            P_2 = RotatePoint(P_2, PC1, Angle)
            P_b = RotatePoint(P_b, PC1, Angle)
        End If
        EllipseSystem.F1 = P_1
        EllipseSystem.F2 = P_2
        EllipseSystem.P1 = P_b

        CreateEllipse = EllipseSystem
        '----------------------------------------------------------------------------------------------------
        Exit Function
L0:
        Call ShowErrorMessage(Err.Description, "Function CreateEllipse", "cGeometry.vb")
        Resume Next
        '----------------------------------------------------------------------------------------------------
    End Function
    ''---------------------------------------------------------------------
    Public Function LineToEllipseIntersection(ByVal x1 As Double, ByVal y1 As Double, ByVal x2 As Double, ByVal y2 As Double, _
                    ByVal xc As Double, ByVal yc As Double, ByVal aR As Double, ByVal bR As Double, _
                    ByVal Angle As Double, ByRef fPointOnLine As Boolean, _
                    ByRef xRes() As Double, ByRef yRes() As Double) As Short
        On Error GoTo L0
        '---------------------------------------------------------------------------------------------------   
        Dim EllipseSystem As CadEllipse
        Dim Line0 As CadLine
        Dim PresultS() As CadPoint
        '---------------------------------------------------------------------------------------------------
        Dim i As Short
        Dim xi As Double, yi As Double
        Dim j As Short
        Dim NothinR As Short
        Dim Di As Double
        ' Both result arrays start with one unused slot, so a degenerate line (both ends equal)
        ' returns 0 with one-element arrays.
        ReDim xRes(0)
        ReDim yRes(0)
        If (x1 = x2) And (y1 = y2) Then Exit Function
        EllipseSystem = CreateEllipse(xc, yc, aR, bR, Angle)
        Line0 = CreateLine(x1, y1, x2, y2)
        '==================================================================
        '
        NothinR = LineEllipseIntersect(Line0, EllipseSystem, PresultS)
        ' Results are stored from index 1 and index 0 stays unused, so the arrays are sized one
        ' past the number of candidates.
        ReDim xRes(NothinR + 1)
        ReDim yRes(NothinR + 1)

        j = 0
        For i = CShort(1) To NothinR + 1
            Di = 0
            xi = PresultS(i - 1).X
            yi = PresultS(i - 1).Y
            oMath.CheckPointOnLine(x1, y1, x2, y2, xi, yi, Di)
            ' With fPointOnLine False every intersection is kept. With fPointOnLine True, only
            ' points for which CheckPointOnLine sets Di to 1 are kept.
            If (Di = 1) Or (fPointOnLine = False) Then
                j = j + 1
                xRes(j) = xi
                yRes(j) = yi
            End If
        Next i
        '---------------------------------------------------------------        
        ReDim Preserve xRes(j)
        ReDim Preserve yRes(j)

        LineToEllipseIntersection = j
        '
        '---------------------------------------------------------------------------------------------------
        Exit Function
L0:
        Call ShowErrorMessage(Err.Description, "Function LineToEllipseIntersection", "cGeometry.vb")
        Resume Next
        '---------------------------------------------------------------------------------------------------
    End Function
    '=============================================================================================

End Class
