' Rotates or scales the selected entities of a Geometry record, splits one entity at a point, and
' collects an entity's end points as highlighted markers. Each selection entry pairs a type name
' with an index into the matching array of the Geometry, and the type name picks the array and the
' helper routine. The rotate and scale routines write the index of each result back into the
' selection, so later calls act on the new or changed entities. ScaleSelection scales about the
' origin and then calls MoveSelection to put the pivot back in place, turning arcs and ellipses
' into polylines first. Errors go to labels that report the message and then either stop or
' continue at the next statement.
Option Explicit On

Imports devDept.Eyeshot
Imports devDept.Eyeshot.Entities
Imports devDept.Data
Imports devDept.Geometry
Imports devDept.Graphics
Imports Devdept.Serialization
Imports devDept.Eyeshot.Translators

Partial Friend Class cGeometry

    ''' <summary>
    ''' Each selected entity is rotated by RotAngle about Pivot. With Copy set, the rotated version
    ''' goes into a new slot appended to its array and the original stays as it is. Without Copy,
    ''' the rotated version overwrites the original slot.
    ''' </summary>
    Private Sub RotateSelection(ByRef MyGeo As cGeometry.Geometry, ByRef MySel() As cGeometry.SelSet, ByRef RotAngle As Double, ByRef Pivot As cGeometry.CadPoint, ByRef Copy As Boolean)
        On Error GoTo Err_
        On Error GoTo ErrMsg_

        Dim cSel As Short, ind As Short, indN As Short

        For cSel = 0 To UBound(MySel)

            ind = MySel(cSel).Index
            indN = ind
            Select Case MySel(cSel).Type
                Case "Point"
                    If Copy Then
                        ' The copy goes one past the current upper bound: with Points holding
                        ' indices 0 to 4, the rotated copy lands at 5.
                        indN = UBound(MyGeo.Points) + 1
                        ReDim Preserve MyGeo.Points(indN)
                    End If
                    ' When Copy is False, indN still equals ind, so the entity is replaced in
                    ' place.
                    MyGeo.Points(indN) = RotatePoint(MyGeo.Points(ind), Pivot, RotAngle)
                Case "Line"
                    If Copy Then
                        indN = UBound(MyGeo.Lines) + 1
                        ReDim Preserve MyGeo.Lines(indN)
                    End If
                    MyGeo.Lines(indN) = RotateLine(MyGeo.Lines(ind), Pivot, RotAngle)
                Case "Arc"
                    If Copy Then
                        indN = UBound(MyGeo.Arcs) + 1
                        ReDim Preserve MyGeo.Arcs(indN)
                    End If
                    MyGeo.Arcs(indN) = RotateArc(MyGeo.Arcs(ind), Pivot, RotAngle)
                Case "Ellipse"
                    If Copy Then
                        indN = UBound(MyGeo.Ellipses) + 1
                        ReDim Preserve MyGeo.Ellipses(indN)
                    End If
                    MyGeo.Ellipses(indN) = RotateEllipse(MyGeo.Ellipses(ind), Pivot, RotAngle)
                Case "Spline"
                    If Copy Then
                        indN = UBound(MyGeo.Splines) + 1
                        ReDim Preserve MyGeo.Splines(indN)
                    End If
                    MyGeo.Splines(indN) = RotateSpline(MyGeo.Splines(ind), Pivot, RotAngle)
                Case "PolyLine"
                    If Copy Then
                        indN = UBound(MyGeo.PolyLines) + 1
                        ReDim Preserve MyGeo.PolyLines(indN)
                    End If
                    MyGeo.PolyLines(indN) = RotatePolyLine(MyGeo.PolyLines(ind), Pivot, RotAngle)
                Case "Text"
                    If Copy Then
                        indN = UBound(MyGeo.Text) + 1
                        ReDim Preserve MyGeo.Text(indN)
                    End If
                    MyGeo.Text(indN) = RotateText(MyGeo.Text(ind), Pivot, RotAngle)
                Case "Insert"
                    If Copy Then
                        indN = UBound(MyGeo.Inserts) + 1
                        ReDim Preserve MyGeo.Inserts(indN)
                    End If
                    MyGeo.Inserts(indN) = RotateInsert(MyGeo.Inserts(ind), Pivot, RotAngle)
                Case "Face"
                    If Copy Then
                        indN = UBound(MyGeo.Faces) + 1
                        ReDim Preserve MyGeo.Faces(indN)
                    End If
                    MyGeo.Faces(indN) = RotateFace(MyGeo.Faces(ind), Pivot, RotAngle)
            End Select
            ' Writing indN back makes the selection refer to the copies rather than the originals
            ' when Copy is set.
            MySel(cSel).Index = indN
        Next
        Exit Sub

Err_:
    Console.WriteLine(Err.Description)
    Exit Sub

ErrMsg_:
    ShowErrorMessage(Err.Description, "Sub RotateSelection", "cGeometry.vb")
    ' Resume Next continues after the failing statement, so an error on one entity does not stop
    ' the loop over the rest.
    Resume Next
End Sub

    ''' <summary>
    ''' The scale is applied about the origin, and a final move brings the result back around Pivot.
    ''' The same Copy rule as rotation applies: with Copy set, results are appended and the
    ''' originals are kept.
    ''' </summary>
    Private Sub ScaleSelection(ByRef MyGeo As cGeometry.Geometry, ByRef MySel() As cGeometry.SelSet, ByRef dX As Double, ByRef dY As Double, ByRef Pivot As cGeometry.CadPoint, ByRef Copy As Boolean)
        On Error GoTo Err_
        Dim cSel As Short, ind As Short, indN As Short
        Dim oldP As cGeometry.CadPoint, indP As Short

        ' oldP is where the pivot ends up after scaling about the origin. The final move uses
        ' Pivot minus oldP, so if the pivot (2,3) scales to (4,6), every result is shifted by
        ' (-2,-3).
        oldP = ScalePoint(Pivot, dX, dY)

        For cSel = 0 To UBound(MySel)

            ind = MySel(cSel).Index
            indN = ind
            Select Case MySel(cSel).Type
                Case "Point"
                    If Copy Then
                        indN = UBound(MyGeo.Points) + 1
                        ReDim Preserve MyGeo.Points(indN)
                    End If
                    MyGeo.Points(indN) = ScalePoint(MyGeo.Points(ind), dX, dY)
                Case "Line"
                    If Copy Then
                        indN = UBound(MyGeo.Lines) + 1
                        ReDim Preserve MyGeo.Lines(indN)
                    End If
                    MyGeo.Lines(indN) = ScaleLine(MyGeo.Lines(ind), dX, dY)
                ' Arcs are scaled as polylines: the arc is converted and appended to PolyLines,
                ' RemoveGeo is called on its arc slot, and the steps below run on the new
                ' polyline.
                Case "Arc" 'Converted to Polyline
                    indP = UBound(MyGeo.PolyLines) + 1
                    ReDim Preserve MyGeo.PolyLines(indP)
                    MyGeo.PolyLines(indP) = ArcToPolyLine(MyGeo.Arcs(ind))
                    RemoveGeo(MyGeo, "Arc", ind)
                    ' From here ind points at the converted polyline. With Copy set, that unscaled
                    ' polyline stays, and the scaled copy goes one slot after it.
                    ind = indP
                    indN = ind
                    If Copy Then
                        indN = UBound(MyGeo.PolyLines) + 1
                        ReDim Preserve MyGeo.PolyLines(indN)
                    End If
                    MyGeo.PolyLines(indN) = ScalePolyLine(MyGeo.PolyLines(ind), dX, dY)
                    ' The type is changed so that the selection, and the MoveSelection call below,
                    ' address the PolyLines array.
                    MySel(cSel).Type = "PolyLine"
                ' Ellipses follow the same conversion path as arcs above.
                Case "Ellipse" 'Converted to Polyline
                    indP = UBound(MyGeo.PolyLines) + 1
                    ReDim Preserve MyGeo.PolyLines(indP)
                    MyGeo.PolyLines(indP) = EllipseToPolyLine(MyGeo.Ellipses(ind))
                    RemoveGeo(MyGeo, "Ellipse", ind)
                    ind = indP
                    indN = ind
                    If Copy Then
                        indN = UBound(MyGeo.PolyLines) + 1
                        ReDim Preserve MyGeo.PolyLines(indN)
                    End If
                    MyGeo.PolyLines(indN) = ScalePolyLine(MyGeo.PolyLines(ind), dX, dY)
                    MySel(cSel).Type = "PolyLine"
                Case "Spline"
                    If Copy Then
                        indN = UBound(MyGeo.Splines) + 1
                        ReDim Preserve MyGeo.Splines(indN)
                    End If
                    MyGeo.Splines(indN) = ScaleSpline(MyGeo.Splines(ind), dX, dY)
                Case "PolyLine"
                    If Copy Then
                        indN = UBound(MyGeo.PolyLines) + 1
                        ReDim Preserve MyGeo.PolyLines(indN)
                    End If
                    MyGeo.PolyLines(indN) = ScalePolyLine(MyGeo.PolyLines(ind), dX, dY)
                Case "Text"
                    If Copy Then
                        indN = UBound(MyGeo.Text) + 1
                        ReDim Preserve MyGeo.Text(indN)
                    End If
                    MyGeo.Text(indN) = ScaleText(MyGeo.Text(ind), dX, dY)
                Case "Insert"
                    If Copy Then
                        indN = UBound(MyGeo.Inserts) + 1
                        ReDim Preserve MyGeo.Inserts(indN)
                    End If
                    MyGeo.Inserts(indN) = ScaleInsert(MyGeo.Inserts(ind), dX, dY)
                Case "Face"
                    If Copy Then
                        indN = UBound(MyGeo.Faces) + 1
                        ReDim Preserve MyGeo.Faces(indN)
                    End If
                    MyGeo.Faces(indN) = ScaleFace(MyGeo.Faces(ind), dX, dY)
            End Select
            MySel(cSel).Index = indN
        Next

        ' Copy is passed as False because the indices in MySel already refer to the scaled
        ' results, which must be moved in place.
        MoveSelection(MyGeo, MySel, Pivot.X - oldP.X, Pivot.Y - oldP.Y, False)
        Exit Sub

