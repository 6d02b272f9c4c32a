' Holds the geometry helpers of the CAD drawing code: reading layer records from a DXF token
' array, expanding splines into point buffers, and turning block inserts into concrete geometry.
' CreateInsertGeo is the core step. It finds the named block in a Geometry array and scales,
' rotates and moves each of its entities by the insert's settings into element 0 of a new array.
' DrawCadInsert, ExplodeInsert and GetDrawGeo each call it and then draw, merge or flatten the
' result. ExplodeInsert and GetDrawGeo recurse into nested inserts. Most routines use On Error
' with Resume Next, and several set a loop bound to -1 in the handler so a loop over an
' unallocated array runs zero times.
Partial Class cGeometry

    ''' <summary>
    ''' Exchanges what the two ByRef variables hold, using a temporary, so the caller's variables
    ''' come back swapped.
    ''' </summary>
    Private Sub SwapPt(ByRef a As CadPoint, ByRef B As CadPoint)
        On Error GoTo ErrHandler

        Dim TmpPt As CadPoint

        TmpPt = a
        a = B
        B = TmpPt

        Exit Sub

ErrHandler:     ShowErrorMessage(Err.Description, "Sub SwapPt", "cGeometry.vb")
        Resume Next
    End Sub

    ''' <summary>
    ''' Scans the token array for one layer record after another and appends a CADLayer for each. i
    ''' carries the search position forward, so every SearchSection call starts where the previous
    ''' one stopped. The loop ends only when no further "LAYER" marker is found. j counts the
    ''' layers, so DXFLayers ends with j elements.
    ''' </summary>
    Private Sub ParseDXFLayers(ByRef sArray() As String, ByRef DXFLayers() As CADLayer)
        On Error GoTo ErrHandler

        Dim i As Integer
        Dim j As Short
        Dim k As Short

        Do
            i = SearchSection(sArray, i, "LAYER")     'Searches the DXF Layers Data
            If i = -1 Then Exit Do                 'If not found then exit
            ReDim Preserve DXFLayers(j)
            i = SearchSection(sArray, i, "2")      'Searches 1st Block in section
            DXFLayers(j).Name = Trim(sArray(i + 1))
            i = SearchSection(sArray, i, "70")
            ' Maps the value after the "70" marker to flags. 0 gives neither flag, 1 to 3 give
            ' Frozen, 4 gives Locked, and 5 or 6 give both. Any other value leaves the flags as
            ' they were.
            Select Case sArray(i + 1)
                Case 0
                    DXFLayers(j).Frozen = False
                    DXFLayers(j).Locked = False
                Case 1
                    DXFLayers(j).Frozen = True
                    DXFLayers(j).Locked = False
                Case 2
                    DXFLayers(j).Frozen = True
                    DXFLayers(j).Locked = False
                Case 3
                    DXFLayers(j).Frozen = True
                    DXFLayers(j).Locked = False
                Case 4
                    DXFLayers(j).Frozen = False
                    DXFLayers(j).Locked = True
                Case 5
                    DXFLayers(j).Frozen = True
                    DXFLayers(j).Locked = True
                Case 6
                    DXFLayers(j).Frozen = True
                    DXFLayers(j).Locked = True
            End Select
            i = SearchSection(sArray, i, "62")
            ' A negative value after the "62" marker marks the layer hidden, and its absolute
            ' value is then used as the colour index. For example, -5 sets Hidden and passes 5 to
            ' ConvColor.
            k = CShort(sArray(i + 1))
            If k < 0 Then DXFLayers(j).Hidden = True
            k = Math.Abs(k)
            DXFLayers(j).Color = ConvColor(k)
            i = SearchSection(sArray, i, "6")

            ' The style is taken only when the token is numeric, and any value above 4 is reset to
            ' 0. Width and FontName are always the fixed defaults set below.
            If IsNumeric(sArray(i + 1)) Then
                DXFLayers(j).style = sArray(i + 1)
            End If
            If DXFLayers(j).style > 4 Then DXFLayers(j).style = 0

            DXFLayers(j).Width = 1
            DXFLayers(j).FontName = "Arial Black"
            j = j + 1
        Loop

        Exit Sub

