' Replacement for the outside DoKerf.exe tool, which KERF (DraftingViewportLayout.56.vb) runs
' to offset one closed outline. The offset itself is handed on to the Clipper2 package.
'
' Command line, as KERF builds it:
'   DoKerf.exe JTROUND ETCLOSEDPOLYGON <miter limit> <arc tolerance> <distance> "<in>" "<out>" "<svg>"
' KERF sends 0 for the miter limit (0 means Clipper's default of 2) and 2 for the arc tolerance;
' distance and arc tolerance are in the file's integer units (thousandths). A negative distance
' shrinks the outline, a positive one grows it. No svg file is written.
'
' Input file (as KERF writes it): a line with the number of outlines, then for each outline a
' line with its point count and one "x,y" line per point.
' Output file (as KERF reads it): a line with the number of outlines, then for each outline a
' line with its point count and one "x,y" line per point, in the same integer units. KERF reads
' only the first outline, so the outlines are written largest first.
Imports System.Globalization
Imports System.IO
Imports System.Reflection
Imports System.Runtime.CompilerServices

Public Module Program

    Public Function Main(ByVal args As String()) As Integer
        AddHandler AppDomain.CurrentDomain.AssemblyResolve, AddressOf ResolveEmbedded
        Try
            Return Run(args)
        Catch ex As Exception
            Console.Error.WriteLine("DoKerf: " & ex.Message)
            Return 1
        End Try
    End Function

    ''' <summary>
    ''' Clipper2Lib.dll is carried inside this exe as a resource and loaded from there when it
    ''' is not found beside the exe.
    ''' </summary>
    Private Function ResolveEmbedded(ByVal sender As Object, ByVal e As ResolveEventArgs) As Assembly
        If New AssemblyName(e.Name).Name <> "Clipper2Lib" Then Return Nothing
        Using s As Stream = GetType(Program).Assembly.GetManifestResourceStream("Clipper2Lib.dll")
            If s Is Nothing Then Return Nothing
            Dim buffer(CInt(s.Length) - 1) As Byte
            Dim read As Integer = 0
            Do While read < buffer.Length
                Dim n As Integer = s.Read(buffer, read, buffer.Length - read)
                If n <= 0 Then Exit Do
                read += n
            Loop
            Return Assembly.Load(buffer)
        End Using
    End Function

    Private Function Run(ByVal args As String()) As Integer
        If args.Length < 7 Then
            Console.Error.WriteLine("usage: DoKerf JTROUND ETCLOSEDPOLYGON <miter limit> <arc tolerance> <distance> <in> <out> [<svg>]")
            Return 2
        End If

        Dim joinName As String = args(0).ToUpperInvariant()
        Dim endName As String = args(1).ToUpperInvariant()
        Dim miterLimit As Double = ParseNumber(args(2))
        Dim arcTolerance As Double = ParseNumber(args(3))
        Dim distance As Double = ParseNumber(args(4))
        Dim inFile As String = args(5)
        Dim outFile As String = args(6)

        If miterLimit <= 0 Then miterLimit = 2

        Dim outlines As List(Of Long(,)) = ReadOutlines(inFile)
        Dim result As List(Of Long(,)) = Offset(outlines, distance, joinName, endName, miterLimit, arcTolerance)
        WriteOutlines(outFile, result)
        Return 0
    End Function

    Private Function ParseNumber(ByVal s As String) As Double
        Return Double.Parse(s.Trim(), NumberStyles.Float, CultureInfo.InvariantCulture)
    End Function

    ''' <summary>
    ''' Reads the input file. Each outline is returned as an array (count, 2) of X and Y.
    ''' </summary>
    Private Function ReadOutlines(ByVal fileName As String) As List(Of Long(,))
        Dim lines As New List(Of String)
        For Each line As String In File.ReadAllLines(fileName)
            If line.Trim() <> "" Then lines.Add(line.Trim())
        Next

        Dim outlines As New List(Of Long(,))
        If lines.Count = 0 Then Return outlines
        Dim pos As Integer = 0
        Dim nOutlines As Integer = CInt(ParseNumber(lines(pos))) : pos += 1
        For k As Integer = 1 To nOutlines
            If pos >= lines.Count Then Exit For
            Dim np As Integer = CInt(ParseNumber(lines(pos))) : pos += 1
            Dim pts(np - 1, 1) As Long
            Dim got As Integer = 0
            Do While got < np And pos < lines.Count
                Dim parts As String() = lines(pos).Split(","c)
                pos += 1
                If parts.Length = 2 Then
                    pts(got, 0) = CLng(Math.Round(ParseNumber(parts(0))))
                    pts(got, 1) = CLng(Math.Round(ParseNumber(parts(1))))
                    got += 1
                End If
            Loop
            If got < np Then
                Dim trimmed(got - 1, 1) As Long
                For i As Integer = 0 To got - 1
                    trimmed(i, 0) = pts(i, 0) : trimmed(i, 1) = pts(i, 1)
                Next
                pts = trimmed
            End If
            outlines.Add(pts)
        Next
        Return outlines
    End Function

    ''' <summary>
    ''' Hands the outlines on to Clipper2's InflatePaths. Kept in its own method so the Clipper2
    ''' assembly is asked for only after the resolve handler is in place.
    ''' </summary>
    <MethodImpl(MethodImplOptions.NoInlining)>
    Private Function Offset(ByVal outlines As List(Of Long(,)), ByVal distance As Double, ByVal joinName As String, ByVal endName As String, ByVal miterLimit As Double, ByVal arcTolerance As Double) As List(Of Long(,))
        Dim paths As New Clipper2Lib.Paths64()
        For Each pts As Long(,) In outlines
            Dim path As New Clipper2Lib.Path64()
            For i As Integer = 0 To pts.GetLength(0) - 1
                path.Add(New Clipper2Lib.Point64(pts(i, 0), pts(i, 1)))
            Next
            If path.Count > 0 Then paths.Add(path)
        Next

        Dim joinType As Clipper2Lib.JoinType
        Select Case joinName
            Case "JTSQUARE" : joinType = Clipper2Lib.JoinType.Square
            Case "JTMITER" : joinType = Clipper2Lib.JoinType.Miter
            Case "JTBEVEL" : joinType = Clipper2Lib.JoinType.Bevel
            Case Else : joinType = Clipper2Lib.JoinType.Round
        End Select

        Dim endType As Clipper2Lib.EndType
        Select Case endName
            Case "ETCLOSEDLINE" : endType = Clipper2Lib.EndType.Joined
            Case "ETOPENBUTT" : endType = Clipper2Lib.EndType.Butt
            Case "ETOPENSQUARE" : endType = Clipper2Lib.EndType.Square
            Case "ETOPENROUND" : endType = Clipper2Lib.EndType.Round
            Case Else : endType = Clipper2Lib.EndType.Polygon
        End Select

        Dim solution As Clipper2Lib.Paths64 = Clipper2Lib.Clipper.InflatePaths(paths, distance, joinType, endType, miterLimit, arcTolerance)

        ' Largest outline first, since KERF reads only the first one.
        Dim ordered As List(Of Clipper2Lib.Path64) = solution.OrderByDescending(Function(p) Math.Abs(Clipper2Lib.Clipper.Area(p))).ToList()

        Dim result As New List(Of Long(,))
        For Each p As Clipper2Lib.Path64 In ordered
            Dim pts(p.Count - 1, 1) As Long
            For i As Integer = 0 To p.Count - 1
                pts(i, 0) = p(i).X
                pts(i, 1) = p(i).Y
            Next
            result.Add(pts)
        Next
        Return result
    End Function

    Private Sub WriteOutlines(ByVal fileName As String, ByVal outlines As List(Of Long(,)))
        Using w As New StreamWriter(fileName, False)
            w.WriteLine(outlines.Count.ToString(CultureInfo.InvariantCulture))
            For Each pts As Long(,) In outlines
                w.WriteLine(pts.GetLength(0).ToString(CultureInfo.InvariantCulture))
                For i As Integer = 0 To pts.GetLength(0) - 1
                    w.WriteLine(pts(i, 0).ToString(CultureInfo.InvariantCulture) & "," & pts(i, 1).ToString(CultureInfo.InvariantCulture))
                Next
            Next
        End Using
    End Sub

End Module
