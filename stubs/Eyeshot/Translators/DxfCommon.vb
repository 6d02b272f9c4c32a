' Stand-in for devDept.Eyeshot, written from the program's callers: helpers shared by the small
' ASCII DXF reader (ReadAutodesk) and writer (WriteAutodesk): vector sums, the DXF "arbitrary
' axis" rule for object coordinate systems, AutoCAD colour index conversion and number format.
Imports System.Globalization

Namespace devDept.Eyeshot.Translators

    ''' <summary>A plain 3D vector for the DXF maths.</summary>
    Friend Structure DxfVec
        Public X As Double
        Public Y As Double
        Public Z As Double

        Public Sub New(ByVal x As Double, ByVal y As Double, ByVal z As Double)
            Me.X = x : Me.Y = y : Me.Z = z
        End Sub

        Public Shared Operator +(ByVal a As DxfVec, ByVal b As DxfVec) As DxfVec
            Return New DxfVec(a.X + b.X, a.Y + b.Y, a.Z + b.Z)
        End Operator

        Public Shared Operator -(ByVal a As DxfVec, ByVal b As DxfVec) As DxfVec
            Return New DxfVec(a.X - b.X, a.Y - b.Y, a.Z - b.Z)
        End Operator

        Public Shared Operator *(ByVal s As Double, ByVal a As DxfVec) As DxfVec
            Return New DxfVec(s * a.X, s * a.Y, s * a.Z)
        End Operator

        Public Function Dot(ByVal b As DxfVec) As Double
            Return X * b.X + Y * b.Y + Z * b.Z
        End Function

        Public Function Cross(ByVal b As DxfVec) As DxfVec
            Return New DxfVec(Y * b.Z - Z * b.Y, Z * b.X - X * b.Z, X * b.Y - Y * b.X)
        End Function

        Public Function Length() As Double
            Return Math.Sqrt(X * X + Y * Y + Z * Z)
        End Function

        Public Function Unit() As DxfVec
            Dim l As Double = Length()
            If l = 0 Then Return Me
            Return New DxfVec(X / l, Y / l, Z / l)
        End Function

        Public Shared Function FromPoint(ByVal p As devDept.Geometry.Point3D) As DxfVec
            If p Is Nothing Then Return New DxfVec(0, 0, 0)
            Return New DxfVec(p.X, p.Y, p.Z)
        End Function

        Public Function ToPoint() As devDept.Geometry.Point3D
            Return New devDept.Geometry.Point3D(X, Y, Z)
        End Function

        Public Function ToVector() As devDept.Geometry.Vector3D
            Return New devDept.Geometry.Vector3D(X, Y, Z)
        End Function
    End Structure

    ''' <summary>
    ''' The object coordinate system of a DXF entity with extrusion direction N, by the arbitrary
    ''' axis rule: its X axis is WY x N when N is near the world Z axis, WZ x N otherwise.
    ''' </summary>
    Friend Structure DxfOcs
        Public AxisX As DxfVec
        Public AxisY As DxfVec
        Public AxisZ As DxfVec

        Public Sub New(ByVal normal As DxfVec)
            Dim n As DxfVec = normal.Unit()
            If n.Length() = 0 Then n = New DxfVec(0, 0, 1)
            Dim ax As DxfVec
            If Math.Abs(n.X) < 1.0 / 64.0 AndAlso Math.Abs(n.Y) < 1.0 / 64.0 Then
                ax = New DxfVec(0, 1, 0).Cross(n).Unit()
            Else
                ax = New DxfVec(0, 0, 1).Cross(n).Unit()
            End If
            AxisX = ax
            AxisY = n.Cross(ax).Unit()
            AxisZ = n
        End Sub

        ''' <summary>OCS coordinates to world coordinates.</summary>
        Public Function ToWorld(ByVal x As Double, ByVal y As Double, ByVal z As Double) As DxfVec
            Return x * AxisX + y * AxisY + z * AxisZ
        End Function

        ''' <summary>World coordinates to OCS coordinates.</summary>
        Public Function ToOcs(ByVal w As DxfVec) As DxfVec
            Return New DxfVec(w.Dot(AxisX), w.Dot(AxisY), w.Dot(AxisZ))
        End Function

        Public ReadOnly Property IsWorldZ As Boolean
            Get
                Return Math.Abs(AxisZ.X) < 0.000000001 AndAlso Math.Abs(AxisZ.Y) < 0.000000001 AndAlso AxisZ.Z > 0
            End Get
        End Property
    End Structure

    Friend Module DxfUtil

        Friend Function ParseDouble(ByVal s As String) As Double
            Dim d As Double
            If Double.TryParse(s.Trim(), NumberStyles.Float, CultureInfo.InvariantCulture, d) Then Return d
            Return 0
        End Function

        Friend Function ParseInt(ByVal s As String) As Integer
            Dim i As Integer
            If Integer.TryParse(s.Trim(), NumberStyles.Integer, CultureInfo.InvariantCulture, i) Then Return i
            Return CInt(Math.Round(ParseDouble(s)))
        End Function

        Friend Function FormatDouble(ByVal d As Double) As String
            If Double.IsNaN(d) OrElse Double.IsInfinity(d) Then d = 0
            If Math.Abs(d) < 0.000000000001 Then d = 0
            Return d.ToString("0.0###########", CultureInfo.InvariantCulture)
        End Function

        ' The first nine AutoCAD colour indexes and the grey ramp 250-255.
        Private ReadOnly BaseColors As Integer(,) = {
            {0, 0, 0}, {255, 0, 0}, {255, 255, 0}, {0, 255, 0}, {0, 255, 255},
            {0, 0, 255}, {255, 0, 255}, {255, 255, 255}, {128, 128, 128}, {192, 192, 192}}
        Private ReadOnly Greys As Integer() = {51, 91, 132, 173, 214, 255}

        ''' <summary>
        ''' RGB of an AutoCAD colour index. 10-249 follow the index's pattern: tens give the hue
        ''' in 15 degree steps, the last digit the shade (even full colour, odd paler, darker as it
        ''' grows). Index 7 (white on a black screen) is given as black, the colour it prints as.
        ''' </summary>
        Friend Function AciToColor(ByVal aci As Integer) As Color
            aci = Math.Abs(aci)
            If aci = 7 Then Return Color.Black
            If aci >= 1 AndAlso aci <= 9 Then
                Return Color.FromArgb(BaseColors(aci, 0), BaseColors(aci, 1), BaseColors(aci, 2))
            End If
            If aci >= 250 AndAlso aci <= 255 Then
                Dim g As Integer = Greys(aci - 250)
                Return Color.FromArgb(g, g, g)
            End If
            If aci < 10 OrElse aci > 249 Then Return Color.Black
            Dim hue As Double = ((aci \ 10) - 1) * 15.0
            Dim shade As Integer = aci Mod 10
            Dim values As Double() = {1.0, 0.65, 0.5, 0.3, 0.15}
            Dim v As Double = values(shade \ 2)
            Dim s As Double = If(shade Mod 2 = 0, 1.0, 0.5)
            Return FromHsv(hue, s, v)
        End Function

        Private Function FromHsv(ByVal hue As Double, ByVal s As Double, ByVal v As Double) As Color
            Dim c As Double = v * s
            Dim hp As Double = hue / 60.0
            Dim x As Double = c * (1 - Math.Abs(hp Mod 2 - 1))
            Dim r As Double = 0, g As Double = 0, b As Double = 0
            Select Case Math.Floor(hp)
                Case 0 : r = c : g = x
                Case 1 : r = x : g = c
                Case 2 : g = c : b = x
                Case 3 : g = x : b = c
                Case 4 : r = x : b = c
                Case Else : r = c : b = x
            End Select
            Dim m As Double = v - c
            Return Color.FromArgb(CInt(Math.Round((r + m) * 255)), CInt(Math.Round((g + m) * 255)), CInt(Math.Round((b + m) * 255)))
        End Function

        ''' <summary>The AutoCAD colour index nearest to a colour (1-255; black and white give 7).</summary>
        Friend Function ColorToAci(ByVal c As Color) As Integer
            If (c.R = 0 AndAlso c.G = 0 AndAlso c.B = 0) OrElse (c.R = 255 AndAlso c.G = 255 AndAlso c.B = 255) Then Return 7
            Dim best As Integer = 7
            Dim bestDist As Double = Double.MaxValue
            For i As Integer = 1 To 255
                If i = 7 Then Continue For
                Dim a As Color = AciToColor(i)
                Dim d As Double = (CInt(a.R) - CInt(c.R)) ^ 2 + (CInt(a.G) - CInt(c.G)) ^ 2 + (CInt(a.B) - CInt(c.B)) ^ 2
                If d < bestDist Then
                    bestDist = d
                    best = i
                End If
            Next
            Return best
        End Function

    End Module

End Namespace