ErrHandler:     ShowErrorMessage(Err.Description, "Sub ParseDXFLayers", "cGeometry.vb")
        Resume Next
    End Sub

    ''' <summary>
    ''' Fills sPoints with the points for a spline's vertices. With fewer than three vertices
    ''' (UBound below 2), the output is just the first vertex.
    ''' </summary>
    Private Sub SplinePoints(ByRef MySPline As CadSpline, ByRef sPoints() As CadPoint)
        On Error GoTo ErrHandler
        Dim i As Short
        Dim PtaCount As Integer

        i = UBound(MySPline.Vertex)
        If (i < 2) Then
            ReDim sPoints(0)
            sPoints(0) = MySPline.Vertex(0)
            Exit Sub
        Else
            ' The buffer grows with the square of the highest vertex index. For example, UBound 3
            ' gives 15 + 9 = 24, so ReDim creates 25 slots for C_Spline to fill.
            PtaCount = 15 + (i ^ 2)
            ReDim sPoints(PtaCount)

            C_Spline(MySPline.Vertex, sPoints)

        End If

        Exit Sub

ErrHandler:     ShowErrorMessage(Err.Description, "Sub SplinePoints", "cGeometry.vb")
        Resume Next
    End Sub

    ''' <summary>
    ''' Builds NewGeo as a copy of MyGeo whose element 0 holds the named block placed by MyInsert.
    ''' Elements 1 and up are copied unchanged at the end. Each entity is scaled first, then rotated
    ''' about Center, then moved by the insert's Base, in that order.
    ''' </summary>
    Private Sub CreateInsertGeo(ByRef MyGeo() As Geometry, ByRef MyInsert As CadInsert, ByRef NewGeo() As Geometry)
        On Error GoTo ErrHandler

        Dim i As Short
        Dim j As Short
        Dim k As Short
        Dim v As Short
        Dim w As Short
        Dim Center As New CadPoint
        Dim TmpPt As CadPoint
        Dim TmpLine As CadLine
        Dim TmpEllip As CadEllipse
        Dim TmpArc As CadArc
        Dim TmpSpline As CadSpline
        Dim TmpPLine As CadPolyLine
        Dim TmpText As CadText
        Dim TmpInsert As CadInsert

        ' A zero scale is treated as 1. An insert with unset scales, such as a new CadInsert,
        ' therefore places the block at its original size.
        If MyInsert.ScaleX = 0 Then MyInsert.ScaleX = 1
        If MyInsert.ScaleY = 0 Then MyInsert.ScaleY = 1

        j = FindGeo(MyGeo, MyInsert.Name)

        ReDim NewGeo(UBound(MyGeo))
        NewGeo(0).Name = MyInsert.Name

        'Points

        k = UBound(MyGeo(j).Points)
        v = 0
        For i = 0 To k
            TmpPt = MyGeo(j).Points(i)
            TmpPt = ScalePoint(TmpPt, MyInsert.ScaleX, MyInsert.ScaleY)
            TmpPt = RotatePoint(TmpPt, Center, MyInsert.Angle)
            TmpPt = MovePoint(TmpPt, MyInsert.Base.X, MyInsert.Base.Y)

            ReDim Preserve NewGeo(0).Points(v)
            NewGeo(0).Points(v) = TmpPt

            ' The insert's whole layer is assigned first, and then Color, Width and style are
            ' restored from the entity's own layer. Only the other layer fields come from the
            ' insert.
            NewGeo(0).Points(v).Layer = MyInsert.Layer
            NewGeo(0).Points(v).Layer.Color = TmpPt.Layer.Color
            NewGeo(0).Points(v).Layer.Width = TmpPt.Layer.Width
            NewGeo(0).Points(v).Layer.style = TmpPt.Layer.style
            v = v + 1
        Next i

        'Lines
        k = UBound(MyGeo(j).Lines)
        v = 0
        For i = 0 To k
            TmpLine = MyGeo(j).Lines(i)
            TmpLine = ScaleLine(TmpLine, MyInsert.ScaleX, MyInsert.ScaleY)
            TmpLine = RotateLine(TmpLine, Center, MyInsert.Angle)
            TmpLine = MoveLine(TmpLine, MyInsert.Base.X, MyInsert.Base.Y)

            ReDim Preserve NewGeo(0).Lines(v)
            NewGeo(0).Lines(v) = TmpLine
            NewGeo(0).Lines(v).Layer = MyInsert.Layer
            NewGeo(0).Lines(v).Layer.Color = TmpLine.Layer.Color
            NewGeo(0).Lines(v).Layer.Width = TmpLine.Layer.Width
            NewGeo(0).Lines(v).Layer.style = TmpLine.Layer.style
            v = v + 1
        Next i

        'Arcs
        k = UBound(MyGeo(j).Arcs)
        v = 0
        ' w counts PolyLines across the arc, ellipse and polyline sections and is never reset
        ' between them. For example, two converted arcs fill PolyLines(0) and (1), and the block's
        ' own polylines then start at index 2.
        w = 0
        For i = 0 To k
            TmpArc = MyGeo(j).Arcs(i)
            ' Any scale other than 1 turns the arc into a polyline before scaling, so the result
            ' is appended to PolyLines instead of Arcs. With unit scale, the arc is only rotated
            ' and moved.
            If MyInsert.ScaleX <> 1 Or MyInsert.ScaleY <> 1 Then
                TmpPLine = ArcToPolyLine(TmpArc)
                TmpPLine = ScalePolyLine(TmpPLine, MyInsert.ScaleX, MyInsert.ScaleY)
                TmpPLine = RotatePolyLine(TmpPLine, Center, MyInsert.Angle)
                TmpPLine = MovePolyLine(TmpPLine, MyInsert.Base.X, MyInsert.Base.Y)
                ReDim Preserve NewGeo(0).PolyLines(w)
                NewGeo(0).PolyLines(w) = TmpPLine
                NewGeo(0).PolyLines(w).Layer = MyInsert.Layer
                NewGeo(0).PolyLines(w).Layer.Color = TmpPLine.Layer.Color
                NewGeo(0).PolyLines(w).Layer.Width = TmpPLine.Layer.Width
                NewGeo(0).PolyLines(w).Layer.style = TmpPLine.Layer.style
                w = w + 1
            Else
                TmpArc = RotateArc(TmpArc, Center, MyInsert.Angle)
                TmpArc = MoveArc(TmpArc, MyInsert.Base.X, MyInsert.Base.Y)
                ReDim Preserve NewGeo(0).Arcs(v)
                NewGeo(0).Arcs(v) = TmpArc
                NewGeo(0).Arcs(v).Layer = MyInsert.Layer
                NewGeo(0).Arcs(v).Layer.Color = TmpArc.Layer.Color
                NewGeo(0).Arcs(v).Layer.Width = TmpArc.Layer.Width
                NewGeo(0).Arcs(v).Layer.style = TmpArc.Layer.style
                v = v + 1
            End If
        Next i
        'Ellipses
        k = UBound(MyGeo(j).Ellipses)
        v = 0
        For i = 0 To k
            TmpEllip = MyGeo(j).Ellipses(i)
            If MyInsert.ScaleX <> 1 Or MyInsert.ScaleY <> 1 Then
                TmpPLine = EllipseToPolyLine(TmpEllip)
                TmpPLine = ScalePolyLine(TmpPLine, MyInsert.ScaleX, MyInsert.ScaleY)
                TmpPLine = RotatePolyLine(TmpPLine, Center, MyInsert.Angle)
                TmpPLine = MovePolyLine(TmpPLine, MyInsert.Base.X, MyInsert.Base.Y)
                ReDim Preserve NewGeo(0).PolyLines(w)
                NewGeo(0).PolyLines(w) = TmpPLine
                NewGeo(0).PolyLines(w).Layer = MyInsert.Layer
                NewGeo(0).PolyLines(w).Layer.Color = TmpPLine.Layer.Color
                NewGeo(0).PolyLines(w).Layer.Width = TmpPLine.Layer.Width
                NewGeo(0).PolyLines(w).Layer.style = TmpPLine.Layer.style
                w = w + 1
            Else
                TmpEllip = RotateEllipse(TmpEllip, Center, MyInsert.Angle)
                TmpEllip = MoveEllipse(TmpEllip, MyInsert.Base.X, MyInsert.Base.Y)
                ReDim Preserve NewGeo(0).Ellipses(v)
                NewGeo(0).Ellipses(v) = TmpEllip
                NewGeo(0).Ellipses(v).Layer = MyInsert.Layer
                NewGeo(0).Ellipses(v).Layer.Color = TmpEllip.Layer.Color
                NewGeo(0).Ellipses(v).Layer.Width = TmpEllip.Layer.Width
                NewGeo(0).Ellipses(v).Layer.style = TmpEllip.Layer.style
                v = v + 1
            End If
        Next i
        'Splines
        k = UBound(MyGeo(j).Splines)
        v = 0
        For i = 0 To k
            TmpSpline = MyGeo(j).Splines(i)
            TmpSpline = ScaleSpline(TmpSpline, MyInsert.ScaleX, MyInsert.ScaleY)
            TmpSpline = RotateSpline(TmpSpline, Center, MyInsert.Angle)
            TmpSpline = MoveSpline(TmpSpline, MyInsert.Base.X, MyInsert.Base.Y)
            ReDim Preserve NewGeo(0).Splines(v)
            NewGeo(0).Splines(v) = TmpSpline
            NewGeo(0).Splines(v).Layer = MyInsert.Layer
            NewGeo(0).Splines(v).Layer.Color = TmpSpline.Layer.Color
            NewGeo(0).Splines(v).Layer.Width = TmpSpline.Layer.Width
            NewGeo(0).Splines(v).Layer.style = TmpSpline.Layer.style
            v = v + 1
        Next i

        'Polylines
        k = UBound(MyGeo(j).PolyLines)
        For i = 0 To k
            TmpPLine = MyGeo(j).PolyLines(i)
            TmpPLine = ScalePolyLine(TmpPLine, MyInsert.ScaleX, MyInsert.ScaleY)
            TmpPLine = RotatePolyLine(TmpPLine, Center, MyInsert.Angle)
            TmpPLine = MovePolyLine(TmpPLine, MyInsert.Base.X, MyInsert.Base.Y)
            ReDim Preserve NewGeo(0).PolyLines(w)
            NewGeo(0).PolyLines(w) = TmpPLine
            NewGeo(0).PolyLines(w).Layer = MyInsert.Layer
            NewGeo(0).PolyLines(w).Layer.Color = TmpPLine.Layer.Color
            NewGeo(0).PolyLines(w).Layer.Width = TmpPLine.Layer.Width
            NewGeo(0).PolyLines(w).Layer.style = TmpPLine.Layer.style
            w = w + 1
        Next i

        'Text
        k = UBound(MyGeo(j).Text)
        v = 0
        For i = 0 To k
            TmpText = MyGeo(j).Text(i)
            TmpText = ScaleText(TmpText, MyInsert.ScaleX, MyInsert.ScaleY)
            TmpText = RotateText(TmpText, Center, MyInsert.Angle)
            TmpText = MoveText(TmpText, MyInsert.Base.X, MyInsert.Base.Y)
            ReDim Preserve NewGeo(0).Text(v)
            NewGeo(0).Text(v) = TmpText
            NewGeo(0).Text(v).Layer = MyInsert.Layer
            NewGeo(0).Text(v).Layer.Color = TmpText.Layer.Color
            NewGeo(0).Text(v).Layer.Width = TmpText.Layer.Width
            NewGeo(0).Text(v).Layer.style = TmpText.Layer.style
            v = v + 1
        Next i


        'Inserts
        k = UBound(MyGeo(j).Inserts)
        v = 0
        For i = 0 To k
            TmpInsert = MyGeo(j).Inserts(i)
            TmpInsert = ScaleInsert(TmpInsert, MyInsert.ScaleX, MyInsert.ScaleY)
            TmpInsert = RotateInsert(TmpInsert, Center, MyInsert.Angle)
            TmpInsert = MoveInsert(TmpInsert, MyInsert.Base.X, MyInsert.Base.Y)
            ReDim Preserve NewGeo(0).Inserts(v)
            NewGeo(0).Inserts(v) = TmpInsert
            NewGeo(0).Inserts(v).Layer = MyInsert.Layer
            v = v + 1
        Next i

        For i = 1 To UBound(MyGeo)
            NewGeo(i) = MyGeo(i)
        Next

        Exit Sub

' Setting k to -1 before resuming means that when UBound fails on an empty category, the For loop
' that follows runs zero times and that category is skipped.
ErrHandler:
        k = -1
        Resume Next
    End Sub

    ''' <summary>
    ''' Draws an insert by placing its block with CreateInsertGeo and drawing element 0 of the
    ''' result. Mode, Color and Width pass straight to DrawCadGeo, and Mode 6 drops all text before
    ''' drawing.
    ''' </summary>
    Private Sub DrawCadInsert(ByRef Canvas As PictureBox, ByRef MyInsert As CadInsert, ByRef MyGeo() As Geometry, Optional ByVal Mode As Short = 13, Optional ByVal Color As Integer = -1, Optional ByVal Width As Short = 0)
        On Error GoTo ErrHandler

        Dim NewGeo() As Geometry

        CreateInsertGeo(MyGeo, MyInsert, NewGeo)
        If Mode = 6 Then
            NewGeo(0).Text = Nothing
        End If
        DrawCadGeo(Canvas, NewGeo, 0, Mode, Color, Width)

        Exit Sub