Err_:
    indP = 0
    ' Error 9 is the subscript-out-of-range error. It is passed over without a message; other
    ' errors are reported. Either way, execution resumes at the next statement.
    If Err.Number <> 9 Then ShowErrorMessage(Err.Description, "Sub ScaleSelection", "cGeometry.vb")
    Resume Next
End Sub


''' <summary>
''' The one entity in bSel is split at bPt by its type's Break routine. Afterwards bSel refers to
''' the last element of the array for that type.
''' </summary>
Private Sub BreakSelection(ByRef MyGeo As cGeometry.Geometry, ByRef MySel() As cGeometry.SelSet, ByRef bSel As cGeometry.SelSet, ByRef bPt As cGeometry.CadPoint)
    On Error GoTo Err_

    Select Case bSel.Type
        Case "Line"
            BreakLine(MyGeo, bSel.Index, bPt)
            bSel.Index = UBound(MyGeo.Lines)
        Case "Arc"
            BreakArc(MyGeo, bSel.Index, bPt)
            bSel.Index = UBound(MyGeo.Arcs)
        Case "Ellipse"
            BreakEllipse(MyGeo, bSel.Index, bPt)
            bSel.Index = UBound(MyGeo.Ellipses)
        Case "Spline"
            ' A split spline ends up as polylines at the last two PolyLines positions. MySel is
            ' reset to the first of them, and bSel is left on the second.
            BreakSpline(MyGeo, bSel.Index, bPt)
            bSel.Type = "PolyLine"
            bSel.Index = UBound(MyGeo.PolyLines) - 1
            ' ReDim without Preserve drops the previous selection, so MySel holds only the first
            ' piece of the split.
            ReDim MySel(0)
            MySel(0) = bSel
            bSel.Index = UBound(MyGeo.PolyLines)
        Case "PolyLine"
            BreakPolyLine(MyGeo, bSel.Index, bPt)
            bSel.Index = UBound(MyGeo.PolyLines)
    End Select


