' Stand-in for devDept.Eyeshot, written from the program's callers: ReadAutodesk, a small ASCII
' DXF reader. It reads the LAYER table (name, colour, on/off) and, from the ENTITIES section,
' LINE, POINT, CIRCLE, ARC, ELLIPSE, LWPOLYLINE, POLYLINE/VERTEX (2D and 3D), SPLINE, TEXT and
' MTEXT. Blocks, inserts, dimensions, hatches, meshes and binary DXF/DWG files are not read.
'
' Which entities the program gets:
'   LINE -> Line; POINT -> Point; CIRCLE -> Circle; ARC -> Arc (counter-clockwise about its
'   extrusion direction); ELLIPSE -> Ellipse, or EllipticalArc when it is not whole; circles,
'   arcs and ellipses whose extrusion direction is -Z (mirrored) are made about +Z instead;
'   LWPOLYLINE / 2D and 3D POLYLINE without bulges -> one LinearPath (a closed one repeats its
'   first vertex at the end, so the program's shape finding sees it closed);
'   LWPOLYLINE / 2D POLYLINE with bulges -> one Line per straight segment and one Arc per bulged
'   one (the program's G-code job selects only Line, Arc, Circle and LinearPath entities and
'   chains them into outlines);
'   SPLINE -> LinearPath through points of the evaluated (rational) B-spline (of the cubic spline
'   through its fit points when it has only those), or along its control points when it cannot
'   be evaluated;
'   TEXT / MTEXT -> Text (MTEXT formatting codes removed).
' Each entity takes the layer name of group 8; a colour of group 62 (not BYLAYER/BYBLOCK) gives it
' that colour by entity, otherwise its colour goes by layer.
Imports System.IO
Imports System.Text
Imports devDept.Eyeshot.Entities
Imports devDept.Geometry