ErrHandler:     ShowErrorMessage(Err.Description, "Sub DrawCadInsert", "cGeometry.vb")
        Resume Next
    End Sub

    ''' <summary>
    ''' Replaces insert SelNum of MyGeo(GNum) with real geometry. It places the block, explodes the
    ''' nested inserts of the placed copy from the highest index down, merges the result into MyGeo
    ''' with AddGeo, and then removes the original insert.
    ''' </summary>
    Private Sub ExplodeInsert(ByRef MyGeo() As Geometry, ByRef GNum As Short, ByRef SelNum As Short)
        On Error GoTo ErrHandler

        Dim i As Short
        Dim j As Short
        Dim k As Short
        Dim NewGeo() As Geometry

        CreateInsertGeo(MyGeo, MyGeo(GNum).Inserts(SelNum), NewGeo)
        k = UBound(NewGeo(0).Inserts)
        For i = k To 0 Step -1
            ' Each nested insert of the placed copy is exploded in turn. Recursion ends when a
            ' block has no inserts, because the error handler sets k to -1.
            ExplodeInsert(NewGeo, 0, i)
        Next
        AddGeo(NewGeo, MyGeo)
        j = FindGeo(MyGeo, MyGeo(GNum).Inserts(SelNum).Name)
        RemoveGeo(MyGeo(GNum), "Insert", SelNum)

        Exit Sub

ErrHandler:
        k = -1
        Resume Next
    End Sub


    ''' <summary>
    ''' Linear search that returns the index of the first element whose Name matches exactly, or -1
    ''' when none does.
    ''' </summary>
    Private Function FindGeo(ByRef MyGeo() As Geometry, ByRef Name As String)
        On Error GoTo ErrHandler

        Dim i As Short

        For i = 0 To UBound(MyGeo)
            If MyGeo(i).Name = Name Then
                Return i
            End If
        Next i
        Return -1

        Exit Function

ErrHandler:   ShowErrorMessage(Err.Description, "Function FindGeo", "cGeometry.vb")
        Resume Next
    End Function

    ''' <summary>
    ''' Same search as FindGeo over a layer array, returning the first exact Name match or -1.
    ''' </summary>
    Private Function FindLayer(ByRef MyLayers() As CADLayer, ByRef Name As String)
        On Error GoTo ErrHandler

        Dim i As Short

        For i = 0 To UBound(MyLayers)
            If MyLayers(i).Name = Name Then
                Return i
            End If
        Next i
        Return -1

        Exit Function

