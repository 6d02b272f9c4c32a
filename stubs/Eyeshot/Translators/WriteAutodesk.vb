' Stand-in for devDept.Eyeshot, written from the program's callers: WriteAutodesk, a small ASCII
' DXF writer, and HiddenLinesViewOnFileAutodesk.
'
' WriteAutodesk with Format ASCIIDXF writes an R12-style file (HEADER with $ACADVER AC1009 and the
' drawing extents, TABLES with LTYPE CONTINUOUS and one LAYER entry per layer, ENTITIES, EOF) of
' the viewport's entities, or of its selected ones:
'   Line -> LINE; Arc -> ARC; Circle -> CIRCLE; EllipticalArc / Ellipse -> ELLIPSE;
'   LinearPath -> POLYLINE/VERTEX/SEQEND (2D with elevation when all vertices lie in one plane
'   parallel to XY, 3D otherwise; closed when its last vertex repeats the first);
'   CompositeCurve of lines and arcs in one such plane -> 2D POLYLINE with bulges, any other one ->
'   its curves one by one; Curve -> SPLINE; Point -> POINT; Text -> TEXT.
' Arcs, circles and ellipses not parallel to XY get their extrusion direction (group 210).
' Meshes, solids, surfaces, regions, dimensions and block references are not written.
' Format BinaryDWG writes nothing (no DWG writer here), and neither does the hidden-line view,
' which would need a renderer.
Imports System.Globalization
Imports System.IO
Imports System.Text
Imports devDept.Eyeshot.Entities
Imports devDept.Geometry

