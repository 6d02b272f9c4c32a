' Stand-in for devDept.Eyeshot, written from the program's callers (segments and intervals of devDept.Geometry).

Namespace devDept.Geometry

    ''' <summary>A segment from P0 to P1 in the XY plane (Point3D ends pass as their X, Y).</summary>
    Public Class Segment2D

        Private Const Eps As Double = 0.000000001

        Public Property P0 As Point2D
        Public Property P1 As Point2D

        Public Sub New(p0 As Point2D, p1 As Point2D)
            Me.P0 = p0
            Me.P1 = p1
        End Sub

        Public ReadOnly Property Length As Double
            Get
                Return Point2D.Distance(P0, P1)
            End Get
        End Property

        ''' <summary>The point at parameter t (0 = P0, 1 = P1; other values run on along the line).</summary>
        Public Function PointAt(t As Double) As Point2D
            Return New Point2D(P0.X + t * (P1.X - P0.X), P0.Y + t * (P1.Y - P0.Y))
        End Function

        ''' <summary>Parameter of the foot of the perpendicular from p on the line (0..1 inside the segment).</summary>
        Public Function ClosestPointTo(p As Point2D) As Double
            Dim dx As Double = P1.X - P0.X
            Dim dy As Double = P1.Y - P0.Y
            Dim len2 As Double = dx * dx + dy * dy
            If len2 = 0 Then Return 0
            Return ((p.X - P0.X) * dx + (p.Y - P0.Y) * dy) / len2
        End Function

        ''' <summary>Parameters s (on a) and t (on b) where the lines through a and b cross; False when parallel.</summary>
        Private Shared Function LineParameters(a As Segment2D, b As Segment2D, ByRef s As Double, ByRef t As Double) As Boolean
            Dim rX As Double = a.P1.X - a.P0.X, rY As Double = a.P1.Y - a.P0.Y
            Dim qX As Double = b.P1.X - b.P0.X, qY As Double = b.P1.Y - b.P0.Y
            Dim denom As Double = rX * qY - rY * qX
            Dim scale As Double = Math.Sqrt((rX * rX + rY * rY) * (qX * qX + qY * qY))
            If scale = 0 OrElse Math.Abs(denom) <= Eps * scale Then Return False
            Dim wX As Double = b.P0.X - a.P0.X, wY As Double = b.P0.Y - a.P0.Y
            s = (wX * qY - wY * qX) / denom
            t = (wX * rY - wY * rX) / denom
            Return True
        End Function

        ''' <summary>Crossing point of the two segments (ends included); False and Nothing when they do not meet.</summary>
        Public Shared Function Intersection(a As Segment2D, b As Segment2D, ByRef intersectionPoint As Point2D) As Boolean
            Dim s, t As Double
            intersectionPoint = Nothing
            If Not LineParameters(a, b, s, t) Then Return False
            If s < -Eps OrElse s > 1 + Eps OrElse t < -Eps OrElse t > 1 + Eps Then Return False
            intersectionPoint = a.PointAt(s)
            Return True
        End Function

        ''' <summary>Crossing point of the two infinite lines through the segments; False and Nothing when parallel.</summary>
        Public Shared Function IntersectionLine(a As Segment2D, b As Segment2D, ByRef intersectionPoint As Point2D) As Boolean
            Dim s, t As Double
            intersectionPoint = Nothing
            If Not LineParameters(a, b, s, t) Then Return False
            intersectionPoint = a.PointAt(s)
            Return True
        End Function

    End Class

    ''' <summary>A segment from P0 to P1 in space.</summary>
    Public Class Segment3D

        Friend ReadOnly P0 As Point3D
        Friend ReadOnly P1 As Point3D

        Public Sub New(p0 As Point3D, p1 As Point3D)
            Me.P0 = p0
            Me.P1 = p1
        End Sub

    End Class

    ''' <summary>A parameter range t0..t1 (a curve's Domain).</summary>
    Public Class Interval

        Public Property t0 As Double
        Public Property t1 As Double

        Friend Sub New(t0 As Double, t1 As Double)
            Me.t0 = t0
            Me.t1 = t1
        End Sub

        Public ReadOnly Property Length As Double
            Get
                Return t1 - t0
            End Get
        End Property

        Public ReadOnly Property Mid As Double
            Get
                Return (t0 + t1) / 2
            End Get
        End Property

        ''' <summary>The parameter at fraction f of the range (0 = t0, 1 = t1).</summary>
        Public Function ParameterAt(f As Double) As Double
            Return t0 + f * (t1 - t0)
        End Function

    End Class

End Namespace