ErrHandler:     ShowErrorMessage(Err.Description, "Function FindLayer", "cGeometry.vb")
        Resume Next
    End Function


    ''' <summary>
    ''' Flattens an insert into DestGeo by appending each entity category of the placed block. The
    ''' placed copy's nested inserts already carry this insert's transform, so the recursive call
    ''' places them relative to it and the transforms compound.
    ''' </summary>
    Private Sub GetDrawGeo(ByRef SourceGeo() As Geometry, ByRef MyInsert As CadInsert, ByRef DestGeo As Geometry)

        On Error GoTo ErrHandler

        Dim i As Short
        Dim k As Short
        Dim myGeo() As Geometry

        CreateInsertGeo(SourceGeo, MyInsert, myGeo)

        AddPoints(myGeo(0).Points, DestGeo.Points)
        AddLines(myGeo(0).Lines, DestGeo.Lines)
        AddEllipses(myGeo(0).Ellipses, DestGeo.Ellipses)
        AddArcs(myGeo(0).Arcs, DestGeo.Arcs)
        AddSplines(myGeo(0).Splines, DestGeo.Splines)
        AddPolyLines(myGeo(0).PolyLines, DestGeo.PolyLines)
        AddText(myGeo(0).Text, DestGeo.Text)

        ' When the placed block has no inserts, UBound raises an error, the handler sets k to -1,
        ' and the recursion stops.
        k = UBound(myGeo(0).Inserts)
        For i = 0 To k
            GetDrawGeo(myGeo, myGeo(0).Inserts(i), DestGeo)
        Next

        Exit Sub

ErrHandler:
        k = -1
        Resume Next
    End Sub


    ''' <summary>
    ''' Builds a CadLine from two coordinate pairs.
    ''' </summary>
    Private Function VLine(ByRef x1 As Double, ByRef y1 As Double, ByRef x2 As Double, ByRef y2 As Double) As CadLine
        On Error GoTo ErrHandler
        Dim TmpLine As New CadLine
        TmpLine.P1.X = x1
        TmpLine.P1.Y = y1
        TmpLine.P2.X = x2
        TmpLine.P2.Y = y2
        VLine = TmpLine
        Exit Function