Exit Sub

Err_:
    ' The message is shown and execution resumes after the failing statement.
    ShowErrorMessage(Err.Description, "Sub BreakSelection", "cGeometry.vb")

Resume Next
End Sub

    ''' <summary>
    ''' ePoints is refilled with the characteristic points of the one selected entity. Points, texts
    ''' and inserts give one point; lines, arcs, ellipses, splines and polylines give two.
    ''' </summary>
    Private Sub GeoSelEndPoints(ByRef MyGeo As cGeometry.Geometry, ByRef MySel As cGeometry.SelSet, ByRef ePoints() As cGeometry.CadPoint)
        On Error GoTo Err_
        Dim cP As Short, ind As Short

        ' Erase first, so that points from an earlier call are not left in the array.
        Erase ePoints
        ind = MySel.Index
        Select Case MySel.Type
            Case "Point"
                ReDim ePoints(0)
                ePoints(0) = MyGeo.Points(ind)
            Case "Line"
                ReDim ePoints(1)
                ePoints(0) = MyGeo.Lines(ind).P1
                ePoints(1) = MyGeo.Lines(ind).P2
            Case "Arc"
                ReDim ePoints(1)
                ' The arc's end points are evaluated at its start and end angles rather than read
                ' from stored coordinates.
                ePoints(0) = ArcPt(MyGeo.Arcs(ind), MyGeo.Arcs(ind).Angle1)
                ePoints(1) = ArcPt(MyGeo.Arcs(ind), MyGeo.Arcs(ind).Angle2)
            Case "Ellipse"
                ReDim ePoints(1)
                ePoints(0) = EllipsePt(MyGeo.Ellipses(ind), MyGeo.Ellipses(ind).Angle1)
                ePoints(1) = EllipsePt(MyGeo.Ellipses(ind), MyGeo.Ellipses(ind).Angle2)
            Case "Spline"
                ReDim ePoints(1)
                ' For splines and polylines, the ends are the first and last vertex.
                ePoints(0) = MyGeo.Splines(ind).Vertex(0)
                ePoints(1) = MyGeo.Splines(ind).Vertex(UBound(MyGeo.Splines(ind).Vertex))
            Case "PolyLine"
                ReDim ePoints(1)
                ePoints(0) = MyGeo.PolyLines(ind).Vertex(0)
                ePoints(1) = MyGeo.PolyLines(ind).Vertex(UBound(MyGeo.PolyLines(ind).Vertex))
            Case "Text"
                ReDim ePoints(0)
                ePoints(0) = MyGeo.Text(ind).Start
            Case "Insert"
                ReDim ePoints(0)
                ePoints(0) = MyGeo.Inserts(ind).Base
        End Select
        ' Every returned point gets the same marker style: cyan as an OLE color value, style 0 and
        ' width 3. This marks the points as markers rather than giving them the entity's own layer
        ' look.
        For cP = 0 To UBound(ePoints)
            ePoints(cP).Layer.Color = Drawing.ColorTranslator.ToOle(Drawing.Color.Cyan)
            ePoints(cP).Layer.style = 0
            ePoints(cP).Layer.Width = 3
        Next

    Exit Sub

Err_:
    ShowErrorMessage(Err.Description, "Sub GeoSelEndPoints", "cGeometry.vb")
    Exit Sub
    End Sub
End Class