Namespace devDept.Eyeshot.Translators

    Public Class WriteAutodesk
        Inherits WriteFileAsync

        Public Enum formatType
            ASCIIDXF
            BinaryDWG
        End Enum

        ''' <summary>
        ''' Only R12 exists here, while Eyeshot's enum also lists later DXF/DWG releases.
        ''' </summary>
        Public Enum versionType
            R12
        End Enum

        Private _format As formatType = formatType.ASCIIDXF

        ''' <summary>
        ''' The version and tolerance arguments are dropped, so every file declares AC1009 whatever
        ''' release is passed, whereas Eyeshot's WriteAutodesk writes the release it is given.
        ''' </summary>
        Public Sub New(ByVal params As WriteParamsWithTextStyles, ByVal fileName As String, ByVal version As versionType, ByVal tolerance As Double)
            MyBase.New(params, fileName)
        End Sub

        Public Property Format As formatType
            Get
                Return _format
            End Get
            Set(ByVal value As formatType)
                _format = value
            End Set
        End Property

        Friend Overrides Sub WriteNow()
            ' With BinaryDWG this returns without creating any file, whereas Eyeshot's
            ' WriteAutodesk writes a DWG file in that format.
            If _format <> formatType.ASCIIDXF Then Return
            Dim writer As New DxfWriter()
            writer.Write(Params, FileName)
        End Sub

    End Class

    ''' <summary>
    ''' A hidden-line view of the viewport written to a DXF file. Removing hidden lines needs a
    ''' renderer, so no file is written; the program then finds no file and draws no view.
    ''' </summary>
    Public Class HiddenLinesViewOnFileAutodesk
        Inherits HiddenLinesView

        ''' <summary>
        ''' The fileName, version and flag arguments are not kept, so nothing ties this view to a
        ''' file, whereas Eyeshot's class writes the hidden-line drawing to that file once its work
        ''' runs.
        ''' </summary>
        Public Sub New(ByVal settings As HiddenLinesViewSettings, ByVal fileName As String, ByVal version As WriteAutodesk.versionType, ByVal flag As Boolean)
            MyBase.New(settings)
        End Sub

    End Class

    ''' <summary>The ASCII DXF writer behind WriteAutodesk.</summary>
    Friend Class DxfWriter

        Private ReadOnly sb As New StringBuilder()
        Private minX As Double = Double.MaxValue, minY As Double = Double.MaxValue, minZ As Double = Double.MaxValue
        Private maxX As Double = Double.MinValue, maxY As Double = Double.MinValue, maxZ As Double = Double.MinValue

        Friend Sub Write(ByVal params As WriteParams, ByVal fileName As String)
            Dim entities As List(Of Entity) = params.GetEntities()

            ' Layers: those of the viewport, then any other layer name the entities use.
            Dim layerOrder As New List(Of String)
            Dim layerColor As New Dictionary(Of String, Integer)(StringComparer.OrdinalIgnoreCase)
            If params.Viewport IsNot Nothing AndAlso params.Viewport.Layers IsNot Nothing Then
                For i As Integer = 0 To params.Viewport.Layers.Count - 1
                    Dim l As Layer = params.Viewport.Layers(i)
                    If l Is Nothing OrElse String.IsNullOrEmpty(l.Name) OrElse layerColor.ContainsKey(l.Name) Then Continue For
                    Dim aci As Integer = ColorToAci(l.Color)
                    If Not l.Visible Then aci = -aci
                    layerOrder.Add(l.Name)
                    layerColor(l.Name) = aci
                Next
            End If
            For Each ent As Entity In entities
                Dim name As String = LayerOf(ent)
                If Not layerColor.ContainsKey(name) Then
                    layerOrder.Add(name)
                    layerColor(name) = 7
                End If
            Next
            If Not layerColor.ContainsKey("0") Then
                layerOrder.Insert(0, "0")
                layerColor("0") = 7
            End If

            Dim body As New StringBuilder()
            ' Entities first, into their own buffer, so the header can carry their extents.
            For Each ent As Entity In entities
                WriteEntity(ent, ent, body)
            Next

            Pair(0, "SECTION") : Pair(2, "HEADER")
            Pair(9, "$ACADVER") : Pair(1, "AC1009")
            Pair(9, "$INSBASE") : Pair(10, 0.0) : Pair(20, 0.0) : Pair(30, 0.0)
            If minX <= maxX Then
                Pair(9, "$EXTMIN") : Pair(10, minX) : Pair(20, minY) : Pair(30, minZ)
                Pair(9, "$EXTMAX") : Pair(10, maxX) : Pair(20, maxY) : Pair(30, maxZ)
            End If
            Pair(0, "ENDSEC")

            Pair(0, "SECTION") : Pair(2, "TABLES")
            Pair(0, "TABLE") : Pair(2, "LTYPE") : Pair(70, 1)
            Pair(0, "LTYPE") : Pair(2, "CONTINUOUS") : Pair(70, 0) : Pair(3, "Solid line") : Pair(72, 65) : Pair(73, 0) : Pair(40, 0.0)
            Pair(0, "ENDTAB")
            Pair(0, "TABLE") : Pair(2, "LAYER") : Pair(70, layerOrder.Count)
            For Each name As String In layerOrder
                Pair(0, "LAYER") : Pair(2, EncodeText(name, False)) : Pair(70, 0) : Pair(62, layerColor(name)) : Pair(6, "CONTINUOUS")
            Next
            Pair(0, "ENDTAB")
            Pair(0, "ENDSEC")

            Pair(0, "SECTION") : Pair(2, "ENTITIES")
            sb.Append(body.ToString())
            Pair(0, "ENDSEC")
            Pair(0, "EOF")

            File.WriteAllText(fileName, sb.ToString(), Encoding.ASCII)
        End Sub

        Private Shared Function LayerOf(ByVal ent As Entity) As String
            Dim name As String = ent.LayerName
            If String.IsNullOrEmpty(name) Then name = "0"
            Return name
        End Function

        ''' <summary>
        ''' Keeps the file plain ASCII: characters past 126 become \U+xxxx, and in text strings the
        ''' degree, plus-minus and diameter signs become %%d, %%p and %%c.
        ''' </summary>
        Private Shared Function EncodeText(ByVal s As String, ByVal textCodes As Boolean) As String
            Dim sb As New StringBuilder()
            For Each ch As Char In s
                If textCodes AndAlso ch = ChrW(176) Then
                    sb.Append("%%d")
                ElseIf textCodes AndAlso ch = ChrW(177) Then
                    sb.Append("%%p")
                ElseIf textCodes AndAlso ch = ChrW(216) Then
                    sb.Append("%%c")
                ElseIf AscW(ch) > 126 OrElse AscW(ch) < 32 Then
                    sb.Append("\U+").Append(AscW(ch).ToString("X4", CultureInfo.InvariantCulture))
                Else
                    sb.Append(ch)
                End If
            Next
            Return sb.ToString()
        End Function

        Private Sub Pair(ByVal code As Integer, ByVal value As String)
            sb.Append(code.ToString(CultureInfo.InvariantCulture).PadLeft(3)).Append(vbCrLf)
            sb.Append(value).Append(vbCrLf)
        End Sub

        Private Sub Pair(ByVal code As Integer, ByVal value As Double)
            Pair(code, FormatDouble(value))
        End Sub

        Private Sub Pair(ByVal code As Integer, ByVal value As Integer)
            Pair(code, value.ToString(CultureInfo.InvariantCulture).PadLeft(6))
        End Sub

        Private Shared Sub BodyPair(ByVal body As StringBuilder, ByVal code As Integer, ByVal value As String)
            body.Append(code.ToString(CultureInfo.InvariantCulture).PadLeft(3)).Append(vbCrLf)
            body.Append(value).Append(vbCrLf)
        End Sub

        Private Shared Sub BodyPair(ByVal body As StringBuilder, ByVal code As Integer, ByVal value As Double)
            BodyPair(body, code, FormatDouble(value))
        End Sub

        Private Shared Sub BodyPair(ByVal body As StringBuilder, ByVal code As Integer, ByVal value As Integer)
            BodyPair(body, code, value.ToString(CultureInfo.InvariantCulture).PadLeft(6))
        End Sub

        Private Sub BodyPoint(ByVal body As StringBuilder, ByVal code As Integer, ByVal p As DxfVec)
            BodyPair(body, code, p.X)
            BodyPair(body, code + 10, p.Y)
            BodyPair(body, code + 20, p.Z)
        End Sub

        Private Sub Extend(ByVal p As DxfVec)
            minX = Math.Min(minX, p.X) : minY = Math.Min(minY, p.Y) : minZ = Math.Min(minZ, p.Z)
            maxX = Math.Max(maxX, p.X) : maxY = Math.Max(maxY, p.Y) : maxZ = Math.Max(maxZ, p.Z)
        End Sub

        ''' <summary>Entity type, layer and colour groups.</summary>
        Private Shared Sub Head(ByVal body As StringBuilder, ByVal type As String, ByVal ent As Entity)
            BodyPair(body, 0, type)
            BodyPair(body, 8, EncodeText(LayerOf(ent), False))
            If ent.ColorMethod = colorMethodType.byEntity Then
                BodyPair(body, 62, ColorToAci(ent.Color))
            End If
        End Sub

        Private Shared Sub Extrusion(ByVal body As StringBuilder, ByVal ocs As DxfOcs)
            If ocs.IsWorldZ Then Return
            BodyPair(body, 210, ocs.AxisZ.X)
            BodyPair(body, 220, ocs.AxisZ.Y)
            BodyPair(body, 230, ocs.AxisZ.Z)
        End Sub

        Private Shared Function NormalOf(ByVal pl As Plane) As DxfVec
            If pl Is Nothing Then Return New DxfVec(0, 0, 1)
            Dim n As DxfVec = DxfVec.FromPoint(pl.AxisZ)
            If n.Length() = 0 Then n = DxfVec.FromPoint(pl.AxisX).Cross(DxfVec.FromPoint(pl.AxisY))
            If n.Length() = 0 Then Return New DxfVec(0, 0, 1)
            Return n.Unit()
        End Function

        ''' <summary>Writes one entity; style gives its layer and colour (the entity itself, or the curve it is part of).</summary>
        Private Sub WriteEntity(ByVal ent As Entity, ByVal style As Entity, ByVal body As StringBuilder)
            If TypeOf ent Is Line Then
                Dim l As Line = DirectCast(ent, Line)
                Dim p0 As DxfVec = DxfVec.FromPoint(l.StartPoint), p1 As DxfVec = DxfVec.FromPoint(l.EndPoint)
                Head(body, "LINE", style)
                BodyPoint(body, 10, p0)
                BodyPoint(body, 11, p1)
                Extend(p0) : Extend(p1)
            ElseIf TypeOf ent Is Arc Then
                WriteArc(DirectCast(ent, Arc), style, body)
            ElseIf TypeOf ent Is Circle Then
                Dim c As Circle = DirectCast(ent, Circle)
                Dim ocs As New DxfOcs(NormalOf(c.Plane))
                Dim cw As DxfVec = DxfVec.FromPoint(c.Center)
                Head(body, "CIRCLE", style)
                BodyPoint(body, 10, ocs.ToOcs(cw))
                BodyPair(body, 40, c.Radius)
                Extrusion(body, ocs)
                ExtendBox(cw, c.Radius)
            ElseIf TypeOf ent Is EllipticalArc Then
                Dim e As EllipticalArc = DirectCast(ent, EllipticalArc)
                WriteEllipse(style, e.Plane, e.Center, e.RadiusX, e.RadiusY, DxfVec.FromPoint(e.StartPoint), DxfVec.FromPoint(e.EndPoint), False, body)
            ElseIf TypeOf ent Is Ellipse Then
                Dim e As Ellipse = DirectCast(ent, Ellipse)
                WriteEllipse(style, e.Plane, e.Center, e.RadiusX, e.RadiusY, Nothing, Nothing, True, body)
            ElseIf TypeOf ent Is LinearPath Then
                Dim lp As LinearPath = DirectCast(ent, LinearPath)
                Dim pts As New List(Of DxfVec)
                If lp.Vertices IsNot Nothing Then
                    For Each p As Point3D In lp.Vertices
                        pts.Add(DxfVec.FromPoint(p))
                    Next
                End If
                WritePolyline(style, pts, Nothing, body)
            ElseIf TypeOf ent Is CompositeCurve Then
                WriteComposite(DirectCast(ent, CompositeCurve), style, body)
            ElseIf TypeOf ent Is Curve Then
                WriteSpline(DirectCast(ent, Curve), style, body)
            ElseIf TypeOf ent Is Global.devDept.Eyeshot.Entities.Point Then
                Dim pt As Global.devDept.Eyeshot.Entities.Point = DirectCast(ent, Global.devDept.Eyeshot.Entities.Point)
                Dim p As DxfVec = DxfVec.FromPoint(pt.StartPoint)
                Head(body, "POINT", style)
                BodyPoint(body, 10, p)
                Extend(p)
            ElseIf TypeOf ent Is Dimension Then
                ' Dimensions are not written.
            ElseIf TypeOf ent Is Global.devDept.Eyeshot.Entities.Text Then
                WriteText(DirectCast(ent, Global.devDept.Eyeshot.Entities.Text), style, body)
            End If
        End Sub

        Private Sub ExtendBox(ByVal c As DxfVec, ByVal r As Double)
            Extend(New DxfVec(c.X - r, c.Y - r, c.Z))
            Extend(New DxfVec(c.X + r, c.Y + r, c.Z))
        End Sub

        ''' <summary>An arc runs counter-clockwise about its plane's normal from StartPoint to EndPoint.</summary>
        Private Sub WriteArc(ByVal a As Arc, ByVal style As Entity, ByVal body As StringBuilder)
            Dim ocs As New DxfOcs(NormalOf(a.Plane))
            Dim cw As DxfVec = DxfVec.FromPoint(a.Center)
            Dim c As DxfVec = ocs.ToOcs(cw)
            Dim s As DxfVec = ocs.ToOcs(DxfVec.FromPoint(a.StartPoint))
            Dim e As DxfVec = ocs.ToOcs(DxfVec.FromPoint(a.EndPoint))
            Dim a0 As Double = Math.Atan2(s.Y - c.Y, s.X - c.X) * 180.0 / Math.PI
            Dim a1 As Double = Math.Atan2(e.Y - c.Y, e.X - c.X) * 180.0 / Math.PI
            If a0 < 0 Then a0 += 360
            If a1 < 0 Then a1 += 360
            Head(body, "ARC", style)
            BodyPoint(body, 10, c)
            BodyPair(body, 40, a.Radius)
            BodyPair(body, 50, a0)
            BodyPair(body, 51, a1)
            Extrusion(body, ocs)
            ExtendBox(cw, a.Radius)
        End Sub

        Private Sub WriteEllipse(ByVal ent As Entity, ByVal pl As Plane, ByVal center As Point3D, ByVal rx As Double, ByVal ry As Double, ByVal startPt As DxfVec, ByVal endPt As DxfVec, ByVal whole As Boolean, ByVal body As StringBuilder)
            If pl Is Nothing OrElse rx <= 0 OrElse ry <= 0 Then Return
            Dim c As DxfVec = DxfVec.FromPoint(center)
            Dim ax As DxfVec = DxfVec.FromPoint(pl.AxisX).Unit()
            Dim ay As DxfVec = DxfVec.FromPoint(pl.AxisY).Unit()
            Dim n As DxfVec = ax.Cross(ay).Unit()
            ' The DXF major axis is the longer one; parameters are measured from it.
            Dim major As DxfVec, minorDir As DxfVec, ratio As Double, shift As Double
            If rx >= ry Then
                major = rx * ax : minorDir = ay : ratio = ry / rx : shift = 0
            Else
                major = ry * ay : minorDir = -1.0 * ax : ratio = rx / ry : shift = Math.PI / 2
            End If
            Dim t0 As Double = 0, t1 As Double = 2 * Math.PI
            If Not whole Then
                t0 = ParamOf(startPt - c, ax, ay, rx, ry) - shift
                t1 = ParamOf(endPt - c, ax, ay, rx, ry) - shift
                If t0 < 0 Then t0 += 2 * Math.PI
                If t1 < 0 Then t1 += 2 * Math.PI
            End If
            Head(body, "ELLIPSE", ent)
            BodyPoint(body, 10, c)
            BodyPoint(body, 11, major)
            BodyPair(body, 210, n.X) : BodyPair(body, 220, n.Y) : BodyPair(body, 230, n.Z)
            BodyPair(body, 40, ratio)
            BodyPair(body, 41, t0)
            BodyPair(body, 42, t1)
            ExtendBox(c, Math.Max(rx, ry))
        End Sub

        Private Shared Function ParamOf(ByVal d As DxfVec, ByVal ax As DxfVec, ByVal ay As DxfVec, ByVal rx As Double, ByVal ry As Double) As Double
            Return Math.Atan2(d.Dot(ay) / ry, d.Dot(ax) / rx)
        End Function

        ''' <summary>
        ''' A polyline through world points, with an optional bulge per vertex (then all points
        ''' must lie in one plane parallel to XY). Closed when the last point repeats the first.
        ''' </summary>
        Private Sub WritePolyline(ByVal ent As Entity, ByVal pts As List(Of DxfVec), ByVal bulges As List(Of Double), ByVal body As StringBuilder)
            If pts.Count = 0 Then Return
            Dim closed As Boolean = pts.Count > 2 AndAlso (pts(0) - pts(pts.Count - 1)).Length() < 0.000000001
            Dim count As Integer = If(closed, pts.Count - 1, pts.Count)
            Dim flat As Boolean = True
            For Each p As DxfVec In pts
                If Math.Abs(p.Z - pts(0).Z) > 0.000000001 Then flat = False
            Next
            Head(body, "POLYLINE", ent)
            BodyPair(body, 66, 1)
            BodyPair(body, 10, 0.0) : BodyPair(body, 20, 0.0) : BodyPair(body, 30, If(flat, pts(0).Z, 0.0))
            BodyPair(body, 70, If(closed, 1, 0) Or If(flat, 0, 8))
            For i As Integer = 0 To count - 1
                BodyPair(body, 0, "VERTEX")
                BodyPair(body, 8, EncodeText(LayerOf(ent), False))
                BodyPair(body, 10, pts(i).X)
                BodyPair(body, 20, pts(i).Y)
                BodyPair(body, 30, pts(i).Z)
                If flat AndAlso bulges IsNot Nothing AndAlso Math.Abs(bulges(i)) > 0.000000001 Then BodyPair(body, 42, bulges(i))
                If Not flat Then BodyPair(body, 70, 32)
                Extend(pts(i))
            Next
            BodyPair(body, 0, "SEQEND")
            BodyPair(body, 8, EncodeText(LayerOf(ent), False))
        End Sub

        ''' <summary>
        ''' Lines and arcs joined end to end in one plane parallel to XY become one polyline with
        ''' bulges (a curve met at its end is taken backwards); anything else is written curve by
        ''' curve, each with the layer and colour of the composite curve.
        ''' </summary>
        Private Sub WriteComposite(ByVal cc As CompositeCurve, ByVal style As Entity, ByVal body As StringBuilder)
            If cc.CurveList Is Nothing OrElse cc.CurveList.Count = 0 Then Return
            Dim starts As New List(Of DxfVec), ends As New List(Of DxfVec), bulges As New List(Of Double)
            Dim ok As Boolean = True
            For Each ic As ICurve In cc.CurveList
                If TypeOf ic Is Line Then
                    Dim l As Line = DirectCast(ic, Line)
                    starts.Add(DxfVec.FromPoint(l.StartPoint)) : ends.Add(DxfVec.FromPoint(l.EndPoint)) : bulges.Add(0)
                ElseIf TypeOf ic Is Arc Then
                    Dim a As Arc = DirectCast(ic, Arc)
                    Dim n As DxfVec = NormalOf(a.Plane)
                    If Math.Abs(Math.Abs(n.Z) - 1) > 0.000000001 Then ok = False : Exit For
                    Dim s As DxfVec = DxfVec.FromPoint(a.StartPoint), e As DxfVec = DxfVec.FromPoint(a.EndPoint)
                    Dim c As DxfVec = DxfVec.FromPoint(a.Center)
                    Dim sweep As Double = Math.Atan2(e.Y - c.Y, e.X - c.X) - Math.Atan2(s.Y - c.Y, s.X - c.X)
                    If n.Z < 0 Then sweep = -sweep
                    Do While sweep <= 0.000000001
                        sweep += 2 * Math.PI
                    Loop
                    If sweep >= 2 * Math.PI - 0.000000001 Then ok = False : Exit For
                    Dim bulge As Double = Math.Tan(sweep / 4)
                    If n.Z < 0 Then bulge = -bulge
                    starts.Add(s) : ends.Add(e) : bulges.Add(bulge)
                Else
                    ok = False : Exit For
                End If
            Next

            Const TOL As Double = 0.000001
            Dim pts As New List(Of DxfVec)
            Dim vb As New List(Of Double)
            If ok Then
                ' The first curve is turned round when the second one meets its start.
                If starts.Count > 1 AndAlso (ends(0) - starts(1)).Length() > TOL AndAlso (ends(0) - ends(1)).Length() > TOL AndAlso
                   ((starts(0) - starts(1)).Length() <= TOL OrElse (starts(0) - ends(1)).Length() <= TOL) Then
                    Dim t As DxfVec = starts(0) : starts(0) = ends(0) : ends(0) = t : bulges(0) = -bulges(0)
                End If
                pts.Add(starts(0)) : vb.Add(bulges(0))
                pts.Add(ends(0)) : vb.Add(0)
                For i As Integer = 1 To starts.Count - 1
                    Dim last As DxfVec = pts(pts.Count - 1)
                    If (last - starts(i)).Length() <= TOL Then
                        vb(vb.Count - 1) = bulges(i)
                        pts.Add(ends(i)) : vb.Add(0)
                    ElseIf (last - ends(i)).Length() <= TOL Then
                        vb(vb.Count - 1) = -bulges(i)
                        pts.Add(starts(i)) : vb.Add(0)
                    Else
                        ok = False : Exit For
                    End If
                Next
            End If
            If ok Then
                For Each p As DxfVec In pts
                    If Math.Abs(p.Z - pts(0).Z) > 0.000000001 Then ok = False
                Next
            End If
            If ok Then
                WritePolyline(style, pts, vb, body)
                Return
            End If
            For Each ic As ICurve In cc.CurveList
                Dim part As Entity = TryCast(ic, Entity)
                If part IsNot Nothing Then WriteEntity(part, style, body)
            Next
        End Sub

        Private Sub WriteSpline(ByVal c As Curve, ByVal style As Entity, ByVal body As StringBuilder)
            Dim cps As Point4D() = c.ControlPoints
            Dim knots As Double() = c.KnotVector
            If cps Is Nothing OrElse knots Is Nothing OrElse cps.Length = 0 Then Return
            Dim degree As Integer = CInt(c.Degree)
            Dim rational As Boolean = False
            For Each p As Point4D In cps
                If Math.Abs(p.W - 1) > 0.000000001 Then rational = True
            Next
            Head(body, "SPLINE", style)
            BodyPair(body, 210, 0.0) : BodyPair(body, 220, 0.0) : BodyPair(body, 230, 1.0)
            BodyPair(body, 70, If(rational, 4, 0) Or If(c.IsClosed, 1, 0))
            BodyPair(body, 71, degree)
            BodyPair(body, 72, knots.Length)
            BodyPair(body, 73, cps.Length)
            BodyPair(body, 74, 0)
            For Each k As Double In knots
                BodyPair(body, 40, k)
            Next
            If rational Then
                For Each p As Point4D In cps
                    BodyPair(body, 41, p.W)
                Next
            End If
            For Each p As Point4D In cps
                Dim v As New DxfVec(p.X, p.Y, p.Z)
                BodyPoint(body, 10, v)
                Extend(v)
            Next
        End Sub

        Private Sub WriteText(ByVal t As Global.devDept.Eyeshot.Entities.Text, ByVal style As Entity, ByVal body As StringBuilder)
            Dim ins As DxfVec = DxfVec.FromPoint(t.InsertionPoint)
            Dim rot As Double = 0
            Dim ocs As New DxfOcs(New DxfVec(0, 0, 1))
            If t.Plane IsNot Nothing Then
                ocs = New DxfOcs(NormalOf(t.Plane))
                Dim ax As DxfVec = ocs.ToOcs(DxfVec.FromPoint(t.Plane.AxisX))
                rot = Math.Atan2(ax.Y, ax.X) * 180.0 / Math.PI
                If rot < 0 Then rot += 360
            End If
            Dim s As String = EncodeText(If(t.TextString, "").Replace(vbCrLf, " ").Replace(vbLf, " ").Replace(vbCr, " "), True)
            Dim a As Integer = CInt(t.Alignment)
            Head(body, "TEXT", style)
            BodyPoint(body, 10, ocs.ToOcs(ins))
            BodyPair(body, 40, t.Height)
            BodyPair(body, 1, s)
            If Math.Abs(rot) > 0.000000001 Then BodyPair(body, 50, rot)
            ' Alignment other than baseline left: 72 = left/centre/right, 73 = baseline/bottom/middle/top,
            ' with the insertion point as the second alignment point.
            If a <> 0 Then
                BodyPair(body, 72, a Mod 3)
                BodyPoint(body, 11, ocs.ToOcs(ins))
            End If
            Extrusion(body, ocs)
            If a <> 0 Then BodyPair(body, 73, a \ 3)
            Extend(ins)
        End Sub

    End Class

End Namespace