ErrHandler:     ShowErrorMessage(Err.Description, "Function VLine", "cGeometry.vb")
        Resume Next
    End Function
    ''' <summary>
    ''' Computes a bounding box for block GNum as a line from the minimum corner P1 to the maximum
    ''' corner P2. The ±32000 starting values stay in place when no lines are found.
    ''' </summary>
    Private Function ZZ_OLD_GetExtents(ByRef MyGeo() As Geometry, ByRef GNum As Short) As CadLine
        On Error GoTo ErrHandler

        Dim i As Short
        Dim j As Short
        Dim ExplodeGeo As New Geometry
        Dim SelSet() As SelSet
        Dim TmpInsert As New CadInsert

        ZZ_OLD_GetExtents.P1.X = 32000 : ZZ_OLD_GetExtents.P1.Y = 32000
        ZZ_OLD_GetExtents.P2.X = -32000 : ZZ_OLD_GetExtents.P2.Y = -32000

        ' TmpInsert has only its Name set, so CreateInsertGeo treats its zero scales as 1 and
        ' places the block with the angle and base the new insert holds.
        TmpInsert.Name = MyGeo(GNum).Name
        GetDrawGeo(MyGeo, TmpInsert, ExplodeGeo)
        SelectAllGeo(SelSet, ExplodeGeo)

        ' Every arc, ellipse, spline and polyline in the selection is passed to the Explode
        ' routine of its type before the scan. The scan below reads only Lines.
        For i = 0 To UBound(SelSet)
            Select Case SelSet(i).Type
                Case "Arc"
                    ExplodeArc(ExplodeGeo, SelSet(i).Index)
                Case "Ellipse"
                    ExplodeEllipse(ExplodeGeo, SelSet(i).Index)
                Case "Spline"
                    ExplodeSpline(ExplodeGeo, SelSet(i).Index)
                Case "PolyLine"
                    ExplodePolyline(ExplodeGeo, SelSet(i).Index)
            End Select
        Next i

        ' Widens the box by both endpoints of each line. For example, a line from (5, -2) to (1,
        ' 7) alone gives P1 = (1, -2) and P2 = (5, 7).
        For i = 0 To UBound(ExplodeGeo.Lines)
            If ExplodeGeo.Lines(i).P1.X < ZZ_OLD_GetExtents.P1.X Then ZZ_OLD_GetExtents.P1.X = ExplodeGeo.Lines(i).P1.X
            If ExplodeGeo.Lines(i).P1.Y < ZZ_OLD_GetExtents.P1.Y Then ZZ_OLD_GetExtents.P1.Y = ExplodeGeo.Lines(i).P1.Y
            If ExplodeGeo.Lines(i).P1.X > ZZ_OLD_GetExtents.P2.X Then ZZ_OLD_GetExtents.P2.X = ExplodeGeo.Lines(i).P1.X
            If ExplodeGeo.Lines(i).P1.Y > ZZ_OLD_GetExtents.P2.Y Then ZZ_OLD_GetExtents.P2.Y = ExplodeGeo.Lines(i).P1.Y
            If ExplodeGeo.Lines(i).P2.X < ZZ_OLD_GetExtents.P1.X Then ZZ_OLD_GetExtents.P1.X = ExplodeGeo.Lines(i).P2.X
            If ExplodeGeo.Lines(i).P2.Y < ZZ_OLD_GetExtents.P1.Y Then ZZ_OLD_GetExtents.P1.Y = ExplodeGeo.Lines(i).P2.Y
            If ExplodeGeo.Lines(i).P2.X > ZZ_OLD_GetExtents.P2.X Then ZZ_OLD_GetExtents.P2.X = ExplodeGeo.Lines(i).P2.X
            If ExplodeGeo.Lines(i).P2.Y > ZZ_OLD_GetExtents.P2.Y Then ZZ_OLD_GetExtents.P2.Y = ExplodeGeo.Lines(i).P2.Y
        Next i

        Exit Function

ErrHandler:
        j = -1
        Resume Next
    End Function

End Class