Namespace devDept.Eyeshot.Translators

    Public Class ReadAutodesk
        Inherits ReadFileAsync

        ''' <summary>
        ''' The options and flag arguments are ignored in this stub and only the file name is kept;
        ''' Eyeshot's ReadAutodesk acts on its further constructor arguments.
        ''' </summary>
        Public Sub New(ByVal fileName As String, Optional ByVal options As Object = Nothing, Optional ByVal flag As Boolean = False)
            MyBase.New(fileName)
        End Sub

        Friend Overrides Sub ReadNow()
            Dim reader As New DxfReader()
            reader.Read(FileName)
            ' Only layers are handed back here besides the entities; Eyeshot's reader also fills
            ' the drawing's blocks, line types and text styles.
            ReadLayers = reader.Layers
            SetEntities(reader.Result.ToArray())
        End Sub

    End Class

    ''' <summary>One DXF record: an entity or table entry with its group codes and values.</summary>
    Friend Class DxfRecord
        Friend ReadOnly Type As String
        Friend ReadOnly Codes As New List(Of Integer)
        Friend ReadOnly Values As New List(Of String)
        Friend ReadOnly Children As New List(Of DxfRecord)

        Friend Sub New(ByVal type As String)
            Me.Type = type
        End Sub

        Friend Function Has(ByVal code As Integer) As Boolean
            Return Codes.IndexOf(code) >= 0
        End Function

        Friend Function GetString(ByVal code As Integer, ByVal defaultValue As String) As String
            Dim i As Integer = Codes.IndexOf(code)
            If i < 0 Then Return defaultValue
            Return Values(i)
        End Function

        Friend Function GetDouble(ByVal code As Integer, ByVal defaultValue As Double) As Double
            Dim i As Integer = Codes.IndexOf(code)
            If i < 0 Then Return defaultValue
            Return ParseDouble(Values(i))
        End Function

        Friend Function GetInt(ByVal code As Integer, ByVal defaultValue As Integer) As Integer
            Dim i As Integer = Codes.IndexOf(code)
            If i < 0 Then Return defaultValue
            Return ParseInt(Values(i))
        End Function

        Friend Function GetPoint(ByVal code As Integer) As DxfVec
            Return New DxfVec(GetDouble(code, 0), GetDouble(code + 10, 0), GetDouble(code + 20, 0))
        End Function

        Friend Function GetNormal() As DxfVec
            Return New DxfVec(GetDouble(210, 0), GetDouble(220, 0), GetDouble(230, 1))
        End Function

        ''' <summary>All values of one group code, in file order.</summary>
        Friend Function GetAll(ByVal code As Integer) As List(Of String)
            Dim list As New List(Of String)
            For i As Integer = 0 To Codes.Count - 1
                If Codes(i) = code Then list.Add(Values(i))
            Next
            Return list
        End Function

        ''' <summary>Points given as repeated x/y/z groups (code, code+10, code+20), in file order.</summary>
        Friend Function GetPoints(ByVal code As Integer) As List(Of DxfVec)
            Dim list As New List(Of DxfVec)
            For i As Integer = 0 To Codes.Count - 1
                If Codes(i) = code Then
                    list.Add(New DxfVec(ParseDouble(Values(i)), 0, 0))
                ElseIf Codes(i) = code + 10 AndAlso list.Count > 0 Then
                    Dim p As DxfVec = list(list.Count - 1) : p.Y = ParseDouble(Values(i)) : list(list.Count - 1) = p
                ElseIf Codes(i) = code + 20 AndAlso list.Count > 0 Then
                    Dim p As DxfVec = list(list.Count - 1) : p.Z = ParseDouble(Values(i)) : list(list.Count - 1) = p
                End If
            Next
            Return list
        End Function
    End Class

    ''' <summary>The ASCII DXF parser behind ReadAutodesk.</summary>
    Friend Class DxfReader

        Friend ReadOnly Result As New List(Of Entity)
        Friend ReadOnly Layers As New List(Of Layer)

        Private ReadOnly layerNames As New HashSet(Of String)(StringComparer.OrdinalIgnoreCase)

        Private codes As New List(Of Integer)
        Private values As New List(Of String)

        Friend Sub Read(ByVal fileName As String)
            If Not File.Exists(fileName) Then Return
            Dim bytes As Byte() = File.ReadAllBytes(fileName)
            ' A binary DXF gives no entities and no layers in this stub, while Eyeshot's
            ' ReadAutodesk reads binary DXF as well as ASCII DXF and DWG drawings.
            If bytes.Length >= 18 AndAlso Encoding.ASCII.GetString(bytes, 0, 18) = "AutoCAD Binary DXF" Then Return
            Dim text As String = DecodeText(bytes)
            Dim lines As String() = text.Split(New String() {vbCrLf, vbLf, vbCr}, StringSplitOptions.None)
            For i As Integer = 0 To lines.Length - 2 Step 2
                Dim c As Integer
                If Not Integer.TryParse(lines(i).Trim(), c) Then Exit For
                codes.Add(c)
                values.Add(lines(i + 1))
            Next

            Dim pos As Integer = 0
            Do While pos < codes.Count
                If codes(pos) = 0 AndAlso values(pos).Trim() = "SECTION" AndAlso pos + 1 < codes.Count Then
                    Dim name As String = values(pos + 1).Trim().ToUpperInvariant()
                    pos = ReadSection(name, pos + 2)
                Else
                    pos += 1
                End If
            Loop
        End Sub

        ''' <summary>DXF text before R2007 is in the Windows code page; R2007 and later in UTF-8.</summary>
        Private Shared Function DecodeText(ByVal bytes As Byte()) As String
            Try
                Return New UTF8Encoding(False, True).GetString(bytes)
            Catch ex As DecoderFallbackException
            End Try
            Try
                Return Encoding.GetEncoding(1252).GetString(bytes)
            Catch ex As Exception
                Return Encoding.GetEncoding(28591).GetString(bytes)
            End Try
        End Function

        ''' <summary>Reads the records of one section; returns the position after its ENDSEC.</summary>
        Private Function ReadSection(ByVal name As String, ByVal pos As Integer) As Integer
            Dim records As New List(Of DxfRecord)
            Dim current As DxfRecord = Nothing
            Do While pos < codes.Count
                If codes(pos) = 0 Then
                    Dim type As String = values(pos).Trim().ToUpperInvariant()
                    If type = "ENDSEC" OrElse type = "EOF" Then
                        pos += 1
                        Exit Do
                    End If
                    current = New DxfRecord(type)
                    records.Add(current)
                ElseIf current IsNot Nothing Then
                    current.Codes.Add(codes(pos))
                    current.Values.Add(values(pos))
                End If
                pos += 1
            Loop

            ' Only LAYER table entries and the ENTITIES section are used; the BLOCKS section is
            ' read past and dropped, whereas Eyeshot's reader loads block definitions.
            Select Case name
                Case "TABLES"
                    For Each r As DxfRecord In records
                        If r.Type = "LAYER" AndAlso r.Has(2) Then AddLayer(r)
                    Next
                Case "ENTITIES"
                    ReadEntities(records)
            End Select
            Return pos
        End Function

        Private Sub AddLayer(ByVal r As DxfRecord)
            Dim name As String = DecodeUnicode(r.GetString(2, "0").Trim())
            If layerNames.Contains(name) Then Return
            Dim aci As Integer = r.GetInt(62, 7)
            Dim frozen As Boolean = (r.GetInt(70, 0) And 1) <> 0
            Dim visible As Boolean = aci >= 0 AndAlso Not frozen
            If aci = 0 Then aci = 7
            layerNames.Add(name)
            Layers.Add(New Layer(name, AciToColor(aci), visible))
        End Sub

        Private Sub ReadEntities(ByVal records As List(Of DxfRecord))
            Dim i As Integer = 0
            Do While i < records.Count
                Dim r As DxfRecord = records(i)
                i += 1
                If r.Type = "POLYLINE" Then
                    ' The VERTEX records up to SEQEND belong to the polyline.
                    Do While i < records.Count
                        Dim v As DxfRecord = records(i)
                        If v.Type = "VERTEX" Then
                            r.Children.Add(v)
                            i += 1
                        ElseIf v.Type = "SEQEND" Then
                            i += 1
                            Exit Do
                        Else
                            Exit Do
                        End If
                    Loop
                End If
                ReadEntity(r)
            Loop
        End Sub

        Private Sub ReadEntity(ByVal r As DxfRecord)
            Dim made As New List(Of Entity)
            ' Record types with no case here, among them INSERT, DIMENSION, HATCH, SOLID and
            ' 3DFACE, give no entity in this stub; Eyeshot's reader converts them into block
            ' references, dimensions, hatches and faces.
            Select Case r.Type
                Case "LINE"
                    made.Add(New Line(r.GetPoint(10).ToPoint(), r.GetPoint(11).ToPoint()))
                Case "POINT"
                    made.Add(New Global.devDept.Eyeshot.Entities.Point(r.GetPoint(10).ToPoint()))
                Case "CIRCLE"
                    Dim radius As Double = r.GetDouble(40, 0)
                    If radius > 0 Then
                        Dim ocs As New DxfOcs(r.GetNormal())
                        Dim c As DxfVec = r.GetPoint(10)
                        Dim cw As DxfVec = ocs.ToWorld(c.X, c.Y, c.Z)
                        made.Add(New Circle(OcsPlane(ocs, cw), cw.ToPoint(), radius))
                    End If
                Case "ARC"
                    Dim radius As Double = r.GetDouble(40, 0)
                    If radius > 0 Then
                        Dim ocs As New DxfOcs(r.GetNormal())
                        Dim c As DxfVec = r.GetPoint(10)
                        Dim cw As DxfVec = ocs.ToWorld(c.X, c.Y, c.Z)
                        Dim a0 As Double = r.GetDouble(50, 0) * Math.PI / 180.0
                        Dim a1 As Double = r.GetDouble(51, 360) * Math.PI / 180.0
                        made.Add(MakeArc(ocs, cw, radius, a0, a1))
                    End If
                Case "ELLIPSE"
                    Dim e As Entity = ReadEllipse(r)
                    If e IsNot Nothing Then made.Add(e)
                Case "LWPOLYLINE"
                    ReadLwPolyline(r, made)
                Case "POLYLINE"
                    ReadPolyline(r, made)
                Case "SPLINE"
                    Dim e As Entity = ReadSpline(r)
                    If e IsNot Nothing Then made.Add(e)
                Case "TEXT"
                    Dim e As Entity = ReadText(r)
                    If e IsNot Nothing Then made.Add(e)
                Case "MTEXT"
                    Dim e As Entity = ReadMText(r)
                    If e IsNot Nothing Then made.Add(e)
            End Select
            If made.Count = 0 Then Return

            Dim layerName As String = DecodeUnicode(r.GetString(8, "0").Trim())
            If layerName = "" Then layerName = "0"
            If Not layerNames.Contains(layerName) Then
                layerNames.Add(layerName)
                Layers.Add(New Layer(layerName, Color.Black, True))
            End If
            Dim aci As Integer = r.GetInt(62, 256)
            For Each ent As Entity In made
                ent.LayerName = layerName
                If aci >= 1 AndAlso aci <= 255 Then
                    ent.ColorMethod = colorMethodType.byEntity
                    ent.Color = AciToColor(aci)
                Else
                    ent.ColorMethod = colorMethodType.byLayer
                End If
                Result.Add(ent)
            Next
        End Sub

        ''' <summary>
        ''' The plane of an OCS, placed at a world point. An OCS looking down the world Z axis (a
        ''' mirrored one) gives the world XY plane, so circles and arcs drawn in plan keep the +Z normal.
        ''' </summary>
        Private Shared Function OcsPlane(ByVal ocs As DxfOcs, ByVal origin As DxfVec) As Plane
            If IsMinusZ(ocs.AxisZ) Then
                Return New Plane(origin.ToPoint(), New DxfVec(1, 0, 0).ToVector(), New DxfVec(0, 1, 0).ToVector())
            End If
            Return New Plane(origin.ToPoint(), ocs.AxisX.ToVector(), ocs.AxisY.ToVector())
        End Function

        Private Shared Function IsMinusZ(ByVal n As DxfVec) As Boolean
            Return Math.Abs(n.X) < 0.000000001 AndAlso Math.Abs(n.Y) < 0.000000001 AndAlso n.Z < 0
        End Function

        ''' <summary>
        ''' A counter-clockwise arc (about the OCS Z axis) from angle a0 to angle a1, in radians. In a
        ''' mirrored OCS (Z axis down) the same arc is made counter-clockwise about +Z, from its end
        ''' to its start.
        ''' </summary>
        Private Shared Function MakeArc(ByVal ocs As DxfOcs, ByVal centerWorld As DxfVec, ByVal radius As Double, ByVal a0 As Double, ByVal a1 As Double) As Arc
            If IsMinusZ(ocs.AxisZ) Then
                Dim s As DxfVec = Math.Cos(a0) * ocs.AxisX + Math.Sin(a0) * ocs.AxisY
                Dim e As DxfVec = Math.Cos(a1) * ocs.AxisX + Math.Sin(a1) * ocs.AxisY
                Dim b0 As Double = Math.Atan2(e.Y, e.X), b1 As Double = Math.Atan2(s.Y, s.X)
                Dim sweep As Double = a1 - a0
                Do While sweep <= 0
                    sweep += 2 * Math.PI
                Loop
                If sweep > 2 * Math.PI - 0.000000001 Then b1 = b0 + 2 * Math.PI
                Return New Arc(OcsPlane(ocs, centerWorld), centerWorld.ToPoint(), radius, b0, b1)
            End If
            Do While a1 <= a0
                a1 += 2 * Math.PI
            Loop
            Do While a1 - a0 > 2 * Math.PI + 0.000000001
                a1 -= 2 * Math.PI
            Loop
            Return New Arc(OcsPlane(ocs, centerWorld), centerWorld.ToPoint(), radius, a0, a1)
        End Function

        Private Function ReadEllipse(ByVal r As DxfRecord) As Entity
            Dim center As DxfVec = r.GetPoint(10)
            Dim major As DxfVec = r.GetPoint(11)
            Dim normal As DxfVec = r.GetNormal().Unit()
            Dim ratio As Double = r.GetDouble(40, 1)
            Dim rx As Double = major.Length()
            If rx = 0 OrElse ratio <= 0 Then Return Nothing
            Dim ry As Double = rx * ratio
            Dim ax As DxfVec = major.Unit()
            ' A mirrored ellipse (normal down the world Z axis) is made about +Z, running the other way.
            Dim mirrored As Boolean = IsMinusZ(normal)
            If mirrored Then normal = New DxfVec(0, 0, 1)
            Dim ay As DxfVec = normal.Cross(ax).Unit()
            Dim pl As New Plane(center.ToPoint(), ax.ToVector(), ay.ToVector())
            Dim t0 As Double = r.GetDouble(41, 0)
            Dim t1 As Double = r.GetDouble(42, 2 * Math.PI)
            Do While t1 <= t0
                t1 += 2 * Math.PI
            Loop
            If Math.Abs(t1 - t0 - 2 * Math.PI) < 0.000001 OrElse t1 - t0 > 2 * Math.PI Then
                Return New Ellipse(pl, center.ToPoint(), rx, ry)
            End If
            Dim ayFile As DxfVec = If(mirrored, -1.0 * ay, ay)
            Dim p0 As DxfVec = center + (rx * Math.Cos(t0)) * ax + (ry * Math.Sin(t0)) * ayFile
            Dim p1 As DxfVec = center + (rx * Math.Cos(t1)) * ax + (ry * Math.Sin(t1)) * ayFile
            If mirrored Then Return New EllipticalArc(pl, center.ToPoint(), rx, ry, p1.ToPoint(), p0.ToPoint(), True)
            Return New EllipticalArc(pl, center.ToPoint(), rx, ry, p0.ToPoint(), p1.ToPoint(), True)
        End Function

        Private Sub ReadLwPolyline(ByVal r As DxfRecord, ByVal made As List(Of Entity))
            Dim pts As New List(Of DxfVec)
            Dim bulges As New List(Of Double)
            For i As Integer = 0 To r.Codes.Count - 1
                Select Case r.Codes(i)
                    Case 10
                        pts.Add(New DxfVec(ParseDouble(r.Values(i)), 0, 0))
                        bulges.Add(0)
                    Case 20
                        If pts.Count > 0 Then
                            Dim p As DxfVec = pts(pts.Count - 1) : p.Y = ParseDouble(r.Values(i)) : pts(pts.Count - 1) = p
                        End If
                    Case 42
                        If bulges.Count > 0 Then bulges(bulges.Count - 1) = ParseDouble(r.Values(i))
                End Select
            Next
            Dim elevation As Double = r.GetDouble(38, 0)
            For i As Integer = 0 To pts.Count - 1
                Dim p As DxfVec = pts(i) : p.Z = elevation : pts(i) = p
            Next
            Dim closed As Boolean = (r.GetInt(70, 0) And 1) <> 0
            MakePolyline(New DxfOcs(r.GetNormal()), pts, bulges, closed, made)
        End Sub

        Private Sub ReadPolyline(ByVal r As DxfRecord, ByVal made As List(Of Entity))
            ' POLYLINE records flagged as polygon or polyface meshes give no entity in this stub,
            ' whereas Eyeshot's reader turns them into mesh entities.
            Dim flags As Integer = r.GetInt(70, 0)
            ' Polygon meshes (16) and polyface meshes (64) are not outlines.
            If (flags And (16 Or 64)) <> 0 Then Return
            Dim is3D As Boolean = (flags And 8) <> 0
            Dim closed As Boolean = (flags And 1) <> 0
            Dim elevation As Double = r.GetDouble(30, 0)
            Dim pts As New List(Of DxfVec)
            Dim bulges As New List(Of Double)
            For Each v As DxfRecord In r.Children
                ' Spline frame control points (16) are not on the curve.
                If (v.GetInt(70, 0) And 16) <> 0 Then Continue For
                Dim p As DxfVec = v.GetPoint(10)
                If Not is3D Then p.Z = elevation
                pts.Add(p)
                bulges.Add(If(is3D, 0, v.GetDouble(42, 0)))
            Next
            Dim ocs As DxfOcs = If(is3D, New DxfOcs(New DxfVec(0, 0, 1)), New DxfOcs(r.GetNormal()))
            MakePolyline(ocs, pts, bulges, closed, made)
        End Sub

        ''' <summary>
        ''' A polyline given in OCS coordinates: one LinearPath when it has no bulges, otherwise a
        ''' Line or Arc per segment.
        ''' </summary>
        Private Shared Sub MakePolyline(ByVal ocs As DxfOcs, ByVal pts As List(Of DxfVec), ByVal bulges As List(Of Double), ByVal closed As Boolean, ByVal made As List(Of Entity))
            If pts.Count = 0 Then Return
            Dim hasBulge As Boolean = False
            For Each b As Double In bulges
                If Math.Abs(b) > 0.000000001 Then hasBulge = True
            Next

            If Not hasBulge Then
                Dim world As New List(Of Point3D)
                For Each p As DxfVec In pts
                    world.Add(ocs.ToWorld(p.X, p.Y, p.Z).ToPoint())
                Next
                If closed AndAlso pts.Count > 1 AndAlso (pts(0) - pts(pts.Count - 1)).Length() > 0.000000001 Then
                    world.Add(ocs.ToWorld(pts(0).X, pts(0).Y, pts(0).Z).ToPoint())
                End If
                If world.Count = 1 Then
                    made.Add(New Global.devDept.Eyeshot.Entities.Point(world(0)))
                Else
                    made.Add(New LinearPath(world.ToArray()))
                End If
                Return
            End If

            Dim n As Integer = pts.Count
            Dim segments As Integer = If(closed, n, n - 1)
            For i As Integer = 0 To segments - 1
                Dim p0 As DxfVec = pts(i)
                Dim p1 As DxfVec = pts((i + 1) Mod n)
                Dim chord As Double = Math.Sqrt((p1.X - p0.X) ^ 2 + (p1.Y - p0.Y) ^ 2)
                If chord < 0.000000001 Then Continue For
                Dim b As Double = bulges(i)
                If Math.Abs(b) <= 0.000000001 Then
                    made.Add(New Line(ocs.ToWorld(p0.X, p0.Y, p0.Z).ToPoint(), ocs.ToWorld(p1.X, p1.Y, p1.Z).ToPoint()))
                Else
                    ' Centre on the left of the chord for a positive bulge (counter-clockwise arc).
                    Dim ux As Double = (p1.X - p0.X) / chord, uy As Double = (p1.Y - p0.Y) / chord
                    Dim h As Double = (chord / 2) * (1 - b * b) / (2 * b)
                    Dim cx As Double = (p0.X + p1.X) / 2 - uy * h
                    Dim cy As Double = (p0.Y + p1.Y) / 2 + ux * h
                    Dim radius As Double = Math.Sqrt((p0.X - cx) ^ 2 + (p0.Y - cy) ^ 2)
                    Dim a0 As Double = Math.Atan2(p0.Y - cy, p0.X - cx)
                    Dim a1 As Double = Math.Atan2(p1.Y - cy, p1.X - cx)
                    Dim cw As DxfVec = ocs.ToWorld(cx, cy, p0.Z)
                    If b > 0 Then
                        made.Add(MakeArc(ocs, cw, radius, a0, a1))
                    Else
                        made.Add(MakeArc(ocs, cw, radius, a1, a0))
                    End If
                End If
            Next
        End Sub

        ''' <summary>
        ''' A SPLINE comes back as a LinearPath of sampled points in this stub, not as the NURBS
        ''' Curve entity that Eyeshot's reader builds from the control points, knots and weights.
        ''' </summary>
        Private Function ReadSpline(ByVal r As DxfRecord) As Entity
            Dim flags As Integer = r.GetInt(70, 0)
            Dim degree As Integer = r.GetInt(71, 3)
            Dim knots As New List(Of Double)
            For Each s As String In r.GetAll(40)
                knots.Add(ParseDouble(s))
            Next
            Dim weights As New List(Of Double)
            For Each s As String In r.GetAll(41)
                weights.Add(ParseDouble(s))
            Next
            Dim ctrl As List(Of DxfVec) = r.GetPoints(10)
            Dim fit As List(Of DxfVec) = r.GetPoints(11)

            Dim pts As List(Of DxfVec) = Nothing
            If degree >= 1 AndAlso ctrl.Count > degree AndAlso knots.Count = ctrl.Count + degree + 1 Then
                pts = EvaluateSpline(degree, knots, ctrl, weights)
            End If
            If (pts Is Nothing OrElse pts.Count < 2) AndAlso fit.Count >= 2 Then
                ' Only fit points: the cubic spline through them.
                Dim fitPoints As New List(Of Point3D)
                For Each p As DxfVec In fit
                    fitPoints.Add(p.ToPoint())
                Next
                Dim c As Curve = Curve.CubicSplineInterpolation(fitPoints)
                If c IsNot Nothing AndAlso c.ControlPoints IsNot Nothing AndAlso c.KnotVector IsNot Nothing Then
                    Dim cps As New List(Of DxfVec), ws As New List(Of Double)
                    For Each cp As Point4D In c.ControlPoints
                        cps.Add(New DxfVec(cp.X, cp.Y, cp.Z))
                        ws.Add(cp.W)
                    Next
                    If c.Degree >= 1 AndAlso cps.Count > c.Degree AndAlso c.KnotVector.Length = cps.Count + c.Degree + 1 Then
                        pts = EvaluateSpline(c.Degree, New List(Of Double)(c.KnotVector), cps, ws)
                    End If
                End If
                If pts Is Nothing OrElse pts.Count < 2 Then pts = fit
            End If
            If pts Is Nothing OrElse pts.Count < 2 Then pts = ctrl
            If pts.Count < 2 Then Return Nothing

            Dim world As New List(Of Point3D)
            For Each p As DxfVec In pts
                world.Add(p.ToPoint())
            Next
            If (flags And 1) <> 0 AndAlso (pts(0) - pts(pts.Count - 1)).Length() > 0.000000001 Then
                world.Add(pts(0).ToPoint())
            End If
            Return New LinearPath(world.ToArray())
        End Function

        ''' <summary>Points along a (rational) B-spline: 16 per non-empty knot span, by de Boor's algorithm.</summary>
        Private Shared Function EvaluateSpline(ByVal degree As Integer, ByVal knots As List(Of Double), ByVal ctrl As List(Of DxfVec), ByVal weights As List(Of Double)) As List(Of DxfVec)
            Dim n As Integer = ctrl.Count
            Dim w(n - 1) As Double
            For i As Integer = 0 To n - 1
                w(i) = If(weights.Count = n AndAlso weights(i) > 0, weights(i), 1.0)
            Next
            Dim result As New List(Of DxfVec)
            Const STEPS As Integer = 16
            For span As Integer = degree To n - 1
                Dim u0 As Double = knots(span), u1 As Double = knots(span + 1)
                If u1 <= u0 Then Continue For
                Dim first As Integer = If(result.Count = 0, 0, 1)
                For s As Integer = first To STEPS
                    Dim u As Double = u0 + (u1 - u0) * s / STEPS
                    ' Homogeneous de Boor on the span's degree + 1 control points.
                    Dim dx(degree) As Double, dy(degree) As Double, dz(degree) As Double, dw(degree) As Double
                    For j As Integer = 0 To degree
                        Dim k As Integer = span - degree + j
                        dx(j) = ctrl(k).X * w(k) : dy(j) = ctrl(k).Y * w(k) : dz(j) = ctrl(k).Z * w(k) : dw(j) = w(k)
                    Next
                    For level As Integer = 1 To degree
                        For j As Integer = degree To level Step -1
                            Dim k As Integer = span - degree + j
                            Dim den As Double = knots(k + degree - level + 1) - knots(k)
                            Dim alpha As Double = If(den = 0, 0, (u - knots(k)) / den)
                            dx(j) = (1 - alpha) * dx(j - 1) + alpha * dx(j)
                            dy(j) = (1 - alpha) * dy(j - 1) + alpha * dy(j)
                            dz(j) = (1 - alpha) * dz(j - 1) + alpha * dz(j)
                            dw(j) = (1 - alpha) * dw(j - 1) + alpha * dw(j)
                        Next
                    Next
                    If dw(degree) = 0 Then Return Nothing
                    result.Add(New DxfVec(dx(degree) / dw(degree), dy(degree) / dw(degree), dz(degree) / dw(degree)))
                Next
            Next
            Return result
        End Function

        Private Function ReadText(ByVal r As DxfRecord) As Entity
            Dim s As String = DecodeTextCodes(r.GetString(1, ""))
            Dim height As Double = r.GetDouble(40, 1)
            If height <= 0 Then height = 1
            Dim ocs As New DxfOcs(r.GetNormal())
            Dim h As Integer = r.GetInt(72, 0), v As Integer = r.GetInt(73, 0)
            ' Text not at the baseline left is placed by its second alignment point (11).
            Dim aligned As Boolean = (h = 1 OrElse h = 2 OrElse h = 4 OrElse v <> 0) AndAlso r.Has(11)
            Dim p As DxfVec = If(aligned, r.GetPoint(11), r.GetPoint(10))
            Dim pw As DxfVec = ocs.ToWorld(p.X, p.Y, p.Z)
            Dim rot As Double = r.GetDouble(50, 0) * Math.PI / 180.0
            Dim ax As DxfVec = Math.Cos(rot) * ocs.AxisX + Math.Sin(rot) * ocs.AxisY
            Dim ay As DxfVec = ocs.AxisZ.Cross(ax)
            Dim t As New Global.devDept.Eyeshot.Entities.Text(New Plane(pw.ToPoint(), ax.ToVector(), ay.ToVector()), pw.ToPoint(), s, height)
            If aligned Then
                If h = 4 Then
                    t.Alignment = Global.devDept.Eyeshot.Entities.Text.alignmentType.MiddleCenter
                Else
                    ' Rows: baseline, bottom, middle, top (73 = 0..3); columns: left, centre, right (72 = 0..2).
                    Dim col As Integer = If(h = 1 OrElse h = 2, h, 0)
                    Dim row As Integer = If(v >= 0 AndAlso v <= 3, v, 0)
                    t.Alignment = CType(row * 3 + col, Global.devDept.Eyeshot.Entities.Text.alignmentType)
                End If
            End If
            Return t
        End Function

        ''' <summary>
        ''' MTEXT becomes one plain Text with its formatting codes stripped in this stub; Eyeshot's
        ''' reader makes a MultilineText entity from it.
        ''' </summary>
        Private Function ReadMText(ByVal r As DxfRecord) As Entity
            Dim sb As New StringBuilder()
            For Each chunk As String In r.GetAll(3)
                sb.Append(chunk)
            Next
            sb.Append(r.GetString(1, ""))
            Dim s As String = StripMTextCodes(sb.ToString())
            Dim height As Double = r.GetDouble(40, 1)
            If height <= 0 Then height = 1
            Dim normal As DxfVec = r.GetNormal().Unit()
            Dim ocs As New DxfOcs(normal)
            Dim pw As DxfVec = r.GetPoint(10)
            Dim ax As DxfVec
            If r.Has(11) AndAlso r.GetPoint(11).Length() > 0 Then
                ax = r.GetPoint(11).Unit()
            Else
                Dim rot As Double = r.GetDouble(50, 0)
                ax = Math.Cos(rot) * ocs.AxisX + Math.Sin(rot) * ocs.AxisY
            End If
            Dim ay As DxfVec = normal.Cross(ax).Unit()
            Dim t As New Global.devDept.Eyeshot.Entities.Text(New Plane(pw.ToPoint(), ax.ToVector(), ay.ToVector()), pw.ToPoint(), s, height)
            ' Attachment point 1-9: top, middle, bottom rows of left, centre, right.
            Dim attach As Integer = r.GetInt(71, 1)
            If attach >= 1 AndAlso attach <= 9 Then
                Dim row As Integer = 3 - (attach - 1) \ 3
                Dim col As Integer = (attach - 1) Mod 3
                t.Alignment = CType(row * 3 + col, Global.devDept.Eyeshot.Entities.Text.alignmentType)
            End If
            Return t
        End Function

        ''' <summary>%%d, %%p, %%c, %%% and \U+xxxx in TEXT strings.</summary>
        Friend Shared Function DecodeTextCodes(ByVal s As String) As String
            s = DecodeUnicode(s)
            Dim sb As New StringBuilder()
            Dim i As Integer = 0
            Do While i < s.Length
                If i + 2 < s.Length AndAlso s(i) = "%"c AndAlso s(i + 1) = "%"c Then
                    Select Case Char.ToLowerInvariant(s(i + 2))
                        Case "d"c : sb.Append(ChrW(176)) : i += 3 : Continue Do
                        Case "p"c : sb.Append(ChrW(177)) : i += 3 : Continue Do
                        Case "c"c : sb.Append(ChrW(216)) : i += 3 : Continue Do
                        Case "%"c : sb.Append("%"c) : i += 3 : Continue Do
                        Case "o"c, "u"c : i += 3 : Continue Do
                    End Select
                End If
                sb.Append(s(i))
                i += 1
            Loop
            Return sb.ToString()
        End Function

        Private Shared Function DecodeUnicode(ByVal s As String) As String
            Return System.Text.RegularExpressions.Regex.Replace(s, "\\[Uu]\+([0-9A-Fa-f]{4})",
                Function(m) ChrW(Convert.ToInt32(m.Groups(1).Value, 16)).ToString())
        End Function

        ''' <summary>Plain text of an MTEXT string: paragraph breaks become line breaks, formatting codes go.</summary>
        Friend Shared Function StripMTextCodes(ByVal s As String) As String
            s = DecodeUnicode(s)
            Dim sb As New StringBuilder()
            Dim i As Integer = 0
            Do While i < s.Length
                Dim c As Char = s(i)
                If c = "\"c AndAlso i + 1 < s.Length Then
                    Dim k As Char = s(i + 1)
                    Select Case k
                        Case "P"c, "n"c
                            sb.Append(vbCrLf) : i += 2
                        Case "~"c
                            sb.Append(" "c) : i += 2
                        Case "\"c, "{"c, "}"c
                            sb.Append(k) : i += 2
                        Case "S"c
                            ' Stacked text "\Sa^b;" is shown as "a/b".
                            Dim e As Integer = s.IndexOf(";"c, i + 2)
                            If e < 0 Then e = s.Length
                            sb.Append(s.Substring(i + 2, e - i - 2).Replace("^", "/").Replace("#", "/"))
                            i = e + 1
                        Case "L"c, "l"c, "O"c, "o"c, "K"c, "k"c
                            i += 2
                        Case Else
                            ' \f...; \H...; \C...; \A...; \Q...; \T...; \W...; \p...; and the like.
                            Dim e As Integer = s.IndexOf(";"c, i + 2)
                            If e < 0 Then
                                i += 2
                            Else
                                i = e + 1
                            End If
                    End Select
                ElseIf c = "{"c OrElse c = "}"c Then
                    i += 1
                Else
                    sb.Append(c)
                    i += 1
                End If
            Loop
            Return DecodeTextCodes(sb.ToString())
        End Function

    End Class

End Namespace
